Option Strict On
Option Explicit On
Imports System.IO

Namespace DMThumbs
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Dim zoomValue As Double
    ''' <summary>
    ''' True while the last update found the image larger than the panel and left picThumb in
    ''' AutoSize mode. False once it was reset to fill the panel. The first oversized update after
    ''' False centres the view.
    ''' </summary>
    Dim scrollbarsNeeded As Boolean
    Dim licenseCheckActive As Boolean

    Private Sub ZoomThumb()

        'set the default scrollbar values
        Dim thumbTop As Integer = 0
        Dim thumbLeft As Integer = 0

        'check if the pic is NULL
        If picThumb.Image Is Nothing Then
            'bail if it is ...
            Call ResetWandH()
            Return
        End If

        'set the booleans to determine if the scroll bars need to be displayed
        Dim hScrollBarVisible As Boolean
        If PreviewImage.Width * zoomValue > picPanel.Width Then
            hScrollBarVisible = True
        End If

        Dim vScrollBarVisible As Boolean
        If PreviewImage.Height * zoomValue > picPanel.Height Then
            vScrollBarVisible = True
        End If

        'both are needed
        If hScrollBarVisible And vScrollBarVisible Then
            If Not scrollbarsNeeded Then
                'the bars arent being shown at the moment, but need to be
                scrollbarsNeeded = True

                'set the resizing now
                picThumb.SizeMode = PictureBoxSizeMode.AutoSize

                'do the resizing
                hs1.Width = picPanel.Width - 18
                vs1.Height = picPanel.Height - 18
                hs1.Visible = True
                vs1.Visible = True
                picBlock.Visible = True

                'reset scrollbars
                hs1.Value = 0
                vs1.Value = 0

                'set the toppoint
                thumbTop = CInt((picThumb.Height - (picPanel.Height - 18)) / 2)

                'set the leftpoint
                thumbLeft = CInt((picThumb.Width - (picPanel.Width - 18)) / 2)

            ElseIf (Not hs1.Visible) And vs1.Visible Then
                'set the resizing now
                hs1.Width = picPanel.Width - 18
                vs1.Height = picPanel.Height - 18
                hs1.Visible = True
                picBlock.Visible = True

                picThumb.Left = 0

                'set the top point
                thumbTop = CInt(((vs1.Value * (picThumb.Height - (picPanel.Height - 18))) _
                    / (vs1.Maximum - (picPanel.Height - 18))))

                'set the leftpoint
                thumbLeft = CInt((picThumb.Width - (picPanel.Width - 18)) / 2)

                'reset scrollbars
                hs1.Value = 0
                vs1.Value = 0

            ElseIf hs1.Visible And (Not vs1.Visible) Then
                'set the resizing now
                hs1.Width = picPanel.Width - 18
                vs1.Height = picPanel.Height - 18
                vs1.Visible = True
                picBlock.Visible = True

                picThumb.Top = 0

                'set the leftpoint
                thumbLeft = CInt(((hs1.Value * (picThumb.Width - (picPanel.Width - 18))) _
                    / (hs1.Maximum - (picPanel.Width - 18))))

                'set the top point
                thumbTop = CInt((picThumb.Height - (picPanel.Height - 18)) / 2)

                'reset scrollbars
                hs1.Value = 0
                vs1.Value = 0
            Else
                'set the top point
                thumbTop = CInt(((vs1.Value * (picThumb.Height - (picPanel.Height - 18))) _
                    / (vs1.Maximum - (picPanel.Height - 18))))

                'set the leftpoint
                thumbLeft = CInt(((hs1.Value * (picThumb.Width - (picPanel.Width - 18))) _
                    / (hs1.Maximum - (picPanel.Width - 18))))

                'reset scrollbars
                hs1.Value = 0
                vs1.Value = 0
            End If

            'adjust the scrollbar vals
            hs1.Maximum = picThumb.Image.Width
            vs1.Maximum = picThumb.Image.Height
            vs1.LargeChange = picPanel.Height - 18
            hs1.LargeChange = picPanel.Width - 18

            If thumbTop >= 0 Then
                vs1.Value = thumbTop
            End If

            If thumbLeft >= 0 Then
                hs1.Value = thumbLeft
            End If

        ElseIf hScrollBarVisible Then
            'set the horizontal scrollbar only
            If Not scrollbarsNeeded Then
                scrollbarsNeeded = True
                hs1.Width = picPanel.Width - 3
                hs1.Visible = True

                'reset scrollbar
                hs1.Value = 0

                'set the resizing
                picThumb.SizeMode = PictureBoxSizeMode.AutoSize

                'set the top point
                Dim diffy As Integer = (picPanel.Height - 18) - picThumb.Height
                picThumb.Top = CInt(diffy / 2)

                'set the leftpoint
                thumbLeft = CInt((picThumb.Width - picPanel.Width) / 2)
            ElseIf hs1.Visible And vs1.Visible Then
                vs1.Visible = False
                picBlock.Visible = False
                hs1.Width = picPanel.Width - 3

                'set the thumbLeft
                thumbLeft = CInt(((hs1.Value * (picThumb.Width - picPanel.Width)) _
                    / (hs1.Maximum - (picPanel.Width - 18))))

                'reset the hscrollbar
                hs1.Value = 0

                'set the top point
                Dim diffy As Integer = (picPanel.Height - 18) - picThumb.Height
                picThumb.Top = CInt(diffy / 2)

            ElseIf (Not hs1.Visible) And vs1.Visible Then
                vs1.Visible = False
                hs1.Width = picPanel.Width - 3

                'reset the hscrollbar
                hs1.Value = 0
                hs1.Visible = True

                'set the top point
                Dim diffy As Integer = (picPanel.Height - 18) - picThumb.Height
                picThumb.Top = CInt(diffy / 2)

                'set the thumbLeft
                Dim diffx As Integer = (picThumb.Width - picPanel.Width)
                thumbLeft = CInt(diffx / 2)
            Else
                'set the top point
                Dim diffy As Integer = (picPanel.Height - 18) - picThumb.Height
                picThumb.Top = CInt(diffy / 2)

                'set the thumbLeft
                thumbLeft = CInt((hs1.Value * (picThumb.Width - picPanel.Width)) _
                    / (hs1.Maximum - picPanel.Width))

                'reset the hscrollbar
                hs1.Value = 0
            End If

            'adjust the scrollbar vals
            hs1.Maximum = picThumb.Image.Width
            hs1.LargeChange = picPanel.Width

            'assign the val to the scroller
            If thumbLeft >= 0 Then
                hs1.Value = thumbLeft
            End If
        ElseIf vScrollBarVisible Then

            'set the vertical scrollbar only
            If Not scrollbarsNeeded Then
                scrollbarsNeeded = True
                vs1.Height = picPanel.Height - 3
                vs1.Value = 0
                vs1.Visible = True

                'set the resizing
                picThumb.SizeMode = PictureBoxSizeMode.AutoSize

                'set the left point
                Dim diffx As Integer = (picPanel.Width - 18) - picThumb.Width
                picThumb.Left = CInt(diffx / 2)

                'set the toppoint
                Dim diffy As Integer = (picThumb.Height - picPanel.Height)
                thumbTop = CInt(diffy / 2)
            ElseIf vs1.Visible And hs1.Visible Then
                hs1.Visible = False
                picBlock.Visible = False
                vs1.Height = picPanel.Height - 3

                'set the thumbtop
                thumbTop = CInt(((vs1.Value * (picThumb.Height - picPanel.Height)) _
                    / (vs1.Maximum - (picPanel.Height - 18))))

                'reset the vscrollbar
                vs1.Value = 0

                'set the left point
                Dim diffx As Integer = (picPanel.Width - 18) - picThumb.Width
                picThumb.Left = CInt(diffx / 2)

            ElseIf (Not vs1.Visible) And hs1.Visible Then
                hs1.Visible = False
                vs1.Height = picPanel.Height - 3

                'reset the vscrollbar
                vs1.Value = 0
                vs1.Visible = True

                'set the left point
                Dim diffx As Integer = (picPanel.Width - 18) - picThumb.Width
                picThumb.Left = CInt(diffx / 2)

                'set the thumbtop
                Dim diffy As Integer = (picThumb.Height - picPanel.Height)
                thumbTop = CInt(diffy / 2)
            Else
                'set the left point
                Dim diffx As Integer = (picPanel.Width - 18) - picThumb.Width
                picThumb.Left = CInt(diffx / 2)

                'set the thumbtop
                thumbTop = CInt((vs1.Value * (picThumb.Height - picPanel.Height)) _
                    / (vs1.Maximum - picPanel.Height))

                'reset the vscrollbar
                vs1.Value = 0
            End If


            'adjust the scrollbar vals
            vs1.Maximum = picThumb.Image.Height
            vs1.LargeChange = picPanel.Height

            'assign the val to the scroller
            If thumbTop >= 0 Then
                vs1.Value = thumbTop
            End If
        Else
            If scrollbarsNeeded Then
                scrollbarsNeeded = False

                picThumb.Width = picPanel.Width
                picThumb.Height = picPanel.Height

                picThumb.Left = 0
                picThumb.Top = 0
                picThumb.SizeMode = PictureBoxSizeMode.CenterImage
                hs1.Visible = False
                vs1.Visible = False
                picBlock.Visible = False
            End If

            Return
        End If
    End Sub

    Private Sub btnZoomIn_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles btnZoomIn.Click

        'check the zoom limit
        If zoomValue < 3 Then
            zoomValue += 0.25
        End If

        SetZoomButtons()

        'fire the prog event to show the prog bar
        Call PictureTransformPan()

    End Sub

    Private Sub btnZoomOut_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles btnZoomOut.Click

        'check the zoom limit
        If zoomValue > 0.25 Then
            zoomValue -= 0.25
        End If

        SetZoomButtons()

        'fire the prog event to show the prog bar
        Call PictureTransformPan()

    End Sub

    Private Sub rad32_CheckedChanged(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles rad32.CheckedChanged
        Dim VistaBlock() As Byte
        Dim b As Boolean
        Dim fsThumbCache As FileStream
        Dim VistaInfo As VistaEntry
        Dim ThumbFile As String
        Dim szTmp As String = ""


        'dispose of it if it already exists
        If PreviewImage IsNot Nothing Then
            PreviewImage.Dispose()
            PreviewImage = Nothing
            picThumb.Image = Nothing
            PreviewImageBytes = New Byte(0) {}
        End If

        If rad32.Checked Then
            picThumb.Visible = False

            'dispose of width and height
            Call ResetWandH()

            If p_IsCacheFile And (ThumbType = CacheFileType.VistaIndex) Then

                ThumbFile = OpenFilePath.Replace("idx", "32")

                If Not My.Computer.FileSystem.FileExists(ThumbFile) Then
                    Call EmptyThumb()
                    Return
                End If

                'open the file
                fsThumbCache = New FileStream(ThumbFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                If fsThumbCache Is Nothing Then
                    Call EmptyThumb()
                    Return
                End If


                'check if we have an entry
                If SdbIndex32(SelectedEntry).CacheOffset <> Int32.MaxValue Then
                    'check if the sig is there
                    VistaBlock = New Byte(1023) {}

                    'seek
                    fsThumbCache.Seek(SdbIndex32(SelectedEntry).CacheOffset, SeekOrigin.Begin)

                    'read
                    fsThumbCache.Read(VistaBlock, 0, 1024)

                    'parse the block
                    If (VistaBlock(0) = &H43) And (VistaBlock(1) = &H4D) _
                        And (VistaBlock(2) = &H4D) And (VistaBlock(3) = &H4D) Then

                        'get the second header
                        b = ReadVistaHeader(VistaBlock, 0, SdbIndex32(SelectedEntry).CacheOffset, VistaInfo)

                        'check the 2nd header
                        If Not b Then
                            'bail
                            fsThumbCache.Close()
                            Call EmptyThumb()
                            Return
                        Else
                            'get the image data
                            PreviewImage = ReturnImage(ThumbFile, VistaInfo.DataOffset, _
                                VistaInfo.DataSize, fsThumbCache)

                            If PreviewImage Is Nothing Then

                                If lblResults.Text <> DecodeString("") Then
                                    lblResults.Text = DecodeString("")
                                End If

                                lstResults.Items.Clear()

                                fsThumbCache.Close()
                                Call EmptyThumb()
                                Return

                            End If

                            'if we got here, try show the image
                            lblPicThumb.Visible = False

                            'show it mate
                            picThumb.Image = PreviewImage

                            'set the zoom amount
                            zoomValue = 1

                            'resize the zoom thumb and set the allign
                            Call SetZoomButtons()
                            Call ValidateFunctionButtons()

                            'setup the results
                            If lblResults.Text <> DecodeString("") Then
                                lblResults.Text = DecodeString("")
                            End If

                            lstResults.Items.Clear()
                            lstResults.Items.Add(DecodeString("") & Hex(SdbIndex32(SelectedEntry).EntryHash))
                            lstResults.Items.Add(DecodeString("") & VistaInfo.FileName)
                            lstResults.Items.Add(DecodeString("") & Hex(VistaInfo.DataChecksum))
                            lstResults.Items.Add(DecodeString("") & Hex(VistaInfo.HeaderChecksum))
                            lstResults.Items.Add(DecodeString("Quys/bvx3N5") & VistaInfo.Extension)

                            'close the file
                            fsThumbCache.Close()

                            'the pic thumb
                            szTmp = ReadCacheFileName(0, True)

                            'add it if we are exporting
                            If ReportStoreAvailable Then

                                'add it if it is present ...
                                SDBObj.EntryType = SdbEntryType.Vista
                                SDBObj.ModifiedDate = Date.FromFileTime(CType(SdbIndex32(SelectedEntry).LastModified.LowDateTime, Int64) _
                                    + (CType(SdbIndex32(SelectedEntry).LastModified.HighDateTime, Int64) * CType(256, Int64) * _
                                    CType(256, Int64) * CType(256, Int64) * CType(256, Int64)))
                                SDBObj.ModifiedOADate = SDBObj.ModifiedDate.ToOADate
                                SDBObj.EntryHash = Hex(SdbIndex32(SelectedEntry).EntryHash)

                                If VistaInfo.Extension <> Nothing Then
                                    SDBObj.Extension = VistaInfo.Extension
                                Else
                                    SDBObj.Extension = ""
                                End If

                                If VistaInfo.FileName <> Nothing Then
                                    SDBObj.FileName = VistaInfo.FileName
                                Else
                                    SDBObj.FileName = ""
                                End If

                                If PreviewImage Is Nothing Then
                                    SDBObj.ThumbWidth = 0
                                    SDBObj.ThumbHeight = 0
                                Else
                                    SDBObj.ThumbWidth = CType(PreviewImage.Width, Short)
                                    SDBObj.ThumbHeight = CType(PreviewImage.Height, Short)
                                    SDBObj.ThumbData = PreviewImageBytes
                                End If

                                SDBObj.DataOffset = VistaInfo.DataOffset
                                SDBObj.DataChecksum = Hex(VistaInfo.DataChecksum)
                                SDBObj.HeaderChecksum = Hex(VistaInfo.HeaderChecksum)
                                SDBObj.ThumbFileName = szTmp
                            End If

                        End If
                    Else
                        'close the file
                        fsThumbCache.Close()

                        'we go here if there is no header signature in the block
                        Call EmptyThumb()
                        Return
                    End If
                Else
                    'close the file
                    fsThumbCache.Close()

                    Call EmptyThumb()
                    Return
                End If

                'close the file
                fsThumbCache.Close()

            ElseIf p_IsCacheFile Then
                'get the image data
                PreviewImage = ReturnImage("", SdbIndex(SelectedEntry).DataOffset, _
                    SdbIndex(SelectedEntry).DataSize, FSVista)

                If PreviewImage Is Nothing Then

                    If lblResults.Text <> DecodeString("") Then
                        lblResults.Text = DecodeString("")
                    End If

                    lstResults.Items.Clear()
                    Call EmptyThumb()
                    Return

                End If

                'if we got here, try show the image
                lblPicThumb.Visible = False

                'show it mate
                picThumb.Image = PreviewImage

                'set the zoom amount
                zoomValue = 1

                'resize the zoom thumb and set the allign
                Call SetZoomButtons()
                Call ValidateFunctionButtons()

                'setup the results
                If lblResults.Text <> DecodeString("") Then
                    lblResults.Text = DecodeString("")
                End If

                lstResults.Items.Clear()
                lstResults.Items.Add(DecodeString("") & SdbIndex(SelectedEntry).FileName)
                lstResults.Items.Add(DecodeString("") & Hex(SdbIndex(SelectedEntry).DataChecksum))
                lstResults.Items.Add(DecodeString("") & Hex(SdbIndex(SelectedEntry).HeaderChecksum))

                'the pic thumb
                szTmp = ReadCacheFileName(0, True)

            End If

            'resize if need be
            Call ZoomThumb()
            picThumb.Visible = True
        End If
    End Sub

    Private Sub CheckForNewerVersion()
        Try
            Dim Title As String = DecodeString("58N<C:2@=5OB9>=")
            Dim Body As String = DecodeString("BL Ujxqgy'pj""+q q#*$+x+zz7y9/20$/)2A>1=2F@53J<:58B8;R9G>VSFJK[OQZ_WK]M[^f`\iPk7dXYpJiaZf)") & ChrW(13) _
                & ChrW(10) & ChrW(13) & ChrW(10) _
                & DecodeString("2OIFYLcLYY`NQckfenih_e_tncaxudbtkwi%om(""rt$-#&$s#x&5+!/1(355L")

            'check if we want the custom message box
            If UseCustomMsgBox Then
                Dim oTmp As MsgResult

                'do the build
                oTmp = ShowMsgBox(Me.Handle, "RENRITIA Thumbs", Title, Body, MsgButtons.OkOnly, MsgIcons.Critical)
            Else
                MsgBox(Body, Microsoft.VisualBasic.MsgBoxStyle.Critical Or Microsoft.VisualBasic.MsgBoxStyle.OkOnly, _
                    Title)
            End If
            'set the form title to reflect the registered status
            Text = Text & DecodeString("")

            If OpenFilePath <> "" Then
                RecentFileOpen()
            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub CheckIfRegistered()
        Try
            Dim aslbb(0) As Byte
            Dim bExists As Boolean

            'get the block
            bExists = ReadRegBlock(aslbb)

            If bExists Then
                For i As Integer = 73 To 76
                    aslbb(i) = 88
                Next
            End If

            Call WriteRegBlock(aslbb)

            'set the form title to reflect the registered status
            Text = "RENRITIA Thumbs" & DecodeString("")

            If OpenFilePath <> "" Then
                RecentFileOpen()
            End If

            Call ChangeColorState()

            'disable save inf also
            TS1.Btn1Enabled = False
            TS1.Btn2Enabled = False
            TS1.ourBtn3.Enabled = False
            TS1.ourBtnHelp.Enabled = False

        Catch ex As Exception

        End Try

    End Sub

    Private Sub dynTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles dynTimer.Elapsed, dynTimer2.Elapsed
        'get
        Dim bAslBB() As Byte
        ReDim bAslBB(0)
        Dim bData As Boolean
        Dim bLen As Integer
        Dim sRegCode As String
        Dim sKeyCode As String
        Dim sValCode As String
        Dim sDMCode As String

        sRegCode = ""
        sKeyCode = ""
        sValCode = ""
        sDMCode = ""

        CType(sender, System.Timers.Timer).Stop()

        'ditto check it ...
        bData = ReadRegBlock(bAslBB)

        If Not bData Then
            checkingForUpdates = False
            licenseCheckActive = False
        Else
            'we got rego data so check it
            'user name
            For bLen = 5 To 29
                sDMCode &= Chr(bAslBB(bLen))
            Next

            If RegCheck.IsExemptUser(sDMCode) Then

                'set the public var
                actGotData = True
                checkingForUpdates = False

                If InvokeRequired Then
                    Dim x As New InvokeDelegate(AddressOf CheckIfRegistered)
                    Invoke(x)


                    Return
                Else
                    'call the sub directly
                    CheckIfRegistered()
                    Return
                End If
            End If

            'get the regcode
            bLen = 41
            Do While (Not (bAslBB(bLen) = 48)) And (bLen < 56)
                sRegCode &= Chr(bAslBB(bLen))
                bLen += 1
            Loop

            'check it ...
            bData = RegCheck.IsValidRegCode(sDMCode, sRegCode)

            If bData Then
                'RegCode, compare it with the calculated code
                sKeyCode = ""
                For bLen = 65 To 72
                    sKeyCode &= Chr(bAslBB(bLen))
                Next

                Dim sTmp As String = Hex(actFlagToUse)
                sTmp = sTmp.ToUpper

                'expand the string to 8
                PadString(sTmp, "0", 8)

                'compare
                If sTmp = sKeyCode Then
                    'get the serials char
                    sValCode = ""
                    For bLen = 73 To 76
                        sValCode &= Chr(bAslBB(bLen))
                    Next

                    'check if it is XXXX - always register
                    If sValCode = "XXXX" Then
                        actGotData = True
                        checkingForUpdates = False

                    ElseIf sValCode <> "0000" Then
                        'read the expiry marker from loc 62..63..64
                        Dim sTmp2 As String = Chr(bAslBB(62)) & Chr(bAslBB(63)) & Chr(bAslBB(64))
                        If sTmp2 = "JK8" Then
                            'read the inst dayval
                            Dim sTmp3 As String = ""
                            For i As Integer = 30 To 33
                                sTmp3 &= Chr(bAslBB(i))
                            Next

                            Dim szLngInstDayValue As Integer = HexToInt(sTmp3)

                            'read the now dayval
                            Dim szLngNowDayValue As Integer = CInt(Now.ToOADate)

                            'read the last date field
                            Dim sLastDate As String = ""
                            For i As Integer = 86 To 89
                                sLastDate &= Chr(bAslBB(i))
                            Next

                            Dim szLastDate As Integer = HexToInt(sLastDate)

                            'more than 90 days since install
                            If szLngNowDayValue - szLngInstDayValue > 90 Then
                                Dim bGotExpired As Boolean = False

                                If szLastDate > szLngInstDayValue Then
                                    'more than 90 days since the last date as well
                                    If szLngNowDayValue - szLastDate > 90 Then
                                        bGotExpired = True
                                    End If
                                Else
                                    bGotExpired = True
                                End If

                                If bGotExpired Then
                                    Call Expire_the_preproducts(sValCode, sTmp, sDMCode, bAslBB)
                                End If
                            ElseIf szLngInstDayValue > szLngNowDayValue Then
                                'install date lies in the future
                                Call Expire_the_preproducts(sValCode, sTmp, sDMCode, bAslBB)
                            End If
                        Else
                            'no 3 chars in the exp section of the header
                            checkingForUpdates = False
                            licenseCheckActive = False
                        End If
                    End If
                Else
                    'fail, clear
                    checkingForUpdates = False
                    licenseCheckActive = False
                End If
            Else
                'fail, clear
                checkingForUpdates = False
                licenseCheckActive = False
            End If
        End If

        If Not checkingForUpdates Then
            If Not actGotData Then
                If InvokeRequired Then
                    Dim x As New InvokeDelegate(AddressOf CheckForNewerVersion)
                    Invoke(x)


                    Return
                Else
                    'call the sub directly
                    CheckForNewerVersion()
                    Return
                End If
            Else
                If InvokeRequired Then
                    Dim x As New InvokeDelegate(AddressOf CheckIfRegistered)
                    Invoke(x)


                    Return
                Else
                    'call the sub directly
                    CheckIfRegistered()
                    Return
                End If
            End If
        End If

    End Sub

    Private Sub Expire_the_preproducts(ByVal valCode As String, ByVal keyCode As String, _
    ByVal userCode As String, ByRef aslbb() As Byte)
        'prep
        Dim b As Boolean
        Dim bMgr As New CodeProcessor(2)
        Dim sData As String = ""
        Dim szTmp As String = ""
        sData = BuildCode(valCode & keyCode)
        sData = userCode & sData

        'proc
        b = bMgr.Process(sData, szTmp)

        If b Then
            'verify the data
            If (szTmp.Length = 11) And (szTmp.Substring(0, 4) = valCode) Then
                'prep the sval1
                Dim sVal1 As String = szTmp.Substring(4, 4)
                Dim sVal2 As String = szTmp.Substring(8, 3)
                If sVal2 = "420" Then
                    'hit, display msg
                    Dim sTitle420, sBody420 As String
                    sTitle420 = DecodeString("&=$/=09/4A56 74<84")
                    sBody420 = DecodeString(")><J>UDOX?ZNFYHV`\LZ\SZZh]Uk5?nH]kdZlu\r^gkacnh2") & ChrW(13) & ChrW(10) & ChrW(13) & ChrW(10) _
                    & DecodeString("$A;8K>UQEPGS[XYZmIS[P^WM_vQ^]lfbo[_e\tippxknrf0")

                    'check if we want the custom message box
                    If UseCustomMsgBox Then
                        Dim oTmp As MsgResult

                        'do the build
                        oTmp = ShowMsgBox(Me.Handle, "RENRITIA Thumbs", sTitle420, sBody420, MsgButtons.OkOnly, MsgIcons.Information)
                    Else
                        MsgBox(sBody420, Microsoft.VisualBasic.MsgBoxStyle.Information Or Microsoft.VisualBasic.MsgBoxStyle.OkOnly, _
                            sTitle420)
                    End If
                End If

                'check if it isnt a re-inst
                If sVal1 = "XXXX" Then
                    'got a rereg
                    actGotData = True
                    Call CheckIfRegistered()

                Else
                    Dim x As Integer
                    'reset dd
                    For x = 73 To 76
                        aslbb(x) = CByte(Asc(sVal1.Substring(x - 73, 1)))
                    Next

                    'set the expiration day val
                    Dim szLngDayValue As Integer = CInt(Now.ToOADate)
                    Dim sTmpExpDay As String = Hex(szLngDayValue)

                    For x = 86 To 89
                        aslbb(x) = CByte(Asc(sTmpExpDay.Substring(x - 86, 1)))
                    Next

                    'resave it
                    Call WriteRegBlock(aslbb)
                End If
            End If

        Else
            'fail, got expired
            'set the expiration day val
            Dim szLngDayValue As Integer = CInt(Now.ToOADate) - 90 + 7
            Dim sTmpExpDay As String = Hex(szLngDayValue)

            For x As Integer = 86 To 89
                aslbb(x) = CByte(Asc(sTmpExpDay.Substring(x - 86, 1)))
            Next

            'resave it
            Call WriteRegBlock(aslbb)
        End If

    End Sub

End Class
End Namespace
