' Wraps a DAO Recordsets collection behind IDAO.IRecordsets and turns each DAO recordset it hands
' out into a new AceRecordset. Item looks members up by whatever index object the caller passes,
' Exists scans them by name, and GetEnumerator gives the same DAO collection to
' AceRecordsetsEnumerator for For Each loops. Every failure except Append's is rethrown with the
' member name in the message.
Option Strict On
Option Explicit On
Namespace ACE
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class AceRecordsets
    Implements IDAO.IRecordsets


    ''' <summary>
    ''' Stays Nothing after the parameterless constructor, in which case Count, Exists and Item fail
    ''' with their wrapped errors.
    ''' </summary>
    Private _Recordsets As Microsoft.Office.Interop.Access.Dao.Recordsets = Nothing

    Public Sub New()


    End Sub

    Public Sub New(ByVal pRecordsets As Microsoft.Office.Interop.Access.Dao.Recordsets)

        Me.New()

        Try

            _Recordsets = pRecordsets

        Catch ex As Exception

            Throw New Exception("Error in New(recordsets): " & ex.Message)

        End Try

    End Sub

    Public Sub Append(ByRef pvoRecordset As IDAO.IRecordset) Implements IDAO.IRecordsets.Append

        ' Thrown outside a Try, so callers receive the NotImplementedException itself and not a
        ' wrapped Exception.
        Throw New NotImplementedException("Append")

    End Sub

    Public ReadOnly Property Count As Integer Implements IDAO.IRecordsets.Count
        Get
            Try

                Return _Recordsets.Count

            Catch ex As Exception

                Throw New Exception("Error in Count() get: " & ex.Message)

            End Try
        End Get
    End Property

    ''' <summary>
    ''' Scans every member, comparing upper-cased names so the match ignores case, and returns True
    ''' at the first match. If the loop ends without one, the function falls off the end and VB
    ''' returns the Boolean default False, so an empty collection gives False. A Nothing name fails
    ''' at ToUpper and is reported as the Exists error.
    ''' </summary>
    Public Function Exists(pvsName As String) As Boolean Implements IDAO.IRecordsets.Exists

        Dim vsName As String
        Dim viCount As Integer

        Try

            vsName = pvsName.ToUpper()

            For viCount = 0 To _Recordsets.Count - 1

                If _Recordsets(viCount).Name.ToUpper = vsName Then

                    Return True

                End If

            Next

        Catch ex As Exception

            Throw New Exception("Error in Exists(): " & ex.Message)

        End Try

    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator

        Try

            Dim oEnumerator As Global.System.Collections.IEnumerator = New AceRecordsetsEnumerator(_Recordsets)
            Return oEnumerator

        Catch ex As Exception

            Throw New Exception("Error in GetEnumerator(): " & ex.Message)

        End Try

    End Function

    Public ReadOnly Property Item(ByVal pvoIndex As Object) As IDAO.IRecordset Implements IDAO.IRecordsets.Item
        Get


            Try

                Dim oIPrecordset As IDAO.IRecordset

                ' The index object goes to DAO unchanged, so it may be a position or a name as DAO
                ' allows; each read builds a new wrapper.
                Dim oRecordset As Microsoft.Office.Interop.Access.Dao.Recordset = _Recordsets.Item(pvoIndex)
                Dim oRecordSet2 As AceRecordset = New AceRecordset(oRecordset)
                oIPrecordset = oRecordSet2

                Return oIPrecordset

            Catch ex As Exception

                Throw New Exception("Error in Item() get: " & ex.Message)

            End Try

        End Get

    End Property

End Class
End Namespace
