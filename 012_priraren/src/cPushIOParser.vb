' Base for devices that push input data over an attached connection instead of being polled. When
' inputs or counters appear, updaterunstatus builds the I/O page with composeiopage and attaches
' the first time or reconnects later. When none remain, it detaches. Incoming data goes straight
' to inputdatacallback with context -2, and Check and executedatacallback do nothing.
Imports belnotec.atsioport
Imports belnotec
Imports solrenor.cConvert

Public MustInherit Class cPushIOParser
    Inherits cIOParser

#Region "Constructors"

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short)
        MyBase.New(address, username, password, timeout, usessl, deviceid, 0)

    End Sub

#End Region

#Region "Public methods"

    Public Overrides Sub Detach()

        MyBase.Detach()

    End Sub

    Public Overrides Sub Check(ByVal clientcontext As Short, ByVal inputs() As Integer)


    End Sub

    Public Overrides Function IsPullModel() As Boolean
        Return False
    End Function

#End Region

    Protected MustOverride Sub composeiopage()

    Protected Overrides Sub attachdatacallback(ByVal data() As Byte, ByVal datasize As Integer)

        Me.inputdatacallback(-2, data, datasize, Nothing)

    End Sub

    Protected Overrides Sub executedatacallback(ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)


    End Sub

    Protected Overrides Sub updaterunstatus()

        Dim active As Boolean

        active = maininputcount > 0 OrElse maincounter > 0

        If active Then

            statusrunning = True
            composeiopage()

            ' firstattachedflag separates the first attach, which resets sharedmutex, from later
            ' activations, which reconnect. Detaching clears it, so the next activation attaches
            ' afresh.
            If Not firstattachedflag Then

                ' reset attaching flag
                sharedmutex.Reset()

                ' try to attach
                attachcore(Nothing)

                ' first time is attached
                firstattachedflag = True

            Else

                internalreconnect(Nothing)

            End If
        Else
            If statusrunning Then
                sharedmutex.ReleaseWait()
                detachcore()

                firstattachedflag = False

                statusrunning = False

            End If
        End If

    End Sub


End Class
