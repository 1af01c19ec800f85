' Stands in for the extracting half of the cabinet library core (CabDecompressor over the native
' cabinet.dll FDI functions) that wincab uses. It reads the archives CabCompressor writes and, like
' FDICopy, raises NotifyCabinetInfo, then NotifyCopyFile for each file (the handler returns a
' CabIO handle to write it to, 0 to skip it or -1 to abort) and NotifyCloseFile once it is written.
Imports System.IO.Compression

Namespace Beldavia.CabDotNet

    Public Delegate Sub NotifyEventHandler(ByVal sender As Object, ByVal e As NotifyEventArgs)

    Public Enum FdiError
        None = 0
        CabinetNotFound = 1
        NotACabinet = 2
        CorruptCabinet = 4
        TargetFile = 8
        UserAbort = 11
    End Enum

    Public Class FdiErrorInfo
        Public Property FdiErrorCode As FdiError
    End Class

    ''' <summary>
    ''' Filled by IsCabinetFile; the callers read none of its members.
    ''' </summary>
    Public Class FdiCabinetInfo
    End Class

    ''' <summary>
    ''' str1 is the file's name in the cabinet (for NotifyCabinetInfo the next cabinet, none here),
    ''' str2 the next disk, CabinetPathName the cabinet's folder.
    ''' </summary>
    Public Class FdiNotification
        Public str1 As String = ""
        Public str2 As String = ""
        Public CabinetPathName As String = ""
        Public FileHandle As IntPtr
        Public FileDate As UShort
        Public FileTime As UShort
        Public FileAttributes As UShort
    End Class

    Public Class NotifyEventArgs
        Inherits EventArgs
        Private ReadOnly _args As FdiNotification

        Friend Sub New(ByVal args As FdiNotification)
            _args = args
        End Sub

        Public ReadOnly Property args As FdiNotification
            Get
                Return _args
            End Get
        End Property

        Public Property Result As Integer
    End Class

    ''' <summary>
    ''' NotifyPartialFile, NotifyNextCabinet and NotifyEnumerate are there for the callers' handlers;
    ''' no file spans two cabinets in this format, so they are not raised.
    ''' </summary>
    Public Class CabDecompressor
        Implements IDisposable

        Private ReadOnly _errorInfo As New FdiErrorInfo

        Public Event NotifyCabinetInfo As NotifyEventHandler
        Public Event NotifyPartialFile As NotifyEventHandler
        Public Event NotifyCopyFile As NotifyEventHandler
        Public Event NotifyCloseFile As NotifyEventHandler
        Public Event NotifyNextCabinet As NotifyEventHandler
        Public Event NotifyEnumerate As NotifyEventHandler

        Public ReadOnly Property ErrorInfo As FdiErrorInfo
            Get
                Return _errorInfo
            End Get
        End Property

        ''' <summary>
        ''' True when the stream, from its current position, starts with this format's header.
        ''' </summary>
        Public Function IsCabinetFile(ByVal cabFile As Stream, ByVal cabInfo As FdiCabinetInfo) As Boolean
            Dim head(CabCompressor.Magic.Length - 1) As Byte
            Dim read As Integer = 0
            Do While read < head.Length
                Dim n As Integer = cabFile.Read(head, read, head.Length - read)
                If n = 0 Then Return False
                read += n
            Loop
            For i As Integer = 0 To head.Length - 1
                If head(i) <> CabCompressor.Magic(i) Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Extracts the cabinet through the Notify events; on False ErrorInfo.FdiErrorCode says why.
        ''' </summary>
        Public Function ExtractFiles(ByVal cabinetFullPath As String) As Boolean
            _errorInfo.FdiErrorCode = FdiError.None
            If Not File.Exists(cabinetFullPath) Then Return Fail(FdiError.CabinetNotFound)
            Dim cabinetPath As String = Path.GetDirectoryName(Path.GetFullPath(cabinetFullPath)) & Path.DirectorySeparatorChar
            Try
                Using reader As New BinaryReader(File.OpenRead(cabinetFullPath))
                    If Not IsCabinetFile(reader.BaseStream, New FdiCabinetInfo) Then Return Fail(FdiError.NotACabinet)
                    reader.ReadInt32() ' SetId
                    reader.ReadInt32() ' CabinetNumber
                    Dim ie As New NotifyEventArgs(New FdiNotification With {.CabinetPathName = cabinetPath})
                    RaiseEvent NotifyCabinetInfo(Me, ie)
                    If ie.Result = -1 Then Return Fail(FdiError.UserAbort)

                    Do While reader.ReadBoolean()
                        Dim info As New FdiNotification With {.CabinetPathName = cabinetPath}
                        info.str1 = reader.ReadString()
                        Dim size As Integer = reader.ReadInt32()
                        info.FileDate = reader.ReadUInt16()
                        info.FileTime = reader.ReadUInt16()
                        info.FileAttributes = reader.ReadUInt16()
                        Dim kind As Byte = reader.ReadByte()
                        Dim storedLength As Integer = reader.ReadInt32()
                        Dim stored As Byte() = reader.ReadBytes(storedLength)
                        If stored.Length <> storedLength Then Return Fail(FdiError.CorruptCabinet)

                        Dim ce As New NotifyEventArgs(info)
                        RaiseEvent NotifyCopyFile(Me, ce)
                        If ce.Result = -1 Then Return Fail(FdiError.UserAbort)
                        If ce.Result <> 0 Then
                            Dim handle As New IntPtr(ce.Result)
                            Dim target As Stream = CabIO.StreamOf(handle)
                            If target Is Nothing Then Return Fail(FdiError.TargetFile)
                            If kind = 0 Then
                                target.Write(stored, 0, stored.Length)
                            Else
                                Using ds As New DeflateStream(New MemoryStream(stored), CompressionMode.Decompress)
                                    ds.CopyTo(target)
                                End Using
                            End If
                            info.FileHandle = handle
                            RaiseEvent NotifyCloseFile(Me, New NotifyEventArgs(info))
                            ' The close handler normally closes the handle; one left open is closed here.
                            CabIO.CloseIfOpen(handle)
                        End If
                    Loop
                End Using
            Catch ex As EndOfStreamException
                Return Fail(FdiError.CorruptCabinet)
            Catch ex As InvalidDataException
                Return Fail(FdiError.CorruptCabinet)
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Nothing is held between calls: ExtractFiles closes what it opens.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Private Function Fail(ByVal code As FdiError) As Boolean
            _errorInfo.FdiErrorCode = code
            Return False
        End Function
    End Class

End Namespace
