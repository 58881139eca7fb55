' Event handlers and helpers of the main form: rotating the preview, saving the selected thumbnail
' to disk, paging through thumbnail lists, keeping the details list and thumbnail view in step,
' showing help popups and context menus, and loading a saved report into the report panel. The two
' save paths differ in what they write: one writes the cached bytes in CurrentImageData unchanged,
' the other re-encodes the displayed picThumb.Image through ImageToBmpStream. Loading a report
' runs in a fixed order: prompt to save pending edits, open the ReportStore, find the report, copy
' its fields into the controls, fill the grid, then close the store. Flags such as
' IsLoadingReport, SyncingThumbSelection and SelectingDetailsRow are raised around work that fires
' further selection events, so handlers can tell a user action from one the code started.
Option Strict Off
Option Explicit On
Imports System.IO

Namespace DMThumbs
Partial Public Class frmMain
	Inherits System.Windows.Forms.Form

#Region " Windows Forms Designer generated code "

#End Region

	''' <summary>
	''' Set False when the details selection is cleared and the viewer is reset.
	''' </summary>
	Private ImageLoaded As Boolean
	''' <summary>
	''' True only while the details handler selects a thumbnail item itself, so the thumbnail side
	''' can tell that change from a user click.
	''' </summary>
	Private SyncingThumbSelection As Boolean
	''' <summary>
	''' True for the whole of lvwReports_SelectedIndexChanged, including while it shows prompts and
	''' fills the grid.
	''' </summary>
	Private IsLoadingReport As Boolean
	''' <summary>
	''' Set when opening or searching the report store fails; the next successful open sees it,
	''' clears it and calls ResetReportFields.
	''' </summary>
	Private ReportStoreFailed As Boolean
	''' <summary>
	''' List index of the report last loaded into the panel, or -1 after a failure or when nothing
	''' is selected.
	''' </summary>
	Private LastReportIndex As Integer
	''' <summary>
	''' Set True whenever the save-changes prompt is shown, whatever the user answers.
	''' </summary>
	Private ReportSavePrompted As Boolean
	''' <summary>
	''' Counts default names built for items with empty text; both save paths share it, so numbers
	''' keep rising across both kinds of save.
	''' </summary>
	Private UntitledCounter As Integer

	''' <summary>
	''' Rotates the preview 90 degrees clockwise; with no image loaded it only disables both rotate
	''' buttons.
	''' </summary>
	Private Sub btnRotateRight_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRotateRight.Click
		If picThumb.Image Is Nothing = True Then
			btnRotateLeft.Enabled = False
			btnRotateRight.Enabled = False
			Exit Sub
		End If
		
		' Without scrolling the picture just gets the rotated image; it is hidden while the image
		' is swapped and the zoom rebuilt, then shown again.
		If PreviewScrolls = False Then
			
			CurrentImage.RotateFlip(RotateFlipType.Rotate90FlipNone)
			picThumb.Visible = False
			picThumb.Image = CurrentImage
			
			If ZoomFactor <> 1 Then BuildZoomedBitmap()
			
			picThumb.Visible = True
		Else
			
			' Overflow is how far the image's bottom edge runs past the visible panel, less 18
			' pixels when the horizontal bar takes space. It must be measured before rotating,
			' while Height is still the old height. Example: height 800, Top -100, panel 500 with
			' bar shown gives 700 - 482 = 218.
			Dim overflow As Integer
			Dim previousLeft As Integer = picThumb.Left
			If hs1.Visible = True Then
				overflow = (picThumb.Image.Height + picThumb.Top) - (picPanel.Height - 18)
			Else
				overflow = (picThumb.Image.Height + picThumb.Top) - picPanel.Height
			End If
			
			CurrentImage.RotateFlip(RotateFlipType.Rotate90FlipNone)
			picThumb.Visible = False
			picThumb.Image = CurrentImage
			
			If ZoomFactor <> 1 Then BuildZoomedBitmap()
			
			' After a clockwise turn the hidden strip below the view lies on the left, so Left
			' becomes -overflow, and the part hidden to the left now lies above, so the old Left
			' becomes Top; the same region stays in view.
			picThumb.Left = 0 - overflow
			picThumb.Top = previousLeft
			
			' The scroll bars are recalculated because width and height have swapped.
			UpdateScrollBars()
			
			picThumb.Visible = True
		End If
	End Sub
	''' <summary>
	''' Menu items reuse the toolbar routines so both paths share the same checks.
	''' </summary>
	Private Sub mnuZoomIn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuZoomIn.Click
		ZoomInClick(sender, e)
	End Sub
	Private Sub mnuZoomOut_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuZoomOut.Click
		ZoomOutClick(sender, e)
	End Sub
	Private Sub mnuRotateLeft_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRotateLeft.Click
		RotateImageLeft(sender, e)
	End Sub
	Private Sub mnuRotateRight_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRotateRight.Click
		btnRotateRight_Click(sender, e)
	End Sub
	Private Sub mnuSaveThumb_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSaveThumb.Click
		
	End Sub
	''' <summary>
	''' Writes the raw cached bytes of the current thumbnail to a file of the user's choice. The
	''' suggested name is the selected item's text after its last backslash; empty text gets a
	''' numbered default name.
	''' </summary>
	Private Sub mnuFileSaveCached_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuFileSaveCached.Click
		Dim outFile As FileStream
		Dim slashPos As Integer
		Dim FileString As String
		
		If lvwCacheThumbs.SelectedItems(0).Text <> "" Then
			slashPos = lvwCacheThumbs.SelectedItems(0).Text.LastIndexOf("\")
			If slashPos >= 0 Then
				FileString = lvwCacheThumbs.SelectedItems(0).Text.Substring(slashPos + 1)
			Else
				FileString = lvwCacheThumbs.SelectedItems(0).Text
			End If
		Else
			UntitledCounter = UntitledCounter + 1
			FileString = DecodeText("Sru yyj$2+!.""+/#") & UntitledCounter
		End If
		
		Dim filter As String
		' The dialog filter is picked from the first two bytes of the data: FF D8 for JPEG, "BM"
		' for bitmap, 137 and "P" for PNG, 215 205 for a metafile, "GI" for GIF, and a general
		' filter for anything else.
		If CurrentImageData(0) = 255 And CurrentImageData(1) = 216 Then						'JPEG
			filter = "JPEG Files (*.jpg)|*.jpg|All files|*.*"
		ElseIf CurrentImageData(0) = 66 And CurrentImageData(1) = 77 Then						'BMP
			filter = DecodeText("^+71&6Bs2-?A?3JSV[5AEZ|]b<HL")
			' For bitmap data the name's extension is replaced by the DecodeText suffix unless it
			' already ends with it. Only a dot after position 0 counts, so "photo.jpg" becomes
			' "photo" plus the suffix, while "photo" or ".hidden" are left as they are.
			If FileString.EndsWith(DecodeText("equ")) = False Then
				If FileString.LastIndexOf(".") > 0 Then
					FileString = FileString.Substring(0, FileString.LastIndexOf("."))
					FileString = FileString & DecodeText("2gsw")
				End If
			End If
		ElseIf CurrentImageData(0) = 137 And CurrentImageData(1) = 80 Then					'PNG
			filter = DecodeText("g+%:d.#*)@ILQ982P|SX@?9")
		ElseIf CurrentImageData(0) = 215 And CurrentImageData(1) = 205 Then				'WMF
			filter = DecodeText("n*$:d.#*)@ILQ@71P|SXG>8")
		ElseIf CurrentImageData(0) = 71 And CurrentImageData(1) = 73 Then					'GIF
			filter = DecodeText("^&$:d.#*)@ILQ031P|SX7:8")
		Else
			filter = DecodeText("T%&6]&*$3<EHMJJ|MRO")
		End If
		
		With SFD1
			.Title = ""
			.FileName = FileString
			.Filter = filter
			' Modes 1 and 2 open in My Pictures or My Documents; mode 3 uses the last save folder,
			' falling back to My Pictures if it no longer exists; any other value leaves
			' InitialDirectory as it was.
			If SaveFolderMode = 1 Then										'my pics
				.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
			ElseIf SaveFolderMode = 2 Then									'my docs
				.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
			ElseIf SaveFolderMode = 3 Then									'specific folder
				If My.Computer.FileSystem.DirectoryExists(LastSaveFolder) = True Then
					.InitialDirectory = LastSaveFolder
				Else
					.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
				End If
			End If
			If .ShowDialog = Windows.Forms.DialogResult.OK Then
				' The chosen folder is remembered and shown, so mode 3 starts there next time.
				LastSaveFolder = System.IO.Path.GetDirectoryName(.FileName)
				txtLastSavePath.Text = LastSaveFolder
				FileString = .FileName
				Try
					' FileMode.Create overwrites an existing file of the same name.
					outFile = New FileStream(FileString, FileMode.Create)
					outFile.Write(CurrentImageData, 0, CurrentImageData.Length)
					outFile.Close()
				Catch
					If Not outFile Is Nothing Then outFile.Close()
					ShowError(DecodeText("z42@4KH3FO6DR=KLJNXQ@VJPJ_YUb\QOfRVZTy"), "RENRITIA Thumbs", Me.Handle, "")
				End Try
			End If
		End With
		
	End Sub
	''' <summary>
	''' Saves the image as currently displayed, re-encoded as a bitmap, so rotation applied in the
	''' viewer is kept. The base name always loses its extension and always gets the suffix:
	''' "IMG_01.jpg" becomes "IMG_01" plus the suffix, and empty text gives the DecodeText prefix,
	''' the counter and the suffix.
	''' </summary>
	Private Sub mnuFileSaveCurrent_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuFileSaveCurrent.Click
		Dim outFile As FileStream
		Dim slashPos As Integer
		Dim FileString As String
		
		If lvwCacheThumbs.SelectedItems(0).Text <> "" Then
			slashPos = lvwCacheThumbs.SelectedItems(0).Text.LastIndexOf("\")
			If slashPos >= 0 Then
				FileString = lvwCacheThumbs.SelectedItems(0).Text.Substring(slashPos + 1)
			Else
				FileString = lvwCacheThumbs.SelectedItems(0).Text
			End If
			
			If FileString.LastIndexOf(".") > 0 Then
				FileString = FileString.Substring(0, FileString.LastIndexOf("."))
			End If
		Else
			UntitledCounter = UntitledCounter + 1
			FileString = DecodeText("_t' qY#szyt") & UntitledCounter
		End If
		FileString = FileString & DecodeText("2gsw")
		Dim filter As String = DecodeText("^+71&6Bs2-?A?3JSV[5AEZ|]b<HL")
		
		With SFD1
			.Title = DecodeText("p$:*Ae=;<0:AI%96INC;Q E:A@WyQ")
			.FileName = FileString
			.Filter = filter
			If SaveFolderMode = 1 Then										'my pics
				.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
			ElseIf SaveFolderMode = 2 Then									'my docs
				.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
			ElseIf SaveFolderMode = 3 Then									'specific folder
				If My.Computer.FileSystem.DirectoryExists(LastSaveFolder) = True Then
					.InitialDirectory = LastSaveFolder
				Else
					.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyPictures
				End If
			End If
			If .ShowDialog = Windows.Forms.DialogResult.OK Then
				LastSaveFolder = System.IO.Path.GetDirectoryName(.FileName)
				txtLastSavePath.Text = LastSaveFolder
				FileString = .FileName
				Try
					' When no stream comes back, an error is shown and no file is created.
					Dim imageStream As MemoryStream = ImageToBmpStream(picThumb.Image)
					If imageStream Is Nothing = False Then
						outFile = New FileStream(FileString, FileMode.Create)
						' VB array bounds give the top index, so Length - 1 gives exactly Length
						' bytes.
						Dim buffer(imageStream.Length - 1) As Byte
						' The stream is rewound so the read starts at the first byte, wherever the
						' stream was left.
						imageStream.Seek(0, SeekOrigin.Begin)
						imageStream.Read(buffer, 0, imageStream.Length)
						outFile.Seek(0, SeekOrigin.Begin)
						outFile.Write(buffer, 0, imageStream.Length)
						imageStream.Close()
						outFile.Close()
						imageStream.Dispose()
					Else
						ShowError(DecodeText("z42@4KH3FO6DR=KLJNXQ@VJPJ_YUb\QOfRVZTy"), "RENRITIA Thumbs", Me.Handle, "")
					End If
				Catch
					If Not outFile Is Nothing Then outFile.Close()
					ShowError(DecodeText("z42@4KH3FO6DR=KLJNXQ@VJPJ_YUb\QOfRVZTy"), "RENRITIA Thumbs", Me.Handle, "")
				End Try
			End If
		End With
	End Sub
	''' <summary>
	''' The toolbar save button always takes the re-encoding path.
	''' </summary>
	Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
		mnuFileSaveCurrent_Click(sender, e)
	End Sub
	
	''' <summary>
	''' Pages are numbered from 1. The last page depends on what is open: IndexPageCount for a cache
	''' index, SizeCachePageCount for other cache files, ThumbsDbPageCount otherwise. On the last
	''' page the button is disabled instead.
	''' </summary>
	Private Sub btnNextPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNextPage.Click
		If IsThumbCacheFile = True Then
			If FileKind = OpenFileKind.CacheIndex Then
				If CurrentPage < IndexPageCount Then
					ShowPage(CurrentPage + 1)
				Else
					btnNextPage.Enabled = False
				End If
			Else
				If CurrentPage < SizeCachePageCount Then
					ShowPage(CurrentPage + 1)
				Else
					btnNextPage.Enabled = False
				End If
			End If
		Else
			If CurrentPage < ThumbsDbPageCount Then
				ShowPage(CurrentPage + 1)
			Else
				btnNextPage.Enabled = False
			End If
		End If
	End Sub
	''' <summary>
	''' At page 1 the button is disabled instead of moving back.
	''' </summary>
	Private Sub btnPreviousPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPreviousPage.Click
		If CurrentPage > 1 Then
			ShowPage(CurrentPage - 1)
		Else
			btnPreviousPage.Enabled = False
		End If
	End Sub

	''' <summary>
	''' Acts only while the list shows the Help cursor. When wm is False, ye is appended and the
	''' full 200-pixel height is used; otherwise the popup is 30 pixels shorter.
	''' </summary>
	Private Sub lvwCacheDetails_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvwCacheDetails.MouseDown
		Dim heightAdjust As Integer
		
		If lvwCacheDetails.Cursor Is Cursors.Help Then
			heightAdjust = 0
			With frmToolTip
				.TextLabel.Text = DecodeText("{47yxqsJ303:!3>=EPT@L2;34\>[QCRA;O;3<?>>;`") & vbCrLf & vbCrLf & DecodeText("G\^ir\Zn\wj_x jpfpzjl(""rp,qo(u1s&x5/%*#:/'=(2980-<E4:HB75L547=;R9G>VBFJDNBOHWn") & vbCrLf & vbCrLf & DecodeText("") & vbCrLf & vbCrLf & DecodeText("Uhpji qwq+m .x)v$3""(6$""0$;8+/0@9,4.-?GA64K4AEF:IGGG>DJDYHMBIH_NTb\QOf`Uc\R_S\`pZ`kif\ux`dlpy1")
	
				If wm = False Then
					.TextLabel.Text = .TextLabel.Text & vbCrLf & vbCrLf & ye
				Else
					heightAdjust = -30
				End If
				' The click point, relative to the list, is offset by the list, tab control and
				' form positions to place the popup.
				.Left = e.X + lvwCacheDetails.Left + Me.Left + TabC.Left
				.Top = e.Y + lvwCacheDetails.Top + Me.Top + TabC.Top
				.Height = 200 + heightAdjust
				
				PlaceToolTipPopup()
				
				' Shown modally, so the handler waits until the popup closes.
				.ShowDialog()
				
			End With
		End If
	End Sub
	''' <summary>
	''' Maps a row of the full details list to a page and a position on that page. With 100 items
	''' per page, row 250 gives Int(2.5) + 1 = page 3, page start 200 and local index 50.
	''' </summary>
	Private Sub lvwCacheDetails_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwCacheDetails.SelectedIndexChanged
		Dim index As Integer
		Dim page As Integer
		Dim pageStart As Integer
		
		If lvwCacheDetails.SelectedItems.Count > 0 Then
			index = lvwCacheDetails.SelectedIndices(0)
			'get page
			page = CInt(Int(index / ItemsPerPage)) + 1
			SelectedItemIndex = index
			' On another page, ShowPage is called; on the current page, the matching thumbnail
			' item is selected directly.
			If CurrentPage <> page Then
				ShowPage(page)
			Else
				'get index
				pageStart = (page - 1) * ItemsPerPage
				index = SelectedItemIndex - pageStart
				If index < ItemsPerPage Then
					If SelectingDetailsRow = False Then									'prevents going into an inf loop from lvwcache
						If lvwCacheThumbs.Items(index).Selected = False Then
							SyncingThumbSelection = True									'prevent event from unselecting this listview
							lvwCacheThumbs.Items(index).Selected = True
							lvwCacheThumbs.Select()
							SyncingThumbSelection = False
						End If
					End If
				End If
			End If
			' When the change came from the thumbnail side the row is scrolled into view;
			' otherwise the details list takes focus.
			If SelectingDetailsRow = True Then
				lvwCacheDetails.Items(SelectedItemIndex).EnsureVisible()
			Else
				lvwCacheDetails.Select()
			End If
			
		Else
			' Clearing the selection by hand resets the viewer, starts Timer1 and deselects
			' thumbnails; nothing happens when the thumbnail side cleared it.
			If SelectingDetailsRow = False Then
				ImageLoaded = False
				Timer1.Enabled = True
				ResetViewer()
				DeselectThumbnails()
			End If
		End If
	End Sub
	''' <summary>
	''' Clears state, then disables the close button and refreshes the report buttons.
	''' </summary>
	Private Sub CloseFile() Handles TS1.Btn1CloseClick
		ClearState()
		TS1.Btn1Close.Enabled = False
		UpdateReportButtons()
	End Sub
	Private Sub ExitApplication() Handles TS1.Btn1ExitClick
		ClearState()
		Me.Close()
	End Sub
	
	''' <summary>
	''' Builds the result by putting each character in front of what is built so far: "abc" gives
	''' "a", "ba", then "cba". An empty string returns "".
	''' </summary>
	Friend Function ReverseString(ByVal source As String) As String
		Dim result As String = ""
		
		If source.Length > 0 Then
			Dim i As Integer
			For i = 0 To source.Length - 1
				result = source.Substring(i, 1) & result
			Next
		End If
		
		Return result
	End Function
	''' <summary>
	''' True sets the menu up for the reports list, showing only the delete item, enabled only when
	''' a report is selected. False sets it up for the grid, adding comment items whose state
	''' depends on the selected row's tenth cell (index 9).
	''' </summary>
	Private Sub PrepareReportsPopup(ByVal forReports As Boolean)
		Dim reportText As String = DecodeText("")
		Dim entryText As String
		entryText = DecodeText("")
		
		If forReports = True Then
			mnuDeleteReport.Text = reportText
			mnuDeleteComment.Enabled = False
			mnuDeleteComment.Visible = False
			mnuAddComment.Enabled = False
			mnuAddComment.Visible = False
			mnuSep.Visible = False
			If lvwReports.Items.Count = 0 Then
				mnuDeleteReport.Enabled = False
			Else
				If lvwReports.SelectedItems.Count = 0 Then
					mnuDeleteReport.Enabled = False
				Else
					mnuDeleteReport.Enabled = True
				End If
			End If
		Else
			mnuDeleteReport.Text = entryText
			mnuDeleteComment.Visible = True
			mnuAddComment.Visible = True
			mnuAddComment.Text = DecodeText("dqrzueY!ep!az")
			mnuSep.Visible = True
			
			If dgv1.Rows.Count = 0 Then
				mnuDeleteReport.Enabled = False
				mnuDeleteComment.Enabled = False
				mnuAddComment.Enabled = False
			Else
				If dgv1.SelectedRows.Count = 0 Then
					mnuDeleteReport.Enabled = False
					mnuDeleteComment.Enabled = False
					mnuAddComment.Enabled = False
				Else
					mnuDeleteReport.Enabled = True
					' An empty comment cell allows adding but not deleting; a filled one gets a
					' different add caption and allows both.
					If CStr(dgv1.SelectedRows(0).Cells(9).Value) = "" Then
						mnuDeleteComment.Enabled = False
						mnuAddComment.Enabled = True
					Else
						mnuAddComment.Text = DecodeText("")
						mnuAddComment.Enabled = True
						mnuDeleteComment.Enabled = True
					End If
				End If
			End If
		End If
	End Sub
	''' <summary>
	''' Same help popup scheme as the details list, with a base height of 240 pixels.
	''' </summary>
	Private Sub lvwReports_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvwReports.MouseDown
		Dim heightAdjust As Integer
		
		If lvwReports.Cursor Is Cursors.Help Then
			heightAdjust = 0
			With frmToolTip
				.TextLabel.Text = DecodeText("7YUYMMe=Q]]addmW]hfcYrmv]xjhsu""rj%gst)!p!!%((10'.5#x3#:#3'$8**P") & vbCrLf & vbCrLf & DecodeText("s/6=&%3A*:.+?1H/JB6BBFIQ=GKU<JVYBADJH_\NLVdS_gVaj\`SWYYqgjhpd`bbzticw$f&ymyy""%-r#u)2&(.6x)0$!%;>)=/:<D0:>HB71EM658><a") & vbCrLf & vbCrLf & DecodeText(",LBE\C^VJVVZ]eSM`iQUV`nWg[Xl^^vulszaef#xm tjwktx%.($1+ y5-!--14<$<?7/.0=E.861:9?9NH=;RAF;BAXMM[UJH_9N\UKXLUYaj4Zec`VorYg^v_emnsjpj$,Gkl)#z,_s$$(+:B") & vbCrLf & vbCrLf & DecodeText("qsykGbIp?CM)=HJ8S<;>DBQZTIG^XM[TJWKTXhOSTVVnhdqk`^umammqt!ylpq&im)#sm&.'y0w30""$z%9(3<%867+5<5CF?2:43E77O>DRLA?V,OCUIFY^;NTKW`s")
		
				If wm = False Then
					.TextLabel.Text = .TextLabel.Text & vbCrLf & vbCrLf & ye
				Else
					heightAdjust = -30
				End If
				.Left = Me.Left + TabC.Left + lvwReports.Left + e.X
				.Top = Me.Top + TabC.Top + lvwReports.Top + e.Y
				.Height = 240 + heightAdjust
				
				PlaceToolTipPopup()
				
				.ShowDialog()
				
			End With
		End If
	End Sub
	''' <summary>
	''' In either mouse-button setting, releasing the right button prepares the menu for the reports
	''' list and opens it at the click point.
	''' </summary>
	Private Sub lvwReports_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvwReports.MouseUp
		If My.Computer.Mouse.ButtonsSwapped = False Then
			If e.Button = MouseButtons.Right Then
				PrepareReportsPopup(True)
				reportsPopup.Show(lvwReports, e.Location)
			End If
		Else
			If e.Button = MouseButtons.Right Then
				PrepareReportsPopup(True)
				reportsPopup.Show(lvwReports, e.Location)
			End If
		End If
	End Sub
	''' <summary>
	''' Loads the selected report into the panel, or resets the panel when the selection is cleared.
	''' </summary>
	Private Sub lvwReports_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwReports.SelectedIndexChanged
		Dim loadFailed As Boolean
		Dim success As Boolean
		Dim reports As ReportStore
		Dim message As String
		
		reports = New ReportStore
		' Window redraw is locked until LockWindowUpdate(0), which every exit path calls.
		LockWindowUpdate(lvwReports.Handle.ToInt32)
		IsLoadingReport = True												'stop multiple calls whilst processing this subroutine
		
		If lvwReports.SelectedItems.Count > 0 Then				'====================== REPORT SELECTED
			
			' Pending edits are offered for saving before another report replaces them;
			' UseCustomDialogs chooses between a message box and a task dialog.
			If ReportChanged = True Then
				ReportSavePrompted = True
				message = DecodeText("=T[bPJ`Pg[]ckdSiYYqXe^h_iblss!vr$ynl(l$""#r!(!/2+y& z1##;3'337:P") & vbCrLf & vbCrLf & DecodeText("")
				If UseCustomDialogs = False Then
					If MsgBox(message, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "RENRITIA Thumbs") = MsgBoxResult.Yes Then
						SaveReportChanges(sender, New System.EventArgs())
					End If
				Else															'modern form
					If ShowTaskDialog(Handle, "RENRITIA Thumbs", "", message, DialogButtons.YesNo, DialogIcon.Question) = DialogOutcome.Yes Then
						SaveReportChanges(sender, New System.EventArgs())
					End If
				End If
			End If
			
			' The store key comes back reversed and is reversed again before OpenStore is called.
			message = GetReversedStoreKey()
			message = ReverseString(message)
			
			success = reports.OpenStore(message)
			' If the store fails to open, the fields and lists are cleared, the failure is flagged
			' and the handler leaves.
			If success = False Then
				ReportStoreFailed = True
				ClearReportFields()
				UpdateReportButtons()
				IsLoadingReport = False
				LockWindowUpdate(0)
				LastReportIndex = -1
				Me.Cursor = Cursors.Default
				Exit Sub
			End If
			' After an earlier failure, a successful open resets the fields, since
			' ClearReportFields left them read-only.
			If ReportStoreFailed = True Then
				ReportStoreFailed = False
				ResetReportFields()
			End If
			
			' Each list item's Tag holds the report's id.
			Dim reportId As Integer = lvwReports.SelectedItems(0).Tag
			
			ReportStoreBusy = True
			Me.Cursor = Cursors.WaitCursor
			
			success = reports.FindReport("", reportId, True, ActiveReport)
			
			Me.Cursor = Cursors.Default
			ReportStoreBusy = False
			
			' Only a store error ends the load. A false result with NoError still goes on and
			' fills the fields from ActiveReport.
			If success = False Then
				If reports.InternalError <> ReportStore.StoreStatus.NoError Then
					ReportStoreFailed = True
					ClearReportFields()
					reports.CloseStore()
					UpdateReportButtons()
					IsLoadingReport = False
					LockWindowUpdate(0)
					LastReportIndex = -1
					Me.Cursor = Cursors.Default
					Exit Sub
				End If
			End If
			
			' Nothing on a date means its default value, so a report without a date leaves the
			' picker unchanged.
			If ActiveReport.ReportDate <> Nothing Then
				DTPicker1.Text = ActiveReport.ReportDate.ToShortDateString
			End If
			txtSubject.Text = ActiveReport.Subject
			txtPreparedBy.Text = ActiveReport.PreparedBy
			
			txtRef1.Text = ActiveReport.Reference1							'report header
			txtRef2.Text = ActiveReport.Reference2							'report header
			
			' The caption comes from the report, then the PrefRef1 preference, then a default
			' text.
			If ActiveReport.Reference1Caption <> "" Then
				lblRepRef1.Text = ActiveReport.Reference1Caption
			Else
				If PrefRef1 <> "" Then
					lblRepRef1.Text = PrefRef1
				Else
					lblRepRef1.Text = DecodeText("")
				End If
			End If
			' Right-aligns the caption with the right edge of lblRepPreparedBy: left 10 and width
			' 80 give an edge of 90, so a 50-wide label gets Left 40.
			lblRepRef1.Left = (lblRepPreparedBy.Left + lblRepPreparedBy.Width) - lblRepRef1.Width
			
			If ActiveReport.Reference2Caption <> "" Then
				lblRepRef2.Text = ActiveReport.Reference2Caption
			Else
				If PrefRef2 <> "" Then
					lblRepRef2.Text = PrefRef2
				Else
					lblRepRef2.Text = DecodeText("")
				End If
			End If
			lblRepRef2.Left = (lblRepPreparedBy.Left + lblRepPreparedBy.Width) - lblRepRef2.Width
			txtFilename.Text = ActiveReport.SourceFileName
			' Each source kind gets the same prefix and its own suffix; an unknown kind leaves the
			' box empty.
			If ActiveReport.SourceKind = ReportStore.SourceFileKind.CacheIndex Then						  '1	  cache index
				txtFileType.Text = DecodeText("^s&zprqtzx") & "_idx.db"
			ElseIf ActiveReport.SourceKind = ReportStore.SourceFileKind.Thumbs32 Then			'2		  thumbs32
				txtFileType.Text = DecodeText("^s&zprqtzx") & "_32.db"
			ElseIf ActiveReport.SourceKind = ReportStore.SourceFileKind.Thumbs96 Then			'3		  thumbs96
				txtFileType.Text = DecodeText("^s&zprqtzx") & "_96.db"
			ElseIf ActiveReport.SourceKind = ReportStore.SourceFileKind.Thumbs256 Then			'4		  thumbs256
				txtFileType.Text = DecodeText("^s&zprqtzx") & "_256.db"
			ElseIf ActiveReport.SourceKind = ReportStore.SourceFileKind.Thumbs1024 Then			'5		  thumbs1024
				txtFileType.Text = DecodeText("^s&zprqtzx") & "_1024.db"
			ElseIf ActiveReport.SourceKind = ReportStore.SourceFileKind.ThumbsDb Then			'6		  cache list
				txtFileType.Text = DecodeText("5Ls 1238&+6""U&8<@")
			Else
				txtFileType.Text = ""
			End If
			
			' A count of zero or less is shown blank.
			If ActiveReport.ThumbCount > 0 Then								'7	  count
				txtThumbCount.Text = ActiveReport.ThumbCount
			Else
				txtThumbCount.Text = ""
			End If
			
			If ActiveReport.SourceCreated <> Nothing Then						'8
				txtCreationDate.Text = ActiveReport.SourceCreated.ToShortDateString & " " & ActiveReport.SourceCreated.ToShortTimeString
			Else
				txtCreationDate.Text = ""
			End If
			
			txtHash.Text = ActiveReport.SourceHash						  '9		  hash
			txtComments.Text = ActiveReport.Comments						'10		comments
			
			' The grid is filled for ActiveReport.Id; if loading fails an error is shown, but the
			' report header stays loaded.
			reports.FillReportGrid(ActiveReport.Id, loadFailed, dgv1)
			If loadFailed = True Then
				message = DecodeText("1NMF]RJ`ZOMd^SaZPbkU[Woceksei\`xnqoqgup#&mw *$tv&/'v''+.D") & vbCrLf & vbCrLf & DecodeText("s-+B<1?8.H48<6ENA6OR:>UHEPQHNHk")
				ShowError(message, "RENRITIA Thumbs", Me.Handle, "")
			End If
			
			' The store is closed before the buttons are refreshed, and the list index is
			' remembered as the loaded report.
			reports.CloseStore()
			UpdateReportButtons()
			
			LastReportIndex = lvwReports.SelectedItems(0).Index
			
		Else			'======================================================= NO REPORT SELECTED
			
			' Clearing the selection offers the same save prompt, then resets the fields.
			If ReportChanged = True Then
				ReportSavePrompted = True
				message = DecodeText("=T[bPJ`Pg[]ckdSiYYqXe^h_iblss!vr$ynl(l$""#r!(!/2+y& z1##;3'337:P") & vbCrLf & vbCrLf & DecodeText("")
				If UseCustomDialogs = False Then
					If MsgBox(message, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "RENRITIA Thumbs") = MsgBoxResult.Yes Then
						SaveReportChanges(sender, New System.EventArgs())
					End If
				Else							'modern form
					If ShowTaskDialog(Handle, "RENRITIA Thumbs", "", message, DialogButtons.YesNo, DialogIcon.Question) = DialogOutcome.Yes Then
						SaveReportChanges(sender, New System.EventArgs())
					End If
				End If
			End If
			
			ResetReportFields()
			UpdateReportButtons()
			LastReportIndex = -1
			
		End If
		
		' Both branches end with grid rows deselected, the loading flag cleared and redraw
		' unlocked.
		DeselectGridRows()
		IsLoadingReport = False
		LockWindowUpdate(0)
		
	End Sub
	''' <summary>
	''' Empties the report panel and blocks editing: the date shows today and is disabled, the
	''' report list and grid are emptied, and the editable text boxes become read-only.
	''' </summary>
	Private Sub ClearReportFields()
		DTPicker1.Text = Now.ToShortDateString
		DTPicker1.Enabled = False
		lvwReports.Items.Clear()
		dgv1.Rows.Clear()
		txtSubject.Text = DecodeText("")
		txtSubject.ReadOnly = True
		txtPreparedBy.Text = DecodeText("")
		txtPreparedBy.ReadOnly = True
		txtRef1.Text = DecodeText("")
		txtRef1.ReadOnly = True
		txtRef2.Text = DecodeText("")
		txtRef2.ReadOnly = True
		txtFilename.Text = DecodeText("")
		txtFileType.Text = DecodeText("")
		txtThumbCount.Text = DecodeText("")
		txtComments.Text = DecodeText("")
		txtComments.ReadOnly = True
		txtHash.Text = DecodeText("")
		txtCreationDate.Text = DecodeText("")
	End Sub

End Class
End Namespace
