' Sets up one exam session on the client. It reads options from the launch arguments, extracts the
' exam package into its own temp folder, and decrypts the question data into shared XML nodes such
' as kaoshirootnode, sjdetailnode, pptdbrootnode and sttypenamenode. It also builds the list of
' subjective questions whose submitted files are checked later. copytempfile sets ks_id and
' tempStuSpecialdir, which IniKaoshiENV and IniKaoshiLoadStFile both read, so it has to run first.
' Option Compare Text makes the = and Select Case string tests below case-insensitive, but not
' IndexOf.
Option Compare Text
Imports GdoaWSLin.GdoaModel
Namespace Kaoshi
Partial Public Class kaoshiparamaters
    Inherits kaoshiLinlog
    Implements InterfaceKaoshi
    Private _version As String
    Private _uploadwebservicepath As String
    Private _uploadwebservicedirpath As String
    Dim _kaoshititle As String
    ''' <summary>
    ''' Replaced with a new kaoshitab, and its table is created, on every IniKaoshiLoadStFile call.
    ''' </summary>
    Public clskstab As kaoshitab
    Public err As New errstring
    Dim _Url, _FtpupPath As String
    Dim _Teacher As String
    ''' <summary>
    ''' Backing field for prerec.
    ''' </summary>
    Dim _prerec As Single
    Private _isupsj As SByte
    Public xmlofficesize As New Dictionary(Of String, Integer)
    Public student_name As String
    ''' <summary>
    ''' bqti entries, one per "bq" question, filled by collentbqclass and read by GetStuFilesChange.
    ''' </summary>
    Dim bqarray As New ArrayList
    Public ks_id As String
    Public ftpkscabpath As String
    Public sj_type As SByte = CByte(0)
    Public global_pretest As SByte = 1
    Public display_result As SByte = 1
    Dim EncryStFile As Boolean = False
    Public ftpdownloadaddress As String
    Public tempcabpath As String
    ''' <summary>
    ''' Evaluated when the object is built; each exam folder is created beneath it.
    ''' </summary>
    Public tempspecialdir As String = GetTempDir()
    ''' <summary>
    ''' Folder the exam package is extracted into, set by copytempfile, for example
    ''' tempspecialdir\A123 or tempspecialdir\A123-1 after a retry.
    ''' </summary>
    Public tempStuSpecialdir As String
    Public tempKs_idPicDir As String
    Public studnetfolder As String
    ''' <summary>
    ''' Set by CompressDat; loadStType and getdatatoxml only load the operation-question data when
    ''' it is True.
    ''' </summary>
    Public hasoperatest As Boolean
    Public kaoshifile As New kaoshifile
    Private _continuedkaoshi As Boolean
    Public sxth As showxmltohtml
    Public Const fenseparator As String = "|"
    '和继续考试相关的
    ''' <summary>
    ''' 是否继续考试，修改时候载入答案的时候该设置有效
    ''' </summary>
    Public Property continuedkaoshi As Boolean
        Get
            Return _continuedkaoshi
        End Get
        Set(value As Boolean)
            _continuedkaoshi = value
        End Set
    End Property

    ''' <summary>
    ''' The order matters: CompressDat decides hasoperatest before loadStType and getdatatoxml read
    ''' it, and getdatatoxml fills bqarray. A fresh exam copies the operation files into the student
    ''' folder and resets both checkers with True; a continued exam keeps the existing files and
    ''' passes False. A False result from sxth ends the load with an exception.
    ''' </summary>
    Public Sub IniKaoshiLoadStFile() Implements InterfaceKaoshi.IniKaoshiLoadStFile
        If EncryStFile = True Then
            setvaluetofile(tempStuSpecialdir)
        End If
        CompressDat()
        loadStType()
        getdatatoxml()
        get_sourcepptdata()
        If alsanix.mykaoshi.continuedkaoshi = False Then
            copyoperatefile(alsanix.mykaoshi.tempStuSpecialdir, alsanix.mykaoshi.studnetfolder)
            _chkfen_win.iniwin(alsanix.mykaoshi.ks_id, alsanix.mykaoshi.tempStuSpecialdir, True)
            _chkfen_web.iniweb(alsanix.mykaoshi.ks_id, True)
        Else
            _chkfen_win.iniwin(alsanix.mykaoshi.ks_id, alsanix.mykaoshi.tempStuSpecialdir, False)
            _chkfen_web.iniweb(alsanix.mykaoshi.ks_id, False)
        End If
        _chkfen_web.startweb(alsanix.mykaoshi.ks_id, alsanix.mykaoshi.tempStuSpecialdir)
        alsanix.mykaoshi.clskstab = New kaoshitab
        alsanix.mykaoshi.clskstab.createtable()
        If sxth.Invoke(alsanix.mykaoshi.tempStuSpecialdir, True) = False Then
            Throw New Exception("加载试题文件出错！")
        End If
    End Sub
    ''' <summary>
    ''' Empties and recreates the destination. From office, flash, video and audio it copies only
    ''' the top-level files, overwriting any existing copy, and sets them to Archive so a read-only
    ''' flag is dropped. From filepaper it copies each subfolder whole. A single item that fails is
    ''' skipped, and any other failure becomes one copy error.
    ''' </summary>
    Private Sub copyoperatefile(ByVal sourcefolder As String, ByVal _tempfolder As String)
        Try
            cleardir(_tempfolder)
            Dim istr As String
            If Not IO.Directory.Exists(_tempfolder) Then
                IO.Directory.CreateDirectory(_tempfolder)
            End If

            Dim str As String
            For Each str In IO.Directory.GetDirectories(sourcefolder)
                Dim mydir As New IO.DirectoryInfo(str)
                Select Case mydir.Name.ToLower
                    Case "office", "flash", "video", "audio"
                        If Not IO.Directory.Exists(_tempfolder & "\" & mydir.Name) Then
                            IO.Directory.CreateDirectory(_tempfolder & "\" & mydir.Name)
                        End If
                        Dim file As String
                        For Each file In IO.Directory.GetFiles(str)
                            Dim myfile As New IO.FileInfo(file)
                            Try
                                myfile.CopyTo(_tempfolder & "\" & mydir.Name & "\" & myfile.Name, True)
                                IO.File.SetAttributes(_tempfolder & "\" & mydir.Name & "\" & myfile.Name, IO.FileAttributes.Archive)
                            Catch ex As Exception

                            End Try


                        Next
                    Case "filepaper"
                        If Not IO.Directory.Exists(_tempfolder & "\" & mydir.Name) Then
                            IO.Directory.CreateDirectory(_tempfolder & "\" & mydir.Name)
                        End If
                        For Each istr In IO.Directory.GetDirectories(str)
                            Dim mydir2 As New IO.DirectoryInfo(istr)
                            Try
                                FileIO.FileSystem.CopyDirectory(istr, _tempfolder & "\" & mydir.Name & "\" & mydir2.Name, True)
                                setfileattributesnormal(_tempfolder & "\" & mydir.Name & "\" & mydir2.Name)
                            Catch ex As Exception

                            End Try
                        Next
                End Select
            Next
        Catch ex As Exception
            Throw New Exception("复制操作文件失败！")
        End Try
    End Sub
    ''' <summary>
    ''' Optional step: with no dbppt.xml present, pptdbrootnode is left as it was, and decryption or
    ''' parse errors are swallowed the same way.
    ''' </summary>
    Private Sub get_sourcepptdata()
        Try
            Dim docstr As IO.Stream
            Dim xd As New Xml.XmlDocument
            If Not IO.File.Exists(alsanix.mykaoshi.tempStuSpecialdir & "\dbppt.xml") Then
                Return
            End If
            docstr = Decryptxml(alsanix.mykaoshi.tempStuSpecialdir & "\dbppt.xml", keyname)
            xd.Load(docstr)
            pptdbrootnode = xd.DocumentElement()
        Catch ex As Exception

        End Try

    End Sub
    Private Sub setvaluetofile(ByVal folderpath As String)
        On Error Resume Next
        Dim kaoshioffice, micstr As String
        Dim kaoshidata, filextention As String


        For Each kaoshioffice In FileIO.FileSystem.GetDirectories(alsanix.mykaoshi.tempStuSpecialdir)
            Dim officedir2 As New IO.DirectoryInfo(kaoshioffice)
            kaoshidata = officedir2.Name.ToLower.Trim()

            Select Case kaoshidata
                Case "video", "office", "flash"
                    For Each micstr In FileIO.FileSystem.GetFiles(kaoshioffice)
                        Dim infofile As New System.IO.FileInfo(micstr)
                        filextention = infofile.Extension.Trim
                        If filextention = "read" & kaoshidata Then

                        End If
                    Next
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Builds the student folder paths. In the temp root it deletes each folder whose full path
    ''' lacks ks_id. It deletes a file only if its path lacks ks_id and contains "temptb" past the
    ''' first character. Deletes that fail are ignored, so leftovers from other exams may remain.
    ''' </summary>
    Public Sub IniKaoshiENV() Implements InterfaceKaoshi.IniKaoshiENV


        studnetfolder = alsanix.MyApp.driverpath & "\studentpp"
        tempKs_idPicDir = alsanix.mykaoshi.studnetfolder & "\studentimg"
        Dim filestr As String
        For Each filestr In System.IO.Directory.GetDirectories(alsanix.mykaoshi.tempspecialdir)
            Try
                If filestr.IndexOf(alsanix.mykaoshi.ks_id) = -1 Then System.IO.Directory.Delete(filestr, True)
            Catch ex As Exception

            End Try
        Next

        For Each filestr In System.IO.Directory.GetFiles(alsanix.mykaoshi.tempspecialdir)
            Try
                If filestr.IndexOf(alsanix.mykaoshi.ks_id) = -1 And filestr.IndexOf("temptb") > 0 Then System.IO.File.Delete(filestr)
            Catch ex As Exception

            End Try

        Next
    End Sub
    ''' <summary>
    ''' test.txt holds package names separated by spaces; white space around the list, such as a
    ''' closing line end, is ignored. An empty file sets hasoperatest False. A missing file leaves
    ''' hasoperatest unchanged. A package that fails to extract ends the load with the damaged-file
    ''' error; once every package is extracted, hasoperatest becomes True.
    ''' </summary>
    Public Sub CompressDat()
        Dim operatedir = tempStuSpecialdir
        Dim lists As String
        Dim operatename As String = IO.Path.Combine(operatedir, "test.txt")
        Dim filenames As String
        Dim onefile As String = ""
        Dim operatearry() As String
        Try
            If IO.File.Exists(operatename) Then
                lists = IO.File.ReadAllText(operatename).Trim()
                If lists = "" Then
                    hasoperatest = False
                    Return
                End If
                ' Split with no delimiter breaks only on single spaces, so names written on
                ' separate lines stay joined in one entry.
                operatearry = Split(lists)
                For Each filenames In operatearry
                    Try
                        onefile = IO.Path.Combine(operatedir, filenames)
                        If CabTools.uncabfile(onefile, operatedir) = False Then
                            Throw New Exception(onefile)
                        End If
                    Catch ex As Exception
                        ' Rethrown so the outer handler replaces it with the damaged-file message;
                        ' later packages in the list are not tried.
                        Throw
                    End Try
                Next
                hasoperatest = True
            End If
        Catch ex As Exception
            Throw New Exception("解压缩操作题文件（文件可能损坏）")
        End Try


    End Sub
    ''' <summary>
    ''' Runs only when hasoperatest is True. The embedded "kaoshi" resource always loads into
    ''' sttypenamenode. st2010stelment is cleared first, so it stays Nothing when sttypename.xml is
    ''' missing or cannot be decrypted and parsed.
    ''' </summary>
    Public Sub loadStType()
        If hasoperatest = True Then
            Dim o = My.Resources.ResourceManager.GetObject("kaoshi")
            Dim xmldoc As New Xml.XmlDocument
            xmldoc.LoadXml(o.ToString)
            sttypenamenode = xmldoc.DocumentElement
            st2010stelment = Nothing
            Try
                Dim st2010typepath As String = IO.Path.Combine(MyApp.str_dlldir, "sttypename.xml")
                If IO.File.Exists(st2010typepath) Then
                    Dim docstr2010 As IO.Stream
                    Dim keyname As String = "<decryption-key>"
                    docstr2010 = Decryptxml(st2010typepath, keyname)
                    st2010typenamexmldoc.Load(docstr2010)
                    st2010stelment = st2010typenamexmldoc.DocumentElement
                End If
            Catch ex As Exception

            End Try


        End If

    End Sub
    ''' <summary>
    ''' Decrypts libword.xml into kaoshirootnode. For operation questions it records office sizes,
    ''' then joins the decrypted text of each st*.dat file under officexml. Any failure, including a
    ''' missing libword.xml, surfaces as the damaged-file error.
    ''' </summary>
    Public Sub getdatatoxml()

        Try
            Dim kaoshiDbDocStream As IO.Stream
            Dim d As Xml.XmlDocument = New Xml.XmlDocument
            Dim sjdoc As Xml.XmlDocument = New Xml.XmlDocument
            kaoshiDbDocStream = DecryptxmlEncodingdefault(alsanix.mykaoshi.tempStuSpecialdir & "\libword.xml", textkey)
            d.Load(kaoshiDbDocStream)
            kaoshirootnode = d.DocumentElement
            d = Nothing
            kaoshiDbDocStream.Dispose()
            If hasoperatest Then
                Dim sbf As New System.Text.StringBuilder
                Dim str As String = ""
                Dim onefile As String
                Dim officefoldername As String = IO.Path.Combine(alsanix.mykaoshi.tempStuSpecialdir, "officexml")
                Call officefilexmlService.saveofficexmlsize(officefoldername)
                ' A file that fails to read or decrypt stops the loop, and the fragments already
                ' appended are still parsed.
                Try
                    If IO.Directory.Exists(officefoldername) Then
                        For Each onefile In IO.Directory.GetFiles(officefoldername, "st*.dat")
                            str = DecryptTextFromFile(onefile, textkey)
                            sbf.Append(str)
                        Next
                    End If

                Catch ex As Exception

                End Try
                Try

                    ' The fragments have no common root, so wrapping them in <sj> makes one
                    ' document; with no fragments this yields an empty <sj/> element.
                    sjdoc.LoadXml("<sj>" & sbf.ToString & "</sj>")
                    sjdetailnode = sjdoc.DocumentElement

                Catch ex As Exception
                    Throw New Exception(ex.StackTrace)
                End Try
            End If
            collentbqclass()
        Catch ex As Exception
            Throw New Exception("文件已经损坏！")
        End Try

    End Sub
    ''' <summary>
    ''' Checks every expected file of every subjective question. The path is
    ''' studnetfolder\subjective_question_path\qid\file. A missing file, a file last written 4 or
    ''' more days ago, a .picgif over 2 MiB (2,097,152 bytes) or a .mytxt over 5 MiB each add a
    ''' message to _str1, with messages ending in a full-width comma. isfiles is set True only when
    ''' some question lists a file; it is never reset to False here.
    ''' </summary>
    Public Sub GetStuFilesChange(ByRef isfiles As Boolean, ByRef _str1 As String)
        _str1 = ""
        Dim i, i2, tino As Integer
        Dim fname, tmpname, qid As String
        For i = 0 To bqarray.Count - 1
            Dim st As bqti = bqarray(i)
            For i2 = 0 To st.files.Count - 1
                isfiles = True
                fname = st.files(i2).ToString
                qid = st.qid
                tino = st.tino
                tmpname = String.Format("{0}\{3}\{1}\{2}", alsanix.mykaoshi.studnetfolder, qid, fname, subjective_question_path)
                If IO.File.Exists(tmpname) Then
                    Try
                        Dim objfile As New IO.FileInfo(tmpname)
                        ' DateDiff counts day boundaries crossed, so a file written three calendar
                        ' days ago gives 3 and passes, while four days gives 4 and is reported.
                        If DateDiff(DateInterval.Day, objfile.LastWriteTime, Now) < 4 Then
                            Select Case objfile.Extension.ToLower.TrimStart(".")
                                Case "picgif"
                                    If objfile.Length > 2 * 1024 * 1024 Then
                                        _str1 &= String.Format("第{0}题大于2M图片:{1}，", tino, fname)
                                    End If
                                Case "mytxt"
                                    If objfile.Length > 5 * 1024 * 1024 Then
                                        _str1 &= String.Format("第{0}题大于5M文本:{1}，", tino, fname)
                                    End If
                            End Select

                        Else

                            _str1 &= String.Format("第{0}题文件（题号:{1}）创建时间过长，可能是非法文件，务必把生成该文件的程序放在““C:\_drivername\student””内！", tino, fname)

                        End If
                    Catch ex As Exception

                    End Try
                Else
                    _str1 &= String.Format("第{0}题文件丢失:{1}，", tino, fname)
                End If

            Next

        Next
    End Sub
    ''' <summary>
    ''' Numbers each "bq" element from 1 in document order into tino, with qid from its tihao
    ''' attribute and files from the file attribute of its postfile children. bqarray is not cleared
    ''' here, so a second call appends a second set.
    ''' </summary>
    Private Sub collentbqclass()
        Dim xm As myxml = New myxml(kaoshirootnode, "bq")
        Dim i As Integer


        While xm.read
            Dim st As New bqti
            Dim hasfiles As Boolean = False
            st.qid = xm.getAttributes("tihao")
            i += 1
            st.tino = i
            st.newfile()
            Dim xmfile As New myxml(xm.getelement, "postfile")
            While xmfile.read
                st.files.Add(xmfile.getAttributes("file"))
                hasfiles = True
            End While

            bqarray.Add(st)


        End While
    End Sub
    ''' <summary>
    ''' kscabname(1) holds comma-separated fields. For example, "u01,1,0,1,Exam" gives OutParam and
    ''' M_ComTestUspa input "u01", global_pretest 1, display_result 0, isupsj 1 and title "Exam".
    ''' The early Returns leave later fields as they were. A conversion error shows its message in a
    ''' box and stops the remaining fields. kscabname(2), if present, becomes version.
    ''' </summary>
    Public Sub IniPropertyfromstring(ByVal kscabname() As String)


        If kscabname.Length < 2 Then Return

        Dim strarray() As String = Split(kscabname(1), ",")
        If strarray.Length > 1 Then
            alsanix.OutParam = strarray(0)


            If strarray.Length >= 2 Then
                Try
                    Dim iniparams = Sub(s As String())


                                        global_pretest = CType(strarray(1), Int16)
                                        display_result = CType(strarray(2), Int16)

                                        ' Cleared before the optional fifth field, so a shorter
                                        ' argument string leaves no title from an earlier call.
                                        kaoshititle = ""
                                        Dim miccomtest As New M_ComTestUspa(strarray(0))
                                        student_name = miccomtest.userid

                                        If strarray.Length < 4 Then Return
                                        isupsj = CType(strarray(3), Int16)
                                        If strarray.Length < 5 Then Return
                                        kaoshititle = strarray(4)
                                    End Sub
                    iniparams.Invoke(strarray)
                Catch ex As Exception
                    MsgBox(ex.Message)

                End Try
            End If
        Else
            alsanix.OutParam = strarray(0)
        End If
        If kscabname.Length >= 3 Then version = kscabname(2)

    End Sub
    ''' <summary>
    ''' Returns True until the fixed date built from ticks is passed. DateDiff gives the days from
    ''' today to that date, and it goes negative only afterwards. It then shows a message, saves
    ''' today's date in the user's registry settings and returns False.
    ''' </summary>
    Public Function checkexpired() As Boolean


        Dim d1 As Date
        d1 = New Date(639552672000000000)
        If DateDiff("d", Today.ToString("s"), d1) < 0 Then
            MsgBox("应用超出期限，请到百度搜索我的名字联系我。", MsgBoxStyle.Exclamation)

            SaveSetting("schooliniini", "schooliniini", "schooliniini", Today.ToString)
            Return False
        Else
            checkexpired = True
        End If
    End Function
    ''' <summary>
    ''' Deletes any earlier copy, then tries to extract tempcabpath into the exam folder. After a
    ''' failure it moves to ks_id-1, then ks_id-2, creating and logging each folder. The third
    ''' failure creates ks_id-3 but throws before trying it, so at most three extractions are
    ''' attempted. tempStuSpecialdir keeps the folder of the last attempt.
    ''' </summary>
    Public Sub copytempfile(ByVal ks_id As String)
        Me.ks_id = ks_id
        tempStuSpecialdir = tempspecialdir & "\" & ks_id
        If IO.Directory.Exists(tempStuSpecialdir) Then
            IO.Directory.Delete(tempStuSpecialdir, True)
        End If
        ' Creates the current tempStuSpecialdir if missing; a failure is logged and rethrown,
        ' ending copytempfile.
        Dim makeexamdir As Action = Sub()
                               If Not IO.Directory.Exists(tempStuSpecialdir) Then
                                   Try
                                       IO.Directory.CreateDirectory(tempStuSpecialdir)
                                   Catch ex As Exception
                                       writelog("无法创建目录")
                                       Throw New Exception("无法创建目录")
                                   End Try

                               End If
                           End Sub
        Dim i As Integer
        makeexamdir.Invoke()
        While Not CabTools.uncabfile(alsanix.mykaoshi.tempcabpath, tempStuSpecialdir)
            i += 1
            tempStuSpecialdir = tempspecialdir & "\" & ks_id & "-" & CType(i, String)
            makeexamdir.Invoke()
            writelog("解压缩考试文件出错！重试第几次", New String() {alsanix.mykaoshi.tempcabpath, tempStuSpecialdir, CType(i, String)})
            If i >= 3 Then
                Throw New Exception("创建考试目录失败，请把准考证号以外的文件夹或文件拖动到回收站！")
            End If

        End While
    End Sub
    Public Property prerec As Single
        Get
            Return _prerec
        End Get
        Set(value As Single)
            _prerec = value
        End Set
    End Property
    Public Property version As String
        Get
            Return _version
        End Get
        Set(value As String)
            _version = value
        End Set
    End Property
    Public Property FtpupPath As String
        Get
            Return _FtpupPath
        End Get
        Set(value As String)
            _FtpupPath = value
        End Set
    End Property
    Public Property Teacher As String
        Get
            Return _Teacher
        End Get
        Set(value As String)
            _Teacher = value
        End Set
    End Property
    Public Property Url As String
        Get
            Return _Url
        End Get
        Set(value As String)
            _Url = value
        End Set
    End Property
    Public Property uploadwebservicepath As String
        Get
            Return _uploadwebservicepath
        End Get
        Set(value As String)
            _uploadwebservicepath = value
        End Set
    End Property
    ''' <summary>
    ''' Values come from the fourth launch field via IniPropertyfromstring.
    ''' </summary>
    Public Property isupsj As SByte
        Get
            Try
                Return _isupsj
            Catch ex As Exception
                Return -1
            End Try
        End Get
        Set(value As SByte)
            _isupsj = value
        End Set
    End Property
    Public Property uploadwebservicedirpath As String
        Get
            Return _uploadwebservicedirpath
        End Get
        Set(value As String)
            _uploadwebservicedirpath = value
        End Set
    End Property
    Public Property kaoshititle As String
        Get
            Return _kaoshititle
        End Get
        Set(value As String)
            _kaoshititle = value
        End Set
    End Property

End Class
End Namespace
