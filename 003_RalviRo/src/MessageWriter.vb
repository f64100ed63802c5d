Imports System.IO

''' <summary>
''' Writes a message in the order MessageHandlerGeneral reads it back.
''' </summary>
Public Class MessageWriter
    Inherits MessageIOBase

    ''' <summary>
    ''' Type byte, kind byte, flag bytes, Int32 byte length of the text in BitConverter's order,
    ''' then the text, all in one write.
    ''' </summary>
    Public Sub WriteMessage(ByVal message As MessageObject, ByVal stream As Stream)
        Dim text() As Byte = Encoding.GetBytes(If(message.Data, String.Empty))
        Dim buffer As New List(Of Byte) From {message.OuterType, message.InnerType}
        If message.Flags IsNot Nothing Then buffer.AddRange(message.Flags)
        buffer.AddRange(BitConverter.GetBytes(text.Length))
        buffer.AddRange(text)
        stream.Write(buffer.ToArray(), 0, buffer.Count)
        stream.Flush()
    End Sub
End Class
