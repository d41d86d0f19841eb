' Opens a serial port from a list of settings and feeds the text it receives into the shared frame
' parser. Open must succeed before any data arrives. Each DataReceived event reads what is
' buffered and passes it to parsetextdata with one TextReadState kept for the life of the object,
' so frames split across reads are joined. Close detaches the handler and closes the port.
Imports System.IO.Ports
Imports solrenor

Public Class APISerialReceiver
    Inherits APIBaseReceiver

    Private serport As SerialPort
    Private eventencoding As Text.Encoding
    Private readstate As New TextReadState

    Public Sub New(ByVal context As APISERVERCONTEXT)
        MyBase.New(context)
    End Sub

    ''' <summary>
    ''' Parameters by position are code page, port number, baud rate, parity word, data bits and
    ''' stop bits word. An unusable code page falls back to ASCII, and parity and stop words must
    ''' match in upper case or None and One are kept. Returns 0 on success, or -1 with no port kept
    ''' when the port cannot be built or opened.
    ''' </summary>
    Public Overrides Function Open(ByVal openparams() As Object) As Integer
        Dim port As Integer
        Dim baudrate As Integer
        Dim parity As String
        Dim databits As Integer
        Dim stopbits As String

        Dim serportparity As Parity = System.IO.Ports.Parity.None
        Dim serportstopbits As StopBits = System.IO.Ports.StopBits.One
        Dim serportname As String
        Dim serportbaudrate As Integer
        Dim serportdatabits As Integer

        Try
            eventencoding = Text.Encoding.GetEncoding(CInt(openparams(0)))
        Catch ex As Exception
            eventencoding = Text.Encoding.ASCII
        End Try

        port = openparams(1)
        baudrate = openparams(2)
        parity = openparams(3)
        databits = openparams(4)
        stopbits = openparams(5)

        Select Case parity
            Case "EVEN"
                serportparity = System.IO.Ports.Parity.Even
            Case "ODD"
                serportparity = System.IO.Ports.Parity.Odd
            Case "NONE"
                serportparity = System.IO.Ports.Parity.None
            Case "MARK"
                serportparity = System.IO.Ports.Parity.Mark
            Case "SPACE"
                serportparity = System.IO.Ports.Parity.Space
        End Select
        Select Case stopbits
            Case "ONE"
                serportstopbits = System.IO.Ports.StopBits.One
            Case "ONEPOINTFIVE"
                serportstopbits = System.IO.Ports.StopBits.OnePointFive
            Case "TWO"
                serportstopbits = System.IO.Ports.StopBits.Two
        End Select

        ' Port number 3 becomes the name COM3.
        serportname = "COM" & cConvert.ToString(port)
        serportbaudrate = baudrate
        serportdatabits = databits

        Try
            serport = New SerialPort(serportname, serportbaudrate, serportparity, serportdatabits, serportstopbits)
            serport.Encoding = eventencoding
            serport.Open()
        Catch ex As Exception
            serport = Nothing
            Return -1
        End Try
        ' The handler is attached only after the port opens, so a failed Open never raises data
        ' events.
        AddHandler serport.DataReceived, AddressOf Me.datareceivedhandler

        Return 0
    End Function

    Public Overrides Sub Close()
        If (serport Is Nothing) Then Exit Sub
        RemoveHandler serport.DataReceived, AddressOf Me.datareceivedhandler
        Try
            serport.Close()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub datareceivedhandler(ByVal sender As Object, ByVal args As SerialDataReceivedEventArgs)
        Dim newdata As String
        ' Only character events are read; end-of-file notices are skipped.
        If (args.EventType <> SerialData.Chars) Then Return

        newdata = serport.ReadExisting
        Call Me.parsetextdata(readstate, newdata)
    End Sub

End Class
