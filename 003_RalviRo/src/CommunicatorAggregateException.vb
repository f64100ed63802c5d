''' <summary>
''' CommunicatorClient throws this to pair a stream-state exception with the error that stopped a
''' stage.
''' </summary>
Public Class CommunicatorAggregateException : Inherits AggregateException
    Public Sub New(message As String, innerExceptions As IEnumerable(Of Exception))
        MyBase.New(message, innerExceptions)
    End Sub
End Class
