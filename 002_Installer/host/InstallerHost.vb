''' <summary>
''' Example host: does the part of Windows Installer that runs the custom actions of Installer1, e.g.
''' InstallerHost install /blob=1 /targ=/opt/dm/ /sourc=/tmp/setup/ /appd=/home/u/appdata /dts=1
''' InstallerHost uninstall /szap=/home/u/appdata/
''' Each /key=value goes into Context.Parameters as key and value, the value as typed.
''' </summary>
Public Class Host
    Inherits Installer.Installer1

    Public Shared Function Main(ByVal args() As String) As Integer
        Return New Host().Run(args)
    End Function

    ''' <summary>
    ''' Runs install, with rollback when it throws, or uninstall. Returns 0, or 1 after a rollback.
    ''' </summary>
    Public Function Run(ByVal args() As String) As Integer
        Context = New InstallContext()
        For Each arg As String In args
            If arg.StartsWith("/") Then
                Context.Parameters(arg.Substring(1, arg.IndexOf("=") - 1)) = arg.Substring(arg.IndexOf("=") + 1)
            End If
        Next
        Dim state As New Hashtable()
        If args(0) = "uninstall" Then
            OnBeforeUninstall(state)
            OnAfterUninstall(state)
            Return 0
        End If
        Try
            OnBeforeInstall(state)
            OnAfterInstall(state)
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine("Install failed, rolling back: " & ex.Message)
            OnBeforeRollback(state)
            OnAfterRollback(state)
            Return 1
        End Try
    End Function

End Class
