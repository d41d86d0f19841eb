Imports System.Collections.Generic
Imports System.Globalization

Public Class ServerTimeZoneInfo

    ''' <summary>
    ''' Standard offset of the server zone from UTC in minutes, without daylight saving.
    ''' </summary>
    Private timezonebaseutcoffset As Integer
    ''' <summary>
    ''' Daylight rules per calendar year; a year missing here gets no daylight shift.
    ''' </summary>
    Private timezonedaylightstore As Dictionary(Of Integer, DaylightTime)
    Private timezonelocalzone As TimeZone
    Private timezoneislocal As Boolean

    ''' <summary>
    ''' The comparison with this machine's zone runs once, here, so IsLocal reports the state at
    ''' construction.
    ''' </summary>
    Sub New(baseutcoffset As Integer,
            daylightstore As Dictionary(Of Integer, DaylightTime))

        timezonebaseutcoffset = baseutcoffset
        timezonedaylightstore = daylightstore
        timezonelocalzone = TimeZone.CurrentTimeZone
        timezoneislocal = istimezonelocal()

    End Sub

    ''' <summary>
    ''' Current UTC offset in minutes with any active daylight delta removed: UTC+2 in summer with a
    ''' 1-hour delta gives 60.
    ''' </summary>
    Public Shared Function GetBaseUTCOffset() As Integer

        Dim localzone As TimeZone = TimeZone.CurrentTimeZone
        Dim timenow As Date = Now()

        Dim baseutcoffset As TimeSpan = localzone.GetUtcOffset(timenow)
        If localzone.IsDaylightSavingTime(timenow) Then
            Dim daylight As DaylightTime = localzone.GetDaylightChanges(timenow.Year)
            baseutcoffset = baseutcoffset.Subtract(daylight.Delta)
        End If

        Return baseutcoffset.TotalMinutes

    End Function

    Public Function IsLocal() As Boolean

        Return timezoneislocal

    End Function

    ''' <summary>
    ''' Adds the standard offset, then the delta when that result lies in the year's daylight
    ''' window, so the window is tested against standard time.
    ''' </summary>
    Public Function FromUTC(utctime As Date) As Date

        Dim baseutcspan As TimeSpan = TimeSpan.FromMinutes(timezonebaseutcoffset)
        Dim servertime As Date = utctime.Add(baseutcspan)
        servertime = New Date(servertime.Ticks, DateTimeKind.Local)

        Dim daylight As DaylightTime = Nothing
        If timezonedaylightstore.TryGetValue(servertime.Year, daylight) AndAlso servertime >= daylight.Start AndAlso servertime < daylight.End Then
            servertime = servertime.Add(daylight.Delta)
        End If

        Return servertime

    End Function

    Public Function FromLocal(localtime As Date) As Date

        Dim utctime As Date = localtime.ToUniversalTime
        Return FromUTC(utctime)

    End Function

    ''' <summary>
    ''' Subtracts the offset from GetUTCOffset and marks the result as UTC.
    ''' </summary>
    Public Function ToUTC(servertime As Date) As Date

        Dim timespan As TimeSpan = GetUTCOffset(servertime)
        Dim utctime As Date = servertime.Subtract(timespan)
        utctime = New Date(utctime.Ticks, DateTimeKind.Utc)

        Return utctime

    End Function

    ''' <summary>
    ''' Moves a server time to this machine's local time by the difference between the two offsets.
    ''' </summary>
    Public Function ToLocal(servertime As Date) As Date

        Dim timespan As TimeSpan = GetLocalOffset(servertime)

        Return servertime.Subtract(timespan)

    End Function

    Public Function GetUTCOffset(servertime As Date) As TimeSpan

        Dim timespan As TimeSpan = TimeSpan.FromMinutes(timezonebaseutcoffset)
        Dim daylight As DaylightTime = Nothing

        ' The window start is inclusive and its end exclusive.
        If timezonedaylightstore.TryGetValue(servertime.Year, daylight) AndAlso servertime >= daylight.Start AndAlso servertime < daylight.End Then
            timespan = timespan.Add(daylight.Delta)
        End If

        Return timespan

    End Function

    ''' <summary>
    ''' Server offset minus this machine's offset at the same instant: a server at +120 minutes and
    ''' a machine at +60 give 60 minutes, so ToLocal subtracts one hour.
    ''' </summary>
    Public Function GetLocalOffset(servertime As Date) As TimeSpan

        Dim timespan As TimeSpan = GetUTCOffset(servertime)
        Dim utctime As Date = servertime.Subtract(timespan)
        utctime = New Date(utctime.Ticks, DateTimeKind.Utc)

        Return timespan.Subtract(timezonelocalzone.GetUtcOffset(utctime.ToLocalTime))

    End Function

    ''' <summary>
    ''' Local only if the standard offsets match and this year's stored rule matches the machine's,
    ''' or, with no stored rule, the machine has no daylight shift this year; other years are not
    ''' compared.
    ''' </summary>
    Private Function istimezonelocal() As Boolean

        If timezonebaseutcoffset <> GetBaseUTCOffset() Then
            Return False
        End If

        Dim timenow As Date = Now
        Dim localdaylight As DaylightTime = timezonelocalzone.GetDaylightChanges(timenow.Year)
        Dim storedaylight As DaylightTime = Nothing
        timezonedaylightstore.TryGetValue(timenow.Year, storedaylight)

        If storedaylight Is Nothing Then
            Return localdaylight.Delta.Ticks = 0
        Else
            Return (storedaylight.Start = localdaylight.Start AndAlso storedaylight.End = localdaylight.End AndAlso storedaylight.Delta = localdaylight.Delta)
        End If

    End Function

End Class
