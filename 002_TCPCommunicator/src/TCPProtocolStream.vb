Imports System.Net.Sockets

Public Class TCPProtocolStream
    Inherits RalviRo.Contracts.BaseprotocolStream

    Private m_stream As NetworkStream
    Private m_tcpClient As TcpClient
    ''' <summary>
    ''' Makes Close idempotent: only the first call closes the client and raises OnClose.
    ''' </summary>
    Private m_isClosed As Boolean = False

    Public Sub New(client As TcpClient, stream As NetworkStream)
        MyBase.New(stream)
        m_stream = stream
        m_tcpClient = client
    End Sub

    Public ReadOnly Property isClosed As Boolean
        Get
            Return m_isClosed
        End Get
    End Property

    ''' <summary>
    ''' The flag is set before OnClose runs, so a handler that calls Close again does nothing.
    ''' </summary>
    Public Overrides Sub Close()
        If Not m_isClosed Then
            m_tcpClient.Close()
            m_isClosed = True
            OnClose()
        End If
    End Sub

    ''' <summary>
    ''' Reports only whether bytes are already buffered for reading; it does not block.
    ''' </summary>
    Public Overrides ReadOnly Property DataAvailable As Boolean
        Get
            Return m_stream.DataAvailable
        End Get
    End Property
End Class
