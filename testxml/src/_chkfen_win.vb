' Sets up and scores Windows file-operation exam tasks inside the sandbox folder
' driverpath\winpage. iniwin reads an exam's task records from sjdetailnode into the shared
' winarray as ▲-joined strings, and can then call _initi to build each task's starting folders and
' files. makewinpaper later walks the same winarray and calls one check function per task type,
' which counts how many expected results exist on disk, and turns that count into a share of the
' question's marks. Both walks read the task type from field 6, so iniwin must fill winarray
' before either runs. The createdir and createfile helpers find the sub-path under winpage by its
' character position.
Option Compare Text
Imports System.IO
Imports IWshRuntimeLibrary
Imports System.Windows.Forms
Imports System.diagnostics
Imports System.Web
Imports System.Web.Services
Imports Microsoft.Win32
Imports RARNET

Public Class _chkfen_win
    ''' <summary>
    ''' Makes sure the winpage root exists, so the folders that _initi builds below it have a
    ''' parent.
    ''' </summary>
    Sub New()
        Dim windowspath As String = alsanix.MyApp.driverpath & "\winpage"
        If Not Directory.Exists(windowspath) Then Directory.CreateDirectory(windowspath)
    End Sub
    '生成ini信息
    Shared Function iniwin(ByVal ks_id As String, ByVal folder As String, Optional ByVal isini As Boolean = True) As Boolean
        Dim sjxml As myxml

        Try
            ' Returns before the list is cleared, so winarray keeps whatever an earlier call left
            ' in it.
            If alsanix.mykaoshi.hasoperatest = False Then
                Return False
            End If
            ' Cleared so that records from an earlier exam never mix with this one.
            winarray.Clear()
            Dim xpath As String = String.Format("kaoshi[@pid='{0}']/tones/sjdetail/sj", ks_id)
            sjxml = New myxml(sjdetailnode, xpath)
            While sjxml.read()
                Try
                    ' Field order is fixed and read by index everywhere: 0 pid, 1 ks_id, 2
                    ' threelevel, 3 checkisupdate, 4 operatefile, 5 isfwhm, 6 type. No field may
                    ' contain the ▲ separator. The type keeps its case, since dirCreate and
                    ' dircreate are two tasks.
                    Dim record As String = sjxml.getAttributes("pid") & "▲" & sjxml.getnodevalue("ks_id") & "▲" & sjxml.getnodevalue("threelevel") & "▲" & sjxml.getnodevalue("checkisupdate") & "▲" & sjxml.getnodevalue("operatefile") & "▲" & sjxml.getnodevalue("isfwhm")
                    ' ToLower runs before Replace, so the $root/ prefix matches in any case, and
                    ' every path field starts under driverpath\winpage\. A node whose read throws
                    ' is dropped by the empty Catch, and the other records are still added.
                    winarray.Add(record.ToLower.Replace("$root/", alsanix.MyApp.driverpath & "\winpage\") & "▲" & sjxml.getAttributes("type"))
                Catch ex As Exception

                End Try
            End While

            ' A new instance is used only for its constructor, which makes the winpage root before
            ' _initi builds the task folders.
            Dim winiter As New _chkfen_win
            If isini = True Then
                winiter._initi("")
            End If
            ' If an exception escapes the loop, the Catch falls off the end of the function, which
            ' returns the default False.
            Return True

        Catch ex As Exception

        End Try
    End Function


    '将分站的内容移动到试题下
    Sub _initi(Optional ByVal _qid As String = "")
        For ii As SByte = 0 To winarray.Count - 1


            ' Each record splits back into seven fields. Field 6 is the task type and field 0 is
            ' the question id.
            Dim mm() As String = winarray(ii).ToString.Split("▲"c)

            Dim scmd As String = mm(6)
            ' An empty _qid prepares every record. Otherwise only records whose id equals it are
            ' prepared.
            Dim thisid As String = mm(0)

            '如果有指定则只更改这一题的
            If _qid <> "" And thisid <> _qid Then
                Continue For
            End If
            ' Option Compare Text makes these Case labels match regardless of case. dircreate
            ' (create and write a file) and dirCreate (remove a folder) differ in case alone, so
            ' dircreate's label takes the exact name only (vbNullChar is never a type).
            Select Case scmd
                ' The shortcut task starts with a source file in mm(1) and an emptied target
                ' folder mm(3), so a shortcut left from an earlier run cannot score.
                Case "dirupdates"
                    createfile(mm(1), mm(2))
                    createdir(mm(3))
                    deletedfileindir(mm(3))
                Case "fileupdate"
                    createfile(mm(1), mm(2))
                Case If(scmd.Equals("dircreate"), "dircreate", vbNullChar)

                    ' The create-and-write task empties mm(5), the folder that
                    ' checkcreatewritefile later reads, so only a file the candidate writes can
                    ' score.
                    createdir(mm(5))

                    deletedfileindir(mm(5))
                Case "fileChttr"
                    createfile(mm(1), mm(2))

                    ' The file starts with only Archive set, and checkfileAttributes later
                    ' compares its attributes with mm(3).
                    setfileAttributes(mm(1) & "\" & mm(2), FileAttributes.Archive)
                Case "dirCreate"
                    ' The remove-folder task only needs folder mm(1) to exist. checkremovefolder
                    ' scores its absence.
                    createdir(mm(1))
                Case "Mdir", "Mfile"

                    ' Move and copy tasks share one setup: the source file in mm(1) and an empty
                    ' target folder mm(3). Only their checks differ.
                    createfile(mm(1), mm(2))
                    createdir(mm(3))

                    deletedfileindir(mm(3))
                Case "Rdir"
                    createdir(mm(1))
                    ' The rename task starts with the source folder present and no sibling named
                    ' mm(3), so a sibling found later must come from the candidate.
                    deletedir(Path.Combine(Path.GetDirectoryName(mm(1)), mm(3)))
                Case "copyfileanddir"
                    createfileanddir(mm(1), mm(2), IIf(mm(3) <> "", mm(3), ""), mm(4), mm(5))
                Case Is = "copyraranddir"

                    ' The archive is placed in mm(2). Then every folder listed in mm(5) is
                    ' cleared, so an extraction counts only if it happens after setup.
                    createraranddir(mm(1), mm(2), mm(3), mm(4), mm(5))
                    For Each j In mm(5).Split("|")
                        cleardir(j)
                    Next
            End Select

        Next
    End Sub
    ''' <summary>
    ''' On entry fen holds the question's full marks. On exit it holds the marks earned, summed over
    ''' the matching records.
    ''' </summary>
    Sub makewinpaper(ByVal _qid As String, ByRef fen As Single)
        Dim f As Single = fen
        Dim thisfen As Single
        fen = 0

        For ii As SByte = 0 To winarray.Count - 1


            Dim mm() As String = winarray(ii).ToString.Split("▲"c)

            Dim scmd As String = mm(6)
            Dim thisid As String = mm(0)

            '如果有指定则只更改这一题的
            If _qid <> "" And thisid <> _qid Then
                Continue For
            End If
            Dim totle As SByte

            ' Each totle equals the highest score its check function can return, so score/totle
            ' lies between 0 and 1 and fen never exceeds f.
            Select Case scmd
                Case "Rdir"
                    totle = 2
                    ' For example, with f = 10, a folder that is renamed away but whose new name
                    ' is missing gives 1 point, so 10 * 1/2 = 5.
                    thisfen = f * (checkrenamefolder(mm(1), mm(3)) / totle)
                Case If(scmd.Equals("dircreate"), vbNullChar, "dirCreate")
                    ' As in _initi, the create-and-write type dircreate goes on to its own label.
                    totle = 1
                    thisfen = f * (checkremovefolder(mm(1)) / totle)
                Case "Mfile"
                    totle = 2
                    thisfen = f * (checkmovefile(mm(1), mm(2), mm(3)) / totle)
                Case "Mdir"
                    totle = 1
                    thisfen = f * (checkcopyfile(mm(1), mm(2), mm(3)) / totle)
                Case "dirupdates"
                    totle = 2
                    thisfen = f * (checkcopyquickiron(mm(1), mm(2), mm(3), mm(4)) / totle)
                Case "fileupdate"
                    totle = 1
                    thisfen = f * (checkremovefile(mm(1), mm(2)) / totle)
                Case "fileChttr"
                    totle = 1
                    thisfen = f * (checkfileAttributes(mm(1), mm(2), mm(3)) / totle)
                Case "dircreate"
                    '文件名，内容（有可能是成绩），复制的目标文件夹,创建文件时的原文件夹
                    totle = 3
                    ' The check gives 1 point if file mm(2) exists in mm(5) and 2 more if its
                    ' first line equals mm(3). With f = 6, a file with the wrong text earns 6 *
                    ' 1/3 = 2.
                    thisfen = f * (checkcreatewritefile(mm(2), mm(3), mm(5)) / totle)
                Case "copyfileanddir"
                    totle = 5
                    ' The archive is looked for in mm(3), or in mm(1) when mm(3) is empty.
                    thisfen = f * (checkrar(IIf(mm(3) = "", mm(1), mm(3)), mm(4), mm(5)) / totle)
                Case Is = "copyraranddir"
                    totle = 5
                    thisfen = f * (checkunrar(mm(2), mm(3), mm(4)) / totle)
            End Select

            fen = fen + thisfen


            '如果有指定则只更改这一题的
            If _qid <> "" Then
                ' With a given _qid, only the first record for that id is scored.
                Exit For
            End If

        Next

    End Sub
    ''' <summary>
    ''' The score is 2 for the archive existing in the target folder plus up to 3 for the listed
    ''' files found inside it, so the maximum is 5.
    ''' </summary>
    Private Function checkrar(ByVal targetdirectiory As String, ByVal rarname As String, ByVal rarfilestring As String) As Byte
        Dim tempdir As String = ""
        Dim hasc As Byte
        Dim withc As Byte

        Try
            Dim rarcfile As String = targetdirectiory & "\" & rarname
            If IO.File.Exists(targetdirectiory & "\" & rarname) Then
                hasc = hasc + 2
            Else
                Return hasc
            End If

            Dim rarfiles() As String = rarfilestring.Split("|")
            Dim k As Byte
            Try


                If rarfilestring = "" Then
                    ' An empty file list gives full marks once the archive exists.
                    hasc = hasc + 3
                    Return hasc
                End If
                tempdir = alsanix.mykaoshi.tempStuSpecialdir & "\散件"
                ' The extraction folder is cleared first, so files left from an earlier check
                ' cannot count.
                cleardir(tempdir)
                If Not Directory.Exists(tempdir) Then Directory.CreateDirectory(tempdir)
                Dim unrar As New Decompressor(rarcfile)
                unrar.UnPackAll(tempdir)

                For k = 0 To rarfiles.Length - 1 Step 1
                    Try
                        Dim files As String = tempdir & "\" & rarfiles(k)

                        If IO.File.Exists(files) Then withc = withc + 1
                    Catch ex As Exception

                    End Try
                Next
                ' After the loop k equals the number of names. With 3 names and 2 found,
                ' Round(2/3*3) = 2, for a total of 4. Math.Round rounds half to even, so 1 of 2
                ' found gives Round(1.5) = 2.
                hasc = hasc + Math.Round(withc / k * 3)

            Catch ex As Exception

            End Try

        Catch ex As Exception

        End Try
        Try
            ' The temporary extraction is removed. The early returns above happen before anything
            ' is extracted.
            Directory.Delete(tempdir, True)
        Catch ex As Exception

        End Try

        Return hasc
    End Function
    '检测解压缩,散件文件是否解压缩
    Private Function checkunrar(ByVal targetdirectiory As String, ByVal rarname As String, ByVal filestring As String) As Byte
        Dim hasc As Byte
        Dim withc As Byte
        Dim tempdir As String = ""
        Try

            ' The file names are checked as full paths. Up to 4 points are scaled by the share
            ' found: with 2 of 4 found, Round(2/4*4) = 2. An empty list splits to one empty name,
            ' which never exists.
            Dim filenames() As String = filestring.Split("|")
            Dim j As Byte

            For j = 0 To filenames.Length - 1 Step 1
                Try
                    Dim files As String = filenames(j)
                    If IO.File.Exists(files) Then withc = withc + 1
                Catch ex As Exception

                End Try
            Next
            hasc = hasc + Math.Round(withc / j * 4)
        Catch ex As Exception

        End Try
        ' The archive bonus is given only when some extracted file was found, so the maximum is 5.
        If hasc > 0 Then
            If IO.File.Exists(targetdirectiory & "\" & rarname) Then
                hasc = hasc + 1
            End If
        End If
        Return hasc
    End Function
    '获取快调目录
    Private Function getquickironpath(ByVal _path As String) As String
        '打开该快捷方式   
        Try
            ' The .lnk file is read through the Windows Script Host shortcut object. A missing or
            ' unreadable file gives "".
            If IO.File.Exists(_path) Then

                Dim shell As WshShell = New WshShell
                Dim shortcut As IWshShortcut = shell.CreateShortcut(_path)

                Return shortcut.TargetPath
            End If
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function
    '拷贝快捷方式
    Private Function checkcopyquickiron(ByVal sourcefolder As String, ByVal filename As String, ByVal targetfoldname As String, ByVal targetfile As String) As Byte

        ' Only the existence of targetfile.lnk in the target folder is checked. The result is 2 or
        ' 0, because an unset function value is 0.
        If IO.File.Exists(targetfoldname & "\" & targetfile & ".lnk") Then
            checkcopyquickiron = checkcopyquickiron + 2

        End If

    End Function


    Private Function checkfileAttributes(ByVal folder As String, ByVal filename As String, ByVal att As String) As Byte
        Dim thisatt As String

        Dim filep As String = ""
        Try
            If Not IO.File.Exists(folder & "\" & filename) Then

                Exit Function
            End If
            Dim info As New System.IO.FileInfo(folder & "\" & filename)
            ' The attribute value is converted to a String and compared with att as text, so att
            ' must be written in that same form.
            thisatt = info.Attributes
            If thisatt = att Then
                checkfileAttributes = checkfileAttributes + 1
            End If
        Catch ex As Exception

        End Try
    End Function
    '检查重命名目录
    Private Function checkrenamefolder(ByVal sourcefolder As String, ByVal targetfoldname As String) As Byte
        ' One point if the source folder is gone and one point if a sibling named targetfoldname
        ' exists beside it.
        Dim sourcedir As New DirectoryInfo(sourcefolder)
        Dim sourceroot As String = sourcedir.Parent.FullName

        If sourcedir.Exists = False Then
            checkrenamefolder = checkrenamefolder + 1
        End If
        If Directory.Exists(sourceroot & "\" & targetfoldname) Then
            checkrenamefolder = checkrenamefolder + 1
        End If

    End Function
    '检测删除文件
    Private Function checkremovefile(ByVal folderpath As String, ByVal filename As String) As Byte
        ' Scores 1 when the file is gone from the folder.
        If Not IO.File.Exists(folderpath & "\" & filename) Then
            checkremovefile = checkremovefile + 1
        End If
    End Function
    '删除目录
    Private Function checkremovefolder(ByVal folderpath As String) As Byte
        ' Scores 1 when the folder no longer exists.
        If Not Directory.Exists(folderpath) Then
            checkremovefolder = checkremovefolder + 1
        End If
    End Function
    '移动文件
    Private Function checkmovefile(ByVal sourcefolder As String, ByVal filename As String, ByVal targetfoldname As String) As Byte
        Try
            ' Moving earns one point for the file being gone from the source and one for it being
            ' present in the target.
            If Not IO.File.Exists(sourcefolder & "\" & filename) Then
                checkmovefile = checkmovefile + 1
            End If
            If IO.File.Exists(targetfoldname & "\" & filename) Then
                checkmovefile = checkmovefile + 1
            End If
        Catch ex As Exception

        End Try
    End Function
    '拷贝文件
    Private Function checkcopyfile(ByVal sourcefolder As String, ByVal filename As String, ByVal targetfoldname As String) As Byte
        If IO.File.Exists(targetfoldname & "\" & filename) Then
            checkcopyfile = checkcopyfile + 1
        End If

        ' A copy must leave the source file in place. If the source is missing, the target point
        ' is taken away.
        If Not IO.File.Exists(sourcefolder & "\" & filename) Then
            checkcopyfile = 0
        End If
    End Function
    '检查创建写入的二级文件
    Private Function checkcreatewritefile(ByVal filename As String, ByVal value As String, ByVal sourcefolder As String) As Byte
        Dim filecontect As String = ""
        If IO.File.Exists(sourcefolder & "\" & filename) Then
            checkcreatewritefile = checkcreatewritefile + 1
        Else
            Exit Function
        End If
        Try
            ' Uses the fixed file number 1, which must not be open elsewhere. Only the first line
            ' is read, and under Option Compare Text the match ignores case. An empty file leaves
            ' filecontect as "".
            FileOpen(1, sourcefolder & "\" & filename, OpenMode.Input)
            If Not EOF(1) Then filecontect = LineInput(1)
            If filecontect = value Then checkcreatewritefile = checkcreatewritefile + 2
            FileClose(1)
        Catch ex As Exception
            FileClose(1)
        End Try


    End Function
    Private Sub setfileAttributes(ByVal filestring As String, ByVal a As Long)
        Try
            ' A failure is shown in a message box, and _initi goes on with the next records.
            IO.File.SetAttributes(filestring, a)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Exit Sub
    End Sub
    Private Function createfileanddir(ByVal sourcedirectorystring As String, ByVal filestring As String, ByVal rarpath As String, ByVal rarname As String, ByVal rarfilepath As String) As Boolean
        Try

            Dim filedir As String = ""
            ' The archive folder is emptied before the source folders are rebuilt.
            deletedfileindir(rarpath)
            Dim directoryk() As String = sourcedirectorystring.Split("|")
            Dim filek() As String = filestring.Split("|")
            ' Folders and file names are paired by index, so filestring needs at least as many
            ' entries as sourcedirectorystring. A shortfall throws and returns False.
            For i As Byte = 0 To directoryk.Length - 1 Step 1
                Try
                    createdir(directoryk(i))
                    filedir = directoryk(i).Replace("newword\ver3.0", alsanix.MyApp.driverpath)
                    createfile(filedir, filek(i))
                Catch ex As Exception
                    Return False
                End Try
            Next
            createdir(rarpath)


            Return True

        Catch ex As Exception

        End Try

    End Function
    Private Function createraranddir(ByVal rarfilestring As String, ByVal targetdirectiory As String, ByVal rarname As String, ByVal filestring As String, ByVal directiorypath As String) As Boolean
        Try

            Dim rarfilepath As String = ""
            createdir(targetdirectiory)
            Try
                ' File.Copy does not overwrite, so an archive already in the target folder makes
                ' it throw. That is ignored and the existing copy stays.
                IO.File.Copy(alsanix.mykaoshi.tempStuSpecialdir & "\rarfilepath\" & rarname, targetdirectiory & "\" & rarname)

            Catch ex As Exception

            End Try

            Dim dirk() As String = directiorypath.Split("|")


            For i As Byte = 0 To dirk.Length - 1 Step 1
                Try

                    createdir(dirk(i))

                Catch ex As Exception
                    Return False
                End Try
            Next
            Return True

        Catch ex As Exception

        End Try

    End Function
    '创建文件夹,如果好几层
    Private Function createdir(ByVal rootstring As String, ByVal directorystring As String) As Boolean
        Dim r As String = ""
        ' Builds the path one level at a time. Root D:\exam\winpage with "cdrom\disk1" creates
        ' ...\cdrom and then ...\cdrom\disk1. A failed level is skipped and the result is always
        ' True.
        Dim k() As String = directorystring.Split("\")

        r = r & rootstring
        For i As Byte = 0 To k.Length - 1 Step 1
            Try
                r = r & "\" & k(i)
                If Not Directory.Exists(r) Then
                    Directory.CreateDirectory(r)
                End If
            Catch ex As Exception

            End Try
        Next

        Return True
    End Function
    Private Function createfile(ByVal dirstring As String, ByVal filestring As String) As Boolean
        Try

            If createdir(dirstring) = False Then Return False
            Dim windowspath As String = alsanix.MyApp.driverpath & "\winpage"
            ' Keeps the path after driverpath\winpage\, the same cut createdir makes, so the file
            ' is created in the folder just built.
            Dim targetdir As String = windowspath & "\" & Mid(dirstring, windowspath.Length + 2)
            ' File.Create leaves an empty file, replacing any file of the same name.
            Dim fs As FileStream = IO.File.Create(targetdir & "\" & filestring)
            fs.Flush()
            fs.Close()
            fs = Nothing
        Catch ex As Exception
            Return False
        End Try
    End Function
    '生成目录,dirstring的格式是cdrom\盘1\xx
    Private Function createdir(ByVal _directorystring As String) As Boolean
        ' Paths shorter than 10 characters are refused without creating anything.
        If _directorystring.Length < 10 Then Return False
        Dim windowspath As String = alsanix.MyApp.driverpath & "\winpage"

        ' The sub-path is taken by position. For example, windowspath D:\exam\winpage is 15
        ' characters, so D:\exam\winpage\cdrom\disk1 gives Mid from character 17, which is
        ' "cdrom\disk1".
        Dim subdir As String = Mid(_directorystring, windowspath.Length + 2)


        Return createdir(windowspath, subdir)
    End Function
End Class
