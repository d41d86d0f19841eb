''' <summary>
''' Names three transport modes for RTP or RTSP streams, valued 1, 2 and 4.
''' </summary>
Public Enum RTPTransport
    RTPOVERUDP = 1
    RTPOVERRTSP = 2
    RTSPOVERHTTP = 4
End Enum
