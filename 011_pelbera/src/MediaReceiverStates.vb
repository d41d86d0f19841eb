''' <summary>
''' Status ids that a cMediaReceiver passes to its Status handlers.
''' </summary>
Public Enum MediaReceiverStates As Integer
    Disconnect = 0
End Enum
