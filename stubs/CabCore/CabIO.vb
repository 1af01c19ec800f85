' Stands in for the file and date helpers of the cabinet library core (CabIO, FCntl) that wincab
' uses with the native cabinet.dll. Handles are numbers into a table of open streams, not OS handles.

Namespace Beldavia.CabDotNet

    Public NotInheritable Class CabIO
        Private Shared ReadOnly _files As New Dictionary(Of Integer, Stream)
        Private Shared _lastHandle As Integer

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Opens a file and returns its handle, or -1 with err set when it cannot be opened. When
        ''' writing, the folders of the name (cabinet entries use "\") are created first.
        ''' </summary>
        Public Shared Function FileOpen(ByVal fileName As String, ByVal access As FileAccess, ByVal share As FileShare, ByVal mode As FileMode, ByRef err As Integer) As IntPtr
            Try
                If access <> FileAccess.Read Then
                    Dim folder As String = Path.GetDirectoryName(fileName.Replace("\"c, Path.DirectorySeparatorChar))
                    If Not String.IsNullOrEmpty(folder) Then Directory.CreateDirectory(folder)
                End If
                Dim fs As New FileStream(fileName, mode, access, share)
                SyncLock _files
                    _lastHandle += 1
                    _files.Add(_lastHandle, fs)
                    err = 0
                    Return New IntPtr(_lastHandle)
                End SyncLock
            Catch ex As Exception
                err = ex.HResult
                Return New IntPtr(-1)
            End Try
        End Function

        ''' <summary>
        ''' Closes a handle from FileOpen: 0 when closed, -1 with err set for an unknown handle.
        ''' </summary>
        Public Shared Function FileClose(ByVal handle As IntPtr, ByRef err As Integer, ByVal userData As Object) As Integer
            If CloseIfOpen(handle) Then
                err = 0
                Return 0
            End If
            err = New ArgumentException().HResult
            Return -1
        End Function

        Friend Shared Function StreamOf(ByVal handle As IntPtr) As Stream
            Dim s As Stream = Nothing
            SyncLock _files
                _files.TryGetValue(handle.ToInt32(), s)
            End SyncLock
            Return s
        End Function

        Friend Shared Function CloseIfOpen(ByVal handle As IntPtr) As Boolean
            Dim s As Stream = Nothing
            SyncLock _files
                If Not _files.TryGetValue(handle.ToInt32(), s) Then Return False
                _files.Remove(handle.ToInt32())
            End SyncLock
            s.Close()
            Return True
        End Function
    End Class

    ''' <summary>
    ''' DOS date: bits 15-9 year from 1980, 8-5 month, 4-0 day. DOS time: bits 15-11 hour, 10-5
    ''' minute, 4-0 seconds / 2. Attributes: 1 read-only, 2 hidden, 4 system, &amp;H20 archive,
    ''' &amp;H40 run after extraction.
    ''' </summary>
    Public NotInheritable Class FCntl
        Private Sub New()
        End Sub

        ''' <summary>
        ''' An invalid DOS date gives 1980-01-01.
        ''' </summary>
        Public Shared Function DateTimeFromDosDateTime(ByVal dosDate As UShort, ByVal dosTime As UShort) As DateTime
            Try
                Return New DateTime(1980 + (dosDate >> 9), (dosDate >> 5) And &HF, dosDate And &H1F,
                                    dosTime >> 11, (dosTime >> 5) And &H3F, (dosTime And &H1F) * 2)
            Catch ex As ArgumentOutOfRangeException
                Return New DateTime(1980, 1, 1)
            End Try
        End Function

        Public Shared Function FileAttributesFromFAttrs(ByVal attrs As UShort) As FileAttributes
            Dim result As FileAttributes = 0
            If (attrs And 1) <> 0 Then result = result Or FileAttributes.ReadOnly
            If (attrs And 2) <> 0 Then result = result Or FileAttributes.Hidden
            If (attrs And 4) <> 0 Then result = result Or FileAttributes.System
            If (attrs And &H20) <> 0 Then result = result Or FileAttributes.Archive
            If result = 0 Then result = FileAttributes.Normal
            Return result
        End Function

        ''' <summary>
        ''' Times outside 1980-2107 are clamped to its ends.
        ''' </summary>
        Friend Shared Sub DosDateTimeFromDateTime(ByVal value As DateTime, ByRef dosDate As UShort, ByRef dosTime As UShort)
            If value.Year < 1980 Then value = New DateTime(1980, 1, 1)
            If value.Year > 2107 Then value = New DateTime(2107, 12, 31, 23, 59, 58)
            dosDate = CUShort(((value.Year - 1980) << 9) Or (value.Month << 5) Or value.Day)
            dosTime = CUShort((value.Hour << 11) Or (value.Minute << 5) Or (value.Second \ 2))
        End Sub

        Friend Shared Function FAttrsFromFileAttributes(ByVal attrs As FileAttributes, ByVal execute As Boolean) As UShort
            Dim result As Integer = 0
            If (attrs And FileAttributes.ReadOnly) <> 0 Then result = result Or 1
            If (attrs And FileAttributes.Hidden) <> 0 Then result = result Or 2
            If (attrs And FileAttributes.System) <> 0 Then result = result Or 4
            If (attrs And FileAttributes.Archive) <> 0 Then result = result Or &H20
            If execute Then result = result Or &H40
            Return CUShort(result)
        End Function
    End Class

End Namespace
