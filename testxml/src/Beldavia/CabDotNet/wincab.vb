' Packs a directory tree into a cabinet file and extracts a cabinet into a folder, by wrapping the
' CabCompressor and CabDecompressor classes and answering their events. Each instance is gated by
' a flag that the constructor sets once from a decoded code string, and every public entry point
' checks that flag first. cab_compressor walks the source tree with get_filelist into cabfileclass
' entries and hands them to doFciTest. cab_decompressor checks its paths and then calls doFdiTest.
' The Shared destinationDirectory is read by both sides and by the Shared event handlers, so it
' must be set before each run, and every instance sees the same value.
Imports testxml
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles
Imports DES = BrabeRix.Encode.Des


Namespace Global.Beldavia.CabDotNet


    Public NotInheritable Class wincab

        ''' <summary>
        ''' Running byte totals for one compression run, reached by the FileAdded handler through
        ''' the compressor's UserData.
        ''' </summary>
        Friend Class ClientState
            Friend totalCompressedSize As Integer
            Friend totalUncompressedSize As Integer
        End Class

        ''' <summary>
        ''' Set only in the constructor. While it is False, every compress and extract method
        ''' returns early without touching the file system.
        ''' </summary>
        Private OK As Boolean
        Private code As String = ""
        ''' <summary>
        ''' Keeps the raw code in the field, then reuses the parameter to hold the decoded form.
        ''' Only an exact, case-sensitive match of the decoded text turns the instance on.
        ''' </summary>
        Sub New(ByVal code As String)
            Me.code = code
            code = getcode(code)
            If code.Equals("mp3.lanmetra.com") Then
                OK = True
            Else
                OK = False
            End If
        End Sub
        ''' <summary>
        ''' Any failure while converting or decoding yields an empty string, which never equals the
        ''' expected value, so bad input leaves the instance disabled rather than throwing.
        ''' </summary>
        Private Function getcode(ByVal obj As Object) As String
            Try
                getcode = DES.DecodeDES("mp3.lanmetra.com", Convert.ToString(obj).TrimEnd())
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Returns -1 when the code did not check out, 0 when an exception is caught here or the
        ''' cabinet could not be written, and 1 otherwise.
        ''' </summary>
        Public Function cab_compressor(ByVal comp_path As String, ByVal save_filename As String) As Integer
            ' The check comes before get_filelist, so a disabled instance does not even walk the
            ' source tree.
            If OK = False Then
                Return -1
            End If
            Dim filelist As New List(Of cabfileclass)
            ' Passing comp_path as both the root and the current folder makes every stored
            ' pathname relative to comp_path. This call sits outside the Try, so an exception
            ' raised while listing reaches the caller instead of producing 0.
            get_filelist(comp_path, comp_path, filelist)
            Try
                ' For save_filename "D:\cabs\out.cab", destinationDirectory becomes "D:\cabs\" and
                ' the cabinet name is "out.cab". A root folder such as "D:\" already ends with a
                ' backslash and is left as it is.
                Dim fi As FileInfo = New FileInfo(save_filename)
                Dim path As String = fi.DirectoryName
                If path.EndsWith("\") = False Then
                    path = path + "\"
                End If
                destinationDirectory = path
                If doFciTest(filelist, fi.Name) = False Then
                    Return 0
                End If

                Return 1
            Catch ex As Exception
                Return 0
            End Try
        End Function
        ''' <summary>
        ''' Returns -1 when the code did not check out, -2 when the cabinet or the target folder
        ''' does not exist, 0 on a caught exception or a failed extraction, and 1 otherwise.
        ''' </summary>
        Public Function cab_decompressor(ByVal cab_fullname As String, ByVal savepath As String) As Integer
            Try
                If OK = False Then
                    Return -1
                End If
                ' Both the cabinet and the target folder must already exist. Neither is created
                ' here.
                If IO.File.Exists(cab_fullname) = False Then
                    Return -2
                End If
                If System.IO.Directory.Exists(savepath) = False Then
                    Return -2
                End If
                Dim fi As FileInfo = New FileInfo(cab_fullname)
                ' The trailing backslash matters because decomp_NotifyCloseFile joins this value
                ' directly with the entry name, with no separator in between.
                destinationDirectory = savepath
                If destinationDirectory.EndsWith("\") = False Then
                    destinationDirectory = destinationDirectory + "\"
                End If
                If doFdiTest(fi.FullName) = False Then
                    Return 0
                End If

                Return 1
            Catch ex As Exception

                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Recurses depth-first: it adds the files of com_path before descending into each
        ''' subfolder. For sourcepath "C:\Data" and the file "C:\Data\Sub\A.txt", the folder part
        ''' "c:\data\sub\" loses "c:\data" to become "\sub\", and trimming leaves "sub". A file
        ''' directly in the root ends up with an empty pathname. A missing folder adds nothing.
        ''' </summary>
        Public Sub get_filelist(ByVal sourcepath As String, ByVal com_path As String, ByRef filelist As List(Of cabfileclass))

            Dim di As DirectoryInfo = New DirectoryInfo(com_path)
            If di.Exists Then
                Dim fis() As FileInfo = di.GetFiles
                For Each fi As FileInfo In fis
                    Dim entry As cabfileclass = New cabfileclass
                    entry.filename = fi.FullName
                    ' The comparison is made case-insensitive by lowering both sides, so the
                    ' stored pathname is always lower case. Replace removes every occurrence of
                    ' the root text, not only the leading one.
                    entry.pathname = fi.FullName.Substring(0, fi.FullName.Length - fi.Name.Length).ToLower.Replace(sourcepath.ToLower, "")
                    If entry.pathname.StartsWith("\") = True Then
                        entry.pathname = entry.pathname.Substring(1, entry.pathname.Length - 1)
                    End If
                    If entry.pathname.EndsWith("\") = True Then
                        entry.pathname = entry.pathname.Substring(0, entry.pathname.Length - 1)
                    End If
                    filelist.Add(entry)
                Next
                Dim dirs() As DirectoryInfo = di.GetDirectories
                For Each dir As DirectoryInfo In dirs
                    get_filelist(sourcepath, dir.FullName, filelist)
                Next
            End If

        End Sub

        ''' <summary>
        ''' Shared across all instances and handlers, defaulting to the current directory. It is
        ''' used as the cabinet output folder when compressing and as the extraction root when
        ''' extracting.
        ''' </summary>
        Public Shared destinationDirectory As String = "."
        ''' <summary>
        ''' Stores each file under its bare name only, so files with the same name in different
        ''' folders collide inside the cabinet. It uses the fixed cabinet name from the one-argument
        ''' setCabParameters.
        ''' </summary>
        Public Function doFciTest(ByVal filelist As List(Of String)) As Boolean
            If OK = False Then
                Return False
            End If
            ' ClientState is attached as UserData so the Shared FileAdded handler can add up sizes
            ' for this run only.
            Dim clientData As New ClientState
            clientData.totalCompressedSize = 0
            clientData.totalUncompressedSize = 0

            Dim result As Boolean = True

            Dim cabComp As New CabCompressor
            Try
                setCabParameters(cabComp)
                cabComp.UserData = clientData

                AddHandler cabComp.NextCabinet, AddressOf cabComp_NextCabinet
                AddHandler cabComp.FilePlaced, AddressOf cabComp_FilePlaced
                AddHandler cabComp.FileAdded, AddressOf cabComp_FileAdded
                AddHandler cabComp.FolderComplete, AddressOf cabComp_FolderComplete
                AddHandler cabComp.CabinetComplete, AddressOf cabComp_CabinetComplete

                For Each s As String In filelist
                    ' The marker string is not a file. It closes the current cabinet folder, so
                    ' the files that follow are compressed in a new folder.
                    If (s = "-----------") Then
                        cabComp.FlushFolder()
                    Else
                        Dim dest As String = Path.GetFileName(s)
                        cabComp.AddFile(s, dest, False, CompressionType)
                    End If
                Next
                ' FlushCabinet writes out whatever is still pending. Dispose in Finally releases
                ' the compressor even when AddFile throws, and the exception is reported as False.
                cabComp.FlushCabinet()
            Catch e As System.Exception
                Console.WriteLine(e)
                result = False
            Finally
                cabComp.Dispose()
            End Try
            Return result
        End Function
        ''' <summary>
        ''' Like the first overload, but puts one common pathname in front of every stored name. For
        ''' pathname "docs" and "C:\x\a.txt", the file is stored as "docs\a.txt".
        ''' </summary>
        Public Function doFciTest(ByVal filelist As List(Of String), ByVal pathname As String, ByVal cabname As String) As Boolean
            If OK = False Then
                Return False
            End If
            Dim clientData As New ClientState
            clientData.totalCompressedSize = 0
            clientData.totalUncompressedSize = 0

            Dim result As Boolean = True

            Dim cabComp As New CabCompressor
            Try
                setCabParameters(cabComp, cabname)
                cabComp.UserData = clientData

                AddHandler cabComp.NextCabinet, AddressOf cabComp_NextCabinet
                AddHandler cabComp.FilePlaced, AddressOf cabComp_FilePlaced
                AddHandler cabComp.FileAdded, AddressOf cabComp_FileAdded
                AddHandler cabComp.FolderComplete, AddressOf cabComp_FolderComplete
                AddHandler cabComp.CabinetComplete, AddressOf cabComp_CabinetComplete

                For Each s As String In filelist
                    If (s = "-----------") Then
                        cabComp.FlushFolder()
                    Else
                        Dim dest As String = Path.GetFileName(s)
                        If pathname.Length > 0 Then
                            dest = pathname + "\" + dest
                        End If
                        cabComp.AddFile(s, dest, False, CompressionType)
                    End If
                Next
                cabComp.FlushCabinet()
            Catch e As System.Exception
                Console.WriteLine(e)
                result = False
            Finally
                cabComp.Dispose()
            End Try
            Return result
        End Function


        ''' <summary>
        ''' The overload used by cab_compressor. Each entry carries its own relative folder, so the
        ''' cabinet keeps the source tree layout.
        ''' </summary>
        Public Function doFciTest(ByVal filelist As List(Of cabfileclass), ByVal cabname As String) As Boolean
            If OK = False Then
                Return False
            End If
            Dim clientData As New ClientState
            clientData.totalCompressedSize = 0
            clientData.totalUncompressedSize = 0

            Dim result As Boolean = True

            Dim cabComp As New CabCompressor
            Try
                setCabParameters(cabComp, cabname)
                cabComp.UserData = clientData

                AddHandler cabComp.NextCabinet, AddressOf cabComp_NextCabinet
                AddHandler cabComp.FilePlaced, AddressOf cabComp_FilePlaced
                AddHandler cabComp.FileAdded, AddressOf cabComp_FileAdded
                AddHandler cabComp.FolderComplete, AddressOf cabComp_FolderComplete
                AddHandler cabComp.CabinetComplete, AddressOf cabComp_CabinetComplete

                For Each s As cabfileclass In filelist
                    If (s.filename = "-----------") Then
                        cabComp.FlushFolder()
                    Else
                        Dim dest As String = Path.GetFileName(s.filename)
                        ' Entries from the root folder have an empty pathname and are stored under
                        ' their bare file name.
                        If s.pathname.Length > 0 Then
                            dest = s.pathname & "\" & dest
                        End If
                        cabComp.AddFile(s.filename, dest, False, CompressionType)
                    End If
                Next
                cabComp.FlushCabinet()
            Catch e As System.Exception
                Console.WriteLine(e)
                result = False
            Finally
                cabComp.Dispose()
            End Try
            Return result
        End Function
        ''' <summary>
        ''' Every overload adds its files with MSZIP compression.
        ''' </summary>
        Private Shared CompressionType As FciCompression = FciCompression.MsZip
        Private Shared Sub setCabParameters(ByVal cabComp As CabCompressor)
            cabComp.CabInfo.MaxCabinetSize = Integer.MaxValue
            ' Caps each cabinet folder at 900000 bytes. Cabinet size is effectively unlimited, so
            ' in practice splitting happens only at folder level.
            cabComp.CabInfo.MaxFolderSize = 900000
            cabComp.CabInfo.HeaderReserve = 0
            cabComp.CabInfo.FolderReserve = 0
            cabComp.CabInfo.DataReserve = 0
            cabComp.CabInfo.CabinetNumber = 1
            cabComp.CabInfo.DiskNumber = 0
            cabComp.CabInfo.SetId = 12345
            cabComp.CabInfo.DiskName = "1"
            ' Reads the Shared destinationDirectory at the moment of the call, so callers must set
            ' it before building the compressor.
            cabComp.CabInfo.CabPath = destinationDirectory
            cabComp.CabInfo.CabName = "htd_cab_1.txt"
        End Sub

        Private Shared Sub setCabParameters(ByVal cabComp As CabCompressor, ByVal cabName As String)
            cabComp.CabInfo.MaxCabinetSize = Integer.MaxValue
            cabComp.CabInfo.MaxFolderSize = 900000
            cabComp.CabInfo.HeaderReserve = 0
            cabComp.CabInfo.FolderReserve = 0
            cabComp.CabInfo.DataReserve = 0
            cabComp.CabInfo.CabinetNumber = 1
            cabComp.CabInfo.DiskNumber = 0
            cabComp.CabInfo.SetId = 12345
            cabComp.CabInfo.DiskName = "1"
            cabComp.CabInfo.CabPath = destinationDirectory
            cabComp.CabInfo.CabName = cabName
        End Sub
        ''' <summary>
        ''' Both overloads give the same pattern. Cabinet number 2, for example, gives
        ''' "htd_cab_2.txt".
        ''' </summary>
        Private Shared Function storeCabName(ByVal iCab As String) As String
            Return String.Format("htd_cab_{0}.txt", iCab)
        End Function
        Private Shared Function storeCabName(ByVal iCab As Integer) As String
            Return String.Format("htd_cab_{0}.txt", iCab)
        End Function
        ''' <summary>
        ''' Names each further cabinet in a spanned set from its number. Setting Result to True lets
        ''' the compressor go on.
        ''' </summary>
        Public Shared Sub cabComp_NextCabinet(ByVal sender As Object, ByVal e As NextCabinetEventArgs)
            e.CabInfo.CabName = storeCabName(e.CabInfo.CabinetNumber)
            e.Result = True
        End Sub
        Public Shared Sub cabComp_FilePlaced(ByVal sender As Object, ByVal e As FilePlacedEventArgs)
            Console.WriteLine("FilePlaced: [{0}] {1} bytes, cabinet [{2}]",
                e.FileName, e.FileSize, e.CabInfo.CabName)
            If (e.Continuation) Then
                Console.WriteLine("This is a continuation from previous cabinet")
            End If
            e.Result = 0 ' continue
        End Sub

        ''' <summary>
        ''' Adds each block's sizes to the run's totals. The cast requires UserData to be a
        ''' ClientState, which each doFciTest sets before adding files.
        ''' </summary>
        Public Shared Sub cabComp_FileAdded(ByVal sender As Object, ByVal e As ProgressEventArgs)
            Dim cst As ClientState = DirectCast(e.UserData, ClientState)
            cst.totalCompressedSize += e.CompressedBlockSize
            cst.totalUncompressedSize += e.UncompressedBlockSize
            Console.Write("File complete ({0:n0}/{1:n0}).", _
                            cst.totalUncompressedSize, cst.totalCompressedSize)
            e.Result = 0 ' continue
        End Sub

        Public Shared Sub cabComp_FolderComplete(ByVal sender As Object, ByVal e As ProgressEventArgs)
            Dim PercentComplete As Integer = GetPercentage(e.FolderBytesCopied, e.FolderSize)
            Console.Write("Folder complete ({0}).", PercentComplete)
            e.Result = 0 ' continue
        End Sub

        ''' <summary>
        ''' Integer percentage that rounds down, with 0 for an empty folder. For 450000 of 900000
        ''' bytes it gives 45000000 \ 900000 = 50. a * 100 must fit in an Integer, which holds for a
        ''' up to 21,474,836.
        ''' </summary>
        Private Shared Function GetPercentage(ByVal a As Integer, ByVal b As Integer) As Integer
            If (b = 0) Then
                Return 0
            Else
                Return (a * 100) \ b
            End If
        End Function

        Public Shared Sub cabComp_CabinetComplete( _
                        ByVal sender As Object, ByVal e As ProgressEventArgs)
            Console.Write("Cabinet complete. Est cab size: {0:n0}, actual {1:n0}.", _
                e.EstimatedCabSize, e.ActualCabSize)
            e.Result = 0 ' continue
        End Sub


        ''' <summary>
        ''' First opens the file only to check its cabinet header. That stream is closed again
        ''' before ExtractFiles reopens the file by path. An early Return inside the Using blocks
        ''' still disposes the decompressor and the stream.
        ''' </summary>
        Public Function doFdiTest(ByVal cabinetFullPath As String) As Boolean
            If OK = False Then
                Return False
            End If
            Dim result As Boolean = True

            Using decomp As New CabDecompressor
                AddHandler decomp.NotifyCabinetInfo, AddressOf decomp_NotifyCabinetInfo
                AddHandler decomp.NotifyCloseFile, AddressOf decomp_NotifyCloseFile
                AddHandler decomp.NotifyCopyFile, AddressOf decomp_NotifyCopyFile
                AddHandler decomp.NotifyEnumerate, AddressOf decomp_NotifyEnumerate
                AddHandler decomp.NotifyNextCabinet, AddressOf decomp_NotifyNextCabinet
                AddHandler decomp.NotifyPartialFile, AddressOf decomp_NotifyPartialFile

                Dim cabInfo As New FdiCabinetInfo

                ' Verify the cabinet file.
                Using cabFile As New FileStream(cabinetFullPath, FileMode.Open, FileAccess.Read)

                    If (Not (decomp.IsCabinetFile(cabFile, cabInfo))) Then
                        Console.WriteLine("File is not a cabinet file.")
                        Return False
                    End If
                End Using

                Dim cabinetName As String = Path.GetFileName(cabinetFullPath)
                Dim cabinetPath As String = Path.GetDirectoryName(cabinetFullPath)
                If (cabinetPath <> String.Empty) Then
                    cabinetPath &= Path.DirectorySeparatorChar
                End If

                ' The actual per-file work happens in the Notify handlers during this call. A
                ' failure prints the decompressor's FDI error code and returns False.
                If (Not (decomp.ExtractFiles(cabinetFullPath))) Then
                    Console.WriteLine("FDICopy failed: {0}.", decomp.ErrorInfo.FdiErrorCode)
                    Return False
                End If
            End Using

            Return result

        End Function

        Public Shared Sub decomp_NotifyCabinetInfo(ByVal sender As Object, _
                        ByVal e As NotifyEventArgs)
            ' Just return S_OK, continue.
            e.Result = 0
        End Sub

        Public Shared Sub decomp_NotifyPartialFile(ByVal sender As Object, _
                        ByVal e As NotifyEventArgs)
            Console.WriteLine("NotifyPartialFile: {0} ({1}), cabinet {2}", e.args.str1, _
                e.args.str2, e.args.CabinetPathName)
            e.Result = 0
        End Sub

        ''' <summary>
        ''' Opens the output file and returns its handle as Result, which the decompressor writes
        ''' into and later passes to decomp_NotifyCloseFile. A Result of 0 makes the decompressor
        ''' skip the entry.
        ''' </summary>
        Public Shared Sub decomp_NotifyCopyFile( _
                        ByVal sender As Object, _
                        ByVal e As NotifyEventArgs)

            Select Case "htdc"
                Case "htdc"
                    Dim err As Integer = 0
                    ' A Nothing result means the entry's name resolves outside the extraction root
                    ' or could not be parsed, so the entry is skipped rather than written.
                    Dim destfile As String = resolveDestination(e.args.str1)
                    If destfile Is Nothing Then
                        e.Result = 0 ' skip this file.
                        Return
                    End If
                    ' An entry stored with its folder ("sub\A.txt") needs that folder under the target.
                    IO.Directory.CreateDirectory(Path.GetDirectoryName(destfile))
                    ' FileMode.Create replaces any existing file of that name.
                    Dim pfileHandle As IntPtr = CabIO.FileOpen(destfile, FileAccess.Write, FileShare.ReadWrite, FileMode.Create, err)
                    e.Result = CType(pfileHandle, Integer)

                Case Else
                    e.Result = 0 ' continue with copy.
            End Select
        End Sub


        ''' <summary>
        ''' Turns a stored entry name into a full path under destinationDirectory, or Nothing. With
        ''' the root "C:\Out\", "sub\A.txt" gives "C:\Out\sub\A.txt", while "..\x.txt" resolves to
        ''' "C:\x.txt". That does not start with the root, so it gives Nothing. The added trailing
        ''' separator stops a sibling folder such as "C:\Out2" from passing the prefix test.
        ''' </summary>
        Private Shared Function resolveDestination(ByVal entryName As String) As String
            Try
                Dim baseDir As String = destinationDirectory
                If String.IsNullOrEmpty(baseDir) Then
                    baseDir = "."
                End If
                Dim baseFull As String = Path.GetFullPath(baseDir)
                If Not baseFull.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                    baseFull &= Path.DirectorySeparatorChar
                End If
                Dim target As String = Path.GetFullPath(Path.Combine(baseFull, entryName))
                If Not target.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase) Then
                    Return Nothing
                End If
                Return target
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Shared Sub decomp_NotifyCloseFile( _
                        ByVal sender As Object, _
                        ByVal e As NotifyEventArgs)
            ' Builds the path by joining the root and entry name as plain strings. The copy
            ' handler uses resolveDestination instead.
            Dim destfile As String = destinationDirectory & e.args.str1
            ' Closing a file.
            Dim errorno As Integer = 0
            ' The handle must be closed before the times and attributes are set, because the file
            ' is still open for writing until then.
            CabIO.FileClose(e.args.FileHandle, errorno, Nothing)

            ' Set the last write time of the file.
            Dim fileDateTime As DateTime = _
                FCntl.DateTimeFromDosDateTime(e.args.FileDate, e.args.FileTime)

            IO.File.SetCreationTime(destfile, fileDateTime)
            IO.File.SetLastWriteTime(destfile, fileDateTime)
            ' Attributes are applied last, after the timestamps have been written to the file.
            Dim fAttr As FileAttributes = FCntl.FileAttributesFromFAttrs(e.args.FileAttributes)
            IO.File.SetAttributes(destfile, fAttr)

            ' Return TRUE.
            e.Result = 1

        End Sub

        Public Shared Sub decomp_NotifyNextCabinet( _
                        ByVal sender As Object, _
                        ByVal e As NotifyEventArgs)
            ' Just return S_OK, continue.
            e.Result = 0
        End Sub


        ''' <summary>
        ''' Leaves Result at its default, because enumeration needs no action here.
        ''' </summary>
        Public Shared Sub decomp_NotifyEnumerate( _
                        ByVal sender As Object, _
                        ByVal e As NotifyEventArgs)
        End Sub


    End Class

    ''' <summary>
    ''' One planned cabinet entry. filename is the full source path. pathname is the lower-case
    ''' folder relative to the source root, with no leading or trailing backslash, and empty for
    ''' top-level files. A filename equal to the dash marker forces a folder break instead of adding
    ''' a file.
    ''' </summary>
    Public Class cabfileclass
        Public filename As String = ""
        Public pathname As String = ""
    End Class

End Namespace
