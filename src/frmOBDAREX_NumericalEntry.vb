''' <summary>
''' Modal dialog for typing or editing one number. It is set up from globals.numin (value, title,
''' caption, note, format flags and state limits) and writes the result and outcome back to the same
''' object. The state field tracks which special character soft key B inserts next: "-" for either
''' sign state, "." for the point, "E" for the exponent, or nothing when blank. Digit keys and B
''' presses move that state forward, up to globals.numin.maxst, and key C resets it to
''' globals.numin.minst. Each soft key runs MouseDown, then MouseUp, then Click, whether pressed on
''' screen or through F1–F4, Escape or Enter, with timerKeydown marking the press as pending. On
''' focus the value is highlighted black, so the first accepted key or B press replaces it instead
''' of appending.
''' </summary>
Public Class frmOBDAREX_NumericalEntry
    ''' <summary>
    ''' Off-screen header image, redrawn on every header timer tick and then shown in
    ''' picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, globals.headerheight)
    ''' <summary>
    ''' Used only to measure the caption in Load; Load replaces it each time the form is shown, and
    ''' Closing disposes it.
    ''' </summary>
    Dim g As Graphics = Me.CreateGraphics
    Private WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' Drives both what picboxSoftB draws and what picboxSoftB_Click inserts; its enum values are
    ''' also compared and incremented as plain numbers.
    ''' </summary>
    Dim state As classnumin.states = classnumin.states.negative
    ''' <summary>
    ''' Public defaults; the handlers here read the limits from globals.numin rather than from these
    ''' two fields.
    ''' </summary>
    Public minst As classnumin.states = classnumin.states.negative
    Public maxst As classnumin.states = classnumin.states.negativeexp
    ''' <summary>
    ''' Letter of the soft key most recently pressed down, set by each MouseDown handler.
    ''' </summary>
    Friend softKeyDown As Char

    Private Sub frmOBDAREX_NumericalEntry_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The graphics object from an earlier showing belongs to a window that Closing has already
        ' disposed.
        g = Me.CreateGraphics   'a shown-again form has a new window

        'set layout
        globals.layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        'general screen setup
        Me.BackColor = globals.backgroundcolour

        With labTitle
            .Text = globals.numin.title
            .Font = globals.stdfont
        End With

        With labCaption
            .Text = globals.numin.caption
            'test for size
            Dim size As SizeF = g.MeasureString(globals.numin.caption, globals.stdfont)
            ' The narrower font is chosen when the caption would not fit inside the label, which
            ' has a 2-pixel margin; for example, a 300-pixel caption in a 280-pixel label gets
            ' stdnarrowfont.
            If size.Width > .Width - 2 Then
                .Font = globals.stdnarrowfont
            Else
                .Font = globals.stdfont
            End If
        End With

        With txtValue
            .BackColor = globals.backgroundcolour
            .ForeColor = Color.Black
            paneltxtValueBack.BackColor = .BackColor

            Dim dformat As String
            ' Flag 256 is tested first, so it wins over 128. With "E06", 1234.5 shows as
            ' "1.234500E+003"; with "G6" it shows as "1234.5"; any other flags are converted by
            ' globals.dformToStringFormat.
            If globals.numin.dform And 256 Then
                dformat = "E06"
            ElseIf globals.numin.dform And 128 Then
                dformat = "G6"
            Else
                dformat = globals.dformToStringFormat(globals.numin.dform)
            End If
            .Text = globals.numin.value.ToString(dformat)
            ' Entry starts at the caller's minimum state, which is the same state key C restores.
            state = globals.numin.minst
        End With

        'setup updating header
        colourandconnect.screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        ' From here on, each tick redraws the header, including the date and time.
        timerUpdateHeader.Enabled = True

        'setup idle exit
        globals.menus.setupIdleExit(timerIdleExit, 0)

    End Sub

    ''' <summary>
    ''' Timers are stopped so no tick handler runs against a closing form, and the Graphics made in
    ''' Load is released.
    ''' </summary>
    Private Sub frmOBDAREX_NumericalEntry_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        'tidy up timers
        timerIdleExit.Enabled = False
        timerKeydown.Enabled = False
        timerUpdateHeader.Enabled = False
        g.Dispose()
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick

        'update date/time
        colourandconnect.drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap

    End Sub

    Private Sub timerIdleExit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick

        'quit
        globals.menus.actionIdleExit()
        ' An idle timeout leaves through the same path as pressing Cancel, so the caller sees
        ' action quit.
        picboxSoftA_Click(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Cancel path: all three timers are stopped before the Cancel result closes the modal form,
    ''' and the caller reads action quit.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        'quit
        timerUpdateHeader.Enabled = False
        timerKeydown.Enabled = False
        timerIdleExit.Enabled = False
        globals.numin.action = classnumin.actionresults.quit
        Me.DialogResult = Windows.Forms.DialogResult.Cancel

    End Sub
    Private Sub picboxSoftA_LongClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Inserts the special character for the current state, then advances the state so the key
    ''' label moves to the next allowed character.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim ignore As String = ""

        globals.menus.kickIdleExit(timerIdleExit)

        ' In the blank state nothing is inserted and the state does not change.
        If state = classnumin.states.blank Then Exit Sub

        Select Case state
            Case classnumin.states.decimalpoint
                ignore = "."
            Case classnumin.states.exponent
                ignore = "E"
            Case classnumin.states.negative
                ignore = "-"
            Case classnumin.states.negativeexp
                ignore = "-"
        End Select

        'increment state
        If state < 5 And state < globals.numin.maxst Then
            state = state + 1
        Else : state = classnumin.states.blank
        End If
        ' Repaints the key so its label matches the new state.
        picboxSoftB.Refresh()

        ' Black background means the whole value is still highlighted from GotFocus, so the
        ' character replaces the text instead of being appended.
        If txtValue.BackColor = Color.Black And txtValue.Text <> "" Then
            txtValue.BackColor = globals.backgroundcolour
            txtValue.ForeColor = Color.Black
            paneltxtValueBack.BackColor = txtValue.BackColor
            txtValue.Text = ignore
        Else : txtValue.Text = txtValue.Text & ignore
        End If

        ' Keeps the caret at the end so typing continues after the inserted character.
        txtValue.SelectionStart = txtValue.Text.Length

    End Sub
    Private Sub picboxSoftB_LongClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Resets the entry to how it looked when first shown, but with empty text.
    ''' </summary>
    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        'clear - restore state to that when first entered screen
        globals.menus.kickIdleExit(timerIdleExit)
        state = globals.numin.minst
        txtValue.Text = ""
        txtValue.BackColor = globals.backgroundcolour
        txtValue.ForeColor = Color.Black
        paneltxtValueBack.BackColor = txtValue.BackColor
        picboxSoftB.Refresh()

    End Sub
    Private Sub picboxSoftC_LongClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Accepts the entry only if it parses to a finite number; otherwise the form stays open for
    ''' editing.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        'return result entered
        globals.menus.kickIdleExit(timerIdleExit)
        Try
            If IsNumeric(txtValue.Text) Then
                ' Val reads the leading numeric part with "." as the decimal separator, so
                ' "1.5E-3" gives 0.0015.
                globals.numin.value = Val(txtValue.Text)
                ' An overflowing entry such as "1E999" parses to infinity, fails this test, and
                ' the dialog stays open.
                If Not Double.IsInfinity(globals.numin.value) And _
                   Not Double.IsNaN(globals.numin.value) And _
                   Not Double.IsNegativeInfinity(globals.numin.value) And _
                   Not Double.IsPositiveInfinity(globals.numin.value) Then
                    globals.numin.action = classnumin.actionresults.entered
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                End If
            End If
        Catch ex As Exception
        End Try

    End Sub
    Private Sub picboxSoftD_LongClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Filters typed characters to digits, signs, "e"/"E", "." and backspace, and updates the state
    ''' after any accepted key.
    ''' </summary>
    Private Sub frmOBDAREX_NumericalEntry_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

        Dim keysRemain As String = "0123456789"
        Dim keysAll As String = keysRemain & "+-eE." + ControlChars.Back

        globals.menus.kickIdleExit(timerIdleExit)
        ' Marking the event handled discards the character before it reaches the text box.
        If Not keysAll.Contains(e.KeyChar) Then e.Handled = True

        If keysAll.Contains(e.KeyChar) Then
            ' The first accepted key after focus clears the highlighted value rather than editing
            ' it.
            If txtValue.BackColor = Color.Black Then
                txtValue.Text = ""
                txtValue.BackColor = globals.backgroundcolour
                txtValue.ForeColor = Color.Black
                paneltxtValueBack.BackColor = txtValue.BackColor
            End If

            ' Any accepted key moves the state out of the states numbered 2 and below to
            ' decimalpoint. A state past the caller's maximum, or negativeexp, becomes blank, so
            ' key B then offers nothing.
            If state <= 2 Then state = classnumin.states.decimalpoint
            If state = classnumin.states.negativeexp Then state = classnumin.states.blank
            If state > globals.numin.maxst Then state = classnumin.states.blank
            picboxSoftB.Refresh()

        End If

    End Sub

    ''' <summary>
    ''' Keyboard shortcuts for the soft keys: F1 or Escape is A, F2 is B, F3 is C, and F4 or Enter
    ''' is D. While a press is pending, key auto-repeat is ignored.
    ''' </summary>
    Private Sub frmOBDAREX_NumericalEntry_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        'add in softkeys (long click feature ignored)
        If timerKeydown.Enabled = True Then Exit Sub
        Select Case e.KeyCode
            Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                picboxSoftA_MouseDown(sender, Nothing)
            Case Windows.Forms.Keys.F2
                picboxSoftB_MouseDown(sender, Nothing)
            Case Windows.Forms.Keys.F3
                picboxSoftC_MouseDown(sender, Nothing)
            Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter
                picboxSoftD_MouseDown(sender, Nothing)
            Case Windows.Forms.Keys.Left, Windows.Forms.Keys.Right
                ' Left and Right are swallowed so the caret cannot be moved by the arrow keys.
                e.Handled = True
        End Select

    End Sub
    ''' <summary>
    ''' Releasing a shortcut key completes the press through the matching MouseUp handler, which is
    ''' what triggers the Click action.
    ''' </summary>
    Private Sub frmOBDAREX_NumericalEntry_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Select Case e.KeyCode
            Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                picboxSoftA_MouseUp(sender, Nothing)
            Case Windows.Forms.Keys.F2
                picboxSoftB_MouseUp(sender, Nothing)
            Case Windows.Forms.Keys.F3
                picboxSoftC_MouseUp(sender, Nothing)
            Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter
                picboxSoftD_MouseUp(sender, Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' Shows key A as pressed and marks a pending press; the matching MouseUp acts only while
    ''' timerKeydown is still enabled.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        globals.menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
        softKeyDown = "A"c
        timerKeydown.Enabled = True
    End Sub
    ''' <summary>
    ''' Unlike keys B, C and D, this handler leaves timerKeydown running; picboxSoftA_Click stops
    ''' it.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        If timerKeydown.Enabled = True Then
            picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
            picboxSoftA_Click(sender, e)
        End If
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(globals.lang.keyrefs(1), e.Graphics, picboxSoftA, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.left)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        globals.menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
        softKeyDown = "B"c
        timerKeydown.Enabled = True
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        If timerKeydown.Enabled = True Then
            picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
            timerKeydown.Enabled = False
            picboxSoftB_Click(sender, e)
        End If
    End Sub
    ''' <summary>
    ''' The label shows the character a press would insert; both sign states show "-", and the blank
    ''' state shows no label.
    ''' </summary>
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        Select Case state
            Case classnumin.states.blank
                drawbutton("", e.Graphics, picboxSoftB, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
            Case classnumin.states.decimalpoint
                drawbutton(".", e.Graphics, picboxSoftB, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
            Case classnumin.states.exponent
                drawbutton("E", e.Graphics, picboxSoftB, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
            Case classnumin.states.negative
                drawbutton("-", e.Graphics, picboxSoftB, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
            Case classnumin.states.negativeexp
                drawbutton("-", e.Graphics, picboxSoftB, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
        End Select
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        globals.menus.kickIdleExit(timerIdleExit)
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
        softKeyDown = "C"c
        timerKeydown.Enabled = True
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        If timerKeydown.Enabled = True Then
            picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
            timerKeydown.Enabled = False
            picboxSoftC_Click(sender, e)
        End If
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(globals.lang.keyrefs(9), e.Graphics, picboxSoftC, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        globals.menus.kickIdleExit(timerIdleExit)
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
        softKeyDown = "D"c
        timerKeydown.Enabled = True
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        If timerKeydown.Enabled = True Then
            picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
            timerKeydown.Enabled = False
            ' The idle timer is stopped before accepting, so a timeout cannot fire between the
            ' click and the form closing.
            timerIdleExit.Enabled = False
            picboxSoftD_Click(sender, e)
        End If
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(globals.lang.keyrefs(16), e.Graphics, picboxSoftD, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.right)
    End Sub

    ''' <summary>
    ''' Draws the menu frame, a rounded box around the value panel, and the optional note at fixed
    ''' positions.
    ''' </summary>
    Private Sub frmOBDAREX_NumericalEntry_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

        'get rectangle dimensions to draw
        drawmenuframe(e.Graphics, True)
        Dim rect As Rectangle
        ' The box starts 3 pixels left of and above the panel and ends 2 pixels past its right and
        ' bottom edges; a panel at (100,50) of size 200x30 gives a box at (97,47) of size 205x35.
        rect = New Rectangle(paneltxtValueBack.Left - 3, paneltxtValueBack.Top - 3, paneltxtValueBack.Width + 5, paneltxtValueBack.Height + 5)
        drawRoundedBox(e.Graphics, rect, stdpen, stdinvbrush)

        ' A heading and note are drawn only when the caller supplied a note; the font is created
        ' and disposed on each paint.
        If globals.numin.note <> "" Then
            Dim f As New Font(globals.stdfontface, 12, FontStyle.Regular)
            e.Graphics.DrawString(lang.names(126), f, stdbrushblack, 24, 177)
            Dim size As SizeF = e.Graphics.MeasureString(lang.names(126), f)
            ' The rule starts 8 pixels past the end of the heading text and runs to x=460.
            e.Graphics.DrawLine(stdpen, CInt(32 + size.Width), 188, 460, 188)
            e.Graphics.DrawString(globals.numin.note, f, stdbrushblack, New Rectangle(46, 199, 426, 22))
            f.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' When the text is exactly one character long and the state is still negative, the state steps
    ''' to the next one, so the sign is no longer offered.
    ''' </summary>
    Private Sub txtValue_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)

        globals.menus.kickIdleExit(timerIdleExit)
        If txtValue.Text <> "" Then
            If Len(txtValue.Text) = 1 Then
                If state = classnumin.states.negative Then state = state + 1
            End If
        End If

    End Sub

    ''' <summary>
    ''' Highlights the whole value in white on black and moves the caret to the end; KeyPress and
    ''' key B then read the black colour as meaning "replace".
    ''' </summary>
    Private Sub frmOBDAREX_NumericalEntry_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.GotFocus
        txtValue.BackColor = Color.Black
        txtValue.ForeColor = Color.White
        txtValue.SelectionStart = txtValue.Text.Length
        paneltxtValueBack.BackColor = txtValue.BackColor
    End Sub

    ''' <summary>
    ''' A title too wide for its label is handed to globals.trimstring with a "..." ending and a
    ''' 2-pixel margin.
    ''' </summary>
    Private Sub labTitle_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles labTitle.TextChanged
        'if label not big enough to handle text then trim end
        Dim tempgraph As Graphics = Me.CreateGraphics
        If tempgraph.MeasureString(labTitle.Text, labTitle.Font).Width > labTitle.Width Then
            globals.trimstring(tempgraph, labTitle.Font, labTitle.Text, "...", labTitle.Width - 2)
        End If
        tempgraph.Dispose()
    End Sub

    Private Sub txtValue_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtValue.TextChanged
        If txtValue.Text <> "" Then
            ' Caps the entry at 24 characters. Setting Text raises this event again, but the
            ' second pass is already within the limit, so it stops there.
            If txtValue.Text.Length > 24 Then
                txtValue.Text = txtValue.Text.Substring(0, 24)
                txtValue.SelectionStart = 24
            End If
        End If
    End Sub

End Class
