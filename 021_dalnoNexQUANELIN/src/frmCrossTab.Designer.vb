<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCrossTab
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCrossTab))
        Me.gbQueryInfo = New System.Windows.Forms.GroupBox()
        Me.cmdCalcStats = New System.Windows.Forms.Button()
        Me.cbxExclude = New System.Windows.Forms.CheckBox()
        Me.lbLoca = New System.Windows.Forms.Label()
        Me.cbLoca = New System.Windows.Forms.ComboBox()
        Me.cbGroupBy = New System.Windows.Forms.ComboBox()
        Me.lbGroupBy = New System.Windows.Forms.Label()
        Me.cbDetermGroup = New System.Windows.Forms.ComboBox()
        Me.lbDetermGroup = New System.Windows.Forms.Label()
        Me.gbFormating = New System.Windows.Forms.GroupBox()
        Me.dtpDate = New System.Windows.Forms.DateTimePicker()
        Me.tbNotesKey = New System.Windows.Forms.TextBox()
        Me.lbTitle = New System.Windows.Forms.Label()
        Me.tbTitle = New System.Windows.Forms.TextBox()
        Me.cbxSuppressHigh = New System.Windows.Forms.CheckBox()
        Me.lbTableNo = New System.Windows.Forms.Label()
        Me.tbTable = New System.Windows.Forms.TextBox()
        Me.tbThresholdRepTxt = New System.Windows.Forms.TextBox()
        Me.lbThresholdRepTxt = New System.Windows.Forms.Label()
        Me.lbNotesKey = New System.Windows.Forms.Label()
        Me.lbDate = New System.Windows.Forms.Label()
        Me.tbChecked = New System.Windows.Forms.TextBox()
        Me.tbApproved = New System.Windows.Forms.TextBox()
        Me.lbApproved = New System.Windows.Forms.Label()
        Me.lbChecked = New System.Windows.Forms.Label()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdHelp = New System.Windows.Forms.Button()
        Me.cmdReset = New System.Windows.Forms.Button()
        Me.SavePDF = New System.Windows.Forms.SaveFileDialog()
        Me.gbOutputType = New System.Windows.Forms.GroupBox()
        Me.chkViewPDF = New System.Windows.Forms.CheckBox()
        Me.rbPreview = New System.Windows.Forms.RadioButton()
        Me.cmdPdfFile = New System.Windows.Forms.Button()
        Me.tbPdfFile = New System.Windows.Forms.TextBox()
        Me.rbPDF = New System.Windows.Forms.RadioButton()
        Me.rbPrint = New System.Windows.Forms.RadioButton()
        Me.cbBelleliaRptName = New System.Windows.Forms.ComboBox()
        Me.lbBelleliaRptNam = New System.Windows.Forms.Label()
        Me.cbPrinter = New System.Windows.Forms.ComboBox()
        Me.lbPrinter = New System.Windows.Forms.Label()
        Me.lbPdfFile = New System.Windows.Forms.Label()
        Me.gbQueryInfo.SuspendLayout()
        Me.gbFormating.SuspendLayout()
        Me.gbOutputType.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbQueryInfo
        '
        Me.gbQueryInfo.Controls.Add(Me.cmdCalcStats)
        Me.gbQueryInfo.Controls.Add(Me.cbxExclude)
        Me.gbQueryInfo.Controls.Add(Me.lbLoca)
        Me.gbQueryInfo.Controls.Add(Me.cbLoca)
        Me.gbQueryInfo.Controls.Add(Me.cbGroupBy)
        Me.gbQueryInfo.Controls.Add(Me.lbGroupBy)
        Me.gbQueryInfo.Controls.Add(Me.cbDetermGroup)
        Me.gbQueryInfo.Controls.Add(Me.lbDetermGroup)
        Me.gbQueryInfo.Location = New System.Drawing.Point(16, 16)
        Me.gbQueryInfo.Name = "gbQueryInfo"
        Me.gbQueryInfo.Size = New System.Drawing.Size(360, 160)
        Me.gbQueryInfo.TabIndex = 0
        Me.gbQueryInfo.TabStop = False
        Me.gbQueryInfo.Text = "Query Information"
        '
        'cmdCalcStats
        '
        Me.cmdCalcStats.DialogResult = System.Windows.Forms.DialogResult.Abort
        Me.cmdCalcStats.Location = New System.Drawing.Point(16, 120)
        Me.cmdCalcStats.Name = "cmdCalcStats"
        Me.cmdCalcStats.Size = New System.Drawing.Size(80, 23)
        Me.cmdCalcStats.TabIndex = 1
        Me.cmdCalcStats.Text = "Calc Statistics"
        '
        'cbxExclude
        '
        Me.cbxExclude.Location = New System.Drawing.Point(128, 120)
        Me.cbxExclude.Name = "cbxExclude"
        Me.cbxExclude.Size = New System.Drawing.Size(224, 24)
        Me.cbxExclude.TabIndex = 5
        Me.cbxExclude.Text = "Do not print excluded records (outliers)"
        '
        'lbLoca
        '
        Me.lbLoca.Location = New System.Drawing.Point(16, 24)
        Me.lbLoca.Name = "lbLoca"
        Me.lbLoca.Size = New System.Drawing.Size(112, 24)
        Me.lbLoca.TabIndex = 0
        Me.lbLoca.Text = "Location sub division"
        Me.lbLoca.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cbLoca
        '
        Me.cbLoca.Location = New System.Drawing.Point(136, 24)
        Me.cbLoca.Name = "cbLoca"
        Me.cbLoca.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbLoca.Size = New System.Drawing.Size(216, 21)
        Me.cbLoca.TabIndex = 2
        Me.cbLoca.Tag = ""
        '
        'cbGroupBy
        '
        Me.cbGroupBy.Location = New System.Drawing.Point(136, 56)
        Me.cbGroupBy.Name = "cbGroupBy"
        Me.cbGroupBy.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbGroupBy.Size = New System.Drawing.Size(216, 21)
        Me.cbGroupBy.TabIndex = 3
        Me.cbGroupBy.Tag = ""
        '
        'lbGroupBy
        '
        Me.lbGroupBy.Location = New System.Drawing.Point(16, 56)
        Me.lbGroupBy.Name = "lbGroupBy"
        Me.lbGroupBy.Size = New System.Drawing.Size(112, 24)
        Me.lbGroupBy.TabIndex = 0
        Me.lbGroupBy.Text = "Range group by code"
        Me.lbGroupBy.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cbDetermGroup
        '
        Me.cbDetermGroup.Location = New System.Drawing.Point(136, 88)
        Me.cbDetermGroup.Name = "cbDetermGroup"
        Me.cbDetermGroup.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbDetermGroup.Size = New System.Drawing.Size(216, 21)
        Me.cbDetermGroup.TabIndex = 4
        Me.cbDetermGroup.Tag = ""
        '
        'lbDetermGroup
        '
        Me.lbDetermGroup.Location = New System.Drawing.Point(16, 88)
        Me.lbDetermGroup.Name = "lbDetermGroup"
        Me.lbDetermGroup.Size = New System.Drawing.Size(112, 24)
        Me.lbDetermGroup.TabIndex = 0
        Me.lbDetermGroup.Text = "Determinand group"
        Me.lbDetermGroup.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'gbFormating
        '
        Me.gbFormating.Controls.Add(Me.dtpDate)
        Me.gbFormating.Controls.Add(Me.tbNotesKey)
        Me.gbFormating.Controls.Add(Me.lbTitle)
        Me.gbFormating.Controls.Add(Me.tbTitle)
        Me.gbFormating.Controls.Add(Me.cbxSuppressHigh)
        Me.gbFormating.Controls.Add(Me.lbTableNo)
        Me.gbFormating.Controls.Add(Me.tbTable)
        Me.gbFormating.Controls.Add(Me.tbThresholdRepTxt)
        Me.gbFormating.Controls.Add(Me.lbThresholdRepTxt)
        Me.gbFormating.Controls.Add(Me.lbNotesKey)
        Me.gbFormating.Controls.Add(Me.lbDate)
        Me.gbFormating.Controls.Add(Me.tbChecked)
        Me.gbFormating.Controls.Add(Me.tbApproved)
        Me.gbFormating.Controls.Add(Me.lbApproved)
        Me.gbFormating.Controls.Add(Me.lbChecked)
        Me.gbFormating.Location = New System.Drawing.Point(392, 16)
        Me.gbFormating.Name = "gbFormating"
        Me.gbFormating.Size = New System.Drawing.Size(408, 272)
        Me.gbFormating.TabIndex = 0
        Me.gbFormating.TabStop = False
        Me.gbFormating.Text = "Formating"
        '
        'dtpDate
        '
        Me.dtpDate.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtpDate.Location = New System.Drawing.Point(296, 88)
        Me.dtpDate.MaxDate = New Date(2099, 12, 31, 0, 0, 0, 0)
        Me.dtpDate.MinDate = New Date(2004, 1, 1, 0, 0, 0, 0)
        Me.dtpDate.Name = "dtpDate"
        Me.dtpDate.Size = New System.Drawing.Size(104, 20)
        Me.dtpDate.TabIndex = 9
        Me.dtpDate.Value = New Date(2012, 1, 1, 0, 0, 0, 0)
        '
        'tbNotesKey
        '
        Me.tbNotesKey.Location = New System.Drawing.Point(88, 184)
        Me.tbNotesKey.Multiline = True
        Me.tbNotesKey.Name = "tbNotesKey"
        Me.tbNotesKey.Size = New System.Drawing.Size(312, 72)
        Me.tbNotesKey.TabIndex = 13
        Me.tbNotesKey.Text = resources.GetString("tbNotesKey.Text")
        '
        'lbTitle
        '
        Me.lbTitle.Location = New System.Drawing.Point(8, 56)
        Me.lbTitle.Name = "lbTitle"
        Me.lbTitle.Size = New System.Drawing.Size(80, 24)
        Me.lbTitle.TabIndex = 4
        Me.lbTitle.Text = "Report Title"
        Me.lbTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tbTitle
        '
        Me.tbTitle.AccessibleDescription = ""
        Me.tbTitle.AccessibleName = ""
        Me.tbTitle.Location = New System.Drawing.Point(96, 56)
        Me.tbTitle.Name = "tbTitle"
        Me.tbTitle.Size = New System.Drawing.Size(304, 20)
        Me.tbTitle.TabIndex = 7
        Me.tbTitle.Text = "SOIL CONTAMINATION STATISTICS AND RESULTS"
        '
        'cbxSuppressHigh
        '
        Me.cbxSuppressHigh.Location = New System.Drawing.Point(24, 24)
        Me.cbxSuppressHigh.Name = "cbxSuppressHigh"
        Me.cbxSuppressHigh.Size = New System.Drawing.Size(376, 24)
        Me.cbxSuppressHigh.TabIndex = 6
        Me.cbxSuppressHigh.Text = "Do not highlight exceedences, outliers and excluded records"
        '
        'lbTableNo
        '
        Me.lbTableNo.Location = New System.Drawing.Point(8, 88)
        Me.lbTableNo.Name = "lbTableNo"
        Me.lbTableNo.Size = New System.Drawing.Size(80, 24)
        Me.lbTableNo.TabIndex = 4
        Me.lbTableNo.Text = "Table Number"
        Me.lbTableNo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tbTable
        '
        Me.tbTable.AccessibleDescription = ""
        Me.tbTable.AccessibleName = ""
        Me.tbTable.Location = New System.Drawing.Point(96, 88)
        Me.tbTable.Name = "tbTable"
        Me.tbTable.Size = New System.Drawing.Size(104, 20)
        Me.tbTable.TabIndex = 8
        Me.tbTable.Text = "TABLE 1"
        '
        'tbThresholdRepTxt
        '
        Me.tbThresholdRepTxt.AccessibleDescription = ""
        Me.tbThresholdRepTxt.AccessibleName = ""
        Me.tbThresholdRepTxt.Location = New System.Drawing.Point(168, 152)
        Me.tbThresholdRepTxt.Name = "tbThresholdRepTxt"
        Me.tbThresholdRepTxt.Size = New System.Drawing.Size(232, 20)
        Me.tbThresholdRepTxt.TabIndex = 12
        '
        'lbThresholdRepTxt
        '
        Me.lbThresholdRepTxt.Location = New System.Drawing.Point(8, 152)
        Me.lbThresholdRepTxt.Name = "lbThresholdRepTxt"
        Me.lbThresholdRepTxt.Size = New System.Drawing.Size(160, 24)
        Me.lbThresholdRepTxt.TabIndex = 4
        Me.lbThresholdRepTxt.Text = """Threshold"" Replacement Text"
        Me.lbThresholdRepTxt.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbNotesKey
        '
        Me.lbNotesKey.Location = New System.Drawing.Point(8, 184)
        Me.lbNotesKey.Name = "lbNotesKey"
        Me.lbNotesKey.Size = New System.Drawing.Size(72, 24)
        Me.lbNotesKey.TabIndex = 4
        Me.lbNotesKey.Text = "Notes/Key"
        Me.lbNotesKey.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbDate
        '
        Me.lbDate.Location = New System.Drawing.Point(208, 88)
        Me.lbDate.Name = "lbDate"
        Me.lbDate.Size = New System.Drawing.Size(80, 24)
        Me.lbDate.TabIndex = 4
        Me.lbDate.Text = "Date"
        Me.lbDate.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tbChecked
        '
        Me.tbChecked.AccessibleDescription = ""
        Me.tbChecked.AccessibleName = ""
        Me.tbChecked.Location = New System.Drawing.Point(96, 120)
        Me.tbChecked.Name = "tbChecked"
        Me.tbChecked.Size = New System.Drawing.Size(104, 20)
        Me.tbChecked.TabIndex = 10
        '
        'tbApproved
        '
        Me.tbApproved.AccessibleDescription = ""
        Me.tbApproved.AccessibleName = ""
        Me.tbApproved.Location = New System.Drawing.Point(296, 120)
        Me.tbApproved.Name = "tbApproved"
        Me.tbApproved.Size = New System.Drawing.Size(104, 20)
        Me.tbApproved.TabIndex = 11
        '
        'lbApproved
        '
        Me.lbApproved.Location = New System.Drawing.Point(208, 120)
        Me.lbApproved.Name = "lbApproved"
        Me.lbApproved.Size = New System.Drawing.Size(80, 24)
        Me.lbApproved.TabIndex = 4
        Me.lbApproved.Text = "Approved By"
        Me.lbApproved.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbChecked
        '
        Me.lbChecked.Location = New System.Drawing.Point(8, 120)
        Me.lbChecked.Name = "lbChecked"
        Me.lbChecked.Size = New System.Drawing.Size(80, 24)
        Me.lbChecked.TabIndex = 4
        Me.lbChecked.Text = "Checked By"
        Me.lbChecked.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmdOK
        '
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(405, 350)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 18
        Me.cmdOK.Text = "OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(517, 350)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 19
        Me.cmdCancel.Text = "Cancel"
        '
        'cmdHelp
        '
        Me.cmdHelp.Enabled = False
        Me.cmdHelp.Location = New System.Drawing.Point(605, 350)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(75, 23)
        Me.cmdHelp.TabIndex = 20
        Me.cmdHelp.Text = "Help"
        Me.cmdHelp.Visible = False
        '
        'cmdReset
        '
        Me.cmdReset.DialogResult = System.Windows.Forms.DialogResult.Retry
        Me.cmdReset.Enabled = False
        Me.cmdReset.Location = New System.Drawing.Point(717, 350)
        Me.cmdReset.Name = "cmdReset"
        Me.cmdReset.Size = New System.Drawing.Size(75, 23)
        Me.cmdReset.TabIndex = 21
        Me.cmdReset.Text = "Reset"
        Me.cmdReset.Visible = False
        '
        'gbOutputType
        '
        Me.gbOutputType.Controls.Add(Me.chkViewPDF)
        Me.gbOutputType.Controls.Add(Me.rbPreview)
        Me.gbOutputType.Controls.Add(Me.cmdPdfFile)
        Me.gbOutputType.Controls.Add(Me.tbPdfFile)
        Me.gbOutputType.Controls.Add(Me.rbPDF)
        Me.gbOutputType.Controls.Add(Me.rbPrint)
        Me.gbOutputType.Controls.Add(Me.cbBelleliaRptName)
        Me.gbOutputType.Controls.Add(Me.lbBelleliaRptNam)
        Me.gbOutputType.Controls.Add(Me.cbPrinter)
        Me.gbOutputType.Controls.Add(Me.lbPrinter)
        Me.gbOutputType.Controls.Add(Me.lbPdfFile)
        Me.gbOutputType.Location = New System.Drawing.Point(16, 192)
        Me.gbOutputType.Name = "gbOutputType"
        Me.gbOutputType.Size = New System.Drawing.Size(360, 181)
        Me.gbOutputType.TabIndex = 0
        Me.gbOutputType.TabStop = False
        Me.gbOutputType.Text = "Output Type"
        '
        'chkViewPDF
        '
        Me.chkViewPDF.AutoSize = True
        Me.chkViewPDF.Location = New System.Drawing.Point(82, 105)
        Me.chkViewPDF.Name = "chkViewPDF"
        Me.chkViewPDF.Size = New System.Drawing.Size(73, 17)
        Me.chkViewPDF.TabIndex = 18
        Me.chkViewPDF.Text = "View PDF"
        Me.chkViewPDF.UseVisualStyleBackColor = True
        '
        'rbPreview
        '
        Me.rbPreview.AutoSize = True
        Me.rbPreview.Checked = True
        Me.rbPreview.Location = New System.Drawing.Point(16, 19)
        Me.rbPreview.Name = "rbPreview"
        Me.rbPreview.Size = New System.Drawing.Size(63, 17)
        Me.rbPreview.TabIndex = 14
        Me.rbPreview.TabStop = True
        Me.rbPreview.Text = "Preview"
        Me.rbPreview.UseVisualStyleBackColor = True
        '
        'cmdPdfFile
        '
        Me.cmdPdfFile.Location = New System.Drawing.Point(328, 76)
        Me.cmdPdfFile.Name = "cmdPdfFile"
        Me.cmdPdfFile.Size = New System.Drawing.Size(24, 24)
        Me.cmdPdfFile.TabIndex = 16
        Me.cmdPdfFile.Text = "..."
        '
        'tbPdfFile
        '
        Me.tbPdfFile.Location = New System.Drawing.Point(112, 79)
        Me.tbPdfFile.Name = "tbPdfFile"
        Me.tbPdfFile.Size = New System.Drawing.Size(208, 20)
        Me.tbPdfFile.TabIndex = 5
        '
        'rbPDF
        '
        Me.rbPDF.Location = New System.Drawing.Point(16, 76)
        Me.rbPDF.Name = "rbPDF"
        Me.rbPDF.Size = New System.Drawing.Size(48, 24)
        Me.rbPDF.TabIndex = 16
        Me.rbPDF.Text = "PDF"
        '
        'rbPrint
        '
        Me.rbPrint.Location = New System.Drawing.Point(16, 44)
        Me.rbPrint.Name = "rbPrint"
        Me.rbPrint.Size = New System.Drawing.Size(48, 24)
        Me.rbPrint.TabIndex = 15
        Me.rbPrint.Text = "Print"
        '
        'cbBelleliaRptName
        '
        Me.cbBelleliaRptName.Location = New System.Drawing.Point(64, 134)
        Me.cbBelleliaRptName.Name = "cbBelleliaRptName"
        Me.cbBelleliaRptName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbBelleliaRptName.Size = New System.Drawing.Size(288, 21)
        Me.cbBelleliaRptName.TabIndex = 17
        Me.cbBelleliaRptName.Tag = ""
        '
        'lbBelleliaRptNam
        '
        Me.lbBelleliaRptNam.Location = New System.Drawing.Point(17, 131)
        Me.lbBelleliaRptNam.Name = "lbBelleliaRptNam"
        Me.lbBelleliaRptNam.Size = New System.Drawing.Size(40, 24)
        Me.lbBelleliaRptNam.TabIndex = 4
        Me.lbBelleliaRptNam.Text = "Report"
        Me.lbBelleliaRptNam.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cbPrinter
        '
        Me.cbPrinter.Location = New System.Drawing.Point(112, 44)
        Me.cbPrinter.Name = "cbPrinter"
        Me.cbPrinter.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cbPrinter.Size = New System.Drawing.Size(240, 21)
        Me.cbPrinter.TabIndex = 0
        Me.cbPrinter.Tag = ""
        Me.cbPrinter.Visible = False
        '
        'lbPrinter
        '
        Me.lbPrinter.Location = New System.Drawing.Point(64, 44)
        Me.lbPrinter.Name = "lbPrinter"
        Me.lbPrinter.Size = New System.Drawing.Size(48, 24)
        Me.lbPrinter.TabIndex = 4
        Me.lbPrinter.Text = "Printer"
        Me.lbPrinter.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lbPrinter.Visible = False
        '
        'lbPdfFile
        '
        Me.lbPdfFile.Location = New System.Drawing.Point(64, 76)
        Me.lbPdfFile.Name = "lbPdfFile"
        Me.lbPdfFile.Size = New System.Drawing.Size(48, 24)
        Me.lbPdfFile.TabIndex = 4
        Me.lbPdfFile.Text = "File"
        Me.lbPdfFile.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmCrossTab
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(815, 385)
        Me.Controls.Add(Me.gbOutputType)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.gbFormating)
        Me.Controls.Add(Me.gbQueryInfo)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdHelp)
        Me.Controls.Add(Me.cmdReset)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmCrossTab"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "belleLia Contaminated Land Tool - Cross Tab Reports Definition"
        Me.gbQueryInfo.ResumeLayout(False)
        Me.gbFormating.ResumeLayout(False)
        Me.gbFormating.PerformLayout()
        Me.gbOutputType.ResumeLayout(False)
        Me.gbOutputType.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SavePDF As System.Windows.Forms.SaveFileDialog
    Friend WithEvents gbQueryInfo As System.Windows.Forms.GroupBox
    Friend WithEvents cbLoca As System.Windows.Forms.ComboBox
    Friend WithEvents lbLoca As System.Windows.Forms.Label
    Friend WithEvents cbGroupBy As System.Windows.Forms.ComboBox
    Friend WithEvents lbGroupBy As System.Windows.Forms.Label
    Friend WithEvents lbDetermGroup As System.Windows.Forms.Label
    Friend WithEvents gbFormating As System.Windows.Forms.GroupBox
    Friend WithEvents tbTitle As System.Windows.Forms.TextBox
    Friend WithEvents lbTitle As System.Windows.Forms.Label
    Friend WithEvents lbTableNo As System.Windows.Forms.Label
    Friend WithEvents tbThresholdRepTxt As System.Windows.Forms.TextBox
    Friend WithEvents lbThresholdRepTxt As System.Windows.Forms.Label
    Friend WithEvents lbNotesKey As System.Windows.Forms.Label
    Friend WithEvents lbDate As System.Windows.Forms.Label
    Friend WithEvents tbChecked As System.Windows.Forms.TextBox
    Friend WithEvents tbApproved As System.Windows.Forms.TextBox
    Friend WithEvents lbApproved As System.Windows.Forms.Label
    Friend WithEvents lbChecked As System.Windows.Forms.Label
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdReset As System.Windows.Forms.Button
    Friend WithEvents tbTable As System.Windows.Forms.TextBox
    Friend WithEvents cbDetermGroup As System.Windows.Forms.ComboBox
    Friend WithEvents tbNotesKey As System.Windows.Forms.TextBox
    Friend WithEvents gbOutputType As System.Windows.Forms.GroupBox
    Friend WithEvents cbxExclude As System.Windows.Forms.CheckBox
    Friend WithEvents lbBelleliaRptNam As System.Windows.Forms.Label
    Friend WithEvents rbPDF As System.Windows.Forms.RadioButton
    Friend WithEvents rbPrint As System.Windows.Forms.RadioButton
    Friend WithEvents cbxSuppressHigh As System.Windows.Forms.CheckBox
    Friend WithEvents cbBelleliaRptName As System.Windows.Forms.ComboBox
    Friend WithEvents cbPrinter As System.Windows.Forms.ComboBox
    Friend WithEvents lbPrinter As System.Windows.Forms.Label
    Friend WithEvents tbPdfFile As System.Windows.Forms.TextBox
    Friend WithEvents lbPdfFile As System.Windows.Forms.Label
    Friend WithEvents cmdPdfFile As System.Windows.Forms.Button
    Friend WithEvents dtpDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents rbPreview As System.Windows.Forms.RadioButton
    Friend WithEvents chkViewPDF As CheckBox
    Friend WithEvents cmdCalcStats As Button
End Class
