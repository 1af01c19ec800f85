Imports System.IO
Imports testxml
Imports testxml.Kaoshi

' The exam client keeps its state in shared modules (alsanix, encryption), so tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' An exam folder as copytempfile leaves it once the package is extracted (the cabinet wrapper's
''' licence check refuses every package, so tests start behind it), with the globals set as
''' clstestform sets them. Its data files are encrypted with the code's own functions under Key,
''' which is set on encryption's public key fields (the shipped text key is too long for DES).
''' Everything lives under Root and goes with Dispose.
''' </summary>
Public Class ExamFixture
    Implements IDisposable
    Public Const Key As String = "TESTKEY8"
    Public Const KsId As String = "k101"
    Public Const Student As String = "s01"
    ''' <summary>libword.xml: the paper (modules) and the questions whose files are handed in (bq).</summary>
    Public Const LibWord As String = "<kaoshi title='Computer basics' ksbaser='Final exam'>" &
        "<module idx='1' show='0' title='Theory' amount='2 questions' />" &
        "<bq tihao='q7'><postfile file='q7a.doc' /></bq><bq tihao='q8'><postfile file='q8b.xls' /></bq></kaoshi>"
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "exam" & Guid.NewGuid.ToString("N"))
    ''' <summary>The extracted exam folder (mykaoshi.tempStuSpecialdir).</summary>
    Public ReadOnly Folder As String

    ''' <summary>
    ''' Lays out libword.xml, officexml\st1.dat and st2.dat (the question details) and office\a.docx
    ''' (the practical parts, as extracted); MyApp's folder and drive are under Root.
    ''' </summary>
    Public Sub New(Optional ByVal libwordxml As String = LibWord)
        encryption.textkey = Key
        encryption.keyname = Key
        alsanix.MyApp = New AppModel
        alsanix.MyApp.str_dlldir = Root
        alsanix.mykaoshi = New kaoshiparamaters
        alsanix.MyApp.driverpath = Path.Combine(Root, "drive")
        alsanix.mykaoshi.tempspecialdir = Path.Combine(Root, "temp")
        alsanix.mykaoshi.ks_id = KsId
        alsanix.mykaoshi.student_name = Student
        Folder = Path.Combine(alsanix.mykaoshi.tempspecialdir, KsId)
        alsanix.mykaoshi.tempStuSpecialdir = Folder
        alsanix.myLog = New linlog(Root, KsId, Student)
        alsanix.mykaoshi.ini(alsanix.myLog.kaoshilogpath)
        alsanix._CabFileModel = New CabFileModel
        Directory.CreateDirectory(Path.Combine(Folder, "officexml"))
        Directory.CreateDirectory(Path.Combine(Folder, "office"))
        WriteXml("libword.xml", libwordxml)
        WriteDat(Path.Combine("officexml", "st1.dat"), "<sj qid='q7' show='15'><user_score>50</user_score></sj>")
        WriteDat(Path.Combine("officexml", "st2.dat"), "<sj qid='q8' show='16'><user_score>0</user_score></sj>")
        File.WriteAllText(Path.Combine(Folder, "office", "a.docx"), "word file")
    End Sub

    ''' <summary>Writes xml to name in the exam folder, encrypted as encryption.Decryptxml reads it.</summary>
    Public Sub WriteXml(ByVal name As String, ByVal xml As String)
        Dim file As String = Path.Combine(Folder, name)
        IO.File.WriteAllText(file, xml)
        Global.BrabeRix.IO.EncryptFile_Key_lin(file, Key)
    End Sub

    ''' <summary>Writes text to name in the exam folder, encrypted as encryption.DecryptTextFromFile reads it.</summary>
    Public Sub WriteDat(ByVal name As String, ByVal content As String)
        Dim file As String = Path.Combine(Folder, name)
        IO.File.WriteAllBytes(file, System.Text.Encoding.Unicode.GetBytes(content))
        Global.BrabeRix.IO.EncryptFile_Key_lin(file, Key)
        IO.File.WriteAllText(file, Convert.ToBase64String(IO.File.ReadAllBytes(file)))
    End Sub

    ''' <summary>
    ''' Runs the load as frmtest_Load does: IniKaoshiENV, then IniKaoshiLoadStFile, with page
    ''' standing for frmtest.showxmltohtml (which needs a browser engine); by default it builds
    ''' nothing and returns True. The practical parts count as extracted (hasoperatest) unless a
    ''' test writes test.txt: the cabinet wrapper's licence check refuses every package.
    ''' </summary>
    Public Sub Load(Optional ByVal page As kaoshiparamaters.showxmltohtml = Nothing)
        alsanix.mykaoshi.hasoperatest = True
        alsanix.mykaoshi.sxth = If(page, Function(f, l) True)
        alsanix.mykaoshi.IniKaoshiENV()
        alsanix.mykaoshi.IniKaoshiLoadStFile()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Root, True)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>A module as showxmltohtml builds it: a single choice (Blue is right) and a fill-in with two blanks.</summary>
    Friend Shared Function TheoryModule(ByVal choiceQid As String, ByVal fillQid As String) As alsanix.modules
        Dim choice As New alsanix.msub(1, "Single choice", "1 question", 0, 1, "", 1, 2, 1)
        Dim q As New alsanix.shiti(0, 1, choiceQid, "i_3", 0, 2, "Which colour?", 0, 0, Nothing)
        q.daanarray.Add(New alsanix.Answer(0, 1, 0, "Red", "0"))
        q.daanarray.Add(New alsanix.Answer(0, 2, 0, "Blue", "1"))
        choice.starray.Add(q)
        Dim fill As New alsanix.msub(2, "Fill in", "", 0, 4, "", 1, 3, 1)
        Dim b As New alsanix.shiti(0, 1, fillQid, "L4", 0, 3, "1+1=[1], 2+2=[2]", 0, 0, Nothing)
        b.daanarray.Add(New alsanix.Answer(0, 1, 0, "", "2"))
        b.daanarray.Add(New alsanix.Answer(0, 2, 0, "", "4"))
        fill.starray.Add(b)
        Dim m As New alsanix.modules(1, 0, "Theory", "2 questions", 2)
        m.msubarray.AddRange({choice, fill})
        Return m
    End Function
End Class
