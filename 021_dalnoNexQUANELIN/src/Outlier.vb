Imports Microsoft.Office.Interop.Access.Dao
Imports MathNet.Numerics.Distributions

''' <summary>
''' Builds one COUT row per contaminant, location, group, chemical group, test type and unit: the
''' Grubbs test of the group's highest result, on the results (method Normal) or, when Shapiro-Wilk
''' rejects normality, on their logs (method Lognormal). The outcome is Yes above the critical value
''' at the level of significance, Maybe above the one at twice that level, No otherwise.
''' </summary>
Friend Class Outlier

    Friend Const s_Table_COUT As String = "COUT"
    Friend Const s_Method As String = "Method"
    Friend Const s_SampleSize As String = "SampleSize"
    Friend Const s_Mean As String = "Mean"
    Friend Const s_StdDev As String = "StdDev"
    Friend Const s_Maximum As String = "Maximum"
    ''' <summary>Grubbs statistic of the maximum, and its critical values at the level and at twice the level.</summary>
    Friend Const s_T As String = "T"
    Friend Const s_TCrit As String = "TCrit"
    Friend Const s_TCritMaybe As String = "TCritMaybe"
    Friend Const s_Outlier As String = "Outlier"

    Friend Const METHOD_NORMAL As String = "Normal"
    Friend Const METHOD_LOGNORMAL As String = "Lognormal"

    Friend Shared _Required_Columns() As String = {"ItemKey", "CLEA_LOCA", "CLEA_GPBY", "CLEA_CHGP", "CLEA_TTYP", "CNMT_UNIT",
                                                   s_Method, s_SampleSize, s_Mean, s_StdDev, s_Maximum, s_T, s_TCrit, s_TCritMaybe, s_Outlier, "Remark"}

    ''' <summary>
    ''' Opens COUT on the group's row, EOF when it has none. The key is compared here, row by row,
    ''' so that no value goes into the SQL.
    ''' </summary>
    Private Shared Function OpenGroupRow(ByVal pvbIsProPlus As Boolean, ByVal pviProjectID As Integer, ByVal pvsContaminant As String,
                                         ByVal pvsLocation As String, ByVal pvsGroupBy As String, ByVal pvsChemGroup As String,
                                         ByVal pvsType As String, ByVal pvsUnits As String) As Recordset
        Dim lasKey() As String = {pvsContaminant, pvsLocation, pvsGroupBy, pvsChemGroup, pvsType, pvsUnits}
        Dim rs As Recordset = goBelleliaRulesData.CurrentProject.OpenRecordset(s_Table_COUT, RecordsetTypeEnum.dbOpenDynaset)
        Do While Not rs.EOF
            Dim lbMatch As Boolean = Not pvbIsProPlus OrElse ("" & rs.Fields("belleLiaProjectID").Value.ToString) = pviProjectID.ToString
            For i As Integer = 0 To lasKey.Length - 1
                lbMatch = lbMatch AndAlso ("" & rs.Fields(_Required_Columns(i)).Value.ToString) = lasKey(i)
            Next
            If lbMatch Then Exit Do
            rs.MoveNext()
        Loop
        Return rs
    End Function

    ''' <summary>Removes every COUT row.</summary>
    Friend Shared Sub ClearTable()
        Try
            goBelleliaRulesData.CurrentProject.Execute("DELETE * FROM " & s_Table_COUT, RecordsetOptionEnum.dbSeeChanges)
        Catch ex As Exception
            Throw New Exception("Error in Outlier.ClearTable:" & ex.Message)
        End Try
    End Sub

    ''' <summary>Grubbs' one-sided critical value for the largest of n values at level alpha.</summary>
    Friend Shared Function GrubbsCritical(ByVal n As Integer, ByVal alpha As Double) As Double
        Dim t As Double = StudentT.InvCDF(0, 1, n - 2, 1 - alpha / n)
        Return (n - 1) / Math.Sqrt(n) * Math.Sqrt(t * t / (n - 2 + t * t))
    End Function

    ''' <summary>
    ''' Tests each group's maximum and writes COUT. A single step (pvbKeepRows) updates the rows of
    ''' earlier steps in place; a full run starts from an empty table.
    ''' </summary>
    Friend Shared Sub Populate(ByVal pvbKeepRows As Boolean)
        Dim rs As Recordset = Nothing
        Try
            If Not pvbKeepRows Then ClearTable()
            rs = goBelleliaRulesData.CurrentProject.OpenRecordset(Analysis.CnmtStatsSQL(), RecordsetTypeEnum.dbOpenSnapshot)
            Do While Not rs.EOF
                Dim liProjectID As Integer = If(IsProPlusDatabase, CInt(rs.Fields("belleLiaProjectID").Value), 0)
                Dim lsContaminant As String = "" & rs.Fields("ItemKey").Value.ToString
                Dim lsLocation As String = "" & rs.Fields("HOLE_LOCA").Value.ToString
                Dim lsGroupBy As String = "" & rs.Fields("CLEA_GPBY").Value.ToString
                Dim lsChemGroup As String = "" & rs.Fields("AGSCH_Group").Value.ToString
                Dim lsType As String = "" & rs.Fields("CNMT_TTYP").Value.ToString
                Dim lsUnits As String = "" & rs.Fields("CNMT_UNIT").Value.ToString
                Dim adX As Double() = Analysis.LoadX(IsProPlusDatabase, liProjectID, lsContaminant, lsLocation, lsGroupBy, lsChemGroup, lsType, lsUnits)
                Dim lsMethod As String = METHOD_NORMAL
                If adX.Length >= 3 And adX.Length <= 50 AndAlso Analysis.ShapiroWilk(adX) <= Analysis.dPP05V(adX.Length) Then
                    lsMethod = METHOD_LOGNORMAL
                    adX = Analysis.LoadLogX(IsProPlusDatabase, liProjectID, lsContaminant, lsLocation, lsGroupBy, lsChemGroup, lsType, lsUnits)
                End If
                Dim n As Integer = adX.Length
                Dim ldMean As Double = Analysis.Mean(adX)
                Dim ldStdDev As Double = Analysis.StandardDeviation(adX, ldMean)
                Dim ldMax As Double = If(n > 0, adX.Max(), 0)
                Dim ldT As Double = 0, ldCrit As Double = 0, ldCritMaybe As Double = 0
                Dim lsOutlier As String = "No"
                Dim lsRemark As String = ""
                If n < 3 Then
                    lsRemark = "Outlier test not run, n < 3."
                ElseIf ldStdDev = 0 Then
                    lsRemark = "Standard Deviation = zero"
                Else
                    ldT = (ldMax - ldMean) / ldStdDev
                    ldCrit = GrubbsCritical(n, Settings.LevelOfSignificancePercent)
                    ldCritMaybe = GrubbsCritical(n, 2 * Settings.LevelOfSignificancePercent)
                    If ldT > ldCrit Then
                        lsOutlier = "Yes"
                    ElseIf ldT > ldCritMaybe Then
                        lsOutlier = "Maybe"
                    End If
                End If
                Dim rsOut As Recordset = OpenGroupRow(IsProPlusDatabase, liProjectID, lsContaminant, lsLocation, lsGroupBy, lsChemGroup, lsType, lsUnits)
                If rsOut.EOF Then rsOut.AddNew() Else rsOut.Edit()
                If IsProPlusDatabase Then rsOut.Fields("belleLiaProjectID").Value = liProjectID
                Dim laoValues() As Object = {lsContaminant, lsLocation, lsGroupBy, lsChemGroup, lsType, lsUnits, lsMethod, n, ldMean, ldStdDev, ldMax,
                                             ldT, ldCrit, ldCritMaybe, lsOutlier, lsRemark}
                For i As Integer = 0 To laoValues.Length - 1
                    rsOut.Fields(_Required_Columns(i)).Value = laoValues(i)
                Next
                rsOut.Update()
                RecordsetClose(rsOut)
                rs.MoveNext()
            Loop
        Catch ex As Exception
            MessageBox.Show("Error in Outlier.Populate: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            RecordsetClose(rs)
        End Try
    End Sub

    ''' <summary>The method the group's outlier test used; Normal when the group has no COUT row.</summary>
    Friend Shared Function OutlierMethod(ByVal pvbIsProPlus As Boolean, ByVal pviProjectID As Integer, ByVal pvsContaminant As String,
                                         ByVal pvsLocation As String, ByVal pvsGroupBy As String, ByVal pvsChemGroup As String,
                                         ByVal pvsType As String, ByVal pvsUnits As String) As String
        Dim lsMethod As String = METHOD_NORMAL
        Dim rs As Recordset = OpenGroupRow(pvbIsProPlus, pviProjectID, pvsContaminant, pvsLocation, pvsGroupBy, pvsChemGroup, pvsType, pvsUnits)
        If Not rs.EOF AndAlso Not IsDBNull(rs.Fields(s_Method).Value) Then lsMethod = rs.Fields(s_Method).Value.ToString
        RecordsetClose(rs)
        Return lsMethod
    End Function

    ''' <summary>
    ''' The group's test: its statistic, the critical values at the level and at twice the level, and
    ''' the outcome (Yes, Maybe, No; empty when the group has no COUT row).
    ''' </summary>
    Friend Shared Sub GetValues(ByVal pvbIsProPlus As Boolean, ByVal pviProjectID As Integer, ByVal pvsContaminant As String,
                                ByVal pvsLocation As String, ByVal pvsGroupBy As String, ByVal pvsChemGroup As String,
                                ByVal pvsType As String, ByVal pvsUnits As String,
                                ByRef prdT As Double, ByRef prdTCrit As Double, ByRef prdTCritMaybe As Double, ByRef prsOutlier As String)
        prdT = 0 : prdTCrit = 0 : prdTCritMaybe = 0 : prsOutlier = ""
        Dim rs As Recordset = OpenGroupRow(pvbIsProPlus, pviProjectID, pvsContaminant, pvsLocation, pvsGroupBy, pvsChemGroup, pvsType, pvsUnits)
        If Not rs.EOF Then
            prdT = CDbl(rs.Fields(s_T).Value)
            prdTCrit = CDbl(rs.Fields(s_TCrit).Value)
            prdTCritMaybe = CDbl(rs.Fields(s_TCritMaybe).Value)
            prsOutlier = "" & rs.Fields(s_Outlier).Value.ToString
        End If
        RecordsetClose(rs)
    End Sub

    ''' <summary>
    ''' Counts the group's results (excluded ones included) that meet the condition. The group is
    ''' compared here, row by row, so that no value goes into the SQL.
    ''' </summary>
    Private Shared Function GroupCount(ByVal pvbIsProPlus As Boolean, ByVal pviProjectID As Integer, ByVal pvsContaminant As String,
                                       ByVal pvsLocation As String, ByVal pvsGroupBy As String,
                                       ByVal pvsType As String, ByVal pvsUnits As String, ByVal pvsCondition As String) As Integer
        Dim rs As Recordset = goBelleliaRulesData.CurrentProject.OpenRecordset("SELECT * FROM (" & Analysis.GroupSQL(True) &
            ") WHERE " & pvsCondition, RecordsetTypeEnum.dbOpenSnapshot)
        Do While Not rs.EOF
            If ("" & rs.Fields("ItemKey").Value.ToString) = pvsContaminant AndAlso ("" & rs.Fields("CNMT_TTYP").Value.ToString) = pvsType AndAlso
                ("" & rs.Fields("CNMT_UNIT").Value.ToString) = pvsUnits AndAlso
                (Len(Settings.LandUse) > 0 OrElse ("" & rs.Fields("HOLE_LOCA").Value.ToString) = pvsLocation) AndAlso
                (Settings.GroupByType <> "Range" OrElse ("" & rs.Fields("CLEA_GPBY").Value.ToString) = pvsGroupBy) AndAlso
                (Not pvbIsProPlus OrElse ("" & rs.Fields("belleLiaProjectID").Value.ToString) = pviProjectID.ToString) Then GroupCount += 1
            rs.MoveNext()
        Loop
        RecordsetClose(rs)
    End Function

    ''' <summary>Results of the group marked as outliers (Yes or Maybe).</summary>
    Friend Shared Function OutlierCount(ByVal pvbIsProPlus As Boolean, ByVal pviProjectID As Integer, ByVal pvsContaminant As String,
                                        ByVal pvsLocation As String, ByVal pvsGroupBy As String, ByVal pvsChemGroup As String,
                                        ByVal pvsType As String, ByVal pvsUnits As String) As Integer
        Return GroupCount(pvbIsProPlus, pviProjectID, pvsContaminant, pvsLocation, pvsGroupBy, pvsType, pvsUnits,
                          "(CNMT_OUTR = 'Yes' OR CNMT_OUTR = 'Maybe')")
    End Function

    ''' <summary>Results of the group marked as outliers and excluded.</summary>
    Friend Shared Function ExcludedOutlierCount(ByVal pvbIsProPlus As Boolean, ByVal pviProjectID As Integer, ByVal pvsContaminant As String,
                                                ByVal pvsLocation As String, ByVal pvsGroupBy As String, ByVal pvsChemGroup As String,
                                                ByVal pvsType As String, ByVal pvsUnits As String) As Integer
        Return GroupCount(pvbIsProPlus, pviProjectID, pvsContaminant, pvsLocation, pvsGroupBy, pvsType, pvsUnits,
                          "CNMT_EXOUT <> 0 AND (CNMT_OUTR = 'Yes' OR CNMT_OUTR = 'Maybe')")
    End Function

    ''' <summary>Results of the group excluded as outliers, whatever their mark now.</summary>
    Friend Shared Function ExcludedCount(ByVal pvbIsProPlus As Boolean, ByVal pviProjectID As Integer, ByVal pvsContaminant As String,
                                         ByVal pvsLocation As String, ByVal pvsGroupBy As String, ByVal pvsChemGroup As String,
                                         ByVal pvsType As String, ByVal pvsUnits As String) As Integer
        Return GroupCount(pvbIsProPlus, pviProjectID, pvsContaminant, pvsLocation, pvsGroupBy, pvsType, pvsUnits, "CNMT_EXOUT <> 0")
    End Function

End Class
