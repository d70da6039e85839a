Option Explicit On

Namespace Ole

    ''' <summary>
    ''' A single index definition. It holds its flags, its fields and its properties in memory.
    ''' IgnoreNulls starts True, the other flags start False, and Name starts empty.
    ''' </summary>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Friend Class OleIndex
        Implements dalnoNex.IDAO.IIndex


#Region "Property Declarations"

        '''	<param name="Clustered">If True, an index is clustered; False indicates it's not clustered.</param>
        Private _Clustered As Boolean = False


        '''	<param name="Fields">For access to individual Field objects.  
        '''	<param name="Name">When you access objects in a collection by name, assign this value to the object's Name property.
        Private _Fields As dalnoNex.IDAO.IFields = New dalnoNex.DBM.Any.Fields

        '''	<param name="Foreign">Specifies whether a Database, Relation, or Index is a primary table, secondary table, primary key, foreign key, or index.</param>
        Private _Foreign As Boolean = False


        '''	<param name="IgnoreNulls">Determines whether Null values are part of an index.</param>
        Private _IgnoreNulls As Boolean = True

        '''	<param name="Name">Name of an object.</param>
        Private _Name As String = ""


        '''	<param name="Primary">Specifies whether an index is the primary index for a table.</param>
        Private _Primary As Boolean = False


        '''	<param name="Properties">For access to all defined Property objects.</param>
        Private _Properties As dalnoNex.IDAO.IProperties = New OleProperties


        '''	<param name="Required">Specifies whether values are required in fields indexed by an Index object.</param>
        Private _Required As Boolean = False


        '''	<param name="Unique">Specifies whether two records can have duplicate values in a field or group of fields.</param>
        Private _Unique As Boolean = False

#End Region

#Region "Event Declarations"

        Friend Event Index_Field_Append As dalnoNex.IDAO.IIndex.Index_Field_AppendEventHandler Implements dalnoNex.IDAO.IIndex.Index_Field_Append
        Friend Event Index_Field_Delete As dalnoNex.IDAO.IIndex.Index_Field_DeleteEventHandler Implements dalnoNex.IDAO.IIndex.Index_Field_Delete
        Friend Event Index_Field_Rename As dalnoNex.IDAO.IIndex.Index_Field_RenameEventHandler Implements dalnoNex.IDAO.IIndex.Index_Field_Rename
        Friend Event Index_Rename As dalnoNex.IDAO.IIndex.Index_RenameEventHandler Implements dalnoNex.IDAO.IIndex.Index_Rename

#End Region

#Region "Property Implementations"

        '''	<param name="Clustered">If True, an index is clustered; False indicates it's not clustered.</param>
        Public Property Clustered() As Boolean Implements dalnoNex.IDAO.IIndex.Clustered
            Get
                Return _Clustered
            End Get
            Set(ByVal value As Boolean)
                _Clustered = value
            End Set
        End Property


        Public Overloads Function CreateField(Optional ByVal pvsName As String = Nothing, Optional ByVal pveType As dalnoNex.IDAO.IDAO_Constants.DataTypeEnum = dalnoNex.IDAO.IDAO_Constants.DataTypeEnum.dbTypeNotSet, Optional ByVal pvlSize As Integer = -1) As dalnoNex.IDAO.IField Implements dalnoNex.IDAO.IIndex.CreateField
            Try
                Dim loFld As OleField = New OleField(pvsName, pveType, pvlSize)
                CType(_Fields, VBA.Collection).Add(loFld)
                Return loFld
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
            End Try
        End Function

        Public ReadOnly Property DistinctCount() As Integer Implements dalnoNex.IDAO.IIndex.DistinctCount
            Get
                Throw New NotImplementedException("CNetIndex.DistinctCount")
            End Get
        End Property


        '''	<param name="Fields">For access to individual Field objects.
        Public Property Fields() As dalnoNex.IDAO.IFields Implements dalnoNex.IDAO.IIndex.Fields
            Get
                Return _Fields
            End Get
            Set(ByVal value As dalnoNex.IDAO.IFields)
                _Fields = value
            End Set
        End Property


        '''	<param name="Foreign">Specifies whether a Database, Relation, or Index is a primary table, secondary table, primary key, foreign key, or index.</param>
        Public ReadOnly Property Foreign() As Boolean Implements dalnoNex.IDAO.IIndex.Foreign
            Get
                Return _Foreign
            End Get
        End Property


        '''	<param name="IgnoreNulls">Determines whether Null values are part of an index.</param>
        Public Property IgnoreNulls() As Boolean Implements dalnoNex.IDAO.IIndex.IgnoreNulls
            Get
                Return _IgnoreNulls
            End Get
            Set(ByVal value As Boolean)
                _IgnoreNulls = value
            End Set
        End Property


        '''	<param name="Name">When you access objects in a collection by name, assign this value to the object's Name property.
        '''	<returns>Name of an object.</returns>
        Public Property Name() As String Implements dalnoNex.IDAO.IIndex.Name
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property


        '''	<param name="Primary">Specifies whether an index is the primary index for a table.</param>
        Public Property Primary() As Boolean Implements dalnoNex.IDAO.IIndex.Primary
            Get
                Return _Primary
            End Get
            Set(ByVal value As Boolean)
                _Primary = value
            End Set
        End Property


        Public Property Properties() As dalnoNex.IDAO.IProperties Implements dalnoNex.IDAO.IIndex.Properties
            Get
                Return _Properties
            End Get
            Set(ByVal value As dalnoNex.IDAO.IProperties)
                _Properties = value
            End Set
        End Property


        Public Property Required() As Boolean Implements dalnoNex.IDAO.IIndex.Required
            Get
                Return _Required
            End Get
            Set(ByVal value As Boolean)
                _Required = value
            End Set
        End Property


        Public Property Unique() As Boolean Implements dalnoNex.IDAO.IIndex.Unique
            Get
                Return _Unique
            End Get
            Set(ByVal value As Boolean)
                _Unique = value
            End Set
        End Property

#End Region

        Public Sub New()
            MyBase.New()

        End Sub

        Public Sub New(ByVal pvsName As String)
            ' Chaining to New() first lets the field initializers run before Name is set.
            Me.New()

            Me.Name = pvsName
        End Sub

    End Class


    ''' <summary>
    ''' Collection of indexes backed by a VBA.Collection. Integer ordinals given to Item are
    ''' zero-based. AutoDual gives COM clients a dual class interface.
    ''' </summary>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Friend Class OleIndexes
        Implements dalnoNex.IDAO.IIndexes, System.Collections.IEnumerable


#Region "Declarations"

        Friend Event Index_Append As dalnoNex.IDAO.IIndexes.Index_AppendEventHandler Implements dalnoNex.IDAO.IIndexes.Index_Append

        Friend Event Index_Delete As dalnoNex.IDAO.IIndexes.Index_DeleteEventHandler Implements dalnoNex.IDAO.IIndexes.Index_Delete

        Friend Event Index_Rename As dalnoNex.IDAO.IIndexes.Index_RenameEventHandler Implements dalnoNex.IDAO.IIndexes.Index_Rename

        Friend Event Index_Field_Append As dalnoNex.IDAO.IIndexes.Index_Field_AppendEventHandler Implements dalnoNex.IDAO.IIndexes.Index_Field_Append
        Friend Event Index_Field_Delete As dalnoNex.IDAO.IIndexes.Index_Field_DeleteEventHandler Implements dalnoNex.IDAO.IIndexes.Index_Field_Delete
        Friend Event Index_Field_Rename As dalnoNex.IDAO.IIndexes.Index_Field_RenameEventHandler Implements dalnoNex.IDAO.IIndexes.Index_Field_Rename

        '''	<param name="Item">Data item.</param>
        Private _Items As VBA.Collection

#End Region

#Region "Implementations"

        '''	<param name="Index">An Index object to append to the Indexes collection.</param>
        Public Overloads Sub Append(ByVal pvoIndex As dalnoNex.IDAO.IIndex) Implements dalnoNex.IDAO.IIndexes.Append
            Try
                ' Indexes are added with their Name as key, so they can be found by name or position.
                ' Exists and the enumerator cast each item to OleIndex, so an appended item must
                ' be an OleIndex.
                _Items.Add(pvoIndex, pvoIndex.Name)

            Catch ex As Exception
                ' Callers only ever get a plain Exception whose message is "Error in <member> :
                ' <message>". For property getters the member name is the accessor, for example
                ' get_Item.
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
            End Try
        End Sub

        '''	<returns>The number of Index objects in a collection.</returns>
        Public ReadOnly Property Count() As Integer Implements dalnoNex.IDAO.IIndexes.Count
            Get
                Try
                    Return _Items.Count
                Catch ex As Exception
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
                End Try
            End Get
        End Property

        '''	<param name="Name">Name of an index to delete.</param>
        Public Overloads Sub Delete(ByVal pvsName As String) Implements dalnoNex.IDAO.IIndexes.Delete
            Try
                ' Remove with a String looks up a collection key. A name with no matching key
                ' makes Remove fail, and the error is rethrown below.
                _Items.Remove(pvsName)
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
            End Try
        End Sub

        '''	<param name="Name">Name of an item in the Indexes collection.</param>
        '''	<returns>A Boolean value indicating the existence of an Index object.</returns>
        Public Function Exists(ByVal pvsIndexName As String) As Boolean Implements dalnoNex.IDAO.IIndexes.Exists
            Try
                ' This is a linear scan over Name, so it finds an index whatever key it was stored
                ' under.
                For Each loIndex As OleIndex In _Items
                    If UCase(loIndex.Name) = UCase(pvsIndexName) Then
                        Return True
                    End If
                Next
                Return False
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
            End Try
        End Function

        '''	<param name="Index">An object variable for an existing Index, or the name or ordinal number of an Index object in the Indexes collection.</param>
        '''	<returns>An Index object.</returns>
        Default Public ReadOnly Property Item(ByVal pvoIndex As Object) As dalnoNex.IDAO.IIndex Implements dalnoNex.IDAO.IIndexes.Item
            Get
                Try
                    If (TypeOf pvoIndex Is String) Then
                        ' A String is passed to the collection as a key.
                        Return CType(_Items.Item(CType(pvoIndex, String)), dalnoNex.IDAO.IIndex)
                    ElseIf (TypeOf pvoIndex Is Short OrElse TypeOf pvoIndex Is Integer) Then
                        ' The ordinal is zero-based, so 0 reads item 1. Types other than String,
                        ' Short or Integer return Nothing.
                        Return CType(_Items.Item(CType(pvoIndex, Integer) + 1), dalnoNex.IDAO.IIndex)
                    End If
                    Return Nothing
                Catch ex As Exception
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' This does nothing. The contents are only what Append added.
        ''' </summary>
        Public Overloads Sub Refresh() Implements dalnoNex.IDAO.IIndexes.Refresh
        End Sub

#End Region

        Public Overloads Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator, dalnoNex.IDAO.IIndexes.GetEnumerator
            Try
                Return New OleIndexesEnumerator(_Items)
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
            End Try
        End Function

        Public Sub New()
            Dim factory As VBACollectionFactory.CollectionFactory = New VBACollectionFactory.CollectionFactoryClass
            _Items = factory.NewVBACollection
        End Sub

    End Class

    ''' <summary>
    ''' Enumerates an Indexes collection by position over the same collection instance.
    ''' </summary>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Class OleIndexesEnumerator
        Implements System.Collections.IEnumerator, System.IDisposable

        ''' <summary>
        ''' Starts at -1 because For Each calls MoveNext before the first Current.
        ''' </summary>
        Private _Position As Integer = -1
        Private _Items As VBA.Collection

        Public Sub New(ByVal poIndexesCollection As VBA.Collection)
            _Items = poIndexesCollection
        End Sub

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Try
                    ' Position 0 reads item 1 of the one-based collection. An item that is not an
                    ' OleIndex makes the cast fail.
                    Return CType(_Items.Item(_Position + 1), OleIndex)
                Catch ex As Exception
                    Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
                End Try
            End Get
        End Property

        Public Sub Dispose() Implements System.IDisposable.Dispose
            ' After Dispose, MoveNext and Current fail because the collection reference is
            ' cleared.
            _Items = Nothing
            GC.Collect()
        End Sub

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            Try
                _Position = _Position + 1
                ' With Count = 2, positions 0 and 1 return True and position 2 returns False.
                Return _Position < _Items.Count
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
            End Try
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            Try
                _Position = -1
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message)
            End Try
        End Sub

    End Class

End Namespace
