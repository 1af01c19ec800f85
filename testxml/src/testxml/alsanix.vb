' Scores a candidate's operation questions and builds the HTML question list for a paper, sharing
' state through module fields such as mykaoshi, MyApp and st2010stelment. markingbatchpaper walks
' every category from inipaper, reads its questions from encryption.kaoshirootnode and passes each
' to ch; markingpaper does the same for a single question. ch hands some scorer names to
' _chkfen_win or _chkfen_web, and for the others looks the question up in encryption.sjdetailnode
' and calls get201Xresult. get201Xresult copies the answer files into a temporary folder and calls
' the ScoreServiceControl method for the question type. The modules class turns msub, shiti and
' Answer values into navigation and table markup and registers each question with
' mykaoshi.clskstab.
Option Compare Text
Option Explicit On
Imports System.IO
Imports System.Xml
Imports System.Text

Namespace Global.testxml
''' <summary>
''' Option Compare Text makes the =, &lt;&gt; and Select Case string comparisons in this module
''' ignore case, so for example "iiii" and "IIII" are treated as the same scorer name.
''' </summary>
Module alsanix
    Public webipaddress As String
    Public OutParam As String
    ''' <summary>
    ''' Overwritten with each question ID as markingbatchpaper loops; markingpaper and ch take their
    ''' own qid parameter, which hides this field inside them.
    ''' </summary>
    Private qid As String
    Private outputstr As String
    Private outputfile As String
    ''' <summary>
    ''' Receives one TestItem per question scored by markingbatchpaper, appended in scoring order
    ''' across all calls.
    ''' </summary>
    Private mytiarray As ArrayList = New ArrayList
    Public mykaoshi As Kaoshi.kaoshiparamaters
    Public _CabFileModel As Kaoshi.CabFileModel
    Public MyApp As AppModel
    Public myLog As linlog
    Public st2010typenamexmldoc As New XmlDocument
    ''' <summary>
    ''' When Nothing, get201Xresult skips the rootnameinfo.xml check and cls_typename._gettype
    ''' returns an empty string.
    ''' </summary>
    Public st2010stelment As XmlElement
    Public Const xmldatasetfile As String = "答案.xml"
    ''' <summary>
    ''' One sub-section of a module. type_id picks the rendering branch in modules.getlftstring (51,
    ''' 4, or 1 to 3 and 5 to 20), and starray holds its shiti values.
    ''' </summary>
    Public Structure msub
        Public idx As Byte '子目录序号
        Public title As String '子目录标题
        Public desc As String '子目录描述
        Public starray As ArrayList '试题数据结构一组
        Public b_rnd As Byte '是否随机排列
        Public type_id As Byte '子目录类型
        Public lab_name As String '试题英文标签
        Public ItemCount As Byte '试题个数
        Public Score As Double '试题分数
        ''' <summary>
        ''' starray always starts empty; shiti values are appended to it after construction.
        ''' </summary>
        Public Sub New(ByVal v_idx As Byte, ByVal v_title As String, ByVal v_desc As String, ByVal v_b_rnd As Byte, ByVal v_type_id As Byte, ByVal v_lab_name As String, ByVal v_st_shu As Byte, ByVal v_st_fs As Double, ByVal starraycount As Int16)
            idx = v_idx
            title = v_title
            desc = v_desc
            b_rnd = v_b_rnd
            type_id = v_type_id
            lab_name = v_lab_name
            ItemCount = v_st_shu
            Score = v_st_fs
            starray = New ArrayList()
        End Sub
    End Structure
    ''' <summary>
    ''' One question. daanarray holds its Answer values, whose order is shuffled at display time for
    ''' single and multiple choice.
    ''' </summary>
    Public Structure shiti
        Public st_graph As Byte '试题图片序号
        Public st_idx As Byte '试题序号
        Public QuestionId As String '试题ID
        Public LineId As String '试题英文标签
        Public ItemCount As Byte '试题小题数
        Public Score As Double '试题分数
        Public st_text As String '试题考生文字部分
        Public da_rnd As Byte '答案是否随机
        Public pretest As String '后台定义的题型类型
        Public ti_type As encryption.shititype '试题类型
        Public daanarray As ArrayList '答案数组 方便随机处理
        Public Sub New(ByVal v_st_graph As Byte, ByVal v_st_idx As Byte,
                       ByVal v_qid As String,
                       ByVal v_lin_id As String,
                       ByVal v_st_shu As Byte, ByVal v_st_fs As Double, ByVal v_st_text As String, ByVal v_da_rnd As Byte, ByVal v_pretest As Byte, ByVal v_ti_type As encryption.shititype)
            st_graph = v_st_graph
            st_idx = v_st_idx
            QuestionId = v_qid
            LineId = v_lin_id
            ItemCount = v_st_shu
            Score = v_st_fs
            st_text = v_st_text
            da_rnd = v_da_rnd
            daanarray = New ArrayList()
            ' pretest is a String, so the Byte argument is stored as its decimal text, e.g. 1
            ' becomes "1".
            pretest = v_pretest
            ti_type = v_ti_type
        End Sub
    End Structure

    ''' <summary>
    ''' One option of a question. getlftstring treats an st_result equal to 1 as correct and
    ''' registers AnswerNo, not the display letter, with clskstab.
    ''' </summary>
    Public Structure Answer
        Public AnswerNo As Byte '选项序号
        Public st_graph As Byte '结果对应试题序号
        Public st_item As String '选项内容
        Public st_result As String '选项结果
        Public Score As Double
        Public Sub New(ByVal v_st_graph As Byte, ByVal v_da_no As Byte, ByVal v_ti_fs As Double, ByVal v_st_item As String, ByVal v_st_result As String)
            st_graph = v_st_graph
            AnswerNo = v_da_no
            Score = v_ti_fs
            st_result = v_st_result
            st_item = v_st_item
        End Sub
    End Structure
    ''' <summary>
    ''' One scoring category. markingbatchpaper fills fenoftype and tishuoftype from the question
    ''' bank, sets pgoftype to 1 when the bank has the category, and sums scored marks into
    ''' stfenoftype.
    ''' </summary>
    Public Structure paper
        Public tsname As String
        Public fsname As String
        Public typename As String
        Public pgnoname As String
        Public PaperId As Byte
        Public fenoftype As Single
        Public stfenoftype As Single
        Public tishuoftype As Byte
        Public pgoftype As Byte
        Public fenmessage As String
        ''' <summary>
        ''' Resets the score fields so one local paper variable can be reused for each entry;
        ''' ArrayList.Add boxes a copy of the structure, so later setname calls do not change
        ''' entries already added.
        ''' </summary>
        Public Sub setname(ByVal _id As Byte, ByVal tn As String, ByVal fn As String, ByVal pgn As String, ByVal tyn As String)
            PaperId = _id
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
    ''' Result record for one scored question: fenoftype holds the bank mark, stfenoftype the scored
    ''' mark and fenmessage the debug text.
    ''' </summary>
    Public Structure TestItem
        Public TestItemId As Byte '试卷序号
        Public fenoftype As Single
        Public stfenoftype As Single
        Public st_text As String
        Public fenmessage As String
        Public Sub setti(ByVal _id As Byte, ByVal _fenoftype As Single, ByVal _stfenoftype As Single, ByVal _st_text As String, ByVal _fenmessage As String)
            TestItemId = _id
            fenoftype = _fenoftype
            stfenoftype = _stfenoftype
            st_text = _st_text
            fenmessage = _fenmessage
        End Sub
    End Structure
    ''' <summary>
    ''' Maps a category number to the folder that holds its answer files under tfolder. Type 12
    ''' appends the question ID, e.g. qid "35" gives tfolder\II035; numbers with no case return an
    ''' empty string.
    ''' </summary>
    Public Function getspecalpath(ByVal type_id As Byte, ByVal tfolder As String, ByVal qid As String) As String
        getspecalpath = ""
        Dim st_tesfilename As String = ""
        Select Case type_id
            Case 7, 11
                st_tesfilename = "R006"
            Case 8
                st_tesfilename = "R200"
            Case 9 : st_tesfilename = "R201"
            Case 10 : st_tesfilename = "R203"
            Case 12
                st_tesfilename = "II0" & qid
        End Select
        If st_tesfilename <> "" Then
            getspecalpath = Path.Combine(tfolder, st_tesfilename)
        End If
    End Function
    ''' <summary>
    ''' Appends thirteen category entries. ID 21 is added between 11 and 12, so list order is not ID
    ''' order; markingbatchpaper switches on PaperId, not on list position.
    ''' </summary>
    Public Sub inipaper(ByRef mypaper1 As ArrayList)
        Dim p As testxml.alsanix.paper
        p.setname(1, "单项选择题", "单项选择题", "第一部分", "单选题")
        mypaper1.Add(p)
        p.setname(2, "多项选择题", "多项选择题", "第二部分", "多选题")
        mypaper1.Add(p)

        p.setname(3, "判断题", "判断题", "第一部分", "判断题")
        mypaper1.Add(p)

        p.setname(4, "填空题", "填空题", "第二部分", "填空题")
        mypaper1.Add(p)

        p.setname(5, "计算题", "计算题", "第一部分", "计算题")
        mypaper1.Add(p)

        p.setname(6, "点选题", "点选题", "第一部分", "点选题")
        mypaper1.Add(p)

        p.setname(7, "Word", "操作题", "第二部分", "word操作题")
        mypaper1.Add(p)

        p.setname(8, "Office2016Word", "操作题", "第二部分", "word2016操作题")
        mypaper1.Add(p)
        p.setname(9, "Office2016PowerPoint", "操作题", "第二部分", "ppt2016操作题")
        mypaper1.Add(p)
        p.setname(10, "Word2010", "操作题", "第二部分", "word2010操作题")
        mypaper1.Add(p)
        p.setname(11, "PowerPoint2010", "操作题", "第二部分", "ppt2010操作题")
        mypaper1.Add(p)

        p.setname(21, "Office2016Excel", "操作题", "第二部分", "excel2016操作题")
        mypaper1.Add(p)

        p.setname(12, "Excel2010", "操作题", "第二部分", "excel2010操作题")
        mypaper1.Add(p)
    End Sub

    ''' <summary>
    ''' Scores every assigned operation question of the candidate in two passes and returns the
    ''' categories through fenarray. Returns an error text only when
    ''' officeFilexmlService.checkofficexmlsize is False; otherwise an empty string, even when
    ''' single questions could not be scored.
    ''' </summary>
    Public Function markingbatchpaper(ByVal ks_id As String, ByVal directorypath As String, ByRef fenarray As ArrayList, ByVal labelobj As Label) As String
        If officeFilexmlService.checkofficexmlsize = False Then
            Return ("批量判分暂只支持32位操作系统")
        End If
        Dim debugarray As ArrayList = New ArrayList
        Dim j, i, tiidx As Long
        Dim tfen As Single
        Dim _fendebug As String = "" '输出操作题错误信息
        Dim st_pgword, st_tsword, st_typename As String
        Dim st_batchpaperarray As New ArrayList
        inipaper(st_batchpaperarray)
        Dim st As paper
        Dim specalfolder As String = ""
        Dim myti As TestItem
        ' First pass: marks a category as assigned when the bank has a 题库 node for its tp_no, and
        ' copies its total mark and question count from the st_fs and st_shu attributes.
        For j = 0 To st_batchpaperarray.Count - 1
            st = CType(st_batchpaperarray.Item(j), paper)
            Dim tpno As Byte = st.PaperId
            Dim mkaoshi As New myxml(encryption.kaoshirootnode, "试卷/试题/试题[@tp_no='" & tpno & "']/题库")
            If mkaoshi.read() Then
                st.fenoftype = mkaoshi.getAttributes("st_fs")
                st.pgoftype = 1
                st.tishuoftype = mkaoshi.getAttributes("st_shu")
                ' paper is a structure, so the changed copy must be written back into the list or
                ' the update is lost.
                st_batchpaperarray(j) = st
            End If
        Next
        ' Second pass: categories left with pgoftype 0, and IDs outside 7 to 12, are skipped.
        For j = 0 To st_batchpaperarray.Count - 1
            _fendebug = ""
            st = CType(st_batchpaperarray.Item(j), paper)
            If st.pgoftype = 0 Then '任务没分配不显示
                Continue For
            End If

            ' Chooses the answer subfolder (st_pgword) and the scorer name passed to ch
            ' (st_tsword) for each category.
            Select Case st.PaperId
                Case 8
                    st_pgword = "R200"
                    st_tsword = "II"
                    st_typename = "i"
                Case 9
                    st_pgword = "R201"
                    st_tsword = "III"
                    st_typename = "ii"
                Case 10
                    st_pgword = "R203"
                    st_tsword = "R203"
                    st_typename = "iii"
                Case 11
                    st_pgword = "R006"
                    st_tsword = "全"
                    st_typename = "全"
                Case 7
                    st_pgword = "R006"
                    st_tsword = "IIII"
                    st_typename = "IIII"

                Case 12
                    st_pgword = "R008"
                    st_tsword = "七"
                    st_typename = "IIII"

                Case Else
                    Continue For
            End Select

            specalfolder = Path.Combine(directorypath, st_pgword)

            Select Case st.PaperId
                Case 7, 8, 9, 10, 11, 12
                    ' Collects the ID and mark of every question in the category first, then drops
                    ' the reader before any scoring starts.
                    Dim sql As String = String.Format("试卷/试题/试题[@tp_no ='{0}']", st.PaperId)
                    Dim mtysj As New myxml(encryption.kaoshirootnode, sql)
                    Dim tiall As New ArrayList
                    Dim tiinfo(2) As String
                    While mtysj.read
                        ' A new array per question is required; reusing one array would leave
                        ' every list entry pointing at the last question's values.
                        tiinfo = New String() {"", "", ""}
                        tiinfo(0) = mtysj.getAttributes("st_id")
                        tiinfo(1) = mtysj.getAttributes("st_fs")
                        tiinfo(2) = ""
                        tiall.Add(tiinfo)
                    End While

                    mtysj = Nothing
                    Dim currentsdi As Object = Nothing

                    For tiidx = 0 To tiall.Count - 1
                        Dim errcode As String = ""
                        Dim errmsg As String = ""
                        _fendebug = ""
                        debugarray.Clear()
                        tiinfo = tiall.Item(tiidx)
                        ' Val reads the leading number, e.g. "2.5" gives 2.5, and a non-numeric
                        ' mark gives 0.
                        tfen = Val(tiinfo(1))
                        qid = tiinfo(0)
                        ' Refreshing before and after the text change makes the label repaint with
                        ' the current ID while the loop keeps the UI thread busy.
                        labelobj.Refresh()
                        labelobj.Text = String.Format("ID:{0}", qid)
                        labelobj.Refresh()
                        Dim myshujuall As String
                        Dim myarray() As String
                        ' tfen goes in as the bank mark and comes back as the scored mark: ch's
                        ' fen parameter is a ByRef String, so VB copies the Single into a
                        ' temporary string and converts it back after the call, e.g. 5 in and
                        ' "3.5" out leaves tfen at 3.5.
                        myshujuall = ch(type:=st_tsword, qid:=qid, filepath:=specalfolder, fen:=tfen,
                                        debugarray:=debugarray, obj:=currentsdi, isbatch:=True)
                        ' errcode and errmsg are filled only when the result holds exactly one ●
                        ' separator, e.g. "E1●text"; the results "True", "False" and "" that ch
                        ' itself returns leave both empty.
                        myarray = myshujuall.Split("●"c)
                        If UBound(myarray) = 1 Then
                            errcode = myarray(0)
                            errmsg = myarray(1)
                        End If
                        ' Adds the scored mark, not the bank mark, to the category total.
                        st.stfenoftype += tfen
                        For i = 0 To debugarray.Count - 1
                            If debugarray(i) Is Nothing Then Continue For
                            _fendebug += debugarray(i).ToString & vbCrLf
                        Next
                        ' Removes two marker phrases from the collected debug lines before they
                        ' are stored.
                        _fendebug = Replace(Replace(_fendebug, "计算题按键", ""), "新守分方式", "")
                        ' TestItemId takes the category ID, and the bank mark text in tiinfo(1) is
                        ' converted to Single by setti's parameter.
                        myti.setti(st.PaperId, tiinfo(1), tfen, tiinfo(2), _fendebug)
                        mykaoshi.clskstab.setfs(st.PaperId, qid, tfen, errcode, errmsg)
                        mytiarray.Add(myti)
                        ' Written back after every question so the running stfenoftype survives in
                        ' the list.
                        st_batchpaperarray(j) = st
                    Next
            End Select
        Next
        ' fenarray receives all categories, including unassigned ones whose pgoftype is still 0.
        fenarray = st_batchpaperarray
        Return ""
    End Function

    ''' <summary>
    ''' Scores one question interactively and returns its debug text; fen carries the bank mark in
    ''' and the scored mark out through ch.
    ''' </summary>
    Public Function markingpaper(ByVal type As String, ByVal qid As String, ByVal directorypath As String, ByRef fen As Single) As String
        Dim debugarray As ArrayList = New ArrayList
        Dim i As Long
        Dim _fendebug As String = "" '输出操作题错误信息
        Dim st_folder, st_tesfilename As String
        ' Type names match regardless of case. Each case also takes the name that
        ' frmtest.recheckti passes for the same papers. "iv" maps to the scorer name that batch
        ' paper 7 uses directly. Unknown types return "" without scoring.
        Select Case type.ToLower
            Case "i", "select"
                st_folder = "R200"
                st_tesfilename = "II"
            Case "ii", "fen_fib"
                st_folder = "R201"
                st_tesfilename = "III"
            Case "iii", "feng_object"
                st_folder = "R203"
                st_tesfilename = "R203"
            Case "iv", "select_sort"
                st_folder = "R006"
                st_tesfilename = "IIII"
            Case "全", "fenshuict"
                st_folder = "R006"
                st_tesfilename = "全"
            Case "七", "subjective_question"
                st_folder = "R008"
                st_tesfilename = "七"

            Case Else
                Return ""
        End Select
        ' Answer files are read from the category subfolder, e.g. directorypath D:\ks with type
        ' "ii" gives D:\ks\R201.
        directorypath = directorypath & "\" & st_folder
        ' The return value of ch is not used; problems show up as a message box inside ch or as
        ' lines in debugarray.
        ch(type:=st_tesfilename, qid:=qid, filepath:=directorypath, fen:=fen, debugarray:=debugarray, obj:=Nothing, isbatch:=False)

        For i = 0 To debugarray.Count - 1
            If debugarray(i) Is Nothing Then Continue For
            _fendebug = _fendebug + debugarray(i).ToString & vbCrLf
        Next
        _fendebug = Replace(Replace(_fendebug, "计算题按键", ""), "新守分方式", "")
        ' Microsoft.VisualBasic Replace returns Nothing for an empty input, so when ch produced no
        ' debug lines this not-found text is returned.
        If _fendebug Is Nothing Then
            _fendebug = "未找到试题在试卷!"
        End If
        Return _fendebug
    End Function

    ''' <summary>
    ''' Scores one question by scorer name. IIII goes to _chkfen_win and 全 to _chkfen_web; II, III,
    ''' R203 and 七 look up the question's pre_type and score through get201Xresult. Returns "True"
    ''' when a scorer ran, "False" only for a missing question in interactive mode, otherwise an
    ''' empty string.
    ''' </summary>
    Private Function ch(ByVal type As String, ByVal qid As String, ByVal filepath As String, ByRef fen As String, ByRef debugarray As ArrayList, ByVal obj As Object, Optional ByVal isbatch As Boolean = True) As String
        ' Keeps the incoming bank mark, because fen may be reset to 0 below.
        Dim _fen As Single = CType(fen, Single)
        Dim filepath_Integrity As String = ""
        Dim filepath_Coherence As String = ""
        Dim xmlobj As myxml
        If type.ToLower = "ii" Or type.ToLower = "iii" Or type.ToLower = "r203" Or type.ToLower = "七" Then
            ' Resetting fen means every early return on this path hands 0 back to the caller; only
            ' a completed get201Xresult call overwrites it.
            fen = 0
            filepath_Integrity = "整体性"
            filepath_Coherence = "连续性"

        ElseIf type.ToLower = "iiii" Then
            Dim ifen As New _chkfen_win
            ifen.makewinpaper(qid,
                              fen)

            ' The logged actual mark is the smaller of the bank mark and the scorer's mark rounded
            ' to one place, e.g. bank 5 with 5.26 logs 5, and with 3.14 logs 3.1; fen itself is
            ' passed back unrounded.
            debugarray.Add(String.Format("理论分:{0} 实得分:{1}", _fen, IIf((_fen < Math.Round(Convert.ToSingle(fen), 1)), _fen, Math.Round(Convert.ToSingle(fen), 1))))
            ifen = Nothing
            Return "True"
        ElseIf type.ToLower = "全" Then
            Dim web As New _chkfen_web
            web.makewinpaper(qid,
                             fen)
            debugarray.Add(String.Format("理论分:{0} 实得分:{1}", _fen, IIf((_fen < Math.Round(Convert.ToSingle(fen), 1)), _fen, Math.Round(Convert.ToSingle(fen), 1))))
            web = Nothing
            Return "True"
        End If
        ' Finds the question by qid among child nodes whose st_pretest equals the
        ' filepath_Integrity text.
        Dim tistrsql As String = String.Format("试卷/试题/试题/题库/子节点[@st_pretest='{0}' and @qid='{1}']", filepath_Integrity, qid)
        xmlobj = New myxml(encryption.sjdetailnode, tistrsql)

        Dim xmltype As Byte = 0
        ' Interactive runs report a missing question in a message box; batch runs skip it silently
        ' with fen already 0.
        If xmlobj.read = False Then
            If isbatch = False Then
                MsgBox("技术错误:" & qid & "该试题未在试题总规则中发现")
                Return "False"
            Else
                Return ""
            End If
        End If
        Try
            ' pre_type must convert to Byte; a non-numeric or out-of-range value throws, and the
            ' catch returns an empty string with fen still 0.
            xmltype = xmlobj.getAttributes("pre_type")
            Select Case xmltype
                ' Only these seven question types are scored here; any other pre_type falls
                ' through to the final empty result.
                Case encryption.shititype.word2010, encryption.shititype.excel2010, encryption.shititype.ppt2010, encryption.shititype.access2010, encryption.shititype.word2016, encryption.shititype.excel2016, encryption.shititype.ppt2016 '信息技术试题题库可以归整到一个文件中 ，加上题型编号 获取文件地址的时候刚好可以用题型编号获取

                    If isbatch Then

                        ' Batch runs keep the defaults of 0 for displayerr and displayresult, so
                        ' get201Xresult adds no debug lines.
                        get201Xresult(type_id:=xmltype, s_curqid:=qid, filepath:=filepath, fen:=_fen, debugarray:=debugarray)

                    Else

                        get201Xresult(type_id:=xmltype, s_curqid:=qid, filepath:=filepath, fen:=_fen, debugarray:=debugarray, displayerr:=MyApp._displayerr, displayresult:=1)
                    End If
                    ' _fen now holds the scored mark that get201Xresult wrote through its ByRef
                    ' String parameter.
                    fen = _fen
                    Return "True"
            End Select
        Catch ex As Exception
            Return ""
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Scores one operation question: copies the question's files from filepath into the temporary
    ''' picture folder, then calls the ScoreServiceControl method for type_id with the candidate
    ''' folder and the bank mark. fen carries the bank mark in and the scored mark out, and any
    ''' exception leaves it at 0.
    ''' </summary>
    Private Sub get201Xresult(ByVal type_id As Byte, ByVal s_curqid As String, ByVal filepath As String, ByRef fen As String, ByRef debugarray As ArrayList, Optional ByVal displayerr As Byte = 0, Optional ByVal displayresult As Byte = 0)
        Dim _fen As Single
        Dim fen_w_measure As Single = 0
        ' A bank mark of 0 is scored as 5 points.
        fen = IIf(fen = 0, 5, fen)
        Dim samplepublicdir As String = "项目档案"
        Dim strStuDir As String
        Dim sampledirrlation As String
        Dim tmppath As String
        ' Candidate folder is tempStuSpecialdir\项目档案\<qid>.
        strStuDir = IO.Path.Combine(mykaoshi.tempStuSpecialdir, "项目档案\" & s_curqid)
        _fen = CType(fen, Single)
        ' Cleared before any work so that every exception thrown below leaves the caller with 0.
        fen = 0
        tmppath = IO.Path.Combine(mykaoshi.tempStuSpecialdir, "图片")
        Try
            ' Without the candidate folder nothing is copied or scored; the message reaches
            ' debugarray only when displayresult is 1.
            If IO.Directory.Exists(strStuDir) = False Then
                Throw New Exception("路径不存在")
            End If
            ' Extension filter per type. With a three-letter extension Directory.GetFiles also
            ' matches longer ones, so ".doc" picks up .docx files as well.
            Dim filefilter As String = ""
            Select Case type_id
                Case encryption.shititype.word2010, encryption.shititype.word2016 : filefilter = ".doc"
                Case encryption.shititype.excel2010, encryption.shititype.excel2016 : filefilter = ".xls"
                Case encryption.shititype.ppt2010, encryption.shititype.ppt2016 : filefilter = ".ppt"
                Case encryption.shititype.access2010 : filefilter = ".mdb"
            End Select
            Try
                Select Case type_id
                    Case encryption.shititype.word2010, encryption.shititype.excel2010, encryption.shititype.ppt2010, encryption.shititype.word2016, encryption.shititype.excel2016, encryption.shititype.ppt2016
                        Dim st_filearray As String()
                        ' Copies top-level files named <qid>*<ext> into the picture folder,
                        ' overwriting earlier copies; e.g. qid 35 with .xls matches 35.xls and
                        ' 35a.xlsx.
                        st_filearray = IO.Directory.GetFiles(filepath, s_curqid & "*" & filefilter, SearchOption.TopDirectoryOnly)
                        For Each _file In st_filearray
                            Dim tmpfile As FileInfo = New FileInfo(_file)
                            IO.File.Copy(_file, IO.Path.Combine(tmppath, tmpfile.Name), True)
                        Next
                        ' If filepath holds a subfolder named after the question, its <qid>* files
                        ' are copied into tmppath\<qid>; failures in this block are ignored and
                        ' scoring goes on.
                        Dim qidfolder As String = Path.Combine(filepath, s_curqid)
                        If Directory.Exists(qidfolder) Then

                            Try
                                Dim tmpdir As String = Path.Combine(tmppath, s_curqid)
                                If Directory.Exists(tmpdir) = False Then
                                    Directory.CreateDirectory(tmpdir)
                                End If

                                Dim qidfiles() As String
                                qidfiles = System.IO.Directory.GetFiles(qidfolder, s_curqid & "*", SearchOption.TopDirectoryOnly)
                                For Each _file In qidfiles
                                    Dim tmpfile As FileInfo = New FileInfo(_file)
                                    IO.File.Copy(_file, IO.Path.Combine(tmpdir, tmpfile.Name), True)
                                Next

                            Catch ex As Exception

                            End Try
                        End If
                    Case encryption.shititype.access2010

                        ' Reads the 路线测量得分 attribute of the question's 得分 node; it only feeds the
                        ' debug text, as a percentage of the bank mark.
                        Dim sql As String = String.Format("试卷/试题/试题/题库/子节点[@qid='{0}']/得分", s_curqid)
                        Dim shitixmlobj As New myxml(encryption.sjdetailnode, sql)
                        Try
                            If shitixmlobj.read Then
                                fen_w_measure = shitixmlobj.getnodevalue("@路线测量得分")
                            End If

                        Catch ex As Exception

                        End Try
                        Dim qidfolder As String = Path.Combine(filepath, s_curqid)
                        If Directory.Exists(qidfolder) Then
                            Try
                                Dim tmpdir As String = Path.Combine(tmppath, s_curqid)
                                If Directory.Exists(tmpdir) = False Then
                                    Directory.CreateDirectory(tmpdir)
                                End If

                                Dim qidfiles() As String
                                ' For this type every file with the filter's extension in the
                                ' question subfolder is copied, not only <qid>* names.
                                qidfiles = System.IO.Directory.GetFiles(qidfolder, "*" & filefilter, SearchOption.TopDirectoryOnly)
                                For Each _file In qidfiles
                                    Dim tmpfile As FileInfo = New FileInfo(_file)
                                    IO.File.Copy(_file, IO.Path.Combine(tmpdir, tmpfile.Name), True)
                                Next
                                ' The scorer below then reads from tmppath\<qid>; if the copy
                                ' throws, tmppath stays the picture folder.
                                tmppath = tmpdir
                            Catch ex As Exception

                            End Try
                        End If
                End Select

            Catch ex As Exception
                ' A copy that fails goes to the outer catch: no score from missing or stale files.
                Throw
            End Try
            Dim isaccesserr As Boolean = False
            ' Each scorer receives the candidate folder, the sample folder name 项目档案, the question
            ' ID, the folder holding the copied files and the bank mark, and its result becomes
            ' fen.
            Select Case type_id
                Case encryption.shititype.ppt2016
                    fen = testxml.ScoreServiceControls.ScoreServiceControl.GetPPTResult2016(strStuDir, samplepublicdir, s_curqid, tmppath, _fen, Nothing, False)

                Case encryption.shititype.excel2016
                    fen = testxml.ScoreServiceControls.ScoreServiceControl.GetExcelResult2016(strStuDir, samplepublicdir, s_curqid, tmppath, _fen, Nothing, False)
                Case encryption.shititype.word2016
                    fen = testxml.ScoreServiceControls.ScoreServiceControl.GetWordResult2016(strStuDir, samplepublicdir, s_curqid, tmppath, _fen, Nothing, False)

                Case encryption.shititype.ppt2010
                    fen = testxml.ScoreServiceControls.ScoreServiceControl.GetPPTResult(strStuDir, samplepublicdir, s_curqid, tmppath, _fen, Nothing, False)
                Case encryption.shititype.excel2010
                    fen = testxml.ScoreServiceControls.ScoreServiceControl.GetExcelResult(strStuDir, samplepublicdir, s_curqid, tmppath, _fen, Nothing, False)
                Case encryption.shititype.word2010
                    fen = testxml.ScoreServiceControls.ScoreServiceControl.GetWordResult(strStuDir, samplepublicdir, s_curqid, tmppath, _fen, Nothing, False)
                Case encryption.shititype.access2010
                    ' An exception from this scorer scores 0 and sets isaccesserr instead of
                    ' reaching the outer catch, so the debug output can report the failed save.
                    Try
                        fen = testxml.ScoreServiceControls.ScoreServiceControl.GetAccessResult(strStuDir, samplepublicdir, s_curqid, tmppath, _fen, Nothing, False)

                    Catch ex As Exception
                        fen = 0
                        isaccesserr = True
                    End Try
            End Select

            If displayresult = 1 Then

                ' Logs bank and scored marks; when a route measure was read it adds that
                ' percentage of the bank mark, e.g. 40 with bank mark 5 shows 2.
                debugarray.Add(String.Format("理论分:{0} 实得分:{1}{2}", _fen, IIf((_fen > Math.Round(Convert.ToSingle(fen), 1)), fen, Math.Round(Convert.ToSingle(_fen), 1)), IIf(fen_w_measure > 0, "路线测量得分:" & Math.Round(fen_w_measure * _fen / 100, 1), "")))
                If isaccesserr Then

                    debugarray.Add(String.Format("数据库文件保存失败 理论分:{0} 实得分:{1}{2}", _fen, IIf((_fen > Math.Round(Convert.ToSingle(fen), 1)), fen, Math.Round(Convert.ToSingle(_fen), 1)), IIf(fen_w_measure > 0, "路线测量得分:" & Math.Round(fen_w_measure * _fen / 100, 1), "")))

                End If
            End If

            ' Lists rootnameinfo.xml score types and their matches in st2010stelment, only when
            ' displayerr is 1 and that element is loaded.
            If displayerr = 1 AndAlso st2010stelment IsNot Nothing Then
                sampledirrlation = Path.Combine(tmppath, "rootnameinfo.xml")
                Try
                    If Not File.Exists(sampledirrlation) Then
                        Throw New Exception("rootname不存在")
                    End If
                    Dim st2010stdoc As New XmlDocument
                    ' With no resolver the load fetches no external DTDs or entities.
                    st2010stdoc.XmlResolver = Nothing
                    st2010stdoc.Load(sampledirrlation)
                    ' Sets the shared encryption.sttypenamenode, the same node printerror queries.
                    encryption.sttypenamenode = st2010stdoc.DocumentElement
                    Dim stdettypenode As myxml
                    Dim stlongtype As String = ""
                    Dim typepath As String = "分数类型"
                    stdettypenode = New myxml(encryption.sttypenamenode, typepath)
                    Dim acls_typename As New cls_typename
                    While stdettypenode.read
                        ' The key is type plus two-digit number and xiao, e.g. type "W" with
                        ' number 3 and xiao 12 gives "W0312"; repeated keys only raise a count.
                        acls_typename._addtype(_lt:=stdettypenode.getAttributes("type") & Right("00" & stdettypenode.getAttributes("number"), 2) & Right("00" & stdettypenode.getAttributes("xiao"), 2), _total:=stdettypenode.getAttributes("total"), _fs:=0, _totscore:=0)
                    End While
                    stlongtype = stlongtype & acls_typename._gettype
                    acls_typename = Nothing
                    If stlongtype <> "" Then
                        debugarray.Add(stlongtype)
                    End If
                Catch ex As Exception
                    ' A missing or unreadable file is reported in debugarray and logged at debug
                    ' level; the score already in fen is kept.
                    debugarray.Add(ex.Message)
                    myLog.savelog(ex.Message, linlog.lintype.debug)
                End Try
            End If
        Catch ex As Exception
            ' Outer failures, including a failed copy, are reported only in interactive mode; fen
            ' stays 0.
            If displayresult = 1 Then
                debugarray.Add(ex.Message)
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Builds a type number such as st_type "W", qu_type 1, obj_type 2 giving "W0102", looks up its
    ''' name under encryption.sttypenamenode with the last match winning, and returns a deduction
    ''' text only when sourcefen exceeds afen and a name was found.
    ''' </summary>
    Private Function printerror(ByVal st_type As String, ByVal qu_type As Byte, ByVal obj_type As Byte, ByVal sourcefen As Single, ByVal afen As Single) As String
        Try
            Dim typeno As String = st_type & Right("00" & qu_type, 2) & Right("00" & obj_type, 2)
            Dim typename As String = ""
            Dim mysql As String = String.Format("题目类型[@typeno='{0}']", typeno)
            Dim mtype As New myxml(encryption.sttypenamenode, mysql)
            While mtype.read
                typename = mtype.getAttributes("tn")
            End While
            If sourcefen > afen And typename <> "" Then
                Return String.Format("操作题{0}扣分 得{1}分 总结果分:{2}", typename, afen, sourcefen)
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Any TypeName other than II, III or R203 returns True at once; type IDs 15 to 17 append .doc
    ''' to the sample name.
    ''' </summary>
    Private Function isfilesource(ByVal TypeName As String, ByVal filepath As String, ByVal qid As String, Optional ByVal typeid As Byte = 0) As Boolean
        isfilesource = True
        Dim filepath_Integrity As String
        Dim filepath_Coherence As String
        Dim _ext As String
        Dim samplepublicdir As String
        Try
            Select Case TypeName
                Case "II"
                    _ext = "R200"
                Case "III"
                    _ext = "R201"
                Case "R203"
                    _ext = "R203"
                Case Else
                    Return True
            End Select
            samplepublicdir = _ext
            Select Case typeid
                Case 15, 16, 17
                    samplepublicdir = _ext & ".doc"
            End Select
            filepath_Integrity = mykaoshi.tempStuSpecialdir & "\" & _ext & "\" & qid & "\" & samplepublicdir
            filepath_Coherence = filepath & "\" & qid & "\" & samplepublicdir
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the file if present; errors such as a locked file are ignored.
    ''' </summary>
    Private Sub clearfile(ByVal filename As String)
        Try

            If File.Exists(filename) Then
                File.Delete(filename)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads a resource embedded in this assembly; the name must be the full manifest name, and an
    ''' unknown name yields Nothing.
    ''' </summary>
    Public Function GetEmbeddedResource(ByVal strname As String) As System.IO.Stream
        Return System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(strname)
    End Function

    Public Function getftp(ByRef address As String) As Boolean
        Try


            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the HTML for one module of the paper from its msub list, a navigation fragment and a
    ''' content table, and registers each question with mykaoshi.clskstab along the way.
    ''' </summary>
    Public Class modules
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
            ' no is Shared, so disposing any instance restarts question numbering at 1 for every
            ' instance.
            no = 0
            GC.SuppressFinalize(Me)
        End Sub
        Public idx As Byte
        Public isfullwin As Byte
        Public title As String
        Public desc As String
        Public msubarray As ArrayList
        Public Sub New(ByVal v_idx As Byte, ByVal v_isfullwin As Byte, ByVal v_title As String, ByVal v_desc As String, ByVal nodecount As Int16)
            idx = v_idx
            isfullwin = v_isfullwin
            title = v_title
            desc = v_desc
            ' nodecount only sets the initial capacity; the list starts empty.
            msubarray = New ArrayList(nodecount)
        End Sub
        Public Function getnavstring() As String
            ' Placeholders: {0} desc, {1} idx, {2} title, {3} isfullwin.
            Dim navformat As String = "<li tp_index='{1}' tp_fld='{0}' onclick='packup_down(this)'  tp_sub_total='0'  finished_count='0' fullscreen='{3}' flag_sort='0'    class='menu_no2' id='1'  idx='{1}'  cur_col='0' cur_row='-1' st_nr='{2}'></li>"
            Return String.Format(navformat, desc, idx, title, isfullwin)
        End Function
        ''' <summary>
        ''' Running question number shared by all instances; as a Byte it holds at most 255.
        ''' </summary>
        Private Shared no As Byte
        Private Function replacestr(ByVal str As String) As String
            Try
                ' The combined tag pair is replaced first so a closing pair becomes one line break
                ' instead of two; every match ignores case.
                replacestr = Replace(
                          Replace(
                          Replace(
                          Replace(str, "</body></html>", vbCrLf, 1, -1, CompareMethod.Text), "</html>", vbCrLf, 1, -1, CompareMethod.Text), "</body>", vbCrLf, 1, -1, CompareMethod.Text), "</head>", "", 1, -1, CompareMethod.Text)
            Catch ex As Exception
                replacestr = ""
            End Try
        End Function
        ''' <summary>
        ''' Rebuilds navstring and cnttablestring on each call. Question numbers come from the
        ''' shared counter no, so calling it for each module in paper order gives continuous
        ''' numbering. Each question, or each blank of a fill-in question, is registered through
        ''' clskstab.add_shiti.
        ''' </summary>
        Public Sub getlftstring(ByRef navstring As String, ByRef cnttablestring As String)
            Dim navanchor As String = String.Format("<a name='tinav{0}' ></a>", idx)
            Dim st_lin_id As String
            Dim ti_count As Byte = msubarray.Count
            cnttablestring = ""
            navstring = ""
            ' tp_idx is 700 for full-window modules and 220 otherwise.
            cnttablestring = String.Format("<table id='allst{0}'  tp_idx='{1}' class='' >", idx, IIf(isfullwin = 1, 700, 220))
            Dim m_msub As msub
            Dim st_lin_string As String = ""
            Dim mshiti As Byte
            Dim ti_idx As Integer
            Dim m_shiti As shiti
            Dim da_count As Byte
            Dim _idx As Integer
            Dim idx_s As String
            Dim questionid As String
            Dim tempnos As String
            Dim extstring As String = ""


            Dim sptarry() As String = Split(MyApp.xz_dacourseid, ",")
            For _idx = 0 To ti_count - 1
                m_msub = CType(msubarray.Item(_idx), msub)
                ' One navno entry per sub-section, followed by one per question inside the branch
                ' below.
                st_lin_string = st_lin_string & vbCrLf & String.Format("<navno tpidx='{0}' rootidx='{1}'>{2}</navno>", idx, m_msub.idx, m_msub.title)
                mshiti = m_msub.type_id
                Select Case mshiti
                    ' Type 51 takes each question's text from 时间控件\<qid>.txt, read as GB2312,
                    ' instead of from st_text.
                    Case 51
                        cnttablestring = cnttablestring & vbCrLf & String.Format("<tr><td></td><td class='s_title' tp_idx='{0}' s_idx='{1}' flag='0'>{2}:{3}</td></tr>", idx, m_msub.idx, m_msub.desc, _idx + 1)
                        If m_msub.desc <> "" Then
                            cnttablestring = cnttablestring & String.Format("<tr><td></td><td>{0}</td></tr>", m_msub.desc)
                        End If

                        For ti_idx = 0 To m_msub.starray.Count - 1
                            tempnos = ""
                            m_shiti = CType(m_msub.starray.Item(ti_idx), shiti)
                            questionid = m_shiti.QuestionId
                            no = no + 1
                            idx_s = no.ToString
                            st_lin_string = st_lin_string & vbCrLf & String.Format("<navno tpidx='{0}' rootidx='{2}'>{1}</navno>", no, idx_s, ti_idx)

                            Dim pan_shuoming_id As String = ""
                            Dim ssjcontent As String = ""
                            Dim pan_shuoming As String = ""
                            Try


                                ssjcontent = IO.File.ReadAllText(IO.Path.Combine(mykaoshi.tempStuSpecialdir,
                                                           "时间控件\") & questionid & ".txt", Encoding.GetEncoding("GB2312"))
                                Dim ssjsstart As Integer = ssjcontent.IndexOf("[")
                                Dim ssjend As Integer = ssjcontent.IndexOf("]")
                                ' Keeps the text from the first "[" up to, but not including, the
                                ' first "]", e.g. "ab[xy]" gives "[xy". A missing file or missing
                                ' brackets throws, the catch ignores it and the default hint is
                                ' shown.
                                pan_shuoming = Mid(ssjcontent, ssjsstart + 1, ssjend - ssjsstart)
                                ' {parentid} becomes the 1-based position within the sub-section
                                ' and {qid} the running number.
                                pan_shuoming = Replace(pan_shuoming, "{parentid}", ti_idx + 1, 1, -1, CompareMethod.Text)
                                pan_shuoming = Replace(pan_shuoming, "{qid}", no, 1, -1, CompareMethod.Text)
                            Catch ex As Exception

                            End Try
                            If pan_shuoming = "" Then
                                pan_shuoming = "<a>请在后面栏目点选正确或错误，此栏目无结果</a>"
                            End If
                            cnttablestring = cnttablestring & String.Format("<tr class='text_content' {0}><td></td><td>{1}</td></tr>",
                                                                            IIf(ti_idx = 0, "style=''", ""),
                                                                            pan_shuoming)
                        Next
                        ' Only this branch and type 4 close the table here.
                        cnttablestring = cnttablestring & "</table>"

                    Case 1 To 3, 5 To 20
                        cnttablestring = cnttablestring & vbCrLf & String.Format("<tr><td></td><td class='s_title' tp_idx='{0}' s_idx='{1}' flag='0'>{2}:{3}</td></tr>", idx, m_msub.idx, m_msub.desc, _idx + 1)
                        If m_msub.desc <> "" Then
                            cnttablestring = cnttablestring & String.Format("<tr><td></td><td>{0}</td></tr>", m_msub.desc)
                        End If
                        For ti_idx = 0 To m_msub.starray.Count - 1
                            tempnos = ""
                            m_shiti = CType(m_msub.starray.Item(ti_idx), shiti)
                            no = no + 1
                            idx_s = no.ToString
                            ' Removes any i_ prefix regardless of case, e.g. "I_12" gives "12".
                            st_lin_id = Replace(m_shiti.LineId, "i_", "", 1, -1, CompareMethod.Text)
                            ' Types 5 and 6 carry their type number in ti_type; every other type
                            ' writes 0.
                            If mshiti = 5 Or mshiti = 6 Then
                                st_lin_string = st_lin_string & vbCrLf &
                                                String.Format("<navno flag='1' tpidx='{0}' rootidx='{1}' ti_type='{2}'>{0}</navno>", st_lin_id, idx_s, mshiti)
                            Else
                                st_lin_string = st_lin_string & vbCrLf &
                                   String.Format("<navno flag='1' tpidx='{0}' rootidx='{1}' ti_type='{2}'>{0}</navno>", st_lin_id, idx_s, IIf(mshiti >= 1 And mshiti <= 6, "0", "0"))
                            End If

                            cnttablestring = cnttablestring & String.Format("<tr><td></td><td class='s_title' lin_id='{0}'>{0}</td></tr>",
                                                st_lin_id)
                            Dim tmpobjstr As String = ""
                            Dim tmpstring As String = ""
                            da_count = m_shiti.daanarray.Count
                            Dim ti_fen As String = ""

                            Select Case mshiti
                                Case 1, 2 '单选题 多选题
                                    Dim daarray As New ArrayList(da_count)

                                    daarray.Clear()
                                    ' The question body gets a result-entry link when
                                    ' global_pretest is 1 or zhtest is 255.
                                    cnttablestring = cnttablestring & String.Format("<tr><td></td><td>" & Chr(9) _
                                        & "<div class='bx_sel' " _
                                        & "data-xuanti ='{0}' " _
                                        & "tilx='{2}' lin_id='{0}' st_debug='{3}' " _
                                        & " clstr='' " _
                                        & ">" _
                                        & "{1}</div></td></tr>", st_lin_id, replacestr(m_shiti.st_text) & IIf(mykaoshi.global_pretest = 1 OrElse MyApp.zhtest = 255, "<a class='danxuan_pretest' tpidx='" & st_lin_id & "' qid='" & st_lin_id &
                                        "'>请选择他们选择的结果</a>", ""), mshiti, no)

                                    ' Shuffles the options: daarray starts as 0 to da_count-1 and
                                    ' each step removes a random remaining entry. Rnd is below 1,
                                    ' so the index stays in range, e.g. with 4 options and Rnd 0.6
                                    ' the first pick is position 2. daan_idx is the display
                                    ' position, shown as the letters A, B, C and so on.
                                    Dim daan_idx As Integer
                                    For daan_idx = 0 To da_count - 1
                                        daarray.Add(daan_idx)
                                    Next
                                    For daan_idx = 0 To da_count - 1
                                        Dim rndno As Byte
                                        rndno = Int(Rnd() * (da_count - daan_idx))

                                        Dim m_no As Byte = daarray(rndno)
                                        daarray.RemoveAt(rndno)

                                        Dim m_da_tbl As Answer = m_shiti.daanarray.Item(m_no)
                                        Dim st_result As String = ""
                                        If mshiti = 2 Then
                                            tmpobjstr = "<li data-xuanzhe='{3}' da_no='{1}' >{3}" _
                                                & " <div class='radio_xuanxing'></div>" _
                                                & "<a>{2}</a></li>"

                                            ' st_result is a String compared with 1; VB converts
                                            ' it, so "1" marks a correct option.
                                            If m_da_tbl.st_result = 1 Then
                                                If tempnos <> "" Then
                                                    ' For multiple choice, correct AnswerNos are
                                                    ' prepended in display order, joined by "△" as
                                                    ' kaoshitab.checkanswer splits them. Correct
                                                    ' options 2 then 4 give "4△2", and ti_fen lists
                                                    ' their display letters, e.g. "结果: B D".
                                                    tempnos = m_da_tbl.AnswerNo & "△" & tempnos
                                                Else
                                                    ' The first correct option starts the result row
                                                    ' label.
                                                    ti_fen = "<a class='yuanti_fenshu yuanti_fenshu' >结果:</a>"
                                                    tempnos = m_da_tbl.AnswerNo
                                                End If
                                                ti_fen = ti_fen & " " & Chr(65 + daan_idx)
                                            End If
                                        Else
                                            tmpobjstr = "<li data-xuanzhe='{3}' da_no='{1}' >{3}" _
                                                & " <div class='radio_xuanxing'></div>" _
                                                & "<a>{2}</a><a style='display:none;' class='resulttemp' tpidx='{0}'>{4}</a></li>"
                                            ' Single choice keeps the last correct option if
                                            ' several are marked.
                                            If m_da_tbl.st_result = 1 Then
                                                st_result = "结果:" & st_lin_id
                                                tempnos = m_da_tbl.AnswerNo
                                                ti_fen = "<a class='yuanti_fenshu yuanti_fenshu' >结果:</a>" & Chr(65 + daan_idx)
                                            Else
                                                st_result = ""
                                            End If
                                        End If
                                        ' Placeholders: {0} line ID, {1} AnswerNo, {2} option
                                        ' text, {3} display letter, {4} result text, used only by
                                        ' single choice.
                                        tmpstring = tmpstring & String.Format(tmpobjstr, st_lin_id, m_da_tbl.AnswerNo, replacestr(m_da_tbl.st_item), Chr(65 + daan_idx), st_result) & vbCrLf
                                    Next

                                Case 3
                                    cnttablestring = cnttablestring & String.Format("<tr><td></td><td><div name='{1}'>{2}</div></td></tr>",
                                                                                    st_lin_id, no, replacestr(m_shiti.st_text), mshiti)
                                    ' The first answer's st_result is the expected value; the
                                    ' question needs at least one answer or Item(0) throws.
                                    Dim da As Answer = CType(m_shiti.daanarray.Item(0), Answer)
                                    tempnos = da.st_result
                                    ' Fixed options: da_no 1 is 正确 and da_no 2 is 错误.
                                    For _n = 0 To 1
                                        Dim da_no As Byte = IIf(_n = 0, 1, 2)
                                        Dim _str As String = IIf(_n = 0, "正确", "错误")
                                        tmpobjstr = "<li data-xuanzhe='{2}' da_no='{1}'  >{0}<a>{2}</a></li>"
                                        tmpstring = tmpstring & String.Format(tmpobjstr, st_lin_id, da_no, _str) & vbCrLf

                                    Next

                                ' One empty input row per answer, and no expected value is
                                ' registered.
                                Case 5 '计算题
                                    cnttablestring = cnttablestring & String.Format("<tr><td></td><td><div class='js_ti' flag='7' name='{0}' parentsrc='' tp_type='{2}' defys='{3}' zkyClass=''></div>" _
                                                                   & "<div name='{0}'>{1}</div></td></tr>",
                                                                   st_lin_id, m_shiti.st_text, mshiti, no)
                                    For da_idx As Integer = 0 To da_count - 1
                                        Dim m_da As Answer = CType(m_shiti.daanarray.Item(da_idx), Answer)
                                        tmpobjstr = "<tr><td></td><td class='jisuanti_cn' name='{1}' ></td></tr>"
                                        tmpstring = tmpstring & String.Format(tmpobjstr, st_lin_id, no) & vbCrLf
                                        tempnos = ""
                                    Next

                                Case 6
                                    cnttablestring = cnttablestring & String.Format("<tr><td></td><td name='{0}' type='tf' jis='' >{1}</td></tr>",
                                                                                    st_lin_id, m_shiti.st_text, mshiti, no)
                                    ' The question text itself is registered as the expected
                                    ' value.
                                    tempnos = m_shiti.st_text
                                    For da_idx As Integer = 0 To da_count - 1
                                        Dim m_da As Answer = CType(m_shiti.daanarray.Item(da_idx), Answer)
                                        tmpobjstr = "<a name='{0}' class='ti_true_or_false' tp_idx='{1}'></a>"
                                        tmpstring = tmpstring & String.Format(tmpobjstr, st_lin_id, no) & vbCrLf
                                    Next
                                Case 7 To 12 'Office 各应用程序的题型
                                    ' Static, so the header row is added for the first type-11
                                    ' question only, once per process rather than once per call or
                                    ' instance.
                                    Static pptheader As String = ""
                                    If mshiti = 11 And pptheader = "" Then
                                        pptheader = "<tr><td></td><td class='ppt_head'></td></tr>"
                                        cnttablestring = cnttablestring & pptheader
                                    End If
                                    cnttablestring = cnttablestring & String.Format("<tr><td></td><td><div class='js_ti' flag='8' name='{0}' parentsrc='' pre_type='st_pretest' tp_idx='{1}' defys=''></div></td></tr>",
                                                                                    st_lin_id, no)
                                    Dim tistr As String
                                    Dim imgstr As String = ""
                                    tistr = replacestr(m_shiti.st_text)
                                    If m_shiti.st_graph = 1 Then
                                        Dim imgtype As Byte
                                        ' Picture number: types 8 to 10 use ti_type when it is one
                                        ' of the six listed types, otherwise the type plus 7 (9
                                        ' gives 16); types 7, 11 and 12 use the type itself. The
                                        ' file is named <number>-<QuestionId>.jpg.
                                        If mshiti >= 8 And mshiti <= 10 Then
                                            If m_shiti.ti_type = encryption.shititype.word2016 Or m_shiti.ti_type = encryption.shititype.ppt2016 Or m_shiti.ti_type = encryption.shititype.excel2016 Or m_shiti.ti_type = encryption.shititype.word2010 Or m_shiti.ti_type = encryption.shititype.ppt2010 Or m_shiti.ti_type = encryption.shititype.excel2010 Then
                                                imgtype = m_shiti.ti_type
                                            Else
                                                imgtype = mshiti + 7
                                            End If
                                        Else
                                            imgtype = mshiti
                                        End If
                                        Dim imgpath As String = Path.Combine(mykaoshi.tempKs_idPicDir, String.Format("{0}-{1}.jpg", imgtype, m_shiti.QuestionId))
                                        ' A local JPEG is used only when imagetype is 0 or 1: 1
                                        ' embeds it as base64, 0 links the path. Otherwise the
                                        ' picture is requested from mykaoshi.Url with a random r
                                        ' value from 0 to 9999, so each URL differs.
                                        If (MyApp.imagetype = 0 Or MyApp.imagetype = 1) And File.Exists(imgpath) AndAlso image.isJpg(imgpath) Then
                                            If MyApp.imagetype = 1 Then
                                                imgstr = String.Format("<img src='data:image/jpeg;base64,{0}' />", image.ImgToBase64String(imgpath))
                                            Else
                                                imgstr = String.Format("<img src='{0}' />", imgpath)
                                            End If
                                            mykaoshi.writelog(imgstr)
                                        Else
                                            imgstr = String.Format("<img src='{0}/{1}-{2}.jpg?r={3}' />", mykaoshi.Url, imgtype, m_shiti.QuestionId, Int(Rnd() * 10000))
                                        End If
                                    End If
                                    tistr = tistr & imgstr & extstring
                                    tistr = tistr & vbCrLf & String.Format("<div class='cz_btn' lin_id='{0}' tp_type='{1}' qid='{2}'></div>", st_lin_id, mshiti, m_shiti.QuestionId)
                                    ' Operation questions get a mark-entry link carrying the
                                    ' question's score under the same pretest condition as choice
                                    ' questions.
                                    If mykaoshi.global_pretest = 1 OrElse MyApp.zhtest = 255 Then
                                        tistr &= String.Format("<a class='danxuan_pretest' tpidx='{0}' tp_type='{1}' qid='{2}' fs='{3}'>请输入结果</a>", st_lin_id, mshiti, m_shiti.QuestionId, m_shiti.Score)
                                    End If
                                    tmpobjstr = "<tr><td></td><td>{0}</td></tr>"
                                    tmpstring = tmpstring & String.Format(tmpobjstr, tistr) & vbCrLf
                                    tmpobjstr = "<tr><td></td><td class='cz_cn' name='{0}' ></td></tr>"
                                    tmpstring = tmpstring & String.Format(tmpobjstr, st_lin_id) & vbCrLf
                            End Select

                            ' Registers the question with its module idx, 1-based sub-section,
                            ' running number, line ID, type, question ID, expected value and mark
                            ' rounded to two places.
                            mykaoshi.clskstab.add_shiti(idx, _idx + 1, no, st_lin_id,
                                           m_msub.type_id,
                                           m_shiti.QuestionId,
                                           st_lin_id, tempnos, (Math.Round(m_shiti.Score, 2)))
                            ' The result row is emitted only when ti_fen was set, i.e. for choice
                            ' questions with at least one correct option; every question ends with
                            ' a d_wait row.
                            cnttablestring &= vbCrLf & tmpstring & IIf(ti_fen <> "", "<tr data-ys='" & st_lin_id & "' da=''><td></td><td class='td_x'>" & ti_fen & "</td></tr>", "") _
                                & "<tr class='d_wait' td_index='0' lst_index='0' duli_fen='0'><td></td><td class='td_x'></td></tr>" _
                                & vbCrLf

                        Next
                        ' Closing tags are appended after each sub-section of these types.
                        If st_lin_string <> "" Then
                            st_lin_string = st_lin_string & "</tbody></table></div>"
                        End If
                    ' Fill-in: each blank is registered separately with the ID <line>.<n>, and the
                    ' mark is split evenly, e.g. 3 points over 2 blanks gives 1.5 each and 10 over
                    ' 3 gives 3.33. A question with no answers registers nothing.
                    Case 4
                        cnttablestring = cnttablestring & vbCrLf & String.Format("<tr><td></td><td class='s_title' tp_idx='{0}' s_idx='{1}' flag='0'>{2}:{3}</td></tr>", idx, m_msub.idx, m_msub.desc, _idx + 1, m_msub.type_id)
                        If m_msub.desc <> "" Then
                            cnttablestring = cnttablestring & "<tr><td></td><td></td></tr>"
                        End If
                        For ti_idx = 0 To m_msub.starray.Count - 1
                            m_shiti = CType(m_msub.starray.Item(ti_idx), shiti)
                            Dim t As String = m_shiti.st_text
                            no = no + 1
                            st_lin_id = m_shiti.LineId
                            Dim LError_format As String = ""
                            da_count = m_shiti.daanarray.Count
                            For da_no As Integer = 0 To da_count - 1
                                Dim da As Answer = CType(m_shiti.daanarray.Item(da_no), Answer)
                                LError_format = st_lin_id & "." & da_no + 1
                                tempnos = da.st_result
                                st_lin_string = st_lin_string & vbCrLf & String.Format("<navno tpidx='{0}' tp_type='{2}'>{1}</navno>", st_lin_id, LError_format, mshiti)
                                ' Rewrites the [n] marker in the text to [<line>.n] so each blank
                                ' matches its registered ID, e.g. [2] with LineId q7 becomes
                                ' [q7.2].
                                t = Replace(t, String.Format("[{0}]", da_no + 1), String.Format("[{0}]", LError_format), 1, -1, CompareMethod.Text)
                                mykaoshi.clskstab.add_shiti(idx, _idx + 1, no, LError_format, m_msub.type_id, m_shiti.QuestionId, st_lin_id, tempnos, (Math.Round(m_shiti.Score / da_count, 2)))
                            Next
                            cnttablestring = cnttablestring & String.Format("<tr  tp_index='{0}'><td></td><td class='ti_con' name='{1}'>{1}</td></tr>",
                                                                            st_lin_id, t)
                        Next
                        cnttablestring = cnttablestring & "</table>"
                End Select

            Next '子目录下试题循环
            ' Closes the outer containers and, below, the navigation root.
            cnttablestring = cnttablestring & "</div></div></div>"
            navstring = navanchor & st_lin_string & "</test>"
        End Sub
    End Class
    ''' <summary>
    ''' Counts distinct score-type keys and reports the type names st2010stelment holds for them.
    ''' </summary>
    Public Class cls_typename
        Private _arraytype As ArrayList
        Private _arraystlongytpe As ArrayList
        Public Sub New()
            _arraystlongytpe = New ArrayList
            _arraytype = New ArrayList
            _arraystlongytpe.Clear()
            _arraytype.Clear()
        End Sub
        Public Structure _detailtype
            Private _StlongType As String
            Private _num As Byte
            Private _tot As Byte
            Private _fs As Single
            Private _totscore As Single
            Public Sub New(ByVal v_stlongtype As String, ByVal v_total As Byte, ByVal v_fs As Single, ByVal v_totscore As Single)
                _StlongType = v_stlongtype
                _num = 1
                _tot = v_total
                _fs = v_fs
                _totscore = v_totscore
            End Sub
            Public Property Count() As Byte
                Get
                    Return _num
                End Get
                Set(ByVal value As Byte)
                    _num = value
                End Set
            End Property
            Public Sub IncrementCount()
                _num += 1
            End Sub
        End Structure
        Public Sub _addtype(ByVal _lt As String, ByVal _total As Byte, ByVal _fs As Single, ByVal _totscore As Single)
            ' ArrayList.IndexOf compares with Equals, so keys match case-sensitively despite
            ' Option Compare Text. index is SByte, so a position beyond 127 does not fit and the
            ' conversion throws OverflowException.
            Dim index As SByte = _arraytype.IndexOf(_lt)
            ' _arraytype and _arraystlongytpe stay parallel: a key's position in one is the
            ' position of its _detailtype in the other.
            If index < 0 Then
                Dim newtype As New _detailtype(_lt, _total, _fs, _totscore)
                _arraystlongytpe.Add(newtype)
                _arraytype.Add(_lt)
            Else
                _arraystlongytpe.Item(index).IncrementCount()
            End If

        End Sub
        ''' <summary>
        ''' Queries st2010stelment once per collected key and joins every typename attribute found,
        ''' one per line, behind a heading; returns an empty string when nothing matched, the
        ''' element is missing or a query throws.
        ''' </summary>
        Public Function _gettype() As String
            Try
                Dim str As String = ""
                Dim tistr As String = ""
                If st2010stelment Is Nothing Then
                    Return ""
                End If
                For Each mystring In _arraytype
                    Dim sql As String = String.Format("w:type='{0}'", mystring.ToString)
                    Dim mrootname As New myxml(st2010stelment, sql)
                    While mrootname.read
                        tistr = mrootname.getAttributes("typename")
                        str = str & vbCrLf & tistr
                    End While
                Next
                If str <> "" Then
                    Return "不存在于标准答案格式中：" & str
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function
    End Class
    ''' <summary>
    ''' Holds eight chart properties in _data; _field lists the field number each slot answers to,
    ''' and bedone is parallel to _field.
    ''' </summary>
    Public Class cls_chart_object
        Public bedone() As String = {"不完整", "是", "是", "不完整", "不完整", "不完整", "不完整", "不完整"}
        Public _field() As Byte = {1, 6, 7, 8, 12, 3, 13, 4}
        Private _data(8) As String
        Public Function getdata(ByVal fieldname As String) As String
            Try
                ' The field number is read from the sixth character on, e.g. "field12" gives 12,
                ' which is position 4 in _field and returns the legend flag. Unknown numbers
                ' return an empty string, and values above 255 throw into the catch.
                Dim n As Byte = Val(Mid(fieldname, 6))
                Dim i As Byte
                Dim j As Byte
                For i = 0 To _field.Length - 1
                    If n = _field(i) Then j = i : Exit For
                Next
                ' After a full loop without a match, i equals _field.Length.
                If i < _field.Length Then
                    Return _data(j)
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' charttype is stored as its Val text, and haslegend as "1" for 是, otherwise "0".
        ''' </summary>
        Public Sub New(ByVal caption As String, ByVal sheetname As String, ByVal chartno As String, ByVal charttype As String, ByVal haslegend As String,
                       ByVal fontname As String, ByVal fontcolorindex As String, ByVal fontsize As String)
            '0
            _data(0) = caption
            '1
            _data(1) = sheetname
            '2
            _data(2) = chartno
            '3
            _data(3) = Val(charttype)
            '4
            _data(4) = IIf(haslegend = "是", 1, 0)
            '5
            _data(5) = fontname
            '6
            _data(6) = fontcolorindex
            '7
            _data(7) = fontsize

        End Sub
    End Class
    ''' <summary>
    ''' Same lookup scheme as cls_chart_object for seven series properties, e.g. field number 8 is
    ''' position 4 and returns the series number.
    ''' </summary>
    Public Class cls_chart_series
        Public bedone() As String = {"不完整", "不完整", "是", "是", "是", "不完整", "不完整"}
        Public _field() As Byte = {1, 2, 6, 7, 8, 12, 13}
        Private _data(6) As String
        Public Function getdata(ByVal fieldname As String) As String
            Try
                Dim n As Byte = Val(Mid(fieldname, 6))
                Dim i As Byte
                Dim j As Byte
                For i = 0 To _field.Length - 1
                    If n = _field(i) Then j = i : Exit For
                Next
                If i < _field.Length Then
                    Return _data(j)
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' Seriesno and charttype are stored as their Val text, and Shadow as "1" for 是, otherwise
        ''' "0".
        ''' </summary>
        Public Sub New(ByVal Formula As String, ByVal SeriesName As String, ByVal sheetname As String, ByVal chartno As String, ByVal Seriesno As String,
                       ByVal Shadow As String, ByVal charttype As String)
            '0
            _data(0) = Formula
            '1
            _data(1) = SeriesName
            '2
            _data(2) = sheetname
            '3
            _data(3) = chartno
            '4
            _data(4) = Val(Seriesno)
            '5
            _data(5) = IIf(Shadow = "是", 1, 0)
            '6
            _data(6) = Val(charttype)

        End Sub
    End Class
End Module
End Namespace
