' Checks the rules under the forms: IniFile parsing, great-circle headings and distances, where
' RoutePlotPanel puts the Sun marker, Maidenhead grid conversion, the cty.csv reader and station
' times. Most expected values are worked numbers, which the comments below trace. Private members
' of RoutePlotPanel are reached through Run.
Imports System.Drawing.Imaging

Public Class RuleTests

    ''' <summary>
    ''' Asserts that the grid parses, so a bad grid fails here rather than later as a null
    ''' coordinate.
    ''' </summary>
    Private Shared Function Center(grid As String) As GeoCoordinate
        Dim coordinate As GeoCoordinate = Nothing
        Assert.True(MaidenheadCalculator.TryGetGridCenter(grid, coordinate, Nothing))
        Return coordinate
    End Function

    <Fact>
    Sub IniFileReadsSectionsKeysAndValues()
        Dim ini As New IniFile()
        ' A file that does not exist gives every lookup its default.
        ini.Load(Path.Combine(Path.GetTempPath(), "missing-" & Guid.NewGuid().ToString("N") & ".ini"))
        Assert.Equal("DM79", ini.GetString("Station", "HomeGrid", "DM79"))

        Dim file As String = Path.GetTempFileName()
        ' These lines cover a section name padded inside its brackets, a padded key and value, an
        ' empty value, a leading '=', a line with no '=', and HomeGrid given twice.
        IO.File.WriteAllLines(file, {"[ Station ]", " callsign = K1ABC ", "Empty=", "=orphan", "no separator",
                                     "HomeGrid=FN31", "HomeGrid= fn42 ", "[Display]", "ShowSeconds=tRUE",
                                     "HeadingDecimals=2", "Bad=yes"})
        ini.Load(file)
        Assert.Equal("K1ABC", ini.GetString("STATION", "Callsign", "x"))
        Assert.Equal(String.Empty, ini.GetString("Station", "Empty", "x"))
        Assert.Equal("x", ini.GetString("Station", "Missing", "x"))
        Assert.Equal("x", ini.GetString("Station", "no separator", "x"))
        ' The later HomeGrid wins; it is trimmed but not upper-cased.
        Assert.Equal("fn42", ini.GetString("Station", "HomeGrid", "x"))
        ' Callsign exists only in Station, so a lookup in Display does not find it.
        Assert.Equal("x", ini.GetString("Display", "Callsign", "x"))
        Assert.True(ini.GetBoolean("Display", "ShowSeconds", False))
        ' Bad=yes is neither True nor False, so the default True comes back; it is not an integer
        ' either, so GetInteger gives 7.
        Assert.True(ini.GetBoolean("Display", "Bad", True))
        Assert.Equal(2, ini.GetInteger("Display", "HeadingDecimals", 0))
        Assert.Equal(7, ini.GetInteger("Display", "Bad", 7))
    End Sub

    <Fact>
    Sub GreatCircleHeadingsAndDistances()
        Dim east = GreatCircleCalculator.Calculate(New GeoCoordinate(0, 0), New GeoCoordinate(0, 90))
        ' A quarter turn east along the equator gives a 90° heading and π/2 × 3958.8 = 6218.47
        ' miles, which × 1.609344 is 10007.65 km.
        Assert.Equal(90.0, east.ShortPathHeading, 6)
        Assert.Equal(270.0, east.LongPathHeading, 6)
        Assert.Equal(6218.47, east.DistanceMiles, 2)
        Assert.Equal(10007.65, east.DistanceKilometers, 2)

        Dim north = GreatCircleCalculator.Calculate(New GeoCoordinate(0, 0), New GeoCoordinate(45, 0))
        Assert.Equal(0.0, north.ShortPathHeading, 6)
        Assert.Equal(180.0, north.LongPathHeading, 6)
        ' 45° of arc is π/4 × 3958.8 = 3109.23 miles.
        Assert.Equal(3109.23, north.DistanceMiles, 2)

        Dim antipode = GreatCircleCalculator.Calculate(New GeoCoordinate(10, 20), New GeoCoordinate(-10, -160))
        ' (10, 20) and (-10, -160) are antipodal, so the haversine reaches 1 and the distance is π
        ' × 3958.8, about 12437 miles.
        Assert.Equal(12437.0, antipode.DistanceMiles, 0)

        Dim europe = GreatCircleCalculator.Calculate(Center("FN31"), Center("JN58"))
        Assert.Equal(51.99, europe.ShortPathHeading, 2)
        Assert.Equal(231.99, europe.LongPathHeading, 2)
        Assert.Equal(3921.78, europe.DistanceMiles, 2)
        ' The long path is 51.99 + 180, and 3921.78 miles × 1.609344 = 6311.49 km.
        Assert.Equal(6311.49, europe.DistanceKilometers, 2)
    End Sub

    <Fact>
    Sub SunMarkerSitsWhereTheGraylineMappingPutsTheSubsolarPoint()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "dxcompass-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Using image As New Bitmap(2400, 2400)
            image.Save(Path.Combine(folder, "DM79HM.png"), ImageFormat.Png)
        End Using
        Dim utc As New Date(2026, 6, 21, 12, 0, 0, DateTimeKind.Utc)
        Dim latitude, longitude As Double
        ' CalculateSubsolarPoint returns the latitude and longitude by reference, and through
        ' reflection the new values come back in sunArgs(1) and sunArgs(2).
        Dim sunArgs As Object() = {utc, latitude, longitude}
        Run(GetType(RoutePlotPanel), "CalculateSubsolarPoint", sunArgs)

        Using plot As New RoutePlotPanel()
            Dim imageRect As New RectangleF(0, 0, 240, 240)
            Dim args As Object() = {imageRect, utc, PointF.Empty}
            ' No map profile is applied yet, so the plot has no mapping to place the Sun and the
            ' call returns False.
            Assert.False(CBool(Run(plot, "TryGetSubsolarMapPoint", args)))

            ' The 240 px rectangle is a tenth of the 2400 px image, so the profile's pixel values
            ' scale by 0.1.
            plot.ApplyMapProfile(MapProfileRepository.LoadProfiles(folder).Single())
            plot.CalculateMaximumSafeZoom()
            ' Home under the Sun: the marker is on the Home pixel.
            plot.OriginCoordinate = New GeoCoordinate(CDbl(sunArgs(1)), CDbl(sunArgs(2)))
            Assert.True(CBool(Run(plot, "TryGetSubsolarMapPoint", args)))
            ' OriginX 1197 × 0.1 = 119.7, and 124.2 is the origin's Y scaled the same way.
            Assert.Equal(119.7F, CType(args(2), PointF).X, 2)
            Assert.Equal(124.2F, CType(args(2), PointF).Y, 2)

            ' The Sun 45 degrees due north of Home: a quarter of the 105 px outer radius straight up,
            ' turned by the 0.6 degree bearing correction.
            plot.OriginCoordinate = New GeoCoordinate(CDbl(sunArgs(1)) - 45.0, CDbl(sunArgs(2)))
            Run(plot, "TryGetSubsolarMapPoint", args)
            ' 45° of the 180° that reach the outer ring is 26.25 px. Turned by 0.6°, X gains 26.25
            ' × sin 0.6° ≈ 0.27, and Y loses 26.25 × cos 0.6° ≈ 26.25, so 124.2 − 26.25 = 97.95.
            Assert.Equal(119.97F, CType(args(2), PointF).X, 2)
            Assert.Equal(97.95F, CType(args(2), PointF).Y, 2)
        End Using
    End Sub

    <Fact>
    Sub MaidenheadCentersRejectsAndRoundTrips()
        ' FN31: F gives 5 × 20 − 180 = −80, and 3 adds 2 × 3 = 6, so the square runs from −74 to
        ' −72 with its centre at −73. N and 1 give 40 + 1, and adding half a square gives 41.5.
        Assert.Equal(41.5, Center("fn31").Latitude)
        Assert.Equal(-73.0, Center("fn31").Longitude)
        ' DM79HM latitude is 30 + 9 + M (12 × 2.5′ = 0.5) + 1.25′ = 39.520833. Its longitude is
        ' −120 + 14 + H (7 × 5′) + 2.5′ = −105.375. Spaces and case are ignored.
        Assert.Equal(39.520833, Center(" DM79hm ").Latitude, 6)
        Assert.Equal(-105.375, Center("DM79HM").Longitude, 6)

        ' Field letters run from A to R, so S fails. The square needs digits, so A fails.
        ' Subsquare letters run from A to X, so Z fails.
        For Each bad In {({"FN3", "The Maidenhead grid must contain four or six characters."}),
                         ({"SN31", "The Maidenhead field letters are invalid."}),
                         ({"FNA1", "The Maidenhead square digits are invalid."}),
                         ({"FN31PZ", "The Maidenhead subsquare letters are invalid."})}
            Dim coordinate As GeoCoordinate = Nothing
            Dim message As String = Nothing
            Assert.False(MaidenheadCalculator.TryGetGridCenter(bad(0), coordinate, message))
            Assert.Equal(bad(1), message)
        Next

        Dim jn58 = Center("JN58TD")
        Assert.Equal("JN58TD", MaidenheadCalculator.GetGridFromCoordinates(jn58.Latitude, jn58.Longitude))
        ' 90° N, 180° E lies on the far edges and is kept in the last cell, RR99XX, while 91°
        ' throws.
        Assert.Equal("RR99XX", MaidenheadCalculator.GetGridFromCoordinates(90.0, 180.0))
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() MaidenheadCalculator.GetGridFromCoordinates(91.0, 0.0))
    End Sub

    <Fact>
    Sub CountryFileInvertsSignsAndRejectsAShortLine()
        Dim japan = CtyCsvReader.LoadEntities(Path.Combine(Application.StartupPath, "seed", "cty.csv")).Find(Function(entity) entity.PrimaryPrefix = "JA")
        ' The file stores longitude and UTC offset with their signs flipped (-138.38 and -9.0 for
        ' Japan in the line below), and the reader turns them back.
        Assert.Equal(138.38, japan.Longitude)
        Assert.Equal(9.0, japan.UtcOffsetHours)
        Assert.Equal(339, japan.DxccNumber)

        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllLines(file, {"G,England,223,EU,14,27,52.77,1.47,0.0,2E G M;", "", "JA,Japan,339,AS,25,45,36.40,-138.38,-9.0"})
        Dim failure = Assert.Throws(Of FormatException)(Sub() CtyCsvReader.LoadEntities(file))
        Assert.Equal("cty.csv line 3 is malformed. Expected 10 fields, but found 9.", failure.Message)
    End Sub

    <Fact>
    Sub StationTimesPreferTheOverrideToTheEntityOffset()
        Dim japan As New DxccEntity With {.UtcOffsetHours = 9.0}

        Dim fromEntity = StationTimeService.GetCurrentTimes(japan)
        Assert.Equal(9.0, fromEntity.DxUtcOffsetHours)
        ' An offset taken from the entity is marked approximate, while an override is not.
        Assert.True(fromEntity.DxTimeIsApproximate)
        Assert.Equal(fromEntity.UtcTime.AddHours(9.0), fromEntity.DxLocalTime)

        Dim overridden = StationTimeService.GetCurrentTimes(japan, -3.5)
        Assert.Equal(-3.5, overridden.DxUtcOffsetHours)
        Assert.False(overridden.DxTimeIsApproximate)
        Assert.Equal(overridden.UtcTime.AddHours(-3.5), overridden.DxLocalTime)

        ' With no entity the DX local time is left at Date.MinValue.
        Assert.Equal(Date.MinValue, StationTimeService.GetCurrentTimes(Nothing).DxLocalTime)
    End Sub

End Class
