Imports System.Math
Imports System.IO
Imports Microsoft.VisualBasic.Interaction
Imports Microsoft.VisualBasic.FileIO
Imports System.Net.Sockets

Namespace DMThumbs
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    Private bfc As Integer
    Private bfd() As IndexRecord
    Private bfe As Integer
    Private bfh() As ThumbsDbRow
    Private bfi As Integer
    Private bfj As Boolean
    Private bfk As Boolean
    Private bfl As Boolean
    Private bfm As Boolean
    Friend bfr As Boolean
    Private bfs As Boolean
    Private bft As Date
    Private bgc As Boolean
    Private bgm As Boolean
    Private bgt As Integer

#Region "Index"
    Private Sub oy()

        bgt = 0
        bgu = 0

        Dim ok As Boolean
        Dim headerOk As Boolean
        AppGlobals.DirectoryEntryCount = 0
        AppGlobals.CatalogEntryCount = 0
        ReDim AppGlobals.SectorTable(0)
        ReDim AppGlobals.CatalogEntries(0)
        ReDim AppGlobals.DirectoryEntries(0)

        Dim showProgress As Boolean
        If bey.Length >= 512000 Then
            showProgress = True
            lblLoadIndex.Text = AppGlobals.DecodeText("")
            lblLoadIndex.Left = 178
            lblLoadIndex.Top = 18
            lblLoadIndex.Visible = True
            Me.qg(1)
            PB1.Value = 0
            PB1.Visible = True
            lblLoadIndex.Refresh()
            PB1.Refresh()
        End If

        ok = AppGlobals.ReadHeader(bey)
        If ok = False Then
            AppGlobals.ShowError(AppGlobals.DecodeText(".CAOCZWBU^ESaLZ[Y]gY]PTZ`ZoYWkYt`mkjyshf""imqk'pnkoq$<"), AppGlobals.DecodeText(""), Me.Handle, AppGlobals.DecodeText(""))
            Me.qf()
            Exit Sub
        End If

        headerOk = AppGlobals.ReadAllocationTable(bey)
        If headerOk = False Then
            AppGlobals.ShowError(AppGlobals.DecodeText(""), AppGlobals.DecodeText(""), Me.Handle, AppGlobals.DecodeText(""))
            Me.qf()
            Exit Sub
        End If

        If showProgress = True Then
            PB1.Value = 8
            PB1.Refresh()
        End If

        AppGlobals.ReadExtendedTable(bey)

        If showProgress = True Then
            PB1.Value = 15
            PB1.Refresh()
        End If

        ok = AppGlobals.ReadMiniAllocationTable(bey)
        If ok = False Then
            AppGlobals.ShowError(AppGlobals.DecodeText("6KIWKb_J]fM[iTbcaeoaeX\bhbwqfd Tjrvy&Zml#z#-O !%ut-#**8m ""-'L"), AppGlobals.DecodeText(""), Me.Handle, AppGlobals.DecodeText(""))
            Me.qf()
            Exit Sub
        End If

        If showProgress = True Then
            PB1.Value = 20
            PB1.Refresh()
        End If

        ok = AppGlobals.ReadDirectoryEntries(bey)
        If ok = False Then
            AppGlobals.ShowError(AppGlobals.DecodeText(",A?MAXU@S\CQ_JXYW[eW[NRX^Xmg\Zq;ak_^plpx tvuyhz!zn8"), AppGlobals.DecodeText(""), Me.Handle, AppGlobals.DecodeText(""))
            Me.qf()
            Exit Sub
        End If

        If showProgress = True Then
            PB1.Value = 25
            PB1.Refresh()
        End If

        AppGlobals.ReadCatalog(bey)

        If showProgress = True Then
            PB1.Value = 30
            PB1.Refresh()
        End If

        bfi = AppGlobals.DirectoryEntryCount
        ReDim bfh(63)
        lvwCacheDetails.BeginUpdate()

        Dim index, foundIndex, savedIndex, percent As Integer

        Dim item As ListViewItem
        Dim ids() As String
        Dim count As Integer = 0
        Dim entries() As Integer = Nothing

        ReDim ids(UBound(AppGlobals.DirectoryEntries))
        For index = 0 To UBound(ids)
            ids(index) = AppGlobals.DirectoryEntries(index).EntryName
        Next

        For index = 0 To AppGlobals.DirectoryEntries.Length - 1

            If count > bfh.Length - 1 Then
                ReDim Preserve bfh(bfh.Length - 1 + 64)
            End If

            If showProgress = True Then
                If Int(30 + ((index + 1) * 100) / AppGlobals.DirectoryEntries.Length) > percent Then
                    percent = CInt(30 + ((index + 1) * 100) / AppGlobals.DirectoryEntries.Length)
                    If percent < PB1.Maximum Then
                        PB1.Value = percent
                    Else
                        PB1.Value = PB1.Maximum
                    End If
                    My.Application.DoEvents()
                End If
            End If

            If AppGlobals.DirectoryEntries(index).EntryType <> 5 And Not AppGlobals.DirectoryEntries(index).IsUnused Then
                bfh(count).StreamStart = AppGlobals.DirectoryEntries(index).StartSector
                bfh(count).StreamLength = AppGlobals.DirectoryEntries(index).StreamSize
                bfh(count).CreatedDate = AppGlobals.DirectoryEntries(index).CreatedTime
                bfh(count).ModifiedDate = AppGlobals.DirectoryEntries(index).ModifiedTime

                If Not bfs And count < 100 Then
                    foundIndex = oz(count + 1)
                    If foundIndex = -1 Then
                        AppGlobals.ShowError(AppGlobals.DecodeText(""), AppGlobals.DecodeText(""), Me.Handle, AppGlobals.DecodeText(""))
                        Me.qf()
                        Exit Sub
                    ElseIf foundIndex <> index Then
                        AppGlobals.ShowError(AppGlobals.DecodeText(""), AppGlobals.DecodeText(""), Me.Handle, AppGlobals.DecodeText(""))
                        Me.qf()
                        Exit Sub
                    End If
                End If

                savedIndex = pb(count + 1)
                If savedIndex <> -1 Then
                    bfh(count).ItemName = AppGlobals.CatalogEntries(savedIndex).ItemFileName
                    bfh(count).CatalogTime = AppGlobals.CatalogEntries(savedIndex).ItemTime
                Else
                    bfh(count).ItemName = ids(index)
                    If ids(index).Contains("_") Then
                        AppGlobals.GetSectorChain(AppGlobals.DirectoryEntries(index).StartSector, False, entries)
                        If Not entries Is Nothing Then
                            If entries.Length > 0 Then
                                Dim offset As Integer
                                offset = (AppGlobals.CompoundFileHeader.SectorSize * AppGlobals.DirectoryEntries(index).StartSector) + 512

                                Dim buffer(25) As Byte
                                Dim fileDate As Date
                                Try
                                    bey.Seek(offset, SeekOrigin.Begin)
                                    bey.Read(buffer, 0, 25)
                                    If buffer(0) = 24 Then
                                        Dim fileTime As Long = BitConverter.ToInt64(buffer, 16)
                                        fileDate = Date.FromFileTime(fileTime)
                                        If fileDate.Year > 1970 Then
                                            Try
                                                bfh(count).CatalogTime = fileDate
                                            Catch
                                            End Try
                                        End If
                                    End If
                                Catch
                                End Try
                            End If
                        End If
                    End If
                End If

                item = New ListViewItem
                item.Text = CStr(count + 1)
                item.SubItems.Add(bfh(count).ItemName)

                If bfh(count).CatalogTime.Year > 1970 Then
                    item.SubItems.Add(bfh(count).CatalogTime.ToShortDateString & Chr(32) & bfh(count).CatalogTime.ToShortTimeString)
                Else
                    item.SubItems.Add("-")
                End If

                item.SubItems.Add(FormatNumber(bfh(count).StreamLength, 0, TriState.False, TriState.False, TriState.True) & Chr(32) & AppGlobals.DecodeText("") & Chr(32))
                lvwCacheDetails.Items.Add(item)
                count = count + 1
            ElseIf AppGlobals.DirectoryEntries(index).EntryType = 5 Then
                bft = AppGlobals.DirectoryEntries(index).ModifiedTime
            End If
        Next

        If bfi <> count Then
            bfi = count
        End If

        ReDim Preserve bfh(count)

        qc()
        AppGlobals.SelectedItemIndex = -1
        oo(1)

        lvwCacheDetails.EndUpdate()
        bfq = 1
        ql()
        pq()
        pd()

        ReDim AppGlobals.CatalogEntries(0)
        ReDim ids(0)

        If showProgress = True Then
            lblLoadIndex.Visible = False
            PB1.Visible = False
        End If

    End Sub

    Private Function oz(ByVal atv As Integer) As Integer
        If atv = -1 Then Return -1
        Dim retried As Boolean
        Dim index As Integer
        Dim upper As Integer = UBound(AppGlobals.DirectoryEntries)

        Do
            For index = 0 To upper
                If Val(AppGlobals.DirectoryEntries(index).EntryName) = atv Then
                    Return index
                End If
            Next

            pa()

            If retried = True Then Exit Do
            retried = True
        Loop

        Return -1
    End Function

    Private Sub pa()
        Dim sequential, allTens As Boolean
        Dim index, previous, current As Integer
        Dim upper As Integer = UBound(AppGlobals.DirectoryEntries)

        allTens = True

        For index = 0 To upper
            If Val(AppGlobals.DirectoryEntries(index).EntryName) > 0 Then
                If Val(AppGlobals.DirectoryEntries(index).EntryName) Mod 10 <> 0 Then
                    allTens = False
                    Exit For
                End If
            End If
        Next

        If allTens = True Then
            bfr = True

            For index = 0 To upper
                If Val(AppGlobals.DirectoryEntries(index).EntryName) > 0 Then
                    AppGlobals.DirectoryEntries(index).EntryName = CStr(Val(AppGlobals.DirectoryEntries(index).EntryName) / 10)
                End If
            Next

            sequential = True
            For index = 0 To upper
                If Val(AppGlobals.DirectoryEntries(index).EntryName) > 0 Then
                    current = CInt(Val(AppGlobals.DirectoryEntries(index).EntryName))

                    If current <> previous + 1 Then
                        sequential = False
                        Exit For
                    End If
                    previous = current
                End If
            Next
            If sequential = True Then
                bfs = True
                Exit Sub
            End If

        End If

        previous = 1
        For index = 0 To upper
            If Val(AppGlobals.DirectoryEntries(index).EntryName) > 0 Then
                AppGlobals.DirectoryEntries(index).EntryName = CStr(previous)
                previous = previous + 1
            End If
        Next

        bfs = True

    End Sub

    Public Function pb(ByVal atv As Integer) As Integer
        If AppGlobals.CatalogEntryCount = 0 Then Return -1
        Dim index As Integer

        For index = 0 To UBound(AppGlobals.CatalogEntries)
            If Val(AppGlobals.CatalogEntries(index).ItemNumber) = atv Then
                Return index
            End If
        Next

        Return -1
    End Function

    Private Sub pc()
        Dim showProgress As Boolean = False
        Dim pos, readSize, headerSize As Integer
        Dim count As Integer
        Dim entryDate As Date

        bgt = 0
        bgu = 0

        bfc = 0

        bey.Seek(bfc, SeekOrigin.Begin)
        ReDim AppGlobals.ReadBuffer(4095)
        bey.Read(AppGlobals.ReadBuffer, 0, 4096)
        If AppGlobals.ReadBuffer(0) <> 73 Or AppGlobals.ReadBuffer(1) <> 77 Or AppGlobals.ReadBuffer(2) <> 77 Or AppGlobals.ReadBuffer(3) <> 77 Then
            Me.qf()
            Exit Sub
        End If
        bfc = bfc + 4
        pos = 4

        headerSize = AppGlobals.ReadBuffer(bfc) + (AppGlobals.ReadBuffer(bfc + 1) * 256) + (AppGlobals.ReadBuffer(bfc + 2) * 256 * 256) + ((CInt(AppGlobals.ReadBuffer(bfc + 3)) And 127) * 256 * 256 * 256)

        bfe = AppGlobals.ReadBuffer(bfc + 8) + AppGlobals.ReadBuffer(bfc + 9) * 256 + (AppGlobals.ReadBuffer(bfc + 10) * 256 * 256) + ((CInt(AppGlobals.ReadBuffer(bfc + 11)) And 127) * 256 * 256 * 256)

        bfc = bfc + headerSize
        pos = pos + headerSize

        If bfe = 0 Then Exit Sub

        If bfe >= 200 Then
            showProgress = True
            lblLoadIndex.Text = AppGlobals.DecodeText("")
            lblLoadIndex.Left = 178
            lblLoadIndex.Top = 18
            lblLoadIndex.Visible = True
            Me.qg(1)
            PB1.Value = 0
            PB1.Visible = True
        End If

        ReDim bfd(63)

        lvwCacheDetails.BeginUpdate()

        If AppGlobals.vj Then
            lvwCacheDetails.EndUpdate()
            If showProgress = True Then lblLoadIndex.Visible = False : PB1.Visible = False
            Exit Sub
        End If

        Dim percent As Integer
        Dim item As ListViewItem

        While bfc <= bey.Length - 40
            Dim entryId As ULong = AppGlobals.ReadBuffer(pos) + (CULng(AppGlobals.ReadBuffer(pos + 1)) << 8) + (CULng(AppGlobals.ReadBuffer(pos + 2)) << 16) + (CULng(AppGlobals.ReadBuffer(pos + 3)) << 24) + _
                (CULng(AppGlobals.ReadBuffer(pos + 4)) << 32) + (CULng(AppGlobals.ReadBuffer(pos + 5)) << 40) + (CULng(AppGlobals.ReadBuffer(pos + 6)) << 48) + (CULng(AppGlobals.ReadBuffer(pos + 7)) << 56)

            If entryId > 0 Then
                If count > bfd.Length - 1 Then
                    ReDim Preserve bfd(bfd.Length - 1 + 64)
                End If

                bfd(count).PathHash = entryId

                item = New ListViewItem
                item.Text = Hex(entryId)
                lvwCacheDetails.Items.Add(item)

                bfd(count).Flags = AppGlobals.ReadBuffer(pos + 16) + (AppGlobals.ReadBuffer(pos + 17) * 256) + (AppGlobals.ReadBuffer(pos + 18) * 256 * 256) + ((CInt(AppGlobals.ReadBuffer(pos + 19)) And 127) * 256 * 256 * 256)
                If bfd(count).Flags = 0 Then
                    item.SubItems.Add("Yes")
                    bgt = bgt + 1
                Else
                    item.SubItems.Add("No")
                End If

                If Not AppGlobals.vc Then
                    If bgu = 0 Then
                        If bgt >= 5 Then
                            bgu = count
                        End If
                    End If
                End If

                Try
                    bfd(count).WriteTime.LowPart = AppGlobals.ReadBuffer(pos + 8) + AppGlobals.ReadBuffer(pos + 9) * 256UI + AppGlobals.ReadBuffer(pos + 10) * 256UI * 256UI + AppGlobals.ReadBuffer(pos + 11) * 256UI * 256UI * 256UI
                    bfd(count).WriteTime.HighPart = AppGlobals.ReadBuffer(pos + 12) + AppGlobals.ReadBuffer(pos + 13) * 256UI + AppGlobals.ReadBuffer(pos + 14) * 256UI * 256UI + AppGlobals.ReadBuffer(pos + 15) * 256UI * 256UI * 256UI
                Catch ex As Exception
                End Try

                Dim fileTime As Long = CLng(AppGlobals.ReadBuffer(pos + 8)) + AppGlobals.ReadBuffer(pos + 9) * 256 + (AppGlobals.ReadBuffer(pos + 10) * 256 * 256) + (AppGlobals.ReadBuffer(pos + 11) * 256 * 65536L) + _
                    (CLng(AppGlobals.ReadBuffer(pos + 12)) * 65536L * 65536L) + (AppGlobals.ReadBuffer(pos + 13) * 256 * 65536L * 65536L) + _
                    (CLng(AppGlobals.ReadBuffer(pos + 14)) * 65536L * 65536L * 65536L) + ((CInt(AppGlobals.ReadBuffer(pos + 15)) And 127) * 256 * 65536L * 65536L * 65536L)

                If fileTime = 0 Then
                    item.SubItems.Add(AppGlobals.DecodeText("q3f"))
                    item.SubItems.Add(AppGlobals.DecodeText("q3f"))
                Else
                    Try
                        entryDate = Date.FromFileTime(fileTime)
                    Catch
                        entryDate = Nothing
                    End Try
                    item.SubItems.Add(entryDate.ToShortDateString)
                    item.SubItems.Add(entryDate.ToLongTimeString)
                End If

                bfd(count).Offset32 = AppGlobals.ReadBuffer(pos + 20) + (AppGlobals.ReadBuffer(pos + 21) * 256) + (AppGlobals.ReadBuffer(pos + 22) * 256 * 256) + ((CInt(AppGlobals.ReadBuffer(pos + 23)) And 127) * 256 * 256 * 256)

                If bfd(count).Offset32 = Integer.MaxValue Then
                    item.SubItems.Add("-")
                Else
                    item.SubItems.Add("0x" & Hex(bfd(count).Offset32))
                End If

                bfd(count).Offset96 = AppGlobals.ReadBuffer(pos + 24) + (AppGlobals.ReadBuffer(pos + 25) * 256) + (AppGlobals.ReadBuffer(pos + 26) * 256 * 256) + ((CInt(AppGlobals.ReadBuffer(pos + 27)) And 127) * 256 * 256 * 256)

                If bfd(count).Offset96 = Integer.MaxValue Then
                    item.SubItems.Add("-")
                Else
                    item.SubItems.Add("0x" & Hex(bfd(count).Offset96))
                End If

                bfd(count).Offset256 = AppGlobals.ReadBuffer(pos + 28) + (AppGlobals.ReadBuffer(pos + 29) * 256) + (AppGlobals.ReadBuffer(pos + 30) * 256 * 256) + ((CInt(AppGlobals.ReadBuffer(pos + 31)) And 127) * 256 * 256 * 256)

                If bfd(count).Offset256 = Integer.MaxValue Then
                    item.SubItems.Add("-")
                Else
                    item.SubItems.Add("0x" & Hex(bfd(count).Offset256))
                End If

                bfd(count).Offset1024 = AppGlobals.ReadBuffer(pos + 32) + (AppGlobals.ReadBuffer(pos + 33) * 256) + (AppGlobals.ReadBuffer(pos + 34) * 256 * 256) + ((CInt(AppGlobals.ReadBuffer(pos + 35)) And 127) * 256 * 256 * 256)

                If bfd(count).Offset1024 = Integer.MaxValue Then
                    item.SubItems.Add("-")
                Else
                    item.SubItems.Add("0x" & Hex(bfd(count).Offset1024))
                End If

                count = count + 1

            End If

            bfc = bfc + 40
            pos = pos + 40

            If showProgress Then
                If Int(CLng(bfc) * 100 / bey.Length) > percent Then
                    percent = CInt(Int(CLng(bfc) * 100 / bey.Length))
                    PB1.Value = percent
                End If
            End If

            If pos + 39 > AppGlobals.ReadBuffer.Length - 1 Then
                pos = 0
                If bey.Length - bfc < 4096 Then
                    readSize = CInt(bey.Length - bfc - 1)
                Else
                    readSize = 4095
                End If
                ReDim AppGlobals.ReadBuffer(readSize)
                bey.Seek(bfc, SeekOrigin.Begin)
                bey.Read(AppGlobals.ReadBuffer, 0, readSize + 1)
            End If

        End While
        lvwCacheDetails.EndUpdate()

        Dim answer As Integer
        Dim message As String
        Dim title As String = AppGlobals.DecodeText("")

        If bfe > count Then
            If AppGlobals.UseCustomDialogs Then
                Dim buttons(1) As String
                buttons(0) = AppGlobals.DecodeText("")
                buttons(1) = AppGlobals.DecodeText("")

                message = AppGlobals.DecodeText("CXVm\bY[os_cgaxwnu!cui%zy&rxr,&""/$&w&4'w58#(4)'5?'+B17-:9=:4D6MBFP9FJKOKPf") & vbCrLf & vbCrLf & _
                    AppGlobals.DecodeText("") & bfe & vbCrLf & _
                    AppGlobals.DecodeText("") & count & vbCrLf & vbCrLf & _
                    AppGlobals.DecodeText("")

                answer = AppGlobals.ShowChoiceDialog(Me.Handle, title, title, message, _
                             "", buttons, AppGlobals.DecodeText(""), Me.p, AppGlobals.DialogIcon.Question, Nothing)
                If answer <> 1 Then
                    bgm = True
                    Me.qf()
                    Exit Sub
                End If

                bfe = count
            Else
                message = AppGlobals.DecodeText("CXVm\bY[os_cgaxwnu!cui%zy&rxr,&""/$&w&4'w58#(4)'5?'+B17-:9=:4D6MBFP9FJKOKPf") & vbCrLf & vbCrLf & _
                    AppGlobals.DecodeText("") & bfe & vbCrLf & _
                    AppGlobals.DecodeText("") & count & vbCrLf & vbCrLf & _
                    AppGlobals.DecodeText("Dpxk`y!dh$uuz rlwq-'#0-&*$52%1&:!<%267;7<D9=G6<2?>B?9I;R>BF@eX""N[ZQX_\OZPd^ZgP]]dZ`hY4")

                answer = MsgBox(message, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "RENRITIA Thumbs")
                If answer = MsgBoxResult.No Then
                    bgm = True
                    Me.qf()
                    Exit Sub
                End If
                bfe = count
            End If
        ElseIf bfe < count Then
            If AppGlobals.UseCustomDialogs Then
                Dim buttons(1) As String
                buttons(0) = AppGlobals.DecodeText("")
                buttons(1) = AppGlobals.DecodeText("")

                answer = AppGlobals.ShowChoiceDialog(Me.Handle, title, title, AppGlobals.DecodeText("v0.E4:13GK7;?9POFMT;MAXRQYJPJ_YUbWYOYgZOhkSWnWdhimin)wFrzmb #fj&ww!""tnys/)%2/(,&74'3(<#>'489=9>F26:4YL);5IQ;GTSJQXUHSI]WS`JV'"), "", buttons, _
                             AppGlobals.DecodeText(""), Me.p, AppGlobals.DialogIcon.Question, Nothing)
                If answer <> 1 Then
                    bgm = True
                    Me.qf()
                    Exit Sub
                End If

                bfe = count
            Else
                message = AppGlobals.DecodeText("s-/:C28/1EI59=7NA6OR:>U>KOPTPUk") & vbCrLf & vbCrLf & _
                               AppGlobals.DecodeText("n?LKBIPM@KAUOKXANNUKQYJaVXNXTZTicXZenZ^b\7")

                answer = MsgBox(message, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "RENRITIA Thumbs")
                If answer = MsgBoxResult.No Then
                    bgm = True
                    Me.qf()
                    Exit Sub
                End If
                bfe = count
            End If
        End If

        ReDim Preserve bfd(count - 1)

        Dim filePath As String = p.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText("55"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            bfj = True
        Else
            bfj = False
        End If

        filePath = p.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText(";9"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            bfk = True
        Else
            bfk = False
        End If

        filePath = p.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText("59;"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            bfl = True
        Else
            bfl = False
        End If

        filePath = p.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText("558;"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            bfm = True
        Else
            bfm = False
        End If

        qa()
        AppGlobals.SelectedItemIndex = -1
        oo(1)
        pd()
        bfq = 1
        ql()
        pq()

        If showProgress = True Then
            lblLoadIndex.Visible = False
            PB1.Visible = False
        End If
    End Sub

    Private Sub pd()
        Dim prefix As String = AppGlobals.DecodeText("")

        lblResults.Text = AppGlobals.DecodeText("")
        lstResults.Items.Clear()
        If p = "" Then
            lstResults.Items.Add(AppGlobals.DecodeText("\#0w $y5'+y""$$"))
            Exit Sub
        End If

        If bfa Then
            If bfb = x.lk Then
                lstResults.Items.Add(AppGlobals.DecodeText("") & bfe)
            Else
                lstResults.Items.Add(prefix & bfg)
                If bgc Then Exit Sub
                Dim ok As Boolean
                Dim cacheDb As New cq
                Dim info As cq.cu = Nothing
                ok = False

                Dim source As String = om()
                source = sa(source)
                ok = cacheDb.arl(source)
                If ok = True Then
                    ok = cacheDb.arb(bez, 0, True, info)
                    If ok = True Then
                        lstResults.Items.Add(AppGlobals.DecodeText("i260G6AJ&:EG5P<@D>H<IBYLAQRHH`]P\Qe") & info.ajt & AppGlobals.DecodeText(")oy%$wt(?"))
                    Else
                        lstResults.Items.Add(AppGlobals.DecodeText("h15/F5@I=?EM)=HJ8S?CGAK?LE\ODTUKKq"))
                    End If
                End If

                If cacheDb.IsOpen Then
                    cacheDb.arn()
                End If

                Exit Sub
            End If
        Else
            lstResults.Items.Add(prefix & bfi)
            If Me.bfr Then
                lstResults.Items.Add(AppGlobals.DecodeText(""))
            End If

            If bft.Year > 1970 Then
                lstResults.Items.Add(AppGlobals.DecodeText("") & bft.ToShortDateString & Chr(32) & bft.ToShortTimeString)
            End If

            Exit Sub
        End If

        Dim filePath As String = p.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText("55"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            bfj = True
        Else
            bfj = False
        End If

        filePath = p.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText(";9"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            bfk = True
        Else
            bfk = False
        End If

        filePath = p.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText("59;"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            bfl = True
        Else
            bfl = False
        End If

        filePath = p.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText("558;"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            bfm = True
        Else
            bfm = False
        End If

        lstResults.Items.Add(AppGlobals.DecodeText("\'wu(2y""& /8S"))
        filePath = p.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText("55"))
        If bfj Then
            lstResults.Items.Add(vbTab & AppGlobals.DecodeText("") & Path.GetFileName(filePath))
        Else
            lstResults.Items.Add(vbTab & AppGlobals.DecodeText("") & Path.GetFileName(filePath))
        End If
        filePath = p.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText(";9"))
        If bfk Then
            lstResults.Items.Add(vbTab & AppGlobals.DecodeText("") & Path.GetFileName(filePath))
        Else
            lstResults.Items.Add(vbTab & AppGlobals.DecodeText("") & Path.GetFileName(filePath))
        End If
        filePath = p.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText("59;"))
        If bfl Then
            lstResults.Items.Add(vbTab & AppGlobals.DecodeText("") & Path.GetFileName(filePath))
        Else
            lstResults.Items.Add(vbTab & AppGlobals.DecodeText("") & Path.GetFileName(filePath))
        End If
        filePath = p.Replace(AppGlobals.DecodeText("lh"""), AppGlobals.DecodeText("558;"))
        If bfm Then
            lstResults.Items.Add(vbTab & AppGlobals.DecodeText("") & Path.GetFileName(filePath))
        Else
            lstResults.Items.Add(vbTab & AppGlobals.DecodeText("") & Path.GetFileName(filePath))
        End If

        If Not bgc Then
            If Not (bfb = x.lp) And Not (bfb = x.lq) Then
                Dim ok As Boolean
                Dim cacheDb As New cq
                Dim info As cq.cu = Nothing
                ok = False

                Dim source As String = om()
                source = sa(source)
                ok = cacheDb.arl(source)
                If ok = True Then
                    ok = cacheDb.arb(bez, 0, True, info)
                    If ok = True Then
                        lstResults.Items.Add(AppGlobals.DecodeText("i260G6AJ&:EG5P<@D>H<IBYLAQRHH`]P\Qe") & info.ajt & AppGlobals.DecodeText(")oy%$wt(?"))
                    Else
                        lstResults.Items.Add(AppGlobals.DecodeText("h15/F5@I=?EM)=HJ8S?CGAK?LE\ODTUKKq"))
                    End If
                End If

                If cacheDb.IsOpen Then
                    cacheDb.arn()
                End If
            End If
        End If

        lstResults.Refresh()

    End Sub
#End Region

End Class
End Namespace
