Option Explicit On
Imports System.IO, System.Xml.Serialization, System.Security.Cryptography, System.Text

''' <summary>
''' Installer details taken from an InstallerCertificate XML document, given either as base64 text
''' or as a file; the file path also checks an RSA signature over the fields.
''' </summary>
Public Class MainInstallerCertificate
	
	Public Property InstallerName As String
	Public Property InstallerNumber As String
	Public Property SupportPhone As String
	Public Property SupportUrl As String
	Public Property Logo As String

	
	Public Property Signature As String
	Public Property ATEASID As Integer
	''' <summary>
	''' Keeps the XML text exactly as decoded or read, so ToString can re-encode it to the same
	''' base64 form FromString accepts.
	''' </summary>
	Public certificatesourcetext As String
	
	Public Shared Function FromString(certificatedata As String) As MainInstallerCertificate
		Dim decodedbytes As Byte()
		Dim serializededata As String
		Try
			' Input that is not base64 returns Nothing.
			decodedbytes = Convert.FromBase64String(certificatedata)
		Catch ex As Exception
			Return Nothing
		End Try
		'bytove pole prevedeme do UTF8 kodovaneho textu
		serializededata = Text.Encoding.UTF8.GetString(decodedbytes)
		
		Dim userializer As New XmlSerializer(GetType(InstallerCertificate))
		Dim sreader = New StringReader(serializededata)
		Dim icertificate As InstallerCertificate
		Dim excdeserialize As Boolean
		Try
			' Deserialize exceptions become Nothing; the reader is closed before that result is
			' checked.
			icertificate = userializer.Deserialize(sreader)
		Catch ex As Exception
			icertificate = Nothing
			excdeserialize = True
		End Try
		sreader.Close()
	
		If excdeserialize Then Return Nothing
	
		' In VB, comparing a string that is Nothing with "" gives True, so missing fields and
		' empty fields are both rejected.
		If icertificate.name = "" OrElse
		 icertificate.idnumber = "" OrElse
		 icertificate.supportphone = "" OrElse
		 icertificate.supporturl = "" OrElse
		 icertificate.logo = "" OrElse
		 icertificate.signature = "" Then Return Nothing
		
		' This path copies neither Signature nor ATEASID and does not call VerifySignature.
		Return New MainInstallerCertificate With {
			.InstallerName = icertificate.name,
			.InstallerNumber = icertificate.idnumber,
			.SupportPhone = icertificate.supportphone,
			.SupportUrl = icertificate.supporturl,
			.Logo = icertificate.logo,
			.certificatesourcetext = serializededata
		}
	End Function
	
	Public Overrides Function ToString() As String
		Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(certificatesourcetext))
	End Function
	
	''' <summary>
	''' Produces an object whose InstallerCertificate array holds a single object; Signature and
	''' ATEASID are not included.
	''' </summary>
	Public Function ToJSONString() As String
		Dim sb As New Text.StringBuilder
		sb.Append("{""InstallerCertificate"":[")
		sb.Append("{")
		sb.Append("""InstallerName"":""" & escapejson(InstallerName) & """,")
		sb.Append("""InstallerNumber"":""" & escapejson(InstallerNumber) & """,")
		sb.Append("""SupportPhone"":""" & escapejson(SupportPhone) & """,")
		sb.Append("""SupportUrl"":""" & escapejson(SupportUrl) & """,")
		sb.Append("""Logo"":""" & escapejson(Logo) & """")
		sb.Append("}")
		sb.Append("]}")
		Return sb.ToString()
	End Function
	
	Public Shared Function FromFile(filename As String, ateasid As Integer) As MainInstallerCertificate
		If Not IO.File.Exists(filename) Then Return Nothing
		Dim uz As New XmlSerializer(GetType(InstallerCertificate))
		Dim sr As StreamReader = Nothing
		Dim excopenfile As Boolean
		' Do with Loop While False runs once; it lets Exit Do leave the block on failure.
		Do
			Try
				sr = New StreamReader(filename)
			Catch ex As Exception
				excopenfile = True
				Exit Do
			End Try
		Loop While False
		Dim serializededata As String = Nothing
		If Not excopenfile Then
			Do
				Try
					serializededata = sr.ReadToEnd()
				Catch ex As Exception
					excopenfile = True
				End Try
				' Close is attempted even when reading failed, and any error it raises is ignored.
				Try
					sr.Close()
				Catch ex As Exception

				End Try
			Loop While false
		End If
		If excopenfile Then Return Nothing
		Dim reader =	New StringReader(serializededata)
		Dim icertificate As InstallerCertificate
		Do
			Try
				icertificate = uz.Deserialize(reader)
			Catch ex As Exception
				icertificate = Nothing
				excopenfile = True
			End Try
			reader.Close()
		Loop While False
		If excopenfile Then Return Nothing

		If icertificate.name = "" OrElse
		 icertificate.idnumber = "" OrElse
		 icertificate.supportphone = "" OrElse
		 icertificate.supporturl = "" OrElse
		 icertificate.logo = "" OrElse
		 icertificate.signature = "" Then Return nothing

		' ATEASID comes from the caller, not from the file, and it is part of the signed text, so
		' a file verifies only for the id it was signed with.
		Dim certinstaller =	New MainInstallerCertificate With {
		 .InstallerName = icertificate.name,
		 .InstallerNumber = icertificate.idnumber,
		 .SupportPhone = icertificate.supportphone,
		 .SupportUrl = icertificate.supporturl,
		 .Logo = icertificate.logo,
		 .Signature = icertificate.signature,
		 .ATEASID = ateasid,
		 .certificatesourcetext = serializededata
		 }
		 
		 ' Every failure, whether in reading, parsing, the field checks or the signature, gives
		 ' Nothing instead of an exception.
		 If Not certinstaller.VerifySignature Then Return Nothing
		 
		 Return certinstaller
	End Function
	
	Public Function VerifySignature() As Boolean
		'klic verejneho certifikatu
		Dim pubkey = "<RSAKeyValue><Modulus>2/wtxRpzRVKexjTjGfnN/T1EXUeCA1ZoKCzA3OEsdWUTanV0IbnmNSw6cLp1SyBHqAbqRUTEyePQE7Q0i5fZ5Bdr40BDhILhuMHPTUl49mzOcno2ngEqqzzSZaqNGnQIGB3pT/o06WHffPnsNIAvdXhAVdAhMCPhUsjqtacZ40s=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
		
		'cil na ktery certifikat vytvarime podpis
		Dim certcleartext = "NORTEVIO" & _InstallerName & _InstallerNumber & _SupportPhone & _SupportUrl & _Logo & solrenor.Converter.ToString(_ATEASID)
		' The signed text is the fixed prefix, then the five fields and the ATEASID text, joined
		' with no separators. Changing their order or adding a field makes every existing
		' signature fail.
		Dim certclearbytes = System.Text.Encoding.UTF8.GetBytes(certcleartext)

		'preklad podpisu cidlo
		Dim signedhash As Byte()
		Try
				' A Signature that is not valid base64 returns False.
				signedhash = Convert.FromBase64String(_Signature)
		Catch ex As Exception
			Return False
		End Try

		'prevedeni cile certifikatu na hash
		Dim shahasher As New SHA1CryptoServiceProvider
		Dim certclearhash = shahasher.ComputeHash(certclearbytes)
		'Priprava rozsifrovani pomoci publicke casti
		Dim usedrsa As New RSACryptoServiceProvider
		' The embedded key holds only a modulus and an exponent, so it can verify signatures but
		' cannot sign.
		usedrsa.FromXmlString( pubkey )
		'Porovnani HASH obekt s HASHem dekryptovanym 
		Dim hashresult = usedrsa.VerifyHash(certclearhash, CryptoConfig.MapNameToOID("SHA1"), signedhash )

		' VerifyHash compares the signature against the SHA-1 hash of the text using PKCS#1 v1.5
		' padding. Both providers are cleared on either branch.
		If Not hashresult Then
			'Chyba certifikatu podpis neodpovida
			shahasher.Clear()
			usedrsa.Clear()
			Return False
		Else
			'podpis odpovidá
			shahasher.Clear()
			usedrsa.Clear()
			Return True
		End If

	End Function
	
	''' <summary>
	''' Unlike the JSONKey and SimpleJSON versions, this one escapes only backslashes and quotes;
	''' control characters pass through unchanged.
	''' </summary>
	Private Shared Function escapejson(value As String) As String
		Return solrenor.StringHelper.SafeReplace(solrenor.StringHelper.SafeReplace(value, "\", "\\", False, False), """", "\""", False, False)
	End Function
	
End Class
