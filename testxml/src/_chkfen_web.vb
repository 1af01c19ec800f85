' Sets up, serves and scores web and FTP practical questions read from the "webedit" records of
' encryption.sjdetailnode. iniweb rebuilds the shared encryption.webarray, one entry per record,
' and then has _initi create or clear the folders and files that each question type starts from.
' startweb launches at most one FtpServer and one wServer from the same records, and
' closewebThread disposes them. makewinpaper later reads webarray again and scales a question's
' marks by the file checks it passes, so iniweb must run before _initi and makewinpaper. Option
' Compare Text makes the =, <> and Select Case string tests below case-insensitive, so type names
' and ids match in any letter case.
Option Compare Text
Imports System.Threading
Imports System.IO
Imports testxml.port
Imports testxml.encryption

Public Class _chkfen_web
    ''' <summary>
    ''' Set to tempspecialdir\FtpDirtemp, which holds the per-question FTP folders. The constructor
    ''' does not create it; it appears when createdir first builds a folder beneath it.
    ''' </summary>
    Private tempftpdir As String
    ''' <summary>
    ''' Set to the fallback root driverpath\回退目录; the web question folders are created and checked
    ''' beneath it.
    ''' </summary>
    Private rootstring As String
    Public ss As String
    ''' <summary>
    ''' Shared, so startweb and closewebThread work on the same server instance whichever object or
    ''' thread calls them.
    ''' </summary>
    Public Shared Fserver As SharpFtpServer.FtpServer
    Public Shared WServer As wServer
    Enum tp_type
        http = 1
        ftp = 2
    End Enum


    ''' <summary>
    ''' Creates the fallback root and tempspecialdir\Specialtemp; iniweb builds one of these objects
    ''' before calling _initi, so the folders exist when preparation starts.
    ''' </summary>
    Sub New()
        rootstring = alsanix.MyApp.driverpath & "\回退目录"
        createdir(alsanix.mykaoshi.tempspecialdir, "Specialtemp")
        tempftpdir = alsanix.mykaoshi.tempspecialdir & "\FtpDirtemp"
        If Not Directory.Exists(rootstring) Then Directory.CreateDirectory(rootstring)

    End Sub
    ''' <summary>
    ''' Each Dispose has its own Try, so a server that was never created (Nothing) or fails to
    ''' dispose does not stop the other one from being disposed; all errors are swallowed.
    ''' </summary>
    Public Shared Sub closewebThread(Optional ByVal type As Byte = 0)
        Try
            Fserver.Dispose()
        Catch ex As Exception

        End Try
        Try
            WServer.Dispose()
        Catch ex As Exception

        End Try

    End Sub
    Public Shared Sub startweb(ByVal ks_id As String, ByVal folder As String)
        ' k stays 1 after the first http-type record, so at most one WServer is created per call;
        ' f does the same for the first startwebserver record and the FtpServer.
        Dim k As Byte ' 表示http是否已经检查过了 已经检查过http就不要检查https了  因为监听端口的范围一样 http优先于https
        Dim f As Byte
        Dim _testname, _id, qid As String
        Try
            If alsanix.mykaoshi.hasoperatest = False Then Exit Sub '没有启用操作题目类型就返回 后面不能使用到强制产生文件的方法
            Dim xpath As String = "webedit"
            Dim myxml As New myxml(encryption.sjdetailnode, xpath)

            ' With no webedit records there is nothing to serve, so neither server is started.
            If myxml.listcount() = 0 Then Exit Sub
            ComPort.GetAvailablePort("127.0.0.1")


            k = 0 '表示还没有启动http服务
            ' The wServer root is the caller's folder\webservertemp.
            Dim path As String = System.IO.Path.Combine(folder, "webservertemp")

            ' Records are read in document order, so the first record of each kind decides which
            ' credentials and ids the servers get.
            Do While myxml.read
                Try
                    qid = myxml.getAttributes("id")
                    _testname = myxml.getnodevalue("name")

                    Select Case _testname
                        Case "startwebserver"
                            If f = 1 Then Continue Do
                            f = 1
                            Dim data As String = myxml.getnodevalue("data")
                            Dim newdata() As String

                            Dim username, password As String
                            ' data holds username|password. With fewer than two parts the index
                            ' fails and Exit Sub ends the whole scan, so no wServer is started
                            ' from later records either. Example: data "abc" gives one part and
                            ' returns at once.
                            newdata = data.Split("|")

                            Try
                                username = newdata(0)
                                password = newdata(1)
                            Catch ex As Exception
                                Exit Sub
                            End Try

                            ' The FTP root is tempspecialdir\FtpDirtemp\<question id>, where _initi puts the file.
                            Dim ftppath As String = alsanix.mykaoshi.tempspecialdir & "\FtpDirtemp\" & qid


                            ' The FTP endpoint comes from getfreeport on HzConfig.remoteport,
                            ' while the wServer below uses HzConfig.localport. If construction or
                            ' ThreadStart throws, the per-record Catch moves on and f stays 1, so
                            ' no later record retries.
                            Fserver = New SharpFtpServer.FtpServer(ftppath, ComPort.getfreeport(HzConfig.remoteport)(HzConfig.sysip), ComPort.getfreeport(HzConfig.remoteport)(HzConfig.sysport))
                            Fserver.userName = username
                            Fserver.passWord = password
                            Fserver.ThreadStart()
                            ' The records after it are still read, so an http record placed
                            ' after it starts the WServer.
                            Continue Do
                        Case "restartweb", "synwebquestion", "getcopyfile", "getmovefile"

                            Try

                                ' k is set before the server is built, so a failure below is not
                                ' retried by later http-type records; it only produces the message
                                ' box.
                                If k = 1 Then Continue Do '只会启动一个web的检查程序
                                k = 1 '表示已经检查过http了
                                Thread.Sleep(1000)
                                ' The login, sid, question id and tempspecialdir are copied onto
                                ' the server after it is constructed, all taken from this first
                                ' http-type record.
                                WServer = New wServer(path, ComPort.getfreeport(HzConfig.localport)(HzConfig.sysip), ComPort.getfreeport(HzConfig.localport)(HzConfig.sysport))
                                Dim name As String = myxml.getnodevalue("uname")
                                Dim pass As String = myxml.getnodevalue("upass")
                                Dim sid As String = myxml.getnodevalue("sid")
                                Dim filepath As String = alsanix.mykaoshi.tempspecialdir
                                WServer._name = name
                                WServer._password = pass
                                WServer._sid = sid
                                WServer._qid = qid
                                WServer._filepath = filepath

                            Catch ex As Exception
                                MsgBox("考试平台出现了强制终止，造成http端口无法获得释放，请重新启动考试平台和考试系统！", MsgBoxStyle.Exclamation)
                            End Try

                    End Select

                Catch ex As Exception
                    Continue Do
                End Try
            Loop

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' 初始化webarray数组用于比较web检查项目和webassembly检查项目 请确保iniweb方法现执行 否则可以检测出没有过滤数据 属于bug
    ''' </summary>
    ''' <param name="ks_id"></param>
    ''' <param name="isini">如果数组中没有数据是否要执行一次</param>
    ''' <remarks></remarks>
    Public Shared Function iniweb(ByVal ks_id As String, Optional ByVal isini As Boolean = True) As Boolean
        Dim haschk1, haschk2 As Boolean
        Dim webassemblyquesid As String
        Try
            If alsanix.mykaoshi.hasoperatest = False Then Return False
            ' Clearing first makes each call rebuild webarray from scratch instead of appending
            ' duplicate entries.
            encryption.webarray.Clear()
            Dim xpath As String = "webedit"
            Dim myxml As New myxml(encryption.sjdetailnode, xpath)
            Do While myxml.read
                Try
                    ' Each entry holds six fields joined by ▲ (id, data, uname, upass, sid, name),
                    ' which _initi and makewinpaper read back by index 0 to 5, so no field may
                    ' itself contain ▲.
                    Dim _string As String = myxml.getAttributes("id") + "▲" + myxml.getnodevalue("data") + "▲" + myxml.getnodevalue("uname") + "▲" + myxml.getnodevalue("upass") + "▲" + myxml.getnodevalue("sid") + "▲" + myxml.getnodevalue("name")
                    ' Every "c:" is redirected under driverpath\回退目录, in any letter case, so
                    ' "C:" is caught too and question paths land inside the same fallback root
                    ' that rootstring uses. The rest keeps its case, for the content checks.
                    encryption.webarray.Add(Replace(_string, "c:", alsanix.MyApp.driverpath & "\回退目录", 1, -1, CompareMethod.Text))

                    ' If several startwebserver records exist, the id of the last one is kept.
                    If myxml.getnodevalue("name") = "startwebserver" Then
                        haschk1 = True '表示检查过http的开始检查
                        webassemblyquesid = myxml.getAttributes("id")
                    End If


                Catch ex As Exception
                End Try
                ' Set after the inner Try, so any record read counts, even one whose fields failed
                ' to load.
                haschk2 = True
            Loop
        Catch ex As Exception
            Return False
        End Try
        ' False here means no webedit records were read at all.
        If haschk2 = False Then Return False
        Dim webiniter As New _chkfen_web
        ' With isini True every entry is prepared, and the startwebserver entry is then prepared a
        ' second time below; with False only the startwebserver entry, if any, is prepared,
        ' leaving the other questions' folders untouched.
        If isini Then
            webiniter._initi()
        End If
        If haschk1 = True Then
            webiniter._initi(webassemblyquesid)
        End If


        Return True
    End Function
    ''' <summary>
    ''' Prepares the starting state of every entry, or only the one whose id matches _qid. Each
    ''' field is reused as a path, a name or a size depending on the type; for startwebserver,
    ''' strarr(2) is a folder under rootstring, strarr(3) a file name and strarr(4) a byte count.
    ''' </summary>
    Sub _initi(Optional ByVal _qid As String = "")
        Dim strarr(), _type, webquesid As String
        ' The SByte counter limits webarray to 128 entries.
        For i As SByte = 0 To webarray.Count - 1
            strarr = webarray(i).ToString.Split("▲")
            _type = strarr(5)
            webquesid = strarr(0)
            If _qid <> "" And _qid <> webquesid Then Continue For
            Select Case _type
                Case "getftpdir"
                    createfile(strarr(2), strarr(3))
                    cleardir(tempftpdir, strarr(1))
                    createdir(tempftpdir, strarr(1) & "\" & strarr(4))
                Case "startwebserver"
                    createtempfile(strarr(2), strarr(3), webquesid, strarr(4))
                    cleardir(rootstring, strarr(2))
                    createdir(rootstring, strarr(2))
                ' Makes tempftpdir\data and deletes its uname subfolder, which the scoring check
                ' then requires to exist.
                Case "startwebsserver"
                    createdir(tempftpdir, strarr(1))
                    cleardir(tempftpdir & "\" & strarr(1), strarr(2))
                Case "synwebquestion"
                    cleardir(rootstring, strarr(2))
                    createdir(rootstring, strarr(2))
                Case "restartweb"
                    ' Removing tempspecialdir\id.txt means only a file written after setup can
                    ' earn the restartweb marks.
                    clearfile(System.IO.Path.Combine(alsanix.mykaoshi.tempspecialdir, webquesid & ".txt"))
                Case "getcopyfile", "getmovefile"
                    clearfile(System.IO.Path.Combine(strarr(1), strarr(2)))

                Case Else

            End Select
        Next

    End Sub

    ''' <summary>
    ''' Deletes rootdir\dir with all of its contents. A missing folder or any deletion error is
    ''' ignored, so a locked file can leave the folder partly in place.
    ''' </summary>
    Private Sub cleardir(ByVal rootdir As String, ByVal dir As String)
        Try
            If Directory.Exists(rootdir & "\" & dir) Then
                Directory.Delete(rootdir & "\" & dir, True)
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Deletes the file if present; any error is ignored.
    ''' </summary>
    Private Sub clearfile(ByVal filepath As String)
        Try
            If System.IO.File.Exists(filepath) Then
                System.IO.File.Delete(filepath)
            End If
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' fen comes in as the question's full marks and goes out as the marks earned, with each
    ''' matching entry adding oldfen times the fraction of its checks passed. With _qid set only the
    ''' first matching entry is scored; with _qid empty every entry adds its own share, so the sum
    ''' can exceed oldfen.
    ''' </summary>
    Public Sub makewinpaper(ByVal _qid As String, ByRef fen As Single)
        Dim strarr(), _type, webquesid As String
        Dim oldfen, singlefen As Single
        Dim itemcount As SByte
        oldfen = fen
        fen = 0

        For i As SByte = 0 To webarray.Count - 1
            strarr = webarray(i).ToString.Split("▲")
            _type = strarr(5)
            webquesid = strarr(0)
            If _qid <> "" And _qid <> webquesid Then Continue For
            Select Case _type
                Case "getftpdir"
                    itemcount = 1
                    ' Example: with oldfen = 10, a file upass present in tempftpdir\data\sid gives
                    ' 10 * (1 / 1) = 10; if it is absent the result is 0.
                    singlefen = oldfen * (checkfileexists(tempftpdir & "\" & strarr(1) & "\" & strarr(4), strarr(3)) / itemcount)
                Case "startwebserver"
                    ' itemcount comes back ByRef as the number of check points used (1–2; "all" skips
                    ' the content check), so rf / itemcount is the fraction earned. Example: file
                    ' present, size off gives rf = 1, itemcount = 2, so the share is oldfen / 2.
                    Dim rf As Integer = checkfilecontextandlength(rootstring, strarr(2), strarr(3), "all", CLng(strarr(4)), itemcount)
                    singlefen = oldfen * (rf / itemcount)
                Case "startwebsserver"
                    itemcount = 1 '检测1个点
                    singlefen = oldfen * (checkemptydir(tempftpdir & "\" & strarr(1), strarr(2)) / itemcount)
                Case "synwebquestion"
                    ' data is the required content and sid the expected size, and "all" in either
                    ' turns that check off, so itemcount is 1 to 3. Example: file present, content
                    ' found, size out of range gives 2 / 3 of oldfen.
                    Dim rf As Integer = checkfilecontextandlength(rootstring, strarr(2), strarr(3), strarr(1), _
                                                               IIf(strarr(4) = "all", -1, Val(strarr(4))), itemcount)
                    singlefen = oldfen * (rf / itemcount)
                Case "restartweb"
                    ' Only content is checked here, against the sid field, in
                    ' tempspecialdir\<entry id>.txt.
                    Dim rf As Integer = checkfilecontextandlength(alsanix.mykaoshi.tempspecialdir, "", webquesid & ".txt", strarr(4), -1, itemcount)
                    singlefen = oldfen * (rf / itemcount)
                Case "getcopyfile", "getmovefile"
                    Dim rf As Integer = checkfilecontextandlength(strarr(1), "", strarr(2), strarr(3), _
                                                               IIf(strarr(4) = "all", -1, Val(strarr(4))), itemcount)
                    singlefen = oldfen * (rf / itemcount)

                Case Else
            End Select

            fen += singlefen

            ' Non-matching entries were skipped by Continue For, so reaching here means the
            ' requested entry has been scored.
            If _qid <> "" Then Exit Sub
        Next

    End Sub
    '===================下面是几个通用的判断函数，不同题目类型调用不同的参数进行判断========================
#Region "通用判断函数"
    ''' <summary>
    ''' Returns 1 if rootdir\filename exists, otherwise 0 (the Byte default).
    ''' </summary>
    Private Function checkfileexists(ByVal rootdir As String, ByVal filename As String) As Byte
        Dim filestring As String
        Try
            filestring = String.Format("{0}\{1}", rootdir, filename)
            If File.Exists(filestring) Then
                checkfileexists += 1
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Returns the number of checks passed and sets _checkpoint to the number made: existence
    ''' always, content unless context is "all", and size unless _targetlength is below 0. A missing
    ''' file returns 0 at once with _checkpoint = 1, and an empty targetdir drops that level from
    ''' the path.
    ''' </summary>
    Private Function checkfilecontextandlength(ByVal rootdir As String, ByVal targetdir As String, _
                                               ByVal filename As String, ByVal context As String, _
                                               ByVal _targetlength As Long, ByRef _checkpoint As Byte) As Byte '检查每个文件的时候，包括判断是否存在，内容是否包括指定字符串，文件大小是否靠近指定大小
        _checkpoint = 1
        Dim filestring As String
        Dim newcontext As String = ""
        If targetdir = "" Then
            filestring = String.Format("{0}\{1}", rootdir, filename)
        Else
            filestring = String.Format("{0}\{1}\{2}", rootdir, targetdir, filename)
        End If
        If File.Exists(filestring) Then
            checkfilecontextandlength += 1
        Else
            Exit Function
        End If
        Try
            ' String.Compare with ignoreCase True, so "ALL" also skips the content check.
            If String.Compare(context, "all", True) <> 0 Then
                _checkpoint += 1
                ' The file is decoded as GB2312 and searched with IndexOf, which stays
                ' case-sensitive regardless of Option Compare Text.
                newcontext = System.IO.File.ReadAllText(filestring, System.Text.Encoding.GetEncoding("GB2312"))
                If newcontext.IndexOf(context) > -1 Then
                    checkfilecontextandlength += 1
                End If
            End If

            If _targetlength > -1 Then '判断文件长度的时候，空文件也要检测长度而这个长度值就是0

                Dim fi As New FileInfo(filestring)
                Dim fsize As Integer = fi.Length
                _checkpoint += 1
                ' Both bounds are strict: for a target of 1000 bytes, sizes from 951 to 1049 pass,
                ' while 950 and 1050 fail.
                If fsize > _targetlength * 0.95 And fsize < _targetlength * 1.05 Then
                    checkfilecontextandlength += 1
                End If

            End If
        Catch ex As Exception

        End Try


    End Function
    ''' <summary>
    ''' Scores up to 2: one for the existence of rootdir\targetdir\filename, and one for a size
    ''' strictly between 92% and 108% of filesize. Example: a filesize of 1000 accepts sizes from
    ''' 921 to 1079.
    ''' </summary>
    Private Function checkfilelength(ByVal rootdir As String, ByVal targetdir As String, ByVal filename As String, ByVal filesize As Long) As Byte '检查文件的时候，仅仅检查是否存在，文件的大小，没有考虑目录

        Try
            Dim filestring As String = String.Format("{0}\{1}\{2}", rootdir, targetdir, filename)
            If File.Exists(filestring) Then
                checkfilelength += 1
            Else
                Exit Function
            End If

            Dim fi As New FileInfo(filestring)
            If fi.Length > filesize * 0.92 And fi.Length < filesize * 1.08 Then
                checkfilelength += 1
            End If

        Catch ex As Exception

        End Try

    End Function
    Private Function checkemptydir(ByVal rootdir As String, ByVal targetdir As String) As Byte '检查空目录的时候，仅仅检查目录是否存在
        'rootdir指定根目录，根目录下的子目录可以不要，比如rootdir=c:\web targetdir填写demo/development/tortoise时，是完全可行的


        If Directory.Exists(rootdir & "\" & targetdir) Then
            checkemptydir += 1
        End If
    End Function
    ''' <summary>
    ''' Scores 1 when targetfoldname\targetfile.lnk exists, but returns 0 whenever the source file
    ''' is missing, whatever the state of the shortcut.
    ''' </summary>
    Private Function checkcopyquickiron(ByVal sourcefolder As String, ByVal filename As String, ByVal targetfoldname As String, ByVal targetfile As String) As Byte

        If File.Exists(targetfoldname & "\" & targetfile & ".lnk") Then
            checkcopyquickiron += 1
        End If

        If Not File.Exists(sourcefolder & "\" & filename) Then
            checkcopyquickiron = 0
        End If
    End Function

    ''' <summary>
    ''' att is a String of FileAttributes flag values compared against numeric Case values, so it
    ''' must be numeric; a non-numeric value throws, is caught, and the function returns 0.
    ''' </summary>
    Private Function checkfileAttributes(ByVal folder As String, ByVal filename As String, ByVal att As String) As Byte
        '判断文件属性 传入的是标准属性
        Dim systemAttributes As String '系统判断出来的属性
        Dim readattributes As String = ""
        Try
            If Not File.Exists(folder & "\" & filename) Then Exit Function

            Dim sfileinfo As New FileInfo(folder & "\" & filename)
            Select Case att
                Case 1
                    readattributes = "ReadOnly"
                Case 2
                    readattributes = "Hidden"
                Case 32
                    readattributes = "Archive"
                Case 3 '1+2
                    readattributes = "ReadOnly, Hidden"
                Case 33 '32+1
                    readattributes = "ReadOnly, Archive"
                Case 34 '32+2
                    readattributes = "Hidden, Archive"
                Case 35 '33+2
                    readattributes = "ReadOnly, Hidden, Archive"
            End Select

            ' The file's attribute set must match exactly. Example: att 3 needs ReadOnly and
            ' Hidden only, so a file that also has the Archive bit gives "ReadOnly, Hidden,
            ' Archive" and fails. An unlisted att leaves readattributes empty, which never
            ' matches.
            systemAttributes = sfileinfo.Attributes.ToString
            If systemAttributes = readattributes Then checkfileAttributes += 1

        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Scores up to 2: one for the source folder being gone, and one for targetfoldname existing in
    ''' the same parent folder.
    ''' </summary>
    Private Function checkrenamefolder(ByVal sourcefolder As String, ByVal targetfoldname As String) As Byte

        Dim sdinfo As New DirectoryInfo(sourcefolder)
        Dim targetfolder As String = sdinfo.Parent.FullName

        If Not sdinfo.Exists Then
            checkrenamefolder += 1
        End If
        If Directory.Exists(targetfolder & "\" & targetfoldname) Then
            checkrenamefolder += 1
        End If
    End Function
    ''' <summary>
    ''' Returns 1 when the file is gone.
    ''' </summary>
    Private Function checkremovefile(ByVal folderpath As String, ByVal filename As String) As Byte

        If Not File.Exists(folderpath & "\" & filename) Then
            checkremovefile += 1
        End If
    End Function
    Private Function checkremovefolder(ByVal folderpath As String) As Byte

        If Not Directory.Exists(folderpath) Then
            checkremovefolder += 1
        End If
    End Function

    ''' <summary>
    ''' Scores up to 2: one for the source file being gone, and one for the file being present in
    ''' the target folder.
    ''' </summary>
    Private Function checkmovefile(ByVal sourcefolder As String, ByVal filename As String, ByVal targetfoldname As String) As Byte
        Try
            If Not File.Exists(sourcefolder & "\" & filename) Then
                checkmovefile += 1
            End If
            If File.Exists(targetfoldname & "\" & filename) Then
                checkmovefile += 1
            End If
        Catch ex As Exception

        End Try

    End Function
    Private Function checkcopyfile(ByVal sourcefolder As String, ByVal filename As String, ByVal targetfoldname As String) As Byte '目标目录下存在此文件一分 源目录下存在此文件是前提
        'sourcefolder使用绝对路径
        'targetfoldname是绝对路径
        If File.Exists(targetfoldname & "\" & filename) Then
            checkcopyfile += 1
        End If
        If Not File.Exists(sourcefolder & "\" & filename) Then
            checkcopyfile = 0
        End If
    End Function
    ''' <summary>
    ''' Scores up to 3: 1 for existence and 2 more if the first line equals value. The = comparison
    ''' is case-insensitive under Option Compare Text, and an empty file matches only an empty
    ''' value.
    ''' </summary>
    Private Function checkcreatewritefile(ByVal filename As String, ByVal value As String, ByVal sourcefolder As String) As Byte '写入文件后判断
        Dim _newstring As String = ""
        If File.Exists(sourcefolder & "\" & filename) Then
            checkcreatewritefile += 1
        End If
        Try
            ' Uses legacy file number 1, so it ends in the Catch if number 1 is already open
            ' elsewhere; FileClose(1) runs on both paths.
            FileOpen(1, sourcefolder & "\" & filename, OpenMode.Input)

            If Not EOF(1) Then
                _newstring = LineInput(1)
            End If

            If _newstring = value Then
                checkcreatewritefile += 2
            End If
            FileClose(1)
        Catch ex As Exception
            FileClose(1)
        End Try
    End Function
    ''' <summary>
    ''' a is converted to FileAttributes; any error is shown in a message box instead of being
    ''' thrown.
    ''' </summary>
    Private Sub setfileAttributes(ByVal filestring As String, ByVal a As Long)
        Try
            File.SetAttributes(filestring, a)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Appends each \-separated part to rootstring and creates that folder if it is absent, one
    ''' level at a time. A failing level is printed and the loop moves on, so the result is always
    ''' True. An empty directorystring yields one empty part, so only rootstring\ is created.
    ''' </summary>
    Private Function createdir(ByVal rootstring As String, ByVal directorystring As String) As Boolean
        '提供目录字符串创建目录
        'rootstring是程序对应的根目录，所有生成的目录都在它的下级，它的下级均不能是系统目录，字符串必须指定
        'directorystring是以\隔开的层层目录字符串，只要此字符串指定了下级目录也要与rootstring同已创建在rootstring下面
        Dim _astring() As String, filestring As String
        Dim i As Byte
        filestring = ""
        _astring = directorystring.Split("\")
        filestring &= rootstring
        For i = 0 To _astring.Length - 1
            '逐级创建目录，包括项目根目录
            Try
                filestring &= "\" & _astring(i)
                If Not Directory.Exists(filestring) Then
                    Directory.CreateDirectory(filestring)
                End If
            Catch ex As Exception
                Debug.Print(ex.Message)
            End Try
        Next

        Return True
    End Function


    ''' <summary>
    ''' Makes an empty file at fallback root\dirstring\filestring after creating its folders, and
    ''' File.Create truncates an existing file to zero length. A dirstring shorter than 3 characters
    ''' makes createdir refuse, and no file is made.
    ''' </summary>
    Private Function createfile(ByVal dirstring As String, ByVal filestring As String) As Boolean
        '创建目录下面的文件，自动创建出不存在的目录，但仅限于项目目录中
        'driverpath 是程序目录，filestring是以\隔开的多层目录，再加上createfile又必定是文件，例如a.txt
        Try
            If Not createdir(dirstring) Then Return False
            Dim strrootdir As String = alsanix.MyApp.driverpath & "\回退目录"
            Dim targetdirstring As String = strrootdir & "\" & dirstring
            Dim fs As FileStream = File.Create(targetdirstring & "\" & filestring)

            ' 数据写入文件前，调用Flush将缓冲区内的任何数据刷新到文件中
            fs.Flush()
            ' 关闭流
            fs.Close()
            fs = Nothing
        Catch ex As Exception
            Debug.Print(ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' The file is written to tempftpdir\_keyname under the name _filename, the same folder
    ''' startweb gives the FtpServer for that question id.
    ''' </summary>
    Private Function createtempfile(ByVal _dirtring As String, ByVal _filename As String, ByVal _keyname As String, ByVal filesize As Long) As Boolean
        '创建目录下面的文件，自动创建出不存在的目录，但仅限于项目目录中
        'driverpath 是程序目录，filestring是以\隔开的多层目录，再加上createfile又必定是文件，例如a.txt
        Try


            ' Repeated filler text: its encoded length is the largest file size this method can
            ' produce, and its leading bytes become the file content.
            Dim lostext As String = "假设目录下指定附件容量10MB,复制到插U的分区大小超过10MB时,受检考生试卷下附件文件被放入回收站后,删除插U分区文件,要求将回收站中文件还原到原位置,不改变文件属性,保证文件大小,文件内容不改变.假设目录下指定附件容量10MB,复制到插U的分区大小超过10MB时,受检考生试卷下附件文件被放入回收站后,删除插U分区文件,要求将回收站中文件还原到原位置,不改变文件属性,保证文件大小,文件内容不改变.假设目录下指定附件容量10MB,复制到插U的分区大小超过10MB时,受检考生试卷下附件文件被放入回收站后,删除插U分区文件,要求将回收站中文件还原到原位置,不改变文件属性,保证文件大小,文件内容不改变.假设目录下指定附件容量10MB,复制到插U的分区大小超过10MB时,受检考生试卷下附件文件被放入回收站后,删除插U分区文件,要求将回收站中文件还原到原位置,不改变文件属性,保证文件大小,文件内容不改变.假设目录下指定附件容量10MB,复制到插U的分区大小超过10MB时,受检考生试卷下附件文件被放入回收站后,删除插U分区文件,要求将回收站中文件还原到原位置,不改变文件属性,保证文件大小,文件内容不改变.假设目录下指定附件容量10MB,复制到插U的分区大小超过10MB时,受检考生试卷下附件文件被放入回收站后,删除插U分区文件,要求将回收站中文件还原到原位置,不改变文件属性,保证文件大小,文件内容不改变.假设目录下指定附件容量10MB,复制到插U的分区大小超过10MB时,受检考生试卷下附件文件被放入回收站后,删除插U分区文件,要求将回收站中文件还原到原位置,不改变文件属性,保证文件大小,文件内容不改变."
            createdir(tempftpdir, _keyname)
            Dim tempdir As String = tempftpdir & "\" & _keyname

            Try
                ' The file holds the first filesize bytes of lostext in the system default code
                ' page, or all of it if filesize is larger.
                File.WriteAllBytes(System.IO.Path.Combine(tempdir, _filename), System.Text.Encoding.Default.GetBytes(lostext).Take(filesize).ToArray())
            Catch ex As Exception

            End Try


        Catch ex As Exception
            Debug.Print(ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Rejects strings shorter than 3 characters, so "ab" returns False; otherwise the folder is
    ''' built under the fallback root. The local rootstring shadows the field and holds the same
    ''' value.
    ''' </summary>
    Private Function createdir(ByVal _directorystring As String) As Boolean
        If _directorystring.Length < 3 Then Return False

        Dim rootstring As String = alsanix.MyApp.driverpath & "\回退目录"
        Return createdir(rootstring, _directorystring)
    End Function

#End Region
End Class
