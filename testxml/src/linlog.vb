' Appends timestamped lines to per-session log files and reads a decrypted student record. The
' linlog constructor builds the session directory as log\student\ks_id\filetime under the given
' path and creates it. It also maps each lintype to a file name that savelog appends to.
' kaoshiLinlog routes every write to the debug file. kaoshilogpath must be set, by the constructor
' or ini, before any write.
Option Compare Text

Imports System.IO

Public Class kaoshiLinlog
    Inherits linlog

    ''' <summary>
    ''' Only redirects later writes; the directory is not created here, so writes to a missing one
    ''' fail silently inside savelog.
    ''' </summary>
    Public Sub ini(ByVal path As String)


        kaoshilogpath = path

    End Sub


    Public Sub writelog(ByVal _string As String)

        Try
            MyBase.savelog(_string, linlog.lintype.debug)
        Catch ex As Exception

        End Try
    End Sub
    Public Sub writelog(ByVal _string As String, ByVal _stringarray As String())
        Try

            ' The array's elements fill the placeholders in order, so "step {0} of {1}" with
            ' {"2","5"} gives "step 2 of 5"; a placeholder beyond the array raises
            ' FormatException, which is swallowed and nothing is written.
            MyBase.savelog(String.Format(_string, _stringarray), linlog.lintype.debug)
        Catch ex As Exception

        End Try

    End Sub
    
End Class
Public Class linlog
    Inherits fileoperate
    Public kaoshilogpath As String
    Public logpath As String
    Protected Friend DaLogpath As String
    Public MyTimeLogpath As String
    Public ErrorLog As String
    ''' <summary>
    ''' These values serve only as keys into lintypetable, each naming one file.
    ''' </summary>
    Public Enum lintype
        debug = 1
        rec = 2
        web = 8
        kaoshicab = 4
        file = 16
        
    End Enum
    Private lintypetable As Hashtable
    WriteOnly Property isclearlog() As Boolean
        Set(ByVal value As Boolean)
            ' Setting False does nothing; True applies the "*.log" pattern to the current session
            ' directory.
            If value = True Then
                Me.clearfiledir(kaoshilogpath, "*.log")

            End If
        End Set

    End Property
    Public Function ToString() As String
        Return kaoshilogpath
    End Function

    Protected kspath As String
    ''' <summary>
    ''' The decrypted record holds fields separated by "|": id, name, title and log path, in that
    ''' order. The ByRef outputs are filled whenever at least three fields exist, even if the result
    ''' is False.
    ''' </summary>
    Public Function checkerrortest(ByRef _ks_id As String, ByRef _student_name As String, Optional ByRef _kstitle As String = "", Optional ByRef _kaoshilogpath As String = "") As Boolean

        Dim temp As String = ""
        Try
            ' No record file means the result is False and the ByRef outputs keep their values.
            If File.Exists(mykaoshi.tempspecialdir & "\" & mypsw) Then
                encryption.DecryptText(mykaoshi.tempspecialdir & "\" & mypsw, temp)
                Dim _array() As String = Split(temp, "|")

                ' For "7|Li|Math", _ks_id becomes 7, _student_name Li and _kstitle Math, while
                ' _kaoshilogpath is left unchanged.
                If _array.Length > 2 Then
                    
                    _ks_id = _array(0)
                    _student_name = _array(1)


                    If _array.Length >= 3 Then
                        _kstitle = _array(2)
                    End If
                    If _array.Length >= 4 Then
                        _kaoshilogpath = _array(3)
                    End If
                    ' Option Compare Text makes this name match case-insensitive.
                    If _student_name = mykaoshi.student_name Then
                        Return True
                    End If

                Else
                End If

            Else
            End If
        Catch ex As Exception

        End Try
        Return False
End Function

   
    Public Sub New()
        lintypetable = New Hashtable
        lintypetable.Add(lintype.debug, "debug.log")
        lintypetable.Add(lintype.rec, "rec.log")
        lintypetable.Add(lintype.web, "web.log")
        lintypetable.Add(lintype.kaoshicab, "kaoshicab.log")
        lintypetable.Add(lintype.file, "filelist.log")
    End Sub
    Public Sub New(ByVal dllpath As String, ByVal _ks_id As String, ByVal _student_name As String)
        Me.New()
        logpath = dllpath & "\log"
        kspath = logpath & "\" & kaoshilogpath
        DaLogpath = mykaoshi.tempspecialdir & "\stake.temp"
        MyTimeLogpath = mykaoshi.tempspecialdir & "\takebreak.temp"
        ' ToFileTime gives each new object its own subdirectory.
        kaoshilogpath = logpath & "\" & _student_name & "\" & _ks_id & "\" & Now.ToFileTime
        Try
            CreatDir(kaoshilogpath)
        Catch ex As Exception

        End Try

    End Sub
    Public Sub CopyLogDirtoTarget(ByVal targetlog As String)
        Try
            CreatDir(targetlog)
        Catch ex As Exception

        End Try
        ' Unlike the directory creation above, a failure here is not caught and reaches the
        ' caller.
        Call copyfiles(kaoshilogpath, targetlog, "*.log")

    End Sub
    Private Sub BackupLog()
      
        Dim _tempdir As String = ""
        Dim _temp As String = ""
        Try
            ' The backup folder lies inside the session directory being copied.
            _tempdir = IO.Path.Combine(kaoshilogpath, "kaoshilog" & DateTime.Now.ToFileTime)
            _temp = IO.Path.Combine(_tempdir, "kaoshilog" & DateTime.Now.ToFileTime & ".rar")

            CreatDir(_tempdir)
            Call copyfiles(kaoshilogpath, _tempdir, "*.log")
            CabTools.cabfile(_tempdir, _temp)
        Catch ex As Exception

        End Try

    End Sub
    
   
    
    Public Sub savelog(ByVal _string As String, ByVal _type As lintype)

        Try
            Dim _bool As Boolean = True
            ' A value with no entry, such as a combination like 3, yields Nothing, so the path
            ' names the directory itself and the open fails quietly.
            Dim _logstr As String = lintypetable(_type)
            Dim _fullfilename As String = kaoshilogpath & "\" & _logstr
            ' Opened in append mode with GB2312 encoding and closed on each call, so lines persist
            ' immediately.
            Dim sw As New StreamWriter(_fullfilename, True, Text.Encoding.GetEncoding("GB2312"))
            sw.WriteLine(IIf(_bool, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " ", "") & _string)
            sw.Flush()
            sw.Close()
        Catch ex As Exception
           
        End Try
    End Sub
End Class
'日志文件的包装类
