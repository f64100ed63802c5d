' Sends one request per call over a fresh connection. The steps are: connect, write the request,
' optionally hand the stream to a caller's callback, then read the response. The connection is
' closed on every path. Each step that fails is rethrown with its own message. After connecting,
' the step's error is bundled with a stream-state exception from the handler.
Imports System.IO
Imports RalviRo.Contracts

Public Class CommunicatorClient : Inherits CommunicatorBase

    Private connection As IBaseprotocolClient

    Public Sub New(client As IBaseprotocolClient)
        MyBase.New(New Integer() {1, 255})
        connection = client
    End Sub

    Public Sub SendRequest(request As Request, streamUse As StreamCallback)
        SendRequest_internal(request, streamUse)
    End Sub

    Private Sub SendRequest_internal(request As Request, streamUse As StreamCallback)
        Try
            Dim stream As BaseprotocolStream = Nothing
            Try
                stream = connection.CreateBaseConnection
            Catch ex As Exception
                Throw New CommunicatorException("Error while connecting to server.", ex)
            End Try

            Try
                WriteMessage(request, stream)
            Catch ex As Exception
                Throw New CommunicatorAggregateException("Error while writing request.", New Exception() {_MessageHandlerGeneral.CreateStreamException(stream), ex})
            End Try

            If streamUse IsNot Nothing Then
                Try
                    ' The local stream is passed ByRef, so a callback that swaps it changes which
                    ' stream the response is read from.
                    streamUse(stream)
                Catch ex As Exception
                    Throw New CommunicatorAggregateException("Error using stream.", New Exception() {_MessageHandlerGeneral.CreateStreamException(stream), ex})
                End Try
            End If

            Dim err As Exception = Nothing
            Try
                ' The returned response is discarded. Only exceptions and errors reported through
                ' err reach the caller.
                ReadMessage(stream, err)
            Catch ex As Exception
                Throw New CommunicatorAggregateException("Error while reading response.", New Exception() {_MessageHandlerGeneral.CreateStreamException(stream), ex})
            End Try
            If err IsNot Nothing Then Throw New CommunicatorAggregateException("Error while reading response.", New Exception() {_MessageHandlerGeneral.CreateStreamException(stream), err})

        Finally
            ' This also runs when CreateBaseConnection itself threw.
            connection.CloseBaseConnection()
        End Try
    End Sub

    Protected Overrides Function CreateErrorResponse(message As String) As ErrorResponse
        Return New RalviRo_ClientErrorResponse(message)
    End Function

End Class
