' Stand-in for MSXML 6, the Windows COM library that QrzLookupService creates with CreateObject.
' CreateObject makes these classes by their ProgId here. They hold only the members that
' QrzLookupService calls and hand on to System.Net and System.Xml.
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Xml

''' <summary>
''' A synchronous HTTP GET. While the environment variable QRZ_XML_URL is set, a request for the
''' QRZ XML service goes to that base address instead, such as the stand-in server in
''' stubs/QrzServer.
''' </summary>
<ProgId("MSXML2.XMLHTTP.6.0")>
Public Class MsXmlHttpRequest

    Private Const QrzServiceUrl As String = "https://xmldata.qrz.com/xml/current/"

    Private _method As String
    Private _url As String
    Private _responseText As String = String.Empty

    Public ReadOnly Property responseText As String
        Get
            Return _responseText
        End Get
    End Property

    Public Sub Open(method As String, url As String, Optional async As Boolean = False)
        _method = method
        _url = url

        Dim serviceBase As String = Environment.GetEnvironmentVariable("QRZ_XML_URL")
        If Not String.IsNullOrEmpty(serviceBase) AndAlso url.StartsWith(QrzServiceUrl, StringComparison.OrdinalIgnoreCase) Then
            _url = serviceBase & url.Substring(QrzServiceUrl.Length)
        End If
    End Sub

    Public Sub Send()
        Dim request As WebRequest = WebRequest.Create(_url)
        request.Method = _method

        Using response As WebResponse = request.GetResponse(),
              reader As New StreamReader(response.GetResponseStream())
            _responseText = reader.ReadToEnd()
        End Using
    End Sub

End Class

''' <summary>
''' An XML document whose XPath queries are answered by System.Xml as given.
''' </summary>
<ProgId("MSXML2.DOMDocument.6.0")>
Public Class MsXmlDomDocument

    Private ReadOnly _document As New XmlDocument()

    ''' <summary>
    ''' Loading is always synchronous here; the value is kept only because callers set it.
    ''' </summary>
    Public Property [async] As Boolean

    ''' <summary>
    ''' Returns False for text that is not well-formed XML, as MSXML does.
    ''' </summary>
    Public Function LoadXML(xml As String) As Boolean
        Try
            _document.LoadXml(xml)
            Return True
        Catch ex As XmlException
            Return False
        End Try
    End Function

    Public Function SelectSingleNode(xpath As String) As MsXmlNode
        Dim node As XmlNode = _document.SelectSingleNode(xpath)
        If node Is Nothing Then Return Nothing
        Return New MsXmlNode(node)
    End Function

End Class

Public Class MsXmlNode

    Private ReadOnly _node As XmlNode

    Friend Sub New(node As XmlNode)
        _node = node
    End Sub

    ''' <summary>
    ''' The text of the node and all its descendants.
    ''' </summary>
    Public ReadOnly Property Text As String
        Get
            Return _node.InnerText
        End Get
    End Property

End Class
