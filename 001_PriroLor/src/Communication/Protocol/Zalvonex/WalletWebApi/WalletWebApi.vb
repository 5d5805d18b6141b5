' Wraps a voucher wallet web API as a COM-visible component. Callers first set ServerAddress, and
' optionally Timeout and a logger, then call SetContext, and only after that call the operation
' methods. Each operation validates its inputs, builds a request object around the shared context,
' sends it through WalletWebApiClient and returns the client's ApiResponse, adding voucher or
' transaction data to it. Every operation runs inside HandleMethod, which turns exceptions into an
' error response and logs the outcome. Money crosses this boundary as integer hundredths: it is
' divided by 100 for requests and multiplied by 100 when results are copied back. Option Compare
' Text makes every string = and <> here case-insensitive.
Option Compare Text

Imports PriroLor.Communication.Net
Imports PriroLor.Communication.Net.Http
Imports PriroLor.Communication.Net.Http.Api
Imports PriroLor.Communication.Protocol.Zalvonex.WalletWebApi.Json
Imports PriroLor.IO.FileSystem.Logger
Imports PriroLor.Advance.Authentication
Imports PriroLor.Util.Json
Imports System.Runtime.InteropServices
Imports PriroLor.Communication

Namespace Communication.Protocol.Zalvonex.WalletWebApi

''' <summary>
''' COM clients see only the _WalletWebApi interface, because no automatic class interface is
''' generated. The Guid attribute repeats ClassId, so the registered class identity and the constant
''' agree.
''' </summary>
<ClassInterface(ClassInterfaceType.None)>
<Guid("c86d9147-ef30-417b-8b55-c2280c1496c8")>
Public Class WalletWebApi
    Implements _WalletWebApi
    Implements ILogger


#Region "Com guid"

    ' These GUIDs provide the COM identity for this class 
    ' and its COM interfaces.
    Public Const ClassId As String = "c86d9147-ef30-417b-8b55-c2280c1496c8"
    ''' <summary>
    ''' Identity of the _WalletWebApi interface, applied to it through its Guid attribute.
    ''' </summary>
    Public Const InterfaceId As String = "8a5ba9ef-68e8-469d-94bb-6e4147e6b1e7"
    Public Const EventsId As String = "e54a6cb4-4c1f-43e6-85f9-2ad65a54ee72"

#End Region

#Region "Logger"

    ''' <summary>
    ''' Stays Nothing until SetLogger is called; until then the Log helpers drop every message.
    ''' </summary>
    Private _logger As Logger = Nothing
    Public ReadOnly Property Logger As Logger Implements ILogger.Logger
        Get
            Return _logger
        End Get
    End Property

    ''' <summary>
    ''' The logger is also passed to the current client. The ServerAddress setter hands Logger to
    ''' each new client, so the logger reaches the client whichever of the two is set first.
    ''' </summary>
    Public Sub SetLogger(logger As Logger) Implements ILogger.SetLogger, _WalletWebApi.SetLogger
        _logger = logger
        If client IsNot Nothing Then
            client.SetLogger(logger)
        End If
    End Sub

    ''' <summary>
    ''' Each Log overload does nothing without a logger. Its arguments are still evaluated by the
    ''' caller, so work such as serializing response data runs anyway.
    ''' </summary>
    Protected Sub Log([level] As Logger.LogLevels, [class] As String, [message] As String)
        If _logger IsNot Nothing Then
            _logger.Log([level], [class], [message])
        End If
    End Sub
    Protected Sub Log([level] As Logger.LogLevels, [class] As String, [message] As String, [exception] As Exception)
        If _logger IsNot Nothing Then
            _logger.Log([level], [class], [message], [exception])
        End If
    End Sub
    Protected Sub Log([level] As Logger.LogLevels, [class] As String, [message] As String, [exceptionData] As LogExceptionData)
        If _logger IsNot Nothing Then
            _logger.Log([level], [class], [message], [exceptionData])
        End If
    End Sub
#End Region

    ''' <summary>
    ''' COM activation uses a public parameterless constructor. Each new instance passes ClassId to
    ''' the authorization call below.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Verifica autenticazione
        PrireLia.IsAuthorized(ClassId)
    End Sub

    ''' <summary>
    ''' Stays Nothing until ServerAddress receives an address that UriHelper.IsValidHttpUri accepts.
    ''' While it is Nothing, CheckClientContext reports ClientNotInitialized.
    ''' </summary>
    Private client As WalletWebApiClient = Nothing
    ''' <summary>
    ''' The timeout is kept here as well as on the client, so a value set before ServerAddress is
    ''' applied when the client is created.
    ''' </summary>
    Private clientTimeout As Integer = -1

    ''' <summary>
    ''' Reads back the client's BaseUrl, or Nothing when no client exists. An invalid address set
    ''' earlier therefore reads as Nothing.
    ''' </summary>
    Public Property ServerAddress As String Implements _WalletWebApi.ServerAddress
        Get
            If client IsNot Nothing Then
                Return client.BaseUrl
            End If
            Return Nothing
        End Get
        Set(value As String)
            If value IsNot Nothing AndAlso UriHelper.IsValidHttpUri(value) Then
                If client Is Nothing OrElse client.BaseUrl <> value Then
                    client = New WalletWebApiClient(value)
                    ' Without these lines a new client would lack what this object already holds,
                    ' so the current timeout and logger are copied at creation.
                    client.Timeout = Timeout
                    client.SetLogger(Logger)
                End If
            Else
                client = Nothing
            End If
        End Set
    End Property

    Public Property Timeout As Integer Implements _WalletWebApi.Timeout
        Get
            Return clientTimeout
        End Get
        Set(value As Integer)
            ' Every negative value becomes -1; for example, -5 is stored as -1. The getter
            ' therefore returns only -1 or a non-negative number.
            If value < 0 Then
                clientTimeout = -1
            Else
                clientTimeout = value
            End If

            ' The change goes to an existing client at once. Without a client, the value waits in
            ' clientTimeout for the next valid ServerAddress.
            If client IsNot Nothing Then
                client.Timeout = clientTimeout
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each operation copies this reference into its request. SetContext always assigns a new
    ''' object or Nothing, so it only affects later calls.
    ''' </summary>
    Private context As Context = Nothing
    Public ReadOnly Property ContextIsValid As Boolean Implements _WalletWebApi.ContextIsValid
        Get
            Return context IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' All or nothing: if any argument is Nothing, the previous context is discarded as well. The
    ''' return value tells the caller whether a context is now in place. The authority tag is stored
    ''' as its CStr conversion.
    ''' </summary>
    Public Function SetContext(licence As String, customer As String, site As String, caller As String, tag As String, [operator] As String, autorityTag As AuthotiryTagType, ipAddress As String, authorizationKey As String) As Boolean Implements _WalletWebApi.SetContext
        If licence IsNot Nothing AndAlso customer IsNot Nothing AndAlso site IsNot Nothing AndAlso caller IsNot Nothing AndAlso
                tag IsNot Nothing AndAlso [operator] IsNot Nothing AndAlso CStr(autorityTag) IsNot Nothing AndAlso ipAddress IsNot Nothing AndAlso
                authorizationKey IsNot Nothing Then
            context = New Context() With {
                .Scope = New Scope() With {
                    .Licence = licence,
                    .Customer = customer,
                    .Site = site,
                    .Caller = caller,
                    .Tag = tag,
                    .[Operator] = [operator],
                    .AuthorityTag = CStr(autorityTag)
                },
                .IpAddress = ipAddress,
                .AuthorizationKey = authorizationKey
            }
        Else
            context = Nothing
        End If
        Return ContextIsValid
    End Function

#Region "Validatori"

    ''' <summary>
    ''' The validators share one pattern: on failure they write an error ApiResponse into resp and
    ''' return False. Operations chain them with OrElse, so the first failing check decides the
    ''' returned response and the later checks do not run.
    ''' </summary>
    Protected Function CheckClientContext(ByRef resp As ApiResponse) As Boolean
        ' The client is checked before the context, so a caller who has set neither sees
        ' ClientNotInitialized.
        If client Is Nothing Then
            resp = New ApiResponse(ApiResponse.ApiStatus.ClientNotInitialized, "ServerAddress non valido", Nothing, Nothing)
            Return False
        End If

        If ContextIsValid = False Then
            resp = New ApiResponse(ApiResponse.ApiStatus.ContextNotInitialized, "Context delle chiamate non valido", Nothing, Nothing)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Amounts are integer hundredths. Every caller passes min = 1, so 0 and negatives are
    ''' rejected, and 1, which becomes 0.01 after division, is the smallest amount accepted.
    ''' </summary>
    Protected Function CheckAmount(ByRef resp As ApiResponse, amount As Integer, min As Integer) As Boolean
        If amount < min Then
            resp = New ApiResponse(ApiResponse.ApiStatus.ContextDataError, "Importo non valido, non può essere inferiore a " & min, Nothing, Nothing)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Only Nothing and "" are rejected; a blank string such as " " passes.
    ''' </summary>
    Protected Function CheckVoucherCode(ByRef resp As ApiResponse, code As String) As Boolean
        If code Is Nothing OrElse code = "" Then
            resp = New ApiResponse(ApiResponse.ApiStatus.ContextDataMissing, "Codice del voucher non valido", Nothing, Nothing)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' ParamArray lets callers pass one code or an array. A Nothing array fails, and so does any
    ''' Nothing or empty element. An empty array has no element to reject, so it passes.
    ''' </summary>
    Protected Function CheckTicketCode(ByRef resp As ApiResponse, ParamArray codes As String()) As Boolean
        If codes Is Nothing Then
            resp = New ApiResponse(ApiResponse.ApiStatus.ContextDataMissing, "Codice del ticket non valido", Nothing, Nothing)
            Return False
        End If

        For Each code In codes
            If code Is Nothing OrElse code = "" Then
                resp = New ApiResponse(ApiResponse.ApiStatus.ContextDataMissing, "Codice del ticket non valido", Nothing, Nothing)
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' The id must be a Guid written in the 32-digit "N" form. Other Guid layouts parse, but the
    ''' round-trip comparison rejects them. For example, "0f8fad5b-d9cb-469f-a165-70867728950e"
    ''' parses, yet its "N" form has no hyphens, so it fails. Option Compare Text makes the
    ''' comparison case-insensitive, so upper-case hex digits pass.
    ''' </summary>
    Protected Function CheckTransactionId(ByRef resp As ApiResponse, transactionId As String) As Boolean
        If transactionId Is Nothing OrElse transactionId = "" Then
            resp = New ApiResponse(ApiResponse.ApiStatus.ContextDataMissing, "Codice della transazione non valido", Nothing, Nothing)
            Return False
        End If

        Try
            ' A mismatch is thrown on purpose so that it reaches the same Catch as a parse
            ' failure. Both cases then give the ContextDataError response that names the offending
            ' id.
            If New Guid(transactionId).ToString("N") <> transactionId Then
                Throw New Exception()
            End If
        Catch ex As Exception
            resp = New ApiResponse(ApiResponse.ApiStatus.ContextDataError, "Codice della transazione non valido: " & transactionId, Nothing, Nothing)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Enum.IsDefined accepts only values that equal a named member; any other number fails.
    ''' </summary>
    Protected Function CheckEntityState(ByRef resp As ApiResponse, state As EntityState) As Boolean
        If [Enum].IsDefined(GetType(EntityState), state) = False Then
            resp = New ApiResponse(ApiResponse.ApiStatus.ContextDataMissing, "Stato non valido: " & state, Nothing, Nothing)
            Return False
        End If

        Return True
    End Function

    Protected Function CheckOperationState(ByRef resp As ApiResponse, operation As EntityStateOperation) As Boolean
        If [Enum].IsDefined(GetType(EntityStateOperation), operation) = False Then
            resp = New ApiResponse(ApiResponse.ApiStatus.ContextDataMissing, "Operazione non valida: " & operation, Nothing, Nothing)
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Only TicketStateForEntity.Closed passes. Every other state is rejected with
    ''' ContextDataMissing before any request is sent.
    ''' </summary>
    Protected Function CheckTicketState(ByRef resp As ApiResponse, state As TicketStateForEntity) As Boolean
        If state <> TicketStateForEntity.Closed Then
            resp = New ApiResponse(ApiResponse.ApiStatus.ContextDataMissing, "Stato non valido, l'unico stato valido è Closed", Nothing, Nothing)
            Return False
        End If

        Return True
    End Function

#End Region

#Region "Output"

    ''' <summary>
    ''' Copies voucher fields into the response JSON and turns decimal balances back into integer
    ''' hundredths; for example, an AvailableBalance of 12.5 is written as 1250. CInt rounds
    ''' half-values to the even neighbour instead of truncating them.
    ''' </summary>
    Private Sub SetVoucherDetails(jobj As JObj, voucher As Voucher)
        ' A missing target node or voucher leaves the response data as it is instead of failing
        ' the operation.
        If jobj Is Nothing OrElse voucher Is Nothing Then
            Return
        End If

        jobj("VoucherCode").Set(voucher.Code)
        jobj("AvailableBalance").Set(CInt(voucher.Balance.AvailableBalance * 100))
        jobj("RealBalance").Set(CInt(voucher.Balance.RealBalance * 100))
        jobj("LastUpdateBalance").Set(voucher.Balance.LastUpdateBalance)
        jobj("State").Set(voucher.State)
        jobj("CreatedOn").Set(voucher.CreatedOn)

        ' Each ticket is written under Tickets at a key equal to its TicketId. Tickets that share
        ' an id write to the same path, so the values of the last such ticket remain.
        For Each ticket In voucher.TicketDetails
            jobj("Tickets")(ticket.TicketId)("TicketId").Set(ticket.TicketId)
            jobj("Tickets")(ticket.TicketId)("CreatedOn").Set(ticket.CreatedOn)
            jobj("Tickets")(ticket.TicketId)("Amount").Set(CInt(ticket.Amount * 100))
            jobj("Tickets")(ticket.TicketId)("State").Set(ticket.State)
        Next
    End Sub

    ''' <summary>
    ''' Fills the flat transaction fields of the response. VoucherCode comes from EntityCode, and
    ''' amounts are converted to hundredths as in SetVoucherDetails.
    ''' </summary>
    Private Sub SetTransactionResponse(jobj As JObj, transaction As TransactionResponse)
        If jobj Is Nothing OrElse transaction Is Nothing Then
            Return
        End If

        jobj("Amount").Set(CInt(transaction.Amount * 100))
        jobj("ClientTransactionId").Set(transaction.ClientTransactionId)
        jobj("VoucherCode").Set(transaction.EntityCode)
        jobj("AvailableBalance").Set(CInt(transaction.CurrentBalance.AvailableBalance * 100))
        jobj("RealBalance").Set(CInt(transaction.CurrentBalance.RealBalance * 100))
        jobj("LastUpdateBalance").Set(transaction.CurrentBalance.LastUpdateBalance)
    End Sub

    ''' <summary>
    ''' Records only the ids of the updated tickets, each keyed by its id under UpdatedTickets.
    ''' </summary>
    Private Sub SetUpdatedTickets(jobj As JObj, tickets As IEnumerable(Of Ticket))
        If jobj Is Nothing OrElse tickets Is Nothing Then
            Return
        End If

        For Each ticket In tickets
            jobj("UpdatedTickets")(ticket.TicketId)("TicketId").Set(ticket.TicketId)
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Every public operation runs through here. The lambda runs, any exception becomes an
    ''' UnhandledException response carrying the exception message, and the final response is logged
    ''' at Information when Ok and at Error otherwise.
    ''' </summary>
    Protected Function HandleMethod(method As Func(Of ApiResponse)) As ApiResponse
        Dim resp = New ApiResponse()
        Try
            resp = method()
        Catch ex As Exception
            resp = New ApiResponse(ApiResponse.ApiStatus.UnhandledException, ex.Message, Nothing, Nothing)
        Finally
            Try
                ' Frame 1 is the method that called HandleMethod, for example EmettiVoucher. Log
                ' entries are therefore labelled with the public operation rather than with the
                ' lambda.
                Dim methodName = New System.Diagnostics.StackFrame(1).GetMethod().Name
                ' The response data is serialized into the StackTrace field of LogExceptionData,
                ' with Source "Data", so the whole payload sits in the log entry beside the status
                ' and description.
                Log(
                    If(resp.Ok, Logger.LogLevels.Information, Logger.LogLevels.Error),
                    "WalletWebApi - " & methodName,
                    resp.Status.ToString() & " - " & resp.StatusDescription,
                    New LogExceptionData() With {
                        .Source = "Data",
                        .StackTrace = resp.Data.Serialize(True)
                    })
            Catch ex As Exception
                ' If building the first entry fails, a second attempt uses the fixed name
                ' HandleMethod, so the outcome is still logged.
                Log(
                    Logger.LogLevels.Error,
                    "WalletWebApi - HandleMethod",
                    resp.Status.ToString() & " - " & resp.StatusDescription,
                    New LogExceptionData() With {
                        .Source = "Data",
                        .StackTrace = resp.Data.Serialize(True)
                    })
            End Try

        End Try
        ' Returns the lambda's response or the UnhandledException response; logging never replaces
        ' it.
        Return resp
    End Function

    ''' <summary>
    ''' Issues a new voucher for importo hundredths. In VB, / is floating division, so 1050 is sent
    ''' as 10.5, not truncated to 10.
    ''' </summary>
    Public Function EmettiVoucher(importo As Integer) As ApiResponse Implements _WalletWebApi.EmettiVoucher
        Return HandleMethod(Function()

                                Dim resp = New ApiResponse()

                                If CheckClientContext(resp) = False OrElse CheckAmount(resp, importo, 1) = False Then
                                    Return resp
                                End If

                                ' ExpiresOn is tomorrow's midnight minus 10,000,000 ticks, which
                                ' is one second. A voucher issued at 14:20 therefore expires at
                                ' 23:59:59 the same day. BonusAmount is always 0.
                                Dim req = New CreateVoucher() With {
                                    .Context = context,
                                    .Amount = importo / 100,
                                    .BonusAmount = 0,
                                    .ValidFrom = Now,
                                    .ExpiresOn = Now.AddDays(1).[Date].Subtract(New TimeSpan(10000000L))
                                }

                                Dim apiCall = client.SendRequest(Of VoucherResponse)(req)
                                ' When the client returns Nothing, the result is
                                ' RequestGenericError with an empty description. Otherwise the
                                ' client's own ApiResponse is returned, with voucher details added
                                ' when a response object was parsed. Every operation below follows
                                ' the same pattern.
                                If apiCall Is Nothing Then
                                    resp = New ApiResponse(ApiResponse.ApiStatus.RequestGenericError, "", Nothing, Nothing)
                                Else
                                    resp = apiCall.ApiResponse

                                    If apiCall.ResponseObj IsNot Nothing Then
                                        SetVoucherDetails(resp.Data, apiCall.ResponseObj.Voucher)
                                    End If
                                End If

                                Return resp

                            End Function)
    End Function

    ''' <summary>
    ''' Lists the vouchers created today, from midnight to 23:59:59, using the same one-second
    ''' subtraction as EmettiVoucher. The Nothing default of an enum parameter is 0.
    ''' </summary>
    Public Function ElencoVoucher(Optional stato As EntityState = Nothing) As ApiResponse Implements _WalletWebApi.ElencoVoucher
        Return HandleMethod(Function()

                                Dim resp = New ApiResponse()

                                If CheckClientContext(resp) = False Then
                                    Return resp
                                End If

                                Dim req = New GetVouchers() With {
                                    .Context = context,
                                    .CreatedFrom = Now.Date,
                                    .CreatedTo = Now.AddDays(1).[Date].Subtract(New TimeSpan(10000000L))
                                }

                                ' A failed state check does not stop the call. The request is sent
                                ' without a State filter, and the error written into resp is
                                ' overwritten by the call result. So a stato that matches no
                                ' member, including the default 0 when no member is 0, sends an
                                ' unfiltered request.
                                If CheckEntityState(resp, stato) Then
                                    req.State = stato
                                End If

                                Dim apiCall = client.SendRequest(Of VouchersResponse)(req)
                                If apiCall Is Nothing Then
                                    resp = New ApiResponse(ApiResponse.ApiStatus.RequestGenericError, "", Nothing, Nothing)
                                Else
                                    resp = apiCall.ApiResponse

                                    If apiCall.ResponseObj IsNot Nothing Then
                                        For Each voucher In apiCall.ResponseObj.Vouchers
                                            ' Each voucher gets its own node under Vouchers, keyed
                                            ' by its code. Single-voucher operations write at the
                                            ' root of the data instead.
                                            SetVoucherDetails(resp.Data("Vouchers")(voucher.Code), voucher)
                                        Next
                                    End If
                                End If

                                Return resp

                            End Function)
    End Function

    ''' <summary>
    ''' Looks up one voucher by code and writes its details at the root of the response data.
    ''' </summary>
    Public Function InfoVoucher(codiceVoucher As String) As ApiResponse Implements _WalletWebApi.InfoVoucher
        Return HandleMethod(Function()

                                Dim resp = New ApiResponse()
                                If CheckClientContext(resp) = False OrElse CheckVoucherCode(resp, codiceVoucher) = False Then
                                    Return resp
                                End If

                                Dim req = New GetVoucherDetails() With {
                                    .Context = context,
                                    .VoucherCode = codiceVoucher
                                }

                                Dim apiCall = client.SendRequest(Of VoucherResponse)(req)
                                If apiCall Is Nothing Then
                                    resp = New ApiResponse(ApiResponse.ApiStatus.RequestGenericError, "", Nothing, Nothing)
                                Else
                                    resp = apiCall.ApiResponse

                                    If apiCall.ResponseObj IsNot Nothing Then
                                        SetVoucherDetails(resp.Data, apiCall.ResponseObj.Voucher)
                                    End If
                                End If

                                Return resp

                            End Function)
    End Function

    ''' <summary>
    ''' Finds the voucher that a ticket belongs to. The same code is sent as both TicketId and
    ''' AuthorityTicketId.
    ''' </summary>
    Public Function InfoVoucherDaTicket(codiceTicket As String) As ApiResponse Implements _WalletWebApi.InfoVoucherDaTicket
        Return HandleMethod(Function()

                                Dim resp = New ApiResponse()
                                If CheckClientContext(resp) = False OrElse CheckTicketCode(resp, codiceTicket) = False Then
                                    Return resp
                                End If

                                Dim req = New GetVoucherFromTicket() With {
                                    .Context = context,
                                    .TicketId = codiceTicket,
                                    .AuthorityTicketId = codiceTicket
                                }

                                Dim apiCall = client.SendRequest(Of VoucherResponse)(req)
                                If apiCall Is Nothing Then
                                    resp = New ApiResponse(ApiResponse.ApiStatus.RequestGenericError, "", Nothing, Nothing)
                                Else
                                    resp = apiCall.ApiResponse

                                    If apiCall.ResponseObj IsNot Nothing Then
                                        SetVoucherDetails(resp.Data, apiCall.ResponseObj.Voucher)
                                    End If
                                End If

                                Return resp

                            End Function)
    End Function

    ''' <summary>
    ''' Applies a state operation to a voucher. The operation must be a defined EntityStateOperation
    ''' member, and it is checked after the client, the context and the code.
    ''' </summary>
    Public Function CambioStatoVoucher(codiceVoucher As String, operation As EntityStateOperation) As ApiResponse Implements _WalletWebApi.CambioStatoVoucher
        Return HandleMethod(Function()

                                Dim resp = New ApiResponse()
                                If CheckClientContext(resp) = False OrElse CheckVoucherCode(resp, codiceVoucher) = False OrElse CheckOperationState(resp, operation) = False Then
                                    Return resp
                                End If

                                Dim req = New ChangeVoucherState() With {
                                    .Context = context,
                                    .VoucherCode = codiceVoucher,
                                    .StateOperation = operation
                                }

                                Dim apiCall = client.SendRequest(Of VoucherTransactionResponse)(req)
                                If apiCall Is Nothing Then
                                    resp = New ApiResponse(ApiResponse.ApiStatus.RequestGenericError, "", Nothing, Nothing)
                                Else
                                    resp = apiCall.ApiResponse

                                    If apiCall.ResponseObj IsNot Nothing Then
                                        SetVoucherDetails(resp.Data, apiCall.ResponseObj.Voucher)
                                    End If
                                End If

                                Return resp

                            End Function)
    End Function

    ''' <summary>
    ''' Revokes a voucher. When the response carries a transaction with a current balance, its
    ''' WithdrawedAmount is added as RevokeRemainingBalance in hundredths, so 7.25 becomes 725.
    ''' Otherwise that key is not written.
    ''' </summary>
    Public Function AnnullaVoucher(codiceVoucher As String) As ApiResponse Implements _WalletWebApi.AnnullaVoucher
        Return HandleMethod(Function()

                                Dim resp = New ApiResponse()
                                If CheckClientContext(resp) = False OrElse CheckVoucherCode(resp, codiceVoucher) = False Then
                                    Return resp
                                End If

                                Dim req = New RevokeVoucher() With {
                                    .Context = context,
                                    .VoucherCode = codiceVoucher
                                }

                                Dim apiCall = client.SendRequest(Of VoucherTransactionResponse)(req)
                                If apiCall Is Nothing Then
                                    resp = New ApiResponse(ApiResponse.ApiStatus.RequestGenericError, "", Nothing, Nothing)
                                Else
                                    resp = apiCall.ApiResponse

                                    If apiCall.ResponseObj IsNot Nothing Then
                                        SetVoucherDetails(resp.Data, apiCall.ResponseObj.Voucher)

                                        If apiCall.ResponseObj.Transaction IsNot Nothing AndAlso apiCall.ResponseObj.Transaction.CurrentBalance IsNot Nothing Then
                                            resp.Data.Item("RevokeRemainingBalance").Set(CInt(apiCall.ResponseObj.Transaction.CurrentBalance.WithdrawedAmount * 100))
                                        End If
                                    End If
                                End If

                                Return resp

                            End Function)
    End Function

    ''' <summary>
    ''' Revokes a voucher and creates a replacement in one request. The closed voucher goes under
    ''' ClosedVoucher and the new one under NewVoucher, and SetVoucherDetails fills each.
    ''' </summary>
    Public Function AnnullaVoucherECreaNuovo(codiceVoucher As String) As ApiResponse Implements _WalletWebApi.AnnullaVoucherECreaNuovo
        Return HandleMethod(Function()

                                Dim resp = New ApiResponse()
                                If CheckClientContext(resp) = False OrElse CheckVoucherCode(resp, codiceVoucher) = False Then
                                    Return resp
                                End If

                                Dim req = New RevokeVoucherAndCreateNewVoucher() With {
                                    .Context = context,
                                    .VoucherCode = codiceVoucher
                                }

                                Dim apiCall = client.SendRequest(Of VoucherClosedNewResponse)(req)
                                If apiCall Is Nothing Then
                                    resp = New ApiResponse(ApiResponse.ApiStatus.RequestGenericError, "", Nothing, Nothing)
                                Else
                                    resp = apiCall.ApiResponse

                                    If apiCall.ResponseObj IsNot Nothing Then
                                        SetVoucherDetails(resp.Data.Item("ClosedVoucher"), apiCall.ResponseObj.ClosedVoucherResponse.Voucher)
                                        SetVoucherDetails(resp.Data.Item("NewVoucher"), apiCall.ResponseObj.NewVoucher)
                                    End If
                                End If

                                Return resp

                            End Function)
    End Function

    ''' <summary>
    ''' Reserves importo hundredths on a voucher. A new client transaction id is generated in the
    ''' 32-digit "N" Guid form, which is the only form CheckTransactionId accepts for
    ''' ConfermaImporto and AnnullaImporto. It comes back as ClientTransactionId in the response
    ''' data. gameMode defaults to Unknown.
    ''' </summary>
    Public Function RiservaImporto(codiceVoucher As String, importo As Integer, serviceType As ServiceType, operationCode As OperationCode, Optional gameMode As GameMode = GameMode.Unknown) As ApiResponse Implements _WalletWebApi.RiservaImporto
        Return HandleMethod(Function()

                                Dim resp = New ApiResponse()
                                If CheckClientContext(resp) = False OrElse CheckVoucherCode(resp, codiceVoucher) = False OrElse CheckAmount(resp, importo, 1) = False Then
                                    Return resp
                                End If

                                Dim req = New MakeReserve() With {
                                    .Context = context
                                }
                                ' Campi del transaction
                                req.Transaction.ClientTransactionId = Guid.NewGuid().ToString("N")
                                req.Transaction.EntityCode = codiceVoucher
                                req.Transaction.OperationDate = Now
                                ' The competence date is one hour after the operation date, so
                                ' 10:15 gives 11:15. ConfermaImporto and AnnullaImporto use the
                                ' same rule.
                                req.Transaction.CompetenceDate = req.Transaction.OperationDate.AddHours(1)
                                req.Transaction.Amount = importo / 100
                                req.Transaction.ServiceId = serviceType
                                ' OperationCode is sent as the enum member's name as text, while
                                ' ServiceId receives serviceType directly.
                                req.Transaction.OperationCode = operationCode.ToString()
                                req.Transaction.GameMode = gameMode

                                Dim apiCall = client.SendRequest(Of TransactionResponse)(req)
                                If apiCall Is Nothing Then
                                    resp = New ApiResponse(ApiResponse.ApiStatus.RequestGenericError, "", Nothing, Nothing)
                                Else
                                    resp = apiCall.ApiResponse

                                    If apiCall.ResponseObj IsNot Nothing Then
                                        SetTransactionResponse(resp.Data, apiCall.ResponseObj)
                                    End If
                                End If

                                Return resp

                            End Function)
    End Function

    ''' <summary>
    ''' Commits a transaction identified by transactionId, sending the amount, service and operation
    ''' values again together with the ticket code. Checks run in this order: client, context,
    ''' voucher code, amount, transaction id, ticket code.
    ''' </summary>
    Public Function ConfermaImporto(codiceVoucher As String, importo As Integer, transactionId As String, codiceTicket As String, serviceType As ServiceType, operationCode As OperationCode, Optional gameMode As GameMode = GameMode.Unknown) As ApiResponse Implements _WalletWebApi.ConfermaImporto
        Return HandleMethod(Function()

                                Dim resp = New ApiResponse()
                                If CheckClientContext(resp) = False OrElse CheckVoucherCode(resp, codiceVoucher) = False OrElse CheckAmount(resp, importo, 1) = False OrElse CheckTransactionId(resp, transactionId) = False OrElse
                                        CheckTicketCode(resp, codiceTicket) = False Then
                                    Return resp
                                End If

                                Dim req = New MakeCommit() With {
                                    .Context = context
                                }
                                ' Campi del transaction
                                req.Transaction.ClientTransactionId = transactionId
                                req.Transaction.EntityCode = codiceVoucher
                                req.Transaction.OperationDate = Now
                                req.Transaction.CompetenceDate = req.Transaction.OperationDate.AddHours(1)
                                req.Transaction.Amount = importo / 100
                                req.Transaction.ServiceId = serviceType
                                req.Transaction.OperationCode = operationCode.ToString()
                                req.Transaction.GameMode = gameMode
                                ' ticket
                                req.Transaction.Ticket.TicketId = codiceTicket
                                req.Transaction.Ticket.AuthorityTicketId = codiceTicket
                                req.Transaction.TicketRaw = System.Text.Encoding.ASCII.GetBytes(codiceTicket)


                                Dim apiCall = client.SendRequest(Of TransactionResponse)(req)
                                If apiCall Is Nothing Then
                                    resp = New ApiResponse(ApiResponse.ApiStatus.RequestGenericError, "", Nothing, Nothing)
                                Else
                                    resp = apiCall.ApiResponse

                                    If apiCall.ResponseObj IsNot Nothing Then
                                        SetTransactionResponse(resp.Data, apiCall.ResponseObj)
                                    End If
                                End If

                                Return resp

                            End Function)
    End Function

    ''' <summary>
    ''' Rolls back a transaction by id. It sends the same amount, service and operation fields as
    ''' the commit but carries no ticket.
    ''' </summary>
    Public Function AnnullaImporto(codiceVoucher As String, importo As Integer, transactionId As String, serviceType As ServiceType, operationCode As OperationCode, Optional gameMode As GameMode = GameMode.Unknown) As ApiResponse Implements _WalletWebApi.AnnullaImporto
        Return HandleMethod(Function()

                                Dim resp = New ApiResponse()
                                If CheckClientContext(resp) = False OrElse CheckVoucherCode(resp, codiceVoucher) = False OrElse CheckAmount(resp, importo, 1) = False OrElse CheckTransactionId(resp, transactionId) = False Then
                                    Return resp
                                End If

                                Dim req = New MakeRollback() With {
                                    .Context = context
                                }

                                req.Transaction.ClientTransactionId = transactionId
                                req.Transaction.EntityCode = codiceVoucher
                                req.Transaction.OperationDate = Now
                                req.Transaction.CompetenceDate = req.Transaction.OperationDate.AddHours(1)
                                req.Transaction.Amount = importo / 100
                                req.Transaction.ServiceId = serviceType
                                req.Transaction.OperationCode = operationCode.ToString()
                                req.Transaction.GameMode = gameMode

                                Dim apiCall = client.SendRequest(Of TransactionResponse)(req)
                                If apiCall Is Nothing Then
                                    resp = New ApiResponse(ApiResponse.ApiStatus.RequestGenericError, "", Nothing, Nothing)
                                Else
                                    resp = apiCall.ApiResponse

                                    If apiCall.ResponseObj IsNot Nothing Then
                                        SetTransactionResponse(resp.Data, apiCall.ResponseObj)
                                    End If
                                End If

                                Return resp

                            End Function)
    End Function

    ''' <summary>
    ''' Sets a voucher's tickets to a new state. Each child of tickets must carry a TicketId value.
    ''' The ids are read once for validation and once more to build the request list, where each id
    ''' also fills AuthorityTicketId. Only Closed passes CheckTicketState.
    ''' </summary>
    Public Function AggiornaStatoTicket(codiceVoucher As String, tickets As JObj, Optional stato As TicketStateForEntity = TicketStateForEntity.Closed) As ApiResponse Implements _WalletWebApi.AggiornaStatoTicket
        Return HandleMethod(Function()

                                Dim resp = New ApiResponse()
                                ' OrElse stops at the first failure, so the ticket ids are read
                                ' only after the client, the context and the voucher code have
                                ' passed. If tickets is Nothing, Select throws, and HandleMethod
                                ' reports it as UnhandledException.
                                If CheckClientContext(resp) = False OrElse CheckVoucherCode(resp, codiceVoucher) = False OrElse
                                        CheckTicketCode(resp, tickets.Select(Function(jticket) CStr(jticket("TicketId").Value)).ToArray()) = False OrElse CheckTicketState(resp, stato) = False Then
                                    Return resp
                                End If

                                Dim req = New UpdateTicketsState() With {
                                    .Context = context,
                                    .EntityCode = codiceVoucher,
                                    .EntityType = EntityType.Voucher,
                                    .NewState = stato,
                                    .Tickets = tickets.Select(Function(jticket) New Ticket() With {
                                        .TicketId = CStr(jticket("TicketId").Value),
                                        .AuthorityTicketId = CStr(jticket("TicketId").Value)
                                    }).ToList()
                                }

                                Dim apiCall = client.SendRequest(Of VoucherTicketsResponse)(req)
                                If apiCall Is Nothing Then
                                    resp = New ApiResponse(ApiResponse.ApiStatus.RequestGenericError, "", Nothing, Nothing)
                                Else
                                    resp = apiCall.ApiResponse

                                    If apiCall.ResponseObj IsNot Nothing Then
                                        SetVoucherDetails(resp.Data, apiCall.ResponseObj.Voucher)
                                        ' The response gets the voucher details plus an
                                        ' UpdatedTickets node listing the ids that the service
                                        ' reports as changed.
                                        SetUpdatedTickets(resp.Data, apiCall.ResponseObj.UpdatedTickets)
                                    End If
                                End If

                                Return resp

                            End Function)
    End Function

    ''' <summary>
    ''' Cancels the given tickets of a voucher. Input shape and id handling match
    ''' AggiornaStatoTicket, but no state is sent and the response gets voucher details only.
    ''' </summary>
    Public Function AnnullaTicket(codiceVoucher As String, tickets As JObj) As ApiResponse Implements _WalletWebApi.AnnullaTicket
        Return HandleMethod(Function()

                                Dim resp = New ApiResponse()
                                If CheckClientContext(resp) = False OrElse CheckVoucherCode(resp, codiceVoucher) = False OrElse
                                        CheckTicketCode(resp, tickets.Select(Function(jticket) CStr(jticket("TicketId").Value)).ToArray()) = False Then
                                    Return resp
                                End If


                                Dim req = New CancelTickets() With {
                                    .Context = context,
                                    .EntityCode = codiceVoucher,
                                    .EntityType = EntityType.Voucher,
                                    .Tickets = tickets.Select(Function(jticket) New Ticket() With {
                                        .TicketId = CStr(jticket("TicketId").Value),
                                        .AuthorityTicketId = CStr(jticket("TicketId").Value)
                                    }).ToList()
                                }

                                Dim apiCall = client.SendRequest(Of VoucherResponse)(req)
                                If apiCall Is Nothing Then
                                    resp = New ApiResponse(ApiResponse.ApiStatus.RequestGenericError, "", Nothing, Nothing)
                                Else
                                    resp = apiCall.ApiResponse

                                    If apiCall.ResponseObj IsNot Nothing Then
                                        SetVoucherDetails(resp.Data, apiCall.ResponseObj.Voucher)
                                    End If
                                End If

                                Return resp

                            End Function)
    End Function

#Region "Interface"

    ''' <summary>
    ''' The COM-visible contract, identified by InterfaceId; each of its members is implemented by
    ''' the class above.
    ''' </summary>
    <ComVisible(True)>
    <Guid(WalletWebApi.InterfaceId)>
    Interface _WalletWebApi

        Sub SetLogger(logger As Logger)

        Property ServerAddress As String
        Property Timeout As Integer
        ReadOnly Property ContextIsValid As Boolean
        Function SetContext(licence As String, customer As String, site As String, caller As String, tag As String, [operator] As String, autorityTag As AuthotiryTagType, ipAddress As String, authorizationKey As String) As Boolean

        Function EmettiVoucher(importo As Integer) As ApiResponse
        ''' <summary>
        ''' The default 0 here equals the class's Nothing default, because Nothing for an enum is 0.
        ''' COM and .NET callers that omit stato therefore pass the same value.
        ''' </summary>
        Function ElencoVoucher(Optional stato As EntityState = 0) As ApiResponse
        Function InfoVoucher(codiceVoucher As String) As ApiResponse
        Function InfoVoucherDaTicket(codiceTicket As String) As ApiResponse
        Function CambioStatoVoucher(codiceVoucher As String, operation As EntityStateOperation) As ApiResponse
        Function AnnullaVoucher(codiceVoucher As String) As ApiResponse
        Function AnnullaVoucherECreaNuovo(codiceVoucher As String) As ApiResponse
        Function RiservaImporto(codiceVoucher As String, importo As Integer, serviceType As ServiceType, operationCode As OperationCode, Optional gameMode As GameMode = GameMode.Unknown) As ApiResponse
        Function ConfermaImporto(codiceVoucher As String, importo As Integer, transactionId As String, codiceTicket As String, serviceType As ServiceType, operationCode As OperationCode, Optional gameMode As GameMode = GameMode.Unknown) As ApiResponse
        Function AnnullaImporto(codiceVoucher As String, importo As Integer, transactionId As String, serviceType As ServiceType, operationCode As OperationCode, Optional gameMode As GameMode = GameMode.Unknown) As ApiResponse
        Function AggiornaStatoTicket(codiceVoucher As String, tickets As JObj, Optional stato As TicketStateForEntity = TicketStateForEntity.Closed) As ApiResponse
        Function AnnullaTicket(codiceVoucher As String, tickets As JObj) As ApiResponse

    End Interface

#End Region

End Class

End Namespace
