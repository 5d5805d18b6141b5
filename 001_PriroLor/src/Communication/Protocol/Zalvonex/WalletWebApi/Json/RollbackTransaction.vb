' A transaction that differs from its base only by the preset description "Rollback".
Imports Newtonsoft.Json

Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json
  <JsonObject(MemberSerialization.OptIn)>
  Friend Class RollbackTransaction
    Inherits Transaction

#Region "Constructors"

    Public Sub New()
      MyBase.New()
      Description = "Rollback"
    End Sub

#End Region

  End Class

End Namespace
