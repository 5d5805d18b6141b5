' Coordinates three remote clients behind one COM-visible class: the WalletWebApi, CassaSelfApi
' and VerificaTicketApi clients. Init must succeed before any operation, because it builds and
' configures all three from one settings object; until then every voucher operation returns
' ContextNotInitialized without a remote call. A voucher amount is reserved on the wallet client
' and remembered in the transactions dictionary under the voucher code, and is later confirmed or
' cancelled from that stored data. Closing tickets goes through the wallet client, then adds XML
' detail from the verification client to each updated ticket. Option Compare Text makes the string
' comparisons in Init case-insensitive.
Option Compare Text
Imports PriroLor.Advance.Authentication
Imports PriroLor.Communication.Net.Http
Imports PriroLor.Communication.Net.Http.Api
Imports PriroLor.Communication.Protocol.Zalvonex.CassaSelf
Imports PriroLor.Communication.Protocol.Zalvonex.VerificaTicket
Imports PriroLor.Communication.Protocol.Zalvonex.WalletWebApi
Imports PriroLor.Communication.Protocol.Zalvonex.WalletWebApi.Json
Imports PriroLor.IO.FileSystem.Logger
Imports PriroLor.Util.Json

Namespace Communication.Protocol.Zalvonex
    ''' <summary>
    ''' The three GUID constants feed the ComClass attribute. COM clients registered against them
    ''' depend on these exact values, so changing one breaks existing registrations.
    ''' </summary>
    <ComClass(ZalvonexVoucherManager.ClassId, ZalvonexVoucherManager.InterfaceId, ZalvonexVoucherManager.EventsId)>
    Public Class ZalvonexVoucherManager
        Implements ILogger
        Public Const ClassId As String = "2e22384f-8671-4696-b4e3-0eb710eee3d1"
        Public Const InterfaceId As String = "fc9eef9e-f5bd-417c-95a7-b5341be0dda2"
        Public Const EventsId As String = "e7cee71a-6cec-4275-b4bd-83dfb4724212"
        Private _logger As Logger = Nothing
        Public ReadOnly Property Logger As Logger Implements ILogger.Logger
            Get
                Return _logger
            End Get
        End Property
        ''' <summary>
        ''' Stores the logger and forwards it to whichever clients already exist. Init forwards it
        ''' again to freshly built clients, so SetLogger may be called before or after Init.
        ''' </summary>
        Public Sub SetLogger(logger As Logger) Implements ILogger.SetLogger
            Me._logger = logger
            If wwa IsNot Nothing Then wwa.SetLogger(logger)
            If csa IsNot Nothing Then csa.SetLogger(logger)
            If vta IsNot Nothing Then vta.SetLogger(logger)
        End Sub
        ''' <summary>
        ''' The Log overloads silently drop messages while no logger is set.
        ''' </summary>
        Protected Sub Log(level As Logger.LogLevels, [class] As String, message As String)
            If Me._logger IsNot Nothing Then
                _logger.Log(level, [class], message)
            End If
        End Sub
        Protected Sub Log(level As Logger.LogLevels, [class] As String, message As String, exception As Exception)
            If Me._logger IsNot Nothing Then
                _logger.Log(level, [class], message, exception)
            End If
        End Sub
        Protected Sub Log(level As Logger.LogLevels, [class] As String, message As String, exceptionData As LogExceptionData)
            If Me._logger IsNot Nothing Then
                _logger.Log(level, [class], message, exceptionData)
            End If
        End Sub
        ''' <summary>
        ''' Passes ClassId to PrireLia.IsAuthorized on every construction; the returned value is not
        ''' checked here.
        ''' </summary>
        Public Sub New()
            PrireLia.IsAuthorized(ClassId)
        End Sub
        ''' <summary>
        ''' Assigned only after every section of Init has succeeded. A later failed Init leaves it
        ''' set, and IsInitialized then depends on the client fields.
        ''' </summary>
        Protected _settings As JObj = Nothing
        Public ReadOnly Property Settings As JObj
            Get
                Return Me._settings
            End Get
        End Property
        ''' <summary>
        ''' Each client field stays Nothing until Init configures it, and is reset to Nothing when a
        ''' later section of Init fails.
        ''' </summary>
        Protected wwa As WalletWebApi.WalletWebApi = Nothing
        Public ReadOnly Property WalletWebApi As WalletWebApi.WalletWebApi
            Get
                Return wwa
            End Get
        End Property
        Protected csa As CassaSelf.CassaSelfApi = Nothing
        Public ReadOnly Property CassaSelfApi As CassaSelf.CassaSelfApi
            Get
                Return csa
            End Get
        End Property
        Protected vta As VerificaTicket.VerificaTicketApi = Nothing
        Public ReadOnly Property VerificaTicketApi As VerificaTicket.VerificaTicketApi
            Get
                Return vta
            End Get
        End Property
        ''' <summary>
        ''' Applies the three sections in a fixed order: WalletWebApi, then CassaSelfApi, then
        ''' VerificaTicketApi. A missing key or a rejected SetContext in any section returns False
        ''' and sets to Nothing the clients built so far, so a half-configured manager never reports
        ''' IsInitialized. A missing top-level section key returns False before anything is touched,
        ''' so clients from an earlier successful Init stay in place.
        ''' </summary>
        Public Function Init(settings As JObj) As Boolean
            If (Not settings.ContainsKey("WalletWebApi")) OrElse (Not settings.ContainsKey("CassaSelfApi")) OrElse (Not settings.ContainsKey("VerificaTicketApi")) Then
                Return False
            End If
            Dim sWWA As JObj = settings("WalletWebApi")
            If sWWA.ContainsKey("ServerAddress") AndAlso sWWA.ContainsKey("Timeout") AndAlso sWWA.ContainsKey("Licence") AndAlso sWWA.ContainsKey("Customer") AndAlso sWWA.ContainsKey("Site") AndAlso sWWA.ContainsKey("Caller") AndAlso sWWA.ContainsKey("Tag") AndAlso sWWA.ContainsKey("Operator") AndAlso sWWA.ContainsKey("AuthorityTag") AndAlso sWWA.ContainsKey("IpAddress") AndAlso sWWA.ContainsKey("AuthorizationKey") Then
                ' Existing client instances are reused when Init runs again; only their properties
                ' and context are overwritten.
                If wwa Is Nothing Then wwa = New WalletWebApi.WalletWebApi
                With wwa
                    .ServerAddress = sWWA("ServerAddress").Value
                    .Timeout = sWWA("Timeout").Value
                    ' SetContext returning False counts as invalid settings, and the client is
                    ' discarded.
                    If Not .SetContext(sWWA("Licence").Value, sWWA("Customer").Value, sWWA("Site").Value, sWWA("Caller").Value, sWWA("Tag").Value, sWWA("Operator").Value, sWWA("AuthorityTag").Value, sWWA("IpAddress").Value, sWWA("AuthorizationKey").Value) Then
                        wwa = Nothing
                        Return False
                    End If
                End With
            Else
                wwa = Nothing
                Return False
            End If

            Dim sCSA As JObj = settings("CassaSelfApi")
            If sCSA.ContainsKey("ServerAddress") AndAlso sCSA.ContainsKey("ServerTest") AndAlso sCSA.ContainsKey("Timeout") AndAlso sCSA.ContainsKey("CodiceConcessione") AndAlso sCSA.ContainsKey("CodicePuntoVendita") AndAlso sCSA.ContainsKey("IdTag") AndAlso sCSA.ContainsKey("IdClientFisico") Then
                If csa Is Nothing Then csa = New CassaSelf.CassaSelfApi
                With csa
                    .ServerAddress = sCSA("ServerAddress").Value
                    .ServerTest = sCSA("ServerTest").Value
                    .Timeout = sCSA("Timeout").Value
                    If Not .SetContext(sCSA("CodiceConcessione").Value, sCSA("CodicePuntoVendita").Value, sCSA("IdTag").Value, sCSA("IdClientFisico").Value) Then
                        csa = Nothing
                        wwa = Nothing
                        Return False
                    End If
                End With
            Else
                csa = Nothing
                wwa = Nothing
                Return False
            End If

            Dim sVTA As JObj = settings("VerificaTicketApi")
            ' Besides Timeout, this section must hold one server address per GameType member,
            ' keyed by that member's name.
            If sVTA.ContainsKey("Timeout") Then
                If vta Is Nothing Then vta = New VerificaTicket.VerificaTicketApi
                With vta
                    .Timeout = sVTA("Timeout").Value
                    Dim countServerAddress As Integer = 0
                    Dim sName As String
                    ' Every value of the GameType enum is required, so adding a member to the enum
                    ' makes older settings fail here until a matching key is added.
                    Dim gameTypes As New List(Of GameType)(CType([Enum].GetValues(GetType(VerificaTicket.GameType)), GameType()))
                    For i As Integer = 0 To sVTA.Length - 1
                        sName = sVTA.GetKeyAt(i)
                        ' Option Compare Text makes this test and the name match below
                        ' case-insensitive, so a key "psv" still maps to GameType.PSV. Keys that
                        ' name no GameType are ignored and not counted.
                        If Not sName = "Timeout" Then
                            For Each gameType As GameType In gameTypes
                                If gameType.ToString = sName Then
                                    vta.ServerAddress(gameType) = sVTA(sName).Value
                                    countServerAddress += 1
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                    ' Example: with GameType members PSQF and PSV, settings holding Timeout and
                    ' only PSV give a count of 1, which is less than 2. All three clients are then
                    ' discarded and Init fails.
                    If countServerAddress < gameTypes.Count Then
                        csa = Nothing
                        wwa = Nothing
                        vta = Nothing
                        Return False
                    End If
                End With
            Else
                csa = Nothing
                wwa = Nothing
                vta = Nothing
                Return False
            End If

            ' Loggers are attached only here, after all three clients are known to exist, since
            ' any failure above returns early after discarding them.
            If _logger IsNot Nothing Then
                wwa.SetLogger(_logger)
                csa.SetLogger(_logger)
                vta.SetLogger(_logger)
            End If
            Me._settings = settings
            Return True
        End Function

        Public ReadOnly Property IsInitialized As Boolean
            Get
                ' True only after an Init call has run through all three sections; a failing
                ' section clears the clients it had built.
                Return Me._settings IsNot Nothing AndAlso wwa IsNot Nothing AndAlso csa IsNot Nothing AndAlso vta IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' The voucher operations refuse to call out until Init has succeeded; otherwise they
        ''' return the wallet client's response unchanged.
        ''' </summary>
        Public Function EmettiVoucher(importo As Integer) As ApiResponse
            If Not IsInitialized Then
                Return New ApiResponse(ApiResponse.ApiStatus.ContextNotInitialized, "", Nothing, Nothing)
            End If
            Return wwa.EmettiVoucher(importo)
        End Function

        Public Function InfoVoucher(codiceVoucher As String) As ApiResponse
            If Not IsInitialized Then
                Return New ApiResponse(ApiResponse.ApiStatus.ContextNotInitialized, "", Nothing, Nothing)
            End If
            Return wwa.InfoVoucher(codiceVoucher)
        End Function

        Public Function AnnullaVoucher(codiceVoucher As String) As ApiResponse
            If Not IsInitialized Then
                Return New ApiResponse(ApiResponse.ApiStatus.ContextNotInitialized, "", Nothing, Nothing)
            End If
            Return wwa.AnnullaVoucher(codiceVoucher)
        End Function

        ''' <summary>
        ''' Keeps what the wallet client needs to confirm or cancel a reservation later: the
        ''' ClientTransactionId returned by the reservation, plus the same amount, service type,
        ''' operation code and game mode.
        ''' </summary>
        Protected Friend Class TransactionDetails
            Public Property ClientTransactionId As String
            Public Property Importo As Int32
            Public Property ServiceType As ServiceType
            Public Property OperationCode As OperationCode
            Public Property GameMode As GameMode
        End Class
        ''' <summary>
        ''' Pending reservations keyed by voucher code, held only in this instance's memory.
        ''' RiservaImportoVoucher adds an entry; confirmation or cancellation removes it only when
        ''' the call returns Ok, so a failed call can be retried with the same data.
        ''' </summary>
        Protected transactions As New Dictionary(Of String, TransactionDetails)
        ''' <summary>
        ''' PSQF maps to SPORTBET and PSV to VIRTUABET; any other ServiceType returns
        ''' ContextDataError before any remote call is made.
        ''' </summary>
        Public Function RiservaImportoVoucher(codiceVoucher As String, importo As Integer, serviceType As ServiceType, Optional gameMode As GameMode = GameMode.Unknown) As ApiResponse
            If Not IsInitialized Then
                Return New ApiResponse(ApiResponse.ApiStatus.ContextNotInitialized, "", Nothing, Nothing)
            End If
            Dim operationCode As OperationCode
            Select Case serviceType
                Case ServiceType.PSQF
                    operationCode = OperationCode.SPORTBET
                Case ServiceType.PSV
                    operationCode = OperationCode.VIRTUABET
                Case Else
                    Return New ApiResponse(ApiResponse.ApiStatus.ContextDataError, "", Nothing, Nothing)
            End Select
            Dim responseReservation As ApiResponse = wwa.RiservaImporto(codiceVoucher, importo, serviceType, operationCode, gameMode)
            If Not responseReservation.Ok Then
                Return responseReservation
            End If
            ' Expects a successful reservation to carry ClientTransactionId in its data. A second
            ' reservation on the same voucher replaces the stored entry, so only the latest one
            ' can be confirmed or cancelled through this class.
            Dim info As New TransactionDetails With {.Importo = importo, .ClientTransactionId = responseReservation.Data("ClientTransactionId").Value, .ServiceType = serviceType, .OperationCode = operationCode, .GameMode = gameMode}
            If transactions.ContainsKey(codiceVoucher) Then
                transactions(codiceVoucher) = info
            Else
                transactions.Add(codiceVoucher, info)
            End If
            ' The entry is stored before this call because the rollback through
            ' AnnullaImportoVoucher looks it up in transactions.
            Dim responseCassaSelf As ApiResponse = csa.InizializzaCassaSelf(importo, -1, "")
            If Not responseCassaSelf.Ok Then
                ' If CassaSelf fails, the reservation is cancelled. The caller gets the
                ' cancellation response when that rollback fails, and the CassaSelf response
                ' otherwise. A failed rollback leaves the entry in transactions.
                responseReservation = AnnullaImportoVoucher(codiceVoucher)
                If Not responseReservation.Ok Then
                    Return responseReservation
                End If
                Return responseCassaSelf
            End If
            Return responseReservation
        End Function

        ''' <summary>
        ''' Confirmation and cancellation both check for Nothing before ContainsKey, because a
        ''' Dictionary lookup with a Nothing key throws ArgumentNullException.
        ''' </summary>
        Public Function ConfermaImportoVoucher(codiceVoucher As String, codiceTicket As String) As ApiResponse
            If Not IsInitialized Then
                Return New ApiResponse(ApiResponse.ApiStatus.ContextNotInitialized, "", Nothing, Nothing)
            End If
            If codiceVoucher Is Nothing OrElse Not transactions.ContainsKey(codiceVoucher) Then
                Return New ApiResponse(ApiResponse.ApiStatus.ContextDataMissing, "", Nothing, Nothing)
            End If
            Dim transaction As TransactionDetails = transactions(codiceVoucher)
            If transaction Is Nothing Then
                Return New ApiResponse(ApiResponse.ApiStatus.ContextDataMissing, "", Nothing, Nothing)
            End If
            ' Replays the stored reservation data together with the ticket code, so the amount
            ' confirmed is the amount that was reserved.
            Dim response As ApiResponse = wwa.ConfermaImporto(codiceVoucher, transaction.Importo, transaction.ClientTransactionId, codiceTicket, transaction.ServiceType, transaction.OperationCode, transaction.GameMode)
            If response.Ok Then transactions.Remove(codiceVoucher)
            Return response
        End Function

        Public Function AnnullaImportoVoucher(codiceVoucher As String) As ApiResponse
            If Not IsInitialized Then
                Return New ApiResponse(ApiResponse.ApiStatus.ContextNotInitialized, "", Nothing, Nothing)
            End If
            If codiceVoucher Is Nothing OrElse Not transactions.ContainsKey(codiceVoucher) Then
                Return New ApiResponse(ApiResponse.ApiStatus.ContextDataMissing, "", Nothing, Nothing)
            End If
            Dim transaction As TransactionDetails = transactions(codiceVoucher)
            If transaction Is Nothing Then
                Return New ApiResponse(ApiResponse.ApiStatus.ContextDataMissing, "", Nothing, Nothing)
            End If
            Dim response As ApiResponse = wwa.AnnullaImporto(codiceVoucher, transaction.Importo, transaction.ClientTransactionId, transaction.ServiceType, transaction.OperationCode, transaction.GameMode)
            If response.Ok Then transactions.Remove(codiceVoucher)
            Return response
        End Function

        ''' <summary>
        ''' Marks the given tickets Closed through the wallet client, then adds detail to the
        ''' tickets listed in its response.
        ''' </summary>
        Public Function ChiudiDettaglioTickets(codiceVoucher As String, tickets As JObj) As ApiResponse
            If Not IsInitialized Then
                Return New ApiResponse(ApiResponse.ApiStatus.ContextNotInitialized, "", Nothing, Nothing)
            End If
            Dim response As ApiResponse = wwa.AggiornaStatoTicket(codiceVoucher, tickets, TicketStateForEntity.Closed)
            If response.Ok Then
                Dim updatedTickets As JObj = response.Data("UpdatedTickets")
                Dim ticket As JObj
                Dim ticketResponse As ApiResponse
                ' Each ticket is looked up separately. A failed lookup, or one without RawXml,
                ' leaves that ticket unchanged and does not affect the result, which is always the
                ' wallet client's response.
                For j As Integer = 0 To updatedTickets.Length - 1
                    ticket = updatedTickets.GetElementAt(j)
                    ticketResponse = vta.DettaglioTicket(ticket("TicketId").Value)
                    If ticketResponse.Ok Then
                        If ticketResponse.Data("RawXml").HasValue Then
                            ' The raw XML is converted to a JObj and stored under XmlDetails on
                            ' the ticket taken from UpdatedTickets.
                            ticket("XmlDetails") = JObj.FromXml(ticketResponse.Data("RawXml").Value)
                        End If
                    End If
                Next
            End If
            Return response
        End Function
    End Class
End Namespace
