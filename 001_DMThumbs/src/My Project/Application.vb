Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Global.DMThumbs.bi.vc = Global.DMThumbs.Licence.StartLicState()
            Global.DMThumbs.frmMain.LicState = Global.DMThumbs.bi.vc
            Me.MainForm = Global.DMThumbs.frmMain
        End Sub
    End Class
End Namespace
