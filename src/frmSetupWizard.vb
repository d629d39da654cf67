''' <summary>
''' Walks the user through five setup screens in a fixed order, using the shared menus object as a
''' checklist whose cursor stands on the next step. Selecting an item opens that step's screen
''' modally, then advances stepno and rebuilds the menu. After the last step the form closes with
''' OK, and a quit or idle exit closes it with Cancel. Function keys and arrow keys are routed
''' through the soft key mouse handlers: the press only colours the button, and the release runs its
''' action through menuactions.
''' </summary>
Public Class frmSetupWizard
    'bitmaps'
    Private headerbitmap As New Bitmap(480, headerheight)
    'stats'
    Private stats As New ADP400.stats.classStatsForm(Me.ToString())
    ''' <summary>
    ''' Used to draw the menu outside Paint, from the cursor moves and from menuactions; Load
    ''' replaces it each time the form is shown.
    ''' </summary>
    Private g As Graphics = Me.CreateGraphics()
    ''' <summary>
    ''' Started in Load and kicked on every key or button press; on a tick, menuactions runs
    ''' whatever action the idle exit leaves.
    ''' </summary>
    Private WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' The next step of the wizard, an item index in setuptext. Each step opens the screen that
    ''' sets it up in the setup menus.
    ''' </summary>
    Private stepno As Integer = 0
    ''' <summary>
    ''' While true, the next KeyUp does nothing except clear the flag.
    ''' </summary>
    Public buttonheld As Boolean

    ''' <summary>
    ''' Starts the wizard again from its first step.
    ''' </summary>
    Public Sub restart()
        ' Takes effect the next time setuptext runs, for example when Load shows the form again;
        ' until then the wizard resumes after the last step done.
        stepno = 0
    End Sub

#Region "Menu Housekeeping"
    Private Sub frmSetupWizard_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g.Dispose()
        g = Me.CreateGraphics()   'a shown-again form has a new window
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour
        ' Rebuilds the list with the cursor on stepno, so a reopened wizard resumes where it
        ' stopped.
        setuptext(True)
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    Sub menuupdate()

    End Sub

    Sub menuactions()
        Dim stepdone As Integer

        ' Both timers stay off while a step's screen is open, and they are restarted at the end
        ' only if the wizard carries on.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        ' menus.action is a set of flags, so each branch tests one bit with And.
        If (menus.action And classmenu.menuaction.selected) Then
            ' The step comes from the cursor, not from stepno, so the user may pick any step, and
            ' the next step is the one after the picked one. Example: picking 2 (temperature) sets
            ' stepno to 3, which puts the cursor on reading.
            stepdone = menus.curpos
            Select Case stepdone
                Case 0 : MenuSetupSystemTime.ShowDialog()
                Case 1 : MenuSetupSystemDisp.ShowDialog()
                Case 2 : MenuSetupSystemTemp.ShowDialog()
                Case 3 : MenuSetupReading.ShowDialog()
                Case 4 : MenuSetupRecording.ShowDialog()
            End Select
            ' The screens opened above reuse the menu, so it is set up again on the step after
            ' the one just done. After the last step the wizard is finished.
            stepno = stepdone + 1
            setuptext(True)
            ' Example: picking step 4 gives stepno 5, which equals count, so the wizard quits.
            ' Setting DialogResult closes the modal form.
            If stepno >= menus.count Then
                menus.action = classmenu.menuaction.quit
                MyBase.DialogResult = Windows.Forms.DialogResult.OK
            Else
                menus.action = classmenu.menuaction.none
            End If
        ElseIf (menus.action And classmenu.menuaction.quit) Or menus.quittomeasurementdisplay Then
            menus.action = classmenu.menuaction.quit
            MyBase.DialogResult = Windows.Forms.DialogResult.Cancel
        End If
        ' An idle exit in a step's screen ends the wizard too.
        If menus.action <> classmenu.menuaction.quit And menus.quittomeasurementdisplay Then
            menus.action = classmenu.menuaction.quit
            MyBase.DialogResult = Windows.Forms.DialogResult.Cancel
        End If

        'update display'
        If menus.action <> classmenu.menuaction.quit Then
            menus.action = classmenu.menuaction.none
            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            menus.drawmenu(g)
            timerUpdateHeader.Enabled = True
            menus.kickIdleExit(timerIdleExit)
        End If
    End Sub

    ''' <summary>
    ''' The steps in order: time and date, display, temperature, reading, recording. The cursor
    ''' stands on the next step.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)
        ' Clearing the menu first is needed because the step screens leave their own items in the
        ' shared menu.
        If init Then menus.clear(True)

        menus.title = lang.names(12)
        menus.item(0).setup(lang.names(32), 0, "")
        menus.item(1).setup(lang.names(16), 0, "")
        menus.item(2).setup(lang.names(35), 0, "")
        menus.item(3).setup(lang.names(17), 0, "")
        menus.item(4).setup(lang.names(301), 0, "")
        menus.count = 5
        ' Past the last step the cursor is left where it was, since the form is closing anyway.
        If stepno < menus.count Then menus.curpos = stepno
        labTitle.Font = stdfont
        labTitle.Text = menus.title
        menuupdate()
    End Sub

    ''' <summary>
    ''' The menu's own key handling may set an action; any nonzero action is then processed.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_KeyPress(sender, e)
        If menus.action Then menuactions()
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        menus.kickIdleExit(timerIdleExit)
        ' A key press only shows the matching soft key as pressed; the action runs on KeyUp.
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape : picboxSoftA_MouseDown(sender, Nothing)
            Case Keys.F2, Keys.Up : picboxSoftB_MouseDown(sender, Nothing)
            Case Keys.F3, Keys.Down : picboxSoftC_MouseDown(sender, Nothing)
            Case Keys.F4, Keys.Enter : picboxSoftD_MouseDown(sender, Nothing)
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        If buttonheld = False Then
            stats.recordkey(e.KeyCode, ADP400.stats.statskeyheld.notheld)
            ' Each soft key's MouseUp restores its colour and then calls its Click handler.
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape : picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.F2, Keys.Up : picboxSoftB_MouseUp(sender, Nothing)
                Case Keys.F3, Keys.Down : picboxSoftC_MouseUp(sender, Nothing)
                Case Keys.F4, Keys.Enter : picboxSoftD_MouseUp(sender, Nothing)
                Case Keys.Left
                    ' Left and right act only when the current item carries the matching flag.
                    If (menus.item(menus.curpos).flags And classmenu.menuitemflags.roleft) Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right
                    If (menus.item(menus.curpos).flags And classmenu.menuitemflags.roright) Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    Private Sub frmSetupWizard_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' Paint redraws the background, the frame and the whole menu, whereas cursor moves redraw
        ' only the menu through g.
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    Private Sub menu_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' Saves the key statistics recorded during this showing.
        stats.save()
    End Sub
#End Region

#Region "Menu Buttons"
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Soft key A goes through the quit branch of menuactions, which closes the wizard with
        ' Cancel.
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        ' Moving the cursor changes no step; only selecting one advances stepno.
        menus.Menu_Up()
        menus.drawmenu(g)
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_Down()
        menus.drawmenu(g)
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Soft key D runs the step under the cursor.
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        ' The action runs on release, after the button colour has been restored.
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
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
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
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
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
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
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

#End Region

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redraws the header into headerbitmap and shows it again on each tick while the menu is
        ' active.
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub timerIdleExit_Tick(sender As Object, e As EventArgs) Handles timerIdleExit.Tick
        ' menuactions then ends the wizard if the idle exit set quit or quittomeasurementdisplay.
        menus.actionIdleExit()
        menuactions()
    End Sub
 
End Class
