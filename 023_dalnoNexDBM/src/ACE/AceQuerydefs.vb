' Wraps a DAO QueryDefs collection behind the IDAO.IQuerydefs interface, passing count, delete,
' lookup and refresh calls to it and wrapping each returned DAO QueryDef in a new AceQuerydef.
' AceQuerydefsEnumerator shares the same DAO collection and steps through it by zero-based
' position, so For Each loops yield AceQuerydef wrappers. Any exception is caught and rethrown as
' a plain Exception carrying the member name and the original message.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Access
Imports dalnoNex.DAL
Imports dalnoNex.IDAO


Namespace ACE
    ''' <summary>
    ''' AutoDual exposes a dual COM class interface for early- or late-bound COM callers.
    ''' </summary>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Friend Class AceQuerydefs : Implements IDAO.IQuerydefs
        ''' <summary>
        ''' Nothing when the parameterless constructor is used alone; members then fail inside their
        ''' Try blocks and rethrow their "Error in ..." message.
        ''' </summary>
        Private _Querydefs As Dao.QueryDefs

        Public Sub New()
            _Querydefs = Nothing
        End Sub
        Public Sub New(pQuerydefs As Dao.QueryDefs)
            ' Chains to the parameterless constructor so the field is cleared before the given
            ' collection is stored.
            Me.New()
            Try
                _Querydefs = pQuerydefs
            Catch ex As Exception
                Throw New Exception("Error in New(querydefs): " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Appends a QueryDef object to the collection.
        ''' </summary>
        ''' <param name="pvoQueryDef"></param>
        ''' <remarks></remarks>
        Public Sub Append(pvoQueryDef As IQuerydef) Implements IQuerydefs.Append
            Throw New NotImplementedException("Append")
        End Sub

        ''' <summary>
        ''' Returns the number of queries in the collection.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Count As Integer Implements IQuerydefs.Count
            Get
                Try
                    ' The count comes from DAO on each read rather than being cached.
                    Return _Querydefs.Count
                Catch ex As Exception
                    Throw New Exception("Error in Count() get: " & ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Deletes a query from the QueryDefs collection.
        ''' </summary>
        ''' <param name="pvsObjectName"></param>
        ''' <remarks></remarks>
        Public Sub Delete(pvsObjectName As String) Implements IQuerydefs.Delete
            Try
                ' The name is handed to DAO as is; a DAO failure, for instance an unknown query
                ' name, surfaces as "Error in Delete()".
                _Querydefs.Delete(pvsObjectName)
            Catch ex As Exception
                Throw New Exception("Error in Delete(): " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Determines whether the specified QueryDef exists in the collection.
        ''' </summary>
        ''' <param name="pvsName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Exists(pvsName As String) As Boolean Implements IQuerydefs.Exists
            Throw New NotImplementedException("Exists")
        End Function

        ''' <summary>
        ''' Gets the QueryDefs Enumerator
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetEnumerator() As IEnumerator Implements IQuerydefs.GetEnumerator
            Try
                ' A fresh enumerator per call, starting before the first query, so nested or
                ' repeated loops keep separate positions.
                Return New AceQuerydefsEnumerator(_Querydefs)
            Catch ex As Exception
                Throw New Exception("Error in GetEnumerator(): " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Returns a specific member of a collection either by counter or by name.
        ''' </summary>
        ''' <param name="pvoIndex"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Item(pvoIndex As Object) As IQuerydef Implements IQuerydefs.Item
            Get
                Try
                    ' pvoIndex may be a query name or a zero-based position; DAO resolves either
                    ' form.
                    Dim oDaoQuerydefs As Dao.QueryDef = _Querydefs.Item(pvoIndex)
                    ' Each read builds a new AceQuerydef, so repeated reads return different
                    ' wrappers over one DAO QueryDef.
                    Return New AceQuerydef(oDaoQuerydefs)
                Catch ex As Exception
                    Throw New Exception("Error in Item() get: " & ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Validates the QueryDefs collection, verifying the existence and accessibility of QueryDefs.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Refresh() Implements IQuerydefs.Refresh
            Try
                ' Refresh is forwarded to the wrapped DAO collection.
                _Querydefs.Refresh()
            Catch ex As Exception
                Throw New Exception("Error in Refresh(): " & ex.Message)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Forward cursor over the DAO QueryDefs collection, created by AceQuerydefs.GetEnumerator.
    ''' </summary>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Friend Class AceQuerydefsEnumerator : Implements IEnumerator, IDisposable
        ''' <summary>
        ''' Position -1 means before the first query; the first MoveNext moves to 0.
        ''' </summary>
        Private _Position As Integer = -1
        Private _Items As Dao.QueryDefs

        Public Sub New(poFieldsCollection As Dao.QueryDefs)
            Try
                _Items = poFieldsCollection
            Catch ex As Exception
                Throw New Exception("Error in New(): " & ex.Message)
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Finalize()
        End Sub

        ''' <summary>
        ''' enumerator property
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Current As Object Implements IEnumerator.Current
            Get
                Try
                    ' Looks the query up by position at read time, so deleting or adding queries
                    ' during a loop changes what a position refers to.
                    Dim oDaoQuerydef As Dao.QueryDef = _Items.Item(_Position)
                    Return New AceQuerydef(oDaoQuerydef)
                Catch ex As Exception
                    Throw New Exception("Error in Current() get: " & ex.Message)
                End Try
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Try
                _Position += 1
                ' With 2 queries, positions 0 and 1 return True and position 2 returns False;
                ' Count is re-read on each call.
                Return _Position < _Items.Count
            Catch ex As Exception
                Throw New Exception("Error in MoveNext(): " & ex.Message)
            End Try
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            Try
                ' Returns the cursor to before the first query, so enumeration can start over.
                _Position = -1
            Catch ex As Exception
                Throw New Exception("Error in Reset(): " & ex.Message)
            End Try
        End Sub
    End Class

End Namespace
