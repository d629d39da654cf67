' A dialog where the user types a method number, sees the matching method name, and confirms it
' with soft keys. Function keys, Escape and Enter are routed into the same MouseDown and MouseUp
' handlers as the on-screen soft buttons, and each MouseUp triggers the button's Click action. The
' number box drives both the name label and the allowselect flag; soft key D is drawn and accepted
' only while allowselect is True. The choice is returned through alist.action, alist.curpos and
' DialogResult, and every timer is stopped before the dialog closes.
Imports System.ComponentModel

Public Class frmMethodSelectByNo

    ''' <summary>
    ''' Backing image for the header strip, redrawn on each timerUpdateHeader tick and then assigned
    ''' to picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    Dim g As Graphics = Me.CreateGraphics()
    ''' <summary>
    ''' Returns to the caller as if soft key A was pressed once it fires, and every key or mouse
    ''' event restarts it through kickIdleExit.
    ''' </summary>
    Dim WithEvents timerIdleExit As New Timer
    Dim softKeyDown As Char
    Dim lastkeydown As Char
    ''' <summary>
    ''' Non-empty only while the typed text names an existing method; the long press on D checks
    ''' this rather than allowselect.
    ''' </summary>
    Dim picboxSoftD_Tag As String = ""
    Dim allowselect As Boolean = False 'used to work out when "SELECT" button should be shown
    Public buttonheld As Boolean        'used to suppress keyup events when button is held down, has to be set by clalert control array
    ''' <summary>
    ''' Stops the timers so none can tick against a closing form, and releases the Graphics object
    ''' created in Load.
    ''' </summary>
    Private Sub frmMethodSelectByNo_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
        g.Dispose()
    End Sub
    ''' <summary>
    ''' Preloads the number of the currently selected method, drawn in white on black so that it
    ''' looks preselected; the first keystroke in txtMethodNumber_KeyPress replaces it.
    ''' </summary>
    Private Sub frmMethodSelectByNo_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        txtMethodNumber.Text = methods.returnmethoduserindex(methods.items(methods.selected).name).ToString
        txtMethodNumber.SelectionStart = txtMethodNumber.Text.Length
        paneltxtMethodNumber.BackColor = Color.Black
        txtMethodNumber.BackColor = Color.Black
        txtMethodNumber.ForeColor = Color.White
    End Sub
    Private Sub frmMethodSelectByNo_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g = Me.CreateGraphics()   'a shown-again form has a new window
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour
        labMethodNameCaption.Text = lang.dialogs(81)
        labMethodNameCaption.Font = stdfont
        labMethodNumberCaption.Text = lang.dialogs(80)
        labMethodNumberCaption.Font = stdfont
        labMethodName.Font = stdfont
        txtMethodNumber.Font = stdfont
        calcAllowSelect()
        ' setuptext empties the number box, so any number shown comes later from the GotFocus
        ' handler.
        setuptext(True)
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True
        ' Arms the idle-exit timer; each later user action restarts it.
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub
    Public Sub menuupdate()
    End Sub
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        labTitle.Font = stdfont
        labMethodName.Font = stdfont
        txtMethodNumber.Font = stdfont
        labTitle.Text = lang.dialogs(79)  'title
        txtMethodNumber.Text = ""
        labMethodName.Text = ""
        softKeyDown = Nothing   'stops noise effect on 1st key down!!
        menuupdate()
    End Sub
    ''' <summary>
    ''' Hardware keys reuse the soft-button handlers, so that a key press and a tap on the screen
    ''' behave the same way.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        menus.kickIdleExit(timerIdleExit)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, Nothing)
            Case Keys.F2
                picboxSoftB_MouseDown(sender, Nothing)
            Case Keys.F3
                picboxSoftC_MouseDown(sender, Nothing)
            Case Keys.F4, Keys.Enter 'softkey D
                picboxSoftD_MouseDown(sender, Nothing)
            Case Keys.Left, Keys.Right  'over ride standard horizontal scroll!
                e.Handled = True
        End Select
    End Sub
    ''' <summary>
    ''' When buttonheld is set, this one release is swallowed and the flag is cleared, so a held
    ''' button does not also fire its Click.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        menus.kickIdleExit(timerIdleExit)
        If buttonheld = False Then
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.F2
                    picboxSoftB_MouseUp(sender, Nothing)
                Case Keys.F3
                    picboxSoftC_MouseUp(sender, Nothing)
                Case Keys.F4, Keys.Enter 'softkey D
                    picboxSoftD_MouseUp(sender, Nothing)
            End Select
        Else
            buttonheld = False
        End If
        ' The flag is recomputed and D repainted after every key release, so the SELECT label
        ' follows the current text.
        calcAllowSelect()
        picboxSoftD.Refresh()
    End Sub
    ''' <summary>
    ''' Cancels the dialog. The idle timer also comes here on timeout.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        alist.action = classalist.actionresult.quit
        stoptimers()
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub
    ''' <summary>
    ''' Clears the entry, and if the preselected black style is still showing, switches back to
    ''' normal colours so that typing starts fresh.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        txtMethodNumber.Text = ""
        allowselect = False
        If paneltxtMethodNumber.BackColor = Color.Black Then
            paneltxtMethodNumber.BackColor = Me.BackColor
            txtMethodNumber.BackColor = Me.BackColor
            txtMethodNumber.ForeColor = Color.Black
        End If
        picboxSoftD.Refresh()
    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub
    ''' <summary>
    ''' Ignored unless the text is a valid method number, so pressing D or Enter with no valid entry
    ''' does nothing.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If allowselect = True Then
            alist.action = classalist.actionresult.selected
            ' Converts the 1-based user number to a zero-based position, for example "7" becomes
            ' 6.
            alist.curpos = Convert.ToByte(txtMethodNumber.Text) - 1
            stoptimers()
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub
    ''' <summary>
    ''' Reached only from timerKeydown_Tick when D is held until the timer fires; it returns the
    ''' same position as a select, but with the held action.
    ''' </summary>
    Private Sub picboxSoftD_LongClick(ByVal sender As Object, ByVal e As System.EventArgs)
        If picboxSoftD_Tag <> "" Then  'ie there is a valid method
            alist.action = classalist.actionresult.held
            alist.curpos = Convert.ToByte(txtMethodNumber.Text) - 1
            stoptimers()
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub
    ''' <summary>
    ''' Each soft button records its letter and starts timerKeydown on press; the matching MouseUp
    ''' stops the timer and runs the Click, so a release before the tick is a normal click.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
        softKeyDown = "A"
        timerKeydown.Enabled = True
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        timerKeydown.Enabled = False
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)
    End Sub
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
        softKeyDown = "B"
        timerKeydown.Enabled = True
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        timerKeydown.Enabled = False
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(9), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
        softKeyDown = "C"
        timerKeydown.Enabled = True
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        timerKeydown.Enabled = False
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
    End Sub
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
        softKeyDown = "D"
        timerKeydown.Enabled = True
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        timerKeydown.Enabled = False
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub
    ''' <summary>
    ''' Nothing is drawn unless selection is allowed, which is why every change to allowselect is
    ''' followed by picboxSoftD.Refresh.
    ''' </summary>
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        If allowselect = True Then
            drawbutton(lang.keyrefs(10), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)
        End If
    End Sub
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub
    ''' <summary>
    ''' Runs the shared idle action first and then leaves the dialog exactly as a cancel does.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        picboxSoftA_Click(Nothing, Nothing) 'go back
    End Sub

    Private Sub frmMethodSelectByNo_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        ' The rounded box extends about 3 pixels beyond the number panel on each side; for
        ' example, a panel at (100,50) sized 200x30 gives a rectangle at (97,47) sized 205x35.
        drawRoundedBox(e.Graphics, New Rectangle(paneltxtMethodNumber.Left - 3, paneltxtMethodNumber.Top - 3, paneltxtMethodNumber.Width + 5, paneltxtMethodNumber.Height + 5), stdpen, stdinvbrush)

    End Sub

    ''' <summary>
    ''' The first key typed while the preselected black style is showing wipes the preloaded number
    ''' and restores normal colours, so the digit replaces the number rather than being added to it.
    ''' </summary>
    Private Sub txtMethodNumber_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtMethodNumber.KeyPress
        menus.kickIdleExit(timerIdleExit)
        If paneltxtMethodNumber.BackColor = Color.Black Then
            paneltxtMethodNumber.BackColor = Me.BackColor
            txtMethodNumber.BackColor = Me.BackColor
            txtMethodNumber.ForeColor = Color.Black
            txtMethodNumber.Text = ""
            labMethodName.Font = stdfont
        End If
    End Sub

    Private Sub txtMethodNumber_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMethodNumber.TextChanged
        ' The tag is reset on every change, so it is set again only if the new text passes the
        ' checks below.
        picboxSoftD_Tag = ""
        If txtMethodNumber.Text <> "" Then
            ' Text of five or more digits leaves the label as it was, and the tag stays cleared.
            If txtMethodNumber.Text.Length < 5 Then 'keep value < 9999
                ' The number must run from 1 to noofactivemethods; for example, with 10 methods,
                ' "0" and "12" show the no-such-method text, while "7" shows the name of method
                ' index 6.
                If Convert.ToInt16(txtMethodNumber.Text) > 0 And Convert.ToInt16(txtMethodNumber.Text) <= methods.noofactivemethods Then
                    Dim methodno As Integer = Convert.ToByte(txtMethodNumber.Text) - 1 'convert to zero based number
                    labMethodName.Text = methods.returnmethodname(methodno)
                    Dim fontleft As System.Drawing.Font = stdfont
                    ' Names over 14 characters switch to the narrow font so that they fit the
                    ' label.
                    If labMethodName.Text.Length > 14 Then fontleft = stdnarrowfont
                    labMethodName.Font = fontleft
                    picboxSoftD_Tag = lang.keyrefs(10)
                Else
                    labMethodName.Font = stdfont
                    labMethodName.Text = lang.dialogs(82) 'no such method
                End If
            End If
        Else
            labMethodName.Font = stdfont
            labMethodName.Text = lang.dialogs(82) 'no such method
        End If
        calcAllowSelect()
        picboxSoftD.Refresh()
    End Sub


    ''' <summary>
    ''' The timer is one-shot: it disables itself, and only a held D acts on the tick, while held A,
    ''' B or C do nothing.
    ''' </summary>
    Private Sub timerKeydown_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerKeydown.Tick
        timerKeydown.Enabled = False
        If softKeyDown = "D" Then
            picboxSoftD_LongClick(sender, e)
        End If
    End Sub
    ''' <summary>
    ''' Called before every DialogResult is set, so that no tick can run after the dialog has
    ''' produced its result.
    ''' </summary>
    Private Sub stoptimers()
        timerKeydown.Enabled = False
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
    End Sub



    ''' <summary>
    ''' Only digits, Backspace, Escape and Enter reach the number box. calcAllowSelect runs here
    ''' before the keystroke changes the text, so it judges the previous value.
    ''' </summary>
    Private Sub frmMethodSelectByNo_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        Const allowedkeys As String = "0123456789" & Chr(Keys.Back) & Chr(Keys.Escape) & Chr(Keys.Enter)
        menus.kickIdleExit(timerIdleExit)
        calcAllowSelect()
        ' Enter is marked handled even though it is in the allowed list, so it never reaches the
        ' text; KeyDown already turns it into soft key D.
        If e.KeyChar = Chr(Keys.Enter) Then e.Handled = True
        If Not allowedkeys.Contains(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Uses the same range test as txtMethodNumber_TextChanged to set allowselect and the name
    ''' label, but it leaves the font and picboxSoftD_Tag unchanged.
    ''' </summary>
    Sub calcAllowSelect()
        ' Empty text or text of five or more characters can never be selected.
        If txtMethodNumber.Text <> "" Then
            If txtMethodNumber.Text.Length < 5 Then 'keep value < 9999
                If Convert.ToInt16(txtMethodNumber.Text) > 0 And Convert.ToInt16(txtMethodNumber.Text) <= methods.noofactivemethods Then
                    Dim methodno As Integer = Convert.ToByte(txtMethodNumber.Text) - 1 'convert to zero based number
                    labMethodName.Text = methods.returnmethodname(methodno)
                    allowselect = True
                Else
                    labMethodName.Text = lang.dialogs(82) 'no such method
                    allowselect = False
                End If
            Else
                allowselect = False
            End If
        Else
            allowselect = False
        End If
    End Sub
End Class
