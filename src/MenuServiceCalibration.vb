''' <summary>
''' Runs a four-item service calibration menu on the shared globals.menus object. setuptext fills in
''' the title, items and flags, and keys and soft buttons turn into menu actions that menuactions
''' acts on. The keys F1 to F4, Escape, Up, Down and Enter drive the four soft-button picture boxes,
''' so keyboard and mouse go through the same MouseUp and click handlers. Choosing an item opens a
''' modal sub-dialog; afterwards the menu state is restored from a backup, the text is set up again
''' and the menu is redrawn. A timer redraws the header while the menu is idle and is stopped while
''' an action runs.
''' </summary>
Public Class MenuServiceCalibration
    ''' <summary>
    ''' Header image, 480 wide by globals.headerheight tall, created once and drawn over again on
    ''' every timer tick rather than allocated per tick.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, globals.headerheight)
    ''' <summary>
    ''' When True, the next KeyUp is swallowed and the flag is cleared instead of the key being
    ''' acted on.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub MenuServiceCalibration_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        globals.layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        BackColor = globals.backgroundcolour
        ' Passing True resets the top and cursor positions, so the form always opens on the first
        ' item.
        setuptext(True)
        ' Draws the header once straight away so it does not stay blank until the timer's first
        ' interval.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub
    Public Sub menuupdate()

    End Sub
    Public Sub menuactions()
        Dim l As Integer
        Dim save As New classmenu
        Dim i As Byte
        i = 0
        Dim g As Graphics
        ' This Graphics is disposed at the end of the method on every path, including quit.
        g = CreateGraphics()
        ' Stops header redraws while a sub-dialog may be shown; the timer is only re-enabled on
        ' the non-quit path below.
        timerUpdateHeader.Enabled = False
        ' The backup is restored after the action, so the shared menu returns to this form's state
        ' whatever a sub-dialog left in it.
        Call globals.menus.backupto(save) 'requirement for stack if required.
        ' Flags and actions are bit sets tested with And, so any nonzero result counts as True.
        If globals.menus.item(globals.menus.curpos).flags And classmenu.menuflags.greyed Then
            'ignore the keypress
        ElseIf globals.menus.action And classmenu.menuaction.selected Then
            'Go to the function of the item.
            Select Case globals.menus.curpos
                Case 0
                    MenuServiceCalibrationFactoryspan.ShowDialog()
                Case 1
                    MenuServiceCalibrationWave.ShowDialog()
                Case 2
                ' Item 2 is set up with the disabled flag in setuptext and opens nothing.
                Case 3
                    ' Cleared before the probes dialog is shown, so it does not carry over a value
                    ' set elsewhere.
                    MenuServiceCalibrationProbes.disablesettings = False
                    MenuServiceCalibrationProbes.ShowDialog()
            End Select
            ' Clearing the action means the dma and quit tests below fail, so the
            ' restore-and-redraw block runs.
            globals.menus.action = classmenu.menuaction.none
        Else
            ' Value-change actions only record the position in l and clear the action; no item
            ' value is changed here.
            If globals.menus.action And (classmenu.menuaction.plus Or classmenu.menuaction.minus Or classmenu.menuaction.left Or classmenu.menuaction.right) Then
                l = globals.menus.curpos
                'If action upsets position then can restore manually from save 
                'any other mods specific to use of menu aside from nav handled here.
                globals.menus.action = classmenu.menuaction.none
            End If
            'not all actions will be listed in this case statement. others can be added or ignored.
        End If
        If globals.menus.action And classmenu.menuaction.dma Then

        ElseIf globals.menus.action And classmenu.menuaction.quit Then
            ' Setting DialogResult on a modally shown form closes it and returns Cancel to the
            ' caller.
            DialogResult = Windows.Forms.DialogResult.Cancel

        End If

        ' On quit the action is left as quit, so the restore, redraw and timer restart are skipped
        ' while the form closes.
        If (globals.menus.action <> classmenu.menuaction.quit) Then
            'Restore from save backup
            globals.menus.restorefrom(save)
            'update menu and text
            setuptext(False)
            'update the menu
            menuupdate()
            'redraw the menu display
            globals.menus.drawmenu(g)
            timerUpdateHeader.Enabled = True
        End If
        g.Dispose()
    End Sub
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        globals.menus.dma = "9137"
        globals.menus.title = "Service Calibration"
        ' Each item gets a label and a flags value; 0 means no flags, so the item can be selected.
        globals.menus.item(0).setup("Factory Span", 0, "")
        globals.menus.item(1).setup("Wave Len. Correction", 0, "")
        globals.menus.item(2).setup("OD Phase Correction", classmenu.menuflags.disabled, "")
        globals.menus.item(3).setup("Probe", 0, "")
        ' With init False, as after an action, the cursor and scroll position are kept, so the
        ' user returns to the item they chose.
        If init Then
            globals.menus.toppos = 0
            globals.menus.curpos = 0
        End If
        ' Must match the number of items set up above, or the menu will navigate to entries that
        ' are not defined.
        globals.menus.count = 4
        'populate the language title and menu details
        labTitle.Font = globals.stdfont
        labTitle.Text = globals.menus.title
        menuupdate()
    End Sub
    Private Sub menu_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        globals.menus.Menu_KeyPress(sender, e)
        ' Menu_KeyPress sets the action; any nonzero action is treated as True and handled.
        If globals.menus.action Then Call menuactions()
    End Sub
    Private Sub menu_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' A dummy mouse event lets the key handlers reuse the soft-button handlers; its button and
        ' coordinates are not read by them.
        Dim y As New MouseEventArgs(Windows.Forms.MouseButtons.XButton1, 0, 0, 0, 0)

        ' Key down only shows the pressed colour; the action itself happens on key up through
        ' MouseUp and then Click.
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, y)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, y)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, y)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, y)
        End Select
    End Sub
    Private Sub menu_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim y As New MouseEventArgs(Windows.Forms.MouseButtons.XButton1, 0, 0, 0, 0)
        If Me.buttonheld = False Then
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, y)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, y)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, y)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, y)
                ' Left and Right act only on items with the editable flag and go to menuactions as
                ' left or right actions.
                Case Keys.Left
                    With globals.menus.item(globals.menus.curpos)
                        If .flags And classmenu.menuflags.editable Then
                            globals.menus.action = classmenu.menuaction.left
                            menuactions()
                        End If
                    End With
                Case Keys.Right
                    With globals.menus.item(globals.menus.curpos)
                        If .flags And classmenu.menuflags.editable Then
                            globals.menus.action = classmenu.menuaction.right
                            menuactions()
                        End If
                    End With

            End Select
        Else
            'this is because onenter keyup is generated on exit from a form
            'because form is modalish enter key is still being held down.
            buttonheld = False
        End If
    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Soft key A is quit: menuactions sets DialogResult to Cancel, which closes the form.
        globals.menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Up and Down move the cursor and redraw directly, without going through menuactions, so
        ' the header timer keeps running.
        globals.menus.Menu_Up()
        Dim g As Graphics = Me.CreateGraphics
        globals.menus.drawmenu(g)
        g.Dispose()
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        globals.menus.Menu_Down()
        Dim g As Graphics = Me.CreateGraphics
        globals.menus.drawmenu(g)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Soft key D selects the current item, which may open a modal sub-dialog from menuactions.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        globals.menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        ' Pressed colour only; the release handler restores the colour and performs the click.
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Draws the button caption from the language key table; the button type sets its shape for
        ' its place in the row.
        globals.drawbutton(globals.lang.keyrefs(1), e.Graphics, picboxSoftA, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.left)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        globals.drawbutton(globals.lang.keyrefs(6), e.Graphics, picboxSoftB, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        globals.drawbutton(globals.lang.keyrefs(7), e.Graphics, picboxSoftC, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftD_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        globals.drawbutton(globals.lang.keyrefs(8), e.Graphics, picboxSoftD, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.right)
    End Sub
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redrawn on every tick so the header keeps showing the current title and status.
        colourandconnect.drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub
    Private Sub MenuServiceCalibration_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' A full repaint clears the form, then draws the frame and the menu from the current
        ' shared menu state.
        e.Graphics.Clear(Me.BackColor)
        globals.drawmenuframe(e.Graphics, True)
        globals.menus.drawmenu(e.Graphics)
    End Sub

End Class
