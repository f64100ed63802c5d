''' <summary>
''' The exception for every reader failure. Its constructors are Friend, so only this assembly can
''' raise it.
''' </summary>
Public Class ByteReaderException : Inherits Exception
    Friend Sub New(message As String)
        MyBase.New(message)
    End Sub
    Friend Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
