' Holds a relation's description: its name, the table and foreign table names, attributes, and its
' Fields and Properties collections. Those collections stay Nothing until assigned. Renaming
' raises Relation_Rename so listeners can follow the change, and CreateField builds a new Field
' for the caller to append.
Imports System.Runtime.InteropServices
Imports dalnoNex.IDAO


Namespace Any
<ClassInterface(ClassInterfaceType.AutoDual)> Friend Class Relation
    Implements IRelation
    Public Property Attributes As Integer = 0 Implements IRelation.Attributes
    '---------------------------------------------------------------------------------------------------
    Public Function CreateField(Optional pvsName As String = vbNullString, Optional pveType As IDAO_Constants.DataTypeEnum = IDAO_Constants.DataTypeEnum.dbTypeNotSet, Optional pvlSize As Integer = -1) As IField Implements IRelation.CreateField
        Try
            ' Only builds a Field from the arguments; it is not added to Fields, so the caller
            ' must append it. With no arguments the name is vbNullString, the type dbTypeNotSet
            ' and the size -1.
            Dim Field As New Field(pvsName, pveType, pvlSize)
            Return Field
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
        End Try

    End Function
    '------------------------------------------------------------------------------------
    Friend Event Relation_Field_Append As IRelation.Relation_Field_AppendEventHandler
    '------------------------------------------------------------------------------------
    Friend Event Relation_Field_Delete As IRelation.Relation_Field_DeleteEventHandler
    '------------------------------------------------------------------------------------
    Friend Event Relation_Field_Rename As IRelation.Relation_Field_RenameEventHandler
    '------------------------------------------------------------------------------------
    Public Property Fields As IFields Implements IRelation.Fields
        Get
            ' No collection is created here, so Fields must be assigned before code uses members
            ' such as Count.
            Return _Fields
        End Get
        Set(value As IFields)
            _Fields = value
        End Set
    End Property
    Private _Fields As Fields = Nothing
    '------------------------------------------------------------------------------------
    Public Property ForeignTable As String = "" Implements IRelation.ForeignTable
    '------------------------------------------------------------------------------------
    Friend Event Relation_Rename As IRelation.Relation_RenameEventHandler
	'------------------------------------------------------------------------------------
	Public Property Name As String Implements IDAO.IRelation.Name
		Get
            Return _Name
		End Get
        Set(value As String)
            ' The event fires before the new name is stored. Handlers therefore get the old and
            ' new names while Name still returns the old one, and it fires even when both are
            ' equal.
            RaiseEvent Relation_Rename(_Name, value)
            _Name = value

        End Set
    End Property
    '-----------------------------------------------------------------------------------
    Private _Name As String = ""
    '------------------------------------------------------------------------------------
    Public Property Properties As IProperties Implements IRelation.Properties
        Get
            Return _Properties
        End Get
        Set(value As IProperties)
            _Properties = value
        End Set
    End Property
    Private _Properties As Properties = Nothing
    '------------------------------------------------------------------------------------
	Public Property Table As String = "" Implements IDAO.IRelation.Table

End Class
End Namespace
