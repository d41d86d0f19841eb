' Base for HTTP I/O parsers that tracks which of eight logical inputs the application wants
' monitored. UpdateInputs and Detach change this set while holding checkhandle, then call
' updaterunstatus, which subclasses override to react to the new set. Subclasses supply the pull
' or push model, Check, output control and the data callbacks.
Imports belnotec
Imports System.Threading

Public MustInherit Class BaseIOParser
    Inherits HTTPParser
    Private Const HTTPCACHESIZE As Integer = 1024
    Protected parserpullinterval As Integer
    ''' <summary>
    ''' Slot i holds i+1 while input i+1 is requested and 0 otherwise; maininputcount counts the
    ''' nonzero slots.
    ''' </summary>
    Protected maininputs(7) As Integer
    Protected maininputcount As Integer
    Protected statusrunning As Boolean
    ''' <summary>
    ''' Starts signalled and serves as a lock: WaitOne takes it and Set releases it, so every path
    ''' that takes it must call Set.
    ''' </summary>
    Protected checkhandle As New AutoResetEvent(True)

    Public MustOverride Function IsPullModel() As Boolean
    Public MustOverride Sub Check(ByVal inputs() As Integer)
    Public MustOverride Sub Activate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)
    Public MustOverride Sub Deactivate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)
    Protected MustOverride Sub mapdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)
    Protected MustOverride Sub inputdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

    Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal callback As DeviceCertificateCallback, ByVal pullinterval As Integer)
        MyBase.New(address, username, password, timeout, HTTPCACHESIZE, False, usessl, False, deviceid, callback)
        parserpullinterval = pullinterval
    End Sub

    Public Overrides Sub Attach()
    End Sub

    Public Overrides Sub Detach()
        checkhandle.WaitOne()
        For i As Integer = 0 To 7
            maininputs(i) = 0
        Next
        maininputcount = 0
        updaterunstatus()
        checkhandle.Set()
    End Sub

    ''' <summary>
    ''' Input numbers must be 1 to 8. Adding an input that is already set, or removing one that is
    ''' already clear, changes nothing, so {2,2} in addinputlist raises the count by one only.
    ''' </summary>
    Public Sub UpdateInputs(ByVal addinputlist As List(Of Integer), ByVal removeinputlist As List(Of Integer))
        checkhandle.WaitOne()

        Dim modified As Boolean
        Dim i As Integer

        For i = 0 To addinputlist.Count - 1
            If maininputs(addinputlist(i) - 1) <> addinputlist(i) Then
                maininputs(addinputlist(i) - 1) = addinputlist(i)
                maininputcount += 1
                modified = True
            End If
        Next

        For i = 0 To removeinputlist.Count - 1
            If maininputs(removeinputlist(i) - 1) <> 0 Then
                maininputs(removeinputlist(i) - 1) = 0
                maininputcount -= 1
                modified = True
            End If
        Next

        ' updaterunstatus runs only when at least one slot actually changed.
        If modified Then updaterunstatus()

        checkhandle.Set()
    End Sub

    Protected Overridable Sub updaterunstatus()
    End Sub
End Class
