''' <summary>
''' Top-level menu form that shows five entries, opens a sub-menu dialog for the chosen one and
''' hides entries the logged-in user has no rights to. Keys and the four soft-button picture boxes
''' all feed the shared menus object, which sets an action code that menuactions then dispatches.
''' menuactions stops both timers and backs up the menu state, runs the action, then restores the
''' state, rebuilds the text and redraws unless the form is quitting. A header timer keeps redrawing
''' headerbitmap, and an idle timer sends an idle-exit action through the same menuactions path.
''' </summary>
Public Class Menu_
	Private presetmenuindex As Integer = 0
    ''' <summary>
    ''' Header image 480 pixels wide, shared by screenchanged at load and redraw and by the header
    ''' timer, which draws into it on each tick.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Key statistics for this form, keyed by the form's ToString text and written out when the
    ''' form closes.
    ''' </summary>
    Private stats As New stats.classStatsForm(Me.ToString)
    ''' <summary>
    ''' Graphics held while the form is shown so the menu can be redrawn straight after navigation,
    ''' outside Paint.
    ''' </summary>
    Private g As Graphics = Me.CreateGraphics()

    Private WithEvents timerIdleExit As New Windows.Forms.Timer
    ''' <summary>
    ''' When set, the next key-up only clears this flag, so that release is not counted and fires no
    ''' soft-button action.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub Menu__Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Resets all four soft buttons to the idle colour each time the form comes to the front,
        ' and rebuilds g if menu_Closed has released it.
        picboxSoftA.BackColor = COLOUR_PALETTE_FLINTGREY
        picboxSoftB.BackColor = COLOUR_PALETTE_FLINTGREY
        picboxSoftC.BackColor = COLOUR_PALETTE_FLINTGREY
        picboxSoftD.BackColor = COLOUR_PALETTE_FLINTGREY
        If g Is Nothing Then g = Me.CreateGraphics()
    End Sub

    Private Sub Menu__Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        g = Me.CreateGraphics()   'a shown-again form has a new window
        ' The menu text must be filled by setuptext(True) before screenchanged paints the header
        ' from labTitle.
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo) 'default layout procedure
        ' perform form specific setup etc
        Me.BackColor = COLOUR_PALETTE_GOOSEGREY
        setuptext(True)
        ' paint header to screen ...
        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True
        ' enable idle timeout exit to exit if necessary
        menus.setupIdleExit(timerIdleExit, 0)
    End Sub

    Public Sub menuupdate()

    End Sub

    Public Sub menuactions()
        Dim unprocessedmenu As New classmenu
        Dim succeeded As Boolean = False

        ' Both timers stop first so neither a header tick nor an idle exit can run while a
        ' sub-menu dialog is open; they are started again only on the redraw path below.
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False

        ' Keeps a copy of this menu's state so that, after the sub-menu dialogs have run on the
        ' shared menus object, the state can be restored before redrawing.
        menus.backupto(unprocessedmenu)

        ' An entry with flag bit 4 set is skipped for select and up/down, which is how setuptext
        ' blocks entries the user lacks rights for.
        If (menus.item(menus.curpos).flags And 4) = 0 Then

            If (menus.action And classmenu.menuaction.selected) Then
                ' curpos picks the dialog by position, so it must match the item order in
                ' setuptext, e.g. curpos 3 opens MenuMaintenance.
                Select Case menus.curpos
                    Case 0
                        MenuCalibration.ShowDialog()
                    Case 1
                        MenuData.ShowDialog()
                    Case 2
                        MenuSetup.ShowDialog()
                    Case 3
                        MenuMaintenance.ShowDialog()
                    Case 4
                        MenuHelp.ShowDialog()
                End Select
                menus.action = classmenu.menuaction.none

            ElseIf (menus.action And (classmenu.menuaction.up Or classmenu.menuaction.down)) Then

                Dim loc As Integer = menus.curpos
                menus.action = classmenu.menuaction.none

            End If

        End If

        ' DMA 9129 display "hidden menu"
        If (menus.action And classmenu.menuaction.dma) Then
            ' The service dialog runs with the service header colour, and the danger colour is set
            ' once it closes.
            globalheadercolour = COLOUR_HEADER_SERVICE
            MenuService.ShowDialog()
            globalheadercolour = COLOUR_HEADER_DANGER
            ' Forces the redraw below even if the action also carries the quit bit.
            succeeded = True
        ElseIf ((menus.action And classmenu.menuaction.quit) <> 0) Or menus.quittomeasurementdisplay Then
            menus.action = classmenu.menuaction.quit
            ' Setting DialogResult closes the form when it was opened with ShowDialog, handing
            ' Cancel back to the caller.
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If

        ' Example: a select on item 1 resets action to none, so this block restores the state,
        ' resets the text and redraws; a quit without a service call skips it and leaves both
        ' timers stopped.
        If (Not (menus.action = classmenu.menuaction.quit)) Or succeeded Then 'disregard all top level processing if exiting

            menus.restorefrom(unprocessedmenu)
            setuptext(False)
            menuupdate()
            screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
            menus.drawmenu(g)
            timerUpdateHeader.Enabled = True

            ' enable idle timeout exit to exit if necessary
            menus.kickIdleExit(timerIdleExit)
        End If

    End Sub


    Public Sub setuptext(Optional ByVal init As Boolean = False)

        ' Only the first call from Load clears the menu; later calls rewrite the texts over the
        ' existing items.
        If init Then menus.clear(True)

        menus.title = lang.titles(1)

        menus.item(0).setup(lang.names(1), 0, "")
        menus.item(1).setup(lang.names(278), 0, "")
        menus.item(2).setup(lang.names(3), 0, "")
        menus.item(3).setup(lang.names(279), 0, "")
        menus.item(4).setup(lang.names(5), 0, "")

        ' Five entries, matching item indexes 0 to 4 and the cases handled in menuactions.
        menus.count = 5
        menus.dma = "9129"

        labTitle.Font = stdfont

        labTitle.Text = menus.title

        ' Example: a user without the SPAN right gets bit 4 on item 0, so selecting calibration
        ' does nothing; item 2 stays open if the user holds either LOCKOUT or ADCREADOUT.
        If (users.member(users.loggedin).rights And classusers.enumrights.SPAN) = 0 Then
            menus.item(0).flags = menus.item(0).flags Or 4
        End If
        If (users.member(users.loggedin).rights And (classusers.enumrights.LOCKOUT Or classusers.enumrights.ADCREADOUT)) = 0 Then
            menus.item(2).flags = menus.item(2).flags Or 4
        End If
        If (users.member(users.loggedin).rights And classusers.enumrights.MAINTENANCE) = 0 Then
            menus.item(3).flags = menus.item(3).flags Or 4
        End If

        menuupdate()

    End Sub

    ' menu page specific processing call form keyboard logic
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        stats.recordkeypress(e, ADP400.stats.statskeyheld.notheld)
        menus.kickIdleExit(timerIdleExit)

        menus.Menu_KeyPress(sender, e)
        ' Any non-zero action code set by the key handling is passed on to be processed.
        If menus.action Then 'if we get a no zero response peform the next stage of processing 
            menuactions()
        End If
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        menus.kickIdleExit(timerIdleExit)

        ' F1 to F4 and Escape, Up, Down and Enter only show the press colour here; the action
        ' fires on key-up through the matching MouseUp handler.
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
            stats.recordkey(e.KeyCode, ADP400.stats.statskeyheld.notheld)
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
                    ' Left and right act only on entries with flag bit 2 set and go straight to
                    ' menuactions.
                    If menus.item(menus.curpos).flags And 2 Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right
                    If menus.item(menus.curpos).flags And 2 Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If
    End Sub

	Private Sub Menu__Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' The frame is drawn before the menu so the entries appear over it.
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
		menus.drawmenu(e.Graphics)
    End Sub


    Private Sub menu_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        stats.save()
        ' Releases the held Graphics and clears it so Activated or Load can create a new one for
        ' the next showing.
        g.Dispose()
        g = Nothing
    End Sub

    ''' <summary>
    ''' The Click handlers have no Handles clause; they run from the MouseUp handlers, which the
    ''' key-up mapping also calls.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.kickIdleExit(timerIdleExit)
        menus.Menu_Up()
        ' Up and down only move the cursor and redraw with the held Graphics, without going
        ' through menuactions.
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


	Friend Sub picboxSoftA_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
	End Sub

	Friend Sub picboxSoftA_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
		picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
		picboxSoftA_Click(sender, e)
	End Sub

	Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
	End Sub

	Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
		picboxSoftB_Click(sender, e)
	End Sub

	Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
	End Sub

	Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
	End Sub

	Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
		picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
		picboxSoftC_Click(sender, e)
	End Sub

	Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
	End Sub

	Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
	End Sub

	Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
	End Sub


	Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text, False, False)
        ' The bitmap redrawn on each tick is handed to the header picture box for display.
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub timerIdleExit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        ' actionIdleExit prepares the idle-exit action, which menuactions then processes like a
        ' key or button action.
        menus.actionIdleExit()
        menuactions()
    End Sub

End Class
