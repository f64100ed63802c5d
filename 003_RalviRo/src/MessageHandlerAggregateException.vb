''' <summary>
''' The exception that is thrown when a multiple errors occur.
''' </summary>
Public Class MessageHandlerAggregateException
    Inherits AggregateException

    ''' <summary>
    ''' Keeps both the failure and the exception built while closing the stream.
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal innerExceptions As IEnumerable(Of Exception))
        MyBase.New(message, innerExceptions)
    End Sub
End Class
