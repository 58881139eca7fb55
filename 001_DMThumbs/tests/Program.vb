' The window and the global module's state (MsgBoxHook, open file, arrays) are shared: test classes run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Starts frmMain the way the program's MyApplication does, and reaches its members.</summary>
Public Module Program
    Public Function Start() As DMThumbs.frmMain
        Dim app As Object = Activator.CreateInstance(GetType(DMThumbs.frmMain).Assembly.GetType("My.MyApplication"))
        Dim t As Type = app.GetType()
        t.GetMethod("OnCreateMainForm", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(app, Nothing)
        Dim f As DMThumbs.frmMain = t.GetProperty("MainForm", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(app)
        f.Show()
        Application.DoEvents()
        Return f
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
