Friend Module CommonProcedures

#Region " Commonly Used Constants "
    Friend Const s_REMARK As String = "Remark"                                      'replaces Case sensitive problem with Database RRM
    Friend Const gs_Dialog_Title = "belleLia Contaminated Land Tool"
    Friend Const gs_Field_Caption As String = "belleLiaCaption"                        ' Custom Property Name
    Friend Const gs_Field_belleLiaProjectID As String = "belleLiaProjectID"                ' Custom Property Name
    Friend Const gs_Comma = ","
    Friend Const gs_Empty = ""

    Friend Const s_CLTX As String = "CLTX"
    Friend Const s_Table_CLEA As String = "CLEA"
    Friend Const s_ItemKey As String = "ItemKey"
    Friend Const s_CLEA_CNMT As String = "CLEA_CNMT"
    Friend Const s_CLEA_LOCA As String = "CLEA_LOCA"
    Friend Const s_CLEA_LDUS As String = "CLEA_LDUS"
    Friend Const s_CLEA_GPBY As String = "CLEA_GPBY"
    Friend Const s_CLEA_DDESC As String = "CLEA_DDESC"
    Friend Const s_CLEA_CHGP As String = "CLEA_CHGP"
    Friend Const s_CLEA_TTYP As String = "CLEA_TTYP"
    Friend Const s_CLEA_SGV As String = "CLEA_SGV"
    Friend Const s_CLEA_REM As String = "CLEA_REM"
    Friend Const s_CLEA_UNIT As String = "CLEA_UNIT"
    Friend Const s_CLEA_MAXX As String = "CLEA_MAXX"
    Friend Const s_CLEA_AX As String = "CLEA_AX"
    Friend Const s_CLEA_S As String = "CLEA_S"
    Friend Const s_CLEA_TDIS As String = "CLEA_TDIS"
    Friend Const s_CLEA_US95 As String = "CLEA_USxx"
    Friend Const s_CLEA_PFMEAN As String = "CLEA_PFMEAN"
    Friend Const s_CLEA_T As String = "CLEA_T"
    Friend Const s_CLEA_TC5PC As String = "CLEA_TCAPC"
    Friend Const s_CLEA_PFMAX As String = "CLEA_PFMAX"
    Friend Const s_CLEA_MINX As String = "CLEA_MINX"
    Friend Const s_CLEA_USZZ As String = "CLEA_USzz"
    Friend Const s_CLEA_MINY As String = "CLEA_MINY"
    Friend Const s_CLEA_TN As String = "CLEA_TN"
    Friend Const s_CLEA_N As String = "CLEA_N"
    Friend Const s_CLEA_NEXCD As String = "CLEA_NEXCD"
    Friend Const s_CLEA_NOUTR As String = "CLEA_NOUTR"
    Friend Const s_CLEA_OUT_EXCL As String = "CLEA_OUT_EXCL"
    Friend Const s_CLEA_NDT_EXCL As String = "CLEA_NDT_EXCL"
    Friend Const s_CLEA_NDEX As String = "CLEA_NDEX"
    Friend Const s_CLEA_TOTPOP As String = "CLEA_TOTPOP"
    Friend Const s_CLEA_T0 As String = "CLEA_T0"
    Friend Const s_CLEA_P1 As String = "CLEA_P1"
    Friend Const s_CLEA_TEST_SCENARIO As String = "TEST_SCENARIO"
    Friend Const s_CLEA_NO_REJECT_NULL As String = "NO_REJECT_NULL"
    Friend Const s_CLEA_CAN_REJECT_NULL As String = "CAN_REJECT_NULL"
    Friend Const s_CLEA_BASIS As String = "CLEA_BASIS"
    Friend Const s_CLEA_BASIS_EVIDENCE As String = "Evidence"
    Friend Const s_CLEA_BASIS_PROBABILITY As String = "Balance of Probabilities"
    Friend Const s_CLEA_K0 As String = "CLEA_K0"
    Friend Const s_CLEA_KCRIT As String = "CLEA_KCRIT"
    Friend Const s_CLEA_TCRIT As String = "CLEA_TCRIT"
    Friend Const s_Fn As String = "n"
    Friend Const s_Fxmin As String = "xmin"
    Friend Const s_Fxmax As String = "xmax"
    Friend Const s_Fax As String = "ax"
    Friend Const s_Fs As String = "s"
    Friend Const s_Fy As String = "y"
    Friend Const s_Fsy As String = "sy"
    Friend Const s_Fymin As String = "ymin"
    Friend Const s_Fymax As String = "ymax"
    Friend Const s_FAGSCH_Desc As String = "AGSCH_Desc"
    Friend Const s_FAGSCH_Group As String = "AGSCH_Group"
    Friend Const s_FAGSCHGP_Order As String = "AGSCHGP_Order"
    Friend Const s_Table_CTH As String = "CTH"
    ''' <summary>
    ''' The CTH order key uses the same ItemKey field as s_ItemKey.
    ''' </summary>
    Friend Const s_CTH_ORDER As String = "ItemKey"
    Friend Const s_CTH_CNMT As String = "CTH_CNMT"
    Friend Const s_CTH_DDESC As String = "CTH_DDESC"
    Friend Const s_CTH_CHGP As String = "CTH_CHGP"
    Friend Const s_CTH_TTYP As String = "CTH_TTYP"
    Friend Const s_CTH_LOCA As String = "CTH_LOCA"
    Friend Const s_CTH_GPBY As String = "CTH_GPBY"
    Friend Const s_CTH_SGV As String = "CTH_SGV"
    Friend Const s_CTH_UNIT As String = "CTH_UNIT"
    Friend Const s_CTH_N As String = "CTH_N"
    Friend Const s_CTH_MAXX As String = "CTH_MAXX"
    Friend Const s_CTH_AX As String = "CTH_AX"
    Friend Const s_CTH_S As String = "CTH_S"
    Friend Const s_CTH_TDIS As String = "CTH_TDIS"
    Friend Const s_CTH_US95 As String = "CTH_USxx"
    Friend Const s_CTH_PFMEAN As String = "CTH_PFMEAN"
    Friend Const s_CTH_T As String = "CTH_T"
    Friend Const s_CTH_TC5PC As String = "CTH_TCAPC"
    Friend Const s_CTH_TC10PC As String = "CTH_TCBPC"
    Friend Const s_CTH_PFMAX As String = "CTH_PFMAX"
    Friend Const s_CTH_MINX As String = "CTH_MINX"
    Friend Const s_CTH_MINY As String = "CTH_MINY"
    Friend Const s_CTH_TN As String = "CTH_TN"
    Friend Const s_CTH_USZZ As String = "CTH_USzz"
    Friend Const s_CTH_REM As String = "CTH_REM"
    Friend Const s_CTH_NEXCD As String = "CTH_NEXCD"
    Friend Const s_CTH_NOUTR As String = "CTH_NOUTR"
    Friend Const s_CTH_NDEX As String = "CTH_NDEX"
    Friend Const s_Table_CTR As String = "CTR"
    Friend Const s_Table_CTE As String = "CTE"
    Friend Const s_Table_CTO As String = "CTO"
    Friend Const s_Table_CTX As String = "CTX"
    Friend Const s_Table_CTF As String = "CTF"
    Friend Const s_CT_PointID As String = "PointID"
    Friend Const s_CT_SAMP_Depth As String = "SAMP_Depth"
    Friend Const s_CT_SAMP_REF As String = "SAMP_REF"
    Friend Const s_CT_SAMP_TYPE As String = "SAMP_TYPE"
    Friend Const s_CT_SAMP_ID As String = "SAMP_ID"
    Friend Const s_CT_SPEC_REF As String = "SPEC_REF"
    Friend Const s_CT_SPEC_Depth As String = "Depth"
    Friend Const s_CT_R As String = "R"
    Friend Const s_Table_CTRPT As String = "QUANELIN_CROSSTAB_RPTS"
    Friend Const s_CTRPT_Name As String = "Name"
    Friend Const s_CTRPT_NumCol As String = "NumCol"
    Friend Const s_CTRPT_REMFD As String = "RemoveEmptyFields"
    Friend Const s_CTRPT_NumRow As String = "NumRow"
    Friend Const s_Table_LAFORM As String = "QUANELIN_FORMATTING"
    Friend Const s_LAFORM_Type As String = "Type"
    Friend Const s_LAFORM_On As String = "Formatting_Code_On"
    Friend Const s_LAFORM_Off As String = "Formatting_Code_Off"
    '________________________________________________________________________________
    ' This is the next version update to the program
    ' CAUTION:  IF BOTH THE CSV AND HTML EXPORT FILES ARE UPDATED TO A NEW VERSION
    ' THE NEW VERSION NUMBER FOR BOTH FILES MUST BE THE SAME.  SO USE THE SAME NEW VERSION NUMBER EVERYTIME!
    '
    '64bit version will increment minor version by 0.1 (not tested)
    '
    'OBSOLETE DON'T NEED ANY MORE: v2.5  IS the version number as of 20th June, 2006
    'OBSOLETE DON'T NEED ANY MORE: v2.5.2012.0  IS the version number as of 20th June, 2012
    'OBSOLETE DON'T NEED ANY MORE: v2.5.2012.1  IS the version number as of 20th March, 2013

    'OLD v2.7.2013.1    IS the version number as of 26th March, 2013
    'OLD v2.7.2015.1    IS the version number as of ................................................ 
    'OLD v2.7.2017.1    IS the version number as of 16th March, 2017
    'OLD v2.7.2017.2    IS the version number as of 27th March, 2017 (NOT ISSUED)
    'OLD v2.7.2018.1    IS the version number as of 8th November, 2018

    'OLD v3.0.2022.0    IS the version number as of 22nd February, 2022  (From 2022.3 .. 2022.2 non-2022 was not mentioned in the increments)
    'OLD V3.0.2023.3    IS the version number as of 12th April, 2023
    'OLD V3.0.2023.4    IS the version number as of 15th June, 2023
    'OLD V3.0.2023.5    IS the version number as of 29th August, 2023
    'OLD V3.0.2023.6    IS the version number as of 12th October, 2023
    'OLD V3.0.2023.7    IS the version number as of 16th November, 2023
    'OLD V3.0.2023.8    IS the version number as of 29th February, 2024
    'OLD V3.0.2024.9    IS the version number as of 18th March, 2024
    'OLD v3.0.2024.10   IS the version number as of January 29th, 2025
    'OLD v3.0.2024.10.2  Issued on 23rd May 2025
    'OLD v3.0.2024.10.3  Issued on 10th June 2025
    'OLD v3.0.2024.10.4  Issued on 5th August 2025
    'OLD v3.0.2025.11    Issued on 16th October 2025

    'OLD v10.0.2025.11       : Issued 01 Dec 2025
    'OLD v10.1.2025.12       : Issued 10 Apr 2026
    '                           Added Supporting Cumulative Updates v10.0.2025.11.1 - v10.0.2025.11.4
    'OLD v10.2.2025.13.0       : Issued 23 Jun 2026
    ' so app version and database version must be identical

    'Date 26th April 2024
    '    The files belleLiaQUANELIN2010.mdb and belleLiaQUANELIN2110.mdb are being deleted and removed from the installer.
    '    In their place are added files belleLiaQUANELIN2510.mdb and belleLiaQUANELIN2610.mdb.
    '    The current files had many problems as describe in part below and were confusing.
    '    Problems duplicated
    '  1.  if there is an Alkane series in the SPECIATION lookup group then it cannot be safely exported from belleLia.
    '      In order to be safe the standard belleLia PDC should have a "standard" speciation lookup group.
    '      This standard speciation lookup group should have Alkanes.
    '      The above font and special characters should be used as "<c10" .. "<c40" so that it will export safely to belleLia.
    '      That means the userj must rename their current Alkane series to the "standard" speciation lookup group predesc.
    '  2.  last row of speciation worksheet may be hidden and so appears to be empty and that belleLia will not open it.
    '  3.  the PhysicalProperty.xlsx does not immediately import into belleLia in the GDB.  However goes in OK the second time.
    '  4.  The Field captions need correcting.
    '
    'OLD Created 29-10-2018
    'OLD Matching UK SoP v:2.02 accepted Sept 2022
    'OLD Matching Aust SoP v:4.01 accepted at strategy meeting 13 April 2023  （ copied from UK version reference）
    'OLD obsolete Matching Aust SoP v:5.1A accepted at strategy meeting 29 Mar 2024
    'OLD, obsolete Matching Aust SoP v:7.30 accepted at strategy meeting 9 Apr 2025
    'OLD updated DLL GINTAUS, 9 April 2025
    'Matching Aust SoP v:8.9A accepted at strategy meeting 21 Mar 2026

#End Region


#Region " Commonly Used Variables "

    ''' <summary>
    ''' This object is late bound, so CurrentProject and GridData are resolved at run time. It must
    ''' be set before any helper in this module is called.
    ''' </summary>
    Friend goBelleliaRulesData As Object

    Friend ms_CNMT_SPEC_REF As String = ""
    Friend gbError As Boolean = False

    Friend gsThresholdMatchMessages As String() = Nothing

#End Region

#Region "Form Load Settings"
    Private moSettings As CSettings    ' Pointer to the settings object

    Friend Property Settings As CSettings
        Get
            Return moSettings
        End Get
        Set(value As CSettings)
            moSettings = value
        End Set
    End Property
#End Region

#Region "Support Property Values"

    ''' <summary>
    ''' ACtual exe version
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Version As String 'Enter this Property in the AssemblyInfo.vb file
        Get
            Return My.Application.Info.Version.ToString()

        End Get
    End Property


    ''' <summary>
    ''' Major/Minor version to SoP version
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MyVersionMajorMinor As String 'Enter this Property in the AssemblyInfo.vb file
        Get
            Dim v As String = My.Application.Info.Version.Major.ToString() + "." + My.Application.Info.Version.Minor.ToString() + ".0.0"
            Return v
        End Get
    End Property


    ''' <summary>
    ''' Gets whether database in use Normal of ProPlus
    ''' </summary>
    ''' <remarks></remarks>
    Friend ReadOnly Property IsProPlusDatabase As Boolean
        Get
            Return _ProPlus
        End Get
    End Property
    Friend _ProPlus As Boolean     ' Flag to use ProPlus database (or not)

    Public ReadOnly Property ProjectIdField As String
        Get
            Return _ProjectIdField
        End Get
    End Property

    Friend _ProjectIdField As String ' = "PROJECT_NUMBER"

    Public ReadOnly Property ProjectDescField As String
        Get
            Return _ProjectDescField
        End Get
    End Property

    Friend _ProjectDescField As String  ' = "PROJECT_NAME"

#End Region

#Region " Database Settings Helper Functions "

    Public ReadOnly Property CurrentProjectID As String
        Get
            Return _ProjectID
        End Get
    End Property

    Private _ProjectID As String

    Public ReadOnly Property CurrentProjectDescription As String
        Get
            Return _ProjectDescription
        End Get
    End Property

    Private _ProjectDescription As String

    ''' <summary>
    ''' Inside this sub CurrentProjectID is the Integer parameter, not the module property of the
    ''' same name. Any error is swallowed, which leaves the ID and description as they were.
    ''' </summary>
    Friend Sub GetProjectIdAndDescription(ByVal CurrentProjectID As Integer)
        Dim prs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim vsSQL As String
        Try

            ' ProjectIdField and ProjectDescField go into the SQL unbracketed, and both must be
            ' set before this runs.
            vsSQL = "SELECT " + ProjectIdField + "," + ProjectDescField + " FROM PROJECT WHERE belleLiaProjectID = " & CurrentProjectID.ToString()
            prs = goBelleliaRulesData.CurrentProject.OpenRecordset(vsSQL, Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenSnapshot)
            ' When no project row matches, the ID and description keep the values from the
            ' previous call.
            If prs.EOF = False Then
                ' A null field gives "" here, since DBNull.ToString returns an empty string.
                _ProjectID = gs_Empty & prs.Fields(ProjectIdField).Value.ToString()
                _ProjectDescription = gs_Empty & prs.Fields(ProjectDescField).Value.ToString()

            End If
            CommonProcedures.RecordsetClose(prs)

        Catch ex As Exception

        End Try


    End Sub

#End Region

#Region "functions"

    ' returns DAO Field "Caption" Value or takes the field name if unavailable.
    ' Caption property is not returned as standard so need to use custom property
    Friend Function GetFieldCaption(pvsTableName As String, pvsFieldName As String) As String

        Dim vsFieldCaption As String
        Dim prfField As Microsoft.Office.Interop.Access.Dao.Field

        Try
            ' The field name is the fallback when the field is not found or its caption is blank.
            vsFieldCaption = pvsFieldName
            prfField = GetTableField(pvsTableName, pvsFieldName)
            If prfField IsNot Nothing Then
                If prfField.Properties(gs_Field_Caption) IsNot Nothing _
                           AndAlso prfField.Properties(gs_Field_Caption).Value.ToString.Trim() <> "" Then
                    ' The field caption is returned untrimmed, unlike the table caption, which is
                    ' trimmed.
                    vsFieldCaption = prfField.Properties(gs_Field_Caption).Value.ToString()
                End If
            End If

            Return vsFieldCaption
        Catch ex As Exception

            ' The error is rethrown as a plain Exception with the method name prepended, so
            ' callers see only this type.
            Throw New Exception("Error in: " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " :" + ex.Message)

        End Try

    End Function



    Private Function GetTabledef(pvsTableName As String) As Microsoft.Office.Interop.Access.Dao.TableDef
        Dim vsTableName As String

        Try
            ' Names are compared upper-cased, so the lookup ignores case. Nothing is returned when
            ' no table matches.
            vsTableName = pvsTableName.ToUpper()
            For Each prfTable As Microsoft.Office.Interop.Access.Dao.TableDef In goBelleliaRulesData.CurrentProject.TableDefs
                If prfTable.Name.ToUpper() = vsTableName Then
                    Return prfTable
                End If
            Next prfTable

            Return Nothing
        Catch ex As Exception

            Throw New Exception("Error in GetTabledef :" + ex.Message)
        End Try

    End Function

    Private Function GetTableField(pvsTableName As String, pvsFieldName As String) As Microsoft.Office.Interop.Access.Dao.Field


        Dim vsFieldName As String
        Dim prdTable As Microsoft.Office.Interop.Access.Dao.TableDef
        Dim prfField As Microsoft.Office.Interop.Access.Dao.Field


        Try

            ' The field name is compared upper-cased. Nothing is returned when either the table or
            ' the field is not found.
            vsFieldName = pvsFieldName.ToUpper()

            prdTable = GetTabledef(pvsTableName)
            If prdTable IsNot Nothing Then

                For Each prfField In prdTable.Fields
                    If prfField.Name.ToUpper() = vsFieldName Then
                        Return prfField

                    End If
                Next

            End If

            Return Nothing

        Catch ex As Exception
            Throw New Exception("Error in GetTableField:" + ex.Message)
        End Try

    End Function

    ' get Table Comment Property
    Friend Function GetTableCaption(pvsTableName As String) As String

        Dim vsCommentValue As String
        Dim prdTable As Microsoft.Office.Interop.Access.Dao.TableDef

        Try
            vsCommentValue = pvsTableName
            prdTable = GetTabledef(pvsTableName)
            ' Catered for when Comment(custom) property exists and is Not Nothing,  but contains a Empty String ""
            If prdTable IsNot Nothing _
            AndAlso prdTable.Properties(gs_Field_Caption) IsNot Nothing _
                AndAlso prdTable.Properties(gs_Field_Caption).Value.ToString.Trim() <> "" Then

                vsCommentValue = prdTable.Properties(gs_Field_Caption).Value.ToString.Trim()
            End If

            Return vsCommentValue
        Catch ex As Exception
            Throw New Exception("Error in GetTableCaption:" + ex.Message)
        End Try

    End Function


    Friend Sub LastModifications()

        Dim prs As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing
        Dim vlHole_LastMod, vlBelleliaRecId As Integer
        Dim vlProj_LastMod As Integer
        Dim vlCounter As Integer
        Dim vlFieldCount As Integer
        Dim vsPointID As String = ""
        Dim vsSQLStatement As String = ""
        Dim vsCurrTable As String = ""
        Dim vasGridData As String(,)

        vasGridData = Nothing    ' Important code line

        With goBelleliaRulesData
            vasGridData = .GridData.DataArray.Clone()
            ' The array is indexed (column, row), so this is the highest row index. The loop below
            ' reads rows from 1.
            vlFieldCount = UBound(vasGridData, 2)

            vsCurrTable = UCase(.GridData.TableName)

            '    ********************************** HOLE *********************************

            If vsCurrTable = "POINT" Then

                vlHole_LastMod = .GridData.FieldCol("HOLE_LASTMOD")
                ' A column index of 0 counts as False, so a POINT grid without HOLE_LASTMOD is
                ' left unchanged.
                If vlHole_LastMod Then
                    vlBelleliaRecId = .GridData.FieldCol("BelleliaRecID")

                    For vlCounter = 1 To vlFieldCount
                        ' Val of a blank or non-numeric BelleliaRecID is 0, so unsaved rows ("" or
                        ' "0") get stamped, while a saved row such as "57" keeps its date.
                        If (Val(vasGridData(vlBelleliaRecId, vlCounter)) <= 0) Then
                            vasGridData(vlHole_LastMod, vlCounter) = Now
                        End If
                    Next vlCounter
                End If
            ElseIf (IsChildTableFnB(vsCurrTable, "POINT")) Then
                ' This is the PointID of the hole that owns the child rows being saved, and the
                ' stamp is recorded against that hole.
                vsPointID = .GridData.ForeignKeyValues(CommonProcedures.s_CT_PointID)

                'Update the Hole Table as well:
                vsSQLStatement = "Select " + CommonProcedures.AddBracketsFnS("HOLE_LASTMOD") +
                    " From POINT Where PointID = " & "'" & Replace(vsPointID, "'", "''") & "'"

                ' If the query fails, for example when POINT has no HOLE_LASTMOD field, the hole
                ' stamp is skipped and the save carries on.
                On Error Resume Next
                prs = .CurrentProject.OpenRecordset(vsSQLStatement, Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenDynaset)
                If Err.Number = 0 Then
                    prs.Edit()
                    prs.Fields(("HOLE_LASTMOD")).Value = Now
                    prs.Update()
                End If
                On Error GoTo 0
                CommonProcedures.RecordsetClose(prs)

            End If

            '    ********************************** PROJECT *********************************
            If (vsCurrTable = "PROJECT") Then
                vlProj_LastMod = .GridData.FieldCol("PROJ_LASTMOD")

                If vlProj_LastMod Then
                    ' Only row 1 of the PROJECT grid is stamped.
                    vasGridData(vlProj_LastMod, 1) = Now
                End If
            Else

                ' There is no WHERE clause, so the edit lands on the first row the recordset opens
                ' on.
                vsSQLStatement = "Select " +
                    CommonProcedures.AddBracketsFnS("PROJ_LASTMOD") + " From PROJECT"

                ' As above, a PROJECT table without PROJ_LASTMOD makes the open fail and the
                ' project stamp is skipped.
                On Error Resume Next
                prs = .CurrentProject.OpenRecordset(vsSQLStatement, Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenDynaset)
                If Err.Number = 0 Then
                    prs.Edit()
                    prs.Fields(("PROJ_LASTMOD")).Value = Now
                    prs.Update()
                End If
                On Error GoTo 0
                CommonProcedures.RecordsetClose(prs)

            End If
            ' The edits above were made on a copy of the grid, so writing it back is what makes
            ' the POINT and PROJECT grid stamps take effect. Without this line they are lost.
            .GridData.DataArray = vasGridData.Clone()
        End With

    End Sub

    <CLSCompliant(False)>
    Friend Sub RecordsetClose(ByRef prsCurr As Microsoft.Office.Interop.Access.Dao.Recordset)
        ' The parameter is ByRef, so the caller's variable is set to Nothing. Any error raised by
        ' Close is ignored.
        If prsCurr Is Nothing Then Exit Sub
        On Error Resume Next
        prsCurr.Close()
        prsCurr = Nothing
        On Error GoTo 0
    End Sub

    Friend Function AddBracketsFnS(psText As String) As String

        AddBracketsFnS = psText
        ' And is used, not AndAlso, so text is bracketed only when it neither starts with "[" nor
        ' ends with "]". For example, "HOLE_LASTMOD" becomes "[HOLE_LASTMOD]", while "[A" and "A]"
        ' are returned unchanged. Empty text comes back empty.
        If Len(psText) > 0 _
                AndAlso (Left(psText, 1) <> "[" And Right(psText, 1) <> "]") Then
            AddBracketsFnS = "[" + AddBracketsFnS + "]"
        End If
    End Function


    Friend Function ParseStringFnS(plPsCsr As Integer, psSource As String, psDelim As String) As String

        Dim vlStart As Integer = 0

        ' Positions below 1 are treated as 1, since InStr does not accept a start below 1.
        If (plPsCsr < 1) Then plPsCsr = 1
        vlStart = plPsCsr

        ' For example, position 1 in "a,b" with delimiter "," returns "a". With no delimiter
        ' found, the rest of the string from the position is returned.
        plPsCsr = InStr(vlStart, psSource, psDelim)

        If plPsCsr Then
            ParseStringFnS = Mid(psSource, vlStart, plPsCsr - vlStart)

            plPsCsr = plPsCsr + Len(psDelim)
        Else

            ParseStringFnS = Mid(psSource, vlStart)

        End If
    End Function

    '/*******************************************************************************
    '* Function             : IsChildTableFnB from belleLia (psTableCurr, psTableParent)
    '*
    '* Purpose              : Calls itself recursively to determine whether psTable
    '*                        is a child table of psTableParent.
    '*******************************************************************************/

    Friend Function IsChildTableFnB(psTableCurr As String, psTableParent As String) As Boolean

        Dim p_Relation As Microsoft.Office.Interop.Access.Dao.Relation = Nothing

        psTableCurr = UCase$(psTableCurr)
        psTableParent = UCase$(psTableParent)

        IsChildTableFnB = False

        ' Only the first relation naming this table as the foreign table is followed. A table with
        ' more than one parent relation is judged by that one alone. The recursion climbs parent
        ' by parent, so a grandchild of POINT also counts as a child.
        For Each p_Relation In goBelleliaRulesData.CurrentProject.Relations
            If UCase$(p_Relation.ForeignTable) = psTableCurr Then

                If UCase$(p_Relation.Table) = psTableParent Then
                    IsChildTableFnB = True
                Else
                    IsChildTableFnB = IsChildTableFnB(p_Relation.Table, psTableParent)
                End If
                Exit For
            End If
        Next p_Relation

    End Function


    Friend Function ProjectTableExistsFnB(ByVal psTable As String) As Boolean

        ' logic to identify missing tables from current project database
        Dim vsTableName As String = ""

        ' Any error on the lookup makes the result False, not only a missing table.
        On Error Resume Next   ' To identify missing tables
        vsTableName = goBelleliaRulesData.CurrentProject.TableDefs(psTable).Name

        ' An Err.Number of 0 gives True, and any nonzero code gives False.
        ProjectTableExistsFnB = Not CBool(Err.Number)

        On Error GoTo 0

    End Function


    Friend Function ProjectFieldExistsFnB(ByVal psTable As String, ByVal psField As String) As Boolean

        ' logic to idneitfy missing fields from current project database
        Dim vsFieldName As String = ""

        ' A missing table fails the same way as a missing field, so both give False.
        On Error Resume Next   ' To identify missing tables
        vsFieldName = goBelleliaRulesData.CurrentProject.TableDefs(psTable).Fields(psField).Name

        ProjectFieldExistsFnB = Not CBool(Err.Number)

        On Error GoTo 0

    End Function

    Friend Function PointIDExistsFnB(psPointID As String) As Boolean
        Dim prs As Microsoft.Office.Interop.Access.Dao.Recordset
        Dim vsSQLStatement As String

        Try

            prs = Nothing

            ' Apostrophes are doubled to keep the PointID inside the SQL string literal.
            vsSQLStatement = "Select Count(*) From POINT Where [POINT].[PointID] = '" & Replace(psPointID, "'", "''") & "'"
            prs = goBelleliaRulesData.CurrentProject.OpenRecordset(vsSQLStatement,
                                        Microsoft.Office.Interop.Access.Dao.RecordsetTypeEnum.dbOpenSnapshot)

            ' Count(*) is converted to Boolean: 0 gives False and any other count gives True.
            PointIDExistsFnB = prs.Fields(0).Value
            CommonProcedures.RecordsetClose(prs)


        Catch ex As Exception

            Throw New Exception("Error in PointIDExistsFnB:" + ex.Message)
        End Try

    End Function

#End Region

#Region "Removed Functions"

    Friend Function sReplaceText(sOrigStr As String, sSearchStr As String, sReplaceStr As String) As String
        Try
            '* Module : Sr_Dtz_General
            '* Name : sReplaceText

            Dim ilStart As Integer = 0

            Dim ilSOrigStrLen As Integer = 0
            Dim ilSSearchStrLen As Integer = 0

            sReplaceText = sOrigStr
            ilSOrigStrLen = Len(sOrigStr)
            ilSSearchStrLen = Len(sSearchStr)

            ' Only the first match is replaced, so "a-b-c" with "-" to "+" gives "a+b-c". An empty
            ' search string makes InStr return 1, which puts the replacement in front of the whole
            ' text.
            ilStart = InStr(sOrigStr, sSearchStr)


            If ilStart Then
                sReplaceText = Left(sOrigStr, ilStart - 1) + sReplaceStr + Mid(sOrigStr, ilStart + ilSSearchStrLen)
            End If

        Catch ex As Exception
            Throw New Exception("Error in sReplaceText:" + ex.Message)
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Passed a path, returns the path "minus one path subdirectory or file"
    ''' </summary>
    ''' <param name="pvsFullPath"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' VB.NET function that takes a path - eg "c:\temp\test.txt" and removes 1 level of subdirectory or filename
    ''' In this example, the vsAns = "c:\temp\" 
    ''' 
    ''' If the path is "c:\temp\" then the result is "c:\" 
    ''' 
    ''' If the path is "c:\" then the result is "c:\" 
    ''' </remarks>
    Public Function PathMinusOne(ByVal pvsFullPath As String) As String

        Dim vlStart As Integer
        ' With no backslash, InStrRev gives 0 and the result is "".
        vlStart = InStrRev(pvsFullPath, "\")
        ' A trailing backslash is skipped so the search finds the one before it. For example,
        ' "c:\temp\" gives "c:\".
        If vlStart = Len(pvsFullPath) Then
            Dim vlPrev As Integer = InStrRev(pvsFullPath, "\", vlStart - 1)
            If vlPrev > 0 Then vlStart = vlPrev
        End If

        Return Left(pvsFullPath, vlStart)

    End Function

End Module
