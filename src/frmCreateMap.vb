' Builds a dialog that helps the user choose a map origin, shows the fixed settings to enter on
' the map website, and raises an event when a downloaded map should be imported. The origin comes
' from either a callsign lookup through QrzLookupService or the centre of a six-character
' Maidenhead grid. Both paths fill the latitude and longitude copy boxes, write the result into
' the MapCreationRequest passed to the constructor, and mark the origin as resolved. Any manual
' edit or change of source clears that resolved state, which disables the website and import
' buttons until the origin is resolved again. A suppression flag stops the form's own edits from
' triggering that reset. The Copy buttons put a value on the clipboard and relabel themselves for
' a short time, and one shared timer restores the label.
Imports System.IO

Public Class frmCreateMap

    ''' <summary>
    ''' Raised only after a resolved origin has been written into the request. The form does not
    ''' import anything itself, so subscribers handle the import and read the request.
    ''' </summary>
    Public Event ImportRequested(sender As Object, e As EventArgs)

    ''' <summary>
    ''' The request object is supplied by the caller. UpdateRequest writes into it in place, so the
    ''' caller sees the resolved callsign, grid, coordinates and display name without any return
    ''' value.
    ''' </summary>
    Private ReadOnly _request As MapCreationRequest
    Private ReadOnly _qrzService As QrzLookupService
    ''' <summary>
    ''' One timer serves every Copy button. It restores the label of the button clicked most
    ''' recently, and each new click restarts the countdown.
    ''' </summary>
    Private ReadOnly _copyResetTimer As New Timer()
    ''' <summary>
    ''' Holds the button that currently reads "Copied!". The timer tick uses it to restore the
    ''' label, and a click on a different button uses it to restore the earlier button at once.
    ''' </summary>
    Private _lastCopyButton As Button

    ''' <summary>
    ''' Set only by SetResolvedState. OpenWebsiteClicked and ImportClicked check it in addition to
    ''' the buttons' Enabled state.
    ''' </summary>
    Private _resolvedOriginIsValid As Boolean
    ''' <summary>
    ''' While True, the radio and text change handlers return at once. This lets the form fill
    ''' fields in code without undoing a resolution it has just made.
    ''' </summary>
    Private _suppressOriginEvents As Boolean

    ''' <summary>
    ''' The order of the calls matters. The form properties are set first, then the controls are
    ''' built, and LoadInitialOrigin runs last because it sets fields and buttons that exist only
    ''' after BuildInterface.
    ''' </summary>
    Public Sub New(request As MapCreationRequest)
        If request Is Nothing Then Throw New ArgumentNullException("request")
        _request = request
        ' The lookup service reads its settings from QRZ_CONFIG.ini in the application's startup
        ' folder, not in the current working directory.
        _qrzService = New QrzLookupService(Path.Combine(Application.StartupPath, "QRZ_CONFIG.ini"))
        InitializeAssistant()
        BuildInterface()
        LoadInitialOrigin()
        ' Focus is set on Shown rather than in the constructor because a control cannot take focus
        ' before the form is visible.
        AddHandler Shown, AddressOf CreateMapAssistantShown
    End Sub

    ''' <summary>
    ''' Sets window chrome and the base font. Child controls that have no explicit font inherit the
    ''' form's font.
    ''' </summary>
    Private Sub InitializeAssistant()
        Text = "DXCompass Create Map Assistant"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.Sizable
        MinimumSize = New Size(1220, 700)
        ClientSize = New Size(1380, 740)
        MaximizeBox = True
        MinimizeBox = False
        ShowInTaskbar = False
        BackColor = LANMEVANHouseStyle.Navy
        ForeColor = Color.White
        Font = LANMEVANHouseStyle.CreateNormalFont(10)
        ' 1100 ms is how long a Copy button keeps its "Copied!" label before the tick handler
        ' resets it.
        _copyResetTimer.Interval = 1100
        AddHandler _copyResetTimer.Tick, AddressOf CopyResetTimerTick
    End Sub

    ''' <summary>
    ''' The outer grid has a 56-pixel header row, a content row that takes all remaining height, and
    ''' an 84-pixel button row. With the form's minimum size, the middle row keeps most of the
    ''' window.
    ''' </summary>
    Private Sub BuildInterface()
        Dim root As New TableLayoutPanel()
        root.Dock = DockStyle.Fill
        root.BackColor = LANMEVANHouseStyle.Navy
        root.ColumnCount = 1
        root.RowCount = 3
        root.Padding = New Padding(14)
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 56))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 84))
        root.Controls.Add(BuildHeader(), 0, 0)
        root.Controls.Add(BuildMainContent(), 0, 1)
        root.Controls.Add(BuildBottomButtons(), 0, 2)
        Controls.Add(root)
    End Sub

    ''' <summary>
    ''' The subtitle uses a fixed-size label with AutoSize off so its single long line is not
    ''' clipped to the width of its text. The Resize handler keeps it stretched to the header.
    ''' </summary>
    Private Function BuildHeader() As Control
        Dim header As New Panel()
        header.Dock = DockStyle.Fill
        header.BackColor = LANMEVANHouseStyle.PanelBlue

        Dim title As New Label()
        title.Text = "CREATE MAP ASSISTANT"
        title.AutoSize = True
        title.ForeColor = LANMEVANHouseStyle.Gold
        title.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        title.Location = New Point(14, 4)

        Dim subtitle As New Label()
        subtitle.Text = "Use the white fields as copy sources for the map website. The checkboxes shown below represent the required final settings and should match the website before the PNG is downloaded."
        subtitle.AutoSize = False
        subtitle.ForeColor = Color.White
        subtitle.Font = LANMEVANHouseStyle.CreateNormalFont(9.5)
        subtitle.Location = New Point(16, 31)
        subtitle.Size = New Size(1325, 22)
        subtitle.TextAlign = ContentAlignment.MiddleLeft
        subtitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        header.Controls.Add(title)
        header.Controls.Add(subtitle)
        ' Keeps 16 pixels of margin on each side, with a floor of 100. For example, a
        ' 1352-pixel-wide header gives a 1320-pixel subtitle.
        AddHandler header.Resize, Sub()
                                      subtitle.Width = Math.Max(100, header.ClientSize.Width - 32)
                                  End Sub
        Return header
    End Function

    ''' <summary>
    ''' Three columns share the width 35/35/30 for the origin, appearance and element groups.
    ''' AutoSize with Dock Top lets the row grow to fit the tallest group.
    ''' </summary>
    Private Function BuildMainContent() As Control
        Dim content As New TableLayoutPanel()
        content.Dock = DockStyle.Top
        content.AutoSize = True
        content.ColumnCount = 3
        content.RowCount = 1
        content.BackColor = LANMEVANHouseStyle.Navy
        content.Margin = New Padding(0, 4, 0, 4)

        content.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 35.0F))
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 35.0F))
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30.0F))

        content.Controls.Add(BuildCenterLocationGroup(), 0, 0)
        content.Controls.Add(BuildAppearanceGroup(), 1, 0)
        content.Controls.Add(BuildMapElementsGroup(), 2, 0)
        Return content
    End Function

    ''' <summary>
    ''' Nine auto-sized rows stack the source radios, the label box, the coordinate copy row, the
    ''' status line and a fixed checkbox. Each control goes into its own row index, 0 to 8.
    ''' </summary>
    Private Function BuildCenterLocationGroup() As Control
        Dim group As GroupBox = CreateSectionGroup("CENTER LOCATION")
        Dim layout As New TableLayoutPanel()
        layout.Dock = DockStyle.Top
        layout.AutoSize = True
        layout.ColumnCount = 1
        layout.RowCount = 9
        layout.BackColor = LANMEVANHouseStyle.Navy
        layout.Padding = New Padding(10)
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        layout.Controls.Add(CreateFieldLabel("Origin source:"), 0, 0)
        layout.Controls.Add(BuildCallsignOriginRow(), 0, 1)
        layout.Controls.Add(BuildGridOriginRow(), 0, 2)
        layout.Controls.Add(CreateFieldLabel("Origin label"), 0, 3)
        ' The origin label starts empty. ProfileCallsign reads it later, so its text becomes the
        ' request's DisplayName.
        _txtOriginLabel = CreateDarkEditableTextBox(String.Empty)
        layout.Controls.Add(_txtOriginLabel, 0, 4)

        layout.Controls.Add(CreateLatLngHeaderRow(), 0, 5)
        layout.Controls.Add(CreateLatLngInputRow(), 0, 6)

        ' This status line is the only feedback about resolution apart from message boxes.
        ' SetResolvedState rewrites its text and turns it green or gold.
        _lblResolutionStatus = New Label() With {
            .AutoSize = False,
            .Dock = DockStyle.Top,
            .Height = 42,
            .ForeColor = Color.LightSteelBlue,
            .Text = "Resolve a callsign or calculate a grid center to continue.",
            .Margin = New Padding(3, 8, 3, 3)
        }
        layout.Controls.Add(_lblResolutionStatus, 0, 7)

        ' This is a display-only checkbox showing a setting that must be off on the website. It is
        ' not linked to any logic here.
        Dim rangeLimit As CheckBox = CreateReadOnlyCheckBox("Limit visible range", False)
        rangeLimit.Margin = New Padding(3, 6, 3, 3)
        layout.Controls.Add(rangeLimit, 0, 8)

        group.Controls.Add(layout)
        Return group
    End Function

    ''' <summary>
    ''' The callsign radio sits in its own row panel, separate from the grid radio. WinForms groups
    ''' radio buttons by parent container, so the two do not clear each other automatically and
    ''' OriginSourceChanged does that instead.
    ''' </summary>
    Private Function BuildCallsignOriginRow() As Control
        Dim row As New TableLayoutPanel()
        row.Dock = DockStyle.Top
        row.AutoSize = True
        row.ColumnCount = 3
        row.Margin = New Padding(0, 3, 0, 3)
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100))

        ' Both radio buttons route through OriginSourceChanged, and their text boxes route through
        ' OriginInputChanged. A change only invalidates the origin when it concerns the source
        ' that is currently selected.
        _radCallsign = New RadioButton() With {
            .Text = "Callsign",
            .AutoSize = True,
            .ForeColor = Color.White,
            .Margin = New Padding(3, 8, 3, 3)
        }
        _txtOriginCallsign = CreateDarkEditableTextBox(String.Empty)
        Dim resolveButton As Button = CreateActionButton("Resolve")
        AddHandler _radCallsign.CheckedChanged, AddressOf OriginSourceChanged
        AddHandler _txtOriginCallsign.TextChanged, AddressOf OriginInputChanged
        AddHandler resolveButton.Click, AddressOf ResolveCallsignClicked

        row.Controls.Add(_radCallsign, 0, 0)
        row.Controls.Add(_txtOriginCallsign, 1, 0)
        row.Controls.Add(resolveButton, 2, 0)
        Return row
    End Function

    ''' <summary>
    ''' Same layout as the callsign row, with a wider button column for the longer "Use Grid Center"
    ''' caption.
    ''' </summary>
    Private Function BuildGridOriginRow() As Control
        Dim row As New TableLayoutPanel()
        row.Dock = DockStyle.Top
        row.AutoSize = True
        row.ColumnCount = 3
        row.Margin = New Padding(0, 3, 0, 8)
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))

        _radGrid = New RadioButton() With {
            .Text = "Grid",
            .AutoSize = True,
            .ForeColor = Color.White,
            .Margin = New Padding(3, 8, 3, 3)
        }
        _txtOriginGrid = CreateDarkEditableTextBox(String.Empty)
        ' Six characters is the only grid length UseGridCenterClicked accepts. The editable box
        ' also forces upper case as the user types.
        _txtOriginGrid.MaxLength = 6
        Dim useGridButton As Button = CreateActionButton("Use Grid Center")
        AddHandler _radGrid.CheckedChanged, AddressOf OriginSourceChanged
        AddHandler _txtOriginGrid.TextChanged, AddressOf OriginInputChanged
        AddHandler useGridButton.Click, AddressOf UseGridCenterClicked

        row.Controls.Add(_radGrid, 0, 0)
        row.Controls.Add(_txtOriginGrid, 1, 0)
        row.Controls.Add(useGridButton, 2, 0)
        Return row
    End Function


    ''' <summary>
    ''' Every value in this group is fixed text, a fixed colour or a read-only checkbox. It shows
    ''' the user what to set on the website and does not feed into the request.
    ''' </summary>
    Private Function BuildAppearanceGroup() As Control
        Dim group As GroupBox = CreateSectionGroup("TITLE & APPEARANCE")
        Dim layout As New TableLayoutPanel()
        layout.Dock = DockStyle.Top
        layout.AutoSize = True
        layout.ColumnCount = 1
        layout.RowCount = 8
        layout.BackColor = LANMEVANHouseStyle.Navy
        layout.Padding = New Padding(10)
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        ' The first row has a fixed 44-pixel height, unlike the auto-sized rows below it, so the
        ' projection name box keeps a steady height.
        layout.Controls.Add(CreateDarkReadOnlyTextBox("Azimuthal Equidistant Projection"), 0, 0)

        Dim showTitle As CheckBox = CreateReadOnlyCheckBox("Show title", False)
        Dim showCoordinates As CheckBox = CreateReadOnlyCheckBox("Show coordinates", False)
        showTitle.Margin = New Padding(3, 10, 3, 0)
        showCoordinates.Margin = New Padding(3, 0, 3, 8)
        layout.Controls.Add(showTitle, 0, 1)
        layout.Controls.Add(showCoordinates, 0, 2)

        Dim sizeRow As New TableLayoutPanel()
        sizeRow.Dock = DockStyle.Top
        sizeRow.ColumnCount = 2
        sizeRow.AutoSize = True
        sizeRow.Margin = New Padding(0, 8, 0, 10)
        sizeRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))
        sizeRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 170))
        Dim imageSizeLabel As Label = CreateFieldLabel("Image size:")
        imageSizeLabel.Margin = New Padding(3, 8, 3, 0)
        ' The DropDownList style blocks typed input, and the list holds a single size, so the
        ' combo can only show "1200px".
        Dim imageSize As New ComboBox()
        imageSize.DropDownStyle = ComboBoxStyle.DropDownList
        imageSize.Width = 150
        imageSize.Margin = New Padding(3)
        imageSize.Items.Add("1200px")
        ' A DropDownList combo shows nothing until an item is selected, so index 0 is chosen at
        ' creation.
        imageSize.SelectedIndex = 0
        sizeRow.Controls.Add(imageSizeLabel, 0, 0)
        sizeRow.Controls.Add(imageSize, 1, 0)
        layout.Controls.Add(sizeRow, 0, 3)

        ' Each row shows the RGB text to copy next to a swatch painted with the same value. For
        ' example, "71,170,240" matches Color.FromArgb(71, 170, 240).
        layout.Controls.Add(CreateColorDisplayRow("Background (Bg):", "0,0,0", Color.Black), 0, 4)
        layout.Controls.Add(CreateColorDisplayRow("Ocean:", "71,170,240", Color.FromArgb(71, 170, 240)), 0, 5)
        layout.Controls.Add(CreateColorDisplayRow("Land:", "221,206,151", Color.FromArgb(221, 206, 151)), 0, 6)
        layout.Controls.Add(CreateSwatchFooter(), 0, 7)

        group.Controls.Add(layout)
        Return group
    End Function

    ''' <summary>
    ''' A top-down flow panel that does not wrap stacks the six fixed checkboxes in one column. Only
    ''' "Ring labels" and "Bearing labels" are shown as checked.
    ''' </summary>
    Private Function BuildMapElementsGroup() As Control
        Dim group As GroupBox = CreateSectionGroup("MAP ELEMENTS")
        Dim layout As New FlowLayoutPanel()
        layout.Dock = DockStyle.Top
        layout.AutoSize = True
        layout.FlowDirection = FlowDirection.TopDown
        layout.WrapContents = False
        layout.AutoScroll = True
        layout.Padding = New Padding(14, 12, 4, 4)
        layout.BackColor = LANMEVANHouseStyle.Navy
        layout.Controls.Add(CreateReadOnlyCheckBox("Lat/long grid", False))
        layout.Controls.Add(CreateReadOnlyCheckBox("Distance rings", False))
        layout.Controls.Add(CreateReadOnlyCheckBox("Ring labels", True))
        layout.Controls.Add(CreateReadOnlyCheckBox("Bearing labels", True))
        layout.Controls.Add(CreateReadOnlyCheckBox("Center marker", False))
        layout.Controls.Add(CreateReadOnlyCheckBox("Scale legend", False))
        group.Controls.Add(layout)
        Return group
    End Function

    ''' <summary>
    ''' Three equal columns hold the website, import and close buttons.
    ''' </summary>
    Private Function BuildBottomButtons() As Control
        Dim buttons As New TableLayoutPanel()
        buttons.Dock = DockStyle.Fill
        buttons.ColumnCount = 3
        buttons.RowCount = 1
        buttons.BackColor = LANMEVANHouseStyle.Navy
        buttons.Padding = New Padding(0, 8, 0, 0)
        For c As Integer = 0 To 2
            buttons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3333F))
        Next

        _btnWebsite = CreateBottomButton("Open Map Website")
        _btnImport = CreateBottomButton("Import Downloaded Map")
        Dim closeButton As Button = CreateBottomButton("Close")
        ' Setting DialogResult to Cancel, together with CancelButton below, makes Esc or a click
        ' on Close end the dialog with Cancel without any click handler.
        closeButton.DialogResult = DialogResult.Cancel
        AddHandler _btnWebsite.Click, AddressOf OpenWebsiteClicked
        AddHandler _btnImport.Click, AddressOf ImportClicked

        buttons.Controls.Add(_btnWebsite, 0, 0)
        buttons.Controls.Add(_btnImport, 1, 0)
        buttons.Controls.Add(closeButton, 2, 0)
        ' Pressing Enter triggers the website button. OpenWebsiteClicked still checks the resolved
        ' flag before acting.
        AcceptButton = _btnWebsite
        CancelButton = closeButton
        Return buttons
    End Function

    ''' <summary>
    ''' Shared factory for the three section frames. AutoSize with Dock Top lets each frame grow to
    ''' fit its inner layout.
    ''' </summary>
    Private Function CreateSectionGroup(caption As String) As GroupBox
        Dim group As New GroupBox()
        group.Text = caption
        group.ForeColor = Color.White
        group.Dock = DockStyle.Top
        group.AutoSize = True
        group.Padding = New Padding(10)
        group.Margin = New Padding(6)
        Return group
    End Function

    Private Function CreateFieldLabel(caption As String) As Label
        Dim label As New Label()
        label.Text = caption
        label.AutoSize = True
        label.ForeColor = Color.White
        label.Margin = New Padding(3, 3, 3, 3)
        Return label
    End Function

    ''' <summary>
    ''' Uses the same column widths as CreateLatLngInputRow so that "Lat" and "Lng" sit above their
    ''' boxes. The empty labels fill the 88-pixel columns over the Copy buttons.
    ''' </summary>
    Private Function CreateLatLngHeaderRow() As Control
        Dim row As New TableLayoutPanel()
        row.Dock = DockStyle.Top
        row.ColumnCount = 4
        row.AutoSize = True
        row.Margin = New Padding(0, 12, 0, 0)
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 32.0F))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 88))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 32.0F))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 88))

        Dim latitude As Label = CreateFieldLabel("Lat")
        Dim longitude As Label = CreateFieldLabel("Lng")

        row.Controls.Add(latitude, 0, 0)
        row.Controls.Add(New Label(), 1, 0)
        row.Controls.Add(longitude, 2, 0)
        row.Controls.Add(New Label(), 3, 0)

        Return row
    End Function

    ''' <summary>
    ''' Builds the two white coordinate boxes, each followed by a Copy button that holds a reference
    ''' to its box in its Tag.
    ''' </summary>
    Private Function CreateLatLngInputRow() As Control
        Dim row As New TableLayoutPanel()
        row.Dock = DockStyle.Top
        row.ColumnCount = 4
        row.AutoSize = True
        row.Margin = New Padding(0, 0, 0, 8)
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 32.0F))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 88))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 32.0F))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 88))

        _txtLatitude = CreateCopyValueTextBox(String.Empty)
        _txtLongitude = CreateCopyValueTextBox(String.Empty)
        Dim latCopy As Button = CreateCopyButton(_txtLatitude)
        Dim lngCopy As Button = CreateCopyButton(_txtLongitude)
        row.Controls.Add(_txtLatitude, 0, 0)
        row.Controls.Add(latCopy, 1, 0)
        row.Controls.Add(_txtLongitude, 2, 0)
        row.Controls.Add(lngCopy, 3, 0)
        Return row
    End Function

    ''' <summary>
    ''' Builds one row with a 155-pixel caption, a read-only value box that stretches, and a
    ''' 56-pixel column for the swatch.
    ''' </summary>
    Private Function CreateColorDisplayRow(caption As String, value As String, swatchColor As Color) As Control
        Dim row As New TableLayoutPanel()
        row.Dock = DockStyle.Top
        row.ColumnCount = 3
        row.AutoSize = True
        row.Margin = New Padding(0, 4, 0, 4)
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 155))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 56))

        Dim label As Label = CreateFieldLabel(caption)
        label.Margin = New Padding(3, 9, 3, 0)
        Dim valueBox As TextBox = CreateDarkReadOnlyTextBox(value)
        Dim swatch As Panel = CreateColorSwatch(swatchColor)
        row.Controls.Add(label, 0, 0)
        row.Controls.Add(valueBox, 1, 0)
        row.Controls.Add(swatch, 2, 0)
        Return row
    End Function

    Private Function CreateSwatchFooter() As Control
        Dim row As New TableLayoutPanel()
        row.Dock = DockStyle.Top
        row.ColumnCount = 4
        row.AutoSize = True
        row.Margin = New Padding(0, 12, 0, 0)
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 56))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 60))
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 56))

        Dim bordersLabel As Label = CreateFieldLabel("Borders:")
        Dim gridLabel As Label = CreateFieldLabel("Grid:")
        bordersLabel.Margin = New Padding(3, 9, 3, 0)
        gridLabel.Margin = New Padding(12, 9, 3, 0)
        row.Controls.Add(bordersLabel, 0, 0)
        row.Controls.Add(CreateColorSwatch(Color.FromArgb(70, 88, 52)), 1, 0)
        row.Controls.Add(gridLabel, 2, 0)
        row.Controls.Add(CreateColorSwatch(Color.DimGray), 3, 0)
        Return row
    End Function

    ''' <summary>
    ''' A fixed 40 by 34 panel whose only job is to show the given colour behind a thin border.
    ''' </summary>
    Private Function CreateColorSwatch(swatchColor As Color) As Panel
        Dim swatch As New Panel()
        swatch.Width = 40
        swatch.Height = 34
        swatch.BackColor = swatchColor
        swatch.BorderStyle = BorderStyle.FixedSingle
        swatch.Margin = New Padding(8, 3, 3, 3)
        Return swatch
    End Function

    ''' <summary>
    ''' White, read-only boxes hold the values meant to be copied. ReadOnly keeps the user from
    ''' editing them, so they change only when the form writes a resolved origin.
    ''' </summary>
    Private Function CreateCopyValueTextBox(value As String) As TextBox
        Dim textBox As New TextBox()
        textBox.Text = value
        textBox.ReadOnly = True
        textBox.Dock = DockStyle.Fill
        textBox.BackColor = Color.White
        textBox.ForeColor = Color.Black
        textBox.BorderStyle = BorderStyle.FixedSingle
        textBox.TextAlign = HorizontalAlignment.Left
        textBox.Margin = New Padding(3)
        textBox.Font = New Font("Segoe UI", 10, FontStyle.Regular)
        Return textBox
    End Function

    ''' <summary>
    ''' Dark read-only boxes show fixed reference text, in contrast to the white copy sources.
    ''' </summary>
    Private Function CreateDarkReadOnlyTextBox(value As String) As TextBox
        Dim textBox As New TextBox()
        textBox.Text = value
        textBox.ReadOnly = True
        textBox.Dock = DockStyle.Fill
        textBox.BackColor = Color.FromArgb(16, 22, 34)
        textBox.ForeColor = Color.White
        textBox.BorderStyle = BorderStyle.FixedSingle
        textBox.Margin = New Padding(3)
        textBox.Font = New Font("Segoe UI", 10, FontStyle.Regular)
        Return textBox
    End Function

    ''' <summary>
    ''' These are the only editable fields: callsign, grid and label. Each forces upper case as the
    ''' user types.
    ''' </summary>
    Private Function CreateDarkEditableTextBox(value As String) As TextBox
        Dim textBox As New TextBox()
        textBox.Text = value
        ' Upper-case entry matches the ToUpperInvariant normalisation used in the resolve handlers
        ' and in ProfileCallsign.
        textBox.CharacterCasing = CharacterCasing.Upper
        textBox.Dock = DockStyle.Fill
        textBox.BackColor = Color.FromArgb(16, 22, 34)
        textBox.ForeColor = Color.White
        textBox.BorderStyle = BorderStyle.FixedSingle
        textBox.Margin = New Padding(3)
        textBox.Font = New Font("Segoe UI", 10, FontStyle.Regular)
        Return textBox
    End Function

    ''' <summary>
    ''' Resets the form to an empty, unresolved callsign origin. Suppression is on during the
    ''' resets, so the change handlers do not each post their own status message.
    ''' </summary>
    Private Sub LoadInitialOrigin()
        _suppressOriginEvents = True
        _radCallsign.Checked = True
        _radGrid.Checked = False
        _txtOriginCallsign.Text = String.Empty
        _txtOriginGrid.Text = String.Empty
        _txtOriginLabel.Text = String.Empty
        _txtLatitude.Text = String.Empty
        _txtLongitude.Text = String.Empty
        _suppressOriginEvents = False
        ' Called after suppression ends so the buttons start disabled and the status line shows
        ' the opening prompt.
        SetResolvedState(False, "Enter a map origin callsign and click Resolve.")
    End Sub

    Private Sub CreateMapAssistantShown(sender As Object, e As EventArgs)
        _txtOriginCallsign.Focus()
    End Sub

    ''' <summary>
    ''' The custom format puts an explicit sign on non-zero values, shows up to six decimals with no
    ''' trailing zeros, and prints an exact zero as "0". For example, 33.5 gives "+33.5",
    ''' -117.1234567 gives "-117.123457", and 0 gives "0".
    ''' </summary>
    Private Shared Function FormatCoordinate(value As Double) As String
        Return value.ToString("+#0.######;-#0.######;0", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Gives the two radios mutual exclusion by hand, because they live in different containers,
    ''' and invalidates any earlier resolution when the source changes.
    ''' </summary>
    Private Sub OriginSourceChanged(sender As Object, e As EventArgs)
        If _suppressOriginEvents Then Return
        Dim radio As RadioButton = TryCast(sender, RadioButton)
        ' Each switch raises CheckedChanged twice, once for the radio being checked and once for
        ' the radio being cleared. Only the checked one does the work.
        If radio Is Nothing OrElse Not radio.Checked Then Return
        ' Suppression is set so that clearing the other radio does not re-enter this handler.
        _suppressOriginEvents = True
        If ReferenceEquals(radio, _radCallsign) Then
            _radGrid.Checked = False
        ElseIf ReferenceEquals(radio, _radGrid) Then
            _radCallsign.Checked = False
        End If
        _suppressOriginEvents = False
        ' Switching source means the displayed coordinates may no longer match the selected
        ' source, so the user must resolve again.
        SetResolvedState(False, "The origin source changed. Resolve the callsign or use the grid center.")
    End Sub

    ''' <summary>
    ''' An edit only invalidates the origin when it is made in the text box of the selected source.
    ''' For example, typing a grid while Callsign is selected leaves the callsign resolution in
    ''' place.
    ''' </summary>
    Private Sub OriginInputChanged(sender As Object, e As EventArgs)
        If _suppressOriginEvents Then Return
        If (ReferenceEquals(sender, _txtOriginCallsign) AndAlso _radCallsign.Checked) OrElse (ReferenceEquals(sender, _txtOriginGrid) AndAlso _radGrid.Checked) Then
            SetResolvedState(False, "The origin was edited. Resolve it again before continuing.")
        End If
    End Sub

    ''' <summary>
    ''' Looks up the callsign and keeps the returned coordinates as the origin. The grid is taken
    ''' from the result when it is valid, otherwise it is derived from the coordinates.
    ''' </summary>
    Private Sub ResolveCallsignClicked(sender As Object, e As EventArgs)
        Dim callsign As String = _txtOriginCallsign.Text.Trim().ToUpperInvariant()
        If callsign.Length = 0 Then
            ShowOriginWarning("Enter a map origin callsign.")
            Return
        End If

        ' The lookup runs on the UI thread, so the form does not respond until it returns. Finally
        ' restores the cursor even when Lookup throws, and the exception still propagates.
        Cursor = Cursors.WaitCursor
        Dim result As QrzLookupResult = Nothing
        Try
            result = _qrzService.Lookup(callsign)
        Finally
            Cursor = Cursors.Default
        End Try

        ' The result counts as usable only if a result object exists, Success is set, and both
        ' coordinates have values. The service's own error text replaces the generic message when
        ' one is given.
        If result Is Nothing OrElse Not result.Success OrElse Not result.Latitude.HasValue OrElse Not result.Longitude.HasValue Then
            Dim message As String = "QRZ lookup did not return a usable location."
            If result IsNot Nothing AndAlso Not String.IsNullOrEmpty(result.ErrorMessage) Then
                message = result.ErrorMessage
            End If
            SetResolvedState(False, message)
            ShowOriginWarning(message)
            Return
        End If

        ' A null grid from the lookup becomes an empty string before trimming, so it falls through
        ' to the recalculation below.
        Dim grid As String = If(result.Grid, String.Empty).Trim().ToUpperInvariant()
        Dim center As GeoCoordinate = Nothing
        Dim normalizedGrid As String = String.Empty
        ' A returned grid is kept only if it is six characters long and TryGetGridCenter accepts
        ' it. Any other value, such as a four-character grid, is replaced by a grid computed from
        ' the looked-up coordinates. The map still uses the looked-up coordinates, not the grid
        ' centre.
        If grid.Length <> 6 OrElse Not MaidenheadCalculator.TryGetGridCenter(grid, center, normalizedGrid) Then
            grid = MaidenheadCalculator.GetGridFromCoordinates(result.Latitude.Value, result.Longitude.Value)
        End If

        ' Suppression covers these writes because changing the callsign and grid text would
        ' otherwise fire OriginInputChanged and undo the resolution.
        _suppressOriginEvents = True
        _radCallsign.Checked = True
        _radGrid.Checked = False
        _txtOriginCallsign.Text = callsign
        _txtOriginGrid.Text = grid
        _txtOriginLabel.Text = callsign
        _txtLatitude.Text = FormatCoordinate(result.Latitude.Value)
        _txtLongitude.Text = FormatCoordinate(result.Longitude.Value)
        _suppressOriginEvents = False

        ' The request is updated before the state is marked valid, so any import triggered later
        ' reads the new values. The label was just set to the callsign, so DisplayName becomes the
        ' callsign.
        UpdateRequest(callsign, grid, result.Latitude.Value, result.Longitude.Value)
        SetResolvedState(True, callsign & " resolved to " & grid & " — " & FormatCoordinate(result.Latitude.Value) & ", " & FormatCoordinate(result.Longitude.Value))
    End Sub

    ''' <summary>
    ''' Uses the centre of a six-character grid as the origin. This clears the callsign in the
    ''' request, but the callsign text box keeps its contents.
    ''' </summary>
    Private Sub UseGridCenterClicked(sender As Object, e As EventArgs)
        Dim grid As String = _txtOriginGrid.Text.Trim().ToUpperInvariant()
        ' The length is checked before TryGetGridCenter, so four-character grids are rejected with
        ' the same message as malformed ones.
        If grid.Length <> 6 Then
            ShowOriginWarning("Enter a valid six-character Maidenhead grid, such as DM79HM.")
            Return
        End If

        Dim center As GeoCoordinate = Nothing
        Dim normalizedGrid As String = String.Empty
        If Not MaidenheadCalculator.TryGetGridCenter(grid, center, normalizedGrid) Then
            ShowOriginWarning("Enter a valid six-character Maidenhead grid, such as DM79HM.")
            Return
        End If

        ' Suppression stops the radio and grid-text writes from resetting the state this handler
        ' is about to set.
        _suppressOriginEvents = True
        _radGrid.Checked = True
        _radCallsign.Checked = False
        _txtOriginGrid.Text = grid
        ' A label the user has already typed is kept. Only an empty label is filled with the grid,
        ' and that value then becomes the request's DisplayName.
        If _txtOriginLabel.Text.Trim().Length = 0 Then _txtOriginLabel.Text = grid
        _txtLatitude.Text = FormatCoordinate(center.Latitude)
        _txtLongitude.Text = FormatCoordinate(center.Longitude)
        _suppressOriginEvents = False

        ' An empty callsign in the request marks this origin as grid-based. The coordinates are
        ' the centre returned by TryGetGridCenter.
        UpdateRequest(String.Empty, grid, center.Latitude, center.Longitude)
        SetResolvedState(True, grid & " center calculated — " & FormatCoordinate(center.Latitude) & ", " & FormatCoordinate(center.Longitude))
    End Sub

    ''' <summary>
    ''' Overwrites all five request fields together, so values from an earlier resolution do not
    ''' carry over. DisplayName comes from the label box as it is at the time of the call.
    ''' </summary>
    Private Sub UpdateRequest(callsign As String, grid As String, latitude As Double, longitude As Double)
        _request.Callsign = callsign
        _request.Grid = grid
        _request.Latitude = latitude
        _request.Longitude = longitude
        _request.DisplayName = ProfileCallsign
    End Sub

    ''' <summary>
    ''' The one place that sets the resolved flag. It enables or disables both action buttons
    ''' together and colours the status green when valid and gold when not.
    ''' </summary>
    Private Sub SetResolvedState(isValid As Boolean, statusText As String)
        _resolvedOriginIsValid = isValid
        _btnWebsite.Enabled = isValid
        _btnImport.Enabled = isValid
        _lblResolutionStatus.Text = statusText
        _lblResolutionStatus.ForeColor = If(isValid, LANMEVANHouseStyle.StatusGreen, Color.Gold)
    End Sub

    ''' <summary>
    ''' Always clears the resolved state before showing the message, so every warning also disables
    ''' the website and import buttons.
    ''' </summary>
    Private Sub ShowOriginWarning(message As String)
        SetResolvedState(False, message)
        MessageBox.Show(Me, message, "Create Map Origin", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' The source box is stored in Tag so that one shared click handler can serve every Copy
    ''' button.
    ''' </summary>
    Private Function CreateCopyButton(sourceTextBox As TextBox) As Button
        Dim button As New Button()
        button.Text = "Copy"
        button.Width = 76
        button.Height = 34
        button.Tag = sourceTextBox
        button.Margin = New Padding(10, 3, 3, 3)
        LANMEVANHouseStyle.StyleButton(button)
        AddHandler button.Click, AddressOf CopyValueClicked
        Return button
    End Function

    ''' <summary>
    ''' Copies the text of the box stored in the button's Tag and shows "Copied!" on the button
    ''' until the shared timer fires.
    ''' </summary>
    Private Sub CopyValueClicked(sender As Object, e As EventArgs)
        Dim button As Button = TryCast(sender, Button)
        If button Is Nothing Then Return
        Dim sourceTextBox As TextBox = TryCast(button.Tag, TextBox)
        ' Clipboard.SetText rejects an empty string, so an empty or missing source gives a beep
        ' instead of a copy.
        If sourceTextBox Is Nothing OrElse sourceTextBox.Text.Length = 0 Then
            System.Media.SystemSounds.Beep.Play()
            Return
        End If

        Clipboard.SetText(sourceTextBox.Text)
        ' If a different button still shows "Copied!", its label is restored now, so at most one
        ' button shows it at a time.
        If _lastCopyButton IsNot Nothing AndAlso Not ReferenceEquals(_lastCopyButton, button) Then
            _lastCopyButton.Text = "Copy"
        End If
        _lastCopyButton = button
        button.Text = "Copied!"
        ' Stopping and then starting restarts the interval, so the label lasts a full 1100 ms
        ' after the latest click.
        _copyResetTimer.Stop()
        _copyResetTimer.Start()
    End Sub

    ''' <summary>
    ''' The timer fires once per copy: it stops itself, then restores and forgets the last button.
    ''' </summary>
    Private Sub CopyResetTimerTick(sender As Object, e As EventArgs)
        _copyResetTimer.Stop()
        If _lastCopyButton IsNot Nothing Then
            _lastCopyButton.Text = "Copy"
            _lastCopyButton = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Bottom buttons fill their equal-width cells. Margins keep a 20-pixel gap between neighbours.
    ''' </summary>
    Private Function CreateBottomButton(caption As String) As Button
        Dim button As New Button()
        button.Text = caption
        button.Dock = DockStyle.Fill
        button.Height = 46
        button.Margin = New Padding(10, 4, 10, 4)
        LANMEVANHouseStyle.StyleButton(button)
        Return button
    End Function

    ''' <summary>
    ''' Smaller buttons used inside the origin rows. Dock Fill lets each one fill its fixed-width
    ''' column.
    ''' </summary>
    Private Function CreateActionButton(caption As String) As Button
        Dim button As New Button()
        button.Text = caption
        button.Dock = DockStyle.Fill
        button.Height = 34
        button.Margin = New Padding(8, 3, 3, 3)
        LANMEVANHouseStyle.StyleButton(button)
        Return button
    End Function

    ''' <summary>
    ''' With AutoCheck off, clicks do not toggle the box, so it always shows the value it was
    ''' created with.
    ''' </summary>
    Private Function CreateReadOnlyCheckBox(caption As String, checkedValue As Boolean) As CheckBox
        Dim checkBox As New CheckBox()
        checkBox.Text = caption
        checkBox.Checked = checkedValue
        checkBox.AutoCheck = False
        checkBox.AutoSize = True
        checkBox.ForeColor = Color.White
        checkBox.BackColor = Color.Transparent
        checkBox.Margin = New Padding(3, 8, 3, 8)
        Return checkBox
    End Function

    ''' <summary>
    ''' Opens the map website only when an origin is resolved. A failure to start the browser is
    ''' reported to the user and is not rethrown.
    ''' </summary>
    Private Sub OpenWebsiteClicked(sender As Object, e As EventArgs)
        If Not _resolvedOriginIsValid Then
            ShowOriginWarning("Resolve a callsign or calculate a grid center before opening the map website.")
            Return
        End If

        Try
            ' The address is passed as the file to start, so it opens with the system's default
            ' handler for web links.
            Process.Start("https://azimuthalmap.com")
        Catch ex As Exception
            MessageBox.Show(Me, "DXCompass could not open the map website." & Environment.NewLine & Environment.NewLine & ex.Message, "Create Map Assistant", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Guards on the resolved flag, then leaves the import to subscribers of ImportRequested, which
    ''' read the already-updated request.
    ''' </summary>
    Private Sub ImportClicked(sender As Object, e As EventArgs)
        If Not _resolvedOriginIsValid Then
            ShowOriginWarning("Resolve a callsign or calculate a grid center before importing a map.")
            Return
        End If
        RaiseEvent ImportRequested(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Returns the origin label trimmed and in upper case. UpdateRequest copies it into
    ''' DisplayName, so it reflects the label at the moment of resolution.
    ''' </summary>
    Public ReadOnly Property ProfileCallsign As String
        Get
            ' Returns an empty string if the label box has not been created yet, instead of
            ' failing.
            If _txtOriginLabel Is Nothing Then Return String.Empty
            Return _txtOriginLabel.Text.Trim().ToUpperInvariant()
        End Get
    End Property
End Class
