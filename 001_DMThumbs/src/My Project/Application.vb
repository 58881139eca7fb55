Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.DMThumbs.frmMain
        End Sub
    End Class
End Namespace
