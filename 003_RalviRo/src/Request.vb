''' <summary>
''' What CommunicatorClient.SendRequest sends: kind byte 0.
''' </summary>
Public Class Request
    Inherits MessageObject

    Public Sub New(ByVal outerType As Byte, ByVal flags() As Byte, ByVal flagLength As Int32, ByVal data As String)
        MyBase.New(outerType, 0, flags, flagLength, data)
    End Sub
End Class
