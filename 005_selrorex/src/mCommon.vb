' Declares a module whose only type, RTPStats, holds public counters and sequence-tracking fields
' for an RTP stream, with no logic of its own.
Option Explicit On
Option Strict On

Imports belnotec
Imports atsonvif
Imports dalbemex

Public Module mCommon

    Public Class RTPStats
        Public isinitialized As Boolean
        Public packetsreceived As Long
        Public packetsexpected As Long
        Public highestsequenceex As Long
        Public jitter As UInteger
        'members used for calculating udp stream stats
        Public sequencehigh As Integer
        Public sequencecycle As UShort
    End Class

End Module
