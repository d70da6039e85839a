Namespace Global.dalnoNex.Dialogs

    ''' <summary>
    ''' The About box: product title (with version), description, legal notice, and where the
    ''' licence agreement lies.
    ''' </summary>
    Public Class CAbout

        Public Property ProductTitle As String = ""
        Public Property ProductDescription As String = ""
        Public Property EulaPath As String = ""
        Public Property LegalNotice As String = ""

        Public Function ShowDialog() As DialogResult
            Using frm As New Form With {.Text = "About", .ClientSize = New Size(460, 190), .StartPosition = FormStartPosition.CenterScreen,
                                        .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False}
                Dim btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(370, 150)}
                Dim lblText As New Label With {.Location = New Point(12, 12), .Size = New Size(436, 130),
                    .Text = ProductTitle & vbCrLf & vbCrLf & ProductDescription & vbCrLf & vbCrLf & LegalNotice & vbCrLf & vbCrLf & "Licence agreement: " & EulaPath}
                frm.Controls.Add(lblText)
                frm.Controls.Add(btnOK)
                frm.AcceptButton = btnOK
                Return frm.ShowDialog()
            End Using
        End Function

    End Class

End Namespace
