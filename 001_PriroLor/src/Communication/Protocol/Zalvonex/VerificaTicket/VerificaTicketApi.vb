' Looks up the details of a game ticket over HTTP and returns the outcome as an ApiResponse, with
' VerificaTicketApi exposed to COM. The public class validates the ticket, picks a request type
' from the ticket's first two letters and hands it to the internal VerificaTicketApiClient. The
' client keeps one server address per game type, builds a GET URL from the request, sends it and
' parses a 200 reply as XML. Failures along that path become ApiResponse statuses rather than
' exceptions, and HandleMethod logs each result through the logger shared by both classes. Option
' Compare Text makes string equality tests in this file compare as text, ignoring case.
Option Compare Text

Imports PriroLor.Communication.Net.Http
Imports PriroLor.Communication.Net.Http.Api

Imports PriroLor.IO.FileSystem.Logger
Imports PriroLor.Advance.Authentication

Imports PriroLor.Communication.Protocol.Zalvonex.VerificaTicket.Api

Imports System.Xml

Namespace Communication.Protocol.Zalvonex.VerificaTicket
    ''' <summary>
    ''' The three GUIDs given to ComClass match the ClassId, InterfaceId and EventsId constants
    ''' below; ClassId is also what the constructor passes to the authorization check.
    ''' </summary>
    <ComClass("436b7c04-3144-419c-931c-c78edeea2d10", "8eda2b41-a557-435c-9595-c0794f81355a", "46c70e01-8e58-4955-8b94-cfaf3bc66712")>
    Public Class VerificaTicketApi
        Implements PriroLor.IO.FileSystem.Logger.ILogger


        ' GUIDs
        Public Const ClassId As String = "436b7c04-3144-419c-931c-c78edeea2d10"
        Public Const InterfaceId As String = "8eda2b41-a557-435c-9595-c0794f81355a"
        Public Const EventsId As String = "46c70e01-8e58-4955-8b94-cfaf3bc66712"


        ' Logging
        Private _logger As Logger = Nothing
        Public ReadOnly Property [Logger] As Logger Implements PriroLor.IO.FileSystem.Logger.ILogger.Logger
            Get
                Return Me._logger
            End Get
        End Property

        ''' <summary>
        ''' Passes the same logger on to the client, so its HTTP layer logs to the same place as
        ''' this class.
        ''' </summary>
        Public Sub SetLogger(logger As Logger) Implements PriroLor.IO.FileSystem.Logger.ILogger.SetLogger
            Me._logger = logger

            If Not Me.client Is Nothing Then
                Me.client.SetLogger(logger)
            End If
        End Sub

        ''' <summary>
        ''' Each Log overload does nothing while no logger is set, so callers need no null check of
        ''' their own.
        ''' </summary>
        Protected Sub Log(level As Logger.LogLevels, [class] As String, message As String)
            If Not Me._logger Is Nothing Then
                Me._logger.Log(level, [class], message)
            End If
        End Sub
        Protected Sub Log(level As Logger.LogLevels, [class] As String, message As String, exception As Exception)
            If Not Me._logger Is Nothing Then
                Me._logger.Log(level, [class], message, exception)
            End If
        End Sub
        Protected Sub Log(level As Logger.LogLevels, [class] As String, message As String, exceptionData As LogExceptionData)
            If Not Me._logger Is Nothing Then
                Me._logger.Log(level, [class], message, exceptionData)
            End If
        End Sub


        ''' <summary>
        ''' The authorization check on ClassId runs before any client exists.
        ''' </summary>
        Public Sub New()
            PrireLia.IsAuthorized(VerificaTicketApi.ClassId)

            Me.client = New VerificaTicketApiClient

            ' Field initializers have already run, so Timeout is -1 and Logger is Nothing when
            ' copied here; later Timeout and SetLogger calls keep the client in step.
            Me.client.Timeout = Me.Timeout
            Me.client.SetLogger(Me.Logger)
        End Sub


        Private client As VerificaTicketApiClient
        ''' <summary>
        ''' -1 stands for "no timeout given" and for any negative input.
        ''' </summary>
        Private clientTimeout As Integer = -1

        ''' <summary>
        ''' The client ignores, without error, an address that is Nothing, is not a valid HTTP URI,
        ''' or belongs to a game type other than PSQF and PSV.
        ''' </summary>
        Public Property ServerAddress(type As GameType) As String
            Get
                Return Me.client.ServerAddress(type)
            End Get
            Set(value As String)
                Me.client.ServerAddress(type) = value
            End Set
        End Property

        Public Property Timeout As Integer
            Get
                Return Me.clientTimeout
            End Get
            Set(value As Integer)
                ' Negative values collapse to -1, e.g. -500 is stored as -1 while 3000 stays 3000;
                ' the value reaches the client at once, so the next request uses it.
                If value < 0 Then
                    Me.clientTimeout = -1
                Else
                    Me.clientTimeout = value
                End If

                If Not Me.client Is Nothing Then
                    Me.client.Timeout = Me.clientTimeout
                End If
            End Set
        End Property


        ''' <summary>
        ''' Returns False and fills resp with the failure when there is no client or the ticket is
        ''' shorter than two characters; on success resp is left as passed in.
        ''' </summary>
        Protected Function CheckClientTicket(ByRef resp As ApiResponse, ticket As String) As Boolean
            If Me.client Is Nothing Then
                resp = New ApiResponse(ApiResponse.ApiStatus.ClientNotInitialized, "ServerAddress non valido", Nothing, Nothing)

                Return False
            End If

            ' Two characters is the minimum because CheckType reads the first two to pick the game
            ' type.
            If ticket Is Nothing OrElse ticket.Length < 2 Then
                resp = New ApiResponse(ApiResponse.ApiStatus.ContextDataError, "Ticket non valido", Nothing, Nothing)

                Return False
            End If


            Return True
        End Function

        ''' <summary>
        ''' Maps the ticket prefix to a game type: "df123" gives "DF" and so PSQF, "EC..." gives
        ''' PSV. Short tickets or other prefixes return Nothing, which for an enum is its zero
        ''' value.
        ''' </summary>
        Protected Function CheckType(ticket As String) As GameType
            If ticket Is Nothing OrElse ticket.Length < 2 Then
                Return Nothing
            End If

            If ticket.Substring(0, 2).ToUpper = "DF" Then
                Return GameType.PSQF
            ElseIf ticket.Substring(0, 2).ToUpper = "EC" Then
                Return GameType.PSV
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Runs one API operation and logs its outcome: an exception from method becomes an
        ''' UnhandledException response instead of propagating, and the response sets the log level,
        ''' Information when Ok and Error otherwise.
        ''' </summary>
        Protected Function HandleMethod(method As Func(Of ApiResponse)) As ApiResponse
            Dim retApi As New ApiResponse

            Try
                retApi = method.Invoke()
            Catch ex As Exception
                retApi = New ApiResponse(ApiResponse.ApiStatus.UnhandledException, ex.Message, Nothing, Nothing)
            Finally
                Try
                    ' Frame 1 is the method that called HandleMethod, such as DettaglioTicket, so
                    ' the log entry carries the public operation's name.
                    Dim methodName As String = New StackFrame(1).GetMethod.Name

                    ' The response's Data is serialized into the StackTrace field of
                    ' LogExceptionData, so the payload appears in the entry.
                    Log(If(retApi.Ok, Logger.LogLevels.Information, Logger.LogLevels.Error), String.Format("VerificaTicketApi - {0}", methodName), String.Format("{0} - {1}", retApi.Status.ToString, retApi.StatusDescription), New LogExceptionData With {.Source = "Data", .StackTrace = retApi.Data.Serialize()})
                Catch ex As Exception
                    ' If naming the caller or writing the first entry throws, a second entry is
                    ' written at Error level under a fixed name.
                    Log(Logger.LogLevels.Error, "VerificaTicketApi - HandleMethod", String.Format("{0} - {1}", retApi.Status.ToString, retApi.StatusDescription), New LogExceptionData With {.Source = "Data", .StackTrace = retApi.Data.Serialize()})
                End Try
            End Try

            Return retApi
        End Function


        ''' <summary>
        ''' Validates the ticket, chooses GetTicketPSQF or GetTicketPSV from its prefix, sends it
        ''' through the client and returns the client's response, all wrapped by HandleMethod.
        ''' </summary>
        Public Function DettaglioTicket(ticket As String) As ApiResponse
            Return Me.HandleMethod(
                Function()
                    Dim retApi As New ApiResponse
                    ' When validation fails, retApi already holds the failure response and is
                    ' returned unchanged.
                    If Me.CheckClientTicket(retApi, ticket) Then

                        Dim req As ApiBase
                        Dim ticketType As GameType = Me.CheckType(ticket)

                        Select Case ticketType
                            Case GameType.PSQF
                                req = New GetTicketPSQF

                            Case GameType.PSV
                                req = New GetTicketPSV

                            ' Any prefix other than DF or EC ends here with a ContextDataError
                            ' naming the ticket, before anything is sent.
                            Case Else
                                Return New ApiResponse(ApiResponse.ApiStatus.ContextDataError, String.Format("Tipo gioco non riconosciuto: {0}", ticket), Nothing, Nothing)

                        End Select

                        req.Ticket = ticket


                        ' The request's GameType decides which stored server address the client
                        ' uses.
                        Dim apiCall As ApiCall(Of ApiBase, XmlDocument) = Me.client.SendRequest(req)
                        ' SendRequest returns Nothing only when the ApiCall wrapper cannot be
                        ' created; other failures arrive inside apiCall.ApiResponse.
                        If apiCall Is Nothing Then
                            retApi = New ApiResponse(ApiResponse.ApiStatus.RequestGenericError, "", Nothing, Nothing)
                        Else

                            retApi = apiCall.ApiResponse

                        End If
                    End If

                    Return retApi
                End Function
            )
        End Function


    End Class

    Friend Class VerificaTicketApiClient
        Implements IO.FileSystem.Logger.ILogger

        Private clientTimeout As Integer

        Private httpClient As Net.Http.HttpClient
        Private serverAddresses As Dictionary(Of GameType, String)


        ''' <summary>
        ''' The logger lives on the HttpClient, not on this class.
        ''' </summary>
        Public ReadOnly Property [Logger] As Logger Implements IO.FileSystem.Logger.ILogger.Logger
            Get
                Return Me.httpClient.Logger
            End Get
        End Property


        Public Sub SetLogger(logger As Logger) Implements IO.FileSystem.Logger.ILogger.SetLogger
            Me.httpClient.SetLogger(logger)
        End Sub


        Public Sub New()
            Me.httpClient = New Net.Http.HttpClient()

            ' Every GameType value is seeded with Nothing, so a lookup by any defined game type
            ' finds a key and an unset address reads as Nothing instead of throwing.
            Me.serverAddresses = New Dictionary(Of GameType, String)

            For Each el As GameType In [Enum].GetValues(GetType(GameType))
                Me.serverAddresses.Add(el, Nothing)
            Next

        End Sub


        Default Public Property ServerAddress(type As GameType) As String
            Get
                ' Only PSQF and PSV can hold addresses; other game types read as Nothing even
                ' though they have a key.
                If Not {GameType.PSQF, GameType.PSV}.Contains(type) Then
                    Return Nothing
                End If

                Return Me.serverAddresses(type)
            End Get
            Set(value As String)
                ' A rejected value is dropped silently, leaving the previous address in place.
                If {GameType.PSQF, GameType.PSV}.Contains(type) AndAlso Not value Is Nothing AndAlso Net.UriHelper.IsValidHttpUri(value) = True Then
                    Me.serverAddresses(type) = value
                End If
            End Set
        End Property

        Public Property Timeout As Integer
            Get
                Return Me.clientTimeout
            End Get
            Set(value As Integer)
                If value < 0 Then
                    Me.clientTimeout = -1
                    Return
                End If

                Me.clientTimeout = value
            End Set
        End Property


        ''' <summary>
        ''' Each stage that can fail records its own ApiStatus in apiCall.ApiResponse and returns
        ''' early, so the status shows where the call stopped.
        ''' </summary>
        Public Function SendRequest(request As Api.ApiBase) As ApiCall(Of Api.ApiBase, XmlDocument)
            Dim apiCall As ApiCall(Of Api.ApiBase, XmlDocument)


            Try
                ' The wrapper is built before the request is checked, so even a Nothing request
                ' gets an ApiCall carrying RequestMissingError.
                apiCall = New ApiCall(Of Api.ApiBase, XmlDocument)(request)

                If apiCall Is Nothing Then
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try


            Try
                If request Is Nothing Then
                    apiCall.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.RequestMissingError, "", Nothing, Nothing)

                    Return apiCall
                End If


                ' An address never set, or rejected by the ServerAddress setter, is still Nothing
                ' and stops the call here.
                If Me.serverAddresses(request.GameType) Is Nothing Then
                    apiCall.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.RequestCreatingError, "", Nothing, Nothing)

                    Return apiCall
                End If


                Dim uh = New Net.UriHelper(Me.serverAddresses(request.GameType))
                ' The request object's data becomes the query string of its game type's address.
                uh.SetQueryObject(request)

                If uh.UriString Is Nothing OrElse uh.UriString = "" Then
                    apiCall.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.RequestUrlFormatError, Me.serverAddresses(request.GameType), Nothing, Nothing)

                    Return apiCall
                End If


                Dim httpReq As Net.Http.HttpRequest = Nothing
                Try
                    httpReq = Me.httpClient.CreateHttpRequest(uh.UriString, True)

                    httpReq.Method = "GET"
                    ' Uses the timeout as clamped by the Timeout setter.
                    httpReq.Timeout = Me.Timeout
                    httpReq.UseDefaultCache = False

                    apiCall.HttpRequest = httpReq
                Catch ex As Exception
                    ' httpReq can still be Nothing here if CreateHttpRequest itself threw.
                    apiCall.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.ResponseCreatingError, ex.Message, httpReq, Nothing)

                    Return apiCall
                End Try

                Dim httpRes As Net.Http.HttpResponse = Nothing
                Try
                    httpRes = Me.httpClient.Request(httpReq, True)
                Catch ex As Exception
                    apiCall.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.RequestPerformingError, ex.Message, httpReq, Nothing)

                    Return apiCall
                End Try


                ' A Nothing response without an exception is reported separately, with the URL as
                ' description.
                If httpRes Is Nothing Then
                    apiCall.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.ResponseMissingError, httpReq.Url, httpReq, Nothing)

                    Return apiCall
                End If

                apiCall.HttpResponse = httpRes

                ' Only 200 counts as success; any other code is cast straight to ApiStatus, e.g. a
                ' 404 becomes status value 404 with a description starting "404 - ".
                Select Case httpRes.StatusCode
                    Case System.Net.HttpStatusCode.OK
                        Dim xmlDocument As XmlDocument = Nothing
                        Try
                            xmlDocument = New XmlDocument
                            ' Clearing XmlResolver keeps LoadXml from fetching external DTDs or
                            ' entities named in the reply.
                            xmlDocument.XmlResolver = Nothing
                            xmlDocument.LoadXml(httpRes.ContentString)

                            If xmlDocument Is Nothing Then
                                Throw New Exception("xmlDocument is Nothing")
                            End If
                        Catch ex As Exception
                            ' Malformed XML in a 200 reply yields ResponseDeserializationError
                            ' with the parser message after a "FaultParseXMLError - " prefix.
                            apiCall.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.ResponseDeserializationError, String.Format("FaultParseXMLError - {0}", ex.Message), httpReq, httpRes)

                            Return apiCall
                        End Try

                        apiCall.ResponseObj = xmlDocument
                        ' On success the description is the request URL and the parsed document
                        ' sits in ResponseObj.
                        apiCall.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.Ok, httpReq.Url, httpReq, httpRes)


                        ' The raw reply text is also kept under the "RawXml" data key, which
                        ' HandleMethod serializes into the log.
                        apiCall.ApiResponse.Data("RawXml").Set(httpRes.ContentString)


                        Return apiCall
                    Case Else
                        apiCall.ApiResponse = New ApiResponse(CType(httpRes.StatusCode, ApiResponse.ApiStatus), CStr(CInt(httpRes.StatusCode)) & " - " & httpRes.StatusDescription, httpReq, httpRes)

                        Return apiCall
                End Select

            Catch ex As Exception
                ' Anything unexpected elsewhere becomes RequestGenericError with no request or
                ' response attached.
                apiCall.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.RequestGenericError, ex.Message, Nothing, Nothing)
            End Try

            Return apiCall
        End Function


    End Class
End Namespace
