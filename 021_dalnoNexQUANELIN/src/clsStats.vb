' Calculates contaminated-land statistics from contaminant records in a DAO database, and each
' public routine is called by name through a host rules object. StartClass keeps that object in
' the shared goBelleliaRulesData, which the other routines read for the database and project ID
' and write for Success and ErrorMessage. Each calculation checks batch mode, licence and data,
' populates the non-detect, outlier and distribution tables, rebuilds CLEA through StatsRunFnB,
' then fills counts with StatsCount. Settings.NumberOfCalculationsPerformed carries the pass
' number between calls. CrossTabPopTables pivots filtered rows four ways, merges formatting codes
' and runs a generated script.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Access.Dao
Imports dalnoNex.Dialogs
Imports dalnoNex.Dialogs.DbSelect8
Imports dalnoNex.DAL

''' <summary>
''' The fixed Guid attribute gives the class a constant identity when it is exposed through COM, so
''' rebuilding the project does not change how the host finds it.
''' </summary>
<Guid("E2D8A744-5E17-4625-BCB1-868E2AAD1FA8")> Public Class clsStats

    Private Const s_FSub_Division As String = "SubDivision"

    Private Const s_FTempTab As String = "TempTab"
    'gReport Type:
    Private Const s_Text As String = "text"
    Private Const s_Double As String = "double"
    Private Const s_Integer As String = "integer"
    ''' <summary>
    ''' Column alias read back when counting non-blank cells per result column in CrossTabPopTables;
    ''' it must match the "AS CountNonBlank" text built into that query.
    ''' </summary>
    Private Const s_FCountNonBlank As String = "CountNonBlank"

    ''' <summary>
    ''' Every instance starts with its own CSettings object. The calculation routines call
    ''' GetSettings on it before reading options, and CSET_FromAddIn may replace it with the object
    ''' edited in the settings form.
    ''' </summary>
    Public Sub New()
        Settings = New CSettings()
    End Sub

    ''' <summary>
    ''' Entry point from the host. pgINTRules supplies the procedure name and also receives the
    ''' outcome. It is typed Object, so every member access on it is late bound, and a missing
    ''' member fails only at run time, where the Catch reports it.
    ''' </summary>
    Public Sub StartClass(ByRef pgINTRules As Object)
        Try
            Dim sProjectIdField As String = ""
            Dim sProjectDescField As String = ""

            ' The shared goBelleliaRulesData is what every other routine reads, so it must be set
            ' before the dispatch below. A routine called directly, without StartClass, uses
            ' whatever object was stored last.
            goBelleliaRulesData = pgINTRules

            ' When EnterpriseDB returns True, the values held by the two local strings after the
            ' call are stored as the project ID and description field names, and _ProPlus is set.
            ' Otherwise those fields keep their earlier values.
            If goBelleliaRulesData.EnterpriseDB(sProjectIdField, sProjectDescField) Then
                _ProPlus = True
                _ProjectIdField = sProjectIdField
                _ProjectDescField = sProjectDescField
                GetProjectIdAndDescription(goBelleliaRulesData.EnterpriseCurrPrjID)
            End If

            ' Import and Convert batch runs report success without dispatching any procedure.
            ' Every other mode, including gr_BatchMode_ReCalc, falls through to the CallByName
            ' dispatch.
            Select Case goBelleliaRulesData.BatchModeType
                Case grBatchModeType.gr_BatchMode_Import
                    pgINTRules.Success = True
                    Exit Sub
                Case grBatchModeType.gr_BatchMode_Convert
                    pgINTRules.Success = True
                    Exit Sub
            End Select

            'Call the named procedure as a string
            'This is to allow action from the GIF (Graphical Interface)
            CallByName(Me, goBelleliaRulesData.ProcedureName, CallType.Method)

            ' The called routines report through goBelleliaRulesData, so their outcome is copied
            ' back to the caller's object. An exception skips this copy, and the Catch reports
            ' the failure instead.
            pgINTRules.Success = goBelleliaRulesData.Success
            pgINTRules.ErrorMessage = goBelleliaRulesData.ErrorMessage
        Catch ex As Exception
            ' A failure anywhere is reported as Success False with the exception text. This
            ' includes a procedure name that matches no public method of this class callable
            ' without arguments.
            pgINTRules.Success = False
            pgINTRules.ErrorMessage = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Calculation run after the CLEA table is saved. With outlier detection on, it repeats full
    ''' passes until Contaminant.OutlierCount reports none. With detection off, it runs one pass
    ''' with outliers included. Problems set Success False and either fill ErrorMessage or show a
    ''' box, depending on Settings.SuppressMessageBox.
    ''' </summary>
    Public Sub CLEA_AfterSave()
        Dim bAutoCalculateOnSave As Boolean = True
        Dim NumCalcPerf As Integer = 0
        Dim NumPasses As Integer = 0
        Dim lProjectID As Integer
        Dim Message As String

        Try

            If goBelleliaRulesData.BatchModeType = grBatchModeType.gr_BatchMode_Convert _
                Or goBelleliaRulesData.BatchModeType = grBatchModeType.gr_BatchMode_Import Then
                Exit Sub
            End If

            ' The licence is checked before GetSettings, so the SuppressMessageBox flag read here
            ' is whatever the Settings object already held, not freshly loaded values.
            If Not Licensing.IsLicensed() Then
                goBelleliaRulesData.Success = False
                If Settings.SuppressMessageBox Then
                    goBelleliaRulesData.ErrorMessage = "There is a licensing problem."
                Else
                    MessageBox.Show("There is a licensing problem.", "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                Exit Sub
            End If

            ' Loads the stored options. SuppressCalcOnSave, DetectOutliers and the message flag
            ' below are all read from this fresh copy.
            Settings.GetSettings()

            If Settings.SuppressCalcOnSave Then
                Exit Sub
            End If

            'Check that the project database is valid and get the belleLiaProjectID
            If Not Validation.IsValidProject(goBelleliaRulesData.CurrentProject) Then
                'IsValidProject sets goBelleliaRulesData.CurrentProject
                Exit Sub
            End If

            ' Save the current project ID
            If IsProPlusDatabase Then
                ' In Pro Plus databases the rows carry a belleLiaProjectID, so every Contaminant
                ' call is scoped by the enterprise project ID. Other databases pass 0.
                lProjectID = goBelleliaRulesData.EnterpriseCurrPrjID()
            Else
                lProjectID = 0 'defaults to zero for Geotech Databases
            End If

            If Not Contaminant.HasData(IsProPlusDatabase, lProjectID) Then
                goBelleliaRulesData.Success = False
                If Settings.SuppressMessageBox Then
                    goBelleliaRulesData.ErrorMessage = "There is no Contaminant data."
                Else
                    MessageBox.Show("There is no Contaminant data.", "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
                Exit Sub
            End If

            ' When the shared gbError flag is set, only the grid is refreshed and no calculation
            ' runs. Success is left as it was.
            If gbError Then
                goBelleliaRulesData.GridData.ForceRefresh()
                Exit Sub
            End If

            ' The counter must be reset before the first pass. StatsRunFnB uses the "Normal"
            ' outlier method while the counter is 0, so the first pass loads its data with
            ' Analysis.LoadX, and later passes use the method returned by Outlier.OutlierMethod.
            Settings.NumberOfCalculationsPerformed = 0
            ' The run stops here without touching Success or ErrorMessage when CheckSGVMatch
            ' returns False.
            If Not SGVL.CheckSGVMatch() Then
                Exit Sub
            End If

            If Settings.DetectOutliers Then
                'first of all, include all outliers
                Contaminant.IncludeOutliers(IsProPlusDatabase, lProjectID)


                ' Continue loop until the last time through has no significant outliers.
                Do
                    ' Each pass excludes the outliers marked by the previous pass, then rebuilds
                    ' non-detects, outliers, distributions and CLEA in that fixed order.
                    ' CLEA_Statistics reads the distribution method and outlier method those
                    ' tables supply, so it has to come after them.
                    NumPasses = NumPasses + 1

                    'exclude outliers
                    Contaminant.ExcludeOutliers(IsProPlusDatabase, lProjectID)

                    'Non-Detects 
                    NonDetect.Populate()

                    ' outliers
                    Outlier.Populate(False)

                    'Distribution Table
                    Distribution.Populate()

                    'Statistics table
                    CLEA_Statistics()

                    'Setup min/max outliers
                    Contaminant.MaxMinOutlier(IsProPlusDatabase, lProjectID)

                    ' Check whether or not there are any remaining outliers
                    NumCalcPerf = Contaminant.OutlierCount(IsProPlusDatabase, lProjectID)

                    ' NumPasses is only counted locally; the settings counter is the one
                    ' StatsRunFnB sees. An Integer loop condition is True for any non-zero value,
                    ' so with 3 outliers left another pass runs, and with 0 the loop ends. The
                    ' loop ends only when a pass counts zero.
                    Settings.NumberOfCalculationsPerformed = Settings.NumberOfCalculationsPerformed + 1

                Loop While NumCalcPerf

                ' if there are no outliers left, set up the count data
                StatsCount(IsProPlusDatabase, lProjectID)

            Else
                'Detect outliers is off
                ' make sure outliers are included
                Contaminant.IncludeOutliers(IsProPlusDatabase, lProjectID)

                'Non-Detects
                NonDetect.Populate()

                'outliers
                Outlier.Populate(False)

                'Distribution Table
                Distribution.Populate()

                'Statistics table
                CLEA_Statistics()
                Contaminant.MaxMinOutlier(IsProPlusDatabase, lProjectID)

                'stats count
                StatsCount(IsProPlusDatabase, lProjectID)
            End If

            ' The grid is refreshed only when the run reaches this point. Early exits above leave
            ' it as it was, apart from the gbError path.
            goBelleliaRulesData.GridData.ForceRefresh()


        Catch ex As Exception
            ' An exception ends the run at the failing step, and any tables already rebuilt stay
            ' as written. The text goes to ErrorMessage or to a box under the same
            ' SuppressMessageBox rule as above.
            Message = "Error in CLEA_AfterSave: " & ex.Message
            goBelleliaRulesData.Success = False
            If Settings.SuppressMessageBox Then
                goBelleliaRulesData.ErrorMessage = Message
            Else
                MessageBox.Show(Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Calculation run after the contaminant table is saved. After the same batch, licence,
    ''' settings and data checks, it hands one pass to CLEA_One_Calc_FromAddIn. Unlike
    ''' CLEA_AfterSave, failures here are shown only as message boxes and never set Success or
    ''' ErrorMessage.
    ''' </summary>
    Public Sub CNMT_AfterSave()

        Dim lProjectID As Integer
        Try

            If goBelleliaRulesData.BatchModeType = grBatchModeType.gr_BatchMode_Import _
                Or goBelleliaRulesData.BatchModeType = grBatchModeType.gr_BatchMode_Convert Then
                Exit Sub
            End If

            If Not Licensing.IsLicensed() Then
                If Not Settings.SuppressMessageBox Then
                    MsgBox("There is a licensing problem.", MsgBoxStyle.Exclamation, "belleLia Contaminated Land Tool")
                End If
                Exit Sub
            End If

            Settings.GetSettings()

            If Settings.SuppressCalcOnSave Then
                Exit Sub
            End If

            If IsProPlusDatabase Then
                lProjectID = goBelleliaRulesData.EnterpriseCurrPrjID()
            Else
                lProjectID = 0
            End If

            If Not Contaminant.HasData(IsProPlusDatabase, lProjectID) Then
                If Not Settings.SuppressMessageBox Then
                    MsgBox("There is no Contaminant data.", MsgBoxStyle.Exclamation, "belleLia Contaminated Land Tool")
                End If
                Exit Sub
            End If

            ' Zeroing the counter makes CLEA_One_Calc_FromAddIn treat this as a first call. It
            ' then runs the SGV match check and includes all outliers before its pass, and
            ' StatsRunFnB uses the "Normal" method.
            Settings.NumberOfCalculationsPerformed = 0

            CLEA_One_Calc_FromAddIn()

            If Not Settings.SuppressMessageBox Then
                MsgBox("Contaminant Statistics tables have been updated.", MsgBoxStyle.Information, "belleLia Contaminated Land Tool")
            End If

            goBelleliaRulesData.GridData.ForceRefresh()


        Catch ex As Exception
            ' This box is shown even when messages are suppressed.
            MessageBox.Show("Error in CNMT_AfterSave: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after the settings table is saved. Existing results are cleared through ClearAllTables
    ''' rather than recalculated, and the pass counter restarts at 0.
    ''' </summary>
    Public Sub CSET_AfterSave()
        Try
            ClearAllTables()
            If Not Settings.SuppressMessageBox Then
                MsgBox("The Normality, Non-Detect, and Outlier Detail Settings tables have been cleared.", MsgBoxStyle.Information, "belleLia Contaminated Land Tool")
            End If
        Catch ex As Exception
            MessageBox.Show("Error in CSET_AfterSave: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Sub

    ''' <summary>
    ''' Full calculation started from the menu. It has the same structure as CLEA_AfterSave, but it
    ''' reports completion in a box. In the outlier loop it fills the non-detect table once before
    ''' the loop instead of on every pass.
    ''' </summary>
    Public Sub CLEA_FromAddIn()

        Dim CountInIteration As Integer = 0

        Dim iIterationCount As Integer = 0
        Dim lProjectID As Integer
        Dim Message As String

        Try

            ' An unlicensed run exits silently. In the check that follows, IIf is an ordinary
            ' function that evaluates both branches, so EnterpriseCurrPrjID is read even for
            ' databases that are not Pro Plus. The project ID is then worked out again below for
            ' the remaining calls.
            If Not Licensing.IsLicensed() Then Exit Sub

            'Check that the project database is valid and get the belleLiaProjectID
            'IsValidProject sets goBelleliaRulesData.CurrentProject
            If Validation.IsValidProject(goBelleliaRulesData.CurrentProject) AndAlso
                    Contaminant.HasData(IsProPlusDatabase, IIf(IsProPlusDatabase, goBelleliaRulesData.EnterpriseCurrPrjID, 0)) Then
                If Not gbError Then
                    If IsProPlusDatabase Then
                        lProjectID = goBelleliaRulesData.EnterpriseCurrPrjID()
                    Else
                        lProjectID = 0   'defaults to zero for Geotech Databases
                    End If

                    If Not SGVL.CheckSGVMatch() Then
                        Exit Sub
                    End If
                    ' get the number of calculations

                    Settings.NumberOfCalculationsPerformed = 0

                    If Settings.DetectOutliers Then
                        'first of all include all outliers 
                        Contaminant.IncludeOutliers(IsProPlusDatabase, lProjectID)

                        ' Non-detects are computed once, with all outliers included, before any
                        ' exclusion pass.
                        NonDetect.Populate()

                        ' Continue first loop until the last time through has no significant outliers.
                        Do
                            ' iIterationCount counts passes locally; only
                            ' Settings.NumberOfCalculationsPerformed is seen by StatsRunFnB.
                            iIterationCount = iIterationCount + 1 'increase the main loop iteration

                            'exclude outliers
                            Contaminant.ExcludeOutliers(IsProPlusDatabase, lProjectID)

                            ' outliers
                            Outlier.Populate(False)

                            'Distribution Table
                            Distribution.Populate()

                            'Statistics table
                            CLEA_Statistics()
                            Contaminant.MaxMinOutlier(IsProPlusDatabase, lProjectID)

                            ' Check whether or not there are any remaining outliers
                            CountInIteration = Contaminant.OutlierCount(IsProPlusDatabase, lProjectID)

                            'increment the calculations performed in settings by one so it knows how many passes occured.
                            Settings.NumberOfCalculationsPerformed = Settings.NumberOfCalculationsPerformed + 1

                        Loop While CountInIteration

                        ' if there are no outliers left, set up the count data
                        StatsCount(IsProPlusDatabase, lProjectID)

                    Else

                        'Detect outliers is off
                        ' make sure that outliers are included
                        Contaminant.IncludeOutliers(IsProPlusDatabase, lProjectID)

                        'Non-Detects
                        NonDetect.Populate()

                        'outliers
                        Outlier.Populate(False)

                        'Distribution Table
                        Distribution.Populate()

                        'Statistics table
                        CLEA_Statistics()

                        Contaminant.MaxMinOutlier(IsProPlusDatabase, lProjectID)

                        'stats count
                        StatsCount(IsProPlusDatabase, lProjectID)


                        ' In this path the counter is also raised after the single pass. A later
                        ' CLEA_One_Calc_FromAddIn call therefore skips its first-call steps unless
                        ' ResetCalcNumber or ClearAllTables sets the counter back to 0.
                        Settings.NumberOfCalculationsPerformed = Settings.NumberOfCalculationsPerformed + 1

                    End If

                    If Not Settings.SuppressMessageBox Then
                        MessageBox.Show("Contaminated Land Statistics have been calculated.", "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If

                End If
            End If
            ' This refresh sits outside both If blocks, so the grid refreshes even when validation
            ' or the data check fails and nothing was calculated.
            goBelleliaRulesData.GridData.ForceRefresh()
        Catch ex As Exception
            ' Unlike CLEA_AfterSave, Success is set False only on the suppressed path. When a box
            ' is shown, Success is left unchanged.
            Message = "Error in CLEA_FromAddIn: " & ex.Message
            If Settings.SuppressMessageBox Then
                goBelleliaRulesData.ErrorMessage = Message
                goBelleliaRulesData.Success = False
            Else
                MessageBox.Show(Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Performs exactly one calculation pass per call, so outliers can be excluded step by step
    ''' between calls. The pass count in Settings decides the first-call work: with 0 it checks the
    ''' SGV match and includes all outliers first, while later calls build on the exclusions already
    ''' made.
    ''' </summary>
    Public Sub CLEA_One_Calc_FromAddIn()

        Dim NumOutliers As Integer = 0
        Dim CountLastIteration As Integer = 0
        Dim lProjectID As Integer
        Dim sMessage As String

        Try

            If goBelleliaRulesData.BatchModeType = grBatchModeType.gr_BatchMode_Convert _
                Or goBelleliaRulesData.BatchModeType = grBatchModeType.gr_BatchMode_Import Then
                Exit Sub
            End If

            If Not Licensing.IsLicensed() Then Exit Sub

            'Check that the project database is valid and get the belleLiaProjectID
            If Not Validation.IsValidProject(goBelleliaRulesData.CurrentProject) Then
                'IsValidProject sets goBelleliaRulesData.CurrentProject
                Exit Sub
            End If

            If IsProPlusDatabase Then
                lProjectID = goBelleliaRulesData.EnterpriseCurrPrjID()
            Else
                lProjectID = 0 'defaults to zero for Geotech Databases
            End If

            If Contaminant.HasData(IsProPlusDatabase, lProjectID) Then
                If Not gbError Then
                    ' The SGV match check runs only when the counter is 0; once it is above 0,
                    ' later calls skip the check.
                    If Settings.NumberOfCalculationsPerformed = 0 Then
                        If Not SGVL.CheckSGVMatch() Then
                            Exit Sub
                        End If
                    End If

                    If Settings.DetectOutliers Then

                        ' Only the first call of a sequence puts excluded outliers back; later
                        ' calls keep the exclusions made so far.
                        If Settings.NumberOfCalculationsPerformed = 0 Then
                            ' Reset the include all outliers feature
                            Contaminant.IncludeOutliers(IsProPlusDatabase, lProjectID)
                        End If
                        'exclude outliers 
                        If Settings.AutomaticallyExcludeOutliers Then
                            ' Exclusion happens only when AutomaticallyExcludeOutliers is set.
                            ' Otherwise the exclusion state is left as the previous call set it.
                            Contaminant.ExcludeOutliers(IsProPlusDatabase, lProjectID)
                        End If

                        'Populate the Non-Detect table
                        If NonDetect.Populate Then
                            'user has cancelled the run while populating non-detect.
                            Exit Sub
                        End If

                        ' outliers
                        Outlier.Populate(True)

                        'Distribution Table
                        Distribution.Populate()

                        'Statistics table
                        CLEA_Statistics()
                        Contaminant.MaxMinOutlier(IsProPlusDatabase, lProjectID)

                        'stats count
                        StatsCount(IsProPlusDatabase, lProjectID)


                        ' The counter is raised only after a completed pass. A cancelled
                        ' non-detect run returns before this, so if it was the first call, the
                        ' next call repeats the first-call steps.
                        Settings.NumberOfCalculationsPerformed = Settings.NumberOfCalculationsPerformed + 1
                    Else
                        ' Detect outliers is currently off
                        ' Make sure that all outliers are included
                        Contaminant.IncludeOutliers(IsProPlusDatabase, lProjectID)


                        'Populate the non-detect table
                        NonDetect.Populate()

                        'outliers
                        Outlier.Populate(True)

                        'Distribution Table
                        Distribution.Populate()

                        'Statistics table
                        CLEA_Statistics()

                        Contaminant.MaxMinOutlier(IsProPlusDatabase, lProjectID)

                        'stats count
                        StatsCount(IsProPlusDatabase, lProjectID)

                        Settings.NumberOfCalculationsPerformed = Settings.NumberOfCalculationsPerformed + 1

                    End If


                    ' The completion text gains a second paragraph only when outlier detection is
                    ' on and OutlierCount is 0. In that case "All Outliers Excluded, no more
                    ' calculations required" follows a blank line.
                    sMessage = "Contaminated Land Tool Calculations complete."
                    If Settings.DetectOutliers Then
                        'Check if any outliers remain.
                        NumOutliers = Contaminant.OutlierCount(IsProPlusDatabase, lProjectID)
                        If NumOutliers = 0 Then
                            sMessage = sMessage & vbCrLf & vbCrLf & "All Outliers Excluded, no more calculations required"
                        End If
                    End If
                    ' This box ignores SuppressMessageBox. When the call comes from
                    ' CNMT_AfterSave, the user can therefore see two completion messages.
                    MessageBox.Show(sMessage, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Information)


                End If
                ' The refresh runs whenever contaminant data exists, even if gbError stopped the
                ' calculation.
                goBelleliaRulesData.GridData.ForceRefresh()
            End If
        Catch ex As Exception
            MessageBox.Show("Error in CLEA_One_Calc_FromAddIn: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the cross-tab report. Matching CLEA rows go to CTH and matching CNMT rows to TempTab.
    ''' TempTab is pivoted into CTR for results and into CTE, CTO and CTX for flag values,
    ''' optionally compacted, and then merged with formatting codes into CTF. One output block per
    ''' column run is then assembled into a script for goBelleliaRulesData.RunScript.
    ''' </summary>
    Public Sub CrossTabPopTables()

        Dim strSQL As String = ""
        Dim iCrossTabField As Integer = 0
        Dim iCleaFieldCount As Integer
        Dim strFieldName As String = ""
        Dim strCrossTabTable As String = ""
        Dim strJoinFields As String = ""
        Dim strSQLString As String = ""
        Dim iRowCount As Integer = 0
        Dim vFormData As String = ""
        Dim blHasSampleIDField As Boolean = False
        Dim bRemoveEmptyFields As Boolean = False
        Dim intRunNum As Integer = 0
        Dim strOperation As String = ""
        Dim strNodeValue As String = ""
        Dim strAdditional As String = ""
        Dim strExportMode As String = ""
        Dim strOutput As String = ""
        Dim strOutputTable As String = ""
        Dim strRunNum As String = ""
        Dim rsi As Recordset = Nothing
        Dim rsLIBRARY As Recordset
        Dim rsCLEATemp As Recordset
        Dim rsCTH As Recordset = Nothing
        Dim rsCTR As Recordset = Nothing
        Dim rsCTE As Recordset = Nothing
        Dim rsCTO As Recordset = Nothing
        Dim rsCTX As Recordset = Nothing
        Dim rsCTF As Recordset = Nothing
        Dim lngEndCol As Integer = 0
        Dim lngGridSectionSize As Integer
        Dim lngGridSectionOverlap As Integer
        Dim lngBelleliaProjectId As Integer
        Dim lngTotalPage As Integer = 0
        Dim strPrintMode As String = ""
        Dim strCleaTempTableName As String = ""
        Dim xlngCntr As Integer = 0
        Dim intTotalPage As Integer = 0
        Dim strOutputFileAndPath As String = ""
        Dim lngRowIncrement As Integer = 0
        Dim lngColumnIncr As Integer = 0
        Dim lngColEndCntr As Integer = 0
        Dim lngRowCount As Object = Nothing
        Dim lngCountNonBlank As Integer = 0
        Dim lngMaxCountNonBlank As Integer = 0
        Dim avGridValues As Object(,) = Nothing
        Dim avPageValues As Object(,) = Nothing
        Dim strCtrProjTag As String = ""
        Dim xNum As Integer = 0
        Dim X_Col_C As Integer = 0
        Dim incrRowCntr As Integer
        Dim lngStartPageNum As Integer = 0
        Dim j As Integer = 0
        Dim strOutFormatCode_On As String = ""
        Dim strOutFormatCode_Off As String = ""
        Dim strExFormatCode_On As String = ""
        Dim strExFormatCode_Off As String = ""
        Dim strExOFormatCode_On As String = ""
        Dim strExOFormatCode_Off As String = ""
        Dim frmForm As frmCrossTab


        Try

            ' Messages here are always shown; SuppressMessageBox is not consulted anywhere in this
            ' routine.
            If Not Licensing.IsLicensed() Then
                MsgBox("There is a licensing problem.", MsgBoxStyle.Exclamation, "belleLia Contaminated Land Tool")
                Exit Sub
            End If

            ' Load  the settings
            If IsProPlusDatabase() Then
                lngBelleliaProjectId = goBelleliaRulesData.EnterpriseCurrPrjID
            Else
                lngBelleliaProjectId = 0  'defaults to zero for Geotech Databases
            End If

            ' if there is no data then get out of here
            If Not Contaminant.HasData(IsProPlusDatabase, lngBelleliaProjectId) Then
                MsgBox("There is no data on the Contaminant Table.", MsgBoxStyle.Exclamation, "belleLia Contaminated Land Tool")
                Exit Sub
            End If
            ' get settings
            Settings.Validate()

            ' show the setup form
            Do
                ' A new form is made on every pass of this loop. Cancel leaves the routine, while
                ' Retry and Abort dispose the form and show a fresh one. OK, and any result not
                ' listed, carries on to build CTH with the form's filters.
                frmForm = New frmCrossTab

                With frmForm

                    Select Case .ShowDialog
                        Case DialogResult.Cancel
                            .Dispose()
                            Exit Sub
                        Case DialogResult.Retry
                            .Dispose()
                            Continue Do
                        Case DialogResult.Abort
                            .Dispose()
                            Continue Do
                        Case DialogResult.OK
                    End Select

                    'Delete Cross Tab Table from the QUANELIN Database.
                    strSQL = "DELETE * FROM CTH"
                    ' CTH is emptied and then refilled from CLEA. The chosen location, determinand
                    ' group and group-by code become AND filters, and an empty choice adds no
                    ' condition.
                    goBelleliaRulesData.CurrentProject.Execute(strSQL, RecordsetOptionEnum.dbSeeChanges)
                    'Insert the data being deleted in all tables into the temporary table
                    strSQL = "INSERT INTO CTH ( " & IIf(IsProPlusDatabase, "belleLiaProjectID, ", "") & "CTH_CNMT, CTH_LOCA, CTH_SGV, CTH_UNIT, CTH_N, CTH_AX, CTH_S, CTH_USxx, CTH_PFMEAN, CTH_T, CTH_PFMAX, ItemKey, CTH_REM, CTH_MAXX, CTH_TDIS, CTH_TTYP, CTH_MINX, CTH_TN, CTH_MINY, CTH_GPBY, CTH_NDEX, CTH_DDESC, CTH_CHGP, CTH_USzz, CTH_NEXCD, CTH_NOUTR) SELECT " & IIf(IsProPlusDatabase, "CLEA.belleLiaProjectID, ", "") & "CLEA.CLEA_CNMT, CLEA.CLEA_LOCA, CLEA.CLEA_SGV, CLEA.CLEA_UNIT, CLEA.CLEA_N, CLEA.CLEA_AX, CLEA.CLEA_S, CLEA.CLEA_USxx, CLEA.CLEA_PFMEAN, CLEA.CLEA_T, CLEA.CLEA_PFMAX, CLEA.ItemKey, CLEA.CLEA_REM, CLEA.CLEA_MAXX, CLEA.CLEA_TDIS, CLEA.CLEA_TTYP, CLEA.CLEA_MINX, CLEA.CLEA_TN, CLEA.CLEA_MINY, CLEA.CLEA_GPBY, CLEA.CLEA_NDEX, CLEA.CLEA_DDESC, CLEA.CLEA_CHGP, CLEA.CLEA_USzz, CLEA.CLEA_NEXCD, CLEA.CLEA_NOUTR FROM CLEA" & IIf(Len(.Loca) <> 0 Or Len(.DetermGroup) <> 0 Or Len(.GroupBy) <> 0, " WHERE ", "") & IIf(Len(.Loca) <> 0, "CLEA.CLEA_LOCA = '" & SqlQuote(.Loca) & "'", "") & IIf(Len(.DetermGroup) <> 0, IIf(Len(.Loca) <> 0, " AND ", "") & "CLEA.CLEA_CHGP = '" & SqlQuote(.DetermGroup) & "'", "") & IIf(Len(.GroupBy) <> 0, IIf(Len(.Loca) <> 0 Or Len(.DetermGroup) <> 0, " AND ", "") & "CLEA.CLEA_GPBY = '" & SqlQuote(.GroupBy) & "'", "")
                    ' Example: Loca "A1" and GroupBy "Topsoil" with no group give " WHERE
                    ' CLEA.CLEA_LOCA = 'A1' AND CLEA.CLEA_GPBY = 'Topsoil'". With all three empty,
                    ' no WHERE is added and every CLEA row is copied. Each value passes through
                    ' SqlQuote, so an embedded quote is doubled inside its literal.
                    goBelleliaRulesData.CurrentProject.Execute(strSQL, RecordsetOptionEnum.dbSeeChanges)

                    strSQL = "SELECT " & IIf(IsProPlusDatabase, "belleLiaProjectID, ", "") & "ItemKey FROM CTH"
                    rsCTH = goBelleliaRulesData.CurrentProject.OpenRecordset(strSQL, RecordsetTypeEnum.dbOpenDynaset)
                    If Not rsCTH.EOF Then
                        ' A DAO dynaset's RecordCount covers only the rows visited so far. Moving
                        ' to the last row first gives the full count used in the temporary keys.
                        rsCTH.MoveLast(0)
                        rsCTH.MoveFirst()
                        iRowCount = iRowCount
                        Dim iRecCount As Integer = rsCTH.RecordCount
                        ' Renumbering takes two passes. The first gives each row "X" plus a number
                        ' above the row count: with 3 rows the keys become X4, X5 and X6. None of
                        ' these equals the final keys 1, 2 and 3 set by the second pass, so no row
                        ' is ever given a key another row still holds.
                        Do While Not rsCTH.EOF
                            rsCTH.Edit()
                            rsCTH.Fields("ItemKey").Value = "X" & (rsCTH.AbsolutePosition + iRecCount + 1)
                            rsCTH.Update(1, False)
                            rsCTH.MoveNext()
                        Loop
                        rsCTH.MoveFirst()
                        Do While Not rsCTH.EOF
                            rsCTH.Edit()
                            rsCTH.Fields("ItemKey").Value = rsCTH.AbsolutePosition + 1
                            rsCTH.Update(1, False)
                            rsCTH.MoveNext()
                        Loop
                        ' Exit Do leaves the form loop only when CTH received rows. Otherwise the
                        ' message below is shown and the loop opens a new form, so the user can
                        ' change the filters.
                        Exit Do
                    Else
                        MsgBox("No data selected in CrossTab Query.", MsgBoxStyle.Exclamation, "belleLia Contaminated Land Tool")
                    End If
                End With
            Loop
            RecordsetClose(rsCTH)

            With frmForm

                ' load the data in the library table
                strSQLString = "SELECT RemoveEmptyFields FROM QUANELIN_CROSSTAB_RPTS In '" & goBelleliaRulesData.BelleliaConfig.LibraryFile & "'" &
                " WHERE " & "Name" & " = " & "'" & SqlQuote(.BelleliaRptName) & "'"
                ' RemoveEmptyFields comes from the QUANELIN_CROSSTAB_RPTS row in the library file
                ' named by the chosen report. If no row matches, it stays False and no compaction
                ' is done.
                rsLIBRARY = goBelleliaRulesData.CurrentProject.OpenRecordset(strSQLString, RecordsetTypeEnum.dbOpenSnapshot)
                If Not rsLIBRARY.EOF Then
                    bRemoveEmptyFields = rsLIBRARY.Fields("RemoveEmptyFields").Value
                End If
                RecordsetClose(rsLIBRARY)
                ' is there a sample ID field?
                If ProjectFieldExistsFnB("CTR", "SAMP_ID") Then
                    ' When CTR has a SAMP_ID field, TempTab gets one too, and every query, column
                    ' list and field index below shifts by one.
                    blHasSampleIDField = True
                End If
                'Empty the temporary table
                If IsProPlusDatabase Then
                    ' Pro Plus databases keep a permanent TempTab that is only emptied. Other
                    ' databases drop and recreate it, so its columns follow blHasSampleIDField,
                    ' and drop it again at the end.
                    goBelleliaRulesData.CurrentProject.Execute("DELETE * FROM TempTab", RecordsetOptionEnum.dbSeeChanges)
                Else
                    'This table does not exist in belleLia Pro Plus databases
                    Try
                        goBelleliaRulesData.CurrentProject.Execute("DROP TABLE TempTab", RecordsetOptionEnum.dbSeeChanges)
                    Catch
                        ' go on because the table may not exist yet
                    End Try
                    strSQLString = "CREATE TABLE TempTab (PointID text, SAMP_Depth double, SAMP_REF text, SAMP_TYPE text, "
                    If blHasSampleIDField Then
                        strSQLString = strSQLString & "SAMP_ID text, "
                    End If
                    strSQLString = strSQLString & "Depth double, " & ms_CNMT_SPEC_REF & " text, PROJ_LDUS1 text, HOLE_LOCA text, AGSCHGP_Order text, AGSCH_Group text, ItemKey text, CNMT_TTYP text, CNMT_UNIT text, CNMT_SGVM integer, CNMT_RESL text, CNMT_EXCD integer, CNMT_EXCDN integer, CNMT_OUTR text, CNMT_OUTRN text, CNMT_EXOUT integer, CLEA_GPBY text)"
                    goBelleliaRulesData.CurrentProject.Execute(strSQLString, RecordsetOptionEnum.dbSeeChanges)
                End If
                ' add in the ID field (if it is there)

                strSQLString = "INSERT INTO TempTab (" & IIf(IsProPlusDatabase, "belleLiaProjectID, ", "") & "PointID, SAMP_Depth, SAMP_REF, SAMP_TYPE, "

                If blHasSampleIDField Then
                    strSQLString = strSQLString & "SAMP_ID, "
                End If

                ' The column lists of the INSERT and its SELECT must stay in the same order. The
                ' optional SAMP_ID is added to both at the same position, and ms_CNMT_SPEC_REF
                ' supplies a column name set outside this routine.
                strSQLString = strSQLString & "Depth, " & ms_CNMT_SPEC_REF & ", PROJ_LDUS1, HOLE_LOCA, AGSCHGP_Order, AGSCH_Group, ItemKey, CNMT_TTYP, CNMT_UNIT, CNMT_SGVM, CNMT_RESL, CNMT_EXCD, CNMT_EXCDN, CNMT_OUTR, CNMT_OUTRN, CNMT_EXOUT, CLEA_GPBY" &
                ") SELECT " & IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") &
                "CNMT.PointID, CNMT.SAMP_Depth, CNMT.SAMP_REF, CNMT.SAMP_TYPE, "

                If blHasSampleIDField Then
                    strSQLString = strSQLString & "CNMT.SAMP_ID, "
                End If

                ' The select list ends with CLEA_GPBY computed from the group-by setting. "Depth"
                ' gives a literal label such as 'Depth <1.5 m' for sign "<" and depth 1.5. "Range"
                ' gives a subquery that returns the data field of the range row for the same
                ' PointID with top <= Depth < bottom. Any other setting gives an empty string.
                strSQLString = strSQLString & "CNMT.Depth, CNMT." & ms_CNMT_SPEC_REF & ", "
                ' A land use set in the settings is written as the same literal on every row, and
                ' then no LOCA join is needed. Without it, LOCA_LDUS1 is read through the LOCA
                ' join added below. Both values go into the PROJ_LDUS1 column by position.
                If Len(Settings.LandUse) > 0 Then
                    strSQLString = strSQLString & "'" & SqlQuote(Settings.LandUse) & "' AS PROJ_LDUS1, "
                Else
                    strSQLString = strSQLString & "LOCA_LDUS1, "
                End If

                'Finish off the SQL string
                strSQLString = strSQLString &
                "POINT.HOLE_LOCA, AGSCHGP_Order, AGSCH_Group, CNMT.ItemKey, CNMT.CNMT_TTYP, CNMT.CNMT_UNIT, CNMT.CNMT_SGVM, CNMT.CNMT_RESL, CNMT.CNMT_EXCD, CNMT.CNMT_EXCDN, CNMT.CNMT_OUTR, CNMT.CNMT_OUTRN, CNMT.CNMT_EXOUT, " & IIf(Settings.GroupByType = "Depth", "'Depth " & Settings.DepthGroupBySign & Settings.DepthGroupByDepth & " m' As CLEA_GPBY", IIf(Settings.GroupByType = "Range", "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField &
                " FROM " & Settings.RangeGroupByTable &
                " WHERE CNMT.Depth >= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField &
                " And CNMT.Depth < " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField &
                " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY", "'' AS CLEA_GPBY"))
                strSQLString = strSQLString & " FROM (CNMT INNER Join POINT On CNMT.PointID = POINT.PointID" & IIf(IsProPlusDatabase, " and CNMT.belleLiaProjectID = POINT.belleLiaProjectID", "") & ") "
                ' The LOCA join is added only when LOCA_LDUS1 is needed. With Pro Plus, both joins
                ' also match belleLiaProjectID, so rows are paired only within one project.
                If Len(Settings.LandUse) <= 0 Then
                    strSQLString = strSQLString & "INNER Join LOCA On POINT.HOLE_LOCA = LOCA.ItemKey" & IIf(IsProPlusDatabase, " AND POINT.belleLiaProjectID = LOCA.belleLiaProjectID ", "")
                End If
                ' Only rows with a non-zero CNMT_SGVM enter TempTab. With "Depth" grouping, the
                ' same sign and depth used in the label also filter the rows, e.g. " AND
                ' CNMT.Depth <1.5".
                strSQLString = strSQLString & " WHERE CNMT.CNMT_SGVM <> 0 " &
                IIf(Settings.GroupByType = "Depth", " AND CNMT.Depth " & Settings.DepthGroupBySign & Settings.DepthGroupByDepth, "")
                goBelleliaRulesData.CurrentProject.Execute(strSQLString, RecordsetOptionEnum.dbSeeChanges)

                ' A row is deleted when it fails any chosen filter, so the rows kept match all of
                ' them. The Exclude condition is added only inside this block, which also runs
                ' when Exclude is set without any filter.
                If Len(.Loca) <> 0 Or Len(.DetermGroup) <> 0 Or Len(.GroupBy) <> 0 Or .Exclude Then
                    ' Example: Loca "A1" with Exclude set gives "WHERE HOLE_LOCA <> 'A1' OR
                    ' CNMT_EXOUT <> 0". This removes rows from other locations and rows flagged in
                    ' CNMT_EXOUT.
                    strSQLString = "DELETE * FROM TEMPTAB " &
                    " WHERE " &
                    IIf(Len(.Loca) <> 0, "HOLE_LOCA <> '" & SqlQuote(.Loca) & "'", "") &
                    IIf(Len(.DetermGroup) <> 0, IIf(Len(.Loca) <> 0, " OR ", "") & "AGSCH_Group <> '" & SqlQuote(.DetermGroup) & "'", "") &
                    IIf(Len(.GroupBy) <> 0, IIf(Len(.Loca) <> 0 Or Len(.DetermGroup) <> 0, " OR ", "") & "CLEA_GPBY <> '" & SqlQuote(.GroupBy) & "'", "") &
                    IIf(.Exclude, IIf(Len(.Loca) <> 0 Or Len(.DetermGroup) <> 0 Or Len(.GroupBy) <> 0, " OR ", "") & "CNMT_EXOUT <> 0 ", "")
                    goBelleliaRulesData.CurrentProject.Execute(strSQLString, RecordsetOptionEnum.dbSeeChanges)

                End If


                'Loop through up to the four combinations of result flags
                For j = 1 To 4

                    ' Each pass j pivots the same TempTab with a different cell value. Pass 1 puts
                    ' result text into CTR, pass 2 the sum of CNMT_EXCD and CNMT_EXCDN into CTE,
                    ' pass 3 the outlier flag sum into CTO, and pass 4 CNMT_EXOUT into CTX. First
                    ' keeps one value when several rows fall in the same cell.
                    strJoinFields = Nothing
                    Select Case j
                        Case 1
                            strCrossTabTable = "CTR"
                            strJoinFields = "First(CNMT_RESL)"
                        Case 2
                            strCrossTabTable = "CTE"
                            strJoinFields = "First(CNMT_EXCD + CNMT_EXCDN)"
                        Case 3
                            '(ICRIT 7)
                            strCrossTabTable = "CTO"
                            ' Each 'Yes' or 'Maybe' adds -1. A row with CNMT_OUTR = 'Maybe' and an
                            ' empty CNMT_OUTRN therefore gives -1, the value the CTF merge looks
                            ' for.
                            strJoinFields = "First(IIf(CNMT_OUTR = 'Yes', -1, 0) + IIf(CNMT_OUTR = 'Maybe', -1, 0) + IIf(CNMT_OUTRN = 'Yes', -1, 0) + IIf(CNMT_OUTRN = 'Maybe', -1, 0))"
                        Case 4
                            '(ICRIT 8)
                            strCrossTabTable = "CTX"
                            strJoinFields = "First(CNMT_EXOUT)"

                    End Select

                    'Empty the Cross Tab Table
                    strSQL = "DELETE * FROM " & strCrossTabTable
                    ' The target table is emptied first, so each run replaces the previous report
                    ' data instead of adding to it.
                    goBelleliaRulesData.CurrentProject.Execute(strSQL, RecordsetOptionEnum.dbSeeChanges)

                    strSQL = "SELECT * FROM " & strCrossTabTable
                    rsi = goBelleliaRulesData.CurrentProject.OpenRecordset(strSQL, RecordsetTypeEnum.dbOpenDynaset, RecordsetOptionEnum.dbSeeChanges)

                    ' The row headings are the sample fields plus HOLE_LOCA as SubDivision. With
                    ' no SAMP_ID and no project ID, they take indexes 0 to 6: PointID, SAMP_Depth,
                    ' SAMP_REF, SAMP_TYPE, Depth, the ms_CNMT_SPEC_REF column and SubDivision.
                    ' Pivot columns therefore start at index 7.
                    strSQLString = "TRANSFORM " & strJoinFields &
                        " SELECT " &
                        IIf(IsProPlusDatabase, "belleLiaProjectID, ", "") &
                        "PointID, SAMP_Depth, SAMP_REF, SAMP_TYPE, "
                    If blHasSampleIDField Then
                        strSQLString = strSQLString & "SAMP_ID, "
                    End If
                    strSQLString = strSQLString & "Depth, " & ms_CNMT_SPEC_REF & ", HOLE_LOCA AS SubDivision FROM TempTab GROUP BY " & IIf(IsProPlusDatabase, "[belleLiaProjectID], ", "") & "PointID, SAMP_Depth, SAMP_REF, SAMP_TYPE, "

                    If blHasSampleIDField Then
                        strSQLString = strSQLString & "SAMP_ID, "
                    End If

                    ' Each pivot column is one combination of location, group-by code, group
                    ' order, project where present, determinand key, test type and unit. All four
                    ' passes use this heading over the same TempTab, so column N of CTR, CTE, CTO
                    ' and CTX describes the same combination.
                    strSQLString = strSQLString & "Depth, " & ms_CNMT_SPEC_REF & ", HOLE_LOCA PIVOT HOLE_LOCA & ',' & CLEA_GPBY & ', ' & AGSCHGP_Order & ', ' & " & IIf(IsProPlusDatabase, "belleLiaProjectID & ', ' &  ", "") & "ItemKey & ', ' & CNMT_TTYP & ', ' & CNMT_UNIT"
                    rsCLEATemp = goBelleliaRulesData.CurrentProject.OpenRecordset(strSQLString,
                        RecordsetTypeEnum.dbOpenSnapshot, RecordsetOptionEnum.dbSeeChanges)
                    ' populate the table
                    If IsProPlusDatabase Then
                        ' iCleaFieldCount is the index of the first pivot column: 7, or 8 with the
                        ' project ID. The overlap maps that index to R01, since 7 - 6 = 1.
                        ' lngGridSectionSize is the last field index the compaction loop scans.
                        iCleaFieldCount = 8
                        lngGridSectionOverlap = 7
                        lngGridSectionSize = 106
                    Else
                        iCleaFieldCount = 7
                        lngGridSectionOverlap = 6
                        lngGridSectionSize = 105
                    End If
                    ' A SAMP_ID column adds one to all three values; for a non-Pro Plus database,
                    ' 7, 6 and 105 become 8, 7 and 106.
                    If blHasSampleIDField Then
                        iCleaFieldCount = iCleaFieldCount + 1
                        lngGridSectionOverlap = lngGridSectionOverlap + 1
                        lngGridSectionSize = lngGridSectionSize + 1
                    End If
                    If Not rsCLEATemp.EOF Then
                        ' iRowCount holds the last field index of the pivot result. After the
                        ' final pass it is also used below to size the report.
                        iRowCount = rsCLEATemp.Fields.Count - 1
                        Do While Not rsCLEATemp.EOF

                            rsi.AddNew()

                            If IsProPlusDatabase Then
                                rsi.Fields("belleLiaProjectID").Value = "" & rsCLEATemp.Fields("belleLiaProjectID").Value.ToString
                            End If
                            ' Text fields are built with "" & Value.ToString. ToString on a DBNull
                            ' value gives an empty string, so null cells are stored as "".
                            rsi.Fields("PointID").Value = "" & rsCLEATemp.Fields("PointID").Value.ToString
                            rsi.Fields("SAMP_Depth").Value = rsCLEATemp.Fields("SAMP_Depth").Value
                            rsi.Fields("SAMP_REF").Value = "" & rsCLEATemp.Fields("SAMP_REF").Value.ToString
                            rsi.Fields("SAMP_TYPE").Value = "" & rsCLEATemp.Fields("SAMP_TYPE").Value.ToString

                            If blHasSampleIDField Then
                                rsi.Fields("SAMP_ID").Value = "" & rsCLEATemp.Fields("SAMP_ID").Value.ToString
                            End If

                            ' The table column is always named SPEC_REF, while the pivot result
                            ' uses the name held in ms_CNMT_SPEC_REF.
                            rsi.Fields("SPEC_REF").Value = "" & rsCLEATemp.Fields(ms_CNMT_SPEC_REF).Value.ToString
                            rsi.Fields("Depth").Value = rsCLEATemp.Fields("Depth").Value

                            ' Pivot columns from iCleaFieldCount to the last index are written to
                            ' R01, R02 and so on. Without a project ID or SAMP_ID, index 7 gives 7
                            ' - 6 = 1, padded to "R01". Index 16 gives 10, written as "R10".
                            For iCrossTabField = iCleaFieldCount To iRowCount
                                strFieldName = "R" & IIf(Len(CStr(iCrossTabField - lngGridSectionOverlap)) = 1, "0" & iCrossTabField - lngGridSectionOverlap, iCrossTabField - lngGridSectionOverlap)
                                rsi.Fields(strFieldName).Value = "" & rsCLEATemp.Fields(iCrossTabField).Value.ToString
                            Next iCrossTabField
                            rsi.Update(1, False)
                            rsCLEATemp.MoveNext()
                        Loop
                    End If

                    ' determine sections and total M & E values
                    RecordsetClose(rsCLEATemp)
                    ' This count is passed to GetRows as the number of rows to read into the
                    ' array.
                    lngRowCount = rsi.RecordCount

                    ' Compaction moves the non-blank values of every result column up to the top
                    ' rows, keeping their order, so each column's values sit in consecutive rows
                    ' from the first. The whole table is read into an array, rearranged there and
                    ' then written back.
                    If bRemoveEmptyFields Then

                        rsi.MoveFirst()

                        Try

                            ' GetRows returns a two-dimensional array indexed by field and then
                            ' row, which is why the loops below put the column first.
                            avGridValues = rsi.GetRows(lngRowCount)
                            For lngColumnIncr = iCleaFieldCount To lngGridSectionSize

                                If lngColumnIncr = iCleaFieldCount + 1 Then
                                    strOutput = ""
                                End If

                                ' lngColEndCntr is the last row filled in the current column and
                                ' starts at -1. Example: values "", "a", "", "b" in rows 0 to 3
                                ' become "a", "b", "", "". A value already in place is cleared and
                                ' then written back to the same cell.
                                lngColEndCntr = -1

                                For lngRowIncrement = 0 To UBound(avGridValues, 2) ' "avGridValues" are Column and Row values

                                    If Not IsDBNull(avGridValues(lngColumnIncr, lngRowIncrement)) _
                                            AndAlso Len(avGridValues(lngColumnIncr, lngRowIncrement)) <> 0 Then
                                        strCtrProjTag = CStr(avGridValues(lngColumnIncr, lngRowIncrement))
                                        avGridValues(lngColumnIncr, lngRowIncrement) = ""
                                        avGridValues(lngColumnIncr, lngColEndCntr + 1) = strCtrProjTag
                                        lngColEndCntr = lngColEndCntr + 1
                                    End If

                                Next lngRowIncrement

                            Next lngColumnIncr

                            'Clear Temporary Table
                            RecordsetClose(rsi)
                            ' empty cross tab table before writing back the values
                            strSQL = "DELETE * FROM " & strCrossTabTable
                            ' The table is emptied and refilled row by row from the array. Cells
                            ' holding DBNull are skipped and keep the field's default.
                            goBelleliaRulesData.CurrentProject.Execute(strSQL, RecordsetOptionEnum.dbSeeChanges)

                            ' open the current table for the next type
                            strSQL = "SELECT * FROM " & strCrossTabTable
                            rsi = goBelleliaRulesData.CurrentProject.OpenRecordset(strSQL, RecordsetTypeEnum.dbOpenDynaset, RecordsetOptionEnum.dbSeeChanges)
                            ' we got the array of values now put em back in
                            For lngRowIncrement = 0 To UBound(avGridValues, 2) ' "avGridValues" are Column and Row values
                                rsi.AddNew()
                                For lngColumnIncr = 0 To UBound(avGridValues, 1) ' "avGridValues" are Column and Row values
                                    If Not IsDBNull(avGridValues(lngColumnIncr, lngRowIncrement)) Then
                                        rsi.Fields(lngColumnIncr).Value = avGridValues(lngColumnIncr, lngRowIncrement)
                                    End If
                                Next ' lng column incr
                                rsi.Update(1, False)
                            Next  'lngRowIncr

                            RecordsetClose(rsi)

                        Catch p_err As Exception
                            ' Any error during compaction shows the full exception and ends the
                            ' routine, so the later pivots, CTF and the script are not produced.
                            MsgBox(p_err.ToString & vbCrLf & p_err.Message, MsgBoxStyle.Critical, "belleLia Contaminated Land Tool")
                            RecordsetClose(rsi)
                            Exit Sub
                        End Try

                    Else
                        ' Without compaction the recordset is simply closed; its rows were already
                        ' saved by Update.
                        RecordsetClose(rsi)
                    End If

                Next j

                ' Formatting codes come from the library file. Type "E" wraps values whose CTE
                ' cell is -1, type "O" those whose CTO cell is -1, and type "X" those whose CTX
                ' cell is -1. A row of any other type, including a null type, stops the routine
                ' with a message before CTF is built, and a type with no row leaves its codes
                ' empty.
                strSQLString = "SELECT Type , Formatting_Code_On , Formatting_Code_Off FROM QUANELIN_FORMATTING In '" & goBelleliaRulesData.BelleliaConfig.LibraryFile & "'"
                rsLIBRARY = goBelleliaRulesData.CurrentProject.OpenRecordset(strSQLString, RecordsetTypeEnum.dbOpenSnapshot)

                If Not rsLIBRARY.EOF Then
                    Do While Not rsLIBRARY.EOF
                        If Not IsDBNull(rsLIBRARY.Fields("Type").Value) AndAlso rsLIBRARY.Fields("Type").Value.ToString = "E" Then

                            strExFormatCode_On = rsLIBRARY.Fields("Formatting_Code_On").Value.ToString
                            strExFormatCode_Off = rsLIBRARY.Fields("Formatting_Code_Off").Value.ToString

                        ElseIf Not IsDBNull(rsLIBRARY.Fields("Type").Value) AndAlso rsLIBRARY.Fields("Type").Value.ToString = "O" Then

                            strOutFormatCode_On = rsLIBRARY.Fields("Formatting_Code_On").Value.ToString
                            strOutFormatCode_Off = rsLIBRARY.Fields("Formatting_Code_Off").Value.ToString

                        ElseIf Not IsDBNull(rsLIBRARY.Fields("Type").Value) AndAlso rsLIBRARY.Fields("Type").Value.ToString = "X" Then

                            strExOFormatCode_On = rsLIBRARY.Fields("Formatting_Code_On").Value.ToString
                            strExOFormatCode_Off = rsLIBRARY.Fields("Formatting_Code_Off").Value.ToString

                        Else

                            MsgBox("CrossTabPopTables: QUANELIN_FORMATTING Library Table Problem.", MsgBoxStyle.Exclamation, "belleLia Contaminated Land Tool")
                            Exit Sub

                        End If
                        rsLIBRARY.MoveNext()
                    Loop
                End If

                'close the rslibrary recordset
                RecordsetClose(rsLIBRARY)

                ' get the cross tabbed result recordsets and loop through them
                strSQLString = "SELECT * FROM CTR ORDER BY " &
                    IIf(IsProPlusDatabase, "belleLiaProjectID, ", "") &
                    "PointID,SAMP_Depth,SAMP_REF,SAMP_TYPE," &
                    IIf(blHasSampleIDField, "SAMP_ID,", "") &
                    "Depth,SPEC_REF"
                ' The four tables are read with the same ORDER BY. When they are stepped together,
                ' row k of each therefore refers to the same sample.
                rsCTR = goBelleliaRulesData.CurrentProject.OpenRecordset(strSQLString, RecordsetTypeEnum.dbOpenSnapshot)
                strSQLString = "SELECT * FROM CTE ORDER BY " & IIf(IsProPlusDatabase, "belleLiaProjectID, ", "") &
                    "PointID,SAMP_Depth,SAMP_REF,SAMP_TYPE," &
                    IIf(blHasSampleIDField, "SAMP_ID,", "") &
                    "Depth,SPEC_REF"
                rsCTE = goBelleliaRulesData.CurrentProject.OpenRecordset(strSQLString, RecordsetTypeEnum.dbOpenSnapshot)
                strSQLString = "SELECT * FROM CTO ORDER BY " &
                    IIf(IsProPlusDatabase, "belleLiaProjectID, ", "") &
                    "PointID,SAMP_Depth,SAMP_REF,SAMP_TYPE," &
                    IIf(blHasSampleIDField, "SAMP_ID,", "") &
                    "Depth,SPEC_REF"
                rsCTO = goBelleliaRulesData.CurrentProject.OpenRecordset(strSQLString, RecordsetTypeEnum.dbOpenSnapshot)

                strSQLString = "SELECT * FROM CTX ORDER BY " & IIf(IsProPlusDatabase, "belleLiaProjectID, ", "") &
                    "PointID,SAMP_Depth,SAMP_REF,SAMP_TYPE," &
                    IIf(blHasSampleIDField, "SAMP_ID,", "") &
                    "Depth,SPEC_REF"
                rsCTX = goBelleliaRulesData.CurrentProject.OpenRecordset(strSQLString, RecordsetTypeEnum.dbOpenSnapshot)

                ' assemble the final cross tab table

                ' empty the table
                strSQLString = "DELETE * FROM CTF"
                goBelleliaRulesData.CurrentProject.Execute(strSQLString, RecordsetOptionEnum.dbSeeChanges)

                strSQLString = "SELECT * FROM CTF"
                rsCTF = goBelleliaRulesData.CurrentProject.OpenRecordset(strSQLString, RecordsetTypeEnum.dbOpenDynaset, RecordsetOptionEnum.dbSeeChanges)

                ' merge the records with formatting codes
                If Not rsCTR.EOF And Not rsCTE.EOF And Not rsCTO.EOF And Not rsCTX.EOF Then
                    ' now layer the formatting codes to the result texts and the groups

                    Do While Not rsCTR.EOF
                        ' CTF is filled only when all four tables have rows. Each CTR row advances
                        ' CTE, CTO and CTX by one, so the merge relies on the four tables having
                        ' matching rows in matching order.
                        rsCTF.AddNew()

                        If IsProPlusDatabase Then
                            rsCTF.Fields("belleLiaProjectID").Value = "" & rsCTR.Fields("belleLiaProjectID").Value.ToString
                        End If
                        rsCTF.Fields("PointID").Value = "" & rsCTR.Fields("PointID").Value.ToString
                        rsCTF.Fields("SAMP_Depth").Value = rsCTR.Fields("SAMP_Depth").Value
                        rsCTF.Fields("SAMP_REF").Value = "" & rsCTR.Fields("SAMP_REF").Value.ToString
                        rsCTF.Fields("SAMP_TYPE").Value = "" & rsCTR.Fields("SAMP_TYPE").Value.ToString

                        If blHasSampleIDField Then
                            rsCTF.Fields("SAMP_ID").Value = "" & rsCTR.Fields("SAMP_ID").Value.ToString
                        End If

                        rsCTF.Fields("SPEC_REF").Value = "" & rsCTR.Fields(ms_CNMT_SPEC_REF).Value.ToString
                        rsCTF.Fields("Depth").Value = rsCTR.Fields("Depth").Value
                        For iCrossTabField = iCleaFieldCount To iRowCount
                            strFieldName = "R" & IIf(Len(CStr(iCrossTabField - lngGridSectionOverlap)) = 1,
                            "0" & iCrossTabField - lngGridSectionOverlap, iCrossTabField - lngGridSectionOverlap)
                            ' Only non-null CTR cells are written. Where CTR is null, the CTF
                            ' field stays empty whatever the flag tables hold.
                            If Not IsDBNull(rsCTR.Fields(strFieldName).Value) Then
                                vFormData = CStr(IIf(Not IsDBNull(rsCTR.Fields(strFieldName).Value), "" & rsCTR.Fields(strFieldName).Value.ToString, ""))
                                ' Codes are layered from the inside out: CTE codes wrap the
                                ' result, CTO codes wrap that, and CTX codes go outermost.
                                ' Example: "12" with CTE and CTO both -1 becomes
                                ' strOutFormatCode_On & strExFormatCode_On & "12" &
                                ' strExFormatCode_Off & strOutFormatCode_Off. A flag cell that is
                                ' null or not exactly "-1" adds nothing.
                                vFormData = CStr(IIf(Not IsDBNull(rsCTE.Fields(strFieldName).Value), CStr(IIf(rsCTE.Fields(strFieldName).Value.ToString = "-1", strExFormatCode_On, "")) & vFormData & CStr(IIf(rsCTE.Fields(strFieldName).Value.ToString = "-1", strExFormatCode_Off, "")), vFormData))
                                vFormData = CStr(IIf(Not IsDBNull(rsCTO.Fields(strFieldName).Value), CStr(IIf(rsCTO.Fields(strFieldName).Value.ToString = "-1", strOutFormatCode_On, "")) & vFormData & CStr(IIf(rsCTO.Fields(strFieldName).Value.ToString = "-1", strOutFormatCode_Off, "")), vFormData))
                                vFormData = CStr(IIf(Not IsDBNull(rsCTX.Fields(strFieldName).Value), CStr(IIf(rsCTX.Fields(strFieldName).Value.ToString = "-1", strExOFormatCode_On, "")) & vFormData & CStr(IIf(rsCTX.Fields(strFieldName).Value.ToString = "-1", strExOFormatCode_Off, "")), vFormData))
                                rsCTF.Fields(strFieldName).Value = "" & vFormData
                            End If

                        Next iCrossTabField

                        rsCTF.Update(1, False)
                        rsCTR.MoveNext()
                        rsCTE.MoveNext()
                        rsCTO.MoveNext()
                        rsCTX.MoveNext()
                    Loop
                End If
                RecordsetClose(rsCTF)
                RecordsetClose(rsCTR)
                RecordsetClose(rsCTE)
                RecordsetClose(rsCTO)
                RecordsetClose(rsCTX)
                ' TempTab is dropped only for non-Pro Plus databases, matching how it was created
                ' above.
                If Not IsProPlusDatabase Then
                    goBelleliaRulesData.CurrentProject.Execute("DROP TABLE TempTab", RecordsetOptionEnum.dbSeeChanges)
                End If

                ' Example: 30 pivot fields with no project ID or SAMP_ID give a last index of 29,
                ' and 29 - 6 = 23, which is the count of R columns R01 to R23.
                iRowCount = iRowCount - lngGridSectionOverlap ' Reduce by the overlap for the non-result fields

                ' get num col and num row
                strSQLString = "SELECT NumCol , NumRow FROM QUANELIN_CROSSTAB_RPTS In '" & goBelleliaRulesData.BelleliaConfig.LibraryFile & "'" &
                " WHERE " & "Name" & " = '" & SqlQuote(.BelleliaRptName) & "'"

                ' NumCol becomes xNum, the result columns per run, and NumRow becomes lngEndCol,
                ' the rows per page. A null value passes through CInt(Nothing), which gives 0.
                rsLIBRARY = goBelleliaRulesData.CurrentProject.OpenRecordset(strSQLString, RecordsetTypeEnum.dbOpenSnapshot)
                If Not rsLIBRARY.EOF Then
                    xNum = CInt(IIf(Not IsDBNull(rsLIBRARY.Fields("NumCol").Value), rsLIBRARY.Fields("NumCol").Value, Nothing))
                    lngEndCol = CInt(IIf(Not IsDBNull(rsLIBRARY.Fields("NumRow").Value), rsLIBRARY.Fields("NumRow").Value, Nothing))

                End If
                RecordsetClose(rsLIBRARY)
                ' At least one row per page is used, so the page count below never divides by zero
                ' rows.
                If lngEndCol < 1 Then
                    lngEndCol = 1
                End If
                ' Integer "/" gives a Double, so Ceiling rounds a part-filled run up: 23 columns
                ' with 10 per run gives 2.3 and therefore 3 runs.
                lngTotalPage = CInt(Math.Ceiling(iRowCount / xNum))
                ' if we are removing empty fields then we need to arrange the page numbers of the 
                ' table into the current run number's page counters
                If bRemoveEmptyFields Then
                    ' With compaction, each run's page count depends on its longest compacted
                    ' column. Example with 10 columns per run and 20 rows per page: if the fullest
                    ' column of run 1 has 45 values, run 1 needs Ceiling(45 / 20) = 3 pages and
                    ' run 2 starts on page 4.
                    xlngCntr = 1
                    For X_Col_C = 1 To lngTotalPage
                        lngMaxCountNonBlank = 0
                        For incrRowCntr = (((X_Col_C - 1) * xNum) + 1) To (X_Col_C * xNum)
                            ' For incrRowCntr 5 this sums over R05, and for 12 over R12; single
                            ' digits are padded to match the field names. A row adds 1 when that
                            ' CTR column has a non-empty value.
                            strSQLString = "SELECT SUM(IIF(LEN(" & IIf(incrRowCntr < 10, "R0" & incrRowCntr, "R" & incrRowCntr) & "),1,0)) AS CountNonBlank FROM CTR"
                            rsi = goBelleliaRulesData.CurrentProject.OpenRecordset(strSQLString, RecordsetTypeEnum.dbOpenSnapshot)
                            If Not rsi.EOF Then
                                lngCountNonBlank = rsi.Fields(s_FCountNonBlank).Value ' holds a count value
                            End If
                            RecordsetClose(rsi)
                            If lngCountNonBlank > lngMaxCountNonBlank Then
                                lngMaxCountNonBlank = lngCountNonBlank
                            End If
                        Next  'inc row cntr

                        ' ReDim Preserve can change only the last dimension, so the run number is
                        ' the second index and the start page is kept at index 1 of the first.
                        ReDim Preserve avPageValues(1, X_Col_C)
                        avPageValues(1, X_Col_C) = xlngCntr 'the starting page number for Run Num X_Col_C
                        ' recalculate the number of pages required for this run
                        xlngCntr = xlngCntr + CInt(Math.Ceiling(lngMaxCountNonBlank / lngEndCol))
                    Next X_Col_C
                    ' xlngCntr ends one past the last page, so subtracting 1 gives the total. In
                    ' the example above, runs of 3 and 2 pages leave xlngCntr at 6 and a total of
                    ' 5. Without compaction, intTotalPage and every start page stay 0.
                    intTotalPage = xlngCntr - 1

                End If

                ' Each run below appends one OUTPUT block to strOutput, with sections marked "**".
                ' The report variables go in as an <ARRAY> list of name,value lines, including
                ' this run's number, the total runs and the start page.
                strNodeValue = ""
                strOperation = "OUTPUT"
                strOutputTable = "GrfcTbl"
                strRunNum = .BelleliaRptName
                ' For non-Pro Plus databases the database's Name is given as the Project value.
                ' Pro Plus uses CurrentProjectID and adds the connection details below.
                strCleaTempTableName = goBelleliaRulesData.CurrentProject.Name

                For intRunNum = 1 To lngTotalPage
                    If .Preview Then
                        strPrintMode = "PREVIEW"
                    ElseIf .Print Then
                        strPrintMode = "PRINT"
                    Else
                        strPrintMode = "EXPORT"
                        ' export wants the additional options
                        If intRunNum = 1 Then ' then open a new file for creation, otherwise just add to the end of the file
                            ' When exporting, the first run creates the file and later runs append
                            ' to it, so all runs end up in the one file given by .PdfPathAndFile.
                            ' In preview or print mode, the path and mode stay empty.
                            strExportMode = " | New"
                        Else
                            strExportMode = " | Append"
                        End If
                        strOutputFileAndPath = .PdfPathAndFile
                    End If

                    ' get the starting page number on the page
                    If bRemoveEmptyFields Then
                        lngStartPageNum = CInt(avPageValues(1, intRunNum))

                    End If

                    ' set up the arrays for additional printout which has the report variables
                    strAdditional = ("" &
                                "<ARRAY>" & vbCrLf &
                                "Title," & .Title & vbCrLf &
                                "TableNo," & .Table & vbCrLf &
                                "Checked," & .CheckedBy & vbCrLf &
                               "Approved," & .ApprovedBy & vbCrLf &
                               "Date," & .CrossTabDate & vbCrLf &
                               "Location Sub Division," & .Loca & vbCrLf &
                               "Determinand Group," & .DetermGroup & vbCrLf &
                               "Notes/Key," & .NotesKey & vbCrLf &
                               "Exclude," & IIf(.Exclude, "yes", "") & vbCrLf &
                               "Range Group By Code," & .GroupBy & vbCrLf &
                               "Output Run Number," & intRunNum & vbCrLf &
                               "Suppress Highlighting," & IIf(.SuppressHigh, "yes", "") & vbCrLf &
                               "Threshold Replacement Text," & .ThresholdReplacementText & vbCrLf &
                               "Total Run Number," & lngTotalPage & vbCrLf &
                               "Total Number Pages," & intTotalPage & vbCrLf &
                               "Start Run Page Number," & lngStartPageNum & vbCrLf &
                               "</ARRAY>")

                    'For each output run, append a command to the script, delineated by carriage returns
                    strOutput = strOutput & vbCrLf &
                                "**Operation" & vbCrLf &
                                strOperation & vbCrLf &
                                "**Command" & vbCrLf &
                                strPrintMode & vbCrLf &
                                "**Properties" & vbCrLf &
                                "Type=" & strOutputTable & vbCrLf &
                                "Name=" & strRunNum & vbCrLf &
                                "Report_Variables=" & strAdditional & vbCrLf &
                                "**Spec" & vbCrLf &
                                "Project=" & IIf(IsProPlusDatabase, CurrentProjectID, strCleaTempTableName) & vbCrLf &
                                    "Range=" & strNodeValue & vbCrLf

                    ' Server, driver and credentials are read from the database's Connect string.
                    ' The driver is translated to a numeric source mode, which is written as both
                    ' DbSourceMode and DbServerType.
                    If IsProPlusDatabase Then
                        Dim properties As Collection = CConnection.PropertyCollectionFromConnection(goBelleliaRulesData.CurrentProject.Connect)
                        Dim server As String = CConnection.PropertyCollectionValue(properties, "SERVER")

                        Dim DbDriver As String = CConnection.PropertyCollectionValue(properties, "DRIVER")
                        Dim DbSourceMode As Integer = CConnection.TranslateDriverToProviderType(DbDriver)

                        ' Determine user ID and password
                        Dim strUser As String = CConnection.PropertyCollectionValue(properties, "UID")
                        Dim strPwd As String = CConnection.PropertyCollectionValue(properties, "PWD")
                        Dim savePassword As String
                        ' An empty password selects authentication value "2" and omits the user
                        ' and password lines. Any password selects "1", and the user name and
                        ' password from the connection string are both written into the script.
                        If strPwd = "" Then
                            savePassword = "2"
                        Else
                            savePassword = "1"
                        End If

                        strOutput = strOutput &
                              "DbSourceMode=" & DbSourceMode.ToString & vbCrLf &
                              "DbServerName=" & server & vbCrLf &
                              "DbServerType=" & DbSourceMode.ToString & vbCrLf &
                              "DbServerAuthentication=" & savePassword & vbCrLf
                        If savePassword = "1" Then
                            strOutput = strOutput & "DbServerUsername=" & strUser & vbCrLf &
                          "DbServerPassword=" & strPwd & vbCrLf
                        End If
                        strOutput = strOutput & "EnterpriseDb=" & strCleaTempTableName & vbCrLf
                    End If

                    ' Every run ends with an ExportFile line and a fixed resolution line. This
                    ' also happens in print and preview mode, where the file part is empty.
                    strOutput = strOutput & "ExportFile=" & strOutputFileAndPath & strExportMode & vbCrLf &
                                   "Resolution = 1200"

                Next

                ' if the user wanted to see the output immediately, set this part up
                If .ViewPDF Then
                    ' When the user asked to view the output and a file path exists, a final
                    ' operation opens that file. The path is quoted so any spaces in it are kept.
                    If strOutputFileAndPath.Length > 0 Then

                        strOutput = strOutput & vbCrLf &
                            "**OPERATION" & vbCrLf &
                            "EXECUTE PROGRAM = " & Chr(34) & strOutputFileAndPath & Chr(34)

                    End If
                End If

                ' pass in the formatted command string here
                goBelleliaRulesData.RunScript(strOutput, True)

            End With
            Exit Sub
        Catch ex As Exception
            MessageBox.Show("Error in CrossTabPopTables : " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Setting the counter to 0 makes the next CLEA_One_Calc_FromAddIn call redo the SGV check and
    ''' include all outliers. It also makes StatsRunFnB use the "Normal" method on its next pass.
    ''' </summary>
    Public Sub ResetCalcNumber()
        Try
            Settings.NumberOfCalculationsPerformed = 0

        Catch ex As Exception
            MessageBox.Show("Error in ResetCalcNumber: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Clears the non-detect, outlier, distribution and CLEA tables and resets the pass counter, so
    ''' the tables and the counter both reflect that no calculation has run. The grid is refreshed
    ''' last so it shows the emptied tables.
    ''' </summary>
    Public Sub ClearAllTables()
        Try

            NonDetect.ClearTable()
            Outlier.ClearTable()
            Distribution.ClearTable()
            ClearCleaTable()
            Settings.NumberOfCalculationsPerformed = 0
            goBelleliaRulesData.GridData.ForceRefresh()
        Catch ex As Exception
            MessageBox.Show("Error in ClearAllTables: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub


    ''' <summary>
    ''' Shows the settings form on a freshly loaded copy of the settings. Only OK saves: the form's
    ''' object replaces Settings, and if the form reports a change, all result tables are cleared.
    ''' Cancel changes nothing.
    ''' </summary>
    Public Sub CSET_FromAddIn()
        Dim States As DialogResult

        Try

            If Not Licensing.IsLicensed() Then Exit Sub

            Settings.GetSettings()
            With New frmSettings

                .MySettings = Settings
                States = .ShowDialog

                Select Case States

                    Case System.Windows.Forms.DialogResult.OK
                        Settings = .MySettings
                        Settings.SaveSettings()

                        If .Changed Then
                            ClearAllTables()
                            If Not Settings.SuppressMessageBox Then
                                MsgBox("The Normality, Non-Detect, and Outlier Detail Settings tables have been cleared.", MsgBoxStyle.Information, "belleLia Contaminated Land Tool")
                            End If
                        End If
                    Case System.Windows.Forms.DialogResult.Cancel
                End Select

            End With

        Catch ex As Exception
            MessageBox.Show("Error in CSET_FromAddIn: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Runs three data checks that report to the user, forcing messages on while they run. The
    ''' earlier SuppressMessageBox value is restored on both the normal path and the error path.
    ''' </summary>
    Public Sub Validate()
        ' This procedure checks that missing AGS Chemicals and I_C_HasZero exists

        Dim SavedMessage As Boolean

        Try
            SavedMessage = Settings.SuppressMessageBox

            ' Turn messages on
            Settings.SuppressMessageBox = False

            ' I_C_HasZero exists?
            Contaminant.HasZeroResult(IsProPlusDatabase)

            ' Missing Agschemicals
            Contaminant.IsMissingAGSChemicals()

            ' tell user to update land use information on validation checker
            Validation.MissingLandUse()

            Settings.SuppressMessageBox = SavedMessage

        Catch ex As Exception
            Settings.SuppressMessageBox = SavedMessage
            MessageBox.Show("Error in Validate: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Fills in and shows the About dialog; the EULA location passed to it is the program folder
    ''' after PathMinusOne.
    ''' </summary>
    Public Sub VersionEditionInfo()
        Try
            Dim strImagePath As String = Nothing

            With New CAbout
                .ProductTitle = "belleLia Contaminated Land Tool - Version " & CommonProcedures.Version
                .ProductDescription = "CL:AIRE 2008"
                strImagePath = goBelleliaRulesData.FolderPath(belleLiaFolderPath.belleLia_fpProgram)
                .EulaPath = PathMinusOne(strImagePath)
                .LegalNotice = "Portions Copyright (c) Microsoft Corporation"
                .ShowDialog()
            End With
        Catch ex As Exception
            MessageBox.Show("Error in VersionEditionInfo: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds CLEA from per-group source rows supplied by Analysis.CnmtStatsSQL. "CLEA_GPBY" is
    ''' passed as the source field that carries each row's group-by value. StatsRunFnB reports its
    ''' own errors, so its return value changes nothing here.
    ''' </summary>
    Private Sub CLEA_Statistics()

        'Turn  statistics into table
        Dim sSamplingExpressionTableCol As String = ""
        Dim sCnmtSql As String = ""
        Dim sCleaSql As String = ""
        Dim sTable As String = ""

        Try

            ' rsi in StatsRunFnB is opened on this list, so every CLEA field written there must
            ' appear here. Pro Plus adds belleLiaProjectID at the front.
            sCleaSql = "SELECT " & IIf(IsProPlusDatabase, "belleLiaProjectID,", "") &
            "CLEA_CNMT, CLEA_TTYP, CLEA_LOCA, CLEA_LDUS, CLEA_GPBY, CLEA_SGV, CLEA_UNIT, " &
            "CLEA_N, CLEA_AX, CLEA_S, CLEA_USxx, " &
            "CLEA_PFMEAN, CLEA_T, CLEA_T0, CLEA_TCRIT, CLEA_K0, CLEA_KCRIT, CLEA_P1, " &
            "CLEA_PFMAX, CLEA_TCAPC, ItemKey, CLEA_MAXX, CLEA_TDIS, CLEA_REM, " &
            "CLEA_MINX, CLEA_TN, CLEA_MINY, CLEA_DDESC, CLEA_CHGP, CLEA_USzz, " &
            "CLEA_NEXCD, CLEA_NOUTR, CLEA_NDEX, CLEA_OUT_EXCL," &
            "CLEA_NDT_EXCL,CLEA_TOTPOP, TEST_SCENARIO, NO_REJECT_NULL, CAN_REJECT_NULL, CLEA_BASIS " &
            "FROM CLEA"

            sCnmtSql = Analysis.CnmtStatsSQL()

            'Run statistics
            If StatsRunFnB(sCnmtSql, sCleaSql, "CLEA_GPBY") Then Exit Sub

        Catch ex As Exception
            MessageBox.Show("Error in CLEA_Statistics: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try


    End Sub

    ''' <summary>
    ''' Writes one CLEA row for each row of the source query. It returns False once every row is
    ''' written, and True when the source is empty or an exception occurs. Rows whose count n lies
    ''' within the population limits get statistics and a hypothesis test; other rows get counts and
    ''' a remark. prsAGBY names the source field holding the group-by value.
    ''' </summary>
    Private Function StatsRunFnB(ByVal pvsCnmtSql As String, ByVal pvsCleaSql As String,
                    Optional ByRef prsAGBY As String = Nothing) As Boolean

        Dim rsi As Recordset = Nothing
        Dim iIRec As Integer = 0
        Dim iIPass As Integer
        Dim dLevelOfSignificance As Double = 0 'level of significance
        Dim sGroupBy As String = ""
        Dim dCriticalConcentration As Double = 0
        Dim dSignificanceLevel As Double = 0
        Dim dpU95 As Double = 0 'U95
        Dim dpU99 As Double = 0 'U99
        Dim bIsSuccessfull As Boolean = False
        Dim bIsPlanning As Boolean
        Dim dKCRIT As Double = 0
        Dim drbTestStat As Double = 0
        Dim dAlpha As Double
        Dim drbMin As Double
        Dim drbMax As Double
        Dim drbCount As Double
        Dim drbMean As Double
        Dim dpStdDev As Double
        Dim rsCNMT As Recordset = Nothing
        Dim rsnStats As Recordset = Nothing
        Dim rsTemp As Recordset = Nothing
        Dim dPopulation As Double = 0
        Dim sSamplingExpressionTableCol As String
        Dim prn As Double
        Dim sLoca As String
        Dim iItemKey As Integer = 0
        Dim dpLCL95 As Double
        Dim dpLCL99 As Double = 0
        Dim dT0 As Double
        Dim dTn95 As Double
        Dim drbCountNonDt As Integer
        Dim drbCountOutlier As Integer
        Dim iOutlierCount As Integer
        Dim lProjectId As Integer
        Dim sDetectionMethod As String
        Dim sOutlierMethod As String
        Dim sSGVSource As String = ""
        Dim sSGVRemark As String = ""
        Dim sAgschemDesc As String
        Dim sAGBYOrder As String = ""
        Dim sLanduse As String = ""
        Dim sMessage As String
        Dim sCriteria As String


        Try
            ' Starting with True means any exception caught below also returns True.
            StatsRunFnB = True   ' default failure

            'get  Calculate probability of making correct conclusion during Preview and Print
            dLevelOfSignificance = Settings.LevelOfSignificance / 100

            'Clear the Clea table
            ClearCleaTable()

            'opens a record set on CLEA table
            ' get Population of a criteria
            rsCNMT = goBelleliaRulesData.CurrentProject.OpenRecordset(pvsCnmtSql, RecordsetTypeEnum.dbOpenSnapshot)
            rsnStats = goBelleliaRulesData.CurrentProject.OpenRecordset(pvsCnmtSql, RecordsetTypeEnum.dbOpenSnapshot)

            ' CLEA was emptied above, so an empty source leaves CLEA empty. The box points the
            ' user to land use in CSET, or in LOCA and POINT.
            If rsCNMT.EOF Then

                RecordsetClose(rsCNMT)
                RecordsetClose(rsnStats)
                If Settings.SuppressMessageBox Then
                    goBelleliaRulesData.ErrorMessage = "StatsRun query found no data."
                Else
                    MsgBox("StatsRun query found no data." & vbCrLf &
                        "Have you provided Land Use information on either the " & GetTableCaption("CSET") &
                        " table or the " & GetTableCaption("LOCA") & " and " & GetTableCaption("POINT") & " tables?", MsgBoxStyle.OkOnly, "belleLia Contaminated Land Tool")
                End If
                StatsRunFnB = True
                Exit Function

            End If

            ' rsi is opened on the column list from CLEA_Statistics, and each loop pass adds
            ' exactly one row through it.
            rsi = goBelleliaRulesData.CurrentProject.OpenRecordset(pvsCleaSql, RecordsetTypeEnum.dbOpenDynaset, RecordsetOptionEnum.dbSeeChanges)

            'Count the number of records in table
            rsCNMT.MoveLast(0)
            ' Moving to the last row first makes RecordCount the full row count, which sets the
            ' number of passes. rsCNMT is advanced once at the end of each pass.
            rsCNMT.MoveFirst()
            iIRec = rsCNMT.RecordCount

            For iIPass = 1 To iIRec

                'get stat criteria
                drbTestStat = 0
                ' Per-row values are reset so nothing from the previous source row carries into
                ' this one; bIsPlanning in particular must start False.
                dCriticalConcentration = 0
                sAGBYOrder = Nothing
                bIsSuccessfull = False
                dPopulation = 0
                sSGVSource = Nothing
                sSGVRemark = Nothing
                dSignificanceLevel = 0
                sGroupBy = Nothing
                sMessage = ""
                sOutlierMethod = "Normal"
                bIsPlanning = False

                ' A land use set in the settings overrides the per-location LOCA_LDUS1. The test
                ' scenario likewise comes from the settings, or otherwise from
                ' LandUse.TestScenario for that land use.
                If Len(Settings.LandUse) > 0 Then
                    sLanduse = Settings.LandUse
                Else
                    sLanduse = rsCNMT.Fields("LOCA_LDUS1").Value.ToString
                End If

                sLoca = rsCNMT.Fields("HOLE_LOCA").Value.ToString

                If Len(Settings.TestScenario) > 0 Then
                    sCriteria = Settings.TestScenario
                Else
                    sCriteria = LandUse.TestScenario(sLanduse)
                End If

                If IsProPlusDatabase Then
                    lProjectId = rsCNMT.Fields("belleLiaProjectID").Value
                Else
                    lProjectId = 0
                End If

                'Get the appropriate critical concentration

                sSamplingExpressionTableCol = "" & rsCNMT.Fields("ItemKey").Value.ToString
                sAgschemDesc = "" & rsCNMT.Fields("CNMT_TTYP").Value.ToString
                sAGBYOrder = "" & rsCNMT.Fields("CNMT_UNIT").Value.ToString

                ' The critical concentration is looked up by project, determinand key, land use,
                ' test type and unit, plus the row's group-by value when prsAGBY is given. Of the
                ' two strings passed in, only sSGVRemark is stored later, in CLEA_REM.
                dCriticalConcentration = SGVL.SGV(IsProPlusDatabase, lProjectId,
                    sSamplingExpressionTableCol, sLanduse, sAgschemDesc, sAGBYOrder,
                    sSGVSource, sSGVRemark, If(Len(prsAGBY) > 0, "" & rsCNMT.Fields(prsAGBY).Value.ToString, ""))

                ' dPopulation is n - 1, the degrees of freedom passed to backwardT; n = 8 gives 7.
                dPopulation = CDbl(rsCNMT.Fields("n").Value) - 1
                rsi.AddNew()
                'populate the table now CNMT table is original and CLEA is temporary
                If IsProPlusDatabase Then
                    rsi.Fields("belleLiaProjectID").Value = rsCNMT.Fields("belleLiaProjectID").Value
                End If
                rsi.Fields("CLEA_DDESC").Value = "" & rsCNMT.Fields("AGSCH_Desc").Value.ToString
                rsi.Fields("CLEA_CHGP").Value = "" & rsCNMT.Fields("AGSCH_Group").Value.ToString

                'get Parameter
                rsi.Fields("CLEA_CNMT").Value = "" & rsCNMT.Fields("ItemKey").Value.ToString
                rsi.Fields("CLEA_TTYP").Value = "" & rsCNMT.Fields("CNMT_TTYP").Value.ToString
                ' Store location and land use info.
                rsi.Fields("CLEA_LOCA").Value = sLoca
                rsi.Fields("CLEA_LDUS").Value = sLanduse
                rsi.Fields("TEST_SCENARIO").Value = sCriteria
                rsi.Fields("CLEA_UNIT").Value = "" & sAGBYOrder

                ' Both limits are inclusive. With limits 4 and 200, n = 4 and n = 200 get full
                ' statistics, while n = 3 goes to the remark branch.
                If CDbl(rsCNMT.Fields("n").Value) >= Settings.MinimumPopulation And CDbl(rsCNMT.Fields("n").Value) <= Settings.MaximumPopulation Then

                    'calculate backward t
                    drbTestStat = Analysis.backwardT(Settings.USNo * 2, dPopulation)

                    rsi.Fields("CLEA_N").Value = rsCNMT.Fields("n").Value

                    rsi.Fields("CLEA_AX").Value = rsCNMT.Fields("ax").Value

                    rsi.Fields("CLEA_S").Value = rsCNMT.Fields("s").Value

                    rsi.Fields("CLEA_MAXX").Value = rsCNMT.Fields("xmax").Value

                    rsi.Fields("CLEA_TDIS").Value = drbTestStat

                    rsi.Fields("CLEA_SGV").Value = dCriticalConcentration

                    rsi.Fields("CLEA_MINX").Value = rsCNMT.Fields("xmin").Value


                    If Len(prsAGBY) > 0 Then
                        rsi.Fields("CLEA_GPBY").Value = "" & rsCNMT.Fields(prsAGBY).Value.ToString
                    End If

                    'which is best x or log x?
                    Dim Data As Double()
                    ' The values are reloaded for this exact group using the CLEA fields just
                    ' written, so CLEA_GPBY must be set before this call. The mean and standard
                    ' deviation come from this LoadX data.
                    Data = Analysis.LoadX(IsProPlusDatabase, lProjectId, rsi.Fields("CLEA_CNMT").Value.ToString, sLoca,
                        rsi.Fields("CLEA_GPBY").Value.ToString, rsi.Fields("CLEA_CHGP").Value.ToString, rsi.Fields("CLEA_TTYP").Value.ToString,
                        rsi.Fields("CLEA_UNIT").Value.ToString)
                    ' Count is the size of this first load. It is used later for degrees of
                    ' freedom as Count - 1, even after Data is replaced.
                    Dim Count As Integer = Data.Length
                    ' calculate mean and std dev
                    drbMean = Analysis.Mean(Data)
                    dpStdDev = Analysis.StandardDeviation(Data, drbMean)
                    ' A zero standard deviation sets NO_REJECT_NULL False and skips the scenario
                    ' check. Both test branches below then also set CAN_REJECT_NULL False for the
                    ' same case.
                    If dpStdDev = 0 Then
                        rsi.Fields("NO_REJECT_NULL").Value = False
                        rsi.Fields("CLEA_BASIS").Value = "Standard Deviation = zero"
                    Else
                        ' When the mean alone decides, NO_REJECT_NULL and bIsPlanning are set
                        ' True, which stops the test branches from setting CAN_REJECT_NULL.
                        ' Example: in Planning with critical 100, a mean of 120 sets
                        ' NO_REJECT_NULL True, while a mean of 80 sets it False and leaves the
                        ' decision to the test. With no scenario set, CAN_REJECT_NULL is False.
                        Select Case sCriteria
                            Case "Planning"
                                'this is a planning scenario
                                If drbMean > dCriticalConcentration Then
                                    rsi.Fields("NO_REJECT_NULL").Value = True
                                    rsi.Fields("CLEA_BASIS").Value = "Sample Mean > Critical Concentration"
                                    bIsPlanning = True
                                Else
                                    rsi.Fields("NO_REJECT_NULL").Value = False
                                End If
                            Case "Part 2A"
                                'this is a Part 2A scenario
                                If drbMean < dCriticalConcentration Then
                                    rsi.Fields("NO_REJECT_NULL").Value = True
                                    rsi.Fields("CLEA_BASIS").Value = "Sample Mean < Critical Concentration"
                                    bIsPlanning = True
                                Else
                                    rsi.Fields("NO_REJECT_NULL").Value = False
                                End If
                            Case Else
                                'test scenario has not been set 
                                rsi.Fields("CAN_REJECT_NULL").Value = False
                        End Select
                    End If

                    ' Distribution.Method chooses the test below: "Chebychev" uses the k0 branch,
                    ' and any other value uses the one-sample t branch.
                    sDetectionMethod = Distribution.Method(IsProPlusDatabase, lProjectId,
                        rsi.Fields("CLEA_CNMT").Value.ToString, sLoca, rsi.Fields("CLEA_GPBY").Value.ToString,
                        rsi.Fields("CLEA_CHGP").Value.ToString, rsi.Fields("CLEA_TTYP").Value.ToString,
                        rsi.Fields("CLEA_UNIT").Value.ToString)

                    ' On the first pass the outlier method is forced to "Normal"; later passes
                    ' read it from the outlier table. "Normal" reloads the data with LoadX, and
                    ' any other method with LoadLogX, and that Data feeds the test statistics
                    ' below.
                    If Settings.NumberOfCalculationsPerformed = 0 Then
                        sOutlierMethod = "Normal"
                    Else
                        sOutlierMethod = Outlier.OutlierMethod(IsProPlusDatabase, lProjectId, rsi.Fields("CLEA_CNMT").Value.ToString,
                        sLoca, rsi.Fields("CLEA_GPBY").Value.ToString, rsi.Fields("CLEA_CHGP").Value.ToString,
                        rsi.Fields("CLEA_TTYP").Value.ToString,
                        rsi.Fields("CLEA_UNIT").Value.ToString)
                    End If

                    ' CLEA_TN, set next, is |ymin - y| / sy from the source row, or 0 when sy is
                    ' 0. For example, ymin 1.2, y 2.0 and sy 0.4 give 2.0.
                    rsi.Fields("CLEA_MINY").Value = rsCNMT.Fields("ymin").Value

                    'calculate backward t
                    rsi.Fields("CLEA_TN").Value = IIf(CDbl(rsCNMT.Fields("sy").Value) = 0, 0, (Math.Abs(CDbl(rsCNMT.Fields("ymin").Value) - CDbl(rsCNMT.Fields("y").Value)) / CDbl(rsCNMT.Fields("sy").Value)))

                    'store and calculate upper confidence limit and probabilities for normal and lognormal data

                    'if it is normal
                    If sOutlierMethod = "Normal" Then
                        Data = Analysis.LoadX(IsProPlusDatabase, lProjectId, rsi.Fields("CLEA_CNMT").Value.ToString, sLoca,
                        rsi.Fields("CLEA_GPBY").Value.ToString, rsi.Fields("CLEA_CHGP").Value.ToString, rsi.Fields("CLEA_TTYP").Value.ToString,
                        rsi.Fields("CLEA_UNIT").Value.ToString)
                    Else
                        'if method is either chebychev or lognormal
                        Data = Analysis.LoadLogX(IsProPlusDatabase, lProjectId, rsi.Fields("CLEA_CNMT").Value.ToString, sLoca,
                        rsi.Fields("CLEA_GPBY").Value.ToString, rsi.Fields("CLEA_CHGP").Value.ToString, rsi.Fields("CLEA_TTYP").Value.ToString,
                        rsi.Fields("CLEA_UNIT").Value.ToString)
                    End If

                    Select Case sDetectionMethod
                        Case "Chebychev"

                            ' k0 compares the data with CLEA_SGV. Both the 95% and 99% Chebychev
                            ' limits are computed, but only the 95% limit is stored, in CLEA_USxx.
                            drbTestStat = Analysis.K0(Data, rsi.Fields("CLEA_SGV").Value)

                            rsi.Fields("CLEA_K0").Value = drbTestStat

                            dpU95 = Analysis.ChebychevUCL95(Data)

                            dpU99 = Analysis.ChebychevUCL99(Data)

                            dKCRIT = Analysis.ChebychevK(5)
                            rsi.Fields("CLEA_KCRIT").Value = dKCRIT

                            'reject null
                            If dpStdDev = 0 Then
                                rsi.Fields("CAN_REJECT_NULL").Value = False
                                rsi.Fields("CLEA_BASIS").Value = "Standard Deviation = zero"
                            Else
                                ' Planning rejects when k0 < -kCrit, and Part 2A when k0 > kCrit.
                                ' With kCrit 4, Planning rejects at k0 = -5 and Part 2A at k0 = 5.
                                ' This block is skipped entirely when bIsPlanning is set.
                                If bIsPlanning = False Then
                                    Select Case sCriteria
                                        'this is a planning scenario
                                        Case "Planning"
                                            If drbTestStat < -dKCRIT Then
                                                rsi.Fields("CAN_REJECT_NULL").Value = True
                                                rsi.Fields("CLEA_BASIS").Value = "k0 < -kCrit (Planning scenario)"
                                            Else
                                                rsi.Fields("CAN_REJECT_NULL").Value = False
                                                rsi.Fields("CLEA_BASIS").Value = "k0 > -kCrit (Planning scenario)"
                                            End If
                                            'this is a Part 2A scenario
                                        Case "Part 2A"
                                            If drbTestStat > dKCRIT Then
                                                rsi.Fields("CAN_REJECT_NULL").Value = True
                                                rsi.Fields("CLEA_BASIS").Value = "k0 > kCrit (Part 2A scenario)"
                                            Else
                                                rsi.Fields("CAN_REJECT_NULL").Value = False
                                                rsi.Fields("CLEA_BASIS").Value = "k0 < kCrit (Part 2A scenario)"
                                            End If
                                        Case Else
                                            'test scenario has not been set
                                            rsi.Fields("CAN_REJECT_NULL").Value = False
                                            rsi.Fields("CLEA_BASIS").Value = "No Planning scenario set"
                                    End Select
                                End If
                            End If

                            ' Determine probability at kCrit as Alpha
                            dAlpha = Analysis.ChebychevAlpha(-drbTestStat)
                            ' prn is 1 minus ChebychevAlpha(-k0), and it is stored below as a
                            ' percentage in CLEA_P1.
                            prn = 1 - dAlpha

                            'Save the probabilities for display
                            rsi.Fields("CLEA_USxx").Value = dpU95
                            ' PFMEAN is "Yes" when the 95% Chebychev limit is below the critical
                            ' concentration: U95 of 90 against 100 gives "Yes", and 100 or more
                            ' gives "No". Only this branch sets it.
                            rsi.Fields("CLEA_PFMEAN").Value = IIf(CDbl(rsi.Fields("CLEA_USxx").Value) < dCriticalConcentration, "Yes", "No")

                        Case Else
                            ' The t branch stores the 95% lower limit in CLEA_USzz and t0 against
                            ' CLEA_SGV in CLEA_T0. The critical value is Tn95 with Count - 1
                            ' degrees of freedom, e.g. 9 for 10 values.
                            dpLCL95 = Analysis.LCL95(Data)
                            rsi.Fields("CLEA_USzz").Value = dpLCL95

                            dpLCL99 = Analysis.LCL99(Data)

                            dT0 = Analysis.T0(Data, rsi.Fields("CLEA_SGV").Value)
                            rsi.Fields("CLEA_T0").Value = dT0

                            dTn95 = Analysis.Tn95(Count - 1)

                            'reject null
                            If dpStdDev = 0 Then
                                rsi.Fields("CAN_REJECT_NULL").Value = False
                                rsi.Fields("CLEA_BASIS").Value = "Standard Deviation = zero"
                            Else
                                ' Same rule as the k0 branch, using t0 and Tn95: Planning rejects
                                ' when t0 < -Tn95, and Part 2A when t0 > Tn95.
                                If bIsPlanning = False Then
                                    Select Case sCriteria
                                        'this is a planning scenario
                                        Case "Planning"
                                            If dT0 < -dTn95 Then
                                                rsi.Fields("CAN_REJECT_NULL").Value = True
                                                rsi.Fields("CLEA_BASIS").Value = "t0 < -t(n-1) (Planning scenario)"
                                            Else
                                                rsi.Fields("CAN_REJECT_NULL").Value = False
                                                rsi.Fields("CLEA_BASIS").Value = "t0 > -t(n-1) (Planning scenario)"
                                            End If
                                            'this is a Part 2A scenario
                                        Case "Part 2A"
                                            If dT0 > dTn95 Then
                                                rsi.Fields("CAN_REJECT_NULL").Value = True
                                                rsi.Fields("CLEA_BASIS").Value = "t0 > t(n-1) (Part 2A scenario)"
                                            Else
                                                rsi.Fields("CAN_REJECT_NULL").Value = False
                                                rsi.Fields("CLEA_BASIS").Value = "t0 < t(n-1) (Part 2A scenario)"
                                            End If
                                        Case Else
                                            'test scenario has not been set
                                            rsi.Fields("CAN_REJECT_NULL").Value = False
                                            rsi.Fields("CLEA_BASIS").Value = "No Planning scenario set"
                                    End Select
                                End If
                            End If


                            ' Determine probability at 0 as Alpha
                            prn = Analysis.OneSampleTAlpha(dT0, Count - 1)

                            ' After the scenario test, a probability above 0.51 sets
                            ' CAN_REJECT_NULL True on the balance of probabilities, overriding a
                            ' False from the test. This does not happen when bIsPlanning is set.
                            If Not bIsPlanning AndAlso prn > 0.51 Then
                                rsi.Fields("CAN_REJECT_NULL").Value = True
                                rsi.Fields("CLEA_BASIS").Value = "balance of probabilities"
                            End If

                    End Select

                    ' prn is a fraction, so 0.62 is stored as 62.
                    rsi.Fields("CLEA_P1").Value = prn * 100

                    'Return the highest and lowest outliers
                    Outlier.GetValues(IsProPlusDatabase, lProjectId, rsi.Fields("CLEA_CNMT").Value.ToString,
                    sLoca, rsi.Fields("CLEA_GPBY").Value.ToString, rsi.Fields("CLEA_CHGP").Value.ToString, rsi.Fields("CLEA_TTYP").Value.ToString,
                    rsi.Fields("CLEA_UNIT").Value.ToString, drbMin, drbMax, drbCount, sMessage)

                    ' The values passed to Outlier.GetValues are stored as follows: sMessage in
                    ' CLEA_PFMAX, drbMin in CLEA_T, drbMax in CLEA_TCRIT and drbCount in
                    ' CLEA_TCAPC. These locals are not reset between rows.
                    rsi.Fields("CLEA_PFMAX").Value = sMessage

                    rsi.Fields("CLEA_T").Value = drbMin

                    rsi.Fields("CLEA_TCRIT").Value = drbMax

                    rsi.Fields("CLEA_TCAPC").Value = drbCount

                    ' ItemKey numbers the CLEA rows 1, 2, 3 in source order across both branches,
                    ' since CLEA was emptied at the start.
                    iItemKey = iItemKey + 1

                    rsi.Fields("ItemKey").Value = "" & iItemKey

                    rsi.Fields("CLEA_REM").Value = "" & sSGVRemark

                Else 'failed population range test
                    ' Rows outside the limits keep their counts and extremes but get no test
                    ' results. The remark names the limit broken: n = 3 with a minimum of 4 gives
                    ' "Statistics not calculated, n < 4.".
                    rsi.Fields("CLEA_SGV").Value = dCriticalConcentration

                    rsi.Fields("CLEA_N").Value = rsCNMT.Fields("n").Value

                    rsi.Fields("CLEA_AX").Value = rsCNMT.Fields("ax").Value

                    rsi.Fields("CLEA_MAXX").Value = rsCNMT.Fields("xmax").Value

                    rsi.Fields("CLEA_MINX").Value = rsCNMT.Fields("xmin").Value

                    'insert remark
                    If CDbl(rsCNMT.Fields("n").Value) < Settings.MinimumPopulation Then
                        rsi.Fields("CLEA_REM").Value = "Statistics not calculated, n < " & Settings.MinimumPopulation & "."
                    Else
                        rsi.Fields("CLEA_REM").Value = "Statistics not calculated, n > " & Settings.MaximumPopulation & "."
                    End If

                    If Len(prsAGBY) > 0 Then
                        rsi.Fields("CLEA_GPBY").Value = "" & rsCNMT.Fields(prsAGBY).Value.ToString
                    Else
                        rsi.Fields("CLEA_GPBY").Value = ""
                    End If

                    ' A null standard deviation is stored as 0.
                    If Not IsDBNull(rsCNMT.Fields("s").Value) Then
                        rsi.Fields("CLEA_S").Value = rsCNMT.Fields("s").Value
                    Else
                        rsi.Fields("CLEA_S").Value = 0
                    End If

                    iItemKey = iItemKey + 1

                    rsi.Fields("ItemKey").Value = "" & iItemKey

                    rsi.Fields("CLEA_PFMAX").Value = ""

                End If 'population range test

                'Save the CLEA_TOTPOP
                rsi.Fields("CLEA_TOTPOP").Value = Contaminant.TotalPopulation(IsProPlusDatabase, lProjectId,
                rsi.Fields("CLEA_CNMT").Value.ToString, sLoca, rsi.Fields("CLEA_GPBY").Value.ToString,
                rsi.Fields("CLEA_CHGP").Value.ToString, rsi.Fields("CLEA_TTYP").Value.ToString, rsi.Fields("CLEA_UNIT").Value.ToString)
                'check if excludes non-detects is checked
                If Settings.ExcludeNonDetects Or
                       NonDetect.ExcludeNonDetects(IsProPlusDatabase, lProjectId, rsi.Fields("CLEA_CNMT").Value.ToString, sLoca, rsi.Fields("CLEA_GPBY").Value.ToString, rsi.Fields("CLEA_CHGP").Value.ToString, rsi.Fields("CLEA_TTYP").Value.ToString, rsi.Fields("CLEA_UNIT").Value.ToString) Then

                    'count number of non-detects
                    drbCountNonDt = NonDetect.CountNDT(IsProPlusDatabase, lProjectId, rsi.Fields("CLEA_CNMT").Value.ToString, sLoca, rsi.Fields("CLEA_GPBY").Value.ToString, rsi.Fields("CLEA_CHGP").Value.ToString, rsi.Fields("CLEA_TTYP").Value.ToString, rsi.Fields("CLEA_UNIT").Value.ToString)

                Else

                    ' Non-detects are counted when they are excluded globally, or for this group
                    ' by NonDetect.ExcludeNonDetects; otherwise 0 is stored. CLEA_TOTPOP, set
                    ' above, is looked up for every row, inside or outside the population limits.
                    drbCountNonDt = 0

                End If 'if settings.excludenon-detects then

                rsi.Fields("CLEA_NDT_EXCL").Value = drbCountNonDt

                ' number of outliers
                iOutlierCount = Outlier.OutlierCount(IsProPlusDatabase, lProjectId, rsi.Fields("CLEA_CNMT").Value.ToString, sLoca, rsi.Fields("CLEA_GPBY").Value.ToString, rsi.Fields("CLEA_CHGP").Value.ToString, rsi.Fields("CLEA_TTYP").Value.ToString, rsi.Fields("CLEA_UNIT").Value.ToString)
                'if detectoutliers is off then use zero
                If Settings.DetectOutliers Then
                    ' Excluded outliers are counted only when detection is on; otherwise 0 is
                    ' stored, whatever the outlier table holds.
                    drbCountOutlier = Outlier.ExcludedOutlierCount(IsProPlusDatabase, lProjectId, rsi.Fields("CLEA_CNMT").Value.ToString, sLoca, rsi.Fields("CLEA_GPBY").Value.ToString, rsi.Fields("CLEA_CHGP").Value.ToString, rsi.Fields("CLEA_TTYP").Value.ToString, rsi.Fields("CLEA_UNIT").Value.ToString)
                    ' number of outlier excluded
                    rsi.Fields("CLEA_OUT_EXCL").Value = drbCountOutlier
                Else 'set the excluded outliers to zero if detect outliers is off
                    rsi.Fields("CLEA_OUT_EXCL").Value = 0
                End If ' if excludes outliers

                Dim drbExcludeCnt As Integer = Outlier.ExcludedCount(IsProPlusDatabase, lProjectId, rsi.Fields("CLEA_CNMT").Value.ToString, sLoca, rsi.Fields("CLEA_GPBY").Value.ToString, rsi.Fields("CLEA_CHGP").Value.ToString, rsi.Fields("CLEA_TTYP").Value.ToString, rsi.Fields("CLEA_UNIT").Value.ToString)

                ' StatsCount runs after CLEA_Statistics on every calculation path and overwrites
                ' this value for each CLEA row it matches, using counts of 'Yes' or 'Maybe'
                ' outlier flags.
                rsi.Fields("CLEA_NOUTR").Value = iOutlierCount

                ' CLEA_NDEX adds the non-detect count to Outlier.ExcludedCount: 2 non-detects and
                ' 3 excluded give 5.
                rsi.Fields("CLEA_NDEX").Value = drbCountNonDt + drbExcludeCnt

                rsi.Update(1, False)

                rsCNMT.MoveNext()

                RecordsetClose(rsTemp)

                ' DoEvents lets the user interface repaint between rows, since the whole loop runs
                ' on the calling thread.
                Application.DoEvents()

            Next iIPass
            ' This is the only point that returns False, the success result.
            StatsRunFnB = False
            Exit Function

        Catch ex As Exception
            MessageBox.Show("Error in StatsRunFnB: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' These closes run on every exit path, including the early return for empty data.
            RecordsetClose(rsCNMT)
            RecordsetClose(rsnStats)
            RecordsetClose(rsi)
        End Try

    End Function

    ''' <summary>
    ''' Builds a grouped counting query for the current group-by mode and uses it twice through
    ''' CountCNMTtableDataFn, to fill CLEA_NEXCD and CLEA_NOUTR. &lt;&lt;CF&gt;&gt; marks the field
    ''' to count and &lt;&lt;WI&gt;&gt; the extra condition. Each query returns the key, test type,
    ''' unit, location and group-by columns that are compared. A GroupByType other than the three
    ''' handled leaves the query empty, so nothing is counted.
    ''' </summary>
    Private Sub StatsCount(pvbIsProPlus As Boolean, pviProjectID As Integer)

        Dim rsCleac As Recordset = Nothing
        Dim sSQL As String = ""
        Dim sTempTab As String = ""
        Dim sWhere As String = ""


        Try
            Select Case Settings.GroupByType


                Case "Standard"
                    If Len(Settings.LandUse) > 0 Then
                        ' With a land use set, HOLE_LOCA and CLEA_GPBY come back as empty strings,
                        ' so counts cover all locations per determinand, test type and unit. Rows
                        ' count only when CNMT_SGVM is non-zero and CLTX is 0, and, when those
                        ' settings are on, only when they are not excluded as outliers or
                        ' non-detects.
                        sTempTab =
                            "Select " & IIf(pvbIsProPlus, "CNMT.belleLiaProjectID, ", "") &
                            "CNMT.ItemKey, CNMT_TTYP, CNMT_UNIT, '' As HOLE_LOCA, " &
                            "'" & SqlQuote(Settings.LandUse) & "' As LOCA_LDUS1, " &
                            "'' As CLEA_GPBY, COUNT(<<CF>>) As n, AGSCH_Group, AGSCH_Desc, AGSCHGP_Order " &
                            "FROM CNMT " &
                            "WHERE CNMT_SGVM <> 0 " &
                            IIf(Settings.DetectOutliers, " AND CNMT_EXOUT = 0 ", "") &
                            IIf(Settings.ExcludeNonDetects, " AND CNMT_EXNDT = 0 ", "") &
                            " AND CNMT.CLTX = 0 <<WI>> Group BY " &
                            "AGSCHGP_Order, AGSCH_Group, AGSCH_Desc, " &
                            IIf(pvbIsProPlus, "CNMT.belleLiaProjectID, ", "") &
                            "CNMT.ItemKey, CNMT_TTYP, CNMT_UNIT " &
                            "Order BY AGSCHGP_Order, " & IIf(pvbIsProPlus, "CNMT.belleLiaProjectID, ", "") &
                            "CNMT.ItemKey"
                    Else
                        ' Without a land use, POINT and LOCA are joined, so the counts split by
                        ' HOLE_LOCA and land use.
                        sTempTab =
                            "Select " & IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") &
                            "CNMT.ItemKey, CNMT_TTYP, CNMT_UNIT, HOLE_LOCA, LOCA_LDUS1, " &
                            "'' As CLEA_GPBY, COUNT(<<CF>>) As n, AGSCH_Group, AGSCH_Desc, AGSCHGP_Order " &
                            "FROM (CNMT INNER Join POINT On CNMT.PointID = POINT.PointID" &
                            IIf(IsProPlusDatabase, " AND CNMT.belleLiaProjectID = POINT.belleLiaProjectID", "") & ") " &
                            "INNER Join LOCA On POINT.HOLE_LOCA = LOCA.ItemKey" &
                            IIf(IsProPlusDatabase, " AND POINT.belleLiaProjectID = LOCA.belleLiaProjectID ", "") &
                            " WHERE CNMT_SGVM <> 0 " &
                            IIf(Settings.DetectOutliers, " AND CNMT_EXOUT = 0 ", "") &
                            IIf(Settings.ExcludeNonDetects, " AND CNMT_EXNDT = 0 ", "") &
                            " AND CNMT.CLTX =  0 <<WI>> Group BY AGSCHGP_Order, AGSCH_Group, AGSCH_Desc, " &
                             IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") &
                            "CNMT.ItemKey, CNMT_TTYP, CNMT_UNIT, HOLE_LOCA, LOCA_LDUS1 " &
                             "Order BY HOLE_LOCA, AGSCHGP_Order, " &
                             IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") & "CNMT.ItemKey"
                    End If


                ' Range mode returns each sample's range code from a subquery into the configured
                ' range table, matched on PointID and depth.
                Case "Range"
                    If Len(Settings.LandUse) > 0 Then
                        sTempTab = "Select " & IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") &
                            "ItemKey, CNMT_TTYP, CNMT_UNIT, " &
                            "'' As HOLE_LOCA, " &
                            "COUNT(<<CF>>) As n, AGSCH_Group, AGSCH_Desc, AGSCHGP_Order, "
                        'Now for the Range Group By part of the SQL Statement
                        Select Case Settings.RangeIncludeBounds
                            ' The bound setting decides which ends of a range include the sample
                            ' depth. For a range of 1.0 to 2.0: "Bottom" covers above 1.0 up to
                            ' 2.0, "Top" covers 1.0 up to below 2.0, "Both" covers 1.0 to 2.0, and
                            ' "Neither" covers strictly between. A sample at 2.0 falls in this
                            ' range only under "Bottom" and "Both".
                            Case "Bottom"
                                sTempTab = sTempTab & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField &
                                        " FROM " & Settings.RangeGroupByTable & " WHERE CNMT.Depth > " &
                                        Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField &
                                        " And CNMT.Depth <= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField &
                                        " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"

                            Case "Top"
                                sTempTab = sTempTab & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField &
                                        " FROM " & Settings.RangeGroupByTable & " WHERE CNMT.Depth >= " &
                                        Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField &
                                        " And CNMT.Depth < " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField &
                                        " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"

                            Case "Both"
                                sTempTab = sTempTab & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField &
                                        " FROM " & Settings.RangeGroupByTable & " WHERE CNMT.Depth >= " &
                                        Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField &
                                        " And CNMT.Depth <= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField &
                                        " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"

                            Case "Neither"
                                sTempTab = sTempTab & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField &
                                        " FROM " & Settings.RangeGroupByTable & " WHERE CNMT.Depth > " &
                                        Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField &
                                        " And CNMT.Depth < " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField &
                                        " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"

                            ' Any other bound value uses the "Bottom" rule.
                            Case Else
                                sTempTab = sTempTab & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField &
                                        " FROM " & Settings.RangeGroupByTable & " WHERE CNMT.Depth > " &
                                        Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField &
                                        " And CNMT.Depth <= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField &
                                        " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"

                        End Select
                        'finish off the sql directive
                        sTempTab = sTempTab & " FROM CNMT" & " WHERE CNMT_SGVM <> 0 " &
                            IIf(Settings.DetectOutliers, " AND CNMT_EXOUT = 0 ", "") &
                            IIf(Settings.ExcludeNonDetects, " AND CNMT_EXNDT = 0 ", "") &
                            " AND CNMT.CLTX = 0 <<WI>>" &
                            " Group BY AGSCHGP_Order, AGSCH_Group, AGSCH_Desc, " &
                            IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") &
                            "CNMT.ItemKey, CNMT_TTYP, CNMT_UNIT, CLEA_GPBY Order BY " &
                            "CLEA_GPBY, AGSCHGP_Order, AGSCH_Group, " &
                            IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") &
                             "CNMT.ItemKey"
                    Else 'this is for when landuse is not provided by the user.
                        ' Same subquery choices as the land-use case, with the POINT and LOCA
                        ' joins adding location and land use to the grouping.
                        sTempTab = "Select " & IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") &
                            "CNMT.ItemKey, CNMT_TTYP, CNMT_UNIT, HOLE_LOCA, LOCA_LDUS1, " &
                            "COUNT(<<CF>>) As n, AGSCH_Group, AGSCH_Desc, AGSCHGP_Order, "
                        'Now for the Range Group By part of the SQL Statement

                        Select Case Settings.RangeIncludeBounds
                            Case "Bottom"
                                sTempTab = sTempTab & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField &
                                    " FROM " & Settings.RangeGroupByTable & " WHERE CNMT.Depth > " &
                                    Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField &
                                    " And CNMT.Depth <= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField &
                                    " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                            Case "Top"
                                sTempTab = sTempTab & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField &
                                    " FROM " & Settings.RangeGroupByTable & " WHERE CNMT.Depth >= " &
                                    Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField &
                                    " And CNMT.Depth < " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField &
                                    " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                            Case "Both"
                                sTempTab = sTempTab & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField &
                                    " FROM " & Settings.RangeGroupByTable & " WHERE CNMT.Depth >= " &
                                    Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField &
                                    " And CNMT.Depth <= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField &
                                    " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                            Case "Neither"
                                sTempTab = sTempTab & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField &
                                    " FROM " & Settings.RangeGroupByTable & " WHERE CNMT.Depth > " &
                                    Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField &
                                    " And CNMT.Depth < " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField &
                                    " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"

                            Case Else
                                sTempTab = sTempTab & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField &
                                    " FROM " & Settings.RangeGroupByTable & " WHERE CNMT.Depth > " &
                                    Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField &
                                    " And CNMT.Depth <= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField &
                                    " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                        End Select
                        'finish off the sql directive
                        sTempTab = sTempTab &
                            " FROM (CNMT INNER Join POINT On CNMT.PointID = POINT.PointID" &
                            IIf(IsProPlusDatabase, " AND CNMT.belleLiaProjectID = POINT.belleLiaProjectID", "") &
                            ") INNER Join LOCA On POINT.HOLE_LOCA = LOCA.ItemKey" &
                            IIf(IsProPlusDatabase, " AND POINT.belleLiaProjectID = LOCA.belleLiaProjectID ", "") &
                            " WHERE CNMT_SGVM <> 0 " &
                            IIf(Settings.DetectOutliers, " AND CNMT_EXOUT = 0 ", "") &
                            IIf(Settings.ExcludeNonDetects, " AND CNMT_EXNDT = 0 ", "") &
                            " AND CNMT.CLTX = 0 <<WI>>" &
                            " Group BY HOLE_LOCA, LOCA_LDUS1, " &
                            "AGSCHGP_Order, " & "AGSCH_Group, AGSCH_Desc, " &
                            IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID,", "") & "CNMT.ItemKey, CNMT_TTYP, " &
                            "CNMT_UNIT, CLEA_GPBY Order BY HOLE_LOCA, CLEA_GPBY, AGSCHGP_Order, AGSCH_Group, " &
                            IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID,", "") & "CNMT.ItemKey"

                    End If

                ' Depth mode returns one fixed label, such as 'Depth <1.5 m' for sign "<" and
                ' depth 1.5, and filters rows with the same condition, "Depth <1.5".
                Case "Depth"
                    If Len(Settings.LandUse) > 0 Then
                        'with landuse provided by user,
                        sTempTab = "Select CNMT.ItemKey, CNMT_TTYP, CNMT_UNIT, '' As HOLE_LOCA, " &
                               "'Depth " & Settings.DepthGroupBySign & Settings.DepthGroupByDepth & " m' As CLEA_GPBY, " &
                               "COUNT(<<CF>>) As n, AGSCH_Group, AGSCH_Desc, AGSCHGP_Order FROM CNMT WHERE " &
                               "CNMT_SGVM <> 0  AND Depth " &
                               Settings.DepthGroupBySign & Settings.DepthGroupByDepth &
                               IIf(Settings.DetectOutliers, " AND CNMT_EXOUT = 0 ", "") &
                               IIf(Settings.ExcludeNonDetects, " AND CNMT_EXNDT = 0 ", "") &
                               " AND CNMT.CLTX = 0 <<WI>> Group BY AGSCHGP_Order, AGSCH_Group, AGSCH_Desc, " &
                               IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID,", "") & "CNMT.ItemKey, CNMT_TTYP, " &
                               "CNMT_UNIT Order BY AGSCHGP_Order, AGSCH_Group, " &
                               IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID,", "") & "CNMT.ItemKey"
                    Else
                        sTempTab = "Select " & IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID,", "") &
                               "CNMT.ItemKey, CNMT_TTYP, CNMT_UNIT, HOLE_LOCA, LOCA_LDUS1, " &
                               "'Depth " & Settings.DepthGroupBySign & Settings.DepthGroupByDepth & " m' As CLEA_GPBY, " &
                           "COUNT(<<CF>>) As n, AGSCH_Group, AGSCH_Desc, AGSCHGP_Order FROM (CNMT " &
                           "INNER Join POINT On CNMT.PointID = POINT.PointID" & IIf(IsProPlusDatabase, " AND CNMT.belleLiaProjectID = POINT.belleLiaProjectID", "") & ") INNER Join LOCA On POINT.HOLE_LOCA = LOCA.ItemKey" & IIf(IsProPlusDatabase, " AND POINT.belleLiaProjectID = LOCA.belleLiaProjectID ", "") & " WHERE CNMT_SGVM <> 0  AND Depth " &
                           Settings.DepthGroupBySign & Settings.DepthGroupByDepth &
                           IIf(Settings.DetectOutliers, " AND CNMT_EXOUT = 0 ", "") &
                           IIf(Settings.ExcludeNonDetects, " AND CNMT_EXNDT = 0", "") & " AND CNMT.CLTX = 0 <<WI>> Group BY " &
                           "HOLE_LOCA, LOCA_LDUS1, AGSCHGP_Order, AGSCH_Group, AGSCH_Desc, " &
                           IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID,", "") & "CNMT.ItemKey, " &
                           "CNMT_TTYP, CNMT_UNIT Order BY HOLE_LOCA, AGSCHGP_Order, AGSCH_Group, " &
                           IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID,", "") & "CNMT.ItemKey"
                    End If

            End Select

            'Open a recordset on CLEA table
            sSQL = "SELECT * FROM CLEA"
            ' rsCleac is a dynaset on all CLEA rows, and both count calls edit it in place.
            rsCleac = goBelleliaRulesData.CurrentProject.OpenRecordset(sSQL, RecordsetTypeEnum.dbOpenDynaset, RecordsetOptionEnum.dbSeeChanges)

            ' Save the value of non-detects
            If Not rsCleac.EOF Then
                ' The counted field and the condition are substituted into the template as
                ' COUNT(CNMT_EXCD) and " AND (CNMT_EXCD)", so only rows whose flag is non-zero are
                ' counted into CLEA_NEXCD.
                sWhere = " AND (CNMT_EXCD)"
                CountCNMTtableDataFn(sTempTab, "<<CF>>", "CNMT_EXCD", "<<WI>>", sWhere, rsCleac, "CLEA_NEXCD")

                ' now for outliers
                sWhere = " AND (((CNMT_OUTR)='Yes') OR ((CNMT_OUTR)='Maybe'))"
                ' Outlier counts take the rows where CNMT_OUTR is 'Yes' or 'Maybe' and go into
                ' CLEA_NOUTR.
                CountCNMTtableDataFn(sTempTab, "<<CF>>", "CNMT_OUTR", "<<WI>>", sWhere, rsCleac, "CLEA_NOUTR")

            End If
            Exit Sub

        Catch ex As Exception
            MessageBox.Show("Error in StatsCount: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            RecordsetClose(rsCleac)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the template after substituting its markers. For each CLEA row it then scans the result
    ''' rows for the first whose key, test type, unit, location and group-by value equal the CLEA
    ''' row's, with nulls compared as empty strings, and writes that row's n into sCLEAField. CLEA
    ''' rows with no match keep their value. An empty template does nothing.
    ''' </summary>
    Private Shared Function CountCNMTtableDataFn(ByVal sSql As String,
                                            ByVal sCountFieldMarker As String,
                                            ByVal sCountFieldName As String,
                                            ByVal sWhereInfoMarker As String,
                                            ByVal sWhereInfo As String,
                                            ByRef rsCLEA As Recordset, ByVal sCLEAField As String) As Integer

        Dim strTempSql As String = ""
        Dim rsCounter As Recordset


        Try

            ' this code follows the logic of other routines but does not 
            ' test for the existence of 'custom flags' 

            If Len(sSql) > 0 Then
                strTempSql = sSql
                ' Replace changes every occurrence of a marker. "COUNT(<<CF>>) ... <<WI>>" with
                ' "CNMT_EXCD" and " AND (CNMT_EXCD)" becomes "COUNT(CNMT_EXCD) ... AND
                ' (CNMT_EXCD)".
                strTempSql = Replace(strTempSql, sCountFieldMarker, sCountFieldName)
                strTempSql = Replace(strTempSql, sWhereInfoMarker, sWhereInfo)
                rsCounter = goBelleliaRulesData.CurrentProject.OpenRecordset(strTempSql, RecordsetTypeEnum.dbOpenSnapshot)
                If Not rsCounter.EOF Then
                    ' The result rows are rescanned from the first for every CLEA row, so the work
                    ' grows with the product of the two row counts.
                    rsCLEA.MoveFirst()
                    If Not rsCLEA.EOF Then
                        Do While Not rsCLEA.EOF
                            rsCounter.MoveFirst()
                            Do While Not rsCounter.EOF
                                ' And, not AndAlso, is used here, so all five comparisons are
                                ' evaluated for every pair of rows.
                                If CStr(IIf(Not IsDBNull(rsCLEA.Fields("CLEA_CNMT").Value), rsCLEA.Fields("CLEA_CNMT").Value, "")) = CStr(IIf(Not IsDBNull(rsCounter.Fields("ItemKey").Value), rsCounter.Fields("ItemKey").Value, "")) And
                                        CStr(IIf(Not IsDBNull(rsCLEA.Fields("CLEA_TTYP").Value), rsCLEA.Fields("CLEA_TTYP").Value, "")) = CStr(IIf(Not IsDBNull(rsCounter.Fields("CNMT_TTYP").Value), rsCounter.Fields("CNMT_TTYP").Value, "")) And
                                        CStr(IIf(Not IsDBNull(rsCLEA.Fields("CLEA_UNIT").Value), rsCLEA.Fields("CLEA_UNIT").Value, "")) = CStr(IIf(Not IsDBNull(rsCounter.Fields("CNMT_UNIT").Value), rsCounter.Fields("CNMT_UNIT").Value, "")) And
                                        CStr(IIf(Not IsDBNull(rsCLEA.Fields("CLEA_LOCA").Value), rsCLEA.Fields("CLEA_LOCA").Value, "")) = CStr(IIf(Not IsDBNull(rsCounter.Fields("HOLE_LOCA").Value), rsCounter.Fields("HOLE_LOCA").Value, "")) And
                                        CStr(IIf(Not IsDBNull(rsCLEA.Fields("CLEA_GPBY").Value), rsCLEA.Fields("CLEA_GPBY").Value, "")) = CStr(IIf(Not IsDBNull(rsCounter.Fields("CLEA_GPBY").Value), rsCounter.Fields("CLEA_GPBY").Value, "")) Then
                                    rsCLEA.Edit()
                                    rsCLEA.Fields(sCLEAField).Value = rsCounter.Fields("n").Value
                                    rsCLEA.Update(1, False)
                                    Exit Do
                                End If
                                rsCounter.MoveNext()
                            Loop 'count CNMT table
                            rsCLEA.MoveNext()
                        Loop
                    End If
                End If
                RecordsetClose(rsCounter)

            End If
Error_Exit:
            Exit Function

        Catch ex As Exception
            MessageBox.Show("Error in CountCNMTtableDataFn: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function

    ''' <summary>
    ''' Empty handler. When dispatched by name through StartClass it does nothing, and StartClass
    ''' then copies back whatever Success and ErrorMessage goBelleliaRulesData already holds.
    ''' </summary>
    Public Sub COUT_AfterSave()
    End Sub

    ''' <summary>
    ''' Empties the outlier table and refreshes the grid so the cleared table is shown.
    ''' </summary>
    Private Sub ClearOutlierTable()

        Try
            Outlier.ClearTable()
            goBelleliaRulesData.GridData.ForceRefresh()
        Catch ex As Exception
            MessageBox.Show("Error in ClearOutlierTable: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Empty handler; a dispatch to this name completes without any work.
    ''' </summary>
    Public Sub CDIST_AfterSave()
    End Sub

    ''' <summary>
    ''' Empties the distribution table, then refreshes the grid to show it cleared.
    ''' </summary>
    Private Sub ClearDistributionTable()

        Try
            Distribution.ClearTable()
            goBelleliaRulesData.GridData.ForceRefresh()
        Catch ex As Exception
            MessageBox.Show("Error in ClearDistributionTable: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Empties CLEA. StatsRunFnB calls it before writing new rows, so CLEA holds only the latest
    ''' run's rows. Errors are shown in a box and not passed on to the caller.
    ''' </summary>
    Friend Sub ClearCleaTable()

        Dim strSQL As String

        Try

            strSQL = "DELETE * FROM CLEA"
            goBelleliaRulesData.CurrentProject.Execute(strSQL, RecordsetOptionEnum.dbSeeChanges)

        Catch ex As Exception
            MessageBox.Show("Error in CleaCleaTable: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Empty handler; saving the non-detect table runs no calculation.
    ''' </summary>
    Public Sub CNDT_AfterSave()
    End Sub

    ''' <summary>
    ''' Empties the non-detect table and refreshes the grid afterwards.
    ''' </summary>
    Private Sub ClearNonDetectTable()

        Try
            NonDetect.ClearTable()
            goBelleliaRulesData.GridData.ForceRefresh()

        Catch ex As Exception
            MessageBox.Show("Error in ClearNonDetectTable: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a quoted SQL literal: St Mary's becomes
    ''' St Mary''s.
    ''' </summary>
    Private Shared Function SqlQuote(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Folder kinds passed to goBelleliaRulesData.FolderPath; only belleLia_fpProgram is used here.
    ''' </summary>
    Private Enum belleLiaFolderPath As Integer
        belleLia_fpProgram = 0
        belleLia_fpProjects = 1
        belleLia_fpDataTemplates = 2
        belleLia_fpScripts = 3
        belleLia_fpDrawings = 4
        belleLia_fpTemp = 5
    End Enum

    ''' <summary>
    ''' Batch modes compared with goBelleliaRulesData.BatchModeType. Convert and Import skip all
    ''' calculation. ReCalc is not tested anywhere here, so it runs like an interactive call.
    ''' </summary>
    Private Enum grBatchModeType As Integer
        gr_BatchMode_Convert = 1
        gr_BatchMode_Import = 2
        gr_BatchMode_ReCalc = 3
    End Enum

End Class
