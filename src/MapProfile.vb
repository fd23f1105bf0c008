''' <summary>
''' Describes one azimuthal map image: its file, the optional center location (grid, coordinates,
''' callsign, label), and the pixel origin, radius and correction values used to place bearings and
''' distances on it.
''' </summary>
Public Class MapProfile

    Public Property ProfileId As String
    Public Property DisplayName As String
    Public Property ImagePath As String
    Public Property Generator As String
    Public Property IsDefault As Boolean

    Public Property CenterSource As String
    Public Property CenterGrid As String
    ''' <summary>
    ''' The center coordinates are nullable, so a profile can exist without a known center point.
    ''' </summary>
    Public Property CenterLatitude As Double?
    Public Property CenterLongitude As Double?
    Public Property CenterCallsign As String
    Public Property CenterLabel As String

    Public Property OriginX As Single
    Public Property OriginY As Single
    Public Property OuterRadius As Single
    Public Property BearingCorrectionDegrees As Double
    Public Property DistanceScaleCorrection As Double
    Public Property DistanceExponent As Double
    Public Property MaximumGreatCircleMiles As Double

    Public Property ImageWidth As Integer
    Public Property ImageHeight As Integer

    Public Property ProfileFilePath As String

    ''' <summary>
    ''' List controls and other text displays show DisplayName, and fall back to ProfileId when
    ''' DisplayName is Nothing or empty.
    ''' </summary>
    Public Overrides Function ToString() As String

        If Not String.IsNullOrEmpty(DisplayName) Then
            Return DisplayName
        End If

        Return ProfileId

    End Function

End Class
