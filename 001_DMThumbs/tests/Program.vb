' The window and the global module's state (open file, arrays) and its message boxes are shared: test classes run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Starts frmMain the way the program's MyApplication (My.Application) does, and reaches its members.</summary>
Public Module Program
    Public Function Start() As DMThumbs.frmMain
        ' Mono's file dialogs fall back to the Desktop when the folder they last used is gone, and save or open nothing while it is missing
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.Desktop))
        Dim app As Object = MyApplication()
        Dim t As Type = app.GetType()
        t.GetMethod("OnCreateMainForm", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(app, Nothing)
        Dim f As DMThumbs.frmMain = t.GetProperty("MainForm", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(app)
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>The program's My.Application (My.MyProject.Application).</summary>
    Public Function MyApplication() As Object
        Return GetType(DMThumbs.frmMain).Assembly.GetType("My.MyProject").GetProperty("Application", BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(Nothing)
    End Function

    ''' <summary>Calls a member of frmMain (or of another object) by name, whatever its access.</summary>
    Public Function Run(ByVal target As Object, ByVal name As String, ParamArray args() As Object) As Object
        Dim m As MethodInfo = target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
        Return m.Invoke(target, args)
    End Function

    ''' <summary>Reads a field of frmMain (or of another object) by name.</summary>
    Public Function Field(ByVal target As Object, ByVal name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).GetValue(target)
    End Function
End Module

''' <summary>
''' Answers the program's real message boxes (Mono's MessageBoxForm in Application.OpenForms): a WinForms timer records
''' each box's text in Shown and presses the button named as Answer. Dispose stops it.
''' </summary>
Public Class Boxes
    Implements IDisposable
    Public ReadOnly Shown As List(Of String)
    Public Answer As MsgBoxResult
    ''' <summary>Boxes that came up on another thread than the timer's (the window's).</summary>
    Public OffThread As Integer
    Private ReadOnly timer As New Timer With {.Interval = 50}
    Private ReadOnly answered As New HashSet(Of Form)

    ''' <summary>Records into shown (a new list when Nothing) and answers answer.</summary>
    Public Sub New(Optional shown As List(Of String) = Nothing, Optional answer As MsgBoxResult = MsgBoxResult.Yes)
        Me.Shown = If(shown, New List(Of String))
        Me.Answer = answer
        AddHandler timer.Tick, AddressOf Tick
        timer.Start()
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs)
        For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
            If box.GetType().Name <> "MessageBoxForm" OrElse Not box.Visible OrElse answered.Contains(box) Then Continue For
            Dim buttons() As Button = box.GetType().GetField("buttons", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(box)
            If buttons Is Nothing OrElse buttons.All(Function(b) b Is Nothing) Then Continue For
            Shown.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(box)))
            Dim wanted As Button = buttons.FirstOrDefault(Function(b) b IsNot Nothing AndAlso String.Equals(b.Text.Replace("&", ""), Answer.ToString(), StringComparison.OrdinalIgnoreCase))
            If wanted Is Nothing Then wanted = buttons.First(Function(b) b IsNot Nothing)
            answered.Add(box)
            If box.InvokeRequired Then
                OffThread += 1
                box.BeginInvoke(New MethodInvoker(AddressOf wanted.PerformClick))
            Else
                wanted.PerformClick()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class
