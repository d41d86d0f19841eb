''' <summary>
''' Reads a JPEG held in a window of a byte array by walking its marker segments. SetData must be
''' called first with the buffer, start offset and length, and both public readers restart from that
''' offset. They share the cursor jpegpointer, which nextmarker advances and sets to -1 once the
''' segments run past the window. ReadImageSize takes the dimensions from the first start-of-frame
''' segment, and ReadComment finds a comment segment by its four-byte header, or the point where a
''' comment could be inserted.
''' </summary>
Public Class JPEGFormatHelper

    Public Const SIGNATUREHEADER As Integer = &HA0A0A0A
    Public Const METAHEADER As Integer = &HA0A0A0B
    Public Const MAXCOMMENTSIZE = 64000

    ''' <summary>
    ''' Start-of-frame marker codes; C4, C8 and CC are absent because in JPEG they are the Huffman
    ''' table, reserved and arithmetic-conditioning markers, not frames.
    ''' </summary>
    Public Const M_SOF0 As Byte = &HC0
    Public Const M_SOF1 As Byte = &HC1
    Public Const M_SOF2 As Byte = &HC2
    Public Const M_SOF3 As Byte = &HC3
    Public Const M_SOF5 As Byte = &HC5
    Public Const M_SOF6 As Byte = &HC6
    Public Const M_SOF7 As Byte = &HC7
    Public Const M_SOF9 As Byte = &HC9
    Public Const M_SOF10 As Byte = &HCA
    Public Const M_SOF11 As Byte = &HCB
    Public Const M_SOF13 As Byte = &HCD
    Public Const M_SOF14 As Byte = &HCE
    Public Const M_SOF15 As Byte = &HCF
    Public Const M_SOI As Byte = &HD8
    Public Const M_EOI As Byte = &HD9
    Public Const M_SOS As Byte = &HDA
    Public Const M_DQT As Byte = &HDB
    Public Const M_COM As Byte = &HFE

    Private jpegdata As Byte()
    Private jpegoffset As Integer
    Private jpegsize As Integer
    ''' <summary>
    ''' After nextmarker returns, this points at the two-byte big-endian length of the segment just
    ''' found, or is -1 when the data ran out.
    ''' </summary>
    Private jpegpointer As Integer

    Public Sub SetData(ByVal data As Byte(), ByVal offset As Integer, ByVal size As Integer)

        jpegdata = data
        jpegoffset = offset
        jpegsize = size

    End Sub

    Public Function ReadImageSize() As IntSize

        ' Returns Nothing when the window is shorter than two bytes, does not start with FF D8, or
        ' has no frame marker before the scan or end of image.
        If jpegsize < 2 Then
            Return Nothing
        End If

        jpegpointer = jpegoffset

        If jpegdata(jpegpointer) <> &HFF OrElse jpegdata(jpegpointer + 1) <> M_SOI Then
            Return Nothing
        End If

        ' The first nextmarker call does not skip, because the cursor sits right after SOI, which
        ' has no length field; every later call skips the current segment by its length.
        jpegpointer += 2
        Dim markerdata As Byte
        Dim skip As Boolean

        Do

            markerdata = nextmarker(jpegdata, skip)
            skip = True

            If jpegpointer = -1 Then
                Return Nothing
            End If

            Select Case markerdata
                Case M_SOF0, M_SOF1, M_SOF2, M_SOF3, M_SOF5, M_SOF6, M_SOF7, M_SOF9, M_SOF10, M_SOF11, M_SOF13,
                     M_SOF14, M_SOF15
                    Exit Do
                Case M_SOS, M_EOI
                    ' Not found
                    Return Nothing
            End Select
        Loop

        If jpegpointer + 2 > jpegoffset + jpegsize Then
            Return Nothing
        End If

        ' A frame segment holds length (2 bytes), sample precision (1), height (2) and width (2),
        ' all big-endian, so at least 7 bytes are needed. Example: 00 11 08 01 E0 02 80 gives
        ' length 17, height 480 and width 640.
        Dim markersize As Integer = (CInt(jpegdata(jpegpointer)) << 8) + jpegdata(jpegpointer + 1)

        If markersize < 7 Then
            Return Nothing
        End If

        If jpegpointer + markersize > jpegoffset + jpegsize Then
            Return Nothing
        End If

        Dim rc As IntSize

        rc.height = (CInt(jpegdata(jpegpointer + 3)) << 8) + jpegdata(jpegpointer + 4)
        rc.width = (CInt(jpegdata(jpegpointer + 5)) << 8) + jpegdata(jpegpointer + 6)

        Return rc

    End Function

    Public Function ReadComment(ByVal commentheader As Integer, ByRef commentoffset As Integer,
                                ByRef commentsize As Integer) As Integer

        ' Returns -1 when there is no SOI or a scan starts first, otherwise 0. On a matching
        ' comment, commentoffset is its FF marker byte and commentsize covers marker plus segment.
        ' On a frame, DQT or end-of-image marker, only commentoffset is set, to that marker. If
        ' the data runs out, both stay -1.
        commentoffset = -1
        commentsize = -1

        jpegpointer = jpegoffset

        If jpegsize < 2 Then
            Return -1
        End If

        If jpegdata(jpegpointer) <> &HFF OrElse jpegdata(jpegpointer + 1) <> M_SOI Then
            Return -1
        End If

        jpegpointer += 2
        Dim markerdata As Byte
        Dim skip As Boolean
        Dim markersize As Integer

        Do

            markerdata = nextmarker(jpegdata, skip)
            skip = True

            If jpegpointer = -1 Then
                Return 0
            End If

            Select Case markerdata
                Case M_SOF0, M_SOF1, M_SOF2, M_SOF3, M_SOF5, M_SOF6, M_SOF7, M_SOF9, M_SOF10, M_SOF11, M_SOF13,
                     M_SOF14, M_SOF15, M_DQT, M_EOI
                    ' After no com is possible
                    commentoffset = jpegpointer - 2
                    Return 0
                Case M_SOS
                    ' not found
                    Return -1
                Case M_COM
                    ' Found
                Case Else
                    Continue Do
            End Select

            ' Comment segments that are truncated, shorter than six bytes (length plus a four-byte
            ' header) or run past the window are passed over; the next nextmarker call re-reads
            ' the length and yields -1 if it is bad.
            If jpegpointer + 2 > jpegoffset + jpegsize Then
                Continue Do
            End If

            markersize = (CInt(jpegdata(jpegpointer)) << 8) + jpegdata(jpegpointer + 1)

            If markersize < 2 Then
                Continue Do
            End If

            If jpegpointer + markersize > jpegoffset + jpegsize Then
                Continue Do
            End If

            If markersize < 6 Then
                Continue Do
            End If

            ' The header is the first four payload bytes read by BitConverter in the machine's
            ' byte order; a commentheader of zero or less accepts the first comment of sufficient
            ' length.
            Dim headerdata As Integer = BitConverter.ToInt32(jpegdata, jpegpointer + 2)

            If commentheader <= 0 OrElse headerdata = commentheader Then
                Exit Do
            End If

            ' Not for ALTracker, keep on looping.
        Loop

        commentoffset = jpegpointer - 2
        ' The length field counts its own two bytes but not the two marker bytes, hence the extra
        ' 2.
        commentsize = markersize + 2
        Return 0

    End Function

    ''' <summary>
    ''' Optionally skips the segment at the cursor by its length (a length of 00 10 moves it 16
    ''' bytes), then scans to the next FF. It passes over fill FF bytes and returns the following
    ''' byte as the marker code, leaving the cursor just after it. The skip test uses &gt;=, so a
    ''' segment ending exactly at the window end counts as running out.
    ''' </summary>
    Private Function nextmarker(ByVal jpegdata As Byte(), ByVal skip As Boolean) As Byte

        If jpegpointer + 2 > jpegoffset + jpegsize Then
            jpegpointer = -1
            Return 0
        End If

        If skip Then
            Dim markersize = (CInt(jpegdata(jpegpointer)) << 8) + jpegdata(jpegpointer + 1)
            If markersize < 2 Then
                jpegpointer = -1
                Return 0
            End If
            If jpegpointer + markersize >= jpegoffset + jpegsize Then
                jpegpointer = -1
                Return 0
            End If
            jpegpointer += markersize
        End If

        Dim markerdata As Byte

        Do
            markerdata = jpegdata(jpegpointer)
            jpegpointer += 1
        Loop While markerdata <> &HFF AndAlso jpegpointer <> jpegoffset + jpegsize

        If jpegpointer = jpegoffset + jpegsize Then
            jpegpointer = -1
            Return 0
        End If

        Do
            markerdata = jpegdata(jpegpointer)
            jpegpointer += 1
        Loop While markerdata = &HFF AndAlso jpegpointer <> jpegoffset + jpegsize

        If jpegpointer = jpegoffset + jpegsize AndAlso markerdata = &HFF Then
            jpegpointer = -1
            Return 0
        End If

        Return markerdata

    End Function

End Class
