Namespace Global.dalnoNex.IDAO
    Public Interface IQuerydefs
        Inherits Collections.IEnumerable
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(pvoIndex As Object) As IQuerydef
        Sub Append(pvoQueryDef As IQuerydef)
        Sub Delete(pvsObjectName As String)
        Function Exists(pvsName As String) As Boolean
        Sub Refresh()
    End Interface

    ''' <summary>A stored query: its name, SQL, fields and properties.</summary>
    Public Interface IQuerydef
        Property Connect As String
        ReadOnly Property DateCreated As Date
        Property Fields As IFields
        ReadOnly Property LastUpdated As Date
        Property Name As String
        Property Properties As IProperties
        Property SQL As String
        ReadOnly Property Type As Short
        ReadOnly Property Updatable As Boolean
        Sub Close()
        Function CreateProperty(Optional pvsName As String = "", Optional pveType As IDAO_Constants.DataTypeEnum = IDAO_Constants.DataTypeEnum.dbTypeNotSet, Optional pvoValue As Object = "", Optional pvbDDL As Boolean = False) As IProperty
        Sub Execute(pvsSource As String, pveOptions As Object)
        Function OpenRecordset(pvsSource As String, pveType As Object, pveOptions As Object, pveLockEdits As Object) As IRecordset
        Function ToXml() As Xml.XmlDocument
    End Interface
End Namespace
