' Loads runtime settings from the "set" file under MyApp.str_dlldir into public fields through
' encryption.GetINI. Each read has its own Try, so a bad entry falls back to its own default and
' the remaining reads still run. Option Compare Text makes the string comparisons below
' case-insensitive, so "WW" also sets geturl.
Option Compare Text
Imports System.IO
Namespace Global.testxml
Public Class AppModel
    Public str_dlldir As String
    Public str_dlllocation As String
    Public zhtest As Byte = 0
    Public imagetype As Byte = 0
    Public answerpara As Byte = 0
    Public isdebug As Boolean = False
    Public xz_dacourseid As String
    Public geturl As Boolean = False
    Public _displayerr As Integer
    Public driverpath As String = "D:\test\geckodriver.exe"
    Public Sub getsysparampter()
        Dim strSZFileDirectoryPath As String
        strSZFileDirectoryPath = Path.Combine(MyApp.str_dlldir, "set")
        Try
            ' Any exception here, such as a value that does not fit a Byte, resets both fields to
            ' 0, even if the first read succeeded.
            zhtest = encryption.GetINI("FW", "zhtest", "", strSZFileDirectoryPath)
            answerpara = encryption.GetINI("FW", "answerpara", "", strSZFileDirectoryPath)
        Catch ex As Exception
            zhtest = 0
            answerpara = 0
        End Try
        Try
            imagetype = encryption.GetINI("FW", "imagetype", "", strSZFileDirectoryPath)
        Catch ex As Exception
            imagetype = 2
        End Try
        Try
            ' Debug mode is on only when the powerAreaTestMode entry equals 255. A failure leaves
            ' isdebug at its prior value, which is False unless it was set elsewhere.
            isdebug = CType(IIf(encryption.GetINI("powerArea", "powerAreaTestMode", "", strSZFileDirectoryPath).ToString = 255, True, False), Boolean)
        Catch ex As Exception
        End Try
        Try
            xz_dacourseid = encryption.GetINI("FW", "xz_dacourseid", "", strSZFileDirectoryPath)
        Catch ex As Exception
            xz_dacourseid = ""
        End Try
        Try
            xz_dacourseid = encryption.GetINI("FW", "xz_dacourseid", "", strSZFileDirectoryPath)
        Catch ex As Exception
            xz_dacourseid = ""
        End Try
        Try
            geturl = CType(IIf(encryption.GetINI("powerArea", "shote", "", strSZFileDirectoryPath) = "ww", True, False), Boolean)
        Catch ex As Exception
            geturl = False
        End Try
        Try
            ' Convert.ToByte limits this to the range 0 to 255. For example, "300" overflows and
            ' the catch stores 0.
            _displayerr = Convert.ToByte(encryption.GetINI("FW", "displayerr", "", strSZFileDirectoryPath))
        Catch ex As Exception
            _displayerr = 0
        End Try


    End Sub

End Class
End Namespace
