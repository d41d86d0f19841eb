' Describes one GPU: its name, memory size and capability values for JPEG, H.264, H.265 and AV1.
' It reads them either from a separator-joined string or from a native byte block. FromString
' accepts the layout ToString writes, plus a seven-field layout whose two fields after the name
' are skipped; FromData reads fixed offsets. GetScore adds the four codec values so GPUs can be
' ranked.
Imports solrenor

Public Class GPUCaps
	Public name As String
	Public memsize As Long
	Public hasjpeg As Integer
	Public hash264 As Integer
	Public hash265 As Integer
	Public hasav1 As Integer
	Public majorversion As Integer
	Public minorversion As Integer
	Public dxindex As Integer
	Public factory As Long
	Public adapter As Long
	Public context As Long
	''' <summary>
	''' A shared zero-length array for callers that need an empty GPU list.
	''' </summary>
	Public Shared Empty(-1) As GPUCaps

	Public Shared Function GetInteropSize() As Integer
		Return 316
	End Function

	Public Shared Function FromString(ByVal caps As String) As GPUCaps
		Dim data() As String = StringHelper.SafeSplit(0, caps)
		Dim newcaps As New GPUCaps With {.name = data(0)}

		Dim offset As Integer = 1
		' With seven fields, indexes 3 to 6 hold memory, jpeg, h264 and h265, and hasav1 stays 0.
		' With ToString's six fields, AV1 comes from index 5.
		If data.Length = 7 Then offset += 2

		newcaps.memsize = Converter.ToLong(data(offset))
		newcaps.hasjpeg = Converter.ToInteger(data(offset + 1))
		newcaps.hash264 = Converter.ToInteger(data(offset + 2))
		newcaps.hash265 = Converter.ToInteger(data(offset + 3))
		If data.Length > offset + 4 Then newcaps.hasav1 = Converter.ToInteger(data(offset + 4))
		Return newcaps
	End Function

	Public Shared Function FromData(ByVal manufacturer As Integer, ByVal data() As Byte, ByVal offset As Integer) As GPUCaps
		Dim gc As New GPUCaps

		Select Case manufacturer
			Case GpuManufacturerType.Intel, GpuManufacturerType.Qualcomm
				' The name is a 256-byte field: ASCII for Intel and Qualcomm, UTF-16 for
				' Microsoft. Other manufacturers leave name Nothing, but the offset still skips
				' the field.
				gc.name = System.Text.Encoding.ASCII.GetString(data, offset, 256).TrimEnd(ControlChars.NullChar)

			Case GpuManufacturerType.Microsoft
				gc.name = System.Text.Encoding.Unicode.GetString(data, offset, 256).TrimEnd(ControlChars.NullChar)
		End Select
		' This skips 256 name bytes. Memsize is an Int64 at 0, seven Int32s follow at 8 to 32, and
		' three Int64 values sit at 36, 44 and 52. The block ends at 316, matching GetInteropSize.
		offset += 128 * 2

		gc.memsize = BitConverter.ToInt64(data, offset)
		gc.hasjpeg = BitConverter.ToInt32(data, offset + 8)
		gc.hash264 = BitConverter.ToInt32(data, offset + 12)
		gc.hash265 = BitConverter.ToInt32(data, offset + 16)
		gc.hasav1 = BitConverter.ToInt32(data, offset + 20)
		gc.majorversion = BitConverter.ToInt32(data, offset + 24)
		gc.minorversion = BitConverter.ToInt32(data, offset + 28)
		gc.dxindex = BitConverter.ToInt32(data, offset + 32)
		gc.factory = BitConverter.ToInt64(data, offset + 36)
		gc.adapter = BitConverter.ToInt64(data, offset + 44)
		gc.context = BitConverter.ToInt64(data, offset + 52)
		Return gc
	End Function

	Public Overrides Function ToString() As String
		Dim sm As String = Converter.ToString(memsize)
		Dim sj As String = Converter.ToString(hasjpeg)
		Dim s4 As String = Converter.ToString(hash264)
		Dim s5 As String = Converter.ToString(hash265)
		Dim sa As String = Converter.ToString(hasav1)
		' Writes six fields, which is the layout FromString reads with offset 1.
		Return StringHelper.SafeJoin(0, name, sm, sj, s4, s5, sa)
	End Function

	Public Function GetScore() As Integer
		Return hasjpeg + hash264 + hash265 + hasav1
	End Function
End Class
