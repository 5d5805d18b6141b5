' Identifies a ticket by its own id and an authority ticket id. TicketDetail extends it, and lists
' of these are sent for state updates.
Imports Newtonsoft.Json

Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json
  <JsonObject(MemberSerialization.OptIn)>
  Friend Class Ticket
    Inherits JsonExtensionObject

#Region "Public properties"

    <JsonProperty("authorityticketid")>
    Public Property AuthorityTicketId As String
    <JsonProperty("ticketid")>
    Public Property TicketId As String

#End Region

  End Class
End Namespace
