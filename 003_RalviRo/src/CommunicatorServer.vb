' Runs a request loop over a Contracts.IBaseprotocolServer that serves one client stream at a
' time. RunServer starts the server and awaits ListenLoop on the thread pool, and StopServer ends
' that loop by cancelling the shared CancellationTokenSource. Each ListenLoop pass accepts a
' stream, reads one message with the base class ReadMessage, writes the response with WriteMessage
' and disposes the stream. RunServer sets and clears _isRunning, while StopServer polls it through
' WaitWhileRunning and clears it itself after the timeout. All log output goes to the two
' delegates given to the constructor.
Imports System.Threading

''' <summary>
''' Listens for incoming requests and dispatches when a request arrives
''' </summary>
Public Class CommunicatorServer
    Inherits CommunicatorBase
    Implements System.IDisposable

    ''' <summary>
    ''' Cancelling this source makes the token wait in ListenLoop throw OperationCanceledException,
    ''' which is the way the loop ends. RunServer replaces a cancelled one, so the server can start
    ''' again.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    Private _isRunning As Boolean = False
    ''' <summary>
    ''' Milliseconds StopServer waits for RunServer to clear _isRunning, polled every 100 ms.
    ''' </summary>
    Private _stopTimeout As Int32 = 2000

#Region "Logging"
    Public Delegate Sub Communicator_HandleLog(ByVal msg As String)
    Public Delegate Sub Communicator_HandleException(ByVal ex As Exception)
    Private _handleLog As Communicator_HandleLog
    Private _handleException As Communicator_HandleException
#Region "Raise events via these commands"
    Private Sub Log(ByVal msg As String)
        _handleLog(msg)
    End Sub
    Private Sub Log(ByVal ex As Exception)
        _handleException(ex)
    End Sub

    Private _disposed As Boolean
#End Region 'Raise events via these commands
#End Region 'Logging

    Private _server As Contracts.IBaseprotocolServer
    Public Sub New(ByVal server As Contracts.IBaseprotocolServer, ByVal HandleLog As Communicator_HandleLog, ByVal HandleException As Communicator_HandleException)
        MyBase.New(New Int32(0) {})
        _handleLog = HandleLog
        _handleException = HandleException
        _server = server
        _cancellation = New CancellationTokenSource
    End Sub

    ''' <summary>
    ''' As an Async Sub it cannot be awaited: it returns to the caller at the first Await, and
    ''' exceptions thrown after that go to the synchronization context.
    ''' </summary>
    Public Async Sub RunServer()
        If Not _isRunning Then
            Try
                _isRunning = True
                ' A source cancelled by an earlier StopServer stays cancelled, so a restart needs
                ' a fresh one or ListenLoop would stop at once.
                If _cancellation.IsCancellationRequested Then _cancellation = New CancellationTokenSource
                _server.Start()
                Log("{012CD7E6-39B0-426D-A13D-4DE550D79BB1}")

                Await Task.Run(AddressOf ListenLoop)
                _server.Stop()
                Log("{BB18CA55-97E2-4394-8554-5A5FEFBB03CD}")
                _isRunning = False
            Catch ex As Exception
                _isRunning = False
                ' If stopping also fails, both exceptions are thrown together, the stop failure
                ' first.
                Try
                    If _server IsNot Nothing Then
                        _server.Stop()
                    End If
                    _server = Nothing
                Catch exLocal As Exception
                    Throw New CommunicatorAggregateException("{35607E73-4D32-4048-A763-F4DBD028C7CF}", {exLocal, ex})
                End Try
                Throw New CommunicatorException("{59447BA0-1DB8-413F-80AF-A6FEA7E0634B}", ex)
            End Try
        Else
            Throw New CommunicatorException("{863B24F8-BB58-4174-AC50-D4E0A2CBEAFB}")
        End If
    End Sub

    Public Sub StopServer()
        Log("{015C98CA-F56F-4C0C-9592-DB4D6CB15998}")
        If _isRunning Then
            Log("{D9144C30-FEDC-4319-BB3C-6F77532BFF4A}")
            _cancellation.Cancel(True)
            ' True means the timeout ran out with RunServer still marked running; the server
            ' reference and the flag are then cleared here.
            If WaitWhileRunning(_stopTimeout, 100, _isRunning) Then
                Log($"{{9C12606F-C0B2-4DE0-915A-B05F4D060FEC}}{_stopTimeout}")
                _server = Nothing
                _isRunning = False
            End If
        Else
            Log("{0F23C114-9B3F-4C35-8FA2-79AB4846F8C3}")
        End If
    End Sub

    Private Sub ListenLoop()
        Dim keepListening As Boolean = True
        Dim acceptTask As Task(Of Contracts.BaseprotocolStream)
        Do While keepListening
            ' The accept runs on its own task so the wait below can be cancelled; cancelling ends
            ' only the wait, not the AcceptClient call.
            acceptTask = Task.Run(Function() _server.AcceptClient)

            Try
                acceptTask.Wait(_cancellation.Token)
                ' Reading Result on a faulted task throws AggregateException, which the general
                ' Catch logs before the next accept.
                Using stream As Contracts.BaseprotocolStream = acceptTask.Result
                    If acceptTask.IsCompleted Then
                        If stream IsNot Nothing Then

                            ' A Stream arrived, handle received data.
                            Dim exReadMsg As Exception = Nothing
                            Dim response As ResponseBase = ReadMessage(stream, exReadMsg)

                            ' A read failure is logged, but the response ReadMessage returned is
                            ' still written back.
                            If exReadMsg IsNot Nothing Then
                                Log(exReadMsg)
                            End If
                            Try
                                WriteMessage(response, stream)
                            Catch exWriteMsg As Exception
                                Log(exWriteMsg)
                            End Try
                        Else
                            Log(New CommunicatorException("{0ADCF434-0696-44A3-869E-510004AF6C17}"))
                        End If
                    ElseIf acceptTask.IsCanceled Then
                        keepListening = False
                    ElseIf acceptTask.IsFaulted Then
                        Log(New CommunicatorException("{CA0981FC-59FD-47FB-A133-2C9D4ECF1694}", acceptTask.Exception))
                    Else
                        Log(New NotImplementedException("{29E9AC32-A91D-4CBF-8BD9-15EB5C2044E8}"))
                    End If
                End Using
            Catch exOperationCancelled As OperationCanceledException
                keepListening = False
            Catch ex As Exception
                Log(New Exception("{FB7AC45C-9176-482B-A015-9E2F0935035C}", ex))
            End Try
        Loop
    End Sub

    Protected Overrides Function CreateErrorResponse(message As String) As ErrorResponse
        Return New RalviRo_ServerErrorResponse(message)
    End Function

    ''' <summary>
    ''' Sleeps in steps of intervall until isRunning turns false or the summed sleep reaches
    ''' timeout, and returns True only on timeout. Example: timeout 2000 and intervall 100 with the
    ''' flag cleared during the 8th sleep gives counter 800 and False; a flag never cleared gives
    ''' counter 2000 and True.
    ''' </summary>
    Private Function WaitWhileRunning(ByVal timeout As Integer, ByVal intervall As Integer, ByRef isRunning As Boolean) As Boolean
        Dim counter As Integer = 0
        Do While counter < timeout And isRunning
            counter += intervall
            Threading.Thread.Sleep(intervall)
        Loop

        If counter < timeout Then
            Return False
        Else
            Return True
        End If
    End Function

#Region "IDisposable Support"

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' StopServer must run before the token source is disposed because it cancels it; _disposed
        ' is set even when disposing is False.
        If Not _disposed Then
            If disposing Then
                StopServer()
                _cancellation.Dispose()
            End If
        End If
        _disposed = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region
End Class
