' Discovers hardware video decode devices through a native library and hands them out to callers.
' The constructor probes each requested API (Intel, CUDA, AMF) once and keeps the parsed
' capability records. A device map string, either supplied or built from those records by scoring,
' is then turned into a sorted list of GPUUnit entries with per-format support flags.
' GetUnitStatic and GetUnitDynamic pick units from that list, so SetGPUList or SetBestGPUList must
' run before either is called. An AutoResetEvent guards the list and the round-robin cursor, and
' Close releases the AMF data shared with the native side.
Imports System.Runtime.InteropServices
Imports solrenor

Public Class GPUUnitManager

    <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub CheckIntelCaps(data As Byte(), ByRef devicecount As Integer)
    End Sub

    <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub CheckCudaCaps(data As Byte(), ByRef devicecount As Integer)
    End Sub

    <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub CheckAmfCaps(data As Byte(), ByRef devicecount As Integer)
    End Sub

    <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub ShareAmfCaps(data As Byte(), devicecount As Integer)
    End Sub

    <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub FreeAmfCaps()
    End Sub

    <DllImport("nortevio.video.mpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub SetDecodeStrictMode(mode As Integer)
    End Sub

    ''' <summary>
    ''' Each caps array starts empty, so the length checks and loops below still work for an API the
    ''' constructor did not probe.
    ''' </summary>
    Private gpuintelcaps As GPUCaps() = New GPUCaps(-1) {}
    Private gpucudacaps As GPUCaps() = New GPUCaps(-1) {}
    Private gpuamfcaps As GPUCaps() = New GPUCaps(-1) {}
    Private gpucorelist As SortedList(Of Integer, GPUUnit)
    ''' <summary>
    ''' Position, not key, of the unit GetUnitDynamic last handed out; the next search starts one
    ''' past it.
    ''' </summary>
    Private gpucoreindex As Integer
    ''' <summary>
    ''' Used as a lock: it is created signaled so the first WaitOne passes, and every path that
    ''' waits must call Set again or later callers block forever.
    ''' </summary>
    Private gpuhandle As New Threading.AutoResetEvent(True)

    Public Sub New(ParamArray codes As String())
        ' With no codes given, every API listed in GPUUnit.unitcodes is probed.
        If (codes.Length = 0) Then codes = GPUUnit.unitcodes
        Dim typesize As Integer = GPUCaps.GetInteropSize()

        Dim data As Byte()
        Dim devicecount As Integer
        Dim index As Integer

        If (Array.IndexOf(codes, "I") > -1) Then
            ' The buffer has room for 32 records. The native call reports how many it filled, and
            ' records are read back at typesize steps starting from offset 0.
            data = New Byte(32 * typesize - 1) {}
            CheckIntelCaps(data, devicecount)
            ' A devicecount of 0 gives ReDim an upper bound of -1, which is an empty array.
            ReDim gpuintelcaps(devicecount - 1)
            For n = 0 To devicecount - 1
                gpuintelcaps(n) = GPUCaps.FromData(GPUApi.Intel, data, index)
                index += typesize
            Next
        End If
        ' The read offset must restart at 0 before the next API's buffer is parsed.
        index = 0

        If (Array.IndexOf(codes, "C") > -1) Then
            data = New Byte(32 * typesize - 1) {}
            CheckCudaCaps(data, devicecount)
            ReDim gpucudacaps(devicecount - 1)
            For n = 0 To devicecount - 1
                gpucudacaps(n) = GPUCaps.FromData(GPUApi.Cuda, data, index)
                index += typesize
            Next
        End If
        index = 0

        If (Array.IndexOf(codes, "A") > -1) Then
            data = New Byte(32 * typesize - 1) {}
            CheckAmfCaps(data, devicecount)
            ReDim gpuamfcaps(devicecount - 1)
            For n = 0 To devicecount - 1
                gpuamfcaps(n) = GPUCaps.FromData(GPUApi.Amf, data, index)
                index += typesize
            Next
            ' The same raw buffer is handed back to the native side for AMF; Close calls
            ' FreeAmfCaps to release it.
            ShareAmfCaps(data, devicecount)
        End If
    End Sub

    Public Sub SetGlobalDecodeStrictMode(mode As Integer)
        SetDecodeStrictMode(mode)
    End Sub

    Public Sub Close()
        FreeAmfCaps()
    End Sub

    Public Function GetIntelCaps() As GPUCaps()
        Return gpuintelcaps
    End Function

    Public Function GetIntelCaps(index As Integer) As GPUCaps
        ' An index past the end yields Nothing rather than an exception; the Cuda and Amf
        ' overloads behave the same way.
        If (index >= gpuintelcaps.Length) Then Return Nothing
        Return gpuintelcaps(index)
    End Function

    Public Function GetCudaCaps() As GPUCaps()
        Return gpucudacaps
    End Function

    Public Function GetCudaCaps(index As Integer) As GPUCaps
        If (index >= gpucudacaps.Length) Then Return Nothing
        Return gpucudacaps(index)
    End Function

    Public Function GetAmfCaps() As GPUCaps()
        Return gpuamfcaps
    End Function

    Public Function GetAmfCaps(index As Integer) As GPUCaps
        If (index >= gpuamfcaps.Length) Then Return Nothing
        Return gpuamfcaps(index)
    End Function

    Public Function GetCudaCapsText() As String
        Dim lines As New List(Of String)
        For n = 0 To gpucudacaps.Length - 1
            lines.Add(gpucudacaps(n).ToString)
        Next
        Return StringHelper.SafeJoin(1, lines.ToArray)
    End Function

    Public Function GetAmfCapsText() As String
        Dim lines As New List(Of String)
        For n = 0 To gpuamfcaps.Length - 1
            lines.Add(gpuamfcaps(n).ToString)
        Next
        Return StringHelper.SafeJoin(1, lines.ToArray)
    End Function

    Public Function HasAnyGPU() As Boolean
        Return gpuintelcaps.Length > 0 OrElse gpucudacaps.Length > 0 OrElse gpuamfcaps.Length > 0
    End Function

    Public Function CreateGPUList(gpumap As String) As SortedList(Of Integer, GPUUnit)
        Return creategpulistcore(gpumap)
    End Function

    Public Sub SetBestGPUList()
        SetGPUList(getbestgpumap())
    End Sub

    Public Sub SetGPUList(gpumap As String)
        Dim gpulist = CreateGPUList(gpumap)
        ' The new list is built before the lock is taken, so other callers wait only for the
        ' reference swap.
        gpuhandle.WaitOne()
        gpucorelist = gpulist
        gpuhandle.Set()
    End Sub

    Public Function ConvertGPUList(gpulist As SortedList(Of Integer, GPUUnit)) As String
        Dim gpumap As String = ""
        ' Entries come out in key order, with each unit's ToString separated by one space.
        For Each kp In gpulist
            gpumap += kp.Value.ToString + " "
        Next
        Return gpumap.TrimEnd()
    End Function

    Public Function GetUnitTest(videoformat As SAMPLEVIDEOTYPE, code As String, index As Integer) As GPUUnit
        ' Builds a unit from the code and index alone without consulting the device list, so
        ' videoformat plays no part.
        Return New GPUUnit(code, index)
    End Function

    Public Function GetUnitStatic(videoformat As SAMPLEVIDEOTYPE, code As String, index As Integer) As GPUUnit
        Dim unit = New GPUUnit(code, index)
        Dim gpuunit = unit.unitinternalindex
        Dim devicecode As GPUUnit = Nothing
        gpuhandle.WaitOne()
        ' A unit is returned here only if it is in the current list under its internal index and
        ' supports the requested format.
        If gpucorelist.TryGetValue(gpuunit, devicecode) AndAlso devicecode.videoformatlookup(videoformat) Then
            gpuhandle.Set()
            Return devicecode
        End If
        Try
            ' Fallback: the SortedList indexer looks up key 0, not the first entry, so it throws
            ' KeyNotFoundException if no unit has internal index 0. Finally still releases the
            ' lock in that case.
            devicecode = gpucorelist(0)
        Finally
            gpuhandle.Set()
        End Try
        Return devicecode
    End Function

    Public Function GetUnitDynamic(videoformat As SAMPLEVIDEOTYPE, test As Boolean, ParamArray codes As String()) As GPUUnit
        ' Nothing, an empty array or a first element of Nothing all mean that any API code is
        ' accepted.
        If (codes Is Nothing OrElse codes.Length = 0 OrElse codes(0) Is Nothing) Then codes = GPUUnit.unitcodes

        gpuhandle.WaitOne()
        Dim currentindex As Integer = gpucoreindex
        Dim devicecode As GPUUnit
        ' Round-robin: with three units and gpucoreindex 0, positions 1, 2 and then 0 are tried,
        ' so successive calls spread across matching units.
        For n = 0 To gpucorelist.Count - 1
            currentindex += 1
            If currentindex >= gpucorelist.Count Then currentindex = 0
            devicecode = gpucorelist.Values(currentindex)
            If devicecode.unitused AndAlso Array.IndexOf(codes, devicecode.unitcode) <> -1 Then
                If devicecode.videoformatlookup(videoformat) Then
                    ' A test call finds a unit without moving the cursor, so the next real call
                    ' still returns the same unit.
                    If Not test Then gpucoreindex = currentindex
                    gpuhandle.Set()
                    Return devicecode
                End If
            End If
        Next
        Try
            devicecode = gpucorelist(0)
        Finally
            gpuhandle.Set()
        End Try
        Return devicecode
    End Function

    Public Function GetBitrateForDecoder(type As Integer, options As Integer, threading As Integer, index As Integer) As Integer
        Dim typetable As Byte() = {0, 2, 1, 3}
        Dim magic = &H1320000

        ' Packs the arguments into one integer: the mapped type goes in bits 6-7, options from bit
        ' 2, threading in the low bits and index from bit 8, all ORed onto a fixed constant. For
        ' type 1, options 1, threading 2 and index 0, typetable gives 2, which shifts to &H80;
        ' adding 4 and 2 makes &H86, so the result is &H1320086. A type outside 0-3 throws, and
        ' options must stay below 16 and threading below 4 for the fields not to overlap.
        type = typetable(type)
        type = type << 6
        Dim total = type
        total = total Or (options << 2)
        total = total Or (threading)
        Return magic Or (index << 8) Or total
    End Function

    Private Function creategpulistcore(map As String) As SortedList(Of Integer, GPUUnit)
        Dim list = New SortedList(Of Integer, GPUUnit)

        Dim maps = map.Split(" "c)
        For n = 0 To maps.Length - 1
            ' The map is split on single spaces, and any piece FromString cannot read (it returns
            ' Nothing) is skipped.
            Dim dev = GPUUnit.FromString(maps(n))
            If dev IsNot Nothing Then
                ' Format support comes from the probed caps for that API and index, and a flag
                ' counts only when it equals 1. A unit whose index has no caps record keeps
                ' whatever flags GPUUnit gave it.
                If dev.unitcode = "I" Then
                    If dev.unitindex < gpuintelcaps.Length Then
                        dev.videoformatlookup(SAMPLEVIDEOTYPE.MJPEG) = gpuintelcaps(dev.unitindex).hasjpeg = 1
                        dev.videoformatlookup(SAMPLEVIDEOTYPE.H264) = gpuintelcaps(dev.unitindex).hash264 = 1
                        dev.videoformatlookup(SAMPLEVIDEOTYPE.H265) = gpuintelcaps(dev.unitindex).hash265 = 1
                        dev.videoformatlookup(SAMPLEVIDEOTYPE.AV1) = gpuintelcaps(dev.unitindex).hasav1 = 1
                    End If
                ElseIf (dev.unitcode = "C") Then
                    If dev.unitindex < gpucudacaps.Length Then
                        dev.videoformatlookup(SAMPLEVIDEOTYPE.MJPEG) = gpucudacaps(dev.unitindex).hasjpeg = 1
                        dev.videoformatlookup(SAMPLEVIDEOTYPE.H264) = gpucudacaps(dev.unitindex).hash264 = 1
                        dev.videoformatlookup(SAMPLEVIDEOTYPE.H265) = gpucudacaps(dev.unitindex).hash265 = 1
                        dev.videoformatlookup(SAMPLEVIDEOTYPE.AV1) = gpucudacaps(dev.unitindex).hasav1 = 1
                    End If
                ElseIf (dev.unitcode = "A") Then
                    If dev.unitindex < gpuamfcaps.Length Then
                        dev.videoformatlookup(SAMPLEVIDEOTYPE.MJPEG) = gpuamfcaps(dev.unitindex).hasjpeg = 1
                        dev.videoformatlookup(SAMPLEVIDEOTYPE.H264) = gpuamfcaps(dev.unitindex).hash264 = 1
                        dev.videoformatlookup(SAMPLEVIDEOTYPE.H265) = gpuamfcaps(dev.unitindex).hash265 = 1
                        dev.videoformatlookup(SAMPLEVIDEOTYPE.AV1) = gpuamfcaps(dev.unitindex).hasav1 = 1
                    End If
                End If
                ' SortedList.Add throws ArgumentException if two entries share the same internal
                ' index.
                list.Add(dev.unitinternalindex, dev)
            End If
        Next

        Return list
    End Function

    Private Function getbestgpumap() As String
        Dim imaps As String = ""
        Dim cmaps As String = ""
        Dim amaps As String = ""

        Dim iscore As Integer
        Dim iindex As Integer
        For n = 0 To gpuintelcaps.Length - 1
            ' Every probed device gets a map entry with both trailing fields set to 0; the best
            ' device is marked afterwards.
            imaps += "I" & Converter.ToString(n) & ":0:0 "
            Dim iscoretake = gpuintelcaps(n).GetScore()
            ' The strict comparison keeps the first device when scores tie. Because the score
            ' starts at 0, a device scoring 0 or less is never picked.
            If (iscoretake > iscore) Then
                iscore = iscoretake
                iindex = n
            End If
        Next
        ' Without Intel devices a placeholder I0 entry is still added, so the map is never empty.
        If imaps = "" Then imaps = "I0:0:0 "

        Dim cscore As Integer
        Dim cindex As Integer
        For n = 0 To gpucudacaps.Length - 1
            cmaps += "C" & Converter.ToString(n) & ":0:0 "
            Dim cscoretake = gpucudacaps(n).GetScore()
            If (cscoretake > cscore) Then
                cscore = cscoretake
                cindex = n
            End If
        Next

        Dim ascore As Integer
        Dim aindex As Integer
        For n = 0 To gpuamfcaps.Length - 1
            amaps += "A" & Converter.ToString(n) & ":0:0 "
            Dim ascoretake = gpuamfcaps(n).GetScore()
            If (ascoretake > ascore) Then
                ascore = ascoretake
                aindex = n
            End If
        Next

        Dim allmaps As String = (imaps + cmaps + amaps).TrimEnd()

        Dim gpuapi As String = "I"
        Dim gpuindex As Integer
        ' Scores 4 down to 1 are checked, and at equal score CUDA wins over Intel, then AMF. If no
        ' API reaches 1, the choice stays I0.
        For n = 4 To 1 Step -1
            If (cscore = n) Then
                gpuapi = "C"
                gpuindex = cindex
                Exit For
            ElseIf (iscore = n) Then
                gpuapi = "I"
                gpuindex = iindex
                Exit For
            ElseIf (ascore = n) Then
                gpuapi = "A"
                gpuindex = aindex
                Exit For
            End If
        Next

        Dim chosen As String = gpuapi & Converter.ToString(gpuindex) & ":0"
        Dim best As String = gpuapi & Converter.ToString(gpuindex) & ":1"

        ' Sets the second field of the chosen entry to 1. For example, with Intel scores 2 and 3
        ' and one CUDA device scoring 3, n = 3 matches cscore first, so "I0:0:0 I1:0:0 C0:0:0"
        ' becomes "I0:0:0 I1:0:0 C0:1:0". When nothing is chosen, the I0 entry becomes I0:1:0.
        allmaps = allmaps.Replace(chosen, best)
        Return allmaps
    End Function

End Class
