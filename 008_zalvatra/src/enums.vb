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
