' Exception reporting a failed authorization check; the context overload records the requested
' permission string in both the message and Context, while the parameterless overload leaves
' Context empty.
Namespace Advance.Authentication
''' <summary>
''' COM-visible so COM callers can catch it. Its GUIDs, like those of PrireLia, must stay stable.
''' </summary>
<ComClass(PrireLiaException.ClassId, PrireLiaException.InterfaceId, PrireLiaException.EventsId)> _
Public Class PrireLiaException
    Inherits Exception

    Public Const ClassId As String = "6491f31f-8236-4629-b083-7e1984cc7c05"
    Public Const InterfaceId As String = "42462cb9-f70b-4a66-99e3-36a699828608"
    Public Const EventsId As String = "8011c029-5e16-4294-a9ae-677ac6410700"

    Private _context As String = ""

    Public Sub New()
        MyBase.New("Not authenticated in order to use this class library.")
    End Sub

    Public Sub New(context As String)
        ' A Nothing context concatenates as an empty string, so the message still builds, but
        ' Context then returns Nothing.
        MyBase.New("Not authenticated in order to use " & context & " class library.")
        Me._context = context
    End Sub

    Public ReadOnly Property Context As String
        Get
            Return _context
        End Get
    End Property
End Class
End Namespace
