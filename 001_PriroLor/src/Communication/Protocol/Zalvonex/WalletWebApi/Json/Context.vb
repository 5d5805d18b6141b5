' Describes who is calling and from where: a scope, an authorization key, an IP address and a
' context type.
Imports Newtonsoft.Json

Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json
  <JsonObject(MemberSerialization.OptIn)>
  Friend Class Context
    Inherits JsonExtensionObject

#Region "Public properties"

    ''' <summary>
    ''' Created with the object, so the scope is already there before a caller fills it in.
    ''' </summary>
    <JsonProperty("scope")>
    Public Property Scope As New Scope
    <JsonProperty("authorizationkey")>
    Public Property AuthorizationKey As String
    <JsonProperty("ipaddress")>
    Public Property IpAddress As String
    ''' <summary>
    ''' Defaults to Terrestrial unless the caller or incoming JSON sets it.
    ''' </summary>
    <JsonProperty("type")>
    Public Property [Type] As ContextType = ContextType.Terrestrial

#End Region

  End Class
End Namespace
