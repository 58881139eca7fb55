' Serves the viewer form's licence check and the preview of the larger 256 and 1024 image sizes. A
' timer handler reads the stored licence bytes and checks them field by field: the key, the
' machine's volume serial and a status code. When dated fields are stale or lie in the future, it
' calls ApplyLicenseKey, which decrypts an updated status and writes it back. The two image
' handlers reload the preview from a sibling file or from the open stream, fill the results list,
' and optionally copy entry metadata into Helpers.ExportRecord. UpdateActionButtons later reads
' that record, so a size handler must run before the buttons can reflect the selected entry.
Imports System.IO

Namespace App.Viewer
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs when the licence timer fires, which may be on a worker thread, so every UI call below
    ''' is marshalled through Invoke. Each rejection clears both Helpers.LicenseValid and
    ''' _licenseValid. Paths that pass leave the flags as they were.
    ''' </summary>
    Private Sub ValidateOnTimer(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        Dim fSuccess As Boolean
        Dim nLoop As Integer
        Dim L0 As String
        Dim L1 As String
        Dim buf() As Byte
        ' Indices up to 89 are read below, so ReadLicenseData must supply a buffer of at least 90
        ' bytes whenever it returns True.
        ReDim buf(0)

        L0 = Helpers.DecodeString("")
        L1 = Helpers.DecodeString("")

        ' The timer is stopped first, so the check runs once per start and a slow decrypt or
        ' dialog cannot overlap a second tick.
        _licenseTimer.Stop()

        fSuccess = Helpers.ReadLicenseData(buf)
        If fSuccess = False Then
            Helpers.LicenseValid = False
            _licenseValid = False
        Else

            ' Bytes 5 to 29 form the 25-character key that is checked against the revoked list and
            ' then verified.
            For nLoop = 5 To 29
                L1 = L1 & Chr(buf(nLoop))
            Next

            'Perform Security Checks
            If Validator.IsRevokedKey(L1) = True Then

                Helpers.TrialMode = True
                Helpers.LicenseValid = False

                ' A revoked key forces trial mode and resets the viewer immediately. The error
                ' dialog at the end is skipped, because TrialMode is already True.
                If Me.InvokeRequired Then
                    Dim htmd As New VoidDelegate(AddressOf ResetViewer2)
                    Me.Invoke(htmd)
                Else
                    ResetViewer2()
                End If

                Exit Sub

            End If

            ' Bytes 41 to 55 are collected until the first '0' character, so this second field is
            ' 0 to 15 characters long.
            For nLoop = 41 To 55
                If buf(nLoop) = Asc("0"c) Then Exit For
                L0 = L0 & Chr(buf(nLoop))
            Next
            fSuccess = Validator.VerifyKey(L1, L0)
            If fSuccess = True Then

                Dim s00 As String

                s00 = Helpers.DecodeString("")
                ' Bytes 65 to 72 must equal the volume serial as upper-case hex, brought to a
                ' width of 8 by PadText, so the licence data is bound to one volume.
                For nLoop = 65 To 72
                    s00 = s00 & Chr(buf(nLoop))
                Next

                Dim sti As String
                sti = Hex(Helpers.VolumeSerial)
                sti = sti.ToUpper()
                Helpers.PadText(sti, Helpers.DecodeString("1"), 8)
                If sti = s00 Then

                    Dim s01 As String
                    s01 = Helpers.DecodeString("")
                    ' Bytes 73 to 76 hold a four-character status code. One value forces trial
                    ' mode, a second leaves everything as it is, and any other value goes on to
                    ' the dated checks.
                    For nLoop = 73 To 76
                        s01 = s01 & Chr(buf(nLoop))
                    Next

                    If s01 = Helpers.DecodeString("\]^_") Then

                        Helpers.TrialMode = True
                        Helpers.LicenseValid = False

                    ElseIf s01 = Helpers.DecodeString("4567") Then

                    Else

                        Dim s02 As String
                        ' Bytes 62 to 64 must match a fixed marker before the two dates are
                        ' trusted. Otherwise the licence is marked invalid.
                        s02 = Chr(buf(62)) & Chr(buf(63)) & Chr(buf(64))
                        If s02 = Helpers.DecodeString("MO=") Then

                            Dim s03 As String
                            s03 = Helpers.DecodeString("")
                            ' Bytes 30 to 33 and 86 to 89 are four hex digits each, read as OLE
                            ' Automation day numbers. Now.ToOADate is rounded to whole days when
                            ' it is assigned to an Integer.
                            For nLoop = 30 To 33
                                s03 = s03 & Chr(buf(nLoop))
                            Next
                            Dim lCodeDate As Integer
                            lCodeDate = Helpers.HexToInteger(s03)
                            Dim lToday As Integer
                            lToday = Now.ToOADate

                            Dim s04 As String
                            s04 = Helpers.DecodeString("")
                            For nLoop = 86 To 89
                                s04 = s04 & Chr(buf(nLoop))
                            Next
                            Dim lCodeLast As Integer
                            lCodeLast = Helpers.HexToInteger(s04)

                            ' Worked case: lCodeDate 44800 and today 45000 give 200 > 90. If
                            ' lCodeLast is 44950, it is newer and 50 days old, so nothing happens.
                            ' If lCodeLast is 44900, it is 100 days old and an update runs. A
                            ' lCodeLast at or before lCodeDate always updates.
                            If lToday - lCodeDate > 90 Then

                                Dim bUpd As Boolean
                                bUpd = False

                                If lCodeLast > lCodeDate Then
                                    If lToday - lCodeLast > 90 Then
                                        bUpd = True
                                    End If
                                Else
                                    bUpd = True
                                End If

                                If bUpd = True Then
                                    ApplyLicenseKey(s01, sti, L1, buf)
                                End If

                            Else

                                ' Within the 90 days, an update is forced only when the stored
                                ' date lies after today.
                                If lCodeDate > lToday Then

                                    ApplyLicenseKey(s01, sti, L1, buf)

                                End If

                            End If

                        Else
                            Helpers.LicenseValid = False
                            _licenseValid = False
                        End If
                    End If
                Else
                    Helpers.LicenseValid = False
                    _licenseValid = False
                End If
            Else
                Helpers.LicenseValid = False
                _licenseValid = False
            End If
        End If

        ' Final outcome: an invalid licence that is not in trial mode shows the error dialog, and
        ' an invalid one in trial mode resets the viewer. Both calls go through Invoke when called
        ' from the timer thread.
        If Helpers.LicenseValid = False Then
            If Helpers.TrialMode = False Then
                If Me.InvokeRequired Then
                    Dim html As New VoidDelegate(AddressOf ShowErrorDialog)
                    Me.Invoke(html)
                Else
                    ShowErrorDialog()
                End If
            Else
                If Me.InvokeRequired Then
                    Dim htmd As New VoidDelegate(AddressOf ResetViewer2)
                    Me.Invoke(htmd)
                Else
                    ResetViewer2()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Decrypts an updated status for the current key and writes it into the licence bytes passed
    ''' ByRef. szCode is the current status code, szSerial the padded volume-serial hex, and szLKey
    ''' the 25-character key.
    ''' </summary>
    Private Sub ApplyLicenseKey(ByVal szCode As String, ByVal szSerial As String, ByVal szLKey As String, ByRef bD() As Byte)

        Dim fSuccess As Boolean
        Dim lic As New Helpers.Decryptor(2)

        Dim Dat0 As String
        Dim temStr As String
        Dim szDay As String
        Dim nLoop As Integer
        Dim lNowDate As Integer
        Dim szNowDate As String

        Dat0 = Helpers.DecodeString("")
        temStr = Helpers.DecodeString("")

        ' The ciphertext is the key followed by a hash of the status code plus serial, so the
        ' result depends on all three inputs.
        Dat0 = Helpers.HashText(szCode & szSerial)
        Dat0 = szLKey & Dat0

        fSuccess = lic.Decrypt(Dat0, temStr)

        If fSuccess = True Then

            ' A usable plaintext is exactly 11 characters and starts with the current code.
            ' Characters 4 to 7 are the new code and 8 to 10 a day field. Any other length or
            ' prefix changes nothing and writes nothing.
            If temStr.Length = 11 And temStr.Substring(0, 4) = szCode Then

                Dim sCode As String
                sCode = temStr.Substring(4, 4)
                szDay = temStr.Substring(8, 3)

                ' One day value shows an informational message, through the custom message box or
                ' through MsgBox depending on Helpers.UseCustomMessageBox.
                If szDay = Helpers.DecodeString("765") Then

                    Dim rfjss As String
                    rfjss = Helpers.DecodeString("\qo""q-w'0r2&y1 .84$24+22@5-ChrF 5C<2DM4J6?C9;F@e" & vbCrLf & vbCrLf & "1NHEXKb^R]T`hefgzV`h]kdZl(^kjyso!hlri&v""""*x $s=")
                    Dim bh00 As String
                    bh00 = Helpers.DecodeString("e""5$2<s(68/66DfA-6:02=7")

                    If Helpers.UseCustomMessageBox = True Then

                        Dim pdp69 As Helpers.DialogOutcome
                        pdp69 = Helpers.ShowMessageBox(Me.Handle, Helpers.DecodeString("MW+`u(!r)"), bh00, rfjss, Helpers.Icons.Information, Helpers.Buttons.OK)

                    Else
                        MsgBox(rfjss, MsgBoxStyle.Information, bh00)
                    End If

                End If

                ' One new code switches to trial mode and resets the viewer directly, without
                ' saving anything.
                If sCode = Helpers.DecodeString("\]^_") Then

                    Helpers.TrialMode = True
                    ResetViewer2()

                Else

                    ' Otherwise the new four-character code replaces bytes 73 to 76 and today's
                    ' date replaces bytes 86 to 89. The timer check then measures the next 90 days
                    ' from today.
                    For nLoop = 73 To 76

                        bD(nLoop) = Asc(sCode.Substring(nLoop - 73, 1))

                    Next


                    lNowDate = Now.ToOADate()

                    ' Only four hex characters are copied, so the day number must have at least
                    ' four hex digits. Today's values, around 45000 (AFC8), have exactly four.
                    szNowDate = Hex(lNowDate)
                    For nLoop = 86 To 89

                        bD(nLoop) = Asc(szNowDate.Substring(nLoop - 86, 1))

                    Next

                    Helpers.WriteLicenseData(bD)

                End If

            End If

        Else

            ' When decryption fails, the stored last-check date is set to today minus 83. Example:
            ' today 45000 stores 44917 (AF75), so the timer check updates again once today − 44917
            ' > 90, that is on day 45008, eight days later.
            Dim lActive As Integer
            lActive = CInt(Now.ToOADate()) - 90 + 7
            Dim szActive As String
            szActive = Hex(lActive)
            For nLoop = 86 To 89

                bD(nLoop) = Asc(szActive.Substring(nLoop - 86, 1))

            Next

            Helpers.WriteLicenseData(bD)

        End If

    End Sub

    ''' <summary>
    ''' Shows the 256 image of the selected entry when that size is selected. Any previous image is
    ''' disposed first, so Helpers.CurrentImage holds at most one bitmap.
    ''' </summary>
    Private Sub ShowPrimaryImage(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim szCRes As String
        szCRes = Helpers.DecodeString("")

        If Helpers.CurrentImage Is Nothing = False Then
            Helpers.CurrentImage.Dispose()
            Helpers.CurrentImage = Nothing
            _previewPictureBox.Image = Nothing
            ReDim Helpers.CurrentImageData(0)
        End If

        If _size256RadioButton.Checked Then

            _previewPictureBox.Visible = False

            ' The picture box stays hidden while the layout is reset and the image reloaded. It is
            ' shown again only after ArrangeImageZoomed has placed it.
            ResetPreviewLayout()

            ' Standard archives read from a sibling file whose path comes from a substitution in
            ' _filePath. Other stream-backed modes read from the already open _fileStream using
            ' _secondaryEntries.
            If _fromStream = True And _loadMode = ArchiveKind.Standard Then
                Dim oklo As FileStream
                Dim bRet As Boolean
                Dim sSelectedFile As String
                Dim buf As Byte()
                sSelectedFile = _filePath.Replace(Helpers.DecodeString("lh"""), Helpers.DecodeString("59;"))
                If My.Computer.FileSystem.FileExists(sSelectedFile) = False Then
                    ResetViewer()
                    Exit Sub
                End If
                oklo = New FileStream(sSelectedFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                If oklo Is Nothing Then
                    ResetViewer()
                    Exit Sub
                End If
                ' Integer.MaxValue in PrimaryOffset marks an entry with no image of this size.
                ' Such an entry resets the viewer.
                If _entries(Helpers.SelectedIndex).PrimaryOffset <> Integer.MaxValue Then

                    buf = New Byte(1023) {}

                    oklo.Seek(_entries(Helpers.SelectedIndex).PrimaryOffset, SeekOrigin.Begin)
                    ' The first 1 KB at the offset must start with the ASCII bytes "CMMM" before
                    ' either parser is tried.
                    oklo.Read(buf, 0, &H400)

                    If buf(0) = Asc("C"c) And buf(1) = Asc("M"c) And buf(2) = Asc("M"c) And buf(3) = Asc("M"c) Then

                        Dim imgInfo As ImageInfo

                        ' _useAlternateDecoder selects between the two header parsers. Both fill
                        ' imgInfo with the data offset, size, checksums and names used below.
                        If _useAlternateDecoder = False Then
                            bRet = ParseDirectoryEntry(buf, 0, _entries(Helpers.SelectedIndex).PrimaryOffset, imgInfo)
                        Else
                            bRet = ParseShortEntry(buf, 0, _entries(Helpers.SelectedIndex).PrimaryOffset, imgInfo)
                        End If

                        If bRet = False Then
                            oklo.Close()
                            ResetViewer()
                            Exit Sub
                        End If


                        ' The same open stream is passed on, so it is closed only after loading
                        ' finishes or fails.
                        Helpers.CurrentImage = LoadImageFromFile(sSelectedFile, imgInfo.DataOffset, imgInfo.DataSize, oklo)

                        If Helpers.CurrentImage Is Nothing Then

                            If _resultsTitleLabel.Text <> Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C") Then
                                _resultsTitleLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C")
                            End If
                            _resultsListBox.Items.Clear()
                            oklo.Close()
                            ResetViewer()
                            Exit Sub

                        End If

                        _noPreviewLabel.Visible = False
                        _previewPictureBox.Image = Helpers.CurrentImage
                        ' The zoom resets to 1 for each newly shown image before the zoom buttons
                        ' are refreshed.
                        _zoomFactor = 1
                        UpdateZoomButtons2()

                        UpdateZoomButtons()

                        If _resultsTitleLabel.Text <> Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C") Then
                            _resultsTitleLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C")
                        End If

                        _resultsListBox.Items.Clear()
                        _resultsListBox.Items.Add(Helpers.DecodeString("Ptxr.XT1L3") & Hex(_entries(Helpers.SelectedIndex).EntryHash))
                        _resultsListBox.Items.Add(Helpers.DecodeString("d-%$'-!-=)-1+B<B:0GbI") & imgInfo.Identifier)
                        _resultsListBox.Items.Add(Helpers.DecodeString("]Nl%n?/J1") & Hex(imgInfo.DataChecksum))
                        _resultsListBox.Items.Add(Helpers.DecodeString("]Nl%n@/J1") & Hex(imgInfo.HeaderChecksum))
                        _resultsListBox.Items.Add(Helpers.DecodeString("Quys/bvx3N5") & imgInfo.Extension)

                        oklo.Close()

                        ' ResolveSelectedPath also appends the stored path lines to the results
                        ' list, after the entry details added above.
                        szCRes = ResolveSelectedPath(0, True)

                        If _exportMetadata = True Then
                            Helpers.ExportRecord.TargetId = Helpers.CurrentTarget.Id
                            Dim iCreateDate As Int64
                            ' The timestamp is rebuilt as a 64-bit FILETIME: HighPart × 256⁴ (2³²)
                            ' plus LowPart. For example, HighPart 1 and LowPart 5 give 4294967301
                            ' ticks of 100 ns.
                            iCreateDate = CLng(_entries(Helpers.SelectedIndex).Timestamp.LowPart) + CLng(_entries(Helpers.SelectedIndex).Timestamp.HighPart) * 256 * 256 * 256 * 256
                            Helpers.ExportRecord.CreatedUtc = DateTime.FromFileTime(iCreateDate).ToUniversalTime
                            Helpers.ExportRecord.CreatedOADate = Helpers.ExportRecord.CreatedUtc.ToOADate
                            Helpers.ExportRecord.EntryHash = Hex(_entries(Helpers.SelectedIndex).EntryHash)
                            ' Missing names are replaced instead of copied, so the export record
                            ' never takes Nothing from imgInfo.
                            If imgInfo.Extension <> Nothing Then
                                Helpers.ExportRecord.Extension = imgInfo.Extension
                            Else
                                Helpers.ExportRecord.Extension = Helpers.DecodeString("")
                            End If
                            If imgInfo.Identifier <> Nothing Then
                                Helpers.ExportRecord.Identifier = imgInfo.Identifier
                            Else
                                Helpers.ExportRecord.Identifier = Helpers.DecodeString("")
                            End If
                            If Helpers.CurrentImage Is Nothing Then
                                Helpers.ExportRecord.Width = 0
                                Helpers.ExportRecord.Height = 0
                            Else
                                Helpers.ExportRecord.Width = Helpers.CurrentImage.Width
                                Helpers.ExportRecord.Height = Helpers.CurrentImage.Height
                                Helpers.ExportRecord.ImageData = ((Helpers.CurrentImageData))
                            End If
                            Helpers.ExportRecord.DataOffset = imgInfo.DataOffset
                            Helpers.ExportRecord.DataChecksum = Hex(imgInfo.DataChecksum)
                            Helpers.ExportRecord.HeaderChecksum = Hex(imgInfo.HeaderChecksum)
                            Helpers.ExportRecord.SourcePath = szCRes
                        End If

                    Else

                        oklo.Close()
                        ResetViewer()
                        Exit Sub

                    End If

                Else

                    oklo.Close()
                    ResetViewer()
                    Exit Sub

                End If

                oklo.Close()

            ElseIf _fromStream Then
                ' No file path is passed here. The image is loaded from _fileStream at the offset
                ' and size stored for the selected entry, and that shared stream is not closed.
                Helpers.CurrentImage = LoadImageFromFile(Helpers.DecodeString(""), _secondaryEntries(Helpers.SelectedIndex).DataOffset, _secondaryEntries(Helpers.SelectedIndex).DataSize, _fileStream)
                If Helpers.CurrentImage Is Nothing Then

                    If _resultsTitleLabel.Text <> Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C") Then
                        _resultsTitleLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C")
                    End If
                    _resultsListBox.Items.Clear()
                    ResetViewer()
                    Exit Sub
                End If

                _noPreviewLabel.Visible = False
                _previewPictureBox.Image = Helpers.CurrentImage
                _zoomFactor = 1
                UpdateZoomButtons2()

                UpdateZoomButtons()

                If _resultsTitleLabel.Text <> Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C") Then
                    _resultsTitleLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C")
                End If
                _resultsListBox.Items.Clear()
                ' Entries read this way have no entry hash or extension line, only the identifier
                ' and the two checksums.
                _resultsListBox.Items.Add(Helpers.DecodeString("d-%$'-!-=)-1+B<B:0GbI") & _secondaryEntries(Helpers.SelectedIndex).Identifier)
                _resultsListBox.Items.Add(Helpers.DecodeString("]Nl%n?/J1") & Hex(_secondaryEntries(Helpers.SelectedIndex).DataChecksum))
                _resultsListBox.Items.Add(Helpers.DecodeString("]Nl%n@/J1") & Hex(_secondaryEntries(Helpers.SelectedIndex).HeaderChecksum))
                szCRes = ResolveSelectedPath(0, True)

            End If

            ArrangeImageZoomed()

            _previewPictureBox.Visible = True

        End If

    End Sub

    ''' <summary>
    ''' Same flow as ShowPrimaryImage for the 1024 size, using SecondaryOffset and a different path
    ''' substitution to reach the sibling file.
    ''' </summary>
    Private Sub ShowSecondaryImage(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim szCRes As String
        szCRes = Helpers.DecodeString("")

        If Helpers.CurrentImage Is Nothing = False Then
            Helpers.CurrentImage.Dispose()
            Helpers.CurrentImage = Nothing
            _previewPictureBox.Image = Nothing
            ReDim Helpers.CurrentImageData(0)
        End If

        If _size1024RadioButton.Checked Then

            _previewPictureBox.Visible = False

            ResetPreviewLayout()

            If _fromStream = True And _loadMode = ArchiveKind.Standard Then
                Dim oklo As FileStream
                Dim bRet As Boolean
                Dim sSelectedFile As String
                Dim buf As Byte()
                sSelectedFile = _filePath.Replace(Helpers.DecodeString("lh"""), Helpers.DecodeString("558;"))
                If My.Computer.FileSystem.FileExists(sSelectedFile) = False Then
                    ResetViewer()
                    Exit Sub
                End If
                oklo = New FileStream(sSelectedFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                If oklo Is Nothing Then
                    ResetViewer()
                    Exit Sub
                End If
                If _entries(Helpers.SelectedIndex).SecondaryOffset <> Integer.MaxValue Then

                    buf = New Byte(1023) {}

                    oklo.Seek(_entries(Helpers.SelectedIndex).SecondaryOffset, SeekOrigin.Begin)
                    oklo.Read(buf, 0, &H400)

                    If buf(0) = Asc("C"c) And buf(1) = Asc("M"c) And buf(2) = Asc("M"c) And buf(3) = Asc("M"c) Then

                        Dim imgInfo As ImageInfo

                        If _useAlternateDecoder = False Then
                            bRet = ParseDirectoryEntry(buf, 0, _entries(Helpers.SelectedIndex).SecondaryOffset, imgInfo)
                        Else
                            bRet = ParseShortEntry(buf, 0, _entries(Helpers.SelectedIndex).SecondaryOffset, imgInfo)
                        End If

                        If bRet = False Then
                            oklo.Close()
                            ResetViewer()
                            Exit Sub
                        End If


                        Helpers.CurrentImage = LoadImageFromFile(sSelectedFile, imgInfo.DataOffset, imgInfo.DataSize, oklo)

                        ' When loading fails, this branch does not return. The path lookup and the
                        ' export block below still run, and the export record then gets width and
                        ' height 0 and no image data.
                        If Helpers.CurrentImage Is Nothing Then

                            If _resultsTitleLabel.Text <> Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C") Then
                                _resultsTitleLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C")
                            End If
                            _resultsListBox.Items.Clear()
                            oklo.Close()
                            ResetViewer()

                        Else

                            _noPreviewLabel.Visible = False
                            _previewPictureBox.Image = Helpers.CurrentImage
                            _zoomFactor = 1
                            UpdateZoomButtons2()

                            UpdateZoomButtons()

                            If _resultsTitleLabel.Text <> Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C") Then
                                _resultsTitleLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C")
                            End If

                            _resultsListBox.Items.Clear()
                            _resultsListBox.Items.Add(Helpers.DecodeString("Ptxr.XT1L3") & Hex(_entries(Helpers.SelectedIndex).EntryHash))
                            _resultsListBox.Items.Add(Helpers.DecodeString("d-%$'-!-=)-1+B<B:0GbI") & imgInfo.Identifier)
                            _resultsListBox.Items.Add(Helpers.DecodeString("]Nl%n?/J1") & Hex(imgInfo.DataChecksum))
                            _resultsListBox.Items.Add(Helpers.DecodeString("]Nl%n@/J1") & Hex(imgInfo.HeaderChecksum))
                            _resultsListBox.Items.Add(Helpers.DecodeString("Quys/bvx3N5") & imgInfo.Extension)

                            oklo.Close()

                        End If

                        szCRes = ResolveSelectedPath(0, True)

                        If _exportMetadata = True Then
                            Helpers.ExportRecord.TargetId = Helpers.CurrentTarget.Id
                            Dim iCreateDate As Int64
                            iCreateDate = CLng(_entries(Helpers.SelectedIndex).Timestamp.LowPart) + CLng(_entries(Helpers.SelectedIndex).Timestamp.HighPart) * 256 * 256 * 256 * 256
                            Helpers.ExportRecord.CreatedUtc = DateTime.FromFileTime(iCreateDate).ToUniversalTime
                            Helpers.ExportRecord.CreatedOADate = Helpers.ExportRecord.CreatedUtc.ToOADate
                            Helpers.ExportRecord.EntryHash = Hex(_entries(Helpers.SelectedIndex).EntryHash)
                            If imgInfo.Extension <> Nothing Then
                                Helpers.ExportRecord.Extension = imgInfo.Extension
                            Else
                                Helpers.ExportRecord.Extension = Helpers.DecodeString("")
                            End If
                            If imgInfo.Identifier <> Nothing Then
                                Helpers.ExportRecord.Identifier = imgInfo.Identifier
                            Else
                                Helpers.ExportRecord.Identifier = Helpers.DecodeString("")
                            End If
                            If Helpers.CurrentImage Is Nothing Then
                                Helpers.ExportRecord.Width = 0
                                Helpers.ExportRecord.Height = 0
                            Else
                                Helpers.ExportRecord.Width = Helpers.CurrentImage.Width
                                Helpers.ExportRecord.Height = Helpers.CurrentImage.Height
                                Helpers.ExportRecord.ImageData = ((Helpers.CurrentImageData))
                            End If
                            Helpers.ExportRecord.DataOffset = imgInfo.DataOffset
                            Helpers.ExportRecord.DataChecksum = Hex(imgInfo.DataChecksum)
                            Helpers.ExportRecord.HeaderChecksum = Hex(imgInfo.HeaderChecksum)
                            Helpers.ExportRecord.SourcePath = szCRes
                        End If

                    Else

                        oklo.Close()
                        ResetViewer()
                        Exit Sub

                    End If

                Else

                    oklo.Close()
                    ResetViewer()
                    Exit Sub

                End If

                oklo.Close()

            ElseIf _fromStream Then
                Helpers.CurrentImage = LoadImageFromFile(Helpers.DecodeString(""), _secondaryEntries(Helpers.SelectedIndex).DataOffset, _secondaryEntries(Helpers.SelectedIndex).DataSize, _fileStream)
                If Helpers.CurrentImage Is Nothing Then

                    If _resultsTitleLabel.Text <> Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C") Then
                        _resultsTitleLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C")
                    End If
                    _resultsListBox.Items.Clear()
                    ResetViewer()
                    Exit Sub
                End If

                _noPreviewLabel.Visible = False
                _previewPictureBox.Image = Helpers.CurrentImage
                _zoomFactor = 1
                UpdateZoomButtons2()

                UpdateZoomButtons()

                If _resultsTitleLabel.Text <> Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C") Then
                    _resultsTitleLabel.Text = Helpers.DecodeString("i!)#""4&&>s-;4*Di0@.7;C")
                End If
                _resultsListBox.Items.Clear()
                _resultsListBox.Items.Add(Helpers.DecodeString("d-%$'-!-=)-1+B<B:0GbI") & _secondaryEntries(Helpers.SelectedIndex).Identifier)
                _resultsListBox.Items.Add(Helpers.DecodeString("]Nl%n?/J1") & Hex(_secondaryEntries(Helpers.SelectedIndex).DataChecksum))
                _resultsListBox.Items.Add(Helpers.DecodeString("]Nl%n@/J1") & Hex(_secondaryEntries(Helpers.SelectedIndex).HeaderChecksum))
                szCRes = ResolveSelectedPath(0, True)

            End If

            ArrangeImageZoomed()

            _previewPictureBox.Visible = True

        End If

    End Sub

    ''' <summary>
    ''' Looks up the stored source path of the selected list-view item and returns it. For Protected
    ''' and Packed archives no lookup is made. When fUpdateResultsBox is True, it also appends
    ''' labelled path lines, or a not-found or error line, to the results list.
    ''' </summary>
    Private Function ResolveSelectedPath(ByVal SelectedItemsIndex As Integer, ByVal fUpdateResultsBox As Boolean) As String

        Dim StrRet As String
        StrRet = Helpers.DecodeString("")

        If _loadMode <> ArchiveKind.[Protected] And _loadMode <> ArchiveKind.Packed Then

            Dim fSuccess As Boolean
            Dim csm As New ArchiveReader
            Dim cst As ArchiveReader.ActivationResult
            cst = New ArchiveReader.ActivationResult
            Dim vstr As String

            ' The reader is opened with the key text reversed. GetKeyText and ReverseString have
            ' to stay paired here, as in UpdateActionButtons.
            vstr = GetKeyText()
            vstr = ReverseString(vstr)

            fSuccess = csm.Open(vstr)
            If fSuccess = True Then

                fSuccess = csm.GetActivation(_databasePath, 0, True, cst)
                If fSuccess = True Then

                    ' Only the activation record for _databasePath supplies the id used to look up
                    ' the item's text. A failed lookup or a Nothing result both yield the empty
                    ' return value.
                    fSuccess = csm.LookupPath(cst.Id, _entriesListView.SelectedItems(SelectedItemsIndex).Text, StrRet)
                    If fSuccess = False Then
                        StrRet = Helpers.DecodeString("")
                    Else

                        If StrRet Is Nothing Then
                            StrRet = Helpers.DecodeString("")
                        End If

                    End If

                    If fUpdateResultsBox = True Then

                        If StrRet <> Helpers.DecodeString("") Then

                            ' A path holding the marker character is split into file name and
                            ' directory lines. Otherwise the whole string is shown with a fixed
                            ' second line.
                            If StrRet.Contains(Helpers.DecodeString("]")) = True Then

                                _resultsListBox.Items.Add(Helpers.DecodeString("g +-v6""&*$.""/(?ZA"))
                                _resultsListBox.Items.Add(Helpers.DecodeString("""#") & System.IO.Path.GetFileName(StrRet))
                                _resultsListBox.Items.Add(Helpers.DecodeString("g +-v6(,! 4*11?ZA"))
                                _resultsListBox.Items.Add(Helpers.DecodeString("""#") & System.IO.Path.GetDirectoryName(StrRet))

                            Else

                                _resultsListBox.Items.Add(Helpers.DecodeString("g +-v6""&*$.""/(?ZA"))
                                _resultsListBox.Items.Add(Helpers.DecodeString("""#") & StrRet)
                                _resultsListBox.Items.Add(Helpers.DecodeString("g +-v6(,! 4*11?ZA"))
                                _resultsListBox.Items.Add(Helpers.DecodeString("+, ""/'vu'+y"))

                            End If

                        Else
                            _resultsListBox.Items.Add(Helpers.DecodeString("p)46$?+/3-7+81HcJ>@ME98EI<"))
                        End If

                    End If

                Else

                    StrRet = Helpers.DecodeString("")
                    If fUpdateResultsBox = True Then
                        _resultsListBox.Items.Add(Helpers.DecodeString("q*57%@,04.8,92IdK?AGOB7GH>>"))
                    End If

                End If

            End If

            ' The reader is closed on every outcome, including a failed Open, before the function
            ' returns.
            If csm.IsOpen = True Then csm.Close()

        End If

        Return StrRet

    End Function

    ''' <summary>
    ''' Scrolling moves the image opposite to the scroll value. A value of 120 puts its left edge at
    ''' −120 inside the panel.
    ''' </summary>
    Private Sub SyncImageLeft(ByVal sender As Object, ByVal e As System.EventArgs)
        _previewPictureBox.Left = (0 - _horizontalScrollBar.Value)
    End Sub

    Private Sub SyncImageTop(ByVal sender As Object, ByVal e As System.EventArgs)
        _previewPictureBox.Top = (0 - _verticalScrollBar.Value)
    End Sub

    ''' <summary>
    ''' Copies each toolbar button's enabled state to its menu item, so it must run after the
    ''' buttons themselves are updated.
    ''' </summary>
    Private Sub UpdateNavButtonStates()

        _firstMenuItem.Enabled = _firstButton.Enabled
        _previousMenuItem.Enabled = _previousButton.Enabled
        _nextMenuItem.Enabled = _nextButton.Enabled
        _lastMenuItem.Enabled = _lastButton.Enabled
        _gotoMenuItem.Enabled = _gotoButton.Enabled

    End Sub

    ''' <summary>
    ''' Enables Add and Remove for the current selection, based on list colours for a
    ''' multi-selection or on a database lookup for a single entry. The lookup uses the EntryHash
    ''' and Width that a size handler last stored in Helpers.ExportRecord.
    ''' </summary>
    Private Sub UpdateActionButtons()
        If _exportMetadata = False Or _isScanning = True Then
            _addRecordButton.Enabled = False
            _removeRecordButton.Enabled = False
            _stopMenuItem.Enabled = False
            Exit Sub
        End If

        Dim fSuccess As Boolean
        Dim vstr As String

        vstr = GetKeyText()
        vstr = ReverseString(vstr)

        _addRecordButton.Text = Helpers.DecodeString("Nrs0*&3fz++/2")
        _removeRecordButton.Text = Helpers.DecodeString("dx&)1!8$1/.=p)559<")

        ' A running operation, shown by an enabled Stop button, disables both record buttons.
        _stopMenuItem.Enabled = _stopButton.Enabled

        If _stopMenuItem.Enabled = True Then
            _addRecordButton.Enabled = False
            _removeRecordButton.Enabled = False
            Exit Sub
        End If

        If Helpers.SelectedIndex = -1 Then
            _addRecordButton.Enabled = False
            _removeRecordButton.Enabled = False
            Exit Sub
        End If

        ' With several items selected, the list colours decide. Black or one named colour enables
        ' Add only, red enables Remove only. A mix, or neither colour, enables both.
        If _entriesListView.SelectedItems.Count > 1 Then

            Dim fErrorPresent As Boolean
            Dim fBlackPresent As Boolean

            fErrorPresent = False
            fBlackPresent = False

            Dim lvi As ListViewItem
            For Each lvi In _entriesListView.SelectedItems
                If lvi.ForeColor.Name = Helpers.DecodeString("atzq""+dv/,") Or lvi.ForeColor = Color.Black Then
                    fBlackPresent = True
                ElseIf lvi.ForeColor = Color.Red Then
                    fErrorPresent = True
                End If
            Next

            If fBlackPresent = True And fErrorPresent = False Then
                _addRecordButton.Enabled = True
                _removeRecordButton.Enabled = False
            ElseIf fBlackPresent = False And fErrorPresent = True Then
                _addRecordButton.Enabled = False
                _removeRecordButton.Enabled = True
            Else
                _addRecordButton.Enabled = True
                _removeRecordButton.Enabled = True
            End If

            Exit Sub

        End If

        Dim csm As New ArchiveReader
        Dim cst As ArchiveReader.ActivationInfo
        cst = New ArchiveReader.ActivationInfo

        fSuccess = csm.Open(vstr)
        ' When Open fails, export is turned off and the controls are reset. A database error or
        ' any other failure status leaves the method. Only a missing database carries on to the
        ' lookup.
        If fSuccess = False Then

            _exportMetadata = False
            ResetControls()

            If csm.Status = ArchiveReader.ActivationStatus.DatabaseError Then
                Helpers.ShowDatabaseError(csm.LastError, Me.Handle, Helpers.DecodeString("Rp)rtt,z6\/0.2"))
                _addRecordButton.Enabled = False
                _removeRecordButton.Enabled = False
                csm = Nothing
                Exit Sub
            ElseIf csm.Status = ArchiveReader.ActivationStatus.NoDatabase Then
                'Bypass
            Else
                Helpers.ShowDatabaseFailure()
                _addRecordButton.Enabled = False
                _removeRecordButton.Enabled = False
                Exit Sub
            End If

        End If

        If _loadMode = ArchiveKind.Packed Then
            _addRecordButton.Enabled = False
            _removeRecordButton.Enabled = False
            If csm.IsOpen = True Then csm.Close()
            csm = Nothing
            Exit Sub
        End If

        ' Finding the record enables Remove only, and not finding it (status NotFound) enables Add
        ' only. For Standard archives, the label also names the size that is selected. Any other
        ' failure shows the database error and disables both.
        fSuccess = csm.FindRecord(Helpers.ExportRecord.EntryHash, Helpers.ExportRecord.Width, Helpers.CurrentTarget.Id, Helpers.ExportRecord.RecordId, False, cst)
        If fSuccess = True Then

            _addRecordButton.Enabled = False
            _removeRecordButton.Enabled = True

            If _loadMode = ArchiveKind.Standard Then
                If _size32RadioButton.Checked Then
                    _removeRecordButton.Text = Helpers.DecodeString("r+47?/Fz6H4K__N(=KD:T@MKJY1EQQUX")
                ElseIf _size96RadioButton.Checked Then
                    _removeRecordButton.Text = Helpers.DecodeString("r+47?/Fz6H4KecN(=KD:T@MKJY1EQQUX")
                ElseIf _size256RadioButton.Checked Then
                    _removeRecordButton.Text = Helpers.DecodeString("s,58@0G 7I5L_ceP*?MF<VBOML[3GSSWZ")
                ElseIf _size1024RadioButton.Checked Then
                    _removeRecordButton.Text = Helpers.DecodeString("t-69A1H!8J6M__beR,AOH>XDQON]5IUUY\")
                End If
            End If

        ElseIf csm.Status = ArchiveReader.ActivationStatus.NotFound Then

            _addRecordButton.Enabled = True
            _removeRecordButton.Enabled = False

            If _loadMode = ArchiveKind.Standard Then
                If _size32RadioButton.Checked Then
                    _addRecordButton.Text = Helpers.DecodeString("\%&>r.@,CWWF 5C<2LFBO';GGKN")
                ElseIf _size96RadioButton.Checked Then
                    _addRecordButton.Text = Helpers.DecodeString("\%&>r.@,C][F 5C<2LFBO';GGKN")
                ElseIf _size256RadioButton.Checked Then
                    _addRecordButton.Text = Helpers.DecodeString("]&'?s/A-DW[]H""7E>4NHDQ)=IIMP")
                ElseIf _size1024RadioButton.Checked Then
                    _addRecordButton.Text = Helpers.DecodeString("^'(@t0B.EWWZ]J$9G@6PJFS+?KKOR")
                End If
            End If

        Else

            Helpers.ShowDatabaseFailure()
            _addRecordButton.Enabled = False
            _removeRecordButton.Enabled = False
            If csm.IsOpen = True Then csm.Close()
            csm = Nothing
            Exit Sub

        End If

        ' Every path that reaches the reader closes it if it is open, except the early return
        ' after a database error.
        If csm.IsOpen = True Then csm.Close()

        csm = Nothing

    End Sub

    ''' <summary>
    ''' A Help cursor turns a click into the help dialog instead of a drag start. Any other left
    ''' click starts a drag on each axis whose scroll bar is visible.
    ''' </summary>
    Private Sub HandleImageMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        If _previewPictureBox.Cursor() = Cursors.Help Then

            Dim hRRH As Integer
            hRRH = 0

            Dim EX As HelpForm
            EX = My.Forms.HelpForm

            EX.MessageLabel.Text = Helpers.DecodeString("?TVaj`cWi]Zmr\bmkh^wr b""fsu$'wo*$tr.'u""wv-zz71&4-#0$-1O" & vbCrLf & vbCrLf & "$;BI21?MMCDCRAGU<JAYNUUi^VTZH\NeLZQibQgWnh]kdZg[dhpy`ne""ymj""z(xp+%u(!r$s!%-D" & vbCrLf & vbCrLf & "r)'1?9.,C27,32I8CLFBCPB8J@?VBLPZTIG^[NTKW`ed[biRQ_m`ck[rla_vej_fe!d!$ixhopsys-w(0- ,!54+20:-076)N" & vbCrLf & vbCrLf & " 4?A/JCEAE9HQ;A?@@NBLS[TK]IXaVNd^SaZP]QZ^f""pOfmt]\jxqviuek$gk $noy,&vt""1,+""(""71&$;027-44B*>>?;;AJ26>BK^")

            ' Unregistered users get the registration text appended. Registered users get a dialog
            ' 30 pixels shorter, 150 instead of 180.
            If Helpers.IsRegistered = False Then
                EX.MessageLabel.Text = EX.MessageLabel.Text & Helpers.DecodeString(vbCrLf & vbCrLf) & Helpers.RegistrationText
            Else
                hRRH = -30
            End If

            ' While scroll bars are shown, the dialog sits 20 pixels inside the preview panel
            ' instead of at the click point, which may lie in a scrolled-away area.
            If _horizontalScrollBar.Visible = True Or _verticalScrollBar.Visible = True Then
                EX.Left = (Me.Left + _previewGroupBox.Left + _previewPanel.Left + 20)
                EX.Top = (Me.Top + _previewGroupBox.Top + _previewPanel.Top + 20)
            Else
                EX.Left = (Me.Left + _previewGroupBox.Left + _previewPanel.Left + e.X)
                EX.Top = (Me.Top + _previewGroupBox.Top + _previewPanel.Top + e.Y)
            End If

            EX.Height = 180 + hRRH

            ' The cursor is reset before the modal dialog opens, so the Help cursor does not stay
            ' active after the dialog closes.
            ResetCursor()

            EX.ShowDialog()
            EX = Nothing

            Exit Sub

        End If

        ' e.Button already names the logical button, so with swapped buttons too the left
        ' (primary) one drags.
        If My.Computer.Mouse.ButtonsSwapped = False Then

            ' The drag start point is recorded in picture-box coordinates, one axis per visible
            ' scroll bar. A drag that starts while no scroll bar is visible sets no flags.
            If e.Button = MouseButtons.Left Then
                If _horizontalScrollBar.Visible = True Then
                    _dragHorizontal = True
                    _dragStartX = e.Location.X
                End If
                If _verticalScrollBar.Visible = True Then
                    _dragVertical = True
                    _dragStartY = e.Location.Y
                End If
            End If

        Else

            If e.Button = MouseButtons.Left Then
                If _horizontalScrollBar.Visible = True Then
                    _dragHorizontal = True
                    _dragStartX = e.Location.X
                End If
                If _verticalScrollBar.Visible = True Then
                    _dragVertical = True
                    _dragStartY = e.Location.Y
                End If
            End If

        End If

    End Sub

End Class
End Namespace
