Namespace Global.dalnoNex.IDAO
    ''' <summary>The fields of a table, index, relation, query or recordset.</summary>
    Public Interface IFields
        Inherits Collections.IEnumerable
        Event Field_Append(pvoFields As IFields, pvoField As IField)
        Event Field_Delete(pvoFields As IFields, pvsFieldName As String)
        Event Field_Rename(pvoFields As IFields, pvsOldName As String, pvsNewName As String)
        Event Field_Property_Append(pvoFields As IFields, pvoProperty As IProperty)
        Event Field_Property_Delete(pvoFields As IFields, pvsPropertyName As String)
        ReadOnly Property Count As Integer
        ReadOnly Property Exists(pvsFieldName As String) As Boolean
        Default ReadOnly Property Item(pvoIndex As Object) As IField
        Property Items As VBA.Collection
        Sub Append(pvoField As IField)
        Sub Delete(pvsName As String)
        Sub Refresh()
    End Interface

    Public Interface IField
        Event Field_Rename(pvsOldName As String, pvsNewName As String)
        Event Field_Property_Append(pvoProperty As IProperty)
        Event Field_Property_Delete(pvsName As String)
        Property AllowZeroLength As Boolean
        Property Attributes As Integer
        Property Caption As String
        Property CaptionIsVertical As Boolean
        ReadOnly Property DataUpdatable As Boolean
        Property DefaultValue As String
        Property Description As String
        ReadOnly Property FieldSize As Integer
        Property ForeignName As String
        ReadOnly Property GetChunk(pvlOffset As Integer, pvlNumBytes As Integer) As Object
        ReadOnly Property IsModified As Boolean
        Property Name As String
        Property OrdinalPosition As Integer
        Property Properties As IProperties
        Property Required As Boolean
        Property Size As Integer
        ReadOnly Property SourceField As String
        ReadOnly Property SourceTable As String
        Property Type As IDAO_Constants.DataTypeEnum
        Property ValidateOnSet As Boolean
        Property ValidationRule As String
        Property ValidationText As String
        Property Value As Object
        Sub AppendChunk(psSource As Object)
        Function CreateProperty(Optional pvsName As String = Nothing, Optional pveType As IDAO_Constants.DataTypeEnum = IDAO_Constants.DataTypeEnum.dbTypeNotSet, Optional pvsValue As String = Nothing, Optional pvbDDL As Boolean = False) As IProperty
        Sub SetValueObject(pvoValue As Object)
    End Interface
End Namespace
