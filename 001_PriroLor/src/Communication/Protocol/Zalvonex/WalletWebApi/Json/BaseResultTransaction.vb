' Adds three decimal fields to the base amount and client transaction id, giving how much came
' from bonus, deposit and withdrawable funds.
Imports Newtonsoft.Json

Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json
  <JsonObject(MemberSerialization.OptIn)>
  Friend Class BaseResultTransaction
    Inherits BaseTransaction
#Region "Public properties"

    <JsonProperty("amountfrombonus")>
    Public Property AmountFromBonus As Decimal
    <JsonProperty("amountfromdeposit")>
    Public Property AmountFromDeposit As Decimal
    <JsonProperty("amountfromwithdrawable")>
    Public Property AmountFromWithdrawable As Decimal

#End Region

  End Class
End Namespace
