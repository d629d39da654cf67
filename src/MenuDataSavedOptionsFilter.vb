''' <summary>
''' Shows and edits the filter applied to the saved results list. There are ten rows: user, start
''' date, end date, batch, method, and five three-way choices for exported, comment and the three
''' signatures. setuptext lays out the rows and calls menuupdate, which copies
''' config.savedresultsopts.filter into the row values. Keys and the four soft buttons set
''' menus.action and call menuactions. menuactions edits the field under the cursor through a list,
''' date or text dialog, then refreshes and redraws, or closes the form on quit. Edits go straight
''' into the shared filter object, and nothing in this class saves it.
''' </summary>
Public Class MenuDataSavedOptionsFilter
    'bitmaps'
    Private headerbitmap As New Bitmap(480, headerheight)
    'stats'
    Private stats As New ADP400.stats.classStatsForm(Me.ToString())
    ''' <summary>
    ''' Surface for menu redraws done outside Paint, such as after a cursor move or a handled item.
    ''' Load disposes and recreates it each time the form is shown.
    ''' </summary>
    Private g As Graphics = Me.CreateGraphics()
    ''' <summary>
    ''' Set up on load by menus.setupIdleExit and restarted by kickIdleExit on every key or button.
    ''' On its tick it hands control to menuactions.
    ''' </summary>
    Private WithEvents timerIdleExit As New Timer
    'stuff'
    ''' <summary>
    ''' The order of these entries gives the meaning of the exported, comment and signed option
    ''' values shown through menuupdate.
    ''' </summary>
    Private strbinaryoption() As String = New String() {"show all", "no", "yes"}
    ''' <summary>
    ''' When True, the next key-up only clears this flag and does nothing else. Nothing in this
    ''' class sets it to True.
    ''' </summary>
    Public buttonheld As Boolean

#Region "Menu Housekeeping"
    ''' <summary>
    ''' Runs on each showing: it lays out the soft buttons and header, builds the menu with init so
    ''' earlier rows are cleared, and draws the header. The two timers start last, after setuptext
    ''' has set labTitle, whose text the header tick draws.
    ''' </summary>
    Private Sub MenuDataSavedOptionsFilter_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g.Dispose()
        g = Me.CreateGraphics()   'a shown-again form has a new window
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour
        setuptext(True)
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    ''' <summary>
    ''' Only reads the filter. Unset dates show lang.values(79), and empty text fields show
    ''' lang.values(179), which is the same entry the user list offers as its first choice.
    ''' </summary>
    Sub menuupdate()
        With config.savedresultsopts.filter
            ' An empty text filter means all results, shown as the "all" entry.
            If .user = "" Then
                menus.item(0).value = lang.values(179)
            Else
                menus.item(0).value = .user
            End If
            ' The date is shown in the format from config.datetime.currentdateformat, the same
            ' format used when a set date is offered for editing.
            If .startdate_isset() Then
                menus.item(1).value = .startdate.ToString(config.datetime.currentdateformat())
            Else
                menus.item(1).value = lang.values(79)
            End If
            If .enddate_isset() Then
                menus.item(2).value = .enddate.ToString(config.datetime.currentdateformat())
            Else
                menus.item(2).value = lang.values(79)
            End If
            If .batch = "" Then
                menus.item(3).value = lang.values(179)
            Else
                menus.item(3).value = .batch
            End If
            If .method = "" Then
                menus.item(4).value = lang.values(179)
            Else
                menus.item(4).value = .method
            End If
            ' The stored option is used directly as an index into strbinaryoption, so it must be
            ' 0, 1 or 2. For example, exported = 2 shows "yes" and 0 shows "show all".
            menus.item(5).value = strbinaryoption(.exported)
            menus.item(6).value = strbinaryoption(.comment)
            menus.item(7).value = strbinaryoption(.signedsubmitter)
            menus.item(8).value = strbinaryoption(.signedreviewer)
            menus.item(9).value = strbinaryoption(.signedapprover)
        End With
    End Sub

    ''' <summary>
    ''' Handles every action that keys, soft buttons or the idle timer leave in menus.action. It
    ''' first handles a select on the row under the cursor, then checks for quit. Only when not
    ''' quitting does it rebuild and redraw the rows. On quit the timers stay off and the form
    ''' closes through its DialogResult.
    ''' </summary>
    Sub menuactions()
        'menu local variables'
        Dim selectedoption As Integer = 0
        Dim datevalue As Date

        ' Both timers stay off while an item is handled so that a modal dialog opened below cannot
        ' be interrupted by a header redraw or by the idle exit calling back into this method.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        ' A disabled row ignores select, left and right, but a quit still reaches the checks
        ' below.
        If (menus.item(menus.curpos).flags And classmenu.menuitemflags.disabled) = 0 Then
            'process item selection'
            If (menus.action And classmenu.menuaction.selected) Then
                With config.savedresultsopts.filter
                    Select Case menus.curpos
                        Case 0 'user'
                            Dim userlist As List(Of String) = New List(Of String)
                            userlist.Add(lang.values(179))
                            ' The list starts with the "all" entry and then adds the members from
                            ' index 2 on. selectedoption follows the entry that matches the
                            ' current user so the list opens there. Example: if the current user
                            ' is users.member(3), that name is the third entry, so selectedoption
                            ' becomes 2. If names repeat, the last match wins.
                            For i = 2 To users.member.Count - 1
                                userlist.Add(users.member(i).actualname)
                                If users.member(i).actualname = .user Then selectedoption = userlist.Count - 1
                            Next
                            ' selectedoption is given to the list and read back afterwards as the
                            ' chosen entry. The filter changes only when the list reports a
                            ' selection.
                            alist.autolistfromarray(selectedoption, menus.item(0).name, userlist.ToArray, False)
                            If alist.action = classalist.actionresult.selected Then
                                ' Index 0 is the "all" entry and is stored as an empty user.
                                If selectedoption = 0 Then .user = "" Else .user = userlist.Item(selectedoption)
                            End If

                        Case 1, 2 'start date, end date'
                            ' An unset date is offered as today. Entry 1 of the list clears a set
                            ' date.
                            If menus.curpos = 1 Then datevalue = .startdate Else datevalue = .enddate
                            If (menus.curpos = 1 And .startdate_isset()) Or (menus.curpos = 2 And .enddate_isset()) Then
                                alist.autolistfromarray(selectedoption, menus.item(menus.curpos).name, New String() {lang.keyrefs(27) & " " & datevalue.ToString(config.datetime.currentdateformat()), lang.keyrefs(9)}, False)
                                If alist.action <> classalist.actionresult.selected Then
                                    selectedoption = -1
                                ElseIf selectedoption = 1 Then
                                    datevalue = .filterdate_clear
                                End If
                            Else
                                datevalue = Now.Date
                            End If
                            If selectedoption = 0 Then
                                ' A cancelled date dialog leaves the filter unchanged, so only OK
                                ' lets datevalue through to the store below.
                                If datetimein.showdialog(menus.title, menus.item(menus.curpos).name, datevalue, "", True) <> Windows.Forms.DialogResult.OK Then
                                    selectedoption = -1
                                End If
                            End If
                            If selectedoption >= 0 Then
                                If menus.curpos = 1 Then .startdate = datevalue Else .enddate = datevalue
                            End If

                        Case 3, 4 'batch, method'
                            ' The shared text entry is primed with the current value and limits:
                            ' up to 100 characters, with mixed case and an empty entry allowed.
                            If menus.curpos = 3 Then alphain.text = .batch Else alphain.text = .method
                            alphain.title = menus.title
                            alphain.caption = menus.item(menus.curpos).name & ":"
                            alphain.allowcase = True
                            alphain.allownull = True
                            alphain.maxtextlen = 100
                            alphain.note = ""
                            alphain.showdialog()
                            ' Both settings are set back to False after the dialog, so they apply
                            ' only to this entry.
                            alphain.allownull = False
                            alphain.allowcase = False
                            ' An empty entry clears the filter.
                            If alphain.action = classalphain.alphainaction.enter Then
                                ' Only the enter action stores the text, so any other way out
                                ' keeps the old value.
                                If menus.curpos = 3 Then .batch = alphain.text Else .method = alphain.text
                            End If

                        Case 5
                            ' Nothing assigns the field after this call. The filter field itself
                            ' is passed to the list as the selection, and menuupdate reads that
                            ' field to show the choice.
                            alist.autolistfromarray(.exported, menus.item(5).name, strbinaryoption, False, False)
                        Case 6
                            alist.autolistfromarray(.comment, menus.item(6).name, strbinaryoption, False, False)
                        Case 7
                            alist.autolistfromarray(.signedsubmitter, menus.item(7).name, strbinaryoption, False, False)
                        Case 8
                            alist.autolistfromarray(.signedreviewer, menus.item(8).name, strbinaryoption, False, False)
                        Case 9
                            alist.autolistfromarray(.signedapprover, menus.item(9).name, strbinaryoption, False, False)
                    End Select
                End With
                ' The rows are refreshed and the action is cleared, so the quit check below does
                ' not see the select.
                menuupdate()
                menus.action = classmenu.menuaction.none
            ElseIf (menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right)) Then
                menus.action = classmenu.menuaction.none
            End If
        End If

        'process menu actions'
        If (menus.action And classmenu.menuaction.quit) Or menus.quittomeasurementdisplay Then
            menus.action = classmenu.menuaction.quit
            ' Setting DialogResult on a modal form closes it and returns Cancel to the ShowDialog
            ' caller.
            MyBase.DialogResult = Windows.Forms.DialogResult.Cancel
        End If

        'update display'
        If menus.action <> classmenu.menuaction.quit Then
            ' Called without init, so the rows are written again over the current menu, and
            ' menuupdate refreshes the values.
            setuptext()
            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            menus.drawmenu(g)
            ' The timers come back on only here, after the item is handled and the menu redrawn.
            timerUpdateHeader.Enabled = True
            menus.kickIdleExit(timerIdleExit)
        End If
    End Sub

    ''' <summary>
    ''' init clears the menu first, so it is only passed on load. Items are handled by position in
    ''' menuactions, because the batch caption is user-defined and could match another name.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)
        ' Later calls skip the clear and only rewrite the rows over the current menu.
        If init Then menus.clear(True)

        menus.title = lang.names(13) + " " + lang.names(378)
        menus.item(0).setup(lang.names(160), 1, "")
        menus.item(1).setup(lang.names(374), 1, "")
        menus.item(2).setup(lang.names(375), 1, "")
        menus.item(3).setup(trimendofstring(config.glp.sampleidcaption, 1), 1, "")
        menus.item(4).setup(trimendofstring(lang.names(135), 1), 1, "")
        menus.item(5).setup(lang.names(376), 1, "")
        menus.item(6).setup(lang.names(379), 1, "")
        menus.item(7).setup(lang.names(381), 1, "")
        menus.item(8).setup(lang.names(382), 1, "")
        menus.item(9).setup(lang.names(383), 1, "")
        ' This count must match the ten rows set above and the ten positions that menuupdate and
        ' menuactions use.
        menus.count = 10
        labTitle.Font = stdfont
        labTitle.Text = menus.title
        menuupdate()
    End Sub

    ''' <summary>
    ''' Records the key for stats, restarts the idle timer and lets the menu interpret it. Any
    ''' action the menu sets is handled at once.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_KeyPress(sender, e)
        If menus.action Then menuactions()
    End Sub

    ''' <summary>
    ''' Key-down only shows the matching soft button as pressed: F1 or Escape for A, F2 or Up for B,
    ''' F3 or Down for C, F4 or Enter for D. The action waits for key-up.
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
    ''' Key-up performs the action. The button keys release their soft button, which runs its click.
    ''' Left and Right become menu actions only on rows whose flags allow them.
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
    ''' Full repaint on the Paint event's own surface: background, then frame, then menu.
    ''' </summary>
    Private Sub MenuDataSavedOptionsFilter_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    ''' <summary>
    ''' Stats gathered while the form was open are saved when it closes.
    ''' </summary>
    Private Sub menu_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        stats.save()
    End Sub
#End Region

#Region "Menu Buttons"
    ''' <summary>
    ''' Quitting goes through menuactions, so soft button A closes the form the same way as every
    ''' other quit.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    ''' <summary>
    ''' B and C only move the cursor and redraw, without calling menuactions.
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
    ''' D selects the row under the cursor.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    ''' <summary>
    ''' Only colours the button and restarts the idle timer; the action waits for the release.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' Restores the colour and runs the click. Key-up calls this with Nothing as the mouse event,
    ''' which the click does not use.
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

#End Region

    ''' <summary>
    ''' Redraws the header image and shows it. menuactions turns this timer off while an item is
    ''' handled.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' menus.actionIdleExit is called first, and menuactions then acts on whatever action it
    ''' leaves.
    ''' </summary>
    Private Sub timerIdleExit_Tick(sender As Object, e As EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        menuactions()
    End Sub
 
End Class
