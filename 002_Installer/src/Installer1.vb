' Runs the DM Thumbs custom actions that the install framework calls after install, after rollback
' and after uninstall. After install, it reads paths and switches from Context.Parameters and
' creates or refreshes shortcuts through CreateShortCut. It then moves a licence file into the
' per-user data folder, records the install path under the USER_REG key, copies preferences left
' under the Tortetro\Temp key, and writes or removes a launch.tmp marker. Uninstall reads the data
' folder path into the shared g_szAppData before deleting the registry tree that holds it. It then
' asks through MsgBox or ShowTaskDialog whether to delete the reports database, and removes
' folders, licence, desktop shortcut and registry keys.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO
Imports IWshRuntimeLibrary
Imports Microsoft.Win32

''' <summary>
''' RunInstaller(True) lets installer tools find this class and raise its AfterInstall,
''' AfterRollback and AfterUninstall events.
''' </summary>
<RunInstaller(True)> Public Class Installer1
    Inherits System.Configuration.Install.Installer

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' Switches trace output to DMThumbs.dbg in My Documents; AfterInstall sets it at its start, so
    ''' tracing is only active when that assignment is changed.
    ''' </summary>
    Private m_fDebug As Boolean
    ''' <summary>
    ''' Trace writer opened in AfterInstall and closed at the end of that handler when tracing is
    ''' on.
    ''' </summary>
    Private m_DebugStream As System.IO.StreamWriter


    Public Sub New()
        MyBase.New()
        InitializeComponent()


    End Sub

    Private Sub Installer1_AfterInstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles MyBase.AfterInstall
        m_fDebug = False

        If m_fDebug = True Then
            ' Append is False, so each traced run overwrites the previous trace file.
            m_DebugStream = New StreamWriter(My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\DMThumbs.dbg", False)
            Dim szStart As String
            szStart = "AfterInstall Start : " & Now.ToShortDateString & " " & Now.ToShortTimeString
            m_DebugStream.WriteLine(szStart)
            m_DebugStream.Flush()
        End If

        Dim UserReg As Microsoft.Win32.RegistryKey = Nothing
        Dim fLaunch As Boolean = False
        ' Context.Parameters gives Nothing for a missing key. targ and sourc must end in a
        ' backslash because file names are appended directly; appd must not, as "\Tortetro" is
        ' appended to it.
        Dim szblob As String = Context.Parameters("blob")
        Dim sztargp As String = Context.Parameters("targ")
        Dim szsource As String = Context.Parameters("sourc")
        Dim szAppd As String = Context.Parameters("appd")
        ' The marker file lives in the source folder, so szsource must carry its trailing
        ' backslash for the path to join correctly.
        Dim szLaunch As String = szsource & "launch.tmp"
        Dim szdts As String = Context.Parameters("dts")
        Dim szdt As String = Context.Parameters("dt")
        Dim f As Boolean
        Dim szDebug As String

        ' The desktop shortcut is made only when dts is exactly "1"; a missing or different value
        ' skips it.
        If Not szdts Is Nothing Then
            If szdts = "1" Then
                Try
                    ' The working directory comes from the trailing-backslash target path, so for
                    ' "C:\Apps\DM Thumbs\" GetDirectoryName returns "C:\Apps\DM Thumbs". The
                    ' result f is not inspected, and the empty Catch means a shortcut failure
                    ' never stops the install.
                    f = CreateShortCut("DM Thumbs", My.Computer.FileSystem.SpecialDirectories.Desktop, sztargp & "DM Thumbs.exe", System.IO.Path.GetDirectoryName(sztargp))
                Catch
                End Try
            End If
        End If

        Dim szSt As String
        szSt = My.Computer.FileSystem.SpecialDirectories.Programs
        If Not szSt.EndsWith("\") Then
            szSt = szSt & "\"
        End If
        szSt = szSt & "DM Thumbs"
        ' The Start menu shortcut is deleted and rebuilt only when one already exists, so it ends
        ' up pointing at the newly installed executable; no new entry is created otherwise.
        If My.Computer.FileSystem.FileExists(szSt & "\DM Thumbs 2.3.lnk") Then
            My.Computer.FileSystem.DeleteFile(szSt & "\DM Thumbs 2.3.lnk")
            Try
                f = CreateShortCut("DM Thumbs 2.3", szSt, sztargp & "DM Thumbs.exe", System.IO.Path.GetDirectoryName(sztargp))
            Catch
            End Try
        End If

        Dim szLicFile As String
        Dim szLicTarget As String
        ' The licence file is looked for in the source folder and moved to the Tortetro\DM
        ' Thumbs\2.3 folder under appd.
        szLicFile = szsource & "licence.dat"
        szLicTarget = szAppd
        szLicTarget = szLicTarget & "\Tortetro\DM Thumbs\2.3\licence.dat"
        If m_fDebug = True Then
            m_DebugStream = New StreamWriter(My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\DMThumbs.dbg", False)
            szDebug = "Licence file : " & szLicFile
            m_DebugStream.WriteLine(szDebug)
            m_DebugStream.Flush()
            szDebug = "Licence file target : " & szLicTarget
            m_DebugStream.WriteLine(szDebug)
            m_DebugStream.Flush()
        End If
        If My.Computer.FileSystem.FileExists(szLicFile) Then
            ' Seems that folder is already created, create again part loses the folder
            If Not My.Computer.FileSystem.DirectoryExists(szAppd) Then
                My.Computer.FileSystem.CreateDirectory(szAppd)
                My.Application.DoEvents()
            End If
            ' Overwrite is True, so a licence left by an earlier install is replaced.
            My.Computer.FileSystem.MoveFile(szLicFile, szLicTarget, True)
        End If
        UserReg = Microsoft.Win32.Registry.CurrentUser
        ' Opened writable; when the key is absent, CreateSubKey builds the whole USER_REG path.
        UserReg = UserReg.OpenSubKey(USER_REG, True)
        If UserReg Is Nothing Then
            UserReg = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(USER_REG)
        End If
        Try
            UserReg.SetValue("InstallPath", sztargp, RegistryValueKind.String)
            ' NewInstall is written as the string "True", not a Boolean or DWORD.
            UserReg.SetValue("NewInstall", "True", RegistryValueKind.String)

            Dim TempReg As Microsoft.Win32.RegistryKey = Nothing
            Dim SGReg As Microsoft.Win32.RegistryKey = Nothing
            TempReg = Microsoft.Win32.Registry.CurrentUser
            ' The Temp key holds preferences to carry over; when it is absent, the whole copy
            ' block and its cleanup are skipped.
            TempReg = TempReg.OpenSubKey("Software\Tortetro\Temp", True)
            If Not TempReg Is Nothing Then
                SGReg = Microsoft.Win32.Registry.CurrentUser
                SGReg = SGReg.OpenSubKey("Software\Tortetro", True)
                Try
                    Dim szDef As String
                    Dim blDef As Boolean
                    Dim iDef As Integer
                    Dim nDef As Double
                    ' GetValue returns an Object; each read gives the default shown when the name
                    ' is missing, and the value is converted implicitly to the local variable's
                    ' type.
                    szDef = TempReg.GetValue("DefaultRef1", "Reference 1")
                    UserReg.SetValue("DefaultRef1", szDef)
                    szDef = TempReg.GetValue("DefaultRef2", "Reference 2")
                    UserReg.SetValue("DefaultRef2", szDef)
                    szDef = TempReg.GetValue("DefaultPrep", My.User.Name.Substring(My.User.Name.LastIndexOf("\") + 1))
                    UserReg.SetValue("DefaultPrep", szDef)
                    szDef = TempReg.GetValue("DefaultSubj", "")
                    UserReg.SetValue("DefaultSubj", szDef)
                    blDef = TempReg.GetValue("ShowZoom", True)
                    ' RegistryKey.SetValue stores Integer values as DWORD and other non-string
                    ' values through their string form, so the Booleans here and the Double zoom
                    ' are written as strings such as "True" and "2.5".
                    UserReg.SetValue("ShowZoom", blDef)
                    nDef = TempReg.GetValue("Zoom", 2.5)
                    UserReg.SetValue("Zoom", nDef)
                    blDef = TempReg.GetValue("ShowScrolls", False)
                    UserReg.SetValue("ShowScrolls", blDef)
                    blDef = TempReg.GetValue("ShowTData", True)
                    UserReg.SetValue("ShowTData", blDef)
                    blDef = TempReg.GetValue("ShowComments", True)
                    UserReg.SetValue("ShowComments", blDef)
                    szDef = TempReg.GetValue("LastPath", "")
                    UserReg.SetValue("LastPath", szDef)
                    iDef = TempReg.GetValue("InitialPath", 1)
                    ' The Integer values InitialPath, Thumbs and SavePath are written as DWORDs.
                    UserReg.SetValue("InitialPath", iDef)
                    iDef = TempReg.GetValue("Thumbs", 3)
                    UserReg.SetValue("Thumbs", iDef)
                    szDef = TempReg.GetValue("LastSavePath", "")
                    UserReg.SetValue("LastSavePath", szDef)
                    iDef = TempReg.GetValue("SavePath", 1)
                    UserReg.SetValue("SavePath", iDef)
                    blDef = TempReg.GetValue("AutoClose", False)
                    UserReg.SetValue("AutoClose", blDef)
                Catch
                End Try
                ' Flush commits the copied values before the Temp key is removed.
                UserReg.Flush()
                TempReg.Close()
                If Not SGReg Is Nothing Then
                    ' Temp is deleted through its parent key, which must be opened writable; an
                    ' error here falls to the outer Catch.
                    SGReg.DeleteSubKey("Temp")
                    SGReg.Close()
                End If
            End If
            UserReg.Close()
        Catch
        End Try

        ' Only a blob value of exactly "1" requests the launch marker.
        If Not szblob Is Nothing Then
            If szblob = "1" Then
                fLaunch = True
            End If
        End If
        If fLaunch Then
            ' FileMode.Create truncates any existing marker, so the file holds just the target
            ' path line.
            Dim oFile As System.IO.FileStream = New System.IO.FileStream(szLaunch, System.IO.FileMode.Create, System.IO.FileAccess.ReadWrite)
            Dim OutStream As System.IO.StreamWriter = New System.IO.StreamWriter(oFile)
            OutStream.WriteLine(sztargp)
            OutStream.Close()
            oFile.Close()
        Else
            ' When no launch is requested, a stale marker from an earlier run is removed, and a
            ' failed delete is ignored.
            If My.Computer.FileSystem.FileExists(szLaunch) Then
                Try
                    My.Computer.FileSystem.DeleteFile(szLaunch)
                Catch
                End Try
            End If
        End If
        If m_fDebug = True Then
            If Not m_DebugStream Is Nothing Then
                m_DebugStream.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rollback removes the Temp preferences key, then the Tortetro key itself if nothing else
    ''' remains under it.
    ''' </summary>
    Private Sub Installer1_AfterRollback(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles MyBase.AfterRollback
        Try
            Dim CoReg As Microsoft.Win32.RegistryKey = Nothing
            Dim UserReg As Microsoft.Win32.RegistryKey = Nothing
            CoReg = Microsoft.Win32.Registry.CurrentUser
            ' Passing False makes the delete a no-op when Temp does not exist.
            CoReg.DeleteSubKey("Software\Tortetro\Temp", False)
            UserReg = Microsoft.Win32.Registry.CurrentUser
            UserReg = UserReg.OpenSubKey("Software\Tortetro", True)
            If Not UserReg Is Nothing Then
                ' SubKeyCount counts only subkeys, so values stored directly on the Tortetro key
                ' do not stop its removal.
                If UserReg.SubKeyCount = 0 Then
                    UserReg.Close()
                    ' The handle is closed before its key is deleted through the CurrentUser root.
                    CoReg.DeleteSubKey("Software\Tortetro")
                End If
            End If
        Catch
        End Try

    End Sub

    Private Sub Installer1_AfterUninstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles MyBase.AfterUninstall
        Dim szShortcut As String
        Dim UserReg As Microsoft.Win32.RegistryKey = Nothing


        ' szap is the application data root and must end in a backslash, since "Tortetro\..." is
        ' appended directly.
        Dim sSA As String = Context.Parameters("szap")
        UserReg = Microsoft.Win32.Registry.CurrentUser
        UserReg = UserReg.OpenSubKey(USER_REG, True)
        Try
            If Not UserReg Is Nothing Then
                ' AppData is read here, before DeleteSubKeyTree further down removes the key that
                ' stores it.
                g_szAppData = UserReg.GetValue("AppData", "")
            End If
            UserReg.Close()
        Catch
        End Try


        Dim szTarget As String = ""
        Dim s As String
        If g_szAppData = "" Then
            ' When the registry gave no path, the data folder is rebuilt from szap, for example
            ' "C:\Data\" gives "C:\Data\Tortetro\DM Thumbs\2.3".
            g_szAppData = sSA + "Tortetro\DM Thumbs\2.3"
        End If
        szTarget = g_szAppData & "\dmthreps.gdb"
        Try
            If My.Computer.FileSystem.FileExists(szTarget) Then
                s = "Do you wish to delete the reports database?"
                ' OSVersion strings look like "6.1.7601..."; only those starting with "6" use the
                ' task dialog, and others such as "5.1..." or "10.0..." use MsgBox. Answering No
                ' leaves the database and its folders in place.
                If My.Computer.Info.OSVersion.Substring(0, 1) <> "6" Then
                    Select Case MsgBox(s, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "DM Thumbs")
                        Case MsgBoxResult.Yes
                            Dim CheckPath As String = g_szAppData & "\Thumbs"
                            ' Thumbs is removed before the database, then the version folder
                            ' recursively. The product and Tortetro folders are removed only when
                            ' empty; a non-empty one is kept and the error ignored.
                            If My.Computer.FileSystem.DirectoryExists(CheckPath) Then
                                My.Computer.FileSystem.DeleteDirectory(CheckPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                            End If
                            ' The database is deleted permanently rather than sent to the Recycle
                            ' Bin, and only error dialogs are shown.
                            FileIO.FileSystem.DeleteFile(szTarget, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
                            szTarget = sSA + "Tortetro\DM Thumbs\2.3"
                            If My.Computer.FileSystem.DirectoryExists(szTarget) Then
                                My.Computer.FileSystem.DeleteDirectory(szTarget, FileIO.DeleteDirectoryOption.DeleteAllContents)
                            End If
                            szTarget = sSA + "Tortetro\DM Thumbs"
                            If My.Computer.FileSystem.DirectoryExists(szTarget) Then
                                Try
                                    My.Computer.FileSystem.DeleteDirectory(szTarget, FileIO.DeleteDirectoryOption.ThrowIfDirectoryNonEmpty)
                                Catch
                                End Try
                            End If
                            szTarget = sSA + "Tortetro"
                            If My.Computer.FileSystem.DirectoryExists(szTarget) Then
                                Try
                                    My.Computer.FileSystem.DeleteDirectory(szTarget, FileIO.DeleteDirectoryOption.ThrowIfDirectoryNonEmpty)
                                Catch
                                End Try
                            End If

                    End Select
                Else
                    ' YES_BUTTON + NO_BUTTON is 2 + 4 = 6, the two flag bits combined; the enum
                    ' values are distinct bits, so addition and Or give the same result.
                    Select Case ShowTaskDialog(IntPtr.Zero, "DM Thumbs", "Reports Database", s, VISTA_BUTTONS.YES_BUTTON + VISTA_BUTTONS.NO_BUTTON, VISTA_ICONS.WARNING_ICON)
                        Case VISTA_DIALOG_RESPONSE.YES_BUTTON
                            Dim CheckPath As String = g_szAppData & "\Thumbs"
                            If My.Computer.FileSystem.DirectoryExists(CheckPath) Then
                                My.Computer.FileSystem.DeleteDirectory(CheckPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                            End If
                            FileIO.FileSystem.DeleteFile(szTarget, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
                            szTarget = sSA + "Tortetro\DM Thumbs\2.3"
                            If My.Computer.FileSystem.DirectoryExists(szTarget) Then
                                My.Computer.FileSystem.DeleteDirectory(szTarget, FileIO.DeleteDirectoryOption.DeleteAllContents)
                            End If
                            szTarget = sSA + "Tortetro\DM Thumbs"
                            If My.Computer.FileSystem.DirectoryExists(szTarget) Then
                                Try
                                    My.Computer.FileSystem.DeleteDirectory(szTarget, FileIO.DeleteDirectoryOption.ThrowIfDirectoryNonEmpty)
                                Catch
                                End Try
                            End If
                            szTarget = sSA + "Tortetro"
                            If My.Computer.FileSystem.DirectoryExists(szTarget) Then
                                Try
                                    My.Computer.FileSystem.DeleteDirectory(szTarget, FileIO.DeleteDirectoryOption.ThrowIfDirectoryNonEmpty)
                                Catch
                                End Try
                            End If
                    End Select

                End If
            Else
                ' With no reports database, the version and product folders go recursively.
                ' Tortetro goes only when it has no subfolders; loose files in it do not block
                ' deletion.
                szTarget = sSA + "Tortetro\DM Thumbs\2.3"
                If My.Computer.FileSystem.DirectoryExists(szTarget) Then
                    My.Computer.FileSystem.DeleteDirectory(szTarget, FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If
                szTarget = sSA + "Tortetro\DM Thumbs"
                If My.Computer.FileSystem.DirectoryExists(szTarget) Then
                    My.Computer.FileSystem.DeleteDirectory(szTarget, FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If
                szTarget = sSA + "Tortetro"
                If My.Computer.FileSystem.DirectoryExists(szTarget) Then
                    Dim oDir As System.IO.DirectoryInfo
                    Dim oSub() As System.IO.DirectoryInfo
                    oDir = My.Computer.FileSystem.GetDirectoryInfo(szTarget)
                    oSub = oDir.GetDirectories
                    If oSub Is Nothing Then
                        My.Computer.FileSystem.DeleteDirectory(szTarget, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Else
                        If oSub.Length = 0 Then
                            My.Computer.FileSystem.DeleteDirectory(szTarget, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        End If
                    End If
                End If

            End If
        Catch
        End Try

        ' The licence file is deleted separately because the branches above may keep the data
        ' folder; FileExists covers the case where that folder is already gone.
        szTarget = g_szAppData & "\licence.dat"
        Try
            If My.Computer.FileSystem.FileExists(szTarget) Then
                My.Computer.FileSystem.DeleteFile(szTarget)
            End If
        Catch
        End Try

        ' Removes the desktop shortcut that AfterInstall creates when dts is "1".
        szShortcut = My.Computer.FileSystem.SpecialDirectories.Desktop & "\DM Thumbs.lnk"
        If My.Computer.FileSystem.FileExists(szShortcut) Then
            My.Computer.FileSystem.DeleteFile(szShortcut)
        End If


        Dim UserTops As Microsoft.Win32.RegistryKey = Nothing
        Dim szUserRegKey As String
        UserTops = Microsoft.Win32.Registry.CurrentUser
        szUserRegKey = USER_REG
        Try
            ' Strips the trailing "\DM Thumbs\2.3" (14 characters) from USER_REG, leaving
            ' "Software\Tortetro". This count must change whenever USER_REG does.
            szUserRegKey = szUserRegKey.Substring(0, szUserRegKey.Length - 14)
            UserReg = UserTops.OpenSubKey(szUserRegKey, True)
            If Not UserReg Is Nothing Then
                ' DeleteSubKeyTree removes the product key with every version key beneath it.
                UserReg.DeleteSubKeyTree("DM Thumbs")
                My.Application.DoEvents()
                UserReg.Close()
                ' Reopened so SubKeyCount reflects the deletion above. The Tortetro key is removed
                ' only when no other product key is left under it.
                UserReg = UserTops.OpenSubKey(szUserRegKey, True)
                If UserReg.SubKeyCount = 0 Then
                    UserReg.Close()
                    Microsoft.Win32.Registry.CurrentUser.DeleteSubKey("Software\Tortetro")
                End If
            End If
        Catch
        End Try
    End Sub

    Private Function GetUninstallerWindowHandle() As IntPtr
        ' Returns the current process handle, not a window handle.
        Dim proc As Process = Process.GetCurrentProcess()
        GetUninstallerWindowHandle = proc.Handle
    End Function

    ''' <summary>
    ''' Builds the reverse by putting each character in front of the result so far: "abc" gives "a",
    ''' then "ba", then "cba". An empty string returns "".
    ''' </summary>
    Private Function RevString(ByVal inString As String) As String

        Dim i As Integer
        RevString = ""
        If inString.Length > 0 Then
            For i = 0 To inString.Length - 1
                RevString = inString.Substring(i, 1) & RevString
            Next
        End If

    End Function

    ''' <summary>
    ''' Writes creationDir\shortcutName.lnk through the Windows Script Host shell and returns False
    ''' when the folder is missing or any step throws, so callers never see an exception.
    ''' </summary>
    Private Function CreateShortCut(ByVal shortcutName As String, ByVal creationDir As String, ByVal targetFullpath As String, _
                                      ByVal workingDir As String) As Boolean

        Try
            If Not System.IO.Directory.Exists(creationDir) Then Return False
            Dim shell As New IWshRuntimeLibrary.WshShell
            Dim shortcut As IWshRuntimeLibrary.IWshShortcut
            shortcut = DirectCast(shell.CreateShortcut(creationDir & "\" & shortcutName & ".lnk"), IWshRuntimeLibrary.IWshShortcut)
            shortcut.TargetPath = targetFullpath
            ' WindowStyle 1 opens the target in a normal window.
            shortcut.WindowStyle = 1
            shortcut.Description = shortcutName
            shortcut.WorkingDirectory = workingDir
            shortcut.Save()
            Return True
        Catch ex As System.Exception
            Return False
        End Try

    End Function

End Class
