Imports System.Reflection
Imports UseManager

''' <summary>
''' Answers the dialogs that a button of the window opens, as a user would: a file dialog gets
''' fileName and its Save or Open button, and each message box is read into Messages and closed.
''' </summary>
Friend Class DialogAnswer
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly fileName As String
    Private WithEvents timer As New Timer With {.Interval = 50}

    Public Sub New(ByVal fileName As String)
        Me.fileName = fileName
        timer.Start()
    End Sub

    Private Sub timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timer.Tick
        For Each dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) Not TypeOf f Is Manager).ToList()
            ' Mono's message box keeps its text in this field.
            Dim text As FieldInfo = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text IsNot Nothing Then
                Messages.Add(CStr(text.GetValue(dialog)))
                dialog.Close()
            Else
                dialog.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
                dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = "Save" OrElse b.Text = "Open").PerformClick()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class
