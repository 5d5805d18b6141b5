' A transaction that differs from its base only by the preset description "Reserve".
Imports Newtonsoft.Json

Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json
  <JsonObject(MemberSerialization.OptIn)>
  Friend Class ReserveTransaction
    Inherits Transaction

#Region "Constructors"

    Public Sub New()
      MyBase.New()
      Description = "Reserve"
    End Sub

#End Region

  End Class
End Namespace
