''' <summary>
''' Represents an Error that occured.
''' </summary>
Public MustInherit Class ErrorResponse
    Inherits ResponseBase

    Public Sub New(ByVal outerType As Byte, ByVal flags() As Byte, ByVal flagLength As Integer, ByVal data As String)
        ' The second base argument is fixed at 255, the type byte that HandleMessage routes to
        ' ReadError.
        MyBase.New(outerType, 255, flags, flagLength, data)
    End Sub
End Class
