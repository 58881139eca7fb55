' Runs startup work on the form's first activation and cleans up when the form closes. When the
' form closes with g_bUpdate set, the user is asked a yes/no/cancel question, by message box or
' task dialog depending on g_bUseTaskDialogs. Cancel stops the close, and Yes runs the update
' report handler first. Settings are then stored and numbered temp files are deleted.
Namespace DMThumbs
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents FileNameCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FilePathCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FileSizeCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FileDateCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DimensionsCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FullPathCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Private WithEvents dynTimer As System.Timers.Timer
    Private WithEvents dynTimer2 As System.Timers.Timer

    ''' <summary>
    ''' Write-only; it just copies the value into the shared g_LicState.
    ''' </summary>
    Friend WriteOnly Property LicState() As Boolean
        Set(ByVal value As Boolean)
            g_LicState = value
        End Set
    End Property


    ''' <summary>
    ''' Both Activated and Shown route here, but the g_bStartup check lets tbStart run only for the
    ''' first event.
    ''' </summary>
    Private Sub Form1_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated, Me.Shown
        If g_bStartup Then
            ' The flag is cleared before tbStart, so any activation raised during startup does not
            ' repeat it.
            g_bStartup = False
            stFromStart = True
            tbStart()
        End If
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim cNum As Integer
        Dim strFinalFileName As String
        Dim strFileNameNum As String
        If g_bUpdate Then
            Dim strMsg As String = DecodeMessage("=T[bPJ`Pg[]ckdSiYYqXe^h_iblss!vr$ynl(l$""#r!(!/2+y& z1##;3'337:P") & vbNewLine & vbNewLine & DecodeMessage("l=JI@GNK>I?SMIVO>TD[UJHQ`HLNX\PgPZ^cZ`Z3")
            If Not g_bUseTaskDialogs Then
                Dim objRetVal As MsgBoxResult = MsgBox(strMsg, vbYesNoCancel Or vbQuestion, "RENRITIA Thumbs")
                If objRetVal = MsgBoxResult.Cancel Then
                    ' Exit Sub also skips StoreSettings and the temp-file cleanup, and the form
                    ' stays open.
                    e.Cancel = True
                    Exit Sub
                End If
                If objRetVal = MsgBoxResult.Yes Then
                    Call btnUpdateReport_Click(sender, New System.EventArgs)
                End If
            Else
                ' Same outcome as the message box branch: No falls through to the cleanup without
                ' the report.
                Select Case ShowYesNoCancel(Me.Handle, "RENRITIA Thumbs", DecodeMessage(""), strMsg, TDButtons.YesNoCancel, TDIcon.Question)
                    Case TDResult.Cancel
                        e.Cancel = True
                        Exit Sub
                    Case TDResult.Yes
                        Call btnUpdateReport_Click(sender, New System.EventArgs)
                End Select
            End If
        End If
        ' Kill Temp files from creation of this thumbnail sheet
        Call StoreSettings()
        ' Names are built as Temp\gstpr, then a number, then a decoded suffix, for example gstpr7
        ' plus that suffix.
        Dim sTempName As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\" & "gstpr"
        For cNum = 1 To 200
            ' The integer converts implicitly to its decimal text.
            strFileNameNum = cNum
            strFinalFileName = sTempName & strFileNameNum & DecodeMessage("2ysw")
            If My.Computer.FileSystem.FileExists(strFinalFileName) Then
                ' Delete failures are swallowed so one locked file doesn't stop the loop or the
                ' close.
                Try
                    My.Application.DoEvents()
                    My.Computer.FileSystem.DeleteFile(strFinalFileName)
                Catch
                End Try
            End If
        Next
    End Sub

End Class
End Namespace
