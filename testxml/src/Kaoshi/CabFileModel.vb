' Keeps rotating backup copies of a source file in a configurable folder, cycling through three
' numbered ".rar" names. Setting CabBackUpFolder also creates that directory, so it should be set
' before backupcab runs.
Imports System.IO

Namespace Kaoshi
Public Class CabFileModel
    Dim FileNo As Integer = 0
    Dim cabbpfolder As String
    Public ReadOnly Property CabBackFile As String
        Get
            Return IO.Path.Combine(cabbpfolder, FileNo & ".rar")
        End Get
    End Property

    Sub backupcab(ByVal sourcefile As String)
        CabBackNextFileNo()
        File.Copy(sourcefile, CabBackFile, True)
        alsanix.myLog.savelog("原始考试文件目录为:" & CabBackFile, linlog.lintype.debug)
    End Sub

    Public Property CabBackUpFolder As String
        Get
            Return cabbpfolder
        End Get
        Set(ByVal value As String)
            cabbpfolder = value
            fileoperate.CreatDir(value)
        End Set
    End Property

    Private Sub CabBackNextFileNo()
        ' FileNo goes 0, 1, 2, 3, 1, …, so backups fill 1.rar, 2.rar and 3.rar, then overwrite
        ' 1.rar.
        FileNo = FileNo Mod 3 + 1
    End Sub

End Class
End Namespace
