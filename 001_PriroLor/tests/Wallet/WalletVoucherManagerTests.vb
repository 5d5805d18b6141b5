Imports PriroLor.Communication.Protocol.Zalvonex
Imports PriroLor.Communication.Protocol.Zalvonex.WalletWebApi
Imports PriroLor.Util.Json
Imports Status = PriroLor.Communication.Net.Http.Api.ApiResponse.ApiStatus

''' <summary>
''' ZalvonexVoucherManager with its wallet, till (CF01, tag 1) and ticket clients all pointed at the stand-in.
''' </summary>
Public Class WalletVoucherManagerTests
    Implements IClassFixture(Of StandInServer)

    ''' <summary>
    ''' The fixture's server, whose wallet and tills the tests read and change directly.
    ''' </summary>
    Private ReadOnly server As ZalvonexServer.Server
    Private ReadOnly manager As ZalvonexVoucherManager
    ''' <summary>
    ''' The till whose client id the manager's settings name. Reservations mark it busy.
    ''' </summary>
    Private ReadOnly till As ZalvonexServer.Till

    ''' <summary>
    ''' The fixture is shared by every test in the class, so a till left busy by one test would
    ''' refuse the next reservation; it is freed here. All three settings sections point at the
    ''' fixture's address, and Init must succeed before any test runs.
    ''' </summary>
    Public Sub New(fixture As StandInServer)
        Gate.Open()
        server = fixture.Server
        till = server.Tills.All.First(Function(t) t.IdClientFisico = "CF01")
        till.Occupata = False
        Dim settings As New JObj()
        For Each kv In {"ServerAddress=" & fixture.BaseAddress, "Licence=L1", "Customer=C1", "Site=S1", "Caller=caller", "Tag=T1",
                        "Operator=op", "IpAddress=127.0.0.1", "AuthorizationKey=wallet-key"}
            ' Each pair is split at "=" into a WalletWebApi setting name and its value.
            settings("WalletWebApi")(kv.Split("="c)(0)).Set(kv.Split("="c)(1))
        Next
        settings("WalletWebApi")("Timeout").Set(5000)
        settings("WalletWebApi")("AuthorityTag").Set(AuthotiryTagType.Terminal)
        With settings("CassaSelfApi")
            .Item("ServerAddress").Set(fixture.BaseAddress)
            .Item("ServerTest").Set(False)
            .Item("Timeout").Set(5000)
            .Item("CodiceConcessione").Set(1)
            .Item("CodicePuntoVendita").Set(2)
            .Item("IdTag").Set(1)
            .Item("IdClientFisico").Set("CF01")
        End With
        settings("VerificaTicketApi")("Timeout").Set(5000)
        settings("VerificaTicketApi")("PSQF").Set(fixture.BaseAddress)
        settings("VerificaTicketApi")("PSV").Set(fixture.BaseAddress)
        manager = New ZalvonexVoucherManager()
        Assert.True(manager.Init(settings))
    End Sub

    ''' <summary>
    ''' Issues a voucher of the given cents and returns its code.
    ''' </summary>
    Private Function Issue(cents As Integer) As String
        Return CStr(manager.EmettiVoucher(cents).Data("VoucherCode").Value)
    End Function

    ''' <summary>
    ''' Reserves and confirms against a ticket. The till is freed afterwards because a reservation
    ''' leaves it busy.
    ''' </summary>
    Private Sub Bet(code As String, cents As Integer, ticket As String)
        Assert.True(manager.RiservaImportoVoucher(code, cents, ServiceType.PSQF).Ok)
        Assert.True(manager.ConfermaImportoVoucher(code, ticket).Ok)
        till.Occupata = False
    End Sub

    ''' <summary>
    ''' The manager works in cents while the wallet stores units, so 900 is held as 9. Info and
    ''' revoke report cents again.
    ''' </summary>
    <Fact>
    Public Sub VoucherIsIssuedReadAndRevoked()
        Dim issued = manager.EmettiVoucher(900)
        Assert.True(issued.Ok, issued.StatusDescription)
        Dim code = CStr(issued.Data("VoucherCode").Value)
        Assert.Equal(9D, server.Wallet.Find(code).RealBalance)
        Assert.Equal(900, manager.InfoVoucher(code).Data("AvailableBalance").Value)
        Dim revoked = manager.AnnullaVoucher(code)
        Assert.True(revoked.Ok, revoked.StatusDescription)
        Assert.Equal(900, revoked.Data("RevokeRemainingBalance").Value)
        Assert.Equal(ZalvonexServer.Wallet.EntityState.Revoked, server.Wallet.Find(code).State)
    End Sub

    ''' <summary>
    ''' Reserving 600 of 2000 holds 6 under the client transaction id and marks the till busy with
    ''' 600. Confirming moves the hold onto ticket DF7, leaving 20 - 6 = 14. A second confirm has no
    ''' pending reservation. A later hold of 400 drops availability to 10, and releasing it restores
    ''' 14.
    ''' </summary>
    <Fact>
    Public Sub ReservationPreparesTheTillThenIsConfirmedWithATicketOrReleased()
        Dim code = Issue(2000)
        Dim voucher = server.Wallet.Find(code)

        Dim reserved = manager.RiservaImportoVoucher(code, 600, ServiceType.PSQF)
        Assert.True(reserved.Ok, reserved.StatusDescription)
        Assert.Equal(6D, voucher.Reservations(CStr(reserved.Data("ClientTransactionId").Value)))
        Assert.True(till.Occupata)
        Assert.Equal(600, till.Importo)
        Dim confirmed = manager.ConfermaImportoVoucher(code, "DF7")
        Assert.True(confirmed.Ok, confirmed.StatusDescription)
        Assert.Empty(voucher.Reservations)
        Assert.Equal(14D, voucher.RealBalance)
        Assert.Equal(6D, voucher.Tickets.Single(Function(t) t.TicketId = "DF7").Amount)
        Assert.Equal(Status.ContextDataMissing, manager.ConfermaImportoVoucher(code, "DF8").Status)

        till.Occupata = False
        Assert.True(manager.RiservaImportoVoucher(code, 400, ServiceType.PSV).Ok)
        Assert.Equal(10D, voucher.AvailableBalance)
        Dim released = manager.AnnullaImportoVoucher(code)
        Assert.True(released.Ok, released.StatusDescription)
        Assert.Empty(voucher.Reservations)
        Assert.Equal(14D, voucher.AvailableBalance)
    End Sub

    ''' <summary>
    ''' The till's refusal comes back as the error text. The wallet hold is undone, and the balance
    ''' stays at 10 with nothing left to release.
    ''' </summary>
    <Fact>
    Public Sub WhenTheTillRefusesTheReservationIsRolledBack()
        Dim code = Issue(1000)
        till.Occupata = True
        Dim refused = manager.RiservaImportoVoucher(code, 300, ServiceType.PSQF)
        Assert.Equal(Status.Error, refused.Status)
        Assert.Equal("1027 - Cassa occupata", refused.StatusDescription)
        Assert.Empty(server.Wallet.Find(code).Reservations)
        Assert.Equal(10D, server.Wallet.Find(code).AvailableBalance)
        Assert.Equal(Status.ContextDataMissing, manager.AnnullaImportoVoucher(code).Status)
    End Sub

    ''' <summary>
    ''' An unknown service is refused before the wallet is contacted. A hold of 200 on a balance of
    ''' 100 is refused by the wallet, and the till is never touched.
    ''' </summary>
    <Fact>
    Public Sub ReservationStopsBeforeTheTillWhenTheWalletRefusesOrTheServiceIsUnknown()
        Dim code = Issue(100)
        Assert.Equal(Status.ContextDataError, manager.RiservaImportoVoucher(code, 50, ServiceType.Unknown).Status)
        Dim overBalance = manager.RiservaImportoVoucher(code, 200, ServiceType.PSQF)
        Assert.Equal("InvalidBalance", overBalance.Data("FaultType").Value)
        Assert.False(till.Occupata)
        Assert.Empty(server.Wallet.Find(code).Reservations)
    End Sub

    <Fact>
    Public Sub ClosingTicketsAddsEachOnesDetails()
        Dim code = Issue(5000)
        Bet(code, 1000, "DF123")
        Bet(code, 500, "EC9")
        Dim tickets As New JObj()
        For Each id In {"DF123", "EC9"}
            tickets(id)("TicketId").Set(id)
        Next

        Dim closed = manager.ChiudiDettaglioTickets(code, tickets)
        Assert.True(closed.Ok, closed.StatusDescription)
        Assert.All(server.Wallet.Find(code).Tickets, Sub(t) Assert.Equal(ZalvonexServer.Wallet.TicketStateForEntity.Closed, t.State))
        For Each id In {"DF123", "EC9"}
            ' The expected amount is 100 × (1 + h mod 20), with h the sum of the ticket id's
            ' character codes. For "EC9", 69 + 67 + 57 = 193, and 193 mod 20 = 13, giving 1400.
            ' For "DF123", h is 288, giving 900.
            Dim h = id.Sum(Function(c) AscW(c))
            Dim details = closed.Data("UpdatedTickets")(id)("XmlDetails")("dettaglio_ticket")
            Assert.Equal(id, details("ticket").Value)
            Assert.Equal(CStr(100 * (1 + h Mod 20)), details("importo").Value)
        Next
        ' Bet reserved both tickets as PSQF, yet EC9's details report PSV, so the game does not
        ' come from the reservation's service type.
        Assert.Equal("PSV", closed.Data("UpdatedTickets")("EC9")("XmlDetails")("dettaglio_ticket")("gioco").Value)
    End Sub
End Class
