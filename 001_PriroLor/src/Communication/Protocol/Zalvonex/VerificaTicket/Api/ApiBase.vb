' Describes the query parameters of a ticket-detail request. UriQueryValueAttribute ties TipoFile
' to "tipo_file", which defaults to "dettaglio_ticket", and ties Ticket to "ticket", which
' defaults to empty. Each concrete subclass only fixes which GameType the request targets.
Imports PriroLor.Communication.Net.UriHelper
Imports PriroLor.Communication.Protocol.Zalvonex.VerificaTicket

Namespace Communication.Protocol.Zalvonex.VerificaTicket.Api
    Friend MustInherit Class ApiBase
        <UriQueryValueAttribute("tipo_file")> Public Overridable Property TipoFile As String = "dettaglio_ticket"
        <UriQueryValueAttribute("ticket")> Public Overridable Property Ticket As String = ""
        Public MustOverride ReadOnly Property GameType As GameType
    End Class
    ''' <summary>
    ''' The PSQF and PSV variants differ only in the GameType they return.
    ''' </summary>
    Friend Class GetTicketPSQF
        Inherits ApiBase
        Public Overrides ReadOnly Property GameType As GameType
            Get
                Return VerificaTicket.GameType.PSQF
            End Get
        End Property
    End Class
    Friend Class GetTicketPSV
        Inherits ApiBase
        Public Overrides ReadOnly Property GameType As GameType
            Get
                Return VerificaTicket.GameType.PSV
            End Get
        End Property
    End Class
End Namespace
