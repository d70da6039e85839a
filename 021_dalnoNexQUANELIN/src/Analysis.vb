Imports Microsoft.Office.Interop.Access.Dao
Imports MathNet.Numerics.Distributions

''' <summary>
''' The statistics behind the CLEA, CNDT, CDIST and COUT tables: the queries that group CNMT results
''' (by location, depth or range, as CSET sets), the loading of one group's results, and the tests
''' and confidence limits run on them. Samples are sample statistics (n - 1).
''' </summary>
Friend Module Analysis

    ''' <summary>The aggregates every grouped statistics row carries: x are the results, y their natural logs.</summary>
    Private Const s_STATS As String = "COUNT(CNMT_RESD) As n, AVG(CNMT_RESD) As ax, StDev(CNMT_RESD) As s, MAX(CNMT_RESD) As xmax, MIN(CNMT_RESD) As xmin, " &
        "AVG(IIf(CNMT_RESD > 0, Log(CNMT_RESD), Null)) As y, StDev(IIf(CNMT_RESD > 0, Log(CNMT_RESD), Null)) As sy, " &
        "MIN(IIf(CNMT_RESD > 0, Log(CNMT_RESD), Null)) As ymin, MAX(IIf(CNMT_RESD > 0, Log(CNMT_RESD), Null)) As ymax"

    ''' <summary>Doubles single quotes for an Access SQL string literal.</summary>
    Friend Function SqlText(ByVal pvsValue As String) As String
        Return Replace(pvsValue, "'", "''")
    End Function

    ''' <summary>The CLEA rows, as the statistics routines read them.</summary>
    Friend Function CleaSQL() As String
        Return "SELECT * FROM CLEA"
    End Function

    ''' <summary>
    ''' The sub-select that gives a result's range group: the data field of the range-table row of the
    ''' same point whose interval holds the depth, with the bounds CSET.INCLUDE_BOUNDS names.
    ''' </summary>
    Private Function RangeGroupSQL() As String
        Dim sUpperBound As String = " > "
        Dim sLowerBound As String = " <= "
        Select Case Settings.RangeIncludeBounds
            Case "Top"
                sUpperBound = " >= " : sLowerBound = " < "
            Case "Both"
                sUpperBound = " >= " : sLowerBound = " <= "
            Case "Neither"
                sUpperBound = " > " : sLowerBound = " < "
        End Select
        Return "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField &
            " FROM " & Settings.RangeGroupByTable & " WHERE CNMT.Depth" & sUpperBound & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField &
            " And CNMT.Depth" & sLowerBound & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField &
            " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID)"
    End Function

    ''' <summary>The group label column for the current group-by type.</summary>
    Private Function GroupBySQL() As String
        Select Case Settings.GroupByType
            Case "Depth"
                Return "'Depth " & Settings.DepthGroupBySign & Settings.DepthGroupByDepth & " m'"
            Case "Range"
                Return RangeGroupSQL()
            Case Else
                Return "''"
        End Select
    End Function

    ''' <summary>FROM and the filters shared by the grouped and the per-group queries.</summary>
    Private Function FromWhereSQL(Optional ByVal pvbWithExcluded As Boolean = False) As String
        Dim sSQL As String
        If Len(Settings.LandUse) > 0 Then
            sSQL = " FROM CNMT"
        Else
            sSQL = " FROM (CNMT INNER Join POINT On CNMT.PointID = POINT.PointID" &
                IIf(IsProPlusDatabase, " AND CNMT.belleLiaProjectID = POINT.belleLiaProjectID", "") &
                ") INNER Join LOCA On POINT.HOLE_LOCA = LOCA.ItemKey" &
                IIf(IsProPlusDatabase, " AND POINT.belleLiaProjectID = LOCA.belleLiaProjectID", "")
        End If
        sSQL = sSQL & " WHERE CNMT_SGVM <> 0 " &
            IIf(Settings.DetectOutliers And Not pvbWithExcluded, " AND CNMT_EXOUT = 0 ", "") &
            IIf(Settings.ExcludeNonDetects, " AND CNMT_EXNDT = 0 ", "") &
            IIf(Settings.GroupByType = "Depth", " AND CNMT.Depth " & Settings.DepthGroupBySign & Settings.DepthGroupByDepth, "") &
            " AND CNMT.CLTX = 0 "
        Return sSQL
    End Function

    ''' <summary>The location and land-use columns: constants when CSET gives one land use for all.</summary>
    Private Function LocationSQL() As String
        If Len(Settings.LandUse) > 0 Then
            Return "'' As HOLE_LOCA, '" & SqlText(Settings.LandUse) & "' As LOCA_LDUS1, "
        End If
        Return "HOLE_LOCA, LOCA_LDUS1, "
    End Function

    ''' <summary>
    ''' One row per contaminant, test type, unit, location and group, with its count, mean, standard
    ''' deviation and extremes of the results (n, ax, s, xmax, xmin) and of their logs (y, sy, ymin, ymax).
    ''' </summary>
    Friend Function CnmtStatsSQL() As String
        Dim sGroupBy As String = GroupBySQL()
        Dim sRange As String = IIf(Settings.GroupByType = "Range", ", " & sGroupBy, "")
        Return "Select " & IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") &
            "CNMT.ItemKey, CNMT_TTYP, CNMT_UNIT, " & LocationSQL() & sGroupBy & " As CLEA_GPBY, " & s_STATS &
            ", AGSCH_Group, AGSCH_Desc, AGSCHGP_Order" & FromWhereSQL() &
            " Group BY " & IIf(Len(Settings.LandUse) > 0, "", "HOLE_LOCA, LOCA_LDUS1, ") & "AGSCHGP_Order, AGSCH_Group, AGSCH_Desc, " &
            IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") & "CNMT.ItemKey, CNMT_TTYP, CNMT_UNIT" & sRange &
            " Order BY " & IIf(Len(Settings.LandUse) > 0, "", "HOLE_LOCA, ") & "AGSCHGP_Order, AGSCH_Group, " &
            IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") & "CNMT.ItemKey" & sRange
    End Function

    ''' <summary>The result rows of one group (contaminant, location, group, test type, unit).</summary>
    Friend Function CnmtSQL(ByVal pvbIsProPlus As Boolean, ByVal pviProjectID As Integer, ByVal pvsContaminant As String,
                            ByVal pvsLocation As String, ByVal pvsGroupBy As String,
                            ByVal pvsType As String, ByVal pvsUnits As String) As String
        Return GroupSQL(False) &
            " AND CNMT.ItemKey = '" & SqlText(pvsContaminant) & "' AND CNMT_TTYP = '" & SqlText(pvsType) &
            "' AND CNMT_UNIT = '" & SqlText(pvsUnits) & "'" &
            IIf(Len(Settings.LandUse) > 0, "", " AND POINT.HOLE_LOCA = '" & SqlText(pvsLocation) & "'") &
            IIf(Settings.GroupByType = "Range", " AND " & RangeGroupSQL() & " = '" & SqlText(pvsGroupBy) & "'", "") &
            IIf(pvbIsProPlus, " AND CNMT.belleLiaProjectID = " & pviProjectID.ToString, "")
    End Function

    ''' <summary>The result rows of every group, with the columns that tell their group; with pvbWithExcluded, the excluded outliers too.</summary>
    Friend Function GroupSQL(ByVal pvbWithExcluded As Boolean) As String
        Return "Select CNMT.BelleliaRecID, " & IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") &
            "CNMT.ItemKey, CNMT_TTYP, CNMT_UNIT, " & LocationSQL() & GroupBySQL() & " As CLEA_GPBY, CNMT_RESL, CNMT_RESD, CNMT_EXOUT, CNMT_OUTR, " &
            "AGSCH_Group, AGSCH_Desc, AGSCHGP_Order" & FromWhereSQL(pvbWithExcluded)
    End Function

    ''' <summary>The group's results, ascending; Null results are left out.</summary>
    Friend Function LoadX(ByVal pvbIsProPlus As Boolean, ByVal pviProjectID As Integer, ByVal pvsContaminant As String,
                          ByVal pvsLocation As String, ByVal pvsGroupBy As String, ByVal pvsChemGroup As String,
                          ByVal pvsType As String, ByVal pvsUnits As String) As Double()
        Dim lValues As New List(Of Double)
        Dim rs As Recordset = goBelleliaRulesData.CurrentProject.OpenRecordset(
            CnmtSQL(pvbIsProPlus, pviProjectID, pvsContaminant, pvsLocation, pvsGroupBy, pvsType, pvsUnits), RecordsetTypeEnum.dbOpenSnapshot)
        Do While Not rs.EOF
            If Not IsDBNull(rs.Fields("CNMT_RESD").Value) Then lValues.Add(CDbl(rs.Fields("CNMT_RESD").Value))
            rs.MoveNext()
        Loop
        RecordsetClose(rs)
        lValues.Sort()
        Return lValues.ToArray()
    End Function

    ''' <summary>The natural logs of the group's positive results, ascending.</summary>
    Friend Function LoadLogX(ByVal pvbIsProPlus As Boolean, ByVal pviProjectID As Integer, ByVal pvsContaminant As String,
                             ByVal pvsLocation As String, ByVal pvsGroupBy As String, ByVal pvsChemGroup As String,
                             ByVal pvsType As String, ByVal pvsUnits As String) As Double()
        Return LoadX(pvbIsProPlus, pviProjectID, pvsContaminant, pvsLocation, pvsGroupBy, pvsChemGroup, pvsType, pvsUnits).
            Where(Function(x) x > 0).Select(Function(x) Math.Log(x)).ToArray()
    End Function

    Friend Function Mean(ByVal x As Double()) As Double
        If x.Length = 0 Then Return 0
        Return x.Sum() / x.Length
    End Function

    ''' <summary>Sample standard deviation about the given mean; 0 under two values.</summary>
    Friend Function StandardDeviation(ByVal x As Double(), ByVal pvdMean As Double) As Double
        If x.Length < 2 Then Return 0
        Return Math.Sqrt(x.Sum(Function(v) (v - pvdMean) ^ 2) / (x.Length - 1))
    End Function

    Private Function StandardError(ByVal x As Double()) As Double
        Return StandardDeviation(x, Mean(x)) / Math.Sqrt(x.Length)
    End Function

    ''' <summary>Two-tailed inverse of Student's t: the t exceeded in either direction with probability p.</summary>
    Friend Function backwardT(ByVal p As Double, ByVal df As Double) As Double
        Return StudentT.InvCDF(0, 1, df, 1 - p / 2)
    End Function

    ''' <summary>One-sided 95 % point of Student's t with df degrees of freedom.</summary>
    Friend Function Tn95(ByVal df As Double) As Double
        Return StudentT.InvCDF(0, 1, df, 0.95)
    End Function

    ''' <summary>One-sided 5 % critical t for a sample of n (n - 1 degrees of freedom).</summary>
    Friend Function CriticalValue05(ByVal n As Integer) As Double
        Return Tn95(n - 1)
    End Function

    ''' <summary>t statistic of the sample mean against the critical concentration.</summary>
    Friend Function T0(ByVal x As Double(), ByVal pvdSGV As Double) As Double
        Return (Mean(x) - pvdSGV) / StandardError(x)
    End Function

    ''' <summary>The probability, from the one-sample t test, that the true mean lies below the critical concentration.</summary>
    Friend Function OneSampleTAlpha(ByVal t As Double, ByVal df As Double) As Double
        Return 1 - StudentT.CDF(0, 1, df, t)
    End Function

    Friend Function LCL95(ByVal x As Double()) As Double
        Return Mean(x) - Tn95(x.Length - 1) * StandardError(x)
    End Function

    Friend Function UCL95(ByVal x As Double()) As Double
        Return Mean(x) + Tn95(x.Length - 1) * StandardError(x)
    End Function

    Friend Function LCL99(ByVal x As Double()) As Double
        Return Mean(x) - StudentT.InvCDF(0, 1, x.Length - 1, 0.99) * StandardError(x)
    End Function

    Friend Function UCL99(ByVal x As Double()) As Double
        Return Mean(x) + StudentT.InvCDF(0, 1, x.Length - 1, 0.99) * StandardError(x)
    End Function

    ''' <summary>Chebychev's one-sided k for a level of significance in percent: sqrt(100 / level - 1).</summary>
    Friend Function ChebychevK(ByVal pviPercent As Double) As Double
        Return Math.Sqrt(100 / pviPercent - 1)
    End Function

    ''' <summary>Chebychev's one-sided bound on the probability of lying k standard errors out: 1 / (1 + k²), 1 for k &lt;= 0.</summary>
    Friend Function ChebychevAlpha(ByVal k As Double) As Double
        If k <= 0 Then Return 1
        Return 1 / (1 + k * k)
    End Function

    ''' <summary>Chebychev's k statistic of the sample mean against the critical concentration.</summary>
    Friend Function K0(ByVal x As Double(), ByVal pvdSGV As Double) As Double
        Return (Mean(x) - pvdSGV) / StandardError(x)
    End Function

    Friend Function ChebychevUCL95(ByVal x As Double()) As Double
        Return Mean(x) + ChebychevK(5) * StandardError(x)
    End Function

    Friend Function ChebychevLCL95(ByVal x As Double()) As Double
        Return Mean(x) - ChebychevK(5) * StandardError(x)
    End Function

    Friend Function ChebychevUCL99(ByVal x As Double()) As Double
        Return Mean(x) + ChebychevK(1) * StandardError(x)
    End Function

    Friend Function ChebychevLCL99(ByVal x As Double()) As Double
        Return Mean(x) - ChebychevK(1) * StandardError(x)
    End Function

    ''' <summary>Standard normal quantile.</summary>
    Friend Function NORMSINV(ByVal p As Double) As Double
        Return Normal.InvCDF(0, 1, p)
    End Function

    ''' <summary>Median probability of the i-th of n normal order statistics (Filliben).</summary>
    Friend Function NOSM(ByVal i As Integer, ByVal n As Integer) As Double
        If i = n Then Return 0.5 ^ (1 / n)
        If i = 1 Then Return 1 - 0.5 ^ (1 / n)
        Return (i - 0.3175) / (n + 0.365)
    End Function

    ''' <summary>Expected normal order statistics (Blom): the m of the Shapiro-Wilk and Shapiro-Francia tests.</summary>
    Private Function NormalScores(ByVal n As Integer) As Double()
        Return Enumerable.Range(1, n).Select(Function(i) NORMSINV((i - 0.375) / (n + 0.25))).ToArray()
    End Function

    Private Function SumOfSquares(ByVal x As Double()) As Double
        Dim dMean As Double = Mean(x)
        Return x.Sum(Function(v) (v - dMean) ^ 2)
    End Function

    ''' <summary>Shapiro-Wilk W of the ascending sample, with Royston's coefficients (n from 3).</summary>
    Friend Function ShapiroWilk(ByVal x As Double()) As Double
        Dim n As Integer = x.Length
        Dim a(n - 1) As Double
        If n = 3 Then
            a(0) = -Math.Sqrt(0.5) : a(2) = Math.Sqrt(0.5)
        Else
            Dim m As Double() = NormalScores(n)
            Dim mm As Double = m.Sum(Function(v) v * v)
            Dim u As Double = 1 / Math.Sqrt(n)
            Dim an As Double = m(n - 1) / Math.Sqrt(mm) + 0.221157 * u - 0.147981 * u ^ 2 - 2.07119 * u ^ 3 + 4.434685 * u ^ 4 - 2.706056 * u ^ 5
            Dim phi As Double
            a(n - 1) = an : a(0) = -an
            If n > 5 Then
                Dim an1 As Double = m(n - 2) / Math.Sqrt(mm) + 0.042981 * u - 0.293762 * u ^ 2 - 1.752461 * u ^ 3 + 5.682633 * u ^ 4 - 3.582633 * u ^ 5
                phi = (mm - 2 * m(n - 1) ^ 2 - 2 * m(n - 2) ^ 2) / (1 - 2 * an ^ 2 - 2 * an1 ^ 2)
                a(n - 2) = an1 : a(1) = -an1
                For i As Integer = 2 To n - 3
                    a(i) = m(i) / Math.Sqrt(phi)
                Next
            Else
                phi = (mm - 2 * m(n - 1) ^ 2) / (1 - 2 * an ^ 2)
                For i As Integer = 1 To n - 2
                    a(i) = m(i) / Math.Sqrt(phi)
                Next
            End If
        End If
        Dim b As Double = 0
        For i As Integer = 0 To n - 1
            b += a(i) * x(i)
        Next
        Return b * b / SumOfSquares(x)
    End Function

    ''' <summary>Shapiro-Wilk W below which normality is rejected at level alpha (Royston's normalisation, n from 3).</summary>
    Private Function ShapiroWilkPoint(ByVal n As Integer, ByVal alpha As Double) As Double
        If n = 3 Then Return Math.Sin(alpha * Math.PI / 6 + Math.Asin(Math.Sqrt(0.75))) ^ 2
        Dim z As Double = NORMSINV(1 - alpha)
        If n <= 11 Then
            Dim gamma As Double = 0.459 * n - 2.273
            Dim mu As Double = 0.544 - 0.39978 * n + 0.025054 * n ^ 2 - 0.0006714 * n ^ 3
            Dim sigma As Double = Math.Exp(1.3822 - 0.77857 * n + 0.062767 * n ^ 2 - 0.0020322 * n ^ 3)
            Return 1 - Math.Exp(gamma - Math.Exp(-(mu + sigma * z)))
        End If
        Dim lnN As Double = Math.Log(n)
        Dim mu12 As Double = -1.5861 - 0.31082 * lnN - 0.083751 * lnN ^ 2 + 0.0038915 * lnN ^ 3
        Dim sigma12 As Double = Math.Exp(-0.4803 - 0.082676 * lnN + 0.0030302 * lnN ^ 2)
        Return 1 - Math.Exp(mu12 + sigma12 * z)
    End Function

    ''' <summary>1 % point of Shapiro-Wilk's W for n values.</summary>
    Friend Function dPP01V(ByVal n As Integer) As Double
        Return ShapiroWilkPoint(n, 0.01)
    End Function

    ''' <summary>5 % point of Shapiro-Wilk's W for n values.</summary>
    Friend Function dPP05V(ByVal n As Integer) As Double
        Return ShapiroWilkPoint(n, 0.05)
    End Function

    ''' <summary>Shapiro-Francia W' of the ascending sample.</summary>
    Friend Function ShapiroFrancia(ByVal x As Double()) As Double
        Dim m As Double() = NormalScores(x.Length)
        Dim b As Double = 0
        For i As Integer = 0 To x.Length - 1
            b += m(i) * x(i)
        Next
        Return b * b / (m.Sum(Function(v) v * v) * SumOfSquares(x))
    End Function

    ''' <summary>5 % point of Shapiro-Francia's W' for n values (Royston's normalisation); the W' itself is not needed.</summary>
    Friend Function ShapiroFranciaPercentagePoints05(ByVal n As Integer, ByVal pvdSF As Double) As Double
        Dim u As Double = Math.Log(n)
        Dim v As Double = Math.Log(u)
        Dim mu As Double = -1.2725 + 1.0521 * (v - u)
        Dim sigma As Double = 1.0308 - 0.26758 * (v + 2 / u)
        Return 1 - Math.Exp(mu + sigma * NORMSINV(0.95))
    End Function

End Module
