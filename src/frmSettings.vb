Imports System.Globalization

''' <summary>
''' Edits every AppSettings value. OK writes them into config.ini with the main window's
''' SetConfigurationValues rules, so every other line and section stays as it was, and closes with
''' DialogResult.OK; Cancel or Escape writes nothing.
''' </summary>
Public Class frmSettings
    Inherits Form

    ''' <summary>
    ''' The config.ini path that OkClicked writes to; starting values come from the AppSettings
    ''' argument, not from this file.
    ''' </summary>
    Private ReadOnly _configurationPath As String
    ''' <summary>
    ''' The editing controls are kept as fields because the constructor creates them and OkClicked
    ''' reads them back.
    ''' </summary>
    Private txtCallsign As TextBox
    Private txtHomeGrid As TextBox
    Private txtCountryFile As TextBox
    Private cboDistanceUnits As ComboBox
    Private nudHeadingDecimals As NumericUpDown
    Private cboStartupEntity As ComboBox
    Private chkShowLongPath As CheckBox
    Private chkShowLocalTime As CheckBox
    Private chkShowUtcTime As CheckBox
    Private chkShowDxTime As CheckBox
    Private chkShowSeconds As CheckBox
    Private chkUse24HourClock As CheckBox
    Private chkShowDxDate As CheckBox
    Private lblValidation As Label

    Public Sub New(configurationPath As String, settings As AppSettings, entities As IEnumerable(Of DxccEntity))
        _configurationPath = configurationPath

        Text = "DXCompass Settings"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(640, 520)
        BackColor = LANMEVANHouseStyle.Navy
        ForeColor = Color.White
        Font = LANMEVANHouseStyle.CreateNormalFont(9.0F)

        Dim root As New TableLayoutPanel()
        root.Dock = DockStyle.Fill
        root.BackColor = LANMEVANHouseStyle.Navy
        root.ColumnCount = 1
        root.RowCount = 4
        root.Padding = New Padding(10)
        ' Root rows: 110 pixels for the two station rows, the rest of the height for the eleven
        ' display rows, 30 for the validation text and 50 for the buttons.
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 110.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 50.0F))
        Controls.Add(root)

        Dim station As TableLayoutPanel = AddGroup(root, "STATION", 0, 2)
        txtCallsign = AddTextRow(station, 0, "Callsign:", settings.Callsign)
        ' OkClicked uppercases the callsign and grid again with the invariant culture, so the
        ' saved values are upper case either way.
        txtCallsign.CharacterCasing = CharacterCasing.Upper
        txtHomeGrid = AddTextRow(station, 1, "Home Grid:", settings.HomeGrid)
        txtHomeGrid.CharacterCasing = CharacterCasing.Upper

        ' Eleven rows, one for each row index 0 to 10 used below; adding a field needs a larger
        ' count.
        Dim display As TableLayoutPanel = AddGroup(root, "REFERENCE AND DISPLAY", 1, 11)
        txtCountryFile = AddTextRow(display, 0, "Country File:", settings.CountryFile)

        cboDistanceUnits = New ComboBox()
        cboDistanceUnits.DropDownStyle = ComboBoxStyle.DropDownList
        cboDistanceUnits.Items.AddRange(New Object() {"Miles", "Kilometers"})
        ' Item order matters: index 0 is Miles and 1 is Kilometers, and OkClicked saves the
        ' selected item's text as DistanceUnits.
        cboDistanceUnits.SelectedIndex = If(frmMain.UsesKilometers(settings), 1, 0)
        AddRow(display, 1, "Distance Units:", cboDistanceUnits)

        nudHeadingDecimals = New NumericUpDown()
        nudHeadingDecimals.Minimum = 0
        nudHeadingDecimals.Maximum = 2
        ' NumericUpDown throws when Value falls outside Minimum and Maximum, so the saved count is
        ' clamped first; a stored 5 shows as 2 and a stored -1 as 0, and OK saves the clamped
        ' value.
        nudHeadingDecimals.Value = Math.Max(0, Math.Min(2, settings.HeadingDecimals))
        AddRow(display, 2, "Heading Decimals:", nudHeadingDecimals)

        ' The blank first item means the first entity of the list.
        cboStartupEntity = New ComboBox()
        cboStartupEntity.DropDownStyle = ComboBoxStyle.DropDownList
        cboStartupEntity.Items.Add(String.Empty)
        For Each entity As DxccEntity In entities
            cboStartupEntity.Items.Add(entity.EntityName)
            ' Names match ignoring case, and each match overwrites the selection, so of two
            ' entities with the same name the later one is chosen; OK saves the list's spelling.
            If String.Equals(entity.EntityName, settings.StartupEntity, StringComparison.OrdinalIgnoreCase) Then
                cboStartupEntity.SelectedIndex = cboStartupEntity.Items.Count - 1
            End If
        Next
        ' An empty or unknown saved name selects the blank item, so OK replaces an unknown
        ' StartupEntity with empty text.
        If cboStartupEntity.SelectedIndex < 0 Then cboStartupEntity.SelectedIndex = 0
        AddRow(display, 3, "Startup Entity:", cboStartupEntity)

        ' Check rows carry their caption on the box in column 1 and leave column 0 empty.
        chkShowLongPath = AddCheckRow(display, 4, "Show long path", settings.ShowLongPath)
        chkShowLocalTime = AddCheckRow(display, 5, "Show local time", settings.ShowLocalTime)
        chkShowUtcTime = AddCheckRow(display, 6, "Show UTC time", settings.ShowUtcTime)
        chkShowDxTime = AddCheckRow(display, 7, "Show DX time", settings.ShowDxTime)
        chkShowSeconds = AddCheckRow(display, 8, "Show seconds", settings.ShowSeconds)
        chkUse24HourClock = AddCheckRow(display, 9, "24-hour clock", settings.Use24HourClock)
        chkShowDxDate = AddCheckRow(display, 10, "Show DX date", settings.ShowDxDate)

        ' Stays empty until OkClicked refuses a home grid.
        lblValidation = New Label()
        lblValidation.Dock = DockStyle.Fill
        lblValidation.ForeColor = LANMEVANHouseStyle.Gold
        lblValidation.Font = LANMEVANHouseStyle.CreateLabelFont(9.0F)
        lblValidation.TextAlign = ContentAlignment.MiddleLeft
        root.Controls.Add(lblValidation, 0, 2)

        Dim buttons As New TableLayoutPanel()
        buttons.Dock = DockStyle.Fill
        buttons.ColumnCount = 2
        buttons.RowCount = 1
        buttons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        buttons.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        Dim okButton As Button = CreateDialogButton("OK")
        Dim cancelButtonControl As Button = CreateDialogButton("Cancel")
        ' Cancel closes the modal dialog through its DialogResult alone; OK has none, so it closes
        ' only when OkClicked sets the form's DialogResult.
        cancelButtonControl.DialogResult = DialogResult.Cancel
        AddHandler okButton.Click, AddressOf OkClicked
        buttons.Controls.Add(okButton, 0, 0)
        buttons.Controls.Add(cancelButtonControl, 1, 0)
        root.Controls.Add(buttons, 0, 3)
        ' Enter clicks OK, so the grid check also runs from the keyboard; Escape acts as Cancel.
        AcceptButton = okButton
        CancelButton = cancelButtonControl
    End Sub

    ''' <summary>
    ''' A home grid that does not resolve is refused with its message, and the dialog stays open,
    ''' because the next load of config.ini would fail on it.
    ''' </summary>
    Private Sub OkClicked(sender As Object, e As EventArgs)
        ' Trimmed and uppercased before the check, so the text validated is exactly the text
        ' saved.
        Dim homeGrid As String = txtHomeGrid.Text.Trim().ToUpperInvariant()
        Dim center As GeoCoordinate = Nothing
        Dim validationMessage As String = String.Empty
        If Not MaidenheadCalculator.TryGetGridCenter(homeGrid, center, validationMessage) Then
            lblValidation.Text = validationMessage
            ' Returning without setting DialogResult keeps the dialog open with the edits intact
            ' and nothing written.
            txtHomeGrid.Focus()
            Return
        End If

        ' Station, Reference and Display are written by separate calls, all after the grid check,
        ' so a refused grid writes nothing.
        frmMain.SetConfigurationValues(_configurationPath, "Station", New Dictionary(Of String, String) From {
            {"Callsign", txtCallsign.Text.Trim().ToUpperInvariant()},
            {"HomeGrid", homeGrid}
        })
        frmMain.SetConfigurationValues(_configurationPath, "Reference", New Dictionary(Of String, String) From {
            {"CountryFile", txtCountryFile.Text.Trim()}
        })
        ' Booleans are written as True or False and the decimal count in the invariant culture,
        ' which IniFile.GetBoolean and GetInteger read back; the blank startup item is saved as
        ' empty text.
        frmMain.SetConfigurationValues(_configurationPath, "Display", New Dictionary(Of String, String) From {
            {"DistanceUnits", CStr(cboDistanceUnits.SelectedItem)},
            {"ShowLongPath", chkShowLongPath.Checked.ToString()},
            {"HeadingDecimals", CInt(nudHeadingDecimals.Value).ToString(CultureInfo.InvariantCulture)},
            {"ShowLocalTime", chkShowLocalTime.Checked.ToString()},
            {"ShowUtcTime", chkShowUtcTime.Checked.ToString()},
            {"ShowDxTime", chkShowDxTime.Checked.ToString()},
            {"ShowSeconds", chkShowSeconds.Checked.ToString()},
            {"Use24HourClock", chkUse24HourClock.Checked.ToString()},
            {"ShowDxDate", chkShowDxDate.Checked.ToString()},
            {"StartupEntity", CStr(cboStartupEntity.SelectedItem)}
        })

        ' On a form shown with ShowDialog this closes it and makes ShowDialog return OK.
        DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Adds a group box filling the given root row, holding a label-and-field table of equal rows.
    ''' </summary>
    Private Shared Function AddGroup(root As TableLayoutPanel, title As String, row As Integer, rows As Integer) As TableLayoutPanel
        Dim group As New GroupBox()
        group.Text = title
        group.Dock = DockStyle.Fill
        LANMEVANHouseStyle.StyleGroupBox(group)

        Dim table As New TableLayoutPanel()
        table.Dock = DockStyle.Fill
        table.ColumnCount = 2
        table.RowCount = rows
        table.Padding = New Padding(8, 4, 8, 4)
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        For rowIndex As Integer = 0 To rows - 1
            ' Rows share the height equally: 50 percent each for the two station rows, about 9.09
            ' percent each for the eleven display rows.
            table.RowStyles.Add(New RowStyle(SizeType.Percent, CSng(100.0 / rows)))
        Next

        group.Controls.Add(table)
        root.Controls.Add(group, 0, row)
        Return table
    End Function

    ''' <summary>
    ''' The caption goes in column 0 through frmMain.AddPlainLabel and the field fills column 1 of
    ''' the same row.
    ''' </summary>
    Private Shared Sub AddRow(table As TableLayoutPanel, row As Integer, caption As String, field As Control)
        frmMain.AddPlainLabel(table, caption, 0, row)

        field.Dock = DockStyle.Fill
        field.Margin = New Padding(3, 1, 3, 1)
        ' Set after AddTextRow's StyleInputField call, so this font replaces any font that styling
        ' gave a text box.
        field.Font = LANMEVANHouseStyle.CreateNormalFont(9.0F)
        table.Controls.Add(field, 1, row)
    End Sub

    Private Shared Function AddTextRow(table As TableLayoutPanel, row As Integer, caption As String, value As String) As TextBox
        Dim box As New TextBox()
        LANMEVANHouseStyle.StyleInputField(box)
        box.Text = If(value, String.Empty)
        AddRow(table, row, caption, box)
        Return box
    End Function

    Private Shared Function AddCheckRow(table As TableLayoutPanel, row As Integer, caption As String, value As Boolean) As CheckBox
        Dim check As New CheckBox()
        check.Text = caption
        check.Checked = value
        check.ForeColor = Color.White
        check.BackColor = Color.Transparent
        check.Dock = DockStyle.Fill
        check.Margin = New Padding(3, 0, 3, 0)
        table.Controls.Add(check, 1, row)
        Return check
    End Function

    Private Shared Function CreateDialogButton(text As String) As Button
        Dim button As New Button()
        button.Text = text
        button.Dock = DockStyle.Fill
        ' The 40-pixel side margins keep each button narrower than its half-width cell.
        button.Margin = New Padding(40, 8, 40, 4)
        LANMEVANHouseStyle.StyleButton(button)
        Return button
    End Function

End Class
