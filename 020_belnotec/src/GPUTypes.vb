''' <summary>
''' GPUUnitManager reads the caps of each back end (Intel, CUDA, AMF) and hands GPUApi to
''' GPUCaps.FromData, which names the same value by the way the back end reports the adapter name:
''' Intel and CUDA as 256 ASCII bytes, AMF through the DirectX adapter as 128 UTF-16 characters.
''' </summary>
Public Enum GPUApi As Integer
    Intel = 0
    Cuda = 1
    Amf = 2
End Enum
Public Enum GpuManufacturerType As Integer
    Intel = GPUApi.Intel
    Qualcomm = GPUApi.Cuda
    Microsoft = GPUApi.Amf
End Enum
