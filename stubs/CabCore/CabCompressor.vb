' Stands in for the compressing half of the cabinet library core (CabCompressor over the native
' cabinet.dll FCI functions) that wincab uses. It packs the added files into an archive of its own
' simple format (not the Microsoft CAB format) at CabInfo.CabPath & CabInfo.CabName, deflating each
' file unless the compression type is None, and raises the events the native callbacks would.
Imports System.IO.Compression

Namespace Beldavia.CabDotNet

    Public Delegate Sub NextCabinetEventHandler(ByVal sender As Object, ByVal e As NextCabinetEventArgs)
    Public Delegate Sub FilePlacedEventHandler(ByVal sender As Object, ByVal e As FilePlacedEventArgs)
    Public Delegate Sub ProgressEventHandler(ByVal sender As Object, ByVal e As ProgressEventArgs)

    ''' <summary>
    ''' The settings of the cabinet being built. CabPath is joined to CabName as it is, so it ends
    ''' with a separator.
    ''' </summary>
    Public Class FciCurrentCab
        Public Property MaxCabinetSize As Integer = Integer.MaxValue
        Public Property MaxFolderSize As Integer = Integer.MaxValue
        Public Property HeaderReserve As Integer
        Public Property FolderReserve As Integer
        Public Property DataReserve As Integer
        Public Property CabinetNumber As Integer
        Public Property DiskNumber As Integer
        Public Property SetId As Integer
        Public Property DiskName As String = ""
        Public Property CabPath As String = ""
        Public Property CabName As String = ""
    End Class

    ''' <summary>
    ''' Raised before a further cabinet is started; the handler names it and sets Result True to go on.
    ''' </summary>
    Public Class NextCabinetEventArgs
        Inherits EventArgs
        Public Property CabInfo As FciCurrentCab
        Public Property Result As Boolean
    End Class

    ''' <summary>
    ''' Raised when a file has been placed in a cabinet. Result -1 aborts.
    ''' </summary>
    Public Class FilePlacedEventArgs
        Inherits EventArgs
        Public Property CabInfo As FciCurrentCab
        Public Property FileName As String
        Public Property FileSize As Integer
        Public Property Continuation As Boolean
        Public Property Result As Integer
    End Class

    ''' <summary>
    ''' Progress of a file (FileAdded), a folder (FolderComplete) or a cabinet (CabinetComplete).
    ''' Result -1 aborts.
    ''' </summary>
    Public Class ProgressEventArgs
        Inherits EventArgs
        Public Property UserData As Object
        Public Property CompressedBlockSize As Integer
        Public Property UncompressedBlockSize As Integer
        Public Property FolderBytesCopied As Integer
        Public Property FolderSize As Integer
        Public Property EstimatedCabSize As Integer
        Public Property ActualCabSize As Integer
        Public Property Result As Integer
    End Class

    ''' <summary>
    ''' Archive layout: the magic bytes, SetId, CabinetNumber, then per file True, name, size, DOS
    ''' date, DOS time, attributes, kind (0 stored, 1 deflated), stored length and the stored bytes,
    ''' and False at the end. A file never spans two cabinets.
    ''' </summary>
    Public Class CabCompressor
        Implements IDisposable

        Friend Shared ReadOnly Magic As Byte() = Text.Encoding.ASCII.GetBytes("CABCORE1")

        Private ReadOnly _cabInfo As New FciCurrentCab
        Private _writer As BinaryWriter
        Private _cabinetsDone As Integer
        Private _folderBytes As Integer
        Private _folderFiles As Integer

        Public Property UserData As Object

        Public ReadOnly Property CabInfo As FciCurrentCab
            Get
                Return _cabInfo
            End Get
        End Property

        Public Event NextCabinet As NextCabinetEventHandler
        Public Event FilePlaced As FilePlacedEventHandler
        Public Event FileAdded As ProgressEventHandler
        Public Event FolderComplete As ProgressEventHandler
        Public Event CabinetComplete As ProgressEventHandler

        ''' <summary>
        ''' Adds sourceFile under nameInCab. execute marks it to be run after extraction.
        ''' </summary>
        Public Sub AddFile(ByVal sourceFile As String, ByVal nameInCab As String, ByVal execute As Boolean, ByVal compression As FciCompression)
            Dim data As Byte() = File.ReadAllBytes(sourceFile)
            Dim kind As Byte = If((compression And FciCompression.MaskType) = FciCompression.None, CByte(0), CByte(1))
            Dim stored As Byte() = Pack(data, kind)
            If _writer IsNot Nothing AndAlso _writer.BaseStream.Length + stored.Length > _cabInfo.MaxCabinetSize Then
                FlushCabinet()
            End If
            If _writer Is Nothing Then
                If _cabinetsDone > 0 Then
                    _cabInfo.CabinetNumber += 1
                    Dim ne As New NextCabinetEventArgs With {.CabInfo = _cabInfo}
                    RaiseEvent NextCabinet(Me, ne)
                    If Not ne.Result Then Throw New IOException("No name was given for the next cabinet.")
                End If
                _writer = New BinaryWriter(New FileStream(_cabInfo.CabPath & _cabInfo.CabName, FileMode.Create, FileAccess.Write))
                _writer.Write(Magic)
                _writer.Write(_cabInfo.SetId)
                _writer.Write(_cabInfo.CabinetNumber)
            End If

            Dim dosDate, dosTime As UShort
            FCntl.DosDateTimeFromDateTime(File.GetLastWriteTime(sourceFile), dosDate, dosTime)
            _writer.Write(True)
            _writer.Write(nameInCab)
            _writer.Write(data.Length)
            _writer.Write(dosDate)
            _writer.Write(dosTime)
            _writer.Write(FCntl.FAttrsFromFileAttributes(File.GetAttributes(sourceFile), execute))
            _writer.Write(kind)
            _writer.Write(stored.Length)
            _writer.Write(stored)

            Dim pe As New FilePlacedEventArgs With {.CabInfo = _cabInfo, .FileName = nameInCab, .FileSize = data.Length}
            RaiseEvent FilePlaced(Me, pe)
            CheckAbort(pe.Result)
            Dim ae As New ProgressEventArgs With {.UserData = UserData, .CompressedBlockSize = stored.Length, .UncompressedBlockSize = data.Length}
            RaiseEvent FileAdded(Me, ae)
            CheckAbort(ae.Result)

            _folderBytes += data.Length
            _folderFiles += 1
            If _folderBytes >= _cabInfo.MaxFolderSize Then FlushFolder()
        End Sub

        ''' <summary>
        ''' Ends the current folder; files added later start a new one.
        ''' </summary>
        Public Sub FlushFolder()
            If _folderFiles = 0 Then Return
            Dim fe As New ProgressEventArgs With {.UserData = UserData, .FolderBytesCopied = _folderBytes, .FolderSize = _folderBytes}
            _folderBytes = 0
            _folderFiles = 0
            RaiseEvent FolderComplete(Me, fe)
            CheckAbort(fe.Result)
        End Sub

        ''' <summary>
        ''' Ends the current folder and writes out the open cabinet; files added later go to the
        ''' next cabinet, named through NextCabinet.
        ''' </summary>
        Public Sub FlushCabinet()
            FlushFolder()
            If _writer Is Nothing Then Return
            _writer.Write(False)
            Dim size As Integer = CInt(_writer.BaseStream.Length)
            _writer.Close()
            _writer = Nothing
            _cabinetsDone += 1
            Dim ce As New ProgressEventArgs With {.UserData = UserData, .EstimatedCabSize = size, .ActualCabSize = size}
            RaiseEvent CabinetComplete(Me, ce)
            CheckAbort(ce.Result)
        End Sub

        ''' <summary>
        ''' Closes a cabinet left open; without FlushCabinet it stays unfinished.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _writer IsNot Nothing Then
                _writer.Close()
                _writer = Nothing
            End If
        End Sub

        Private Shared Sub CheckAbort(ByVal result As Integer)
            If result = -1 Then Throw New IOException("The cabinet was aborted by the caller.")
        End Sub

        Private Shared Function Pack(ByVal data As Byte(), ByVal kind As Byte) As Byte()
            If kind = 0 Then Return data
            Using ms As New MemoryStream
                Using ds As New DeflateStream(ms, CompressionMode.Compress, True)
                    ds.Write(data, 0, data.Length)
                End Using
                Return ms.ToArray()
            End Using
        End Function
    End Class

End Namespace
