<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSettings
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSettings))
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtNumberOfCalcs = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.rbDepth = New System.Windows.Forms.RadioButton()
        Me.rbRange = New System.Windows.Forms.RadioButton()
        Me.rbStandard = New System.Windows.Forms.RadioButton()
        Me.tabGroupByType = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.cboRangeIncludeBounds = New System.Windows.Forms.ComboBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.txtRangeBottomField = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtRangeDepthField = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtRangeDataField = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtRangeTableName = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.cboDepthSign = New System.Windows.Forms.ComboBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtDepth = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.txtLevelOfSignificance = New System.Windows.Forms.TextBox()
        Me.txtMinimumPopulation = New System.Windows.Forms.TextBox()
        Me.txtUpperPercentileBound = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.cbAutoExclude = New System.Windows.Forms.CheckBox()
        Me.cbDetectOutliers = New System.Windows.Forms.CheckBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.nudSubstitutionPercentage = New System.Windows.Forms.NumericUpDown()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.cbExcludeNonDetects = New System.Windows.Forms.CheckBox()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.cbSuppressCalcOnSave = New System.Windows.Forms.CheckBox()
        Me.cbSuppressMsgBox = New System.Windows.Forms.CheckBox()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cboLandUse = New System.Windows.Forms.ComboBox()
        Me.cboTestScenario = New System.Windows.Forms.ComboBox()
        Me.GroupBox1.SuspendLayout()
        Me.tabGroupByType.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        CType(Me.nudSubstitutionPercentage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 19)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(159, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Number of One-Step calcs done"
        '
        'txtNumberOfCalcs
        '
        Me.txtNumberOfCalcs.Enabled = False
        Me.txtNumberOfCalcs.Location = New System.Drawing.Point(181, 16)
        Me.txtNumberOfCalcs.Name = "txtNumberOfCalcs"
        Me.txtNumberOfCalcs.Size = New System.Drawing.Size(104, 20)
        Me.txtNumberOfCalcs.TabIndex = 3
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.rbDepth)
        Me.GroupBox1.Controls.Add(Me.rbRange)
        Me.GroupBox1.Controls.Add(Me.rbStandard)
        Me.GroupBox1.Controls.Add(Me.tabGroupByType)
        Me.GroupBox1.Location = New System.Drawing.Point(19, 57)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(321, 291)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Group By"
        '
        'rbDepth
        '
        Me.rbDepth.AutoSize = True
        Me.rbDepth.Location = New System.Drawing.Point(212, 26)
        Me.rbDepth.Name = "rbDepth"
        Me.rbDepth.Size = New System.Drawing.Size(54, 17)
        Me.rbDepth.TabIndex = 5
        Me.rbDepth.TabStop = True
        Me.rbDepth.Text = "Depth"
        Me.rbDepth.UseVisualStyleBackColor = True
        '
        'rbRange
        '
        Me.rbRange.AutoSize = True
        Me.rbRange.Location = New System.Drawing.Point(117, 26)
        Me.rbRange.Name = "rbRange"
        Me.rbRange.Size = New System.Drawing.Size(57, 17)
        Me.rbRange.TabIndex = 4
        Me.rbRange.TabStop = True
        Me.rbRange.Text = "Range"
        Me.rbRange.UseVisualStyleBackColor = True
        '
        'rbStandard
        '
        Me.rbStandard.AutoSize = True
        Me.rbStandard.Location = New System.Drawing.Point(10, 26)
        Me.rbStandard.Name = "rbStandard"
        Me.rbStandard.Size = New System.Drawing.Size(68, 17)
        Me.rbStandard.TabIndex = 3
        Me.rbStandard.TabStop = True
        Me.rbStandard.Text = "Standard"
        Me.rbStandard.UseVisualStyleBackColor = True
        '
        'tabGroupByType
        '
        Me.tabGroupByType.Controls.Add(Me.TabPage1)
        Me.tabGroupByType.Controls.Add(Me.TabPage2)
        Me.tabGroupByType.Controls.Add(Me.TabPage3)
        Me.tabGroupByType.Location = New System.Drawing.Point(14, 54)
        Me.tabGroupByType.Name = "tabGroupByType"
        Me.tabGroupByType.SelectedIndex = 0
        Me.tabGroupByType.Size = New System.Drawing.Size(298, 225)
        Me.tabGroupByType.TabIndex = 2
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(290, 199)
        Me.TabPage1.TabIndex = 3
        Me.TabPage1.Text = "Standard"
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage2.Controls.Add(Me.cboRangeIncludeBounds)
        Me.TabPage2.Controls.Add(Me.Label14)
        Me.TabPage2.Controls.Add(Me.txtRangeBottomField)
        Me.TabPage2.Controls.Add(Me.Label7)
        Me.TabPage2.Controls.Add(Me.txtRangeDepthField)
        Me.TabPage2.Controls.Add(Me.Label6)
        Me.TabPage2.Controls.Add(Me.txtRangeDataField)
        Me.TabPage2.Controls.Add(Me.Label5)
        Me.TabPage2.Controls.Add(Me.txtRangeTableName)
        Me.TabPage2.Controls.Add(Me.Label4)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(290, 199)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Range"
        '
        'cboRangeIncludeBounds
        '
        Me.cboRangeIncludeBounds.FormattingEnabled = True
        Me.cboRangeIncludeBounds.Location = New System.Drawing.Point(99, 133)
        Me.cboRangeIncludeBounds.Name = "cboRangeIncludeBounds"
        Me.cboRangeIncludeBounds.Size = New System.Drawing.Size(165, 21)
        Me.cboRangeIncludeBounds.TabIndex = 9
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(7, 136)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(81, 13)
        Me.Label14.TabIndex = 8
        Me.Label14.Text = "Include Bounds"
        '
        'txtRangeBottomField
        '
        Me.txtRangeBottomField.Location = New System.Drawing.Point(99, 103)
        Me.txtRangeBottomField.Name = "txtRangeBottomField"
        Me.txtRangeBottomField.Size = New System.Drawing.Size(165, 20)
        Me.txtRangeBottomField.TabIndex = 7
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(7, 106)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(65, 13)
        Me.Label7.TabIndex = 6
        Me.Label7.Text = "Bottom Field"
        '
        'txtRangeDepthField
        '
        Me.txtRangeDepthField.Location = New System.Drawing.Point(99, 73)
        Me.txtRangeDepthField.Name = "txtRangeDepthField"
        Me.txtRangeDepthField.Size = New System.Drawing.Size(165, 20)
        Me.txtRangeDepthField.TabIndex = 5
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(7, 76)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(61, 13)
        Me.Label6.TabIndex = 4
        Me.Label6.Text = "Depth Field"
        '
        'txtRangeDataField
        '
        Me.txtRangeDataField.Location = New System.Drawing.Point(99, 43)
        Me.txtRangeDataField.Name = "txtRangeDataField"
        Me.txtRangeDataField.Size = New System.Drawing.Size(165, 20)
        Me.txtRangeDataField.TabIndex = 3
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(7, 46)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(55, 13)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "Data Field"
        '
        'txtRangeTableName
        '
        Me.txtRangeTableName.Location = New System.Drawing.Point(99, 13)
        Me.txtRangeTableName.Name = "txtRangeTableName"
        Me.txtRangeTableName.Size = New System.Drawing.Size(165, 20)
        Me.txtRangeTableName.TabIndex = 1
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(7, 16)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(34, 13)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Table"
        '
        'TabPage3
        '
        Me.TabPage3.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage3.Controls.Add(Me.cboDepthSign)
        Me.TabPage3.Controls.Add(Me.Label9)
        Me.TabPage3.Controls.Add(Me.txtDepth)
        Me.TabPage3.Controls.Add(Me.Label8)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(290, 199)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Depth"
        '
        'cboDepthSign
        '
        Me.cboDepthSign.FormattingEnabled = True
        Me.cboDepthSign.Location = New System.Drawing.Point(71, 38)
        Me.cboDepthSign.Name = "cboDepthSign"
        Me.cboDepthSign.Size = New System.Drawing.Size(121, 21)
        Me.cboDepthSign.TabIndex = 3
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(16, 41)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(28, 13)
        Me.Label9.TabIndex = 2
        Me.Label9.Text = "Sign"
        '
        'txtDepth
        '
        Me.txtDepth.Location = New System.Drawing.Point(73, 12)
        Me.txtDepth.Name = "txtDepth"
        Me.txtDepth.Size = New System.Drawing.Size(119, 20)
        Me.txtDepth.TabIndex = 1
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(13, 15)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(53, 13)
        Me.Label8.TabIndex = 0
        Me.Label8.Text = "Depth (m)"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtLevelOfSignificance)
        Me.GroupBox2.Controls.Add(Me.txtMinimumPopulation)
        Me.GroupBox2.Controls.Add(Me.txtUpperPercentileBound)
        Me.GroupBox2.Controls.Add(Me.Label12)
        Me.GroupBox2.Controls.Add(Me.Label11)
        Me.GroupBox2.Controls.Add(Me.Label10)
        Me.GroupBox2.Location = New System.Drawing.Point(347, 77)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(290, 119)
        Me.GroupBox2.TabIndex = 5
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Statistical Controls"
        '
        'txtLevelOfSignificance
        '
        Me.txtLevelOfSignificance.Location = New System.Drawing.Point(177, 77)
        Me.txtLevelOfSignificance.Name = "txtLevelOfSignificance"
        Me.txtLevelOfSignificance.Size = New System.Drawing.Size(49, 20)
        Me.txtLevelOfSignificance.TabIndex = 5
        '
        'txtMinimumPopulation
        '
        Me.txtMinimumPopulation.Location = New System.Drawing.Point(177, 49)
        Me.txtMinimumPopulation.Name = "txtMinimumPopulation"
        Me.txtMinimumPopulation.Size = New System.Drawing.Size(49, 20)
        Me.txtMinimumPopulation.TabIndex = 4
        '
        'txtUpperPercentileBound
        '
        Me.txtUpperPercentileBound.Location = New System.Drawing.Point(177, 21)
        Me.txtUpperPercentileBound.Name = "txtUpperPercentileBound"
        Me.txtUpperPercentileBound.Size = New System.Drawing.Size(49, 20)
        Me.txtUpperPercentileBound.TabIndex = 3
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(7, 80)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(158, 13)
        Me.Label12.TabIndex = 2
        Me.Label12.Text = "Level of Significance (alpha) (%)"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(7, 52)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(101, 13)
        Me.Label11.TabIndex = 1
        Me.Label11.Text = "Minimum Population"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(7, 24)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(137, 13)
        Me.Label10.TabIndex = 0
        Me.Label10.Text = "Upper Percentile Bound (%)"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.cbAutoExclude)
        Me.GroupBox3.Controls.Add(Me.cbDetectOutliers)
        Me.GroupBox3.Location = New System.Drawing.Point(347, 202)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(290, 67)
        Me.GroupBox3.TabIndex = 6
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Outliers"
        '
        'cbAutoExclude
        '
        Me.cbAutoExclude.AutoSize = True
        Me.cbAutoExclude.Location = New System.Drawing.Point(14, 44)
        Me.cbAutoExclude.Name = "cbAutoExclude"
        Me.cbAutoExclude.Size = New System.Drawing.Size(226, 17)
        Me.cbAutoExclude.TabIndex = 1
        Me.cbAutoExclude.Text = "Automatically Exclude Outliers in One-Step"
        Me.cbAutoExclude.UseVisualStyleBackColor = True
        '
        'cbDetectOutliers
        '
        Me.cbDetectOutliers.AutoSize = True
        Me.cbDetectOutliers.Location = New System.Drawing.Point(14, 20)
        Me.cbDetectOutliers.Name = "cbDetectOutliers"
        Me.cbDetectOutliers.Size = New System.Drawing.Size(181, 17)
        Me.cbDetectOutliers.TabIndex = 0
        Me.cbDetectOutliers.Text = "Detect Outliers (Exclude Outliers)"
        Me.cbDetectOutliers.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.nudSubstitutionPercentage)
        Me.GroupBox4.Controls.Add(Me.Label13)
        Me.GroupBox4.Controls.Add(Me.cbExcludeNonDetects)
        Me.GroupBox4.Location = New System.Drawing.Point(347, 275)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(290, 85)
        Me.GroupBox4.TabIndex = 7
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Non-Detect"
        '
        'nudSubstitutionPercentage
        '
        Me.nudSubstitutionPercentage.Location = New System.Drawing.Point(169, 41)
        Me.nudSubstitutionPercentage.Name = "nudSubstitutionPercentage"
        Me.nudSubstitutionPercentage.Size = New System.Drawing.Size(57, 20)
        Me.nudSubstitutionPercentage.TabIndex = 2
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(30, 43)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(120, 13)
        Me.Label13.TabIndex = 1
        Me.Label13.Text = "Substitution Percentage"
        '
        'cbExcludeNonDetects
        '
        Me.cbExcludeNonDetects.AutoSize = True
        Me.cbExcludeNonDetects.Location = New System.Drawing.Point(14, 19)
        Me.cbExcludeNonDetects.Name = "cbExcludeNonDetects"
        Me.cbExcludeNonDetects.Size = New System.Drawing.Size(127, 17)
        Me.cbExcludeNonDetects.TabIndex = 0
        Me.cbExcludeNonDetects.Text = "Exclude Non-Detects"
        Me.cbExcludeNonDetects.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.cbSuppressCalcOnSave)
        Me.GroupBox5.Controls.Add(Me.cbSuppressMsgBox)
        Me.GroupBox5.Location = New System.Drawing.Point(346, 366)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(291, 88)
        Me.GroupBox5.TabIndex = 8
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Options"
        '
        'cbSuppressCalcOnSave
        '
        Me.cbSuppressCalcOnSave.AutoSize = True
        Me.cbSuppressCalcOnSave.Location = New System.Drawing.Point(14, 43)
        Me.cbSuppressCalcOnSave.Name = "cbSuppressCalcOnSave"
        Me.cbSuppressCalcOnSave.Size = New System.Drawing.Size(213, 17)
        Me.cbSuppressCalcOnSave.TabIndex = 1
        Me.cbSuppressCalcOnSave.Text = "Suppress Statistics Calculation on Save"
        Me.cbSuppressCalcOnSave.UseVisualStyleBackColor = True
        '
        'cbSuppressMsgBox
        '
        Me.cbSuppressMsgBox.AutoSize = True
        Me.cbSuppressMsgBox.Location = New System.Drawing.Point(14, 19)
        Me.cbSuppressMsgBox.Name = "cbSuppressMsgBox"
        Me.cbSuppressMsgBox.Size = New System.Drawing.Size(160, 17)
        Me.cbSuppressMsgBox.TabIndex = 0
        Me.cbSuppressMsgBox.Text = "Suppress QUANELIN Message Box"
        Me.cbSuppressMsgBox.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(13, 503)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 9
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(100, 503)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 10
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.Label3)
        Me.GroupBox6.Controls.Add(Me.cboLandUse)
        Me.GroupBox6.Controls.Add(Me.cboTestScenario)
        Me.GroupBox6.Location = New System.Drawing.Point(19, 354)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(321, 100)
        Me.GroupBox6.TabIndex = 11
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Test Scenario"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(11, 47)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(73, 13)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Threshold Set"
        '
        'cboLandUse
        '
        Me.cboLandUse.FormattingEnabled = True
        Me.cboLandUse.Location = New System.Drawing.Point(14, 68)
        Me.cboLandUse.Name = "cboLandUse"
        Me.cboLandUse.Size = New System.Drawing.Size(294, 21)
        Me.cboLandUse.TabIndex = 2
        '
        'cboTestScenario
        '
        Me.cboTestScenario.FormattingEnabled = True
        Me.cboTestScenario.Location = New System.Drawing.Point(14, 19)
        Me.cboTestScenario.Name = "cboTestScenario"
        Me.cboTestScenario.Size = New System.Drawing.Size(294, 21)
        Me.cboTestScenario.TabIndex = 0
        '
        'frmSettings
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(659, 538)
        Me.Controls.Add(Me.GroupBox6)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.txtNumberOfCalcs)
        Me.Controls.Add(Me.Label2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSettings"
        Me.Text = "Contaminated Land Tool Settings"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.tabGroupByType.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        CType(Me.nudSubstitutionPercentage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label2 As Label
    Friend WithEvents txtNumberOfCalcs As TextBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents tabGroupByType As TabControl
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents txtRangeBottomField As TextBox
    Friend WithEvents Label7 As Label
    Friend WithEvents txtRangeDepthField As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents txtRangeDataField As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents txtRangeTableName As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents TabPage3 As TabPage
    Friend WithEvents cboDepthSign As ComboBox
    Friend WithEvents Label9 As Label
    Friend WithEvents txtDepth As TextBox
    Friend WithEvents Label8 As Label
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents txtLevelOfSignificance As TextBox
    Friend WithEvents txtMinimumPopulation As TextBox
    Friend WithEvents txtUpperPercentileBound As TextBox
    Friend WithEvents Label12 As Label
    Friend WithEvents Label11 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents cbDetectOutliers As CheckBox
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents nudSubstitutionPercentage As NumericUpDown
    Friend WithEvents Label13 As Label
    Friend WithEvents cbExcludeNonDetects As CheckBox
    Friend WithEvents GroupBox5 As GroupBox
    Friend WithEvents cbSuppressCalcOnSave As CheckBox
    Friend WithEvents cbSuppressMsgBox As CheckBox
    Friend WithEvents cmdOK As Button
    Friend WithEvents cmdCancel As Button
    Friend WithEvents cboRangeIncludeBounds As ComboBox
    Friend WithEvents Label14 As Label
    Friend WithEvents rbDepth As RadioButton
    Friend WithEvents rbRange As RadioButton
    Friend WithEvents rbStandard As RadioButton
    Friend WithEvents GroupBox6 As GroupBox
    Friend WithEvents cboTestScenario As ComboBox
    Friend WithEvents Label3 As Label
    Friend WithEvents cboLandUse As ComboBox
    Friend WithEvents cbAutoExclude As CheckBox
    Friend WithEvents TabPage1 As TabPage
End Class
