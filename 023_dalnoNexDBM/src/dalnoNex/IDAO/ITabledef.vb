Namespace Global.dalnoNex.IDAO
    Public Interface ITabledefs
        Inherits Collections.IEnumerable
        Event Table_Append(dbObject As ITabledef)
        Event Table_Delete(dbObject As ITabledef)
        Event Table_Rename(dbObject As ITabledef, sOldName As String)
        Event Table_Field_Append(pro_Object As Object, pvoField As IField)
        Event Table_Field_Delete(pro_Object As Object, pvoField As IField)
        Event Table_Field_Rename(pvoField As IField, sOldName As String)
        Event Table_Field_Property_Append(pro_Object As Object, pvoField As IField, pvoProp As IProperty)
        Event Table_Field_Property_Delete(pro_Object As Object, pvoField As IField, pvoProp As IProperty)
        Event Table_Index_Append(pro_Object As Object, pvoIdx As IIndex)
        Event Table_Index_Delete(pro_Object As Object, pvoIdx As IIndex)
        Event Table_Index_Rename(pvoIdx As IIndex, sOldName As String)
        Event Table_Index_Field_Append(pro_Object As Object, pvoIdx As IIndex, pvoIdxField As IField)
        Event Table_Index_Field_Delete(pro_Object As Object, pvoIdx As IIndex, pvoIdxField As IField)
        Event Table_Index_Field_Rename(pro_Object As Object, pvoIdx As IIndex, pvoIdxField As IField, sOldName As String)
        Event Table_Property_Append(pro_Object As Object, pvoProp As IProperty)
        Event Table_Property_Delete(pro_Object As Object, pvoProp As IProperty)
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(pvoIndex As Object) As ITabledef
        Sub Append(proTableDef As ITabledef)
        Sub Delete(pvsName As String)
        Function Exists(pvsName As String) As Boolean
        Sub Refresh()
    End Interface

    ''' <summary>A table definition: its fields, indexes and properties.</summary>
    Public Interface ITabledef
        Event Table_Rename(pvoItem As Object, pvsOldName As String)
        Event Table_Field_Append(pvoItem As Object)
        Event Table_Field_Delete(pvoItem As Object)
        Event Table_Field_Rename(pvoItem As Object, pvsOldName As String)
        Event Table_Field_Property_Append(pvoItem As Object, pvsPropertyName As String)
        Event Table_Field_Property_Delete(pvoItem As Object, pvsPropertyName As String)
        Event Table_Index_Append(pvoItem As Object)
        Event Table_Index_Delete(pvoItem As Object)
        Event Table_Index_Rename(pvoItem As Object, pvsOldName As String)
        Event Table_Index_Field_Append(pvoItem As Object, pvsPropertyName As String)
        Event Table_Index_Field_Delete(pvoItem As Object, pvsPropertyName As String)
        Event Table_Index_Field_Rename(pvoItem As Object, pvsOldName As String)
        Event Table_Property_Append(pvoItem As Object)
        Event Table_Property_Delete(pvoItem As Object)
        Property Attributes As Integer
        Property Connect As String
        ReadOnly Property DateCreated As Object
        Property Fields As IFields
        Property Indexes As IIndexes
        ReadOnly Property LastUpdated As Object
        Property Name As String
        Property Properties As IProperties
        ReadOnly Property RecordCount As Integer
        Property SourceTableName As String
        ReadOnly Property Updatable As Boolean
        Property ValidationRule As String
        Property ValidationText As String
        Function CreateField(Optional pvsName As String = Nothing, Optional pveType As IDAO_Constants.DataTypeEnum = IDAO_Constants.DataTypeEnum.dbTypeNotSet, Optional pvlSize As Integer = -1) As IField
        Function CreateIndex(Optional pvsName As String = Nothing) As IIndex
        Function CreateProperty(Optional pvsName As String = Nothing, Optional pveType As IDAO_Constants.DataTypeEnum = IDAO_Constants.DataTypeEnum.dbTypeNotSet, Optional pvoValue As Object = Nothing, Optional pvbDDL As Boolean = False) As IProperty
        Function OpenRecordset(Optional pveType As IDAO_Constants.RecordsetTypeEnum = IDAO_Constants.RecordsetTypeEnum.dbNotSet, Optional pveOptions As IDAO_Constants.RecordsetOptionEnum = IDAO_Constants.RecordsetOptionEnum.dbNotSet) As IRecordset
    End Interface
End Namespace
