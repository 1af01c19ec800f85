' Routes exam-process messages into the debug log file under a settable directory and discards any
' exception raised while writing.
Namespace Global.testxml
Public Class kaoshiLinlog : Inherits linlog
    Sub New()
    End Sub
    Public Sub ini(ByVal path As String)
        kaoshilogpath = path
    End Sub
    Public Sub writelog(ByVal _string As String)
        Try
            savelog(_string, lintype.debug)
        Catch ex As Exception
        End Try
    End Sub
    Public Sub writelog(ByVal _string As String, ByVal _stringarray As String())
        Try
            ' String.Format fills the {0}, {1}… placeholders from the array entries in order.
            savelog(String.Format(_string, _stringarray), lintype.debug)
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace
