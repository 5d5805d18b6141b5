' Request types for a wallet web API, each a Request subclass that Newtonsoft.Json serializes in
' opt-in mode, so only members marked JsonProperty are written, under the lowercase names given.
' Each class names the service it belongs to through the Service override: ChangeVoucherState and
' GetVouchers use AccountAdminService, the rest AccountService. The constructors that exist
' pre-create the nested transaction or ticket list, so callers can fill it in directly.
Imports Newtonsoft.Json

Imports PriroLor.Communication.Net.Http
Imports PriroLor.Communication.Protocol.Zalvonex.WalletWebApi.Json.TicketWorkflow.DataTransfer
Imports PriroLor.Util.Json.Net

Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json

    <Newtonsoft.Json.JsonObject(MemberSerialization.OptIn)>
    Class MakeReserve
        Inherits Request

        ''' <summary>
        ''' MakeCommit and MakeRollback do the same with their own transaction types, so the
        ''' "transaction" member is never Nothing unless a caller replaces it.
        ''' </summary>
        Public Sub New()
            Me.Transaction = New ReserveTransaction
        End Sub


        <Newtonsoft.Json.JsonProperty("transaction")>
        Public Property Transaction As ReserveTransaction


        Public Overrides ReadOnly Property Service As WalletWebApiService
            Get
                Return WalletWebApiService.AccountService
            End Get
        End Property

    End Class


    <Newtonsoft.Json.JsonObject(MemberSerialization.OptIn)>
    Class MakeCommit
        Inherits Request

        Public Sub New()
            Me.Transaction = New CommitTransaction
        End Sub


        <Newtonsoft.Json.JsonProperty("transaction")>
        Public Property Transaction As CommitTransaction


        Public Overrides ReadOnly Property Service As WalletWebApiService
            Get
                Return WalletWebApiService.AccountService
            End Get
        End Property

    End Class


    <Newtonsoft.Json.JsonObject(MemberSerialization.OptIn)>
    Class MakeRollback
        Inherits Request

        Public Sub New()
            Me.Transaction = New RollbackTransaction
        End Sub


        <Newtonsoft.Json.JsonProperty("transaction")>
        Public Property Transaction As RollbackTransaction


        Public Overrides ReadOnly Property Service As WalletWebApiService
            Get
                Return WalletWebApiService.AccountService
            End Get
        End Property

    End Class


    <Newtonsoft.Json.JsonObject(MemberSerialization.OptIn)>
    Class CancelTickets
        Inherits Request

        ''' <summary>
        ''' Tickets starts as an empty list rather than Nothing, so callers can add to it at once.
        ''' </summary>
        Public Sub New()
            Me.Tickets = New List(Of Ticket)
        End Sub


        ''' <summary>
        ''' EntityCode has no default and stays Nothing until set.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty("entitycode")>
        Public Property EntityCode As String

        <Newtonsoft.Json.JsonProperty("entitytype")>
        Public Property EntityType As EntityType

        <Newtonsoft.Json.JsonProperty("tickets")>
        Public Property Tickets As List(Of Ticket)


        Public Overrides ReadOnly Property Service As WalletWebApiService
            Get
                Return WalletWebApiService.AccountService
            End Get
        End Property

    End Class


    ''' <summary>
    ''' The class-level converter attribute makes Newtonsoft.Json hand this class to
    ''' DynamicPropertyNameConverter instead of its default handling.
    ''' </summary>
    <Newtonsoft.Json.JsonObject(MemberSerialization.OptIn)>
    <Newtonsoft.Json.JsonConverterAttribute(GetType(DynamicPropertyNameConverter))>
    Class ChangeVoucherState
        Inherits Request

        <Newtonsoft.Json.JsonProperty("vouchercode")>
        Public Property VoucherCode As String


        <Newtonsoft.Json.JsonProperty("stateoperation")>
        Public Property StateOperation As EntityStateOperation

        ''' <summary>
        ''' JsonProperty gives no name here; the two JsonPropertyNameByType attributes pair the name
        ''' "commit" with CommitTransaction and "rollback" with RollbackTransaction, so the value is
        ''' expected to be one of those two types.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty>
        <JsonPropertyNameByType("commit", GetType(CommitTransaction))>
        <JsonPropertyNameByType("rollback", GetType(RollbackTransaction))>
        Public Property Transaction As Transaction


        Public Overrides ReadOnly Property Service As WalletWebApiService
            Get
                Return WalletWebApiService.AccountAdminService
            End Get
        End Property

    End Class


    <Newtonsoft.Json.JsonObject(MemberSerialization.OptIn)>
    Class GetVoucherDetails
        Inherits Request

        <Newtonsoft.Json.JsonProperty("vouchercode")>
        Public Property VoucherCode As String


        Public Overrides ReadOnly Property Service As WalletWebApiService
            Get
                Return WalletWebApiService.AccountService
            End Get
        End Property

    End Class

    <Newtonsoft.Json.JsonObject(MemberSerialization.OptIn)>
    Class GetVoucherFromTicket
        Inherits Request

        <Newtonsoft.Json.JsonProperty("authorityticketid")>
        Public Property AuthorityTicketId As String

        <Newtonsoft.Json.JsonProperty("ticketid")>
        Public Property TicketId As String


        Public Overrides ReadOnly Property Service As WalletWebApiService
            Get
                Return WalletWebApiService.AccountService
            End Get
        End Property

    End Class


    <Newtonsoft.Json.JsonObject(MemberSerialization.OptIn)>
    Class GetVouchers
        Inherits Request

        ''' <summary>
        ''' Both bounds are non-nullable, so an unset one holds DateTime.MinValue; State, by
        ''' contrast, may be left as Nothing.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty("createdfrom")>
        Public Property CreatedFrom As DateTime

        <Newtonsoft.Json.JsonProperty("createdto")>
        Public Property CreatedTo As DateTime

        <Newtonsoft.Json.JsonProperty("state")>
        Public Property State As EntityState?


        Public Overrides ReadOnly Property Service As WalletWebApiService
            Get
                Return WalletWebApiService.AccountAdminService
            End Get
        End Property

    End Class


    <Newtonsoft.Json.JsonObject(MemberSerialization.OptIn)>
    Class CreateVoucher
        Inherits Request

        ''' <summary>
        ''' Amount and BonusAmount default to 0 when unset, while the nullable ValidFrom and
        ''' ExpiresOn can stay Nothing.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty("amount")>
        Public Property Amount As Decimal

        <Newtonsoft.Json.JsonProperty("bonusamount")>
        Public Property BonusAmount As Decimal

        <Newtonsoft.Json.JsonProperty("validfrom")>
        Public Property ValidFrom As DateTime?

        <Newtonsoft.Json.JsonProperty("expireson")>
        Public Property [ExpiresOn] As DateTime?


        Public Overrides ReadOnly Property Service As WalletWebApiService
            Get
                Return WalletWebApiService.AccountService
            End Get
        End Property

    End Class

End Namespace
