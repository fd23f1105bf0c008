''' <summary>
''' Holds a display name, callsign, grid and coordinates, with the string fields starting as empty
''' rather than Nothing.
''' </summary>
Public NotInheritable Class MapCreationRequest

    Public Property DisplayName As String
    Public Property Callsign As String
    Public Property Grid As String
    Public Property Latitude As Double
    Public Property Longitude As Double

    Public Sub New()

        DisplayName = String.Empty
        Callsign = String.Empty
        Grid = String.Empty

    End Sub

End Class
