' Reads threshold values from the SGVL table and checks the contaminant result rows in CNMT
' against them. SGV reads one SGVL row for a contaminant, land use, type and unit. When that row's
' condition flag is set, SGV picks its value from up to three comparison bands tested against the
' group-by value. CheckSGVMatch walks the CNMT rows, rewrites their derived result and flag
' columns, and compares each result with its matching SGVL value; it gathers the combinations with
' no SGVL row and, after a dialog, inserts bare SGVL rows for them. All text placed in SQL goes
' through SqlText before being quoted.
Imports DAO = Microsoft.Office.Interop.Access.Dao

Friend Class SGVL
    ''' <summary>
    ''' Both methods read fields through these constants, but the SELECT lists in SGV spell the same
    ''' names out literally, so renaming a column means changing both places.
    ''' </summary>
    Friend Const s_Table_SGVL As String = "SGVL"
    Friend Const s_SGVL_ItemKey As String = "ItemKey"
    Friend Const s_SGVL_TTYP As String = "SGVL_TTYP"
    Friend Const s_SGVL_LDUS As String = "SGVL_LDUS"
    Friend Const s_SGVL_UNIT As String = "SGVL_UNIT"
    Friend Const s_SGVL_SGV As String = "SGVL_SGV"
    Friend Const s_SGVL_NSGV As String = "SGVL_NSGV"
    Friend Const s_SGVL_REM As String = "SGVL_REM"
    Friend Const s_SGVL_MNTY As String = "SGVL_MNTY"
    Friend Const s_SGVL_COND As String = "SGVL_COND"
    Friend Const s_SGVL_SIGN1 As String = "SGVL_SIGN1"
    Friend Const s_SGVL_PH1 As String = "SGVL_PH1"
    Friend Const s_SGVL_SGV1 As String = "SGVL_SGV1"
    Friend Const s_SGVL_SIGN2 As String = "SGVL_SIGN2"
    Friend Const s_SGVL_PH2 As String = "SGVL_PH2"
    Friend Const s_SGVL_SGV2 As String = "SGVL_SGV2"
    Friend Const s_SGVL_SIGN3 As String = "SGVL_SIGN3"
    Friend Const s_SGVL_PH3 As String = "SGVL_PH3"
    Friend Const s_SGVL_SGV3 As String = "SGVL_SGV3"

    ''' <summary>
    ''' Holds all eighteen column constants above, in the order they are declared.
    ''' </summary>
    Friend Shared _Required_Columns() As String =
        {s_SGVL_ItemKey, s_SGVL_TTYP, s_SGVL_LDUS, s_SGVL_UNIT, s_SGVL_SGV, s_SGVL_NSGV, s_SGVL_REM, s_SGVL_MNTY,
         s_SGVL_COND, s_SGVL_SIGN1, s_SGVL_PH1, s_SGVL_SGV1, s_SGVL_SIGN2, s_SGVL_PH2, s_SGVL_SGV2, s_SGVL_SIGN3,
         s_SGVL_PH3, s_SGVL_SGV3}

    ''' <summary>
    ''' Doubles each apostrophe so a value can sit inside a single-quoted SQL literal, e.g. a'b
    ''' becomes a''b; callers write the surrounding quotes themselves.
    ''' </summary>
    Private Shared Function SqlText(ByVal pvsValue As String) As String
        Return Replace(pvsValue, "'", "''")
    End Function

    ''' <summary>
    ''' Matches on contaminant, land use, type and unit, plus the project ID when pvbIsProPlus is
    ''' True. prsMeanType and prsREM are written only when a row is found; otherwise they keep what
    ''' the caller passed in, and the result is 0.
    ''' </summary>
    Friend Shared Function SGV(ByVal pvbIsProPlus As Boolean, ByVal pviProjectID As Integer, ByVal pvsContaminant As String, ByVal pvsLandUse As String, ByVal pvsType As String, ByVal pvsUnit As String, ByRef prsMeanType As String, ByRef prsREM As String, ByVal prsAGBY As String) As Double
        'returns SGV, MeanType (via ByRef), REM (Via ByRef)
        Dim lrs As DAO.Recordset = Nothing
        Try
            Dim lbCond As Boolean
            Dim lsSign1, lsSign2, lsSign3 As String
            lsSign1 = ""
            lsSign2 = ""
            lsSign3 = ""
            ' The bands are read against the pH of the group, which is its group-by value.
            Dim ldVal As Double = Val(prsAGBY)
            Dim ldPH1, ldPH2, ldPH3, ldSGV1, ldSGV2, ldSGV3 As Double
            Dim ldSGV As Double
            Dim ldNSGV As Double
            Dim sSQL As String
            ' No ORDER BY, so if several rows share these keys, which one is read first is not
            ' fixed; only that first row is used.
            sSQL = "SELECT ItemKey, SGVL_TTYP, SGVL_LDUS, SGVL_SGV, SGVL_NSGV, SGVL_UNIT, SGVL_REM, SGVL_MNTY, SGVL_COND, SGVL_SIGN1, SGVL_PH1, SGVL_SGV1, SGVL_SIGN2, SGVL_PH2, SGVL_SGV2, SGVL_SIGN3, SGVL_PH3, SGVL_SGV3 FROM SGVL WHERE (ItemKey= '" & SqlText(pvsContaminant) & "') AND (SGVL_LDUS = '" & SqlText(pvsLandUse) & "') AND (SGVL_TTYP = '" & SqlText(pvsType) & "') AND (SGVL_UNIT = '" & SqlText(pvsUnit) & "')" & IIf(pvbIsProPlus, " AND belleLiaProjectID = " & pviProjectID.ToString & " ", "")
            lrs = CommonProcedures.goBelleliaRulesData.CurrentProject.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenSnapshot)
            If Not lrs.EOF Then
                ' IIf returns Nothing for a null field, and Nothing converts to 0 for a Double, so
                ' every null numeric column below reads as 0.
                ldSGV = IIf(Not IsDBNull(lrs.Fields(s_SGVL_SGV).Value), lrs.Fields(s_SGVL_SGV).Value, Nothing)
                lbCond = lrs.Fields(s_SGVL_COND).Value
                ' Prefixing "" keeps the sign text a String; a null sign becomes an empty string
                ' and matches none of the Case branches, so that band is skipped.
                lsSign1 = "" & lrs.Fields(s_SGVL_SIGN1).Value.ToString
                lsSign2 = "" & lrs.Fields(s_SGVL_SIGN2).Value.ToString
                lsSign3 = "" & lrs.Fields(s_SGVL_SIGN3).Value.ToString
                ldPH1 = IIf(Not IsDBNull(lrs.Fields(s_SGVL_PH1).Value), lrs.Fields(s_SGVL_PH1).Value, Nothing)
                ldPH2 = IIf(Not IsDBNull(lrs.Fields(s_SGVL_PH2).Value), lrs.Fields(s_SGVL_PH2).Value, Nothing)
                ldPH3 = IIf(Not IsDBNull(lrs.Fields(s_SGVL_PH3).Value), lrs.Fields(s_SGVL_PH3).Value, Nothing)
                ldSGV1 = IIf(Not IsDBNull(lrs.Fields(s_SGVL_SGV1).Value), lrs.Fields(s_SGVL_SGV1).Value, Nothing)
                ldSGV2 = IIf(Not IsDBNull(lrs.Fields(s_SGVL_SGV2).Value), lrs.Fields(s_SGVL_SGV2).Value, Nothing)
                ldSGV3 = IIf(Not IsDBNull(lrs.Fields(s_SGVL_SGV3).Value), lrs.Fields(s_SGVL_SGV3).Value, Nothing)
                ldNSGV = IIf(Not IsDBNull(lrs.Fields(s_SGVL_NSGV).Value), lrs.Fields(s_SGVL_NSGV).Value, Nothing)
                prsMeanType = lrs.Fields(s_SGVL_MNTY).Value.ToString
                prsREM = "" & lrs.Fields(s_SGVL_REM).Value.ToString
            End If
            'now we have variables, check if PH pH constrained (if our cond field is true)

            If lbCond Then
                ' This reset guarantees that band 1 is always tested; a band whose value is 0
                ' leaves ldSGV at 0, so the next band is still tried.
                ldSGV = 0
                If ldSGV = 0 Then
                    Select Case lsSign1
                        Case "<"
                            If ldVal < ldPH1 Then ldSGV = ldSGV1
                        Case ">"
                            If ldVal > ldPH1 Then ldSGV = ldSGV1
                        Case "<="
                            If ldVal <= ldPH1 Then ldSGV = ldSGV1
                        Case ">="
                            If ldVal >= ldPH1 Then ldSGV = ldSGV1
                        Case "="
                            If ldVal = ldPH1 Then ldSGV = ldSGV1
                        Case "<>"
                            If ldVal <> ldPH1 Then ldSGV = ldSGV1
                    End Select
                End If
                ' Bands 2 and 3 are tested only while no earlier band has set a non-zero value. If
                ' no band matches, the function returns 0.
                If ldSGV = 0 Then
                    Select Case lsSign2
                        Case "<"
                            If ldVal < ldPH2 Then ldSGV = ldSGV2
                        Case ">"
                            If ldVal > ldPH2 Then ldSGV = ldSGV2
                        Case "<="
                            If ldVal <= ldPH2 Then ldSGV = ldSGV2
                        Case ">="
                            If ldVal >= ldPH2 Then ldSGV = ldSGV2
                        Case "="
                            If ldVal = ldPH2 Then ldSGV = ldSGV2
                        Case "<>"
                            If ldVal <> ldPH2 Then ldSGV = ldSGV2
                    End Select
                End If
                If ldSGV = 0 Then
                    Select Case lsSign3
                        Case "<"
                            If ldVal < ldPH3 Then ldSGV = ldSGV3
                        Case ">"
                            If ldVal > ldPH3 Then ldSGV = ldSGV3
                        Case "<="
                            If ldVal <= ldPH3 Then ldSGV = ldSGV3
                        Case ">="
                            If ldVal >= ldPH3 Then ldSGV = ldSGV3
                        Case "="
                            If ldVal = ldPH3 Then ldSGV = ldSGV3
                        Case "<>"
                            If ldVal <> ldPH3 Then ldSGV = ldSGV3
                    End Select
                End If
            End If

            ' The recordset is closed on both the normal and the error path so the snapshot is not
            ' left open.
            CommonProcedures.RecordsetClose(lrs)
            SGV = ldSGV

        Catch ex As Exception
            CommonProcedures.RecordsetClose(lrs)
            ' The caller receives only a new exception carrying the prefixed message text.
            Throw New Exception("Error in SGV:" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Fills derived columns on every CNMT row, flags exceedances and collects
    ''' contaminant/type/unit combinations with no SGVL row. Any error shows a message and the
    ''' function returns False.
    ''' </summary>
    Friend Shared Function CheckSGVMatch() As Boolean
        Dim lbOK As Boolean
        Dim ldNDF As Double
        Dim lrs, lrsSGV As DAO.Recordset
        Dim lsListStr, lsLDUS, lsAGSCH_Group, lsAGSCH_Desc, lsAGSCH_Order, lsSQL As String
        Dim laRows(,) As String
        Dim liRow As Integer
        Dim ldSGV As Double
        Dim lsLocation As String
        Dim lsThresholdOnList As String
        Dim lfrmThresholdMatch As frmThresholdMatch
        Dim lsDialogResult As DialogResult
        Dim liProjectID As Integer
        Try
            lbOK = True
            ldNDF = 0.0#
            lrs = Nothing
            ldSGV = 0.0#
            lsLDUS = ""
            lsListStr = ""
            laRows = Nothing
            lsThresholdOnList = ""
            liRow = 0
            lsLocation = ""
            lrsSGV = Nothing
            lsAGSCH_Group = ""
            CheckSGVMatch = True
            ' The counters and collections are reset before the loop; laRows stays Nothing until
            ' the first CNMT row is found.
            QUANELIN.Contaminant.ClearData()
            ' With a work-setting land use, the query carries it as a constant LOCA_LDUS1 column
            ' and prefixes the CNMT columns. The project ID column is selected only for the
            ' multi-project database shape.
            If Len(CommonProcedures.Settings.LandUse) > 0 Then ' if we have a "work setting" land use, use it when data is imported
                lsSQL = "SELECT " & If(CommonProcedures.IsProPlusDatabase, "CNMT.belleLiaProjectID, ", "") & "CNMT.PointID, CNMT.ItemKey, CNMT_TTYP, Depth, CNMT_RESL, CNMT_RESD, CLEA_SGV," &
                    " CNMT_EXCD, CNMT_EXCDN, CNMT_OUTR, CNMT_OUTRN, CNMT_SGVM, CNMT_UNIT, CNMT_EXNDT, '' As CLEA_GPBY," &
                    " '' As HOLE_LOCA, '" & SqlText(CommonProcedures.Settings.LandUse) & "' As LOCA_LDUS1, AGSCH_Group,AGSCH_Desc,AGSCHGP_Order,CNMT.CLTX" &
                    " FROM CNMT"
            Else
                lsSQL = "SELECT " & If(CommonProcedures.IsProPlusDatabase, "belleLiaProjectID, ", "") & "PointID, ItemKey, CNMT_TTYP, Depth, CNMT_RESL, CNMT_RESD, CLEA_SGV, CNMT_EXCD, CNMT_EXCDN," &
                    " CNMT_OUTR, CNMT_OUTRN, CNMT_SGVM, CNMT_UNIT, CNMT_EXNDT, '' As CLEA_GPBY, AGSCH_Group,AGSCH_Desc,AGSCHGP_Order,CLTX FROM CNMT"
            End If
            ' A dynaset with dbSeeChanges is needed because every row is edited and updated in
            ' place inside the loop.
            lrs = CommonProcedures.goBelleliaRulesData.CurrentProject.OpenRecordset(lsSQL, DAO.RecordsetTypeEnum.dbOpenDynaset, DAO.RecordsetOptionEnum.dbSeeChanges)
            If Not lrs.EOF Then
                ' Column 0 of laRows is left empty and missing combinations are stored from index
                ' 1. Index 0 holds the display text, then contaminant, type, unit, location, land
                ' use and project ID.
                ReDim laRows(6, 0)
                Do While Not lrs.EOF
                    'Check on the SGVL table; insert a needed row via laRows if needed for msg to user
                    'CNMT row needs:  pointID, landuse, contaminant, type, and unit. Look "backwards" to get the landuse
                    lsLocation = Point.LookupLOCA(lrs.Fields("PointID").Value.ToString)
                    If Len(CommonProcedures.Settings.LandUse) > 0 Then ' if we have a "work setting" land use, use it when data is imported
                        lsLDUS = CommonProcedures.Settings.LandUse
                    Else
                        lsLDUS = LandUse.LookupLDUS1(lsLocation)
                    End If
                    If CommonProcedures.IsProPlusDatabase Then
                        liProjectID = lrs.Fields("belleLiaProjectID").Value
                    Else
                        liProjectID = 0
                    End If
                    ' Edit must precede the field writes below, and Update at the end of the loop
                    ' commits them before MoveNext.
                    lrs.Edit()
                    lsAGSCH_Group = AGS.AgsChemicalGroup(lrs.Fields(s_SGVL_ItemKey).Value.ToString)
                    lrs.Fields("AGSCH_Group").Value = lsAGSCH_Group
                    lsAGSCH_Desc = AGS.AgsChemicalDesc(lrs.Fields(s_SGVL_ItemKey).Value.ToString)
                    lrs.Fields("AGSCH_Desc").Value = lsAGSCH_Desc
                    lsAGSCH_Order = AGS.AgsChemicalGroupOrder(lsAGSCH_Group)
                    lrs.Fields("AGSCHGP_Order").Value = lsAGSCH_Order
                    ' CNMT_RESD is derived from CNMT_RESL. A null or non-numeric result clears it,
                    ' and CLTX is set True whenever the result is null, unusable or works out to
                    ' 0.
                    If IsDBNull(lrs.Fields("CNMT_RESL").Value) Then
                        lrs.Fields("CNMT_RESD").Value = Nothing
                        lrs.Fields("CLTX").Value = True
                    Else
                        If IsNumeric(lrs.Fields("CNMT_RESL").Value) Then
                            lrs.Fields("CNMT_RESD").Value = lrs.Fields("CNMT_RESL").Value
                            If CDbl(lrs.Fields("CNMT_RESD").Value) = 0.0# Then
                                lrs.Fields("CLTX").Value = True
                            End If
                        Else
                            ' Only a "<" prefix followed by a number is treated as a below-limit
                            ' value. E.g. "<0.5" stores 0.5, while "<" alone or "<abc" clears the
                            ' result.
                            If Len(lrs.Fields("CNMT_RESL").Value.ToString) > 1 Then
                                If lrs.Fields("CNMT_RESL").Value.ToString.Substring(0, 1) = "<" And IsNumeric(Trim(Mid(lrs.Fields("CNMT_RESL").Value.ToString, 2))) Then
                                    lrs.Fields("CNMT_RESD").Value = Trim(Mid(lrs.Fields("CNMT_RESL").Value.ToString, 2))
                                    If CommonProcedures.Settings.HasNdtPercent = True Then
                                        ' With percent substitution on, a positive project- or
                                        ' group-specific factor wins; otherwise the global
                                        ' NonDetectFactor is used. E.g. 0.5 with a factor of 0.5
                                        ' gives 0.25. With percent substitution off, the stripped
                                        ' value is kept unchanged.
                                        ldNDF = NonDetect.SubstitutePercent(CommonProcedures.IsProPlusDatabase, liProjectID, lrs.Fields(s_SGVL_ItemKey).Value.ToString, lsLocation, lrs.Fields("CLEA_GPBY").Value.ToString, lsAGSCH_Group, lrs.Fields("CNMT_TTYP").Value.ToString, lrs.Fields("CNMT_UNIT").Value.ToString)
                                        If ldNDF > 0 Then
                                            lrs.Fields("CNMT_RESD").Value = CDbl(lrs.Fields("CNMT_RESD").Value) * ldNDF
                                        Else
                                            lrs.Fields("CNMT_RESD").Value = CDbl(lrs.Fields("CNMT_RESD").Value) * CommonProcedures.Settings.NonDetectFactor
                                        End If
                                    End If
                                    ' CNMT_EXNDT is set if either the global setting or the
                                    ' per-contaminant rule asks for it; neither branch ever sets
                                    ' it False.
                                    If CommonProcedures.Settings.ExcludeNonDetects = True Then
                                        lrs.Fields("CNMT_EXNDT").Value = True
                                    End If
                                    If NonDetect.ExcludeNonDetects(CommonProcedures.IsProPlusDatabase, liProjectID, lrs.Fields(s_SGVL_ItemKey).Value.ToString, lsLocation, lrs.Fields("CLEA_GPBY").Value.ToString, lsAGSCH_Group, lrs.Fields("CNMT_TTYP").Value.ToString, lrs.Fields("CNMT_UNIT").Value.ToString) Then
                                        lrs.Fields("CNMT_EXNDT").Value = True
                                    End If
                                    If CDbl(lrs.Fields("CNMT_RESD").Value) = 0.0# Then lrs.Fields("CLTX").Value = True
                                Else
                                    lrs.Fields("CNMT_RESD").Value = Nothing
                                    lrs.Fields("CLTX").Value = True
                                End If
                            Else
                                lrs.Fields("CNMT_RESD").Value = Nothing
                                lrs.Fields("CLTX").Value = True
                            End If
                        End If
                    End If
                    ' The same four keys as in SGV, but here the land use comes from settings or
                    ' the location. Only existence and SGVL_SGV are needed.
                    lsSQL = "SELECT SGVL_SGV FROM SGVL WHERE (ItemKey = '" & SqlText(lrs.Fields(s_SGVL_ItemKey).Value.ToString) & "') AND (SGVL_LDUS = '" & SqlText(lsLDUS) & "') AND (SGVL_TTYP = '" & SqlText(lrs.Fields("CNMT_TTYP").Value.ToString) & "') AND (SGVL_UNIT = '" & SqlText(lrs.Fields("CNMT_UNIT").Value.ToString) & "')" & IIf(CommonProcedures.IsProPlusDatabase, " AND belleLiaProjectID = " & liProjectID.ToString & " ", "")
                    lrsSGV = CommonProcedures.goBelleliaRulesData.CurrentProject.OpenRecordset(lsSQL, DAO.RecordsetTypeEnum.dbOpenSnapshot)
                    If lrsSGV.EOF Then
                        ' The display text includes the location, so one contaminant/type/unit
                        ' appears once per location that lacks a threshold.
                        lsListStr = lrs.Fields(s_SGVL_ItemKey).Value.ToString & ", " & lrs.Fields("CNMT_TTYP").Value.ToString & ", " & lrs.Fields("CNMT_UNIT").Value.ToString & ", " & lsLocation
                        lsThresholdOnList = Nothing
                        ' This is a linear scan over all entries collected so far, to avoid
                        ' listing the same combination twice; the empty index-0 slot never equals
                        ' the text, which always contains commas.
                        For liRow = LBound(laRows, 2) To UBound(laRows, 2)
                            If laRows(0, liRow) = lsListStr Then
                                lsThresholdOnList = "M" ' signal that a match was found
                            End If
                        Next liRow
                        If lsThresholdOnList <> "M" Then ' append array
                            ReDim Preserve laRows(6, UBound(laRows, 2) + 1)
                            laRows(0, UBound(laRows, 2)) = lsListStr
                            laRows(1, UBound(laRows, 2)) = lrs.Fields(s_SGVL_ItemKey).Value.ToString
                            laRows(2, UBound(laRows, 2)) = lrs.Fields("CNMT_TTYP").Value.ToString
                            laRows(3, UBound(laRows, 2)) = lrs.Fields("CNMT_UNIT").Value.ToString
                            laRows(4, UBound(laRows, 2)) = lsLocation
                            laRows(5, UBound(laRows, 2)) = lsLDUS
                            laRows(6, UBound(laRows, 2)) = liProjectID.ToString
                        End If
                        lrs.Fields("CNMT_SGVM").Value = False
                    Else
                        ' A matching SGVL row still leaves CNMT_SGVM False when the derived result
                        ' is null, since there is nothing to compare.
                        If IsDBNull(lrs.Fields("CNMT_RESD").Value) Then
                            lrs.Fields("CNMT_SGVM").Value = False
                        Else
                            lrs.Fields("CNMT_SGVM").Value = True
                            ' CNMT_EXCD is only ever set True here, and only when the result is
                            ' strictly greater; a result equal to the threshold does not set it.
                            lrs.Fields("CLEA_SGV").Value = CDbl(lrsSGV.Fields(s_SGVL_SGV).Value)
                            If CDbl(lrs.Fields("CNMT_RESD").Value) > CDbl(lrsSGV.Fields(s_SGVL_SGV).Value) Then
                                lrs.Fields("CNMT_EXCD").Value = True
                            End If
                        End If
                    End If
                    ' The update is committed before the lookup recordset is closed and the cursor
                    ' moves on; the lookup is reopened for each row.
                    lrs.Update(DAO.UpdateCriteriaEnum.dbUpdateRegular, False)
                    lrs.MoveNext()
                    CommonProcedures.RecordsetClose(lrsSGV)
                Loop
                ' An upper bound above 0 means at least one missing combination was collected,
                ' because index 0 is never filled.
                If (CommonProcedures.Settings.SuppressMessageBox = False) And UBound(laRows, 2) > 0 Then
                    ' The shared message array is zero-based, so entry n in laRows goes to slot
                    ' n-1.
                    ReDim CommonProcedures.gsThresholdMatchMessages(UBound(laRows, 2) - 1) ' Load the message parameters needed to display the form to choose the sample group values to insert into SGVL
                    For liRow = 1 To UBound(laRows, 2)
                        CommonProcedures.gsThresholdMatchMessages(liRow - 1) = laRows(0, liRow)
                    Next liRow
                    lfrmThresholdMatch = New frmThresholdMatch ' Create the instance of the form
                    ' Ignore closes everything and returns True without inserting. Any other
                    ' result falls through to the inserts, with Abort making the function return
                    ' False.
                    lsDialogResult = lfrmThresholdMatch.ShowDialog()
                    Select Case lsDialogResult
                        Case DialogResult.Abort
                            lbOK = False
                        Case DialogResult.OK
                            lbOK = True
                        Case DialogResult.Ignore
                            lbOK = True
                            lfrmThresholdMatch.Dispose()
                            CommonProcedures.RecordsetClose(lrs)
                            CheckSGVMatch = True
                            Exit Function
                    End Select
                    lfrmThresholdMatch.Dispose()
                    ' Several locations can share one land use, which produces identical INSERT
                    ' text; remembering each executed statement stops the same SGVL row from being
                    ' inserted twice.
                    Dim lsInserted As New List(Of String)
                    For liRow = 1 To UBound(laRows, 2)
                        ' The project ID is written unquoted as a number. Only the key columns are
                        ' filled, so the new rows carry no threshold values yet.
                        lsSQL = "INSERT INTO SGVL (" & IIf(CommonProcedures.IsProPlusDatabase, "belleLiaProjectID,", "") & "ItemKey, SGVL_TTYP, SGVL_UNIT, SGVL_LDUS) VALUES (" & IIf(CommonProcedures.IsProPlusDatabase, laRows(6, liRow) & ",", "") & "'" & SqlText(laRows(1, liRow)) & "','" & SqlText(laRows(2, liRow)) & "','" & SqlText(laRows(3, liRow)) & "','" & SqlText(laRows(5, liRow)) & "')"
                        If Not lsInserted.Contains(lsSQL) Then
                            CommonProcedures.goBelleliaRulesData.CurrentProject.Execute(lsSQL)
                            lsInserted.Add(lsSQL)
                        End If
                    Next

                    ' The grid is refreshed so that the inserted SGVL rows become visible.
                    CommonProcedures.goBelleliaRulesData.GridData.ForceRefresh()
                Else
                    lbOK = True
                End If
            Else
                lbOK = True
            End If

            CommonProcedures.RecordsetClose(lrs)
            CheckSGVMatch = lbOK

        Catch ex As Exception
            ' Closing both recordsets here covers a failure at any point in the loop; afterwards
            ' the error is shown to the user rather than thrown.
            CommonProcedures.RecordsetClose(lrsSGV)
            CommonProcedures.RecordsetClose(lrs)
            MessageBox.Show("Error in CheckSGVMatch: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
            CheckSGVMatch = False
        End Try
    End Function
End Class
