Imports System.IO
Imports System.Reflection
Imports testxml
Imports testxml.WinDeleGate
Imports Xunit

''' <summary>
''' The exam window's session jobs that the page reaches (getbup, takewindowcontrol) or that run
''' beside it (resume, file-change marks, the student-file check, the title marquee). The page is
''' stood for by the WinDG delegates; frmtest is never shown (its Load needs a browser engine).
''' </summary>
Public Class SessionTests
    Private Shared Function NewFrmtest() As frmtest
        Return New frmtest({ExamFixture.KsId, "", "", "", "", "", "", "", "", "", "60|1"}, New Form)
    End Function

    Private Shared Function Run(ByVal frm As frmtest, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return GetType(frmtest).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, args)
    End Function

    Private Shared Function Decrypt(ByVal file As String) As String
        Dim s As String = Nothing
        encryption.DecryptText(file, s)
        Return s
    End Function

    ''' <summary>The page calls that the test records: "script:param,param" or "element id".</summary>
    Private Shared Function RecordPage() As List(Of String)
        Dim calls As New List(Of String)
        WinDG.BrowserInvokeScript = Sub(cmd, p) calls.Add(cmd & ":" & String.Join(",", p))
        WinDG.BrowserGetElementById = Function(id)
                                          calls.Add(id)
                                          Return Nothing
                                      End Function
        WinDG.MeInvoke = Sub(id, v)
                             SyncLock calls
                                 calls.Add(id & "=" & v)
                             End SyncLock
                         End Sub
        Return calls
    End Function

    ''' <summary>A question file of type 15 (word2010) as showxmltohtml registers it, with its original in the exam folder.</summary>
    Private Shared Function WordFile(ByVal fx As ExamFixture) As String
        alsanix.mykaoshi.IniKaoshiENV()
        Dim bp As String = Path.Combine(fx.Folder, "word2010", "q7a.bp")
        Directory.CreateDirectory(Path.GetDirectoryName(bp))
        File.WriteAllText(bp, "original")
        File.SetLastWriteTime(bp, Now.AddHours(-1))
        Dim stu As String = Path.Combine(alsanix.mykaoshi.studnetfolder, "word2010", "q7a.bp")
        Directory.CreateDirectory(Path.GetDirectoryName(stu))
        File.Copy(bp, stu, True)
        alsanix.mykaoshi.kaoshifile = New kaoshifile
        alsanix.mykaoshi.kaoshifile.AddSortedDict(15, "q7", "h7")
        Return stu
    End Function

    ' The page saves the time left and the visited marks; a resumed exam gets them back when the
    ' page has loaded (covererror), and the record frmtest_Load leaves names the student.
    <Fact>
    Public Sub GetbupSavesWhatAResumedExamGetsBack()
        Using fx As New ExamFixture, frm As frmtest = NewFrmtest()
            frm.getbup("1&1,2;2&1", "00:45:30", 1)
            frm.getbup("ignored", "00:40:00", 0)
            Assert.Equal("00:40:00", Decrypt(alsanix.myLog.MyTimeLogpath))
            Assert.Equal("1&1,2;2&1", Decrypt(alsanix.myLog.DaLogpath))
            Dim calls As List(Of String) = RecordPage()
            Run(frm, "covererror")
            Assert.Empty(calls)
            alsanix.mykaoshi.continuedkaoshi = True
            Run(frm, "covererror")
            Assert.Equal({"setTimelast:2400", "navmodule1", "navmodule2"}, calls)
            ' The resume record, written as frmtest_Load writes it.
            With alsanix.mykaoshi
                encryption.EncryptText(.tempspecialdir & "\" & appcom.mypsw, .ks_id & "|" & .student_name & "|" & .kaoshititle & "|" & alsanix.myLog.kaoshilogpath)
            End With
            Dim id As String = "", name As String = "", title As String = Nothing, log As String = ""
            Assert.True(alsanix.myLog.checkerrortest(id, name, title, log))
            Assert.Equal({ExamFixture.KsId, ExamFixture.Student, "", alsanix.myLog.kaoshilogpath}, {id, name, title, log})
            alsanix.mykaoshi.student_name = "s02"
            Assert.False(alsanix.myLog.checkerrortest(id, name))
            ' The submit button ends the exam for good: nothing is left to resume.
            alsanix.mykaoshi.student_name = ExamFixture.Student
            Run(frm, "bt_submit_Click", Nothing, EventArgs.Empty)
            Assert.False(alsanix.myLog.checkerrortest(id, name))
            Assert.False(File.Exists(alsanix.myLog.MyTimeLogpath) OrElse File.Exists(alsanix.myLog.DaLogpath))
        End Using
    End Sub

    ' A student's save in a question folder marks the question on the page ("1"); putting the
    ' original back clears it ("0"). A resumed exam replays every folder (f_changed).
    <Fact>
    Public Sub FileChangesInTheStudentFolderMarkThePage()
        Using fx As New ExamFixture, frm As frmtest = NewFrmtest()
            Dim stu As String = WordFile(fx)
            Dim calls As List(Of String) = RecordPage()
            Run(frm, "UsingFileSystemWatcher", alsanix.mykaoshi.studnetfolder)
            Try
                File.AppendAllText(stu, " edited")
                For i As Integer = 1 To 100
                    If calls.Count > 0 Then Exit For
                    Threading.Thread.Sleep(100)
                Next
                Assert.Equal({"h7=1"}, calls)
            Finally
                CType(GetType(frmtest).GetField("fswWatcher", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm), FileSystemWatcher).EnableRaisingEvents = False
            End Try
            File.Copy(Path.Combine(fx.Folder, "word2010", "q7a.bp"), stu, True)
            alsanix.mykaoshi.kaoshifile.checkdir("word2010")
            alsanix.mykaoshi.kaoshifile.checkdir("word2010")
            Assert.Equal({"h7=1", "h7=0"}, calls)
            ' Resumed with an edited file: the replay marks it again.
            File.AppendAllText(stu, " again")
            Using resumed As frmtest = NewFrmtest()
                Run(resumed, "f_changed", Path.GetDirectoryName(stu) & "\_upload.xml", "word2010\_upload.xml")
            End Using
            Assert.Equal({"h7=1", "h7=0", "h7=1"}, calls)
        End Using
    End Sub

    ' Timer1 checks the files handed in for the bq questions: missing, too old, or too large
    ' for their kind (the extension without its dot).
    <Fact>
    Public Sub StudentFileCheckReportsMissingOldAndLargeFiles()
        Dim libword As String = "<kaoshi title='T' ksbaser='B'><bq tihao='q7'><postfile file='a.picgif' /><postfile file='b.mytxt' /></bq>" &
                                "<bq tihao='q8'><postfile file='c.doc' /><postfile file='d.doc' /></bq></kaoshi>"
        Using fx As New ExamFixture(libword)
            fx.Load()
            _chkfen_web.closewebThread(0)
            Dim bq As String = Path.Combine(alsanix.mykaoshi.studnetfolder, appcom.subjective_question_path)
            Dim sized = Sub(q As String, name As String, size As Long)
                            Directory.CreateDirectory(Path.Combine(bq, q))
                            Using s As New FileStream(Path.Combine(bq, q, name), FileMode.Create)
                                s.SetLength(size)
                            End Using
                        End Sub
            sized("q7", "a.picgif", 2 * 1024 * 1024 + 1)
            sized("q7", "b.mytxt", 5 * 1024 * 1024)
            sized("q8", "c.doc", 10)
            File.SetLastWriteTime(Path.Combine(bq, "q8", "c.doc"), Now.AddDays(-5))
            Dim found As Boolean = False, msg As String = Nothing
            alsanix.mykaoshi.GetStuFilesChange(found, msg)
            Assert.True(found)
            Assert.Contains("大于2M图片:a.picgif，", msg)
            Assert.DoesNotContain("b.mytxt", msg)
            Assert.Contains("（题号:c.doc）创建时间过长", msg)
            Assert.Contains("文件丢失:d.doc，", msg)
            sized("q7", "b.mytxt", 5 * 1024 * 1024 + 1)
            alsanix.mykaoshi.GetStuFilesChange(found, msg)
            Assert.Contains("大于5M文本:b.mytxt，", msg)
        End Using
    End Sub

    ' The title turns one character every 3 seconds (after 5) until StopTimer (hand-in, close).
    <Fact>
    Public Sub TitleMarqueeTurnsUntilStopped()
        Using fx As New ExamFixture, frm As frmtest = NewFrmtest()
            frm.Text = "Student Name:s01  Final"
            Dim h As IntPtr = frm.Handle
            frm.StartTimer()
            Dim until As DateTime = Now.AddSeconds(8)
            While frm.Text = "Student Name:s01  Final" AndAlso Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            End While
            frm.StopTimer()
            Assert.Equal("tudent Name:s01  FinalS", frm.Text)
            until = Now.AddSeconds(3.5)
            While Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            End While
            Assert.Equal("tudent Name:s01  FinalS", frm.Text)
        End Using
    End Sub

    ' The page maximises the window (pinned to the corner) and makes it small again for marking.
    <Fact>
    Public Sub TakewindowcontrolMaximisesPinnedOrRestores()
        Using fx As New ExamFixture, frm As frmtest = NewFrmtest()
            frm.takewindowcontrol(appcom.window_max)
            Assert.Equal(Screen.PrimaryScreen.WorkingArea.Size, frm.Size)
            frm.Left = 50
            Assert.Equal(Point.Empty, frm.Location)
            frm.takewindowcontrol(appcom.window_normal, 1)
            Assert.Equal(New Rectangle(10, 10, 560, 300), frm.Bounds)
            frm.Left = 50
            Assert.Equal(50, frm.Left)
            frm.takewindowcontrol(appcom.window_normal)
            Assert.Equal(50, frm.Left)
        End Using
    End Sub
End Class
