Imports System.IO
Imports System.Threading
Imports PriroLor.IO.FileSystem.Logger
Imports LogLevels = PriroLor.IO.FileSystem.Logger.Logger.LogLevels

''' <summary>
''' Folder, the directory these tests write into, comes from TempFolder.
''' </summary>
Public Class CoreLoggerTests
    Inherits TempFolder

    ''' <summary>
    ''' Day files are named by date as yyyy-MM-dd followed by -app.log, where app is the name given
    ''' to Logger; daysAgo moves the date back from today.
    ''' </summary>
    Private Shared Function DayName(daysAgo As Integer) As String
        Return Date.Today.AddDays(-daysAgo).ToString("yyyy-MM-dd") & "-app.log"
    End Function

    Private Function DayFile(daysAgo As Integer) As String
        Return Path.Combine(Folder, DayName(daysAgo))
    End Function

    ''' <summary>
    ''' Entries show up only after Log returns, so results are polled for up to 5 seconds, and the
    ''' test fails if the condition never holds.
    ''' </summary>
    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        Assert.True(SpinWait.SpinUntil(condition, 5000))
    End Sub

    ''' <summary>One session in the folder: one Error entry, written out by Finish.</summary>
    Private Sub LogOnce(key As String, message As String)
        Dim lg As New Logger("app", key)
        Try
            ' Ten minutes, so no timed write falls within the test and only Finish writes the
            ' entry to the day file.
            lg.WriteToFileFrequencyMs = 600000
            lg.Directory = Folder
            lg.Log(LogLevels.Error, "Cassa", message)
            ' Finish is called only after the entry shows up in SessionLogs, so the entry is
            ' already in the session when the file is written.
            WaitFor(Function() lg.SessionLogs.Any(Function(d) d.Message = message))
        Finally
            lg.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub KeptEntriesRaiseLogAddedAndAreSavedToTheDayFile()
        Dim lg As New Logger("app")
        Dim added As New Concurrent.ConcurrentQueue(Of LogData)
        Dim saved As New Concurrent.ConcurrentQueue(Of Tuple(Of String, Integer))
        Try
            ' Both handlers feed thread-safe queues, since the events may be raised off the test
            ' thread.
            AddHandler lg.LogAdded, Sub(d) added.Enqueue(d)
            AddHandler lg.LogsSaved, Sub(f, c) saved.Enqueue(Tuple.Create(f, c))
            lg.Directory = Folder
            ' The class text "Cassa@Chiusura" follows the user@operation form that LogData splits.
            lg.Log(LogLevels.Fatal, "Cassa@Chiusura", "fatale")
            lg.Log(LogLevels.Exception, "Cassa", "eccezione", New InvalidOperationException("esterna", New ArgumentException("interna")))
            ' Under the default Level only the Fatal and Exception entries are kept, so LogAdded
            ' fires twice and the Warning and Debug entries are dropped.
            lg.Log(LogLevels.Warning, "Cassa", "avviso")
            lg.Log(LogLevels.Debug, "Cassa", "debug")
            WaitFor(Function() added.Count = 2)
            ' Finish writes the session to today's file, and LogsSaved reports that file with 2
            ' entries.
            lg.Finish()
            WaitFor(Function() saved.Any(Function(s) s.Item1.EndsWith(DayName(0)) AndAlso s.Item2 = 2))
            ' Sorting by level puts Critical before Error, since lower is more severe, giving
            ' "fatale" then "eccezione".
            Dim logs = Logger.LoadLogsFromFiles({DayFile(0)}).OrderBy(Function(d) d.Level).ToList()
            Assert.Equal({"fatale", "eccezione"}, logs.Select(Function(d) d.Message).ToArray())
            Assert.Equal({"Critical", "Error"}, logs.Select(Function(d) d.LevelVisu).ToArray())
            ' The inner exception survives the round trip through the file.
            Assert.Equal("interna", logs(1).Ex.InnerEx.Message)
            Assert.Equal(2, added.Count)
        Finally
            lg.Finish()
        End Try
    End Sub

    ' Lower is more severe: an entry is kept when its level is at or below Level. Fatal, Exception
    ' and Warning are kept as Critical, Error and Information.
    <Theory>
    <InlineData(LogLevels.Error, LogLevels.Fatal, True)>
    <InlineData(LogLevels.Error, LogLevels.Exception, True)>
    <InlineData(LogLevels.Error, LogLevels.Warning, False)>
    <InlineData(LogLevels.Information, LogLevels.Warning, True)>
    <InlineData(LogLevels.Information, LogLevels.Debug, False)>
    <InlineData(LogLevels.Debug, LogLevels.Debug, True)>
    <InlineData(LogLevels.Critical, LogLevels.Exception, False)>
    Public Sub EntryIsKeptOnlyAtOrBelowTheLevel(level As LogLevels, entry As LogLevels, kept As Boolean)
        Dim lg As New Logger("app")
        Try
            lg.Level = level
            ' Finish with an entry logs that entry as the last one; the count is read right away,
            ' so the entry is settled by the time Finish returns.
            lg.Finish(entry, "Cassa", "ultima")
            Assert.Equal(If(kept, 1, 0), lg.SessionLogsCount)
        Finally
            lg.Finish()
        End Try
    End Sub

    <Theory>
    <InlineData(Nothing)>
    <InlineData("k3y")>
    Public Sub TodaysFileIsReloadedByANewSessionAndReadBackWithItsKey(key As String)
        LogOnce(key, "primo")
        ' The second session loads today's file before adding to it, so both entries end up there.
        LogOnce(key, "secondo")
        Assert.Equal(key Is Nothing, File.ReadAllText(DayFile(0)).Contains("primo"))
        Dim logs = Logger.LoadLogsFromFiles({DayFile(0)}, key)
        Assert.Equal({"primo", "secondo"}, logs.Select(Function(d) d.Message).OrderBy(Function(m) m).ToArray())
        If key IsNot Nothing Then
            ' Read without its key, the keyed file yields a single Critical entry that names the
            ' file it could not read.
            Dim unread = Logger.LoadLogsFromFiles({DayFile(0)}).Single()
            Assert.Equal(LogLevels.Critical, unread.Level)
            Assert.Equal("Errore durante la lettura del file: " & DayName(0), unread.Message)
        End If
    End Sub

    ' Setting Directory moves past days into the zip; with DeleteFrequency, days older than it
    ' are deleted instead, and archived ones older than it are removed from the zip.
    <Theory>
    <InlineData(Nothing, 30)>
    <InlineData("k3y", -1)>
    Public Sub PastDaysAreArchivedAndPurgedByDeleteFrequency(key As String, deleteDays As Integer)
        LogOnce(key, "vecchio")
        ' Today's file is moved to three days ago and copied to forty days ago, giving two past
        ' days with one entry each.
        File.Move(DayFile(0), DayFile(3))
        File.Copy(DayFile(3), DayFile(40))
        Dim zip = Path.Combine(Folder, "app-logs.zip")
        Dim lg As New Logger("app", key)
        Try
            ' -1 leaves DeleteFrequencyDay unset, and then the forty-day-old file is archived too;
            ' with 30 that file is deleted instead.
            If deleteDays >= 0 Then lg.DeleteFrequencyDay = deleteDays
            lg.Directory = Folder
            Assert.False(File.Exists(DayFile(3)) OrElse File.Exists(DayFile(40)))
            ' LoadLogsListFromFiles returns the zip's entries grouped under each day file name.
            Dim archived = Logger.LoadLogsListFromFiles({zip}, key)
            Dim expected = If(deleteDays >= 0, {DayName(3)}, {DayName(40), DayName(3)})
            Assert.Equal(expected.OrderBy(Function(n) n), archived.Keys.OrderBy(Function(n) n))
            Assert.All(archived.Values, Sub(l) Assert.Equal("vecchio", l.Single().Message))
            lg.Log(LogLevels.Error, "Cassa", "oggi")
            WaitFor(Function() lg.SessionLogsCount > 0)
            Assert.Equal({"oggi"}, lg.SessionLogs.Select(Function(d) d.Message).ToArray())
            ' AllLogs holds the archived days plus today's session entry: with 30 days that is 1 +
            ' 1 = 2.
            Assert.Equal(expected.Length + 1, lg.AllLogs.Length)
        Finally
            lg.Finish()
        End Try
        Dim later As New Logger("app", key)
        Try
            ' Two days is less than the age of every archived day, so all of them leave the zip,
            ' while today's loose file with "oggi" stays.
            later.DeleteFrequencyDay = 2
            later.Directory = Folder
            Assert.Empty(Logger.LoadLogsListFromFiles({zip}, key))
            Assert.Equal({"oggi"}, later.AllLogs.Select(Function(d) d.Message).ToArray())
        Finally
            later.Finish()
        End Try
    End Sub

    ' An archive run that fails, here because another program holds the archive open, leaves the
    ' archive and the loose day as they were; the next run archives that day.
    <Fact>
    Public Sub AFailedArchiveRunKeepsTheArchivedDays()
        LogOnce(Nothing, "vecchio")
        File.Move(DayFile(0), DayFile(2))
        ' Setting Directory inside this LogOnce already archives the day-two file, so the zip
        ' exists for the FileMode.Open lock below.
        LogOnce(Nothing, "ieri")
        File.Move(DayFile(0), DayFile(1))
        Dim zip = Path.Combine(Folder, "app-logs.zip")
        ' FileShare.None holds the zip, so the archive run started by setting Directory fails.
        Using locked As New FileStream(zip, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Dim lg As New Logger("app")
            Try
                lg.Directory = Folder
            Finally
                lg.Finish()
            End Try
        End Using
        ' The zip keeps only day two, and the day-one file is still loose.
        Assert.Equal({DayName(2)}, Logger.LoadLogsListFromFiles({zip}).Keys)
        Assert.True(File.Exists(DayFile(1)))
        ' The next session's Directory archives day one into the same zip.
        LogOnce(Nothing, "oggi")
        ' Day names sort by date, so the older day two comes first.
        Assert.Equal({"vecchio", "ieri"}, Logger.LoadLogsListFromFiles({zip}).OrderBy(Function(p) p.Key).Select(Function(p) p.Value.Single().Message))
    End Sub

    ' Archived entries are UTF-8, so accented letters read back unchanged by every reader.
    <Fact>
    Public Sub ArchivedMessagesKeepAccentedLetters()
        LogOnce(Nothing, "caffè già pagato")
        File.Move(DayFile(0), DayFile(1))
        Dim zip = Path.Combine(Folder, "app-logs.zip")
        Dim lg As New Logger("app")
        Try
            ' Setting Directory archives yesterday's file, and AllLogs reads its entry back from
            ' the zip.
            lg.Directory = Folder
            Assert.Equal("caffè già pagato", lg.AllLogs.Single().Message)
        Finally
            lg.Finish()
        End Try
        ' LoadLogsFromFiles flattens the zip's entries, while LoadLogsListFromFiles groups them by
        ' day name.
        Assert.Equal("caffè già pagato", Logger.LoadLogsFromFiles({zip}).Single().Message)
        Assert.Equal("caffè già pagato", Logger.LoadLogsListFromFiles({zip})(DayName(1)).Single().Message)
    End Sub

    ' A failing LogAdded handler is reported once; the report's own failure is not reported again.
    <Fact>
    Public Sub AFailingLogAddedHandlerIsReportedOnce()
        Dim lg As New Logger("app")
        Dim calls As Integer = 0
        Try
            ' Throws on its first 20 calls, which bounds the run when reports feed back.
            AddHandler lg.LogAdded, Sub(d)
                                        If Interlocked.Increment(calls) <= 20 Then Throw New InvalidOperationException("handler")
                                    End Sub
            ' The handler throws for "primo"; the logger records that as a "LogAdded Event" entry,
            ' LogAdded fires again for that entry and throws a second time, and this second
            ' failure is not reported.
            lg.Log(LogLevels.Error, "Cassa", "primo")
            WaitFor(Function() Volatile.Read(calls) >= 2)
            ' The pause lets any further call happen before the count is checked to be exactly 2.
            Thread.Sleep(300)
            Assert.Equal(2, Volatile.Read(calls))
            Assert.Equal({"LogAdded Event", "primo"}, lg.SessionLogs.Select(Function(d) d.Message).OrderBy(Function(m) m).ToArray())
        Finally
            lg.Finish()
        End Try
    End Sub

    <Fact>
    Public Sub ShipLogZipExportsEveryDayAndLeavesTheFolderAsItIs()
        LogOnce(Nothing, "ieri")
        File.Move(DayFile(0), DayFile(1))
        Dim target = Path.Combine(Folder, "out")
        Dim zip = Path.Combine(Folder, "app-logs.zip")
        Dim lg As New Logger("app")
        Try
            ' Without Directory set, ShipLogZip fails whether or not the target folder exists.
            Assert.False(lg.ShipLogZip(target))
            Directory.CreateDirectory(target)
            Assert.False(lg.ShipLogZip(target))
            ' Setting Directory archives yesterday's file into app-logs.zip, while today's entry
            ' stays in its loose day file.
            lg.Directory = Folder
            lg.Log(LogLevels.Error, "Cassa", "oggi")
            WaitFor(Function() lg.SessionLogsCount = 1)
            ' The shipped zip holds both yesterday, taken from the archive, and today, taken from
            ' the loose file.
            Assert.True(lg.ShipLogZip(target))
            Dim shipped = Logger.LoadLogsListFromFiles({Path.Combine(target, "app-logs.zip")})
            Assert.Equal({DayName(1), DayName(0)}, shipped.Keys.OrderBy(Function(n) n))
            Assert.Equal({"ieri", "oggi"}, shipped.OrderBy(Function(p) p.Key).Select(Function(p) p.Value.Single().Message))
            ' The folder's own zip and today's file are unchanged, and no app-logs-temp.zip is
            ' left behind.
            Assert.Equal({DayName(1)}, Logger.LoadLogsListFromFiles({zip}).Keys)
            Assert.True(File.Exists(DayFile(0)))
            Assert.False(File.Exists(Path.Combine(Folder, "app-logs-temp.zip")))
        Finally
            lg.Finish()
        End Try
    End Sub
End Class

Public Class CoreLogDataTests
    Public Sub New()
        Gate.Open()
    End Sub

    <Theory>
    <InlineData(LogLevels.Critical, "Critical")>
    <InlineData(LogLevels.Error, "Error")>
    <InlineData(LogLevels.Information, "Information")>
    <InlineData(LogLevels.Debug, "Debug")>
    <InlineData(CType(200, LogLevels), Nothing)>
    Public Sub LevelVisuShowsTheLevelName(level As LogLevels, expected As String)
        Assert.Equal(expected, New LogData With {.Level = level}.LevelVisu)
    End Sub

    <Fact>
    Public Sub TimeVisuFormatsTheTime()
        Dim culture = Thread.CurrentThread.CurrentCulture
        Try
            ' The "/" and ":" in a custom date format follow the current culture, so the invariant
            ' culture fixes the expected text.
            Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
            ' 45 ms prints as .045.
            Dim d As New LogData With {.Time = New DateTime(2024, 3, 5, 17, 8, 9, 45)}
            Assert.Equal({"2024/03/05 - 17:08:09.045", "2024/03/05 - 17:08:09", "2024/03/05 17:08:09", "17:08:09"},
                         {d.TimeVisu, d.TimeVisuNoMilli, d.TimeVisuNoMilli2, d.OnlyTimeVisuNoMilli})
        Finally
            ' The thread's culture is restored for whatever runs next on that thread.
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    ' Class holds "user@operation"; the last "@" splits it.
    <Theory>
    <InlineData("mario@Chiusura", "mario", "Chiusura")>
    <InlineData("a@b@Stampa", "a@b", "Stampa")>
    <InlineData("Logger", "", "Logger")>
    <InlineData(Nothing, "", "")>
    Public Sub UtenteAndOperazioneSplitTheClass(cls As String, utente As String, operazione As String)
        ' Without "@", the whole class is the operation and the user is ""; Nothing gives "" for
        ' both.
        Dim d As New LogData With {.Class = cls}
        Assert.Equal({utente, operazione}, {d.UtenteVisu, d.OperazioneVisu})
    End Sub
End Class
