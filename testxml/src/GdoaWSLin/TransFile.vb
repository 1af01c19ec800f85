Option Compare Text
Imports System.Net
Imports System.Text

Namespace Global.GdoaWSLin.File
    ''' <summary>How far an upload has got, in percent.</summary>
    Public Class MW_JinduEventArgs
        Inherits EventArgs
        Public jindu As Integer
        Public Sub New(ByVal _jindu As Integer)
            jindu = _jindu
        End Sub
    End Class

    ''' <summary>
    ''' Uploads one file in chunks of at most blocksize bytes. Each chunk is one HTTP POST of its
    ''' bytes (application/octet-stream) to the url, with these query fields: transcode, sys,
    ''' param, name (savename, or the file's own name when savename is empty), index (from 0),
    ''' count (chunks in all, at least 1, so an empty file is one empty chunk), offset and size
    ''' (the whole file's length). The chunks go in order.
    ''' </summary>
    Public Class TransFile
        Public Event JinduChanged(ByVal sender As Object, ByVal e As MW_JinduEventArgs)
        Private _filepath As String
        Private _param As String
        Private _savename As String
        Private _blocksize As Integer

        Public Sub New(ByVal filepath As String, ByVal param As String, ByVal savename As String, ByVal blocksize As Integer)
            _filepath = filepath
            _param = param
            _savename = savename
            _blocksize = blocksize
        End Sub

        ''' <summary>
        ''' Sends the file and returns the reply text (UTF-8) to its last chunk. A reply status
        ''' other than success throws a WebException, and the chunks after it are not sent.
        ''' JinduChanged is raised after each chunk.
        ''' </summary>
        Public Function transferringSys(ByVal transcode As String, ByVal url As String, ByVal syscode As String) As String
            Dim size As Long = New IO.FileInfo(_filepath).Length
            Dim count As Integer = CInt(Math.Max(1, Math.Ceiling(size / _blocksize)))
            Dim name As String = If(_savename = "", IO.Path.GetFileName(_filepath), _savename)
            Dim reply As String = ""
            Using fs As New IO.FileStream(_filepath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                For index As Integer = 0 To count - 1
                    Dim offset As Long = CLng(index) * _blocksize
                    Dim chunk(CInt(Math.Min(_blocksize, size - offset)) - 1) As Byte
                    Dim got As Integer = 0
                    While got < chunk.Length
                        got += fs.Read(chunk, got, chunk.Length - got)
                    End While
                    Dim query As String = String.Format("transcode={0}&sys={1}&param={2}&name={3}&index={4}&count={5}&offset={6}&size={7}",
                        Uri.EscapeDataString(transcode), Uri.EscapeDataString(syscode), Uri.EscapeDataString(_param),
                        Uri.EscapeDataString(name), index, count, offset, size)
                    Using client As New WebClient
                        client.Headers(HttpRequestHeader.ContentType) = "application/octet-stream"
                        reply = Encoding.UTF8.GetString(client.UploadData(url & If(url.Contains("?"), "&", "?") & query, "POST", chunk))
                    End Using
                    RaiseEvent JinduChanged(Me, New MW_JinduEventArgs(CInt((index + 1) * 100 \ count)))
                Next
            End Using
            Return reply
        End Function
    End Class
End Namespace
