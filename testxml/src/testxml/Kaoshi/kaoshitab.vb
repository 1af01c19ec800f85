' Keeps one exam sitting's questions and the student's answers in an in-memory DataSet, grades
' those answers, and moves the results to and from XML files. Most methods look up the "shiti" or
' "shitibase" table by name in ksDataSet, so createtable must run first, or readxmltotbl must load
' a saved file. Questions enter through add_shiti. checkanswer or setfs then fill in 得分, 标准答案 and
' 考生答案, and gettablevalue reads them back. importxml and editxml copy those values into the shiti
' elements of an exam XML file, while writexml and readxmltotbl save and reload the whole DataSet
' as 答案.xml. Option Compare Text makes string comparisons with = and Mid ignore case.
Option Compare Text
Imports System.Xml
Imports System.Web

Namespace Global.testxml.Kaoshi
    Public Class kaoshitab
        ''' <summary>
        ''' Every method uses this field. It holds no tables until createtable or readxmltotbl runs,
        ''' so add_shiti, setfs and the lookups throw if called before then.
        ''' </summary>
        Public ksDataSet As Data.DataSet
        Public Sub New()
            ksDataSet = New Data.DataSet
        End Sub
        Public Sub createtable()
            'kaoshi:参数定义表
            'shiti:试题表
            ksDataSet.Tables.Clear()
            ' Clearing the tables first lets createtable be called again to start an empty
            ' sitting, and DataSetName becomes the root element name when writexml saves the
            ' DataSet.
            ksDataSet.DataSetName = "kaoshi"
            Dim tblTi As New DataTable
            tblTi.TableName = "shiti"
            ' 模块, 模块次序, 次序 and 题型 are Byte columns, so each value must lie between 0 and 255.
            tblTi.Columns.Add(New DataColumn("模块", Type.GetType("System.Byte")))
            tblTi.Columns.Add(New DataColumn("模块次序", Type.GetType("System.Byte")))
            tblTi.Columns.Add(New DataColumn("次序", Type.GetType("System.Byte")))
            tblTi.Columns.Add(New DataColumn("ts_id", Type.GetType("System.String")))
            tblTi.Columns.Add(New DataColumn("题型", Type.GetType("System.Byte")))
            tblTi.Columns.Add(New DataColumn("qid", Type.GetType("System.String")))
            tblTi.Columns.Add(New DataColumn("题目", Type.GetType("System.String")))
            tblTi.Columns.Add(New DataColumn("题引用", Type.GetType("System.String")))
            tblTi.Columns.Add(New DataColumn("标准答案", Type.GetType("System.String")))
            tblTi.Columns.Add(New DataColumn("考生答案", Type.GetType("System.String")))
            tblTi.Columns.Add(New DataColumn("原始分", Type.GetType("System.Single")))
            tblTi.Columns.Add(New DataColumn("得分", Type.GetType("System.Single")))
            ' 得分 defaults to 0, so a question that is never graded still exports as 0.00.
            tblTi.Columns("原始分").DefaultValue = 0
            tblTi.Columns("得分").DefaultValue = 0
            ksDataSet.Tables.Add(tblTi)
            Dim tblBase As New DataTable
            tblBase.TableName = "shitibase"
            tblBase.Columns.Add(New DataColumn("考生Id", Type.GetType("System.String")))
            tblBase.Columns.Add(New DataColumn("field1", Type.GetType("System.String")))
            ksDataSet.Tables.Add(tblBase)
        End Sub

        Public Sub add_shitibase(ByVal student As String, ByVal field1 As String)
            ' Arguments fill the two columns by position, and duplicate rows are not checked.
            ksDataSet.Tables("shitibase").Rows.Add(student, field1)
        End Sub
        Public Sub add_shiti(ByVal model As Byte, ByVal msub As Byte, ByVal no As Byte, ByVal tino As String, ByVal type_id As Byte, ByVal qid As String, ByVal lin_id As String, ByVal answer As String, ByVal fs As Single)
            ' Values fill the columns by position: tino goes in ts_id, lin_id in 题目, 题引用 and 考生答案
            ' start empty, and the last column, 得分, is not passed, so it takes its default of 0.
            ksDataSet.Tables("shiti").Rows.Add(model, msub, no, tino, type_id, qid, lin_id, "", answer, "", fs)
        End Sub
        Public Sub setfs(ByVal type_id As String, ByVal qid As String, ByVal rec As Single, ByVal answer As String, ByVal stuanswer As String)
            ' The filter matches 题型 as a number and qid as a quoted literal with single quotes
            ' doubled, so "a'b" becomes 'a''b'. type_id is inserted raw and must be numeric text.
            Dim sel As String = "题型=" & type_id & " and qid='" & Replace(qid, "'", "''") & "'"
            Dim adarr() As DataRow
            adarr = ksDataSet.Tables("shiti").Select(sel)
            ' Only the first matching row is updated. With no match nothing changes and no error
            ' is raised.
            If adarr.Length > 0 Then
                adarr(0)("得分") = rec
                adarr(0)("标准答案") = answer
                adarr(0)("考生答案") = stuanswer
            End If
        End Sub

        '多选检查
        Private Function checkmutianswer(ByVal _standda As String, ByVal _studa As String) As Boolean
            ' The pieces the student chose must be the standard pieces, and order does not matter.
            ' Example: standard "A△B△C" accepts "C△A△B" but rejects "C△A" and "A△B△C△D".
            Dim arrstand() As String = _standda.Split("△"c)
            ' Repeats are ignored, so standard "A" accepts "A△A". Two empty strings each split
            ' into one empty piece and therefore match.
            Dim arrstu() As String = _studa.Split("△"c)
            For Each s As String In arrstu
                If Array.IndexOf(arrstand, s) < 0 Then
                    Return False
                End If
            Next
            For Each s As String In arrstand
                If Array.IndexOf(arrstu, s) < 0 Then
                    Return False
                End If
            Next
            Return True
        End Function
        Public Sub checkanswer(ByVal tino As String, ByVal stuanswer As String, ByRef _str_answer As String)
            ' Questions are found by ts_id. With no matching row nothing is graded, and
            ' _str_answer keeps its incoming value.
            Dim sel As String = "ts_id='" & Replace(tino, "'", "''") & "'"
            Dim adarr() As DataRow = ksDataSet.Tables("shiti").Select(sel)
            Dim fs As Single
            Dim standfs As Single
            If adarr.Length > 0 Then
                Dim pid As String = adarr(0)("qid")
                ' 原始分 is the full mark. Each branch below sets fs to it, to 0, or, for type 6, to
                ' a share of it.
                standfs = adarr(0)("原始分")
                Dim qtype As Object
                qtype = adarr(0)("题型")
                ' Type 1 ignores case too, because Option Compare Text applies to =. Type 4 gets
                ' the same effect from String.Compare with ignoreCase True.
                If qtype = 1 Then
                    '单选、判断
                    If adarr(0)("标准答案").ToString = stuanswer Then
                        fs = standfs
                    Else
                        fs = 0
                    End If
                ElseIf qtype = 2 Then
                    '多选
                    If checkmutianswer(adarr(0)("标准答案").ToString, stuanswer) Then
                        fs = standfs
                    Else
                        fs = 0
                    End If
                ElseIf qtype = 4 Then
                    '填空
                    If String.Compare(adarr(0)("标准答案").ToString, stuanswer, True) = 0 Then
                        fs = standfs
                    Else
                        fs = 0
                    End If
                ElseIf qtype = 5 Then
                    '问答 
                    Try
                        ' Type 5 is not scored automatically: fs stays at its initial 0, and the
                        ' answer is only URL-decoded for storage, keeping the raw text if decoding
                        ' throws.
                        stuanswer = HttpUtility.UrlDecode(stuanswer)
                    Catch er As Exception
                    End Try

                ElseIf qtype = 6 Then
                    '图片自动判分
                    Dim orgin_anwer As String = adarr(0)("标准答案").ToString
                    Try
                        stuanswer = HttpUtility.UrlDecode(stuanswer)
                    Catch er As Exception
                    End Try

                    Dim imgda As String
                    Dim s As Integer
                    Dim rgt As Integer = 0
                    ' Each character of the standard answer is compared with the character at the
                    ' same position in the decoded student answer. Positions past the end of the
                    ' student's answer count as wrong.
                    For s = 0 To orgin_anwer.Length - 1
                        imgda = orgin_anwer(s)
                        Try
                            If stuanswer.Length >= (s + 1) Then
                                If Mid(stuanswer, s + 1, 1) = imgda Then
                                    rgt = rgt + 1
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    Next

                    ' When the loop ends, s equals the standard answer's length. For example,
                    ' standard "ABCD", student "ABXD" and full mark 10 give rgt 3, then 3/4*10 =
                    ' 7.5, plus 0.1 makes 7.6. All four right gives 10.1.
                    fs = Math.Round(((rgt / s) * standfs) + 0.1, 2)
                Else
                    ' Any other type leaves the row and _str_answer untouched.
                    Exit Sub
                End If
                adarr(0)("得分") = fs
                Dim strans As New System.Text.StringBuilder
                ' Feedback is gathered only for a zero score, so a partial or full score returns
                ' an empty _str_answer. It walks each ts_content node under /kaoshi_<qid>/column01
                ' from encryption.kaoshirootnode, adds its decrypted item0 as the 原文 line, then
                ' lists each enswer child.
                If fs = 0 Then
                    Dim xmlyuanwen As New myxml(encryption.kaoshirootnode, "/kaoshi_" & pid & "/column01/ts_content")
                    Do While xmlyuanwen.read
                        strans.AppendLine("原文：  " & Trim(encryption.DecryptTextFromtext(xmlyuanwen.getnodevalue("item0"), encryption.textkey).ToString))
                        Dim xmlanswer As New myxml(xmlyuanwen.getelement, "enswer")
                        Do While xmlanswer.read
                            ' Choice options get a leading △ when their bmy_bkl_pictureShow01
                            ' attribute is 1. Types 4 and 5 print bmy_bkl_mc3 after "△答案:", and
                            ' type 6 adds only the 原文 lines.
                            If adarr(0)("题型") = 1 OrElse adarr(0)("题型") = 2 Then
                                '单选、多选
                                strans.AppendLine(IIf(Convert.ToSByte(xmlanswer.getAttributes("bmy_bkl_pictureShow01")) = 1, "△", "") & Trim(encryption.DecryptTextFromtext(xmlanswer.getnodevalue("item0"), encryption.textkey).ToString))
                            ElseIf adarr(0)("题型") = 4 Then
                                '填空

                                strans.AppendLine(String.Format("{0}答案:{1}", "△", xmlanswer.getAttributes("bmy_bkl_mc3")))
                            ElseIf adarr(0)("题型") = 5 Then
                                '问答
                                strans.AppendLine(String.Format("{0}答案:{1}", "△", xmlanswer.getAttributes("bmy_bkl_mc3")))
                            End If
                        Loop
                    Loop
                End If
                ' The stored student answer is the decoded text for types 5 and 6 and the raw text
                ' for the other types.
                adarr(0)("考生答案") = stuanswer
                _str_answer = strans.ToString
                Exit Sub
            End If
        End Sub

        ''' <summary>
        ''' Uses the same filter as setfs. The ByRef outputs keep their incoming values when no row
        ''' matches.
        ''' </summary>
        Public Sub gettablevalue(ByVal type_id As String, ByVal qid As String, ByRef rec As Single, ByRef answer As String, ByRef stuanswer As String)
            Dim sel As String = "题型=" & type_id & " and qid='" & Replace(qid, "'", "''") & "'"
            Dim adarr() As DataRow
            adarr = ksDataSet.Tables("shiti").Select(sel)
            If adarr.Length > 0 Then
                rec = adarr(0)("得分")
                answer = adarr(0)("标准答案")
                stuanswer = adarr(0)("考生答案")
            End If
        End Sub
        Public Sub gettablevalue(ByVal lin_id As String, ByRef rec As Single, ByRef answer As String, ByRef stuanswer As String)
            ' Looks up by the 题目 column, which add_shiti fills from lin_id, and reads only the
            ' first match.
            Dim sel As String = "题目='" & Replace(lin_id, "'", "''") & "'"
            Dim adarr() As DataRow
            adarr = ksDataSet.Tables("shiti").Select(sel)
            If adarr.Length > 0 Then
                rec = adarr(0)("得分")
                answer = adarr(0)("标准答案")
                stuanswer = adarr(0)("考生答案")
            End If
        End Sub

        Public Function importxml(ByVal resourceoutputpath As String, ByRef outputstring As String) As Boolean
            Try
                Dim doc As New XmlDocument
                doc.Load(resourceoutputpath)
                Dim root As XmlNode = doc.DocumentElement
                Dim nodelist As XmlNodeList = root.SelectNodes("shiti")
                Dim i As Integer
                For i = 0 To nodelist.Count - 1
                    Dim _val As String = nodelist(i).Attributes("qid").Value.ToString
                    Dim _type As String = nodelist(i).Attributes("题型").Value.ToString
                    ' Underscores are stripped from the element's 题目 before matching, so "12_3"
                    ' looks up the row whose 题目 is "123".
                    Dim lid As String = nodelist(i).Attributes("题目").Value.ToString.Replace("_", "")
                    Dim srec As String = "0.00"
                    Dim answer As String = ""
                    Dim stuanswer As String = ""
                    ' srec is a String passed to a ByRef Single, so VB converts it on the way in
                    ' and on the way out. An unmatched element still ends with 0.00 and empty
                    ' answers.
                    gettablevalue(lid, srec, answer, stuanswer)
                    ' The 得分, 答案 and 考生答案 attributes must already exist on each element. A missing
                    ' one throws, and the Catch shows the message and returns False.
                    nodelist(i).Attributes("得分").Value = FormatNumber(srec, 2)
                    nodelist(i).Attributes("答案").Value = encryption.tobase64string(answer)
                    nodelist(i).Attributes("考生答案").Value = encryption.tobase64string(stuanswer)
                Next
                ' The source file is left unchanged. The result goes to a sibling named
                ' <path>-new.xml, encoded as GB2312, and is also returned in outputstring.
                Dim outfile = resourceoutputpath & "-new.xml"
                outputstring = doc.OuterXml
                System.IO.File.WriteAllText(outfile, outputstring, System.Text.Encoding.GetEncoding("GB2312"))
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            End Try

            Return True
        End Function
        ''' <summary>
        ''' Performs the same update as importxml, but writes the result for outputpath, first as
        ''' outputpath-new.xml and then copied over outputpath itself.
        ''' </summary>
        Public Function editxml(ByVal resourceoutputpath As String, ByVal outputpath As String) As Boolean
            Try
                Dim doc As New XmlDocument
                doc.Load(resourceoutputpath)
                Dim root As XmlNode = doc.DocumentElement
                Dim nodelist As XmlNodeList = root.SelectNodes("shiti")
                Dim i As Integer
                For i = 0 To nodelist.Count - 1
                    Dim _val As String = nodelist(i).Attributes("qid").Value.ToString
                    Dim _type As String = nodelist(i).Attributes("题型").Value.ToString
                    Dim lid As String = nodelist(i).Attributes("题目").Value.ToString.Replace("_", "")
                    Dim srec As String = "0.00"
                    Dim answer As String = ""
                    Dim stuanswer As String = ""
                    gettablevalue(lid, srec, answer, stuanswer)
                    nodelist(i).Attributes("得分").Value = FormatNumber(srec, 2)
                    nodelist(i).Attributes("答案").Value = encryption.tobase64string(answer)
                    nodelist(i).Attributes("考生答案").Value = encryption.tobase64string(stuanswer)
                Next
                Dim outfile = outputpath & "-new.xml"
                doc.Save(outfile)
                ' Copying with overwrite True replaces outputpath, and the -new.xml file is kept.
                System.IO.File.Copy(outfile, outputpath, True)
            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            End Try
            Return True
        End Function

        Public Function writexml() As Boolean
            Try
                Dim strfile As String
                ' readxmltotbl reads the same 答案.xml file from the student's temp folder.
                strfile = alsanix.ExamParams.tempStuSpecialdir & "答案.xml"
                Using writer As XmlWriter = XmlWriter.Create(strfile)
                    ' WriteXml's default mode writes data without a schema, so reloading into a
                    ' DataSet that has no tables infers every column as a string.
                    ksDataSet.WriteXml(writer)
                    writer.Flush()
                End Using


                If Not encryption.sjdetailnode Is Nothing Then
                    Dim doc As New XmlDocument

                    doc.Load(strfile)
                    ' The last child of encryption.sjdetailnode is deep-copied with ImportNode,
                    ' because a node from another XmlDocument cannot be appended directly. The
                    ' copy is then added under the root.
                    Dim root As XmlNode = encryption.sjdetailnode.LastChild
                    Dim newnode As XmlNode

                    newnode = doc.ImportNode(root, True)
                    doc.DocumentElement.AppendChild(newnode)
                    doc.Save(strfile)
                End If


            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            End Try
            Return True
        End Function
        Public Function readxmltotbl() As Boolean
            Try
                ' Reads into the existing ksDataSet, so rows are added to whatever tables it
                ' already holds. A failure returns False without a message, unlike the writers.
                ksDataSet.ReadXml(alsanix.ExamParams.tempStuSpecialdir & "答案.xml")
            Catch ex As Exception
                Return False
            End Try
            Return True
        End Function
    End Class
End Namespace
