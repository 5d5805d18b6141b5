Imports PriroLor.Util.Misc

Public Class UtilCasualTests
    Public Sub New()
        Gate.Open()
    End Sub

    ''' <summary>
    ''' Bounds 1 to 6 are inclusive, and all six values turn up in 300 draws. Init with the same
    ''' seed and bounds repeats the same sequence.
    ''' </summary>
    <Fact>
    Public Sub SeededIntegersStayWithinInclusiveBounds()
        Dim c As New Casual(7, 1, 6)
        Dim first = Enumerable.Range(0, 300).Select(Function(i) c.NextInt()).ToList()
        Assert.Equal({1, 2, 3, 4, 5, 6}, first.Distinct().OrderBy(Function(v) v))
        c.Init(7, 1, 6)
        Assert.Equal(first, Enumerable.Range(0, 300).Select(Function(i) c.NextInt()))
    End Sub

    ''' <summary>
    ''' NextInt(max) draws from 0 to max inclusive, and NextInt(min, max) draws from min to max
    ''' inclusive.
    ''' </summary>
    <Fact>
    Public Sub ExplicitBoundsAreInclusive()
        Dim c As New Casual(3)
        Assert.Equal({0, 1, 2}, Enumerable.Range(0, 200).Select(Function(i) c.NextInt(2)).Distinct().OrderBy(Function(v) v))
        Assert.Equal({-1, 0, 1}, Enumerable.Range(0, 200).Select(Function(i) c.NextInt(-1, 1)).Distinct().OrderBy(Function(v) v))
    End Sub

    ' Like the parameterless overload, an explicit maximum of Integer.MaxValue does not overflow.
    <Fact>
    Public Sub ExplicitMaximumAtIntegerMaxValueDoesNotOverflow()
        Dim c As New Casual(3)
        Assert.InRange(c.NextInt(Integer.MaxValue), 0, Integer.MaxValue)
        ' With the range Integer.MaxValue - 1 to Integer.MaxValue, the draw gives Integer.MaxValue
        ' - 1.
        Assert.Equal(Integer.MaxValue - 1, c.NextInt(Integer.MaxValue - 1, Integer.MaxValue))
    End Sub

    <Fact>
    Public Sub AtIntegerMaxValueTheMaximumItselfIsNeverReturned()
        ' With the minimum Integer.MaxValue - 1 and the maximum left at Integer.MaxValue, all 20
        ' draws are Integer.MaxValue - 1.
        Dim c As New Casual(3, Integer.MaxValue - 1)
        Assert.All(Enumerable.Range(0, 20).Select(Function(i) c.NextInt()), Sub(v) Assert.Equal(Integer.MaxValue - 1, v))
    End Sub

    <Fact>
    Public Sub MinimumAboveMaximumThrows()
        ' A minimum of 6 with a maximum of 4 ends in ArgumentOutOfRangeException.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New Casual(1, 6, 4).NextInt())
    End Sub

    <Fact>
    Public Sub EveryInstanceDrawsFromTheLastSeededGenerator()
        ' Seeding b with 5 resets the generator that a also draws from, so a's next value repeats
        ' its first.
        Dim a As New Casual(5, 0, 1000)
        Dim firstValue = a.NextInt()
        a.NextInt()
        Dim b As New Casual(5, 0, 1000)
        Assert.Equal(firstValue, a.NextInt())
    End Sub
End Class

Public Class UtilStaticTests
    Private ReadOnly s As New [Static]()

    Public Sub New()
        Gate.Open()
    End Sub

    <Fact>
    Public Sub ValidatesEncodesAndReadsXml()
        Assert.True(s.IsValidHttpUri("http://127.0.0.1:8080/a?b=1"))
        Assert.Equal("a b&c=é", s.UrlDecode(s.UrlEncode("a b&c=é")))
        Assert.Equal("<a href=""x"">&'</a>", s.HtmlDecode(s.HtmlEncode("<a href=""x"">&'</a>")))
        ' A bare "&" in leaf text becomes "&amp;", and JObjFromXml turns it back into "&".
        Dim xml = s.HeuristicXmlValidation("<r a=""1""><i>x & y</i></r>")
        Assert.Equal("<r a=""1""><i>x &amp; y</i></r>", xml)
        Dim j = s.JObjFromXml(xml)
        Assert.Equal("1", j("r")("$a").Value)
        Assert.Equal("x & y", j("r")("i").Value)
        Assert.Empty(s.InstalledDotNetVersions())
    End Sub

    ''' <summary>
    ''' An ftp address is a valid URI but not an HTTP one. A relative path is valid but not HTTP,
    ''' and Nothing is neither.
    ''' </summary>
    <Theory>
    <InlineData("https://example.org/p", True, True)>
    <InlineData("ftp://example.org/f", True, False)>
    <InlineData("relative/path", True, False)>
    <InlineData(Nothing, False, False)>
    Public Sub OnlyAbsoluteHttpAddressesAreHttpUris(uri As String, valid As Boolean, http As Boolean)
        Assert.Equal(valid, s.IsValidUri(uri))
        Assert.Equal(http, s.IsValidHttpUri(uri))
    End Sub

    ''' <summary>
    ''' A space encodes as "+" and "&amp;" as "%26". Nothing encodes and decodes to empty text.
    ''' </summary>
    <Fact>
    Public Sub EncodersTurnNothingIntoEmptyText()
        Assert.Equal("a+b%26c", s.UrlEncode("a b&c"))
        Assert.Equal("&lt;&amp;&gt;", s.HtmlEncode("<&>"))
        Assert.Equal("", s.UrlEncode(Nothing))
        Assert.Equal("", s.UrlDecode(""))
        Assert.Equal("", s.HtmlEncode(Nothing))
        Assert.Equal("", s.HtmlDecode(Nothing))
    End Sub

    ''' <summary>
    ''' Special characters in leaf text are escaped, and entities already present are kept. An inner
    ''' tag with no match becomes text. Input that is not XML, or Nothing, gives Nothing.
    ''' </summary>
    <Theory>
    <InlineData("<a>it's ""q"" & 1 > 0</a>", "<a>it&apos;s &quot;q&quot; &amp; 1 &gt; 0</a>")>
    <InlineData("<r><a>1 &lt; 2 &amp; 3</a><b>z</b></r>", "<r><a>1 &lt; 2 &amp; 3</a><b>z</b></r>")>
    <InlineData("<a><b>x</a>", "<a>&lt;b&gt;x</a>")>
    <InlineData("no xml", Nothing)>
    <InlineData(Nothing, Nothing)>
    Public Sub HeuristicValidationEscapesLeafContentOrGivesNothing(xml As String, expected As String)
        Assert.Equal(expected, s.HeuristicXmlValidation(xml))
    End Sub

    <Fact>
    Public Sub XmlThatDoesNotParseGivesNoJObj()
        ' Mismatched tags give Nothing instead of a tree.
        Assert.Null(s.JObjFromXml("<a><b></a>"))
    End Sub
End Class
