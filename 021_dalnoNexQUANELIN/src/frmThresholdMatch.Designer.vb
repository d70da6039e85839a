<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmThresholdMatch
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ListBoxNoMatch As System.Windows.Forms.ListBox
    Friend WithEvents cmdNoActionContinue As System.Windows.Forms.Button
    Friend WithEvents LabelList As System.Windows.Forms.Label
    Friend WithEvents LabelChoose As System.Windows.Forms.Label
    Friend WithEvents cmdAddContinue As System.Windows.Forms.Button
    Friend WithEvents cmdAddStop As System.Windows.Forms.Button
    Friend WithEvents cmdSave As System.Windows.Forms.Button
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmThresholdMatch))
        Me.ListBoxNoMatch = New System.Windows.Forms.ListBox
        Me.cmdNoActionContinue = New System.Windows.Forms.Button
        Me.LabelList = New System.Windows.Forms.Label
        Me.LabelChoose = New System.Windows.Forms.Label
        Me.cmdAddContinue = New System.Windows.Forms.Button
        Me.cmdAddStop = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdSave = New System.Windows.Forms.Button
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
        Me.SuspendLayout()
        '
        'ListBoxNoMatch
        '
        Me.ListBoxNoMatch.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListBoxNoMatch.Location = New System.Drawing.Point(16, 48)
        Me.ListBoxNoMatch.Name = "ListBoxNoMatch"
        Me.ListBoxNoMatch.Size = New System.Drawing.Size(474, 95)
        Me.ListBoxNoMatch.TabIndex = 0
        '
        'cmdNoActionContinue
        '
        Me.cmdNoActionContinue.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdNoActionContinue.DialogResult = System.Windows.Forms.DialogResult.Ignore
        Me.cmdNoActionContinue.Location = New System.Drawing.Point(16, 184)
        Me.cmdNoActionContinue.Name = "cmdNoActionContinue"
        Me.cmdNoActionContinue.Size = New System.Drawing.Size(120, 23)
        Me.cmdNoActionContinue.TabIndex = 1
        Me.cmdNoActionContinue.Text = "No Action - Continue"
        Me.ToolTip1.SetToolTip(Me.cmdNoActionContinue, "Take no action with the missing keys and continue statistics calculation.")
        '
        'LabelList
        '
        Me.LabelList.Location = New System.Drawing.Point(16, 16)
        Me.LabelList.Name = "LabelList"
        Me.LabelList.Size = New System.Drawing.Size(376, 23)
        Me.LabelList.TabIndex = 2
        Me.LabelList.Text = "There is no match for the listed keys on the Threshold List table."
        Me.LabelList.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'LabelChoose
        '
        Me.LabelChoose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LabelChoose.Location = New System.Drawing.Point(16, 152)
        Me.LabelChoose.Name = "LabelChoose"
        Me.LabelChoose.Size = New System.Drawing.Size(376, 23)
        Me.LabelChoose.TabIndex = 3
        Me.LabelChoose.Text = "Choose what action to take."
        Me.LabelChoose.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmdAddContinue
        '
        Me.cmdAddContinue.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdAddContinue.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdAddContinue.Location = New System.Drawing.Point(144, 184)
        Me.cmdAddContinue.Name = "cmdAddContinue"
        Me.cmdAddContinue.Size = New System.Drawing.Size(112, 23)
        Me.cmdAddContinue.TabIndex = 4
        Me.cmdAddContinue.Text = "Add - Continue"
        Me.ToolTip1.SetToolTip(Me.cmdAddContinue, "Add missing keys to the Threshold List and continue statistics calculation.")
        '
        'cmdAddStop
        '
        Me.cmdAddStop.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdAddStop.DialogResult = System.Windows.Forms.DialogResult.Abort
        Me.cmdAddStop.Location = New System.Drawing.Point(262, 184)
        Me.cmdAddStop.Name = "cmdAddStop"
        Me.cmdAddStop.Size = New System.Drawing.Size(120, 23)
        Me.cmdAddStop.TabIndex = 4
        Me.cmdAddStop.Text = "Add - Stop"
        Me.ToolTip1.SetToolTip(Me.cmdAddStop, "Add missing keys to the Threshold List and stop statistics calculation.")
        '
        'cmdSave
        '
        Me.cmdSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdSave.Location = New System.Drawing.Point(388, 184)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(102, 23)
        Me.cmdSave.TabIndex = 5
        Me.cmdSave.Text = "Save ..."
        Me.cmdSave.UseVisualStyleBackColor = True
        '
        'frmThresholdMatch
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(506, 222)
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.cmdAddContinue)
        Me.Controls.Add(Me.LabelChoose)
        Me.Controls.Add(Me.LabelList)
        Me.Controls.Add(Me.cmdNoActionContinue)
        Me.Controls.Add(Me.ListBoxNoMatch)
        Me.Controls.Add(Me.cmdAddStop)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmThresholdMatch"
        Me.Text = "belleLia Contaminated Land Tool - No Threshold Match"
        Me.ResumeLayout(False)

    End Sub
End Class
