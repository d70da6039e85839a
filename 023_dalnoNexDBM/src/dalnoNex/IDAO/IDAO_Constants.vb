Namespace Global.dalnoNex.IDAO
    ''' <summary>
    ''' The database manager's constants: the DAO-shaped enums of dalnoNex.DAL.Constants, and the
    ''' engine a DatabaseManager picked.
    ''' </summary>
    Public Class IDAO_Constants
        Inherits DAL.Constants

        Public Enum ABX_DB_TYPE
            db_MS_Jet
            db_MS_Net
        End Enum
    End Class

    ''' <summary>Collating orders of a new database, and DAO's locale strings for them.</summary>
    Public Class LanguageConstants
        Public Enum ABX_DB_LANGUAGE_ENUM
            dbLangGeneral
        End Enum

        Public Shared Function EnumToString(pveEnum As ABX_DB_LANGUAGE_ENUM) As String
            Select Case pveEnum
                Case ABX_DB_LANGUAGE_ENUM.dbLangGeneral
                    Return ";LANGID=0x0409;CP=1252;COUNTRY=0"
                Case Else
                    Throw New ArgumentOutOfRangeException("pveEnum")
            End Select
        End Function
    End Class
End Namespace
