' Appends timestamped lines to per-category log files inside a per-exam directory, and reads a
' saved exam-close record. The parameterless constructor fills a table that maps each lintype to a
' file name. The three-argument constructor then derives every path from the dll path and creates
' the exam directory. savelog, the copy and backup routines and isclearlog all work on that
' directory through kaoshilogpath. Errors in logging, copying and reading are swallowed, so
' callers get no failure signal.
Option Compare Text
Imports System.Text
Imports System.IO
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Namespace Global.testxml
Public Class linlog : Inherits fileoperate
    ''' <summary>
    ''' Each value serves as a key into lintypetable, which chooses the target file name.
    ''' </summary>
    Public Enum lintype As Integer  '日志等级
        debug = 1
        rec = 2
        web = 8
        kaoshicab = 4
        file = 16
    End Enum
    Public kaoshilogpath As String
    Public logpath As String
    Protected Friend DaLogpath As String
    Public MyTimeLogpath As String
    Public ErrorLog As String
    Dim lintypetable As Hashtable
    Protected kspath As String
    ''' <summary>
    ''' Only a True assignment acts: it calls clearfiledir on the exam directory with ksprocess.log.
    ''' </summary>
    Public WriteOnly Property isclearlog As Boolean
        Set(ByVal value As Boolean)
            If value Then
                clearfiledir(kaoshilogpath, "ksprocess.log")
            End If
        End Set
    End Property
    Public Shadows Function ToString() As String
        Return kaoshilogpath
    End Function
    ''' <summary>
    ''' Decrypts isokclose.txt and splits it on commas into id, name, optional title and optional
    ''' log path. It returns True only when there are at least three fields and the name equals the
    ''' current student's. The ByRef arguments can be overwritten even when the result is False.
    ''' </summary>
    Public Function checkerrortest(ByRef _ks_id As String, ByRef _student_name As String, Optional ByRef _kstitle As String = "", Optional ByRef _kaoshilogpath As String = "") As Boolean
        Dim infostring As String = ""
        Try
            If IO.File.Exists(alsanix.ExamParams.tempspecialdir & "isokclose.txt") Then
                encryption.DecryptText(alsanix.ExamParams.tempspecialdir & "isokclose.txt", infostring)
                Dim t() As String
                t = Split(infostring, ",")
                If t.Length > 2 Then
                    _ks_id = t(0).ToString
                    _student_name = t(1).ToString
                    If t.Length >= 3 Then
                        _kstitle = t(2)
                    End If
                    If t.Length >= 4 Then
                        _kaoshilogpath = t(3)
                    End If
                    If _student_name = alsanix.ExamParams.student_name Then
                        Return True
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
        End Try

        Return False
    End Function
    Sub New()
        lintypetable = New Hashtable
        lintypetable.Add(lintype.debug, "ksprocess.log")
        lintypetable.Add(lintype.rec, "kaoshi.log")
        lintypetable.Add(lintype.web, "info.log")
        lintypetable.Add(lintype.kaoshicab, "ksprocess.cab")
        lintypetable.Add(lintype.file, "ksmd5.log")

    End Sub
    Sub New(ByVal dllpath As String, ByVal _ks_id As String, ByVal _student_name As String)
        Me.New()
        ' dllpath is joined without a separator, so it needs a trailing backslash for ks to be a
        ' subfolder.
        logpath = dllpath & "ks"
        kspath = logpath & "\kaoshiclient"
        DaLogpath = logpath & "\Dapath.log"
        MyTimeLogpath = logpath & "\MyTime.log"
        ' The appended ToFileTime tick count gives instances created at different moments separate
        ' directories.
        kaoshilogpath = logpath & "\" & _student_name & "_" & _ks_id & "_" & Now.ToFileTime()
        Try
            CreatDir(kaoshilogpath)
        Catch ex As Exception
        End Try
    End Sub

    Sub CopyLogDirtoTarget(ByVal targetlog As String)
        Try
            CreatDir(targetlog)
        Catch ex As Exception

        End Try
        copyfiles(kaoshilogpath, targetlog, "ksprocess.log")
    End Sub
    Private Sub BackupLog()
        Dim cabfilepath As String = ""
        Dim cabfilefullpath As String = ""
        Try
            ' The folder name and the .cab name each call ToFileTime separately, so their numbers
            ' can differ.
            cabfilepath = IO.Path.Combine(kaoshilogpath, "cabfile" & DateTime.Now.ToFileTime())
            cabfilefullpath = IO.Path.Combine(cabfilepath, "cabfile" & DateTime.Now.ToFileTime() & ".cab")
            CreatDir(cabfilepath)
            copyfiles(kaoshilogpath, cabfilepath, "ksprocess.log")
            CabTools.cabfile(cabfilepath, cabfilefullpath)
        Catch ex As Exception

        End Try
    End Sub
    Public Sub savelog(ByVal _string As String, ByVal _type As lintype)
        Try
            Dim bologflag As Boolean = True
            Dim tkstr As String
            tkstr = kaoshilogpath & "\" & CStr(lintypetable(_type))
            ' Opens in append mode with GBK encoding; every call opens and closes the file, so
            ' nothing stays buffered between calls.
            Dim tw As StreamWriter = New StreamWriter(tkstr, True, System.Text.Encoding.GetEncoding("gbk"))
            tw.WriteLine(IIf(bologflag, DateTime.Now.ToString("MM/dd/yyyy HH:mm:ss") + " -- ", "") & _string)
            tw.Flush()
            tw.Close()
        Catch ex As Exception

        End Try
    End Sub
    End Class
End Namespace
