''' <summary>
''' Presents a soft-key menu of options for saved results and reports what the user chose through
''' public flags rather than through the dialog result. Load resets those flags, snapshots the
''' saved-results options into backupsavedresultsopts and builds the items with setuptext and
''' menuupdate. Keys, the four soft buttons and the idle timer all feed globals.menus.action, and
''' menuactions dispatches on it by matching the current item's name. On quit, the options are
''' compared with the snapshot and saved only if they changed, which also sets repopulatelist, and
''' the form closes with DialogResult.Cancel. globals.menus (curpos, action, items) is state shared
''' with the other menu forms.
''' </summary>
Public Class MenuDataSavedOptions

    ''' <summary>
    ''' Header image, 480 wide and globals.headerheight high, redrawn by screenchanged and on every
    ''' timerUpdateHeader tick.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, globals.headerheight)
    ''' <summary>
    ''' Collects key press statistics under this form's name; written out when the form closes.
    ''' </summary>
    Private stats As New stats.classStatsForm(Me.ToString)
    ''' <summary>
    ''' Drawing surface for menu redraws outside Paint; recreated on Load and on VisibleChanged, and
    ''' disposed on Closed.
    ''' </summary>
    Private g As Graphics = Me.CreateGraphics

    ''' <summary>
    ''' Configured in Load and kicked by each key or button; its tick drives an idle exit through
    ''' menuactions.
    ''' </summary>
    Private WithEvents timerIdleExit As New System.Windows.Forms.Timer

    ''' <summary>
    ''' Passed to autolistfromarray; filter.order itself indexes ordertext, so only 0 and 1 are
    ''' valid.
    ''' </summary>
    Const ORDERNEWFIRST As Boolean = False
    Const ORDEROLDFIRST As Boolean = True

    ''' <summary>
    ''' Display text for the two sort orders, indexed by filter.order; refilled from the language
    ''' table in Load and setuptext so it follows language changes.
    ''' </summary>
    Dim ordertext(1) As String
    ''' <summary>
    ''' Snapshot of the saved-results options taken in Load; the quit path compares against it to
    ''' decide whether to save.
    ''' </summary>
    Private backupsavedresultsopts As New classconfig.classlogoptions(globals.config.savedresultsopts.name)
    ''' <summary>
    ''' Not assigned in this form; when False, menuupdate sets item 0's flags to 4, so menuactions
    ''' ignores selecting view event.
    ''' </summary>
    Public allowviewevent As Boolean
    Public filter As Long           'listed codes to include in list (bitmask)
    Public order As Integer         'order to list in.
    Public viewevent As Boolean     ' view current event
    Public exportdata As Boolean    'do data exports
    Public cleardata As Boolean     'clear data
    ''' <summary>
    ''' Set True only on quit, and only when the options differ from the Load snapshot.
    ''' </summary>
    Public repopulatelist As Boolean = False    'do we repopulate our log event list

    ''' <summary>
    ''' Not set here; when True, the next KeyUp is swallowed and the flag is cleared.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub MenuDataSavedOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g = Me.CreateGraphics   'a shown-again form has a new window

        globals.layoutstdobjection(Me.picboxSoftA, Me.picboxSoftB, Me.picboxSoftC, Me.picboxSoftD, Me.labTitle, Me.picboxHeaderInfo)
        BackColor = globals.backgroundcolour

        ordertext(0) = globals.lang.values(111)
        ordertext(1) = globals.lang.values(110)

        ' A reshown form keeps its field values, so the outcome flags must be cleared before each
        ' use.
        viewevent = False
        repopulatelist = False
        exportdata = False
        cleardata = False

        ' Taken before any item can change the options, so the quit comparison sees every edit
        ' made during this visit.
        globals.config.savedresultsopts.copycontents(backupsavedresultsopts)

        ' Start with the cursor and scroll position on the first item.
        globals.menus.curpos = 0
        globals.menus.toppos = 0
        ' True clears the menu before the items are rebuilt.
        setuptext(True)
        colourandconnect.screenchanged(Me.picboxHeaderInfo, headerbitmap, Me.labTitle, True, False)
        timerUpdateHeader.Enabled = True
        globals.menus.setupIdleExit(Me.timerIdleExit, 0)
    End Sub

    ''' <summary>
    ''' Fills each item's value text from the current config; called after each setuptext, so values
    ''' track edits. For example, filter.order = 1 shows ordertext(1), which is lang.values(110).
    ''' </summary>
    Sub menuupdate()
        globals.menus.item(1).value = ordertext(globals.config.savedresultsopts.filter.order)        'up down.

        If globals.config.savedresultsopts.filter.isfiltered Then
            globals.menus.item(2).value = globals.lang.values(3)        'on
        Else
            globals.menus.item(2).value = globals.lang.values(2)        'off
        End If

        ' Assigns rather than adds, so item 0's flags become exactly 4 and its selection is
        ' skipped.
        If allowviewevent = False Then
            globals.menus.item(0).flags = 4
        End If

        ' The printer name is offset from language value 115 by logprinter; logprinter = 2 shows
        ' values(117).
        globals.menus.item(3).value = globals.lang.values(115 + globals.config.record.logprinter)
        globals.menus.item(4).value = globals.config.savedresultsopts.outputstr
    End Sub

    ''' <summary>
    ''' Central dispatcher for every input path. It acts on the current item only if flag 4 is
    ''' clear, then either closes the form on quit or rebuilds and redraws the menu.
    ''' </summary>
    Sub menuactions()
        Dim s As String
        Dim tempmenu As New classmenu       'used for temp menus

        ' Both timers are stopped while an action runs, including any modal dialog, and are
        ' restarted only on the non-quit path below.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
        ' Items carrying flag 4 do nothing, but the quit check below still runs.
        If (globals.menus.item(globals.menus.curpos).flags And 4) = 0 Then

            If globals.menus.action And classmenu.menuaction.selected Then      'act on press release
                s = globals.menus.item(globals.menus.curpos).name
                ' Items are identified by their language names, the same entries setuptext
                ' assigns, so the two places must stay in step.
                Select Case s

                    Case globals.lang.names(427)                    'view event
                        viewevent = True
                        globals.menus.action = classmenu.menuaction.quit

                    Case globals.lang.names(203)                    'order
                        ' Lets the user pick one of the two ordertext entries for filter.order.
                        globals.alist.autolistfromarray(globals.config.savedresultsopts.filter.order, globals.menus.item(globals.menus.curpos).name, ordertext, ORDERNEWFIRST, False)
                        globals.menus.action = classmenu.menuaction.none


                    Case globals.lang.names(204)                    'filter
                        ' A copy of the filter is taken before the dialog so its changes can be
                        ' detected afterwards.
                        Dim backupfilter As New classconfig.classlogoptions.classfilteroptions
                        globals.config.savedresultsopts.filter.copycontents(backupfilter)

                        MenuDataSavedOptionsFilter.ShowDialog()
                        ' A changed filter forces a quit, so the comparison on exit saves it and
                        ' sets repopulatelist.
                        If globals.config.savedresultsopts.filter.different(backupfilter, True) Then
                            globals.menus.action = classmenu.menuaction.quit
                        Else
                            globals.menus.action = classmenu.menuaction.none
                        End If

                    Case globals.lang.names(366)                    'select printer
                        globals.selectprinter(globals.config.record.logprinter, globals.config.record.logprinteripaddress, globals.lang.names(273), False)
                        ' The printer choice lives in the record config, outside the snapshot
                        ' comparison, so it is saved here straight away.
                        globals.config.record.save()
                        globals.menus.action = classmenu.menuaction.none

                    Case globals.lang.names(367)    'export
                        ' Only a popup return of 4 sets exportdata and quits; any other return
                        ' leaves the menu open.
                        Select Case globals.msgpopup.showdialog(globals.menus.item(globals.menus.curpos).name, globals.lang.dialogsnext(605, 2), globals.lang.keyrefsmuli(New Integer() {0, 0, 18, 19}), 4, False, False, False, False, False, False, False)
                            Case 4
                                exportdata = True
                                globals.menus.action = classmenu.menuaction.quit

                            Case Else
                                globals.menus.action = classmenu.menuaction.none
                        End Select
                    Case globals.lang.names(368)                    'options
                        MenuDataSavedOptionsExport.title = globals.menus.title
                        ' The export dialog receives the live savedresultsopts object together
                        ' with the current title.
                        MenuDataSavedOptionsExport.exportoptions = globals.config.savedresultsopts
                        MenuDataSavedOptionsExport.ShowDialog()
                        globals.menus.action = classmenu.menuaction.none
                    Case globals.lang.keyrefs(9)    'clear

                        ' Same confirmation pattern as export: only a return of 4 sets cleardata
                        ' and closes the form.
                        Select Case globals.msgpopup.showdialog(globals.menus.item(globals.menus.curpos).name, globals.lang.dialogsnext(608, 2), globals.lang.keyrefsmuli(New Integer() {1, 0, 18, 19}), 4, False, False, False, False, False, False, False)
                            Case 4
                                cleardata = True
                                globals.menus.action = classmenu.menuaction.quit

                            Case Else
                                globals.menus.action = classmenu.menuaction.none
                        End Select

                End Select
            ElseIf globals.menus.action And (classmenu.menuaction.right Or classmenu.menuaction.left) Then  'act on keypress when held down

                ' Left and right only change the sort order; other items ignore them.
                Select Case globals.menus.item(globals.menus.curpos).name

                    Case globals.lang.names(203)            'order
                        ' Steps filter.order within 0 to 1 in the direction of the action.
                        globals.menus.togglesetting(globals.config.savedresultsopts.filter.order, 0, 1, globals.menus.action)

                End Select
                ' Cleared so the quit test below cannot fire from a left or right action.
                globals.menus.action = classmenu.menuaction.none

            End If      'act on press release
        End If

        ' Returns without redrawing and without restarting either timer.
        If globals.menus.action And classmenu.menuaction.dma Then Exit Sub      'switch over to dma auto check?

        ' Closes on an explicit quit or when the menu system asks for a return to the measurement
        ' display.
        If (globals.menus.action And classmenu.menuaction.quit) <> 0 Or globals.menus.quittomeasurementdisplay Then

            globals.menus.action = classmenu.menuaction.quit
            ' Saving only on a real difference avoids a rewrite and an unneeded list rebuild when
            ' nothing changed.
            If globals.config.savedresultsopts.different(backupsavedresultsopts) Then
                globals.config.savedresultsopts.save(False)
                repopulatelist = True
            End If


            timerUpdateHeader.Enabled = False
            ' Cancel is always returned; the outcome is carried in viewevent, exportdata,
            ' cleardata and repopulatelist.
            Me.DialogResult = Windows.Forms.DialogResult.Cancel

        Else
            ' Rebuilding on every pass refreshes item names, rights flags and values before
            ' redrawing with g.
            Me.setuptext()
            Me.menuupdate()
            colourandconnect.screenchanged(Me.picboxHeaderInfo, headerbitmap, Me.labTitle, True, False)
            globals.menus.drawmenu(g)
            timerUpdateHeader.Enabled = True
            globals.menus.kickIdleExit(Me.timerIdleExit)
        End If

    End Sub

    ''' <summary>
    ''' Defines the seven items and their order, which menuupdate's item indexes depend on; init
    ''' also clears the menu first.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)
        If init Then globals.menus.clear(True)
        globals.menus.title = globals.lang.names(249)
        globals.menus.item(0).setup(globals.lang.names(427), 0, "")                         'view existing
        globals.menus.item(1).setup(globals.lang.names(203), 3, "")                         'sort order
        globals.menus.item(2).setup(globals.lang.names(204), 1, "")                         'filter type
        globals.menus.item(3).setup(globals.lang.names(366), 1, "")                         'select printer
        globals.menus.item(4).setup(globals.lang.names(367), 1, "")                         'export
        globals.menus.item(5).setup(globals.lang.names(368), 0, "")                         'export options
        globals.menus.item(6).setup(globals.lang.keyrefs(9), 0, "")            'clear data

        globals.menus.count = 7

        ordertext(0) = globals.lang.values(111)
        ordertext(1) = globals.lang.values(110)

        ' Users without DATA rights get flag 4 added to the printer, export, export options and
        ' clear items, and also to the filter item when their approval level is 1 or less.
        If (globals.users.loggedinuser.rights() And classusers.enumrights.DATA) = 0 Then
            'see if can view log  extension
            If globals.users.loggedinuser.returnApprovalLevel() <= 1 Then globals.menus.item(2).flags += 4

            'see if can do export
            globals.menus.item(3).flags += 4
            globals.menus.item(4).flags += 4
            globals.menus.item(5).flags += 4

            globals.menus.item(6).flags += 4

        End If

        ' Only these two flags are reset here; viewevent and cleardata are reset only in Load.
        repopulatelist = False
        exportdata = False
        labTitle.Text = globals.menus.title
        Me.menuupdate()
    End Sub
    ''' <summary>
    ''' Records the key, then lets the menu translate the character into an action; any nonzero
    ''' action is dispatched.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)
        globals.menus.kickIdleExit(Me.timerIdleExit)
        globals.menus.Menu_KeyPress(sender, e)
        If globals.menus.action Then
            menuactions()
        End If
    End Sub

    ''' <summary>
    ''' Gives key presses the same pressed-button colour as mouse presses; the action itself runs on
    ''' KeyUp.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        globals.menus.kickIdleExit(Me.timerIdleExit)
        Dim keycode As Keys = e.KeyCode

        Select Case keycode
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

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp     'select

        ' When buttonheld is set, this release is consumed only to clear the flag.
        If buttonheld = False Then
            stats.recordkey(e.KeyCode, ADP400.stats.statskeyheld.notheld)
            Dim keycode As Keys = e.KeyCode

            Select Case keycode
                Case Keys.F1, Keys.Escape

                    picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.F2, Keys.Up

                    picboxSoftB_MouseUp(sender, Nothing)
                Case Keys.F3, Keys.Down

                    picboxSoftC_MouseUp(sender, Nothing)
                Case Keys.F4, Keys.Enter

                    picboxSoftD_MouseUp(sender, Nothing)

                ' Left and right act only on items flagged as having a value.
                Case Keys.Left

                    'item had value set...
                    If globals.menus.item(globals.menus.curpos).flags And classmenu.menuitemflags.hasvalue Then
                        globals.menus.action = classmenu.menuaction.left
                        menuactions()
                    End If

                Case Keys.Right
                    'item had value set...
                    If globals.menus.item(globals.menus.curpos).flags And classmenu.menuitemflags.hasvalue Then
                        globals.menus.action = classmenu.menuaction.right
                        menuactions()
                    End If


            End Select
        Else
            buttonheld = False
        End If

    End Sub

    ''' <summary>
    ''' A full repaint clears the background, then draws the frame and the menu.
    ''' </summary>
    Private Sub MenuDataSavedOptions_Paint(ByVal sender As Object, _
       ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(Me.BackColor)
        globals.drawmenuframe(e.Graphics, True)
        globals.menus.drawmenu(e.Graphics)

    End Sub

    Private Sub menu_Closed(ByVal sender As Object, _
        ByVal e As System.EventArgs) Handles MyBase.Closed
        ' Statistics are saved and g is released; VisibleChanged recreates g if the form is shown
        ' again.
        stats.save()
        If g IsNot Nothing Then
            g.Dispose()
            g = Nothing
        End If
    End Sub

    Private Sub menu_VisibleChanged(ByVal sender As Object, _
        ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        If Me.Visible AndAlso g Is Nothing Then g = Me.CreateGraphics
    End Sub

    ''' <summary>
    ''' These Click handlers have no Handles clause and are reached through the MouseUp handlers, so
    ''' key-up and mouse-up share one path.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Soft key A acts as back: a quit action takes the save-if-changed path.
        globals.menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        globals.menus.kickIdleExit(Me.timerIdleExit)
        ' Cursor moves bypass menuactions and only redraw, so no timers are stopped.
        globals.menus.Menu_Up()
        globals.menus.drawmenu(g)
    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        globals.menus.kickIdleExit(Me.timerIdleExit)
        globals.menus.Menu_Down()
        globals.menus.drawmenu(g)
    End Sub
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Soft key D selects the current item.
        globals.menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        globals.menus.kickIdleExit(Me.timerIdleExit)
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
    End Sub
    ''' <summary>
    ''' The button colour is restored before the click so the release shows even when a dialog
    ''' opens.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, _
       ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' The four soft-key labels come from language key references 1, 6, 7 and 8.
        globals.drawbutton(globals.lang.keyrefs(1), e.Graphics, picboxSoftA, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        globals.menus.kickIdleExit(Me.timerIdleExit)
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN

    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)

    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, _
      ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        globals.drawbutton(globals.lang.keyrefs(6), e.Graphics, picboxSoftB, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        globals.menus.kickIdleExit(Me.timerIdleExit)
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN

    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, _
 ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        globals.drawbutton(globals.lang.keyrefs(7), e.Graphics, picboxSoftC, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        globals.menus.kickIdleExit(Me.timerIdleExit)
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN

    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)

    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, _
    ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        globals.drawbutton(globals.lang.keyrefs(8), e.Graphics, picboxSoftD, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    ''' <summary>
    ''' Redraws the header with the current title on every tick; reassigning Image shows the new
    ''' bitmap.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        colourandconnect.drawHeader(Me.headerbitmap, globals.menus.title, False, False)
        Me.picboxHeaderInfo.Image = headerbitmap
    End Sub
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        ' The menu system sets the idle action first, and menuactions then handles it like any
        ' other input.
        globals.menus.actionIdleExit()
        menuactions()
    End Sub
End Class
