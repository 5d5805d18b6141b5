Namespace Communication.Protocol.Zalvonex.WalletWebApi

    ''' <summary>
    ''' The service a request is posted to; its name goes into the URL path.
    ''' </summary>
    Public Enum WalletWebApiService
        AccountService
        AccountAdminService
    End Enum

    ' The values below go out as numbers in the JSON, except OperationCode, which is sent by name.

    Public Enum ServiceType
        Unknown = 0
        PSQF = 1
        PSV = 2
    End Enum

    Public Enum OperationCode
        SPORTBET = 1
        VIRTUABET = 2
    End Enum

    Public Enum GameMode
        Unknown = 0
    End Enum

    Public Enum TicketStateForEntity
        Open = 1
        Closed = 2
        Cancelled = 3
    End Enum

    Public Enum EntityType
        Voucher = 1
    End Enum

    Public Enum ContextType
        Terrestrial = 1
    End Enum

    ''' <summary>
    ''' No member is 0: 0 stands for "no state" where a state is optional.
    ''' </summary>
    Public Enum EntityState
        Active = 1
        Suspended = 2
        Revoked = 3
    End Enum

    Public Enum EntityStateOperation
        Suspend = 1
        Reactivate = 2
    End Enum

    Public Enum AuthotiryTagType
        Terminal = 1
    End Enum

End Namespace
