' Wraps HTTP exchanges for COM and .NET callers around one cookie container. CreateHttpRequest can
' hand that container to new requests, and Request runs a request, merges any cookies the response
' returns back into the container, and logs request and response details at debug level. The
' cookie helpers read and write the same container, and ClearCookies swaps in an empty one.
' Logging goes through an optional Logger set with SetLogger. Shared helpers cover HTML encoding
' and process-wide switches for certificate validation and header parsing.
Option Compare Text

Imports System.Security.Cryptography.X509Certificates
Imports System.Net
Imports System.Net.Configuration
Imports System.Net.Security
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Web
Imports PriroLor.IO.FileSystem.Logger
Imports PriroLor.Advance.Authentication

Namespace Communication.Net.Http
    <ComClass(HttpClient.ClassId, HttpClient.InterfaceId, HttpClient.EventsId)> _
    Public Class HttpClient
        Implements ILogger

#Region "-- Declarations --"
        ''' <summary>
        ''' The three GUIDs identify the class, its interface and its events to COM; ClassId is also
        ''' the value passed to PrireLia.IsAuthorized in the constructor and the encoding helpers.
        ''' </summary>
        Public Const ClassId As String = "95ee70cc-2ee9-449a-8652-caa6401db38e"
        Public Const InterfaceId As String = "ced38f9f-bd73-43aa-ad6b-135e21fc7d97"
        Public Const EventsId As String = "1dc2f1f9-c077-41fd-a410-846a3c7eebbb"

        ''' <summary>
        ''' Stays Nothing until SetLogger is called; each Log overload checks it first, so without a
        ''' logger every log call does nothing.
        ''' </summary>
        Private _logger As Logger = Nothing
        Public ReadOnly Property Logger() As Logger Implements ILogger.Logger
            Get
                Return Me._logger
            End Get
        End Property

        Public Sub SetLogger(logger As Logger) Implements ILogger.SetLogger
            Me._logger = logger
        End Sub

        Protected Sub Log(level As Logger.LogLevels, ByVal [class] As String, ByVal message As String)
            If Me._logger IsNot Nothing Then Me._logger.Log(level, [class], message)
        End Sub
        Protected Sub Log(level As Logger.LogLevels, ByVal [class] As String, ByVal message As String, ByVal exception As Exception)
            If Me._logger IsNot Nothing Then Me._logger.Log(level, [class], message, exception)
        End Sub
        Protected Sub Log(level As Logger.LogLevels, ByVal [class] As String, ByVal message As String, ByVal exceptionData As LogExceptionData)
            If Me._logger IsNot Nothing Then Me._logger.Log(level, [class], message, exceptionData)
        End Sub

        ''' <summary>
        ''' Used by the cookie helpers and by every request built with cookies; ClearCookies
        ''' replaces it with a new container rather than emptying it.
        ''' </summary>
        Protected cookieContainer As CookieContainer

        ''' <summary>
        ''' Initialised when the type is first used, so AcceptAllCertifications(False) before any
        ''' True call restores the callback that was in place at that moment.
        ''' </summary>
        Private Shared oldCertificateValidationCallback As RemoteCertificateValidationCallback = ServicePointManager.ServerCertificateValidationCallback
#End Region

#Region "-- Class Methods --"
        Public Sub New()
            PrireLia.IsAuthorized(ClassId)
            ' Creates the container before any cookie method can dereference it.
            Me.ClearCookies()
        End Sub

        Public Function CreateHttpRequest(url As String, Optional withCookies As Boolean = True) As HttpRequest
            ' With withCookies False the request gets Nothing instead of the container, so cookies
            ' held here are not passed to it.
            Return HttpRequest.Create(url, If(withCookies, Me.cookieContainer, Nothing))
        End Function

#Region "-- Shared --"

        <ComVisible(False)> _
        Public Shared Function HtmlEncode(html As String) As String
            PrireLia.IsAuthorized(ClassId)
            ' Null and empty input both give an empty string, so callers never get Nothing back.
            If html IsNot Nothing AndAlso html <> "" Then Return HttpUtility.HtmlEncode(html) Else Return ""
        End Function

        <ComVisible(False)> _
        Public Shared Function HtmlDecode(html As String) As String
            PrireLia.IsAuthorized(ClassId)
            If html IsNot Nothing AndAlso html <> "" Then Return HttpUtility.HtmlDecode(html) Else Return ""
        End Function

        ''' <summary>
        ''' Changes the process-wide ServicePointManager callback, so it affects every HTTPS request
        ''' in the application domain, not only this client. With accept True it saves the current
        ''' callback and installs one that returns True only when sslPolicyErrors is None; with
        ''' False it puts the saved callback back. Calls are meant to pair True then False, and the
        ''' result is True in both branches.
        ''' </summary>
        Protected Shared Function AcceptAllCertifications(accept As Boolean) As Boolean
            If accept Then
                oldCertificateValidationCallback = ServicePointManager.ServerCertificateValidationCallback
                ServicePointManager.ServerCertificateValidationCallback = Function(sender As Object, certification As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) sslPolicyErrors = SslPolicyErrors.None
            Else
                ServicePointManager.ServerCertificateValidationCallback = oldCertificateValidationCallback
            End If
            Return True
        End Function

        Protected Shared Function AllowUnsafeHeaderParsing(enable As Boolean) As Boolean
            ' Reaches the non-public settings object behind System.Net configuration through
            ' reflection. Any step that finds nothing returns False and changes nothing; True
            ' means the useUnsafeHeaderParsing field was set to enable.
            Dim netFxAssembly = Assembly.GetAssembly((New SettingsSection).[GetType]())

            ' The [System.Net.Configuration.SettingsSectionInternal] class.
            If netFxAssembly Is Nothing Then Return False
            Dim settingsSectionType = netFxAssembly.[GetType]("System.Net.Configuration.SettingsSectionInternal")
            If settingsSectionType Is Nothing Then Return False

            ' The [System.Net.Configuration.SettingsSectionInternal.Section] static property.
            Dim section = settingsSectionType.InvokeMember("Section", BindingFlags.Static Or BindingFlags.GetProperty Or BindingFlags.NonPublic, Nothing, Nothing, New Object() {})
            If section Is Nothing Then Return False
            Dim useUnsafeHeaderParsingField = settingsSectionType.GetField("useUnsafeHeaderParsing", BindingFlags.NonPublic Or BindingFlags.Instance)
            If useUnsafeHeaderParsingField Is Nothing Then Return False
            ' The field is set on the static Section instance, so the change is process-wide
            ' rather than per client.
            useUnsafeHeaderParsingField.SetValue(section, enable)
            Return True
        End Function

#End Region

        Public Overridable Sub ClearCookies()
            cookieContainer = New CookieContainer
        End Sub

        Public Overridable Function HasCookie(url As String) As Boolean
            If url IsNot Nothing Then
                ' A null URL returns False, but a malformed one makes New Uri throw.
                Dim cookieCollection As CookieCollection = cookieContainer.GetCookies(New Uri(url))
                Return (cookieCollection IsNot Nothing AndAlso cookieCollection.Count > 0)
            End If
            Return False
        End Function

        Public Overridable Function HasCookie(url As String, name As String) As Boolean
            If url IsNot Nothing AndAlso name IsNot Nothing Then
                Dim cookieCollection As CookieCollection = cookieContainer.GetCookies(New Uri(url))
                ' The CookieCollection name indexer gives Nothing when no cookie has that name,
                ' which becomes False here.
                Return (cookieCollection IsNot Nothing AndAlso cookieCollection(name) IsNot Nothing)
            End If
            Return False
        End Function

        Public Overridable Function GetCookie(url As String, name As String) As String
            If url IsNot Nothing AndAlso name IsNot Nothing Then
                Dim cookieCollection As CookieCollection = cookieContainer.GetCookies(New Uri(url))
                If cookieCollection IsNot Nothing Then
                    Dim cookie As Cookie = cookieCollection(name)
                    If cookie IsNot Nothing Then Return cookie.Value
                End If
            End If
            ' Nothing covers null arguments and a missing cookie alike, so callers cannot tell the
            ' two apart.
            Return Nothing
        End Function

        <ComVisible(False)> _
        Public Overridable Function GetCookies(url As String) As CookieCollection
            If url IsNot Nothing Then Return cookieContainer.GetCookies(New Uri(url))
            Return Nothing
        End Function

        Public Overridable Function SetCookie(url As String, name As String, value As String) As Boolean
            If url IsNot Nothing AndAlso name IsNot Nothing Then
                ' Domain and path are taken from the URI when the cookie does not set them, so
                ' SetCookie(url, "id", "7") followed by GetCookie with the same url and "id"
                ' returns "7".
                cookieContainer.Add(New Uri(url), New Cookie(name, value))
                Return True
            End If
            Return False
        End Function

        Public Overridable Function CookiesCount() As Integer
            ' Counts cookies across every domain in the container, not just those for one URL.
            Return cookieContainer.Count
        End Function

        Public Overridable Function HasCookies() As Boolean
            Return Me.CookiesCount() > 0
        End Function

        ''' <summary>
        ''' Logs the request, sends it, stores returned cookies when handleCookies is True, logs the
        ''' response and returns it. Failures are caught and logged at Error level, so callers get
        ''' Nothing rather than an exception.
        ''' </summary>
        Public Overridable Function Request(httpRequest As HttpRequest, Optional handleCookies As Boolean = True) As HttpResponse
            ' The log entry holds one inner entry per section, and the content, headers and
            ' cookies sections are added only when the request has them.
            Dim exceptionData As New LogExceptionData

            Try
                If httpRequest.HasContent Then exceptionData.AddInner(New LogExceptionData With {.Source = "Content", .Message = "Length: " & httpRequest.ContentLength, .StackTrace = httpRequest.ContentString})
                If httpRequest.HasHeaders Then exceptionData.AddInner(New LogExceptionData With {.Source = "Headers", .Message = "Count: " & httpRequest.HeadersCount(), .StackTrace = httpRequest.DumpHeaders()})
                If httpRequest.HasCookies Then exceptionData.AddInner(New LogExceptionData With {.Source = "Cookies", .Message = "Count: " & httpRequest.CookiesCount(), .StackTrace = httpRequest.DumpCookies()})
                Log(Logger.LogLevels.Debug, "HttpClient - Request", httpRequest.Method & vbNewLine & httpRequest.Url, exceptionData.InnerEx)

                Dim httpResponse As HttpResponse = httpRequest.GetResponse()
                If httpResponse IsNot Nothing Then
                    ' Merging response cookies here lets later requests built by CreateHttpRequest
                    ' send them back; with handleCookies False they are still logged below but not
                    ' stored.
                    If handleCookies AndAlso httpResponse.HasCookies Then Me.cookieContainer.Add(httpResponse.GetCookies())

                    ' A fresh object keeps the request sections out of the response log entry.
                    exceptionData = New LogExceptionData
                    If httpResponse.HasContent Then exceptionData.AddInner(New LogExceptionData With {.Source = "Content", .Message = "Length: " & httpResponse.ContentLength, .StackTrace = httpResponse.ContentString})
                    ' The status entry is added for every response, unlike the optional content,
                    ' headers and cookies entries.
                    exceptionData.AddInner(New LogExceptionData With {.Source = "Status - " & httpResponse.StatusCode, .Message = "StatusCode: " & httpResponse.StatusCode.ToString, .StackTrace = httpResponse.StatusDescription})
                    If httpResponse.HasHeaders Then exceptionData.AddInner(New LogExceptionData With {.Source = "Headers", .Message = "Count: " & httpResponse.HeadersCount(), .StackTrace = httpResponse.DumpHeaders()})
                    If httpResponse.HasCookies Then exceptionData.AddInner(New LogExceptionData With {.Source = "Cookies", .Message = "Count: " & httpResponse.CookiesCount(), .StackTrace = httpResponse.DumpCookies()})
                    Log(Logger.LogLevels.Debug, "HttpClient - Response", httpRequest.Method & vbNewLine & httpRequest.Url, exceptionData.InnerEx)

                    Return httpResponse
                End If
            Catch e As Exception
                ' Exceptions from building the log data, GetResponse or cookie merging all end
                ' here.
                Log(Logger.LogLevels.Error, "HttpClient - Error", httpRequest.Method & vbNewLine & httpRequest.Url, e)
            End Try
            ' Reached after an error and also when GetResponse returns Nothing, which logs no
            ' error.
            Return Nothing
        End Function

#End Region

    End Class
End Namespace
