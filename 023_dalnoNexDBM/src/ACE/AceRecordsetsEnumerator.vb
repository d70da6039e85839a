' Walks a DAO Recordsets collection for For Each and yields a new AceRecordset for the current
' position. The position starts before the first item. MoveNext advances it and compares it with
' the live Count, and Reset puts it back before the first item.
Option Strict On
Option Explicit On
Namespace ACE
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class AceRecordsetsEnumerator
    Implements Global.System.Collections.IEnumerator, IDisposable

    ''' <summary>
    ''' -1 means before the first item, so reading Current before the first MoveNext fails and is
    ''' reported as the Current error.
    ''' </summary>
    Private _Position As Integer = -1
    Private _Items As Microsoft.Office.Interop.Access.Dao.Recordsets

    Public Sub New(ByVal poRecordsets As Microsoft.Office.Interop.Access.Dao.Recordsets)

        Try

            _Items = poRecordsets

        Catch ex As Exception

            Throw New Exception("Error in New(): " & ex.Message)

        End Try

    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose

        Me.Finalize()

    End Sub

    Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
        Get
            Try

                Dim oRecordset As Microsoft.Office.Interop.Access.Dao.Recordset = _Items.Item(_Position)
                Dim oRecordset2 As AceRecordset = New AceRecordset(oRecordset)

                Return oRecordset2

            Catch ex As Exception

                Throw New Exception("Error in Current() get: " & ex.Message)

            End Try

        End Get

    End Property

    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext

        Try

            _Position += 1

            ' Count is read on every call, so recordsets added or removed mid-loop change where it
            ' stops. Example: with 2 recordsets, successive calls reach positions 0 (True), 1
            ' (True) and 2 (False).
            Return (_Position < _Items.Count)

        Catch ex As Exception

            Throw New Exception("Error in MoveNext(): " & ex.Message)

        End Try

    End Function

    Public Sub Reset() Implements System.Collections.IEnumerator.Reset

        Try

            _Position = -1


        Catch ex As Exception

            Throw New Exception("Error in Reset(): " & ex.Message)

        End Try

    End Sub

End Class
End Namespace
