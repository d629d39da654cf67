' Shows one software item's title, code, issue date and description on a two-page modal screen
' driven by four soft buttons. The caller sets the public title, code, issuedate and description
' fields before showing the form. Load lays out the controls, resets to page 0, draws the header
' at once and starts the header timer and the idle-exit timer. F1/Escape, F2, F3 and F4/Enter go
' through the same MouseDown/MouseUp handlers as the on-screen buttons: a press recolours the
' button and the release runs its action. A and idle timeout close with Cancel, D closes with Yes,
' and C flips between the two pages.
Imports System.ComponentModel

Public Class MenuHelpPCSoftware

    ''' <summary>
    ''' Reused by every header tick, which redraws into this same bitmap and hands it back to
    ''' picboxHeaderInfo.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)

    Dim WithEvents timerIdleExit As New Timer 'Timer to handle kicking out of service menus after time of inactivity automatically

    ''' <summary>
    ''' Read on every paint by drawSoftwareDetails, so they must be set before the form is first
    ''' painted.
    ''' </summary>
    Public title, code, issuedate, description As String

    ''' <summary>
    ''' Holds only 0 or 1, because picboxSoftC_Click wraps it; 0 shows code, issue date and the
    ''' fixed text, 1 shows the description.
    ''' </summary>
    Public page As Byte

    ''' <summary>
    ''' When True, the next KeyUp only clears this flag and runs no button action.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub MenuHelpPCSoftware_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Both timers are stopped so no tick arrives while the form closes; an idle tick would
        ' otherwise run picboxSoftA_Click again.
        timerIdleExit.Enabled = False
        timerUpdateHeader.Enabled = False
    End Sub


    Private Sub MenuHelpPCSoftware_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        Me.BackColor = backgroundcolour
        Me.labTitle.Text = lang.names(312) 'Info Data
        page = 0
        ' The tick handler is called directly so the header shows at once rather than after the
        ' first timer interval.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
        ' Enable timer to go back to main menu after a while (handled inside procedure)
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        menus.kickIdleExit(timerIdleExit)
        Select Case e.KeyCode
            ' KeyDown only recolours the button; the action waits for KeyUp. Passing Nothing is
            ' fine because the MouseDown handlers never read e.
            Case Keys.F1, Keys.Escape 'A function key pressed so draw its depression on screen
                picboxSoftA_MouseDown(sender, Nothing)
            Case Keys.F2 'B function key pressed so draw its depression on screen
                picboxSoftB_MouseDown(sender, Nothing)
            Case Keys.F3 'C function key pressed so draw its depression on screen
                picboxSoftC_MouseDown(sender, Nothing)
            Case Keys.F4, Keys.Enter 'D function key pressed so draw its depression on screen
                picboxSoftD_MouseDown(sender, Nothing)
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If Not buttonheld Then 'only if we aren't actually holding the key
            menus.kickIdleExit(timerIdleExit)
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape 'A function key pressed so draw its depression on screen
                    picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.F2 'B function key pressed so draw its depression on screen
                    picboxSoftB_MouseUp(sender, Nothing)
                Case Keys.F3 'C function key pressed so draw its depression on screen
                    picboxSoftC_MouseUp(sender, Nothing)
                Case Keys.F4, Keys.Enter 'D function key pressed so draw its depression on screen
                    picboxSoftD_MouseUp(sender, Nothing)
            End Select
        Else
            ' The release of a held key is swallowed once, and the flag is cleared so the next
            ' release acts normally.
            buttonheld = False
        End If
    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        timerUpdateHeader.Enabled = False
        ' Setting DialogResult closes a modal form and returns Cancel to the caller; the header
        ' timer is stopped first.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' B has no action, and its button is drawn with an empty caption.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The page cycles 0 to 1 to 0: from page 1, adding 1 gives 2, which is above 1, so it
        ' resets to 0.
        page = page + 1
        If page > 1 Then page = 0
        ' The new page is drawn straight onto the form rather than through a repaint, and the
        ' Graphics object is disposed in Finally even if drawing throws.
        Dim g As Graphics = Me.CreateGraphics
        Try
            drawSoftwareDetails(g)
        Finally
            g.Dispose()
        End Try
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        timerUpdateHeader.Enabled = False
        ' D is the confirming button and closes the form with Yes.
        Me.DialogResult = Windows.Forms.DialogResult.Yes
    End Sub


    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        ' The click action runs on every MouseUp and key release, wherever the pointer is when it
        ' lifts.
        picboxSoftA_Click(sender, e) ' Go back to menu 
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton("", e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(enumKeyRefs.KeyMore), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(enumKeyRefs.KeyOK), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' A repaint and the C button both go through drawSoftwareDetails, so the screen looks the same
    ''' either way.
    ''' </summary>
    Private Sub MenuHelpPCSoftware_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        drawSoftwareDetails(e.Graphics)
    End Sub

    ''' <summary>
    ''' The caption is drawn at x 24 and the code at x 225. A version string, if given, goes in the
    ''' small font 10 px right of the measured code and 10 px lower. For example, a code 60 px wide
    ''' puts the version at x 295.
    ''' </summary>
    Private Sub drawVersionData(ByVal g As Graphics, ByVal y As Integer, ByVal caption As String, ByVal codeno As String, Optional ByVal version As String = "")
        g.DrawString(caption, stdfont, stdbrushblack, 24, y)
        g.DrawString(codeno, stdfont, stdbrushblack, 225, y)
        If version <> "" Then
            Dim codestringlength = g.MeasureString(codeno, stdfont)
            g.DrawString(version, stdsmallfont, stdbrushblack, 225 + codestringlength.Width + 10, y + 10)
        End If
    End Sub

    ''' <summary>
    ''' Clears the form, draws the menu frame and the title row, then the rows for the current page,
    ''' each row 38 px below the last, starting at y 42.
    ''' </summary>
    Private Sub drawSoftwareDetails(ByRef g As Graphics)
        Dim y As Integer = 42
        Dim leftmargin As Integer = 24
        Const rightsmargin As Integer = 8
        Dim firstcolumn As Integer = 144

        g.Clear(Me.BackColor)
        drawmenuframe(g, True)
        g.DrawString(lang.names(313), stdfont, stdbrushblack, leftmargin, y) ' Title
        Dim titlestring As String = title
        ' The title is cut with "..." to fit 480 - 144 - 8 = 328 px. Only the local copy is
        ' trimmed, so the title field keeps its full text.
        trimstring(g, stdfont, titlestring, "...", (480 - firstcolumn - rightsmargin)) ' avoid text from going off screen (and cutting off questionmarks for accessing help) 
        g.DrawString(titlestring, stdfont, stdbrushblack, firstcolumn, y)
        ' The rows fall at y 42, 80, 118 and 156.
        y = y + 38

        If page = 0 Then
            g.DrawString(lang.names(314), stdfont, stdbrushblack, leftmargin, y) ' Code
            g.DrawString(code, stdfont, stdbrushblack, firstcolumn, y)
            y = y + 38
            g.DrawString(lang.names(315), stdfont, stdbrushblack, leftmargin, y) ' Issuedate
            g.DrawString(issuedate, stdfont, stdbrushblack, firstcolumn, y)
            y = y + 38
            ' On page 0 the fixed text starts at y 156 and wraps within a 448 px width from the
            ' left margin.
            Dim nextrect = New RectangleF(leftmargin, y, 448, screenwidth - leftmargin * 2)
            g.DrawString(lang.dialogsnext(478, 2), stdfont, stdbrushblack, nextrect, New StringFormat) ' This is the first part of the description at page 0 

        Else
            ' On page 1 the description starts at y 80 beside its label and wraps from x 144 to 16
            ' px short of the form's right edge. With the default StringFormat, text below the 200
            ' px height is clipped.
            Dim descrect = New RectangleF(firstcolumn, y, Me.Width - firstcolumn - 16, 200)
            g.DrawString(lang.names(316), stdfont, stdbrushblack, leftmargin, y) ' Description
            g.DrawString(description, stdfont, stdbrushblack, descrect, New StringFormat) ' Description
        End If
    End Sub

    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        ' After the shared idle-exit action runs, the form closes exactly as if A were pressed,
        ' returning Cancel.
        menus.actionIdleExit()
        picboxSoftA_Click(Nothing, Nothing)

    End Sub
End Class
