' Stand-in for the maker's shared library (AccVbLib): date and time helpers.
' An "i64" time is Date.Ticks of the local time (the parts pass Now.Ticks); "UTC17" is the UTC time as yyyyMMddHHmmssfff.
Imports System.Globalization

Public Module DateAndTimeLib

    Private ReadOnly m_dtProcessStart As Date = Process.GetCurrentProcess().StartTime

    ''' <summary>
    ''' Current time in whole seconds (UTC based, so daylight saving does not move it); used for deadlines.
    ''' </summary>
    Public Function DAT_GetCurrentSecond() As Long
        Return Date.UtcNow.Ticks \ TimeSpan.TicksPerSecond
    End Function

    ''' <summary>
    ''' How long the program has been running, as "[d.]hh:mm:ss".
    ''' </summary>
    Public Function DAT_GetElapsedOperatingTime() As String
        Dim ts As TimeSpan = Now - m_dtProcessStart
        If ts.Days > 0 Then Return ts.Days & "." & ts.ToString("hh\:mm\:ss")
        Return ts.ToString("hh\:mm\:ss")
    End Function

    ''' <summary>
    ''' Current UTC time as yyyyMMddHHmmssfff.
    ''' </summary>
    Public Function DAT_GetCurrentTimeInUTC17() As String
        Return Date.UtcNow.ToString("yyyyMMddHHmmssfff", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Milliseconds from dEarlier to dLater.
    ''' </summary>
    Public Function DAT_DiffMsDateTime(ByVal dLater As Date, ByVal dEarlier As Date) As Long
        Return CLng((dLater - dEarlier).TotalMilliseconds)
    End Function

    ''' <summary>
    ''' Date and time as shown to users: dd.MM.yyyy HH:mm:ss.
    ''' </summary>
    Public Function DAT_DateTimeToDisplayFormat(ByVal dt As Date) As String
        Return dt.ToString("dd.MM.yyyy HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' An i64 time as shown to users; "" for 0.
    ''' </summary>
    Public Function DAT_i64ToDisplayFormat(ByVal i64 As Long) As String
        If i64 = 0 Then Return ""
        Return DAT_DateTimeToDisplayFormat(DAT_i64ToDateTime(i64))
    End Function

    Public Function DAT_i64ToDateTime(ByVal i64 As Long) As Date
        If i64 <= Date.MinValue.Ticks Then Return Date.MinValue
        If i64 >= Date.MaxValue.Ticks Then Return Date.MaxValue
        Return New Date(i64, DateTimeKind.Local)
    End Function

    Public Function DAT_DateTimeToI64(ByVal dt As Date) As Long
        Return dt.Ticks
    End Function

    ''' <summary>
    ''' i64 time (local) as UTC17; "" for 0.
    ''' </summary>
    Public Function DAT_i64ToUTC17(ByVal i64 As Long) As String
        If i64 = 0 Then Return ""
        Return DAT_i64ToDateTime(i64).ToUniversalTime().ToString("yyyyMMddHHmmssfff", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' UTC17 text (shorter texts: the missing digits count as 0) as i64 time (local); 0 and the reason in sError when it is no time.
    ''' </summary>
    Public Function DAT_UTC17ToI64(ByVal sUtc17 As String, Optional ByRef sError As String = Nothing) As Long
        sError = ""
        Dim s As String = If(sUtc17, "").Trim()
        Dim dt As Date
        If s.Length < 8 OrElse s.Length > 17 Then
            sError = "'" & s & "' is no UTC17 time"
            Return 0
        End If
        s = s.PadRight(17, "0"c)
        If Not Date.TryParseExact(s, "yyyyMMddHHmmssfff", CultureInfo.InvariantCulture,
                                  DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, dt) Then
            sError = "'" & sUtc17 & "' is no UTC17 time"
            Return 0
        End If
        Return DateTime.SpecifyKind(dt, DateTimeKind.Utc).ToLocalTime().Ticks
    End Function

End Module
