' Drives the measurement screen's four soft keys and its once-a-second background work. Each key's
' MouseDown darkens it and starts timerKeydown. A MouseUp that arrives while that timer is still
' running counts as a short click. If the timer fires first, it counts as a long click. Short
' clicks cancel any reading or zero, then run the zero, read or record action or open the method
' editor or main menu behind a login, and hand control back through formLeaving and formReturning.
' The background tick rebuilds the header bitmap and starts or stops the TCP server as the
' Ethernet link changes, while the form's Paint handler redraws the whole display.
Partial Public Class frmMeasurementDisplay
	Inherits System.Windows.Forms.Form

#Region "Softkeys "
	Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As EventArgs)
		' Static, so the flag lasts across calls; a click that arrives before the first one
		' returns is dropped rather than queued.
		Static processing As Boolean = False		'flag to prevent re-entrance

		If processing = False Then
			processing = True
			' Protection levels below 4 give key A the zero action; from level 4 up it reads
			' instead, with showCFRData cleared first.
			If users.protectionlevel < 4 Then
				pressed_zero()
			Else
				showCFRData = False
				pressed_read()
			End If
			processing = False
		End If
	End Sub

	''' <summary>
	''' Reached only from timerKeydown_Tick, once a press on key A has outlasted the key-down timer.
	''' </summary>
	Private Sub picboxSoftA_LongClick(ByVal sender As Object, ByVal e As EventArgs)
		CancelReadingOrZero()
		formLeaving()

		'do switch off
		globalheadercolour = COLOUR_HEADER_DANGER
		' Only a return value of 4 from the danger-coloured popup confirms the switch-off; any
		' other answer restores the display.
		If msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(31, 1), lang.keyrefsmuli(New Integer() {1, 0, 18, 19}), 4, True, False, False, False, False, False, False) = 4 Then
			' The background tick is stopped first so it cannot redraw the header or touch the
			' network while the hardware is shut down.
			timerBackgroundTasksOneSecond.Enabled = False

			'close valve & turn off pump
			syslog.add(classsyslog.types.general, "Instrument switched OFF.")
			polsensor.switchpoloff()

			If (instrument.usepeltier) Then
				tec.switchpeltier(False, True)
			End If

			Declare_RFM340_DLL.Power_LED(2)                       ' Set power LED - TAR568

			' Setting DialogResult on a modal form closes it, which ends the measurement display
			' after switch-off.
			Me.DialogResult = Windows.Forms.DialogResult.OK
		Else
			formReturning(True)
		End If
	End Sub

	Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As EventArgs)
		Static processing As Boolean = False		'flag to prevent re-entrance
		If processing = False Then
			processing = True
			' Mirrors key A: below level 4 this key records, and from level 4 up it takes over the
			' zero action that key A gave up.
			If users.protectionlevel < 4 Then
				pressed_record()
			Else
				pressed_zero()
			End If
			processing = False
		End If
	End Sub

	Private Sub picboxSoftB_LongClick(ByVal sender As Object, ByVal e As EventArgs)
		'nothing for PF
	End Sub

	Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As EventArgs)
		Dim strstrings() As String = {"Mode", "Method"}
		' Label for the insufficient-rights message: a usemethods value of 0 picks "Mode" and 1
		' picks "Method".
		Dim access As String = strstrings(methods.usemethods)
		Dim done As Boolean

		' picboxSoftC_Tag is copied from softKeys(2) in the Paint handler, so the key acts only
		' once a non-empty label has been drawn for it.
		If picboxSoftC_Tag <> "" Then
			autodeselectspanmethod()
			CancelReadingOrZero()
			formLeaving()

			' With PINs disabled, user 2 is logged in without a prompt, so the logged-in branch
			' below is taken.
			If users.pinsdisabled Then
				users.loginuser(2, "")
			End If
			globalheadercolour = COLOUR_HEADER_WARNING
			If users.loggedin > 0 Then
				If (users.member(users.loggedin).rights And classusers.enumrights.CHANGEMETHOD) <> 0 Then
					If methods.usemethods Then
						methodSelection()
					Else
						' Without method lists, item 0 is edited through a copy in methodtoedit
						' and written back only if the editor changed it, found again by name.
						methods.copycontents(methods.items(0), methodtoedit)
						MenuSetupMethodItem.allowdelete = False
						MenuSetupMethodItem.allowadvanced = True
						MenuSetupMethodItem.titletype = 0
						MenuSetupMethodItem.headercolour = COLOUR_HEADER_WARNING
						MenuSetupMethodItem.ShowDialog()
						If methodtoedit.different(methods.items(methods.findindex(methodtoedit.name)), False, True) Then
							methods.edit(methodtoedit, methods.findindex(methodtoedit.name))
							syslog.add(classsyslog.types.parameters, "Mode altered. (" & methodtoedit.summary(False) & ")")
						End If
					End If
				Else
					logininsuffientrights(access)
				End If
			Else
				' A login is prompted only if at least one of users 2, 3 and 4 has a real PIN; if
				' all three hold the disabling PIN, the else branch runs as user 4 with no prompt.
				If ((users.member(2).pin <> users.disablingpin) And (users.member(3).pin <> users.disablingpin) And (users.member(4).pin <> users.disablingpin)) = True Then
					If methods.usemethods Then
						done = users.login(lang.names(169), COLOUR_HEADER_WARNING, "")
					Else
						done = users.login(lang.dialogs(156), COLOUR_HEADER_WARNING, "")
					End If
					' A cancelled or failed login leaves done False, so nothing is opened and the
					' code falls through to the logout check.
					If done And (users.loggedin > 0) Then
						If (users.member(users.loggedin).rights And classusers.enumrights.CHANGEMETHOD) <> 0 Then
							If methods.usemethods Then
								methodSelection()
							Else
								methods.copycontents(methods.items(0), methodtoedit)
								MenuSetupMethodItem.allowdelete = False
								MenuSetupMethodItem.allowadvanced = True
								MenuSetupMethodItem.titletype = 0
								MenuSetupMethodItem.headercolour = COLOUR_HEADER_WARNING
								MenuSetupMethodItem.ShowDialog()
								If methodtoedit.different(methods.items(methods.findindex(methodtoedit.name)), False, True) Then
									methods.edit(methodtoedit, methods.findindex(methodtoedit.name))
									syslog.add(classsyslog.types.parameters, "Mode altered. (" & methodtoedit.summary(False) & ")")
								End If
							End If
						Else
							logininsuffientrights(access)
						End If
					End If
				Else
					' Temporary login so the editor runs with user 4's context; it is undone by
					' the logout after the edit.
					users.loginuser(4, "")		'login user Test               - TAR568
					If methods.usemethods Then   ' TAR473
						methodSelection()
					Else
						methods.copycontents(methods.items(0), methodtoedit)
						MenuSetupMethodItem.allowdelete = False
						MenuSetupMethodItem.allowadvanced = True
						MenuSetupMethodItem.titletype = 0
						MenuSetupMethodItem.headercolour = COLOUR_HEADER_WARNING
						MenuSetupMethodItem.ShowDialog()
						If methodtoedit.different(methods.items(methods.findindex(methodtoedit.name)), False, True) Then
							methods.edit(methodtoedit, methods.findindex(methodtoedit.name))
							syslog.add(classsyslog.types.parameters, "Mode altered. (" & methodtoedit.summary(False) & ")")
						End If
					End If
					users.logoutuser() ' logout user Test                      - TAR568
				End If
			End If
			scales.initialisescale()		'do this always as might have changed
			' Logs out if CFR is off, the user is not set to stay logged in, an idle exit was
			' flagged, or PINs are disabled; otherwise the login carries over to the next key
			' press.
			If ((instrument.cfrenabled = 0) Or ((users.loggedin > 0) And (users.keeploggedin = 0)) Or ((menus.quittomeasurementdisplay And classmenu.enumquittomeasdisplay.idleexit) <> 0) Or (users.pinsdisabled)) Then
				users.logoutuser()
			End If
			formReturning(True)
		End If
	End Sub

	Private Sub picboxSoftC_LongClick(ByVal sender As Object, ByVal e As EventArgs)
		'nothing for PF
	End Sub

	Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As EventArgs)
		globalheadercolour = COLOUR_HEADER_DANGER
		CancelReadingOrZero()
		formLeaving()

		' Cleared before the menu opens, so the idleexit test afterwards sees only what this menu
		' visit set.
		menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.no
		If users.pinsdisabled Then
			users.loginuser(2, "")
		End If
		If users.loggedin > 0 Then
			' The user's rights are masked with 245, and any matching bit is enough to open the
			' main menu.
			If (users.member(users.loggedin).rights() And 245) <> 0 Then
				Menu_.ShowDialog()
			Else
				logininsuffientrights("Main Menu")
			End If

		Else
			Dim done As Boolean
			' Only user 2's PIN decides between prompting and the silent login below.
			If ((users.member(2).pin <> users.disablingpin)) Then
				done = users.login(lang.titles(1), COLOUR_HEADER_DANGER, "") 	'Main Menu does not need super user
				If done And (users.loggedin > 0) Then
					If (users.member(users.loggedin).rights() And 245) <> 0 Then
						Menu_.ShowDialog()
					Else
						logininsuffientrights("Main Menu")
					End If
				End If
			Else
				users.loginuser(2, "")
				Menu_.ShowDialog()

				users.logoutuser()
				' The title font and text are put back after the menu and logout.
				labTitle.Font = stdfont
				labTitle.Text = lang.dialogs(10)
			End If
		End If
		If ((instrument.cfrenabled = 0) Or ((users.loggedin > 0) And (users.keeploggedin = 0)) Or ((menus.quittomeasurementdisplay And classmenu.enumquittomeasdisplay.idleexit) <> 0) Or (users.pinsdisabled)) Then
			users.logoutuser()
		End If

		' The menu may have changed the header setting, so the header picture's visibility is
		' re-read on return.
		If (config.disp.header) Then
			picboxHeaderInfo.Visible = True
		Else
			picboxHeaderInfo.Visible = False
		End If
		formReturning(True)
		' Back colours are reset and all four keys repainted, because the menu may have changed
		' labels or colour scheme.
		setsoftkeybackcolour()
		picboxSoftA.Refresh()
		picboxSoftB.Refresh()
		picboxSoftC.Refresh()
		picboxSoftD.Refresh()
	End Sub

	Private Sub picboxSoftD_LongClick(ByVal sender As Object, ByVal e As EventArgs)
		'nothing for PF
	End Sub

	''' <summary>
	''' Unlike keys C and D, this handler does not check instrument.disabledkeypad.
	''' </summary>
	Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
		If config.disp.reading = 1 Then
			' In reading display mode 1 the pressed key blends its own colour with the pressed
			' grey; in the other modes it goes plain pressed grey.
			picboxSoftA.BackColor = coloursaverage(softKeyColours(0), COLOUR_PALETTE_FLINTGREY_DOWN)
		Else
			picboxSoftA.BackColor = COLOUR_PALETTE_FLINTGREY_DOWN
		End If
		picboxSoftA.Refresh()
		softKeyDown = "A"
		' Starts the long-press timer. softKeyDown tells timerKeydown_Tick which key to treat as
		' long-pressed.
		timerKeydown.Enabled = True
	End Sub

	Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
		' A still-running timer means the press was shorter than the timer interval, so this is a
		' short click. If the tick already fired, the long click has run and the short click is
		' skipped.
		If timerKeydown.Enabled = True Then
			timerKeydown.Enabled = False
			picboxSoftA_Click(sender, e)
		End If
		If (config.disp.reading = 1) Then
			picboxSoftA.BackColor = softKeyColours(0)
		Else
			picboxSoftA.BackColor = COLOUR_PALETTE_FLINTGREY
		End If
	End Sub

	Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
		' The label is stored on every paint; picboxSoftC_Click uses its copy to decide whether
		' the key is active.
		picboxSoftA_Tag = softKeys(0)
		' Mode 2 marks the key with a 15-pixel triangle in its top-left corner, and mode 3 with a
		' 6-pixel bar across its top.
		If (config.disp.reading = 2) Then
			Using keybrush As New SolidBrush(softKeyColours(0))
				e.Graphics.FillPolygon(keybrush, New Point() {New Point(0, 0), New Point(15, 0), New Point(0, 15)})
			End Using
		ElseIf (config.disp.reading = 3) Then
			Using keybrush As New SolidBrush(softKeyColours(0))
				e.Graphics.FillRectangle(keybrush, 0, 0, picboxSoftA.Width, 6)
			End Using
		End If
		drawbutton(softKeys(0), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
	End Sub

	Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
		If config.disp.reading = 1 Then
			picboxSoftB.BackColor = coloursaverage(softKeyColours(1), COLOUR_PALETTE_FLINTGREY_DOWN)
		Else
			picboxSoftB.BackColor = COLOUR_PALETTE_FLINTGREY_DOWN
		End If
		picboxSoftB.Refresh()
		softKeyDown = "B"
		timerKeydown.Enabled = True
	End Sub

	Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
		' With the keypad disabled, the release is ignored entirely: no click and no colour reset.
		If (instrument.disabledkeypad = 0) Then
			If timerKeydown.Enabled = True Then
				timerKeydown.Enabled = False
				picboxSoftB_Click(sender, e)
			End If
			If config.disp.reading = 1 Then
				picboxSoftB.BackColor = softKeyColours(1)
			Else
				picboxSoftB.BackColor = COLOUR_PALETTE_FLINTGREY
			End If
		End If
	End Sub

	Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
		picboxSoftB_Tag = softKeys(1)
		If (config.disp.reading = 2) Then
			Using keybrush As New SolidBrush(softKeyColours(1))
				e.Graphics.FillPolygon(keybrush, New Point() {New Point(0, 0), New Point(15, 0), New Point(0, 15)})
			End Using
		ElseIf (config.disp.reading = 3) Then
			Using keybrush As New SolidBrush(softKeyColours(1))
				e.Graphics.FillRectangle(keybrush, 0, 0, picboxSoftA.Width, 6)
			End Using
		End If
		drawbutton(softKeys(1), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
	End Sub

	Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
		If (instrument.disabledkeypad = 0) Then
			If config.disp.reading = 1 Then
				picboxSoftC.BackColor = coloursaverage(softKeyColours(2), COLOUR_PALETTE_FLINTGREY_DOWN)
			Else
				picboxSoftC.BackColor = COLOUR_PALETTE_FLINTGREY_DOWN
			End If
			picboxSoftC.Refresh()
			softKeyDown = "C"
			timerKeydown.Enabled = True
		End If
	End Sub

	Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
		If (instrument.disabledkeypad = 0) Then
			If timerKeydown.Enabled = True Then
				timerKeydown.Enabled = False
				' A disabled key C still gets its colour restored, but its click is not run.
				If picboxSoftC.Enabled Then
					picboxSoftC_Click(sender, e)
				End If
			End If
			If config.disp.reading = 1 Then
				picboxSoftC.BackColor = softKeyColours(2)
			Else
				picboxSoftC.BackColor = COLOUR_PALETTE_FLINTGREY
			End If
		End If
	End Sub

	Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
		picboxSoftC_Tag = softKeys(2)
		If (config.disp.reading = 2) Then
			Using keybrush As New SolidBrush(softKeyColours(2))
				e.Graphics.FillPolygon(keybrush, New Point() {New Point(0, 0), New Point(15, 0), New Point(0, 15)})
			End Using
		ElseIf (config.disp.reading = 3) Then
			Using keybrush As New SolidBrush(softKeyColours(2))
				e.Graphics.FillRectangle(keybrush, 0, 0, picboxSoftA.Width, 6)
			End Using
		End If
		drawbutton(softKeys(2), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
	End Sub

	Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
		If (instrument.disabledkeypad = 0) Then
			If config.disp.reading = 1 Then
				picboxSoftD.BackColor = coloursaverage(softKeyColours(3), COLOUR_PALETTE_FLINTGREY_DOWN)
			Else
				picboxSoftD.BackColor = COLOUR_PALETTE_FLINTGREY_DOWN
			End If
			picboxSoftD.Refresh()
			softKeyDown = "D"
			timerKeydown.Enabled = True
		End If
	End Sub

	Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
		If (instrument.disabledkeypad = 0) Then
			If timerKeydown.Enabled = True Then
				timerKeydown.Enabled = False
				picboxSoftD_Click(sender, e)
			End If
			If config.disp.reading = 1 Then
				picboxSoftD.BackColor = softKeyColours(3)
			Else
				picboxSoftD.BackColor = COLOUR_PALETTE_FLINTGREY
			End If
		End If
	End Sub

	Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
		picboxSoftD_Tag = softKeys(3)
		If (config.disp.reading = 2) Then
			Using keybrush As New SolidBrush(softKeyColours(3))
				e.Graphics.FillPolygon(keybrush, New Point() {New Point(0, 0), New Point(15, 0), New Point(0, 15)})
			End Using
		ElseIf (config.disp.reading = 3) Then
			Using keybrush As New SolidBrush(softKeyColours(3))
				e.Graphics.FillRectangle(keybrush, 0, 0, picboxSoftA.Width, 6)
			End Using
		End If
		drawbutton(softKeys(3), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
	End Sub

#End Region

#Region "timer stuff"

	Private Sub timerKeydown_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerKeydown.Tick
		' Stopped first so the tick runs once per press; MouseUp then sees the timer disabled and
		' does not add a short click.
		timerKeydown.Enabled = False
		If softKeyDown = "A" Then
			If (config.disp.reading = 1) Then
				picboxSoftA.BackColor = softKeyColours(0)
			Else
				picboxSoftA.BackColor = COLOUR_PALETTE_FLINTGREY
			End If
			picboxSoftA_LongClick(sender, e)
		ElseIf softKeyDown = "B" Then
			If (config.disp.reading = 1) Then
				picboxSoftB.BackColor = softKeyColours(1)
			Else
				picboxSoftB.BackColor = COLOUR_PALETTE_FLINTGREY
			End If
			picboxSoftB_LongClick(sender, e)
		ElseIf softKeyDown = "C" Then
			If (config.disp.reading = 1) Then
				picboxSoftC.BackColor = softKeyColours(2)
			Else
				picboxSoftC.BackColor = COLOUR_PALETTE_FLINTGREY
			End If
			picboxSoftC_LongClick(sender, e)
		ElseIf softKeyDown = "D" Then
			If (config.disp.reading = 1) Then
				picboxSoftD.BackColor = softKeyColours(3)
			Else
				picboxSoftD.BackColor = COLOUR_PALETTE_FLINTGREY
			End If
			picboxSoftD_LongClick(sender, e)
		ElseIf softKeyDown = "LEFT" Then
			If users.loggedin > 0 Then
				users.drawlogged(gform, classusers.drawlogged_result.loggedout)
				ondisplay = 0
				Refresh()
				users.logoutuser()
			End If
		End If
	End Sub

	'1 second
	'implement background tasks - TAR568
	Friend Sub timerBackgroundTasksOneSecond_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerBackgroundTasksOneSecond.Tick
		' Countdown shared across ticks that spaces out the Ethernet checks.
		Static CountPerTen As Byte = 0
		Dim watch As New Stopwatch
		' Longest tick duration seen so far, measured by the stopwatch around the whole handler.
		Static watchlongest As Long = 0

		watch.Start()

		' update header info  - every second - TAR568
		headerinfoupdated = True
		headerinfowidth = 0
		headerinfographic.Clear(COLOUR_HEADER_BACKGROUND)
		If headershowusericon = True Then
			If instrument.cfrenabled Then
				' headerinfowidth goes up by 4 before each item is drawn: the user icon only when
				' CFR is on, Peltier data only when fitted and a temperature mode is set, and the
				' time always.
				headerinfowidth += 4
				drawHeaderUserLoggedIn(headerinfographic, True)
			End If
		End If

		If (instrument.usepeltier <> 0) And (config.temp.mode <> 0) Then
			headerinfowidth += 4
			drawHeaderPeltierData(headerinfographic)
		End If

		headerinfowidth += 4
		' The clock is drawn in the warning colour when the last span calibration day is overdue,
		' and in the success colour otherwise.
		If config.calib.overdue(calib.current.lastspanday) Then
			drawHeaderTime(headerinfographic, COLOUR_HEADER_WARNING)
		Else
			drawHeaderTime(headerinfographic, COLOUR_HEADER_SUCCESS)
		End If

		' if any probes enabled
		If tec.TECtemperr <> 0 Then
			DrawPopupMessage(gform, "Temp. probe error: " & tec.TECtemperr.ToString & ".", stdfont, "")
			tec.collecttempdata(1)               ' update diagnostics as PopupMessage() clears the display - TAR713
			' If the re-collect cleared the error, a full refresh removes the popup now rather
			' than waiting for the reading to end.
			If tec.TECtemperr = 0 Then
				Refresh()							'clear plot if now OK (otherwise it is done at end of reading in any case) - TAR565
			End If

		End If

		headerinfoupdated = False
		redrawheader()

		' Ethernet LAN
		If config.service.networkcomms Then
			' Example: on the first tick the counter is 0, so the link is checked and the counter
			' set to 11 and then decremented to 10. It reaches 0 again ten ticks later, so the
			' check runs every eleventh tick.
			If CountPerTen = 0 Then
				If EthernetConnected() Then
					' The server is started only when the link is up and none exists, and stopped
					' only when the link is down and one exists, so repeated checks do not restart
					' it.
					If tcpserver Is Nothing Then TCPServerStart() ' start server if possible
				Else
					If Not tcpserver Is Nothing Then TCPServerStop() ' stop server
				End If
				CountPerTen = 11
			End If
			CountPerTen -= 1
		End If

		watch.Stop()

		If watch.ElapsedMilliseconds > watchlongest Then
			watchlongest = watch.ElapsedMilliseconds
		End If
	End Sub

	Private Sub redrawheader()
		' update header bitmap
		drawHeader(headerbitmap, lang.titles(13), False, False)
		picboxHeaderInfo.Image = CType(headerbitmap, System.Drawing.Image)
	End Sub

#End Region

#Region "misc handlers"

	Private Sub frmMeasurementDisplay_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
		Dim textSize As SizeF
		textSize = e.Graphics.MeasureString("Ty", stdfont)
		' Centres the title in the header using the height of "Ty", which spans an ascender and a
		' descender. Example: a header height of 40 and a text height of 20 give Top = (40 - 20) /
		' 2 + 1 = 11.
		labTitle.Top = (headerheight - textSize.Height) / 2 + 1
		labTitle.Font = stdfont
		labTitle.Text = lang.dialogs(10)
		e.Graphics.DrawRectangle(stdpeninv, 0, 0, screenwidth, headerheight)
		e.Graphics.DrawRectangle(stdpeninv, 0, screenheight - footerheight, screenwidth, footerheight)
		drawmenuframe(e.Graphics, config.disp.header)
		' ondisplay is reset so drawMeasDisp redraws the full measurement area rather than only
		' changed parts.
		ondisplay = 0
		drawMeasDisp(e.Graphics, True)
		UpdateSoftkeys()
		picboxSoftD.Refresh()		'force back thing to update
	End Sub

#End Region

End Class
