Namespace DMThumbs
''' <summary>
''' Modal help popup: one word-wrapped label filling a small borderless window. Callers set
''' TextLabel.Text, Left, Top and Height, then ShowDialog; a click, Esc or leaving the window
''' closes it.
''' </summary>
Public Class frmToolTip
    Inherits System.Windows.Forms.Form

    Friend WithEvents TextLabel As Label

    Public Sub New()
        MyBase.New()
        TextLabel = New Label()
        TextLabel.AutoSize = False
        TextLabel.Dock = DockStyle.Fill
        TextLabel.BorderStyle = BorderStyle.FixedSingle
        TextLabel.Padding = New Padding(6)
        TextLabel.BackColor = SystemColors.Info
        TextLabel.ForeColor = SystemColors.InfoText
        Controls.Add(TextLabel)
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        MinimizeBox = False
        MaximizeBox = False
        KeyPreview = True
        Width = 300
    End Sub

    Private Sub TextLabel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TextLabel.Click
        Close()
    End Sub

    Private Sub frmToolTip_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Click
        Close()
    End Sub

    Private Sub frmToolTip_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Close()
    End Sub

    Private Sub frmToolTip_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Deactivate
        Close()
    End Sub
End Class

''' <summary>Help popup of the cache thumbnail list.</summary>
Public Class frmThumbStatus
    Inherits frmToolTip
End Class

''' <summary>Help popup of the picture panel.</summary>
Public Class frmHelp
    Inherits frmToolTip
End Class
End Namespace
