Imports dalnoNex.IDAO

Namespace Net
    ''' <summary>
    ''' The manager DatabaseManager picks for connect strings that are not ODBC. Its database, table,
    ''' field and index classes (Net/, Any/) are left out of the build (see the README), so it opens
    ''' nothing: every member says so.
    ''' </summary>
    Friend Class NetDatabaseManager
        Implements IDatabaseManager

        Private Shared Function Unavailable() As Exception
            Return New NotSupportedException("The .NET database layer is not part of this build; open Access files or ODBC connect strings.")
        End Function

        Public ReadOnly Property CreateDatabase(pvsName As String, pveLocale As LanguageConstants.ABX_DB_LANGUAGE_ENUM, Optional pveOptions As IDAO_Constants.DatabaseTypeEnum = IDAO_Constants.DatabaseTypeEnum.dbVersion30) As IDatabase Implements IDatabaseManager.CreateDatabase
            Get
                Throw Unavailable()
            End Get
        End Property

        Public ReadOnly Property Databases As IDatabases Implements IDatabaseManager.Databases
            Get
                Throw Unavailable()
            End Get
        End Property

        Public ReadOnly Property OpenDatabase(pvsName As String, Optional pvbExclusive As Boolean = False, Optional pvbReadOnly As Boolean = False, Optional pvsConnect As String = "") As IDatabase Implements IDatabaseManager.OpenDatabase
            Get
                Throw Unavailable()
            End Get
        End Property

        Public Sub BeginTrans() Implements IDatabaseManager.BeginTrans
            Throw Unavailable()
        End Sub

        Public Sub CommitTrans() Implements IDatabaseManager.CommitTrans
            Throw Unavailable()
        End Sub

        Public Sub CompactDatabase(pvsSrcName As String, pvsDstName As String, Optional pvsLocale As String = Nothing, Optional pveOptions As IDAO_Constants.DatabaseTypeEnum = IDAO_Constants.DatabaseTypeEnum.dbSameAsSourceDb) Implements IDatabaseManager.CompactDatabase
            Throw Unavailable()
        End Sub

        Public Sub Rollback() Implements IDatabaseManager.Rollback
            Throw Unavailable()
        End Sub
    End Class
End Namespace
