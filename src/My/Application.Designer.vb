Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.通用模板.Form1
        End Sub
    End Class
End Namespace
