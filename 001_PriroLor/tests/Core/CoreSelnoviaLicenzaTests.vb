Imports PriroLor.Advance.Core
Imports Tipo = PriroLor.Advance.Core.SelnoviaLicenza.TipoLicenza

Public Class CoreSelnoviaLicenzaTests
    ''' <summary>
    ''' Each test runs on a new instance, so the licence gate is opened before every test, whatever
    ''' an earlier test left.
    ''' </summary>
    Public Sub New()
        Gate.Open()
    End Sub

    <Fact>
    Public Sub ValueFromIpAndCsmfValidatesOnlyThatPair()
        Dim lic As New SelnoviaLicenza(Tipo.Pitagora)
        ' The spaces round the address are dropped before the value is derived, since the bare
        ' address validates right after.
        lic.SetValoreDaFormula(" 10.20.30.40 ", "1234")
        Assert.Equal("FA410FA0", lic.Valore)
        Assert.True(lic.IsValid("10.20.30.40", "1234"))
        ' Changing the last octet or the code by one makes the pair fail, so both inputs enter the
        ' value.
        Assert.False(lic.IsValid("10.20.30.41", "1234"))
        Assert.False(lic.IsValid("10.20.30.40", "1235"))
        ' DefaultIsValid matches the stored value without regard to case or a leading space, but
        ' only for the same licence type.
        Assert.True(lic.DefaultIsValid(Tipo.Pitagora, " fa410fa0", "10.20.30.40", "1234"))
        Assert.False(lic.DefaultIsValid(Tipo.Schedine, "FA410FA0", "10.20.30.40", "1234"))
    End Sub

    <Theory>
    <InlineData(Tipo.Pitagora, "FA410FA0")>
    <InlineData(Tipo.ProviderZalvonex, "828CA50A")>
    Public Sub FormulaUsesTheLicenceAndProviderCodes(tipo As Tipo, expected As String)
        ' The same address and code give a different value for each type, so the type's own codes
        ' enter the formula.
        Assert.Equal(expected, New SelnoviaLicenza(tipo).GetValore("10.20.30.40", "1234"))
    End Sub

    <Fact>
    Public Sub ValueFromMacValidatesInAnyNotation()
        Dim lic As New SelnoviaLicenza(Tipo.MacAddress)
        lic.SetValoreDaFormula("0a-1b-2c-3d-4e-5f")
        Assert.Equal("8C4564B60928", lic.Valore)
        Assert.True(lic.IsValid("0A1B2C3D4E5F"))
        ' A group written with one digit, as "a", reads as "0A", so the colon form matches the
        ' dashed one.
        Assert.True(lic.IsValid("a:1b:2c:3d:4e:5f"))
        Assert.False(lic.IsValid("0A1B2C3D4E5E"))
        Assert.True(lic.DefaultIsValid(Tipo.MacAddress, "8c4564b60928", "0A:1B:2C:3D:4E:5F"))
    End Sub

    <Fact>
    Public Sub EmptyOrAllZeroValuesAreNeverValid()
        Dim lic As New SelnoviaLicenza(Tipo.Pitagora)
        ' An address of all zeros yields "00000000", which is refused even though it matches its
        ' own formula.
        lic.SetValoreDaFormula("0.0.0.0", "1234")
        Assert.Equal("00000000", lic.Valore)
        Assert.False(lic.IsValid("0.0.0.0", "1234"))
        Assert.False(lic.DefaultIsValid(Tipo.Pitagora, "00000000", "0.0.0.0", "1234"))
        ' An octet above 255 leaves Valore empty, and an empty value never validates.
        lic.SetValoreDaFormula("300.1.1.1", "1234")
        Assert.Equal("", lic.Valore)
        Assert.False(lic.IsValid("300.1.1.1", "1234"))
        Assert.False(lic.DefaultIsValid(Tipo.Pitagora, "", "300.1.1.1", "1234"))
        ' A MAC of only five groups gives no value.
        Assert.Equal("", New SelnoviaLicenza(Tipo.MacAddress).GetValore("0A1B2C3D4E"))
    End Sub

    <Theory>
    <InlineData(" 192.168.1.254 ", "192.168.1.254")>
    <InlineData("256.1.1.1", "")>
    <InlineData("10.0.0", "")>
    <InlineData("a.b.c.d", "")>
    <InlineData("", "")>
    <InlineData(Nothing, "")>
    Public Sub ParseIpRefusesBadAddresses(ip As String, expected As String)
        ' ParseIp trims the text and returns "" for an octet over 255, fewer than four octets,
        ' letters, empty text or Nothing.
        Assert.Equal(expected, New SelnoviaLicenza().ParseIp(ip))
    End Sub

    <Theory>
    <InlineData("0a1b2c3d4e5f", "0A1B2C3D4E5F")>
    <InlineData("a:b:c:d:e:f", "0A0B0C0D0E0F")>
    <InlineData("0A-1B-2C-3D-4E", "")>
    <InlineData("0A-1B-2C-3D-4E-5F-60", "")>
    <InlineData("GG-1B-2C-3D-4E-5F", "")>
    <InlineData(Nothing, "")>
    Public Sub ParseMacRefusesBadAddresses(mac As String, expected As String)
        ' ParseMac returns six groups as upper-case hex, each padded to two digits; five or seven
        ' groups, non-hex digits or Nothing give "".
        Assert.Equal(expected, New SelnoviaLicenza().ParseMac(mac))
    End Sub
End Class
