' Wraps a System.UriBuilder so a URI can be parsed, edited part by part and read back, and turns
' objects marked with UriQueryValueAttribute into query strings. Parse fills the protected builder
' field and then sends its query through the Query setter, which parses it into the protected
' queryCollection and writes the collection's serialized form back. AddQuery, SetQuery,
' RemoveQuery and SetQueryObject edit that collection and rewrite the builder's query the same
' way, so the two fields stay in step. With Option Compare Text, the = and <> string comparisons
' in this file ignore case.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports System.Reflection

Imports System.Web

Imports PriroLor.Advance.Authentication

Namespace Communication.Net
    <ComClass(UriHelper.ClassId, UriHelper.InterfaceId, UriHelper.EventsId)> _
    Public Class UriHelper

#Region " COM GUIDs "

        ' These  GUIDs provide the COM identity for this class 
        ' and its COM interfaces. If you change them, existing 
        ' clients will no longer be able to access the class.
        Public Const ClassId As String = "9c3f8ede-d064-4fef-9b49-f703515cba87"
        Public Const InterfaceId As String = "9c557c08-7e43-4d4d-afa3-478139619bbd"
        Public Const EventsId As String = "956cbfab-4118-4377-8445-fbac6c539725"

#End Region

        ''' <summary>
        ''' COM clients create instances through this constructor; UriBuilder rejects Nothing, so
        ''' the instance starts with a default UriBuilder and an empty query collection.
        ''' </summary>
        Sub New()
            Call Me.New(Nothing)
        End Sub

        Sub New(uri As String)
            PrireLia.IsAuthorized(ClassId)

            ' Parse's result is discarded, so a malformed uri does not fail construction; it only
            ' leaves the default builder in place.
            Call Parse(uri)
        End Sub

#Region " Shared "

        <ComVisible(False)> _
        Public Shared Function IsValidUri(uri As String) As Boolean
            PrireLia.IsAuthorized(ClassId)

            ' RelativeOrAbsolute also accepts relative text such as "page.asp?x=1"; Nothing or
            ' unparsable text gives False.
            Return System.Uri.TryCreate(uri, UriKind.RelativeOrAbsolute, Nothing)
        End Function

        <ComVisible(False)> _
        Public Shared Function IsValidHttpUri(uri As String) As Boolean
            PrireLia.IsAuthorized(ClassId)

            Dim u As System.Uri = Nothing

            If System.Uri.TryCreate(uri, UriKind.RelativeOrAbsolute, u) AndAlso u IsNot Nothing AndAlso u.IsAbsoluteUri Then
                Return u.Scheme = System.Uri.UriSchemeHttp OrElse u.Scheme = System.Uri.UriSchemeHttps
            End If
            Return False
        End Function

        <ComVisible(False)> _
        Public Shared Function UrlDecode(url As String) As String
            PrireLia.IsAuthorized(ClassId)

            ' Nothing and "" both map to String.Empty, so callers never get Nothing back.
            If url IsNot Nothing AndAlso url <> String.Empty Then
                Return HttpUtility.UrlDecode(url)
            End If
            Return String.Empty
        End Function

        <ComVisible(False)> _
        Public Shared Function UrlEncode(url As String) As String
            PrireLia.IsAuthorized(ClassId)

            If url IsNot Nothing AndAlso url <> String.Empty Then
                ' HttpUtility.UrlEncode writes a space as '+', so "a b&c" becomes "a+b%26c".
                Return HttpUtility.UrlEncode(url)
            End If
            Return String.Empty
        End Function

#End Region

        ''' <summary>
        ''' Parse assigns builder in both branches and the Query setter assigns queryCollection in
        ''' both of ParseQuery's branches, so after construction neither field is Nothing.
        ''' </summary>
        Protected builder As UriBuilder
        Protected queryCollection As Specialized.NameValueCollection

        Public Function Parse(uri As String) As Boolean
            Try
                Me.builder = New UriBuilder(uri)
                Return True
            Catch ex As Exception
                Me.builder = New UriBuilder()
                Return False
            Finally
                ' Runs whether or not parsing succeeded, so queryCollection always reflects the
                ' builder's query; without it AddQuery would find no collection.
                Me.Query = Me.builder.Query
            End Try
        End Function

        Protected Function ParseQuery(query As String) As Boolean
            Try
                Me.queryCollection = HttpUtility.ParseQueryString(query)
                Return True
            Catch ex As Exception
                ' On failure, for example when query is Nothing, an empty collection is installed,
                ' so setting Query to Nothing clears the query.
                Me.queryCollection = HttpUtility.ParseQueryString(String.Empty)
                Return False
            End Try
        End Function

        <ComVisible(False)> _
        Public ReadOnly Property Uri() As System.Uri
            Get
                Return Me.builder.Uri
            End Get
        End Property

        Public ReadOnly Property UriString() As String
            Get
                ' Returns "" rather than Nothing, so ToString and the instance validity checks
                ' always have a string.
                If Me.builder.Uri Is Nothing Then Return ""
                Return Me.builder.Uri.ToString()
            End Get
        End Property

        Public Overloads Overrides Function ToString() As String
            Return Me.UriString
        End Function

        ''' <summary>
        ''' Checks the URI rebuilt from the current parts, not the text originally parsed.
        ''' </summary>
        Public Function IsValidUri() As Boolean
            Return UriHelper.IsValidUri(Me.UriString)
        End Function

        Public Function IsValidHttpUri() As Boolean
            Return UriHelper.IsValidHttpUri(Me.UriString)
        End Function

        Public Property Fragment() As String
            Get
                Return Me.builder.Fragment
            End Get
            Set(value As String)
                Me.builder.Fragment = value
            End Set
        End Property

        Public Property Host() As String
            Get
                Return Me.builder.Host
            End Get
            Set(value As String)
                Me.builder.Host = value
            End Set
        End Property

        Public Property Password() As String
            Get
                Return Me.builder.Password
            End Get
            Set(value As String)
                Me.builder.Password = value
            End Set
        End Property

        Public Property Path() As String
            Get
                Return Me.builder.Path
            End Get
            Set(value As String)
                Me.builder.Path = value
            End Set
        End Property

        Public Property Port() As Integer
            Get
                Return Me.builder.Port
            End Get
            Set(value As Integer)
                Me.builder.Port = value
            End Set
        End Property

        Public Property Query() As String
            Get
                Return Me.builder.Query
            End Get
            Set(value As String)
                Me.ParseQuery(value)

                ' The builder gets the collection's re-encoded form rather than value itself, so
                ' the URI carries exactly what ParseQuery kept.
                Me.builder.Query = Me.queryCollection.ToString
            End Set
        End Property

        ''' <summary>
        ''' Add keeps existing values: with query a=1, AddQuery("a", "2") gives a=1&amp;a=2, while
        ''' SetQuery("a", "2") gives a=2.
        ''' </summary>
        Public Sub AddQuery(name As String, value As String)
            Me.queryCollection.Add(name, value)

            Me.builder.Query = Me.queryCollection.ToString
        End Sub

        Public Sub SetQuery(name As String, value As String)
            Me.queryCollection.Set(name, value)

            Me.builder.Query = Me.queryCollection.ToString
        End Sub

        Public Sub RemoveQuery(name As String)
            Me.queryCollection.Remove(name)

            Me.builder.Query = Me.queryCollection.ToString
        End Sub

        Public Sub SetQueryObject(obj As Object)
            ' Replaces the whole query, dropping parameters added earlier.
            Me.Query = SerializeObjectToQuery(obj)
        End Sub

        Public Property Scheme() As String
            Get
                Return Me.builder.Scheme
            End Get
            Set(value As String)
                ' Names that CheckSchemeName rejects, such as "" or "h t", are ignored and the old
                ' scheme stays.
                If System.Uri.CheckSchemeName(value) Then Me.builder.Scheme = value
            End Set
        End Property

        Public Property UserName() As String
            Get
                Return builder.UserName
            End Get
            Set(value As String)
                builder.UserName = value
            End Set
        End Property

        Public ReadOnly Property SchemeHost() As String
            Get
                Return Scheme & System.Uri.SchemeDelimiter & Host
            End Get
        End Property

#Region " Parameter Serialization "

        <ComVisible(False)> _
        Public Shared Function SerializeObjectToQuery(obj As Object) As String
            If obj Is Nothing Then Return ""

            Dim q As Specialized.NameValueCollection = HttpUtility.ParseQueryString(String.Empty)
            Dim c As UriQueryValueAttribute
            Dim n, v As String
            ' NonPublic is included so Protected properties carrying the attribute are serialized
            ' too.
            For Each p As PropertyInfo In obj.GetType().GetProperties(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                Try
                    ' Attribute.GetCustomAttribute also searches overridden base declarations, so
                    ' an override without its own attribute keeps the base's query name.
                    c = CType(Attribute.GetCustomAttribute(p, GetType(UriQueryValueAttribute)), UriQueryValueAttribute)
                    If c IsNot Nothing Then
                        n = If(c.QueryName IsNot Nothing AndAlso c.QueryName <> "", c.QueryName, p.Name)
                        ' If the getter throws or returns Nothing, the empty Catch skips the
                        ' property and it is left out of the query.
                        v = p.GetValue(obj, Nothing).ToString()

                        If c.AllowMultiple Then
                            q.Add(n, v)
                        Else
                            ' Set replaces the value, so a later property mapped to the same name
                            ' overwrites an earlier one.
                            q.Set(n, v)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
            ' The result is URL-encoded pairs joined by '&' with no leading '?', for example
            ' cn=5&pvend=12.
            Return q.ToString
        End Function

        ''' <summary>
        ''' QueryName replaces the property name as the parameter name, and AllowMultiple (False by
        ''' default) chooses Add over Set.
        ''' </summary>
        <ComVisible(False), AttributeUsage(AttributeTargets.Property)> _
        Public Class UriQueryValueAttribute
            Inherits Attribute

            Public Property QueryName() As String
            Public Property AllowMultiple() As Boolean

            Public Sub New()
                Call Me.New(Nothing)
            End Sub

            Public Sub New(queryName As String)
                Me.QueryName = queryName
                Me.AllowMultiple = False
            End Sub

        End Class

#End Region

    End Class

End Namespace
