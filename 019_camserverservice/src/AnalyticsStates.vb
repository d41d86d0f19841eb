Imports belnotec

''' <summary>
''' Kind of a still-image request passed to a neural network as its user type. Live frames of
''' the device's own analysis use 0 (see cMatrix.NeuralImageCallback).
''' </summary>
Public Enum FeatureProcessType As Integer
    LiveAnalysis = 0
    DetectRequest = 1
End Enum

''' <summary>
''' Feature key passed with a still image: which detector output is wanted.
''' </summary>
Public Enum NeuralDetectorProcessKeyType As Byte
    None = 0
    Face = 1
    Head = 2
End Enum

''' <summary>
''' One queued metadata report of a parser, ping or engine (see metadatahandlerasync).
''' </summary>
Public Class MetaDataState
    Public context As Short
    Public deviceid As Short
    Public itemlist As MetaItemList
End Class

''' <summary>
''' One queued object data report of a neural network or an object parser.
''' </summary>
Public Class ObjectDataState
    Public usertype As Integer
    Public userid As Integer
    Public deviceid As Short
    Public streamid As Integer
    Public data As ObjectData
    Public external As Boolean
End Class

''' <summary>
''' Last time a plate text was reported on a device, so one plate in view starts one event.
''' </summary>
Public Class LicensePlateState
    Public deviceid As Short
    Public text As String
    Public firsttimestamp As Long
    Public lasttimestamp As Long
End Class

''' <summary>
''' A plate that waits for the administrator's list check (lpr check).
''' </summary>
Public Class CheckPlateState
    Public item As LicenseItem
    Public external As Boolean
    Public deviceid As Short
    Public index As Integer
End Class

''' <summary>
''' A client window that shows the live feature results of a device.
''' </summary>
Public Class FeatureLiveContext
    Public window As Integer
    Public clientcontext As Short
    Public deviceid As Short
End Class

''' <summary>
''' A still-image detection request that waits for its network results.
''' </summary>
Public Class FeatureDetectContext
    Public clientcontext As Short
    Public zonedata As String
    Public serverdetectid As Integer
    Public deviceid As Short
    Public detectcount As Integer
    Public clientsearchid As Long
End Class

''' <summary>
''' Networks opened for one client request; the reply goes out when the last one answers.
''' </summary>
Public Class OpenNetworksContext
    Public clientcontext As Short
    Public neuralindex As Integer
    Public pending As Integer
    Public failed As Integer
End Class
