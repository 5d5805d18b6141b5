' Drives a ticket reader over HID and a serial barcode scanner (ScannerN5600) as one COM-visible
' component. Open, Read, Eject, Stop and Close only check the public status and put a single
' request into _userInput while holding publicInputLock and then _status.Lock. The worker thread
' started by Open runs ThreadSub: every 10 ms HandleInput consumes that request, then ExecStatus
' runs one step of the [internal] state machine. Those steps move the ticket with the Do... HID
' commands and wait for codes that ScannerRead drops into lettura. Results and status changes go
' out as events, each raised on its own thread. Open must come first, and Close is accepted only
' in Disattivato. Option Compare Text makes every string comparison here case-insensitive,
' including the match of the verification barcode.
Option Compare Text

Imports System.Threading
Imports PriroLor.Util.SelnoviaThreading
Imports System.Runtime.InteropServices
Imports PriroLor.Advance.Authentication
Imports PriroLor.IO.FileSystem.Logger
Imports PriroLor.IO.Hardware.Scanner
Imports BarcodeLib

Namespace IO.Hardware.Lettore.Proscan

<ComClass(Proscan.ClassId, Proscan.InterfaceId, Proscan.EventsId)>
Partial Public Class Proscan
    Inherits Lettore2016

#Region "COM GUIDs"
    ''' <summary>
    ''' The ComClass attribute uses these three GUIDs as the identities of the class, its dispatch
    ''' interface and its event interface. Changing any of them changes what COM clients bind to.
    ''' </summary>
    Public Const ClassId As String = "3f79b934-bd44-4f51-8262-67989b63dbb2"
    Public Const InterfaceId As String = "62c9d509-ee4f-4a8b-9965-e3b97adbbe39"
    Public Const EventsId As String = "aa9c7af4-bdcb-4e59-9127-ab5c9f9b16fa"
#End Region

#Region "Past constants and variables"

#Region "Standard constants"

    ''' <summary>
    ''' Positions are absolute step counts measured from where the take command leaves the ticket
    ''' (posizioneBiglietto = 0). Each move sends the difference to DoStep. In tail mode, reading
    ''' leaves the ticket at 800, so the final print target 420 gives a step of 420 - 800 = -380.
    ''' </summary>
    Protected Const DISTANZA_PUNTO_LETTURA_PUNTO_STAMPA As Integer = 800
    ''' <summary>
    ''' Head-mode reading position. After the take, DoStep(500 - 0) moves the ticket 500 steps
    ''' forward.
    ''' </summary>
    Protected Const POSIZIONE_INTERNO_TESTA As Integer = 500
    Protected Const POSIZIONE_INTERNO_CODA As Integer = 800
    'Differenze di velocità/spinta tra inserimento e re-introduzione del biglietto
    Protected Const POSIZIONE_STAMPA_VERIFICA_TESTA As Integer = 200
    ''' <summary>
    ''' Sent as the height byte (byte 1) of the second barcode report in DoPrintBarcode.
    ''' </summary>
    Protected Const ALTEZZA_STAMPA_VERIFICA As Byte = 30
    ''' <summary>
    ''' Bar width handed to MakeBarcode when the verification barcode is built.
    ''' </summary>
    Protected Const LARGHEZZA_BARRE_STAMPA_VERIFICA As Byte = 10
    
    ''' <summary>
    ''' From the verification print position 200, reaching -600 takes a step of -800. That brings
    ''' the printed barcode back under the scanner.
    ''' </summary>
    Protected Const POSIZIONE_LEGGI_VERIFICA_TESTA As Integer = -600
    ''' <summary>
    ''' Milliseconds the scanner gets to reread the verification barcode before the check counts as
    ''' failed (NoCartaTermica).
    ''' </summary>
    Protected Const TIMEOUT_LEGGI_VERIFICA As Integer = 1000
    
    ''' <summary>
    ''' In head mode with the verification pass done the ticket sits at -600, so the final step is
    ''' 980 - (-600) = 1580. Without verification it is 980 - 500 = 480.
    ''' </summary>
    Protected Const POSIZIONE_STAMPA_TESTA As Integer = 980
    Protected Const POSIZIONE_STAMPA_CODA As Integer = 420
    ''' <summary>
    ''' Sent as byte 1 of every text print report built by DoPrintText.
    ''' </summary>
    Protected Const DIMENSIONE_CARATTERE_STAMPA As Byte = 3
''' <summary>
''' Ejection is retried until tentativiEspulsione reaches 3, and each try waits
''' TIMEOUT_ATTESA_ESPULSIONE (5 s) for the ticket to leave. That gives at most about 15 s of
''' waiting before the worker gives up to Disattivato.
''' </summary>
Protected Const MAX_TENTATIVI_ESPULSIONE As Byte = 3
    ''' <summary>
    ''' Passed as the timeout byte of DoIncamera and DoRigetta; the device interprets its unit.
    ''' </summary>
    Protected Const TIMEOUT_ESPULSIONE As Byte = 20
    Protected Const TIMEOUT_ATTESA_ESPULSIONE As Byte = 5
    
    ''' <summary>
    ''' Milliseconds of scanning allowed after the ticket has been stepped under the scanner in the
    ''' internal modes.
    ''' </summary>
    Protected Const TIMEOUT_EXTRA_LETTURA_INTERNA As Integer = 1000

#End Region

#End Region

#Region "Fields"

    '---------------------------------------------------------------------
    ' Thread e input esterni
    ' Raccolgono le richieste pubbliche e le conservano forzando l'invio
    ' solo dopo il ciclo principale
    '---------------------------------------------------------------------
    Private th As Thread
    ''' <summary>
    ''' The worker sets it True as its first action and False when its loop ends. Open spins until
    ''' it is True and Close spins until it is False again.
    ''' </summary>
    Private thOn As New Sync(Of Boolean)(False)
    ''' <summary>
    ''' One queued public request. Tipo selects the command, Str carries a supplied code (Read) or
    ''' the text to print (Eject), and Bool carries the interno flag of Eject. It lives in the
    ''' single _userInput slot, which is read and written only under _status.Lock. A new request of
    ''' the same kind replaces a pending one; a different kind is refused with Occupato until
    ''' HandleInput takes it.
    ''' </summary>
    Protected Class UserInput
        Public Enum UserInputType As Byte
            Read = 0
            Eject = 1
            [Stop] = 2
            [Close] = 3
        End Enum
        Public Property Tipo As UserInputType
        Public Property Str As String
        Public Property [Bool] As Boolean
        Public Sub New(ByVal tipo As UserInputType, Optional ByVal str As String = Nothing, Optional ByVal [bool] As Boolean = False)
            Me.Tipo = tipo
            Me.Str = str
            Me.Bool = [bool]
        End Sub
    End Class
    ' Input completo e su cui deve essere ancora preso lock
    ' prima della scrittura anche se tutto è nel Sync
    Private ReadOnly publicInputLock As New Object
    ' Input processato, viene convalidato solo se vuoto
    Protected _userInput As UserInput = Nothing
    '---------------------------------------------------------------------

    '---------------------------------------------------------------------
    ' Stati
    ' Descrivono cosa sta succedendo e deve essere coerente
    ' con userInput
    '---------------------------------------------------------------------
    ' Stato interno
    ' Descrive esattamente il comportamento
    Protected Enum InternalStatus As Byte
        ''' <summary>
        ''' The worker's step within a cycle; ExecStatus runs one step per loop and each step
        ''' chooses the next. A typical internal-mode path is: IniziaLettura, VerificaLibero,
        ''' AttendiInserimento, PosizioneInserimento, Lettura, optionally the four verification
        ''' steps, AttendiComandoEject, optionally PosizioneStampaFinale and StampaFinale, then
        ''' Espulsione and AttendiEspulsione.
        ''' </summary>
        Disattivo = 0
        AttesaRiattivazione = 1
        IniziaLettura = 2
        VerificaLibero = 3 'Se c'è un biglietto al volo evita di spingere anche il secondo
        AttendiInserimento = 4
        PosizioneInserimento = 5
        Lettura = 6
        PosizioneStampaVerifica = 7
        StampaVerificaCarta = 8
        PosizioneLeggiVerifica = 9
        LetturaVerificaCarta = 10
        AttendiComandoEject = 11
        PosizioneStampaFinale = 12
        StampaFinale = 13
        Espulsione = 14
        AttendiEspulsione = 15
    End Enum
    Protected Enum ProscanError As Byte
        ''' <summary>
        ''' Records how the last device command failed. GetInput and each Do... function set it, and
        ''' HandleProscanError maps it to a public status and a read error.
        ''' </summary>
        Comunicazione = 0
        TimeoutBreve = 1
        Timeout = 2
        NoPaper = 3
    End Enum
    ''' <summary>
    ''' Written only on the worker thread: by ThreadSub, HandleInput, ExecStatus and
    ''' HandleProscanError.
    ''' </summary>
    Protected [internal] As InternalStatus = InternalStatus.Disattivo
    ''' <summary>
    ''' Nothing after the last device command succeeded. In ExecStatus, the empty "If Not
    ''' lastProscanError Is Nothing Then" branches rely on CheckSensoriCarta having already passed
    ''' the error to HandleProscanError.
    ''' </summary>
    Protected lastProscanError As ProscanError? = Nothing
    Protected Class ProscanInput
        ''' <summary>
        ''' Filled by GetInput. A sensor counts as active when its response byte is 0.
        ''' </summary>
        Public Property Inserimento As Boolean
        Public Property Interno As Boolean
        Public Property SpecchioGiu As Boolean
        Public Property Inserimento1 As Boolean
        Public Property Inserimento2 As Boolean
        Public Property Temp As Byte
    End Class
    Protected lastProscanInput As New ProscanInput
    ''' <summary>
    ''' Mirror position in DoSpecchioSu units: 0 means down and Nothing means unknown. GetInput
    ''' resets it to 0 whenever the mirror reports down.
    ''' </summary>
    Protected internalPosizioneSpecchio As Integer? = Nothing
    ''' <summary>
    ''' Cumulative DoStep offset of the ticket since the take command, which counts as 0. It is
    ''' Nothing until the take succeeds in the current cycle, which is how PosizioneInserimento
    ''' tells its first pass from its second.
    ''' </summary>
    Protected posizioneBiglietto As Integer? = Nothing
    ' Valore sincronizzato tra scanner e lettore
    Protected lettura As New Sync(Of String)(Nothing)
    ''' <summary>
    ''' Deadline of the current reading wait, compared with Now on every loop. The code it waits for
    ''' arrives in lettura: from ScannerRead (first read only), from IniziaLettura via CodiceInput,
    ''' or from a Read that carries a code.
    ''' </summary>
    Protected fineAttesaLettura As DateTime = Now
    Protected _codiceInput As String = Nothing
    ''' <summary>
    ''' Read-once. The getter returns the stored code and clears it, so a code supplied with Read
    ''' seeds only the next IniziaLettura.
    ''' </summary>
    Protected Property CodiceInput() As String
        Get
            Dim s As String = _codiceInput
            _codiceInput = Nothing
            Return s
        End Get
        Set(ByVal value As String)
            _codiceInput = value
        End Set
    End Property
    ''' <summary>
    ''' Ticket code held back while the verification barcode is printed and reread. It becomes
    ''' LastReadCode only if the verification matches.
    ''' </summary>
    Protected remLettura As String = Nothing
    Protected rnd As New Random()
    ''' <summary>
    ''' Random hexadecimal text printed during verification and expected back from the scanner.
    ''' </summary>
    Protected verificaCode As String = Nothing
    ''' <summary>
    ''' Nothing until an Eject is handled. True makes Espulsione use DoIncamera; False or Nothing
    ''' uses DoRigetta.
    ''' </summary>
    Protected ejectInterno As Boolean? = Nothing
    Protected ejectStampa As String = Nothing
    ''' <summary>
    ''' Reset to 0 by IniziaLettura and increased before each ejection attempt.
    ''' </summary>
    Protected tentativiEspulsione As Byte = 0
    Protected fineAttesaEspulsione As DateTime = Now
    Protected fineAttesaRiattivazione As DateTime = Now
    ''' <summary>
    ''' Set by Stop, or when the ticket is pulled out while waiting for Eject. Once set, the end of
    ''' the cycle goes to Disattivato instead of restarting. IniziaLettura clears it.
    ''' </summary>
    Protected stoppato As Boolean = False
    '----------------------------------------------------------------------

    '----------------------------------------------------------------------
    ' Costanti e variabili d'ambiente sincronizzate in thread
    '----------------------------------------------------------------------
    ' Stato pubblico
    ' Per evitare ambiguità indica Disattivato dopo il break in un loop
    ' continuo e prima che sia effettivamente disattivato
    Protected _status As New Sync(Of ProscanStatus)(ProscanStatus.Deinizializzato)
    Public Enum ProscanStatus As Byte
        Deinizializzato = 0
        Disattivato = 1
        AttesaInserimento = 2
        Lettura = 3
        AttesaEspulsione = 4
        Espulsione = 5
    End Enum
    Public Enum ProscanMode As Byte
        ''' <summary>
        ''' LetturaEsterna reads with the scanner alone. Both internal modes take the ticket in;
        ''' they differ in the take command and in the target positions used.
        ''' </summary>
        LetturaEsterna = 1
        LetturaInternaTesta = 2
        LetturaInternaCoda = 3
    End Enum
    Protected _modalitaLettura As New Sync(Of ProscanMode)(ProscanMode.LetturaEsterna)
    ''' <summary>
    ''' Controls the automatic restart after a cycle. A negative value stops after one cycle, 0
    ''' restarts at once, and a positive value waits that many milliseconds in AttesaRiattivazione.
    ''' </summary>
    Protected Const DEFAULT_CONTINUOUS_DELAY As Integer = 0
    Protected _continuousDelay As New Sync(Of Integer)(DEFAULT_CONTINUOUS_DELAY)
    Protected Const DEFAULT_VERIFICA_CARTA_TERMICA As Boolean = False
    Protected _verificaCartaTermica As New Sync(Of Boolean)(DEFAULT_VERIFICA_CARTA_TERMICA)
    ''' <summary>
    ''' -1 leaves the mirror where it is. InitProscan positions it only for values of 0 or more.
    ''' </summary>
    Protected Const DEFAULT_POSIZIONE_SPECCHIO As Integer = -1
    Protected _posizioneSpecchio As New Sync(Of Integer)(DEFAULT_POSIZIONE_SPECCHIO)
    ''' <summary>
    ''' The device receives 255 minus this value. The default &amp;HF5 (245) is therefore sent as
    ''' 10, and 255 is sent as 0.
    ''' </summary>
    Protected Const DEFAULT_VELOCITA_LETTURA As Byte = &HF5
    Protected _velocitaLettura As New Sync(Of Byte)(DEFAULT_VELOCITA_LETTURA)
    ''' <summary>
    ''' Passed as the short timeout to DoPrendi and as the timeout to DoPrendiInizio.
    ''' </summary>
    Protected Const DEFAULT_TIMEOUT_INTERNO As Byte = 5
    Protected _timeoutInterno As New Sync(Of Byte)(DEFAULT_TIMEOUT_INTERNO)
    ''' <summary>
    ''' Seconds of scanning allowed in external mode. It is also the timeout byte given to DoPrendi
    ''' in head mode.
    ''' </summary>
    Protected Const DEFAULT_TIMEOUT_LETTURA As Byte = 20
    Protected _timeoutLettura As New Sync(Of Byte)(DEFAULT_TIMEOUT_LETTURA)
    '----------------------------------------------------------------------

    '----------------------------------------------------------------------
    ' Comunicazione con lo scanner e fine del ciclo
    '----------------------------------------------------------------------
    Private ReadOnly scannerLock As New Object
    ''' <summary>
    ''' Nothing while the scanner is closed. scannerLock guards its creation and disposal, and its
    ''' SerialRead event feeds ScannerRead.
    ''' </summary>
    Protected WithEvents Scanner As ScannerN5600 = Nothing
    Protected _lastReadCode As New Sync(Of String)("")
    Protected scannerThread As Thread
    ''' <summary>
    ''' While True, ScannerThreadSub repeats StartReading every second so scanning keeps going.
    ''' </summary>
    Protected scannerActive As New Sync(Of Boolean)(False)
    '----------------------------------------------------------------------

#End Region

    ''' <summary>
    ''' No device is opened and no worker is started here; Open must be called before Read, Eject,
    ''' Stop or Close can succeed.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        PrireLia.IsAuthorized(ClassId)
    End Sub

#Region "Interfaccia pubblica"

#Region "Eventi e interfacce"

#Region "Eventi"

    Public Enum ProscanReadError As Byte
        ErroreGenerico = 0
        BigliettoPresente = 1
        BigliettoRimosso = 2
        BigliettoIncastrato = 3
        ErroreLettura = 4
        NoCartaTermica = 5
    End Enum

    ''' <summary>
    ''' Each event is raised on a new thread (see SendCodeRead and its siblings). Handlers therefore
    ''' do not block the worker loop, and nothing here orders them against one another.
    ''' </summary>
    Public Event OnCodeRead(ByVal codice As String)
    Public Event OnReadError(ByVal errore As ProscanReadError)
    Public Event OnStatusChange(ByVal vecchioStato As ProscanStatus, ByVal nuovoStato As ProscanStatus)

#End Region

#Region "Errori invocazione"

    Public Enum ProscanResp As Short
        ''' <summary>
        ''' Returned by the public methods. Negative values are failures, and 2 means the request
        ''' was already satisfied: Open on an open device, or Close on a closed one.
        ''' </summary>
        GiaOk = 2
        Ok = 1
        ErroreGenerico = 0
        StatoErrato = -1
        Occupato = -2
        ImpossibileConnettereLettore = -3
        ImpossibileConnettereScanner = -4
        ImpossibileDisconnettereLettore = -5
        ImpossibileDisconnettereScanner = -6
    End Enum

#End Region

    Public Overrides Function Start() As Boolean
        ' Start, Finish and AddCommand of the base class are not usable through this class. The
        ' device is driven only through Open, Read, Eject, Stop and Close.
        Throw New NotImplementedException("Impossibile chiamare questa procedura della classe base da questa istanza")
    End Function
    Public Overrides Function Finish() As Boolean
        Throw New NotImplementedException("Impossibile chiamare questa procedura della classe base da questa istanza")
    End Function
    Protected Overrides Sub AddCommand(ByVal command As L2016Command)
        Throw New NotImplementedException("Impossibile chiamare questa procedura della classe base da questa istanza")
    End Sub

#End Region

#Region "Proprietà e metodi pubblici"

#Region "Proprietà pubbliche"

    Public Readonly Property Lettore2016 As Lettore2016
        Get
            ' Returns this same instance typed as its base class.
            Return Me
        End Get
    End Property


    ' Nel caso un valore generico da parte del ciclo sia Deinizializzato 
    '       Può essere solo successivo a una Close e quindi diventerà a breve deinizializzato
    ' Nel caso un valore generico da parte del ciclo sia Attesa
    '       Può essere solo successivo a una Eject e avverrà a breve 

    Public Overridable Property Status() As ProscanStatus
        Get
            ' The getter goes through ItemSync. The setter uses Item directly, because every
            ' assignment to Status in this class happens inside SyncLock _status.Lock.
            Return _status.ItemSync
        End Get
        Protected Set(ByVal value As ProscanStatus)
            ' OnStatusChange is raised only when the value actually changes; assigning the current
            ' status is silent.
            If _status.Item <> value Then
                Dim oldVal As ProscanStatus = _status.Item
                _status.Item = value
                SendStatusChange(oldVal, value)
            End If
        End Set
    End Property

    Public Overridable ReadOnly Property StatusString As String
        Get
            ' Display text for the public status; a value outside the enum gives an empty string.
            Select Case Status
                Case ProscanStatus.Deinizializzato
                    Return "Deinizializzato"
                Case ProscanStatus.Disattivato
                    Return "Disattivato"
                Case ProscanStatus.AttesaInserimento
                    Return "Attesa Inserimento"
                Case ProscanStatus.Lettura
                    Return "Lettura"
                Case ProscanStatus.AttesaEspulsione
                    Return "Attesa Espulsione"
                Case ProscanStatus.Espulsione
                    Return "Espulsione"
                Case Else
                    Return ""
            End Select
        End Get
    End Property

    Public Overridable ReadOnly Property ModalitaLettura As ProscanMode
        Get
            Return _modalitaLettura.ItemSync
        End Get
    End Property
    Protected ReadOnly Property LetturaInterna As Boolean
        Get
            ' True for both internal modes; the mode is read under its own lock.
            LetturaInterna = False
            SyncLock _modalitaLettura.Lock
                LetturaInterna = _modalitaLettura.Item = ProscanMode.LetturaInternaTesta OrElse _modalitaLettura.Item = ProscanMode.LetturaInternaCoda
            End SyncLock
        End Get
    End Property

    Public Overridable ReadOnly Property ContinuousDelay As Integer
        Get
            Return _continuousDelay.ItemSync
        End Get
    End Property

    Public Overridable ReadOnly Property VerificaCartaTermica As Boolean
        Get
            Return _verificaCartaTermica.ItemSync
        End Get
    End Property

    Public Overridable ReadOnly Property PosizioneSpecchio As Integer
        Get
            Return _posizioneSpecchio.ItemSync
        End Get
    End Property

    Public Overridable ReadOnly Property VelocitaLettura As Byte
        Get
            Return _velocitaLettura.ItemSync
        End Get
    End Property

    Public Overridable ReadOnly Property TimeoutInterno As Byte
        Get
            Return _timeoutInterno.ItemSync
        End Get
    End Property

    Public Overridable ReadOnly Property TimeoutLettura As Byte
        Get
            Return _timeoutLettura.ItemSync
        End Get
    End Property

    Public Overridable ReadOnly Property PeripheralName As String
        Get
            SyncLock scannerLock
                ' Empty text while the scanner is not open.
                If Not Scanner Is Nothing Then
                    Return Scanner.PeripheralName
                Else
                    Return ""
                End If
            End SyncLock
        End Get
    End Property
    Public Overridable ReadOnly Property ScannerCom As String
        Get
            SyncLock scannerLock
                If Not Scanner Is Nothing Then
                    Return Scanner.PortName
                Else
                    Return ""
                End If
            End SyncLock
        End Get
    End Property


    Public Overridable Property LastReadCode As String
        Get
            Return _lastReadCode.ItemSync
        End Get
        Protected Set(ByVal value As String)
            ' A Nothing code is ignored. Any other value, even one equal to the previous code, is
            ' stored and raises OnCodeRead.
            If Not value Is Nothing Then
                _lastReadCode.ItemSync = value
                SendCodeRead(value)
            End If
        End Set
    End Property

#End Region

#Region "Metodi pubblici"

    ' Se finisce lo stato dovrebbe essere attesa espulsione
    ' A meno del caso in cui la lettura avviene all'interno
    ' Nel primo caso il buffer conterrà il codice, nel secondo il codice sarà in remLettura

    'Apre la comunicazione, azzera le variabili e lo stato
    Public Overridable Function Open(ByVal modalitaLettura As ProscanMode, Optional ByVal continuousDelay As Integer = DEFAULT_CONTINUOUS_DELAY, Optional ByVal verificaCartaTermica As Boolean = DEFAULT_VERIFICA_CARTA_TERMICA, Optional ByVal posizioneSpecchio As Integer = DEFAULT_POSIZIONE_SPECCHIO, Optional ByVal velocitaLettura As Byte = DEFAULT_VELOCITA_LETTURA, Optional ByVal timeoutInterno As Byte = DEFAULT_TIMEOUT_INTERNO, Optional ByVal timeoutLettura As Byte = DEFAULT_TIMEOUT_LETTURA) As ProscanResp
        ' Like Read, Eject, Stop and Close, this takes publicInputLock first and then
        ' _status.Lock.
        SyncLock publicInputLock
            SyncLock _status.Lock
                ' Only a closed device can be opened. Any other status returns GiaOk without
                ' touching the settings.
                If _status.Item <> ProscanStatus.Deinizializzato Then Return ProscanResp.GiaOk
                _modalitaLettura.ItemSync = modalitaLettura
                _continuousDelay.ItemSync = continuousDelay
                _verificaCartaTermica.ItemSync = False
                _posizioneSpecchio.ItemSync = posizioneSpecchio
                _velocitaLettura.ItemSync = velocitaLettura
                _timeoutInterno.ItemSync = timeoutInterno
                _timeoutLettura.ItemSync = timeoutLettura
                ' The scanner is opened before the reader. If the reader fails, the scanner is
                ' closed again so the method does not return with one device open.
                If Not OpenScanner() Then Return ProscanResp.ImpossibileConnettereScanner
                If Not OpenLettore() Then
                    CloseScanner()
                    Return ProscanResp.ImpossibileConnettereLettore
                End If
                ' Disattivato must be set before the worker starts, because ThreadSub loops only
                ' while the status differs from Deinizializzato.
                Status = ProscanStatus.Disattivato
            End SyncLock

            'Fa partire il thread per gestire gli eventuali comandi sincroni inviati in seguito dal lettore
            Me.th = New Thread(AddressOf ThreadSub)
            Me.th.Start()

            'Necessaria l'attesa per evitare di lasciare richieste indeterminate
            While Not thOn.ItemSync
                ' Waits until the worker has started, so a request queued right after Open is
                ' processed.
                Thread.Sleep(10)
            End While

            Me.Log(Logger.LogLevels.Information, "Proscan", "Open: " & modalitaLettura.ToString() & " - " & continuousDelay & " - " & verificaCartaTermica & " - " & posizioneSpecchio & " - " & velocitaLettura & " - " & timeoutInterno & " - " & timeoutLettura, Nothing)
        End SyncLock
        Return ProscanResp.Ok
    End Function

    'Close slave
    Public Overridable Function Close() As ProscanResp
        SyncLock publicInputLock
            SyncLock _status.Lock
                Select Case _status.Item
                    Case ProscanStatus.Deinizializzato
                        ' A communication error ends the worker with the devices still open.
                        CloseLettore()
                        CloseScanner()
                        Return ProscanResp.GiaOk
                    Case ProscanStatus.Disattivato
                        'Controllo per evitare di superare precedenti comandi
                        If Not _userInput Is Nothing Then Return ProscanResp.Occupato
                        ' HandleInput acts on Close only while the worker is in Disattivo or
                        ' AttesaRiattivazione. Both of those show Disattivato publicly.
                        _userInput = New UserInput(UserInput.UserInputType.Close)
                    Case Else
                        Return ProscanResp.StatoErrato
                End Select
            End SyncLock
            While thOn.ItemSync
                ' Waits for the worker to set Deinizializzato and leave its loop. The worker never
                ' takes publicInputLock, so holding it here does not stall the worker.
                Thread.Sleep(10)
            End While
            Me.Log(Logger.LogLevels.Information, "Proscan", "Close", Nothing)
            ' The devices are closed only after the worker has stopped using them.
            If Not CloseLettore() Then Return ProscanResp.ImpossibileDisconnettereLettore
            If Not CloseScanner() Then Return ProscanResp.ImpossibileDisconnettereScanner
        End SyncLock
        Return ProscanResp.Ok
    End Function


    Public Overridable Function Read(Optional ByVal codice As String = "") As ProscanResp
        SyncLock publicInputLock
            ' Nothing is treated as an empty code.
            If codice Is Nothing Then codice = ""
            SyncLock _status.Lock
                Select Case _status.Item
                    Case ProscanStatus.Disattivato, ProscanStatus.AttesaInserimento, ProscanStatus.Lettura
                        ' A pending Read is replaced; any other pending request makes Read return
                        ' Occupato.
                        If Not _userInput Is Nothing AndAlso _userInput.Tipo <> UserInput.UserInputType.Read Then Return ProscanResp.Occupato
                        Me.Log(Logger.LogLevels.Information, "Proscan", "Read" + If(codice <> "", ": " + codice, ""), Nothing)
                        _userInput = New UserInput(UserInput.UserInputType.Read)
                        ' A supplied code is kept only in the internal modes. With LetturaEsterna
                        ' it is dropped and the scanner must read the ticket.
                        If codice <> "" AndAlso LetturaInterna Then _userInput.Str = codice
                        Return ProscanResp.Ok
                    Case Else
                        Return ProscanResp.StatoErrato

                End Select
            End SyncLock
        End SyncLock
    End Function

    ''' <summary>
    ''' Accepted only while the worker waits for the eject command (AttesaEspulsione). A non-empty
    ''' stampa is printed on the ticket before ejection, and interno selects DoIncamera instead of
    ''' DoRigetta.
    ''' </summary>
    Public Overridable Function Eject(Optional ByVal interno As Boolean = False, Optional ByVal stampa As String = "") As ProscanResp
        SyncLock publicInputLock
            If stampa Is Nothing Then stampa = ""
            SyncLock _status.Lock
                Select Case _status.Item
                    Case ProscanStatus.AttesaEspulsione
                        If Not _userInput Is Nothing AndAlso _userInput.Tipo <> UserInput.UserInputType.Eject Then Return ProscanResp.Occupato
                        Me.Log(Logger.LogLevels.Information, "Proscan", "Eject: " + If(interno, "In - ", "Out - ") + stampa, Nothing)
                        _userInput = New UserInput(UserInput.UserInputType.Eject, stampa, interno)
                        Return ProscanResp.Ok
                    Case Else
                        Return ProscanResp.StatoErrato
                End Select
            End SyncLock
        End SyncLock
    End Function

    Public Overridable Function [Stop]() As ProscanResp
        SyncLock publicInputLock
            SyncLock _status.Lock
                Select Case _status.Item
                    ' Stop is refused on a closed device and while waiting for Eject. In any other
                    ' status it is queued.
                    Case ProscanStatus.Deinizializzato, ProscanStatus.AttesaEspulsione
                        Return ProscanResp.StatoErrato
                    Case Else
                        If Not _userInput Is Nothing AndAlso _userInput.Tipo <> UserInput.UserInputType.Stop Then Return ProscanResp.Occupato
                        Me.Log(Logger.LogLevels.Information, "Proscan", "Stop", Nothing)
                        _userInput = New UserInput(UserInput.UserInputType.Stop)
                        Return ProscanResp.Ok
                End Select
            End SyncLock
        End SyncLock
    End Function

#End Region

#End Region

#End Region

#Region "Metodi generici"

    ''' <summary>
    ''' Worker loop: each pass consumes a pending request, runs one state step, then sleeps 10 ms.
    ''' It ends only when the status becomes Deinizializzato, either through a handled Close or
    ''' through a communication error in HandleProscanError.
    ''' </summary>
    Protected Overridable Sub ThreadSub()
        thOn.ItemSync = True
        [internal] = InternalStatus.Disattivo
        While Status <> ProscanStatus.Deinizializzato
            HandleInput()
            ExecStatus()
            Thread.Sleep(10)
        End While
        thOn.ItemSync = False

    End Sub

    Protected Overridable Sub HandleInput()
        SyncLock _status.Lock
            ' The request is taken out of the slot under _status.Lock, so the slot is free for the
            ' next public call as soon as this lock is released.
            If Not _userInput Is Nothing Then
                Dim tempInput As UserInput = _userInput
                _userInput = Nothing
                Select Case tempInput.Tipo
                    Case UserInput.UserInputType.Read
                        Select Case internal
                            ' Read starts a cycle only from idle. The public status becomes
                            ' AttesaInserimento (internal) or Lettura (external), which later Stop
                            ' and Eject calls check.
                            Case InternalStatus.Disattivo, InternalStatus.AttesaRiattivazione
                                If LetturaInterna Then
                                    CodiceInput = tempInput.Str
                                    Status = ProscanStatus.AttesaInserimento
                                Else
                                    'se è stato fornito un codice viene ignorato
                                    CodiceInput = Nothing
                                    Status = ProscanStatus.Lettura
                                End If
                                [internal] = InternalStatus.IniziaLettura
                                Return
                            ' While waiting or reading in internal mode, a supplied code is
                            ' written to lettura and scanning stops. The Lettura step then
                            ' finishes with that code as though it had been scanned.
                            Case InternalStatus.IniziaLettura, InternalStatus.VerificaLibero, InternalStatus.AttendiInserimento,
                                InternalStatus.PosizioneInserimento, InternalStatus.Lettura
                                If Not tempInput.Str Is Nothing AndAlso LetturaInterna Then
                                    lettura.ItemSync = tempInput.Str
                                    ScannerStopReading()
                                End If
                                Return
                            ' During verification, a supplied code replaces the held ticket code.
                            ' It is reported if the verification barcode is read back.
                            Case InternalStatus.PosizioneStampaVerifica, InternalStatus.StampaVerificaCarta,
                                InternalStatus.PosizioneLeggiVerifica, InternalStatus.LetturaVerificaCarta
                                If Not tempInput.Str Is Nothing AndAlso LetturaInterna Then remLettura = tempInput.Str
                                Return
                        End Select

                    Case UserInput.UserInputType.Eject
                        ' An Eject arriving in any other internal step is dropped and only logged
                        ' below.
                        If [internal] = InternalStatus.AttendiComandoEject Then
                            Status = ProscanStatus.Espulsione
                            ejectInterno = tempInput.Bool
                            ' A non-empty text sends the cycle to the print position before
                            ' ejection; otherwise it goes straight to Espulsione.
                            If Not tempInput.Str Is Nothing AndAlso tempInput.Str <> "" Then
                                ejectStampa = tempInput.Str
                                [internal] = InternalStatus.PosizioneStampaFinale
                            Else
                                [internal] = InternalStatus.Espulsione
                            End If
                            Return
                        End If

                    Case UserInput.UserInputType.Stop
                        Select Case internal
                            'Caso di doppio stop, si ignora
                            Case InternalStatus.Disattivo
                                Return
                            Case InternalStatus.AttesaRiattivazione
                                stoppato = True
                                Me.Status = ProscanStatus.Disattivato
                                [internal] = InternalStatus.Disattivo
                                Return
                            ' No ticket has been taken yet in these steps, so Stop just goes idle.
                            ' In internal mode the scanner has not been started yet; in external
                            ' mode it is stopped here.
                            Case InternalStatus.IniziaLettura, InternalStatus.VerificaLibero, InternalStatus.AttendiInserimento
                                If Not LetturaInterna Then ScannerStopReading()
                                stoppato = True
                                Me.Status = ProscanStatus.Disattivato
                                [internal] = InternalStatus.Disattivo
                                Return
                            ' Once a ticket is being handled in internal mode it is ejected before
                            ' going idle. stoppato keeps AttendiEspulsione from starting a new
                            ' cycle.
                            Case InternalStatus.PosizioneInserimento, InternalStatus.Lettura, InternalStatus.PosizioneStampaVerifica,
                                InternalStatus.StampaVerificaCarta, InternalStatus.PosizioneLeggiVerifica, InternalStatus.LetturaVerificaCarta
                                ScannerStopReading()
                                stoppato = True
                                If LetturaInterna Then
                                    Me.Status = ProscanStatus.Espulsione
                                    [internal] = InternalStatus.Espulsione
                                Else
                                    Me.Status = ProscanStatus.Disattivato
                                    [internal] = InternalStatus.Disattivo
                                End If
                                Return
                            Case InternalStatus.PosizioneStampaFinale, InternalStatus.StampaFinale, InternalStatus.Espulsione, InternalStatus.AttendiEspulsione
                                'In questi casi l'espulsione è già partita, si attende la chiusura prima di disattivare e si gestisce lo stato nell'Eject
                                stoppato = True
                                Return
                        End Select

                    Case UserInput.UserInputType.Close
                        ' Close in any other step is dropped. The public Close queues it only
                        ' while the status is Disattivato.
                        Select Case [internal]
                            'Forza il cambio di stato e gestisce il comando
                            Case InternalStatus.Disattivo
                                ' Setting Deinizializzato ends ThreadSub's loop after this pass.
                                Me.Status = ProscanStatus.Deinizializzato
                                Return
                            Case InternalStatus.AttesaRiattivazione
                                Me.Status = ProscanStatus.Deinizializzato
                                [internal] = InternalStatus.Disattivo
                                Return
                        End Select

                End Select

                ' Reached only when the request matched none of the handled cases. It has already
                ' been removed from the slot, so it is dropped and only logged.
                Me.Log(Logger.LogLevels.Debug, "Proscan - HandleInput", tempInput.Tipo.ToString() + " - " + Me._status.Item.ToString() + " - " + Me.internal.ToString, Nothing)

            End If
        End SyncLock
    End Sub


    'Tutti i controlli sono in stile "se manca non faccio nulla e verifico"
    Protected Overridable Sub ExecStatus()
        'Se non si prende il lock è solo perchè il thread principale deve comunicare,
        'Crea gli eventi ReadError o StatusChange a seconda dei casi e setta lo stato interno
        Select Case [internal]
            Case InternalStatus.Disattivo
                ' Attesa di fine itinere
                Thread.Sleep(10)
            Case InternalStatus.AttesaRiattivazione
                ' After the restart delay, a pending request takes precedence. Exit Select leaves
                ' the step unchanged so HandleInput sees the request first on the next pass.
                If fineAttesaRiattivazione <= Now Then
                    SyncLock _status.Lock
                        If Not _userInput Is Nothing Then Exit Select
                        If LetturaInterna Then
                            Me.Status = ProscanStatus.AttesaInserimento
                        Else
                            Me.Status = ProscanStatus.Lettura
                        End If
                        [internal] = InternalStatus.IniziaLettura
                    End SyncLock
                End If
            ' Per-cycle reset. lettura takes CodiceInput, which is Nothing unless a Read supplied
            ' a code in internal mode.
            Case InternalStatus.IniziaLettura
                'Setta lo stato del buffer e la posizione
                lettura.ItemSync = CodiceInput
                posizioneBiglietto = Nothing
                ejectInterno = Nothing
                ejectStampa = Nothing
                tentativiEspulsione = 0
                stoppato = False
                If LetturaInterna Then
                    'Attende l'inserimento del cliente
                    [internal] = InternalStatus.VerificaLibero
                Else
                    'Avvia subito la lettura
                    fineAttesaLettura = Now.AddSeconds(TimeoutLettura)
                    ' With TimeoutLettura 20, for example, the external scan gives up 20 seconds
                    ' from now and reports ErroreLettura.
                    ScannerStartReading()
                    [internal] = InternalStatus.Lettura
                End If
            ' Both sensors must be clear (inserimento False, interno False). A ticket already
            ' present is reported as BigliettoPresente and ejected. A sensor failure has already
            ' been handled inside CheckSensoriCarta, which is why that branch is empty.
            Case InternalStatus.VerificaLibero
                'Si assicura che sia vuota e in caso di errore fa evento manca carta
                If CheckSensoriCarta(False, False, True) Then
                    [internal] = InternalStatus.AttendiInserimento
                Else
                    'Setta lo stato e crea l'evento di Read Error
                    If Not lastProscanError Is Nothing Then
                    ElseIf SetBasicSyncStatus(ProscanStatus.Espulsione, ProscanReadError.BigliettoPresente) Then
                        [internal] = InternalStatus.Espulsione
                    End If
                End If
            ' Only the insertion sensor is tested (interno Nothing), and the step repeats every
            ' loop until it reports a ticket. If a request is pending, SetBasicSyncStatus returns
            ' False and the step is tried again on the next pass.
            Case InternalStatus.AttendiInserimento
                'Controlla gli inserimenti ininterrottamente per fare l'Attesa
                If CheckSensoriCarta(True, Nothing, True) Then
                    If SetBasicSyncStatus(ProscanStatus.Lettura) Then
                        fineAttesaLettura = Now
                        [internal] = InternalStatus.PosizioneInserimento
                    End If
                End If
            ' A code supplied with Read leaves lettura non-Nothing, so the scanner is not started
            ' for that cycle. On the first pass the ticket is taken in and its position is set to
            ' 0. On the second pass it is stepped to the reading position and the reading deadline
            ' starts.
            Case InternalStatus.PosizioneInserimento
                'Se non è ancora iniziata la lettura interna fa partire la lettura (caso lettura interna)
                If lettura.ItemSync Is Nothing Then ScannerStartReading()
                'Porta in posizione
                If posizioneBiglietto Is Nothing Then
                    ' Head mode uses DoPrendi with both the reading and the short timeout. The
                    ' other internal mode uses DoPrendiInizio, which takes no short timeout.
                    If ModalitaLettura = ProscanMode.LetturaInternaTesta Then
                        'Se è l'inserimento iniziale e non già in posizione lo prende
                        If DoPrendi(VelocitaLettura, TimeoutLettura, TimeoutInterno) Then
                            posizioneBiglietto = 0
                        Else
                            HandleProscanError(True)
                        End If
                    Else
                        'Se è l'inserimento iniziale e non già in posizione lo prende
                        If DoPrendiInizio(VelocitaLettura, TimeoutInterno) Then
                            posizioneBiglietto = 0
                        Else
                            HandleProscanError(True)
                        End If
                    End If
                Else
                    'Nota: il biglietto entra in ES, anche di 400 è più largo (in apertura parte da sotto catena)
                    'Nota: con valori piccoli (es a 60) può non percepire l'inserimento

                    'Se è interno porta il bollo alla distanza precisa dallo scanner
                    Dim pos As Integer
                    ' Head mode steps 500 - 0 = 500; tail mode steps 800 - 0 = 800.
                    If ModalitaLettura = ProscanMode.LetturaInternaTesta Then
                        pos = POSIZIONE_INTERNO_TESTA - posizioneBiglietto.Value
                    Else
                        pos = DISTANZA_PUNTO_LETTURA_PUNTO_STAMPA - posizioneBiglietto.Value
                    End If
                    If DoStep(pos, VelocitaLettura) Then
                        posizioneBiglietto += pos
                        ' The one-second reading window starts only after the movement has
                        ' completed.
                        fineAttesaLettura = Now.AddMilliseconds(TIMEOUT_EXTRA_LETTURA_INTERNA)
                        [internal] = InternalStatus.Lettura
                    Else
                        HandleProscanError(True)
                    End If
                End If
            ' lettura.Lock is held across this whole step, so ScannerRead cannot change the code
            ' between the test and its use.
            Case InternalStatus.Lettura
                'Attende fine lettura o timeout in caso di timeout lo ferma e controlla
                SyncLock lettura.Lock
                    ' The step finishes on a code or on the deadline. The outcome is applied only
                    ' if no request is pending; otherwise Exit Select leaves the step for
                    ' HandleInput to act on first.
                    If Not lettura.Item Is Nothing OrElse fineAttesaLettura < Now Then
                        ScannerStopReading()
                        SyncLock _status.Lock
                            If Not _userInput Is Nothing Then Exit Select
                            If LetturaInterna Then
                                If Not lettura.Item Is Nothing Then
                                    ' Verification runs only in head mode with
                                    ' VerificaCartaTermica on. The read code waits in remLettura
                                    ' until the printed barcode is read back.
                                    If ModalitaLettura = ProscanMode.LetturaInternaTesta AndAlso VerificaCartaTermica Then
                                        'Verifica carta termica solo per inseriemnto iniziale in lettura
                                        remLettura = lettura.Item
                                        [internal] = InternalStatus.PosizioneStampaVerifica
                                    Else
                                        'Invia comando di lettura riuscita
                                        LastReadCode = lettura.Item
                                        Status = ProscanStatus.AttesaEspulsione
                                        [internal] = InternalStatus.AttendiComandoEject
                                    End If
                                Else
                                    'Invia comando di lettura fallita, espelle
                                    SendReadError(ProscanReadError.ErroreLettura)
                                    Status = ProscanStatus.Espulsione
                                    [internal] = InternalStatus.Espulsione
                                End If
                            Else
                                'Setta e invia il comando letto
                                If Not lettura.Item Is Nothing Then
                                    LastReadCode = lettura.Item
                                Else
                                    SendReadError(ProscanReadError.ErroreLettura)
                                End If
                                'Se il riavvio è continuo (delay >= 0), riparte subito o dopo l'attesa
                                If ContinuousDelay >= 0 AndAlso Not stoppato Then
                                    If ContinuousDelay = 0 Then
                                        [internal] = InternalStatus.IniziaLettura
                                    Else
                                        Status = ProscanStatus.Disattivato
                                        fineAttesaRiattivazione = Now.AddMilliseconds(ContinuousDelay)
                                        [internal] = InternalStatus.AttesaRiattivazione
                                    End If
                                Else
                                    Status = ProscanStatus.Disattivato
                                    [internal] = InternalStatus.Disattivo
                                End If
                            End If
                        End SyncLock
                    ElseIf LetturaInterna Then
                        ' In internal mode the ticket must still sit inside (interno True), and
                        ' scanning is re-issued on every pass. If the ticket has gone,
                        ' BigliettoRimosso is reported and the cycle goes to ejection.
                        If CheckSensoriCarta(Nothing, True, True) Then
                            'Se il biglietto è ancora in posizione riavvia la lettura
                            ScannerStartReading()
                        ElseIf Not lastProscanError Is Nothing OrElse Not SetBasicSyncStatus(ProscanStatus.Espulsione, ProscanReadError.BigliettoRimosso) Then
                        Else
                            [internal] = InternalStatus.Espulsione
                        End If
                    Else
                        ' External mode re-issues StartReading on every pass until a code arrives
                        ' or the deadline passes.
                        ScannerStartReading()
                    End If
                End SyncLock
            Case InternalStatus.PosizioneStampaVerifica
                'Controlla il sensore attraverso cui si passa per far partire la stampa
                If CheckSensoriCarta(Nothing, True, True) Then
                    'A questo punto non ci possono essere problemi di movimento,
                    'ma non è possibile che ci siano inserimenti
                    Dim pos As Integer
                    ' In head mode this is 200 - 500 = -300.
                    pos = POSIZIONE_STAMPA_VERIFICA_TESTA - posizioneBiglietto.Value
                    If DoStep(pos) Then
                        posizioneBiglietto += pos
                        [internal] = InternalStatus.StampaVerificaCarta
                    Else
                        HandleProscanError(True)
                    End If
                Else
                    If Not lastProscanError Is Nothing OrElse Not SetBasicSyncStatus(ProscanStatus.Espulsione, ProscanReadError.BigliettoRimosso) Then
                    Else
                        [internal] = InternalStatus.Espulsione
                    End If
                End If
            ' Hex of a value in 0..65535 gives one to four hex digits without leading zeros; for
            ' example, 4660 gives "1234" and 10 gives "A".
            Case InternalStatus.StampaVerificaCarta
                'Crea e stampa un codice random
                verificaCode = Hex(rnd.Next(0, 65536))
                ' False with no lastProscanError (MakeBarcode returned Nothing) is treated as
                ' missing thermal paper. A device error goes through HandleProscanError instead.
                If DoPrintBarcode(verificaCode, ALTEZZA_STAMPA_VERIFICA, LARGHEZZA_BARRE_STAMPA_VERIFICA, CType(28, BarcodeLib.TYPE), BarcodeLib.AlignmentPositions.RIGHT) Then
                    [internal] = InternalStatus.PosizioneLeggiVerifica
                Else
                    If Not lastProscanError Is Nothing Then
                        HandleProscanError(True)
                    ElseIf SetBasicSyncStatus(ProscanStatus.Espulsione, ProscanReadError.NoCartaTermica) Then
                        [internal] = InternalStatus.Espulsione
                    End If
                End If
            Case InternalStatus.PosizioneLeggiVerifica
                'Porta in posizione lo scanner per la verifica
                If CheckSensoriCarta(Nothing, True, True) Then
                    Dim pos As Integer
                    ' Gives -600 - 200 = -800.
                    pos = POSIZIONE_LEGGI_VERIFICA_TESTA - posizioneBiglietto.Value
                    If DoStep(pos) Then
                        posizioneBiglietto += pos
                        ' lettura is cleared so that the next code the scanner reports is the
                        ' printed barcode, not the ticket code.
                        lettura.ItemSync = Nothing
                        ScannerStartReading()
                        fineAttesaLettura = Now.AddMilliseconds(TIMEOUT_LEGGI_VERIFICA)
                        [internal] = InternalStatus.LetturaVerificaCarta
                    Else
                        HandleProscanError(True)
                    End If
                Else
                    If Not lastProscanError Is Nothing OrElse Not SetBasicSyncStatus(ProscanStatus.Espulsione, ProscanReadError.BigliettoRimosso) Then
                    Else
                        [internal] = InternalStatus.Espulsione
                    End If
                End If
            Case InternalStatus.LetturaVerificaCarta
                'Attende fine lettura o timeout
                SyncLock lettura.Lock
                    ' A match must equal verificaCode. The reported code is the one held in
                    ' remLettura, not the verification barcode.
                    If Not lettura.Item Is Nothing OrElse fineAttesaLettura < Now Then
                        ScannerStopReading()
                        SyncLock _status.Lock
                            If Not _userInput Is Nothing Then Exit Select
                            'Se il viene riletto il codice random attende ejectt
                            If Not lettura.Item Is Nothing AndAlso lettura.Item = verificaCode Then
                                'Invia comando di lettura riuscita
                                LastReadCode = remLettura
                                Status = ProscanStatus.AttesaEspulsione
                                [internal] = InternalStatus.AttendiComandoEject
                            Else
                                'Invia comando di lettura fallita, espelle
                                SendReadError(ProscanReadError.NoCartaTermica)
                                Status = ProscanStatus.Espulsione
                                [internal] = InternalStatus.Espulsione
                            End If
                        End SyncLock
                    Else
                        If CheckSensoriCarta(Nothing, True, True) Then
                            'Se c'è ancora il biglietto riavvia la lettura
                            ScannerStartReading()
                        ElseIf Not lastProscanError Is Nothing OrElse Not SetBasicSyncStatus(ProscanStatus.Espulsione, ProscanReadError.BigliettoRimosso) Then
                        Else
                            [internal] = InternalStatus.Espulsione
                        End If
                    End If
                End SyncLock
            ' Waits as long as the ticket stays inside. readErrorBack is False here, so a sensor
            ' failure reports only ErroreGenerico.
            Case InternalStatus.AttendiComandoEject
                'Attende il comando di chiusura
                If CheckSensoriCarta(Nothing, True, False) Then
                    Thread.Sleep(10)
                Else
                    If Not lastProscanError Is Nothing Then
                    ElseIf SetBasicSyncStatus(ProscanStatus.Espulsione) Then
                        ' A ticket pulled out before Eject ends the cycle without a restart.
                        stoppato = True
                        [internal] = InternalStatus.Espulsione
                    End If
                End If
            Case InternalStatus.PosizioneStampaFinale
                'Porta in posizione lo scanner per l'espulsione e la stampa
                If CheckSensoriCarta(Nothing, True, False) Then
                    Dim pos As Integer
                    ' Tail mode gives 420 - 800 = -380. Head mode gives 480, or 1580 after
                    ' verification.
                    If ModalitaLettura = ProscanMode.LetturaInternaTesta Then
                        pos = POSIZIONE_STAMPA_TESTA - posizioneBiglietto.Value
                    Else
                        pos = POSIZIONE_STAMPA_CODA - posizioneBiglietto.Value
                    End If
                    If DoStep(pos) Then
                        posizioneBiglietto += pos
                        [internal] = InternalStatus.StampaFinale
                    Else
                        ' Without readErrorBack, any device failure here is reported as
                        ' ErroreGenerico.
                        HandleProscanError()
                    End If
                Else
                    If Not lastProscanError Is Nothing OrElse Not SetBasicSyncStatus(ProscanStatus.Espulsione) Then
                    Else
                        [internal] = InternalStatus.Espulsione
                    End If
                End If
            Case InternalStatus.StampaFinale
                ' Empty text passes straight through, because DoPrintText returns True for it.
                If (DoPrintText(ejectStampa)) Then
                    [internal] = InternalStatus.Espulsione
                Else
                    HandleProscanError()
                End If
            Case InternalStatus.Espulsione
                'Espelle la scheda
                Thread.Sleep(100)
                ' The scanner is stopped between two short pauses before the eject command is
                ' sent.
                ScannerStopReading()
                Thread.Sleep(100)
                'Incrementa il contatore espulsioni
                tentativiEspulsione += CByte(1)
                'Esegue il comando di espulsione
                Dim ris As Boolean
                ' Nothing (no Eject handled, e.g. after a read error or a Stop) falls back to
                ' DoRigetta.
                If Not ejectInterno Is Nothing AndAlso ejectInterno.Value Then
                    ris = DoIncamera(TIMEOUT_ESPULSIONE)
                Else
                    ris = DoRigetta(TIMEOUT_ESPULSIONE)
                End If
                ' A Timeout reply still counts as a finished ejection, and the step moves on to
                ' wait for removal. The only other failure these commands record is Comunicazione,
                ' which HandleProscanError turns into Deinizializzato.
                If (ris OrElse lastProscanError.Value = ProscanError.Timeout) Then
                    fineAttesaEspulsione = Now.AddSeconds(TIMEOUT_ATTESA_ESPULSIONE)
                    [internal] = InternalStatus.AttendiEspulsione
                Else
                    HandleProscanError()
                End If
            ' Both sensors clear means the ticket has left. The restart then follows
            ' ContinuousDelay, and with 0 the status goes straight to AttesaInserimento for a new
            ' internal cycle.
            Case InternalStatus.AttendiEspulsione
                'Finchè la scheda non viene rimossa continua ad aspettare senza evento se non per il primo cambio stato
                'e il cambio stato normale dopo aver rimosso la scheda
                If CheckSensoriCarta(False, False, False) Then
                    If ContinuousDelay >= 0 AndAlso Not stoppato Then
                        If ContinuousDelay = 0 Then
                            If SetBasicSyncStatus(ProscanStatus.AttesaInserimento) Then
                                [internal] = InternalStatus.IniziaLettura
                            End If
                        Else
                            If SetBasicSyncStatus(ProscanStatus.Disattivato) Then
                                fineAttesaRiattivazione = Now.AddMilliseconds(ContinuousDelay)
                                [internal] = InternalStatus.AttesaRiattivazione
                            End If
                        End If
                    Else
                        If SetBasicSyncStatus(ProscanStatus.Disattivato) Then
                            [internal] = InternalStatus.Disattivo
                        End If
                    End If
                ElseIf Not lastProscanError Is Nothing Then
                ElseIf fineAttesaEspulsione < Now Then
                    ' If the ticket is still seen after the 5 s wait, ejection is tried again
                    ' until 3 attempts have been made. After the third, the worker goes idle even
                    ' though the sensors still see the ticket.
                    If tentativiEspulsione < MAX_TENTATIVI_ESPULSIONE Then
                        [internal] = InternalStatus.Espulsione
                    Else
                        If SetBasicSyncStatus(ProscanStatus.Disattivato) Then
                            [internal] = InternalStatus.Disattivo
                        End If
                    End If
                End If
        End Select
    End Sub

    ' Ogni ciclo o comando impegna una risorsa lettore (o scanner): qualsiasi "do...", qualsiasi read... oppure la lettura
    ' del codice a barre.
    Protected Sub HandleProscanError(Optional ByVal readErrorBack As Boolean = False)
        'Se esiste un errore può essere solo un errore di comunicazione, un biglietto incastrato o mancante.
        'In caso di errore di comunicazione imposta lo stato in bypass
        If Not lastProscanError Is Nothing Then
            ' Does nothing when no error is recorded. A communication error sets Deinizializzato
            ' with bypass, which drops any pending request and ends ThreadSub while the devices
            ' stay open until Close. Timeouts and NoPaper send the ticket to ejection.
            ' readErrorBack picks the specific read error over ErroreGenerico.
            ScannerStopReading()
            Select Case lastProscanError
                Case ProscanError.Comunicazione
                    'Errore generico
                    SetBasicSyncStatus(ProscanStatus.Deinizializzato, If(readErrorBack, ProscanReadError.ErroreGenerico, ProscanReadError.ErroreGenerico), True)
                Case ProscanError.TimeoutBreve, ProscanError.Timeout
                    'Incastro
                    If SetBasicSyncStatus(ProscanStatus.Espulsione, If(readErrorBack, ProscanReadError.BigliettoIncastrato, ProscanReadError.ErroreGenerico)) Then
                        [internal] = InternalStatus.Espulsione
                    End If
                Case ProscanError.NoPaper
                    'Manca carta
                    If SetBasicSyncStatus(ProscanStatus.Espulsione, If(readErrorBack, ProscanReadError.BigliettoRimosso, ProscanReadError.ErroreGenerico)) Then
                        [internal] = InternalStatus.Espulsione
                    End If
            End Select
        End If
    End Sub

    'Restituisce True se i sensori sono ok e se gli stati di inserimento e interno coincidono con quelli passati
    '   Nothing: il sensore non viene controllato
    '   Per ritorno di errore passare readErrorBack
    '   Gestisce da solo il caso di errore setta lastProscanInput
    Protected Function CheckSensoriCarta(Optional ByVal inserimento As Boolean? = Nothing, Optional ByVal interno As Boolean? = Nothing, Optional ByVal readErrorBack As Boolean = False) As Boolean
        ' Returns True only when the sensors were read and each non-Nothing argument matches. For
        ' example, (Nothing, True) passes whenever the ticket is inside, whatever the insertion
        ' sensor says. On a read failure the error is handled here and False is returned, so
        ' callers check lastProscanError before treating False as a mismatch.
        If GetInput() Then
            Dim ok As Boolean = True
            If Not inserimento Is Nothing Then ok = lastProscanInput.Inserimento = inserimento.Value
            If ok AndAlso Not interno Is Nothing Then ok = lastProscanInput.Interno = interno.Value
            Return ok
        Else
            HandleProscanError(readErrorBack)
            Return False
        End If
    End Function


    'Restituisce True se riesce a prendere il lock sul proscan input e imposta lo stato e l'eventuale errore senza problemi.
    'Se c'è già un Input restituisce falso senza settare lo stato (passabile di bypass)
    Protected Function SetBasicSyncStatus(ByVal st As ProscanStatus, Optional ByVal err As ProscanReadError? = Nothing, Optional ByVal bypass As Boolean = False) As Boolean
        ' Gives way to a pending request unless bypass is set, in which case that request is
        ' discarded. Any read error is sent before the status changes.
        SyncLock _status.Lock
            If Not _userInput Is Nothing Then
                If bypass Then
                    _userInput = Nothing
                Else
                    Return False
                End If
            End If
            If Not err Is Nothing Then SendReadError(err.Value)
            Status = st
            Return True
        End SyncLock
    End Function

    Protected Function OpenScanner() As Boolean
        SyncLock scannerLock
            Return _openScanner()
        End SyncLock
    End Function
    ''' <summary>
    ''' Any previous scanner is closed first, so reopening replaces the old instance and its thread.
    ''' An empty port from FindMyCom, a failed Open or a failed SetGoodReadDelay leaves the scanner
    ''' closed and returns False.
    ''' </summary>
    Protected Function _openScanner() As Boolean
        If _closeScanner() Then
            Me.Scanner = New ScannerN5600
            Dim scannerPort As String = Me.Scanner.FindMyCom()
            If scannerPort = "" OrElse Not Me.Scanner.Open(scannerPort) Then
                Me.Log(Logger.LogLevels.Error, "Proscan - OpenScanner", "Errore apertura comunicazione con lo scanner: " + scannerPort, Nothing)
                _closeScanner()
                Return False
            ElseIf Me.Scanner.SetGoodReadDelay(ScannerN5600.N5600DelayType.MediumDelay) Then
                ' The keep-alive thread starts only after the scanner is fully set up.
                Me.scannerThread = New Thread(AddressOf Me.ScannerThreadSub)
                Me.scannerThread.Start()
                Return True
            Else
                Me.Log(Logger.LogLevels.Error, "Proscan - OpenScanner", "Errore SetGoodReadDelay scanner: " + scannerPort, Nothing)
                _closeScanner()
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Protected Function CloseScanner() As Boolean
        SyncLock scannerLock
            Return _closeScanner()
        End SyncLock

    End Function
    ''' <summary>
    ''' Always returns True. Scanning is stopped and NoDelay is set only while the scanner is
    ''' connected. Scanner is set to Nothing before Interrupt, so the keep-alive thread sees Nothing
    ''' when it wakes and ends.
    ''' </summary>
    Protected Function _closeScanner() As Boolean
        If Not Me.Scanner Is Nothing Then
            If Me.Scanner.IsConnected Then
                _scannerStopReading()
                If Not Me.Scanner.SetGoodReadDelay(ScannerN5600.N5600DelayType.NoDelay) Then Me.Log(Logger.LogLevels.Error, "Proscan - CloseScanner", "Errore SetGoodReadDelay scanner: " + Me.Scanner.PortName, Nothing)
            End If
            Me.Scanner.Close()
            Me.Scanner = Nothing
            If Not Me.scannerThread Is Nothing Then Me.scannerThread.Interrupt()
        End If
        Return True
    End Function

    Protected Sub ScannerThreadSub()
        ' Runs until Scanner becomes Nothing. Exceptions, including the ThreadInterruptedException
        ' that Interrupt raises during Sleep, are swallowed and the loop condition is checked
        ' again.
        While Not Me.Scanner Is Nothing
            Try
                If Me.scannerActive.ItemSync Then Me.Scanner.StartReading()
                Thread.Sleep(1000)
            Catch ex As Exception

            End Try
        End While
    End Sub

    Protected Function ScannerStartReading() As Boolean
        SyncLock Me.scannerLock
            Return Me._scannerStartReading()
        End SyncLock
    End Function
    Protected Function _scannerStartReading() As Boolean
        If Not Me.Scanner Is Nothing Then
            ' scannerActive is set before the command, so the keep-alive thread keeps repeating
            ' it.
            Me.scannerActive.ItemSync = True
            Me.Scanner.StartReading()
            Return True
        Else
            Return False
        End If
    End Function

    Protected Function ScannerStopReading() As Boolean
        SyncLock Me.scannerLock
            Return Me._scannerStopReading()
        End SyncLock
    End Function
    Protected Function _scannerStopReading() As Boolean
        If Not Me.Scanner Is Nothing Then
            Me.scannerActive.ItemSync = False
            Me.Scanner.StopReading()
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Keeps only the first non-empty read. Later reads are dropped until a step sets lettura back
    ''' to Nothing, and empty or Nothing strings never end a reading wait.
    ''' </summary>
    Protected Overridable Sub ScannerRead(ByVal readString As String) Handles Scanner.SerialRead
        If Not readString Is Nothing AndAlso readString <> "" Then
            SyncLock Me.lettura.Lock
                If Me.lettura.Item Is Nothing Then Me.lettura.Item = readString
            End SyncLock
        End If
    End Sub
    Protected Overridable Sub ScannerWrite(ByVal writeString As String) Handles Scanner.SerialWrite
    End Sub

    Protected Function OpenLettore() As Boolean
        ' The reader counts as open only if the HID device is found and InitProscan succeeds.
        Return FindHid() AndAlso InitProscan()
    End Function
    Protected Function CloseLettore() As Boolean
        Return CloseHid()
    End Function
    '   Per il reset del movimento esegue i seguenti comandi:
    '       Chiude la connessione HID
    '       Apre la connessione HID

    ''' <summary>
    ''' Se connessione collegata: lo resetta e lo dichiara ok. In caso contrario errore critico generico
    ''' </summary>
    ''' <returns>Falso solo se errore</returns>
    Protected Function SyncUSB() As Boolean
        ' Closing and reopening the device resets the connection. When FindHid fails, nothing is
        ' reset and only an error is logged.
        If FindHid() Then
            hid_USB.CloseDevice()
            hid_USB.OpenDevice()
            Return True
        Else
            Log(Logger.LogLevels.Error, "Proscan - SyncUSB", "Errore di comunicazione con il lettore", Nothing)
            Return False
        End If
    End Function

    '   Porta la posizione dello specchio a quella richiesta (-1 quella corrente)
    '   e rigetta eventuali biglietti rimasti nella macchina
    Protected Function InitProscan() As Boolean
        ' Porta la posizione a quella di inizio
        If PosizioneSpecchio >= 0 Then
            ' Se è stato settato prova a settarlo
            If Not InitPosizioneSpecchio(PosizioneSpecchio) Then
                Log(Logger.LogLevels.Error, "Proscan - InitProscan", "Errore durante InitPosizioneSpecchio", Nothing)
                Return False
            End If
        ElseIf Not GetInput() Then
            ' With no target position, the sensors are still read once, so lastProscanInput is
            ' current for the check below.
            Log(Logger.LogLevels.Error, "Proscan - InitProscan", "Errore durante GetInput", Nothing)
            Return False
        End If

        ' A questo punto si assicura che non esistano biglietti parzialmente entrati nella macchina
        If lastProscanInput.Inserimento OrElse lastProscanInput.Interno Then
            ' A ticket seen by either sensor at start-up is rejected, so each session begins
            ' empty. A failure logs the numeric lastProscanError.
            If Not DoRigetta(TIMEOUT_ESPULSIONE) Then
                Log(Logger.LogLevels.Error, "Proscan - InitProscan", "Errore durante DoRigetta: " & CStr(lastProscanError.Value), Nothing)
                Return False
            End If
        End If
        Return True
    End Function
    'Abbastanza autoesplicativi
    Protected Function InitPosizioneSpecchio(Optional ByVal posizioneTarget As Integer? = Nothing) As Boolean
        ' The sensors are read first, so SpecchioGiu and internalPosizioneSpecchio are current
        ' before any move.
        If Not GetInput() Then Return False
        If Not posizioneTarget Is Nothing Then
            'Se posizioneTarget, allora si porta lì
            If Not internalPosizioneSpecchio Is Nothing Then
                ' Se è definita porta su la distanza relativa
                Dim dist As Integer = posizioneTarget.Value - internalPosizioneSpecchio.Value
                ' With a known position the move is relative. Target 150 from 300 gives -150, so
                ' the mirror goes down to 0 and then up the full 150. Target 300 from 100 goes up
                ' 200 only.
                If dist <> 0 Then
                    ' Controlla in ogni caso se si è allontanato
                    If dist < 0 Then
                        If Not DoSpecchioGiu() Then Return False
                        lastProscanInput.SpecchioGiu = True
                        dist = posizioneTarget.Value
                    End If
                    If dist > 0 Then
                        If Not DoSpecchioSu(dist) Then Return False
                        lastProscanInput.SpecchioGiu = False
                    End If
                End If
            Else
                'Altrimenti fa giù e torna al valore
                If Not lastProscanInput.SpecchioGiu Then
                    ' With an unknown position the mirror goes down to the known 0 (unless it is
                    ' already down), then up by the whole target.
                    If Not DoSpecchioGiu() Then Return False
                    lastProscanInput.SpecchioGiu = True
                End If
                If posizioneTarget.Value > 0 Then
                    If Not DoSpecchioSu(posizioneTarget.Value) Then Return False
                    lastProscanInput.SpecchioGiu = False
                End If
            End If
        Else
            'Se non ha posizioneTarget, se è possibile e necessario la toglie
            ' Se la posizione interna è indefinita e non è in basso, chiude
            If internalPosizioneSpecchio Is Nothing AndAlso Not lastProscanInput.SpecchioGiu Then
                If Not DoSpecchioGiu() Then Return False
                lastProscanInput.SpecchioGiu = True
            End If
        End If
        Return True
    End Function

    '   Fa una lettura e restituisce i sensori
    Protected Function GetInput() As Boolean
        ' Sends one status request. Response bytes 1, 2, 4, 5 and 6 map to the sensors (0 =
        ' active), and byte 7 is kept as Temp. A Nothing response counts as a communication error.
        Dim ris As Byte() = WritePrimitiveHid(New Byte() {&HB, 0, 0, 0, 0, 0, 0, 0}, 1)
        If Not ris Is Nothing Then
            lastProscanInput.Inserimento = (ris(1) = 0)
            lastProscanInput.Interno = (ris(2) = 0)
            lastProscanInput.SpecchioGiu = (ris(4) = 0)
            lastProscanInput.Inserimento1 = (ris(5) = 0)
            lastProscanInput.Inserimento2 = (ris(6) = 0)
            lastProscanInput.Temp = ris(7)
            'La posizione interna viene mantenuta a partire da 0 ogni volta che lo specchio è in basso
            If lastProscanInput.SpecchioGiu Then
                internalPosizioneSpecchio = 0
            ElseIf Not internalPosizioneSpecchio Is Nothing AndAlso internalPosizioneSpecchio.Value = 0 Then
                internalPosizioneSpecchio = Nothing
            End If
            lastProscanError = Nothing
            Return True
        Else
            lastProscanError = ProscanError.Comunicazione
            Return False
        End If
    End Function

    'Non gestisce l'errore settando solo lastProscanError, lo deve fare esternamente
    Protected Function DoSpecchioGiu() As Boolean
        Dim ris As Byte() = WritePrimitiveHid(New Byte() {&HD, 0, 0, 0, 0, 0, 0, 0}, 2)
        'Gestisce l'errore settando lo stato specchio come indefinito, poi lastProscanError
        If Not ris Is Nothing AndAlso ris(1) = 1 Then
            internalPosizioneSpecchio = 0
            lastProscanError = Nothing
            Return True
        Else
            internalPosizioneSpecchio = Nothing
            lastProscanError = ProscanError.Comunicazione
            Return False
        End If
    End Function

    'internalPosizioneSpecchio = 0 = in basso
    'Gestisce l'errore settando lo stato specchio come indefinito, poi lastProscanError
    Protected Function DoSpecchioSu(ByVal valore As Integer) As Boolean
        If valore = 0 Then
            'Sono già su di 0
            Return True
        End If
        ' valore is sent as three decimal digits (hundreds, tens, units). For example, 345 becomes
        ' 3, 4, 5; of larger values only the last three digits are sent.
        Dim ris As Byte() = WritePrimitiveHid(New Byte() {&HC, _
                                                          CByte((valore Mod 1000) \ 100), _
                                                          CByte((valore Mod 100) \ 10), _
                                                          CByte((valore Mod 10) \ 1), _
                                                          0, 0, 0, 0}, 2)
        If Not ris Is Nothing AndAlso ris(1) = 1 Then
            ' An unknown position stays unknown after moving up.
            If Not internalPosizioneSpecchio Is Nothing Then internalPosizioneSpecchio += valore
            lastProscanError = Nothing
            Return True
        Else
            internalPosizioneSpecchio = Nothing
            lastProscanError = ProscanError.Comunicazione
            Return False
        End If
    End Function

    'Gestisce l'errore settando lastProscanError
    Protected Function DoStep(ByVal valore As Integer, ByVal Optional velocita As Byte = 255) As Boolean
        If valore = 0 Then
            'Sono già su di 0
            Return True
        End If
        Dim giuSu As Byte
        ' The direction byte is 1 for positive steps and 0 for negative ones, and the magnitude is
        ' sent as thousands to units. For example, -800 becomes 0, then 0, 8, 0, 0; only values
        ' below 10000 are sent whole. The speed byte is 255 - velocita, so the default 255 sends
        ' 0.
        If valore > 0 Then
            giuSu = 1
        Else
            giuSu = 0
            valore = Math.Abs(valore)
        End If
        Dim ris As Byte() = WritePrimitiveHid(New Byte() {&H11, _
                                                          giuSu, _
                                                          CByte((valore Mod 10000) \ 1000), _
                                                          CByte((valore Mod 1000) \ 100), _
                                                          CByte((valore Mod 100) \ 10), _
                                                          CByte((valore Mod 10) \ 1), _
                                                          CByte(255 - velocita), _
                                                          0}, 2)
        ' Every DoStep failure is recorded as Comunicazione, so HandleProscanError ends the worker
        ' rather than ejecting.
        If Not ris Is Nothing AndAlso ris(1) = 1 Then
            lastProscanError = Nothing
            Return True
        Else
            lastProscanError = ProscanError.Comunicazione
            Return False
        End If
    End Function

    'Invocazioni di Do... : gestiscono i casi Normale, Incastro, Timeout, NoPaper settando lastProscanError

    Protected Function DoPrendi(Optional ByVal velocita As Byte = 255, Optional ByVal timeout As Byte = 255, Optional ByVal timeoutBreve As Byte = 255) As Boolean
        ' Response byte 1 maps as follows: 1 is success, 2 TimeoutBreve, 3 Timeout, 4 NoPaper, and
        ' anything else Comunicazione. The callers map these through HandleProscanError.
        Dim ris As Byte() = WritePrimitiveHid(New Byte() {&H12, CByte(255 - velocita), timeout, timeoutBreve, 0, 0, 0, 0}, 2)
        If ris Is Nothing Then
            lastProscanError = ProscanError.Comunicazione
            Return False
        Else
            Select Case ris(1)
                Case 1
                    lastProscanError = Nothing
                    Return True
                Case 2
                    lastProscanError = ProscanError.TimeoutBreve
                Case 3
                    lastProscanError = ProscanError.Timeout
                Case 4
                    lastProscanError = ProscanError.NoPaper
                Case Else
                    lastProscanError = ProscanError.Comunicazione
            End Select
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only 1 (success) and 3 (Timeout) are distinguished; any other reply counts as Comunicazione.
    ''' </summary>
    Protected Function DoIncamera(Optional ByVal timeout As Byte = 255) As Boolean
        Dim ris As Byte() = WritePrimitiveHid(New Byte() {&H13, timeout, 0, 0, 0, 0, 0, 0}, 2)
        If ris Is Nothing Then
            lastProscanError = ProscanError.Comunicazione
            Return False
        Else
            Select Case ris(1)
                Case 1
                    lastProscanError = Nothing
                    Return True
                Case 3
                    lastProscanError = ProscanError.Timeout
                Case Else
                    lastProscanError = ProscanError.Comunicazione
            End Select
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same reply handling as DoIncamera. InitProscan and the Espulsione step use it.
    ''' </summary>
    Protected Function DoRigetta(Optional ByVal timeout As Byte = 255) As Boolean
        Dim ris As Byte() = WritePrimitiveHid(New Byte() {&H14, timeout, 0, 0, 0, 0, 0, 0}, 2)
        If ris Is Nothing Then
            lastProscanError = ProscanError.Comunicazione
            Return False
        Else
            Select Case ris(1)
                Case 1
                    lastProscanError = Nothing
                    Return True
                Case 3
                    lastProscanError = ProscanError.Timeout
                Case Else
                    lastProscanError = ProscanError.Comunicazione
            End Select
            Return False
        End If
    End Function

    ''' <summary>
    ''' Like DoPrendi, but without the short timeout and without a TimeoutBreve result.
    ''' </summary>
    Protected Function DoPrendiInizio(Optional ByVal velocita As Byte = 255, Optional ByVal timeout As Byte = 255) As Boolean
        Dim ris As Byte() = WritePrimitiveHid(New Byte() {&H16, CByte(255 - velocita), timeout, 0, 0, 0, 0, 0}, 2)
        If ris Is Nothing Then
            lastProscanError = ProscanError.Comunicazione
            Return False
        Else
            Select Case ris(1)
                Case 1
                    lastProscanError = Nothing
                    Return True
                Case 3
                    lastProscanError = ProscanError.Timeout
                Case 4
                    lastProscanError = ProscanError.NoPaper
                Case Else
                    lastProscanError = ProscanError.Comunicazione
            End Select
            Return False
        End If
    End Function

    'Stampa il testo riga per riga
    Protected Function DoPrintText(ByVal text As String) As Boolean
        ' Nothing or empty text prints nothing and succeeds.
        If text Is Nothing OrElse text = "" Then
            lastProscanError = Nothing
            Return True
        End If

        ' 64-byte report: command byte, character size, a zero byte, then up to 61 characters.
        Dim inviata As Byte() = New Byte(63) {}
        Dim ris As Byte() = Nothing
        'Scrive il comando di stampa e setta il buffer
        inviata(0) = &H18
        inviata(1) = DIMENSIONE_CARATTERE_STAMPA
        inviata(2) = 0
        Dim j As Integer
        For Each s As String In text.Split(vbCrLf)
            s = s.Replace(vbCrLf, "").Replace(vbCr, "").Replace(vbLf, "")
            ' Character j-3 goes to byte j. For example, "AB" fills bytes 3 and 4 and zeros 5 to
            ' 63; characters after the 61st are dropped.
            For j = 3 To 63
                If s.Length >= j - 2 Then
                    inviata(j) = CByte(Asc(s(j - 3)))
                Else
                    inviata(j) = 0
                End If
            Next
            ' One report is sent per piece of the split. The first failing piece stops printing,
            ' and later pieces are not sent.
            ris = WritePrimitiveHid(inviata, 2)
            If ris Is Nothing OrElse ris(1) <> 1 Then
                lastProscanError = ProscanError.Comunicazione
                Return False
            End If
        Next
        lastProscanError = Nothing
        Return True
    End Function

    Protected Function DoPrintBarcode(ByVal text As String, Optional ByVal height As Byte = 100, Optional ByVal barWidht As Byte = 5, Optional ByVal codeType As BarcodeLib.TYPE = CType(28, BarcodeLib.TYPE), Optional ByVal alignment As BarcodeLib.AlignmentPositions = BarcodeLib.AlignmentPositions.LEFT) As Boolean
        ' If MakeBarcode returns Nothing, the function fails without setting an error, so
        ' StampaVerificaCarta reports NoCartaTermica instead of a device error. An empty array
        ' prints nothing and succeeds.
        Dim inputByte As Byte() = MakeBarcode(text, barWidht, codeType, alignment)

        If inputByte Is Nothing Then
            lastProscanError = Nothing
            Return False
        ElseIf inputByte.Length = 0 Then
            lastProscanError = Nothing
            Return True
        End If

        ' Two 42-byte reports, each with a 2-byte header and 40 data bytes. inviata0 carries bytes
        ' 0-39 and inviata1 carries bytes 40-79 plus the height, so inputByte must hold at least
        ' 80 bytes.
        Dim BARCODE_COMMAND_BUFFER As UShort = 42

        Dim inviata0 As Byte() = New Byte(BARCODE_COMMAND_BUFFER - 1) {}
        Dim inviata1 As Byte() = New Byte(BARCODE_COMMAND_BUFFER - 1) {}
        inviata0(0) = &HF
        inviata0(1) = 0
        inviata1(0) = &H10
        inviata1(1) = height
        For i As Integer = 2 To BARCODE_COMMAND_BUFFER - 1
            inviata0(i) = inputByte(i - 2)
            inviata1(i) = inputByte(BARCODE_COMMAND_BUFFER - 2 + (i - 2))
        Next

        ' The first response is only checked for presence; success is judged on byte 1 of the
        ' second.
        Dim ris As Byte() = WritePrimitiveHid(inviata0, 1)
        If Not ris Is Nothing Then
            ris = WritePrimitiveHid(inviata1, 2)
            If Not ris Is Nothing AndAlso ris(1) = 1 Then
                lastProscanError = Nothing
                Return True
            End If
        End If
        lastProscanError = ProscanError.Comunicazione
        Return False
    End Function

    Protected Sub SendCodeRead(ByVal codice As String)
        Me.Log(Logger.LogLevels.Information, "Proscan - CodeRead", codice, Nothing)
        ' The worker calls this while holding _status.Lock. Raising the event on a new thread
        ' keeps a slow or failing handler from stalling the worker.
        Dim th As New Thread(Sub(ByVal codice2 As Object) CodeReadCallback(CStr(codice2)))
        th.Start(codice)
    End Sub
    Protected Overridable Sub CodeReadCallback(ByVal codice As String)
        ' A COMException while raising is ignored; any other exception is logged as Critical.
        Try
            RaiseEvent OnCodeRead(codice)
        Catch ex As COMException
            'gestito per evitare COM Exception: non è presente il listner catturando questa eccezione (si preferisce perdere
            'l'eventuale richiesta senza ulteriori script
        Catch ex As Exception
            Me.Log(Logger.LogLevels.Critical, "Proscan - CodeReadCallback", codice, ex)
        End Try
    End Sub
    Protected Sub SendReadError(ByVal errore As ProscanReadError)
        Me.Log(Logger.LogLevels.Information, "Proscan - ReadError", errore.ToString, Nothing)
        ' Same pattern as SendCodeRead; the error value is boxed into the thread argument and cast
        ' back in the lambda.
        Dim th As New Thread(Sub(ByVal readError As Object) ReadErrorCallback(CType(readError, ProscanReadError)))
        th.Start(errore)
    End Sub
    Protected Overridable Sub ReadErrorCallback(ByVal errore As ProscanReadError)
        Try
            RaiseEvent OnReadError(errore)
        Catch ex As COMException
            'gestito per evitare COM Exception: non è presente il listner catturando questa eccezione (si preferisce perdere
            'l'eventuale richiesta senza ulteriori script
        Catch ex As Exception
            Me.Log(Logger.LogLevels.Critical, "Proscan - ReadErrorCallback", errore.ToString, ex)
        End Try
    End Sub
    Protected Sub SendStatusChange(ByVal vecchio As ProscanStatus, ByVal nuovo As ProscanStatus)
        Me.Log(Logger.LogLevels.Information, "Proscan - StatusChange", vecchio.ToString() + " - " + nuovo.ToString, Nothing)
        ' Both statuses travel to the new thread as one Tuple, because the thread start takes a
        ' single object.
        Dim th As New Thread(Sub(ByVal data As Object) StatusChangeCallback(DirectCast(data, Tuple(Of ProscanStatus, ProscanStatus))))
        th.Start(New Tuple(Of ProscanStatus, ProscanStatus)(vecchio, nuovo))
    End Sub
    Protected Overridable Sub StatusChangeCallback(ByVal data As Tuple(Of ProscanStatus, ProscanStatus))
        Try
            RaiseEvent OnStatusChange(data.Item1, data.Item2)
        Catch ex As COMException
            'gestito per evitare COM Exception: non è presente il listner catturando questa eccezione (si preferisce perdere
            'l'eventuale richiesta senza ulteriori script
        Catch ex As Exception
            ' Status-change handler failures are logged only at Warning level, while code and
            ' error handler failures are logged as Critical.
            Me.Log(Logger.LogLevels.Warning, "Proscan - StatusChangeCallback", data.Item1.ToString() + " - " + data.Item2.ToString, ex)
        End Try
    End Sub

#End Region

End Class
End Namespace
