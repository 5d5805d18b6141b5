Imports System.Collections.Concurrent
Imports BarcodeLib
Imports HidLibrary
Imports PriroLor.IO.Hardware.Lettore

''' <summary>
''' Lettore2016 on the stand-in reader, with its Protected members reached: the frames it writes,
''' the queue, the worker and MakeBarcode. Events come as the response data or the error type name.
''' </summary>
Public Class HardwareReader
    Inherits Lettore2016

    ''' <summary>
    ''' Filled from the L2016Response and L2016Error handlers; it blocks, so the test thread can
    ''' wait for events raised on the worker.
    ''' </summary>
    Public ReadOnly Events As New BlockingCollection(Of String)
    ''' <summary>
    ''' Holds each frame as its bytes joined by commas, in the order WritePrimitiveHid received
    ''' them, from whichever thread wrote.
    ''' </summary>
    Public ReadOnly Written As New ConcurrentQueue(Of String)
    ''' <summary>Runs on the worker before each primitive, holding cmdLock but not yet hidLock.</summary>
    Public BeforeWrite As Action(Of Byte())

    Public Sub New(Optional readTimeoutMs As Integer = 20000)
        ' Set before Start so that reads use it; AMissingReplyEndsInReadingTimeout passes 200 ms
        ' to reach the timeout quickly.
        hid_readTimeout = readTimeoutMs
        AddHandler L2016Response, Sub(t, d) Events.Add(d)
        AddHandler L2016Error, Sub(t, d) Events.Add(t.ToString())
    End Sub

    Protected Overrides Function WritePrimitiveHid(values As Byte(), numOfReads As Short, Optional sendEventBack As Boolean = True, Optional extErrorType As L2016ErrorType? = Nothing) As Byte()
        ' The frame is recorded before BeforeWrite and the base write, so it is kept even when the
        ' write fails.
        Written.Enqueue(String.Join(",", values))
        If BeforeWrite IsNot Nothing Then BeforeWrite(values)
        Return MyBase.WritePrimitiveHid(values, numOfReads, sendEventBack, extErrorType)
    End Function

    ''' <summary>One primitive on the caller's thread; only errors come as events.</summary>
    Public Function Send(values As Byte(), numOfReads As Short) As Byte()
        ' sendEventBack False keeps the reply out of Events, so the caller gets it as the return
        ' value instead.
        Return WritePrimitiveHid(values, numOfReads, False)
    End Function

    ''' <summary>Closes the device handle, as unplugging the reader leaves it.</summary>
    Public Sub Unplug()
        ' Taking hidLock stops the handle from closing in the middle of any read or write that
        ' holds the same lock.
        SyncLock hidLock
            hid_USB.CloseDevice()
        End SyncLock
    End Sub

    Public Function NextEvent(Optional timeoutMs As Integer = 5000) As String
        Dim e As String = Nothing
        ' TryTake leaves e as Nothing on timeout, and the tests read Nothing as "no further
        ' events".
        Events.TryTake(e, timeoutMs)
        Return e
    End Function

    ''' <summary>Waits (bounded) until the worker has taken every queued command.</summary>
    Public Sub WaitQueueTaken()
        ' Polls commandList under listLock every 10 ms for at most 5 s. An empty list means the
        ' worker has taken the commands, not that it has finished them, and the loop also returns
        ' at the deadline when the list is not empty.
        Dim limit = Now.AddSeconds(5)
        Do
            SyncLock listLock
                If commandList.Count = 0 Then Exit Do
            End SyncLock
            Threading.Thread.Sleep(10)
        Loop While Now < limit
    End Sub

    Public Sub Halt()
        Finish()
        ' Finish asks the worker to stop; the join fails the test if the worker has not ended
        ' within 5 s.
        If _thread IsNot Nothing Then Assert.True(_thread.Join(5000))
    End Sub

    ''' <summary>MakeBarcode's 80 bytes as the 640 pixels, "1" lit.</summary>
    Public Function Row(text As String, width As Byte, Optional alignment As AlignmentPositions = AlignmentPositions.LEFT) As String
        Dim bytes = MakeBarcode(text, width, TYPE.CODE128, alignment)
        If bytes Is Nothing Then Return Nothing
        ' Each byte becomes eight characters, high bit first, so 80 bytes give the 640-character
        ' row.
        Return String.Concat(bytes.Select(Function(b) Convert.ToString(b, 2).PadLeft(8, "0"c)))
    End Function
End Class

Public Class HardwareLettoreTests
    Public Sub New()
        Gate.Open()
    End Sub

    ''' <summary>
    ''' "Ok" goes out as 79 and 107, the ASCII codes of "O" and "k".
    ''' </summary>
    <Theory>
    <InlineData("Versione", "1,0,0,0,0,0,0,0", "1,1,1,0,0,0,0,0")>
    <InlineData("Input", "11,0,0,0,0,0,0,0", "11,1,1,0,0,1,1,25")>
    <InlineData("SpecchioSu", "12,2,5,0,0,0,0,0", "12,1,0,0,0,0,0,0")>
    <InlineData("SpecchioGiu", "13,0,0,0,0,0,0,0", "13,1,0,0,0,0,0,0")>
    <InlineData("Step", "17,0,1,2,3,4,55,0", "17,1,0,0,0,0,0,0")>
    <InlineData("Prendi", "18,5,9,8,0,0,0,0", "18,4,0,0,0,0,0,0")>
    <InlineData("Espelli", "19,7,0,0,0,0,0,0", "19,1,0,0,0,0,0,0")>
    <InlineData("Rigetta", "20,20,0,0,0,0,0,0", "20,1,0,0,0,0,0,0")>
    <InlineData("PrintString", "24,2,0,79,107", "24,1,0,0,0,0,0,0")>
    Public Sub EachPrimitiveIsWrittenToTheReaderAndAnswered(primitive As String, frame As String, response As String)
        Dim r As New HardwareReader()
        Try
            Assert.True(r.Start())
            Select Case primitive
                Case "Versione" : r.AddPrimitiveVersione()
                Case "Input" : r.AddPrimitiveInput()
                Case "SpecchioSu" : r.AddPrimitiveSpecchioSu(1250)
                Case "SpecchioGiu" : r.AddPrimitiveSpecchioGiu()
                Case "Step" : r.AddPrimitiveStep(1234, False, 200)
                Case "Prendi" : r.AddPrimitivePrendi(250, 9, 8)
                Case "Espelli" : r.AddPrimitiveEspelli(7)
                Case "Rigetta" : r.AddPrimitiveRigetta()
                Case "PrintString" : r.AddPrimitivePrintString("Ok")
            End Select
            ' Waiting for the reply first ensures the worker has written the frame; Single then
            ' checks that exactly one frame was written.
            Assert.Equal(response, r.NextEvent())
            Assert.Equal(frame, r.Written.Single())
        Finally
            r.Halt()
        End Try
    End Sub

    <Fact>
    Public Sub ABarcodeGoesOutInTwoHalvesAndOneTooWideIsAnError()
        Dim r As New HardwareReader()
        Try
            Assert.True(r.Start())
            r.AddPrintBarCode128("PRIRO", 60)
            ' The two barcode halves answer with 15 and 16, and their order in Events is not
            ' relied on.
            Assert.Equal({"15,1,0,0,0,0,0,0", "16,1,0,0,0,0,0,0"}, {r.NextEvent(), r.NextEvent()}.OrderBy(Function(s) s))
            Dim frames = r.Written.Select(Function(f) f.Split(","c)).ToArray()
            Assert.Equal({"15", "0"}, frames(0).Take(2))
            ' The second half carries the width, 60, in its second field, and every frame has 42
            ' fields.
            Assert.Equal({"16", "60"}, frames(1).Take(2))
            Assert.All(frames, Sub(f) Assert.Equal(42, f.Length))
            r.AddPrintBarCode128(New String("W"c, 60))
            ' Sixty "W"s at the default width do not fit, so an error event comes and no frame is
            ' written; Written still holds only the two earlier frames.
            Assert.Equal("BarcodePrintError", r.NextEvent())
            Assert.Equal(2, r.Written.Count)
        Finally
            r.Halt()
        End Try
    End Sub

    <Fact>
    Public Sub WithoutTheReaderStartFails()
        ' Every test shares this flag, so Finally sets it back even when an assertion fails.
        StandInReader.Connected = False
        Try
            Dim r As New HardwareReader()
            Assert.False(r.Start())
            Assert.False(r.HidInitialized)
        Finally
            StandInReader.Connected = True
        End Try
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub EmptyQueueRunsFirstAndDropsThePrimitivesOrEverything(all As Boolean)
        Dim r As New HardwareReader()
        Try
            ' All three commands are queued before Start, so the worker finds them together.
            r.AddPrimitiveVersione()
            r.AddPrintBarCode128("A")
            r.AddEmptyQueue(all)
            Assert.True(r.Start())
            r.WaitQueueTaken()
            r.AddPrimitiveSpecchioGiu()
            Dim seen As New List(Of String)
            Do
                ' Once the SpecchioGiu reply has been seen, stragglers get only 300 ms; a Nothing
                ' ends the loop.
                seen.Add(r.NextEvent(If(seen.Contains("13,1,0,0,0,0,0,0"), 300, 5000)))
            Loop While seen.Last() IsNot Nothing
            Assert.Contains("13,1,0,0,0,0,0,0", seen)
            ' The queued Versione is dropped in both cases, while the barcode's second half is
            ' answered only when all is False.
            Assert.DoesNotContain("1,1,1,0,0,0,0,0", seen)
            Assert.Equal(Not all, seen.Contains("16,1,0,0,0,0,0,0"))
        Finally
            r.Halt()
        End Try
    End Sub

    <Fact>
    Public Sub AMissingReplyEndsInReadingTimeout()
        Dim r As New HardwareReader(200)
        Try
            Assert.True(r.Start())
            ' Two reads are asked for but only one reply comes, so the second read ends after the
            ' 200 ms given to the constructor.
            r.AddPrimitive("1,0,0,0,0,0,0,0", 2)
            Assert.Equal("ReadingTimeout", r.NextEvent())
        Finally
            r.Halt()
        End Try
    End Sub

    <Fact>
    Public Sub SynchUsbInterruptsTheReadInProgressAndTheReaderGoesOn()
        Dim r As New HardwareReader()
        Try
            Assert.True(r.Start())
            r.AddPrimitive("1,0,0,0,0,0,0,0", 2)
            ' The wait lets the worker be inside the read for the missing second reply when
            ' SynchUsb is queued.
            r.WaitQueueTaken()
            r.AddSynchUsb()
            Assert.Equal("CommandInterrupt", r.NextEvent())
            r.AddPrimitiveVersione()
            ' After the interrupt, a new command is answered normally.
            Assert.Equal("1,1,1,0,0,0,0,0", r.NextEvent())
        Finally
            r.Halt()
        End Try
    End Sub

    <Fact>
    Public Sub AFailedReadIsAnErrorAndTheReaderGoesOn()
        Dim r As New HardwareReader()
        Try
            ' Send runs on the test thread with no worker started.
            Assert.NotNull(r.Send({1, 0, 0, 0, 0, 0, 0, 0}, 1))
            r.Unplug()
            ' With the handle closed, Send returns Nothing and the failure arrives as an error
            ' event.
            Assert.Null(r.Send({1, 0, 0, 0, 0, 0, 0, 0}, 1))
            Assert.Equal("InternalModuleError", r.NextEvent())
            ' The next Send is answered again after the failed one.
            Assert.Equal(New Byte() {1, 1, 1, 0, 0, 0, 0, 0}, r.Send({1, 0, 0, 0, 0, 0, 0, 0}, 1))
        Finally
            r.Halt()
        End Try
    End Sub

    ' The worker holds cmdLock while it runs a command: during a read that waits for a second reply,
    ' or between the two halves of a barcode.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub FinishEndsAtOnceWhileTheWorkerIsBusy(print As Boolean)
        Dim r As New HardwareReader()
        Dim busy As New Threading.ManualResetEventSlim()
        r.BeforeWrite = Sub(v)
                            ' Acts only on the frame the worker writes while busy: the second
                            ' barcode half (16) or the Versione frame (1).
                            If v(0) <> If(print, 16, 1) Then Return
                            busy.Set()
                            ' For the barcode, sleeping here holds the worker between the two
                            ' halves with cmdLock taken.
                            If print Then Threading.Thread.Sleep(300)
                        End Sub
        Assert.True(r.Start())
        If print Then r.AddPrintBarCode128("PRIRO", 60) Else r.AddPrimitive("1,0,0,0,0,0,0,0", 2)
        Assert.True(busy.Wait(5000))
        ' The extra 100 ms lets the worker reach its blocking part before Finish is called.
        Threading.Thread.Sleep(100)
        ' Finish must return within 3 s even though the worker still holds cmdLock.
        Assert.True(Task.Run(Function() r.Finish()).Wait(3000))
        r.Halt()
    End Sub

    ' "A" is 46 modules: start B, one symbol, check, stop; each begins and ends with a bar.
    <Theory>
    <InlineData(2, AlignmentPositions.LEFT, 0, 92)>
    <InlineData(0, AlignmentPositions.CENTER, 21, 598)>
    <InlineData(0, AlignmentPositions.RIGHT, 42, 598)>
    Public Sub MakeBarcodeStretchesTheModulesAndAlignsThemOnTheRow(width As Byte, alignment As AlignmentPositions, first As Integer, pixels As Integer)
        Dim row = New HardwareReader().Row("A", width, alignment)
        ' w is the number of pixels per module: 92 \ 46 = 2 for width 2, and width 0 stretches to
        ' 640 \ 46 = 13, the widest whole module that fits, giving 13 × 46 = 598.
        Dim w = pixels \ 46
        Assert.Equal(640, row.Length)
        ' Centred, the 598 lit pixels leave (640 − 598) / 2 = 21 pixels on the left;
        ' right-aligned, they leave 42.
        Assert.Equal(first, row.IndexOf("1"c))
        Assert.Equal(first + pixels - 1, row.LastIndexOf("1"c))
        ' Start B begins bar 2, space 1, bar 1.
        Assert.Equal(New String("1"c, 2 * w) & New String("0"c, w) & New String("1"c, w), row.Substring(first, 4 * w))
    End Sub

    ' n set-B characters give 35 + 11n modules.
    <Theory>
    <InlineData(55, 0, True)>
    <InlineData(56, 0, False)>
    <InlineData(4, 8, True)>
    <InlineData(4, 10, False)>
    Public Sub MakeBarcodeRefusesMoreThan640Pixels(length As Integer, width As Byte, fits As Boolean)
        ' 55 "W"s make 35 + 605 = 640 modules, which fit at one pixel each, while 56 make 651.
        ' Four make 79 modules, and 79 × 8 = 632 fits but 79 × 10 = 790 does not.
        Assert.Equal(fits, New HardwareReader().Row(New String("W"c, length), width) IsNot Nothing)
    End Sub
End Class
