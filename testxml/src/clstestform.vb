Option Compare Text
''' <summary>
''' The library's entry: the browser shell calls showtestform with the exam request (README, "Exam
''' request"), encoded with Converter.to_str_encode_lin. It sets the exam up, shows the exam window
''' and returns the result string that frmtest leaves in encryption.value.
''' </summary>
Public Class clstestform
    Public Function showtestform(ByVal xml As String, ByVal mode As String) As String
        Dim request As New Xml.XmlDocument
        request.LoadXml(BrabeRix.Common.Converter.to_str_decode_lin(xml))
        Dim v = Function(name As String) If(request.DocumentElement(name) Is Nothing, "", request.DocumentElement(name).InnerText.Trim)
        Dim ks_id As String = v("ks_id")
        ' The temp folder of kaoshiparamaters is looked for through MyApp, so MyApp comes first.
        alsanix.MyApp = New AppModel
        alsanix.MyApp.str_dlllocation = GetType(clstestform).Assembly.Location
        alsanix.MyApp.str_dlldir = IO.Path.GetDirectoryName(alsanix.MyApp.str_dlllocation)
        alsanix.MyApp.getsysparampter()
        alsanix.mykaoshi = New Kaoshi.kaoshiparamaters
        If alsanix.mykaoshi.checkexpired() = False Then Return CStr(False)
        alsanix.mykaoshi.tempcabpath = v("cabpath")
        alsanix.mykaoshi.Url = If(v("remoteaddr2") <> "", v("remoteaddr2"), v("adr2"))
        ' param(1) and param(2) are read by IniPropertyfromstring, param(10) by frmtest.
        Dim param() As String = {ks_id, v("params"), v("version"), "", "", "", "", "", "", "", v("prerec")}
        alsanix.mykaoshi.IniPropertyfromstring(param)
        ' The student's name comes from the parameters, so the logs start after them.
        alsanix.myLog = New linlog(alsanix.MyApp.str_dlldir, ks_id, alsanix.mykaoshi.student_name)
        ' A resume record that frmtest_Load left for this student and this exam resumes it.
        Dim record_ks_id As String = "", record_student As String = ""
        alsanix.mykaoshi.continuedkaoshi = alsanix.myLog.checkerrortest(record_ks_id, record_student) AndAlso record_ks_id = ks_id
        alsanix.mykaoshi.ini(alsanix.myLog.kaoshilogpath)
        alsanix._CabFileModel = New Kaoshi.CabFileModel
        Try
            alsanix.mykaoshi.copytempfile(ks_id)
        Catch ex As Exception
            alsanix.myLog.savelog(ex.Message, linlog.lintype.debug)
            Return ex.Message
        End Try
        ' fm stands while the exam loads; frmtest hides it once the page is built.
        Dim fm As New Form With {.Text = alsanix.mykaoshi.kaoshititle, .StartPosition = FormStartPosition.CenterScreen}
        fm.Show()
        Dim frm As New frmtest(param, fm)
        frm.ShowDialog()
        frm.Dispose()
        fm.Dispose()
        Return encryption.value
    End Function
End Class
