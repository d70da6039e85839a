' A modal options dialog for a crosstab report that collects location, grouping, determinand
' group, report name, titles and output mode, and exposes each choice through read-only
' properties. On load it fills the combo boxes from distinct values in the CLEA table and from a
' report list held in the library database, then sets the date to today. The three output radio
' buttons switch which printer and PDF controls are shown. OK and Cancel only hide the form, so
' the controls stay alive and a caller can read the properties after the dialog returns.
Imports Microsoft.Office.Interop.Access.Dao

Partial Public Class frmCrossTab

#Region "Public Procedures"

    '-------------------------------------------------------------------------
    '                         read only properties
    '-------------------------------------------------------------------------
    Friend ReadOnly Property ApprovedBy() As String
        Get
            Return Me.tbApproved.Text
        End Get
    End Property
    Friend ReadOnly Property CheckedBy() As String
        Get
            Return Me.tbChecked.Text
        End Get
    End Property
    Friend ReadOnly Property CrossTabDate() As String
        Get
            ' The picker's Date value is converted implicitly to String, so the text format
            ' follows the current culture; Load sets it to today with a midnight time part.
            Return Me.dtpDate.Value
        End Get
    End Property
    Friend ReadOnly Property DetermGroup() As String
        Get
            Return Me.cbDetermGroup.Text
        End Get
    End Property
    Friend ReadOnly Property Exclude() As Boolean
        Get
            Return Me.cbxExclude.Checked
        End Get
    End Property
    Friend ReadOnly Property BelleliaRptName() As String
        Get
            Return Me.cbBelleliaRptName.Text
        End Get
    End Property
    Friend ReadOnly Property GroupBy() As String
        Get
            Return Me.cbGroupBy.Text
        End Get
    End Property
    Friend ReadOnly Property Loca() As String
        Get
            Return Me.cbLoca.Text
        End Get
    End Property
    Friend ReadOnly Property NotesKey() As String
        Get
            Return Me.tbNotesKey.Text
        End Get
    End Property
    Friend ReadOnly Property PDF() As Boolean
        Get
            ' PDF, Preview and Print each report one output radio button, so a caller tests them
            ' in turn to choose the output path.
            Return Me.rbPDF.Checked
        End Get
    End Property
    Friend ReadOnly Property PdfPathAndFile() As String
        Get
            Return Me.tbPdfFile.Text
        End Get
    End Property
    Friend ReadOnly Property Preview() As Boolean
        Get
            Return Me.rbPreview.Checked
        End Get
    End Property
    Friend ReadOnly Property Print() As Boolean
        Get
            Return Me.rbPrint.Checked
        End Get
    End Property
    Friend ReadOnly Property SuppressHigh() As Boolean
        Get
            Return Me.cbxSuppressHigh.Checked
        End Get
    End Property
    Friend ReadOnly Property Table() As String
        Get
            Return Me.tbTable.Text
        End Get
    End Property
    Friend ReadOnly Property Title() As String
        Get
            Return Me.tbTitle.Text
        End Get
    End Property
    Friend ReadOnly Property ThresholdReplacementText() As String
        Get
            Return Me.tbThresholdRepTxt.Text
        End Get
    End Property
    Friend ReadOnly Property ViewPDF() As Boolean
        Get
            Return Me.chkViewPDF.Checked
        End Get
    End Property

#End Region

#Region "Windows Control Code"
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
#End Region

#Region "User Interface Code"
    Private Sub BnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
    End Sub
#Region "Form Procedures"
    ''' <summary>
    ''' Each lookup opens a snapshot recordset, adds every row's value to its combo box until EOF,
    ''' and closes the recordset before the variable is reused for the next query. An empty table
    ''' leaves that list empty without error.
    ''' </summary>
    Private Sub frmCrossTab_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim rsRecordset As Recordset
        Dim sSql As String
        '<<Location>>
        sSql = "SELECT distinct(CLEA_LOCA) FROM CLEA"
        rsRecordset = goBelleliaRulesData.CurrentProject.OpenRecordset(sSql, RecordsetTypeEnum.dbOpenSnapshot)
        If Not rsRecordset.EOF Then
            Do While Not rsRecordset.EOF
                cbLoca.Items.Add(rsRecordset.Fields("CLEA_LOCA").Value)
                rsRecordset.MoveNext()
            Loop
        End If
        RecordsetClose(rsRecordset)
        '<<Range Group By Code>>
        sSql = "SELECT Distinct(CLEA_GPBY) FROM CLEA"
        ' CLEA_GPBY values go into the group-by list unchanged, so any null or repeated spelling
        ' the table holds appears as entered.
        rsRecordset = goBelleliaRulesData.CurrentProject.OpenRecordset(sSql, RecordsetTypeEnum.dbOpenSnapshot)
        If Not rsRecordset.EOF Then
            Do While Not rsRecordset.EOF
                cbGroupBy.Items.Add(rsRecordset.Fields("CLEA_GPBY").Value)
                rsRecordset.MoveNext()
            Loop
        End If
        RecordsetClose(rsRecordset)
        '<<Determinand Group>>
        sSql = "SELECT Distinct(CLEA_CHGP) FROM CLEA"
        rsRecordset = goBelleliaRulesData.CurrentProject.OpenRecordset(sSql, RecordsetTypeEnum.dbOpenSnapshot)
        If Not rsRecordset.EOF Then
            Do While Not rsRecordset.EOF
                cbDetermGroup.Items.Add(rsRecordset.Fields("CLEA_CHGP").Value)
                rsRecordset.MoveNext()
            Loop
        End If
        '================
        ' belleLia Reports
        '================
        RecordsetClose(rsRecordset)
        ' The library file path is placed inside a quoted IN clause, so single quotes are doubled
        ' first; for example C:\Team's Data\lib.mdb becomes C:\Team''s Data\lib.mdb and the SQL
        ' string still parses.
        sSql = "SELECT Name FROM QUANELIN_CROSSTAB_RPTS In '" & Replace(CStr(goBelleliaRulesData.BelleliaConfig.LibraryFile), "'", "''") & "'"
        rsRecordset = goBelleliaRulesData.CurrentProject.OpenRecordset(sSql, RecordsetTypeEnum.dbOpenSnapshot)
        If Not rsRecordset.EOF Then
            ' The first returned report name is written into the combo text as the default choice
            ' before the full list is added, so the default depends on the order the rows come
            ' back in.
            Me.cbBelleliaRptName.Text = rsRecordset.Fields("Name").Value.ToString
            While Not rsRecordset.EOF
                Me.cbBelleliaRptName.Items.Add(rsRecordset.Fields("Name").Value)
                rsRecordset.MoveNext()
            End While
        End If
        RecordsetClose(rsRecordset)
        '===============
        dtpDate.Value = New Date(Now.Year, Now.Month, Now.Day)
    End Sub
    Private Sub bnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Hide instead of Close keeps the form and its control values available to the code that
        ' showed it.
        Me.Hide()
    End Sub

    Private Sub BnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' A PDF run needs a target file, so with an empty path the message is shown and the form
        ' stays open for the user to set one.
        If PDF And Len(PdfPathAndFile) = 0 Then
            MsgBox("Please Set a PDF File name", MsgBoxStyle.Question, "belleLia Contaminated Land Tool")
            Exit Sub
        End If
        Me.Hide()
    End Sub
    Private Sub BnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReset.Click

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' CheckedChanged fires on both the button being cleared and the one being set, so
    ''' VisibleOptions runs twice per switch. Because it reads the current state each time, the
    ''' second call gives the same result.
    ''' </summary>
    Private Sub rbPDF_CheckedChanged(ByVal sender As System.Object, ByVal e As EventArgs) Handles rbPDF.CheckedChanged
        VisibleOptions()
    End Sub
    Private Sub rbPrint_CheckedChanged(ByVal sender As System.Object, ByVal e As EventArgs) Handles rbPrint.CheckedChanged
        VisibleOptions()
    End Sub
    Private Sub rbPreview_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbPreview.CheckedChanged
        Try
            VisibleOptions()
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' When the three buttons share a group only one branch matches. Printer controls show only for
    ''' Print, PDF controls only for PDF, and Preview hides both sets. If none is checked,
    ''' visibility is left as it was.
    ''' </summary>
    Private Sub VisibleOptions()
        Try
            If Me.rbPreview.Checked Then
                TogglePrintVisible(False)
                TogglePDFVisible(False)
            End If
            If Me.rbPrint.Checked Then
                TogglePrintVisible(True)
                TogglePDFVisible(False)
            End If
            If Me.rbPDF.Checked Then
                TogglePrintVisible(False)
                TogglePDFVisible(True)
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub TogglePrintVisible(ByVal visible As Boolean)
        lbPrinter.Visible = visible
        cbPrinter.Visible = visible
    End Sub
    ''' <summary>
    ''' The label, path box, browse button and view-after-save check box are shown and hidden
    ''' together, so the PDF path can only be edited while PDF output is selected.
    ''' </summary>
    Private Sub TogglePDFVisible(ByVal visible As Boolean)
        lbPdfFile.Visible = visible
        tbPdfFile.Visible = visible
        cmdPdfFile.Visible = visible
        chkViewPDF.Visible = visible
    End Sub
    ''' <summary>
    ''' The dialog only opens while PDF is selected and is limited to .pdf files. If the user
    ''' cancels the dialog, the existing path text stays unchanged.
    ''' </summary>
    Private Sub bnPdfFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPdfFile.Click
        If Me.rbPDF.Checked = True Then
            SavePDF.Filter = "Adobe PDF Files (*.pdf)|*.pdf"
            If SavePDF.ShowDialog = Windows.Forms.DialogResult.OK Then
                Me.tbPdfFile.Text = SavePDF.FileName
            End If
        End If

    End Sub
    Private Sub BnCalcStats_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCalcStats.Click

    End Sub
End Class
