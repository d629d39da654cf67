' Runs a keypad-driven menu for one user record, picked by userindex, with four items: signature,
' active state, tag pairing and info. It keeps its items, cursor and pending action in the shared
' globals.menus object. Key presses, soft-button releases and the idle timer set
' globals.menus.action and call menuactions, which handles the selected item and then either
' closes the form or restores and redraws the menu. The header timer and the idle timer are
' stopped while an action runs and restarted afterwards. userindex must be set before the form
' loads, because Load builds the title and values from that member.
Imports ADP400.stats

Public Class MenuSetupUsersUserAdvanced

    ''' <summary>
    ''' Off-screen header image, 480 pixels wide and globals.headerheight tall, redrawn by the
    ''' header timer and by screenchanged and then shown in picboxHeaderInfo.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, globals.headerheight)
   

    'screenname stuff
    Private stats As New classStatsForm(Me.ToString)
   
    'dialog display stuff
    Private g As Graphics = Me.CreateGraphics
    ''' <summary>
    ''' Idle countdown, armed in Load by setupIdleExit and restarted by kickIdleExit on every key or
    ''' button press.
    ''' </summary>
    Private WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' Copy of globals.config.disp taken at Load, so quitting saves the display settings only if
    ''' they changed while this form was open.
    ''' </summary>
    Private backupdisp As New classconfig.classdisp


    Public deleteuser As Boolean
    ''' <summary>
    ''' Index into globals.users.member. Indices 0 to 4 are handled differently: the signature item
    ''' is disabled for them, and the admin count skips them.
    ''' </summary>
    Public userindex As Integer
    ''' <summary>
    ''' When True, the next KeyUp is ignored and the flag is cleared, so a held button does not also
    ''' fire its release action.
    ''' </summary>
    Public buttonheld As Boolean

    ''' <summary>
    ''' Runs on each showing of the form. It sets the layout, takes the display snapshot, builds the
    ''' menu and starts both timers.
    ''' </summary>
    Private Sub MenuSetupUsersUserAdvanced_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g.Dispose()
        g = Me.CreateGraphics   'a shown-again form has a new window

        globals.layoutstdobjection( _
        picboxSoftA, _
        picboxSoftB, _
        picboxSoftC, _
        picboxSoftD, _
        labTitle, _
        picboxHeaderInfo _
        )

        ' Taken before anything on this screen can change the display config, so the comparison at
        ' quit is against the state on entry.
        globals.config.disp.copycontents(backupdisp)

        Me.BackColor = globals.backgroundcolour

        ' True clears the shared menu first, so no items from the previous screen remain.
        setuptext(True)
        colourandconnect.screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)

        'initialise header update timer
        timerUpdateHeader.Enabled = True
        ' Timers restart only here and at the end of menuactions.
        globals.menus.setupIdleExit(timerIdleExit, 0)

    End Sub

    ''' <summary>
    ''' Rebuilds the four menu items and the title. The title is a trimmed label text plus ": " plus
    ''' the user's login name. The item names come from the language table, and menuactions compares
    ''' against those same strings, so the two must stay in step.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)

        If init = True Then globals.menus.clear(True)

        globals.menus.title = globals.trimendofstring(globals.lang.names(170), 3) + ": "

        globals.menus.item(0).setup(globals.lang.names(396), 1, "")
        globals.menus.item(1).setup(globals.lang.names(391), 1, CStr(1))
        globals.menus.item(2).setup(globals.lang.names(168), 1, "")
        globals.menus.item(3).setup(globals.lang.names(4), 0, "")
        ' Limits the menu to the four items set above.
        globals.menus.count = 4

        globals.menus.title = globals.menus.title + globals.users.member(userindex).name

        labTitle.Font = globals.stdfont
        labTitle.Text = globals.menus.title

        ' Fills in the value column from the current user record.
        Me.menuupdate()

    End Sub

    ''' <summary>
    ''' Writes the current user's values into the value column and sets the disabled flags. Flags
    ''' are only ever ORed in here, never cleared, so an item stays disabled until setuptext
    ''' rebuilds it.
    ''' </summary>
    Public Sub menuupdate()

        globals.menus.item(0).value = globals.users.member(userindex).actualname
        ' active picks the text: 0 gives values(2) and 1 gives values(3).
        globals.menus.item(1).value = globals.lang.values(2 + globals.users.member(userindex).active)
        ' The comparison yields a Boolean, and CInt(True) is -1. So an empty tagid gives Abs(0) =
        ' 0 and values(79), and any tagid gives Abs(-1) = 1 and values(80).
        globals.menus.item(2).value = globals.lang.values(79 + Math.Abs(CInt(globals.users.member(userindex).tagid <> "")))

        'special case: codes
        If userindex <= 4 Then globals.menus.item(0).flags = globals.menus.item(0).flags Or classmenu.menuflags.disabled
        'deactivate option if only one online user
        If userindex = 2 Then globals.menus.item(1).flags = globals.menus.item(1).flags Or classmenu.menuflags.disabled

        'count the number of online admin users, if one 
        If globals.users.selectiontype = classusers.selectiontypes.networkauthorisation Then

            ' Runs only for the networkauthorisation selection type; under other types the active
            ' item is never disabled by this count.
            Dim adminindex As Integer
            Dim adminactivecount As Integer = 0

            ' Starts at 5 to skip the first five members. It counts members whose usertype matches
            ' usertype(2).name and whose active value is non-zero.
            For adminindex = 5 To globals.users.member.Count - 1

                If globals.users.member(adminindex).usertype = globals.users.usertype(2).name And _
                   globals.users.member(adminindex).active <> 0 Then
                    adminactivecount += 1
                End If

            Next

            'disable deactivate option if there is only a single online 
            If (adminactivecount = 1) And _
               (globals.users.member(userindex).usertype = globals.users.usertype(2).name) And _
               globals.users.member(userindex).active <> 0 Then
                ' Stops the last active user of that type from being deactivated. With a count of
                ' 1, if this user is that one, the item is disabled; with a count of 2 it stays
                ' enabled.
                globals.menus.item(1).flags = globals.menus.item(1).flags Or classmenu.menuflags.disabled
            End If

        End If

    End Sub

    ''' <summary>
    ''' Handles the pending globals.menus.action. It runs the selected item's task (a dialog, a
    ''' toggle or a sub-form), then either closes the form on quit or restores the menu, recomputes
    ''' values and redraws.
    ''' </summary>
    Public Sub menuactions()
        ' A snapshot of the shared menu, taken before any dialog runs, and restored at the end
        ' when the form is not quitting.
        Dim backupmenu As New classmenu
        Dim stropt As String = ""


        ' Both timers are paused so neither a header redraw nor an idle exit can fire while a
        ' modal dialog is open.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        globals.menus.backupto(backupmenu)

        ' A disabled item does nothing. The action is left as it is, so the exit path still
        ' restores and redraws, unless the action is quit.
        If (globals.menus.item(globals.menus.curpos).flags And classmenu.menuflags.disabled) <> 0 Then GoTo menuactionsexit

        Dim tempmode As Byte

        tempmode = globals.config.temp.mode

        If (globals.menus.action And classmenu.menuaction.selected) <> 0 Then

            ' Matches on the item's display name, so each case must use the same language entry as
            ' setuptext.
            Select Case globals.menus.item(globals.menus.curpos).name

                Case globals.lang.names(396) 'set signature

                    'set up the alpha input display
                    globals.alphain.title = globals.menus.title
                    ' The entry dialog takes 5 to 24 characters, allows mixed case, and starts
                    ' with the current signature.
                    globals.alphain.caption = globals.lang.names(396) & ":"
                    globals.alphain.maxtextlen = 24
                    globals.alphain.mintextlen = 5
                    globals.alphain.allowcase = True
                    globals.alphain.lcase = True
                    globals.alphain.text = globals.users.member(userindex).actualname

                    globals.alphain.showdialog()

                    'reset the allowcase boolean
                    globals.alphain.allowcase = False
                    globals.alphain.lcase = True
                    globals.alphain.mintextlen = -1

                    ' Only a confirmed entry is applied; any other result leaves the signature
                    ' unchanged.
                    If globals.alphain.action = classalphain.alphainaction.enter Then

                        'duplicate signature check
                        If globals.users.duplicateactualname(globals.alphain.text, userindex) = 0 Then

                            ' Logged before the assignment, using the login name and the new
                            ' signature text.
                            globals.syslog.add(classsyslog.types.user, "User " & globals.users.member(userindex).name & _
                            " signature changed to " & globals.alphain.text & ".")

                            ' Applied only when duplicateactualname returns 0 for this text, with
                            ' this user's own index passed in.
                            globals.users.member(userindex).actualname = globals.alphain.text

                        Else

                            'popup a warning dialog if the user typed in a duplicate signature
                            globals.msgpopup.showdialog(globals.lang.names(161), globals.lang.dialogs(4), _
                            globals.lang.keyrefsmuli(New Integer(3) {1, 0, 0, 0}), 5, False, False, _
                            False, False, False, False, False)

                        End If

                    End If

                Case globals.lang.names(391) 'set activated

                    ' The prior status is kept so that a log entry is written only when the toggle
                    ' actually changed the value.
                    Dim tempuserstatus As Integer = globals.users.member(userindex).active
                    ' The user's active value and the item name go to autolist; afterwards active
                    ' is read back to decide the message and the log entry.
                    globals.alist.autolist(globals.users.member(userindex).active, _
                                           globals.menus.item(globals.menus.curpos).name, 2, 2)

                    stropt = "deactivated"
                    If globals.users.member(userindex).active <> 0 Then
                        ' Activating a user also resets the failed-login count to 0.
                        globals.users.member(userindex).failedlogin = 0
                        stropt = "activated"
                    End If

                    If globals.users.member(userindex).active <> tempuserstatus Then
                        globals.syslog.add(classsyslog.types.user, "User " & globals.users.member(userindex).name & " " & stropt & ".")
                    End If

                Case globals.lang.names(168) 'set tagid

                    ' The pairing form gets the same userindex and runs modally. Its result picks
                    ' the popup: success or notunique. Any other result shows nothing.
                    My.Forms.MenuSetupUsersUserPairRFID.userindex = userindex
                    My.Forms.MenuSetupUsersUserPairRFID.ShowDialog()

                    If My.Forms.MenuSetupUsersUserPairRFID.result = MenuSetupUsersUserPairRFID.results.pairsuccessful Then

                        ' Success popup; the notunique popup below differs in its text and in
                        ' passing 8 instead of 5.
                        globals.msgpopup.showdialog(globals.lang.names(168), _
                                                    globals.lang.dialogs(164), _
                                                    globals.lang.keyrefsmuli(New Integer(3) {1, 0, 0, 0}), 5, False, False, _
                                                    False, False, False, False, False)

                    ElseIf My.Forms.MenuSetupUsersUserPairRFID.result = MenuSetupUsersUserPairRFID.results.notunique Then

                        globals.msgpopup.showdialog(globals.lang.names(168), _
                                                    globals.lang.dialogs(165), _
                                                    globals.lang.keyrefsmuli(New Integer(3) {1, 0, 0, 0}), 8, False, False, _
                                                    False, False, False, False, False)

                    End If

                Case globals.lang.names(4) 'get info

                    ' The info form is shown modally for the same user; its result is not read.
                    My.Forms.MenuSetupUsersUserInfo.userindex = Me.userindex
                    My.Forms.MenuSetupUsersUserInfo.ShowDialog()

            End Select

            ' Clearing the action here means the exit path restores the menu and redraws instead
            ' of quitting.
            globals.menus.action = classmenu.menuaction.none


        ElseIf (globals.menus.action And (classmenu.menuaction.down Or classmenu.menuaction.up Or classmenu.menuaction.timeout Or classmenu.menuaction.forcetimeout)) <> 0 Then

            Select Case globals.menus.curpos

                Case 0
                 
            End Select


            ' Moves and timeouts are treated as consumed here.
            globals.menus.action = classmenu.menuaction.none

        End If

' Shared exit. Every path, including the disabled-item jump, ends here to choose between quitting
' and redrawing.
menuactionsexit:

        If (globals.menus.action And classmenu.menuaction.dma) <> 0 Then

        ElseIf ((globals.menus.action And classmenu.menuaction.quit) <> 0) Or globals.menus.quittomeasurementdisplay Then

            ' Setting the action to exactly quit makes quittomeasurementdisplay also skip the
            ' redraw block below.
            globals.menus.action = classmenu.menuaction.quit

            ' The display config is saved only when it differs from the copy taken at Load.
            If globals.config.disp.different(backupdisp) Then
                globals.config.disp.save(True)
            End If

            ' Setting DialogResult closes the modally shown form.
            Me.DialogResult = DialogResult.Cancel

        End If

        ' When not quitting, the menu is rebuilt from the snapshot, values and flags are
        ' recomputed, the header and menu are redrawn, and both timers are restarted.
        If globals.menus.action <> classmenu.menuaction.quit Then

            globals.menus.restorefrom(backupmenu)
            Me.menuupdate()
            colourandconnect.screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            globals.menus.drawmenu(g)

            timerUpdateHeader.Enabled = True
            ' Restarts the idle countdown from zero after the action.
            globals.menus.kickIdleExit(timerIdleExit)

        End If


    End Sub

    ''' <summary>
    ''' Records the key and restarts the idle countdown. Menu_KeyPress turns the key into an action,
    ''' and any action other than none is handled at once.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress

        stats.recordkeypress(e, statskeyheld.notheld) 'collect keypress stats

        globals.menus.kickIdleExit(timerIdleExit)

        'recognise up, down, enter, ESERC and F1-4 keypresses
        globals.menus.Menu_KeyPress(sender, e)

        If globals.menus.action <> classmenu.menuaction.none Then menuactions()
    End Sub

    ''' <summary>
    ''' Maps F1/Esc, F2/Up, F3/Down and F4/Enter to the soft buttons' press state. MouseDown only
    ''' changes colour and kicks the idle timer; the action happens on KeyUp.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        globals.menus.kickIdleExit(timerIdleExit)

        Select Case e.KeyCode

            'softbutton a
            Case System.Windows.Forms.Keys.F1, System.Windows.Forms.Keys.Escape
                Me.picboxSoftA_MouseDown(sender, Nothing)

                'softkey b
            Case System.Windows.Forms.Keys.F2, System.Windows.Forms.Keys.Up
                Me.picboxSoftB_MouseDown(sender, Nothing)

                'softkey c
            Case System.Windows.Forms.Keys.F3, System.Windows.Forms.Keys.Down
                Me.picboxSoftC_MouseDown(sender, Nothing)

                'softkey d
            Case System.Windows.Forms.Keys.F4, System.Windows.Forms.Keys.Enter
                Me.picboxSoftD_MouseDown(sender, Nothing)

        End Select

    End Sub

    ''' <summary>
    ''' Key release performs the soft button's action through its MouseUp handler, and MouseUp also
    ''' restores the button colour.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

        If buttonheld = False Then

            stats.recordkey(e.KeyCode, statskeyheld.notheld) 'record the key stats

            Select Case e.KeyCode

                'softbutton a
                Case System.Windows.Forms.Keys.F1, System.Windows.Forms.Keys.Escape
                    Call Me.picboxSoftA_MouseUp(sender, Nothing)

                    'softkey b
                Case System.Windows.Forms.Keys.F2, System.Windows.Forms.Keys.Up
                    Call Me.picboxSoftB_MouseUp(sender, Nothing)

                    'softkey c
                Case System.Windows.Forms.Keys.F3, System.Windows.Forms.Keys.Down
                    Call Me.picboxSoftC_MouseUp(sender, Nothing)

                    'softkey d
                Case System.Windows.Forms.Keys.F4, System.Windows.Forms.Keys.Enter
                    Call Me.picboxSoftD_MouseUp(sender, Nothing)

                Case System.Windows.Forms.Keys.Left
                    ' Left and right arrows are passed on as actions only when the current item
                    ' has the readonly flag.
                    If (globals.menus.item(globals.menus.curpos).flags And classmenu.menuflags.readonly) <> 0 Then
                        globals.menus.action = classmenu.menuaction.left
                        Me.menuactions()
                    End If

                Case System.Windows.Forms.Keys.Right
                    If (globals.menus.item(globals.menus.curpos).flags And classmenu.menuflags.readonly) <> 0 Then
                        globals.menus.action = classmenu.menuaction.right
                        Me.menuactions()
                    End If

            End Select
        Else
            buttonheld = False
        End If

    End Sub

    ''' <summary>
    ''' Full repaint: background, frame, then the menu from the shared state.
    ''' </summary>
    Private Sub MenuSetupUsersUserAdvanced_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(Me.BackColor)
        globals.drawmenuframe(e.Graphics, True)
        globals.menus.drawmenu(e.Graphics)
    End Sub


    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' Writes the key statistics gathered on this screen.
        stats.save()
    End Sub

    Private Sub menu_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Soft A means quit, so menuactions closes the form.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        globals.menus.action = classmenu.menuaction.quit
        Me.menuactions()
    End Sub

    ''' <summary>
    ''' Soft B moves the cursor up and redraws directly, without going through menuactions.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        globals.menus.kickIdleExit(timerIdleExit)

        globals.menus.Menu_Up()
        globals.menus.drawmenu(g)

    End Sub

    ''' <summary>
    ''' Soft C moves the cursor down and redraws directly.
    ''' </summary>
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        globals.menus.kickIdleExit(timerIdleExit)

        globals.menus.Menu_Down()
        globals.menus.drawmenu(g)

    End Sub

    ''' <summary>
    ''' Soft D selects the current item, handled in menuactions.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        globals.menus.action = classmenu.menuaction.selected
        Me.menuactions()
    End Sub

    ''' <summary>
    ''' Press only shows the pressed colour and restarts the idle countdown; the click runs on
    ''' release.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        globals.menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' Release restores the colour, then runs the button's click action. KeyUp reaches this with a
    ''' Nothing argument.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
        Call picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Each soft button draws its label from a fixed keyrefs entry: 1, 6, 7 and 8 for A to D.
        globals.drawbutton(globals.lang.keyrefs(1), e.Graphics, picboxSoftA, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        globals.menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
        Call picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        globals.drawbutton(globals.lang.keyrefs(6), e.Graphics, picboxSoftB, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        globals.menus.kickIdleExit(timerIdleExit)
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
        Call picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        globals.drawbutton(globals.lang.keyrefs(7), e.Graphics, picboxSoftC, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        globals.menus.kickIdleExit(timerIdleExit)
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
        Call picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        globals.drawbutton(globals.lang.keyrefs(8), e.Graphics, picboxSoftD, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    ''' <summary>
    ''' Redraws the header bitmap with the current title and reassigns it to the picture box so the
    ''' new image is shown.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        colourandconnect.drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' actionIdleExit sets the shared action, and menuactions then handles it like any other
    ''' action.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        globals.menus.actionIdleExit()
        Me.menuactions()
    End Sub

End Class
