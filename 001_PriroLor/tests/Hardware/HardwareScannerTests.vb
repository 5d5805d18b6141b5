Imports System.Collections.Concurrent
Imports System.Threading
Imports PriroLor.IO.Hardware
Imports PriroLor.IO.Hardware.Lettore.Proscan
Imports PriroLor.IO.Hardware.Lettore.Proscan.Proscan
Imports PriroLor.IO.Hardware.Scanner

''' <summary>A scanner whose commands are collected; each is answered at once with Reply.</summary>
Public Class HardwareScanner
    Inherits ScannerN5600

    ''' <summary>
    ''' Every value passed to WriteCommand, in call order. A call that sends nothing leaves it
    ''' unchanged, so its length shows how many commands went out.
    ''' </summary>
    Public ReadOnly Sent As New List(Of String)
    ''' <summary>
    ''' The line handed to ReadCallback inside each WriteCommand, so the scanner sees its answer
    ''' before WriteCommand returns. Changing it between calls changes what later commands receive.
    ''' </summary>
    Public Reply As String

    ''' <summary>
    ''' Records the command and answers it at once instead of writing to a port. The cmd argument is
    ''' ignored and True is always returned, so any failure a caller reports comes from how it
    ''' handles Reply.
    ''' </summary>
    Public Overrides Function WriteCommand(value As String, Optional cmd As String = "M") As Boolean
        Sent.Add(value)
        ReadCallback(Reply)
        Return True
    End Function
End Class

''' <summary>
''' Proscan on the stand-in reader without a scanner: its frames, its Protected steps and its
''' worker. Events come as the code read or the read error's name.
''' </summary>
Public Class HardwareProscan
    Inherits Proscan

    ''' <summary>
    ''' Filled from WritePrimitiveHid, which can run on the worker thread started by RunWorker; the
    ''' concurrent queue lets Frames drain it from the test thread.
    ''' </summary>
    Public ReadOnly Written As New ConcurrentQueue(Of String)
    ''' <summary>
    ''' Holds code-read and read-error events as strings, so NextEvent can wait on them from the
    ''' test thread while the worker raises them.
    ''' </summary>
    Public ReadOnly Events As New BlockingCollection(Of String)

    ''' <summary>
    ''' Mode, mirror position and continuous delay are set through ItemSync before any reader is
    ''' opened. The mirror defaults to -1 and the continuous delay is always -1. Because the
    ''' handlers are attached here, every event raised later lands in Events.
    ''' </summary>
    Public Sub New(mode As ProscanMode, Optional mirror As Integer = -1)
        _modalitaLettura.ItemSync = mode
        _posizioneSpecchio.ItemSync = mirror
        _continuousDelay.ItemSync = -1
        AddHandler OnCodeRead, Sub(c) Events.Add(c)
        AddHandler OnReadError, Sub(e) Events.Add(e.ToString())
    End Sub

    ''' <summary>
    ''' Keeps at most the first eight bytes of each frame, joined as decimals, then lets the base
    ''' class do the real write, so the reply and its error handling are unchanged.
    ''' </summary>
    Protected Overrides Function WritePrimitiveHid(values As Byte(), numOfReads As Short, Optional sendEventBack As Boolean = True, Optional extErrorType As L2016ErrorType? = Nothing) As Byte()
        Written.Enqueue(String.Join(",", values.Take(8)))
        Return MyBase.WritePrimitiveHid(values, numOfReads, sendEventBack, extErrorType)
    End Function

    ''' <summary>
    ''' Drains the queue, so each frame is returned only once. Calling it clears what earlier steps
    ''' wrote, which the tests use to discard frames they do not check.
    ''' </summary>
    Public Function Frames() As String()
        Dim all As New List(Of String)
        Dim f As String = Nothing
        While Written.TryDequeue(f)
            all.Add(f)
        End While
        Return all.ToArray()
    End Function

    Public Function Connect() As Boolean
        Return OpenLettore()
    End Function

    ''' <summary>Ends the worker's loop, if running, and closes the reader.</summary>
    Public Sub Halt()
        ' Status is set before the reader is closed.
        Status = ProscanStatus.Deinizializzato
        CloseLettore()
    End Sub

    Public Function MoveMirror(target As Integer) As Boolean
        Return InitPosizioneSpecchio(target)
    End Function

    Public ReadOnly Property Stage As String
        Get
            ' The enum name lets tests compare the cycle step with plain strings such as
            ' "Lettura".
            Return [internal].ToString()
        End Get
    End Property

    Public ReadOnly Property Mirror As Integer?
        Get
            Return internalPosizioneSpecchio
        End Get
    End Property

    Public ReadOnly Property LastError As String
        Get
            ' Nothing when no error is recorded, otherwise the enum's name. After a successful
            ' step, Assert.Null shows that the error was cleared.
            Return If(lastProscanError Is Nothing, Nothing, lastProscanError.Value.ToString())
        End Get
    End Property

    Public Function Prendi() As Boolean
        Return DoPrendi()
    End Function

    Public Function Steps(n As Integer) As Boolean
        Return DoStep(n)
    End Function

    Public Function Print(text As String) As Boolean
        Return DoPrintText(text)
    End Function

    ''' <summary>Puts the cycle at the given step, as the worker would reach it, and runs one pass.</summary>
    Public Function RunStep(Optional [step] As String = Nothing) As String
        ' Enum.Parse throws for a name that is not in InternalStatus. A Nothing step leaves the
        ' cycle where the previous pass left it, so successive calls walk it one pass at a time.
        If [step] IsNot Nothing Then [internal] = [Enum].Parse(GetType(InternalStatus), [step])
        ExecStatus()
        Return [internal].ToString()
    End Function

    Public Function RunWorker() As Thread
        ' Status is set to Disattivato before ThreadSub starts. The caller must Halt and Join the
        ' returned thread, as the tests' Finally blocks do.
        Status = ProscanStatus.Disattivato
        Dim t As New Thread(AddressOf ThreadSub)
        t.Start()
        Return t
    End Function

    Public Sub ScannerReads(code As String)
        ScannerRead(code)
    End Sub

    Public Function NextEvent() As String
        Dim e As String = Nothing
        ' Waits at most five seconds. A Nothing result means no event arrived, so the comparing
        ' assertion fails instead of hanging.
        Events.TryTake(e, 5000)
        Return e
    End Function
End Class

Public Class HardwareScannerTests
    Public Sub New()
        Gate.Open()
    End Sub

    ' ScannerN5600.Open() and Proscan.Open look the scanner up through WMI, which Mono lacks.
    <Fact>
    Public Sub WithoutSerialPortsNothingOpens()
        ' Each call is expected to fail quietly, returning False or Nothing rather than throwing.
        Dim com As New SerialCom()
        Assert.False(com.Open("COM9", 9600))
        Assert.False(com.Write("x"))
        Assert.Null(com.Read())
        Assert.False(New PriroLor.IO.Hardware.Roulette.Roulette().Connetti("COM9", 1))
        Assert.False(New ScannerN5600().Open("COM9"))
    End Sub

    <Fact>
    Public Sub AGoodReadDelayIsKeptOnlyOnceTheScannerConfirmsIt()
        ' The reply repeats the exact command that MediumDelay sends, which is what counts as
        ' confirmation.
        Dim s As New HardwareScanner With {.Reply = "DLYGRD1000."}
        Dim passedOn As New List(Of String)
        AddHandler s.SerialRead, Sub(v) passedOn.Add(v)
        Assert.True(s.SetGoodReadDelay(ScannerN5600.N5600DelayType.MediumDelay))
        ' A second call for the delay already in force sends nothing and still returns True, as
        ' the single entry in Sent shows.
        Assert.True(s.SetGoodReadDelay(ScannerN5600.N5600DelayType.MediumDelay))
        Assert.Equal({"DLYGRD1000."}, s.Sent)
        ' The confirming line still reaches SerialRead subscribers.
        Assert.Equal({"DLYGRD1000."}, passedOn)
        Assert.Equal(ScannerN5600.N5600DelayType.MediumDelay, s.GoodReadDelay)
        ' Any other line does not confirm it: the call gives up after a second.
        s.Reply = "1234"
        Assert.False(s.SetGoodReadDelay(ScannerN5600.N5600DelayType.LongDelay))
        ' A failed call leaves GoodReadDelay at the last confirmed value.
        Assert.Equal(ScannerN5600.N5600DelayType.MediumDelay, s.GoodReadDelay)
        ' The Newland model is not sent the delay, and its replies carry the command back.
        s.PeripheralName = "NEWLAND NLS-EM2037V4"
        Assert.True(s.SetGoodReadDelay(ScannerN5600.N5600DelayType.NoDelay))
        ' The count stays 2, from MediumDelay and the failed LongDelay; nothing is added for
        ' NoDelay.
        Assert.Equal(2, s.Sent.Count)
        Dim n As New ScannerN5600 With {.PeripheralName = "NEWLAND NLS-EM2037V4"}
        n.StartReading()
        ' Checked on a plain ScannerN5600 that has no port open.
        Assert.Equal(ChrW(2) & ChrW(1) & "0000#SCNTRG1" & ChrW(6) & ";" & ChrW(3), n.BufToDiscard)
    End Sub

End Class

Public Class HardwareProscanTests
    Public Sub New()
        Gate.Open()
    End Sub

    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim limit = Now.AddSeconds(5)
        ' Polls every 10 ms and fails through Assert once five seconds pass, so a state that is
        ' never reached cannot hang the run.
        Do Until condition()
            Assert.True(Now < limit)
            Thread.Sleep(10)
        Loop
    End Sub

    <Fact>
    Public Sub OpeningTheReaderSetsTheMirrorAndItMovesRelativeToWhereItIs()
        Dim p As New HardwareProscan(ProscanMode.LetturaInternaCoda, 120)
        Try
            Assert.True(p.Connect())
            ' Opening writes two frames and leaves Mirror at the constructor's 120.
            Assert.Equal({"11,0,0,0,0,0,0,0", "12,1,2,0,0,0,0,0"}, p.Frames())
            Assert.Equal(120, p.Mirror)
            ' Down is the only way to go lower, then up again from 0.
            Assert.True(p.MoveMirror(50))
            ' Going down from 120 to 50 writes three frames, while going up from 50 to 80 writes
            ' two.
            Assert.Equal({"11,0,0,0,0,0,0,0", "13,0,0,0,0,0,0,0", "12,0,5,0,0,0,0,0"}, p.Frames())
            Assert.Equal(50, p.Mirror)
            Assert.True(p.MoveMirror(80))
            Assert.Equal({"11,0,0,0,0,0,0,0", "12,0,3,0,0,0,0,0"}, p.Frames())
            Assert.Equal(80, p.Mirror)
        Finally
            ' Runs even when an assertion fails, so the reader is always closed.
            p.Halt()
        End Try
    End Sub

    <Fact>
    Public Sub ReaderRepliesMapToProscanErrors()
        Dim p As New HardwareProscan(ProscanMode.LetturaInternaTesta)
        Try
            Assert.True(p.Connect())
            ' Drains the frames written while opening, so the later check sees only those from
            ' Prendi, Steps and Print.
            p.Frames()
            Assert.False(p.Prendi())
            Assert.Equal("NoPaper", p.LastError)
            ' A successful step clears the error left by Prendi.
            Assert.True(p.Steps(-600))
            Assert.Null(p.LastError)
            Assert.True(p.Print("AB" & vbCrLf & "C"))
            ' Lists, in order, everything written since the drain after Connect.
            Assert.Equal({"18,0,255,255,0,0,0,0", "17,0,0,6,0,0,0,0", "24,3,0,65,66,0,0,0", "24,3,0,67,0,0,0,0"}, p.Frames())
        Finally
            p.Halt()
        End Try
    End Sub

    <Fact>
    Public Sub ATicketThatCannotBeTakenIsReportedAndRejected()
        Dim p As New HardwareProscan(ProscanMode.LetturaInternaTesta)
        Try
            Assert.True(p.Connect())
            ' From PosizioneInserimento, one pass reaches Espulsione and raises BigliettoRimosso
            ' through OnReadError. Two further passes then bring the cycle to Disattivo and Status
            ' back to Disattivato.
            Assert.Equal("Espulsione", p.RunStep("PosizioneInserimento"))
            Assert.Equal("BigliettoRimosso", p.NextEvent())
            Assert.Equal(ProscanStatus.Espulsione, p.Status)
            Assert.Equal("AttendiEspulsione", p.RunStep())
            Assert.Equal("Disattivo", p.RunStep())
            Assert.Equal(ProscanStatus.Disattivato, p.Status)
            ' Contains checks only that this frame was written, not its position or count.
            Assert.Contains("20,20,0,0,0,0,0,0", p.Frames())
        Finally
            p.Halt()
        End Try
    End Sub

    <Fact>
    Public Sub AnExternalReadReportsTheScannedCodeAndCloses()
        Dim p As New HardwareProscan(ProscanMode.LetturaEsterna)
        Assert.True(p.Connect())
        Dim worker = p.RunWorker()
        Try
            ' Read returns at once. The worker moves the cycle to Lettura on its own thread, hence
            ' the WaitFor.
            Assert.Equal(ProscanResp.Ok, p.Read())
            WaitFor(Function() p.Stage = "Lettura")
            Assert.Equal(ProscanStatus.Lettura, p.Status)
            ' Ejecting is refused with StatoErrato while the cycle is reading.
            Assert.Equal(ProscanResp.StatoErrato, p.Eject())
            ' The code is reported through OnCodeRead. The worker then ends in Disattivato with
            ' LastReadCode kept.
            p.ScannerReads("CODE1")
            Assert.Equal("CODE1", p.NextEvent())
            WaitFor(Function() p.Status = ProscanStatus.Disattivato)
            Assert.Equal("CODE1", p.LastReadCode)
            Assert.Equal(ProscanResp.Ok, p.Close())
        Finally
            p.Halt()
            ' Fails the test if the worker does not leave its loop within five seconds of Halt.
            Assert.True(worker.Join(5000))
        End Try
    End Sub

    <Fact>
    Public Sub AnInternalReadWaitsForTheTicketUntilStopped()
        Dim p As New HardwareProscan(ProscanMode.LetturaInternaCoda)
        Assert.True(p.Connect())
        Dim worker = p.RunWorker()
        Try
            Assert.Equal(ProscanResp.Ok, p.Read())
            WaitFor(Function() p.Status = ProscanStatus.AttesaInserimento)
            ' Frames drains on every poll, so the frame has to appear among those written since
            ' the previous poll.
            WaitFor(Function() p.Frames().Contains("11,0,0,0,0,0,0,0"))
            ' Stop ends the wait for the ticket, and the cycle returns to Disattivato.
            Assert.Equal(ProscanResp.Ok, p.Stop())
            WaitFor(Function() p.Status = ProscanStatus.Disattivato)
            Assert.Equal(ProscanResp.Ok, p.Close())
        Finally
            p.Halt()
            Assert.True(worker.Join(5000))
        End Try
    End Sub
End Class
