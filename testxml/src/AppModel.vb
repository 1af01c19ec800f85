' Holds application-wide settings as public fields with built-in defaults; getsysparampter
' overwrites some of them from the INI file under alsanix.MyApp.str_dlldir, so fields read before
' that call still hold their defaults.
Option Compare Text
Public Class AppModel

    Public Sub New()

    End Sub
    Public str_dlldir As String
    Public str_dlllocation As String

    Public zhtest As Byte = 0
    Public imagetype As Byte = 0
    Public answerpara As Byte = 0
    Public isdebug As Boolean = False
    Public xz_dacourseid As String
    Public geturl As Boolean = False
    Public _displayerr As Integer
    Public driverpath As String = "F:\driver_2\del-2\lenovo\"

    ''' <summary>
    ''' Reads settings from sysparampter.ini in alsanix.MyApp.str_dlldir. Each Try keeps a bad value
    ''' from affecting the settings read after it.
    ''' </summary>
    Sub getsysparampter()
        Dim strpath As String = IO.Path.Combine(alsanix.MyApp.str_dlldir, "sysparampter.ini")
        Try
            zhtest = encryption.GetINI("param", "zhtest", "", strpath)
            ' zhtest and answerpara share one Try, so a bad answerpara also resets an already-read
            ' zhtest to 0.
            answerpara = encryption.GetINI("param", "answerpara", "", strpath)
        Catch ex As Exception
            zhtest = 0
            answerpara = 0
        End Try
        Try
            imagetype = encryption.GetINI("param", "imagetype", "", strpath)
        Catch ex As Exception
            ' On failure imagetype becomes 2 rather than its field default of 0.
            imagetype = 2
        End Try
        Try
            ' isdebug is True only when the value equals 255; on failure it keeps whatever it held
            ' before.
            isdebug = IIf(encryption.GetINI("debug", "isdebug", "", strpath) = 255, True, False)
        Catch ex As Exception
        End Try

        Try
            xz_dacourseid = encryption.GetINI("param", "xz_dacourseid", "", strpath)
        Catch ex As Exception
            xz_dacourseid = ""
        End Try
        Try
            xz_dacourseid = encryption.GetINI("param", "xz_dacourseid", "", strpath)
        Catch ex As Exception
            xz_dacourseid = ""
        End Try
        Try
            ' Option Compare Text makes this comparison case-insensitive, so "true" or "TRUE" also
            ' enable geturl.
            geturl = IIf(encryption.GetINI("debug", "geturl", "", strpath) = "True", True, False)

        Catch ex As Exception
            geturl = False
        End Try
        Try
            ' Any value Convert.ToByte cannot turn into 0–255, such as "300" or text, falls back
            ' to 0.
            _displayerr = Convert.ToByte(encryption.GetINI("param", "displayerr", "", strpath))
        Catch ex As Exception
            _displayerr = 0
        End Try


    End Sub
End Class
