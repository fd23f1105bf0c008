Partial Class frmCreateMap
    Inherits Form

    Private _radCallsign As RadioButton
    Private _radGrid As RadioButton
    Private _txtOriginCallsign As TextBox
    Private _txtOriginGrid As TextBox
    Private _txtOriginLabel As TextBox
    Private _txtLatitude As TextBox
    Private _txtLongitude As TextBox
    Private _lblResolutionStatus As Label
    Private _btnWebsite As Button
    Private _btnImport As Button
End Class
