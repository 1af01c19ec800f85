Option Compare Text
''' <summary>
''' Names shared by the task servers' port table and the file copies. ComPort.freePort keeps the
''' first free port under remoteport and the second under localport, which are the keys the FTP
''' and the HTTP task server ask getfreeport for; each entry keeps its address under sysip and
''' its port under sysport, the keys _chkfen_web reads them by. lockfile is the name of a file
''' that fileoperate's copies leave behind.
''' </summary>
Public Class HzConfig
    Public Const remoteport As String = "ftp"
    Public Const localport As String = "http"
    Public Const sysip As String = "box"
    Public Const sysport As String = "port"
    Public Const lockfile As String = "lock.lck"
End Class
