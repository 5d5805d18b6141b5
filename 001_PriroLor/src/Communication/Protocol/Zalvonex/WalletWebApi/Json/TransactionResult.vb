' Result of a transaction call. It adds a description, a master transaction id and a system date
' to the amount split across bonus, deposit and withdrawable funds.
Imports Newtonsoft.Json

Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json
  <JsonObject(MemberSerialization.OptIn)>
  Friend Class TransactionResult
    Inherits BaseResultTransaction
#Region "Public properties"

    <JsonProperty("description")>
    Public Property Description As String
    <JsonProperty("mastertransactionid")>
    Public Property MasterTransactionId As String
    <JsonProperty("systemdate")>
    Public Property SystemDate As Date

#End Region
  End Class
End Namespace
