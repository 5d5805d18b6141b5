Imports Newtonsoft.Json
Imports PriroLor.Util.Extensions
Imports PriroLor.Util.Json

''' <summary>
''' JsonObject lets DeepCopyBySerialization copy this type; CoreCopyPlain has neither this attribute
''' nor Serializable, and its copy is Nothing.
''' </summary>
<JsonObject>
Public Class CoreCopyNode
    Public Property Name As String
    Public Property Left As CoreCopyNode
    Public Property Right As CoreCopyNode
End Class

Public Class CoreCopyLeaf
    Inherits CoreCopyNode
    Public Property Weight As Integer
End Class

Public Class CoreCopyPlain
    Public Property Name As String
End Class

Public Class CoreCopySelf
    Implements IJSerializable
    Public Text As String
    ''' <summary>
    ''' Upper-casing here shows that the copy passed through these methods: "abc" comes back as
    ''' "ABC".
    ''' </summary>
    Public Function Serialize() As String Implements IJSerializable.Serialize
        Return Text.ToUpper()
    End Function
    Public Function Deserialize(s As String) As Boolean Implements IJSerializable.Deserialize
        Text = s
        Return True
    End Function
End Class

Public Class CoreBaseTypesExtensionsTests
    Public Sub New()
        Gate.Open()
    End Sub

    <Fact>
    Public Sub DeepCopyKeepsSharedReferencesAndDerivedTypes()
        Dim shared1 As New CoreCopyLeaf With {.Name = "leaf", .Weight = 3}
        Dim root As New CoreCopyNode With {.Name = "root", .Left = shared1, .Right = shared1}
        ' The copy is a new graph in which both sides again point to one object, as in the source,
        ' instead of to two separate copies of the leaf.
        Dim copy = root.DeepCopyBySerialization(Of CoreCopyNode)()
        Assert.NotSame(root, copy)
        Assert.NotSame(shared1, copy.Left)
        Assert.Same(copy.Left, copy.Right)
        ' The leaf comes back as CoreCopyLeaf with its Weight, not as the declared base type.
        Assert.Equal(3, Assert.IsType(Of CoreCopyLeaf)(copy.Left).Weight)
        ' The Object overload produces the same graph.
        Dim viaObject = BaseTypesExtensions.DeepCopyBySerialization(Of CoreCopyNode)(CObj(root))
        Assert.Equal("leaf", viaObject.Right.Name)
    End Sub

    <Fact>
    Public Sub DeepCopyOfATypeWithoutJsonObjectOrSerializableIsNothing()
        Assert.Null((New CoreCopyPlain With {.Name = "x"}).DeepCopyBySerialization(Of CoreCopyPlain)())
    End Sub

    <Fact>
    Public Sub DeepCopyOfAnIJSerializableGoesThroughItsOwnMethods()
        Dim src As IJSerializable = New CoreCopySelf With {.Text = "abc"}
        Assert.Equal("ABC", src.DeepCopyBySerialization(Of CoreCopySelf)().Text)
        ' A null source gives Nothing.
        Assert.Null(CType(Nothing, IJSerializable).DeepCopyBySerialization(Of CoreCopySelf)())
    End Sub

    <Fact>
    Public Sub MillisecondsSinceTheEpochAreRounded()
        Dim epoch As New DateTime(1970, 1, 1)
        Assert.Equal(2500L, epoch.AddMilliseconds(2500).ToTotalMillisecondSinceEpoch(epoch))
        ' 6000 ticks are 0.6 ms, which rounds up to 1 instead of being truncated to 0.
        Assert.Equal(1L, epoch.AddTicks(6000).ToTotalMillisecondSinceEpoch(epoch))
        ' Without an epoch argument the count starts at DateTime(1, 1, 1): one day later gives
        ' 86,400,000 ms.
        Assert.Equal(86400000L, New DateTime(1, 1, 2).ToTotalMillisecondSinceEpoch())
    End Sub

    <Fact>
    Public Sub StreamReadsFromItsPositionToBytesAndToString()
        Dim data = Enumerable.Range(0, 40000).Select(Function(i) CByte(i Mod 251)).ToArray()
        Dim ms As New System.IO.MemoryStream(data)
        ms.Position = 10
        ' Only the bytes after Position 10 are returned, and the stream stays readable afterwards.
        Assert.Equal(data.Skip(10).ToArray(), ms.ReadToBytesArray())
        Assert.True(ms.CanRead)
        Dim text As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes("ciao è"))
        Assert.Equal("ciao è", text.ReadToString())
        ' ReadToString closes the stream it read, and a disposed MemoryStream reports CanRead as
        ' False.
        Assert.False(text.CanRead)
    End Sub
End Class
