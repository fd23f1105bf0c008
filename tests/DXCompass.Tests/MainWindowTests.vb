Imports System.Globalization

''' <summary>
''' Each test resets the startup folder, some with settings lines, opens the main window and reaches
''' its controls and fields by name.
''' </summary>
Public Class MainWindowTests

    <Fact>
    Sub StartLoadsHomeEntitiesAndStartupHeading()
        ResetStartupFolder("StartupEntity=Japan")
        Using form As frmMain = ShowMain()
            Assert.Equal("10 DXCC entities loaded from cty.csv", Text(form, "lblEntityCount"))
            Assert.Equal("DM79HM", Text(form, "txtHomeGrid"))
            Assert.Equal("39.52° N", Text(form, "txtHomeLatitude"))
            Assert.Equal("105.38° W", Text(form, "txtHomeLongitude"))
            Assert.Equal("Japan", Text(form, "cboEntity"))
            ' The short-path heading to Japan is 313.47 degrees, shown rounded to whole degrees.
            Assert.Equal("313° T", Text(form, "lblShortHeading"))
            Assert.Equal("Startup entity selected: Japan.", Text(form, "lblStatus"))
        End Using
    End Sub

    <Fact>
    Sub PickingAnEntityShowsItsDetailsHeadingsAndRoute()
        ResetStartupFolder()
        Using form As frmMain = ShowMain()
            Dim entities = Member(Of List(Of DxccEntity))(form, "_entities")
            Member(Of ComboBox)(form, "cboEntity").SelectedItem = entities.Find(Function(entity) entity.EntityName = "Japan")

            Assert.Equal("JA", Text(form, "txtPrefix"))
            Assert.Equal("Asia", Text(form, "txtContinent"))
            Assert.Equal("25", Text(form, "txtCqZone"))
            Assert.Equal("45", Text(form, "txtItuZone"))
            Assert.Equal("UTC+9.0", Text(form, "txtUtcOffset"))
            Assert.Equal("36.40° N", Text(form, "txtDxLatitude"))
            Assert.Equal("138.38° E", Text(form, "txtDxLongitude"))
            Dim longitudeBox = Member(Of TextBox)(form, "txtDxLongitude")
            ' The longitude text must fit inside the box's client width, so a narrower box or a
            ' longer format fails here.
            Assert.True(TextRenderer.MeasureText(longitudeBox.Text, longitudeBox.Font).Width <= longitudeBox.ClientSize.Width)
            Assert.Equal("PM96EJ", Text(form, "txtResolvedGrid"))
            Assert.Equal("313° T", Text(form, "lblShortHeading"))
            ' Long path is short path plus 180, wrapped: 313.47 + 180 = 493.47, less 360 gives
            ' 133.47, shown as 133.
            Assert.Equal("133° T", Text(form, "lblLongHeading"))
            Assert.Equal(5810.ToString("N0", CultureInfo.CurrentCulture) & " mi", Text(form, "lblDistancePrimary"))
            ' 5,810 miles times 1.609344 is about 9,350.3 km, so both labels come from one
            ' distance, grouped in the current culture.
            Assert.Equal(9350.ToString("N0", CultureInfo.CurrentCulture) & " km", Text(form, "lblDistanceSecondary"))

            Dim plot = Member(Of RoutePlotPanel)(form, "routePlot")
            Assert.Equal("Japan", plot.DestinationLabel)
            Assert.Equal(138.38, plot.DestinationCoordinate.Longitude, 6)
            Assert.Equal(313.47, plot.ShortPathHeading, 2)
        End Using
    End Sub

    <Fact>
    Sub ClocksFollowTheHourAndSecondsSettingsAndTheDxOffset()
        ResetStartupFolder("StartupEntity=Japan", "Use24HourClock=True", "ShowSeconds=False")
        Using form As frmMain = ShowMain()
            ' Times taken before and after the update let the test pass when the minute turns
            ' during the call; either minute is accepted.
            Dim before As Date = Date.UtcNow
            Run(form, "UpdateTimeDisplays")
            Dim after As Date = Date.UtcNow
            Assert.Contains(Text(form, "txtUtcTime"), {before.ToString("HH:mm"), after.ToString("HH:mm")})
            ' Japan's UTC+9.0 offset puts the DX clock nine hours ahead of UTC.
            Assert.Contains(Text(form, "txtDxTime"), {before.AddHours(9).ToString("HH:mm"), after.AddHours(9).ToString("HH:mm")})
            Assert.EndsWith("UTC+9.0", Text(form, "lblDxDetail"))
        End Using

        ResetStartupFolder("Use24HourClock=False", "ShowSeconds=True", "ShowLocalTime=False")
        Using form As frmMain = ShowMain()
            ' With a 12-hour clock and seconds, the text has two-digit hours, minutes and seconds,
            ' then a space and a designator.
            Assert.Matches("^\d\d:\d\d:\d\d .+$", Text(form, "txtUtcTime"))
            Assert.Equal(String.Empty, Text(form, "txtLocalTime"))
        End Using
    End Sub

    <Fact>
    Sub MapControlsSetZoomAndStoreTheGrayline()
        ResetStartupFolder()
        Using form As frmMain = ShowMain()
            Dim plot = Member(Of RoutePlotPanel)(form, "routePlot")
            Dim track = Member(Of TrackBar)(form, "trkZoom")
            Dim autoZoom = Member(Of CheckBox)(form, "chkAutoZoom")
            Assert.False(track.Enabled)
            ' With auto zoom on, the track bar is disabled and the zoom equals the plot's maximum
            ' safe zoom to three decimals.
            Assert.Equal(plot.CalculateMaximumSafeZoom(), plot.ZoomFactor, 3)

            autoZoom.Checked = False
            Assert.True(track.Enabled)
            ' Track values are tenths of the zoom factor: 25 gives 2.5, labelled with two decimals
            ' as 2.50X.
            track.Value = 25
            Assert.Equal(2.5F, plot.ZoomFactor)
            Assert.Equal("2.50X", Text(form, "lblZoomValue"))

            Member(Of CheckBox)(form, "chkGrayline").Checked = False
            Assert.False(plot.ShowGrayline)
            ' Reading with a default of True shows that False came from config.ini, so the
            ' grayline choice is stored when it changes.
            Assert.False(ReadConfig().GetBoolean("Map", "ShowGrayline", True))
        End Using
    End Sub

    <Fact>
    Sub MapZoomWindowStaysInStepAndKeepsItsBounds()
        ResetStartupFolder()
        Using form As frmMain = ShowMain()
            Click(form, "btnMapView")
            Dim view = Member(Of frmMapView)(form, "_mapView")
            Assert.True(view.Visible)

            Member(Of CheckBox)(form, "chkAutoZoom").Checked = False
            Assert.False(view.AutoZoomEnabled)
            ' The map view follows the main track bar: 30 gives 3.0.
            Member(Of TrackBar)(form, "trkZoom").Value = 30
            Assert.Equal(3.0F, view.ZoomFactor)

            ' The check boxes of the two windows stay in step in both directions.
            Member(Of CheckBox)(view, "_chkGrayline").Checked = False
            Assert.False(Member(Of CheckBox)(form, "chkGrayline").Checked)
            Member(Of CheckBox)(view, "_chkAutoZoom").Checked = True
            Assert.True(Member(Of CheckBox)(form, "chkAutoZoom").Checked)

            view.Bounds = New Rectangle(100, 120, 800, 600)
            view.Close()
            ' Pending window messages are processed before config.ini is read for the stored
            ' MapView bounds.
            Application.DoEvents()
            Dim ini As IniFile = ReadConfig()
            Assert.Equal(100, ini.GetInteger("MapView", "Left", 0))
            Assert.Equal(600, ini.GetInteger("MapView", "Height", 0))

            Click(form, "btnMapView")
            Dim reopened = Member(Of frmMapView)(form, "_mapView")
            ' Reopening builds a new window, which takes the stored bounds.
            Assert.NotSame(view, reopened)
            Assert.Equal(New Rectangle(100, 120, 800, 600), reopened.Bounds)
        End Using
    End Sub

    <Fact>
    Sub CopyHeadingPutsTheShownHeadingOnTheClipboard()
        ResetStartupFolder("StartupEntity=Japan")
        Using form As frmMain = ShowMain()
            Click(form, "btnCopy")
            ' The clipboard holds the entity, prefix, both headings and the primary distance in
            ' the current culture's N0 format.
            Assert.Equal("Japan (JA): Short path 313° T, long path 133° T, distance " &
                         5810.ToString("N0", CultureInfo.CurrentCulture) & " mi.", Clipboard.GetText())
        End Using
    End Sub

End Class
