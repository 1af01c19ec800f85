Imports System.IO
Imports Beldavia.CabDotNet

Namespace Global.Beldavia.CabDotNet
Public NotInheritable Class wincab
    Dim OK As Boolean
    Dim code As String = ""
    ''' <summary>
    ''' The activation code is decoded and compared with DesHelper.CheckCode. Every public operation
    ''' refuses to run unless this succeeded.
    ''' </summary>
    Public Sub New(ByVal code As String)
        Me.code = code
        ' This reassigns the parameter, which shadows the field. Me.code keeps the raw value, and
        ' the decoded one is used only for the check below.
        code = getcode(code)
        If code.Equals(DesHelper.CheckCode) Then
            OK = True
        Else
            OK = False
        End If
    End Sub
    ''' <summary>
    ''' Any conversion or decoding failure is caught here, so a bad code leaves the instance
    ''' inactive instead of throwing from the constructor.
    ''' </summary>
    Private Function getcode(ByVal obj As Object) As String
        Try
            Return DES.DecodeDES(DesHelper.CodeKey, Convert.ToString(obj).TrimEnd)
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns -1 when the activation code was rejected, 0 when building the output path throws
    ''' or the cabinet could not be written, and 1 otherwise.
    ''' </summary>
    Public Function cab_compressor(ByVal comp_path As String, ByVal save_filename As String) As Integer
        If Not OK Then
            Return -1
        End If
        Dim lst As New List(Of cabfileclass)
        ' This runs outside the Try, so an exception while listing folders reaches the caller
        ' instead of becoming 0.
        get_filelist(comp_path, comp_path, lst)
        Try
            Dim cabnamefile As FileInfo = New FileInfo(save_filename)
            Dim pth As String = cabnamefile.DirectoryName
            If Not pth.EndsWith("\") Then
                pth = pth & "\"
            End If
            ' This must be set before doFciTest, since setCabParameters copies it into CabPath.
            destinationDirectory = pth
            If Not doFciTest(lst, cabnamefile.Name) Then
                Return 0
            End If
            Return 1
        Catch
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Returns -1 when not activated, -2 when the cabinet file or the target folder does not exist,
    ''' 0 on an exception or a failed extraction, and 1 once the files are extracted.
    ''' </summary>
    Public Function cab_decompressor(ByVal cab_fullname As String, ByVal savepath As String) As Integer
        Try
            If Not OK Then
                Return -1
            End If
            If Not File.Exists(cab_fullname) Then
                Return -2
            End If
            If Not Directory.Exists(savepath) Then
                Return -2
            End If
            Dim cab As FileInfo = New FileInfo(cab_fullname)
            ' GetTargetPath reads this shared field during extraction, so it must hold the target
            ' folder before doFdiTest starts.
            destinationDirectory = savepath
            If Not destinationDirectory.EndsWith("\") Then
                destinationDirectory = destinationDirectory & "\"
            End If
            If Not doFdiTest(cab.FullName) Then
                Return 0
            End If
            Return 1
        Catch
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Shared by every instance. Compression writes the cabinet here and extraction resolves every
    ''' entry against it, so each operation sets it just before use. Both public entry points make
    ''' sure it ends with a backslash.
    ''' </summary>
    Public Shared destinationDirectory As String = "C:\"
    Private Shared CompressionType As FciCompression = FciCompression.MsZip
    ''' <summary>
    ''' Walks com_path recursively, adding each folder's files before descending into its
    ''' subfolders. sourcepath stays the root throughout, so every pathname is relative to it. A
    ''' folder that does not exist adds nothing.
    ''' </summary>
    Public Sub get_filelist(ByVal sourcepath As String, ByVal com_path As String, ByRef filelist As List(Of cabfileclass))
        Dim direc As DirectoryInfo = New DirectoryInfo(com_path)
        If direc.Exists Then
            Dim depinfo() As FileInfo = direc.GetFiles
            Dim efp As cabfileclass
            For Each dp As FileInfo In depinfo
                efp = New cabfileclass
                efp.filename = dp.FullName
                ' Derives the entry's folder relative to the root, lowercased. For example, root
                ' "C:\Data" and file "C:\Data\Sub\A.txt" give "\sub\", which is trimmed below to
                ' "sub". Files directly in the root end with an empty pathname.
                efp.pathname = dp.FullName.Substring(0, dp.FullName.Length - dp.Name.Length).ToLower.Replace(sourcepath.ToLower, "")
                If efp.pathname.StartsWith("\") Then
                    efp.pathname = efp.pathname.Substring(1, efp.pathname.Length - 1)
                End If
                If efp.pathname.EndsWith("\") Then
                    efp.pathname = efp.pathname.Substring(0, efp.pathname.Length - 1)
                End If
                filelist.Add(efp)
            Next
            Dim depdir() As DirectoryInfo = direc.GetDirectories
            For Each dd As DirectoryInfo In depdir
                get_filelist(sourcepath, dd.FullName, filelist)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Stores entries by file name only, with no folder, and always writes "temp.cab" into
    ''' destinationDirectory.
    ''' </summary>
    Public Function doFciTest(ByVal filelist As List(Of String)) As Boolean
        If Not OK Then
            Return False
        End If
        ' -- Initialize state for cabinet-complete callbacks.
        '
        ' -- Callbacks can be used to track progress.
        ' -- Initialize client state:
        Dim clientState As New ClientState
        clientState.totalCompressedSize = 0
        clientState.totalUncompressedSize = 0
        '
        ' -- Use try/catch to capture any exceptions generated
        ' -- during compression.
        '

        Dim retVal As Boolean = True

        ' -- Initialize CabCompressor object.  This will
        ' -- open a cab file for compression.
        Dim cabComp As New CabCompressor()
        Try
            ' -- Initialize cabinet parameters:
            setCabParameters(cabComp)

            ' -- Set user-data.  This value is passed to
            ' -- callback methods.  You can use it to store state
            ' -- information specific to your application and
            ' -- thread-safe.
            cabComp.UserData = clientState

            ' -- Set CabCompressor event handlers then add files.
            AddHandler cabComp.NextCabinet, AddressOf cabComp_NextCabinet
            AddHandler cabComp.FilePlaced, AddressOf cabComp_FilePlaced
            AddHandler cabComp.FileAdded, AddressOf cabComp_FileAdded
            AddHandler cabComp.FolderComplete, AddressOf cabComp_FolderComplete
            AddHandler cabComp.CabinetComplete, AddressOf cabComp_CabinetComplete

            Dim filename As String

            ' -- Add files to the cabinet:

            For Each cabFile In filelist
                If cabFile = DesHelper.FolderSplitChar Then
                    ' -- Flush the current folder so we have an
                    ' -- entirely new sequence of bytes compressed
                    ' -- beginning at the current position in the file stream.
                    cabComp.FlushFolder()
                Else
                    filename = Path.GetFileName(cabFile)
                    cabComp.AddFile(cabFile, filename, False, CompressionType)
                End If
            Next


            ' -- Flush the cabinet, which will complete the compression process.
            cabComp.FlushCabinet()

        Catch ex As Exception
            ' Exceptions are only written to the console and turned into False. The Finally still
            ' disposes the compressor.
            Console.WriteLine(ex)
            retVal = False
        Finally
            ' -- Dispose of cabComp.
            cabComp.Dispose()
        End Try

        Return retVal
    End Function
    ''' <summary>
    ''' Places every entry under the same pathname inside the cabinet. An empty pathname keeps them
    ''' at the root.
    ''' </summary>
    Public Function doFciTest(ByVal filelist As List(Of String), ByVal pathname As String, ByVal cabname As String) As Boolean
        If Not OK Then
            Return False
        End If
        ' -- Initialize state for cabinet-complete callbacks.
        '
        ' -- Callbacks can be used to track progress.
        ' -- Initialize client state:
        Dim clientState As New ClientState
        clientState.totalCompressedSize = 0
        clientState.totalUncompressedSize = 0
        '
        ' -- Use try/catch to capture any exceptions generated
        ' -- during compression.
        '

        Dim retVal As Boolean = True

        ' -- Initialize CabCompressor object.  This will
        ' -- open a cab file for compression.
        Dim cabComp As New CabCompressor()
        Try
            ' -- Initialize cabinet parameters:
            setCabParameters(cabComp, cabname)

            ' -- Set user-data.  This value is passed to
            ' -- callback methods.  You can use it to store state
            ' -- information specific to your application and
            ' -- thread-safe.
            cabComp.UserData = clientState

            ' -- Set CabCompressor event handlers then add files.
            AddHandler cabComp.NextCabinet, AddressOf cabComp_NextCabinet
            AddHandler cabComp.FilePlaced, AddressOf cabComp_FilePlaced
            AddHandler cabComp.FileAdded, AddressOf cabComp_FileAdded
            AddHandler cabComp.FolderComplete, AddressOf cabComp_FolderComplete
            AddHandler cabComp.CabinetComplete, AddressOf cabComp_CabinetComplete

            Dim filename As String

            ' -- Add files to the cabinet:

            For Each cabFile In filelist
                If cabFile = DesHelper.FolderSplitChar Then
                    ' -- Flush the current folder so we have an
                    ' -- entirely new sequence of bytes compressed
                    ' -- beginning at the current position in the file stream.
                    cabComp.FlushFolder()
                Else
                    filename = Path.GetFileName(cabFile)
                    If pathname.Length > 0 Then
                        ' For example, pathname "docs" and source "C:\x\a.txt" give the entry name
                        ' "docs\a.txt".
                        filename = pathname & "\" & filename
                    End If
                    cabComp.AddFile(cabFile, filename, False, CompressionType)
                End If
            Next


            ' -- Flush the cabinet, which will complete the compression process.
            cabComp.FlushCabinet()

        Catch ex As Exception
            Console.WriteLine(ex)
            retVal = False
        Finally
            ' -- Dispose of cabComp.
            cabComp.Dispose()
        End Try

        Return retVal
    End Function
    ''' <summary>
    ''' This is the overload used by cab_compressor. Each cabfileclass carries its own folder, so
    ''' the cabinet mirrors the source tree.
    ''' </summary>
    Public Function doFciTest(ByVal filelist As List(Of cabfileclass), ByVal cabname As String) As Boolean
        If Not OK Then
            Return False
        End If
        ' -- Initialize state for cabinet-complete callbacks.
        '
        ' -- Callbacks can be used to track progress.
        ' -- Initialize client state:
        Dim clientState As New ClientState
        clientState.totalCompressedSize = 0
        clientState.totalUncompressedSize = 0
        '
        ' -- Use try/catch to capture any exceptions generated
        ' -- during compression.
        '

        Dim retVal As Boolean = True

        ' -- Initialize CabCompressor object.  This will
        ' -- open a cab file for compression.
        Dim cabComp As New CabCompressor()
        Try
            ' -- Initialize cabinet parameters:
            setCabParameters(cabComp, cabname)

            ' -- Set user-data.  This value is passed to
            ' -- callback methods.  You can use it to store state
            ' -- information specific to your application and
            ' -- thread-safe.
            cabComp.UserData = clientState

            ' -- Set CabCompressor event handlers then add files.
            AddHandler cabComp.NextCabinet, AddressOf cabComp_NextCabinet
            AddHandler cabComp.FilePlaced, AddressOf cabComp_FilePlaced
            AddHandler cabComp.FileAdded, AddressOf cabComp_FileAdded
            AddHandler cabComp.FolderComplete, AddressOf cabComp_FolderComplete
            AddHandler cabComp.CabinetComplete, AddressOf cabComp_CabinetComplete

            Dim filename As String

            ' -- Add files to the cabinet:

            For Each cabFile In filelist
                ' An entry equal to DesHelper.FolderSplitChar is a marker, not a file; it starts a
                ' new compression folder.
                If cabFile.filename = DesHelper.FolderSplitChar Then
                    ' -- Flush the current folder so we have an
                    ' -- entirely new sequence of bytes compressed
                    ' -- beginning at the current position in the file stream.
                    cabComp.FlushFolder()
                Else
                    filename = Path.GetFileName(cabFile.filename)
                    If cabFile.pathname.Length > 0 Then
                        filename = cabFile.pathname & "\" & filename
                    End If
                    cabComp.AddFile(cabFile.filename, filename, False, CompressionType)
                End If
            Next


            ' -- Flush the cabinet, which will complete the compression process.
            cabComp.FlushCabinet()

        Catch ex As Exception
            Console.WriteLine(ex)
            retVal = False
        Finally
            ' -- Dispose of cabComp.
            cabComp.Dispose()
        End Try

        Return retVal
    End Function
    ''' <summary>
    ''' Only the two-argument form sets a chosen name; this one writes "temp.cab". CabPath is read
    ''' from the shared destinationDirectory at call time.
    ''' </summary>
    Private Shared Sub setCabParameters(ByVal cabComp As CabCompressor)
        ' -- General:

        ' -- No restrictions on cabinet size.
        cabComp.CabInfo.MaxCabinetSize = Int32.MaxValue

        ' -- 900 KB maximum folder size.
        cabComp.CabInfo.MaxFolderSize = 900000

        ' -- No reserved areas.
        cabComp.CabInfo.HeaderReserve = 0
        cabComp.CabInfo.FolderReserve = 0
        cabComp.CabInfo.DataReserve = 0

        ' -- Disk:

        ' -- Set cabinet number.
        cabComp.CabInfo.CabinetNumber = 1

        ' -- Specify 0 for the disk number.
        cabComp.CabInfo.DiskNumber = 0

        ' -- Cabinet set ID.
        cabComp.CabInfo.SetId = 12345

        ' -- Disk name.
        cabComp.CabInfo.DiskName = "Disk #1"

        ' -- Cab file path.
        cabComp.CabInfo.CabPath = destinationDirectory
        cabComp.CabInfo.CabName = "temp.cab"
    End Sub
    Private Shared Sub setCabParameters(ByVal cabComp As CabCompressor, ByVal cabName As String)
        ' -- General:

        ' -- No restrictions on cabinet size.
        cabComp.CabInfo.MaxCabinetSize = Int32.MaxValue

        ' -- 900 KB maximum folder size.
        cabComp.CabInfo.MaxFolderSize = 900000

        ' -- No reserved areas.
        cabComp.CabInfo.HeaderReserve = 0
        cabComp.CabInfo.FolderReserve = 0
        cabComp.CabInfo.DataReserve = 0

        ' -- Disk:

        ' -- Set cabinet number.
        cabComp.CabInfo.CabinetNumber = 1

        ' -- Specify 0 for the disk number.
        cabComp.CabInfo.DiskNumber = 0

        ' -- Cabinet set ID.
        cabComp.CabInfo.SetId = 12345

        ' -- Disk name.
        cabComp.CabInfo.DiskName = "Disk #1"

        ' -- Cab file path.
        cabComp.CabInfo.CabPath = destinationDirectory
        cabComp.CabInfo.CabName = cabName
    End Sub
    Private Shared Function storeCabName(ByVal iCab As String) As String
        Return String.Format("{0}.cab", iCab)
    End Function
    Private Shared Function storeCabName(ByVal iCab As Integer) As String
        Return String.Format("{0}.cab", iCab)
    End Function
    ''' <summary>
    ''' Names each further cabinet after its number, so cabinet 2 becomes "2.cab" in the same
    ''' CabPath. Setting True lets compression continue.
    ''' </summary>
    Public Shared Sub cabComp_NextCabinet(ByVal sender As Object, ByVal e As NextCabinetEventArgs)
        Dim cabName As String = storeCabName(e.CabInfo.CabinetNumber)

        e.CabInfo.CabName = cabName
        e.Result = True
    End Sub

    Public Shared Sub cabComp_FilePlaced(ByVal sender As Object, ByVal e As FilePlacedEventArgs)
        Console.WriteLine("-- FilePlaced: File#""{0}"", Size: {1}, Cabinet:{2}", e.FileName, e.FileSize, e.CabInfo.CabName)

        ' Both branches set 0; a continued file is only reported.
        If e.Continuation Then
            Console.WriteLine("---- The file is continued from a previous cabinet")
            e.Result = 0
            Return
        End If
        e.Result = 0
    End Sub

    ''' <summary>
    ''' Totals accumulate in the ClientState passed through UserData, so they are kept per doFciTest
    ''' call. Both are Integer and cannot count past Int32.MaxValue bytes.
    ''' </summary>
    Public Shared Sub cabComp_FileAdded(ByVal sender As Object, ByVal e As ProgressEventArgs)
        ' -- Track the total number of compressed/uncompressed
        ' -- bytes added.
        ' -- User state is of type ClientState.
        Dim clientState As ClientState = CType(e.UserData, ClientState)
        clientState.totalCompressedSize += e.CompressedBlockSize
        clientState.totalUncompressedSize += e.UncompressedBlockSize

        Console.Write("Compressed {0} bytes into {1} bytes.", clientState.totalUncompressedSize, clientState.totalCompressedSize)

        e.Result = 0
    End Sub

    Public Shared Sub cabComp_FolderComplete(ByVal sender As Object, ByVal e As ProgressEventArgs)
        Dim percentComplete As Integer = GetPercentage(e.FolderBytesCopied, e.FolderSize)
        Console.Write("Folder complete.  {0} % of files flushed to disk.", percentComplete)

        e.Result = 0
    End Sub

    ''' <summary>
    ''' Integer division truncates: 450000 of 900000 gives 50, and 899999 gives 99. A zero total
    ''' yields 0 instead of dividing by zero.
    ''' </summary>
    Private Shared Function GetPercentage(ByVal a As Integer, ByVal b As Integer) As Integer
        If b = 0 Then
            Return 0
        End If
        Return a * 100 \ b
    End Function

    Public Shared Sub cabComp_CabinetComplete(ByVal sender As Object, ByVal e As ProgressEventArgs)
        Console.Write("Cabinet complete.  Estimated size: {0}.  Actual size: {1}.", e.EstimatedCabSize, e.ActualCabSize)
        e.Result = 0
    End Sub

    ''' <summary>
    ''' A fresh instance per doFciTest call keeps running totals from carrying over between
    ''' archives.
    ''' </summary>
    Friend Class ClientState
        Friend totalCompressedSize As Integer
        Friend totalUncompressedSize As Integer
    End Class

    ''' <summary>
    ''' Returns False when not activated, when the file is not a cabinet, or when extraction reports
    ''' an error. Extracted files go under destinationDirectory.
    ''' </summary>
    Public Function doFdiTest(ByVal cabinetFullPath As String) As Boolean
        If Not OK Then
            Return False
        End If
        ' -- Use a Using block to ensure the CabDecompressor object
        ' -- is disposed.
        Using cabDecomp As New CabDecompressor()
            ' -- Connect event handlers to the notification
            ' -- events from fdi.dll.
            AddHandler cabDecomp.NotifyCabinetInfo, AddressOf decomp_NotifyCabinetInfo
            AddHandler cabDecomp.NotifyPartialFile, AddressOf decomp_NotifyPartialFile
            AddHandler cabDecomp.NotifyCopyFile, AddressOf decomp_NotifyCopyFile
            AddHandler cabDecomp.NotifyCloseFile, AddressOf decomp_NotifyCloseFile
            AddHandler cabDecomp.NotifyEnumerate, AddressOf decomp_NotifyEnumerate
            AddHandler cabDecomp.NotifyNextCabinet, AddressOf decomp_NotifyNextCabinet

            ' -- To retrieve information about a cabinet, 
            ' -- call CabDecompressor.IsCabinetFile.
            ' -- The cabInfo parameter is filled in with information
            ' -- about the cabinet.
            Dim cabInfo As New FdiCabinetInfo()
            ' The stream is closed at the end of this block, before ExtractFiles opens the cabinet
            ' again by path.
            Using strm As New FileStream(cabinetFullPath, FileMode.Open, FileAccess.Read)
                If Not cabDecomp.IsCabinetFile(strm, cabInfo) Then
                    Console.WriteLine("Not a cabinet file")
                    Return False
                End If
            End Using

            Dim cabinetFilename As String
            cabinetFilename = System.IO.Path.GetFileName(cabinetFullPath)

            Dim targetDirectory As String
            targetDirectory = System.IO.Path.GetDirectoryName(cabinetFullPath)
            If targetDirectory <> String.Empty Then
                targetDirectory &= System.IO.Path.DirectorySeparatorChar
            End If

            ' -- Extract all files:
            If Not cabDecomp.ExtractFiles(cabinetFullPath) Then
                Console.WriteLine("Error extracting files: Error code: {0}", cabDecomp.ErrorInfo.FdiErrorCode)
                Return False
            End If
            Return True
        End Using
    End Function
    Public Shared Sub decomp_NotifyCabinetInfo(ByVal sender As Object, ByVal e As NotifyEventArgs)
        ' -- Return Value
        ' 0 - Continue
        e.Result = 0
    End Sub
    Public Shared Sub decomp_NotifyPartialFile(ByVal sender As Object, ByVal e As NotifyEventArgs)
        Console.WriteLine("- Partial file: ""{0}"", ""{1}"", Cabinet: {2}", e.args.str1, e.args.str2, e.args.CabinetPathName)

        e.Result = 0
    End Sub
    ''' <summary>
    ''' Returning 0 skips the entry. Entries whose path falls outside destinationDirectory are
    ''' skipped this way.
    ''' </summary>
    Public Shared Sub decomp_NotifyCopyFile(ByVal sender As Object, ByVal e As NotifyEventArgs)
        '
        ' -- Return Value
        ' 0 - Skip the file
        ' 1 - Success.  User filedata buffer contains the FileHandle.
        '     Machine-native integer.
        ' 2 - Success.  User filedata buffer contains a pointer
        '     to a pointer to the allocated memory block.
        '     If the allocated size is > (64kb - 32 bytes), this
        '     is basically the same as returning FALSE.
        Dim resultString As String = "1"
        If resultString = "1" Then
            Dim fileDescriptor As Integer = 0

            ' -- Get a handle to the file.
            Dim targetPath As String = GetTargetPath(e.args.str1)
            If targetPath Is Nothing Then
                e.Result = 0
                Return
            End If
            ' An entry stored with its folder ("sub\a.txt") needs that folder under the target.
            Directory.CreateDirectory(Path.GetDirectoryName(targetPath))
            ' FileMode.Create overwrites an existing file of the same name. The returned handle is
            ' passed back as the result and later arrives in decomp_NotifyCloseFile.
            Dim hFile As IntPtr = CabIO.FileOpen(targetPath, FileAccess.Write, FileShare.ReadWrite, FileMode.Create, fileDescriptor)

            ' -- This is a machine-native integer (i.e., a pointer-sized integer).
            e.Result = CInt(hFile)
        Else
            e.Result = 0
        End If
    End Sub
    ''' <summary>
    ''' Resolves a cabinet entry name to a full path under destinationDirectory and returns Nothing
    ''' when it would land elsewhere or cannot be resolved. For example, with "C:\out\" the entry
    ''' "sub\a.txt" gives "C:\out\sub\a.txt", while "..\a.txt" resolves to "C:\a.txt" and is
    ''' refused.
    ''' </summary>
    Private Shared Function GetTargetPath(ByVal entryName As String) As String
        Try
            ' An empty destinationDirectory falls back to the current directory.
            Dim baseDir As String = Path.GetFullPath(If(String.IsNullOrEmpty(destinationDirectory), ".", destinationDirectory))
            ' The trailing separator makes the prefix test below match whole folder names, so
            ' "C:\out" does not accept "C:\output\a.txt".
            If Not baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                baseDir &= Path.DirectorySeparatorChar
            End If
            Dim fullPath As String = Path.GetFullPath(Path.Combine(baseDir, entryName))
            If Not fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
                Return Nothing
            End If
            Return fullPath
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The handle is closed before the path check, so it is released even when metadata is not
    ''' applied. Returning 1 keeps extraction going.
    ''' </summary>
    Public Shared Sub decomp_NotifyCloseFile(ByVal sender As Object, ByVal e As NotifyEventArgs)
        Dim targetPath As String = GetTargetPath(e.args.str1)

        ' -- Close the file.
        Dim processIdentifier As Integer = 0
        CabIO.FileClose(e.args.FileHandle, processIdentifier, Nothing)
        If targetPath Is Nothing Then
            e.Result = 1
            Return
        End If

        ' -- Set FileInfo fields:
        Dim dt As DateTime
        ' The entry's stored DOS date and time become both the creation and the last-write time.
        dt = FCntl.DateTimeFromDosDateTime(e.args.FileDate, e.args.FileTime)
        System.IO.File.SetCreationTime(targetPath, dt)
        System.IO.File.SetLastWriteTime(targetPath, dt)
        Dim attr As System.IO.FileAttributes
        attr = FCntl.FileAttributesFromFAttrs(e.args.FileAttributes)
        System.IO.File.SetAttributes(targetPath, attr)
        ' -- Return value:
        ' 0 - abort, return failure
        ' 1 - Success, continue
        e.Result = 1
    End Sub
    Public Shared Sub decomp_NotifyNextCabinet(ByVal sender As Object, ByVal e As NotifyEventArgs)
        '
        ' -- Return value:
        ' 0 - Continue, no error
        e.Result = 0
    End Sub
    Public Shared Sub decomp_NotifyEnumerate(ByVal sender As Object, ByVal e As NotifyEventArgs)
    End Sub

End Class

''' <summary>
''' filename is the full source path. pathname is the lowercased folder inside the cabinet, without
''' a leading or trailing backslash, and empty for files in the root.
''' </summary>
Public Class cabfileclass
    Public filename As String = ""
    Public pathname As String = ""
End Class
End Namespace
