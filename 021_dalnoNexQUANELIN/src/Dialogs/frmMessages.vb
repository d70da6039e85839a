Namespace Global.dalnoNex.Dialogs

    ''' <summary>
    ''' Lists messages under a heading, with an OK button: the validation and data checks report
    ''' through it.
    ''' </summary>
    Public Class frmMessages
        Inherits Form

        Private ReadOnly lblHeading As New Label With {.Dock = DockStyle.Top, .Height = 32, .Font = New Font(SystemFonts.DefaultFont, FontStyle.Bold)}
        Private ReadOnly lstMessages As New ListBox With {.Dock = DockStyle.Fill, .HorizontalScrollbar = True}
        Private ReadOnly btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}

        Public Sub New()
            Text = "belleLia Contaminated Land Tool"
            ClientSize = New Size(560, 300)
            StartPosition = FormStartPosition.CenterScreen
            Controls.Add(lstMessages)
            Controls.Add(lblHeading)
            Controls.Add(btnOK)
            AcceptButton = btnOK
        End Sub

        Public Property Heading As String
            Get
                Return lblHeading.Text
            End Get
            Set(value As String)
                lblHeading.Text = value
            End Set
        End Property

        Public ReadOnly Property Messages As ListBox
            Get
                Return lstMessages
            End Get
        End Property

    End Class

End Namespace
