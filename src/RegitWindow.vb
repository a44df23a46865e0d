Namespace BaseForm
    ''' <summary>
    ''' Registration window: a label, a text box and the export, import and get-ID-info buttons.
    ''' Each button calls its overridable handler, which a derived form fills in.
    ''' </summary>
    Public Class RegitWindow
        Public Property TextBoxInput() As String
            Get
                Return txtInfo.Text
            End Get
            Set(ByVal value As String)
                txtInfo.Text = value
            End Set
        End Property

        Public Property LableInput() As String
            Get
                Return lblInfo.Text
            End Get
            Set(ByVal value As String)
                lblInfo.Text = value
            End Set
        End Property

        '导出注册
        Protected Overridable Sub onSaveAsFlie_Click(ByVal e As System.EventArgs)
        End Sub
        '导入注册
        Protected Overridable Sub onRegit_Click(ByVal e As System.EventArgs)
        End Sub
        '获取ID信息
        Protected Overridable Sub onGetIDinfo_Click(ByVal e As System.EventArgs)
        End Sub

        Private Sub btnSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveAs.Click
            onSaveAsFlie_Click(e)
        End Sub
        Private Sub btnRegit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRegit.Click
            onRegit_Click(e)
        End Sub
        Private Sub btnGetIDinfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGetIDinfo.Click
            onGetIDinfo_Click(e)
        End Sub
    End Class
End Namespace
