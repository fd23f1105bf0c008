Public NotInheritable Class GreatCircleCalculator

    ''' <summary>
    ''' Mean Earth radius. Half its circumference, 12,437 miles, is the MaximumGreatCircleMiles of
    ''' every map profile's outer ring.
    ''' </summary>
    Private Const EarthRadiusMiles As Double = 3958.8

    Private Const KilometersPerMile As Double = 1.609344

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Headings are degrees true, 0 up to but not including 360, and the long path is the opposite
    ''' direction. Distances are along the short path on a sphere. Example: FN31 to JN58 gives
    ''' 52° and 3,922 miles.
    ''' </summary>
    Public Shared Function Calculate(
        ByVal home As GeoCoordinate,
        ByVal destination As GeoCoordinate) As BeamHeadingResult

        Dim homeLatitude As Double = home.Latitude * Math.PI / 180.0
        Dim destinationLatitude As Double = destination.Latitude * Math.PI / 180.0
        Dim longitudeDifference As Double = (destination.Longitude - home.Longitude) * Math.PI / 180.0

        ' Initial bearing of the great circle, measured clockwise from north.
        Dim bearing As Double =
            Math.Atan2(
                Math.Sin(longitudeDifference) * Math.Cos(destinationLatitude),
                (Math.Cos(homeLatitude) * Math.Sin(destinationLatitude)) -
                (Math.Sin(homeLatitude) * Math.Cos(destinationLatitude) * Math.Cos(longitudeDifference)))

        Dim shortPath As Double = ((bearing * 180.0 / Math.PI) + 360.0) Mod 360.0

        ' The haversine form stays accurate for short distances; the clamp keeps rounding at the
        ' antipode from passing 1.
        Dim haversine As Double =
            (Math.Sin((destinationLatitude - homeLatitude) / 2.0) ^ 2) +
            (Math.Cos(homeLatitude) * Math.Cos(destinationLatitude) * (Math.Sin(longitudeDifference / 2.0) ^ 2))

        Dim centralAngle As Double = 2.0 * Math.Asin(Math.Sqrt(Math.Min(1.0, haversine)))
        Dim miles As Double = centralAngle * EarthRadiusMiles

        Return New BeamHeadingResult With {
            .ShortPathHeading = shortPath,
            .LongPathHeading = (shortPath + 180.0) Mod 360.0,
            .DistanceMiles = miles,
            .DistanceKilometers = miles * KilometersPerMile
        }

    End Function

End Class
