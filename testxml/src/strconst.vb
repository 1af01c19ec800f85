Option Compare Text
''' <summary>String codes the exam client sends with its uploads.</summary>
Public Class strconst
    Public Class FileCode
        ''' <summary>
        ''' The TransCode of the answer upload (appcom.upload_file): TranFile.UploadFile hands
        ''' the server's reply back to the caller for it.
        ''' </summary>
        Public Const filetest As String = upload_file
    End Class
End Class
