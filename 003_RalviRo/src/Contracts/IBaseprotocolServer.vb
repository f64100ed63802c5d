Namespace Contracts

    ''' <summary>
    ''' Server side of a transport: listens between Start and Stop and hands over each accepted
    ''' connection as a stream.
    ''' </summary>
    Public Interface IBaseprotocolServer
        Event ConnectionClosed(ByVal sender As Object, ByVal e As EventArgs)
        Sub Start()
        Sub [Stop]()
        Function AcceptClient() As BaseprotocolStream
    End Interface
End Namespace
