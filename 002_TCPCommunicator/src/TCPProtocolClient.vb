Imports System.Net
Imports System.Net.Sockets

Public Class TCPProtocolClient
    Implements RalviRo.Contracts.IBaseprotocolClient

    Private m_timeout As Integer
    Private m_tcpip As IPAddress
    Private m_port As Integer
    Private m_tcpClient As TcpClient

    ''' <summary>
    ''' Port 0 passes the range check, and the timeout is stored unchecked; CreateBaseConnection
    ''' later applies it as both the send and the receive timeout in milliseconds.
    ''' </summary>
    Public Sub New(ip As IPAddress, port As Integer, timeout As Integer)
        If ip Is Nothing Then
            Throw New ArgumentNullException("ip must not be null")
        End If
        If port < 0 Or port > 65535 Then
            Throw New ArgumentOutOfRangeException("port must be between 0 and 65535")
        End If

        m_tcpip = ip
        m_port = port
        m_timeout = timeout
    End Sub

    ''' <summary>
    ''' Each call builds a new TcpClient and replaces the one held in m_tcpClient, so
    ''' CloseBaseConnection acts only on the most recent connection; a connect failure surfaces as
    ''' BaseProtokolException.
    ''' </summary>
    Public Function CreateBaseConnection() As RalviRo.Contracts.BaseprotocolStream Implements RalviRo.Contracts.IBaseprotocolClient.CreateBaseConnection
        m_tcpClient = New TcpClient()
        m_tcpClient.SendTimeout = m_timeout
        m_tcpClient.ReceiveTimeout = m_timeout

        Try
            m_tcpClient.Connect(m_tcpip, m_port)
        Catch ex As System.Net.Sockets.SocketException
            Throw New RalviRo.Contracts.BaseProtokolException("error establishing connection", ex)
        End Try

        Return New TCPProtocolStream(m_tcpClient, m_tcpClient.GetStream())
    End Function


    ''' <summary>
    ''' Requires a prior CreateBaseConnection, since m_tcpClient is Nothing until then.
    ''' </summary>
    Public Sub CloseBaseConnection() Implements RalviRo.Contracts.IBaseprotocolClient.CloseBaseConnection
        m_tcpClient.Close()
    End Sub
End Class
