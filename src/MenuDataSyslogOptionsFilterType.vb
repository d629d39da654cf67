' Shows a seven-item menu in which each item edits one bit (0 to 6) of a filter mask and displays
' that bit through lang.values. Load copies the public filterpass into the private filter and
' builds the menu. Key presses, arrow keys, soft buttons and the idle-exit timer all set
' menus.action and funnel into menuactions. menuactions reads the bit under the cursor, lets the
' menu code change it, writes it back, and on quit copies filter back to filterpass only when one
' of the seven bits is set. The shared menus object carries cursor position, pending action and
' item state between these handlers.
Imports System.Windows.Forms
Public Class MenuDataSyslogOptionsFilterType
    Dim backupdisp As New classconfig.classdisp
    ''' <summary>
    ''' The header strip is drawn into this 480-pixel-wide bitmap on each header-timer tick and then
    ''' assigned to picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New System.Drawing.Bitmap(480, headerheight)
    Dim stats As New stats.classStatsForm(ToString)
    ''' <summary>
    ''' Graphics used for out-of-paint redraws from the button and menu handlers; Load replaces it
    ''' and the Closed handler disposes it.
    ''' </summary>
    Dim g As Graphics = CreateGraphics()
    Private WithEvents timerIdleExit As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Working copy of the mask, so callers see edits through filterpass only after an accepted
    ''' quit.
    ''' </summary>
    Dim filter As Long
    Public filterpass As Long
    ''' <summary>
    ''' While True, the next KeyUp does nothing but reset it to False.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub MenuDataSyslogOptionsFilterType_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g = CreateGraphics()   'a shown-again form has a new window

        Call layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        BackColor = backgroundcolour

        config.disp.copycontents(backupdisp)

        ' Every later read and write of the mask goes through filter until menuactions commits it.
        filter = filterpass
        setuptext(True)
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True
        menus.setupIdleExit(timerIdleExit, 0)

    End Sub

    Sub menuupdate()
        Dim index As Integer
        For index = 0 To 6
            ' The expression isolates one bit as 0 or 1; with filter = 5 (binary 101), index 0
            ' gives 1 And 5 = 1, /1 = 1, index 1 gives 0, and index 2 gives 4/4 = 1.
            menus.item(index).value = lang.values((filter And 2 ^ index) / 2 ^ index)
        Next
    End Sub

    Sub menuactions()
        Dim setting As Integer

        ' Both timers stop while an action runs so a tick cannot start another menuactions
        ' mid-update; they restart only on the non-quit path below.
        timerUpdateHeader.Enabled = False

        timerIdleExit.Enabled = False
        ' Read before acting, so actions that change nothing (quit, none) write the same bit back
        ' unchanged.
        setting = (filter And 2 ^ menus.curpos) / 2 ^ menus.curpos
        If (menus.action = classmenu.menuaction.selected) Then
            ' setting is passed in with the item name; whatever value it holds afterwards is
            ' merged back into filter below.
            alist.autolist(setting, menus.item(menus.curpos).name, 0, 2)
            menus.action = classmenu.menuaction.none
        ElseIf (menus.action = classmenu.menuaction.left) Or (menus.action = classmenu.menuaction.right) Then
            Call menus.togglesetting(setting, 0, 1, menus.action)
            menus.action = classmenu.menuaction.none
        End If
        ' Clear the cursor's bit, then add the new value; with filter = 5, curpos = 0 and setting
        ' = 0, 5 And 254 = 4, then 4 + 0 = 4. The 255-based mask also drops any bits above bit 7.
        filter = filter And (255 - 2 ^ menus.curpos)
        filter = filter + (setting * (2 ^ menus.curpos))

        If ((menus.action = classmenu.menuaction.quit) Or menus.quittomeasurementdisplay) Then
            ' A mask with none of bits 0 to 6 set is refused with a popup and the form stays open,
            ' unless the menu is quitting straight to the measurement display.
            If (filter And 127) = 0 And menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.no Then
                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(214, 1), lang.keyrefsmuli(1, 0, 0, 0), 3, False, False, False, False, False, False, False)
                If menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.no Then
                    menus.action = classmenu.menuaction.none
                Else
                    menus.action = classmenu.menuaction.quit
                    DialogResult = Windows.Forms.DialogResult.OK
                End If
            Else
                ' The only place the edited mask is handed back to the caller.
                filterpass = filter
                menus.action = classmenu.menuaction.quit
                DialogResult = Windows.Forms.DialogResult.OK
            End If
        End If
        ' Any action that did not end in quit redraws text, header and menu and restarts the
        ' timers.
        If Not menus.action = classmenu.menuaction.quit Then
            Call setuptext()
            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            menus.drawmenu(g)
            timerUpdateHeader.Enabled = True
            menus.kickIdleExit(timerIdleExit)
        End If
    End Sub

    Sub setuptext(Optional ByVal init As Boolean = False)
        Dim index As Integer
        ' Only the first call from Load clears the menu; later calls relabel the existing items
        ' and keep the cursor position.
        If init Then menus.clear(True)
        For index = 0 To 6
            ' Item index 0 to 6 is labelled with syslog type text 1 to 7, so item n edits bit n.
            menus.item(index).setup(syslog.typetext((index + 1), False), 3, "")
        Next
        ' Seven items, matching bits 0 to 6 tested in menuupdate and in the 127 check.
        menus.count = 7
        labTitle.Font = stdfont
        labTitle.Text = menus.title
        Call menuupdate()
    End Sub

    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e, statskeyheld.notheld)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_KeyPress(sender, e)
        ' menuactions runs only when the menu's key handling left a pending action.
        If Not menus.action = Nothing Then
            menuactions()
        End If
    End Sub

    ''' <summary>
    ''' Keys mirror the soft buttons: KeyDown only shows the pressed colour, and the matching KeyUp
    ''' releases it and fires the click, so each command runs on key release.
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

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If Not buttonheld Then
            stats.recordkey(e.KeyCode, statskeyheld.notheld)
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
                    ' Left and Right change the value only for items whose flags include bit &H2;
                    ' otherwise the key is ignored.
                    If menus.item(menus.curpos).flags And &H2 Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right
                    If menus.item(menus.curpos).flags And &H2 Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If

    End Sub

    ''' <summary>
    ''' A full repaint clears the form and draws the frame and menu with the paint event's own
    ''' Graphics rather than g.
    ''' </summary>
    Private Sub MenuDataSyslogOptionsFilterType_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub
    ''' <summary>
    ''' stats.save runs before g is released.
    ''' </summary>
    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        stats.save()
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Soft button A requests quit, which goes through the empty-mask check in menuactions.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    ''' <summary>
    ''' Up and down only move the cursor and redraw; filter is not touched.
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
    ''' Soft button D marks the current item selected, which opens the value list in menuactions.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    ''' <summary>
    ''' Press only changes colour and restarts the idle countdown; the action fires from MouseUp
    ''' through the click handler.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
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
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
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
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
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
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    ''' <summary>
    ''' Redraws the header from the current title each tick; menuactions disables this timer while
    ''' it runs.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        colourandconnect.drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' menuactions handles whatever action actionIdleExit leaves in menus.action, so an idle exit
    ''' passes the same checks as a user action.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        menuactions()
    End Sub


End Class
