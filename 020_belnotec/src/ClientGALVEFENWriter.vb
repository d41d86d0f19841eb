Imports solrenor
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
''' <summary>
''' Writes a recording file in the layout FileReplayEngine.LoadHeader reads: a 16-byte header
''' (10, 10, 10 or 11 for other content, flags; sample count at 4; signature offset at 8), the
''' layout data of a multiple file, an optional dewarp atom, then the samples. Samples are
''' decrypted with the old keys and re-encrypted with the new key when one is given. With a
''' certificate, CloseFile appends a CMS signature over the SHA1 of everything after the first
''' 16 bytes, as FileReplayEngine.SignFile does.
''' </summary>
Public Class ClientGALVEFENWriter
    Private Const ATSHEADERSIZE As Integer = 16
    Private targetstream As FileStream
    Private writecounter As Integer
    Private decryptor As MainCrypt
    Private encryptor As MainCrypt
    Private mainencryptionstatus As Integer
    Private signcertificate As X509Certificate2
    Private signincludeoption As X509IncludeOption

    ''' <summary>
    ''' Status 2, 3 or 4 selects which MainCrypt key slot receives encryptkey. An empty encryptkey
    ''' writes the samples in clear.
    ''' </summary>
    Public Sub New(ByVal decryptkey128 As Byte(), ByVal decryptkey192 As Byte(), ByVal decryptkey256 As Byte(),
                   ByVal encryptkey As Byte(), ByVal status As Integer,
                   ByVal certificate As X509Certificate2, ByVal includeoption As X509IncludeOption)
        If decryptkey128 IsNot Nothing AndAlso decryptkey128.Length > 0 Then
            decryptor = New MainCrypt(decryptkey128, decryptkey192, decryptkey256)
        End If
        If encryptkey IsNot Nothing AndAlso encryptkey.Length > 0 Then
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
        signcertificate = certificate
        signincludeoption = includeoption
    End Sub

    ''' <summary>
    ''' Returns 0 when the file is created with its header, -1 otherwise (no file is left behind).
    ''' </summary>
    Public Function CreateFile(ByVal folder As String, ByVal fullpath As String, ByVal multiplemode As Integer, ByVal layoutdata As Byte(),
                               ByVal dewarpinfodata As Byte(), ByVal isothercontent As Boolean) As Integer
        writecounter = 0
        Try
            If folder <> "" AndAlso Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
            targetstream = New FileStream(fullpath, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
        Catch ex As Exception
            closecryptors()
            Return -1
        End Try
        Dim content As Byte() = New Byte(ATSHEADERSIZE - 1) {}
        content(0) = 10
        content(1) = 10
        content(2) = If(isothercontent, CByte(11), CByte(10))
        Dim miscflags1 As Byte = If(encryptor Is Nothing, CByte(11), CByte(12))
        Dim miscflags2 As Byte = 0
        If multiplemode = 1 Then miscflags2 = 1
        If multiplemode = 2 Then miscflags2 = 4
        If dewarpinfodata IsNot Nothing Then miscflags2 = miscflags2 Or CByte(2)
        content(3) = (miscflags2 << 4) Or miscflags1
        Try
            targetstream.Write(content, 0, ATSHEADERSIZE)
            If multiplemode > 0 Then targetstream.Write(layoutdata, 0, layoutdata.Length)
            If dewarpinfodata IsNot Nothing Then
                targetstream.Write(New Byte() {255, 255}, 0, 2)
                targetstream.Write(BitConverter.GetBytes(dewarpinfodata.Length), 0, 4)
                targetstream.Write(dewarpinfodata, 0, dewarpinfodata.Length)
            End If
        Catch ex As Exception
            safestreamclose()
            Try
                File.Delete(fullpath)
            Catch ex2 As Exception
            End Try
            closecryptors()
            Return -1
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Returns 0 when written, -1 when no file is open or the write fails, 1 when an encrypted
    ''' sample cannot be decrypted (the sample is skipped).
    ''' </summary>
    Public Function WriteSample(ByVal sample As MediaSample) As Integer
        If targetstream Is Nothing Then Return -1
        If sample.encryptionstatus > 0 Then
            If decryptor Is Nothing Then Return 1
            Dim decryptbuffer As Byte() = decryptor.DecryptSampleData(sample.samplebuffer, sample.encryptsize, sample.datasize)
            If decryptbuffer Is Nothing Then Return 1
            sample.encryptionstatus = 0
            sample.samplebuffer = decryptbuffer
            sample.encryptsize = sample.datasize
        End If
        If encryptor IsNot Nothing Then
            Dim encryptsize As Integer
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
        If targetstream IsNot Nothing Then
            Try
                targetstream.Seek(4, SeekOrigin.Begin)
                targetstream.Write(BitConverter.GetBytes(writecounter), 0, 4)
                If signcertificate IsNot Nothing Then signfile()
            Catch ex As Exception
            End Try
        End If
        safestreamclose()
        closecryptors()
    End Sub

    Private Sub signfile()
        targetstream.Seek(ATSHEADERSIZE, SeekOrigin.Begin)
        Dim hasher As New Security.Cryptography.SHA1CryptoServiceProvider
        Dim filehash As Byte() = hasher.ComputeHash(targetstream)
        hasher.Clear()
        Dim cms As New Security.Cryptography.Pkcs.SignedCms(New Security.Cryptography.Pkcs.ContentInfo(filehash))
        Dim signer As New Security.Cryptography.Pkcs.CmsSigner(signcertificate)
        signer.IncludeOption = signincludeoption
        cms.ComputeSignature(signer, False)
        Dim signature As Byte() = cms.Encode
        Dim signatureoffset As Long = targetstream.Seek(0, SeekOrigin.End)
        targetstream.Write(signature, 0, signature.Length)
        targetstream.Seek(8, SeekOrigin.Begin)
        targetstream.Write(BitConverter.GetBytes(signatureoffset), 0, 8)
    End Sub

    Private Sub safestreamclose()
        Try
            If targetstream IsNot Nothing Then targetstream.Close()
        Catch ex As Exception
        End Try
        targetstream = Nothing
    End Sub

    Private Sub closecryptors()
        If decryptor IsNot Nothing Then decryptor.Close()
        If encryptor IsNot Nothing Then encryptor.Close()
    End Sub
End Class
