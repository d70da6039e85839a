Namespace dalnoNex.Library.Settings
Partial Public Class UserSettings

    ''' <summary>
    ''' Reads the user's win_position element: each child is one application, its text the position,
    ''' as UserViewSetting.ToXML writes them.
    ''' </summary>
    Private Sub process_WinPosition(ByVal xWinPosition As System.Xml.XmlNode, ByVal xUserSetting As UserViewSetting)
        Try
            For Each xApp As System.Xml.XmlNode In xWinPosition.ChildNodes
                If xApp.NodeType = System.Xml.XmlNodeType.Element Then
                    xUserSetting(xApp.Name) = xApp.InnerText
                End If
            Next
        Catch ex As Exception
            Throw New Exception("Error in " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodInfo.GetCurrentMethod.Name + ":" + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the user's Views element: Table elements (attribute name) holding Column elements
    ''' (attributes name, width, position), as TableViewSetting.ToXML writes them. Only the values
    ''' present are set, so an empty one does not clear the column.
    ''' </summary>
    Private Sub process_Views(ByVal xViews As System.Xml.XmlNode, ByVal xUserSetting As UserViewSetting)
        Try
            For Each xTable As System.Xml.XmlNode In xViews.ChildNodes
                If xTable.Name <> "Table" Then Continue For
                Dim vsTable As String = xTable.Attributes("name").Value
                For Each xColumn As System.Xml.XmlNode In xTable.ChildNodes
                    If xColumn.Name <> "Column" Then Continue For
                    Dim vsColumn As String = xColumn.Attributes("name").Value
                    For Each vsSetting As String In {"width", "position"}
                        Dim xValue As System.Xml.XmlAttribute = xColumn.Attributes(vsSetting)
                        If xValue IsNot Nothing AndAlso xValue.Value <> "" Then
                            xUserSetting.ColumnSettingValueByName(vsTable, vsColumn, vsSetting) = xValue.Value
                        End If
                    Next
                Next
            Next
        Catch ex As Exception
            Throw New Exception("Error in " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.ToString + "." + System.Reflection.MethodInfo.GetCurrentMethod.Name + ":" + ex.Message)
        End Try
    End Sub

End Class
End Namespace
