Namespace IO.FileSystem.Logger
    ''' <summary>
    ''' A class that writes its operations to a Logger handed in by its caller.
    ''' </summary>
    Public Interface ILogger
        ReadOnly Property Logger As Logger
        Sub SetLogger(logger As Logger)
    End Interface
End Namespace
