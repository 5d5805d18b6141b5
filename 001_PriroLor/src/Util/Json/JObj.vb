Option Compare Text
Imports PriroLor.Util.Misc
Imports PriroLor.Util.Extensions
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

Namespace Util.Json
''' <summary>
''' Oggetto JSON<br/>
''' L'utilizzo di questa classe è abilitata. Modificarla solo se sai cosa fai
''' </summary>
''' <remarks></remarks>
<ComClass(JObj.ClassId, JObj.InterfaceId, JObj.EventsId),
 JsonObject(MemberSerialization.OptIn)>
Public Class JObj
	Implements Misc.ILegacyEnumerable(Of JObj)
	Implements IJSerializable

	Public Const ClassId As String = "b0d118e7-3b0f-4123-9e26-a49985e19b2b"
	Public Const InterfaceId As String = "49270853-5aa1-4508-9b5f-6d131cf64360"
	Public Const EventsId As String = "b0fee29c-387a-4c94-85a6-9927c796b0f4"

	Public Enum JsonDeserializeStrategy As Byte
		LoadObject = 0
		MergeOverride = 1
		MergePreserve = 2
	End Enum

	Public Interface IJObjExecutor
		Function Exec(jObj As JObj) As JObj
	End Interface

	Public Interface IJObjItemsSelector
		Function SelectItem(key As String, value As JObj) As Boolean
	End Interface

	<JsonProperty("Valore", NullValueHandling:=NullValueHandling.Ignore)>
	Protected valueObj As Object

	<JsonProperty("Proprietà")>
	Protected items As Dictionary(Of String, JObj)

	Private viewed As Boolean = False

	'Costruttori
	Public Sub New()
		Me.New(Nothing)
	End Sub

	''' <summary>
	''' Crea un oggetto JSON
	''' </summary>
	''' <param name="value">
	''' Valore da assegnare al nuovo oggetto
	''' </param>
	''' <remarks></remarks>
	Public Sub New(value As Object)
		Advance.Authentication.PrireLia.IsAuthorized(ClassId)
		[Set](value)
		items = New Dictionary(Of String, JObj)()
	End Sub

	''' <summary>
	''' Indica se ci sono dati salvati nell'oggetto
	''' </summary>
	''' <value></value>
	''' <returns>
	''' </returns>
	''' <remarks></remarks>
	Public ReadOnly Property Exist As Boolean
		Get
			Return HasValue OrElse Length > 0
		End Get
	End Property

	''' <summary>
	''' Rimuove tutto il contenuto dell'oggetto
	''' </summary>
	''' <remarks></remarks>
	Public Sub Delete()
		valueObj = Nothing
		items.Clear()
	End Sub

	''' <summary>
	''' Restituisce una copia dell'oggetto corrente
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function Clone() As JObj
		Return Me.DeepCopyBySerialization(Of JObj)()
	End Function

	''' <summary>
	''' Assegna un valore all'oggetto
	''' </summary>
	''' <param name="value"></param>
	''' <remarks></remarks>
	Public Sub [Set](value As Object)
		valueObj = value
	End Sub

	''' <summary>
	''' Restituisce il valore corrente dell'oggetto
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property Value As Object
		Get
			Return valueObj
		End Get
	End Property

	''' <summary>
	''' Restituisce se c'è un valore presente nell'oggetto
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property HasValue As Boolean
		Get
			Return valueObj IsNot Nothing
		End Get
	End Property

	''' <summary>
	''' Imposta o restituisce un elemento dell'oggetto
	''' </summary>
	''' <param name="key">
	''' Il nome dell'elemento
	''' </param>
	''' <returns></returns>
	''' <remarks></remarks>
	Default Public Property Item(key As String) As JObj
		Get
			If CheckAndAddKey(key) Then
				Return items(key)
			End If
			Return Nothing
		End Get
		Set(value As JObj)
			If CheckAndAddKey(key) Then
				If value Is Nothing Then
					items(key) = New JObj()
				Else
					items(key) = value
				End If
			End If
		End Set
	End Property

	Protected Function CheckAndAddKey(key As String) As Boolean
		If key IsNot Nothing AndAlso key <> "" Then
			If Not items.ContainsKey(key) Then
				items.Add(key, New JObj())
			End If
			Return True
		End If
		Return False
	End Function

	''' <summary>
	''' Restituisce se c'è un elemento salvato nell'oggettoValue
	''' </summary>
	''' <param name="key">
	''' Chiave da usare nella ricerca
	''' </param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function ContainsKey(key As String) As Boolean
		Return key IsNot Nothing AndAlso key <> "" AndAlso items.ContainsKey(key) AndAlso items(key).Exist
	End Function


	Public Function GetElementAt(index As Integer) As JObj
		If index >= 0 AndAlso index < Length Then
			Dim i As Integer = -1
			' ReSharper disable LoopCanBeConvertedToQuery
			' ReSharper disable once NotResolvedInText
			For Each o In items
				If o.Value.Exist Then
					i += 1
					If i = index Then Return o.Value
				End If
			Next
			' ReSharper restore LoopCanBeConvertedToQuery
		End If
		Return Nothing
	End Function

	Public Function GetKeyAt(index As Integer) As String
		If index >= 0 AndAlso index < Length Then
			Dim i As Integer = -1
			' ReSharper disable LoopCanBeConvertedToQuery
			' ReSharper disable once NotResolvedInText
			For Each o In items
				If o.Value.Exist Then
					i += 1
					If i = index Then Return o.Key
				End If
			Next
			' ReSharper restore LoopCanBeConvertedToQuery
		End If
		Return Nothing
	End Function

	Public ReadOnly Property Length As Integer
		Get
			' ReSharper disable once PossibleNullReferenceException
			Return items.Values.Where(Function(o) o.HasCircularChild(o) OrElse o.Exist).Count()
		End Get
	End Property

	Protected Function HasCircularChild(instance As JObj, Optional level As Integer = 0, Optional visited As HashSet(Of JObj) = Nothing) As Boolean
		If level > 0 AndAlso Object.ReferenceEquals(Me, instance) Then Return True
		' Un nodo già visitato chiude un ciclo che non passa per instance
		If visited Is Nothing Then visited = New HashSet(Of JObj)
		If Not visited.Add(Me) Then Return False
		For Each o In items.Values
			If o.HasCircularChild(instance, level + 1, visited) Then Return True
		Next
		Return False
	End Function

	<ComVisible(False)>
	Public Function GetEnumerator() As IEnumerator(Of JObj) Implements IEnumerable(Of JObj).GetEnumerator
		Return items.Values.GetEnumerator()
	End Function

	Public Overloads Function GetEnumerator1() As Collections.IEnumerator Implements IEnumerable.GetEnumerator
		Return GetEnumerator()
	End Function

	Public Function GetLegacyEnumerator() As JObj() Implements ILegacyEnumerable(Of JObj).GetLegacyEnumerator
		Return items.Values.ToArray()
	End Function


	Public Function Exec(executor As IJObjExecutor) As JObj
		If executor Is Nothing Then Return Nothing
		Return Exec(AddressOf executor.Exec)
	End Function

	<ComVisible(False)>
	Public Function Exec(executor As Func(Of JObj, JObj)) As JObj
		If executor Is Nothing Then Return Nothing
		Return executor(Me)
	End Function

	Public Function Filter(itemsSelector As IJObjItemsSelector, Optional recursive As Boolean = False) As JObj
		If itemsSelector Is Nothing Then Return Nothing
		Return Filter(AddressOf itemsSelector.SelectItem, recursive)
	End Function

	<ComVisible(False)>
	Public Function Filter(itemsSelector As Func(Of String, JObj, Boolean), Optional recursive As Boolean = False) As JObj
		If itemsSelector Is Nothing Then Return Nothing
		Dim result As New JObj()
		result.Set(Me.Value)
		For Each keyval In items
			If keyval.Value.Exist AndAlso itemsSelector(keyval.Key, keyval.Value) Then
				If recursive Then
					result(keyval.Key) = keyval.Value.Filter(itemsSelector, recursive)
				Else
					result(keyval.Key) = keyval.Value
				End If
			End If
		Next
		Return result
	End Function

	''' <summary>
	''' Serializza tutto il contenuto dell'oggetto in formato JSON.<br/>
	''' Il risultato è direttamente utilizzabile per memorizzare l'oggetto in un database o in un file.<br/>
	''' Per caricare il contenuto usare <see cref="Deserialize">Deserialize</see>
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>

	Public Function Serialize() As String Implements IJSerializable.Serialize
		Return Serialize(Nothing, False)
	End Function

	''' <summary>
	''' Serializza tutto il contenuto dell'oggetto in formato JSON.<br/>
	''' Il risultato è direttamente utilizzabile per memorizzare l'oggetto in un database o in un file.<br/>
	''' Per caricare il contenuto usare <see cref="Deserialize">Deserialize</see>
	''' </summary>
	''' <param name="encryptKey">
	''' Chiave di crittografia
	''' </param>
	''' <returns></returns>
	''' <remarks>
	''' N.B. Usare la stessa chiave di crittografia durante la serializzazione e la deserializzazione.
	''' </remarks>
	Public Function Serialize(encryptKey As String) As String
		Return Serialize(encryptKey, False)
	End Function

	''' <summary>
	''' Serializza tutto il contenuto dell'oggetto in formato JSON.<br/>
	''' Se serve memorizzare il risutato in un database o in un file, è preferibile usare <see cref="Serialize">Serialize</see>
	''' </summary>
	''' <param name="humanReadable">
	''' Indica se l'output JSON dovrà essere <see cref="humanReadable">human-readable</see>
	''' </param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function Serialize(humanReadable As Boolean) As String
		Return Serialize(Nothing, humanReadable)
	End Function

	''' <summary>
	''' Serializza tutto il contenuto dell'oggetto in formato JSON.<br/>
	''' Se serve memorizzare il risutato in un database o in un file, è preferibile usare <see cref="Serialize">Serialize()</see>
	''' come semplice <see cref="Serialize">Serialize(encryptKey)</see>
	''' </summary>
	''' <param name="encryptKey">
	''' Chiave di crittografia. Se valorizzata, l'output non sarà <see cref="humanReadable">human-readable</see>
	''' </param>
	''' <param name="humanReadable">
	''' Indica se l'output JSON dovrà essere <see cref="humanReadable">human-readable</see>
	''' </param>
	''' <returns></returns>
	''' <remarks>
	''' N.B. Usare la stessa chiave di crittografia durante la serializzazione e la deserializzazione.
	''' </remarks>
	Public Function Serialize(encryptKey As String, humanReadable As Boolean) As String
		Dim aes As Security.AesShaEncrypter = Nothing
		If encryptKey IsNot Nothing AndAlso encryptKey <> "" Then aes = New Security.AesShaEncrypter(encryptKey)
		Try
			'Serializzazione ottimizzata eliminando sovraccarichi inutili all'output "human-readable" (DEBUG)
			Dim humanMode As Boolean = If(aes IsNot Nothing, False, humanReadable) '... encrypted dovrà essere false
			Dim settings As New JsonSerializerSettings With {
				.ReferenceLoopHandling = If(humanMode, ReferenceLoopHandling.Ignore, ReferenceLoopHandling.Serialize),
				.Formatting = If(humanMode, Formatting.Indented, Formatting.None),
				.TypeNameHandling = If(humanMode, TypeNameHandling.None, TypeNameHandling.Auto),
				.ContractResolver = New JObjContractResolver(humanMode)
			}
			settings.Converters.Add(New JObjDictionaryConverter())
			Dim str As String = JsonConvert.SerializeObject(Me, settings)
			If aes IsNot Nothing Then
				' ReSharper disable once AssignNullToNotNullAttribute
				Return aes.Encrypt(str)
			End If
			Return str
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Salva su file JSON tutto il contenuto dell'oggetto
	''' </summary>
	''' <param name="file">
	''' Nome completo del file
	''' </param>
	''' <param name="encryptKey">
	''' Chiave di crittografia
	''' </param>
	''' <param name="humanReadable">
	''' Indica se l'output JSON dovrà essere <see cref="humanReadable">human-readable</see>
	''' </param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function SaveToFile(file As String, Optional encryptKey As String = Nothing, Optional humanReadable As Boolean = False) As Boolean
		If file Is Nothing Then Return False
		Try
			Dim fileContent As String = Serialize(encryptKey, humanReadable)
			If fileContent IsNot Nothing Then
				My.Computer.FileSystem.WriteAllText(file, fileContent, False)
				Return True
			End If
			Return False
		Catch ex As Exception
			Return False
		End Try
	End Function

	Protected Function LoadObject(source As JObj, strategy As JsonDeserializeStrategy) As Boolean
		If source Is Nothing Then Return False
		If source.viewed Then Return True
		source.viewed = True
		Select Case strategy
			Case JsonDeserializeStrategy.LoadObject
				Me.Set(source.Value)
				items = source.items

			Case JsonDeserializeStrategy.MergeOverride
				If source.HasValue Then Me.Set(source.Value)
				For Each keyval In source.items
					If items.ContainsKey(keyval.Key) Then
						items(keyval.Key).LoadObject(keyval.Value, strategy)
					Else
						items.Add(keyval.Key, keyval.Value)
					End If
				Next

			Case JsonDeserializeStrategy.MergePreserve
				If source.HasValue AndAlso Not HasValue Then Me.Set(source.Value)
				For Each keyval In source.items
					If items.ContainsKey(keyval.Key) Then
						items(keyval.Key).LoadObject(keyval.Value, strategy)
					Else
						items.Add(keyval.Key, keyval.Value)
					End If
				Next
			Case Else
				Return False
		End Select
		Return True
	End Function


	Public Function Deserialize(serializedString As String) As Boolean Implements IJSerializable.Deserialize
		Return Deserialize(serializedString, Nothing, JsonDeserializeStrategy.LoadObject)
	End Function


	Public Function Deserialize(serializedString As String, encryptKey As String) As Boolean
		Return Deserialize(serializedString, encryptKey, JsonDeserializeStrategy.LoadObject)
	End Function

	Public Function Deserialize(serializedString As String, strategy As JsonDeserializeStrategy) As Boolean
		Return Deserialize(serializedString, Nothing, strategy)
	End Function

	Public Function Deserialize(serializedString As String, encryptKey As String, strategy As JsonDeserializeStrategy) As Boolean
		If serializedString Is Nothing Then Return False
		Dim aes As Security.AesShaEncrypter = Nothing
		If encryptKey IsNot Nothing AndAlso encryptKey <> "" Then
			aes = New Security.AesShaEncrypter(encryptKey)
		End If
		Try
			If aes IsNot Nothing Then serializedString = aes.Decrypt(serializedString)
			Return LoadObject(JsonConvert.DeserializeObject(Of JObj)(serializedString, New JsonSerializerSettings() With
					{
						.TypeNameHandling = TypeNameHandling.Auto,
						.SerializationBinder = New JObjSerializationBinder()
					}), strategy)
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Carica i dati da file salvato in formato JSON
	''' </summary>
	''' <param name="file">
	''' Nome completo del file
	''' </param>
	''' <param name="encryptKey">
	''' Chiave di crittografia
	''' </param>
	''' <param name="strategy">
	''' Strategia di caricamento
	''' </param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function LoadFromFile(file As String, Optional encryptKey As String = Nothing, Optional strategy As JsonDeserializeStrategy = JsonDeserializeStrategy.LoadObject) As Boolean
		If file Is Nothing Then Return False
		Try
			If Not My.Computer.FileSystem.FileExists(file) Then Return False
			Dim fileContent As String = My.Computer.FileSystem.ReadAllText(file)
			If fileContent IsNot Nothing Then
				Return Deserialize(fileContent, encryptKey, strategy)
			End If
			Return False
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Converte una stringa XML in JObj
	''' </summary>
	''' <param name="xml">
	''' Dati XML da leggere e convertire
	''' </param>
	''' <returns></returns>
	''' <remarks></remarks>
	<ComVisible(False)>
	Public Shared Function FromXml(xml As String) As JObj
		Dim xDoc As Xml.XmlDocument
		Try
			xDoc = New Xml.XmlDocument
			xDoc.LoadXml(xml)
		Catch ex As Exception
			Return Nothing
		End Try
		Return FromXml(xDoc)
	End Function

	''' <summary>
	''' Converte un Xmlocument in JObj
	''' </summary>
	''' <param name="xmlDocument">
	''' Xmlocument da convertire
	''' </param>
	''' <returns></returns>
	''' <remarks></remarks>
	<ComVisible(False)>
	Public Shared Function FromXml(xmlDocument As Xml.XmlDocument) As JObj
		If xmlDocument Is Nothing Then Return Nothing
		Dim jNode As JObj = New JObj
		SetXmlNode(jNode, xmlDocument)
		Return jNode
	End Function

	Private Shared Sub SetXmlNode(jNode As JObj, xNode As Xml.XmlNode)
		If xNode.Attributes IsNot Nothing Then
			For Each xAttr As Xml.XmlAttribute In xNode.Attributes
				If xAttr IsNot Nothing Then jNode("$" & xAttr.Name).Set(xAttr.Value)
			Next
		End If
		If xNode.HasChildNodes = False OrElse xNode.GetType() Is GetType(Xml.XmlText) Then
			jNode.Set(xNode.Value)
			Exit Sub
		ElseIf xNode.ChildNodes.Count = 1 AndAlso xNode.FirstChild.GetType() Is GetType(Xml.XmlText) Then
			jNode.Set(xNode.FirstChild.Value)
			Exit Sub
		End If
		For Each xChildNode As Xml.XmlNode In xNode.ChildNodes
			If xChildNode IsNot Nothing Then
				Dim jChildNode As JObj = jNode(If(xChildNode.GetType() Is GetType(Xml.XmlDeclaration), "?xml", xChildNode.Name))
				If jChildNode.Exist Then
					If jChildNode(0).Exist = False Then
						jNode(xChildNode.Name) = New JObj
						jNode(xChildNode.Name)(0) = jChildNode
						jChildNode = jNode(xChildNode.Name)(1)
					Else
						jChildNode = jChildNode(jChildNode.Length)
					End If
				End If
				SetXmlNode(jChildNode, xChildNode)
			End If
		Next
	End Sub



	'Classi di supporto
	Protected Class JObjContractResolver
		Inherits DefaultContractResolver

		Private human As Boolean

		Public Sub New(human As Boolean)
			Me.human = human
		End Sub

		Protected Overrides Function CreateObjectContract(objectType As Type) As JsonObjectContract
			Dim contract As JsonObjectContract = MyBase.CreateObjectContract(objectType)

			' Serialization optimization by excluding [IsReference = true]
			If contract.UnderlyingType Is GetType(JObj) AndAlso Not human Then contract.IsReference = True
			Return contract
		End Function

		Protected Overrides Function CreateProperty(member As System.Reflection.MemberInfo, memberSerialization As MemberSerialization) As JsonProperty
			Dim prop As JsonProperty = MyBase.CreateProperty(member, memberSerialization)
			' Serialization optimization by excluding empty child list
			If prop.DeclaringType Is GetType(JObj) AndAlso prop.PropertyName = "Proprietà" Then
				prop.ShouldSerialize = Function(o) (CType(o, JObj)).Length > 0
			End If
			Return prop
		End Function
	End Class

	''' <summary>
	''' Ammette nei $type letti solo i tipi che un valore JSON scritto da Serialize può avere:
	''' primitivi, stringhe, date, Guid, enum, JObj, e array, List o Dictionary di questi.
	''' </summary>
	Protected Class JObjSerializationBinder
		Inherits DefaultSerializationBinder

		Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
			Dim t As Type = MyBase.BindToType(assemblyName, typeName)
			If Not IsPlainType(t) Then Throw New JsonSerializationException("Tipo non ammesso: " & typeName)
			Return t
		End Function

		Private Shared Function IsPlainType(t As Type) As Boolean
			If t.IsArray Then Return IsPlainType(t.GetElementType())
			If t.IsGenericType Then
				Dim d As Type = t.GetGenericTypeDefinition()
				Return (d Is GetType(List(Of )) OrElse d Is GetType(Dictionary(Of ,)) OrElse d Is GetType(Nullable(Of ))) AndAlso t.GetGenericArguments().All(AddressOf IsPlainType)
			End If
			Return t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(Object) OrElse t Is GetType(String) OrElse t Is GetType(Decimal) OrElse
				t Is GetType(DateTime) OrElse t Is GetType(DateTimeOffset) OrElse t Is GetType(TimeSpan) OrElse t Is GetType(Guid) OrElse GetType(JObj).IsAssignableFrom(t)
		End Function
	End Class

	Protected Class JObjDictionaryConverter
		Inherits JsonConverter

		Public Overrides Function CanConvert(objectType As Type) As Boolean
			Return objectType Is GetType(Dictionary(Of String, JObj))
		End Function

		Public Overrides ReadOnly Property CanRead As Boolean
			Get
				Return False
			End Get
		End Property

		Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
			Return New NotImplementedException()
		End Function

		Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
			Dim d As Dictionary(Of String, JObj) = DirectCast(value, Dictionary(Of String, JObj))
			writer.WriteStartObject()
			If d IsNot Nothing Then
				For Each o In d
					If o.Value.Exist Then
						writer.WritePropertyName(o.Key)
						serializer.Serialize(writer, o.Value)
					End If
				Next
			End If
			writer.WriteEndObject()
		End Sub
	End Class
End Class
End Namespace
