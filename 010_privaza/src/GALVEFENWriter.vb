' Writes a recording file. CreateFile opens the target and writes a 16-byte header plus an
' optional dewarp block. WriteSample appends samples, decrypting them when needed and
' re-encrypting them with the single encryptor. CloseFile stores the sample count in the header
' and closes the stream. The calls must come in that order, because they share the open stream and
' the counter. Negative returns mean failure, and WriteSample returns 1 when a sample cannot be
' decrypted.
Imports System.IO
Imports solrenor

Public Class GALVEFENWriter

	''' <summary>
	''' Header length; bytes 4 to 7 are filled by CloseFile and bytes 8 to 15 stay zero.
	''' </summary>
	Private Const ATSHEADERSIZE As Integer = 16

	Private targetstream As FileStream
	''' <summary>
	''' Samples written since CreateFile; CloseFile stores this total in the header.
	''' </summary>
	Private writecounter As Integer
    Private decryptor As cCrypt
    Private encryptor As cCrypt
    ''' <summary>
    ''' Status passed to EncryptSampleData for every sample; it is set only when an encrypt key is
    ''' given.
    ''' </summary>
    Private mainencryptionstatus As Integer

    Public Sub New(ByVal decryptkey128 As Byte(), ByVal decryptkey192 As Byte(), ByVal decryptkey256 As Byte(), ByVal encryptkey As Byte(), ByVal status As Integer)

        ' UBound of an empty array is -1, so an empty 128-bit key leaves decryptor Nothing and
        ' encrypted samples are later refused with 1.
        If UBound(decryptkey128) > -1 Then decryptor = New cCrypt(decryptkey128, decryptkey192, decryptkey256, False)

        If UBound(encryptkey) > -1 Then
            ' The status picks which key-size slot receives encryptkey; any other status leaves
            ' encryptor Nothing, so headers are marked unencrypted.
            Select Case status
                Case eEncryptionStatus.ENCRYPT_AES128
                    encryptor = New cCrypt(encryptkey, Nothing, Nothing, True)
                Case eEncryptionStatus.ENCRYPT_AES192
                    encryptor = New cCrypt(Nothing, encryptkey, Nothing, True)
                Case eEncryptionStatus.ENCRYPT_AES256
                    encryptor = New cCrypt(Nothing, Nothing, encryptkey, True)
            End Select
            mainencryptionstatus = status
        End If

    End Sub


    Public Function CreateFolder(ByVal folder As String) As Integer

        If Not Directory.Exists(folder) Then
            Try
                Directory.CreateDirectory(folder)
            Catch ex As Exception
                Return -1
            End Try
        End If

        Return 0

    End Function

    Public Function CreateFile(ByVal fullpath As String, ByVal ismultiple As Boolean, ByVal dewarpinfodata As Byte()) As Integer

		Dim fileheader As Byte()
		
		' Reset so that a reused writer counts only the new file's samples.
		writecounter = 0

		Try
			targetstream = New FileStream(fullpath, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
		Catch ex As Exception
			Return -1
		End Try

		ReDim fileheader(ATSHEADERSIZE - 1)

		'il magic piu' long indica che il file e' stato creato dal client e non dal server
		fileheader(0) = &HA
		fileheader(1) = &HA
		fileheader(2) = &HA		

        ' Byte 3 collects the flags: an encrypting writer with ismultiple and dewarp data gives
        ' 0x0C Or 0x10 Or 0x20 = 0x3C.
        If encryptor Is Nothing Then fileheader(3) = &HB Else fileheader(3) = &HC

        If ismultiple Then fileheader(3) = CByte(fileheader(3) Or &H10)
        If dewarpinfodata IsNot Nothing Then fileheader(3) = CByte(fileheader(3) Or &H20)

        Try
            targetstream.Write(fileheader, 0, ATSHEADERSIZE)
        Catch ex As Exception
            safefileclose(targetstream)
            ' A failed header write removes the partial file, so no file is left without a header.
            safefiledelete(fullpath)
            Return -1
        End Try

        ' Dewarp data follows the header as a 0xFFFF separator, a 4-byte length in the machine's
        ' byte order, then the raw bytes; 100 bytes of data put the first sample at offset
        ' 16+2+4+100 = 122.
        If dewarpinfodata IsNot Nothing Then
            Try
                'si scrive il separatore
                targetstream.Write(New Byte() {&HFF, &HFF}, 0, 2)
                'si scrive il dewarpinfo
                targetstream.Write(BitConverter.GetBytes(dewarpinfodata.Length), 0, 4)
                targetstream.Write(dewarpinfodata, 0, dewarpinfodata.Length)
            Catch ex As Exception
                safefileclose(targetstream)
                safefiledelete(fullpath)
                Return -1
            End Try
        End If

        Return 0

    End Function

    Public Function WriteSample(ByVal data As Byte(), ByVal datasize As Integer) As Integer

        Dim newdatasize As Integer

        If targetstream Is Nothing Then Return -1

        Dim newdata As Byte()
        Dim writedata As Byte()
        Dim writedatasize As Integer

        Dim encrypt As Integer
        ' Byte 1 of the sample selects how its payload is stored; an unknown marker rejects the
        ' sample with -1 before anything is written.
        Select Case data(1)
            Case &HCC
                encrypt = eEncryptionStatus.CLEAR
            Case &HDA
                encrypt = eEncryptionStatus.ENCRYPT_AES128
            Case &HDB
                encrypt = eEncryptionStatus.ENCRYPT_AES192
            Case &HDC
                encrypt = eEncryptionStatus.ENCRYPT_AES256
            Case &HCD
                encrypt = eEncryptionStatus.KEYFRAME
            Case Else
                Return -1
        End Select

        ' The 32-bit value at offset 0x0E is the plain length, used as the size after decryption.
        Dim origlength As Integer = BitConverter.ToInt32(data, &HE)

        ' Only clear samples pass through unchanged; every other marker, including the keyframe
        ' one, is decrypted first.
        If encrypt = eEncryptionStatus.CLEAR Then
            writedata = data
            writedatasize = datasize
        Else
            If decryptor Is Nothing Then Return 1
            'si decripta il sample
            newdata = decryptor.DecryptSampleData(data, datasize, origlength)
            If newdata Is Nothing Then Return 1
            writedata = newdata
            writedatasize = origlength
        End If

        ' Re-encryption uses the writer's own status, and the resulting size comes back through
        ' newdatasize.
        If encryptor IsNot Nothing Then
            writedata = encryptor.EncryptSampleData(writedata, writedatasize, mainencryptionstatus, newdatasize, Nothing)
            writedatasize = newdatasize
        End If

        'si scrive il sample cosi' come e'
        Try
            targetstream.Write(writedata, 0, writedatasize)
        Catch ex As Exception
            Return -1
        End Try

        ' Counted only after a successful write, so the header total matches the samples actually
        ' written.
        writecounter += 1

        Return 0

    End Function

    Public Sub CloseFile()

        If targetstream IsNot Nothing Then
            Try
                'si aggiorna il numero nell'header a fine file prima di chiudere il file
                targetstream.Seek(4, SeekOrigin.Begin)
                targetstream.Write(BitConverter.GetBytes(writecounter), 0, 4)
            Catch ex As Exception

            End Try
        End If
        safefileclose(targetstream)

    End Sub

    ''' <summary>
    ''' Close errors are ignored so that cleanup paths never throw.
    ''' </summary>
    Private Sub safefileclose(ByVal filestream As FileStream)

        If filestream IsNot Nothing Then
            Try
                filestream.Close()
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Used after a failed header write to remove the partly created file; errors are ignored.
    ''' </summary>
    Private Sub safefiledelete(ByVal fullpath As String)

        Try
            File.Delete(fullpath)
        Catch ex As Exception

        End Try

    End Sub

End Class
