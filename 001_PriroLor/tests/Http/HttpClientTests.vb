Imports System.Net
Imports Newtonsoft.Json.Linq
Imports PriroLor.Communication.Net
Imports PriroLor.Communication.Net.Http

''' <summary>
''' xUnit builds a new instance for each test, so each test gets its own HttpClient and cookie
''' store. The StandInServer, and its state, is shared by the whole class.
''' </summary>
Public Class HttpClientTests
    Implements IClassFixture(Of StandInServer)

    Private ReadOnly fixture As StandInServer
    Private ReadOnly client As HttpClient

    Public Sub New(fixture As StandInServer)
        Gate.Open()
        Me.fixture = fixture
        client = New HttpClient()
    End Sub

    Private ReadOnly Property ZonesUrl As String
        Get
            Return fixture.BaseAddress & "cassaself/leggi_casse_selfXML.asp?cn=1&pvend=2&tipo_file=elenco_zone"
        End Get
    End Property

    ''' <summary>
    ''' ContentType is always set to JSON, even for a GET with no body.
    ''' </summary>
    Private Function Send(method As String, path As String, Optional body As String = Nothing) As HttpResponse
        Dim request = client.CreateHttpRequest(fixture.BaseAddress & path)
        request.Method = method
        request.ContentType = "application/json"
        request.ContentString = body
        Return client.Request(request)
    End Function

    <Fact>
    Public Sub GetFetchesTheReply()
        Dim response = client.Request(client.CreateHttpRequest(ZonesUrl))
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.StartsWith("<elenco_zone>", response.ContentString)
    End Sub

    <Fact>
    Public Sub PostSendsItsBody()
        ' The code from the reply is looked up in the server's wallet, which shows the amount in
        ' the body reached the server.
        Dim response = Send("POST", "AccountService.svc/CreateVoucher", "{""context"":{""authorizationkey"":""wallet-key""},""amount"":12.5}")
        Assert.Equal(200, response.StatusCodeNumber)
        Dim code = CStr(JObject.Parse(response.ContentString)("voucher")("code"))
        Assert.Equal(12.5D, fixture.Server.Wallet.Find(code).InitialAmount)
    End Sub

    <Theory>
    <InlineData("GET", "AccountService.svc/CreateVoucher", Nothing, 404, "Endpoint not found")>
    <InlineData("POST", "AccountService.svc/CreateVoucher", "{""context"":{""authorizationkey"":""wrong""},""amount"":1}", 500, "AuthorizationDenied")>
    Public Sub ErrorStatusesComeBackAsResponses(method As String, path As String, body As String, status As Integer, text As String)
        ' Error statuses come back as a response with its body, rather than as Nothing or an
        ' exception.
        Dim response = Send(method, path, body)
        Assert.Equal(status, response.StatusCodeNumber)
        Assert.Contains(text, response.ContentString)
    End Sub

    Private Shared Function FreeAddress() As String
        ' The port was free when probed, so a request to it finds no listener.
        Return "http://127.0.0.1:" & StandInServer.FreePort() & "/"
    End Function

    <Fact>
    Public Sub WithNoServerTheRequestGivesNothing()
        ' With nothing listening, Request returns Nothing instead of throwing.
        Assert.Null(client.Request(client.CreateHttpRequest(FreeAddress())))
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub AReplysCookieIsKeptOnlyWhenTheCallerAsks(handleCookies As Boolean)
        Dim address = FreeAddress()
        Using listener As New HttpListener()
            listener.Prefixes.Add(address)
            listener.Start()
            ' The listener answers on another task because client.Request blocks until the reply
            ' arrives.
            Dim reply = Threading.Tasks.Task.Run(Sub()
                                                     Dim context = listener.GetContext()
                                                     context.Response.AppendHeader("Set-Cookie", "sessione=xyz; path=/")
                                                     context.Response.Close()
                                                 End Sub)
            Dim response = client.Request(client.CreateHttpRequest(address), handleCookies)
            Assert.True(reply.Wait(5000))
            Assert.Equal("xyz", response.GetCookies()("sessione").Value)
            ' The response carries the cookie either way; only with handleCookies does the client
            ' also store it for the address.
            Assert.Equal(If(handleCookies, "xyz", Nothing), client.GetCookie(address, "sessione"))
        End Using
    End Sub

    <Fact>
    Public Sub CookiesGoWithEveryRequestUntilCleared()
        ' Set for the base address, the cookie goes with every request to ZonesUrl below it.
        client.SetCookie(fixture.BaseAddress, "sessione", "abc")
        For i = 1 To 2
            Dim request = client.CreateHttpRequest(ZonesUrl)
            Assert.Equal("sessione=abc", request.DumpCookies())
            Assert.Equal(HttpStatusCode.OK, client.Request(request).StatusCode)
        Next
        Assert.Equal("abc", client.GetCookie(fixture.BaseAddress, "sessione"))
        ' Passing False leaves cookies off this one request, while the client still holds them.
        Assert.False(client.CreateHttpRequest(ZonesUrl, False).HasCookies())
        client.ClearCookies()
        Assert.False(client.CreateHttpRequest(ZonesUrl).HasCookies())
    End Sub
End Class

Public Class HttpUriHelperTests
    Public Sub New()
        Gate.Open()
    End Sub

    ''' <summary>
    ''' Shows which properties serialize. Two properties are named cn, but Missing is Nothing and is
    ''' left out, so only cn=7 appears. Flag is Protected and still sent, Note takes its property
    ''' name, and Plain has no attribute.
    ''' </summary>
    Private Class Slip
        <UriHelper.UriQueryValue("cn")> Public Property Concessione As Integer = 7
        <UriHelper.UriQueryValue> Public Property Note As String = "a b&c"
        <UriHelper.UriQueryValue("cn")> Public Property Missing As String = Nothing
        <UriHelper.UriQueryValue("flag")> Protected ReadOnly Property Flag As Byte = 1
        Public Property Plain As String = "not sent"
    End Class

    <Fact>
    Public Sub BuildsAUrlAndEditsItsQuery()
        Dim uri As New UriHelper("http://127.0.0.1:8085/base?x=0")
        uri.Path = "cassaself/page.asp"
        uri.AddQuery("a", "1")
        uri.AddQuery("b", "x y")
        uri.SetQuery("a", "2")
        uri.RemoveQuery("x")
        ' SetQuery replaces a's value instead of adding a second pair, RemoveQuery drops x, and
        ' the space in b becomes +.
        Assert.Equal("http://127.0.0.1:8085/cassaself/page.asp?a=2&b=x+y", uri.UriString)
        uri.SetQueryObject(New Slip())
        ' After SetQueryObject, the b pair is no longer in the query.
        Assert.DoesNotContain("b=", uri.Query)
    End Sub

    <Fact>
    Public Sub SerializeObjectToQueryTakesTheMarkedProperties()
        ' The order of the pairs is not fixed, so they are sorted before comparing.
        Dim pairs = UriHelper.SerializeObjectToQuery(New Slip()).Split("&"c).OrderBy(Function(p) p)
        Assert.Equal({"cn=7", "flag=1", "Note=a+b%26c"}, pairs)
        Assert.Equal("", UriHelper.SerializeObjectToQuery(Nothing))
    End Sub

    <Theory>
    <InlineData("http://127.0.0.1/a", True)>
    <InlineData("HTTPS://host:8443", True)>
    <InlineData("ftp://127.0.0.1/", False)>
    <InlineData("cassaself/page.asp", False)>
    <InlineData(Nothing, False)>
    Public Sub IsValidHttpUriWantsAnAbsoluteHttpAddress(address As String, valid As Boolean)
        ' The scheme is matched case-insensitively, while relative, ftp and Nothing addresses are
        ' refused.
        Assert.Equal(valid, UriHelper.IsValidHttpUri(address))
    End Sub

    <Fact>
    Public Sub UrlEncodeAndDecodeRoundTrip()
        ' Hex digits come out lowercase, and è is encoded as its two UTF-8 bytes.
        Assert.Equal("a+b%26c%3d%c3%a8", UriHelper.UrlEncode("a b&c=è"))
        Assert.Equal("a b&c=è", UriHelper.UrlDecode("a+b%26c%3d%c3%a8"))
        Assert.Equal("", UriHelper.UrlEncode(Nothing))
        Assert.Equal("", UriHelper.UrlDecode(Nothing))
    End Sub
End Class
