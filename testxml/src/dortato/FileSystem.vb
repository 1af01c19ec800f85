' Provides file and folder helpers, space-separated and Han-character string helpers, and a
' wrapper over the Windows INI profile functions. The folder routines build on each other:
' Getdictorytolist calls Getfiletolist for each folder it visits, and cleardir and deletedir strip
' files with the one-argument deletedfilefromdir before they remove folders. Most file routines
' catch and discard exceptions, so a failure shows only as nothing happening or, for createdir and
' comparefile, as a False result. The members are Shared and keep no state between calls.
Option Explicit On

Imports System.Text

Namespace Global.dortato
Public Class lyyfilesystem
    ''' <summary>
    ''' 复制文件
    ''' </summary>
    ''' <param name="force">只有覆盖文件才设置此参数为true</param>
    ''' <remarks></remarks>
    Public Shared Sub copyfiletofile(ByVal sourcefiledirpath As String, ByVal sourcefilename As String, ByVal targetfilename As String, Optional force As Boolean = False)

        ' Both the source name and the target name are resolved inside sourcefiledirpath, so the
        ' copy stays within one folder. A missing source, or an existing target when force is
        ' False, leaves everything unchanged, and any IO error is swallowed.
        Try
            If IO.File.Exists(IO.Path.Combine(sourcefiledirpath, sourcefilename)) = False Then
                Exit Sub
            End If
            If IO.File.Exists(IO.Path.Combine(sourcefiledirpath, targetfilename)) = True Then
                If force = False Then
                    Exit Sub
                End If
            End If
            IO.File.Copy(IO.Path.Combine(sourcefiledirpath, sourcefilename), IO.Path.Combine(sourcefiledirpath, targetfilename), True)

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' 获取目录及子目录
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <param name="filetype"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Getdictorytolist(ByVal sourcefiledirpath As String, ByVal filename As String, ByVal filetype As getfiletype) As List(Of String)

        ' The files of this folder come first, then each subfolder's results in depth-first order,
        ' all as full paths built from sourcefiledirpath. A missing folder throws out of the whole
        ' call.
        Dim a = New List(Of String)
        a.AddRange(lyyfilesystem.Getfiletolist(sourcefiledirpath, filename, filetype))
        For Each subdir In System.IO.Directory.GetDirectories(sourcefiledirpath)
            a.AddRange(lyyfilesystem.Getdictorytolist(subdir, filename, filetype))
        Next
        Return a
    End Function
    ''' <summary>
    ''' 获取文件
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <param name="filetype"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Getfiletolist(ByVal sourcefiledirpath As String, ByVal filename As String, ByVal filetype As getfiletype) As List(Of String)

        Dim a = New List(Of String)
        ' Turns filename into a search pattern. With "log", lilethis gives "*log*", alloffile
        ' gives "log.*", onlyfileextend gives "*.log", and onlyfilename leaves "log" as it is. The
        ' values are compared exactly, so a combined value matches no case and filename is used
        ' unchanged.
        Select Case filetype
            Case getfiletype.lilethis
                '如果是文件名
                filename = "*" & filename & "*"
            Case getfiletype.alloffile
                '如果是文件名
                filename = filename & ".*"
            Case getfiletype.onlyfilename
                filename = filename
            Case getfiletype.onlyfileextend
                filename = "*." & filename
        End Select
        For Each itemfilename In System.IO.Directory.GetFiles(sourcefiledirpath, filename)
            a.Add(itemfilename)
        Next
        Return a
    End Function


    Public Enum getfiletype
        alloffile = 1
        lilethis = 2
        onlyfilename = 4
        onlyfileextend = 8

    End Enum
    ''' <summary>
    ''' 清空目录和下级目录下的文件
    ''' </summary>
    ''' <param name="folder"></param>
    ''' <remarks></remarks>
    Public Shared Sub cleardir(ByVal folder As String)
        Try
            ' Only subfolders are removed; files lying directly in folder, and folder itself, are
            ' kept. An error while listing stops the rest without notice.
            For Each subdir In System.IO.Directory.GetDirectories(folder)
                deletedfilefromdir(subdir)
                deletedir(subdir)
                Try
                    ' deletedir normally has removed subdir already; this non-recursive delete only
                    ' succeeds on an empty folder, and its failure is ignored.
                    System.IO.Directory.Delete(subdir, False)
                Catch eeee As Exception

                End Try
            Next
        Catch ee As Exception

        End Try
    End Sub
    ''' <summary>
    '''由一个目录地址创建多级目录？？？
    ''' </summary>
    ''' <param name="directorystring"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function createdir(ByVal directorystring As String) As Boolean

        Dim t As String = ""
        ' Builds the path one segment at a time: "C:\a\b" gives "C:", then "C:\a", then "C:\a\b",
        ' and each level that is missing is created.
        Dim x = directorystring.Split("\")
        Dim b As Byte
        For b = 0 To x.Length - 1
            Try
                If t = "" Then '避免第一次叠加' 

                    t = x(b)
                Else
                    t = t & "\" & x(b)
                End If
                '如果不存在此目录（需要创建进）
                If System.IO.Directory.Exists(t) = False Then
                    System.IO.Directory.CreateDirectory(t)
                End If
            Catch ee As Exception
                ' The first level that cannot be checked or created ends the call with False, and
                ' the levels created before it remain.
                Return False


            End Try
        Next
        Return True

    End Function
    ''' <summary>
    '''   从目录中删除文件
    ''' </summary>
    ''' <param name="_dir_info">文件目录，彻底删除特定文件   在windows中无法直接删除的文件   </param>
    ''' <remarks></remarks>
    Public Shared Sub deletedfilefromdir(ByVal _dir_info As String, ByVal fileext As String)
        ' files located in the folder are being deleted  
        Try


            ' fileext is a GetFiles search pattern such as "*.tmp". Matching files here and in
            ' every subfolder are deleted while the folders stay, and a file that fails to delete
            ' is skipped without stopping the others.
            For Each filepath As String In IO.Directory.GetFiles(_dir_info, fileext)

                Try
                    IO.File.Delete(filepath)
                Catch eee As Exception

                End Try
            Next
            ' repeat the folder deletion of the sub folder structure   
            For Each subdir In System.IO.Directory.GetDirectories(_dir_info)
                deletedfilefromdir(subdir, fileext)

            Next
        Catch ee As Exception

        End Try
    End Sub

    Public Shared Sub deletedfilefromdir(ByVal _dir_info As String)
        ' files located in the folder are being deleted  
        Try
            For Each filepath As String In IO.Directory.GetFiles(_dir_info)
                Try
                    Dim finfo = New IO.FileInfo(filepath)

                    ' 去掉只读属性  
                    If (finfo.Attributes.ToString().IndexOf("ReadOnly") <> -1) Then
                        finfo.Attributes = IO.FileAttributes.Normal
                    End If
                    finfo.Delete()
                Catch eee As Exception

                End Try
            Next
        Catch ee As Exception

        End Try
    End Sub

    Public Enum filecomparetype
        size = 0
        datetime = 1

    End Enum
    ''' <summary>
    ''' 比较2个文件是大于
    ''' </summary>
    ''' <param name="Sourcefile"></param>
    ''' <param name="targetfile"></param>
    ''' <param name="_comparetype"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function comparefile(ByVal Sourcefile As String, ByVal targetfile As String, ByVal _comparetype As filecomparetype) As Boolean

        Try
            Dim a = New IO.FileInfo(Sourcefile)
            Dim b = New IO.FileInfo(targetfile)
            ' With size, the result is True only when Sourcefile is strictly longer. With
            ' datetime, it is True only when Sourcefile was last written earlier than targetfile.
            ' Equal values, another compare type or any exception give False.
            If _comparetype = filecomparetype.size Then

                If a.Length > b.Length Then
                    Return True
                End If
            ElseIf _comparetype = filecomparetype.datetime Then
                If Date.Compare(a.LastWriteTime, b.LastWriteTime) < 0 Then
                    Return True
                End If
            End If
        Catch ee As Exception

        End Try

        Return False
    End Function
    ''' <summary>
    ''' 删除目录和文件
    ''' </summary>
    ''' <param name="folder"></param>
    ''' <remarks></remarks>
    Public Shared Sub deletedir(ByVal folder As String)
        Try
            ' Files in folder and each subfolder first go through deletedfilefromdir, which
            ' clears ReadOnly, because a recursive Directory.Delete fails on read-only files.
            For Each subdir In System.IO.Directory.GetDirectories(folder)
                ' The recursion is depth-first, so the deepest folders are emptied and removed
                ' before their parents.
                deletedfilefromdir(subdir)
                deletedir(subdir)
            Next
            deletedfilefromdir(folder)

            ' An error at any point ends the call without notice and can leave folder partly
            ' deleted.
            System.IO.Directory.Delete(folder, True)

        Catch ee As Exception

        End Try

    End Sub

    ''' <summary>
    ''' 复制目录
    ''' </summary>
    ''' <param name="direcSource">源目录</param>
    ''' <param name="direcTarget">目标目录</param>
    ''' <param name="depth">这个参数不用设置！用来记录递归深度</param>
    ''' <remarks></remarks>
    Public Shared Sub CopyFolder(ByVal direcSource As String, ByVal direcTarget As String, Optional ByVal depth As Short = 0)
        ' Every level, the top-level call (depth 0) included, creates its target folder and copies
        ' its own files: s\f goes to t\f and s\x\f to t\x\f.
        If depth >= 0 Then
            ' The target is created before the source is checked, so a missing source still leaves
            ' an empty target folder.
            If Not IO.Directory.Exists(direcTarget) Then
                IO.Directory.CreateDirectory(direcTarget)
            End If
        End If
        ' 如果源文件夹都不存在，那复制就免谈了
        If IO.Directory.Exists(direcSource) Then
            Dim dir As IO.DirectoryInfo = New IO.DirectoryInfo(direcSource)
            ' 复制文件（子文件夹不复制）
            If depth >= 0 Then
                For Each file As IO.FileInfo In dir.GetFiles
                    ' A file of the same name in the target is overwritten.
                    file.CopyTo(IO.Path.Combine(direcTarget, file.Name), True)
                Next
            End If
            ' 递归调用自己，复制子文件夹
            For Each subDir As IO.DirectoryInfo In dir.GetDirectories
                ' With a negative depth, that level creates nothing and copies no files but still
                ' recurses. Its subfolders get depth + 1, so -1 gives 0 to the first subfolders,
                ' which copy normally.
                CopyFolder(IO.Path.Combine(direcSource, subDir.Name), IO.Path.Combine(direcTarget, subDir.Name), depth + 1)
            Next
        End If
    End Sub
End Class
End Namespace

Namespace Global.dortato
Public Class lyystring
    ''' <summary>
    ''' 将一个List(Of int32)型转换为一个字符串,使用尺码表针
    ''' @
    ''' ABCD
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function dalisttoNochar(ByVal s As List(Of Int32), ByVal studa As String) As String
        ' The first number maps through Chr(64 + n), so 1 gives "A", and later numbers map through
        ' Chr(55 + n), so 11 gives "B"; {1, 11} yields "AB".
        Dim a As String = ""
        For Each number In s
            If a <> "" Then
                a += "" & Chr(55 + number)

            Else
                a = Chr(64 + number)
            End If
            ' After each number, the whole string built so far is compared with studa. On a match
            ' it steps along "@", "A", "BC", "D" and back to "@": {1} with studa "A" returns "BC",
            ' and any later numbers are appended to that replacement.
            If a = studa Then
                If studa = "@" Then
                    a = "A"
                ElseIf studa = "A" Then
                    a = "BC"
                ElseIf studa = "BC" Then
                    a = "D"
                ElseIf studa = "D" Then
                    a = "@"
                End If
            End If
        Next
        Return a
    End Function
    ''' <summary>
    ''' 将一个List(Of int32)型转换为一个字符串
    ''' </summary>
    ''' <param name="s"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function dalisttochar(ByVal s As List(Of Int32)) As String
        ' Uses the same mapping as dalisttoNochar without the substitution: {3, 12} gives "C",
        ' then Chr(67), so "CC". An empty list returns "".
        Dim a As String = ""
        For Each number In s
            If a <> "" Then
                a += "" & Chr(55 + number)

            Else
                a = Chr(64 + number)
            End If
        Next
        Return a
    End Function
    ''' <summary>
    ''' 获取空白字符串 0 为标准null 
    ''' </summary>
    ''' <param name="_string">初次输入的字符串</param>
    ''' <param name="defaultstring">默认字符串</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getemptystring(ByVal _string As String, Optional ByVal defaultstring As String = "0") As String
        ' In Visual Basic, comparing with "" is also True for Nothing, so both a null input and an
        ' empty input return defaultstring.
        If _string = "" Then
            Return defaultstring
        Else
            Return _string
        End If
    End Function
    ''' <summary>
    ''' 返回一个字符串的第一个单词（不再考虑存在其它字符？？？）
    ''' </summary>
    ''' <param name="_string"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getfirstword(ByVal _string As String) As String
        Dim t As String = ""
        ' Leading spaces are skipped, and collection stops at the first space after a word, so "
        ' ab cd" returns "ab". Only the space character separates words; tabs do not.
        For Each os In _string
            If os = " "c Then
                If t <> "" Then
                    Exit For
                End If
            Else
                t += os
            End If
        Next
        Return t
    End Function

    ''' <summary>
    '''  将一个字符串用空格分隔开，成为一个数组
    ''' </summary>
    ''' <param name="_string"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getwords(ByVal _string As String) As String()
        Dim t As String = ""
        Dim alist As List(Of String) = New List(Of String)
        ' A run of spaces acts as one separator, and leading or trailing spaces add no empty
        ' entries: " a  b " gives {"a", "b"}.
        For Each os In _string
            If os = " "c Then
                If t <> "" Then
                    alist.Add(t)
                    t = ""
                End If
            Else
                t += os
            End If
        Next
        If t <> "" Then
            alist.Add(t)
        End If
        Return alist.ToArray
    End Function

    ''' <summary>
    ''' 从String中提取汉字
    ''' </summary>
    ''' <param name="_string">String</param>
    ''' <returns>所有汉字</returns>
    ''' <remarks>[4E00-9FA5]汉字的unicode区间</remarks>
    Public Shared Function GetHanZiFromString(ByVal _string As String) As String
        Dim strResult As String = ""
        Dim regexHan As New Text.RegularExpressions.Regex("^[\u4e00-\u9fa5]+$")
        For i As Integer = 0 To _string.Length - 1
            ' Each character is tested on its own against the anchored pattern, so the result
            ' keeps, in their order, only the characters from U+4E00 to U+9FA5.
            If regexHan.IsMatch(_string(i).ToString()) Then
                strResult += _string(i).ToString()
            End If
        Next
        Return strResult
    End Function
    ''' <summary>
    ''' 从String中汉字的数量
    ''' </summary>
    ''' <param name="_string">String</param>
    ''' <returns>汉字的数量</returns>
    ''' <remarks>[4E00-9FA5]汉字的unicode区间</remarks>
    Public Shared Function GetHanNumFromString(ByVal _string As String) As Integer
        Dim count As Integer = 0
        Dim regexHan As New Text.RegularExpressions.Regex("^[\u4e00-\u9fa5]+$")
        For i As Integer = 0 To _string.Length - 1
            If regexHan.IsMatch(_string(i).ToString()) Then
                count += 1
            End If
        Next
        Return count
    End Function
    ''' <summary>
    ''' 判断是否全部为汉字(1个汉字用 如果带标点符号就不全是汉字，包括"句号")
    ''' </summary>
    ''' <param name="_string"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function isHanZi(ByVal _string As String) As Boolean
        Dim regexHan As New Text.RegularExpressions.Regex("^[\u4e00-\u9fa5]+$")
        ' The whole string must be one or more characters in the range, so "" and any punctuation,
        ' digit or Latin letter give False.
        If regexHan.IsMatch(_string) Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
End Namespace


Namespace Global.dortato
''' <summary>
'''  使用WINDOWS API函数进行操作的方式 
'''  只能用于字符串（无论是数字还是汉字）格式
''' </summary>
''' <remarks></remarks>
Public Class lyyini

    ''' <summary>
    ''' The ANSI entry points are used, so strings are converted to and from the system code page.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="Section"></param>
    ''' <param name="AppName"></param>
    ''' <param name="lpDefault"></param>
    ''' <param name="FileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetINI(ByVal Section As String, ByVal AppName As String, ByVal lpDefault As String, ByVal FileName As String) As String
        Dim lpReturnedString As String
        ' LSet pads the unset string to 256 spaces, which gives the API a buffer to fill. The
        ' value comes back null-terminated, so at most 255 characters of it can be returned.
        lpReturnedString = LSet(lpReturnedString, 256)
        GetPrivateProfileString(Section, AppName, lpDefault, lpReturnedString, Len(lpReturnedString), FileName)
        ' Everything from the first Chr(0) on is cut away, leaving only the value the API wrote.
        GetINI = Left(lpReturnedString, InStr(lpReturnedString, Chr(0)) - 1)
    End Function

    Public Shared Function WriteINI(ByVal Section As String, ByVal AppName As String, ByVal lpDefault As String, ByVal FileName As String) As Long
        ' The third argument is the value stored under Section and AppName in FileName, and the
        ' API's result, nonzero on success, is returned.
        WriteINI = WritePrivateProfileString(Section, AppName, lpDefault, FileName)
    End Function
End Class
End Namespace
