Namespace DMThumbs
''' <summary>
''' The progress bar of the main window and the progress dialogs, with the colour schemes the
''' window picks.
''' </summary>
Public Class CustomProgressBar
    Inherits System.Windows.Forms.ProgressBar

    Public Enum ColorSchemes
        Standard
        Blue
        Green
    End Enum

    Private _scheme As ColorSchemes

    Public Property ColorScheme As ColorSchemes
        Get
            Return _scheme
        End Get
        Set(ByVal value As ColorSchemes)
            _scheme = value
            Select Case value
                Case ColorSchemes.Blue : ForeColor = Color.FromArgb(51, 153, 255)
                Case ColorSchemes.Green : ForeColor = Color.FromArgb(51, 204, 102)
                Case Else : ForeColor = SystemColors.Highlight
            End Select
        End Set
    End Property

    Public Property GSBackcolor As Color
        Get
            Return BackColor
        End Get
        Set(ByVal value As Color)
            BackColor = value
        End Set
    End Property
End Class

Public Class GSProgressBar
    Inherits CustomProgressBar
End Class
End Namespace
