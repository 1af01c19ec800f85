' Describes one exam item, its files, its attributes and any child items. FileChange compares a
' file's last-write time with times stored in FileAtt and moves Status between False and True, one
' step per call.
Option Compare Text
Public Class kaoshidetail
    Public Qid As String
    Public HtmlId As String
    Public StuFileName As String
    Public BpFileName As String
    ''' <summary>
    ''' FileAtt must hold "_lastwd" before FileChange runs for an existing file; otherwise Item
    ''' throws KeyNotFoundException.
    ''' </summary>
    Public FileAtt As Dictionary(Of String, String)
    Public IsUpdate As Boolean = False
    Public Status As Boolean = False
    Public folder As List(Of kaoshidetail)
    ''' <summary>
    ''' 0,没有修改，1，开始修改，2，修改完成
    ''' </summary>
    ''' <returns>修改过程</returns>
    Public Function FileChange() As Byte

        If System.IO.File.Exists(StuFileName) Then
            Dim fi As System.IO.FileInfo = New System.IO.FileInfo(StuFileName)
            ' The time is formatted to milliseconds and compared as text with the stored value.
            Dim lastdate = fi.LastWriteTime.ToString("yyyy-MM-dd HH:mm:ss.fff")
            Console.WriteLine($"文件名称：{StuFileName},修改时间（准确到毫秒）:{lastdate},记录中的时间：{FileAtt.Item("_lastwd")},修改状态：{Status}")
            ' The first change seen while idle records the time and size, then reports 1.
            If Status = False And lastdate <> FileAtt.Item("_lastwd") Then
                FileAtt.Item("_lastwd") = lastdate
                FileAtt.Item("Size") = fi.Length
                Status = True
                Return 1
            ElseIf Status = True And (lastdate = FileAtt.Item("_lastwd2")) Then
                Status = False
                FileAtt.Item("_lastwd") = lastdate
                FileAtt.Item("Size") = fi.Length
                Return 2
            End If
        End If
        ' A missing file, or no state change, gives 0.
        Return 0
    End Function

    Public Sub New()
        FileAtt = New Dictionary(Of String, String)
        folder = New List(Of kaoshidetail)
    End Sub
End Class
