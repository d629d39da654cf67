''' <summary>
''' Edits the service settings held in config.service through the shared menus object, with one menu
''' row per setting plus a row that runs the LED auto-setting screen. On load it copies
''' config.service into backupservice, builds the rows with setuptext and starts the header and
''' idle-exit timers. Keys, soft buttons and the idle timer all set menus.action and then call
''' menuactions. menuactions opens a list, text or number dialog for the selected row and then
''' either redraws, or on quit saves and logs only if the settings differ from the load-time copy,
''' and closes the form. menuupdate turns the stored values into the text each row shows.
''' </summary>
Public Class MenuServiceSettings
    'bitmaps'
    Private headerbitmap As New Bitmap(480, headerheight)
    'stats'
    Private stats As New ADP400.stats.classStatsForm(Me.ToString())
    ''' <summary>
    ''' Drawing surface for redraws made outside Paint, such as menus.drawmenu after a cursor move;
    ''' it is replaced on every load.
    ''' </summary>
    Private g As Graphics = Me.CreateGraphics()
    ''' <summary>
    ''' Declared WithEvents so that timerIdleExit_Tick is wired to it; menus.setupIdleExit
    ''' configures it and kickIdleExit restarts it on activity.
    ''' </summary>
    Private WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' Copy of config.service taken on load; on quit it is compared with the live settings to
    ''' decide whether to save and log.
    ''' </summary>
    Private backupservice As New classconfig.classservice
    ''' <summary>
    ''' When set, the next key-up is swallowed and the flag is cleared, so a release that belongs to
    ''' a held key fires no button.
    ''' </summary>
    Public buttonheld As Boolean

#Region "Menu Housekeeping"
    ''' <summary>
    ''' The order matters: the layout and the menu rows must exist before screenchanged draws the
    ''' header, and the idle timer starts last.
    ''' </summary>
    Private Sub MenuServiceSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g.Dispose()
        g = Me.CreateGraphics()   'a shown-again form has a new window
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour
        ' The copy must be taken before any editing, because the quit branch of menuactions saves
        ' only when the live settings differ from it.
        config.service.copycontents(backupservice)
        setuptext(True)
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    ''' <summary>
    ''' Switches show lang.values(0) or (1), the off and on entries the autolist offers.
    ''' </summary>
    Sub menuupdate()
        With config.service
            ' Any nonzero stored value reads as on; for example an emulatedpol of 3 shows
            ' lang.values(1) and 0 shows lang.values(0).
            menus.item(0).value = lang.values(If(.emulatedpol <> 0, 1, 0))
            menus.item(1).value = lang.values(If(.startuplock <> 0, 1, 0))
            ' The greeting is shown as stored, with no lookup.
            menus.item(2).value = .startupgreeting
            menus.item(3).value = lang.values(If(.networkcomms, 1, 0))
            menus.item(4).value = lang.values(If(.usezebraprinter <> 0, 1, 0))
            menus.item(5).value = .statsmode.ToString
            menus.item(6).value = .fanmode.ToString
            menus.item(7).value = .fanmaxspeed.ToString
            ' Temperatures are shown to one decimal place with the unit appended; for example
            ' 21.456 shows as 21.5°C.
            menus.item(8).value = .mincontroltemp.ToString("0.0") & "°C"
            menus.item(9).value = .maxcontroltemp.ToString("0.0") & "°C"
        End With
    End Sub

    ''' <summary>
    ''' Handles whatever menus.action the key, button or timer handlers left, then redraws or closes
    ''' the form. It is the only place a row's setting is changed and the only place the settings
    ''' are saved.
    ''' </summary>
    Sub menuactions()
        Dim onoff As Byte

        ' Both timers stay off while an item is handled so that a modal dialog opened below cannot
        ' be interrupted by a header redraw or by the idle exit calling back into this method.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        ' A row whose flags have the 4 bit set is skipped, so no dialog opens for it, but a quit
        ' is still handled below.
        If (menus.item(menus.curpos).flags And 4) = 0 Then
            If (menus.action And classmenu.menuaction.selected) Then
                With config.service
                    Select Case menus.curpos
                        Case 0
                            ' The switch is turned into 0 or 1 for the two-entry list, and
                            ' whatever the list leaves in onoff is written back, so the field
                            ' holds 0 or 1 after this row is used.
                            onoff = If(.emulatedpol <> 0, 1, 0)
                            alist.autolist(onoff, menus.item(0).name, 0, 2)
                            .emulatedpol = onoff
                        Case 1
                            onoff = If(.startuplock <> 0, 1, 0)
                            alist.autolist(onoff, menus.item(1).name, 0, 2)
                            .startuplock = onoff
                        Case 2
                            ' alphain is a shared text-entry dialog, so every property it reads is
                            ' set before it is shown.
                            alphain.title = menus.title
                            alphain.caption = menus.item(2).name & ":"
                            alphain.text = .startupgreeting
                            alphain.allowcase = True
                            alphain.allownull = True
                            alphain.maxtextlen = 50
                            alphain.note = ""
                            alphain.showdialog()
                            ' These two flags are put back after the dialog so that later users of
                            ' the shared dialog do not inherit case and empty-text entry.
                            alphain.allownull = False
                            alphain.allowcase = False
                            ' Only Enter replaces the greeting; any other exit leaves the old text
                            ' in place.
                            If alphain.action = classalphain.alphainaction.enter Then .startupgreeting = alphain.text
                        Case 3
                            onoff = If(.networkcomms, 1, 0)
                            alist.autolist(onoff, menus.item(3).name, 0, 2)
                            ' networkcomms is Boolean, so the list index is turned back into True
                            ' only for 1.
                            .networkcomms = (onoff = 1)
                        Case 4
                            onoff = If(.usezebraprinter <> 0, 1, 0)
                            alist.autolist(onoff, menus.item(4).name, 0, 2)
                            .usezebraprinter = onoff
                        Case 5
                            ' The range passed is 0 to 3, matching the three choices named in the
                            ' note, with 0 also allowed.
                            numin.showdialoglimitedrange(menus.title, menus.item(5).name, .statsmode, 0, "1=reading ranges, 2=key presses, 3=both", classnumin.states.blank, classnumin.states.blank, 0, 3, False)
                        Case 6
                            ' The range is 0 to 4, and the note lists the meaning of each mode
                            ' value.
                            numin.showdialoglimitedrange(menus.title, menus.item(6).name, .fanmode, 0, "0=by temperature, 1/3=on, 2=off, 4=full by temperature", classnumin.states.blank, classnumin.states.blank, 0, 4, False)
                        Case 7
                            ' The range passed is 0 to 100 with no note.
                            numin.showdialoglimitedrange(menus.title, menus.item(7).name, .fanmaxspeed, 0, "", classnumin.states.blank, classnumin.states.blank, 0, 100, False)
                        Case 8
                            ' The upper limit passed is the current maximum, so the minimum is
                            ' offered only from -20 up to the maximum.
                            numin.showdialoglimitedrange(menus.title, menus.item(8).name & " (°C)", .mincontroltemp, 16, "", classnumin.states.negative, classnumin.states.decimalpoint, -20, .maxcontroltemp, False)
                        Case 9
                            ' The lower limit is the current minimum, so together with row 8 the
                            ' two temperatures cannot be entered crossed over.
                            numin.showdialoglimitedrange(menus.title, menus.item(9).name & " (°C)", .maxcontroltemp, 16, "", classnumin.states.negative, classnumin.states.decimalpoint, .mincontroltemp, 100, False)
                        Case 10
                            ' As start-up runs it: the LED set to absorbance 0.5, then kept in the sensor. A new
                            ' screen each time, as the screen runs its sequence once.
                            Using ledauto As New MenuServiceSettingsLEDAuto
                                ledauto.aimabsod = 0.5
                                ledauto.ShowDialog()
                            End Using
                            ' savepolnv runs after the LED screen closes, whatever way it was
                            ' left.
                            savepolnv()
                    End Select
                End With
                ' Clearing the action keeps the quit test below from firing and lets the display
                ' be redrawn.
                menus.action = classmenu.menuaction.none
            ElseIf (menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right)) Then
                ' Left and right have no meaning for these rows, so they are consumed with no
                ' change.
                menus.action = classmenu.menuaction.none
            End If
        End If

        'process menu actions'
        If (menus.action And classmenu.menuaction.quit) Or menus.quittomeasurementdisplay Then
            ' Forcing the action to quit makes the redraw block below skip, so both timers stay
            ' off while the form closes.
            menus.action = classmenu.menuaction.quit
            ' Saving and logging happen only if something changed; leaving with no edits writes
            ' nothing.
            If config.service.different(backupservice) Then
                config.service.save(False)
                syslog.add(classsyslog.types.settings, "Service settings changed.")
            End If
            ' Setting DialogResult closes the modal form; Cancel is used whether or not anything
            ' was saved.
            MyBase.DialogResult = Windows.Forms.DialogResult.Cancel
        End If

        'update display'
        If menus.action <> classmenu.menuaction.quit Then
            ' Called without init, so the menu is not cleared and the cursor row is kept while the
            ' row text is refreshed.
            setuptext()
            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            menus.drawmenu(g)
            timerUpdateHeader.Enabled = True
            ' The timers are turned back on only here, after the redraw, so the idle timeout
            ' counts from the end of the handled action.
            menus.kickIdleExit(timerIdleExit)
        End If
    End Sub

    ''' <summary>
    ''' Fills in the title and the eleven rows, then menuupdate their values; with init the menu is
    ''' first cleared, which is done only on load.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)
        If init Then menus.clear(True)

        menus.title = "Service Settings"
        menus.item(0).setup("Demo Mode (no sensor)", 1, "")
        menus.item(1).setup("Start-up Lock", 1, "")
        menus.item(2).setup("Start-up Greeting", 1, "")
        menus.item(3).setup("Network Comms", 1, "")
        menus.item(4).setup("Zebra Printer", 1, "")
        menus.item(5).setup("Usage Statistics", 1, "")
        menus.item(6).setup("Fan Mode", 1, "")
        menus.item(7).setup("Fan Max Speed", 1, "")
        menus.item(8).setup("Min Control Temp", 1, "")
        menus.item(9).setup("Max Control Temp", 1, "")
        ' This row has no value text; selecting it runs case 10 of menuactions.
        menus.item(10).setup("Auto Setting LED", 0, "")
        ' Rows 0 to 10 match the cases in menuactions, so the count and the Select Case must
        ' change together.
        menus.count = 11
        labTitle.Font = stdfont
        labTitle.Text = menus.title
        menuupdate()
    End Sub

    ''' <summary>
    ''' Typed characters are counted in the stats, restart the idle timer and go to menus, which may
    ''' set an action.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_KeyPress(sender, e)
        ' Any nonzero action counts as True here, so menuactions runs only when the key press
        ' produced something to do.
        If menus.action Then menuactions()
    End Sub

    ''' <summary>
    ''' Key-down only shows the soft button as pressed; the action runs on key-up, so a key repeat
    ''' does not fire it repeatedly.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        menus.kickIdleExit(timerIdleExit)
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape : picboxSoftA_MouseDown(sender, Nothing)
            Case Keys.F2, Keys.Up : picboxSoftB_MouseDown(sender, Nothing)
            Case Keys.F3, Keys.Down : picboxSoftC_MouseDown(sender, Nothing)
            Case Keys.F4, Keys.Enter : picboxSoftD_MouseDown(sender, Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' Key-up does the work for both the soft-button keys and left and right, and records the key
    ''' in the stats once.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        If buttonheld = False Then
            stats.recordkey(e.KeyCode, ADP400.stats.statskeyheld.notheld)
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape : picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.F2, Keys.Up : picboxSoftB_MouseUp(sender, Nothing)
                Case Keys.F3, Keys.Down : picboxSoftC_MouseUp(sender, Nothing)
                Case Keys.F4, Keys.Enter : picboxSoftD_MouseUp(sender, Nothing)
                Case Keys.Left
                    ' Left and right are passed on only when the current row's flags allow that
                    ' direction; otherwise the key is ignored.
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

    ''' <summary>
    ''' A full repaint uses the Graphics from Paint, not g, and draws the frame before the menu so
    ''' the menu sits on top.
    ''' </summary>
    Private Sub MenuServiceSettings_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    Private Sub menu_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' Saves the key statistics gathered while the form was open.
        stats.save()
    End Sub
#End Region

#Region "Menu Buttons"
    ''' <summary>
    ''' Soft button A quits; the save check and the close happen in menuactions.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    ''' <summary>
    ''' Moving the cursor only redraws the menu with g and does not go through menuactions.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_Up()
        menus.drawmenu(g)
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_Down()
        menus.drawmenu(g)
    End Sub

    ''' <summary>
    ''' Soft button D selects the current row, which opens that row's dialog in menuactions.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    ''' <summary>
    ''' Friend so the key handlers can call it; those calls pass Nothing for e, and neither the
    ''' MouseDown nor the MouseUp handlers read it.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' Restores the button colour, then runs the click, so a mouse release and a key release take
    ''' the same path.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' The label comes from lang.keyrefs; buttons A to D use entries 1, 6, 7 and 8.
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
        ' The header is redrawn into headerbitmap and then given to the picture box on each tick
        ' while the menu is idle.
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub timerIdleExit_Tick(sender As Object, e As EventArgs) Handles timerIdleExit.Tick
        ' menus is told the idle time has run out, and menuactions then acts on whatever action or
        ' quit request that leaves, in the same way as a key press.
        menus.actionIdleExit()
        menuactions()
    End Sub
 
End Class
