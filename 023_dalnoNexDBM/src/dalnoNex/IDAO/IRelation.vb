Namespace Global.dalnoNex.IDAO
    Public Interface IRelations
        Inherits Collections.IEnumerable
        Event Relation_Append(pvoRelation As IRelation)
        Event Relation_Delete(pvoRelation As IRelation)
        Event Relation_Rename(pvoRelation As IRelation, psOldName As String)
        Event Relation_Field_Append(pvoRelation As IRelation, pvoField As IField)
        Event Relation_Field_Delete(pvoRelation As IRelation, pvoField As IField)
        Event Relation_Field_Rename(pvoRelation As IRelation, pvoField As IField)
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(pvoIndex As Object) As IRelation
        Sub Append(pvoRelation As IRelation)
        Sub Delete(pvsName As String)
        Function Exists(pvsRelationName As String) As Boolean
        Sub Refresh()
    End Interface

    ''' <summary>A relation between a table (Table) and the table that refers to it (ForeignTable).</summary>
    Public Interface IRelation
        Event Relation_Rename(sender As IRelation, e As DAOEvents.Relation_Rename_EventArgs)
        Event Relation_Field_Append(sender As IRelation, e As DAOEvents.Relation_Field_Append_EventArgs)
        Event Relation_Field_Delete(sender As IRelation, e As DAOEvents.Relation_Field_Delete_EventArgs)
        Event Relation_Field_Rename(sender As IRelation, e As DAOEvents.Relation_Field_Rename_EventArgs)
        Property Attributes As Integer
        Property Fields As IFields
        Property ForeignTable As String
        Property Name As String
        Property Properties As IProperties
        Property Table As String
        Function CreateField(Optional pvsName As String = Nothing, Optional pveType As IDAO_Constants.DataTypeEnum = IDAO_Constants.DataTypeEnum.dbTypeNotSet, Optional pvlSize As Integer = -1) As IField
    End Interface
End Namespace

Namespace Global.dalnoNex.IDAO.DAOEvents
    Public Class Relation_Rename_EventArgs : Inherits EventArgs : End Class
    Public Class Relation_Field_Append_EventArgs : Inherits EventArgs : End Class
    Public Class Relation_Field_Delete_EventArgs : Inherits EventArgs : End Class
    Public Class Relation_Field_Rename_EventArgs : Inherits EventArgs : End Class
End Namespace
