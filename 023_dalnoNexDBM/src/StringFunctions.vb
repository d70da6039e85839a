' Shared helpers that turn property values into strings and back again, and that test whether a
' value appears in a comma-separated list. Booleans are written in VB's -1/0 form.
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.CallType
Imports dalnoNex.IDAO.IDAO_Constants

Public Class StringFunctions
    Const gs_Comma As String = ","

    ''' <summary>
    ''' Booleans become "-1" for True and "0" for False, which ToVariant reads back. Every other
    ''' type is converted with CStr, and each single quote is doubled, so O'Brien becomes O''Brien
    ''' for use inside a quoted SQL literal.
    ''' </summary>
    Public Shared Function PropertyToString(ByVal pviPropertyType As DataTypeEnum, ByVal pvoPropertyValue As Object) As String
        Try
            Select Case pviPropertyType
                Case DataTypeEnum.dbBoolean
                    If CBool(pvoPropertyValue) Then
                        Return "-1"
                    Else
                        Return "0"
                    End If
                Case Else
                    Return Replace(CStr(pvoPropertyValue), "'", "''")
            End Select
        Catch ex As Exception

            Throw New Exception("Error in PropertyToString:" & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Only "0" reads as False; "-1", "1" and any other text read as True. CDbl and CLng follow the
    ''' current culture and throw on text they cannot parse. Types not listed come back as the
    ''' original string.
    ''' </summary>
    Public Shared Function ToVariant(ByVal pviPropertyType As DataTypeEnum, ByVal pvsPropertyValue As String) As Object
        Try
            Select Case pviPropertyType
                Case DataTypeEnum.dbBoolean
                    If pvsPropertyValue = "0" Then
                        Return False
                    Else
                        Return True
                    End If
                Case DataTypeEnum.dbDouble
                    Return CDbl(pvsPropertyValue)
                Case DataTypeEnum.dbLong
                    Return CLng(pvsPropertyValue)
                Case Else
                    Return pvsPropertyValue
            End Select
        Catch ex As Exception

            Throw New Exception("Error in ToVariant:" & ex.Message)

        End Try
    End Function

    Public Shared Function StringInCommaListFnB(ByVal pvsSource As String, ByVal pvsSearch As String) As Boolean
        ' Both strings are upper-cased and wrapped in commas, so only whole items match. Searching
        ' "b" in "A,B,C" looks for ",B," in ",A,B,C," and returns True, while "AB" finds nothing.
        ' Spaces count: "B" is not found in "A, B". A zero-length search value returns False.
        StringInCommaListFnB = (Len(pvsSearch) > 0) AndAlso (InStr((gs_Comma & UCase(pvsSource) & gs_Comma), (gs_Comma & UCase(pvsSearch) & gs_Comma)) <> 0)
    End Function

End Class
