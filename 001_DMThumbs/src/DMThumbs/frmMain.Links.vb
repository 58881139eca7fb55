Namespace DMThumbs
''' <summary>
''' frmMain's routines under the other names its files call them by. Each forwards to the body that
''' stands in frmMain; the few with no body anywhere are written from their callers.
''' </summary>
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Start, close, settings"
    Private Sub InitDetailColumns()
        ClrDetailLV()
    End Sub
    Private Sub RestoreSettings()
        LoadSettings()
    End Sub
    Private Sub StoreSettings()
        SaveSettings()
    End Sub
    Private Sub UpdateFonts()
        SetFonts()
    End Sub
    Private Sub qv()
        CheckIfRegistered()
    End Sub

    ''' <summary>First activation: opens the file named on the command line (CommandLineFile, set in Load) through
    ''' OpenImageDatabase's own no-dialog path.</summary>
    Private Sub tbStart()
        If CommandLineFilePending Then
            CommandLineFilePending = False
            p_SetTxtLastPathTemp = CommandLineFile
            p_SetTxtLastPath = True
            OpenImageDatabase()
        End If
    End Sub
#End Region

#Region "Open and list"
    Private Sub LoadOldThumbs()
        LoadThumbsDbFile()
    End Sub
    Private Sub UpdateReportButtons()
        SetReportButtonStates()
    End Sub
    Private Sub ClearState()
        PictureArraysInit()
    End Sub
    Private Sub FileReadError()
        PictureArraysInit()
    End Sub
    Private Sub PlaceProgressBar(ByVal caller As Integer)
        PB1Init(caller)
    End Sub
    Private Sub CountIndexPages()
        CalculatePageCount()
    End Sub
    Private Sub CountThumbsDbPages()
        CalculatePageCount3()
    End Sub
    Private Sub ShowCacheStats()
        ShowFileInfo()
    End Sub
    Private Function FindIndex(ByVal thumbPos As Integer) As Integer
        Return FindEntryIndex(thumbPos)
    End Function
    Private Sub initCacheThumbs()
        ClrThumbLV()
    End Sub
#End Region

#Region "Pages"
    Private Function LoadIndexPage(ByVal pageNo As Integer) As Boolean
        Return LoadCache_256_96_32(pageNo)
    End Function
    Private Function LoadSizeCachePage(ByVal pageNo As Integer) As Boolean
        Return RdCacheThumbInfo(pageNo)
    End Function
    Private Function LoadThumbsDbPage(ByVal pageNo As Integer) As Boolean
        Return FillThumbsDbPage(pageNo)
    End Function

    ''' <summary>Selects the first thumbnail when nothing is selected (Timer1, once).</summary>
    Private Sub SelectFirstItem()
        If lvwCacheThumbs.SelectedItems.Count = 0 AndAlso lvwCacheThumbs.Items.Count > 0 Then
            lvwCacheThumbs.Items(0).Selected = True
            lvwCacheThumbs.Select()
        End If
    End Sub
#End Region

#Region "Selection and preview"
    Private Sub DeselectThumbnails()
        ClearSelectedCacheThumbs()
    End Sub
    Private Sub DeselectGridRows()
        ClearSelectedReportRows()
    End Sub
    Private Sub ResetViewer()
        PictureImageInit()
    End Sub
    Private Sub ClearThumb()
        PictureImageInit()
    End Sub
    Private Sub EmptyThumb()
        PictureImageInit()
    End Sub
    Private Sub UpdateImageButtons()
        ValidateFunctionButtons()
    End Sub
    Private Sub CkCmds()
        ValidateFunctionButtons()
    End Sub
    Private Sub EnableZoomButtons()
        SetZoomButtons()
    End Sub
    Private Sub ZoomReset()
        PictureResetPanZoom()
    End Sub
    Private Sub ResetWandH()
        PictureResetPanZoom()
    End Sub
    Private Sub SetInternalZoomFalse()
        PictureResetPanZoom()
    End Sub
    Private Sub BuildZoomedBitmap()
        DrawZoomedBitmap()
    End Sub
    Private Sub UpdateScrollBars()
        PosNoneBig()
    End Sub
    Private Sub SetScrollBars()
        PosNoneBig()
    End Sub
    Private Sub UpDateThumbPos()
        ZoomThumb()
    End Sub
    Private Sub ShowContent()
        ZoomThumb()
    End Sub
    Private Sub ZoomInClick(ByVal sender As Object, ByVal e As System.EventArgs)
        btnZoomIn_Click(sender, e)
    End Sub
    Private Sub ZoomOutClick(ByVal sender As Object, ByVal e As System.EventArgs)
        btnZoomOut_Click(sender, e)
    End Sub
    Private Sub RotateImageLeft(ByVal sender As Object, ByVal e As System.EventArgs)
        btnRotateLeft_Click(sender, e)
    End Sub
    Private Sub ThumbListContextMenu2()
        SetReportMenuState()
    End Sub

    ''' <summary>Resets the metadata record of the shown thumbnail.</summary>
    Private Sub ClearImageDetail(Of T)(ByRef detail As T)
        detail = Nothing
    End Sub

    ''' <summary>Resets the record of the active report.</summary>
    Private Sub ClearReportRecord(Of T)(ByRef report As T)
        report = Nothing
    End Sub
#End Region

#Region "Image readers (file, offset, length, stream)"
    Private Function ThumbRead(ByVal Filename As String, ByVal thumboffset As Integer, ByVal thumblength As Integer, Optional ByVal fsSource As System.IO.FileStream = Nothing) As Image
        Return Copy32(GetThumbFromFile(Filename, thumboffset, thumblength, fsSource))
    End Function
    Private Function ReturnImage(ByVal Filename As String, ByVal thumboffset As Integer, ByVal thumblength As Integer, Optional ByVal fsSource As System.IO.FileStream = Nothing) As Image
        Return Copy32(GetThumbFromFile(Filename, thumboffset, thumblength, fsSource))
    End Function
    ''' <summary>Its callers pass the size before the offset.</summary>
    Private Function GetThumbnailFromCache(ByVal Filename As String, ByVal thumblength As Integer, ByVal thumboffset As Integer, Optional ByVal fsSource As System.IO.FileStream = Nothing) As Image
        Return Copy32(GetThumbFromFile(Filename, thumboffset, thumblength, fsSource))
    End Function
    Private Function pcReadThumbnail(ByVal Filename As String, ByVal thumboffset As Integer, ByVal thumblength As Integer, Optional ByVal fsSource As System.IO.FileStream = Nothing) As Image
        Return GetThumbFromFile(Filename, thumboffset, thumblength, fsSource)
    End Function
    Private Function RdCacheDirImg(ByVal Filename As String, ByVal thumboffset As Integer, ByVal thumblength As Integer, Optional ByVal fsSource As System.IO.FileStream = Nothing) As Image
        Return GetThumbFromFile(Filename, thumboffset, thumblength, fsSource)
    End Function
    ''' <summary>Its callers pass the size before the offset.</summary>
    Private Function ReadCacheEntryImage(ByVal Filename As String, ByVal thumblength As Integer, ByVal thumboffset As Integer, ByRef arThumb() As Byte, Optional ByVal fsSource As System.IO.FileStream = Nothing) As Image
        Return GetThumbFromFile(Filename, thumboffset, thumblength, arThumb, fsSource)
    End Function
    ''' <summary>A 32-bit copy of a preview image (Nothing stays Nothing): libgdiplus (Mono) paints no 24-bit picture in
    ''' a PictureBox larger than its panel and aborts when it rotates one that was drawn. The cached bytes are not touched.</summary>
    Private Function Copy32(ByVal img As Image) As Image
        If img Is Nothing Then Return Nothing
        Copy32 = New Bitmap(img)
        img.Dispose()
    End Function
    Private Function ThumbReadOther(ByVal ThumbNum As Integer) As Image
        Return Copy32(CreateThumbnail(ThumbNum))
    End Function
    ''' <summary>Thumbnail ThumbID (from 1) of the Thumbs.db; Nothing for an entry the trial lists without one (FillThumbsDbPage).</summary>
    Private Function GetImagefromThumbsDB(ByVal ThumbID As Integer, ByRef OutputBuffer() As Byte) As Image
        If Not (gRegistered) And (PageNumber > 1 Or ThumbID - 1 > _ntNoThumb) Then Return Nothing
        Return GetThumb(ThumbID, OutputBuffer)
    End Function
#End Region

#Region "Size cache entry headers (GetNewCacheInfo into stuCacheDirs, each caller's name of it)"
    Private Function RdCacheDirInf(ByVal CacheBuffer() As Byte, ByVal Offset As Integer, ByVal FilePos As Integer, ByRef Entry As stuCacheDirs) As Boolean
        Dim info As CacheThumbsInfo
        RdCacheDirInf = GetNewCacheInfo(CacheBuffer, Offset, FilePos, info)
        Entry.Hash = info.lngEntryHash
        Entry.Identifier = info.strIdentifier
        Entry.DataLength = info.lngDataSize
        Entry.DataStart = info.lngDataOffset
        Entry.Extension = info.strExtension
        Entry.DataChecksum = info.lngDataChecksum
        Entry.HeaderChecksum = info.lngHeaderChecksum
    End Function

    Private Function ReadCacheHeader(ByVal CacheBuffer() As Byte, ByVal Offset As Integer, ByVal FilePos As Integer, ByRef Entry As udtCacheHeader) As Boolean
        Return RdCacheDirInf(CacheBuffer, Offset, FilePos, Entry)
    End Function

    Private Function ReadThumbInfooff(ByVal CacheBuffer() As Byte, ByVal Offset As Integer, ByVal FilePos As Integer, ByRef Entry As clsCacheFileItem) As Boolean
        Return RdCacheDirInf(CacheBuffer, Offset, FilePos, Entry)
    End Function

    Private Function ReadVistaHeader(ByVal CacheBuffer() As Byte, ByVal Offset As Integer, ByVal FilePos As Integer, ByRef Entry As VistaEntry) As Boolean
        Return RdCacheDirInf(CacheBuffer, Offset, FilePos, Entry)
    End Function

    Private Function GetCacheThumbInfo(ByVal CacheBuffer() As Byte, ByVal Offset As Integer, ByVal FilePos As Integer, ByRef Entry As udtCacheThumbInfo) As Boolean
        Return RdCacheDirInf(CacheBuffer, Offset, FilePos, Entry)
    End Function

    Private Function ReadEntry(ByVal CacheBuffer() As Byte, ByVal Offset As Integer, ByVal FilePos As Integer, ByRef Entry As DBEntry) As Boolean
        Return RdCacheDirInf(CacheBuffer, Offset, FilePos, Entry)
    End Function
#End Region

#Region "Reports"
    Private Sub ResetReportFields()
        SetDefaultReportValues()
    End Sub
    Private Sub ClearReportInfo(ByRef report As ReportDB.ReportInfo)
        SetBlankVariableReport(report)
    End Sub
    Private Sub ClearThumbInfo(ByRef thumb As ReportDB.ThumbInfo)
        SetBlankCurrentThumb(thumb)
    End Sub
    Private Sub SaveReportChanges(ByVal sender As Object, ByVal e As System.EventArgs)
        btnUpdateReport_Click(sender, e)
    End Sub
    Private Sub RecentFileOpen()
        CloseFile()
    End Sub
    Private Sub ChangeColorState()
        ClearReportsTab()
    End Sub
    Private Sub UpdateCaseControls()
        ClearReportsTab()
    End Sub

    ''' <summary>The reports store failed: marks it unusable and clears the reports panel, as the
    ''' start-up thread does (ok).</summary>
    Private Sub CloseDatabaseNow()
        ReportStoreAvailable = False
        ClearReportsTab()
    End Sub

    ''' <summary>Reloads the list of reports from the reports store.</summary>
    Private Sub ReportListDisplay()
        Dim store As New ReportStore
        Dim reports() As ReportStore.ReportListItem = Nothing
        lvwReports.Items.Clear()
        If store.OpenStore(ReverseString(GetReversedStoreKey())) AndAlso store.GetReportList(reports) AndAlso reports IsNot Nothing Then
            AddReportsToList(reports)
        End If
        If store.IsOpen Then store.CloseStore()
        UpdateReportButtons()
    End Sub

    ''' <summary>Copy number of a thumb added to a report: empty for none (0), else the number,
    ''' three digits when padded.</summary>
    Private Function GetCopyNumberString(ByVal copyNumber As Integer, ByVal padded As Boolean) As String
        If copyNumber <= 0 Then Return ""
        If padded Then Return copyNumber.ToString("000")
        Return CStr(copyNumber)
    End Function
#End Region

#Region "Help popups"
    Private Sub PlaceToolTipPopup()
        PlaceHelpPopup(frmToolTip)
    End Sub
    Private Sub PrepareHelpForm()
        PlaceHelpPopup(My.Forms.frmHelp)
    End Sub
    Private Sub ShowThumbStatusMsgSetup()
        PlaceHelpPopup(frmThumbStatus)
    End Sub

    ''' <summary>Keeps a help popup inside the working area of the screen that shows this window.</summary>
    Private Sub PlaceHelpPopup(ByVal popup As Form)
        Dim area As Rectangle = Screen.FromControl(Me).WorkingArea
        popup.Left = Math.Max(area.Left, Math.Min(popup.Left, area.Right - popup.Width))
        popup.Top = Math.Max(area.Top, Math.Min(popup.Top, area.Bottom - popup.Height))
    End Sub

    ''' <summary>Help popup of the report text fields (subject, prepared by, references), shown below
    ''' the field whose top is fieldTop.</summary>
    Private Sub ShowReportInfoToolTip(ByVal fieldTop As Integer)
        Dim lngTopAdd As Integer = 0
        With frmToolTip
            .TextLabel.Text = DecryptText("")
            If NoDemoPromoPrint = False Then
                .TextLabel.Text = .TextLabel.Text & vbCrLf & vbCrLf & PromoText
            Else
                lngTopAdd = -30
            End If
            .Left = Me.Left + (Me.TabC.Left) + txtSubject.Left
            .Top = Me.Top + (Me.TabC.Top) + fieldTop + txtSubject.Height
            .Height = 110 + lngTopAdd
            Call PlaceToolTipPopup()
            .ShowDialog()
        End With
    End Sub
#End Region

    ''' <summary>The entry hashes of the open index (isIndex) or size file, as its details list shows them; Nothing when it has none.</summary>
    Private Function GetEntryHashes(ByVal isIndex As Boolean, ByVal dlg As ProgressDialog) As String()
        If lvwCacheDetails.Items.Count = 0 Then Return Nothing
        Dim keys(lvwCacheDetails.Items.Count - 1) As String
        For i As Integer = 0 To keys.Length - 1
            keys(i) = lvwCacheDetails.Items(i).Text
        Next
        Return keys
    End Function

End Class
End Namespace
