''' <summary>
''' Holds the outcome of one QRZ callsign lookup: Success and ErrorMessage tell whether it worked,
''' and the other fields describe the station, from queried and returned callsigns to name, address,
''' grid, county, time zone and zones. The numeric, coordinate and DST fields are nullable, so an
''' unknown value can stay Nothing and be told apart from a real zero.
''' </summary>
Public Class QrzLookupResult
    Public Property Success As Boolean
    Public Property ErrorMessage As String
    Public Property QueryCallsign As String
    Public Property ReturnedCallsign As String
    Public Property CrossReference As String
    Public Property FirstName As String
    Public Property LastName As String
    Public Property AddressCity As String
    Public Property State As String
    Public Property Country As String
    Public Property DxccNumber As Integer?
    Public Property DxccEntity As String
    Public Property Latitude As Double?
    Public Property Longitude As Double?
    Public Property Grid As String
    Public Property County As String
    Public Property TimeZoneName As String
    Public Property GmtOffsetHours As Double?
    Public Property ObservesDst As Boolean?
    Public Property CqZone As Integer?
    Public Property ItuZone As Integer?
    Public Property GeolocationSource As String
End Class
