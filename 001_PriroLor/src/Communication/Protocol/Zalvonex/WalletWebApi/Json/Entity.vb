' Abstract base for wallet entities. It groups a code, a balance, a scope, a state, ticket details
' and a validity window. The window uses nullable creation, start and expiry dates, which stay
' Nothing when absent from the JSON.
Imports Newtonsoft.Json

Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json
  <JsonObject(MemberSerialization.OptIn)>
  Friend MustInherit Class Entity
    Inherits JsonExtensionObject

#Region "Public properties"

    <JsonProperty("balance")>
    Public Property Balance As Balance
    <JsonProperty("code")>
    Public Property Code As String
    <JsonProperty("createdon")>
    Public Property CreatedOn As Date?
    <JsonProperty("expireson")>
    Public Property ExpiresOn As Date?
    <JsonProperty("scope")>
    Public Property Scope As Scope
    <JsonProperty("state")>
    Public Property State As EntityState
    ''' <summary>
    ''' Starts as an empty list, so an entity whose JSON lacks ticketdetails can still be iterated
    ''' without a null check.
    ''' </summary>
    <JsonProperty("ticketdetails")>
    Public Property TicketDetails As New List(Of TicketDetail)
    <JsonProperty("validfrom")>
    Public Property ValidFrom As Date?

#End Region

  End Class
End Namespace
