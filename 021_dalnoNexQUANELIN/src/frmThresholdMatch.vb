Option Explicit On 

Imports System.IO
Imports dalnoNex.Library.TextFile
Imports dalnoNex.QUANELIN.CommonProcedures

Public Class frmThresholdMatch

    Private Sub frmThresholdMatch_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Load the messages for missing threshold matches in the list boxes for information.
        ListBoxNoMatch.Items.AddRange(gsThresholdMatchMessages)
    End Sub

    ''' <summary>
    ''' cmdSave has no DialogResult, so saving leaves the dialog open and the user must still choose
    ''' one of the three action buttons.
    ''' </summary>
    Private Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSave.Click

        Dim lr_result As System.Windows.Forms.DialogResult

        Try
            ' Allow user to specify the filename and path for the output file from the standard dialog.
            SaveFileDialog1.DefaultExt = "txt"
            SaveFileDialog1.Filter = "Text Files (*.txt)|*.txt"
            lr_result = SaveFileDialog1.ShowDialog()
            ' Cancelling or closing the save dialog writes nothing.
            Select Case lr_result
                Case System.Windows.Forms.DialogResult.OK
                    ' Write the contents of the Listbox to a file.
                    ListboxToFile(ListBoxNoMatch, SaveFileDialog1.FileName)
            End Select

        Catch ex As Exception
            Throw New Exception("Error in cmdSave.Click():" & ex.Message)
        End Try
    End Sub

    Private Sub ListboxToFile(ByRef prListBox As System.Windows.Forms.ListBox, ByVal FileName As String)
        Dim lr_TextFile As CTextFile = Nothing
        Dim lsLine As String

        Try
            lr_TextFile = New CTextFile(FileName)
            ' Each item is read as a String; the list holds only the strings loaded from
            ' gsThresholdMatchMessages.
            For Each lsLine In prListBox.Items
                lr_TextFile.Write(lsLine)
            Next
        Catch ex As Exception
            Throw New Exception("Error in ListboxToFile():" & ex.Message)
        Finally
            If lr_TextFile IsNot Nothing Then lr_TextFile.Close()
        End Try

    End Sub
End Class
