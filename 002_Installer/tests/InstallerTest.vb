''' <summary>
''' Runs Installer1 through InstallerHost.Host.Run, as the host's command line does, in a fresh temp folder that
''' also holds the Desktop and start-menu folders (XDG_DESKTOP_DIR, XDG_DATA_HOME). HKCU\Software\Tortetro
''' is removed before and after each test; the registry lives under $HOME/.mono/registry (test.runsettings).
''' </summary>
<Collection("Installer")>
Public MustInherit Class InstallerTest
    Implements IDisposable

    Protected Const PRODUCT As String = "HKEY_CURRENT_USER\Software\Tortetro\DM Thumbs\2.3"
    Protected Const TEMP As String = "HKEY_CURRENT_USER\Software\Tortetro\Temp"
    Protected ReadOnly R As String = Path.Combine(Path.GetTempPath(), "dmt-installer-" & Guid.NewGuid().ToString("N")) & "/"
    Protected ReadOnly T As String = R & "app/", S As String = R & "src/", A As String = R & "appdata"
    ''' <summary>The data folder under appd and szap.</summary>
    Protected ReadOnly D As String = A & "/Tortetro/DM Thumbs/2.3/"
    Protected ReadOnly Desktop As String = R & "Desktop/", Programs As String = R & "data/applications/DM Thumbs/"

    Protected Sub New()
        Registry.CurrentUser.DeleteSubKeyTree("Software\Tortetro", False)
        Directory.CreateDirectory(S)
        Directory.CreateDirectory(Desktop)
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Desktop)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", R & "data")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree("Software\Tortetro", False)
        Directory.Delete(R, True)
    End Sub

    Protected Function Install(ParamArray args() As String) As Integer
        Return New InstallerHost.Host().Run({"install", "/targ=" & T, "/sourc=" & S, "/appd=" & A}.Concat(args).ToArray())
    End Function

    Protected Function Uninstall() As Integer
        ' The product key makes AfterUninstall read AppData afresh; without it the process keeps the data
        ' folder of an earlier uninstall (modGen.g_szAppData).
        Registry.CurrentUser.CreateSubKey("Software\Tortetro\DM Thumbs\2.3").Close()
        Return New InstallerHost.Host().Run({"uninstall", "/szap=" & A & "/"})
    End Function

    ''' <summary>Opens Software\Tortetro plus name, or gives Nothing when that key is missing.</summary>
    Protected Shared Function Key(name As String) As RegistryKey
        Return Registry.CurrentUser.OpenSubKey("Software\Tortetro" & name)
    End Function

    Protected Shared Sub NewKey(name As String)
        Registry.CurrentUser.CreateSubKey("Software\Tortetro" & name).Close()
    End Sub

    ''' <summary>The lines the IWshRuntimeLibrary stand-in writes for a shortcut to DM Thumbs.exe in targ.</summary>
    Protected Function Link(name As String) As String()
        Return {"TargetPath=" & T & "DM Thumbs.exe", "WorkingDirectory=" & R & "app", "Description=" & name, "WindowStyle=1"}
    End Function

End Class
