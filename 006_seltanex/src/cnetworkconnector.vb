Imports System.Net.Sockets

Namespace seltanex
''' <summary>
''' Open only records the name and port and Close does nothing. Overrides call MyBase.Open first so
''' these fields are set before use.
''' </summary>
Public MustInherit Class cNetworkConnector
    Inherits cDataConnector

    '*** NETWORK CONNECTORS ALL WORK WITH 1KB DATA BLOCKS
    '*** AND A 30 SEC RECONNECT TIMEOUT

    Protected Const DATASIZE As Integer = 1024
    Protected Const RECONNECTINTERVAL As Integer = 30000

    '*** DATA 

    Protected networkname As System.String
    Protected networkport As System.Int32

    '*** INITIALIZE CONNECTOR CLASS

    Public Sub New(deviceid As Int16, settings As cTransactionSettings)
        MyBase.New(deviceid, settings)
    End Sub

    Public Overridable Sub Open(name As String, port As Int32)
        networkname = name
        networkport = port
    End Sub

    Public Overridable Sub Close()
    End Sub
End Class
End Namespace
