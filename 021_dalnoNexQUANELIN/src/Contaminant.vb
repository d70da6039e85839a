' Keeps the contaminant results table CNMT in step with its screening rows in CLEA and its
' sampling points in POINT, through DAO queries and updates run on
' goBelleliaRulesData.CurrentProject. MaxMinOutlier does the main work: for each result row it
' finds the matching CLEA row and sets the exceedance and outlier columns, then rolls those flags
' up into per-point flags on POINT. ClearData blanks the derived columns, and the Exclude and
' Include routines switch the exclusion flags. The check and count functions report problem rows
' or sizes. Most queries take pvbIsProPlus and pviProjectID, which add a project ID filter so that
' only one project's rows are read or changed.
Imports DAO = Microsoft.Office.Interop.Access.Dao
Imports dalnoNex.DAL.CommonProcedures
''' <summary>
''' Shared routines over the CNMT results table. Most write errors to
''' goBelleliaRulesData.ErrorMessage when SuppressMessageBox is set and show a message box
''' otherwise. A function that catches an error returns its type's default value.
''' </summary>
Friend Class Contaminant
    ''' <summary>
    ''' Table name used in captions and messages; the SQL strings below spell out CNMT directly
    ''' rather than using this constant.
    ''' </summary>
    Friend Const s_Table_CNMT As String = "CNMT"
    ''' <summary>
    ''' Column names in CNMT. s_CNMT_X maps to CNMT_XNOS, and the SAMP_ and SPEC_REF names have no
    ''' CNMT_ prefix.
    ''' </summary>
    Friend Const s_CNMT_PointID As String = "PointID"
    Friend Const s_CNMT_ItemKey As String = "ItemKey"
    Friend Const s_CNMT_Depth As String = "Depth"
    Friend Const s_CNMT_TTYP As String = "CNMT_TTYP"
    Friend Const s_CNMT_RESL As String = "CNMT_RESL"
    Friend Const s_CNMT_RESD As String = "CNMT_RESD"
    Friend Const s_CNMT_EXCD As String = "CNMT_EXCD"
    Friend Const s_CNMT_EXCDN As String = "CNMT_EXCDN"
    Friend Const s_CNMT_OUTR As String = "CNMT_OUTR"
    Friend Const s_CNMT_OUTRN As String = "CNMT_OUTRN"
    Friend Const s_CNMT_SGVM As String = "CNMT_SGVM"
    Friend Const s_CNMT_UNIT As String = "CNMT_UNIT"
    Friend Const s_CNMT_EXOUT As String = "CNMT_EXOUT"
    Friend Const s_CNMT_EXNDT As String = "CNMT_EXNDT"
    Friend Const s_CNMT_SAMP_Depth As String = "SAMP_Depth"
    Friend Const s_CNMT_SAMP_REF As String = "SAMP_REF"
    Friend Const s_CNMT_SAMP_TYPE As String = "SAMP_TYPE"
    Friend Const s_CNMT_SPEC_REF As String = "SPEC_REF"
    Friend Const s_CNMT_METH As String = "CNMT_METH"
    Friend Const s_CNMT_Y As String = "CNMT_Y"
    Friend Const s_CNMT_Z As String = "CNMT_Z"
    Friend Const s_CNMT_X As String = "CNMT_XNOS"
    ''' <summary>
    ''' Lists column names in a fixed order, including several that have no constant here: CLEA_SGV,
    ''' CLTX, AGSCH_Group, AGSCH_Desc and AGSCHGP_Order.
    ''' </summary>
    Friend Shared _Required_Columns As String() = {"PointID", "SAMP_Depth", "SAMP_REF", "SAMP_TYPE", "Depth", "SPEC_REF", "ItemKey", "CNMT_TTYP", "CNMT_METH", "CNMT_UNIT", "CNMT_RESL", "CNMT_RESD", "CLEA_SGV", "CNMT_EXCD", "CNMT_EXCDN", "CNMT_OUTR", "CNMT_SGVM", "CNMT_EXOUT", "CNMT_EXNDT", "CNMT_XNOS", "CNMT_Y", "CNMT_Z", "CLTX", "AGSCH_Group", "AGSCH_Desc", "AGSCHGP_Order"}
    ''' <summary>
    ''' The UPDATE has no WHERE clause, so it resets the derived columns on every CNMT row of every
    ''' project. Text columns become empty strings and CLEA_SGV becomes 0. CNMT_RESL, CNMT_EXOUT and
    ''' CNMT_EXNDT are not in the SET list, so they are left unchanged.
    ''' </summary>
    Friend Shared Sub ClearData()
        Try
            Dim SQL As String
            SQL = "UPDATE CNMT SET CNMT_RESD = '', CNMT_EXCD = '', CNMT_EXCDN = '', CNMT_OUTR = '', CNMT_OUTRN = '', CLEA_SGV = 0, CNMT_SGVM = '', CNMT_Y = '', CNMT_Z = '', CNMT_XNOS = '' "
            ' Execute runs the action query directly, with dbSeeChanges passed as its option; no
            ' recordset is opened.
            goBelleliaRulesData.CurrentProject.Execute(SQL, DAO.RecordsetOptionEnum.dbSeeChanges)
        Catch ex As Exception
            If Settings.SuppressMessageBox Then
                goBelleliaRulesData.ErrorMessage = "Error in Contaminant.ClearData: " & ex.Message
            Else
                MessageBox.Show("Error in Contaminant.ClearData: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when any row has CNMT_RESD = 0 and False when none does. The check runs
    ''' across all projects: pvbIsProPlus only adds belleLiaProjectID to the selected columns. Rows
    ''' with a Null result do not equal 0, so they are not reported. If an exception is caught,
    ''' the function returns False.
    ''' </summary>
    Friend Shared Function HasZeroResult(ByVal pvbIsProPlus As Boolean) As Boolean
        Try
            Dim List As New ArrayList
            Dim Message As String
            Dim rs As DAO.Recordset = Nothing
            Dim SQL As String
            ' With pvbIsProPlus set, the column list begins "belleLiaProjectID,PointID, ...";
            ' without it, it begins at PointID. The WHERE clause is the same either way.
            SQL = "SELECT " & IIf(pvbIsProPlus, "belleLiaProjectID,", "") & "PointID, SAMP_Depth, SAMP_REF, SAMP_TYPE, Depth, SPEC_REF, ItemKey, CNMT_TTYP, CNMT_METH, CNMT_UNIT from CNMT where CNMT_RESD = 0"
            rs = goBelleliaRulesData.CurrentProject.OpenRecordset(SQL, DAO.RecordsetTypeEnum.dbOpenSnapshot)
            ' An empty snapshot means no zero results. It is closed before returning False.
            If rs.EOF Then
                RecordsetClose(rs)
                Return False
            Else
                If Settings.SuppressMessageBox Then
                    ' In suppressed mode only one summary line is stored, and the rows are not
                    ' listed. The function still returns True further down.
                    goBelleliaRulesData.ErrorMessage = "Contaminant with Zero result exists in " & GetTableCaption(s_Table_CNMT) & " table"
                Else


                    ' Each zero-result row becomes one line built from the field captions and
                    ' values. The lines are gathered first and handed to the dialog afterwards.
                    Dim l_rs As DAO.Recordset = rs
                    While l_rs.EOF = False
                        ' The recordset carries belleLiaProjectID only when pvbIsProPlus was True.
                        ' IsProPlusDatabase must agree with it, or reading that field throws.
                        Message = "Test Result with 0 value found in " & GetTableCaption(s_Table_CNMT) & " table: " &
                                If(IsProPlusDatabase, GetFieldCaption(s_Table_CNMT, "belleLiaProjectID") & " = " & l_rs.Fields("belleLiaProjectID").Value.ToString & ", ", "") &
                                GetFieldCaption(s_Table_CNMT, s_CNMT_PointID) & " = " & l_rs.Fields(s_CNMT_PointID).Value.ToString & ", " &
                                GetFieldCaption(s_Table_CNMT, s_CNMT_SAMP_Depth) & " = " & l_rs.Fields(s_CNMT_SAMP_Depth).Value.ToString & ", " &
                                GetFieldCaption(s_Table_CNMT, s_CNMT_SAMP_REF) & " = " & l_rs.Fields(s_CNMT_SAMP_REF).Value.ToString & ", " &
                                GetFieldCaption(s_Table_CNMT, s_CNMT_SAMP_TYPE) & " = " & l_rs.Fields(s_CNMT_SAMP_TYPE).Value.ToString & ", " &
                                GetFieldCaption(s_Table_CNMT, s_CNMT_Depth) & " = " & l_rs.Fields(s_CNMT_Depth).Value.ToString & ", " &
                                GetFieldCaption(s_Table_CNMT, s_CNMT_SPEC_REF) & " = " & l_rs.Fields(s_CNMT_SPEC_REF).Value.ToString & ", " &
                                GetFieldCaption(s_Table_CNMT, s_CNMT_ItemKey) & " = " & l_rs.Fields(s_CNMT_ItemKey).Value.ToString & ", " &
                                GetFieldCaption(s_Table_CNMT, s_CNMT_TTYP) & " = " & l_rs.Fields(s_CNMT_TTYP).Value.ToString & ", " &
                                GetFieldCaption(s_Table_CNMT, s_CNMT_METH) & " = " & l_rs.Fields(s_CNMT_METH).Value.ToString & ", " &
                                GetFieldCaption(s_Table_CNMT, s_CNMT_UNIT) & " = " & l_rs.Fields(s_CNMT_UNIT).Value.ToString & "."
                        List.Add(Message)
                        l_rs.MoveNext()
                    End While
                    l_rs = Nothing
                    ' The dialog is modal, so the method waits here until the user closes it. It
                    ' is disposed right after that.
                    Dim m As New dalnoNex.Dialogs.frmMessages
                    m.Heading = "Zero Result"
                    For Each Message In List
                        m.Messages.Items.Add(Message)
                    Next
                    Dim result As DialogResult
                    result = m.ShowDialog()
                    m.Dispose()
                End If
            End If
            ' Both the suppressed and the dialog branch reach this point, so any zero row gives
            ' True.
            RecordsetClose(rs)
            Return True
        Catch ex As Exception
            If Settings.SuppressMessageBox Then
                goBelleliaRulesData.ErrorMessage = "Error in Contaminant.HasZeroResult: " & ex.Message
            Else
                MessageBox.Show("Error in Contaminant.HasZeroResult: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Collects the distinct ItemKey values in CNMT and looks each one up in the AGS_CHEMICALS
    ''' library table through LibraryTableDataGetFnB. It returns True only after showing a dialog
    ''' that has at least one entry. Every other path returns False, including an empty CNMT table
    ''' and a list with no entries.
    ''' </summary>
    Friend Shared Function IsMissingAGSChemicals() As Boolean
        Try
            Dim List As New ArrayList
            Dim Message As String
            Dim DescriptionCNMT As String
            Dim DescriptionAGS As String = ""
            Dim rs As DAO.Recordset = Nothing
            Dim SQL As String
            SQL = "SELECT DISTINCT ItemKey FROM CNMT"
            ' A snapshot is enough here, because the rows are only read.
            rs = goBelleliaRulesData.CurrentProject.OpenRecordset(SQL, DAO.RecordsetTypeEnum.dbOpenSnapshot, DAO.RecordsetOptionEnum.dbSeeChanges)
            If rs.EOF Then
                RecordsetClose(rs)
                Return False
            Else
                If Settings.SuppressMessageBox Then

                Else

                    Dim l_rs As DAO.Recordset = rs
                    While l_rs.EOF = False
                        ' DescriptionAGS is cleared before each lookup, so a description from the
                        ' previous key cannot carry over into this one.
                        DescriptionAGS = ""
                        ' l_rs and rs are the same recordset object. rs.Fields(0) therefore reads
                        ' the row that l_rs.MoveNext has reached.
                        DescriptionCNMT = rs.Fields(0).Value.ToString

                        ' A message is queued for this key whenever the library lookup returns
                        ' True.
                        If goBelleliaRulesData.LibraryTableDataGetFnB("AGS_CHEMICALS", DescriptionCNMT, "Description", DescriptionAGS) Then

                            Message = GetFieldCaption(s_Table_CNMT, s_CNMT_ItemKey) & "'" & rs.Fields(0).Value.ToString & _
                                      "' found in " & GetTableCaption(s_Table_CNMT) & " table and not in " & GetTableCaption("AGS_CHEMICALS") & " table."
                            List.Add(Message)
                        End If

                        l_rs.MoveNext()
                    End While
                    l_rs = Nothing
                    ' The recordset is closed before the dialog opens, so it is not held open
                    ' while the user reads the list.
                    RecordsetClose(rs)

                    If List.Count > 0 Then
                        Dim m As New dalnoNex.Dialogs.frmMessages
                        m.Heading = "Missing Contaminant"
                        For Each Message In List
                            m.Messages.Items.Add(Message)
                        Next
                        Dim result As DialogResult
                        result = m.ShowDialog()
                        m.Dispose()
                        Return True
                    End If
                End If
            End If
            Return False
        Catch ex As Exception
            If Settings.SuppressMessageBox Then
                goBelleliaRulesData.ErrorMessage = "Error in IsMissingAGSChemicals: " & ex.Message
            Else
                MessageBox.Show("Error in IsMissingAGSChemicals: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Marks every row whose CNMT_OUTR is Yes or Maybe as an excluded outlier (CNMT_EXOUT = -1, the
    ''' Access value for True). It also sets CNMT_XNOS, CNMT_Y and CNMT_Z to 0 on those rows. With
    ''' pvbIsProPlus True and project 7, the WHERE clause ends "AND belleLiaProjectID = 7".
    ''' </summary>
    Friend Shared Sub ExcludeOutliers(ByVal pvbIsProPlus As Boolean, ByVal pviProjectID As Integer)
        Try
            Dim SQL As String
            ' The parentheses around the OR are needed. Without them, AND binds first, so Yes rows
            ' from every project would also be updated.
            SQL = "UPDATE CNMT SET CNMT_EXOUT = -1, CNMT_XNOS = 0, CNMT_Y = 0, CNMT_Z = 0 " &
                " WHERE ( CNMT_OUTR = 'Yes' OR CNMT_OUTR = 'Maybe' )" & IIf(pvbIsProPlus, " AND belleLiaProjectID = " & pviProjectID.ToString & " ", "")
            goBelleliaRulesData.CurrentProject.Execute(SQL, DAO.RecordsetOptionEnum.dbSeeChanges)
        Catch ex As Exception
            If Settings.SuppressMessageBox Then
                goBelleliaRulesData.ErrorMessage = "Error in Contaminant.ExcludeOutliers: " & ex.Message
            Else
                MessageBox.Show("Error in Contaminant.ExcludeOutliers: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Clears CNMT_EXOUT on every row of the project, or of the whole table when pvbIsProPlus is
    ''' False, and not only on the outlier rows. CNMT_OUTR, CNMT_XNOS, CNMT_Y and CNMT_Z keep the
    ''' values ExcludeOutliers gave them.
    ''' </summary>
    Friend Shared Sub IncludeOutliers(ByVal pvbIsProPlus As Boolean, ByVal pviProjectID As Integer)
        Try
            Dim SQL As String
            SQL = "UPDATE CNMT SET CNMT_EXOUT = 0 " & IIf(pvbIsProPlus, " WHERE belleLiaProjectID = " & pviProjectID.ToString & " ", "")
            goBelleliaRulesData.CurrentProject.Execute(SQL, DAO.RecordsetOptionEnum.dbSeeChanges)
        Catch ex As Exception
            If Settings.SuppressMessageBox Then
                goBelleliaRulesData.ErrorMessage = "Error in Contaminant.IncludeOutliers: " & ex.Message
            Else
                MessageBox.Show("Error in Contaminant.IncludeOutliers: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Clears the non-detect exclusion flag CNMT_EXNDT, scoped in the same way as IncludeOutliers.
    ''' </summary>
    Friend Shared Sub IncludeNonDetects(ByVal pvbIsProPlus As Boolean, ByVal pviProjectID As Integer)
        Try
            Dim SQL As String
            SQL = "UPDATE CNMT SET CNMT_EXNDT = 0" & IIf(pvbIsProPlus, " WHERE belleLiaProjectID = " & pviProjectID.ToString & " ", "")
            goBelleliaRulesData.CurrentProject.Execute(SQL, DAO.RecordsetOptionEnum.dbSeeChanges)
        Catch ex As Exception
            If Settings.SuppressMessageBox Then
                goBelleliaRulesData.ErrorMessage = "Error in Contaminant.IncludeNonDetects: " & ex.Message
            Else
                MessageBox.Show("Error in Contaminant.IncludeNonDetects: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Count of a column counts only non-Null values. The function therefore returns True when at
    ''' least one row in scope has a CNMT_RESL value, and False when every CNMT_RESL is Null or the
    ''' table is empty.
    ''' </summary>
    Friend Shared Function HasData(ByVal pvbIsProPlus As Boolean, ByVal pviProjectID As Integer) As Boolean
        Try
            Dim rs As DAO.Recordset
            Dim SQL As String
            SQL = "SELECT Count(CNMT_RESL) " &
                " FROM CNMT" & IIf(pvbIsProPlus, " WHERE belleLiaProjectID = " & pviProjectID.ToString & " ", "")
            rs = goBelleliaRulesData.CurrentProject.OpenRecordset(SQL, DAO.RecordsetTypeEnum.dbOpenSnapshot)
            If Err.Number > 0 Then
                If Settings.SuppressMessageBox Then
                    goBelleliaRulesData.ErrorMessage = "Error in Contaminant.HasData: " & Err.Description
                Else
                    MessageBox.Show("Error in Contaminant.HasData: " & Err.Description, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Else
                ' An aggregate query with no GROUP BY returns exactly one row, so this branch is
                ' reached only if the recordset comes back empty anyway.
                If rs.EOF Then
                    MessageBox.Show("EOF in Contaminant.HasData: ", "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    RecordsetClose(rs)
                    Return False
                Else
                    If CInt(rs.Fields(0).Value) > 0 Then
                        RecordsetClose(rs)
                        Return True
                    End If
                End If
            End If
            ' A count of 0 with no recorded error falls through to here and returns False.
            If Err.Number = 0 Then
                RecordsetClose(rs)
                Return False
            End If
            MessageBox.Show("Error in Contaminant.HasData: " & Err.Description & ". Count = " & CInt(rs.Fields(0).Value), "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
            RecordsetClose(rs)
            Return False
        Catch ex As Exception
            ' Unlike most routines here, this handler always shows a message box whatever
            ' SuppressMessageBox says, and the function then returns False.
            MessageBox.Show("Error in Contaminant.HasData: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function
    ''' <summary>
    ''' Works in two passes. The first walks the CNMT rows that have a non-zero CNMT_SGVM, finds the
    ''' matching CLEA row for each, and sets CNMT_EXCD and CNMT_OUTR. The second sets HOLE_EXCD on
    ''' each POINT row when any of its CNMT rows has CNMT_EXCD set, and HOLE_EXCDN when any has
    ''' CNMT_EXCDN set. The second pass only reads CNMT_EXCDN and never writes it.
    ''' </summary>
    Friend Shared Sub MaxMinOutlier(ByVal pvbIsProPlus As Boolean, ByVal pviProjectID As Integer)
        Try
            Dim rsCNMT As DAO.Recordset = Nothing
            Dim rsCLEA As DAO.Recordset = Nothing
            Dim dCNMT_RESD As Double = 0.0#
            Dim nOutliers As Integer
            Dim nExcRes As Integer
            Dim rsPoints As DAO.Recordset = Nothing
            Dim rsRangeGroupBy As DAO.Recordset = Nothing
            Dim rs As DAO.Recordset = Nothing
            Dim SQL As String
            Dim sGroupBy As String = ""
            ' With a land use set, POINT is not joined. HOLE_LOCA comes back as an empty literal
            ' and the land use itself comes back as LOCA_LDUS1. Without a land use, the INNER JOIN
            ' keeps only the CNMT rows whose PointID has a POINT row.
            If Len(Settings.LandUse) > 0 Then
                ' In Depth grouping the filter is added as raw text. For example, sign "<" and
                ' depth 1.5 give " AND Depth <1.5", so only rows shallower than 1.5 are visited.
                SQL = "SELECT " & IIf(pvbIsProPlus, "CNMT.belleLiaProjectID,", "") & "CNMT.PointID, CNMT.ItemKey, Depth, CNMT_TTYP, " &
                "CNMT_RESL, CNMT_RESD, CNMT_EXCD, CNMT_EXCDN, CNMT_OUTR, CNMT_OUTRN, CNMT_SGVM, CNMT_UNIT, '' As HOLE_LOCA, '" &
                Replace(Settings.LandUse, "'", "''") & "' As LOCA_LDUS1, CNMT_EXOUT FROM CNMT WHERE CNMT_SGVM <> 0 " & IIf(Settings.GroupByType = s_CNMT_Depth, " AND Depth " & Settings.DepthGroupBySign & CType(Settings.DepthGroupByDepth, String), "") & IIf(pvbIsProPlus, " AND belleLiaProjectID = " & pviProjectID.ToString & " ", "")
            Else
                SQL = "SELECT " & IIf(pvbIsProPlus, "CNMT.belleLiaProjectID,", "") & "CNMT.PointID, CNMT.ItemKey, Depth, CNMT_TTYP, CNMT_RESL, CNMT_RESD, CNMT_EXCD, " &
                "CNMT_EXCDN, CNMT_OUTR, CNMT_OUTRN, CNMT_SGVM, CNMT_UNIT, POINT.HOLE_LOCA, '' AS LOCA_LDUS1, CNMT_EXOUT FROM CNMT " & _
                "INNER Join POINT On CNMT.PointID=POINT.PointID" & IIf(pvbIsProPlus, " AND CNMT.belleliaProjectID = POINT.belleLiaProjectID", "") & _
                " WHERE CNMT_SGVM <> 0 " & IIf(Settings.GroupByType = s_CNMT_Depth, " AND Depth " & Settings.DepthGroupBySign & CType(Settings.DepthGroupByDepth, String), "") & IIf(pvbIsProPlus, " AND CNMT.belleLiaProjectID = " & pviProjectID.ToString & " ", "")
            End If
            ' A dynaset is opened so that each row can be edited in place.
            rsCNMT = goBelleliaRulesData.CurrentProject.OpenRecordset(SQL, DAO.RecordsetTypeEnum.dbOpenDynaset, DAO.RecordsetOptionEnum.dbSeeChanges)
            If rsCNMT.EOF = False Then
                Do Until rsCNMT.EOF
                    ' The row enters edit mode before any lookup. Update further down commits it
                    ' even when no CLEA row matched and no field was changed.
                    rsCNMT.Edit()
                    If Settings.GroupByType = "Range" Then
                        ' Finds the range row for this point whose top is at or above the sample
                        ' depth and whose bottom is below it. The bottom is exclusive, so a depth
                        ' of 2.0 falls in the 2.0–4.0 interval and not in 0.0–2.0. The data field
                        ' of that range row becomes the group.
                        SQL = "Select " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDataField & " FROM " & Settings.RangeGroupByTable & " WHERE " & rsCNMT.Fields(s_CNMT_Depth).Value.ToString & " >= " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByDepthField & " And " & rsCNMT.Fields(s_CNMT_Depth).Value.ToString & " < " & Settings.RangeGroupByTable & "." & Settings.RangeGroupByBottomField & " And " & Settings.RangeGroupByTable & ".PointID = '" & Replace(rsCNMT.Fields(s_CNMT_PointID).Value.ToString, "'", "''") & "'"
                        rsRangeGroupBy = goBelleliaRulesData.CurrentProject.OpenRecordset(SQL, DAO.RecordsetTypeEnum.dbOpenSnapshot)
                        ' A depth that lies in no range matches only the CLEA rows whose CLEA_GPBY
                        ' is empty.
                        If rsRangeGroupBy.EOF Then
                            sGroupBy = " AND CLEA_GPBY = ''"
                        Else
                            sGroupBy = " AND CLEA_GPBY = '" & Replace(rsRangeGroupBy.Fields(Settings.RangeGroupByDataField).Value.ToString, "'", "''") & "'"
                        End If
                        RecordsetClose(rsRangeGroupBy)
                    ElseIf Settings.GroupByType = s_CNMT_Depth Then
                        ' The label must match CLEA_GPBY text exactly. For example, "<" and 1.5
                        ' give "Depth <1.5 m".
                        sGroupBy = " AND CLEA_GPBY = 'Depth " & Settings.DepthGroupBySign & CType(Settings.DepthGroupByDepth, String) & " m'"
                    Else
                        ' Any other grouping type adds no group filter, so the CLEA row is chosen
                        ' by contaminant, unit, test type and location alone.
                        sGroupBy = ""
                    End If
                    ' The match is on contaminant, unit and test type, plus the hole's location (CLEA_LOCA = HOLE_LOCA), project
                    ' and group where these apply. Only the first matching CLEA row is read if
                    ' several qualify.
                    SQL = "SELECT " & IIf(pvbIsProPlus, "belleLiaProjectID, ", "") & "CLEA_CNMT, CLEA_TTYP, CLEA_LOCA, CLEA_SGV, CLEA_UNIT, CLEA_N, CLEA_AX, CLEA_S, " & _
                        "CLEA_USxx, CLEA_PFMEAN, CLEA_T, CLEA_PFMAX, ItemKey, CLEA_MAXX, CLEA_TDIS, CLEA_REM, CLEA_MINX, CLEA_TN, " & _
                        "CLEA_MINY FROM CLEA WHERE CLEA_CNMT = '" & Replace(rsCNMT.Fields(s_CNMT_ItemKey).Value.ToString, "'", "''") & "' AND CLEA_UNIT = '" & _
                        Replace(rsCNMT.Fields(s_CNMT_UNIT).Value.ToString, "'", "''") & "' AND CLEA_TTYP = '" & Replace(rsCNMT.Fields(s_CNMT_TTYP).Value.ToString, "'", "''") & "' " & _
                        IIf(Len(Settings.LandUse) = 0, " AND CLEA_LOCA = '" & Replace(rsCNMT.Fields("HOLE_LOCA").Value.ToString, "'", "''") & "' ", "") & _
                        IIf(pvbIsProPlus, " AND belleLiaProjectID = " & pviProjectID.ToString & " ", "") & sGroupBy
                    ' Opened as a read-only snapshot, because the CLEA row is only read.
                    rsCLEA = goBelleliaRulesData.CurrentProject.OpenRecordset(SQL, DAO.RecordsetTypeEnum.dbOpenSnapshot)
                    If rsCLEA.EOF = False Then
                        ' A Null result leaves CNMT_EXCD and CNMT_OUTR as they were.
                        If IsDBNull(rsCNMT.Fields(s_CNMT_RESD).Value) = False Then
                            dCNMT_RESD = CDbl(rsCNMT.Fields(s_CNMT_RESD).Value)
                            If IsDBNull(rsCLEA.Fields("CLEA_SGV").Value) = False Then
                                ' A result equal to the guideline value counts as an exceedance.
                                ' With CLEA_SGV 10, results of 10 and 12 both set CNMT_EXCD True
                                ' and 9.9 sets it False.
                                rsCNMT.Fields(s_CNMT_EXCD).Value = IIf(dCNMT_RESD >= CDbl(rsCLEA.Fields("CLEA_SGV").Value), True, False)
                            Else
                                rsCNMT.Fields(s_CNMT_EXCD).Value = False
                            End If
                            ' When both CLEA_MAXX and CLEA_PFMAX are present, the row holding the
                            ' maximum copies the verdict text from CLEA. For example, with MAXX 50
                            ' and PFMAX "Maybe", a result of 50 gets "Maybe". A result of 60 gets
                            ' "Yes" only when outlier detection is on and CNMT_EXOUT is set, and
                            ' 40 gets "No".
                            If IsDBNull(rsCLEA.Fields("CLEA_MAXX").Value) = False And IsDBNull(rsCLEA.Fields("CLEA_PFMAX").Value) = False Then
                                If dCNMT_RESD = CDbl(rsCLEA.Fields("CLEA_MAXX").Value) Then
                                    rsCNMT.Fields(s_CNMT_OUTR).Value = "" & rsCLEA.Fields("CLEA_PFMAX").Value.ToString
                                ElseIf Settings.DetectOutliers Then
                                    If CBool(rsCNMT.Fields(s_CNMT_EXOUT).Value) And dCNMT_RESD >= CDbl(rsCLEA.Fields("CLEA_MAXX").Value) Then
                                        rsCNMT.Fields(s_CNMT_OUTR).Value = "Yes"
                                    Else
                                        rsCNMT.Fields(s_CNMT_OUTR).Value = "No"
                                    End If
                                Else
                                    rsCNMT.Fields(s_CNMT_OUTR).Value = "No"
                                End If
                            ElseIf Settings.DetectOutliers AndAlso CBool(rsCNMT.Fields(s_CNMT_EXOUT).Value) AndAlso IsDBNull(rsCLEA.Fields("CLEA_MAXX").Value) = False AndAlso dCNMT_RESD >= CDbl(rsCLEA.Fields("CLEA_MAXX").Value) Then
                                rsCNMT.Fields(s_CNMT_OUTR).Value = "Yes"
                            Else
                                rsCNMT.Fields(s_CNMT_OUTR).Value = "No"
                            End If
                        End If
                    End If
                    rsCNMT.Update(1, 0)
                    rsCNMT.MoveNext()
                    ' The CLEA snapshot is closed each time through the loop, so each row's lookup
                    ' opens a new one.
                    RecordsetClose(rsCLEA)
                Loop
            End If

            ' Scoped to the project when pvbIsProPlus is set. Each point's two counts below use
            ' the same project filter.
            SQL = "SELECT " & IIf(pvbIsProPlus, "belleLiaProjectID, ", "") & "PointID, HOLE_EXCD, HOLE_EXCDN FROM POINT" & IIf(pvbIsProPlus, " WHERE belleLiaProjectID = " & pviProjectID.ToString, "")
            rsPoints = goBelleliaRulesData.CurrentProject.OpenRecordset(SQL, DAO.RecordsetTypeEnum.dbOpenDynaset, DAO.RecordsetOptionEnum.dbSeeChanges)
            If rsPoints.EOF = False Then
                Do Until rsPoints.EOF
                    ' "<> 0" counts any row whose flag holds True (-1) or any other non-zero
                    ' value. Null flags are not counted.
                    SQL = "SELECT COUNT(*) FROM CNMT WHERE PointID = '" & Replace(rsPoints.Fields(s_CNMT_PointID).Value.ToString, "'", "''") & "' AND CNMT_EXCD <> 0 " & IIf(pvbIsProPlus, " AND belleLiaProjectID = " & pviProjectID.ToString & " ", "")
                    rs = goBelleliaRulesData.CurrentProject.OpenRecordset(SQL, DAO.RecordsetTypeEnum.dbOpenSnapshot)
                    nExcRes = CInt(rs.Fields(0).Value)
                    ' The first count's recordset is closed here so that rs can be reused for the
                    ' second count, which is closed at the end of the loop.
                    rs.Close()
                    SQL = "SELECT COUNT(*) FROM CNMT WHERE PointID = '" & Replace(rsPoints.Fields(s_CNMT_PointID).Value.ToString, "'", "''") & "' AND CNMT_EXCDN <> 0 " & IIf(pvbIsProPlus, " AND belleLiaProjectID = " & pviProjectID.ToString & " ", "")
                    rs = goBelleliaRulesData.CurrentProject.OpenRecordset(SQL, DAO.RecordsetTypeEnum.dbOpenSnapshot)
                    nOutliers = CInt(rs.Fields(0).Value)
                    ' Both flags are rewritten on every point, so a point whose results no longer
                    ' exceed is reset to False.
                    rsPoints.Edit()
                    If nExcRes > 0 Then
                        rsPoints.Fields("HOLE_EXCD").Value = True
                    Else
                        rsPoints.Fields("HOLE_EXCD").Value = False
                    End If
                    If nOutliers > 0 Then
                        rsPoints.Fields("HOLE_EXCDN").Value = True
                    Else
                        rsPoints.Fields("HOLE_EXCDN").Value = False
                    End If
                    rsPoints.Update(1, 0)
                    rsPoints.MoveNext()
                    RecordsetClose(rs)
                Loop
            End If
            ' Both outer recordsets are closed only on the success path.
            RecordsetClose(rsPoints)
            RecordsetClose(rsCNMT)
        Catch ex As Exception
            ' Always shown as a message box, even when SuppressMessageBox is set.
            MessageBox.Show("Error in Contaminant.MaxMinOutlier: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Counts the CLEA rows whose CLEA_PFMAX is Yes or Maybe, scoped to the project when
    ''' pvbIsProPlus is set. If an error is caught, the function returns 0.
    ''' </summary>
    Friend Shared Function OutlierCount(ByVal pvbIsProPlus As Boolean, ByVal pviProjectID As Integer) As Integer
        Try
            Dim iOutliers As Integer = 0
            Dim rs As DAO.Recordset = Nothing
            Dim SQL As String = ""
            SQL = "SELECT Count(CLEA_CNMT) AS a" & _
                    " FROM CLEA" & _
                    " WHERE ( CLEA_PFMAX = 'Yes' OR CLEA_PFMAX = 'Maybe' ) " & IIf(pvbIsProPlus, " AND belleLiaProjectID = " & pviProjectID.ToString & " ", "")
            rs = goBelleliaRulesData.CurrentProject.OpenRecordset(SQL, DAO.RecordsetTypeEnum.dbOpenSnapshot)
            iOutliers = CInt(rs.Fields(0).Value)
            RecordsetClose(rs)
            OutlierCount = iOutliers
        Catch ex As Exception
            MessageBox.Show("Error in Contaminant.OutlierCount: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function
    ''' <summary>
    ''' Writes pvsValue into CNMT_OUTR for the rows that match the full sample key: point, sample
    ''' depth, reference and type, depth, specimen reference, contaminant and test type. The two
    ''' depths go into the SQL unquoted, as numbers. If no row matches, nothing changes and no error
    ''' is raised.
    ''' </summary>
    Friend Shared Sub SetOUTR(ByVal pvbIsProPlus As Boolean, ByVal pviProjectID As Integer, _
                              ByVal pvsPointID As String, ByVal pvsSampDepth As Double, ByVal pvsSampRef As String, _
                              ByVal pvsSampType As String, ByVal pvsDepth As Double, ByVal pvsSpecRef As String, _
                              ByVal pvsContaminant As String, ByVal pvsType As String, ByVal pvsValue As String)
        Try
            Dim SQL As String
            SQL = "UPDATE CNMT" & _
                    " SET CNMT_OUTR = '" & Replace(pvsValue, "'", "''") & "'" & _
                    " WHERE PointID = '" & Replace(pvsPointID, "'", "''") & _
                    "' AND SAMP_Depth = " & pvsSampDepth.ToString & _
                    "  AND SAMP_REF = '" & Replace(pvsSampRef, "'", "''") & _
                    "'  AND SAMP_TYPE = '" & Replace(pvsSampType, "'", "''") & _
                    "'  AND Depth = " & pvsDepth.ToString & _
                    "  AND SPEC_REF = '" & Replace(pvsSpecRef, "'", "''") & _
                    "'  AND ItemKey = '" & Replace(pvsContaminant, "'", "''") & "' AND CNMT_TTYP = '" & Replace(pvsType, "'", "''") & "' " & IIf(pvbIsProPlus, " AND belleLiaProjectID = " & pviProjectID.ToString & " ", "")
            goBelleliaRulesData.CurrentProject.Execute(SQL, DAO.RecordsetOptionEnum.dbSeeChanges)
        Catch ex As Exception
            If Settings.SuppressMessageBox Then
                goBelleliaRulesData.ErrorMessage = "Error in Contaminant.SetOUTR: " & ex.Message
            Else
                MessageBox.Show("Error in Contaminant.SetOUTR: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Counts the CNMT rows for one contaminant, test type and unit. With a land use set, only a
    ''' POINT match is needed and the location is ignored. Otherwise the row's point must also be at
    ''' pvsLocation and have a LOCA row.
    ''' </summary>
    Friend Shared Function TotalPopulation(ByVal pvbIsProPlus As Boolean, _
                                            ByVal pviProjectID As Integer, _
                                            ByVal pvsContaminant As String, _
                                            ByVal pvsLocation As String, _
                                            ByVal pvsGroupBy As String, _
                                            ByVal pvsChemGroup As String, _
                                            ByVal pvsType As String, _
                                            ByVal pvsUnits As String) As Integer

        ' Starts at 0, so an empty recordset also gives 0.
        TotalPopulation = 0
        Dim rs As DAO.Recordset
        Try
            Dim SQL As String
            If Len(Settings.LandUse) > 0 Then
                ' Access needs the first join in parentheses before a second join can follow,
                ' which is why the CNMT–POINT join is wrapped in both queries.
                SQL = "SELECT COUNT(*)" & _
                            " FROM (CNMT INNER Join POINT On CNMT.PointID = POINT.PointID" & _
                                   IIf(pvbIsProPlus, " AND CNMT.belleliaProjectID = POINT.belleLiaProjectID", "") & ")" & _
                            " WHERE CNMT.ItemKey = '" & Replace(pvsContaminant, "'", "''") & "'" & _
                            " AND CNMT_TTYP = '" & Replace(pvsType, "'", "''") & "'" & _
                            " AND CNMT_UNIT = '" & Replace(pvsUnits, "'", "''") & "'" & _
                            IIf(pvbIsProPlus, " AND CNMT.belleLiaProjectID = " & pviProjectID.ToString & " ", "")
            Else
                SQL = "SELECT COUNT(*)" & _
                          " FROM (CNMT INNER Join POINT On CNMT.PointID = POINT.PointID" & _
                                   IIf(pvbIsProPlus, " AND CNMT.belleliaProjectID = POINT.belleLiaProjectID", "") & _
                                ") INNER Join LOCA On POINT.HOLE_LOCA = LOCA.ItemKey" & _
                                   IIf(pvbIsProPlus, " AND POINT.belleliaProjectID = LOCA.belleLiaProjectID", "") & _
                          " WHERE CNMT.ItemKey = '" & Replace(pvsContaminant, "'", "''") & "'" & _
                          " AND CNMT_TTYP = '" & Replace(pvsType, "'", "''") & "'" & _
                          " AND CNMT_UNIT = '" & Replace(pvsUnits, "'", "''") & "'" & _
                          " AND POINT.HOLE_LOCA = '" & Replace(pvsLocation, "'", "''") & "'" & _
                            IIf(pvbIsProPlus, " AND CNMT.belleLiaProjectID = " & pviProjectID.ToString & " ", "")
            End If
            ' Opened with the default recordset type, because only the one count value is read.
            rs = goBelleliaRulesData.CurrentProject.OpenRecordset(SQL)
            If rs.EOF = False Then
                TotalPopulation = CInt(rs.Fields(0).Value)
            End If
            RecordsetClose(rs)
        Catch ex As Exception
            ' Unlike the other routines, errors here are thrown to the caller with the method name
            ' in front. Only the original message text is carried into the new exception.
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & ex.Message)
        End Try
    End Function
End Class
