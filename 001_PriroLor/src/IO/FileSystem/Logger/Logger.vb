' Keeps an application log that groups entries by local day in memory, writes each day as a JSON
' list (optionally encrypted) to its own file, and folds older days into a single zip archive. A
' Log call hands the entry to a short-lived broker thread, which builds the record and passes it
' to AddLog; AddLog filters by level, makes the time unique to the millisecond and files the entry
' under its day key. A writer thread started by the constructor flushes the dictionary to disk on
' a timer once Directory is set, and drops finished days from memory. Setting Directory also loads
' today's file and archives or deletes older files by the delete frequency, and Finish stops the
' writer and does a last write. Shared state is guarded by one lock object, and Option Compare
' Text makes the string = and <> comparisons below ignore letter case.
Option Compare Text

Imports Newtonsoft.Json
Imports System.Globalization
Imports PriroLor.Util.Extensions

Namespace IO.FileSystem.Logger
''' <summary>
''' Classe che tiene traccia delle operazioni effettuate dal programma.
''' </summary>
<ComClass("1de5d6e1-2619-4bf4-895a-ffa1b311e659", "36ef4265-1f76-4260-a512-4bcc6d87300b", "a71ec5f6-19dd-4c5c-b967-31d446ea4ff6")>
Public NotInheritable Class Logger

    ''' <summary>
    ''' These repeat the GUIDs in the ComClass attribute; ClassId is also the value the constructor
    ''' passes to IsAuthorized.
    ''' </summary>
    Public Const ClassId As String = "1de5d6e1-2619-4bf4-895a-ffa1b311e659"
    Public Const InterfaceId As String = "36ef4265-1f76-4260-a512-4bcc6d87300b"
    Public Const EventsId As String = "a71ec5f6-19dd-4c5c-b967-31d446ea4ff6"

    ''' <summary>
    ''' Lista dei livelli di log.
    ''' Fatal, Exception and Warning share the number of the level after them, so they are kept
    ''' and stored as that level; each is declared first so that Enum.GetName keeps the name of
    ''' the level it shares.
    ''' </summary>
    Public Enum LogLevels As Byte
        ''' <summary>
        ''' A lower number means more severe, and AddLog keeps an entry when its number is at most
        ''' Level: with Level = Error (2), entries at 1 and 2 are stored and entries at 3 and 4 are
        ''' dropped.
        ''' </summary>
        Fatal = 1
        Critical = 1
        Exception = 2
        [Error] = 2
        Warning = 3
        Information = 3
        Debug = 4
    End Enum

    ''' <summary>
    ''' Shared by every instance for both writing and reading, so day files and zip entries carry
    ''' dates in the Microsoft date format; MaxDepth is raised so a long InnerEx chain is not
    ''' rejected for its nesting depth.
    ''' </summary>
    Private Shared jsonSettings As New JsonSerializerSettings With {.DateFormatHandling = DateFormatHandling.MicrosoftDateFormat, .MaxDepth = Integer.MaxValue}

    Private logLevel As LogLevels
    Private logDirectory As String
    Private logFileName As String
    Private logDeleteFreq As TimeSpan
    Private logWriteToFileFreq As Integer
    Private key As String
    Private encrypter As Security.AesShaEncrypter
    ''' <summary>
    ''' Day key ("yyyy-MM-dd" of the entry time) to that day's entries; holds today plus any day
    ''' that WriteToFiles has not yet written and dropped.
    ''' </summary>
    Private logList As Dictionary(Of String, List(Of LogData))
    Private writeThread As Threading.Thread
    ''' <summary>
    ''' Loop flag of ThreadSub; cleared by Finish before the interrupt so the writer also stops if
    ''' it is not sleeping at that moment.
    ''' </summary>
    Private threadOn As Boolean
    ''' <summary>
    ''' Guards the settings, logList and logTimes; the private helpers WriteToFiles,
    ''' LogDirectoryInit and AddZipAndDeleteOld take no lock themselves and rely on their caller
    ''' holding it.
    ''' </summary>
    Private lock As New Object

    ''' <summary>
    ''' Millisecond stamps of entries accepted within the last logTimesDeleteFreq (two minutes);
    ''' CheckLogTime uses them to keep entry times distinct.
    ''' </summary>
    Private logTimes As New HashSet(Of Long)
    Private ReadOnly logTimesDeleteFreq As New TimeSpan(0, 2, 0)

    ''' <summary>
    ''' Raised on the broker thread for each entry that passes the level filter, after the lock has
    ''' been released.
    ''' </summary>
    Public Event LogAdded(log As LogData)

    ''' <summary>
    ''' Raised from a new thread after each day file is written, with its path and the day's entry
    ''' count at write time.
    ''' </summary>
    Public Event LogsSaved([file] As String, count As Integer)

    Public Sub New()
        ' With an empty file name the day paths take the form "<day>-.log".
        Me.New("", Nothing)
    End Sub

    Public Sub New(fileName As String)
        Me.New(fileName, Nothing)
    End Sub

    ''' <summary>
    ''' Defaults: Level Error, no directory (so nothing is written until Directory is set), a delete
    ''' frequency of TimeSpan.MaxValue (so nothing is ever deleted), and a one-second write
    ''' interval.
    ''' </summary>
    Public Sub New(fileName As String, encryptKey As String)
        ' Called first, before any state is set, so if it throws no writer thread is started.
        Advance.Authentication.PrireLia.IsAuthorized(ClassId)
        logFileName = fileName
        logLevel = LogLevels.Error
        logDirectory = Nothing
        logDeleteFreq = TimeSpan.MaxValue
        logWriteToFileFreq = 1000
        key = encryptKey
        ' A missing or empty key means plain-text day files and unencrypted zip entries.
        If key IsNot Nothing AndAlso key <> "" Then
            encrypter = New Security.AesShaEncrypter(key)
        Else
            encrypter = Nothing
        End If
        logList = New Dictionary(Of String, List(Of LogData))
        threadOn = True
        ' A new Thread is a foreground thread by default, and this one loops while threadOn is
        ' set, so the process keeps running until Finish stops it.
        writeThread = New Threading.Thread(AddressOf ThreadSub)
        writeThread.Start()
    End Sub

    ''' <summary>
    ''' Read on every path build, so a change affects later writes and archiving; files under the
    ''' old name are not renamed and no longer match the archive's file pattern.
    ''' </summary>
    Public Property FileName As String
        Get
            SyncLock lock
                Return logFileName
            End SyncLock
        End Get
        Set(value As String)
            SyncLock lock
                logFileName = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Applied when the entry reaches AddLog on the broker thread, not when Log is called, so a
    ''' change made right after a Log call can still affect that entry.
    ''' </summary>
    Public Property Level As LogLevels
        Get
            SyncLock lock
                Return logLevel
            End SyncLock
        End Get
        Set(value As LogLevels)
            SyncLock lock
                logLevel = value
            End SyncLock
        End Set
    End Property

    Public Property Directory As String
        Get
            SyncLock lock
                Return logDirectory
            End SyncLock
        End Get
        Set(value As String)
            ' Nothing or an empty string is stored as given, with no normalizing, creation or
            ' loading.
            SyncLock lock
                logDirectory = value
                If logDirectory IsNot Nothing AndAlso logDirectory.Length > 0 Then
                    ' Example: "logs/app" becomes "logs\app\", so the path builders can simply
                    ' append names.
                    logDirectory = logDirectory.Replace("/", "\")
                    If Right(logDirectory, 1) <> "\" Then logDirectory &= "\"
                    With My.Computer.FileSystem
                        Try
                            If Not .DirectoryExists(logDirectory) Then .CreateDirectory(logDirectory)
                        Catch ex As Exception
                            ' The error entry is built on a broker thread, which waits for this
                            ' lock before it is stored.
                            Me.Log(LogLevels.Error, "Logger", "SetDirectory", ex)
                            logDirectory = Nothing
                        End Try
                        ' Re-checked after the Try so that a failed or missing creation leaves
                        ' logDirectory as Nothing and WriteToFiles skips writing.
                        If logDirectory IsNot Nothing AndAlso .DirectoryExists(logDirectory) Then
                            ' Runs inside the lock, so no write or read can interleave with the
                            ' loading and archiving.
                            Me.LogDirectoryInit()
                        Else
                            logDirectory = Nothing
                        End If
                    End With
                End If
            End SyncLock
        End Set
    End Property

    <System.Runtime.InteropServices.ComVisible(False)>
    Public Property DeleteFrequency As TimeSpan
        Get
            SyncLock lock
                Return logDeleteFreq
            End SyncLock
        End Get
        Set(value As TimeSpan)
            SyncLock lock
                logDeleteFreq = value
            End SyncLock
        End Set
    End Property

    Public Property DeleteFrequencyDay As Integer
        Get
            SyncLock lock
                ' Whole days by integer division: 36 hours reads as 1; the default MaxValue reads
                ' as 10675199.
                Return CInt(logDeleteFreq.Ticks \ TimeSpan.TicksPerDay)
            End SyncLock
        End Get
        Set(value As Integer)
            SyncLock lock
                ' Integer times Long is computed as Long, so large day counts do not overflow
                ' Integer. A value of 0 makes the delete date today, so every earlier day file is
                ' deleted rather than archived.
                logDeleteFreq = New TimeSpan(value * TimeSpan.TicksPerDay)
            End SyncLock
        End Set
    End Property

    Public Property WriteToFileFrequencyMs As Integer
        Get
            SyncLock lock
                ' ThreadSub reads this on every pass, so a new value applies after the current
                ' sleep ends.
                Return logWriteToFileFreq
            End SyncLock
        End Get
        Set(value As Integer)
            SyncLock lock
                logWriteToFileFreq = value
            End SyncLock
        End Set
    End Property

    Public Property EncryptKey As String
        Get
            SyncLock lock
                Return key
            End SyncLock
        End Get
        Set(value As String)
            SyncLock lock
                If value IsNot Nothing AndAlso value <> "" Then
                    ' The encrypter is rebuilt only for a key that differs from the current one;
                    ' files already on disk are not re-encrypted, and later reads and writes use
                    ' the new encrypter.
                    If value <> key Then encrypter = New Security.AesShaEncrypter(value)
                Else
                    encrypter = Nothing
                End If
                key = value
            End SyncLock
        End Set
    End Property

    Private ReadOnly Property IsEncrypted As Boolean
        Get
            Return encrypter IsNot Nothing
        End Get
    End Property

#Region "Util"
    Private Function GetDateToDeleteBefore(dateNow As Date) As Date
        Try
            ' The default MaxValue span overflows the subtraction, and Nothing yields
            ' Date.MinValue, so no file date is ever earlier and nothing is deleted.
            Return dateNow.Subtract(logDeleteFreq).Date
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function GetStringFromDate(d As Date) As String
        Try
            ' Returns Nothing on failure, which GetLogFilePath turns into a Nothing path.
            Return d.ToString("yyyy-MM-dd", CultureInfo.CurrentCulture)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' On an unparsable string this returns Nothing, so the callers leave such a name alone.
    ''' </summary>
    Private Function GetDateFromString(str As String) As Date?
        Try
            Return Date.ParseExact(str, "yyyy-MM-dd", CultureInfo.CurrentCulture)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Example: directory "C:\logs\", file name "app", day key K gives "C:\logs\K-app.log"; the
    ''' leading ten characters are what the archiving code parses back as a date.
    ''' </summary>
    Private Function GetLogFilePath(key As String) As String
        If key Is Nothing Then
            Return Nothing
        Else
            Return logDirectory & key & "-" & logFileName & ".log"
        End If
    End Function

    Private Function GetLogFilePath(key As Date) As String
        ' Formats the date to its day key and builds the same path as the String overload.
        Return GetLogFilePath(GetStringFromDate(key))
    End Function

    Private ReadOnly Property LogZipPath As String
        Get
            ' Example: "C:\logs\app-logs.zip"; it does not end in "-app.log", so the day-file
            ' pattern never picks up the archive.
            Return logDirectory & logFileName & "-logs.zip"
        End Get
    End Property

    Private ReadOnly Property LogZipTempPath As String
        Get
            ' Working copy used by ShipLogZip, so the export never writes into the live archive.
            Return logDirectory & logFileName & "-logs-temp.zip"
        End Get
    End Property

    Private Shared Function GetLogDataListFromString(str As String) As List(Of LogData)
        Try
            ' Any deserialization error yields Nothing, and the callers treat Nothing as
            ' unreadable content.
            Return JsonConvert.DeserializeObject(Of List(Of LogData))(str, jsonSettings)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Private Shared Function IsValidLogDataString(str As String) As Boolean
        Return GetLogDataListFromString(str) IsNot Nothing
    End Function

    ''' <summary>
    ''' Reads the whole file and decrypts it when a key is set; a missing file or a read or
    ''' decryption failure yields Nothing.
    ''' </summary>
    Private Function GetStringLogDataFromFile(filePath As String) As String
        Try
            With My.Computer.FileSystem
                If .FileExists(filePath) Then
                    If IsEncrypted Then
                        Return encrypter.Decrypt(.ReadAllText(filePath))
                    Else
                        Return .ReadAllText(filePath)
                    End If
                End If
            End With
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Private Function GetLogDataListFromFile(filePath As String) As List(Of LogData)
        Try
            ' Nothing when the file is missing, unreadable or not a valid JSON list of entries.
            Return GetLogDataListFromString(GetStringLogDataFromFile(filePath))
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Private Function IsValidLogDataFile(filePath As String) As Boolean
        Return GetLogDataListFromFile(filePath) IsNot Nothing
    End Function

    'Inizializzazione classe. La directory viene già testata per esistere prima di chiamare questo metodo
    Private Sub LogDirectoryInit()
        With My.Computer.FileSystem
            ' One timestamp is used for both today's key and the archive cut-offs, so they agree
            ' even across midnight.
            Dim now As Date = Date.Now
            'Aggiunta del log odierno
            Dim today As String = GetStringFromDate(now)
            ' Today's key is added empty only when its file exists, so the loop below fills it
            ' from disk; keys already in memory from entries logged before Directory was set are
            ' kept, and their file's entries are appended after them.
            If today IsNot Nothing AndAlso Not logList.ContainsKey(today) AndAlso .FileExists(GetLogFilePath(today)) Then logList.Add(today, New List(Of LogData))
            'Aggiunta dei log passati conservati nella directory
            Dim logCurrPath As String
            Dim logCurr As List(Of LogData)
            ' Only the list values change in this loop, not the dictionary, so enumerating Keys
            ' stays valid; an unreadable file is reported with its path and its day keeps only
            ' what is in memory.
            For Each logKey As String In logList.Keys
                logCurrPath = GetLogFilePath(logKey)
                If .FileExists(logCurrPath) Then
                    logCurr = GetLogDataListFromFile(logCurrPath)
                    If logCurr IsNot Nothing Then
                        logList(logKey).AddRange(logCurr)
                    Else
                        Me.Log(LogLevels.Error, "Logger", "LoadOld deserialization", New Exception(logCurrPath))
                    End If
                End If
            Next
            ' The add cut-off is today, so every earlier dated file is either archived or deleted
            ' and today's file stays loose for the writer.
            AddZipAndDeleteOld(Me.LogZipPath, Me.GetDateToDeleteBefore(now), now.Date)
        End With
    End Sub

    'Aggiunta e cancellazione dei vecchi file per la zip fornita
    Private Sub AddZipAndDeleteOld(zipPath As String, deleteBefore As Date, addBefore As Date, Optional deleteAdded As Boolean = True)
        Try
            With My.Computer.FileSystem
                Dim logName As String, logDate As Date?
                ' This constructor opens the archive when it exists and otherwise starts a new
                ' one; nothing reaches disk until Save.
                Using zip As New Ionic.Zip.ZipFile(zipPath)
                    zip.CompressionLevel = Ionic.Zlib.CompressionLevel.BestCompression
                    ' The same settings apply to entries added here and to the reads in AllLogs,
                    ' so both sides of the archive use encrypter.SecretKey.
                    If IsEncrypted Then
                        zip.Encryption = Ionic.Zip.EncryptionAlgorithm.WinZipAes256
                        zip.Password = encrypter.SecretKey
                    Else
                        zip.Encryption = Ionic.Zip.EncryptionAlgorithm.None
                        zip.Password = Nothing
                    End If
                    'Rimozione vecchi file nella zip
                    For Each entry In zip.Entries.ToList
                        Try
                            If entry IsNot Nothing Then
                                ' Only the first ten characters of the entry name are parsed; a
                                ' shorter name makes Substring throw and, like an unparsable one,
                                ' is reported and kept.
                                logDate = GetDateFromString(entry.FileName.Substring(0, "yyyy-MM-dd".Length))
                                If logDate IsNot Nothing Then
                                    If logDate < deleteBefore Then
                                        ' Enumerating a ToList copy lets entries be removed during
                                        ' the loop.
                                        zip.RemoveEntry(entry)
                                    End If
                                Else
                                    Throw New Exception("Error converting string to date")
                                End If
                            End If
                        Catch ex As Exception
                            Me.Log(LogLevels.Error, "Logger", "DeleteOld from zip" & If(entry IsNot Nothing, ": " & entry.FileName, ""), ex)
                        End Try
                    Next
                    'Inserimento nuovi file nella zip
                    For Each oldFilePath In .GetFiles(logDirectory, FileIO.SearchOption.SearchTopLevelOnly, "*-" & logFileName & ".log").ToList
                        Try
                            logName = .GetFileInfo(oldFilePath).Name
                            ' Example with a 7-day frequency on day D: a file dated D-10 is
                            ' deleted, one dated D-3 is archived, and D's own file is left alone.
                            logDate = GetDateFromString(logName.Substring(0, "yyyy-MM-dd".Length))
                            If logDate IsNot Nothing Then
                                ' Deletion is tested before archiving, so when the delete cut-off
                                ' is not earlier than the add cut-off (frequency 0), files are
                                ' deleted and none are archived.
                                If logDate < deleteBefore Then
                                    .DeleteFile(oldFilePath)
                                ElseIf logDate < addBefore Then
                                    ' Content is stored decrypted, since the zip's own encryption
                                    ' protects it; a file that cannot be read or decrypted is left
                                    ' on disk unarchived.
                                    Dim logContent As String = GetStringLogDataFromFile(oldFilePath)
                                    If logContent IsNot Nothing Then
                                        ' UpdateEntry replaces an already archived day rather than
                                        ' failing on a duplicate name. Written as UTF-8 without a
                                        ' BOM, the way the readers decode it.
                                        If Not zip.ContainsEntry(logName) Then
                                            zip.AddEntry(logName, logContent, New Text.UTF8Encoding(False))
                                        Else
                                            zip.UpdateEntry(logName, logContent, New Text.UTF8Encoding(False))
                                        End If
                                        ' ShipLogZip passes False so the loose day files stay in
                                        ' place for the live archive and the writer.
                                        If deleteAdded Then .DeleteFile(oldFilePath)
                                    End If
                                End If
                            Else
                                Throw New Exception("Error converting string to date")
                            End If
                        Catch ex As Exception
                            Me.Log(LogLevels.Error, "Logger", "AddOld to zip: " & oldFilePath, ex)
                        End Try
                    Next
                    ' All removals and additions are written in this one Save; if it throws, the
                    ' catch below handles the whole archive.
                    zip.Save()
                End Using
            End With
        Catch ex As Exception
            Me.Log(LogLevels.Error, "Logger", "Create/Save zip file: " & zipPath, ex)
            ' Only ShipLogZip's copy is discarded on failure, so the export reports it; the archive
            ' itself keeps the days archived earlier.
            If zipPath = LogZipTempPath Then My.Computer.FileSystem.DeleteFile(zipPath)
        End Try
    End Sub
#End Region

#Region "GetLogs"
    Public ReadOnly Property SessionKeys As String()
        Get
            SyncLock lock
                ' The day keys currently held in memory, not those in files or the archive.
                Return logList.Keys.ToArray
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property SessionLogs As LogData()
        Get
            SyncLock lock
                ' Flattens every in-memory day into one new array; each list is copied under the
                ' lock, so later logging does not change the result.
                Return logList.Values.Aggregate(Of List(Of LogData))(New List(Of LogData), _
                                                                     Function(lnew, elem)
                                                                         lnew.AddRange(elem.ToList)
                                                                         Return lnew
                                                                     End Function).ToArray
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property SessionLogsCount As Integer
        Get
            SyncLock lock
                ' Summed under the lock; ThreadSub compares this with the count WriteToFiles last
                ' returned to decide whether to write.
                Return logList.Values.Aggregate(Of Integer)(0, _
                                                            Function(count, elem)
                                                                Return count + elem.Count
                                                            End Function)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Merges in-memory entries with the archive; loose day files of past days that WriteToFiles
    ''' has dropped from memory but no archiving has yet picked up are not read. Failures do not
    ''' throw but come back as Critical entries in the list.
    ''' </summary>
    Public ReadOnly Property AllLogs(Optional toLocalTime As Boolean = True) As LogData()
        Get
            Dim list As New List(Of LogData)
            ' Held while the archive is read, so writes and archiving wait until the read ends.
            SyncLock lock
                Try
                    For Each valList In logList
                        list.AddRange(valList.Value)
                    Next
                    If My.Computer.FileSystem.FileExists(LogZipPath) Then
                        Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(LogZipPath)
                            If IsEncrypted Then
                                zip.Encryption = Ionic.Zip.EncryptionAlgorithm.WinZipAes256
                                zip.Password = encrypter.SecretKey
                            Else
                                zip.Encryption = Ionic.Zip.EncryptionAlgorithm.None
                                zip.Password = Nothing
                            End If
                            For Each entry In zip
                                Try
                                    If entry IsNot Nothing Then
                                        Using ms As New System.IO.MemoryStream
                                            entry.Extract(ms)
                                            ' Entries are decoded as UTF-8, matching how
                                            ' AddZipAndDeleteOld stores them; content that does
                                            ' not deserialize is skipped without a report.
                                            Dim content As List(Of LogData) = GetLogDataListFromString(Text.Encoding.UTF8.GetString(ms.ToArray))
                                            If content IsNot Nothing Then list.AddRange(content)
                                        End Using
                                    End If
                                Catch ex As Exception
                                    list.Add(New LogData With {.Level = LogLevels.Critical, .Class = "Logger", .Message = "Errore durante la lettura della entry dallo zip" & If(entry IsNot Nothing, ": " & entry.FileName, ""), .Time = Date.Now, .Ex = New LogExceptionData With {.Message = ex.Message, .Source = ex.Source, .StackTrace = ex.StackTrace}})
                                End Try
                            Next
                        End Using
                    End If
                    If toLocalTime Then
                        ' Applied to every collected entry, including the in-memory ones.
                        For Each item In list
                            item.Time = item.Time.ToLocalTime
                        Next
                    End If
                Catch ex As Exception
                    list.Add(New LogData With {.Level = LogLevels.Critical, .Class = "Logger", .Message = "Errore durante il caricamento dei log", .Time = Date.Now, .Ex = New LogExceptionData With {.Message = ex.Message, .Source = ex.Source, .StackTrace = ex.StackTrace}})
                End Try
            End SyncLock
            Return list.ToArray
        End Get
    End Property
#End Region

#Region "Logging"
    ''' <summary>
    ''' Each Log call creates one broker and one thread that builds the entry and hands it to
    ''' AddLog, so Log returns without waiting and entries can reach AddLog in a different order
    ''' than they were logged.
    ''' </summary>
    Private Class LogBroker
        Private lbThread As Threading.Thread
        Private lbLogger As Logger
        Private lbLevel As LogLevels
        Private lbClass As String
        Private lbMessage As String
        Private lbTime As Date
        Private lbException As Exception
        Private lbExData As LogExceptionData

        Public Sub New(logger As Logger, level As LogLevels, [class] As String, message As String)
            lbLogger = logger
            lbLevel = level
            lbClass = [class]
            lbMessage = message
            ' Taken on the caller's thread at construction, so the entry time is the Log call
            ' time, not the time it is stored.
            lbTime = Date.Now
            lbException = Nothing
            lbExData = Nothing
            ' Created here but started only by Start, after its culture is set.
            lbThread = New Threading.Thread(AddressOf Run)
        End Sub

        Public Sub New(logger As Logger, level As LogLevels, [class] As String, message As String, exception As Exception)
            Me.New(logger, level, [class], message)
            lbException = exception
        End Sub

        Public Sub New(logger As Logger, level As LogLevels, [class] As String, message As String, exData As LogExceptionData)
            Me.New(logger, level, [class], message)
            lbExData = exData
        End Sub

        Public Sub Start()
            Try
                ' A failure here is ignored and the thread is still started.
                lbThread.CurrentUICulture = New CultureInfo("en-US")
            Catch ex As Exception
                'Exceptions when using debugger
            End Try
            lbThread.Start()
        End Sub

        Private Sub Run()
            Dim lData As New LogData
            lData.Level = lbLevel
            lData.Time = lbTime
            lData.Class = lbClass
            lData.Message = lbMessage
            ' Follows only the InnerException chain: an exception with one inner yields Ex whose
            ' InnerEx is filled and whose InnerEx.InnerEx stays Nothing.
            If lbException IsNot Nothing Then
                lData.Ex = New LogExceptionData
                lData.Ex.Source = lbException.Source
                lData.Ex.Message = lbException.Message
                lData.Ex.StackTrace = lbException.StackTrace
                Dim innerEx As LogExceptionData = lData.Ex
                lbException = lbException.InnerException
                While lbException IsNot Nothing
                    innerEx.InnerEx = New LogExceptionData
                    innerEx.InnerEx.Source = lbException.Source
                    innerEx.InnerEx.Message = lbException.Message
                    innerEx.InnerEx.StackTrace = lbException.StackTrace
                    innerEx = innerEx.InnerEx
                    lbException = lbException.InnerException
                End While
            ElseIf lbExData IsNot Nothing Then
                ' A caller-supplied LogExceptionData is used as given, with no copy of inner
                ' exceptions.
                lData.Ex = lbExData
            End If
            ' Runs on the broker thread, which may wait here for the lock while a write or archive
            ' is in progress.
            lbLogger.AddLog(lData)
        End Sub
    End Class

    ''' <summary>
    ''' Scrive una nuova entry in questa sessione di Log.
    ''' </summary>
    Public Overloads Sub Log(level As LogLevels, [class] As String, message As String)
        ' The entry appears in memory only after the broker thread runs, so a read right after
        ' this call may not see it yet.
        Dim broker As New LogBroker(Me, level, [class], message)
        broker.Start()
    End Sub

    ''' <summary>
    ''' Scrive una nuova entry in questa sessione di Log. Specificare un'eccezione per creare un ExceptionData
    ''' </summary>
    Public Overloads Sub Log(level As LogLevels, [class] As String, message As String, exception As Exception)
        Dim broker As New LogBroker(Me, level, [class], message, exception)
        broker.Start()
    End Sub

    ''' <summary>
    ''' Scrive una nuova entry in questa sessione di Log. Specificare un ExceptionData
    ''' </summary>
    Public Overloads Sub Log(level As LogLevels, [class] As String, message As String, exceptionData As LogExceptionData)
        Dim broker As New LogBroker(Me, level, [class], message, exceptionData)
        broker.Start()
    End Sub

    Private Sub AddLog(logItem As LogData)
        ' Read through the property before taking the lock; the same value decides both the
        ' storing and the event.
        Dim storeLevel As LogLevels = Me.Level
        SyncLock lock
            If logItem.Level <= storeLevel Then
                ' Done before the key is built, so a bumped time decides the day: an entry stamped
                ' at 23:59:59.999 and bumped by 1 ms is filed under the next day.
                CheckLogTime(logItem)
                Dim itemKey As String = logItem.Time.ToString("yyyy-MM-dd", CultureInfo.CurrentCulture)
                If Not logList.ContainsKey(itemKey) Then logList.Add(itemKey, New List(Of LogData))
                logList.Item(itemKey).Add(logItem)
            End If
        End SyncLock
        ' The event is raised outside the lock, so a handler that reads the logger or logs again
        ' does not block other threads on it; a COMException from a handler is dropped without a
        ' report.
        If logItem.Level <= storeLevel Then
            Try
                RaiseEvent LogAdded(logItem)
            Catch ex2 As Runtime.InteropServices.COMException
            Catch ex As Exception
                ' A failure on the report of a failure is not reported again, so a handler that
                ' always throws adds one report per entry.
                If logItem.Class <> "Logger" OrElse logItem.Message <> "LogAdded Event" Then Me.Log(LogLevels.Critical, "Logger", "LogAdded Event", ex)
            End Try
        End If
    End Sub

    Private Sub CheckLogTime(logItem As LogData)
        ' Stamps older than two minutes before now are pruned on each call, keeping the set small.
        Dim logDeleteMs As Long = (Date.Now.Subtract(logTimesDeleteFreq)).ToTotalMillisecondSinceEpoch
        logTimes.RemoveWhere(Function(d) d < logDeleteMs)
        ' Example: two entries stamped at the same millisecond M; the first keeps M, the second
        ' moves to M+1, or further if M+1 is also taken.
        While logTimes.Contains(logItem.Time.ToTotalMillisecondSinceEpoch)
            logItem.Time = logItem.Time.AddMilliseconds(1)
        End While
        logTimes.Add(logItem.Time.ToTotalMillisecondSinceEpoch)
    End Sub

    Private Sub ThreadSub()
        ' Count of entries still held after the last write; starting at 0 means the first entry
        ' triggers a write.
        Dim lastSessionLogsCount As Integer = 0
        While threadOn
            Try
                ' Writes only when the held count has grown: after a write that left 5 entries,
                ' the next write waits for a sixth. With no directory WriteToFiles returns 0, so
                ' the write is retried every pass until Directory is set.
                If SessionLogsCount > lastSessionLogsCount Then
                    SyncLock lock
                        lastSessionLogsCount = WriteToFiles()
                    End SyncLock
                End If
                Threading.Thread.Sleep(WriteToFileFrequencyMs)
            Catch ex As Threading.ThreadInterruptedException
                ' Raised by the interrupt from Finish whether the thread is sleeping or waiting
                ' for the lock, and ends the loop.
                Exit While
            Catch ex As Exception
                ' Other failures are logged and the loop goes on after the usual sleep.
                Me.Log(LogLevels.Error, "Logger", "ThreadSub", ex)
            End Try
        End While
    End Sub

    Private Function WriteToFiles() As Integer
        If logDirectory IsNot Nothing Then
            Try
                Dim count As Integer = 0
                ' A ToList copy, because past days are removed from logList during the loop.
                For Each key As String In logList.Keys.ToList
                    Dim currFile As String = GetLogFilePath(key)
                    ' Each pass rewrites the whole day's list and overwrites the file, so a day
                    ' file always holds the complete JSON list for that day.
                    Dim content As String = JsonConvert.SerializeObject(logList(key), Formatting.None, jsonSettings)
                    If IsEncrypted Then content = encrypter.Encrypt(content)
                    My.Computer.FileSystem.WriteAllText(currFile, content, False)
                    Dim logSavedThread As New Threading.Thread(AddressOf LogSavedCallback)
                    ' The count is taken now, so handlers get the number of entries actually
                    ' written.
                    logSavedThread.Start(New Tuple(Of String, Integer)(currFile, logList(key).Count))
                    Dim logDate As Date? = GetDateFromString(key)
                    ' A day before today is written once more and then dropped from memory; e.g.
                    ' in the first pass after midnight, yesterday's key gets its final write and
                    ' is removed, while today's stays.
                    If logDate IsNot Nothing AndAlso Date.Now.Date > logDate Then
                        logList.Remove(key)
                        Continue For
                    End If
                    ' Counts only the days kept in memory, which is the value ThreadSub compares
                    ' against next time.
                    count += logList(key).Count
                Next
                Return count
            Catch ex As Exception
                ' On failure the method falls through and returns 0, so the next pass writes
                ' again.
                Me.Log(LogLevels.Error, "Logger", "WriteToFiles", ex)
            End Try
        End If
        Return 0
    End Function

    Private Sub LogSavedCallback(data As Tuple(Of String, Integer))
        Try
            ' Runs on its own thread per file, so a slow handler does not delay writing.
            RaiseEvent LogsSaved(data.Item1, data.Item2)
        Catch ex2 As Runtime.InteropServices.COMException
        Catch ex As Exception
            Me.Log(LogLevels.Critical, "Logger", "LogSavedCallback Event", ex)
        End Try
    End Sub

    Public Sub Finish(Optional level As LogLevels = 255, Optional [class] As String = "", Optional message As String = "")
        Try
            SyncLock lock
                ' Cleared under the lock so the writer cannot be inside a write when it stops.
                threadOn = False
                writeThread.Interrupt()
            End SyncLock
        Catch ex As Exception
        End Try
        Try
            'Nel caso avvenissero modifiche dopo l'interruzione del thread
            AddLog(New LogData With {.Level = level, .Class = [class], .Message = message, .Time = Date.Now})
            SyncLock lock
                ' Entries logged after this point stay in memory, since the writer no longer runs.
                WriteToFiles()
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Crea un file ZIP contenente i log sulla destinazione specificata.
    ''' </summary>
    Public Function ShipLogZip(directory As String) As Boolean
        With My.Computer.FileSystem
            Try
                ' Example: "D:/export" becomes "D:\export\"; a missing destination returns False
                ' before anything is copied or written.
                directory = directory.Replace("/", "\")
                If Right(directory, 1) <> "\" Then directory &= "\"
                If Not .DirectoryExists(directory) Then Return False
                SyncLock lock
                    ' With no log directory there are no day files or archive to export.
                    If logDirectory Is Nothing Then Return False
                    If .FileExists(LogZipPath) Then
                        ' The live archive is copied so the export can add today's file without
                        ' changing the archive itself.
                        .CopyFile(LogZipPath, LogZipTempPath, True)
                    End If
                    ' Flushes memory first so the copy includes the latest entries; it also drops
                    ' past days from memory as usual.
                    Me.WriteToFiles()
                    ' An add cut-off of Date.MaxValue takes every dated file, today's included,
                    ' and False keeps the loose files on disk; files older than the delete cut-off
                    ' are still deleted from the log directory.
                    AddZipAndDeleteOld(LogZipTempPath, GetDateToDeleteBefore(Date.Now), Date.MaxValue, False)
                    .MoveFile(LogZipTempPath, directory & logFileName & "-logs.zip", True)
                End SyncLock
                Return True
            Catch ex As Exception
                Me.Log(LogLevels.Critical, "Logger", "ShipLogZip", ex)
                Return False
            End Try
        End With
    End Function
#End Region

#Region "Shared Functions"
    ''' <summary>
    ''' Carica tutti log situati nei files specificati.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Shared Function LoadLogsFromFiles(files As String(), Optional key As String = Nothing, Optional toLocalTime As Boolean = True) As List(Of LogData)
        ' Can be used without an instance; the key is used both to decrypt day files and, as
        ' given, as the zip password. Missing paths are skipped silently and each failure becomes
        ' a Critical entry in the result.
        Dim ret As New List(Of LogData)
        Try
            Dim encrypter As Security.AesShaEncrypter = Nothing
            Dim data As List(Of LogData)
            If key IsNot Nothing AndAlso key <> "" Then encrypter = New Security.AesShaEncrypter(key)
            With My.Computer.FileSystem
                For Each file As String In files
                    If Not .FileExists(file) Then Continue For
                    Dim finfo As System.IO.FileInfo = .GetFileInfo(file)
                    ' The extension alone decides between archive and day file; any other
                    ' extension is read as a day file.
                    If finfo.Extension.ToLower = ".zip" Then
                        Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(file)
                            If encrypter IsNot Nothing Then
                                zip.Encryption = Ionic.Zip.EncryptionAlgorithm.WinZipAes256
                                zip.Password = key
                            Else
                                zip.Encryption = Ionic.Zip.EncryptionAlgorithm.None
                                zip.Password = Nothing
                            End If
                            For Each entry In zip
                                Try
                                    If entry IsNot Nothing Then
                                        Dim ms As New System.IO.MemoryStream
                                        entry.Extract(ms)
                                        data = GetLogDataListFromString(Text.Encoding.UTF8.GetString(ms.ToArray))
                                        ' Content that does not deserialize is turned into an
                                        ' exception so it is reported like a read failure.
                                        If data IsNot Nothing Then ret.AddRange(data) Else Throw New Exception("Errore nella deserializzazione della entry.")
                                    End If
                                Catch ex As Exception
                                    ret.Add(New LogData With {.Level = LogLevels.Critical, .Class = "Logger", .Message = "Errore durante la lettura della entry dallo zip: " & entry.FileName, .Time = Date.Now, .Ex = New LogExceptionData With {.Message = ex.Message, .Source = ex.Source, .StackTrace = ex.StackTrace}})
                                End Try
                            Next
                        End Using
                    Else
                        Try
                            Dim rawData As String = .ReadAllText(file)
                            If encrypter IsNot Nothing Then rawData = encrypter.Decrypt(rawData)
                            data = GetLogDataListFromString(rawData)
                            If data IsNot Nothing Then ret.AddRange(data) Else Throw New Exception("Errore nella deserializzazione del file.")
                        Catch ex As Exception
                            ret.Add(New LogData With {.Level = LogLevels.Critical, .Class = "Logger", .Message = "Errore durante la lettura del file: " & finfo.Name, .Time = Date.Now, .Ex = New LogExceptionData With {.Message = ex.Message, .Source = ex.Source, .StackTrace = ex.StackTrace}})
                        End Try
                    End If
                Next
            End With
            ' Applied once to every collected entry, from archives and day files alike.
            If toLocalTime Then
                For Each item In ret
                    item.Time = item.Time.ToLocalTime
                Next
            End If
        Catch ex As Exception
            ret.Add(New LogData With {.Level = LogLevels.Critical, .Class = "Logger", .Message = "Errore durante il caricamento dei log", .Time = Date.Now, .Ex = New LogExceptionData With {.Message = ex.Message, .Source = ex.Source, .StackTrace = ex.StackTrace}})
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Carica tutti log situati nei files specificati, in una LogsList
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Shared Function LoadLogsListFromFiles(files As String(), Optional key As String = Nothing, Optional toLocalTime As Boolean = True) As Dictionary(Of String, List(Of LogData))
        ' Same reading rules as LoadLogsFromFiles, but results are keyed by zip entry name or file
        ' name; archive entries use the day file's own name, so an archived day and its loose file
        ' share one key.
        Dim ret As New Dictionary(Of String, List(Of LogData))
        Try
            Dim encrypter As Security.AesShaEncrypter = Nothing
            Dim data As List(Of LogData)
            If key IsNot Nothing AndAlso key <> "" Then encrypter = New Security.AesShaEncrypter(key)
            With My.Computer.FileSystem
                For Each file As String In files
                    If Not .FileExists(file) Then Continue For
                    Dim finfo As System.IO.FileInfo = .GetFileInfo(file)
                    If finfo.Extension.ToLower = ".zip" Then
                        Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(file)
                            If encrypter IsNot Nothing Then
                                zip.Encryption = Ionic.Zip.EncryptionAlgorithm.WinZipAes256
                                zip.Password = key
                            Else
                                zip.Encryption = Ionic.Zip.EncryptionAlgorithm.None
                                zip.Password = Nothing
                            End If
                            For Each entry In zip
                                Try
                                    If entry IsNot Nothing Then
                                        Dim ms As New System.IO.MemoryStream
                                        entry.Extract(ms)
                                        data = GetLogDataListFromString(Text.Encoding.UTF8.GetString(ms.ToArray))
                                        If data IsNot Nothing Then
                                            ' For a shared name the longer list wins: if the
                                            ' archive holds 40 entries for a day and the loose
                                            ' file 55, the file's 55 are kept.
                                            If Not ret.ContainsKey(entry.FileName) Then
                                                ret.Add(entry.FileName, data)
                                            ElseIf data.Count > ret(entry.FileName).Count Then
                                                ret(entry.FileName) = data
                                            End If
                                        Else
                                            Throw New Exception("Errore nella deserializzazione della entry.")
                                        End If
                                    End If
                                Catch ex As Exception
                                    ' A failure entry is added only when the name is not present,
                                    ' so good data already read under that name is not replaced.
                                    If Not ret.ContainsKey(entry.FileName) Then ret.Add(entry.FileName, New List(Of LogData)({New LogData With {.Level = LogLevels.Critical, .Class = "Logger", .Message = "Errore durante la lettura della entry dallo zip: " & entry.FileName, .Time = Date.Now, .Ex = New LogExceptionData With {.Message = ex.Message, .Source = ex.Source, .StackTrace = ex.StackTrace}}}))
                                End Try
                            Next
                        End Using
                    Else
                        Try
                            Dim rawData As String = .ReadAllText(file)
                            If encrypter IsNot Nothing Then rawData = encrypter.Decrypt(rawData)
                            data = GetLogDataListFromString(rawData)
                            If data IsNot Nothing Then
                                If Not ret.ContainsKey(finfo.Name) Then
                                    ret.Add(finfo.Name, data)
                                ElseIf data.Count > ret(finfo.Name).Count Then
                                    ret(finfo.Name) = data
                                End If
                            Else
                                Throw New Exception("Errore nella deserializzazione del file.")
                            End If
                        Catch ex As Exception
                            If Not ret.ContainsKey(finfo.Name) Then ret.Add(finfo.Name, New List(Of LogData)({New LogData With {.Level = LogLevels.Critical, .Class = "Logger", .Message = "Errore durante la lettura del file: " & finfo.Name, .Time = Date.Now, .Ex = New LogExceptionData With {.Message = ex.Message, .Source = ex.Source, .StackTrace = ex.StackTrace}}}))
                        End Try
                    End If
                Next
            End With
            If toLocalTime Then
                For Each valList In ret.Values
                    For Each item In valList
                        item.Time = item.Time.ToLocalTime
                    Next
                Next
            End If
        Catch ex As Exception
            ' A failure outside the per-file handling is recorded under the key "Error".
            ret.Add("Error", New List(Of LogData)({New LogData With {.Level = LogLevels.Critical, .Class = "Logger", .Message = "Errore durante il caricamento dei log", .Time = Date.Now, .Ex = New LogExceptionData With {.Message = ex.Message, .Source = ex.Source, .StackTrace = ex.StackTrace}}}))
        End Try
        Return ret
    End Function
#End Region

End Class
End Namespace
