Imports testxml.Kaoshi
Imports Xunit

Public Class KaoshitabTests
    ' The exam window registers each question with add_shiti and grades the page's answers
    ' with checkanswer (frmtest.markingobjectivepaper): the earned score lands in fsstandard.
    <Fact>
    Public Sub CheckanswerScoresASingleChoiceQuestionItRegistered()
        Dim tab As New kaoshitab
        tab.createtable()
        tab.add_shiti(1, 1, 1, "d1", 1, "q1", "d1", "2", 5)
        tab.add_shiti(1, 1, 2, "d2", 1, "q2", "d2", "3", 4)
        Dim explain As String = ""
        tab.checkanswer("d1", "2", explain)
        Dim rows = tab.ksDataSet.Tables("student").Rows
        Assert.Equal(5.0F, CSng(rows(0)("fsstandard")))
        Assert.Equal("2", rows(0)("stuanswer"))
        Assert.Equal(0.0F, CSng(rows(1)("fsstandard")))
    End Sub
End Class
