''' <summary>AfterUninstall: data folder, reports-store prompt, folders, licence, desktop shortcut, registry keys.</summary>
Public Class UninstallTests
    Inherits InstallerTest

    ''' <summary>What an install leaves: the data folder with Thumbs and the licence, the desktop shortcut, the product keys.</summary>
    Private Sub Installed()
        Directory.CreateDirectory(D & "Thumbs")
        File.WriteAllText(D & "licence.dat", "lic")
        File.WriteAllText(Desktop & "DM Thumbs.lnk", "")
        Registry.SetValue(PRODUCT, "InstallPath", T)
        NewKey("\DM Thumbs\2.2")
    End Sub

    <Fact> Public Sub LicenceRemovedFromAppDataFolder()
        Directory.CreateDirectory(R & "custom")
        File.WriteAllText(R & "custom/licence.dat", "lic")
        File.WriteAllText(R & "custom/keep.txt", "")
        Registry.SetValue(PRODUCT, "AppData", R & "custom")
        Assert.Equal(0, Uninstall())
        Assert.False(File.Exists(R & "custom/licence.dat"))
        Assert.True(File.Exists(R & "custom/keep.txt"))
    End Sub

    ''' <summary>
    ''' A kernel release starting with "6" sends the prompt to TaskDialog in comctl32.dll, which is missing here: the
    ''' error is caught and the store, Thumbs and folders are kept. Other releases ask by MsgBox: Yes (a timer presses
    ''' it) deletes the store and Thumbs.
    ''' </summary>
    <Fact> Public Sub StorePromptKeepsOrDeletesTheStore()
        Dim taskDialog As Boolean = New Devices.ComputerInfo().OSVersion.StartsWith("6")
        Installed()
        File.WriteAllText(D & "dmthreps.gdb", "")
        Dim asked As Boolean = False
        Dim t As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each box As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
                                   Dim yes = box.Controls.OfType(Of Windows.Forms.Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = "Yes")
                                   If box.GetType().Name <> "MessageBoxForm" OrElse yes Is Nothing OrElse asked Then Continue For
                                   asked = True
                                   yes.PerformClick()
                               Next
                           End Sub
        t.Start()
        Try
            Assert.Equal(0, Uninstall())
        Finally
            t.Dispose()
        End Try
        Assert.Equal(Not taskDialog, asked)
        Assert.Equal(taskDialog, File.Exists(D & "dmthreps.gdb"))
        Assert.Equal(taskDialog, Directory.Exists(D & "Thumbs"))
        Assert.False(File.Exists(D & "licence.dat"))
        Assert.False(File.Exists(Desktop & "DM Thumbs.lnk"))
        Assert.Null(Key(""))
    End Sub

    ''' <summary>Without a store, 2.3 and DM Thumbs go; Tortetro goes unless it has a subfolder (a loose file does not count).</summary>
    <Theory, InlineData(False), InlineData(True)>
    Public Sub DataFoldersRemoved(otherFolder As Boolean)
        Installed()
        File.WriteAllText(A & "/Tortetro/loose.txt", "")
        If otherFolder Then Directory.CreateDirectory(A & "/Tortetro/Other")
        Assert.Equal(0, Uninstall())
        Assert.False(Directory.Exists(A & "/Tortetro/DM Thumbs"))
        Assert.Equal(otherFolder, Directory.Exists(A & "/Tortetro"))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub DesktopShortcutRemoved(desktopFolder As Boolean)
        Installed()
        If Not desktopFolder Then Directory.Delete(Desktop, True)
        Assert.Equal(0, Uninstall())
        Assert.False(File.Exists(Desktop & "DM Thumbs.lnk"))
        Assert.Null(Key(""))
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub RegistryKeysRemoved(otherKey As Boolean)
        Installed()
        If otherKey Then NewKey("\Other")
        Assert.Equal(0, Uninstall())
        Assert.Null(Key("\DM Thumbs"))
        Assert.Equal(otherKey, Key("") IsNot Nothing)
    End Sub

End Class
