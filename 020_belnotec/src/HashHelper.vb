Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Class HashHelper

    ''' <summary>
    ''' Read chunk for HashStream: a 100000-byte range is hashed in reads of 65536 and 34464 bytes.
    ''' </summary>
    Private Const BUFFERSIZE As Integer = 65536

    ''' <summary>
    ''' State for hashing in steps: OpenStream, then AddData once per chunk, then GetHash, then
    ''' CloseStream.
    ''' </summary>
    Private algorithm As HashAlgorithm
    Private basestream As MemoryStream
    Private cryptostream As CryptoStream
    Private datacount As Long

    ''' <summary>
    ''' Makes the three key slots zero-length arrays; the caller's array needs at least three slots
    ''' and sees the change because the outer array is shared.
    ''' </summary>
    Public Shared Sub GetEmptyKeys(keys()() As Byte)

        ReDim keys(0)(-1)
        ReDim keys(1)(-1)
        ReDim keys(2)(-1)

    End Sub

    ''' <summary>
    ''' Derives three keys from the password with a fixed prefix: slot 0 is the 16-byte MD5 of its
    ''' SHA-1, slot 1 the 20-byte SHA-1, slot 2 the 32-byte SHA-256.
    ''' </summary>
    Public Shared Sub GetPasswordKeys(password As String, keys()() As Byte)

        keys(0) = HashHelper.SHA1MD5Hash("SALT_PLACEHOLDER" & password)
        keys(1) = HashHelper.SHA1Hash2("SALT_PLACEHOLDER" & password)
        keys(2) = HashHelper.SHA256Hash2("SALT_PLACEHOLDER" & password)

        ' Grows the SHA-1 key from 20 to 24 bytes, keeping its bytes and setting four fixed bytes
        ' at indexes 20 to 23.
        ReDim Preserve keys(1)(0 To 23)
        keys(1)(20) = &H41
        keys(1)(21) = &H54
        keys(1)(22) = &H53
        keys(1)(23) = &H30

    End Sub

    ''' <summary>
    ''' Hashes the UTF-8 bytes and returns Base64 text: 24 characters for a 16-byte MD5, 28 for
    ''' SHA-1 and 44 for SHA-256.
    ''' </summary>
    Public Shared Function MD5Hash(input As String) As String

        Dim cryptsystem As New MD5CryptoServiceProvider
        Dim data() As Byte = Encoding.UTF8.GetBytes(input)
        Dim output() As Byte = cryptsystem.ComputeHash(data)
        cryptsystem.Clear()

        Return Convert.ToBase64String(output)

    End Function

    Public Shared Function SHA1Hash(input As String) As String

        Dim cryptsystem As New SHA1CryptoServiceProvider
        Dim data() As Byte = Encoding.UTF8.GetBytes(input)
        Dim output() As Byte = cryptsystem.ComputeHash(data)
        cryptsystem.Clear()

        Return Convert.ToBase64String(output)

    End Function

    Public Shared Function SHA1Hash2(input As String) As Byte()

        Dim cryptsystem As New SHA1CryptoServiceProvider
        Dim data() As Byte = Encoding.UTF8.GetBytes(input)
        Dim output() As Byte = cryptsystem.ComputeHash(data)
        cryptsystem.Clear()

        Return output

    End Function

    Public Shared Function SHA1Hash2(input() As Byte) As Byte()

        Dim cryptsystem As New SHA1CryptoServiceProvider
        Dim output() As Byte = cryptsystem.ComputeHash(input)
        cryptsystem.Clear()

        Return output

    End Function

    Public Shared Function SHA256Hash(password As String) As String

        Dim cryptsystem As New SHA256Managed
        Dim data() As Byte = Encoding.UTF8.GetBytes(password)
        Dim output() As Byte = cryptsystem.ComputeHash(data)
        cryptsystem.Clear()

        Return Convert.ToBase64String(output)

    End Function

    Public Shared Function SHA256Hash2(password As String) As Byte()

        Dim cryptsystem As New SHA256Managed
        Dim data() As Byte = Encoding.UTF8.GetBytes(password)
        Dim output() As Byte = cryptsystem.ComputeHash(data)
        cryptsystem.Clear()

        Return output

    End Function

    ''' <summary>
    ''' MD5 is taken over the 20 SHA-1 digest bytes, not over the text, giving 16 bytes.
    ''' </summary>
    Public Shared Function SHA1MD5Hash(input As String) As Byte()

        Dim sha1 As New SHA1CryptoServiceProvider
        Dim md5 As New MD5CryptoServiceProvider
        Dim data() As Byte = Encoding.UTF8.GetBytes(input)
        Dim output() As Byte = sha1.ComputeHash(data)
        output = md5.ComputeHash(output)
        sha1.Clear()
        md5.Clear()

        Return output

    End Function

    ''' <summary>
    ''' Hashes size bytes from start through a CryptoStream handed back in cryptostream; a bad
    ''' range, a failed read or cancellation gives Nothing rather than an exception.
    ''' </summary>
    Public Shared Function HashStream(filestream As FileStream,
                                      ByRef cryptostream As Stream,
                                      algorithm As HashAlgorithm,
                                      Optional start As Long = 0,
                                      Optional size As Long = -1,
                                      Optional callback As Action(Of Double) = Nothing,
                                      Optional token As CounterToken = Nothing) As Byte()

        If filestream Is Nothing Then
            Return Nothing
        End If

        Dim filelength As Long
        Try
            filelength = filestream.Length
        Catch ex As Exception
            Return Nothing
        End Try

        ' With size -1 the range runs to the end: length 1000 and start 200 give 800.
        If size = -1 Then
            size = filelength - start
        End If
        If size < 1 Then
            Return Nothing
        End If

        If start + size > filelength Then
            Return Nothing
        End If

        Try
            filestream.Position = start
        Catch ex As Exception
            Return Nothing
        End Try

        Dim length As Long = size
        Dim buffer(0 To BUFFERSIZE - 1) As Byte

        cryptostream = New CryptoStream(filestream, algorithm, CryptoStreamMode.Read)

        Dim reqsize As Integer
        Dim readsize As Integer

        Do

            ' Checked before each chunk, so cancellation takes effect within one 64 KiB read.
            If token?.IsSignalled() Then
                Return Nothing
            End If

            reqsize = BUFFERSIZE
            If length < reqsize Then
                reqsize = CInt(length)
            End If

            Try
                readsize = cryptostream.Read(buffer, 0, reqsize)
            Catch ex As Exception
                Return Nothing
            End Try

            length -= readsize

            ' Fraction done: with size 100000 the first call gets 0.65536 and the last 1.
            callback?.Invoke((size - length) / size)

        Loop Until length = 0

        ' A read at the file's end lets the CryptoStream see end of input and run the final block;
        ' only then is algorithm.Hash filled in.
        Try
            filestream.Seek(0, SeekOrigin.End)
            cryptostream.Read(buffer, 0, 1)
        Catch ex As Exception
            Return Nothing
        End Try

        Return algorithm.Hash

    End Function

    Public Sub OpenStream()

        algorithm = New SHA1CryptoServiceProvider
        basestream = New MemoryStream
        cryptostream = New CryptoStream(basestream, algorithm, CryptoStreamMode.Read)

    End Sub

    ''' <summary>
    ''' The chunk goes into the cleared memory stream and is read back through the CryptoStream so
    ''' the hash takes it in; the read puts the same bytes back into data.
    ''' </summary>
    Public Sub AddData(data() As Byte, offset As Integer, count As Integer)

        basestream.SetLength(0)
        basestream.Write(data, offset, count)
        basestream.Position = 0
        cryptostream.Read(data, offset, count)
        datacount += count

    End Sub

    ''' <summary>
    ''' Nothing if AddData never ran; otherwise one more read at the memory stream's end finalizes
    ''' the hash, as in HashStream.
    ''' </summary>
    Public Function GetHash() As Byte()

        If datacount = 0 Then
            Return Nothing
        End If

        Dim endsample(0 To 1) As Byte
        cryptostream.Read(endsample, 0, 1)

        Return algorithm.Hash

    End Function

    ''' <summary>
    ''' Closing the CryptoStream closes the memory stream too and Clear releases the algorithm, so
    ''' OpenStream must run again before reuse.
    ''' </summary>
    Public Sub CloseStream()

        cryptostream.Close()
        algorithm.Clear()

    End Sub

End Class
