Namespace App.Viewer
    Friend Module Helpers
        ''' <summary>Hands the hidden text back unchanged.</summary>
        Friend Function XXX(ByVal s As String) As String
            Return s
        End Function
    End Module
End Namespace
