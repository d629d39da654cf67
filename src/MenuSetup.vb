' Shows the five-entry setup menu (methods, users, reading, recording, system) through the shared
' menus object, and sends key presses, soft-button releases and idle-timer ticks into menuactions.
' menuactions saves the menu state into a temporary classmenu and runs the chosen entry, which is
' either a list routine or a modal sub-dialog. Afterwards it restores that copy and redraws,
' unless a quit was decided, in which case the form closes with Cancel. listMethods and listUsers
' each loop over the shared alist list dialog. They rebuild its items on every pass and keep the
' cursor and scroll position between passes, until the user quits or the
' quit-to-measurement-display flag is raised. The header timer and the idle-exit timer are both
' stopped while an entry runs and restarted afterwards.
Imports ADP400.stats

Public Class MenuSetup

    Private presetmenuindex As Integer
    ''' <summary>
    ''' Off-screen header image, 480 wide by headerheight. The header timer redraws into it and
    ''' hands it to picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    Dim stats As New classStatsForm(Me.ToString)
    ''' <summary>
    ''' Drawing surface used to repaint the menu outside the Paint event, after actions and cursor
    ''' moves. It is replaced on every Load.
    ''' </summary>
    Private g As Graphics = Me.CreateGraphics
    ''' <summary>
    ''' Declared WithEvents so timerIdleExit_Tick receives its ticks. It is armed through
    ''' menus.setupIdleExit on load, stopped while an action runs, and re-armed by kickIdleExit.
    ''' </summary>
    Private WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' When true, the next KeyUp is swallowed and the flag is cleared, so a key still held from the
    ''' previous screen does not act on its release here.
    ''' </summary>
    Public buttonheld As Boolean

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************

    Private Sub MenuSetup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The Graphics bound to the previous window is released before a new one is taken.
        g.Dispose()
        g = Me.CreateGraphics   'a shown-again form has a new window


        ' Places the four soft buttons, the title label and the header box in the shared standard
        ' layout.
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        Me.BackColor = backgroundcolour

        presetmenuindex = 30
        ' Only this load call passes True, which clears the shared menu before the entries are
        ' filled. Later calls from menuactions rebuild the entries over the restored copy.
        setuptext(True)

        ' Refreshes the header and title for this screen before the header timer starts redrawing
        ' it.
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)

        'allow header to update
        timerUpdateHeader.Enabled = True

        'activate idle exit function
        menus.setupIdleExit(timerIdleExit, 0)

    End Sub

    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************

    Public Sub menuupdate()

    End Sub

    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************

    Public Sub menuactions()

        ' Snapshot of the shared menu. Sub-dialogs reuse the same menus object and overwrite its
        ' entries, title and position, so restorefrom below brings this form's menu back.
        Dim tempmenu As New classmenu

        'stop header updates
        timerUpdateHeader.Enabled = False
        ' Both timers are stopped so that neither can fire while a modal sub-dialog is open.
        timerIdleExit.Enabled = False

        menus.backupto(tempmenu)

        'Only allow things through if of privilege
        If (menus.item(menus.curpos).flags And 4) = 0 Then
            ' Bit 4 in an entry's flags is set by setuptext for users without SETUP rights, and it
            ' blocks that entry from running. The Select Case matches the visible entry name
            ' against the same lang.names indices that setuptext uses, so the two lists must be
            ' changed together.
            If (menus.action And classmenu.menuaction.selected) Then
                Select Case menus.item(menus.curpos).name
                    Case lang.names(14) : listMethods()
                    Case lang.names(167) : listUsers()
                    Case lang.names(17) : MenuSetupReading.ShowDialog()
                    Case lang.names(301) : MenuSetupRecording.ShowDialog()
                    Case lang.names(18) : MenuSetupSystem.ShowDialog()
                End Select
                ' While a user is still logged in, the action is cleared so the quit test below
                ' does not fire. If the sub-dialog left nobody logged in, the action is left as it
                ' was.
                If users.loggedin Then menus.action = classmenu.menuaction.none
            End If
        End If

        ' A dma action falls through this chain untouched. It skips the quit handling and goes on
        ' to the restore and redraw below.
        If (menus.action And classmenu.menuaction.dma) Then
        ElseIf (((menus.action And classmenu.menuaction.quit) <> 0) Or (menus.quittomeasurementdisplay)) Then
            ' The action is set to exactly quit so the test below sees it, even when only the
            ' quittomeasurementdisplay flag caused it or quit was combined with other bits.
            ' Setting DialogResult ends the modal form.
            menus.action = classmenu.menuaction.quit
            Me.DialogResult = DialogResult.Cancel
        End If


        ' On quit, nothing is restored or redrawn and the timers stay off while the form closes.
        If (menus.action <> classmenu.menuaction.quit) Then

            ' The restore must come before setuptext so that the entry names and flags are rebuilt
            ' over this form's own copy. The flags are reapplied from the current user's rights,
            ' which a sub-dialog may have changed.
            menus.restorefrom(tempmenu)
            setuptext()
            menuupdate()
            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)

            'update screen
            menus.drawmenu(g)

            'allow header to update
            timerUpdateHeader.Enabled = True

            'activate idle exit function
            menus.kickIdleExit(timerIdleExit)

        End If

    End Sub

    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************

    Function listMethods() As Boolean

        ' Each pass builds the list as the add entry, then the settings entry, then every method
        ' name. The list dialog is shown only when methods are enabled and the user has EDITMETHOD
        ' rights. Otherwise a SETUP user is sent straight to the settings entry, and any other
        ' user quits at once. The loop ends on quit, when methods are disabled, or when the
        ' quit-to-measurement-display flag is raised. The function always returns False.
        Dim curpos, topitem, itemcount As Integer
        Dim usemethods, hidenom As Byte
        Dim overwrote As Boolean = False


        topitem = 0
        curpos = 0
        itemcount = 0
        ' These are the settings before any change. They are compared after the settings dialog so
        ' that only real changes are logged, and they are refreshed after each logging.
        usemethods = methods.usemethods
        hidenom = methods.hidenom

        Dim item As New classmethods.classmethod, okayitem As String = ""

        ' The special entries are later recognised by comparing the selected text with these exact
        ' strings. The strings added to the list must therefore be built the same way.
        Dim methodname As String = ChrW(1) & "i" & ChrW(2) & lang.values(35)
        Dim hiddenmethodname As String = ChrW(1) & "id" & ChrW(2) & lang.values(35)
        Dim selectname As String = ChrW(1) & "i" & ChrW(2) & lang.names(135)
        Dim hiddenselectname As String = ChrW(1) & "id" & ChrW(2) & lang.names(135)


        Dim buffer As String = ""

        Do 'Repeat loop for selecting methods

            With alist
                .curpos = curpos
                .topitem = topitem
                .title = lang.names(140)
                .items.Clear()
            End With

            'Create list of items to be displayed in method list that cannot be deleted/added.
            If methods.items.Count >= 200 Then
                ' With 200 or more methods the add entry is listed in its hidden form. Choosing it
                ' sets mayadd to False, so no method is added.
                alist.items.Add(hiddenmethodname)
            Else
                alist.items.Add(methodname)
            End If

            If users.loggedinuser.rights And classusers.enumrights.SETUP Then
                ' Users without SETUP rights get the hidden settings entry, which does nothing
                ' when chosen.
                alist.items.Add(selectname)
            Else
                alist.items.Add(hiddenselectname)
            End If

            'list all methods in file 
            overwrote = False
            For Each listedmethod As classmethods.classmethod In methods.items
                ' Method names follow the two fixed entries. A chosen method is found again by its
                ' name through returnmethodindex, not by its list position.
                alist.items.Add(listedmethod.name)
            Next

            If (methods.usemethods <> 0) And ((users.loggedinuser.rights And classusers.enumrights.EDITMETHOD) <> 0) Then
                frmOBDAREX_ListDialog.ShowDialog()
            Else
                If users.loggedinuser.rights And classusers.enumrights.SETUP Then
                    ' With no dialog shown, a selection of the settings entry is simulated. For
                    ' example, a SETUP user without EDITMETHOD rights lands in the settings
                    ' dialog, and the check after it sets quit, so the loop runs only once.
                    alist.curpos = alist.items.IndexOf(selectname)
                    alist.action = classalist.actionresult.selected
                Else
                    alist.action = classalist.actionresult.quit
                End If
            End If

            ' Cursor and scroll position are carried into the next pass so the list reopens where
            ' it was left.
            curpos = alist.curpos
            topitem = alist.topitem

            itemcount = alist.items.Count
            okayitem = alist.items(alist.curpos)

            If alist.action = classalist.actionresult.selected Then
                ' The hidden settings entry is accepted but does nothing.
                If (okayitem = hiddenselectname) Then
                ElseIf (okayitem = selectname) Then

                    MenuSetupMethodSettings.ShowDialog()

                    ' Settings are written to the database every time the settings dialog closes,
                    ' whether or not anything changed.
                    methods.savesettingstodatabase()

                    ' The loop is ended after the settings dialog if methods are now off, the quit
                    ' flag is raised, or the user lacks EDITMETHOD rights.
                    If (methods.usemethods = 0) Or (menus.quittomeasurementdisplay) Or ((users.loggedinuser.rights And classusers.enumrights.EDITMETHOD) = 0) Then
                        alist.action = classalist.actionresult.quit
                    End If

                    If (methods.usemethods <> usemethods) Then
                        If methods.usemethods <> 0 Then
                            buffer = "Methods enabled."
                        Else
                            buffer = "Methods disabled."
                        End If
                        syslog.add(classsyslog.types.settingchange, buffer)
                    End If

                    If methods.hidenom <> hidenom Then
                        ' The log text comes from the English value table at 2 plus hidenom. For
                        ' example, hidenom 1 reads entry 3.
                        syslog.add(classsyslog.types.settingchange, "Hide Preset changed to " + lang.valuesinenglish(2 + methods.hidenom, False))
                    End If

                    hidenom = methods.hidenom
                    usemethods = methods.usemethods

                Else
                    Dim mayadd As Boolean = True  'this determines if the parameter should be added at the end or if an entry was selected.
                    Dim olditem As classmethods.classmethod

                    'Default
                    Dim methodindex As Integer = 0

                    ' Adding a method: the first method is copied as a template, and
                    ' requestProfileName runs in mode 0 to ask for a new, unused name. A cancelled
                    ' or duplicate name sets mayadd to False and skips the rest.
                    If okayitem = methodname Then     'We intend to add another method

                        olditem = New classmethods.classmethod

                        'Copy the top one into a temporary dummy profile to be passed to Profilename = new
                        methods.copycontents(methods.items(0), olditem)
                        ' requestProfileName returns a Byte. Any nonzero value becomes True here.
                        mayadd = requestProfileName(olditem, 0, 0)

                        If (mayadd) Then
                            ' methodindex is the method count before the add. It is the index
                            ' passed to methods.edit once the item dialog closes.
                            methodindex = methods.items.Count
                            ' Marks that this pass added a method, so the log below says "added"
                            ' rather than comparing against the old copy.
                            overwrote = True
                            methods.add(olditem)

                            ' methodtoedit is the shared editing buffer that the item dialog works
                            ' on.
                            methods.copycontents(olditem, methodtoedit)

                            ' A method added in this pass cannot be deleted from the item dialog.
                            menusetupmethoditem.allowdelete = False
                        End If

                    ElseIf okayitem = hiddenmethodname Then
                        mayadd = False
                    Else
                        'Locate the methodindex of the item selected on the screen
                        methodindex = methods.returnmethodindex(okayitem, True)
                        'find the parameter to be edited in the global variable
                        methods.copycontents(methods.items(methodindex), methodtoedit)

                        ' Only methods at index 2 or above can be deleted. For example, index 1
                        ' gives allowdelete = False.
                        menusetupmethoditem.allowdelete = methodindex > 1
                    End If

                    If mayadd Then
                        'copy into old item all contents of current edit profile
                        methodtoedit.copycontents(item)

                        ' The delete flag is reset before the dialog opens, so a value left from
                        ' an earlier pass cannot delete this method.
                        menusetupmethoditem.deletemethod = False
                        menusetupmethoditem.titletype = 1
                        menusetupmethoditem.deletemethod = False
                        menusetupmethoditem.ShowDialog()

                        If menusetupmethoditem.deletemethod Then
                            syslog.add(classsyslog.types.settingchange, "Method " + methodtoedit.name + " deleted. (" + methodtoedit.summary(True) + ")")
                            ' The method is removed by name, not by index.
                            methods.remove(methodtoedit.name)

                            'reset the current position to 0 so that there isn't a crash
                            curpos = 0
                            topitem = 0
                        Else
                            ' The edited buffer is written back at methodindex. For a newly added
                            ' method this is the index taken before the add.
                            methods.edit(methodtoedit, methodindex)
                            If overwrote Then
                                syslog.add(classsyslog.types.settingchange, "Method " + methodtoedit.name + " added. (" + methodtoedit.summary(True) + ")")
                            Else
                                ' The first comparison decides whether anything is logged at all.
                                ' The second decides whether an "altered" line is written in
                                ' addition to any activation change.
                                If methodtoedit.different(item, False, True) Then
                                    If methodtoedit.different(item, False, False) Then
                                        syslog.add(classsyslog.types.settingchange, "Method " + methodtoedit.name + " altered. (" + methodtoedit.summary(True) + ")")
                                    End If
                                    If methodtoedit.active <> item.active Then
                                        ' Only the value 1 is logged as activated. Any other value
                                        ' is logged as deactivated.
                                        If methodtoedit.active = 1 Then
                                            syslog.add(classsyslog.types.settingchange, "Method " + methodtoedit.name + " activated.")
                                        Else
                                            syslog.add(classsyslog.types.settingchange, "Method " + methodtoedit.name + " deactivated.")
                                        End If
                                    End If
                                End If
                            End If

                            If okayitem = methodname Then
                                ' itemcount is the length of this pass's list. When the new method
                                ' is listed last, it sits at that index in the rebuilt list. For
                                ' example, 2 fixed entries plus 3 methods give 5 entries, so the
                                ' new method appears at index 5.
                                curpos = itemcount
                            End If
                        End If
                    End If
                End If

                ' While methods remain enabled and no quit was set, the list is shown again.
                ' Quit-to-measurement-display still ends the loop through the loop condition.
                If methods.usemethods = 0 Then
                    alist.action = classalist.actionresult.quit
                ElseIf alist.action <> classalist.actionresult.quit Then
                    alist.action = classalist.actionresult.none
                End If
            End If
        Loop While (Not (alist.action = classalist.actionresult.quit)) And (menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.no)

        ' After leaving, the selected method is reset if it is no longer valid, for example
        ' because it was deleted.
        If (Not methods.validateselectedmethod()) Then methods.initselectedmethod()

        ' The result is always False, and menuactions does not read it.
        Return False

    End Function

    ''' <summary>
    ''' Asks for a method name through the shared alphain box. A nonzero mode prefills the current
    ''' name and uses title names(85); mode 0 starts empty and uses names(86). An empty Enter
    ''' repeats the prompt, and Quit fails. A match with any existing name fails, except in a
    ''' nonzero mode where the match is at index ignoreitem. On failure a popup is shown and
    ''' tempitem.name is left unchanged. The Boolean result converts to the Byte return as 255 for
    ''' True and 0 for False.
    ''' </summary>
    Function requestProfileName(ByRef tempitem As classmethods.classmethod, ByVal mode As Byte, ByVal ignoreitem As Byte) As Byte

        Dim okay As Boolean = True

        'This block of code determines the title to be used for the alphain box

        If (mode) Then
            alphain.title = lang.names(85)
        Else
            alphain.title = lang.names(86)
        End If

        numin.title = alphain.title
        Do
            With alphain
                .caption = LANG.names(76)
                ' Names are limited to 15 characters, forced to lower case, with case switching
                ' not offered.
                .maxtextlen = 15
                .allowcase = False
                .lcase = True

                If (mode) Then
                    .text = tempitem.name
                Else
                    .text = ""
                End If
                .showdialog()
            End With
        Loop While ((alphain.action = classalphain.alphainaction.enter) And (alphain.text = ""))

        If alphain.action = classalphain.alphainaction.quit Then
            okay = False
        End If

        If (okay) Then
            ' Check profilename against all others not to be a duplicate name
            Dim c As Byte = 0
            Do While c < methods.items.Count
                If (alphain.text = methods.items(c).name) Then
                    ' In mode 0 any match fails, even one at ignoreitem. For example, with mode 0
                    ' and ignoreitem 0, repeating the first method's name still fails.
                    If (mode = 0) Then
                        okay = False
                    ElseIf ((Not (c = ignoreitem)) And (Not (mode = 0))) Then
                        okay = False
                    End If
                End If
                ' A match at any index other than ignoreitem fails in every mode. Together with
                ' the test above, a rename may keep its own name only when ignoreitem is its
                ' index.
                If ((alphain.text = methods.items(c).name) And (Not c = ignoreitem)) Then ' Ignore string against itself
                    okay = False
                End If
                c += 1
            Loop

            If (okay) Then
                tempitem.name = alphain.text
            Else
                ' A duplicate name shows the error popup with a single key reference, and the
                ' function returns failure.
                msgpopup.showdialog(LANG.dialogs(9), LANG.dialogs(4), LANG.keyrefs(1) + ",,,", 2, False, False, False, False, False, False, False)
            End If
        End If

        Return okay

    End Function

    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************

    Sub setuptext(Optional ByVal init As Boolean = False)

        ' Only the first call clears the shared menu. Later calls rewrite the five entries in
        ' place.
        If init Then
            menus.clear(True)
        End If

        menus.title = LANG.titles(4)

        ' These five names must match the Select Case in menuactions, which finds the chosen entry
        ' by its visible text.
        menus.item(0).setup(LANG.names(14), 0, "")
        menus.item(1).setup(LANG.names(167), 0, "")
        menus.item(2).setup(LANG.names(17), 0, "")
        menus.item(3).setup(LANG.names(301), 0, "")
        menus.item(4).setup(LANG.names(18), 0, "")


        ' The entry count is fixed at 5, matching the entries set up above.
        menus.count = 5

        'Hide the menu options if no access to setup menu
        If (users.loggedinuser.rights And classusers.enumrights.SETUP) = 0 Then
            ' Without SETUP rights every entry except methods gets flag 4, so menuactions ignores
            ' selecting it. The methods list then handles that user by quitting straight away.
            menus.item(1).flags = 4
            menus.item(2).flags = 4
            menus.item(3).flags = 4
            menus.item(4).flags = 4
        Else
            ' The comparison binds before And. The entry is blocked only when the rights value
            ' equals EDITMETHOD exactly and methods are disabled.
            If users.loggedinuser.rights = (classusers.enumrights.EDITMETHOD) And (methods.usemethods = 0) Then
                menus.item(0).flags = 4
            End If
        End If

        labTitle.Font = stdfont
        labTitle.Text = menus.title

        menuupdate()

    End Sub

    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************

    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress

        ' Every character key is recorded in the usage statistics before it is handled.
        stats.recordkeypress(e, statskeyheld.notheld)

        'reset idle exit timeout
        menus.kickIdleExit(timerIdleExit)


        ' The shared menu interprets the key and may set an action. Any nonzero action is then
        ' processed by menuactions.
        menus.Menu_KeyPress(sender, e)
        If menus.action Then menuactions()

    End Sub

    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        'reset idle exit timeout
        menus.kickIdleExit(timerIdleExit)

        ' The four mapped keys only call the soft buttons' MouseDown, which highlights the button
        ' and resets the idle timer. The action itself runs on KeyUp through MouseUp, so keyboard
        ' use mirrors a mouse press and release. Nothing is passed as the event arguments because
        ' those handlers do not read them.
        Select Case e.KeyCode

            Case Keys.F1, Keys.Escape : picboxSoftA_MouseDown(sender, Nothing)
            Case Keys.F2, Keys.Up : picboxSoftB_MouseDown(sender, Nothing)
            Case Keys.F3, Keys.Down : picboxSoftC_MouseDown(sender, Nothing)
            Case Keys.F4, Keys.Enter : picboxSoftD_MouseDown(sender, Nothing)

        End Select

    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

        'if entered the menu by holding down an enter button we don't want to exit when we release that button!
        'we cleared the key flags when we entered, so need to debounce that enter button
        If buttonheld Then
            buttonheld = False
            Exit Sub
        End If

        ' Released keys are recorded in the statistics, apart from the one swallowed through
        ' buttonheld.
        stats.recordkey(e.KeyCode, statskeyheld.notheld)

        Select Case e.KeyCode

            Case Keys.F1, Keys.Escape : picboxSoftA_MouseUp(sender, Nothing)
            Case Keys.F2, Keys.Up : picboxSoftB_MouseUp(sender, Nothing)
            Case Keys.F3, Keys.Down : picboxSoftC_MouseUp(sender, Nothing)
            Case Keys.F4, Keys.Enter : picboxSoftD_MouseUp(sender, Nothing)

            Case Keys.Left  ' On left key press
                ' Left and right act only on entries with flag bit 2. They are passed to
                ' menuactions as left or right actions.
                If (menus.item(menus.curpos).flags And 2) Then
                    menus.action = classmenu.menuaction.left
                    menuactions()
                End If

            Case Keys.Right ' On right key press
                If (menus.item(menus.curpos).flags And 2) Then
                    menus.action = classmenu.menuaction.right
                    menuactions()
                End If

        End Select

    End Sub

    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************

    Private Sub MenuSetup_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

        ' A full repaint clears the form, draws the frame and then the menu, in that order, so the
        ' menu ends up on top.
        e.Graphics.Clear(Me.BackColor)


        drawmenuframe(e.Graphics, True)

        menus.drawmenu(e.Graphics)

    End Sub

    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************

    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed

        ' Usage statistics gathered for this form are saved when it closes.
        stats.save()

    End Sub

    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************

    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As EventArgs)
        ' Soft button A quits. menuactions closes the form with Cancel.
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub


    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As EventArgs)
        ' Up and down move the cursor and redraw through the form's Graphics without going through
        ' menuactions, so no snapshot or restore happens.
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_Up()
        menus.drawmenu(g)
    End Sub


    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As EventArgs)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_Down()
        menus.drawmenu(g)
    End Sub


    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As EventArgs)
        ' Soft button D selects the current entry. Whether it runs depends on its flags in
        ' menuactions.
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************

    Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        ' The press only changes colour and resets the idle timer. The action runs when the button
        ' is released.
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        ' Releasing restores the colour and then performs the click. These Click routines have no
        ' Handles clause and are reached only from MouseUp.
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(LANG.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************


    Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As MouseEventArgs) Handles picboxSoftB.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)

    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint

        drawbutton(LANG.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub

    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************

    Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As MouseEventArgs) Handles picboxSoftC.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(LANG.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************

    Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As MouseEventArgs) Handles picboxSoftD.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint

        drawbutton(LANG.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub

    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************


    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick

        'Redraw header
        drawHeader(headerbitmap, labTitle.Text, False, False)
        ' The image is assigned again after every redraw so the picture box shows the updated
        ' bitmap.
        picboxHeaderInfo.Image = headerbitmap

    End Sub

    Private Sub timerIdleExit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        ' The menu sets its idle-exit action, and menuactions then handles it like any other
        ' action.
        menus.actionIdleExit()
        menuactions()
    End Sub

    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************
    '****************************************************************************************************************************************************************************

    Private Sub listUsers()

        ' Each pass lists a new-user entry, a settings entry, then the users from member index 2
        ' on, and shows the list dialog. Choosing the new-user entry walks through creating a
        ' user. Choosing a user opens that user's editing dialog, and the user may be deleted
        ' afterwards. The loop ends on quit, when nobody is logged in, or when the
        ' quit-to-measurement-display flag is raised.
        Dim okay As Boolean = True

        'dummy pin for maximum string length calculation
        Dim pinforcomparison As String = New String("0"c, users.pinlength)
        Dim isshowpin = True
        Dim customselctchecker As Integer

        Dim useridx As Integer
        Dim curpos, topitem As Integer

        Dim validusers As New List(Of Integer)

        Dim userstring, newuserstring, hiddennewuserstring, settingstring As String
        Dim g As Graphics
        Dim pinwdth As Integer


        'Initialize variables
        newuserstring = ChrW(1) & "i" & ChrW(2) & lang.values(35)
        hiddennewuserstring = ChrW(1) & "id" & ChrW(2) & lang.values(35)
        settingstring = ChrW(1) & "i" & ChrW(2) & lang.names(323) & "..."
        ' This local Graphics hides the form-level one. It is used only for measuring text and is
        ' disposed after the loop.
        g = Me.CreateGraphics
        ' 172 is the width budget for one user line. When PINs are shown, the width of " - " plus
        ' a PIN of pinlength zeros is subtracted, leaving the width allowed for the name.
        pinwdth = 172


        'If the length of the pin is more, or there is no showing of the pin. then do not show it

        If (users.pinlength > 8) Or (users.protectionlevel >= classusers.protectionlevels.enhanced) Then
            ' PINs are not shown when they are longer than 8 characters or when protection is
            ' enhanced or higher.
            isshowpin = False
        Else
            pinforcomparison = " - " + pinforcomparison
            pinwdth -= stringwidth(pinforcomparison, stdfont, g)
        End If

        Do

            'create user list
            With alist
                .clear(lang.titles(41))
                ' The new-user entry is hidden once the member count minus 5 reaches 500, or when
                ' protection is basic. For example, 505 members gives 500, so the entry is hidden.
                If ((users.member.Count - 5) < 500) And (users.protectionlevel <> classusers.protectionlevels.basic) Then
                    alist.items.Add(newuserstring)
                Else
                    alist.items.Add(hiddennewuserstring)
                End If
                alist.items.Add(settingstring)
            End With
            ' validusers maps each listed user row to its member index. Skipped members leave no
            ' gap, so row and index stay in step.
            validusers.Clear()


            ' Members 0 and 1 are never listed, so they cannot be edited or deleted from here.
            For countuser As Integer = 2 To users.member.Count - 1

                customselctchecker = 0


                userstring = users.member(countuser).name


                'Don't display user with calibrator name, if protection level is set to basic.
                If users.protectionlevel = classusers.protectionlevels.basic Then
                    If userstring = "calibrator" Then
                        ' Under basic protection the member named "calibrator" is neither listed
                        ' nor added to validusers.
                        customselctchecker = 1
                    End If
                End If

                If customselctchecker = 0 Then
                    If (users.protectionlevel >= classusers.protectionlevels.enhanced) Or (users.selectiontype = classusers.selectiontypes.networkauthorisation) Or Not (isshowpin) Then
                        ' trimstring shortens the name to fit pinwdth and returns true when it cut
                        ' something, in which case a dot marks the cut.
                        If trimstring(userstring, users.member(countuser).name, pinwdth, enumtrimside.left, stdfont, g) Then userstring += "."
                    Else

                        'checks if there is space to add the pin at the last
                        If (users.member(countuser).pin = "") Then
                            ' A user without a PIN shows a placeholder text in place of the PIN.
                            userstring += " - * " + lang.names(401) + " *"
                        Else
                            ' If the name, separator and PIN fit under 172, they are shown whole.
                            ' Otherwise the name is trimmed to pinwdth and ". - " plus the PIN is
                            ' appended.
                            If Not (stringwidth(userstring + " - " + users.member(countuser).pin, stdfont, g) < 172) Then
                                trimstring(userstring, users.member(countuser).name, pinwdth, enumtrimside.left, stdfont, g)
                                userstring += ". - " + users.member(countuser).pin
                            Else
                                userstring += " - " + users.member(countuser).pin
                            End If
                        End If

                    End If
                    alist.items.Add(userstring)
                    validusers.Add(countuser)
                End If
            Next

            With alist
                ' curpos and topitem change only after a selection, so a quit leaves them as they
                ' were.
                .curpos = curpos
                .topitem = topitem
                .showdialog("", "")
            End With

            If alist.action = classalist.actionresult.selected Then
                curpos = alist.curpos
                topitem = alist.topitem
                okay = True

                ' Creating a user has these steps: a login name of 5 to 14 lower-case characters,
                ' checked for duplicates; an actual name of 5 to 24 characters in mixed case, also
                ' checked; a PIN unless protection is above enhanced; a user type; and a review
                ' dialog at enhanced or above. Quitting or failing any step abandons the new user
                ' before it is added.
                If CStr(alist.items(alist.curpos)) = newuserstring Then

                    Dim tempmember As New classusers.classmember
                    'ENTER USER
                    alphain.title = lang.names(165) : alphain.caption = lang.names(160) + ":" : alphain.lcase = True
                    alphain.allowcase = False
                    alphain.mintextlen = 5
                    alphain.maxtextlen = 14
                    alphain.text = ""

                    alphain.showdialog()
                    ' alphain is shared, so the minimum length is reset after each prompt so later
                    ' callers do not inherit it.
                    alphain.mintextlen = -1
                    If alphain.action = classalphain.alphainaction.quit Then okay = False
                    If okay Then ' Conduct duplicate username check
                        ' A result of 0 means the name is not in use yet. Any other result shows
                        ' the popup and abandons the new user.
                        If users.duplicatename(alphain.text, users.member.Count) = 0 Then
                            tempmember.name = alphain.text
                        Else
                            msgpopup.showdialog(LANG.dialogs(9), LANG.dialogs(4), LANG.keyrefs(1) + ",,,", 3, False, False, False, False, False, False, False)
                            okay = False
                        End If
                    End If

                    If okay Then  ' Request Actual username
                        alphain.title = lang.names(165)
                        alphain.caption = lang.names(396) + ":"
                        alphain.mintextlen = 5
                        alphain.maxtextlen = 24
                        alphain.allowcase = True
                        alphain.text = ""
                        alphain.showdialog()
                        alphain.allowcase = False
                        alphain.mintextlen = -1
                        If alphain.action = classalphain.alphainaction.quit Then okay = False
                    End If
                    If okay Then
                        If users.duplicateactualname(alphain.text, users.member.Count) = 0 Then
                            tempmember.actualname = alphain.text
                        Else
                            msgpopup.showdialog(LANG.dialogs(9), LANG.dialogs(4), LANG.keyrefs(1) + ",,,", 3, False, False, False, False, False, False, False)
                            okay = False
                        End If
                    End If

                    ' At exactly enhanced protection both the PIN prompt and the review dialog
                    ' run.
                    If okay And users.protectionlevel <= classusers.protectionlevels.enhanced Then
                        okay = (users.enterpin(tempmember.pin, users.member.Count, lang.names(165), False))
                    End If

                    If okay Then
                        okay = users.selectusertype(tempmember, True)
                    End If

                    If okay And users.protectionlevel >= classusers.protectionlevels.enhanced Then ' Fill in CFR review details

                        MenuSetupUsersCFRReview.username = tempmember.name
                        MenuSetupUsersCFRReview.actname = tempmember.actualname
                        ' Answering No in the review dialog abandons the new user before it is
                        ' added.
                        If MenuSetupUsersCFRReview.ShowDialog() = DialogResult.No Then okay = False

                    End If

                    If okay Then    ' Audit Trail
                        users.add(tempmember)
                        ' useridx is taken as the last member index. The editing dialog and the
                        ' save below both use it.
                        useridx = users.member.Count - 1
                        syslog.add(classsyslog.types.newuser, "User " + tempmember.name + " created.")
                        'Go directly to editing the user fields
                        If okay And (menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.no) Then
                            MenuSetupUsersUser.userindex = useridx
                            MenuSetupUsersUser.ShowDialog()
                        End If

                        users.member(useridx).save(False)
                    End If

                ElseIf CStr(alist.items(alist.curpos)) = hiddennewuserstring Then
                    'Do nothing here

                ElseIf CStr(alist.items(alist.curpos)) = settingstring Then

                    MenuSetupUsersSettings.ShowDialog()
                    alist.action = classalist.actionresult.none

                Else
                    'User selected from list
                    useridx = validusers(alist.curpos - 2)
                    MenuSetupUsersUser.userindex = useridx
                    MenuSetupUsersUser.ShowDialog()
                End If

                'Handles the Delete option
                If okay Then
                    ' The delete flag is read from the user editing dialog after every successful
                    ' pass and cleared once used. Deleting the logged-in user logs them out and
                    ' raises the home-press quit flag, which ends this loop and the menu.
                    If MenuSetupUsersUser.deleteuser Then
                        If (useridx = users.loggedin) Then
                            users.logoutuser()
                            menus.quittomeasurementdisplay = menus.quittomeasurementdisplay Or classmenu.enumquittomeasdisplay.homepress
                        End If
                        ' The user is removed by name, looked up from the index before removal.
                        users.remove(users.member(useridx).name)
                        MenuSetupUsersUser.deleteuser = False
                    End If
                End If

                ' The action is cleared so the loop shows the list again. Only a quit from the
                ' list, nobody being logged in, or the quit flag ends it.
                alist.action = classalist.actionresult.none

            End If

        Loop Until ((alist.action = classalist.actionresult.quit) Or (users.loggedin = 0)) Or (menus.quittomeasurementdisplay)

        ' Only the local Graphics created above is released. The form-level one is left alone.
        g.Dispose()

    End Sub


End Class
