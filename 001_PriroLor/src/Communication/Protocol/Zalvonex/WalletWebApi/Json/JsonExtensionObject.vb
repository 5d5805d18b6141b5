' Base for the wallet JSON types. On reading, Newtonsoft.Json puts any key not bound to a declared
' property into ExtensionData, and on writing it outputs those entries again.
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json
  <JsonObject(MemberSerialization.OptIn)>
  Friend MustInherit Class JsonExtensionObject

#Region "Public properties"

    <JsonExtensionData>
    Public Overloads Property ExtensionData As IDictionary(Of String, JToken) = New Dictionary(Of String, JToken)()

#End Region

  End Class

End Namespace
