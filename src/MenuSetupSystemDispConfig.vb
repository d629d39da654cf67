''' <summary>
''' A settings screen for five display options held in config.disp, each shown with its current
''' value text from the language tables. Load copies config.disp into backupdisp, builds the menu,
''' and starts the header and idle-exit timers. Keys, soft-key presses and the idle timer all set
''' menus.action and then call menuactions. That method either opens a list or steps the current
''' setting. On quit it saves only if the settings differ from the backup, then closes the dialog.
''' Otherwise it relabels, redraws and restarts the timers.
''' </summary>
Public Class MenuSetupSystemDispConfig
    ''' <summary>
    ''' Snapshot taken in Load before any change; on quit it is compared with config.disp so that
    ''' saving and logging happen only when something was actually altered.
    ''' </summary>
    Dim backupdisp As New classconfig.classdisp
    Dim headerbitmap As New Bitmap(480, globals.headerheight)
    Dim stats As New ADP400.stats.classStatsForm(Me.ToString)

    ''' <summary>
    ''' Window graphics for drawing the menu outside Paint; replaced in Load and disposed in
    ''' menu_Closed.
    ''' </summary>
    Dim g As Graphics = Me.CreateGraphics
    Private WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' When set, the next KeyUp is ignored and only clears this flag, so the released key does not
    ''' also trigger its soft-key action.
    ''' </summary>
    Public buttonheld As Boolean
    'true if current screen is meant to hold keys


    Private Sub MenuSetupSystemDispConfig_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        g = Me.CreateGraphics   'a shown-again form has a new window
        Call globals.layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = globals.backgroundcolour
        ' Must run before any edit, otherwise the quit comparison would miss changes.
        Call config.disp.copycontents(backupdisp)
        ' Passing True clears the menu before the five items are set up.
        Call setuptext(True)

        colourandconnect.screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True
        ' The idle timer's Tick goes through menuactions, so an idle exit follows the same quit
        ' path as a key press.
        menus.setupIdleExit(timerIdleExit, 0)

    End Sub
    ''' <summary>
    ''' Each value text is looked up as a base index plus the setting. Items 0–3 use base 84 with
    ''' settings 0 or 1, so header = 1 shows lang.values(85). Reading uses base 123 with settings
    ''' 0–3, so reading = 2 shows lang.values(125).
    ''' </summary>
    Sub menuupdate()
        menus.item(0).value = lang.values(84 + config.disp.header)
        menus.item(1).value = lang.values(84 + config.disp.temp)
        menus.item(2).value = lang.values(84 + config.disp.od)
        menus.item(3).value = lang.values(84 + config.disp.configuration)
        menus.item(4).value = lang.values(123 + config.disp.reading)

    End Sub
    Sub menuactions()
        ' Both timers are stopped while an action is processed so a tick cannot run menuactions
        ' again part way through; they are re-enabled at the end only when not quitting.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        ' An item with flag bit 4 set skips select and inc/dec handling, but the quit check below
        ' still runs.
        If (menus.item(menus.curpos).flags And 4) = 0 Then
            If (menus.action And classmenu.menuaction.selected) Then
                Select Case menus.curpos
                    Case 0
                        ' The last argument matches the number of values togglesetting allows
                        ' below: 2 for the 0..1 items and 4 for reading (0..3).
                        alist.autolist(config.disp.header, menus.item(menus.curpos).name, 84, 2)
                    Case 1
                        alist.autolist(config.disp.temp, menus.item(menus.curpos).name, 84, 2)
                    Case 2
                        alist.autolist(config.disp.od, menus.item(menus.curpos).name, 84, 2)
                    Case 3
                        alist.autolist(config.disp.configuration, menus.item(menus.curpos).name, 84, 2)
                    Case 4
                        alist.autolist(config.disp.reading, menus.item(menus.curpos).name, 123, 4)
                End Select
                menuupdate()
                ' Resetting to none keeps the quit test below from seeing leftover bits and lets
                ' the redraw branch run.
                menus.action = classmenu.menuaction.none
            ElseIf (menus.action And (classmenu.menuaction.inc Or classmenu.menuaction.dec)) Then
                Select Case menus.curpos
                    Case 0
                        togglesetting(config.disp.header, 0, 1, menus.action)

                    Case 1
                        togglesetting(config.disp.temp, 0, 1, menus.action)

                    Case 2
                        togglesetting(config.disp.od, 0, 1, menus.action)

                    Case 3
                        togglesetting(config.disp.configuration, 0, 1, menus.action)

                    Case 4
                        togglesetting(config.disp.reading, 0, 3, menus.action)

                End Select
                menuupdate()
                menus.action = classmenu.menuaction.none
            End If

        End If
        ' A quit comes either from the action bits or from the global request to return to the
        ' measurement display.
        If (menus.action And classmenu.menuaction.quit) <> 0 Or menus.quittomeasurementdisplay Then

            ' Forcing the action to exactly quit makes the check at the end skip the redraw and
            ' timer restart.
            menus.action = classmenu.menuaction.quit
            If config.disp.different(backupdisp) Then
                config.disp.save(True)
                syslog.add(classsyslog.types.log, "Display configuration changed.")

            End If
            ' The dialog closes with Cancel whether or not anything was saved.
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If
        If menus.action <> classmenu.menuaction.quit Then
            setuptext()

            colourandconnect.screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            menus.drawmenu(g)
            timerUpdateHeader.Enabled = True
            menus.kickIdleExit(timerIdleExit)
        End If
    End Sub
    ''' <summary>
    ''' Item count is fixed at 5, matching the indices 0–4 handled in menuactions and menuupdate.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)
        If init = True Then
            menus.clear(True)
        End If
        ' Flags 3 includes bit 2, which the left/right arrow checks in menu_KeyUp test, and
        ' excludes bit 4, so selection and inc/dec are handled for every item.
        menus.item(0).setup(lang.names(21), 3, "")
        menus.item(1).setup(lang.names(22), 3, "")
        menus.item(2).setup(lang.names(212), 3, "")
        menus.item(3).setup(lang.names(25), 3, "")
        menus.item(4).setup(lang.names(230), 3, "")

        menus.count = 5
        menus.title = lang.names(16)
        labTitle.Font = stdfont
        labTitle.Text = menus.title
        menuupdate()


    End Sub

    ''' <summary>
    ''' menus turns the character into menus.action; only a non-none action is processed, so ignored
    ''' keys cause no redraw.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        Me.stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_KeyPress(sender, e)
        If menus.action <> classmenu.menuaction.none Then
            menuactions()
        End If

    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        menus.kickIdleExit(timerIdleExit)

        ' F1–F4 (112–115) and Escape, Up, Down, Enter (27, 38, 40, 13) map to soft keys A–D.
        ' KeyDown only shows the pressed colour; the action fires on KeyUp.
        Select Case e.KeyCode
            Case 112, 27
                picboxSoftA_MouseDown(sender, Nothing)

            Case 113, 38
                picboxSoftB_MouseDown(sender, Nothing)

            Case 114, 40
                picboxSoftC_MouseDown(sender, Nothing)

            Case 115, 13
                picboxSoftD_MouseDown(sender, Nothing)

        End Select

    End Sub
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' A KeyUp while buttonheld is set is swallowed and not recorded in stats.
        If Me.buttonheld = False Then
            Me.stats.recordkey(e.KeyCode, ADP400.stats.statskeyheld.notheld)
            Select Case e.KeyCode
                Case 112, 27
                    picboxSoftA_MouseUp(sender, Nothing)

                Case 113, 38
                    picboxSoftB_MouseUp(sender, Nothing)

                Case 114, 40
                    picboxSoftC_MouseUp(sender, Nothing)

                Case 115, 13
                    picboxSoftD_MouseUp(sender, Nothing)

                Case 37 'left arrow
                    ' With flags 3 on every item this test always passes here; the right-arrow
                    ' test below is the same check written differently.
                    If ((menus.item(menus.curpos).flags) And 2) Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case 39 'right arrow
                    If ((menus.item(menus.curpos).flags And 2) And 2) Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If


            End Select

        Else
            buttonheld = False
        End If


    End Sub
    Private Sub MenuSetupSystemDispConfig_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' Clears the whole form before drawing the frame and menu, so nothing stale remains after
        ' invalidation.
        e.Graphics.Clear(Me.BackColor)

        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub
   
    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        Me.stats.save()
        ' Disposed here; a later Load creates a fresh Graphics for the new window.
        g.Dispose()
    End Sub


    '------------------------------------
    '   soft key handlers
    '------------------------------------
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Soft key A quits through menuactions, which saves only if the settings changed.
        menus.action = classmenu.menuaction.quit
        menuactions()

    End Sub
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        ' Up and down only move the cursor and redraw; they bypass menuactions and change no
        ' setting.
        menus.Menu_Up()
        menus.drawmenu(g)

    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_Down()
        menus.drawmenu(g)

    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Soft key D selects the current item, which opens its list in menuactions.
        menus.action = classmenu.menuaction.selected
        menuactions()

    End Sub
    '--------------------------------
    '   soft key shape redraw and press controll code
    '--------------------------------
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        ' The pressed colour is shown on press; the matching MouseUp restores it and runs the
        ' click, so actions happen on release. Keyboard handlers call these with a Nothing event
        ' argument.
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)

    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' The button label comes from lang.keyrefs, indices 1, 6, 7 and 8 for keys A–D.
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

    '--------------
    '   actions
    '--------------

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' The header bitmap is redrawn with the current title on each tick and reassigned so the
        ' picture box shows the new image.
        Call colourandconnect.drawHeader(headerbitmap, labTitle.Text, False, False)
        Me.picboxHeaderInfo.Image = headerbitmap
    End Sub
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        ' actionIdleExit sets the menu action, then menuactions handles it exactly as if a key had
        ' been pressed.
        menus.actionIdleExit()
        menuactions()

    End Sub

End Class
