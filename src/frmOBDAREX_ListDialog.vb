Option Strict Off

Imports System.ComponentModel

Public Class frmOBDAREX_ListDialog
  ''' <summary>
  ''' Kept for the form's lifetime so key and button handlers can redraw the list outside a Paint
  ''' event.
  ''' </summary>
  Dim g As Graphics = Me.CreateGraphics() 'for list draw call
  Private WithEvents timerIdleExit As New Timer
  Friend softKeyDown As Char
  Friend lastkeydown As Char 'numeric key for lists
  Dim keydownhappened As Boolean 'only handle a keyup if a keydown has already happend, else keyups just echo through on load if earlier screen had actions carried out on keyups
  Dim initialcurpos As Int32 'used to tell if the cursor has been moved since initial call
  Dim headerbitmap As Bitmap = New Bitmap(480, headerheight) 'off-screen buffer for header
  Dim itemenabled() As Boolean
  ''' <summary>
  ''' Stops both timers so neither Tick runs against a form that is closing.
  ''' </summary>
  Private Sub frmOBDAREX_ListDialog_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
    timerIdleExit.Enabled = False
    timerUpdateHeader.Enabled = False
  End Sub
  Private Sub frmOBDAREX_ListDialog_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
    g.Dispose()
  End Sub
  ''' <summary>
  ''' While timerKeydown runs, a hold is being timed and every other key down is ignored. Both
  ''' markers are cleared first so timerKeydown_Tick acts only on the key pressed last.
  ''' </summary>
  Private Sub frmOBDAREX_ListDialog_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
    'Key down events for the menu
    Dim j As Byte

    menus.kickIdleExit(timerIdleExit)

    If timerKeydown.Enabled = False Then  ' If the hold down timer is running ignore keys
      softKeyDown = Chr(0)
      lastkeydown = Chr(0)
      keydownhappened = True

      Select Case e.KeyCode

        Case Keys.F1, Keys.Escape
          ' Key handlers pass Nothing as the mouse arguments; none of the button handlers read
          ' them.
          picboxSoftA_MouseDown(sender, Nothing)

        Case Keys.F2, Keys.Up
          picboxSoftB_MouseDown(sender, Nothing)

        Case Keys.F3, Keys.Down
          picboxSoftC_MouseDown(sender, Nothing)

        Case Keys.F4, Keys.Enter
          picboxSoftD_MouseDown(sender, Nothing)

        Case Keys.D0 To Keys.D9
          ' D0 to D9 have codes 48 to 57, which are the ASCII digits, so lastkeydown becomes "0"
          ' to "9".
          lastkeydown = Chr(CInt(e.KeyCode) - 48 + 48) 'lastkeydown allows the digit to be recalled for timer usage
          j = CInt(e.KeyCode) - 48 ' j gets the 0-9 value of the key pressed representing item num
          ' Key 0 stands for item 10, so digits reach items 1 to 10 only. For example, D3 (code
          ' 51) gives j = 3 and curpos 2.
          If j = 0 Then j = 10
          ' The hold timer starts only for a digit that names an existing item, so a long press on
          ' a too-high digit does nothing.
          If j <= alist.items.Count Then 'only scroll to it if number is associated with an item, ie list too short ignore
            timerKeydown.Enabled = True
            alist.curpos = j - 1
            alist.drawlist(g)
          End If


        Case Keys.NumPad0 To Keys.NumPad9
          ' NumPad0 to NumPad9 have codes 96 to 105; subtracting 48 maps them to the same "0" to
          ' "9" as the top-row digits.
          lastkeydown = Chr(CInt(e.KeyCode) - 96 + 48) 'lastkeydown allows the digit to be recalled for timer usage
          j = CInt(e.KeyCode) - 96 ' j gets the 0-9 value of the key pressed representing item num
          If j = 0 Then j = 10
          If j <= alist.items.Count Then 'only scroll to it if number is associated with an item, ie list too short ignore
            timerKeydown.Enabled = True
            alist.curpos = j - 1
            alist.drawlist(g)
          End If

      End Select
    End If
  End Sub
  Private Sub frmOBDAREX_ListDialog_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyUp
    'Key up events for the list dialog
    Dim j As Byte

    menus.kickIdleExit(timerIdleExit)

    If keydownhappened Then 'do not process radiolist keyups if a keydown has not already happend on this screen
      Select Case e.KeyCode
        'check for soft key input
        Case Keys.F1, Keys.Escape
          picboxSoftA_MouseUp(sender, Nothing)

        Case Keys.F2, Keys.Up
          picboxSoftB_MouseUp(sender, Nothing)

        Case Keys.F3, Keys.Down
          picboxSoftC_MouseUp(sender, Nothing)

        Case Keys.F4, Keys.Enter
          picboxSoftD_MouseUp(sender, Nothing)

        ' Pages by 5. The view shows 10 rows, topitem to topitem + 9, and scrolls by half a view.
        Case Keys.Left
          alist.curpos -= 5
          If alist.curpos < 0 Then
            alist.curpos = 0
          End If
          If alist.curpos < alist.topitem Then
            alist.topitem -= 5
          End If
          alist.drawlist(g)

        Case Keys.Right
          menus.action = classmenu.menuaction.right ' redraw buttons and pass up if held down
          alist.curpos += 5
          If alist.curpos > alist.items.Count - 1 Then
            alist.curpos = alist.items.Count - 1
          End If
          If alist.curpos > alist.topitem + 9 Then
            alist.topitem += 5
          End If
          alist.drawlist(g) 'just draw after each move to keep gui commands out of core key call

          'check for numeric input
        Case Keys.D0 To Keys.D9
          j = CInt(e.KeyCode) - 48 ' j gets the 0-9 value of the key pressed representing item num
          If j = 0 Then j = 10
          If j <= alist.items.Count Then 'only scroll to it if number is associated with an item, ie list too short ignore
            alist.curpos = j - 1
            ' Snaps the view top to the multiple of 5 at or below the cursor, for example curpos 7
            ' gives topitem 5.
            If alist.curpos < alist.topitem Then
              alist.topitem = (alist.curpos \ 5) * 5
            End If
            ' Acts as a short press only if the hold timer has not fired yet. After a long hold,
            ' timerKeydown_Tick has already acted.
            picboxSoftD_MouseUp(sender, Nothing)
          End If

        Case Keys.NumPad0 To Keys.NumPad9
          j = CInt(e.KeyCode) - 96 ' j gets the 0-9 value of the key pressed representing item num
          If j = 0 Then j = 10
          If j <= alist.items.Count Then 'only scroll to it if number is associated with an item, ie list too short ignore
            alist.curpos = j - 1
            If alist.curpos < alist.topitem Then
              alist.topitem = (alist.curpos \ 5) * 5
            End If
            picboxSoftD_MouseUp(sender, Nothing)
          End If
      End Select
    End If
  End Sub
  Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    alist.action = classalist.actionresult.quit
    ' Quitting hands the caller back the cursor position the dialog opened with.
    alist.curpos = initialcurpos
    listactions()
  End Sub
  Private Sub picboxSoftA_LongClick(ByVal sender As Object, ByVal e As System.EventArgs)

  End Sub
  Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    menus.kickIdleExit(timerIdleExit)

    If alist.curpos > 0 Then
      alist.curpos -= 1
    Else
      ' Moving up from the first item wraps to the last one.
      alist.curpos = alist.items.Count - 1
      If alist.items.Count <= 10 Then
        alist.topitem = 0 ' start at the first item
      Else
        ' Places the last item on screen. For example, 23 items give (22 \ 5) * 5 - 5 = 15,
        ' showing items 15 to 24.
        alist.topitem = ((alist.items.Count - 1) \ 5) * 5 - 5 ' end at the last item
      End If
    End If
    If alist.curpos >= 0 And alist.curpos < alist.topitem Then
      alist.topitem = alist.topitem - 5
    End If
    alist.drawlist(g) 'just draw after each move to keep gui commands out of core key call
  End Sub
  Private Sub picboxSoftB_LongClick(ByVal sender As Object, ByVal e As System.EventArgs)

  End Sub
  Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    menus.kickIdleExit(timerIdleExit)

    If alist.curpos < alist.items.Count - 1 Then
      alist.curpos += 1
    Else
      ' Moving down past the last item wraps to the top of the list.
      alist.curpos = 0
      alist.topitem = 0
    End If
    If alist.curpos > alist.topitem + 9 Then
      alist.topitem += 5
    End If
    alist.drawlist(g) 'just draw after each move to keep gui commands out of core key call
  End Sub
  Private Sub picboxSoftC_LongClick(ByVal sender As Object, ByVal e As System.EventArgs)

  End Sub
  Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    ' Action Select
    If alist.curpos >= 0 And alist.curpos < alist.items.Count Then
      alist.action = classalist.actionresult.selected
      listactions()
    End If
  End Sub
  Private Sub picboxSoftD_LongClick(ByVal sender As Object, ByVal e As System.EventArgs)
    If alist.curpos >= 0 And alist.curpos < alist.items.Count Then
      alist.action = classalist.actionresult.held
      listactions()
    End If
  End Sub
  Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
    menus.kickIdleExit(timerIdleExit)

    picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
    softKeyDown = "A"c
    timerKeydown.Enabled = True   ' start the hold down timer
  End Sub
  Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
    ' timerKeydown_Tick disables the timer, so once the 2000 ms hold has fired the release does
    ' not also trigger a short press.
    If timerKeydown.Enabled = True Then ' if keydown is not TRUE the action has already been triggered by the longtimer, if it is TRUE then a short hit is called
      picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
      timerKeydown.Enabled = False
      picboxSoftA_Click(sender, e)
    End If
  End Sub
  Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
    drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
  End Sub

  Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
    menus.kickIdleExit(timerIdleExit)

    picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN
    softKeyDown = "B"c
    timerKeydown.Enabled = True   ' start the hold down timer
  End Sub
  Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
    If timerKeydown.Enabled = True Then ' if keydown is not TRUE the action has already been triggered by the longtimer, if it is TRUE then a short hit is called
      picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
      timerKeydown.Enabled = False
      picboxSoftB_Click(sender, e)
    End If
  End Sub
  Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
    drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
  End Sub

  Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
    menus.kickIdleExit(timerIdleExit)

    picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN
    softKeyDown = "C"c
    timerKeydown.Enabled = True   ' start the hold down timer
  End Sub
  Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
    If timerKeydown.Enabled = True Then ' if keydown is not TRUE the action has already been triggered by the longtimer, if it is TRUE then a short hit is called
      picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
      timerKeydown.Enabled = False
      picboxSoftC_Click(sender, e)
    End If
  End Sub
  Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
    drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
  End Sub

  Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
    menus.kickIdleExit(timerIdleExit)

    picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN
    softKeyDown = "D"c
    timerKeydown.Enabled = True   ' start the hold down timer
  End Sub
  Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
    If timerKeydown.Enabled Then ' if keydown is not TRUE the action has already been triggered by the longtimer, if it is TRUE then a short hit is called
      picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
      timerKeydown.Enabled = False
      picboxSoftD_Click(sender, e)
    End If
  End Sub
  Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
    ' The label on button D is left undrawn when the list has no items.
    If alist.items.Count > 0 Then ' button D disabled if no items
      drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End If
  End Sub
  Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
    ' Redrawn every 1000 ms into the shared off-screen bitmap, which is then reassigned to the
    ' picture box.
    colourandconnect.drawHeader(headerbitmap, Me.labTitle.Text, False, False)
    picboxHeaderInfo.Image = headerbitmap
  End Sub
  Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
    menus.actionIdleExit()
    ' listactions closes with Cancel only if alist.action is quit or
    ' menus.quittomeasurementdisplay is set. Otherwise it redraws the list and restarts the
    ' timers.
    listactions()
  End Sub
  Private Sub timerKeydown_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerKeydown.Tick
    ' Firing once per press makes this a single long-press event, not a repeat.
    timerKeydown.Enabled = False ' The timer gets restarted when the next keydown event arrives

    If softKeyDown = "A" Then
      picboxSoftA.BackColor = colourandconnect.COLOUR_PALETTE_FLINTGREY
      picboxSoftA_LongClick(sender, e)

    ElseIf softKeyDown = "B" Then
      picboxSoftB.BackColor = colourandconnect.COLOUR_PALETTE_FLINTGREY
      picboxSoftB_LongClick(sender, e)

    ElseIf softKeyDown = "C" Then
      picboxSoftC.BackColor = colourandconnect.COLOUR_PALETTE_FLINTGREY
      picboxSoftC_LongClick(sender, e)

    ElseIf softKeyDown = "D" Then
      picboxSoftD.BackColor = colourandconnect.COLOUR_PALETTE_FLINTGREY
      picboxSoftD_LongClick(sender, e)

      'Behaviour for numeric keys
    ElseIf lastkeydown >= "0" And lastkeydown <= "9" Then '0 to 9
      ' A held digit selects its item as a long press only when alist.allowhold is nonzero.
      ' Otherwise it counts as a normal selection.
      If alist.allowhold <> 0 Then
        picboxSoftD_LongClick(sender, e)
      Else
        picboxSoftD_Click(sender, e)
      End If
    End If
  End Sub
  Private Sub frmOBDAREX_ListDialog_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
    drawmenuframe(e.Graphics, True)
    alist.drawlist(e.Graphics)
  End Sub
  Private Sub frmOBDAREX_ListDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    g.Dispose()
    g = Me.CreateGraphics()   'a shown-again form has a new window
    layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
    Me.BackColor = backgroundcolour

    labTitle.Text = alist.title

    'clamp the list cursor to the item range
    If alist.curpos <= 0 Then
      alist.curpos = 0
    ElseIf alist.curpos >= alist.items.Count Then
      alist.curpos = alist.items.Count - 1
    End If

    initialcurpos = alist.curpos 'restored when the dialog is quit

    ' Must run before listactions, which indexes itemenabled by curpos. The array length equals
    ' alist.items.Count at this point.
    populate_itemenabled()
    colourandconnect.screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)

    timerUpdateHeader.Enabled = True

    menus.setupIdleExit(timerIdleExit, 0) ' set up idle exit timer
    keydownhappened = False 'used to block keyups not preceded by a keydown
  End Sub
  ''' <summary>
  ''' Items whose text starts with Chr(1) carry flags before the first Chr(2). A "d" among them
  ''' disables the item, for example Chr(1) &amp; "d" &amp; Chr(2) &amp; "Text".
  ''' </summary>
  Public Sub populate_itemenabled()
    Dim i As Int32
    Dim elmnts() As String
    Dim itemtext As String
    ReDim itemenabled(alist.items.Count - 1)
    For i = 0 To alist.items.Count - 1
      itemtext = alist.items(i).ToString
      itemenabled(i) = True
      ' Empty text is tested first because Substring(0, 1) would throw on it.
      If itemtext = "" Then 'do nothing - ie leave enabled as empty string
      ElseIf itemtext.Substring(0, 1) = Chr(1) Then 'if a special instruction
        If itemtext.Contains(Chr(2)) Then 'only split if field contains the secondary delimiter
          elmnts = itemtext.Split(Chr(2))
          If elmnts(0).Contains("d") Then 'disabled
            itemenabled(i) = False
          End If
        End If
      End If
    Next
  End Sub
  Public Sub listactions()
    ' Both timers stop before DialogResult is set, so neither ticks while the modal dialog closes.
    timerUpdateHeader.Enabled = False
    timerIdleExit.Enabled = False

    If alist.action = classalist.actionresult.quit Or menus.quittomeasurementdisplay Then 'if quit or timeout or quitting all
      ' Forces quit so the caller also sees quit after a timeout or a quit-all.
      alist.action = classalist.actionresult.quit
      DialogResult = Windows.Forms.DialogResult.Cancel
    ElseIf alist.action = classalist.actionresult.selected And itemenabled(alist.curpos) Then
      DialogResult = Windows.Forms.DialogResult.OK
    ElseIf alist.action = classalist.actionresult.held Then
      DialogResult = Windows.Forms.DialogResult.OK
    End If
    ' Selecting a disabled item leaves DialogResult at None. The dialog then stays open, redraws,
    ' and restarts both timers.
    If DialogResult = Windows.Forms.DialogResult.None Then ' if dialogresult none, display list again
      alist.drawlist(g)
      timerUpdateHeader.Enabled = True
      menus.kickIdleExit(timerIdleExit)
    End If
  End Sub
  Private Sub labTitle_TextChanged(sender As Object, e As EventArgs) Handles labTitle.TextChanged
    Dim g As Graphics = Me.CreateGraphics()
    ' Titles wider than the label are passed to trimstring with "..." and 2 px less than the label
    ' width.
    If g.MeasureString(labTitle.Text, labTitle.Font).Width > labTitle.Width Then
      trimstring(g, labTitle.Font, labTitle.Text, "...", labTitle.Width - 2)
    End If
    g.Dispose()
  End Sub
End Class
