Namespace DMThumbs
Public Enum StructureType
    Standard
End Enum

Public Class TempRecord
End Class

Public Class ThumbRecord
End Class

Public Class ReportRecord
End Class

<Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
Public Structure GUID_TYPE
    Public Data1 As Integer
    Public Data2 As Short
    Public Data3 As Short
    <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=8)> Public Data4() As Byte
End Structure

<Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
Public Structure BY_HANDLE_FILE_INFORMATION
    Public dwFileAttributes As Integer
    Public ftCreationTime As Runtime.InteropServices.ComTypes.FILETIME
    Public ftLastAccessTime As Runtime.InteropServices.ComTypes.FILETIME
    Public ftLastWriteTime As Runtime.InteropServices.ComTypes.FILETIME
    Public dwVolumeSerialNumber As Integer
    Public nFileSizeHigh As Integer
    Public nFileSizeLow As Integer
    Public nNumberOfLinks As Integer
    Public nFileIndexHigh As Integer
    Public nFileIndexLow As Integer
End Structure
End Namespace
