' Stand-in for the licence key validator, whose algorithm is not in the code: it refuses every key.
Namespace DMThumbs
Public NotInheritable Class RegCheck

    ''' <summary>Whether the user name needs no licence check. Stand-in: never.</summary>
    Public Shared Function IsExemptUser(ByVal userName As String) As Boolean
        Return False
    End Function

    ''' <summary>Whether the code is valid for the user name. Stand-in: never.</summary>
    Public Shared Function IsValidRegCode(ByVal userName As String, ByVal regCode As String) As Boolean
        Return False
    End Function

End Class
End Namespace
