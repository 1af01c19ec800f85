' Tracks one student file and decides on each poll whether it needs uploading or whether a pending
' upload has finished. The decision uses the file's last write time and the FileAtt dictionary.
Option Compare Text
Imports System.IO

Namespace Global.testxml
Public Class kaoshidetail
    Public Qid As String
    Public HtmlId As String
    Public StuFileName As String
    Public BpFileName As String
    Public FileAtt As New Dictionary(Of String, String)
    Public IsUpdate As Boolean = False
    Public Status As Boolean = False
    Public folder As New List(Of kaoshidetail)
    Public Function FileChange() As Byte
        ' A missing file returns 0. FileAtt must already hold "changetime". It must also hold
        ' "up_time" unless the first branch is taken, because And evaluates both sides.
        If File.Exists(Me.StuFileName) Then
            Dim fi As FileInfo = New FileInfo(Me.StuFileName)
            Dim changedatetime As String = fi.LastWriteTime.ToString("yyy-MM-dd HH:mm:ss")
            Console.WriteLine(String.Format("{0}:{1}-{2}-{3}", Me.StuFileName, changedatetime, Me.FileAtt("changetime"), Me.Status))
            ' Times are compared as strings to the second, so two writes within the same second
            ' look like no change.
            If Me.Status = False And changedatetime <> Me.FileAtt("changetime") Then
                Me.FileAtt("changetime") = changedatetime
                Me.FileAtt("size") = fi.Length
                Me.Status = True
                Return 1 '上传文件
            ElseIf Me.Status = True And changedatetime = Me.FileAtt("up_time") Then
                Me.Status = False
                Me.FileAtt("changetime") = changedatetime
                Me.FileAtt("size") = fi.Length
                Return 2 '设置上传成功信息
            End If
        End If
        Return 0 '文件无变动，跳过
    End Function
End Class
End Namespace
