' Keeps an object's named properties in an unkeyed, 1-based VBA Collection behind DAO.IProperties.
' Append accepts only the Property class, lookups by name scan in insertion order and take the
' first match, and numeric indexes are 0-based. Unlike IndexFields, a missing name in Item or
' Delete raises an ArgumentException naming it, which the surrounding Catch rethrows as a plain
' Exception prefixed with the method name. Enumeration is handed to PropertiesEnumerator over the
' same collection.
Imports System.Collections
Imports VB = Microsoft.VisualBasic
Imports DAO = dalnoNex.IDAO
Imports VBA_Collection = VBA.Collection

Namespace Any

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Friend Class Properties
    Implements DAO.IProperties

#Region "Data fields"

    ''' <summary>
    ''' No keys are ever passed to Add, so duplicate names are accepted, and Exists, Item and Delete
    ''' all act on the first of them.
    ''' </summary>
    Private _Items As VBA_Collection = New VBACollectionFactory.CollectionFactory().NewVBACollection()

#End Region

#Region "Constructors"

    Public Sub New()

    End Sub

#End Region

    Public Sub Append(pvoProperty As DAO.IProperty) Implements DAO.IProperties.Append

        Try

            ' An IProperty that is not this Property class fails the DirectCast and is rethrown
            ' wrapped, and nothing is added.
            Me._Items.Add(DirectCast(pvoProperty, [Property]))

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try

    End Sub

    Public ReadOnly Property Count As Integer Implements DAO.IProperties.Count
        Get
            Return Me._Items.Count
        End Get
    End Property

    Friend Event Property_Append(pvoProperty As DAO.IProperty) Implements DAO.IProperties.Property_Append
    Friend Event Property_Delete(pvsPropertyname As String) Implements DAO.IProperties.Property_Delete

    ''' <summary>
    ''' The name is matched against each property's Name. A name that is not found is rethrown as a plain
    ''' Exception carrying this method's name.
    ''' </summary>
    Public Sub Delete(ByRef pvsName As String) Implements DAO.IProperties.Delete

        Try

            ' pvsName is taken ByRef but only read. Removing by position inside the loop does not
            ' disturb the walk because Return leaves at once; only the first match goes, so of two
            ' entries with the same name the later one stays.
            For i As Integer = 1 To Me._Items.Count
                If DirectCast(Me._Items.Item(i), [Property]).Name = pvsName Then
                    Me._Items.Remove(i)
                    Return
                End If
            Next
            Throw New ArgumentException(pvsName)

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try

    End Sub

    Public Function Exists(ByVal pvsPropertyName As String) As Boolean Implements DAO.IProperties.Exists

        Try

            ' Each item is cast to the Property class as it is read; an empty collection gives
            ' False.
            For Each oProp As [Property] In Me._Items
                If oProp.Name = pvsPropertyName Then
                    Return True
                End If
            Next

            Return False

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try

    End Function

    Public Function GetEnumerator() As IEnumerator Implements DAO.IProperties.GetEnumerator

        Try

            ' Passes this collection object itself, so the enumerator sees later Append and Delete
            ' calls.
            Return New PropertiesEnumerator(Me._Items)

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
        End Try

    End Function

    Public ReadOnly Property Item(ByVal pvoIndex As Object) As DAO.IProperty Implements DAO.IProperties.Item
        Get
            Try
                If TypeOf pvoIndex Is String Then
                    For Each oProp As [Property] In Me._Items
                        If oProp.Name = CStr(pvoIndex) Then
                            Return oProp
                        End If
                    Next
                    ' Thrown inside the Try, so for a missing name X the caller receives a plain
                    ' Exception reading "Error in get_Item : X".
                    Throw New ArgumentException(CStr(pvoIndex))
                ElseIf TypeOf pvoIndex Is Int16 Or TypeOf pvoIndex Is Int32 Then
                    ' 0-based: Item(0) is the first property at VBA position 1; an out-of-range
                    ' number raises and is wrapped.
                    Return DirectCast(Me._Items.Item(CInt(pvoIndex) + 1), [Property])
                Else
                    ' Long, Byte or any other index type returns Nothing instead of failing, so
                    ' positions must be passed as Integer or Short.
                    Return Nothing
                End If
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & " : " & ex.Message)
            End Try
        End Get
    End Property

    Public Sub Refresh() Implements DAO.IProperties.Refresh
        ' Always throws NotImplementedException.
        Throw New NotImplementedException(System.Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

End Class

End Namespace
