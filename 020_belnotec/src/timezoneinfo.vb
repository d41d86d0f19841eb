''' <summary>
''' Converts times between UTC, the machine's local zone and a zone described by a fixed base UTC
''' offset in minutes plus a per-year table of daylight-saving periods. Zone times come from adding
''' the base offset and, when the result falls inside that year's daylight window, its delta. The
''' reverse direction works out the offset from the zone time itself through GetUTCOffset.
''' GetLocalOffset subtracts the machine's own offset from that. The constructor compares the zone
''' with the machine zone once to set IsLocal.
''' </summary>
Public Class TimeZoneInfo
    Private timezonebaseutcoffset As Integer
    Private timezonedaylights As Dictionary(Of Integer, System.Globalization.DaylightTime)
    Private timezonelocal As TimeZone
    Private timezoneislocal As Boolean

    Public Sub New(ByVal baseutcoffset As Integer, ByVal daylights As Dictionary(Of Integer, System.Globalization.DaylightTime))
        timezonebaseutcoffset = baseutcoffset
        timezonedaylights = daylights
        timezonelocal = TimeZone.CurrentTimeZone
        timezoneislocal = istimezonelocal()
    End Sub

    ''' <summary>
    ''' Returns the machine zone's standard offset in minutes: when daylight saving is in effect
    ''' now, its delta is taken off, e.g. +120 in summer with a 60-minute delta gives 60.
    ''' </summary>
    Public Shared Function GetBaseUTCOffset() As Integer
        Dim currenttime As Date = Now()
        Dim localtimezone As TimeZone = TimeZone.CurrentTimeZone()
        Dim utcoffset As TimeSpan = localtimezone.GetUtcOffset(currenttime)
        If localtimezone.IsDaylightSavingTime(currenttime) Then
            Dim daylight As System.Globalization.DaylightTime = localtimezone.GetDaylightChanges(currenttime.Year)
            utcoffset = utcoffset.Subtract(daylight.Delta)
        End If
        Return CInt(utcoffset.TotalMinutes)
    End Function

    Public Function IsLocal() As Boolean
        Return timezoneislocal
    End Function

    Public Function FromUTCToTimeZone(ByVal utctime As Date) As Date
        Dim basespan As TimeSpan = TimeSpan.FromMinutes(timezonebaseutcoffset)
        Dim returnvalue As Date = utctime.Add(basespan)
        ' Marks the result as Local kind rather than UTC, since it is now a wall-clock time in the
        ' zone.
        returnvalue = New Date(returnvalue.Ticks, DateTimeKind.Local)
        Dim thisyear As Integer = returnvalue.Year
        If timezonedaylights.ContainsKey(thisyear) Then
            Dim daylight As System.Globalization.DaylightTime = timezonedaylights.Item(thisyear)
            ' The daylight window is half-open: Start counts as daylight time, End does not; years
            ' missing from the table get no daylight adjustment.
            If returnvalue >= daylight.Start AndAlso returnvalue < daylight.End Then
                returnvalue = returnvalue.Add(daylight.Delta)
            End If
        End If
        Return returnvalue
    End Function

    Public Function FromLocaltoTimeZone(ByVal localtime As Date) As Date
        Dim utctime As Date = localtime.ToUniversalTime
        Return FromUTCToTimeZone(utctime)
    End Function

    Public Function FromTimeZoneToUTC(ByVal zonetime As Date) As Date
        Dim offset As TimeSpan = GetUTCOffset(zonetime)
        Dim returnvalue As Date = zonetime.Subtract(offset)
        returnvalue = New Date(returnvalue.Ticks, DateTimeKind.Utc)
        Return returnvalue
    End Function

    Public Function FromTimeZoneToLocal(ByVal zonetime As Date) As Date
        Dim offset As TimeSpan = GetLocalOffset(zonetime)
        Return zonetime.Subtract(offset)
    End Function

    Public Function GetUTCOffset(ByVal zonetime As Date) As TimeSpan
        Dim thisyear As Integer = zonetime.Year
        Dim daylight As System.Globalization.DaylightTime = Nothing
        Dim daylighton As Boolean
        If timezonedaylights.ContainsKey(thisyear) Then
            daylight = timezonedaylights.Item(thisyear)
            If zonetime >= daylight.Start AndAlso zonetime < daylight.End Then
                daylighton = True
            End If
        End If
        Dim returnvalue As TimeSpan = TimeSpan.FromMinutes(timezonebaseutcoffset)
        If daylighton Then
            returnvalue = returnvalue.Add(daylight.Delta)
        End If
        Return returnvalue
    End Function

    Public Function GetLocalOffset(ByVal zonetime As Date) As TimeSpan
        Dim offset As TimeSpan = GetUTCOffset(zonetime)
        Dim possibleutc As Date = zonetime.Subtract(offset)
        possibleutc = New Date(possibleutc.Ticks, System.DateTimeKind.Utc)
        ' The result is zone offset minus machine offset; e.g. zone +60 and machine +120 gives
        ' -60, so FromTimeZoneToLocal adds an hour.
        offset = offset.Subtract(timezonelocal.GetUtcOffset(possibleutc.ToLocalTime))
        GetLocalOffset = offset
    End Function

    Private Function istimezonelocal() As Boolean
        Dim localdaylight As System.Globalization.DaylightTime
        Dim daylight As System.Globalization.DaylightTime = Nothing

        Dim currenttime As Date = Now()
        ' The zone counts as local only if its base offset equals the machine's standard offset
        ' and this year's daylight period matches exactly; with no table entry, the machine must
        ' have no daylight delta this year.
        If timezonebaseutcoffset = GetBaseUTCOffset() Then
            localdaylight = timezonelocal.GetDaylightChanges(currenttime.Year)
            timezonedaylights.TryGetValue(currenttime.Year, daylight)

            If daylight Is Nothing Then
                Return (localdaylight.Delta.Ticks = 0)
            Else
                Return (daylight.Start = localdaylight.Start AndAlso daylight.End = localdaylight.End AndAlso daylight.Delta = localdaylight.Delta)
            End If
        Else
            Return False
        End If
    End Function

End Class
