' Reads bytes from a BaseprotocolStream and turns every failure into a ByteReaderException. Each
' read method goes through Read_Internal, which checks that a stream is set and readable and then
' calls the overridable ReadBasic. ReadExact, ReadAll, TryReadInt32 and ReadSingleByte then judge
' the length of what came back. ReadBasic stops as soon as the stream reports no data available,
' so a read can return fewer bytes than were asked for.
Imports System.IO
Imports RalviRo.Contracts

Public MustInherit Class ByteReaderBase

    Private _stream As BaseprotocolStream

    Protected Sub New(stream As BaseprotocolStream)
        _stream = stream
    End Sub

    Friend Function GetStream() As BaseprotocolStream
        Return _stream
    End Function

    Private Function Read_Internal(toBeRead As Integer) As Byte()
        If GetStream() IsNot Nothing Then
            If GetStream().CanRead Then
                Try
                    ' Any exception from ReadBasic is wrapped here as the inner exception,
                    ' including a ByteReaderException thrown by an override.
                    Read_Internal = ReadBasic(GetStream(), toBeRead)
                Catch ex As Exception
                    Throw New ByteReaderException("Error reading.", ex)
                End Try
            Else
                Throw New ByteReaderException("Cannot read from stream.")
            End If
        Else
            Throw New ByteReaderException("No Stream defined.")
        End If
    End Function

    Protected Overridable Function ReadBasic(stream As BaseprotocolStream, length As Integer) As Byte()
        'standard read as user would do, could be overriden but as example
        Dim list As New List(Of Byte)
        ' leaveOpen is True, so disposing the reader leaves the stream open for later reads.
        Using reader As New BinaryReader(stream, MessageIOBase.Encoding, True)
            Dim counted As Integer = 0
            ' The loop tests its condition after the first pass, so one ReadByte is always tried
            ' and the result holds at least one byte. It stops at length bytes or when no data is
            ' available.
            Do
                list.Add(reader.ReadByte)
                counted += 1
            Loop While stream.DataAvailable And counted < length
        End Using
        Return list.ToArray
    End Function

    Friend Function ReadExact(toBeRead As Integer) As Byte()
        Dim buffer As Byte() = Read_Internal(toBeRead)
        ' The loop never returns more than toBeRead bytes, so this passes only on an exact count.
        If toBeRead <= buffer.Length Then
            Return buffer
        Else
            Throw New ByteReaderException(String.Format("Read too little ({0}/{1}) bytes while waiting.", buffer.Length, toBeRead))
        End If
    End Function

    Friend Function ReadAll(toBeRead As Integer, ByRef isComplete As Boolean) As Byte()
        ' With Integer.MaxValue the loop drains everything available. For example, asking for 10
        ' and receiving 12 gives isComplete False.
        Dim buffer As Byte() = Read_Internal(Integer.MaxValue)
        isComplete = (toBeRead = buffer.Length)
        Return buffer
    End Function

    Friend Function TryReadInt32(ByRef value As Integer) As Boolean
        Dim buffer As Byte() = Read_Internal(4)
        If buffer.Length = 4 Then
            ' BitConverter uses the machine's byte order.
            value = BitConverter.ToInt32(buffer, 0)
            Return True
        Else
            Return False
        End If
    End Function

    Friend Function ReadSingleByte() As Byte
        ' Indexing is safe because Read_Internal either throws or returns at least one byte.
        Return Read_Internal(1)(0)
    End Function

End Class
