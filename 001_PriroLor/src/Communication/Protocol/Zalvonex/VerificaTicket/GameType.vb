Namespace Communication.Protocol.Zalvonex.VerificaTicket
    ''' <summary>
    ''' The game a ticket belongs to; each has its own server address.
    ''' </summary>
    Public Enum GameType
        PSQF = 1
        PSV = 2
    End Enum
End Namespace
