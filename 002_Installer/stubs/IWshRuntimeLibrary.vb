' Stand-in for the COM Windows Script Host (IWshRuntimeLibrary), which cannot be had here; only the members Installer1 calls.
' Save writes the shortcut as a plain text file of Name=Value lines (target, working folder, description, window style).
Namespace Global.IWshRuntimeLibrary

    Public Interface IWshShortcut
        Property TargetPath As String
        Property WindowStyle As Integer
        Property Description As String
        Property WorkingDirectory As String
        Sub Save()
    End Interface

    Public Class WshShell
        Public Function CreateShortcut(ByVal PathLink As String) As Object
            Dim link As New WshShortcut
            link.FullName = PathLink
            Return link
        End Function
    End Class

    Friend Class WshShortcut
        Implements IWshShortcut
        Friend FullName As String
        Public Property TargetPath As String Implements IWshShortcut.TargetPath
        Public Property WindowStyle As Integer Implements IWshShortcut.WindowStyle
        Public Property Description As String Implements IWshShortcut.Description
        Public Property WorkingDirectory As String Implements IWshShortcut.WorkingDirectory

        Public Sub Save() Implements IWshShortcut.Save
            System.IO.File.WriteAllLines(FullName, New String() {"TargetPath=" & TargetPath, "WorkingDirectory=" & WorkingDirectory, _
                                                                 "Description=" & Description, "WindowStyle=" & WindowStyle})
        End Sub
    End Class

End Namespace
