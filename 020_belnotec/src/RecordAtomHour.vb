' Reads and writes a text record of the form "invalidator|index:event,event|index:event".
' RecordAtomHour splits the text on '|' into a leading number and RecordAtomUnit entries, and
' writes it back with that number padded to three digits. ParseLast instead parses only the final
' unit and keeps the text before it, so a caller can replace the last unit by appending a new one
' to GetPrefix.
Imports solrenor
Imports System.Text

#Region " Unit class "

Public Class RecordAtomUnit
    Public index As Integer
    Public eventbase As String
    Public eventlist As List(Of Integer)

    Protected Sub New()
    End Sub

    Public Sub New(ByVal index As Integer, ByVal eventlist As List(Of Integer))
        Me.index = index
        Me.eventlist = eventlist
    End Sub

    ''' <summary>
    ''' The source must contain ':', because a missing one makes Substring throw; "4:" gives an
    ''' empty event list, since empty entries are dropped.
    ''' </summary>
    Public Shared Function FromString(ByVal source As String) As RecordAtomUnit

        Dim result As New RecordAtomUnit
        Dim delimiterindex As Integer = source.IndexOf(":"c)
        result.index = Converter.ToInteger(source.Substring(0, delimiterindex))
        result.eventbase = source.Substring(delimiterindex + 1)

        result.eventlist = New List(Of Integer)

        Dim eventlistparts As String() = result.eventbase.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        For i As Integer = 0 To eventlistparts.Length - 1
            result.eventlist.Add(Converter.ToInteger(eventlistparts(i)))
        Next

        Return result
    End Function

    ''' <summary>
    ''' This method shadows rather than overrides, so this format is used only through a
    ''' RecordAtomUnit-typed reference, as RecordAtomHour.ToString does.
    ''' </summary>
    Public Shadows Function ToString() As String
        Dim listresult As String = ""
        For i As Integer = 0 To eventlist.Count - 1
            If i > 0 Then
                listresult += ","
            End If
            listresult += Converter.ToString(eventlist(i))
        Next
        Return Converter.ToString(index) & ":" & listresult
    End Function

End Class

#End Region

Public Class RecordAtomHour

    Private hoursource As String
    Private subatomlist As List(Of RecordAtomUnit)

    Private invalidator As Integer
    Private prefix As String

    Public Sub New(ByVal source As String)
        hoursource = source
        subatomlist = New List(Of RecordAtomUnit)
    End Sub

    Public Sub Parse()
        Dim segments() As String = hoursource.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
        invalidator = Converter.ToInteger(segments(0))
        For i As Integer = 1 To segments.Length - 1
            subatomlist.Add(RecordAtomUnit.FromString(segments(i)))
        Next
    End Sub

    ''' <summary>
    ''' Example: "012|3:1,2|4:5" keeps the prefix "012|3:1,2" and returns unit 4 with event 5, while
    ''' text without '|' becomes the whole prefix and returns Nothing.
    ''' </summary>
    Public Function ParseLast() As RecordAtomUnit
        Dim lastdelimiterindex As Integer = hoursource.LastIndexOf("|"c)
        If lastdelimiterindex = -1 Then
            prefix = hoursource
            Return Nothing
        End If

        prefix = hoursource.Substring(0, lastdelimiterindex)
        Dim lastpart As String = hoursource.Substring(lastdelimiterindex + 1)
        Dim unit As RecordAtomUnit = RecordAtomUnit.FromString(lastpart)
        Return unit
    End Function

    Public Function GetPrefix() As String
        Return Me.prefix & "|"
    End Function

    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder
        ' Example: invalidator 7 is written as "007", and the final separator is removed by
        ' shortening the builder.
        sb.Append(Converter.ToString(invalidator).PadLeft(3, "0"c) & "|")
        Dim i As Integer = 0
        While i < subatomlist.Count
            sb.Append(subatomlist(i).ToString()).Append("|")
            i += 1
        End While

        sb.Length -= 1
        Return sb.ToString
    End Function

End Class
