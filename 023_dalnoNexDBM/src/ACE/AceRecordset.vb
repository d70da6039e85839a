' Wraps one DAO recordset from the Access interop library behind the IDAO.IRecordset interface, so
' the rest of the program works against that interface instead of the interop type. Every member
' forwards to the held _RecordSet. On any failure it throws a new plain Exception whose message
' names the member and carries the original message. Members that hand back child objects (Clone,
' OpenRecordset, Fields, Properties) build fresh Ace wrappers around what DAO returns. Bookmarks
' cross the interface as Base64 text and are decoded again in Move, and DAO's cursor rules still
' apply, so AddNew or Edit must come before Update.
Option Strict On
Option Explicit On
Namespace ACE
''' <summary>
''' AutoDual makes COM expose a dual class interface generated from the public members, so COM
''' clients can reach this wrapper either by dispatch or by vtable.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class AceRecordset
    Implements IDAO.IRecordset


    ''' <summary>
    ''' The wrapped DAO recordset. It stays Nothing after the parameterless constructor, and then
    ''' every member's call on it fails inside its Try and surfaces as that member's wrapped
    ''' Exception.
    ''' </summary>
    Private _RecordSet As Microsoft.Office.Interop.Access.Dao.Recordset = Nothing

    Public Sub New()


    End Sub

    ''' <summary>
    ''' Clone, OpenRecordset and the collection wrappers use this to put the interface around a DAO
    ''' recordset they already hold; the wrapper only stores the reference and opens nothing itself.
    ''' </summary>
    Public Sub New(ByRef pvoRecordset As Microsoft.Office.Interop.Access.Dao.Recordset)

        Me.New()

        Try

            _RecordSet = pvoRecordset

        Catch ex As Exception

            ' As in every member here, the failure is rethrown as a new Exception with a member
            ' tag in front of the message; the original is not attached as InnerException, so only
            ' its message text reaches callers.
            Throw New Exception("Error in New(recordset): " & ex.Message)

        End Try

    End Sub

    Public Property AbsolutePosition As Integer Implements IDAO.IRecordset.AbsolutePosition
        Get
            Try

                Return _RecordSet.AbsolutePosition

            Catch ex As Exception

                Throw New Exception("Error in AbsolutePosition() get: " & ex.Message)

            End Try

        End Get

        Set
            Try

                ' The value goes to DAO unchanged, and DAO decides whether it is in range; an
                ' out-of-range position surfaces as the AbsolutePosition set error.
                _RecordSet.AbsolutePosition = Value

            Catch ex As Exception

                Throw New Exception("Error in AbsolutePosition() set: " & ex.Message)

            End Try

        End Set

    End Property

    Public Sub AddNew() Implements IDAO.IRecordset.AddNew

        Try

            ' Starts a new record in DAO's edit buffer; nothing is written until Update, and
            ' CancelUpdate discards it.
            _RecordSet.AddNew()

        Catch ex As Exception

            Throw New Exception("Error in AddNew(): " & ex.Message)

        End Try

    End Sub

    Public ReadOnly Property BOF As Boolean Implements IDAO.IRecordset.BOF
        Get
            Try

                Return _RecordSet.BOF

            Catch ex As Exception

                Throw New Exception("Error in BOF() get: " & ex.Message)

            End Try
        End Get
    End Property

    Public ReadOnly Property Bookmark As String Implements IDAO.IRecordset.Bookmark
        Get
            ' DirectCast requires DAO to hand the bookmark over as a Byte array; any other type
            ' raises InvalidCastException, reported as the Bookmark get error.
            Try

                ' Converted to Base64 text, so callers get a String that Move turns back into the
                ' bookmark value DAO returns.
                Return Convert.ToBase64String(DirectCast(_RecordSet.Bookmark, Byte()))

            Catch ex As Exception

                Throw New Exception("Error in Bookmark() get: " & ex.Message)

            End Try
        End Get
    End Property

    Public Sub Cancel() Implements IDAO.IRecordset.Cancel

        Try

            _RecordSet.Cancel()

        Catch ex As Exception

            Throw New Exception("Error in Cancel(): " & ex.Message)

        End Try

    End Sub

    Public Sub CancelUpdate() Implements IDAO.IRecordset.CancelUpdate

        Try

            ' Discards the pending changes begun by AddNew or Edit without writing them.
            _RecordSet.CancelUpdate()

        Catch ex As Exception

            Throw New Exception("Error in CancelUpdate(): " & ex.Message)

        End Try

    End Sub

    Public ReadOnly Property Clone As IDAO.IRecordset Implements IDAO.IRecordset.Clone
        Get
            Dim oIRecordset As IDAO.IRecordset
            Try

                ' Each read asks DAO for a new clone and wraps it in a new AceRecordset, so two
                ' reads give two separate objects that the caller closes separately.
                oIRecordset = New AceRecordset(_RecordSet.Clone())
                Return oIRecordset

            Catch ex As Exception

                Throw New Exception("Error in Clone() get: " & ex.Message)

            End Try
        End Get
    End Property

    Public Sub Close() Implements IDAO.IRecordset.Close

        Try

            _RecordSet.Close()
            ' Raised only after DAO's Close returns normally; if Close throws, the event is
            ' skipped and listeners are not told.
            RaiseEvent Recordset_Close()

        Catch ex As Exception

            Throw New Exception("Error in Close(): " & ex.Message)

        End Try

    End Sub

    Public ReadOnly Property DateCreated As Date Implements IDAO.IRecordset.DateCreated
        Get
            Try

                ' CDate converts the Object DAO returns; a value that cannot become a Date raises
                ' an error reported as the DateCreated get error.
                Return CDate(_RecordSet.DateCreated)

            Catch ex As Exception

                Throw New Exception("Error in DateCreated() get: " & ex.Message)

            End Try
        End Get
    End Property

    Public Sub Delete() Implements IDAO.IRecordset.Delete

        Try

            _RecordSet.Delete()

        Catch ex As Exception

            Throw New Exception("Error in Delete(): " & ex.Message)

        End Try

    End Sub

    Public Sub Edit() Implements IDAO.IRecordset.Edit

        Try

            _RecordSet.Edit()

        Catch ex As Exception

            Throw New Exception("Error in Edit(): " & ex.Message)

        End Try

    End Sub

    Public ReadOnly Property EditMode As IDAO.IDAO_Constants.EditModeEnum Implements IDAO.IRecordset.EditMode
        Get
            Try

                ' The DAO edit mode is cast by number into the IDAO enum, so the two enums must
                ' keep the same numeric values for the result to name the same state.
                Return CType(_RecordSet.EditMode, IDAO.IDAO_Constants.EditModeEnum)

            Catch ex As Exception

                Throw New Exception("Error in EditMode() get: " & ex.Message)

            End Try
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean Implements IDAO.IRecordset.EOF
        Get
            Try

                Return _RecordSet.EOF

            Catch ex As Exception

                Throw New Exception("Error in EOF() get: " & ex.Message)

            End Try
        End Get
    End Property

    Public Property Fields As IDAO.IFields Implements IDAO.IRecordset.Fields
        Get
            Dim oIFields As IDAO.IFields
            Try

                ' A new AceFields wrapper is built on every read, around this recordset's DAO
                ' Fields collection.
                oIFields = New AceFields(_RecordSet.Fields)
                Return oIFields

            Catch ex As Exception

                Throw New Exception("Error in Fields() get: " & ex.Message)

            End Try
        End Get
        Set(ByVal value As IDAO.IFields)
            ' Thrown outside any Try, so callers receive the NotImplementedException itself and
            ' not a wrapped Exception.
            Throw New NotImplementedException("JetRecordset.Fields(Set)")
        End Set
    End Property

    Public Property Filter As String Implements IDAO.IRecordset.Filter
        Get
            Try

                Return _RecordSet.Filter

            Catch ex As Exception

                Throw New Exception("Error in Filter() get: " & ex.Message)

            End Try

        End Get
        Set(ByVal pvsFilter As String)
            Try

                ' In DAO a new Filter affects only recordsets opened from this one afterwards, for
                ' example through OpenRecordset below; it does not reshape this recordset.
                _RecordSet.Filter = pvsFilter

            Catch ex As Exception

                Throw New Exception("Error in Filter() set: " & ex.Message)

            End Try

        End Set
    End Property

    ''' <summary>
    ''' The Find methods forward the criteria unchanged and do not report whether a record was
    ''' found; callers read NoMatch straight after to learn that.
    ''' </summary>
    Public Sub FindFirst(ByVal pvsCriteria As String) Implements IDAO.IRecordset.FindFirst

        Try

            _RecordSet.FindFirst(pvsCriteria)

        Catch ex As Exception

            Throw New Exception("Error in FindFirst() : " & ex.Message)

        End Try
    End Sub

    Public Sub FindLast(ByVal pvsCriteria As String) Implements IDAO.IRecordset.FindLast

        Try

            _RecordSet.FindLast(pvsCriteria)

        Catch ex As Exception

            Throw New Exception("Error in FindLast() : " & ex.Message)

        End Try
    End Sub

    Public Sub FindNext(ByVal pvsCriteria As String) Implements IDAO.IRecordset.FindNext

        Try

            _RecordSet.FindNext(pvsCriteria)

        Catch ex As Exception

            Throw New Exception("Error in FindNext(): " & ex.Message)

        End Try
    End Sub

    Public Sub FindPrevious(ByVal pvsCriteria As String) Implements IDAO.IRecordset.FindPrevious

        Try

            _RecordSet.FindPrevious(pvsCriteria)

        Catch ex As Exception

            Throw New Exception("Error in FindPrevious(): " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' -1 stands for "not supplied" and selects the call without a count, so DAO applies its own
    ''' default. Any other value, including 0, is forwarded, e.g. GetRows(5) asks DAO for 5 rows.
    ''' DAO returns a two-dimensional array, which DirectCast requires to be Object(,).
    ''' </summary>
    Public ReadOnly Property GetRows(Optional ByVal pviNumRows As Integer = -1) As Object(,) Implements IDAO.IRecordset.GetRows
        Get
            Try

                If pviNumRows = -1 Then
                    Return DirectCast(_RecordSet.GetRows(), Object(,))
                Else
                    Return DirectCast(_RecordSet.GetRows(pviNumRows), Object(,))
                End If

            Catch ex As Exception

                Throw New Exception("Error in GetRows() get: " & ex.Message)

            End Try

        End Get
    End Property

    Public Property Index As String Implements IDAO.IRecordset.Index
        Get
            Try

                Return _RecordSet.Index

            Catch ex As Exception

                Throw New Exception("Error in Index() get: " & ex.Message)

            End Try

        End Get
        Set(ByVal pvsIndexName As String)
            Try

                ' Index names the table index that Seek searches, so it must be set before calling
                ' Seek.
                _RecordSet.Index = pvsIndexName

            Catch ex As Exception

                Throw New Exception("Error in Index() set: " & ex.Message)

            End Try

        End Set
    End Property

    Public ReadOnly Property LastModified As String Implements IDAO.IRecordset.LastModified
        Get
            Try

                ' Encoded the same way as Bookmark, so this text can be passed to Move(rows,
                ' bookmark) to return to the record last added or changed.
                Return Convert.ToBase64String(DirectCast(_RecordSet.LastModified, Byte()))

            Catch ex As Exception

                Throw New Exception("Error in LastModified() get: " & ex.Message)

            End Try
        End Get
    End Property

    Public ReadOnly Property LastUpdated As Date Implements IDAO.IRecordset.LastUpdated
        Get
            Try

                ' Converted with CDate as in DateCreated; a non-date value surfaces as the
                ' LastUpdated get error.
                Return CDate(_RecordSet.LastUpdated)

            Catch ex As Exception

                Throw New Exception("Error in LastUpdated() get: " & ex.Message)

            End Try
        End Get
    End Property

    Public Sub Move(ByVal pviRows As Integer) Implements IDAO.IRecordset.Move

        Try

            ' Positive counts move forward and negative counts move backward from the current
            ' record.
            _RecordSet.Move(pviRows)

        Catch ex As Exception

            Throw New Exception("Error in Move(rows): " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' The bookmark text is decoded from Base64 back to bytes before DAO sees it. Text that is not
    ''' valid Base64 raises FormatException, reported as the Move(rows, bookmark) error. Example:
    ''' Move(0, b) returns to the record bookmark b was taken from, and Move(2, b) lands two records
    ''' after it.
    ''' </summary>
    Public Sub Move(ByVal pviRows As Integer, ByVal pvoBookmark As String) Implements IDAO.IRecordset.Move

        Try

            _RecordSet.Move(pviRows, Convert.FromBase64String(pvoBookmark))

        Catch ex As Exception

            Throw New Exception("Error in Move(rows, bookmark): " & ex.Message)

        End Try
    End Sub

    Public Sub MoveFirst() Implements IDAO.IRecordset.MoveFirst

        Try

            _RecordSet.MoveFirst()

        Catch ex As Exception

            Throw New Exception("Error in MoveFirst(): " & ex.Message)

        End Try
    End Sub

    Public Sub MoveLast() Implements IDAO.IRecordset.MoveLast

        Try

            _RecordSet.MoveLast()

        Catch ex As Exception

            Throw New Exception("Error in MoveLast(): " & ex.Message)

        End Try
    End Sub

    Public Sub MoveNext() Implements IDAO.IRecordset.MoveNext

        Try

            ' Moving past the last record leaves EOF True, and a further MoveNext then fails and
            ' surfaces as the MoveNext error, so loops test EOF before each move.
            _RecordSet.MoveNext()

        Catch ex As Exception

            Throw New Exception("Error in MoveNext(): " & ex.Message)

        End Try
    End Sub

    Public Sub MovePrevious() Implements IDAO.IRecordset.MovePrevious

        Try

            _RecordSet.MovePrevious()

        Catch ex As Exception

            Throw New Exception("Error in MovePrevious(): " & ex.Message)

        End Try
    End Sub

    Public ReadOnly Property Name As String Implements IDAO.IRecordset.Name
        Get
            Try

                Return _RecordSet.Name

            Catch ex As Exception

                Throw New Exception("Error in Name() get: " & ex.Message)

            End Try
        End Get
    End Property

    Public ReadOnly Property NoMatch As Boolean Implements IDAO.IRecordset.NoMatch
        Get
            Try

                ' Set by the Find methods and Seek, so it is meaningful only when read right after
                ' one of them.
                Return _RecordSet.NoMatch

            Catch ex As Exception

                Throw New Exception("Error in NoMatch() get: " & ex.Message)

            End Try
        End Get
    End Property

    Public ReadOnly Property OpenRecordset(Optional pveType As IDAO.IDAO_Constants.RecordsetTypeEnum = IDAO.IDAO_Constants.RecordsetTypeEnum.dbNotSet, Optional pveOptions As IDAO.IDAO_Constants.RecordsetOptionEnum = IDAO.IDAO_Constants.RecordsetOptionEnum.dbNotSet) As IDAO.IRecordset Implements IDAO.IRecordset.OpenRecordset
        Get
            Dim oIRecordset As IDAO.IRecordset

            Try

                ' Opens a further DAO recordset based on this one, which picks up any Filter or
                ' Sort set here. The result is wrapped in its own AceRecordset, and the caller
                ' must close it separately.
                oIRecordset = New AceRecordset(_RecordSet.OpenRecordset(CType(pveType, IDAO.IDAO_Constants.RecordsetTypeEnum), CType(pveOptions, IDAO.IDAO_Constants.RecordsetOptionEnum)))

                Return oIRecordset

            Catch ex As Exception

                Throw New Exception("Error in OpenRecordset() get: " & ex.Message)

            End Try

        End Get
    End Property

    Public Property Properties As IDAO.IProperties Implements IDAO.IRecordset.Properties
        Get
            Try

                Return New AceProperties(_RecordSet.Properties)

            Catch ex As Exception

                Throw New Exception("Error in Properties() get: " & ex.Message)

            End Try
        End Get
        Set(value As IDAO.IProperties)
            Throw New NotImplementedException("JetRecordset.Properties(Set)")
        End Set


    End Property

    Public ReadOnly Property RecordCount As Integer Implements IDAO.IRecordset.RecordCount
        Get
            Try

                ' For dynaset and snapshot recordsets DAO counts only the records visited so far,
                ' so MoveLast first when the full count is needed.
                Return _RecordSet.RecordCount

            Catch ex As Exception

                Throw New Exception("Error in RecordCount() get: " & ex.Message)

            End Try
        End Get
    End Property

    ''' <summary>
    ''' Raised by Close, with no arguments, once the DAO recordset has closed.
    ''' </summary>
    Public Event Recordset_Close() Implements IDAO.IRecordset.Recordset_Close

    Public Sub ReQuery() Implements IDAO.IRecordset.ReQuery

        Try

            ' Re-runs the query behind the recordset, so bookmarks taken before it should not be
            ' reused afterwards.
            _RecordSet.Requery()

        Catch ex As Exception

            Throw New Exception("Error in ReQuery(): " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Picks the DAO Seek call by the highest-numbered key that is not Nothing, and passes every
    ''' key up to that one in order. Example: Seek("=", "A", Nothing, "C") fails the pvsKey10 to
    ''' pvsKey4 tests, stops at pvsKey3, and calls DAO with "=", "A", Nothing, "C". Seek("&gt;=",
    ''' "A") reaches the final single-key call.
    ''' </summary>
    Public Sub Seek(ByVal pvsComparison As String, ByVal pvsKey1 As String, Optional ByVal pvsKey2 As String = Nothing, Optional ByVal pvsKey3 As String = Nothing,
        Optional ByVal pvsKey4 As String = Nothing, Optional ByVal pvsKey5 As String = Nothing, Optional ByVal pvsKey6 As String = Nothing,
        Optional ByVal pvsKey7 As String = Nothing, Optional ByVal pvsKey8 As String = Nothing, Optional ByVal pvsKey9 As String = Nothing,
        Optional ByVal pvsKey10 As String = Nothing) Implements IDAO.IRecordset.Seek

        Try

            ' The tests run from pvsKey10 downwards, so the first one that passes marks the
            ' highest supplied key; only Nothing counts as absent.
            If Not pvsKey10 Is Nothing Then

                _RecordSet.Seek(pvsComparison, pvsKey1, pvsKey2, pvsKey3, pvsKey4, pvsKey5, pvsKey6, pvsKey7, pvsKey8, pvsKey9, pvsKey10)
                Return

            End If

            If Not pvsKey9 Is Nothing Then

                _RecordSet.Seek(pvsComparison, pvsKey1, pvsKey2, pvsKey3, pvsKey4, pvsKey5, pvsKey6, pvsKey7, pvsKey8, pvsKey9)
                Return

            End If

            If Not pvsKey8 Is Nothing Then

                _RecordSet.Seek(pvsComparison, pvsKey1, pvsKey2, pvsKey3, pvsKey4, pvsKey5, pvsKey6, pvsKey7, pvsKey8)
                Return

            End If

            If Not pvsKey7 Is Nothing Then

                _RecordSet.Seek(pvsComparison, pvsKey1, pvsKey2, pvsKey3, pvsKey4, pvsKey5, pvsKey6, pvsKey7)
                Return

            End If

            If Not pvsKey6 Is Nothing Then

                _RecordSet.Seek(pvsComparison, pvsKey1, pvsKey2, pvsKey3, pvsKey4, pvsKey5, pvsKey6)
                Return

            End If

            If Not pvsKey5 Is Nothing Then

                _RecordSet.Seek(pvsComparison, pvsKey1, pvsKey2, pvsKey3, pvsKey4, pvsKey5)
                Return

            End If

            If Not pvsKey4 Is Nothing Then

                _RecordSet.Seek(pvsComparison, pvsKey1, pvsKey2, pvsKey3, pvsKey4)
                Return

            End If

            If Not pvsKey3 Is Nothing Then

                _RecordSet.Seek(pvsComparison, pvsKey1, pvsKey2, pvsKey3)
                Return

            End If

            If Not pvsKey2 Is Nothing Then

                _RecordSet.Seek(pvsComparison, pvsKey1, pvsKey2)
                Return

            End If

            ' Only pvsKey1 remains. It is never tested, so a Nothing first key is still forwarded
            ' to DAO.
            _RecordSet.Seek(pvsComparison, pvsKey1)

            Return

        Catch ex As Exception

            Throw New Exception("Error in Seek(): " & ex.Message)

        End Try
    End Sub

    Public Property Sort As String Implements IDAO.IRecordset.Sort
        Get
            Try

                Return _RecordSet.Sort

            Catch ex As Exception

                Throw New Exception("Error in Sort() get: " & ex.Message)

            End Try

        End Get
        Set(ByVal pvsSort As String)
            Try

                ' As with Filter, the new order in DAO applies to recordsets opened from this one
                ' afterwards.
                _RecordSet.Sort = pvsSort

            Catch ex As Exception

                Throw New Exception("Error in Sort() set: " & ex.Message)

            End Try

        End Set
    End Property

    Public ReadOnly Property Transactions As Boolean Implements IDAO.IRecordset.Transactions
        Get
            Try

                Return _RecordSet.Transactions

            Catch ex As Exception

                Throw New Exception("Error in Transactions() get: " & ex.Message)

            End Try
        End Get
    End Property

    Public ReadOnly Property Type As Object Implements IDAO.IRecordset.Type
        Get
            Try

                ' Returned as the raw DAO value, not converted to an IDAO enum as EditMode is.
                Return _RecordSet.Type

            Catch ex As Exception

                Throw New Exception("Error in Type() get: " & ex.Message)

            End Try
        End Get
    End Property

    Public ReadOnly Property Updatable As Boolean Implements IDAO.IRecordset.Updatable
        Get
            Try

                Return _RecordSet.Updatable

            Catch ex As Exception

                Throw New Exception("Error in Updatable() get: " & ex.Message)

            End Try
        End Get
    End Property

    Public Sub Update() Implements IDAO.IRecordset.Update

        Try

            ' Writes the buffer begun by AddNew or Edit; with no pending edit DAO raises an error,
            ' which surfaces as the Update error.
            _RecordSet.Update()

        Catch ex As Exception

            Throw New Exception("Error in Update(): " & ex.Message)

        End Try
    End Sub

    Public ReadOnly Property ValidationRule As String Implements IDAO.IRecordset.ValidationRule
        Get
            Try

                Return _RecordSet.ValidationRule

            Catch ex As Exception

                Throw New Exception("Error in ValidationRule() get: " & ex.Message)

            End Try
        End Get
    End Property

    Public ReadOnly Property ValidationText As String Implements IDAO.IRecordset.ValidationText
        Get
            Try

                Return _RecordSet.ValidationText

            Catch ex As Exception

                Throw New Exception("Error in ValidationText() get: " & ex.Message)

            End Try
        End Get
    End Property

End Class
End Namespace
