Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Namespace Global.SharpFtpServer

''' <summary>
''' One client's FTP session, started by FtpServer for each accepted connection. The client logs
''' in with the server's user name and password and then works inside _rootdir, which it sees
''' as "/": PWD, CWD, TYPE, PASV, LIST, RETR, STOR, DELE, MKD and QUIT. Data goes over passive
''' connections only, opened on the address the client reached the server at. Commands and file
''' names are UTF-8. A path that leads outside the root is refused with 550.
''' </summary>
Public Class ClientConnection
    Implements IDisposable
    ''' <summary>The current folder, a local path inside _rootdir.</summary>
    Public _currentDirectory As String
    Public _rootdir As String
    Dim _client As TcpClient
    Dim _username As String
    Dim _password As String
    Dim _user As String
    Dim _loggedin As Boolean = False
    Dim _passive As TcpListener
    Dim _writer As StreamWriter
    Dim _disposed As Boolean = False

    Public Sub New(client As TcpClient, username As String, password As String)
        _client = client
        _username = username
        _password = password
    End Sub

    ''' <summary>Serves the session until QUIT or until the client goes away.</summary>
    Public Sub HandleClient(state As Object)
        Try
            Dim stream As NetworkStream = _client.GetStream()
            Dim reader As New StreamReader(stream, New UTF8Encoding(False))
            _writer = New StreamWriter(stream, New UTF8Encoding(False))
            _writer.NewLine = vbCrLf
            _writer.AutoFlush = True
            reply("220 Service ready.")
            Dim line As String = reader.ReadLine()
            While line IsNot Nothing
                Dim space As Integer = line.IndexOf(" "c)
                Dim command As String = If(space < 0, line, line.Substring(0, space)).ToUpperInvariant()
                Dim argument As String = If(space < 0, "", line.Substring(space + 1))
                If command = "QUIT" Then
                    reply("221 Goodbye.")
                    Exit While
                End If
                Dim answer As String
                Try
                    answer = handle(command, argument)
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    answer = "550 " & ex.Message
                End Try
                reply(answer)
                line = reader.ReadLine()
            End While
        Catch ex As Exception
        Finally
            Dispose()
        End Try
    End Sub

    Private Function handle(command As String, argument As String) As String
        Select Case command
            Case "USER"
                _user = argument
                _loggedin = False
                Return "331 User name okay, need password."
            Case "PASS"
                _loggedin = _user IsNot Nothing AndAlso _user = _username AndAlso argument = _password
                Return If(_loggedin, "230 User logged in.", "530 Not logged in.")
        End Select
        If Not _loggedin Then Return "530 Not logged in."
        Select Case command
            Case "PWD"
                Return String.Format("257 ""{0}"" is the current directory.", virtualpath(_currentDirectory))
            Case "CWD"
                Dim folder As String = localpath(argument)
                If folder Is Nothing OrElse Not Directory.Exists(folder) Then Return "550 Directory not found."
                _currentDirectory = folder
                Return "250 Directory changed."
            Case "TYPE"
                Return "200 Type set to " & argument & "."
            Case "PASV"
                If _passive IsNot Nothing Then _passive.Stop()
                Dim address As IPAddress = CType(_client.Client.LocalEndPoint, IPEndPoint).Address
                _passive = New TcpListener(address, 0)
                _passive.Start()
                Dim port As Integer = CType(_passive.LocalEndpoint, IPEndPoint).Port
                Return String.Format("227 Entering Passive Mode ({0},{1},{2}).", address.ToString().Replace("."c, ","c), port \ 256, port Mod 256)
            Case "LIST"
                Dim folder As String = localpath(If(argument.StartsWith("-"), "", argument))
                If folder Is Nothing OrElse Not Directory.Exists(folder) Then Return "550 Directory not found."
                Dim listing As New StringBuilder
                For Each dir As String In Directory.GetDirectories(folder)
                    listing.Append(listline(True, 0, Directory.GetLastWriteTime(dir), Path.GetFileName(dir)))
                Next
                For Each file As String In Directory.GetFiles(folder)
                    listing.Append(listline(False, New FileInfo(file).Length, IO.File.GetLastWriteTime(file), Path.GetFileName(file)))
                Next
                Dim bytes() As Byte = Encoding.UTF8.GetBytes(listing.ToString())
                Return transfer(Sub(data) data.Write(bytes, 0, bytes.Length))
            Case "RETR"
                Dim file As String = localpath(argument)
                If file Is Nothing OrElse Not IO.File.Exists(file) Then Return "550 File not found."
                Return transfer(Sub(data)
                                    Using source As FileStream = IO.File.OpenRead(file)
                                        source.CopyTo(data)
                                    End Using
                                End Sub)
            Case "STOR"
                Dim file As String = localpath(argument)
                If file Is Nothing OrElse Not Directory.Exists(Path.GetDirectoryName(file)) Then Return "550 Cannot store the file there."
                Return transfer(Sub(data)
                                    Using target As FileStream = IO.File.Create(file)
                                        data.CopyTo(target)
                                    End Using
                                End Sub)
            Case "DELE"
                Dim file As String = localpath(argument)
                If file Is Nothing OrElse Not IO.File.Exists(file) Then Return "550 File not found."
                IO.File.Delete(file)
                Return "250 File deleted."
            Case "MKD"
                Dim folder As String = localpath(argument)
                If folder Is Nothing OrElse Directory.Exists(folder) OrElse IO.File.Exists(folder) Then Return "550 Cannot create the directory."
                Directory.CreateDirectory(folder)
                Return String.Format("257 ""{0}"" created.", virtualpath(folder))
            Case Else
                Return "502 Command not implemented."
        End Select
    End Function

    ''' <summary>
    ''' Sends the 150 reply, takes the client's connection to the passive port and runs work on
    ''' it, returning the closing reply.
    ''' </summary>
    Private Function transfer(work As Action(Of NetworkStream)) As String
        If _passive Is Nothing Then Return "425 Use PASV first."
        Dim listener As TcpListener = _passive
        _passive = Nothing
        Try
            reply("150 Opening data connection.")
            Using data As TcpClient = listener.AcceptTcpClient()
                work(data.GetStream())
            End Using
            Return "226 Transfer complete."
        Catch ex As Exception
            Return "451 Transfer failed: " & ex.Message
        Finally
            listener.Stop()
        End Try
    End Function

    Private Shared Function listline(folder As Boolean, size As Long, time As Date, name As String) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0} 1 ftp ftp {1,12} {2:MMM dd HH:mm} {3}" & vbCrLf,
                             If(folder, "drwxr-xr-x", "-rw-r--r--"), size, time, name)
    End Function

    ''' <summary>The root as a full local path.</summary>
    Private Function root() As String
        Return Path.GetFullPath(_rootdir.Replace("\"c, Path.DirectorySeparatorChar)).TrimEnd(Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' The local path of a client path: from the root when it starts with "/", else from the
    ''' current folder. Nothing when it leads outside the root.
    ''' </summary>
    Private Function localpath(clientpath As String) As String
        Dim start As String = If(clientpath.StartsWith("/"), root(), _currentDirectory.Replace("\"c, Path.DirectorySeparatorChar))
        Dim full As String = Path.GetFullPath(Path.Combine(start, clientpath.TrimStart("/"c).Replace("/"c, Path.DirectorySeparatorChar))).TrimEnd(Path.DirectorySeparatorChar)
        If full = root() OrElse full.StartsWith(root() & Path.DirectorySeparatorChar) Then Return full
        Return Nothing
    End Function

    Private Function virtualpath(localfolder As String) As String
        Dim full As String = Path.GetFullPath(localfolder.Replace("\"c, Path.DirectorySeparatorChar)).TrimEnd(Path.DirectorySeparatorChar)
        Return "/" & full.Substring(root().Length).TrimStart(Path.DirectorySeparatorChar).Replace(Path.DirectorySeparatorChar, "/"c)
    End Function

    Private Sub reply(text As String)
        _writer.WriteLine(text)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        If _passive IsNot Nothing Then _passive.Stop()
        _client.Close()
    End Sub
End Class

End Namespace
