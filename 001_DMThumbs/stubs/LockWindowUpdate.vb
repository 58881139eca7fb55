' Stand-in for user32's LockWindowUpdate, which is not there off Windows: it locks nothing.
Namespace DMThumbs
Public Module User32
    ''' <summary>Same signature as the user32 function; does nothing and reports success.</summary>
    Public Function LockWindowUpdate(ByVal hWndLock As Integer) As Integer
        Return 1
    End Function
End Module
End Namespace
