''' <summary>
''' Edits a CSettings object in a modal dialog and reports whether anything was altered. Assigning
''' MySettings fills the controls and fixed-choice combos through MapSettingsToForm. OK first checks
''' that the numeric boxes convert, then MapFormToSettings copies each control back into MySettings
''' and raises the Changed flag when a compared value differs, and the form hides with an OK result.
''' Cancel hides with a Cancel result and writes nothing back. The group-by radio buttons and the
''' tab control are kept in step by the CheckedChanged and tab-page Click handlers, and the radio
''' button alone decides GroupByType.
''' </summary>
Public Class frmSettings
    ''' <summary>
    ''' Starts False in the constructor and only MapFormToSettings sets it True. Nothing shown
    ''' clears it, so it stays True across later edits of the same form instance.
    ''' </summary>
    Private _Changed As Boolean = False
    Private OriginalSettings As CSettings
    Private _Settings As CSettings
    Public Property MySettings As CSettings
        Get
            Return _Settings
        End Get
        Set(value As CSettings)
            _Settings = value
            ' Both fields receive the same incoming value. The controls are filled at once, so the
            ' property must be assigned before the form is shown, or the controls keep their
            ' designer defaults.
            OriginalSettings = value
            '--Map the incoming settings to the form
            MapSettingsToForm()
        End Set
    End Property

    '--Keep track of the tab selected
    Private Enum enTabPage
        ''' <summary>
        ''' The member order gives 0, 1 and 2, which are used directly as tab indexes, so the tab
        ''' pages must stay in this order.
        ''' </summary>
        Standard
        Range
        Depth
    End Enum

    Public ReadOnly Property Changed As Boolean
        Get
            Return _Changed
        End Get
    End Property

    Public Sub New()
        '-- This call is required by the designer.
        InitializeComponent()

        '-- Add any initialization after the InitializeComponent() call.
        _Changed = False
    End Sub

    Private Sub MapSettingsToForm()
        Try
            '--Test Scenario
            txtNumberOfCalcs.Text = MySettings.NumberOfCalculationsPerformed.ToString
            ' The combo's item list is rebuilt before its Text is set, so the saved value is shown
            ' against the current choices.
            LandUse.Load_Combo(cboLandUse)
            cboLandUse.Text = MySettings.LandUse

            '--Set the Group By Section
            Select Case MySettings.GroupByType
                ' A GroupByType that matches none of these cases leaves the tab and radio buttons
                ' at their designer state.
                Case "Standard"
                    tabGroupByType.SelectedIndex = enTabPage.Standard
                    ' Checking the radio button also fires its CheckedChanged handler, which
                    ' selects the same tab again.
                    rbStandard.Checked = True
                Case "Range"
                    tabGroupByType.SelectedIndex = enTabPage.Range
                    rbRange.Checked = True
                Case "Depth"
                    tabGroupByType.SelectedIndex = enTabPage.Depth
                    rbDepth.Checked = True
            End Select

            '--Map Range settings
            txtRangeTableName.Text = MySettings.RangeGroupByTable
            txtRangeDataField.Text = MySettings.RangeGroupByDataField
            txtRangeDepthField.Text = MySettings.RangeGroupByDepthField
            txtRangeBottomField.Text = MySettings.RangeGroupByBottomField
            Load_IncludeBounds(cboRangeIncludeBounds)
            cboRangeIncludeBounds.Text = MySettings.RangeIncludeBounds

            '--Map Depth Settings
            txtDepth.Text = MySettings.DepthGroupByDepth.ToString
            Load_Sign(cboDepthSign)
            cboDepthSign.Text = MySettings.DepthGroupBySign

            '--Statistical Controls
            txtUpperPercentileBound.Text = MySettings.UpperPercentileBound.ToString
            txtMinimumPopulation.Text = MySettings.MinimumPopulation.ToString
            txtLevelOfSignificance.Text = MySettings.LevelOfSignificance.ToString

            '--Outliers
            cbDetectOutliers.Checked = MySettings.DetectOutliers
            cbAutoExclude.Checked = MySettings.AutomaticallyExcludeOutliers

            '--Non Detect
            cbExcludeNonDetects.Checked = MySettings.ExcludeNonDetects
            ' A NumericUpDown throws when Value falls outside its Minimum to Maximum range. The
            ' catch below then rewraps that error.
            nudSubstitutionPercentage.Value = CInt(MySettings.NonDetectPercent)

            '--Options
            cbSuppressMsgBox.Checked = MySettings.SuppressMessageBox
            cbSuppressCalcOnSave.Checked = MySettings.SuppressCalcOnSave

            '--Test Scenario
            Load_TestScenario(cboTestScenario)
            cboTestScenario.Text = MySettings.TestScenario

        Catch ex As Exception
            ' Only the message text is carried over and the original exception is not attached, so
            ' the stack trace of the failing line is lost. The same pattern is used throughout the
            ' form.
            Throw New Exception("Error in MapSettingsToForm:" & ex.Message)
        End Try
    End Sub

    Private Sub MapFormToSettings()
        Try
            '--Land Use
            If MySettings.LandUse <> cboLandUse.Text Then
                MySettings.LandUse = cboLandUse.Text
                _Changed = True
            End If

            '--Group By Type
            Dim strGroupByType As String
            If rbStandard.Checked Then
                strGroupByType = "Standard"
            ElseIf rbRange.Checked Then
                strGroupByType = "Range"
            ElseIf rbDepth.Checked Then
                strGroupByType = "Depth"
            Else
                ' With no radio button checked, GroupByType becomes an empty string and counts as
                ' a change if it was set before.
                strGroupByType = ""
            End If
            If MySettings.GroupByType <> strGroupByType Then
                MySettings.GroupByType = strGroupByType
                _Changed = True
            End If


            '--Map Range settings
            If MySettings.RangeGroupByTable <> txtRangeTableName.Text Then
                MySettings.RangeGroupByTable = txtRangeTableName.Text
                _Changed = True
            End If
            If MySettings.RangeGroupByDataField <> txtRangeDataField.Text Then
                MySettings.RangeGroupByDataField = txtRangeDataField.Text
                _Changed = True
            End If
            If MySettings.RangeGroupByDepthField <> txtRangeDepthField.Text Then
                MySettings.RangeGroupByDepthField = txtRangeDepthField.Text
                _Changed = True
            End If
            If MySettings.RangeGroupByBottomField <> txtRangeBottomField.Text Then
                MySettings.RangeGroupByBottomField = txtRangeBottomField.Text
                _Changed = True
            End If
            If MySettings.RangeIncludeBounds <> cboRangeIncludeBounds.Text Then
                MySettings.RangeIncludeBounds = cboRangeIncludeBounds.Text
                _Changed = True
            End If

            '--Map Depth Settings
            If MySettings.DepthGroupByDepth <> txtDepth.Text Then
                MySettings.DepthGroupByDepth = txtDepth.Text
                _Changed = True
            End If

            If MySettings.DepthGroupBySign <> cboDepthSign.Text Then
                MySettings.DepthGroupBySign = cboDepthSign.Text
                _Changed = True
            End If

            '--Statistical Controls
            If MySettings.UpperPercentileBound <> CType(txtUpperPercentileBound.Text, Int16) Then
                MySettings.UpperPercentileBound = txtUpperPercentileBound.Text
                _Changed = True
            End If

            ' MinimumPopulation is checked as Int32, so it accepts values above 32767 that the
            ' Int16 fields would reject.
            If MySettings.MinimumPopulation <> CType(txtMinimumPopulation.Text, Int32) Then
                MySettings.MinimumPopulation = txtMinimumPopulation.Text
                _Changed = True
            End If

            If MySettings.LevelOfSignificance <> CType(txtLevelOfSignificance.Text, Int16) Then
                MySettings.LevelOfSignificance = txtLevelOfSignificance.Text
                _Changed = True
            End If

            '--Outliers
            If MySettings.DetectOutliers <> cbDetectOutliers.Checked Then
                MySettings.DetectOutliers = cbDetectOutliers.Checked
                _Changed = True
            End If
            If MySettings.AutomaticallyExcludeOutliers <> cbAutoExclude.Checked Then
                MySettings.AutomaticallyExcludeOutliers = cbAutoExclude.Checked
                _Changed = True
            End If

            '--Non Detect
            If MySettings.ExcludeNonDetects <> cbExcludeNonDetects.Checked Then
                MySettings.ExcludeNonDetects = cbExcludeNonDetects.Checked
                _Changed = True
            End If

            ' The decimal from the spinner is converted to Int16 both for the comparison and for
            ' the stored value.
            If MySettings.NonDetectPercent <> Convert.ToInt16(nudSubstitutionPercentage.Value) Then
                MySettings.NonDetectPercent = Convert.ToInt16(nudSubstitutionPercentage.Value)
                _Changed = True
            End If

            '--Options
            MySettings.SuppressMessageBox = cbSuppressMsgBox.Checked
            MySettings.SuppressCalcOnSave = cbSuppressCalcOnSave.Checked

            '--Test Scenario
            If MySettings.TestScenario <> cboTestScenario.Text.Trim Then
                ' The compare and the stored value both use trimmed text, so "Planning "
                ' is no change from "Planning".
                MySettings.TestScenario = cboTestScenario.Text.Trim
                _Changed = True
            End If

        Catch ex As Exception
            Throw New Exception("Error in MapFormToSettings:" & ex.Message)
        End Try
    End Sub

    Private Sub Load_IncludeBounds(ByRef proCombo As ComboBox)
        Try
            ' Clearing first keeps repeated MySettings assignments from adding duplicate entries.
            proCombo.Items.Clear()
            proCombo.Items.Add("Bottom")
            proCombo.Items.Add("Top")
        Catch ex As Exception
            Throw New Exception("Error in Load_IncludeBounds:" & ex.Message)
        End Try
    End Sub

    Private Sub Load_Sign(ByRef proCombo As ComboBox)
        Try
            proCombo.Items.Clear()
            ' These six operator strings are the only choices offered for DepthGroupBySign.
            proCombo.Items.Add("<")
            proCombo.Items.Add(">")
            proCombo.Items.Add("<=")
            proCombo.Items.Add(">=")
            proCombo.Items.Add("=")
            proCombo.Items.Add("<>")
        Catch ex As Exception
            Throw New Exception("Error in Load_Sign:" & ex.Message)
        End Try
    End Sub

    Private Sub Load_TestScenario(ByRef combo As ComboBox)
        Try
            combo.Items.Clear()
            combo.Items.Add("Planning")
            combo.Items.Add("Part 2A")
        Catch ex As Exception
            Throw New Exception("Error in Load_TestScenario:" & ex.Message)
        End Try
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        '--Check the numeric boxes convert before any setting is written
        Dim chkUpper As Int16
        Dim chkPopulation As Int32
        Dim chkLevel As Int16
        Dim chkDepth As Double
        Try
            ' All four conversions run before MapFormToSettings, so one bad box writes no setting
            ' at all. For example, "12a" in the population box fails here, shows the message and
            ' keeps the dialog open. So does "40000" in an Int16 box, which overflows.
            chkDepth = CType(txtDepth.Text, Double)
            chkUpper = CType(txtUpperPercentileBound.Text, Int16)
            chkPopulation = CType(txtMinimumPopulation.Text, Int32)
            chkLevel = CType(txtLevelOfSignificance.Text, Int16)
        Catch ex As Exception
            MessageBox.Show("Please enter numbers for the depth and statistical settings.", Me.Text)
            Exit Sub
        End Try
        Try
            MapFormToSettings()
            ' The dialog result tells the caller which button ended the dialog. The form is hidden
            ' rather than closed, so Changed and MySettings can still be read afterwards.
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Hide()
        Catch ex As Exception
            Throw New Exception("Error in cmdOK_Click:" & ex.Message)
        End Try
    End Sub


    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        ' Cancel skips MapFormToSettings, so controls edited before Cancel are refilled from
        ' MySettings only when the property is assigned again.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Hide()
    End Sub

    Private Sub rbStandard_CheckedChanged(sender As Object, e As EventArgs) Handles rbStandard.CheckedChanged
        If rbStandard.Checked Then
            ' Selecting a radio button brings its matching tab forward, using the enum value as
            ' the tab index.
            tabGroupByType.SelectedIndex = enTabPage.Standard
        End If
    End Sub

    Private Sub rbRange_CheckedChanged(sender As Object, e As EventArgs) Handles rbRange.CheckedChanged
        If rbRange.Checked Then
            tabGroupByType.SelectedIndex = enTabPage.Range
        End If
    End Sub

    Private Sub rbDepth_CheckedChanged(sender As Object, e As EventArgs) Handles rbDepth.CheckedChanged
        If rbDepth.Checked Then
            tabGroupByType.SelectedIndex = enTabPage.Depth
        End If
    End Sub

    Private Sub TabPage1_Click(sender As Object, e As EventArgs) Handles TabPage1.Click
        ' Clicking the body of a page checks its radio button, whose handler then keeps the tab
        ' selection in step.
        rbStandard.Checked = True
    End Sub

    Private Sub TabPage2_Click(sender As Object, e As EventArgs) Handles TabPage2.Click
        rbRange.Checked = True
    End Sub

    Private Sub TabPage3_Click(sender As Object, e As EventArgs) Handles TabPage3.Click
        rbDepth.Checked = True
    End Sub

    ''' <summary>
    ''' This handler does nothing, so switching tabs by their headers leaves the radio buttons, and
    ''' therefore GroupByType, as they were.
    ''' </summary>
    Private Sub tabGroupByType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tabGroupByType.SelectedIndexChanged

    End Sub
End Class
