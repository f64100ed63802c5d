''' <summary>
''' The library's own error responses, sent with type byte 255 and no flags.
''' </summary>
Public Class RalviRo_ServerErrorResponse
    Inherits ErrorResponse

    Public Sub New(ByVal message As String)
        MyBase.New(255, Nothing, 0, message)
    End Sub
End Class

Public Class RalviRo_ClientErrorResponse
    Inherits ErrorResponse

    Public Sub New(ByVal message As String)
        MyBase.New(255, Nothing, 0, message)
    End Sub
End Class
