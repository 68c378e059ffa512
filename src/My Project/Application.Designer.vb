Namespace My
    Partial Friend Class MyApplication
        <Global.System.Diagnostics.DebuggerStepThrough()>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = New Global.JK_ImportVAT_Etsy.Form1
        End Sub
    End Class
End Namespace
