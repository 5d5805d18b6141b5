' Newtonsoft.Json data types for MemoBet replies. With MemberSerialization.OptIn only members
' marked JsonProperty or JsonExtensionData are read or written. Every class derives from
' JsonExtensionObject, so JSON properties without a mapped member land in ExtensionData instead of
' being dropped and are written back on serialization. Cart is the root shape; it nests a groups
' object for system details and a platformInfo object for player and site codes.
Imports Newtonsoft.Json

Namespace Communication.Protocol.Zalvonex.MemoBet.Json


    <JsonObject(MemberSerialization.OptIn)>
    Friend MustInherit Class JsonExtensionObject
        ''' <summary>
        ''' Starts as an empty dictionary, so it is never Nothing even when the JSON has no unmapped
        ''' properties.
        ''' </summary>
        <JsonExtensionData()>
        Public Property ExtensionData As System.Collections.Generic.IDictionary(Of String, Newtonsoft.Json.Linq.JToken) = New System.Collections.Generic.Dictionary(Of String, Newtonsoft.Json.Linq.JToken)()
    End Class


    ''' <summary>
    ''' Holds the "code" and "description" pair of an error reply; any further fields go to
    ''' ExtensionData.
    ''' </summary>
    <JsonObject(MemberSerialization.OptIn)>
    Friend Class MbError
        Inherits JsonExtensionObject
        <JsonProperty("code")>
        Public Property mbErrorCode As Integer

        <JsonProperty("description")>
        Public Property mbErrorDescription As String
    End Class


    <JsonObject(MemberSerialization.OptIn)>
    Friend Class Group
        Inherits JsonExtensionObject
        <JsonProperty("rows")>
        Public Property Rows As Integer
        <JsonProperty("amount")>
        Public Property Amount As Decimal
    End Class
    ''' <summary>
    ''' Wrapper whose only mapped member is the "groups" array; it stays Nothing when that key is
    ''' absent.
    ''' </summary>
    <JsonObject(MemberSerialization.OptIn)>
    Friend Class groups
        Inherits JsonExtensionObject
        <JsonProperty("groups")>
        Public Property Groups As List(Of Group)
    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Friend Class Cart
        Inherits JsonExtensionObject
        <JsonProperty("code")>
        Public Property mbCode As String
        <JsonProperty("parentCode")>
        Public Property ParentCode As String
        <JsonProperty("isSystem")>
        Public Property IsSystem As Boolean
        ''' <summary>
        ''' Nullable, so a missing or null "expiresOn" leaves Nothing instead of the default date.
        ''' </summary>
        <JsonProperty("expiresOn")>
        Public Property ExpiresOn As Date?
        <JsonProperty("amount")>
        Public Property Amount As Decimal
        <JsonProperty("bonus")>
        Public Property Bonus As Decimal
        <JsonProperty("winning")>
        Public Property Winning As Decimal
        <JsonProperty("winningBonus")>
        Public Property WinningBonus As Decimal
        <JsonProperty("note")>
        Public Property note As String
        ''' <summary>
        ''' Nested object; a missing "systemInfo" leaves Nothing, so check it before reading Groups.
        ''' </summary>
        <JsonProperty("systemInfo")>
        Public Property SystemInfo As groups
        <JsonProperty("platformInfo")>
        Public Property PlatformInfo As platformInfo
    End Class

    <JsonObject(MemberSerialization.OptIn)>
    Friend Class platformInfo
        Inherits JsonExtensionObject
        ''' <summary>
        ''' Account codes for the player, the parent account and the site; absent keys leave
        ''' Nothing.
        ''' </summary>
        <JsonProperty("playerInfoUsername")>
        Public Property PlayerInfoUsername As String
        <JsonProperty("customerCode")>
        Public Property CustomerCode As String
        <JsonProperty("fatherInfoUsername")>
        Public Property fatherInfoUsername As String
        <JsonProperty("siteCode")>
        Public Property siteCode As String

    End Class
End Namespace
