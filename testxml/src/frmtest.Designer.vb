<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmtest
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser
        Me.btnCallScriptFunction = New System.Windows.Forms.Button
        Me.Panelfront = New System.Windows.Forms.Panel
        Me.Labfront = New System.Windows.Forms.Label
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.bt_submit = New System.Windows.Forms.Button
        Me.Panelfront.SuspendLayout()
        Me.SuspendLayout()
        '
        'WebBrowser1
        '
        Me.WebBrowser1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WebBrowser1.Location = New System.Drawing.Point(0, 0)
        Me.WebBrowser1.Margin = New System.Windows.Forms.Padding(2)
        Me.WebBrowser1.MinimumSize = New System.Drawing.Size(15, 16)
        Me.WebBrowser1.Name = "WebBrowser1"
        Me.WebBrowser1.Size = New System.Drawing.Size(660, 285)
        Me.WebBrowser1.TabIndex = 0
        '
        'btnCallScriptFunction
        '
        Me.btnCallScriptFunction.Location = New System.Drawing.Point(11, 47)
        Me.btnCallScriptFunction.Margin = New System.Windows.Forms.Padding(2)
        Me.btnCallScriptFunction.Name = "btnCallScriptFunction"
        Me.btnCallScriptFunction.Size = New System.Drawing.Size(305, 37)
        Me.btnCallScriptFunction.TabIndex = 1
        Me.btnCallScriptFunction.Text = "Call Script Function that changes th HTML"
        Me.btnCallScriptFunction.UseVisualStyleBackColor = True
        Me.btnCallScriptFunction.Visible = False
        '
        'Panelfront
        '
        Me.Panelfront.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Panelfront.Controls.Add(Me.Labfront)
        Me.Panelfront.Location = New System.Drawing.Point(153, 89)
        Me.Panelfront.Name = "Panelfront"
        Me.Panelfront.Size = New System.Drawing.Size(345, 81)
        Me.Panelfront.TabIndex = 2
        Me.Panelfront.Visible = False
        '
        'Labfront
        '
        Me.Labfront.AutoSize = True
        Me.Labfront.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Labfront.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Labfront.Location = New System.Drawing.Point(25, 23)
        Me.Labfront.Name = "Labfront"
        Me.Labfront.Size = New System.Drawing.Size(0, 19)
        Me.Labfront.TabIndex = 0
        '
        'Timer1
        '
        Me.Timer1.Interval = 30000
        '
        'bt_submit
        '
        Me.bt_submit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bt_submit.Location = New System.Drawing.Point(167, 240)
        Me.bt_submit.Name = "bt_submit"
        Me.bt_submit.Size = New System.Drawing.Size(138, 33)
        Me.bt_submit.TabIndex = 3
        Me.bt_submit.Text = "Submit"
        Me.bt_submit.UseVisualStyleBackColor = True
        Me.bt_submit.Visible = False
        '
        'frmtest
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(660, 285)
        Me.Controls.Add(Me.bt_submit)
        Me.Controls.Add(Me.Panelfront)
        Me.Controls.Add(Me.btnCallScriptFunction)
        Me.Controls.Add(Me.WebBrowser1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmtest"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "enhance test rather than mock test"
        Me.Panelfront.ResumeLayout(False)
        Me.Panelfront.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents WebBrowser1 As System.Windows.Forms.WebBrowser
    Friend WithEvents btnCallScriptFunction As System.Windows.Forms.Button
    Friend WithEvents Panelfront As System.Windows.Forms.Panel
    Friend WithEvents Labfront As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents bt_submit As System.Windows.Forms.Button

End Class
