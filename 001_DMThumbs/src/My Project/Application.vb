Namespace My
    Partial Friend Class MyApplication
        ''' <summary>The main window and the thread that creates it and pumps its messages (shared: My.Application is
        ''' one object per thread).</summary>
        Private Shared Window As System.Windows.Forms.Form
        Private Shared WindowThread As System.Threading.Thread

        Protected Overrides Sub OnCreateMainForm()
            Global.DMThumbs.AppGlobals.vc = Global.DMThumbs.Licence.StartLicState()
            Global.DMThumbs.frmMain.LicState = Global.DMThumbs.AppGlobals.vc
            Me.MainForm = Global.DMThumbs.frmMain
            Window = Me.MainForm
            WindowThread = System.Threading.Thread.CurrentThread
        End Sub

        ''' <summary>
        ''' DoEvents as Windows does it: on the main window's thread it pumps that thread's messages; on another thread it
        ''' does nothing (there the queue is that thread's own, and empty). Under Mono, Application.DoEvents on another
        ''' thread reads the one X queue at the same time as the window's thread, and the two collide.
        ''' </summary>
        Public Shadows Sub DoEvents()
            If Not IsWindowThread() Then Exit Sub
            System.Windows.Forms.Application.DoEvents()
        End Sub

        ''' <summary>Whether the caller runs on the main window's thread. Mono's Control.InvokeRequired is False on every
        ''' thread until the window's handle is stored, which the start-up loader can run ahead of.</summary>
        Friend Function IsWindowThread() As Boolean
            Return System.Threading.Thread.CurrentThread Is WindowThread
        End Function

        ''' <summary>Runs method on the main window's thread and waits for its result (from another thread only).</summary>
        Friend Function InvokeOnWindow(ByVal method As System.Delegate, ByVal ParamArray args() As Object) As Object
            Return Window.EndInvoke(Window.BeginInvoke(method, args))
        End Function
    End Class
End Namespace
