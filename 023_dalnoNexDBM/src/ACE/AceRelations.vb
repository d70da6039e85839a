' Wraps a DAO Relations collection behind IDAO.IRelations and converts between DAO relations and
' AceRelation wrappers at the boundary. Append goes the other way: it unwraps an AceRelation
' through DaoObject before handing it to DAO. Item and the enumerator build a new AceRelation for
' each element they return. The enumerator reads the same live DAO collection by index, not a
' snapshot. DAO failures are rethrown as Exception with a member-named prefix.
Option Explicit On

Imports System.Collections.Generic
Imports DAO = Microsoft.Office.Interop.Access.Dao
Imports dalnoNex.DBM.ACE.AceRelationsEnumerator


Namespace ACE
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class AceRelations
    Implements IDAO.IRelations

#Region "Member Variables"
    Private _Relations As DAO.Relations = Nothing
#End Region

#Region "Constructors"
    Public Sub New()

    End Sub
    Public Sub New(ByVal pRelations As DAO.Relations)
        Try
            _Relations = pRelations

        Catch ex As Exception
            Throw New Exception("Error in New(relations): " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Methods"
    Public Sub Append(pvoRelation As IDAO.IRelation) Implements IDAO.IRelations.Append
        Try
            ' CType only succeeds for AceRelation instances; any other IRelation implementation
            ' raises InvalidCastException, which reaches the caller as "Error in Append(): ...".
            _Relations.Append(CType(pvoRelation, AceRelation).DaoObject)
        Catch ex As Exception
            Throw New Exception("Error in Append(): " & ex.Message)
        End Try
    End Sub
    Public Sub Delete(pvsName As String) Implements IDAO.IRelations.Delete
        Try
            ' Removal is by name; a name DAO cannot find raises a DAO error, rethrown with the
            ' Delete prefix.
            _Relations.Delete(pvsName)

        Catch ex As Exception
            Throw New Exception("Error in Delete(): " & ex.Message)
        End Try
    End Sub
    Public Function Exists(pvsRelationName As String) As Boolean Implements IDAO.IRelations.Exists
        Throw New System.NotImplementedException("Exists()")
    End Function
    Public Function GetEnumerator() As IEnumerator Implements IDAO.IRelations.GetEnumerator
        Try
            ' The enumerator gets the same DAO collection, so appending or deleting relations
            ' while iterating shifts the indices it walks.
            GetEnumerator = New AceRelationsEnumerator(_Relations)

        Catch ex As Exception
            Throw New Exception("Error in GetEnumerator(): " & ex.Message)
        End Try
    End Function
    Public Sub Refresh() Implements IDAO.IRelations.Refresh
        Try
            ' Reloads the collection from the database so Count and Item reflect relations changed
            ' elsewhere.
            _Relations.Refresh()

        Catch ex As Exception
            Throw New Exception("Error in Refresh(): " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Events"
    Friend Event Relation_Append(pvoRelation As IDAO.IRelation) Implements IDAO.IRelations.Relation_Append
    Friend Event Relation_Rename(pvoRelation As IDAO.IRelation, ByVal psOldName As String) Implements IDAO.IRelations.Relation_Rename
    Friend Event Relation_Delete(pvoRelation As IDAO.IRelation) Implements IDAO.IRelations.Relation_Delete
    Friend Event Relation_Field_Append(pvoRelation As IDAO.IRelation, pvoField As IDAO.IField) Implements IDAO.IRelations.Relation_Field_Append
    Friend Event Relation_Field_Delete(pvoRelation As IDAO.IRelation, pvoField As IDAO.IField) Implements IDAO.IRelations.Relation_Field_Delete
    Friend Event Relation_Field_Rename(pvoRelation As IDAO.IRelation, pvoField As IDAO.IField) Implements IDAO.IRelations.Relation_Field_Rename
#End Region

#Region "Properties"
    Public ReadOnly Property Count As Integer Implements IDAO.IRelations.Count
        Get
            Try
                Count = _Relations.Count

            Catch ex As Exception
                Throw New Exception("Error in Count() get: " & ex.Message)
            End Try
        End Get
    End Property
    Default Public ReadOnly Property Item(pvoIndex As Object) As IDAO.IRelation Implements IDAO.IRelations.Item
        Get
            Dim DAORelation As DAO.Relation
            Try
                ' pvoIndex is passed to DAO as Object, so it can be a zero-based position or a
                ' relation name.
                DAORelation = _Relations.Item(pvoIndex)
                Item = New AceRelation(DAORelation)

            Catch ex As Exception
                Throw New Exception("Error in Item() get: " & ex.Message)
            End Try
        End Get
    End Property
#End Region

End Class

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class AceRelationsEnumerator
    Implements IEnumerator
    Implements IDisposable

#Region "Member Variables"
    ''' <summary>
    ''' -1 means positioned before the first element; reading Current before MoveNext asks DAO for
    ''' index -1 and fails.
    ''' </summary>
    Private _Position As Integer = -1
    Private _Items As DAO.Relations
#End Region

#Region "Constructor"
    Public Sub New(ByVal poRelations As DAO.Relations)
        Try
            _Items = poRelations

        Catch ex As Exception
            Throw New Exception("Error in New(): " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Methods"
    Public Sub Dispose() Implements IDisposable.Dispose
        Finalize()
    End Sub
    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        Try
            _Position += 1
            ' Count is reread on each call; with two relations, calls one and two return True
            ' (positions 0 and 1), and the third returns False since 2 < 2 fails.
            MoveNext = CBool(_Position < _Items.Count)

        Catch ex As Exception
            Throw New Exception("Error in MoveNext(): " & ex.Message)
        End Try
    End Function
    Public Sub Reset() Implements IEnumerator.Reset
        Try
            ' Returns to the before-first state, so the next MoveNext lands on index 0 again.
            _Position = -1

        Catch ex As Exception
            Throw New Exception("Error in Reset(): " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property Current As Object Implements IEnumerator.Current
        Get
            Dim DAORelation As DAO.Relation
            Try
                ' Each read of Current creates a new AceRelation for the relation at the current
                ' index.
                DAORelation = _Items.Item(_Position)
                Current = New AceRelation(DAORelation)

            Catch ex As Exception
                Throw New Exception("Error in Current() get: " & ex.Message)
            End Try
        End Get
    End Property
#End Region

End Class
End Namespace
