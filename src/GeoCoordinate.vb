''' <summary>
''' Holds a latitude/longitude pair; the empty constructor leaves both at zero, the other sets both.
''' </summary>
Public Class GeoCoordinate
    Public Property Latitude As Double
    Public Property Longitude As Double

    Public Sub New()
    End Sub

    Public Sub New(latitudeValue As Double, longitudeValue As Double)
        Latitude = latitudeValue
        Longitude = longitudeValue
    End Sub
End Class
