Imports belnotec
Imports quavetra

Public Class QuavetraTests

    ''' <summary>
    ''' Builds a fully populated config and signs it; each call returns a new instance, so a test
    ''' can alter one field and know the signature still matches all the others.
    ''' </summary>
    Private Shared Function SignedConfig() As CameraConfig
        Dim config As New CameraConfig With {.Type = "CAMERA", .Version = "7.2", .FeatureLevel = "3", .ServerData = "c2VydmVy", .AdminData = "YWRtaW4="}
        config.GenerateSignature()
        Return config
    End Function

    <Fact>
    Public Sub CameraConfigExportReadsBackVerifiedAndSigned()
        ' Round trip through the JSON text: the exported document carries the signature, and
        ' FromJSON reads it back unchanged.
        Dim json As String = SignedConfig().ToJSON()

        Dim config As CameraConfig = CameraConfig.FromJSON(json)
        Assert.NotNull(config)
        Assert.Equal("7.2", config.Version)
        Assert.Equal("c2VydmVy", config.ServerData)
        ' Verify and VerifySignature are separate checks: the next test shows Verify still passing
        ' once the signature text is removed, so Verify judges the fields and VerifySignature the
        ' signature.
        Assert.True(config.Verify())
        Assert.True(config.VerifySignature())
        ' base64 of the 16-byte MD5 over the SHA-1 of the fields
        Assert.Equal(24, config.Signature.Length)
    End Sub

    <Fact>
    Public Sub CameraConfigRefusedWhenUnreadableIncompleteOrAltered()
        ' Truncated JSON and Nothing both give Nothing rather than an exception, so callers test
        ' the result for Nothing.
        Assert.Null(CameraConfig.FromJSON("{""Type"": ""CAMERA"""))
        Assert.Null(CameraConfig.FromJSON(Nothing))

        Dim config As CameraConfig = SignedConfig()
        ' Each case starts from a fresh signed config, so exactly one field is wrong: a Type other
        ' than "CAMERA", a FeatureLevel that is not a plain number, or a missing AdminData each
        ' fail Verify.
        config.Type = "SERVER"
        Assert.False(config.Verify())
        config = SignedConfig()
        config.FeatureLevel = "3a"
        Assert.False(config.Verify())
        config = SignedConfig()
        config.AdminData = Nothing
        Assert.False(config.Verify())

        ' a changed field fails the signature, and the received signature is kept
        config = CameraConfig.FromJSON(SignedConfig().ToJSON())
        ' Kept so the test can show that VerifySignature compares against the stored signature and
        ' does not replace it when the fields no longer match.
        Dim signature As String = config.Signature
        config.ServerData = "b3RoZXI="
        Assert.False(config.VerifySignature())
        Assert.Equal(signature, config.Signature)
        ' With the signature value removed from the JSON text, Verify still passes, so it does not
        ' demand a signature, while VerifySignature fails.
        config = CameraConfig.FromJSON(SignedConfig().ToJSON().Replace(signature, ""))
        Assert.True(config.Verify())
        Assert.False(config.VerifySignature())
    End Sub

    ''' <summary>
    ''' A reading as it arrives: plate text and country, a nested vehicle object, and a
    ''' sensorProviderID of the form server-device.
    ''' </summary>
    Private Const RoadWiseJson As String = "{""plateUnicode"": ""B0000AAA"", ""plateCountry"": ""it"", ""vehicle_info"": {""brand"": ""BMW"", ""model"": ""123 Coupe"", ""type"": ""Coupe"", ""color"": ""White""}, ""sensorProviderID"": ""12-345""}"

    <Fact>
    Public Sub RoadWiseReadingBecomesLicenseItemForItsDevice()
        Dim road As RoadWiseObject = RoadWiseObject.FromJSON(RoadWiseJson)
        Assert.True(road.Verify())
        ' "12-345" splits at the hyphen into server 12 and device 345, both read as Short.
        Assert.Equal(CShort(12), road.serverid)
        Assert.Equal(CShort(345), road.deviceid)

        Dim item As LicenseItem = road.ToMetaItem()
        Assert.Equal("B0000AAA", item.textstring)
        ' texttotalchars is the plate's character count, 8 for "B0000AAA".
        Assert.Equal(8, item.texttotalchars)
        Assert.Equal("it", item.textsystem)
        Assert.Equal("BMW", item.carbrand)
        Assert.Equal("123 Coupe", item.carmodel)
        Assert.Equal("White", item.carcolor)

        ' a bare device id belongs to server 1
        road = RoadWiseObject.FromJSON(RoadWiseJson.Replace("12-345", "7"))
        Assert.True(road.Verify())
        Assert.Equal(CShort(1), road.serverid)
        Assert.Equal(CShort(7), road.deviceid)
    End Sub

    <Fact>
    Public Sub RoadWiseRejectsBadPlatesAndSensorIdsAndDropsOverlongValues()
        Assert.Null(RoadWiseObject.FromJSON("plate B0000AAA"))
        ' Text that is not JSON gives Nothing, whereas an 11-character plate or a null plate still
        ' parses but fails Verify.
        Assert.False(RoadWiseObject.FromJSON(RoadWiseJson.Replace("B0000AAA", "B0000AAA123")).Verify())
        Assert.False(RoadWiseObject.FromJSON(RoadWiseJson.Replace("""B0000AAA""", "null")).Verify())
        ' Rejected sensor ids: three parts, device 1000, server 0, a non-numeric server, server
        ' 10000, and an empty id; "12-345" and a bare "7" pass.
        For Each sensor As String In {"1-2-3", "12-1000", "0-5", "x-5", "10000-5", ""}
            Assert.False(RoadWiseObject.FromJSON(RoadWiseJson.Replace("12-345", sensor)).Verify())
        Next

        ' A five-letter country and a 20-character brand still pass Verify; ToMetaItem then leaves
        ' those two fields empty, while the shorter model is copied.
        Dim road As RoadWiseObject = RoadWiseObject.FromJSON(RoadWiseJson.Replace("""it""", """italy""").Replace("BMW", "Bayerische Motorenwe"))
        Assert.True(road.Verify())
        Dim item As LicenseItem = road.ToMetaItem()
        Assert.Equal("", item.textsystem)
        Assert.Equal("", item.carbrand)
        Assert.Equal("123 Coupe", item.carmodel)
    End Sub

    <Fact>
    Public Sub BWSCapabilitiesDocumentIsTheIndentedStoreAndReadObject()
        Dim caps As New AxisBWSCaps
        caps.StoreAndRead.StoreBookmarks = False
        caps.StoreAndRead.StoreReadSystemID = True
        caps.StoreAndRead.StoreUserIDKey = True
        ' ToJSON writes two-space indentation, Environment.NewLine breaks, lower-case booleans and
        ' no trailing line break, so the text must match exactly.
        Dim expected As String = String.Join(Environment.NewLine, {
            "{",
            "  ""StoreAndRead"": {",
            "    ""StoreBookmarks"": false,",
            "    ""StoreReadSystemID"": true,",
            "    ""StoreUserIDKey"": true",
            "  }",
            "}"})
        Assert.Equal(expected, caps.ToJSON())
    End Sub

End Class
