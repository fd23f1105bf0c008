' Draws a great-circle route map inside a panel: a calibrated map image, a Home marker at a fixed
' pixel, and a dashed short-path vector whose direction comes from ShortPathHeading and whose
' length comes from DistanceMiles. A day/night layer is optional. To build it, each pixel of a
' smaller overlay bitmap is mapped back to a latitude and longitude around OriginCoordinate, and
' the Sun's elevation there is tested against the computed subsolar point. ApplyMapProfile
' replaces the calibration fields, and the map image and grayline layer are then rebuilt lazily on
' the next paint. OnPaint draws unzoomed, or scaled about Home up to ZoomFactor 5, and
' CalculateMaximumSafeZoom reuses the same geometry so a caller can keep the vector's end inside
' the panel.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Public Partial Class RoutePlotPanel
    Inherits Panel

#Region "Source map and route state"

    ''' <summary>
    ''' A path that is not rooted is resolved against the application's startup folder in
    ''' EnsureMapLoaded.
    ''' </summary>
    Private _mapFilePath As String = "DM79HM.png"
    ''' <summary>
    ''' Pixel position of Home in the source image's own coordinates; OnPaint scales it by the
    ''' aspect-fit factor to get the on-screen Home point.
    ''' </summary>
    Private _sourceOriginX As Single = 1197.0F
    Private _sourceOriginY As Single = 1242.0F
    ''' <summary>
    ''' Radius in source pixels of the outer ring, where a route of _maximumGreatCircleMiles or more
    ''' ends; shorter routes end proportionally nearer Home.
    ''' </summary>
    Private _sourceOuterRadius As Single = 1050.0F
    Private _maximumGreatCircleMiles As Double = 12437.0R
    ''' <summary>
    ''' With these two values the drawn radius fraction is (DistanceMiles /
    ''' _maximumGreatCircleMiles) ^ _distanceExponent * _distanceScaleCorrection, clamped to 0..1;
    ''' the defaults of 1 and 1 give a straight linear scale.
    ''' </summary>
    Private _distanceScaleCorrection As Double = 1.0R
    Private _distanceExponent As Double = 1.0R
    ''' <summary>
    ''' Added to ShortPathHeading before the vector is drawn, and subtracted again when the grayline
    ''' layer inverts pixels back to bearings.
    ''' </summary>
    Private _bearingCorrectionDegrees As Double = 0.6R
    Private _activeMapProfile As MapProfile
    Private _mapImage As Image
    ''' <summary>
    ''' Set before the first load attempt, so a missing or unreadable file is tried only once until
    ''' ApplyMapProfile clears the flag.
    ''' </summary>
    Private _mapLoadAttempted As Boolean
    Private _mapLoadError As String = String.Empty

#End Region

#Region "Grayline state"

    ''' <summary>
    ''' Cached overlay plus the key it was built for: the UTC minute and the Home coordinate. NaN
    ''' forces the first build, and Date.MinValue marks the cache as discarded.
    ''' </summary>
    Private _graylineImage As Bitmap
    Private _graylineUtcMinute As Date = Date.MinValue
    Private _graylineCenterLatitude As Double = Double.NaN
    Private _graylineCenterLongitude As Double = Double.NaN
    Private _showGrayline As Boolean = True

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Used only to centre the grayline inversion and to place the Sun marker; the Home pixel
    ''' itself comes from _sourceOriginX and _sourceOriginY, not from this coordinate.
    ''' </summary>
    Public Property OriginCoordinate As GeoCoordinate

    Public Property DestinationCoordinate As GeoCoordinate

    Public Property OriginLabel As String

    Public Property DestinationLabel As String

    ''' <summary>
    ''' Degrees clockwise from the top of the map. Setting this or the route properties below does
    ''' not repaint; the caller has to invalidate the panel.
    ''' </summary>
    Public Property ShortPathHeading As Double

    ''' <summary>
    ''' Drives the vector length and the zoom limit; DistanceKilometers is only shown in the
    ''' readout.
    ''' </summary>
    Public Property DistanceMiles As Double

    Public Property DistanceKilometers As Double

    ''' <summary>
    ''' DrawReadout shows kilometres for "Kilometers", "Kilometres" or "km" in any case, and miles
    ''' for any other value.
    ''' </summary>
    Public Property DistanceUnits As String = "Miles"

    Public Property ShowRouteReadout As Boolean = True

    Public Property ShowZoomReadout As Boolean = True

    Public Property ShowGrayline As Boolean
        Get
            Return _showGrayline
        End Get

        Set(value As Boolean)
            ' Repaints only on a real change. Turning the layer off keeps the cached bitmap, so
            ' turning it back on within the same minute reuses it.
            If _showGrayline = value Then
                Return
            End If

            _showGrayline = value

            Invalidate()
        End Set

    End Property

#End Region

#Region "Map profiles"

    ''' <summary>
    ''' Kept between 1 and 5 by the ZoomFactor setter; OnPaint treats anything up to 1.001 as
    ''' unzoomed.
    ''' </summary>
    Private _zoomFactor As Single = 1.0F

    Public ReadOnly Property ActiveMapProfile As MapProfile
        Get
            Return _activeMapProfile
        End Get
    End Property

    ''' <summary>
    ''' Validates and installs a new calibration. The old image and overlay are released, and
    ''' loading is deferred to the next paint through EnsureMapLoaded.
    ''' </summary>
    Public Sub ApplyMapProfile(profile As MapProfile)

        If profile Is Nothing Then

            Throw New ArgumentNullException(NameOf(profile))

        End If

        If String.IsNullOrEmpty(profile.ImagePath) Then

            Throw New ArgumentException("The map profile does not specify an image path.", NameOf(profile))

        End If

        ' These values are divisors or roots later: DistanceMiles is divided by the maximum, the
        ' grayline divides by the correction and takes the 1/exponent root, and the outer radius
        ' scales every pixel distance. Zero or negative values would give infinities or NaN.
        ' OriginX, OriginY and the bearing correction are taken as given.
        If profile.OuterRadius <= 0.0F OrElse
           profile.MaximumGreatCircleMiles <= 0.0R OrElse
           profile.DistanceScaleCorrection <= 0.0R OrElse
           profile.DistanceExponent <= 0.0R Then

            Throw New ArgumentException("The map profile contains invalid calibration values.", NameOf(profile))

        End If

        ' The control owns this Bitmap, so it is released here before the path changes.
        If _mapImage IsNot Nothing Then

            _mapImage.Dispose()
            _mapImage = Nothing

        End If

        ' The overlay's size and pixel mapping depend on the image and calibration being replaced,
        ' so it cannot be reused.
        DisposeGraylineImage()

        ' Store the calibration values from the profile. The map image itself
        ' is loaded again from the profile's image path on the next paint.
        _activeMapProfile = profile
        _mapFilePath = profile.ImagePath
        _sourceOriginX = profile.OriginX
        _sourceOriginY = profile.OriginY
        _sourceOuterRadius = profile.OuterRadius
        _maximumGreatCircleMiles = profile.MaximumGreatCircleMiles
        _distanceScaleCorrection = profile.DistanceScaleCorrection
        _distanceExponent = profile.DistanceExponent
        _bearingCorrectionDegrees = profile.BearingCorrectionDegrees
        _mapLoadAttempted = False
        _mapLoadError = String.Empty

        Invalidate()

    End Sub

#End Region

#Region "Zoom"

    ''' <summary>
    ''' Magnification about the Home point, used by the zoomed branch of OnPaint.
    ''' </summary>
    Public Property ZoomFactor As Single
        Get
            Return _zoomFactor
        End Get

        Set(value As Single)

            ' For example, 7 becomes 5 and 0.5 becomes 1.
            Dim clampedValue = Math.Max(1.0F, Math.Min(5.0F, value))

            ' Differences below a thousandth count as no change and skip the repaint.
            If Math.Abs(_zoomFactor - clampedValue) < 0.001F Then
                Return
            End If

            _zoomFactor = clampedValue

            Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' Returns the largest zoom, from 1 to 5 and rounded down to tenths, at which the vector's end
    ''' still stays 12 pixels inside the panel margin. It repeats OnPaint's unzoomed geometry and
    ''' then divides the room left on each axis by the vector's offset on that axis.
    ''' </summary>
    Public Function CalculateMaximumSafeZoom() As Single
        EnsureMapLoaded()

        ' With no image, no destination, no distance or a panel too small to hold the 8-pixel
        ' margins, there is nothing to fit, so no zoom is offered.
        If _mapImage Is Nothing Then
            Return 1.0F
        End If

        If DestinationCoordinate Is Nothing Then
            Return 1.0F
        End If

        If DistanceMiles <= 0.0R Then
            Return 1.0F
        End If

        If ClientSize.Width <= 16 OrElse ClientSize.Height <= 16 Then
            Return 1.0F
        End If

        ' Use the same map origin, outer-ring radius, distance correction and
        ' bearing correction as the painted route vector.
        Dim panelBounds As New Rectangle(8, 8, Math.Max(1, ClientSize.Width - 16), Math.Max(1, ClientSize.Height - 16))
        Dim imageRect = GetAspectFitRectangle(_mapImage.Size, panelBounds)

        Dim scaleX = imageRect.Width / _mapImage.Width
        Dim scaleY = imageRect.Height / _mapImage.Height

        Dim originPoint As New PointF(
            imageRect.Left + (_sourceOriginX * scaleX),
            imageRect.Top + (_sourceOriginY * scaleY))

        ' For example, 6218.5 miles over 12437 gives 0.5; with the default exponent and
        ' correction, the vector reaches half the outer radius.
        Dim distanceScale = DistanceMiles / _maximumGreatCircleMiles
        distanceScale = Math.Max(0.0R, Math.Min(1.0R, distanceScale))

        Dim correctedDistanceScale = (distanceScale ^ _distanceExponent) * _distanceScaleCorrection
        correctedDistanceScale = Math.Max(0.0R, Math.Min(1.0R, correctedDistanceScale))

        Dim outerRadius = _sourceOuterRadius * Math.Min(scaleX, scaleY)
        Dim radius = CSng(outerRadius * correctedDistanceScale)

        ' Mod with a negative fix-up keeps the bearing in 0..360 even when the heading plus
        ' correction is negative.
        Dim bearingDegrees As Double = (ShortPathHeading + _bearingCorrectionDegrees) Mod 360.0R
        If bearingDegrees < 0.0R Then
            bearingDegrees += 360.0R
        End If

        Dim bearingRadians = bearingDegrees * Math.PI / 180.0R

        Dim destinationPoint As New PointF(
            originPoint.X + CSng(Math.Sin(bearingRadians) * radius),
            originPoint.Y - CSng(Math.Cos(bearingRadians) * radius))

        ' At zoom 1 these are the vector's offsets from Home. Zoom multiplies them exactly,
        ' because OnPaint scales about Home.
        Dim deltaX = destinationPoint.X - originPoint.X
        Dim deltaY = destinationPoint.Y - originPoint.Y

        ' The 12-pixel inset leaves room for the destination dot and its outline.
        Dim minimumX = CType(panelBounds.Left + 12, Single)
        Dim maximumX = CType(panelBounds.Right - 12, Single)
        Dim minimumY = CType(panelBounds.Top + 12, Single)
        Dim maximumY = CType(panelBounds.Bottom - 12, Single)

        Dim maximumZoomByX As Double = Double.PositiveInfinity
        Dim maximumZoomByY As Double = Double.PositiveInfinity

        ' Example: Home at x 300, maximumX 580, deltaX 140 gives 280 / 140 = 2.0. An axis with
        ' almost no offset stays at infinity and does not limit the result.
        If deltaX > 0.0001F Then
            maximumZoomByX = (maximumX - originPoint.X) / CType(deltaX, Double)
        ElseIf deltaX < -0.0001F Then
            maximumZoomByX = (originPoint.X - minimumX) / CType(-deltaX, Double)
        End If

        If deltaY > 0.0001F Then
            maximumZoomByY = (maximumY - originPoint.Y) / CType(deltaY, Double)
        ElseIf deltaY < -0.0001F Then
            maximumZoomByY = (originPoint.Y - minimumY) / CType(-deltaY, Double)
        End If

        ' The tighter axis wins; infinity on both axes falls to the 5 cap below.
        Dim maximumZoom = Math.Min(maximumZoomByX, maximumZoomByY)

        maximumZoom = Math.Max(1.0R, Math.Min(5.0R, maximumZoom))

        ' Allow a pixel of floating-point tolerance, then truncate to the
        ' displayed increment so the maximum is not disabled because the vector
        ' endpoint lands very near, but not exactly on, the panel boundary.
        maximumZoom = Math.Floor((maximumZoom + 0.00001R) * 10.0R) / 10.0R

        Return CSng(maximumZoom)
    End Function

#End Region

#Region "Drawing state"

    ''' <summary>
    ''' Double buffering avoids flicker, because every paint redraws the whole map and overlay.
    ''' </summary>
    Public Sub New()

        DoubleBuffered = True

        ' Redraw the complete client area whenever the panel receives a resize
        ' message. Without this, Windows may preserve the bitmap from the
        ' previous size and visibly stretch it until the next repaint occurs.
        ResizeRedraw = True

        ' Provide the panel background color used outside the displayed map.
        BackColor = LANMEVANHouseStyle.Navy

        BorderStyle = BorderStyle.FixedSingle

    End Sub

#End Region

#Region "Cleanup and timer"

    Protected Overrides Sub Dispose(disposing As Boolean)

        If disposing Then

            ' This control owns the bitmap copy created in EnsureMapLoaded
            ' and the grayline layer. Dispose them explicitly to release
            ' GDI+ objects.
            If _mapImage IsNot Nothing Then

                _mapImage.Dispose()
                _mapImage = Nothing

            End If

            DisposeGraylineImage()

        End If

        MyBase.Dispose(disposing)

    End Sub

    ''' <summary>
    ''' Does nothing while the grayline is off or when the cached overlay already belongs to this
    ''' UTC minute. Otherwise it drops the cache and repaints, and the paint rebuilds the overlay
    ''' through EnsureGraylineImage. Until that paint runs, the cache key stays at Date.MinValue, so
    ''' repeated calls keep invalidating.
    ''' </summary>
    Public Sub RefreshGrayline(utcNow As Date)

        If Not _showGrayline Then
            Return
        End If

        ' Seconds are dropped, so calls within the same minute compare equal.
        Dim normalizedUtcMinute = NormalizeUtcMinute(utcNow)

        If normalizedUtcMinute = _graylineUtcMinute Then
            Return
        End If

        DisposeGraylineImage()
        Invalidate()

    End Sub

#End Region

#Region "Painting"

    ''' <summary>
    ''' Draws the background, then either a message or the map. The unzoomed branch draws everything
    ''' in panel coordinates and returns early. The zoomed branch draws the image and overlay under
    ''' a transform scaled about Home. It then draws the markers untransformed at positions from
    ''' TransformPointForZoom, so they keep their pixel size.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)

        MyBase.OnPaint(e)

        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
        e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality
        e.Graphics.CompositingQuality = CompositingQuality.HighQuality
        e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

        ' The first paint performs the load. Later paints return at once, even when the load
        ' failed.
        EnsureMapLoaded()

        ' An 8-pixel margin on every side; a 600 by 416 client area gives Rectangle(8, 8, 584,
        ' 400).
        Dim panelBounds As New Rectangle(
            8,
            8,
            Math.Max(1, ClientSize.Width - 16),
            Math.Max(1, ClientSize.Height - 16))

        DrawPanelBackground(e.Graphics, panelBounds)

        If _mapImage Is Nothing Then

            DrawMissingMapMessage(e.Graphics, panelBounds)
            Return

        End If

        ' The image keeps its aspect ratio and is centred in the margin box, so scaleX and scaleY
        ' below are equal apart from rounding.
        Dim imageRect = GetAspectFitRectangle(_mapImage.Size, panelBounds)

        Dim scaleX = imageRect.Width / _mapImage.Width
        Dim scaleY = imageRect.Height / _mapImage.Height

        Dim originPoint As New PointF(
        imageRect.Left + (_sourceOriginX * scaleX),
        imageRect.Top + (_sourceOriginY * scaleY))

        ' A zero or negative distance counts as no destination, so the instruction is shown
        ' instead of a vector.
        Dim hasDestination = DestinationCoordinate IsNot Nothing AndAlso DistanceMiles > 0.0R
        Dim destinationPoint As PointF = PointF.Empty
        Dim destinationIsDark = False
        Dim sunMapPoint As PointF = PointF.Empty
        ' The Sun position is taken at the current moment, while the overlay uses its cached
        ' minute, so the marker can run up to a minute ahead of the shading.
        Dim sunMarkerVisible = _showGrayline AndAlso TryGetSubsolarMapPoint(imageRect, Date.UtcNow, sunMapPoint)

        If hasDestination Then
            destinationIsDark = IsCoordinateInDarkness(DestinationCoordinate, Date.UtcNow)

            ' This must stay in step with CalculateMaximumSafeZoom, or the zoom limit and the
            ' drawn vector will disagree.
            Dim distanceScale = DistanceMiles / _maximumGreatCircleMiles
            distanceScale = Math.Max(0.0R, Math.Min(1.0R, distanceScale))

            Dim correctedDistanceScale = (distanceScale ^ _distanceExponent) * _distanceScaleCorrection
            correctedDistanceScale = Math.Max(0.0R, Math.Min(1.0R, correctedDistanceScale))

            ' Convert the stored outer-ring radius into panel pixels while
            ' preserving the image aspect ratio.
            Dim outerRadius = _sourceOuterRadius * Math.Min(scaleX, scaleY)
            Dim radius = CSng(outerRadius * correctedDistanceScale)

            ' Only one wrap above 360 is applied here; a heading plus correction from 0 up to just
            ' under 720 lands in range.
            Dim bearingDegrees As Double = ShortPathHeading + _bearingCorrectionDegrees

            If bearingDegrees >= 360.0R Then

                bearingDegrees -= 360.0R

            End If

            Dim bearingRadians = bearingDegrees * Math.PI / 180.0R

            ' Bearing 0 points straight up, hence minus cosine on Y. A bearing of 90 degrees gives
            ' sin 1, cos 0, so the vector points right.
            destinationPoint = New PointF(
                originPoint.X + CSng(Math.Sin(bearingRadians) * radius),
                originPoint.Y - CSng(Math.Cos(bearingRadians) * radius))

        End If

        ' Zoom 1 needs no transform. The Sun marker is still checked against the panel because the
        ' image can extend past it.
        If _zoomFactor <= 1.001F Then

            ' Draw the grayline over the displayed map image.
            e.Graphics.DrawImage(_mapImage, imageRect)
            DrawGraylineOverlay(e.Graphics, imageRect)

            If sunMarkerVisible AndAlso panelBounds.Contains(Point.Round(sunMapPoint)) Then
                DrawSunMarker(e.Graphics, sunMapPoint, panelBounds)
            End If

            ' Falls back to a fixed label when no origin label is set; the destination uses the
            ' same pattern.
            DrawHomeMarker(e.Graphics, originPoint, If(String.IsNullOrEmpty(OriginLabel), "DM79", OriginLabel))

            If Not hasDestination Then

                DrawInstruction(e.Graphics, panelBounds)

            Else

                DrawVector(e.Graphics, originPoint, destinationPoint)
                DrawDestinationMarker(e.Graphics, destinationPoint, If(String.IsNullOrEmpty(DestinationLabel), "DX", DestinationLabel), panelBounds, destinationIsDark)

                If ShowRouteReadout Then

                    DrawReadout(e.Graphics, panelBounds)

                End If

            End If

            Return

        End If

        ' Home is its own anchor, so it stays at the same screen pixel at every zoom level.
        Dim sourceAnchor = originPoint

        Dim originalGraphicsState = e.Graphics.Save()

        e.Graphics.SetClip(panelBounds)

        ' Translate to Home, scale, then translate back, so map points scale about Home.
        e.Graphics.TranslateTransform(sourceAnchor.X, sourceAnchor.Y)
        e.Graphics.ScaleTransform(_zoomFactor, _zoomFactor)
        e.Graphics.TranslateTransform(-originPoint.X, -originPoint.Y)

        ' In zoomed mode, the map image and grayline are scaled about the Home
        ' point and clipped to the panel.
        e.Graphics.DrawImage(_mapImage, imageRect)
        DrawGraylineOverlay(e.Graphics, imageRect)

        ' Restoring removes the transform and clip before any markers are drawn, so the markers
        ' and readouts keep their normal size.
        e.Graphics.Restore(originalGraphicsState)

        ' A point equal to homePoint maps to the anchor, so this always returns originPoint.
        Dim zoomedOriginPoint = TransformPointForZoom(originPoint, originPoint, sourceAnchor, _zoomFactor)

        If sunMarkerVisible Then

            Dim zoomedSunPoint = TransformPointForZoom(sunMapPoint, originPoint, sourceAnchor, _zoomFactor)

            If panelBounds.Contains(Point.Round(zoomedSunPoint)) Then

                DrawSunMarker(e.Graphics, zoomedSunPoint, panelBounds)

            End If

        End If

        DrawHomeMarker(e.Graphics, zoomedOriginPoint, If(String.IsNullOrEmpty(OriginLabel), "DM79", OriginLabel))

        If Not hasDestination Then

            DrawInstruction(e.Graphics, panelBounds)

            If ShowZoomReadout Then

                DrawZoomReadout(e.Graphics, panelBounds)

            End If

        Else

            ' Computed with the same Home-centred scaling as the graphics transform, so the vector
            ' meets the zoomed map at the right place.
            Dim zoomedDestinationPoint = TransformPointForZoom(destinationPoint, originPoint, sourceAnchor, _zoomFactor)

            Dim originalVectorState = e.Graphics.Save()

            ' Clip the route vector to the panel. The destination marker is
            ' drawn only when its endpoint is inside the panel.
            e.Graphics.SetClip(panelBounds)
            DrawVector(e.Graphics, zoomedOriginPoint, zoomedDestinationPoint)
            e.Graphics.Restore(originalVectorState)

            ' Point.Round turns the float endpoint into the integer point Contains needs; an
            ' endpoint outside the panel leaves the clipped line running off the edge with no
            ' marker.
            If panelBounds.Contains(Point.Round(zoomedDestinationPoint)) Then

                DrawDestinationMarker(e.Graphics, zoomedDestinationPoint, If(String.IsNullOrEmpty(DestinationLabel), "DX", DestinationLabel), panelBounds, destinationIsDark)

            End If

            If ShowRouteReadout Then

                DrawReadout(e.Graphics, panelBounds)

            End If

            If ShowZoomReadout Then

                DrawZoomReadout(e.Graphics, panelBounds)

            End If

        End If
    End Sub

#End Region

#Region "Source map"

    ''' <summary>
    ''' Loads the map at most once per profile. On failure, _mapImage stays Nothing and
    ''' _mapLoadError holds the text DrawMissingMapMessage shows.
    ''' </summary>
    Private Sub EnsureMapLoaded()

        If _mapLoadAttempted Then
            Return
        End If

        _mapLoadAttempted = True

        Dim resolvedPath = _mapFilePath

        ' A relative path depends on where the executable lives, not on the current directory.
        If Not Path.IsPathRooted(resolvedPath) Then

            resolvedPath = Path.Combine(Application.StartupPath, resolvedPath)

        End If

        Try

            If Not File.Exists(resolvedPath) Then

                _mapLoadError = "Map file not found: " & resolvedPath
                Return

            End If

            ' FromFile can keep the file locked until the Image is garbage
            ' collected. Copy the image into a Bitmap so the map file is not
            ' kept locked while the panel is open.
            Using stream As New FileStream(resolvedPath, FileMode.Open, FileAccess.Read, FileShare.Read)

                Using sourceImage = Image.FromStream(stream)

                    _mapImage = New Bitmap(sourceImage)

                End Using

            End Using

        Catch ex As Exception

            ' Any exception from opening or decoding the file is kept as text for the panel rather
            ' than thrown out of a paint.
            _mapLoadError = "Unable to load " & resolvedPath & ": " & ex.Message

        End Try

    End Sub

#End Region

#Region "Grayline overlay"

    ''' <summary>
    ''' Draws the cached day/night layer stretched over the same rectangle as the map, so overlay
    ''' pixels line up with map pixels at any size or zoom.
    ''' </summary>
    Private Sub DrawGraylineOverlay(graphics As Graphics, imageRect As RectangleF)

        If Not _showGrayline OrElse OriginCoordinate Is Nothing Then
            Return
        End If

        ' This may rebuild the overlay. The rebuild is a per-pixel loop, which is why the result
        ' is cached per minute.
        EnsureGraylineImage(Date.UtcNow)

        If _graylineImage Is Nothing Then
            Return
        End If

        Dim originalInterpolationMode = graphics.InterpolationMode

        ' Use a slightly softer interpolation for the large grayline layer.
        ' The layer has already been decimated to a lower resolution, and the
        ' smoother resampling hides block boundaries at the corners.
        graphics.InterpolationMode = InterpolationMode.HighQualityBilinear
        graphics.DrawImage(_graylineImage, imageRect)
        ' Restores the bicubic mode set in OnPaint so the markers and text drawn later are
        ' unaffected.
        graphics.InterpolationMode = originalInterpolationMode

    End Sub

    ''' <summary>
    ''' Rebuilds the overlay only when there is none, the UTC minute has changed, or Home has moved
    ''' by more than a millionth of a degree.
    ''' </summary>
    Private Sub EnsureGraylineImage(utcNow As Date)

        If OriginCoordinate Is Nothing OrElse _mapImage Is Nothing Then
            Return
        End If

        Dim utcMinute = NormalizeUtcMinute(utcNow)
        ' NaN means no overlay has been built for any Home coordinate yet, so a build is forced.
        Dim originHasChanged As Boolean = Double.IsNaN(_graylineCenterLatitude) _
            OrElse Math.Abs(_graylineCenterLatitude - OriginCoordinate.Latitude) > 0.000001R _
            OrElse Math.Abs(_graylineCenterLongitude - OriginCoordinate.Longitude) > 0.000001R

        If _graylineImage IsNot Nothing AndAlso _graylineUtcMinute = utcMinute AndAlso Not originHasChanged Then
            Return
        End If

        ' The old bitmap is released before replacement; this also resets the minute, which is set
        ' again below.
        DisposeGraylineImage()

        _graylineImage = BuildGraylineBitmap(utcMinute)
        _graylineUtcMinute = utcMinute
        _graylineCenterLatitude = OriginCoordinate.Latitude
        _graylineCenterLongitude = OriginCoordinate.Longitude

    End Sub

    ''' <summary>
    ''' Builds a transparent ARGB layer no larger than 900 pixels on its longer side. Each pixel
    ''' inside the outer ring is inverted from its radius and angle around Home to a position on
    ''' Earth, and then coloured by the Sun's elevation there.
    ''' </summary>
    Private Function BuildGraylineBitmap(utcMinute As Date) As Bitmap

        ' Example: a 2400 by 2500 image gives 900 / 2500 = 0.36 and a 864 by 900 overlay. Images
        ' already within 900 pixels keep scale 1 and are not enlarged.
        Dim graylineScale = Math.Min(1.0R, 900.0R / Math.Max(_mapImage.Width, _mapImage.Height))
        Dim overlayWidth = Math.Max(1, CInt(Math.Round(_mapImage.Width * graylineScale)))
        Dim overlayHeight = Math.Max(1, CInt(Math.Round(_mapImage.Height * graylineScale)))
        Dim bitmap As New Bitmap(overlayWidth, overlayHeight, Imaging.PixelFormat.Format32bppArgb)

        Dim latitude As Double
        Dim longitude As Double

        CalculateSubsolarPoint(utcMinute, latitude, longitude)

        Dim subsolarLatitude = ToRadians(latitude)
        Dim subsolarLongitude = ToRadians(longitude)
        Dim centerLatitude = ToRadians(OriginCoordinate.Latitude)
        Dim centerLongitude = ToRadians(OriginCoordinate.Longitude)

        Dim subsolarSin = Math.Sin(subsolarLatitude)
        Dim subsolarCos = Math.Cos(subsolarLatitude)
        Dim centerSin = Math.Sin(centerLatitude)
        Dim centerCos = Math.Cos(centerLatitude)

        ' The calibration is scaled by the same factor so the overlay's geometry matches the map
        ' it is stretched over.
        Dim originX As Double = _sourceOriginX * graylineScale
        Dim originY As Double = _sourceOriginY * graylineScale
        Dim radiusPixels As Double = _sourceOuterRadius * graylineScale

        Dim bitmapData = bitmap.LockBits(
            New Rectangle(0, 0, overlayWidth, overlayHeight),
            ImageLockMode.WriteOnly,
            Imaging.PixelFormat.Format32bppArgb)

        Try

            ' A new byte array is all zeros, so any pixel not written stays fully transparent.
            Dim pixelBuffer(bitmapData.Stride * overlayHeight - 1) As Byte

            For pixelY = 0 To overlayHeight - 1

                ' The half-pixel offset measures from the pixel centre rather than its top-left
                ' corner.
                Dim offsetY = pixelY + 0.5R - originY

                For pixelX = 0 To overlayWidth - 1

                    Dim offsetX = pixelX + 0.5R - originX
                    ' Normalised so 1.0 is the outer ring; pixels beyond it are outside the drawn
                    ' projection and are skipped.
                    Dim radius = Math.Sqrt((offsetX * offsetX) + (offsetY * offsetY)) / radiusPixels

                    If radius > 1.0R Then
                        Continue For
                    End If

                    ' Undo the ordinary distance calibration, then undo the fixed
                    ' bearing correction so that the destination bearing can be
                    ' solved for the underlying sphere center.
                    Dim correctedRadius = radius / _distanceScaleCorrection
                    correctedRadius ^= (1.0R / _distanceExponent)
                    correctedRadius = Math.Max(0.0R, Math.Min(1.0R, correctedRadius))

                    ' A radius of 1 corresponds to a central angle of pi radians, half a great
                    ' circle, on the sphere.
                    Dim centralAngle = correctedRadius * Math.PI
                    ' Atan2(x, -y) measures clockwise from straight up, the inverse of the Sin and
                    ' Cos placement used for the vector.
                    Dim projectedAngle = Math.Atan2(offsetX, -offsetY)
                    Dim initialBearing = projectedAngle - ToRadians(_bearingCorrectionDegrees)

                    Dim angularSin = Math.Sin(centralAngle)
                    Dim angularCos = Math.Cos(centralAngle)
                    ' The spherical destination-point formulas: from Home, travelling the central
                    ' angle along the initial bearing gives this latitude and longitude.
                    Dim earthCenterLatitude = Math.Asin((centerSin * angularCos) +
                                                        (centerCos * angularSin * Math.Cos(initialBearing)))
                    Dim earthCenterLongitude = centerLongitude +
                                               Math.Atan2(Math.Sin(initialBearing) * angularSin * centerCos,
                                                          angularCos - (centerSin * Math.Sin(earthCenterLatitude)))

                    ' This dot product is the cosine of the zenith angle, which equals the sine of
                    ' the elevation, so Asin below gives elevation directly. The clamp keeps
                    ' rounding from producing NaN.
                    Dim cosineOfSolarZenithAngle = (Math.Sin(earthCenterLatitude) * subsolarSin) +
                                                   (Math.Cos(earthCenterLatitude) * subsolarCos *
                                                    Math.Cos(earthCenterLongitude - subsolarLongitude))
                    cosineOfSolarZenithAngle = Math.Max(-1.0R, Math.Min(1.0R, cosineOfSolarZenithAngle))

                    ' In degrees; 0 is the horizon and negative values are below it.
                    Dim sunElevation = ToDegrees(Math.Asin(cosineOfSolarZenithAngle))

                    Dim alpha As Byte = 0
                    Dim red As Byte = 0
                    Dim green As Byte = 0
                    Dim blue As Byte = 0

                    ' More than 6 degrees below the horizon is shaded as night. From -6 up to +1
                    ' degree a twilight band is drawn, and above that the pixel stays clear.
                    If sunElevation < -6.0R Then

                        alpha = 140
                        red = 0
                        green = 7
                        blue = 24

                    ElseIf sunElevation <= 1.0R Then

                        ' Strongest at the horizon and fading with distance from it. For example,
                        ' -0.35 degrees gives blend 0.75 and alpha about 137, while 1.4 degrees or
                        ' more from the horizon floors at 82.
                        Dim blend = Math.Max(0.0R, 1.0R - (Math.Abs(sunElevation) / 1.4R))
                        alpha = CType(Math.Min(155.0R, 82.0R + (73.0R * blend)), Byte)
                        red = 255
                        green = 174
                        blue = 55

                    End If

                    If alpha > 0 Then

                        ' Rows are addressed through Stride, which can include padding; within a
                        ' row, each pixel of this format is stored as blue, green, red, alpha.
                        Dim pixelOffset = (pixelY * bitmapData.Stride) + (pixelX * 4)
                        pixelBuffer(pixelOffset) = blue
                        pixelBuffer(pixelOffset + 1) = green
                        pixelBuffer(pixelOffset + 2) = red
                        pixelBuffer(pixelOffset + 3) = alpha

                    End If

                Next

            Next

            ' One bulk copy writes the whole buffer to the locked bits; the Finally unlocks them
            ' even if the loop throws.
            Marshal.Copy(pixelBuffer, 0, bitmapData.Scan0, pixelBuffer.Length)

        Finally

            bitmap.UnlockBits(bitmapData)

        End Try

        Return bitmap

    End Function

    ''' <summary>
    ''' Places the subsolar point on the map by the forward form of the mapping that
    ''' BuildGraylineBitmap inverts, so the Sun marker sits at the centre of the daylit area.
    ''' Returns False with no Home coordinate or no map image.
    ''' </summary>
    Private Function TryGetSubsolarMapPoint(imageRect As RectangleF, utcNow As Date, ByRef mapPoint As PointF) As Boolean

        mapPoint = PointF.Empty

        If OriginCoordinate Is Nothing OrElse _mapImage Is Nothing Then
            Return False
        End If

        Dim latitude As Double
        Dim longitude As Double

        CalculateSubsolarPoint(utcNow, latitude, longitude)

        Dim centerLatitude = ToRadians(OriginCoordinate.Latitude)
        Dim subsolarLatitude = ToRadians(latitude)
        Dim longitudeDifference = ToRadians(longitude - OriginCoordinate.Longitude)

        ' Central angle and initial bearing from Home to the subsolar point. The clamp stops
        ' rounding beyond plus or minus 1 from producing NaN.
        Dim cosineOfCentralAngle = (Math.Sin(centerLatitude) * Math.Sin(subsolarLatitude)) +
                                   (Math.Cos(centerLatitude) * Math.Cos(subsolarLatitude) * Math.Cos(longitudeDifference))
        Dim centralAngle = Math.Acos(Math.Max(-1.0R, Math.Min(1.0R, cosineOfCentralAngle)))
        Dim initialBearing = Math.Atan2(Math.Sin(longitudeDifference) * Math.Cos(subsolarLatitude),
                                        (Math.Cos(centerLatitude) * Math.Sin(subsolarLatitude)) -
                                        (Math.Sin(centerLatitude) * Math.Cos(subsolarLatitude) * Math.Cos(longitudeDifference)))

        Dim radius = ((centralAngle / Math.PI) ^ _distanceExponent) * _distanceScaleCorrection
        radius = Math.Max(0.0R, Math.Min(1.0R, radius))

        Dim drawnAngle = initialBearing + ToRadians(_bearingCorrectionDegrees)

        ' The same Home pixel and outer radius as the route vector in OnPaint.
        Dim scaleX = imageRect.Width / _mapImage.Width
        Dim scaleY = imageRect.Height / _mapImage.Height
        Dim radiusPixels = radius * _sourceOuterRadius * Math.Min(scaleX, scaleY)

        mapPoint = New PointF(
            imageRect.Left + (_sourceOriginX * scaleX) + CSng(Math.Sin(drawnAngle) * radiusPixels),
            imageRect.Top + (_sourceOriginY * scaleY) - CSng(Math.Cos(drawnAngle) * radiusPixels))

        Return True

    End Function

    ''' <summary>
    ''' Approximates the Sun's declination, returned as latitude, and the longitude where the Sun is
    ''' overhead for a UTC instant, using low-precision mean-orbit terms.
    ''' </summary>
    Private Shared Sub CalculateSubsolarPoint(utcValue As Date, ByRef latitude As Double, ByRef longitude As Double)

        ' An OLE Automation date counts days from 30 December 1899, which is Julian date
        ' 2415018.5, so the sum is the Julian date.
        Dim julianDate = utcValue.ToUniversalTime().ToOADate() + 2415018.5R
        ' Days since the J2000.0 epoch, the time variable of the mean longitude and anomaly terms.
        Dim days = julianDate - 2451545.0R
        Dim meanLongitude = NormalizeDegrees(280.46R + (0.9856474R * days))
        Dim meanAnomaly = NormalizeDegrees(357.528R + (0.9856003R * days))
        Dim meanAnomalyRadians = ToRadians(meanAnomaly)

        Dim eclipticLongitude = NormalizeDegrees(meanLongitude +
                                                 (1.915R * Math.Sin(meanAnomalyRadians)) +
                                                 (0.02R * Math.Sin(2.0R * meanAnomalyRadians)))
        Dim obliquity = 23.439R - (0.0000004R * days)

        Dim eclipticLongitudeRadians = ToRadians(eclipticLongitude)
        Dim obliquityRadians = ToRadians(obliquity)

        Dim rightAscension = Math.Atan2(Math.Cos(obliquityRadians) * Math.Sin(eclipticLongitudeRadians),
                                        Math.Cos(eclipticLongitudeRadians))
        ' Declination is the latitude where the Sun is overhead.
        latitude = ToDegrees(Math.Asin(Math.Sin(obliquityRadians) * Math.Sin(eclipticLongitudeRadians)))

        ' Greenwich sidereal angle: right ascension minus this angle gives the subsolar longitude,
        ' which is then wrapped to -180..180.
        Dim greenwichSiderealAngle = NormalizeDegrees(280.46061837R + (360.98564736629R * (julianDate - 2451545.0R)))
        longitude = NormalizeLongitude(ToDegrees(rightAscension) - greenwichSiderealAngle)

    End Sub

    ''' <summary>
    ''' Truncates to the whole minute in UTC and marks the result as UTC, so it compares equal with
    ''' any other value from the same minute.
    ''' </summary>
    Private Shared Function NormalizeUtcMinute(value As Date) As Date

        Dim utcValue = value.ToUniversalTime()
        Return New Date(
            utcValue.Year,
            utcValue.Month,
            utcValue.Day,
            utcValue.Hour,
            utcValue.Minute,
            0,
            DateTimeKind.Utc)

    End Function

    ''' <summary>
    ''' Wraps into 0..360; for example -30 Mod 360 is -30, which becomes 330.
    ''' </summary>
    Private Shared Function NormalizeDegrees(value As Double) As Double

        Dim result = value Mod 360.0R

        If result < 0.0R Then
            result += 360.0R
        End If

        Return result

    End Function

    ''' <summary>
    ''' Wraps into -180..180; for example 200 becomes NormalizeDegrees(380) - 180 = 20 - 180 = -160.
    ''' </summary>
    Private Shared Function NormalizeLongitude(value As Double) As Double

        Return NormalizeDegrees(value + 180.0R) - 180.0R

    End Function

    Private Shared Function ToRadians(degrees As Double) As Double

        Return degrees * Math.PI / 180.0R

    End Function

    Private Shared Function ToDegrees(radians As Double) As Double

        Return radians * 180.0R / Math.PI

    End Function

    ''' <summary>
    ''' Resetting the minute key also makes RefreshGrayline treat the next call as a new minute.
    ''' </summary>
    Private Sub DisposeGraylineImage()

        If _graylineImage IsNot Nothing Then
            _graylineImage.Dispose()
            _graylineImage = Nothing
        End If

        _graylineUtcMinute = Date.MinValue

    End Sub

    ''' <summary>
    ''' Example: Home at (300, 200), zoom 2 and point (350, 180) give (300 + 100, 200 - 40) = (400,
    ''' 160).
    ''' </summary>
    Private Shared Function TransformPointForZoom(point As PointF,
                                                  homePoint As PointF,
                                                  anchorPoint As PointF,
                                                  zoomFactor As Single) As PointF

        ' Keep the Home point fixed as the scaling anchor and scale the other
        ' map features about it.
        Return New PointF(
            anchorPoint.X + ((point.X - homePoint.X) * zoomFactor),
            anchorPoint.Y + ((point.Y - homePoint.Y) * zoomFactor))

    End Function

    ''' <summary>
    ''' Example: a 2400 by 2400 image in Rectangle(8, 8, 584, 400) gives scale min(0.243, 0.167) =
    ''' 0.167, a 400 by 400 rectangle, left 8 + 92 = 100 and top 8.
    ''' </summary>
    Private Shared Function GetAspectFitRectangle(sourceSize As Size, destination As Rectangle) As RectangleF
        Dim scale = Math.Min(
        CType(destination.Width, Single) / CType(sourceSize.Width, Single),
        CType(destination.Height, Single) / CType(sourceSize.Height, Single))

        Dim width = sourceSize.Width * scale
        Dim height = sourceSize.Height * scale
        Dim left = destination.Left + ((destination.Width - width) / 2.0F)
        Dim top = destination.Top + ((destination.Height - height) / 2.0F)

        Return New RectangleF(left, top, width, height)
    End Function

    ''' <summary>
    ''' Fills the margin box in a dark colour and outlines it, before the map is drawn over it.
    ''' </summary>
    Private Shared Sub DrawPanelBackground(graphics As Graphics, bounds As Rectangle)

        Using brush As New SolidBrush(Color.FromArgb(2, 18, 35))

            graphics.FillRectangle(brush, bounds)

        End Using

        Using pen As New Pen(LANMEVANHouseStyle.BorderGray, 1.0F)

            graphics.DrawRectangle(pen, bounds)

        End Using

    End Sub

    ''' <summary>
    ''' Shows the recorded load error centred in the panel, or a fixed message when no error text
    ''' was recorded.
    ''' </summary>
    Private Sub DrawMissingMapMessage(graphics As Graphics, bounds As Rectangle)

        Dim message = _mapLoadError

        If String.IsNullOrEmpty(message) Then

            message = "Club Log great-circle map is unavailable."

        End If

        Using font = LANMEVANHouseStyle.CreateNormalFont(9.5F),
              brush As New SolidBrush(Color.LightSteelBlue)

            Dim layoutRectangle As New RectangleF(bounds.Left + 16,
                                                  bounds.Top + 16,
                                                  bounds.Width - 32,
                                                  bounds.Height - 32)

            Using format As New StringFormat()
                format.Alignment = StringAlignment.Center
                format.LineAlignment = StringAlignment.Center
                graphics.DrawString(message, font, brush, layoutRectangle, format)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Draws a filled box in the bottom-left corner, sized from the measured text plus padding,
    ''' holding the prompt to pick a destination.
    ''' </summary>
    Private Shared Sub DrawInstruction(graphics As Graphics, bounds As Rectangle)
        Using font = LANMEVANHouseStyle.CreateNormalFont(8.5F),
          backgroundBrush As New SolidBrush(Color.FromArgb(225, 15, 35, 55))

            Dim message = "Select a DXCC entity to display its short-path vector."
            Dim textSize = graphics.MeasureString(message, font)
            Dim box As New RectangleF(bounds.Left + 8,
                                      bounds.Bottom - textSize.Height - 14,
                                      textSize.Width + 12,
                                      textSize.Height + 6)

            graphics.FillRectangle(backgroundBrush, box)

            Using textBrush As New SolidBrush(Color.White)
                graphics.DrawString(message, font, textBrush, box.Left + 6, box.Top + 3)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Draws a 5-pixel green dot with a white ring, and a bold label offset 10 pixels right and 9
    ''' down.
    ''' </summary>
    Private Shared Sub DrawHomeMarker(graphics As Graphics, point As PointF, labelText As String)
        Dim markerColor = Color.FromArgb(50, 220, 95)

        Using innerBrush As New SolidBrush(markerColor)
            graphics.FillEllipse(innerBrush, point.X - 2.5F, point.Y - 2.5F, 5.0F, 5.0F)
        End Using

        Using ringPen As New Pen(Color.White, 1.0F)
            graphics.DrawEllipse(ringPen, point.X - 2.5F, point.Y - 2.5F, 5.0F, 5.0F)
        End Using

        Using markerFont = New Font("Segoe UI", 10.0F, FontStyle.Bold)
            Dim textX As Single = point.X + 10.0F
            Dim textY As Single = point.Y + 9.0F

            ' Draw a one-pixel black outline. This prevents the green Home label
            ' from disappearing when it overlays bright text in the map image.
            Using outlineBrush As New SolidBrush(Color.Black)
                ' Eight copies at one-pixel offsets in black form the outline, and the green label
                ' is drawn on top.
                graphics.DrawString(labelText, markerFont, outlineBrush, textX - 1.0F, textY - 1.0F)
                graphics.DrawString(labelText, markerFont, outlineBrush, textX, textY - 1.0F)
                graphics.DrawString(labelText, markerFont, outlineBrush, textX + 1.0F, textY - 1.0F)
                graphics.DrawString(labelText, markerFont, outlineBrush, textX - 1.0F, textY)
                graphics.DrawString(labelText, markerFont, outlineBrush, textX + 1.0F, textY)
                graphics.DrawString(labelText, markerFont, outlineBrush, textX - 1.0F, textY + 1.0F)
                graphics.DrawString(labelText, markerFont, outlineBrush, textX, textY + 1.0F)
                graphics.DrawString(labelText, markerFont, outlineBrush, textX + 1.0F, textY + 1.0F)
            End Using

            Using textBrush As New SolidBrush(Color.FromArgb(80, 255, 125))
                graphics.DrawString(labelText, markerFont, textBrush, textX, textY)
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' The clip keeps the rays and disc inside the panel when the point is near an edge; the saved
    ''' state is restored at the end.
    ''' </summary>
    Private Shared Sub DrawSunMarker(graphics As Graphics, point As PointF, bounds As Rectangle)
        Dim previousState = graphics.Save()
        graphics.SetClip(bounds)

        Using outlinePen As New Pen(Color.Black, 1.0F),
              sunRayPen As New Pen(LANMEVANHouseStyle.Gold, 0.5F)

            outlinePen.StartCap = LineCap.Round
            outlinePen.EndCap = LineCap.Round
            sunRayPen.StartCap = LineCap.Round
            sunRayPen.EndCap = LineCap.Round

            ' Eight rays at 45-degree steps, running from 4 to 6.5 pixels from the centre; each is
            ' drawn in black and then in the thinner gold.
            For rayIndex = 0 To 7
                Dim rayAngle As Double = rayIndex * Math.PI / 4.0R
                Dim innerPoint As New PointF(point.X + CSng(Math.Cos(rayAngle) * 4.0R),
                                             point.Y + CSng(Math.Sin(rayAngle) * 4.0R))
                Dim outerPoint As New PointF(point.X + CSng(Math.Cos(rayAngle) * 6.5R),
                                             point.Y + CSng(Math.Sin(rayAngle) * 6.5R))

                graphics.DrawLine(outlinePen, innerPoint, outerPoint)
                graphics.DrawLine(sunRayPen, innerPoint, outerPoint)
            Next
        End Using

        ' The black disc is 8.5 pixels wide, centred by the 2.75 + 1.5 = 4.25 offset, and shows as
        ' a rim around the 5.5-pixel gold disc.
        Using sunOutlineBrush As New SolidBrush(Color.Black)
            graphics.FillEllipse(sunOutlineBrush, point.X - 2.75F - 1.5F, point.Y - 2.75F - 1.5F, 8.5F, 8.5F)
        End Using

        Using sunBrush As New SolidBrush(LANMEVANHouseStyle.Gold)
            graphics.FillEllipse(sunBrush, point.X - 2.75F, point.Y - 2.75F, 5.5F, 5.5F)
        End Using

        graphics.Restore(previousState)
    End Sub

    ''' <summary>
    ''' Draws a dashed dark-red line with a round start cap at Home.
    ''' </summary>
    Private Shared Sub DrawVector(graphics As Graphics, startPoint As PointF, endPoint As PointF)

        Using vectorPen As New Pen(Color.DarkRed, 2.5F)
            vectorPen.StartCap = LineCap.Round
            vectorPen.DashStyle = DashStyle.Dash
            graphics.DrawLine(vectorPen, startPoint, endPoint)
        End Using

    End Sub

    ''' <summary>
    ''' Draws a red dot and a bold label kept within the panel: the label moves left of the point
    ''' when it would overflow the right edge, and its vertical position is clamped between the top
    ''' and bottom.
    ''' </summary>
    Private Shared Sub DrawDestinationMarker(graphics As Graphics,
                          point As PointF,
                          labelText As String,
                          bounds As Rectangle,
                          destinationIsDark As Boolean)

        ' The Destination marker is always red; only the label color changes
        ' when the Destination is in darkness.
        Dim markerColor = Color.Red

        Using markerBrush As New SolidBrush(markerColor)

            graphics.FillEllipse(markerBrush, point.X - 2.5F, point.Y - 2.5F, 5.0F, 5.0F)

        End Using

        Using outlinePen As New Pen(Color.White, 1.0F)

            graphics.DrawEllipse(outlinePen, point.X - 2.5F, point.Y - 2.5F, 5.0F, 5.0F)

        End Using

        Dim labelColor = If(destinationIsDark,
        Color.FromArgb(255, 190, 190),
        Color.FromArgb(255, 140, 140))

        Using markerFont = New Font("Segoe UI", 10.0F, FontStyle.Bold)

            Dim labelSize = graphics.MeasureString(labelText, markerFont)
            Dim labelX As Single = point.X + 5.0F

            ' Example: point.X 590, label width 40, bounds.Right 600; 595 + 40 + 3 exceeds 600, so
            ' labelX becomes 590 - 40 - 7 = 543.
            If labelX + labelSize.Width + 3.0F > bounds.Right Then

                labelX = point.X - labelSize.Width - 7.0F

            End If

            ' Centres the label on the point vertically, then clamps it 2 pixels inside the top
            ' and bottom edges.
            Dim labelY As Single =
            Math.Max(
                bounds.Top + 2.0F,
                Math.Min(
                    bounds.Bottom - labelSize.Height - 2.0F,
                    point.Y - (labelSize.Height / 2.0F)))

            ' The eight surrounding offsets (the centre is skipped) make a black outline under the
            ' coloured text.
            Using outlineBrush As New SolidBrush(Color.Black)

                For yOffset As Integer = -1 To 1

                    For xOffset As Integer = -1 To 1

                        If xOffset <> 0 OrElse yOffset <> 0 Then

                            graphics.DrawString(
                            labelText,
                            markerFont,
                            outlineBrush,
                            labelX + xOffset,
                            labelY + yOffset)

                        End If

                    Next

                Next

            End Using

            Using textBrush As New SolidBrush(labelColor)

                graphics.DrawString(labelText, markerFont, textBrush, labelX, labelY)

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Applies the same elevation test as BuildGraylineBitmap to a single coordinate; a Nothing
    ''' coordinate counts as not dark.
    ''' </summary>
    Private Shared Function IsCoordinateInDarkness(coordinate As GeoCoordinate,
                               utcValue As Date) As Boolean

        If coordinate Is Nothing Then

            Return False

        End If

        Dim subsolarLatitude As Double
        Dim subsolarLongitude As Double

        CalculateSubsolarPoint(utcValue, subsolarLatitude, subsolarLongitude)

        Dim latitude = ToRadians(coordinate.Latitude)
        Dim longitude = ToRadians(coordinate.Longitude)
        Dim subsolarLatitudeRadians = ToRadians(subsolarLatitude)
        Dim subsolarLongitudeRadians = ToRadians(subsolarLongitude)

        Dim cosineOfSolarZenithAngle =
        (Math.Sin(latitude) * Math.Sin(subsolarLatitudeRadians)) +
        (Math.Cos(latitude) * Math.Cos(subsolarLatitudeRadians) *
        Math.Cos(longitude - subsolarLongitudeRadians))

        cosineOfSolarZenithAngle = Math.Max(
        -1.0R,
        Math.Min(1.0R, cosineOfSolarZenithAngle))

        Dim sunElevation = ToDegrees(Math.Asin(cosineOfSolarZenithAngle))

        ' A coordinate is dark once the Sun is more than 6 degrees below the
        ' horizon, matching the night shading of the grayline layer.

        Return sunElevation < -6.0R

    End Function

    ''' <summary>
    ''' Draws the zoom as invariant text with two decimals, such as "2.50X", in a box near the
    ''' top-right corner.
    ''' </summary>
    Private Sub DrawZoomReadout(graphics As Graphics, bounds As Rectangle)
        Dim zoomMessage = _zoomFactor.ToString("0.00", Globalization.CultureInfo.InvariantCulture) & "X"

        Using font = LANMEVANHouseStyle.CreateNormalFont(8.5F)
            Dim textSize = graphics.MeasureString(zoomMessage, font)
            Dim box As New RectangleF(bounds.Right - textSize.Width - 19,
                                      bounds.Top + 7,
                                      textSize.Width + 12,
                                      textSize.Height + 5)

            Using background As New SolidBrush(Color.FromArgb(220, 2, 18, 35))
                graphics.FillRectangle(background, box)
            End Using
            Using textBrush As New SolidBrush(LANMEVANHouseStyle.Gold)
                graphics.DrawString(zoomMessage, font, textBrush, box.Left + 6, box.Top + 2)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Draws heading and distance in a box at the bottom left. The heading is rounded to whole
    ''' degrees in invariant format, so 123.6 shows as "124° T". The distance uses the current
    ''' culture's digit grouping.
    ''' </summary>
    Private Sub DrawReadout(graphics As Graphics, bounds As Rectangle)
        Dim firstValue = ShortPathHeading.ToString("F0", Globalization.CultureInfo.InvariantCulture) & "° T"
        Dim secondValue As String

        ' Kilometres are chosen only for these three spellings, ignoring case; every other value,
        ' including an empty one, shows miles.
        If String.Equals(DistanceUnits, "Kilometers", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(DistanceUnits, "Kilometres", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(DistanceUnits, "km", StringComparison.OrdinalIgnoreCase) Then

            secondValue = DistanceKilometers.ToString("N0", Globalization.CultureInfo.CurrentCulture) & " km"

        Else

            secondValue = DistanceMiles.ToString("N0", Globalization.CultureInfo.CurrentCulture) & " mi"

        End If

        Dim readout = firstValue & "   " & secondValue

        Using font = LANMEVANHouseStyle.CreateNormalFont(8.5F)
            Dim textSize = graphics.MeasureString(readout, font)
            Dim box As New RectangleF(bounds.Left + 7,
                                      bounds.Bottom - textSize.Height - 11,
                                      textSize.Width + 12,
                                      textSize.Height + 5)

            Using background As New SolidBrush(Color.FromArgb(220, 2, 18, 35))
                graphics.FillRectangle(background, box)
            End Using

            Using textBrush As New SolidBrush(LANMEVANHouseStyle.Gold)
                graphics.DrawString(readout, font, textBrush, box.Left + 6, box.Top + 2)
            End Using
        End Using
    End Sub

#End Region

End Class
