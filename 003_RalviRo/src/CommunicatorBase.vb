' A shared base for communicators. The constructor builds a MessageHandlerGeneral from the
' subclass's CreateErrorResponse and the inner types it handles, along with a MessageWriter.
' Subclasses register handlers through AddMsgHandler, send with WriteMessage, and receive with
' ReadMessage, which reports failures through err.
Imports System.IO
Imports RalviRo.Contracts

Public MustInherit Class CommunicatorBase

    Protected _MessageHandlerGeneral As MessageHandlerGeneral
    Protected _MessageWriter As MessageWriter

    Protected Sub New(handledInnerTypes As Integer())
        ' The delegate binds to the derived override, so each subclass supplies its own error
        ' response type.
        _MessageHandlerGeneral = New MessageHandlerGeneral(AddressOf CreateErrorResponse, handledInnerTypes)
        _MessageWriter = New MessageWriter
    End Sub

    Protected MustOverride Function CreateErrorResponse(message As String) As ErrorResponse

    Public Sub AddMsgHandler(msgHandler As MessageHandlerSpecific)
        _MessageHandlerGeneral.Register(msgHandler)
    End Sub

    Protected Function ReadMessage(stream As BaseprotocolStream, ByRef err As Exception) As ResponseBase
        Return _MessageHandlerGeneral.HandleMessage(stream, err)
    End Function

    Protected Sub WriteMessage(message As MessageObject, stream As Stream)
        _MessageWriter.WriteMessage(message, stream)
    End Sub

    ''' <summary>
    ''' The stream is ByRef, so a callback may replace the stream that later steps use.
    ''' </summary>
    Public Delegate Sub StreamCallback(ByRef stream As BaseprotocolStream)

End Class
