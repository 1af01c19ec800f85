' Builds the HTML for exam question sections and grades a candidate's Office answer files against
' the exam definitions held in shared XML nodes. The modules class turns its msub sections of
' shiti questions into a navigation string and a question table, and registers each question's
' answer key and score with mykaoshi.clskstab. markingbatchpaper runs through every paper type
' present in the exam, and markingpaper handles a single question; both go through chkfen. chkfen
' either hands the question to the _chkfen_win or _chkfen_web grader, or calls get201Xresult,
' which copies the answer files into the special temp directory and calls the ScoreServiceControl
' graders. Option Compare Text makes every string =, <> and string Select Case in this module
' case-insensitive.
Option Compare Text

Imports System.Data.Sql
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text.Encoding
Imports System.IO
Imports System.String
Imports System.Math
Imports System.Xml


Module alsanix

    ''' <summary>
    ''' Public values shared with the rest of the program; webipaddress and OutParam are not read or
    ''' written by any code here.
    ''' </summary>
    Public webipaddress As String
    Public OutParam As String

    ''' <summary>
    ''' Module-level question id, set by markingbatchpaper for each question before it is graded.
    ''' The parameters named qid in getspecalpath, markingpaper and chkfen, and the local in
    ''' modules.getlftstring, hide this field inside those procedures.
    ''' </summary>
    Dim qid As String

    ''' <summary>
    ''' Module-level output buffers, not touched by any procedure here.
    ''' </summary>
    Dim outputstr As String
    Dim outputfile As String

    ''' <summary>
    ''' Receives a boxed copy of one ti record for every question graded by markingbatchpaper; this
    ''' module only ever appends to it, so entries pile up over successive batch runs.
    ''' </summary>
    Dim mytiarray As New System.Collections.ArrayList

    ''' <summary>
    ''' Exam context used throughout: the temp directories, the clskstab score table, the
    ''' global_pretest flag, the picture directory, the Url and writelog. It must be assigned before
    ''' any grading or HTML building runs.
    ''' </summary>
    Public mykaoshi As testxml.Kaoshi.kaoshiparamaters
    Public _CabFileModel As Kaoshi.CabFileModel
    ''' <summary>
    ''' Application settings read here: imagetype, zhtest, xz_dacourseid and _displayerr. Like
    ''' mykaoshi, it must be set before use.
    ''' </summary>
    Public MyApp As AppModel

    ''' <summary>
    ''' Logger used only when reading the per-question type-name XML fails during error display.
    ''' </summary>
    Public myLog As linlog

    Public st2010typenamexmldoc As New System.Xml.XmlDocument
    ''' <summary>
    ''' Root element that cls_typename._gettype searches for type-name strings. When it is Nothing,
    ''' _gettype returns an empty string and get201Xresult skips its error-detail step.
    ''' </summary>
    Public st2010stelment As XmlElement

    ''' <summary>
    ''' Maps a paper type id to that paper's file name inside tfolder and returns the combined path,
    ''' or an empty string for any id not listed. For example, type_id 8 gives tfolder joined with
    ''' encryption.s_paper_word_s_b, and type_id 12 appends the question id to
    ''' encryption.s_paper_winxin before joining.
    ''' </summary>
    Function getspecalpath(ByVal type_id As Byte, ByVal tfolder As String, ByVal qid As String) As String
        Dim mypath As String = ""
        Dim t_filepath As String = ""

        Select Case type_id
            Case 7, 11
                t_filepath = encryption.s_paper_excel_s_b
            Case 8
                t_filepath = encryption.s_paper_word_s_b
            Case 9
                t_filepath = encryption.s_paper_ppt_s_b
            Case 10
                t_filepath = encryption.s_paper_access_s_b
            Case 12
                t_filepath = encryption.s_paper_winxin & qid
        End Select
        ' An id with no mapping leaves t_filepath empty, so no path is combined and the caller
        ' gets an empty string instead of the bare folder.
        If t_filepath <> "" Then
            mypath = IO.Path.Combine(tfolder, t_filepath)
        End If
        Return mypath
    End Function


    ''' <summary>
    ''' Fills the caller's list with one paper record per paper type, 13 in all, holding ids 1 to 12
    ''' and 21. Each record carries the four encryption names for that type's question count, score,
    ''' ordering and type. The list order is 1 to 11, then 21, then 12, so list positions no longer
    ''' match ids after the eleventh entry. markingbatchpaper relies on this list to decide which
    ''' paper types to look for in the exam.
    ''' </summary>
    Public Sub inipaper(ByRef mypaper1 As System.Collections.ArrayList)
        Dim mp As New paper
        'winxin
        mp.setname(1, encryption.s_tilist_excel_s_b, encryption.s_tilist_word_s_b, encryption.s_pgvalue_excel_s_b, encryption.m_tilist_excel_s_b)
        ' paper is a structure, so Add stores a boxed copy. Building the next entry in a fresh New
        ' paper starts it from all-zero fields, including tishuoftype, which setname does not
        ' reset.
        mypaper1.Add(mp)
        mp = New paper
        '基础win7
        mp.setname(2, encryption.sjwordnode, encryption.sjexcelnode, encryption.sjpptnode, encryption.sjbase7node)
        mypaper1.Add(mp)
        mp = New paper
        '高级win7 winsc
        mp.setname(3, encryption.sjword2node, encryption.sjexcel2node, encryption.sjppt2node, encryption.sjadvance7node)
        mypaper1.Add(mp)
        mp = New paper
        'Win10
        mp.setname(4, encryption.s_tilist_word_z_z, encryption.s_tilist_excel_z_z, encryption.s_tilist_ppt_z_z, encryption.s_pgvalue_excel_z_z)
        mypaper1.Add(mp)
        mp = New paper
        '20162013word
        mp.setname(5, encryption.s_tilist_word_s_z, encryption.s_tilist_excel_s_z, encryption.s_tilist_ppt_s_z, encryption.s_pgvalue_excel_s_z)
        mypaper1.Add(mp)
        mp = New paper
        'access
        mp.setname(6, encryption.s_paper_access_s_b, encryption.s_paper_access_s_b, encryption.s_paper_access_s_b, encryption.s_paper_access_s_b)
        mypaper1.Add(mp)
        '10年word
        mp = New paper
        mp.setname(7, encryption.sjword2010node, encryption.sjexcel2010node, encryption.sjppt2010node, encryption.m_tilist_excel_s_s)
        mypaper1.Add(mp)
        '网侠word
        mp = New paper
        mp.setname(8, encryption.sjword_wx_small_node, encryption.sjexcel_wx_small_node, encryption.sjppt__wx_small_node, encryption.sjadvance7_wx_small_node)
        mypaper1.Add(mp)
        mp = New paper
        'windows10
        mp.setname(9, encryption.s_tilist_word_z_z1809, encryption.s_tilist_excel_z_z1809, encryption.s_tilist_ppt_z_z1809, encryption.M_TILIST_EXCEL_Z_Z1809)
        mypaper1.Add(mp)
        'windows10
        mp = New paper
        mp.setname(10, encryption.sjword_win10_node, encryption.sjexcel_win10_node, encryption.sjppt_win10_node, encryption.sjady10_node)
        mypaper1.Add(mp)
        mp = New paper
        'excel2016(1909)
        mp.setname(11, encryption.s_paper_word2016_s_b, encryption.s_paper_excel2016_s_b, encryption.s_paper_ppt2016_s_b, encryption.m_tilist_excel_2016_s_b)
        mypaper1.Add(mp)

        '2021
        mp = New paper
        mp.setname(21, encryption.s_paper_word2021_s_b, encryption.s_paper_excel2021_s_b, encryption.s_paper_ppt2021_s_b, encryption.m_tilist_excel_2021_s_b)
        mypaper1.Add(mp)

        mp = New paper
        mp.setname(12, encryption.s_paper_winxin, encryption.s_paper_winxin, encryption.s_paper_winxin, encryption.s_paper_winxin)
        mypaper1.Add(mp)

    End Sub

    ''' <summary>
    ''' Per-paper-type totals built by inipaper and completed by markingbatchpaper. Because it is a
    ''' value type, any change made to a copy taken out of an ArrayList must be written back to that
    ''' ArrayList, which markingbatchpaper does.
    ''' </summary>
    Structure paper
        Dim tsname As String '题数名称
        Dim fsname As String '分数名称
        Dim typename As String
        Dim pgnoname As String '排序名称

        Dim id As Byte
        ''' <summary>
        ''' fenoftype is the paper's full score from the exam definition (t_fs). stfenoftype adds up
        ''' the graded scores of its questions during batch marking.
        ''' </summary>
        Dim fenoftype As Single
        Dim stfenoftype As Single
        Dim tishuoftype As Byte '总题数
        ''' <summary>
        ''' Set to 1 by markingbatchpaper when the exam contains this paper type. Papers still at 0
        ''' are skipped during marking.
        ''' </summary>
        Dim pgoftype As Byte '排序
        Dim fenmessage As String   '总的分数

        ''' <summary>
        ''' Sets the id and the four names and clears the score fields and the message. tishuoftype
        ''' is left as it was.
        ''' </summary>
        Public Sub setname(ByVal _id As Byte, ByVal tn As String, ByVal fn As String,
                            ByVal pgn As String, ByVal tyn As String)
            id = _id
            tsname = tn
            fsname = fn
            pgnoname = pgn
            typename = tyn
            fenoftype = 0
            stfenoftype = 0
            pgoftype = 0
            fenmessage = ""
        End Sub
    End Structure

    ''' <summary>
    ''' One graded question: the paper type id, the full score, the earned score, a text field and
    ''' the joined grader messages. markingbatchpaper fills one through setti and appends it to
    ''' mytiarray.
    ''' </summary>
    Structure ti
        Dim id As Byte
        Dim fenoftype As Single
        Dim stfenoftype As Single
        Dim st_text As String
        Dim fenmessage As String
        Public Sub setti(ByVal _id As Byte, ByVal _fenoftype As Single, ByVal _stfenoftype As Single,
                         ByVal _st_text As String, ByVal _fenmessage As String)

            id = _id
            fenoftype = _fenoftype
            stfenoftype = _stfenoftype
            st_text = _st_text
            fenmessage = _fenmessage
        End Sub

    End Structure

    ''' <summary>
    ''' Collects distinct type keys in first-seen order, with an occurrence count for each, and
    ''' turns them into one line of display names looked up in st2010stelment. get201Xresult feeds
    ''' it the value nodes of s_2010.xml.
    ''' </summary>
    Public Class cls_typename
        Dim _arraytype As New ArrayList
        Dim _arraystlongytpe As New ArrayList
        Public Sub New()
            _arraystlongytpe.Clear()
            _arraytype.Clear()
        End Sub
        ''' <summary>
        ''' Adds a new key with a count of 1, or increases the count of a key already present.
        ''' _arraytype and _arraystlongytpe stay parallel, so the same index finds a key and its
        ''' _detailtype.
        ''' </summary>
        Public Sub _addtype(ByVal _lt As String, ByVal _total As Byte, ByVal _fs As Single, ByVal _totscore As Single)

            Dim _postion As SByte

            ' ArrayList.IndexOf matches keys with Object.Equals, so it is case-sensitive even
            ' under Option Compare Text. The SByte variable can only hold positions up to 127; a
            ' key found at a higher index raises an overflow on this assignment.
            _postion = _arraytype.IndexOf(_lt)

            If _postion < 0 Then
                Dim n As New _detailtype(_lt, _total, _fs, _totscore)
                _arraystlongytpe.Add(n)
                _arraytype.Add(_lt)
            Else
                _arraystlongytpe(_postion).addnum()
            End If
        End Sub
        ''' <summary>
        ''' For each key in insertion order, appends every value attribute found under the matching
        ''' string_table entry, each preceded by s_douhao, and puts s_typenamehead in front of the
        ''' result. It returns an empty string when nothing matched, when st2010stelment is Nothing,
        ''' or on any exception.
        ''' </summary>
        Public Function _gettype() As String
            Try
                Dim _tmps As String
                Dim _tmpnum As String
                Dim _Cstr As String

                _tmps = ""
                _tmpnum = ""

                If st2010stelment Is Nothing Then Return ""

                For Each _xh In _arraytype
                    ' For a key such as 30102, the query becomes
                    ' string_table[@id="s_typename_30102"]/value.
                    _Cstr = "string_table[@id=""s_typename_" & _xh.ToString & """]/value"
                    Dim myx As New myxml(st2010stelment, _Cstr)
                    While myx.read
                        _tmpnum = myx.getAttributes("value")
                        _tmps &= s_douhao & _tmpnum
                    End While
                Next
                If _tmps <> "" Then
                    Return s_typenamehead & _tmps
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' Occurrence record for one key. _num starts at 1 and is a Byte, so it holds at most 255.
        ''' </summary>
        Public Structure _detailtype
            Private _StlongType As String
            Private _num As Byte
            Private _tot As Byte
            Private _fs As Single
            Private _totscore As Single
            Public Sub New(ByVal _s1 As String, ByVal _t1 As Byte,
                           ByVal _f1 As Single, ByVal _t2 As Single)
                _StlongType = _s1
                _num = 1
                _tot = _t1
                _fs = _f1
                _totscore = _t2
            End Sub
            Property num() As Byte
                Get
                    Return _num
                End Get
                Set(ByVal value As Byte)
                    _num = value
                End Set
            End Property
            Public Sub addnum()
                _num += 1
            End Sub

        End Structure

    End Class

    ''' <summary>
    ''' One answer option of a question: the option number da_no, the option text st_item and
    ''' st_result, which getlftstring compares with 1 to find correct options and uses as the answer
    ''' key for judgement and fill-in questions.
    ''' </summary>
    Public Structure da_tbl
        Dim da_no As Byte
        Dim st_graph As Byte
        Dim st_item As String
        Dim st_result As String
        Dim ti_fs As Double
        Public Sub New(ByVal v_st_graph As Byte, ByVal v_da_no As Byte, ByVal v_ti_fs As Double,
                        ByVal v_st_item As String, ByVal v_st_result As String)
            st_graph = v_st_graph
            da_no = v_da_no
            ti_fs = v_ti_fs
            st_result = v_st_result
            st_item = v_st_item
        End Sub
    End Structure

    ''' <summary>
    ''' One question as getlftstring renders it: the lin_id label, the text, the score st_fs, the
    ''' graph flag, the ti_type used to resolve picture types, and its da_tbl options in daanarray.
    ''' The constructor creates a new daanarray for each question.
    ''' </summary>
    Public Structure shiti
        Dim st_graph As Byte
        Dim st_idx As Byte
        Dim qid As String
        Dim lin_id As String
        Dim st_shu As Byte
        Dim st_fs As Double
        Dim st_text As String
        Dim da_rnd As Byte
        Dim pretest As String
        Dim ti_type As encryption.shititype

        Public daanarray As ArrayList

        Public Sub New(ByVal v_st_graph As Byte, ByVal v_st_idx As Byte, ByVal v_qid As String,
                        ByVal v_lin_id As String, ByVal v_st_shu As Byte, ByVal v_st_fs As Double,
                        ByVal v_st_text As String, ByVal v_da_rnd As Byte, ByVal v_pretest As Byte, ByVal v_ti_type As encryption.shititype)
            st_graph = v_st_graph
            st_idx = v_st_idx
            qid = v_qid
            lin_id = v_lin_id
            st_shu = v_st_shu
            st_fs = v_st_fs
            st_text = v_st_text
            da_rnd = v_da_rnd
            daanarray = New ArrayList
            ' The pretest argument is taken as a Byte and stored in a String field, so it is held
            ' as its decimal text.
            pretest = v_pretest
            ti_type = v_ti_type
        End Sub
    End Structure



#Region "新的"
    ''' <summary>
    ''' One section of a module: its title, description, the type_id that selects how getlftstring
    ''' renders it, and its shiti questions in starray, which the constructor always creates empty.
    ''' </summary>
    Public Structure msub
        Dim idx As Byte
        Dim title As String
        Dim desc As String
        Dim starray As ArrayList
        Dim b_rnd As Byte
        Dim type_id As Byte
        Dim lab_name As String
        Dim st_shu As Byte
        Dim st_fs As Double

        Public Sub New(ByVal v_idx As Byte, ByVal v_title As String, ByVal v_desc As String, ByVal v_b_rnd As Byte,
                        ByVal v_type_id As Byte, ByVal v_lab_name As String, ByVal v_st_shu As Byte, ByVal v_st_fs As Double,
                        ByVal starraycount As Int16)
            idx = v_idx
            title = v_title
            desc = v_desc
            b_rnd = v_b_rnd
            type_id = v_type_id
            lab_name = v_lab_name
            st_shu = v_st_shu
            st_fs = v_st_fs
            starray = New ArrayList
        End Sub

    End Structure

    ''' <summary>
    ''' One navigation module of the exam page, holding msub sections in msubarray. getnavstring
    ''' produces its menu button and getlftstring produces its question list and answer table.
    ''' </summary>
    Public Class modules
        Implements System.IDisposable

        Public idx As Byte '标识号
        Public isfullwin As Byte '是否全屏
        Public title As String
        Public desc As String '说明
        Public msubarray As ArrayList '题目

        ''' <summary>
        ''' Shared question counter. Every getlftstring call on any instance keeps counting up from
        ''' it, so questions are numbered across all modules. Dispose on any instance sets it back
        ''' to 0.
        ''' </summary>
        Private Shared no As Byte

        ''' <summary>
        ''' Only resets the shared counter; nothing else is released.
        ''' </summary>
        Public Sub Dispose() Implements System.IDisposable.Dispose
            no = 0
            System.GC.SuppressFinalize(Me)
        End Sub

        Sub New(ByVal v_idx As Byte, ByVal v_isfullwin As Byte,
                 ByVal v_title As String, ByVal v_desc As String,
                 ByVal nodecount As Int16)
            idx = v_idx
            isfullwin = v_isfullwin
            title = v_title
            desc = v_desc
            msubarray = New ArrayList(nodecount)
        End Sub

        ''' <summary>
        ''' Fills the button template: desc goes into the icon class placeholder, idx is the id used
        ''' in the title, the click handlers and the element id, title is the caption, and isfullwin
        ''' is passed to the click handler and the isfullwin attribute.
        ''' </summary>
        Public Function getnavstring() As String
            Dim totstr As String
            totstr = "<div class=""am-topbar-left am-hide-sm-only am-show-md-up"">                 <a href='#' class=""am-btn am-btn-default kaoshi-button"" target=""cnt3"" title=""{1}"" style='display:none;' qid=""0"" isfullwin='{3}' onclick='clickli={1};resetpsg();clickleft({1},this,{3});' id=""idx_{1}_bu"" true><i class='{0}'> </i><div>{2}</div></a> </div>"
            Return String.Format(totstr, desc, idx, title, isfullwin)
        End Function

        ''' <summary>
        ''' Replaces the &lt;wp&gt; marker and both line-break strings with s_douhao, and &lt;Wt&gt;
        ''' with s_wt_replace, all without regard to case. An exception gives an empty string.
        ''' </summary>
        Private Function replacestr(ByVal str As String) As String
            Try
                Return Replace(Replace(Replace(Replace(str,
                                   "<wp>", s_douhao, 1, -1, CompareMethod.Text), s_huanhang, s_douhao, 1, -1, CompareMethod.Text), s_huanhangyin, s_douhao, 1, -1, CompareMethod.Text), "<Wt>", s_wt_replace, 1, -1, CompareMethod.Text)
            Catch ex As Exception
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' Builds both outputs in one pass over msubarray. navstring collects a link to toggle the
        ''' question list, followed by one entry per section and per question or blank.
        ''' cnttablestring collects the HTML table of question text and options. Each question or
        ''' fill-in blank is also registered with mykaoshi.clskstab together with its answer key and
        ''' score. Sections whose type_id is not handled by any case add nothing to either string.
        ''' </summary>
        Public Sub getlftstring(ByRef navstring As String, ByRef cnttablestring As String)

            '===获取功能菜单
            Dim n As String
            Dim tmpqid As String
            Dim ti_fs As String
            n = "<a href='javascript:void(0)' title = '显示或隐藏题库' onclick=""displayshiti({0})"">"

            ' The link template's only placeholder gets this module's idx, so the page can toggle
            ' this module's question list.
            n = String.Format(n, idx)
            cnttablestring = ""
            navstring = ""
            ' The table id includes idx. The second placeholder gets 700 when isfullwin is 1 and
            ' 220 otherwise.
            cnttablestring = String.Format("                     <table frame=""void"" border=""1"" onmouseover=""SymError();return true;"" id=""titb_{0}"" style='display:{1};' class=""am-table am-table-centered am-table-bordered am-table-compact"" island='true'>", idx, IIf(isfullwin = 1, 700, 220))
            Dim tmpstr As String
            Dim m_c As Byte
            Dim sub1 As msub = Nothing
            Dim st1 As shiti = Nothing
            Dim type_id As Byte
            Dim myda_n1 As Byte
            Dim qid As String
            Dim lin As String
            Dim str, str1, str2, str3 As String
            Dim bigtest, bigtestitle As String
            Dim backgroundstr As String = ""
            ' m_c is a Byte, so a module with more than 255 sections overflows here.
            m_c = msubarray.Count
            Dim da As String
            Dim da1 As String
            da1 = ""
            da = ""

            Dim dm() As String
            dm = Split(MyApp.xz_dacourseid, s_split_course, -1, CompareMethod.Text)


            For i = 0 To m_c - 1

                sub1 = DirectCast(msubarray.Item(i), msub)
                ' One navigation line per section, carrying the module idx, the section idx and
                ' the title. Per-question lines follow it.
                da &= s_huanhang & String.Format(s_sjval_sub, idx, sub1.idx, sub1.title)

                type_id = sub1.type_id
                Select Case type_id
                    ' Section type 51 shows each question's heading, cut out of its own HTML file,
                    ' and does not list answer options.
                    Case 51


                        cnttablestring &= s_huanhang & String.Format(s_cnt_danxuan, idx, sub1.idx, sub1.desc, i + 1)
                        If sub1.desc <> "" Then
                            cnttablestring &= String.Format(s_cnt_shitidubaot, sub1.desc)
                        End If
                        For j = 0 To sub1.starray.Count - 1
                            tmpstr = ""

                            st1 = DirectCast(sub1.starray.Item(j), shiti)
                            qid = st1.qid
                            ' Advances the shared counter, so question numbers keep running across
                            ' sections and modules.
                            no += 1
                            tmpqid = no.ToString
                            da &= s_huanhang & String.Format(s_sjval_type_qid, no, tmpqid, j)
                            ti_fs = ""
                            bigtestitle = ""
                            bigtest = ""
                            Try
                                ' The file name is the combined path of the special temp directory
                                ' and s_tempstr with qid and s_html appended, read in the
                                ' s_fileencoding encoding. Any read or parse error falls through
                                ' to the placeholder title below.
                                bigtest = IO.File.ReadAllText(IO.Path.Combine(mykaoshi.tempStuSpecialdir, s_tempstr) _
                                            & qid & s_html, System.Text.Encoding.GetEncoding(s_fileencoding))
                                Dim i1 As Integer
                                Dim i2 As Integer
                                i1 = bigtest.IndexOf(s_tmark1)
                                i2 = bigtest.IndexOf(s_tmark2)
                                ' Mid is 1-based, so the text taken starts at the s_tmark1 match
                                ' and stops just before s_tmark2. For example, i1 = 10 and i2 = 25
                                ' take the 15 characters at zero-based positions 10 to 24. If
                                ' either marker is missing, a start of 0 or a negative length
                                ' makes Mid throw, and the title stays empty.
                                bigtestitle = Mid(bigtest, i1 + 1, i2 - i1)
                                bigtestitle = Replace(bigtestitle, s_itemname, j + 1, 1, -1, CompareMethod.Text)
                                bigtestitle = Replace(bigtestitle, s_typeno, no, 1, -1, CompareMethod.Text)
                            Catch ex As Exception

                            End Try
                            ' When the heading could not be read, a fixed Chinese text meaning "no
                            ' big-question title" is shown.
                            If bigtestitle = "" Then
                                bigtestitle = "没有大题标题"
                            End If
                            ' Only the first question of the section gets the active style; the
                            ' rest get s_cnt_noactive.
                            cnttablestring &= String.Format(s_cnt_shiti, _
                            IIf(j = 0, "am-active", s_cnt_noactive), bigtestitle)

                        Next j
                        cnttablestring &= s_endtitletable

                    ' Types 1 to 3 and 5 to 20 each render per-question options, a hidden answer
                    ' block and a clskstab entry. Type 4 is handled by its own case further down.
                    Case 1 To 3, 5 To 20

                        cnttablestring &= s_huanhang & String.Format(s_cnt_shuanxuan, idx, sub1.idx,
                                                                     sub1.desc, i + 1)
                        If sub1.desc <> "" Then
                            cnttablestring &= String.Format(s_cnt_shitidubaot, sub1.desc)
                        End If
                        For j = 0 To sub1.starray.Count - 1

                            tmpstr = ""
                            st1 = DirectCast(sub1.starray.Item(j), shiti)
                            no += 1
                            tmpqid = no.ToString
                            ' Removes "Test" without regard to case, so a lin_id of "Test12" or
                            ' "test12" becomes "12". This label is used in element names and in
                            ' the score table.
                            lin = Replace(st1.lin_id, "Test", "", 1, -1, CompareMethod.Text)
                            ' Types 5 and 6 pass the type id to their navigation line; the other
                            ' types in this case use the _y template.
                            If type_id = 5 Or type_id = 6 Then
                                da &= s_huanhang & String.Format(s_sjval_type_qid_x_lab_no, lin, tmpqid, type_id)
                            Else
                                da &= s_huanhang & String.Format(s_sjval_type_qid_x_lab_no_y, lin, tmpqid, IIf(type_id >= 1 And type_id <= 6,
                                                                      s_sjval_type_cyuan, s_sjval_type_cyuan))
                            End If

                            cnttablestring &= String.Format(s_cnt_shiti, lin)

                            str1 = ""
                            str = ""
                            '选项个数
                            myda_n1 = st1.daanarray.Count
                            ' str collects the option HTML, str1 holds the template for one
                            ' option, str2 is the visible answer line and tmpstr the answer key
                            ' given to clskstab. All are cleared for each question.
                            str2 = ""

                            Select Case type_id
                                Case 1, 2

                                    '选项个数
                                    Dim yw As New ArrayList(myda_n1)

                                    ' yw starts as the list of option positions 0 to n-1; drawing
                                    ' from it below shuffles the options.
                                    yw.Clear()
                                    cnttablestring &= String.Format(s_cnt_xuanze, lin,
                                                                    replacestr(st1.st_text) & IIf(mykaoshi.global_pretest = 1 OrElse MyApp.zhtest = 255,
                                                                                                  s_pretest_a & lin & s_pretest_b & lin & s_pretest_c, ""),
                                                                    type_id, no)
                                    For kk = 0 To myda_n1 - 1

                                        yw.Add(kk)
                                    Next
                                    Dim qq As Byte
                                    Dim k1 As Byte

                                    For k = 0 To myda_n1 - 1
                                        ' Draws without replacement. At step k, qq is a random
                                        ' position among the n-k indices still left, so every
                                        ' option appears exactly once. For example, with 4
                                        ' options, step 0 picks from positions 0 to 3; if it picks
                                        ' 2, the option at index 2 is shown as A, and yw keeps 0,
                                        ' 1 and 3.
                                        qq = Int(Rnd() * (myda_n1 - k))
                                        k1 = yw.Item(qq)
                                        yw.RemoveAt(qq)

                                        Dim da_tbl As da_tbl = DirectCast(st1.daanarray.Item(k1), da_tbl)
                                        str3 = ""

                                        If type_id = 2 Then
                                            '多选
                                            str1 = s_xuanxuan_cnt_1
                                            ' st_result is a String compared with the number 1, so
                                            ' it is converted to a number first; "1" marks a
                                            ' correct option, and text that is not numeric throws.
                                            If da_tbl.st_result = 1 Then
                                                If tmpstr <> "" Then
                                                    ' Correct option numbers go into the key with the
                                                    ' newest in front. If da_no 3 is met first and then
                                                    ' da_no 1, the key becomes 1, the separator, then 3.
                                                    ' str2 starts with s_sjval_da_tmp at the first
                                                    ' correct option and adds s_lab_da plus the shown
                                                    ' letter for each one.
                                                    tmpstr = CStr(da_tbl.da_no) & s_douhao & tmpstr
                                                Else
                                                    str2 = s_sjval_da_tmp
                                                    tmpstr = CStr(da_tbl.da_no)
                                                End If
                                                str2 &= s_lab_da & Chr(65 + k)
                                            End If
                                        Else
                                            '单选
                                            str1 = s_cnt_2
                                            ' Single choice. A correct option sets the key to its
                                            ' da_no, the answer line to its shown letter, and str3
                                            ' to s_sjval_unsel with the label, which is passed to
                                            ' that option's template.
                                            If da_tbl.st_result = 1 Then
                                                str3 = s_sjval_unsel & lin
                                                tmpstr = CStr(da_tbl.da_no)
                                                str2 = s_sjval_da_tmp & Chr(65 + k)
                                            Else
                                                str3 = ""
                                            End If

                                        End If

                                        ' The letter is the shuffled display position (Chr(65 +
                                        ' k), so 0 is A and 1 is B), while the option's value
                                        ' stays its stored da_no. Grading therefore does not
                                        ' depend on the display order.
                                        str &= String.Format(str1, lin, da_tbl.da_no, replacestr(da_tbl.st_item), Chr(65 + k),
                                                           str3) & s_huanhang
                                    Next

                                ' Judgement question: the text and two fixed choices. Only the
                                ' first stored option is read, and its st_result becomes the key.
                                Case 3
                                    cnttablestring &= String.Format(s_cnt_panduan, lin, no, replacestr(st1.st_text), type_id)
                                    '只有两个选项
                                    Dim da_tbl As da_tbl = DirectCast(st1.daanarray.Item(0), da_tbl)

                                    tmpstr = da_tbl.st_result
                                    For k = 0 To 1
                                        ' The choices carry the values 1 (s_panduan_true) and 2
                                        ' (s_panduan_false), so the key in st_result is expected
                                        ' in that numbering.
                                        Dim k1 As Byte = IIf(k = 0, 1, 2)
                                        Dim k2 As String = IIf(k = 0, s_panduan_true, s_panduan_false)
                                        str1 = s_panduan_xuanxuan
                                        str &= String.Format(str1, lin, k1, k2) & s_huanhang

                                    Next
                                ' One text box per stored option. The key is left empty, and the
                                ' question text is inserted as it is, without replacestr.
                                Case 5
                                    cnttablestring &= String.Format(s_cnt_dapan_haslink, lin, st1.st_text, type_id, no)
                                    For k = 0 To myda_n1 - 1
                                        Dim da_tbl As da_tbl = DirectCast(st1.daanarray.Item(k), da_tbl)
                                        str1 = s_dapan_textbox
                                        str &= String.Format(str1, lin, no) & s_huanhang
                                        tmpstr = ""

                                    Next
                                ' Code question: the question text itself is the key, with one
                                ' text box per stored option.
                                Case 6
                                    cnttablestring &= String.Format(s_cnt_code, lin, st1.st_text, type_id, no)
                                    tmpstr = st1.st_text
                                    For k = 0 To myda_n1 - 1
                                        Dim da_tbl As da_tbl = DirectCast(st1.daanarray.Item(k), da_tbl)
                                        str1 = s_code_textbox
                                        str &= String.Format(str1, lin, no) & s_huanhang
                                    Next
                                Case 7 To 12

                                    ' A Static local in an instance method keeps its value for
                                    ' each modules instance across calls. The s_txtdaan_win block
                                    ' is therefore added before the first type-11 question of this
                                    ' instance only.
                                    Static firstwin As String = ""
                                    If type_id = 11 And firstwin = "" Then
                                        firstwin = String.Format(s_txtdaan_win)
                                        cnttablestring &= firstwin
                                    End If
                                    cnttablestring &= String.Format(s_cnt_shiti_qid, lin, no)

                                    Dim mystr As String = ""
                                    Dim ttishu As String = replacestr(st1.st_text)
                                    ' Questions with graph flag 1 get a picture or a picture
                                    ' button. realtype picks the picture-type prefix.
                                    If st1.st_graph = 1 Then
                                        Dim realtype As Byte
                                        ' For section types 8 to 10, a ti_type that is one of the
                                        ' six listed 2010/2016 values is used directly. Otherwise
                                        ' the type is shifted by 7, so 8, 9 and 10 become 15, 16
                                        ' and 17, the Word, Excel and PowerPoint grading types in
                                        ' get201Xresult.
                                        If type_id >= 8 And type_id <= 10 Then
                                            Select Case st1.ti_type
                                                Case encryption.shititype.excel2016, encryption.shititype.word2016, encryption.shititype.ppt2016,
                                                    encryption.shititype.ppt2010, encryption.shititype.word2010, encryption.shititype.Excel2010
                                                    realtype = CByte(st1.ti_type)
                                                Case Else
                                                    realtype = type_id + 7
                                            End Select
                                        Else
                                            realtype = type_id
                                        End If
                                        ' Pictures are looked up as realtype_qid.gif in the exam's
                                        ' picture directory; for example, type 15 and qid 203 give
                                        ' 15_203.gif.
                                        Dim src = IO.Path.Combine(mykaoshi.tempKs_idPicDir,
                                                                      String.Format("{0}_{1}.gif", realtype, st1.qid))
                                        ' An inline picture is used only when imagetype is 0 or 1,
                                        ' the file exists and image.isJpg accepts it. Imagetype 1
                                        ' embeds it as base64 and 0 refers to the file path.
                                        If (MyApp.imagetype = 0 Or MyApp.imagetype = 1) And File.Exists(src) AndAlso image.isJpg(src) Then
                                            If MyApp.imagetype = 1 Then
                                                mystr = String.Format(s_ibtn_format2, image.ImgToBase64String(src))
                                            Else
                                                mystr = String.Format(s_ibtn_format1, src)
                                            End If
                                            mykaoshi.writelog(mystr)
                                        Else
                                            ' Otherwise a button template is filled with the exam
                                            ' Url, realtype, qid and a random whole number from 0
                                            ' to 9999.
                                            mystr = String.Format(s_jscript_btn_kishihtml_win_1, mykaoshi.Url, realtype, st1.qid, Int(Rnd() * 10000))
                                        End If

                                    End If

                                    ttishu &= mystr & backgroundstr
                                    '题干
                                    ttishu &= s_huanhang & String.Format(s_win_tablea, lin, type_id, st1.qid)              '填充标识
                                    ' In pretest mode (global pretest flag 1 or zhtest 255), a
                                    ' second block carrying the question's score is added after
                                    ' the s_win_tablea block.
                                    If mykaoshi.global_pretest = 1 OrElse MyApp.zhtest = 255 Then
                                        ttishu &= String.Format(s_win_tableb, lin, type_id, st1.qid, st1.st_fs)
                                    End If
                                    str1 = s_sjcntwin
                                    str &= String.Format(str1, ttishu) & s_huanhang

                                    str1 = s_dapan_win_jq
                                    str &= String.Format(str1, lin) & s_huanhang
                            End Select
                            '给出序号与分数的对应
                            mykaoshi.clskstab.add_shiti(idx, i + 1, no, lin, sub1.type_id, st1.qid, lin, tmpstr, CSng(Math.Round(st1.st_fs, 2)))
                            ' The add_shiti call above has just registered this question's number,
                            ' label, type, qid, answer key and score rounded to 2 places. Here the
                            ' answer block with the answer line is added only when str2 was set,
                            ' which only happens for choice questions that have a correct option.
                            cnttablestring &= s_huanhang & str & _
                                IIf(str2 <> "", s_answer_sel & lin & s_answer_sel2 & str2 & s_answer_sel3, "") & s_answer_end & s_huanhang

                        Next j
                        ' Closes the navigation section opened for this msub.
                        If da <> "" Then da &= s_endtitletable

                    ' Fill-in questions: each blank is a separate navigation entry and a separate
                    ' scored item in clskstab.
                    Case 4 '填充
                        cnttablestring &= s_huanhang & String.Format(s_cnt_shuanxuan, idx, sub1.idx,
                                                                     sub1.desc, i + 1, sub1.type_id)
                        If sub1.desc <> "" Then
                            cnttablestring &= s_cnt_kongbaidesc
                        End If
                        For j = 0 To sub1.starray.Count - 1
                            st1 = DirectCast(sub1.starray.Item(j), shiti)
                            Dim tmpstr1 As String = st1.st_text
                            no += 1
                            lin = st1.lin_id
                            Dim codename As String = ""

                            myda_n1 = st1.daanarray.Count
                            For k = 0 To myda_n1 - 1
                                Dim da_tbl As da_tbl = DirectCast(st1.daanarray.Item(k), da_tbl)
                                ' & binds more loosely than +, so k + 1 is computed first. Label 7
                                ' gives the blank code 7, s_xian, then 1 for the first blank.
                                codename = (lin & s_xian & k + 1)
                                tmpstr = da_tbl.st_result
                                da &= s_huanhang & String.Format(s_sjval_kongbai, lin, codename, type_id)
                                ' Turns the numbered placeholders in the text into labelled ones,
                                ' so that [难题1] becomes [难题 followed by the blank code and ].
                                tmpstr1 = Replace(tmpstr1, String.Format("[难题{0}]", k + 1), String.Format("[难题{0}]", codename), 1, -1, CompareMethod.Text)
                                ' The question score is split evenly over its blanks and rounded
                                ' to 2 places: 3 points over 2 blanks gives 1.5 each, and 10 over
                                ' 3 gives 3.33. A question with no blanks never gets here, so
                                ' there is no division by zero.
                                mykaoshi.clskstab.add_shiti(idx, i + 1, no, codename, sub1.type_id, st1.qid, lin, tmpstr, CSng(Math.Round(st1.st_fs / myda_n1, 2)))
                            Next k
                            cnttablestring &= String.Format(s_cnt_shuanxuan_buranwei, lin, tmpstr1)
                        Next j
                        cnttablestring &= s_endtitletable

                End Select
            Next
            cnttablestring &= s_endtable
            ' The navigation string is the toggle link, then every section and question entry,
            ' then s_dbend.
            navstring = n & da & s_dbend
        End Sub

    End Class

#End Region


    ''' <summary>
    ''' Grades every question of each paper type the exam contains, for ids 7 to 12, against the
    ''' answer files under directorypath. It returns an empty string when done and puts the updated
    ''' paper list in fenarray. The label shows the question being graded, and each result goes to
    ''' clskstab.setfs and mytiarray.
    ''' </summary>
    Public Function markingbatchpaper(ByVal ks_id As String, ByVal directorypath As String, ByRef fenarray As ArrayList, ByVal labelobj As Windows.Forms.Label) As String

        ' When the Office XML size check fails, grading does not start and a Chinese error message
        ' is returned instead.
        If officeFilexmlService.checkofficexmlsize = False Then
            Return "文件格式错误,请联系开发商。"
        End If

        Dim debugarray As New ArrayList
        Dim i As Long
        Dim f As Long
        Dim e As Long
        Dim str As String = ""

        Dim type_t As String
        Dim type_t1 As String
        Dim type_Sheetname As String
        Dim mypaper As New ArrayList
        inipaper(mypaper)
        Dim filepath As String = ""
        Dim ti1 As New ti

        ' Marks each paper type that has a kaoshi_paper/type entry in the exam definition: it
        ' stores the full score and question total and sets pgoftype to 1 as the present flag.
        For i = 0 To mypaper.Count - 1
            Dim v_paper1 As paper = DirectCast(mypaper.Item(i), paper)
            Dim newt1 As Byte = v_paper1.id
            Dim subserios As New myxml(encryption.kaoshirootnode, "kaoshi_paper/type[@t_type_id='" & newt1 & "']")
            If subserios.read Then
                v_paper1.fenoftype = CSng(subserios.getAttributes("t_fs"))
                v_paper1.pgoftype = 1
                v_paper1.tishuoftype = subserios.getAttributes("t_total")
                ' The structure was unboxed as a copy, so it must be stored back or the values are
                ' lost.
                mypaper(i) = v_paper1
            End If
        Next

        For i = 0 To mypaper.Count - 1
            str = ""

            Dim v_paper2 As paper = DirectCast(mypaper.Item(i), paper)
            ' Paper types missing from the exam are skipped.
            If v_paper2.pgoftype = 0 Then Continue For
            ' Selects the paper file name (type_t) and the chkfen grading key (type_t1). Ids
            ' outside 7 to 12 are skipped, so the second Select below always sees 7 to 12.
            Select Case v_paper2.id
                Case 8
                    type_t = encryption.s_paper_word_s_b
                    type_t1 = encryption.sjwordnode
                    type_Sheetname = encryption.s_tilist_word_s_b
                Case 9
                    type_t = encryption.s_paper_ppt_s_b
                    type_t1 = encryption.sjexcelnode
                    type_Sheetname = encryption.s_tilist_excel_s_b
                Case 10
                    type_t = encryption.s_paper_access_s_b
                    type_t1 = encryption.s_paper_access_s_b
                    type_Sheetname = encryption.s_tilist_ppt_s_b
                Case 11
                    type_t = encryption.s_paper_excel_s_b
                    type_t1 = encryption.s_tilist_excel_s_1400
                    type_Sheetname = encryption.s_tilist_excel_s_1400
                Case 7
                    type_t = encryption.s_paper_excel_s_b
                    type_t1 = encryption.m_tilist_excel_s_b
                    type_Sheetname = encryption.m_tilist_excel_s_b
                Case 12
                    type_t = encryption.s_paper_word_z_b
                    type_t1 = encryption.m_tilist_word_z_b
                    type_Sheetname = encryption.m_tilist_excel_s_b
                Case Else
                    Continue For '不是四大类型，退出
            End Select

            filepath = IO.Path.Combine(directorypath, type_t)

            Select Case v_paper2.id
                Case 7, 8, 9, 10, 11, 12


                    Dim strx As String = String.Format(s_getkstibytypeid_sel, v_paper2.id)


                    Dim subser As New myxml(encryption.kaoshirootnode, strx)
                    e = 0
                    Dim reallistx As New ArrayList
                    Dim myinfo As String() = New String(2) {}
                    ' All question ids and scores are read into reallistx first; grading then runs
                    ' over that finished list.
                    While subser.read
                        myinfo = New String() {"", "", ""}
                        myinfo(0) = subser.getAttributes(s_attr_qid)
                        myinfo(1) = subser.getAttributes("t_fs")
                        myinfo(2) = ""
                        reallistx.Add(myinfo)
                    End While
                    subser = Nothing
                    Dim str00 As Object = Nothing
                    Dim codename, codevalue As String
                    Dim thefs As Single
                    Dim str0() As String

                    For e = 0 To reallistx.Count - 1
                        codename = ""
                        codevalue = ""
                        str = ""
                        debugarray.Clear()
                        myinfo = reallistx.Item(e)
                        ' Val returns 0 for an empty or non-numeric t_fs. get201Xresult then
                        ' treats a full score of 0 as 5.
                        thefs = Val(myinfo(1).ToString)
                        qid = myinfo(0)
                        labelobj.Refresh()
                        labelobj.Text = String.Format(s_labeltext1, qid)
                        labelobj.Refresh()
                        Dim str1 As String = ""
                        ' thefs is a Single passed to chkfen's ByRef String parameter, so VB turns
                        ' it into text on the way in and converts the text back into thefs after
                        ' the call. That is how the graded score comes back to this loop. For
                        ' example, 10 goes in as the full score and may come back as 7.5.
                        str1 = chkfen(type_t1, qid, filepath, thefs, debugarray, str00, True)
                        ' Only a result that splits into exactly two parts on "●" supplies a code
                        ' name and value. Results such as "True" or an empty string leave both
                        ' empty.
                        str0 = str1.Split("●"c)
                        If UBound(str0) = 1 Then
                            codename = str0(0)
                            codevalue = str0(1)
                        End If
                        ' Adds the earned score, not the full score, to the paper's running total.
                        v_paper2.stfenoftype += thefs

                        For f = 0 To debugarray.Count - 1
                            If debugarray.Item(f) Is Nothing Then Continue For
                            str &= debugarray.Item(f).ToString & s_douhao
                        Next

                        ' Grader messages are joined with s_douhao, and the s_screen and
                        ' s_huanhangyin strings are then removed.
                        str = Replace(Replace(str, s_screen, "", 1, -1, CompareMethod.Text), s_huanhangyin, "", 1, -1, CompareMethod.Text)
                        ' Records the paper id, the full score, the earned score and the messages.
                        ' The setfs call below then writes the earned score and any code name and
                        ' value to the final score table.
                        ti1.setti(v_paper2.id, CSng(myinfo(1)), thefs, myinfo(2), str)
                        '最后成绩单
                        mykaoshi.clskstab.setfs(v_paper2.id, qid, thefs, codename, codevalue)
                        ' ti is a structure, so Add stores a boxed copy and reusing ti1 for the
                        ' next question leaves the stored entries unchanged.
                        mytiarray.Add(ti1)
                        ' Saves the updated stfenoftype after every question, so the total stays
                        ' current even if a later question throws.
                        mypaper.Item(i) = v_paper2
                    Next
            End Select

        Next
        fenarray = mypaper
        Return ""
    End Function


    ''' <summary>
    ''' Grades a single question interactively and returns its grader messages as one string, giving
    ''' back the earned score through fen. A type that is not recognised returns an empty string
    ''' without grading.
    ''' </summary>
    Public Function markingpaper(ByVal type As String, ByVal qid As String,
                                 ByVal directorypath As String, ByRef fen As Single) As String
        Dim debugarray As New ArrayList
        Dim i As Long
        Dim str As String = ""

        Dim type_t As String
        Dim type_t1 As String

        ' Lowercasing adds nothing under Option Compare Text, which already compares without case.
        ' Each type is mapped to the same paper file and grading key as in the batch routine.
        Select Case type.ToLower
            Case encryption.s_tilist_word_s_b
                type_t = encryption.s_paper_word_s_b
                type_t1 = encryption.sjwordnode
            Case encryption.s_tilist_excel_s_b
                type_t = encryption.s_paper_ppt_s_b
                type_t1 = encryption.sjexcelnode
            Case encryption.s_tilist_ppt_s_b
                type_t = encryption.s_paper_access_s_b
                type_t1 = encryption.s_paper_access_s_b
            Case encryption.s_pgvalue_excel_s_b
                type_t = encryption.s_paper_excel_s_b
                type_t1 = encryption.m_tilist_excel_s_b
            Case encryption.s_tilist_excel_s_1400
                type_t = encryption.s_paper_excel_s_b
                type_t1 = encryption.s_tilist_excel_s_1400
            Case encryption.m_tilist_word_z_b
                type_t = encryption.s_paper_word_z_b
                type_t1 = encryption.m_tilist_word_z_b
            Case Else
                Return ""
        End Select
        ' The path is built by joining the parts with makedir, not with Path.Combine.
        directorypath = directorypath & makedir & type_t
        ' isbatch False makes chkfen show a message box for an unknown qid and turns on result and
        ' error lines in get201Xresult.
        chkfen(type_t1, qid, directorypath, fen, debugarray, Nothing, False)
        For i = 0 To debugarray.Count - 1
            If debugarray.Item(i) Is Nothing Then Continue For
            str &= debugarray.Item(i).ToString & s_douhao
        Next
        str = Replace(Replace(str, s_screen, "", 1, -1, CompareMethod.Text), s_huanhangyin, "", 1, -1, CompareMethod.Text)
        ' VB's Replace returns Nothing for a zero-length input, so when no messages were collected
        ' the result becomes a Chinese text meaning "no output".
        If str Is Nothing Then str = "没有输出。"
        Return str
    End Function


    ''' <summary>
    ''' Grades one question and returns its result as text. For the m_tilist_excel_s_b and
    ''' s_tilist_excel_s_1400 keys it uses the _chkfen_win or _chkfen_web grader. Otherwise it looks
    ''' the qid up in sjdetailnode and sends 2010/2016 Office and Access types to get201Xresult.
    ''' Since the return type is String, the Boolean returns come out as "True" or "False". fen
    ''' carries the full score in and the earned score out.
    ''' </summary>
    Private Function chkfen(ByVal type As String, ByVal qid As String,
                            ByVal filepath As String,
                            ByRef fen As String, ByRef debugarray As ArrayList, ByVal obj As Object,
                            Optional ByVal isbatch As Boolean = True) As String

        ' Keeps the full score before fen is overwritten by a grader.
        Dim myfen As Single = fen
        Dim t As String = ""
        Dim tmpstr As String = ""

        Dim composequid As String = ""
        Dim sjdetail As myxml

        Dim quid_t As Byte

        Select Case type.ToLower
            ' For these keys the sjdetail query uses the s_sjdetail_type type. For any other key t
            ' stays empty when the query is composed.
            Case encryption.sjwordnode, encryption.sjexcelnode, encryption.s_paper_access_s_b, encryption.m_tilist_word_z_b
                fen = 0
                t = s_sjdetail_type
                tmpstr = encryption.s_paper_excel2016_s_b_xlsx
            Case encryption.m_tilist_excel_s_b
                Dim mywin As New _chkfen_win
                mywin.makewinpaper(qid, fen)
                ' Logs the full score and the smaller of the full score and the earned score
                ' rounded to 1 place. For example, full 5 and earned 5.26 log 5, while earned 3.44
                ' logs 3.4.
                debugarray.Add(String.Format(s_getfenstr_standfen, myfen, IIf(myfen < Math.Round(Convert.ToSingle(fen), 1),
                                                                              myfen, Math.Round(Convert.ToSingle(fen), 1))))
                mywin = Nothing
                Return True
            Case encryption.s_tilist_excel_s_1400
                Dim myweb As New _chkfen_web
                myweb.makewinpaper(qid, fen)
                debugarray.Add(String.Format(s_getfenstr_standfen, myfen, IIf(myfen < Math.Round(Convert.ToSingle(fen), 1),
                                                                              myfen, Math.Round(Convert.ToSingle(fen), 1))))
                myweb = Nothing
                Return True
        End Select

        ' Builds the XPath for this question's detail entry from the type and the qid.
        composequid = String.Format(s_sjdetail_s_q_id_t, t, qid)
        sjdetail = New myxml(encryption.sjdetailnode, composequid)
        quid_t = 0
        ' A qid with no detail entry is reported in a message box when interactive, and skipped
        ' quietly in batch mode.
        If Not sjdetail.read Then
            If Not isbatch Then
                MsgBox(s_msg_noqid1 & qid & s_msg_noqid2)
                Return False
            Else
                Return ""
            End If
        Else
            Try
                quid_t = sjdetail.getAttributes("t_type_id")
                Select Case quid_t
                    ' Types 15 to 17 are the Word, Excel and PowerPoint types, 24 to 26 their 2016
                    ' forms, and 21 is Access (see get201Xresult). Interactive runs also ask for
                    ' the result line and, depending on MyApp._displayerr, the error details.
                    Case 15 To 17, 21, 24 To 26
                        If isbatch Then
                            get201Xresult(quid_t, qid, filepath, myfen, debugarray)
                        Else
                            get201Xresult(quid_t, qid, filepath, myfen, debugarray, MyApp._displayerr, 1)
                        End If
                        ' myfen went to get201Xresult through a ByRef String parameter and came
                        ' back holding the earned score, which is handed on to the caller here.
                        fen = myfen
                        Return True
                    Case Else

                End Select
            Catch ex As Exception
                Return ""
            End Try
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Prepares the answer files for one question, calls the ScoreServiceControl grader that
    ''' matches type_id, and returns the earned score in fen. On request it also adds a result line
    ''' and the error details to debugarray. Any failure in the outer block leaves fen at 0, with
    ''' the message added only when displayresult is 1.
    ''' </summary>
    Private Sub get201Xresult(ByVal type_id As Byte, ByVal s_curqid As String, ByVal filepath As String,
                              ByRef fen As String, ByRef debugarray As ArrayList, Optional ByVal displayerr As Byte = 0,
                              Optional displayresult As Byte = 0)
        Dim nowfen As Single
        Dim myaccess_fs As Single = 0

        ' A full score of 0 is treated as 5. For example, 0 becomes 5 and then feeds nowfen, while
        ' 8 stays 8.
        fen = IIf(fen = 0, 5, fen)

        Dim answerdoc, stuspecailpath, ks_idspecailpath As String
        answerdoc = s_answerdoc
        ' The candidate's working directory for this question. If it does not exist, grading stops
        ' at the check below with fen still 0.
        stuspecailpath = IO.Path.Combine(mykaoshi.tempStuSpecialdir, s_inkaoshiid & s_curqid)
        nowfen = fen
        ' fen is cleared before grading, so an error before a grader returns leaves a score of 0.
        fen = 0
        ks_idspecailpath = IO.Path.Combine(mykaoshi.tempStuSpecialdir, s_tilist)
        Try
            If Not IO.Directory.Exists(stuspecailpath) Then
                Throw New Exception(s_nocheckdir)
            End If
            Dim strfn As String = ""
            ' Selects the file-name suffix for each family: Word for 15/24, Excel for 16/25,
            ' PowerPoint for 17/26 and Access 2016 for 21.
            Select Case type_id
                Case 15, 24
                    strfn = s_xf_word
                Case 16, 25
                    strfn = s_xf_excel
                Case 17, 26
                    strfn = s_xf_ppt
                Case 21
                    strfn = s_xf_access2016
            End Select

            Dim tmpcase21 As Boolean
            Try
                Select Case type_id
                    Case 15 To 17, 24 To 26
                        Dim fs_qidfiles As String()
                        ' GetFiles reads qid & ss1 & strfn as a search pattern, which may contain
                        ' wildcards. Matching files are copied into the s_tilist special
                        ' directory, overwriting older copies.
                        fs_qidfiles = IO.Directory.GetFiles(filepath, s_curqid & ss1 & strfn,
                                                             IO.SearchOption.TopDirectoryOnly)
                        For Each _f In fs_qidfiles
                            Dim ffff As New System.IO.FileInfo(_f)
                            File.Copy(_f, System.IO.Path.Combine(ks_idspecailpath, ffff.Name), True)
                        Next
                        '复制到缓存
                        Dim temp_kaoshiguocheng As String
                        temp_kaoshiguocheng = IO.Path.Combine(filepath, s_curqid)
                        ' Supporting files kept in a qid-named subfolder are copied into a qid
                        ' subfolder of the special directory. Copy errors are ignored, so grading
                        ' goes ahead with whatever was copied.
                        If IO.Directory.Exists(temp_kaoshiguocheng) Then
                            Try
                                Dim ks_idspecialdirkaoshiqid As String
                                ks_idspecialdirkaoshiqid = IO.Path.Combine(ks_idspecailpath, s_curqid)
                                If Not IO.Directory.Exists(ks_idspecialdirkaoshiqid) Then IO.Directory.CreateDirectory(ks_idspecialdirkaoshiqid)
                                fs_qidfiles = IO.Directory.GetFiles(temp_kaoshiguocheng, s_curqid & ss1,
                                                                    IO.SearchOption.TopDirectoryOnly)
                                For Each _f In fs_qidfiles
                                    Dim ffff As New System.IO.FileInfo(_f)
                                    File.Copy(_f, System.IO.Path.Combine(ks_idspecialdirkaoshiqid,
                                                                         ffff.Name), True)
                                Next
                            Catch ex As Exception

                            End Try
                        End If

                    ' Access questions first read the stored score for the qid. myaccess_fs stays
                    ' 0 if it is missing or unreadable.
                    Case 21
                        Dim strx As String

                        strx = String.Format(s_getgjvallbag_onlyqid, s_curqid)
                        Dim subser As New myxml(encryption.sjdetailnode, strx)
                        Try
                            If subser.read Then
                                myaccess_fs = subser.getnodevalue(s_score)
                            End If
                        Catch ex As Exception

                        End Try
                        Dim temp_kaoshiguocheng As String
                        temp_kaoshiguocheng = IO.Path.Combine(filepath, s_curqid)
                        If IO.Directory.Exists(temp_kaoshiguocheng) Then
                            Try
                                Dim ks_idspecialdirkaoshiqid As String
                                ks_idspecialdirkaoshiqid = IO.Path.Combine(ks_idspecailpath, s_curqid)
                                If Not IO.Directory.Exists(ks_idspecialdirkaoshiqid) Then IO.Directory.CreateDirectory(ks_idspecialdirkaoshiqid)
                                Dim fs_qidfiles As String()
                                ' Only the pattern ss1 & strfn, without the qid prefix, is
                                ' searched in the qid subfolder.
                                fs_qidfiles = IO.Directory.GetFiles(temp_kaoshiguocheng, ss1 & strfn,
                                                                    IO.SearchOption.TopDirectoryOnly)
                                For Each _f In fs_qidfiles
                                    Dim ffff As New System.IO.FileInfo(_f)
                                    File.Copy(_f, System.IO.Path.Combine(ks_idspecialdirkaoshiqid,
                                                                         ffff.Name), True)
                                Next
                                ' After a successful copy, the Access grader and the s_2010.xml
                                ' lookup use the qid subfolder instead of the s_tilist directory.
                                ks_idspecailpath = ks_idspecialdirkaoshiqid
                            Catch ex As Exception

                            End Try
                        End If

                End Select
            Catch ex As Exception

            End Try

            tmpcase21 = False
            Select Case type_id
                Case 26
                    ' Each grader gets the candidate directory, the answer document name, the qid,
                    ' the prepared directory and the full score, and returns the earned score.
                    fen = ScoreServiceControls.ScoreServiceControl.GetPPTResult2016(stuspecailpath, answerdoc, s_curqid, ks_idspecailpath, nowfen, Nothing, False)
                Case 25
                    fen = ScoreServiceControls.ScoreServiceControl.GetExcelResult2016(stuspecailpath, answerdoc, s_curqid, ks_idspecailpath, nowfen, Nothing, False)
                Case 24
                    fen = ScoreServiceControls.ScoreServiceControl.GetWordResult2016(stuspecailpath, answerdoc, s_curqid, ks_idspecailpath, nowfen, Nothing, False)
                Case 17
                    fen = ScoreServiceControls.ScoreServiceControl.GetPPTResult(stuspecailpath, answerdoc, s_curqid, ks_idspecailpath, nowfen, Nothing, False)
                Case 16
                    fen = ScoreServiceControls.ScoreServiceControl.GetExcelResult(stuspecailpath, answerdoc, s_curqid, ks_idspecailpath, nowfen, Nothing, False)
                Case 15
                    fen = ScoreServiceControls.ScoreServiceControl.GetWordResult(stuspecailpath, answerdoc, s_curqid, ks_idspecailpath, nowfen, Nothing, False)
                Case 21
                    Try
                        fen = ScoreServiceControls.ScoreServiceControl.GetAccessResult(stuspecailpath, answerdoc, s_curqid, ks_idspecailpath, nowfen, Nothing, False)

                    Catch ex As Exception
                        ' An Access grader exception gives a score of "0" and sets tmpcase21, so a
                        ' second result line is added below.
                        fen = "0"
                        tmpcase21 = True
                    End Try
            End Select

            If displayresult = 1 Then
                ' Reports the full score and, when the earned score rounded to 1 place is below
                ' it, the earned score as returned; otherwise the full score rounded. For Access,
                ' the stored score is scaled as a percentage of the full score: 80 with full score
                ' 5 gives 4.
                debugarray.Add(String.Format(s_getfenstr_standfen_justfen, nowfen, IIf(nowfen > Math.Round(Convert.ToSingle(fen), 1),
                                                                                      fen, Math.Round(Convert.ToSingle(nowfen), 1)),
                                             IIf(myaccess_fs > 0, s_ziku & Math.Round(myaccess_fs * nowfen / 100, 1), "")))
                ' This line repeats the figures with the s_getfenstr_standfen_kong template and
                ' s_ziku_kong.
                If tmpcase21 Then
                    debugarray.Add(String.Format(s_getfenstr_standfen_kong, nowfen, IIf(nowfen > Math.Round(Convert.ToSingle(fen), 1),
                                                                                       fen, Math.Round(Convert.ToSingle(nowfen), 1)),
                                             IIf(myaccess_fs > 0, s_ziku_kong & Math.Round(myaccess_fs * nowfen / 100, 1), "")))

                End If
            End If

            ' Error details need both displayerr = 1 and a loaded st2010stelment.
            If displayerr = 1 Then
                If st2010stelment IsNot Nothing Then
                    Dim st2010filename As String
                    'excel 获取错误
                    '读取xml
                    st2010filename = IO.Path.Combine(ks_idspecailpath, "s_2010.xml")
                    ' s_2010.xml is read from the prepared directory, which is the qid subfolder
                    ' for a successfully copied Access question. A missing file or bad XML becomes
                    ' a debug line and a log entry.
                    Try
                        If Not System.IO.File.Exists(st2010filename) Then
                            Throw New Exception(s_nost2010xmlfile)
                        End If
                        Dim xdoc As New System.Xml.XmlDocument
                        xdoc.Load(st2010filename)
                        ' Replaces the shared node that printerror also searches, so it always
                        ' reflects the last question shown with error details.
                        encryption.sttypenamenode = xdoc.DocumentElement
                        Dim s_result_2010 As String = ""
                        Dim tmptype As String
                        '节点
                        s_result_2010 = ""
                        tmptype = String.Format("string_table/value")
                        Dim _mx As New myxml(encryption.sttypenamenode, tmptype)
                        Dim _l As New cls_typename
                        While (_mx.read)
                            ' Each key is the id followed by token and type, each cut to two
                            ' digits: Right("00" & x, 2) turns 5 into 05 and 123 into 23. So id 3,
                            ' token 1 and type 2 give 30102. The node's total is passed to a Byte
                            ' parameter and converted.
                            _l._addtype(_mx.getAttributes("id").ToString & Right("00" & _mx.getAttributes("token").ToString, 2) &
                                        Right("00" & _mx.getAttributes("type").ToString, 2),
                                        _mx.getAttributes("total").ToString, 0, 0)
                        End While

                        ' Only keys with a matching name in st2010stelment appear in the line that
                        ' is added.
                        s_result_2010 &= _l._gettype
                        _l = Nothing

                        If s_result_2010 <> "" Then debugarray.Add(s_result_2010)
                    Catch ex As Exception
                        debugarray.Add(ex.Message)
                        myLog.savelog(ex.Message, linlog.lintype.debug)
                    End Try
                End If
            End If

        Catch ex As Exception
            If displayresult = 1 Then debugarray.Add(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Looks up the name stored under the key st_type, two-digit qu_type, two-digit obj_type in the
    ''' shared type-name node, and builds a lost-points message when sourcefen is greater than afen.
    ''' If no name is found or no points were lost, the function's implicit result is returned,
    ''' which for a String is Nothing. An exception returns an empty string.
    ''' </summary>
    Private Function printerror(ByVal st_type As String, ByVal qu_type As Byte, ByVal obj_type As Byte, ByVal sourcefen As Single, ByVal afen As Single) As String
        Try


            Dim strname As String

            Dim returnstr As String = ""
            Dim sublong As myxml

            strname = String.Format(s_typenakikne_tt_q_o, st_type & Right("00" & qu_type, 2) & Right("00" & obj_type, 2))
            sublong = New myxml(encryption.sttypenamenode, strname)
            ' If several nodes match, the last value read wins.
            While sublong.read
                returnstr = sublong.getAttributes("value")
            End While

            If sourcefen > afen And returnstr <> "" Then
                printerror = String.Format(s_yueshufen_trefn, returnstr, afen, sourcefen)
            End If
        Catch ex As Exception
            printerror = ""
        End Try
    End Function


    ''' <summary>
    ''' Maps the three recognised type names to a paper file name and builds the candidate and
    ''' source paths. The result is True on every path: it is set at the start, returned for other
    ''' types, and left unchanged after an exception, whose message is shown in a message box.
    ''' </summary>
    Private Function isfilesource(ByVal TypeName As String, ByVal filepath As String, ByVal qid As String, Optional ByVal typeid As Byte = 0) As Boolean

        Dim f2path As String
        Dim d1path As String
        Dim t1 As String
        Dim realtypename As String
        isfilesource = True
        Try
            Select Case TypeName
                Case encryption.sjwordnode
                    t1 = encryption.s_paper_word_s_b
                Case encryption.sjexcelnode
                    t1 = encryption.s_paper_ppt_s_b
                Case encryption.s_paper_access_s_b
                    t1 = encryption.s_paper_access_s_b
                Case Else
                    Return True

            End Select

            realtypename = t1

            ' Typeids 15 to 17 add s_xf_access2016 to the file name.
            Select Case typeid
                Case 15, 16, 17
                    realtypename = t1 & s_xf_access2016
            End Select

            ' Paths are joined with makedir and s_filesep by concatenation, in the form dir,
            ' paper, qid, separator, name.
            d1path = mykaoshi.tempStuSpecialdir & makedir & t1 & makedir & qid & s_filesep & realtypename
            f2path = filepath & makedir & qid & s_filesep & realtypename

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Deletes the file if it exists and ignores any error, such as a locked file.
    ''' </summary>
    Private Sub clearfile(ByVal file As String)
        Try
            If System.IO.File.Exists(file) Then System.IO.File.Delete(file)
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Returns the named manifest resource stream from this assembly, or Nothing if no resource has
    ''' that name.
    ''' </summary>
    Public Function GetEmbeddedResource(ByVal strname As String) As Stream
        Return System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(strname)
    End Function
    ''' <summary>
    ''' Always returns True and leaves address as it was.
    ''' </summary>
    Public Function getftp(ByRef address As String) As Boolean
        Try
            getftp = True
        Catch ex As Exception
            Return False

        End Try
    End Function


    ''' <summary>
    ''' Holds one chart's properties as text in _data, indexed through _field. getdata looks up a
    ''' field by the number found from the sixth character of its name onward. bedone pairs an entry
    ''' with each _field position.
    ''' </summary>
    Public Class cls_chart_object
        Public bedone() As String
        Public _field() As Byte
        Private _data() As String
        Public Function getdata(ByVal fieldname As String) As String
            Try
                ' Mid from position 6 drops the first five characters and Val reads the number
                ' after them. For example, "field12" gives 12, the fifth entry of _field, so the
                ' result is _data(4), the legend flag. A name with no number gives 0, which is not
                ' in _field, so the result is empty.
                Dim mynum As Byte = Val(Mid(fieldname, 6))
                Dim i As Byte
                Dim subscript As Byte
                For i = 0 To _field.Length - 1
                    If mynum = _field(i) Then
                        subscript = i
                        Exit For
                    End If
                Next
                ' When nothing matched, the loop ends with i equal to the array length, so an
                ' empty string is returned instead of _data(0).
                If i >= _field.Length Then
                    Return ""
                End If
                Return _data(subscript)
            Catch ex As Exception
                Return ""
            End Try
        End Function
        Public Sub New(ByVal caption As String, ByVal sheetname As String, ByVal chartno As String, _
                                             ByVal charttype As String, ByVal haslegend As String, ByVal fontname As String, _
                                             ByVal fontcolorindex As String, ByVal fontsize As String)
            bedone = {"chart.hasx", ss1, ss1, code_as_chart_charttype, code_as_chart_charttype, "chart.hasx", code_as_chart_charttype, "chart.hasx"}
            ' _field lists the property numbers in the same order as _data: 1 caption, 6 sheet, 7
            ' chart number, 8 chart type, 12 legend, 3 font name, 13 font colour index, 4 font
            ' size. _data is sized 9, so its last slot stays empty.
            _field = {1, 6, 7, 8, 12, 3, 13, 4}
            ReDim _data(8)
            _data(0) = caption
            _data(1) = sheetname
            _data(2) = chartno
            ' Val turns the chart type into a number, and it is stored back as text. A haslegend
            ' matching s_yes, compared without case, is stored as 1 and anything else as 0.
            _data(3) = Val(charttype)
            _data(4) = IIf(haslegend = s_yes, 1, 0)
            _data(5) = fontname
            _data(6) = fontcolorindex
            _data(7) = fontsize
        End Sub


    End Class

    ''' <summary>
    ''' Holds one chart series' properties, with the same field-number lookup as cls_chart_object.
    ''' </summary>
    Public Class cls_chart_series
        Public bedone() As String
        Public _field() As Byte
        Private _data() As String

        Public Function getdata(ByVal fieldname As String) As String
            Try
                ' For example, "serie13" gives 13, the last _field entry, so the result is
                ' _data(6), the numeric chart type.
                Dim mynum As Byte = Val(Mid(fieldname, 6))
                Dim i As Byte
                Dim subscript As Byte
                For i = 0 To _field.Length - 1
                    If mynum = _field(i) Then
                        subscript = i
                        Exit For
                    End If
                Next

                If i >= _field.Length Then
                    Return ""
                End If
                Return _data(subscript)
            Catch ex As Exception
                Return ""
            End Try
        End Function
        Public Sub New(ByVal Formula As String, ByVal SeriesName As String, ByVal sheetname As String,
                ByVal chartno As String, ByVal Seriesno As String, ByVal Shadow As String, ByVal charttype As String)
            bedone = {"chart.hasx", "chart.hasx", ss1, ss1, ss1, code_as_chart_charttype, code_as_chart_charttype}
            ' Field numbers in _data order: 1 formula, 2 series name, 6 sheet, 7 chart number, 8
            ' series number, 12 shadow flag (1 when Shadow matches s_yes), 13 chart type.
            _field = {1, 2, 6, 7, 8, 12, 13}
            ReDim _data(6)
            _data(0) = Formula
            _data(1) = SeriesName
            _data(2) = sheetname
            _data(3) = chartno
            _data(4) = Val(Seriesno)
            _data(5) = IIf(Shadow = s_yes, 1, 0)
            _data(6) = Val(charttype)
        End Sub

    End Class

End Module
