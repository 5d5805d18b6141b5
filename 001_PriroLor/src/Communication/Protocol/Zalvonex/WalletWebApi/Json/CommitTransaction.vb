' A transaction preset with the description "Commit" that also carries a ticket, both as raw bytes
' and as a structured ticket object.
Imports Newtonsoft.Json
Imports PriroLor.Util.Json.Net

Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json
  <JsonObject(MemberSerialization.OptIn)>
  Friend Class CommitTransaction
    Inherits Transaction

#Region "Constructors"

    Public Sub New()
      MyBase.New
      Description = "Commit"
      ' Starts with an empty ticket, so callers can set its ids without creating one first.
      Ticket = New Ticket
    End Sub

#End Region

#Region "Public properties"

    <JsonProperty("ticket"), JsonConverter(GetType(ByteArrayConverter))>
    Public Property TicketRaw As Byte()
    <JsonProperty("ticketdetails")>
    Public Property Ticket As Ticket

#End Region

  End Class
End Namespace
