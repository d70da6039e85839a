Imports System.IO
Namespace dalnoNex.Library.TextFile
    ''' <summary>
    ''' AutoDual exposes the public members to COM clients through a dual interface.
    ''' </summary>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Public Class CTextFile

        Private _FileName As String = ""
        Public Property FileName() As String
            Get
                Return _FileName
            End Get
            Set(ByVal value As String)
                _FileName = value
            End Set
        End Property

        Private _tw As TextWriter
        ''' <summary>
        ''' Nothing until Create runs, so a Write or Close before then fails and is rethrown under
        ''' the method's name.
        ''' </summary>
        Public ReadOnly Property tw() As TextWriter
            Get
                Return _tw
            End Get
        End Property

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Create runs inside the constructor, so any existing file of that name is emptied as soon
        ''' as the object is built.
        ''' </summary>
        Public Sub New(ByVal pvsFileName As String)
            Me.New()
            FileName = pvsFileName
            Create()
        End Sub
        Public Sub Close()

            Try
                ' Flushing before closing moves buffered lines to disk; the writer is not reset to
                ' Nothing, so a later Write fails.
                tw.Flush()
                tw.Close()

            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" + ex.Message)
            End Try

        End Sub

        Public Sub Create()

            Try
                ' Closing an earlier writer first releases its handle, so the same file can then
                ' be deleted and recreated.
                If _tw IsNot Nothing Then
                    _tw.Close()
                    _tw = Nothing
                End If

                ' Any existing file is removed, so Create always starts an empty file and never
                ' appends.
                If System.IO.File.Exists(FileName) Then
                    System.IO.File.Delete(FileName)
                End If

                ' File.CreateText opens a UTF-8 writer on the new file.
                _tw = System.IO.File.CreateText(FileName)

            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" + ex.Message)
            End Try

        End Sub

        Public Sub Create(ByVal pvsFileName As String)

            Try
                FileName = pvsFileName
                Create()
            Catch ex As Exception
                ' Errors from the inner Create are wrapped a second time, so the message carries
                ' the method name twice.
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" + ex.Message)
            End Try
        End Sub
        Public Sub Write(ByVal pvsLine As String)

            Try
                ' WriteLine adds a line terminator after each call, so each Write produces one
                ' line.
                tw.WriteLine(pvsLine)
            Catch ex As Exception
                Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod().Name & ":" + ex.Message)
            End Try
        End Sub

    End Class
End Namespace
