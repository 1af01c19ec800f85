Imports dortato
Imports System.IO
''' <summary>
''' Records the byte size of each .xml file in a folder into the shared mykaoshi.xmlofficesize
''' table, then compares current sizes against it. Run saveofficexmlsize before checkofficexmlsize,
''' or the check has nothing to compare and passes.
''' </summary>
Public Class officeFilexmlService
    Public Shared Sub saveofficexmlsize(ByVal datpath As String)
        ' Clearing first makes each save replace earlier sizes instead of merging with them.
        mykaoshi.xmlofficesize.Clear()
        Dim _xmlofficelist As List(Of String) = lyyfilesystem.Getdictorytolist(datpath, "*.xml", lyyfilesystem.getfiletype.onlyfilename)
        For Each _filename As String In _xmlofficelist
            Dim _fi As New FileInfo(_filename)
            Call mykaoshi.xmlofficesize.Add(_filename, _fi.Length)
        Next
    End Sub
    ''' <summary>
    ''' Missing files are skipped. A size change of up to 10 bytes passes: recorded 2048, current
    ''' 2055 passes, 2060 fails.
    ''' </summary>
    Public Shared Function checkofficexmlsize() As Boolean
        For Each _pair As KeyValuePair(Of String, Integer) In mykaoshi.xmlofficesize
            ' Any exception while reading a file is swallowed, so that file counts as passing.
            Try
                Dim _fi As New FileInfo(_pair.Key)
                If _fi.Exists Then
                    If Math.Abs(_fi.Length - _pair.Value) > 10 Then
                        myLog.savelog(String.Format("{0}校验不通过", _pair), linlog.lintype.file)
                        ' Stops at the first failing file, so only that file is logged.
                        Return False
                    End If
                End If
            Catch ex As Exception
               
            End Try
           
        Next
        ' Also reached when the table is empty.
        Return True
    End Function
End Class
