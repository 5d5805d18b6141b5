' Custom Json.NET converters and the types they rely on. DynamicPropertyNameConverter renames a
' property's JSON key according to the runtime type of its value, which is chosen from the
' JsonPropertyNameByTypeAttribute entries on that property. To do this it first serializes the
' value through ForcedObjectSerializer, whose ForcedObjectResolver drops type-level converters,
' and then edits the resulting JObject. XmlStringConverter reads strings that may arrive as
' objects carrying a "#text" member. ByteArrayConverter writes byte arrays as arrays of numbers
' instead of Json.NET's default base64 string.
Option Compare Text
Imports Newtonsoft.Json

Namespace Util.Json.Net

    ''' <summary>
    ''' Custom handling of property name base on the type of the object contained 
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    <System.AttributeUsage(AttributeTargets.Property, AllowMultiple:=True)>
    Public Class JsonPropertyNameByTypeAttribute
        Inherits Attribute

        Public Property PropertyName() As String
            Get
                Return _PropertyName
            End Get
            Set(ByVal value As String)
                _PropertyName = value
            End Set
        End Property
        Private _PropertyName As String
        Public Property ObjectType() As System.Type
            Get
                Return _ObjectType
            End Get
            Set(ByVal value As System.Type)
                _ObjectType = value
            End Set
        End Property
        Private _ObjectType As System.Type

        Public Sub New(propertyName As String, objectType As System.Type)
            Me.PropertyName = propertyName
            Me.ObjectType = objectType

        End Sub
    End Class

    ''' <summary>
    ''' CanConvert returns False, so a serializer never picks this converter from its converter
    ''' list. It takes effect only where attached explicitly, such as through a JsonConverter
    ''' attribute, which Json.NET applies without asking CanConvert.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class DynamicPropertyNameConverter
        Inherits JsonConverter


        Public Overrides Function CanConvert(objectType As System.Type) As Boolean
            Return False
        End Function

        Public Overrides Function ReadJson(reader As JsonReader, objectType As System.Type, existingValue As Object, serializer As JsonSerializer) As Object
            Throw New NotImplementedException
        End Function

        Public Overrides ReadOnly Property CanRead() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)

            ' The fresh ForcedObjectSerializer serializes the type with its converter cleared, so
            ' this converter is not invoked again for the same value. The outer serializer's
            ' settings and converters are not passed to it.
            Dim j As Newtonsoft.Json.Linq.JToken = Newtonsoft.Json.Linq.JToken.FromObject(value, New ForcedObjectSerializer) ' Avoid infinite loop in writing
            If j Is Nothing Then
                Exit Sub
            End If
            ' Arrays, primitives and null tokens are written unchanged, because only JSON objects
            ' have keys to rename.
            If j.Type <> Linq.JTokenType.Object Then
                j.WriteTo(writer)
                Exit Sub
            End If

            Dim obj As Linq.JObject = j

            ' Keys are matched by CLR property name, so a property renamed by another attribute
            ' such as JsonProperty is not found and keeps its serialized name. Properties holding
            ' null are skipped.
            For Each propInfo In value.GetType().GetProperties().Where(Function(ByVal p) p.CanRead)
                Dim propName As String = propInfo.Name
                Dim val As Object = propInfo.GetValue(value, Nothing)
                If val IsNot Nothing AndAlso obj.ContainsKey(propName) Then

                    Dim nameAttributes As JsonPropertyNameByTypeAttribute() = CType(propInfo.GetCustomAttributes(GetType(JsonPropertyNameByTypeAttribute), True), JsonPropertyNameByTypeAttribute())
                    If nameAttributes IsNot Nothing AndAlso nameAttributes.Any() Then

                        ' Only an exact runtime type matches, not a subclass, and the first
                        ' matching attribute wins. Example: with attributes ("text",
                        ' GetType(String)) and ("bytes", GetType(Byte())) on property Data holding
                        ' a Byte(), the key "Data" becomes "bytes".
                        Dim selAttrib = nameAttributes.FirstOrDefault(Function(a) val.GetType() Is a.ObjectType)
                        ' Under Option Compare Text this <> ignores case, so a target name that
                        ' differs only in case, such as "data" for "Data", causes no rename.
                        If selAttrib IsNot Nothing AndAlso selAttrib.PropertyName IsNot Nothing AndAlso propName <> selAttrib.PropertyName Then
                            ' replace propname in json 
                            Dim prop As Linq.JProperty = obj.Property(propName)
                            prop.Replace(New Linq.JProperty(selAttrib.PropertyName, prop.Value))
                        End If
                    End If
                End If
            Next
            obj.WriteTo(writer)

        End Sub

    End Class

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class ForcedObjectSerializer
        Inherits JsonSerializer

        Public Sub New()
            Me.ContractResolver = New ForcedObjectResolver
        End Sub

    End Class

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class ForcedObjectResolver
        Inherits Newtonsoft.Json.Serialization.DefaultContractResolver

        Public Overrides Function ResolveContract(type As System.Type) As Newtonsoft.Json.Serialization.JsonContract
            Dim contract As Newtonsoft.Json.Serialization.JsonContract = MyBase.ResolveContract(type)
            ' Clearing the contract's converter makes the type serialize with its default contract
            ' even if a converter is declared on it. This lets DynamicPropertyNameConverter call
            ' back into serialization without re-entering itself.
            contract.Converter = Nothing
            Return contract
        End Function

    End Class

    Public Class XmlStringConverter
        Inherits JsonConverter

        ''' <summary>
        ''' With writing disabled, strings are written by the serializer's normal handling and
        ''' WriteJson is not called.
        ''' </summary>
        Public Overrides ReadOnly Property CanWrite() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
            Throw New NotImplementedException
        End Sub

        Public Overrides Function CanConvert(objectType As System.Type) As Boolean
            Return objectType Is GetType(String)
        End Function

        Public Overrides Function ReadJson(reader As JsonReader, objectType As System.Type, existingValue As Object, serializer As JsonSerializer) As Object
            Dim token As Linq.JToken = Linq.JToken.Load(reader)
            Select Case token.Type
                Case Linq.JTokenType.Object
                    ' An object such as {"@lang":"en","#text":"Hi"} yields "Hi". An object without
                    ' "#text", including {}, yields an empty string.
                    If token.HasValues AndAlso token("#text") IsNot Nothing Then
                        Return token("#text").ToObject(Of String)()
                    End If
                    Return String.Empty
                Case Linq.JTokenType.String
                    Return token.ToObject(Of String)()
                Case Linq.JTokenType.Null
                    Return Nothing
                ' Numbers, booleans, arrays and other token types raise this exception, for
                ' example a bare value 5.
                Case Else
                    Throw New Exception(String.Format("Unexpected token parsing XmlString. Expected String or Object, got {0}.", token.Type))
            End Select
        End Function

    End Class

    ''' <summary>
    ''' Writes a byte array as a JSON array of numbers, and reads such an array back.
    ''' </summary>
    Public Class ByteArrayConverter
        Inherits JsonConverter

        Public Overrides Function CanConvert(objectType As System.Type) As Boolean
            Return objectType Is GetType(Byte())
        End Function

        Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
            writer.WriteStartArray()
            For Each b As Byte In CType(value, Byte())
                writer.WriteValue(b)
            Next
            writer.WriteEndArray()
        End Sub

        Public Overrides Function ReadJson(reader As JsonReader, objectType As System.Type, existingValue As Object, serializer As JsonSerializer) As Object
            If reader.TokenType = JsonToken.Null Then Return Nothing
            ' Any non-null token that is not an array, such as a base64 string, fails in
            ' JArray.Load. Each element goes through JToken's byte conversion, so an entry such as
            ' 256 fails to convert.
            Return Linq.JArray.Load(reader).Select(Function(t) CByte(t)).ToArray()
        End Function

    End Class

End Namespace
