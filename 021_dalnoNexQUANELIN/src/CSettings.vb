' Holds the project's statistics settings in memory and moves them to and from the CSET table of
' the current project through DAO. GetSettings loads every setting from the table's first row,
' putting a fallback in place of each database null. SaveSettings writes the editable settings
' back in one Edit/Update pass on that row. Setting NumberOfCalculationsPerformed writes straight
' to the table through UpdateCalcNumber, so the count is saved even while settings are being
' loaded. Validate reloads the settings first, then checks that the chosen grouping type has its
' supporting fields and that a land use is available. It reports problems by message box or
' through the shared error message, and flags them in gbError.
Imports Microsoft.Office.Interop.Access.Dao
Imports belleLiaDLG.CommonProcedures

Public Class CSettings

#Region "Declarations"

    'Constants to save custom test scenario in CSET table.
    Friend Const s_TEST_SCENARIO As String = "QUANELIN_TEST_SCENARIO"
    ''' <summary>
    ''' Values stored in QUANELIN_TEST_SCENARIO.
    ''' </summary>
    Friend Const TEST_SCENARIO_PLANNING As String = "Planning"
    Friend Const TEST_SCENARIO_PART2A As String = "Part 2A"

    'Constants for adding Statistical Methodology to CSET Table.
    Friend Const s_KEY_QUESTION As String = "KEY_QUESTION"
    Friend Const s_NULL_HYPOTHESIS As String = "NULL_HYPOTHESIS"
    Friend Const s_ALTERNATIVE_HYPOTHESIS As String = "ALTERNATIVE_HYPOTHESIS"

#Region "Field constants"

    ''' <summary>
    ''' Names of the CSET columns the settings code works with; constants declared further down can
    ''' be used here because Const values are fixed at compile time. PROJ_STATS is read by
    ''' GetSettings but is not in this list.
    ''' </summary>
    Friend Shared _Required_Columns As String() = {CSettings.s_PROJ_NOCALCS, s_PROJ_LDUS, s_PROJ_STGPBYTY _
                                                  , s_PROJ_RGGBT, s_PROJ_RGGBF _
                                                  , s_PROJ_RGGBD, s_PROJ_RGGBB _
                                                  , s_INCLUDE_BOUNDS, s_PROJ_DPGBD, s_PROJ_DPGBS _
                                                  , s_PROJ_USNO, s_PROJ_CRA _
                                                  , s_PROJ_MINN, CSettings.s_PROJ_EXOUT _
                                                  , CSettings.s_CSET_AUTO_EXCLUDE, CSettings.s_NDT_Exclude _
                                                  , s_NDT_PCT, s_PROJ_SPMB _
                                                  , s_PROJ_SPCALC, s_TEST_SCENARIO} 'QUANELIN_TEST_SCENARIO in the list.

#End Region

#Region "CSET table constants"

    ''' <summary>
    ''' Name of the settings table: the FROM target of both loads, the UPDATE target in
    ''' UpdateCalcNumber and the caption key in Validate's messages.
    ''' </summary>
    Friend Const s_Table_CSET As String = "CSET"
    Friend Const s_PROJ_LDUS As String = "PROJ_LDUS1"
    Friend Const s_PROJ_SPMB As String = "PROJ_SPMB"
    Friend Const s_PROJ_MINN As String = "PROJ_MINN"
    Friend Const s_PROJ_SPCALC As String = "PROJ_SPCALC"
    Friend Const s_PROJ_RGGBT As String = "PROJ_RGGBT"
    Friend Const s_PROJ_RGGBF As String = "PROJ_RGGBF"
    Friend Const s_PROJ_RGGBD As String = "PROJ_RGGBD"
    Friend Const s_PROJ_RGGBB As String = "PROJ_RGGBB"
    Friend Const s_PROJ_EXOUT As String = "PROJ_EXOUT"
    Friend Const s_CSET_AUTO_EXCLUDE As String = "CSET_AUTO_EXCLUDE"
    Friend Const s_PROJ_STGPBYTY As String = "PROJ_STGPBYTY"
    Friend Const s_PROJ_DPGBD As String = "PROJ_DPGBD"
    Friend Const s_PROJ_DPGBS As String = "PROJ_DPGBS"
    Friend Const s_PROJ_USNO As String = "PROJ_USNO"
    Friend Const s_PROJ_CRA As String = "PROJ_CRA"
    Friend Const s_PROJ_NOCALCS As String = "PROJ_NOCALCS"
    Friend Const s_NDT_PCT As String = "CSET_NDT_PCT"
    ''' <summary>
    ''' Unlike its neighbours, this column name has no CSET_ or PROJ_ prefix, and it must match the
    ''' table exactly.
    ''' </summary>
    Friend Const s_NDT_Exclude As String = "ExcludeNonDetects"
    ''' <summary>
    ''' Private and read only by GetSettings; SaveSettings never selects or writes this column.
    ''' </summary>
    Private Const s_PROJ_STATS As String = "PROJ_STATS"
    Friend Const s_INCLUDE_BOUNDS As String = "INCLUDE_BOUNDS"

#End Region

    'constants for CSET.PROJ_STGPBYTY
    'these must match entries in RC columns.ini, CSET.PROJ_STGPBYTY
    'in the future, if these strings change, the resources have to change too
    Friend Const s_GBT_Standard As String = "Standard"
    Friend Const s_GBT_Depth As String = "Depth"
    Friend Const s_GBT_Range As String = "Range"

    'constants for CSET.INCLUDE_BOUNDS
    Friend Const s_RANGE_BOTTOM As String = "Bottom"
    Friend Const s_RANGE_TOP As String = "Top"
    Friend Const s_RANGE_BOTH As String = "Both"
    Friend Const s_RANGE_NEITHER As String = "Neither"

#Region "Defaults and fields"

    ''' <summary>
    ''' Fallbacks that GetSettings uses for null columns; LevelOfSignificance falls back to 5, which
    ''' LevelOfSignificancePercent reports as 0.05.
    ''' </summary>
    Private Const DEFAULT_CriticalA As Short = 5
    Private Const DEFAULT_CriticalB As Short = 10
    Private Const DEFAULT_DepthGroupByDepth As Double = 0 'was 2 but should never be needed
    Private Const DEFAULT_ExcludeNonDetects As Boolean = False
    Private Const DEFAULT_ExcludeOutliers As Boolean = False
    ''' <summary>
    ''' GetSettings falls back to 5 here, while _MinimumPopulation starts at 3. An instance that has
    ''' never loaded reports 3; a loaded one with a null column reports 5.
    ''' </summary>
    Private Const DEFAULT_MinimumPopulation As Short = 5
    Private Const DEFAULT_NdtPercent As Short = 50
    Private Const DEFAULT_StatisticsGroupByType As String = s_GBT_Standard
    Private Const DEFAULT_SuppressCalcOnSave As Boolean = False
    Private Const DEFAULT_SuppressMessageBox As Boolean = False
    Private Const DEFAULT_UpperPercentileBound As Short = 95

    ''' <summary>
    ''' Backing fields keep these starting values only until GetSettings overwrites them.
    ''' </summary>
    Private _LevelOfSignificance As Short = DEFAULT_CriticalA
    Private _DepthGroupByDepth As Double = DEFAULT_DepthGroupByDepth
    Private _DepthGroupBySign As String = "" 'was "<=", could be useful, but not used now
    Private _ExcludeNonDetects As Boolean = DEFAULT_ExcludeNonDetects
    Private _ExcludeOutliers As Boolean = DEFAULT_ExcludeOutliers
    Private _AutomaticallyExcludeOutliers As Boolean = True
    ''' <summary>
    ''' Starts as the literal "Standard", the same text as s_GBT_Standard; GetSettings falls back to
    ''' that constant when the column is null.
    ''' </summary>
    Private _GroupByType As String = "Standard"
    Private _LandUse As String = ""
    Private _MinimumPopulation As Integer = 3
    ''' <summary>
    ''' Not stored in CSET. GetSettings resets it to 5000 on every load, so a value set through
    ''' MaximumPopulation lasts only until the next load.
    ''' </summary>
    Private _MaximumPopulation As Integer = 5000
    ''' <summary>
    ''' Becomes True once GetSettings has derived _NonDetectFactor from the stored percentage.
    ''' </summary>
    Private _HasNdtPercent As Boolean = False
    Private _NonDetectPercent As Short = DEFAULT_NdtPercent
    ''' <summary>
    ''' Fraction form of NonDetectPercent, computed only in GetSettings (50 becomes 0.5).
    ''' </summary>
    Private _NonDetectFactor As Double 'was %
    Private _NumberOfCalculationsPerformed As Integer = 0
    ''' <summary>
    ''' Has no initializer, so it is Nothing until GetSettings supplies the stored text or the
    ''' recalculation prompt.
    ''' </summary>
    Private _ProjectStatistics As String
    Private _RangeGroupBy_BottomField As String = ""
    Private _RangeGroupBy_DataField As String = ""
    Private _RangeGroupBy_DepthField As String = ""
    Private _RangeGroupBy_Table As String = ""
    Private _RangeIncludeBounds As String = ""
    Private _SuppressCalcOnSave As Boolean = False
    Private _SuppressMessageBox As Boolean = False
    Private _UpperPercentileBound As Short = DEFAULT_UpperPercentileBound
    'String for saving custom test scenario in CSET table.
    Private _TestScenario As String = ""


#End Region

#End Region

#Region "Properties"

    ''' <summary>
    ''' Stored as a whole percentage, for example 5 for a 5% level; LevelOfSignificancePercent gives
    ''' the fraction.
    ''' </summary>
    Public Property LevelOfSignificance() As Short
        Get
            Return _LevelOfSignificance
        End Get
        Set(ByVal value As Short)
            _LevelOfSignificance = value
        End Set
    End Property

    ''' <summary>
    ''' Dividing by 100.0 turns the stored 5 into 0.05.
    ''' </summary>
    Public ReadOnly Property LevelOfSignificancePercent() As Double
        Get
            Return _LevelOfSignificance / 100.0
        End Get
    End Property
    Public Property DepthGroupByDepth() As Double
        Get
            Return _DepthGroupByDepth
        End Get
        Set(ByVal Value As Double)
            _DepthGroupByDepth = Value
        End Set
    End Property

    Public Property DepthGroupBySign() As String
        Get
            Return _DepthGroupBySign
        End Get
        Set(ByVal Value As String)
            _DepthGroupBySign = Value
        End Set
    End Property

    Public Property ExcludeNonDetects() As Boolean
        Get
            Return _ExcludeNonDetects
        End Get
        Set(ByVal Value As Boolean)
            _ExcludeNonDetects = Value
        End Set
    End Property

    ''' <summary>
    ''' Named DetectOutliers, but backed by _ExcludeOutliers and saved to the PROJ_EXOUT column.
    ''' </summary>
    Public Property DetectOutliers() As Boolean
        Get
            Return _ExcludeOutliers
        End Get
        Set(ByVal Value As Boolean)
            _ExcludeOutliers = Value
        End Set
    End Property

    Public Property AutomaticallyExcludeOutliers() As Boolean
        Get
            Return _AutomaticallyExcludeOutliers
        End Get
        Set(ByVal Value As Boolean)
            _AutomaticallyExcludeOutliers = Value
        End Set
    End Property

    Public Property GroupByType() As String
        Get
            Return _GroupByType
        End Get
        Set(ByVal Value As String)
            _GroupByType = Value
        End Set
    End Property

    Public Property LandUse() As String
        Get
            Return _LandUse
        End Get
        Set(ByVal Value As String)
            _LandUse = Value
        End Set
    End Property

    Public Property MinimumPopulation() As Integer 'was Short
        Get
            Return _MinimumPopulation
        End Get
        Set(ByVal Value As Integer)
            _MinimumPopulation = Value
        End Set
    End Property

    'MaximumPopulation.
    Public Property MaximumPopulation() As Integer
        Get
            Return _MaximumPopulation
        End Get
        Set(ByVal Value As Integer)
            _MaximumPopulation = Value
        End Set
    End Property

    Friend Property HasNdtPercent() As Boolean
        Get
            Return _HasNdtPercent
        End Get
        Set(ByVal Value As Boolean)
            _HasNdtPercent = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this does not update NonDetectFactor; the factor changes only on the next
    ''' GetSettings.
    ''' </summary>
    Public Property NonDetectPercent() As Short
        Get
            Return _NonDetectPercent
        End Get
        Set(ByVal Value As Short)
            _NonDetectPercent = Value
        End Set
    End Property
    Public ReadOnly Property NonDetectFactor() As Double
        Get
            Return _NonDetectFactor
        End Get
    End Property

    ''' <summary>
    ''' The setter does more than store the value: it immediately runs UpdateCalcNumber, which
    ''' writes the new count to every row of CSET. Any database error surfaces here as an exception.
    ''' </summary>
    Public Property NumberOfCalculationsPerformed() As Integer
        Get
            Return _NumberOfCalculationsPerformed
        End Get
        Set(ByVal Value As Integer)
            _NumberOfCalculationsPerformed = Value
            UpdateCalcNumber()
        End Set
    End Property

    Public Property ProjectStatistics() As String
        Get
            Return _ProjectStatistics
        End Get
        Set(ByVal Value As String)
            _ProjectStatistics = Value
        End Set
    End Property

    Public Property RangeGroupByBottomField() As String
        Get
            Return _RangeGroupBy_BottomField
        End Get
        Set(ByVal Value As String)
            _RangeGroupBy_BottomField = Value
        End Set
    End Property

    Public Property RangeGroupByDataField() As String
        Get
            Return _RangeGroupBy_DataField
        End Get
        Set(ByVal Value As String)
            _RangeGroupBy_DataField = Value
        End Set
    End Property

    Public Property RangeGroupByDepthField() As String
        Get
            Return _RangeGroupBy_DepthField
        End Get
        Set(ByVal Value As String)
            _RangeGroupBy_DepthField = Value
        End Set
    End Property

    Public Property RangeGroupByTable() As String
        Get
            Return _RangeGroupBy_Table
        End Get
        Set(ByVal Value As String)
            _RangeGroupBy_Table = Value
        End Set
    End Property

    Public Property RangeIncludeBounds() As String
        Get
            Return _RangeIncludeBounds
        End Get
        Set(ByVal Value As String)
            _RangeIncludeBounds = Value
        End Set
    End Property

    Public Property SuppressCalcOnSave() As Boolean
        Get
            Return _SuppressCalcOnSave
        End Get
        Set(ByVal Value As Boolean)
            _SuppressCalcOnSave = Value
        End Set
    End Property

    Public Property SuppressMessageBox() As Boolean
        Get
            Return _SuppressMessageBox
        End Get
        Set(ByVal Value As Boolean)
            _SuppressMessageBox = Value
        End Set
    End Property

    'Property for test scenario.
    Public Property TestScenario() As String
        Get
            Return _TestScenario
        End Get
        Set(ByVal Value As String)
            _TestScenario = Value
        End Set
    End Property

    ''' <summary>
    ''' Whole-number percentile, 95 by default; USNo turns it into the fraction of the upper tail.
    ''' </summary>
    Public Property UpperPercentileBound() As Short
        Get
            Return _UpperPercentileBound
        End Get
        Set(ByVal Value As Short)
            _UpperPercentileBound = Value
        End Set
    End Property

    ''' <summary>
    ''' For the default bound of 95: (100 - 95) / 100.0 = 0.05.
    ''' </summary>
    Public ReadOnly Property USNo() As Double
        Get
            Return (100 - UpperPercentileBound) / 100.0
        End Get
    End Property

#End Region

#Region "GetSettings and SaveSettings"

    ''' <summary>
    ''' Loads all settings from the first row of CSET. Every column follows the same pattern: a
    ''' value that is not DBNull is converted, otherwise a fallback is used. IIf evaluates both of
    ''' its arguments, so the field value is read before the test picks which one to keep.
    ''' </summary>
    Friend Sub GetSettings()

        Dim rs As Recordset = Nothing
        Dim sql As String

        Try

            sql = "SELECT " & s_PROJ_STATS & ", " _
                            & s_PROJ_EXOUT & ", " _
                            & s_CSET_AUTO_EXCLUDE & "," _
                            & s_PROJ_STGPBYTY & ", " _
                            & s_PROJ_RGGBT & ", " _
                            & s_PROJ_RGGBF & ", " _
                            & s_PROJ_RGGBD & ", " _
                            & s_PROJ_RGGBB & ", " _
                            & s_INCLUDE_BOUNDS & ", " _
                            & s_PROJ_DPGBD & ", " _
                            & s_PROJ_DPGBS & ", " _
                            & s_PROJ_USNO & ", " _
                            & s_PROJ_CRA & "," _
                            & s_PROJ_MINN & ", " _
                            & s_PROJ_LDUS & ", " _
                            & s_PROJ_SPMB & ", " _
                            & s_PROJ_SPCALC & ", " _
                            & s_PROJ_NOCALCS & ", " _
                            & s_NDT_PCT & ", " _
                            & s_NDT_Exclude & ", " _
                            & s_TEST_SCENARIO & " " _
                            & "FROM " & s_Table_CSET


            ' A dynaset opened on the whole table; only its current (first) row is read below.
            rs = goBelleliaRulesData.CurrentProject.OpenRecordset(sql, RecordsetTypeEnum.dbOpenDynaset)

            ' A null statistics column yields the recalculation prompt text instead of an empty
            ' string.
            ProjectStatistics = CStr(IIf(IsDBNull(rs.Fields(s_PROJ_STATS).Value) = False, rs.Fields(s_PROJ_STATS).Value, "To update, select the belleLia Rules:Recalculate Current Table menu item."))
            GroupByType = CStr(IIf(IsDBNull(rs.Fields(s_PROJ_STGPBYTY).Value) = False, rs.Fields(s_PROJ_STGPBYTY).Value, DEFAULT_StatisticsGroupByType))

            ' A null count becomes CInt(Nothing), which is 0. Because this assignment goes through
            ' the property setter, loading the settings also writes the count back to CSET.
            NumberOfCalculationsPerformed = CInt(IIf(IsDBNull(rs.Fields(s_PROJ_NOCALCS).Value) = False, rs.Fields(s_PROJ_NOCALCS).Value, Nothing))

            ' Null text columns convert to Nothing rather than an empty string. Len of Nothing is
            ' 0, so Validate still treats these as missing.
            RangeGroupByTable = CStr(IIf(IsDBNull(rs.Fields(s_PROJ_RGGBT).Value) = False, rs.Fields(s_PROJ_RGGBT).Value, Nothing))
            RangeGroupByDataField = CStr(IIf(IsDBNull(rs.Fields(s_PROJ_RGGBF).Value) = False, rs.Fields(s_PROJ_RGGBF).Value, Nothing))
            RangeGroupByDepthField = CStr(IIf(IsDBNull(rs.Fields(s_PROJ_RGGBD).Value) = False, rs.Fields(s_PROJ_RGGBD).Value, Nothing))
            RangeGroupByBottomField = CStr(IIf(IsDBNull(rs.Fields(s_PROJ_RGGBB).Value) = False, rs.Fields(s_PROJ_RGGBB).Value, Nothing))
            RangeIncludeBounds = CStr(IIf(IsDBNull(rs.Fields(s_INCLUDE_BOUNDS).Value) = False, rs.Fields(s_INCLUDE_BOUNDS).Value, Nothing))

            ' A null depth reads as 0.0, not as the -9.0E+99 value that Validate tests for.
            DepthGroupByDepth = CDbl(IIf(IsDBNull(rs.Fields(s_PROJ_DPGBD).Value) = False, rs.Fields(s_PROJ_DPGBD).Value, 0.0))
            DepthGroupBySign = CStr(IIf(IsDBNull(rs.Fields(s_PROJ_DPGBS).Value) = False, rs.Fields(s_PROJ_DPGBS).Value, Nothing))

            MinimumPopulation = CInt(IIf(IsDBNull(rs.Fields(s_PROJ_MINN).Value) = False, rs.Fields(s_PROJ_MINN).Value, DEFAULT_MinimumPopulation))
            LandUse = CStr(IIf(IsDBNull(rs.Fields(s_PROJ_LDUS).Value) = False, rs.Fields(s_PROJ_LDUS).Value, Nothing))

            SuppressMessageBox = CBool(IIf(IsDBNull(rs.Fields(CSettings.s_PROJ_SPMB).Value) = False, rs.Fields(CSettings.s_PROJ_SPMB).Value, False))
            DetectOutliers = CBool(IIf(IsDBNull(rs.Fields(s_PROJ_EXOUT).Value) = False, rs.Fields(s_PROJ_EXOUT).Value, False))
            'Default value is True.
            AutomaticallyExcludeOutliers = CBool(IIf(IsDBNull(rs.Fields(s_CSET_AUTO_EXCLUDE).Value) = False, rs.Fields(s_CSET_AUTO_EXCLUDE).Value, True))
            UpperPercentileBound = CShort(IIf(IsDBNull(rs.Fields(s_PROJ_USNO).Value) = False, rs.Fields(s_PROJ_USNO).Value, DEFAULT_UpperPercentileBound))
            LevelOfSignificance = CShort(IIf(IsDBNull(rs.Fields(s_PROJ_CRA).Value) = False, rs.Fields(s_PROJ_CRA).Value, DEFAULT_CriticalA))
            SuppressCalcOnSave = CBool(IIf(IsDBNull(rs.Fields(s_PROJ_SPCALC).Value) = False, rs.Fields(s_PROJ_SPCALC).Value, False))
            NonDetectPercent = CShort(IIf(IsDBNull(rs.Fields(s_NDT_PCT).Value) = False, rs.Fields(s_NDT_PCT).Value, DEFAULT_NdtPercent))
            ' Derived here rather than read from the table: a stored 25 gives 0.25.
            _NonDetectFactor = CDbl(NonDetectPercent / 100.0)
            HasNdtPercent = True

            ExcludeNonDetects = CBool(IIf(IsDBNull(rs.Fields(s_NDT_Exclude).Value) = False, rs.Fields(s_NDT_Exclude).Value, False))
            TestScenario = CStr(IIf(IsDBNull(rs.Fields(s_TEST_SCENARIO).Value) = False, rs.Fields(s_TEST_SCENARIO).Value, ""))

            ' Not a CSET column; reset on each load.
            _MaximumPopulation = 5000

        Catch ex As Exception
            ' Only the message text is carried into the new exception, prefixed with the method
            ' name.
            Throw New Exception("Error in Settings.GetSettings:" & ex.Message)
        Finally
            ' Runs on both paths, so the recordset is passed to RecordsetClose even when a field
            ' read fails; rs starts as Nothing in case OpenRecordset itself throws.
            RecordsetClose(rs)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the in-memory settings back to the first row of CSET. PROJ_STATS is not selected, and
    ''' the calculation count is not written here because its property setter already saves it.
    ''' </summary>
    Friend Sub SaveSettings()

        Dim rs As Recordset = Nothing
        Dim sql As String

        Try

            sql = "SELECT " & s_PROJ_LDUS & ", " _
                            & s_PROJ_EXOUT & ", " _
                            & s_CSET_AUTO_EXCLUDE & "," _
                            & s_PROJ_STGPBYTY & ", " _
                            & s_PROJ_RGGBT & ", " _
                            & s_PROJ_RGGBF & ", " _
                            & s_PROJ_RGGBD & ", " _
                            & s_PROJ_RGGBB & ", " _
                            & s_INCLUDE_BOUNDS & ", " _
                            & s_PROJ_DPGBD & ", " _
                            & s_PROJ_DPGBS & ", " _
                            & s_PROJ_USNO & ", " _
                            & s_PROJ_CRA & ", " _
                            & s_PROJ_MINN & ", " _
                            & s_PROJ_LDUS & ", " _
                            & s_PROJ_SPMB & ", " _
                            & s_PROJ_SPCALC & ", " _
                            & s_PROJ_NOCALCS & ", " _
                            & s_NDT_PCT & ", " _
                            & s_NDT_Exclude & ", " _
                            & s_TEST_SCENARIO & " " _
                            & "FROM " & s_Table_CSET


            rs = goBelleliaRulesData.CurrentProject.OpenRecordset(sql, RecordsetTypeEnum.dbOpenDynaset)

            ' DAO requires Edit before field values can be assigned, and nothing reaches the table
            ' until Update below.
            rs.Edit()

            rs.Fields(s_PROJ_LDUS).Value = LandUse
            rs.Fields(s_PROJ_STGPBYTY).Value = GroupByType


            rs.Fields(CSettings.s_PROJ_RGGBT).Value = RangeGroupByTable
            rs.Fields(CSettings.s_PROJ_RGGBF).Value = RangeGroupByDataField
            rs.Fields(CSettings.s_PROJ_RGGBD).Value = RangeGroupByDepthField
            rs.Fields(CSettings.s_PROJ_RGGBB).Value = RangeGroupByBottomField
            'Save the changes made on the user interface
            'to the CSET table.
            rs.Fields(CSettings.s_INCLUDE_BOUNDS).Value = RangeIncludeBounds

            ' Written as held in memory, so the 0.0 fallback from a null depth column is saved as
            ' 0.
            rs.Fields(CSettings.s_PROJ_DPGBD).Value = DepthGroupByDepth
            rs.Fields(CSettings.s_PROJ_DPGBS).Value = DepthGroupBySign
            rs.Fields(CSettings.s_PROJ_USNO).Value = UpperPercentileBound
            rs.Fields(CSettings.s_PROJ_CRA).Value = LevelOfSignificance
            rs.Fields(CSettings.s_PROJ_MINN).Value = MinimumPopulation
            rs.Fields(CSettings.s_PROJ_EXOUT).Value = DetectOutliers
            rs.Fields(CSettings.s_CSET_AUTO_EXCLUDE).Value = AutomaticallyExcludeOutliers

            ' Only the percentage is saved; NonDetectFactor is derived again on the next load.
            rs.Fields(CSettings.s_NDT_PCT).Value = NonDetectPercent
            rs.Fields(CSettings.s_NDT_Exclude).Value = ExcludeNonDetects
            rs.Fields(CSettings.s_PROJ_SPCALC).Value = SuppressCalcOnSave
            rs.Fields(CSettings.s_PROJ_SPMB).Value = SuppressMessageBox
            'Save the test scenario in the CSET table.
            rs.Fields(CSettings.s_TEST_SCENARIO).Value = TestScenario


            ' Commits all assignments in one step; if any assignment above throws, Update is
            ' skipped and nothing from this call is committed.
            rs.Update()

        Catch ex As Exception
            Throw New Exception("Error in Settings.SaveSettings:" & ex.Message)
        Finally
            RecordsetClose(rs)
        End Try

    End Sub

#End Region

#Region "Validate"

    ''' <summary>
    ''' Writes NumberOfCalculationsPerformed into PROJ_NOCALCS with an UPDATE that has no WHERE
    ''' clause, so every CSET row receives the same value. A count of 12 produces UPDATE [CSET] SET
    ''' PROJ_NOCALCS = 12;
    ''' </summary>
    Private Sub UpdateCalcNumber()

        Dim rs As Recordset = Nothing
        Dim sql As String = ""
        Dim tableCaption As String = ""

        Try

            tableCaption = s_Table_CSET

            sql = "UPDATE " _
                    & "[" & tableCaption & "] " _
                    & "SET " _
                    & s_PROJ_NOCALCS & " = " & NumberOfCalculationsPerformed.ToString & ";"

            goBelleliaRulesData.CurrentProject.Execute(sql)
        Catch ex As Exception
            Throw New Exception("Error in Settings.UpdateCalcNumber:" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reloads the settings and checks them, leaving gbError True if any check fails. gbError is
    ''' reset first and afterwards only ever set to True, so a later passing check never clears an
    ''' earlier failure. Because GetSettings runs first, unsaved in-memory changes are replaced by
    ''' the stored values before anything is checked.
    ''' </summary>
    Friend Sub Validate()

        gbError = False

        Dim LandUseMessage As String

        Try
            GetSettings()


            'Fixes invalid field name on CNMT table
            If goBelleliaRulesData.ProjectTableFieldExistsFnB("CNMT", "SPEC_REF") Then
                ' SPEC_REF takes precedence when both fields exist; if neither exists,
                ' ms_CNMT_SPEC_REF keeps its previous value.
                ms_CNMT_SPEC_REF = "SPEC_REF"
            ElseIf goBelleliaRulesData.ProjectTableFieldExistsFnB("CNMT", "CLSS_SPEC_REF") Then
                ms_CNMT_SPEC_REF = "CLSS_SPEC_REF"
            End If

            ' Depth grouping needs both a depth and a sign. -9.0E+99 is the only depth treated as
            ' missing, so a null column, which loads as 0.0, passes the depth test. This branch
            ' always shows a message box, even when SuppressMessageBox is set.
            If GroupByType = s_GBT_Depth And (DepthGroupByDepth = -9.0E+99 Or Len(DepthGroupBySign) = 0) Then
                MsgBox("You have selected 'Statistics Group By Type' = 'Depth', but not provided a 'Depth Group By Depth' or 'Depth Group By Sign' on the " & GetTableCaption(s_Table_CSET) & " Table.", MsgBoxStyle.Exclamation, "belleLia Contaminated Land Tool")
                gbError = True
            ElseIf Settings.GroupByType = s_GBT_Range Then
                ' All four range fields must be non-empty; if any one is missing,
                ' IsValidRangeGroup is not called.
                If Len(RangeGroupByTable) = 0 Or Len(RangeGroupByDataField) = 0 Or Len(RangeGroupByDepthField) = 0 Or Len(RangeGroupByBottomField) = 0 Then

                    ' With messages suppressed, the text is stored in ErrorMessage instead of
                    ' being shown.
                    If Settings.SuppressMessageBox = True Then
                        goBelleliaRulesData.ErrorMessage = "You have selected 'Statistics Group By Type' = 'Range', but not provided a 'Range Group By'  Info on the " & GetTableCaption(s_Table_CSET) & " Table."
                    Else
                        MsgBox("You have selected 'Statistics Group By Type' = 'Range', but not provided a 'Range Group By'  Info on the " & GetTableCaption(s_Table_CSET) & " Table.", MsgBoxStyle.Exclamation, "belleLia Contaminated Land Tool")
                    End If

                    gbError = True
                Else
                    If Not Validation.IsValidRangeGroup() Then
                        gbError = True
                    End If
                End If
            End If


            ' The land use check runs whatever the group-by checks found. An empty CSET land use
            ' is accepted when LandUseDataExists reports land use data elsewhere; otherwise the
            ' message names the LOCA and POINT captions the user must fill in.
            If Len(LandUse) = 0 Then

                If dalnoNex.QUANELIN.LandUse.LandUseDataExists() Then
                    ' No Land Use error is raised here; an error already raised by the Depth or
                    ' Range checks above is kept.
                Else
                    LandUseMessage = "You must provide a Land Use on the " & GetTableCaption(s_Table_CSET) & " Table, or define " & GetFieldCaption("LOCA", "ItemKey") & " with Threshold Sets on the " & GetTableCaption("LOCA") & " Table and set a " & GetFieldCaption("POINT", "HOLE_LOCA") & " for each " & GetFieldCaption("POINT", "PointID") & " on the " & GetTableCaption("POINT") & " table."
                    If Settings.SuppressMessageBox = True Then
                        goBelleliaRulesData.ErrorMessage = LandUseMessage
                    Else
                        MsgBox(LandUseMessage, MsgBoxStyle.Exclamation, "belleLia Contaminated Land Tool")
                    End If
                    gbError = True
                End If
            End If


        Catch ex As Exception
            ' The exception is shown and not rethrown, so gbError is set to report the failure.
            MessageBox.Show("Error in ValidateSettings: " & ex.Message, "belleLia Contaminated Land Tool", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gbError = True
        End Try

    End Sub


#End Region

End Class
