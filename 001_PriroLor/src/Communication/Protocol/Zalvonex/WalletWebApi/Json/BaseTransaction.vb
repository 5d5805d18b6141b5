' Holds the amount and client transaction id that the transaction messages share, plus inherited
' extension data for undeclared JSON keys.
Imports Newtonsoft.Json

Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json
  <JsonObject(MemberSerialization.OptIn)>
  Friend Class BaseTransaction
    Inherits JsonExtensionObject

#Region "Public properties"

    <JsonProperty("amount")>
    Public Property Amount As Decimal
    <JsonProperty("clienttransactionid")>
    Public Property ClientTransactionId As String

#End Region

  End Class
End Namespace
