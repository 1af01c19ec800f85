Option Compare Text
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports testxml.appcom
Module encryption
    ''' <summary>
    ''' The caller passes a preallocated string as lpReturnedString, which the API fills in place
    ''' and ends with a null character.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" _
          (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Public keyname As String = "YOURKEY0"
    Private keyname1 As String = "YOURKEY1"
    Public urltextkey As String = "YOUR_URL_TEXT_KEY"
    Public textkey As String = "YOUR_TEXT_KEY"
    Public aes_header_text As String = "aes:"
    Public value As String
    Public winarray As New ArrayList
    Public webarray As New ArrayList
    Public kaoshirootnode As XmlElement
    Public sjdetailnode As XmlElement
    Public pptdbrootnode As XmlElement
    Public sttypenamenode As XmlElement
    ''' <summary>
    ''' Being a structure, files starts as Nothing; newfile must run before anything is added to it.
    ''' </summary>
    Public Structure bqti
        Dim qid As String
        Dim files As ArrayList
        Dim tino As Integer
        Public Sub newfile()
            files = New ArrayList
        End Sub
    End Structure
    Public Structure typetotm
        Dim id As Integer
        Dim tblname As String
        Sub New(ByVal _id As Integer, ByVal _tblname As String)
            Try
                id = _id
                tblname = _tblname
            Catch ex As Exception
            End Try
        End Sub
    End Structure
    ''' <summary>
    ''' Keeps id/table-name pairs in insertion order with no duplicate check, so gettblname returns
    ''' the first pair added for an id, or an empty string when none matches.
    ''' </summary>
    Public Class cls_typetotm
        Dim typetbl As ArrayList
        Public Sub New()
            typetbl = New ArrayList
        End Sub
        Public Sub setidtotbl(ByVal id As Integer, ByVal tblname As String)
            Try
                Dim tpo As New typetotm(id, tblname)
                typetbl.Add(tpo)
            Catch ex As Exception
            End Try
        End Sub
        Public Function gettblname(ByVal id As Integer) As String
            For i As Integer = 0 To typetbl.Count - 1
                Dim t As typetotm = typetbl(i)
                If t.id = id Then
                    Return t.tblname
                End If
            Next
            Return ""
        End Function
    End Class
    Public Enum shititype
        windows = 7
        internet = 11
        word2003 = 8
        word2010 = 15
        excel2003 = 9
        excel2010 = 16
        ppt2003 = 10
        ppt2010 = 17
        bq = 12
        access2010 = 21
        word2016 = 24
        excel2016 = 25
        ppt2016 = 26
    End Enum
    ''' <summary>
    ''' Recurses depth first, removing each subfolder's files and then the subfolder itself before
    ''' the parent. Files lying directly in folder are not removed here, so folder must already hold
    ''' none or Directory.Delete throws; every exception is swallowed.
    ''' </summary>
    Sub deletedir(ByVal folder As String)
        Try
            Dim tempdirarray = Directory.GetDirectories(folder)
            For Each tdir In tempdirarray
                deletedfileindir(tdir)
                deletedir(tdir)
            Next
            Directory.Delete(folder)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Empties folder but keeps it. The inner try keeps one failing subfolder from ending the loop;
    ''' once deletedir has removed a subfolder, this extra Directory.Delete throws and is ignored.
    ''' </summary>
    Sub cleardir(ByVal folder As String)
        Try
            For Each tdir In Directory.GetDirectories(folder)
                deletedfileindir(tdir)
                deletedir(tdir)
                Try
                    Directory.Delete(tdir)
                Catch ex As Exception

                End Try

            Next
            deletedfileindir(folder)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Each file has its own try, so one file that cannot be deleted does not stop the rest.
    ''' </summary>
    Sub deletedfileindir(ByVal _dir_info As String)
        Try
            Dim arrfi = Directory.GetFiles(_dir_info)
            For Each fi In arrfi
                Try
                    Dim fb As New FileInfo(fi)
                    ' Attributes.ToString gives text such as "ReadOnly, Archive"; resetting to
                    ' Normal is needed because FileInfo.Delete refuses read-only files.
                    If fb.Attributes.ToString.IndexOf("ReadOnly") <> -1 Then
                        fb.Attributes = FileAttributes.Normal
                    End If
                    fb.Delete()
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Rotates the file's bytes left by 10 in place: a 15-byte file holding bytes 0..14 is
    ''' rewritten as 10..14 followed by 0..9, with the same length, and unencrypt undoes it. Nothing
    ''' is caught, so a file under 10 bytes makes Write throw to the caller.
    ''' </summary>
    Function encrypt(ByVal filepath As String) As Boolean
        Dim fb As New FileInfo(filepath)
        Dim mfile(fb.Length - 1) As Byte
        Dim mfiles As New FileStream(filepath, FileMode.Open, FileAccess.ReadWrite)
        mfiles.Read(mfile, 0, mfile.Length)
        mfiles.Position = 0
        mfiles.Write(mfile, 10, mfile.Length - 10)
        mfiles.Write(mfile, 0, 10)
        mfiles.Close()
        Return True
    End Function
    ''' <summary>
    ''' Argument order is filename then data, the reverse of EncryptTextToFile; any failure is
    ''' swallowed, so the caller gets no signal that the file was not written.
    ''' </summary>
    Sub EncryptText(ByVal filename As String, ByVal sdata As String)
        Try
            EncryptTextToFile(sdata, filename)
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' The same ASCII bytes of keyname1 serve as DES key and IV, so that text must encode to
    ''' exactly 8 bytes or setting Key throws a CryptographicException, caught at the end. Plain
    ''' text is encoded as UTF-16 and stored as Base64, the form DecryptTextFromFile reads back.
    ''' </summary>
    Sub EncryptTextToFile(ByVal Data As String, ByVal FileName As String)
        Try
            Dim desp As New DESCryptoServiceProvider
            desp.Key = ASCIIEncoding.ASCII.GetBytes(keyname1)
            desp.IV = ASCIIEncoding.ASCII.GetBytes(keyname1)
            Dim dataByte() As Byte = ASCIIEncoding.Unicode.GetBytes(Data)
            Dim msEncrypt As New IO.MemoryStream
            Dim Desencrypt As ICryptoTransform = desp.CreateEncryptor()
            Dim csEncrypt As New CryptoStream(msEncrypt, Desencrypt, CryptoStreamMode.Write)
            csEncrypt.Write(dataByte, 0, dataByte.Length)
            csEncrypt.FlushFinalBlock()
            Dim string1 As String = Convert.ToBase64String(msEncrypt.ToArray)
            Dim fs As FileStream = File.Open(FileName, FileMode.Create)
            Dim sw As New StreamWriter(fs)
            Try
                sw.Write(string1)
            Catch e As Exception
            Finally
                sw.Close()
                fs.Close()
            End Try
        Catch e As CryptographicException
        Catch e2 As UnauthorizedAccessException
        End Try
    End Sub
    ''' <summary>
    ''' Final keeps its previous value when decryption throws, because the assignment never runs.
    ''' </summary>
    Sub DecryptText(ByVal filename As String, ByRef Final As String)
        Try
            Final = DecryptTextFromFile(filename, keyname1)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Reverses EncryptTextToFile: the whole file is read as text, Base64-decoded, DES-decrypted
    ''' with keystring as key and IV, then read as UTF-16. A wrong key returns an empty string,
    ''' while opening the file and malformed Base64 raise exceptions that are not caught here.
    ''' </summary>
    Function DecryptTextFromFile(ByVal FileName As String, ByVal _
    keystring As String) As String
        myLog.savelog(String.Format("start decrypt file {0}", FileName), linlog.lintype.debug)
        Dim uncry As String = ""
        Dim Strings As String = ""
        Dim fs As FileStream = File.Open(FileName, FileMode.Open)
        Dim sr As New StreamReader(fs)
        Try
            uncry = sr.ReadToEnd()
        Catch e As Exception
        Finally
            sr.Close()
            fs.Close()
        End Try
        Thread.Sleep(300)
        Try
            Dim DESp As New DESCryptoServiceProvider
            DESp.Key = ASCIIEncoding.ASCII.GetBytes(keystring)
            DESp.IV = ASCIIEncoding.ASCII.GetBytes(keystring)
            Dim inputData() As Byte = Convert.FromBase64String(uncry)
            Dim ms As New MemoryStream
            Dim cs As New CryptoStream(ms, DESp.CreateDecryptor(), _
                        CryptoStreamMode.Write)
            cs.Write(inputData, 0, inputData.Length)
            cs.FlushFinalBlock()
            uncry = Encoding.Unicode.GetString(ms.ToArray)
            Return uncry
        Catch e As CryptographicException
            Console.WriteLine("A Cryptographic error occurred: {0}", e.Message)
            myLog.savelog(String.Format("file {0} crypt error", FileName), linlog.lintype.debug)
            Return ""
        Catch e2 As UnauthorizedAccessException
            Console.WriteLine("A file error occurred: {0}", e2.Message)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Inverse of EncryptTextFromtext: both take the key from the first 8 characters of sKey as
    ''' UTF-8 and share the fixed IV, so text only round-trips between this pair. A key under 8
    ''' characters, a non-ASCII key or bad input all yield the fixed message string instead of an
    ''' exception.
    ''' </summary>
    Function DecryptTextFromtext(ByVal text As String, ByVal sKey As String) As String
        Try
            Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
            Dim inputByteArray As Byte()
            Dim des As New DESCryptoServiceProvider
            des.Key = Encoding.UTF8.GetBytes(sKey.Substring(0, 8))
            inputByteArray = Convert.FromBase64String(text)
            Dim ms As New MemoryStream
            Dim mcs As New CryptoStream(ms, des.CreateDecryptor(des.Key, IV), CryptoStreamMode.Write)
            mcs.Write(inputByteArray, 0, inputByteArray.Length)
            mcs.FlushFinalBlock()
            Return Encoding.UTF8.GetString(ms.ToArray)

        Catch ex As Exception
            Return "解密错误，密钥无效！"
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the file with the Base64 of its trimmed text in the platform default encoding;
    ''' leading and trailing whitespace is lost and frombase64string cannot restore it.
    ''' </summary>
    Public Sub tobase64stringfile(ByVal s_file As String)
        Dim sfile As String = System.IO.File.ReadAllText(s_file)
        Dim bytes As Byte() = System.Text.Encoding.[Default].GetBytes(Trim(sfile))
        System.IO.File.WriteAllText(s_file, Convert.ToBase64String(bytes))
    End Sub
    Public Function tobase64string(ByVal s_string As String) As String
        Dim bytes2 As Byte() = System.Text.Encoding.[Default].GetBytes(Trim(s_string))
        Return Convert.ToBase64String(bytes2)
    End Function
    ''' <summary>
    ''' Inverse of tobase64string, reading bytes back with the same default encoding; invalid Base64
    ''' throws FormatException to the caller.
    ''' </summary>
    Public Function frombase64string(ByVal s_string As String) As String
        Dim bytes2 As Byte() = Convert.FromBase64String(Trim(s_string))
        Return System.Text.Encoding.[Default].GetString(bytes2)
    End Function
    ''' <summary>
    ''' Encodes the text as UTF-8 and returns Base64; on any failure it returns the same fixed
    ''' message string as DecryptTextFromtext, so a caller must compare against that string to
    ''' detect failure.
    ''' </summary>
    Function EncryptTextFromtext(ByVal encryptString As String, ByVal sKey As String) As String
        Try
            Dim IV() As Byte = {&H12, &H34, &H56, &H78, &H90, &HAB, &HCD, &HEF}
            Dim inputByteArray As Byte()
            Dim des As New DESCryptoServiceProvider
            des.Key = Encoding.UTF8.GetBytes(sKey.Substring(0, 8))
            inputByteArray = Encoding.UTF8.GetBytes(encryptString)
            Dim ms As New MemoryStream
            Dim mcs As New CryptoStream(ms, des.CreateEncryptor(des.Key, IV), CryptoStreamMode.Write)
            mcs.Write(inputByteArray, 0, inputByteArray.Length)
            mcs.FlushFinalBlock()
            Return Convert.ToBase64String(ms.ToArray)

        Catch ex As Exception
            Return "解密错误，密钥无效！"
        End Try


    End Function
    ''' <summary>
    ''' Rotates right by 10, undoing encrypt: 10..14,0..9 becomes 0..14 again. Unlike encrypt, any
    ''' failure, including a file under 10 bytes, returns False.
    ''' </summary>
    Function unencrypt(ByVal filepath As String) As Boolean
        Try
            Dim fb As New FileInfo(filepath)
            Dim mfile(fb.Length - 1) As Byte
            Dim mfiles As New FileStream(filepath, FileMode.Open, FileAccess.ReadWrite)
            mfiles.Read(mfile, 0, mfile.Length)
            mfiles.Position = 0
            mfiles.Write(mfile, mfile.Length - 10, 10)
            mfiles.Write(mfile, 0, mfile.Length - 10)
            mfiles.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns a stream that decrypts lazily as the caller reads; closing it releases the file. Key
    ''' bytes come from the default encoding rather than Decryptxml's ASCII, which only matters for
    ''' non-ASCII keys. Setup failure returns Nothing, but a wrong key or bad padding surfaces only
    ''' while reading.
    ''' </summary>
    Function DecryptxmlEncodingdefault(ByVal sInputFilename As String, ByVal sKey As String) As Stream
        Try
            Dim DES As New DESCryptoServiceProvider
            DES.Key = ASCIIEncoding.Default.GetBytes(sKey)
            DES.IV = ASCIIEncoding.Default.GetBytes(sKey)
            Dim fsInput As New FileStream(sInputFilename, FileMode.Open, FileAccess.Read)
            Dim desencrypt As ICryptoTransform = DES.CreateDecryptor()
            Dim cryptostreamDecr As New CryptoStream(fsInput, _
            desencrypt, _
            CryptoStreamMode.Read)
            Return cryptostreamDecr
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Function Decryptxml(ByVal sInputFilename As String, ByVal sKey As String) As Stream
        Try
            Dim DES As New DESCryptoServiceProvider
            DES.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
            DES.IV = ASCIIEncoding.ASCII.GetBytes(sKey)
            Dim fsInput As New FileStream(sInputFilename, FileMode.Open, FileAccess.Read)
            Dim desencrypt As ICryptoTransform = DES.CreateDecryptor()
            Dim cryptostreamDecr As New CryptoStream(fsInput, _
            desencrypt, _
            CryptoStreamMode.Read)
            Return cryptostreamDecr
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Unlike the two stream-returning variants, decrypts the whole file into memory, rewrites two
    ''' fixed web address prefixes to local paths under mykaoshi.tempspecialdir, and returns a
    ''' MemoryStream set back to position 0. Text is read and written in the default encoding, and
    ''' any failure returns Nothing.
    ''' </summary>
    Function DecryptFile(ByVal sInputFilename As String, ByVal sKey As String, ByVal ks_id As String) As Stream
        Try
            Dim DES As New DESCryptoServiceProvider
            DES.Key = ASCIIEncoding.ASCII.GetBytes(sKey)
            DES.IV = ASCIIEncoding.ASCII.GetBytes(sKey)
            Dim fsInput As New FileStream(sInputFilename, FileMode.Open, FileAccess.Read)
            Dim desencrypt As ICryptoTransform = DES.CreateDecryptor()
            Dim cryptostreamDecr As New CryptoStream(fsInput, _
            desencrypt, _
            CryptoStreamMode.Read)
            Dim ms As New MemoryStream()
            Dim writer As New StreamWriter(ms, System.Text.Encoding.Default)
            Dim reader As New StreamReader(cryptostreamDecr, System.Text.Encoding.[Default])
            Dim str As String = reader.ReadToEnd()
            str = str.Replace("http://calnolin.cn/webbrowerstore/sckspecial/", mykaoshi.tempspecialdir.Replace("\", "/") + "/")
            ' E.g. with tempspecialdir C:\t and ks_id 5, the prefix followed by "a&typedir=上传"
            ' becomes C:\t\5/a/上传.
            str = str.Replace("http:///calnolin.cn/record/specialdownload?ksid=", mykaoshi.tempspecialdir + "\" + ks_id + "/").Replace("&typedir=上传", "/上传")
            writer.Write(str)
            writer.Flush()
            ' Closing the reader also closes the crypto stream; the writer is left open because
            ' closing it would close ms.
            reader.Close()
            ms.Position = 0
            fsInput.Close()
            Return ms
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' LSet pads the empty buffer to 256 spaces, and that length is passed as nSize, so longer
    ''' values are cut. Left keeps the text before the first null: "abc" gives InStr 4 and Left 3; a
    ''' missing key yields lpDefault.
    ''' </summary>
    Public Function GetINI(ByVal Section As String, ByVal AppName As String, ByVal lpDefault As String, ByVal FileName As String) As String
        Dim sTemp As String
        sTemp = LSet(sTemp, 256)
        GetPrivateProfileString(Section, AppName, lpDefault, sTemp, Len(sTemp), FileName)
        GetINI = Left(sTemp, InStr(sTemp, vbNullChar) - 1)
    End Function
End Module
