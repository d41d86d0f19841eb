''' <summary>
''' Holds the aspect ratio and overscan fields of an H.265 VUI as plain public values.
''' </summary>
Public Structure sH265VUI
    Public aspect_ratio_info_present_flag As Boolean
    Public aspect_ratio_idc As Integer
    Public sar_width As Integer
    Public sar_height As Integer
    Public overscan_info_present_flag As Boolean
    Public overscan_appropriate_flag As Boolean
End Structure
