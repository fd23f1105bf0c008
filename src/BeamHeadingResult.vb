''' <summary>
''' Carries short-path and long-path headings and the distance in both miles and kilometres.
''' </summary>
Public Class BeamHeadingResult
    Public Property ShortPathHeading As Double
    Public Property LongPathHeading As Double
    Public Property DistanceMiles As Double
    Public Property DistanceKilometers As Double
End Class
