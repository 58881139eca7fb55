Namespace DMThumbs
''' <summary>
''' Progress dialog of the long jobs: a message, a progress bar and a Cancel button. When
''' GeneralUse is set, Cancel sets CancelledOp, which the worker polls.
''' </summary>
Public Class frmProgress
    Inherits System.Windows.Forms.Form

    Public GeneralUse As Boolean
    Public CancelledOp As Boolean

    Friend WithEvents printLabel As Label
    Friend WithEvents gspb As GSProgressBar
    Friend WithEvents btnCancel As Button

    Public Sub New()
        MyBase.New()
        printLabel = New Label()
        printLabel.AutoSize = False
        printLabel.SetBounds(12, 12, 360, 36)
        gspb = New GSProgressBar()
        gspb.SetBounds(12, 54, 360, 20)
        btnCancel = New Button()
        btnCancel.SetBounds(297, 84, 75, 25)
        btnCancel.Text = "Cancel"
        Controls.AddRange(New Control() {printLabel, gspb, btnCancel})
        ClientSize = New Size(384, 121)
        FormBorderStyle = FormBorderStyle.FixedDialog
        ControlBox = False
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        If GeneralUse Then CancelledOp = True
    End Sub
End Class

''' <summary>The progress dialog of the import and file-name mapping jobs.</summary>
Public Class ProgressDialog
    Inherits frmProgress
End Class
End Namespace
