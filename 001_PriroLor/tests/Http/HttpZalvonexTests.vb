Imports System.Xml.Linq
Imports PriroLor.Communication.Net.Http.Api
Imports PriroLor.Communication.Protocol.Zalvonex.CassaSelf
Imports PriroLor.Communication.Protocol.Zalvonex.VerificaTicket
Imports PriroLor.Communication.Protocol.Zalvonex.MemoBet
Imports PriroLor.IO.FileSystem.Logger
Imports Status = PriroLor.Communication.Net.Http.Api.ApiResponse.ApiStatus

''' <summary>
''' The server is shared across the class, so its state carries from one test to the next. The api
''' is built anew for each test.
''' </summary>
Public Class HttpCassaSelfApiTests
    Implements IClassFixture(Of StandInServer)

    Private ReadOnly fixture As StandInServer
    Private ReadOnly api As CassaSelfApi

    Public Sub New(fixture As StandInServer)
        Gate.Open()
        Me.fixture = fixture
        api = New CassaSelfApi() With {.ServerAddress = fixture.BaseAddress}
        api.SetContext(101, 202, 1, "CF01")
    End Sub

    <Fact>
    Public Sub ElencoZoneListsTheZonesByIdOnBothServices()
        ' The same server answers both; only the URL differs, with /test/cassaself/ added when
        ' ServerTest is True.
        For Each onTest In {False, True}
            api.ServerTest = onTest
            Dim resp = api.ElencoZone()
            Assert.True(resp.Ok, resp.StatusDescription)
            ' Keys are read by position to check their order as well as their values.
            Assert.Equal({"10", "20", "30"}, Enumerable.Range(0, resp.Data.Length).Select(Function(i) resp.Data.GetKeyAt(i)))
            Assert.Equal("Sala giochi", resp.Data("20")("Descrizione").Value)
            Assert.Equal(3, resp.Data("10")("NumeroCasse").Value)
            Assert.Equal(onTest, resp.HttpRequest.Url.Contains("/test/cassaself/"))
        Next
    End Sub

    <Fact>
    Public Sub ElencoCasseZonaListsTheTillsOfTheZoneByIp()
        Dim resp = api.ElencoCasseZona(10)
        Assert.True(resp.Ok, resp.StatusDescription)
        Assert.Equal(3, resp.Data.Length)
        Assert.Equal("CF02", resp.Data("10.1.0.12")("IdClientFisico").Value)
        Assert.Equal(False, resp.Data("10.1.0.13")("Abilitata").Value)
    End Sub

    <Fact>
    Public Sub AnErroreReplyGivesErrorWithTheServersIdAndDescription()
        ' The server does not know zone 99. Its error reply becomes Status.Error, with the
        ' description built as "Id - text".
        Dim resp = api.ElencoCasseZona(99)
        Assert.Equal(Status.Error, resp.Status)
        Assert.Equal("2 - Zona sconosciuta: 99", resp.StatusDescription)
        Assert.Equal(2, resp.Data("Id").Value)
    End Sub

    <Fact>
    Public Sub InizializzaCassaSelfTakesAFreeTillThenFindsItBusy()
        Dim till = fixture.Server.Tills.All.First(Function(t) t.IdClientFisico = "CF02")
        ' Marked free first, so the result does not depend on what earlier tests did to this
        ' shared till.
        till.Occupata = False
        api.SetContext(101, 202, 2, "CF02")
        Dim first = api.InizializzaCassaSelf(500)
        Assert.True(first.Ok, first.StatusDescription)
        Assert.Equal(1024, first.Data("Id").Value)
        Assert.Equal(500, till.Importo)
        ' The till is now busy, so the 700 call fails and Importo stays 500.
        Dim again = api.InizializzaCassaSelf(700)
        Assert.Equal(Status.Error, again.Status)
        Assert.Equal("1027 - Cassa occupata", again.StatusDescription)
        Assert.Equal(500, till.Importo)
    End Sub

    <Fact>
    Public Sub CallsThatCannotBeMadeAreRefusedBeforeAnyRequest()
        api.ServerAddress = "ftp://127.0.0.1/"
        ' An ftp address is refused and reads back as Nothing. Calls then fail with
        ' ClientNotInitialized before any request is made.
        Assert.Null(api.ServerAddress)
        Assert.Equal(Status.ClientNotInitialized, api.ElencoZone().Status)
        api.ServerAddress = fixture.BaseAddress
        ' A negative zone and a zero amount are refused as ContextDataError.
        Assert.Equal(Status.ContextDataError, api.ElencoCasseZona(-1).Status)
        Assert.Equal(Status.ContextDataError, api.InizializzaCassaSelf(0).Status)
        api.SetContext(101, 202, 1, "")
        ' An empty fourth context value gives ContextNotInitialized.
        Assert.Equal(Status.ContextNotInitialized, api.ElencoZone().Status)
    End Sub
End Class

Public Class HttpVerificaTicketApiTests
    Implements IClassFixture(Of StandInServer)

    Private ReadOnly fixture As StandInServer
    Private ReadOnly api As VerificaTicketApi

    Public Sub New(fixture As StandInServer)
        Gate.Open()
        Me.fixture = fixture
        api = New VerificaTicketApi()
        ' Each game type has its own address, and DettaglioTicket picks one from the ticket.
        api.ServerAddress(GameType.PSQF) = fixture.BaseAddress & "sport/dettaglio.asp"
        api.ServerAddress(GameType.PSV) = fixture.BaseAddress & "virtual/dettaglio.asp"
    End Sub

    <Theory>
    <InlineData("DF0012AB", "sport/", "PSQF")>
    <InlineData("ec77", "virtual/", "PSV")>
    Public Sub DettaglioTicketAsksTheAddressOfTheTicketsGame(ticket As String, path As String, gioco As String)
        ' As the cases show, DF0012AB goes to the sport address and the lowercase ec77 to the
        ' virtual one.
        Dim resp = api.DettaglioTicket(ticket)
        Assert.True(resp.Ok, resp.StatusDescription)
        Assert.StartsWith(fixture.BaseAddress & path, resp.HttpRequest.Url)
        Dim detail = XElement.Parse(CStr(resp.Data("RawXml").Value))
        Assert.Equal(ticket, detail.Element("ticket").Value)
        Assert.Equal(gioco, detail.Element("gioco").Value)
    End Sub

    <Theory>
    <InlineData("XY123")>
    <InlineData("D")>
    Public Sub ATicketOfNoKnownGameIsRefusedWithoutARequest(ticket As String)
        Dim resp = api.DettaglioTicket(ticket)
        Assert.Equal(Status.ContextDataError, resp.Status)
        ' HttpRequest is Nothing, which shows no request was made.
        Assert.Null(resp.HttpRequest)
    End Sub

    <Fact>
    Public Sub AnErrorStatusAndAMissingAddressComeBackAsStatuses()
        Dim resp = api.DettaglioTicket("DF-1")
        ' The server answers DF-1 with 404, and that HTTP code becomes the status value itself.
        Assert.Equal(404, CInt(resp.Status))
        Assert.Equal("404 - Not Found", resp.StatusDescription)
        ' A fresh api has no addresses set, so a ticket of a known game fails while the request is
        ' being built.
        Assert.Equal(Status.RequestCreatingError, New VerificaTicketApi().DettaglioTicket("EC1").Status)
    End Sub
End Class

''' <summary>
''' TempFolder's constructor already calls Gate.Open and supplies the logger's folder, which is
''' deleted after each test.
''' </summary>
Public Class HttpMemoBetApiTests
    Inherits TempFolder
    Implements IClassFixture(Of StandInServer)

    Private ReadOnly fixture As StandInServer
    Private ReadOnly api As MemoBetApi

    Public Sub New(fixture As StandInServer)
        Me.fixture = fixture
        api = New MemoBetApi()
    End Sub

    <Fact>
    Public Sub SendRequestReadsTheSlipOfTheCode()
        Dim lg As New Logger("app") With {.Level = Logger.LogLevels.Debug, .Directory = Folder}
        Try
            api.SetLogger(lg)
            Dim url = fixture.BaseAddress & "memobet/ABC123"
            Dim slip = api.SendRequest(url)
            Assert.Equal(0, slip("errorCode").Value)
            Assert.Equal("ABC123", slip("cartMemoBetCode").Value)
            Assert.True(slip("OutComes").Length > 0)
            Assert.Equal("1X2", slip("OutComes")("0")("AuthorityBetDescription").Value)
            ' A code with a dash is refused, giving errorCode 1 and no cartMemoBetCode key.
            Dim refused = api.SendRequest(fixture.BaseAddress & "memobet/?code=A-B")
            Assert.Equal(1, refused("errorCode").Value)
            Assert.False(refused.ContainsKey("cartMemoBetCode"))
            ' The wait allows log entries to arrive after SendRequest returns. Exactly two entries
            ' must end with the first URL: one for the request and one for the response.
            Assert.True(Threading.SpinWait.SpinUntil(Function() lg.SessionLogs.Count(Function(d) d.Message.EndsWith(url)) = 2, 5000))
            Assert.Equal({"HttpClient - Request", "HttpClient - Response"}, lg.SessionLogs.Where(Function(d) d.Message.EndsWith(url)).Select(Function(d) d.Class).OrderBy(Function(c) c))
        Finally
            ' Runs before TempFolder.Dispose deletes the folder the logger writes to.
            lg.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub ParseInfoMemoBetReadsTheFirstSlip()
        ' Only the first element of the array is read; the S2 cart is ignored.
        Dim slip = api.ParseInfoMemoBet("[{""error"":null,""cart"":{""code"":""S1"",""isSystem"":true,""amount"":6.00," &
            """systemInfo"":{""groups"":[{""rows"":3,""amount"":2.00},{""rows"":1,""amount"":1.5}]},""platformInfo"":{""customerCode"":""C9""}}," &
            """outcomes"":[{""alias"":""E1"",""event"":1001,""odd"":1.75,""isFixed"":true}]},{""cart"":{""code"":""S2""}}]")
        Assert.Equal("S1", slip("cartMemoBetCode").Value)
        Assert.Equal(6D, CDec(slip("cartAmount").Value))
        ' Groups are keyed by their index as a string, so "1" is the second group, with 1 row and
        ' amount 1.5.
        Assert.Equal(1, slip("SystemInfoGroups")("1")("rows").Value)
        Assert.Equal(1.5D, slip("SystemInfoGroups")("1")("amount").Value)
        Assert.Equal("C9", slip("platformInfo_customerCode").Value)
        Assert.Equal(1001UI, slip("OutComes")("0")("EventCode").Value)
        Assert.Equal(1.75D, slip("OutComes")("0")("Odd").Value)
        Assert.Equal(True, slip("OutComes")("0")("isFixed").Value)
        ' A cart that is not a system cart gets no SystemInfoGroups key.
        Assert.False(api.ParseInfoMemoBet("[{""cart"":{""code"":""S2""}}]").ContainsKey("SystemInfoGroups"))
        ' A system cart that lists no groups is still read.
        For Each systemInfo In {"", ",""systemInfo"":{}"}
            Assert.Equal("S3", api.ParseInfoMemoBet("[{""cart"":{""code"":""S3"",""isSystem"":true" & systemInfo & "}}]")("cartMemoBetCode").Value)
        Next
    End Sub
End Class
