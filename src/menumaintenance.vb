' Runs a maintenance menu screen with three entries: service, backup and software update. Keys and
' the four soft buttons turn input into a `menus.action` value, and `menuactions` acts on it. To
' do that it stops both timers, snapshots the menu state, opens the chosen dialog, and then
' restores the state, redraws and restarts the timers unless the action is quit. The idle-exit
' timer feeds its own action through the same `menuactions` path.
Imports ADP400.classmenu
Public Class MenuMaintenance
    Dim presetmenuindex As Integer = 57

    ''' <summary>
    ''' Off-screen header image, 480 wide. `screenchanged` and the header timer draw into it before
    ''' it is shown in `picboxHeaderInfo`.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)

    Dim stats As New stats.classStatsForm(Me.ToString)
    ''' <summary>
    ''' Used for drawing outside Paint events: after actions, on up/down moves, and inside
    ''' `updatesoftware`.
    ''' </summary>
    Dim g As Graphics = Me.CreateGraphics

    Private WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' Set from outside this class. While True, the next KeyUp does nothing except clear it, so a
    ''' release that belongs to an earlier press does not fire a soft button.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub MenuMaintenance_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        g.Dispose()
        g = Me.CreateGraphics   'a shown-again form has a new window

        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        BackColor = backgroundcolour
        setuptext(True)

        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True)

        timerUpdateHeader.Enabled = True
        menus.setupIdleExit(timerIdleExit)
    End Sub
    ''' <summary>
    ''' Rebuilds the menu text from language table entries. With `init` True it first clears the
    ''' menu, so it can also be called again later just to refresh the text.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)
        If init Then menus.clear(True)

        menus.title = lang.names(279)
        menus.item(0).setup(lang.names(289), 0)
        menus.item(1).setup(lang.names(432), 0)
        menus.item(2).setup(lang.names(220), 0)
        ' `count` must match the number of items set up above, here 3.
        menus.count = 3

        menus.dma = "94144"
        labTitle.Font = stdfont
        labTitle.Text = menus.title
        ' Applied last so the availability flag is set on the freshly built items.
        menuupdate()
    End Sub
    Sub menuupdate()
        ' Bit 4 marks an entry as unavailable, and `menuactions` ignores selection of an item with
        ' this bit set. For example, flags 0 with no update becomes 4, and flags 4 with an update
        ' available becomes 0.
        If usbdisk.updateavailable = False Then menus.item(2).flags = menus.item(2).flags Or 4 Else menus.item(2).flags = menus.item(2).flags And Not 4

    End Sub

    Sub menuactions()
        Dim releasetext As String = lang.dialogsnext(227, 1)

        Dim tempscreen As New classmenu
        ' Both timers are stopped so no header redraw or idle exit fires while a modal dialog from
        ' here is open.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
        ' Snapshot of this screen's items and position, used by `restorefrom` below after a dialog
        ' returns.
        menus.backupto(tempscreen)

        ' For an entry with bit 4 set, neither selection nor arrow moves are handled here, and the
        ' action is left for the checks below.
        If (menus.item(menus.curpos).flags And 4) = 0 Then
            If (menus.action And menuaction.selected) <> 0 Then
                ' Matching is done by display text, so if two language entries were identical the
                ' first matching case would win.
                Select Case menus.item(menus.curpos).name
                    Case lang.names(289)
                        MenuMaintenanceService.standbymode = False
                        MenuMaintenanceService.ShowDialog()
                    Case lang.names(432)
                        MenuMaintenanceBackup.ShowDialog()
                    Case lang.names(220)
                        ' The update runs only if a login with SETUP rights succeeds. It gets this
                        ' form's Graphics so it can draw on the screen.
                        If login(classusers.enumrights.SETUP) Then updatesoftware(g)


                End Select
                ' The action is cleared so the quit check below does not see it.
                menus.action = 0

            Else
                If (menus.action And (menuaction.down Or menuaction.up Or menuaction.left Or menuaction.right)) <> 0 Then
                    Dim a As Integer = menus.curpos
                    menus.action = 0
                End If
            End If
        End If


        ' The diagnostics action is handled whatever the flags of the current item are.
        If (menus.action And menuaction.dma) <> 0 Then
            MenuMaintenanceDiagnostics.ShowDialog()
            menus.action = 0
        Else
            ' `quittomeasurementdisplay` forces a quit even without a quit action. Setting
            ' `DialogResult` closes the form when it was opened with `ShowDialog`.
            If ((menus.action And menuaction.quit) <> 0) Or (menus.quittomeasurementdisplay) Then
                menus.action = menuaction.quit
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
            End If
        End If

        ' On quit nothing is restored and the timers stay off while the form closes.
        If menus.action <> menuaction.quit Then
            menus.restorefrom(tempscreen)
            menuupdate()
            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True)
            menus.drawmenu(g)
            timerUpdateHeader.Enabled = True
            menus.kickIdleExit(timerIdleExit)
        End If

    End Sub
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_KeyPress(sender, e)
        ' Any nonzero action counts as True here, so every action set by the key handler gets
        ' processed.
        If menus.action Then menuactions()
    End Sub
    Private Sub menu_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        menus.kickIdleExit(timerIdleExit)
        ' KeyDown only shows the button as pressed and kicks the idle timer. The actual action
        ' happens on KeyUp, through the MouseUp handlers.
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape : picboxSoftA_MouseDown(sender, Nothing)
            Case Keys.F2, Keys.Up : picboxSoftB_MouseDown(sender, Nothing)
            Case Keys.F3, Keys.Down : picboxSoftC_MouseDown(sender, Nothing)
            Case Keys.F4, Keys.Enter : picboxSoftD_MouseDown(sender, Nothing)
            Case Else
        End Select

    End Sub
    Private Sub menu_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' `stats.recordkey` is also skipped for a release that only clears `buttonheld`.
        If buttonheld = False Then
            stats.recordkey(e.KeyCode)
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape : picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.F2, Keys.Up : picboxSoftB_MouseUp(sender, Nothing)
                Case Keys.F3, Keys.Down : picboxSoftC_MouseUp(sender, Nothing)
                Case Keys.F4, Keys.Enter : picboxSoftD_MouseUp(sender, Nothing)
                Case Keys.Left
                    ' Bit 2 on the current item allows Left/Right. Without it those keys are
                    ' ignored.
                    If ((menus.item(menus.curpos).flags And 2) <> 0) Then
                        menus.action = menuaction.left
                        menuactions()
                    End If
                Case Keys.Right
                    If ((menus.item(menus.curpos).flags And 2) <> 0) Then
                        menus.action = menuaction.right
                        menuactions()
                    End If

                Case Else
            End Select
        Else
            buttonheld = False
        End If
    End Sub


    ''' <summary>
    ''' The Paint event clears and redraws the frame and menu. Other redraws use `g` directly.
    ''' </summary>
    Private Sub MenuMaintenance_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.Clear(BackColor)
        drawmenuframe(e.Graphics)
        menus.drawmenu(e.Graphics)
    End Sub

    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Key statistics gathered through `recordkeypress` and `recordkey` are saved when the form
        ' closes.
        stats.save()
    End Sub


    ''' <summary>
    ''' These Click handlers have no `Handles` clause. They run only from the MouseUp handlers,
    ''' which the key handlers also call with a null `e`.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = menuaction.quit
        menuactions()
    End Sub
    ''' <summary>
    ''' Only moves the cursor and repaints. It does not go through `menuactions`, so no dialog
    ''' opens.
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
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = menuaction.selected
        menuactions()
    End Sub
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    ''' <summary>
    ''' The colour is reset before the click runs, so the button looks released even if the click
    ''' opens a modal dialog.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Each soft button draws its label from a `lang.keyrefs` entry: 1, 6, 7 and 8 for buttons
        ' A to D.
        drawbutton(lang.keyrefs(1), e.Graphics, Me.picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, Me.picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, Me.picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, Me.picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    ''' <summary>
    ''' Redraws the header text and info on each tick and reassigns the image so the picture box
    ''' shows the new bitmap.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' `actionIdleExit` sets the action for the timeout, and `menuactions` then carries it out like
    ''' any key action.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        menuactions()
    End Sub
End Class
