' Shows a five-item help menu and copies user-guide PDFs and PC software from SD memory folders to
' a USB disk. Load fills the shared `menus` object through setuptext and draws the header. Keys
' and the four soft buttons set `menus.action`. menuactions then acts on it: it backs up the menu,
' runs the chosen sub-dialog or copy routine, and restores and redraws the menu unless the action
' is quit. Two timers run beside the input: one redraws the header bitmap, and the idle-exit timer
' feeds a forced action into the same menuactions path.
Imports System.Text
Imports System.IO

Public Class MenuHelp
	''' <summary>
	''' Header image buffer, reused on every header-timer tick rather than reallocated.
	''' </summary>
	Dim headerbitmap As New Bitmap(480, headerheight)

	''' <summary>
	''' Records key presses while the form is open; the records are saved in menu_Closed.
	''' </summary>
	Dim stats As New stats.classStatsForm(ToString())

	''' <summary>
	''' Surface used to redraw the menu outside Paint events (soft-button clicks, after actions); it
	''' must be recreated whenever the window handle changes.
	''' </summary>
	Dim g As Graphics = CreateGraphics()

	''' <summary>
	''' Idle-exit timer: every key or button press kicks it, and its tick is handled like a menu
	''' action.
	''' </summary>
	Private WithEvents timerIdleExit As New Timer()
	''' <summary>
	''' When True, the next KeyUp does nothing except reset this flag to False.
	''' </summary>
	Public buttonheld As Boolean

	Private Sub MenuHelp_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		g.Dispose()
		g = CreateGraphics()   'a shown-again form has a new window
		' Positions the four soft buttons, the title and the header box before anything is drawn
		' into them.
		layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

		BackColor = backgroundcolour

		picProgress.Visible = False

		' Passing True clears the shared menu first, so items left over from another form do not
		' remain.
		setuptext(True)

		screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)

		timerUpdateHeader.Enabled = True

		menus.setupIdleExit(timerIdleExit, 0)
	End Sub

	Public Sub menuupdate()
	End Sub

	''' <summary>
	''' Central dispatcher for every menu action. Both timers are stopped first so neither fires
	''' while a modal dialog or file copy is running. The shared menu is saved and restored around
	''' the work because nested lists and dialogs reuse the same `menus` object.
	''' </summary>
	Public Sub menuactions()
		Dim menutempbackup As New classmenu

		timerUpdateHeader.Enabled = False

		timerIdleExit.Enabled = False

		menus.backupto(menutempbackup)

		' Items with bit value 4 set in their flags are never dispatched, even when selected.
		If (menus.item(menus.curpos).flags And 4) = 0 Then
			If (menus.action And classmenu.menuaction.selected) Then
				' Matches on the localized item text, so each lang.names entry used here must
				' differ; if two were equal, the first Case would always win.
				Select Case menus.item(menus.curpos).name
					Case lang.names(12)
						Dim canlogin As Boolean = False

						' Continues only when the dialog returns 4; a user who already holds the
						' SETUP right skips the login prompt.
						If msgpopup.showdialog(lang.names(12), lang.dialogs(134), lang.keyrefsmuli(New Integer() {1, 0, 18, 19}), 4, False, False, False, False, False, False, False) = 4 Then
							If (users.member(users.loggedin).rights And classusers.enumrights.SETUP) <> 0 Then
								canlogin = True
							Else
								If login(classusers.enumrights.SETUP, lang.names(12)) = True Then
									canlogin = True
								End If
							End If

							If canlogin Then
								' The language wizard runs first, then the setup wizard is
								' restarted and shown, so it starts from its first step.
								frmSetupWizardLang.ShowDialog()
								frmSetupWizard.restart()
								frmSetupWizard.ShowDialog()
							End If
						End If

					Case lang.names(4)
						MenuHelpInfo.ShowDialog()

					Case lang.names(286)
						MenuHelpContact.ShowDialog()

					Case lang.names(287)
						UserGuideMenu()

					Case lang.names(312)
						PCSoftwareMenu()

					Case Else
				End Select

				menuupdate()


				' Clearing the action stops the same selection from being replayed by the checks
				' below.
				menus.action = classmenu.menuaction.none
			ElseIf (menus.action And classmenu.menuaction.keycansel) Then
			End If
		End If

		' Setting DialogResult on a form shown with ShowDialog closes it, returning Cancel to the
		' caller.
		If (menus.action And classmenu.menuaction.quit) <> 0 Or menus.quittomeasurementdisplay Then
			menus.action = classmenu.menuaction.quit

			DialogResult = Windows.Forms.DialogResult.Cancel
		End If

		' For any other action, the menu saved above is restored and the whole screen is redrawn,
		' and both timers are restarted.
		If menus.action <> classmenu.menuaction.quit Then
			menus.restorefrom(menutempbackup)

			setuptext()
			menuupdate()

			screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)

			menus.drawmenu(g)

			timerUpdateHeader.Enabled = True

			menus.kickIdleExit(timerIdleExit)
		End If
	End Sub


	''' <summary>
	''' Fills exactly five items; count must stay equal to the number of items set up here, or
	''' drawing and navigation will not match.
	''' </summary>
	Public Sub setuptext(Optional init As Boolean = False)
		If init Then
			menus.clear(True)
		End If

		menus.title = lang.names(5)


		menus.item(0).setup(lang.names(12), 0, "")
		menus.item(1).setup(lang.names(4), 0, "")
		menus.item(2).setup(lang.names(286), 0, "")
		menus.item(3).setup(lang.names(287), 0, "")
		menus.item(4).setup(lang.names(312), 0, "")

		menus.count = 5

		labTitle.Font = stdfont
		labTitle.Text = menus.title

		menuupdate()
	End Sub

	''' <summary>
	''' Lets `menus` interpret the character; any nonzero action it leaves behind is then processed
	''' by menuactions.
	''' </summary>
	Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
		stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)

		menus.kickIdleExit(timerIdleExit)

		menus.Menu_KeyPress(sender, e)

		If menus.action Then
			menuactions()
		End If
	End Sub

	''' <summary>
	''' KeyDown only shows a soft button as pressed; the action itself runs on KeyUp, so auto-repeat
	''' while a key is held does not repeat it.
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
	''' Keys map onto the same MouseUp handlers as the soft buttons. Left and Right act only on
	''' items whose flags have bit value 2 set.
	''' </summary>
	Private Sub menu_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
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
			buttonheld = False
		End If
	End Sub

	''' <summary>
	''' Full repaint: clears to the background colour, then draws the frame and the menu.
	''' </summary>
	Private Sub MenuHelp_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
		e.Graphics.Clear(BackColor)

		drawmenuframe(e.Graphics, True)

		menus.drawmenu(e.Graphics)
	End Sub

	Private Sub menu_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Closed
		stats.save()
	End Sub

	''' <summary>
	''' Soft button A always quits this menu.
	''' </summary>
	Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		menus.action = classmenu.menuaction.quit

		menuactions()
	End Sub

	''' <summary>
	''' Moves the cursor and redraws only the menu through `g`, without a full repaint.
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
	''' Soft button D selects the current item.
	''' </summary>
	Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		menus.action = classmenu.menuaction.selected

		menuactions()
	End Sub

	''' <summary>
	''' Press only changes the colour; the action runs on release. The key handlers pass Nothing for
	''' e, which the click handlers do not use.
	''' </summary>
	Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
		menus.kickIdleExit(timerIdleExit)

		picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
	End Sub
	Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
		picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
		picboxSoftA_Click(sender, e)
	End Sub

	''' <summary>
	''' Each button's label comes from lang.keyrefs, so the labels follow the loaded language.
	''' </summary>
	Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
		drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
	End Sub

	Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
		menus.kickIdleExit(timerIdleExit)

		picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
	End Sub
	Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
		picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
		picboxSoftB_Click(sender, e)
	End Sub

	Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
		drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
	End Sub

	Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
		menus.kickIdleExit(timerIdleExit)

		picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
	End Sub
	Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
		picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
		picboxSoftC_Click(sender, e)
	End Sub
	Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
		drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
	End Sub

	Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
		menus.kickIdleExit(timerIdleExit)

		picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
	End Sub
	Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
		picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
		picboxSoftD_Click(sender, e)
	End Sub
	Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
		drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
	End Sub

	''' <summary>
	''' Reassigning Image makes the picture box show the freshly drawn bitmap.
	''' </summary>
	Private Sub timerUpdateHeader_Tick(sender As Object, e As EventArgs) Handles timerUpdateHeader.Tick
		drawHeader(headerbitmap, labTitle.Text, False, False)

		picboxHeaderInfo.Image = headerbitmap
	End Sub

	''' <summary>
	''' Lets `menus` set its idle-exit action, then handles it exactly as if the user had pressed a
	''' key.
	''' </summary>
	Private Sub timerIdleExit_Tick(sender As Object, e As EventArgs) Handles timerIdleExit.Tick
		menus.actionIdleExit()
		menuactions()
	End Sub

	''' <summary>
	''' Loops over a choice of user-guide folders, copying the selected folder's PDF to USB, until
	''' the user cancels or a copy returns False.
	''' </summary>
	Public Function UserGuideMenu() As Boolean
		Dim foundfiles As IO.FileInfo()
		Dim directoryinfo As DirectoryInfo
		Dim sourcefolder, filename As String
		Dim folderlist As IO.DirectoryInfo() = Nothing

		sourcefolder = ""
		filename = ""

		Dim doitagain As Boolean = True
		Dim nomore As Boolean
		Dim alistitem As Boolean = False
		Dim usbdiskpresent As Boolean
		Dim result As Boolean = False
		Dim multiplefolders As Boolean

		Dim sourcefilename As String = ""
		Dim sourcefolderlist As Integer = 0

		Const STATE_INITIAL As Integer = 0
		Const STATE_LIST As Integer = 1
		Const STATE_DONE As Integer = 2
		Dim statecurrent As Integer = STATE_INITIAL

		Dim noguides As Boolean = False

		Do
			statecurrent = STATE_INITIAL

			multiplefolders = False

			nomore = False

			If IO.Directory.Exists("\SDMemory\ADP400\User Guides") Then
				directoryinfo = New DirectoryInfo("\SDMemory\ADP400\User Guides")

				' Folder prefix is the first five characters of the model plus "0"; for model
				' "ABCDE12" the pattern is "ABCDE0*". The model must have at least five
				' characters, or Substring throws. If no folder matches, every folder is offered.
				Dim guidefolder As String = instrument.model.Substring(0, 5) & "0"
				folderlist = directoryinfo.GetDirectories(guidefolder & "*")

				If folderlist.Length = 0 Then
					folderlist = directoryinfo.GetDirectories("*")
				End If
			Else
				doitagain = False
			End If

			sourcefilename = ""

			If doitagain Then
				' With one folder it is taken directly, with several the user picks from a list,
				' and with none the "no guides" message is shown.
				Select Case folderlist.Length
					Case 1
						filename = folderlist(0).Name
						sourcefolder = folderlist(0).FullName

						' The single-folder case sets this flag so the loop ends after one copy,
						' since there is no list to go back to.
						multiplefolders = True
					Case Is > 1
						Dim filelist(folderlist.Length - 1) As String
						Dim i As Integer

						For i = 0 To folderlist.Length - 1
							filelist(i) = folderlist(i).Name
						Next

						alist.autolistfromarray(sourcefolderlist, lang.dialogs(418), filelist, False)

						Select Case alist.action
							Case classalist.actionresult.selected
								filename = folderlist(sourcefolderlist).Name
								sourcefolder = folderlist(sourcefolderlist).FullName
							Case Else
								doitagain = False
						End Select
					Case Else
						noguides = True

						doitagain = False
				End Select
			Else
				noguides = True

				doitagain = False
			End If


			If noguides Then
				msgpopup.showdialog(lang.dialogs(9), lang.dialogs(419), ",,," & lang.keyrefs(16), 2, False, False, False, False, False, False, False)
			End If

			If doitagain Then
				usbdiskpresent = True

				directoryinfo = New DirectoryInfo(sourcefolder)

				foundfiles = directoryinfo.GetFiles("*.pdf")

				' A file name is set only when the folder holds exactly one PDF.
				Select Case foundfiles.Length
					Case 1
						sourcefilename = foundfiles(0).FullName
					Case Else
				End Select

				' A True result means the copy went through, which brings the folder list back for
				' another pick.
				doitagain = copyPDFToUSB(sourcefilename)

				If multiplefolders Then
					doitagain = False
				End If
			End If

			If doitagain = False Then
				nomore = True
			End If
		Loop Until nomore


		Return doitagain
	End Function

	''' <summary>
	''' Retries until a USB disk is found and the copy completes, or until the user declines a
	''' retry. Returns True only when the copy ran without an exception.
	''' </summary>
	Private Function copyPDFToUSB(filename As String) As Boolean
		Dim usbdiskpath As String = ""
		Dim answer As Integer
		Dim doitagain As Boolean
		Dim selectusbdisk As String = lang.dialogsnext(227, 1)
		Dim nextstate As Integer

		Const STATE_INITIAL As Integer = 0
		Const STATE_COMPLETE As Integer = 1

		nextstate = STATE_INITIAL

		Do
			doitagain = False

			' singleusbdiskname fills usbdiskpath by reference when it returns True.
			If usbdisk.singleusbdiskname(usbdiskpath) Then
				Try
					usbdiskpath += "\" & Path.GetFileName(filename)

					If IO.File.Exists(usbdiskpath) Then
						' Asks before overwriting an existing file; only a result of 4 goes ahead
						' with the copy.
						answer = msgpopup.showdialog(lang.dialogs(420), lang.dialogsnext(304, 1), lang.keyrefsmuli(New Integer() {1, 0, 16, 17}), 4, False, False, False, False, False, False, False)

						If answer = 4 Then
							doitagain = True
						Else
							doitagain = False
						End If
					Else
						doitagain = True
					End If

					If doitagain Then
						picProgress.Visible = True

						' Refresh paints the progress box before File.Copy blocks the UI thread.
						Me.Refresh()

						' Drawn as 1 of 1 because the copy is a single blocking call with no
						' progress reports.
						drawprogress(picProgress, 1, 1)

						IO.File.Copy(filename, usbdiskpath, True)

						msgpopup.showdialog(lang.dialogs(420), lang.dialogs(422), lang.keyrefsmuli(New Integer() {1, 0, 0, 16}), 2, False, False, False, False, False, False, False)
					End If

					' Finishes whether the file was copied or the overwrite was declined.
					nextstate = STATE_COMPLETE
				Catch ex As Exception
					doitagain = False

					' Any exception sets the result to False; a dialog result of 4 retries,
					' anything else ends the loop.
					If msgpopup.showdialog(lang.dialogs(420), selectusbdisk, lang.keyrefsmuli(New Integer() {1, 0, 24, 17}), 3, False, False, False, False, False, False, False) <> 4 Then
						nextstate = STATE_COMPLETE
					End If
				End Try
			Else
				If msgpopup.showdialog(lang.dialogs(420), lang.dialogsnext(218, 1), lang.keyrefsmuli(New Integer() {1, 0, 24, 17}), 3, False, False, False, False, False, False, False) <> 4 Then
					nextstate = STATE_COMPLETE
				End If
			End If
		Loop Until nextstate <> STATE_INITIAL

		picProgress.Visible = False

		Return doitagain
	End Function

	''' <summary>
	''' Offers the folders under User Software. It reads each chosen folder's filedetails.dat into
	''' MenuHelpPCSoftware, shows that form, and on Yes copies the folder's other file to USB.
	''' </summary>
	Public Function PCSoftwareMenu() As Boolean
		Dim directoryinfo As DirectoryInfo
		Dim sourcefolder, filename As String
		Dim folderlist As DirectoryInfo() = Nothing

		sourcefolder = ""
		filename = ""

		Dim doitagain As Boolean = True
		Dim nomore As Boolean
		Dim alistitem As Boolean = False
		Dim result As Boolean = False
		Dim singlefolder As Boolean

		Dim sourcefilename As String = ""
		Dim sourcefolderlist As Integer = 0

		Const STATE_INITIAL As Integer = 0
		Const STATE_LIST As Integer = 1
		Const STATE_DONE As Integer = 2
		Dim statecurrent As Integer = STATE_INITIAL

		Do
			statecurrent = STATE_INITIAL

			singlefolder = False

			nomore = False

			If IO.Directory.Exists("\SDMemory\ADP400\User Software") Then
				directoryinfo = New DirectoryInfo("\SDMemory\ADP400\User Software")

				folderlist = directoryinfo.GetDirectories
			Else
				doitagain = False
			End If

			sourcefilename = ""

			If doitagain Then
				' Zero folders matches no Case; doitagain stays True, and the missing
				' filedetails.dat check below then ends the loop.
				Select Case folderlist.Length
					Case 1
						filename = folderlist(0).Name
						sourcefolder = folderlist(0).FullName

						singlefolder = True
					Case Is > 1
						Dim filelist(folderlist.Length - 1) As String
						Dim i As Integer

						For i = 0 To folderlist.Length - 1
							filelist(i) = folderlist(i).Name
						Next

						alist.autolistfromarray(sourcefolderlist, lang.names(312), filelist, False)

						If alist.action = classalist.actionresult.selected Then
							filename = folderlist(sourcefolderlist).Name
							sourcefolder = folderlist(sourcefolderlist).FullName
						Else
							doitagain = False
						End If
				End Select
			Else
				msgpopup.showdialog(lang.dialogs(9), "No PC software installed.", lang.keyrefsmuli(New Integer() {0, 0, 0, 16}), 2, False, False, False, False, False, False, False)

				doitagain = False
			End If

			If doitagain Then
				Dim filename1 As String = sourcefolder & "\filedetails.dat"
				Dim line As String
				Dim words As String()
				Dim reader As IO.StreamReader

				If IO.File.Exists(filename1) Then
					' Defaults of "-" are shown for any key the file leaves out.
					MenuHelpPCSoftware.title = "-"
					MenuHelpPCSoftware.code = "-"
					MenuHelpPCSoftware.issuedate = "-"
					MenuHelpPCSoftware.description = "-"

					' Encoding.Unicode reads the file as UTF-16 little-endian.
					reader = New IO.StreamReader(filename1, System.Text.Encoding.Unicode)

					Try

					Do
						line = reader.ReadLine

						If line Is Nothing Then
							Exit Do
						End If

						' Each line is "key<Tab>value"; a line with more than two fields stops
						' parsing, and a line with fewer than two is skipped.
						words = line.Split(New Char() {ControlChars.Tab})

						If words.Length > 2 Then
							Exit Do
						End If

						If words.Length < 2 Then
							Continue Do
						End If

						' Keys are matched case-insensitively. "version" appends to the current
						' code, so it must come after the "code" line: code "X" then version "2"
						' gives "X Version 2".
						Select Case words(0).ToLower
							Case "title"
								MenuHelpPCSoftware.title = words(1)
							Case "code"
								MenuHelpPCSoftware.code = words(1)
							Case "issue date"
								MenuHelpPCSoftware.issuedate = words(1)
							Case "version"
								MenuHelpPCSoftware.code = MenuHelpPCSoftware.code & " Version " & words(1)
							Case Else
								' A key such as "description german" applies only when its second
								' word equals lang.loaded, ignoring case. A plain "description"
								' always applies, and the last matching line in the file wins.
								If words(0).ToLower.Contains("description") Then
									If words(0).ToLower = "description" Then
										MenuHelpPCSoftware.description = words(1)
									Else
										Dim line1 As String() = words(0).Split(" "c)

										If line1.Length > 1 Then
											If lang.loaded.ToLower = line1(1).ToLower Then
												MenuHelpPCSoftware.description = words(1)
											End If
										End If
									End If
								End If
						End Select
					Loop Until reader.EndOfStream Or line = Nothing

					Finally
					' Closes the reader even if a line throws while being parsed.
					reader.Close()
					End Try
				Else
					doitagain = False
				End If

				If doitagain Then
					If MenuHelpPCSoftware.ShowDialog = Windows.Forms.DialogResult.Yes Then
						Dim usbdiskpath As String = ""

						Try
							If usbdisk.singleusbdiskname(usbdiskpath) Then
								Dim filelist As New IO.DirectoryInfo(sourcefolder)
								Dim filelist1 As IO.FileInfo() = filelist.GetFiles("*.*")
								Dim selectedfile As IO.FileInfo

								' The folder must hold exactly two files. The one copied is
								' whichever is not filedetails.dat, judged by the first entry's
								' name; any other count copies nothing and shows no message.
								If filelist1.Length = 2 Then
									If filelist1(0).Name.ToLower = "filedetails.dat" Then
										selectedfile = filelist1(1)
									Else
										selectedfile = filelist1(0)
									End If

									picProgress.Visible = True

									Me.Refresh()

									drawprogress(picProgress, 1, 1)

									IO.File.Copy(selectedfile.FullName, usbdiskpath & "\" & selectedfile.Name, True)

									picProgress.Visible = False

									msgpopup.showdialog(lang.names(312), lang.dialogs(422) & vbCrLf & vbCrLf & selectedfile.Name, lang.keyrefs(1) & ",,,", 2, False, False, False, False, False, False, False)
								End If
							Else
								msgpopup.showdialog(lang.names(312), lang.dialogsnext(218, 1), lang.keyrefs(1) & ",,,", 2, False, False, False, False, False, False, False)
							End If
						Catch ex As Exception
							msgpopup.showdialog(lang.names(312), lang.dialogsnext(227, 1), lang.keyrefs(1) & ",,,", 2, False, False, False, False, False, False, False)
						End Try
					End If

					' With a single folder there is no list to go back to, so the loop ends after
					' this pass.
					If singlefolder Then
						nomore = True
					End If
				End If
			End If

			' A pending quit to the measurement display also ends the loop.
			If doitagain = False Or menus.quittomeasurementdisplay <> classmenu.enumquittomeasdisplay.no Then
				nomore = True
			End If
		Loop Until nomore

		picProgress.Visible = False

		Return doitagain
	End Function

	''' <summary>
	''' Draws directly onto the control rather than into its Image, so any repaint of the box erases
	''' it. The wait image sits at the left, and text is written from x = 70.
	''' </summary>
	Private Sub drawprogress(ByRef picprogress As PictureBox, ByVal current As Long, ByVal total As Long)
		Dim graphicsbuffer As Graphics = picprogress.CreateGraphics()
		Dim stringbuilder As New System.Text.StringBuilder

		graphicsbuffer.DrawImage(PictureBoxWait.Image, -4, 0)

		graphicsbuffer.FillRectangle(stdinvbrush, 69, 0, picprogress.Width - 69, picprogress.Height)

		graphicsbuffer.DrawRectangle(stdpen, 0, 0, picprogress.Width - 1, picprogress.Height - 1)

		Dim fontused As System.Drawing.Font = stdsmallfont

		' The small font is used only when the standard font is the western face; otherwise the
		' standard font is kept for both lines.
		If stdfont.Name <> stdwestfontface Then
			fontused = stdfont
		End If

		Dim textbrush As New SolidBrush(Color.Black)
		graphicsbuffer.DrawString(lang.names(120), stdfont, textbrush, 70, 10)
		' `current` and `total` are formatted into the localized pattern; copy callers pass 1 and
		' 1.
		graphicsbuffer.DrawString(stringbuilder.AppendFormat(lang.dialogs(477), current, total).ToString, fontused, textbrush, 70, 40)

		textbrush.Dispose()
		graphicsbuffer.Dispose()
	End Sub
End Class
