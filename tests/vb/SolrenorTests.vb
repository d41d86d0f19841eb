Imports solrenor

Public Class SolrenorTests

    <Fact>
    Public Sub ConverterParsesInvariantTextAndFlagsBadOrOverflowingText()
        Dim ok As Boolean = True
        ' " -12 " parses to -12 while ok stays True, so the parser accepts leading and trailing
        ' spaces and keeps the sign.
        Assert.Equal(CShort(-12), Converter.ToShort(" -12 ", ok))
        Assert.True(ok)
        ' "1.5" with a dot reads as 1.5, the invariant decimal point, whatever culture the machine
        ' runs under.
        Assert.Equal(1.5R, Converter.ToDouble("1.5", ok))
        Assert.True(ok)

        ' 70000 is above Short's maximum of 32767, so the result is 0 and ok turns False rather
        ' than an overflow exception escaping.
        Assert.Equal(CShort(0), Converter.ToShort("70000", ok))
        Assert.False(ok)
        ' once False, the flag stays False and later parses are skipped
        Assert.Equal(0, Converter.ToInteger("5", ok))
        Assert.False(ok)

        ' The caller must reset ok before each independent parse, because a False flag from an
        ' earlier parse makes the next one return 0 untouched.
        ok = True
        ' Group separators are not accepted: "1,000" gives 0 and clears ok.
        Assert.Equal(0, Converter.ToInteger("1,000", ok))
        Assert.False(ok)
        ok = True
        ' Empty text is not treated as an error: it yields 0 and leaves ok True.
        Assert.Equal(0, Converter.ToInteger("", ok))
        Assert.True(ok)
        Assert.Equal("1.5", Converter.ToString(1.5R))
    End Sub

    <Fact>
    Public Sub NaturalComparerSortsNumberRunsByValue()
        ' "file02b" holds the digit run 02, equal in value to the 2 of "file2".
        Dim names As New List(Of String)({"file10", "file2", "file1", "file02b"})
        names.Sort(New NaturalComparer())
        ' Digit runs compare by value, so 10 sorts after 2 although "1" < "2" as text; file2 and
        ' file02b tie on the run 2, and file2 comes first.
        Assert.Equal(New String() {"file1", "file2", "file02b", "file10"}, names.ToArray())
    End Sub

    <Fact>
    Public Sub SafeJoinAndSafeSplitRoundTripPartsHoldingSeparatorsAcrossLevels()
        ' The parts hold a space, a backslash, nothing, and pipe plus tilde, so any of these
        ' characters used as a separator or escape must survive the join, and the empty part must
        ' not be dropped.
        Dim inner() As String = {"plate AB 123", "back\slash", "", "pipe|and~tilde"}
        Dim field As String = StringHelper.SafeJoin(0, inner)
        Assert.Equal(inner, StringHelper.SafeSplit(0, field))

        ' a level 1 list of level 0 fields, itself inside a level 2 list
        Dim rows() As String = {field, StringHelper.SafeJoin(0, "1", "x y"), "last"}
        ' Level 0 fields are joined at level 1, and that text is joined again at level 2;
        ' splitting outward one level at a time must leave each inner level's text exactly as it
        ' was joined.
        Dim list As String = StringHelper.SafeJoin(2, StringHelper.SafeJoin(1, rows), "other")
        Dim outer() As String = StringHelper.SafeSplit(2, list)
        Assert.Equal(2, outer.Length)
        Dim back() As String = StringHelper.SafeSplit(1, outer(0))
        Assert.Equal(rows, back)
        Assert.Equal(inner, StringHelper.SafeSplit(0, back(0)))
        Assert.Equal(New String() {"1", "x y"}, StringHelper.SafeSplit(0, back(1)))

        ' plain space separated text reads as level 0 parts, empty text as no parts
        Assert.Equal(New String() {"L", "5", "ABC"}, StringHelper.SafeSplit(StringSplitOptions.None, "L 5 ABC"))
        Assert.Empty(StringHelper.SafeSplit(1, ""))
    End Sub

    <Fact>
    Public Sub SafeReplaceHonoursCaseFlagAndIgnoresEmptyFind()
        ' With the first flag True the match ignores case, so both spellings become uuid:1.
        Assert.Equal("uuid:1 and uuid:1", StringHelper.SafeReplace("#ATEASreplaceUDN and #ateasreplaceudn", "#ateasreplaceudn", "uuid:1", True, False))
        ' With the flag False only the exact lower case spelling is replaced.
        Assert.Equal("#ATEASreplaceUDN uuid:1", StringHelper.SafeReplace("#ATEASreplaceUDN #ateasreplaceudn", "#ateasreplaceudn", "uuid:1", False, False))
        ' Escaping & first keeps the later &lt; and &gt; from being escaped again: "<a>&" becomes
        ' "<a>&amp;", then "&lt;a>&amp;", then "&lt;a&gt;&amp;".
        Assert.Equal("&lt;a&gt;&amp;", StringHelper.SafeReplace(StringHelper.SafeReplace(StringHelper.SafeReplace("<a>&", "&", "&amp;", False, False), "<", "&lt;", False, False), ">", "&gt;", False, False))
        ' An empty search string leaves the text as it is instead of matching everywhere.
        Assert.Equal("abc", StringHelper.SafeReplace("abc", "", "x", False, False))
        Assert.Equal("", StringHelper.SafeReplace("", "a", "x", False, False))
    End Sub

    <Fact>
    Public Sub MainCryptStringRoundTripWithBuiltInAndGivenKeys()
        Dim secret As String = "pässword 123"
        ' Nothing for both key and IV selects MainCrypt's built-in key; the non-ASCII ä checks
        ' that the text encoding survives the round trip.
        Dim cipher As String = MainCrypt.EncryptStringToString(secret, Nothing, Nothing)
        Assert.NotEqual(secret, cipher)
        Assert.Equal(secret, MainCrypt.DecryptStringToString(cipher))

        Dim key(31) As Byte, iv(15) As Byte
        key(0) = 7 : iv(0) = 9
        Dim cipher2 As String = MainCrypt.EncryptStringToString(secret, key, iv)
        ' Only the same key and IV reverse cipher2; decrypting it with the built-in key does not
        ' give the secret back.
        Assert.Equal(secret, MainCrypt.DecryptStringToString(cipher2, key, iv))
        Assert.NotEqual(secret, MainCrypt.DecryptStringToString(cipher2))
        ' Text that is not Base64 decrypts to an empty string rather than throwing.
        Assert.Equal("", MainCrypt.DecryptStringToString("not base64!"))
    End Sub

    <Fact>
    Public Sub MainCryptSampleRoundTripKeepsHeaderAndRejectsWrongKey()
        ' a 28 byte sample header (type bytes, device id, time stamp, data size) and 37 data bytes
        Dim datasize As Integer = 28 + 37
        ' 28 header bytes plus 37 data bytes make a 65-byte sample.
        Dim sample(datasize - 1) As Byte
        sample(0) = &H55 : sample(1) = &H10 : sample(3) = 1
        ' The time stamp sits at offset 6 and the data size at offset 14, both written in
        ' BitConverter's host byte order.
        Buffer.BlockCopy(BitConverter.GetBytes(123456789L), 0, sample, 6, 8)
        Buffer.BlockCopy(BitConverter.GetBytes(datasize), 0, sample, 14, 4)
        For i As Integer = 28 To datasize - 1
            sample(i) = CByte(i)
        Next

        Dim k128(15) As Byte, k192(23) As Byte, k256(31) As Byte
        k128(0) = 1 : k192(0) = 2 : k256(0) = 3
        Dim crypt As New MainCrypt(k128, k192, k256)
        ' Every status from 1 to 4 must round trip; for 37 data bytes the expected size is 28 + 48
        ' = 76 at status 1 and 76 + 16 = 92 at the others.
        For status As Integer = 1 To 4
            Dim encryptsize As Integer
            Dim encrypted() As Byte = crypt.EncryptSampleData(sample, datasize, status, encryptsize, Nothing)
            ' the size MediaSample derives from the header: 28 + align(37 + 8, 16) (+ 16 IV)
            Assert.Equal(28 + 48 + If(status = 1, 0, 16), encryptsize)
            Assert.Equal(encryptsize, encrypted.Length)
            ' Byte 6, the first time stamp byte, stays readable after encryption, while header
            ' byte 1 changes.
            Assert.Equal(sample(6), encrypted(6))
            Assert.NotEqual(sample(1), encrypted(1))
            Assert.Equal(sample, crypt.DecryptSampleData(encrypted, encryptsize, datasize))
        Next
        crypt.Close()

        ' A writer given only the 256-bit key can still encrypt at status 4.
        Dim writer As New MainCrypt(Nothing, Nothing, k256)
        Dim size As Integer
        Dim sealed() As Byte = writer.EncryptSampleData(sample, datasize, 4, size, Nothing)
        Dim otherkey(31) As Byte
        ' A different 256-bit key, or no 256-bit key at all, makes DecryptSampleData return
        ' Nothing instead of garbage bytes.
        Assert.Null(New MainCrypt(k128, k192, otherkey).DecryptSampleData(sealed, size, datasize))
        Assert.Null(New MainCrypt(k128, k192, Nothing).DecryptSampleData(sealed, size, datasize))
    End Sub

End Class
