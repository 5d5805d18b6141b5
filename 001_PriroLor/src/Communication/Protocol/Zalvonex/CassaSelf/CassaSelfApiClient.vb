' Builds a GET request from an API request object and sends it through the wrapped HttpClient. The
' XML reply is turned into an object of the caller's chosen type and packed in an ApiCall with the
' request, the response and an ApiResponse status. Each failing stage sets its own status, so
' callers read aCall.ApiResponse instead of catching exceptions. The single UriHelper is shared
' state: every SendRequest overwrites its path and query before reading UriString. A 200 reply
' that does not parse as the expected type is parsed again as an Errore document. Option Compare
' Text makes string comparisons here case-insensitive.
Option Compare Text

Imports System.Net
Imports System.Security
Imports PriroLor.Communication.Net.Http
Imports PriroLor.Communication.Net.Http.Api
Imports PriroLor.Communication.Protocol.Zalvonex.CassaSelf.Xml
Imports PriroLor.IO.FileSystem.Logger
Imports PriroLor.Utils

Namespace Communication.Protocol.Zalvonex.CassaSelf

    Friend Class CassaSelfApiClient
        Implements IO.FileSystem.Logger.ILogger


        ''' <summary>
        ''' Keeps the scheme and host given to the constructor; path and query are replaced on every
        ''' SendRequest.
        ''' </summary>
        Private uri As PriroLor.Communication.Net.UriHelper
        ''' <summary>
        ''' Stays 0 until Timeout is set, and is copied into each HttpRequest created by
        ''' SendRequest.
        ''' </summary>
        Private clientTimeout As Integer
        Private httpClient As Communication.Net.Http.HttpClient
        ''' <summary>
        ''' Logging lives entirely in the inner HttpClient; both the getter and SetLogger just
        ''' forward to it.
        ''' </summary>
        Public ReadOnly Property Logger As IO.FileSystem.Logger.Logger Implements IO.FileSystem.Logger.ILogger.Logger
            Get
                Return httpClient.Logger
            End Get
        End Property
        Public Sub SetLogger(logger As IO.FileSystem.Logger.Logger) Implements IO.FileSystem.Logger.ILogger.SetLogger
            httpClient.SetLogger(logger)
        End Sub


        Public Sub New(ByVal serverUrl As String)
            uri = New PriroLor.Communication.Net.UriHelper(serverUrl)
            httpClient = New Communication.Net.Http.HttpClient()
        End Sub

        ''' <summary>
        ''' Only scheme and host, without any request path; it is used to build the URL-format error
        ''' message.
        ''' </summary>
        Public ReadOnly Property ServerUrl As String
            Get
                Return uri.SchemeHost
            End Get
        End Property

        Private _ServerTest As Boolean

        ''' <summary>
        ''' Copied onto request.OnTest at the start of each send, so a change affects only later
        ''' calls.
        ''' </summary>
        Public Property ServerTest As Boolean
            Get
                Return _ServerTest
            End Get
            Set(value As Boolean)
                _ServerTest = value
            End Set
        End Property

        Public Property Timeout As Integer
            Get
                Return Me.clientTimeout
            End Get
            Set(value As Integer)
                ' Every negative value is stored as -1, so setting -30 reads back -1; 0 and
                ' positive values are kept as given.
                If value < 0 Then
                    Me.clientTimeout = -1
                Else
                    Me.clientTimeout = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns Nothing only when constructing the ApiCall throws. Otherwise it returns the call
        ''' with ApiResponse set, and ResponseObj is filled only on the Ok path. T is the XML root
        ''' type expected in a 200 reply.
        ''' </summary>
        Public Function SendRequest(Of T As Class)(ByVal request As Api.ApiBase) As ApiCall(Of Api.ApiBase, T)
            Dim aCall As ApiCall(Of Api.ApiBase, T) = Nothing
            Try
                aCall = New ApiCall(Of Api.ApiBase, T)(request)
                If aCall Is Nothing Then Exit Function
            Catch ex As Exception
                Return Nothing
            End Try

            Try
                ' A missing request still yields a call, carrying RequestMissingError and no HTTP
                ' objects.
                If request Is Nothing Then
                    aCall.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.RequestMissingError, String.Empty, Nothing, Nothing)
                    Return aCall
                End If
                ' OnTest is assigned before SetQueryObject reads the request, so the query is
                ' built after it is updated.
                request.OnTest = ServerTest
                uri.Path = request.Path
                uri.SetQueryObject(request)


                ' An empty URL is reported with a message of the form "ServerUrl - Path".
                If uri.UriString Is Nothing OrElse uri.UriString = "" Then
                    aCall.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.RequestUrlFormatError, Me.ServerUrl & " - " & request.Path, Nothing, Nothing)
                    Return aCall
                End If

                Dim aRequest As HttpRequest = Nothing

                Try
                    ' If creation throws, aRequest can still be Nothing and is passed to
                    ' ApiResponse as it is; caching is turned off for every call.
                    aRequest = httpClient.CreateHttpRequest(uri.UriString, True)
                    aRequest.Method = "GET"
                    aRequest.Timeout = Me.Timeout
                    aRequest.UseDefaultCache = False
                    aCall.HttpRequest = aRequest
                Catch ex As Exception
                    aCall.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.ResponseCreatingError, ex.Message, aRequest, Nothing)
                    Return aCall
                End Try

                Dim aResponse As HttpResponse = Nothing
                Try
                    ' Any exception while sending becomes RequestPerformingError, carrying the
                    ' request but no response.
                    aResponse = httpClient.Request(aRequest, True)
                Catch ex As Exception
                    aCall.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.RequestPerformingError, ex.Message, aRequest, Nothing)
                    Return aCall
                End Try

                If aResponse Is Nothing Then
                    aCall.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.ResponseMissingError, aRequest.Url, aRequest, Nothing)
                    Return aCall
                End If
                aCall.HttpResponse = aResponse

                ' Only a 200 body is parsed. Any other code is cast straight to ApiStatus, so 404
                ' becomes the ApiStatus with value 404, and the message starts with the code and
                ' the status description.
                Select Case aResponse.StatusCode
                    Case System.Net.HttpStatusCode.OK
                        Try
                            Dim res As T = Nothing
                            Using sXml As New System.IO.MemoryStream(aResponse.ContentBytes)
                                Dim xmlSerializer As New System.Xml.Serialization.XmlSerializer(GetType(T))
                                res = TryCast(xmlSerializer.Deserialize(sXml), T)
                                ' A null result is forced into the catch below, so it takes the
                                ' same path as a parse failure.
                                If res Is Nothing Then Throw New Exception("xmlResponse is Nothing")
                            End Using


                            aCall.ResponseObj = res
                            aCall.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.Ok, aRequest.Url, aRequest, aResponse)
                            Return aCall

                        Catch ex As Exception
                            ' This status is provisional: execution continues into the Errore
                            ' attempt, which replaces it on success.
                            aCall.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.ResponseDeserializationError, ex.Message, aRequest, aResponse)
                        End Try

                        Try
                            Dim eres As Xml.Errore = Nothing
                            Using sXml As New System.IO.MemoryStream(aResponse.ContentBytes)
                                Dim eXmlSerializer As New System.Xml.Serialization.XmlSerializer(GetType(Xml.Errore))
                                eres = TryCast(eXmlSerializer.Deserialize(sXml), Xml.Errore)
                                If eres Is Nothing Then Throw New Exception("xmlErrore is Nothing")
                            End Using


                            ' The message is "Id - Descrizione"; for Id 7 with no description it
                            ' is "7 - ", and only Id is stored in Data.
                            aCall.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.Error, eres.Id & " - " & If(eres.Descrizione IsNot Nothing, eres.Descrizione, ""), aRequest, aResponse)
                            aCall.ApiResponse.Data("Id").Set(eres.Id)
                            If eres.Descrizione IsNot Nothing Then
                                aCall.ApiResponse.Data("Descrizione").Set(eres.Descrizione)
                            End If
                            Return aCall

                        Catch ex As Exception
                            ' Both parses failed, so control leaves the Select and reaches the
                            ' final Return with this status.
                            aCall.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.ResponseDeserializationError, "xmlErroreDeserialization - " & ex.Message, aRequest, aResponse)
                        End Try


                    Case Else
                        aCall.ApiResponse = New ApiResponse(CType(aResponse.StatusCode, ApiResponse.ApiStatus), aResponse.StatusCode & " - " & aResponse.StatusDescription, aRequest, aResponse)
                        Return aCall
                End Select

            Catch ex As Exception
                ' Unexpected failures record no request or response here, though aCall keeps
                ' whatever HttpRequest and HttpResponse were already set.
                aCall.ApiResponse = New ApiResponse(ApiResponse.ApiStatus.RequestGenericError, ex.Message, Nothing, Nothing)
            End Try

            Return aCall
        End Function
    End Class
End Namespace
