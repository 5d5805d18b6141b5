' Base for the reserve, commit and rollback messages. It adds competence and operation dates,
' description, detail, entity code and type, game mode, operation code and service id to the
' inherited amount and client transaction id.
Imports Newtonsoft.Json


Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json
  <JsonObject(MemberSerialization.OptIn)>
  Friend Class Transaction
    Inherits BaseTransaction

#Region "Constructors"

    ''' <summary>
    ''' Sets defaults before a subclass constructor assigns Description: empty operation code and
    ''' detail, Unknown game mode and service, and Voucher as the entity type.
    ''' </summary>
    Public Sub New()
      OperationCode = ""
      Detail = ""
      GameMode = GameMode.Unknown
      ServiceId = ServiceType.Unknown
      EntityType = EntityType.Voucher
    End Sub

#End Region

#Region "Public properties"

    ''' <summary>
    ''' Not nullable, so an unset date is written as DateTime.MinValue, not omitted.
    ''' </summary>
    <JsonProperty("competencedate")>
    Public Property CompetenceDate As Date
    <JsonProperty("description")>
    Public Property Description As String
    <JsonProperty("detail")>
    Public Property Detail As String
    <JsonProperty("entitycode")>
    Public Property EntityCode As String
    <JsonProperty("entitytype")>
    Public Property EntityType As EntityType
    <JsonProperty("gamemode")>
    Public Property GameMode As GameMode
    <JsonProperty("operationcode")>
    Public Property OperationCode As String
    <JsonProperty("operationdate")>
    Public Property OperationDate As Date
    <JsonProperty("serviceid")>
    Public Property ServiceId As ServiceType

#End Region

  End Class
End Namespace
