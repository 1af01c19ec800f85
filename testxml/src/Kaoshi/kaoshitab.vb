' Keeps one exam attempt in an in-memory DataSet. createtable builds a question table and a
' student-info table, add_shiti and add_shitibase fill them, and checkanswer scores a submitted
' answer and gathers explanation text when the answer is wrong. setfs and gettablevalue write or
' read a row's score and answers. importxml and editxml copy the stored scores and Base64 answers
' back onto the OPTION elements of an exam XML file, while writexml and readxmltotbl save and
' reload the whole DataSet from a fixed temp file. Option Compare Text makes every = string
' comparison in the file ignore case.
Option Compare Text
Imports testxml.encryption
Imports System.Web
Namespace Kaoshi
Public Class kaoshitab


    ''' <summary>
    ''' Holds both tables and is shared by all the table methods. createtable clears it, so rows
    ''' added before createtable runs again are lost.
    ''' </summary>
    Public ksDataSet As DataSet = New DataSet()


    Public Sub createtable()
        '创建数据表

        ksDataSet.Tables.Clear()
        ksDataSet.DataSetName = "ksdata"


        '学生记录表
        Dim shititab As DataTable = New DataTable()
        shititab.TableName = "student"
        ' Column order matters because add_shiti fills rows by position. Its ten values land in
        ' lin_id through fs, and fsstandard keeps its default 0 until a score is written.
        shititab.Columns.Add(New DataColumn("lin_id", Type.GetType("System.String")))
        shititab.Columns.Add(New DataColumn("qid", Type.GetType("System.String")))
        shititab.Columns.Add(New DataColumn("model", Type.GetType("System.String")))
        shititab.Columns.Add(New DataColumn("tino", Type.GetType("System.String")))
        ' Model and model differ only in case. Lookups and filters here use Model, which holds the
        ' question type number that checkanswer switches on.
        shititab.Columns.Add(New DataColumn("Model", Type.GetType("System.String")))
        shititab.Columns.Add(New DataColumn("Type", Type.GetType("System.String")))
        shititab.Columns.Add(New DataColumn("index", Type.GetType("System.String")))
        shititab.Columns.Add(New DataColumn("answer", Type.GetType("System.String")))
        shititab.Columns.Add(New DataColumn("stuanswer", Type.GetType("System.String")))
        shititab.Columns.Add(New DataColumn("fs", Type.GetType("System.Single")))
        shititab.Columns.Add(New DataColumn("fsstandard", Type.GetType("System.Single")))


        ' fsstandard ends up holding the earned score, which checkanswer and setfs write, while fs
        ' keeps the full mark passed to add_shiti.
        shititab.Columns("fs").DefaultValue = 0
        shititab.Columns("fsstandard").DefaultValue = 0
        ' The result page (frmtest.mbp) sums the marked rows under these names.
        shititab.Columns.Add("module_idx", GetType(String), "lin_id")
        shititab.Columns.Add("multi_idx", GetType(String), "qid")
        shititab.Columns.Add("title", GetType(String), "tino")
        shititab.Columns.Add("title_idx", GetType(String), "Type")
        ' Expression columns are computed and read-only: they follow their source column
        ' automatically and take no value from add_shiti.
        shititab.Columns.Add("full_mark", GetType(Single), "fs")
        shititab.Columns.Add("st_fs", GetType(Single), "fsstandard")
        ksDataSet.Tables.Add(shititab)

        '学生记录表
        Dim studatatab As DataTable = New DataTable()
        studatatab.TableName = "studata"
        studatatab.Columns.Add(New DataColumn("name", Type.GetType("System.String")))
        studatatab.Columns.Add(New DataColumn("field1", Type.GetType("System.String")))

        ksDataSet.Tables.Add(studatatab)
    End Sub
    Public Sub add_shitibase(student As String, field1 As String)
        ' Values go to name and then field1 by position.
        ksDataSet.Tables("studata").Rows.Add(New Object() {student, field1})
    End Sub

    ''' <summary>
    ''' The first three parameters land in lin_id, qid and model, and tino lands in tino. type_id,
    ''' qid and lin_id go to Model, Type and index, answer goes to answer, and stuanswer starts
    ''' empty.
    ''' </summary>
    Public Sub add_shiti(model As Byte, msub As Byte, no As Byte, tino As String, type_id As Byte, qid As String, lin_id As String, answer As String, fs As Single)
        ksDataSet.Tables("student").Rows.Add(New Object() {model, msub, no, tino, type_id, qid, lin_id, answer, "", fs})
    End Sub
    Public Sub setfs(type_id As String, qid As String, rec As Single, answer As String, stuanswer As String)
        Dim rows As DataRow()
        ' add_shiti places type_id in the column Model and qid in the column Type.
        Dim strExpr As String = "Model=" + type_id + " and Type='" + Replace(qid, "'", "''") + "'"
        rows = ksDataSet.Tables("student").Select(strExpr)
        If rows.Length > 0 Then
            rows(0)("fsstandard") = rec
            rows(0)("answer") = answer
            rows(0)("stuanswer") = stuanswer
        End If
    End Sub
    ''' <summary>
    ''' True when the △-separated pieces of the student answer and the standard pieces are the same
    ''' set: every chosen piece is right and every right piece is chosen. Order and repeats do not
    ''' matter.
    ''' </summary>
    Private Function checkmutianswer(_standda As String, _studa As String) As Boolean
        ' For example, standard "A△C" and student "C△A" give True, while student "A" gives False
        ' because C is not chosen. An empty student answer splits into one empty piece and fails
        ' unless the standard has one too.
        Dim _sdarray = _standda.Split("△")
        Dim _stuarray = _studa.Split("△")

        For Each _str In _stuarray
            If Array.IndexOf(_sdarray, _str) < 0 Then Return False
        Next
        For Each _str In _sdarray
            If Array.IndexOf(_stuarray, _str) < 0 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Scores the first row with this tino according to its Model and stores the earned score in
    ''' fsstandard. It returns explanation text through _str_answer only when that score is zero.
    ''' </summary>
    Public Sub checkanswer(tino As String, stuanswer As String, ByRef _str_answer As String)

        Dim rows As DataRow()

        Dim strExpr As String = "tino='" + Replace(tino, "'", "''") + "'"

        rows = ksDataSet.Tables("student").Select(strExpr)
        Dim bl As Integer
        If rows.Length > 0 Then

            Dim model As String
            Dim fstandard As Single, fs As Single

            ' model holds the Type column value, which is the qid given to add_shiti. It later
            ' picks the OPTION nodes whose Type attribute matches.
            model = rows(0).Item("Type")
            fstandard = rows(0).Item("fs")
            ' Model is a string compared against integer cases, so its text is converted to a
            ' number. Any value other than 1, 2, 4, 5 or 6 returns early and leaves the row and
            ' _str_answer untouched.
            Select Case rows(0).Item("Model")
                Case 1

                    ' Under Option Compare Text this match ignores case, like the Compare call in
                    ' case 4.
                    If rows(0).Item("answer").ToString() = stuanswer Then
                        fs = fstandard
                    Else
                        fs = 0
                    End If

                Case 2 '多选题

                    If checkmutianswer(rows(0).Item("answer").ToString(), stuanswer) = True Then
                        fs = fstandard
                    Else
                        fs = 0
                    End If
                Case 4  '单选判断题
                    If String.Compare(rows(0).Item("answer").ToString(), stuanswer, True) = 0 Then
                        fs = fstandard
                    Else
                        fs = 0
                    End If
                Case 5
                    ' A failed decode keeps the raw text. fs stays 0 in this case, so the row
                    ' scores zero and the explanation is built.
                    Try
                        stuanswer = HttpUtility.UrlDecode(stuanswer)
                    Catch ex As Exception

                    End Try

                Case 6
                    Dim mutirightanswer = rows(0).Item("answer").ToString()
                    Try
                        stuanswer = HttpUtility.UrlDecode(stuanswer)
                    Catch ex As Exception

                    End Try

                    Dim rightstudanwer = 0
                    Dim _char As String
                    ' Compares the answers position by position. Student characters beyond the
                    ' answer length are ignored and missing ones count as wrong. After the loop,
                    ' bl equals the answer length.
                    For bl = 0 To mutirightanswer.Length - 1
                        _char = mutirightanswer(bl)

                        Try
                            If stuanswer.Length >= bl + 1 AndAlso Mid(stuanswer, bl + 1, 1) = _char Then
                                rightstudanwer += 1
                            End If
                        Catch ex As Exception

                        End Try

                    Next

                    ' Example: with answer ABCD, student ABDC and fstandard 4, two positions
                    ' match. 2/4*4 = 2, and adding 0.1 gives 2.1. A full match gives 4.1.
                    fs = CSng(Math.Round((rightstudanwer / bl) * fstandard + 0.1, 2))


                Case Else
                    Return
            End Select


            rows(0).Item("fsstandard") = fs
            Dim sb As New System.Text.StringBuilder
            '获取试题解析

            If fs = 0 Then '答错参与查询试题解析
                ' Each OPTION whose Type attribute equals model adds its decrypted C text,
                ' followed by one line for each of its GATI children.
                Dim myxmlnode As myxml
                myxmlnode = New myxml(kaoshirootnode, "OPTION[@Type=" + model + "]")
                While myxmlnode.read() = True
                    sb.AppendLine("题目: " + Trim(DecryptTextFromtext(myxmlnode.getnodevalue("C"), textkey)))

                    Dim optionnode = New myxml(myxmlnode.getelement, "GATI")
                    While optionnode.read()
                        Select Case rows(0).Item("Model")

                            Case 1, 2
                                ' For types 1 and 2 each option's decrypted A text is listed,
                                ' prefixed with 答案： when its C attribute is 1. Types 4 and 5 print
                                ' the C attribute instead, and type 6 adds no option lines.
                                sb.AppendLine(IIf(Convert.ToSByte(optionnode.getAttributes("C")) = 1, "答案：", "") & Trim(DecryptTextFromtext(optionnode.getnodevalue("A"), textkey)))
                            Case 4
                                sb.AppendLine(String.Format("选项{0}：{1}", "答案：", optionnode.getAttributes("C")))
                            Case 5

                                sb.AppendLine(String.Format("选项{0}：{1}", "答案：", optionnode.getAttributes("C")))
                        End Select
                    End While

                End While

            End If
            ' Stored after decoding, so types 5 and 6 keep the URL-decoded text.
            rows(0).Item("stuanswer") = stuanswer
            ' Empty when the score is nonzero.
            _str_answer = sb.ToString

        End If


    End Sub
    ''' <summary>
    ''' Uses the same lookup key as setfs. When no row matches, the ByRef outputs keep the caller's
    ''' values.
    ''' </summary>
    Public Sub gettablevalue(type_id As String, qid As String, ByRef rec As Single, ByRef answer As String, ByRef stuanswer As String)

        Dim rows As DataRow()

        Dim strExpr As String = "Model=" + type_id + " and Type='" + Replace(qid, "'", "''") + "'"

        rows = ksDataSet.Tables("student").Select(strExpr)

        If rows.Length > 0 Then

            rec = CType(rows(0).Item("fsstandard"), Single)
            answer = CType(rows(0).Item("answer"), String)
            stuanswer = CType(rows(0).Item("stuanswer"), String)


        End If


    End Sub
    ''' <summary>
    ''' Keyed on the index column. importxml and editxml use this overload.
    ''' </summary>
    Public Sub gettablevalue(lin_id As String, ByRef rec As Single, ByRef answer As String, ByRef stuanswer As String)

        Dim rows As DataRow()

        ' add_shiti places lin_id in the column index.
        Dim strExpr As String = "index='" + Replace(lin_id, "'", "''") + "'"

        rows = ksDataSet.Tables("student").Select(strExpr)

        If rows.Length > 0 Then

            rec = CType(rows(0).Item("fsstandard"), Single)
            answer = CType(rows(0).Item("answer"), String)
            stuanswer = CType(rows(0).Item("stuanswer"), String)


        End If


    End Sub


    ''' <summary>
    ''' For each OPTION element, looks up the row whose index equals the element's index attribute
    ''' with 题 removed (for example, "12题" becomes "12"). It then overwrites Answer with the score
    ''' and fills answerBase64 and readanswerBase64 with the encoded standard and student answers.
    ''' </summary>
    Public Function importxml(resourceoutputpath As String, ByRef outputstring As String) As Boolean
        Try

            Dim xmlDoc As New System.Xml.XmlDocument
            xmlDoc.Load(resourceoutputpath)
            Dim RootNode As Xml.XmlNode = xmlDoc.DocumentElement
            ' Every OPTION needs Type, Model, index, Answer, answerBase64 and readanswerBase64
            ' attributes. A missing one throws, and the Catch turns that into a message box and
            ' False.
            Dim OptionNodeList As Xml.XmlNodeList = RootNode.SelectNodes("//OPTION")

            Dim subindex As Integer
            For subindex = 0 To OptionNodeList.Count - 1

                Dim ti_id = OptionNodeList.Item(subindex).Attributes("Type").Value

                Dim readmodel = OptionNodeList.Item(subindex).Attributes("Model").Value
                Dim readindex = OptionNodeList.Item(subindex).Attributes("index").Value.Replace("题", "")
                ' readno is a string passed ByRef to a Single parameter. When no row matches it
                ' stays at ten, so Answer is formatted as ten with two decimals.
                Dim readno = "10.0"
                Dim stuanswer As String = ""
                Dim answer As String = ""

                gettablevalue(readindex, readno, answer, stuanswer)

                OptionNodeList.Item(subindex).Attributes("Answer").Value = FormatNumber(readno, 2)
                OptionNodeList.Item(subindex).Attributes("answerBase64").Value = tobase64string(answer)
                OptionNodeList.Item(subindex).Attributes("readanswerBase64").Value = tobase64string(stuanswer)

            Next
            ' The updated XML goes to outputstring and to the input path plus cabpostfix, encoded
            ' as GB18030. The input file itself is left unchanged.
            Dim outputpath = resourceoutputpath + cabpostfix

            outputstring = xmlDoc.OuterXml
            IO.File.WriteAllText(outputpath, outputstring, System.Text.Encoding.GetEncoding("GB18030"))

        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Runs the same attribute update as importxml, but saves to outputpath plus .out.xml and then
    ''' copies that over outputpath. The .out.xml file remains afterwards.
    ''' </summary>
    Public Function editxml(resourceoutputpath As String, outputpath As String) As Boolean
        Try

            Dim xmlDoc As New System.Xml.XmlDocument
            xmlDoc.Load(resourceoutputpath)
            Dim RootNode As Xml.XmlNode = xmlDoc.DocumentElement
            Dim OptionNodeList As Xml.XmlNodeList = RootNode.SelectNodes("//OPTION")

            Dim subindex As Integer
            For subindex = 0 To OptionNodeList.Count - 1

                Dim ti_id = OptionNodeList.Item(subindex).Attributes("Type").Value

                Dim readmodel = OptionNodeList.Item(subindex).Attributes("Model").Value
                Dim readindex = OptionNodeList.Item(subindex).Attributes("index").Value.Replace("题", "")
                Dim readno = "10.0"
                Dim stuanswer As String = ""
                Dim answer As String = ""

                gettablevalue(readindex, readno, answer, stuanswer)

                OptionNodeList.Item(subindex).Attributes("Answer").Value = FormatNumber(readno, 2)
                OptionNodeList.Item(subindex).Attributes("answerBase64").Value = tobase64string(answer)
                OptionNodeList.Item(subindex).Attributes("readanswerBase64").Value = tobase64string(stuanswer)

            Next
            Dim tempoutputdir = outputpath + ".out.xml"
            xmlDoc.Save(tempoutputdir)
            System.IO.File.Copy(tempoutputdir, outputpath, True)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try

        Return True
    End Function

    Public Function writexml() As Boolean
        Try


            Dim temp_dir = alsanix.mykaoshi.tempStuSpecialdir + alsanix.xmldatasetfile
            ' The Using block closes the writer so the file can be reloaded below.
            Using writer As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(temp_dir)
                ksDataSet.WriteXml(writer)
                writer.Flush()
            End Using
            ' Appends a deep copy of the last child of sjdetailnode under the saved root.
            ' ImportNode is required because that node belongs to another document.
            If encryption.sjdetailnode IsNot Nothing Then
                Dim tempdata As New Xml.XmlDocument
                tempdata.Load(temp_dir)
                Dim rtNode = encryption.sjdetailnode.LastChild
                Dim newNode = tempdata.ImportNode(rtNode, True)
                tempdata.DocumentElement.AppendChild(newNode)
                tempdata.Save(temp_dir)

            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try

        Return True
    End Function
    Public Function readxmltotbl() As Boolean

        Try

            ' Reads the file that writexml writes. Rows are added to whatever the DataSet already
            ' holds. Unlike the other file methods, any error returns False without a message.
            ksDataSet.ReadXml(alsanix.mykaoshi.tempStuSpecialdir + alsanix.xmldatasetfile)

        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function
End Class
End Namespace
