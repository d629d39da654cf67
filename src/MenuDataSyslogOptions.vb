''' <summary>
''' Menu screen for the syslog options: sort order, filter, an output choice, and view, export and
''' clear actions. On load it copies config.syslogopts into a backup, builds six menu items in the
''' shared menus object and starts the header and idle timers. Keys, the four soft-key picture boxes
''' and the idle timer all put an action into menus.action and call menuactions, which pauses the
''' timers, handles the action, then either redraws or quits. On quit the options are compared with
''' the backup and saved only if they changed. The form closes with DialogResult.Cancel, and the
''' public flags record what was chosen.
''' </summary>
Public Class MenuDataSyslogOptions
    ''' <summary>
    ''' Header image, 480 wide; screenchanged and timerUpdateHeader_Tick draw into it.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    Dim stats As New stats.classStatsForm(Me.ToString)

    ''' <summary>
    ''' Graphics for drawing the menu outside Paint; it is recreated in Load and disposed when the
    ''' form is disposed.
    ''' </summary>
    Dim g As Graphics = Me.CreateGraphics
    ''' <summary>
    ''' WithEvents lets timerIdleExit_Tick handle its ticks; menus.setupIdleExit and kickIdleExit
    ''' drive it.
    ''' </summary>
    Private WithEvents timerIdleExit As New Timer

    Private Const ORDERNEWFIRST As Boolean = False
    Private Const ORDEROLDFIRST As Boolean = True
    ''' <summary>
    ''' Display text for the order setting, indexed by config.syslogopts.filter.order (0 or 1), so
    ''' index 0 holds lang.values(111) and index 1 holds lang.values(110).
    ''' </summary>
    Private ordertext(1) As String

    ''' <summary>
    ''' Snapshot of config.syslogopts taken in Load; the quit path compares against it to decide
    ''' whether to save.
    ''' </summary>
    Private backupsyslogopt As New classconfig.classlogoptions(config.syslogopts.name)

    Public filter As Long
    Public order As Integer

    ''' <summary>
    ''' Outcome flags, cleared in Load; menuactions sets one of them before quitting so the result
    ''' is readable after the dialog closes.
    ''' </summary>
    Public viewevent As Boolean
    Public allowexport As Boolean
    Public allowviewevent As Boolean
    Public exportdata As Boolean
    Public cleardata As Boolean
    Public repopulatelist As Boolean = False

    ''' <summary>
    ''' When True the next KeyUp is swallowed and the flag cleared instead of acting on the key.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub MenuDataSyslogOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The Graphics made at construction belongs to the old window, so it is replaced here.
        g.Dispose()
        g = Me.CreateGraphics   'a shown-again form has a new window
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        BackColor = backgroundcolour

        ordertext(0) = lang.values(111)
        ordertext(1) = lang.values(110)
        viewevent = False
        repopulatelist = False
        exportdata = False
        cleardata = False

        ' The backup has to be taken before any edit, or the quit-time comparison would miss
        ' changes.
        config.syslogopts.copycontents(backupsyslogopt)

        ' Each showing starts with the cursor and scroll at the first item.
        menus.curpos = 0
        menus.toppos = 0

        setuptext(True)
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)

        timerUpdateHeader.Enabled = True

        menus.setupIdleExit(timerIdleExit, 0)

    End Sub

    ''' <summary>
    ''' Fills the value column from the current config. For example order 1 shows ordertext(1), and
    ''' the filter item shows lang.values(3) when filtering is on and lang.values(2) when it is off.
    ''' </summary>
    Public Sub menuupdate()
        menus.item(1).value = ordertext(config.syslogopts.filter.order)

        If config.syslogopts.filter.isfiltered = True Then
            menus.item(2).value = lang.values(3)
        Else
            menus.item(2).value = lang.values(2)
        End If

        menus.item(3).value = config.syslogopts.outputstr

        If allowviewevent = False Then
            ' Flag 4 makes menuactions skip the item, so View can't be chosen when allowviewevent
            ' is False.
            menus.item(0).flags = 4
        End If
    End Sub

    ''' <summary>
    ''' Central dispatcher for every action. Both timers are stopped first. They are restarted only
    ''' on the path that keeps the menu open, and stay stopped when the menu quits or returns early
    ''' on dma.
    ''' </summary>
    Public Sub menuactions()
        Dim utilities As New classmenu

        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        ' Items with flag 4 get no handling, but the quit and redraw steps below still run.
        If (menus.item(menus.curpos).flags And 4) = 0 Then
            If (menus.action And classmenu.menuaction.selected) <> 0 Then

                ' Items are matched by their displayed names, so these cases must use the same
                ' lang entries as setuptext.
                Select Case menus.item(menus.curpos).name
                    Case lang.names(241)
                        viewevent = True
                        menus.action = classmenu.menuaction.quit
                    Case lang.names(203)

                        'neworderfirst 0, oldeorderfirst 1
                        With config.syslogopts.filter
                            ' Shows ordertext as a choice list for the order setting; action none
                            ' keeps the menu open and redraws it.
                            alist.autolistfromarray(.order, menus.item(menus.curpos).name, ordertext, False, False)
                        End With
                        menus.action = classmenu.menuaction.none

                    Case lang.names(204)
                        ' The filter is snapshotted before the filter dialog. If the dialog
                        ' changed anything, the menu quits, which leads to the comparison with the
                        ' load-time backup.
                        Dim backupfiltersettings As New classconfig.classlogoptions.classfilteroptions
                        config.syslogopts.filter.copycontents(backupfiltersettings)

                        MenuDataSyslogOptionsFilter.ShowDialog()

                        If config.syslogopts.filter.different(backupfiltersettings, True) = True Then
                            menus.action = classmenu.menuaction.quit
                        Else
                            menus.action = classmenu.menuaction.none
                        End If

                    Case lang.names(367)
                        ' Only a popup result of 4 sets exportdata and quits; any other result
                        ' leaves the menu open.
                        If msgpopup.showdialog(menus.item(menus.curpos).name, _
                                    lang.dialogsnext(605, 2), _
                                    lang.keyrefsmuli(0, 0, 18, 19), 4, False, False, False, False, False, False, False) = 4 Then
                            exportdata = True
                            menus.action = classmenu.menuaction.quit
                        Else
                            menus.action = classmenu.menuaction.none
                        End If
                    Case lang.names(368)
                        ' The export dialog is given the title and the live syslogopts object
                        ' before it opens modally.
                        MenuDataSavedOptionsExport.title = lang.names(368)
                        MenuDataSavedOptionsExport.exportoptions = config.syslogopts

                        MenuDataSavedOptionsExport.ShowDialog()
                        menus.action = classmenu.menuaction.none

                    Case lang.keyrefs(9)
                        ' Same confirm pattern as above: only a result of 4 sets cleardata and
                        ' quits.
                        If msgpopup.showdialog(menus.item(menus.curpos).name, _
                                    lang.dialogsnext(608, 2), _
                                    lang.keyrefsmuli(1, 0, 18, 19), 4, False, False, False, False, False, False, False) = 4 Then
                            cleardata = True
                            menus.action = classmenu.menuaction.quit
                        Else
                            menus.action = classmenu.menuaction.none
                        End If

                End Select
            ElseIf (menus.action And 12) <> 0 Then
                Select Case menus.item(menus.curpos).name
                    Case lang.names(203)
                        With config.syslogopts.filter
                            menus.togglesetting(.order, 0, 1, menus.action)
                        End With
                End Select
                menus.action = classmenu.menuaction.none
            End If
        End If

        ' A dma action leaves at once, with no redraw, no save and the timers still stopped.
        If (menus.action And classmenu.menuaction.dma) <> 0 Then
            Exit Sub
        End If

        ' A global quittomeasurementdisplay request closes this menu too, even when the user
        ' didn't ask to quit.
        If (((menus.action And classmenu.menuaction.quit) <> 0) Or menus.quittomeasurementdisplay) Then

            menus.action = classmenu.menuaction.quit

            ' Saves only when something differs from the load-time backup, and sets repopulatelist
            ' so the list is rebuilt only after a real change.
            If config.syslogopts.different(backupsyslogopt) = True Then
                config.syslogopts.save(False)
                repopulatelist = True
            End If

            timerUpdateHeader.Enabled = False

            ' Every exit uses Cancel; the real result is in the public flags.
            DialogResult = System.Windows.Forms.DialogResult.Cancel

        Else
            ' The menu stays open, so its items and values are rebuilt and redrawn and the timers
            ' restarted.
            setuptext()

            menuupdate()
            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            menus.drawmenu(g)

            timerUpdateHeader.Enabled = True
            menus.kickIdleExit(timerIdleExit)
        End If

    End Sub

    ''' <summary>
    ''' Defines the six items. init clears the menu first, as in Load. Later calls reuse the
    ''' existing items. Resets repopulatelist and exportdata but leaves viewevent and cleardata as
    ''' they are.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        If init <> False Then
            menus.clear(True)
        End If

        menus.title = lang.names(202)
        menus.item(0).setup(lang.names(241), 0, "")
        menus.item(1).setup(lang.names(203), 3, "")
        menus.item(2).setup(lang.names(204), 1, "")
        menus.item(3).setup(lang.names(367), 1, "")
        menus.item(4).setup(lang.names(368), 0, "")
        menus.item(5).setup(lang.keyrefs(9), 0, "")

        ' The count must match the items set up above, item(0) to item(5).
        menus.count = 6

        ordertext(0) = lang.values(111)
        ordertext(1) = lang.values(110)
        repopulatelist = False
        exportdata = False

        labTitle.Text = menus.title

        menuupdate()
    End Sub

#Region "menu control"
    ''' <summary>
    ''' Records the key, resets the idle countdown and lets menus turn the key into an action;
    ''' menuactions runs only when an action was produced.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_KeyPress(sender, e)
        If menus.action <> classmenu.menuaction.none Then
            menuactions()
        End If
    End Sub

    ''' <summary>
    ''' Key down only gives visual feedback through the soft-key MouseDown handlers, which change
    ''' the colour; the action happens on key up.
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
    ''' Keys mirror the soft keys. Left and Right act only on items with flag 2, and they send left
    ''' or right straight into menuactions.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If buttonheld = False Then

            stats.recordkey(e.KeyCode, ADP400.stats.statskeyheld.notheld)

            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape   'escape or softkeyA
                    picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.F2, Keys.Up   'up or  softkeyB
                    picboxSoftB_MouseUp(sender, Nothing)
                Case Keys.F3, Keys.Down   'down or softkeyC
                    picboxSoftC_MouseUp(sender, Nothing)
                Case Keys.F4, Keys.Enter  'return or softkeyD
                    picboxSoftD_MouseUp(sender, Nothing)
                Case Keys.Left   'left
                    If (menus.item(menus.curpos).flags And 2) <> 0 Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right   'right
                    If (menus.item(menus.curpos).flags And 2) <> 0 Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            ' Swallows this release and re-arms normal key handling.
            buttonheld = False
        End If
    End Sub
#End Region

#Region "Form"

#Region "Components"
    ''' <summary>
    ''' Full repaint: background, frame, then the menu items on the paint Graphics.
    ''' </summary>
    Private Sub MenuDataSyslogOptions_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(Me.BackColor)

        drawmenuframe(e.Graphics, True)

        menus.drawmenu(e.Graphics)
    End Sub

    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' Saves the key statistics collected by this form's stats object.
        stats.save()
    End Sub

    Private Sub menu_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Soft key A quits through menuactions, so a changed configuration is saved on the way out.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    ''' <summary>
    ''' Moves the cursor up and redraws without calling menuactions, so the timers and header are
    ''' left alone.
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
    ''' Soft key D selects the highlighted item.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    '---------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' event to handle the button down event for this picture box
    ''' </summary>
    ''' <param name="sender">calling object</param>
    ''' <param name="e">mouse event object</param>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)

        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub


    '---------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' event to handle the button up event for this picture box
    ''' </summary>
    ''' <param name="sender">calling object</param>
    ''' <param name="e">mouse event object</param>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP

        ' These Click subs have no Handles clause; the MouseUp handlers and the key-up mapping are
        ' what call them.
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Labels the button with lang.keyrefs(1); the other soft keys use keyrefs 6, 7 and 8.
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub

    '---------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' event to handle the button down event for this picture box
    ''' </summary>
    ''' <param name="sender">calling object</param>
    ''' <param name="e">mouse event object</param>
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        menus.kickIdleExit(timerIdleExit)

        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub


    '---------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' event to handle the button up event for this picture box
    ''' </summary>
    ''' <param name="sender">calling object</param>
    ''' <param name="e">mouse event object</param>
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP

        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub


    '---------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' event to handle the button down event for this picture box
    ''' </summary>
    ''' <param name="sender">calling object</param>
    ''' <param name="e">mouse event object</param>
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        menus.kickIdleExit(timerIdleExit)

        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub


    '---------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' event to handle the button up event for this picture box
    ''' </summary>
    ''' <param name="sender">calling object</param>
    ''' <param name="e">mouse event object</param>
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP

        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    '---------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' event to handle the button down event for this picture box
    ''' </summary>
    ''' <param name="sender">calling object</param>
    ''' <param name="e">mouse event object</param>
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        menus.kickIdleExit(timerIdleExit)

        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub


    '---------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' event to handle the button up event for this picture box
    ''' </summary>
    ''' <param name="sender">calling object</param>
    ''' <param name="e">mouse event object</param>
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP

        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

#End Region

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redraws the header into the shared bitmap on each tick while the timer is enabled;
        ' menuactions stops it during actions and on quit.
        drawHeader(headerbitmap, menus.title, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        ' actionIdleExit sets an action in menus, which menuactions then handles just like user
        ' input.
        menus.actionIdleExit()
        menuactions()
    End Sub

#End Region

End Class
