Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports testxml
Imports testxml.Kaoshi
Imports testxml.WinDeleGate
Imports Xunit

''' <summary>
''' Answering and submitting: the page hands its answers to frmtest.mbp, which marks them
''' (objective and batch), shows the result page, backs the answers up, uploads them to the
''' receivefile.ashx stand-in, packs them, and leaves the result in encryption.value. The page is
''' stood for by the WinDG delegates; frmtest is never shown (its Load needs a browser engine).
''' </summary>
Public Class SubmitTests
    Implements IDisposable
    ''' <summary>Paper 8 (Word) holds question 108, worth 10.</summary>
    Private Const LibWord As String = "<kaoshi title='Computer basics' ksbaser='Final exam'>" &
        "<试卷><试题><试题 tp_no='8' st_id='108' st_fs='10'><题库 st_fs='10' st_shu='1' /></试题></试题></试卷></kaoshi>"
    ''' <summary>The answer backup aaaaaaaa.xml: one OPTION per question, by its label.</summary>
    Private Const Options As String = "<paper><OPTION Type='103' Model='1' index='3题' Answer='' answerBase64='' readanswerBase64='' />" &
        "<OPTION Type='108' Model='8' index='8题' Answer='' answerBase64='' readanswerBase64='' /></paper>"
    Private Const Answers As String = "3;2|L4.1;2|L4.2;5"
    Private ReadOnly fx As New ExamFixture(LibWord)
    Private ReadOnly url As String = "http://127.0.0.1:" & FreePort()
    Private ReadOnly receiver As New ExamService.ReceiveFile(Path.Combine(fx.Root, "received"))
    Private page As String

    Public Sub New()
        receiver.Start(url)
        alsanix.mykaoshi.Url = url
        alsanix.OutParam = "s01|k101"
        WinDG.BrowserDocumentWrite = Sub(t) page = t
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        receiver.Dispose()
        fx.Dispose()
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>
    ''' Loads the exam with the page built as showxmltohtml builds it: module 1 holds a single
    ''' choice "3" (option 2 right, worth 2) and a fill-in "L4" (blanks 2 and 4, worth 3), module 2
    ''' the Word question "8" (qid 108, worth 10), whose rule sends it to the Office grading engine
    ''' and whose student file matches the reference. Returns the exam window over it.
    ''' </summary>
    Private Function Exam(ByVal display As SByte) As frmtest
        fx.WriteDat(Path.Combine("officexml", "st3.dat"), "<试卷><试题><试题><题库><子节点 st_pretest='整体性' pre_type='15' qid='108' /></题库></试题></试题></试卷>")
        File.WriteAllText(Path.Combine(fx.Folder, "aaaaaaaa.xml"), Options)
        Dim reference As String = Path.Combine(fx.Folder, "项目档案", "108", "108.doc")
        Directory.CreateDirectory(Path.GetDirectoryName(reference))
        Directory.CreateDirectory(Path.Combine(fx.Folder, "图片"))
        File.WriteAllText(reference, "the letter")
        Dim modules As New ArrayList
        fx.Load(Function(folder, load)
                    Dim word As New alsanix.msub(1, "Word", "", 0, 8, "", 1, 10, 1)
                    word.starray.Add(New alsanix.shiti(0, 1, "108", "i_8", 0, 10, "Format the letter", 0, 0, Nothing))
                    alsanix.mykaoshi.kaoshifile.AddSortedDict(8, "108", "8")
                    Dim m1 As alsanix.modules = ExamFixture.TheoryModule("103", "104"), m2 As New alsanix.modules(2, 0, "Practice", "", 1)
                    m2.msubarray.Add(word)
                    For Each m As alsanix.modules In {m1, m2}
                        m.getlftstring("", "")
                        modules.Add(m)
                    Next
                    m2.Dispose()
                    Return True
                End Function)
        Dim stu As String = Path.Combine(alsanix.mykaoshi.studnetfolder, "R200", "108.doc")
        Directory.CreateDirectory(Path.GetDirectoryName(stu))
        File.Copy(reference, stu)
        alsanix.mykaoshi.display_result = display
        Dim frm As New frmtest({ExamFixture.KsId, "", "", "", "", "", "", "", "", "", "60|0"}, New Form)
        GetType(frmtest).GetField("modulesarraylist", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(frm, modules)
        Return frm
    End Function

    ''' <summary>
    ''' The page's submit: mbp with the answers. The texts of the message boxes it shows, joined by
    ''' "|", must equal boxes; by default the one box that reports the answer archive refused behind
    ''' the licence gate.
    ''' </summary>
    Private Shared Sub Submit(ByVal frm As frmtest, Optional ByVal boxes As String = Nothing)
        Dim shown As String = Answering(Sub() frm.mbp(Answers, "00:10:00", "0"))
        Assert.Equal(If(boxes, alsanix.mykaoshi.err("0") & alsanix.mykaoshi.kaoshifile.cabtempfile), shown)
    End Sub

    ''' <summary>
    ''' Runs act on a thread of its own, as the page's call runs, and answers each message box it
    ''' shows (one waits forever under Xvfb) by closing it, which is Cancel where there is one.
    ''' Returns the boxes' texts joined by "|"; a call that has not returned in 30 s fails the test.
    ''' </summary>
    Private Shared Function Answering(ByVal act As Action) As String
        Dim err As Exception = Nothing, shown As New List(Of Form), texts As New List(Of String)
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              act()
                                          Catch ex As Exception
                                              err = ex
                                          End Try
                                      End Sub) With {.IsBackground = True}
        t.Start()
        Dim deadline As Date = Now.AddSeconds(30)
        While Not t.Join(100)
            Assert.True(Now < deadline, "the call did not return")
            Try
                For Each box As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType.Name = "MessageBoxForm" AndAlso Not shown.Contains(f)).ToList
                    shown.Add(box)
                    texts.Add(CStr(box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                    box.Invoke(New MethodInvoker(AddressOf box.Close))
                Next
            Catch ex As InvalidOperationException
            End Try
        End While
        If err IsNot Nothing Then Throw err
        Return String.Join("|", texts)
    End Function

    ''' <summary>Raises frmtest's FormClosing as closing the window does.</summary>
    Private Shared Function Closing(ByVal frm As frmtest) As Boolean
        Dim e As New FormClosingEventArgs(CloseReason.UserClosing, False)
        GetType(Form).GetMethod("OnFormClosing", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, {e})
        Return e.Cancel
    End Function

    ' mbp marks the page's answers (checkanswer) and the practical questions (markingbatchpaper,
    ' setfs) into the answer table, and the result page shows the sums per module and sub-module
    ' from the marked rows; the answer archive is refused behind the licence gate, which the
    ' hand-in reports, so the window then closes (FormClosing goes through).
    <Fact>
    Public Sub SubmitMarksTheAnswersAndShowsTheSums()
        Using frm As frmtest = Exam(1)
            Submit(frm)
            Dim rows = alsanix.mykaoshi.clskstab.ksDataSet.Tables("student").Rows.Cast(Of DataRow)
            Assert.Equal("3:2:2 L4.1:2:1.5 L4.2:5:0 8::10", String.Join(" ", rows.Select(Function(r) r("tino") & ":" & r("stuanswer") & ":" & r("fsstandard"))))
            Assert.Contains("Theory->3.5/5", page)
            Assert.Contains("Single choice->2.0/2", page)
            Assert.Contains("Fill in->1.5/3", page)
            Assert.Contains("Practice->10.0/10", page)
            Assert.Contains("class='title'>8</TD><TD style='width:150px;' class='fenshustr'>10.0</TD>", page)
            Assert.False(Closing(frm))
        End Using
    End Sub

    ' A paper of type 1 (prerec "60|1") shows only the total line, with the paper's full mark.
    <Fact>
    Public Sub ResultPageOfTypeOneShowsTheFullMark()
        Using frm As frmtest = Exam(1)
            alsanix.mykaoshi.sj_type = 1
            Submit(frm)
            Assert.Contains("class='fenshustr'>/15</TD>", page)
        End Using
    End Sub

    ' Closing the window before handing in asks first; Cancel goes back to the exam, whose task
    ' web server keeps serving.
    <Fact>
    Public Sub CancelledCloseKeepsTheTaskServer()
        Using frm As New frmtest({ExamFixture.KsId, "", "", "", "", "", "", "", "", "", "60|0"}, New Form)
            Dim port As Integer = FreePort(), cancelled As Boolean
            _chkfen_web.WServer = New wServer(fx.Root, "127.0.0.1", port)
            Assert.StartsWith("Please press the submit button", Answering(Sub() cancelled = Closing(frm)))
            Assert.True(cancelled)
            Using client As New TcpClient("127.0.0.1", port)
            End Using
            _chkfen_web.closewebThread(0)
        End Using
    End Sub

    ' A subjective question (type 12) shows on the result page its share of the full mark that its
    ' record in the question details gives (user_score, a percentage): q7's 50 of 4.
    <Fact>
    Public Sub ResultPageShowsTheSubjectiveScoreFromTheDetails()
        Using frm As frmtest = Exam(1)
            Dim essay As New alsanix.msub(1, "Essay", "", 0, 12, "", 1, 4, 1)
            essay.starray.Add(New alsanix.shiti(0, 1, "q7", "i_9", 0, 4, "Describe the network", 0, 0, Nothing))
            Dim m3 As New alsanix.modules(3, 0, "Subjective", "", 1)
            m3.msubarray.Add(essay)
            m3.getlftstring("", "")
            CType(GetType(frmtest).GetField("modulesarraylist", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm), ArrayList).Add(m3)
            Submit(frm)
            Assert.Contains("Subjective->0.0/4</TD> <TD colspan='3'> <table width='100' ><PF> Score:2</table>", page)
        End Using
    End Sub

    ' The page re-grades one question through recheckti, which hands markingpaper the name of the
    ' question's paper type; the score goes back to the page through WebBrowser1.Document, which
    ' Mono lacks, so the test stops short of recheckti and shows that each name it passes is graded
    ' by markingpaper: "select" (papers 8 and 15) as batch paper 8 is, against the Word reference.
    <Fact>
    Public Sub EachNameRecheckPassesIsGradedByMarkingpaper()
        Using frm As frmtest = Exam(1)
            Dim fen As Single = 10
            Assert.Equal("理论分:10 实得分:10" & vbCrLf, alsanix.markingpaper("select", "108", alsanix.mykaoshi.studnetfolder, fen))
            For Each name As String In {"fen_fib", "feng_object", "select_sort", "fenshuict", "subjective_question"}
                Assert.NotEqual("", alsanix.markingpaper(name, "108", alsanix.mykaoshi.studnetfolder, fen))
            Next
        End Using
    End Sub

    ' Each Office question is marked by its own rule: 107's Excel rule, listed first, leaves 108
    ' to the Word scorer that its rule names.
    <Fact>
    Public Sub OfficeQuestionIsMarkedByItsOwnRule()
        Using frm As frmtest = Exam(1)
            Dim doc As New Xml.XmlDocument
            doc.LoadXml("<sj><试卷><试题><试题><题库><子节点 st_pretest='整体性' pre_type='16' qid='107' /><子节点 st_pretest='整体性' pre_type='15' qid='108' /></题库></试题></试题></试卷></sj>")
            encryption.sjdetailnode = doc.DocumentElement
            Dim fen As Single = 10
            Assert.Equal("理论分:10 实得分:10" & vbCrLf, alsanix.markingpaper("select", "108", alsanix.mykaoshi.studnetfolder, fen))
        End Using
    End Sub

    ' Without the result shown: the backup (_fen.txt and the .out.xml copy) holds each question's
    ' score with its key and answer in base64; the copy is uploaded, and encryption.value hands back
    ' the encrypted answers plus the receiver's reply. Closing then goes through and stops the task
    ' web server; the submit button clears the folders and the resume records.
    <Fact>
    Public Sub SubmitBacksUpUploadsAndHandsBackTheResult()
        Using frm As frmtest = Exam(0)
            File.WriteAllText(Path.Combine(fx.Folder, "stucontent.xml"), "")
            Submit(frm)
            Assert.Equal("<!-- Total Subjactive Score is /-->", page)
            Dim fen As New Xml.XmlDocument
            fen.Load(Path.Combine(fx.Folder, ExamFixture.KsId & "_fen.txt"))
            Assert.Equal("2.00,Mg==,Mg==|10.00,,", String.Join("|", fen.SelectNodes("//OPTION").Cast(Of Xml.XmlElement).Select(
                         Function(o) o.GetAttribute("Answer") & "," & o.GetAttribute("answerBase64") & "," & o.GetAttribute("readanswerBase64"))))
            Dim backup As String = File.ReadAllText(Path.Combine(fx.Folder, "stucontent.xml"))
            Assert.Contains("index=""8题"" Answer=""10.00""", backup)
            Dim uploaded() As Byte = File.ReadAllBytes(Path.Combine(receiver.Folder, "aaaaaaaa.xml.out.xml"))
            Assert.Equal(Encoding.GetEncoding("GB18030").GetBytes(backup), uploaded)
            Assert.Equal("upload_file umweb s01|k101", String.Join(" ", receiver.Last("transcode"), receiver.Last("sys"), receiver.Last("param")))
            Dim value As String = encryption.value, prop As Integer = encryption.value.IndexOf("<prop>")
            Assert.StartsWith("aes:", value)
            Assert.Equal(backup, encryption.DecryptTextFromtext(value.Substring(4, prop - 4), encryption.urltextkey))
            Assert.Equal("<prop>aaaaaaaa.xml.out.xml " & uploaded.Length, value.Substring(prop))

            Dim port As Integer = FreePort()
            _chkfen_web.WServer = New wServer(fx.Root, "127.0.0.1", port)
            Assert.False(Closing(frm))
            Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", port))

            Dim record As String = Path.Combine(alsanix.mykaoshi.tempspecialdir, appcom.mypsw)
            File.WriteAllText(record, "")
            GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm.bt_submit, {EventArgs.Empty})
            Assert.False(File.Exists(record))
            Assert.Empty(Directory.GetFileSystemEntries(fx.Folder))
            Assert.Empty(Directory.GetFileSystemEntries(alsanix.mykaoshi.studnetfolder))
        End Using
    End Sub

    ' makecab fills the packing folder (packti copies each registered question's files, the
    ' callback adds the logs) and hands it to the cabinet wrapper, whose licence check refuses:
    ' makecab returns False and empties the folder. backupcab keeps three copies in turn.
    <Fact>
    Public Sub PackingFillsTheFolderThenTheArchiveIsRefused()
        alsanix.mykaoshi.studnetfolder = Path.Combine(fx.Root, "stu")
        For Each f As String In {"word2010\108a.bp", "word2010\109a.bp", "windows\w1\a.txt"}
            Dim full As String = Path.Combine(alsanix.mykaoshi.studnetfolder, f.Replace("\", "/"))
            Directory.CreateDirectory(Path.GetDirectoryName(full))
            File.WriteAllText(full, f)
        Next
        alsanix.myLog.savelog("packing", linlog.lintype.debug)
        Dim kf As New kaoshifile
        kf.AddSortedDict(8, "108", "h8")
        kf.AddSortedDict(7, "107", "h7")
        Dim packed As String = ""
        Assert.False(kf.makecab("t1", Sub(target)
                                          alsanix.myLog.CopyLogDirtoTarget(target)
                                          packed = String.Join(" ", Directory.GetFiles(target, "*", SearchOption.AllDirectories).Select(
                                                   Function(f) f.Replace("\", "/").Substring(f.Replace("\", "/").IndexOf("/t1/") + 4)).OrderBy(Function(f) f, StringComparer.Ordinal))
                                      End Sub))
        Assert.Equal("debug.log windows/w1/a.txt word2010/108a.bp", packed)
        Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(fx.Folder, "t1")))

        alsanix._CabFileModel.CabBackUpFolder = Path.Combine(fx.Root, "bak")
        Dim cab As String = Path.Combine(fx.Folder, "t1.cab")
        For i As Integer = 1 To 4
            File.WriteAllText(cab, "cab" & i)
            alsanix._CabFileModel.backupcab(cab)
        Next
        Assert.Equal("cab4 cab2 cab3", String.Join(" ", {1, 2, 3}.Select(Function(n) File.ReadAllText(Path.Combine(fx.Root, "bak", n & ".rar")))))
    End Sub

    ' The cabinet wrapper's file list names each file's folder relative to the packed folder, also
    ' where the file's name occurs in its folder's name ("a" in "data").
    <Fact>
    Public Sub CabinetFileListKeepsEachFilesFolder()
        Dim dir As String = Path.Combine(fx.Root, "pack")
        Directory.CreateDirectory(Path.Combine(dir, "data"))
        File.WriteAllText(Path.Combine(dir, "b.txt"), "b")
        File.WriteAllText(Path.Combine(dir, "data", "a"), "a")
        Dim list As New List(Of Beldavia.CabDotNet.cabfileclass)
        Call New Beldavia.CabDotNet.wincab("YOUR_WINCAB_CODE").get_filelist(dir, dir, list)
        Assert.Equal({"", "data"}, list.Select(Function(c) c.pathname.Trim(Path.DirectorySeparatorChar)))
    End Sub

    ' checkanswer by model: 1 exact, 2 the chosen options exactly the right ones, 4 ignoring case,
    ' 5 URL-decoded and not scored, 6 per character (+0.1); other models are left alone. A wrong
    ' answer gets the question's explanation. setfs and gettablevalue find a row by type and qid,
    ' or by the question's label.
    <Fact>
    Public Sub CheckanswerModelsAndTheTableLookups()
        Dim doc As New Xml.XmlDocument
        doc.LoadXml(String.Format("<kaoshi><OPTION Type='1'><C>{0}</C><GATI C='1'><A>{1}</A></GATI><GATI C='0'><A>{2}</A></GATI></OPTION></kaoshi>",
                                  encryption.EncryptTextFromtext("Pick two", encryption.textkey), encryption.EncryptTextFromtext("Two", encryption.textkey), encryption.EncryptTextFromtext("One", encryption.textkey)))
        encryption.kaoshirootnode = doc.DocumentElement
        Dim tab As New kaoshitab
        tab.createtable()
        tab.add_shiti(1, 1, 1, "a", 1, "1", "a", "2", 4)
        tab.add_shiti(1, 1, 2, "b", 2, "2", "b", "1△3", 4)
        tab.add_shiti(1, 1, 3, "c", 4, "3", "c", "Paris", 4)
        tab.add_shiti(1, 1, 4, "d", 5, "4", "d", "", 4)
        tab.add_shiti(1, 1, 5, "e", 6, "5", "e", "ABCD", 10)
        tab.add_shiti(1, 1, 6, "f", 3, "6", "f", "x", 4)
        Dim explain As String = "", score = Function(t As String) tab.ksDataSet.Tables("student").Select("tino='" & t & "'")(0)
        tab.checkanswer("a", "1", explain)
        Assert.Equal("题目: Pick two|答案：Two|One|", explain.Replace(vbCrLf, "|").Replace(vbLf, "|"))
        For Each a As String() In {({"a", "2"}), ({"b", "3△1"}), ({"c", "paris"}), ({"d", "a%20b"}), ({"e", "ABXD"}), ({"f", "x"})}
            explain = "kept"
            tab.checkanswer(a(0), a(1), explain)
        Next
        Assert.Equal("kept", explain)
        Assert.Equal("4:2 4:3△1 4:paris 0:a b 7.6:ABXD 0:", String.Join(" ", "abcdef".Select(Function(t) score(t)("fsstandard") & ":" & score(t)("stuanswer"))))
        tab.checkanswer("b", "1△4", explain)
        Assert.Equal(0.0F, score("b")("fsstandard"))
        ' Only some of the right options chosen: no mark.
        tab.checkanswer("b", "3", explain)
        Assert.Equal(0.0F, score("b")("fsstandard"))

        tab.setfs("3", "6", 3, "key", "done")
        tab.setfs("3", "5", 9, "", "")
        Dim rec As Single, answer As String = "", stuanswer As String = ""
        tab.gettablevalue("3", "6", rec, answer, stuanswer)
        Assert.Equal("3:key:done", rec & ":" & answer & ":" & stuanswer)
        tab.gettablevalue("e", rec, answer, stuanswer)
        Assert.Equal("7.6:ABCD:ABXD", rec & ":" & answer & ":" & stuanswer)
    End Sub

    ' The page builder registers a multiple choice with the key that checkanswer marks: the right
    ' options chosen, in any order, earn the full mark.
    <Fact>
    Public Sub MultipleChoiceIsMarkedOnTheRegisteredKey()
        alsanix.mykaoshi.clskstab = New kaoshitab
        alsanix.mykaoshi.clskstab.createtable()
        Dim multi As New alsanix.msub(1, "Multiple choice", "", 0, 2, "", 1, 4, 1)
        Dim q As New alsanix.shiti(0, 1, "105", "i_5", 0, 4, "Which are even?", 0, 0, Nothing)
        q.daanarray.AddRange({New alsanix.Answer(0, 1, 0, "Two", "1"), New alsanix.Answer(0, 2, 0, "Three", "0"), New alsanix.Answer(0, 3, 0, "Four", "1")})
        multi.starray.Add(q)
        Dim m As New alsanix.modules(1, 0, "Theory", "", 1)
        m.msubarray.Add(multi)
        m.getlftstring("", "")
        m.Dispose()
        Dim explain As String = ""
        alsanix.mykaoshi.clskstab.checkanswer("5", "3△1", explain)
        Assert.Equal(4.0F, alsanix.mykaoshi.clskstab.ksDataSet.Tables("student").Select("tino='5'")(0)("fsstandard"))
    End Sub

    ' The batch marking first checks the office XML files against their sizes at load: a changed
    ' one stops it before any question is marked.
    <Fact>
    Public Sub BatchMarkingStopsOnAChangedOfficeXml()
        Using frm As frmtest = Exam(1)
            Dim xml As String = Path.Combine(fx.Folder, "officexml", "st.xml")
            File.WriteAllText(xml, New String("x"c, 40))
            alsanix.mykaoshi.xmlofficesize(xml) = 20
            Dim fenarray As New ArrayList
            Assert.Equal("批量判分暂只支持32位操作系统", alsanix.markingbatchpaper(ExamFixture.KsId, alsanix.mykaoshi.studnetfolder, fenarray, frm.Labfront))
            Assert.Equal(0.0F, alsanix.mykaoshi.clskstab.ksDataSet.Tables("student").Select("tino='8'")(0)("fsstandard"))
        End Using
    End Sub

    ' The upload tries three times, reporting each try; a missing file is not tried; only the
    ' answer-upload code (filetest) hands the reply back.
    <Fact>
    Public Sub UploadTriesThreeTimesAndHandsBackOnlyTheTestReply()
        Dim said As New List(Of String), reply As String = "x"
        TranFile.displaymessage = Sub(m) said.Add(m)
        Dim file As String = Path.Combine(fx.Folder, "a.xml")
        IO.File.WriteAllText(file, "<a/>")
        Assert.False(TranFile.UploadFile("http://127.0.0.1:" & FreePort(), file, "p", appcom.upload_file, reply))
        Assert.Equal("上传文件第1次失败，再尝试第2|上传文件第2次失败，再尝试第3|上传文件第3次失败，再尝试第4", String.Join("|", said))
        Assert.Equal("", reply)
        said.Clear()
        Assert.False(TranFile.UploadFile(url, file & "x", "p", appcom.upload_file, reply))
        Assert.Empty(said)
        Assert.True(TranFile.UploadFile(url, file, "p", "other", reply))
        Assert.Equal("上传文件第1次成功", said.Single)
        Assert.Equal("", reply)
        Assert.Equal("<a/>", IO.File.ReadAllText(Path.Combine(receiver.Folder, "a.xml")))
    End Sub
End Class
