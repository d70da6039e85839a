' Wraps a DAO Properties collection behind the IDAO.IProperties interface and forwards each call
' to it, wrapping any DAO Property it hands back in a new AceProperty. JetPropertiesEnumerator
' holds the same DAO collection and walks it by zero-based position, building a fresh AceProperty
' each time Current is read. Every member catches any exception and rethrows a plain Exception
' whose message is the member name plus the original message, so callers see that text rather than
' the original exception type.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Access
Imports dalnoNex.DAL
Imports dalnoNex.IDAO
Imports dalnoNex.IDAO.IDAO_Constants

Namespace ACE
    ''' <summary>
    ''' AutoDual has COM generate a dual class interface, so COM clients can bind to the members
    ''' early or late.
    ''' </summary>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Friend Class AceProperties : Implements IDAO.IProperties
        ''' <summary>
        ''' The wrapped DAO collection stays Nothing after the parameterless constructor; any member
        ''' called in that state fails inside its Try and comes back as its "Error in ..."
        ''' exception.
        ''' </summary>
        Private _Properties As Dao.Properties

        Public Sub New()
            _Properties = Nothing
        End Sub
        Public Sub New(pProperties As Dao.Properties)
            ' Runs the parameterless constructor first, so the field starts as Nothing before the
            ' given collection is stored.
            Me.New()
            Try
                _Properties = pProperties
            Catch ex As Exception
                Throw New Exception("Error in New(properties): " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' appends a property object to the properties collection
        ''' </summary>
        ''' <param name="pvoProperty"></param>
        ''' <remarks></remarks>
        Friend Event Property_Append As IProperties.Property_AppendEventHandler Implements IProperties.Property_Append
        Public Sub Append(pvoProperty As IProperty) Implements IProperties.Append
            Try
                ' The cast reaches the DAO object only for an AceProperty; another IProperty
                ' implementation fails the cast and is rethrown as "Error in Append()".
                _Properties.Append(CType(pvoProperty, AceProperty).DaoObject)
            Catch ex As Exception
                Throw New Exception("Error in Append(): " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' returns the number of properties in the collection
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Count As Integer Implements IProperties.Count
            Get
                Try
                    ' Read live from DAO on each call, so it reflects any Append or Delete made
                    ' since.
                    Return _Properties.Count
                Catch ex As Exception
                    Throw New Exception("Error in Count() get: " & ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Deletes a property from the properties collection
        ''' </summary>
        ''' <param name="pvsName"></param>
        ''' <remarks></remarks>
        Friend Event Property_Delete As IProperties.Property_DeleteEventHandler Implements IProperties.Property_Delete
        Public Sub Delete(ByRef pvsName As String) Implements IProperties.Delete
            Try
                ' The name goes straight to DAO; a DAO failure, such as no property with that
                ' name, is rethrown as "Error in Delete()".
                _Properties.Delete(pvsName)
            Catch ex As Exception
                Throw New Exception("Error in Delete(): " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Determines whether the specified property exists in the properties collection
        ''' </summary>
        ''' <param name="pvsPropertyName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Exists(pvsPropertyName As String) As Boolean Implements IProperties.Exists
            Throw New NotImplementedException("Exists")
        End Function

        ''' <summary>
        ''' gets the properties enumerator
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetEnumerator() As IEnumerator Implements IProperties.GetEnumerator
            Try
                ' Each call builds a new enumerator positioned before the first item, so separate
                ' loops never share a position.
                Return New JetPropertiesEnumerator(_Properties)
            Catch ex As Exception
                Throw New Exception("Error in GetEnumerator(): " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' returns Property based on its name or index number
        ''' </summary>
        ''' <param name="pvoIndex"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>Item is the default property</remarks>
        Public ReadOnly Property Item(pvoIndex As Object) As IDAO.IProperty Implements IDAO.IProperties.Item
            Get
                Try
                    ' pvoIndex is passed through unchanged, so it may be a property name or a
                    ' zero-based position, as DAO collections accept either.
                    Dim DaoProperty As Dao.Property = _Properties.Item(pvoIndex)
                    ' A new wrapper is built per read, so two reads of the same item give distinct
                    ' AceProperty objects over one DAO property.
                    Return New AceProperty(DaoProperty)
                Catch ex As Exception
                    Throw New Exception("Error in Item() get: " & ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Synchronizes the properties in the collection with the properties for the object in the database.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Refresh() Implements IDAO.IProperties.Refresh
            Try
                ' Refresh is forwarded to the wrapped DAO collection.
                _Properties.Refresh()
            Catch ex As Exception
                Throw New Exception("Error in Refresh(): " & ex.Message)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' A forward cursor over the DAO collection, returned by AceProperties.GetEnumerator and driven
    ''' by For Each.
    ''' </summary>
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Friend Class JetPropertiesEnumerator : Implements IEnumerator, IDisposable
        ''' <summary>
        ''' Starting at -1 puts the first MoveNext on position 0; reading Current before any
        ''' MoveNext asks DAO for position -1, and that failure is rethrown.
        ''' </summary>
        Private _Position As Integer = -1
        Private _Items As Dao.Properties

        Public Sub New(poProperties As Dao.Properties)
            Try
                _Items = poProperties
            Catch ex As Exception
                Throw New Exception("Error in New(): " & ex.Message)
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Finalize()
        End Sub

        Public ReadOnly Property Current As Object Implements IEnumerator.Current
            Get
                Try
                    ' The item is looked up by position at read time, so adding or deleting
                    ' properties mid-loop shifts which property a position names.
                    Dim oDaoProperty As Dao.Property = _Items.Item(_Position)
                    Return New AceProperty(oDaoProperty)
                Catch ex As Exception
                    Throw New Exception("Error in Current() get: " & ex.Message)
                End Try
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Try
                _Position += 1
                ' Count is rechecked on every call: with 3 properties, positions 0, 1 and 2 return
                ' True and position 3 returns False.
                Return _Position < _Items.Count
            Catch ex As Exception
                Throw New Exception("Error in MoveNext(): " & ex.Message)
            End Try
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            Try
                ' Back to -1, so the next MoveNext starts again at position 0.
                _Position = -1
            Catch ex As Exception
                Throw New Exception("Error in Reset(): " & ex.Message)
            End Try
        End Sub
    End Class
End Namespace
