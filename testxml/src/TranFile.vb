' Uploads one file to a web handler with up to three attempts, reporting each attempt through the
' shared displaymessage delegate and returning the server reply for filetest transfers through
' extendstring.
Option Compare Text
Partial Public Class TranFile
    ''' <summary>
    ''' Must be assigned before UploadFile runs; a Nothing delegate throws on first use, which ends
    ''' in the outer Catch and a False result.
    ''' </summary>
    Public Shared displaymessage As displaymess
    Public Shared Function UploadFile(url As String, filepath As String, outparam As String,
                              TransCode As String, ByRef extendstring As String) As Boolean

        Try
            extendstring = ""
            Dim turl As String = url + "/receivefile.ashx"


            If Not System.IO.File.Exists(filepath) Then
                Throw New Exception("文件错误,请检查")
            End If



            Dim uploader As GdoaWSLin.File.TransFile = New GdoaWSLin.File.TransFile(filepath, outparam, "", 5 * 1024 * 1024)

            ''  取返回字段，进行转换
            Dim trytimes As Integer = 1
            Dim i_max As Integer = 3
            Dim res As String = ""
            ' Exit For keeps trytimes at the successful attempt; after three failures the loop
            ' leaves it at 4, which the check below reads as failure, so the function falls
            ' through to its default False.
            For trytimes = 1 To i_max

                Try
                    res = uploader.transferringSys(TransCode, turl, "umweb")
                    displaymessage(String.Format("上传文件第{0}次成功", trytimes))

                    Exit For
                Catch ex As Exception
                    displaymessage(String.Format("上传文件第{0}次失败，再尝试第{1}", trytimes, trytimes + 1))

                End Try

            Next
            Select Case TransCode
                Case strconst.FileCode.filetest

                    If res <> "" Then
                        extendstring = "<prop>" + res

                    End If


            End Select


            If trytimes <= i_max Then
                Return True
            End If


        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Sub JinduChanged(ByVal sender As Object, ByVal e As Global.GdoaWSLin.File.MW_JinduEventArgs)
        Debug.Print("进度" + CType(e.jindu, String) + "%")
    End Sub
End Class
