' Keeps per-user view settings in memory, keyed by user name, and persists them to an XML file.
' Load remembers the file name, discards earlier data and walks doc, then belleLia_10_0, then
' Registry, turning each child node other than LOCAL_MACHINE into a UserViewSetting. Save later
' writes the same nesting back to that remembered file through ToXML. The indexed properties read
' through to the matching UserViewSetting, and their setters create that user's entry on first
' write, so settings can be built from a file or from code. Load must run before Save, since Save
' writes to the file name Load stored.
Imports dalnoNex.Xml

Namespace dalnoNex.Library.Settings
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> <System.Runtime.InteropServices.Guid("9DA6BCB3-0AC4-4848-A04B-B3B8794D6AB5")> _
Partial Public Class UserSettings
#Region "Data Variables"
    ''' <summary>
    ''' Set True only at the end of a Load that parsed a doc root; reset to False at the start of
    ''' every Load and whenever Load catches an error.
    ''' </summary>
    Private isFileLoaded As Boolean = False
    ''' <summary>
    ''' File path stored by Load and reused by Save; it stays Nothing until Load runs.
    ''' </summary>
    Private _filename As String
    ''' <summary>
    ''' One entry per user name; Load replaces the whole dictionary, and the property setters add
    ''' users as they are first written.
    ''' </summary>
    Private _UserViewSettings As New Dictionary(Of String, UserViewSetting)
#End Region
#Region "Accessors"
    ''' <summary>
    ''' Reads or writes one column's settings for a user and table by delegating to that user's
    ''' UserViewSetting; as the Default property it can be used as an index on the instance within
    ''' the assembly.
    ''' </summary>
    Default Friend Property ColumnSettingValue(ByVal user As String, ByVal table As String, ByVal column As String) As ColumnViewSetting
        Get
            Try
                Dim xColumnSetting As ColumnViewSetting = Nothing
                Dim xTableSetting As UserViewSetting = Nothing

                ' The result stays Nothing when the user has no entry, so callers must handle
                ' Nothing rather than an exception.
                ColumnSettingValue = Nothing

                If Me._UserViewSettings.ContainsKey(user) = True Then
                    Me._UserViewSettings.TryGetValue(user, xTableSetting)
                    ColumnSettingValue = xTableSetting.ColumnSettingValue(table, column)
                End If

            Catch ex As Exception
                ' Any failure is rethrown as a plain Exception whose message starts with "Error
                ' in", the declaring type and the accessor's method name, followed by the original
                ' message; the same pattern is used throughout this class.
                Throw New Exception("Error in " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodInfo.GetCurrentMethod.Name + ":" + ex.Message)
            End Try
        End Get
        Set(ByVal value As ColumnViewSetting)
            Try
                Dim bAdd As Boolean = False
                Dim xTableSetting As UserViewSetting = Nothing

                ' A user with no entry gets a fresh UserViewSetting here.
                If Me._UserViewSettings.ContainsKey(user) = True Then
                    Me._UserViewSettings.TryGetValue(user, xTableSetting)
                Else
                    xTableSetting = New UserViewSetting(user)
                    bAdd = True
                End If

                ' The value is applied before the new entry is added below, so if UserViewSetting
                ' rejects it the dictionary gains no half-built user.
                xTableSetting.ColumnSettingValue(table, column) = value

                If bAdd = True Then Me._UserViewSettings.Add(user, xTableSetting)

            Catch ex As Exception
                Throw New Exception("Error in " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodBase.GetCurrentMethod.Name + ":" + ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Same lookup-or-create pattern as ColumnSettingValue, but for a single named setting string;
    ''' reading an unknown user yields an empty string instead of Nothing.
    ''' </summary>
    Public Property ColumnSettingValueByName(ByVal user As String, ByVal table As String, ByVal column As String, ByVal setting As String) As String
        Get
            Dim xTableSetting As UserViewSetting = Nothing

            Try
                If Me._UserViewSettings.ContainsKey(user) = True Then
                    Me._UserViewSettings.TryGetValue(user, xTableSetting)
                    ColumnSettingValueByName = xTableSetting.ColumnSettingValueByName(table, column, setting)
                Else
                    ColumnSettingValueByName = ""
                End If

            Catch ex As Exception
                Throw New Exception("Error in " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodInfo.GetCurrentMethod.Name + ":" + ex.Message)
            End Try
        End Get
        Set(ByVal value As String)
            Try
                Dim xTableSetting As UserViewSetting = Nothing
                Dim bAdd As Boolean = False

                If Me._UserViewSettings.ContainsKey(user) = True Then
                    Me._UserViewSettings.TryGetValue(user, xTableSetting)
                Else
                    xTableSetting = New UserViewSetting(user)
                    bAdd = True
                End If

                xTableSetting.ColumnSettingValueByName(table, column, setting) = value

                If bAdd = True Then Me._UserViewSettings.Add(user, xTableSetting)

            Catch ex As Exception
                Throw New Exception("Error in " + System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodBase.GetCurrentMethod.Name + ":" + ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Only the setting name "win_position" is answered, by passing key to the user's default
    ''' indexer; any other setting name, or an unknown user, yields an empty string, so asking for
    ''' "Views" returns "" even when the user exists.
    ''' </summary>
    Public ReadOnly Property XmlRegistryValue(ByVal user As String, ByVal setting As String, ByVal key As String) As String
        Get
            If Me._UserViewSettings.ContainsKey(user) = True Then
                Dim xUserSetting As UserViewSetting = Nothing
                If Me._UserViewSettings.TryGetValue(user, xUserSetting) = True Then
                    Select Case setting
                        Case "win_position"
                            XmlRegistryValue = xUserSetting(key)

                        Case Else
                            XmlRegistryValue = ""
                    End Select
                Else
                    XmlRegistryValue = ""
                End If
            Else
                XmlRegistryValue = ""
            End If
        End Get
    End Property
#End Region
#Region "Constructors and Destructors"
    Public Sub New()
    End Sub
#End Region
#Region "Write Methods"
    ''' <summary>
    ''' Users are written in dictionary enumeration order, one UserViewSetting.ToXML call each; the
    ''' writer is not closed here, which is left to the caller as Save does.
    ''' </summary>
    Public Sub ToXML(ByRef proXmlTextWriter As Xml.TextWriter.CXmlTextWriter)
        Dim xUserSetting As KeyValuePair(Of String, UserViewSetting)

        Try
            ' Writes the same doc/belleLia_10_0/Registry nesting that Load reads; the three
            ' ElementEnd calls close them innermost first.
            proXmlTextWriter.ElementStart("doc")
            proXmlTextWriter.ElementStart("belleLia_10_0")
            proXmlTextWriter.ElementStart("Registry")

            For Each xUserSetting In Me._UserViewSettings
                xUserSetting.Value.ToXML(proXmlTextWriter)
            Next

            proXmlTextWriter.ElementEnd()
            proXmlTextWriter.ElementEnd()
            proXmlTextWriter.ElementEnd()

        Catch ex As Exception
            Throw New Exception("Error in " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodInfo.GetCurrentMethod.Name + ":" + ex.Message)
        End Try
    End Sub
    Public Sub Save()
        ' All errors are swallowed, so a failed save gives the caller no signal.
        Try
            ' Writes to the name saved by the last Load; the Finally closes the writer even if
            ' ToXML throws.
            Dim xXmlTextWriter As New Xml.TextWriter.CXmlTextWriter(Me._filename)
            Try
                Me.ToXML(xXmlTextWriter)
            Finally
                xXmlTextWriter.Close()
            End Try

        Catch ex As Exception
        End Try
    End Sub
#End Region
#Region "Read Methods"
    ''' <summary>
    ''' Never throws; success is reported only through isFileLoaded.
    ''' </summary>
    Public Sub Load(ByVal pvsFilename As String)
        Try
            Dim xmlElement As System.Xml.XmlElement
            Dim xmlDocument As System.Xml.XmlDocument
            Dim xVersion As System.Xml.XmlNode
            Me.isFileLoaded = False

            Me._filename = pvsFilename
            ' Earlier settings are dropped up front, so a missing, tiny or unreadable file leaves
            ' an empty set rather than stale data.
            Me._UserViewSettings = New Dictionary(Of String, UserViewSetting)

            If System.IO.File.Exists(pvsFilename) = True Then
                Dim oFile As New IO.FileInfo(pvsFilename)
                ' Files of 10 bytes or fewer are treated as empty and skipped, leaving
                ' isFileLoaded False.
                If oFile.Length > 10 Then
                    xmlDocument = New System.Xml.XmlDocument
                    ' If the first parse fails, the text is cut just after the first "</doc>" and
                    ' parsed again, recovering a file that has trailing content after its root.
                    Try
                        xmlDocument.Load(pvsFilename)
                    Catch ex As Exception
                        xmlDocument = Nothing

                        Dim oReader As New IO.StreamReader(pvsFilename, System.Text.Encoding.UTF8)
                        Dim sData As String = oReader.ReadToEnd
                        oReader.Close()
                        ' The file is deleted and recreated only after the closing tag is found,
                        ' so when no "</doc>" is found the file is left untouched on disk.
                        Dim index As Integer = sData.IndexOf("</doc>")

                        ' An index of -1 (tag absent) or 0 (tag at the very start) abandons the
                        ' load.
                        If index > 0 Then
                            ' index + 6 keeps the six characters of "</doc>" itself; with the tag
                            ' at index 40, the first 46 characters survive.
                            sData = sData.Substring(0, index + 6)
                            IO.File.Delete(pvsFilename)

                            Dim oWriter As New IO.StreamWriter(pvsFilename, False, System.Text.Encoding.UTF8)
                            oWriter.Write(sData)
                            oWriter.Close()
                        Else
                            Exit Sub
                        End If

                        xmlDocument = New System.Xml.XmlDocument
                        Try
                            xmlDocument.Load(pvsFilename)
                        Catch ex2 As Exception
                            ' A second parse failure also exits with isFileLoaded still False.
                            Exit Sub
                        End Try
                    End Try


                    'Get the root element first
                    xmlElement = xmlDocument.DocumentElement
                    ' A different root name ends the load with isFileLoaded False and no users.
                    If xmlElement.Name <> "doc" Then Exit Sub

                    ' Only "belleLia_10_0" sections are read; other children are ignored.
                    For Each xVersion In xmlElement.ChildNodes
                        Select Case xVersion.Name
                            Case "belleLia_10_0"
                                Me.process_Version(xVersion)
                        End Select
                    Next

                    ' Reached only after every belleLia_10_0 section was processed without an
                    ' error.
                    Me.isFileLoaded = True
                End If
            End If

        Catch ex As Exception
            ' Errors from the process_ helpers land here; users added before the failure stay in
            ' the dictionary, but isFileLoaded is False.
            Me.isFileLoaded = False
        End Try
    End Sub

    ''' <summary>
    ''' Hands each Registry child of a version section to process_Registry; other children are
    ''' ignored.
    ''' </summary>
    Private Sub process_Version(ByVal xVersion As System.Xml.XmlNode)
        Dim xRegistry As System.Xml.XmlNode

        Try
            For Each xRegistry In xVersion.ChildNodes
                Select Case xRegistry.Name
                    Case "Registry"
                        Me.process_Registry(xRegistry)
                End Select
            Next

        Catch ex As Exception
            Throw New Exception("Error in " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodInfo.GetCurrentMethod.Name + ":" + ex.Message)
        End Try
    End Sub

    Private Sub process_Registry(ByVal xRegistry As System.Xml.XmlNode)
        Dim xUser As System.Xml.XmlNode

        Try
            For Each xUser In xRegistry.ChildNodes
                Select Case xUser.Name
                    ' LOCAL_MACHINE is skipped; every other child node is read as a user whose key
                    ' is the node's name.
                    Case "LOCAL_MACHINE"
                    Case Else
                        Me.process_User(xUser)
                End Select
            Next

        Catch ex As Exception
            Throw New Exception("Error in " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodInfo.GetCurrentMethod.Name + ":" + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one UserViewSetting named after the node, filled from its win_position and Views
    ''' children through process_WinPosition and process_Views; other children are ignored.
    ''' </summary>
    Private Sub process_User(ByVal xUser As System.Xml.XmlNode)
        Dim xVariable As System.Xml.XmlNode
        Dim xUserSetting As UserViewSetting

        Try
            xUserSetting = New UserViewSetting(xUser.Name)

            For Each xVariable In xUser.ChildNodes
                Select Case xVariable.Name
                    Case "win_position"
                        Me.process_WinPosition(xVariable, xUserSetting)

                    Case "Views"
                        Me.process_Views(xVariable, xUserSetting)
                End Select
            Next

            ' The user is added only after all its children are read; a repeated user name makes
            ' Dictionary.Add throw, which aborts the whole Load.
            Me._UserViewSettings.Add(xUser.Name, xUserSetting)

        Catch ex As Exception
            Throw New Exception("Error in " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodInfo.GetCurrentMethod.Name + ":" + ex.Message)
        End Try
    End Sub

#End Region
End Class
End Namespace
