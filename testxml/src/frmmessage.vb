''' <summary>
''' Message window that puts the string given to its constructor into a text box, then turns on
''' redraw-on-resize and repaints the box once the form is first shown.
''' </summary>
Public Class frmmessage

    Sub New(ByVal _messagestring As String)

        ' 此调用是设计器所必需的。
        InitializeComponent()

        TextBox1.Text = _messagestring


        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

    Private Sub frmmessage_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Me.ResizeRedraw = True

        Me.TextBox1.Refresh()
    End Sub
End Class
