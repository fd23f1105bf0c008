Option Strict On
Option Explicit On

''' <summary>
''' Current local time, UTC time, plus DX-station time (when DXCC data is known).
''' </summary>
Public Class StationTimeInformation

    ''' <summary>Wall-clock date/time on this computer (local).</summary>
    Public Property LocalTime As Date

    ''' <summary>UTC date/time from the system clock (Date.UtcNow).</summary>
    Public Property UtcTime As Date

    ''' <summary>Offset used for DX time: UTC + hours (e.g. +4 for a UTC+4 DXCC).</summary>
    Public Property DxUtcOffsetHours As Double

    ''' <summary>
    ''' True unless a UTC offset override was supplied. DX time from DXCC data, or UTC (GMT 0)
    ''' when no entity was resolved, is only approximate until an override exists.
    ''' </summary>
    Public Property DxTimeIsApproximate As Boolean

    ''' <summary>Date/time at the DX station (UTC + <see cref="DxUtcOffsetHours"/>), when determinable.</summary>
    Public Property DxLocalTime As Date

End Class
