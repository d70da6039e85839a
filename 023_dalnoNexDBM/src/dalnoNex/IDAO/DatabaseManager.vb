' Forwards database creation, compaction and transaction calls to a concrete manager that
' OpenDatabase picks. OpenDatabase must run first, because until then _DBM is Nothing. Before
' that, forwarded calls fail with a wrapped error, while Databases returns Nothing. Each
' OpenDatabase call replaces the manager, so later transactions and the Databases list belong to
' the most recently opened backend. Errors are rethrown as plain Exceptions prefixed with the
' member name.
Option Explicit On

Imports dalnoNex.DBM
Imports dalnoNex.DAL
Imports dalnoNex.XML
Imports System.Runtime.InteropServices

Namespace Global.dalnoNex.IDAO
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class DatabaseManager
    Implements IDatabaseManager

    ''' <summary>
    ''' This is the backend chosen by the latest OpenDatabase, and it is Nothing until the first
    ''' open.
    ''' </summary>
    Dim _DBM As IDatabaseManager
    ''' <summary>
    ''' Records which backend family was picked alongside _DBM.
    ''' </summary>
    Dim _DatabaseType As IDAO_Constants.ABX_DB_TYPE


    Public ReadOnly Property CreateDatabase(pvsName As String, pveLocale As LanguageConstants.ABX_DB_LANGUAGE_ENUM, Optional pveOptions As IDAO_Constants.DatabaseTypeEnum = IDAO_Constants.DatabaseTypeEnum.dbVersion30) As dalnoNex.IDAO.IDatabase Implements IDatabaseManager.CreateDatabase
        Get
            Try
                Return _DBM.CreateDatabase(pvsName, pveLocale, pveOptions)
            Catch ex As Exception
                Throw New Exception("Error in CreateDatabase : " & ex.Message)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Transaction calls go to the current _DBM, so opening another database between BeginTrans and
    ''' CommitTrans sends the commit to the new backend.
    ''' </summary>
    Public Sub BeginTrans() Implements IDatabaseManager.BeginTrans
        Try
            _DBM.BeginTrans()
        Catch ex As Exception
            Throw New Exception("Error in BeginTrans : " & ex.Message)
        End Try
    End Sub

    Public Sub CommitTrans() Implements IDatabaseManager.CommitTrans
        Try
            _DBM.CommitTrans()
        Catch ex As Exception
            Throw New Exception("Error in CommitTrans : " & ex.Message)
        End Try
    End Sub

    Public Sub CompactDatabase(pvsSrcName As String, pvsDstName As String, Optional pvsLocale As String = Nothing, Optional pveOptions As IDAO_Constants.DatabaseTypeEnum = IDAO_Constants.DatabaseTypeEnum.dbSameAsSourceDb) Implements IDatabaseManager.CompactDatabase

        Try
            _DBM.CompactDatabase(pvsSrcName, pvsDstName, pvsLocale, pveOptions)
        Catch ex As Exception
            Throw New Exception("Error in CompactDatabase : " & ex.Message)
        End Try
    End Sub


    Public ReadOnly Property Databases() As IDatabases Implements IDatabaseManager.Databases
        Get
            Try
                ' Checking for Nothing lets callers query before any database is opened without
                ' getting an exception.
                If _DBM IsNot Nothing Then
                    Return _DBM.Databases
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw New Exception("Error in property Databases : " & ex.Message)
            End Try
        End Get
    End Property


    Public ReadOnly Property OpenDatabase(pvsName As String, Optional pvbExclusive As Boolean = False, Optional pvbReadOnly As Boolean = False, Optional pvsConnect As String = "") As IDatabase Implements IDatabaseManager.OpenDatabase
        Get
            Try
                Dim lvsConnect As String = pvsConnect
                Dim lvsName As String = pvsName

                '  OpenDatabase determines the database type by the data coming in...
                If pvsName <> "" Then
                    _DBM = New DBM.ACE.AceDatabaseManager
                    _DatabaseType = IDAO_Constants.ABX_DB_TYPE.db_MS_Jet
                Else
                    ' With no name, the provider is the first ';'-separated segment of the trimmed
                    ' connect string, uppercased. "odbc;DSN=Sales" gives "ODBC" and the Ace
                    ' manager, while "Data Source=srv;Initial Catalog=db" gives another segment
                    ' and the Net manager.
                    Dim lvsParams() As String = pvsConnect.Trim().Split(";"c)
                    Dim lvsProvider As String = lvsParams(0).ToUpper
                    If lvsProvider = "ODBC" Then
                        _DBM = New DBM.ACE.AceDatabaseManager
                        _DatabaseType = IDAO_Constants.ABX_DB_TYPE.db_MS_Jet
                    Else
                        _DBM = New DBM.Net.NetDatabaseManager
                        _DatabaseType = IDAO_Constants.ABX_DB_TYPE.db_MS_Net
                    End If
                End If

                ' The name and connect string pass through unchanged to whichever backend was
                ' chosen.
                Return _DBM.OpenDatabase(lvsName, pvbExclusive, pvbReadOnly, lvsConnect)
            Catch ex As Exception
                Throw New Exception("Error in OpenDatabase : " & ex.Message)
            End Try
        End Get
    End Property


    Public Sub Rollback() Implements IDatabaseManager.Rollback
        Try
            _DBM.Rollback()
        Catch ex As Exception
            Throw New Exception("Error in Rollback : " & ex.Message)
        End Try
    End Sub


End Class
End Namespace
