' Maps the JSON returned by the memo-bet service onto Newtonsoft.Json data classes. A jsonMemobet
' holds one memo bet's error, cart, outcome list and expiry, and each outcome carries one event
' selection with its odd and handicap. MemoBetApi deserializes a JSON array of jsonMemobet and
' copies these fields into a JObj.
Imports Newtonsoft.Json
Imports PriroLor.Communication.Protocol.Zalvonex.Atapter.Json


Namespace Communication.Protocol.Zalvonex.MemoBet.Json

    ''' <summary>
    ''' With OptIn, only members marked with JsonProperty are read or written, and any other JSON
    ''' key is not bound to a property here.
    ''' </summary>
    <JsonObject(MemberSerialization.OptIn)>
    Friend Class outcome
        Inherits JsonExtensionObject


        <JsonProperty("alias")> _
        Public Property EventAlias As String

        <JsonProperty("schedule")> _
        Public Property Schedule As UInt32

        <JsonProperty("event")> _
        Public Property EventCode As UInt32

        <JsonProperty("eventDescription")> _
        Public Property EventDescription As String

        ''' <summary>
        ''' Nullable, so a missing or null date stays Nothing instead of becoming DateTime.MinValue.
        ''' </summary>
        <JsonProperty("eventDate")> _
        Public Property EventDate As DateTime?


        ''' <summary>
        ''' A missing key leaves this UInt32 at 0, while an explicit JSON null cannot be stored in
        ''' it and makes deserialization fail.
        ''' </summary>
        <JsonProperty("liveMinutes")> _
        Public Property LiveMinutes As UInt32

        <JsonProperty("authorityBet")> _
        Public Property AuthorityBet As UInt32

        <JsonProperty("authorityBetDescription")> _
        Public Property AuthorityBetDescription As String

        <JsonProperty("authorityOutcome")> _
        Public Property AuthorityOutcome As String

        <JsonProperty("outcomeName")> _
        Public Property OutComeName As String

        ''' <summary>
        ''' Held as Decimal rather than floating point, so a parsed value such as 1.85 keeps exactly
        ''' those digits.
        ''' </summary>
        <JsonProperty("odd")> _
        Public Property Odd As Decimal

        <JsonProperty("handicap")> _
        Public Property Handicap As Decimal

        <JsonProperty("extraInfo")> _
        Public Property extraInfo As String

        <JsonProperty("isFixed")> _
        Public Property isFixed As Boolean

        <JsonProperty("isExpiredOutcome")> _
        Public Property isExpiredOutcome As Boolean

    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Friend Class jsonMemobet
        Inherits JsonExtensionObject

        <JsonProperty("error")> _
        Public Property mbError As MbError

        <JsonProperty("cart")> _
        Public Property Cart As Cart


        <JsonProperty("outcomes")> _
        Public Property OutComes As List(Of outcome)

        <JsonProperty("expireson")> _
        Public Property ExpiresOn As DateTime?

    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Friend Class jsonlistMemobet
        Inherits JsonExtensionObject

        Public Property LMemoBet As New List(Of jsonMemobet)

    End Class

End Namespace
