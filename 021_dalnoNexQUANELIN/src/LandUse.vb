' Reads land use records from the Access database through DAO via
' goBelleliaRulesData.CurrentProject. It checks whether the LOCA table holds any rows, fills a
' combo box with LDUS keys of type 1, and maps between a LOCA record's key, its LOCA_LDUS1 value
' and its test scenario. Each method opens a recordset, reads the first row (or every row for the
' combo), and closes it with RecordsetClose. Text arguments have single quotes doubled before
' being placed inside SQL string literals. Most failures are rethrown with the method name
' prefixed; LookupLDUS1 returns an empty string instead.
Option Explicit On 

Imports dalnoNex.QUANELIN.CommonProcedures

Friend Class LandUse

    Friend Const s_Table_LDUS As String = "LDUS"
    Friend Const s_LDUS_TYPE As String = "LDUS_TYPE"
    ''' <summary>
    ''' Load_Combo's query filters on type 1, the value named here as soil.
    ''' </summary>
    Friend Const s_LDUS_TYPE_SOIL As String = "1"
    Friend Const s_LDUS_TYPE_WATER As String = "2"

    Friend Const s_Table_LOCA As String = "LOCA"
    Friend Const s_LOCA_LOCA As String = "ItemKey"
    Friend Const s_LOCA_LDUS1 As String = "LOCA_LDUS1"
    Friend Const s_LOCA_TEST_SCENARIO As String = "LOCA_TEST_SCENARIO"

    ''' <summary>
    ''' Lists the LOCA key column plus the land use and test scenario columns that the lookups below
    ''' read.
    ''' </summary>
    Friend Shared _Required_Columns() As String = New String() _
        {s_LOCA_LOCA, s_LOCA_LDUS1, s_LOCA_TEST_SCENARIO}


    Friend Shared Function LandUseDataExists() As Boolean
        Dim lr_recordset As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim lsSQL As String
        Dim lbDataExists As Boolean
        Try

            lbDataExists = False
            lsSQL = "SELECT COUNT(*) FROM LOCA"
            lr_recordset = goBelleliaRulesData.CurrentProject.OpenRecordset(lsSQL, Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenSnapshot)

            ' COUNT(*) yields a single row, so only its first field is checked; for example, an
            ' empty LOCA gives 0 and leaves False, while 5 rows set True.
            If Not (lr_recordset.EOF) Then
                If Not (IsDBNull(lr_recordset.Fields(0).Value)) Then
                    If CInt(lr_recordset.Fields(0).Value) >= 1 Then
                        lbDataExists = True
                    End If
                End If
            End If
            RecordsetClose(lr_recordset)
            LandUseDataExists = lbDataExists
        Catch ex As Exception
            Throw New Exception("Error in LandUseDataExists:" & ex.Message)
        End Try
    End Function

    Friend Shared Sub Load_Combo(ByRef proCombo As System.Windows.Forms.ComboBox)
        Dim lr_recordset As Microsoft.Office.Interop.Access.Dao.Recordset

        Try

            lr_recordset = goBelleliaRulesData.CurrentProject.OpenRecordset("SELECT ItemKey FROM LDUS WHERE LDUS_TYPE = 1")
            ' The combo is cleared only when at least one LDUS row exists, so an empty result
            ' leaves its existing items in place.
            If Not (lr_recordset.EOF) Then
                proCombo.Items.Clear()
                While Not lr_recordset.EOF
                    ' Each ItemKey is added as text in the order the recordset returns it.
                    proCombo.Items.Add(lr_recordset.Fields(0).Value.ToString())
                    lr_recordset.MoveNext()
                End While
            End If
            RecordsetClose(lr_recordset)
        Catch ex As Exception
            Throw New Exception("Error in LandUse.Load_Combo:" & ex.Message)
        End Try
    End Sub


    Friend Shared Function Lookup(ByVal pvsLandUse As String) As String
        Dim lr_Recordset As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim lsLookup As String

        Try

            lsLookup = ""
            ' Doubling quotes keeps a value such as O'Brien inside the literal; with several
            ' matching LOCA rows only the first returned is used, and no match yields "".
            lr_Recordset = goBelleliaRulesData.CurrentProject.OpenRecordset("SELECT ItemKey FROM LOCA WHERE LOCA_LDUS1 = '" _
                & Replace(pvsLandUse, "'", "''") & "'", Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenSnapshot)
            If Not (lr_Recordset.EOF) Then
                lsLookup = lr_Recordset.Fields(0).Value.ToString
            End If
            RecordsetClose(lr_Recordset)
            Return lsLookup
        Catch ex As Exception
            Throw New Exception("Error in LandUse.Lookup:" & ex.Message)
        End Try
    End Function

    Friend Shared Function TestScenario(ByVal pvsLandUse As String) As String
        Dim lr_Recordset As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim lsTestScenario As String

        Try

            lsTestScenario = ""
            ' Uses the same filter as Lookup but returns the test scenario column; no match yields
            ' "".
            lr_Recordset = goBelleliaRulesData.CurrentProject.OpenRecordset("SELECT LOCA_TEST_SCENARIO FROM LOCA WHERE LOCA_LDUS1 = '" _
                & Replace(pvsLandUse, "'", "''") & "'", Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenSnapshot)
            If Not (lr_Recordset.EOF) Then
                lsTestScenario = lr_Recordset.Fields(0).Value.ToString
            End If
            RecordsetClose(lr_Recordset)
            Return lsTestScenario
        Catch ex As Exception
            Throw New Exception("Error in LandUse.TestScenario:" & ex.Message)
        End Try
    End Function

    Friend Shared Function LookupLDUS1(ByVal pvsLOCA As String) As String
        Dim lr_recordset As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim lsReturn As String

        Try

            lsReturn = ""
            ' Works in the opposite direction from Lookup, going from a LOCA key to its land use
            ' value.
            lr_recordset = goBelleliaRulesData.CurrentProject.OpenRecordset("SELECT LOCA_LDUS1 FROM LOCA WHERE ItemKey = '" _
                & Replace(pvsLOCA, "'", "''") & "'", Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenSnapshot)
            If Not (lr_recordset.EOF) Then
                lsReturn = lr_recordset.Fields(0).Value.ToString
            End If
            RecordsetClose(lr_recordset)
            Return lsReturn
        Catch ex As Exception
            ' Every failure maps to "", so callers cannot tell an error apart from a missing key.
            Return ""
        End Try
    End Function


End Class
