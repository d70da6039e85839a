Imports Bentley.Connect.Client.API.V1
Imports Bentley.Connect.Client.API
Imports Bentley.SelectServer.Interop
Imports Bentley.SelectServer.ManagedClient

Namespace belleLia.Now.Licensing
    ''' <summary>
    ''' The fixed GUID gives the class a stable COM identity, and AutoDual exposes its public
    ''' members to COM clients through a dual interface, so renaming or reordering public members
    ''' changes what those clients bind to.
    ''' </summary>
    <System.Runtime.InteropServices.GuidAttribute("B92A0A18-04C4-4c3a-800C-C80E53740938"), _
    System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Public Class CLicenseAgent

        ''' <summary>
        ''' Created once in the constructor; every license, project and feature call below goes
        ''' through this one instance.
        ''' </summary>
        Dim LicenseClient As Client
        ''' <summary>
        ''' IsGuidEmpty and the ConnectProjectGUID setter compare text against this sentinel to mean
        ''' no project, and each GUID field in the class starts from it.
        ''' </summary>
        Public Const PROJECT_GUID_NONE As String = "00000000-0000-0000-0000-000000000000"
        ''' <summary>
        ''' A second no-project sentinel; HasConnectProjectGUID treats it the same as
        ''' PROJECT_GUID_NONE.
        ''' </summary>
        Public Const PROJECT_GUID_NULL As String = "99999999-9999-9999-9999-999999999999"

        ''' <summary>
        ''' The project passed to the client when a license or project starts; it changes only
        ''' through the ConnectProjectGUID setter.
        ''' </summary>
        Private _connectProjectGUID As System.Guid = GuidFromString(PROJECT_GUID_NONE)

        Private _ConnectProjectName As String

        ''' <summary>
        ''' Assigned only by StartDesktopLicense, so before that call it holds the enum's default
        ''' value.
        ''' </summary>
        Private _CurrentLicenseStatus As LicenseStatus

        ''' <summary>
        ''' Plain string equality against PROJECT_GUID_NONE, so another spelling of the same GUID,
        ''' such as one wrapped in braces, returns False.
        ''' </summary>
        Public Shadows Function IsGuidEmpty(ByVal pvsGUID As String) As Boolean
            Try
                If pvsGUID = PROJECT_GUID_NONE Then
                    Return True
                End If
                Return False
            Catch ex As Exception
                ' Every catch of this kind in the class throws a new plain Exception whose message
                ' is the declaring type, a dot, the method name, a colon and the original message;
                ' the original exception is not attached as the inner exception.
                Throw New Exception("Error in " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodBase.GetCurrentMethod.Name + ":" + ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' The same exact-text comparison as IsGuidEmpty, here against PROJECT_GUID_NULL.
        ''' </summary>
        Public Shadows Function IsGuidNull(ByVal pvsGUID As String) As Boolean
            Try
                If pvsGUID = PROJECT_GUID_NULL Then
                    Return True
                End If
                Return False
            Catch ex As Exception
                Throw New Exception("Error in " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodBase.GetCurrentMethod.Name + ":" + ex.Message)
            End Try
        End Function

        Public Shadows Function GetOrganizationName(ByVal pviProductID As Integer, ByVal pvsProductVersion As String, ByVal pvsProductFeatures As String) As String
            Try
                Return LicenseClient.GetOrganizationName()
            Catch ex As Exception
                Throw New Exception("Error in " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodBase.GetCurrentMethod.Name + ":" + ex.Message)
            End Try
        End Function

        Public Shadows Function GetUserName(ByVal pviProductID As Integer, ByVal pvsProductVersion As String, ByVal pvsProductFeatures As String) As String
            Try
                Return LicenseClient.GetCurrentUserName()
            Catch ex As Exception
                Throw New Exception("Error in " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodBase.GetCurrentMethod.Name + ":" + ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Days until the feature is disabled
        ''' </summary>
        Public Shadows Function GetDaysUntilDisabled(ByVal pviProductID As Integer, ByVal pvsProductFeatures As String) As Integer
            Try
                ' The product ID and feature string go straight to the license client, and its day
                ' count comes back unchanged.
                Return LicenseClient.GetDaysUntilDisabled(pviProductID, pvsProductFeatures)
            Catch ex As Exception
                Throw New Exception("Error in " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodBase.GetCurrentMethod.Name + ":" + ex.Message)
            End Try
        End Function



        Public Shadows Function GetLicenseType(ByVal pviProductID As Integer, ByVal pvsProductVersion As String, ByVal pvsProductFeatures As String) As Integer
            Try
                ' The client returns an enum; the cast gives COM callers a plain number.
                Return CType(LicenseClient.GetLicenseType(pviProductID, pvsProductVersion, pvsProductFeatures), Integer)
            Catch ex As Exception
                Throw New Exception("Error in " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodBase.GetCurrentMethod.Name + ":" + ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' GUID for feature
        ''' </summary>
        Public Shadows Property FeatureGUID As String
            Get
                ' Returns the parsed GUID in Guid.ToString form, so the text can differ in case or
                ' braces from what was assigned.
                Return _featureGUID.ToString
            End Get
            Set(value As String)
                Try
                    ' Nothing or unparsable text does not throw here: GuidFromString's exception
                    ' is caught and the GUID falls back to PROJECT_GUID_NONE.
                    _featureGUID = GuidFromString(value)
                Catch ex As Exception
                    _featureGUID = GuidFromString(PROJECT_GUID_NONE)
                End Try
            End Set
        End Property

        Private _featureGUID As System.Guid = GuidFromString(PROJECT_GUID_NONE)


        ''' <summary>
        ''' Required by EndFeature
        ''' </summary>
        Public Shadows ReadOnly Property InstanceID As UInteger
            Get
                Return _instanceID
            End Get
        End Property

        Private _instanceID As UInteger

        Public Shadows ReadOnly Property UsageGUID As String
            Get
                ' _usageGUID is the session key that StartDesktopLicense, StopDesktopLicense, the
                ' project calls and the feature calls all pass to the client.
                Return _usageGUID.ToString
            End Get
        End Property

        Private _usageGUID As System.Guid = GuidFromString(PROJECT_GUID_NONE)

        Public Shadows ReadOnly Property CurrentLicenseStatus As Integer
            Get
                ' Reports the status kept from the last StartDesktopLicense call as an integer for
                ' COM callers.
                Return CType(_CurrentLicenseStatus, Integer)
            End Get
        End Property

        Public Shadows Property ConnectProjectName As String
            Get
                Return _ConnectProjectName
            End Get
            Set(value As String)
                _ConnectProjectName = value
            End Set
        End Property

        ''' <summary>
        ''' GUID from bentley connect
        ''' </summary>
        Public Shadows Property ConnectProjectGUID As String
            Get
                Return _connectProjectGUID.ToString
            End Get
            Set(value As String)
                ' Any open project is ended before the new value is parsed, so switching projects
                ' ends the old one first; if the new text then fails to parse, the exception
                ' propagates and the stored GUID stays as it was.
                If HasConnectProjectGUID Then
                    EndDesktopProject()
                End If
                _connectProjectGUID = GuidFromString(value)
                ' The raw input text is matched, not the parsed GUID: either sentinel clears the
                ' name and starts nothing, and any other value starts a project. Example:
                ' assigning a real GUID while another is set calls EndDesktopProject, then
                ' StartDesktopProject.
                Select Case value
                    Case PROJECT_GUID_NONE, PROJECT_GUID_NULL
                        ConnectProjectName = ""

                    Case Else
                        StartDesktopProject()

                End Select
            End Set
        End Property

        Public Shadows ReadOnly Property HasConnectProjectGUID As Boolean
            Get
                ' False for either sentinel and True for any other stored GUID; Or is not
                ' short-circuiting, so both checks run.
                If IsGuidNull(ConnectProjectGUID) Or IsGuidEmpty(ConnectProjectGUID) Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

        Public Sub New()
            ' The client exists from construction, so every method can call it, but no license
            ' starts until StartDesktopLicense runs.
            LicenseClient = New Client()
        End Sub

        ''' <summary>
        ''' Create a GUID from a string
        ''' </summary>
        Private Function GuidFromString(ByVal pvsGUID As String) As Guid
            Try
                ' New Guid throws for Nothing or for text that is not a GUID; the catch rewraps
                ' the error under this method's name.
                Return New Guid(pvsGUID)
            Catch ex As Exception
                Throw New Exception("Error in " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodBase.GetCurrentMethod.Name + ":" + ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Normal Select License 3.5 options (no parameters) 
        ''' </summary>
        ''' <returns>License Status as integer</returns>
        Public Function StartDesktopLicense(ByVal pviProductID As Integer, _
                                       ByVal pvsSelectLicenseVersion As String, _
                                       ByVal pvsProductFeatures As String, _
                                       ByRef phWnd As IntPtr) As Integer

            Try
                Dim clientAttributes As ClientAttributes = LicenseClient.CreateClientAttributes
                Dim prod As New Product(pviProductID, "belleLia", pvsProductFeatures, pvsSelectLicenseVersion, clientAttributes)

                ' The product, the current project GUID and the usage GUID go to the client in one
                ' call, so ConnectProjectGUID must be set beforehand if the license is to carry a
                ' project. The status is stored before it is returned, so CurrentLicenseStatus can
                ' report it later.
                _CurrentLicenseStatus = LicenseClient.Legacy_StartLicense(phWnd, prod, _connectProjectGUID, _usageGUID)
                Return CType(_CurrentLicenseStatus, Integer)

            Catch ex As Exception
                Throw New Exception("Error in " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodBase.GetCurrentMethod.Name + ":" + ex.Message)
            End Try

        End Function



        Public Sub StopDesktopLicense()
            Try
                ' Stops the license keyed by the same usage GUID that StartDesktopLicense passed.
                LicenseClient.StopLicense(_usageGUID)
            Catch ex As Exception
                Throw New Exception("Error in " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodBase.GetCurrentMethod.Name + ":" + ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' True only after StartProject succeeds and before EndDesktopProject runs.
        ''' </summary>
        Private bDesktopProject As Boolean = False

        Public Function StartDesktopProject() As Integer
            Try
                ' Failures are swallowed: the flag records the outcome and 0 is returned either
                ' way, so the return value cannot tell success from failure.
                LicenseClient.StartProject(_usageGUID, _connectProjectGUID)
                bDesktopProject = True
            Catch ex As Exception
                bDesktopProject = False
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Invokes the Bentley standard project chooser.
        ''' </summary>
        Public Function StartProjectChooser(ByVal pviProductID As Integer, _
                                            ByVal pvsCulture As String, _
                                            ByVal pvsWindowTitle As String, _
                                            ByVal pvsPrompt As String, _
                                            ByVal pvhWnd As IntPtr, _
                                            ByRef pvsSelectedProjectName As String) As String

            Try
                Dim result As String = PROJECT_GUID_NONE
                Dim projChooser As New Bentley.Connect.Client.API.V1.ConnectClientAPI
                ' The chooser is owned by the given window handle, and Nothing is passed as the
                ' second argument.
                Dim projInfo As ProjectInfo = projChooser.RunProjectChooser(pviProductID, Nothing, pvhWnd, pvsCulture, pvsWindowTitle, pvsPrompt)

                ' When the chooser returns Nothing, the result is PROJECT_GUID_NONE and neither
                ' ConnectProjectGUID nor pvsSelectedProjectName changes.
                If projInfo Is Nothing Then
                    result = PROJECT_GUID_NONE
                Else
                    result = projInfo.Id.ToString
                    If result <> PROJECT_GUID_NONE Then
                        ' Assigning through the property rather than the field ends any open
                        ' project and starts the chosen one.
                        ConnectProjectGUID = result
                        pvsSelectedProjectName = projInfo.Name
                    End If
                End If

                Return result

            Catch ex As Exception
                Throw New Exception("Error in " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodBase.GetCurrentMethod.Name + ":" + ex.Message)
            End Try
        End Function


        Public Function EndDesktopProject() As Integer
            Try
                ' The flag is cleared first so it reads False even if EndProject throws; any
                ' failure is swallowed and 0 is returned, so callers such as the
                ' ConnectProjectGUID setter never see an error from it.
                bDesktopProject = False
                LicenseClient.EndProject(_usageGUID)

            Catch ex As Exception

            End Try

            Return 0
        End Function
        ''' <summary>
        ''' Set only when the client answers StartFeature with code 0; EndFeature checks it so that
        ''' a feature which never started, or has already ended, is not ended again.
        ''' </summary>
        Dim bFeatureStarted As Boolean = False

        ''' <summary>
        ''' Starts a "feature"
        ''' Returns the code from the license client, 0 if the feature started
        ''' </summary>
        Public Shadows Function StartFeature(ByVal pvsFeatureGUID As String) As Integer
            Try
                Dim FeatureData As FeatureUserData = LicenseClient.CreateFeatureUserData()
                Dim date4 As New DateTime
                date4 = DateTime.UtcNow
                ' New Guid throws for text that is not a GUID before FeatureGUID or the client are
                ' touched, and the catch rewraps the error.
                Dim feat As New Feature(New Guid(pvsFeatureGUID), FeatureData, date4)
                Dim returnCode As UInteger
                ' Stored before the client call, so FeatureGUID names this feature even when the
                ' client returns a nonzero code.
                FeatureGUID = pvsFeatureGUID

                returnCode = LicenseClient.StartFeature(_usageGUID, feat)
                ' A nonzero code leaves bFeatureStarted as it was and is returned to the caller as
                ' an Integer.
                If returnCode = 0 Then
                    bFeatureStarted = True
                End If
                Return CType(returnCode, Integer)
            Catch ex As Exception
                Throw New Exception("Error in " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodBase.GetCurrentMethod.Name + ":" + ex.Message)
            End Try

        End Function

        ''' <summary>
        ''' Ends the feature
        ''' DOES NOT END THE SESSION
        ''' </summary>
        ''' <returns>0</returns>
        Public Shadows Function EndFeature() As Integer
            Try
                ' Two calls in a row make only one client call, because the flag is cleared after
                ' the first; 0 is returned whether or not anything ended.
                If bFeatureStarted Then
                    LicenseClient.EndFeature(_instanceID)
                    bFeatureStarted = False
                End If
                Return 0
            Catch ex As Exception
                Throw New Exception("Error in " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodBase.GetCurrentMethod.Name + ":" + ex.Message)
            End Try


        End Function


        Public Shadows Function MarkFeature(ByVal pvsFeatureGUID As String) As Integer
            Try
                Dim FeatureData As FeatureUserData = LicenseClient.CreateFeatureUserData()
                Dim date4 As New DateTime
                date4 = DateTime.UtcNow
                ' Builds the feature record the same way StartFeature does, stamped with the
                ' current UTC time.
                Dim feat As New Feature(New Guid(pvsFeatureGUID), FeatureData, date4)

                ' Nothing from this call is stored: no started flag is set and FeatureGUID is
                ' unchanged, so EndFeature has nothing to end for it. It returns 0 unless the call
                ' throws.
                LicenseClient.MarkFeature(_usageGUID, feat)
                Return 0
            Catch ex As Exception
                Throw New Exception("Error in " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodBase.GetCurrentMethod.Name + ":" + ex.Message)
            End Try


        End Function
    End Class
End Namespace
