''' <summary>
''' The exception that is thrown when the MessageHandler has an error.
''' </summary>
Public Class MessageHandlerException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    ''' <summary>
    ''' The inner exception usually comes from CreateProtocolStreamException and describes the
    ''' stream state.
    ''' </summary>
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
