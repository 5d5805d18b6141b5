' Extension helpers for deep-copying objects, converting a DateTime to milliseconds and draining a
' stream. Two copy overloads round-trip the value through JSON with Newtonsoft. A third copies
' through the object's own Serialize and Deserialize methods. Every copy overload returns Nothing
' on failure.
Imports Newtonsoft.Json
Imports PriroLor.Util.Json

Namespace Util.Extensions
Public Module BaseTypesExtensions

#Region "Object"

	<System.Runtime.CompilerServices.Extension>
	Function DeepCopyBySerialization(Of T)(ByVal o As Object) As T
		Try
			Dim tp As Type = GetType(T)
			' The JSON round trip runs only when T carries JsonObjectAttribute, inherited or
			' direct, or is marked serializable. Otherwise execution falls through to Return
			' Nothing.
			If Attribute.IsDefined(tp, GetType(JsonObjectAttribute), True) OrElse tp.IsSerializable Then
				' PreserveReferencesHandling.All makes shared or cyclic references come back
				' shared in the copy. TypeNameHandling.Auto on both sides writes and reads type
				' names where the runtime type differs from the declared one, so derived types
				' survive.
				Return JsonConvert.DeserializeObject(Of T)(JsonConvert.SerializeObject(o, New JsonSerializerSettings() With {
																						.ReferenceLoopHandling = ReferenceLoopHandling.Serialize,
																						.PreserveReferencesHandling = PreserveReferencesHandling.All,
																						.TypeNameHandling = TypeNameHandling.Auto}), New JsonSerializerSettings() With {.TypeNameHandling = TypeNameHandling.Auto})
			End If
		Catch ex As Exception

		End Try
		' Exceptions are swallowed, so Nothing stands for both a failed copy and an unsupported
		' type.
		Return Nothing
	End Function


	<System.Runtime.CompilerServices.Extension>
	Function DeepCopyBySerialization(Of T)(ByVal o As T) As T
		Try
			Dim tp As Type = GetType(T)
			If Attribute.IsDefined(tp, GetType(JsonObjectAttribute), True) OrElse tp.IsSerializable Then
				Return JsonConvert.DeserializeObject(Of T)(JsonConvert.SerializeObject(o, New JsonSerializerSettings() With {
																						.ReferenceLoopHandling = ReferenceLoopHandling.Serialize,
																						.PreserveReferencesHandling = PreserveReferencesHandling.All,
																						.TypeNameHandling = TypeNameHandling.Auto}), New JsonSerializerSettings() With {.TypeNameHandling = TypeNameHandling.Auto})
			End If
		Catch ex As Exception

		End Try
		Return Nothing
	End Function

	<System.Runtime.CompilerServices.Extension>
	Function DeepCopyBySerialization(Of T As {IJSerializable, New})(ByVal o As IJSerializable) As T
		Try
			' T can differ from the runtime type of o. The copy holds whatever T.Deserialize
			' builds from o's serialized form.
			Dim r As New T()
			r.Deserialize(o.Serialize())
			Return r
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	''' <summary> Converte un DateTime in millisecondi dall'Epoch indicato (default DateTime.MinValue). Inoltre e' supportata la conversione solo da una variable tipo DateTime, non di tipo Nullable(Of DateTime).
	''' </summary>
	<System.Runtime.CompilerServices.Extension>
	Function ToTotalMillisecondSinceEpoch(ByVal d As DateTime, Optional ByVal epoch As DateTime? = Nothing) As Long
		If Not epoch.HasValue Then epoch = DateTime.MinValue
		' TotalMilliseconds is a Double and is rounded on the implicit conversion to Long, so 2.5
		' ms becomes 2.
		Return d.Subtract(epoch.Value).TotalMilliseconds
	End Function

#End Region

#Region "Stream"


	<System.Runtime.CompilerServices.Extension>
	Public Function ReadToBytesArray(ByVal stream As System.IO.Stream) As Byte()
		' (2 ^ 14) Or 1 evaluates to 16385, the buffer size in bytes.
		Const bufferSize As Integer = (2 ^ 14) Or 1
		Dim buffer As Byte() = New Byte(bufferSize - 1) {}
		Using memStream As New System.IO.MemoryStream()
			Dim bytesRead As Integer = stream.Read(buffer, 0, buffer.Length)

			' A read returning 0 marks the end of the stream. Partial reads are written with their
			' actual byte count.
			While bytesRead > 0
				memStream.Write(buffer, 0, bytesRead)
				bytesRead = stream.Read(buffer, 0, buffer.Length)
			End While
			Return memStream.ToArray()
		End Using
	End Function

	<System.Runtime.CompilerServices.Extension>
	Public Function ReadToString(ByVal stream As System.IO.Stream) As String
		' Disposing the reader also closes the caller's stream.
		Using reader As New System.IO.StreamReader(stream)
			Return reader.ReadToEnd
		End Using
	End Function

#End Region

End Module
End Namespace
