''' <summary>
''' CommunicatorClient throws this when connecting fails, carrying the original error inside.
''' </summary>
Public Class CommunicatorException : Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
