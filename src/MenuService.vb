''' <summary>
''' Runs the service menu screen: on load it lays out the soft buttons, logs the visit, fills in
''' three entries (Tools, Calibrate, Settings), draws the header and starts the header timer. Keys
''' and soft-button presses are routed into the shared menus object, which records an action;
''' menuactions then opens the matching dialog, runs the two-step number entry for the dma action,
''' or closes the form on quit. Menu state lives in menus, so menuactions backs it up before acting
''' and restores it afterwards unless quitting, with the header timer stopped meanwhile.
''' </summary>
Public Class MenuService
    ''' <summary>
    ''' Header image 480 pixels wide; screenchanged draws it at load and every timer tick redraws
    ''' into it before assigning it to picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)

    ''' <summary>
    ''' When True, the next KeyUp is swallowed and the flag cleared, so that key release triggers no
    ''' soft-button release or click.
    ''' </summary>
    Public buttonheld As Boolean

    ''' <summary>
    ''' setuptext runs before screenchanged because the header is drawn with labTitle, whose text
    ''' and font setuptext sets.
    ''' </summary>
    Private Sub MenuService_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'set-up standard objection size
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        'add log entry
        syslog.add(classsyslog.types.information, "Service menu accessed.")

        Me.BackColor = backgroundcolour

        'set-up actual menu text strings
        setuptext(True)

        'Draw the top bar
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)

        ' Started last so ticks only redraw a header bitmap that screenchanged has already set up.
        timerUpdateHeader.Enabled = True

    End Sub

    Public Sub menuupdate()

    End Sub

    ''' <summary>
    ''' Acts on menus.action and menus.curpos as left by a key or soft-button handler, then restores
    ''' and redraws the menu unless the action was quit.
    ''' </summary>
    Public Sub menuactions()

        Dim tmpbackup As New classmenu
        ' Stops header redraws while modal dialogs are open; it is re-enabled after the redraw
        ' below, or left off when quitting.
        timerUpdateHeader.Enabled = False

        'take a backup of current menu in case we need to rewind/restore.
        menus.backupto(tmpbackup)

        ' Items whose flags include bit 4 skip the select handling, e.g. flags 4 gives (4 And 4) =
        ' 4; the dma and quit checks below still run.
        If (menus.item(menus.curpos).flags And 4) = 0 Then
            If menus.action And classmenu.menuaction.selected Then
                ' Positions match setuptext's items: 0 Tools, 1 Calibrate, 2 Settings; any other
                ' position opens nothing.
                Select Case menus.curpos
                    Case 0 'Tools
                        MenuServiceTools.ShowDialog()
                    Case 1 'Calibrate
                        MenuServiceCalibration.ShowDialog()
                    Case 2 'Settings
                        MenuServiceSettings.ShowDialog()
                End Select

                ' Clearing the action here keeps the dma and quit tests below from matching, so a
                ' selection ends with the restore and redraw.
                menus.action = classmenu.menuaction.none

            ElseIf menus.action And 12 Then
                Dim tmpref As Integer = menus.curpos

                menus.action = classmenu.menuaction.none

            End If
        End If

        ' Two prompts in sequence; the second is only shown when the first was entered.
        If menus.action And classmenu.menuaction.dma Then
            numin.dform = &H80
            numin.minst = classnumin.states.blank
            numin.maxst = classnumin.states.blank
            numin.title = "Distributors Menu"
            numin.caption = "Language Code:"
            numin.value = config.service.distriblang
            numin.showdialog()
            ' If the first prompt is not entered, numin.action keeps that result, so the check
            ' below also fails and nothing is saved.
            If numin.action = classnumin.actionresults.entered Then
                config.service.distriblang = numin.value

                numin.caption = "Batch Case Selection:"
                numin.value = config.service.batchcaseopt
                numin.note = "0=lower, 1=upper, 2=both def. lower, 3=both def. upper"
                ' Limits entry to 0 to 3, the four options listed in the note.
                numin.showdialoglimitedrange(0, 3, False, False)
                ' Clears the note so later uses of numin don't show it.
                numin.note = ""
            End If

            ' Reads the result of the second prompt when the first was entered; the language code
            ' set above is only written out by this save.
            If numin.action = classnumin.actionresults.entered Then
                config.service.batchcaseopt = numin.value
                config.service.save(False)
            End If

        ElseIf menus.action And classmenu.menuaction.quit Then
            'exit menu
            Me.DialogResult = Windows.Forms.DialogResult.Cancel

        End If

        ' On quit, DialogResult Cancel closes the form and the redraw is skipped; every other
        ' action restores the menu from the backup.
        If menus.action <> classmenu.menuaction.quit Then
            'restore new menu
            menus.restorefrom(tmpbackup)
            ' setuptext clears the action and keeps the position just restored from the backup.
            setuptext(False)
            menuupdate()

            'redraw menu... ultimately a bit sucky, but s'fine
            Dim gr As Graphics = Me.CreateGraphics()
            menus.drawmenu(gr)
            gr.Dispose()

            timerUpdateHeader.Enabled = True
            'If quitting, don't bother redrawing as will get
            ' new background and all done in main menu.
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the menu entries on every call; only init resets the scroll and cursor position, so
    ''' later calls keep where the user was.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        menus.dma = "9137"
        menus.title = "Service Menu"
        menus.item(0).setup("Tools", 0, "")
        menus.item(1).setup("Calibrate", 0, "")
        menus.item(2).setup("Settings", 0, "")
        ' Only the first three items are used by the menu.
        menus.count = 3

        'don't want action set for startup case
        menus.action = classmenu.menuaction.none

        If init Then
            menus.toppos = 0
            menus.curpos = 0
        End If

        'Set title
        labTitle.Font = stdfont
        labTitle.Text = menus.title

        menuupdate()
    End Sub

    ''' <summary>
    ''' menus.Menu_KeyPress sets menus.action from the key; a non-zero action is then handled by
    ''' menuactions.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        'Call the routine, it will setup menu changes, actions etc in the class
        menus.Menu_KeyPress(sender, e)

        If menus.action <> 0 Then
            'Perform any needed logic concerning this menu's action, with regards to this menu
            menuactions()
        End If
    End Sub

    ''' <summary>
    ''' Maps function and arrow keys onto the soft buttons' MouseDown so the pressed colour shows,
    ''' using a synthetic left-click.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim mea As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        'down
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, mea)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, mea)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, mea)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, mea)
        End Select
    End Sub

    ''' <summary>
    ''' Mirrors KeyDown: the MouseUp calls restore the colour and run the button's click action on
    ''' release.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim mea As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        'up
        If buttonheld = False Then
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, mea)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, mea)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, mea)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, mea)
                    'left/right handled here
                Case Keys.Left
                    ' Left and Right only act on items whose flags include bit 2, e.g. flags 2
                    ' gives (2 And 2) = 2.
                    If (menus.item(menus.curpos).flags And 2) Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right
                    If (menus.item(menus.curpos).flags And 2) Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            ' Resets the flag so only one key release is swallowed.
            buttonheld = False
        End If
    End Sub


    ''''''''''''''''''''' Action Handlers '''''''''''''''''''''
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'LEFT (Exit)
        menus.action = classmenu.menuaction.quit
        ' Sets quit, so menuactions closes the form without redrawing.
        menuactions()
    End Sub

    ''' <summary>
    ''' Up and Down move the cursor and redraw without calling menuactions, so no action is run.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'UP
        menus.Menu_Up()
        'redraw menu
        Dim gr As Graphics = Me.CreateGraphics()
        menus.drawmenu(gr)
        gr.Dispose()

    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'DOWN
        menus.Menu_Down()
        'redraw menu
        Dim gr As Graphics = Me.CreateGraphics()
        menus.drawmenu(gr)
        gr.Dispose()
    End Sub
    ''' <summary>
    ''' Selecting runs menuactions, which opens the dialog for the current position.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'RIGHT (Enter/Select)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    ''' <summary>
    ''' Mouse presses only change the button colour; the action runs on release in the matching
    ''' MouseUp handler.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Each soft button's label comes from lang.keyrefs at a fixed index, drawn in the standard
        ' font, pen and brush.
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)
    End Sub

    ''' <summary>
    ''' Redraws the header into the shared bitmap, then reassigns it so the picture box shows the
    ''' update.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        'Call the standard drawHeader routine, that will then update the colours of the header
        drawHeader(headerbitmap, labTitle.Text, False, False)

        'Update the picturebox's image from the header bitmap
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' Full repaint: background, menu frame, then the menu items drawn on top.
    ''' </summary>
    Private Sub MenuService_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

End Class
