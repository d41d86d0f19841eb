' Base for I/O parsers that keep a connection open and receive input data as it arrives instead of
' polling it. updaterunstatus tears down any running connection, then reconnects to
' parserfirstpage if main inputs exist and the subclass composes its page. Incoming data is routed
' to inputdatacallback, and CMDIOCONFIG replies go to mapdatacallback.
Imports System.Threading
Imports System.Web

Imports HTTPParser

Imports belnotec

Public MustInherit Class BasePushIOParser
    Inherits BaseIOParser

    ' constants

    Protected Const MAXMAPLIMIT As Integer = 1048576
    Protected Const MAXDATALIMIT As Integer = 10240

    ' methods

    Protected MustOverride Function composeiopage() As Boolean

    ' constructor / destructor

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal callback As DeviceCertificateCallback)

        MyBase.New(address, username, password, timeout, usessl, deviceid, callback, 0) ' push model

    End Sub

    Public Overrides Sub Detach()

        MyBase.Detach()

    End Sub

    Public Overrides Function IsPullModel() As Boolean

        Return False

    End Function

    Public Overrides Sub Check(ByVal inputs() As Integer)

    End Sub

    Protected Overrides Sub attachdatacallback(ByVal state As HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)

        ' Pushed input data carries no per-request userdata, so Nothing is passed on.
        Me.inputdatacallback(state, data, datasize, Nothing)

    End Sub

    Protected Overrides Sub executedatacallback(ByVal state As HTTPParserState, ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

        ' Only CMDIOCONFIG replies are handled; data for any other command is dropped.
        Select Case command
            Case "CMDIOCONFIG" : Me.mapdatacallback(state, data, datasize, userdata)
        End Select

    End Sub

    Protected Overrides Sub updaterunstatus()

        ' Waiters on sharedmutex are released before detachcore, and the flag is cleared so the
        ' block below starts from a stopped state.
        If statusrunning = True Then
            sharedmutex.ReleaseWait()
            Me.detachcore()
            statusrunning = False
        End If

        ' AndAlso skips composeiopage when there are no main inputs. composeiopage runs before
        ' attachcore reads parserfirstpage, and a False result leaves the parser stopped.
        If maininputcount > 0 AndAlso Me.composeiopage() = True Then
            statusrunning = True
            sharedmutex.Reset()
            Me.attachcore(0, Me.parserfirstpage, Nothing)
        End If

    End Sub

End Class
