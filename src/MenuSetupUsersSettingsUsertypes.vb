''' <summary>
''' Edits one user type, chosen by usertypeindex, through a four-row soft-key menu: its name, its
''' rights, its approval level and an optional delete. Load takes a snapshot of the user type into
''' backupusertype, and setuptext builds the rows, which menuupdate then fills with current values.
''' Keys, soft buttons and the idle timer all set menus.action and funnel into menuactions. That
''' method dispatches on the selected row and then either redraws or, on quit, compares against the
''' snapshot, saves and closes with DialogResult.OK. Deletion is only recorded in the public
''' deleteusertype flag; this form never removes the user type itself.
''' </summary>
Public Class MenuSetupUsersSettingsUsertypes

    ''' <summary>
    ''' Header image, 480 pixels wide, filled by screenchanged and repainted on every
    ''' timerUpdateHeader tick.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)
    Private stats As New stats.classStatsForm(Me.ToString)
    ''' <summary>
    ''' Used for direct redraws outside Paint, after actions and cursor moves; it is disposed when
    ''' the form is disposed.
    ''' </summary>
    Private g As Graphics = Me.CreateGraphics()
    ''' <summary>
    ''' Its tick runs menus.actionIdleExit and then menuactions, so an idle timeout leaves through
    ''' the same quit path as the back key.
    ''' </summary>
    Private WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' Holds three localised lower-case names, indexed by approval value minus one.
    ''' </summary>
    Private approvallevels() As String
    ''' <summary>
    ''' Snapshot taken on each load; at quit it decides whether anything is saved or logged.
    ''' </summary>
    Private backupusertype As New classusers.classusertype

    ''' <summary>
    ''' Set true only after the delete is confirmed; it forces a quit and skips the save.
    ''' </summary>
    Public deleteusertype As Boolean
    ''' <summary>
    ''' Must be set before the form is shown. Indexes 0 to 4 get a locked name and a locked delete
    ''' row, and index 2 also locks rights and approval.
    ''' </summary>
    Public usertypeindex As Integer

    ''' <summary>
    ''' While true, the next KeyUp is swallowed and the flag cleared; this file never sets it true.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub MenuSetupUsersSettingsUsertypes_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g.Dispose()
        g = Me.CreateGraphics()   'a shown-again form has a new window
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour

        ' Reset on each showing so a previous confirmed delete does not carry over.
        deleteusertype = False
        ' The split only makes a three-element array; each slot is then overwritten with the
        ' localised name, in approval order 1, 2, 3.
        approvallevels = "submitter,reviewer,approver".Split(",")
        approvallevels(0) = lang.names(381).ToLower
        approvallevels(1) = lang.names(382).ToLower
        approvallevels(2) = lang.names(383).ToLower
        ' Snapshot taken after every showing, so the quit comparison is against the state at this
        ' opening.
        users.usertype(usertypeindex).copycontents(backupusertype)

        Call setuptext(True)

        Call screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    ''' <summary>
    ''' Rebuilds every row and the title after each non-quit action, so a rename shows at once; only
    ''' the first call clears the menu.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)
        If init Then
            menus.clear(True)
        End If
        menus.title = lang.names(395) + " - " + users.usertype(usertypeindex).name

        menus.item(0).setup(trimendofstring(lang.names(76), 1), 1, "") 'name
        menus.item(1).setup(lang.names(162), 0, "") 'edit rights
        menus.item(2).setup(lang.names(402), 3, "") 'approval level
        ' Three fixed rows; the delete row is added as the fourth only when protectionlevel is
        ' below 4.
        menus.count = 3
        If users.protectionlevel < 4 Then
            menus.item(menus.count).setup(lang.names(61), 0, "") 'delete
            menus.count += 1
        End If

        ' Flag bit 4 marks a row read-only, as menuactions tests, and bit 2 enables left and right
        ' stepping, as KeyUp tests. A value of 5 therefore sets 4 plus bit 1.
        If usertypeindex <= 4 Then
            menus.item(0).flags = 5 'make the name read only
            menus.item(3).flags = 4 'make the delete field readonly
        End If

        If usertypeindex = 2 Then
            menus.item(1).flags = 4 'make the set rights read only
            menus.item(2).flags = 5 'make the approval level read only
        End If

        labTitle.Font = stdfont
        labTitle.Text = menus.title

        Call menuupdate()
    End Sub

    Sub menuupdate()
        menus.item(0).value = users.usertype(usertypeindex).name
        ' Maps an approval of 1 to 3 onto array slots 0 to 2; for example an approval of 3 shows
        ' approvallevels(2).
        menus.item(2).value = approvallevels(CInt(users.usertype(usertypeindex).approval) - 1)
    End Sub

    Sub menuactions()
        Dim strtext, strtemp1 As String
        Dim tempint, inta As Integer

        ' Both timers stop while an action runs, and they restart only if the form is not
        ' quitting.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        ' Read-only rows ignore select and left/right, but a quit set below still goes through.
        If (menus.item(menus.curpos).flags And 4) = 0 Then 'if the item is not read only then do setting stuff
            If (menus.action And classmenu.menuaction.selected) Then
                ' Rows are matched by their displayed text, so each Case must use the same lang
                ' string that setuptext used for that row.
                strtext = menus.item(menus.curpos).name 'use the text to find the associated function
                Select Case strtext
                    Case trimendofstring(lang.names(76), 1) 'name
                        alphain.title = menus.title
                        alphain.caption = lang.names(76)
                        alphain.allowcase = False
                        alphain.lcase = True
                        ' Names are forced to lower case and limited to 14 characters.
                        alphain.maxtextlen = 14
                        alphain.text = users.usertype(usertypeindex).name
                        alphain.showdialog()
                        If alphain.action = classalphain.alphainaction.enter Then
                            ' Zero means no other user type, ignoring this index, already has the
                            ' name.
                            If users.duplicateusertypename(alphain.text, usertypeindex) = 0 Then
                                ' The old name is kept because members refer to their type by name
                                ' string; every matching member is renamed and saved straight
                                ' away.
                                strtemp1 = users.usertype(usertypeindex).name
                                syslog.add(classsyslog.types.manualchange, "User type " + strtemp1 + " renamed to " + alphain.text + ".")
                                users.usertype(usertypeindex).name = alphain.text

                                For inta = 0 To users.member.Count - 1
                                    If users.member(inta).usertype = strtemp1 Then
                                        users.member(inta).usertype = alphain.text
                                        users.member(inta).save(False)
                                    End If
                                Next inta
                            Else
                                ' Shown when the name clashes; the user type is left unchanged.
                                msgpopup.showdialog(lang.names(160), lang.dialogs(4), lang.keyrefsmuli(1, 0, 0, 16), 5, False, False, False, False, False, False, False)
                            End If
                        End If

                    Case lang.names(162) 'set rights
                        ' Rights are edited in a separate form, and the log line is written
                        ' whenever it closes, changed or not.
                        MenuSetupUsersRights.usertypeindex = usertypeindex
                        MenuSetupUsersRights.ShowDialog()
                        syslog.add(classsyslog.types.manualchange, "User type " + users.usertype(usertypeindex).name + " rights changed.")

                    Case lang.names(402) 'approval level
                        ' tempint carries the current slot in and is read back as the chosen slot.
                        ' For example, picking the second entry gives 1, which is stored as
                        ' approval 2.
                        tempint = CInt(users.usertype(usertypeindex).approval) - 1
                        alist.autolistfromarray(tempint, menus.item(menus.curpos).name, approvallevels, False)
                        If alist.action = classalist.actionresult.selected Then
                            users.usertype(usertypeindex).approval = CType(tempint + 1, classusers.enumapprovals)
                            ' Saved at once; because the snapshot still differs, the quit path
                            ' will save again.
                            users.usertype(usertypeindex).save(False)
                        End If

                    Case lang.names(61) 'delete
                        ' The protection level is checked again here, not only when the row is
                        ' built.
                        If users.protectionlevel < 4 Then
                            tempint = msgpopup.showdialog(lang.names(61), lang.dialogs(2) + lang.dialogs(3), lang.keyrefsmuli(1, 0, 18, 19), 10, False, False, False, False, False, False, False)
                            If tempint = 4 Then 'then yes was pressed so delete
                                deleteusertype = True
                            End If
                        End If
                End Select

                ' Refresh the shown values and clear the action so it is not handled twice.
                Call menuupdate()
                menus.action = classmenu.menuaction.none

            ElseIf (menus.action And (classmenu.menuaction.right Or classmenu.menuaction.left)) Then 'do left right action
                Select Case menus.item(menus.curpos).name
                    Case lang.names(402) 'approval level
                        ' Steps the approval within the range 1 to 3 in the direction of
                        ' menus.action.
                        menus.togglesetting(users.usertype(usertypeindex).approval, 1, 3, menus.action)
                End Select

                Call menuupdate()
                menus.action = classmenu.menuaction.none

            End If
        End If

        ' A confirmed delete turns this pass into a quit.
        If deleteusertype = True Then
            menus.action = classmenu.menuaction.quit
        End If

        ' A nonzero quittomeasurementdisplay also closes this form, even with no quit action set
        ' here.
        If ((menus.action And classmenu.menuaction.quit) <> 0) Or menus.quittomeasurementdisplay <> 0 Then 'if quitting
            ' No save happens when nothing changed or when the type is being deleted.
            If users.usertype(usertypeindex).different(backupusertype, False) And deleteusertype = False Then
                If users.usertype(usertypeindex).different(backupusertype, True) Then
                    'only record changes that wouldn't normally be saved to the log (e.g. changing properties of abcompare units during an abcompare test). note that this saves all the time anyway because the standard different function pirrits out if theres a change that wouldnt normaly be saved to the log
                    syslog.add(classsyslog.types.settingschange, "User type " + users.usertype(usertypeindex).name + " changed.")
                End If
                users.usertype(usertypeindex).save(False)
            End If

            menus.action = classmenu.menuaction.quit
            ' Setting DialogResult ends the modal dialog.
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If

        If menus.action <> classmenu.menuaction.quit Then
            ' setuptext also calls menuupdate, so the title and values are current before the
            ' redraw.
            Call setuptext()

            Call screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            menus.drawmenu(g)

            timerUpdateHeader.Enabled = True
            menus.kickIdleExit(timerIdleExit)
        End If
    End Sub

#Region "events"


    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles Me.KeyPress
        ' Every key press is counted before the menu handles it; menuactions runs only if the menu
        ' set some action bit.
        stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)

        menus.kickIdleExit(timerIdleExit)

        menus.Menu_KeyPress(sender, e)
        If (menus.action) Then menuactions()
    End Sub

    Private Sub menu_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        menus.kickIdleExit(timerIdleExit)

        ' KeyDown only colours the matching soft button; the action fires on KeyUp, so a key held
        ' down acts once, when it is released.
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape : picboxSoftA_MouseDown(sender, Nothing)
            Case Keys.F2, Keys.Up : picboxSoftB_MouseDown(sender, Nothing)
            Case Keys.F3, Keys.Down : picboxSoftC_MouseDown(sender, Nothing)
            Case Keys.F4, Keys.Enter : picboxSoftD_MouseDown(sender, Nothing)
        End Select
    End Sub
    Private Sub menu_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        'this was needed as when on this form someone hold down the enter key to close 3 forms at the same time rather than 1
        If buttonheld = False Then
            stats.recordkey(e.KeyCode, ADP400.stats.statskeyheld.notheld)
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape : picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.F2, Keys.Up : picboxSoftB_MouseUp(sender, Nothing)
                Case Keys.F3, Keys.Down : picboxSoftC_MouseUp(sender, Nothing)
                Case Keys.F4, Keys.Enter : picboxSoftD_MouseUp(sender, Nothing)

                ' Left and right act only on rows whose flags include bit 2.
                Case Keys.Left, Keys.Right
                    If (e.KeyCode = Keys.Left) Then
                        If (menus.item(menus.curpos).flags And 2) Then
                            menus.action = classmenu.menuaction.left
                            Call menuactions()
                        End If
                    Else
                        If (e.KeyCode = Keys.Right) Then
                            If (menus.item(menus.curpos).flags And 2) Then
                                menus.action = classmenu.menuaction.right
                                Call menuactions()
                            End If
                        End If
                    End If
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    Private Sub MenuSetupUsersSettingsUsertypes_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' A full repaint clears the background and draws the frame and the menu through the
        ' supplied Graphics, not g.
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Key statistics are written out once, when the form closes.
        stats.save()
    End Sub

    Private Sub menu_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        g.Dispose()
    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Soft key A quits, B moves up, C moves down and D selects; these Click handlers have no
        ' Handles clause and are reached only from MouseUp or keys.
        menus.action = classmenu.menuaction.quit
        Call menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)

        ' Cursor moves only redraw; they do not go through menuactions, so the header timer stays
        ' on.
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
        Call menuactions()
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)

        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        ' The colour is restored before acting, so the button looks released even if the action
        ' opens another dialog.
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        Call picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Each soft button is labelled from lang.keyrefs, with index 1, 6, 7 or 8 for A to D.
        drawbutton(lang.keyrefs(1), e.Graphics, Me.picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        menus.kickIdleExit(timerIdleExit)

        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        Call picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, Me.picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        menus.kickIdleExit(timerIdleExit)

        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        Call picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, Me.picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        menus.kickIdleExit(timerIdleExit)

        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        Call picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, Me.picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub


    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' The header is redrawn on every tick; menuactions stops this timer while it works.
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        ' The idle timeout is turned into a menu action and handled like any other.
        menus.actionIdleExit()
        Call menuactions()
    End Sub

#End Region

End Class
