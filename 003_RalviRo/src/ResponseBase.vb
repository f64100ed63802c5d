''' <summary>
''' What a handler returns; the server writes it back to the client.
''' </summary>
Public Class ResponseBase
    Inherits MessageObject

    Public Sub New(ByVal outerType As Byte, ByVal innerType As Byte, ByVal flags() As Byte, ByVal flagLength As Int32, ByVal data As String)
        MyBase.New(outerType, innerType, flags, flagLength, data)
    End Sub
End Class
