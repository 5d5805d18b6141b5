' Models a fault body received as JSON. XmlRoot wraps XmlFault, which holds a Code with an
' optional SubCode, a Reason text and a Detail. Opt-in binding means only members marked
' JsonProperty are read, and string members go through XmlStringConverter. Detail maps no members
' of its own. After deserialization it turns its first unmapped entry into one of the Faults
' classes, chosen by the entry's name, so callers read Detail.FaultType and Detail.Fault.
Imports Newtonsoft.Json
Imports System.Runtime.Serialization
Imports PriroLor.Util.Json.Net

Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json
    <JsonObject(MemberSerialization.OptIn)>
    Friend Class XmlFault
        Inherits JsonExtensionObject

        <JsonProperty("Code")>
        Public Property Code As Code

        <JsonProperty("Reason")>
        Public Property Reason As Reason

        <JsonProperty("Detail")>
        Public Property Detail As Detail

    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Friend Class XmlRoot
        Inherits JsonExtensionObject

        <JsonProperty("Fault")>
        Public Property Fault As XmlFault

    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Friend Class Code
        Inherits JsonExtensionObject

        <JsonProperty("Value")>
        <JsonConverter(GetType(XmlStringConverter))>
        Public Property Value As String

        <JsonProperty("Subcode")>
        Public Property SubCode As SubCode

    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Friend Class Reason
        Inherits JsonExtensionObject

        ''' <summary>
        ''' Text starts empty, so a Reason whose JSON lacks Text is not left as Nothing.
        ''' </summary>
        Sub New()
            Text = ""
        End Sub

        <JsonProperty("Text")>
        <JsonConverter(GetType(XmlStringConverter))>
        Public Property Text As String

    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Friend Class SubCode
        Inherits JsonExtensionObject

        <JsonProperty("Value")>
        <JsonConverter(GetType(XmlStringConverter))>
        Public Property Value As String

    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Friend Class Detail
        Inherits JsonExtensionObject

        Sub New()
            FaultType = Nothing
            Fault = Nothing
        End Sub

        ''' <summary>
        ''' These two have no JsonProperty, so under opt-in binding only OnDeserialized fills them.
        ''' </summary>
        Public Property FaultType As String
        Public Property Fault As Faults.Fault


        <OnDeserialized>
        Private Sub OnDeserialized(ByVal context As StreamingContext)
            If ExtensionData.Any() Then
                Try
                    ' Only the first entry is used; any further entries stay in ExtensionData.
                    Dim extensionEntry = ExtensionData.First()
                    ' The type name is this namespace plus the key, with ignoreCase True. For
                    ' example, key "invalidargument" resolves to Faults.InvalidArgument. An
                    ' unknown key throws because throwOnError is True.
                    Fault = CType(extensionEntry.Value.ToObject(Type.GetType(GetType(Zalvonex.WalletWebApi.Json.Faults.Fault).Namespace + "." + extensionEntry.Key, True, True)), Faults.Fault)
                    ' FaultType is set only after the conversion succeeds, so when resolution or
                    ' conversion throws, the catch leaves both properties as Nothing.
                    FaultType = extensionEntry.Key
                Catch ex As Exception

                End Try
            End If
        End Sub

    End Class

End Namespace

Namespace Communication.Protocol.Zalvonex.WalletWebApi.Json.Faults
    ''' <summary>
    ''' Detail casts whatever type it resolves to this class. A new fault kind must inherit it and
    ''' live in this namespace for its key to resolve.
    ''' </summary>
    <JsonObject(MemberSerialization.OptIn)>
    Friend Class Fault
        Inherits JsonExtensionObject

        <JsonProperty("ErrorCode")>
        <JsonConverter(GetType(XmlStringConverter))>
        Public Property ErrorCode As String

        <JsonProperty("ErrorDescription")>
        <JsonConverter(GetType(XmlStringConverter))>
        Public Property ErrorDescription As String

        <JsonProperty("Id")>
        Public Property Id As Guid

    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Friend Class AuthorizationDenied
        Inherits Fault
    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Friend Class InternalError
        Inherits Fault
    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Friend Class InvalidArgument
        Inherits Fault

        ''' <summary>
        ''' ErrorCodes starts as an empty list, so a fault without that member never gives Nothing.
        ''' </summary>
        Sub New()
            ErrorCodes = New List(Of String)
        End Sub

        <JsonProperty("ErrorCodes")>
        Public Property ErrorCodes As List(Of String)

        <JsonProperty("ParameterName")>
        <JsonConverter(GetType(XmlStringConverter))>
        Public Property ParameterName As String

    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Friend Class InvalidBalance
        Inherits Fault

    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Friend Class InvalidOperation
        Inherits Fault

    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Friend Class ItemNotFound
        Inherits Fault

    End Class

End Namespace
