Option Compare Text
''' <summary>
''' The Office programs a candidate works in during the exam.
''' </summary>
Public Class officeaplication
    Private Shared ReadOnly officeprocess() As String = {"WINWORD", "EXCEL", "POWERPNT", "MSACCESS"}
    ''' <summary>
    ''' Ends every running Office program. A process that has already gone or cannot be ended is
    ''' skipped.
    ''' </summary>
    Public Shared Sub closeproccess()
        For Each name As String In officeprocess
            For Each proc As Process In Process.GetProcessesByName(name)
                Try
                    proc.Kill()
                    proc.WaitForExit(5000)
                Catch ex As Exception
                End Try
            Next
        Next
    End Sub
End Class
