' Edits the syslog filter settings kept in config.syslogopts.filter: filter type, user, start and
' end dates, and the exported and comment flags. Key and soft-button events set menus.action and
' call menuactions, which dispatches on the current item's name, opens a sub-dialog or list
' picker, writes the choice back into config, then calls menuupdate to refresh the shown values
' and redraws. setuptext must run before menuupdate, since it defines the six items whose values
' menuupdate fills in. Two timers run beside this: one redraws the header and one drives idle
' exit, and both are paused while an action is handled.
Imports System.Collections.Generic

Public Class MenuDataSyslogOptionsFilter
    'bitmaps'
    Private headerbitmap As New Bitmap(480, headerheight)
    'stats'
    Private stats As New ADP400.stats.classStatsForm(Me.ToString())
    ''' <summary>
    ''' Graphics used for direct redraws outside Paint (menuactions and the up/down soft buttons);
    ''' it is replaced on every Load.
    ''' </summary>
    Private g As Graphics = Me.CreateGraphics()
    Private WithEvents timerRFID As New Timer
    Private WithEvents timerIdleExit As New Timer
    'stuff'
    Private signed As classconfig.classlogoptions.classfilteroptions.binaryoption = classconfig.classlogoptions.classfilteroptions.binaryoption.all 'all'
    ''' <summary>
    ''' Indexed directly by the exported and comment filter values, so those values must stay in
    ''' 0..2; for example, exported = 2 displays "yes" and 0 displays "show all".
    ''' </summary>
    Private strbinaryoption() As String = New String() {"show all", "no", "yes"}
    Private strmethod As String = "Method"
    Private strbatch As String = "Batch"
    ''' <summary>
    ''' When true, the next KeyUp is swallowed and this flag is cleared, so no soft-button action
    ''' fires for that release.
    ''' </summary>
    Public buttonheld As Boolean

#Region "Menu Housekeeping"
    Private Sub MenuDataSyslogOptionsFilter_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g.Dispose()
        g = Me.CreateGraphics()   'a shown-again form has a new window
        ' setuptext(True) below clears and rebuilds the menu, and it must do so before
        ' screenchanged draws the screen.
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour
        setuptext(True)
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    Sub menuupdate()
        ' The filter type is treated as a bit mask, and only the low eight bits are tested: &H1FF
        ' gives &HFF and shows value 179, while &H0F shows value 180.
        If (config.syslogopts.filter.type And &HFF) = &HFF Then
            menus.item(0).value = lang.values(179)
        Else
            menus.item(0).value = lang.values(180)
        End If
        ' An empty user means no user filter, so it shows the same text as index 0 of the user
        ' picker in menuactions.
        If config.syslogopts.filter.user = "" Then
            menus.item(1).value = lang.values(179)
        Else
            menus.item(1).value = config.syslogopts.filter.user
        End If
        ' Dates are shown in the current date format; an unset date shows value 79 instead.
        If config.syslogopts.filter.startdate_isset() Then
            menus.item(2).value = config.syslogopts.filter.startdate.ToString(config.datetime.currentdateformat())
        Else
            menus.item(2).value = lang.values(79)
        End If
        If config.syslogopts.filter.enddate_isset() Then
            menus.item(3).value = config.syslogopts.filter.enddate.ToString(config.datetime.currentdateformat())
        Else
            menus.item(3).value = lang.values(79)
        End If
        menus.item(4).value = strbinaryoption(config.syslogopts.filter.exported)
        menus.item(5).value = strbinaryoption(config.syslogopts.filter.comment)
    End Sub

    ''' <summary>
    ''' Handles the pending menus.action; it may open modal pickers and dialogs, then either quits
    ''' or refreshes and redraws the menu.
    ''' </summary>
    Sub menuactions()
        'menu local variables'
        Dim showdialog As Boolean
        Dim cancleoption As Boolean = False
        Dim options() As String = {"", lang.keyrefs(9)}
        Dim selectedoption As Integer = 0

        showdialog = False
        ' Both timers are stopped so that no tick (timerIdleExit_Tick also calls menuactions) can
        ' run while a modal list or dialog is open; they are restarted only in the redraw block at
        ' the end.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        ' A disabled item ignores select and left/right, but the quit handling further down still
        ' runs.
        If (menus.item(menus.curpos).flags And classmenu.menuitemflags.disabled) = 0 Then
            'process item selection'
            If (menus.action And classmenu.menuaction.selected) Then
                ' The item names here are the same lang.names entries that setuptext assigns, so
                ' changing a label in one place must be matched in the other.
                Select Case menus.item(menus.curpos).name
                    Case lang.names(199) 'filter type'
                        ' The type travels through the shared filterpass field of the sub-form and
                        ' is read back after ShowDialog, whatever result the dialog returned.
                        MenuDataSyslogOptionsFilterType.filterpass = config.syslogopts.filter.type
                        MenuDataSyslogOptionsFilterType.ShowDialog()
                        config.syslogopts.filter.type = MenuDataSyslogOptionsFilterType.filterpass

                    Case lang.names(160) 'take a look at the user user list'
                        ' Index 0 is the "no filter" entry, so the list positions after it are
                        ' offset by one from the loop below.
                        Dim userlist As List(Of String) = New List(Of String)
                        userlist.Add(lang.values(179))

                        selectedoption = 0

                        ' The loop starts at member 2, so members 0 and 1 are never offered. For
                        ' example, with members 2..4 named A, B, C and the filter set to "B", the
                        ' list is [all, A, B, C] and selectedoption is 2, so the picker opens on
                        ' the current setting. If names are duplicated, the last match wins.
                        For i = 2 To users.member.Count - 1
                            'only currently defined users'
                            userlist.Add(users.member(i).name)
                            'test to see if the current setting matches'
                            If users.member(i).name = config.syslogopts.filter.user Then
                                selectedoption = userlist.Count - 1
                            End If
                        Next
                        ' selectedoption is read afterwards as the chosen list index.
                        alist.autolistfromarray(selectedoption, lang.names(160), userlist.ToArray, False)
                        'has the selection changed?'
                        If alist.action = classalist.actionresult.selected Then
                            ' Picking index 0 stores an empty string, which clears the user
                            ' filter.
                            If selectedoption = 0 Then
                                config.syslogopts.filter.user = ""
                            Else
                                config.syslogopts.filter.user = userlist.Item(selectedoption)
                            End If
                        End If

                    Case lang.names(374) 'start date'
                        'sort the auto list'
                        If config.syslogopts.filter.startdate_isset = False Then
                            showdialog = True
                            cancleoption = True
                            config.syslogopts.filter.startdate = Now
                        Else
                            ' This builds a two-entry list. Entry 0 shows the current date and
                            ' leads to editing it; entry 1 (keyref 9) clears the date through
                            ' filterdate_clear.
                            options(0) = lang.keyrefs(27) + " " + config.syslogopts.filter.startdate.ToString(config.datetime.dateformatstring(0))
                            alist.autolistfromarray(selectedoption, lang.names(374), options, False)
                            'has the selection changed?'
                            If alist.action = classalist.actionresult.selected Then
                                If selectedoption = 0 Then
                                    showdialog = True
                                Else
                                    config.syslogopts.filter.startdate = config.syslogopts.filter.filterdate_clear
                                End If
                            End If
                        End If
                        If showdialog Then
                            ' Cancel clears the date only when it was unset on entry. Cancelling
                            ' an edit of an existing date does not clear it.
                            If datetimein.showdialog(menus.title, lang.names(374), config.syslogopts.filter.startdate, "", True) = Windows.Forms.DialogResult.Cancel Then
                                If cancleoption Then
                                    config.syslogopts.filter.startdate = config.syslogopts.filter.filterdate_clear
                                End If
                            End If
                        End If

                    Case lang.names(375) 'end date'
                        'sort the auto list'
                        If config.syslogopts.filter.enddate_isset = False Then
                            config.syslogopts.filter.enddate = Now
                            showdialog = True
                            cancleoption = True
                        Else
                            options(0) = lang.keyrefs(27) + " " + config.syslogopts.filter.enddate.ToString(config.datetime.dateformatstring(0))
                            alist.autolistfromarray(selectedoption, lang.names(375), options, False)
                            'has the selection changed?'
                            If alist.action = classalist.actionresult.selected Then
                                If selectedoption = 0 Then
                                    showdialog = True
                                Else
                                    config.syslogopts.filter.enddate = config.syslogopts.filter.filterdate_clear
                                End If
                            End If
                        End If
                        If showdialog Then
                            If datetimein.showdialog(menus.title, lang.names(375), config.syslogopts.filter.enddate, "", True) = Windows.Forms.DialogResult.Cancel Then
                                If cancleoption Then
                                    config.syslogopts.filter.enddate = config.syslogopts.filter.filterdate_clear
                                End If
                            End If
                        End If

                    Case lang.names(376) 'exported'
                        ' The stored value is passed straight in as the list index, and
                        ' alist.action is not checked afterwards, unlike in the user case.
                        alist.autolistfromarray(config.syslogopts.filter.exported, lang.names(376), strbinaryoption, False, False)

                    Case lang.names(379) 'comment'
                        alist.autolistfromarray(config.syslogopts.filter.comment, lang.names(379), strbinaryoption, False, False)
                End Select
                ' The values are refreshed after any selection, so the menu reflects what was
                ' written to config.
                menuupdate()
                menus.action = classmenu.menuaction.none
            ElseIf (menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right)) Then
                Select Case menus.item(menus.curpos).name
                End Select
                menus.action = classmenu.menuaction.none
            End If
        End If

        'process menu actions'
        If (menus.action And classmenu.menuaction.quit) Or menus.quittomeasurementdisplay Then
            ' The action is forced to quit so that the redraw block below is skipped. The Cancel
            ' DialogResult then ends the modal form.
            menus.action = classmenu.menuaction.quit
            MyBase.DialogResult = Windows.Forms.DialogResult.Cancel
        End If

        'update display'
        If menus.action <> classmenu.menuaction.quit Then
            'setup the format for the main text area'
            setuptext()
            'refresh the display'
            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            ' This draws with the form's stored Graphics rather than waiting for a Paint event.
            menus.drawmenu(g)
            timerUpdateHeader.Enabled = True
            'setup the sleep timout'
            menus.kickIdleExit(timerIdleExit)
        End If
    End Sub

    ''' <summary>
    ''' When init is true, the menu is cleared first; the labels, title and count are set again on
    ''' every call.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)
        'only do init level set up together as method pointers must be up.'
        If init Then menus.clear(True)

        'setup the menu'
        menus.title = lang.names(196) + " " + lang.names(378)
        menus.item(0).setup(lang.names(199), 1, "")
        menus.item(1).setup(lang.names(160), 1, "")
        menus.item(2).setup(lang.names(374), 1, "")
        menus.item(3).setup(lang.names(375), 1, "")
        menus.item(4).setup(lang.names(376), 1, "")
        menus.item(5).setup(lang.names(379), 1, "")
        ' The count limits navigation and drawing to these six items, which match indexes 0..5 in
        ' menuupdate.
        menus.count = 6
        'setup lang'
        labTitle.Font = stdfont
        labTitle.Text = menus.title
        'kick screen update and reset key held'
        menuupdate()
    End Sub

    ''' <summary>
    ''' menus.Menu_KeyPress may set an action, and any nonzero action is handled at once.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_KeyPress(sender, e)
        If menus.action Then menuactions()
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        menus.kickIdleExit(timerIdleExit)
        ' Key presses only show the pressed button colour through MouseDown. The matching MouseUp
        ' in menu_KeyUp performs the action, so actions fire on release.
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape : picboxSoftA_MouseDown(sender, Nothing)
            Case Keys.F2, Keys.Up : picboxSoftB_MouseDown(sender, Nothing)
            Case Keys.F3, Keys.Down : picboxSoftC_MouseDown(sender, Nothing)
            Case Keys.F4, Keys.Enter : picboxSoftD_MouseDown(sender, Nothing)
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        If buttonheld = False Then
            stats.recordkey(e.KeyCode, ADP400.stats.statskeyheld.notheld)
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape : picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.F2, Keys.Up : picboxSoftB_MouseUp(sender, Nothing)
                Case Keys.F3, Keys.Down : picboxSoftC_MouseUp(sender, Nothing)
                Case Keys.F4, Keys.Enter : picboxSoftD_MouseUp(sender, Nothing)
                Case Keys.Left
                    ' Left and right act only when the current item's flags allow them; otherwise
                    ' the key is ignored.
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
    ''' A full repaint clears the form to the background colour, then draws the frame and the menu.
    ''' </summary>
    Private Sub MenuDataSyslogOptionsFilter_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub

    Private Sub menu_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' Key statistics gathered during the session are saved when the form closes.
        stats.save()
    End Sub
#End Region

#Region "Menu Buttons"
    ''' <summary>
    ''' The soft-button click handlers have no Handles clause; they run only from the matching
    ''' MouseUp, which is also reached from menu_KeyUp.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        ' Moving the cursor only redraws the menu and does not go through menuactions, so the
        ' timers keep running.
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

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        ' Pressing the button only changes its colour; the action waits for MouseUp.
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

#End Region

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' The header bitmap is redrawn and reassigned to the picture box on each tick while the
        ' timer is enabled.
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub timerIdleExit_Tick(sender As Object, e As EventArgs) Handles timerIdleExit.Tick
        ' menus.actionIdleExit runs first, so that menuactions then handles whatever action it
        ' leaves set.
        menus.actionIdleExit()
        menuactions()
    End Sub
 
End Class
