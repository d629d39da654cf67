''' <summary>
''' A settings menu form for temperature control with two items: switching the control mode on or
''' off, and editing the tick tolerance in °C. Load snapshots the temperature config, builds the
''' menu and starts the header and idle-exit timers. Every key, soft button or idle timeout ends in
''' menuactions, which applies the change, logs it, redraws and restarts the timers. On quit it
''' saves the config only if it differs from the load-time snapshot, then closes with
''' DialogResult.Cancel. The shared menus object holds the items, the cursor and the pending action
''' across all these handlers.
''' </summary>
Public Class MenuSetupSystemTemp
	'startoff code
	'================
	Private presetmenuindex As Integer = 17
	Private prevtempmode As Boolean
	''' <summary>
	''' Copy of the temperature settings taken at load, compared at quit to decide whether to save
	''' and whether to log a tick change.
	''' </summary>
	Private backuptemp As New classconfig.classtemp
	Private headerbitmap As New Bitmap(480, headerheight)
	Private stats As New classStatsForm(Me.ToString)
	Dim g As Graphics = Me.CreateGraphics
	Public Sub New()
		InitializeComponent()
	End Sub
	Private WithEvents timerIdleExit As Timer = New Timer

    Public buttonheld As Boolean
	'form load
	'=========
    Private Sub MenuSetupSystemTemp_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The Graphics made at field initialisation is released before a new one replaces it.
        g.Dispose()
        g = Me.CreateGraphics   'a shown-again form has a new window
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        Me.BackColor = backgroundcolour
		' Snapshot before any edits so quitting can detect what changed.
		config.temp.copycontents(backuptemp)
		prevtempmode = config.temp.mode <> 0
		setuptext(True)
		screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
		timerUpdateHeader.Enabled = True
		menus.setupIdleExit(timerIdleExit, 0)
	End Sub
	''' <summary>
	''' The menu has two items, so count is set to 2; init clears the shared menu state first, which
	''' is only done on load.
	''' </summary>
	Public Sub setuptext(Optional ByVal init As Boolean = False)
		If init Then menus.clear(True)
		menus.title = lang.titles(29)

		menus.item(0).setup(lang.names(46), 1, "")
		menus.item(1).setup(lang.names(444), 1, "")

        menus.count = 2
        labTitle.Font = stdfont
        labTitle.Text = menus.title

        menuupdate()
	End Sub
	Public Sub menuupdate()
		' Mode bit 0 picks the label: mode 0 reads lang.values(51), mode 1 reads lang.values(52).
		menus.item(0).value = lang.values(51 + (config.temp.mode And 1))
		' Shown to one decimal, so a tolerance of 0.3 displays as "±0.3°C".
		menus.item(1).value = "±" & config.temp.ticktol.ToString("0.0") & "°C"
	End Sub
	Public Sub menuactions()
		Dim backupmenu As New classmenu
		' Both timers stop while an action runs so neither fires during a dialog or a redraw; they
		' restart only if the menu stays open.
		timerUpdateHeader.Enabled = False

        timerIdleExit.Enabled = False

		' The menu state is saved here and restored before redrawing, since the steps below may
		' change the shared menus object.
		menus.backupto(backupmenu)

		' Items with flag bit 4 set are skipped for editing, though quit handling below still
		' runs.
		If (menus.item(menus.curpos).flags And 4) = 0 Then
			' This local, not the Boolean field, holds the mode before this action and is compared
			' with the new mode further down.
			Dim prevtempmode As Byte = config.temp.mode
			If menus.action And classmenu.menuaction.selected Then
				Select Case menus.curpos
					Case 0
						' The mode is cycled in place using the same base label index 51 that
						' menuupdate reads; the peltier is only started or stopped when the mode
						' actually changed.
						alist.autolist(config.temp.mode, menus.item(menus.curpos).name, 51, 2)
						If config.temp.mode <> prevtempmode Then startstoppeltier()
						If config.temp.mode Then
							syslog.add(classsyslog.types.success, "Temperature control enabled.")
						Else
							syslog.add(classsyslog.types.success, "Temperature control disabled.")
						End If
						'check temp changes, enabling will cause the screen to changed, resetting to heater slider
                        frmMeasurementDisplay.timerBackgroundTasksOneSecond_Tick(New Object, New EventArgs)
                        timerUpdateHeader_Tick(New Object, New EventArgs)
					Case 1
						' On OK the value is cut to one decimal: 0.37 becomes Floor(3.7)/10 = 0.3.
						If numin.showdialoglimitedrange(lang.names(444) & " (°C)", lang.names(101), config.temp.ticktol, 29, "", 2, 2, 0.2, 0.5, False) = DialogResult.OK Then config.temp.ticktol = Math.Floor(config.temp.ticktol * 10) / 10
				End Select
				menus.action = classmenu.menuaction.none
			ElseIf menus.action And 12 Then
				Select Case menus.curpos
					Case 0
					Case 1
				End Select
				menus.action = classmenu.menuaction.none
			End If
			' Only when control has just gone from off to on and auto calibration is set are
			' autozero, peltiercontrol and the saved reading state reset.
			If ((config.temp.mode <> 0) And (prevtempmode = 0) And (config.service.autocalib <> 0)) Then
				autozero = 0
				peltiercontrol = 0
				result.saved = enumsaved.noreading
			End If
		End If
		If (menus.action And classmenu.menuaction.dma) Then
		ElseIf CBool(menus.action And classmenu.menuaction.quit) Or menus.quittomeasurementdisplay Then
			menus.action = classmenu.menuaction.quit
			' This uses the field captured at load, because the local of the same name ends with
			' the If block above.
			If (config.temp.mode = 0) And (autozero = 0) And (config.temp.mode <> prevtempmode) Then autozero = 1
			If config.temp.ticktol <> backuptemp.ticktol Then syslog.add(classsyslog.types.success, "Tick criteria changed to " & config.temp.ticktol.ToString("0.0") & "°C.")
			' The config is written only when it differs from the load-time snapshot.
			If config.temp.different(backuptemp) Then config.temp.save(True)
			Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
		End If
		' Any action other than quit keeps the form open: state is restored, values refreshed,
		' everything redrawn and the idle timer restarted.
		If menus.action <> classmenu.menuaction.quit Then
			menus.restorefrom(backupmenu)
			menuupdate()
			screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
			menus.drawmenu(g)
			timerUpdateHeader.Enabled = True

            menus.kickIdleExit(timerIdleExit)
        End If
	End Sub
	'button functions
	'================
	Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
		' Each key press is recorded for stats and resets the idle timer before the menu
		' interprets it; menuactions runs only if the menu set an action.
		stats.recordkeypress(e, statskeyheld.notheld)

		menus.kickIdleExit(timerIdleExit)

		menus.Menu_KeyPress(sender, e)
		If menus.action <> classmenu.menuaction.none Then menuactions()
	End Sub
	''' <summary>
	''' Key down only colours the matching soft button; the click happens on key up, like a mouse
	''' press and release.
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
	Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
		' When buttonheld is set, one key up is swallowed and the flag cleared, so that release
		' triggers nothing.
		If Not buttonheld Then
            stats.recordkey(e.KeyCode, statskeyheld.notheld)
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
                    ' Left and right only act on items with flag bit 2 set.
                    If (menus.item(menus.curpos).flags And 2) <> 0 Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right
                    If (menus.item(menus.curpos).flags And 2) <> 0 Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If

	End Sub
	'draw transparents
	'=================
	Private Sub MenuSetupSystemTemp_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
		' The whole form is cleared before the frame and menu are drawn over it.
		e.Graphics.Clear(Me.BackColor)
		drawmenuframe(e.Graphics, True)

		menus.drawmenu(e.Graphics)
	End Sub
	Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
		' Stats gathered for this form are saved when it closes.
		stats.save()
	End Sub
	Private Sub menu_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
		g.Dispose()
	End Sub
	''' <summary>
	''' Soft button A quits, B and C move the cursor and redraw only the menu, and D selects the
	''' current item.
	''' </summary>
	Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		menus.action = classmenu.menuaction.quit
		menuactions()
	End Sub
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
	Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		menus.action = classmenu.menuaction.selected
		menuactions()
	End Sub
	'button text
	'===========
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)

        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    ''' <summary>
    ''' Releasing a soft button restores its colour and then runs its click action.
    ''' </summary>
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
	''' Redraws the header into the shared bitmap and reassigns it so the picture box shows it.
	''' </summary>
	Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
	End Sub
	Private Sub timerIdleExit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
		' On timeout the menu sets its idle action, which menuactions then handles like a key
		' press.
		menus.actionIdleExit()
		menuactions()
	End Sub
End Class
