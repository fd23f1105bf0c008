''' <summary>
''' Converts between Maidenhead locators and latitude and longitude in both directions.
''' TryGetGridCenter reads a four- or six-character locator and returns the center of that cell,
''' reporting problems through an error message instead of throwing. GetGridFromCoordinates always
''' builds a six-character locator and throws on out-of-range input. Both work from the same origin
''' at -180 longitude and -90 latitude: fields are 20° by 10°, squares 2° by 1°, and subsquares
''' 1/12° by 1/24°.
''' </summary>
Public NotInheritable Class MaidenheadCalculator

    Private Sub New()
    End Sub

    Public Shared Function TryGetGridCenter(
        ByVal grid As String,
        ByRef coordinate As GeoCoordinate,
        ByRef errorMessage As String) As Boolean

        ' Outputs are reset first, so on any False return the coordinate is Nothing and the
        ' message describes the first check that failed.
        coordinate = Nothing
        errorMessage = String.Empty

        If grid Is Nothing Then

            errorMessage = "Home grid is missing."
            Return False

        End If

        ' Trimming and upper-casing accept input like " fn31pr ", which is read the same as
        ' "FN31PR".
        Dim normalizedGrid As String =
            grid.Trim().ToUpperInvariant()

        If normalizedGrid.Length <> 4 AndAlso
           normalizedGrid.Length <> 6 Then

            errorMessage =
                "The Maidenhead grid must contain four or six characters."

            Return False

        End If

        Dim fieldLongitude As Integer =
            Convert.ToInt32(normalizedGrid(0)) - Convert.ToInt32("A"c)

        Dim fieldLatitude As Integer =
            Convert.ToInt32(normalizedGrid(1)) - Convert.ToInt32("A"c)

        ' Valid field letters run from A to R (0–17), giving 18 fields of 20° longitude and 18
        ' fields of 10° latitude. Characters before 'A' give negative values and are rejected as
        ' well.
        If fieldLongitude < 0 OrElse
           fieldLongitude > 17 OrElse
           fieldLatitude < 0 OrElse
           fieldLatitude > 17 Then

            errorMessage =
                "The Maidenhead field letters are invalid."

            Return False

        End If

        Dim squareLongitude As Integer

        Dim squareLatitude As Integer

        ' Each square position must be one digit from 0 to 9. A single character such as a sign or
        ' a letter fails TryParse.
        If Not Integer.TryParse(
               normalizedGrid.Substring(2, 1),
               squareLongitude) OrElse
           Not Integer.TryParse(
               normalizedGrid.Substring(3, 1),
               squareLatitude) Then

            errorMessage =
                "The Maidenhead square digits are invalid."

            Return False

        End If

        ' Longitude is worked out in 2° steps and latitude in 1° steps. For "FN31": F=5 and N=13,
        ' so longitude = -180+100+6 = -74 and latitude = -90+130+1 = 41, which is the south-west
        ' corner of the square.
        Dim longitude As Double =
            -180.0 +
            (fieldLongitude * 20.0) +
            (squareLongitude * 2.0)

        Dim latitude As Double =
            -90.0 +
            (fieldLatitude * 10.0) +
            squareLatitude

        ' A six-character grid adds a subsquare of 1/12° by 1/24° plus half of one to reach its
        ' center. For "FN31PR": P=15 and R=17, so longitude = -74+1.25+1/24 ≈ -72.7083 and
        ' latitude = 41+17/24+1/48 ≈ 41.7292.
        If normalizedGrid.Length = 6 Then

            Dim subsquareLongitude As Integer =
                Convert.ToInt32(normalizedGrid(4)) - Convert.ToInt32("A"c)

            Dim subsquareLatitude As Integer =
                Convert.ToInt32(normalizedGrid(5)) - Convert.ToInt32("A"c)

            If subsquareLongitude < 0 OrElse
               subsquareLongitude > 23 OrElse
               subsquareLatitude < 0 OrElse
               subsquareLatitude > 23 Then

                errorMessage =
                    "The Maidenhead subsquare letters are invalid."

                Return False

            End If

            longitude +=
                (subsquareLongitude * (2.0 / 24.0)) +
                (2.0 / 48.0)

            latitude +=
                (subsquareLatitude * (1.0 / 24.0)) +
                (1.0 / 48.0)

        Else

            ' With no subsquare, the center is half a square from the corner, so "FN31" gives
            ' (41.5, -73.0).
            longitude += 1.0
            latitude += 0.5

        End If

        coordinate = New GeoCoordinate(latitude, longitude)

        Return True

    End Function

    Public Shared Function GetGridFromCoordinates(
        ByVal latitude As Double,
        ByVal longitude As Double) As String

        If latitude < -90.0 OrElse
           latitude > 90.0 Then

            Throw New ArgumentOutOfRangeException(
                NameOf(latitude))

        End If

        If longitude < -180.0 OrElse
           longitude > 180.0 Then

            Throw New ArgumentOutOfRangeException(
                NameOf(longitude))

        End If

        ' The upper edges are pulled just inside the grid. Otherwise floor(180/10) would produce
        ' field 18, which is the character 'S' and outside A–R.
        If latitude = 90.0 Then

            latitude = 89.999999

        End If

        If longitude = 180.0 Then

            longitude = 179.999999

        End If

        Const SubsquareLongitudeSize As Double =
            2.0 / 24.0

        Const SubsquareLatitudeSize As Double =
            1.0 / 24.0

        Dim longitudeFromOrigin As Double =
            longitude + 180.0

        Dim latitudeFromOrigin As Double =
            latitude + 90.0

        ' Each level is taken with Math.Floor, and that cell's size is then subtracted, so the
        ' remainder feeds the next finer level. Tracing (41.7292, -72.7083): longitude from origin
        ' is 107.2917, giving field 5 (F) with 7.2917 left, then square 3 with 1.2917 left, then
        ' subsquare floor(15.5) = 15 (P).
        Dim fieldLongitude As Integer =
            CInt(Math.Floor(longitudeFromOrigin / 20.0))

        Dim fieldLatitude As Integer =
            CInt(Math.Floor(latitudeFromOrigin / 10.0))

        longitudeFromOrigin -=
            fieldLongitude * 20.0

        latitudeFromOrigin -=
            fieldLatitude * 10.0

        Dim squareLongitude As Integer =
            CInt(Math.Floor(longitudeFromOrigin / 2.0))

        Dim squareLatitude As Integer =
            CInt(Math.Floor(latitudeFromOrigin))

        longitudeFromOrigin -=
            squareLongitude * 2.0

        latitudeFromOrigin -=
            squareLatitude

        Dim subsquareLongitude As Integer =
            CInt(
                Math.Floor(
                    longitudeFromOrigin /
                    SubsquareLongitudeSize))

        Dim subsquareLatitude As Integer =
            CInt(
                Math.Floor(
                    latitudeFromOrigin /
                    SubsquareLatitudeSize))

        ' The characters are assembled as field, field, digit, digit, subsquare, subsquare, all
        ' upper-case. The example above gives "FN31PR", which TryGetGridCenter reads back to the
        ' same cell.
        Dim gridParts(5) As String

        gridParts(0) =
            ChrW(
                AscW("A"c) +
                fieldLongitude).ToString()

        gridParts(1) =
            ChrW(
                AscW("A"c) +
                fieldLatitude).ToString()

        gridParts(2) =
            squareLongitude.ToString()

        gridParts(3) =
            squareLatitude.ToString()

        gridParts(4) =
            ChrW(
                AscW("A"c) +
                subsquareLongitude).ToString()

        gridParts(5) =
            ChrW(
                AscW("A"c) +
                subsquareLatitude).ToString()

        Return String.Concat(gridParts)

    End Function

End Class
