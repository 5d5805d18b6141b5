Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports PriroLor.Util.Json.Net

''' <summary>
''' The converter attached here writes each property under a name chosen by the runtime type of its
''' value, taken from the JsonPropertyNameByType attributes.
''' </summary>
<JsonConverter(GetType(DynamicPropertyNameConverter))>
Public Class CoreJsonNamed
    <JsonPropertyNameByType("num", GetType(Integer)), JsonPropertyNameByType("text", GetType(String)),
     JsonPropertyNameByType("vt", GetType(ValueType)), JsonPropertyNameByType("PAYLOAD", GetType(Boolean))>
    Public Property Payload As Object
    ''' <summary>
    ''' Renamed holds an Integer, yet it is written as "fixed", not "other".
    ''' </summary>
    <JsonProperty("fixed"), JsonPropertyNameByType("other", GetType(Integer))>
    Public Property Renamed As Integer = 1
End Class

Public Class CoreJsonXml
    Public Property Name As String
    Public Property Data As Byte()
End Class

Public Class CoreJsonNetTests
    Public Sub New()
        Gate.Open()
    End Sub

    <Fact>
    Public Sub AttachedConverterRenamesByTheValueTypeAndReadsBackByDefault()
        Dim json = JsonConvert.SerializeObject(New CoreJsonNamed With {.Payload = 5})
        ' Payload 5 is an Integer, so it is written as "num", and the properties keep their
        ' declaration order.
        Assert.Equal("{""num"":5,""fixed"":1}", json)
        ' CanRead is False: reading ignores the converter, and "num" matches no property.
        Dim back = JsonConvert.DeserializeObject(Of CoreJsonNamed)("{""Payload"":""p"",""fixed"":2}")
        Assert.Equal("p", back.Payload)
        Assert.Equal(2, back.Renamed)
    End Sub

    ' Only an exact runtime type matches (Long is not Integer, nor ValueType); Nothing keeps the
    ' CLR name, and a target differing only in case causes no rename.
    <Theory>
    <InlineData("x", "text")>
    <InlineData(5L, "Payload")>
    <InlineData(Nothing, "Payload")>
    <InlineData(True, "Payload")>
    Public Sub KeyFollowsTheAttributeMatchingTheValueType(value As Object, key As String)
        ' Parsing back to a JObject checks the key names and their order, not the values.
        Dim obj = JObject.Parse(JsonConvert.SerializeObject(New CoreJsonNamed With {.Payload = value}))
        Assert.Equal({key, "fixed"}, obj.Properties().Select(Function(p) p.Name).ToArray())
    End Sub

    <Fact>
    Public Sub XmlTextIsReadAsAStringAndByteArraysRoundTrip()
        Dim xml As New System.Xml.XmlDocument()
        xml.LoadXml("<r><Name lang=""it"">abc</Name></r>")
        Dim settings As New JsonSerializerSettings()
        settings.Converters.Add(New XmlStringConverter())
        settings.Converters.Add(New ByteArrayConverter())
        ' With omitRootObject True, the children of <r> become the properties. Json.NET writes an
        ' element that has an attribute as an object holding "@lang" and "#text", and
        ' XmlStringConverter turns that object back into the text "abc".
        Dim item = JsonConvert.DeserializeObject(Of CoreJsonXml)(JsonConvert.SerializeXmlNode(xml.DocumentElement, Formatting.None, True), settings)
        Assert.Equal("abc", item.Name)
        item.Data = New Byte() {0, 7, 255}
        Dim json = JsonConvert.SerializeObject(item, settings)
        ' ByteArrayConverter writes a byte array as a JSON array of numbers instead of Json.NET's
        ' default Base64 string, and reads that array back.
        Assert.Equal("{""Name"":""abc"",""Data"":[0,7,255]}", json)
        Assert.Equal(item.Data, JsonConvert.DeserializeObject(Of CoreJsonXml)(json, settings).Data)
    End Sub

    <Theory>
    <InlineData("{""Name"":""plain""}", "plain")>
    <InlineData("{""Name"":{""@a"":""1""}}", "")>
    <InlineData("{""Name"":{}}", "")>
    <InlineData("{""Name"":null}", Nothing)>
    Public Sub XmlStringConverterReadsStringsAndObjects(json As String, expected As String)
        ' A plain string is kept, an object with no text gives "", and null gives Nothing.
        Assert.Equal(expected, JsonConvert.DeserializeObject(Of CoreJsonXml)(json, New XmlStringConverter()).Name)
    End Sub

    <Fact>
    Public Sub XmlStringConverterRefusesOtherTokens()
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() JsonConvert.DeserializeObject(Of CoreJsonXml)("{""Name"":[1]}", New XmlStringConverter()))
        ' An array token is refused with an exception that names the token it got.
        Assert.Contains("Expected String or Object, got Array", ex.Message)
    End Sub
End Class
