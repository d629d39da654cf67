' Provides the user-settings setup screen: a four-item menu for protection level, user types and
' printing the user and user-type lists. Keys and the four soft buttons are routed into the shared
' GLOBALS.menus state, and menuactions then acts on the action they leave there. setuptext
' rebuilds the items and menuupdate marks unavailable ones, so each pass through menuactions ends
' with a rebuild and a redraw unless the screen is quitting. User types are edited in a loop over
' a shared pick list. Both print routines write either a PDF whose MD5 is logged or plain lines to
' a printer connection.
Imports System.Drawing
Imports System.Drawing.Bitmap
Imports System.Convert
Imports System.Xml.Serialization
Imports System.IO
Imports System.Text

Public Class MenuSetupUsersSettings
    ''' <summary>
    ''' Header image drawn off-screen by the header timer and at each screen change; it is 480 wide
    ''' and GLOBALS.HEADERHEIGHT tall.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, GLOBALS.HEADERHEIGHT)
    Dim stats As New stats.classStatsForm(Me.ToString)
    ''' <summary>
    ''' Form-level Graphics used for immediate menu redraws outside Paint; Load replaces it, so it
    ''' must not be used before Load runs.
    ''' </summary>
    Dim g As Graphics = Me.CreateGraphics()

    Dim WithEvents timerIdleExit As New System.Windows.Forms.Timer

    Sub MenuSetupUsersSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The Graphics from the field initialiser belongs to the earlier window, so it is released
        ' before a new one is taken.
        g.Dispose()
        g = Me.CreateGraphics()   'a shown-again form has a new window
        GLOBALS.layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = GLOBALS.backgroundcolour
        ' Split only fixes the array at five slots; each slot is then overwritten with localised
        ' text, and the slot order must match the protection-level values, because those values
        ' index this array in setuptext and in the syslog message.
        protectionlevels = "basic,low,medium,high,cfr".Split(","c)
        protectionlevels(0) = lang.values(182)
        protectionlevels(1) = lang.values(23)
        protectionlevels(2) = lang.values(24)
        protectionlevels(3) = lang.values(25)
        protectionlevels(4) = lang.values(183)
        ' Passing True clears the menu before the items are set up; later rebuilds pass False.
        setuptext(True)
        colourandconnect.screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True

        ' Arms the idle-exit timer; its Tick feeds an idle action into menuactions.
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    ''' <summary>
    ''' Display names for the protection levels, indexed by GLOBALS.users.protectionlevel; filled in
    ''' Load.
    ''' </summary>
    Dim protectionlevels() As String

    ''' <summary>
    ''' Sets bit value 4 on items that menuactions must ignore, since it acts only when that bit is
    ''' clear. At the basic level, items 1 to 3 get exactly 4, replacing their other bits. At any
    ''' other level, only the two print items get bit 4 ORed in, and only when the recording
    ''' settings would make printuser and printusertypes exit at once. For example, with printer 0
    ''' at level low, items 2 and 3 stay visible but do nothing when chosen.
    ''' </summary>
    Public Sub menuupdate()
        If GLOBALS.users.protectionlevel = classusers.protectionlevels.basic Then
            GLOBALS.menus.item(1).flags = 4
            GLOBALS.menus.item(2).flags = 4
            GLOBALS.menus.item(3).flags = 4
        Else
            If ((GLOBALS.config.record.mode = 0) Or (GLOBALS.config.record.mode = 2) Or (GLOBALS.config.record.printer = 0)) Then
                GLOBALS.menus.item(2).flags = (GLOBALS.menus.item(2).flags Or 4)
                GLOBALS.menus.item(3).flags = (GLOBALS.menus.item(3).flags Or 4)
            End If
        End If
    End Sub

    Public Sub menuactions()
        Dim tmpprotectionlevel As classusers.protectionlevels
        Dim reset As Boolean
        ' Both timers stay off while the action runs, so neither header redraws nor an idle exit
        ' fire while a nested dialog opened from here pumps messages. They are switched back on at
        ' the end unless the screen is quitting.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        ' Bit 4, set by menuupdate, turns the current item into a no-op; the quit check further
        ' down still runs.
        If ((GLOBALS.menus.item(GLOBALS.menus.curpos).flags And 4) = 0) Then
            If ((GLOBALS.menus.action And classmenu.menuaction.selected) <> 0) Then
                ' The cases match on the item's visible text, so every label must be built exactly
                ' as in setuptext or its case never fires.
                Select Case GLOBALS.menus.item(GLOBALS.menus.curpos).name
                    Case GLOBALS.lang.names(421) 'User types
                        listUsersTypes()

                    Case GLOBALS.lang.names(150) 'Protection level
                        ' The old level is kept so it can be restored if the change is not
                        ' confirmed, and so a change can be detected after the pick list returns.
                        tmpprotectionlevel = GLOBALS.users.protectionlevel
                        GLOBALS.alist.autolistfromarray(GLOBALS.users.protectionlevel, GLOBALS.menus.item(GLOBALS.menus.curpos).name, protectionlevels, False, False)
                        If (GLOBALS.alist.action = classalist.actionresult.selected) Then
                            ' Any selection sets reset, even one that keeps the same level; so
                            ' choosing the current non-basic level again opens the custom dialog
                            ' without resetting users.
                            reset = True
                            If tmpprotectionlevel <> GLOBALS.users.protectionlevel Then
                                ' Only a dialog result of 4 is taken as confirmation. Any other
                                ' result restores the saved level and clears reset, so the custom
                                ' dialog is not shown either.
                                If GLOBALS.msgpopup.showdialog(GLOBALS.menus.item(GLOBALS.menus.curpos).name, lang.dialogsnext(595, 4), lang.keyrefsmuli(1, 0, 16, 17), 10, False, False, False, False, False, False, False) = 4 Then
                                    ' The order matters: the preset is applied for the new level
                                    ' before the member list is re-initialised under it.
                                    GLOBALS.users.setpresetprotectionlevel()
                                    GLOBALS.users.initialisemembers()
                                    ' When the logged-in index is above 2, the session is switched
                                    ' to member 2 with an empty second argument.
                                    If (GLOBALS.users.loggedin > 2) Then
                                        GLOBALS.users.loginuser(2, "")
                                    End If
                                    GLOBALS.syslog.add(classsyslog.types.protectionlevel, "Protection level changed to " & protectionlevels(GLOBALS.users.protectionlevel) & ".  Users reset.")
                                Else
                                    GLOBALS.users.protectionlevel = tmpprotectionlevel
                                    reset = False
                                End If
                            End If
                            ' The custom dialog opens only after a kept or confirmed selection and
                            ' never at the basic level.
                            If reset = True And (GLOBALS.users.protectionlevel <> classusers.protectionlevels.basic) Then
                                MenuSetupUsersSettingsCustom.ShowDialog()
                            End If
                        End If
                        ' This runs whether the pick list was confirmed, declined or quit, so the
                        ' stored setting always matches the restored or new level.
                        GLOBALS.users.savesettingtodatabase()

                    ' Built the same way as item 2's text in setuptext.
                    Case lang.keyrefs(5) & " " & lang.names(167) & "..." 'print user
                        printuser()

                    ' Built the same way as item 3's text in setuptext.
                    Case lang.keyrefs(5) & " " & lang.names(421) & "..." 'print user types
                        printusertypes()

                End Select

                ' A protection-level change can alter which items are disabled, so the bits are
                ' applied again before the action is cleared.
                menuupdate()
                GLOBALS.menus.action = classmenu.menuaction.none
            ElseIf ((GLOBALS.menus.action And 12) <> 0) Then
                Select Case GLOBALS.menus.curpos
                    Case 0
                        GLOBALS.togglesetting(config.disp.header, classconfig.classdisp.headers.notemperature, classconfig.classdisp.headers.temperature_and_time, GLOBALS.menus.action)
                    Case 1
                        GLOBALS.togglesetting(config.disp.temp, classconfig.classdisp.temps.C, classconfig.classdisp.temps.F, GLOBALS.menus.action)
                    Case 2
                        GLOBALS.togglesetting(config.disp.od, classconfig.classdisp.ods.AU, classconfig.classdisp.ods.Abs, GLOBALS.menus.action)
                    Case 3
                        GLOBALS.togglesetting(config.disp.configuration, classconfig.classdisp.configurations.user, classconfig.classdisp.configurations.factory, GLOBALS.menus.action)
                    Case 4
                        GLOBALS.togglesetting(config.disp.reading, classconfig.classdisp.readings.od_conc_time_temp, classconfig.classdisp.readings.conc, GLOBALS.menus.action)
                End Select

                menuupdate()
                GLOBALS.menus.action = classmenu.menuaction.none
            End If
        End If

        ' Either an explicit quit or the global quit-to-measurement flag closes the form with
        ' Cancel; the action stays quit, so the redraw below is skipped.
        If ((GLOBALS.menus.action And classmenu.menuaction.quit) <> 0 Or GLOBALS.menus.quittomeasurementdisplay) Then
            GLOBALS.menus.action = classmenu.menuaction.quit
            DialogResult = Windows.Forms.DialogResult.Cancel
        End If

        ' After a completed or ignored action, the items are rebuilt with fresh text, since the
        ' protection level shown on item 0 may have changed. The screen is then redrawn, and both
        ' timers restart.
        If (GLOBALS.menus.action <> classmenu.menuaction.quit) Then
            setuptext(False)
            colourandconnect.screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            GLOBALS.menus.drawmenu(g)
            timerUpdateHeader.Enabled = True
            GLOBALS.menus.kickIdleExit(timerIdleExit)
        End If
    End Sub

    ''' <summary>
    ''' Fills the shared menu with this screen's title and four items, then count is set to 4 so
    ''' only those four are drawn and navigated.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        If (init = True) Then
            GLOBALS.menus.clear(True)
        End If
        GLOBALS.menus.title = GLOBALS.lang.names(420)
        ' The value shown beside the item is the localised name of the current level, which
        ' requires protectionlevels to be filled first, as Load does.
        GLOBALS.menus.item(0).setup(GLOBALS.lang.names(150), classmenu.menuitemflags.iflShow, protectionlevels(GLOBALS.users.protectionlevel)) 'protection level
        ' Items are set up with flags 0, which drops any bit 4 from the last pass; menuupdate at
        ' the end sets it again where needed.
        GLOBALS.menus.item(1).setup(GLOBALS.lang.names(421), 0, "") 'user types
        GLOBALS.menus.item(2).setup(lang.keyrefs(5) & " " & lang.names(167) & "...", 0, "") 'print user
        GLOBALS.menus.item(3).setup(lang.keyrefs(5) & " " & lang.names(421) & "...", 0, "") 'print usertypes
        GLOBALS.menus.count = 4
        labTitle.Font = GLOBALS.stdfont
        labTitle.Text = GLOBALS.menus.title
        menuupdate()
    End Sub

    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        ' The key is recorded in the form's stats before being handled.
        stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)
        menus.kickIdleExit(timerIdleExit)
        ' The shared menu turns the character into an action; menuactions runs only when one was
        ' produced.
        menus.Menu_KeyPress(sender, e)
        If (GLOBALS.menus.action <> classmenu.menuaction.none) Then
            menuactions()
        End If
    End Sub

    ''' <summary>
    ''' KeyDown only gives visual feedback: F1 to F4 and their alternate keys press the matching
    ''' soft button down. The action itself happens on KeyUp.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        menus.kickIdleExit(timerIdleExit)
        Select Case e.KeyCode
            Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                ' The MouseEventArgs is not read by these handlers, so the keyboard path passes
                ' Nothing.
                picboxSoftA_MouseDown(sender, Nothing)

            Case Windows.Forms.Keys.F2, Windows.Forms.Keys.Up
                picboxSoftB_MouseDown(sender, Nothing)

            Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Down
                picboxSoftC_MouseDown(sender, Nothing)

            Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter
                picboxSoftD_MouseDown(sender, Nothing)

        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' When buttonheld is set from outside, the next KeyUp is swallowed and only clears the
        ' flag. This stops a held key from also firing its release action.
        If buttonheld = False Then
            stats.recordkey(e.KeyCode, ADP400.stats.statskeyheld.notheld)
            Select Case e.KeyCode
                Case Windows.Forms.Keys.F1, Windows.Forms.Keys.Escape
                    picboxSoftA_MouseUp(sender, Nothing)

                Case Windows.Forms.Keys.F2, Windows.Forms.Keys.Up
                    picboxSoftB_MouseUp(sender, Nothing)

                Case Windows.Forms.Keys.F3, Windows.Forms.Keys.Down
                    picboxSoftC_MouseUp(sender, Nothing)

                Case Windows.Forms.Keys.F4, Windows.Forms.Keys.Enter
                    picboxSoftD_MouseUp(sender, Nothing)

                Case Windows.Forms.Keys.Left
                    ' Left and Right act only on items flagged actionable. In setuptext, only item
                    ' 0 is given a nonzero flag.
                    If ((GLOBALS.menus.item(GLOBALS.menus.curpos).flags And classmenu.menuitemflags.iflActionable) <> 0) Then
                        GLOBALS.menus.action = classmenu.menuaction.left
                        menuactions()
                    End If


                Case Windows.Forms.Keys.Right
                    If ((GLOBALS.menus.item(GLOBALS.menus.curpos).flags And classmenu.menuitemflags.iflActionable) <> 0) Then
                        GLOBALS.menus.action = classmenu.menuaction.right
                        menuactions()
                    End If

            End Select
        Else
            buttonheld = False
        End If
    End Sub

    Private Sub MenuSetupUsersSettings_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' A full repaint clears the client area, then draws the frame and the current menu from
        ' shared state.
        e.Graphics.Clear(Me.BackColor)
        GLOBALS.drawmenuframe(e.Graphics, True)
        GLOBALS.menus.drawmenu(e.Graphics)
    End Sub

    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Key statistics collected while the form was open are saved when it closes.
        stats.save()
    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Soft button A always requests quit, which menuactions turns into DialogResult.Cancel.
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        ' Up and down only move the cursor and redraw through the form Graphics; they do not go
        ' through menuactions.
        GLOBALS.menus.Menu_Up()
        GLOBALS.menus.drawmenu(g)
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        GLOBALS.menus.Menu_Down()
        GLOBALS.menus.drawmenu(g)
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Soft button D selects the current item.
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        ' The button colour changes on press and changes back on release; the click action runs on
        ' release.
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(GLOBALS.lang.keyrefs(1), e.Graphics, picboxSoftA, GLOBALS.stdfont, GLOBALS.stdpen, GLOBALS.stdbrush, GLOBALS.enumButtonTypes.middleleft)
    End Sub


    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(GLOBALS.lang.keyrefs(6), e.Graphics, picboxSoftB, GLOBALS.stdfont, GLOBALS.stdpen, GLOBALS.stdbrush, GLOBALS.enumButtonTypes.middleleft)
    End Sub


    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(GLOBALS.lang.keyrefs(7), e.Graphics, picboxSoftC, GLOBALS.stdfont, GLOBALS.stdpen, GLOBALS.stdbrush, GLOBALS.enumButtonTypes.middleleft)
    End Sub


    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)

    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(GLOBALS.lang.keyrefs(8), e.Graphics, picboxSoftD, GLOBALS.stdfont, GLOBALS.stdpen, GLOBALS.stdbrush, GLOBALS.enumButtonTypes.middleleft)
    End Sub

    ''' <summary>
    ''' The header is redrawn into the shared bitmap and reassigned on each tick while the timer is
    ''' enabled.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        colourandconnect.drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' Set from outside this class; read and cleared by menu_KeyUp.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub timerIdleExit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        ' The shared menu records the idle action first, and menuactions then handles it like any
        ' other action, normally closing the form.
        GLOBALS.menus.actionIdleExit()
        menuactions()
    End Sub

    ''' <summary>
    ''' Runs the user-type pick list until it is quit or nobody is logged in. Row 0 is the add
    ''' entry, and rows 1 onward list user types from index 2 upward, so row n edits usertype(n +
    ''' 1). For example, row 1 is usertype(2). The cursor and top row are carried between passes, so
    ''' the list reopens where it was.
    ''' </summary>
    Public Sub listUsersTypes()
        Dim retry As Boolean = True
        Dim curpos As Integer = 0
        Dim topitem As Integer = 0
        Dim r As Integer
        Dim tmpusertype As classusers.classusertype
        Dim tmp As String
        Dim i As Integer
        ' Two fixed prefixes for the add row. Only addtext is matched at selection time, so the
        ' other prefix makes that row inert.
        Const addtext As String = ChrW(1) & "i" & ChrW(2)
        Const addtextbutfull As String = ChrW(1) & "id" & ChrW(2)

        Do
            GLOBALS.alist.clear(GLOBALS.lang.names(421))

            ' With 50 or more listed types, for example usertype.Count 52, the full prefix is used
            ' and choosing row 0 falls through to the branch that adds nothing.
            If (GLOBALS.users.usertype.Count - 2 < 50) Then
                GLOBALS.alist.items.Add(addtext & lang.values(35))
            Else
                GLOBALS.alist.items.Add(addtextbutfull & lang.values(35))
            End If

            ' Indices 0 and 1 of usertype are never listed here, so they cannot be edited or
            ' deleted from this screen.
            For r = 2 To GLOBALS.users.usertype.Count - 1
                GLOBALS.alist.items.Add(GLOBALS.users.usertype(r).name)
            Next
            GLOBALS.alist.curpos = curpos
            GLOBALS.alist.topitem = topitem
            GLOBALS.alist.showdialog("", "")
            If (GLOBALS.alist.action = classalist.actionresult.selected) Then
                curpos = GLOBALS.alist.curpos
                topitem = GLOBALS.alist.topitem
                retry = True

                If CStr(GLOBALS.alist.items(GLOBALS.alist.curpos)) = addtext & lang.values(35) Then
                    tmpusertype = New classusers.classusertype
                    GLOBALS.alphain.title = GLOBALS.lang.names(422) & " " & GLOBALS.lang.names(395)
                    GLOBALS.alphain.caption = GLOBALS.lang.names(76)
                    GLOBALS.alphain.lcase = True
                    GLOBALS.alphain.allowcase = False
                    ' New type names are entered in lower case, up to 14 characters.
                    GLOBALS.alphain.maxtextlen = 14
                    GLOBALS.alphain.text = ""
                    GLOBALS.alphain.showdialog()
                    If (GLOBALS.alphain.action = classalphain.alphainaction.quit) Then
                        retry = False
                    End If

                    If retry = True Then
                        ' A result of 0 means no clash with an existing name; anything else shows
                        ' a popup and abandons the add.
                        If GLOBALS.users.duplicateusertypename(GLOBALS.alphain.text, GLOBALS.users.usertype.Count) = 0 Then
                            tmpusertype.name = GLOBALS.alphain.text
                        Else
                            GLOBALS.msgpopup.showdialog(lang.dialogs(9), lang.dialogs(4), lang.keyrefsmuli(1, 0, 0, 0), 6, False, False, False, False, False, False, False)
                            retry = False
                        End If
                    End If

                    If retry = True Then
                        ' The new type is appended, so its index is the last one. That index is
                        ' kept in i for the rights and settings dialogs, for the save, and for the
                        ' delete check below.
                        GLOBALS.users.addtype(tmpusertype)
                        i = GLOBALS.users.usertype.Count - 1
                        GLOBALS.syslog.add(classsyslog.types.usertype, "User type " & tmpusertype.name & " created.")
                        MenuSetupUsersRights.usertypeindex = i
                        MenuSetupUsersRights.ShowDialog()
                        ' The settings dialog is skipped when the rights dialog set the
                        ' quit-to-measurement flag, but the new type is still saved.
                        If Not GLOBALS.menus.quittomeasurementdisplay Then
                            MenuSetupUsersSettingsUsertypes.usertypeindex = i
                            MenuSetupUsersSettingsUsertypes.ShowDialog()
                        End If
                        GLOBALS.users.usertype(i).save(False)
                    End If
                ElseIf GLOBALS.alist.curpos > 0 Then
                    ' Maps list row to usertype index: row 3 gives index 4.
                    i = GLOBALS.alist.curpos + 1
                    MenuSetupUsersSettingsUsertypes.usertypeindex = i
                    MenuSetupUsersSettingsUsertypes.ShowDialog()
                Else
                    retry = False
                End If

                If retry = True Then
                    ' The flag is read from the settings dialog after either the add or the edit
                    ' path, and type i is removed when it is set; the name is copied first so the
                    ' log entry can still name it.
                    If MenuSetupUsersSettingsUsertypes.deleteusertype = True Then
                        tmp = GLOBALS.users.usertype(i).name
                        ' A False result leaves the type in place and shows a popup instead of
                        ' logging.
                        If GLOBALS.users.removetype(i) = True Then
                            GLOBALS.syslog.add(classsyslog.types.usertype, "User type " & tmp & " deleted.")
                        Else
                            GLOBALS.msgpopup.showdialog(lang.names(61) & " " & lang.names(395), GLOBALS.lang.dialogsnext(658, 2), lang.keyrefs(16), 2, False, False, False, False, False, False, False)
                        End If
                    End If
                End If

                ' Clears the selected result so the loop condition, which stops only on quit,
                ' keeps the list open for another pass.
                GLOBALS.alist.action = classalist.actionresult.none
            End If

            ' The global quit flag forces the loop to end after this pass.
            If GLOBALS.menus.quittomeasurementdisplay <> 0 Then
                GLOBALS.alist.action = classalist.actionresult.quit
            End If

            ' When member 2's PIN equals the value from disablingpin, a set keeploggedin is
            ' cleared and stored at once.
            If GLOBALS.users.member(2).pin = GLOBALS.users.disablingpin() Then
                If GLOBALS.users.keeploggedin Then
                    GLOBALS.users.keeploggedin = 0
                    GLOBALS.users.savesettingtodatabase()
                End If
            End If

        Loop Until (GLOBALS.alist.action = classalist.actionresult.quit Or GLOBALS.users.loggedin = 0)
    End Sub

    ''' <summary>
    ''' Prints the member list, either as a PDF when printer is 3 or as text lines sent to a printer
    ''' connection. The success popup appears only when the PDF was written or the connection
    ''' opened.
    ''' </summary>
    Private Sub printuser()
        Dim dt As DateTime = Now
        Dim sb As New StringBuilder
        Dim datestr As String
        Dim success As Boolean = True

        ' Same condition menuupdate uses to mark this item, so a disabled item also does nothing
        ' if reached another way.
        If GLOBALS.config.record.mode = 0 Or GLOBALS.config.record.mode = 2 Or GLOBALS.config.record.printer = 0 Then
            Exit Sub
        End If

        If GLOBALS.config.record.printer = 3 Then
            'create pdf
            Dim tmpfilename As String = GLOBALS.instrument.serialno & "_" & Now.ToString("yyMMdd_HHmmss") & "_UserList" & ".pdf"
            ' The file name combines the instrument serial, a timestamp down to the second, and a
            ' fixed suffix. Two prints within the same second therefore produce the same name.
            success = pdfoutput.outputuserlist(tmpfilename)
            If success = True Then
                ' A 16-byte buffer that receives the file's MD5. The syslog entry is written only
                ' if the hash step reports success, and a failed hash does not clear success.
                Dim tmpmd5(15) As Byte
                If Md5HashCalcAndWriteFile(pdfoutput.path & tmpfilename, tmpmd5) = True Then
                    GLOBALS.syslog.add(classsyslog.types.datarecordcreate, "User List created (File " & tmpfilename & ", MD5 " & Md5HashFormat(tmpmd5) & ")")
                End If
            End If
        Else
            'start
            If colourandconnect.openprinterconnection(0, Nothing) = True Then
                'initial line feed
                GLOBALS.sendstringtoprinter(" \r\n", GLOBALS.config.record.printer)

                'title
                GLOBALS.sendstringtoprinter("User List\r\n", GLOBALS.config.record.printer)
                GLOBALS.sendstringtoprinter("------------------\r\n", GLOBALS.config.record.printer)

                'system info
                sb.AppendFormat("RFM{0} Serial {1}\r\n", GLOBALS.instrument.model.Substring(3), GLOBALS.instrument.serialno)
                GLOBALS.sendstringtoprinter(sb.ToString, GLOBALS.config.record.printer)
                sb.Length = 0

                ' The location line is left out when the value is the placeholder "-" or empty.
                If GLOBALS.config.glp.instrlocation <> "-" And GLOBALS.config.glp.instrlocation <> "" Then
                    GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("Location:", GLOBALS.config.glp.instrlocation, 0, 10), GLOBALS.config.record.printer)
                End If

                ''date/time
                datestr = dt.ToString(GLOBALS.config.datetime.currentdateformat()) & " " & dt.ToString("HH:mm")
                sb.AppendFormat("Printed {0}\r\n\r\n", datestr)
                GLOBALS.sendstringtoprinter(sb.ToString, GLOBALS.config.record.printer)
                sb.Length = 0

                'write data
                For r As Integer = 2 To GLOBALS.users.member.Count - 1
                    GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("User Name:", GLOBALS.users.member(r).name, 0, 10), GLOBALS.config.record.printer)
                    GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("Signature:", GLOBALS.users.member(r).actualname, 0, 10), GLOBALS.config.record.printer)
                    GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("User Type:", GLOBALS.users.member(r).usertype, 0, 10), GLOBALS.config.record.printer)
                    ' At the cfr level PINs are always masked; otherwise an empty PIN prints as
                    ' reset, and any other PIN prints as stored.
                    If GLOBALS.users.protectionlevel = classusers.protectionlevels.cfr Then
                        GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("PIN:", "* PIN hidden *", 0, 10), GLOBALS.config.record.printer)
                    ElseIf GLOBALS.users.member(r).pin = "" Then
                        GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("PIN:", "* PIN reset *", 0, 10), GLOBALS.config.record.printer)
                    Else
                        GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("PIN:", GLOBALS.users.member(r).pin, 0, 10), GLOBALS.config.record.printer)
                    End If
                    ' datestr is reused here only to hold the tag status text: none when tagid is
                    ' empty, set otherwise.
                    datestr = "none"
                    If (GLOBALS.users.member(r).tagid <> "") Then datestr = "set"
                    GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("ID Tag:", datestr, 0, 10), GLOBALS.config.record.printer)
                    ' The active value picks an English value entry by offset: 0 gives entry 2 and
                    ' 1 gives entry 3.
                    GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("Active:", GLOBALS.lang.valuesinenglish(CByte(2 + GLOBALS.users.member(r).active), False), 0, 10), GLOBALS.config.record.printer)
                    GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("Created:", GLOBALS.users.member(r).dob.ToString(GLOBALS.config.datetime.currentdateformat() & " HH:mm:ss"), 0, 10), GLOBALS.config.record.printer)
                    GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("PIN Last Changed:", GLOBALS.users.member(r).lastpinchange.ToString(GLOBALS.config.datetime.currentdateformat() & " HH:mm:ss"), 0, 10), GLOBALS.config.record.printer)
                    ' The lockout line appears only when lockout is enabled and the count has
                    ' reached the limit; with userlockout 3, a member with 3 failures gets the
                    ' line.
                    If GLOBALS.users.userlockout > 0 And GLOBALS.users.member(r).failedlogin >= GLOBALS.users.userlockout Then
                        GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("User Locked Out:", GLOBALS.users.member(r).lockedoutinfo, 0, 10), GLOBALS.config.record.printer)
                    End If
                    GLOBALS.sendstringtoprinter("\r\n", GLOBALS.config.record.printer)
                Next

                'footer
                GLOBALS.sendstringtoprinter("\r\n", GLOBALS.config.record.printer)

                'form feed
                GLOBALS.sendformfeedtoprinter(GLOBALS.config.record.printer)

                colourandconnect.closeprinterconnection(GLOBALS.config.record.printer)
            Else
                success = False
            End If
        End If

        If success = True Then
            GLOBALS.msgpopup.showdialog(lang.names(390), lang.dialogs(431), lang.keyrefsmuli(1, 0, 0, 0), 5, False, False, False, False, False, False, False)
        End If
        ' Printing can take a while, so the idle timer is restarted afterwards.
        GLOBALS.menus.kickIdleExit(timerIdleExit)
    End Sub

    ''' <summary>
    ''' Same flow as printuser, but it lists user types from index 2 upward, with one yes-or-no line
    ''' per right.
    ''' </summary>
    Private Sub printusertypes()
        Dim dt As DateTime = Now
        Dim sb As New StringBuilder
        Dim datestr As String
        Dim success As Boolean = True

        ' Same early exit as printuser and the same condition menuupdate uses.
        If GLOBALS.config.record.mode = 0 Or GLOBALS.config.record.mode = 2 Or GLOBALS.config.record.printer = 0 Then
            Exit Sub
        End If

        If GLOBALS.config.record.printer = 3 Then
            'create pdf
            Dim tmpfilename As String = GLOBALS.instrument.serialno & "_" & Now.ToString("yyMMdd_HHmmss") & "_UserTypeList" & ".pdf"
            success = pdfoutput.outputusertypelist(tmpfilename)
            If success = True Then
                Dim tmpmd5(15) As Byte
                If Md5HashCalcAndWriteFile(pdfoutput.path & tmpfilename, tmpmd5) = True Then
                    GLOBALS.syslog.add(classsyslog.types.datarecordcreate, "User Type List created (File " & tmpfilename & ", MD5 " & Md5HashFormat(tmpmd5) & ")")
                End If
            End If
        Else
            'start
            If colourandconnect.openprinterconnection(0, Nothing) = True Then
                'initial line feed
                GLOBALS.sendstringtoprinter(" \r\n", GLOBALS.config.record.printer)

                'title
                GLOBALS.sendstringtoprinter("User Type List\r\n", GLOBALS.config.record.printer)
                GLOBALS.sendstringtoprinter("------------------\r\n", GLOBALS.config.record.printer)

                'system info
                sb.AppendFormat("RFM{0} Serial {1}\r\n", GLOBALS.instrument.model.Substring(3), GLOBALS.instrument.serialno)
                GLOBALS.sendstringtoprinter(sb.ToString, GLOBALS.config.record.printer)
                sb.Length = 0

                If GLOBALS.config.glp.instrlocation <> "-" And GLOBALS.config.glp.instrlocation <> "" Then
                    GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("Location:", GLOBALS.config.glp.instrlocation, 0, 10), GLOBALS.config.record.printer)
                End If

                ''date/time
                datestr = dt.ToString(GLOBALS.config.datetime.currentdateformat()) & " " & dt.ToString("HH:mm")
                sb.AppendFormat("Printed {0}\r\n\r\n", datestr)
                GLOBALS.sendstringtoprinter(sb.ToString, GLOBALS.config.record.printer)
                sb.Length = 0

                'write data
                For r As Integer = 2 To GLOBALS.users.usertype.Count - 1
                    GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("Type Name:", GLOBALS.users.usertype(r).name, 0, 10), GLOBALS.config.record.printer)
                    GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("Approval:", GLOBALS.users.usertype(r).approvalstring(), 0, 10), GLOBALS.config.record.printer)
                    ' Each right is masked and divided by its own flag value, giving 1 when the
                    ' bit is set and 0 when it is clear. Adding 2 then picks entry 3 or entry 2,
                    ' matching the Active line in printuser.
                    GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("Read:", GLOBALS.lang.valuesinenglish(CInt(2.0 + (GLOBALS.users.usertype(r).rights And classusers.rightsandvalues.read) / classusers.rightsandvalues.read), False), 0, 10), GLOBALS.config.record.printer)
                    GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("Mthd Slct:", GLOBALS.lang.valuesinenglish(CInt(2.0 + (GLOBALS.users.usertype(r).rights And classusers.rightsandvalues.methodselect) / classusers.rightsandvalues.methodselect), False), 0, 10), GLOBALS.config.record.printer)
                    GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("Mthd Edit:", GLOBALS.lang.valuesinenglish(CInt(2.0 + (GLOBALS.users.usertype(r).rights And classusers.rightsandvalues.methodedit) / classusers.rightsandvalues.methodedit), False), 0, 10), GLOBALS.config.record.printer)
                    GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("Zero", GLOBALS.lang.valuesinenglish(CInt(2.0 + (GLOBALS.users.usertype(r).rights And classusers.rightsandvalues.zero) / classusers.rightsandvalues.zero), False), 0, 10), GLOBALS.config.record.printer)
                    GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("Span:", GLOBALS.lang.valuesinenglish(CInt(2.0 + (GLOBALS.users.usertype(r).rights And classusers.rightsandvalues.span) / classusers.rightsandvalues.span), False), 0, 10), GLOBALS.config.record.printer)
                    GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("Data:", GLOBALS.lang.valuesinenglish(CInt(2.0 + (GLOBALS.users.usertype(r).rights And classusers.rightsandvalues.datavault) / classusers.rightsandvalues.datavault), False), 0, 10), GLOBALS.config.record.printer)
                    GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("Setup:", GLOBALS.lang.valuesinenglish(CInt(2.0 + (GLOBALS.users.usertype(r).rights And classusers.rightsandvalues.setup) / classusers.rightsandvalues.setup), False), 0, 10), GLOBALS.config.record.printer)
                    GLOBALS.sendstringtoprinter(GLOBALS.format24coldata("Maint.:", GLOBALS.lang.valuesinenglish(CInt(2.0 + (GLOBALS.users.usertype(r).rights And classusers.rightsandvalues.maintenance) / classusers.rightsandvalues.maintenance), False), 0, 10), GLOBALS.config.record.printer)
                    GLOBALS.sendstringtoprinter("\r\n", GLOBALS.config.record.printer)
                Next

                'footer
                GLOBALS.sendstringtoprinter("\r\n", GLOBALS.config.record.printer)

                'form feed
                GLOBALS.sendformfeedtoprinter(GLOBALS.config.record.printer)

                colourandconnect.closeprinterconnection(GLOBALS.config.record.printer)
            Else
                success = False
            End If
        End If

        If success = True Then
            GLOBALS.msgpopup.showdialog(lang.names(399), lang.dialogs(431), lang.keyrefsmuli(1, 0, 0, 0), 5, False, False, False, False, False, False, False)
        End If
        ' The idle timer is restarted after printing so the screen's idle time counts from here.
        GLOBALS.menus.kickIdleExit(timerIdleExit)
    End Sub

End Class
