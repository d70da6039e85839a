' Wraps one DAO index object behind the IIndex interface so callers can read and set its flags,
' name and fields without using DAO directly. Each property forwards straight to the wrapped
' object and nothing is cached, so every read reflects DAO's current state. Fields and Properties
' return fresh wrapper objects around the DAO sub-collections on each call. A new index field is
' made with CreateField and then added through the wrapper returned by Fields. The index itself
' joins a table through AceIndexes.Append, which reaches the DAO object through DaoObject.
Imports dalnoNex.IDAO
Imports dalnoNex.IDAO.IDAO_Constants
Imports AccessDao = Microsoft.Office.Interop.Access.Dao


Namespace ACE
    ''' <summary>
    ''' AutoDual makes COM clients see a dual interface generated from this class's public members,
    ''' so late-bound and early-bound callers reach the same properties.
    ''' </summary>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
    Friend Class AceIndex
        Implements IIndex

        ''' <summary>
        ''' _Index stays Nothing when the parameterless constructor is used; every member then fails
        ''' with a null reference, which its Catch turns into an "Error in ..." exception.
        ''' </summary>
        Private _Index As AccessDao.Index = Nothing
        ''' <summary>The wrapped DAO object, for the collections' Append.</summary>
        Friend ReadOnly Property DaoObject As AccessDao.Index
            Get
                Return _Index
            End Get
        End Property

        Public Sub New()

        End Sub

        Public Sub New(pIndex As AccessDao.Index)
            ' The DAO reference is stored as given with no null check, so a Nothing argument is
            ' only noticed at the first member call.
            MyClass.New()
            Try
                _Index = pIndex
            Catch ex As Exception
                Throw New Exception("Error in New(index): " & ex.Message)
            End Try
        End Sub

        Public Property Clustered As Boolean Implements IIndex.Clustered
            Get
                Try
                    ' Accessors in this class follow this pattern: DAO's exception is replaced by
                    ' a plain Exception whose message names the member, so callers can tell
                    ' failures apart only by message text, not by exception type.
                    Return _Index.Clustered
                Catch ex As Exception
                    Throw New Exception("Error in Clustered() get: " & ex.Message)
                End Try
            End Get
            Set(value As Boolean)
                Try
                    ' Setters forward the value at once; whether DAO accepts the change is up to
                    ' DAO, and a refusal surfaces as an "Error in ... set" exception.
                    _Index.Clustered = value
                Catch ex As Exception
                    Throw New Exception("Error in Clustered() set: " & ex.Message)
                End Try
            End Set
        End Property

        ''' <summary>
        ''' The three optional arguments go to DAO unchanged, defaults included. The new field comes
        ''' back wrapped in an AceField but is not yet part of the index; it joins only when passed
        ''' to Fields.Append, which unwraps it again through AceField.DaoObject.
        ''' </summary>
        Public Function CreateField(Optional pvsName As String = Nothing, Optional pveType As DataTypeEnum = DataTypeEnum.dbTypeNotSet, Optional pvlSize As Integer = -1) As IField Implements IIndex.CreateField
            Try
                Dim oField As AccessDao.Field = _Index.CreateField(pvsName, pveType, pvlSize)
                CreateField = New AceField(oField)
            Catch ex As Exception
                Throw New Exception("Error in CreateField() : " & ex.Message)
            End Try
        End Function

        Public ReadOnly Property DistinctCount As Integer Implements IIndex.DistinctCount
            Get
                Try
                    Return _Index.DistinctCount
                Catch ex As Exception
                    Throw New Exception("Error in DistinctCount() get: " & ex.Message)
                End Try
            End Get
        End Property

        Public Property Fields As IFields Implements IIndex.Fields
            Get
                Try
                    ' A new AceIndexFields is built on every read, so two reads return different
                    ' wrapper objects over the same DAO collection; compare contents, not
                    ' references.
                    Dim oFields As AccessDao.IndexFields = _Index.Fields
                    Return New AceIndexFields(oFields)
                Catch ex As Exception
                    Throw New Exception("Error in Fields() get: " & ex.Message)
                End Try
            End Get
            Set(value As IFields)
                Throw New NotImplementedException("Fields() set")
            End Set
        End Property

        Friend Event Index_Field_Append(pvoIndex As IIndex, ByVal pvoField As IField) Implements IIndex.Index_Field_Append

        Friend Event Index_Field_Delete(pvoIndex As IIndex, pvsFieldName As String) Implements IIndex.Index_Field_Delete

        Friend Event Index_Field_Rename(pvoIndex As IIndex, pvsOldName As String, pvsNewName As String) Implements IIndex.Index_Field_Rename

        Public ReadOnly Property Foreign As Boolean Implements IIndex.Foreign
            Get
                Try
                    Return _Index.Foreign
                Catch ex As Exception
                    Throw New Exception("Error in Foreign() get: " & ex.Message)
                End Try
            End Get
        End Property

        Public Property IgnoreNulls As Boolean Implements IIndex.IgnoreNulls
            Get
                Try
                    Return _Index.IgnoreNulls
                Catch ex As Exception
                    Throw New Exception("Error in IgnoreNulls() get: " & ex.Message)
                End Try
            End Get
            Set(value As Boolean)
                Try
                    _Index.IgnoreNulls = value
                Catch ex As Exception
                    Throw New Exception("Error in IgnoreNulls() set: " & ex.Message)
                End Try
            End Set
        End Property

        Public Property Name As String Implements IIndex.Name
            Get
                Try
                    Return _Index.Name
                Catch ex As Exception
                    Throw New Exception("Error in Name() get: " & ex.Message)
                End Try
            End Get
            Set(value As String)
                Try
                    _Index.Name = value
                Catch ex As Exception
                    Throw New Exception("Error in Name() set: " & ex.Message)
                End Try
            End Set
        End Property

        Friend Event Index_Rename(pvoIndex As IIndex, pvsOldName As String, pvsNewName As String) Implements IIndex.Index_Rename

        Public Property Primary As Boolean Implements IIndex.Primary
            Get
                Try
                    Return _Index.Primary
                Catch ex As Exception
                    Throw New Exception("Error in Primary() get: " & ex.Message)
                End Try
            End Get
            Set(value As Boolean)
                Try
                    _Index.Primary = value
                Catch ex As Exception
                    Throw New Exception("Error in Primary() set: " & ex.Message)
                End Try
            End Set
        End Property

        Public Property Properties As IProperties Implements IIndex.Properties
            Get
                Try
                    ' As with Fields, each read wraps the DAO Properties collection in a new
                    ' AceProperties.
                    Return New AceProperties(_Index.Properties)
                Catch ex As Exception
                    Throw New Exception("Error in Properties() get: " & ex.Message)
                End Try
            End Get
            Set(value As IProperties)
                Throw New NotImplementedException("Properties() set")
            End Set
        End Property

        Public Property Required As Boolean Implements IIndex.Required
            Get
                Try
                    Return _Index.Required
                Catch ex As Exception
                    Throw New Exception("Error in Required() get: " & ex.Message)
                End Try
            End Get
            Set(value As Boolean)
                Try
                    _Index.Required = value
                Catch ex As Exception
                    Throw New Exception("Error in Required() set: " & ex.Message)
                End Try
            End Set
        End Property

        Public Property Unique As Boolean Implements IIndex.Unique
            Get
                Try
                    Return _Index.Unique
                Catch ex As Exception
                    Throw New Exception("Error in Unique() get: " & ex.Message)
                End Try
            End Get
            Set(value As Boolean)
                Try
                    _Index.Unique = value
                Catch ex As Exception
                    Throw New Exception("Error in Unique() set: " & ex.Message)
                End Try
            End Set
        End Property

    End Class

End Namespace
