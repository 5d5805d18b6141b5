Imports System.Collections.Concurrent
Imports System.Threading
Imports PriroLor.IO.Hardware.Roulette
Imports PriroLor.IO.Hardware.Roulette.Roulette

''' <summary>
''' A Roulette whose port is a flag and whose frames are collected instead of written. Events come
''' as "Sent X", "Received X" or "X Error".
''' </summary>
Public Class HardwareRoulette
    Inherits Roulette

    ''' <summary>
    ''' The four tables in order, so the LetturaCriptata test can rebuild the pointers and the
    ''' encoded reply from them.
    ''' </summary>
    Public Shared ReadOnly Tables As String() = {TABELLA1, TABELLA2, TABELLA3, TABELLA4}
    ''' <summary>
    ''' Every string passed to WriteLock, in order; it blocks, so the test can wait for frames the
    ''' loop thread writes.
    ''' </summary>
    Public ReadOnly Frames As New BlockingCollection(Of String)
    Public ReadOnly Events As New BlockingCollection(Of String)
    ''' <summary>
    ''' Backs Connected; tests set it to False to let the loop started by RunLoop end, then join its
    ''' thread.
    ''' </summary>
    Public Online As Boolean = True

    Public Sub New(Optional address As Byte = 0)
        ' The address shows as the second letter of each body: "SA" for address 0, "SC" for
        ' address 2.
        _deviceAddress = address
        AddHandler CommandSent, Sub(c) Events.Add("Sent " & c.ToString())
        AddHandler CommandReceived, Sub(c) Events.Add("Received " & c.ToString())
        AddHandler CommandError, Sub(c, e) Events.Add(c.ToString() & " " & e.ToString())
    End Sub

    Protected Overrides ReadOnly Property Connected As Boolean
        Get
            Return Online
        End Get
    End Property

    Protected Overrides Function WriteLock(value As String) As Boolean
        Frames.Add(value)
        ' Returning True lets SendCommand carry on as if the frame had gone out.
        Return True
    End Function

    ''' <summary>Sends the open command as ThreadSub would and returns its frame.</summary>
    Public Function SendOpen() As String
        ' A command must be open: this sends that command's code and parameters to the device
        ' address, then takes the frame it produced.
        With commandStatus.Item
            Assert.True(SendCommand(_deviceAddress, .Command.Value, .Params))
        End With
        Return Frames.Take()
    End Function

    ''' <summary>A reply framed by STX and ETX.</summary>
    Public Function Reply(body As String) As Boolean
        Return ParseInput(Chr(STX) & body & Chr(ETX))
    End Function

    ''' <summary>
    ''' No framing is added here, so replies missing STX or ETX can be tried.
    ''' </summary>
    Public Function Raw(frame As String) As Boolean
        Return ParseInput(frame)
    End Function

    Public ReadOnly Property OpenCommand As RouletteCommand?
        Get
            ' Nothing once a reply has completed the command, or when no command was opened.
            Return commandStatus.Item.Command
        End Get
    End Property

    Public ReadOnly Property Pointers As List(Of Byte)
        Get
            Return puntatoriLettura.Item
        End Get
    End Property

    Public Function RunLoop() As Thread
        ' ThreadSub runs until Online is False, and the caller joins the returned thread.
        Dim t As New Thread(AddressOf ThreadSub)
        t.Start()
        Return t
    End Function

    Public Function NextEvent(Optional timeoutMs As Integer = 5000) As String
        Dim e As String = Nothing
        Events.TryTake(e, timeoutMs)
        Return e
    End Function
End Class

''' <summary>RouletteManager with the values its base class keeps beside the settings file.</summary>
Public Class HardwareManager
    Inherits RouletteManager

    Public Online As Boolean = False

    Public Sub New(file As String)
        MyBase.New(file)
    End Sub

    Protected Overrides ReadOnly Property Connected As Boolean
        Get
            Return Online
        End Get
    End Property

    Public Function Reply(body As String) As Boolean
        Return ParseInput(Chr(STX) & body & Chr(ETX))
    End Function

    Public ReadOnly Property BasePolling As Integer
        Get
            ' Read from the base field rather than the public property, to show that a loaded file
            ' reaches the value the base class itself uses.
            Return _pollingMilliseconds.ItemSync
        End Get
    End Property

    Public ReadOnly Property BaseLetturaOk2Su3Encoder As Boolean
        Get
            Return _letturaOk2Su3Encoder.ItemSync
        End Get
    End Property

    Public Sub Plant(key As String, value As Object)
        ' Writes the key straight into the settings object and saves it, bypassing every property
        ' of the manager.
        settings.Item.JObj(key).Set(value)
        settings.Item.Save()
    End Sub
End Class

Public Class HardwareRouletteTests
    Public Sub New()
        Gate.Open()
    End Sub

    ' GetStati reply: flags at 5-8, 10-12, 14-16, 18-21; encoders at 23, 26, 29; results at 32, 35,
    ' 38; accelerometer X and Y at 41 and 46; button at 50 ("0" pressed).
    Private Shared Function Stati(r1 As String, r2 As String, r3 As String) As String
        ' With "17", "17", "09" the encoders read 12, 13 and 14 and the results 17, 17 and 9; X is
        ' "0123", Y is "-045", and the final "0" is the button.
        Return "IAZ1010Z011Z100Z0101Z12Z13Z14Z" & r1 & "Z" & r2 & "Z" & r3 & "Z0123Z-0450"
    End Function

    ''' <summary>
    ''' Runs f on the thread pool and fails if it has not finished within 5 s, so a call that blocks
    ''' fails the test instead of hanging it.
    ''' </summary>
    Private Shared Function Within(Of T)(f As Func(Of T)) As T
        Dim job = Task.Run(f)
        Assert.True(job.Wait(5000))
        Return job.Result
    End Function

    <Fact>
    Public Sub TheLoopSendsAWaitedCommandAndItsReplyCompletesIt()
        ' With polling at -1 the loop writes no status requests, so Frames holds only the frames
        ' of the command itself.
        Dim r As New HardwareRoulette(2) With {.PollingMilliseconds = -1}
        Dim loopThread = r.RunLoop()
        Try
            ' A synchronous Gira blocks until it is answered, so it runs on a task while the test
            ' plays the device.
            Dim gira = Task.Run(Function() r.Gira(True, 30, sync:=True))
            Dim frame As String = Nothing
            Assert.True(r.Frames.TryTake(frame, 5000))
            ' Chr(2) and Chr(3) are the STX and ETX that frame every message.
            Assert.Equal(Chr(2) & "SC0300" & Chr(3), frame)
            Assert.True(r.Reply("SC"))
            Assert.True(gira.Wait(5000) AndAlso gira.Result)
            ' The order of the Sent and Received events is not relied on.
            Assert.Equal({"Received Gira", "Sent Gira"}, {r.NextEvent(), r.NextEvent()}.OrderBy(Function(s) s))
            Dim status = r.Status
            Assert.True(status.MotorePiattoAttivo)
            Assert.Equal(CType(30, Byte?), status.PwmMotorePiatto)
            Assert.True(status.RotazionePiattoOraria)
        Finally
            ' Clearing the command and going offline let ThreadSub return, so the join succeeds.
            r.ClearCommand()
            r.Online = False
            Assert.True(loopThread.Join(5000))
        End Try
    End Sub

    <Fact>
    Public Sub AnUnansweredCommandIsSentMaxRetryTimesThenTimesOut()
        Dim r As New HardwareRoulette() With {.PollingMilliseconds = -1}
        Dim loopThread = r.RunLoop()
        Try
            ' Nothing answers, so two frames are written before the synchronous call gives up with
            ' False.
            Assert.False(Within(Function() r.GetVersione(2, 30, True)))
            Assert.Equal(2, r.Frames.Count)
            ' The SendTimeout error is one of the first three events, and its position among them
            ' is not relied on.
            Assert.Contains("GetVersione SendTimeout", {r.NextEvent(), r.NextEvent(), r.NextEvent()})
        Finally
            r.Online = False
            Assert.True(loopThread.Join(5000))
        End Try
    End Sub

    <Fact>
    Public Sub WithNoCommandOpenTheLoopPollsGetStati()
        ' With no command open, the loop asks for the status every 50 ms.
        Dim r As New HardwareRoulette() With {.PollingMilliseconds = 50}
        Dim loopThread = r.RunLoop()
        Try
            Dim frame As String = Nothing
            Assert.True(r.Frames.TryTake(frame, 5000))
            Assert.Equal(Chr(2) & "IA" & Chr(3), frame)
            ' A status reply sets StatiLetti, and the next poll still follows.
            Assert.True(r.Reply(Stati("17", "17", "17")))
            Assert.True(r.Status.StatiLetti)
            Assert.True(r.Frames.TryTake(frame, 5000))
            Assert.Equal(Chr(2) & "IA" & Chr(3), frame)
        Finally
            r.Online = False
            Assert.True(loopThread.Join(5000))
        End Try
    End Sub

    <Theory>
    <InlineData("AzzeraTilt", "AC", Nothing, Nothing)>
    <InlineData("Recupera", "UC", Nothing, Nothing)>
    <InlineData("Lancia", "LC", Nothing, Nothing)>
    <InlineData("Gira", "SC1201", "RotazionePiattoOraria", "False")>
    <InlineData("Ferma", "BC", "MotorePiattoAttivo", "False")>
    <InlineData("SetSerialNumber", "NC000042", "SerialNumber", "000042")>
    <InlineData("SetValoriTilt", "TC025007", "SogliaBolla", "7")>
    <InlineData("SetMotori", "OC011090", "MotoreLancioAttivo", "True")>
    <InlineData("SetPassoPasso", "MC10025", Nothing, Nothing)>
    <InlineData("SetLuci", "ZC00510", "LedPulsanteAcceso", "True")>
    <InlineData("GetVersione", "VC", "Versione", "0102")>
    <InlineData("GetStati", "IC", "StatiLetti", "True")>
    <InlineData("LetturaLibera", "QC", "ValoreLetturaLibera", "5")>
    Public Sub EachCommandGoesOutAsOneFrameAndItsReplyUpdatesStatus(command As String, body As String, field As String, value As String)
        Dim r As New HardwareRoulette(2)
        Select Case command
            Case "AzzeraTilt" : r.AzzeraTilt()
            Case "Recupera" : r.Recupera()
            Case "Lancia" : r.Lancia()
            Case "Gira" : r.Gira(False, 120)
            Case "Ferma" : r.Ferma()
            Case "SetSerialNumber" : r.SetSerialNumber(42)
            Case "SetValoriTilt" : r.SetValoriTilt(25, 7)
            Case "SetMotori" : r.SetMotori(True, False, True, 90)
            Case "SetPassoPasso" : r.SetPassoPasso(RouletteCommandPassoPasso.Indietro, 25)
            Case "SetLuci" : r.SetLuci(5, True, False)
            Case "GetVersione" : r.GetVersione()
            Case "GetStati" : r.GetStati()
            Case "LetturaLibera" : r.LetturaLibera()
        End Select
        Assert.Equal(Chr(2) & body & Chr(3), r.SendOpen())
        ' GetVersione's payload carries the version, "0102", first. "F" reads as 5, since letters
        ' stand for digits counted from "A" = 0, as the encrypted-reply test also builds them.
        Dim payload = If(command = "GetVersione", "0102000042", If(command = "LetturaLibera", "F", ""))
        ' The reply repeats the command letter and the address letter of the frame.
        Assert.True(r.Reply(body.Substring(0, 1) & "C" & payload))
        ' A matching reply closes the open command.
        Assert.Null(r.OpenCommand)
        Assert.Equal("Received " & command, r.NextEvent())
        ' CallByName reads the named Status property, and CStr turns it into text for the
        ' comparison.
        If field IsNot Nothing Then Assert.Equal(value, CStr(CallByName(r.Status, field, CallType.Get)))
    End Sub

    <Fact>
    Public Sub OnlyAWellFramedReplyToTheOpenCommandCompletesIt()
        Dim r As New HardwareRoulette()
        ' With no command open, a reply is refused.
        Assert.False(r.Reply("SA"))
        r.Gira(False, 120)
        ' A well-framed reply to a different command returns True but leaves Gira open.
        Assert.True(r.Reply("BA"))
        ' A frame missing its ETX, or its STX, is refused.
        Assert.False(r.Raw(Chr(2) & "SA"))
        Assert.False(r.Raw("SA" & Chr(3)))
        Assert.Equal(RouletteCommand.Gira, r.OpenCommand)
        Assert.False(r.Status.MotorePiattoAttivo)
        Assert.True(r.Reply("SA"))
        Assert.Null(r.OpenCommand)
        Assert.Equal("Received Gira", r.NextEvent())
        Assert.True(r.Status.MotorePiattoAttivo)
        ' Completing the command raised only that one event.
        Assert.Null(r.NextEvent(200))
    End Sub

    <Fact>
    Public Sub ANewCommandOverridesTheOpenOne()
        Dim r As New HardwareRoulette()
        Assert.True(r.Ferma())
        ' Opening Lancia while Ferma is open replaces it, and Ferma is reported with SendOverride.
        Assert.True(r.Lancia())
        Assert.Equal(RouletteCommand.Lancia, r.OpenCommand)
        Assert.Equal("Ferma SendOverride", r.NextEvent())
    End Sub

    <Fact>
    Public Sub PassoPassoMovesOnlyFromAKnownPositionAndNotBelowZero()
        Dim r As New HardwareRoulette()
        ' Avanti from the unknown position -1 stays at -1, Azzera sets 0, Avanti 100 gives 100,
        ' and Indietro 150 stops at 0 rather than -50.
        For Each [step] In {({RouletteCommandPassoPasso.Avanti, 100, -1}), ({RouletteCommandPassoPasso.Azzera, 0, 0}),
                            ({RouletteCommandPassoPasso.Avanti, 100, 100}), ({RouletteCommandPassoPasso.Indietro, 150, 0})}
            r.SetPassoPasso(CType([step](0), RouletteCommandPassoPasso), CShort([step](1)))
            Assert.True(r.Reply("MA"))
            Assert.Equal([step](2), CInt(r.Status.PosizionePassoPasso))
        Next
    End Sub

    <Fact>
    Public Sub GetStatiReadsEachSensorAtItsPlace()
        Dim r As New HardwareRoulette()
        ' The position is first set to 40, so that its reset by the zero sensor can be seen.
        r.SetPassoPasso(RouletteCommandPassoPasso.Azzera, 0)
        r.Reply("MA")
        r.SetPassoPasso(RouletteCommandPassoPasso.Avanti, 40)
        r.Reply("MA")
        Assert.True(r.Reply(Stati("17", "17", "09")))
        Dim s = r.Status
        ' The fourteen flags are the digits 1010, 011, 100 and 0101 of the reply, with each "1"
        ' read as True.
        Assert.Equal({True, False, True, False, False, True, True, True, False, False, False, True, False, True},
                     {s.SensoreStatoPallina1, s.SensoreStatoPallina2, s.SensoreStatoPallina3, s.SensorePallinaInCameraDiLancio,
                      s.SensoreStatoAzzeramento1, s.SensoreStatoAzzeramento2, s.SensoreStatoAzzeramento3,
                      s.SensoreStatoEncoder1, s.SensoreStatoEncoder2, s.SensoreStatoEncoder3,
                      s.SensoreTilt, s.SensorePistoneLancioOk, s.SensoreSollevamentoPiattoOk, s.SensoreZeroPassoPasso})
        ' The two-digit fields are read as numbers, so "09" becomes 9.
        Assert.Equal(New Byte() {12, 13, 14, 17, 17, 9}, {s.ValoreEncoder1, s.ValoreEncoder2, s.ValoreEncoder3, s.RisultatoEncoder1, s.RisultatoEncoder2, s.RisultatoEncoder3})
        ' "0123" gives 123 and "-045" gives -45; the last "0" means the button is pressed.
        Assert.Equal(New Short() {123, -45}, {s.ValoreAccelerometroX, s.ValoreAccelerometroY})
        Assert.True(s.PulsantePremuto)
        ' The zero sensor is on, so the stepper position tracked at 40 goes back to 0.
        Assert.Equal(0S, s.PosizionePassoPasso)
    End Sub

    <Theory>
    <InlineData("17", "17", "17", True, True, True)>
    <InlineData("17", "17", "99", True, True, False)>
    <InlineData("99", "36", "36", True, True, False)>
    <InlineData("05", "17", "99", True, False, False)>
    <InlineData("99", "99", "99", False, False, False)>
    Public Sub AReadingCountsWhenTheEncodersAgree(r1 As String, r2 As String, r3 As String, one As Boolean, two As Boolean, all As Boolean)
        For Each twoOfThree In {False, True}
            ' Each row is checked with two-of-three agreement both off and on.
            Dim r As New HardwareRoulette() With {.LetturaOk2Su3Encoder = twoOfThree}
            Assert.True(r.Reply(Stati(r1, r2, r3)))
            Dim s = r.Status
            ' "99" is no reading, as the last row shows, while "99", "36", "36" still has two
            ' readings that agree.
            Assert.Equal({one, two, all}, {s.AlmenoUnEncoderLetto, s.AlmenoDueEncoderLettiUguali, s.TuttiEncoderLettiUguali})
            ' LetturaEffettuata follows the two-agree flag when LetturaOk2Su3Encoder is set, and
            ' the all-agree flag otherwise.
            Assert.Equal(If(twoOfThree, two, all), s.LetturaEffettuata)
        Next
    End Sub

    <Fact>
    Public Sub ErroreHWNamesTheSensor()
        Dim r As New HardwareRoulette()
        ' The digit after "EA" chooses the sensor named in the error.
        Assert.True(r.Reply("EA1"))
        Assert.Equal("ErroreHW HW_SensoreRecupero", r.NextEvent())
        Assert.True(r.Reply("EA2"))
        Assert.Equal("ErroreHW HW_SensoreLancio", r.NextEvent())
    End Sub

    <Fact>
    Public Sub LetturaCriptataHidesItsPointersAndDecodesTheReplyWithThem()
        Dim r As New HardwareRoulette()
        ' Without a request sent there are no pointers to decode with.
        r.LetturaCriptata()
        Assert.False(r.Reply("RAAAAAAAAA"))
        Assert.Equal("LetturaCriptata RespParsing", r.NextEvent())

        r.LetturaCriptata()
        Dim frame = r.SendOpen()
        Assert.Equal(17, frame.Length)
        Dim t = HardwareRoulette.Tables
        ' The fifth character gives the first pointer as its distance from "A"; the second pointer
        ' is read at the offset that TABELLA1 gives at position p1.
        Dim p1 = AscW(frame(4)) - 65
        Dim p2 = AscW(frame(4 + CInt(Mid(t(0), p1, 1)))) - 65
        ' The class keeps those same two pointers for decoding the reply.
        Assert.Equal({p1, p2}, r.Pointers.Take(2).Select(Function(b) CInt(b)))
        ' 17 encoded: times the divisor, plus the offset, digits at the places TABELLA4 gives.
        Dim digits = CStr(17 * CInt(Mid(t(1), p2 * 2 - 1, 2)) + CInt(Mid(t(2), p2 * 2 - 1, 2))).PadLeft(3, "0"c)
        ' The five places that TABELLA4 does not name stay "A".
        Dim reply = "AAAAAAAA".ToCharArray()
        For k = 0 To 2
            ' Each digit d becomes the letter "A" + d, at the place TABELLA4 gives counted from 1,
            ' so 1 becomes "B".
            reply(CInt(Mid(t(3), p2 + k, 1)) - 1) = ChrW(65 + CInt(CStr(digits(k))))
        Next
        Assert.True(r.Reply("RA" & New String(reply)))
        ' Decoding with the same pointers gives back the 17 that was encoded.
        Assert.Equal(CByte(17), r.Status.ValoreLetturaCriptata)
        Assert.Equal(CByte(24), r.Status.NumeroLetturaCriptata)
    End Sub

    <Theory>
    <InlineData(0, 0)>
    <InlineData(1, 26)>
    <InlineData(36, 32)>
    <InlineData(37, 255)>
    Public Sub NumeroDaPosizioneFollowsTheWheel(posizione As Byte, numero As Byte)
        ' A position past the wheel, 37, gives 255.
        Assert.Equal(numero, New HardwareRoulette().NumeroDaPosizione(posizione))
    End Sub

    <Fact>
    Public Sub WithoutTheLoopASynchronousCommandFailsAtOnce()
        ' Offline, a synchronous command fails at once, Disconnetti succeeds, and no command is
        ' left open.
        Dim r As New HardwareRoulette() With {.Online = False}
        Assert.False(Within(Function() r.GetVersione(sync:=True)))
        Assert.True(Within(Function() r.Disconnetti()))
        Assert.Null(r.OpenCommand)
    End Sub

    <Fact>
    Public Sub AStoppedMacroKeepsItsPlaceUntilItsThreadEnds()
        ' A fresh file name for each run, deleted in Finally.
        Dim file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "HardwareRoulette" & Guid.NewGuid().ToString("N") & ".json")
        Dim gate As New ManualResetEventSlim()
        Try
            Dim m As New HardwareManager(file) With {.Online = True}
            Dim started As New BlockingCollection(Of RouletteManager.RouletteMacro)
            ' Each macro stops at its start until the gate opens, then cancels itself.
            AddHandler m.MacroStart, Sub(s, e)
                                         started.Add(e.Macro)
                                         gate.Wait(5000)
                                         e.Cancel = True
                                     End Sub
            Assert.True(m.Reply(Stati("17", "17", "17")))
            Assert.True(m.StartMacro(RouletteManager.RouletteMacro.Boot))
            Dim macro As RouletteManager.RouletteMacro
            Assert.True(started.TryTake(macro, 5000))
            ' StopMacro returns while the Boot thread is still waiting at its start.
            Assert.True(Within(Function() m.StopMacro()))
            Assert.False(m.MacroOn)
            ' The stopped macro's thread has not ended yet, so a new one cannot start beside it.
            Assert.False(m.StartMacro(RouletteManager.RouletteMacro.Partita))
            gate.Set()
            ' Once the gate is open, the second StopMacro returns with no macro left, and Partita
            ' can start.
            Assert.True(Within(Function() m.StopMacro()))
            Assert.Equal(RouletteManager.RouletteMacro.NoMacro, m.MacroTipo)
            Assert.True(m.StartMacro(RouletteManager.RouletteMacro.Partita))
            Assert.True(started.TryTake(macro, 5000))
            Assert.Equal(RouletteManager.RouletteMacro.Partita, macro)
        Finally
            gate.Set()
            System.IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub ManagerSettingsAreSavedToItsFileAndLoadedBack()
        Dim file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "HardwareRoulette" & Guid.NewGuid().ToString("N") & ".json")
        Try
            Dim first As New HardwareManager(file)
            ' The defaults that a new file gets.
            Assert.Equal({"COM1", "1", "1000", "250", "False"}, {first.ComPort, CStr(first.DeviceAddress), CStr(first.PortTimeout), CStr(first.PollingMilliseconds), CStr(first.LetturaOk2Su3Encoder)})
            ' A new file gets random macro parameters.
            Assert.InRange(first.Macro_VelocitaLancio, 180, 255)
            Assert.InRange(first.Macro_AttesaRecupero, 3000, 15000)
            first.ComPort = "COM7"
            first.DeviceAddress = 3
            first.PollingMilliseconds = 500
            first.LetturaOk2Su3Encoder = True
            ' RouletteID is planted in the file directly, bypassing every property of the manager.
            first.Plant("RouletteID", 9)

            Dim again As New HardwareManager(file)
            Assert.Equal({"COM7", "3", "500", "True"}, {again.ComPort, CStr(again.DeviceAddress), CStr(again.PollingMilliseconds), CStr(again.LetturaOk2Su3Encoder)})
            Assert.Equal(500, again.BasePolling)
            Assert.True(again.BaseLetturaOk2Su3Encoder)
            Assert.Equal(first.Macro_VelocitaLancio, again.Macro_VelocitaLancio)
            ' Once the second manager has loaded the file, the planted key is no longer in it.
            Assert.DoesNotContain("RouletteID", System.IO.File.ReadAllText(file))
            ' No port by that name here, so Connetti with the saved settings fails.
            Assert.False(again.Connetti())
        Finally
            System.IO.File.Delete(file)
        End Try
    End Sub
End Class
