Namespace BaseForm
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Class RegitWindow
        Inherits System.Windows.Forms.Form

        Private WithEvents lblInfo As System.Windows.Forms.Label
        Private WithEvents txtInfo As System.Windows.Forms.TextBox
        Private WithEvents btnSaveAs As System.Windows.Forms.Button
        Private WithEvents btnRegit As System.Windows.Forms.Button
        Private WithEvents btnGetIDinfo As System.Windows.Forms.Button

        ' 注意: 以下过程是 Windows 窗体设计器所必需的
        ' 可以使用 Windows 窗体设计器修改它。  
        ' 不要使用代码编辑器修改它。
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.lblInfo = New System.Windows.Forms.Label
            Me.txtInfo = New System.Windows.Forms.TextBox
            Me.btnSaveAs = New System.Windows.Forms.Button
            Me.btnRegit = New System.Windows.Forms.Button
            Me.btnGetIDinfo = New System.Windows.Forms.Button
            Me.SuspendLayout()
            '
            'lblInfo
            '
            Me.lblInfo.Location = New System.Drawing.Point(12, 9)
            Me.lblInfo.Name = "lblInfo"
            Me.lblInfo.Size = New System.Drawing.Size(422, 24)
            '
            'txtInfo
            '
            Me.txtInfo.Location = New System.Drawing.Point(12, 36)
            Me.txtInfo.Multiline = True
            Me.txtInfo.Name = "txtInfo"
            Me.txtInfo.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
            Me.txtInfo.Size = New System.Drawing.Size(422, 206)
            '
            'btnSaveAs
            '
            Me.btnSaveAs.Location = New System.Drawing.Point(12, 257)
            Me.btnSaveAs.Name = "btnSaveAs"
            Me.btnSaveAs.Size = New System.Drawing.Size(130, 35)
            Me.btnSaveAs.Text = "导出注册"
            '
            'btnRegit
            '
            Me.btnRegit.Location = New System.Drawing.Point(158, 257)
            Me.btnRegit.Name = "btnRegit"
            Me.btnRegit.Size = New System.Drawing.Size(130, 35)
            Me.btnRegit.Text = "导入注册"
            '
            'btnGetIDinfo
            '
            Me.btnGetIDinfo.Location = New System.Drawing.Point(304, 257)
            Me.btnGetIDinfo.Name = "btnGetIDinfo"
            Me.btnGetIDinfo.Size = New System.Drawing.Size(130, 35)
            Me.btnGetIDinfo.Text = "获取ID信息"
            '
            'RegitWindow
            '
            Me.ClientSize = New System.Drawing.Size(446, 304)
            Me.Controls.Add(Me.lblInfo)
            Me.Controls.Add(Me.txtInfo)
            Me.Controls.Add(Me.btnSaveAs)
            Me.Controls.Add(Me.btnRegit)
            Me.Controls.Add(Me.btnGetIDinfo)
            Me.Name = "RegitWindow"
            Me.Text = "注册"
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub

    End Class
End Namespace
