''' <summary>
''' Modal message popup whose outcome is left in msgpopup.result as one value: 1, 2, 4 or 8 for soft
''' keys A to D, or 64, 128, 256, 512, 1024 or 2048 for the hardware conditions that timerReady
''' polls; each path that ends the popup sets DialogResult to OK.
''' </summary>
Public Class frmOBDAREX_Msgpopup
    ''' <summary>
    ''' Header image, 480 pixels wide, redrawn on every timerUpdateHeader tick and then reassigned
    ''' to picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    Private WithEvents timerReady As New Timer
    ''' <summary>
    ''' Key value of the last key accepted by KeyDown; KeyUp acts only when the released key matches
    ''' it, so a press cannot start on one key and finish on another.
    ''' </summary>
    Dim keydownvalue As Integer
    ''' <summary>
    ''' Restarted on every Load; KeyDown ignores presses in the first 100 ms after the popup
    ''' appears.
    ''' </summary>
    Dim swSinceLoaded As New Stopwatch
    ''' <summary>
    ''' Set when a KeyDown is ignored; the next KeyUp clears it and is ignored too, so that press
    ''' never reaches a button.
    ''' </summary>
    Dim keyuplockout As Boolean = False
    Dim g As Graphics = Me.CreateGraphics
    'ENCAP NEW

    Private WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' Soft key whose MouseDown came last: "A" to "D", or "-" after Load. MouseUp clicks a button
    ''' only if this matches it, so a release without a matching press does nothing.
    ''' </summary>
    Friend softKeyDown As Char
    Private Sub timerReady_Tick() Handles timerReady.Tick
        ' Every enabled condition is tested on each tick, and setting DialogResult does not stop
        ' the sub. If two conditions hold in the same tick, the later line's result overwrites the
        ' earlier one, for example 2048 replaces 1024.
        If msgpopup.exitontick Then If tec.intick() Then msgpopup.result = 128 : DialogResult = DialogResult.OK
        If msgpopup.exitonrfid Then If RFID_Status() <> 0 Then msgpopup.result = 64 : DialogResult = DialogResult.OK
        ' Device counts are polled here, which is why Load slows this timer to 1000 ms for the two
        ' FTDI conditions instead of 250 ms.
        If msgpopup.exitonftdiempty Then If ftdi.noofdevices("") = 0 Then msgpopup.result = 256 : DialogResult = DialogResult.OK
        If msgpopup.exitonftdisingle Then If ftdi.noofdevices("") = 1 Then msgpopup.result = 512 : DialogResult = DialogResult.OK
        If msgpopup.exitonUSBMemorystickConnected Then If usbdisk.noofusbdisks(True) > 0 Then msgpopup.result = 1024 : DialogResult = DialogResult.OK
        If msgpopup.exitonUSBMemorystickDisconnected Then If usbdisk.noofusbdisks(True) = 0 Then msgpopup.result = 2048 : DialogResult = DialogResult.OK
    End Sub
    ''' <summary>
    ''' Stops all three timers so none can tick after closing starts and change msgpopup.result or
    ''' DialogResult again.
    ''' </summary>
    Private Sub frmOBDAREX_Msgpopup_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerReady.Enabled = False
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
    End Sub
    Private Sub frmOBDAREX_Msgpopup_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        g.Dispose()
    End Sub
    Private Sub frmOBDAREX_Msgpopup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g.Dispose()
        g = Me.CreateGraphics   'a shown-again form has a new window
        ' Clears any key value left from an earlier showing of this form instance.
        keydownvalue = 0

        'everyone 1
        Me.BackColor = backgroundcolour
        Call layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        'everyone 2
        If msgpopup.exitonftdiempty Or msgpopup.exitonftdisingle Then timerReady.Interval = 1000 Else timerReady.Interval = 250
        timerReady.Enabled = True


        labTitle.Text = msgpopup.title
        ' Resets the key-handling state so a lockout or pressed soft key from an earlier showing
        ' does not carry over.
        keyuplockout = False
        softKeyDown = "-"c
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)

        timerUpdateHeader.Enabled = True
        menus.setupIdleExit(timerIdleExit, 0)
        swSinceLoaded.Reset()
        ' The stopwatch starts last, so the 100 ms key guard counts from the end of setup.
        swSinceLoaded.Start()

    End Sub
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redraws the header into the shared bitmap on every tick; reassigning Image makes the
        ' picture box show the new contents.
        drawHeader(headerbitmap, msgpopup.title, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub
    ''' <summary>
    ''' On idle timeout, a first caption equal to keyrefs(1) is treated as pressing A. Otherwise the
    ''' first button whose caption equals keyrefs(16) gives the result. If no caption matches, the
    ''' popup still closes with OK and msgpopup.result keeps whatever value it already had.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        If msgpopup.softCaptions(0) = lang.keyrefs(1) Then
            picboxSoftA_Click(Nothing, Nothing)
        Else
            If msgpopup.softCaptions(0) = lang.keyrefs(16) Then
                msgpopup.result = 1
            ElseIf msgpopup.softCaptions(1) = lang.keyrefs(16) Then
                msgpopup.result = 2
            ElseIf msgpopup.softCaptions(2) = lang.keyrefs(16) Then
                msgpopup.result = 4
            ElseIf msgpopup.softCaptions(3) = lang.keyrefs(16) Then
                msgpopup.result = 8
            End If
            DialogResult = DialogResult.OK
        End If

    End Sub

    Private Sub frmOBDAREX_Msgpopup_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        menus.kickIdleExit(timerIdleExit)
        ' A press within 100 ms of Load, or one that arrives while locked out, sets the lockout
        ' and exits. Auto-repeat keeps the lockout on until the key is released.
        If swSinceLoaded.ElapsedMilliseconds < 100 Or keyuplockout Then keyuplockout = True : Exit Sub
        keydownvalue = e.KeyValue
        ' A synthetic left-button event at 0,0 lets keys follow the same MouseDown and MouseUp
        ' path as touch, including the button colour changes.
        Dim m As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            ' Escape shares F1, so it acts as soft key A.
            Case Keys.F1, Keys.Escape : picboxSoftA_MouseDown(sender, m)
            Case Keys.F2 : picboxSoftB_MouseDown(sender, m)
            Case Keys.F3 : picboxSoftC_MouseDown(sender, m)
            Case Keys.F4 : picboxSoftD_MouseDown(sender, m)
            Case Keys.Enter
                ' Enter picks a button by caption in this order: keyrefs(16), then keyrefs(10),
                ' then keyrefs(8), using the first index that holds it. If none of these is
                ' present, Enter acts on A only when A is captioned keyrefs(1) and B, C and D are
                ' empty; otherwise it does nothing.
                If msgpopup.softCaptions.Contains(lang.keyrefs(16)) Then
                    Array.IndexOf(msgpopup.softCaptions, lang.keyrefs(16), 0, msgpopup.softCaptions.Count)
                    picboxSoftX_MouseDown(sender, m, Array.IndexOf(msgpopup.softCaptions, lang.keyrefs(16), 0, msgpopup.softCaptions.Count))
                ElseIf msgpopup.softCaptions.Contains(lang.keyrefs(10)) Then
                    Array.IndexOf(msgpopup.softCaptions, lang.keyrefs(10), 0, msgpopup.softCaptions.Count)
                    picboxSoftX_MouseDown(sender, m, Array.IndexOf(msgpopup.softCaptions, lang.keyrefs(10), 0, msgpopup.softCaptions.Count))
                ElseIf msgpopup.softCaptions.Contains(lang.keyrefs(8)) Then
                    Array.IndexOf(msgpopup.softCaptions, lang.keyrefs(8), 0, msgpopup.softCaptions.Count)
                    picboxSoftX_MouseDown(sender, m, Array.IndexOf(msgpopup.softCaptions, lang.keyrefs(8), 0, msgpopup.softCaptions.Count))
                ElseIf msgpopup.softCaptions(0) = lang.keyrefs(1) And msgpopup.softCaptions(1) = "" And msgpopup.softCaptions(2) = "" And msgpopup.softCaptions(3) = "" Then
                    'the C5080 message for datalogger connected
                    picboxSoftX_MouseDown(sender, m, 0)
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Maps a caption index to a soft key: 0 to 2 give A to C, and any other index, including 3,
    ''' gives D.
    ''' </summary>
    Private Sub picboxSoftX_MouseDown(ByRef sender As Object, ByRef m As System.Windows.Forms.MouseEventArgs, ByVal index As Integer)
        Select Case index
            Case 0 : picboxSoftA_MouseDown(sender, m)
            Case 1 : picboxSoftB_MouseDown(sender, m)
            Case 2 : picboxSoftC_MouseDown(sender, m)
            Case Else : picboxSoftD_MouseDown(sender, m)
        End Select
    End Sub
    ''' <summary>
    ''' Release-side counterpart of picboxSoftX_MouseDown, with the same index mapping, so an Enter
    ''' press and its release reach the same button.
    ''' </summary>
    Private Sub picboxSoftX_MouseUp(ByRef sender As Object, ByRef m As System.Windows.Forms.MouseEventArgs, ByVal index As Integer)
        Select Case index
            Case 0 : picboxSoftA_MouseUp(sender, m)
            Case 1 : picboxSoftB_MouseUp(sender, m)
            Case 2 : picboxSoftC_MouseUp(sender, m)
            Case Else : picboxSoftD_MouseUp(sender, m)
        End Select
    End Sub
    Private Sub frmOBDAREX_Msgpopup_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        menus.kickIdleExit(timerIdleExit)
        If keyuplockout Then keyuplockout = False : Exit Sub
        ' A release of a key other than the one recorded at KeyDown is ignored.
        If keydownvalue <> e.KeyValue Then Exit Sub
        Dim m As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape : picboxSoftA_MouseUp(sender, m)
            Case Keys.F2 : picboxSoftB_MouseUp(sender, m)
            Case Keys.F3 : picboxSoftC_MouseUp(sender, m)
            Case Keys.F4 : picboxSoftD_MouseUp(sender, m)
            ' Repeats the KeyDown caption search, so Enter releases the same button that it
            ' pressed as long as the captions have not changed in between.
            Case Keys.Enter
                If msgpopup.softCaptions.Contains(lang.keyrefs(16)) Then
                    Array.IndexOf(msgpopup.softCaptions, lang.keyrefs(16), 0, msgpopup.softCaptions.Count)
                    picboxSoftX_MouseUp(sender, m, Array.IndexOf(msgpopup.softCaptions, lang.keyrefs(16), 0, msgpopup.softCaptions.Count))
                ElseIf msgpopup.softCaptions.Contains(lang.keyrefs(10)) Then
                    Array.IndexOf(msgpopup.softCaptions, lang.keyrefs(10), 0, msgpopup.softCaptions.Count)
                    picboxSoftX_MouseUp(sender, m, Array.IndexOf(msgpopup.softCaptions, lang.keyrefs(10), 0, msgpopup.softCaptions.Count))
                ElseIf msgpopup.softCaptions.Contains(lang.keyrefs(8)) Then
                    Array.IndexOf(msgpopup.softCaptions, lang.keyrefs(8), 0, msgpopup.softCaptions.Count)
                    picboxSoftX_MouseUp(sender, m, Array.IndexOf(msgpopup.softCaptions, lang.keyrefs(8), 0, msgpopup.softCaptions.Count))
                ElseIf msgpopup.softCaptions(0) = lang.keyrefs(1) And msgpopup.softCaptions(1) = "" And msgpopup.softCaptions(2) = "" And msgpopup.softCaptions(3) = "" Then
                    'the C5080 message for datalogger connected
                    picboxSoftX_MouseUp(sender, m, 0)
                End If
        End Select
    End Sub


    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' A blank caption means the button has no function, so the click is ignored and the popup
        ' stays open.
        If msgpopup.softCaptions(0).Length > 0 Then msgpopup.result = 1 : DialogResult = DialogResult.OK
    End Sub
    Private Sub picboxSoftA_LongClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If msgpopup.softCaptions(1).Length > 0 Then msgpopup.result = 2 : DialogResult = DialogResult.OK
    End Sub
    Private Sub picboxSoftB_LongClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If msgpopup.softCaptions(2).Length > 0 Then msgpopup.result = 4 : DialogResult = DialogResult.OK
    End Sub
    Private Sub picboxSoftC_LongClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If msgpopup.softCaptions(3).Length > 0 Then msgpopup.result = 8 : DialogResult = DialogResult.OK
    End Sub
    Private Sub picboxSoftD_LongClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Friend, so this press can also be triggered from outside the form; it restarts the idle
    ''' timer, shows the pressed colour and records A for MouseUp.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
        softKeyDown = "A"c
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        ' The click happens only on release, and only if A was the last key pressed; releasing
        ' over A after pressing B does nothing.
        If softKeyDown = "A" Then picboxSoftA.BackColor = COLOUR_BUTTON_A_UP : picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' The caption text comes from msgpopup.softCaptions at paint time; the left, middleleft
        ' and right types are passed for the four positions.
        drawbutton(msgpopup.softCaptions(0), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
        softKeyDown = "B"c
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        If softKeyDown = "B" Then picboxSoftB.BackColor = COLOUR_BUTTON_B_UP : picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(msgpopup.softCaptions(1), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
        softKeyDown = "C"c
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        If softKeyDown = "C" Then picboxSoftC.BackColor = COLOUR_BUTTON_C_UP : picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(msgpopup.softCaptions(2), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
        softKeyDown = "D"c
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        If softKeyDown = "D" Then picboxSoftD.BackColor = COLOUR_BUTTON_D_UP : picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(msgpopup.softCaptions(3), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)
    End Sub

    Private Sub frmOBDAREX_Msgpopup_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' The whole form is repainted from msgpopup on each Paint: background, frame, icon, then
        ' message text.
        e.Graphics.Clear(backgroundcolour)
        drawmenuframe(e.Graphics, True)
        'icon
        Using icons As Bitmap = My.Resources.bm_msgboxicons
        ' Each icon sits in its own 73-pixel row of the strip, so w is the icon count. For
        ' example, a 438-pixel-tall strip gives 6, and an icon number of w or above draws no icon.
        Dim w As Integer = CInt(icons.Height / 73)
        If msgpopup.icon < w Then
            Using a As New Imaging.ImageAttributes
            ' The colour of the strip's top-left pixel becomes transparent, so the icon's
            ' background does not cover the form.
            a.SetColorKey(icons.GetPixel(0, 0), icons.GetPixel(0, 0))
            Dim sqr As Integer = 73
            If msgpopup.icon = 0 Or msgpopup.icon = 1 Then
                'icons 0 and 1 are smaller but in the same place
                sqr = 63
            End If
            Dim r As Rectangle = New Rectangle(17, 64, sqr, sqr)
            ' Copies the icon's row from the strip: y = 73 × icon. For example, icon 2 is read
            ' from y = 146 and drawn 73 × 73 at (17, 64); icons 0 and 1 take only the top-left 63
            ' × 63 of their row.
            e.Graphics.DrawImage(icons, r, 0, 73 * msgpopup.icon, sqr, sqr, GraphicsUnit.Pixel, a)
            End Using
        End If
        End Using
        ' The message is laid out in a 353 × 144 box that starts at x = 115, to the right of the
        ' icon area.
        DrawStringLeftAlign(e.Graphics, msgpopup.message, stdfontbold, stdbrushblack, New RectangleF(115, 72, 353, 144))

    End Sub
    Private Sub labTitle_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles labTitle.TextChanged
        Using g As Graphics = Me.CreateGraphics
        ' Only text wider than the label is passed to trimstring, with "..." as the marker and a
        ' 2-pixel margin; text that fits is left unchanged.
        If g.MeasureString(labTitle.Text, labTitle.Font).Width > labTitle.Width Then
            trimstring(g, labTitle.Font, labTitle.Text, "...", labTitle.Width - 2)
        End If
        End Using
    End Sub


End Class
