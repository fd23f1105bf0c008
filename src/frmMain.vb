' Builds and runs the main window of a beam-heading tool. It lays out its panels in code, reads
' station, display and map settings from an INI file beside the program, and loads a DXCC entity
' list. From these it computes short-path and long-path headings and the distance from the home
' point to a chosen destination. A destination is the selected entity's reference point or, once a
' callsign is entered, the location a QRZ lookup returns, and that lookup may also reselect the
' matching entity. The shared fields for the active destination coordinate, name and UTC offset
' feed CalculateAndDisplay, the route plot and the clock refresh that runs once a second. A
' separate map window mirrors the route plot, zoom, auto-zoom and grayline changes pass both ways
' between the two windows, and settings are written back by editing the INI file line by line.
Imports System.Globalization
Imports System.IO

Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Entity list loaded from the country file. The entity combo is bound to this same list
    ''' instance, so the list is cleared and refilled rather than replaced.
    ''' </summary>
    Private ReadOnly _entities As New List(Of DxccEntity)()
    Private _settings As AppSettings
    ''' <summary>
    ''' Home point used for every calculation. It is set from the configured grid center and then
    ''' overwritten by the active map profile's center when a profile applies.
    ''' </summary>
    Private _homeCoordinate As GeoCoordinate
    Private _selectedEntity As DxccEntity
    Private _configurationPath As String
    Private _countryFilePath As String
    ''' <summary>
    ''' Entity name from the Display section that is selected at startup, compared with entity names
    ''' without regard to case.
    ''' </summary>
    Private _startupEntityName As String
    Private _qrzService As QrzLookupService
    ''' <summary>
    ''' Last successful QRZ lookup. While it is set, its zones and grid take priority over the
    ''' entity's in the destination fields. It is cleared when an entity is picked by hand or a new
    ''' callsign is processed.
    ''' </summary>
    Private _qrzResult As QrzLookupResult
    ''' <summary>
    ''' Destination actually used for headings, distance and DX time: either the selected entity's
    ''' reference point or the QRZ coordinates. Nothing means there is no destination, and
    ''' CalculateAndDisplay then does nothing.
    ''' </summary>
    Private _activeDestinationCoordinate As GeoCoordinate
    Private _activeDestinationName As String
    ''' <summary>
    ''' Offset in hours for the DX clock. It comes from QRZ when the lookup reports one, otherwise
    ''' from the entity, and is Nothing when no destination is active.
    ''' </summary>
    Private _activeUtcOffsetHours As Double?
    ''' <summary>
    ''' Callsign last sent for lookup, kept so that leaving the callsign box does not repeat a
    ''' lookup for unchanged text.
    ''' </summary>
    Private _lastProcessedCallsign As String
    ''' <summary>
    ''' Raised while code changes the entity combo itself, so EntitySelectionChanged does not clear
    ''' the callsign and lookup result that the change is meant to keep.
    ''' </summary>
    Private _suppressEntitySelection As Boolean
    Private ReadOnly _mapProfiles As New List(Of MapProfile)()
    Private _activeMapProfile As MapProfile
    ''' <summary>
    ''' At most one map window is kept. The field is set to Nothing when that window closes, so the
    ''' next click builds a new one.
    ''' </summary>
    Private _mapView As frmMapView
    Private cboEntity As ComboBox
    Private txtDxCallsign As TextBox

    Private txtHomeGrid As TextBox
    Private txtHomeLatitude As TextBox
    Private txtHomeLongitude As TextBox

    Private txtPrefix As TextBox
    Private txtContinent As TextBox
    Private txtCqZone As TextBox
    Private txtItuZone As TextBox
    Private txtUtcOffset As TextBox
    Private txtDxLatitude As TextBox
    Private txtDxLongitude As TextBox

    Private txtLocalTime As TextBox
    Private txtUtcTime As TextBox
    Private txtDxTime As TextBox
    Private txtResolvedGrid As TextBox
    Private lblLocalDetail As Label
    Private lblUtcDetail As Label
    Private lblDxDetail As Label

    Private lblShortHeading As Label
    Private lblLongHeading As Label
    Private lblDistancePrimary As Label
    Private lblDistanceSecondary As Label
    Private lblStatus As Label
    Private lblEntityCount As Label
    Private lblLastLoaded As Label
    Private lblStationCallsign As Label
    Private routePlot As RoutePlotPanel
    Private trkZoom As TrackBar
    Private lblZoomValue As Label
    Private chkAutoZoom As CheckBox
    Private chkGrayline As CheckBox
    Private btnMapView As Button
    Private btnCopy As Button
    Private btnSettings As Button
    Private btnCreateMap As Button
    Private btnExit As Button

    Public Sub New()
        InitializeComponent()
        ' Every control is built in code after the designer setup, so all of them exist before
        ' Load fills them from configuration.
        BuildInterface()

    End Sub

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' Loading must finish before the timer starts. If it throws, the clocks never tick and
            ' the window keeps its placeholder values.
            LoadConfigurationAndData()
            ' One tick per 1000 ms refreshes the clocks and the grayline on both the main plot and
            ' the map window.
            clockTimer.Interval = 1000
            clockTimer.Start()
            ' Fills the clocks at once instead of waiting a second for the first tick.
            UpdateTimeDisplays()
        Catch ex As Exception
            ' Startup failures, such as a home grid that cannot be resolved, are reported in the
            ' status bar and in a message box instead of ending the program.
            SetStatus("Startup failed: " & ex.Message, Color.Red)
            MessageBox.Show(ex.Message, "DXCompass Startup Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub BuildInterface()
        SuspendLayout()

        ' The window is sized to the working area of the screen it opens on, kept within set
        ' bounds.
        Dim workingArea As Rectangle = Screen.FromControl(Me).WorkingArea
        ' Width stays between 1100 and 1280 pixels. On a 1920-pixel working area, Max(1100, 1896)
        ' = 1896, which is capped to 1280; on a 1024-pixel area the floor gives 1100.
        Dim clientWidth As Integer = Math.Min(1280, Math.Max(1100, workingArea.Width - 24))
        ' Height stays between 674 and 700 pixels. A 1040-pixel working area gives Min(700, 1016)
        ' = 700, and a 690-pixel area gives Max(674, 666) = 674.
        Dim clientHeight As Integer = Math.Min(700, Math.Max(674, workingArea.Height - 24))

        ClientSize = New Size(clientWidth, clientHeight)
        ' Keeps the window from growing past the working area of that screen.
        MaximumSize = New Size(workingArea.Width, workingArea.Height)

        BackColor = LANMEVANHouseStyle.Navy
        ForeColor = Color.White
        Font = LANMEVANHouseStyle.CreateNormalFont(9.0F)
        Padding = New Padding(10)

        Dim root As New TableLayoutPanel()
        ' Laid out only once the window has its size, so the fields keep the widths set below.
        root.SuspendLayout()
        root.Dock = DockStyle.Fill
        root.BackColor = LANMEVANHouseStyle.Navy
        ' The three percentage columns add up to 100. The five set-height rows add up to 700
        ' pixels: header, two panel rows, operator buttons and status bar.
        root.ColumnCount = 3
        root.RowCount = 5
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 28.5F))
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 42.0F))
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 29.5F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 84.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 260.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 238.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 84.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        Controls.Add(root)

        Dim header As Control = BuildHeader()
        root.Controls.Add(header, 0, 0)
        root.SetColumnSpan(header, 3)

        Dim homeGroup As GroupBox = BuildHomeGroup()
        Dim destinationGroup As GroupBox = BuildDestinationGroup()
        Dim headingGroup As GroupBox = BuildHeadingGroup()
        Dim timeGroup As GroupBox = BuildTimeGroup()
        Dim dxInfoGroup As GroupBox = BuildDxInfoGroup()
        Dim controlsGroup As GroupBox = BuildControlsGroup()
        Dim statusPanel As Panel = BuildStatusPanel()

        root.Controls.Add(homeGroup, 0, 1)
        root.Controls.Add(destinationGroup, 1, 1)
        root.Controls.Add(dxInfoGroup, 2, 1)
        ' The DX information group spans both panel rows, which gives its route plot the combined
        ' 260 + 238 = 498 pixels of row height.
        root.SetRowSpan(dxInfoGroup, 2)

        root.Controls.Add(timeGroup, 0, 2)
        root.Controls.Add(headingGroup, 1, 2)

        root.Controls.Add(controlsGroup, 0, 3)
        root.SetColumnSpan(controlsGroup, 3)
        root.Controls.Add(statusPanel, 0, 4)
        root.SetColumnSpan(statusPanel, 3)

        root.ResumeLayout(False)
        ResumeLayout(True)
    End Sub

    Private Function BuildHeader() As Control
        Dim header As New Panel()
        header.Dock = DockStyle.Fill
        header.BackColor = LANMEVANHouseStyle.Navy

        Dim titleLabel As New Label()
        titleLabel.Text = "DXCompass"
        titleLabel.ForeColor = LANMEVANHouseStyle.Gold
        titleLabel.Font = New Font("Segoe UI", 26.0F, FontStyle.Bold)
        titleLabel.AutoSize = True
        titleLabel.Location = New Point(20, 0)

        Dim subLabel As New Label()
        subLabel.Text = "Beam Heading and Station Time Utility"
        subLabel.ForeColor = Color.White
        subLabel.Font = New Font("Segoe UI", 11.5F, FontStyle.Regular)
        subLabel.AutoSize = True
        subLabel.Location = New Point(24, 48)

        lblStationCallsign = New Label()
        lblStationCallsign.Text = "LANMEVAN"
        lblStationCallsign.ForeColor = LANMEVANHouseStyle.Gold
        lblStationCallsign.Font = New Font("Segoe UI", 14.0F, FontStyle.Bold)
        lblStationCallsign.AutoSize = True
        ' Anchored top-right so the label moves with the header's right edge when the window is
        ' resized.
        lblStationCallsign.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ' Starting position before the first resize: 150 pixels in from the client width, but
        ' never less than 900 pixels from the left.
        lblStationCallsign.Location = New Point(
            Math.Max(900, ClientSize.Width - 150),
            18)

        header.Controls.Add(titleLabel)
        header.Controls.Add(subLabel)
        header.Controls.Add(lblStationCallsign)

        ' The label's width depends on its text, which is set later from configuration. Each
        ' resize therefore recomputes its left edge to keep 22 pixels between it and the header's
        ' right edge.
        AddHandler header.Resize, Sub()
                                      lblStationCallsign.Left = header.ClientSize.Width - lblStationCallsign.Width - 22
                                  End Sub

        Return header
    End Function

    Private Function BuildHomeGroup() As GroupBox
        Dim group As GroupBox = CreateGroup("STATION (HOME)")

        Dim table As New TableLayoutPanel()
        ' Laid out only once the group has its cell, so the fields keep the widths set below.
        group.SuspendLayout()
        table.SuspendLayout()
        table.Dock = DockStyle.Fill
        table.ColumnCount = 2
        ' Three 58-pixel rows hold the grid, latitude and longitude, and the fourth row takes the
        ' remaining height for the note.
        table.RowCount = 4
        table.Padding = New Padding(12, 10, 12, 8)
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 108.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 58.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        ' AddFieldRow returns a styled read-only box with stretching anchors. The left anchor and
        ' set width applied after it stop the box from stretching.
        txtHomeGrid = AddFieldRow(table, 0, "Home Grid:", True)
        txtHomeGrid.Font = New Font("Segoe UI", 12.0F, FontStyle.Bold)
        txtHomeGrid.Anchor = AnchorStyles.Left
        txtHomeGrid.Width = 150
        txtHomeLatitude = AddFieldRow(table, 1, "Latitude:", True)
        txtHomeLatitude.Anchor = AnchorStyles.Left
        txtHomeLatitude.Width = 145
        txtHomeLongitude = AddFieldRow(table, 2, "Longitude:", True)
        txtHomeLongitude.Anchor = AnchorStyles.Left
        txtHomeLongitude.Width = 145
        Dim note As New Label()
        note.Text = "Grid center used for calculations."
        note.ForeColor = Color.LightSteelBlue
        note.Font = New Font("Segoe UI", 9.5F, FontStyle.Italic)
        note.AutoSize = False
        note.Dock = DockStyle.Fill
        note.TextAlign = ContentAlignment.TopLeft
        note.Padding = New Padding(3, 8, 0, 0)
        table.Controls.Add(note, 0, 3)
        table.SetColumnSpan(note, 2)

        group.Controls.Add(table)
        table.ResumeLayout(False)
        group.ResumeLayout(False)
        Return group
    End Function

    Private Function BuildDestinationGroup() As GroupBox
        Dim group As GroupBox = CreateGroup("DXCC DESTINATION")

        Dim table As New TableLayoutPanel()
        ' Laid out only once the group has its cell, so the fields keep the widths set below.
        group.SuspendLayout()
        table.SuspendLayout()
        table.Dock = DockStyle.Fill
        ' Six columns: a caption column, a wide value column, then two 72-pixel columns and an
        ' 86-pixel column for short paired fields. The last column takes the rest.
        table.ColumnCount = 6
        table.RowCount = 4
        table.Padding = New Padding(12, 10, 12, 8)
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 115.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 175.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 72.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 72.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 86.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' Four equal 53-pixel rows: entity; callsign with UTC offset; prefix with both zones;
        ' continent with resolved grid.
        For i As Integer = 0 To 3
            table.RowStyles.Add(New RowStyle(SizeType.Absolute, 53.0F))
        Next

        AddPlainLabel(table, "DXCC Entity:", 0, 0)

        cboEntity = New ComboBox()
        cboEntity.Anchor = AnchorStyles.Left
        cboEntity.Margin = New Padding(3, 0, 3, 0)
        ' The DropDown style lets the user type an entity name, and autocomplete suggests names
        ' from the bound list items.
        cboEntity.DropDownStyle = ComboBoxStyle.DropDown
        cboEntity.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        cboEntity.AutoCompleteSource = AutoCompleteSource.ListItems
        cboEntity.BackColor = Color.White
        cboEntity.ForeColor = Color.Black
        cboEntity.Font = New Font("Segoe UI", 12.0F, FontStyle.Bold)
        cboEntity.IntegralHeight = False
        cboEntity.DropDownHeight = 280
        ' This width is only a starting value. SizeEntityComboToLongestName replaces it once the
        ' entities are loaded.
        cboEntity.Width = 295
        table.Controls.Add(cboEntity, 1, 0)
        ' Spans the remaining five columns so a long entity name is not held to the 175-pixel
        ' second column.
        table.SetColumnSpan(cboEntity, 5)

        AddPlainLabel(table, "DX Callsign:", 0, 1)

        txtDxCallsign = New TextBox()
        txtDxCallsign.Anchor = AnchorStyles.Left
        txtDxCallsign.Margin = New Padding(3, 0, 3, 0)
        ' Typed letters appear in upper case as they are entered.
        txtDxCallsign.CharacterCasing = CharacterCasing.Upper
        txtDxCallsign.Width = 174
        LANMEVANHouseStyle.StyleInputField(txtDxCallsign)
        table.Controls.Add(txtDxCallsign, 1, 1)

        AddPlainLabel(table, "UTC Offset:", 2, 1)
        ' AddPlainLabel does not return its label. The label just placed at column 2, row 1 is
        ' fetched back from the table so it can span two columns.
        table.SetColumnSpan(table.GetControlFromPosition(2, 1), 2)
        txtUtcOffset = New TextBox()
        txtUtcOffset.Anchor = AnchorStyles.Left
        txtUtcOffset.Margin = New Padding(3, 0, 3, 0)
        txtUtcOffset.ReadOnly = True
        txtUtcOffset.Width = 92
        LANMEVANHouseStyle.StyleReadOnlyField(txtUtcOffset, True)
        table.Controls.Add(txtUtcOffset, 4, 1)
        table.SetColumnSpan(txtUtcOffset, 2)

        AddPlainLabel(table, "Primary Prefix:", 0, 2)

        txtPrefix = New TextBox()
        txtPrefix.Anchor = AnchorStyles.Left
        txtPrefix.Margin = New Padding(3, 0, 3, 0)
        txtPrefix.ReadOnly = True
        txtPrefix.Width = 78
        LANMEVANHouseStyle.StyleReadOnlyField(txtPrefix, True)
        table.Controls.Add(txtPrefix, 1, 2)

        AddPlainLabel(table, "CQ Zone:", 2, 2)

        txtCqZone = New TextBox()
        txtCqZone.Anchor = AnchorStyles.Left
        txtCqZone.Margin = New Padding(3, 0, 3, 0)
        txtCqZone.ReadOnly = True
        txtCqZone.Width = 42
        LANMEVANHouseStyle.StyleReadOnlyField(txtCqZone, True)
        table.Controls.Add(txtCqZone, 3, 2)

        AddPlainLabel(table, "ITU Zone:", 4, 2)

        txtItuZone = New TextBox()
        txtItuZone.Anchor = AnchorStyles.Left
        txtItuZone.Margin = New Padding(3, 0, 3, 0)
        txtItuZone.ReadOnly = True
        txtItuZone.Width = 42
        LANMEVANHouseStyle.StyleReadOnlyField(txtItuZone, True)
        table.Controls.Add(txtItuZone, 5, 2)

        AddPlainLabel(table, "Continent:", 0, 3)

        txtContinent = New TextBox()
        txtContinent.Anchor = AnchorStyles.Left
        txtContinent.Margin = New Padding(3, 0, 3, 0)
        txtContinent.ReadOnly = True
        txtContinent.Width = 145
        LANMEVANHouseStyle.StyleReadOnlyField(txtContinent, True)
        table.Controls.Add(txtContinent, 1, 3)

        AddPlainLabel(table, "Resolved Grid:", 2, 3)
        table.SetColumnSpan(table.GetControlFromPosition(2, 3), 2)
        txtResolvedGrid = New TextBox()
        txtResolvedGrid.Anchor = AnchorStyles.Left
        txtResolvedGrid.Margin = New Padding(3, 0, 3, 0)
        txtResolvedGrid.ReadOnly = True
        txtResolvedGrid.Width = 92
        LANMEVANHouseStyle.StyleReadOnlyField(txtResolvedGrid, True)
        table.Controls.Add(txtResolvedGrid, 4, 3)
        table.SetColumnSpan(txtResolvedGrid, 2)

        ' Any entity change recalculates everything. The callsign box starts a lookup when Enter
        ' is pressed, or when the box loses focus with changed text.
        AddHandler cboEntity.SelectedIndexChanged, AddressOf EntitySelectionChanged
        AddHandler txtDxCallsign.KeyDown, AddressOf DxCallsignKeyDown
        AddHandler txtDxCallsign.Leave, AddressOf DxCallsignLeave

        group.Controls.Add(table)
        table.ResumeLayout(False)
        group.ResumeLayout(False)
        Return group
    End Function

    Private Function BuildHeadingGroup() As GroupBox
        Dim group As GroupBox = CreateGroup("BEAM HEADING")

        Dim table As New TableLayoutPanel()
        table.Dock = DockStyle.Fill
        table.BackColor = Color.Black
        table.Padding = New Padding(10, 10, 10, 10)
        table.ColumnCount = 3
        table.RowCount = 2
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 34.0F))
        ' A 38-pixel caption row sits over a value row that takes the rest of the height.
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        table.Controls.Add(CreateHeadingCaption("SHORT PATH"), 0, 0)
        table.Controls.Add(CreateHeadingCaption("LONG PATH"), 1, 0)
        table.Controls.Add(CreateHeadingCaption("DISTANCE"), 2, 0)
        ' Placeholder shown until a destination exists. ClearDestinationFields restores the same
        ' text.
        lblShortHeading = CreateHeadingValue("---° T")
        lblLongHeading = CreateHeadingValue("---° T")
        table.Controls.Add(lblShortHeading, 0, 1)
        table.Controls.Add(lblLongHeading, 1, 1)
        Dim distanceTable As New TableLayoutPanel()
        distanceTable.Dock = DockStyle.Fill
        distanceTable.BackColor = Color.Black
        distanceTable.ColumnCount = 1
        distanceTable.RowCount = 2
        distanceTable.Margin = New Padding(0)
        ' The distance cell is split 62/38, so the primary unit sits large above the smaller
        ' secondary unit.
        distanceTable.RowStyles.Add(New RowStyle(SizeType.Percent, 62.0F))
        distanceTable.RowStyles.Add(New RowStyle(SizeType.Percent, 38.0F))

        lblDistancePrimary = New Label()
        lblDistancePrimary.Text = "--- mi"
        lblDistancePrimary.ForeColor = Color.White
        lblDistancePrimary.Font = New Font("Consolas", 22.0F, FontStyle.Regular)
        lblDistancePrimary.AutoSize = False
        lblDistancePrimary.Dock = DockStyle.Fill
        lblDistancePrimary.TextAlign = ContentAlignment.BottomCenter
        lblDistancePrimary.Margin = New Padding(0)

        lblDistanceSecondary = New Label()
        lblDistanceSecondary.Text = "--- km"
        lblDistanceSecondary.ForeColor = LANMEVANHouseStyle.Gold
        lblDistanceSecondary.Font = New Font("Consolas", 12.0F, FontStyle.Regular)
        lblDistanceSecondary.AutoSize = False
        lblDistanceSecondary.Dock = DockStyle.Fill
        lblDistanceSecondary.TextAlign = ContentAlignment.TopCenter
        lblDistanceSecondary.Margin = New Padding(0)

        distanceTable.Controls.Add(lblDistancePrimary, 0, 0)
        distanceTable.Controls.Add(lblDistanceSecondary, 0, 1)
        table.Controls.Add(distanceTable, 2, 1)

        group.Controls.Add(table)
        Return group
    End Function

    Private Function BuildTimeGroup() As GroupBox
        Dim group As GroupBox = CreateGroup("STATION TIMES")

        Dim table As New TableLayoutPanel()
        table.Dock = DockStyle.Fill
        table.ColumnCount = 3
        table.RowCount = 4
        table.Padding = New Padding(12, 8, 12, 6)
        ' Caption and time columns have set widths, and the detail label column takes the rest.
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 132.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 118.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' Three clock rows at 29 percent each, plus a 13 percent row for the footnote.
        table.RowStyles.Add(New RowStyle(SizeType.Percent, 29.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Percent, 29.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Percent, 29.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Percent, 13.0F))

        ' The detail label field is passed ByRef, so AddClockRow assigns the label it creates
        ' straight into that field.
        txtLocalTime = AddClockRow(table, 0, "Local Time:", lblLocalDetail)
        ' Setting the anchor clears the Fill docking applied inside AddClockRow, so the 108-pixel
        ' width takes effect.
        txtLocalTime.Width = 108
        txtLocalTime.Anchor = AnchorStyles.Left
        txtUtcTime = AddClockRow(table, 1, "UTC:", lblUtcDetail)
        txtUtcTime.Width = 108
        txtUtcTime.Anchor = AnchorStyles.Left
        txtDxTime = AddClockRow(table, 2, "DX Local Time:*", lblDxDetail)
        txtDxTime.Width = 108
        txtDxTime.Anchor = AnchorStyles.Left
        txtDxTime.ForeColor = LANMEVANHouseStyle.Gold

        Dim note As New Label()
        note.Text = "* Estimated from the entity reference UTC offset."
        note.ForeColor = Color.LightSteelBlue
        note.Font = New Font("Segoe UI", 9.5F, FontStyle.Italic)
        note.Dock = DockStyle.Fill
        note.TextAlign = ContentAlignment.MiddleLeft
        table.Controls.Add(note, 0, 3)
        table.SetColumnSpan(note, 3)

        group.Controls.Add(table)
        Return group
    End Function

    Private Function BuildDxInfoGroup() As GroupBox
        Dim group As GroupBox = CreateGroup("DX INFORMATION")

        Dim table As New TableLayoutPanel()
        table.Dock = DockStyle.Fill
        table.ColumnCount = 1
        table.RowCount = 3
        table.Padding = New Padding(10, 8, 10, 10)
        ' The coordinate block and the zoom bar have set heights, and the route plot takes the
        ' remaining height.
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 126.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 46.0F))
        table.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        ' Latitude/longitude block.
        Dim latBlock As TableLayoutPanel = CreateFieldTable(2, 98.0F)
        ' CreateFieldTable is called with a 98-pixel caption column instead of its 132-pixel
        ' default. Layout is held while the fields get their fonts and widths.
        latBlock.SuspendLayout()
        latBlock.Dock = DockStyle.Fill
        txtDxLatitude = AddFieldRow(latBlock, 0, "Latitude:", True)
        txtDxLongitude = AddFieldRow(latBlock, 1, "Longitude:", True)
        txtDxLatitude.Font = New Font("Consolas", 13.0F, FontStyle.Bold)
        txtDxLongitude.Font = New Font("Consolas", 13.0F, FontStyle.Bold)
        txtDxLatitude.Anchor = AnchorStyles.Left
        txtDxLongitude.Anchor = AnchorStyles.Left
        txtDxLatitude.Width = 145
        txtDxLongitude.Width = 145

        table.Controls.Add(latBlock, 0, 0)

        ' Map zoom controls.
        Dim zoomTable As New TableLayoutPanel()
        zoomTable.Dock = DockStyle.Fill
        zoomTable.ColumnCount = 6
        zoomTable.RowCount = 1
        zoomTable.Margin = New Padding(0, 2, 0, 2)
        zoomTable.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 54.0F))
        zoomTable.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        zoomTable.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 62.0F))
        zoomTable.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 62.0F))
        zoomTable.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 82.0F))
        zoomTable.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 88.0F))

        Dim zoomLabel As New Label()
        zoomLabel.Text = "Zoom:"
        zoomLabel.ForeColor = Color.White
        zoomLabel.Dock = DockStyle.Fill
        zoomLabel.TextAlign = ContentAlignment.MiddleLeft
        zoomLabel.Font = LANMEVANHouseStyle.CreateLabelFont(9.0F)

        trkZoom = New TrackBar()
        trkZoom.Dock = DockStyle.Fill
        ' Track units are tenths of the zoom factor. A range of 10 to 50 means 1.0x to 5.0x, and a
        ' track value of 25 shows as 2.50X.
        trkZoom.Minimum = 10
        trkZoom.Maximum = 50
        trkZoom.Value = 10
        trkZoom.TickFrequency = 1
        trkZoom.SmallChange = 1
        trkZoom.LargeChange = 5
        trkZoom.AutoSize = False
        trkZoom.Height = 30
        trkZoom.Margin = New Padding(0, 4, 0, 0)

        lblZoomValue = New Label()
        lblZoomValue.Text = "1.00X"
        lblZoomValue.ForeColor = LANMEVANHouseStyle.Gold
        lblZoomValue.Dock = DockStyle.Fill
        lblZoomValue.TextAlign = ContentAlignment.MiddleRight
        lblZoomValue.Font = New Font("Consolas", 10.0F, FontStyle.Bold)

        chkAutoZoom = New CheckBox()
        chkAutoZoom.Text = "Auto"
        chkAutoZoom.ForeColor = Color.White
        chkAutoZoom.BackColor = Color.Transparent
        chkAutoZoom.Dock = DockStyle.Fill
        chkAutoZoom.TextAlign = ContentAlignment.MiddleLeft
        chkAutoZoom.CheckAlign = ContentAlignment.MiddleLeft
        chkAutoZoom.Font = LANMEVANHouseStyle.CreateLabelFont(8.5F)
        chkAutoZoom.Checked = True
        chkAutoZoom.AutoSize = False
        chkAutoZoom.Margin = New Padding(2, 0, 0, 0)

        chkGrayline = New CheckBox()
        chkGrayline.Text = "Grayline"
        chkGrayline.ForeColor = Color.White
        chkGrayline.BackColor = Color.Transparent
        chkGrayline.Dock = DockStyle.Fill
        chkGrayline.TextAlign = ContentAlignment.MiddleLeft
        chkGrayline.CheckAlign = ContentAlignment.MiddleLeft
        chkGrayline.Font = LANMEVANHouseStyle.CreateLabelFont(8.5F)
        chkGrayline.Checked = True
        chkGrayline.AutoSize = False
        chkGrayline.Margin = New Padding(2, 0, 0, 0)

        btnMapView = New Button()
        btnMapView.Text = "MapZoom"
        btnMapView.Dock = DockStyle.Fill
        btnMapView.Margin = New Padding(5, 4, 0, 4)
        btnMapView.MinimumSize = New Size(0, 30)
        LANMEVANHouseStyle.StyleButton(btnMapView)

        ' Manual zoom works only while Auto is off. The track bar starts disabled because Auto
        ' starts checked.
        trkZoom.Enabled = Not chkAutoZoom.Checked

        ' Handlers are attached after the initial Value and Checked settings, so those settings
        ' raise no handler calls.
        AddHandler trkZoom.ValueChanged, AddressOf ZoomTrackChanged
        AddHandler chkAutoZoom.CheckedChanged, AddressOf AutoZoomCheckedChanged
        AddHandler chkGrayline.CheckedChanged, AddressOf GraylineCheckedChanged
        AddHandler btnMapView.Click, AddressOf MapViewClicked

        zoomTable.Controls.Add(zoomLabel, 0, 0)
        zoomTable.Controls.Add(trkZoom, 1, 0)
        zoomTable.Controls.Add(lblZoomValue, 2, 0)
        zoomTable.Controls.Add(chkAutoZoom, 3, 0)
        zoomTable.Controls.Add(chkGrayline, 4, 0)
        zoomTable.Controls.Add(btnMapView, 5, 0)
        table.Controls.Add(zoomTable, 0, 1)

        ' The labels and zoom set here are placeholders. Loading the configuration and the map
        ' profile replaces the origin label and coordinates.
        routePlot = New RoutePlotPanel()
        routePlot.Dock = DockStyle.Fill
        routePlot.OriginLabel = "DM79"
        routePlot.DestinationLabel = "DX"
        routePlot.ZoomFactor = 1.0F
        routePlot.ShowRouteReadout = False
        routePlot.ShowZoomReadout = False
        ' Starts on; LoadConfigurationAndData then sets it from the ShowGrayline key.
        routePlot.ShowGrayline = True
        routePlot.Margin = New Padding(0)
        table.Controls.Add(routePlot, 0, 2)

        group.Controls.Add(table)
        latBlock.ResumeLayout(False)

        Return group
    End Function

    Private Sub ZoomTrackChanged(sender As Object, e As EventArgs)
        ' Returns when a change arrives before the route plot or the track bar exists.
        If routePlot Is Nothing OrElse trkZoom Is Nothing Then Return

        ' Dividing by 10.0F gives the factor: a track value of 23 gives 2.3, shown as 2.30X.
        ' Invariant formatting keeps a period as the decimal mark in any culture.
        Dim zoomValue As Single = trkZoom.Value / 10.0F
        routePlot.ZoomFactor = zoomValue
        If lblZoomValue IsNot Nothing Then
            lblZoomValue.Text = zoomValue.ToString("0.00", CultureInfo.InvariantCulture) & "X"
        End If
        ' The map window follows the main zoom only while it is open and not disposed.
        If _mapView IsNot Nothing AndAlso Not _mapView.IsDisposed Then
            _mapView.SetZoomFromMain(zoomValue)
        End If
    End Sub

    Private Sub AutoZoomCheckedChanged(sender As Object, e As EventArgs)
        If chkAutoZoom Is Nothing OrElse trkZoom Is Nothing Then Return

        ' Turning Auto on disables manual zoom and fits the zoom at once. Turning it off keeps the
        ' current zoom and re-enables the track bar.
        trkZoom.Enabled = Not chkAutoZoom.Checked
        If chkAutoZoom.Checked Then
            ApplyAutomaticZoom()
        End If
        If _mapView IsNot Nothing AndAlso Not _mapView.IsDisposed Then
            _mapView.SetAutoZoomFromMain(chkAutoZoom.Checked)
        End If
    End Sub

    Private Sub GraylineCheckedChanged(sender As Object, e As EventArgs)
        If routePlot Is Nothing OrElse chkGrayline Is Nothing Then Return

        routePlot.ShowGrayline = chkGrayline.Checked

        ' Each toggle is saved to the Map section at once as True or False, and
        ' LoadConfigurationAndData reads the same key back. When loading sets the box to a value
        ' that differs from its current state, this handler runs and writes that value back.
        SetConfigurationValues(
            _configurationPath,
            "Map",
            New Dictionary(Of String, String) From {
                {"ShowGrayline", chkGrayline.Checked.ToString()}
            })

        If _mapView IsNot Nothing AndAlso Not _mapView.IsDisposed Then

            _mapView.SetGraylineFromMain(chkGrayline.Checked)

        End If
    End Sub

    Private Sub ApplyAutomaticZoom()
        ' Fits the zoom to the current route only when Auto is on. It needs a destination and a
        ' positive distance, so CalculateAndDisplay must set DistanceMiles on the plot before
        ' calling it.
        If chkAutoZoom Is Nothing OrElse Not chkAutoZoom.Checked Then Return
        If routePlot Is Nothing OrElse trkZoom Is Nothing Then Return
        If routePlot.DestinationCoordinate Is Nothing OrElse routePlot.DistanceMiles <= 0.0R Then Return

        ' The zoom from the plot is converted to track units and clamped to the track range. For
        ' example, 3.47 becomes Round(34.7) = 35, and 7.2 becomes 72, which is clamped to 50.
        Dim zoomValue As Single = routePlot.CalculateMaximumSafeZoom()
        Dim zoomRaw As Integer = CInt(Math.Round(zoomValue * 10.0F))
        zoomRaw = Math.Max(trkZoom.Minimum, Math.Min(trkZoom.Maximum, zoomRaw))

        ' A changed track value raises ZoomTrackChanged, which applies the rounded zoom and
        ' updates the label and the map window. When the clamped value equals the current one, no
        ' event fires, so the unrounded factor is applied here directly.
        If trkZoom.Value <> zoomRaw Then
            trkZoom.Value = zoomRaw
        Else
            routePlot.ZoomFactor = zoomValue
            If lblZoomValue IsNot Nothing Then
                lblZoomValue.Text = zoomValue.ToString("0.00", CultureInfo.InvariantCulture) & "X"
            End If
        End If
    End Sub

    Private Sub MapViewClicked(sender As Object, e As EventArgs)
        If routePlot Is Nothing Then Return

        ' An existing window is reused: it is restored from minimized and brought to the front
        ' instead of a second window being opened.
        If _mapView IsNot Nothing AndAlso Not _mapView.IsDisposed Then
            If _mapView.WindowState = FormWindowState.Minimized Then
                _mapView.WindowState = FormWindowState.Normal
            End If
            _mapView.BringToFront()
            _mapView.Activate()
            Return
        End If

        ' The new window reads from the main route plot and starts with the main auto-zoom state.
        ' Saved bounds are applied before Show, so it opens in place, and Show(Me) makes the main
        ' form its owner.
        _mapView = New frmMapView(routePlot, chkAutoZoom IsNot Nothing AndAlso chkAutoZoom.Checked)
        RestoreMapViewBounds(_mapView)
        ' These events carry changes the user makes in the map window back to the main controls.
        AddHandler _mapView.ZoomChangedByUser, AddressOf MapViewZoomChanged
        AddHandler _mapView.AutoZoomChangedByUser, AddressOf MapViewAutoZoomChanged
        AddHandler _mapView.GraylineChangedByUser, AddressOf MapViewGraylineChanged
        AddHandler _mapView.FormClosed, AddressOf MapViewClosed
        _mapView.Show(Me)
    End Sub

    Private Sub MapViewZoomChanged(sender As Object, e As EventArgs)
        If _mapView Is Nothing OrElse _mapView.IsDisposed OrElse trkZoom Is Nothing Then Return

        ' Example: a map zoom of 2.34 gives Round(23.4) = 23, which is within 10 to 50. Setting
        ' the track raises ZoomTrackChanged, which sends the value back through SetZoomFromMain;
        ' the inequality check skips this when nothing changed.
        Dim zoomRaw As Integer = CInt(Math.Round(_mapView.ZoomFactor * 10.0F))
        zoomRaw = Math.Max(trkZoom.Minimum, Math.Min(trkZoom.Maximum, zoomRaw))
        If trkZoom.Value <> zoomRaw Then trkZoom.Value = zoomRaw
    End Sub

    Private Sub MapViewAutoZoomChanged(sender As Object, e As EventArgs)
        If _mapView Is Nothing OrElse _mapView.IsDisposed OrElse chkAutoZoom Is Nothing Then Return

        ' The checkbox is written only when the states differ. A change then runs
        ' AutoZoomCheckedChanged just as a click on the box would.
        If chkAutoZoom.Checked <> _mapView.AutoZoomEnabled Then chkAutoZoom.Checked = _mapView.AutoZoomEnabled
    End Sub

    Private Sub MapViewGraylineChanged(sender As Object, e As EventArgs)
        If _mapView Is Nothing OrElse _mapView.IsDisposed OrElse chkGrayline Is Nothing Then Return
        ' Same pattern as auto-zoom: a differing state runs GraylineCheckedChanged, which also
        ' saves the setting to the configuration file.
        If chkGrayline.Checked <> _mapView.GraylineEnabled Then chkGrayline.Checked = _mapView.GraylineEnabled
    End Sub

    Private Sub MapViewClosed(sender As Object, e As FormClosedEventArgs)
        Dim closed As frmMapView = TryCast(sender, frmMapView)
        ' Bounds are saved as the window closes. The reference is then dropped so MapViewClicked
        ' builds a new window next time.
        If closed IsNot Nothing Then SaveMapViewBounds(closed)
        _mapView = Nothing
    End Sub

    Private Sub RefreshMapView()
        If _mapView Is Nothing OrElse _mapView.IsDisposed OrElse routePlot Is Nothing Then Return
        ' Pushes the main plot's current state to the open map window, and does nothing when no
        ' window is open.
        _mapView.UpdateFromSource(routePlot)
    End Sub

    Private Sub RestoreMapViewBounds(view As frmMapView)
        ' Nothing is restored without a configuration path.
        If view Is Nothing OrElse String.IsNullOrEmpty(_configurationPath) Then Return
        Dim ini As New IniFile()
        ini.Load(_configurationPath)
        ' Integer.MinValue stands for a missing position. The window keeps its default placement
        ' unless both Left and Top are stored.
        Dim left As Integer = ini.GetInteger("MapView", "Left", Integer.MinValue)
        Dim top As Integer = ini.GetInteger("MapView", "Top", Integer.MinValue)
        ' Missing sizes fall back to the window's own size, and stored sizes below its minimum
        ' size are raised to that minimum.
        Dim width As Integer = ini.GetInteger("MapView", "Width", view.Width)
        Dim height As Integer = ini.GetInteger("MapView", "Height", view.Height)
        width = Math.Max(view.MinimumSize.Width, width)
        height = Math.Max(view.MinimumSize.Height, height)

        If left <> Integer.MinValue AndAlso top <> Integer.MinValue Then
            Dim bounds As New Rectangle(left, top, width, height)
            ' Saved bounds are used only when enough of them lies on a connected screen; otherwise
            ' the window opens at its default place.
            If IsMapViewBoundsVisible(bounds) Then
                view.StartPosition = FormStartPosition.Manual
                view.Bounds = bounds
            End If
        End If

        ' The maximized state is applied last, after any stored bounds.
        If ini.GetBoolean("MapView", "Maximized", False) Then view.WindowState = FormWindowState.Maximized
    End Sub

    ''' <summary>
    ''' Returns True when a part of the rectangle at least 100 by 100 pixels overlaps the working
    ''' area of a single monitor. A window with only a 20-pixel strip on a screen counts as not
    ''' visible.
    ''' </summary>
    Private Shared Function IsMapViewBoundsVisible(bounds As Rectangle) As Boolean
        For Each monitor As Screen In Screen.AllScreens
            Dim visibleArea = Rectangle.Intersect(bounds, monitor.WorkingArea)
            If visibleArea.Width >= 100 AndAlso visibleArea.Height >= 100 Then Return True
        Next
        Return False
    End Function

    Private Sub SaveMapViewBounds(view As frmMapView)
        If view Is Nothing OrElse String.IsNullOrEmpty(_configurationPath) Then
            Exit Sub
        End If
        ' Errors while writing are swallowed, so closing the map window cannot raise an exception
        ' from here.
        Try

            ' RestoreBounds holds the normal-state position and size, so a maximized or minimized
            ' window still saves usable bounds. The Maximized flag records the state separately.
            Dim restored = view.RestoreBounds
            SetConfigurationValues(
            _configurationPath,
            "MapView",
            New Dictionary(Of String, String) From {
                {"Left", restored.Left.ToString(CultureInfo.InvariantCulture)},
                {"Top", restored.Top.ToString(CultureInfo.InvariantCulture)},
                {"Width", restored.Width.ToString(CultureInfo.InvariantCulture)},
                {"Height", restored.Height.ToString(CultureInfo.InvariantCulture)},
                {"Maximized",
                 (view.WindowState = FormWindowState.Maximized).ToString()}
            })

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Sets keys in one INI section by editing the file's lines in place. Other sections, comment
    ''' lines and key order stay as they were, and the file is created when absent. Being Friend and
    ''' Shared, it needs no instance of this form.
    ''' </summary>
    Friend Shared Sub SetConfigurationValues(
    configurationPath As String,
    sectionName As String,
    ByVal values As Dictionary(Of String, String))

        Dim lines As New List(Of String)

        ' A missing file starts as an empty list, so the first call creates the file.
        If File.Exists(configurationPath) Then
            lines.AddRange(File.ReadAllLines(configurationPath))
        End If

        Dim sectionIndex As Integer = -1
        ' insertionIndex marks where new keys go: the line of the next section header after the
        ' target, or the end of the file when the target section is last.
        Dim insertionIndex As Integer = lines.Count

        For index As Integer = 0 To lines.Count - 1

            Dim line = lines(index).Trim()

            ' The header match ignores case and surrounding spaces, so the line "  [map] " matches
            ' section Map.
            If String.Equals(
            line,
            "[" & sectionName & "]",
            StringComparison.OrdinalIgnoreCase) Then

                sectionIndex = index
                insertionIndex = lines.Count
                Continue For

            End If

            ' The loop stops at the first header after the target. The index > sectionIndex test
            ' keeps the target header itself from ending the search.
            If sectionIndex >= 0 AndAlso index > sectionIndex Then

                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    insertionIndex = index
                    Exit For
                End If

            End If

        Next

        ' When the section is missing, a new one is appended with its keys in dictionary order. A
        ' blank line goes before it unless the file already ends with one.
        If sectionIndex < 0 Then

            If lines.Count > 0 AndAlso
           lines(lines.Count - 1).Trim().Length > 0 Then

                lines.Add(String.Empty)

            End If

            lines.Add("[" & sectionName & "]")

            For Each item In values
                lines.Add(item.Key & "=" & item.Value)
            Next

        Else

            For Each item In values

                Dim replaceIndex As Integer = -1

                ' Only lines inside the section are searched. A key matches when the text before
                ' its first '=' equals it, ignoring case and spaces, so " showgrayline = False"
                ' matches ShowGrayline. Lines with no '=' or starting with '=' are skipped.
                For index As Integer = sectionIndex + 1 To insertionIndex - 1

                    Dim equalsIndex = lines(index).IndexOf("="c)
                    If equalsIndex <= 0 Then Continue For

                    If String.Equals(
                    lines(index).Substring(0, equalsIndex).Trim(),
                    item.Key,
                    StringComparison.OrdinalIgnoreCase) Then

                        replaceIndex = index
                        Exit For

                    End If

                Next

                If replaceIndex >= 0 Then

                    ' The replaced line is rewritten as Key=Value with the caller's key spelling,
                    ' which drops any spaces around '='.
                    lines(replaceIndex) =
                    item.Key & "=" & item.Value

                Else

                    ' A new key goes just before the next section header, and each later new key
                    ' goes after the previous one, so they keep dictionary order. Blank lines at
                    ' the end of the section stay above them.
                    lines.Insert(
                    insertionIndex,
                    item.Key & "=" & item.Value)

                    insertionIndex += 1

                End If

            Next

        End If

        ' The whole file is rewritten in one call, and any I/O error propagates to the caller.
        File.WriteAllLines(configurationPath, lines.ToArray())

    End Sub

    Private Function BuildControlsGroup() As GroupBox
        Dim group As GroupBox = CreateGroup("OPERATOR CONTROLS")

        Dim table As New TableLayoutPanel()
        table.Dock = DockStyle.Fill
        table.ColumnCount = 4
        table.RowCount = 1
        table.Padding = New Padding(14, 4, 14, 13)
        ' Four equal 25 percent columns hold the command buttons.
        For i As Integer = 0 To 3
            table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.0F))
        Next

        btnCopy = CreateCommandButton("Copy Heading")
        btnCreateMap = CreateCommandButton("Create Map")
        btnSettings = CreateCommandButton("Settings")
        btnExit = CreateCommandButton("Exit")


        table.Controls.Add(btnCopy, 0, 0)
        table.Controls.Add(btnCreateMap, 1, 0)
        table.Controls.Add(btnSettings, 2, 0)
        table.Controls.Add(btnExit, 3, 0)

        AddHandler btnCopy.Click, AddressOf CopyClicked
        AddHandler btnCreateMap.Click, AddressOf CreateMapClicked
        AddHandler btnSettings.Click, AddressOf SettingsClicked
        ' Exit closes this form.
        AddHandler btnExit.Click, Sub() Me.Close()

        group.Controls.Add(table)
        Return group
    End Function

    Private Function BuildStatusPanel() As Panel
        Dim panel As New Panel()
        panel.Dock = DockStyle.Fill
        panel.BackColor = LANMEVANHouseStyle.PanelBlue
        panel.Padding = New Padding(10, 2, 10, 2)

        lblStatus = New Label()
        lblStatus.Text = "Ready."
        lblStatus.ForeColor = LANMEVANHouseStyle.StatusGreen
        lblStatus.Font = LANMEVANHouseStyle.CreateLabelFont(9.0F)
        lblStatus.Dock = DockStyle.Left
        lblStatus.Width = 390
        lblStatus.TextAlign = ContentAlignment.MiddleLeft

        lblEntityCount = New Label()
        lblEntityCount.Text = "0 DXCC entities loaded"
        lblEntityCount.ForeColor = Color.White
        lblEntityCount.Font = LANMEVANHouseStyle.CreateNormalFont(9.0F)
        lblEntityCount.Dock = DockStyle.Fill
        lblEntityCount.TextAlign = ContentAlignment.MiddleCenter

        lblLastLoaded = New Label()
        lblLastLoaded.Text = "All headings are True (T)."
        lblLastLoaded.ForeColor = Color.LightSteelBlue
        lblLastLoaded.Font = New Font("Segoe UI", 8.5F, FontStyle.Italic)
        lblLastLoaded.Dock = DockStyle.Right
        lblLastLoaded.Width = 390
        lblLastLoaded.TextAlign = ContentAlignment.MiddleRight

        ' Docking is applied in reverse order of adding. The left and right 390-pixel labels claim
        ' their edges first, and the Fill label added first takes the middle.
        panel.Controls.Add(lblEntityCount)
        panel.Controls.Add(lblLastLoaded)
        panel.Controls.Add(lblStatus)
        Return panel
    End Function

    Private Sub LoadConfigurationAndData()
        ' The INI files and the country file are all looked up in the program's start folder.
        Dim baseDirectory As String = Application.StartupPath
        _configurationPath = Path.Combine(baseDirectory, "config.ini")
        ' Each load replaces the lookup service with a new one built on the same configuration
        ' path.
        _qrzService = New QrzLookupService(Path.Combine(baseDirectory, "QRZ_CONFIG.ini"))

        Dim ini As New IniFile()
        ini.Load(_configurationPath)

        ' Missing keys fall back to the defaults given here. The home grid is upper-cased, and
        ' HeadingDecimals is clamped to 0–2, so a stored 5 becomes 2 and -1 becomes 0.
        _settings = New AppSettings With {
            .Callsign = ini.GetString("Station", "Callsign", "LANMEVAN"),
            .HomeGrid = ini.GetString("Station", "HomeGrid", "DM79").ToUpperInvariant(),
            .CountryFile = ini.GetString("Reference", "CountryFile", "cty.csv"),
            .DistanceUnits = ini.GetString("Display", "DistanceUnits", "Miles"),
            .ShowLongPath = ini.GetBoolean("Display", "ShowLongPath", True),
            .HeadingDecimals = Math.Max(0, Math.Min(2, ini.GetInteger("Display", "HeadingDecimals", 0))),
            .ShowLocalTime = ini.GetBoolean("Display", "ShowLocalTime", True),
            .ShowUtcTime = ini.GetBoolean("Display", "ShowUtcTime", True),
            .ShowDxTime = ini.GetBoolean("Display", "ShowDxTime", True),
            .ShowSeconds = ini.GetBoolean("Display", "ShowSeconds", True),
            .Use24HourClock = ini.GetBoolean("Display", "Use24HourClock", False),
            .ShowDxDate = ini.GetBoolean("Display", "ShowDxDate", True),
            .StartupEntity = ini.GetString("Display", "StartupEntity", String.Empty).Trim()
        }
        _startupEntityName = _settings.StartupEntity
        Dim displayCallsign As String = _settings.Callsign.Trim()
        ' A blank callsign falls back to the built-in default name for the header label.
        If displayCallsign.Length = 0 Then displayCallsign = "LANMEVAN"
        lblStationCallsign.Text = displayCallsign.ToUpperInvariant()

        Dim validationMessage As String = String.Empty
        ' A home grid that cannot be resolved throws and stops the load. frmMain_Load catches it
        ' at startup; reloads from Settings or a map import do not catch it here.
        If Not MaidenheadCalculator.TryGetGridCenter(_settings.HomeGrid, _homeCoordinate,
                                                     validationMessage) Then
            Throw New InvalidOperationException(validationMessage)
        End If
        txtHomeGrid.Text = _settings.HomeGrid
        txtHomeLatitude.Text = FormatLatitude(_homeCoordinate.Latitude)
        txtHomeLongitude.Text = FormatLongitude(_homeCoordinate.Longitude)
        routePlot.OriginCoordinate = _homeCoordinate

        ' The checkbox is set before the plot so the two agree. A value that differs from the
        ' box's current state runs GraylineCheckedChanged, which rewrites the same key.
        Dim graylineVisible = ini.GetBoolean("Map", "ShowGrayline", True)
        chkGrayline.Checked = graylineVisible
        routePlot.ShowGrayline = graylineVisible

        ' Provisional origin label. When a map profile applies next, it replaces this with the
        ' profile's callsign, grid or ID.
        routePlot.OriginLabel = If(String.IsNullOrEmpty(_settings.Callsign), _settings.HomeGrid, _settings.Callsign.Trim().ToUpperInvariant())
        ' The profile may move the home point away from the configured grid, so it is applied
        ' before any destination is calculated.
        LoadAndApplyMapProfile(baseDirectory, ini.GetString("Map", "ActiveProfile", "DM79HM").Trim())

        _countryFilePath = Path.Combine(baseDirectory, _settings.CountryFile)
        _entities.Clear()
        _entities.AddRange(CtyCsvReader.LoadEntities(_countryFilePath))
        SizeEntityComboToLongestName()
        ' The data source is cleared first so the combo rebinds to the refilled list, since the
        ' list instance stays the same. Rebinding can change the selection and run a full
        ' calculation through EntitySelectionChanged.
        cboEntity.DataSource = Nothing
        cboEntity.DisplayMember = "EntityName"
        cboEntity.DataSource = _entities
        lblEntityCount.Text = _entities.Count.ToString(CultureInfo.InvariantCulture) &
                              " DXCC entities loaded from " & Path.GetFileName(_countryFilePath)
        ' The file time is shown with the current culture's short date and time pattern.
        lblLastLoaded.Text = "Loaded: " & File.GetLastWriteTime(_countryFilePath).ToString("g") & "     All headings are True (T)."
        ' Runs last so its status message replaces the one set by the calculation that the
        ' selection triggers.
        SelectStartupEntity()
    End Sub

    Private Sub LoadAndApplyMapProfile(baseDirectory As String, requestedProfileId As String)
        ' Profiles are read from a Maps folder under the start folder, and the requested ID is
        ' looked up among them.
        Dim mapsDirectory = Path.Combine(baseDirectory, "Maps")
        _mapProfiles.Clear()
        _mapProfiles.AddRange(MapProfileRepository.LoadProfiles(mapsDirectory))

        _activeMapProfile = MapProfileRepository.FindProfile(_mapProfiles, requestedProfileId)

        ' Without a matching profile, a built-in recovery profile is used only if its image exists
        ' in the Maps folder. Otherwise no new profile is applied and the home point stays at the
        ' configured grid center. Both cases show a warning.
        If _activeMapProfile IsNot Nothing Then

            routePlot.ApplyMapProfile(_activeMapProfile)
            SynchronizeHomeWithMapProfile(_activeMapProfile)

        Else

            Dim fallbackImage = Path.Combine(mapsDirectory, "DM79HM.png")

            If File.Exists(fallbackImage) Then

                _activeMapProfile =
              CreateDm79FallbackProfile(fallbackImage)

                routePlot.ApplyMapProfile(_activeMapProfile)
                SynchronizeHomeWithMapProfile(_activeMapProfile)

                MessageBox.Show(
              "No valid map profile could be loaded." &
              Environment.NewLine &
              Environment.NewLine &
              "DXCompass is using the built-in DM79HM recovery calibration.",
              "DXCompass Map Profile Warning",
              MessageBoxButtons.OK,
              MessageBoxIcon.Warning)

            Else

                MessageBox.Show(
              "No valid map profile was found and the recovery map is missing:" &
              Environment.NewLine &
              fallbackImage,
              "DXCompass Map Profile Warning",
              MessageBoxButtons.OK,
              MessageBoxIcon.Warning)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Moves the home point to the profile's center and refreshes every display that depends on it.
    ''' </summary>
    Private Sub SynchronizeHomeWithMapProfile(profile As MapProfile)
        If profile Is Nothing Then Return

        Dim center As GeoCoordinate = Nothing
        ' Stored latitude and longitude take priority. The grid center is used when either is
        ' missing, and a grid that does not resolve throws.
        If profile.CenterLatitude.HasValue AndAlso profile.CenterLongitude.HasValue Then
            center = New GeoCoordinate(profile.CenterLatitude.Value, profile.CenterLongitude.Value)
        Else
            Dim validationMessage = String.Empty
            If Not MaidenheadCalculator.TryGetGridCenter(profile.CenterGrid, center, validationMessage) Then
                Throw New InvalidOperationException("The active map profile center could not be resolved: " & validationMessage)
            End If
        End If

        ' The profile center replaces the configured home point and, when the profile names a
        ' grid, the in-memory home grid. The configuration file is not changed.
        _homeCoordinate = center
        If Not String.IsNullOrEmpty(profile.CenterGrid) Then _settings.HomeGrid = profile.CenterGrid.Trim().ToUpperInvariant()
        txtHomeGrid.Text = _settings.HomeGrid
        txtHomeLatitude.Text = FormatLatitude(_homeCoordinate.Latitude)
        txtHomeLongitude.Text = FormatLongitude(_homeCoordinate.Longitude)
        routePlot.OriginCoordinate = _homeCoordinate
        routePlot.OriginLabel = GetMapOriginLabel(profile)

        ' Recalculates only when a destination is already active, so the headings follow the new
        ' origin.
        If _activeDestinationCoordinate IsNot Nothing Then CalculateAndDisplay()
    End Sub

    ''' <summary>
    ''' Uses the first non-empty value in this order: the callsign, then the grid (both trimmed and
    ''' upper-cased), then the profile ID as stored.
    ''' </summary>
    Private Shared Function GetMapOriginLabel(profile As MapProfile) As String
        If profile Is Nothing Then Return String.Empty
        If Not String.IsNullOrEmpty(profile.CenterCallsign) Then Return profile.CenterCallsign.Trim().ToUpperInvariant()
        If Not String.IsNullOrEmpty(profile.CenterGrid) Then Return profile.CenterGrid.Trim().ToUpperInvariant()
        Return profile.ProfileId
    End Function

    Private Shared Function CreateDm79FallbackProfile(imagePath As String) As MapProfile
        ' Calibration values for the recovery map are set here. Latitude and longitude are left
        ' empty, so SynchronizeHomeWithMapProfile resolves the center from the grid.
        Return New MapProfile With {
            .ProfileId = "DM79HM",
            .DisplayName = "LANMEVAN - DM79HM (Recovery)",
            .ImagePath = imagePath,
            .Generator = String.Empty,
            .IsDefault = True,
            .CenterSource = "Grid",
            .CenterGrid = "DM79HM",
            .CenterLatitude = Nothing,
            .CenterLongitude = Nothing,
            .CenterCallsign = "LANMEVAN",
            .OriginX = 1197.0F,
            .OriginY = 1242.0F,
            .OuterRadius = 1050.0F,
            .BearingCorrectionDegrees = 0.6,
            .DistanceScaleCorrection = 1.0,
            .DistanceExponent = 1.0,
            .MaximumGreatCircleMiles = 12437.0,
            .ImageWidth = 2048,
            .ImageHeight = 2048,
            .ProfileFilePath = String.Empty
        }
    End Function

    Private Sub SelectStartupEntity()
        If _entities.Count = 0 Then
            SetStatus("No DXCC entities are available.", Color.Red)
            Return
        End If

        ' With no startup name, the first entity is selected.
        If String.IsNullOrEmpty(_startupEntityName) Then
            cboEntity.SelectedIndex = 0
            SetStatus("Ready.", LANMEVANHouseStyle.StatusGreen)
            Return
        End If

        For i As Integer = 0 To _entities.Count - 1
            ' The first name match, ignoring case, wins.
            If String.Equals(_entities(i).EntityName, _startupEntityName, StringComparison.OrdinalIgnoreCase) Then
                ' Setting SelectedIndex runs EntitySelectionChanged, which sets its own status,
                ' and the SetStatus after it replaces that message. An index equal to the current
                ' one raises no change.
                cboEntity.SelectedIndex = i
                SetStatus("Startup entity selected: " & _entities(i).EntityName & ".",
                   LANMEVANHouseStyle.StatusGreen)
                Return
            End If
        Next

        ' An unknown startup name falls back to the first entity and is reported in gold instead
        ' of being treated as an error.
        cboEntity.SelectedIndex = 0
        SetStatus("Startup entity """ & _startupEntityName & """ was not found; " &
                  _entities(0).EntityName & " selected.",
                  Color.Gold)
    End Sub

    Private Sub EntitySelectionChanged(sender As Object, e As EventArgs)
        If _suppressEntitySelection Then
            Return
        End If

        ' TryCast gives Nothing when the combo holds no entity, and the steps below then clear the
        ' destination.
        _selectedEntity = TryCast(cboEntity.SelectedItem, DxccEntity)
        ' Choosing an entity by hand discards any callsign lookup. The QRZ result, the last
        ' callsign and the callsign text are cleared so the entity's reference point is used.
        _qrzResult = Nothing
        _lastProcessedCallsign = String.Empty

        If txtDxCallsign IsNot Nothing Then
            txtDxCallsign.Text = String.Empty
        End If

        ' Order matters: the destination fields are set first, then displayed, and only then is
        ' the heading calculated from them.
        ApplyEntityDestination()
        DisplaySelectedEntity()
        CalculateAndDisplay()
    End Sub

    Private Sub ApplyEntityDestination()
        ' With no entity, every destination field is cleared, so CalculateAndDisplay does nothing
        ' and the DX clock shows no time.
        If _selectedEntity Is Nothing Then
            _activeDestinationCoordinate = Nothing
            _activeDestinationName = String.Empty
            _activeUtcOffsetHours = Nothing
            Return
        End If

        _activeDestinationCoordinate = New GeoCoordinate(_selectedEntity.Latitude, _selectedEntity.Longitude)
        _activeDestinationName = _selectedEntity.EntityName
        _activeUtcOffsetHours = _selectedEntity.UtcOffsetHours
    End Sub

    Private Sub DisplaySelectedEntity()
        If _selectedEntity Is Nothing OrElse _activeDestinationCoordinate Is Nothing Then
            ClearDestinationFields()
            Return
        End If

        txtPrefix.Text = _selectedEntity.PrimaryPrefix
        txtContinent.Text = ExpandContinentName(_selectedEntity.Continent)
        ' Zones use the QRZ values when a lookup supplied them, otherwise the entity's.
        txtCqZone.Text = If(_qrzResult IsNot Nothing AndAlso _qrzResult.CqZone.HasValue,
                            _qrzResult.CqZone.Value.ToString(CultureInfo.InvariantCulture),
                            _selectedEntity.CqZone.ToString(CultureInfo.InvariantCulture))
        txtItuZone.Text = If(_qrzResult IsNot Nothing AndAlso _qrzResult.ItuZone.HasValue,
                             _qrzResult.ItuZone.Value.ToString(CultureInfo.InvariantCulture),
                             _selectedEntity.ItuZone.ToString(CultureInfo.InvariantCulture))
        txtUtcOffset.Text = If(_activeUtcOffsetHours.HasValue,
                               FormatUtcOffset(_activeUtcOffsetHours.Value),
                               String.Empty)
        txtDxLatitude.Text = FormatLatitude(_activeDestinationCoordinate.Latitude)
        txtDxLongitude.Text = FormatLongitude(_activeDestinationCoordinate.Longitude)
        ' A grid from QRZ is shown trimmed and upper-cased. Otherwise the grid is derived from the
        ' active coordinates.
        If _qrzResult IsNot Nothing AndAlso Not String.IsNullOrEmpty(_qrzResult.Grid) Then
            txtResolvedGrid.Text = _qrzResult.Grid.Trim().ToUpperInvariant()
        Else
            txtResolvedGrid.Text = MaidenheadCalculator.GetGridFromCoordinates(
          _activeDestinationCoordinate.Latitude,
          _activeDestinationCoordinate.Longitude)
        End If
        ' The plot gets its own coordinate object instead of the shared active one.
        routePlot.DestinationCoordinate = New GeoCoordinate(
            _activeDestinationCoordinate.Latitude, _activeDestinationCoordinate.Longitude)
        routePlot.DestinationLabel = _activeDestinationName

        routePlot.Invalidate()

        ' Refreshes the clocks at once so the DX time uses the new offset.
        UpdateTimeDisplays()
    End Sub

    Private Sub DxCallsignKeyDown(sender As Object, e As KeyEventArgs)
        ' Enter starts a lookup, and the key press is suppressed so it is not passed on to the
        ' box.
        If e.KeyCode = Keys.Return Then
            e.SuppressKeyPress = True
            ProcessDxCallsign()
        End If
    End Sub

    Private Sub DxCallsignLeave(sender As Object, e As EventArgs)
        Dim callsign As String = NormalizeCallsign(txtDxCallsign.Text)
        ' Leaving the box starts a lookup only when the text is non-empty and differs from the
        ' last processed callsign, ignoring case.
        If callsign.Length > 0 AndAlso Not String.Equals(callsign, _lastProcessedCallsign, StringComparison.OrdinalIgnoreCase) Then
            ProcessDxCallsign()
        End If
    End Sub

    ''' <summary>
    ''' Turns the typed callsign into a destination through the QRZ lookup. On errors other than
    ''' not-found it falls back to the selected entity's reference point.
    ''' </summary>
    Private Sub ProcessDxCallsign()
        Dim callsign As String = NormalizeCallsign(txtDxCallsign.Text)
        ' The box is rewritten with the trimmed, upper-case form.
        txtDxCallsign.Text = callsign

        ' An empty callsign drops any lookup and returns to the selected entity's reference point.
        If callsign.Length = 0 Then
            _qrzResult = Nothing
            _lastProcessedCallsign = String.Empty
            ApplyEntityDestination()
            DisplaySelectedEntity()
            CalculateAndDisplay()
            Return
        End If

        ' Recorded before the lookup, so leaving the box after a failed lookup does not retry the
        ' same callsign.
        _lastProcessedCallsign = callsign
        _qrzResult = Nothing
        ' The destination is reset to the entity first, so the error path below shows the entity
        ' reference.
        ApplyEntityDestination()
        SetStatus("Looking up " & callsign & " on QRZ...", Color.Gold)
        ' The lookup runs synchronously on the UI thread. The wait cursor stays until the Finally
        ' block restores it, including on early returns.
        Cursor = Cursors.WaitCursor
        Try

            ' Recreated if missing, using the same configuration file path as at load.
            If _qrzService Is Nothing Then
                _qrzService = New QrzLookupService(
              Path.Combine(Application.StartupPath, "QRZ_CONFIG.ini"))
            End If
            Dim result = _qrzService.Lookup(callsign)

            If Not result.Success Then
                ' A "not found" error clears the destination completely; any other failure keeps
                ' the entity reference and recalculates from it.
                If IsQrzCallsignNotFound(result.ErrorMessage) Then
                    ClearDestinationForInvalidCallsign()
                    SetStatus("QRZ lookup failed for " & callsign &
                              ": callsign not found.", Color.Gold)
                Else
                    DisplaySelectedEntity()
                    CalculateAndDisplay()

                    SetStatus("QRZ lookup failed for " & callsign & ": " &
                              result.ErrorMessage &
                              "  DXCC reference location retained.", Color.Gold)
                End If
                Return
            End If

            Dim entity = FindEntityForQrzResult(result)

            If entity IsNot Nothing Then

                ' The combo is changed with the suppression flag raised, so EntitySelectionChanged
                ' does not wipe the callsign and the result. Finally lowers the flag even if the
                ' change throws.
                _suppressEntitySelection = True

                Try
                    cboEntity.SelectedItem = entity
                Finally
                    _suppressEntitySelection = False
                End Try

                ' Set directly because the suppressed handler does not set it. When no entity
                ' matches, the earlier selection stays.
                _selectedEntity = entity

            End If
            ' The result is stored before display, so its zones and grid take priority over the
            ' entity's.
            _qrzResult = result
            ' The QRZ coordinates replace the entity reference point as the destination.
            _activeDestinationCoordinate = New GeoCoordinate(
                result.Latitude.Value,
                result.Longitude.Value)
            ' The name shown is the callsign QRZ returned, otherwise the typed one.
            _activeDestinationName =
                If(Not String.IsNullOrEmpty(result.ReturnedCallsign),
                   result.ReturnedCallsign,
                   callsign)

            ' Offset order: the QRZ GMT offset first, then the entity's offset, then none.
            If result.GmtOffsetHours.HasValue Then
                _activeUtcOffsetHours = result.GmtOffsetHours.Value
            ElseIf _selectedEntity IsNot Nothing Then
                _activeUtcOffsetHours = _selectedEntity.UtcOffsetHours
            Else
                _activeUtcOffsetHours = Nothing
            End If

            DisplaySelectedEntity()
            CalculateAndDisplay()
            SetStatus(BuildQrzSuccessStatus(result), LANMEVANHouseStyle.StatusGreen)

        Finally

            Cursor = Cursors.Default

        End Try

    End Sub

    Private Shared Function IsQrzCallsignNotFound(errorMessage As String) As Boolean

        ' An empty or missing message does not count as not-found. Otherwise this is a substring
        ' test that ignores case, so "Callsign NOT FOUND" counts.
        If String.IsNullOrEmpty(errorMessage) Then Return False
        Return errorMessage.IndexOf("not found",
                               StringComparison.OrdinalIgnoreCase) >= 0

    End Function

    Private Sub ClearDestinationForInvalidCallsign()

        _qrzResult = Nothing
        _selectedEntity = Nothing
        _activeDestinationCoordinate = Nothing
        _activeDestinationName = String.Empty
        _activeUtcOffsetHours = Nothing

        ' Suppressed so that clearing the combo does not run EntitySelectionChanged and its
        ' calculation.
        _suppressEntitySelection = True

        Try

            cboEntity.SelectedIndex = -1
            ' The text is cleared too, because the editable combo could otherwise keep showing the
            ' last name.
            cboEntity.Text = String.Empty

        Finally

            _suppressEntitySelection = False

        End Try

        ClearDestinationFields()
        routePlot.DestinationLabel = String.Empty
        routePlot.Invalidate()
        ' Runs after clearing, so the DX clock is empty and its detail label asks for an entity.
        UpdateTimeDisplays()

    End Sub

    Private Function FindEntityForQrzResult(result As QrzLookupResult) As DxccEntity

        If result Is Nothing Then Return Nothing

        ' Matches by DXCC number first, then by entity name ignoring case. In each test the first
        ' entity in list order wins.
        If result.DxccNumber.HasValue Then
            For Each entity As DxccEntity In _entities
                If entity.DxccNumber = result.DxccNumber.Value Then
                    Return entity
                End If
            Next
        End If

        If Not String.IsNullOrEmpty(result.DxccEntity) Then
            For Each entity As DxccEntity In _entities
                If String.Equals(entity.EntityName,
                             result.DxccEntity,
                             StringComparison.OrdinalIgnoreCase) Then
                    Return entity
                End If
            Next
        End If

        Return Nothing

    End Function

    Private Shared Function NormalizeCallsign(callsign As String) As String
        ' Nothing becomes an empty string, and "  ab  " becomes "AB".
        Return If(callsign, String.Empty).Trim().ToUpperInvariant()
    End Function

    Private Shared Function BuildQrzSuccessStatus(result As QrzLookupResult) As String
        ' A missing geolocation source reads as "unspecified source". The grid sentence, after two
        ' spaces, is added only when a grid is present.
        Dim source As String = If(String.IsNullOrEmpty(result.GeolocationSource), "unspecified source", result.GeolocationSource)
        Dim gridText As String = If(String.IsNullOrEmpty(result.Grid), String.Empty, "  Grid " & result.Grid & ".")
        Return "QRZ location loaded for " & result.ReturnedCallsign &
               " (" & source & ")." & gridText
    End Function

    ''' <summary>
    ''' Same rule as leaving the callsign box: a new callsign starts a lookup, otherwise the current
    ''' destination is recalculated.
    ''' </summary>
    Private Sub CalculateClicked(sender As Object, e As EventArgs)
        Dim callsign As String =
            NormalizeCallsign(txtDxCallsign.Text)
        If callsign.Length > 0 AndAlso
           Not String.Equals(
                callsign,
                _lastProcessedCallsign,
                StringComparison.OrdinalIgnoreCase) Then

            ProcessDxCallsign()

        Else

            CalculateAndDisplay()

        End If
    End Sub

    Private Sub CalculateAndDisplay()
        ' Needs both the home point and a destination. If either is missing, the heading labels
        ' keep their last text.
        If _homeCoordinate Is Nothing OrElse _activeDestinationCoordinate Is Nothing Then Return

        Dim result As BeamHeadingResult =
            GreatCircleCalculator.Calculate(_homeCoordinate, _activeDestinationCoordinate)

        ' The format comes from HeadingDecimals: 1 gives "F1", so 45.27 shows as "45.3° T".
        ' Invariant culture keeps a period as the decimal mark.
        Dim headingFormat As String = "F" & _settings.HeadingDecimals.ToString(CultureInfo.InvariantCulture)
        lblShortHeading.Text = result.ShortPathHeading.ToString(headingFormat,
            CultureInfo.InvariantCulture) & "° T"
        ' The long path is blank while its setting is off, as the clocks are for theirs.
        lblLongHeading.Text = If(_settings.ShowLongPath, result.LongPathHeading.ToString(headingFormat,
            CultureInfo.InvariantCulture) & "° T", String.Empty)
        ' The chosen unit is shown large and the other small. "N0" uses the current culture, so
        ' 1234.6 miles shows as "1,235 mi" under en-US.
        If UsesKilometers(_settings) Then
            lblDistancePrimary.Text = result.DistanceKilometers.ToString("N0",
                CultureInfo.CurrentCulture) & " km"
            lblDistanceSecondary.Text = result.DistanceMiles.ToString("N0",
                CultureInfo.CurrentCulture) & " mi"
        Else
            lblDistancePrimary.Text = result.DistanceMiles.ToString("N0",
                CultureInfo.CurrentCulture) & " mi"
            lblDistanceSecondary.Text = result.DistanceKilometers.ToString("N0",
                CultureInfo.CurrentCulture) & " km"
        End If

        ' Route values are set before any automatic zoom, because that step reads DistanceMiles
        ' from the plot.
        routePlot.ShortPathHeading = result.ShortPathHeading
        routePlot.DistanceMiles = result.DistanceMiles
        routePlot.DistanceKilometers = result.DistanceKilometers
        routePlot.DistanceUnits = If(UsesKilometers(_settings), "Kilometers", "Miles")

        ' With Auto on, ApplyAutomaticZoom sets a new zoom; otherwise a redraw is requested here.
        If chkAutoZoom IsNot Nothing AndAlso chkAutoZoom.Checked Then
            ApplyAutomaticZoom()
        Else
            routePlot.Invalidate()
        End If
        ' The map window is refreshed after the plot has its new values.
        RefreshMapView()

        SetStatus("Heading calculated for " & _activeDestinationName & ".", LANMEVANHouseStyle.StatusGreen)
    End Sub

    ''' <summary>
    ''' Only these three spellings, ignoring case and surrounding spaces, mean kilometers. Any other
    ''' value, or a missing one, means miles.
    ''' </summary>
    Friend Shared Function UsesKilometers(settings As AppSettings) As Boolean
        Dim units As String = If(settings.DistanceUnits, String.Empty).Trim()
        Return String.Equals(units, "Kilometers", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(units, "Kilometres", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(units, "km", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub CopyClicked(sender As Object, e As EventArgs)
        ' Nothing is copied without an entity and a destination.
        If _selectedEntity Is Nothing OrElse _activeDestinationCoordinate Is Nothing Then Return

        Dim destinationLabel = _activeDestinationName
        If _selectedEntity IsNot Nothing Then destinationLabel &= " (" & _selectedEntity.PrimaryPrefix & ")"
        ' Built from the label text so the copy matches the display, including decimals, units and
        ' a blank long path when that path is hidden.
        Dim text As String = destinationLabel & ": Short path " & lblShortHeading.Text &
                             ", long path " & lblLongHeading.Text &
                             ", distance " & lblDistancePrimary.Text & "."

        Clipboard.SetText(text)
        SetStatus("Heading copied to the Clipboard.", LANMEVANHouseStyle.StatusGreen)
    End Sub

    Private Sub CreateMapClicked(sender As Object, e As EventArgs)
        Dim request As MapCreationRequest = Nothing
        Dim validationMessage As String = String.Empty

        If Not TryBuildMapCreationRequest(request, validationMessage) Then
            MessageBox.Show(Me, validationMessage, "Create Map",
                       MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Modal dialog. The import handler is detached after the dialog closes, and Using disposes
        ' the form.
        Using createMapForm As New frmCreateMap(request)
            AddHandler createMapForm.ImportRequested, AddressOf CreateMapImportRequested
            createMapForm.ShowDialog(Me)
            RemoveHandler createMapForm.ImportRequested, AddressOf CreateMapImportRequested
        End Using

    End Sub

    Private Function TryBuildMapCreationRequest(
    ByRef request As MapCreationRequest,
    ByRef validationMessage As String) As Boolean

        ' Builds a default request and reports success, leaving the message empty.
        request = Nothing
        validationMessage = String.Empty

        request = New MapCreationRequest()
        Return True

    End Function

    Private Sub CreateMapImportRequested(sender As Object, e As EventArgs)
        Dim importedProfile As MapProfile = Nothing
        Dim createMapForm As frmCreateMap = TryCast(sender, frmCreateMap)
        Dim preferredCallsign As String = String.Empty

        If createMapForm IsNot Nothing Then
            preferredCallsign = createMapForm.ProfileCallsign
        End If

        ' When Run returns False nothing changes. On success the new profile ID is saved and
        ' everything reloads, so the profile, home point and entities all take effect.
        If Not MapImportWorkflow.Run(Me, importedProfile, preferredCallsign, "") Then Return

        SetActiveMapProfileInConfiguration(importedProfile.ProfileId)
        LoadConfigurationAndData()
        SetStatus("Map " & importedProfile.ProfileId &
                  " imported and selected as the active map profile.",
                  LANMEVANHouseStyle.StatusGreen)
    End Sub

    ''' <summary>
    ''' Writes ActiveProfile into the Map section with the same line-based edit as
    ''' SetConfigurationValues. It throws when there is no configuration path.
    ''' </summary>
    Private Sub SetActiveMapProfileInConfiguration(profileId As String)

        If String.IsNullOrEmpty(_configurationPath) Then
            Throw New InvalidOperationException(
                "The configuration filename is not available.")
        End If

        Dim lines As List(Of String) = New List(Of String)()
        If File.Exists(_configurationPath) Then lines.AddRange(File.ReadAllLines(_configurationPath))
        Dim sectionIndex As Integer = -1
        Dim insertionIndex As Integer = lines.Count
        Dim activeProfileIndex As Integer = -1

        For index As Integer = 0 To lines.Count - 1
            Dim line As String = lines(index).Trim()
            If String.Equals(line, "[Map]", StringComparison.OrdinalIgnoreCase) Then
                sectionIndex = index
                insertionIndex = lines.Count
                Continue For
            End If

            If sectionIndex >= 0 AndAlso index > sectionIndex Then
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    insertionIndex = index
                    Exit For
                End If
                ' A key line must start exactly with "ActiveProfile=", so "ActiveProfile = X" is
                ' not found and a new line is inserted. With several matches, the last one in the
                ' section is replaced.
                If line.StartsWith("ActiveProfile=", StringComparison.OrdinalIgnoreCase) Then activeProfileIndex = index
            End If
        Next

        If sectionIndex < 0 Then
            If lines.Count > 0 AndAlso lines(lines.Count - 1).Trim().Length > 0 Then lines.Add(String.Empty)
            lines.Add("[Map]")
            lines.Add("ActiveProfile=" & profileId)
        ElseIf activeProfileIndex >= 0 Then
            lines(activeProfileIndex) = "ActiveProfile=" & profileId
        Else
            lines.Insert(insertionIndex, "ActiveProfile=" & profileId)
        End If

        File.WriteAllLines(_configurationPath, lines.ToArray())
    End Sub

    Private Sub SettingsClicked(sender As Object, e As EventArgs)
        Using dialog As New frmSettings(_configurationPath, _settings, _entities)
            ' An OK result reloads configuration and data; any other result leaves everything
            ' unchanged.
            If dialog.ShowDialog(Me) = DialogResult.OK Then LoadConfigurationAndData()
        End Using
    End Sub

    Private Sub clockTimer_Tick(sender As Object, e As EventArgs) Handles clockTimer.Tick
        UpdateTimeDisplays()
        ' One UTC reading is shared, so both plots draw the grayline for the same moment.
        Dim utcNow = DateTime.UtcNow
        If routePlot IsNot Nothing Then routePlot.RefreshGrayline(utcNow)
        If _mapView IsNot Nothing AndAlso Not _mapView.IsDisposed Then _mapView.RefreshGrayline(utcNow)
    End Sub

    Private Sub UpdateTimeDisplays()
        ' Skips until settings are loaded.
        If _settings Is Nothing Then Return

        Dim times = StationTimeService.GetCurrentTimes(_selectedEntity, _activeUtcOffsetHours)
        Dim timeFormat As String
        ' Example: 14:05:09 shows as "14:05:09" or "14:05" on the 24-hour clock, and as "02:05:09
        ' PM" or "02:05 PM" on the 12-hour clock under en-US.
        If _settings.Use24HourClock Then
            timeFormat = If(_settings.ShowSeconds, "HH:mm:ss", "HH:mm")
        Else
            timeFormat = If(_settings.ShowSeconds, "hh:mm:ss tt", "hh:mm tt")
        End If

        txtLocalTime.Text = If(_settings.ShowLocalTime, times.LocalTime.ToString(timeFormat), String.Empty)
        ' The time zone name follows daylight saving for the displayed local time.
        Dim localDetail As String = TimeZoneInfo.Local.StandardName
        If TimeZoneInfo.Local.IsDaylightSavingTime(times.LocalTime) Then
            localDetail = TimeZoneInfo.Local.DaylightName
        End If
        ' The weekday and date sit above the zone name on two lines, and both are blank when local
        ' time is hidden.
        lblLocalDetail.Text = If(_settings.ShowLocalTime, times.LocalTime.ToString("ddd  MMM d, yyyy") & Environment.NewLine & localDetail, String.Empty)

        txtUtcTime.Text = If(_settings.ShowUtcTime, times.UtcTime.ToString(timeFormat), String.Empty)
        lblUtcDetail.Text = If(_settings.ShowUtcTime, times.UtcTime.ToString("ddd  MMM d, yyyy") & Environment.NewLine & "UTC", String.Empty)

        ' DX time needs both the setting and an active destination. Without a destination the
        ' detail label asks for an entity; with one but the setting off, it is blank.
        If _settings.ShowDxTime AndAlso _activeDestinationCoordinate IsNot Nothing Then
            txtDxTime.Text = times.DxLocalTime.ToString(timeFormat)
            Dim dxDetail As String = FormatUtcOffset(times.DxUtcOffsetHours)
            If _settings.ShowDxDate Then
                dxDetail = times.DxLocalTime.ToString("ddd  MMM d, yyyy") & Environment.NewLine & dxDetail
            End If
            lblDxDetail.Text = dxDetail
        Else
            txtDxTime.Text = String.Empty
            lblDxDetail.Text = If(_activeDestinationCoordinate Is Nothing,
                                  "Select a DXCC entity", String.Empty)
        End If
    End Sub

    Private Sub ClearDestinationFields()
        For Each box In {txtPrefix, txtContinent, txtCqZone, txtItuZone, txtUtcOffset,
                         txtResolvedGrid, txtDxLatitude, txtDxLongitude}
            box.Text = String.Empty
        Next

        ' Placeholders follow the unit setting, so the larger label names the preferred unit.
        lblShortHeading.Text = "---° T"
        lblLongHeading.Text = "---° T"
        If UsesKilometers(_settings) Then
            lblDistancePrimary.Text = "--- km"
            lblDistanceSecondary.Text = "--- mi"
        Else
            lblDistancePrimary.Text = "--- mi"
            lblDistanceSecondary.Text = "--- km"
        End If
        txtDxTime.Text = String.Empty
        ' Callers that run UpdateTimeDisplays afterwards replace this text with the request to
        ' select an entity.
        lblDxDetail.Text = "No valid DX destination"
        ' Route values on the plot are zeroed, so automatic zoom and drawing see no route.
        routePlot.DestinationCoordinate = Nothing
        routePlot.DestinationLabel = String.Empty
        routePlot.ShortPathHeading = 0.0R
        routePlot.DistanceMiles = 0.0R
        routePlot.DistanceKilometers = 0.0R
        routePlot.Invalidate()
        RefreshMapView()

    End Sub

    Private Sub SetStatus(message As String, statusColor As Color)
        lblStatus.Text = message
        lblStatus.ForeColor = statusColor
    End Sub

    Private Shared Function CreateGroup(title As String) As GroupBox
        Dim group As New GroupBox()
        group.Text = title
        group.Dock = DockStyle.Fill
        group.Margin = New Padding(5)
        LANMEVANHouseStyle.StyleGroupBox(group)
        Return group
    End Function

    ''' <summary>
    ''' Rows share the height equally: 2 rows get 50 percent each, and 3 rows about 33.3 percent
    ''' each.
    ''' </summary>
    Private Shared Function CreateFieldTable(rows As Integer, Optional labelWidth As Single = 132.0F) As TableLayoutPanel
        Dim table As New TableLayoutPanel()
        table.Dock = DockStyle.Fill
        table.ColumnCount = 2
        table.RowCount = rows
        table.Padding = New Padding(12, 8, 12, 8)
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, labelWidth))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        For rowIndex As Integer = 0 To rows - 1
            table.RowStyles.Add(New RowStyle(SizeType.Percent, CSng(100.0 / rows)))
        Next

        Return table
    End Function

    ''' <summary>
    ''' technical is passed to the style helper unchanged. The box stretches across the value column
    ''' unless the caller re-anchors it.
    ''' </summary>
    Private Shared Function AddFieldRow(table As TableLayoutPanel, row As Integer, caption As String,
                                        technical As Boolean) As TextBox
        AddPlainLabel(table, caption, 0, row)

        Dim box As New TextBox()
        box.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        box.Margin = New Padding(3, 0, 3, 0)
        box.TextAlign = HorizontalAlignment.Left
        LANMEVANHouseStyle.StyleReadOnlyField(box, technical)
        table.Controls.Add(box, 1, row)
        Return box
    End Function

    ''' <summary>
    ''' Adds two caption-and-box pairs to one row, each read-only box in the column after its
    ''' caption. Only the first box is returned.
    ''' </summary>
    Private Shared Function AddDestinationPair(table As TableLayoutPanel, row As Integer,
                                               leftCaption As String, leftColumn As Integer,
                                               rightCaption As String, rightColumn As Integer) As TextBox
        AddPlainLabel(table, leftCaption, leftColumn, row)
        Dim first As New TextBox()
        first.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        first.Margin = New Padding(3, 0, 10, 0)
        LANMEVANHouseStyle.StyleReadOnlyField(first, True)
        table.Controls.Add(first, leftColumn + 1, row)

        AddPlainLabel(table, rightCaption, rightColumn, row)
        Dim second As New TextBox()
        second.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        second.Margin = New Padding(3, 0, 3, 0)
        LANMEVANHouseStyle.StyleReadOnlyField(second, True)
        table.Controls.Add(second, rightColumn + 1, row)
        Return first
    End Function

    ''' <summary>
    ''' The box fills the time column with centered monospaced text. The detail label goes in the
    ''' third column and is handed back through detailLabel.
    ''' </summary>
    Private Shared Function AddClockRow(table As TableLayoutPanel, row As Integer, caption As String,
                                        ByRef detailLabel As Label) As TextBox
        AddPlainLabel(table, caption, 0, row)

        Dim box As New TextBox()
        box.Dock = DockStyle.Fill
        box.Margin = New Padding(3, 4, 3, 4)
        box.TextAlign = HorizontalAlignment.Center
        LANMEVANHouseStyle.StyleReadOnlyField(box, True)
        box.Font = New Font("Consolas", 12.0F, FontStyle.Bold)
        table.Controls.Add(box, 1, row)

        detailLabel = New Label()
        detailLabel.ForeColor = Color.LightSteelBlue
        detailLabel.Font = LANMEVANHouseStyle.CreateNormalFont(10.0F)
        detailLabel.Dock = DockStyle.Fill
        detailLabel.Padding = New Padding(8, 0, 0, 0)
        detailLabel.TextAlign = ContentAlignment.MiddleLeft
        table.Controls.Add(detailLabel, 2, row)
        Return box
    End Function

    ''' <summary>
    ''' Shared helper for captions. Each label fills its cell with its text centered vertically.
    ''' </summary>
    Friend Shared Sub AddPlainLabel(table As TableLayoutPanel, text As String, column As Integer, row As Integer)
        Dim label As New Label()
        label.Text = text
        label.ForeColor = Color.White
        label.Font = LANMEVANHouseStyle.CreateLabelFont(9.5F)
        label.AutoSize = False
        label.Dock = DockStyle.Fill
        label.Margin = New Padding(3, 0, 3, 0)
        label.TextAlign = ContentAlignment.MiddleLeft
        table.Controls.Add(label, column, row)
    End Sub

    Private Shared Function CreateHeadingCaption(text As String) As Label
        Dim label As New Label()
        label.Text = text
        label.ForeColor = Color.White
        label.Font = New Font("Segoe UI", 12.0F, FontStyle.Regular)
        label.Dock = DockStyle.Fill
        label.TextAlign = ContentAlignment.MiddleCenter
        Return label
    End Function

    Private Shared Function CreateHeadingValue(text As String) As Label
        Dim label As New Label()
        label.Text = text
        label.ForeColor = LANMEVANHouseStyle.Gold
        label.Font = New Font("Consolas", 32.0F, FontStyle.Bold)
        label.AutoSize = True
        ' With no anchors and AutoSize on, the value sits centered in its cell at its natural
        ' size.
        label.Anchor = AnchorStyles.None
        label.TextAlign = ContentAlignment.MiddleCenter
        label.Margin = New Padding(0)
        Return label
    End Function

    Private Shared Function CreateCommandButton(text As String) As Button
        Dim button As New Button()
        button.Text = text
        button.Dock = DockStyle.Fill
        button.Margin = New Padding(10, 0, 10, 0)
        button.MinimumSize = New Size(0, 34)
        LANMEVANHouseStyle.StyleButton(button)
        Return button
    End Function

    ''' <summary>
    ''' Sets the entity selector width so its drop-down is wide enough for the
    ''' longest DXCC entity name.
    ''' </summary>
    Private Sub SizeEntityComboToLongestName()
        If cboEntity Is Nothing OrElse _entities.Count = 0 Then Return

        Dim longestWidth As Integer = 0
        For Each entity In _entities
            Dim measured As Size = TextRenderer.MeasureText(entity.EntityName, cboEntity.Font)
            If measured.Width > longestWidth Then longestWidth = measured.Width
        Next

        ' Example: a widest name measuring 310 pixels gives a width of 352. Only the control's
        ' width changes.
        cboEntity.Width = longestWidth + 42
    End Sub

    Private Shared Function ExpandContinentName(continentCode As String) As String
        ' Codes are trimmed and upper-cased first, so " eu" gives Europe. Unknown codes return the
        ' cleaned code, and Nothing returns an empty string.
        Dim code As String = If(continentCode, String.Empty).Trim().ToUpperInvariant()
        Select Case code
            Case "AF"
                Return "Africa"
            Case "AS"
                Return "Asia"
            Case "EU"
                Return "Europe"
            Case "NA"
                Return "North America"
            Case "OC"
                Return "Oceania"
            Case "SA"
                Return "South America"
            Case Else
                Return code
        End Select
    End Function

    Private Shared Function FormatLatitude(latitude As Double) As String
        ' Two decimals with a hemisphere letter: -33.456 gives "33.46° S". Zero counts as north.
        Return Math.Abs(latitude).ToString("F2", CultureInfo.InvariantCulture) & "° " &
            If(latitude >= 0, "N", "S")
    End Function

    Private Shared Function FormatLongitude(longitude As Double) As String
        ' Same rule for longitude: -105.5 gives "105.50° W". Zero counts as east.
        Return Math.Abs(longitude).ToString("F2", CultureInfo.InvariantCulture) & "° " &
            If(longitude >= 0, "E", "W")
    End Function

    Private Shared Function FormatUtcOffset(offsetHours As Double) As String
        ' One decimal place: -5.5 gives "UTC-5.5", and 0 gives "UTC+0.0".
        Dim sign As String = If(offsetHours >= 0.0R, "+", "-")
        Return "UTC" & sign & Math.Abs(offsetHours).ToString("0.0",
            CultureInfo.InvariantCulture)
    End Function

End Class
