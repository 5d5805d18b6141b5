Namespace Util.SelnoviaThreading
''' <summary>
''' The GUIDs must match the three constants below.
''' </summary>
<Global.Microsoft.VisualBasic.ComClass("d81d3805-ec2f-4080-9bd2-dc177fedd204", "00899161-185c-4f3d-9a7b-426c46b0a574", "170e6b4e-de85-4d10-afd0-2bf1a7b7be46")> _
Public Class SelnoviaThread
    Public Const ClassId As String = "d81d3805-ec2f-4080-9bd2-dc177fedd204"
    Public Const InterfaceId As String = "00899161-185c-4f3d-9a7b-426c46b0a574"
    Public Const EventsId As String = "170e6b4e-de85-4d10-afd0-2bf1a7b7be46"
    '################################## subtypes definition
    '#define events
    Public Event ThreadStarted(ByVal value As Object)
    '################################## vars declaration
    '#internals
    Protected current As Threading.Thread

    'construction

    Public Sub New()
        Advance.Authentication.PrireLia.IsAuthorized(SelnoviaThread.ClassId)
        ' Holds the thread that built the object, not any thread started by StartNew.
        Me.current = Threading.Thread.CurrentThread
    End Sub
    '################################## Methdos
    Public Function SafeSleep(ByVal ms As Integer)
        Try
            Threading.Thread.Sleep(ms)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function StartNew(Optional ByVal value As Object = Nothing)
        Try
            ' StartCallback runs on the new thread, so ThreadStarted handlers run off the caller's
            ' thread. True means only that the thread started.
            Dim th As Threading.Thread = New Threading.Thread(New Threading.ParameterizedThreadStart(AddressOf StartCallback))
            th.Start(value)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Protected Sub StartCallback(ByVal value As Object)
        RaiseEvent ThreadStarted(value)
    End Sub
End Class
End Namespace
