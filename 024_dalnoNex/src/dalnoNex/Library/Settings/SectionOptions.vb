' Holds per-user view settings for tables and their columns, plus per-application window
' positions, and writes them out through a CXmlTextWriter. UserViewSetting keys TableViewSetting
' objects by table name, and each TableViewSetting keys ColumnViewSetting objects by column name.
' Values are read and written by column name and a setting keyword ("width" or "position"). When a
' column's width and position are both empty, the column is dropped; when a table loses its last
' column, it raises TableViewSetting_Delete so a UserViewSetting that subscribed can remove it.
' ToXML nests the calls: the user calls each table, and each table calls each column. Every member
' rethrows failures as a plain Exception that keeps only the message, prefixed with the class and
' method names.
Option Strict Off
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports dalnoNex.Xml.TextWriter
Imports dalnonex.xml.textreader
Imports dalnoNex.Xml.Utilities
Imports dalnoNex.Xml.DOM

Namespace dalnoNex.Library.Settings

    <Runtime.InteropServices.Guid("821855B1-2E81-416c-A8DF-66D3D7319AD5"), ClassInterface(ClassInterfaceType.AutoDual)> Public Class UserViewSetting
        ''' <summary>
        ''' Name is passed to ElementStart in ToXML, so it becomes the outer element name for this
        ''' user's output.
        ''' </summary>
        Public Property Name As String = "" 'user name

        'dictionary of TableViewSetting, the key value is the table name.
        Private WithEvents _TableViewSettings As New Dictionary(Of String, TableViewSetting)
        ''' <summary>
        ''' The getter returns the live dictionary, so callers that change it also change what ToXML
        ''' writes. The setter swaps in a whole new dictionary.
        ''' </summary>
        Public Property TableViewSettings As Dictionary(Of String, TableViewSetting)
            Get
                Return _TableViewSettings
            End Get
            Set(value As Dictionary(Of String, TableViewSetting))
                _TableViewSettings = value
            End Set
        End Property
        'dictionary of window position settings, the key is the application
        Private _WindowPositions As New Dictionary(Of String, String)
        ''' <summary>
        ''' This is the default indexer keyed by application. Dictionary keys use the default
        ''' case-sensitive comparer, so "App" and "app" are separate entries.
        ''' </summary>
        Default Public Property WindowPosition(ByVal app As String) As String
            Get
                Try
                    Dim pos As String = ""
                    ' TryGetValue sets pos to Nothing when the key is missing, so an unknown
                    ' application returns Nothing, not the initial "". A Nothing key throws
                    ' ArgumentNullException, which is wrapped below.
                    Call _WindowPositions.TryGetValue(app, pos)
                    Return pos
                Catch ex As Exception
                    ' The original exception type is lost and only its message is kept. For
                    ' example: "Error in
                    ' dalnoNex.Library.Settings.UserViewSetting.get_WindowPosition:" followed by
                    ' the inner message.
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.ToString & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
                End Try
            End Get
            Set(value As String)
                Try
                    ' Removing and then adding replaces any existing value for the application.
                    ' The value may be Nothing.
                    If _WindowPositions.ContainsKey(app) Then
                        _WindowPositions.Remove(app)
                    End If
                    _WindowPositions.Add(app, value)
                Catch ex As Exception
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.ToString & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Returns Nothing when either the table or the column has no entry.
        ''' Setting it adds the table's entry when there is none.
        ''' </summary>
        Friend Property ColumnSettingValue(ByVal table As String, column As String) As ColumnViewSetting
            Get
                Try
                    Dim tbs As TableViewSetting = Nothing
                    Dim rtn As ColumnViewSetting = Nothing
                    ' When the table key is missing, rtn stays Nothing. That gives the Nothing
                    ' result described in the summary without a call into TableViewSetting.
                    If _TableViewSettings.ContainsKey(table) Then
                        Call _TableViewSettings.TryGetValue(table, tbs)
                        rtn = tbs.ColumnSettingValue(column)
                    End If
                    Return rtn
                Catch ex As Exception
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.ToString & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
                End Try
            End Get
            Set(value As ColumnViewSetting)
                Try
                    ' A missing table is created with its name set. The assignment then goes
                    ' through TableViewSetting's default indexer, which replaces any existing
                    ' entry for that column.
                    If Not _TableViewSettings.ContainsKey(table) Then _TableViewSettings.Add(table, New TableViewSetting(table))
                    _TableViewSettings(table)(column) = value
                Catch ex As Exception
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.ToString & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
                End Try
            End Set
        End Property

        ''' <summary>
        ''' This delegates to TableViewSetting.ColumnSettingValueByName. An unknown table reads as
        ''' "" without creating anything.
        ''' </summary>
        Friend Property ColumnSettingValueByName(ByVal table As String, column As String, setting As String) As String
            '[Required] column settings are case sensitive.
            '[Required] setting can only be "width" or "position"
            Get
                Try
                    Dim tcs As TableViewSetting = Nothing
                    If _TableViewSettings.ContainsKey(table) Then
                        Call _TableViewSettings.TryGetValue(table, tcs)
                        Return tcs.ColumnSettingValueByName(column, setting)
                    Else
                        Return ""
                    End If
                Catch ex As Exception
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.ToString & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
                End Try
            End Get
            Set(value As String)
                'When settings a column setting value by name, if the table does not currently exist in the dictionary,
                'the tableViewSetting will be created and added to the dictionary.
                Try
                    ' isNew records whether the table entry was created here, so the Add below
                    ' runs only for a new table and never collides with an existing key.
                    Dim isNew As Boolean = False
                    Dim tableSetting As TableViewSetting = Nothing
                    If _TableViewSettings.ContainsKey(table) Then
                        Call _TableViewSettings.TryGetValue(table, tableSetting)
                    Else
                        tableSetting = New TableViewSetting(table)
                        ' Hooking the deletion event lets this object drop the table from its
                        ' dictionary once its last column is removed.
                        AddHandler tableSetting.TableViewSetting_Delete, AddressOf ehTableViewSettingDelete
                        isNew = True
                    End If
                    ' This may add, change or remove the column inside tableSetting. If it empties
                    ' the table, TableViewSetting_Delete is raised during this call.
                    tableSetting.ColumnSettingValueByName(column, setting) = value
                    If isNew Then
                        _TableViewSettings.Add(table, tableSetting)
                    End If
                Catch ex As Exception
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.ToString & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
                End Try
            End Set
        End Property

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal pUser As String)
            MyClass.New()
            Name = pUser
        End Sub

        '10/15/2018 to handle event when TableViewSetting has no columnsettings and is deleting itself.
        Friend Sub ehTableViewSettingDelete(pvsTablename As String)
            Try
                Dim tvs As TableViewSetting = Nothing
                Call _TableViewSettings.TryGetValue(pvsTablename, tvs)
                If tvs IsNot Nothing Then
                    RemoveHandler tvs.TableViewSetting_Delete, AddressOf ehTableViewSettingDelete
                    _TableViewSettings.Remove(pvsTablename)
                End If
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.ToString & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' The ElementStart calls are nested and each is closed by its own ElementEnd: user name,
        ''' then win_position with one ElementString per application, then an optional Views block
        ''' holding each table's output.
        ''' </summary>
        Public Sub ToXML(ByRef proXmlTextWriter As CXmlTextWriter)
            Try
                proXmlTextWriter.ElementStart(Name)
                proXmlTextWriter.ElementStart("win_position")
                For Each element In _WindowPositions
                    proXmlTextWriter.ElementString(element.Key, element.Value)
                Next
                proXmlTextWriter.ElementEnd()
                ' Views is written only when at least one table exists. By contrast, win_position
                ' is written even when it has no entries.
                If _TableViewSettings.Count > 0 Then
                    proXmlTextWriter.ElementStart("Views")
                    For Each item In _TableViewSettings
                        item.Value.ToXML(proXmlTextWriter)
                    Next
                    proXmlTextWriter.ElementEnd()
                End If
                proXmlTextWriter.ElementEnd()
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.ToString & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
            End Try
        End Sub

    End Class

    <Runtime.InteropServices.ClassInterface(ClassInterfaceType.AutoDual)> <Runtime.InteropServices.Guid("3A961D60-EFE9-4f53-8E10-A648FA78B4AB")> Public Class TableViewSetting
        ''' <summary>
        ''' This event carries the table name so a listener keyed by table name can find and remove
        ''' this instance.
        ''' </summary>
        Friend Event TableViewSetting_Delete(ByVal pvsTableName As String)
        Public Property Name As String = ""  'table name
        Private _ColumnViewSettings As New Dictionary(Of String, ColumnViewSetting)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal pName As String)
            MyClass.New()
            Name = pName
        End Sub

        ''' <summary>
        ''' This is the default indexer, so a parent can write tableSetting(column) = value. The
        ''' getter's ContainsKey guard leaves rtn as Nothing for an unknown column.
        ''' </summary>
        Default Friend Property ColumnSettingValue(column As String) As ColumnViewSetting
            'get a column setting value, returns Nothing if setting does not exist.
            Get
                Try
                    Dim rtn As ColumnViewSetting = Nothing
                    If _ColumnViewSettings.ContainsKey(column) Then
                        Call _ColumnViewSettings.TryGetValue(column, rtn)
                    End If
                    Return rtn
                Catch ex As Exception
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.ToString & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
                End Try
            End Get
            Set(value As ColumnViewSetting)
                Try
                    ' Removing and then adding replaces the stored object. The key comes from the
                    ' column argument, not from value.Name, so the two can differ.
                    If _ColumnViewSettings.ContainsKey(column) Then
                        _ColumnViewSettings.Remove(column)
                    End If
                    _ColumnViewSettings.Add(column, value)
                Catch ex As Exception
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.ToString & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
                End Try
            End Set
        End Property

        Friend Property ColumnSettingValueByName(column As String, setting As String) As String
            '[Required] column settings are case sensitive.
            '[Required] setting can only be "width","position"
            Get
                Try
                    Dim rtn As ColumnViewSetting = Nothing
                    If _ColumnViewSettings.ContainsKey(column) Then
                        Call _ColumnViewSettings.TryGetValue(column, rtn)
                    End If
                    If rtn IsNot Nothing Then
                        ' The keyword match is exact and case-sensitive. Any other keyword, such
                        ' as "Width", falls through and returns "", the same result as a missing
                        ' column.
                        Select Case setting
                            Case "position"
                                Return rtn.Position
                            Case "width"
                                Return rtn.Width
                        End Select
                    End If
                    Return ""
                Catch ex As Exception
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.ToString & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
                End Try
            End Get
            Set(value As String)
                Try
                    Dim colAdded As Boolean = False
                    Dim cvs As ColumnViewSetting = Nothing
                    If _ColumnViewSettings.ContainsKey(column) Then
                        Call _ColumnViewSettings.TryGetValue(column, cvs)
                    Else
                        cvs = New ColumnViewSetting(column)
                        colAdded = True
                    End If
                    ' An unrecognised keyword changes nothing. For a new column, both fields then
                    ' stay "", so the removal check below deletes it right after it is added.
                    Select Case setting
                        Case "position"
                            cvs.Position = value

                        Case "width"
                            cvs.Width = value
                    End Select
                    If colAdded Then
                        _ColumnViewSettings.Add(column, cvs)
                    End If
                    'If both Width and Position are empty strings, the column settings are deleted.
                    If cvs.Position = "" And cvs.Width = "" Then
                        ' Example: table "Orders" holds only column "Qty" with Width "80" and
                        ' Position "". Setting ("Qty","width") to "" leaves both fields empty, so
                        ' "Qty" is removed and the count drops to 0.
                        Call _ColumnViewSettings.Remove(column)
                        'if deleting the last column setting, then ask the tableview setting to call delete.
                        If _ColumnViewSettings.Count = 0 Then
                            ' RaiseEvent runs subscribed handlers synchronously. A subscribed
                            ' UserViewSetting has therefore removed this table from its dictionary
                            ' before the next line runs.
                            RaiseEvent TableViewSetting_Delete(Me.Name)
                            ' DoEvents processes pending Windows Forms messages before the setter
                            ' returns, so the class needs System.Windows.Forms at run time.
                            System.Windows.Forms.Application.DoEvents()
                        End If
                    End If
                Catch ex As Exception
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.ToString & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
                End Try
            End Set
        End Property

        ''' <summary>
        ''' This writes one Table element with a name attribute. Inside it, each column writes its
        ''' own child element in dictionary enumeration order.
        ''' </summary>
        Public Sub ToXML(ByRef proXmlTextWriter As CXmlTextWriter)
            'create a xml representation from the individual setting
            Try
                proXmlTextWriter.ElementStart("Table")
                proXmlTextWriter.AttributeString("name", Name)
                For Each item In _ColumnViewSettings
                    item.Value.ToXML(proXmlTextWriter)
                Next
                proXmlTextWriter.ElementEnd()
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.ToString & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
            End Try
        End Sub
    End Class

    <Runtime.InteropServices.ClassInterface(ClassInterfaceType.AutoDual)>
    <Runtime.InteropServices.Guid("F9761CD5-7ED1-4549-A823-5D993359AD88")>
    Public Class ColumnViewSetting
        Public Property Name As String = ""

        'important，width and position are created as string for future flexibility.
        Public Property Width As String = ""
        ''' <summary>
        ''' Width and Position stay strings with "" meaning unset. The parent table treats a column
        ''' whose two fields are both "" as deleted.
        ''' </summary>
        Public Property Position As String = ""

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal name As String)
            MyClass.New()
            Me.Name = name
        End Sub

        ''' <summary>
        ''' This constructor stores width and position as given, without the empty-value removal
        ''' that TableViewSetting applies when values are set by name.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal width As String, ByVal position As String)
            MyClass.New()
            Me.Name = name
            Me.Width = width
            Me.Position = position
        End Sub

        Public Sub ToXML(ByRef proXmlTextWriter As CXmlTextWriter)
            Try
                proXmlTextWriter.ElementStart("Column")
                proXmlTextWriter.AttributeString("name", Name)
                ' Empty width or position values are left out as attributes. The name attribute is
                ' always written, even when it is "".
                If Width <> "" Then
                    proXmlTextWriter.AttributeString("width", Width)
                End If
                If Position <> "" Then
                    proXmlTextWriter.AttributeString("position", Position)
                End If
                proXmlTextWriter.ElementEnd()
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.ToString & "." & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
            End Try
        End Sub
    End Class
End Namespace
