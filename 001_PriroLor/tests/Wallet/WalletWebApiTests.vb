Imports PriroLor.Communication.Protocol.Zalvonex.WalletWebApi
Imports PriroLor.Util.Json
Imports Status = PriroLor.Communication.Net.Http.Api.ApiResponse.ApiStatus

''' <summary>
''' WalletWebApi against the stand-in wallet: each result's Data, in cents, against the server's state.
''' </summary>
Public Class WalletWebApiTests
    Implements IClassFixture(Of StandInServer)

    Private ReadOnly server As ZalvonexServer.Server
    Private ReadOnly api As WalletWebApi

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own client and context but
    ''' shares the fixture's server. Wallet state from earlier tests stays, so tests look up only
    ''' the voucher codes they issued themselves.
    ''' </summary>
    Public Sub New(fixture As StandInServer)
        Gate.Open()
        server = fixture.Server
        api = New WalletWebApi()
        api.ServerAddress = fixture.BaseAddress
        api.Timeout = 5000
        Assert.True(api.SetContext("L1", "C1", "S1", "caller", "T1", "op", AuthotiryTagType.Terminal, "127.0.0.1", "wallet-key"))
    End Sub

    ''' <summary>
    ''' Issues a voucher of the given cents and returns its code. A failure stops the test with the
    ''' server's StatusDescription as the assert message.
    ''' </summary>
    Private Function Issue(cents As Integer) As String
        Dim resp = api.EmettiVoucher(cents)
        Assert.True(resp.Ok, resp.StatusDescription)
        Return CStr(resp.Data("VoucherCode").Value)
    End Function

    ''' <summary>
    ''' Builds the ticket collection that the ticket calls take: one entry per id, keyed by that id
    ''' and holding it again as TicketId. For example, TicketList("DF0100") gives a single entry
    ''' DF0100 with TicketId DF0100.
    ''' </summary>
    Private Shared Function TicketList(ParamArray ids As String()) As JObj
        Dim tickets As New JObj()
        For Each id In ids
            tickets(id)("TicketId").Set(id)
        Next
        Return tickets
    End Function

    <Fact>
    Public Sub VoucherIsIssuedReadListedSuspendedAndRevoked()
        Dim issued = api.EmettiVoucher(1250)
        Assert.Equal(Status.Ok, issued.Status)
        Dim code = CStr(issued.Data("VoucherCode").Value)
        Dim voucher = server.Wallet.Find(code)
        ' The API speaks integer cents while the server keeps decimal units, so 1250 cents is
        ' 12.5.
        Assert.Equal(12.5D, voucher.RealBalance)
        Assert.Equal(1250, issued.Data("RealBalance").Value)
        Assert.Equal(1250, issued.Data("AvailableBalance").Value)
        ' Client and server declare separate EntityState enums, so the states are compared as
        ' integers.
        Assert.Equal(CInt(EntityState.Active), CInt(issued.Data("State").Value))
        ' The server's local time comes back as local time.
        Assert.Equal(DateTimeKind.Local, CDate(issued.Data("CreatedOn").Value).Kind)

        Dim info = api.InfoVoucher(code)
        Assert.True(info.Ok, info.StatusDescription)
        Assert.Equal(code, info.Data("VoucherCode").Value)
        Assert.Equal(1250, info.Data("RealBalance").Value)

        Dim suspended = api.CambioStatoVoucher(code, EntityStateOperation.Suspend)
        Assert.True(suspended.Ok, suspended.StatusDescription)
        Assert.Equal(ZalvonexServer.Wallet.EntityState.Suspended, voucher.State)
        Assert.Equal(CInt(EntityState.Suspended), CInt(suspended.Data("State").Value))

        ' A second, still-active voucher lets the filtered listing below show that it keeps only
        ' Suspended entries.
        Dim other = Issue(300)
        Dim all = api.ElencoVoucher()
        Assert.True(all.Ok, all.StatusDescription)
        ' Membership is checked rather than a count, because other tests' vouchers are on the same
        ' shared server.
        Assert.True(all.Data("Vouchers").ContainsKey(code))
        Assert.Equal(300, all.Data("Vouchers")(other)("RealBalance").Value)
        Dim bySuspended = api.ElencoVoucher(EntityState.Suspended)
        Assert.True(bySuspended.Data("Vouchers").ContainsKey(code))
        Assert.False(bySuspended.Data("Vouchers").ContainsKey(other))

        ' The voucher goes back to Active before the revoke, so the revoke starts from the normal
        ' state.
        Assert.True(api.CambioStatoVoucher(code, EntityStateOperation.Reactivate).Ok)
        Dim revoked = api.AnnullaVoucher(code)
        Assert.True(revoked.Ok, revoked.StatusDescription)
        Assert.Equal(ZalvonexServer.Wallet.EntityState.Revoked, voucher.State)
        ' Revoking zeroes the server balance and reports the 1250 cents it held as
        ' RevokeRemainingBalance.
        Assert.Equal(0D, voucher.RealBalance)
        Assert.Equal(1250, revoked.Data("RevokeRemainingBalance").Value)

        ' Closes the 300-cent voucher and opens a replacement carrying the same 3.00 balance.
        Dim renewed = api.AnnullaVoucherECreaNuovo(other)
        Assert.True(renewed.Ok, renewed.StatusDescription)
        Assert.Equal(CInt(EntityState.Revoked), CInt(renewed.Data("ClosedVoucher")("State").Value))
        Dim newCode = CStr(renewed.Data("NewVoucher")("VoucherCode").Value)
        Assert.Equal(3D, server.Wallet.Find(newCode).RealBalance)
        Assert.Equal(300, renewed.Data("NewVoucher")("RealBalance").Value)
    End Sub

    <Fact>
    Public Sub ReservationIsCommittedWithATicketOrRolledBack()
        Dim code = Issue(2000)
        Dim voucher = server.Wallet.Find(code)

        ' Reserving 750 of 2000 holds 7.5 against the transaction id. Available drops to 2000 -
        ' 750 = 1250 while the real balance stays 2000.
        Dim reserved = api.RiservaImporto(code, 750, ServiceType.PSQF, OperationCode.SPORTBET)
        Assert.True(reserved.Ok, reserved.StatusDescription)
        Dim id = CStr(reserved.Data("ClientTransactionId").Value)
        Assert.Equal(7.5D, voucher.Reservations(id))
        Assert.Equal(750, reserved.Data("Amount").Value)
        Assert.Equal(1250, reserved.Data("AvailableBalance").Value)
        Assert.Equal(2000, reserved.Data("RealBalance").Value)

        ' Committing turns the hold into a debit: 2000 - 750 = 1250 real, no reservation left, and
        ' ticket DF0001 recorded.
        Dim committed = api.ConfermaImporto(code, 750, id, "DF0001", ServiceType.PSQF, OperationCode.SPORTBET)
        Assert.True(committed.Ok, committed.StatusDescription)
        Assert.Empty(voucher.Reservations)
        Assert.Equal(12.5D, voucher.RealBalance)
        Assert.Equal(1250, committed.Data("RealBalance").Value)
        Assert.Equal("DF0001", voucher.Tickets.Single().TicketId)

        ' The second reservation's result is not checked. Its rollback frees the 500 again, so
        ' available returns to 1250, the real balance with no holds.
        Dim second = api.RiservaImporto(code, 500, ServiceType.PSV, OperationCode.VIRTUABET)
        Dim rolledBack = api.AnnullaImporto(code, 500, CStr(second.Data("ClientTransactionId").Value), ServiceType.PSV, OperationCode.VIRTUABET)
        Assert.True(rolledBack.Ok, rolledBack.StatusDescription)
        Assert.Empty(voucher.Reservations)
        Assert.Equal(1250, rolledBack.Data("AvailableBalance").Value)

        ' The voucher is found from the ticket committed above, which stays Open with its 750
        ' cents.
        Dim byTicket = api.InfoVoucherDaTicket("DF0001")
        Assert.True(byTicket.Ok, byTicket.StatusDescription)
        Assert.Equal(code, byTicket.Data("VoucherCode").Value)
        Assert.Equal(750, byTicket.Data("Tickets")("DF0001")("Amount").Value)
        Assert.Equal(CInt(TicketStateForEntity.Open), CInt(byTicket.Data("Tickets")("DF0001")("State").Value))
    End Sub

    <Fact>
    Public Sub TicketsAreClosedOrCancelled()
        ' 3000 minus two committed tickets of 1000 leaves 1000 cents real.
        Dim code = Issue(3000)
        Dim voucher = server.Wallet.Find(code)
        For Each ticket In {"DF0100", "EC0200"}
            Dim id = CStr(api.RiservaImporto(code, 1000, ServiceType.PSQF, OperationCode.SPORTBET).Data("ClientTransactionId").Value)
            Assert.True(api.ConfermaImporto(code, 1000, id, ticket, ServiceType.PSQF, OperationCode.SPORTBET).Ok)
        Next

        ' With no state argument the ticket ends Closed, and only the listed ticket is updated.
        Dim closed = api.AggiornaStatoTicket(code, TicketList("DF0100"))
        Assert.True(closed.Ok, closed.StatusDescription)
        Assert.Equal(ZalvonexServer.Wallet.TicketStateForEntity.Closed, voucher.Tickets.First(Function(t) t.TicketId = "DF0100").State)
        Assert.Equal("DF0100", closed.Data("UpdatedTickets")("DF0100")("TicketId").Value)
        Assert.Equal(1, closed.Data("UpdatedTickets").Length)

        ' Cancelling EC0200 refunds its 1000: 1000 + 1000 = 2000 cents, or 20. The closed ticket
        ' gets nothing back.
        Dim cancelled = api.AnnullaTicket(code, TicketList("EC0200"))
        Assert.True(cancelled.Ok, cancelled.StatusDescription)
        Assert.Equal(ZalvonexServer.Wallet.TicketStateForEntity.Cancelled, voucher.Tickets.First(Function(t) t.TicketId = "EC0200").State)
        Assert.Equal(20D, voucher.RealBalance)
        Assert.Equal(2000, cancelled.Data("RealBalance").Value)
        Assert.Equal(CInt(TicketStateForEntity.Cancelled), CInt(cancelled.Data("Tickets")("EC0200")("State").Value))
    End Sub

    <Fact>
    Public Sub FaultsReachTheCallerWithTheirDescription()
        Dim code = Issue(500)
        ' 501 cents is one over the 500 balance, so the request fails and no reservation is left
        ' behind.
        Dim overBalance = api.RiservaImporto(code, 501, ServiceType.PSQF, OperationCode.SPORTBET)
        Assert.Empty(server.Wallet.Find(code).Reservations)
        Dim unknown = api.InfoVoucher("4999")
        ' The wrong key is accepted locally; only the server rejects it, on the next call.
        api.SetContext("L1", "C1", "S1", "caller", "T1", "op", AuthotiryTagType.Terminal, "127.0.0.1", "wrong-key")
        Dim denied = api.InfoVoucher(code)
        ' The expected text interpolates 5D and 5.01D, so it uses the test's current culture for
        ' the decimals.
        For Each c In {Tuple.Create(overBalance, "InvalidBalance", $"Available balance {5D} is less than {5.01D}"),
                       Tuple.Create(unknown, "ItemNotFound", "Voucher 4999 not found"),
                       Tuple.Create(denied, "AuthorizationDenied", "Authorization key not valid")}
            Assert.False(c.Item1.Ok)
            Assert.Equal(c.Item2, c.Item1.Data("FaultType").Value)
            Assert.Equal(c.Item3, c.Item1.Data("FaultDescription").Value)
        Next
    End Sub

    <Fact>
    Public Sub InputIsCheckedBeforeAnythingIsSent()
        Dim code = Issue(1000)
        Dim id = Guid.NewGuid()
        ' A zero amount is rejected as ContextDataError, while an empty voucher code counts as
        ' missing data.
        Assert.Equal(Status.ContextDataError, api.RiservaImporto(code, 0, ServiceType.PSQF, OperationCode.SPORTBET).Status)
        Assert.Equal(Status.ContextDataMissing, api.InfoVoucher("").Status)
        ' A transaction id in hyphenated "D" form is an error. The "N" form below gets past that
        ' check, and the empty ticket id is what is then reported missing.
        Assert.Equal(Status.ContextDataError, api.AnnullaImporto(code, 100, id.ToString("D"), ServiceType.PSQF, OperationCode.SPORTBET).Status)
        Assert.Equal(Status.ContextDataMissing, api.ConfermaImporto(code, 100, id.ToString("N"), "", ServiceType.PSQF, OperationCode.SPORTBET).Status)
        ' Open is not accepted as a target ticket state, and an undefined operation value such as
        ' 9 is reported as missing.
        Assert.Equal(Status.ContextDataMissing, api.AggiornaStatoTicket(code, TicketList("DF1"), TicketStateForEntity.Open).Status)
        Assert.Equal(Status.ContextDataMissing, api.CambioStatoVoucher(code, CType(9, EntityStateOperation)).Status)
        ' After all the rejected calls the voucher is still Active, so none of them changed it.
        Assert.Equal(ZalvonexServer.Wallet.EntityState.Active, server.Wallet.Find(code).State)

        ' A Nothing key fails SetContext, and later calls report ContextNotInitialized.
        Assert.False(api.SetContext("L1", "C1", "S1", "caller", "T1", "op", AuthotiryTagType.Terminal, "127.0.0.1", Nothing))
        Assert.Equal(Status.ContextNotInitialized, api.InfoVoucher(code).Status)
        ' With both the address and the context invalid, the result is ClientNotInitialized, so
        ' the client check comes before the context check.
        api.ServerAddress = "not an address"
        Assert.Equal(Status.ClientNotInitialized, api.InfoVoucher(code).Status)
    End Sub
End Class
