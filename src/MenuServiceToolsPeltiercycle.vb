''' <summary>
''' A settings form for a Peltier cycle test: it lists the test's parameters, lets the user edit
''' each one through a number-entry or list dialog, and opens MenuServiceToolsPeltiercycleTest to
''' run the test. The values are read from and written back to that test form's fields, so this form
''' keeps no settings of its own and only mirrors them into the shared globals.menus model. Keys and
''' the four soft buttons either move the cursor directly or set globals.menus.action and call
''' menuactions, which acts on the current item and then redraws. Load must run setuptext(True)
''' before anything else, because globals.menus is shared and has to be cleared and refilled with
''' this form's nine items first. The header image is redrawn by a timer, which menuactions pauses
''' while a dialog is open.
''' </summary>
Public Class MenuServiceToolsPeltiercycle
    ''' <summary>
    ''' Off-screen image the header timer draws into before handing it to picboxHeaderInfo. It is
    ''' 480 wide and globals.headerheight tall.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, globals.headerheight)
    ''' <summary>
    ''' Graphics for drawing the menu straight onto the form outside Paint, as after cursor moves
    ''' and in menuactions.
    ''' </summary>
    Dim g As Graphics = Me.CreateGraphics
    ''' <summary>
    ''' When set, the next KeyUp is swallowed and the flag cleared, so that release triggers no
    ''' button action.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub MenuServiceToolsPeltiercycle_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g.Dispose()
        g = Me.CreateGraphics   'a shown-again form has a new window
        ' Lays out the four soft buttons, title and header before the colours and texts below are
        ' applied.
        globals.layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = globals.backgroundcolour
        ' Passing True clears globals.menus first, so no items left over from the previous menu
        ' screen survive.
        setuptext(True)
        ' Draws the header once at once, so it shows before the timer's first interval has
        ' elapsed.
        Me.timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub
    ''' <summary>
    ''' Rebuilds the menu items and title, then fills in their current values through menuupdate.
    ''' Only init clears the shared menu first.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        If init Then
            globals.menus.clear(True)
        End If
        globals.menus.title = "Peltier Cycle Test"
        ' Start Test is the only item given 0 as setup's second argument; the eight settings items
        ' get 1.
        globals.menus.item(0).setup("Start Test", 0, "")
        globals.menus.item(1).setup("Upper Setpoint", 1, "")
        globals.menus.item(2).setup("Upper Duration (mins)", 1, "")
        globals.menus.item(3).setup("Lower Setpoint", 1, "")
        globals.menus.item(4).setup("Lower Duration (mins)", 1, "")
        globals.menus.item(5).setup("No of Cycles", 1, "")
        globals.menus.item(6).setup("Tick Criteria", 1, "")
        globals.menus.item(7).setup("Tick Stab Period (sec)", 1, "")
        globals.menus.item(8).setup("Results Output", 1, "")
        ' Only the first nine items are in use, so count must match the number of setup calls
        ' above.
        globals.menus.count = 9

        labTitle.Font = globals.stdfont
        labTitle.Text = globals.menus.title
        menuupdate()
    End Sub
    ''' <summary>
    ''' Copies each setting from the test form's fields into the item's display value. It must run
    ''' after any edit, or the list shows stale values.
    ''' </summary>
    Public Sub menuupdate()
        globals.menus.item(1).value = MenuServiceToolsPeltiercycleTest.uppersetpoint.ToString
        globals.menus.item(2).value = MenuServiceToolsPeltiercycleTest.upperdurationmins.ToString
        globals.menus.item(3).value = MenuServiceToolsPeltiercycleTest.lowersetpoint.ToString
        globals.menus.item(4).value = MenuServiceToolsPeltiercycleTest.lowerdurationmins.ToString
        ' A cycle count of 0 is shown as the word "continuous" rather than the number.
        If (MenuServiceToolsPeltiercycleTest.noofcycles = 0) Then
            globals.menus.item(5).value = "continuous"
        Else
            globals.menus.item(5).value = MenuServiceToolsPeltiercycleTest.noofcycles.ToString
        End If
        globals.menus.item(6).value = MenuServiceToolsPeltiercycleTest.tickcriteria.ToString
        globals.menus.item(7).value = MenuServiceToolsPeltiercycleTest.tickinitialdurationsecs.ToString
        ' The stored option is an index into outputlocationoptions; for example, option 1 shows
        ' the array's second entry.
        globals.menus.item(8).value = MenuServiceToolsPeltiercycleTest.outputlocationoptions(MenuServiceToolsPeltiercycleTest.outputlocationoption)
    End Sub

    ''' <summary>
    ''' Handles the pending globals.menus.action for the item under the cursor, then either closes
    ''' the form or restores, refreshes and redraws the menu.
    ''' </summary>
    Public Sub menuactions()
        Dim itemback As New classmenu
        Dim usbdiskname As String
        ' Pauses header redraws while a dialog may be open; the timer is re-enabled only on the
        ' non-quit path at the end.
        timerUpdateHeader.Enabled = False
        ' Snapshot of the menu state, put back by restorefrom at the end once the dialogs have
        ' run.
        globals.menus.backupto(itemback)

        numin.title = globals.menus.title
        numin.caption = globals.menus.item(globals.menus.curpos).name & ":"

        ' Both entry states are reset to blank on every call, so the decimal-point state set for
        ' Tick Criteria does not carry over to other items.
        numin.minst = classnumin.states.blank
        numin.maxst = classnumin.states.blank

        ' Items with flag bit 4 set skip all item handling here and go straight to the quit check.
        If (globals.menus.item(globals.menus.curpos).flags And 4) = 0 Then
            If (globals.menus.action And classmenu.menuaction.selected) <> 0 Then
                ' Items are matched by name, not by index, so each item name must be distinct;
                ' with duplicates the first matching Case wins.
                Select Case globals.menus.item(globals.menus.curpos).name
                    Case globals.menus.item(0).name
                        'Start Test
                        Dim continue_ As Boolean = True
                        ' With output option 1, singleusbdiskname must return True before the test
                        ' opens. Otherwise a message with a Quit choice is shown and the test is
                        ' not started.
                        If MenuServiceToolsPeltiercycleTest.outputlocationoption = 1 Then
                            usbdiskname = ""
                            If Not colourandconnect.usbdisk.singleusbdiskname(usbdiskname) Then
                                globals.msgpopup.showdialog(globals.menus.item(globals.menus.curpos).name, _
                                                globals.lang.dialogsnext(218, 1), _
                                                "Quit,,,", 3, False, False, False, False, False, False, False)
                                continue_ = False
                            End If
                        End If
                        If continue_ Then
                            ' Opens the test modally, so this method resumes only after the test
                            ' form closes.
                            MenuServiceToolsPeltiercycleTest.ShowDialog()
                        End If
                    Case globals.menus.item(1).name
                        numin.dform = classnumin.formats.decimal1
                        numin.value = MenuServiceToolsPeltiercycleTest.uppersetpoint
                        ' Each edit is stored only on OK, so cancelling leaves the setting
                        ' unchanged. Setpoints are limited to 0 to 100.
                        If numin.showdialoglimitedrange(0, 100, False, False) = Windows.Forms.DialogResult.OK Then
                            MenuServiceToolsPeltiercycleTest.uppersetpoint = numin.value
                        End If
                    Case globals.menus.item(2).name
                        numin.dform = classnumin.formats.decimal1
                        numin.value = MenuServiceToolsPeltiercycleTest.upperdurationmins
                        ' The upper bound is 60*24*7 = 10080 minutes, one week.
                        If numin.showdialoglimitedrange(0, (60 * 24 * 7), False, False) = Windows.Forms.DialogResult.OK Then
                            MenuServiceToolsPeltiercycleTest.upperdurationmins = numin.value
                        End If
                    Case globals.menus.item(3).name
                        numin.dform = classnumin.formats.decimal1
                        numin.value = MenuServiceToolsPeltiercycleTest.lowersetpoint
                        If numin.showdialoglimitedrange(0, 100, False, False) = Windows.Forms.DialogResult.OK Then
                            MenuServiceToolsPeltiercycleTest.lowersetpoint = numin.value
                        End If
                    Case globals.menus.item(4).name
                        numin.dform = classnumin.formats.decimal1
                        numin.value = MenuServiceToolsPeltiercycleTest.lowerdurationmins
                        ' Same one-week cap of 10080 minutes as the upper duration.
                        If numin.showdialoglimitedrange(0, (60 * 24 * 7), False, False) = Windows.Forms.DialogResult.OK Then
                            MenuServiceToolsPeltiercycleTest.lowerdurationmins = numin.value
                        End If
                    Case globals.menus.item(5).name
                        numin.dform = classnumin.formats.decimal1
                        numin.value = MenuServiceToolsPeltiercycleTest.noofcycles
                        numin.note = "Set to '0' for continuous."
                        ' Range 0 to 100, where 0 means run continuously, as the note and
                        ' menuupdate show.
                        If numin.showdialoglimitedrange(0, 100, False, False) = Windows.Forms.DialogResult.OK Then
                            MenuServiceToolsPeltiercycleTest.noofcycles = numin.value
                        End If
                    Case globals.menus.item(6).name
                        numin.dform = classnumin.formats.decimal2
                        numin.value = MenuServiceToolsPeltiercycleTest.tickcriteria
                        numin.minst = classnumin.states.decimalpoint
                        numin.maxst = classnumin.states.decimalpoint
                        ' Two-decimal entry limited to 0.01 to 0.5, with the decimal point already
                        ' entered at both limits.
                        If numin.showdialoglimitedrange(0.01, 0.5, False, False) = Windows.Forms.DialogResult.OK Then
                            MenuServiceToolsPeltiercycleTest.tickcriteria = numin.value
                        End If
                    Case globals.menus.item(7).name
                        numin.dform = classnumin.formats.decimal1
                        numin.value = MenuServiceToolsPeltiercycleTest.tickinitialdurationsecs
                        ' Stabilisation period capped at 60*60 = 3600 seconds, one hour.
                        If numin.showdialoglimitedrange(0, (60 * 60), False, False) = Windows.Forms.DialogResult.OK Then
                            MenuServiceToolsPeltiercycleTest.tickinitialdurationsecs = numin.value
                        End If
                    Case globals.menus.item(8).name
                        ' The list is built from outputlocationoptions, the same array menuupdate
                        ' indexes with outputlocationoption.
                        alist.autolistfromarray(MenuServiceToolsPeltiercycleTest.outputlocationoption, _
                                                   globals.menus.item(globals.menus.curpos).name, _
                                                   MenuServiceToolsPeltiercycleTest.outputlocationoptions, False)
                End Select
                ' Clears the handled selection so it is not acted on again by the checks below.
                globals.menus.action = classmenu.menuaction.none
            ElseIf (globals.menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right Or classmenu.menuaction.increase Or classmenu.menuaction.decrease)) Then
            End If
        End If

        ' A dma action takes precedence, since the quit test below is then not reached.
        If (globals.menus.action And classmenu.menuaction.dma) Then
        ElseIf (globals.menus.action And classmenu.menuaction.quit) <> 0 Or globals.menus.quittomeasurementdisplay Then
            globals.menus.action = classmenu.menuaction.quit
            ' Setting DialogResult closes the form when it is shown modally.
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If

        ' On quit the form is closing, so no restore, redraw or timer restart is done.
        If Not (globals.menus.action = classmenu.menuaction.quit) Then
            globals.menus.restorefrom(itemback)
            menuupdate()
            ' Header info, header bitmap and title are refreshed before the menu is redrawn onto
            ' the form.
            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            globals.menus.drawmenu(g)
            timerUpdateHeader.Enabled = True
        End If
    End Sub

    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        ' The shared menu turns the key into an action; only a nonzero action is passed on to
        ' menuactions.
        globals.menus.Menu_KeyPress(sender, e)
        If globals.menus.action Then
            menuactions()
        End If
    End Sub
    ''' <summary>
    ''' Key presses only show the matching soft button as pressed; the action fires on KeyUp through
    ''' the MouseUp handler. F1/Esc, F2/Up, F3/Down and F4/Enter map to buttons A to D.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim keycode As Keys
        keycode = e.KeyCode
        If keycode = Keys.F1 OrElse _
            keycode = Keys.Escape Then
            ' Passing Nothing as the mouse arguments is harmless, because these handlers never
            ' read e.
            picboxSoftA_MouseDown(sender, Nothing) ' quit
        ElseIf keycode = Keys.F2 OrElse _
               keycode = Keys.Up Then
            picboxSoftB_MouseDown(sender, Nothing) ' up
        ElseIf keycode = Keys.F3 OrElse _
               keycode = Keys.Down Then
            picboxSoftC_MouseDown(sender, Nothing) ' down
        ElseIf keycode = Keys.F4 OrElse _
                keycode = Keys.Enter Then
            picboxSoftD_MouseDown(sender, Nothing) ' enter
        End If
    End Sub
    ''' <summary>
    ''' Releasing a mapped key restores the button colour and performs its action. Left and Right
    ''' act only on items with flag bit 2 set.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        If Not buttonheld Then
            Dim keycode As Keys
            keycode = e.KeyCode
            If keycode = Keys.F1 OrElse _
                keycode = Keys.Escape Then
                picboxSoftA_MouseUp(sender, Nothing) ' quit
            ElseIf keycode = Keys.F2 OrElse _
                   keycode = Keys.Up Then
                picboxSoftB_MouseUp(sender, Nothing) ' up
            ElseIf keycode = Keys.F3 OrElse _
                   keycode = Keys.Down Then
                picboxSoftC_MouseUp(sender, Nothing) ' down
            ElseIf keycode = Keys.F4 OrElse _
                    keycode = Keys.Enter Then
                picboxSoftD_MouseUp(sender, Nothing) ' enter
            ElseIf keycode = Keys.Left Then
                If globals.menus.item(globals.menus.curpos).flags And 2 Then
                    globals.menus.action = classmenu.menuaction.left
                    menuactions()
                End If
            ElseIf keycode = Keys.Right Then
                If globals.menus.item(globals.menus.curpos).flags And 2 Then
                    globals.menus.action = classmenu.menuaction.right
                    menuactions()
                End If
            End If
        Else
            buttonheld = False
        End If
    End Sub
    Private Sub MenuServiceToolsPeltiercycle_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' A full repaint clears the form, then draws the frame and the menu with the paint
        ' Graphics.
        e.Graphics.Clear(Me.BackColor)
        globals.drawmenuframe(e.Graphics, True)
        globals.menus.drawmenu(e.Graphics)
    End Sub
    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
    End Sub

    ''' <summary>
    ''' Soft button A quits through the same path menuactions uses for a quit key.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        globals.menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Cursor moves redraw the menu at once through g, without waiting for a full Paint.
        globals.menus.Menu_Up()
        globals.menus.drawmenu(g)
    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        globals.menus.Menu_Down()
        globals.menus.drawmenu(g)
    End Sub
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Soft button D selects the current item, which menuactions then edits or starts.
        globals.menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    ''' <summary>
    ''' Each soft button shows its down colour on press; the matching MouseUp restores the up colour
    ''' and then performs the click.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Button captions come from globals.lang.keyrefs: entry 1 for A, and 6, 7 and 8 for B, C
        ' and D.
        globals.drawbutton(globals.lang.keyrefs(1), e.Graphics, picboxSoftA, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(globals.lang.keyrefs(6), e.Graphics, picboxSoftB, globals.stdfont, globals.stdpen, globals.stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(globals.lang.keyrefs(7), e.Graphics, picboxSoftC, globals.stdfont, globals.stdpen, globals.stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(globals.lang.keyrefs(8), e.Graphics, picboxSoftD, globals.stdfont, globals.stdpen, globals.stdbrush, enumButtonTypes.middleleft)
    End Sub


    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' The header is drawn into headerbitmap and then shown in picboxHeaderInfo. Load calls
        ' this once before starting the timer.
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

End Class
