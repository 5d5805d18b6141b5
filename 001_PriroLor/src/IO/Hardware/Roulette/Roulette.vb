' Drives a roulette controller over a serial port using STX/ETX-framed ASCII commands. Each public
' command method queues a single pending command in the shared commandStatus. The background
' ThreadSub, started by Connetti, sends that command again at each retry interval until a matching
' reply ends it or its sends run out, and polls with GetStati when nothing is pending.
' ReadDataReceived assembles incoming frames and hands them to ParseInput, which updates the
' shared RouletteStatus, ends the matching command and raises events on new threads. Synchronous
' calls wait in InitCommand until EndCommand writes a result into waitCmd. Connetti must run
' first, because only ThreadSub ever writes a command.
Option Compare Text

Imports System.IO.Ports
Imports PriroLor.Advance.Authentication
Imports PriroLor.IO.FileSystem.Logger


Namespace IO.Hardware.Roulette

    ''' <summary>
    ''' Talks to one device, at the address given to Connetti. It uses portLock, serialPort,
    ''' Connected, com and portLastRead, which it inherits from SerialCom.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class Roulette
        Inherits SerialCom

        ''' <summary>
        ''' Identifier passed to the authorization check in the constructor.
        ''' </summary>
        Public Const ClassId As String = "bda190f8-2135-4cd5-b371-39e7f3328dd4"
        Public Const InterfaceId As String = "865d48d8-bd84-4ab7-b101-8805ed7f5186"
        Public Const EventsId As String = "5e8cad06-7dd4-48ae-afc5-5f796d7ed355"

        ''' <summary>
        ''' Every outgoing frame is wrapped in STX…ETX, and ParseInput rejects any incoming frame
        ''' that does not start with STX and end with ETX.
        ''' </summary>
        Protected Const STX As Byte = &H2
        Protected Const ETX As Byte = &H3
        ''' <summary>
        ''' Connetti always opens the port at these settings through MyBase.Open, because the Open
        ''' override on this class throws.
        ''' </summary>
        Protected Const ROULETTE_BAUD_RATE As Integer = 9600
        Protected Const ROULETTE_HANDSHAKE As Handshake = Handshake.None
        ''' <summary>
        ''' The device address goes on the wire as a letter: address 0 is sent as 'A' and address 2
        ''' as 'C'. LetturaCriptata encodes its pointers the same way.
        ''' </summary>
        Protected Const DEVICE_ADDRESS_OFFSET As Byte = Asc("A")
        ''' <summary>
        ''' Default in milliseconds for the port read and write timeouts. ReadDataReceived also uses
        ''' it as the longest gap allowed between bytes of one frame.
        ''' </summary>
        Protected Const DEFAULT_PORT_TIMEOUT As Integer = 1000
        ''' <summary>
        ''' Default time in milliseconds after the last reply before ThreadSub sends another
        ''' GetStati while no command is pending.
        ''' </summary>
        Protected Const DEFAULT_POLLING_INTERVAL As Integer = 250
        ''' <summary>
        ''' MaxRetry caps how many times ThreadSub sends one command before it ends that command
        ''' with SendTimeout.
        ''' </summary>
        Protected Const DEFAULT_COMMAND_MAX_RETRY As Integer = 3
        ''' <summary>
        ''' Default gap between resends of a pending command. Recupera and SetPassoPasso use the
        ''' 30000 ms value below instead.
        ''' </summary>
        Protected Const DEFAULT_COMMAND_RETRY_INTERVAL As Integer = 1000
        Protected Const DEFAULT_COMMAND_RETRY_INTERVAL_LONG As Integer = 30000
        ''' <summary>
        ''' Defaults for SetValoriTilt. Each is sent as three digits, so 25 goes on the wire as
        ''' "025".
        ''' </summary>
        Protected Const DEFAULT_SOGLIA_TILT As Short = 25
        Protected Const DEFAULT_SOGLIA_BOLLA As Short = 20
        Protected Const MIN_VELOCITA_PER_GIRARE As Short = 25 'Applicato su un solo bastone, mai testato su altri, quindi è valore indicativo
        ''' <summary>
        ''' TABELLA1 through TABELLA4 are used only by LetturaCriptata. SendCommand reads single
        ''' digits from TABELLA1, while ParseInput reads two-digit pairs from TABELLA2 and TABELLA3
        ''' and single digits from TABELLA4, all indexed by the pointers chosen at send time.
        ''' </summary>
        Protected Const TABELLA1 As String = "857193481685782462867251743"
        Protected Const TABELLA2 As String = "2115131415010509141711192203071906012304051806210709"
        Protected Const TABELLA3 As String = "9725351415897545436794241983616739297136958243659173"
        Protected Const TABELLA4 As String = "85715348168574256286325174329"
        ''' <summary>
        ''' A reply character becomes a digit by subtracting the code of 'A', so 'A' gives 0 and 'D'
        ''' gives 3.
        ''' </summary>
        Protected Const LETTURA_OFFSET As Byte = Asc("A") 'la lettura in teoria è criptata, ma è un offset semplice
        Protected Const CASUAL_OFFSET As Byte = 25
        ''' <summary>
        ''' Holds 37 entries, indexed 0 to 36. NumeroDaPosizione_ returns the entry at the given
        ''' index.
        ''' </summary>
        Protected Shared ReadOnly numeriDaPosizione As New List(Of Byte)(New Byte() {0, 26, 3, 35, 12, 28, 7, 29, 18, 22, 9, 31, 14, 20, 1, 33, 16, 24, 5, 10, 23, 8, 30, 11, 36,
                                                                         13, 27, 6, 34, 17, 25, 2, 21, 4, 19, 15, 32})

        ''' <summary>
        ''' Sub-commands of SetPassoPasso. The value goes on the wire as one decimal digit, and
        ''' ParseInput uses it to update PosizionePassoPasso.
        ''' </summary>
        Public Enum RouletteCommandPassoPasso As Byte
            Avanti = 0
            Indietro = 1
            Azzera = 2
        End Enum
        ''' <summary>
        ''' Codes 1 to 3 come from the send side: the write failed, the sends ran out, or a new
        ''' command replaced a pending one. Code 11 comes from reply decoding, and codes 21 and 22
        ''' from the digit in an ErroreHW frame.
        ''' </summary>
        Public Enum RouletteCommandError As Byte
            SendError = 1
            SendTimeout = 2
            SendOverride = 3
            RespParsing = 11
            HW_SensoreRecupero = 21
            HW_SensoreLancio = 22
        End Enum
        ''' <summary>
        ''' Each value is the ASCII code of the letter sent right after STX. A reply echoes that
        ''' letter as its second character, and ParseInput maps it back to this enum. ErroreHW has
        ''' no send method and would reach SendCommand's Case Else, so it is only handled on
        ''' receive.
        ''' </summary>
        Public Enum RouletteCommand
            ErroreHW = Asc("E")
            AzzeraTilt = Asc("A")
            Recupera = Asc("U")
            Lancia = Asc("L")
            Gira = Asc("S")
            Ferma = Asc("B")
            SetSerialNumber = Asc("N")
            SetValoriTilt = Asc("T")
            SetMotori = Asc("O")
            SetPassoPasso = Asc("M")
            SetLuci = Asc("Z")
            GetVersione = Asc("V")
            GetStati = Asc("I")
            LetturaLibera = Asc("Q")
            LetturaCriptata = Asc("R")
        End Enum

        ''' <summary>
        ''' Holds the single pending command and its retry bookkeeping. Callers, ThreadSub and
        ''' ParseInput share it under commandStatus.Lock. When no command is pending, ThreadSub
        ''' reuses NextRetry and NumRetry for polling.
        ''' </summary>
        Protected Class RouletteCommandStatus

            Public Property Command As Nullable(Of RouletteCommand) = Nothing
            Public Property Params As Util.Json.JObj = Nothing
            Public Property NumRetry As Integer = 0
            Public Property MaxRetry As Integer = DEFAULT_COMMAND_MAX_RETRY
            Public Property NextRetry As Nullable(Of Date) = Nothing
            ''' <summary>
            ''' Milliseconds are converted to ticks: 1000 ms × 10,000 ticks per ms = 10,000,000
            ''' ticks, which is one second.
            ''' </summary>
            Public Property RetryInterval As New TimeSpan(DEFAULT_COMMAND_RETRY_INTERVAL * TimeSpan.TicksPerMillisecond)
            ''' <summary>
            ''' ParseInput sets this on every valid frame, and the polling branch of ThreadSub times
            ''' its next GetStati from it.
            ''' </summary>
            Public Property LastReadTime As Date = Date.MinValue

        End Class
        ''' <summary>
        ''' Supports at most one synchronous caller at a time. A non-Nothing Command makes every
        ''' other InitCommand call return False, and EndCommand fills Result to release the waiting
        ''' caller.
        ''' </summary>
        Protected Class RouletteWaitStatus

            Public Property Command As Nullable(Of RouletteCommand) = Nothing
            Public Property Result As Nullable(Of Boolean) = Nothing

        End Class

        ''' <summary>
        ''' These events are raised on newly started threads, so handlers may run at the same time
        ''' as each other and in a different order than the events occurred.
        ''' </summary>
        Public Event CommandSent(command As RouletteCommand)
        Public Event CommandReceived(command As RouletteCommand)
        Public Event CommandError(command As RouletteCommand, err As RouletteCommandError)

        ''' <summary>
        ''' loopThread.Lock serializes Connetti and Disconnetti. threadOn is set by ThreadSub
        ''' itself, so those two methods can wait until the thread is actually running or has
        ''' actually finished.
        ''' </summary>
        Protected loopThread As New Util.SelnoviaThreading.Sync(Of Threading.Thread)(Nothing)
        Protected threadOn As New Util.SelnoviaThreading.Sync(Of Boolean)(False)
        ''' <summary>
        ''' Reset to 0 by Disconnetti.
        ''' </summary>
        Protected _deviceAddress As Byte = 0
        ''' <summary>
        ''' Connetti and Disconnetti replace this with a new object. Callers read it only through
        ''' Status.
        ''' </summary>
        Protected rouletteStatus As New Util.SelnoviaThreading.Sync(Of RouletteStatus)(New RouletteStatus())
        Protected commandStatus As New Util.SelnoviaThreading.Sync(Of RouletteCommandStatus)(New RouletteCommandStatus())
        ''' <summary>
        ''' Holds the pointers chosen by the most recent LetturaCriptata send, which ParseInput
        ''' reads back to decode the reply. It is Nothing until the first such send.
        ''' </summary>
        Protected puntatoriLettura As New Util.SelnoviaThreading.Sync(Of List(Of Byte))(Nothing)
        ''' <summary>
        ''' Supplies the random pointers and filler letters for LetturaCriptata frames.
        ''' </summary>
        Protected casual As New Util.Misc.Casual()
        Protected waitCmd As New Util.SelnoviaThreading.Sync(Of RouletteWaitStatus)(New RouletteWaitStatus())

        ''' <summary>
        ''' Runs the authorization check, keyed on ClassId, when the object is created.
        ''' </summary>
        Public Sub New()
            PrireLia.IsAuthorized(ClassId)
        End Sub

#Region "Primi Metodi Esposti"

        ''' <summary>
        ''' Opening, closing, writing and reading through the base methods is blocked. The port
        ''' opens only through Connetti, which also starts ThreadSub, and writes go only through
        ''' WriteLock.
        ''' </summary>
        Public Overrides Function Open(com As String, baudRate As Integer, Optional handshake As Integer = 2) As Boolean
            Throw New NotImplementedException("Impossibile chiamare questa procedura della classe base da questa istanza")
        End Function

        Public Overrides Function Close() As Boolean
            Throw New NotImplementedException("Impossibile chiamare questa procedura della classe base da questa istanza")
        End Function

#End Region

#Region "Comunicazione seriale generica"


        Public Overrides Function Write(value As String) As Boolean
            Throw New NotImplementedException("Impossibile chiamare questa procedura della classe base da questa istanza")
        End Function

        ''' <summary>
        ''' Writes under portLock, the same lock ReadDataReceived holds while it reads, so a send
        ''' never falls in the middle of a frame read. It returns False when the port is not
        ''' connected or the write throws (which is logged), and ThreadSub turns that False into a
        ''' SendError event.
        ''' </summary>
        Protected Overridable Function WriteLock(value As String) As Boolean
            SyncLock portLock
                If Connected Then
                    Try
                        serialPort.Write(value)
                    Catch ex As Exception
                        Log(Logger.LogLevels.Exception, "Roulette", "WriteLock", New Exception("Errore nella scrittura sulla porta " & com & If(value Is Nothing, "", ": " & value), ex))
                        Return False
                    End Try
                    Return True
                Else
                    Return False
                End If
            End SyncLock
        End Function

        ''' <summary>
        ''' Nothing needs to happen after a write.
        ''' </summary>
        Protected Overrides Sub WriteCallback(value As String)

        End Sub

        ''' <summary>
        ''' The value from SerialCom can be read, but the setter throws, so it cannot be changed
        ''' through this class.
        ''' </summary>
        Public Overrides Property ReadOnDataReceived As Boolean
            Get
                Return MyBase.ReadOnDataReceived
            End Get
            Set(value As Boolean)
                Throw New NotImplementedException("Questa proprietà della classe base è ReadOnly in questa istanza")
            End Set
        End Property

        ''' <summary>
        ''' Collects one frame under portLock, byte by byte, until it reads ETX, ReadByte returns
        ''' -1, or PortTimeout ms pass with no new byte. A frame cut short still goes to ParseInput,
        ''' which logs it and rejects it because it lacks the closing ETX.
        ''' </summary>
        Protected Overrides Sub ReadDataReceived()
            Dim dataRead As String = Nothing
            SyncLock portLock
                If Connected Then
                    If serialPort.BytesToRead > 0 Then
                        Try
                            ' Deadline for the next byte. It is moved forward each time a byte
                            ' arrives, so a slow but steady stream is never cut off.
                            Dim nowTimeout As Date = Now.AddMilliseconds(PortTimeout)
                            Do
                                If serialPort.BytesToRead > 0 Then
                                    Dim t As Integer = serialPort.ReadByte
                                    If t = -1 Then Exit Do
                                    ' A '%' throws away everything read so far and starts the
                                    ' buffer at '%'. The result does not start with STX, so
                                    ' ParseInput rejects it.
                                    If t = Asc("%") Then dataRead = ""
                                    ' The first append turns the Nothing buffer into text, so a
                                    ' frame with no '%' starts with its first byte.
                                    dataRead &= Chr(t)
                                    If t = ETX Then Exit Do
                                    nowTimeout = Now.AddMilliseconds(PortTimeout)
                                Else
                                    If Now > nowTimeout Then Exit Do
                                    ' Sleeps briefly between checks while the buffer is empty, so
                                    ' the wait does not spin the CPU until the deadline.
                                    Threading.Thread.Sleep(10)
                                End If
                            Loop
                        Catch ex As Exception
                            Log(Logger.LogLevels.Exception, "Roulette", "ReadDataReceived", New Exception(If(dataRead, "Nothing"), ex))
                            ' After an exception the partial data is discarded, so nothing is
                            ' stored or parsed.
                            dataRead = Nothing
                        End Try
                    End If
                End If
            End SyncLock

            If dataRead IsNot Nothing Then
                ' The raw frame is stored before decoding. ParseInput runs after portLock is
                ' released, so ThreadSub can write while a reply is being decoded.
                portLastRead.ItemSync = dataRead
                ParseInput(dataRead)
            End If
        End Sub

        'Uso il comando Read della classe base solo internamente alla SerialCom
        Public Overrides Function Read() As String
            Throw New NotImplementedException("Impossibile chiamare questa procedura della classe base da questa istanza")
        End Function

        Protected Overrides Sub ReadCallback(value As String)

        End Sub

#End Region

#Region "Operative Methods"

        ''' <summary>
        ''' Runs under loopThread.Lock. It opens the port, applies the timeouts, resets the status,
        ''' and starts ThreadSub if it is not already running. It then sends four startup commands
        ''' synchronously, each tried up to 5 times 200 ms apart. It returns True as soon as the
        ''' port opens, whatever those commands return.
        ''' </summary>
        Public Function Connetti(comPort As String, deviceAddress As Byte) As Boolean
            SyncLock loopThread.Lock
                If MyBase.Open(comPort, ROULETTE_BAUD_RATE, ROULETTE_HANDSHAKE) Then
                    WriteTimeout = PortTimeout
                    ReadTimeout = PortTimeout
                    _deviceAddress = deviceAddress
                    SyncLock rouletteStatus.Lock
                        rouletteStatus.Item = New RouletteStatus()
                        rouletteStatus.Item.ComPort = comPort
                        rouletteStatus.Item.DeviceAddress = deviceAddress
                    End SyncLock

                    ' A thread that is still running from an earlier connection is reused instead
                    ' of being started a second time.
                    If Not threadOn.ItemSync Then
                        loopThread.Item = New Threading.Thread(AddressOf Me.ThreadSub)
                        loopThread.Item.Start()
                        ' Waits until ThreadSub is running, because it is the only code that
                        ' sends. Without this wait the synchronous commands below would never be
                        ' sent.
                        While Not threadOn.ItemSync
                            Threading.Thread.Sleep(10)
                        End While
                    End If

                    ' In order: read the version, turn all motors off, turn clockwise at the
                    ' minimum speed, and set the platter LEDs to 30. Each call blocks until it is
                    ' answered or its sends run out.
                    GetVersione(5, 200, True)
                    SetMotori(False, False, False, 0, 5, 200, True)
                    Gira(True, MIN_VELOCITA_PER_GIRARE, 5, 200, True)
                    SetLuci(30, False, False, 5, 200, True)
                    Return True
                Else
                    Return False
                End If
            End SyncLock
        End Function

        ''' <summary>
        ''' The startup commands in the inner call run before the new polling value is set, so they
        ''' use the previous one.
        ''' </summary>
        Public Function Connetti(comPort As String, deviceAddress As Byte, pollingMilliseconds As Integer) As Boolean
            If Connetti(comPort, deviceAddress) Then
                Me.PollingMilliseconds = pollingMilliseconds
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Setting PortTimeout first means the inner Connetti applies the new value to the port
        ''' timeouts and to the frame-read gap.
        ''' </summary>
        Public Function Connetti(comPort As String, deviceAddress As Byte, pollingMilliseconds As Integer, portTimeout As Integer) As Boolean
            Me.PortTimeout = portTimeout
            Return Connetti(comPort, deviceAddress, pollingMilliseconds)
        End Function

        ''' <summary>
        ''' Clears any pending command, so a waiting synchronous caller gets False. It then sends a
        ''' stop and turns the lights off, both synchronously, and closes the port. If Close fails
        ''' it returns False and ThreadSub keeps running.
        ''' </summary>
        Public Function Disconnetti() As Boolean
            SyncLock loopThread.Lock
                ClearCommand()

                Ferma(5, 200, True)
                SetLuci(0, False, False, 5, 200, True)

                If MyBase.Close() Then
                    ' ThreadSub loops only while the port is connected, so it ends on its next
                    ' pass after Close. This loop waits for its Finally block to clear threadOn.
                    While threadOn.ItemSync
                        Threading.Thread.Sleep(10)
                    End While
                    _deviceAddress = 0
                    SyncLock rouletteStatus.Lock
                        rouletteStatus.Item = New RouletteStatus()
                    End SyncLock
                    loopThread.Item = Nothing
                    Return True
                Else
                    Return False
                End If
            End SyncLock
        End Function

#End Region

#Region "Property"

        ''' <summary>
        ''' Returns True when the port is open and a status reply has been decoded since the status
        ''' was last reset. Otherwise it sends GetStati synchronously, which blocks the caller and
        ''' returns False at once if another synchronous call is already waiting. A GetStati error
        ''' clears StatiLetti, so the next read asks again.
        ''' </summary>
        Public ReadOnly Property RoulletteConnected As Boolean
            Get
                If MyBase.IsConnected Then
                    SyncLock rouletteStatus.Lock
                        If rouletteStatus.Item.StatiLetti Then Return True
                    End SyncLock
                    Return GetStati(DEFAULT_COMMAND_MAX_RETRY, DEFAULT_COMMAND_RETRY_INTERVAL, True)
                Else
                    Return False
                End If

            End Get
        End Property

        ''' <summary>
        ''' The setter also pushes the value to the base WriteTimeout and ReadTimeout.
        ''' ReadDataReceived reads it for the longest gap allowed between bytes.
        ''' </summary>
        Public Overridable Property PortTimeout As Integer
            Get
                Return _portTimeout.ItemSync
            End Get
            Set(value As Integer)
                _portTimeout.ItemSync = value
                WriteTimeout = value
                ReadTimeout = value
            End Set
        End Property
        Protected _portTimeout As New Util.SelnoviaThreading.Sync(Of Integer)(DEFAULT_PORT_TIMEOUT)

        ''' <summary>
        ''' ThreadSub polls only while this is 0 or more. At 0 it sends a new GetStati as soon as
        ''' each reply arrives. ParseInput raises CommandReceived for a status reply nobody asked
        ''' for only while this is above 0.
        ''' </summary>
        Public Overridable Property PollingMilliseconds As Integer
            Get
                Return _pollingMilliseconds.ItemSync
            End Get
            Set(value As Integer)
                _pollingMilliseconds.ItemSync = value
            End Set
        End Property
        Protected _pollingMilliseconds As New Util.SelnoviaThreading.Sync(Of Integer)(DEFAULT_POLLING_INTERVAL)

        ''' <summary>
        ''' When True, LetturaEffettuata needs only two matching encoder results of 36 or less. When
        ''' False, all three must match.
        ''' </summary>
        Public Overridable Property LetturaOk2Su3Encoder As Boolean
            Get
                Return _letturaOk2Su3Encoder.ItemSync
            End Get
            Set(value As Boolean)
                _letturaOk2Su3Encoder.ItemSync = value
            End Set
        End Property
        Protected _letturaOk2Su3Encoder As New Util.SelnoviaThreading.Sync(Of Boolean)(False)


        ''' <summary>
        ''' Clone is called under rouletteStatus.Lock, so it never runs while ParseInput is writing
        ''' fields.
        ''' </summary>
        Public ReadOnly Property Status As RouletteStatus
            Get
                SyncLock rouletteStatus.Lock
                    Return rouletteStatus.Item.Clone()
                End SyncLock
            End Get
        End Property

        <System.Runtime.InteropServices.ComVisible(False)>
        Public Shared Function NumeroDaPosizione_(posizione As Byte) As Byte
            If posizione <= 36 Then
                Return numeriDaPosizione(posizione)
            Else
                Return 255
            End If
        End Function

        Public Function NumeroDaPosizione(posizione As Byte) As Byte
            Return NumeroDaPosizione_(posizione)
        End Function

#End Region

#Region "Operative Commands"

        ''' <summary>
        ''' Ends the pending command without an error event, and a waiting synchronous caller
        ''' returns False. It always returns True.
        ''' </summary>
        Public Function ClearCommand() As Boolean
            SyncLock commandStatus.Lock
                EndCommand(Nothing)
            End SyncLock
            Return True
        End Function

        ''' <summary>
        ''' Every command wrapper goes through InitCommand. An asynchronous call returns True once
        ''' the command is queued. A synchronous call returns True only when a matching reply is
        ''' decoded without error. Both return False while another synchronous call is waiting.
        ''' </summary>
        Public Function AzzeraTilt(Optional maxRetry As Integer = DEFAULT_COMMAND_MAX_RETRY, Optional retryIntervalMs As Integer = DEFAULT_COMMAND_RETRY_INTERVAL, Optional sync As Boolean = False) As Boolean
            Return InitCommand(RouletteCommand.AzzeraTilt, Nothing, maxRetry, retryIntervalMs, sync)
        End Function
        ''' <summary>
        ''' Uses the 30000 ms interval, so an unanswered Recupera is resent only every 30 seconds.
        ''' </summary>
        Public Function Recupera(Optional maxRetry As Integer = DEFAULT_COMMAND_MAX_RETRY, Optional retryIntervalMs As Integer = DEFAULT_COMMAND_RETRY_INTERVAL_LONG, Optional sync As Boolean = False) As Boolean
            Return InitCommand(RouletteCommand.Recupera, Nothing, maxRetry, retryIntervalMs, sync)
        End Function
        Public Function Lancia(Optional maxRetry As Integer = DEFAULT_COMMAND_MAX_RETRY, Optional retryIntervalMs As Integer = DEFAULT_COMMAND_RETRY_INTERVAL, Optional sync As Boolean = False) As Boolean
            Return InitCommand(RouletteCommand.Lancia, Nothing, maxRetry, retryIntervalMs, sync)
        End Function
        ''' <summary>
        ''' A speed below MIN_VELOCITA_PER_GIRARE returns False without queuing anything. The speed
        ''' is sent as three digits, so 40 becomes "040". The direction is "0" when orario is True
        ''' and "1" otherwise.
        ''' </summary>
        Public Function Gira(orario As Boolean, velocita As Byte, Optional maxRetry As Integer = DEFAULT_COMMAND_MAX_RETRY, Optional retryIntervalMs As Integer = DEFAULT_COMMAND_RETRY_INTERVAL, Optional sync As Boolean = False) As Boolean
            If velocita >= MIN_VELOCITA_PER_GIRARE Then
                Dim params As New Util.Json.JObj
                params("Velocita").Set(Right("000" & velocita.ToString, 3))
                params("Senso").Set(If(orario, "0", "1"))
                Return InitCommand(RouletteCommand.Gira, params, maxRetry, retryIntervalMs, sync)
            Else
                Return False
            End If
        End Function

        Public Function Ferma(Optional maxRetry As Integer = DEFAULT_COMMAND_MAX_RETRY, Optional retryIntervalMs As Integer = DEFAULT_COMMAND_RETRY_INTERVAL, Optional sync As Boolean = False) As Boolean
            Return InitCommand(RouletteCommand.Ferma, Nothing, maxRetry, retryIntervalMs, sync)
        End Function

        ''' <summary>
        ''' Accepts 0 to 999999 and pads the number to six digits, so 1234 is sent as "001234". Any
        ''' other value returns False.
        ''' </summary>
        Public Function SetSerialNumber(serialNumber As Integer, Optional maxRetry As Integer = DEFAULT_COMMAND_MAX_RETRY, Optional retryIntervalMs As Integer = DEFAULT_COMMAND_RETRY_INTERVAL, Optional sync As Boolean = False) As Boolean
            If serialNumber >= 0 AndAlso serialNumber <= 999999 Then
                Dim params As New Util.Json.JObj
                params("SerialNumber").Set(Right("000000" & serialNumber.ToString, 6))
                Return InitCommand(RouletteCommand.SetSerialNumber, params, maxRetry, retryIntervalMs, sync)
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Both thresholds must be between 0 and 999. They are sent as three digits each, tilt
        ''' first.
        ''' </summary>
        Public Function SetValoriTilt(Optional sogliaTilt As Short = DEFAULT_SOGLIA_TILT, Optional sogliaBolla As Short = DEFAULT_SOGLIA_BOLLA, Optional maxRetry As Integer = DEFAULT_COMMAND_MAX_RETRY, Optional retryIntervalMs As Integer = DEFAULT_COMMAND_RETRY_INTERVAL, Optional sync As Boolean = False) As Boolean
            If sogliaTilt >= 0 AndAlso sogliaTilt <= 999 AndAlso sogliaBolla >= 0 AndAlso sogliaBolla <= 999 Then
                Dim params As New Util.Json.JObj
                params("SogliaTilt").Set(Right("000" & sogliaTilt.ToString, 3))
                params("SogliaBolla").Set(Right("000" & sogliaBolla.ToString, 3))
                Return InitCommand(RouletteCommand.SetValoriTilt, params, maxRetry, retryIntervalMs, sync)
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Each motor flag becomes "1" or "0", and the speed becomes three digits. SendCommand
        ''' writes the recovery flag before the launch flag.
        ''' </summary>
        Public Function SetMotori(motoreLancio As Boolean, motoreRecupero As Boolean, motorePiatto As Boolean, velocita As Byte, Optional maxRetry As Integer = DEFAULT_COMMAND_MAX_RETRY, Optional retryIntervalMs As Integer = DEFAULT_COMMAND_RETRY_INTERVAL, Optional sync As Boolean = False) As Boolean
            Dim params As New Util.Json.JObj
            params("MotoreLancio").Set(If(motoreLancio, "1", "0"))
            params("MotoreRecupero").Set(If(motoreRecupero, "1", "0"))
            params("MotorePiatto").Set(If(motorePiatto, "1", "0"))
            params("Velocita").Set(Right("000" & velocita.ToString, 3))
            Return InitCommand(RouletteCommand.SetMotori, params, maxRetry, retryIntervalMs, sync)
        End Function
        ''' <summary>
        ''' The Contains check rejects any value cast into the enum that is not one of its three
        ''' members, such as 3. Steps must be 0 to 9999 and are sent as four digits, so 25 becomes
        ''' "0025". The long retry interval applies.
        ''' </summary>
        Public Function SetPassoPasso(tipoComando As RouletteCommandPassoPasso, passi As Short, Optional maxRetry As Integer = DEFAULT_COMMAND_MAX_RETRY, Optional retryIntervalMs As Integer = DEFAULT_COMMAND_RETRY_INTERVAL_LONG, Optional sync As Boolean = False) As Boolean
            If {RouletteCommandPassoPasso.Avanti, RouletteCommandPassoPasso.Indietro, RouletteCommandPassoPasso.Azzera}.Contains(tipoComando) AndAlso passi >= 0 AndAlso passi <= 9999 Then
                Dim params As New Util.Json.JObj
                params("TipoComando").Set(CStr(tipoComando))
                params("Passi").Set(Right("0000" & passi.ToString, 4))
                Return InitCommand(RouletteCommand.SetPassoPasso, params, maxRetry, retryIntervalMs, sync)
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' The LED level is sent as three digits, so 30 becomes "030". Connetti sends 30 and
        ''' Disconnetti sends 0.
        ''' </summary>
        Public Function SetLuci(ledPiatto As Byte, ledPulsante As Boolean, ledStato As Boolean, Optional maxRetry As Integer = DEFAULT_COMMAND_MAX_RETRY, Optional retryIntervalMs As Integer = DEFAULT_COMMAND_RETRY_INTERVAL, Optional sync As Boolean = False) As Boolean
            Dim params As New Util.Json.JObj
            params("LedPiatto").Set(Right("000" & ledPiatto.ToString, 3))
            params("LedPulsante").Set(If(ledPulsante, "1", "0"))
            params("LedStato").Set(If(ledStato, "1", "0"))
            Return InitCommand(RouletteCommand.SetLuci, params, maxRetry, retryIntervalMs, sync)
        End Function
        Public Function GetVersione(Optional maxRetry As Integer = DEFAULT_COMMAND_MAX_RETRY, Optional retryIntervalMs As Integer = DEFAULT_COMMAND_RETRY_INTERVAL, Optional sync As Boolean = False) As Boolean
            Return InitCommand(RouletteCommand.GetVersione, Nothing, maxRetry, retryIntervalMs, sync)
        End Function
        ''' <summary>
        ''' RoulletteConnected uses this command. ThreadSub also sends it on its own, without this
        ''' method, while polling.
        ''' </summary>
        Public Function GetStati(Optional maxRetry As Integer = DEFAULT_COMMAND_MAX_RETRY, Optional retryIntervalMs As Integer = DEFAULT_COMMAND_RETRY_INTERVAL, Optional sync As Boolean = False) As Boolean
            Return InitCommand(RouletteCommand.GetStati, Nothing, maxRetry, retryIntervalMs, sync)
        End Function

        Public Function LetturaLibera(Optional maxRetry As Integer = DEFAULT_COMMAND_MAX_RETRY, Optional retryIntervalMs As Integer = DEFAULT_COMMAND_RETRY_INTERVAL, Optional sync As Boolean = False) As Boolean
            Return InitCommand(RouletteCommand.LetturaLibera, Nothing, maxRetry, retryIntervalMs, sync)
        End Function

        ''' <summary>
        ''' SendCommand picks new pointers on every send, retries included, so only a reply to the
        ''' most recent send can be decoded.
        ''' </summary>
        Public Function LetturaCriptata(Optional maxRetry As Integer = DEFAULT_COMMAND_MAX_RETRY, Optional retryIntervalMs As Integer = DEFAULT_COMMAND_RETRY_INTERVAL, Optional sync As Boolean = False) As Boolean
            Return InitCommand(RouletteCommand.LetturaCriptata, Nothing, maxRetry, retryIntervalMs, sync)
        End Function

#End Region

#Region "Supporto"

        Protected Function InitCommand(cmd As RouletteCommand, Optional params As Util.Json.JObj = Nothing, Optional maxRetry As Integer = DEFAULT_COMMAND_MAX_RETRY, Optional retryIntervalMs As Integer = DEFAULT_COMMAND_RETRY_INTERVAL, Optional sync As Boolean = False) As Boolean

            'creo lo status per la chiamata sincrona
            SyncLock commandStatus.Lock
                ' Takes commandStatus.Lock first and waitCmd.Lock second. EndCommand, which is
                ' always called with commandStatus.Lock held, takes waitCmd.Lock inside it, so
                ' both paths lock in the same order.
                SyncLock waitCmd.Lock
                    Dim waitTmp As RouletteWaitStatus = waitCmd.Item
                    ' While a synchronous call is waiting, every new command returns False,
                    ' whether synchronous or not. A command that gets replaced below therefore
                    ' never has a waiting caller.
                    If waitTmp.Command IsNot Nothing Then Return False
                    If sync Then
                        waitTmp.Command = cmd
                        waitTmp.Result = Nothing
                    End If
                    waitTmp = Nothing
                End SyncLock

                ' A command still pending is dropped, and an error event reports SendOverride for
                ' it.
                If commandStatus.Item.Command IsNot Nothing Then
                    __CommandError(commandStatus.Item.Command.Value, RouletteCommandError.SendOverride)
                End If

                ' Resets the retry count and NextRetry, so ThreadSub sends the new command on its
                ' next pass.
                SetCommand(cmd, params, maxRetry, retryIntervalMs)
            End SyncLock

            ' An asynchronous call returns as soon as the command is queued, before anything has
            ' been sent.
            If Not sync Then Return True

            ' This wait has no timeout of its own and runs on the caller's thread, checking every
            ' 10 ms. It ends only when EndCommand sets Result; with the port closed ThreadSub is not
            ' running to end the command, so it is cleared below and the call fails.
            Do
                SyncLock waitCmd.Lock
                    Dim waitTmp As RouletteWaitStatus = waitCmd.Item 'punto sul puntatore perchè modifico l'oggetto
                    If waitTmp.Result IsNot Nothing Then
                        'terminata la richiesta sincrona riazzero lo status
                        waitTmp.Command = Nothing
                        Return waitTmp.Result.Value
                    End If
                    waitTmp = Nothing 'lo libero subito perchè la lock arriva fino eventuale Return di chiusura dopo il loop
                End SyncLock
                If Not IsConnected Then ClearCommand()
                Threading.Thread.Sleep(10)
            Loop
        End Function

        ''' <summary>
        ''' Clears the pending command and raises an error event when both cmd and err are given. It
        ''' then releases a waiting caller: with cmd Nothing (ClearCommand) the caller gets False,
        ''' and with the same command it gets True only if err is Nothing. A different command
        ''' leaves the waiting caller alone. Callers must hold commandStatus.Lock.
        ''' </summary>
        Protected Sub EndCommand(cmd As Nullable(Of RouletteCommand), Optional err As Nullable(Of RouletteCommandError) = Nothing)
            SetCommand(Nothing, Nothing)

            'lancio l'event prima di fare la Return in caso di locked [altrimenti il sincrono per un breve momento potrebbe tornare true prima dell'evento]
            If cmd IsNot Nothing AndAlso err IsNot Nothing Then __CommandError(cmd.Value, err.Value)

            SyncLock waitCmd.Lock
                Dim waitTmp As RouletteWaitStatus = waitCmd.Item 'punto sul puntatore perchè modifico l'oggetto
                If waitTmp.Command IsNot Nothing Then
                    'se il comando che sto terminando è quello atteso lo completo notificando il risultato
                    If cmd Is Nothing Then
                        waitTmp.Result = False
                    ElseIf waitTmp.Command.Value = cmd.Value Then
                        waitTmp.Result = err Is Nothing
                    End If
                End If
                waitTmp = Nothing
            End SyncLock
        End Sub

        ''' <summary>
        ''' Takes no lock of its own, so callers hold commandStatus.Lock. Clearing with Nothing also
        ''' resets NumRetry, NextRetry and MaxRetry, so the polling branch sees no earlier poll and
        ''' can poll at once.
        ''' </summary>
        Protected Sub SetCommand(cmd As Nullable(Of RouletteCommand), Optional params As Util.Json.JObj = Nothing, Optional maxRetry As Integer = DEFAULT_COMMAND_MAX_RETRY, Optional retryIntervalMs As Integer = DEFAULT_COMMAND_RETRY_INTERVAL)
            With commandStatus.Item
                .Command = cmd
                .Params = params
                .NumRetry = 0
                .MaxRetry = maxRetry
                .NextRetry = Nothing
                .RetryInterval = New TimeSpan(retryIntervalMs * TimeSpan.TicksPerMillisecond)
            End With
        End Sub

        ''' <summary>
        ''' Loops while the port is connected, taking commandStatus.Lock on each pass. With a
        ''' command pending, it sends when the retry time is due, or ends the command with
        ''' SendTimeout once NumRetry reaches MaxRetry. With MaxRetry 3 and a 1000 ms interval,
        ''' sends go out at t, t+1s and t+2s. With no command pending, NextRetry holds the time of
        ''' the last poll.
        ''' </summary>
        Protected Sub ThreadSub()
            Try
                threadOn.ItemSync = True

                Do While MyBase.IsConnected

                    Dim sendCmdResult As Nullable(Of Boolean) = Nothing

                    SyncLock commandStatus.Lock

                        With commandStatus.Item
                            If .Command IsNot Nothing Then
                                'c'è un comando aperto in corso
                                If .NumRetry < .MaxRetry Then
                                    'il comando non è ancora stato abortito per max retry

                                    If .NextRetry Is Nothing OrElse .NextRetry.Value < Now Then
                                        'è finito il tempo x il retry
                                        .NumRetry += 1
                                        sendCmdResult = SendCommand(_deviceAddress, .Command.Value, .Params)

                                        .NextRetry = Now.Add(.RetryInterval)
                                    End If

                                Else
                                    'comando abortito con errore timeout
                                    EndCommand(.Command, RouletteCommandError.SendTimeout)
                                End If

                            ElseIf PollingMilliseconds >= 0 Then

                                'nessun comando aperto, cerco se ci sono operazioni di polling automatiche da far partire

                                Dim lastPoll As Nullable(Of Date) = .NextRetry
                                ' A poll is due when no poll has been sent yet, or when some frame
                                ' arrived after the last poll. It is sent once PollingMilliseconds
                                ' have passed since that frame: with 250 ms and a reply at
                                ' 10:00:00.000, the next GetStati goes out after 10:00:00.250. Any
                                ' valid frame updates LastReadTime, not only status replies.
                                If lastPoll Is Nothing OrElse lastPoll.Value < .LastReadTime Then
                                    .NumRetry = 0
                                    If .LastReadTime.AddMilliseconds(PollingMilliseconds) < Now Then
                                        'devo interrogare lo stato del modulo
                                        sendCmdResult = SendCommand(_deviceAddress, RouletteCommand.GetStati, Nothing)
                                        .NextRetry = Now
                                    End If
                                Else
                                    ' No frame has arrived since the last poll. GetStati is resent
                                    ' once a second up to three times, and the next check raises
                                    ' SendTimeout for GetStati and resets the count. Because
                                    ' NextRetry is left unchanged, sending starts again on the
                                    ' following pass, so a silent device produces an error about
                                    ' every four seconds.
                                    If lastPoll.Value.AddMilliseconds(1000) < Now Then
                                        'polling lento, ho paura di perdere messaggi precedenti lanciati direttamente dalla macchina (premuto tasto o rotazione disco)
                                        If .NumRetry < 3 Then
                                            .NumRetry += 1
                                            sendCmdResult = SendCommand(_deviceAddress, RouletteCommand.GetStati, Nothing)
                                            .NextRetry = Now
                                        Else
                                            __CommandError(RouletteCommand.GetStati, RouletteCommandError.SendTimeout)
                                            .NumRetry = 0
                                        End If
                                    End If
                                End If
                            End If

                            ' With nothing pending, the event reports GetStati. A failed write
                            ' raises SendError but leaves the command pending, so it is resent at
                            ' the next interval.
                            If sendCmdResult IsNot Nothing Then
                                If sendCmdResult.Value Then
                                    _CommandSent(If(.Command IsNot Nothing, .Command.Value, RouletteCommand.GetStati))
                                Else
                                    __CommandError(If(.Command IsNot Nothing, .Command.Value, RouletteCommand.GetStati), RouletteCommandError.SendError)
                                End If
                            End If
                        End With

                    End SyncLock

                    ' The sleep runs outside the lock, so callers and ParseInput can take
                    ' commandStatus.Lock between passes.
                    Threading.Thread.Sleep(10)

                Loop

            Catch ex As Exception
                ' An exception ends the thread. The Finally block clears threadOn, so Disconnetti
                ' stops waiting and a later Connetti starts a new thread.
                Log(Logger.LogLevels.Critical, "Roulette", "ThreadSub", ex)
            Finally
                threadOn.ItemSync = False
            End Try
        End Sub

        ''' <summary>
        ''' Builds STX, then the command letter, the address letter, any parameter strings and ETX,
        ''' and writes the result. GetStati to address 0 is STX 'I' 'A' ETX. Gira to address 1 at
        ''' speed 40, clockwise, is STX 'S' 'B' "040" "0" ETX. A missing parameter throws, which is
        ''' caught and logged, and the method returns False.
        ''' </summary>
        Protected Overridable Function SendCommand(deviceAddress As Byte, cmd As RouletteCommand, Optional params As Util.Json.JObj = Nothing) As Boolean
            Dim cmdString As String = Chr(STX) & Chr(cmd) & Chr(DEVICE_ADDRESS_OFFSET + deviceAddress)
            Try
                ' A VB Case never falls through, so each empty Case adds no parameters, and
                ' LetturaLibera sends none either.
                Select Case cmd
                    Case RouletteCommand.AzzeraTilt
                    Case RouletteCommand.Recupera
                    Case RouletteCommand.Lancia
                    Case RouletteCommand.Gira
                        cmdString &= params("Velocita").Value.ToString & params("Senso").Value.ToString
                    Case RouletteCommand.Ferma
                    Case RouletteCommand.SetSerialNumber
                        cmdString &= params("SerialNumber").Value.ToString
                    Case RouletteCommand.SetValoriTilt
                        cmdString &= params("SogliaTilt").Value.ToString & params("SogliaBolla").Value.ToString
                    Case RouletteCommand.SetMotori
                        ' The wire order is recovery, launch, platter, then speed, which differs
                        ' from the order of SetMotori's arguments.
                        cmdString &= params("MotoreRecupero").Value.ToString & params("MotoreLancio").Value.ToString
                        cmdString &= params("MotorePiatto").Value.ToString & params("Velocita").Value.ToString
                    Case RouletteCommand.SetPassoPasso
                        cmdString &= params("TipoComando").Value.ToString & params("Passi").Value.ToString
                    Case RouletteCommand.SetLuci
                        cmdString &= params("LedPiatto").Value.ToString & params("LedPulsante").Value.ToString & params("LedStato").Value.ToString
                    Case RouletteCommand.GetVersione
                    Case RouletteCommand.GetStati
                    Case RouletteCommand.LetturaLibera
                    Case RouletteCommand.LetturaCriptata
                        ' Stores three pointers: two random numbers from casual, and a digit taken
                        ' from TABELLA1 at the first pointer's position. The frame carries a
                        ' random letter, the first pointer as a letter, then 11 letters. At the
                        ' index equal to the third pointer, that letter is the second pointer;
                        ' every other letter is random. A first pointer of 3, for example, is sent
                        ' as 'D'.
                        SyncLock puntatoriLettura.Lock
                            puntatoriLettura.Item = New List(Of Byte)(3)
                            With puntatoriLettura.Item
                                .Insert(0, CByte(casual.NextInt(1, 25)))
                                .Insert(1, CByte(casual.NextInt(1, 25)))
                                .Insert(2, CByte(Val(Mid(TABELLA1, .Item(0), 1))))

                                cmdString = cmdString & Chr(casual.NextInt(Asc("A"), Asc("Z")))
                                cmdString = cmdString & Chr(.Item(0) + DEVICE_ADDRESS_OFFSET)
                                For filler As Integer = 1 To 11
                                    If filler = .Item(2) Then
                                        cmdString = cmdString & Chr(.Item(1) + DEVICE_ADDRESS_OFFSET)
                                    Else
                                        cmdString = cmdString & Chr(casual.NextInt(Asc("A"), Asc("Z")))
                                    End If
                                Next
                            End With
                        End SyncLock
                    Case Else
                        Log(Logger.LogLevels.Exception, "Roulette", "SendCommand", New Exception("Comando non riconosciuto: " & cmd.ToString & If(params Is Nothing, "", vbCrLf & params.Serialize(True))))
                        Return False
                End Select
            Catch ex As Exception
                Log(Logger.LogLevels.Exception, "Roulette", "SendCommand", New Exception("Errore nella composizione del comando: " & cmd.ToString & If(params Is Nothing, "", vbCrLf & params.Serialize(True)), ex))
                Return False
            End Try
            ' ETX is added only after composition succeeded. Every failure above has already
            ' returned False.
            cmdString &= Chr(ETX)

            If WriteLock(cmdString) Then
                ' Each frame actually written is logged at debug level.
                Log(Logger.LogLevels.Debug, "Roulette", "SendCommand: " & cmdString, Nothing)
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Checks the framing and matches the command letter against the pending command. Under
        ''' commandStatus.Lock and then rouletteStatus.Lock it updates the status, ends the awaited
        ''' command, and afterwards raises CommandReceived. parsingOk marks frames that are reported
        ''' either way: an awaited reply, or a status reply while polling is above 0.
        ''' </summary>
        Protected Overridable Function ParseInput(stringa As String) As Boolean
            ' A frame needs at least three characters, STX first and ETX last, so STX ETX alone is
            ' rejected.
            If stringa Is Nothing OrElse stringa.Length <= 2 OrElse Asc(stringa.Chars(0)) <> STX OrElse Asc(stringa.Chars(stringa.Length - 1)) <> ETX Then
                Log(Logger.LogLevels.Exception, "Roulette", "ParseInput", New Exception(If(stringa, "Nothing")))
                Return False
            End If
            Dim parsingOk As Boolean = False
            Dim atteso As Boolean = False
            ' The second character is cast to the enum by its ASCII code. A letter the enum does
            ' not name reaches Case Else, which logs it and returns False without ending the
            ' pending command, so that command keeps being resent.
            Dim cmd As RouletteCommand = CType(Asc(stringa.Substring(1, 1)), RouletteCommand)
            Dim params As Util.Json.JObj = Nothing

            Dim nowTms As Date = Now
            SyncLock commandStatus.Lock
                With commandStatus.Item
                    ' Every valid frame moves LastReadTime forward, which restarts the polling
                    ' timer in ThreadSub.
                    .LastReadTime = nowTms
                    If .Command IsNot Nothing AndAlso .Command.Value = cmd Then
                        ' Params must be cloned before EndCommand, which clears
                        ' commandStatus.Params; the Select below reads this clone to record the
                        ' values actually sent. For a reply nobody was waiting for, params stays
                        ' Nothing, so the parameter-driven cases throw and the reply is dropped
                        ' without an error event. The command is ended only once the reply is
                        ' parsed, so a waiting call sees the updated status or the failure.
                        If .Params IsNot Nothing Then params = .Params.Clone()
                        atteso = True
                        parsingOk = True
                    End If
                End With

                Try
                    SyncLock rouletteStatus.Lock
                        With rouletteStatus.Item
                            .LastReadTime = nowTms
                            Select Case cmd
                                Case RouletteCommand.ErroreHW
                                    ' Only the fourth character is read: "1" reports the recovery
                                    ' sensor and "2" the launch sensor, and any other value raises
                                    ' no event. locked is True because rouletteStatus.Lock is
                                    ' already held here.
                                    If Mid(stringa, 4, 1) = "1" Then
                                        __CommandError(cmd, RouletteCommandError.HW_SensoreRecupero, True)
                                    ElseIf Mid(stringa, 4, 1) = "2" Then
                                        __CommandError(cmd, RouletteCommandError.HW_SensoreLancio, True)
                                    End If

                                Case RouletteCommand.AzzeraTilt
                                Case RouletteCommand.Recupera
                                    ' A recover or launch reply marks the platter motor as running
                                    ' and leaves its speed unchanged.
                                    If Not .MotorePiattoAttivo Then
                                        .MotorePiattoAttivo = True
                                    End If
                                Case RouletteCommand.Lancia
                                    If Not .MotorePiattoAttivo Then
                                        .MotorePiattoAttivo = True
                                    End If
                                Case RouletteCommand.Gira
                                    .MotorePiattoAttivo = True
                                    .PwmMotorePiatto = CByte(params("Velocita").Value)
                                    .RotazionePiattoOraria = (CStr(params("Senso").Value) = 0)
                                Case RouletteCommand.Ferma
                                    .MotorePiattoAttivo = False
                                Case RouletteCommand.SetSerialNumber
                                    .SerialNumber = params("SerialNumber").Value.ToString
                                Case RouletteCommand.SetValoriTilt
                                    .SogliaTilt = CShort(params("SogliaTilt").Value)
                                    .SogliaBolla = CShort(params("SogliaBolla").Value)
                                Case RouletteCommand.SetMotori
                                    .MotoreLancioAttivo = (CStr(params("MotoreLancio").Value) = "1")
                                    .MotoreRecuperoAttivo = (CStr(params("MotoreRecupero").Value) = "1")
                                    .MotorePiattoAttivo = (CStr(params("MotorePiatto").Value) = "1")
                                    If .MotorePiattoAttivo Then .PwmMotorePiatto = CByte(params("Velocita").Value)
                                Case RouletteCommand.SetPassoPasso
                                    ' A negative position is not moved by Avanti or Indietro.
                                    ' Indietro clamps to 0, so 10 minus 25 becomes 0, while Avanti
                                    ' from 10 by 25 gives 35. Azzera and the zero sensor in
                                    ' GetStati set the position to 0.
                                    Select Case CByte(params("TipoComando").Value)
                                        Case RouletteCommandPassoPasso.Indietro
                                            If .PosizionePassoPasso >= 0 Then
                                                .PosizionePassoPasso -= CShort(params("Passi").Value)
                                            End If
                                            If .PosizionePassoPasso < 0 Then .PosizionePassoPasso = 0
                                        Case RouletteCommandPassoPasso.Avanti
                                            If .PosizionePassoPasso >= 0 Then
                                                .PosizionePassoPasso += CShort(params("Passi").Value)
                                            End If
                                        Case RouletteCommandPassoPasso.Azzera
                                            .PosizionePassoPasso = 0
                                    End Select
                                Case RouletteCommand.SetLuci
                                    .PwmLedPiatto = CByte(params("LedPiatto").Value)
                                    .LedPulsanteAcceso = (CStr(params("LedPulsante").Value) = "1")
                                    .LedStatoAcceso = (CStr(params("LedStato").Value) = "1")
                                Case RouletteCommand.GetVersione
                                    ' Characters 4 to 7, counted from 1 by Mid, are the version,
                                    ' and characters 8 to 13 are the serial number.
                                    .Versione = Mid(stringa, 4, 4)
                                    .SerialNumber = Mid(stringa, 8, 6)
                                ' Mid counts from 1. Ball sensors are at 5–7, the launch chamber
                                ' at 8, zeroing at 10–12, encoder states at 14–16, then tilt,
                                ' piston, platter lift and step zero at 18–21. Encoder values are
                                ' two digits at 23, 26 and 29, results at 32, 35 and 38, and
                                ' accelerometer values four digits at 41 and 46. A "0" at 50 means
                                ' pressed. Positions 4, 9, 13, 17 and the gaps between numbers are
                                ' not read.
                                Case RouletteCommand.GetStati
                                    .StatiLetti = True
                                    .SensoreStatoPallina1 = (Mid(stringa, 5, 1) = "1")
                                    .SensoreStatoPallina2 = (Mid(stringa, 6, 1) = "1")
                                    .SensoreStatoPallina3 = (Mid(stringa, 7, 1) = "1")
                                    .SensorePallinaInCameraDiLancio = (Mid(stringa, 8, 1) = "1")
                                    .SensoreStatoAzzeramento1 = (Mid(stringa, 10, 1) = "1")
                                    .SensoreStatoAzzeramento2 = (Mid(stringa, 11, 1) = "1")
                                    .SensoreStatoAzzeramento3 = (Mid(stringa, 12, 1) = "1")
                                    .SensoreStatoEncoder1 = (Mid(stringa, 14, 1) = "1")
                                    .SensoreStatoEncoder2 = (Mid(stringa, 15, 1) = "1")
                                    .SensoreStatoEncoder3 = (Mid(stringa, 16, 1) = "1")
                                    .SensoreTilt = (Mid(stringa, 18, 1) = "1")
                                    .SensorePistoneLancioOk = (Mid(stringa, 19, 1) = "1")
                                    .SensoreSollevamentoPiattoOk = (Mid(stringa, 20, 1) = "1")
                                    .SensoreZeroPassoPasso = (Mid(stringa, 21, 1) = "1")
                                    .ValoreEncoder1 = CByte(Val(Mid(stringa, 23, 2)))
                                    .ValoreEncoder2 = CByte(Val(Mid(stringa, 26, 2)))
                                    .ValoreEncoder3 = CByte(Val(Mid(stringa, 29, 2)))
                                    .RisultatoEncoder1 = CByte(Val(Mid(stringa, 32, 2)))
                                    .RisultatoEncoder2 = CByte(Val(Mid(stringa, 35, 2)))
                                    .RisultatoEncoder3 = CByte(Val(Mid(stringa, 38, 2)))
                                    .ValoreAccelerometroX = CShort(Val(Mid(stringa, 41, 4)))
                                    .ValoreAccelerometroY = CShort(Val(Mid(stringa, 46, 4)))
                                    .PulsantePremuto = (Mid(stringa, 50, 1) = "0")

                                    ' The zero sensor overrides any tracked step position.
                                    If .SensoreZeroPassoPasso Then
                                        .PosizionePassoPasso = 0
                                    End If

                                    .LetturaEffettuata = False
                                    ' Results 12, 12, 30 set the flag only when
                                    ' LetturaOk2Su3Encoder is True. Results 12, 12, 12 set it in
                                    ' both modes. A matching pair above 36 never counts.
                                    If LetturaOk2Su3Encoder Then
                                        'applicabile per encoder instabile
                                        If (.RisultatoEncoder1 <= 36 AndAlso .RisultatoEncoder1 = .RisultatoEncoder2) OrElse (.RisultatoEncoder1 <= 36 AndAlso .RisultatoEncoder1 = .RisultatoEncoder3) OrElse (.RisultatoEncoder2 <= 36 AndAlso .RisultatoEncoder2 = .RisultatoEncoder3) Then
                                            .LetturaEffettuata = True
                                        End If
                                    Else
                                        'applicabile normalmente
                                        If .RisultatoEncoder1 <= 36 AndAlso .RisultatoEncoder1 = .RisultatoEncoder2 AndAlso .RisultatoEncoder1 = .RisultatoEncoder3 Then
                                            .LetturaEffettuata = True
                                        End If
                                    End If

                                    ' A status reply nobody asked for is reported as received only
                                    ' while polling is active with a positive interval.
                                    If PollingMilliseconds > 0 Then
                                        parsingOk = True
                                    End If
                                Case RouletteCommand.LetturaLibera
                                    ' The fourth character minus 'A' is the value, so 'K' gives
                                    ' 10.
                                    .ValoreLetturaLibera = CByte(Asc(Mid(stringa, 4, 1)) - LETTURA_OFFSET)
                                Case RouletteCommand.LetturaCriptata
                                    ' Uses the second pointer from the last send. The divisor
                                    ' comes from a TABELLA2 pair, the offset from a TABELLA3 pair,
                                    ' and three reply positions from consecutive TABELLA4 digits.
                                    ' Each digit is the character at position+3 minus 'A', so 'B',
                                    ' 'C', 'D' make 123. The offset is subtracted, then the result
                                    ' is divided, and the division's result is rounded when stored
                                    ' in an Integer. CByte throws on results outside 0–255, which
                                    ' is reported as a decoding error.
                                    Dim puntatore2 As Byte
                                    SyncLock puntatoriLettura.Lock
                                        ' Without stored pointers the reply cannot be decoded. The
                                        ' exception becomes RespParsing if the command was
                                        ' awaited.
                                        If puntatoriLettura.Item Is Nothing OrElse puntatoriLettura.Item.Count < 2 Then Throw New KeyNotFoundException("Puntatore1 non presente per la lettura criptata")
                                        puntatore2 = puntatoriLettura.Item(1)
                                    End SyncLock
                                    Dim numeroX As Byte = CByte(Val(Mid(TABELLA2, puntatore2 * 2 - 1, 2)))
                                    Dim offsetDecriptatura As Byte = CByte(Val(Mid(TABELLA3, puntatore2 * 2 - 1, 2)))
                                    Dim posizioneCentinaia As Byte = CByte(Val(Mid(TABELLA4, puntatore2, 1)))
                                    Dim posizioneDecine As Byte = CByte(Val(Mid(TABELLA4, puntatore2 + 1, 1)))
                                    Dim posizioneUnita As Byte = CByte(Val(Mid(TABELLA4, puntatore2 + 2, 1)))
                                    Dim cifraCentinaia As Byte = CByte(Asc(Mid(stringa, posizioneCentinaia + 3, 1)) - LETTURA_OFFSET)
                                    Dim cifraDecine As Byte = CByte(Asc(Mid(stringa, posizioneDecine + 3, 1)) - LETTURA_OFFSET)
                                    Dim cifraUnita As Byte = CByte(Asc(Mid(stringa, posizioneUnita + 3, 1)) - LETTURA_OFFSET)
                                    Dim numeroLetto As Integer = cifraCentinaia * 100 + cifraDecine * 10 + cifraUnita
                                    numeroLetto -= offsetDecriptatura
                                    numeroLetto = numeroLetto / numeroX
                                    .ValoreLetturaCriptata = CByte(numeroLetto)
                                Case Else
                                    Log(Logger.LogLevels.Error, "Roulette", "ParseInput", New Exception("Comando non riconosciuto: " & stringa))
                                    Return False
                            End Select
                        End With

                    End SyncLock
                    ' The command is ended after rouletteStatus.Lock is released but while
                    ' commandStatus.Lock is still held, so a waiting caller sees the new status
                    ' when it returns.
                    If atteso Then EndCommand(cmd)
                    Log(Logger.LogLevels.Debug, "Roulette", "ParseInput: " & stringa, Nothing)
                Catch ex As Exception
                    If parsingOk Then
                        Log(Logger.LogLevels.Error, "Roulette", "ParseInput", New Exception("Parsing comando: " & stringa, ex))
                        ' An awaited command ends with RespParsing, so its synchronous caller gets
                        ' False. Otherwise only the error event is raised.
                        If atteso Then EndCommand(cmd, RouletteCommandError.RespParsing) Else __CommandError(cmd, RouletteCommandError.RespParsing)
                    End If
                    Return False
                End Try
            End SyncLock

            ' Raised after both locks are released and only for frames that parsingOk marked.
            If parsingOk Then _CommandReceived(cmd)

            Return True
        End Function

        ''' <summary>
        ''' Each event gets its own thread. A handler run directly here would run on ThreadSub with
        ''' commandStatus.Lock held, and a synchronous command from it would wait for sends that
        ''' only ThreadSub makes.
        ''' </summary>
        Protected Overridable Sub _CommandSent(command As RouletteCommand)
            Try
                Dim cmdSentTh As New Threading.Thread(Sub(x) _CommandSentCallback(x))
                cmdSentTh.Start(command)
            Catch ex As Exception
                Log(Logger.LogLevels.Critical, "Roulette", "_CommandSent: " & command.ToString, ex)
            End Try
        End Sub
        ''' <summary>
        ''' A COMException from a handler is dropped without logging, and any other exception is
        ''' logged as Critical, so handler failures never reach the thread that raised the event.
        ''' </summary>
        Protected Overridable Sub _CommandSentCallback(command As RouletteCommand)
            Try
                _CommandSentEvent(command)
            Catch ex As Runtime.InteropServices.COMException

            Catch ex As Exception
                Log(Logger.LogLevels.Critical, "Roulette", "_CommandSentCallback: " & command.ToString, ex)
            End Try
        End Sub
        Protected Sub _CommandSentEvent(command As RouletteCommand)
            RaiseEvent CommandSent(command)
        End Sub

        Protected Overridable Sub _CommandReceived(command As RouletteCommand)
            Try
                Dim cmdReceivedTh As New Threading.Thread(Sub(x) _CommandReceivedCallback(x))
                cmdReceivedTh.Start(command)
            Catch ex As Exception
                Log(Logger.LogLevels.Critical, "Roulette", "_CommandReceived: " & command.ToString, ex)
            End Try
        End Sub
        Protected Overridable Sub _CommandReceivedCallback(command As RouletteCommand)
            Try
                _CommandReceivedEvent(command)
            Catch ex As Runtime.InteropServices.COMException

            Catch ex As Exception
                Log(Logger.LogLevels.Critical, "Roulette", "_CommandReceivedCallback: " & command.ToString, ex)
            End Try
        End Sub
        Protected Sub _CommandReceivedEvent(command As RouletteCommand)
            RaiseEvent CommandReceived(command)
        End Sub

        ''' <summary>
        ''' A GetStati failure clears StatiLetti, so RoulletteConnected asks the device again.
        ''' locked tells it whether the caller already holds rouletteStatus.Lock.
        ''' </summary>
        Private Sub __CommandError(command As RouletteCommand, err As RouletteCommandError, Optional locked As Boolean = False)
            If command = RouletteCommand.GetStati Then
                If locked Then
                    rouletteStatus.Item.StatiLetti = False
                Else
                    SyncLock rouletteStatus.Lock
                        rouletteStatus.Item.StatiLetti = False
                    End SyncLock
                End If
            End If
            _CommandError(command, err)
        End Sub

        Protected Overridable Sub _CommandError(command As RouletteCommand, err As RouletteCommandError)
            Try
                Dim cmdErrorTh As New Threading.Thread(Sub(x) _CommandErrorCallback(x))
                ' Thread.Start takes a single object, so the command and the error travel together
                ' in a Tuple.
                cmdErrorTh.Start(New Tuple(Of RouletteCommand, RouletteCommandError)(command, err))
            Catch ex As Exception
                Log(Logger.LogLevels.Critical, "Roulette", "_CommandError: " & command.ToString & " - " & err.ToString, ex)
            End Try
        End Sub
        ''' <summary>
        ''' Handler failures here are logged as Warning, while the other callbacks log them as
        ''' Critical.
        ''' </summary>
        Protected Overridable Sub _CommandErrorCallback(param As Tuple(Of RouletteCommand, RouletteCommandError))
            Try
                _CommandErrortEvent(param.Item1, param.Item2)
            Catch ex As Runtime.InteropServices.COMException

            Catch ex As Exception
                Log(Logger.LogLevels.Warning, "Roulette", "_CommandErrorCallback: " & param.Item1.ToString & " - " & param.Item2.ToString, ex)
            End Try
        End Sub
        Protected Sub _CommandErrortEvent(command As RouletteCommand, err As RouletteCommandError)
            RaiseEvent CommandError(command, err)
        End Sub

#End Region

    End Class

End Namespace
