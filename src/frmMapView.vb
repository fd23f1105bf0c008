''' <summary>
''' A resizable secondary window that shows its own copy of a route plot, built from a source
''' RoutePlotPanel and then kept in step with it. The constructor copies the route data, zoom and
''' grayline state from the source and lays out three rows: a zoom bar with a trackbar, zoom readout
''' and Auto and Grayline checkboxes, then the map, then a footer with a heading and distance
''' readout and an exit button. The owner pushes later changes in through UpdateFromSource and the
''' Set...FromMain methods. While those run, _updatingFromMain is set so the control handlers update
''' the map without raising the ...ChangedByUser events. Changes made in this window raise those
''' events instead.
''' </summary>
Public Class frmMapView

    Inherits Form

	Private ReadOnly _mapPlot As RoutePlotPanel
	Private ReadOnly _trkZoom As TrackBar
	Private ReadOnly _lblZoomValue As Label
	Private ReadOnly _chkAutoZoom As CheckBox
	Private ReadOnly _chkGrayline As CheckBox
	Private ReadOnly _btnExit As Button
	Private ReadOnly _lblRouteReadout As Label
	''' <summary>
	''' True only while a FromMain or UpdateFromSource call is changing controls. The handlers check
	''' it so those changes are not echoed back to the owner as user events. It is always reset in a
	''' Finally block, so an exception cannot leave the events suppressed.
	''' </summary>
	Private _updatingFromMain As Boolean

	Public Event ZoomChangedByUser As EventHandler
	Public Event AutoZoomChangedByUser As EventHandler
	Public Event GraylineChangedByUser As EventHandler

	''' <summary>
	''' Can differ from the trackbar value divided by 10 when auto-zoom has applied an unrounded
	''' maximum zoom.
	''' </summary>
	Public ReadOnly Property ZoomFactor As Single
		Get
			Return _mapPlot.ZoomFactor
		End Get
	End Property

	Public ReadOnly Property AutoZoomEnabled As Boolean
		Get
			Return _chkAutoZoom.Checked
		End Get
	End Property

	Public ReadOnly Property GraylineEnabled As Boolean
		Get
			Return _chkGrayline.Checked
		End Get
	End Property

	''' <summary>
	''' The source plot is read only here; later changes to it reach this window only through
	''' UpdateFromSource.
	''' </summary>
	Public Sub New(sourcePlot As RoutePlotPanel, autoZoomEnabled As Boolean)
		If sourcePlot Is Nothing Then Throw New ArgumentNullException(NameOf(sourcePlot))

		Text = "DXCompass MapView"
		StartPosition = FormStartPosition.CenterScreen
		BackColor = LANMEVANHouseStyle.Navy
		ForeColor = Color.White
		Font = LANMEVANHouseStyle.CreateNormalFont(9.0F)
		KeyPreview = True
		FormBorderStyle = FormBorderStyle.Sizable
		MinimizeBox = True
		MaximizeBox = True
		ShowInTaskbar = True
		MinimumSize = New Size(760, 560)

		Dim sourceScreen As Screen = Screen.FromControl(sourcePlot)
		Dim workingArea As Rectangle = sourceScreen.WorkingArea
		' Sizes the window to the source screen's work area minus 120 px, clamped between the
		' minimum size and 1120x820. For example, a 1366x728 work area gives min(1120, 1246) =
		' 1120 by max(560, 608) = 608.
		Dim initialWidth As Integer = Math.Min(1120, Math.Max(760, workingArea.Width - 120))
		Dim initialHeight As Integer = Math.Min(820, Math.Max(560, workingArea.Height - 120))
		ClientSize = New Size(initialWidth, initialHeight)


		Dim root As New TableLayoutPanel()
		root.Dock = DockStyle.Fill
		root.BackColor = LANMEVANHouseStyle.Navy
		root.ColumnCount = 1
		root.RowCount = 3
		root.Padding = New Padding(12)
		With root
			' A fixed 58 px zoom bar, the map filling the remaining height, and a fixed 54 px
			' footer.
			.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0F))
			.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
			.RowStyles.Add(New RowStyle(SizeType.Absolute, 54.0F))
		End With
		Controls.Add(root)

		Dim zoomRow As New TableLayoutPanel()
		zoomRow.Dock = DockStyle.Fill
		zoomRow.ColumnCount = 5
		zoomRow.RowCount = 1
		zoomRow.BackColor = LANMEVANHouseStyle.PanelBlue
		zoomRow.Padding = New Padding(12, 5, 12, 5)
		zoomRow.Margin = New Padding(0, 0, 0, 8)
		With zoomRow
			.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 78.0F))
			.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
			.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 84.0F))
			.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 72.0F))
			.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92.0F))
		End With

		Dim lblZoom As New Label()
		lblZoom.Text = "Zoom"
		lblZoom.ForeColor = Color.White
		lblZoom.Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
		lblZoom.Dock = DockStyle.Fill
		lblZoom.TextAlign = ContentAlignment.MiddleLeft

		' The trackbar works in tenths, clamped to 10..50, that is 1.0x to 5.0x. A source zoom of
		' 2.34 rounds to 23 (2.30X), and a source zoom of 0.5 gives 5, which is clamped to 10, so
		' the copy opens at 1.0x.
		Dim initialZoomValue As Integer = CInt(Math.Round(sourcePlot.ZoomFactor * 10.0F))
		initialZoomValue = Math.Max(10, Math.Min(50, initialZoomValue))
		Dim trkZoom As New TrackBar()
		trkZoom.Dock = DockStyle.Fill
		trkZoom.Minimum = 10
		trkZoom.Maximum = 50
		trkZoom.Value = initialZoomValue
		trkZoom.TickFrequency = 1
		trkZoom.SmallChange = 1
		trkZoom.LargeChange = 5
		trkZoom.AutoSize = False
		trkZoom.Height = 36
		trkZoom.Margin = New Padding(4, 2, 4, 0)
		_trkZoom = trkZoom

		Dim lblZoomValue As New Label()
		lblZoomValue.Text = (initialZoomValue / 10.0F).ToString("0.00", Globalization.CultureInfo.InvariantCulture) & "X"
		lblZoomValue.ForeColor = LANMEVANHouseStyle.Gold
		lblZoomValue.Font = New Font("Consolas", 11.0F, FontStyle.Bold)
		lblZoomValue.Dock = DockStyle.Fill
		lblZoomValue.TextAlign = ContentAlignment.MiddleRight
		_lblZoomValue = lblZoomValue

		Dim chkAutoZoom As New CheckBox()
		chkAutoZoom.Text = "Auto"
		chkAutoZoom.ForeColor = Color.White
		chkAutoZoom.BackColor = Color.Transparent
		chkAutoZoom.Dock = DockStyle.Fill
		chkAutoZoom.TextAlign = ContentAlignment.MiddleLeft
		chkAutoZoom.CheckAlign = ContentAlignment.MiddleLeft
		chkAutoZoom.Font = LANMEVANHouseStyle.CreateLabelFont(9.0F)
		chkAutoZoom.Checked = autoZoomEnabled
		chkAutoZoom.AutoSize = False
		chkAutoZoom.Margin = New Padding(4, 0, 0, 0)
		_chkAutoZoom = chkAutoZoom

		Dim chkGrayline As New CheckBox()
		chkGrayline.Text = "Grayline"
		chkGrayline.ForeColor = Color.White
		chkGrayline.BackColor = Color.Transparent
		chkGrayline.Dock = DockStyle.Fill
		chkGrayline.TextAlign = ContentAlignment.MiddleLeft
		chkGrayline.CheckAlign = ContentAlignment.MiddleLeft
		chkGrayline.Font = LANMEVANHouseStyle.CreateLabelFont(9.0F)
		chkGrayline.Checked = sourcePlot.ShowGrayline
		chkGrayline.AutoSize = False
		chkGrayline.Margin = New Padding(4, 0, 0, 0)
		_chkGrayline = chkGrayline

		' Manual zoom is locked while auto-zoom drives the trackbar; AutoZoomCheckedChanged keeps
		' this in step later.
		trkZoom.Enabled = Not autoZoomEnabled

		zoomRow.Controls.Add(lblZoom, 0, 0)
		zoomRow.Controls.Add(trkZoom, 1, 0)
		zoomRow.Controls.Add(lblZoomValue, 2, 0)
		zoomRow.Controls.Add(chkAutoZoom, 3, 0)
		zoomRow.Controls.Add(chkGrayline, 4, 0)
		root.Controls.Add(zoomRow, 0, 0)

		Dim mapPlot As New RoutePlotPanel()
		mapPlot.Dock = DockStyle.Fill
		mapPlot.Margin = New Padding(0)
		mapPlot.OriginCoordinate = sourcePlot.OriginCoordinate
		mapPlot.DestinationCoordinate = sourcePlot.DestinationCoordinate
		mapPlot.OriginLabel = sourcePlot.OriginLabel
		mapPlot.DestinationLabel = sourcePlot.DestinationLabel
		mapPlot.ShortPathHeading = sourcePlot.ShortPathHeading
		mapPlot.DistanceMiles = sourcePlot.DistanceMiles
		mapPlot.DistanceKilometers = sourcePlot.DistanceKilometers
		mapPlot.DistanceUnits = sourcePlot.DistanceUnits
		' The copy starts at the rounded and clamped trackbar zoom rather than the source's exact
		' zoom, so the map and the zoom label agree.
		mapPlot.ZoomFactor = initialZoomValue / 10.0F
		' The copied plot's own readouts are turned off because the zoom bar and the footer label
		' show the same values.
		mapPlot.ShowRouteReadout = False
		mapPlot.ShowZoomReadout = False
		mapPlot.ShowGrayline = sourcePlot.ShowGrayline
		_mapPlot = mapPlot
		' When the source has no active profile, the copy keeps whatever profile the new panel
		' starts with.
		If sourcePlot.ActiveMapProfile IsNot Nothing Then
			_mapPlot.ApplyMapProfile(sourcePlot.ActiveMapProfile)
		End If
		root.Controls.Add(mapPlot, 0, 1)

		Dim footer As New TableLayoutPanel()
		footer.Dock = DockStyle.Fill
		footer.ColumnCount = 3
		footer.RowCount = 1
		footer.Margin = New Padding(0, 8, 0, 0)
		With footer
			.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
			.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 210.0F))
			.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
		End With

		Dim routeDistanceText As String
		' The units text is matched case-insensitively against three spellings; any other value,
		' including Nothing, shows miles. UpdateRouteReadout repeats this test, so the two must
		' stay in step.
		If String.Equals(sourcePlot.DistanceUnits, "Kilometers", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(sourcePlot.DistanceUnits, "Kilometres", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(sourcePlot.DistanceUnits, "km", StringComparison.OrdinalIgnoreCase) Then
			routeDistanceText = sourcePlot.DistanceKilometers.ToString("N0", Globalization.CultureInfo.CurrentCulture) & " km"
		Else
			routeDistanceText = sourcePlot.DistanceMiles.ToString("N0", Globalization.CultureInfo.CurrentCulture) & " mi"
		End If

		Dim lblRouteReadout As New Label()
		' The heading has no decimals and uses the invariant culture, while the distance uses the
		' current culture's grouping. For example, 47.6° and 5432.1 km show as "48° T   5,432 km"
		' under en-US.
		lblRouteReadout.Text = sourcePlot.ShortPathHeading.ToString("F0", Globalization.CultureInfo.InvariantCulture) & "° T   " & routeDistanceText
		lblRouteReadout.ForeColor = LANMEVANHouseStyle.Gold
		lblRouteReadout.Font = New Font("Consolas", 11.0F, FontStyle.Bold)
		lblRouteReadout.Dock = DockStyle.Fill
		lblRouteReadout.TextAlign = ContentAlignment.MiddleLeft
		lblRouteReadout.Margin = New Padding(8, 0, 0, 0)
		_lblRouteReadout = lblRouteReadout

		Dim btnExit As New Button()
		btnExit.Text = "Exit MapView"
		btnExit.Dock = DockStyle.Fill
		btnExit.Margin = New Padding(0)
		btnExit.MinimumSize = New Size(190, 38)
		_btnExit = btnExit
		LANMEVANHouseStyle.StyleButton(_btnExit)

		footer.Controls.Add(_lblRouteReadout, 0, 0)
		footer.Controls.Add(_btnExit, 1, 0)
		root.Controls.Add(footer, 0, 2)
		' Escape closes the window both through CancelButton and through the KeyPreview handler.
		CancelButton = _btnExit

		' Handlers are attached only after every initial value is set, so setting the trackbar and
		' checkboxes above raises no change events.
		AddHandler _trkZoom.ValueChanged, AddressOf ZoomChanged
		AddHandler _chkAutoZoom.CheckedChanged, AddressOf AutoZoomCheckedChanged
		AddHandler _chkGrayline.CheckedChanged, AddressOf GraylineCheckedChanged
		AddHandler _btnExit.Click, AddressOf ExitClicked
		AddHandler KeyDown, AddressOf MapViewKeyDown
		AddHandler Shown, AddressOf MapViewShown
		AddHandler _mapPlot.Resize, AddressOf MapPlotResized
	End Sub

	''' <summary>
	''' Auto-zoom is first applied once the window is shown and laid out, not in the constructor.
	''' </summary>
	Private Sub MapViewShown(sender As Object, e As EventArgs)
		If _chkAutoZoom.Checked Then ApplyAutomaticZoom()
	End Sub

	Private Sub MapPlotResized(sender As Object, e As EventArgs)
		' The Visible check skips resizes that happen during layout before the window is shown.
		If _chkAutoZoom.Checked AndAlso Visible Then ApplyAutomaticZoom()
	End Sub

	Private Sub AutoZoomCheckedChanged(sender As Object, e As EventArgs)
		_trkZoom.Enabled = Not _chkAutoZoom.Checked
		If _chkAutoZoom.Checked Then ApplyAutomaticZoom()
		If Not _updatingFromMain Then RaiseEvent AutoZoomChangedByUser(Me, EventArgs.Empty)
	End Sub

	''' <summary>
	''' Mirrors the checkbox onto the map, then reports the change only if the user made it.
	''' </summary>
	Private Sub GraylineCheckedChanged(sender As Object, e As EventArgs)
		_mapPlot.ShowGrayline = _chkGrayline.Checked
		If Not _updatingFromMain Then RaiseEvent GraylineChangedByUser(Me, EventArgs.Empty)
	End Sub

	''' <summary>
	''' Leaves the zoom unchanged when there is no destination or the distance is zero or negative.
	''' If the rounded trackbar value changes, setting it fires ZoomChanged, which applies value/10
	''' and raises ZoomChangedByUser unless a FromMain call is running. If the value is already
	''' there, the exact maximum is applied instead. For example, a maximum of 2.34 gives 23: from
	''' another value the map gets 2.30, but when already at 23 the map gets 2.34 and the label
	''' shows "2.34X".
	''' </summary>
	Private Sub ApplyAutomaticZoom()
		If Not _chkAutoZoom.Checked Then Return
		If _mapPlot.DestinationCoordinate Is Nothing Then Return
		If _mapPlot.DistanceMiles <= 0.0 Then Return
		Dim maxZoom As Single = _mapPlot.CalculateMaximumSafeZoom()
		Dim trackValue As Integer = CInt(Math.Round(maxZoom * 10.0F))
		trackValue = Math.Max(_trkZoom.Minimum, Math.Min(_trkZoom.Maximum, trackValue))
		If _trkZoom.Value <> trackValue Then
			_trkZoom.Value = trackValue
		Else
			_mapPlot.ZoomFactor = maxZoom
			_lblZoomValue.Text = maxZoom.ToString("0.00", Globalization.CultureInfo.InvariantCulture) & "X"
		End If
	End Sub

	''' <summary>
	''' Single path from the trackbar value to the map zoom and the label, used by the user, by
	''' auto-zoom and by SetZoomFromMain.
	''' </summary>
	Private Sub ZoomChanged(sender As Object, e As EventArgs)
		Dim zoomValue As Single = _trkZoom.Value / 10.0F
		_mapPlot.ZoomFactor = zoomValue
		_lblZoomValue.Text = zoomValue.ToString("0.00", Globalization.CultureInfo.InvariantCulture) & "X"
		If Not _updatingFromMain Then RaiseEvent ZoomChangedByUser(Me, EventArgs.Empty)
	End Sub

	Private Sub ExitClicked(sender As Object, e As EventArgs)
		Close()
	End Sub

	Private Sub MapViewKeyDown(sender As Object, e As KeyEventArgs)
		If e.KeyCode = Keys.Escape Then
			' Keeps the Escape key from also reaching the focused control after the form has
			' handled it through KeyPreview.
			e.SuppressKeyPress = True
			Close()
		End If
	End Sub

	''' <summary>
	''' A Nothing source is ignored. Route fields and grayline are copied, but zoom and auto-zoom
	''' are not; they stay with this window and the Set...FromMain methods. After copying, the
	''' readout is rebuilt and the map is either auto-zoomed or repainted.
	''' </summary>
	Public Sub UpdateFromSource(sourcePlot As RoutePlotPanel)
		If sourcePlot Is Nothing Then Return
		_mapPlot.OriginCoordinate = sourcePlot.OriginCoordinate
		_mapPlot.DestinationCoordinate = sourcePlot.DestinationCoordinate
		_mapPlot.OriginLabel = sourcePlot.OriginLabel
		_mapPlot.DestinationLabel = sourcePlot.DestinationLabel
		_mapPlot.ShortPathHeading = sourcePlot.ShortPathHeading
		_mapPlot.DistanceMiles = sourcePlot.DistanceMiles
		_mapPlot.DistanceKilometers = sourcePlot.DistanceKilometers
		_mapPlot.DistanceUnits = sourcePlot.DistanceUnits
		' Set directly so the map is correct even when the checkbox already matches and no
		' CheckedChanged fires.
		_mapPlot.ShowGrayline = sourcePlot.ShowGrayline
		_updatingFromMain = True
		Try
			If _chkGrayline.Checked <> sourcePlot.ShowGrayline Then _chkGrayline.Checked = sourcePlot.ShowGrayline
		Finally
			_updatingFromMain = False
		End Try
		If sourcePlot.ActiveMapProfile IsNot Nothing Then
			_mapPlot.ApplyMapProfile(sourcePlot.ActiveMapProfile)
		End If
		UpdateRouteReadout()
		If _chkAutoZoom.Checked Then
			ApplyAutomaticZoom()
		Else
			_mapPlot.Invalidate()
		End If
	End Sub

	''' <summary>
	''' Uses the same tenths rounding and clamping; for example, 7.2 gives 72, which is clamped to
	''' 50 (5.00X). The Else branch covers a trackbar already at that value, where ValueChanged
	''' would not fire. The value is applied even while auto-zoom has the trackbar disabled.
	''' </summary>
	Public Sub SetZoomFromMain(zoom As Single)
		Dim trackValue As Integer = CInt(Math.Round(zoom * 10.0F))
		trackValue = Math.Max(_trkZoom.Minimum, Math.Min(_trkZoom.Maximum, trackValue))
		_updatingFromMain = True
		Try
			If _trkZoom.Value <> trackValue Then
				_trkZoom.Value = trackValue
			Else
				_mapPlot.ZoomFactor = trackValue / 10.0F
				_lblZoomValue.Text = (trackValue / 10.0F).ToString("0.00", Globalization.CultureInfo.InvariantCulture) & "X"
			End If
		Finally
			_updatingFromMain = False
		End Try
	End Sub

	''' <summary>
	''' Checking the box runs AutoZoomCheckedChanged, which applies auto-zoom. Any trackbar move
	''' that results also happens with the flag set, so neither event is raised.
	''' </summary>
	Public Sub SetAutoZoomFromMain(enabled As Boolean)
		_updatingFromMain = True
		Try
			If _chkAutoZoom.Checked <> enabled Then _chkAutoZoom.Checked = enabled
		Finally
			_updatingFromMain = False
		End Try
	End Sub

	Public Sub SetGraylineFromMain(enabled As Boolean)
		_updatingFromMain = True
		Try
			' The Else branch updates the map when the checkbox already matches, since no
			' CheckedChanged fires then.
			If _chkGrayline.Checked <> enabled Then
				_chkGrayline.Checked = enabled
			Else
				_mapPlot.ShowGrayline = enabled
			End If
		Finally
			_updatingFromMain = False
		End Try
	End Sub

	''' <summary>
	''' Forwards the caller's UTC time to the map copy.
	''' </summary>
	Public Sub RefreshGrayline(utcNow As Date)
		_mapPlot.RefreshGrayline(utcNow)
	End Sub

	''' <summary>
	''' Same formatting as the constructor, but it reads the values already copied into the map
	''' panel.
	''' </summary>
	Private Sub UpdateRouteReadout()
		Dim routeDistanceText As String
		If String.Equals(_mapPlot.DistanceUnits, "Kilometers", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(_mapPlot.DistanceUnits, "Kilometres", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(_mapPlot.DistanceUnits, "km", StringComparison.OrdinalIgnoreCase) Then
			routeDistanceText = _mapPlot.DistanceKilometers.ToString("N0", Globalization.CultureInfo.CurrentCulture) & " km"
		Else
			routeDistanceText = _mapPlot.DistanceMiles.ToString("N0", Globalization.CultureInfo.CurrentCulture) & " mi"
		End If
		_lblRouteReadout.Text = _mapPlot.ShortPathHeading.ToString("F0", Globalization.CultureInfo.InvariantCulture) & "° T   " & routeDistanceText
	End Sub
End Class
