Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports RalviRo
Imports RalviRo.Contracts
Imports TCPCommunicator
Imports Xunit

Public Class CommunicatorTests

    Private Const TypeByte As Byte = 7

    ''' <summary>
    ''' Records what reaches it; HandleRequest answers with the flags and the text reversed.
    ''' </summary>
    Private Class RecordingHandler
        Inherits MessageHandlerSpecific

        Public Received As New List(Of String)
        Public ReceivedFlags() As Byte
        Public Errors As Integer
        Private _delay As Integer

        Public Sub New(Optional ByVal callTimeout As Integer = 5000, Optional ByVal delay As Integer = 0)
            MyBase.New(TypeByte, 1, 1, 0, callTimeout, Sub(ex As Exception) Return)
            _delay = delay
        End Sub

        Protected Overrides Function HandleRequest(ByVal flags() As Byte, ByVal data As String, ByRef stream As BaseprotocolStream, ByRef err As Exception) As ResponseBase
            Thread.Sleep(_delay)
            Received.Add(data) : ReceivedFlags = flags
            Return New ResponseBase(TypeByte, 1, flags, 1, StrReverse(data))
        End Function

        Protected Overrides Function HandleResponse(ByVal flags() As Byte, ByVal data As String, ByRef stream As BaseprotocolStream, ByRef err As Exception) As ResponseBase
            Received.Add(data) : ReceivedFlags = flags
            Return Nothing
        End Function

        Protected Overrides Function HandleError(ByVal flags() As Byte, ByVal data As String, ByRef err As Exception) As ResponseBase
            Errors += 1
            Return Nothing
        End Function

        Protected Overrides Function CreateErrorResponse(ByVal message As String, ByVal ex As Exception) As ErrorResponse
            Return New TestError(message)
        End Function
    End Class

    Private Class GenericHandler
        Inherits MessageHandlerSpecificGeneric(Of String)

        Public Sub New()
            MyBase.New(TypeByte, 1, 1, 0, 5000, Sub(ex As Exception) Return)
        End Sub

        Protected Overrides Function HandleRequest(ByVal flags() As Byte, ByVal data As String, ByRef referenceObject As String, ByRef stream As BaseprotocolStream) As ResponseBase
            referenceObject = data
            Return New ResponseBase(TypeByte, 1, flags, 1, data)
        End Function

        Protected Overrides Function HandleResponse(ByVal flags() As Byte, ByVal data As String, ByRef referenceObject As String, ByRef stream As BaseprotocolStream) As ResponseBase
            Return Nothing
        End Function

        Protected Overrides Function HandleError(ByVal flags() As Byte, ByVal data As String, ByRef referenceObject As String) As ResponseBase
            Return Nothing
        End Function

        Protected Overrides Function CreateErrorResponse(ByVal message As String, ByVal ex As Exception) As ErrorResponse
            Return New TestError(message)
        End Function
    End Class

    Private Class TestError
        Inherits ErrorResponse

        Public Sub New(ByVal message As String)
            MyBase.New(TypeByte, Nothing, 0, message)
        End Sub
    End Class

    ''' <summary>
    ''' Runs what an Async Sub posts at once and drops what it throws, which would otherwise end the
    ''' test process.
    ''' </summary>
    Private Class CatchingContext
        Inherits SynchronizationContext

        Public Overrides Sub Post(ByVal d As SendOrPostCallback, ByVal state As Object)
            Try
                d(state)
            Catch ex As Exception
            End Try
        End Sub
    End Class

    Private ReadOnly _serverErrors As New Concurrent.ConcurrentQueue(Of Exception)

    Friend Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Private Function StartServer(ByVal port As Integer, ByVal handler As MessageHandlerSpecific) As CommunicatorServer
        Dim server As New CommunicatorServer(New TCPProtocolServer(IPAddress.Loopback, port, 5000), Sub(msg As String) Return, Sub(ex As Exception) _serverErrors.Enqueue(ex))
        server.AddMsgHandler(handler)
        server.RunServer()
        Return server
    End Function

    Private Shared Function NewClient(ByVal port As Integer, ByVal handler As MessageHandlerSpecific) As CommunicatorClient
        Dim client As New CommunicatorClient(New TCPProtocolClient(IPAddress.Loopback, port, 5000))
        client.AddMsgHandler(handler)
        Return client
    End Function

    Private Function WaitForServerError() As Exception
        Dim ex As Exception = Nothing
        For i = 1 To 100
            If _serverErrors.TryDequeue(ex) Then Return ex
            Thread.Sleep(50)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes raw bytes to the server and waits for it to close the connection.
    ''' </summary>
    Private Shared Sub SendRaw(ByVal port As Integer, ByVal bytes() As Byte)
        Using tcp As New TcpClient()
            tcp.Connect(IPAddress.Loopback, port)
            tcp.ReceiveTimeout = 5000
            tcp.GetStream().Write(bytes, 0, bytes.Length)
            Try
                tcp.GetStream().Read(New Byte(1023) {}, 0, 1024)
            Catch ex As IOException
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RequestAndResponseReachTheirHandlers()
        Dim port As Integer = FreePort()
        Dim serverHandler As New RecordingHandler()
        Using server As CommunicatorServer = StartServer(port, serverHandler)
            Dim clientHandler As New RecordingHandler()
            NewClient(port, clientHandler).SendRequest(New Request(TypeByte, {5}, 1, "Grüße"), Nothing)
            NewClient(port, clientHandler).SendRequest(New Request(TypeByte, {5}, 1, ""), Nothing)

            Assert.Equal({"Grüße", ""}, serverHandler.Received)
            Assert.Equal({CByte(5)}, serverHandler.ReceivedFlags)
            Assert.Equal({"eßürG", ""}, clientHandler.Received)
            Assert.Equal({CByte(5)}, clientHandler.ReceivedFlags)
        End Using
    End Sub

    <Fact>
    Public Sub ProtocolErrorsReachTheServerCallbackAndTheClient()
        Dim port As Integer = FreePort()
        Using server As CommunicatorServer = StartServer(port, New RecordingHandler())
            ' A type byte that no server handler has.
            Assert.Throws(Of CommunicatorAggregateException)(Sub() NewClient(port, New RecordingHandler()).SendRequest(New Request(99, Nothing, 0, "x"), Nothing))
            Assert.NotNull(WaitForServerError())
            Thread.Sleep(200)
            While _serverErrors.TryDequeue(Nothing) : End While

            ' Kind byte 1 (a response) is not accepted by the server.
            SendRaw(port, {TypeByte, 1, 0, 0, 0, 0, 0})
            Assert.IsType(Of MessageHandlerException)(WaitForServerError())
            Thread.Sleep(200)
            While _serverErrors.TryDequeue(Nothing) : End While

            ' A declared text length past MaxMsgLength.
            Dim tooLong As New List(Of Byte) From {TypeByte, 0, 0}
            tooLong.AddRange(BitConverter.GetBytes(MessageIOBase.MaxMsgLength + 1))
            SendRaw(port, tooLong.ToArray())
            Dim lengthError As Exception = WaitForServerError()
            Assert.IsType(Of MessageHandlerException)(lengthError)
            Assert.Contains((MessageIOBase.MaxMsgLength + 1).ToString(), lengthError.Message)
            Thread.Sleep(200)
            While _serverErrors.TryDequeue(Nothing) : End While

            ' A negative declared text length, followed by one character.
            SendRaw(port, {TypeByte, 0, 0, 255, 255, 255, 255, 65, 0})
            lengthError = WaitForServerError()
            Assert.IsType(Of MessageHandlerException)(lengthError)
            Assert.Contains("-1", lengthError.Message)
        End Using
    End Sub

    <Fact>
    Public Sub HandlerFailuresSendTheHandlersErrorResponse()
        Dim port As Integer = FreePort()
        Using server As CommunicatorServer = StartServer(port, New RecordingHandler(callTimeout:=200, delay:=2000))
            Dim clientHandler As New RecordingHandler()
            NewClient(port, clientHandler).SendRequest(New Request(TypeByte, {0}, 1, "slow"), Nothing)
            Assert.Equal(1, clientHandler.Errors)
            Assert.Empty(clientHandler.Received)
        End Using

        port = FreePort()
        Using server As CommunicatorServer = StartServer(port, New GenericHandler())
            Dim clientHandler As New RecordingHandler()
            NewClient(port, clientHandler).SendRequest(New Request(TypeByte, {0}, 1, "no reference"), Nothing)
            Assert.Equal(1, clientHandler.Errors)
        End Using
    End Sub

    <Fact>
    Public Sub GenericHandlerKeepsTheReplacedReferenceObject()
        Dim port As Integer = FreePort()
        Dim handler As New GenericHandler With {.ReferenceObject = "before"}
        Using server As CommunicatorServer = StartServer(port, handler)
            NewClient(port, New RecordingHandler()).SendRequest(New Request(TypeByte, {0}, 1, "after"), Nothing)
            Assert.Equal("after", handler.ReferenceObject)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectingToAClosedPortThrowsCommunicatorException()
        Dim client As CommunicatorClient = NewClient(FreePort(), New RecordingHandler())
        Assert.Throws(Of CommunicatorException)(Sub() client.SendRequest(New Request(TypeByte, {0}, 1, "x"), Nothing))
    End Sub

    <Fact>
    Public Sub StopServerFreesThePortAndRunServerStartsAgain()
        Dim port As Integer = FreePort()
        Dim handler As New RecordingHandler()
        Dim server As CommunicatorServer = StartServer(port, handler)
        server.StopServer()
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        listener.Stop()

        server.RunServer()
        NewClient(port, New RecordingHandler()).SendRequest(New Request(TypeByte, {0}, 1, "again"), Nothing)
        Assert.Equal({"again"}, handler.Received)
        server.Dispose()
    End Sub

    <Fact>
    Public Sub RunServerStartsAgainAfterTheFirstStartFailed()
        Dim port As Integer = FreePort()
        Dim blocker As New TcpListener(IPAddress.Loopback, port)
        blocker.Start()
        Dim handler As New RecordingHandler()
        Dim previous As SynchronizationContext = SynchronizationContext.Current
        SynchronizationContext.SetSynchronizationContext(New CatchingContext())
        Try
            Using server As CommunicatorServer = StartServer(port, handler)
                blocker.Stop()
                server.RunServer()
                NewClient(port, New RecordingHandler()).SendRequest(New Request(TypeByte, {0}, 1, "second start"), Nothing)
                Assert.Equal({"second start"}, handler.Received)
            End Using
        Finally
            SynchronizationContext.SetSynchronizationContext(previous)
        End Try
    End Sub

    <Fact>
    Public Sub FlagConverterPacksBitsAndDropsTheRest()
        Assert.Equal({CByte(5)}, FlagConverter.GetBytes({True, False, True}, 1))
        Assert.Equal({CByte(255)}, FlagConverter.GetBytes(Enumerable.Repeat(True, 20).ToArray(), 1))
    End Sub

    <Fact>
    Public Sub TcpServerRejectsSecondStartAndStopWhenIdle()
        Dim server As New TCPProtocolServer(IPAddress.Loopback, FreePort(), 1000)
        Assert.Throws(Of BaseProtokolException)(Sub() server.Stop())
        server.Start()
        Assert.Throws(Of BaseProtokolException)(Sub() server.Start())
        server.Stop()
    End Sub
End Class
