' Builds and maintains the CNDT table. Each CNDT row covers one contaminant, location, group
' value, chemical group, test type and unit, and holds the non-detect count, the sample size,
' their percentage, the lowest and highest detection limit, a remark and an SGV. Populate gets SQL
' from Analysis and hands it to StatsCalcNDTFnB, which walks the rows and calls CountNDT,
' SampleSize and MinMax for each one. CountNDT and MinMax run the query that NonDetectSQL builds
' from Settings. Update stores the results, choosing UpdateRow or InsertRow after Exists checks
' the key. PercentOfPopulation, SubstitutePercent and ExcludeNonDetects read single values back by
' the same key, ClearTable empties the table, and on ProPlus every key also includes
' belleLiaProjectID.
Imports belleLiaDAL
Imports belleLiaLIB
Imports Microsoft.Office.Interop.Access.Dao
Imports System.Windows.Forms

Friend Class NonDetect
    ''' <summary>
    ''' Remark that StatsCalcNDTFnB stores on a CNDT row when non-detects make up more than 10
    ''' percent of the sample.
    ''' </summary>
    Private Const s_MSG_PCT_POP As String = "Pct of pop > 10%"
    ''' <summary>Name of the NonDetect table.</summary>
    Friend Const s_Table_CNDT As String = "CNDT"
    ''' <summary>Name of TotalPopulation column on the NonDetect table.</summary>
    Friend Const s_TotalPopulation As String = "TotalPopulation"
    ''' <summary>Name of Count column on the NonDetect table.</summary>
    Friend Const s_Count As String = "Count"
    ''' <summary>
    ''' These column names contain spaces, so they are kept in square brackets, as Access SQL needs
    ''' for such identifiers, and can be pasted straight into SELECT, INSERT and UPDATE text.
    ''' </summary>
    Friend Const s_Min_Pop As String = "[Minimum Detection Limit]"
    Friend Const s_Max_Pop As String = "[Maximum Detection Limit]"
    Friend Const s_ExcludeNonDetects As String = "[Exclude Non Detects]"
    ''' <summary>
    ''' PCT_POP holds the non-detect share of the sample as a percentage, NDT_PCT holds a percentage
    ''' that SubstitutePercent divides by 100, and NDT_SGV holds the SGV looked up for the row.
    ''' </summary>
    Friend Const s_NDT_PCT As String = "NDT_PCT"
    Friend Const s_PCT_POP As String = "PCT_POP"
    Friend Const s_NDT_SGV As String = "NDT_SGV"
    ''' <summary>
    ''' The six key columns come first, ItemKey through CNMT_UNIT, followed by the stored values;
    ''' InsertRow writes the same set of columns and adds belleLiaProjectID on ProPlus.
    ''' </summary>
    Friend Shared _Required_Columns() As String = {"ItemKey", "CLEA_LOCA", "CLEA_GPBY", "CLEA_CHGP", "CLEA_TTYP", "CNMT_UNIT",
                                                   s_TotalPopulation, s_Count, s_Min_Pop, s_Max_Pop, s_ExcludeNonDetects, s_NDT_PCT, s_PCT_POP, "Remark", s_NDT_SGV}

    ''' <summary>
    ''' Every member is Shared, so the constructor does nothing and callers use the class name
    ''' directly.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>Doubles single quotes so that a value can stand inside a quoted SQL literal.</summary>
    Private Shared Function SqlText(ByVal pvsValue As String) As String
        ' For example a value 5'A becomes 5''A, which Access reads back as 5'A inside the quotes.
        Return Replace(pvsValue, "'", "''")
    End Function

    ''' <summary>
    ''' Removes the CNDT rows, then calls Contaminant.IncludeNonDetects with the current enterprise
    ''' project ID on ProPlus or 0 otherwise, and asks the grid data to refresh.
    ''' </summary>
    Friend Shared Sub ClearTable()
        Dim lsSql As String

        Try

            ' There is no belleLiaProjectID filter, so every project's rows in CNDT are removed,
            ' unlike the per-project reads and writes below.
            lsSql = "DELETE * FROM " & s_Table_CNDT
            goBelleliaRulesData.CurrentProject.Execute(lsSql, RecordsetOptionEnum.dbSeeChanges)

            ' IIf evaluates both of its arguments, so EnterpriseCurrPrjID is read even on a
            ' non-ProPlus database; only the chosen value reaches the call.
            Contaminant.IncludeNonDetects(IsProPlusDatabase, CInt(IIf(IsProPlusDatabase, goBelleliaRulesData.EnterpriseCurrPrjID, 0)))
            goBelleliaRulesData.GridData.ForceRefresh()

        Catch ex As Exception
            ' Each method in this class rewraps a failure in a new Exception whose message starts
            ' with that method's name, so a failure in InsertRow that passes through Update reads
            ' "Error in Update:Error in NonDetect.InsertRow:...".
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Tells Update whether a CNDT row with this key already exists, so it can choose UPDATE over
    ''' INSERT. The key is the six text columns, plus belleLiaProjectID on ProPlus. The same WHERE
    ''' clause appears in UpdateRow and in the three read methods, and they must keep matching, or
    ''' an update would miss the row that Exists counted.
    ''' </summary>
    Private Shared Function Exists(ByVal pvbIsProPlus As Boolean,
                                   ByVal pviProjectID As Integer,
                                   ByVal pvsContaminant As String,
                                   ByVal pvsLocation As String,
                                   ByVal pvsGroupBy As String,
                                   ByVal pvsChemGroup As String,
                                   ByVal pvsType As String,
                                   ByVal pvsUnits As String) As Boolean
        Dim lbExists As Boolean
        Dim liRows As Integer
        Dim rsCNDT As Recordset
        Dim lsSql As String

        Try

            lbExists = False
            liRows = 0
            ' Each string value goes through SqlText, so a quote inside a key does not end the
            ' literal early.
            lsSql = "SELECT COUNT(*) FROM " & s_Table_CNDT & " WHERE " & _
                    IIf(pvbIsProPlus, "belleLiaProjectID = " & pviProjectID.ToString & " AND ", "") & "ItemKey = '" & SqlText(pvsContaminant) & "' AND CLEA_LOCA = '" & SqlText(pvsLocation) & "' AND CLEA_GPBY = '" & SqlText(pvsGroupBy) & "' AND CLEA_CHGP = '" & SqlText(pvsChemGroup) _
                    & "' AND CLEA_TTYP = '" & SqlText(pvsType) & "' AND CNMT_UNIT = '" & SqlText(pvsUnits) & "'"
            rsCNDT = goBelleliaRulesData.CurrentProject.OpenRecordset(lsSql)
            ' COUNT(*) returns one row even when nothing matches, so the EOF test is only a guard;
            ' any count above zero, including a key stored twice, gives True.
            If Not rsCNDT.EOF Then
                liRows = CInt(rsCNDT.Fields(0).Value)
                If liRows > 0 Then lbExists = True
            End If
            RecordsetClose(rsCNDT)
            Return lbExists

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Counts every CNMT result in the group, detected or not, as the denominator of the non-detect
    ''' percentage. The rows come from Analysis.CnmtSQL, which is not given the chemical group
    ''' argument.
    ''' </summary>
    Friend Shared Function SampleSize(ByVal pvbIsProPlus As Boolean,
                                      ByVal pviProjectID As Integer,
                                      ByVal pvsContaminant As String,
                                      ByVal pvsLocation As String,
                                      ByVal pvsGroupBy As String,
                                      ByVal pvsChemGroup As String,
                                      ByVal pvsType As String,
                                      ByVal pvsUnits As String) As Integer

        Dim iPOPcnt As Integer
        Dim rs1 As Recordset = Nothing
        Dim lsWhere As String = ""
        Dim lsSQL As String = ""

        Try

            iPOPcnt = 0
            lsSQL = Analysis.CnmtSQL(pvbIsProPlus, pviProjectID, pvsContaminant, pvsLocation, pvsGroupBy, pvsType, pvsUnits)
            rs1 = goBelleliaRulesData.CurrentProject.OpenRecordset(lsSQL, RecordsetTypeEnum.dbOpenDynaset)
            If rs1.EOF Then
                iPOPcnt = 0
            Else
                ' A DAO dynaset's RecordCount covers only the records visited so far. MoveLast
                ' visits them all before the count is read, and MoveFirst returns to the start;
                ' without this step a non-empty group would usually report 1.
                rs1.MoveLast()
                rs1.MoveFirst()
                iPOPcnt = rs1.RecordCount
            End If
            RecordsetClose(rs1)

            Return iPOPcnt

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Counts the non-detect results for one key, using the same query text as MinMax.
    ''' StatsCalcNDTFnB divides this count by SampleSize to get the percentage.
    ''' </summary>
    Friend Shared Function CountNDT(ByVal pvbIsProPlus As Boolean,
                                    ByVal pviProjectID As Integer,
                                    ByVal pvsContaminant As String,
                                    ByVal pvsLocation As String,
                                    ByVal pvsGroupBy As String,
                                    ByVal pvsChemGroup As String,
                                    ByVal pvsType As String,
                                    ByVal pvsUnits As String) As Integer

        Dim iNDTcnt As Integer
        Dim rs1 As Recordset = Nothing
        Dim lsWhere As String = ""
        Dim lsSQL As String = ""

        Try
            iNDTcnt = 0
            lsSQL = NonDetectSQL(pvbIsProPlus, pviProjectID, pvsContaminant, pvsLocation, pvsGroupBy, pvsChemGroup, pvsType, pvsUnits)
            rs1 = goBelleliaRulesData.CurrentProject.OpenRecordset(lsSQL, RecordsetTypeEnum.dbOpenDynaset)

            If rs1.EOF Then
                iNDTcnt = 0
            Else
                ' This is the same MoveLast and MoveFirst step as in SampleSize, so RecordCount
                ' covers the full row set.
                rs1.MoveLast()
                rs1.MoveFirst()
                iNDTcnt = rs1.RecordCount
            End If
            RecordsetClose(rs1)

            Return iNDTcnt

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Finds the lowest and highest detection limit among the non-detect results of one key and
    ''' returns them through the two ByRef arguments. Every CNMT_RESL in this row set starts with
    ''' '&lt;', so the first character is dropped and the rest is parsed; for example '&lt; 0.05'
    ''' gives 0.05. Null and non-numeric values are skipped.
    ''' </summary>
    Private Shared Sub MinMax(ByVal pvbIsProPlus As Boolean,
                              ByVal pviProjectID As Integer,
                              ByVal pvsContaminant As String,
                              ByVal pvsLocation As String,
                              ByVal pvsGroupBy As String,
                              ByVal pvsChemGroup As String,
                              ByVal pvsType As String,
                              ByVal pvsUnits As String,
                              ByRef prdMinimumDetectLimit As Double,
                              ByRef prdMaximumDetectLimit As Double)

        Dim rs1 As Recordset
        Dim lsSQL As String
        Dim varMin As Double, varMax As Double, varTemp As Double

        Try
            rs1 = Nothing
            lsSQL = NonDetectSQL(pvbIsProPlus, pviProjectID, pvsContaminant, pvsLocation, pvsGroupBy, pvsChemGroup, pvsType, pvsUnits)

            ' varMin starts high and varMax starts at 0, so the first parsed value replaces both;
            ' results of 0.05 and 0.2 end as a minimum of 0.05 and a maximum of 0.2.
            varMin = 99999
            varMax = 0.0
            rs1 = goBelleliaRulesData.CurrentProject.OpenRecordset(lsSQL, RecordsetTypeEnum.dbOpenDynaset)
            If rs1.EOF Then
            Else
                Do Until rs1.EOF
                    If rs1.Fields("CNMT_RESL").Value Is DBNull.Value Then
                    Else
                        ' Mid counts from 1, so position 2 drops only the leading character, and
                        ' Trim then removes any space after it.
                        If IsNumeric(Trim(Mid((rs1.Fields("CNMT_RESL").Value.ToString), 2))) Then
                            varTemp = CDbl(Trim(Mid((rs1.Fields("CNMT_RESL").Value.ToString), 2)))

                            If varTemp < varMin Then varMin = varTemp
                            If varTemp > varMax Then varMax = varTemp
                        End If
                    End If
                    rs1.MoveNext()
                Loop
            End If
            RecordsetClose(rs1)

            ' If no value was parsed, varMin still holds its start value, so the minimum is
            ' reported as 0; the maximum is then also 0.
            If varMin = 99999 Then
                prdMinimumDetectLimit = 0
            Else
                prdMinimumDetectLimit = varMin
            End If
            prdMaximumDetectLimit = varMax

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the SELECT that returns the non-detect CNMT rows for one key, shaped by
    ''' Settings.GroupByType and by whether Settings.LandUse is set. Every branch keeps rows with
    ''' CNMT_SGVM &lt;&gt; 0, CLTX = 0 and a CNMT_RESL matching the Access pattern '&lt;*', that is
    ''' text starting with '&lt;'. Every branch also filters by contaminant, test type and unit,
    ''' plus project on ProPlus. A GroupByType other than Standard, Range or Depth leaves the text
    ''' empty.
    ''' </summary>
    Private Shared Function NonDetectSQL(ByVal pvbIsProPlus As Boolean,
                                         ByVal pviProjectID As Integer,
                                         ByVal pvsContaminant As String,
                                         ByVal pvsLocation As String,
                                         ByVal pvsGroupBy As String,
                                         ByVal pvsChemGroup As String,
                                         ByVal pvsType As String,
                                         ByVal pvsUnits As String) As String

        Dim lsGRPBY_TABLE As String = ""

        Try

            Select Case Settings.GroupByType
                Case "Standard"
                    ' With a land use set in Settings, CNMT is read on its own: HOLE_LOCA comes
                    ' back empty, the location argument is not part of the filter, and the land
                    ' use is selected as a constant for LOCA_LDUS1.
                    If Len(Settings.LandUse) > 0 Then
                        ' Standard grouping has no group value, so CLEA_GPBY is selected as an
                        ' empty string and the group-by argument plays no part.
                        lsGRPBY_TABLE = "Select " & IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") & "CNMT.ItemKey, CNMT_TTYP, CNMT_UNIT" _
                                     & ", '' As HOLE_LOCA, '" & SqlText(Settings.LandUse) & "' As LOCA_LDUS1, '' As CLEA_GPBY, CNMT_RESL" _
                                     & ", CNMT_RESD, AGSCH_Group, AGSCH_Desc" _
                                     & ", AGSCHGP_Order FROM CNMT WHERE CNMT_SGVM <> 0 " _
                                     & " AND CNMT.ItemKey= '" & SqlText(pvsContaminant) & "' AND CNMT_TTYP= '" _
                                     & SqlText(pvsType) & "' " & " AND CNMT_UNIT= '" & SqlText(pvsUnits) & "' " & " AND CNMT.CLTX = 0 " _
                                     & " AND CNMT_RESL LIKE '<*' " _
                                     & IIf(pvbIsProPlus, " AND CNMT.belleLiaProjectID = " & pviProjectID.ToString & " ", "")
                    Else
                        ' Without a land use, CNMT is joined through POINT to LOCA and the rows
                        ' are limited to one HOLE_LOCA. On ProPlus the joins also match
                        ' belleLiaProjectID so that rows from different projects do not pair up.
                        lsGRPBY_TABLE = "Select " & IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") & "CNMT.ItemKey, CNMT_TTYP" _
                                     & ", CNMT_UNIT, HOLE_LOCA, LOCA_LDUS1, '' As CLEA_GPBY, CNMT_RESL, CNMT_RESD" _
                                     & ", AGSCH_Group, AGSCH_Desc, AGSCHGP_Order" _
                                     & " FROM (CNMT INNER Join POINT On CNMT.PointID = POINT.PointID" _
                                     & IIf(IsProPlusDatabase, " and CNMT.belleLiaProjectID = POINT.belleLiaProjectID", "") & ") INNER Join LOCA" _
                                     & " On POINT.HOLE_LOCA = LOCA.ItemKey" & IIf(IsProPlusDatabase, " and POINT.belleLiaProjectID = LOCA.belleLiaProjectID ", "") _
                                     & " WHERE CNMT_SGVM <> 0 " _
                                     & " AND CNMT.ItemKey= '" & SqlText(pvsContaminant) & "' AND CNMT_TTYP= '" & SqlText(pvsType) & "' " _
                                     & " AND CNMT_UNIT= '" & SqlText(pvsUnits) & "' " & " AND " _
                                     & "POINT.HOLE_LOCA = '" & SqlText(pvsLocation) & "' AND CNMT.CLTX = 0 " _
                                     & " AND CNMT_RESL LIKE '<*' " _
                                     & IIf(pvbIsProPlus, " AND CNMT.belleLiaProjectID = " & pviProjectID.ToString & " ", "")
                    End If

                ' Range grouping gets each row's group value from a correlated subquery on the
                ' configured range table. It takes the row with the same PointID whose depth
                ' interval holds CNMT.Depth. The select is wrapped as Q so that an outer WHERE can
                ' compare that computed CLEA_GPBY with the group-by argument.
                Case "Range"
                    If Len(Settings.LandUse) > 0 Then
                        ' This branch filters on contaminant, type, unit and the group value
                        ' passed in.
                        lsGRPBY_TABLE = "Select * FROM (Select " & IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") & "ItemKey, CNMT_TTYP" _
                                                & ", CNMT_UNIT, '' As HOLE_LOCA, '" & SqlText(Settings.LandUse) & "' As LOCA_LDUS1, CNMT_RESL" _
                                                & ", CNMT_RESD, AGSCH_Group, AGSCH_Desc, AGSCHGP_Order, "
                        ' RangeIncludeBounds decides which ends of the interval count. For an
                        ' interval from 1.0 to 2.0, a sample at 2.0 falls inside under Bottom and
                        ' Both, one at 1.0 falls inside under Top and Both, and Neither excludes
                        ' both ends. Any other setting behaves like Bottom.
                        Select Case Settings.RangeIncludeBounds
                            Case "Bottom"
                                lsGRPBY_TABLE = lsGRPBY_TABLE & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField _
                                              & " FROM " & Settings.RangeGroupByTable & " WHERE CNMT.Depth > " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField _
                                              & " And CNMT.Depth <= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField _
                                              & " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                            Case "Top"
                                lsGRPBY_TABLE = lsGRPBY_TABLE & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField _
                                              & " FROM " & Settings.RangeGroupByTable & " WHERE CNMT.Depth >= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField _
                                              & " And CNMT.Depth < " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField _
                                              & " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                            Case "Both"
                                lsGRPBY_TABLE = lsGRPBY_TABLE & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField _
                                              & " FROM " & Settings.RangeGroupByTable & " WHERE CNMT.Depth >= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField _
                                              & " And CNMT.Depth <= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField _
                                              & " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                            Case "Neither"
                                lsGRPBY_TABLE = lsGRPBY_TABLE & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField _
                                              & " FROM " & Settings.RangeGroupByTable & " WHERE CNMT.Depth > " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField _
                                              & " And CNMT.Depth < " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField _
                                              & " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                            Case Else
                                lsGRPBY_TABLE = lsGRPBY_TABLE & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField _
                                              & " FROM " & Settings.RangeGroupByTable & " WHERE CNMT.Depth > " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField _
                                              & " And CNMT.Depth <= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField _
                                              & " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                        End Select
                        ' The inner FROM and WHERE close subquery Q. The group filter has to sit
                        ' outside it, because SQL does not let the WHERE of a select refer to a
                        ' column alias made in that same select.
                        lsGRPBY_TABLE = lsGRPBY_TABLE & " FROM CNMT WHERE CNMT_SGVM <> 0 " _
                                         & " AND CNMT.ItemKey= '" & SqlText(pvsContaminant) & "' AND CNMT_TTYP= '" _
                                         & SqlText(pvsType) & "' " & " AND CNMT_UNIT= '" & SqlText(pvsUnits) & "' " & " AND CNMT.CLTX = 0 " _
                                         & " AND CNMT_RESL LIKE '<*' " _
                                         & IIf(pvbIsProPlus, " AND CNMT.belleLiaProjectID = " & pviProjectID.ToString & " ", "") _
                                         & ") AS Q WHERE CLEA_GPBY = '" & SqlText(pvsGroupBy) & "'"
                    Else
                        ' This is the same subquery without a land use. Here CNMT is joined
                        ' through POINT to LOCA for HOLE_LOCA and LOCA_LDUS1, and the rows are
                        ' limited to the location argument.
                        lsGRPBY_TABLE = "Select * FROM (Select " & IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") & "CNMT.ItemKey, CNMT_TTYP" _
                                                & ", CNMT_UNIT, HOLE_LOCA, LOCA_LDUS1, CNMT_RESL" _
                                                & ", CNMT_RESD, AGSCH_Group, AGSCH_Desc, AGSCHGP_Order, "
                        Select Case Settings.RangeIncludeBounds
                            Case "Bottom"
                                lsGRPBY_TABLE = lsGRPBY_TABLE & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField _
                                              & " FROM " & Settings.RangeGroupByTable & " WHERE CNMT.Depth > " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField _
                                              & " And CNMT.Depth <= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField _
                                              & " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                            Case "Top"
                                lsGRPBY_TABLE = lsGRPBY_TABLE & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField _
                                              & " FROM " & Settings.RangeGroupByTable & " WHERE CNMT.Depth >= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField _
                                              & " And CNMT.Depth < " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField _
                                              & " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                            Case "Both"
                                lsGRPBY_TABLE = lsGRPBY_TABLE & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField _
                                              & " FROM " & Settings.RangeGroupByTable & " WHERE CNMT.Depth >= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField _
                                              & " And CNMT.Depth <= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField _
                                              & " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                            Case "Neither"
                                lsGRPBY_TABLE = lsGRPBY_TABLE & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField _
                                              & " FROM " & Settings.RangeGroupByTable & " WHERE CNMT.Depth > " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField _
                                              & " And CNMT.Depth < " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField _
                                              & " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                            Case Else
                                lsGRPBY_TABLE = lsGRPBY_TABLE & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField _
                                              & " FROM " & Settings.RangeGroupByTable & " WHERE CNMT.Depth > " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField _
                                              & " And CNMT.Depth <= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField _
                                              & " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                        End Select
                        ' Each INNER JOIN sits in its own parentheses, because Access SQL needs
                        ' nested parentheses when more than two tables are joined.
                        lsGRPBY_TABLE = lsGRPBY_TABLE & " FROM ((CNMT INNER Join POINT On CNMT.PointID = POINT.PointID" & IIf(IsProPlusDatabase, " and CNMT.belleLiaProjectID = POINT.belleLiaProjectID", "") & ")" _
                                                & " INNER Join LOCA On POINT.HOLE_LOCA = LOCA.ItemKey" _
                                                & IIf(IsProPlusDatabase, " and POINT.belleLiaProjectID = LOCA.belleLiaProjectID ", "") & ") WHERE " _
                                                & "CNMT_SGVM<> 0 " _
                                                & " AND CNMT.ItemKey= '" & SqlText(pvsContaminant) & "' AND CNMT_TTYP = '" & SqlText(pvsType) & "' " _
                                                & " AND CNMT_UNIT = '" & SqlText(pvsUnits) & "' " & " AND " _
                                                & "POINT.HOLE_LOCA = '" & SqlText(pvsLocation) & "' AND CNMT.CLTX = 0 " _
                                                & " AND CNMT_RESL LIKE '<*' " _
                                                & IIf(pvbIsProPlus, " AND CNMT.belleLiaProjectID = " & pviProjectID.ToString & " ", "") _
                                                & ") AS Q WHERE CLEA_GPBY = '" & SqlText(pvsGroupBy) & "'"
                    End If

                ' Depth grouping has a single group: rows whose Depth compares to
                ' Settings.DepthGroupByDepth using Settings.DepthGroupBySign. The label is built
                ' from the same two settings; with sign '<' and depth 2 it is 'Depth <2 m' and the
                ' filter is 'Depth < 2'. The group-by argument is not compared.
                Case "Depth"
                    If Len(Settings.LandUse) > 0 Then
                        lsGRPBY_TABLE = "Select " & IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") & "CNMT.ItemKey, CNMT_TTYP, CNMT_UNIT" _
                                                & ", '' As HOLE_LOCA, '" & SqlText(Settings.LandUse) & "' As LOCA_LDUS1, 'Depth " & Settings.DepthGroupBySign & CStr(Settings.DepthGroupByDepth) _
                                                & " m' As CLEA_GPBY, CNMT_RESL, CNMT_RESD, AGSCH_Group, AGSCH_Desc, AGSCHGP_Order" _
                                                & " FROM CNMT WHERE CNMT_SGVM <> 0 " _
                                                & " AND Depth " & Settings.DepthGroupBySign & " " & CStr(Settings.DepthGroupByDepth) _
                                                & " AND CNMT.ItemKey= '" & SqlText(pvsContaminant) & "' AND CNMT_TTYP = '" & SqlText(pvsType) & "' " _
                                                & " AND CNMT_UNIT = '" & SqlText(pvsUnits) & "' " & " AND CNMT.CLTX = 0 " _
                                                & " AND CNMT_RESL LIKE '<*' " _
                                                & IIf(pvbIsProPlus, " AND belleLiaProjectID = " & pviProjectID.ToString & " ", "")
                    Else
                        lsGRPBY_TABLE = "Select " & IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") & "CNMT.ItemKey, CNMT_TTYP" _
                                                & ", CNMT_UNIT, HOLE_LOCA, LOCA_LDUS1, 'Depth " & Settings.DepthGroupBySign & CStr(Settings.DepthGroupByDepth) _
                                                & " m' As CLEA_GPBY, CNMT_RESL, CNMT_RESD, AGSCH_Group, AGSCH_Desc, AGSCHGP_Order" _
                                                & " FROM (CNMT INNER Join POINT On CNMT.PointID = POINT.PointID" & IIf(IsProPlusDatabase, " and CNMT.belleLiaProjectID = POINT.belleLiaProjectID", "") & ")" _
                                                & " INNER Join LOCA On POINT.HOLE_LOCA = LOCA.ItemKey" & IIf(IsProPlusDatabase, " and POINT.belleLiaProjectID = LOCA.belleLiaProjectID ", "") & " WHERE " _
                                                & "CNMT_SGVM <> 0 " _
                                                & " AND CNMT.ItemKey= '" & SqlText(pvsContaminant) & "' AND Depth " & Settings.DepthGroupBySign & " " & CStr(Settings.DepthGroupByDepth) _
                                                & " AND CNMT_TTYP = '" & SqlText(pvsType) & "' " & " AND CNMT_UNIT = '" & SqlText(pvsUnits) & "' " & " AND POINT.HOLE_LOCA = '" & SqlText(pvsLocation) & "'" _
                                                & " AND CNMT.CLTX = 0 " _
                                                & " AND CNMT_RESL LIKE '<*' " _
                                                & IIf(pvbIsProPlus, " AND CNMT.belleLiaProjectID = " & pviProjectID.ToString & " ", "")
                    End If

            End Select

            ' The text is returned without being run; CountNDT and MinMax each open it themselves.
            Return lsGRPBY_TABLE

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Reads the stored PCT_POP of one CNDT row by the usual key and returns 0 when no row matches.
    ''' CInt rounds to the nearest whole number, sending halves to the even neighbour, so 12.5 gives
    ''' 12 and 13.5 gives 14.
    ''' </summary>
    Friend Shared Function PercentOfPopulation(ByVal pvbIsProPlus As Boolean,
                                               ByVal pviProjectID As Integer,
                                               ByVal pvsContaminant As String,
                                               ByVal pvsLocation As String,
                                               ByVal pvsGroupBy As String,
                                               ByVal pvsChemGroup As String,
                                               ByVal pvsType As String,
                                               ByVal pvsUnits As String) As Integer

        Dim iPCT As Integer
        Dim rs1 As Recordset
        Dim lsSQL As String

        Try

            iPCT = 0
            lsSQL = "SELECT " & s_PCT_POP & " FROM " & s_Table_CNDT & _
                   " WHERE ItemKey = '" & SqlText(pvsContaminant) & "'" & _
                   " AND CLEA_LOCA = '" & SqlText(pvsLocation) & "'" & _
                   " AND CLEA_GPBY = '" & SqlText(pvsGroupBy) & "'" & _
                   " AND CLEA_CHGP = '" & SqlText(pvsChemGroup) & "'" & _
                   " AND CLEA_TTYP = '" & SqlText(pvsType) & "'" & _
                   " AND CNMT_UNIT = '" & SqlText(pvsUnits) & "'" & _
                   IIf(pvbIsProPlus, " AND belleLiaProjectID = " & pviProjectID.ToString & " ", "")
            ' The key and the project filter match those in Exists and UpdateRow, so this reads
            ' the row that StatsCalcNDTFnB wrote.
            rs1 = goBelleliaRulesData.CurrentProject.OpenRecordset(lsSQL)
            If rs1.EOF Then
            Else
                iPCT = CInt(rs1.Fields(s_PCT_POP).Value)
            End If
            RecordsetClose(rs1)

            Return iPCT

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Reads NDT_PCT for one key and returns it as a fraction, so a stored 50 gives 0.5. No
    ''' matching row gives 0.
    ''' </summary>
    Friend Shared Function SubstitutePercent(ByVal pvbIsProPlus As Boolean,
                                             ByVal pviProjectID As Integer,
                                             ByVal pvsContaminant As String,
                                             ByVal pvsLocation As String,
                                             ByVal pvsGroupBy As String,
                                             ByVal pvsChemGroup As String,
                                             ByVal pvsType As String,
                                             ByVal pvsUnits As String) As Double

        Dim idNDT_PCT As Double
        Dim rs1 As Recordset
        Dim lsSQL As String

        Try

            idNDT_PCT = 0.0
            lsSQL = "SELECT " & s_NDT_PCT & " FROM " & s_Table_CNDT & _
                   " WHERE ItemKey = '" & SqlText(pvsContaminant) & "'" & _
                   " AND CLEA_LOCA = '" & SqlText(pvsLocation) & "'" & _
                   " AND CLEA_GPBY = '" & SqlText(pvsGroupBy) & "'" & _
                   " AND CLEA_CHGP = '" & SqlText(pvsChemGroup) & "'" & _
                   " AND CLEA_TTYP = '" & SqlText(pvsType) & "'" & _
                   " AND CNMT_UNIT = '" & SqlText(pvsUnits) & "'" & _
                   IIf(pvbIsProPlus, " AND belleLiaProjectID = " & pviProjectID.ToString & " ", "")
            rs1 = goBelleliaRulesData.CurrentProject.OpenRecordset(lsSQL)

            If rs1.EOF Then
            Else
                ' Fields(0) is NDT_PCT, the only column selected.
                idNDT_PCT = CDbl(rs1.Fields(0).Value) / 100
            End If
            RecordsetClose(rs1)

            Return idNDT_PCT

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Reads the Exclude Non Detects flag for one key; no matching row gives False.
    ''' </summary>
    Friend Shared Function ExcludeNonDetects(ByVal pvbIsProPlus As Boolean,
                                             ByVal pviProjectID As Integer,
                                             ByVal pvsContaminant As String,
                                             ByVal pvsLocation As String,
                                             ByVal pvsGroupBy As String,
                                             ByVal pvsCHGP As String,
                                             ByVal pvsType As String,
                                             ByVal pvsUnits As String) As Boolean
        Dim lbExcludeNonDetects As Boolean
        Dim rs1 As Recordset
        Dim lsSQL As String

        Try

            lbExcludeNonDetects = False
            lsSQL = "SELECT " & s_ExcludeNonDetects & " FROM " & s_Table_CNDT & _
                    " WHERE ItemKey = '" & SqlText(pvsContaminant) & "'" & _
                    " AND CLEA_LOCA = '" & SqlText(pvsLocation) & "'" & _
                    " AND CLEA_GPBY = '" & SqlText(pvsGroupBy) & "'" & _
                    " AND CLEA_CHGP = '" & SqlText(pvsCHGP) & "'" & _
                    " AND CLEA_TTYP = '" & SqlText(pvsType) & "'" & _
                    " AND CNMT_UNIT = '" & SqlText(pvsUnits) & "'" & _
                    IIf(pvbIsProPlus, " AND belleLiaProjectID = " & pviProjectID.ToString & " ", "")
            rs1 = goBelleliaRulesData.CurrentProject.OpenRecordset(lsSQL)
            If rs1.EOF Then
            Else
                ' CBool turns the stored value into a Boolean, so any non-zero number reads as
                ' True.
                lbExcludeNonDetects = CBool(rs1.Fields(0).Value)
            End If
            RecordsetClose(rs1)

            Return lbExcludeNonDetects

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Writes one row of results to CNDT: it updates the row when Exists finds the key and inserts
    ''' one otherwise. pviNonDetectPercent arrives as a Short and widens to Integer for InsertRow
    ''' and UpdateRow.
    ''' </summary>
    Private Shared Sub Update(ByVal pvbIsProPlus As Boolean,
                              ByVal pviProjectID As Integer,
                              ByVal pvsContaminant As String,
                              ByVal pvsLocation As String,
                              ByVal pvsGroupBy As String,
                              ByVal pvsChemGroup As String,
                              ByVal pvsType As String,
                              ByVal pvsUnits As String,
                              ByVal pviTotalPopulation As Integer,
                              ByVal pviCount As Integer,
                              ByVal pviPercentOfPopulation As Double,
                              ByVal pvdMinimumDetectionLimit As Double,
                              ByVal pvdMaximumDetectionLimit As Double,
                              ByVal pvbExcludeNonDetects As Boolean,
                              ByVal pviNonDetectPercent As Short,
                              ByVal pvsRemark As String,
                              ByVal pvdSGV As Double)

        Try

            If Exists(pvbIsProPlus, pviProjectID, pvsContaminant, pvsLocation, pvsGroupBy, pvsChemGroup, pvsType, pvsUnits) Then
                UpdateRow(pvbIsProPlus, pviProjectID, pvsContaminant, pvsLocation, pvsGroupBy, pvsChemGroup, pvsType, pvsUnits, _
                          pviTotalPopulation, pviCount, pviPercentOfPopulation, pvdMinimumDetectionLimit, pvdMaximumDetectionLimit, _
                          pvbExcludeNonDetects, pviNonDetectPercent, pvsRemark, pvdSGV)

            Else
                InsertRow(pvbIsProPlus, pviProjectID, pvsContaminant, pvsLocation, pvsGroupBy, pvsChemGroup, pvsType, pvsUnits, _
                          pviTotalPopulation, pviCount, pviPercentOfPopulation, pvdMinimumDetectionLimit, pvdMaximumDetectionLimit, _
                          pvbExcludeNonDetects, pviNonDetectPercent, pvsRemark, pvdSGV)

            End If

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Adds a new CNDT row that takes every value from the arguments, including the Exclude Non
    ''' Detects flag and NDT_PCT, which UpdateRow does not touch.
    ''' </summary>
    Private Shared Sub InsertRow(ByVal pvbIsProPlus As Boolean,
                                 ByVal pviProjectID As Integer,
                                 ByVal pvsContaminant As String,
                                 ByVal pvsLocation As String,
                                 ByVal pvsGroupBy As String,
                                 ByVal pvsChemGroup As String,
                                 ByVal pvsType As String,
                                 ByVal pvsUnits As String,
                                 ByVal pviTotalPopulation As Integer,
                                 ByVal pviCount As Integer,
                                 ByVal pviPercentOfPopulation As Double,
                                 ByVal pvdMinimumDetectionLimit As Double,
                                 ByVal pvdMaximumDetectionLimit As Double,
                                 ByVal pvbExcludeNonDetects As Boolean,
                                 ByVal pviNonDetectPercent As Integer,
                                 ByVal pvsRemark As String,
                                 ByVal pvdSGV As Double)
        ' lsSQL is declared outside the Try so that the Catch can add the statement it was running
        ' to the error message.
        Dim lsSQL As String = ""

        Try
            ' The column list and the VALUES list must stay in the same order. belleLiaProjectID leads
            ' both only on ProPlus.
            lsSQL = "INSERT INTO " & s_Table_CNDT & " ( " & IIf(pvbIsProPlus, "belleLiaProjectID,", "") & _
                    "ItemKey,CLEA_LOCA,CLEA_GPBY,CLEA_CHGP,CLEA_TTYP,CNMT_UNIT," & _
                    s_TotalPopulation & "," & s_Count & "," & s_PCT_POP & "," & s_Min_Pop & "," & s_Max_Pop & "," & s_ExcludeNonDetects & "," & s_NDT_PCT & ",Remark," & s_NDT_SGV & " ) VALUES ( " & IIf(pvbIsProPlus, pviProjectID.ToString & ",", "") & _
                    "'" & SqlText(pvsContaminant) & "','" & SqlText(pvsLocation) & "','" & SqlText(pvsGroupBy) & "','" & SqlText(pvsChemGroup) & "', '" & SqlText(pvsType) & "','" & SqlText(pvsUnits) & "'," & _
                    pviTotalPopulation.ToString & "," & pviCount.ToString & "," & pviPercentOfPopulation.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & pvdMinimumDetectionLimit.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & pvdMaximumDetectionLimit.ToString(System.Globalization.CultureInfo.InvariantCulture) _
                    & "," & pvbExcludeNonDetects.ToString & "," & pviNonDetectPercent.ToString & ",'" & SqlText(pvsRemark.Trim) & "', " _
                    & pvdSGV.ToString(System.Globalization.CultureInfo.InvariantCulture) & " )"
            ' The doubles in this statement are written with InvariantCulture, so the decimal
            ' separator is always a point: 12.5 stays 12.5 under a comma locale, instead of
            ' becoming 12,5 and splitting into two values. The Boolean is written as True or
            ' False, which Access SQL accepts.
            goBelleliaRulesData.CurrentProject.Execute(lsSQL, RecordsetOptionEnum.dbSeeChanges)

        Catch ex As Exception
            Throw New Exception("Error in NonDetect.InsertRow:" & ex.Message & vbCrLf & " SQL: " & lsSQL)

        End Try

    End Sub

    ''' <summary>
    ''' Overwrites the counts, detection limits, percentage, remark and SGV of the CNDT row with
    ''' this key. Exclude Non Detects and NDT_PCT are not in the SET list, so whatever the row
    ''' already holds for them stays as it is.
    ''' </summary>
    Private Shared Sub UpdateRow(ByVal pvbIsProPlus As Boolean,
                                 ByVal pviProjectID As Integer,
                                 ByVal pvsContaminant As String,
                                 ByVal pvsLocation As String,
                                 ByVal pvsGroupBy As String,
                                 ByVal pvsChemGroup As String,
                                 ByVal pvsType As String,
                                 ByVal pvsUnits As String,
                                 ByVal pviTotalPopulation As Integer,
                                 ByVal pviCount As Integer,
                                 ByVal pviPercentOfPopulation As Double,
                                 ByVal pvdMinimumDetectionLimit As Double,
                                 ByVal pvdMaximumDetectionLimit As Double,
                                 ByVal pvbExcludeNonDetects As Boolean,
                                 ByVal pviNonDetectPercent As Integer,
                                 ByVal pvsRemark As String,
                                 ByVal pvdSGV As Double)
        Dim lsSQL As String = ""

        Try

            lsSQL = "UPDATE " & s_Table_CNDT & " SET " & s_TotalPopulation & " = " & pviTotalPopulation.ToString & "," & s_Count & " = " & pviCount.ToString _
                    & "," & s_Min_Pop & " = " & pvdMinimumDetectionLimit.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & s_Max_Pop & " = " & pvdMaximumDetectionLimit.ToString(System.Globalization.CultureInfo.InvariantCulture) _
                    & "," & s_PCT_POP & " = " & pviPercentOfPopulation.ToString(System.Globalization.CultureInfo.InvariantCulture) _
                    & ",Remark = '" & SqlText(pvsRemark.Trim) & "', " _
                    & s_NDT_SGV & " = " & pvdSGV.ToString(System.Globalization.CultureInfo.InvariantCulture) _
                    & " WHERE ItemKey = '" & SqlText(pvsContaminant) & "'" _
                    & " AND CLEA_LOCA = '" & SqlText(pvsLocation) & "'" _
                    & " AND CLEA_GPBY = '" & SqlText(pvsGroupBy) & "'" _
                    & " AND CLEA_CHGP = '" & SqlText(pvsChemGroup) & "'" _
                    & " AND CLEA_TTYP = '" & SqlText(pvsType) & "'" _
                    & " AND CNMT_UNIT = '" & SqlText(pvsUnits) & "'" _
                    & IIf(pvbIsProPlus, " AND belleLiaProjectID = " & pviProjectID.ToString & " ", "")
            ' This uses the same key as Exists, so the row counted there is the one changed; if
            ' the key matched several rows, all of them would change.
            goBelleliaRulesData.CurrentProject.Execute(lsSQL, RecordsetOptionEnum.dbSeeChanges)

        Catch ex As Exception
            Throw New Exception("Error in NonDetect.UpdateRow:" & ex.Message & vbCrLf & " SQL: " & lsSQL)

        End Try

    End Sub

    ''' <summary>
    ''' Fills CNDT for the current settings. Analysis supplies the SQL text, and StatsCalcNDTFnB
    ''' does the work, reading each row's group value from its CLEA_GPBY column. Errors are shown in
    ''' a message box instead of being passed on.
    ''' </summary>
    Friend Shared Function Populate() As Boolean
        Dim lsCLEA_SQL As String
        Dim lsCNMT_SQL As String

        Try
            lsCNMT_SQL = ""
            lsCLEA_SQL = ""
            lsCLEA_SQL = Analysis.CleaSQL()
            lsCNMT_SQL = Analysis.CnmtStatsSQL()

            If StatsCalcNDTFnB(lsCNMT_SQL, lsCLEA_SQL, "CLEA_GPBY") Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            MessageBox.Show("Error in NonDetect.Populate: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Function

    ''' <summary>
    ''' Walks the rows of pvsCnmtSql and, for each one, computes the non-detect count, the sample
    ''' size, their percentage and the detection-limit range, then stores them with Update. prsAGBY
    ''' names the column that holds the group value; when it is empty, the group value stays empty.
    ''' Project ID, chemical group, test type and unit come from the row, and land use comes from
    ''' Settings when it is set.
    ''' </summary>
    Friend Shared Overloads Function StatsCalcNDTFnB(ByVal pvsCnmtSql As String,
                                                     ByVal pvsCleaSql As String,
                                    Optional ByRef prsAGBY As String = Nothing) As Boolean
        Dim rsCNMT As Recordset = Nothing
        Dim lsDefaultDesc As String
        Dim lsSGVDesc As String
        Dim ldSGV As Double

        Dim ldPCT_POP As Double
        Dim ldMin As Double
        Dim ldMax As Double
        Dim liPOPcnt As Integer
        Dim liNDTcnt As Integer
        Dim liTotalPOPcnt As Integer
        Dim liProjectID As Integer

        Dim lsItemKey As String
        Dim lsCLEA_CHGP As String
        Dim lsLOCA_LDUS As String
        Dim lsLOCA_LOCA As String
        Dim lsAGBY As String
        Dim lsTTYP As String
        Dim lsUNIT As String
        Dim lsREMA As String

        Try

            rsCNMT = Nothing
            ldSGV = 0
            lsDefaultDesc = ""
            lsSGVDesc = ""
            lsLOCA_LDUS = ""
            liTotalPOPcnt = 0
            liNDTcnt = 0
            liPOPcnt = 0
            StatsCalcNDTFnB = True
            ' A snapshot is enough because these rows are only read; all writes go to CNDT through
            ' separate statements.
            rsCNMT = goBelleliaRulesData.CurrentProject.OpenRecordset(pvsCnmtSql, RecordsetTypeEnum.dbOpenSnapshot)
            ' With no rows, nothing is written, and the user either sees a message or, when
            ' message boxes are suppressed, the text is left in ErrorMessage for the caller.
            If rsCNMT.EOF Then
                RecordsetClose(rsCNMT)
                If Settings.SuppressMessageBox Then
                    goBelleliaRulesData.ErrorMessage = "StatCalcNDT query found no data."
                Else
                    MsgBox("StatCalcNDT query found no data." & vbCrLf & _
                           "Have you provided Land Use information on either the " & GetTableCaption("CSET") & " table or the " & GetTableCaption("LOCA") & " and " & GetTableCaption("POINT") & " tables?", _
                           MsgBoxStyle.OkOnly, "belleLia Contaminated Land Tool")
                End If
                StatsCalcNDTFnB = True
                Exit Function
            End If
            ' MoveLast makes RecordCount complete, and that count then fixes how many times the
            ' loop runs.
            rsCNMT.MoveLast()
            rsCNMT.MoveFirst()
            liTotalPOPcnt = rsCNMT.RecordCount

            For iCNMTCnt As Integer = 1 To liTotalPOPcnt
                lsAGBY = ""
                lsUNIT = ""
                lsREMA = ""
                ' Only ProPlus rows are asked for belleLiaProjectID; elsewhere 0 is passed, and
                ' the query methods leave out the project filter because IsProPlusDatabase is
                ' False.
                If IsProPlusDatabase Then
                    liProjectID = CInt(rsCNMT.Fields("belleLiaProjectID").Value)
                Else
                    liProjectID = 0
                End If

                lsItemKey = "" & rsCNMT.Fields("ItemKey").Value.ToString
                lsCLEA_CHGP = "" & rsCNMT.Fields("AGSCH_Group").Value.ToString
                lsTTYP = "" & rsCNMT.Fields("CNMT_TTYP").Value.ToString
                lsUNIT = "" & rsCNMT.Fields("CNMT_UNIT").Value.ToString

                If Len(prsAGBY) > 0 Then lsAGBY = "" & rsCNMT.Fields(prsAGBY).Value.ToString
                ' A land use in Settings overrides the row's LOCA_LDUS1, in line with
                ' NonDetectSQL, which drops the location filter in that case.
                If Len(Settings.LandUse) > 0 Then
                    lsLOCA_LDUS = Settings.LandUse
                Else
                    lsLOCA_LDUS = rsCNMT.Fields("LOCA_LDUS1").Value.ToString
                End If
                lsLOCA_LOCA = rsCNMT.Fields("HOLE_LOCA").Value.ToString

                'get default SGV for contaminant
                ldSGV = SGVL.SGV(IsProPlusDatabase, liProjectID, lsItemKey, lsLOCA_LDUS, lsTTYP, lsUNIT, lsDefaultDesc, lsSGVDesc, rsCNMT.Fields(prsAGBY).Value.ToString)
                ' All three lookups use the same key, so the count, the sample size and the range
                ' describe the same group, with the location taken from HOLE_LOCA and the group
                ' value from lsAGBY.
                liNDTcnt = CountNDT(IsProPlusDatabase, liProjectID, lsItemKey, lsLOCA_LOCA, lsAGBY, lsCLEA_CHGP, lsTTYP, lsUNIT)
                liPOPcnt = SampleSize(IsProPlusDatabase, liProjectID, lsItemKey, lsLOCA_LOCA, lsAGBY, lsCLEA_CHGP, lsTTYP, lsUNIT)
                MinMax(IsProPlusDatabase, liProjectID, lsItemKey, lsLOCA_LOCA, lsAGBY, lsCLEA_CHGP, lsTTYP, lsUNIT, ldMin, ldMax)
                ' VB's / operator divides as floating point, so 3 non-detects out of 20 gives 0.15
                ' and then 15, not 0. An empty group, or one with no non-detects, gives 0.
                If (liNDTcnt = 0) Or (liPOPcnt = 0) Then
                    ldPCT_POP = 0
                Else
                    ldPCT_POP = CDbl(liNDTcnt / liPOPcnt) * 100
                End If
                ' The remark is set only above 10, so 2 of 20 (exactly 10) leaves it empty while 3
                ' of 20 sets it. lsREMA is reset at the top of each pass, so a remark does not
                ' carry over to the next row.
                If ldPCT_POP > 10 Then
                    lsREMA = s_MSG_PCT_POP
                End If
                If Not IsNumeric(liNDTcnt) Then liNDTcnt = 666
                If Not IsNumeric(liPOPcnt) Then liPOPcnt = 666
                If Not IsNumeric(ldPCT_POP) Then ldPCT_POP = 66
                If Not IsNumeric(ldMin) Then ldMin = 0.666
                If Not IsNumeric(ldMax) Then ldMax = 666

                ' Exclude Non Detects and the non-detect percent come from Settings, not from the
                ' row. They only reach CNDT when the row is new, because UpdateRow leaves those
                ' two columns as stored.
                Update(IsProPlusDatabase, liProjectID, lsItemKey, lsLOCA_LOCA, lsAGBY, lsCLEA_CHGP, lsTTYP, lsUNIT, liPOPcnt, liNDTcnt, _
                       ldPCT_POP, ldMin, ldMax, Settings.ExcludeNonDetects, Settings.NonDetectPercent, lsREMA, ldSGV)
                ' MoveNext must stay the last step of the loop body, because the For counter ends
                ' the loop, not EOF.
                rsCNMT.MoveNext()
            Next iCNMTCnt
            RecordsetClose(rsCNMT)
            Return False

        Catch ex As Exception
            ' The recordset is closed in the Catch as well, and the error is shown to the user
            ' rather than thrown to the caller.
            RecordsetClose(rsCNMT)
            MessageBox.Show("Error in StatCalcNDTFnB: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Function

End Class
