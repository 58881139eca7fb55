Imports App.Viewer.Helpers

Namespace App.Viewer
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    Private Sub LoadEntries()
        ' This method does the necessary tasks to load a '.dbs' file again.
        Dim showProgress As Boolean, entryIndex%, offset%, size%, progress%
        showProgress = False
        GZ = 0 ' Will count all the thumbs present in the '.dbs' file.
        _firstLoadedIndex = 0
        FI = 0 ' Will position itself at the initialization of the file.
        _fileStream.Seek(FI, IO.SeekOrigin.Begin)
        ReDim BL(4095)
        _fileStream.Read(BL, 0, 4096)
        If BL(0) <> 73 Or BL(1) <> 77 Or BL(2) <> 77 Or BL(3) <> 77 Then
            ' If we didn't encounter an "IMMM" data block, that means we have
            ' an invalid '.dbs' file.
            Call ClearState()
            Exit Sub
        End If
        ' Else we proceed and read all informations in that file.
        FI = FI + 4 ' Will let us iterate through the file.
        offset = 4 ' Will allow us to move the offset mark inside the BL() byte array by increasing its position.
        ' Now let's locate the total size of that data block.
        size = BL(FI) + BL(FI + 1) * 256 + BL(FI + 2) * 256 * 256 + (BL(FI + 3) And 127) * 256 * 256 * 256
        size = size - (size Mod 4)
        ' Now let's save the total amount of available thumbnails.
        _entryCount = BL(FI + 8) + BL(FI + 9) * 256 + BL(FI + 10) * 256 * 256 + (BL(FI + 11) And 127) * 256 * 256 * 256
        ' Now let's position that pointer at the next block.
        FI = FI + size
        offset = offset + size ' We do the same for the byte array.
        If offset + 39 > BL.Length - 1 AndAlso FI <= _fileStream.Length - 40 Then
            ' The next block lies beyond the current buffer, so we read it from the '.dbs' file.
            offset = 0
            If _fileStream.Length - FI < 4096 Then
                size = _fileStream.Length - FI - 1
            Else
                size = 4095
            End If
            ReDim BL(size)
            _fileStream.Seek((FI), IO.SeekOrigin.Begin)
            _fileStream.Read(BL, 0, size + 1)
        End If
        If _entryCount = 0 Then Exit Sub
        If _entryCount >= 200 Then
            ' Will allow us to display the operation status in case of a long reading.
            showProgress = True
            ABK.Text = XXX("Y""ptz%z4^) ""6")
            ABK.Left = 178
            ABK.Top = 18
            ABK.Visible = True
            Call PositionPopup(1)
            ABJ.Value = 0
            ABJ.Visible = True
        End If
        ReDim _entries(63)
        ABE.BeginUpdate()
        If BW Then
            ABE.EndUpdate()
            If showProgress Then ABK.Visible = False : ABJ.Visible = False
            Exit Sub
        End If
        Do While FI <= _fileStream.Length - 40
            Dim hashValue As ULong
            hashValue = BL(offset) + (CULng(BL(offset + 1)) << 8) + (CULng(BL(offset + 2)) << 16) _
            + (CULng(BL(offset + 3)) << 24) + (CULng(BL(offset + 4)) << 32) _
            + (CULng(BL(offset + 5)) << 40) _
            + (CULng(BL(offset + 6)) << 48) _
            + (CULng(BL(offset + 7)) << 56)
            If hashValue > 0 Then
                If entryIndex > _entries.Length - 1 Then
                    ReDim Preserve _entries(_entries.Length - 1 + 64)
                End If
                ' Else we setup the pointer hash value
                _entries(entryIndex).A = hashValue
                Dim item As New ListViewItem
                item.Text = Hex(hashValue)
                ABE.Items.Add(item)
                _entries(entryIndex).C = 0
                GZ = GZ + 1 ' Available thumbnails counter.
                If Helpers.BP = False Then
                    If _firstLoadedIndex = 0 Then
                        If GZ >= _initialCount Then
                            _firstLoadedIndex = entryIndex
                        End If
                    End If
                End If
                _entries(entryIndex).H = CType(BL(offset + 8) + BL(offset + 9) * 256 + BL(offset + 10) * 256 * 256 _
                           + CUInt(BL(offset + 11) * 256L * 256L * 256L), UInteger)
                item.SubItems.Add(XXX("2 ") & Hex(_entries(entryIndex).H))
                Try
                Catch ex As Exception
                End Try
                ' Now the other saved time/date stamps.
                _entries(entryIndex).z = BL(offset + 12) + BL(offset + 13) * 256 + BL(offset + 14) * 256 * 256 + (BL(offset + 15) And 127) * 256 * 256 * 256
                If _entries(entryIndex).z = Integer.MaxValue Then
                    item.SubItems.Add(XXX("."))
                Else
                    item.SubItems.Add(XXX("2 ") & Hex(_entries(entryIndex).z))
                End If
                _entries(entryIndex).E = BL(offset + 16) + BL(offset + 17) * 256 + BL(offset + 18) * 256 * 256 + (BL(offset + 19) And 127) * 256 * 256 * 256
                If _entries(entryIndex).E = Integer.MaxValue Then
                    item.SubItems.Add(XXX("."))
                Else
                    item.SubItems.Add(XXX("2 ") & Hex(_entries(entryIndex).E))
                End If
                _entries(entryIndex).F = BL(offset + 20) + BL(offset + 21) * 256 + BL(offset + 22) * 256 * 256 + (BL(offset + 23) And 127) * 256 * 256 * 256
                If _entries(entryIndex).F = Integer.MaxValue Then
                    item.SubItems.Add(XXX("."))
                Else
                    item.SubItems.Add(XXX("2 ") & Hex(_entries(entryIndex).F))
                End If
                _entries(entryIndex).G = BL(offset + 24) + BL(offset + 25) * 256 + BL(offset + 26) * 256 * 256 + (BL(offset + 27) And 127) * 256 * 256 * 256
                If _entries(entryIndex).G = Integer.MaxValue Then
                    item.SubItems.Add(XXX("."))
                Else
                    item.SubItems.Add(XXX("2 ") & Hex(_entries(entryIndex).G))
                End If
                entryIndex = entryIndex + 1
            End If
            FI = FI + 32
            offset = offset + 32
            If showProgress Then
                If Int(FI * 100 / _fileStream.Length) > progress Then
                    progress = Int(FI * 100 / _fileStream.Length)
                    ABJ.Value = progress
                End If
            End If
            If offset + 39 > BL.Length - 1 Then
                ' Then we have to read more elements in the '.dbs' file.
                offset = 0
                If _fileStream.Length - FI < 4096 Then
                    size = _fileStream.Length - FI - 1
                Else
                    size = 4095
                End If
                ReDim BL(size)
                _fileStream.Seek((FI), IO.SeekOrigin.Begin)
                _fileStream.Read(BL, 0, size + 1)
            End If
        Loop
        ABE.EndUpdate()
        ' Now the '_VerifyStatus' variable verification.
        Dim title As String
        Dim result As Integer
        title = XXX("O!%&*&+3Z#'!")
        If _entryCount > entryIndex Then
            If _entryCount - entryIndex = 1 Or entryIndex - _entryCount = 1 Then
                _entryCount = entryIndex
            Else
                If Helpers.BI = True Then
                    Dim notes() As String
                    ReDim notes(1)
                    notes(0) = XXX("i-58z-$<13)3A;0.E1593")
                    notes(1) = XXX("h/+-9.0&0,2,A;0.E1593")
                    result = HS(Me.Handle, title, title, XXX(">SQhW]TVjnZ^b\sripw^pd ut!msm'!x*z!r!/""r03y#/$""0:""&=,2(5485/?1H=AK4AEFJFKaT#OWJ?X[CG^TTYZQKVPga]jg`d^ol_k`t[v_lpquqv#sw&pvlyx!ys(u1x!%zD7o& 4<&2?>5<C@3>4HB>K5Am"), _
                                       XXX(""), notes, XXX("dz'05!%)#:$&6$-19"), _
                                       _filePath, Buttons.C, Nothing)
                    If result <> 1 Then
                        ' The user decided to cancel the process.
                        GS = True
                        Call ClearState()
                        Exit Sub
                    Else
                        ' Else we go on.
                        _entryCount = entryIndex
                    End If
                Else
                    Dim message As String
                    message = XXX("]rt$-w""tv/3z#'!8+ 9<028@(,C,98<93C5LAEOB7PS;?V?LPQUQVl" & vbNewLine & _
                                      vbNewLine & _
                                      ",Xed[bifYdZnhdqZggndjrczoqgqmsm'!qs#,sw uP")
                    result = MsgBox(message, MsgBoxStyle.Question + MsgBoxStyle.YesNo, XXX("MW+`u(!r)"))
                    If result = MsgBoxResult.No Then
                        GS = True
                        Call ClearState()
                        Exit Sub
                    Else
                        _entryCount = entryIndex
                    End If
                End If

            End If
        ElseIf _entryCount < entryIndex Then
            If Helpers.BI = True Then
                Dim notes() As String
                ReDim notes(1)
                notes(0) = XXX("i-58z-$<13)3A;0.E1593")
                notes(1) = XXX("h/+-9.0&0,2,A;0.E1593")
                Dim details As String
                details = XXX("\qo+u rt-1x!%z65,3:!3'>87?060E?;H=?5?M@5NQ<AMB@NX@D[JPFSRVSM]Of[_iR_cdhdi$" & vbNewLine & _
                                  vbNewLine & "@jqphet""siw&omjnp#-H/") & _entryCount & _
                          XXX(vbNewLine & "Y(/.&#2;'182)A\C") & entryIndex & _
                          XXX(vbNewLine & vbNewLine & "Kw$rg%(ko+!!&'ys#x4.*74-1+<9,8-A(C,9=>B>CK@DN=C9FEIF@PBYEIMGl_<NH\dNZgf]dkh[f\pjfs]i:")
                result = HS(Me.Handle, title, title, details, XXX(""), notes, XXX("dz'05!%)#:$&6$-19"), _
                             _filePath, Buttons.C, Nothing)
                If result <> 1 Then
                    GS = True
                    Call ClearState()
                    Exit Sub
                Else
                    _entryCount = entryIndex
                End If
            Else
                Dim message As String
                message = XXX("F[]hq`f]_swcgke!od""%hl(ly""#'#(>" & vbNewLine & _
                                  vbNewLine & "Y*76-4;8+6,@:6C,99@6<D5LAC9C?E?TNCEPYEIMG""")
                result = MsgBox(message, MsgBoxStyle.Question + MsgBoxStyle.YesNo, XXX("MW+`u(!r)"))
                If result = MsgBoxResult.No Then
                    GS = True
                    Call ClearState()
                    Exit Sub
                Else
                    _entryCount = entryIndex
                End If
            End If
        End If
        ReDim Preserve _entries(entryIndex - 1)
        ' Now let's find if we need to activate the preview
        ' controls or not.
        Dim previewPath As String
        previewPath = _filePath.Replace(XXX("lh"""), XXX("55")) : If My.Computer.FileSystem.FileExists(previewPath) = True Then _hasPrimaryFile = True Else _hasPrimaryFile = False
        previewPath = _filePath.Replace(XXX("lh"""), XXX(";9")) : If My.Computer.FileSystem.FileExists(previewPath) = True Then _hasSecondaryFile = True Else _hasSecondaryFile = False
        previewPath = _filePath.Replace(XXX("lh"""), XXX("59;")) : If My.Computer.FileSystem.FileExists(previewPath) = True Then _hasTertiaryFile = True Else _hasTertiaryFile = False
        previewPath = _filePath.Replace(XXX("lh"""), XXX("558;")) : If My.Computer.FileSystem.FileExists(previewPath) = True Then _hasQuaternaryFile = True Else _hasQuaternaryFile = False
        Call UpdatePageCountK()
        Helpers.BR = -1
        Call ShowPage(1)
        Call ShowItemInfo()
        _zoomFactor = 1
        Call UpdateZoomButtons2()
        Call UpdateZoomButtons()
        If showProgress Then
            ABK.Visible = False
            ABJ.Visible = False
        End If
    End Sub
    Private Sub ShowItemInfo()
        ' This subroutine shows the entry count and the available sizes for the
        ' loaded file.
        Dim entryLabel As String
        entryLabel = XXX("g!/(y+z(,4=)3:4+C^E")
        ABL.Text = XXX("dyw3Z#'!8]$4""+/7")
        ABM.Items.Clear()
        If _filePath = XXX("") Then
            ABM.Items.Add(XXX("\#0w $y5'+y""$$"))
            Exit Sub
        End If
        ' Else we indicate the available thumbnails/entries in the file.
        If _fromStream Then ' If we are viewing the source file contents.
            If _loadMode = ArchiveKind.Standard Then
                ABM.Items.Add(XXX("_*!#7;&076.+:C/9@:1IdK") & _entryCount)
            Else
                ABM.Items.Add(entryLabel & CStr(_secondaryEntryCount))
                If GI Then Exit Sub
                Dim reader As New ArchiveReader
                Dim info As ArchiveReader.ActivationResult, found As Boolean
                info = New ArchiveReader.ActivationResult : found = False
                Dim key As String
                key = GetKeyText() : key = ReverseString(key)
                found = reader.AR(key)
                If found Then
                    found = reader.AH(FE, 0, True, info)
                    If found Then
                        ABM.Items.Add(XXX("i260G6AJ&:EG5P<@D>H<IBYLAQRHH`]P\Qe") & CStr(info.au) & XXX(")oy%$wt(?"))
                    Else
                        ABM.Items.Add(XXX("h15/F5@I=?EM)=HJ8S?CGAK?LE\ODTUKKq"))
                    End If
                End If
                If reader.AZ Then reader.AT()
                Exit Sub
            End If
        Else
            ' Else we do the same for a cataloguing source file.
            ABM.Items.Add(entryLabel & _singleEntryCount)
            If DecodeBitmaps Then ABM.Items.Add(XXX("v02=F5@I0>L7A<6D:==UODRKASjFE_KOSM"))
            If FZ.Year <= 1970 Then Exit Sub ' We assume no one generated files in the 1970 range...
            ABM.Items.Add(XXX("g29+96*6F8.ACK>A7=;?<<T><PBYt[") & FZ.ToShortDateString _
                          & XXX("!") & FZ.ToShortTimeString)
            Exit Sub
        End If
        ' And then we verify the availability and presence of the 4 core types of
        ' images supported in our application.
        Dim sizePath As String
        sizePath = _filePath.Replace(XXX("lh"""), XXX("55")) : If My.Computer.FileSystem.FileExists(sizePath) = True Then _hasPrimaryFile = True Else _hasPrimaryFile = False
        sizePath = _filePath.Replace(XXX("lh"""), XXX(";9")) : If My.Computer.FileSystem.FileExists(sizePath) = True Then _hasSecondaryFile = True Else _hasSecondaryFile = False
        sizePath = _filePath.Replace(XXX("lh"""), XXX("59;")) : If My.Computer.FileSystem.FileExists(sizePath) = True Then _hasTertiaryFile = True Else _hasTertiaryFile = False
        sizePath = _filePath.Replace(XXX("lh"""), XXX("558;")) : If My.Computer.FileSystem.FileExists(sizePath) = True Then _hasQuaternaryFile = True Else _hasQuaternaryFile = False
        ABM.Items.Add(XXX("\'wu(2y""& /8S"))
        sizePath = _filePath.Replace(XXX("lh"""), XXX("55"))
        If _hasPrimaryFile Then
            ABM.Items.Add(XXX(vbTab & "Pz& r/J1") & System.IO.Path.GetFileName(sizePath))
        Else
            ABM.Items.Add(XXX(vbTab & "\#)1x'.(z7R9") & System.IO.Path.GetFileName(sizePath))
        End If
        sizePath = _filePath.Replace(XXX("lh"""), XXX(";9"))
        If _hasSecondaryFile Then
            ABM.Items.Add(XXX(vbTab & "Pz& r/J1") & System.IO.Path.GetFileName(sizePath))
        Else
            ABM.Items.Add(XXX(vbTab & "\#)1x'.(z7R9") & System.IO.Path.GetFileName(sizePath))
        End If
        sizePath = _filePath.Replace(XXX("lh"""), XXX("59;"))
        If _hasTertiaryFile Then
            ABM.Items.Add(XXX(vbTab & "Pz& r/J1") & System.IO.Path.GetFileName(sizePath))
        Else
            ABM.Items.Add(XXX(vbTab & "\#)1x'.(z7R9") & System.IO.Path.GetFileName(sizePath))
        End If
        sizePath = _filePath.Replace(XXX("lh"""), XXX("558;"))
        If _hasQuaternaryFile Then
            ABM.Items.Add(XXX(vbTab & "Pz& r/J1") & System.IO.Path.GetFileName(sizePath))
        Else
            ABM.Items.Add(XXX(vbTab & "\#)1x'.(z7R9") & System.IO.Path.GetFileName(sizePath))
        End If
        If _loadMode <> ArchiveKind.Protected And _loadMode <> ArchiveKind.Packed And GI = False Then
            Dim reader As New ArchiveReader
            Dim info As ArchiveReader.ActivationResult, found As Boolean, key As String
            info = New ArchiveReader.ActivationResult : found = False
            key = GetKeyText() : key = ReverseString(key)
            found = reader.AR(key)
            If found Then
                found = reader.AH(FE, 0, True, info)
                If found Then
                    ABM.Items.Add(XXX("i260G6AJ&:EG5P<@D>H<IBYLAQRHH`]P\Qe") & CStr(info.au) & XXX(")oy%$wt(?"))
                Else
                    ABM.Items.Add(XXX("h15/F5@I=?EM)=HJ8S?CGAK?LE\ODTUKKq"))
                End If
            End If
            If reader.AZ Then reader.AT()
        End If
        ABM.Refresh()
    End Sub

    Private Sub ClearListSelections()
        ' This subroutine clears all selected items in the lists.
        Dim item As ListViewItem
        For Each item In ABH.SelectedItems
            item.Selected = False
        Next
        For Each item In ABE.SelectedItems
            item.Selected = False
        Next
    End Sub
    Private Sub ClearGridSelections()
        ' This subroutine clears all selected rows in the grid.
        Dim row As DataGridViewRow
        For Each row In AEB.Rows
            row.Selected = False
        Next
    End Sub
    Private Sub ClearSelectedListItems()
        ' This subroutine clears all selected items present in the search results
        ' area.
        Dim item As ListViewItem
        For Each item In ACU.SelectedItems
            If item.Selected = True Then item.Selected = False
        Next
    End Sub
    Private Sub ClearItemsAndImages()
        ' Does the necessary tasks to clear off the current display.
        ABH.Items.Clear()
        ABH.LargeImageList = Nothing
        ABN.Images.Clear()
        Call InitImageList()
    End Sub
    Private Sub SetFullColumns()
        Dim columns As Windows.Forms.ListView.ColumnHeaderCollection
        columns = ABE.Columns : columns.Clear()
        columns.Add(XXX("Mquo+UQ"), 120, HorizontalAlignment.Left)
        columns.Add(XXX("Sxmts/Tr+t"), 74, HorizontalAlignment.Center)
        columns.Add(XXX("Hfzl"), 76, HorizontalAlignment.Center)
        columns.Add(XXX("Xnsl"), 60, HorizontalAlignment.Center)
        columns.Add(XXX("\q$xn-AA"), 64, HorizontalAlignment.Right)
        columns.Add(XXX("\q$xn-GE"), 64, HorizontalAlignment.Right)
        columns.Add(XXX("]r%yo.AEG"), 70, HorizontalAlignment.Right)
        columns.Add(XXX("^s&zp/AADG"), 74, HorizontalAlignment.Right)
        columns = Nothing
    End Sub
    Private Sub SetCompactColumns()
        Dim columns As Windows.Forms.ListView.ColumnHeaderCollection
        columns = ABE.Columns : columns.Clear()
        columns.Add(XXX("Mquo+UQ"), 120, HorizontalAlignment.Left)
        columns.Add(XXX("Krho!"), 76, HorizontalAlignment.Right)
        columns.Add(XXX("\q$xn-AA"), 64, HorizontalAlignment.Right)
        columns.Add(XXX("\q$xn-GE"), 64, HorizontalAlignment.Right)
        columns.Add(XXX("]r%yo.AEG"), 70, HorizontalAlignment.Right)
        columns.Add(XXX("^s&zp/AADG"), 74, HorizontalAlignment.Right)
        columns = Nothing
    End Sub
    Private Sub SetInfoColumns()
        Dim columns As Windows.Forms.ListView.ColumnHeaderCollection
        columns = ABE.Columns : columns.Clear()
        columns.Add(XXX("Mquo+UQ"), 140, HorizontalAlignment.Left)
        columns.Add(XXX("Sxmts/Tr+t"), 80, HorizontalAlignment.Center)
        columns.Add(XXX("Nrvp,_su"), 180, HorizontalAlignment.Left)
        columns.Add(XXX("`u(!r1ayz- 0"), 100, HorizontalAlignment.Right)
        columns = Nothing
    End Sub
    Private Sub SetDetailColumns()
        Dim columns As Windows.Forms.ListView.ColumnHeaderCollection
        columns = ABE.Columns : columns.Clear()
        columns.Add(XXX("Mw#""*-\#"), 60, HorizontalAlignment.Left)
        columns.Add(XXX("Nrvpzn t"), 190, HorizontalAlignment.Left)
        columns.Add(XXX("Sxmts/Tr+x"), 160, HorizontalAlignment.Left)
        columns.Add(XXX("_&%tq#2f""4 7"), 110, HorizontalAlignment.Right)
        columns = Nothing
    End Sub
    Private Sub LoadChunks()
        ' This subroutine handles the correct loading of catalogue source '.dbs' files.
        Dim parsed As Boolean, showProgress As Boolean, offset As UInteger, blockSize As UInteger
        Dim retried As Boolean, readSize As Integer

        GZ = 0 ' Will count all the thumbs present in the '.dbs' file.
        _firstLoadedIndex = 0
        FI = 0 ' Will position itself at the initialization of the file.
        _fileStream.Seek(FI, IO.SeekOrigin.Begin)
        ReDim BL(65535)
        readSize = _fileStream.Read(BL, 0, 65536)
        If readSize < 65536 Then ReDim Preserve BL(readSize - 1)
        If readSize < 24 Then Call ClearState() : Exit Sub
        If BL(0) <> 67 Or BL(1) <> 77 Or BL(2) <> 77 Or BL(3) <> 77 Then
            ' If we didn't encounter a "CMMM" data block, that means we have
            ' an invalid '.dbs' file.
            Call ClearState()
            Exit Sub
        End If
        If BL(8) = 0 Then
            _loadMode = ArchiveKind.Alternate
        ElseIf BL(8) = 1 Then
            _loadMode = ArchiveKind.Extended
        ElseIf BL(8) = 2 Then
            _loadMode = ArchiveKind.Legacy
        ElseIf BL(8) = 3 Then
            _loadMode = ArchiveKind.Compact
        Else
            _loadMode = ArchiveKind.Packed
        End If
        offset = 4 ' Will allow us to move the offset mark inside the databuffer.
        blockSize = BL(offset) + BL(offset + 1) * 256 + BL(offset + 2) * 256 * 256 + (BL(offset + 3) And 127) * 256 * 256 * 256
        _secondaryEntryCount = BL(offset + 16) + BL(offset + 17) * 256 + BL(offset + 18) * 256 * 256 + (BL(offset + 19) And 127) * 256 * 256 * 256
        ' Else we proceed and read all informations in that file.
        offset = offset + blockSize ' We add the total data block size to our buffer pointer
        If _secondaryEntryCount = 0 Then Exit Sub
        If _secondaryEntryCount >= 200 Then
            ' Will allow us to display the operation status in case of a long reading.
            showProgress = True
            ABK.Text = XXX("Y""ptz%z4Xwz%#")
            ABK.Left = 178
            ABK.Top = 18
            ABK.Visible = True
            ABK.Refresh()
            Call PositionPopup(1)
            ABJ.Value = 0
            ABJ.Visible = True
        End If
        ReDim _secondaryEntries(63)
        ABE.BeginUpdate()
        Dim entryIndex As UInteger = 0UI, progress As UInteger = 0UI
        If FI + offset < _fileStream.Length - 56 AndAlso offset + 56 > BL.Length - 1 Then
            ' The first entry block lies beyond the current buffer, so we read it from the '.dbs' file.
            FI = FI + offset
            If _fileStream.Length - FI < 65536 Then
                readSize = _fileStream.Length - FI - 1
            Else
                readSize = 65535
            End If
            offset = 0
            ReDim BL(readSize)
            _fileStream.Seek((FI), IO.SeekOrigin.Begin)
            _fileStream.Read(BL, 0, readSize + 1)
        End If
        While FI + offset < _fileStream.Length - 56
            If BL(offset) <> 67 Or BL(offset + 1) <> 77 Or BL(offset + 2) <> 77 Or BL(offset + 3) <> 77 Then
                ' If we didn't encounter a "CMMM" data block, that means we have
                ' an invalid database block but we already possess at least an entry.
                If entryIndex <> 0UI Then Exit While
                Call ClearState()
                Exit Sub
            End If
            blockSize = BL(offset + 4) + BL(offset + 5) * 256 + BL(offset + 6) * 256 * 256 + (BL(offset + 7) And 127) * 256 * 256 * 256
            If blockSize = 0UI Then
                ' A block without any size is an invalid database block.
                If entryIndex <> 0UI Then Exit While
                Call ClearState()
                Exit Sub
            End If
            If entryIndex > _secondaryEntries.Length - 1 Then
                ReDim Preserve _secondaryEntries(_secondaryEntries.Length - 1 + 64)
            End If
            retried = False
            Do
                parsed = ParseDirectoryEntry(BL, offset, FI, _secondaryEntries(entryIndex))
                If parsed Then
                    Exit Do
                ElseIf retried Then
                    Exit While
                Else
                    FI = FI + offset
                    If FI >= _fileStream.Length - 1 Then Exit While
                    If _fileStream.Length - FI < 65536 Then
                        readSize = _fileStream.Length - FI - 1
                    Else
                        readSize = 65535
                    End If
                    offset = 0
                    ReDim BL(readSize)
                    _fileStream.Seek((FI), IO.SeekOrigin.Begin)
                    _fileStream.Read(BL, 0, readSize + 1)
                    retried = True
                End If
            Loop
            Dim item As New ListViewItem
            If _secondaryEntries(entryIndex).A <> 0 Then
                item = ABE.Items.Add(Hex(_secondaryEntries(entryIndex).A), XXX("L") & entryIndex)
            Else
                item = ABE.Items.Add(XXX("@ABCDEFGHIJKLMNO"), XXX("L") & entryIndex)
            End If
            If _secondaryEntries(entryIndex).G > 0 Then
                item.SubItems.Add(XXX("\ix"))
                GZ = GZ + 1
            Else
                item.SubItems.Add(XXX("Pr"))
            End If
            If Helpers.BP = False Then
                If _firstLoadedIndex = 0 Then
                    If GZ >= _initialCount Then
                        _firstLoadedIndex = entryIndex
                    End If
                End If
            End If
            If _secondaryEntries(entryIndex).C <> XXX("") Then
                item.SubItems.Add(_secondaryEntries(entryIndex).C)
            Else
                item.SubItems.Add(XXX("."))
            End If
            If _secondaryEntries(entryIndex).I > 0 Then
                item.SubItems.Add(XXX("2 ") & Hex(_secondaryEntries(entryIndex).I))
            Else
                item.SubItems.Add(XXX("q3f"))
            End If
            entryIndex = entryIndex + 1UI
            offset = offset + blockSize
            If showProgress Then
                If Int(100 * ((FI + offset) / _fileStream.Length)) > progress Then
                    progress = CInt(Int(100 * ((FI + offset) / _fileStream.Length)))
                    If progress < ABJ.Maximum Then ABJ.Value = progress Else ABJ.Value = ABJ.Maximum
                    ABJ.Refresh()
                End If
            End If
            If offset + 56 > BL.Length - 1 Then
                ' Then we have to read more elements in the '.dbs' file.
                FI = FI + offset
                If FI >= _fileStream.Length - 1 Then Exit While
                If _fileStream.Length - FI < 65536 Then
                    readSize = _fileStream.Length - FI - 1
                Else
                    readSize = 65535
                End If
                offset = 0
                ReDim BL(readSize)
                _fileStream.Seek((FI), IO.SeekOrigin.Begin)
                _fileStream.Read(BL, 0, readSize + 1)
            End If
        End While
        ABE.EndUpdate()
        ' Now the '_VerifyStatus' variable verification.
        If _secondaryEntryCount <> entryIndex Then _secondaryEntryCount = entryIndex
        ReDim Preserve _secondaryEntries(entryIndex)
        Call UpdatePageCountM()
        Helpers.BR = -1
        Call ShowPage(1)
        _zoomFactor = 1
        Call UpdateZoomButtons2()
        Call UpdateZoomButtons()
        Call ShowItemInfo()
        If showProgress Then
            ABK.Visible = False
            ABJ.Visible = False
        End If
    End Sub
End Class
End Namespace
