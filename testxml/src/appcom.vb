Option Compare Text
''' <summary>
''' Constants shared by the exam window and the exam page: panel commands, the answer
''' separator, the result codes left in encryption.value and the student folder names.
''' </summary>
Public Module appcom
    ' setpanel commands; any other text is shown on the panel.
    Public Const setpanel_clear As String = "{clear}"
    Public Const setpanel_freeze As String = "{freeze}"
    ' Splits param(10) ("prerec|sj_type") and the answer string ("qid;value|qid;value").
    Public Const separator As String = "|"
    ' Result codes left in encryption.value.
    Public Const continue_close As String = "continue_close"
    Public Const handinpaper_fail As String = "handinpaper_fail"
    Public Const handinpaper_fail_0 As String = "handinpaper_fail_0"
    Public Const submit_abaondon As String = "submit_abandon"
    Public Const handinpaper_fail_show As String = "The answers could not be uploaded, please contact the proctor."
    ' Resource name of the exam page template.
    Public Const ksmoban As String = "ksmoban"
    ' Resume record in tempspecialdir, read back by linlog.checkerrortest.
    Public Const mypsw As String = "test"
    ' takewindowcontrol commands.
    Public Const window_max As String = "max"
    Public Const window_normal As String = "normal"
    ' The answer backup that kaoshitab.importxml writes beside aaaaaaaa.xml: uploaded, then packed.
    Public Const cabpostfix As String = ".out.xml"
    ' TransCode of an answer upload.
    Public Const upload_file As String = "upload_file"
    ' Folders under the student folder that recover restores, as kaoshifile names them.
    Public Const multi_select_path As String = "word2010"
    Public Const fen_fib_path As String = "excel2010"
    Public Const feng_object_path As String = "ppt2010"
    Public Const subjective_question_path As String = "bq"
    Public Const selected_sort_path As String = "windows"
End Module
