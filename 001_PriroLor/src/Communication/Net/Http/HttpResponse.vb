Option Compare Text

Imports System.Net
Imports System.Text
Imports PriroLor.Advance.Authentication
Imports PriroLor.Util.Extensions

Namespace Communication.Net.Http
    ''' <summary>
    ''' The reply to an HttpRequest. The body is read whole when the response arrives, and the
    ''' connection is closed.
    ''' </summary>
    Public Class HttpResponse

        Public Const ClassId As String = "acd71312-bcc3-40fd-8d9c-f1cdfc0ba5e0"

        Private ReadOnly content As Byte()
        Private ReadOnly headers As WebHeaderCollection
        Private ReadOnly cookies As CookieCollection

        ''' <summary>
        ''' Each field is filled before the Using block disposes webResponse, which closes the
        ''' connection. The same path serves success replies and the 4xx or 5xx replies that
        ''' HttpRequest.GetResponse takes from a WebException.
        ''' </summary>
        Public Sub New(webResponse As HttpWebResponse)
            PrireLia.IsAuthorized(ClassId)
            Using webResponse
                StatusCode = webResponse.StatusCode
                StatusDescription = webResponse.StatusDescription
                headers = webResponse.Headers
                cookies = webResponse.Cookies
                Using stream = webResponse.GetResponseStream()
                    ' The stream must be read here, inside both Using blocks, because the body
                    ' can't be read once webResponse is disposed.
                    content = stream.ReadToBytesArray()
                End Using
            End Using
        End Sub

        Public ReadOnly Property StatusCode As HttpStatusCode

        Public ReadOnly Property StatusCodeNumber As Integer
            Get
                ' Converts the enum to its numeric status; for example, HttpStatusCode.NotFound
                ' gives 404.
                Return CInt(StatusCode)
            End Get
        End Property

        Public ReadOnly Property StatusDescription As String

        Public ReadOnly Property ContentBytes As Byte()
            Get
                ' Hands out the stored array itself, so a caller that changes it also changes
                ' ContentString and later reads.
                Return content
            End Get
        End Property

        ''' <summary>
        ''' The body as UTF-8 text.
        ''' </summary>
        Public ReadOnly Property ContentString As String
            Get
                ' Decodes on each call and ignores any charset in the headers; bytes that aren't
                ' valid UTF-8 come out as replacement characters.
                Return Encoding.UTF8.GetString(content)
            End Get
        End Property

        Public ReadOnly Property ContentLength As Long
            Get
                Return content.Length
            End Get
        End Property

        Public ReadOnly Property HasContent As Boolean
            Get
                Return content.Length > 0
            End Get
        End Property

        Public Function HeadersCount() As Integer
            Return headers.Count
        End Function

        Public Function HasHeaders() As Boolean
            Return HeadersCount() > 0
        End Function

        Public Function DumpHeaders() As String
            Return headers.ToString()
        End Function

        Public Function GetCookies() As CookieCollection
            ' The cookies this reply carried, as read when the request had a container.
            Return cookies
        End Function

        Public Function CookiesCount() As Integer
            Return cookies.Count
        End Function

        Public Function HasCookies() As Boolean
            Return CookiesCount() > 0
        End Function

        Public Function DumpCookies() As String
            ' Joins the cookies in collection order; two cookies a=1 and b=2 give "a=1; b=2", and
            ' none gives an empty string.
            Return String.Join("; ", cookies.Cast(Of Cookie)().Select(Function(c) c.ToString()))
        End Function

    End Class
End Namespace
