Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Access
Imports dalnoNex.IDAO
Imports dalnoNex.IDAO.IDAO_Constants

Namespace ACE
    <ClassInterface(ClassInterfaceType.AutoDual)>
    Friend Class AceProperty : Implements IDAO.IProperty
        ''' <summary>
        ''' Nothing when built with the parameterless constructor; every member then fails with an
        ''' error that names that member.
        ''' </summary>
        Private _Property As Dao.Property
        ''' <summary>The wrapped DAO object, for the collections' Append.</summary>
        Friend ReadOnly Property DaoObject As Dao.Property
            Get
                Return _Property
            End Get
        End Property

        Public Sub New()
            _Property = Nothing
        End Sub
        Public Sub New(pProperty As Dao.Property)
            Me.New()
            Try
                _Property = pProperty
            Catch ex As Exception
                Throw New Exception("Error in New(property): " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Indicates whether the Property belongs to the object or whether it is inherited from parent object.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Inherited As Boolean Implements IProperty.Inherited
            Get
                Try
                    Return _Property.Inherited
                Catch ex As Exception
                    Throw New Exception("Error in Inherited() get: " & ex.Message)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Returns or sets the name of the database object.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Name As String Implements IProperty.Name
            Get
                Try
                    Return _Property.Name
                Catch ex As Exception
                    Throw New Exception("Error in Name() get: " & ex.Message)
                End Try
            End Get
            Set(pvsValue As String)
                Try
                    _Property.Name = pvsValue
                Catch ex As Exception
                    Throw New Exception("Error in Name() set: " & ex.Message)
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Returns or sets the data type of a Property, setting is only allowed for User-defined properties.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Type As DataTypeEnum Implements IProperty.Type
            Get
                Try
                    ' The engine's numeric type code is cast to the enumeration without checking
                    ' that it is a defined member.
                    Return CType(_Property.Type, DataTypeEnum)
                Catch ex As Exception
                    Throw New Exception("Error in Type() get: " & ex.Message)
                End Try
            End Get
            Set(pveValue As DataTypeEnum)
                Try
                    ' The engine takes the type as a 16-bit value. An enumeration value outside
                    ' the Int16 range throws OverflowException, which is reported as a Type() set
                    ' error.
                    _Property.Type = CShort(pveValue)
                Catch ex As Exception
                    Throw New Exception("Error in Type() set: " & ex.Message)
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Returns or sets the value of a Property.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Value As Object Implements IProperty.Value
            Get
                Try
                    ' Returned as the engine gives it, with no conversion.
                    Return _Property.Value
                Catch ex As Exception
                    Throw New Exception("Error in Value() get: " & ex.Message)
                End Try
            End Get
            Set(pvoValue As Object)
                Try
                    ' The value is always stored as its string form, so the engine receives text,
                    ' not the caller's original type. A Nothing value fails on ToString and is
                    ' reported as a Value() set error.
                    _Property.Value = pvoValue.ToString
                Catch ex As Exception
                    Throw New Exception("Error in Value() set: " & ex.Message)
                End Try
            End Set
        End Property
    End Class
End Namespace
