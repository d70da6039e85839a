' Exposes a DAO TableDefs collection through the ITabledefs interface, with AceTabledefsEnumerator
' supporting For Each over it. Each member hands its work to the wrapped collection and rethrows
' any failure as a plain Exception, tagged with the member name and keeping only the original
' message. Item and the enumerator wrap the DAO TableDef in a new AceTabledef on every read, so
' two reads of the same table give two different wrapper objects. The enumerator holds the same
' live collection rather than a snapshot, so a table added or deleted while enumerating changes
' what the later positions return.
Imports Microsoft.Office.Interop.Access.Dao
Imports dalnoNex.IDAO
Imports dalnoNex.IDAO.IDAO_Constants
Namespace ACE
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Partial Friend Class AceTabledefs : Implements ITabledefs

    ''' <summary>
    ''' Stays Nothing after the parameterless constructor, in which case each member below fails and
    ''' surfaces as a wrapped exception.
    ''' </summary>
    Private _Tabledefs As Microsoft.Office.Interop.Access.Dao.TableDefs = Nothing

    Public Sub New()
    End Sub
    Public Sub New(ByVal pTabledefs As Microsoft.Office.Interop.Access.Dao.TableDefs)
        Me.New()
        Try
            _Tabledefs = pTabledefs
        Catch ex As Exception
            ' Wrapping replaces the original exception type, so callers can only tell failures
            ' apart by the message text.
            Throw New Exception("Error in New(tabledefs): " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' The rename events carry the old name because the ITabledef passed in already holds the new
    ''' one.
    ''' </summary>
    Friend Event Table_Append(dbObject As ITabledef) Implements ITabledefs.Table_Append
    Friend Event Table_Rename(dbObject As ITabledef, sOldName As String) Implements ITabledefs.Table_Rename

    Public ReadOnly Property Count As Integer Implements ITabledefs.Count
        Get
            Try
                ' Read on each call, so it reflects appends and deletes made on the live DAO
                ' collection since the last Refresh.
                Return _Tabledefs.Count
            Catch ex As Exception
                Throw New Exception("Error in Count() get: " & ex.Message)
            End Try
        End Get
    End Property

    Friend Event Table_Delete(dbObject As ITabledef) Implements ITabledefs.Table_Delete
    Public Sub Delete(pvsName As String) Implements ITabledefs.Delete
        Try
            ' DAO removes the table by name, and the failure text DAO gives for an unknown name is
            ' passed on inside the wrapper message.
            _Tabledefs.Delete(pvsName)
        Catch ex As Exception
            Throw New Exception("Error in Delete(): " & ex.Message)
        End Try
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements ITabledefs.GetEnumerator
        Try
            ' The enumerator starts before the first table and shares this collection, so each
            ' call yields an independent cursor.
            Return New AceTabledefsEnumerator(_Tabledefs)
        Catch ex As Exception
            Throw New Exception("Error in GetEnumerator(): " & ex.Message)
        End Try
    End Function

    Public Overloads Sub Refresh() Implements ITabledefs.Refresh
        Try
            ' Re-reads the table list from the database, which lets Count and Item see changes
            ' made by other connections.
            _Tabledefs.Refresh()
        Catch ex As Exception
            Throw New Exception("Error in Refresh(): " & ex.Message)
        End Try
    End Sub
    Default Public ReadOnly Property Item(pvoIndex As Object) As ITabledef Implements ITabledefs.Item
        Get
            Try
                ' The Object index goes straight to DAO's default member, so it may be an ordinal
                ' such as 0 or a table name string.
                Dim toTableDef As Microsoft.Office.Interop.Access.Dao.TableDef = _Tabledefs(pvoIndex)
                ' A fresh AceTabledef is built on each access, so comparing two results by
                ' reference tells nothing about whether they are the same table.
                Dim roTableDef As ITabledef = New AceTabledef(toTableDef)
                Return roTableDef
            Catch ex As Exception
                Throw New Exception("Error in Item() get: " & ex.Message)
            End Try
        End Get
    End Property

    Friend Event Table_Field_Append(pro_Object As Object, pvoField As IField) Implements ITabledefs.Table_Field_Append
    Friend Event Table_Field_Delete(pro_Object As Object, pvoField As IField) Implements ITabledefs.Table_Field_Delete
    Friend Event Table_Field_Rename(pvoField As IField, sOldName As String) Implements ITabledefs.Table_Field_Rename
    Friend Event Table_Field_Property_Append(pro_Object As Object, pvoField As IField, pvoProp As IProperty) Implements ITabledefs.Table_Field_Property_Append
    Friend Event Table_Field_Property_Delete(pro_Object As Object, pvoField As IField, pvoProp As IProperty) Implements ITabledefs.Table_Field_Property_Delete

    Friend Event Table_Index_Append(pro_Object As Object, pvoIdx As IIndex) Implements ITabledefs.Table_Index_Append
    Friend Event Table_Index_Delete(pro_Object As Object, pvoIdx As IIndex) Implements ITabledefs.Table_Index_Delete
    Friend Event Table_Index_Rename(pvoIdx As IIndex, sOldName As String) Implements ITabledefs.Table_Index_Rename

    Friend Event Table_Index_Field_Append(pro_Object As Object, pvoIdx As IIndex, pvoIdxField As IField) Implements ITabledefs.Table_Index_Field_Append
    Friend Event Table_Index_Field_Delete(pro_Object As Object, pvoIdx As IIndex, pvoIdxField As IField) Implements ITabledefs.Table_Index_Field_Delete
    Friend Event Table_Index_Field_Rename(pro_Object As Object, pvoIdx As IIndex, pvoIdxField As IField, sOldName As String) Implements ITabledefs.Table_Index_Field_Rename

    Friend Event Table_Property_Append(pro_Object As Object, pvoProp As IProperty) Implements ITabledefs.Table_Property_Append
    Friend Event Table_Property_Delete(pro_Object As Object, pvoProp As IProperty) Implements ITabledefs.Table_Property_Delete

End Class
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Friend Class AceTabledefsEnumerator
    Implements System.Collections.IEnumerator
    Implements System.IDisposable
    ''' <summary>
    ''' Starts at -1 so that the first MoveNext lands on ordinal 0, following the IEnumerator
    ''' contract of positioning before the first element.
    ''' </summary>
    Private _Position As Integer = -1
    Private _Items As Microsoft.Office.Interop.Access.Dao.TableDefs
    Public Sub New(ByVal poTabledefs As Microsoft.Office.Interop.Access.Dao.TableDefs)
        Try
            _Items = poTabledefs
        Catch ex As Exception
            Throw New Exception("Error in New(tabledefs): " & ex.Message)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Finalize()
    End Sub
    Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
        Get
            Try
                ' Reading Current before the first MoveNext indexes DAO with -1, and that failure
                ' comes back as the wrapped "Error in Current() get" exception.
                Dim toTableDef As Microsoft.Office.Interop.Access.Dao.TableDef = _Items(_Position)
                Current = New AceTabledef(toTableDef)
            Catch ex As Exception
                Throw New Exception("Error in Current() get: " & ex.Message)
            End Try
        End Get
    End Property
    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        Try
            _Position += 1
            ' With 3 tables, MoveNext returns True for positions 0, 1 and 2, then False once the
            ' position reaches 3. Count is re-read each time, so changes to the collection during
            ' the loop move the end point.
            Return _Position < _Items.Count()
        Catch ex As Exception
            Throw New Exception("Error in MoveNext(): " & ex.Message)
        End Try
    End Function
    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        Try
            ' Only rewinds the cursor; the next MoveNext starts again at ordinal 0 of the live
            ' collection.
            _Position = -1
        Catch ex As Exception
            Throw New Exception("Error in Reset(): " & ex.Message)
        End Try
    End Sub
End Class
End Namespace
