' Groups the string identifiers that place a caller: authority tag, caller, customer, licence,
' operator, site and tag, each mapped to a lowercase JSON key.
Imports Newtonsoft.Json

Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json
  <JsonObject(MemberSerialization.OptIn)>
  Friend Class Scope
    Inherits JsonExtensionObject

#Region "Public properties"

    <JsonProperty("authoritytag")>
    Public Property AuthorityTag As String
    <JsonProperty("caller")>
    Public Property Caller As String
    <JsonProperty("customer")>
    Public Property Customer As String
    <JsonProperty("licence")>
    Public Property Licence As String
    ''' <summary>
    ''' Brackets let the reserved word Operator serve as the property name, while the JSON key stays
    ''' "operator".
    ''' </summary>
    <JsonProperty("operator")>
    Public Property [Operator] As String
    <JsonProperty("site")>
    Public Property Site As String
    <JsonProperty("tag")>
    Public Property Tag As String

#End Region

  End Class
End Namespace
