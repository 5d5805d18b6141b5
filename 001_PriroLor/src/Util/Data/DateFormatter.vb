Option Compare Text

Namespace Util.Data
''' <summary>
''' The GUIDs must match the three constants below for COM registration.
''' </summary>
<Global.Microsoft.VisualBasic.ComClass("07e24a3f-53fc-44a8-b7fd-150a37afb858", "2163fc58-f682-4af2-a232-b996012eb53f", "89e6b731-1c7f-4bbc-a27b-4cbd13f08cf5")> _
Public Class DateFormatter
    Public Const ClassId As String = "07e24a3f-53fc-44a8-b7fd-150a37afb858"
    Public Const InterfaceId As String = "2163fc58-f682-4af2-a232-b996012eb53f"
    Public Const EventsId As String = "89e6b731-1c7f-4bbc-a27b-4cbd13f08cf5"
    '################################## enum general funct
    Public Enum GiornoDellaSettimana As Byte
        ''' <summary>
        ''' Numbering matches DayOfWeek, with Sunday as 0, so GetDefLongNames can pass
        ''' dtTime.DayOfWeek straight to Enum.GetName.
        ''' </summary>
        Domenica = 0
        Lunedì = 1
        Martedì = 2
        Mercoledì = 3
        Giovedì = 4
        Venerdì = 5
        Sabato = 6
    End Enum
    Public Enum MeseDellAnno As Byte
        ''' <summary>
        ''' Numbering matches Date.Month, 1 to 12.
        ''' </summary>
        Gennaio = 1
        Febbraio = 2
        Marzo = 3
        Aprile = 4
        Maggio = 5
        Giugno = 6
        Luglio = 7
        Agosto = 8
        Settembre = 9
        Ottobre = 10
        Novembre = 11
        Dicembre = 12
    End Enum
    '################################## vars declaration
    '#internals
    Dim dtTime As Date

    'construction
    Public Sub New()
        ' Defaults to the local time at construction.
        Me.New(Now)
    End Sub
    Public Sub New(ByVal time As Date)
        Advance.Authentication.PrireLia.IsAuthorized(DateFormatter.ClassId)
        Me.dtTime = time
    End Sub
    '################################## Properties
    Public Property Time() As Date
        Get
            Return Me.dtTime
        End Get
        Set(ByVal value As Date)
            Me.dtTime = value
        End Set
    End Property
    '################################## Methdos
    Public Function [Set](ByVal str As String, Optional ByVal format As String = "", Optional ByVal culture As String = "") As Boolean
        Dim parsed As Date, ok As Boolean
        ' An empty culture passes Nothing, so the current culture is used. An unknown culture name
        ' makes CreateSpecificCulture throw out of this method; only [Get] catches that.
        If format IsNot Nothing AndAlso format <> "" Then
            ok = Date.TryParseExact(str, format, If(culture Is Nothing OrElse culture = "", Nothing, System.Globalization.CultureInfo.CreateSpecificCulture(culture)), System.Globalization.DateTimeStyles.None, parsed)
        Else
            ' Without a format, any layout the current culture accepts is parsed.
            ok = Date.TryParse(str, parsed)
        End If
        ' A failed parse keeps the stored time.
        If ok Then Me.dtTime = parsed
        Return ok
    End Function
    Public Function [Get](Optional ByVal format As String = "", Optional ByVal culture As String = "") As String
        Try
            ' Format and culture select one of four ToString overloads; an unknown culture or a
            ' bad format string returns "".
            If format IsNot Nothing AndAlso format <> "" Then
                If culture IsNot Nothing AndAlso culture <> "" Then
                    Return dtTime.ToString(format, System.Globalization.CultureInfo.CreateSpecificCulture(culture))
                Else
                    Return dtTime.ToString(format)
                End If
            Else
                If culture IsNot Nothing AndAlso culture <> "" Then
                    Return dtTime.ToString(System.Globalization.CultureInfo.CreateSpecificCulture(culture))
                Else
                    Return dtTime.ToString
                End If
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Function GetDefLongNames() As String
        ' The shape is "<day name> <day> <month name> <year> - HH:mm:ss". The day name keeps its
        ' capital, the month is lower-cased, and the day has no leading zero.
        Return [Enum].GetName(GetType(GiornoDellaSettimana), dtTime.DayOfWeek) &
            " " & dtTime.Day &
            " " & [Enum].GetName(GetType(MeseDellAnno), dtTime.Month).ToLower() &
            " " & dtTime.Year & dtTime.ToString(" - HH:mm:ss", System.Globalization.CultureInfo.CurrentCulture)
    End Function
End Class
End Namespace
