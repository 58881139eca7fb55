Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Global.DMThumbs.bi.vc = Global.DMThumbs.Licence.StartLicState()
            Global.DMThumbs.frmMain.LicState = Global.DMThumbs.bi.vc
            Me.MainForm = Global.DMThumbs.frmMain
        End Sub

        ''' <summary>
        ''' DoEvents as Windows does it: on the main window's thread it pumps that thread's messages; on another thread it
        ''' does nothing (there the queue is that thread's own, and empty). Under Mono, Application.DoEvents on another
        ''' thread reads the one X queue at the same time as the window's thread, and the two collide.
        ''' </summary>
        Public Shadows Sub DoEvents()
            If Me.MainForm Is Nothing OrElse Me.MainForm.InvokeRequired Then Exit Sub
            System.Windows.Forms.Application.DoEvents()
        End Sub
    End Class
End Namespace
