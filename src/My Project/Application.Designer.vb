Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.JK_UBER2JPK_VAT.Form1
        End Sub
    End Class
End Namespace
