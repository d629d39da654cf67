''' <summary>
''' A modal editor for one limit item: it shows a small menu with the item's parameter, lower bound,
''' upper bound and a delete entry, and writes edits into limittoedit. Load loads the menu preset
''' and fills the values. Keys, soft buttons and the idle timer all set menus.Action and then call
''' menuactions, which either edits the item or decides how the form closes. OK with
''' limittoeditdelete True asks for removal, and Cancel is a plain exit. Every path that does not
''' quit restores the menu from a backup and redraws it through the shared Graphics g.
''' </summary>
Public Class MenuSetupMethodItemAdvancedLimit
    ''' <summary>
    ''' Passed to menus.presetmenu each time setuptext runs, so it decides which menu preset this
    ''' form loads.
    ''' </summary>
    Dim presetmenuindex As Integer = 15
    ''' <summary>
    ''' The item being edited. Its parameter also indexes lang.values from offset 87 for display,
    ''' and its lower and upper values fill menu items 1 and 2.
    ''' </summary>
    Public limittoedit As classmethods.classmethod.classlimits.classlimititem
    ''' <summary>
    ''' Cleared on every Activated and set True only together with DialogResult OK, either from the
    ''' delete item or from confirming the prompt about inverted bounds.
    ''' </summary>
    Public limittoeditdelete As Boolean
    ''' <summary>
    ''' Width 480 and the global header height; timerUpdateHeader redraws it and hands it to
    ''' picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, globals.headerheight)
    Private stats As New stats.classStatsForm(Me.ToString)
    ''' <summary>
    ''' The graphics object is created for each showing of the form and reused for redraws outside Paint, after edits and
    ''' Up/Down moves.
    ''' </summary>
    Dim g As Graphics = Me.CreateGraphics
    ''' <summary>
    ''' Set up in Load, restarted by every key or button through kickIdleExit, and paused while
    ''' menuactions runs.
    ''' </summary>
    Private WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' When True, the next KeyUp only clears it and skips its usual release handling.
    ''' </summary>
    Public buttonheld As Boolean

    ''' <summary>
    ''' Clears the delete flag each time the form becomes active, and recreates g if menu_Closed had
    ''' disposed it.
    ''' </summary>
    Private Sub MenuSetupMethodItemAdvancedLimit_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        limittoeditdelete = False
        If g Is Nothing Then g = Me.CreateGraphics
    End Sub

    Private Sub MenuSetupMethodItemAdvancedLimit_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        g = Me.CreateGraphics   'a shown-again form has a new window

        globals.layoutstdobjection(Me.picboxSoftA, Me.picboxSoftB, Me.picboxSoftC, Me.picboxSoftD, Me.labTitle, Me.picboxHeaderInfo)

        Me.BackColor = globals.backgroundcolour

        ' The True argument is passed on as init to presetmenu, and the menu values are filled
        ' before the header is drawn and the timers start.
        Setuptext(True)

        colourandconnect.screenchanged(Me.picboxHeaderInfo, headerbitmap, Me.labTitle, True, False)

        timerUpdateHeader.Enabled = True

        menus.setupIdleExit(timerIdleExit, 0)

    End Sub

    ''' <summary>
    ''' Refreshes the three value columns from limittoedit; for example, parameter 2 shows
    ''' lang.values(89).
    ''' </summary>
    Sub menuupdate()
        menus.item(0).value = lang.values(87 + limittoedit.parameter)
        menus.item(1).value = limittoedit.lower.ToString
        menus.item(2).value = limittoedit.upper.ToString
    End Sub
    ''' <summary>
    ''' Handles whatever is in menus.Action. It stops both timers, edits the item or settles the
    ''' quit, and then, unless quitting, rolls back the menu state and redraws.
    ''' </summary>
    Sub menuactions()
        Dim tempmenu As New classmenu
        'Freeze screen update and pause other timers.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
        'Backup to restore settings if we don't quit.
        menus.backupto(tempmenu)
        Dim reply As Integer
        'Handles the menu input.
        If (menus.item(menus.curpos).flags And classmenu.MenuItemFlags.unavailable) = 0 Then
            If (menus.Action And classmenu.menuaction.selected) <> 0 Then
                'Change the value
                With limittoedit
                    ' Item 0 picks the parameter from a list titled by lang.names(65). Items 1 and
                    ' 2 open number entry clamped to -32000..32000. Item 3 requests deletion and
                    ' closes with OK.
                    Select Case menus.curpos
                        Case 0
                            alist.autolist(.parameter, lang.names(65), 87, 3)
                        Case 1
                            numin.showdialoglimitedrange(lang.values(87 + limittoedit.parameter), lang.names(66) & ":", .lower, 128, "", classnumin.states.shifted1numeric, classnumin.states.alphaupper, -32000, 32000, False)
                        Case 2
                            numin.showdialoglimitedrange(lang.values(87 + limittoedit.parameter), lang.names(67) & ":", .upper, 128, "", classnumin.states.shifted1numeric, classnumin.states.alphaupper, -32000, 32000, False)
                        Case 3
                            limittoeditdelete = True
                            Me.DialogResult = DialogResult.OK
                    End Select
                End With
                menus.Action = classmenu.menuaction.none
            ElseIf (menus.Action And (classmenu.menuaction.increase Or classmenu.menuaction.decrease)) <> 0 Then
                ' Only the parameter item responds to increase/decrease, stepping it with bounds 0
                ' and 2 through togglesetting.
                Select Case menus.curpos
                    Case 0
                        With limittoedit
                            togglesetting(.parameter, 0, 2, menus.Action)
                        End With
                End Select
                menus.Action = classmenu.menuaction.none
            End If
        End If

        If (menus.Action And classmenu.menuaction.dma) <> 0 Then

        ElseIf (menus.Action And classmenu.menuaction.quit) <> 0 Or menus.quittomeasurementdisplay <> 0 Then
            menus.Action = classmenu.menuaction.quit
            ' Inverted or equal bounds (for example lower 50, upper 50) on a normal quit bring up
            ' a prompt. OK deletes the limit and closes, and any other reply cancels the quit so
            ' editing continues. When quitting to the measurement display, the prompt is skipped
            ' and the form closes with Cancel.
            If limittoedit.lower >= limittoedit.upper And menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.no Then
                reply = msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(292, 1), lang.keyrefsmuli(New Integer() {1, 0, 0, 16}), 3, False, False, False, False, False, False, False)
                If reply = DialogResult.OK Then
                    limittoeditdelete = True
                    Me.DialogResult = DialogResult.OK
                Else
                    menus.Action = classmenu.menuaction.none
                End If
            Else
                Me.DialogResult = DialogResult.Cancel
            End If
        End If

        ' When not quitting, the menu is restored from the backup taken above, then text, values,
        ' header and menu are redrawn and both timers restart. On quit the timers stay off.
        If menus.Action <> classmenu.menuaction.quit Then
            'If we don't want to quit
            'Restore the settings to their preedited state
            menus.restorefrom(tempmenu)
            'Update the menu
            Setuptext(False)
            menuupdate()
            colourandconnect.screenchanged(Me.picboxHeaderInfo, headerbitmap, Me.labTitle, True, False)
            menus.drawmenu(g)

            timerUpdateHeader.Enabled = True
            menus.kickIdleExit(timerIdleExit)
        End If

    End Sub
    ''' <summary>
    ''' Reloads the preset, so it resets the title and font and then refills the values; menuactions
    ''' calls it with init False after each action.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)

        menus.presetmenu(presetmenuindex, labTitle, init)
        labTitle.Font = stdfont
        labTitle.Text = menus.title
        menuupdate()
    End Sub

    ''' <summary>
    ''' Records the key for stats and lets menus interpret it; menuactions runs only if that
    ''' produced an action.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_KeyPress(sender, e)
        If menus.Action <> 0 Then
            menuactions()
        End If
    End Sub

    ''' <summary>
    ''' Key presses only show the matching soft button as pressed; the action itself runs on key
    ''' release through menu_KeyUp, matching the mouse behaviour.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        menus.kickIdleExit(timerIdleExit)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, Nothing)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, Nothing)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, Nothing)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, Nothing)
        End Select

    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

        If buttonheld = False Then
            stats.recordkey(e.KeyCode, ADP400.stats.statskeyheld.notheld)

            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, Nothing)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, Nothing)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, Nothing)
                ' Left and Right only act on items flagged callableswitchable and are dispatched
                ' as left/right actions.
                Case Keys.Left
                    If (menus.item(menus.curpos).flags And classmenu.MenuItemFlags.callableswitchable) <> 0 Then
                        menus.Action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right
                    If (menus.item(menus.curpos).flags And classmenu.MenuItemFlags.callableswitchable) <> 0 Then
                        menus.Action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    ''' <summary>
    ''' Full repaint onto the event's Graphics; other redraws between paints go through g.
    ''' </summary>
    Private Sub MenuSetupMethodItemAdvancedLimit_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    ''' <summary>
    ''' Saves the key stats and releases g, leaving it Nothing so Activated or Load creates a new
    ''' one if the form is shown again.
    ''' </summary>
    Private Sub menu_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        stats.save()
        If g IsNot Nothing Then
            g.Dispose()
            g = Nothing
        End If
    End Sub

#Region "Buttons"
    ''' <summary>
    ''' Soft button A requests quit, which runs the bound check in menuactions.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.Action = classmenu.menuaction.quit
        menuactions()
    End Sub
    ''' <summary>
    ''' Up and Down move the cursor and redraw without going through menuactions, so no backup or
    ''' restore takes place.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_Up()
        menus.drawmenu(g)
    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_Down()
        menus.drawmenu(g)
    End Sub
    ''' <summary>
    ''' Soft button D selects the current item.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.Action = classmenu.menuaction.selected
        menuactions()
    End Sub

    ''' <summary>
    ''' MouseDown only shows the pressed colour; the click runs on MouseUp. The key handlers pass e
    ''' as Nothing, which these handlers do not read.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Each button's label comes from lang.keyrefs: 1, 6, 7 and 8 for A to D.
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


    ''' <summary>
    ''' Redraws the header bitmap with the current title and reassigns it to the picture box on each
    ''' tick.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        colourandconnect.drawHeader(headerbitmap, Me.labTitle.Text, False, False)
        Me.picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' Lets menus set the idle-exit action, then processes it through menuactions like any key
    ''' input.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        menuactions()
    End Sub
End Class
