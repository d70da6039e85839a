Namespace Global.dalnoNex.IDAO
    ''' <summary>Opens and creates databases of one engine (DAO, or the .NET data providers).</summary>
    Public Interface IDatabaseManager
        ReadOnly Property CreateDatabase(pvsName As String, pveLocale As LanguageConstants.ABX_DB_LANGUAGE_ENUM, Optional pveOptions As IDAO_Constants.DatabaseTypeEnum = IDAO_Constants.DatabaseTypeEnum.dbVersion30) As IDatabase
        ReadOnly Property Databases As IDatabases
        ReadOnly Property OpenDatabase(pvsName As String, Optional pvbExclusive As Boolean = False, Optional pvbReadOnly As Boolean = False, Optional pvsConnect As String = "") As IDatabase
        Sub BeginTrans()
        Sub CommitTrans()
        Sub CompactDatabase(pvsSrcName As String, pvsDstName As String, Optional pvsLocale As String = Nothing, Optional pveOptions As IDAO_Constants.DatabaseTypeEnum = IDAO_Constants.DatabaseTypeEnum.dbSameAsSourceDb)
        Sub Rollback()
    End Interface

    Public Interface IDatabases
        Inherits Collections.IEnumerable
        ReadOnly Property Count As Integer
        ReadOnly Property Item(pviIndex As Integer) As IDatabase
        ReadOnly Property Item(pvsIndex As String) As IDatabase
        Sub Add(poDatabase As IDatabase)
        Function Exists(pvsName As String) As Boolean
    End Interface

    ''' <summary>An open database and its definitions.</summary>
    Public Interface IDatabase
        Event Database_Close()
        Property Connection As RAL.CRALConnection
        ReadOnly Property Name As String
        ReadOnly Property Properties As IProperties
        ReadOnly Property QueryDefs As IQuerydefs
        ReadOnly Property RecordSets As IRecordsets
        ReadOnly Property Relations As IRelations
        ReadOnly Property TableDefs As ITabledefs
        ReadOnly Property Transactions As Boolean
        ReadOnly Property Updatable As Boolean
        ReadOnly Property Version As String
        Sub Close()
        Function CreateProperty(Optional pvsName As String = Nothing, Optional pveType As IDAO_Constants.DataTypeEnum = IDAO_Constants.DataTypeEnum.dbTypeNotSet, Optional pvoValue As Object = Nothing, Optional pvbDDL As Boolean = False) As IProperty
        Function CreateQueryDef(pvsName As String, pvsSQL As String) As IQuerydef
        Function CreateRelation(pvsName As String) As IRelation
        Function CreateTableDef(Optional pvsTableName As String = Nothing) As ITabledef
        Sub Execute(pvsSource As String, Optional pveOptions As IDAO_Constants.RecordsetOptionEnum = IDAO_Constants.RecordsetOptionEnum.dbNotSet)
        Function LanguageEnumToString(pveEnum As LanguageConstants.ABX_DB_LANGUAGE_ENUM) As String
        Sub NewPassword(pvsOldPassword As String, pvsNewPassword As String)
        Function OpenRecordset(pvsSource As String, Optional pveType As IDAO_Constants.RecordsetTypeEnum = IDAO_Constants.RecordsetTypeEnum.dbNotSet, Optional pveOptions As IDAO_Constants.RecordsetOptionEnum = IDAO_Constants.RecordsetOptionEnum.dbNotSet) As IRecordset
    End Interface
End Namespace
