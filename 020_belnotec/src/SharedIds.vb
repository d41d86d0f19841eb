''' <summary>
''' Brand ids of the hybrid PTZ cameras whose area zoom the ONVIF PTZ driver sends its own way.
''' </summary>
Public Class ATSBRANDIDs
    Public Const ATSBRANDIDSAMSUNG As Integer = 10
    Public Const ATSBRANDIDVIVOTEK As Integer = 11
End Class

''' <summary>
''' Licence state of an LPR engine: 1 while it runs on a time-limited demo activation.
''' </summary>
Public Class DemoState
    Public Const ACTIVATION_DEMO As Integer = 1
End Class

''' <summary>
''' Ids the recognition engines give their text items (MetaItem.FromLicenseData/FromWagonData).
''' </summary>
Public Class MetaTypes
    Public Const MetaUIC As Integer = 1
End Class
