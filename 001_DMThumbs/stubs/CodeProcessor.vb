' Stand-in for the licence server's code processor, which cannot be had: every request fails.
Namespace DMThumbs
Public Class CodeProcessor

    Public Sub New(ByVal mode As Integer)
    End Sub

    ''' <summary>Processes a licence request. Stand-in: always fails and leaves output unchanged.</summary>
    Public Function Process(ByVal input As String, ByRef output As String) As Boolean
        Return False
    End Function

End Class
End Namespace
