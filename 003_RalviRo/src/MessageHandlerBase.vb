''' <summary>
''' Base class for message handlers that turn errors into error responses.
''' </summary>
Public MustInherit Class MessageHandlerBase
    Inherits MessageIOBase

    ''' <summary>
    ''' Each subclass decides which concrete ErrorResponse type is sent back.
    ''' </summary>
    Protected MustOverride Function CreateErrorResponse(ByVal message As String, ByVal ex As Exception) As ErrorResponse

    ''' <summary>
    ''' A Friend constructor limits direct subclasses to this assembly.
    ''' </summary>
    Friend Sub New()
    End Sub

    Protected Function ConvertErrorResponseToString(ByVal message As String, ByVal ex As Exception) As String
        Dim details As String
        If ex IsNot Nothing Then
            details = String.Format("", ex.ToString())
        Else
            details = ""
        End If
        Return String.Format("", message, details)
    End Function
End Class
