' Tracks the exam answer files a student works on, grouped by question type, and packs them into a
' cabinet archive. AddSortedDict records each question with its backup and student file paths and
' its file times and size. checkdir later scans one type's entries and reports changed ones
' through a shared delegate. makecab rebuilds a temporary folder, raises onpack once per stored
' type so packti copies that type's files into it, and then archives the folder. Option Compare
' Text makes the string tests in getsubdir callers and getfromdir case-insensitive. Watcher is a
' separate FileSystemWatcher setup that shows a message box for each changed file.
Option Compare Text
Imports System.IO

Partial Public Class kaoshifile
    Implements Inkaoshifile

    Public SourcePath As String
    Public cabtempfile As String
    Public TempPath As String
    ''' <summary>
    ''' Outer key is the type as getsubdir normalizes it, iterated in ascending order. Inner key is
    ''' the question id passed to AddSortedDict.
    ''' </summary>
    Public SortedDict As New SortedDictionary(Of Integer, Dictionary(Of String, kaoshidetail))

    ''' <summary>
    ''' Qid receives the dictionary key, and filename receives the full .bp name. Both paths share
    ''' the same type subfolder, under the backup and student roots.
    ''' </summary>
    Private Function inikaoshidetail(dirname As String, Qid As String, filename As String, HtmlId As String) As kaoshidetail
        Dim mykaoshidetail As New kaoshidetail
        mykaoshidetail.Qid = Qid
        mykaoshidetail.IsUpdate = False
        mykaoshidetail.HtmlId = HtmlId
        mykaoshidetail.BpFileName = Path.Combine(Path.Combine(mykaoshi.tempStuSpecialdir, dirname), filename)
        mykaoshidetail.StuFileName = Path.Combine(Path.Combine(mykaoshi.studnetfolder, dirname), filename)
        Dim finfo As New FileInfo(mykaoshidetail.BpFileName)
        ' If the backup file is missing, reading Length throws after both time stamps are added,
        ' so Size is left out. A failed Add has the same effect on the entries after it. The
        ' detail is still returned either way.
        Try
            mykaoshidetail.FileAtt.Add("_lastwd", finfo.LastWriteTime.ToString("yyyy-MM-dd HH:mm:ss.fff"))
            mykaoshidetail.FileAtt.Add("_lastwd2", finfo.LastWriteTime.ToString("yyyy-MM-dd HH:mm:ss.fff"))
            mykaoshidetail.FileAtt.Add("Size", finfo.Length)
        Catch ex As Exception
        End Try
        Return mykaoshidetail
    End Function

    ''' <summary>
    ''' Example: a word2003 type with filename "12" is stored under the word2010 key with BpFileName
    ''' tempStuSpecialdir\word2010\12a.bp. An unknown type gives an empty subfolder and adds
    ''' nothing. Adding the same filename twice under one type throws inside Add, is swallowed, and
    ''' keeps the first entry.
    ''' </summary>
    Public Sub AddSortedDict(filetype As Integer, filename As String, HtmlId As String)
        Try
            Dim subdirname As String
            ' filetype is passed ByRef, so the 2003 variants are folded into their 2010 value
            ' before it is used as the key.
            subdirname = getsubdir(filetype)
            If subdirname <> "" Then
                If SortedDict.ContainsKey(filetype) Then


                Else
                    SortedDict.Add(filetype, New Dictionary(Of String, kaoshidetail))
                End If
                SortedDict(filetype).Add(filename, inikaoshidetail(subdirname, filename, getwholefile(filetype, filename), HtmlId))
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Only word, excel and ppt types get a name, with the letter a, b or c after the id. Every
    ''' other type yields an empty name.
    ''' </summary>
    Private Function getwholefile(keyvalue As Long, qid As String) As String
        getwholefile = ""
        If keyvalue = encryption.shititype.word2003 Or keyvalue = encryption.shititype.word2010 Then
            getwholefile = qid + "a.bp"
        ElseIf keyvalue = encryption.shititype.excel2003 Or keyvalue = encryption.shititype.excel2010 Then
            getwholefile = qid + "b.bp"
        ElseIf keyvalue = encryption.shititype.ppt2003 Or keyvalue = encryption.shititype.ppt2010 Then
            getwholefile = qid + "c.bp"
        End If
    End Function
    ''' <summary>
    ''' Besides returning the subfolder name, this rewrites keyvalue to the canonical type of its
    ''' group. bq and access2010 share the "bq" folder but keep their own values.
    ''' </summary>
    Private Function getsubdir(ByRef keyvalue As Long) As String
        getsubdir = ""
        If keyvalue = encryption.shititype.word2003 Or keyvalue = encryption.shititype.word2010 Then
            getsubdir = "word2010"
            keyvalue = encryption.shititype.word2010
        ElseIf keyvalue = encryption.shititype.excel2003 Or keyvalue = encryption.shititype.excel2010 Then
            getsubdir = "excel2010"
            keyvalue = encryption.shititype.excel2010
        ElseIf keyvalue = encryption.shititype.ppt2003 Or keyvalue = encryption.shititype.ppt2010 Then
            getsubdir = "ppt2010"
            keyvalue = encryption.shititype.ppt2010
        ElseIf keyvalue = encryption.shititype.windows Or keyvalue = encryption.shititype.internet Then
            getsubdir = "windows"
            keyvalue = encryption.shititype.windows
        ElseIf keyvalue = encryption.shititype.bq Or keyvalue = encryption.shititype.access2010 Then
            getsubdir = "bq"
        End If
    End Function
    ''' <summary>
    ''' Inverse of getsubdir's folder names. Any other name returns 0.
    ''' </summary>
    Private Function getfromdir(subdirname As String) As encryption.shititype
        getfromdir = 0
        If subdirname = "word2010" Then
            getfromdir = encryption.shititype.word2010
        ElseIf subdirname = "excel2010" Then
            getfromdir = encryption.shititype.excel2010
        ElseIf subdirname = "ppt2010" Then
            getfromdir = encryption.shititype.ppt2010
        ElseIf subdirname = "windows" Then
            getfromdir = encryption.shititype.windows
        ElseIf subdirname = "bq" Then
            getfromdir = encryption.shititype.bq
        End If
    End Function
    ''' <summary>
    ''' The keys are copied into an ArrayList first, so writing back through the indexer does not
    ''' disturb the loop's enumeration. For each entry whose FileChange is above zero, the delegate
    ''' gets the HtmlId with "1" when the value is 1 and "0" otherwise. Any exception ends the scan
    ''' silently.
    ''' </summary>
    Public Sub checkdir(dirname As String)
        Dim ftype As encryption.shititype = getfromdir(dirname)
        If SortedDict.ContainsKey(ftype) Then
            Try
                Dim al As New ArrayList(SortedDict(ftype).Keys)
                For i As Integer = 0 To al.Count - 1
                    Dim key As String = al(i)
                    Dim kaoshidetail As kaoshidetail = SortedDict(ftype)(key)
                    Dim changebyte As Byte = kaoshidetail.FileChange
                    If changebyte > 0 Then
                        SortedDict(ftype)(key) = kaoshidetail
                        WinDeleGate.WinDG.MeInvoke.Invoke(kaoshidetail.HtmlId, IIf(changebyte = 1, 1, 0).ToString)
                    End If
                Next
            Catch ex As Exception

            End Try
        End If


    End Sub

    Public Function checkfile(dirname As String) As Boolean Implements Inkaoshifile.checkfile

    End Function
    ''' <summary>
    ''' Runs for each type raised by makecab. Office types copy one .bp file per stored question
    ''' from the student folder into the matching subfolder of the archive folder. windows and
    ''' internet copy the whole windows folder. bq and access2010 copy nothing.
    ''' </summary>
    Private Sub packti(KeyValue As KeyValuePair(Of Integer, Dictionary(Of String, kaoshidetail)), cabtempfolder As String) Handles Me.onpack
        Dim subdir As String = ""
        Dim sourcenamepath As String
        Dim filename As String
        Dim filetype As Integer = KeyValue.Key
        Select Case filetype
            Case encryption.shititype.word2003, encryption.shititype.excel2003, encryption.shititype.ppt2003, encryption.shititype.word2010, encryption.shititype.excel2010, encryption.shititype.ppt2010
                subdir = getsubdir(filetype)
                sourcenamepath = String.Format("{0}\{1}", mykaoshi.studnetfolder, subdir)
                For Each kaoshidetail As KeyValuePair(Of String, testxml.kaoshidetail) In KeyValue.Value
                    filename = getwholefile(filetype, kaoshidetail.Value.Qid)
                    fileoperate.copyfile(sourcenamepath, Path.Combine(cabtempfolder, subdir), filename, Nothing)
                Next
            Case encryption.shititype.windows, encryption.shititype.internet
                subdir = getsubdir(filetype)
                sourcenamepath = String.Format("{0}\{1}", mykaoshi.studnetfolder, subdir)
                fileoperate.copydirectories(sourcenamepath, Path.Combine(cabtempfolder, subdir), Nothing)
            Case encryption.shititype.bq
            Case encryption.shititype.access2010
        End Select
    End Sub
    ''' <summary>
    ''' Private event implementing the interface event. RaiseEvent in makecab reaches packti through
    ''' its Handles clause.
    ''' </summary>
    Private Event onpack(KeyValue As KeyValuePair(Of Integer, Dictionary(Of String, kaoshidetail)), cabtempfolder As String) Implements Inkaoshifile.onpack
    ''' <summary>
    ''' Example: tempname "t1" builds tempStuSpecialdir\t1 and archives it to
    ''' tempStuSpecialdir\t1.cab. The folder is deleted and recreated first so no files from an
    ''' earlier run are packed. Folder errors are swallowed.
    ''' </summary>
    Public Function makecab(tempname As String, makeanyfiletocab As Makeanyfiletocab) As Boolean
        Dim destinationfolder As String = String.Format("{0}\{1}", mykaoshi.tempStuSpecialdir, tempname)
        Dim cabfilename As String = String.Format("{0}\{1}{2}", mykaoshi.tempStuSpecialdir, tempname, ".cab")
        Dim str As String = ""
        Try
            If IO.Directory.Exists(destinationfolder) Then
                IO.Directory.Delete(destinationfolder, True)
            End If
            IO.Directory.CreateDirectory(destinationfolder)

        Catch ex As Exception

        End Try
        For Each kaodic As KeyValuePair(Of Integer, Dictionary(Of String, kaoshidetail)) In SortedDict
            RaiseEvent onpack(kaodic, destinationfolder)
        Next

        ' The caller's callback runs after all typed files are copied, so it can add extra files
        ' before archiving.
        makeanyfiletocab(destinationfolder)
        If CabTools.cabfile(destinationfolder, cabfilename) Then
            str = "打包完毕"
            Return True

        Else
            str = "打包出错"
            ' When archiving fails, the folder is reset to empty.
            Try
                If IO.Directory.Exists(destinationfolder) Then
                    IO.Directory.Delete(destinationfolder, True)
                End If
                IO.Directory.CreateDirectory(destinationfolder)

            Catch ex As Exception

            End Try
        End If
    End Function

End Class
Public Class Watcher

    ''' <summary>
    ''' Shared, so every Watcher instance configures and reports through the same watcher.
    ''' </summary>
    Private Shared fsWatcher As FileSystemWatcher = New FileSystemWatcher()

    Public Sub Main()
        Run()
    End Sub
    Public Sub stopwatch()
        stopw()
    End Sub
    <System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
    Private Shared Sub Run()
        Dim args As String() = Environment.GetCommandLineArgs()
        args = {"-w", "e:\temp"}
        If args.Length <> 2 Then
            Console.WriteLine("请输入路径")
            Return
        End If

        fsWatcher.Path = args(1)


        ' Only Changed is handled, so these filters matter only as far as they raise Changed
        ' events for writes, access times and name changes.
        fsWatcher.NotifyFilter = (NotifyFilters.LastAccess Or NotifyFilters.LastWrite Or NotifyFilters.FileName Or NotifyFilters.DirectoryName)

        fsWatcher.Filter = "*.*"


        ' Events from every folder below the watched path are reported too.
        fsWatcher.IncludeSubdirectories = True


        AddHandler fsWatcher.Changed, AddressOf OnChanged

        ' Events start only after this, once the path, filters and handler are in place.
        fsWatcher.EnableRaisingEvents = True

    End Sub
    <System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
    Private Shared Sub stopw()
    End Sub
    Private Shared Sub OnChanged(source As Object, e As FileSystemEventArgs)
        ' ChangeType is concatenated as its numeric enum value.
        MsgBox("File: " & e.FullPath & " " & e.ChangeType)

    End Sub

    Private Shared Sub OnRenamed(source As Object, e As RenamedEventArgs)

    End Sub
End Class
