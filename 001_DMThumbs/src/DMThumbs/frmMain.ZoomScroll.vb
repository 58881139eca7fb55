' Renders the zoomed thumbnail and keeps picThumb, the scrollbars hs1 and vs1 and the corner block
' picBlock in step with the image's size inside picPanel. DrawZoomedBitmap scales
' biThumb.gSourceImg by dZoomLevel into a new bitmap on picThumb. ImageUpdate then compares that
' image with the panel, picks a horizontal bar, a vertical bar, both or none, and carries the
' scroll position across. PosNoneBig starts instead from which bars are visible and syncs their
' values with the picture's offset. The shared flag scrollbarsNeeded marks AutoSize scrolling
' mode, so the first call that needs bars centres the view and later calls keep the old position.
Namespace DMThumbs
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    Private Sub DrawZoomedBitmap()
        ' Without a source there is nothing to scale, so SetZoomButtons and ValidateFunctionButtons run and no bitmap
        ' is made.
        If biThumb.gSourceImg Is Nothing Then
            SetZoomButtons()
            ValidateFunctionButtons()
            Exit Sub
        End If

        Dim tgMainImg As Bitmap
        Dim tmpMainGfx As Graphics

        ' The output size is the source size times dZoomLevel, rounded by CInt, so an 800x600
        ' source at 1.5 becomes 1200x900; the Graphics object is disposed before the bitmap is
        ' handed to picThumb.
        tgMainImg = New Bitmap(CInt(biThumb.gSourceImg.Width * dZoomLevel), CInt(biThumb.gSourceImg.Height * dZoomLevel))
        tmpMainGfx = Graphics.FromImage(tgMainImg)

        tmpMainGfx.DrawImage(biThumb.gSourceImg, 0, 0, tgMainImg.Width, tgMainImg.Height)
        tmpMainGfx.Dispose()
        picThumb.Image = tgMainImg
    End Sub

    Private Sub PosNoneBig()

        Dim blScrollX As Boolean
        Dim blScrollY As Boolean
        Dim locX As Integer = 0
        Dim locY As Integer = 0

        ' With no image there is nothing to scroll, so ZoomReset takes over the layout.
        If picThumb.Image Is Nothing Then
            ZoomReset()
            Exit Sub
        End If

        ' Here blScrollY follows the vertical bar's visibility and blScrollX the horizontal one's,
        ' unlike ImageUpdate, where they mean the image is wider or taller than the panel.
        If vs1.Visible Then
            blScrollY = True
        End If
        If hs1.Visible Then
            blScrollX = True
        End If

        ' The scroll values mirror the picture's negative offset, so a Top of -150 gives vs1.Value
        ' 150, and a positive offset is pulled back to 0; a ScrollBar rejects a Value above its
        ' Maximum, so the offset must stay within the image size set just above.
        If (blScrollY And blScrollX) Then
            hs1.Maximum = picThumb.Image.Width
            vs1.Maximum = picThumb.Image.Height
            If Not (picThumb.Top > 0) Then
                vs1.Value = -(picThumb.Top)
            Else
                picThumb.Top = 0
                vs1.Value = 0
            End If
            If Not (picThumb.Left > 0) Then
                hs1.Value = -(picThumb.Left)
            Else
                picThumb.Left = 0
                hs1.Value = 0
            End If
        ElseIf (blScrollY) Then
            hs1.Maximum = picThumb.Image.Width
            vs1.Visible = False
            hs1.Visible = True
            hs1.LargeChange = picPanel.Width
            If Not (picThumb.Left > 0) Then
                hs1.Value = -(picThumb.Left)
            Else
                hs1.Value = 0
            End If
        ElseIf (blScrollX) Then
            vs1.Maximum = picThumb.Image.Height
            vs1.Visible = True
            hs1.Visible = False
            vs1.LargeChange = picPanel.Height
            If Not (picThumb.Top > 0) Then
                vs1.Value = -(picThumb.Top)
            Else
                vs1.Value = 0
            End If
        Else
            ZoomReset()
        End If

    End Sub

    Private Sub ImageUpdate()

        Dim blScrollX As Boolean
        Dim blScrollY As Boolean

        Dim locX As Integer = 0
        Dim locY As Integer = 0


        If picThumb.Image Is Nothing Then
            ZoomReset()
            Exit Sub
        End If

        ' blScrollY is set when the image is wider than the panel and drives hs1; blScrollX is set
        ' when it is taller and drives vs1.
        If picThumb.Image.Width > picPanel.Width Then
            blScrollY = True
        End If

        If picThumb.Image.Height > picPanel.Height Then
            blScrollX = True
        End If

        If (blScrollX And blScrollY) Then
            ' Each bar is 18 pixels shorter than the panel so the two bars and picBlock fit
            ' together; Maximum is the image size and a page is the visible span.
            hs1.Width = picPanel.Width - 18
            vs1.Height = picPanel.Height - 18
            hs1.Visible = True
            vs1.Visible = True
            picBlock.Visible = True
            hs1.Maximum = picThumb.Image.Width
            vs1.Maximum = picThumb.Image.Height
            vs1.LargeChange = picPanel.Height - 18
            hs1.LargeChange = picPanel.Width - 18
            ' The first switch into scrolling centres the view: an image 1000 high in a 418 panel
            ' gives (1000 - 400) / 2 = 300 for vs1. The / is floating-point division, and the
            ' result is rounded when it is stored in an Integer.
            If scrollbarsNeeded <> True Then
                scrollbarsNeeded = True
                picThumb.SizeMode = PictureBoxSizeMode.AutoSize
                hs1.Value = 0
                vs1.Value = 0
                locY = (picThumb.Image.Height - (picPanel.Height - 18)) / 2
                locX = (picThumb.Image.Width - (picPanel.Width - 18)) / 2
            ElseIf Not (hs1.Visible) And vs1.Visible Then
                picThumb.Left = 0
                locX = hs1.Top - (picThumb.Top + picThumb.Image.Height)
                If locX > 0 Then
                    picThumb.Top += locX
                Else
                    locX = 0
                End If
                locY = (vs1.Value - locX) * (picThumb.Image.Height - (picPanel.Height - 18)) / (vs1.Maximum - (picPanel.Height - 18))
                locX = (picThumb.Width - (picPanel.Width - 18)) / 2
                hs1.Value = 0
                vs1.Value = 0
            ElseIf Not (vs1.Visible) And hs1.Visible Then
                picThumb.Top = 0
                locY = vs1.Left - (picThumb.Left + picThumb.Width)
                If locY > 0 Then
                    picThumb.Left += locY
                Else
                    locY = 0
                End If
                locX = (hs1.Value - locY) * (picThumb.Image.Width - (picPanel.Width - 18)) / (hs1.Maximum - (picPanel.Width - 18))
                locY = (picThumb.Image.Height - (picPanel.Height - 18)) / 2
                hs1.Value = 0
                vs1.Value = 0
            Else
                ' On later calls, if the picture's bottom edge sits above hs1, the picture moves
                ' down by that gap and the gap comes off the old value. Maximum already equals the
                ' image height, so the ratio is 1: a Value of 120 with a 20 pixel gap gives 100.
                Dim iGapTop As Integer = hs1.Top - (picThumb.Top + picThumb.Height)
                If iGapTop > 0 Then
                    picThumb.Top += iGapTop
                Else
                    iGapTop = 0
                End If
                Dim iGapLeft As Integer = vs1.Left - (picThumb.Left + picThumb.Width)
                If iGapLeft > 0 Then
                    picThumb.Left += iGapLeft
                Else
                    iGapLeft = 0
                End If
                locY = (vs1.Value - iGapTop) * (picThumb.Image.Height - (picPanel.Height - 18)) / (vs1.Maximum - (picPanel.Height - 18))
                locX = (hs1.Value - iGapLeft) * (picThumb.Image.Width - (picPanel.Width - 18)) / (hs1.Maximum - (picPanel.Width - 18))
                ' Both values are zeroed first, so a negative result below leaves that bar at 0.
                hs1.Value = 0
                vs1.Value = 0
            End If
            If locY >= 0 Then
                vs1.Value = locY
            End If
            If locX >= 0 Then
                hs1.Value = locX
            End If
        ElseIf (blScrollY) Then
            ' Only the width overflows: the horizontal bar alone spans the panel less 3 pixels,
            ' and vs1 and picBlock are hidden.
            hs1.Width = picPanel.Width - 3
            hs1.Visible = True
            vs1.Visible = False
            picBlock.Visible = False
            hs1.Maximum = picThumb.Image.Width
            hs1.LargeChange = picPanel.Width
            If scrollbarsNeeded <> True Then
                scrollbarsNeeded = True
                hs1.Value = 0
                picThumb.SizeMode = PictureBoxSizeMode.AutoSize
                ' The picture is centred vertically above the bar: a panel 500 high and an image
                ' 300 high give (500 - 18 - 300) / 2 = 91. locX centres horizontally, so a picture
                ' 1200 wide in a 600 panel gives 300.
                locX = picPanel.Height - 18 - picThumb.Image.Height
                picThumb.Top = locX / 2
                locX = (picThumb.Width - picPanel.Width) / 2
            ElseIf (hs1.Visible And vs1.Visible) Then
                locX = picPanel.Width - (picThumb.Left + picThumb.Width)
                If locX > 0 Then
                    picThumb.Left += locX
                Else
                    locX = 0
                End If
                locX = (hs1.Value - locX) * (picThumb.Width - (picPanel.Width)) / (hs1.Maximum - (picPanel.Width - 18))
                hs1.Value = 0
                locY = picPanel.Height - 18 - picThumb.Image.Height
                picThumb.Top = locY / 2
            ElseIf Not (hs1.Visible) And (vs1.Visible) Then
                hs1.Value = 0
                hs1.Visible = True
                locY = picPanel.Height - 18 - picThumb.Image.Height
                picThumb.Top = locY / 2
                locX = picThumb.Image.Width - picPanel.Width
                locX = locX / 2
            Else
                ' Later calls re-centre vertically and close any gap at the right edge. The old
                ' value is then scaled: Value 200 with no gap, picture width and Maximum 1200, and
                ' panel 600 gives 200 * 600 / 600 = 200.
                locY = picPanel.Height - 18 - picThumb.Image.Height
                picThumb.Top = locY / 2
                locY = picPanel.Width - (picThumb.Left + picThumb.Width)
                If locY > 0 Then
                    picThumb.Left += locY
                Else
                    locY = 0
                End If
                locX = (hs1.Value - locY) * (picThumb.Width - picPanel.Width) / (hs1.Maximum - picPanel.Width)
                hs1.Value = 0
            End If
            ' A negative position leaves hs1 at the 0 set above.
            If locX >= 0 Then
                hs1.Value = locX
            End If
        ElseIf (blScrollX) Then
            ' Only the height overflows: vs1 alone spans the panel less 3 pixels, and the picture
            ' is centred horizontally to its left.
            hs1.Visible = False
            vs1.Height = picPanel.Height - 3
            vs1.Visible = True
            picBlock.Visible = False
            vs1.Maximum = picThumb.Image.Height
            vs1.LargeChange = picPanel.Height
            If scrollbarsNeeded <> True Then
                scrollbarsNeeded = True
                vs1.Value = 0
                picThumb.SizeMode = PictureBoxSizeMode.AutoSize
                ' The first switch centres vertically: an image 900 high in a 500 panel gives (900
                ' - 500) / 2 = 200 for vs1.
                locY = picPanel.Width - 18 - picThumb.Image.Width
                picThumb.Left = locY / 2
                locY = picThumb.Image.Height - picPanel.Height
                locY = locY / 2
            ElseIf (vs1.Visible And hs1.Visible) Then
                locY = picPanel.Height - (picThumb.Top + picThumb.Height)
                If locY > 0 Then
                    picThumb.Top += locY
                Else
                    locY = 0
                End If
                locY = (vs1.Value - locY) * (picThumb.Height - picPanel.Height) / (vs1.Maximum - (picPanel.Height - 18))
                vs1.Value = 0
                locX = picPanel.Width - 18 - picThumb.Width
                picThumb.Left = locX / 2
            ElseIf (Not (vs1.Visible)) And (hs1.Visible) Then
                vs1.Value = 0
                locX = picPanel.Width - 18 - picThumb.Image.Width
                picThumb.Left = locX / 2
                locY = picThumb.Height - picPanel.Height
                locY = locY / 2
            Else
                ' Later calls re-centre horizontally, close any gap under the picture's bottom
                ' edge, and scale the old vs1 value the same way as the horizontal case.
                locX = picPanel.Width - 18 - picThumb.Image.Width
                picThumb.Left = locX / 2
                locY = picPanel.Height - (picThumb.Top + picThumb.Height)
                If locY > 0 Then
                    picThumb.Top += locY
                Else
                    locY = 0
                End If
                locY = (vs1.Value - locY) * (picThumb.Height - picPanel.Height) / (vs1.Maximum - (picPanel.Height))
                vs1.Value = 0
            End If

            If locY >= 0 Then
                vs1.Value = locY
            End If
        Else
            ' The image fits both ways. Leaving scrolling mode stretches picThumb over the whole
            ' panel in CenterImage mode and hides both bars and picBlock; when the flag is already
            ' False, nothing changes.
            If scrollbarsNeeded = True Then
                scrollbarsNeeded = False
                picThumb.Width = picPanel.Width
                picThumb.Height = picPanel.Height
                picThumb.Left = 0
                picThumb.Top = 0
                picThumb.SizeMode = PictureBoxSizeMode.CenterImage
                hs1.Visible = False
                vs1.Visible = False
                picBlock.Visible = False
                Exit Sub
            End If
        End If
    End Sub

End Class
End Namespace
