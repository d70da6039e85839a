Imports System.Runtime.InteropServices

Namespace dalnoNex.Xml.TextWriter
''' <summary>
''' Writes an XML file element by element, in call order, indented and UTF-8 encoded. Each
''' ElementStart needs its ElementEnd; Close releases the file.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class CXmlTextWriter

    Private _XmlFileName As String
    Private _Writer As System.Xml.XmlTextWriter

    Public ReadOnly Property XmlFileName() As String
        Get
            Return _XmlFileName
        End Get
    End Property

    Public Sub New(ByVal pvsXmlFileName As String)
        Try
            _XmlFileName = pvsXmlFileName
            _Writer = New System.Xml.XmlTextWriter(pvsXmlFileName, System.Text.Encoding.UTF8)
            _Writer.Formatting = System.Xml.Formatting.Indented
        Catch ex As Exception
            Throw New Exception("Error in CXmlTextWriter constructor(file) :" & ex.Message)
        End Try
    End Sub

    Public Sub DocumentStart()
        _Writer.WriteStartDocument()
    End Sub

    Public Sub DocumentEnd()
        _Writer.WriteEndDocument()
    End Sub

    Public Sub ElementStart(ByVal pvsName As String)
        _Writer.WriteStartElement(pvsName)
    End Sub

    Public Sub ElementStartNS(ByVal pvsName As String, ByVal pvsNamespace As String)
        _Writer.WriteStartElement(pvsName, pvsNamespace)
    End Sub

    Public Sub ElementString(ByVal pvsName As String, ByVal pvsValue As String)
        _Writer.WriteElementString(pvsName, pvsValue)
    End Sub

    Public Sub AttributeString(ByVal pvsName As String, ByVal pvsValue As String)
        _Writer.WriteAttributeString(pvsName, pvsValue)
    End Sub

    Public Sub ElementEnd()
        _Writer.WriteEndElement()
    End Sub

    Public Sub Close()
        _Writer.Close()
    End Sub

End Class
End Namespace
