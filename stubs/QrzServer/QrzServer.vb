' Stand-in for the QRZ XML callsign service, which cannot be reached here. It answers the
' requests that QrzLookupService sends, on 127.0.0.1, from the records in qrz_data.xml.
Imports System.IO
Imports System.Net
Imports System.Security
Imports System.Threading
Imports System.Xml

Public Class QrzServer

    Private Const ResponseStart As String = "<?xml version=""1.0"" encoding=""utf-8""?><QRZDatabase version=""1.34"" xmlns=""http://xmldata.qrz.com"">"
    Private Const ResponseEnd As String = "</QRZDatabase>"

    Private ReadOnly _data As New XmlDocument()
    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _log As TextWriter
    ''' <summary>
    ''' Session keys issued since this server started. Any other key is answered as an expired
    ''' session.
    ''' </summary>
    Private ReadOnly _keys As New HashSet(Of String)()

    Public Sub New(dataFile As String, port As Integer, log As TextWriter)
        _data.Load(dataFile)
        _log = log
        _listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
    End Sub

    Public Sub Start()
        _listener.Start()
        Dim worker As New Thread(AddressOf Serve)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Close()
    End Sub

    Private Sub Serve()
        Do
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
                Return
            End Try

            Dim body As Byte() = Text.Encoding.UTF8.GetBytes(Answer(context.Request.Url.Query))
            context.Response.ContentType = "text/xml; charset=utf-8"
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub

    ''' <summary>
    ''' The service separates its parameters with ';': a login sends username, password and
    ''' agent; a lookup sends the session key s and the callsign.
    ''' </summary>
    Private Function Answer(query As String) As String
        Dim parameters As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each pair As String In query.TrimStart("?"c).Split(";"c, "&"c)
            Dim separatorIndex As Integer = pair.IndexOf("="c)
            If separatorIndex > 0 Then parameters(pair.Substring(0, separatorIndex)) = Uri.UnescapeDataString(pair.Substring(separatorIndex + 1))
        Next

        Dim key As String = Nothing
        If parameters.TryGetValue("s", key) Then Return Lookup(key, If(parameters.ContainsKey("callsign"), parameters("callsign"), String.Empty))
        Return Login(If(parameters.ContainsKey("username"), parameters("username"), String.Empty),
                     If(parameters.ContainsKey("password"), parameters("password"), String.Empty))
    End Function

    Private Function Login(username As String, password As String) As String
        For Each account As XmlElement In _data.SelectNodes("/QrzData/Account")
            If String.Equals(account.GetAttribute("username"), username, StringComparison.OrdinalIgnoreCase) AndAlso
               account.GetAttribute("password") = password Then
                Dim key As String = Guid.NewGuid().ToString("N")
                SyncLock _keys
                    _keys.Add(key)
                End SyncLock
                _log.WriteLine("login " & username)
                Return ResponseStart & "<Session><Key>" & key & "</Key></Session>" & ResponseEnd
            End If
        Next

        _log.WriteLine("login refused " & username)
        Return SessionError("Username/password incorrect")
    End Function

    Private Function Lookup(key As String, callsign As String) As String
        SyncLock _keys
            If Not _keys.Contains(key) Then
                _log.WriteLine("lookup " & callsign & ": invalid session key")
                Return SessionError("Invalid session key")
            End If
        End SyncLock

        For Each record As XmlElement In _data.SelectNodes("/QrzData/Callsign")
            If String.Equals(record.SelectSingleNode("call").InnerText, callsign, StringComparison.OrdinalIgnoreCase) Then
                _log.WriteLine("lookup " & callsign)
                Return ResponseStart & "<Callsign>" & record.InnerXml & "</Callsign><Session><Key>" & key & "</Key></Session>" & ResponseEnd
            End If
        Next

        _log.WriteLine("lookup " & callsign & ": not found")
        Return SessionError("Not found: " & callsign.ToUpperInvariant())
    End Function

    Private Shared Function SessionError(message As String) As String
        Return ResponseStart & "<Session><Error>" & SecurityElement.Escape(message) & "</Error></Session>" & ResponseEnd
    End Function

End Class
