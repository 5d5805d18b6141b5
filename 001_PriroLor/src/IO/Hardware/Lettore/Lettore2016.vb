' Drives a USB HID device through a queue of text-encoded commands that a single background thread
' executes one at a time. Public Add methods build commands, mostly primitives of the form
' "reads|b0,b1,...", and enqueue them; the worker takes an InterruptRead command first, then an
' InterruptQueue command, otherwise the oldest. ElaborateCommand decodes each command, and
' WritePrimitiveHid writes the bytes and polls for asynchronous read callbacks until a timeout or
' an interrupt. Results and failures reach clients as COM events raised on separate threads. Start
' must run first to open the device and start the worker; Finish interrupts it, empties the queue
' and closes the device.
Option Compare Text

Imports System.Runtime.InteropServices
Imports PriroLor.IO.FileSystem.Logger

Namespace IO.Hardware.Lettore
''' <summary>
''' The three GUID constants below identify the COM class, its interface and its event interface, so
''' changing any of them changes how COM clients register and bind to this class.
''' </summary>
<ComClass(Lettore2016.ClassId, Lettore2016.InterfaceId, Lettore2016.EventsId)> _
Public Class Lettore2016
    Implements PriroLor.IO.FileSystem.Logger.ILogger

#Region "NOTE - COM Event Declarations"
    ''' <summary>
    ''' Raised from ErrorCallback on its own thread, with an error type and a description.
    ''' </summary>
    Public Event L2016Error As L2016ErrorEventHandler
    ''' <summary>
    ''' Raised from ResponseCallback with the comma-separated reply bytes of a successful primitive.
    ''' </summary>
    Public Event L2016Response As L2016ResponseEventHandler
#End Region

    Public Const ClassId As String = "db858117-ce07-44e3-9449-3fc7885562bf"
    Public Const InterfaceId As String = "4ac5f796-95af-45ba-9e8c-879e7d48ba6a"
    Public Const EventsId As String = "fca5636b-fa7c-4c34-acc2-080eee0a60b7"

    'Larghezza pixel display led
    Protected Const LARGHEZZA_AREA_STAMPA As UShort = 640
    'ID custom proscan
    Protected Const PROSCAN_VENDOR_ID As Integer = &H1789
    ''' <summary>
    ''' Enumeration in _findHid matches this vendor ID and only this one product ID.
    ''' </summary>
    Protected Const PROSCAN_PRODUCT_ID As Integer = &H7D0

    'Timeout per leggere dati HID
    Protected hid_readTimeout As Integer = 20000

    'Interfaccia USB - HID
    Protected hid_USB As HidLibrary.HidDevice = Nothing
    ''' <summary>
    ''' True only between a successful _findHid and _closeHid; hid_USB is used only while this is
    ''' set, and hidLock guards both fields.
    ''' </summary>
    Protected hid_Initialized As Boolean = False
    Protected hidLock As Object = New Object

    'Risposta USB Asincrona - HID
    Protected hid_Response As HidLibrary.HidDeviceData = Nothing
    ''' <summary>
    ''' Handoff slot written by HidReadCallback on the library's thread and read by
    ''' ReadHidWithCallback, both under responseLock. hid_Response is used only by the worker under
    ''' hidLock.
    ''' </summary>
    Protected hid_ResponseSafe As HidLibrary.HidDeviceData = Nothing
    Protected responseLock As Object = New Object

    'Thread esecuzione comandi
    Protected _thread As Threading.Thread = Nothing
    ''' <summary>
    ''' Loop condition of ThreadSub. Start sets it under hidLock; Finish clears it while holding
    ''' cmdLock and hidLock.
    ''' </summary>
    Protected threadOn As Boolean = False

    'Lista comandi
    Protected commandList As List(Of L2016Command)
    ''' <summary>
    ''' Guards commandList. When nested, locks are taken in the order cmdLock, hidLock, listLock, so
    ''' new code must keep that order.
    ''' </summary>
    Protected listLock As Object = New Object

    'Semaforo esecuzione comandi
    Protected cmdLock As Object = New Object

    'Indica che la lettura primitive, tramite HID, è stata interrotta - per Qualsiasi motivo (timeout, comando interrupt, disconnessione HID)
    Protected interrupt As Boolean = False
    ''' <summary>
    ''' The flag is set by Finish and by enqueuing an InterruptRead command, and ThreadSub clears it
    ''' before picking each command. A pending read therefore only sees interrupts raised after its
    ''' command was taken.
    ''' </summary>
    Protected interruptLock As Object = New Object

    ''' <summary>
    ''' Stays Nothing until SetLogger is called. Log then silently drops messages.
    ''' </summary>
    Protected _logger As PriroLor.IO.FileSystem.Logger.Logger = Nothing

    ''' <summary>
    ''' The queue is created here, so Add methods work before Start; commands just wait until the
    ''' worker runs.
    ''' </summary>
    Public Sub New()
        Advance.Authentication.PrireLia.IsAuthorized(ClassId)

        commandList = New List(Of L2016Command)
    End Sub

    Public ReadOnly Property Logger As Logger Implements ILogger.Logger
        Get
            Return _logger
        End Get
    End Property

    Public Sub SetLogger(logger As Logger) Implements ILogger.SetLogger
        _logger = logger
    End Sub

    Protected Sub Log(level As Logger.LogLevels, [class] As String, message As String, Optional exception As Exception = Nothing)
        If _logger IsNot Nothing Then
            _logger.Log(level, [class], message, exception)
        End If
    End Sub

    ''' <summary>
    ''' The device is opened before the thread starts, so a missing device returns False with no
    ''' worker running. A second call while threadOn is True starts no extra thread.
    ''' </summary>
    Public Overridable Function Start() As Boolean
        If Not FindHid() Then
            Return False
        End If

        SyncLock hidLock
            If Not threadOn Then
                _thread = New Threading.Thread(AddressOf ThreadSub)
                threadOn = True
                _thread.Start()
            End If
        End SyncLock
        Log(Logger.LogLevels.Information, "Lettore2016", "Start")
        Return True
    End Function

    Public Overridable Function Finish() As Boolean
        ' The interrupt is set before any lock, so a read in progress ends at once. Locks are then
        ' taken in the worker's order: cmdLock, then hidLock, then listLock. The worker thread is
        ' not joined; it leaves its loop on the next threadOn check.
        'Interrupt comando in esecuzione al momento
        SetInterrupted(True)

        SyncLock cmdLock
            SyncLock hidLock
                ' The worker rechecks threadOn under cmdLock, so a command it has already dequeued
                ' is skipped rather than run against the closed device.
                threadOn = False

                SyncLock listLock
                    commandList.Clear()
                End SyncLock

                _closeHid()
            End SyncLock
        End SyncLock

        Log(Logger.LogLevels.Information, "Lettore2016", "Finish")
        Return True
    End Function

#Region "COMANDI BASE SU HID (Device USB custom) - Ricerca, apertura, chiusura, lettura e scrittura"
    ''' <summary>
    ''' Public wrapper that takes hidLock; callers already inside hidLock use _findHid directly.
    ''' </summary>
    Protected Function FindHid() As Boolean
        SyncLock hidLock
            Return _findHid()
        End SyncLock
    End Function

    Protected Function CloseHid() As Boolean
        SyncLock hidLock
            Return _closeHid()
        End SyncLock
    End Function

    ''' <summary>
    ''' Caller must hold hidLock. Returns False when nothing is open, so repeated closes are
    ''' harmless. After a close, the next _findHid enumerates again.
    ''' </summary>
    Protected Function _closeHid() As Boolean
        If hid_USB IsNot Nothing AndAlso hid_Initialized Then
            If hid_USB.IsOpen Then
                hid_USB.CloseDevice()
            End If
            hid_USB.Dispose()
            hid_USB = Nothing
            hid_Initialized = False

            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Caller must hold hidLock. Once initialized it returns True without re-enumerating. With
    ''' several matching devices, the first in the enumeration is used.
    ''' </summary>
    Private Function _findHid() As Boolean
        If hid_Initialized Then
            Return True
        End If

        Dim hidList = HidLibrary.HidDevices.Enumerate(PROSCAN_VENDOR_ID, New Integer() {PROSCAN_PRODUCT_ID}).ToArray
        If hidList.Length > 0 Then
            hid_USB = hidList(0)
            If Not hid_USB.IsOpen Then
                hid_USB.OpenDevice()
            End If
            hid_Initialized = True

            Log(Logger.LogLevels.Information, "Lettore2016 - FindHid", "Ok: " & PROSCAN_VENDOR_ID & " - " & PROSCAN_PRODUCT_ID)
        Else
            hid_Initialized = False

            Log(Logger.LogLevels.Error, "Lettore2016 - FindHid", "Device not found: " & PROSCAN_VENDOR_ID & " - " & PROSCAN_PRODUCT_ID)
        End If
        Return hid_Initialized
    End Function
#End Region

    Public ReadOnly Property HidInitialized As Boolean
        Get
            SyncLock hidLock
                Return hid_Initialized
            End SyncLock
        End Get
    End Property

#Region "Coda"
    ''' <summary>
    ''' Nothing is ignored. An InterruptRead command raises the interrupt flag while still holding
    ''' listLock, so the worker sees the flag only after the command is already in the list.
    ''' </summary>
    Protected Overridable Sub AddCommand(command As L2016Command)
        If command IsNot Nothing Then
            SyncLock listLock
                commandList.Add(command)

                Log(Logger.LogLevels.Debug, "Lettore2016", "Added command: " & command.Type.ToString & " - " & command.Data & " - " & command.Priority.ToString)

                If command.Priority = L2016Priority.InterruptRead Then
                    SetInterrupted(True)
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' all=True sends "1", which clears the whole queue; False sends "0", which drops only
    ''' Primitive commands. Its default priority makes the worker pick it before normal commands.
    ''' </summary>
    Public Sub AddEmptyQueue(Optional ByVal all As Boolean = True, Optional ByVal priority As L2016Priority = L2016Priority.InterruptQueue)
        AddCommand(New L2016Command(L2016CommandType.EmptyQueue, If(all, "1", "0"), priority))
    End Sub

    ''' <summary>
    ''' The default priority InterruptRead also interrupts a read in progress, so the device reset
    ''' is not held up behind a 20 s read timeout.
    ''' </summary>
    Public Sub AddSynchUsb(Optional ByVal priority As L2016Priority = L2016Priority.InterruptRead)
        AddCommand(New L2016Command(L2016CommandType.SynchUSB, Nothing, priority))
    End Sub
#End Region

#Region "Stampa su Display Led"
    ''' <summary>
    ''' Data looks like "100,2|ABC": height and bar width before the pipe, barcode text after it.
    ''' The text may itself contain pipes, since only the first one splits.
    ''' </summary>
    Public Sub AddPrintBarCode128(ByVal value As String, Optional ByVal height As Byte = 100, Optional ByVal width As Byte = 2, Optional ByVal priority As L2016Priority = L2016Priority.NormalPriority)
        AddCommand(New L2016Command(L2016CommandType.PrintCode128, height & "," & width & "|" & value, priority))
    End Sub
#End Region

#Region "COMANDI PRIMITIVI"
    ''' <summary>
    ''' values is a comma list of byte values; the first byte is the command byte echoed back in the
    ''' reply. An empty or Nothing string enqueues nothing.
    ''' </summary>
    Public Sub AddPrimitive(ByVal values As String, Optional ByVal numOfReads As Int16 = 1)
        If values Is Nothing OrElse values.Length <= 0 Then Exit Sub

        AddCommand(New L2016Command(L2016CommandType.Primitive, numOfReads & "|" & values, L2016Priority.NormalPriority))
    End Sub

    ''' <summary>
    ''' Splits a non-negative number into decimal digits: 1234 gives Sm=1, Sc=2, Sd=3, Su=4, and 57
    ''' gives Sd=5, Su=7 with the others 0. Zero or negative input leaves all four 0. Above 9999,
    ''' for example 12345, only the last four digits 2,3,4,5 are kept.
    ''' </summary>
    Private Sub GetMcdu(input As Int16, ByRef Sm As Byte, ByRef Sc As Byte, ByRef Sd As Byte, ByRef Su As Byte)
        Sm = 0
        Sc = 0
        Sd = 0
        Su = 0

        Dim scom = input.ToString()
        If input > 0 Then
            Su = Mid(scom, Len(scom) - 0, 1)
            If input > 9 Then
                Sd = Mid(scom, Len(scom) - 1, 1)
                If input > 99 Then
                    Sc = Mid(scom, Len(scom) - 2, 1)
                    If input > 999 Then
                        Sm = Mid(scom, Len(scom) - 3, 1)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Command byte 1 with one read; the first primitive the worker sends through WritePrimitiveHid
    ''' needs no prior setup.
    ''' </summary>
    Public Sub AddPrimitiveVersione()
        AddCommand(New L2016Command(L2016CommandType.Primitive, "1|1,0,0,0,0,0,0,0", L2016Priority.NormalPriority))
    End Sub

    Public Sub AddPrimitiveInput()
        AddCommand(New L2016Command(L2016CommandType.Primitive, "1|11,0,0,0,0,0,0,0", L2016Priority.NormalPriority))
    End Sub

    ''' <summary>
    ''' Only the hundreds, tens and units digits are sent. For a step of 345 the data is
    ''' "2|12,3,4,5,0,0,0,0", and reads are set to 2.
    ''' </summary>
    Public Sub AddPrimitiveSpecchioSu(ByVal [step] As Int16)
        Dim Sm As Byte = 0, Sc As Byte = 0, Su As Byte = 0, Sd As Byte = 0
        GetMcdu([step], Sm, Sc, Sd, Su)

        AddCommand(New L2016Command(L2016CommandType.Primitive, "2|12," & Sc & "," & Sd & "," & Su & "," & "0,0,0,0", L2016Priority.NormalPriority))
    End Sub

    Public Sub AddPrimitiveSpecchioGiu()
        AddCommand(New L2016Command(L2016CommandType.Primitive, "2|13,0,0,0,0,0,0,0", L2016Priority.NormalPriority))
    End Sub

    ''' <summary>
    ''' Speed is inverted before sending: velocita 255 sends 0 and velocita 0 sends 255. The full
    ''' four-digit step follows the interno flag.
    ''' </summary>
    Public Sub AddPrimitiveStep(ByVal [step] As Int16, Optional ByVal interno As Boolean = True, Optional ByVal velocita As Byte = 255)
        Dim Sm As Byte = 0, Sc As Byte = 0, Su As Byte = 0, Sd As Byte = 0
        GetMcdu([step], Sm, Sc, Sd, Su)

        AddCommand(New L2016Command(L2016CommandType.Primitive, "2|17," & If(interno, "1", "0") & "," & Sm & "," & Sc & "," & Sd & "," & Su & "," & CByte(255 - velocita) & ",0", L2016Priority.NormalPriority))
    End Sub

    ''' <summary>
    ''' Both timeouts are sent as raw bytes (0–255), and speed is inverted as in AddPrimitiveStep.
    ''' </summary>
    Public Sub AddPrimitivePrendi(Optional ByVal velocita As Byte = 255, Optional ByVal timeout As Byte = 20, Optional ByVal timeoutBreve As Byte = 20)
        AddCommand(New L2016Command(L2016CommandType.Primitive, "2|18," & CByte(255 - velocita) & "," & timeout & "," & timeoutBreve & "," & "0,0,0,0", L2016Priority.NormalPriority))
    End Sub

    Public Sub AddPrimitiveEspelli(Optional ByVal timeout As Byte = 20)
        AddCommand(New L2016Command(L2016CommandType.Primitive, "2|19," & timeout & "," & "0,0,0,0,0,0", L2016Priority.NormalPriority))
    End Sub

    Public Sub AddPrimitiveRigetta(Optional ByVal timeout As Byte = 20)
        AddCommand(New L2016Command(L2016CommandType.Primitive, "2|20," & timeout & "," & "0,0,0,0,0,0", L2016Priority.NormalPriority))
    End Sub

    Public Sub AddPrimitivePrendiInterno(Optional ByVal velocita As Byte = 255, Optional ByVal timeout As Byte = 20)
        AddCommand(New L2016Command(L2016CommandType.Primitive, "2|22," & CByte(255 - velocita) & "," & timeout & "," & "0,0,0,0,0", L2016Priority.NormalPriority))
    End Sub

    ''' <summary>
    ''' Command byte 21 equals &amp;H15, so WritePrimitiveHid performs one extra read after the
    ''' usual two. The up and down steps each send hundreds, tens and units.
    ''' </summary>
    Public Sub AddPrimitiveShakera(ByVal stepSu As Int16, ByVal stepGiu As Int16)
        Dim Sm As Byte = 0, Sc As Byte = 0, Su As Byte = 0, Sd As Byte = 0
        GetMcdu(stepSu, Sm, Sc, Sd, Su)
        Dim Sm_D As Byte = 0, Sc_D As Byte = 0, Su_D As Byte = 0, Sd_D As Byte = 0
        GetMcdu(stepGiu, Sm_D, Sc_D, Sd_D, Su_D)

        AddCommand(New L2016Command(L2016CommandType.Primitive, "2|21," & Sc & "," & Sd & "," & Su & "," & Sc_D & "," & Sd_D & "," & Su_D & ",0", L2016Priority.NormalPriority))
    End Sub

    ''' <summary>
    ''' value must not be Nothing. At most 61 characters are sent (i from 0 to 60), and characters
    ''' whose Asc code exceeds 255 are sent as 0. For "AB" with the defaults the data is
    ''' "2|24,2,0,65,66".
    ''' </summary>
    Public Sub AddPrimitivePrintString(ByVal value As String, Optional ByVal carattere As Byte = 2, Optional ByVal colore As Byte = 0)
        Dim stringaInvio As String = ""
        For i = 0 To value.Length - 1
            If i > 60 Then
                Exit For
            End If
            If Asc(value(i)) > 255 Then
                stringaInvio &= ",0"
            Else
                stringaInvio &= "," & Asc(value(i))
            End If
        Next

        AddCommand(New L2016Command(L2016CommandType.Primitive, "2|24," & carattere & "," & colore & stringaInvio, L2016Priority.NormalPriority))
    End Sub

    ''' <summary>
    ''' Two packets of 40 bytes cover the 640-pixel row as 80 bytes of 8 pixels: command 15 with 0
    ''' for the first half, and command 16 with 100 for the second. This is the same layout
    ''' ElaborateCommand uses for barcodes.
    ''' </summary>
    Public Sub AddPrimitivePrintTest()
        Dim primoInvio As String = "1|15,0"
        Dim secondoInvio As String = "2|16,100"
        For i = 1 To 40
            primoInvio &= ",128"
            secondoInvio &= ",128"
        Next
        AddCommand(New L2016Command(L2016CommandType.Primitive, primoInvio, L2016Priority.NormalPriority))
        AddCommand(New L2016Command(L2016CommandType.Primitive, secondoInvio, L2016Priority.NormalPriority))
    End Sub

    ''' <summary>
    ''' Runs 160 passes and queues 320 commands. For a from 1 to 40, byte a of the first half is
    ''' 127; for 41 to 80, byte a−40 of the second half is 127. Passes 81 to 160 send all zeros.
    ''' </summary>
    Public Sub AddPrimitivePrintTest2()
        Dim a As Integer = 1
        For b = 1 To 160
            Dim primoInvio As String = "1|15,0"
            Dim secondoInvio As String = "2|16,4"
            For i = 1 To 40
                If i = a Then
                    primoInvio &= ",127"
                    secondoInvio &= ",0"
                ElseIf 40 + i = a Then
                    primoInvio &= ",0"
                    secondoInvio &= ",127"
                Else
                    primoInvio &= ",0"
                    secondoInvio &= ",0"
                End If
            Next
            a += 1
            AddCommand(New L2016Command(L2016CommandType.Primitive, primoInvio, L2016Priority.NormalPriority))
            AddCommand(New L2016Command(L2016CommandType.Primitive, secondoInvio, L2016Priority.NormalPriority))
        Next
    End Sub

    ''' <summary>
    ''' Builds 640 rows, each with one lit pixel at position b, and packs every 8 characters into a
    ''' byte. For b=1 the first byte is "10000000", which is 128; for b=329 the second half's first
    ''' byte is 128. This queues 1280 commands.
    ''' </summary>
    Public Sub AddPrimitivePrintTest3()
        Dim a As Integer = 40
        For b As Integer = 1 To LARGHEZZA_AREA_STAMPA
            Dim primoInvio As String = "1|15,0"
            Dim secondoInvio As String = "2|16,1"

            Dim riga As String = ""
            For i = 1 To LARGHEZZA_AREA_STAMPA
                If b = i Then
                    riga &= "1" 'Accende
                Else
                    riga &= "0" 'Spegne
                End If
            Next


            ' a is 40 bytes per half, so characters 0–319 go to the first packet and 320–639 to
            ' the second.
            For i = 0 To a - 1
                primoInvio &= "," & Convert.ToByte(riga.Substring(i * 8, 8), 2)
                secondoInvio &= "," & Convert.ToByte(riga.Substring((a + i) * 8, 8), 2)
            Next

            AddCommand(New L2016Command(L2016CommandType.Primitive, primoInvio, L2016Priority.NormalPriority))
            AddCommand(New L2016Command(L2016CommandType.Primitive, secondoInvio, L2016Priority.NormalPriority))
        Next
    End Sub
#End Region

#Region "Thread"
    ''' <summary>
    ''' Polls every 50 ms while the queue is empty. Selection and removal happen under listLock and
    ''' execution under cmdLock, so Add calls never wait for a command to finish.
    ''' </summary>
    Private Sub ThreadSub()
        Dim cmd As L2016Command
        While threadOn
            cmd = Nothing
            SyncLock listLock
                'Resetta interrupt
                SetInterrupted(False)
                If commandList.Count > 0 Then
                    ' Priority order: the first InterruptRead, else the first InterruptQueue, else
                    ' the oldest entry. Commands of equal priority therefore run in FIFO order.
                    cmd = commandList.FirstOrDefault(Function(c) c.Priority = L2016Priority.InterruptRead)
                    If cmd Is Nothing Then
                        cmd = commandList.FirstOrDefault(Function(c) c.Priority = L2016Priority.InterruptQueue)
                        If cmd Is Nothing Then
                            cmd = commandList.FirstOrDefault
                        End If
                    End If

                    If cmd IsNot Nothing Then
                        ' Removal is by reference, so only the chosen instance leaves the list.
                        commandList.Remove(cmd)
                    End If
                End If
            End SyncLock

            If cmd IsNot Nothing Then
                SyncLock cmdLock
                    If threadOn Then
                        Log(Logger.LogLevels.Debug, "Lettore2016", "Executing command: " & cmd.Type.ToString & " - " & cmd.Data & " - " & cmd.Priority.ToString)

                        ElaborateCommand(cmd)
                    End If
                End SyncLock
            Else
                Threading.Thread.Sleep(50)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Runs on the worker thread inside cmdLock, so it may take hidLock and then listLock but never
    ''' the reverse.
    ''' </summary>
    Protected Overridable Sub ElaborateCommand(ByVal cmd As L2016Command)
        Select Case cmd.Type
            Case L2016CommandType.EmptyQueue
                SyncLock listLock
                    ' Val("1") is 1 and clears everything. Val("0") keeps queued non-primitive
                    ' commands such as SynchUSB and PrintCode128.
                    If Val(cmd.Data) >= 1 Then
                        commandList.Clear()
                    Else
                        commandList.RemoveAll(Function(c) c.Type = L2016CommandType.Primitive)
                    End If
                End SyncLock
            Case L2016CommandType.SynchUSB
                ' A close and reopen on a device that is already open resets its handle without a
                ' new enumeration.
                If FindHid() Then
                    hid_USB.CloseDevice()
                    hid_USB.OpenDevice()
                Else
                    SendError(L2016ErrorType.HidNotInitialized, "Hid not initializied")
                End If
            Case L2016CommandType.Primitive
                Dim values As String() = cmd.Data.Split("|")
                ' "2|18,0,20,20,0,0,0,0" becomes 2 reads of the bytes 18,0,20,20,0,0,0,0. Each
                ' comma item must be an integer 0–255 for CByte.
                WritePrimitiveHid(values(1).Split(",").Aggregate(New List(Of Byte), Function(list, val) As List(Of Byte)
                                                                                         list.Add(CByte(val))
                                                                                         Return list
                                                                                     End Function).ToArray(), CType(Val(values(0)), Int16))
            Case L2016CommandType.PrintCode128
                Dim i As Integer = InStr(cmd.Data, "|")
                ' InStr is 1-based, so Left(i−1) gives "100,2", and Mid(i+1) gives the text after
                ' the first pipe.
                Dim values As String() = Left(cmd.Data, i - 1).Split(",")
                Dim barcodeText As String = Mid(cmd.Data, i + 1)
                Dim valori As List(Of Byte) = values.Aggregate(New List(Of Byte), Function(list, val) As List(Of Byte)
                                                                                      list.Add(CByte(val))
                                                                                      Return list
                                                                                  End Function)

                ' valori(1) is the bar width and valori(0) the row height. An empty text returns
                ' an empty array, which is skipped below without an error.
                Dim scriviCode As Byte() = MakeBarcode(barcodeText, valori(1), BarcodeLib.TYPE.CODE128, BarcodeLib.AlignmentPositions.CENTER)
                If scriviCode Is Nothing Then
                    SendError(L2016ErrorType.BarcodePrintError, "Impossible to print barcode: " & barcodeText)
                    Exit Select
                End If
                If scriviCode.Length > 0 Then
                    ' Each packet is 2 header bytes plus 40 image bytes. The first sends bytes
                    ' 0–39 of the 80-byte row after 15,0; the second sends bytes 40–79 after 16
                    ' and the height.
                    Dim lunghezzaInvio As UShort = 42
                    Dim prima As Byte() = New Byte(lunghezzaInvio - 1) {}
                    Dim seconda As Byte() = New Byte(lunghezzaInvio - 1) {}
                    prima(0) = &HF
                    prima(1) = &H0
                    seconda(0) = &H10
                    seconda(1) = valori(0)

                    For i = 2 To lunghezzaInvio - 1
                        prima(i) = scriviCode(i - 2)
                        seconda(i) = scriviCode(lunghezzaInvio - 2 + (i - 2))
                    Next

                    ' The second half is sent only if the first got a matching reply. Errors from
                    ' both packets are reported as BarcodePrintError.
                    If WritePrimitiveHid(prima, 1, True, L2016ErrorType.BarcodePrintError) IsNot Nothing Then
                        WritePrimitiveHid(seconda, 2, True, L2016ErrorType.BarcodePrintError)
                    End If
                End If
        End Select
    End Sub
#End Region

#Region "HID"
    ''' <summary>
    ''' Returns the reply without its first byte, or Nothing on any failure after raising an error.
    ''' extErrorType, when given, replaces every error type reported here.
    ''' </summary>
    Protected Overridable Function WritePrimitiveHid(ByVal values As Byte(), ByVal numOfReads As Int16, Optional sendEventBack As Boolean = True, Optional extErrorType As L2016ErrorType? = Nothing) As Byte()
        SyncLock hidLock
            If _findHid() Then
                ' A zero byte is prepended as the report ID, so values(0), the command byte, is
                ' the first payload byte.
                hid_USB.Write(New Byte(0) {}.Concat(values).ToArray)
                ' Only the last read's response is judged below, because each ReadHidWithCallback
                ' starts by clearing hid_Response.
                For i = 1 To numOfReads
                    If ReadHidWithCallback() AndAlso hid_Response IsNot Nothing Then
                        ' Byte 0 of the reply is skipped; Mid(data, 2) removes the leading dash.
                        Dim data As String = hid_Response.Data.Skip(1).Aggregate("", Function(str As String, b As Byte) str & "-" & b)
                        Log(Logger.LogLevels.Debug, "Lettore2016 - WritePrimitiveHid", "HidResponse: (" & hid_Response.Data.Skip(1).Count & ") " & Mid(data, 2))
                    End If
                Next

                'Attende comunque l'ultimo comando (SCATTO FOTO), se prima c'è stato l'interrupt
                If values(0) = &H15 Then
                    ' The extra read's result is discarded, so the checks below still use the
                    ' response from the last counted read.
                    Dim prevResponse = hid_Response
                    ReadHidWithCallback()
                    hid_Response = prevResponse
                End If

                ' An interrupt wins over any response already received, and the device is closed
                ' and reopened before returning.
                If Interrupted() Then
                    SendError(If(extErrorType, L2016ErrorType.CommandInterrupt), "Command interrupt for primitive " & values(0))

                    hid_USB.CloseDevice()
                    hid_USB.OpenDevice()

                    Return Nothing
                End If
                If hid_Response Is Nothing Then
                    SendError(If(extErrorType, L2016ErrorType.ReadingTimeout), "Reading timeout " & hid_readTimeout)
                    Exit Function
                End If

                ' A reply is accepted only if it succeeded, has more than the report byte, and
                ' echoes the command byte at index 1. A different echo counts as a module error
                ' and resets the device.
                If hid_Response.Status = HidLibrary.HidDeviceData.ReadStatus.Success AndAlso hid_Response.Data.Length > 1 AndAlso hid_Response.Data(1) = values(0) Then
                    If sendEventBack Then
                        Dim data As String = hid_Response.Data.Skip(1).Aggregate("", Function(str As String, b As Byte) str & "," & b)
                        SendResponse(L2016CommandType.Primitive, data.Substring(1))
                    End If

                    Return hid_Response.Data.Skip(1).ToArray
                Else
                    SendError(If(extErrorType, L2016ErrorType.InternalModuleError), "Internal module error")

                    hid_USB.CloseDevice()
                    hid_USB.OpenDevice()
                End If
            Else
                SendError(If(extErrorType, L2016ErrorType.HidNotInitialized), "Hid not initializied")
                Exit Function
            End If
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns False only when interrupted. On a timeout it still returns True with hid_Response
    ''' left Nothing, which WritePrimitiveHid reports as ReadingTimeout.
    ''' </summary>
    Private Function ReadHidWithCallback() As Boolean
        hid_Response = Nothing
        SyncLock responseLock
            hid_ResponseSafe = Nothing
        End SyncLock

        ' hid_readTimeout is in milliseconds, so the default waits up to 20 s, checking every 10
        ' ms.
        Dim timeout As Date = Now.AddMilliseconds(hid_readTimeout)
        hid_USB.Read(AddressOf HidReadCallback)

        While Now < timeout
            If Interrupted() Then
                Return False
            End If

            SyncLock responseLock
                If hid_ResponseSafe IsNot Nothing Then
                    hid_Response = hid_ResponseSafe
                    Exit While
                End If
            End SyncLock

            Threading.Thread.Sleep(10)
        End While

        Return True
    End Function

    ''' <summary>
    ''' Runs on the library's read thread and only stores the data; all processing stays on the
    ''' worker.
    ''' </summary>
    Private Sub HidReadCallback(ByVal Data As HidLibrary.HidDeviceData)
        SyncLock responseLock
            hid_ResponseSafe = Data
        End SyncLock
    End Sub
#End Region

#Region "INTERRUPT"
    Protected Sub SetInterrupted(ByVal interrupt As Boolean)
        SyncLock interruptLock
            Me.interrupt = interrupt
        End SyncLock
    End Sub

    Protected Function Interrupted() As Boolean
        SyncLock interruptLock
            Return interrupt
        End SyncLock
    End Function
#End Region

#Region "Make Barcode"
    ''' <summary>
    ''' Renders the encoded bars into 640 pixel characters and packs them into 80 bytes. Any failure
    ''' is logged and returns Nothing; empty text returns an empty array.
    ''' </summary>
    Protected Function MakeBarcode(text As String, Optional barWidht As Byte = Nothing, Optional codeType As BarcodeLib.TYPE = BarcodeLib.TYPE.CODE128, Optional alignment As BarcodeLib.AlignmentPositions = BarcodeLib.AlignmentPositions.LEFT) As Byte()
        Try
            If text Is Nothing OrElse text = "" Then
                Return New Byte() {}
            End If
            Dim headerLen As UShort = 80
            'Area stampa: 640 pixel
            Dim values = New Byte(headerLen - 1) {}

            Dim barcode As New BarcodeLib.Barcode
            barcode.Encode(codeType, text)
            Dim encoded = barcode.EncodedValue
            If encoded.Length = 0 Then
                Throw New Exception("Encoded barcode values error (0 length)")
            End If
            If encoded.Length > LARGHEZZA_AREA_STAMPA Then
                Throw New Exception("Max length (" & LARGHEZZA_AREA_STAMPA & ") exceeded for encoded barcode values")
            End If

            ' barWidht 0, the default, picks the widest bar that fits. With 90 modules that is
            ' 640\90 = 7, giving 630 pixels. Lengths 1 and 2 would give 640 and 320, so they are
            ' capped at 255.
            Dim barWidthFinal As Byte
            If barWidht > 0 Then
                barWidthFinal = barWidht
            Else
                If LARGHEZZA_AREA_STAMPA \ encoded.Length < 255 Then
                    barWidthFinal = LARGHEZZA_AREA_STAMPA \ encoded.Length
                Else
                    barWidthFinal = 255
                End If
            End If

            Dim stampa As String = ""
            For Each ch In encoded
                For i = 1 To barWidthFinal
                    stampa &= ch
                Next
            Next

            ' An explicit width can overflow: 400 modules at width 2 is 800 pixels and fails here.
            If stampa.Length > LARGHEZZA_AREA_STAMPA Then
                Throw New Exception("Max length (" & LARGHEZZA_AREA_STAMPA & ") exceeded for final barcode values")
            End If

            Select Case alignment
                Case BarcodeLib.AlignmentPositions.LEFT
                    stampa = stampa.PadRight(LARGHEZZA_AREA_STAMPA, "0")
                Case BarcodeLib.AlignmentPositions.CENTER
                    ' For 180 pixels, PadLeft to 640−230 = 410 adds 230 zeros on the left, and
                    ' PadRight adds 230 on the right. An odd remainder puts the extra zero on the
                    ' right.
                    stampa = stampa.PadLeft(LARGHEZZA_AREA_STAMPA - (LARGHEZZA_AREA_STAMPA - stampa.Length) \ 2, "0")
                    stampa = stampa.PadRight(LARGHEZZA_AREA_STAMPA, "0")
                Case BarcodeLib.AlignmentPositions.RIGHT
                    stampa = stampa.PadLeft(LARGHEZZA_AREA_STAMPA, "0")
            End Select

            For i = 0 To headerLen - 1
                ' Each 8-character slice is read as binary, so "10000000" becomes 128 with the
                ' leftmost pixel as the high bit.
                values(i) = Convert.ToByte(stampa.Substring(i * 8, 8), 2)
            Next

            Return values
        Catch ex As Exception
            Log(Logger.LogLevels.Error, "Lettore2016", "MakeBarcode", ex)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Classes, EventHandlers and Enumerators"
    ''' <summary>
    ''' Higher values are picked first by ThreadSub. InterruptRead also interrupts a read in
    ''' progress when it is enqueued.
    ''' </summary>
    Public Enum L2016Priority As Byte
        NormalPriority = 0
        InterruptQueue = 1
        InterruptRead = 2
    End Enum

    Public Enum L2016CommandType As Int16
        EmptyQueue = 0
        SynchUSB = 1

        Primitive = 10

        PrintCode128 = 20
    End Enum

    Public Enum L2016ErrorType As Int16
        HidNotInitialized = -1
        InternalModuleError = 0
        ReadingTimeout = 1
        CommandInterrupt = 2

        BarcodePrintError = 20
    End Enum

    ''' <summary>
    ''' The format of Data depends on Type: "1"/"0" for EmptyQueue, Nothing for SynchUSB,
    ''' "reads|bytes" for Primitive, and "height,width|text" for PrintCode128.
    ''' </summary>
    Public Class L2016Command
        Public Sub New(type As L2016CommandType, Optional data As String = Nothing, Optional priority As L2016Priority = L2016Priority.NormalPriority)
            Me.Type = type
            Me.Data = data
            Me.Priority = priority
        End Sub

        Public Property Type As L2016CommandType
        Public Property Data As String
        Public Property Priority As L2016Priority
    End Class


    Public Delegate Sub L2016ErrorEventHandler(type As L2016ErrorType, description As String)
    Public Delegate Sub L2016ResponseEventHandler(type As L2016CommandType, data As String)

    ''' <summary>
    ''' The event is raised on a new thread so handlers cannot block the worker while it holds
    ''' cmdLock and hidLock. As a result, the order in which clients receive successive events is
    ''' not guaranteed.
    ''' </summary>
    Protected Sub SendError(ByVal type As L2016ErrorType, ByVal description As String)
        Log(Logger.LogLevels.Error, "Lettore2016 - Error", type.ToString & " - " & description)

        Dim DispatcherThread As New Threading.Thread(AddressOf ErrorCallback)
        DispatcherThread.Start(New Tuple(Of L2016ErrorType, String)(type, description))
    End Sub

    ''' <summary>
    ''' Exceptions thrown by event handlers are caught here: COMException is ignored and others are
    ''' logged as Critical, so they cannot end the process from this thread.
    ''' </summary>
    Protected Overridable Sub ErrorCallback(ByVal data As Tuple(Of L2016ErrorType, String))
        Try
            RaiseEvent L2016Error(data.Item1, data.Item2)
        Catch ex As COMException
            'blank handler in a case COM-event have not any subscribers
        Catch ex As Exception
            Log(Logger.LogLevels.Critical, "Lettore2016", "L2016Error Event", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same separate-thread dispatch as SendError, with the same effect on event ordering.
    ''' </summary>
    Protected Sub SendResponse(ByVal type As L2016CommandType, ByVal data As String)
        Log(Logger.LogLevels.Debug, "Lettore2016 - Response", type.ToString & " - " & data)

        Dim DispatcherThread As New Threading.Thread(AddressOf ResponseCallback)
        DispatcherThread.Start(New Tuple(Of L2016CommandType, String)(type, data))
    End Sub

    Protected Overridable Sub ResponseCallback(ByVal data As Tuple(Of L2016CommandType, String))
        Try
            RaiseEvent L2016Response(data.Item1, data.Item2)
        Catch ex As COMException
            'blank handler in a case COM-event have not any subscribers
        Catch ex As Exception
            Log(Logger.LogLevels.Critical, "Lettore2016", "L2016Response Event", ex)
        End Try
    End Sub
#End Region

End Class

End Namespace
