Imports System.IO
Imports System.Reflection
Imports testxml
Imports Xunit

''' <summary>The exam session's services that need no loaded exam: logs, settings, tamper check, web service, helpers.</summary>
Public Class ServiceTests
    Private Shared Function ReadLog(ByVal folder As String, ByVal name As String) As String
        Return File.ReadAllText(Path.Combine(folder, name), System.Text.Encoding.GetEncoding("GB2312"))
    End Function

    ' Each log type has its own file in the exam's log folder; kaoshiparamaters logs there
    ' through kaoshiLinlog.writelog, whose pattern form drops a line it cannot format.
    <Fact>
    Public Sub SavelogWritesEachTypeToItsFileAndWritelogFormats()
        Using f As New ExamFixture
            Dim folder As String = alsanix.myLog.kaoshilogpath
            For Each t As linlog.lintype In [Enum].GetValues(GetType(linlog.lintype))
                alsanix.myLog.savelog("line " & t.ToString, t)
            Next
            Assert.Contains("line rec", ReadLog(folder, "rec.log"))
            Assert.Contains("line web", ReadLog(folder, "web.log"))
            Assert.Contains("line kaoshicab", ReadLog(folder, "kaoshicab.log"))
            Assert.Contains("line file", ReadLog(folder, "filelist.log"))
            alsanix.mykaoshi.writelog("考试开始")
            alsanix.mykaoshi.writelog("重试 {0} 次", New String() {"2"})
            alsanix.mykaoshi.writelog("missing {1}", New String() {"x"})
            Dim debug As String = ReadLog(folder, "debug.log")
            Assert.Contains("line debug", debug)
            Assert.Contains("考试开始", debug)
            Assert.Contains("重试 2 次", debug)
            Assert.DoesNotContain("missing", debug)
        End Using
    End Sub

    ' CopyFolder copies the whole tree: the files at its top as well as those of its subfolders.
    <Fact>
    Public Sub CopyFolderCopiesTheWholeTree()
        Dim src As String = Path.Combine(Path.GetTempPath(), "copy" & Guid.NewGuid.ToString("N"))
        Dim dst As String = src & "_to"
        Directory.CreateDirectory(Path.Combine(src, "x"))
        File.WriteAllText(Path.Combine(src, "f.txt"), "top")
        File.WriteAllText(Path.Combine(src, "x", "g.txt"), "sub")
        Try
            dortato.lyyfilesystem.CopyFolder(src, dst)
            Assert.Equal("top sub", File.ReadAllText(Path.Combine(dst, "f.txt")) & " " & File.ReadAllText(Path.Combine(dst, "x", "g.txt")))
        Finally
            Directory.Delete(src, True)
            If Directory.Exists(dst) Then Directory.Delete(dst, True)
        End Try
    End Sub

    ' At hand-in the logs are copied beside the answers; BackupLog gathers them for an archive
    ' that the licensed cabinet wrapper refuses; isclearlog empties the log folder.
    <Fact>
    Public Sub LogFolderIsCopiedBackedUpWithoutArchiveAndCleared()
        Using f As New ExamFixture
            Dim folder As String = alsanix.myLog.kaoshilogpath
            alsanix.myLog.savelog("handed in", linlog.lintype.rec)
            Dim target As String = Path.Combine(f.Root, "out\logs")
            alsanix.myLog.CopyLogDirtoTarget(target)
            Assert.Contains("handed in", ReadLog(target, "rec.log"))
            GetType(linlog).GetMethod("BackupLog", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(alsanix.myLog, Nothing)
            Dim backup As String = Directory.GetDirectories(folder, "kaoshilog*").Single
            Assert.True(File.Exists(Path.Combine(backup, "rec.log")))
            Assert.Empty(Directory.GetFiles(backup, "*.rar"))
            alsanix.myLog.isclearlog = False
            Assert.True(File.Exists(Path.Combine(folder, "rec.log")))
            alsanix.myLog.isclearlog = True
            Assert.Empty(Directory.GetFiles(folder))
        End Using
    End Sub

    ' The settings come from sysparampter.ini beside the library, read through kernel32's
    ' GetPrivateProfileString (stubs/Kernel32Ini under Mono); a bad value falls back alone.
    <Fact>
    Public Sub GetsysparampterReadsTheIniFile()
        Using f As New ExamFixture
            Dim ini As String = Path.Combine(f.Root, "sysparampter.ini")
            File.WriteAllText(ini, "[param]" & vbLf & "zhtest=255" & vbLf & "answerpara=1" & vbLf & "imagetype=1" & vbLf &
                              "xz_dacourseid=3,5" & vbLf & "displayerr=7" & vbLf & "[debug]" & vbLf & "isdebug=255" & vbLf & "geturl=true" & vbLf)
            alsanix.MyApp.getsysparampter()
            With alsanix.MyApp
                Assert.Equal({255, 1, 1, 7}, {CInt(.zhtest), CInt(.answerpara), CInt(.imagetype), ._displayerr})
                Assert.Equal("3,5", .xz_dacourseid)
                Assert.True(.isdebug)
                Assert.True(.geturl)
            End With
            File.WriteAllText(ini, "[param]" & vbLf & "zhtest=255" & vbLf & "answerpara=x" & vbLf & "imagetype=300" & vbLf & "displayerr=256" & vbLf & "[debug]" & vbLf & "isdebug=1" & vbLf)
            alsanix.MyApp.getsysparampter()
            With alsanix.MyApp
                Assert.Equal({0, 0, 2, 0}, {CInt(.zhtest), CInt(.answerpara), CInt(.imagetype), ._displayerr})
                Assert.Equal("", .xz_dacourseid)
                Assert.False(.isdebug)
                Assert.False(.geturl)
            End With
        End Using
    End Sub

    ' The office XML sizes are recorded at load; marking stops when one changed by more than
    ' 10 bytes. A removed file is not flagged.
    <Fact>
    Public Sub OfficeXmlSizeCheckAllowsTenBytes()
        Using f As New ExamFixture
            Dim dir As String = Path.Combine(f.Folder, "officexml")
            Dim a As String = Path.Combine(dir, "a.xml"), b As String = Path.Combine(dir, "sub\b.xml")
            Directory.CreateDirectory(Path.GetDirectoryName(b))
            File.WriteAllText(a, New String("a"c, 100))
            File.WriteAllText(b, New String("b"c, 50))
            officeFilexmlService.saveofficexmlsize(dir)
            Assert.Equal(2, alsanix.mykaoshi.xmlofficesize.Count)
            File.WriteAllText(a, New String("a"c, 110))
            File.Delete(b)
            Assert.True(officeFilexmlService.checkofficexmlsize())
            File.WriteAllText(a, New String("a"c, 89))
            Assert.False(officeFilexmlService.checkofficexmlsize())
            Assert.Contains("a.xml", ReadLog(alsanix.myLog.kaoshilogpath, "filelist.log"))
        End Using
    End Sub

    ' The proxy takes the service address from My.Settings; the stand-in service listens there.
    <Fact>
    Public Sub ExamServiceProxyCallsTheServiceSyncAndAsync()
        Using f As New ExamFixture, proxy As New examser.lyywservice
            Using server As New ExamService.LyywService(Path.Combine(f.Root, "received"))
                server.Powers.Tables.Add("power").Columns.Add("info")
                server.Powers.Tables(0).Columns.Add("power")
                server.Powers.Tables(0).Rows.Add("s01", "exam")
                server.Powers.Tables(0).Rows.Add("s02", "none")
                server.Start(proxy.Url)
                Assert.True(proxy.GetFileNew("answers\s01.cab", {1, 2, 3}))
                Assert.Equal({1, 2, 3}, File.ReadAllBytes(Path.Combine(server.Folder, "s01.cab")))
                Assert.False(proxy.GetFileNew("", {1}))
                Dim ds As DataSet = proxy.checkpower("s01")
                Assert.Equal("exam", ds.Tables("power").Rows.Cast(Of DataRow).Single()("power"))
                Dim done As New Threading.ManualResetEvent(False)
                Dim asyncSaved As Boolean, asyncRows As Integer = -1
                AddHandler proxy.GetFileNewCompleted, Sub(s, e) asyncSaved = e.Result
                AddHandler proxy.checkpowerCompleted, Sub(s, e)
                                                          asyncRows = e.Result.Tables("power").Rows.Count
                                                          done.Set()
                                                      End Sub
                proxy.GetFileNewAsync("late.txt", {9}, "u1")
                proxy.checkpowerAsync("s03", "u2")
                Assert.True(done.WaitOne(10000))
                Assert.Equal(0, asyncRows)
                For i As Integer = 1 To 50
                    If asyncSaved Then Exit For
                    Threading.Thread.Sleep(100)
                Next
                Assert.True(asyncSaved)
            End Using
        End Using
    End Sub

    ' The page shows a local question picture inline only when it is a JPEG (alsanix imagetype 1).
    <Fact>
    Public Sub ImageHelpersTellJpegAndEncodeIt()
        Using f As New ExamFixture
            Dim jpg As String = Path.Combine(f.Root, "q.jpg"), png As String = Path.Combine(f.Root, "q.png")
            Using bmp As New Bitmap(8, 8)
                bmp.Save(jpg, Imaging.ImageFormat.Jpeg)
                bmp.Save(png, Imaging.ImageFormat.Png)
            End Using
            Assert.True(image.isJpg(jpg))
            Assert.False(image.isJpg(png))
            Assert.False(image.isJpg(Path.Combine(f.Root, "none.jpg")))
            Assert.Contains("none.jpg", ReadLog(alsanix.myLog.kaoshilogpath, "filelist.log"))
            Dim bytes As Byte() = Convert.FromBase64String(image.ImgToBase64String(png))
            Assert.Equal({&HFF, &HD8}, bytes.Take(2).ToArray)
            Assert.Null(image.ImgToBase64String(Path.Combine(f.Root, "none.jpg")))
        End Using
    End Sub

    ' RegexTool: the segment before the last slash, and the string only when it does not end
    ' with the given text.
    <Fact>
    Public Sub RegexToolTakesSegmentsAndTestsTheEnd()
        Assert.Equal("b", RegexTool.takelastxieguang("a/b/c"))
        Assert.Equal("abcx", RegexTool.notincludelaststr("abcx", "xy"))
        Assert.Equal("", RegexTool.notincludelaststr("abcxy", "xy"))
    End Sub

    ' encrypt moves a file's first ten bytes to its end and reports that it did.
    <Fact>
    Public Sub EncryptMovesTheHeadAndReportsIt()
        Using f As New ExamFixture
            Dim file As String = Path.Combine(f.Root, "a.bin")
            IO.File.WriteAllText(file, "0123456789abc")
            Assert.True(encryption.encrypt(file))
            Assert.Equal("abc0123456789", IO.File.ReadAllText(file))
        End Using
    End Sub
End Class
