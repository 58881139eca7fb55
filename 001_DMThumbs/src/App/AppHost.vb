''' <summary>
''' The settings file's name for the running application.
''' </summary>
Friend Module AppHost
    Friend ReadOnly Property O As My.MyApplication
        Get
            Return My.Application
        End Get
    End Property
End Module

Namespace App.Viewer
    Friend Module Helpers
        ''' <summary>Hands the hidden text back unchanged.</summary>
        Friend Function XXX(ByVal s As String) As String
            Return s
        End Function
    End Module
End Namespace
