' Computes distribution statistics for each group of contaminant results and stores one row per
' group in the CDIST table. Populate takes two SQL strings from Analysis and hands them to
' StatsCalcDistFnB, which walks the grouped summary rows. For each group whose size is within the
' configured limits, it gets the sorted results from ProbabilityX, which also writes per-record
' scores back to CNMT. It then runs normality tests, picks the t or Chebychev approach, and
' computes limits and test values. Update then inserts or rewrites the CDIST row for that key. All
' SQL is built as text and run against the shared CurrentProject database, with several branches
' driven by Settings.
Imports Microsoft.Office.Interop.Access.Dao

''' <summary>
''' Every member is Shared, so the class holds no per-instance state; the database and Settings
''' supply all the context.
''' </summary>
Friend Class Distribution

    ' Table name
    Friend Const s_Table_CDIST As String = "CDIST"
    ''' <summary>
    ''' Contaminant key column. The same name is used for CDIST rows here and for CNMT rows in
    ''' CnmtSQL and StatsCalcDistFnB.
    ''' </summary>
    Private Const s_METH_CNMT As String = "ItemKey"

    ' Field names
    Friend Const s_W As String = "W"
    Friend Const s_SHAPIRO_FRANCIA_W As String = "SF"
    Friend Const s_SampleSize As String = "SampleSize"
    Friend Const s_PP01 As String = "PP01"
    Friend Const s_UCL99 As String = "UCL99"
    Friend Const s_LCL99 As String = "LCL99"
    Friend Const s_PP05 As String = "PP05"
    Friend Const s_UCL95 As String = "UCL95"
    Friend Const s_LCL95 As String = "LCL95"
    Friend Const s_T_Zero As String = "tZero"
    Friend Const s_T_Crit As String = "tCrit"
    Friend Const s_K_Crit As String = "kCrit"
    Friend Const s_K_Zero As String = "kZero"
    Friend Const s_P1 As String = "P1"
    Friend Const s_IsNormal As String = "IsNormal"
    Friend Const s_Method As String = "Method"

    ''' <summary>
    ''' Stored in the Method column. On later passes StatsCalcDistFnB compares the stored text with
    ''' METHOD_CHEBYCHEV, and any other text, including this one or an empty value, takes the t
    ''' branch.
    ''' </summary>
    Friend Const METHOD_T As String = "t-test"
    Friend Const METHOD_CHEBYCHEV As String = "Chebychev"

    ''' <summary>
    ''' Lists the CDIST columns: the five key columns first, then method, test statistics, sample
    ''' size, percentage points, confidence limits, t and k values, P1, the normality flag and the
    ''' remark.
    ''' </summary>
    Friend Shared _Required_Columns As String() = {s_METH_CNMT, "CLEA_LOCA", "CLEA_GPBY", "CLEA_CHGP", "CLEA_TTYP", s_Method, s_W, s_SHAPIRO_FRANCIA_W, s_SampleSize, s_PP01, s_LCL99, s_UCL99, s_PP05, s_LCL95, s_UCL95, s_T_Zero, s_T_Crit, s_K_Zero, s_K_Crit, s_P1, s_IsNormal, "Remark"}

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a '...' literal. For example, d'eau
    ''' becomes d''eau. Only quotes are handled; numbers and Settings values are concatenated into
    ''' the SQL as they are.
    ''' </summary>
    Private Shared Function SqlText(ByVal pvsValue As String) As String
        Return Replace(pvsValue, "'", "''")
    End Function

    ''' <summary>
    ''' Deletes every CDIST row with no project filter. Any failure is rethrown as a new Exception
    ''' whose text carries the original message.
    ''' </summary>
    Friend Shared Sub ClearTable()
        Try
            'this routine deletes all the rows in the belleLia table
            Dim vsSQL As String = "DELETE * FROM " & s_Table_CDIST

            goBelleliaRulesData.CurrentProject.Execute(vsSQL, RecordsetOptionEnum.dbSeeChanges)

        Catch ex As Exception
            Throw New Exception("Error in Distribution.ClearTable:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The key of a CDIST row is contaminant, location, group-by, chemical group, type and units,
    ''' plus belleLiaProjectID in a ProPlus database. UpdateRow's WHERE clause must use the same key.
    ''' </summary>
    Private Shared Function Exists(pvbIsProPlus As Boolean, pviProjectID As Integer, pvsContaminant As String, _
                           pvsLocation As String, pvsGroupBy As String, pvsChemGroup As String, _
                           pvsType As String, pvsUnits As String) As Boolean
        ' Counts the matching rows rather than fetching one. Any count above zero, including
        ' duplicate rows, makes the key exist, and Update then sends the call to UpdateRow instead
        ' of InsertRow.
        Try
            Dim vbIsExists As Boolean = False
            Dim viCount As Integer = 0
            ' In a ProPlus database, the project ID condition is appended to the key, so the same
            ' contaminant and location in another project is a different row.
            Dim vsSQLLocal As String = "SELECT COUNT(*) FROM " & s_Table_CDIST & " WHERE " & s_METH_CNMT & " = '" _
            & SqlText(pvsContaminant) & "' AND CLEA_LOCA = '" & SqlText(pvsLocation) & "' AND CLEA_GPBY = '" & SqlText(pvsGroupBy) _
            & "' AND CLEA_CHGP = '" & SqlText(pvsChemGroup) & "' AND CLEA_TTYP = '" & SqlText(pvsType) _
            & "' AND CNMT_UNIT = '" & SqlText(pvsUnits) & "'" & IIf(pvbIsProPlus = True, " AND belleLiaProjectID = " & pviProjectID.ToString & " ", "")

            Dim rs As Recordset = goBelleliaRulesData.CurrentProject.OpenRecordset(vsSQLLocal)

            ' A COUNT(*) without GROUP BY returns one row. The EOF test is a guard, and it leaves
            ' the result False if no row comes back.
            If rs.EOF = False Then

                viCount = rs.Fields(0).Value
                If viCount > 0 Then
                    vbIsExists = True
                End If

            End If

            ' The recordset is closed before the return, so no DAO recordset stays open between
            ' calls.
            RecordsetClose(rs)

            Return vbIsExists

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Copies kZero, kCrit and UCL95 from the CDIST row with this key into the ByRef arguments. If
    ''' no row matches, the arguments keep whatever values the caller passed in.
    ''' </summary>
    Private Shared Sub ChebychevK(pvbIsProPlus As Boolean, pviProjectID As Integer, pvsContaminant As String, _
                           pvsLocation As String, pvsGroupBy As String, pvsChemGroup As String, _
                           pvsType As String, pvsUnits As String, ByRef prdKZero As Double, _
                           ByRef prdKCrit As Double, ByRef prdUCL95 As Double)
        Try
            ' Uses the same WHERE clause as Exists, so it reads exactly the row that Exists would
            ' find.
            Dim vsSQLLocal As String = "SELECT kZero, kCrit, UCL95 FROM " & s_Table_CDIST & " WHERE " & s_METH_CNMT & " = '" _
            & SqlText(pvsContaminant) & "' AND CLEA_LOCA = '" & SqlText(pvsLocation) & "' AND CLEA_GPBY = '" & SqlText(pvsGroupBy) _
            & "' AND CLEA_CHGP = '" & SqlText(pvsChemGroup) & "' AND CLEA_TTYP = '" & SqlText(pvsType) _
            & "' AND CNMT_UNIT = '" & SqlText(pvsUnits) & "'" & IIf(pvbIsProPlus = True, " AND belleLiaProjectID = " & pviProjectID.ToString & " ", "")

            Dim rs As Recordset = goBelleliaRulesData.CurrentProject.OpenRecordset(vsSQLLocal)

            If rs.EOF = False Then

                If rs.Fields(s_K_Zero) IsNot Nothing Then prdKZero = rs.Fields(s_K_Zero).Value

                If rs.Fields(s_K_Crit) IsNot Nothing Then prdKCrit = rs.Fields(s_K_Crit).Value

                If rs.Fields(s_UCL95) IsNot Nothing Then prdUCL95 = (rs.Fields(s_UCL95)).Value

            End If

            RecordsetClose(rs)

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the method text stored for this key. The default is METHOD_T when no CDIST row
    ''' exists yet.
    ''' </summary>
    Friend Shared Function Method(pvbIsProPlus As Boolean, pviProjectID As Integer, pvsContaminant As String, _
                           pvsLocation As String, pvsGroupBy As String, pvsChemGroup As String, _
                           pvsType As String, pvsUnits As String) As String
        Try
            Dim vsMeth As String = METHOD_T

            Dim vsSQLLocal As String = "SELECT Method FROM " & s_Table_CDIST & " WHERE " & s_METH_CNMT & " = '" _
            & SqlText(pvsContaminant) & "' AND CLEA_LOCA = '" & SqlText(pvsLocation) & "' AND CLEA_GPBY = '" & SqlText(pvsGroupBy) _
            & "' AND CLEA_CHGP = '" & SqlText(pvsChemGroup) & "' AND CLEA_TTYP = '" & SqlText(pvsType) _
            & "' AND CNMT_UNIT = '" & SqlText(pvsUnits) & "'" & IIf(pvbIsProPlus = True, " AND belleLiaProjectID = " & pviProjectID.ToString & " ", "")

            Dim rs As Recordset = goBelleliaRulesData.CurrentProject.OpenRecordset(vsSQLLocal)

            If rs.EOF = False Then

                ' A null Method value becomes an empty string through ToString. StatsCalcDistFnB's
                ' Select Case then treats it as the t approach.
                vsMeth = rs.Fields(0).Value.ToString

            End If

            RecordsetClose(rs)

            Return vsMeth

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds the query that returns the individual results of one group: record ID, key fields,
    ''' location, land use, group value, CNMT_RESD and the AGSCH columns. ProbabilityX sorts on
    ''' CNMT_RESD and updates rows by BelleliaRecID. The chemical group is not a filter here. When
    ''' Settings.GroupByType is none of the three handled values, the empty string set below is
    ''' returned.
    ''' </summary>
    Private Shared Function CnmtSQL(pvbIsProPlus As Boolean, _
                                ByVal pviProjectID As Integer, ByVal pvsContaminant As String, _
                        ByVal pvsLocation As String, ByVal pvsGroupBy As String, _
                        ByVal pvsType As String, ByVal pvsUnits As String) As String

        Dim vsSQL As String

        Try
            vsSQL = ""

            ' When a land use is configured, each branch reads CNMT alone, with a blank HOLE_LOCA
            ' and the configured land use as LOCA_LDUS1. Otherwise it joins POINT and LOCA and
            ' filters on the location.
            Select Case Settings.GroupByType
                Case "Standard"
                    'If land use specified in CMD form then proceed otherwise get from CNMT/LOCA!
                    If Len(Settings.LandUse) > 0 Then
                        ' In Standard grouping there is no group value, so CLEA_GPBY is a blank
                        ' literal and no location filter applies. Outlier and non-detect rows are
                        ' excluded only when their Settings flags are True.
                        vsSQL = "Select CNMT.BelleliaRecID, " & IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") & "CNMT.ItemKey, CNMT_TTYP, CNMT_UNIT, '' As HOLE_LOCA, '" _
                        & SqlText(Settings.LandUse) & "' As LOCA_LDUS1, '' As CLEA_GPBY, CNMT_RESL, CNMT_RESD, " _
                        & "CNMT_EXOUT, AGSCH_Group, AGSCH_Desc, AGSCHGP_Order" _
                        & " FROM CNMT WHERE CNMT_SGVM <> 0 " & IIf(Settings.DetectOutliers = True, " AND CNMT_EXOUT = 0 ", "") _
                        & IIf(Settings.ExcludeNonDetects = True, " AND  CNMT_EXNDT = 0 ", "") _
                        & " AND CNMT.CLTX = 0  AND CNMT.ItemKey= '" & SqlText(pvsContaminant) _
                        & "' AND CNMT_TTYP= '" & SqlText(pvsType) & "'  AND CNMT_UNIT= '" & SqlText(pvsUnits) & "' " & IIf(pvbIsProPlus = True, " AND CNMT.belleLiaProjectID = " & pviProjectID.ToString & " ", "")
                    Else
                        ' In a ProPlus database, both join conditions also compare the project ID,
                        ' so a point cannot pair with a location from another project.
                        vsSQL = "Select CNMT.BelleliaRecID, " & IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") _
                        & "CNMT.ItemKey, CNMT_TTYP, CNMT_UNIT, " _
                        & "HOLE_LOCA, LOCA_LDUS1, '' As CLEA_GPBY, CNMT_RESL, CNMT_RESD, CNMT_EXOUT" _
                        & ", AGSCH_Group, AGSCH_Desc, AGSCHGP_Order" _
                        & " FROM (CNMT INNER Join POINT On CNMT.PointID = POINT.PointID" _
                        & IIf(IsProPlusDatabase, " and CNMT.belleLiaProjectID = POINT.belleLiaProjectID", "") _
                        & ") INNER Join LOCA On POINT.HOLE_LOCA = LOCA.ItemKey" _
                        & IIf(IsProPlusDatabase, " and POINT.belleLiaProjectID = LOCA.belleLiaProjectID ", "") _
                        & " WHERE CNMT_SGVM <> 0 " & IIf(Settings.DetectOutliers = True, " AND CNMT_EXOUT = 0 ", "") _
                        & IIf(Settings.ExcludeNonDetects = True, " AND CNMT_EXNDT = 0", "") _
                        & " AND CNMT.ItemKey= '" & SqlText(pvsContaminant) & "' AND CNMT_TTYP= '" & SqlText(pvsType) _
                        & "'  AND CNMT_UNIT= '" & SqlText(pvsUnits) _
                        & "'  AND POINT.HOLE_LOCA = '" & SqlText(pvsLocation) & "' AND CNMT.CLTX = 0 " & IIf(pvbIsProPlus = True, " AND CNMT.belleLiaProjectID = " & pviProjectID.ToString & " ", "")
                    End If
                ' In Range grouping, a correlated subquery derives each row's group value from
                ' Settings.RangeGroupByTable, matching PointID and the depth interval. The whole
                ' select is wrapped as Q so that the outer WHERE can test the computed CLEA_GPBY
                ' alias against the requested group.
                Case "Range"
                    If Len(Settings.LandUse) > 0 Then
                        vsSQL = "Select * FROM (Select CNMT.BelleliaRecID, " & IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") _
                        & "ItemKey, CNMT_TTYP, CNMT_UNIT, " _
                        & "'' As HOLE_LOCA, '" & SqlText(Settings.LandUse) & "' As LOCA_LDUS1, " _
                        & "CNMT_RESL, CNMT_RESD, CNMT_EXOUT, AGSCH_Group, AGSCH_Desc, AGSCHGP_Order, "

                        ' Decides which ends of the top–bottom interval are inclusive: Bottom
                        ' gives (top, bottom], Top gives [top, bottom), Both gives [top, bottom],
                        ' Neither gives (top, bottom), and any other value behaves like Bottom.
                        ' For a layer from 0.5 to 1.0, depth 1.0 falls in it under Bottom and
                        ' Both, and depth 0.5 under Top and Both.
                        Select Case Settings.RangeIncludeBounds
                            Case "Bottom"
                                vsSQL = vsSQL & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField _
                                & " FROM " & Settings.RangeGroupByTable _
                                & " WHERE CNMT.Depth > " _
                                & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField _
                                & " And CNMT.Depth <= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField _
                                & " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                            Case "Top"
                                vsSQL = vsSQL & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField _
                                & " FROM " & Settings.RangeGroupByTable _
                                & " WHERE CNMT.Depth >= " _
                                & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField _
                                & " And CNMT.Depth < " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField _
                                & " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                            Case "Both"
                                vsSQL = vsSQL & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField _
                                & " FROM " & Settings.RangeGroupByTable _
                                & " WHERE CNMT.Depth >= " _
                                & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField _
                                & " And CNMT.Depth <= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField _
                                & " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                            Case "Neither"
                                vsSQL = vsSQL & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField _
                                & " FROM " & Settings.RangeGroupByTable _
                                & " WHERE CNMT.Depth > " _
                                & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField _
                                & " And CNMT.Depth < " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField _
                                & " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                            Case Else
                                vsSQL = vsSQL & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField _
                                & " FROM " & Settings.RangeGroupByTable _
                                & " WHERE CNMT.Depth > " _
                                & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField _
                                & " And CNMT.Depth <= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField _
                                & " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                        End Select

                        ' Closes the inner select with the same CNMT filters as Standard grouping,
                        ' then applies the group filter on the wrapped result.
                        vsSQL = vsSQL & " FROM CNMT WHERE CNMT_SGVM <> 0 " _
                        & IIf(Settings.DetectOutliers = True, " AND CNMT_EXOUT = 0 ", "") _
                        & IIf(Settings.ExcludeNonDetects = True, " AND CNMT_EXNDT = 0 ", "") _
                        & " AND CNMT.CLTX = 0  AND CNMT.ItemKey= '" & SqlText(pvsContaminant) & "' AND CNMT_TTYP= '" & SqlText(pvsType) _
                        & "'  AND CNMT_UNIT= '" & SqlText(pvsUnits) & "' " & IIf(pvbIsProPlus = True, " AND CNMT.belleLiaProjectID = " & pviProjectID.ToString & " ", "") _
                        & ") AS Q WHERE CLEA_GPBY= '" & SqlText(pvsGroupBy) & "'"
                    Else
                        ' This is the same Range construction as above, but with the POINT and
                        ' LOCA joins and a location filter instead of a constant land use.
                        vsSQL = "Select * FROM (Select CNMT.BelleliaRecID, " & IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") _
                        & "CNMT.ItemKey, CNMT_TTYP, CNMT_UNIT, " _
                        & "HOLE_LOCA, LOCA_LDUS1, " _
                        & "CNMT_RESL, CNMT_RESD, CNMT_EXOUT" _
                        & ", AGSCH_Group, AGSCH_Desc, AGSCHGP_Order, "

                        ' The interval rules match the land-use branch above; keep the two Select
                        ' Case blocks identical when changing either.
                        Select Case Settings.RangeIncludeBounds
                            Case "Bottom"
                                vsSQL = vsSQL & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField _
                                & " FROM " & Settings.RangeGroupByTable _
                                & " WHERE CNMT.Depth > " _
                                & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField _
                                & " And CNMT.Depth <= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField _
                                & " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                            Case "Top"
                                vsSQL = vsSQL & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField _
                                & " FROM " & Settings.RangeGroupByTable _
                                & " WHERE CNMT.Depth >= " _
                                & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField _
                                & " And CNMT.Depth < " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField _
                                & " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                            Case "Both"
                                vsSQL = vsSQL & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField _
                                & " FROM " & Settings.RangeGroupByTable _
                                & " WHERE CNMT.Depth >= " _
                                & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField _
                                & " And CNMT.Depth <= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField _
                                & " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                            Case "Neither"
                                vsSQL = vsSQL & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField _
                                & " FROM " & Settings.RangeGroupByTable _
                                & " WHERE CNMT.Depth > " _
                                & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField _
                                & " And CNMT.Depth < " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField _
                                & " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                            Case Else
                                vsSQL = vsSQL & "(Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField _
                                & " FROM " & Settings.RangeGroupByTable _
                                & " WHERE CNMT.Depth > " _
                                & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField _
                                & " And CNMT.Depth <= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField _
                                & " And " & Settings.RangeGroupByTable & ".PointID = CNMT.PointID) AS CLEA_GPBY"
                        End Select

                        ' The joins and key filters are completed before the closing parenthesis.
                        ' The CLEA_GPBY test stays outside, on Q.
                        vsSQL = vsSQL & " FROM (CNMT INNER Join POINT On CNMT.PointID = POINT.PointID" _
                        & IIf(IsProPlusDatabase, " and CNMT.belleLiaProjectID = POINT.belleLiaProjectID", "") _
                        & ") INNER Join LOCA On POINT.HOLE_LOCA = LOCA.ItemKey" _
                        & IIf(IsProPlusDatabase, " and POINT.belleLiaProjectID = LOCA.belleLiaProjectID ", "") _
                        & " WHERE CNMT_SGVM = -1 " & IIf(Settings.DetectOutliers = True, " AND CNMT_EXOUT = 0 ", "") _
                        & IIf(Settings.ExcludeNonDetects = True, " AND CNMT_EXNDT = 0 ", "") _
                        & " AND CNMT.CLTX = 0  AND CNMT.ItemKey= '" & SqlText(pvsContaminant) & "' AND CNMT_TTYP= '" & SqlText(pvsType) _
                        & "'  AND CNMT_UNIT= '" & SqlText(pvsUnits) & "' " _
                        & " AND POINT.HOLE_LOCA = '" & SqlText(pvsLocation) & "'" & IIf(pvbIsProPlus = True, " AND CNMT.belleLiaProjectID = " & pviProjectID.ToString & " ", "") _
                        & ") AS Q WHERE CLEA_GPBY= '" & SqlText(pvsGroupBy) & "'"
                    End If
                ' In Depth grouping, the group label is built from the same sign and depth that
                ' filter the rows. With sign ">" and depth 1.5, the label is 'Depth >1.5 m' and
                ' the filter is Depth >1.5. The pvsGroupBy argument is not used in this branch.
                Case "Depth"
                    If Len(Settings.LandUse) > 0 Then
                        vsSQL = "Select CNMT.BelleliaRecID, " & IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") _
                        & "CNMT.ItemKey, CNMT_TTYP, CNMT_UNIT, '' As HOLE_LOCA, '" & SqlText(Settings.LandUse) _
                        & "' As LOCA_LDUS1, 'Depth " & Settings.DepthGroupBySign & Settings.DepthGroupByDepth & " m' As CLEA_GPBY, " _
                        & "CNMT_RESL, CNMT_RESD, CNMT_EXOUT" _
                        & ", AGSCH_Group, AGSCH_Desc, AGSCHGP_Order FROM CNMT WHERE CNMT_SGVM <> 0 " _
                        & IIf(Settings.DetectOutliers = True, " AND CNMT_EXOUT = 0 ", "") _
                        & IIf(Settings.ExcludeNonDetects = True, " AND CNMT_EXNDT = 0 ", "") _
                        & " AND CNMT.CLTX = 0  AND Depth " & Settings.DepthGroupBySign _
                        & Settings.DepthGroupByDepth _
                        & " AND CNMT.ItemKey = '" & SqlText(pvsContaminant) & "' AND CNMT_TTYP = '" _
                        & SqlText(pvsType) & "'  AND CNMT_UNIT = '" & SqlText(pvsUnits) & "' " & IIf(pvbIsProPlus = True, " AND CNMT.belleLiaProjectID = " & pviProjectID.ToString & " ", "")
                    Else
                        ' This is the joined variant of the Depth query, adding the location
                        ' filter and the project-aware joins.
                        vsSQL = "Select CNMT.BelleliaRecID, " & IIf(IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") _
                        & "CNMT.ItemKey, CNMT_TTYP, CNMT_UNIT, " _
                        & "HOLE_LOCA, LOCA_LDUS1, 'Depth " & Settings.DepthGroupBySign _
                        & Settings.DepthGroupByDepth & " m' As CLEA_GPBY, " _
                        & "CNMT_RESL, CNMT_RESD, CNMT_EXOUT" _
                        & ", AGSCH_Group, AGSCH_Desc, AGSCHGP_Order" _
                        & " FROM (CNMT INNER Join POINT On CNMT.PointID = POINT.PointID" _
                        & IIf(IsProPlusDatabase, " and CNMT.belleLiaProjectID = POINT.belleLiaProjectID", "") _
                        & ") INNER Join LOCA On POINT.HOLE_LOCA = LOCA.ItemKey" _
                        & IIf(IsProPlusDatabase, " and POINT.belleLiaProjectID = LOCA.belleLiaProjectID ", "") _
                        & " WHERE CNMT_SGVM <> 0 " & IIf(Settings.DetectOutliers = True, " AND CNMT_EXOUT = 0 ", "") _
                        & IIf(Settings.ExcludeNonDetects = True, " AND CNMT_EXNDT = 0 ", "") _
                        & " AND Depth " & Settings.DepthGroupBySign & Settings.DepthGroupByDepth _
                        & " AND CNMT.ItemKey= '" & SqlText(pvsContaminant) & "' AND CNMT_TTYP = '" _
                        & SqlText(pvsType) & "'  AND CNMT_UNIT = '" & SqlText(pvsUnits) _
                        & "'  AND POINT.HOLE_LOCA = '" & SqlText(pvsLocation) & "' AND CNMT.CLTX = 0 " & IIf(pvbIsProPlus = True, " AND CNMT.belleLiaProjectID = " & pviProjectID.ToString & " ", "")
                    End If
            End Select
            ' The string is returned unexecuted; ProbabilityX opens it as a dynaset.
            Return vsSQL

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs one full calculation pass over every group returned by Analysis.CnmtStatsSQL, with
    ''' CLEA_GPBY as the group column. Errors are shown in a message box and not rethrown, so
    ''' callers get no failure signal.
    ''' </summary>
    Friend Shared Sub Populate()

        Dim vsSQLCnmt As String = ""
        Dim vsSQLClea As String = ""
        Dim vsSQLAgby As String = ""
        Dim vsSQLAgsc As String = ""

        Try

            vsSQLClea = Analysis.CleaSQL()

            vsSQLCnmt = Analysis.CnmtStatsSQL()

            'calculate dist stats for whole table
            StatsCalcDistFnB(vsSQLCnmt, vsSQLClea, "CLEA_GPBY")

        Catch ex As Exception
            ' Populate is the outermost step here, so exceptions rethrown by the helpers end up in
            ' this message.
            MessageBox.Show("Error in Distribution.Populate: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Returns one group's CNMT_RESD values sorted in ascending order. As a side effect it writes
    ''' CNMT_Y, CNMT_Z and CNMT_XNOS on each contributing CNMT record. It returns an empty array
    ''' when the query finds no rows or the row count is outside the population limits.
    ''' </summary>
    Private Shared Function ProbabilityX(pvbIsProPlus As Boolean, _
                                  ByVal pviProjectID As Integer, ByVal pvsContaminant As String, _
                                  ByVal pvsLocation As String, ByVal pvsGroupBy As String, _
                                  ByVal pvsChemGroup As String, ByVal pvsType As String, _
                                  ByVal pvsUnits As String) As Double()

        Dim vlCount As Integer
        Dim vlCount2 As Integer

        Dim vrsProb As Recordset = Nothing
        Dim rsCNMT As Recordset = Nothing
        Dim vsSQLCnmt As String
        Dim vsSQL As String

        Dim vdPi As Integer

        Dim Pi_D As Double
        Dim ZScore As Double
        Dim dAver As Double
        Dim dStDev As Double

        Dim adX() As Double = {}


        Try

            vsSQLCnmt = CnmtSQL(pvbIsProPlus, pviProjectID, pvsContaminant, pvsLocation, pvsGroupBy, pvsType, pvsUnits)

            ' A dynaset is opened so that a sorted copy can be made from it below. Setting Sort on
            ' a DAO recordset takes effect only in a recordset opened from it afterwards.
            rsCNMT = goBelleliaRulesData.CurrentProject.OpenRecordset(vsSQLCnmt, RecordsetTypeEnum.dbOpenDynaset, RecordsetOptionEnum.dbSeeChanges)

            If rsCNMT.EOF = False Then

                rsCNMT.Sort = "CNMT_RESD"

                ' vrsProb is the sorted recordset that both loops below read. rsCNMT is kept only
                ' so it can be closed.
                vrsProb = rsCNMT.OpenRecordset

                ' In DAO, RecordCount is only complete after moving to the last record. MoveFirst
                ' then rewinds for the copy loop.
                vrsProb.MoveLast()
                vrsProb.MoveFirst()

                vlCount = vrsProb.RecordCount

                ' Leaving here skips the ReDim, so the caller receives the empty array and its
                ' sample size becomes 0.
                If vlCount < Settings.MinimumPopulation Or vlCount > Settings.MaximumPopulation Then GoTo Exit_ProbabilityX

                vlCount2 = 0

                ReDim adX(vlCount - 1)

                ' The rank denominator is n + 1, so rank / (n + 1) stays strictly between 0 and 1.
                ' For n = 4 the values passed to NORMSINV are 0.2, 0.4, 0.6 and 0.8.
                vdPi = (adX.Length) + 1

                Do While Not vrsProb.EOF
                    adX(vlCount2) = vrsProb.Fields("CNMT_RESD").Value
                    vrsProb.MoveNext()
                    vlCount2 = vlCount2 + 1
                Loop

                ' Rewind so that record i in the loop below is the same sorted value as adX(i -
                ' 1). Otherwise the scores would be written to the wrong BelleliaRecID.
                vrsProb.MoveFirst()

                ' The mean and standard deviation come from the whole sorted array and are used
                ' for the z-score of each value.
                dAver = Analysis.Mean(adX)
                dStDev = Analysis.StandardDeviation(adX, dAver)

                ' When every value is equal, the standard deviation is 0. No scores are written,
                ' which avoids a division by zero, but the sorted array is still returned.
                If dStDev > 0 Then

                    ' vlCount is reused here as a 1-based rank, so adX(vlCount - 1) is the rank-th
                    ' smallest value.
                    For vlCount = 1 To adX.Length

                        ZScore = (adX(vlCount - 1) - dAver) / dStDev
                        Pi_D = Analysis.NORMSINV(vlCount / vdPi)
                        Dim dProbability As Double = Analysis.NOSM(vlCount, adX.Length)

                        ' CNMT_Y receives the z-score, CNMT_Z the NORMSINV result for the rank,
                        ' and CNMT_XNOS the NOSM value for rank and n. The record is addressed by
                        ' the BelleliaRecID of the current sorted row.
                        vsSQL = "UPDATE CNMT SET CNMT_Y = " & ZScore.ToString & ", CNMT_Z = " & Pi_D.ToString _
                                & ", CNMT_XNOS = " & dProbability.ToString _
                                & " WHERE BelleliaRecID = " & vrsProb.Fields("BelleliaRecID").Value.ToString _
                                & IIf(pvbIsProPlus = True, " AND belleLiaProjectID = " & pviProjectID.ToString & " ", "")

                        goBelleliaRulesData.CurrentProject.Execute(vsSQL, RecordsetOptionEnum.dbSeeChanges)

                        ' This advances the sorted recordset in step with the rank, so the next
                        ' UPDATE targets the next value's record.
                        vrsProb.MoveNext()

                    Next

                End If

            End If

' Reached both by falling through and by the early GoTo, so both paths close the two recordsets
' before returning.
Exit_ProbabilityX:

            RecordsetClose(vrsProb)

            RecordsetClose(rsCNMT)

            Return adX

        Catch ex As Exception
            RecordsetClose(vrsProb)
            RecordsetClose(rsCNMT)
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Calculates and stores statistics for every row of the grouped query. prsAGBY names the
    ''' column that holds each row's group value. It returns True when the query is empty or an
    ''' exception is shown, and False after all rows are processed. Populate ignores the result.
    ''' </summary>
    Private Shared Function StatsCalcDistFnB(ByVal pvsCnmtSql As String, ByVal pvsCleaSql As String, _
                        Optional ByRef prsAGBY As String = Nothing) As Boolean

        Dim vrsCnmt As Recordset = Nothing
        Dim vrsAGBY As Recordset = Nothing

        Dim vsCnmtLocaDepth As String

        Dim vdSGV As Double = 0

        Dim vdN As Integer
        Dim vlCount As Integer
        Dim vlCalcCount As Integer = 0

        Dim vlCount2 As Integer = 0
        Dim vlProjectID As Integer

        Dim vsLocation As String
        Dim vsUnits As String = ""
        Dim vsAGBYVal As String
        Dim vsAGSC_Group As String
        Dim vsLanduse As String = ""
        Dim vsContam As String
        Dim vsCLEA_TTYP As String

        Dim vdSelectSGVUsed As String = ""

        Dim vdSW As Double
        Dim vSF As Double
        Dim vsRemark As String
        Dim vsMethod As String

        Dim vdPP01 As Double
        Dim vdPP05 As Double
        Dim vdUCL99 As Double
        Dim vdLCL99 As Double

        Dim vdUCL95 As Double
        Dim vdLCL95 As Double

        Dim vdT As Double
        Dim vtCrit As Double

        Dim vdKZero As Double
        Dim vdKCrit As Double
        Dim vdK As Double
        Dim vbuse_t_method As Boolean

        Dim vdP1 As Double

        Dim aiX() As Double

        Try

            ' True is set first, so an exception caught below leaves the function returning True.
            StatsCalcDistFnB = True

            ' Snapshots are static copies, so the UPDATEs and INSERTs run during the loop do not
            ' disturb the iteration order or the row count.
            vrsCnmt = goBelleliaRulesData.CurrentProject.OpenRecordset(pvsCnmtSql, RecordsetTypeEnum.dbOpenSnapshot)
            vrsAGBY = goBelleliaRulesData.CurrentProject.OpenRecordset(pvsCnmtSql, RecordsetTypeEnum.dbOpenSnapshot)

            ' With no grouped rows, the message is either stored in ErrorMessage for silent runs
            ' or shown to the user, and nothing is written to CDIST.
            If vrsCnmt.EOF = True Then
                RecordsetClose(vrsCnmt)
                RecordsetClose(vrsAGBY)
                If Settings.SuppressMessageBox = True Then
                    goBelleliaRulesData.ErrorMessage = "StatsCalcDist query found no data."
                Else
                    MsgBox("StatsCalcDist query found no data." & vbCrLf & "Have you provided Land Use information on either the " _
                    & GetTableCaption("CSET") & " table or the " & GetTableCaption("LOCA") & " and " _
                    & GetTableCaption("POINT") & " tables?", , "belleLia Contaminated Land Tool")
                End If

                StatsCalcDistFnB = True
                GoTo Exit_StatsCalcDist
            End If

            ' This fills RecordCount, which sets the loop bound. The loop runs by count, not by
            ' testing EOF.
            vrsCnmt.MoveLast()
            vrsCnmt.MoveFirst()

            vlCount2 = vrsCnmt.RecordCount

            For vlCount = 1 To vlCount2

                ' Everything is reset for each group. The limits and P1 start at -1 and the rest
                ' at 0, so a group without statistics writes neutral values. InsertRow and
                ' UpdateRow omit limits left at -1 and P1 at or below 0.
                vdSGV = 0
                vsUnits = ""
                vdSelectSGVUsed = ""
                vsLanduse = ""

                vdUCL95 = -1
                vdLCL95 = -1
                vdUCL99 = -1
                vdLCL99 = -1
                vdSW = 0
                vSF = 0
                vdP1 = -1
                vdT = 0
                vtCrit = 0
                vdKZero = 0
                vdKCrit = 0
                vbuse_t_method = False
                vdPP01 = 0
                vdPP05 = 0
                vdN = 0

                vsRemark = ""
                vsCnmtLocaDepth = ""

                ' vlProjectID receives belleLiaProjectID in a ProPlus database and 0 otherwise.
                If IsProPlusDatabase = True Then
                    ' In a ProPlus database, the project ID is passed to every helper below so
                    ' that their queries and writes stay within the row's project.
                    vlProjectID = vrsCnmt.Fields("belleLiaProjectID").Value
                Else
                    vlProjectID = 0
                End If

                'Get LDUS1 info from assigned land use value else get from LOCA table via CNMT LOCA_PTID
                If Len(Settings.LandUse) > 0 Then vsLanduse = Settings.LandUse Else vsLanduse = vrsCnmt.Fields("LOCA_LDUS1").Value.ToString

                vsLocation = vrsCnmt.Fields("HOLE_LOCA").Value.ToString

                vsContam = "" & vrsCnmt.Fields(s_METH_CNMT).Value.ToString

                ' Len of Nothing is 0, so when no group column is named, the group value is an
                ' empty string.
                If Len(prsAGBY) > 0 Then
                    vsAGBYVal = "" & vrsCnmt.Fields(prsAGBY).Value.ToString
                Else
                    vsAGBYVal = ""
                End If

                vsAGSC_Group = "" & vrsCnmt.Fields("AGSCH_Group").Value.ToString
                vsCLEA_TTYP = "" & vrsCnmt.Fields("CNMT_TTYP").Value.ToString

                vsUnits = "" & vrsCnmt.Fields("CNMT_UNIT").Value.ToString

                vsMethod = ""

                ' SGVL.SGV supplies the reference value that T0 and K0 compare the data against
                ' later, and it can also fill vdSelectSGVUsed and vsCnmtLocaDepth by reference.
                vdSGV = SGVL.SGV(IsProPlusDatabase, vlProjectID, vsContam, vsLanduse, vsCLEA_TTYP, _
                                 vsUnits, vdSelectSGVUsed, vsCnmtLocaDepth, _
                                 vrsCnmt.Fields(prsAGBY).Value.ToString)

                ' Eligibility is decided from the n column of the grouped row. For example, with
                ' limits 8 and 100, a group with n = 5 goes to the remark branch below.
                If CDbl(vrsCnmt.Fields("n").Value) >= Settings.MinimumPopulation And CDbl(vrsCnmt.Fields("n").Value) <= Settings.MaximumPopulation Then

                    vlCalcCount = vlCalcCount + 1

                    aiX = Analysis.LoadX(IsProPlusDatabase, vlProjectID, vsContam, vsLocation, vsAGBYVal, vsAGSC_Group, vsCLEA_TTYP, vsUnits)

                    ' ProbabilityX returns the values in ascending order. The max-minus-min tests
                    ' below depend on that, because they read aiX(last) - aiX(0).
                    aiX = ProbabilityX(IsProPlusDatabase, vlProjectID, vsContam, vsLocation, vsAGBYVal, vsAGSC_Group, vsCLEA_TTYP, vsUnits)

                    ' The sample size is taken from the array actually loaded. An empty array from
                    ' ProbabilityX gives 0, and then no normality test runs.
                    vdN = aiX.Length

                    ' On the first calculation pass, the normality tests choose the method. On
                    ' later passes, the method already stored in CDIST is reused and the tests
                    ' only set the normality flag.
                    If Settings.NumberOfCalculationsPerformed = 0 Then
                        ' Shapiro-Wilk applies for n from 3 to 50. With n = 10, W = 0.80 and a 5%
                        ' point of 0.84, W is at or below the point, so Chebychev is chosen. With
                        ' W = 0.90 it would be t.
                        If vdN >= 3 And vdN <= 50 Then
                            vdSW = Analysis.ShapiroWilk(aiX)
                            vdPP01 = Analysis.dPP01V(vdN)
                            vdPP05 = Analysis.dPP05V(vdN)

                            If vdSW <= vdPP05 Then
                                vsMethod = METHOD_CHEBYCHEV
                            Else
                                vbuse_t_method = True
                                vsMethod = METHOD_T
                            End If
                        End If

                        ' Shapiro-Francia applies for n from 5 to 5000, so it also runs for n from
                        ' 5 to 50. There, SF and the Shapiro-Francia 5% point replace the stored
                        ' PP05, but only n above 50 lets SF choose the method.
                        If vdN >= 5 And vdN <= 5000 Then
                            vSF = Analysis.ShapiroFrancia(aiX)
                            ' A near-zero range means the sample is effectively constant. The test
                            ' is skipped, PP05 is stored as 0, and groups above 50 fall to
                            ' Chebychev.
                            If aiX(aiX.Length - 1) - aiX(0) < 0.0000000000000000001 Then
                                vsRemark = "Max(x) - Min(x) close to zero"
                                vdPP05 = 0
                                If vdN > 50 Then vsMethod = METHOD_CHEBYCHEV
                            Else
                                vdPP05 = Analysis.ShapiroFranciaPercentagePoints05(vdN, vSF)
                                If vdN > 50 Then
                                    If vSF <= vdPP05 Then
                                        vsMethod = METHOD_CHEBYCHEV
                                    Else
                                        ' For n above 50, an SF above its 5% point selects the t
                                        ' calculations through the flag alone; vsMethod is not
                                        ' assigned in this branch.
                                        vbuse_t_method = True
                                    End If
                                End If
                            End If
                        End If

                        ' If n is such that we compute confidence intervals based on the t approach then use it. 
                        If vbuse_t_method Then ' Normal data set
                            vdLCL95 = Analysis.LCL95(aiX)
                            vdLCL99 = Analysis.LCL99(aiX)
                            vdUCL95 = Analysis.UCL95(aiX)
                            vdUCL99 = Analysis.UCL99(aiX)

                            vdT = Analysis.T0(aiX, vdSGV)
                            ' P1 is the one-sample t result for t0 against the reference value,
                            ' with n - 1 degrees of freedom.
                            vdP1 = Analysis.OneSampleTAlpha(vdT, vdN - 1)
                            vtCrit = Analysis.CriticalValue05(vdN)
                        Else
                            vdLCL95 = Analysis.ChebychevLCL95(aiX)
                            vdLCL99 = Analysis.ChebychevLCL99(aiX)
                            vdUCL95 = Analysis.ChebychevUCL95(aiX)
                            vdUCL99 = Analysis.ChebychevUCL99(aiX)

                            ' K0 measures the data against the reference value. The negated K0
                            ' goes to ChebychevAlpha, and P1 is one minus that result, so P1 is on
                            ' the same footing as the t branch's P1.
                            vdKZero = Analysis.K0(aiX, vdSGV)
                            ' We need to be consistent with Chebychev method.
                            vdK = Analysis.ChebychevAlpha(-vdKZero)

                            vdP1 = 1 - vdK
                            vdKCrit = Analysis.ChebychevK(5)
                        End If
                    Else

                        ' On later passes, the method is read from CDIST under the same key. If
                        ' there is no row, t is used; if the value is null, the empty text falls
                        ' to Case Else, which is also t.
                        vsMethod = Method(IsProPlusDatabase, vlProjectID, vsContam, vsLocation, vsAGBYVal, vsAGSC_Group, vsCLEA_TTYP, vsUnits)

                        Select Case vsMethod
                            Case METHOD_CHEBYCHEV
                                vdLCL95 = Analysis.ChebychevLCL95(aiX)
                                vdLCL99 = Analysis.ChebychevLCL99(aiX)
                                vdUCL95 = Analysis.ChebychevUCL95(aiX)
                                vdUCL99 = Analysis.ChebychevUCL99(aiX)

                                vdKZero = Analysis.K0(aiX, vdSGV)
                                ' We need to be consistent with Chebychev method.
                                vdK = Analysis.ChebychevAlpha(-vdKZero)

                                vdP1 = 1 - vdK
                                vdKCrit = Analysis.ChebychevK(5)
                            Case Else
                                vdLCL95 = Analysis.LCL95(aiX)
                                vdLCL99 = Analysis.LCL99(aiX)
                                vdUCL95 = Analysis.UCL95(aiX)
                                vdUCL99 = Analysis.UCL99(aiX)

                                vdT = Analysis.T0(aiX, vdSGV)
                                vdP1 = Analysis.OneSampleTAlpha(vdT, vdN - 1)
                                vtCrit = Analysis.CriticalValue05(vdN)
                        End Select

                        ' The tests are recomputed here only to set the normality flag that is
                        ' stored as IsNormal; they do not change the stored method.
                        If vdN >= 3 And vdN <= 50 Then
                            vdSW = Analysis.ShapiroWilk(aiX)
                            vdPP01 = Analysis.dPP01V(vdN)
                            vdPP05 = Analysis.dPP05V(vdN)
                            If vdSW > vdPP05 Then vbuse_t_method = True
                        End If

                        If vdN >= 5 And vdN <= 5000 Then
                            vSF = Analysis.ShapiroFrancia(aiX)
                            ' A constant sample is recorded with a PP05 of 1 on this pass, and the
                            ' normality flag is left unchanged.
                            If aiX(aiX.Length - 1) - aiX(0) < 0.0000000000000000001 Then
                                vsRemark = "Max(x) - Min(x) close to zero"
                                vdPP05 = 1
                            Else
                                vdPP05 = Analysis.ShapiroFranciaPercentagePoints05(vdN, vSF)
                                If (vdN > 50) Then
                                    If vSF > vdPP05 Then vbuse_t_method = True
                                End If
                            End If
                        End If

                    End If

                Else

                    ' Out-of-range groups are still counted and written. Their statistics keep the
                    ' reset values, and a remark such as "Stats not calculated, n < 8." records
                    ' why.
                    vlCalcCount = vlCalcCount + 1

                    If CDbl(vrsCnmt.Fields("n").Value) < Settings.MinimumPopulation Then
                        vsRemark = "Stats not calculated, n < " & Settings.MinimumPopulation & "."
                    Else
                        vsRemark = "Stats not calculated, n > " & Settings.MaximumPopulation & "."
                    End If

                End If

                ' NaN or infinite values would otherwise be concatenated into the SQL as
                ' non-numeric text, so they are stored as 0.
                If Double.IsNaN(vdSW) Or Double.IsInfinity(vdSW) Then vdSW = 0

                If Double.IsNaN(vSF) Or Double.IsInfinity(vSF) Then vSF = 0

                If Double.IsNaN(vdT) Or Double.IsInfinity(vdT) Then vdT = 0

                ' The normality flag is written to IsNormal. The row key is the same seven values
                ' used by Exists, Method and UpdateRow.
                Update(IsProPlusDatabase, vlProjectID, vsContam, vsLocation, vsAGBYVal, vsAGSC_Group, _
                              vsCLEA_TTYP, vsUnits, vdSW, vSF, vdN, vdPP01, vdUCL99, vdLCL99, _
                              vdPP05, vdUCL95, vdLCL95, vdT, vtCrit, vdKZero, vdKCrit, vdP1, vbuse_t_method, vsMethod, vsRemark)

                ' This advances to the next group. The For bound, not EOF, ends the loop.
                vrsCnmt.MoveNext()

            Next

            RecordsetClose(vrsCnmt)
            RecordsetClose(vrsAGBY)

            ' False marks a pass that completed without exception.
            StatsCalcDistFnB = False

        Catch ex As Exception
            RecordsetClose(vrsCnmt)
            RecordsetClose(vrsAGBY)
            MessageBox.Show("Error in StatsCalcDistFnB: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

' Reached by GoTo only from the empty-query case, with the result still True.
Exit_StatsCalcDist:

    End Function

    ''' <summary>
    ''' Insert or update by key. Exists and UpdateRow must use the same key columns, or a row that
    ''' Exists finds would not be updated.
    ''' </summary>
    Private Shared Sub Update(pvbIsProPlus As Boolean, pviProjectID As Integer, ByVal pvsContaminant As String, _
           ByVal pvsLocation As String, ByVal pvsGroupBy As String, _
           ByVal pvsChemGroup As String, ByVal pvsType As String, _
           ByVal pvsUnits As String, ByVal pvdW As Double, ByVal pvdSF As Double, _
           ByVal pviSampleSize As Integer, ByVal pvdPP01 As Double, ByVal pvdUCL99 As Double, _
           ByVal pvdLCL99 As Double, ByVal pvdPP05 As Double, ByVal pvdUCL95 As Double, _
           ByVal pvdLCL95 As Double, ByVal pvdTZero As Double, ByVal pvdTCrit As Double, _
           ByVal pvdKZero As Double, ByVal pvdKCrit As Double, ByVal pvdP1 As Double, _
           ByVal pvbIsNormal As Boolean, ByVal pvsMethod As String, ByVal pvsRemark As String)

        Try

            If Exists(pvbIsProPlus, pviProjectID, pvsContaminant, pvsLocation, pvsGroupBy, pvsChemGroup, pvsType, pvsUnits) Then
                UpdateRow(pvbIsProPlus, pviProjectID, pvsContaminant, pvsLocation, pvsGroupBy, pvsChemGroup, pvsType, pvsUnits, pvdW, _
                 pvdSF, pviSampleSize, pvdPP01, pvdUCL99, pvdLCL99, pvdPP05, _
                 pvdUCL95, pvdLCL95, pvdTZero, pvdTCrit, pvdKZero, pvdKCrit, _
                 pvdP1, pvbIsNormal, pvsMethod, pvsRemark)
            Else
                InsertRow(pvbIsProPlus, pviProjectID, pvsContaminant, pvsLocation, pvsGroupBy, pvsChemGroup, pvsType, pvsUnits, pvdW, _
                 pvdSF, pviSampleSize, pvdPP01, pvdUCL99, pvdLCL99, pvdPP05, _
                 pvdUCL95, pvdLCL95, pvdTZero, pvdTCrit, pvdKZero, pvdKCrit, _
                 pvdP1, pvbIsNormal, pvsMethod, pvsRemark)
            End If


        Catch ex As Exception
            Throw New Exception("Error in Distribution.Update:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the column list and the value list under identical conditions and in the same order,
    ''' so any change to one must be mirrored in the other. UCL99 and UCL95 are included only when
    ''' above 0, LCL99 and LCL95 only when not exactly -1, and P1 only when above 0.
    ''' </summary>
    Private Shared Sub InsertRow(pvbIsProPlus As Boolean, pviProjectID As Integer, ByVal pvsContaminant As String, _
           ByVal pvsLocation As String, ByVal pvsGroupBy As String, _
           ByVal pvsChemGroup As String, ByVal pvsType As String, _
           ByVal pvsUnits As String, ByVal pvdW As Double, ByVal pvdSF As Double, _
           ByVal pviSampleSize As Integer, ByVal pvdPP01 As Double, ByVal pvdUCL99 As Double, _
           ByVal pvdLCL99 As Double, ByVal pvdPP05 As Double, ByVal pvdUCL95 As Double, _
           ByVal pvdLCL95 As Double, ByVal pvdTZero As Double, ByVal pvdTCrit As Double, _
           ByVal pvdKZero As Double, ByVal pvdKCrit As Double, ByVal pvdP1 As Double, _
           ByVal pvbIsNormal As Boolean, ByVal pvsMethod As String, ByVal pvsRemark As String)

        Dim vsSQLLocal As String = ""

        Try

            'create a new row 
            vsSQLLocal = "INSERT INTO " & s_Table_CDIST & " ( " & IIf(pvbIsProPlus = True, "belleLiaProjectID,", "") & s_METH_CNMT & ",CLEA_LOCA" _
            & ",CLEA_GPBY,CLEA_CHGP,CLEA_TTYP,CNMT_UNIT" _
            & "," & s_W & "," & s_SHAPIRO_FRANCIA_W & "," & s_SampleSize & "," & s_PP01 _
            & "," & s_PP05 & ","

            ' The "If x = -1 Then Else" form appends only when the value is not -1. A lower limit
            ' of 0 or a negative value other than -1 is therefore still written, while an upper
            ' limit of 0 or below is dropped.
            If pvdUCL99 > 0 Then vsSQLLocal = vsSQLLocal & s_UCL99 & ","
            If pvdLCL99 = -1 Then Else vsSQLLocal = vsSQLLocal & s_LCL99 & ","
            If pvdUCL95 > 0 Then vsSQLLocal = vsSQLLocal & s_UCL95 & ","
            If pvdLCL95 = -1 Then Else vsSQLLocal = vsSQLLocal & s_LCL95 & ","

            vsSQLLocal = vsSQLLocal & s_T_Zero & ","
            vsSQLLocal = vsSQLLocal & s_T_Crit & ","
            vsSQLLocal = vsSQLLocal & s_K_Zero & ","
            vsSQLLocal = vsSQLLocal & s_K_Crit & ","

            If pvdP1 > 0 Then vsSQLLocal = vsSQLLocal & s_P1 & ","

            ' The key values are quoted through SqlText. W, SF, sample size, PP01 and PP05 follow
            ' unquoted, matching the column order above.
            vsSQLLocal = vsSQLLocal & s_IsNormal & "," & s_Method & ",Remark) VALUES ( " & IIf(pvbIsProPlus = True, (pviProjectID.ToString & ","), "") & "'" & SqlText(pvsContaminant) & "','" & SqlText(pvsLocation) _
            & "','" & SqlText(pvsGroupBy) & "','" & SqlText(pvsChemGroup) _
            & "','" & SqlText(pvsType) & "','" & SqlText(pvsUnits) & "'," & pvdW.ToString & "," & pvdSF.ToString _
            & "," & pviSampleSize.ToString & "," & pvdPP01.ToString _
            & "," & pvdPP05.ToString & ","

            If pvdUCL99 > 0 Then vsSQLLocal = vsSQLLocal & pvdUCL99.ToString & ","
            If pvdLCL99 = -1 Then Else vsSQLLocal = vsSQLLocal & pvdLCL99.ToString & ","
            If pvdUCL95 > 0 Then vsSQLLocal = vsSQLLocal & pvdUCL95.ToString & ","
            If pvdLCL95 = -1 Then Else vsSQLLocal = vsSQLLocal & pvdLCL95.ToString & ","

            vsSQLLocal = vsSQLLocal & pvdTZero.ToString & ","
            vsSQLLocal = vsSQLLocal & pvdTCrit.ToString & ","
            vsSQLLocal = vsSQLLocal & pvdKZero.ToString & ","
            vsSQLLocal = vsSQLLocal & pvdKCrit.ToString & ","
            ' P1 is stored as a percentage, so 0.034 is written as 3.4.
            If pvdP1 > 0 Then vsSQLLocal = vsSQLLocal & pvdP1 * 100 & ","

            ' The Boolean is written as True or False, which Access SQL reads as a boolean. The
            ' remark is trimmed before quoting.
            vsSQLLocal = vsSQLLocal & pvbIsNormal.ToString & ", '" & SqlText(pvsMethod) & "', '" & SqlText(pvsRemark.Trim) & "' )"

            goBelleliaRulesData.CurrentProject.Execute(vsSQLLocal, RecordsetOptionEnum.dbSeeChanges)

        Catch ex As Exception
            ' The failing SQL text is added to the message to help locate which value broke the
            ' statement.
            Throw New Exception("Error in Distribution.InsertRow:" & ex.Message & vbCrLf & " SQL: " & vsSQLLocal)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the statistics of an existing row. Columns skipped by the same sentinel rules as
    ''' InsertRow keep their previous values rather than being cleared. Method is not in the SET
    ''' list, so the method stored at insert time stays.
    ''' </summary>
    Private Shared Sub UpdateRow(pvbIsProPlus As Boolean, pviProjectID As Integer, ByVal pvsContaminant As String, _
           ByVal pvsLocation As String, ByVal pvsGroupBy As String, _
           ByVal pvsChemGroup As String, ByVal pvsType As String, _
           ByVal pvsUnits As String, ByVal pvdW As Double, ByVal pvdSF As Double, _
           ByVal pviSampleSize As Integer, ByVal pvdPP01 As Double, ByVal pvdUCL99 As Double, _
           ByVal pvdLCL99 As Double, ByVal pvdPP05 As Double, ByVal pvdUCL95 As Double, _
           ByVal pvdLCL95 As Double, ByVal pvdTZero As Double, ByVal pvdTCrit As Double, _
           ByVal pvdKZero As Double, ByVal pvdKCrit As Double, ByVal pvdP1 As Double, _
           ByVal pvbIsNormal As Boolean, ByVal pvsMethod As String, ByVal pvsRemark As String)

        Dim vsSQLLocal As String = ""

        Try
            vsSQLLocal = "UPDATE " & s_Table_CDIST & " SET " & s_W & " = " & pvdW.ToString & "," & s_SHAPIRO_FRANCIA_W & " = " & pvdSF.ToString _
            & "," & s_SampleSize & " = " & pviSampleSize.ToString & "," & s_PP01 _
            & " = " & pvdPP01.ToString _
            & "," & s_PP05 & " = " & pvdPP05.ToString & ","

            ' These are the same inclusion rules as InsertRow, including the -1 test on the lower
            ' limits and the percentage scaling of P1.
            If pvdUCL99 > 0 Then vsSQLLocal = vsSQLLocal & s_UCL99 & " = " & pvdUCL99.ToString & ","
            If pvdLCL99 = -1 Then Else vsSQLLocal = vsSQLLocal & s_LCL99 & " = " & pvdLCL99.ToString & ","
            If pvdUCL95 > 0 Then vsSQLLocal = vsSQLLocal & s_UCL95 & " = " & pvdUCL95.ToString & ","
            If pvdLCL95 = -1 Then Else vsSQLLocal = vsSQLLocal & s_LCL95 & " = " & pvdLCL95.ToString & ","

            vsSQLLocal = vsSQLLocal & s_T_Zero & " = " & pvdTZero.ToString & ","
            vsSQLLocal = vsSQLLocal & s_T_Crit & " = " & pvdTCrit.ToString & ","
            vsSQLLocal = vsSQLLocal & s_K_Crit & " = " & pvdKCrit.ToString & ","
            vsSQLLocal = vsSQLLocal & s_K_Zero & " = " & pvdKZero.ToString & ","

            If pvdP1 > 0 Then vsSQLLocal = vsSQLLocal & s_P1 & " = " & pvdP1 * 100 & ","

            ' The WHERE clause must match Exists exactly, including the project condition.
            ' Otherwise the update could miss the row that Exists reported.
            vsSQLLocal = vsSQLLocal & s_IsNormal & " = " & pvbIsNormal.ToString & ",Remark = '" _
            & SqlText(pvsRemark.Trim) & "' " & " WHERE " & s_METH_CNMT & " = '" & SqlText(pvsContaminant) & "' AND CLEA_LOCA = '" & SqlText(pvsLocation) _
            & "' AND CLEA_GPBY = '" & SqlText(pvsGroupBy) & "' AND CLEA_CHGP = '" & SqlText(pvsChemGroup) _
            & "' AND CLEA_TTYP = '" & SqlText(pvsType) & "' AND CNMT_UNIT = '" & SqlText(pvsUnits) & "'" & IIf(pvbIsProPlus = True, " AND belleLiaProjectID = " & pviProjectID.ToString & " ", "")

            ' If the key matches several rows, every one of them receives the same values.
            goBelleliaRulesData.CurrentProject.Execute(vsSQLLocal, RecordsetOptionEnum.dbSeeChanges)

        Catch ex As Exception
            ' As in InsertRow, the SQL text is added to the message so the failing statement can
            ' be seen.
            Throw New Exception("Error in Distribution.UpdateRow:" & ex.Message & vbCrLf & " SQL: " & vsSQLLocal)
        End Try
    End Sub

End Class
