Option Compare Text

Imports System.Net
Imports System.Net.Cache
Imports System.Text
Imports PriroLor.Advance.Authentication

Namespace Communication.Net.Http
    ''' <summary>
    ''' One HTTP request, built on the framework's HttpWebRequest. The content is kept as bytes and
    ''' written when GetResponse sends the request.
    ''' </summary>
    Public Class HttpRequest

        Public Const ClassId As String = "c869fc81-f7f2-4fa5-8410-2cda8f6714de"

        Private ReadOnly baseRequest As HttpWebRequest
        Private content As Byte() = Nothing

        Protected Sub New(url As String, cookies As CookieContainer)
            PrireLia.IsAuthorized(ClassId)
            baseRequest = CType(WebRequest.Create(url), HttpWebRequest)
            If cookies IsNot Nothing Then
                baseRequest.CookieContainer = New CookieContainer()
                baseRequest.CookieContainer.Add(cookies.GetCookies(baseRequest.RequestUri))
            End If
            baseRequest.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
        End Sub

        ''' <summary>
        ''' The request sends the cookies that cookies holds for url from a container of its own, so
        ''' the reply's cookies are read into HttpResponse.GetCookies() and never stored in cookies.
        ''' With cookies Nothing the request sends no cookies and reads none it receives.
        ''' </summary>
        Public Shared Function Create(url As String, cookies As CookieContainer) As HttpRequest
            Return New HttpRequest(url, cookies)
        End Function

        Public Property Method As String
            Get
                Return baseRequest.Method
            End Get
            Set(value As String)
                baseRequest.Method = value
            End Set
        End Property

        Public ReadOnly Property Url As String
            Get
                Return baseRequest.RequestUri.ToString()
            End Get
        End Property

        ''' <summary>
        ''' Milliseconds; -1 waits without limit.
        ''' </summary>
        Public Property Timeout As Integer
            Get
                Return baseRequest.Timeout
            End Get
            Set(value As Integer)
                baseRequest.Timeout = value
            End Set
        End Property

        Public Property ContentType As String
            Get
                Return baseRequest.ContentType
            End Get
            Set(value As String)
                baseRequest.ContentType = value
            End Set
        End Property

        Public Property AcceptEncoding As String
            Get
                Return baseRequest.Headers(HttpRequestHeader.AcceptEncoding)
            End Get
            Set(value As String)
                baseRequest.Headers(HttpRequestHeader.AcceptEncoding) = value
            End Set
        End Property

        ''' <summary>
        ''' False bypasses every cache, so each request reaches the server.
        ''' </summary>
        Public Property UseDefaultCache As Boolean
            Get
                Return baseRequest.CachePolicy Is Nothing OrElse baseRequest.CachePolicy.Level <> RequestCacheLevel.BypassCache
            End Get
            Set(value As Boolean)
                baseRequest.CachePolicy = If(value, HttpWebRequest.DefaultCachePolicy, New RequestCachePolicy(RequestCacheLevel.BypassCache))
            End Set
        End Property

        ''' <summary>
        ''' The body as UTF-8 text.
        ''' </summary>
        Public Property ContentString As String
            Get
                Return If(content Is Nothing, "", Encoding.UTF8.GetString(content))
            End Get
            Set(value As String)
                content = If(value Is Nothing, Nothing, Encoding.UTF8.GetBytes(value))
            End Set
        End Property

        Public ReadOnly Property ContentLength As Long
            Get
                Return If(content Is Nothing, 0, content.Length)
            End Get
        End Property

        Public ReadOnly Property HasContent As Boolean
            Get
                Return ContentLength > 0
            End Get
        End Property

        Public Function HeadersCount() As Integer
            Return baseRequest.Headers.Count
        End Function

        Public Function HasHeaders() As Boolean
            Return HeadersCount() > 0
        End Function

        Public Function DumpHeaders() As String
            Return baseRequest.Headers.ToString()
        End Function

        Public Function CookiesCount() As Integer
            If baseRequest.CookieContainer Is Nothing Then Return 0
            Return baseRequest.CookieContainer.GetCookies(baseRequest.RequestUri).Count
        End Function

        Public Function HasCookies() As Boolean
            Return CookiesCount() > 0
        End Function

        Public Function DumpCookies() As String
            If baseRequest.CookieContainer Is Nothing Then Return ""
            Return baseRequest.CookieContainer.GetCookieHeader(baseRequest.RequestUri)
        End Function

        ''' <summary>
        ''' Sends the request. A reply with an error status (4xx, 5xx) is returned as a response
        ''' too; only a failure with no reply at all throws.
        ''' </summary>
        Public Function GetResponse() As HttpResponse
            If HasContent Then
                baseRequest.ContentLength = content.Length
                Using stream = baseRequest.GetRequestStream()
                    stream.Write(content, 0, content.Length)
                End Using
            End If
            Try
                Return New HttpResponse(CType(baseRequest.GetResponse(), HttpWebResponse))
            Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse
                Return New HttpResponse(CType(ex.Response, HttpWebResponse))
            End Try
        End Function

    End Class
End Namespace
