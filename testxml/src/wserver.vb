Option Compare Text
Imports System.Net.Sockets
Imports System.Net
Imports System.Threading
Imports System.IO
Imports System.Text
''' <summary>
''' Small single-threaded HTTP file server: a background thread accepts TCP connections, reads one
''' request from each, optionally handles a "head" credential message that writes a confirmation
''' file, then serves one file from the root folder and closes the connection.
''' </summary>
Public Class wServer
    Implements IDisposable

#Region "IDisposable Support"
    ''' <summary>
    ''' Also read by StartListen, so that the exception raised when Dispose stops the listener ends
    ''' the loop without a message box.
    ''' </summary>
    Private disposedValue As Boolean = False        ' 检测冗余的调用

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me.disposedValue = True
                ' Stopping the listener makes the AcceptSocket call blocked in StartListen throw,
                ' which ends the listening thread through its outer Catch.
                myListener.Stop()

                myListener = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
    ''' <summary>
    ''' Folder that served files are resolved against; when empty, every request gets the "no such
    ''' file" page.
    ''' </summary>
    Dim _publicwebseverroot As String = ""   ''''web服务器
    Dim myListener As TcpListener

    ''' <summary>
    ''' Set to True after a "head" message matches name, password and sid; the shown code never sets
    ''' it back to False.
    ''' </summary>
    Public _checkeamil As Boolean
    Public _name As String = ""
    ''' <summary>
    ''' The password, _name and _sid each have to appear in a "head" message, prefixed with
    ''' "password:", "name:" and "sid:", for it to count as a confirmation.
    ''' </summary>
    Public _password As String = "YOUR_PASSWORD"
    Public _sid As String = ""
    Dim _tiqid As String
    Dim _confrimfilepath As String
    ''' <summary>
    ''' The _qid and _filepath values must be set before a confirmation arrives; they form the path
    ''' &lt;_filepath&gt;\&lt;_qid&gt;.txt that receives the sid.
    ''' </summary>
    Public WriteOnly Property _qid() As String
        Set(ByVal value As String)
            _tiqid = value
        End Set
    End Property
    Public WriteOnly Property _filepath() As String
        Set(ByVal value As String)
            _confrimfilepath = value
        End Set
    End Property
    ''' <summary>
    ''' Any failure here, such as an unparsable address or a port already in use, is only logged, so
    ''' the listening thread is never started and the caller gets no exception.
    ''' </summary>
    Public Sub New(ByVal publicwebseverroot As String, Optional ByVal _address As String = "127.0.0.1", Optional port As Integer = 8080)
        Try

            Dim _ipadd As IPAddress = IPAddress.Parse(_address)
            myListener = New TcpListener(_ipadd, port)

            myListener.Start()
            _publicwebseverroot = publicwebseverroot
            alsanix.myLog.savelog("Web服务器接口开始于:" + myListener.LocalEndpoint.ToString(), linlog.lintype.web)

            Console.WriteLine("Web服务器接口开始于:" + myListener.LocalEndpoint.ToString())
            Dim looptid As New System.Threading.Thread(AddressOf StartListen)
            ' A background thread does not keep the process alive when the application exits.
            looptid.IsBackground = True
            looptid.Start()
        Catch ex As Exception
            alsanix.myLog.savelog("WebServer 函数模块 new" + ex.ToString(), linlog.lintype.web)
        End Try


    End Sub

    ''' <summary>
    ''' sStatusCode is appended directly after the version, so it must start with a space:
    ''' "HTTP/1.1" + " 200 OK" gives "HTTP/1.1 200 OK". The empty line after Content-Length ends the
    ''' header, and iTotBytes must equal the number of body bytes that follow.
    ''' </summary>
    Public Sub SendHeader(ByVal sHttpVersion As String, ByVal sMIMEHeader As String, ByVal iTotBytes As Integer, ByVal sStatusCode As String, ByRef mySocket As Socket)
        Dim sBuffer As String = ""
        ' Web响应信息的MIME类型
        If sMIMEHeader.Length = 0 Then
            sMIMEHeader = "text/html"
        End If
        sBuffer = sBuffer + sHttpVersion + sStatusCode + vbCrLf
        sBuffer += "Server: webhost.example" + vbCrLf
        sBuffer = sBuffer + "Content-Type: " + sMIMEHeader + vbCrLf
        sBuffer += "Accept-Ranges: bytes" + vbCrLf
        sBuffer = sBuffer + "Content-Length: " + CStr(iTotBytes) + vbCrLf + vbCrLf
        Dim bSendData As [Byte]() = Encoding.ASCII.GetBytes(sBuffer)
        SendToBrowser(bSendData, mySocket)
    End Sub
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''向浏览器发送用于解释html标签的字符串
    Public Sub SendToBrowser(ByVal sData As String, ByRef mySocket As Socket)
        ' ASCII writes one byte per character, which is why callers can pass sBuffer.Length as the
        ' Content-Length for a string body.
        SendToBrowser(Encoding.ASCII.GetBytes(sData), mySocket)
    End Sub
    ' 重载SendToBrowser，向浏览器发送数据
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''向浏览器发送字节数组''''
    Public Sub SendToBrowser(ByVal bSendData As [Byte](), ByRef mySocket As Socket)
        Dim numBytes As Integer = 0

        ' Send errors are logged rather than rethrown, so StartListen still goes on to close the
        ' socket.
        Try
            If mySocket.Connected Then
                If (InlineAssignHelper(numBytes, mySocket.Send(bSendData, bSendData.Length, 0))) = -1 Then
                    Console.WriteLine("Socket Error cannot Send Packet")
                Else
                    Console.WriteLine("No. of bytes send {0}", numBytes)
                End If
            Else
                alsanix.myLog.savelog("连接失败....", linlog.lintype.web)
            End If
        Catch e As Exception
            alsanix.myLog.savelog(String.Format("SendToBrowser发生异常！{0}", e), linlog.lintype.web)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on the background thread until the listener is gone or an exception leaves the loop;
    ''' each accepted connection gets exactly one Receive and one response.
    ''' </summary>
    Sub StartListen()

        Dim iRecCount As Integer = 0 ''个数
        Dim sReceive As String ''''
        Dim sRequest As String = ""  '''''发送后的信息
        Dim sBuffer As String = ""    '''''发送到浏览器的信息
        Dim istr As String = "" '' 保存中途结果的字符串变量
        Dim sRequestLine As String = ""
        Dim webseverroot As String = _publicwebseverroot ''服务器根目录
        Try
            While True
                If Me.myListener Is Nothing Then
                    Return
                End If
                ' Blocks until a client connects.
                Dim mySocket As Socket = Me.myListener.AcceptSocket()
                Try
                    Console.WriteLine("Socket Type " + [Convert].ToString(CInt(mySocket.SocketType)))
                    ' A Receive that waits longer than 2000 ms throws; the handler just below
                    ' closes that socket and goes on to the next connection.
                    mySocket.ReceiveTimeout = 2000
                    If mySocket.Connected Then
                        Console.WriteLine(vbCrLf + "Client Connected!!" + vbCrLf + "==================" + vbCrLf + ", Ip {0}" + vbCrLf, mySocket.RemoteEndPoint)
                        ' Only one Receive into 1024 bytes is made, so any part of a request
                        ' beyond the first 1024 bytes is not read.
                        Dim bReceive As [Byte]() = New [Byte](1023) {}
                        mySocket.Blocking = True
                        Try
                            iRecCount = mySocket.Receive(bReceive, bReceive.Length, 0)
                        Catch ee As Exception
                            mySocket.Close()
                            Continue While
                        End Try
                        ''''取用户名和密码
                        sReceive = Encoding.ASCII.GetString(bReceive)
                        ' Option Compare Text makes this comparison case-insensitive, so "HEAD"
                        ' and "Head" also take the credential branch.
                        Dim lsheader As String = sReceive.Substring(0, 4)  ''''''头
                        If (lsheader = "head") Then
                            Try
                                ' All three tokens must be present, in any order. Any exception in
                                ' this block is swallowed, for example when _filepath or _qid has
                                ' not been set.
                                If ((sReceive.IndexOf("password:" + _password)) > -1 And sReceive.IndexOf("name:" + _name) > -1 And sReceive.IndexOf("sid:" + _sid) > -1) Then
                                    ''''写文件
                                    alsanix.myLog.savelog("done邮箱确认成功....", linlog.lintype.web)
                                    System.IO.File.WriteAllText(IO.Path.Combine(_confrimfilepath, _tiqid + ".txt"), _sid, System.Text.Encoding.Default)
                                    _checkeamil = True
                                    ' Replacing the literal token with a GET line lets the parsing
                                    ' below serve index.html as the reply. Only text that contains
                                    ' that literal string is changed.
                                    sReceive = sReceive.Replace("password:YOUR_PASSWORD", "GET /index.html HTTP/1.1")

                                ElseIf sReceive.IndexOf("password:YOUR_PASSWORD") > -1 Then
                                    ' A message that carries the literal password token but fails
                                    ' the other checks is logged and redirected to
                                    ' errotorefresh.html.
                                    alsanix.myLog.savelog(sReceive.ToString(), linlog.lintype.web)
                                    sReceive = sReceive.Replace("password:YOUR_PASSWORD", "GET /errotorefresh.html HTTP/1.1")
                                End If
                            Catch exindex As Exception

                            End Try
                        End If

                        ''''''''解析出html请求文件 /abch3/chu.hetm http/1.1

                        iRecCount = sReceive.IndexOf("HTTP", 1)
                        ' For "GET /a/b.html HTTP/1.1", IndexOf("HTTP", 1) is 14, so the version
                        ' is "HTTP/1.1" and the request line becomes the first 13 characters, "GET
                        ' /a/b.html". If "HTTP" is missing, Substring throws and the per-request
                        ' Catch closes the connection.
                        Dim sHttpVersion As String = sReceive.Substring(iRecCount, 8)
                        sRequestLine = sReceive.Substring(0, iRecCount - 1)
                        sRequestLine = sRequestLine.Replace("\", "/")


                        ' When there is no slash after position 0, a trailing slash is added so
                        ' the file name comes out empty and defaults to index.html.
                        If (sRequestLine.IndexOf("/") < 1) Then
                            If (Not sRequestLine.EndsWith("/")) Then
                                sRequestLine += "/"
                            End If


                        End If

                        ' For "GET /a/b.html", the last slash is at index 6, so the file name is
                        ' "b.html".
                        iRecCount = sRequestLine.LastIndexOf("/") + 1
                        ' ''获取filename
                        Dim sfilename As String = sRequestLine.Substring(iRecCount)

                        ''''获取lspath
                        Dim lspath As String
                        If (sRequestLine.IndexOf("/") < sRequestLine.LastIndexOf("/")) Then
                            ' This takes the text after the first slash through the last slash:
                            ' for "GET /a/b.html" that is Substring(5, 2) = "a/", which becomes
                            ' "a\". A single slash gives an empty path.
                            lspath = sRequestLine.Substring(sRequestLine.IndexOf("/") + 1, sRequestLine.LastIndexOf("/") - sRequestLine.IndexOf("/") - 0).Replace("/", "\")
                        Else
                            lspath = ""
                        End If

                        Console.WriteLine("虚拟文件为：" + webseverroot)
                        If (webseverroot.Length = 0) Then
                            sBuffer = "<html><body><h4>没有此文件.</H4><P>"
                            SendHeader(sHttpVersion, "", sBuffer.Length, " 200 OK", mySocket)
                            SendToBrowser(sBuffer, mySocket)
                            mySocket.Close()

                        Else

                            ''''http请求中根目录情况
                            If (sfilename.Length = 0) Then
                                ' A bare "GET /" is served the root's index.html.
                                sfilename = "index.html"
                            End If

                            ' Every served file is labelled text/html, whatever its extension.
                            Dim lshtmlinfo As String = "text/html"
                            ''''获取全部主机目录
                            '''''''/abc/def/index.htm

                            Dim lspath2 As String = Path.Combine(webseverroot, lspath + sfilename)
                            alsanix.myLog.savelog("filename" + lspath2, linlog.lintype.web)
                            ' IsUnderRoot rejects paths such as ones built with "..\" segments
                            ' that resolve outside the root. These get the same "no such file"
                            ' page, still with status 200.
                            If (Not IsUnderRoot(webseverroot, lspath2) OrElse System.IO.File.Exists(lspath2) = False) Then
                                ''''''不存在
                                sBuffer = "<html><body><h4>没有此文件.</H4><P>"
                                SendHeader(sHttpVersion, "", sBuffer.Length, " 200 OK", mySocket)
                                SendToBrowser(sBuffer, mySocket)
                                System.Console.WriteLine(sRequest)
                            Else
                                ''''存在
                                Dim ifilesize As Integer = 0
                                istr = ""
                                Dim fs As FileStream = New FileStream(lspath2, FileMode.Open, FileAccess.Read, FileShare.Read)
                                Dim reader As BinaryReader = New BinaryReader(fs)
                                ' The buffer is sized to the whole file, and the same array is
                                ' sent as the body. For an empty file it is a zero-length array,
                                ' so the first Read returns 0 and the Content-Length is 0.
                                Dim tlbuffer As [Byte]() = New [Byte](fs.Length - 1) {}

                                Dim iread As Integer
                                ' The loop ends when Read returns 0. ifilesize, the total number
                                ' of bytes read, becomes the Content-Length.
                                While InlineAssignHelper(iread, reader.Read(tlbuffer, 0, tlbuffer.Length)) <> 0
                                    istr += Encoding.ASCII.GetString(tlbuffer, 0, iread)
                                    ifilesize += iread
                                End While
                                reader.Close()
                                fs.Close()


                                SendHeader(sHttpVersion, lshtmlinfo, ifilesize, " 200 OK", mySocket)


                                SendToBrowser(tlbuffer, mySocket)

                            End If
                            ' No keep-alive: the socket is closed after every response.
                            mySocket.Close()

                        End If
                    End If
                Catch exrequest As Exception
                    ' A request that cannot be read or answered closes its connection only.
                    mySocket.Close()
                End Try

            End While
        Catch ex As Exception
            If Not Me.disposedValue Then MsgBox("Web服务器监听发生异常！")
            Try
                ' Ends the listening thread. Any error from the abort call itself is ignored, and
                ' the method returns anyway.
                Thread.CurrentThread.Abort()
            Catch ex1 As Exception
            End Try

        End Try

    End Sub

    ''' <summary>
    ''' Both paths are expanded to absolute form and compared by case-insensitive prefix. Any
    ''' exception from path resolution counts as outside the root.
    ''' </summary>
    Private Shared Function IsUnderRoot(ByVal root As String, ByVal fullname As String) As Boolean
        Try
            Dim lsroot As String = Path.GetFullPath(root)
            Dim lsfull As String = Path.GetFullPath(fullname)
            Return lsfull.StartsWith(lsroot, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Assigns and returns the value, so an assignment can be used inside a condition, as in the
    ''' Receive check and the Read loop.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

End Class
