' Defines the JSON response shapes for voucher operations, bound opt-in by lower-case member
' names. VoucherResponse carries one voucher. VoucherTransactionResponse and
' VoucherTicketsResponse extend it with a transaction or the updated tickets.
' VoucherClosedNewResponse pairs the closed voucher's transaction response with the new voucher.
' TransactionResponse holds the resulting balance, an entity code and the individual results.
Imports Newtonsoft.Json

Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json
    <JsonObject(MemberSerialization.OptIn)>
    Friend Class Voucher
        Inherits Entity

        <JsonProperty("initialamount")>
        Public Property InitialAmount As Decimal

        <JsonProperty("initialbonusamount")>
        Public Property InitialBonusAmount As Decimal

    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Friend Class VoucherClosedNewResponse
        Inherits JsonExtensionObject

        ''' <summary>
        ''' Typed as VoucherTransactionResponse, so the closed voucher arrives together with its
        ''' transaction.
        ''' </summary>
        <JsonProperty("closedvoucherresponse")>
        Public Property ClosedVoucherResponse As VoucherTransactionResponse

        <JsonProperty("newvoucher")>
        Public Property NewVoucher As Voucher

    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Friend Class VoucherResponse
        Inherits JsonExtensionObject

        <JsonProperty("voucher")>
        Public Property Voucher As Voucher

    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Friend Class VouchersResponse
        Inherits JsonExtensionObject

        ''' <summary>
        ''' Vouchers starts as an empty list, so a response without that member yields an empty list
        ''' rather than Nothing.
        ''' </summary>
        Sub New()
            Vouchers = New List(Of Voucher)
        End Sub

        <JsonProperty("vouchers")>
        Public Property Vouchers As List(Of Voucher)

    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Friend Class VoucherTransactionResponse
        Inherits VoucherResponse

        <JsonProperty("transaction")>
        Public Property Transaction As TransactionResponse

    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Friend Class VoucherTicketsResponse
        Inherits VoucherResponse

        ''' <summary>
        ''' UpdatedTickets also starts empty when the member is absent.
        ''' </summary>
        Sub New()
            UpdatedTickets = New List(Of Ticket)
        End Sub

        <JsonProperty("updatedtickets")>
        Public Property UpdatedTickets As List(Of Ticket)

    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Friend Class TransactionResponse
        Inherits BaseResultTransaction

        ''' <summary>
        ''' Results also starts as an empty list, so it is never Nothing when "results" is missing.
        ''' </summary>
        Sub New()
            Results = New List(Of TransactionResult)
        End Sub

        <JsonProperty("currentbalance")>
        Public Property CurrentBalance As Balance

        <JsonProperty("entitycode")>
        Public Property EntityCode As String

        <JsonProperty("results")>
        Public Property Results As List(Of TransactionResult)

    End Class

End Namespace
