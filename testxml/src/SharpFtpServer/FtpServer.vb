' Accepts TCP clients on a configured address and port and hands each one to a ClientConnection
' that runs on the thread pool. ThreadStart binds the listener on a separate thread and waits for
' it, so binding errors reach the caller. After that, each accept callback starts the next accept
' before handling the current client. Credentials and the starting directory are copied into each
' connection when it is accepted, so they must be set beforehand. Stop ends accepting, and Dispose
' also disposes every tracked connection.
Imports System.Net.Sockets
Imports System.Net
Imports System.Threading
Imports System.Security.Cryptography

Namespace Global.SharpFtpServer

Public Class FtpServer
    Implements IDisposable
    Public _currentDirectory As String
    Dim _disposed As Boolean = False
    Dim _listening As Boolean = False
    Dim _clientUsername As String
    Dim _clientPassword As String
    Public _port As Int16
    Public _IpAddress As String

    ''' <summary>
    ''' The value is only stored here and reaches clients when HandleAcceptTcpClient builds a
    ''' ClientConnection, so changing it later does not affect connections already accepted.
    ''' </summary>
    WriteOnly Property passWord As String
        Set(value As String)
            _clientPassword = value
        End Set
    End Property
    WriteOnly Property userName As String
        Set(value As String)
            _clientUsername = value
        End Set
    End Property

    Public Sub New(currentDirectory As String, IpAddress As String, port As Int16)
        _currentDirectory = currentDirectory
        _IpAddress = IpAddress
        _port = port
    End Sub

    Dim _listener As TcpListener
    Dim _activeConnections As List(Of ClientConnection)
    Dim _startError As Exception

    Public Sub ThreadStart()
        Dim listeningThread As New Thread(AddressOf Start)
        listeningThread.Start()
        ' Start returns once the listener is bound or has failed, so a failure reaches the caller.
        listeningThread.Join()
        If _startError IsNot Nothing Then
            Throw _startError
        End If
    End Sub

    Private Sub Start()
        Dim listenAddress As IPAddress = IPAddress.Parse(_IpAddress)
        _listener = New TcpListener(listenAddress, _port)
        Try
            _listener.Start()
        Catch ex As Exception
            ' If binding fails, ThreadStart throws the error and _listening stays False.
            _startError = ex
            Return
        End Try

        _activeConnections = New List(Of ClientConnection)
        _listening = True

        _listener.BeginAcceptTcpClient(AddressOf HandleAcceptTcpClient, _listener)
    End Sub

    Public Sub [Stop]()
        _listening = False
        _listener.Stop()
        _listener = Nothing
    End Sub

    ''' <summary>
    ''' Calling BeginAcceptTcpClient again before EndAcceptTcpClient lets another client be accepted
    ''' while this one is being set up. The server directory becomes both the connection's working
    ''' directory and its root.
    ''' </summary>
    Private Sub HandleAcceptTcpClient(result As IAsyncResult)
        If _listening Then
            _listener.BeginAcceptTcpClient(AddressOf HandleAcceptTcpClient, _listener)
            Dim tcpClient As TcpClient = _listener.EndAcceptTcpClient(result)
            Dim connection As New ClientConnection(tcpClient, _clientUsername, _clientPassword)
            connection._currentDirectory = _currentDirectory
            connection._rootdir = _currentDirectory
            ' The list is locked because accept callbacks run on pool threads and Dispose walks
            ' the same list.
            SyncLock _activeConnections
                _activeConnections.Add(connection)
            End SyncLock
            ThreadPool.QueueUserWorkItem(AddressOf connection.HandleClient, tcpClient)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Me._disposed = False Then

            If disposing Then
                If _listener IsNot Nothing Then
                    _listening = False
                    _listener.Stop()
                End If
                If _activeConnections IsNot Nothing Then
                    SyncLock _activeConnections
                        ' A failure in one client's Dispose is swallowed so the remaining
                        ' connections are still disposed.
                        For Each client As ClientConnection In _activeConnections
                            Try
                                client.Dispose()
                            Catch
                            End Try
                        Next
                    End SyncLock
                End If
            End If
        End If

        Me._disposed = True
    End Sub
End Class

End Namespace
