''' <summary>
''' 디코더 모드가 포인터 이냐 비트맵이냐를 알려주는 타입입니다.
''' </summary>
Public Enum DECODETYPE As Integer
	''' <summary>
	''' Value 0, so an unset DECODETYPE means POINTER.
	''' </summary>
	POINTER
	BITMAP
End Enum

Friend Enum RESERVEDSTREAM As Integer
	MEDIARECORDFIRST = 0
	MEDIAPRIMARYMULTICAST = 5
	MEDIASECONDARYMULTICAST = 6
	VIDEODECODE1 = 10
	VIDEODECODE2 = 11
	MEDIABUFFERFIRST = 15
	MAXVALUE = 19
End Enum

''' <summary>
''' Kind of a matrix stream (BaseMatrixStream.streamtype). 1 takes part in rights checks and
''' encryption, up to 2 waits for anonymization, above 2 is not delayed.
''' </summary>
Public Enum STREAMTYPE As Integer
    DLNA = 1
    DECODE = 3
End Enum

''' <summary>
''' Reason passed with BaseMatrixStream.Disconnected. 1 is taken by RemoveWebSocket (the
''' subscription is kept).
''' </summary>
Public Enum DISCONNECTREASON As Integer
    ERRORORCLOSE = 0
End Enum

''' <summary>
''' Device brand ids of the device table that the upload matrix tells apart.
''' </summary>
Public Enum DEVICEBRANDS As Integer
    ONVIF = 0
    AXIS = 1
    SANYO = 4
    WISENET = 6
End Enum

''' <summary>
''' Output picture format of a benchmark decoder. Passed where VideoMPEGDecoder takes usegpu:
''' nv12 stays in system memory (CPU), rgbapacked is decoded on the GPU unit.
''' </summary>
Public Enum GPUPICTUREFORMAT As Integer
    nv12 = 0
    rgbapacked = 1
End Enum

''' <summary>
''' Colour space of a benchmark decoder. Passed where VideoMPEGDecoder takes highfps.
''' </summary>
Public Enum GPUCOLORSPACE As Integer
    rec709 = 1
End Enum

''' <summary>
''' Deinterlacing of a benchmark decoder. Passed where VideoMPEGDecoder takes the smallest width
''' that goes to the GPU, so every size does.
''' </summary>
Public Enum GPUDEINTERLACE As Integer
    weave = 0
End Enum
