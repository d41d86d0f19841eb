''' <summary>
''' Brand ids that BaseRTSPParser takes as its first argument. The ONVIF edge replay connects
''' straight to the replay URI as a plain ONVIF device, which the detector files under brand 0.
''' </summary>
Public Enum SourceType
    DirectORTSP = 0
End Enum
