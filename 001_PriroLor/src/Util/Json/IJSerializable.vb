Namespace Util.Json
    ''' <summary>
    ''' An object that writes itself to a string and reads itself back from one.
    ''' </summary>
    Public Interface IJSerializable
        Function Serialize() As String
        Function Deserialize(serializedString As String) As Boolean
    End Interface
End Namespace
