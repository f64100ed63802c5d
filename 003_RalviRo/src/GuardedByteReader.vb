' A reader that fails at once with ByteReaderException when the stream reports no data, instead of
' trying the base class's first ReadByte. Otherwise it reads exactly like the base.
Imports RalviRo.Contracts

Friend NotInheritable Class GuardedByteReader : Inherits RalviRo.ByteReaderBase

    Public Sub New(stream As BaseprotocolStream)
        MyBase.New(stream)
    End Sub

    Protected Overrides Function ReadBasic(stream As BaseprotocolStream, length As Integer) As Byte()
        Dim data As Byte()
        If stream.DataAvailable Then
            data = MyBase.ReadBasic(stream, length)
        Else
            ' Read_Internal wraps this in a further "Error reading." ByteReaderException.
            Throw New RalviRo.ByteReaderException("No data available.")
        End If
        Return data
    End Function

End Class
