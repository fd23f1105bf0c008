Option Strict On
Option Explicit On

''' <summary>
''' Combines local machine clock, UTC, and DXCC-based offset for DX station time.
''' </summary>
Public NotInheritable Class StationTimeService

    Private Sub New()
    End Sub

    ''' <summary>Uses the UTC offset from the resolved entity when <paramref name="entity"/> is not null.</summary>
    Public Shared Function GetCurrentTimes(entity As DxccEntity) As StationTimeInformation
        Return GetCurrentTimes(entity, utcOffsetOverride:=Nothing)
    End Function

    ''' <param name="utcOffsetOverride">When set, this signed value is used for DX time and approximation is cleared.</param>
    Public Shared Function GetCurrentTimes(entity As DxccEntity, utcOffsetOverride As Double?) As StationTimeInformation
        ' Read once so UtcTime and DxLocalTime come from the same instant.
        Dim utc As Date = Date.UtcNow

        Dim info As StationTimeInformation = New StationTimeInformation
        info.LocalTime = Date.Now
        info.UtcTime = utc
        info.DxUtcOffsetHours = 0.0R
        info.DxTimeIsApproximate = True
        ' Without an override or entity, DxLocalTime stays Date.MinValue with offset 0.
        info.DxLocalTime = Date.MinValue

        ' The override wins over the entity, and it is the only path that clears approximation.
        If utcOffsetOverride.HasValue Then
            info.DxUtcOffsetHours = utcOffsetOverride.Value
            ' AddHours rolls the date, e.g. 22:30 UTC at +4 gives 02:30 the next day.
            info.DxLocalTime = utc.AddHours(utcOffsetOverride.Value)
            info.DxTimeIsApproximate = False
            Return info
        End If

        If entity Is Nothing Then
            Return info
        End If

        info.DxUtcOffsetHours = entity.UtcOffsetHours
        info.DxLocalTime = utc.AddHours(entity.UtcOffsetHours)
        Return info
    End Function

End Class
