' Request carrying a voucher code. It targets AccountService and keeps the class-name Api, so its
' path is "AccountService.svc/RevokeVoucherAndCreateNewVoucher".
Imports Newtonsoft.Json

Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json
  <JsonObject(MemberSerialization.OptIn)>
  Friend Class RevokeVoucherAndCreateNewVoucher
    Inherits Request

#Region "Public properties"

    <JsonProperty("vouchercode")>
    Public Property VoucherCode As String
    Public Overrides ReadOnly Property Service As WalletWebApiService
      Get
        Return WalletWebApiService.AccountService
      End Get
    End Property

#End Region

  End Class
End Namespace
