''' <summary>
''' Describes one DXCC entity: prefix, name, number, continent, CQ and ITU zones, position, UTC
''' offset, raw prefix data and a Windows time zone ID; ToString returns EntityName, so lists
''' showing these objects display the name.
''' </summary>
Public Class DxccEntity
    Public Property PrimaryPrefix As String
    Public Property EntityName As String
    Public Property DxccNumber As Integer
    Public Property Continent As String
    Public Property CqZone As Integer
    Public Property ItuZone As Integer
    Public Property Latitude As Double
    Public Property Longitude As Double
    Public Property UtcOffsetHours As Double
    Public Property PrefixData As String
    Public Property WindowsTimeZoneId As String

    Public Overrides Function ToString() As String
        Return EntityName
    End Function
End Class
