' Sends JSON POST requests to a wallet web API and wraps each outcome in an ApiCall that carries a
' status rather than an exception; only an unexpected failure outside the inner handlers returns
' Nothing. The base Uri is fixed at construction and combined with each request's relative Path.
' The request object is serialized with shared date settings, and the HTTP exchange is handed to
' an HttpClient that also owns the logger. Responses are split by status code. A 200 deserializes
' the body into the caller's type T. A 500 reads an XML fault and copies its reason, type, code
' and description into the ApiResponse data. Any other code is reported by its number and
' description. Timeout is read again for each request, so a change affects later calls only.
Imports PriroLor.Communication.Net.Http.Api
Imports PriroLor.IO.FileSystem.Logger
Imports PriroLor.Communication.Net.Http
Imports PriroLor.Communication.Protocol.Zalvonex.WalletWebApi.Json
Imports System.Net
Imports System.Xml
Imports Newtonsoft.Json

Namespace Communication.Protocol.Zalvonex.WalletWebApi
Friend Class WalletWebApiClient
    Implements ILogger

    '################################################################################################################################
    '###    Fields
    '################################################################################################################################

    Private baseUri As Uri
    ''' <summary>
    ''' Copied into each HttpRequest.Timeout. It stays 0 until Timeout is set, and the setter stores
    ''' any negative value as -1.
    ''' </summary>
    Private clientTimeout As Integer
    ''' <summary>
    ''' Created once in the constructor and reused by every SendRequest. It also holds the logger
    ''' exposed through Logger and SetLogger.
    ''' </summary>
    Private apiHttpClient As HttpClient
    ''' <summary>
    ''' Used both to serialize requests and to deserialize OK responses. The fault path below
    ''' converts JSON without these settings.
    ''' </summary>
    Private jsonSetting As JsonSerializerSettings

    '################################################################################################################################
    '###    Logging
    '################################################################################################################################

    ''' <summary>
    ''' client log
    ''' </summary>
    Public ReadOnly Property Logger As Logger Implements ILogger.Logger
        Get
            ' Logging belongs to the inner HttpClient, so this returns whatever logger was last
            ' handed to it through SetLogger.
            Return Me.apiHttpClient.Logger
        End Get
    End Property

    Public Sub SetLogger(ByVal logger As Logger) Implements ILogger.SetLogger
        Me.apiHttpClient.SetLogger(logger)
    End Sub

    '################################################################################################################################
    '###    Constructors
    '################################################################################################################################

    Public Sub New(ByVal baseUrl As String)
        ' The Uri constructor throws for a null or malformed string, so an invalid base URL fails
        ' here rather than later in SendRequest.
        Me.New(New Uri(baseUrl))
    End Sub

    Public Sub New(ByVal baseUri As Uri)
        Me.baseUri = baseUri
        Me.apiHttpClient = New HttpClient
        'the jsonSetting
        Me.jsonSetting = New JsonSerializerSettings()
        ' Dates are written and read as milliseconds since the Unix epoch inside \/Date(...)\/.
        ' RoundtripKind keeps each DateTime's Kind (Utc, Local or Unspecified) instead of
        ' converting it.
        Me.jsonSetting.DateFormatHandling = DateFormatHandling.MicrosoftDateFormat
        Me.jsonSetting.DateTimeZoneHandling = DateTimeZoneHandling.RoundtripKind
    End Sub

    '################################################################################################################################
    '###    Properties
    '################################################################################################################################

    ''' <summary>
    ''' baseUrl
    ''' </summary>
    Public ReadOnly Property BaseUrl As String
        Get
            ' Appears in the URL format error message. Uri.ToString gives the canonical unescaped
            ' form, which can differ from the string given to the constructor.
            Return baseUri.ToString()
        End Get
    End Property

    ''' <summary>
    ''' timeout
    ''' </summary>
    Public Property Timeout As Integer
        Get
            Return clientTimeout
        End Get
        Set(ByVal value As Integer)
            ' All negative values collapse to -1; for example, setting -500 stores -1. Zero and
            ' positive values are kept as given.
            If value < 0 Then
                clientTimeout = -1
            Else
                clientTimeout = value
            End If
        End Set
    End Property

    '################################################################################################################################
    '###    SendRequest
    '################################################################################################################################

    ''' <summary>
    ''' Sends an Http request to the Wallet
    ''' </summary>
    ''' <param name="request">contains the parameters</param>
    ''' <returns>ApiCall(TRequest,TResponse)</returns>
    Public Function SendRequest(Of T As Class)(ByVal request As Json.Request) As ApiCall(Of Json.Request, T)
        ' The outer handler returns Nothing only for exceptions raised outside the inner handler,
        ' such as from the ApiCall constructor. Callers must therefore check for Nothing as well
        ' as for the ApiResponse status.
        Try
            'Create full uri from the relative path of the request
            'Add json param in request string
            'Send to Zalvonex the request with request as string and return response as string
            'Return the ApiCall with request and response classes

            Dim result As New ApiCall(Of Json.Request, T)(request)
            If (result Is Nothing) Then
                Return Nothing
            End If

            'create request
            Try
                'check if request is nothing
                If request Is Nothing Then
                    ' A missing request stops before any URL or HTTP work, so neither HttpRequest
                    ' nor HttpResponse is attached.
                    result.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.RequestMissingError, String.Empty, Nothing, Nothing)
                    Return result
                End If
                'create final url by the concatenation of the baseUrl with the path declared in the request class
                Dim finalUri As Uri = Nothing
                If Uri.TryCreate(baseUri, request.Path, finalUri) = False OrElse finalUri Is Nothing Then
                    result.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.RequestUrlFormatError, $"{BaseUrl} - {request.Path}", Nothing, Nothing)
                    Return result
                End If
                'create http request
                Dim httpReq As HttpRequest = Nothing
                Try
                    ' Any failure while creating or filling the request, including serializing the
                    ' request object, is reported as RequestSerializationError. If creation itself
                    ' failed, httpReq is still Nothing in that response.
                    httpReq = Me.apiHttpClient.CreateHttpRequest(finalUri.ToString(), True)
                    httpReq.Method = "POST"
                    httpReq.Timeout = Me.Timeout
                    httpReq.ContentType = "application/json"
                    httpReq.UseDefaultCache = False
                    ' The whole request object, serialized with the shared date settings, becomes
                    ' the POST body.
                    httpReq.ContentString = JsonConvert.SerializeObject(request, jsonSetting)
                    result.HttpRequest = httpReq
                Catch ex As Exception
                    result.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.RequestSerializationError, ex.Message, httpReq, Nothing)
                    Return result
                End Try
                'perform request
                Dim httpResp As HttpResponse = Nothing
                Try
                    ' Transport exceptions become RequestPerformingError, with the request
                    ' attached but no response.
                    httpResp = Me.apiHttpClient.Request(httpReq, True)
                Catch ex As Exception
                    result.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.RequestPerformingError, ex.Message, httpReq, Nothing)
                    Return result
                End Try
                'check if response is nothing
                If httpResp Is Nothing Then
                    ' The message carries the request URL so the failing endpoint can be
                    ' identified.
                    result.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.ResponseMissingError, httpReq.Url, httpReq, Nothing)
                    Return result
                End If
                'set http response
                result.HttpResponse = httpResp
                'analyze the status of the response
                Select Case httpResp.StatusCode
                    Case HttpStatusCode.OK
                        Try
                            ' The body is deserialized into the caller's T. A body that yields
                            ' Nothing, such as the JSON literal null, is turned into an exception,
                            ' so it ends as ResponseDeserializationError rather than Ok.
                            Dim jsonResponse As T = JsonConvert.DeserializeObject(Of T)(httpResp.ContentString, jsonSetting)
                            If jsonResponse Is Nothing Then
                                Throw New Exception("jsonResponse is Nothing")
                            End If
                            'OK
                            result.ResponseObj = jsonResponse
                            result.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.Ok, httpReq.Url, httpReq, httpResp)
                        Catch ex As Exception
                            result.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.ResponseDeserializationError, ex.Message, httpReq, httpResp)
                        End Try
                        Exit Select
                    ' A 500 is handled in three stages: parse XML, convert to JSON, map to
                    ' XmlRoot. Each stage has its own message prefix, so a
                    ' ResponseDeserializationError shows which stage failed.
                    Case HttpStatusCode.InternalServerError
                        Dim xmlDoc As XmlDocument = Nothing
                        Try
                            xmlDoc = New XmlDocument
                            ' Clearing XmlResolver stops the parser from fetching external DTDs or
                            ' entities referenced by the fault body.
                            xmlDoc.XmlResolver = Nothing
                            xmlDoc.LoadXml(httpResp.ContentString)
                            If xmlDoc Is Nothing Then
                                Throw New Exception("xmlDocument is Nothing")
                            End If
                        Catch ex As Exception
                            result.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.ResponseDeserializationError, $"FaultParseXMLError - {ex.Message}", httpReq, httpResp)
                            Return result
                        End Try
                        Dim jsonString As String = Nothing
                        Try
                            ' SerializeXmlNode turns the XML into JSON whose property names are
                            ' the element names, with attributes prefixed by @. That naming is
                            ' what lets XmlRoot map the fault elements.
                            jsonString = JsonConvert.SerializeXmlNode(xmlDoc)
                            If jsonString Is Nothing Then
                                Throw New Exception("jsonString is Nothing")
                            End If
                        Catch ex As Exception
                            result.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.ResponseDeserializationError, $"FaultSerializeXMLNodeError - {ex.Message}", httpReq, httpResp)
                            Return result
                        End Try
                        Try
                            ' A root without a Fault element is treated the same as an unreadable
                            ' one and reported as FaultDeserializationError.
                            Dim jsonFaultRoot As XmlRoot = JsonConvert.DeserializeObject(Of XmlRoot)(jsonString)
                            If jsonFaultRoot Is Nothing Then
                                Throw New Exception("jsonFaultRoot is Nothing")
                            End If
                            If jsonFaultRoot.Fault Is Nothing Then
                                Throw New Exception("jsonFault is Nothing")
                            End If
                            With jsonFaultRoot.Fault
                                ' The HTTP code is cast straight into ApiStatus, so the status
                                ' carries the numeric value 500 and the message is the server's
                                ' status text. This ApiResponse is built before the Data entries,
                                ' so a failure while setting them replaces it with
                                ' FaultDeserializationError.
                                result.ApiResponse = New ApiResponse(CType(httpResp.StatusCode, ApiResponse.ApiStatus), httpResp.StatusDescription, httpReq, httpResp)
                                ' Each Data entry is set only when its source is present, so
                                ' callers must expect any subset of FaultReason, FaultType,
                                ' FaultCode and FaultDescription.
                                If .Reason IsNot Nothing AndAlso .Reason.Text IsNot Nothing Then
                                    result.ApiResponse.Data("FaultReason").Set(.Reason.Text)
                                End If
                                If .Detail IsNot Nothing Then
                                    If .Detail.FaultType IsNot Nothing Then
                                        result.ApiResponse.Data("FaultType").Set(.Detail.FaultType)
                                    End If
                                    If .Detail.Fault IsNot Nothing Then
                                        If .Detail.Fault.ErrorCode IsNot Nothing Then
                                            result.ApiResponse.Data("FaultCode").Set(.Detail.Fault.ErrorCode)
                                        End If
                                        If .Detail.Fault.ErrorDescription IsNot Nothing Then
                                            result.ApiResponse.Data("FaultDescription").Set(.Detail.Fault.ErrorDescription)
                                        End If
                                    End If
                                End If
                            End With
                        Catch ex As Exception
                            result.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.ResponseDeserializationError, $"FaultDeserializationError - {ex.Message}", httpReq, httpResp)
                        End Try
                        Exit Select
                    Case Else
                        ' Other codes, such as redirects or 4xx, are cast into ApiStatus the same
                        ' way and the body is not read. The message joins number and text, for
                        ' example "404 - Not Found".
                        result.ApiResponse = New ApiResponse(CType(httpResp.StatusCode, ApiResponse.ApiStatus), $"{CInt(httpResp.StatusCode)} - {httpResp.StatusDescription}", httpReq, httpResp)
                        Exit Select
                End Select
            Catch ex As Exception
                ' Unexpected errors from the steps above end here. This ApiResponse attaches no
                ' request or response, although result.HttpRequest and result.HttpResponse may
                ' already have been set.
                result.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.RequestGenericError, ex.Message, Nothing, Nothing)
            End Try
            Return result
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
End Namespace
