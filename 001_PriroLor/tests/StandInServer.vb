Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The Zalvonex stand-in server on a free loopback port, for one test class (IClassFixture).
''' </summary>
Public Class StandInServer
    Implements IDisposable

    Public ReadOnly Server As New ZalvonexServer.Server()

    Public Sub New()
        Server.Start(FreePort())
    End Sub

    ''' <summary>A loopback port that nothing listens on.</summary>
    Public Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    Public ReadOnly Property BaseAddress As String
        Get
            Return Server.BaseAddress
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub
End Class
