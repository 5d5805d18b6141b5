' Holds a wallet balance mapped to JSON by Newtonsoft.Json. Because the class is opt-in, only
' properties marked with JsonProperty are bound, each to the lowercase key beside it. Any key it
' does not declare is kept in the inherited extension data.
Imports Newtonsoft.Json
Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json
  <JsonObject(MemberSerialization.OptIn)>
  Friend Class Balance
    Inherits JsonExtensionObject

#Region "Public properties"

    <JsonProperty("availablebalance")>
    Public Property AvailableBalance As Decimal
    <JsonProperty("availablebonusamount")>
    Public Property AvailableBonusAmount As Decimal
    <JsonProperty("availabledepositamount")>
    Public Property AvailableDepositAmount As Decimal
    <JsonProperty("availablewithdrawableamount")>
    Public Property AvailableWithdrawableAmount As Decimal
    <JsonProperty("bonusamount")>
    Public Property BonusAmount As Decimal
    <JsonProperty("depositamount")>
    Public Property DepositAmount As Decimal
    ''' <summary>
    ''' Nullable, so a missing or null lastupdatebalance leaves Nothing instead of a default date.
    ''' </summary>
    <JsonProperty("lastupdatebalance")>
    Public Property LastUpdateBalance As Date?
    <JsonProperty("realbalance")>
    Public Property RealBalance As Decimal
    <JsonProperty("withdrawableamount")>
    Public Property WithdrawableAmount As Decimal
    <JsonProperty("withdrawedamount")>
    Public Property WithdrawedAmount As Decimal

#End Region

  End Class
End Namespace
