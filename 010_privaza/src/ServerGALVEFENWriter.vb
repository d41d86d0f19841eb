' Writes samples into one backup file: a 16-byte header, an optional dewarp atom, then the sample
' data. Each sample is decrypted from its source key when needed and re-encrypted with the task
' key when one was given. Calls go CreateFolder, CreateFile, WriteSample for each sample, then
' CloseFile, which patches the sample count into the header. Failures during folder or file
' creation close the cryptors, just as CloseFile does.
Imports solrenor
Imports belnotec
Imports System.IO
Public Class ServerGALVEFENWriter
    Const ATSHEADERSIZE As Integer = 16
    Dim targetstream As FileStream
    Dim writecounter As Integer
    Dim decryptor As MainCrypt
    Dim encryptor As MainCrypt
    Dim mainencryptionstatus As Integer
    ''' <summary>
    ''' The decryptor exists only when the first source key is non-empty; without it, encrypted
    ''' samples are skipped. Encryption status 2, 3 or 4 puts the single target key in the first,
    ''' second or third MainCrypt slot, and that status is stamped on every written sample.
    ''' </summary>
    Public Sub New(ByVal decryptkey128 As Byte(), ByVal decryptkey192 As Byte(), ByVal decryptkey256 As Byte(),
                   ByVal encryptkey As Byte(), ByVal status As Integer)
        If decryptkey128.Length > 0 Then
            decryptor = New MainCrypt(decryptkey128, decryptkey192, decryptkey256)
        End If
        If encryptkey.Length > 0 Then
            Select Case status
                Case 2
                    encryptor = New MainCrypt(encryptkey, Nothing, Nothing)
                Case 3
                    encryptor = New MainCrypt(Nothing, encryptkey, Nothing)
                Case 4
                    encryptor = New MainCrypt(Nothing, Nothing, encryptkey)
            End Select
            mainencryptionstatus = status
        End If
    End Sub
    Public Function CreateFolder(ByVal folder As String) As Integer
        If Not Directory.Exists(folder) Then
            Try
                Directory.CreateDirectory(folder)
            Catch ex As Exception
                closecryptors()
                Return -1
            End Try
        End If
        Return 0
    End Function
    Public Function CreateFile(ByVal fullpath As String, ByVal dewarpinfodata As Byte()) As Integer
        writecounter = 0
        Try
            targetstream = New FileStream(fullpath, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
        Catch ex As Exception
            closecryptors()
            Return -1
        End Try
        ' Header layout: bytes 0 to 2 hold 10, and byte 3 is 11 for plain or 12 for encrypted
        ' content, with bit 32 added when a dewarp atom follows. Bytes 4 to 7 receive the sample
        ' count at close, and the rest stay zero.
        Dim content As Byte() = New Byte(ATSHEADERSIZE - 1) {}
        content(0) = 10
        content(1) = 10
        content(2) = 10
        If encryptor Is Nothing Then
            content(3) = 11
        Else
            content(3) = 12
        End If
        If Not dewarpinfodata Is Nothing Then
            content(3) = content(3) Or 32
        End If
        Try
            targetstream.Write(content, 0, ATSHEADERSIZE)
        Catch ex As Exception
            ' A failed header write closes and deletes the half-made file, so no headerless file
            ' is left behind.
            safestreamclose(targetstream)
            safefiledelete(fullpath)
            closecryptors()
            Return -1
        End Try
        If Not dewarpinfodata Is Nothing Then
            If Not writeatom(255, dewarpinfodata) Then
                safestreamclose(targetstream)
                safefiledelete(fullpath)
                closecryptors()
                Return -1
            End If
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Returns 0 when the sample is written, and 1 when an encrypted sample cannot be decrypted and
    ''' is skipped. It returns -1 when no file is open or the write fails. Only written samples
    ''' raise writecounter.
    ''' </summary>
    Public Function WriteSample(ByVal sample As MediaSample) As Integer
        Dim encryptsize As Integer
        If targetstream Is Nothing Then
            Return -1
        End If
        If sample.encryptionstatus > 0 Then
            If decryptor Is Nothing Then
                Return 1
            End If
            Dim decryptbuffer As Byte() = decryptor.DecryptSampleData(sample.samplebuffer, sample.encryptsize, sample.datasize)
            If decryptbuffer Is Nothing Then
                Return 1
            End If
            sample.encryptionstatus = 0
            sample.samplebuffer = decryptbuffer
            ' After decryption the buffer holds exactly datasize bytes, and encryptsize is the
            ' byte count written below, so it must match the buffer.
            sample.encryptsize = sample.datasize
        End If
        If sample.IsAction Then
            sample.ApplyAction()
            sample.ResetAction()
        End If
        If Not encryptor Is Nothing Then
            Dim encryptbuffer As Byte() = encryptor.EncryptSampleData(sample.samplebuffer, sample.datasize, mainencryptionstatus, encryptsize, Nothing)
            sample.encryptionstatus = mainencryptionstatus
            sample.samplebuffer = encryptbuffer
            sample.encryptsize = encryptsize
        End If
        Try
            targetstream.Write(sample.samplebuffer, 0, sample.encryptsize)
        Catch ex As Exception
            Return -1
        End Try
        writecounter += 1
        Return 0
    End Function
    Public Sub CloseFile()
        If Not targetstream Is Nothing Then
            Try
                ' Overwrites header bytes 4 to 7 with the number of written samples; errors are
                ' swallowed so the stream is still closed.
                targetstream.Seek(4, SeekOrigin.Begin)
                targetstream.Write(BitConverter.GetBytes(writecounter), 0, 4)
            Catch ex As Exception
            End Try
        End If
        safestreamclose(targetstream)
        closecryptors()
    End Sub
    Private Sub safefiledelete(ByVal fullpath As String)
        Try
            File.Delete(fullpath)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub safestreamclose(ByVal stream As Stream)
        Try
            If Not stream Is Nothing Then
                stream.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' An atom is the byte 255, the id as one byte, the data length as four bytes in machine byte
    ''' order, and then the data itself.
    ''' </summary>
    Private Function writeatom(ByVal atomid As Short, ByVal atomdata As Byte()) As Boolean
        Try
            targetstream.Write(New Byte() {255, CByte(atomid)}, 0, 2)
            targetstream.Write(BitConverter.GetBytes(atomdata.Length), 0, 4)
            targetstream.Write(atomdata, 0, atomdata.Length)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    Private Sub closecryptors()
        If Not decryptor Is Nothing Then
            decryptor.Close()
        End If
        If Not encryptor Is Nothing Then
            encryptor.Close()
        End If
    End Sub
End Class
