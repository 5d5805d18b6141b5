Imports PriroLor.Data.Zalvonex
Imports SelreMex.Data.Zalvonex

Public Class CoreDbCacheZalvonexTests
    Public Sub New()
        Gate.Open()
    End Sub

    ''' <summary>
    ''' Every event goes under code 100 with its own number avve, and the alias "al" &amp; avve
    ''' tells the events apart.
    ''' </summary>
    Private Shared Function AddEvent(db As DbCacheZalvonexImp, avve As Integer, data As String) As Boolean
        Return db.CreateAvvenimento(100, avve, 1, 2, 3, "Roma - Lazio", data, 9000 + avve, True, False, False, "al" & avve)
    End Function

    ''' <summary>
    ''' The bet is keyed by tscom, 0 and the live flag, the same three values the event's indexer
    ''' takes to find it again.
    ''' </summary>
    Private Shared Function AddBet(db As DbCacheZalvonexImp, tscom As Integer, live As Boolean) As Boolean
        Return db.CreateScommessa(tscom, 0, live, "1X2", 1, True, 1, 20, 5000, 77, False, False, True, 4)
    End Function

    <Fact>
    Public Sub BuiltEventsBetsAndOutcomesAreFoundByTheirCodes()
        Dim db As New DbCacheZalvonexImp()
        Assert.True(AddEvent(db, 5, "2024-05-01 20:45"))
        Assert.True(AddBet(db, 3, False))
        ' CreateEsito carries no event or bet code, so it attaches to a bet made earlier; with no
        ' bet yet it fails.
        Assert.True(db.CreateEsito(1, "1", 185, 1))
        Assert.True(db.CreateEsito(2, "X", 320, 1))
        ' The size after one event, compared again after a second event is added.
        Dim sizeOne = db.DdCacheSizeBytes
        Assert.True(db.Contains(100, 5))
        Dim avv = Assert.IsType(Of AvvenimentoZalvonex)(db(100, 5))
        Assert.Equal("al5", avv.IdAlias)
        Assert.Equal(New DateTime(2024, 5, 1, 20, 45, 0), avv.Data)
        Dim sc = avv(3, 0, False)
        Assert.Equal(5000, sc.ImportoMax)
        Assert.Equal(2, sc.Count)
        Dim esito = Assert.IsType(Of EsitoZalvonex)(DirectCast(sc, ScommessaZalvonex)(2))
        Assert.Equal(320, esito.Quota)
        Assert.Null(db(100, 6))
        ' A date text that cannot be parsed still creates the event.
        Assert.True(AddEvent(db, 6, "n/d"))
        Assert.True(db.DdCacheSizeBytes > sizeOne)
    End Sub

    <Fact>
    Public Sub CallsOutOfOrderOrDuplicatesAreRefused()
        Dim db As New DbCacheZalvonexImp()
        Assert.False(AddBet(db, 3, False))
        Assert.True(AddEvent(db, 5, "domani"))
        Assert.False(db.CreateEsito(1, "1", 185, 1))
        Assert.True(AddBet(db, 3, False))
        ' The live flag is part of the key, so the same tscom can exist once live and once not
        ' live.
        Assert.True(AddBet(db, 3, True))
        Assert.False(AddBet(db, 3, False))
        Assert.True(db.CreateEsito(1, "1", 185, 1))
        ' A second outcome with code 1 is refused, even with different text and price.
        Assert.False(db.CreateEsito(1, "uno", 190, 1))
        ' The duplicate event is refused, and the first event keeps its two bets.
        Assert.False(AddEvent(db, 5, "domani"))
        Dim avv = DirectCast(db(100, 5), AvvenimentoZalvonex)
        Assert.Equal("domani", avv.DataStr)
        ' An unparsed date is kept as text in DataStr, while Data falls back to DateTime.MinValue.
        Assert.Equal(DateTime.MinValue, avv.Data)
        Assert.Equal(2, avv.Count)
        Assert.True(avv(3, 0, True).IsLive)
    End Sub
End Class
