' Wraps a CassaSelfApiClient behind a COM-visible class: callers set ServerAddress, which builds
' the client, and call SetContext before any API method, or every call returns a
' ClientNotInitialized or ContextNotInitialized response. Each API method runs its body through
' HandleMethod, which validates the input, sends one typed request and copies the typed reply into
' the ApiResponse's JSON Data. Logger, ServerTest and Timeout are kept here and pushed to the
' current client, and to each new one. Option Compare Text makes every string comparison below
' case-insensitive.
Option Compare Text

Imports PriroLor.Communication.Net.Http
Imports PriroLor.Communication.Net.Http.Api
Imports PriroLor.Communication.Protocol.Zalvonex.CassaSelf.Api
Imports PriroLor.Communication.Protocol.Zalvonex.CassaSelf.Xml
Imports PriroLor.IO.FileSystem.Logger
Imports PriroLor.Communication.Net
Imports PriroLor.Util.Json

Namespace Communication.Protocol.Zalvonex.CassaSelf
<ComClass(CassaSelfApi.ClassId, CassaSelfApi.InterfaceId, CassaSelfApi.EventsId)> _
Public Class CassaSelfApi
    Implements ILogger


    ''' <summary>
    ''' These three constants are handed to the ComClass attribute as the COM class, interface and
    ''' events identifiers, and ClassId is also passed to the authorization check in the
    ''' constructor.
    ''' </summary>
    Public Const ClassId As String = "b654a2c9-8d57-4726-8b49-a758e0f48c11"
    Public Const InterfaceId As String = "e0e9aea4-0637-4624-8feb-f4581422eb4d"
    Public Const EventsId As String = "384045f9-03b2-4331-95a0-316ef8470b60"

#Region "Logger"

    Private _logger As Logger = Nothing

    Public ReadOnly Property Logger As Logger Implements ILogger.Logger
        Get
            Return _logger
        End Get
    End Property

    ''' <summary>
    ''' The logger is forwarded to an existing client here; a client created later gets it from the
    ''' ServerAddress setter instead.
    ''' </summary>
    Public Sub SetLogger(logger As Logger) Implements ILogger.SetLogger
        _logger = logger
        If client IsNot Nothing Then
            client.SetLogger(logger)
        End If
    End Sub

    ''' <summary>
    ''' All three overloads drop the message silently while no logger has been set.
    ''' </summary>
    Protected Sub Log(level As Logger.LogLevels, [class] As String, message As String)
        If Me._logger IsNot Nothing Then Me._logger.Log(level, [class], message)
    End Sub
    Protected Sub Log(level As Logger.LogLevels, [class] As String, message As String, exception As Exception)
        If Me._logger IsNot Nothing Then Me._logger.Log(level, [class], message, exception)
    End Sub
    Protected Sub Log(level As Logger.LogLevels, [class] As String, message As String, exceptionData As LogExceptionData)
        If Me._logger IsNot Nothing Then Me._logger.Log(level, [class], message, exceptionData)
    End Sub

#End Region

    Public Sub New()
        ' The authorization check keyed on ClassId is the only work done at construction; the
        ' client and context start empty.
        Advance.Authentication.PrireLia.IsAuthorized(ClassId)
    End Sub

    Private client As CassaSelfApiClient = Nothing
    ''' <summary>
    ''' ServerTest and Timeout live here rather than only on the client so that they survive when
    ''' ServerAddress replaces the client.
    ''' </summary>
    Private clientTest As Boolean = False
    Private clientTimeout As Integer = -1
    Private context As CassaSelfContext = Nothing

    Public Property ServerAddress As String
        Get
            ' Returns Nothing whenever the last assigned address was Nothing or failed validation,
            ' because the setter then discards the client.
            If client IsNot Nothing Then Return client.ServerUrl
            Return Nothing
        End Get
        Set(value As String)
            ' An invalid address clears the client, so later API calls fail with
            ' ClientNotInitialized instead of using the previous server.
            If value IsNot Nothing AndAlso UriHelper.IsValidHttpUri(value) Then
                If client Is Nothing OrElse client.ServerUrl <> value Then
                    client = New CassaSelfApiClient(value)
                    client.ServerTest = ServerTest
                    client.Timeout = Timeout
                    client.SetLogger(Logger)
                End If
            Else : client = Nothing
            End If
        End Set
    End Property

    Public Property ServerTest As Boolean
        Get
            Return clientTest
        End Get
        Set(value As Boolean)
            clientTest = value
            If client IsNot Nothing Then client.ServerTest = clientTest
        End Set
    End Property

    Public Property Timeout As Integer
        Get
            Return clientTimeout
        End Get
        Set(value As Integer)
            ' Any negative value collapses to -1, e.g. -5 is stored as -1, while 0 and positive
            ' values are stored as given.
            If value < 0 Then clientTimeout = -1 Else : clientTimeout = value
            If client IsNot Nothing Then client.Timeout = clientTimeout
        End Set
    End Property

#Region "Context Check"

    ''' <summary>
    ''' Checking for a non-Nothing context is enough because SetContext stores one only after all
    ''' its fields pass validation.
    ''' </summary>
    Public ReadOnly Property ContextIsValid As Boolean
        Get
            Return context IsNot Nothing
        End Get
    End Property

    Protected Class CassaSelfContext
        Public Property CodiceConcessione As Integer
        Public Property CodicePuntoVendita As Integer
        Public Property IdTag As Short
        Public Property IdClientFisico As String
    End Class

    Public Function SetContext(ByVal codiceConcessione As Integer, ByVal codicePuntoVendita As Integer, ByVal idTag As Short, ByVal idClientFisico As String) As Boolean
        ' Every numeric field must be at least 0 and idClientFisico non-empty; any failure clears
        ' the previous context, e.g. SetContext(10, 3, -1, "A") leaves no context and returns
        ' False.
        If codiceConcessione >= 0 AndAlso codicePuntoVendita >= 0 AndAlso idTag >= 0 AndAlso idClientFisico IsNot Nothing AndAlso idClientFisico <> "" Then
            context = New CassaSelfContext() With {
                .CodiceConcessione = codiceConcessione,
                .CodicePuntoVendita = codicePuntoVendita,
                .IdTag = idTag,
                .IdClientFisico = idClientFisico
            }
        Else
            context = Nothing
        End If
        Return ContextIsValid
    End Function

    ''' <summary>
    ''' The client is checked first, so when both client and context are missing the response
    ''' reports ClientNotInitialized; resp is replaced only on failure.
    ''' </summary>
    Protected Function CheckClientContext(ByRef resp As ApiResponse) As Boolean
        If client Is Nothing Then
            resp = New ApiResponse(ApiResponse.ApiStatus.ClientNotInitialized, "ServerAddress non valido")
            Return False
        ElseIf Not ContextIsValid Then
            resp = New ApiResponse(ApiResponse.ApiStatus.ContextNotInitialized, "Context delle chiamate non valido")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Zero is accepted; only negative zone ids are rejected.
    ''' </summary>
    Protected Function CheckZona(ByRef resp As ApiResponse, ByVal idZona As Integer) As Boolean
        If idZona < 0 Then
            resp = New ApiResponse(ApiResponse.ApiStatus.ContextDataError, "Id zona non valido: " & idZona)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The minimum is inclusive: with min = 1, an importo of 1 passes and 0 is rejected.
    ''' </summary>
    Protected Function CheckImporto(ByRef resp As ApiResponse, ByVal importo As Integer, ByVal min As Integer) As Boolean
        If importo < min Then
            resp = New ApiResponse(ApiResponse.ApiStatus.ContextDataError, "Importo non valido, non può essere inferiore a " & min)
            Return False
        End If
        Return True
    End Function

#End Region

#Region "Response Handler"

    ''' <summary>
    ''' Descrizione is written only when present, so zones without one have no Descrizione key in
    ''' the JSON.
    ''' </summary>
    Private Sub SetZona(jobj As JObj, zona As Zona)
        If jobj Is Nothing OrElse zona Is Nothing Then Return
        jobj("Id").Set(zona.Id)
        jobj("Numero").Set(zona.Numero)
        If zona.Descrizione IsNot Nothing Then jobj("Descrizione").Set(zona.Descrizione)
        jobj("NumeroCasse").Set(zona.NumeroCasse)
    End Sub

    Private Sub SetCassa(jobj As JObj, cassa As Cassa)
        If jobj Is Nothing OrElse cassa Is Nothing Then Return
        jobj("IdClientFisico").Set(cassa.IdClientFisico)
        jobj("IdTag").Set(cassa.IdTag)
        jobj("Ip").Set(cassa.Ip)
        jobj("Abilitata").Set(cassa.Abilitata)
        jobj("Occupata").Set(cassa.Occupata)
    End Sub

    ''' <summary>
    ''' Like SetZona, a missing Descrizione leaves the key out rather than writing an empty value.
    ''' </summary>
    Private Sub SetEsito(jobj As JObj, esito As Esito)
        If jobj Is Nothing OrElse esito Is Nothing Then Return
        jobj("Id").Set(esito.Id)
        If esito.Descrizione IsNot Nothing Then jobj("Descrizione").Set(esito.Descrizione)
    End Sub

    ''' <summary>
    ''' Any exception thrown by the body becomes an UnhandledException response carrying its
    ''' message, so callers of the API methods receive a response instead of an exception.
    ''' </summary>
    Protected Function HandleMethod(ByVal method As Func(Of ApiResponse)) As ApiResponse
        Dim resp As New ApiResponse()
        Try
            resp = method.Invoke()
        Catch ex As Exception
            resp = New ApiResponse(ApiResponse.ApiStatus.UnhandledException, ex.Message)
        Finally
            Try
                ' Frame 1 is the public API method that called HandleMethod, so the log entry is
                ' labelled with its name, e.g. "CassaSelfApi - ElencoZone".
                Dim methodName As String = New StackFrame(1).GetMethod().Name
                ' Successful responses log at Information and others at Error, with the serialized
                ' Data sent in the StackTrace slot of LogExceptionData.
                Log(If(resp.Ok, Logger.LogLevels.Information, Logger.LogLevels.Error), "CassaSelfApi - " & methodName, resp.Status.ToString & " - " & resp.StatusDescription, New LogExceptionData() With {.Source = "Data", .StackTrace = resp.Data.Serialize(True)})
            Catch ex As Exception
                ' If reading the caller name or logging fails, the entry is retried under the
                ' fixed name HandleMethod.
                Log(Logger.LogLevels.Error, "CassaSelfApi - " & "HandleMethod", resp.Status.ToString & " - " & resp.StatusDescription, New LogExceptionData() With {.Source = "Data", .StackTrace = resp.Data.Serialize(True)})
            End Try
        End Try
        Return resp
    End Function

#End Region

#Region "API"

    Public Function ElencoZone() As ApiResponse
        Return HandleMethod(Function()
                                Dim resp As New ApiResponse()
                                If Not CheckClientContext(resp) Then Return resp
                                ' Zones are requested with the concession and point-of-sale codes
                                ' from the context set by SetContext.
                                Dim getElenco As New GetElencoZone() With {.CodiceConcessione = context.CodiceConcessione, .CodicePuntoVendita = context.CodicePuntoVendita}
                                Dim apiCall As ApiCall(Of ApiBase, ElencoZone) = client.SendRequest(Of ElencoZone)(getElenco)
                                ' A Nothing result from SendRequest is reported as
                                ' RequestGenericError with no data.
                                If apiCall Is Nothing Then resp = New ApiResponse(ApiResponse.ApiStatus.RequestGenericError) : Return resp
                                resp = apiCall.ApiResponse
                                If apiCall.ResponseObj IsNot Nothing Then
                                    ' Each zone becomes one entry of Data keyed by its Id; without
                                    ' a parsed reply the client's response is returned as is.
                                    For Each zona In apiCall.ResponseObj.Zone
                                        SetZona(resp.Data(zona.Id), zona)
                                    Next
                                End If
                                Return resp
                            End Function)
    End Function

    Public Function ElencoCasseZona(idZona As Integer) As ApiResponse
        Return HandleMethod(Function()
                                Dim resp As New ApiResponse()
                                If Not CheckClientContext(resp) OrElse Not CheckZona(resp, idZona) Then Return resp
                                Dim getCasse As New GetElencoCasseZona() With {.CodiceConcessione = context.CodiceConcessione, .CodicePuntoVendita = context.CodicePuntoVendita, .IdZona = idZona}
                                Dim apiCall As ApiCall(Of ApiBase, ElencoCasseZona) = client.SendRequest(Of ElencoCasseZona)(getCasse)
                                If apiCall Is Nothing Then resp = New ApiResponse(ApiResponse.ApiStatus.RequestGenericError) : Return resp
                                resp = apiCall.ApiResponse
                                If apiCall.ResponseObj IsNot Nothing Then
                                    For Each cassa In apiCall.ResponseObj.Casse
                                        ' Registers are keyed by their Ip, not by IdTag or
                                        ' IdClientFisico.
                                        SetCassa(resp.Data(cassa.Ip), cassa)
                                    Next
                                End If
                                Return resp
                            End Function)
    End Function

    Public Function InizializzaCassaSelf(importo As Integer, Optional IdTag As Short = -1, Optional IdClientFisico As String = "") As ApiResponse
        Return HandleMethod(Function()
                                Dim resp As New ApiResponse()
                                If Not CheckClientContext(resp) OrElse Not CheckImporto(resp, importo, 1) Then Return resp
                                ' An IdTag of -1 or an empty IdClientFisico falls back to the
                                ' context values; because a Nothing string compares equal to "",
                                ' passing Nothing also uses the context's IdClientFisico.
                                Dim inizializza As New InizializzaCassaSelf() With {.CodiceConcessione = context.CodiceConcessione, .CodicePuntoVendita = context.CodicePuntoVendita,
                                    .IdTag = If(IdTag <> -1, IdTag, context.IdTag), .IdClientFisico = If(IdClientFisico <> "", IdClientFisico, context.IdClientFisico),
                                    .ImportoCassa = importo, .MaxImportoPerTicket = importo}
                                Dim apiCall As ApiCall(Of ApiBase, Esito) = client.SendRequest(Of Esito)(inizializza)
                                If apiCall Is Nothing Then resp = New ApiResponse(ApiResponse.ApiStatus.RequestGenericError) : Return resp
                                resp = apiCall.ApiResponse
                                If apiCall.ResponseObj IsNot Nothing Then
                                    SetEsito(resp.Data, apiCall.ResponseObj)
                                    ' A reply whose Id is not 1024 on an otherwise Ok response is
                                    ' turned into an Error status, e.g. Id 5 with no Descrizione
                                    ' gives "5 - "; the new response replaces the one whose Data
                                    ' was just filled.
                                    If apiCall.ResponseObj.Id <> 1024 AndAlso apiCall.ApiResponse.Ok Then resp = New ApiResponse(ApiResponse.ApiStatus.Error, apiCall.ResponseObj.Id & " - " & If(apiCall.ResponseObj.Descrizione IsNot Nothing, apiCall.ResponseObj.Descrizione, ""), apiCall.HttpRequest, apiCall.HttpResponse)
                                End If
                                Return resp
                            End Function)
    End Function

#End Region

End Class
End Namespace
