''' <summary>
''' Checks and looks up the location column of the POINT table through the shared
''' goBelleliaRulesData project connection. MissingLOCA queries for points whose HOLE_LOCA is empty
''' or null and reports them. It writes one summary to goBelleliaRulesData.ErrorMessage when
''' Settings.SuppressMessageBox is set, and otherwise shows one line per point in a modal messages
''' dialog. LookupLOCA returns a single point's HOLE_LOCA, or an empty string when nothing matches
''' or the query fails. Both open snapshot recordsets and release them with RecordsetClose.
''' </summary>
Public Class Point

    Friend Const s_Table_POINT As String = "POINT"
    Friend Const s_POINT_PointID As String = "PointID"
    Friend Const s_POINT_LOCA As String = "HOLE_LOCA"
    Friend Const s_POINT_EXCD As String = "HOLE_EXCD"
    Friend Const s_POINT_EXCDN As String = "HOLE_EXCDN"

    ''' <summary>
    ''' Column names that the POINT table is expected to contain.
    ''' </summary>
    Friend Shared _Required_Columns As String() = {s_POINT_PointID, s_POINT_LOCA, s_POINT_EXCD, s_POINT_EXCDN}

#Region " Data Entry Rule checks"

    '' PURPOSE:  Shows the results of the Missing LOCA check.
    ''
    ''   Return values:
    ''       false - no points are missing a LOCA value
    ''       true - at least one point is missing a LOCA value
    Friend Overloads Shared Function MissingLOCA() As Boolean

        '' Declare local variables
        Dim oArray As ArrayList
        Dim strTemp As String
        Dim rsData As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim sSQL As String
        Dim oMessagesDialog As dalnoNex.Dialogs.frmMessages
        Dim oResult As System.Windows.Forms.DialogResult

        Try
            oArray = New ArrayList

            ' Both an empty string and a null count as missing, so either kind of row is reported.
            sSQL = "SELECT PointID FROM POINT WHERE HOLE_LOCA = '' OR HOLE_LOCA IS NULL "

            rsData = goBelleliaRulesData.CurrentProject.OpenRecordset(sSQL, Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenSnapshot)

            ' No rows means nothing is missing, so the recordset is closed and False returned
            ' without any message.
            If rsData.EOF Then
                RecordsetClose(rsData)
                Return False
            End If

            ' In suppressed mode only one summary is recorded and the rows are not walked, but the
            ' result is still True.
            If Settings.SuppressMessageBox Then
                goBelleliaRulesData.ErrorMessage = GetTableCaption(s_Table_POINT) & " is missing " & GetFieldCaption(s_Table_POINT, s_POINT_LOCA) & " values."
            Else
                With rsData
                    While .EOF = False
                        strTemp = GetTableCaption(s_Table_POINT) & " table " & GetFieldCaption(s_Table_POINT, s_POINT_PointID) & " value '" & rsData.Fields(0).Value.ToString & "' " & "has no data in the '" & GetFieldCaption(s_Table_POINT, s_POINT_LOCA) & "' column."
                        oArray.Add(strTemp)
                        .MoveNext()
                    End While
                End With

                oMessagesDialog = New dalnoNex.Dialogs.frmMessages
                oMessagesDialog.Heading = GetTableCaption(s_Table_POINT) & " is missing " & GetFieldCaption(s_Table_POINT, s_POINT_LOCA) & " values."

                For Each strTemp In oArray
                    oMessagesDialog.Messages.Items.Add(strTemp)
                Next

                oResult = oMessagesDialog.ShowDialog()
                oMessagesDialog.Dispose()
            End If

            RecordsetClose(rsData)

            Return True

        Catch exError As System.Exception
            ' Failures are rethrown with the method name prefixed to the original message.
            Throw New System.Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" & exError.Message)
        End Try

    End Function

#End Region 'Data Entry Rule Checks 

#Region " General Lookups "

    Friend Overloads Shared Function LookupLOCA(ByVal pvsPointID As String) As String

        Dim rsData As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim sLOCA As String
        Dim sSQL As String

        Try

            ' Single quotes in the ID are doubled so the value stays one literal, e.g. A'1 becomes
            ' 'A''1'.
            sSQL = "SELECT " & s_POINT_LOCA & " FROM POINT WHERE " & s_POINT_PointID & " = '" & Replace(pvsPointID, "'", "''") & "'"
            sLOCA = ""

            If IsProPlusDatabase Then
                sSQL &= " AND belleLiaProjectID = " & goBelleliaRulesData.EnterpriseCurrPrjID.ToString
            End If

            rsData = goBelleliaRulesData.CurrentProject.OpenRecordset(sSQL, Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenSnapshot)

            If rsData.EOF Then
                '   leave LOCA as ""
            Else
                sLOCA = rsData.Fields(0).Value.ToString
            End If

            RecordsetClose(rsData)

            Return sLOCA

        Catch exError As System.Exception
            ' Any error yields an empty string, the same result as a point with no match.
            Return ""
        End Try

    End Function

#End Region 'General Lookups

End Class
