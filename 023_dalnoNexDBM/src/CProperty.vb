' Holds a property's name, type code and string value; the type defaults to -1.
Option Explicit On

Public Class CProperty
    Public Property Name() As String = ""
    Public Property DataType() As Short = -1
    Public Property value() As String = ""
End Class
