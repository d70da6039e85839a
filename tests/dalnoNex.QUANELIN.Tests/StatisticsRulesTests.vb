Imports System.IO
Imports System.Reflection
Imports dalnoNex.QUANELIN
Imports Microsoft.Office.Interop.Access.Dao
Imports RulesHost
Imports VBExamples
Imports Xunit

''' <summary>
''' The statistics rules on the example's project (lead at eight boreholes, 980 among them; arsenic with one
''' "&lt;5"). The host refuses the licence, so the licensed jobs are run from the code behind the check.
''' </summary>
Public Class StatisticsRulesTests
    Implements IDisposable

    Private ReadOnly host As RulesData
    Private ReadOnly stats As New clsStats
    Private ReadOnly dialogs As New List(Of String)
    Private ReadOnly closer As Windows.Forms.Timer

    Public Sub New()
        host = Part021.MakeProject(Path.Combine(Path.GetTempPath(), "quanelin-" & Guid.NewGuid().ToString("N")))
        CommonProcedures.goBelleliaRulesData = host
        closer = Part021.CloseDialogs(AddressOf dialogs.Add)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        closer.Dispose()
        host.CurrentProject.Close()
    End Sub

    Private Function Value(ByVal sql As String) As Object
        Dim rs As Recordset = host.CurrentProject.OpenRecordset(sql, RecordsetTypeEnum.dbOpenSnapshot)
        Value = If(rs.EOF, Nothing, rs.Fields(0).Value)
        rs.Close()
    End Function

    Private Sub RunPrivate(ByVal name As String, ParamArray args() As Object)
        GetType(clsStats).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(stats, If(args.Length = 0, Nothing, args))
    End Sub

    ''' <summary>One step of CLEA_One_Calc_FromAddIn (which CNMT_AfterSave runs) after its licence check.</summary>
    Private Sub OneStep()
        Assert.True(Validation.IsValidProject(host.CurrentProject))
        If CommonProcedures.Settings.NumberOfCalculationsPerformed = 0 Then
            Assert.True(SGVL.CheckSGVMatch())
            Contaminant.IncludeOutliers(False, 0)
        End If
        If CommonProcedures.Settings.AutomaticallyExcludeOutliers Then Contaminant.ExcludeOutliers(False, 0)
        NonDetect.Populate()
        Outlier.Populate(True)
        Distribution.Populate()
        RunPrivate("CLEA_Statistics")
        Contaminant.MaxMinOutlier(False, 0)
        RunPrivate("StatsCount", False, 0)
        CommonProcedures.Settings.NumberOfCalculationsPerformed += 1
    End Sub

    ''' <summary>The steps CLEA_FromAddIn takes after its licence check, with outlier detection on.</summary>
    Private Shared Sub Calculate(ByVal stats As clsStats)
        Dim run As Action(Of String) = Sub(name) GetType(clsStats).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Public).
            Invoke(stats, If(name = "StatsCount", New Object() {False, 0}, Nothing))
        If Not Validation.IsValidProject(CommonProcedures.goBelleliaRulesData.CurrentProject) Then Exit Sub
        If Not Contaminant.HasData(False, 0) OrElse Not SGVL.CheckSGVMatch() Then Exit Sub
        CommonProcedures.Settings.NumberOfCalculationsPerformed = 0
        Contaminant.IncludeOutliers(False, 0)
        NonDetect.Populate()
        Do
            Contaminant.ExcludeOutliers(False, 0)
            Outlier.Populate(False)
            Distribution.Populate()
            run("CLEA_Statistics")
            Contaminant.MaxMinOutlier(False, 0)
            CommonProcedures.Settings.NumberOfCalculationsPerformed += 1
        Loop While Contaminant.OutlierCount(False, 0) > 0
        run("StatsCount")
    End Sub

    <Fact>
    Public Sub LicensedProceduresStopAtTheLicenceCheck()
        Assert.False(Licensing.IsLicensed())
        For Each procedure As String In {"CLEA_AfterSave", "CLEA_FromAddIn", "CLEA_One_Calc_FromAddIn", "CNMT_AfterSave", "CrossTabPopTables", "CSET_FromAddIn"}
            host.ProcedureName = procedure
            stats.StartClass(host)
        Next
        Assert.Equal(0L, Value("SELECT COUNT(*) FROM CLEA"))
        Assert.Equal(0L, Value("SELECT COUNT(*) FROM CNMT WHERE CNMT_SGVM IS NOT NULL OR CNMT_RESD IS NOT NULL"))
        Assert.False(host.Success)
        Assert.Equal(3, dialogs.Where(Function(d) d.Contains("There is a licensing problem.")).Count())
    End Sub

    <Fact>
    Public Sub CleaCalculationExcludesTheOutlierAndWritesTheStatistics()
        Calculate(stats)
        ' Arsenic: 12, 15, 9, 11, <5 (as 2.5, half the limit), 14, 10, 13 against 37 mg/kg.
        Assert.Equal(8L, Value("SELECT CLEA_N FROM CLEA WHERE CLEA_CNMT = 'As'"))
        Assert.Equal(10.8125, CDbl(Value("SELECT CLEA_AX FROM CLEA WHERE CLEA_CNMT = 'As'")), 6)
        Assert.Equal(3.90912, CDbl(Value("SELECT CLEA_S FROM CLEA WHERE CLEA_CNMT = 'As'")), 4)
        Assert.Equal(-18.9478, CDbl(Value("SELECT CLEA_T0 FROM CLEA WHERE CLEA_CNMT = 'As'")), 3)
        Assert.Equal(8.194, CDbl(Value("SELECT CLEA_USzz FROM CLEA WHERE CLEA_CNMT = 'As'")), 3)
        Assert.Equal(-1L, Value("SELECT CAN_REJECT_NULL FROM CLEA WHERE CLEA_CNMT = 'As'"))
        ' Lead: 980 fails Grubbs' test, is excluded, and the rest are counted without it.
        Assert.Equal("Yes", Value("SELECT CNMT_OUTR FROM CNMT WHERE ItemKey = 'Pb' AND PointID = 'BH07'"))
        Assert.Equal(-1L, Value("SELECT CNMT_EXOUT FROM CNMT WHERE ItemKey = 'Pb' AND PointID = 'BH07'"))
        Assert.Equal(7L, Value("SELECT CLEA_N FROM CLEA WHERE CLEA_CNMT = 'Pb'"))
        Assert.Equal(825 / 7, CDbl(Value("SELECT CLEA_AX FROM CLEA WHERE CLEA_CNMT = 'Pb'")), 6)
        Assert.Equal(1L, Value("SELECT CLEA_OUT_EXCL FROM CLEA WHERE CLEA_CNMT = 'Pb'"))
        Assert.Equal("No", Value("SELECT CLEA_PFMAX FROM CLEA WHERE CLEA_CNMT = 'Pb'"))
        ' With 980 in the first pass, lead is not normal and keeps the Chebychev method.
        Assert.Equal("Chebychev", Value("SELECT Method FROM CDIST WHERE ItemKey = 'Pb'"))
        Assert.Equal("t-test", Value("SELECT Method FROM CDIST WHERE ItemKey = 'As'"))
        Assert.Equal(-1L, Value("SELECT HOLE_EXCD FROM POINT WHERE PointID = 'BH07'"))
        Assert.Empty(dialogs)
    End Sub

    <Fact>
    Public Sub OutlierPassGoesOnPastAStatisticsRowWithABlankMaximum()
        Calculate(stats)
        ' Lead's 980 at BH07 is an excluded outlier; with no maximum to compare, every result reads "No".
        host.CurrentProject.Execute("UPDATE CLEA SET CLEA_MAXX = Null")
        host.CurrentProject.Execute("UPDATE CNMT SET CNMT_OUTR = Null")
        Contaminant.MaxMinOutlier(False, 0)
        Assert.Empty(dialogs)
        Assert.Equal(16L, Value("SELECT COUNT(*) FROM CNMT WHERE CNMT_OUTR = 'No'"))
    End Sub

    <Fact>
    Public Sub ChebychevGroupAfterATTestGroupGetsNoT0OfTheFirst()
        ' As (t-test) is written first, then Pb (Chebychev), which computes no t0.
        Calculate(stats)
        Assert.Equal("Chebychev", Value("SELECT Method FROM CDIST WHERE ItemKey = 'Pb'"))
        Assert.NotEqual(0.0, CDbl(Value("SELECT tZero FROM CDIST WHERE ItemKey = 'As'")))
        Assert.Equal(0.0, CDbl(Value("SELECT tZero FROM CDIST WHERE ItemKey = 'Pb'")))
    End Sub

    <Fact>
    Public Sub CnmtStepByStepFlagsTheOutlierThenExcludesItOnTheNextStep()
        CommonProcedures.Settings.NumberOfCalculationsPerformed = 0
        OneStep()
        Assert.Equal(8L, Value("SELECT CLEA_N FROM CLEA WHERE CLEA_CNMT = 'Pb'"))
        Assert.Equal("Yes", Value("SELECT CLEA_PFMAX FROM CLEA WHERE CLEA_CNMT = 'Pb'"))
        Assert.Equal(0L, Value("SELECT CNMT_EXOUT FROM CNMT WHERE ItemKey = 'Pb' AND PointID = 'BH07'"))
        OneStep()
        Assert.Equal(7L, Value("SELECT CLEA_N FROM CLEA WHERE CLEA_CNMT = 'Pb'"))
        Assert.Equal(2L, Value("SELECT PROJ_NOCALCS FROM CSET"))
        Assert.Equal(0, Contaminant.OutlierCount(False, 0))
    End Sub

    <Fact>
    Public Sub SettingsFormChangesAreSavedToCset()
        CommonProcedures.Settings.GetSettings()
        Using form As New frmSettings
            form.MySettings = CommonProcedures.Settings
            form.Show()
            form.txtMinimumPopulation.Text = "6"
            form.cmdOK.PerformClick()
            Assert.True(form.Changed)
            form.MySettings.SaveSettings()
        End Using
        Assert.Equal(6L, Value("SELECT PROJ_MINN FROM CSET"))
    End Sub

    <Fact>
    Public Sub CrossTabFormOffersTheCalculatedGroupsAndTheLibraryReports()
        Calculate(stats)
        Using form As New frmCrossTab
            form.Show()
            Assert.Contains("SITE-A", form.cbLoca.Items.Cast(Of Object).Select(Function(o) o.ToString()))
            Assert.Contains("Metals", form.cbDetermGroup.Items.Cast(Of Object).Select(Function(o) o.ToString()))
            Assert.Equal("Standard", form.BelleliaRptName)
        End Using
    End Sub

    <Fact>
    Public Sub ClearAllTablesEmptiesTheResultsAndResetsTheCount()
        Calculate(stats)
        host.ProcedureName = "ClearAllTables"
        stats.StartClass(host)
        For Each table As String In {"CLEA", "CNDT", "CDIST", "COUT"}
            Assert.Equal(0L, Value("SELECT COUNT(*) FROM " & table))
        Next
        Assert.Equal(0L, Value("SELECT PROJ_NOCALCS FROM CSET"))
        Assert.True(host.Success)
    End Sub

    <Fact>
    Public Sub ValidateReportsZeroResultsAndContaminantsMissingFromTheLibrary()
        host.CurrentProject.Execute("INSERT INTO CNMT (PointID, ItemKey, CNMT_TTYP, CNMT_UNIT, CNMT_RESL, CNMT_RESD) VALUES ('BH01', 'Zn', 'Total', 'mg/kg', '0', 0)")
        host.ProcedureName = "Validate"
        stats.StartClass(host)
        Assert.Contains(dialogs, Function(d) d.Contains("Test Result with 0 value") AndAlso d.Contains("Zn"))
        Assert.Contains(dialogs, Function(d) d.Contains("'Zn' found in CNMT table and not in AGS_CHEMICALS table."))
        Assert.Equal(2, dialogs.Count)
    End Sub

    <Fact>
    Public Sub VersionEditionInfoShowsTheVersion()
        host.ProcedureName = "VersionEditionInfo"
        stats.StartClass(host)
        Assert.Contains(dialogs, Function(d) d.Contains("Version " & GetType(clsStats).Assembly.GetName().Version.ToString()))
    End Sub

    <Fact>
    Public Sub NonDetectsAreSubstitutedAndCounted()
        CommonProcedures.Settings.GetSettings()
        Assert.True(SGVL.CheckSGVMatch())
        Assert.Equal(2.5, CDbl(Value("SELECT CNMT_RESD FROM CNMT WHERE CNMT_RESL = '<5'")))
        NonDetect.Populate()
        Assert.Equal(8L, Value("SELECT TotalPopulation FROM CNDT WHERE ItemKey = 'As'"))
        Assert.Equal(1L, Value("SELECT Count FROM CNDT WHERE ItemKey = 'As'"))
        Assert.Equal(12.5, CDbl(Value("SELECT PCT_POP FROM CNDT WHERE ItemKey = 'As'")))
        Assert.Equal("Pct of pop > 10%", Value("SELECT Remark FROM CNDT WHERE ItemKey = 'As'"))
        Assert.Equal(0L, Value("SELECT Count FROM CNDT WHERE ItemKey = 'Pb'"))
    End Sub

    <Fact>
    Public Sub ThresholdMatchMarksResultsWithAndWithoutAThreshold()
        host.CurrentProject.Execute("DELETE FROM SGVL WHERE ItemKey = 'As'")
        CommonProcedures.Settings.GetSettings()
        CommonProcedures.Settings.SuppressMessageBox = True
        Assert.True(SGVL.CheckSGVMatch())
        Assert.Equal(8L, Value("SELECT COUNT(*) FROM CNMT WHERE ItemKey = 'As' AND CNMT_SGVM = 0"))
        Assert.Equal(8L, Value("SELECT COUNT(*) FROM CNMT WHERE ItemKey = 'Pb' AND CNMT_SGVM = -1 AND CLEA_SGV = 200"))
        Assert.Equal("BH07", Value("SELECT PointID FROM CNMT WHERE CNMT_EXCD = -1"))
        Assert.Equal(1L, Value("SELECT COUNT(*) FROM CNMT WHERE CNMT_EXCD = -1"))
    End Sub

    ''' <summary>Range grouping on GEOL: BH01-BH06 sampled at 2 m in the lower layer (1-3 m), BH07 and BH08 at 0.5 m in the upper (0-1 m).</summary>
    Private Sub GroupByLayers(ByVal upper As String, ByVal lower As String, ByVal landUse As String)
        host.CurrentProject.Execute("CREATE TABLE GEOL (PointID TEXT, GEOL_TOP DOUBLE, GEOL_BASE DOUBLE, GEOL_CODE TEXT)")
        For i As Integer = 1 To 8
            host.CurrentProject.Execute("INSERT INTO GEOL VALUES ('BH0" & i & "', 0, 1, '" & upper & "')")
            host.CurrentProject.Execute("INSERT INTO GEOL VALUES ('BH0" & i & "', 1, 3, '" & lower & "')")
        Next
        host.CurrentProject.Execute("UPDATE CNMT SET Depth = 2 WHERE PointID NOT IN ('BH07', 'BH08')")
        host.CurrentProject.Execute("UPDATE CSET SET PROJ_STGPBYTY = 'Range', PROJ_RGGBT = 'GEOL', PROJ_RGGBF = 'GEOL_CODE', PROJ_RGGBD = 'GEOL_TOP', " &
                                    "PROJ_RGGBB = 'GEOL_BASE', INCLUDE_BOUNDS = 'Bottom', PROJ_MINN = 2, PROJ_LDUS1 = " & If(landUse = "", "Null", "'" & landUse & "'"))
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("Residential")>
    Public Sub RangeGroupingCountsEachLayerOnItsOwn(ByVal landUse As String)
        ' "<5" is at BH05.
        GroupByLayers("MADE", "CLAY", landUse)
        Calculate(stats)
        Assert.Equal(6L, Value("SELECT SampleSize FROM CDIST WHERE ItemKey = 'As' AND CLEA_GPBY = 'CLAY'"))
        Assert.Equal(2L, Value("SELECT SampleSize FROM CDIST WHERE ItemKey = 'As' AND CLEA_GPBY = 'MADE'"))
        Assert.Equal(1L, Value("SELECT Count FROM CNDT WHERE ItemKey = 'As' AND CLEA_GPBY = 'CLAY'"))
        Assert.Equal(0L, Value("SELECT Count FROM CNDT WHERE ItemKey = 'As' AND CLEA_GPBY = 'MADE'"))
        Assert.Equal(1L, Value("SELECT CLEA_NEXCD FROM CLEA WHERE CLEA_CNMT = 'Pb' AND CLEA_GPBY = 'MADE'"))
        Assert.Empty(dialogs)
    End Sub

    <Fact>
    Public Sub PhDependentThresholdTakesTheBandThatHoldsTheGroupsPh()
        host.CurrentProject.Execute("UPDATE SGVL SET SGVL_COND = -1, SGVL_SIGN1 = '<', SGVL_PH1 = 6, SGVL_SGV1 = 100, " &
                                    "SGVL_SIGN2 = '>=', SGVL_PH2 = 6, SGVL_SGV2 = 300 WHERE ItemKey = 'Pb'")
        Assert.Equal(300.0, SGVL.SGV(False, 0, "Pb", "Residential", "Total", "mg/kg", "", "", "7.5"))
        Assert.Equal(100.0, SGVL.SGV(False, 0, "Pb", "Residential", "Total", "mg/kg", "", "", "5.5"))
        ' Grouped by layers of pH 5.5 and 7.5.
        GroupByLayers("5.5", "7.5", "Residential")
        Calculate(stats)
        Assert.Equal(300.0, Value("SELECT CLEA_SGV FROM CLEA WHERE CLEA_CNMT = 'Pb' AND CLEA_GPBY = '7.5'"))
        Assert.Equal(100.0, Value("SELECT CLEA_SGV FROM CLEA WHERE CLEA_CNMT = 'Pb' AND CLEA_GPBY = '5.5'"))
    End Sub

    <Fact>
    Public Sub AcceptedMissingThresholdIsAddedForTheLandUseAndItsEmptyValueStopsTheNextCheck()
        host.CurrentProject.Execute("DELETE FROM SGVL WHERE ItemKey = 'As'")
        CommonProcedures.Settings.GetSettings()
        ' The threshold match dialog is closed without Ignore, so the missing rows are added.
        Assert.True(SGVL.CheckSGVMatch())
        Assert.Equal("Residential", Value("SELECT SGVL_LDUS FROM SGVL WHERE ItemKey = 'As'"))
        Assert.False(SGVL.CheckSGVMatch())
    End Sub

    <Fact>
    Public Sub SettingsWithANullExcludeNonDetectsLoadAndIncompleteRangeFailsValidation()
        host.CurrentProject.Execute("UPDATE CSET SET ExcludeNonDetects = Null, PROJ_STGPBYTY = 'Range', PROJ_SPMB = -1")
        CommonProcedures.Settings.Validate()
        Assert.False(CommonProcedures.Settings.ExcludeNonDetects)
        Assert.True(CommonProcedures.gbError)
        Assert.Contains("'Range Group By'", host.ErrorMessage)
    End Sub

    <Fact>
    Public Sub SettingsFormRefusesABlankNumberWithoutChangingTheSettings()
        CommonProcedures.Settings.GetSettings()
        Using form As New frmSettings
            form.MySettings = CommonProcedures.Settings
            form.Show()
            form.rbDepth.Checked = True
            form.txtLevelOfSignificance.Text = ""
            form.cmdOK.PerformClick()
            Assert.False(form.Changed)
            Assert.Equal("Standard", form.MySettings.GroupByType)
        End Using
        Assert.Contains(dialogs, Function(d) d.Contains("Please enter numbers"))
    End Sub

    <Fact>
    Public Sub OutlierAndNormalityTestsMatchPublishedValues()
        ' Grubbs' one-sided 5 % critical values: 2.032 for n = 8, 2.176 for n = 10 (published table).
        Assert.Equal(2.032, Outlier.GrubbsCritical(8, 0.05), 3)
        Assert.Equal(2.176, Outlier.GrubbsCritical(10, 0.05), 3)
        ' Shapiro and Wilk's example, weights of eleven men: W = 0.79, below the 5 % point 0.850 (Royston's approximations, within 0.01).
        Dim weights As Double() = {148, 154, 158, 160, 161, 162, 166, 170, 182, 195, 236}
        Assert.Equal(0.79, Analysis.ShapiroWilk(weights), 0.01)
        Assert.Equal(0.85, Analysis.dPP05V(11), 0.01)
        ' Chebychev: k for 5 % is sqrt(19); the t probability is one-sided.
        Assert.Equal(Math.Sqrt(19), Analysis.ChebychevK(5), 10)
        Assert.Equal(0.95, Analysis.OneSampleTAlpha(-Analysis.Tn95(7), 7), 6)
    End Sub

End Class
