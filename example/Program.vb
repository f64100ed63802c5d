Imports System.Net
Imports RalviRo
Imports TCPCommunicator

''' <summary>
''' Starts a CommunicatorServer on TCP, sends two requests and one of a type that no server handler
''' has, then stops the server. Usage: Example.exe PORT
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        Dim port As Integer = Integer.Parse(args(0))
        Dim server As New CommunicatorServer(New TCPProtocolServer(IPAddress.Loopback, port, 5000),
                                             Sub(msg As String) Return,
                                             Sub(ex As Exception) Console.WriteLine("server error: " & ex.Message))
        server.AddMsgHandler(New GreetingHandler())
        server.RunServer()

        Dim client As New CommunicatorClient(New TCPProtocolClient(IPAddress.Loopback, port, 5000))
        client.AddMsgHandler(New GreetingHandler())
        client.SendRequest(New Request(GreetingHandler.HandlerType, {1}, 1, "Alice"), Nothing)
        client.SendRequest(New Request(GreetingHandler.HandlerType, {2}, 1, "Bob"), Nothing)
        Try
            client.SendRequest(New Request(99, Nothing, 0, "nobody handles this"), Nothing)
        Catch ex As Exception
            Console.WriteLine("SendRequest threw " & ex.GetType().Name & ": " & ex.Message)
        End Try

        server.StopServer()
        server.Dispose()
    End Sub

    ''' <summary>
    ''' Answers a request with a greeting; on the client it prints what comes back.
    ''' </summary>
    Private Class GreetingHandler
        Inherits MessageHandlerSpecific

        Public Const HandlerType As Byte = 1

        Public Sub New()
            MyBase.New(HandlerType, 1, 1, 0, 2000, Sub(ex As Exception) Console.WriteLine("handler error: " & ex.Message))
        End Sub

        Protected Overrides Function HandleRequest(ByVal flags() As Byte, ByVal data As String, ByRef stream As Contracts.BaseprotocolStream, ByRef err As Exception) As ResponseBase
            Return New ResponseBase(Type, 1, flags, 1, "Hello, " & data)
        End Function

        Protected Overrides Function HandleResponse(ByVal flags() As Byte, ByVal data As String, ByRef stream As Contracts.BaseprotocolStream, ByRef err As Exception) As ResponseBase
            Console.WriteLine("client received: " & data & " (flags " & flags(0) & ")")
            Return Nothing
        End Function

        Protected Overrides Function HandleError(ByVal flags() As Byte, ByVal data As String, ByRef err As Exception) As ResponseBase
            Console.WriteLine("client received an error response")
            Return Nothing
        End Function

        Protected Overrides Function CreateErrorResponse(ByVal message As String, ByVal ex As Exception) As ErrorResponse
            Return New GreetingError(Type, message)
        End Function
    End Class

    Private Class GreetingError
        Inherits ErrorResponse

        Public Sub New(ByVal type As Byte, ByVal message As String)
            MyBase.New(type, Nothing, 0, message)
        End Sub
    End Class
End Module
