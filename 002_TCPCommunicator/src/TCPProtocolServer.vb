Imports System.Net
Imports System.Net.Sockets

Public Class TCPProtocolServer
    Implements RalviRo.Contracts.IBaseprotocolServer

    Private m_timeout As Integer
    Private m_tcpip As IPAddress
    Private m_port As Integer
    Private m_tcpListener As TcpListener
    ''' <summary>
    ''' Pairs Start and Stop: Start throws while it is True and Stop throws while it is False.
    ''' </summary>
    Private m_isListening As Boolean = False

    Public Event ConnectionClosed As RalviRo.Contracts.IBaseprotocolServer.ConnectionClosedEventHandler Implements RalviRo.Contracts.IBaseprotocolServer.ConnectionClosed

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
    ''' A new listener is created on every start, and the flag is set only after the listener starts
    ''' without error. If starting fails, the server stays marked as stopped and Start can be called
    ''' again.
    ''' </summary>
    Public Sub Start() Implements RalviRo.Contracts.IBaseprotocolServer.Start
        If Not m_isListening Then
            m_tcpListener = New TcpListener(m_tcpip, m_port)
            Try
                m_tcpListener.Start()
            Catch ex As System.Net.Sockets.SocketException
                Throw New RalviRo.Contracts.BaseProtokolException("error starting server", ex)
            End Try
            m_isListening = True
        Else
            Throw New RalviRo.Contracts.BaseProtokolException("error server already running")
        End If
    End Sub

    ''' <summary>
    ''' After a successful stop, the listener is discarded, so the next Start binds a fresh one to
    ''' the same address and port.
    ''' </summary>
    Public Sub [Stop]() Implements RalviRo.Contracts.IBaseprotocolServer.Stop
        If m_isListening Then
            Try
                m_tcpListener.Stop()
            Catch ex As System.Net.Sockets.SocketException
                Throw New RalviRo.Contracts.BaseProtokolException("error stopping server", ex)
            End Try
            m_tcpListener = Nothing
            m_isListening = False
        Else
            Throw New RalviRo.Contracts.BaseProtokolException("tcp server not running")
        End If
    End Sub


    ''' <summary>
    ''' Private, but callers reach it through IBaseprotocolServer; it blocks until a client
    ''' connects, then gives that connection the same send and receive timeout. AcceptTcpClient
    ''' raises InvalidOperationException when the listener is not started, reported here as "no
    ''' client found".
    ''' </summary>
    Private Function AcceptClient() As RalviRo.Contracts.BaseprotocolStream Implements RalviRo.Contracts.IBaseprotocolServer.AcceptClient
        Dim acceptedTcp As TcpClient
        Try
            acceptedTcp = m_tcpListener.AcceptTcpClient()
            acceptedTcp.SendTimeout = m_timeout
            acceptedTcp.ReceiveTimeout = m_timeout
            Return New TCPProtocolStream(acceptedTcp, acceptedTcp.GetStream())
        Catch ex2 As InvalidOperationException
            Throw New RalviRo.Contracts.BaseProtokolException("no client found", ex2)
        Catch ex As System.Net.Sockets.SocketException
            Throw New RalviRo.Contracts.BaseProtokolException("error accepting client", ex)
        End Try
    End Function

End Class
