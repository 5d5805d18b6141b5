Imports System.IO
Imports PriroLor.Util.Json
Imports S = PriroLor.Util.Json.JObj.JsonDeserializeStrategy

''' <summary>
''' Folder comes from TempFolder and holds the files that the save and load checks write.
''' </summary>
Public Class UtilJObjTests
    Inherits TempFolder

    ''' <summary>
    ''' The tree holds a root value "root", a = 1, and b with children c = "x" and d = True.
    ''' </summary>
    Private Shared Function Sample() As JObj
        Dim j As New JObj("root")
        j("a").Set(1)
        j("b")("c").Set("x")
        j("b")("d").Set(True)
        Return j
    End Function

    ''' <summary>
    ''' In a deep Filter, drops every item keyed "c", at any level.
    ''' </summary>
    Private Class KeySelector
        Implements JObj.IJObjItemsSelector
        Public Function SelectItem(key As String, value As JObj) As Boolean Implements JObj.IJObjItemsSelector.SelectItem
            Return key <> "c"
        End Function
    End Class

    <Fact>
    Public Sub BuildsQueriesSerializesAndReloads()
        Dim j = Sample()
        ' Setting Nothing creates no key, so Length stays 2 and "empty" is absent.
        j("empty").Set(Nothing)
        Assert.Equal(2, j.Length)
        Assert.True(j.ContainsKey("b"))
        Assert.False(j.ContainsKey("empty"))
        ' Keys keep insertion order, so index 1 is "b".
        Assert.Equal("b", j.GetKeyAt(1))
        Assert.Equal("x", j.GetElementAt(1)("c").Value)
        Dim file = Path.Combine(Folder, "j.json")
        Assert.True(j.SaveToFile(file, "secret"))
        Dim k As New JObj()
        Assert.True(k.LoadFromFile(file, "secret"))
        Assert.Equal("root", k.Value)
        ' Integers come back from JSON as Long, hence 1L.
        Assert.Equal(1L, k("a").Value)
        Assert.Equal(True, k("b")("d").Value)
        ' Filter builds a new tree and leaves k untouched.
        Dim filtered = k.Filter(New KeySelector(), True)
        Assert.False(filtered("b").ContainsKey("c"))
        Assert.True(k("b").ContainsKey("c"))
    End Sub

    <Fact>
    Public Sub PlainOutputIsCompactWithReferencesAndHumanOutputIsIndentedWithout()
        Dim j = Sample()
        Dim plain = j.Serialize()
        ' Plain output is compact and carries "$id" reference ids. Its properties are named
        ' "Valore" and "Proprietà".
        Assert.StartsWith("{""$id"":""1"",""Valore"":""root"",""Proprietà"":{""a"":{""$id"":""2"",""Valore"":1}", plain)
        Assert.DoesNotContain(vbLf, plain)
        ' The human form is indented and has no reference ids. The reload loop shows both forms
        ' read back.
        Dim human = j.Serialize(True)
        Assert.Contains(vbLf, human)
        Assert.DoesNotContain("$id", human)
        Assert.Equal(human, j.Serialize("", True))
        For Each json In {plain, human}
            Dim k As New JObj()
            Assert.True(k.Deserialize(json))
            Assert.Equal("x", k("b")("c").Value)
        Next
    End Sub

    <Fact>
    Public Sub EncryptedOutputNeedsTheSameKey()
        Dim j = Sample()
        ' With a key, the output is encrypted, so no property name shows. Once decrypted, the text
        ' is compact even though the human flag was set.
        Dim secret = j.Serialize("k1", True)
        Assert.DoesNotContain("Valore", secret)
        Assert.DoesNotContain(vbLf, New PriroLor.Security.AesShaEncrypter("k1").Decrypt(secret))
        Dim k As New JObj()
        ' No key or the wrong key fails; only "k1" reads the tree back.
        Assert.False(k.Deserialize(secret))
        Assert.False(k.Deserialize(secret, "k2"))
        Assert.True(k.Deserialize(secret, "k1"))
        Assert.Equal(1L, k("a").Value)
    End Sub

    ''' <summary>
    ''' LoadObject replaces the tree, so c is gone and a is 2. MergeOverride lets incoming values
    ''' win but keeps c. MergePreserve keeps a at 1. Every strategy adds b.e and n.
    ''' </summary>
    <Theory>
    <InlineData(S.LoadObject, 2L, Nothing)>
    <InlineData(S.MergeOverride, 2L, "x")>
    <InlineData(S.MergePreserve, 1L, "x")>
    Public Sub DeserializeStrategiesReplaceOverrideOrPreserve(strategy As S, a As Long, c As String)
        Dim source As New JObj()
        source("a").Set(2)
        source("b")("e").Set("y")
        source("n").Set(3)
        Dim j = Sample()
        Assert.True(j.Deserialize(source.Serialize(), strategy))
        Assert.Equal(a, j("a").Value)
        Assert.Equal(c, j("b")("c").Value)
        Assert.Equal("y", j("b")("e").Value)
        Assert.Equal(3L, j("n").Value)
    End Sub

    ''' <summary>
    ''' Nothing, text that is not JSON, a missing file, and a Nothing path all return False rather
    ''' than throw.
    ''' </summary>
    <Fact>
    Public Sub BadInputAndMissingFilesAreRefused()
        Dim j As New JObj()
        Assert.False(j.Deserialize(Nothing))
        Assert.False(j.Deserialize("not json"))
        Assert.False(j.LoadFromFile(Path.Combine(Folder, "missing.json")))
        Assert.False(j.LoadFromFile(Nothing))
        Assert.False(j.SaveToFile(Nothing))
    End Sub

    <Fact>
    Public Sub ASelfReferenceSurvivesPlainSerialization()
        Dim j = Sample()
        ' Length counts "self" as a third key. Plain output writes it as a "$ref" to id 1.
        ' Reloading rebuilds the cycle, so self.self.b.c still reads "x".
        j("self") = j
        Assert.Equal(3, j.Length)
        Assert.Contains("""self"":{""$ref"":""1""}", j.Serialize())
        Assert.DoesNotContain("$ref", j.Serialize(True))
        Dim k As New JObj()
        Assert.True(k.Deserialize(j.Serialize()))
        Assert.Equal("x", k("self")("self")("b")("c").Value)
    End Sub

    <Fact>
    Public Sub ACycleBelowAChildIsCountedAndSerialized()
        Dim j = Sample()
        j("b")("loop")("self") = j("b")("loop")
        ' Bounded, since a count that misses the cycle never ends.
        Assert.True(Task.Run(Sub() Assert.Equal(2, j.Length)).Wait(5000))
        ' b holds c, d and loop, so b counts 3, while the cycle under b leaves the top-level count
        ' at 2.
        Assert.Equal(3, j("b").Length)
        Dim k As New JObj()
        Assert.True(k.Deserialize(j.Serialize()))
        ' Reference ids restore the same object, not a copy.
        Assert.Same(k("b")("loop"), k("b")("loop")("self"))
    End Sub

    ''' <summary>
    ''' The string array and the List(Of Integer) read back with their types. A "$type" naming
    ''' another type makes Deserialize fail and leaves the earlier value in place.
    ''' </summary>
    <Fact>
    Public Sub TypeNamesAreReadOnlyForPlainValues()
        Dim j As New JObj(New String() {"x", "y"})
        j("list").Set(New List(Of Integer) From {1, 2})
        Dim k As New JObj()
        Assert.True(k.Deserialize(j.Serialize()))
        Assert.Equal(New String() {"x", "y"}, k.Value)
        Assert.Equal(New List(Of Integer) From {1, 2}, k("list").Value)
        Assert.False(k.Deserialize("{""Valore"":{""$type"":""System.Text.StringBuilder, mscorlib"",""Capacity"":32}}"))
        Assert.IsType(Of String())(k.Value)
    End Sub

    <Fact>
    Public Sub XmlBecomesAttributesValuesAndIndexedRepeats()
        ' The declaration becomes the "?xml" key holding its text, and attributes become
        ' "$"-prefixed keys. Repeated elements become children indexed "0", "1" and "2". An empty
        ' element adds no key.
        Dim j = JObj.FromXml("<?xml version=""1.0""?><r a=""1""><i>x</i><i k=""v"">y</i><i>z</i><e/></r>")
        Assert.Equal("version=""1.0""", j("?xml").Value)
        Dim r = j("r")
        Assert.Equal("1", r("$a").Value)
        Assert.Equal({"x", "y", "z"}, r("i").Select(Function(i) CStr(i.Value)))
        Assert.Equal("v", r("i")("1")("$k").Value)
        Assert.False(r.ContainsKey("e"))
    End Sub

    <Fact>
    Public Sub FilterKeepsTheValueAndExecRunsOnTheObject()
        Dim j = Sample()
        ' A top-level Filter keeps the root value and shares the surviving children. A deep Filter
        ' copies them.
        Dim top = j.Filter(Function(key, v) key <> "a")
        Assert.Equal("root", top.Value)
        Assert.False(top.ContainsKey("a"))
        Assert.Same(j("b"), top("b"))
        Dim deep = j.Filter(Function(key, v) key <> "c", True)
        Assert.NotSame(j("b"), deep("b"))
        Assert.Equal({"d"}, Enumerable.Range(0, deep("b").Length).Select(Function(i) deep("b").GetKeyAt(i)))
        Assert.Same(j("b"), j.Exec(Function(o) o("b")))
        ' A Nothing selector or executor gives Nothing.
        Assert.Null(j.Filter(CType(Nothing, Func(Of String, JObj, Boolean))))
        Assert.Null(j.Exec(CType(Nothing, JObj.IJObjExecutor)))
    End Sub

    <Fact>
    Public Sub CloneIsADeepCopy()
        Dim j = Sample()
        ' Clone copies every level, so changes to c leave j unchanged, and the root value and
        ' nested values carry over.
        Dim c = j.Clone()
        c("b")("c").Set("changed")
        c("new").Set(1)
        Assert.Equal("x", j("b")("c").Value)
        Assert.False(j.ContainsKey("new"))
        Assert.Equal("root", c.Value)
        Assert.Equal(True, c("b")("d").Value)
    End Sub
End Class

Public Class UtilJSettingsTests
    Inherits TempFolder

    <Theory>
    <InlineData(Nothing, True)>
    <InlineData("shared key", False)>
    Public Sub SavedSettingsLoadBack(key As String, readable As Boolean)
        Dim file = Path.Combine(Folder, "settings.json")
        Dim saved As New JSettings(file, key)
        saved("server")("port").Set(8080)
        saved("server")("host").Set("127.0.0.1")
        Assert.True(saved.Save())
        Assert.Equal(readable, System.IO.File.ReadAllText(file).Contains("""Valore"": ""127.0.0.1"""))
        Dim loaded As New JSettings(file, key)
        Assert.True(loaded.Load())
        Assert.Equal(8080L, loaded("server")("port").Value)
        Assert.Equal("127.0.0.1", loaded("server")("host").Value)
        Assert.False(New JSettings(file, "other").Load())
    End Sub

    ''' <summary>
    ''' With no file path, Save and Load both return False.
    ''' </summary>
    <Fact>
    Public Sub WithoutAFileNothingIsSavedOrLoaded()
        Dim s As New JSettings()
        s("a").Set(1)
        Assert.False(s.Save())
        Assert.False(s.Load())
    End Sub
End Class
