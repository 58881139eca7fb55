#Region "Imported Namespaces"
Imports System.IO
#End Region

Namespace DMThumbs
Partial Public Class frmMain
    Inherits Form





    Private Function LoadCache_256_96_32(ByVal ipPageNum As Integer) As Boolean
        'fixed: the problem with loading of the 256px 96px and 32px

        Dim fs256 As FileStream
        Dim fs96 As FileStream
        Dim fs32 As FileStream
        Dim fs1024 As FileStream

        Dim tcb As udtCacheHeader
        Dim loadResult As Boolean
        Dim bResult As Boolean

        Dim sFile As String

        Dim bytesIn() As Byte

        Dim intPageStart As Integer
        Dim intPageEnd As Integer

        Dim w As Integer

        ' make sure that we actually have a cache
        If patCacheThumbs(0).lKey = 0 Then
            LoadCache_256_96_32 = False
            Exit Function
        End If

        ' initialize
        Call initCacheThumbs()
        lvwCacheThumbs.LargeImageList = IL1

        ' Make sure we do not exceed the end of the cache
        If ipPageNum > m_PageCount Then
            ipPageNum = m_PageCount
        End If

        intPageStart = (ipPageNum - 1) * gnThumbsPerPage
        intPageEnd = intPageStart + gnThumbsPerPage - 1

        'Adjust intPageEnd if we are on the last page
        If (ipPageNum = m_PageCount) AndAlso (pnTotalCacheThumbs Mod gnThumbsPerPage <> 0) Then
            intPageEnd = intPageStart + pnTotalCacheThumbs Mod gnThumbsPerPage - 1
        End If

        ' Prepare to load the 32px thumbnails
        If (pbLoadFromT32) Then
            sFile = Me.piFilePath.Replace(mpcCacheHeader, mpcCacheTb032)
            If File.Exists(sFile) Then fs32 = New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            If (fs32 Is Nothing) Then
                ' Failed to open FS, dont use it.
                pbLoadFromT32 = False
            End If
        End If

        ' Prepare to load the 96px thumbnails
        If (pbLoadFromT96) Then
            sFile = Me.piFilePath.Replace(mpcCacheHeader, mpcCacheTb096)
            If File.Exists(sFile) Then fs96 = New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            If (fs96 Is Nothing) Then
                ' Failed to open FS, dont use it.
                pbLoadFromT96 = False
            End If
        End If

        ' Prepare to load the 256px thumbnails
        If (pbLoadFromT256) Then
            sFile = Me.piFilePath.Replace(mpcCacheHeader, mpcCacheTb256)
            If File.Exists(sFile) Then fs256 = New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            If (fs256 Is Nothing) Then
                ' Failed to open FS, dont use it.
                pbLoadFromT256 = False
            End If
        End If

        ' prepare to load the 1024px thumbnails
        If (pbLoadFromT1024) Then
            sFile = Me.piFilePath.Replace(mpcCacheHeader, mpcCacheTb1024)
            If File.Exists(sFile) Then fs1024 = New FileStream(sFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            If (fs1024 Is Nothing) Then
                ' Failed to open FS, dont use it.
                pbLoadFromT1024 = False
            End If
        End If

        ' define check variables
        If Not gbIsRegistered AndAlso pnPadding = 0 Then pnPadding = 4

        ReDim bytesIn(1023)

        ' Loop to create the thumbnails
        For w = intPageStart To intPageEnd
            loadResult = False

            ' check if we can show it
            If Not gbIsRegistered And w > pnPadding Then
                'putting the padding
                Dim tliListItem As ListViewItem
                tliListItem = New ListViewItem
                tliListItem.Text = Hex(patCacheThumbs(w).lKey)
                tliListItem.ImageKey = "rjkk"
                tliListItem.Tag = "RJKK" 'this it to avoid faulty event
                lvwCacheThumbs.Items.Add(tliListItem)
                tliListItem = Nothing
            Else

                'Try to read 256px thumbnail if required
                If Not loadResult And pbLoadFromT256 And patCacheThumbs(w).lT256Pos <> &H7FFFFFFF Then
                    loadResult = True

                    Try
                        fs256.Seek(patCacheThumbs(w).lT256Pos, SeekOrigin.Begin)
                        fs256.Read(bytesIn, 0, 1024)
                    Catch ex As Exception
                        Return False
                    End Try


                    If ((bytesIn(0) = 67) And (bytesIn(1) = 77) And (bytesIn(2) = 77) And (bytesIn(3) = 77)) Then

                        ' Read in the cache header
                        bResult = ReadCacheHeader(bytesIn, 0, patCacheThumbs(w).lT256Pos, tcb)

                        ' check if we can show it
                        sFile = Me.piFilePath.Replace("idx", "256")
                        If (Not bResult) Then
                            Me.lstResults.Items.Add(msc_cache_error_header & " " & sFile)
                        Else

                            'if the key of the header read from cache equals the one in index
                            If (patCacheThumbs(w).lKey = tcb.lKey) Then

                                ' check that the header has thumbnail data
                                If (tcb.lDataLen > 0) Then

                                    'load the thumb from cache
                                    Dim piBitmap As Image
                                    Dim piResized As Image
                                    piBitmap = pcReadThumbnail(sFile, tcb.lDataAddress, tcb.lDataLen, fs256)
                                    If piBitmap Is Nothing Then
                                        ' at this position the filename missing or corrupted thumbnail
                                        Dim w9 As ListViewItem
                                        w9 = lvwCacheThumbs.Items.Add("th" & CStr(w), tcb.sFilename, "wrong")
                                        w9.Tag = "XX"
                                    Else
                                        ' scaling image proportinally to size 64
                                        piResized = ResizeImage(piBitmap, 64, 64, Color.White)
                                        IL1.Images.Add("th" & CStr(w), piResized)
                                        piResized.Dispose()

                                        ' here goes thumbnail from 256px, name and index and tag and add to image list
                                        ' save image, name and index to listview
                                        Dim w8 As ListViewItem
                                        w8 = lvwCacheThumbs.Items.Add("th" & CStr(w), tcb.sFilename, "th" & CStr(w))
                                        ' we set tag to type of 256px thumbnail
                                        w8.Tag = "256"

                                        If OpenFileReport.dsFrom <> "" Then
                                            If btnCreateReport.Enabled = False Then
                                                Dim flExifLocate As New FileListExif
                                                Dim iExifStatus As New FileListExif.ThumbWidthResult
                                                Dim sDatasetID As String
                                                Dim iExifWidth As Integer
                                                sDatasetID = GetReversedStoreKey()
                                                sDatasetID = ReverseString(sDatasetID)
                                                bResult = flExifLocate.OpenDataBase(sDatasetID)
                                                If bResult Then
                                                    bResult = flExifLocate.FindThumbOfWidth(Hex(patCacheThumbs(w).lKey), piBitmap.Width, OpenFileReport.dsReportId, iExifWidth, False, iExifStatus)
                                                    If bResult Then
                                                        w8.ForeColor = Color.Red
                                                    Else
                                                        bResult = flExifLocate.FindThumbOfWidth(Hex(patCacheThumbs(w).lKey), 0, OpenFileReport.dsReportId, iExifWidth, False, iExifStatus)
                                                        If bResult Then w8.ForeColor = Color.Red
                                                    End If
                                                End If
                                                If flExifLocate.IsOpen Then flExifLocate.Close()
                                            End If
                                        End If
                                        piBitmap.Dispose()
                                    End If
                                Else

                                    ' Add the NO thumbnail item (?)
                                    Dim w2 As ListViewItem
                                    w2 = New ListViewItem
                                    w2.Text = tcb.sFilename
                                    w2.ImageKey = "noimage"
                                    w2.Tag = "NO"
                                    lvwCacheThumbs.Items.Add(w2)
                                    w2 = Nothing
                                End If
                            Else
                                ' Add the WRONG thumbnail item
                                Dim w1 As ListViewItem
                                w1 = New ListViewItem
                                w1.Text = ""
                                w1.ImageKey = "wrong"
                                w1.Tag = "XX"
                                lvwCacheThumbs.Items.Add(w1)
                                w1 = Nothing
                            End If
                        End If

                    Else
                        ' Add the BAD HEADER thumbnail item
                        Dim w3 As ListViewItem
                        w3 = New ListViewItem
                        w3.Text = msc_cache_bad_header
                        w3.ImageKey = "wrong"
                        w3.Tag = "XX"
                        lvwCacheThumbs.Items.Add(w3)
                        w3 = Nothing
                    End If
                End If

                'Try to read 96px thumbnail if required
                If Not loadResult And pbLoadFromT96 And patCacheThumbs(w).lT096Pos <> &H7FFFFFFF Then
                    loadResult = True

                    Try
                        fs96.Seek(patCacheThumbs(w).lT096Pos, SeekOrigin.Begin)
                        fs96.Read(bytesIn, 0, 1024)
                    Catch ex As Exception
                        Return False
                    End Try

                    If ((bytesIn(0) = 67) And (bytesIn(1) = 77) And (bytesIn(2) = 77) And (bytesIn(3) = 77)) Then

                        ' Read in the cache header
                        bResult = ReadCacheHeader(bytesIn, 0, patCacheThumbs(w).lT096Pos, tcb)

                        ' check if we can show it
                        sFile = Me.piFilePath.Replace(mpcCacheHeader, mpcCacheTb096)
                        If (Not bResult) Then
                            Me.lstResults.Items.Add(msc_cache_error_header & " " & sFile)
                        Else

                            'if the key of the header read from cache equals the one in index
                            If (patCacheThumbs(w).lKey = tcb.lKey) Then

                                ' check that the header has thumbnail data
                                If (tcb.lDataLen > 0) Then

                                    'load the thumb from cache
                                    Dim piBitmap As Image
                                    Dim piResized As Image
                                    piBitmap = pcReadThumbnail(sFile, tcb.lDataAddress, tcb.lDataLen, fs96)
                                    If piBitmap Is Nothing Then
                                        ' at this position the filename missing or corrupted thumbnail
                                        Dim w9 As ListViewItem
                                        w9 = lvwCacheThumbs.Items.Add("th" & CStr(w), tcb.sFilename, "")
                                        w9.Tag = "XX"
                                    Else
                                        ' scaling image proportinally to size 64
                                        piResized = ResizeImage(piBitmap, 64, 64, Color.White)
                                        IL1.Images.Add("th" & CStr(w), piResized)
                                        piResized.Dispose()

                                        ' save image, name and index to listview
                                        Dim w8 As ListViewItem
                                        w8 = lvwCacheThumbs.Items.Add("th" & CStr(w), tcb.sFilename, "th" & CStr(w))
                                        ' we set tag to type of 96px thumbnail
                                        w8.Tag = "96"

                                        If OpenFileReport.dsFrom <> "" Then
                                            If btnCreateReport.Enabled = False Then
                                                Dim flExifLocate As New FileListExif
                                                Dim iExifStatus As New FileListExif.ThumbWidthResult
                                                Dim sDatasetID As String
                                                Dim iExifWidth As Integer
                                                sDatasetID = GetReversedStoreKey()
                                                sDatasetID = ReverseString(sDatasetID)
                                                bResult = flExifLocate.OpenDataBase(sDatasetID)
                                                If bResult Then
                                                    bResult = flExifLocate.FindThumbOfWidth(Hex(patCacheThumbs(w).lKey), 0, OpenFileReport.dsReportId, iExifWidth, False, iExifStatus)
                                                    If bResult Then w8.ForeColor = Color.Red
                                                End If
                                                If flExifLocate.IsOpen Then flExifLocate.Close()
                                            End If
                                        End If
                                        piBitmap.Dispose()
                                    End If
                                Else

                                    ' Add the NO thumbnail item (?)
                                    Dim w2 As ListViewItem
                                    w2 = New ListViewItem
                                    w2.Text = tcb.sFilename
                                    w2.ImageKey = ""
                                    w2.Tag = "NO"
                                    lvwCacheThumbs.Items.Add(w2)
                                    w2 = Nothing
                                End If
                            Else
                                ' Add the WRONG thumbnail item
                                Dim w1 As ListViewItem
                                w1 = New ListViewItem
                                w1.Text = ""
                                w1.ImageKey = "wrong"
                                w1.Tag = "XX"
                                lvwCacheThumbs.Items.Add(w1)
                                w1 = Nothing
                            End If
                        End If

                    Else

                        ' Add the BAD HEADER thumbnail item
                        Dim w3 As ListViewItem
                        w3 = New ListViewItem
                        w3.Text = msc_cache_bad_header
                        w3.ImageKey = "wrong"
                        w3.Tag = "XX"
                        lvwCacheThumbs.Items.Add(w3)
                        w3 = Nothing
                    End If
                End If

                'Try to read 32px thumbnail if required
                If Not loadResult And pbLoadFromT32 And patCacheThumbs(w).lT032Pos <> &H7FFFFFFF Then
                    loadResult = True

                    Try
                        fs32.Seek(patCacheThumbs(w).lT032Pos, SeekOrigin.Begin)
                        fs32.Read(bytesIn, 0, 1024)
                    Catch ex As Exception
                        Return False
                    End Try

                    If ((bytesIn(0) = 67) And (bytesIn(1) = 77) And (bytesIn(2) = 77) And (bytesIn(3) = 77)) Then

                        ' Read in the cache header
                        bResult = ReadCacheHeader(bytesIn, 0, patCacheThumbs(w).lT032Pos, tcb)

                        ' check if we can show it
                        sFile = Me.piFilePath.Replace(mpcCacheHeader, mpcCacheTb032)
                        If (Not bResult) Then
                            Me.lstResults.Items.Add(msc_cache_error_header & " " & sFile)
                        Else

                            'if the key of the header read from cache equals the one in index
                            If (patCacheThumbs(w).lKey = tcb.lKey) Then

                                ' check that the header has thumbnail data
                                If (tcb.lDataLen > 0) Then

                                    'load the thumb from cache
                                    Dim piBitmap As Image
                                    Dim piResized As Image
                                    piBitmap = pcReadThumbnail(sFile, tcb.lDataAddress, tcb.lDataLen, fs32)
                                    If piBitmap Is Nothing Then
                                        ' at this position the filename missing or corrupted thumbnail
                                        Dim w9 As ListViewItem
                                        w9 = lvwCacheThumbs.Items.Add("th" & CStr(w), tcb.sFilename, "wrong")
                                        w9.Tag = "XX"
                                    Else
                                        ' scaling image proportinally to size 64
                                        piResized = ResizeImage(piBitmap, 64, 64, Color.White)
                                        IL1.Images.Add("th" & CStr(w), piResized)
                                        piResized.Dispose()

                                        ' save image, name and index to listview
                                        Dim w8 As ListViewItem
                                        w8 = lvwCacheThumbs.Items.Add("th" & CStr(w), tcb.sFilename, "th" & CStr(w))
                                        ' we set tag to type of 32px thumbnail
                                        w8.Tag = "32"

                                        If OpenFileReport.dsFrom <> "" Then
                                            If btnCreateReport.Enabled = False Then
                                                Dim flExifLocate As New FileListExif
                                                Dim iExifStatus As New FileListExif.ThumbWidthResult
                                                Dim sDatasetID As String
                                                Dim iExifWidth As Integer
                                                sDatasetID = GetReversedStoreKey()
                                                sDatasetID = ReverseString(sDatasetID)
                                                bResult = flExifLocate.OpenDataBase(sDatasetID)
                                                If bResult Then
                                                    bResult = flExifLocate.FindThumbOfWidth(Hex(patCacheThumbs(w).lKey), piBitmap.Width, OpenFileReport.dsReportId, iExifWidth, False, iExifStatus)
                                                    If bResult Then
                                                        w8.ForeColor = Color.Red
                                                    Else
                                                        bResult = flExifLocate.FindThumbOfWidth(Hex(patCacheThumbs(w).lKey), 0, OpenFileReport.dsReportId, iExifWidth, False, iExifStatus)
                                                        If bResult Then w8.ForeColor = Color.Red
                                                    End If
                                                End If
                                                If flExifLocate.IsOpen Then flExifLocate.Close()
                                            End If
                                        End If
                                        piBitmap.Dispose()
                                    End If
                                Else

                                    ' Add the NO thumbnail item (?)
                                    Dim w2 As ListViewItem
                                    w2 = New ListViewItem
                                    w2.Text = tcb.sFilename
                                    w2.ImageKey = "noimage"
                                    w2.Tag = "NO"
                                    lvwCacheThumbs.Items.Add(w2)
                                    w2 = Nothing
                                End If
                            Else
                                ' Add the WRONG thumbnail item
                                Dim w1 As ListViewItem
                                w1 = New ListViewItem
                                w1.Text = ""
                                w1.ImageKey = "wrong"
                                w1.Tag = "XX"
                                lvwCacheThumbs.Items.Add(w1)
                                w1 = Nothing
                            End If
                        End If

                    Else

                        ' Add the BAD HEADER thumbnail item
                        Dim w3 As ListViewItem
                        w3 = New ListViewItem
                        w3.Text = msc_cache_bad_header
                        w3.ImageKey = "wrong"
                        w3.Tag = "XX"
                        lvwCacheThumbs.Items.Add(w3)
                        w3 = Nothing
                    End If
                End If

                'Try to read 1024px thumbnail if required
                If Not loadResult And pbLoadFromT1024 And patCacheThumbs(w).lT1024Pos <> &H7FFFFFFF Then
                    loadResult = True

                    Try
                        fs1024.Seek(patCacheThumbs(w).lT1024Pos, SeekOrigin.Begin)
                        fs1024.Read(bytesIn, 0, 1024)
                    Catch ex As Exception
                        Return False
                    End Try

                    If ((bytesIn(0) = 67) And (bytesIn(1) = 77) And (bytesIn(2) = 77) And (bytesIn(3) = 77)) Then
                        ' Read in the cache header
                        bResult = ReadCacheHeader(bytesIn, 0, patCacheThumbs(w).lT1024Pos, tcb)
                        ' we have 1024px thumbnail header, now lets check if we can show it
                        sFile = Me.piFilePath.Replace("idx", "1024")
                        ' if we can't read the 1024px header, write it to the list of results to show to user
                        If (Not bResult) Then
                            Me.lstResults.Items.Add(msc_cache_error_header & " " & sFile)
                        Else

                            'if the key of the header read from cache equals the one in index
                            If (patCacheThumbs(w).lKey = tcb.lKey) Then

                                ' check that the header has thumbnail data
                                If (tcb.lDataLen > 0) Then

                                    'load the thumb from cache
                                    Dim piBitmap As Image
                                    Dim piResized As Image
                                    piBitmap = pcReadThumbnail(sFile, tcb.lDataAddress, tcb.lDataLen, fs1024)
                                    If piBitmap Is Nothing Then
                                        ' at this position the filename missing or corrupted thumbnail
                                        Dim w9 As ListViewItem
                                        w9 = lvwCacheThumbs.Items.Add("th" & CStr(w), tcb.sFilename, "wrong")
                                        w9.Tag = "XX"
                                    Else
                                        ' scaling image proportinally to size 64
                                        piResized = ResizeImage(piBitmap, 64, 64, Color.White)
                                        IL1.Images.Add("th" & CStr(w), piResized)
                                        piResized.Dispose()

                                        ' save image, name and index to listview
                                        Dim w8 As ListViewItem
                                        w8 = lvwCacheThumbs.Items.Add("th" & CStr(w), tcb.sFilename, "th" & CStr(w))
                                        ' we set tag to type of 1024px thumbnail
                                        w8.Tag = "1024"

                                        If OpenFileReport.dsFrom <> "" Then
                                            If btnCreateReport.Enabled = False Then
                                                Dim flExifLocate As New FileListExif
                                                Dim iExifStatus As New FileListExif.ThumbWidthResult
                                                Dim sDatasetID As String
                                                Dim iExifWidth As Integer
                                                sDatasetID = GetReversedStoreKey()
                                                sDatasetID = ReverseString(sDatasetID)
                                                bResult = flExifLocate.OpenDataBase(sDatasetID)
                                                If bResult Then
                                                    bResult = flExifLocate.FindThumbOfWidth(Hex(patCacheThumbs(w).lKey), 0, OpenFileReport.dsReportId, iExifWidth, False, iExifStatus)
                                                    If bResult Then w8.ForeColor = Color.Red
                                                End If
                                                If flExifLocate.IsOpen Then flExifLocate.Close()
                                            End If
                                        End If
                                        piBitmap.Dispose()
                                    End If
                                Else

                                    ' Add the NO thumbnail item (?)
                                    Dim w2 As ListViewItem
                                    w2 = New ListViewItem
                                    w2.Text = tcb.sFilename
                                    w2.ImageKey = "noimage"
                                    w2.Tag = "NO"
                                    lvwCacheThumbs.Items.Add(w2)
                                    w2 = Nothing
                                End If
                            Else
                                ' Add the WRONG thumbnail item
                                Dim w1 As ListViewItem
                                w1 = New ListViewItem
                                w1.Text = ""
                                w1.ImageKey = "wrong"
                                w1.Tag = "XX"
                                lvwCacheThumbs.Items.Add(w1)
                                w1 = Nothing
                            End If
                        End If
                        ' bad header, add to list that user will see
                    Else
                        ' Add the BAD HEADER thumbnail item
                        Dim w3 As ListViewItem
                        w3 = New ListViewItem
                        w3.Text = msc_cache_bad_header
                        w3.ImageKey = "wrong"
                        w3.Tag = "XX"
                        lvwCacheThumbs.Items.Add(w3)
                        w3 = Nothing
                    End If
                End If

                If Not loadResult Then
                    ' Could not find the items to load - show a wrong icon
                    Dim w1 As ListViewItem
                    w1 = New ListViewItem
                    w1.Text = msc_cache_bad_header
                    w1.ImageKey = "wrong"
                    w1.Tag = "XX"
                    lvwCacheThumbs.Items.Add(w1)
                    w1 = Nothing
                End If
            End If
        Next w

        If (gMainFormSelectedIndex <> -1) Then
            Dim selectLV As Integer = getCacheSelectedIndex()
            If (selectLV <> -1 And selectLV < lvwCacheThumbs.Items.Count) Then
                lvwCacheThumbs.Items.Item(selectLV).Selected = True
                lvwCacheThumbs.Select()
            End If
        End If

        ' release no longer required resources
        ReDim bytesIn(0)

        ' return the status
        Return (True)

    End Function

    Private Sub ShowCurrentCacheThumbProps()

        Dim bRadio256 As Boolean
        Dim bRadio96 As Boolean
        Dim bRadio32 As Boolean
        Dim bRadio1024 As Boolean

        Dim bResult As Boolean

        bRadio32 = False
        bRadio96 = False
        bRadio256 = False
        bRadio1024 = False

        rad32.Checked = False
        rad96.Checked = False
        rad256.Checked = False
        rad1024.Checked = False

        If Not pbCacheLoaded Then Exit Sub
        If piFilePath = "" Then Exit Sub
        If gMainFormSelectedIndex = -1 Then Exit Sub


        If (pbCacheLoaded) And (ptoAddInfo = udtOpenInfo.FromIndex) Then

            If patCacheThumbs(gMainFormSelectedIndex).lT032Pos <> &H7FFFFFFF Then
                bRadio32 = True
            End If
            If patCacheThumbs(gMainFormSelectedIndex).lT096Pos <> &H7FFFFFFF Then
                bRadio96 = True
            End If
            If patCacheThumbs(gMainFormSelectedIndex).lT256Pos <> &H7FFFFFFF Then
                bRadio256 = True
            End If
            If patCacheThumbs(gMainFormSelectedIndex).lT1024Pos <> &H7FFFFFFF Then
                bRadio1024 = True
            End If

        ElseIf (pbCacheLoaded) And (ptoAddInfo = udtOpenInfo.From32) Then
            bRadio32 = True
        ElseIf (pbCacheLoaded) And (ptoAddInfo = udtOpenInfo.From96) Then
            bRadio96 = True
        ElseIf (pbCacheLoaded) And (ptoAddInfo = udtOpenInfo.From256) Then
            bRadio256 = True
        ElseIf (pbCacheLoaded) And (ptoAddInfo = udtOpenInfo.From1024) Then
            bRadio1024 = True
        End If


        If CStr(lvwCacheThumbs.SelectedItems(0).Tag) = "NEED" Or CStr(lvwCacheThumbs.SelectedItems(0).Tag) = "NO" Or CStr(lvwCacheThumbs.SelectedItems(0).Tag) = "XX" Then
            If Not lblResults.Text = msZero Then
                lblResults.Text = msZero
            End If
            If CStr(lvwCacheThumbs.SelectedItems(0).Tag) = "NEED" Then
                lblPicThumb.Text = msZero 'Loading...
            Else
                lblPicThumb.Text = msZero 'No Image...
            End If

            lstResults.Items.Clear()

            If (pbCacheLoaded) And (ptoAddInfo = udtOpenInfo.FromIndex) Then

                Dim sInfo As udtCacheHeader
                Dim sFile1 As String
                Dim fsr As FileStream
                Dim bit() As Byte
                Dim sMinThumb As String

                sMinThumb = ""
                If bRadio256 Then
                    sFile1 = Me.piFilePath.Replace("idx", "256")
                    sMinThumb = "256"
                ElseIf bRadio96 Then
                    sFile1 = Me.piFilePath.Replace("idx", "96")
                    sMinThumb = "96"
                ElseIf bRadio32 Then
                    sFile1 = Me.piFilePath.Replace("idx", "32")
                    sMinThumb = "32"
                ElseIf bRadio1024 Then
                    sFile1 = Me.piFilePath.Replace("idx", "1024")
                    sMinThumb = "1024"
                Else
                    Exit Sub
                End If

                If File.Exists(sFile1) Then fsr = New FileStream(sFile1, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                If (fsr Is Nothing) Then
                    Exit Sub
                End If

                ReDim bit(1023)

                If sMinThumb = "256" Then
                    fsr.Seek(patCacheThumbs(gMainFormSelectedIndex).lT256Pos, SeekOrigin.Begin)
                ElseIf sMinThumb = "96" Then
                    fsr.Seek(patCacheThumbs(gMainFormSelectedIndex).lT096Pos, SeekOrigin.Begin)
                ElseIf sMinThumb = "32" Then
                    fsr.Seek(patCacheThumbs(gMainFormSelectedIndex).lT032Pos, SeekOrigin.Begin)
                ElseIf sMinThumb = "1024" Then
                    fsr.Seek(patCacheThumbs(gMainFormSelectedIndex).lT1024Pos, SeekOrigin.Begin)
                End If

                fsr.Read(bit, 0, 1024)

                If ((bit(0) = 67) And (bit(1) = 77) And (bit(2) = 77) And (bit(3) = 77)) Then
                    ' here goes cache header
                    If sMinThumb = "256" Then
                        bResult = ReadCacheHeader(bit, 0, patCacheThumbs(gMainFormSelectedIndex).lT256Pos, sInfo)
                    ElseIf sMinThumb = "96" Then
                        bResult = ReadCacheHeader(bit, 0, patCacheThumbs(gMainFormSelectedIndex).lT096Pos, sInfo)
                    ElseIf sMinThumb = mpcCacheTb032 Then
                        bResult = ReadCacheHeader(bit, 0, patCacheThumbs(gMainFormSelectedIndex).lT032Pos, sInfo)
                    ElseIf sMinThumb = "1024" Then
                        bResult = ReadCacheHeader(bit, 0, patCacheThumbs(gMainFormSelectedIndex).lT1024Pos, sInfo)
                    End If


                    If Not bResult Then
                        fsr.Close()
                        Exit Sub
                    Else
                        lstResults.Items.Add("Key: " & Hex(patCacheThumbs(gMainFormSelectedIndex).lKey))
                        lstResults.Items.Add("Image Status: " & sInfo.sExtension)
                        lstResults.Items.Add("Latitude: " & Hex(sInfo.lDataChecksum))
                        lstResults.Items.Add("Longitude: " & Hex(sInfo.lHeaderChecksum))
                        lstResults.Items.Add("Filename: " & sInfo.sFilename)
                        fsr.Close()

                        If CStr(lvwCacheThumbs.SelectedItems(0).Tag) = "NO" Then
                            Dim cacheFileName As String = ReadCacheFileName(0, True)
                        End If
                        Exit Sub

                    End If
                End If
            ElseIf pbCacheLoaded Then
                lstResults.Items.Add("Key: " & patDatabaseThumbs(gMainFormSelectedIndex).sExtension)
                lstResults.Items.Add("Latitude: " & Hex(patDatabaseThumbs(gMainFormSelectedIndex).lDataChecksum))
                lstResults.Items.Add("Longitude: " & Hex(patDatabaseThumbs(gMainFormSelectedIndex).lHeaderChecksum))

                If CStr(lvwCacheThumbs.SelectedItems(0).Tag) = "NO" Then
                    Dim cacheFileName As String = ReadCacheFileName(0, True)
                End If
                Exit Sub
            End If

        End If

        ' radio button
        rad32.Enabled = bRadio32
        rad96.Enabled = bRadio96
        rad256.Enabled = bRadio256
        rad1024.Enabled = bRadio1024


        ' select the 256px radio button if item tag = 256
        If bRadio256 AndAlso CStr(lvwCacheThumbs.SelectedItems(0).Tag) = "256" Then
            rad256.Checked = True
            rad256.Select()
        End If

        If bRadio96 AndAlso CStr(lvwCacheThumbs.SelectedItems(0).Tag) = "96" Then
            rad96.Checked = True
            rad96.Select()
        End If
        ' select the 32px radio button if item tag = 32
        If bRadio32 AndAlso CStr(lvwCacheThumbs.SelectedItems(0).Tag) = "32" Then
            rad32.Checked = True
            rad32.Select()
        End If
        ' select the 1024px radio button if item tag = 1024
        If bRadio1024 AndAlso CStr(lvwCacheThumbs.SelectedItems(0).Tag) = "1024" Then
            rad1024.Checked = True
            rad1024.Select()
        End If


    End Sub

    Private Sub ValidateFunctionButtons()
        ' disable all save buttons if we don't load the picture
        ' disable rotate buttons if we don't have a pic to play with
        If (picThumb.Image Is Nothing) Then
            btnRotateLeft.Enabled = False
            btnRotateRight.Enabled = False
            btnSave.Enabled = False

        Else
            ' enable buttons only if we have something
            btnRotateLeft.Enabled = True
            btnRotateRight.Enabled = True
            btnSave.Enabled = True
        End If
    End Sub

    Private Function getGlobalSelectedIndex() As Integer
        ' if the nothing is selected in cacheView
        If lvwCacheThumbs.SelectedItems.Count = 0 Then
            Return (-1)
        End If

        ' first determine total pictures to play with
        Dim iTotalPicks As Integer
        If pbCacheLoaded Then
            If ptoAddInfo = udtOpenInfo.FromIndex Then
                iTotalPicks = pnTotalCacheThumbs
            Else
                iTotalPicks = pnTotalDatabaseThumbs
            End If
        Else
            iTotalPicks = pnTotalFromTF
        End If

        ' calculate the array index 
        Dim i As Integer
        i = (gnCurrentPage - 1) * gnThumbsPerPage + lvwCacheThumbs.SelectedIndices(0)

        ' make sure that we do not accidently exceed
        If (i + 1) > iTotalPicks Then
            Return (-1)
        Else
            Return (i)
        End If
    End Function

    Private Function getCacheSelectedIndex() As Integer

        Dim selectedIdx As Integer = gMainFormSelectedIndex - ((gnCurrentPage - 1) * gnThumbsPerPage)

        If selectedIdx < 0 Then
            Return (-1)
        End If

        If selectedIdx < lvwCacheThumbs.Items.Count Then
            Return (selectedIdx)
        End If

        Return (-1)

    End Function

End Class
End Namespace
