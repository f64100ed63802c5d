''' <summary>
''' One message: handler type byte, kind byte (0 request, 1 response, 255 error), flag bytes and text.
''' </summary>
Public MustInherit Class MessageObject

    Public ReadOnly Property OuterType As Byte
    Public ReadOnly Property InnerType As Byte
    ''' <summary>
    ''' Exactly flagLength bytes, or Nothing for a flag length of 0.
    ''' </summary>
    Public ReadOnly Property Flags As Byte()
    Public ReadOnly Property Data As String

    ''' <summary>
    ''' Flags are cut or padded with zeros to flagLength bytes.
    ''' </summary>
    Protected Sub New(ByVal outerType As Byte, ByVal innerType As Byte, ByVal flags() As Byte, ByVal flagLength As Int32, ByVal data As String)
        Dim ex As Exception = Nothing
        If Not ValidateFlagLength(flagLength, ex) Then Throw ex
        Me.OuterType = outerType
        Me.InnerType = innerType
        Me.Data = data
        If flagLength > 0 Then
            Me.Flags = New Byte(flagLength - 1) {}
            If flags IsNot Nothing Then Array.Copy(flags, Me.Flags, Math.Min(flags.Length, flagLength))
        End If
    End Sub

    ''' <summary>
    ''' A flag length is valid from 0 up to MaxMsgLength bytes.
    ''' </summary>
    Public Shared Function ValidateFlagLength(ByVal length As Int32, ByRef exception As Exception) As Boolean
        If length < 0 OrElse length > MessageIOBase.MaxMsgLength Then
            exception = New ArgumentOutOfRangeException(NameOf(length), length, Nothing)
            Return False
        End If
        Return True
    End Function
End Class
