Namespace DMThumbs
''' <summary>
''' The main window's tool strip: a File drop-down (Open, Load, copy, Close, Exit), a Tools
''' drop-down (map file names), a third button and the help button. Each item raises the event
''' that frmMain handles.
''' </summary>
Public Class GSToolStrip
    Inherits System.Windows.Forms.ToolStrip

    Public Enum ColorSchemes
        Standard
        Blue
        Green
    End Enum

    Public Event Btn1OpenClick As EventHandler
    Public Event Btn1CopyClick As EventHandler
    Public Event Btn1CloseClick As EventHandler
    Public Event Btn1ExitClick As EventHandler
    Public Event Btn2MapFilenamesClick As EventHandler
    Public Event BtnHelpClick As EventHandler

    Public Btn1 As New ToolStripDropDownButton("File")
    Public Btn1Open As New ToolStripMenuItem("Open")
    Public Btn1Load As New ToolStripMenuItem("Load")
    Public btn1sep As New ToolStripSeparator()
    Public btn1copy As New ToolStripMenuItem("Copy")
    Public Btn1Close As New ToolStripMenuItem("Close")
    Public Btn1Exit As New ToolStripMenuItem("Exit")
    Public Btn2 As New ToolStripDropDownButton("Tools")
    Public btn2Sep As New ToolStripSeparator()
    Public btn2Map As New ToolStripMenuItem("Map File Names")
    Public ourBtn3 As New ToolStripButton("Reports")
    Public ourBtnHelp As New ToolStripButton("Help")

    Private _scheme As ColorSchemes

    Public Sub New()
        MyBase.New()
        Btn1.DropDownItems.AddRange(New ToolStripItem() {Btn1Open, Btn1Load, btn1sep, btn1copy, Btn1Close, Btn1Exit})
        Btn2.DropDownItems.AddRange(New ToolStripItem() {btn2Sep, btn2Map})
        Items.AddRange(New ToolStripItem() {Btn1, Btn2, ourBtn3, ourBtnHelp})
        AddHandler Btn1Open.Click, AddressOf Btn1Open_Click
        AddHandler btn1copy.Click, AddressOf btn1copy_Click
        AddHandler Btn1Close.Click, AddressOf Btn1Close_Click
        AddHandler Btn1Exit.Click, AddressOf Btn1Exit_Click
        AddHandler btn2Map.Click, AddressOf btn2Map_Click
        AddHandler ourBtnHelp.Click, AddressOf ourBtnHelp_Click
    End Sub

    Private Sub Btn1Open_Click(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent Btn1OpenClick(Me, e)
    End Sub

    Private Sub btn1copy_Click(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent Btn1CopyClick(Me, e)
    End Sub

    Private Sub Btn1Close_Click(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent Btn1CloseClick(Me, e)
    End Sub

    Private Sub Btn1Exit_Click(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent Btn1ExitClick(Me, e)
    End Sub

    Private Sub btn2Map_Click(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent Btn2MapFilenamesClick(Me, e)
    End Sub

    Private Sub ourBtnHelp_Click(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent BtnHelpClick(Me, e)
    End Sub

    Public Property ColorScheme As ColorSchemes
        Get
            Return _scheme
        End Get
        Set(ByVal value As ColorSchemes)
            _scheme = value
            Select Case value
                Case ColorSchemes.Blue : BackColor = Color.FromArgb(229, 240, 255)
                Case ColorSchemes.Green : BackColor = Color.FromArgb(229, 255, 240)
                Case Else : BackColor = SystemColors.Control
            End Select
        End Set
    End Property

    Public Property Btn1Enabled As Boolean
        Get
            Return Btn1.Enabled
        End Get
        Set(ByVal value As Boolean)
            Btn1.Enabled = value
        End Set
    End Property

    Public Property Btn1OpenEnabled As Boolean
        Get
            Return Btn1Open.Enabled
        End Get
        Set(ByVal value As Boolean)
            Btn1Open.Enabled = value
        End Set
    End Property

    Public Property Btn1LoadEnabled As Boolean
        Get
            Return Btn1Load.Enabled
        End Get
        Set(ByVal value As Boolean)
            Btn1Load.Enabled = value
        End Set
    End Property

    Public Property Btn1CloseEnabled As Boolean
        Get
            Return Btn1Close.Enabled
        End Get
        Set(ByVal value As Boolean)
            Btn1Close.Enabled = value
        End Set
    End Property

    Public Property Btn1ExitEnabled As Boolean
        Get
            Return Btn1Exit.Enabled
        End Get
        Set(ByVal value As Boolean)
            Btn1Exit.Enabled = value
        End Set
    End Property

    Public Property Btn2Enabled As Boolean
        Get
            Return Btn2.Enabled
        End Get
        Set(ByVal value As Boolean)
            Btn2.Enabled = value
        End Set
    End Property
End Class
End Namespace
