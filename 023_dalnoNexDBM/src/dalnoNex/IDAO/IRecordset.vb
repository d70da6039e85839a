Namespace Global.dalnoNex.IDAO
    Public Interface IRecordsets
        Inherits Collections.IEnumerable
        ReadOnly Property Count As Integer
        ReadOnly Property Item(pvoIndex As Object) As IRecordset
        Sub Append(ByRef pvoRecordset As IRecordset)
        Function Exists(pvsName As String) As Boolean
    End Interface

    ''' <summary>The rows of a table or query, with a current record.</summary>
    Public Interface IRecordset
        Event Recordset_Close()
        Property AbsolutePosition As Integer
        ReadOnly Property BOF As Boolean
        ReadOnly Property Bookmark As String
        ReadOnly Property Clone As IRecordset
        ReadOnly Property DateCreated As Date
        ReadOnly Property EditMode As IDAO_Constants.EditModeEnum
        ReadOnly Property EOF As Boolean
        Property Fields As IFields
        Property Filter As String
        ReadOnly Property GetRows(Optional pviNumRows As Integer = -1) As Object(,)
        Property Index As String
        ReadOnly Property LastModified As String
        ReadOnly Property LastUpdated As Date
        ReadOnly Property Name As String
        ReadOnly Property NoMatch As Boolean
        ReadOnly Property OpenRecordset(Optional pveType As IDAO_Constants.RecordsetTypeEnum = IDAO_Constants.RecordsetTypeEnum.dbNotSet, Optional pveOptions As IDAO_Constants.RecordsetOptionEnum = IDAO_Constants.RecordsetOptionEnum.dbNotSet) As IRecordset
        Property Properties As IProperties
        ReadOnly Property RecordCount As Integer
        Property Sort As String
        ReadOnly Property Transactions As Boolean
        ReadOnly Property Type As Object
        ReadOnly Property Updatable As Boolean
        ReadOnly Property ValidationRule As String
        ReadOnly Property ValidationText As String
        Sub AddNew()
        Sub Cancel()
        Sub CancelUpdate()
        Sub Close()
        Sub Delete()
        Sub Edit()
        Sub FindFirst(pvsCriteria As String)
        Sub FindLast(pvsCriteria As String)
        Sub FindNext(pvsCriteria As String)
        Sub FindPrevious(pvsCriteria As String)
        Sub Move(pviRows As Integer)
        Sub Move(pviRows As Integer, pvoBookmark As String)
        Sub MoveFirst()
        Sub MoveLast()
        Sub MoveNext()
        Sub MovePrevious()
        Sub ReQuery()
        Sub Seek(pvsComparison As String, pvsKey1 As String, Optional pvsKey2 As String = Nothing, Optional pvsKey3 As String = Nothing,
            Optional pvsKey4 As String = Nothing, Optional pvsKey5 As String = Nothing, Optional pvsKey6 As String = Nothing,
            Optional pvsKey7 As String = Nothing, Optional pvsKey8 As String = Nothing, Optional pvsKey9 As String = Nothing,
            Optional pvsKey10 As String = Nothing)
        Sub Update()
    End Interface
End Namespace
