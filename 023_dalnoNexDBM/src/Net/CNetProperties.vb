Option Explicit On

Imports System.Collections.Generic
Imports dalnoNex.IDAO.IDAO_Constants
Imports System.Data
Imports System.Runtime.InteropServices

Namespace Net
''' <summary>
''' Holds named metadata properties in a VBA.Collection keyed by name. Append stores a new
''' NetProperty built from the argument, not the argument itself.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class NetProperties
    Implements IDAO.IProperties, System.Collections.IEnumerable
    Private _Items As VBA.Collection

#Region "Implements IProperty"
    ''' <summary>
    ''' Fires the Property_Append event when an IProperty gets appended to a given collection of IProperties
    ''' </summary>
    ''' <param name="pvoProperty"></param>
    ''' <remarks></remarks>
    Friend Event Property_Append(ByVal pvoProperty As IDAO.IProperty) Implements IDAO.IProperties.Property_Append
#End Region

    ''' <summary>
    ''' Append a copy of an IProperty into a belleLia Software CNetProperties collection
    ''' </summary>
    ''' <param name="pvoProperty">The IProperty to add to the belleLia Software CNetProperties collection</param>
    ''' <remarks></remarks>
    Public Sub Append(ByVal pvoProperty As dalnoNex.IDAO.IProperty) Implements IDAO.IProperties.Append
        Try
            ' The event carries this new object, so handlers receive the stored instance rather
            ' than the caller's.
            Dim l_oProp As NetProperty = New NetProperty(pvoProperty)
            _Append(l_oProp)
            ' Raised only after the add succeeded. A duplicate name, compared without regard to
            ' case, throws first and no event fires.
            RaiseEvent Property_Append(l_oProp)
            Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in Append: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the appending of a copy of a given IProperty to a collection of IProperties, 
    ''' prefixed with an undercore (_)
    ''' </summary>
    ''' <param name="pvoProperty">The IProperty to add to the collection of IProperties</param>
    ''' <remarks></remarks>
    Friend Sub _Append(ByVal pvoProperty As NetProperty)
        Try
            ' The key is the name at this moment and cannot be changed later.
            _Items.Add(pvoProperty, pvoProperty.Name)
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Determines the number of IProperties that exist within a given collection of IProperties
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Count() As Integer Implements IDAO.IProperties.Count
        Get
            Try
                Return _Items.Count()
            Catch ex As Exception
                Throw New Exception("Error in Count: " & ex.Message)
            End Try
        End Get
    End Property

#Region "Implements IProperty"
    ''' <summary>
    ''' Fires the Property_Delete event when an IProperty gets deleted from a given collection of IProperties
    ''' </summary>
    ''' <param name="pvsPropertyName"></param>
    ''' <remarks></remarks>
    Friend Event Property_Delete(ByVal pvsPropertyName As String) Implements IDAO.IProperties.Property_Delete
#End Region

    ''' <summary>
    ''' Removes an IProperty from a given collection of IProperties' by the Name of the IProperty.
    ''' </summary>
    ''' <param name="pvsPropertyName">The name of the IProeprty to remove</param>
    ''' <remarks></remarks>
    Public Sub Delete(ByRef pvsPropertyName As String) Implements IDAO.IProperties.Delete
        ' The name is only read, never reassigned, even though it is passed ByRef. If the name is
        ' not found, _Delete throws and Property_Delete is not raised.
        Try
            _Delete(pvsPropertyName)
            RaiseEvent Property_Delete(pvsPropertyName)
            Application.DoEvents()
        Catch ex As Exception
            Throw New Exception("Error in Delete: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the deletion of an IProperty by the name of the IProeprty from a given 
    ''' collection of IProperties'
    ''' </summary>
    ''' <param name="pvsPropertyName">The Name of the IProperty to remove</param>
    ''' <remarks></remarks>
    Friend Sub _Delete(ByRef pvsPropertyName As String)
        Try
            _Items.Remove(pvsPropertyName)
        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Determines whether a given IProeprty exists within a collection of IProperties
    ''' </summary>
    ''' <param name="pvsPropertyName">The name of the IProperty</param>
    ''' <returns>Whether the IProperty exists</returns>
    ''' <remarks></remarks>
    Public Function Exists(ByVal pvsPropertyName As String) As Boolean Implements IDAO.IProperties.Exists
        Try
            ' This comparison ignores case, like key lookup. Exists("abc") returns True
            ' when Item("abc") finds a property named "ABC".
            For Each l_oProp As NetProperty In _Items
                If String.Equals(l_oProp.Name, pvsPropertyName, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Throw New Exception("Error in Exists: " & ex.Message)
        End Try
    End Function

    Public ReadOnly Property Item(ByVal pvoIndex As Object) As IDAO.IProperty Implements IDAO.IProperties.Item
        Get
            Try
                ' A String is a key. A Short or Integer is a zero-based position shifted by 1, so
                ' Item(0) is the first property. Other types return Nothing.
                If TypeOf pvoIndex Is String Then
                    Return CType(_Items.Item(CType(pvoIndex, String)), dalnoNex.IDAO.IProperty)
                ElseIf TypeOf pvoIndex Is Short Or TypeOf pvoIndex Is Integer Then
                    Return CType(_Items.Item(CType(pvoIndex, Integer) + 1), dalnoNex.IDAO.IProperty)
                End If
                Return Nothing
            Catch ex As Exception
                Throw New Exception("Error in Item: " & ex.Message)
            End Try
        End Get
    End Property

    Public Sub Refresh() Implements IDAO.IProperties.Refresh
        Throw New NotImplementedException(System.Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements IDAO.IProperties.GetEnumerator, System.Collections.IEnumerable.GetEnumerator
        Try
            ' The enumerator shares the live collection, so changes made during enumeration shift
            ' its positions.
            Return New NetPropertiesEnumerator(Me._Items)
        Catch ex As Exception
            Throw New Exception("Error in GetEnumerator: " & ex.Message)
        End Try
    End Function

    Public Sub New()
        Dim l_oFactory As VBACollectionFactory.CollectionFactory = New VBACollectionFactory.CollectionFactory()
        _Items = l_oFactory.NewVBACollection()
    End Sub

    ''' <summary>
    ''' Builds the collection from a System.Data.PropertyCollection. Every entry becomes a
    ''' non-inherited dbText property holding the string form of its value.
    ''' </summary>
    Public Sub New(ByVal pvoProperties As System.Data.PropertyCollection)
        Me.New()
        ' Entries arrive in hashtable order, not insertion order. A Nothing value makes ToString
        ' throw here, and it is not rewrapped. Keys that differ only in case collide in the
        ' VBA.Collection and fail the add.
        For Each l_o As DictionaryEntry In pvoProperties
            Dim l_oProp As New NetProperty(l_o.Key.ToString(), IDAO.DataTypeEnum.dbText, l_o.Value.ToString(), False)
            l_oProp.Value = l_o.Value.ToString()
            _Items.Add(l_oProp, l_oProp.Name)
        Next
    End Sub
End Class

''' <summary>
''' An Iterator Class for a given belleLia Software CNetProperties collection of IProperties
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class NetPropertiesEnumerator
    Implements System.Collections.IEnumerator, System.IDisposable
    Private _Position As Integer = -1
    Private _Items As VBA.Collection

    Public Sub New(ByVal pvoPropertiesCollection As VBA.Collection)
        _Items = pvoPropertiesCollection
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Items = Nothing
        GC.Collect()
    End Sub

    Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
        Get
            Try
                ' Reads the zero-based position as VBA.Collection's 1-based index.
                Return CType(_Items.Item(_Position + 1), dalnoNex.IDAO.IProperty)
            Catch ex As Exception
                Throw New Exception("Error in Current: " & ex.Message)
            End Try
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        Try
            _Position += 1
            ' Count is re-read each call, so the loop follows items added or removed meanwhile.
            Return (_Position < _Items.Count())
        Catch ex As Exception
            Throw New Exception("Error in MoveNext: " & ex.Message)
        End Try
    End Function

    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        Try
            _Position = -1
        Catch ex As Exception
            Throw New Exception("Error in Reset: " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
