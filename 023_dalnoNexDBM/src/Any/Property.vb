' Holds one named, typed value behind DAO.IProperty: a name, a data type, an inherited flag and an
' untyped value. The constructors set these at once, and Inherited can be set only there, while
' Name, Type and Value stay writable afterwards. Properties stores instances of this class and
' finds them by Name.
Imports VB = Microsoft.VisualBasic
Imports DAO = dalnoNex.IDAO

Namespace Any

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
Friend Class [Property]
    Implements DAO.IProperty

    Sub New()

    End Sub

    Sub New(ByVal pvsName As String,
            ByVal pvtType As DAO.IDAO_Constants.DataTypeEnum,
            ByVal pvbInherited As Boolean)

        ' Me.New() runs first, together with the field initializers declared further down, so the
        ' assignments that follow are not reset to those defaults.
        Me.New()

        Try

            Me.Name = pvsName
            Me.Type = pvtType
            ' Inherited has no setter, so a constructor argument is its only source; the
            ' parameterless constructor leaves it False.
            Me._Inherited = pvbInherited

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & ex.Message)
        End Try

    End Sub

    Sub New(ByVal pvsName As String,
            ByVal pvtType As DAO.IDAO_Constants.DataTypeEnum,
            ByVal pvbInherited As Boolean,
            ByVal pvsValue As String)

        Me.New()

        Try

            Me.Name = pvsName
            Me.Type = pvtType
            Me._Inherited = pvbInherited
            ' The value arrives as a String but is stored as Object, and the Value setter later
            ' accepts any type, so readers should not assume a string.
            Me._Value = pvsValue

        Catch ex As Exception
            Throw New Exception("Error in " & System.Reflection.MethodBase.GetCurrentMethod.Name & ":" & ex.Message)
        End Try

    End Sub

#Region "Data fields"

    Private _Inherited As Boolean = False
    Private _Name As String = ""
    Private _Type As DAO.IDAO_Constants.DataTypeEnum = DAO.IDAO_Constants.DataTypeEnum.dbTypeNotSet
    ''' <summary>
    ''' Stays Nothing until set; the three-argument constructor leaves it Nothing.
    ''' </summary>
    Private _Value As Object = Nothing

#End Region

    Public ReadOnly Property Inherited As Boolean Implements DAO.IProperty.Inherited
        Get
            Return Me._Inherited
        End Get
    End Property

    Public Property Name As String Implements DAO.IProperty.Name
        Get
            Return Me._Name
        End Get
        Set(ByVal value As String)
            Me._Name = value
        End Set
    End Property

    Public Property Type As DAO.IDAO_Constants.DataTypeEnum Implements DAO.IProperty.Type
        Get
            Return Me._Type
        End Get
        Set(ByVal value As DAO.IDAO_Constants.DataTypeEnum)
            Me._Type = value
        End Set
    End Property

    Public Property Value As Object Implements DAO.IProperty.Value
        Get
            Return Me._Value
        End Get
        Set(pvNewValue As Object)
            Me._Value = pvNewValue
        End Set
    End Property

End Class

End Namespace
