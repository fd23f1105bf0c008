Public Class StationTimeInformation
    Public Property LocalTime As DateTime
    Public Property UtcTime As DateTime
    Public Property DxLocalTime As DateTime
    ''' <summary>
    ''' A Double, so fractional offsets such as 5.5 hours fit.
    ''' </summary>
    Public Property DxUtcOffsetHours As Double
    Public Property DxTimeIsApproximate As Boolean
End Class
