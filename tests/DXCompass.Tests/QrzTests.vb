' Drives QrzLookupService, the main window and the create-map assistant against the local QRZ
' server that StartQrzServer starts, and reads the results from form controls by name. Each test
' stops its server in Finally so the next test can start its own. The last test also restarts a
' server on the same port, which leaves the service holding a session key the new server does not
' know.
Imports System.Globalization

Public Class QrzTests

    <Fact>
    Sub CallsignLookupSetsTheDestinationOrClearsAnUnknownOne()
        ResetStartupFolder()
        Dim server = StartQrzServer(New StringWriter())
        Try
            Using form As frmMain = ShowMain()
                Dim callsignBox = Member(Of TextBox)(form, "txtDxCallsign")
                callsignBox.Text = "ja1abc"
                ' The handler is invoked directly with a Return key, as pressing Enter in the
                ' callsign box would do.
                Run(form, "DxCallsignKeyDown", callsignBox, New KeyEventArgs(Keys.Return))

                Dim home As GeoCoordinate = Nothing
                MaidenheadCalculator.TryGetGridCenter("DM79HM", home, Nothing)
                ' The expected heading is computed the way the form should compute it, with DM79HM
                ' taken as home and the record's 35.6812, 139.7671 as the destination.
                Dim expected = GreatCircleCalculator.Calculate(home, New GeoCoordinate(35.6812, 139.7671))
                Assert.Equal("Japan", Text(form, "cboEntity"))
                Assert.Equal("35.68° N", Text(form, "txtDxLatitude"))
                Assert.Equal("PM95VQ", Text(form, "txtResolvedGrid"))
                ' Only whole degrees in invariant format are compared, so tiny floating-point
                ' differences do not break the test.
                Assert.Equal(expected.ShortPathHeading.ToString("F0", CultureInfo.InvariantCulture) & "° T", Text(form, "lblShortHeading"))
                Assert.Equal("QRZ location loaded for JA1ABC (user).  Grid PM95VQ.", Text(form, "lblStatus"))
                Assert.Equal("JA1ABC", Member(Of RoutePlotPanel)(form, "routePlot").DestinationLabel)

                ' X1XYZ is not in the server's data, so its Not found error must clear the JA1ABC
                ' result rather than leave it showing.
                callsignBox.Text = "X1XYZ"
                Run(form, "DxCallsignKeyDown", callsignBox, New KeyEventArgs(Keys.Return))
                Assert.Equal("QRZ lookup failed for X1XYZ: callsign not found.", Text(form, "lblStatus"))
                Assert.Equal(String.Empty, Text(form, "txtDxLatitude"))
                Assert.Null(Member(Of RoutePlotPanel)(form, "routePlot").DestinationCoordinate)
            End Using
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Sub ResolveFillsTheCreateMapOrigin()
        ResetStartupFolder()
        Dim server = StartQrzServer(New StringWriter())
        Dim request As New MapCreationRequest()
        Try
            Using assistant As New frmCreateMap(request)
                assistant.Show()
                ' The entry is typed in lower case, and request.Callsign is expected to hold it
                ' upper-cased.
                Member(Of TextBox)(assistant, "_txtOriginCallsign").Text = "vk2abc"
                Run(assistant, "ResolveCallsignClicked", Nothing, EventArgs.Empty)

                ' Coordinates are shown with four decimals and an explicit sign, + included.
                Assert.Equal("-33.8688", Text(assistant, "_txtLatitude"))
                Assert.Equal("+151.2093", Text(assistant, "_txtLongitude"))
                Assert.Equal("VK2ABC", request.Callsign)
                ' QF56OD is the grid of the record's -33.8688, 151.2093.
                Assert.Equal("QF56OD", request.Grid)
            End Using
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Sub LookupReportsConfigurationAndLoginFaultsAndSendsThePasswordWhole()
        Dim configFile As String = Path.Combine(Path.GetTempPath(), "QRZ_CONFIG-" & Guid.NewGuid().ToString("N") & ".ini")
        Dim server = StartQrzServer(New StringWriter())
        Try
            File.WriteAllLines(configFile, {"username=LANMEVAN", "password=standin-password"})
            ' A file with a username and a password but no agent line gives this error.
            Assert.Equal("QRZ agent is missing from QRZ_CONFIG.ini.", New QrzLookupService(configFile).Lookup("K1ABC").ErrorMessage)

            File.WriteAllLines(configFile, {"username=LANMEVAN", "password=wrong", "agent=DXCompass"})
            ' A refused login reaches the caller as the server's own message, here caused by a
            ' wrong password.
            Assert.Equal("QRZ authentication error: Username/password incorrect", New QrzLookupService(configFile).Lookup("K1ABC").ErrorMessage)

            ' The server splits its query on ';' and '&', and '#' would start a URL fragment, so
            ' this login succeeds only if the service escapes the password.
            File.WriteAllLines(configFile, {"username=W1URL", "password=pa&ss;word#1", "agent=DXCompass"})
            Assert.True(New QrzLookupService(configFile).Lookup("K1ABC").Success)
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Sub ExpiredSessionLogsInOnceMoreAndARecordNeedsCoordinates()
        ' One service is used against both servers, so it keeps the session key it got from the
        ' first one.
        Dim service As New QrzLookupService(Path.Combine(Application.StartupPath, "seed", "QRZ_CONFIG.ini"))
        Dim firstServer = StartQrzServer(New StringWriter())
        ' The port is read back from QRZ_XML_URL, which StartQrzServer sets, so the second server
        ' can take the address the service already uses.
        Dim port As Integer = New Uri(Environment.GetEnvironmentVariable("QRZ_XML_URL")).Port
        Assert.True(service.Lookup("K1ABC").Success)
        firstServer.Stop()

        ' A new server knows none of the keys that the old one issued.
        Dim log As New StringWriter()
        Dim secondServer = StartQrzServer(log, port)
        Try
            ' The new server answers the old key with Invalid session key. The lookup still has to
            ' succeed, so the service must log in again and retry.
            Dim result As QrzLookupResult = service.Lookup("DL1ABC")
            Assert.True(result.Success)
            Assert.Equal(230, result.DxccNumber)
            Assert.Equal(52.52, result.Latitude.Value)
            ' Exactly one login line in this server's log means the expired key caused a single
            ' login.
            Assert.Single(log.ToString().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries), Function(line) line.StartsWith("login "))

            Dim withoutCoordinates As QrzLookupResult = service.Lookup("ZS6ABC")
            Assert.False(withoutCoordinates.Success)
            ' A record with a grid but no usable coordinates fails, yet its grid is still
            ' returned.
            Assert.Equal("KG44", withoutCoordinates.Grid)
            Assert.Equal("QRZ returned the callsign record without usable latitude and longitude values.", withoutCoordinates.ErrorMessage)
        Finally
            secondServer.Stop()
        End Try
    End Sub

End Class
