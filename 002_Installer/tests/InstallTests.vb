''' <summary>AfterInstall (desktop and start-menu shortcuts, licence, registry values, preferences, launch marker) and AfterRollback.</summary>
Public Class InstallTests
    Inherits InstallerTest

    <Fact> Public Sub DesktopShortcut()
        Assert.Equal(0, Install("/dts=1"))
        Assert.Equal(Link("DM Thumbs"), File.ReadAllLines(Desktop & "DM Thumbs.lnk"))
    End Sub

    <Theory, InlineData("/dts=0", True), InlineData("/dts=1", False)>
    Public Sub NoDesktopShortcut(dts As String, desktopFolder As Boolean)
        If Not desktopFolder Then Directory.Delete(Desktop)
        Assert.Equal(0, Install(dts))
        Assert.False(File.Exists(Desktop & "DM Thumbs.lnk"))
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub StartMenuShortcutReplacedOnlyWhenPresent(present As Boolean)
        Directory.CreateDirectory(Programs)
        If present Then File.WriteAllText(Programs & "DM Thumbs 2.3.lnk", "old")
        Assert.Equal(0, Install())
        Assert.Equal(present, File.Exists(Programs & "DM Thumbs 2.3.lnk"))
        If present Then Assert.Equal(Link("DM Thumbs 2.3"), File.ReadAllLines(Programs & "DM Thumbs 2.3.lnk"))
    End Sub

    ''' <summary>On a reinstall a licence from the earlier install is already in the data folder: the new one replaces it.</summary>
    <Theory, InlineData(False, False), InlineData(True, False), InlineData(True, True)>
    Public Sub LicenceMovedToDataFolder(appdPresent As Boolean, reinstall As Boolean)
        If appdPresent Then Directory.CreateDirectory(A)
        If reinstall Then Directory.CreateDirectory(D) : File.WriteAllText(D & "licence.dat", "old")
        File.WriteAllText(S & "licence.dat", "lic")
        Assert.Equal(0, Install())
        Assert.Equal("lic", File.ReadAllText(D & "licence.dat"))
        Assert.False(File.Exists(S & "licence.dat"))
    End Sub

    <Fact> Public Sub NoLicenceInSource()
        Assert.Equal(0, Install())
        Assert.False(Directory.Exists(A))
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub InstallPathAndNewInstall(keyPresent As Boolean)
        If keyPresent Then Registry.SetValue(PRODUCT, "InstallPath", "old")
        Assert.Equal(0, Install())
        Assert.Equal(T, Key("\DM Thumbs\2.3").GetValue("InstallPath"))
        Assert.Equal("True", Key("\DM Thumbs\2.3").GetValue("NewInstall"))
        Assert.Equal(RegistryValueKind.String, Key("\DM Thumbs\2.3").GetValueKind("NewInstall"))
    End Sub

    <Fact> Public Sub PreferencesCopiedFromTempWithDefaults()
        Registry.SetValue(TEMP, "DefaultRef1", "R1")
        Registry.SetValue(TEMP, "Zoom", "3")
        Registry.SetValue(TEMP, "ShowZoom", "False")
        Registry.SetValue(TEMP, "Thumbs", 5)
        NewKey("\Other")
        Assert.Equal(0, Install())
        Dim k As RegistryKey = Key("\DM Thumbs\2.3")
        Dim names() As String = {"DefaultRef1", "DefaultRef2", "DefaultSubj", "ShowZoom", "Zoom", "ShowScrolls", "ShowTData",
                                 "ShowComments", "LastPath", "InitialPath", "Thumbs", "LastSavePath", "SavePath", "AutoClose"}
        Assert.Equal({"R1", "Reference 2", "", "False", "3", "False", "True", "True", "", "1", "5", "", "1", "False"},
                     names.Select(Function(n) CStr(k.GetValue(n))))
        Assert.Equal(RegistryValueKind.DWord, k.GetValueKind("Thumbs"))
        Assert.Null(Key("\Temp"))
        Assert.NotNull(Key("\Other"))
    End Sub

    <Fact> Public Sub NoTempKeyNoPreferences()
        Assert.Equal(0, Install())
        Assert.Equal({"InstallPath", "NewInstall"}, Key("\DM Thumbs\2.3").GetValueNames().OrderBy(Function(n) n))
    End Sub

    <Fact> Public Sub LaunchMarkerReplacesOlderLongerOne()
        File.WriteAllText(S & "launch.tmp", New String("x"c, 300))
        Assert.Equal(0, Install("/blob=1"))
        Assert.Equal(T & Environment.NewLine, File.ReadAllText(S & "launch.tmp"))
    End Sub

    <Theory, InlineData("/blob=0"), InlineData("/dt=1")>
    Public Sub LaunchMarkerRemovedUnlessBlobIs1(arg As String)
        File.WriteAllText(S & "launch.tmp", T)
        Assert.Equal(0, Install(arg))
        Assert.False(File.Exists(S & "launch.tmp"))
    End Sub

    ''' <summary>appd cannot be created (a file is in the way), so the install fails at the licence, before the preferences.</summary>
    <Theory, InlineData(False), InlineData(True)>
    Public Sub RollbackRemovesTempThenEmptyCompanyKey(otherKey As Boolean)
        Registry.SetValue(TEMP, "Zoom", "3")
        If otherKey Then NewKey("\Other")
        File.WriteAllText(S & "licence.dat", "lic")
        File.WriteAllText(R & "file", "")
        Assert.Equal(1, Install("/appd=" & R & "file/appdata"))
        Assert.Null(Key("\Temp"))
        Assert.Equal(otherKey, Key("") IsNot Nothing)
        Assert.True(File.Exists(S & "licence.dat"))
    End Sub

    ''' <summary>No sourc folder for the launch marker: the install fails after the preferences step has deleted Temp.</summary>
    <Fact> Public Sub RollbackWithoutTempKey()
        Registry.SetValue(TEMP, "Zoom", "3")
        Assert.Equal(1, Install("/blob=1", "/sourc=" & R & "none/"))
        Assert.Null(Key("\Temp"))
        Assert.Equal(T, Key("\DM Thumbs\2.3").GetValue("InstallPath"))
    End Sub

End Class
