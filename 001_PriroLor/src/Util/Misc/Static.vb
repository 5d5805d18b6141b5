Option Compare Text
Imports System.Runtime.InteropServices
Imports PriroLor.Util.Json
Imports PriroLor.Communication.Net.Http
Imports PriroLor.Communication.Net

Namespace Util.Misc

    ''' <summary>
    ''' Namespace of .NET Framework, classes for handling in different situations.
    ''' </summary>
    <ComClass([Static].ClassId, [Static].InterfaceId, [Static].EventsId)>
    Public Class [Static]

        ' The following GUIDs are used by the COM identity of the class. 
        ' If you change them, existing clients will no longer be able to access the class.
        Public Const ClassId As String = "60ca945a-01e4-43f0-ba13-b1915cd1b42a"
        Public Const InterfaceId As String = "997f3131-ac4f-4651-a38a-3d659aa905c1"
        Public Const EventsId As String = "3a11f62a-fdc2-459f-90c8-9dca549605f0"

        ''' <summary>
        ''' Returns bool value indicating if the specified URI string is well formed.
        ''' </summary>
        ''' <param name="uri"></param>
        Public Function IsValidUri(ByVal uri As String) As Boolean
            Return UriHelper.IsValidUri(uri)
        End Function

        ''' <summary>
        ''' Returns bool value indicating if the specified URI string is well formed, only for http/s Urls.
        ''' </summary>
        ''' <param name="url"></param>
        Public Function IsValidHttpUri(ByVal url As String) As Boolean
            Return UriHelper.IsValidHttpUri(url)
        End Function

        ''' <summary>
        ''' Returns string of the Url encoded.
        ''' </summary>
        ''' <param name="url"></param>
        Public Function UrlEncode(ByVal url As String) As String
            Return UriHelper.UrlEncode(url)
        End Function

        ''' <summary>
        ''' Returns string of the Url decoded.
        ''' </summary>
        ''' <param name="url"></param>
        Public Function UrlDecode(ByVal url As String) As String
            Return UriHelper.UrlDecode(url)
        End Function

        ''' <summary>
        ''' Create a new HttpRequest object to a requested url.
        ''' </summary>
        ''' <param name="url"></param>
        Public Function CreateHttpRequest(ByVal url As String) As HttpRequest
            Return HttpRequest.Create(url, Nothing)
        End Function

        ''' <summary>
        ''' Returns string of the Html encoded.
        ''' </summary>
        ''' <param name="html"></param>
        Public Function HtmlEncode(ByVal html As String) As String
            Return HttpClient.HtmlEncode(html)
        End Function

        ''' <summary>
        ''' Returns string of the Html decoded.
        ''' </summary>
        ''' <param name="html"></param>
        Public Function HtmlDecode(ByVal html As String) As String
            Return HttpClient.HtmlDecode(html)
        End Function

        ''' <summary>
        ''' Returns JObj object with the objects obtained from xml string.
        ''' </summary>
        ''' <param name="xml"></param>
        Public Function JObjFromXml(ByVal xml As String) As JObj
            Return JObj.FromXml(xml)
        End Function

        ''' <summary>
        ''' Returns a heuristic xml validation from a xml string.
        ''' </summary>
        ''' <param name="xml"></param>
        ''' <returns>String with the heuristic validation, if the xml is to improvable, returns Nothing.</returns>
        ''' <remarks>This don't gurantes than the final string is well formed.</remarks>
        Public Function HeuristicXmlValidation(ByVal xml As String) As String
            If xml Is Nothing Then Return Nothing
            ' Static keeps one table per instance across calls, mapping each character to escape
            ' in XML text to its entity.
            Static xmlEntities As New Dictionary(Of String, String) From {
               {"&", "&amp;"},
               {"<", "&lt;"},
               {">", "&gt;"},
               {"""", "&quot;"},
               {"'", "&apos;"}
           }

            ' The HtmlDecode below stops existing entities being escaped twice: "&amp;" becomes
            ' "&" and then "&amp;" again. Text escaped as &lt;b&gt; also turns into real tags.
            Try
                ' If has simbols out of tags, put it in tag, if it is in the correct form, don't touch
                xml = HtmlDecode(xml)
                ' Matches only an element with no child element pair after its opening tag and
                ' escapes each &, <, >, " or ' in its content; e.g. <a>x & y</a> becomes <a>x
                ' &amp; y</a>. Without RegexOptions.Singleline the dot stops at line breaks, so
                ' content spanning lines is not rewritten.
                xml = Text.RegularExpressions.Regex.Replace(xml, "(?<t><(?<a>[^>\s]+)[^>]*>)(?![^<]*<(?<b>[^>\s]+)[^>]*>.*</\k<b>>)(?<s>.*?)((?<m>&|<|>|""|')(?<e>.*?))+(?<c></\k<a>>)",
                                                             Function(match As Text.RegularExpressions.Match)
                                                                 Dim s As String = match.Groups("t").Value
                                                                 s &= match.Groups("s").Value
                                                                 ' Each repetition captures one m and one e, so both
                                                                 ' collections have equal counts and pair by index.
                                                                 For i As Integer = 0 To match.Groups("m").Captures.Count - 1
                                                                     s &= xmlEntities(match.Groups("m").Captures(i).Value)
                                                                     s &= match.Groups("e").Captures(i).Value
                                                                 Next
                                                                 s &= match.Groups("c").Value
                                                                 Return s
                                                             End Function)
                ' Check Validation (neglet exception)
                Dim doc As New Xml.XmlDocument()
                ' With no resolver, DTDs and external entities are not fetched while checking.
                doc.XmlResolver = Nothing
                ' LoadXml throws on malformed input, which the Catch turns into Nothing; the
                ' rewritten text is returned, not a reserialized document.
                doc.LoadXml(xml)
                ' if is valid until here the xml is returned
                Return xml
            Catch ex As Exception
                ' not valid neither with heuristic method
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Hidden from COM because a generic List cannot be exposed; InstalledDotNetVersions gives
        ''' the same data as a String array.
        ''' </summary>
        <ComVisible(False)>
        Public Function InstalledDotNetVersionsList() As List(Of Version)
            '*****************************************************************
            '*****************************************************************
            ' From https://msdn.microsoft.com/en-us/vstudio/hh925568(v=vs.71).aspx
            Dim versions As List(Of Version) = New List(Of Version)
            Try
                Using ndp As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP")
                    If ndp IsNot Nothing Then
                        ' Each version key is checked itself and under Client and Full; the Contains
                        ' check in GetDotNetVersion lists a version found in several of them once.
                        For Each vkeyName In ndp.GetSubKeyNames
                            Using vkey As Microsoft.Win32.RegistryKey = ndp.OpenSubKey(vkeyName), client As Microsoft.Win32.RegistryKey = vkey.OpenSubKey("Client"), full As Microsoft.Win32.RegistryKey = vkey.OpenSubKey("Full")
                                GetDotNetVersion(vkey, vkeyName, versions)
                                GetDotNetVersion(client, vkeyName, versions)
                                GetDotNetVersion(full, vkeyName, versions)
                            End Using
                        Next
                    End If
                End Using
                ' Sorted by version, so 4.5 comes before 4.10. On an exception before this line,
                ' the versions gathered so far are returned unsorted.
                versions = versions.OrderBy(Function(v) v).ToList
            Catch ex As Exception
                ' invalid .NET, nothing is installed
            End Try
            Return versions
            '*****************************************************************
            '*****************************************************************
        End Function

        Public Function InstalledDotNetVersions() As String()
            '*****************************************************************
            '*****************************************************************
            ' From https://msdn.microsoft.com/en-us/vstudio/hh925568(v=vs.71).aspx
            Try
                Return InstalledDotNetVersionsList().ConvertAll(Function(v) v.ToString).ToArray
            Catch ex As Exception
                ' invalid .NET, nothing is installed
                Return New String() {}
            End Try
            '*****************************************************************
            '*****************************************************************
        End Function

        Private Sub GetDotNetVersion(ByVal parentKey As Microsoft.Win32.RegistryKey, ByVal subVersionName As String, ByVal versions As List(Of Version))
            If parentKey IsNot Nothing Then
                ' A missing Install value converts to an empty string and the key is skipped.
                Dim install As String = Convert.ToString(parentKey.GetValue("Install")) ' Flag
                If install = "1" Then
                    ' version is bugged in some old versions
                    Dim vStr As String = Convert.ToString(parentKey.GetValue("Version"))
                    If String.IsNullOrEmpty(vStr) Then
                        ' A leading v is stripped, e.g. v2.0.50727 gives 2.0.50727.
                        If subVersionName.StartsWith("v") Then
                            vStr = subVersionName.Substring(1)
                        Else
                            vStr = subVersionName
                        End If
                    End If
                    ' Version needs at least major.minor; a single number such as 4 throws, and
                    ' the caller's Catch ends its loop.
                    Dim newVersion As New Version(vStr)
                    If Not versions.Contains(newVersion) Then
                        versions.Add(newVersion)
                    End If
                End If
            End If
        End Sub

    End Class


End Namespace
