Imports Xunit

Public Class CodecTests
    <Fact>
    Public Sub ValuesComeBackFromTheirEncoding()
        ' The ñ takes two UTF-8 bytes, so the round trip covers text beyond ASCII.
        Dim encoded As String = Interop.StringCodec.EncodeString("Uses=12 ñ")
        Assert.NotEqual("Uses=12 ñ", encoded)
        Assert.Equal("Uses=12 ñ", Interop.StringCodec.DecodeString(encoded))
        Assert.Equal("7", Interop.StringCodec.DecodeValue(Interop.StringCodec.EncodeString("7")))
        ' DecodeValue keeps a missing registry value as Nothing instead of decoding it.
        Assert.Null(Interop.StringCodec.DecodeValue(Nothing))
        Dim moment As DateTime = DateTime.Now
        ' ToBinary keeps the ticks, so the decoded moment equals the original exactly.
        Assert.Equal(moment, Interop.StringCodec.DecodeDate(Interop.StringCodec.EncodeDate(moment)))
    End Sub

    <Fact>
    Public Sub HardwareIdFollowsItsSwitches()
        Dim all As String = Interop.StringCodec.LicenseCrypto.GetHardwareId(True, True, True, True)
        Assert.Equal(all, Interop.StringCodec.LicenseCrypto.GetHardwareId(True, True, True, True))
        Assert.Matches("^[0-9A-F]+$", all)
        ' Leaving out the machine name must change the hash.
        Assert.NotEqual(all, Interop.StringCodec.LicenseCrypto.GetHardwareId(True, False, True, True))
        Assert.NotEqual(Interop.StringCodec.LicenseCrypto.GetHardwareId(True, False, False, False), Interop.StringCodec.LicenseCrypto.GetHardwareId(False, True, False, False))
    End Sub

    <Fact>
    Public Sub ReadLicenseRefusesDataNoLongerThanASignature()
        ' 128 bytes is exactly the signature length, leaving no text, so Nothing comes back before
        ' any verification.
        Assert.Null(Interop.StringCodec.LicenseCrypto.GetInstance().ReadLicense(New Byte(127) {}))
    End Sub
End Class
