Option Compare Text
Namespace Global.GdoaWSLin.GdoaModel
    ''' <summary>
    ''' The candidate's parameter string handed in with the exam (OutParam): fields joined by "|",
    ''' the first of them the user id. A string without "|" is the user id itself.
    ''' </summary>
    Public Class M_ComTestUspa
        Public userid As String
        Public Sub New(ByVal uspa As String)
            userid = Split(uspa, "|")(0)
        End Sub
    End Class
End Namespace
