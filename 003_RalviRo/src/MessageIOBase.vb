' Holds what both sides of the message format share: MaxMsgLength, the largest text byte count
' ReadMSGLength accepts, and the text encoding. Its error helpers close the stream after a failed
' read and return a MessageHandlerException whose message depends on whether data was still
' waiting.
Imports System.IO

''' <summary>
''' Constants for handling messagetransmissions
''' </summary>
Public Class MessageIOBase
#Region "Client Access"
    ''' <summary>The maximum length of a response/request in byte</summary> 
    ''' <remarks>Nobody can use a MSGLength > MaxMsgLength, ever!</remarks>
    Public Const MaxMsgLength As Int32 = 1024 * 1024

    ''' <summary>
    ''' Encoding.Unicode is UTF-16 little-endian, so every character of a message text takes two or
    ''' four bytes.
    ''' </summary>
    Private Shared _ralviro_encoding As System.Text.Encoding = System.Text.Encoding.Unicode

    Friend Sub New()
    End Sub

    Public Shared ReadOnly Property Encoding As System.Text.Encoding
        Get
            Return _ralviro_encoding
        End Get
    End Property
#End Region 'Client Access

#Region "Error Handling"

    ''' <summary>
    ''' Closes the given stream before returning, so the stream cannot be used after this.
    ''' </summary>
    Friend Function CreateStreamException(ByVal stream As Stream) As MessageHandlerException
        If stream IsNot Nothing Then
            stream.Close()
            Return New MessageHandlerException("{8B32B8EE-C386-4CCD-84A2-E0A6E10144CC}")
        Else
            Return New MessageHandlerException("Error creating Access-Stream to Client")
        End If
    End Function
    ''' <summary>
    ''' When data is waiting it is read with GuardedByteReader and discarded; the Finally closes the
    ''' stream on every path, including the returns inside Try, so the caller cannot reuse it
    ''' afterwards.
    ''' </summary>
    Friend Function CreateProtocolStreamException(ByVal stream As Contracts.BaseprotocolStream) As MessageHandlerException
        If stream IsNot Nothing Then
            Dim arData As Byte() = Nothing
            Try
                ' Read the message
                Try
                    Dim streamReader As New GuardedByteReader(stream)
                    If stream.DataAvailable Then
                        arData = streamReader.ReadAll(0, False)
                        Return New MessageHandlerException("{551E5C7B-7256-42A9-B953-D943767B0DBB}")
                    Else
                        Return New MessageHandlerException("{2E85AE91-F41A-433E-B8D5-E0C9E37921D3}")
                    End If
                Catch ex As ByteReaderException
                    If arData IsNot Nothing Then
                        Return New MessageHandlerException("{E571A315-38C1-469C-AC16-521F3AE1582C}", ex)
                    Else
                        Return New MessageHandlerException("{1C2DE3C5-F333-4216-80D4-1630323C7AA8}", ex)
                    End If
                End Try

            Finally
                If stream IsNot Nothing Then stream.Close()
            End Try
        Else
            Return New MessageHandlerException("{C339C942-8323-4636-AC1C-272B4336ED7B}")
        End If
    End Function
#End Region 'Error Handling
End Class
