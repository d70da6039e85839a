Imports dalnoNex.DBM
Namespace Global.dalnoNex.IDAO
    ''' <summary>A property of a database object (DAO's Property).</summary>
    Public Interface IProperty
        ''' <summary>
        ''' Inherited is read-only, so a caller can check it but cannot set it through this
        ''' interface.
        ''' </summary>
        ReadOnly Property Inherited As Boolean
        Property Name As String
        Property Type As IDAO_Constants.DataTypeEnum
        Property Value As Object
    End Interface

    ''' <summary>The properties of a database object.</summary>
    Public Interface IProperties
        Inherits Collections.IEnumerable
        ''' <summary>
        ''' The Append event carries the whole property, but the Delete event carries only the
        ''' removed name.
        ''' </summary>
        Event Property_Append(pvoProperty As IProperty)
        Event Property_Delete(pvsPropertyName As String)
        ReadOnly Property Count As Integer
        ''' <summary>
        ''' Because the index is typed Object, which kinds of key it accepts is left to the
        ''' implementation.
        ''' </summary>
        Default ReadOnly Property Item(pvoIndex As Object) As IProperty
        Sub Append(pvoProperty As IProperty)
        ''' <summary>
        ''' The name is passed ByRef, so an implementation may change the caller's variable, unlike
        ''' the ByVal name given to Exists.
        ''' </summary>
        Sub Delete(ByRef pvsName As String)
        Function Exists(pvsPropertyName As String) As Boolean
        Sub Refresh()
    End Interface
End Namespace
