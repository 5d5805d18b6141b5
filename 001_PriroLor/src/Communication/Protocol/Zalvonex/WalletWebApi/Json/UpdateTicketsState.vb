' Request posted to "AccountService.svc/UpdateTicketsState". It asks that the listed tickets of
' one entity, given by code and type, move to a new ticket state.
Imports Newtonsoft.Json

Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json
  <JsonObject(MemberSerialization.OptIn)>
  Friend Class UpdateTicketsState
    Inherits Request

#Region "Constructors"

    Public Sub New()
      MyBase.New
      ' Starts as an empty list, so callers can add tickets directly without creating the list
      ' first.
      Tickets = New List(Of Ticket)
    End Sub

#End Region

#Region "Public properties"

    <JsonProperty("entitycode")>
    Public Property EntityCode As String
    <JsonProperty("entitytype")>
    Public Property EntityType As EntityType
    <JsonProperty("tickets")>
    Public Property Tickets As List(Of Ticket)
    <JsonProperty("newticketstate")>
    Public Property NewState As TicketStateForEntity
    Public Overrides ReadOnly Property Service As WalletWebApiService
      Get
        Return WalletWebApiService.AccountService
      End Get
    End Property

#End Region

  End Class
End Namespace
