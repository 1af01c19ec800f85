Option Compare Text
Imports System.Runtime.InteropServices
Imports System.Web
Imports System.IO

''' <summary>
''' Exam window. It hosts the exam page in WebBrowser1, builds that page from the paper XML, marks
''' and uploads the answers when the page submits, and leaves the result string in encryption.value
''' for showtestform to return. The class is ComVisible because frmtest_Load sets it as the
''' browser's ObjectForScripting, so page script can call its public methods (mbp, getbup,
''' recheckti, recover, takewindowcontrol, restartwebserver, SendFile). windowstatus decides what
''' happens when the window is asked to close.
''' </summary>
<ComVisible(True)> _
Public Class frmtest


    Dim cabname As String

    ''' <summary>
    ''' Loading form that clstestform shows while the exam starts. frmtest_Load hides it once the
    ''' page is built, and clstestform disposes it after the dialog ends.
    ''' </summary>
    Dim fm As Form

    ''' <summary>
    ''' Close state read by frmtest_FormClosing. 0 means the exam is running, so closing asks the
    ''' student first. 1 means closing is allowed and the web thread is stopped. 3 means the result
    ''' page is showing, so closing is cancelled until bt_submit sets 1. The close goes ahead
    ''' without any action for any other value.
    ''' </summary>
    Private windowstatus As Byte = 0
    ''' <summary>
    ''' showxmltohtml fills this with one alsanix.modules per module node, in paper order. mbp later
    ''' walks it to sum scores and build the result rows.
    ''' </summary>
    Private modulesarraylist As ArrayList
    ''' <summary>
    ''' Thread-pool timer that scrolls the window title. StartTimer creates it, StopTimer halts it,
    ''' and TimerMethod sets it to Nothing when the form can no longer be invoked.
    ''' </summary>
    Dim objTimer As System.Threading.Timer

    Private Delegate Sub uploadCab(ByVal Makeanyfiletocab As kaoshifile.Makeanyfiletocab)
    ''' <summary>
    ''' Builds the answer cab. It calls kaoshifile.makecab at most three times, each time with a
    ''' fresh name. On the first success it records tempStuSpecialdir\&lt;name&gt;.cab as
    ''' cabtempfile. The Makeanyfiletocab callback is passed straight to makecab; mbp uses it to
    ''' copy the files that go into the cab.
    ''' </summary>
    Private packupandbackupcab As uploadCab = Sub(ByVal Makeanyfiletocab As kaoshifile.Makeanyfiletocab)
                                                  Dim trycount As Integer = 0
                                                  Dim maxtry As Integer = 3
                                                  Dim cabfilename As String = ""
                                                  Dim cabdone As Boolean = False
                                                  While trycount < maxtry
                                                      trycount = trycount + 1
                                                      setpanel("")
                                                      ' The name is the current time as a Windows file
                                                      ' time (100-nanosecond ticks). Each retry therefore
                                                      ' gets a new, purely numeric cab name.
                                                      cabfilename = CStr(System.DateTime.Now.ToFileTime())
                                                      If alsanix.mykaoshi.kaoshifile.makecab(cabfilename, Makeanyfiletocab) Then
                                                          alsanix.mykaoshi.kaoshifile.cabtempfile = alsanix.mykaoshi.tempStuSpecialdir & "\" & cabfilename & ".cab"
                                                          cabdone = True
                                                          Exit While
                                                      End If
                                                      setpanel("")
                                                  End While
                                                  ' Raised after three failed attempts. mbp catches it
                                                  ' in its inner Try and treats it as CABdone = False.
                                                  If Not cabdone Then Throw New System.Exception("")
                                              End Sub

    ''' <summary>
    ''' Watches the student folder for file writes. UsingFileSystemWatcher configures it and
    ''' fswWatcher_Changed receives its events.
    ''' </summary>
    Private fswWatcher As IO.FileSystemWatcher = New IO.FileSystemWatcher

    ''' <summary>
    ''' Debounce table for f_changed. The key is the first folder of a changed path under the
    ''' student folder. The value is the second count (relative to oldDate) when that folder was
    ''' last passed to checkdir.
    ''' </summary>
    Private sourcefilehastable As Hashtable = New Hashtable

    ''' <summary>
    ''' Reference time for the seconds stored in sourcefilehastable. It is reset by
    ''' UsingFileSystemWatcher and moved back for a resumed exam in frmtest_Load.
    ''' </summary>
    Private oldDate As DateTime

    ''' <summary>
    ''' Drives the overlay panel (Panelfront) that covers the page during long steps. setpanel_clear
    ''' hides it and setpanel_freeze shows it. Any other text goes into Labfront but does not make
    ''' the panel visible, so messages appear only between a freeze and a clear.
    ''' </summary>
    Private Sub setpanel(ByVal commandstring As String)


        ' Pumps pending window messages first, so the panel repaints even while the caller blocks
        ' the UI thread with marking or uploading.
        System.Windows.Forms.Application.DoEvents()

        Select Case commandstring
            Case setpanel_clear
                Me.Panelfront.Visible = False
            Case setpanel_freeze
                Me.Panelfront.Refresh()
                Me.Panelfront.Visible = True
            Case Else
                Me.Labfront.Text = commandstring
                Me.Panelfront.Refresh()
        End Select

    End Sub
    ''' <summary>
    ''' param is the array clstestform builds. Only param(10) is read here; it holds
    ''' "prerec|sj_type".
    ''' </summary>
    Public Sub New(ByVal param() As String, ByVal _fm As Form)

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        fm = _fm


        Try
            ' For example, "1|2" gives prerec = 1 and sj_type = 2. Both values go through CSByte,
            ' so each must fit -128..127.
            alsanix.mykaoshi.prerec = CSByte(Split(param(10), separator, -1, CompareMethod.Text)(0))
            alsanix.mykaoshi.sj_type = CSByte(Split(param(10), separator, -1, CompareMethod.Text)(1))

        Catch ex As Exception
            ' Any failure resets prerec to -1, even if the first part parsed: a missing second
            ' part, an empty string or a non-number. sj_type then keeps whatever it held before.
            alsanix.mykaoshi.prerec = -1
        End Try


    End Sub

    ''' <summary>
    ''' Chooses the close behaviour from windowstatus; see that field.
    ''' </summary>
    Private Sub frmtest_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If windowstatus = 0 Then

            ' Set before the prompt, so a confirmed close returns continue_close from
            ' showtestform. If the student cancels, the value stays set but later submit paths
            ' overwrite it.
            encryption.value = continue_close
            If MsgBox("Please press the submit button if you have completed the test." & vbCrLf & _
                      "         Click 'OK' to continue to close the window." & vbCrLf & _
                      "         Click 'Cancel' to return back to the test window, don't press 'X' directly", MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then
                e.Cancel = True
            Else
                ' The title timer is stopped only when the close goes ahead.
                StopTimer()
            End If
            ' The local web thread is shut down only when the window will really close.
            If Not e.Cancel Then testxml._chkfen_web.closewebThread(0)

        ElseIf windowstatus = 1 Then
            testxml._chkfen_web.closewebThread(0)
        ElseIf windowstatus = 3 Then
            ' The result page written by mbp stays on screen. mbp's final Me.Close is cancelled
            ' here, and the window closes later through bt_submit_Click.
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' First tick after 5 seconds, then every 3 seconds, on a thread-pool thread.
    ''' </summary>
    Sub StartTimer()
        Dim TimerDelegate As New System.Threading.TimerCallback(AddressOf TimerMethod)
        objTimer = New System.Threading.Timer(TimerDelegate, Nothing, TimeSpan.FromSeconds(5), TimeSpan.FromSeconds(3))
    End Sub

    Sub StopTimer()
        If Not objTimer Is Nothing Then
            ' A due time of -1 (infinite) suspends the callbacks without disposing the timer.
            objTimer.Change(-1, 0)
        End If
    End Sub

    'Timer procedure
    Sub TimerMethod(ByVal state As Object)
        ' The callback runs off the UI thread, so the title change is marshalled with Invoke. Each
        ' tick moves the first character to the end; "ABC " becomes "BC A". The trailing spaces
        ' that frmtest_Load adds give the scroll a gap.
        Try
            Me.Invoke(New MethodInvoker(Sub()
                                            Dim t As String = Me.Text
                                            Me.Text = t.Substring(1) + t.Substring(0, 1)
                                            System.Windows.Forms.Application.DoEvents()
                                        End Sub))
        Catch ex As Exception
            ' An Invoke failure, for example after the form is disposed, drops the reference so
            ' StopTimer skips it. An empty title also lands here, through Substring.
            objTimer = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Publishes browser operations as delegates in the shared WinDeleGate.WinDG, so other classes
    ''' and this class can drive WebBrowser1 from any thread. Each delegate marshals with Me.Invoke
    ''' and waits for the UI thread. This must run before showxmltohtml and covererror, which call
    ''' these delegates.
    ''' </summary>
    Private Sub WinDeleGateIni()
        ' Calls the page's setvalue(htmlId, value) script function on the UI thread.
        WinDeleGate.WinDG.MeInvoke = Sub(ByVal htmlId As String, ByVal value As String)
                                         Me.Invoke(New MethodInvoker(Sub()
                                                                         System.Windows.Forms.Application.DoEvents()
                                                                         WebBrowser1.Document.InvokeScript("setvalue", New String() {htmlId, value})
                                                                     End Sub))
                                     End Sub

        WinDeleGate.WinDG.BrowserDocumentOpenNew = Sub(ByVal open As Boolean)
                                                       Me.Invoke(New MethodInvoker(Sub()
                                                                                       WebBrowser1.Document.OpenNew(open)
                                                                                   End Sub))
                                                   End Sub

        WinDeleGate.WinDG.BrowserDocumentOpenNew = Sub(ByVal open As Boolean)
                                                       Me.Invoke(New MethodInvoker(Sub()
                                                                                       WebBrowser1.Document.OpenNew(open)
                                                                                   End Sub))
                                                   End Sub

        ' Appends text to the current document; mbp uses this to write the result table.
        WinDeleGate.WinDG.BrowserDocumentWrite = Sub(ByVal Text As String)
                                                     Me.Invoke(New MethodInvoker(Sub()
                                                                                     WebBrowser1.Document.Write(Text)
                                                                                 End Sub))
                                                 End Sub

        ' Replaces the whole page, which raises DocumentCompleted again.
        WinDeleGate.WinDG.BrowserDocumentText = Sub(ByVal Text As String)
                                                    Me.Invoke(New MethodInvoker(Sub()
                                                                                    WebBrowser1.DocumentText = Text
                                                                                End Sub))
                                                End Sub

        ' Invoke is synchronous, so toe is filled before the return. The result is Nothing when no
        ' element has that id.
        WinDeleGate.WinDG.BrowserGetElementById = Function(ByVal Text As String) As HtmlElement
                                                      Dim toe As HtmlElement = Nothing
                                                      Me.Invoke(New MethodInvoker(Sub()
                                                                                      toe = WebBrowser1.Document.GetElementById(Text)
                                                                                  End Sub))

                                                      Return toe
                                                  End Function

        WinDeleGate.WinDG.BrowserInvokeScript = Sub(ByVal CommandText As String, ByVal CommandParam() As String)
                                                    Me.Invoke(New MethodInvoker(Sub()
                                                                                    WebBrowser1.Document.InvokeScript(CommandText, CommandParam)
                                                                                End Sub))
                                                End Sub

    End Sub

    ''' <summary>
    ''' Startup order matters. Browser settings come first, then the delegates and the sxth
    ''' callback, then the kaoshi environment and question files, the title, the file watcher and
    ''' the timers. The resume record is written last, so a load that fails never leaves a record to
    ''' resume from.
    ''' </summary>
    Private Sub frmtest_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        WebBrowser1.AllowWebBrowserDrop = False
        ' The context menu and keyboard shortcuts are available only in debug mode.
        WebBrowser1.IsWebBrowserContextMenuEnabled = alsanix.MyApp.isdebug
        WebBrowser1.WebBrowserShortcutsEnabled = alsanix.MyApp.isdebug
        System.Windows.Forms.Application.DoEvents()
        System.Threading.Thread.Sleep(300)
        ' Lets page script reach this form's public methods through window.external. This works
        ' only because the class is ComVisible.
        WebBrowser1.ObjectForScripting = Me

        Me.TopMost = True


        ' The cab backup folder is dlldir\<student_name><ks_id>/<yyyyMMdd>. The date is formatted
        ' with the en-US culture, so the folder name uses Gregorian digits whatever the machine's
        ' locale. Combining with an empty segment leaves dlldir unchanged.
        alsanix._CabFileModel.CabBackUpFolder = IO.Path.Combine(IO.Path.Combine(alsanix.MyApp.str_dlldir, ""), alsanix.mykaoshi.student_name & alsanix.mykaoshi.ks_id & "/" & System.DateTime.Now.ToString("yyyyMMdd", System.Globalization.CultureInfo.CreateSpecificCulture("en-US")))

        WebBrowser1.ScriptErrorsSuppressed = True

        WinDeleGateIni()
        ' Gives mykaoshi a callback to build the page. It is set before the setup calls below,
        ' which may trigger the build.
        alsanix.mykaoshi.sxth = AddressOf Me.showxmltohtml

        alsanix.mykaoshi.IniKaoshiENV()

        ' Records the cab path from the server in the kaoshicab log.
        alsanix.myLog.savelog(alsanix.mykaoshi.ftpkscabpath, linlog.lintype.kaoshicab)

        System.Windows.Forms.Application.DoEvents()
        System.Threading.Thread.Sleep(500)
        Try
            ' Loads the question files. Any failure from here on is handled by the Catch below,
            ' which closes the window.
            alsanix.mykaoshi.IniKaoshiLoadStFile()


            System.Threading.Thread.Sleep(1000)


            ' The title becomes "Student Name:<name>  <title>   Version:<version>" followed by ten
            ' spaces. With no student name it starts with the two spaces.
            Me.Text = IIf(alsanix.mykaoshi.student_name <> "", "Student Name:" & _
                          alsanix.mykaoshi.student_name, "").ToString & _
                          Space(2) & alsanix.mykaoshi.kaoshititle & "   Version:" & _
                          alsanix.mykaoshi.version & "" & Space(10)

            alsanix.mykaoshi.clskstab.add_shitibase("", "")

            ' The page is ready, so the loading form is no longer needed.
            fm.Hide()
            UsingFileSystemWatcher(alsanix.mykaoshi.studnetfolder)
            StartTimer()
            Dim hasbqfiles As Boolean
            ' hasbqfiles reports whether the student folder has files to poll. Timer1 runs only in
            ' that case.
            alsanix.mykaoshi.GetStuFilesChange(hasbqfiles, "")
            Timer1.Enabled = hasbqfiles
            Dim filepostfix As String = "_upload.xml"
            If alsanix.mykaoshi.continuedkaoshi Then
                ' Moves the reference time back to one minute before today's midnight. Every
                ' folder's first second count is then large, and the calls below are not
                ' debounced.
                oldDate = System.DateTime.Now.Date.AddMinutes(-1)
                Dim srcfolder() As String = Directory.GetDirectories(alsanix.mykaoshi.studnetfolder)
                For Each srcsinglefolder As String In srcfolder
                    ' For a resumed exam, each subfolder of the student folder is passed once as
                    ' if "<folder>\_upload.xml" had changed. f_changed takes the folder name as
                    ' the key and runs checkdir on it.
                    f_changed(srcsinglefolder & "\" & filepostfix, IO.Path.GetFileName(srcsinglefolder) & "\" & filepostfix)

                Next
            End If
            ' Resume record: "ks_id|student_name|kaoshititle|kaoshilogpath", encrypted into
            ' tempspecialdir\test. linlog.checkerrortest reads it on the next start, and
            ' bt_submit_Click deletes it through removeerrortest.
            encryption.EncryptText(alsanix.mykaoshi.tempspecialdir & "\" & mypsw, alsanix.mykaoshi.ks_id _
                                   & "|" & alsanix.mykaoshi.student_name _
                                   & "|" & alsanix.mykaoshi.kaoshititle & "|" & alsanix.myLog.kaoshilogpath)

        Catch ex As Exception

            alsanix.myLog.savelog(ex.Message, linlog.lintype.debug)
            MsgBox("System error occured, please contact the invigilator")
            ' Set to 1 so the Close below skips the confirmation prompt.
            Me.windowstatus = 1
            Me.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Called from page script. It stops the local web thread, waits 1.5 seconds, then starts the
    ''' server again for this ks_id with the student temp folder as its root.
    ''' </summary>
    Public Sub restartwebserver(ByVal TypeName As String, ByVal qid As String, ByVal no As Byte)
        testxml._chkfen_web.closewebThread(0)
        Threading.Thread.Sleep(1500)
        testxml._chkfen_web.startweb(alsanix.mykaoshi.ks_id, alsanix.mykaoshi.tempStuSpecialdir)
        MsgBox("The web server has been restarted.", MsgBoxStyle.Information)


    End Sub

    Private Sub copydatafile(ByVal sourcedatapath As String, ByVal targetdatapath As String)
        ' Overwrites the target if it already exists.
        File.Copy(sourcedatapath, targetdatapath, True)

    End Sub
    ''' <summary>
    ''' Builds the exam page. It walks the paper in encryption.kaoshirootnode (module, then msub,
    ''' then questions and answers) and fills the alsanix model objects and modulesarraylist. It
    ''' then puts the generated HTML into the ksmoban template's {0}..{3} slots and loads the result
    ''' into the browser. A new kaoshifile is created for tempfolder on every call. Any error is
    ''' shown in a message box and returns False.
    ''' </summary>
    Private Function showxmltohtml(ByVal tempfolder As String, ByVal loadhtml As Boolean) As Boolean
        Dim mymodule As alsanix.modules = Nothing
        Try

            Try
                ' The title is taken from the paper only when none came from the request. A
                ' missing attribute is ignored.
                If alsanix.mykaoshi.kaoshititle = "" Then alsanix.mykaoshi.kaoshititle = encryption.kaoshirootnode.Attributes("title").Value
            Catch ex As Exception

            End Try
            Dim ksbasertitle As String
            ' Unlike title, ksbaser must exist. If it is missing, the exception ends the build
            ' with False.
            ksbasertitle = encryption.kaoshirootnode.Attributes("ksbaser").Value

            ' Resets the browser to an empty document before the real page is written.
            WebBrowser1.DocumentText = ""
            Dim d As HtmlDocument = WebBrowser1.Document.OpenNew(False)

            Dim myobject As Object
            ' The page template is a resource whose text has {0}..{3} slots, filled at the end of
            ' this method.
            myobject = My.Resources.ResourceManager.GetObject(ksmoban)

            Dim _value As String = myobject.ToString

            Dim moduleshtml As String = ""
            Dim lftmodulehtml As String = ""
            Dim navmodulename As String = ""

            Dim myxml As New myxml(encryption.kaoshirootnode, "./module")
            ' listcount sizes modulesarraylist up front.
            Dim modulecount As Short = myxml.listcount

            modulesarraylist = New ArrayList(modulecount)
            alsanix.mykaoshi.kaoshifile = New kaoshifile
            alsanix.mykaoshi.kaoshifile.SourcePath = alsanix.mykaoshi.studnetfolder
            alsanix.mykaoshi.kaoshifile.TempPath = tempfolder


            While myxml.read
                ' Attribute text is converted implicitly to Byte. A non-numeric or out-of-range
                ' value throws and aborts the whole build.
                Dim idx As Byte = myxml.getAttributes("idx")
                Dim type As Byte = myxml.getAttributes("show")

                Dim title As String = Trim(myxml.getAttributes("title"))
                Dim amount As String = Trim(myxml.getAttributes("amount"))

                Dim msubxml As New myxml(myxml.getelement, "./msub")
                Dim msubcount As Short = msubxml.listcount

                mymodule = New alsanix.modules(idx, type, title, amount, msubcount)


                ' Slot {0} collects each module's nav string, one per line.
                moduleshtml = moduleshtml & vbCrLf & _
                    mymodule.getnavstring

                While msubxml.read
                    Dim msubidx As Byte
                    Dim msubtitle, msubamount As String
                    Dim msubrandom As Byte = msubxml.getAttributes("")
                    Dim msubtype As Byte = msubxml.getAttributes("")
                    Dim msubshow As Byte = msubxml.getAttributes("")
                    Dim msubdesc As String
                    Dim msubscore As Double = Math.Round(CSng(msubxml.getAttributes("")), 2)
                    msubdesc = Trim(msubxml.getAttributes(""))
                    msubidx = msubxml.getAttributes("idx")
                    msubtitle = Trim(msubxml.getAttributes("title"))
                    msubamount = Trim(msubxml.getAttributes("amount"))

                    Dim shitixml As New myxml(msubxml.getelement, "")
                    Dim shiticount As Short = shitixml.listcount
                    Dim shitiarraylist As New ArrayList(shiticount)
                    Dim mymsub As New alsanix.msub(msubidx, msubtitle, msubamount, msubrandom, msubtype, msubdesc, msubshow, msubscore, shiticount)
                    Dim showtype As Byte
                    ' msubtype 8, 9 and 10 are shown as 15, 16 and 17; for example, 9 becomes 16.
                    ' Every other type keeps its number. showtype selects the detail node and the
                    ' type-11 port handling below. recheckti accepts both numbers of each pair.
                    If msubtype >= 8 And msubtype <= 10 Then
                        showtype = msubtype + 7
                    Else
                        showtype = msubtype
                    End If
                    ' Counts the questions read, for the shuffle below.
                    Dim shitinumber As Integer = 0
                    Dim randomindex, pickindex As Integer

                    While shitixml.read
                        Dim shitiselected, shitiidx, shitishow, shitiorder, shitioption As Byte
                        Dim shitiscore As Double
                        Dim shiticontent, shitiqid, shitifile As String
                        Dim tiType As encryption.shititype = Nothing
                        shitiselected = 0
                        shitiidx = 0
                        shitishow = 0
                        shitiorder = 0
                        shitiqid = ""
                        shiticontent = ""
                        shitiscore = 0
                        ' title_idx is the question id used for the detail lookup, the file
                        ' registry and the path.
                        shitiqid = Trim(shitixml.getAttributes("title_idx"))
                        Dim detailpath As String = ""
                        detailpath = String.Format("", showtype, shitiqid)
                        Dim shitipath As String
                        Dim myshiti As alsanix.shiti
                        Dim detailnode As System.Xml.XmlNode
                        Try
                            ' The detail node is optional. Without it, the question keeps
                            ' shitiselected = 0 and tiType Nothing.
                            detailnode = encryption.sjdetailnode.SelectSingleNode(detailpath)
                            If detailnode IsNot Nothing Then
                                If detailnode.Attributes("") IsNot Nothing AndAlso detailnode.Attributes("").Value = "" Then shitiselected = 1
                                If detailnode.Attributes("show") IsNot Nothing Then
                                    Try
                                        ' The show attribute is parsed into encryption.shititype,
                                        ' ignoring case. A value that does not parse leaves tiType
                                        ' at its default.
                                        tiType = [Enum].Parse(tiType.GetType, detailnode.Attributes("show").Value, True)
                                    Catch ex As Exception

                                    End Try
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                        ' Val returns 0 for missing or non-numeric text, so these fields default
                        ' to 0 instead of throwing. CByte still throws outside 0..255.
                        shitiidx = CByte(Val(shitixml.getAttributes("")))
                        shitishow = CByte(Val(shitixml.getAttributes("")))
                        shitiscore = Math.Round(Val(shitixml.getAttributes("")), 2)
                        Try
                            shitioption = CByte(Val(shitixml.getAttributes("")))
                        Catch ex As Exception
                            ' Any conversion failure for the option field falls back to 0.
                            shitioption = 0
                        End Try
                        shitiorder = CByte(Val(shitixml.getAttributes("")))
                        shitifile = Trim(shitixml.getAttributes(""))
                        ' Registers the question's file under its type and id in the new
                        ' kaoshifile.
                        alsanix.mykaoshi.kaoshifile.AddSortedDict(msubtype, shitiqid, shitifile)
                        ' Folder for this question's files under the student folder. Its path is
                        ' substituted into the question text below.
                        shitipath = alsanix.getspecalpath(msubtype, alsanix.mykaoshi.studnetfolder, shitiqid)
                        ' The question text is stored encrypted and is decrypted with
                        ' encryption.textkey.
                        shiticontent = Trim(encryption.DecryptTextFromtext(shitixml.getnodevalue(""), encryption.textkey))
                        shiticontent = Replace(shiticontent, "", shitipath, 1, -1, CompareMethod.Text)
                        ' Questions shown as type 11 get free local ports from port.ComPort
                        ' inserted into their text.
                        If showtype = 11 Then
                            shiticontent = Replace(shiticontent, "", String.Format("", port.ComPort.getfreeport("")(""), port.ComPort.getfreeport("")("")), 1, -1, CompareMethod.Text)
                            shiticontent = Replace(shiticontent, "", String.Format("", port.ComPort.getfreeport("")(""), port.ComPort.getfreeport("")("")), 1, -1, CompareMethod.Text)
                        End If
                        myshiti = New alsanix.shiti(shitiselected, shitiidx, shitiqid, shitifile, shitishow, shitiscore, shiticontent, shitiorder, shitioption, tiType)
                        ' Answer options are read only for types 1 to 19. Other types get an empty
                        ' daanarray.
                        Select Case msubtype
                            Case 1 To 19
                                Dim daxml As New myxml(shitixml.getelement, "")
                                Dim daidx, daflag As Byte
                                Dim dafile, dacontent As String
                                Dim dascore As Double
                                Dim mydaan As alsanix.Answer
                                While daxml.read
                                    ' Per-answer defaults. The score is never read from the XML,
                                    ' so every Answer starts with score 0.
                                    dascore = 0
                                    dafile = handinpaper_fail_0
                                    daidx = 0
                                    daflag = 0
                                    daflag = CByte(Val(daxml.getAttributes("")))
                                    daidx = CByte(Val(daxml.getAttributes("")))
                                    dafile = daxml.getAttributes("")
                                    ' Answer text is decrypted with the same key as the question
                                    ' text.
                                    dacontent = Trim(encryption.DecryptTextFromtext(daxml.getnodevalue(""), encryption.textkey))
                                    mydaan = New alsanix.Answer(daflag, daidx, dascore, dacontent, dafile)
                                    myshiti.daanarray.Add(mydaan)
                                End While
                        End Select
                        shitiarraylist.Add(myshiti)
                        shitinumber = shitinumber + 1
                    End While

                    ' Seeds Rnd from the system timer, so each build draws a different order.
                    Randomize()
                    ' msubrandom = 1 shuffles by drawing without replacement. Int(Count * Rnd())
                    ' is always below Count. With 3 questions, Rnd 0.5 picks index 1; the next
                    ' draw uses Count 2, and so on. The result is a random permutation in starray.
                    If msubrandom = 1 Then
                        For randomindex = 0 To shitinumber - 1
                            pickindex = Int(shitiarraylist.Count * Rnd())
                            Try
                                mymsub.starray.Add(shitiarraylist(pickindex))
                                shitiarraylist.RemoveAt(pickindex)
                            Catch ex As Exception
                                ' Shows which msub failed; the remaining draws go on.
                                MsgBox(msubidx)
                            End Try
                        Next
                    Else
                        ' Without shuffling, questions keep their order in the file.
                        mymsub.starray.AddRange(shitiarraylist)
                    End If
                    ' starray now holds the question objects, so the temporary list is emptied.
                    shitiarraylist.Clear()
                    mymodule.msubarray.Add(mymsub)
                End While

                Dim leftcontent As String = ""
                Dim navcontent As String = ""


                ' Slots {1} and {2} get each module's left-pane and navigation HTML.
                mymodule.getlftstring(leftcontent, navcontent)

                lftmodulehtml = lftmodulehtml & vbCrLf & _
                    leftcontent


                navmodulename = navmodulename & vbCrLf & _
                navcontent

                modulesarraylist.Add(mymodule)

            End While
            Try
                mymodule.Dispose()
            Catch ex As Exception

            End Try
            mymodule = Nothing

            Dim kshtml As String

            ' Replace with count -1 swaps every occurrence, and CompareMethod.Text matches without
            ' regard to case.
            kshtml = Replace(_value, "{0}", moduleshtml, 1, -1, CompareMethod.Text)

            kshtml = Replace(kshtml, "{1}", lftmodulehtml, 1, -1, CompareMethod.Text)

            kshtml = Replace(kshtml, "{2}", navmodulename, 1, -1, CompareMethod.Text)

            kshtml = Replace(kshtml, "{3}", ksbasertitle, 1, -1, CompareMethod.Text)

            ' Loading the page raises DocumentCompleted, which runs covererror to restore a
            ' resumed exam's state.
            WinDeleGate.WinDG.BrowserDocumentText.Invoke(kshtml)
        Catch ex As Exception

            MsgBox(ex.Message)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Called from page script to back up progress. The time text is always written to
    ''' MyTimeLogpath. The answer string goes to DaLogpath only when change = 1. Errors are
    ''' swallowed so the script never sees an exception.
    ''' </summary>
    Public Sub getbup(ByVal tistring As String, ByVal mytime As String, ByVal change As Byte)

        Try
            encryption.EncryptText(alsanix.myLog.MyTimeLogpath, mytime)

            If change = 1 Then
                encryption.EncryptText(alsanix.myLog.DaLogpath, tistring)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Called from page script. The handler is removed first, so the max case never attaches it
    ''' twice. "max" fills the primary screen's working area and attaches frmtest_LocationChanged to
    ''' hold the window at 0,0. "normal" makes the window 560x300 and leaves it free to move; type 1
    ''' also places it at 10,10.
    ''' </summary>
    Public Sub takewindowcontrol(ByVal contrlstring As String, Optional ByVal type As Byte = 0)

        RemoveHandler Me.LocationChanged, AddressOf frmtest_LocationChanged
        Select Case contrlstring
            Case window_max
                AddHandler Me.LocationChanged, AddressOf frmtest_LocationChanged
                Me.Left = 0
                Me.Top = 0
                Me.Width = Screen.PrimaryScreen.WorkingArea.Width
                Me.Height = Screen.PrimaryScreen.WorkingArea.Height

            Case window_normal
                RemoveHandler Me.LocationChanged, AddressOf frmtest_LocationChanged
                Me.Width = 560
                Me.Height = 300

                If type = 1 Then
                    Me.Left = 10
                    Me.Top = 10
                End If

        End Select
    End Sub

    Private Function handinpaper(ByVal forced As Integer) As Boolean
        Return True

    End Function

    ''' <summary>
    ''' Submit path, called by page script. f1 is the answer string "qid;value|qid;value". The
    ''' method marks the answers, builds and optionally shows the result table from the student
    ''' DataTable, then backs up and uploads. It writes the answers to aaaaaaaa.xml and uploads its
    ''' .out.xml copy, packs and backs up the cab, optionally uploads the cab, and leaves the
    ''' outcome in encryption.value before closing.
    ''' </summary>
    Public Sub mbp(ByVal f1 As String, ByVal ttime As String, ByVal forced As String)

        ' Disabled so a second click cannot start a second submit while this one runs. It is
        ' turned back on only at the end.
        bt_submit.Enabled = False

        ' Score file passed to editxml together with the backup XML.
        Dim tifenstring As String = alsanix.mykaoshi.tempStuSpecialdir & "\" & alsanix.mykaoshi.ks_id & "_fen.txt"

        If handinpaper(forced) = False Then
            Exit Sub
        End If

        setpanel("")
        ' Covers the page for the rest of the marking and upload.
        setpanel(setpanel_freeze)



        StopTimer()

        Dim allfenshu As Single = 0
        Dim allfullmark As Single = 0
        Dim dv As Boolean = False
        Dim rowcount As Long = 0
        Try
            Dim webresultarray As New ArrayList
            ' Shrinks the window and sets windowstatus to 1. Any close from here on, including the
            ' error path, skips the confirmation prompt.
            takewindowcontrol(window_normal, 1)
            windowstatus = 1
            ' Objective answers are checked one by one from f1 before batch marking.
            markingobjectivepaper(f1)
            ' Batch marking reports progress through Labfront. The returned text is logged below
            ' when it is not empty.
            Dim webstring As String = alsanix.markingbatchpaper(alsanix.mykaoshi.ks_id, alsanix.mykaoshi.studnetfolder, webresultarray, Me.Labfront)

            Dim sjdastring As String = ""
            Dim _datasourcearray As New ArrayList
            Dim tidatasetname As String = "titlename"
            Dim filedatasetname As String = "filename"

            ' Per-question score table. The columns used are module_idx, multi_idx, st_fs (score),
            ' full_mark, title and title_idx.
            Dim dss As DataTable = alsanix.mykaoshi.clskstab.ksDataSet.Tables("student")
            ' For sj_type 1 the table holds only a header and a total row. The module loop just
            ' accumulates the totals.
            If alsanix.mykaoshi.sj_type = 1 Then
                _datasourcearray.Add("<table ID='Table1' width='1100px'>" & tidatasetname & vbCrLf & filedatasetname & "<TR class='title'><TD colspan='4'><table width='100%'><TR><TD class='title' >{0}</TD><TD class='file'>{1}</TD></TR></table><TD></TR>")
                _datasourcearray.Add(String.Format("<TR class='all'><TD style='width:200px;' class='title' >{0}</TD><TD style='width:150px;' class='fenshustr'>/{1}</TD><TD style='width:300px;' class='file'>Click to Read</TD></TR></table>", "Total", dss.Compute("Sum(full_mark)", "")))
                For moduleindex As Integer = 0 To modulesarraylist.Count - 1
                    Dim tmodule As alsanix.modules = modulesarraylist(moduleindex)
                    Dim nodeidx As Integer = tmodule.idx
                    ' Each module filter must match at least one row. An empty Sum returns DBNull,
                    ' which cannot convert to Single and ends in the outer Catch.
                    Dim zf As Single = dss.Compute("Sum(st_fs)", "module_idx=" & nodeidx)
                    Dim zffs As Single = dss.Compute("Sum(full_mark)", "module_idx=" & nodeidx)

                    allfenshu = allfenshu + zf
                    allfullmark = allfullmark + zffs
                Next
            Else
                _datasourcearray.Add("<table ID='Table1' width='1200px'>" & tidatasetname & "" & filedatasetname & "<TR class='title'><TD colspan='5' class='title' ><table width='100%'><TR><TD class='title' width='800px'>{0}</TD><TD class='file'>{1}</TD></TR></table></TD></TR>")


                For moduleindex As Integer = 0 To modulesarraylist.Count - 1
                    Dim tmodule As alsanix.modules = modulesarraylist(moduleindex)
                    Dim nodeidx As Integer = tmodule.idx
                    Dim zf As Single = dss.Compute("Sum(st_fs)", "module_idx=" & nodeidx)
                    Dim zffs As Single = dss.Compute("Sum(full_mark)", "module_idx=" & nodeidx)

                    allfenshu = allfenshu + zf
                    allfullmark = allfullmark + zffs
                    ' Builds "score/full" per module, joined with "&nbsp|&nbsp". Modules scoring 8
                    ' of 10 and 5 of 20 give "8.00/10.00&nbsp|&nbsp5.00/20.00".
                    If sjdastring = "" Then

                        sjdastring = FormatNumber(zf, 2) & "/" & FormatNumber(zffs, 2)

                    Else
                        sjdastring = sjdastring + "&nbsp|&nbsp" & FormatNumber(zf, 2) & "/" & FormatNumber(zffs, 2)


                    End If

                    ' A module with several msubs gets one row per msub with its own sums. A
                    ' module with a single msub gets one row per question.
                    If tmodule.msubarray.Count > 1 Then
                        _datasourcearray.Add(String.Format("<TR class='title'><TD style='width:200px;' class='title'>{0}->{2}/{1}</TD> <TD colspan='3'> <table width='100' >{3}</table></TD></TR>", New Object() {tmodule.title, zffs, FormatNumber(zf, 1), nodeidx}))
                        _datasourcearray.Add(String.Format("<TR  class='all'><TD width='70' class='all'>Score/Full Marks</TD><TD width='30' class='all'><table width='100%' class='title'>" & "{0}" & "</table></TD></TR>", nodeidx))

                        For index As Integer = 0 To tmodule.msubarray.Count - 1
                            Dim mymsub As alsanix.msub = tmodule.msubarray(index)

                            Dim multi_idx As Integer = mymsub.idx
                            Dim zf_fs As Single = dss.Compute("Sum(st_fs)", "module_idx=" & nodeidx & " AND multi_idx=" & multi_idx)
                            Dim zffs_fs As Single = dss.Compute("Sum(full_mark)", "module_idx=" & nodeidx & " AND multi_idx=" & multi_idx)
                            ' Non-zero only for msubs of type 12; the Score text is then added to
                            ' the row.
                            Dim pf As Double = Math.Round(getpaperallfs(mymsub, ""), 1)
                            _datasourcearray.Add(String.Format("<TR class='msubtitle'><TD class='title'>{0}->{2}/{1}</TD> <TD width='70' class='all' >{2}</TD><TD  class='file' width='120'>{3}</TD></TR>", New Object() {mymsub.title, Math.Round(zffs_fs, 1), FormatNumber(zf_fs, 1), IIf(pf > 0, " Score:" & pf, "")}))
                        Next

                        _datasourcearray.Add("</Table>")

                    Else
                        Dim mymsub As alsanix.msub = tmodule.msubarray(0)

                        Dim _pf As Double = Math.Round(getpaperallfs(mymsub, ""), 1)
                        _datasourcearray.Add(String.Format("<TR class='title'><TD style='width:200px;' class='title' >{0}->{2}/{1}</TD> <TD colspan='3'> <table width='100' ><PF>{3}</table></TD></TR>", New Object() {tmodule.title, zffs, FormatNumber(zf, 1), IIf(_pf > 0, " Score:" & _pf, ""), nodeidx}))

                        Dim rows(), row As DataRow

                        ' Rows for the module in table order. rowcount keeps counting across
                        ' modules, so if the first module has 3 rows, the next one starts at 4.
                        rows = dss.Select("module_idx=" & nodeidx)
                        _datasourcearray.Add("<TR><TD colspan='4'><table width='1090'>" & nodeidx & "")

                        For Each row In rows

                            rowcount = rowcount + 1
                            _datasourcearray.Add(String.Format("<TR class='all'><TD style='width:100px;' class='title'>{0}</TD><TD style='width:500px;' class='title'>{1}</TD><TD style='width:150px;' class='fenshustr'>{2}</TD><TD style='width:300px;' class='file'>{3}</TD></TR>", New Object() {rowcount, row.Item("title").ToString, FormatNumber(row.Item("st_fs").ToString, 1), IIf(_pf > 0, " Score:" & Math.Round(getpaperallfs(mymsub, row.Item("title_idx").ToString), 1), "")}))

                        Next

                        _datasourcearray.Add(String.Format("</table></td></tr>"))
                    End If

                Next

                _datasourcearray.Add(String.Format("<TR ><TD colspan='4' class='file' style='width:1100px;'>Subjective Score:{0}<table width='300' height='100' align='Right'></table></TD></TR>", "", Math.Round(allfullmark, 2), FormatNumber(allfenshu.ToString, 1)))
                _datasourcearray.Add(String.Format("<TR  ><TD colspan='4'  style='width:1100px;' >To view the detailed score, please double-click the file here.</TD></TR>", IIf(dv = True, "Navigate to the lowest test file to view detailed score", "放弃的，归零")))

            End If
            ' The submit button stays visible. After a shown result page, it is how the student
            ' closes the window (see bt_submit_Click).
            bt_submit.Visible = True


            Dim mystring As String = ""
            For i As Integer = 0 To _datasourcearray.Count - 1 Step 1
                mystring = mystring & _datasourcearray(i).ToString & vbCrLf
            Next
            _datasourcearray = Nothing

            ' With display_result = 1 the table is written and windowstatus becomes 3, so the
            ' Me.Close at the end is cancelled and the results stay on screen. Otherwise only an
            ' HTML comment is written.
            If alsanix.mykaoshi.display_result = 1 Then
                WinDeleGate.WinDG.BrowserDocumentWrite.Invoke(mystring)
                windowstatus = 3
            Else
                WinDeleGate.WinDG.BrowserDocumentWrite.Invoke("<!-- Total Subjactive Score is /-->")

            End If

            If webstring <> "" Then
                alsanix.myLog.savelog(webstring, linlog.lintype.debug)
            End If

            ' Cleared before the upload stage sets the final value.
            encryption.value = ""
            setpanel(setpanel_clear)

        Catch ex As Exception


            ' A marking failure closes the window without the upload stage and without a prompt.
            windowstatus = 1
            MsgBox(ex.StackTrace & vbCrLf & ex.Message)
            MsgBox("Error occured while submiting paper, please contact the proctor.")

            setpanel(setpanel_clear)
            Me.Close()
            Exit Sub
        End Try

        Dim copy_date_success As Boolean = True
        Dim CABdone As Boolean = True


        ' Stops polling the student folder; nothing should change after submit.
        If Timer1.Enabled Then Timer1.Enabled = False

        ' Answer backup. importxml writes its .out.xml copy beside it.
        Dim backupxml As String = alsanix.mykaoshi.tempStuSpecialdir & "\aaaaaaaa.xml"


        If (True) Then

            setpanel("")
            setpanel(setpanel_freeze)

            ' Both steps below are outside any Try, so a failed backup raises out of mbp to the
            ' calling script.
            If alsanix.mykaoshi.clskstab.editxml(backupxml, tifenstring) = False Then Throw New System.Exception("backup file failed")

            Dim msgstring As String = ""
            Dim xmlstring As String = ""
            Dim msgbody As String = ""
            ' Routes TranFile's progress messages to the panel label.
            TranFile.displaymessage = Sub(ByVal message As String) setpanel(message)
            ' Fills xmlstring with the answer XML and writes the .out.xml file.
            If alsanix.mykaoshi.clskstab.importxml(backupxml, xmlstring) = False Then Throw New System.Exception("backup file failed")

            setpanel("Start to upload  file.")

            ' If there is no .out.xml file, nothing is uploaded and copy_date_success stays True.
            ' msgbody receives the server's reply text.
            If System.IO.File.Exists(backupxml & cabpostfix) Then
                copy_date_success = TranFile.UploadFile(alsanix.mykaoshi.Url, backupxml & cabpostfix, alsanix.OutParam, upload_file, msgbody)
            End If
            Dim sourcestring As String = ""
            Try
                msgstring = ""

                ' The answer XML is encrypted with urltextkey behind encryption.aes_header_text.
                ' It becomes the result returned to the shell unless the upload failed.
                sourcestring = encryption.aes_header_text & encryption.EncryptTextFromtext(xmlstring, encryption.urltextkey)

                encryption.value = sourcestring

                ' makecab calls this callback with a target path. The callback converts the
                ' .out.xml file in place, then copies the logs, that file and the log directories
                ' into the target, so they end up in the cab.
                packupandbackupcab.Invoke(Sub(ByVal targetpath As String)
                                              setpanel("")
                                              Dim cabfilepath As String = backupxml & cabpostfix
                                              encryption.tobase64stringfile(cabfilepath)
                                              alsanix.myLog.CopyLogDirtoTarget(targetpath & "")
                                              fileoperate.copyfile(System.IO.Path.GetDirectoryName(cabfilepath), targetpath, System.IO.Path.GetFileName(cabfilepath), System.IO.Path.GetFileName(backupxml))
                                              fileoperate.copydirectories(alsanix.myLog.ToString, targetpath & "", Nothing)
                                              setpanel("")
                                          End Sub)

                ' Keeps a copy of the finished cab in the backup folder set in frmtest_Load.
                alsanix._CabFileModel.backupcab(alsanix.mykaoshi.kaoshifile.cabtempfile)


                ' The cab goes to the server only when isupsj = 1. An exception here only shows
                ' its message, and CABdone keeps its earlier value.
                If alsanix.mykaoshi.isupsj = 1 Then
                    Try
                        setpanel("Uploading assessment data file(s) to the server. ")

                        CABdone = TranFile.UploadFile(alsanix.mykaoshi.Url, alsanix.mykaoshi.kaoshifile.cabtempfile, alsanix.OutParam, upload_file, "")

                    Catch ex As Exception
                        setpanel(ex.Message)
                    End Try

                End If

                ' Leaves the last upload message on the panel for a second before clearing.
                System.Threading.Thread.Sleep(1000)


                setpanel(setpanel_clear)

            Catch ex As Exception
                ' Reached when packing fails three times or the backup raises. This marks the cab
                ' as not delivered.
                CABdone = False

            Finally
                ' Sets the final result. If the .out.xml upload succeeded, the encrypted answers
                ' plus the server reply are returned, and a cab failure only adds a logged
                ' message. If that upload failed, the result is handinpaper_fail whatever happened
                ' to the cab.
                If copy_date_success = True Then
                    encryption.value = "" & sourcestring & msgbody
                    If CABdone = False Then
                        ' Keeps the window closable after the error message.
                        windowstatus = 1
                        msgstring = alsanix.mykaoshi.err(0).ToString & alsanix.mykaoshi.kaoshifile.cabtempfile
                        alsanix.myLog.savelog(msgstring, linlog.lintype.kaoshicab)
                        MsgBox(msgstring)
                    End If
                Else
                    encryption.value = handinpaper_fail
                    windowstatus = 1
                    msgstring = handinpaper_fail_show
                    MsgBox(msgstring)
                End If
            End Try

            ' The XML text is written to stucontent.xml only when that file already exists.
            If System.IO.File.Exists(alsanix.mykaoshi.tempStuSpecialdir & "\" & "stucontent.xml") Then System.IO.File.WriteAllText(alsanix.mykaoshi.tempStuSpecialdir & "\" & "stucontent.xml", xmlstring)

        Else
            If allfullmark = 0 Then
                encryption.value = handinpaper_fail_0
            Else
                encryption.value = submit_abaondon
            End If

        End If

        ' This closes the window unless windowstatus is 3 (result page shown).
        Me.Close()
        bt_submit.Enabled = True
    End Sub

    ''' <summary>
    ''' Score for subjective msubs (type_id 12). Each question's Score is weighted by user_score /
    ''' 100 from its detail node; Score 10 with user_score 85 gives 8.5. With TiQid set, the
    ''' matching question's share is returned alone. Otherwise, or if no question matches, all
    ''' shares are summed. A question whose node or value cannot be read adds nothing.
    ''' </summary>
    Private Function getpaperallfs(ByVal mymsub As alsanix.msub, Optional ByVal TiQid As String = "") As Double
        Dim _pf1 As Double = 0
        If mymsub.type_id = 12 Then


            For Each myshiti As alsanix.shiti In mymsub.starray
                Dim _qid As String = myshiti.QuestionId
                Dim _path As String = String.Format("*[@qid='{0}']", _qid)
                Dim myxml As myxml = New myxml(encryption.sjdetailnode, _path)
                Try
                    If myxml.read Then


                        If TiQid <> "" And TiQid = _qid Then
                            Return myshiti.Score * CSng(myxml.getnodevalue("user_score")) / 100

                        Else
                            _pf1 = _pf1 + myshiti.Score * CSng(myxml.getnodevalue("user_score")) / 100

                        End If

                    End If

                Catch ex As Exception

                End Try
            Next
        End If

        Return _pf1

    End Function

    ''' <summary>
    ''' Called from page script to fetch file contents. Each path is opened read-only and read in
    ''' one call into a buffer of the file's length. An empty path array returns an empty list, and
    ''' an empty file gives an empty buffer.
    ''' </summary>
    Public Function SendFile(ByVal fPaths() As String) As List(Of Byte())
        Dim lst As New List(Of Byte())
        Dim Length As Integer = fPaths.Length
        If Length = 0 Then
            Return lst
        End If
        Dim fs As System.IO.FileStream
        For i As Integer = 0 To Length - 1
            fs = New FileStream(fPaths(i), FileMode.Open, FileAccess.Read)

            Dim buf As Byte() = New Byte(fs.Length - 1) {}
            fs.Read(buf, 0, buf.Length)

            lst.Add(buf)

            fs.Flush()
            fs.Close()
        Next

        Return lst
    End Function
    ''' <summary>
    ''' Single-file form of the above. A missing file raises to the caller.
    ''' </summary>
    Public Function SendFile(ByVal _fPath As String) As Byte()

        Dim fs As System.IO.FileStream
        fs = New FileStream(_fPath, FileMode.Open, FileAccess.Read)

        Dim buf As Byte() = New Byte(fs.Length - 1) {}
        fs.Read(buf, 0, buf.Length)

        fs.Flush()
        fs.Close()


        Return buf
    End Function


    ''' <summary>
    ''' Deletes the resume record and the stake and takebreak state files from tempspecialdir. Each
    ''' delete has its own Try, so one failure does not skip the others.
    ''' </summary>
    Private Function removeerrortest() As Boolean
        Try
            System.IO.File.Delete(alsanix.mykaoshi.tempspecialdir & "\" & mypsw)

        Catch ex As Exception

        End Try

        Try
            System.IO.File.Delete(alsanix.mykaoshi.tempspecialdir & "\stake.temp")

        Catch ex As Exception

        End Try


        Try
            System.IO.File.Delete(alsanix.mykaoshi.tempspecialdir & "\takebreak.temp")

        Catch ex As Exception

        End Try

    End Function


    ''' <summary>
    ''' Restores a resumed exam once the page has loaded. Nothing is restored unless continuedkaoshi
    ''' is set and takebreak.temp exists. That file holds the remaining time as a time of day;
    ''' "00:25:30" becomes 30 + 25*60 = 1530 seconds for setTimelast. stake.temp then restores the
    ''' navigation state.
    ''' </summary>
    Private Sub covererror()
        Try

            If alsanix.mykaoshi.continuedkaoshi = False Then
                Exit Sub
            End If
            Dim windowsfen As String = ""
            Dim navselect As String = ""
            Dim tempstring As String = ""
            If File.Exists(alsanix.mykaoshi.tempspecialdir & "\takebreak.temp") Then
                encryption.DecryptText(alsanix.mykaoshi.tempspecialdir & "\takebreak.temp", tempstring)
                If Not tempstring Is Nothing Then
                    Dim timeleft As Date = CDate(tempstring)
                    Dim secondsleft As Integer = timeleft.Second + timeleft.Minute * 60 + timeleft.Hour * 60 * 60
                    WinDeleGate.WinDG.BrowserInvokeScript.Invoke("setTimelast", New String() {secondsleft.ToString})
                End If
            Else
                Exit Sub
            End If

            If File.Exists(alsanix.mykaoshi.tempspecialdir & "\stake.temp") Then
                ' Navigation state has the form "module&value;module&value". Without any "&"
                ' nothing is restored.
                encryption.DecryptText(alsanix.mykaoshi.tempspecialdir & "\stake.temp", navselect)
                If Not navselect Is Nothing Then
                    Dim navident() As String = Split(navselect, ";", -1, CompareMethod.Text)
                    If navident.Length <= 0 Or navselect.IndexOf("&") < 0 Then
                        Exit Sub
                    End If

                    For index As Integer = 0 To navident.Length - 1
                        Try

                            Dim _selecteset As HtmlElement
                            Dim momoduleid As Integer = 0
                            Dim submoduleid As Integer = 0
                            Dim navident1() As String = Split(navident(index), "&", -1, CompareMethod.Text)

                            If navident1.Length > 1 Then

                                Try
                                    ' If the element "navmodule<m>" has the tag navmodule, the
                                    ' value is a comma list of msub ids, and each "navmsub<m>_<s>"
                                    ' is marked available. Otherwise the element gets the
                                    ' URL-decoded value as its text. In both cases "msub<m>" is
                                    ' emptied.
                                    _selecteset = WinDeleGate.WinDG.BrowserGetElementById.Invoke("navmodule" & navident1(0))
                                    If _selecteset.TagName = "navmodule" Then
                                        Dim submoduleidarray() As String = Split(navident1(1), ",", -1, CompareMethod.Text)
                                        For submoduleid = 0 To submoduleidarray.Length - 1

                                            _selecteset = WinDeleGate.WinDG.BrowserGetElementById.Invoke("navmsub" & navident1(0) & "_" & submoduleidarray(submoduleid))
                                            _selecteset.SetAttribute("className", "msubtitleavail")

                                            Dim _navmoduleset As HtmlElement = WinDeleGate.WinDG.BrowserGetElementById.Invoke("msub" & navident1(0))
                                            If Not _navmoduleset Is Nothing Then
                                                _navmoduleset.InnerText = ""
                                            End If
                                        Next
                                    Else
                                        _selecteset.InnerText = HttpUtility.UrlDecode(navident1(1))
                                        Dim _navmoduleset As HtmlElement = WinDeleGate.WinDG.BrowserGetElementById.Invoke("msub" & navident1(0))
                                        If Not _navmoduleset Is Nothing Then
                                            _navmoduleset.InnerText = ""
                                        End If
                                    End If
                                Catch ex As Exception

                                End Try

                            End If
                        Catch ex As Exception

                        End Try
                    Next
                End If

            Else
                Exit Sub
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Splits the answer string on "|" and each piece on ";", then has clskstab check each pair.
    ''' "a1;B|a2;C" checks (a1, B) and then (a2, C). The loop stops at the first piece without ";",
    ''' such as an empty piece after a trailing "|". Text after a second ";" is ignored.
    ''' </summary>
    Private Function markingobjectivepaper(ByVal str1 As String) As Boolean

        Dim answerstring As String = ""
        Dim mystringarray() As String = Split(str1, separator, -1, CompareMethod.Text)


        For i As Integer = 0 To UBound(mystringarray)
            Dim onestring As String = mystringarray(i)
            Dim modulename() As String = Split(onestring, ";", -1, CompareMethod.Text)
            If UBound(modulename) = 0 Then Exit For


            Dim qid As String = modulename(0)
            Dim tempvalue As String = modulename(1)

            Dim answer As String = ""
            alsanix.mykaoshi.clskstab.checkanswer(qid, tempvalue, answer)

        Next

    End Function
    ''' <summary>
    ''' Called from page script to re-mark one question. TypeNamevalue must be numeric;
    ''' Convert.ToInt32 throws before the Try otherwise. Both numbers of each shown pair (see
    ''' showxmltohtml) map to the same marking type, and unlisted numbers do nothing. string1 is
    ''' "&lt;element id&gt;&lt;fenseparator&gt;&lt;score&gt;"; the marking result is written into
    ''' that element.
    ''' </summary>
    Public Sub recheckti(ByVal TypeNamevalue As String, ByVal qid As String, ByVal string1 As String)
        Dim anwsertypename As String
        Dim typename_del As String = ""
        Select Case Convert.ToInt32(TypeNamevalue.ToLower)
            Case 8, 15
                anwsertypename = "select"
                typename_del = "multi_select"
            Case 9, 16
                anwsertypename = "fen_fib"
                typename_del = "multi_select"
            Case 10, 17
                anwsertypename = "feng_object"
                typename_del = "multi_select"

            Case 7
                anwsertypename = "select_sort"
            Case 11
                anwsertypename = "fenshuict"

            Case 12, 21
                anwsertypename = "subjective_question"

            Case Else
                Exit Sub
        End Select
        Dim tiajxfile As Byte = 0
        ' The three pairs that map to multi_select need a matching multi_select detail node for
        ' the qid. Without one, a message is shown and nothing is marked.
        If typename_del <> "" Then
            Dim tistring As String = String.Format("*[@qid='{0}' and @type_name='{1}']", qid, typename_del)
            Dim myxml As myxml = New myxml(encryption.sjdetailnode, tistring)
            If myxml.read() = False Then
                MsgBox("Can't find the score of question qid=" & qid)
                Exit Sub
            End If
            Try
                tiajxfile = myxml.getAttributes("show")
            Catch ex As Exception

            End Try
        End If

        setpanel(setpanel_freeze)
        Try

            Dim mystringarray() As String = Split(string1, alsanix.mykaoshi.fenseparator, -1, CompareMethod.Text)

            Dim _qid As String = mystringarray(0)
            ' The score must parse as Single, or the Catch closes the exam.
            Dim modulefen As Single = CSng(mystringarray(1))

            setpanel("Start  to marking paper of the question above,please wait!")

            Dim myjianchafenshu As Single = modulefen
            Dim ssdirary As String = System.Environment.SystemDirectory
            Dim webstring As String = alsanix.markingpaper(anwsertypename, qid, alsanix.mykaoshi.studnetfolder, myjianchafenshu)

            WebBrowser1.Document.InvokeScript("setvalue", New String() {_qid, webstring.ToString})
            setpanel(setpanel_clear)
        Catch ex As Exception
            setpanel(setpanel_clear)
            ' A marking failure closes the window without a prompt.
            windowstatus = 1
            MsgBox(ex.StackTrace)
            Me.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Looks for running processes whose names contain the listed entries, ignoring case, and asks
    ''' the student about each match. Cancel on any prompt returns False at once.
    ''' </summary>
    Private Function checkproccess() As Boolean
        Dim answer As MsgBoxResult
        Try
            Dim idx As Integer
            Dim textfile() As String = New String(2) {}
            Dim textlint() As String = New String(2) {}
            textfile(0) = "WINWORD"
            textlint(0) = "the word process program"
            textfile(1) = "excel"
            textlint(1) = "excel"
            textfile(2) = ""
            textlint(2) = "pdf"
            Dim allproc() As Process = Process.GetProcesses
            For idx = 0 To allproc.Length - 1
                For index1 As Integer = 0 To 2
                    If allproc(idx).ProcessName.ToLower.IndexOf(textfile(index1).ToLower) > -1 Then
                        answer = MsgBox(String.Format("You have not exit {1}   will you save  document in process and exited" & vbCrLf & _
                                                     "  (You have 5 minutes to turned the document, when it will be uploaded to " & vbCrLf & _
                                                     "  departmental server automatically)", textlint(index1), textfile(index1)), MsgBoxStyle.YesNoCancel)


                        If answer = MsgBoxResult.Cancel Then
                            Return False
                        End If
                    End If


                Next
            Next
            ' Only the last answer matters here. Yes asks officeaplication to close the processes.
            If answer = MsgBoxResult.Yes Then

                officeaplication.closeproccess()
            End If
        Catch ex As Exception
            MsgBox(Err.Description)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Called from page script to put a submitted file back into the student folder. The type name
    ''' picks the folder from the appcom constants. Subjective and ex_pic questions are handed to
    ''' their checker's _initi. Other types are copied back from the temp copy. Unknown names do
    ''' nothing.
    ''' </summary>
    Public Sub recover(ByVal TypeNamevalue As String, ByVal qid As String)

        Dim filedir As String

        Select Case TypeNamevalue.ToLower
            Case "select"
                filedir = multi_select_path
            Case "fen_fib"
                filedir = fen_fib_path
            Case "feng_object"
                filedir = feng_object_path
            Case "subjective_question"
                filedir = subjective_question_path
            Case "ex_pic"
                filedir = subjective_question_path
            Case "select_sort"
                filedir = selected_sort_path

            Case Else
                Return

        End Select
        ' Option Compare Text makes these = tests case-insensitive, matching the lower-cased
        ' Select above.
        If TypeNamevalue = "subjective_question" Then

            Dim checker As New _chkfen_win
            checker._initi(qid)
            MessageBox.Show("The submitted file have been revoked")

        ElseIf TypeNamevalue = "ex_pic" Then
            Dim checker As New _chkfen_web
            checker._initi(qid)
            MessageBox.Show("The submitted file have been revoked")

        Else
            ' The temp copy is the source and the student's working folder is the target.
            Dim temppath As String = alsanix.mykaoshi.tempStuSpecialdir & "\" & filedir
            Dim autosavepath As String = alsanix.mykaoshi.studnetfolder & "\" & filedir


            ' A failed create is not reported here; the Exists test below catches it.
            If Not Directory.Exists(autosavepath) Then
                Try
                    Directory.CreateDirectory(autosavepath)
                Catch ex As Exception

                End Try
            End If

            If Directory.Exists(temppath) And Directory.Exists(autosavepath) Then

                Select Case TypeNamevalue.ToLower
                    Case "select_sort", "select", "fen_fib", "feng_object"
                        ' Copies every top-level file whose name contains the qid, for example
                        ' q12.docx for qid 12, overwriting the student's copy.
                        For Each sFile As String In Directory.GetFiles(temppath, "*" & qid & "*", SearchOption.TopDirectoryOnly)
                            Dim fi As New FileInfo(sFile)
                            Try
                                fi.CopyTo(autosavepath & "\" & fi.Name, True)
                                System.Windows.Forms.MessageBox.Show(String.Format("The submitted file {0} have been revoked", fi.Name))
                            Catch ex As Exception
                                ' A failed copy is reported as the target file being open; the
                                ' other files are still tried.
                                MsgBox(String.Format("File {0} has opened,please closed it first", fi.Name))
                            End Try

                        Next
                    Case "subjective_question"
                        Try
                            autosavepath = autosavepath & "\" & qid
                            If Not Directory.Exists(autosavepath) Then
                                Directory.CreateDirectory(autosavepath)
                            End If

                        Catch ex As Exception

                        End Try
                        Try
                            fileoperate.copydirectories(temppath & "\" & qid, autosavepath, Nothing)
                        Catch ex As Exception
                            MsgBox(ex.Message)
                        End Try
                        fileoperate.setfileattributesnormal(temppath & "\" & qid)
                        MsgBox("The submitted file have been revoked", MsgBoxStyle.Information, "Thank you")
                End Select
            Else
                MessageBox.Show("File system error, please contact the invigilator")
            End If
        End If


    End Sub


    ''' <summary>
    ''' While attached, any move puts the window back at the top-left corner.
    ''' </summary>
    Private Sub frmtest_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LocationChanged
        Me.Left = 0
        Me.Top = 0
    End Sub


    ''' <summary>
    ''' Polls the student folder while Timer1 is on and shows the outcome in the page element
    ''' "subjective_question". A false flag shows an error text and stops polling. A true flag with
    ''' no text shows "No new Directory created.".
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        Dim flag As Boolean = False
        Dim value As String = ""
        alsanix.mykaoshi.GetStuFilesChange(flag, value)
        If flag Then
            If value = "" Then
                value = "No new Directory created."
            End If
        Else
            value = "Test system is experience technical difficulty, please contact the proctor and report the problem asap."
            Timer1.Enabled = False
        End If
        WebBrowser1.Document.InvokeScript("setvalue", New String() {"subjective_question", value})

    End Sub

    Private Sub checkfile()

    End Sub

    Private Sub btnCallScriptFunction_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCallScriptFunction.Click

    End Sub
    Private Sub WebBrowser1_DocumentCompleted(ByVal sender As System.Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted

        ' Runs after each page load, when the elements covererror looks up exist.
        covererror()

    End Sub

    ''' <summary>
    ''' Ends the exam window. It deletes the resume files and empties both the student folder and
    ''' the temp folder. windowstatus 1 lets the close go through without a prompt.
    ''' </summary>
    Private Sub bt_submit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bt_submit.Click
        removeerrortest()
        encryption.cleardir(alsanix.mykaoshi.studnetfolder)
        encryption.cleardir(alsanix.mykaoshi.tempStuSpecialdir)

        windowstatus = 1

        Me.Close()
    End Sub

    ''' <summary>
    ''' Watches the student folder and its subfolders for last-write changes. It does nothing if the
    ''' folder is missing. Only Changed is wired, and its events arrive on thread-pool threads.
    ''' FileSystemWatcher raises any buffer size below 4096 bytes to 4096.
    ''' </summary>
    Private Sub UsingFileSystemWatcher(ByVal path As String)
        If Not Directory.Exists(path) Then Exit Sub

        ' Seconds in sourcefilehastable are counted from this moment.
        oldDate = Now
        fswWatcher.EnableRaisingEvents = False
        fswWatcher.Path = path.Replace("\", IO.Path.DirectorySeparatorChar)
        fswWatcher.NotifyFilter = IO.NotifyFilters.LastWrite
        fswWatcher.Filter = ""
        fswWatcher.IncludeSubdirectories = True
        fswWatcher.InternalBufferSize = 16
        AddHandler fswWatcher.Changed, AddressOf fswWatcher_Changed
        fswWatcher.EnableRaisingEvents = True
    End Sub

    Private Sub fswWatcher_Created(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)

    End Sub

    ''' <summary>
    ''' Debounces changes per top-level folder. The first segment of the relative path is the key,
    ''' and sec is whole seconds since oldDate. A new key is stored and checked at once. A known key
    ''' is checked again only if more than 5 seconds have passed since its last accepted change:
    ''' last 100, now 103 is skipped; now 107 passes and stores 107.
    ''' </summary>
    Private Sub f_changed(ByVal FullPath As String, ByVal Name As String)
        ' Changes to folders themselves are ignored; only file changes count.
        If Directory.Exists(FullPath) Then Exit Sub

        Dim tistring() As String = Split(Name.Replace(IO.Path.DirectorySeparatorChar, "\"), "\", -1, CompareMethod.Text)
        Dim tiystring As String = tistring(0)
        Dim timer As DateTime = DateTime.Now
        Dim sec As Double = CLng((timer - oldDate).TotalSeconds)
        If sourcefilehastable.Contains(tiystring) = False Then
            sourcefilehastable.Add(tiystring, sec)
        Else
            If Math.Abs(CDbl(sourcefilehastable.Item(tiystring)) - sec) > 5 Then
                sourcefilehastable.Item(tiystring) = sec
            Else
                Exit Sub
            End If
        End If
        ' Runs the folder check on the calling thread; from the watcher that is not the UI thread.
        alsanix.mykaoshi.kaoshifile.checkdir(tiystring)

    End Sub
    Private Sub fswWatcher_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)

        Try
            ' Waits a second before handling the change. Exceptions are swallowed, since nothing
            ' on this thread-pool thread would catch them.
            System.Threading.Thread.Sleep(1000)
            f_changed(e.FullPath, e.Name)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub fswWatcher_Renamed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)

    End Sub

    Private Sub fswWatcher_Deleted(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
    End Sub

    Private Sub frmtest_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

    End Sub
End Class
