''' <summary>
''' Three numbered modes, LIVE, REPLAY and EXACT, valued zero to two.
''' </summary>
Public Enum MP4SINKMODES
    LIVE = 0
    REPLAY = 1
    EXACT = 2
End Enum
