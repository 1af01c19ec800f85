' Finds free ports on a given address and stores them in freePort under HzConfig.remoteport and
' HzConfig.localport. getfreeport reads that table and falls back to fixed loopback ports when
' GetAvailablePort has not run or found nothing for a key. A port counts as free when a TCP
' connect fails and a UdpClient can bind it.
Option Compare Text
Imports System.Net.Sockets
Imports System.Net
Namespace port
Public Class ComPort

    Public Shared freePort As Dictionary(Of String, Hashtable)

    Public Shared Function getfreeport(Key As String) As Hashtable

        Dim i As Integer = 0

        Try
            getfreeport = freePort(Key)
            Exit Function
        Catch ex As Exception
        End Try
        Dim host As New Dictionary(Of Integer, String)
        Dim tmphost As New Hashtable
        If Key = HzConfig.remoteport Then
            tmphost.Add(HzConfig.sysip, "127.0.0.1")
            tmphost.Add(HzConfig.sysport, 7001)
            getfreeport = tmphost
        Else

            tmphost.Add(HzConfig.sysip, "127.0.0.1")
            tmphost.Add(HzConfig.sysport, 7002)
            getfreeport = tmphost
        End If


    End Function
    ''' <summary>
    ''' 取可用的端口，默认使用tcp，如果tcp没有监听使用udp
    ''' </summary>
    ''' <param name="IpAddress"></param>
    ''' <remarks></remarks>
    Public Shared Sub GetAvailablePort(ByVal IpAddress As String)
        ' Replaces any earlier results, so a run finding fewer than two ports leaves the missing
        ' keys to getfreeport's defaults.
        freePort = New Dictionary(Of String, Hashtable)
        Dim PortEndNum As Integer = 6000 '默认端口终点

        Dim portStartNum As Integer = 5050 '默认端口起始

        Dim getedPort As Integer = 0
        Dim totalgetPort As Integer = 3 ''一次查询获取三个端口记录
        Dim listPort As New List(Of Integer)

        For i As Integer = portStartNum To PortEndNum

            ' Trace with 5050 to 5053 free: 5050 becomes remoteport, 5051 localport, 5052 is only
            ' logged, and at 5053 the count is already 3 so the scan stops without logging it.
            ' Each probe makes a blocking TCP connect attempt.
            If getport(IpAddress, i) Then
                If getedPort >= totalgetPort Then
                    Exit For
                End If
                getedPort = getedPort + 1
                If getedPort = 1 Then
                    Dim hosts As New Hashtable
                    hosts.Add(HzConfig.sysip, IpAddress)
                    hosts.Add(HzConfig.sysport, i)
                    freePort.Add(HzConfig.remoteport, hosts)
                ElseIf getedPort = 2 Then
                    Dim hosts As New Hashtable
                    hosts.Add(HzConfig.sysip, IpAddress)
                    hosts.Add(HzConfig.sysport, i)
                    freePort.Add(HzConfig.localport, hosts)
                End If
                alsanix.myLog.savelog(String.Format("查询到可用端口地址，ip:{0},端口:{1}", IpAddress, i), linlog.lintype.web)
            End If

        Next


    End Sub


    ''' <summary>
    ''' IPAddress.Parse sits outside the try blocks, so a malformed address throws to the caller.
    ''' A port that takes a TCP connection is in use (False); otherwise it is free (True) when a
    ''' UdpClient can be bound to it, and in use (False) when UDP already holds it.
    ''' </summary>
    Private Shared Function getport(ByVal IpAddress As String, port As Long) As Boolean

        Dim istcpopen As Boolean = False
        Dim isudpopen As Boolean = False

        Dim ip As IPAddress
        ip = System.Net.IPAddress.Parse(IpAddress)
        Dim point As IPEndPoint
        ' CInt throws for a port outside Integer range, and IPEndPoint rejects values outside 0 to
        ' 65535.
        point = New IPEndPoint(ip, CInt(port))

        Try

            Dim tcp As New TcpClient()
            tcp.Connect(point)
            istcpopen = True
            tcp.Close()
            Return False
        Catch ex As Exception
        End Try


        Try

            Dim udp As New UdpClient(point)
            udp.Connect(point)
            isudpopen = True
            udp.Close()
            Return True
        Catch ex As Exception
        End Try

        If istcpopen = False And isudpopen = False Then

        Else

        End If

        ' Both flags are set only just before a Return, so reaching here means both are False and
        ' the result is False.
        Return (istcpopen Or isudpopen)

    End Function


End Class
End Namespace
