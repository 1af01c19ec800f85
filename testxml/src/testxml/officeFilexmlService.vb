' Records the byte size of each .xml file in a folder into a shared table, and later compares the
' current sizes against it. saveofficexmlsize must run first to fill the table. checkofficexmlsize
' logs and returns False at the first file whose size differs by more than 10 bytes.
Namespace Global.testxml
Public Class officeFilexmlService

    Public Shared Sub saveofficexmlsize(ByVal datpath As String)
        alsanix.ExamParams.xmlofficesize.Clear()
        Dim flist As List(Of String) = dortato.lyyfilesystem.Getdictorytolist(datpath, "*.xml", dortato.lyyfilesystem.getfiletype.onlyfilename)
        For Each _s As String In flist
            Dim finfo As New IO.FileInfo(_s)
            alsanix.ExamParams.xmlofficesize.Add(_s, CInt(finfo.Length))
        Next
    End Sub
    Public Shared Function checkofficexmlsize() As Boolean
        For Each _s1 As KeyValuePair(Of String, Integer) In alsanix.ExamParams.xmlofficesize
            Try
                Dim file1 As New IO.FileInfo(_s1.Key)
                If file1.Exists Then
                    ' Files that no longer exist are skipped, so a deletion alone never fails the
                    ' check.
                    If Math.Abs(file1.Length - _s1.Value) > 10 Then
                        alsanix.myLog.savelog(String.Format("office文件被修改！！文件名：[{0}]", _s1), linlog.lintype.file)
                        Return False
                    End If
                End If
            Catch ex As Exception

            End Try
        Next
        Return True
    End Function

End Class
End Namespace
