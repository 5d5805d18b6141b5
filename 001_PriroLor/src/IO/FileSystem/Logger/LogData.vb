' Holds one log entry: its level, time, class string and message, plus optional exception details.
' The entry can be serialized with JSON.NET and used from COM. The read-only Visu properties build
' display text from the stored values each time they are read, and they are never serialized. The
' class string is split at its last "@": UtenteVisu returns the part before it and OperazioneVisu
' the part after it. COM clients reach the object through the nested _LogData interface, which is
' identified by the GUID constants below.
Option Compare Text

#Region "Imports"

Imports System.Runtime.InteropServices
Imports PriroLor.Advance.Authentication
Imports Newtonsoft.Json.Converters
Imports Newtonsoft.Json

#End Region

Namespace IO.FileSystem.Logger

    ''' <summary>
    ''' ClassInterfaceType.None stops an automatic class interface from being generated, so COM sees
    ''' only the members declared in _LogData.
    ''' </summary>
    <ClassInterface(ClassInterfaceType.None), Guid(LogData.ClassId)>
    <JsonObject(MemberSerialization.OptIn)>
    Public Class LogData
        Implements _LogData

#Region "COM GUIDs"
        Public Const ClassId As String = "fd031183-5a5e-49d2-abfd-8a0603458e38"
        Public Const InterfaceId As String = "4303439b-b689-4c9c-96f9-4a211688251a"
        Public Const EventsId As String = "cfd90ac2-6854-4709-9d5f-ffd1c382fd94"
#End Region

#Region "Members"

        Private _level As LogLevels
        Private _time As DateTime
        Private _class As String
        Private _message As String
        ''' <summary>
        ''' Stays Nothing unless exception details are attached, and it is then written as null
        ''' unless the serializer settings ignore nulls.
        ''' </summary>
        Private _ex As LogExceptionData

#End Region

#Region "Methods"
        Public Sub New()
            ' Runs on every construction, including when JSON.NET creates an instance through this
            ' parameterless constructor during deserialization.
            PrireLia.IsAuthorized(ClassId)
        End Sub
#End Region

#Region "Properties"

        <JsonProperty()>
        Public Property Level As LogLevels Implements _LogData.Level
            Get
                Return _level
            End Get
            Set(value As LogLevels)
                _level = value
            End Set
        End Property

        <JsonProperty()>
        Public Property Time As DateTime Implements _LogData.Time
            Get
                Return _time
            End Get
            Set(value As DateTime)
                _time = value
            End Set
        End Property

        <JsonProperty()>
        Public Property [Class] As String Implements _LogData.Class
            Get
                Return _class
            End Get
            Set(value As String)
                _class = value
            End Set
        End Property

        <JsonProperty()>
        Public Property Message As String Implements _LogData.Message
            Get
                Return _message
            End Get
            Set(value As String)
                _message = value
            End Set
        End Property

        <JsonProperty()>
        Public Property Ex As LogExceptionData Implements _LogData.Ex
            Get
                Return _ex
            End Get
            Set(value As LogExceptionData)
                _ex = value
            End Set
        End Property

#Region "Visualization"

#Region "Singles"

        Public ReadOnly Property LevelVisu() As String Implements _LogData.LevelVisu
            Get
                ' GetName returns Nothing when Level holds a number that is not a defined
                ' LogLevels member.
                Return [Enum].GetName(GetType(LogLevels), Level)
            End Get
        End Property

        Public ReadOnly Property TimeVisu() As String Implements _LogData.TimeVisu
            Get
                ' In a custom format, "/" and ":" are replaced by the current culture's date and
                ' time separators, so the exact characters in the output depend on the machine's
                ' culture.
                Return Time.ToString("yyyy/MM/dd - HH:mm:ss.fff", Globalization.CultureInfo.CurrentCulture)
            End Get
        End Property

        Public ReadOnly Property TimeVisuNoMilli() As String Implements _LogData.TimeVisuNoMilli
            Get
                ' Same layout as TimeVisu without milliseconds; TimeVisuNoMilli2 below also drops
                ' the " - " between date and time.
                Return Time.ToString("yyyy/MM/dd - HH:mm:ss", Globalization.CultureInfo.CurrentCulture)
            End Get
        End Property

        Public ReadOnly Property TimeVisuNoMilli2() As String Implements _LogData.TimeVisuNoMilli2
            Get
                Return Time.ToString("yyyy/MM/dd HH:mm:ss", Globalization.CultureInfo.CurrentCulture)
            End Get
        End Property

        Public ReadOnly Property OnlyTimeVisuNoMilli() As String Implements _LogData.OnlyTimeVisuNoMilli
            Get
                Return Time.ToString("HH:mm:ss", Globalization.CultureInfo.CurrentCulture)
            End Get
        End Property

        Public ReadOnly Property ClassVisu As String Implements _LogData.ClassVisu
            Get
                Return [Class]
            End Get
        End Property

        Public ReadOnly Property UtenteVisu As String Implements _LogData.UtenteVisu
            Get
                Try
                    ' InStrRev gives the 1-based position of the last "@", so position minus one
                    ' is the length of the text before it, e.g. "user@Save" gives 5, and
                    ' Substring(0, 4) returns "user". With no "@" the length becomes -1, and with
                    ' a Nothing class Substring fails; both exceptions are caught and yield "".
                    Return [Class].Substring(0, InStrRev([Class], "@") - 1)
                Catch ex As Exception
                    Return ""
                End Try
            End Get
        End Property

        Public ReadOnly Property OperazioneVisu As String Implements _LogData.OperazioneVisu
            Get
                Try
                    ' The 1-based position of the last "@" equals the 0-based index of the
                    ' character after it, e.g. "user@Save" gives Substring(5) = "Save". With no
                    ' "@" InStrRev returns 0 and the whole string comes back; a Nothing class
                    ' yields "".
                    Return [Class].Substring(InStrRev([Class], "@"))
                Catch ex As Exception
                    Return ""
                End Try
            End Get
        End Property

        Public ReadOnly Property MessageVisu As String Implements _LogData.MessageVisu
            Get
                Return [Message]
            End Get
        End Property

#End Region

#End Region


#End Region


        ''' <summary>
        ''' Declares the COM-visible contract under InterfaceId; every public member of LogData is
        ''' reached by COM clients through this interface.
        ''' </summary>
        <ComVisible(True), Guid(LogData.InterfaceId)>
        Public Interface _LogData

            Property Level As LogLevels
            Property Time As Date
            Property [Class] As String
            Property Message As String
            Property Ex As LogExceptionData

            Overloads ReadOnly Property LevelVisu() As String
            Overloads ReadOnly Property TimeVisu() As String
            Overloads ReadOnly Property TimeVisuNoMilli() As String
            Overloads ReadOnly Property TimeVisuNoMilli2() As String
            Overloads ReadOnly Property OnlyTimeVisuNoMilli() As String
            Overloads ReadOnly Property ClassVisu As String
            Overloads ReadOnly Property UtenteVisu As String
            Overloads ReadOnly Property OperazioneVisu As String
            Overloads ReadOnly Property MessageVisu As String

        End Interface
    End Class

End Namespace
