Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports SharpCompress.Archives
Imports testxml
Imports Xunit

''' <summary>
''' Practical tasks: Windows file tasks (_chkfen_win) and network tasks (_chkfen_web with its FTP
''' and HTTP task servers), laid out from the task records in sjdetailnode, done by real clients
''' and graded. Everything lives under root and goes with Dispose.
''' </summary>
Public Class TaskTests
    Implements IDisposable
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "task" & Guid.NewGuid.ToString("N"))
    Private ReadOnly win As String
    Private ReadOnly fallback As String

    Public Sub New()
        alsanix.MyApp = New AppModel
        alsanix.MyApp.str_dlldir = root
        alsanix.mykaoshi = New Kaoshi.kaoshiparamaters
        alsanix.MyApp.driverpath = Path.Combine(root, "drive")
        alsanix.mykaoshi.tempspecialdir = Path.Combine(root, "temp")
        alsanix.mykaoshi.tempStuSpecialdir = Path.Combine(root, "temp", "k1")
        alsanix.mykaoshi.studnetfolder = Path.Combine(root, "stu")
        alsanix.mykaoshi.ks_id = "k1"
        alsanix.mykaoshi.hasoperatest = True
        alsanix.myLog = New linlog(root, "k1", "s1")
        Directory.CreateDirectory(alsanix.mykaoshi.tempStuSpecialdir)
        win = alsanix.MyApp.driverpath & "\winpage\"
        fallback = alsanix.MyApp.driverpath & "\回退目录\"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _chkfen_web.closewebThread(0)
        For Each f As String In Directory.GetFiles(root, "*", SearchOption.AllDirectories)
            File.SetAttributes(f, FileAttributes.Normal)
        Next
        Directory.Delete(root, True)
    End Sub

    Private Shared Sub setdetail(ByVal xml As String)
        Dim doc As New Xml.XmlDocument
        doc.LoadXml("<sj>" & xml & "</sj>")
        encryption.sjdetailnode = doc.DocumentElement
    End Sub

    ''' <summary>A Windows task record: pid, type and the fields ks_id, threelevel, checkisupdate, operatefile, isfwhm.</summary>
    Private Shared Function winrec(ByVal pid As String, ByVal type As String, ByVal ParamArray f() As String) As String
        Dim names() As String = {"ks_id", "threelevel", "checkisupdate", "operatefile", "isfwhm"}
        Dim s As String = String.Format("<sj pid='{0}' type='{1}'>", pid, type)
        For i As Integer = 0 To f.Length - 1
            s &= String.Format("<{0}>{1}</{0}>", names(i), f(i))
        Next
        Return s & "</sj>"
    End Function

    ''' <summary>A network task record (webedit).</summary>
    Private Shared Function webrec(ByVal id As String, ByVal name As String, ByVal data As String, ByVal uname As String, ByVal upass As String, ByVal sid As String) As String
        Return String.Format("<webedit id='{0}'><name>{1}</name><data>{2}</data><uname>{3}</uname><upass>{4}</upass><sid>{5}</sid></webedit>", id, name, data, uname, upass, sid)
    End Function

    Private Shared Function wingrade(ByVal qid As String) As Single
        Dim fen As Single = 10
        Dim w As New _chkfen_win
        w.makewinpaper(qid, fen)
        Return fen
    End Function

    Private Shared Function webgrade(ByVal qid As String) As Single
        Dim fen As Single = 10
        Dim w As New _chkfen_web
        w.makewinpaper(qid, fen)
        Return fen
    End Function

    Private Shared Sub zip(ByVal archive As String, ByVal ParamArray files() As String)
        Using a = SharpCompress.Archives.Zip.ZipArchive.Create()
            For Each f As String In files
                a.AddEntry(Path.GetFileName(f.Replace("\", "/")), New MemoryStream(File.ReadAllBytes(f)), True)
            Next
            a.SaveTo(archive, New SharpCompress.Writers.WriterOptions(SharpCompress.Common.CompressionType.Deflate))
        End Using
    End Sub

    <Fact>
    Public Sub WindowsTasksAreLaidOutDoneAndGraded()
        Dim rars As String = alsanix.mykaoshi.tempStuSpecialdir & "\rarfilepath"
        Directory.CreateDirectory(rars)
        File.WriteAllText(root & "\x.txt", "x") : File.WriteAllText(root & "\y.txt", "y")
        zip(rars & "\pack.zip", root & "\x.txt", root & "\y.txt")
        setdetail("<kaoshi pid='k0'><tones><sjdetail>" & winrec("w0", "fileupdate", "$root/other", "o.txt") & "</sjdetail></tones></kaoshi>" &
                  "<kaoshi pid='k1'><tones><sjdetail>" &
                  winrec("w1", "Rdir", "$root/t1\old", "", "new") &
                  winrec("w2", "fileupdate", "$root/t2", "a.txt") &
                  winrec("w3", "Mfile", "$root/t3\src", "m.txt", "$root/t3\dst") &
                  winrec("w4", "Mdir", "$root/t4\src", "c.txt", "$root/t4\dst") &
                  winrec("w5", "fileChttr", "$root/t5", "r.txt", "1") &
                  winrec("w6", "dirupdates", "$root/t6", "s.txt", "$root/t6\links", "s") &
                  winrec("w7", "copyfileanddir", "$root/t7\a|$root/t7\b", "x.txt|y.txt", "$root/t7\out", "pack.zip", "x.txt|y.txt") &
                  winrec("w8", "copyraranddir", "-", "$root/t8", "pack.zip", "$root/t8\u\x.txt|$root/t8\u\y.txt", "$root/t8\u") &
                  winrec("w9", "dirCreate", "$root/t9", "", "", "", "$root/t9") &
                  "</sjdetail></tones></kaoshi>")
        _chkfen_win.iniwin("k1", alsanix.mykaoshi.tempStuSpecialdir)

        ' Only this exam's records are laid out, each under driverpath\winpage.
        Assert.False(Directory.Exists(win & "other"))
        For Each f As String In {"t2\a.txt", "t3\src\m.txt", "t4\src\c.txt", "t5\r.txt", "t6\s.txt", "t7\a\x.txt", "t7\b\y.txt", "t8\pack.zip"}
            Assert.True(File.Exists(win & f), f)
        Next
        For Each d As String In {"t1\old", "t3\dst", "t6\links", "t7\out", "t8\u", "t9"}
            Assert.True(Directory.Exists(win & d), d)
        Next
        Dim nothingdone As Single = 0
        For i As Integer = 1 To 9
            nothingdone += wingrade("w" & i)
        Next
        Assert.Equal(0.0F, nothingdone)

        Directory.Move(win & "t1\old", win & "t1\new")
        File.Delete(win & "t2\a.txt")
        File.Move(win & "t3\src\m.txt", win & "t3\dst\m.txt")
        File.Copy(win & "t4\src\c.txt", win & "t4\dst\c.txt")
        File.SetAttributes(win & "t5\r.txt", FileAttributes.ReadOnly)
        File.WriteAllText(win & "t6\links\s.lnk", "")
        zip(win & "t7\out\pack.zip", win & "t7\a\x.txt", win & "t7\b\y.txt")
        Using a = ArchiveFactory.Open(win & "t8\pack.zip")
            For Each e In a.Entries
                e.WriteToDirectory(win & "t8\u", New SharpCompress.Common.ExtractionOptions)
            Next
        End Using
        Directory.Delete(win & "t9")
        For i As Integer = 1 To 9
            Assert.True(10.0F = wingrade("w" & i), "w" & i)
        Next
        ' With no question id every record is graded against the full mark and the results added.
        Assert.Equal(90.0F, wingrade(""))
    End Sub

    <Fact>
    Public Sub WindowsFolderTasksDifferingInCase()
        ' dirCreate: remove the folder; dircreate: write a file whose first line is given.
        setdetail("<kaoshi pid='k1'><tones><sjdetail>" &
                  winrec("w1", "dirCreate", "$root/t1") &
                  winrec("w2", "dircreate", "$root/t2", "w.txt", "Score 90", "", "$root/t2\out") &
                  "</sjdetail></tones></kaoshi>")
        _chkfen_win.iniwin("k1", alsanix.mykaoshi.tempStuSpecialdir)
        Assert.True(Directory.Exists(win & "t1"))
        Assert.True(Directory.Exists(win & "t2\out"))
        Assert.Equal(0.0F, wingrade("w1") + wingrade("w2"))
        Directory.Delete(win & "t1")
        File.WriteAllText(win & "t2\out\w.txt", "Score 90" & vbCrLf)
        Assert.Equal(10.0F, wingrade("w1"))
        Assert.Equal(10.0F, wingrade("w2"))
    End Sub

    <Fact>
    Public Sub WindowsTaskBranches()
        setdetail("<kaoshi pid='k1'><tones><sjdetail>" &
                  winrec("w1", "Rdir", "$root/t1\old", "", "new") &
                  winrec("w4", "Mdir", "$root/t4\src", "c.txt", "$root/t4\dst") &
                  winrec("w7", "copyfileanddir", "$root/t7", "x.txt", "", "p.zip", "x.txt|y.txt") &
                  "</sjdetail></tones></kaoshi>")
        _chkfen_win.iniwin("k1", alsanix.mykaoshi.tempStuSpecialdir)
        ' A renamed copy beside the old folder earns the new-name point only.
        Directory.CreateDirectory(win & "t1\new")
        Assert.Equal(5.0F, wingrade("w1"))
        ' Moving instead of copying earns nothing.
        File.Move(win & "t4\src\c.txt", win & "t4\dst\c.txt")
        Assert.Equal(0.0F, wingrade("w4"))
        ' An archive with one of two listed files: 2 points for the archive, 2 of 3 for content
        ' (1.5 rounds to 2), out of 5; with no folder given the archive is looked for in ks_id.
        zip(win & "t7\p.zip", win & "t7\x.txt")
        Assert.Equal(8.0F, wingrade("w7"))
        ' iniwin does nothing without an operation test.
        alsanix.mykaoshi.hasoperatest = False
        encryption.winarray.Clear()
        _chkfen_win.iniwin("k1", alsanix.mykaoshi.tempStuSpecialdir)
        Assert.Equal(0, encryption.winarray.Count)
    End Sub

    Private Shared Function ftp(ByVal port As Integer, ByVal path As String, ByVal method As String, Optional ByVal upload() As Byte = Nothing) As Byte()
        Dim rq As FtpWebRequest = CType(WebRequest.Create(String.Format("ftp://127.0.0.1:{0}{1}", port, path)), FtpWebRequest)
        rq.Credentials = New NetworkCredential("u1", "pw1")
        rq.Method = method
        rq.UsePassive = True
        If upload IsNot Nothing Then
            Using s As Stream = rq.GetRequestStream()
                s.Write(upload, 0, upload.Length)
            End Using
        End If
        Using rs As WebResponse = rq.GetResponse(), ms As New MemoryStream
            rs.GetResponseStream().CopyTo(ms)
            Return ms.ToArray()
        End Using
    End Function

    Private Shared Function http(ByVal request As String) As String
        Using c As New TcpClient("127.0.0.1", CInt(port.ComPort.getfreeport("http")("port")))
            c.ReceiveTimeout = 10000
            Dim b() As Byte = Encoding.ASCII.GetBytes(request)
            c.GetStream().Write(b, 0, b.Length)
            Using r As New StreamReader(c.GetStream(), Encoding.ASCII)
                Return r.ReadToEnd()
            End Using
        End Using
    End Function

    Private Sub startnetwork()
        ' r1's password is the placeholder that wServer rewrites a confirmation by.
        setdetail(webrec("r1", "restartweb", "", "n1", "YOUR_PASSWORD", "s123") &
                  webrec("f2", "getftpdir", "f1\up", "local", "up.txt", "s9") &
                  webrec("f1", "startwebserver", "u1|pw1", "down", "file.txt", "40"))
        Dim site As String = alsanix.mykaoshi.tempStuSpecialdir & "\webservertemp"
        Directory.CreateDirectory(site & "\sub")
        File.WriteAllText(site & "\index.html", "<html>confirmed</html>")
        File.WriteAllText(site & "\sub\page.html", "<html>sub page</html>")
        Assert.True(_chkfen_web.iniweb("k1"))
        _chkfen_web.startweb("k1", alsanix.mykaoshi.tempStuSpecialdir)
    End Sub

    <Fact>
    Public Sub NetworkTasksAreServedToRealClientsAndGraded()
        startnetwork()
        Dim ftpport As Integer = port.ComPort.getfreeport("ftp")("port")
        Assert.Equal(0.0F, webgrade("r1") + webgrade("f1") + webgrade("f2"))

        ' FTP: log in, list, download the task file into the fallback folder, upload the local file.
        Dim list As String = Encoding.UTF8.GetString(ftp(ftpport, "/", WebRequestMethods.Ftp.ListDirectoryDetails))
        Assert.Contains("file.txt", list)
        Assert.Contains("up", list)
        Dim served As String = alsanix.mykaoshi.tempspecialdir & "\FtpDirtemp\f1\file.txt"
        Dim got() As Byte = ftp(ftpport, "/file.txt", WebRequestMethods.Ftp.DownloadFile)
        Assert.Equal(File.ReadAllBytes(served), got)
        File.WriteAllBytes(fallback & "down\file.txt", got)
        Assert.True(File.Exists(fallback & "local\up.txt"))
        ftp(ftpport, "/up/s9/up.txt", WebRequestMethods.Ftp.UploadFile, File.ReadAllBytes(fallback & "local\up.txt"))

        ' HTTP: the "head" confirmation writes <qid>.txt and answers with the page.
        Dim page As String = http("head name:n1 sid:s123 password:YOUR_PASSWORD")
        Assert.StartsWith("HTTP/1.1 200 OK", page)
        Assert.EndsWith("<html>confirmed</html>", page)
        Assert.Equal("s123", File.ReadAllText(alsanix.mykaoshi.tempspecialdir & "\r1.txt"))

        Assert.Equal(10.0F, webgrade("r1"))
        Assert.Equal(10.0F, webgrade("f2"))
        ' startwebserver: the file is present and its size is sid (40) bytes.
        Assert.Equal(10.0F, webgrade("f1"))
    End Sub

    <Fact>
    Public Sub HttpTaskAfterTheFtpTaskIsServedAndGraded()
        ' The FTP task comes first, and the confirmation's sid has capitals.
        setdetail(webrec("f1", "startwebserver", "u1|pw1", "down", "file.txt", "40") &
                  webrec("r1", "restartweb", "", "n1", "YOUR_PASSWORD", "Sid9"))
        Directory.CreateDirectory(alsanix.mykaoshi.tempStuSpecialdir & "\webservertemp")
        File.WriteAllText(alsanix.mykaoshi.tempStuSpecialdir & "\webservertemp\index.html", "<html>confirmed</html>")
        Assert.True(_chkfen_web.iniweb("k1"))
        _chkfen_web.startweb("k1", alsanix.mykaoshi.tempStuSpecialdir)
        Assert.EndsWith("<html>confirmed</html>", http("head name:n1 sid:Sid9 password:YOUR_PASSWORD"))
        Assert.Equal(10.0F, webgrade("r1"))
        ' Grading every entry at once finds r1's file by its own id; f1 is not done.
        Assert.Equal(10.0F, webgrade(""))
    End Sub

    <Fact>
    Public Sub HttpServerPathsAndTheRestart()
        startnetwork()
        ' A connection closed without a request leaves the server answering the next ones.
        Using c As New TcpClient("127.0.0.1", CInt(port.ComPort.getfreeport("http")("port")))
        End Using
        ' A request path with a folder, a missing file, and a confirmation with the wrong name.
        Assert.EndsWith("<html>sub page</html>", http("GET /sub/page.html HTTP/1.1" & vbCrLf & vbCrLf))
        Assert.Contains("<h4>", http("GET /none.html HTTP/1.1" & vbCrLf & vbCrLf))
        http("head name:nx sid:s123 password:YOUR_PASSWORD")
        Assert.False(File.Exists(alsanix.mykaoshi.tempspecialdir & "\r1.txt"))

        ' closewebThread stops both servers; starting again (restartwebserver) serves again.
        Dim ports() As Integer = {port.ComPort.getfreeport("ftp")("port"), port.ComPort.getfreeport("http")("port")}
        _chkfen_web.closewebThread(0)
        For Each p As Integer In ports
            Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", p))
        Next
        _chkfen_web.startweb("k1", alsanix.mykaoshi.tempStuSpecialdir)
        Assert.EndsWith("<html>confirmed</html>", http("head name:n1 sid:s123 password:YOUR_PASSWORD"))
        Assert.Contains("file.txt", Encoding.UTF8.GetString(ftp(port.ComPort.getfreeport("ftp")("port"), "/", WebRequestMethods.Ftp.ListDirectoryDetails)))
    End Sub

    <Fact>
    Public Sub GetAvailablePortSkipsPortsInUse()
        port.ComPort.GetAvailablePort("127.0.0.1")
        Dim first As Integer = port.ComPort.getfreeport("ftp")("port")
        Dim busy As New TcpListener(IPAddress.Loopback, first)
        busy.Start()
        Try
            port.ComPort.GetAvailablePort("127.0.0.1")
            Dim f As Integer = port.ComPort.getfreeport("ftp")("port"), h As Integer = port.ComPort.getfreeport("http")("port")
            Assert.NotEqual(first, f)
            Assert.NotEqual(f, h)
            Assert.Equal("127.0.0.1", port.ComPort.getfreeport("ftp")("box"))
        Finally
            busy.Stop()
        End Try
        ' A port held over UDP (bound without sharing, as Windows binds) is in use too.
        Dim udp As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        udp.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, False)
        udp.Bind(New IPEndPoint(IPAddress.Loopback, first))
        Try
            port.ComPort.GetAvailablePort("127.0.0.1")
            Assert.NotEqual(first, CInt(port.ComPort.getfreeport("ftp")("port")))
        Finally
            udp.Close()
        End Try
        ' A key never stored falls back to this machine.
        Assert.Equal("127.0.0.1", port.ComPort.getfreeport("none")("box"))
    End Sub

    ' An FTP task server whose port is taken tells its starter so instead of seeming to run.
    <Fact>
    Public Sub FtpServerOnATakenPortFailsToStart()
        port.ComPort.GetAvailablePort("127.0.0.1")
        Dim p As Integer = port.ComPort.getfreeport("ftp")("port")
        Dim busy As New TcpListener(IPAddress.Loopback, p)
        busy.Start()
        Try
            Using server As New SharpFtpServer.FtpServer(root, "127.0.0.1", CShort(p))
                Assert.Throws(Of SocketException)(Sub() server.ThreadStart())
            End Using
        Finally
            busy.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub RecoverTakesTheTypeByName()
        ' The page calls frmtest's public methods; the form is reached late-bound, as the page does.
        Dim form As Object = Activator.CreateInstance(GetType(AppModel).Assembly.GetType("testxml.frmtest"), New Object() {New String(10) {}, Nothing})
        Directory.CreateDirectory(alsanix.mykaoshi.tempStuSpecialdir & "\word2010")
        ' No file of q9 to restore: nothing to show, and no FormatException from the type name.
        form.recover("select", "q9")
        Assert.True(Directory.Exists(alsanix.mykaoshi.studnetfolder & "\word2010"))
        form.recover("unknown", "q9")
        form.Dispose()
    End Sub
End Class
