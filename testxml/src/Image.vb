' Static helpers for image files, folder trees and regex string slicing. image reads pictures
' through System.Drawing and writes any output as JPEG. fileoperate copies and clears folder trees
' recursively, skipping the file named by HzConfig.lockfile and, through checksizefilter, files
' over a per-extension size limit. The shared checksize flag turns that limit on for the copyfiles
' overloads. Option Compare Text makes each = string comparison here ignore case, including the
' lock-file and filter checks.
Option Compare Text
Imports System.Drawing.Imaging
Public Class image

    ''' <summary>
    ''' Returns True only when the file decodes as an image whose stored format is JPEG. A readable
    ''' PNG gives False without logging, while a missing or undecodable file is logged and also
    ''' gives False.
    ''' </summary>
    Shared Function isJpg(ByVal filesname As String) As Boolean
        Try
            Using img As System.Drawing.Image = System.Drawing.Image.FromFile(filesname)

                If (img.RawFormat.Equals(ImageFormat.Jpeg)) Then
                    Return True
                End If
            End Using

        Catch ex As Exception
            alsanix.myLog.savelog("无效图片文件:" + filesname, linlog.lintype.file)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Decodes any format Bitmap can read and re-encodes it as JPEG, so the Base64 text holds JPEG
    ''' bytes even for a PNG source. Any failure, including a missing file, returns Nothing rather
    ''' than throwing.
    ''' </summary>
    Public Shared Function ImgToBase64String(ByVal Imagefilename As String) As String
        Try
            Dim bmp As New Bitmap(Imagefilename)

            Dim ms As New System.IO.MemoryStream()
            bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
            bmp.Dispose()
            Dim arr(CType(ms.Length, Integer) - 1) As Byte
            ' Save leaves the position at the stream's end; without rewinding, Read would copy
            ' nothing into arr.
            ms.Position = 0
            ms.Read(arr, 0, CType(ms.Length, Integer))
            ms.Close()
            Return Convert.ToBase64String(arr)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Does the reverse of ImgToBase64String: decodes the text, writes the picture to outPath as
    ''' JPEG and returns the Bitmap. Bad Base64, undecodable bytes or an unwritable path all return
    ''' Nothing.
    ''' </summary>
    Private Function Base64StringToImage(ByVal strbase64 As String, ByVal outPath As String) As Bitmap
        Try
            Dim arr As Byte() = Convert.FromBase64String(strbase64)
            ' The stream is left open because a Bitmap built from a stream may read from it for as
            ' long as the Bitmap lives.
            Dim ms As New System.IO.MemoryStream(arr)
            Dim bmp As New System.Drawing.Bitmap(ms)
            bmp.Save(outPath, System.Drawing.Imaging.ImageFormat.Jpeg)
            Return bmp
        Catch ex As Exception
            Return Nothing
        End Try


    End Function
End Class
Public Class fileoperate

    ''' <summary>
    ''' When True, each copyfiles overload stops at the first file checksizefilter rejects; copyfile
    ''' checks size whatever this flag is.
    ''' </summary>
    Public Shared checksize As Boolean = False
    ''' <summary>
    ''' Deletes files depth-first. filter only chooses which subfolders are entered, since GetFiles
    ''' takes every file in each visited folder. Folders are removed only under the default filter,
    ''' so with any other filter the tree stays and only files go. A file that cannot be deleted
    ''' makes the non-recursive Directory.Delete fail, which is logged.
    ''' </summary>
    Protected Sub clearfiledir(ByVal dir As String, Optional ByVal filter As String = "*.*")
        Try
            Dim curdirs As String() = IO.Directory.GetDirectories(dir, filter)
            For Each curdir As String In curdirs
                Try
                    clearfiledir(curdir, filter)



                Catch ex As Exception

                End Try


            Next

            Dim curfiles As String() = IO.Directory.GetFiles(dir)

            For Each curfile In curfiles
                Try
                    IO.File.Delete(curfile)
                Catch ex As Exception
                End Try

            Next
            If filter = "*.*" Then
                IO.Directory.Delete(dir)
            End If

        Catch ex As Exception
            alsanix.myLog.savelog(ex.Message, linlog.lintype.file)
        End Try
    End Sub


    ''' <summary>
    ''' Returns the first fixed drive, in GetDrives order, where folder getfensoftware exists or can
    ''' be created, e.g. "C:\" gives "C:\getfensoftware". driverpath is overwritten for each fixed
    ''' drive tried. With no usable fixed drive the result is an empty string.
    ''' </summary>
    Shared Function gettempdir() As String  '取可用临时文件盘符
        Dim ld As String = ""
        Dim td As String = ""

        For Each drive As IO.DriveInfo In IO.DriveInfo.GetDrives()
            If drive.DriveType = IO.DriveType.Fixed Then
                alsanix.MyApp.driverpath = drive.Name.Trim
                Dim tdir As String = IO.Path.Combine(alsanix.MyApp.driverpath, "getfensoftware")
                Try
                    If Not IO.Directory.Exists(tdir) Then
                        IO.Directory.CreateDirectory(tdir)
                    End If
                    Return tdir
                Catch ex As Exception

                End Try
            ElseIf drive.DriveType = System.IO.DriveType.CDRom Then

                Try

                Catch ex As Exception

                End Try

            End If

        Next

        Return ""

    End Function

    Shared Sub setfileattributesnormal(ByVal dirpath As String)
        setcurdirfilesatt(dirpath)
        setcurdirsatt(dirpath)
    End Sub
    '创建目录
    Public Shared Sub CreatDir(ByVal path As String)
        Dim emArr As String() = Split(path, "\")
        Dim tmpdir As String = emArr(0) + "\"
        For Each ems As String In emArr
            Try
                ' Path.Combine returns its second argument when that is rooted. Tracing "C:\a\b":
                ' "C:" combines back to "C:\", then "C:\a\" and "C:\a\b\" are created if missing;
                ' a failing segment is skipped.
                tmpdir = IO.Path.Combine(tmpdir, ems + "\")

                If Not IO.Directory.Exists(tmpdir) Then
                    IO.Directory.CreateDirectory(tmpdir)
                End If
            Catch ex As Exception

            End Try

        Next
    End Sub
    ''' <summary>
    ''' Copies the top-level files, then for each subfolder creates the target folder, copies its
    ''' files and recurses. _targetpath itself must already exist, and copyfiles never overwrites,
    ''' so an existing target file ends that folder's copying silently.
    ''' </summary>
    Shared Sub copyDirectoriesandfiles(ByVal _filespath As String, ByVal _targetpath As String)

        copyfiles(_filespath, _targetpath)
        Dim curdir As String
        For Each dir As String In System.IO.Directory.GetDirectories(_filespath)
            Dim parent = New System.IO.DirectoryInfo(dir)

            curdir = _targetpath + "\" + parent.Name
            Try
                If Not System.IO.Directory.Exists(curdir) Then
                    System.IO.Directory.CreateDirectory(curdir)
                End If
            Catch ex As Exception

            End Try
            copyfiles(dir, curdir)
            copyDirectoriesandfiles(dir, curdir)
        Next
    End Sub
    ''' <summary>
    ''' SetAttributes replaces the whole attribute set, so marking a file Archive alone clears
    ''' ReadOnly, Hidden and System. A file that refuses is skipped.
    ''' </summary>
    Private Shared Sub setcurdirfilesatt(ByVal dirpath As String)
        For Each curfile As String In System.IO.Directory.GetFiles(dirpath)
            Try
                System.IO.File.SetAttributes(curfile, System.IO.FileAttributes.Archive)
            Catch ex As Exception

            End Try
        Next
    End Sub
    Private Shared Sub setcurdirsatt(ByVal dirpath As String)

        setcurdirfilesatt(dirpath)
        For Each curdir As String In System.IO.Directory.GetDirectories(dirpath)
            setcurdirsatt(curdir)
        Next
    End Sub

    Public Delegate Sub Dcopyfiles(s_sourcepath As String, s_targetpath As String)
    ''' <summary>
    ''' Mirrors the folders under s_sourcepath into s_targetpath. Without a delegate, each folder's
    ''' files are copied with overwrite except the lock file, and the first failing copy throws an
    ''' exception naming it, stopping the whole walk. With a delegate, file copying is left to it.
    ''' </summary>
    Shared Sub copydirectories(ByVal s_sourcepath As String, ByVal s_targetpath As String, Optional ByVal copyfiles As Dcopyfiles = Nothing)
        If Not IO.Directory.Exists(s_targetpath) Then
            IO.Directory.CreateDirectory(s_targetpath)
        End If
        If copyfiles IsNot Nothing Then
            copyfiles(s_sourcepath, s_targetpath)
        Else
            For Each curfile As String In IO.Directory.GetFiles(s_sourcepath)
                Dim fi As New IO.FileInfo(curfile)
                Try
                    If fi.Name = HzConfig.lockfile Then

                    Else
                        fi.CopyTo(s_targetpath + "\" + fi.Name, True)
                    End If
                Catch ex As Exception
                    Throw New Exception(String.Format("拷贝文件{0}失败", fi.Name))

                End Try

            Next
        End If


        For Each dir As String In System.IO.Directory.GetDirectories(s_sourcepath)

            Dim parent = New IO.DirectoryInfo(dir)

            Dim curdir As String = IO.Path.Combine(s_targetpath, parent.Name)
            Try
                If Not IO.Directory.Exists(curdir) Then
                    IO.Directory.CreateDirectory(curdir)
                End If
            Catch ex As Exception

            End Try
            If copyfiles IsNot Nothing Then
                copyfiles(dir, curdir)

            End If

            copydirectories(dir, curdir, copyfiles)

        Next

    End Sub

    ''' <summary>
    ''' True only when the copy happens. The size limit always applies here. An oversized or missing
    ''' source, or an existing target file, gives False, the last by falling out of the Catch to the
    ''' Boolean default.
    ''' </summary>
    Public Shared Function copyfile(ByVal _filepath As String _
      , ByVal _targetpath As String _
      , ByVal _Sourcefilename As String _
      , Optional ByVal _targetfilename As String = Nothing) As Boolean

        Try

            If Not IO.Directory.Exists(_targetpath) Then
                IO.Directory.CreateDirectory(_targetpath)
            End If

            Dim sourcefile As String = IO.Path.Combine(_filepath, _Sourcefilename)
            If Not checksizefilter(sourcefile) Then
                Return False
            End If
            ' For a String, = Nothing is also True for "", so both fall back to the source name.
            If _targetfilename = Nothing Then
                _targetfilename = _Sourcefilename
            End If
            IO.File.Copy(sourcefile, _targetpath + "\" + _targetfilename)
            Return True
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Copies only files directly inside _filespath and never overwrites; the target folder must
    ''' exist. Any error, such as an existing target file, or with checksize on the first oversized
    ''' file, ends the loop and leaves the rest uncopied with no signal to the caller.
    ''' </summary>
    Public Shared Sub copyfiles(ByVal _filespath As String _
      , ByVal _targetpath As String)

        Try
            For Each curfile As String In IO.Directory.GetFiles(_filespath)
                If IO.Path.GetFileName(curfile) = HzConfig.lockfile Then
                    Continue For

                End If
                Dim fi As New IO.FileInfo(curfile)

                If checksize Then

                    If Not checksizefilter(fi.FullName) Then
                        Exit Sub
                    End If
                End If

                IO.File.Copy(fi.FullName, _targetpath + "\" + fi.Name)
            Next


        Catch ex As Exception

        End Try

    End Sub
    Public Shared Sub copyfiles(ByVal _filespath As String _
     , ByVal _targetpath As String _
     , ByVal filter As String)

        Try
            For Each curfile As String In IO.Directory.GetFiles(_filespath, filter)
                If IO.Path.GetFileName(curfile) = HzConfig.lockfile Then
                    Continue For

                End If
                Dim fi As New IO.FileInfo(curfile)

                If checksize Then

                    If Not checksizefilter(fi.FullName) Then
                        Exit Sub
                    End If
                End If

                IO.File.Copy(fi.FullName, _targetpath + "\" + fi.Name)
            Next


        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Limits: .jpg up to 2,097,152 bytes, .png up to 5,242,880, anything else, .jpeg included, up
    ''' to 1,048,576. A file exactly at its limit passes; a 3,000,000-byte .png passes where the
    ''' same .jpg fails. A missing file makes Length throw, giving False.
    ''' </summary>
    Private Shared Function checksizefilter(ByVal _filepath As String) As Boolean
        ''处理的文件大小有控制
        Try

            Dim fi As New IO.FileInfo(_filepath)

            Dim extension As String = fi.Extension.ToLower()

            If extension = ".jpg" Then
                If fi.Length > 1024 * 1024 * 2 Then
                    Return False
                End If
            ElseIf extension = ".png" Then
                If fi.Length > 1024 * 1024 * 5 Then
                    Return False
                End If
            Else

                If fi.Length > 1024 * 1024 Then
                    Return False
                End If
            End If


            Return True
        Catch ex As Exception

        End Try

    End Function
End Class
Public Class RegexTool

    '''<summary>
    ''' 使用正则表达式替换
    ''' </summary>
    Public Shared Function replace(_SourceStr As String, _ToRepalceStr As String, _RepalceStr As String)
        ' _ToRepalceStr is a regex pattern and _RepalceStr may hold $1-style group references, so
        ' literal metacharacters need escaping. With no As clause the return type is Object.
        Return System.Text.RegularExpressions.Regex.Replace(_SourceStr, _ToRepalceStr, _RepalceStr)
    End Function

    '''<summary>
    '''取最后一个斜线前面的字符串
    ''' </summary>
    Public Shared Function takelastxieguang(_str As String) As String

        ' For "a/b/c" this gives "b". With no slash it gives "".
        Return takelaststring(_str, "[^\/]+(?=\/)")
    End Function
    '''<summary>
    '''取第一个斜线前面的字符串
    ''' </summary>
    Public Shared Function takefirstxieguang(_str As String) As String

        ' The pattern is anchored at the start, so "a/b/c" gives "a" but "/a/b" gives "".
        Return takefirststring(_str, "[^\/]+(?=\/)")
    End Function
    Private Shared Function takelaststring(_str As String, patstr As String) As String
        ' RightToLeft scans from the end, so the last match is returned; no match yields an empty
        ' Value.
        Return System.Text.RegularExpressions.Regex.Match(_str, patstr, System.Text.RegularExpressions.RegexOptions.RightToLeft).Value
    End Function
    Private Shared Function takefirststring(_str As String, patstr As String) As String
        Return System.Text.RegularExpressions.Regex.Match(_str, String.Format("^{0}", patstr)).Value
    End Function

    ''' <summary>
    ''' patstring is placed unescaped in a negative lookbehind, so it is read as regex. A string
    ''' ending in patstring matches nothing, since every candidate must end where the lookbehind
    ''' fails.
    ''' </summary>
    Public Shared Function notincludelaststr(_sourcestring As String, patstring As String) As String

        ' For "abc" this gives "abc" and for "ab/" with "/" it gives "".
        Return System.Text.RegularExpressions.Regex.Match(_sourcestring, ".*(?<!" + patstring + ")$").Value
    End Function
End Class
