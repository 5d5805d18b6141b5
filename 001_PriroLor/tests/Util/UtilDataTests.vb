Imports PriroLor.Util.Data
Imports E = PriroLor.Util.Data.TypeConverter.ENDIAN

Public Class UtilTypeConverterTests
    Public Sub New()
        Gate.Open()
    End Sub

    <Theory>
    <InlineData(E.BIG, "48690A1BFF0102FFFFFFFE0102030405060708")>
    <InlineData(E.LITTLE, "48690A1BFF0201FEFFFFFF0807060504030201")>
    Public Sub BuildsABufferAndReadsItBack(order As E, hex As String)
        Dim tc As New TypeConverter(order)
        ' Setters chain and append. For BIG the buffer is 48 69 from "Hi", 0A 1B from the hex
        ' text, FF from the base64, 01 02, FFFFFFFE, then eight bytes: 19 in all. The Int16 sits
        ' at offset 5, the Int32 at 7 and the Int64 at 11.
        Dim buf = tc.SetString("Hi").SetHexString("0A-1b").SetBase64String("/w==").SetInt16(&H102S).SetInt32(-2).SetInt64(&H102030405060708L).GetSettedBytes()
        Assert.Equal(hex, tc.GetHexString(buf))
        Assert.Equal("Hi", tc.GetBytesString(buf, 0, 2))
        Assert.Equal("0A-1B-FF", tc.GetHexFullString(buf, 2, 3))
        Assert.Equal("SGk=", tc.GetBase64String(buf, 0, 2))
        Assert.Equal(&H102S, tc.GetInt16(buf, 5))
        Assert.Equal(-2, tc.GetInt32(buf, 7))
        ' The same four bytes as the Int32, read unsigned: 2^32 - 2.
        Assert.Equal(4294967294.0, tc.GetUInt32AsDouble(buf, 7))
        Assert.Equal(&H102030405060708L, tc.GetInt64(buf, 11))
        Assert.Equal(255, tc.GetByte(buf, 4))
        ' Byte 255 read as signed gives -1.
        Assert.Equal(-1S, tc.GetSByteAsInt16(buf, 4))
    End Sub

    <Theory>
    <InlineData("ABC", "0ABC")>
    <InlineData("0a 1b-ff", "0A1BFF")>
    <InlineData("", "")>
    Public Sub HexInputIsPaddedAndSeparatorsDropped(input As String, hex As String)
        Dim tc As New TypeConverter()
        ' Odd-length input gets a leading 0 ("ABC" becomes 0ABC), spaces and dashes are dropped,
        ' and output is uppercase.
        Assert.Equal(hex, tc.GetHexString(tc.SetHexString(input).GetSettedBytes()))
    End Sub

    <Fact>
    Public Sub BadHexKeepsEarlierBytesAndBadBase64AddsNone()
        Dim tc As New TypeConverter()
        Assert.Throws(Of FormatException)(Function() tc.SetHexString("0AZZ"))
        ' The 0A parsed before ZZ stays in the buffer, while the bad base64 adds nothing.
        Assert.Equal(New Byte() {&HA}, tc.GetSettedBytes())
        Assert.Throws(Of FormatException)(Function() tc.ClearAllBytes().SetBase64String("@@"))
        Assert.Empty(tc.GetSettedBytes())
    End Sub

    <Fact>
    Public Sub ReadsPastTheEndGiveEmptyOrZero()
        Dim tc As New TypeConverter()
        Dim b As Byte() = {1, 2, 3}
        ' Past the end, reads give an empty array, 0 or "", and a negative offset reads from 0.
        Assert.Empty(tc.GetBytes(b, 2, 2))
        Assert.Equal(New Byte() {1, 2}, tc.GetBytes(b, -1, 2))
        Assert.Equal(0, tc.GetInt32(b))
        Assert.Equal(0, tc.GetByte(b, 3))
        Assert.Equal("", tc.GetBase64String(b, 1, 5))
    End Sub

    <Fact>
    Public Sub SignedBytesMapOntoTheHighHalf()
        Dim tc As New TypeConverter()
        Dim buf = tc.SetSByte(New SByte() {-1, -128, 127}).GetSettedBytes()
        Assert.Equal(New Byte() {&HFF, &H80, &H7F}, buf)
        Assert.Equal(New SByte() {-1, -128, 127}, {tc.GetSByte(buf, 0), tc.GetSByte(buf, 1), tc.GetSByte(buf, 2)})
    End Sub

    <Fact>
    Public Sub WidenedOverloadsIgnoreOutOfRangeAndRoundToEven()
        Dim tc As New TypeConverter()
        ' Each value out of range for its type is skipped without error: 200 exceeds SByte, -1 and
        ' 65536 fall outside UInt16, and 1e19 exceeds Int64.
        tc.SetSByte(200S).SetUInt16(-1).SetUInt16(65536).SetUInt32(-1.0).SetInt64(1.0E+19).SetUInt64(-1.0)
        Assert.Empty(tc.GetSettedBytes())
        tc.SetUInt32(New Double() {2.5, 3.5}).SetUInt16(65535)
        ' 2.5 rounds to 2 and 3.5 to 4, and with the default order the most significant byte comes
        ' first.
        Assert.Equal("0000000200000004FFFF", tc.GetHexString(tc.GetSettedBytes()))
    End Sub

    <Fact>
    Public Sub ChangingFormatAffectsOnlyLaterReadsAndWrites()
        Dim tc As New TypeConverter(E.BIG)
        tc.SetInt16(&H102S)
        tc.Format = E.LITTLE
        Dim buf = tc.SetInt16(&H102S).GetSettedBytes()
        ' The first Int16 keeps its BIG bytes 01 02; only the one written after the change is 02
        ' 01.
        Assert.Equal("01020201", tc.GetHexString(buf))
        ' Read at offset 0 with LITTLE, bytes 01 02 give &H201.
        Assert.Equal(&H201S, tc.GetInt16(buf))
    End Sub

    <Fact>
    Public Sub DecimalTextBecomesSixteenHexDigits()
        Dim tc As New TypeConverter()
        Assert.Equal("00000000000000FF", tc.DecimalStrToHex("255"))
        Assert.Equal("FFFFFFFFFFFFFFFF", tc.DecimalStrToHex("18446744073709551615"))
        Assert.Throws(Of OverflowException)(Function() tc.DecimalStrToHex("-1"))
    End Sub

    <Fact>
    Public Sub ArraysCompareAndCombine()
        Dim tc As New TypeConverter()
        ' Nothing equals only Nothing, not an empty array.
        Assert.True(tc.ArraysEqual(Nothing, Nothing))
        Assert.False(tc.ArraysEqual(Nothing, New Byte() {}))
        Assert.False(tc.ArraysEqual({1, 2}, {1, 2, 3}))
        Assert.False(tc.ArraysEqual({1, 2}, {1, 3}))
        Assert.True(tc.ArraysEqual({1, 2}, {1, 2}))
        Assert.Equal(New Byte() {1, 2, 3}, tc.ArraysCombine2({1, 2}, {3}))
    End Sub

    <Fact>
    Public Sub IdTermIpIsReadBigEndianWithoutTouchingTheBuffer()
        Dim tc As New TypeConverter(E.LITTLE)
        tc.SetByte(9)
        Assert.Equal("192.168.0.1", tc.IdTermIpToIp(&HC0A80001))
        Assert.Equal(New Byte() {9}, tc.GetSettedBytes())
    End Sub
End Class

Public Class UtilDateFormatterTests
    Public Sub New()
        Gate.Open()
    End Sub

    <Fact>
    Public Sub ParsesWithAFormatAndCultureAndFormatsBack()
        Dim df As New DateFormatter()
        Assert.True(df.Set("25/12/2023 14:30", "dd/MM/yyyy HH:mm", "it-IT"))
        Assert.Equal(#12/25/2023 2:30:00 PM#, df.Time)
        Assert.Equal("lunedì 25 dicembre 2023 14:30", df.Get("dddd d MMMM yyyy HH:mm", "it-IT"))
        Assert.Equal("December", df.Get("MMMM", "en-US"))
        ' An empty format falls back to the culture's general date and time pattern.
        Assert.Equal("12/25/2023 2:30:00 PM", df.Get("", "en-US"))
        Assert.Equal("Lunedì 25 dicembre 2023 - 14:30:00", df.GetDefLongNames())
    End Sub

    <Theory>
    <InlineData("31/02/2023", "dd/MM/yyyy", "")>
    <InlineData("25/12/2023", "yyyy-MM-dd", "")>
    <InlineData("December 25, 2023", "MMMM d, yyyy", "it-IT")>
    <InlineData("not a date", "", "")>
    Public Sub ABadDateIsRefused(text As String, format As String, culture As String)
        ' Covers 31 February, a format that does not match the text, an English month under it-IT,
        ' and text with no format.
        Assert.False(New DateFormatter().Set(text, format, culture))
    End Sub

    <Theory>
    <InlineData("%", "")>
    <InlineData("yyyy", "xx-NOPE-zz")>
    Public Sub ABadFormatOrCultureGivesEmptyText(format As String, culture As String)
        ' An invalid format or an unknown culture gives "" rather than an exception.
        Assert.Equal("", New DateFormatter(#12/25/2023#).Get(format, culture))
    End Sub
End Class
