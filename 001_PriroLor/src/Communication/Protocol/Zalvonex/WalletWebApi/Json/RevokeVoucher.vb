Imports Newtonsoft.Json

Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json
  ''' <summary>
  ''' Opt-in serialization writes only members marked with JsonProperty, so this class adds just the
  ''' voucher code to the request body.
  ''' </summary>
  <JsonObject(MemberSerialization.OptIn)>
  Friend Class RevokeVoucher
    Inherits Request

#Region "Public properties"

    ''' <summary>
    ''' By default Newtonsoft.Json writes a Nothing code as a JSON null rather than leaving the key
    ''' out.
    ''' </summary>
    <JsonProperty("vouchercode")>
    Public Property VoucherCode As String
    ''' <summary>
    ''' With the inherited Api, the path becomes "AccountService.svc/RevokeVoucher".
    ''' </summary>
    Public Overrides ReadOnly Property Service As WalletWebApiService
      Get
        Return WalletWebApiService.AccountService
      End Get
    End Property

#End Region

  End Class
End Namespace
