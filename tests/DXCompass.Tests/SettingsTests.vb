''' <summary>
''' Drives frmSettings against the config file at ConfigPath, opening it through OpenSettings with
''' fixed AppSettings and the cty.csv entities. OK must write the callsign and grid upper-cased
''' along with the edited display values, while the Map keys the dialog does not edit and an
''' unrelated [MapView] section stay in the file. An invalid grid keeps the dialog open and shows
''' the grid rule's message, and Cancel then leaves the file exactly as before. WhenModal is set up
''' before btnSettings is clicked so the modal dialog gets answered, and afterwards the main window
''' shows kilometres first and no long-path heading.
''' </summary>
Public Class SettingsTests

    Private Shared Function OpenSettings() As frmSettings
        Dim settings As New AppSettings With {
            .Callsign = "LANMEVAN", .HomeGrid = "DM79", .CountryFile = "cty.csv", .DistanceUnits = "Miles",
            .ShowLongPath = True, .ShowLocalTime = True, .ShowUtcTime = True, .ShowDxTime = True,
            .ShowSeconds = True, .ShowDxDate = True, .StartupEntity = String.Empty}
        Dim dialog As New frmSettings(ConfigPath(), settings, CtyCsvReader.LoadEntities(Path.Combine(Application.StartupPath, "cty.csv")))
        dialog.Show()
        Return dialog
    End Function

    <Fact>
    Sub OkWritesTheSettingsAndKeepsTheOtherSections()
        ResetStartupFolder()
        File.AppendAllLines(ConfigPath(), {"[MapView]", "Left=40"})
        Using dialog As frmSettings = OpenSettings()
            Member(Of TextBox)(dialog, "txtCallsign").Text = "k1abc"
            Member(Of TextBox)(dialog, "txtHomeGrid").Text = "fn31pr"
            Member(Of ComboBox)(dialog, "cboDistanceUnits").SelectedItem = "Kilometers"
            Member(Of NumericUpDown)(dialog, "nudHeadingDecimals").Value = 2
            Member(Of ComboBox)(dialog, "cboStartupEntity").SelectedItem = "Japan"
            Member(Of CheckBox)(dialog, "chkUse24HourClock").Checked = True
            CType(dialog.AcceptButton, Button).PerformClick()
            Assert.Equal(DialogResult.OK, dialog.DialogResult)
        End Using

        Dim ini As IniFile = ReadConfig()
        Assert.Equal("K1ABC", ini.GetString("Station", "Callsign", ""))
        Assert.Equal("FN31PR", ini.GetString("Station", "HomeGrid", ""))
        Assert.Equal("Kilometers", ini.GetString("Display", "DistanceUnits", ""))
        Assert.Equal(2, ini.GetInteger("Display", "HeadingDecimals", 0))
        Assert.Equal("Japan", ini.GetString("Display", "StartupEntity", ""))
        Assert.True(ini.GetBoolean("Display", "Use24HourClock", False))
        Assert.Equal("DM79HM", ini.GetString("Map", "ActiveProfile", ""))
        Assert.True(ini.GetBoolean("Map", "ShowGrayline", False))
        Assert.Equal(40, ini.GetInteger("MapView", "Left", 0))
    End Sub

    <Fact>
    Sub BadGridIsRefusedAndCancelWritesNothing()
        ResetStartupFolder()
        Dim before As String = File.ReadAllText(ConfigPath())
        Using dialog As frmSettings = OpenSettings()
            Member(Of TextBox)(dialog, "txtHomeGrid").Text = "XX99"
            CType(dialog.AcceptButton, Button).PerformClick()
            Assert.Equal(DialogResult.None, dialog.DialogResult)
            Assert.True(dialog.Visible)
            Assert.Equal("The Maidenhead field letters are invalid.", Text(dialog, "lblValidation"))

            CType(dialog.CancelButton, Button).PerformClick()
            Assert.Equal(DialogResult.Cancel, dialog.DialogResult)
        End Using
        Assert.Equal(before, File.ReadAllText(ConfigPath()))
    End Sub

    <Fact>
    Sub MainWindowReloadsAfterOk()
        ResetStartupFolder()
        Using form As frmMain = ShowMain()
            WhenModal(Sub(dialog)
                          Member(Of ComboBox)(dialog, "cboDistanceUnits").SelectedItem = "Kilometers"
                          Member(Of CheckBox)(dialog, "chkShowLongPath").Checked = False
                          CType(dialog.AcceptButton, Button).PerformClick()
                      End Sub)
            Click(form, "btnSettings")
            Assert.EndsWith(" km", Text(form, "lblDistancePrimary"))
            Assert.EndsWith(" mi", Text(form, "lblDistanceSecondary"))
            Assert.Equal(String.Empty, Text(form, "lblLongHeading"))
        End Using
    End Sub

End Class
