Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' AES for stored passwords and settings (Shared string calls) and for media samples (an
''' instance holding the 128, 192 and 256 bit keys).
''' A sample keeps its 28 byte header in plain text. Its second byte tells the encryption status;
''' status 1 uses the 128 bit key with a zero IV, status 2, 3 and 4 use the 128, 192 or 256 bit
''' key with an IV stored after the header. The encrypted data starts with a copy of the first
''' 8 header bytes, which lets decryption recognise a wrong key and restore the second byte.
''' So an encrypted sample is 28 + (16 for the IV) + the plain data after the header plus 8,
''' rounded up to 16 bytes, as MediaSample computes encryptsize.
''' </summary>
Public Class MainCrypt

	Private Const HEADERSIZE As Integer = 28
	Private Const CHECKSIZE As Integer = 8
	Private Const BLOCKSIZE As Integer = 16

	''' <summary>
	''' Second header byte of an encrypted sample, for encryption status 1 to 4.
	''' </summary>
	Private Shared ReadOnly statusmarkers() As Byte = {0, &HC1, &HC2, &HC3, &HC4}

	''' <summary>
	''' Key and IV of the Shared string calls when the caller passes none.
	''' </summary>
	Private Shared ReadOnly defaultkey() As Byte = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("solrenor.MainCrypt.key"))
	Private Shared ReadOnly defaultiv() As Byte = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes("solrenor.MainCrypt.iv"))

	Private keys(4)() As Byte
	Private cryptsystem As Aes

	Public Sub New(ByVal key128() As Byte, ByVal key192() As Byte, ByVal key256() As Byte)

		keys(1) = key128
		keys(2) = key128
		keys(3) = key192
		keys(4) = key256

		cryptsystem = Aes.Create()
		cryptsystem.Mode = CipherMode.CBC
		cryptsystem.Padding = PaddingMode.None

	End Sub

	Public Sub Close()

		cryptsystem?.Clear()
		cryptsystem = Nothing

	End Sub

#Region " samples "

	''' <summary>
	''' Encrypts the first size bytes of a sample with the key of the given status (1 to 4) and
	''' returns the new buffer; encryptsize receives its length. Without an iv a random one is
	''' made. Returns Nothing when the status has no key.
	''' </summary>
	Public Function EncryptSampleData(ByVal data() As Byte, ByVal size As Integer, ByVal status As Integer, ByRef encryptsize As Integer, ByVal iv() As Byte) As Byte()

		If status < 1 OrElse status > 4 OrElse Not haskey(status) OrElse size <= HEADERSIZE Then Return Nothing

		Dim ivsize As Integer = If(status = 1, 0, BLOCKSIZE)
		Dim plainsize As Integer = alignvalue(size - HEADERSIZE + CHECKSIZE, BLOCKSIZE)
		Dim plain(plainsize - 1) As Byte
		Buffer.BlockCopy(data, 0, plain, 0, CHECKSIZE)
		Buffer.BlockCopy(data, HEADERSIZE, plain, CHECKSIZE, size - HEADERSIZE)

		If status = 1 Then
			iv = New Byte(BLOCKSIZE - 1) {}
		ElseIf iv Is Nothing Then
			iv = New Byte(BLOCKSIZE - 1) {}
			Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
				rng.GetBytes(iv)
			End Using
		End If

		Dim cipher() As Byte
		Using transform As ICryptoTransform = cryptsystem.CreateEncryptor(keys(status), iv)
			cipher = transform.TransformFinalBlock(plain, 0, plainsize)
		End Using

		encryptsize = HEADERSIZE + ivsize + plainsize
		Dim result(encryptsize - 1) As Byte
		Buffer.BlockCopy(data, 0, result, 0, HEADERSIZE)
		result(1) = statusmarkers(status)
		If ivsize > 0 Then Buffer.BlockCopy(iv, 0, result, HEADERSIZE, ivsize)
		Buffer.BlockCopy(cipher, 0, result, HEADERSIZE + ivsize, plainsize)

		Return result

	End Function

	''' <summary>
	''' Decrypts an encrypted sample of encryptsize bytes back to its datasize plain bytes. Returns
	''' Nothing when the sample is not encrypted, its key is missing or wrong, or the sizes do not
	''' fit.
	''' </summary>
	Public Function DecryptSampleData(ByVal data() As Byte, ByVal encryptsize As Integer, ByVal datasize As Integer) As Byte()

		If data Is Nothing OrElse data.Length < encryptsize OrElse datasize <= HEADERSIZE Then Return Nothing

		Dim status As Integer = Array.IndexOf(statusmarkers, data(1))
		If status < 1 OrElse Not haskey(status) Then Return Nothing

		Dim ivsize As Integer = If(status = 1, 0, BLOCKSIZE)
		Dim plainsize As Integer = alignvalue(datasize - HEADERSIZE + CHECKSIZE, BLOCKSIZE)
		If encryptsize <> HEADERSIZE + ivsize + plainsize Then Return Nothing

		Dim iv(BLOCKSIZE - 1) As Byte
		If ivsize > 0 Then Buffer.BlockCopy(data, HEADERSIZE, iv, 0, ivsize)

		Dim plain() As Byte
		Using transform As ICryptoTransform = cryptsystem.CreateDecryptor(keys(status), iv)
			plain = transform.TransformFinalBlock(data, HEADERSIZE + ivsize, plainsize)
		End Using

		'the check bytes must repeat the header, except the status byte and the device id (bytes 4
		'and 5), which a replaying device sets to its own
		For i As Integer = 0 To CHECKSIZE - 1
			If i <> 1 AndAlso i <> 4 AndAlso i <> 5 AndAlso plain(i) <> data(i) Then Return Nothing
		Next

		Dim result(datasize - 1) As Byte
		Buffer.BlockCopy(data, 0, result, 0, HEADERSIZE)
		result(1) = plain(1)
		Buffer.BlockCopy(plain, CHECKSIZE, result, HEADERSIZE, datasize - HEADERSIZE)

		Return result

	End Function

	Private Function haskey(ByVal status As Integer) As Boolean

		Dim key() As Byte = keys(status)
		Return key IsNot Nothing AndAlso (key.Length = 16 OrElse key.Length = 24 OrElse key.Length = 32)

	End Function

	Private Shared Function alignvalue(ByVal source As Integer, ByVal block As Integer) As Integer

		Dim rest As Integer = source Mod block
		Return If(rest = 0, source, source + block - rest)

	End Function

#End Region

#Region " strings "

	''' <summary>
	''' Encrypts the UTF-8 bytes of text and returns them as Base64. Without key or iv the
	''' built-in ones are used.
	''' </summary>
	Public Shared Function EncryptStringToString(ByVal text As String, Optional ByVal key() As Byte = Nothing, Optional ByVal iv() As Byte = Nothing) As String

		If text Is Nothing Then text = ""

		Using aescrypt As Aes = createstringcrypt(key, iv)
			Using transform As ICryptoTransform = aescrypt.CreateEncryptor()
				Dim plain() As Byte = Encoding.UTF8.GetBytes(text)
				Return Convert.ToBase64String(transform.TransformFinalBlock(plain, 0, plain.Length))
			End Using
		End Using

	End Function

	''' <summary>
	''' Reverses EncryptStringToString with the same key and iv. Text that is no Base64 or does
	''' not decrypt with that key gives "".
	''' </summary>
	Public Shared Function DecryptStringToString(ByVal text As String, Optional ByVal key() As Byte = Nothing, Optional ByVal iv() As Byte = Nothing) As String

		If text = "" Then Return ""

		Try
			Using aescrypt As Aes = createstringcrypt(key, iv)
				Using transform As ICryptoTransform = aescrypt.CreateDecryptor()
					Dim cipher() As Byte = Convert.FromBase64String(text)
					Return Encoding.UTF8.GetString(transform.TransformFinalBlock(cipher, 0, cipher.Length))
				End Using
			End Using
		Catch ex As FormatException
			Return ""
		Catch ex As CryptographicException
			Return ""
		Catch ex As ArgumentException
			' Mono's answer to Base64 that is no whole number of blocks.
			Return ""
		End Try

	End Function

	Private Shared Function createstringcrypt(ByVal key() As Byte, ByVal iv() As Byte) As Aes

		Dim aescrypt As Aes = Aes.Create()
		aescrypt.Mode = CipherMode.CBC
		aescrypt.Padding = PaddingMode.PKCS7
		aescrypt.Key = If(key, defaultkey)
		aescrypt.IV = If(iv, defaultiv)
		Return aescrypt

	End Function

#End Region

End Class
