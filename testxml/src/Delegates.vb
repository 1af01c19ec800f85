Option Compare Text
' The delegate types that the exam client's files use, each beside the class that names it.
Namespace WinDeleGate
Partial Public Class WinDG
    ''' <summary>Sets the value of the element htmlId on the exam page.</summary>
    Public Delegate Sub WinInvoke(ByVal htmlId As String, ByVal value As String)
    Public Delegate Sub DocumentWrite(ByVal Text As String)
    Public Delegate Sub DocumentOpenNew(ByVal open As Boolean)
    Public Delegate Sub InvokeScript(ByVal cmd As String, ByVal params() As String)
    Public Delegate Function GetElementById(ByVal id As String) As HtmlElement
End Class
End Namespace
Namespace Kaoshi
Partial Public Class kaoshiparamaters
    ''' <summary>Builds the exam page from the question files in tempfolder.</summary>
    Public Delegate Function showxmltohtml(ByVal tempfolder As String, ByVal loadhtml As Boolean) As Boolean
End Class
End Namespace
Partial Public Class kaoshifile
    ''' <summary>Writes any further files into the folder that is packed into the cab.</summary>
    Public Delegate Sub Makeanyfiletocab(ByVal targetpath As String)
End Class
Partial Public Class TranFile
    Public Delegate Sub displaymess(ByVal message As String)
End Class
Namespace examser
    Public Delegate Sub GetFileNewCompletedEventHandler(ByVal sender As Object, ByVal e As GetFileNewCompletedEventArgs)
    Public Delegate Sub checkpowerCompletedEventHandler(ByVal sender As Object, ByVal e As checkpowerCompletedEventArgs)
End Namespace
