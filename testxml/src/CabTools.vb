Imports System.Threading
Imports Beldavia.CabDotNet
''' <summary>
''' One shared wincab instance serves both methods, so every compress and decompress call in the
''' process goes through it.
''' </summary>
Public Class CabTools
    Public Const code As String = "YOUR_WINCAB_CODE"
    Private Shared wincab As New wincab("YOUR_WINCAB_CODE")
    ''' <summary>
    ''' Reports success only when cab_compressor returns 1; any other result or any exception
    ''' becomes False, so the cause of a failure is not passed on.
    ''' </summary>
    Public Shared Function cabfile(ByVal tempfolder As String, ByVal szFile As String) As Boolean
        Thread.Sleep(100)
        Try
            If wincab.cab_compressor(tempfolder, szFile) <> 1 Then
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
        End Try
        Return True
    End Function
    Public Shared Function uncabfile(ByVal szFile As String, ByVal tempfolder As String) As Boolean
        Thread.Sleep(100)
        Try
            ' A failed doFdiTest check returns False before cab_decompressor is ever called.
            If wincab.doFdiTest(szFile) Then
                If wincab.cab_decompressor(szFile, tempfolder) <> 1 Then
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
        End Try

        Return True
    End Function
End Class
