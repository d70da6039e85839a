Namespace Global.dalnoNex.IDAO
    Public Interface IIndexes
        Inherits Collections.IEnumerable
        Event Index_Append(pvoIndexes As IIndexes, pvoIndex As IIndex)
        Event Index_Delete(pvoIndexes As IIndexes, pvsIndexName As String)
        Event Index_Rename(pvoIndexes As IIndexes, pvsOldname As String, pvsNewName As String)
        Event Index_Field_Append(pvoIndex As IIndex, pvoField As IField)
        Event Index_Field_Delete(pvoIndex As IIndex, pvsFieldName As String)
        Event Index_Field_Rename(pvoIndex As IIndex, pvsOldName As String, pvsNewName As String)
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(pvoIndex As Object) As IIndex
        Sub Append(pvoIndex As IIndex)
        Sub Delete(pvsName As String)
        Function Exists(pvsIndexName As String) As Boolean
        Sub Refresh()
    End Interface

    Public Interface IIndex
        Event Index_Rename(pvoIndex As IIndex, pvsOldName As String, pvsNewName As String)
        Event Index_Field_Append(pvoIndex As IIndex, pvoField As IField)
        Event Index_Field_Delete(pvoIndex As IIndex, pvsFieldName As String)
        Event Index_Field_Rename(pvoIndex As IIndex, pvsOldName As String, pvsNewName As String)
        Property Clustered As Boolean
        ReadOnly Property DistinctCount As Integer
        Property Fields As IFields
        ReadOnly Property Foreign As Boolean
        Property IgnoreNulls As Boolean
        Property Name As String
        Property Primary As Boolean
        Property Properties As IProperties
        Property Required As Boolean
        Property Unique As Boolean
        Function CreateField(Optional pvsName As String = Nothing, Optional pveType As IDAO_Constants.DataTypeEnum = IDAO_Constants.DataTypeEnum.dbTypeNotSet, Optional pvlSize As Integer = -1) As IField
    End Interface
End Namespace
