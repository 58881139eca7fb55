Imports System.Math
Imports System.IO
Imports Microsoft.VisualBasic.Interaction
Imports Microsoft.VisualBasic.FileIO
Imports System.Net.Sockets

Namespace DMThumbs
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    Private bfc As Integer
    Private bfd() As u
    Private bfe As Integer
    Private bfh() As w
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
        bi.vp = 0
        bi.vr = 0
        ReDim bi.vl(0)
        ReDim bi.vs(0)
        ReDim bi.vo(0)

        Dim showProgress As Boolean
        If bey.Length >= 512000 Then
            showProgress = True
            lblLoadIndex.Text = bi.alz("")
            lblLoadIndex.Left = 178
            lblLoadIndex.Top = 18
            lblLoadIndex.Visible = True
            Me.qg(1)
            PB1.Value = 0
            PB1.Visible = True
            lblLoadIndex.Refresh()
            PB1.Refresh()
        End If

        ok = bi.amb(bey)
        If ok = False Then
            bi.alt(bi.alz(".CAOCZWBU^ESaLZ[Y]gY]PTZ`ZoYWkYt`mkjyshf""imqk'pnkoq$<"), bi.alz(""), Me.Handle, bi.alz(""))
            Me.qf()
            Exit Sub
        End If

        headerOk = bi.amm(bey)
        If headerOk = False Then
            bi.alt(bi.alz(""), bi.alz(""), Me.Handle, bi.alz(""))
            Me.qf()
            Exit Sub
        End If

        If showProgress = True Then
            PB1.Value = 8
            PB1.Refresh()
        End If

        bi.amn(bey)

        If showProgress = True Then
            PB1.Value = 15
            PB1.Refresh()
        End If

        ok = bi.amx(bey)
        If ok = False Then
            bi.alt(bi.alz("6KIWKb_J]fM[iTbcaeoaeX\bhbwqfd Tjrvy&Zml#z#-O !%ut-#**8m ""-'L"), bi.alz(""), Me.Handle, bi.alz(""))
            Me.qf()
            Exit Sub
        End If

        If showProgress = True Then
            PB1.Value = 20
            PB1.Refresh()
        End If

        ok = bi.amy(bey)
        If ok = False Then
            bi.alt(bi.alz(",A?MAXU@S\CQ_JXYW[eW[NRX^Xmg\Zq;ak_^plpx tvuyhz!zn8"), bi.alz(""), Me.Handle, bi.alz(""))
            Me.qf()
            Exit Sub
        End If

        If showProgress = True Then
            PB1.Value = 25
            PB1.Refresh()
        End If

        bi.ana(bey)

        If showProgress = True Then
            PB1.Value = 30
            PB1.Refresh()
        End If

        bfi = bi.vp
        ReDim bfh(63)
        lvwCacheDetails.BeginUpdate()

        Dim index, foundIndex, savedIndex, percent As Integer

        Dim item As ListViewItem
        Dim ids() As String
        Dim count As Integer = 0
        Dim entries() As Integer = Nothing

        ReDim ids(UBound(bi.vo))
        For index = 0 To UBound(ids)
            ids(index) = bi.vo(index).acx
        Next

        For index = 0 To bi.vo.Length - 1

            If count > bfh.Length - 1 Then
                ReDim Preserve bfh(bfh.Length - 1 + 64)
            End If

            If showProgress = True Then
                If Int(30 + ((index + 1) * 100) / bi.vo.Length) > percent Then
                    percent = CInt(30 + ((index + 1) * 100) / bi.vo.Length)
                    If percent < PB1.Maximum Then
                        PB1.Value = percent
                    Else
                        PB1.Value = PB1.Maximum
                    End If
                    My.Application.DoEvents()
                End If
            End If

            If bi.vo(index).ada <> 5 And Not bi.vo(index).adb Then
                bfh(count).lg = bi.vo(index).lg
                bfh(count).lh = bi.vo(index).lh
                bfh(count).li = bi.vo(index).acy
                bfh(count).lj = bi.vo(index).acz

                If Not bfs And count < 100 Then
                    foundIndex = oz(count + 1)
                    If foundIndex = -1 Then
                        bi.alt(bi.alz(""), bi.alz(""), Me.Handle, bi.alz(""))
                        Me.qf()
                        Exit Sub
                    ElseIf foundIndex <> index Then
                        bi.alt(bi.alz(""), bi.alz(""), Me.Handle, bi.alz(""))
                        Me.qf()
                        Exit Sub
                    End If
                End If

                savedIndex = pb(count + 1)
                If savedIndex <> -1 Then
                    bfh(count).le = bi.vs(savedIndex).adc
                    bfh(count).lf = bi.vs(savedIndex).ade
                Else
                    bfh(count).le = ids(index)
                    If ids(index).Contains("_") Then
                        bi.anc(bi.vo(index).lg, False, entries)
                        If Not entries Is Nothing Then
                            If entries.Length > 0 Then
                                Dim offset As Integer
                                offset = (bi.vk.aco * bi.vo(index).lg) + 512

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
                                                bfh(count).lf = fileDate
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
                item.SubItems.Add(bfh(count).le)

                If bfh(count).lf.Year > 1970 Then
                    item.SubItems.Add(bfh(count).lf.ToShortDateString & Chr(32) & bfh(count).lf.ToShortTimeString)
                Else
                    item.SubItems.Add("-")
                End If

                item.SubItems.Add(FormatNumber(bfh(count).lh, 0, TriState.False, TriState.False, TriState.True) & Chr(32) & bi.alz("") & Chr(32))
                lvwCacheDetails.Items.Add(item)
                count = count + 1
            ElseIf bi.vo(index).ada = 5 Then
                bft = bi.vo(index).acz
            End If
        Next

        If bfi <> count Then
            bfi = count
        End If

        ReDim Preserve bfh(count)

        qc()
        bi.ve = -1
        oo(1)

        lvwCacheDetails.EndUpdate()
        bfq = 1
        ql()
        pq()
        pd()

        ReDim bi.vs(0)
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
        Dim upper As Integer = UBound(bi.vo)

        Do
            For index = 0 To upper
                If Val(bi.vo(index).acx) = atv Then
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
        Dim upper As Integer = UBound(bi.vo)

        allTens = True

        For index = 0 To upper
            If Val(bi.vo(index).acx) > 0 Then
                If Val(bi.vo(index).acx) Mod 10 <> 0 Then
                    allTens = False
                    Exit For
                End If
            End If
        Next

        If allTens = True Then
            bfr = True

            For index = 0 To upper
                If Val(bi.vo(index).acx) > 0 Then
                    bi.vo(index).acx = CStr(Val(bi.vo(index).acx) / 10)
                End If
            Next

            sequential = True
            For index = 0 To upper
                If Val(bi.vo(index).acx) > 0 Then
                    current = CInt(Val(bi.vo(index).acx))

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
            If Val(bi.vo(index).acx) > 0 Then
                bi.vo(index).acx = CStr(previous)
                previous = previous + 1
            End If
        Next

        bfs = True

    End Sub

    Public Function pb(ByVal atv As Integer) As Integer
        If bi.vr = 0 Then Return -1
        Dim index As Integer

        For index = 0 To UBound(bi.vs)
            If Val(bi.vs(index).add) = atv Then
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
        ReDim bi.uy(4095)
        bey.Read(bi.uy, 0, 4096)
        If bi.uy(0) <> 73 Or bi.uy(1) <> 77 Or bi.uy(2) <> 77 Or bi.uy(3) <> 77 Then
            Me.qf()
            Exit Sub
        End If
        bfc = bfc + 4
        pos = 4

        headerSize = bi.uy(bfc) + (bi.uy(bfc + 1) * 256) + (bi.uy(bfc + 2) * 256 * 256) + ((CInt(bi.uy(bfc + 3)) And 127) * 256 * 256 * 256)

        bfe = bi.uy(bfc + 8) + bi.uy(bfc + 9) * 256 + (bi.uy(bfc + 10) * 256 * 256) + ((CInt(bi.uy(bfc + 11)) And 127) * 256 * 256 * 256)

        bfc = bfc + headerSize
        pos = pos + headerSize

        If bfe = 0 Then Exit Sub

        If bfe >= 200 Then
            showProgress = True
            lblLoadIndex.Text = bi.alz("")
            lblLoadIndex.Left = 178
            lblLoadIndex.Top = 18
            lblLoadIndex.Visible = True
            Me.qg(1)
            PB1.Value = 0
            PB1.Visible = True
        End If

        ReDim bfd(63)

        lvwCacheDetails.BeginUpdate()

        If bi.vj Then
            lvwCacheDetails.EndUpdate()
            If showProgress = True Then lblLoadIndex.Visible = False : PB1.Visible = False
            Exit Sub
        End If

        Dim percent As Integer
        Dim item As ListViewItem

        While bfc <= bey.Length - 40
            Dim entryId As ULong = bi.uy(pos) + (CULng(bi.uy(pos + 1)) << 8) + (CULng(bi.uy(pos + 2)) << 16) + (CULng(bi.uy(pos + 3)) << 24) + _
                (CULng(bi.uy(pos + 4)) << 32) + (CULng(bi.uy(pos + 5)) << 40) + (CULng(bi.uy(pos + 6)) << 48) + (CULng(bi.uy(pos + 7)) << 56)

            If entryId > 0 Then
                If count > bfd.Length - 1 Then
                    ReDim Preserve bfd(bfd.Length - 1 + 64)
                End If

                bfd(count).kp = entryId

                item = New ListViewItem
                item.Text = Hex(entryId)
                lvwCacheDetails.Items.Add(item)

                bfd(count).kr = bi.uy(pos + 16) + (bi.uy(pos + 17) * 256) + (bi.uy(pos + 18) * 256 * 256) + ((CInt(bi.uy(pos + 19)) And 127) * 256 * 256 * 256)
                If bfd(count).kr = 0 Then
                    item.SubItems.Add("Yes")
                    bgt = bgt + 1
                Else
                    item.SubItems.Add("No")
                End If

                If Not bi.vc Then
                    If bgu = 0 Then
                        If bgt >= 5 Then
                            bgu = count
                        End If
                    End If
                End If

                Try
                    bfd(count).kq.kn = bi.uy(pos + 8) + bi.uy(pos + 9) * 256UI + bi.uy(pos + 10) * 256UI * 256UI + bi.uy(pos + 11) * 256UI * 256UI * 256UI
                    bfd(count).kq.ko = bi.uy(pos + 12) + bi.uy(pos + 13) * 256UI + bi.uy(pos + 14) * 256UI * 256UI + bi.uy(pos + 15) * 256UI * 256UI * 256UI
                Catch ex As Exception
                End Try

                Dim fileTime As Long = CLng(bi.uy(pos + 8)) + bi.uy(pos + 9) * 256 + (bi.uy(pos + 10) * 256 * 256) + (bi.uy(pos + 11) * 256 * 65536L) + _
                    (CLng(bi.uy(pos + 12)) * 65536L * 65536L) + (bi.uy(pos + 13) * 256 * 65536L * 65536L) + _
                    (CLng(bi.uy(pos + 14)) * 65536L * 65536L * 65536L) + ((CInt(bi.uy(pos + 15)) And 127) * 256 * 65536L * 65536L * 65536L)

                If fileTime = 0 Then
                    item.SubItems.Add(bi.alz("q3f"))
                    item.SubItems.Add(bi.alz("q3f"))
                Else
                    Try
                        entryDate = Date.FromFileTime(fileTime)
                    Catch
                        entryDate = Nothing
                    End Try
                    item.SubItems.Add(entryDate.ToShortDateString)
                    item.SubItems.Add(entryDate.ToLongTimeString)
                End If

                bfd(count).ks = bi.uy(pos + 20) + (bi.uy(pos + 21) * 256) + (bi.uy(pos + 22) * 256 * 256) + ((CInt(bi.uy(pos + 23)) And 127) * 256 * 256 * 256)

                If bfd(count).ks = Integer.MaxValue Then
                    item.SubItems.Add("-")
                Else
                    item.SubItems.Add("0x" & Hex(bfd(count).ks))
                End If

                bfd(count).kt = bi.uy(pos + 24) + (bi.uy(pos + 25) * 256) + (bi.uy(pos + 26) * 256 * 256) + ((CInt(bi.uy(pos + 27)) And 127) * 256 * 256 * 256)

                If bfd(count).kt = Integer.MaxValue Then
                    item.SubItems.Add("-")
                Else
                    item.SubItems.Add("0x" & Hex(bfd(count).kt))
                End If

                bfd(count).ku = bi.uy(pos + 28) + (bi.uy(pos + 29) * 256) + (bi.uy(pos + 30) * 256 * 256) + ((CInt(bi.uy(pos + 31)) And 127) * 256 * 256 * 256)

                If bfd(count).ku = Integer.MaxValue Then
                    item.SubItems.Add("-")
                Else
                    item.SubItems.Add("0x" & Hex(bfd(count).ku))
                End If

                bfd(count).kv = bi.uy(pos + 32) + (bi.uy(pos + 33) * 256) + (bi.uy(pos + 34) * 256 * 256) + ((CInt(bi.uy(pos + 35)) And 127) * 256 * 256 * 256)

                If bfd(count).kv = Integer.MaxValue Then
                    item.SubItems.Add("-")
                Else
                    item.SubItems.Add("0x" & Hex(bfd(count).kv))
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

            If pos + 39 > bi.uy.Length - 1 Then
                pos = 0
                If bey.Length - bfc < 4096 Then
                    readSize = CInt(bey.Length - bfc - 1)
                Else
                    readSize = 4095
                End If
                ReDim bi.uy(readSize)
                bey.Seek(bfc, SeekOrigin.Begin)
                bey.Read(bi.uy, 0, readSize + 1)
            End If

        End While
        lvwCacheDetails.EndUpdate()

        Dim answer As Integer
        Dim message As String
        Dim title As String = bi.alz("")

        If bfe > count Then
            If bi.uv Then
                Dim buttons(1) As String
                buttons(0) = bi.alz("")
                buttons(1) = bi.alz("")

                message = bi.alz("CXVm\bY[os_cgaxwnu!cui%zy&rxr,&""/$&w&4'w58#(4)'5?'+B17-:9=:4D6MBFP9FJKOKPf") & vbCrLf & vbCrLf & _
                    bi.alz("") & bfe & vbCrLf & _
                    bi.alz("") & count & vbCrLf & vbCrLf & _
                    bi.alz("")

                answer = bi.ani(Me.Handle, title, title, message, _
                             "", buttons, bi.alz(""), Me.p, bi.bn.abd, Nothing)
                If answer <> 1 Then
                    bgm = True
                    Me.qf()
                    Exit Sub
                End If

                bfe = count
            Else
                message = bi.alz("CXVm\bY[os_cgaxwnu!cui%zy&rxr,&""/$&w&4'w58#(4)'5?'+B17-:9=:4D6MBFP9FJKOKPf") & vbCrLf & vbCrLf & _
                    bi.alz("") & bfe & vbCrLf & _
                    bi.alz("") & count & vbCrLf & vbCrLf & _
                    bi.alz("Dpxk`y!dh$uuz rlwq-'#0-&*$52%1&:!<%267;7<D9=G6<2?>B?9I;R>BF@eX""N[ZQX_\OZPd^ZgP]]dZ`hY4")

                answer = MsgBox(message, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "RENRITIA Thumbs")
                If answer = MsgBoxResult.No Then
                    bgm = True
                    Me.qf()
                    Exit Sub
                End If
                bfe = count
            End If
        ElseIf bfe < count Then
            If bi.uv Then
                Dim buttons(1) As String
                buttons(0) = bi.alz("")
                buttons(1) = bi.alz("")

                answer = bi.ani(Me.Handle, title, title, bi.alz("v0.E4:13GK7;?9POFMT;MAXRQYJPJ_YUbWYOYgZOhkSWnWdhimin)wFrzmb #fj&ww!""tnys/)%2/(,&74'3(<#>'489=9>F26:4YL);5IQ;GTSJQXUHSI]WS`JV'"), "", buttons, _
                             bi.alz(""), Me.p, bi.bn.abd, Nothing)
                If answer <> 1 Then
                    bgm = True
                    Me.qf()
                    Exit Sub
                End If

                bfe = count
            Else
                message = bi.alz("s-/:C28/1EI59=7NA6OR:>U>KOPTPUk") & vbCrLf & vbCrLf & _
                               bi.alz("n?LKBIPM@KAUOKXANNUKQYJaVXNXTZTicXZenZ^b\7")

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

        Dim filePath As String = p.Replace(bi.alz("lh"""), bi.alz("55"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            bfj = True
        Else
            bfj = False
        End If

        filePath = p.Replace(bi.alz("lh"""), bi.alz(";9"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            bfk = True
        Else
            bfk = False
        End If

        filePath = p.Replace(bi.alz("lh"""), bi.alz("59;"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            bfl = True
        Else
            bfl = False
        End If

        filePath = p.Replace(bi.alz("lh"""), bi.alz("558;"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            bfm = True
        Else
            bfm = False
        End If

        qa()
        bi.ve = -1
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
        Dim prefix As String = bi.alz("")

        lblResults.Text = bi.alz("")
        lstResults.Items.Clear()
        If p = "" Then
            lstResults.Items.Add(bi.alz("\#0w $y5'+y""$$"))
            Exit Sub
        End If

        If bfa Then
            If bfb = x.lk Then
                lstResults.Items.Add(bi.alz("") & bfe)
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
                        lstResults.Items.Add(bi.alz("i260G6AJ&:EG5P<@D>H<IBYLAQRHH`]P\Qe") & info.ajt & bi.alz(")oy%$wt(?"))
                    Else
                        lstResults.Items.Add(bi.alz("h15/F5@I=?EM)=HJ8S?CGAK?LE\ODTUKKq"))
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
                lstResults.Items.Add(bi.alz(""))
            End If

            If bft.Year > 1970 Then
                lstResults.Items.Add(bi.alz("") & bft.ToShortDateString & Chr(32) & bft.ToShortTimeString)
            End If

            Exit Sub
        End If

        Dim filePath As String = p.Replace(bi.alz("lh"""), bi.alz("55"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            bfj = True
        Else
            bfj = False
        End If

        filePath = p.Replace(bi.alz("lh"""), bi.alz(";9"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            bfk = True
        Else
            bfk = False
        End If

        filePath = p.Replace(bi.alz("lh"""), bi.alz("59;"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            bfl = True
        Else
            bfl = False
        End If

        filePath = p.Replace(bi.alz("lh"""), bi.alz("558;"))

        If My.Computer.FileSystem.FileExists(filePath) Then
            bfm = True
        Else
            bfm = False
        End If

        lstResults.Items.Add(bi.alz("\'wu(2y""& /8S"))
        filePath = p.Replace(bi.alz("lh"""), bi.alz("55"))
        If bfj Then
            lstResults.Items.Add(vbTab & bi.alz("") & Path.GetFileName(filePath))
        Else
            lstResults.Items.Add(vbTab & bi.alz("") & Path.GetFileName(filePath))
        End If
        filePath = p.Replace(bi.alz("lh"""), bi.alz(";9"))
        If bfk Then
            lstResults.Items.Add(vbTab & bi.alz("") & Path.GetFileName(filePath))
        Else
            lstResults.Items.Add(vbTab & bi.alz("") & Path.GetFileName(filePath))
        End If
        filePath = p.Replace(bi.alz("lh"""), bi.alz("59;"))
        If bfl Then
            lstResults.Items.Add(vbTab & bi.alz("") & Path.GetFileName(filePath))
        Else
            lstResults.Items.Add(vbTab & bi.alz("") & Path.GetFileName(filePath))
        End If
        filePath = p.Replace(bi.alz("lh"""), bi.alz("558;"))
        If bfm Then
            lstResults.Items.Add(vbTab & bi.alz("") & Path.GetFileName(filePath))
        Else
            lstResults.Items.Add(vbTab & bi.alz("") & Path.GetFileName(filePath))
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
                        lstResults.Items.Add(bi.alz("i260G6AJ&:EG5P<@D>H<IBYLAQRHH`]P\Qe") & info.ajt & bi.alz(")oy%$wt(?"))
                    Else
                        lstResults.Items.Add(bi.alz("h15/F5@I=?EM)=HJ8S?CGAK?LE\ODTUKKq"))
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
