' Wraps a DAO Relation behind the IDAO.IRelation interface, so callers work with relations without
' touching DAO types directly. Each property get and set forwards straight to the wrapped
' relation. Fields and Properties hand back new AceFields and AceProperties wrappers on every
' read. Any DAO error is rethrown as a plain Exception whose message names the member and carries
' the original text. DaoObject exposes the wrapped relation so AceRelations.Append can pass the
' underlying DAO object to DAO.
Option Explicit On

Imports DAO = Microsoft.Office.Interop.Access.Dao
Imports dalnoNex.IDAO.IDAO_Constants


Namespace ACE
''' <summary>
''' AutoDual makes COM clients see a dual interface generated from this class's public members, in
''' addition to IDAO.IRelation.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class AceRelation
    Implements IDAO.IRelation

#Region "Member Variables"
    ''' <summary>
    ''' Stays Nothing after the parameterless constructor; any member then hits a
    ''' NullReferenceException, which is rethrown with the member's error prefix.
    ''' </summary>
    Private _Relation As DAO.Relation = Nothing
    ''' <summary>The wrapped DAO object, for the collections' Append.</summary>
    Friend ReadOnly Property DaoObject As DAO.Relation
        Get
            Return _Relation
        End Get
    End Property
#End Region

#Region "Constructors"
    Public Sub New()

    End Sub
    Public Sub New(ByVal pRelation As DAO.Relation)
        Try
            ' Keeps a reference to the caller's DAO relation, so changes made through this wrapper
            ' act on that same object.
            _Relation = pRelation

        Catch ex As Exception
            Throw New Exception("Error in New(relation): " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Methods"
    Public Function CreateField(Optional pvsName As String = Nothing, Optional pveType As DataTypeEnum = DataTypeEnum.dbTypeNotSet, Optional pvlSize As Integer = -1) As IDAO.IField Implements IDAO.IRelation.CreateField
        Dim DAOField As DAO.Field
        Try
            ' The call goes through the DAO._Relation interface, and the optional defaults
            ' (Nothing, dbTypeNotSet, -1) reach DAO unchanged; the new field is not added to this
            ' relation's Fields here.
            DAOField = DirectCast(_Relation, DAO._Relation).CreateField(pvsName, pveType, pvlSize)
            ' Wrapping in AceField keeps DAO types out of the returned interface.
            CreateField = New AceField(DAOField)

        Catch ex As Exception
            Throw New Exception("Error in CreateField(): " & ex.Message)
        End Try
    End Function
#End Region

#Region "Events"
    ''' <summary>
    ''' Declared Friend but bound to the interface events, so outside code subscribes through
    ''' IDAO.IRelation.
    ''' </summary>
    Friend Event Relation_Field_Append(sender As IDAO.IRelation, e As IDAO.DAOEvents.Relation_Field_Append_EventArgs) Implements IDAO.IRelation.Relation_Field_Append
    Friend Event Relation_Field_Delete(sender As IDAO.IRelation, e As IDAO.DAOEvents.Relation_Field_Delete_EventArgs) Implements IDAO.IRelation.Relation_Field_Delete
    Friend Event Relation_Field_Rename(sender As IDAO.IRelation, e As IDAO.DAOEvents.Relation_Field_Rename_EventArgs) Implements IDAO.IRelation.Relation_Field_Rename
    Friend Event Relation_Rename(sender As IDAO.IRelation, e As IDAO.DAOEvents.Relation_Rename_EventArgs) Implements IDAO.IRelation.Relation_Rename
#End Region

#Region "Properties"
    Public Property Fields As IDAO.IFields Implements IDAO.IRelation.Fields
        Get
            Dim DAOFields As DAO.Fields
            Try
                DAOFields = _Relation.Fields
                ' A new AceFields is built on each read, so two reads give distinct wrappers over
                ' the same DAO Fields collection.
                Fields = New AceFields(DAOFields)

            Catch ex As Exception
                Throw New Exception("Error in Fields() get: " & ex.Message)
            End Try
        End Get
        Set(value As IDAO.IFields)
            Throw New System.NotImplementedException("Fields() set")
        End Set
    End Property
    Public Property ForeignTable As String Implements IDAO.IRelation.ForeignTable
        Get
            Try
                ' Relation settings read and written through these properties are whatever DAO
                ' holds; nothing is cached in this wrapper.
                ForeignTable = _Relation.ForeignTable

            Catch ex As Exception
                Throw New Exception("Error in ForeignTable() get: " & ex.Message)
            End Try
        End Get
        Set(value As String)
            Try
                _Relation.ForeignTable = value

            Catch ex As Exception
                Throw New Exception("Error in ForeignTable() set: " & ex.Message)
            End Try
        End Set
    End Property
    Public Property Name As String Implements IDAO.IRelation.Name
        Get
            Try
                Name = _Relation.Name

            Catch ex As Exception
                Throw New Exception("Error in Name() get: " & ex.Message)
            End Try
        End Get
        Set(value As String)
            Try
                _Relation.Name = value

            Catch ex As Exception
                Throw New Exception("Error in Name() set: " & ex.Message)
            End Try
        End Set
    End Property
    Public Property Table As String Implements IDAO.IRelation.Table
        Get
            Try
                Table = _Relation.Table

            Catch ex As Exception
                Throw New Exception("Error in Table() get: " & ex.Message)
            End Try
        End Get
        Set(value As String)
            Try
                _Relation.Table = value

            Catch ex As Exception
                Throw New Exception("Error in Table() set: " & ex.Message)
            End Try
        End Set
    End Property
    Public Property Attributes As Integer Implements IDAO.IRelation.Attributes
        Get
            Try
                ' DAO stores the relation's attribute flags as one integer; the value passes
                ' through without checks or masking.
                Attributes = _Relation.Attributes

            Catch ex As Exception
                Throw New Exception("Error in Attributes() get: " & ex.Message)
            End Try
        End Get
        Set(value As Integer)
            Try
                _Relation.Attributes = value

            Catch ex As Exception
                Throw New Exception("Error in Attributes() set: " & ex.Message)
            End Try
        End Set
    End Property
    Public Property Properties As IDAO.IProperties Implements IDAO.IRelation.Properties
        Get
            Try
                ' As with Fields, each read creates a fresh AceProperties around the relation's
                ' DAO Properties collection.
                Properties = New AceProperties(_Relation.Properties)

            Catch ex As Exception
                Throw New Exception("Error in Properties() get: " & ex.Message)
            End Try
        End Get
        Set(value As IDAO.IProperties)
            Throw New System.NotImplementedException("Properties() set")
        End Set
    End Property
#End Region

End Class
End Namespace
