Option Explicit On

Imports dalnoNex.IDAO.IDAO_Constants
Imports System.Runtime.InteropServices

Namespace Net
''' <summary>
''' A plain holder for one named property value. Nothing here checks the name, type or value.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Friend Class NetProperty
    Implements IDAO.IProperty
    Private _Inherited As Boolean = False ' Set by Engine behind the scenes
    Private _Name As String = "" ' Read/Write on DAO 3.5 and higher; read only on creation on DAO 2.x
    Private _Type As IDAO.DataTypeEnum = dalnoNex.IDAO.DataTypeEnum.dbTypeNotSet
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so Value read before any assignment returns
    ''' "".
    ''' </summary>
    Private _Value As Object = ""

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies Inherited, Name, Type and Value from any IProperty. A failure reading the source is
    ''' rethrown as "Error in New".
    ''' </summary>
    Public Sub New(ByVal pvoProperty As dalnoNex.IDAO.IProperty)
        Me.New()

        Try
            _Inherited = pvoProperty.Inherited
            Name = pvoProperty.Name
            Type = pvoProperty.Type
            Value = pvoProperty.Value
        Catch ex As Exception
            Throw New Exception("Error in New: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' A non-Nothing value is stored as its string form, so its original type is lost. Nothing
    ''' keeps the default "". The pvbDDL flag becomes Inherited.
    ''' </summary>
    Public Sub New( _
     ByVal pvsName As String, _
     Optional ByVal pveType As IDAO.DataTypeEnum = IDAO.DataTypeEnum.dbTypeNotSet, _
     Optional ByVal pvoValue As Object = Nothing, _
     Optional ByVal pvbDDL As Boolean = False _
     )

        Me.New()
        Try
            Name = pvsName
            Type = pveType
            If pvoValue IsNot Nothing Then
                Value = pvoValue.ToString()
            End If
            _Inherited = pvbDDL
        Catch ex As Exception
            Throw New Exception("Error in CNetProperty.New(): " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Indicates that the IProperty Object has been inherited by an TableDef or
    ''' QueryDef Object from a DBEngine or Workspace Object.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Inherited() As Boolean Implements IDAO.IProperty.Inherited
        Get
            Return _Inherited
        End Get
    End Property

    ''' <summary>
    ''' Set/Get the name of the instance of an IProperty
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Name() As String Implements IDAO.IProperty.Name
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Set/Get the Type of Data accessed and stored by an IProperty
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Type() As IDAO.DataTypeEnum Implements IDAO.IProperty.Type
        Get
            Return _Type
        End Get
        Set(ByVal Value As IDAO.DataTypeEnum)
            _Type = Value
        End Set
    End Property

    ''' <summary>
    ''' Set/Get the data stored in the IProperty
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Value() As Object Implements IDAO.IProperty.Value
        Get
            Return _Value
        End Get
        Set(ByVal Value As Object)
            ' No conversion or check against Type is made, so any object is accepted.
            _Value = CType(Value, Object)
        End Set
    End Property

End Class
End Namespace
