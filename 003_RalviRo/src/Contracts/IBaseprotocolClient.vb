Namespace Contracts

    ''' <summary>
    ''' Client side of a transport: opens one connection per request and closes it again.
    ''' </summary>
    Public Interface IBaseprotocolClient
        Function CreateBaseConnection() As BaseprotocolStream
        Sub CloseBaseConnection()
    End Interface
End Namespace
