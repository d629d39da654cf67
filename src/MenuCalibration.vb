''' <summary>
''' Shows a calibration menu built on the shared menus object. Load snapshots the calibration
''' config, builds the menu text and draws the header. After that, key presses, soft-button mouse
''' events and the idle-exit timer all set menus.action and go through menuactions. menuactions runs
''' the chosen entry (direct calibration, a confirmed undo, the report dialog or warning-frequency
''' entry), then either closes the form with Cancel on quit or restores and redraws the menu. The
''' handlers share the cached Graphics g, the header bitmap and the backup copy of the calibration
''' config.
''' </summary>
Public Class MenuCalibration
#Region "Global Variable Declaration"
    ''' <summary>
    ''' Passed to presetmenu by both setuptext and menuupdate, so every rebuild of the menu uses the
    ''' same preset.
    ''' </summary>
    Dim presetmenuindex As Integer = 39
    ''' <summary>
    ''' Header image, 480 pixels wide, redrawn on each timerUpdateHeader tick and shown in
    ''' picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    Dim stats As New stats.classStatsForm(ToString)
    ''' <summary>
    ''' Cached surface used to draw the menu outside Paint events, mainly after menuactions and the
    ''' up/down soft keys.
    ''' </summary>
    Dim g As Graphics = CreateGraphics()
    WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' Copy of the calibration config taken at Load and compared on quit, so changes made during
    ''' this showing can be logged.
    ''' </summary>
    Dim backupcalib As New classconfig.classcalibconfig
#End Region

#Region "Form Event Handlers"

    ''' <summary>
    ''' Saves the key statistics gathered while the form was open.
    ''' </summary>
    Private Sub MenuCalibration_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        stats.save()
    End Sub
    ''' <summary>
    ''' The steps run in a fixed order: layout first, then the config snapshot before any edit can
    ''' happen, then the first full text build (init True), then the header, then the timers.
    ''' </summary>
    Private Sub MenuCalibration_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g.Dispose()
        g = CreateGraphics()   'a shown-again form has a new window
        globals.layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        BackColor = backgroundcolour
        ' Copies the live config into backupcalib, giving the quit path a baseline to compare
        ' against.
        config.calib.copycontents(backupcalib)
        Call setuptext(True)
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True
        globals.menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    ''' <summary>
    ''' Sets entry flags from the current state. Entry 0 is only ever grayed here and never
    ''' re-enabled, and entry 1 is set explicitly either way.
    ''' </summary>
    Sub menuupdate()
        menus.presetmenu(presetmenuindex, labTitle, False)
        If autozero <> 2 Then menus.item(0).flags = Menuentryflag1.grayout
        If (users.member(users.loggedin).rights() And classusers.enumrights.SPAN) = 0 Then menus.item(0).flags = Menuentryflag1.grayout

        ' Picks which method record to test. For example, when usemethods is False, items(0) is
        ' checked.
        Dim methodcount As Integer
        If methods.usemethods Then
            methodcount = 1
        Else
            methodcount = 0
        End If

        ' Any one of these conditions grays entry 0. For example, a multiplier of 2.0 grays it
        ' even when the scale and tc indexes pass. VB Or does not short-circuit, so every lookup
        ' runs.
        If scales.findindex(methods.items(methodcount).scale, True) > 1 Or (methods.items(methodcount).scale = "angular (°a)" And methods.items(methodcount).range <> 3) Or methods.items(methodcount).multi <> 1.0! Or tcs.findindex(methods.items(methodcount).tc, True) > 2 Then
            menus.item(0).flags = Menuentryflag1.grayout
        End If

        ' Undo is offered only when optics.calib holds more than one entry; a count of 1 or 0
        ' grays it out.
        If optics.calib.count > 1 Then
            menus.item(1).flags = Menuentryflag1.stdentry
        Else
            menus.item(1).flags = Menuentryflag1.grayout
        End If

        ' Builds the displayed value. A frequency of 0 shows lang.values(7), 1 appends
        ' lang.names(197), and any other value appends lang.names(198): 30 gives "30" followed by
        ' names(198).
        If config.calib.warningfreq = 0 Then menus.item(3).value = lang.values(7) Else If config.calib.warningfreq = 1 Then menus.item(3).value = config.calib.warningfreq.ToString & lang.names(197) Else menus.item(3).value = config.calib.warningfreq.ToString & lang.names(198)
    End Sub

    ''' <summary>
    ''' Both timers stop so they cannot fire while a modal dialog from an entry is open. The menu
    ''' state is backed up first and restored on every path except quit.
    ''' </summary>
    Sub menuactions()
        Dim tempmenus As New classmenu
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
        menus.backupto(tempmenus)

        ' Grayed entries ignore select and left/right, but the quit check below still runs for
        ' them.
        If (menus.item(menus.curpos).flags And Menuentryflag1.grayout) = 0 Then
            If (menus.action And classmenu.menuaction.selected) = classmenu.menuaction.selected Then
                Select Case menus.curpos
                    Case 0
                        optics.directcalibration(1)
                    Case 1
                        ' Undo runs only when Yes (soft key C) closes the popup.
                        If msgpopup.showdialog(lang.dialogs(9), lang.dialogs(7) & lang.dialogs(14) & lang.dialogs(15), lang.keyrefs(1) & ",," & lang.keyrefs(18) & "," & lang.keyrefs(19), 4, False, False, False, False, False, False, False) = msgpopupresults.yesbutton Then
                            ' The recalculation and the send to polsensor come after the undo, so
                            ' both see the restored calibration.
                            optics.calib.undo()
                            optics.calcpol(False, True, optics.resultreadtypes.measurement)
                            polsensor.sendpolcalib()
                            syslog.add(classsyslog.types.information, "Calibration Undo selected.")
                        End If
                    Case 2
                        MenuCalibrationReport.showdialog()
                    Case 3
                        ' Sets up the number-entry dialog with the current frequency and an
                        ' allowed range of 0 to 365.
                        numin.dform = 11
                        numin.minst = classnumin.states.blank
                        numin.maxst = classnumin.states.blank
                        numin.value = config.calib.warningfreq
                        numin.caption = lang.names(101)
                        numin.title = lang.names(187)
                        numin.showdialoglimitedrange(0, 365, False, False)
                        ' Only an entered value is stored and saved; any other result leaves the
                        ' config unchanged.
                        If numin.action = classnumin.actionresults.entered Then
                            config.calib.warningfreq = CInt(numin.value)
                            config.calib.save(True)
                        End If
                End Select
                ' Clearing the action keeps the quit test below from matching and sends control to
                ' the redraw block.
                menus.action = classmenu.menuaction.none
            ElseIf (menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right)) <> 0 Then
                Select Case menus.curpos
                End Select
                menus.action = classmenu.menuaction.none
            End If
        End If

        If (menus.action And classmenu.menuaction.dma) <> 0 Then
        ElseIf ((menus.action And classmenu.menuaction.quit) <> 0) Or menus.quittomeasurementdisplay Then
            menus.action = classmenu.menuaction.quit
            ' This only logs the change against the Load snapshot; it does not revert it.
            If config.calib.different(backupcalib) Then
                syslog.add(classsyslog.types.warning, "Warning frequency changed.")
            End If
            Me.DialogResult = DialogResult.Cancel
        End If

        ' Every path except quit puts the menu back from the backup taken at entry, rebuilds the
        ' text and flags, redraws, and restarts both timers.
        If menus.action <> classmenu.menuaction.quit Then
            menus.restorefrom(tempmenus)
            setuptext()
            menuupdate()
            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            menus.drawmenu(g)
            timerUpdateHeader.Enabled = True
            menus.kickIdleExit(timerIdleExit)
        End If
    End Sub

#Region " Screen Setup Function "
    ''' <summary>
    ''' Only Load passes init True. menuupdate calls presetmenu again with False, so each rebuild
    ''' applies the preset twice.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)
        menus.presetmenu(presetmenuindex, labTitle, init)
        labTitle.Font = stdfont
        labTitle.Text = menus.title
        menuupdate()
    End Sub
#End Region

#End Region


#Region "Form key Handlers"
#Region "Shared Keyhandler SUBS"
#End Region
#Region "Keypress/Keyup/key down/"
    ''' <summary>
    ''' The keystroke is recorded, then handed to menus; any nonzero action it leaves behind runs
    ''' menuactions.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)
        globals.menus.kickIdleExit(timerIdleExit)

        menus.Menu_KeyPress(sender, e)

        If menus.action Then menuactions()
    End Sub
    ''' <summary>
    ''' Key down only gives visual feedback: F1 to F4 and their equivalent keys press the soft
    ''' buttons. The action itself fires on KeyUp through MouseUp, which passes Nothing as the mouse
    ''' arguments.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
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
    ''' <summary>
    ''' While True, the next KeyUp is swallowed and the flag is cleared. This class only ever clears
    ''' it.
    ''' </summary>
    Public buttonheld As Boolean
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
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
                Case Keys.Left
                    ' Left and right act only on entries flagged as buttons; on other entries they
                    ' are ignored.
                    If menus.item(menus.curpos).flags And Menuentryflag1.button Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right
                    If menus.item(menus.curpos).flags And Menuentryflag1.button Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If
    End Sub

#End Region
#End Region


#Region "Screen Painting definitions"

#Region "Forms.Paint just repaints entire screen"
    ''' <summary>
    ''' Repaints the whole form: background, frame and menu.
    ''' </summary>
    Private Sub MenuCalibration_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub
#End Region

#End Region

#Region "Othere form Event Handlers"
    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        stats.save()
    End Sub
#End Region

#Region "Button Press = Mouse SubRoutines"

    ''' <summary>
    ''' Soft key A always quits through menuactions, which logs any config change and closes the
    ''' form.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub
    ''' <summary>
    ''' Moving the cursor only redraws the menu; it does not go through menuactions.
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
    ''' Soft key D selects the entry under the cursor.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    ''' <summary>
    ''' Press changes only the button colour and resets the idle timer; the click runs on MouseUp.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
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

    ''' <summary>
    ''' Redraws the header on each tick while the menu is idle; menuactions pauses this timer during
    ''' actions.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub
#End Region

    ''' <summary>
    ''' menus records the idle timeout first, then menuactions handles the resulting action the same
    ''' way as a key press.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        menuactions()
    End Sub
End Class
