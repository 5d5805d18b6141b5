Imports System.Reflection
Imports PriroLor.Advance.Authentication

' The gate is process-wide state, and one test closes it: tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens the licence gate for the tests: authKey is set to the first hash of PrireLia's own table,
''' the group that grants every class. No key is made or looked for.
''' </summary>
Public Module Gate
    Private ReadOnly Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static

    Public Sub Open()
        Dim lia As New PrireLia()
        Dim keys = CType(GetType(PrireLia).GetField("keys", Flags).GetValue(Nothing), IDictionary)
        GetType(PrireLia).GetField("authKey", Flags).SetValue(Nothing, keys.Keys.Cast(Of String)().First())
    End Sub
End Module

Public Class GateTests
    <Fact>
    Public Sub WithoutAuthenticationAGatedClassRefuses()
        Dim wrong As New PrireLia("not a key")
        Try
            Assert.False(wrong.IsAuthenticated)
            Assert.Throws(Of PrireLiaException)(Function() New PriroLor.Util.Misc.Casual())
        Finally
            Gate.Open()
        End Try
        Assert.NotNull(New PriroLor.Util.Misc.Casual())
    End Sub
End Class
