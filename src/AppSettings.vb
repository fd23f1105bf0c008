''' <summary>
''' Holds user preferences as plain settable properties with no defaults or validation: station
''' callsign and home grid, country file, distance units, heading precision, which clocks to show
''' and how, and the startup entity.
''' </summary>
Public Class AppSettings
    Public Property Callsign As String
    Public Property HomeGrid As String
    Public Property CountryFile As String
    Public Property DistanceUnits As String
    Public Property ShowLongPath As Boolean
    Public Property HeadingDecimals As Integer
    Public Property ShowLocalTime As Boolean
    Public Property ShowUtcTime As Boolean
    Public Property ShowDxTime As Boolean
    Public Property ShowSeconds As Boolean
    Public Property Use24HourClock As Boolean
    Public Property ShowDxDate As Boolean
    Public Property StartupEntity As String
End Class
