Namespace Contracts

    ''' <summary>
    ''' The exception that a transport throws when it fails.
    ''' </summary>
    Public Class BaseProtokolException : Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class
End Namespace
