' Looks up a callsign against the QRZ XML data service and turns the reply into a QrzLookupResult.
' Lookup normalises the callsign, calls EnsureAuthenticated to get a session key, fetches the
' callsign XML and checks it for an Error element. If the error looks like an expired session, it
' drops the key, logs in again and retries once before PopulateResult copies the fields across.
' The instance caches credentials read from an ini file and the session key between calls, so
' later lookups skip both the file read and the login.
Imports System.Globalization
Imports System.IO

Public NotInheritable Class QrzLookupService
    Private ReadOnly _configPath As String
    ''' <summary>
    ''' Loaded lazily on first authentication and then kept for the life of the instance.
    ''' </summary>
    Private _credentials As QrzCredentials
    ''' <summary>
    ''' Nothing or empty means no usable session, and EnsureAuthenticated will log in before the
    ''' next request.
    ''' </summary>
    Private _sessionKey As String

    Public Sub New(configPath As String)
        _configPath = configPath
    End Sub

    Public ReadOnly Property ConfigurationFileExists As Boolean
        Get
            Return File.Exists(_configPath)
        End Get
    End Property

    Public Function Lookup(callsign As String) As QrzLookupResult
        ' Null and surrounding spaces are tolerated, so " k1abc " is queried as "K1ABC".
        Dim normalisedCallsign = If(callsign, String.Empty).Trim().ToUpperInvariant()
        Dim result = New QrzLookupResult()
        result.QueryCallsign = normalisedCallsign
        result.Success = False
        result.ErrorMessage = String.Empty

        If normalisedCallsign.Length = 0 Then
            result.ErrorMessage = "Enter a DX callsign."
            Return result
        End If

        ' Every exception from loading the config, logging in or parsing is caught below and
        ' returned as ErrorMessage with Success left False.
        Try
            EnsureAuthenticated()

            Dim xml = RequestCallsignXml(_sessionKey, normalisedCallsign)
            Dim responseError = ReadSessionError(xml)

            ' Only one retry is made, so a second session error is reported as it stands.
            If IsExpiredSessionError(responseError) Then
                _sessionKey = String.Empty
                EnsureAuthenticated()
                xml = RequestCallsignXml(_sessionKey, normalisedCallsign)
                responseError = ReadSessionError(xml)
            End If

            If responseError.Length > 0 Then
                result.ErrorMessage = responseError
                Return result
            End If

            PopulateResult(xml, result)

            ' Success requires both coordinates, even though PopulateResult has already filled the
            ' other fields.
            If Not result.Latitude.HasValue OrElse Not result.Longitude.HasValue Then
                result.ErrorMessage = "QRZ returned the callsign record without usable latitude and longitude values."
                Return result
            End If

            result.Success = True
            Return result
        Catch ex As Exception
            result.ErrorMessage = ex.Message
            Return result
        End Try
    End Function

    Private Sub EnsureAuthenticated()
        ' An existing key is reused without checking it; Lookup deals with stale keys after the
        ' request comes back.
        If Not String.IsNullOrEmpty(_sessionKey) Then
            Return
        End If

        If _credentials Is Nothing Then
            ' If LoadCredentials throws, the field stays Nothing and the file is read again on the
            ' next call.
            _credentials = LoadCredentials(_configPath)
        End If

        _sessionKey = Authenticate(_credentials.Username, _credentials.Password, _credentials.Agent)

        ' Authenticate returns empty when the reply has neither a Key nor an Error element, and
        ' this turns that case into an exception.
        If String.IsNullOrEmpty(_sessionKey) Then
            Throw New ApplicationException("QRZ authentication failed.")
        End If
    End Sub

    Public Shared Function LoadCredentials(configPath As String) As QrzCredentials
        If Not File.Exists(configPath) Then
            Throw New ApplicationException("QRZ_CONFIG.ini not found at: " & configPath)
        End If

        Dim credentials = New QrzCredentials()

        ' Keys match without regard to case, and a key that appears again overwrites the earlier
        ' value.
        For Each rawLine In File.ReadAllLines(configPath)
            Dim separatorIndex = rawLine.IndexOf("="c)

            ' Skips lines with no "=" and lines where "=" is the first character, since those have
            ' no key name.
            If separatorIndex <= 0 Then
                Continue For
            End If

            Dim key = rawLine.Substring(0, separatorIndex).Trim().ToLowerInvariant()
            ' Only the first "=" splits the line, so "password = a=b" yields the value "a=b".
            Dim value = rawLine.Substring(separatorIndex + 1).Trim()

            Select Case key
                Case "username"
                    credentials.Username = value
                Case "password"
                    credentials.Password = value
                Case "agent"
                    credentials.Agent = value
            End Select
        Next

        If String.IsNullOrEmpty(credentials.Username) Then
            Throw New ApplicationException("QRZ username is missing from QRZ_CONFIG.ini.")
        End If

        If String.IsNullOrEmpty(credentials.Password) Then
            Throw New ApplicationException("QRZ password is missing from QRZ_CONFIG.ini.")
        End If

        If String.IsNullOrEmpty(credentials.Agent) Then
            Throw New ApplicationException("QRZ agent is missing from QRZ_CONFIG.ini.")
        End If

        Return credentials
    End Function

    Public Shared Function Authenticate(username As String, password As String, agent As String) As String
        ' Each value is URL-escaped, and the parameters are separated by semicolons rather than
        ' ampersands.
        Dim requestUrl = "https://xmldata.qrz.com/xml/current/?username=" & Uri.EscapeDataString(username) & ";password=" & Uri.EscapeDataString(password) & ";agent=" & Uri.EscapeDataString(agent)
        Dim httpRequest = CreateObject("MSXML2.XMLHTTP.6.0")
        ' The False argument makes the request synchronous, so Send blocks until the reply
        ' arrives.
        httpRequest.Open("GET", requestUrl, False)
        httpRequest.Send()

        Dim document = CreateObject("MSXML2.DOMDocument.6.0")
        document.async = False

        If Not CBool(document.LoadXML(CStr(httpRequest.responseText))) Then
            Throw New ApplicationException("QRZ authentication returned invalid XML.")
        End If

        ' local-name() matches the element whatever its XML namespace, and the first match in
        ' document order wins.
        Dim keyNode = document.SelectSingleNode("//*[local-name()='Key']")

        If keyNode IsNot Nothing Then
            Return CStr(keyNode.Text)
        End If

        Dim errorNode = document.SelectSingleNode("//*[local-name()='Error']")

        If errorNode IsNot Nothing Then
            Throw New ApplicationException("QRZ authentication error: " & CStr(errorNode.Text))
        End If

        Return String.Empty
    End Function

    Private Shared Function RequestCallsignXml(sessionKey As String, callsign As String) As String
        Dim requestUrl = String.Format("https://xmldata.qrz.com/xml/current/?s={0};callsign={1}", sessionKey, callsign)
        Dim httpRequest = CreateObject("MSXML2.XMLHTTP.6.0")
        httpRequest.Open("GET", requestUrl, False)
        httpRequest.Send()

        ' The raw reply is returned unparsed and is loaded again separately by ReadSessionError
        ' and PopulateResult.
        Return CStr(httpRequest.responseText)
    End Function

    Private Shared Function ReadSessionError(rawXml As String) As String
        Dim document = CreateObject("MSXML2.DOMDocument.6.0")
        document.async = False

        ' Unparseable XML is reported as an error string rather than thrown, so Lookup returns it
        ' as a normal failure.
        If Not CBool(document.LoadXML(rawXml)) Then
            Return "QRZ returned invalid XML."
        End If

        Dim errorNode = document.SelectSingleNode("//*[local-name()='Error']")

        ' An empty string is the signal to Lookup that the reply carried no error.
        If errorNode Is Nothing Then
            Return String.Empty
        End If

        Return CStr(errorNode.Text).Trim()
    End Function

    Private Shared Function IsExpiredSessionError(message As String) As Boolean
        If String.IsNullOrEmpty(message) Then
            Return False
        End If

        ' Needs "session" plus one of the other words, ignoring case, so "Session Timeout" is True
        ' and "Not found: XYZ" is False.
        Return message.IndexOf("session", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
            (message.IndexOf("timeout", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
             message.IndexOf("expired", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
             message.IndexOf("invalid", StringComparison.OrdinalIgnoreCase) >= 0)
    End Function

    Private Shared Sub PopulateResult(rawXml As String, result As QrzLookupResult)
        Dim document = CreateObject("MSXML2.DOMDocument.6.0")
        document.async = False

        If Not CBool(document.LoadXML(rawXml)) Then
            Throw New ApplicationException("QRZ returned invalid XML.")
        End If

        ' Missing elements come back as empty strings, which makes the ToUpperInvariant and
        ' ToLowerInvariant calls below safe.
        result.ReturnedCallsign = ReadNode(document, "call")
        result.CrossReference = ReadNode(document, "xref")
        result.FirstName = ReadNode(document, "fname")
        result.LastName = ReadNode(document, "name")
        result.AddressCity = ReadNode(document, "addr2")
        result.State = ReadNode(document, "state")
        result.Country = ReadNode(document, "country")
        result.DxccEntity = ReadNode(document, "land")
        result.Grid = ReadNode(document, "grid").ToUpperInvariant()
        result.County = ReadNode(document, "county")
        result.TimeZoneName = ReadNode(document, "TimeZone")
        result.GeolocationSource = ReadNode(document, "geoloc").ToLowerInvariant()
        result.DxccNumber = ParseNullableInteger(ReadNode(document, "dxcc"))
        ' A missing or non-numeric value leaves the field Nothing, which Lookup then treats as a
        ' failed lookup.
        result.Latitude = ParseNullableDouble(ReadNode(document, "lat"))
        result.Longitude = ParseNullableDouble(ReadNode(document, "lon"))
        result.GmtOffsetHours = ParseNullableDouble(ReadNode(document, "GMTOffset"))
        result.ObservesDst = ParseNullableBoolean(ReadNode(document, "DST"))
        result.CqZone = ParseNullableInteger(ReadNode(document, "cqzone"))
        result.ItuZone = ParseNullableInteger(ReadNode(document, "ituzone"))
    End Sub

    Private Shared Function ReadNode(xmlDoc As Object, fieldName As String) As String
        ' The search covers the whole document and ignores namespaces, so the first element with
        ' this name anywhere is used.
        Dim node = xmlDoc.SelectSingleNode("//*[local-name()='" & fieldName & "']")

        If node Is Nothing Then
            Return String.Empty
        End If

        Return CStr(node.Text).Trim()
    End Function

    Private Shared Function ParseNullableDouble(value As String) As Double?
        Dim parsedValue As Double

        ' Invariant culture means "42.5" parses the same on any system locale; an empty string
        ' gives Nothing.
        If Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, parsedValue) Then
            Return parsedValue
        End If

        Return Nothing
    End Function

    Private Shared Function ParseNullableInteger(value As String) As Integer?
        Dim parsedValue As Integer

        If Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, parsedValue) Then
            Return parsedValue
        End If

        Return Nothing
    End Function

    Private Shared Function ParseNullableBoolean(value As String) As Boolean?
        ' Only the exact strings "1" and "0" map to a value; anything else, including "true",
        ' gives Nothing.
        Select Case (If(value, String.Empty)).Trim()
            Case "1"
                Return True
            Case "0"
                Return False
            Case Else
                Return Nothing
        End Select
    End Function
End Class
