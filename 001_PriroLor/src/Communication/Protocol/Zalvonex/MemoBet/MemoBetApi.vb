' Fetches memo-bet data over HTTP and flattens it into a JObj of named keys for COM callers.
' SendRequest issues a GET, and on a 200 response it passes the body to ParseInfoMemoBet. That
' method deserializes a JSON array of jsonMemobet and hands the first element to
' SetMemoBetDetails, which writes the error, cart, system-group, platform and outcome keys.
' HandleMethod is a separate wrapper for subclasses: it runs a delegate that returns an
' ApiResponse, turns any exception into an UnhandledException response and logs the result. The
' logger given to SetLogger is used by the Log helpers and passed to each HttpClient that
' SendRequest creates, while Option Compare Text makes string comparisons in this file
' case-insensitive.
Option Compare Text

Imports PriroLor.Util.Json
Imports PriroLor.Communication.Protocol.Zalvonex.MemoBet.Json
Imports PriroLor.Communication.Net.Http
Imports PriroLor.Communication.Net.Http.Api
Imports PriroLor.IO.FileSystem.Logger

Imports PriroLor.Advance.Authentication

Namespace Communication.Protocol.Zalvonex.MemoBet

    ''' <summary>
    ''' ComClass exposes the public members to COM under the three GUID constants below, so changing
    ''' those constants breaks existing COM registrations.
    ''' </summary>
    <ComClass(MemoBetApi.ClassId, MemoBetApi.InterfaceId, MemoBetApi.EventsId)>
    Public Class MemoBetApi
        Implements ILogger


        ' Unique Id for the Com Object
        Public Const ClassId As String = "2984ba8f-e943-45e1-bcc0-3d66da6f2990"

        ' Unique Id for the Com Interface
        Public Const InterfaceId As String = "03a357cc-abb5-43de-9683-9de694592c55"

        ' Unique Id for the Events Interface
        Public Const EventsId As String = "49bbfe17-5043-41a0-ba22-af9bcabd5bd0"

        ' Logger
        Private _logger As Logger = Nothing
        Public ReadOnly Property Logger() As Logger Implements ILogger.Logger
            Get
                Return _logger
            End Get
        End Property
        ''' <summary>
        ''' The logger can be replaced at any time, and Nothing turns logging off because each Log
        ''' overload checks for it before writing.
        ''' </summary>
        Public Sub SetLogger(logger As Logger) Implements ILogger.SetLogger
            _logger = logger
        End Sub

        ''' <summary>Logger Methods. *** DO NOT CHANGE IMPLEMENTATION ***</summary>
        Protected Sub Log(level As Logger.LogLevels, [class] As String, message As String)
            If _logger IsNot Nothing Then _logger.Log(level, [class], message)
        End Sub

        ''' <summary>Logger Methods. *** DO NOT CHANGE IMPLEMENTATION ***</summary>
        Protected Sub Log(level As Logger.LogLevels, [class] As String, message As String, exception As System.Exception)
            If _logger IsNot Nothing Then _logger.Log(level, [class], message, exception)
        End Sub

        ''' <summary>Logger Methods. *** DO NOT CHANGE IMPLEMENTATION ***</summary>
        Protected Sub Log(level As Logger.LogLevels, [class] As String, message As String, exceptionData As LogExceptionData)
            If _logger IsNot Nothing Then _logger.Log(level, [class], message, exceptionData)
        End Sub

        'additional variables
        Dim clientTimeout As Integer
        Dim httpClient As HttpClient


        'public functions


#Region "Constructor"

        Public Sub New()
            ' Every instance calls PrireLia.IsAuthorized with this class's ClassId when it is
            ' constructed, before any other member can run.
            PrireLia.IsAuthorized(ClassId)
        End Sub
#End Region


        ''' <summary>
        ''' set MemoBetDetails
        ''' </summary>
        ''' <param name="jobj">The reference to oject</param>
        ''' <param name="memoBet">json MemoBet data</param>
        ''' <remarks></remarks>
        Private Sub SetMemoBetDetails(jobj As JObj, memoBet As jsonMemobet)

            ' The same counter serves as the running key index, first for the system groups and
            ' then for the outcomes.
            Dim i As Integer

            ' If either argument is Nothing, the method returns without touching jobj.
            If jobj IsNot Nothing AndAlso memoBet IsNot Nothing Then
                'return error description
                If memoBet.mbError IsNot Nothing Then
                    jobj("errorCode").Set(memoBet.mbError.mbErrorCode)
                    jobj("errorDescription").Set(memoBet.mbError.mbErrorDescription)
                Else
                    ' When the response has no error object, errorCode is set to 0, so callers
                    ' read the same key in both cases.
                    jobj("errorCode").Set(0)
                    jobj("errorDescription").Set("")

                End If

                If memoBet.Cart IsNot Nothing Then
                    ' Cart fields are copied one-to-one under keys with a "cart" prefix. When Cart
                    ' is Nothing, no cart, group or platform keys are written at all.
                    jobj("cartMemoBetCode").Set(memoBet.Cart.mbCode)
                    jobj("cartParentCode").Set(memoBet.Cart.ParentCode)
                    jobj("cartIsSystem").Set(memoBet.Cart.IsSystem)
                    jobj("cartExpiresOn").Set(memoBet.Cart.ExpiresOn)
                    jobj("cartAmount").Set(memoBet.Cart.Amount)
                    jobj("cartBonus").Set(memoBet.Cart.Bonus)
                    jobj("cartWinning").Set(memoBet.Cart.Winning)
                    jobj("cartWinningBonus").Set(memoBet.Cart.WinningBonus)
                    jobj("cartNote").Set(memoBet.Cart.note)

                    ' Groups are read only for system carts that list them, under keys "0", "1", ... in list
                    ' order; two groups give SystemInfoGroups("0") and SystemInfoGroups("1").
                    If memoBet.Cart.IsSystem AndAlso memoBet.Cart.SystemInfo IsNot Nothing AndAlso memoBet.Cart.SystemInfo.Groups IsNot Nothing Then
                        i = 0
                        For Each oGroup As Group In memoBet.Cart.SystemInfo.Groups
                            jobj("SystemInfoGroups")(CStr(i))("rows").Set(oGroup.Rows)
                            jobj("SystemInfoGroups")(CStr(i))("amount").Set(oGroup.Amount)
                            i = i + 1
                        Next
                    End If

                    ' Platform keys are written only when the cart carries PlatformInfo, so
                    ' callers must allow for these keys being absent.
                    If (memoBet.Cart.PlatformInfo IsNot Nothing) Then
                        jobj("platformInfo_playerInfoUsername").Set(memoBet.Cart.PlatformInfo.PlayerInfoUsername)
                        jobj("platformInfo_customerCode").Set(memoBet.Cart.PlatformInfo.CustomerCode)
                        jobj("platformInfo_fatherInfoUsername").Set(memoBet.Cart.PlatformInfo.fatherInfoUsername)
                        jobj("platformInfo_siteCode").Set(memoBet.Cart.PlatformInfo.siteCode)
                    End If
                End If

                If (memoBet.OutComes IsNot Nothing) Then
                    i = 0
                    ' Each outcome is stored under OutComes with its list position as the key, so
                    ' a list of three gives "0", "1" and "2". The inner key names follow the
                    ' property names rather than the JSON names, for example "EventCode" for JSON
                    ' "event" and "Schedule" for "schedule".
                    For Each item As outcome In memoBet.OutComes

                        jobj("OutComes")(CStr(i))("alias").Set(item.EventAlias)
                        jobj("OutComes")(CStr(i))("Schedule").Set(item.Schedule)
                        jobj("OutComes")(CStr(i))("EventCode").Set(item.EventCode)
                        jobj("OutComes")(CStr(i))("EventDescription").Set(item.EventDescription)
                        jobj("OutComes")(CStr(i))("EventDate").Set(item.EventDate)
                        jobj("OutComes")(CStr(i))("LiveMinutes").Set(item.LiveMinutes)
                        jobj("OutComes")(CStr(i))("AuthorityBet").Set(item.AuthorityBet)
                        jobj("OutComes")(CStr(i))("AuthorityBetDescription").Set(item.AuthorityBetDescription)
                        jobj("OutComes")(CStr(i))("AuthorityOutcome").Set(item.AuthorityOutcome)
                        jobj("OutComes")(CStr(i))("OutComeName").Set(item.OutComeName)
                        jobj("OutComes")(CStr(i))("Odd").Set(item.Odd)
                        jobj("OutComes")(CStr(i))("Handicap").Set(item.Handicap)
                        jobj("OutComes")(CStr(i))("extraInfo").Set(item.extraInfo)
                        jobj("OutComes")(CStr(i))("isFixed").Set(item.isFixed)
                        jobj("OutComes")(CStr(i))("isExpiredOutcome").Set(item.isExpiredOutcome)

                        i = i + 1
                    Next
                End If

            End If
        End Sub


        ''' <summary>
        ''' Handle method execution and log
        ''' </summary>
        ''' <param name="method">The executable</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function HandleMethod(method As Func(Of ApiResponse)) As ApiResponse
            ' This default is replaced by the delegate's result when the call succeeds, or by an
            ' UnhandledException response when it throws.
            Dim response As New ApiResponse()

            Try
                ' An exception from the delegate is not passed on to the caller. Its message is
                ' reported through the returned response instead.
                response = method()
            Catch ex As Exception
                response = New ApiResponse(ApiResponse.ApiStatus.UnhandledException, ex.Message, Nothing, Nothing)
            Finally
                Try
                    ' StackFrame(1) is the frame that called HandleMethod, so the log category
                    ' carries the calling API method's name rather than "HandleMethod".
                    Dim methodName As String = (New StackFrame(1)).GetMethod().Name
                    ' A response with Ok set is logged at Information and any other at Error. The
                    ' serialized response Data is attached as the stack-trace text.
                    Log(IIf(response.Ok, Logger.LogLevels.Information, Logger.LogLevels.[Error]), "MemoBetApi - " & methodName, response.Status.ToString() & " - " & response.StatusDescription, New LogExceptionData() With { _
                        .Source = "Data", _
                        .StackTrace = response.Data.Serialize(True) _
                    })
                Catch ex2 As Exception
                    ' If building or writing the first log entry throws, the entry is written
                    ' again at Fatal under the fixed category "MemoBetApi - HandleMethod".
                    Log(Logger.LogLevels.Fatal, "MemoBetApi - HandleMethod", response.Status.ToString() & " - " & response.StatusDescription, New LogExceptionData() With { _
                        .Source = "Data", _
                        .StackTrace = response.Data.Serialize(True) _
                    })
                End Try
            End Try

            Return response
        End Function

        ''' <summary>
        ''' Deserialize JSON calls of methods and return user friendly data
        ''' </summary>
        ''' <param name="toParseInfoMemoBet">The io text from writer or stream</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ParseInfoMemoBet(toParseInfoMemoBet As String) As JObj
            Dim jobj As New JObj

            Dim jsonMemobetList As List(Of jsonMemobet)

            ' The input must be a JSON array at the top level, because a single object does not
            ' deserialize into the list.
            jsonMemobetList = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of jsonMemobet))(toParseInfoMemoBet)

            ' Only the first memo bet in the array is mapped, and any later elements are ignored.
            SetMemoBetDetails(jobj, jsonMemobetList(0))

            Return jobj

        End Function

        ''' <summary>
        ''' Send a request and deserialize json
        ''' </summary>
        ''' <param name="url">The url to request</param>
        ''' <remarks></remarks>
        Public Function SendRequest(url As String) As JObj

            Dim jobj As New JObj

            Dim client As New HttpClient()
            ' A new HttpClient is created for every call and given this object's current logger,
            ' so requests are logged alongside the API's own entries.
            client.SetLogger(_logger)

            Dim request As HttpRequest = client.CreateHttpRequest(url, True)
            request.Method = "GET"
            request.ContentType = "text/html"
            request.AcceptEncoding = "gzip,deflate"
            ' Requests gzip or deflate encoding and bypasses the default cache, so each call goes
            ' to the server.
            request.UseDefaultCache = False

            Dim response As HttpResponse = client.Request(request, True)

            Dim responseData As String = ""

            ' A Nothing response or any status other than 200 leaves responseData empty. In that
            ' case the caller gets back the new JObj without any keys set, rather than an error.
            If response IsNot Nothing Then

                If response.StatusCodeNumber = 200 Then
                    responseData = response.ContentString

                End If

            End If

            If responseData <> "" Then
                ' Exceptions thrown while parsing are not caught here and reach the caller of
                ' SendRequest.
                jobj = ParseInfoMemoBet(responseData)
            End If

            Return jobj

        End Function
    End Class
End Namespace
