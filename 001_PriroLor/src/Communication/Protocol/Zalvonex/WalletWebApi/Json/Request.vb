' Abstract base for wallet API requests. Each request carries a context and names its target
' service. Path joins the service name and Api, which is the concrete class name, so
' UpdateTicketsState gives "AccountService.svc/UpdateTicketsState".
Imports Newtonsoft.Json

Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json
  <JsonObject(MemberSerialization.OptIn)>
  Friend MustInherit Class Request
    Inherits JsonExtensionObject

#Region "Public properties"

    <JsonProperty("context")>
    Public Property Context As Context
    ''' <summary>
    ''' Has no JsonProperty, so under opt-in serialization it stays out of the JSON body, as do Api
    ''' and Path.
    ''' </summary>
    Public MustOverride ReadOnly Property Service As WalletWebApiService
    ''' <summary>
    ''' Renaming a subclass changes the endpoint it calls, unless that subclass overrides this.
    ''' </summary>
    Public Overridable ReadOnly Property Api As String
      Get
        Return Me.GetType().Name
      End Get
    End Property
    Public ReadOnly Property Path As String
      Get
        Return Service.ToString() & ".svc/" & Api
      End Get
    End Property

#End Region

  End Class

End Namespace
