' Stand-in for the ESE reader of the Windows Search database (windows.edb), which cannot be read here.
' It reads the same lookups (entry hash -> file name) from a plain text file: one per line, "<hash>" TAB "<file name>",
' the hash written as the open file's keys are (hex, as the entry list shows it); keys match without regard to case.
Namespace DMThumbs
Public Class SearchIndexReader

    ''' <summary>What a key becomes when the file holds no entry for it.</summary>
    Private Const NoEntry As String = "\\NOENTRY"

    Private _map As Dictionary(Of String, String)

    ''' <summary>Opens the lookup file and reads its lookups.</summary>
    Public Sub Open(ByVal path As String)
        _map = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each line As String In System.IO.File.ReadAllLines(path)
            Dim tab As Integer = line.IndexOf(ControlChars.Tab)
            If tab > 0 Then
                Dim key As String = line.Substring(0, tab).Trim()
                Dim name As String = line.Substring(tab + 1).Trim()
                If key <> "" And name <> "" Then _map(key) = name
            End If
        Next
    End Sub

    ''' <summary>Replaces each key by its file name, or by "\\NOENTRY" when there is none; stops when the dialog is cancelled.</summary>
    Public Sub GetData(ByRef keys() As String, ByVal dlg As ProgressDialog)
        Lookup(keys, dlg)
    End Sub

    ''' <summary>
    ''' Second pass for the keys the first left unmapped (the database's free space). A text file has
    ''' no free space, so this reads the same lookups again.
    ''' </summary>
    Public Sub GetDataFromFreeSpace(ByRef keys() As String, ByVal dlg As ProgressDialog)
        Lookup(keys, dlg)
    End Sub

    ''' <summary>Closes the lookup file.</summary>
    Public Sub Close()
        _map = Nothing
    End Sub

    Private Sub Lookup(ByVal keys() As String, ByVal dlg As ProgressDialog)
        If keys Is Nothing OrElse keys.Length = 0 Then Exit Sub
        dlg.gspb.Minimum = 0
        dlg.gspb.Maximum = keys.Length - 1
        For i As Integer = 0 To keys.Length - 1
            Application.DoEvents()
            If dlg.CancelledOp Then Exit Sub
            dlg.gspb.Value = i
            If keys(i) IsNot Nothing Then
                Dim name As String = Nothing
                If _map IsNot Nothing AndAlso _map.TryGetValue(keys(i).Trim(), name) Then
                    keys(i) = name
                Else
                    keys(i) = NoEntry
                End If
            End If
        Next
    End Sub

End Class
End Namespace
