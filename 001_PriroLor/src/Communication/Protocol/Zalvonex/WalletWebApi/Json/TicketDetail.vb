' Adds an amount, a creation date and a per-entity state to a ticket. The date is nullable, so a
' missing createdon stays Nothing.
Imports Newtonsoft.Json

Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json
  <JsonObject(MemberSerialization.OptIn)>
  Friend Class TicketDetail
    Inherits Ticket

#Region "Public properties"

    <JsonProperty("amount")>
    Public Property Amount As Decimal
    <JsonProperty("createdon")>
    Public Property CreatedOn As Date?
    <JsonProperty("state")>
    Public Property State As TicketStateForEntity

#End Region

  End Class
End Namespace
