' Stand-in for the serial of the Windows system volume (GetFileInformationByHandle), which is not there off Windows: it is 0.
Namespace DMThumbs
Public Module VolumeSerial
    ''' <summary>Volume serial of the system drive, as the licence re-check compares it: always 0 here.</summary>
    Public ReadOnly Property actFlagToUse As Integer
        Get
            Return 0
        End Get
    End Property
End Module
End Namespace
