Imports System.IO
Imports testxml
Imports testxml.Kaoshi
Imports Xunit

Public Class StartTests
    ' frmtest_Load: IniKaoshiENV clears other exams from the temp folder, IniKaoshiLoadStFile
    ' decrypts the paper and the question details, copies the student's files and hands the
    ' folder to the page builder.
    <Fact>
    Public Sub LoadReadsTheExtractedExamFolder()
        Using fx As New ExamFixture
            Dim temp As String = alsanix.mykaoshi.tempspecialdir
            Directory.CreateDirectory(Path.Combine(temp, "k099"))
            Directory.CreateDirectory(Path.Combine(temp, ExamFixture.KsId & "-1"))
            File.WriteAllText(Path.Combine(temp, "k099temptb.dat"), "")
            Dim pagefolder As String = Nothing
            fx.Load(Function(f, l)
                        pagefolder = f
                        Return True
                    End Function)
            Assert.False(Directory.Exists(Path.Combine(temp, "k099")))
            Assert.False(File.Exists(Path.Combine(temp, "k099temptb.dat")))
            Assert.True(Directory.Exists(Path.Combine(temp, ExamFixture.KsId & "-1")))
            Assert.Equal(fx.Folder, pagefolder)
            With alsanix.mykaoshi
                Assert.True(.hasoperatest)
                Assert.Equal("Computer basics", encryption.kaoshirootnode.GetAttribute("title"))
                Assert.Equal("q7 q8", String.Join(" ", encryption.sjdetailnode.ChildNodes.Cast(Of Xml.XmlElement).Select(Function(n) n.GetAttribute("qid"))))
                Assert.Equal("单选题", encryption.sttypenamenode.FirstChild.Attributes("tn").Value)
                Assert.Equal("word file", File.ReadAllText(Path.Combine(.studnetfolder, "office", "a.docx")))
                Assert.Equal(.studnetfolder & "\studentimg", .tempKs_idPicDir)
                Assert.Equal(0, .clskstab.ksDataSet.Tables("student").Rows.Count)
                ' The handed-in files of the bq questions, numbered from 1.
                Dim found As Boolean = False, msg As String = ""
                .GetStuFilesChange(found, msg)
                Assert.Equal("第1题文件丢失:q7a.doc，第2题文件丢失:q8b.xls，", msg)
            End With
        End Using
    End Sub

    <Fact>
    Public Sub LoadStopsOnBadDataAndOnAFailedPage()
        ' With the shipped 13-byte text key DES refuses, and the paper reads as damaged.
        Using fx As New ExamFixture
            encryption.textkey = "YOUR_TEXT_KEY"
            Assert.Equal("文件已经损坏！", Assert.ThrowsAny(Of Exception)(Sub() fx.Load()).Message)
        End Using
        Using fx As New ExamFixture
            Assert.Equal("加载试题文件出错！", Assert.ThrowsAny(Of Exception)(Sub() fx.Load(Function(f, l) False)).Message)
        End Using
        ' A practical package that does not extract stops the load.
        Using fx As New ExamFixture
            File.WriteAllText(Path.Combine(fx.Folder, "office.cab"), "damaged")
            File.WriteAllText(Path.Combine(fx.Folder, "test.txt"), "office.cab")
            Assert.Equal("解压缩操作题文件（文件可能损坏）", Assert.ThrowsAny(Of Exception)(Sub() fx.Load()).Message)
        End Using
        ' An empty test.txt: no practical parts, so the question details are not read.
        Using fx As New ExamFixture
            encryption.sjdetailnode = Nothing
            File.WriteAllText(Path.Combine(fx.Folder, "test.txt"), "")
            fx.Load()
            Assert.False(alsanix.mykaoshi.hasoperatest)
            Assert.Null(encryption.sjdetailnode)
        End Using
    End Sub

    ' showxmltohtml turns each module into a nav entry (getnavstring) and its sub-modules into the
    ' nav list and the question tables (getlftstring), registering each answer key in clskstab; the
    ' page is the ksmoban template with these put in.
    <Fact>
    Public Sub ModulesBuildThePageAndRegisterTheKeys()
        Using fx As New ExamFixture
            alsanix.mykaoshi.clskstab = New kaoshitab
            alsanix.mykaoshi.clskstab.createtable()
            Dim m As alsanix.modules = ExamFixture.TheoryModule("q3", "q4")
            Dim nav As String = m.getnavstring(), lft As String = "", cnt As String = ""
            m.getlftstring(lft, cnt)
            m.Dispose()
            Assert.Contains("tp_index='1' tp_fld='2 questions' onclick='packup_down(this)'", nav)
            Assert.Contains("st_nr='Theory'", nav)
            Assert.Contains("<navno flag='1' tpidx='3' rootidx='1' ti_type='0'>3</navno>", lft)
            Assert.Contains("<navno tpidx='L4' tp_type='4'>L4.2</navno>", lft)
            Assert.StartsWith("<table id='allst1'  tp_idx='220'", cnt)
            Assert.Contains("<a>Blue</a>", cnt)
            Assert.Contains("1+1=[L4.1], 2+2=[L4.2]", cnt)
            ' Key rows: the right option's number, and each blank's answer with its share of the score.
            Dim keys = alsanix.mykaoshi.clskstab.ksDataSet.Tables("student").Rows.Cast(Of DataRow)
            Assert.Equal("3:2:2 L4.1:2:1.5 L4.2:4:1.5", String.Join(" ", keys.Select(Function(r) r("tino") & ":" & r("answer") & ":" & r("fs"))))
            Dim moban As String = testxml.My.Resources.ResourceManager.GetObject(appcom.ksmoban).ToString
            For Each part In {"{0}", "{1}", "{2}", "{3}", "function packup_down(", "function setvalue(", "function setTimelast("}
                Assert.Contains(part, moban)
            Next
        End Using
    End Sub

    ' The start: the request decoded, the exam set up from it (resumed, as the resume record that
    ' frmtest_Load leaves names this student and exam), then the package extraction, which the
    ' cabinet wrapper's licence check refuses; the failure is the result and is logged.
    <Fact>
    Public Sub ShowtestformReturnsThePackageRefusal()
        If Today > New Date(2027, 8, 31) Then Return ' checkexpired would show its MsgBox
        Dim cab As String = Path.GetTempFileName()
        File.WriteAllText(cab, "package")
        alsanix.MyApp = New AppModel
        Dim record As String = Path.Combine(fileoperate.gettempdir(), appcom.mypsw)
        encryption.EncryptText(record, "k777|s77|Mid-term|log")
        Dim request As String = "<ks><ks_id>k777</ks_id><cabpath>" & cab & "</cabpath><params>s77|x,0,1,1,Mid-term</params>" &
            "<version>2.1</version><prerec>60|1</prerec>" &
            "<adr2><![CDATA[http://127.0.0.1:3/adr]]></adr2><remoteaddr2><![CDATA[http://127.0.0.1:2/remote]]></remoteaddr2></ks>"
        Dim result As String = New clstestform().showtestform(Global.BrabeRix.Common.Converter.to_str_encode_lin(request), "getobjectxmlForm")
        Try
            Assert.Equal("创建考试目录失败，请把准考证号以外的文件夹或文件拖动到回收站！", result)
            With alsanix.mykaoshi
                Assert.Equal("k777|" & cab & "|http://127.0.0.1:2/remote|True|s77|Mid-term|2.1|0|1|1",
                             String.Join("|", .ks_id, .tempcabpath, .Url, .continuedkaoshi, .student_name, .kaoshititle, .version, .global_pretest, .display_result, .isupsj))
            End With
            Dim log As String = File.ReadAllText(Path.Combine(alsanix.myLog.kaoshilogpath, "debug.log"), Text.Encoding.GetEncoding("GB2312"))
            Assert.Matches("\d\d:\d\d:\d\d\.\d{3} " & Text.RegularExpressions.Regex.Escape(result), log)
        Finally
            File.Delete(cab)
            File.Delete(record)
            For Each d In Directory.GetDirectories(alsanix.mykaoshi.tempspecialdir, "k777*")
                Directory.Delete(d, True)
            Next
            Directory.Delete(Path.Combine(alsanix.MyApp.str_dlldir, "log", "s77"), True)
        End Try
    End Sub
End Class
