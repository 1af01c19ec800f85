Imports System.Windows.Forms
Namespace WinDeleGate
Partial Public Class WinDG
    ''' <summary>
    ''' Shared delegate slots stay Nothing until some code assigns them, so invoking one earlier
    ''' throws NullReferenceException.
    ''' </summary>
    Public Shared MeInvoke As WinInvoke
    Public Shared BrowserDocumentWrite As DocumentWrite
    Public Shared BrowserDocumentText As DocumentWrite
    Public Shared BrowserDocumentOpenNew As DocumentOpenNew
    Public Shared BrowserInvokeScript As InvokeScript
    Public Shared BrowserGetElementById As GetElementById
End Class
End Namespace
