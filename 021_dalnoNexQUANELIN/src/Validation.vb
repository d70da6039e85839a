''' <summary>
''' Checks that a project database has the tables, columns and data QUANELIN needs. Problems are reported
''' in a message dialog, or through ErrorMessage when message boxes are suppressed.
''' </summary>
Friend Class Validation

    ''' <summary>
    ''' Library tables that must exist. Only the two AGS entries have column lists in
    ''' RequiredTableColumns, so the two QUANELIN tables would get no column check there.
    ''' </summary>
    Private Shared _Required_Library_Table_Names() As String = {"AGS_CHEMICALS", "AGS_CHEM_GROUP", "QUANELIN_CROSSTAB_RPTS", "QUANELIN_FORMATTING"}

    ''' <summary>
    ''' Project tables that IsValidProject checks, in this order. Every name here has a column list
    ''' in RequiredTableColumns, so each table that exists also has its columns checked.
    ''' </summary>
    Private Shared _Required_Project_Table_Names() As String = {"CLEA", "CDIST", "CNDT", "CNMT", "COUT", "CSET", "CTE", "CTF", "CTH", "CTO", "CTR", "CTX", "LOCA", "POINT", "SGVL"}

    ''' <summary>
    ''' Columns the CLEA table must contain. Each missing one gives its own message, so a CLEA table
    ''' with none of them adds one message per entry.
    ''' </summary>
    Private Shared _Required_CLEA_Columns() As String = {"ItemKey", "CLEA_CNMT", "CLEA_LOCA", "CLEA_LDUS", "CLEA_GPBY", "CLEA_DDESC", "CLEA_CHGP", "CLEA_TTYP", _
        "CLEA_SGV", "CLEA_REM", "CLEA_UNIT", "CLEA_MAXX", "CLEA_AX", "CLEA_S", "CLEA_TDIS", "CLEA_USxx", "CLEA_PFMEAN", "CLEA_T", _
        "CLEA_PFMAX", "CLEA_MINX", "CLEA_USzz", "CLEA_MINY", "CLEA_TN", "CLEA_N", "CLEA_NEXCD", "CLEA_NOUTR", "CLEA_OUT_EXCL", _
        "CLEA_NDT_EXCL", "CLEA_NDEX", "CLEA_TOTPOP", "CLEA_T0", "CLEA_TCRIT", "CLEA_K0", "CLEA_KCRIT", "CLEA_P1", "CLEA_TCAPC", _
        "TEST_SCENARIO", "NO_REJECT_NULL", "CAN_REJECT_NULL", "CLEA_BASIS"}

    ''' <summary>
    ''' CTE, CTF, CTO, CTR and CTX each have their own array, but all five hold the same six column
    ''' names.
    ''' </summary>
    Private Shared _Required_CTE_Columns() As String = {"PointID", "SAMP_Depth", "SAMP_REF", "SAMP_TYPE", "Depth", "SPEC_REF"}

    Private Shared _Required_CTF_Columns() As String = {"PointID", "SAMP_Depth", "SAMP_REF", "SAMP_TYPE", "Depth", "SPEC_REF"}

    Private Shared _Required_CTH_Columns() As String = {"ItemKey", "CTH_CNMT", "CTH_DDESC", "CTH_CHGP", "CTH_TTYP", "CTH_LOCA", "CTH_GPBY", "CTH_SGV", _
        "CTH_UNIT", "CTH_N", "CTH_MAXX", "CTH_AX", "CTH_S", "CTH_TDIS", "CTH_USxx", "CTH_PFMEAN", "CTH_T", "CTH_TCAPC", "CTH_TCBPC", _
        "CTH_PFMAX", "CTH_MINX", "CTH_MINY", "CTH_TN", "CTH_USzz", "CTH_REM", "CTH_NEXCD", "CTH_NOUTR", "CTH_NDEX"}

    Private Shared _Required_CTO_Columns() As String = {"PointID", "SAMP_Depth", "SAMP_REF", "SAMP_TYPE", "Depth", "SPEC_REF"}

    Private Shared _Required_CTR_Columns() As String = {"PointID", "SAMP_Depth", "SAMP_REF", "SAMP_TYPE", "Depth", "SPEC_REF"}

    Private Shared _Required_CTX_Columns() As String = {"PointID", "SAMP_Depth", "SAMP_REF", "SAMP_TYPE", "Depth", "SPEC_REF"}

    ''' <summary>
    ''' These are the tables that must be present in order for the database to be considered a valid belleLia tables for QUANELIN.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ReadOnly Property RequiredLibraryTableNames() As String()
        Get
            Return _Required_Library_Table_Names
        End Get
    End Property
    ''' <summary>
    ''' These are the tables that must be present in order for the database to be considered a valid belleLia tables for QUANELIN.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ReadOnly Property RequiredProjectTableNames() As String()
        Get
            Return _Required_Project_Table_Names
        End Get
    End Property

    ''' <summary>
    ''' Maps a table name to the columns it must contain. Names come from the two table arrays, and
    ''' several lists belong to other classes. An unknown name returns Nothing, which IsValidProject
    ''' treats as "no column check" rather than as an error.
    ''' </summary>
    Private Shared ReadOnly Property RequiredTableColumns(ByVal TableName As String) As String()
        Get
            Select Case TableName
                Case "AGS_CHEMICALS"
                    Return AGS._Required_AGSCH_Columns
                Case "AGS_CHEM_GROUP"
                    Return AGS._Required_AGSCHGP_Columns
                Case "CDIST"
                    Return Distribution._Required_Columns
                Case "CLEA"
                    Return _Required_CLEA_Columns
                Case "CNDT"
                    Return NonDetect._Required_Columns
                Case "CNMT"
                    Return Contaminant._Required_Columns
                Case "COUT"
                    Return Outlier._Required_Columns
                Case "CSET"
                    Return CSettings._Required_Columns
                Case "CTE"
                    Return _Required_CTE_Columns
                Case "CTF"
                    Return _Required_CTF_Columns
                Case "CTH"
                    Return _Required_CTH_Columns
                Case "CTO"
                    Return _Required_CTO_Columns
                Case "CTR"
                    Return _Required_CTR_Columns
                Case "CTX"
                    Return _Required_CTX_Columns
                Case "LOCA"
                    Return LandUse._Required_Columns
                Case "POINT"
                    Return Point._Required_Columns
                Case "SGVL"
                    Return SGVL._Required_Columns
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Returns False only when every POINT HOLE_LOCA value appears as a LOCA ItemKey. It returns
    ''' True when orphans are found, whether they are shown or only flagged, and also when
    ''' Point.MissingLOCA is true, in which case the query is skipped.
    ''' </summary>
    Friend Shared Function MissingLandUse() As Boolean

        Dim myArray As System.Collections.ArrayList
        Dim sb As String
        Dim sFields As String
        Dim sSql As String
        Dim rs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim fmMessages As Dialogs.frmMessages
        Dim DialogResult As DialogResult

        Try

            ' In case we need them ...
            myArray = New System.Collections.ArrayList

            ' Create List of Points not included in LOCA table
            If Point.MissingLOCA Then GoTo TryEXit

            ' The outer query has no DISTINCT, so one message is built per POINT row. For example,
            ' HOLE_LOCA values 'A', 'B', 'B' with only 'A' in LOCA give two identical messages for
            ' 'B'.
            sSql = "SELECT HOLE_LOCA " &
                "FROM POINT " &
                "WHERE HOLE_LOCA NOT IN (SELECT DISTINCT ItemKey FROM LOCA)"
            With goBelleliaRulesData
                ' A snapshot recordset is a read-only static copy, which is enough because the
                ' rows are only read.
                rs = .CurrentProject.OpenRecordset(sSql, Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenSnapshot)
            End With
            With rs
                If .EOF Then
                    'did not find any
                    RecordsetClose(rs)
                    Return False
                Else
                    ' When message boxes are suppressed, no per-row text is built and only a
                    ' single summary goes to ErrorMessage.
                    If Settings.SuppressMessageBox Then
                        goBelleliaRulesData.ErrorMessage = "Missing Land Use"
                    Else
                        ' Found ones we need to report on.
                        Do Until .EOF
                            ' Field and table names are shown through their captions, so the
                            ' message matches what the user sees in the interface.
                            sFields = GetFieldCaption("POINT", "HOLE_LOCA") & " '" & _
                                rs.Fields(0).Value.ToString & "' found in " & _
                                GetTableCaption("POINT") & " table and not in " & _
                                GetTableCaption("LOCA") & " table."
                            myArray.Add(sFields)
                            .MoveNext()
                        Loop
                        'Display these ...
                        fmMessages = New Dialogs.frmMessages
                        fmMessages.Heading = "Missing Land Use"
                        For Each sb In myArray
                            fmMessages.Messages.Items.Add(sb)
                        Next
                        DialogResult = fmMessages.ShowDialog
                        fmMessages.Dispose()
                    End If
                End If
            End With
            RecordsetClose(rs)

TryExit:

            'Clean up
            MissingLandUse = True

        Catch ex As Exception
            ' Only the original message text is carried into the new exception, prefixed with the
            ' method name. Validata and IsValidProject add their own prefixes, so a failure here
            ' reads as a chain of method names.
            Throw New Exception("Error in Validation.MissingLandUse:" & ex.Message)
        End Try

    End Function

    Friend Shared Function IsValidProject(ByRef DaoDatabase As Microsoft.Office.Interop.Access.Dao.Database) As Boolean

        Dim myArray As System.Collections.ArrayList
        Dim bIsValid As Boolean
        Dim sTableName As String
        Dim sFieldname As String
        Dim sbMessages As String
        Dim RequiredColumns() As String = Nothing
        Dim fmMessages As Dialogs.frmMessages

        Try

            ' In case we need them ...
            myArray = New System.Collections.ArrayList
            ' Starts as valid and is only ever set to False. All tables and columns are checked
            ' before anything is reported, so one run lists every problem at once.
            bIsValid = True

            ' Look for missing tables
            '*************************
            For Each sTableName In RequiredProjectTableNames
                ' The column check runs only for tables that exist. A missing table produces just
                ' the table message and no column messages.
                If ProjectTableExistsFnB(sTableName) Then
                    'Table exist; look for all required columns:
                    RequiredColumns = Validation.RequiredTableColumns(sTableName)
                    If Not RequiredColumns Is Nothing Then
                        For Each sFieldname In RequiredColumns
                            If Not ProjectFieldExistsFnB(sTableName, sFieldname) Then
                                ' Column messages use the table caption, while the missing-table
                                ' message below uses the raw table name.
                                myArray.Add("Table '" & CommonProcedures.GetTableCaption(sTableName) & _
                                            "' is missing column " & sFieldname)
                                bIsValid = False
                            End If
                        Next
                    End If
                Else
                    ' Add missing table message to array.
                    myArray.Add("Table " & sTableName & " is missing.")
                    bIsValid = False
                End If
            Next

            If bIsValid = False Then
                ' ErrorMessage is set whether or not the dialog is shown, so callers can read it
                ' in both modes.
                CommonProcedures.goBelleliaRulesData.ErrorMessage = "Project failed QUANELIN validation."
                If CommonProcedures.Settings.SuppressMessageBox Then
                    'message has already been added to listbox
                Else
                    fmMessages = New Dialogs.frmMessages
                    fmMessages.Heading = "Project failed QUANELIN validation"
                    For Each sbMessages In myArray
                        fmMessages.Messages.Items.Add(sbMessages)
                    Next
                    fmMessages.ShowDialog()
                    fmMessages.Dispose()
                End If
                ' Returning here means Settings.Validate and Validata run only on a project whose
                ' required tables and columns are all present.
                Return False
            End If

            'QUANELIN Settings table is now filled in projects that don't have it. Just add a call to validate (which fills the missing settings)
            CommonProcedures.Settings.Validate()

            'Clean up
            IsValidProject = bIsValid

            ' IsValidProject has already been set to True before this call. Validata's checks do
            ' not change the result, but an exception from them is rethrown from the Catch below.
            Validata()

        Catch ex As Exception
            Throw New Exception("Error in Validation.IsValidProject:" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' A blank RangeGroupByTable means no range grouping is configured, so the function returns
    ''' True without checking anything. Each field setting is checked only when it is non-blank. For
    ''' example, a table is set, the data field is blank and the depth field names a missing column:
    ''' that gives one message and returns False.
    ''' </summary>
    Friend Shared Function IsValidRangeGroup() As Boolean
        Try
            Dim bFailed As Boolean = False
            ' The form is created up front so the messages can gather in its list. Every normal
            ' path disposes it, either here at the end or inside ShowRangeGroupMessages.
            Dim fmMessages As Dialogs.frmMessages = New Dialogs.frmMessages
            fmMessages.Heading = "Range Group By validation failed."

            If Settings.RangeGroupByTable.Length > 0 Then
                If ProjectTableExistsFnB(Settings.RangeGroupByTable) Then
                    If Settings.RangeGroupByDataField.Length > 0 Then
                        If Not ProjectFieldExistsFnB(Settings.RangeGroupByTable, Settings.RangeGroupByDataField) Then
                            fmMessages.Messages.Items.Add("Range Group By Data Field '" & Settings.RangeGroupByDataField &
                                "' does not exist in table " & Settings.RangeGroupByTable)
                            bFailed = True
                        End If
                    End If
                    If Settings.RangeGroupByDepthField.Length > 0 Then
                        If Not ProjectFieldExistsFnB(Settings.RangeGroupByTable, Settings.RangeGroupByDepthField) Then
                            fmMessages.Messages.Items.Add("Range Group By Depth Field '" & Settings.RangeGroupByDepthField &
                                "' does not exist in table " & Settings.RangeGroupByTable)
                            bFailed = True
                        End If
                    End If
                    If Settings.RangeGroupByBottomField.Length > 0 Then
                        If Not ProjectFieldExistsFnB(Settings.RangeGroupByTable, Settings.RangeGroupByBottomField) Then
                            fmMessages.Messages.Items.Add("Range Group By Bottom Field '" & Settings.RangeGroupByBottomField &
                                "' does not exist in table " & Settings.RangeGroupByTable)
                            bFailed = True
                        End If
                    End If
                    ' All three field checks run before reporting, so every missing field is
                    ' listed together.
                    If bFailed Then
                        ShowRangeGroupMessages(fmMessages)
                        Return False
                    End If
                Else
                    ' When the table itself is missing, the field settings are not checked at all.
                    fmMessages.Messages.Items.Add("Range Group By Table '" & Settings.RangeGroupByTable & "' does not exist in the current project.")
                    ShowRangeGroupMessages(fmMessages)
                    Return False
                End If
            End If
            fmMessages.Dispose()
            Return True
        Catch ex As Exception
            Throw New Exception("Error in Validation.IsValidRangeGroup:" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Takes ownership of the form and disposes it in both modes, so callers must not touch it
    ''' after this call.
    ''' </summary>
    Private Shared Sub ShowRangeGroupMessages(ByVal fmMessages As Dialogs.frmMessages)
        If Settings.SuppressMessageBox Then
            ' In suppressed mode the collected messages are dropped, and only this summary reaches
            ' ErrorMessage.
            goBelleliaRulesData.ErrorMessage = "Range Group By validation failed."
        Else
            fmMessages.ShowDialog()
        End If
        fmMessages.Dispose()
    End Sub

    ''' <summary>
    ''' Runs data-content checks after the structure check has passed: zero results in CNMT, CNMT
    ''' chemicals missing from AGS_CHEMICALS, then POINT locations missing from LOCA. Their return
    ''' values are not looked at here.
    ''' </summary>
    Friend Shared Sub Validata()

        Try

            'Verify data fields not zero in CNMT table
            Contaminant.HasZeroResult(IsProPlusDatabase)

            'Verify CHEM in CNMT table is in AGS_CHEMICALS
            Contaminant.IsMissingAGSChemicals()

            'Verify LOCA table is filled completely
            MissingLandUse()

        Catch ex As Exception
            ' Wraps any failure from the three checks with this method's name. IsValidProject then
            ' wraps it again.
            Throw New Exception("Error in Validation.Validata:" & ex.Message)
        End Try

    End Sub

End Class
