''' <summary>
''' Runs a four-soft-key menu screen over the shared globals.menus object, turning keyboard and
''' mouse input into menu moves, selection and quit. F1–F4, Escape, Up, Down and Enter are fed into
''' MouseDown/MouseUp on the four picture-box soft keys, and each MouseUp recolours its key and runs
''' the matching click handler. Up and Down move the cursor and redraw at once, while quit, select
''' and Left/Right set globals.menus.action and go through menuactions. menuactions stops the header
''' timer, acts on the action, then either closes the form with Cancel or restores the menu from its
''' snapshot and redraws. A timer keeps the header image showing the current title.
''' </summary>
Public Class frmOBDAREX_MenuTemplate
    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Passed to globals.menus.presetmenu by setuptext to choose the menu this form shows; nothing
    ''' in this form changes it from 0.
    ''' </summary>
    Private presetmenuindex As Integer = 0
    ''' <summary>
    ''' Created once and redrawn in place on every tick, so its size is fixed by
    ''' globals.headerheight as it stands when the form is constructed.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, globals.headerheight)
    Private Sub frmOBDAREX_MenuTemplate_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        globals.layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = globals.backgroundcolour
        ' Only Load passes init as True, so presetmenu gets its first-time setup exactly once per
        ' form.
        setuptext(True)
        ' Calls the tick handler directly so the header shows the title before the timer first
        ' fires.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub
    Sub menuupdate()

    End Sub
    ''' <summary>
    ''' The timer is re-enabled only on the non-quit path; when quitting it stays off because the
    ''' form is closing.
    ''' </summary>
    Sub menuactions()
        Dim menus As New classmenu
        timerUpdateHeader.Enabled = False
        globals.menus.backupto(menus)
        ' Select and Left/Right are dispatched on curpos only for items without the submenu flag,
        ' and the action is then reset to none; submenu items keep their action.
        If (globals.menus.item(globals.menus.curpos).flags And classmenu.flagvalues.submenu) = 0 Then
            If (globals.menus.action And classmenu.menuaction.selected) <> 0 Then
                Select Case globals.menus.curpos
                    Case 0
                End Select
                globals.menus.action = classmenu.menuaction.none
            ElseIf (globals.menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right)) <> 0 Then
                Select Case globals.menus.curpos
                End Select
                globals.menus.action = classmenu.menuaction.none
            End If
        End If
        If (globals.menus.action And classmenu.menuaction.dma) <> 0 Then
        ElseIf (globals.menus.action And classmenu.menuaction.quit) <> 0 Then
            ' On a form shown with ShowDialog, setting DialogResult closes it and returns Cancel
            ' to the caller.
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If

        ' This is an exact comparison, not a bit test: if action were quit Or selected, Cancel
        ' would already be set above, yet the restore and redraw below would still run.
        If globals.menus.action <> classmenu.menuaction.quit Then

            globals.menus.restorefrom(menus)

            setuptext()
            menuupdate()
            ' Draws straight onto the form outside the Paint event; the Graphics must be disposed,
            ' and the Paint handler draws the same menu again whenever Windows repaints.
            Dim graph As Graphics = Me.CreateGraphics()

            globals.menus.drawmenu(graph)
            graph.Dispose()
            timerUpdateHeader.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Refreshes the title label from globals.menus.title after presetmenu and reapplies the
    ''' standard font each time.
    ''' </summary>
    Sub setuptext(Optional ByVal init As Boolean = False)
        globals.menus.presetmenu(presetmenuindex, labTitle, init)
        labTitle.Font = globals.stdfont
        labTitle.Text = globals.menus.title
        menuupdate()
    End Sub
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        globals.menus.Menu_KeyPress(sender, e)
        ' The action is converted to Boolean, so any nonzero value, whatever its flags, sends
        ' control to menuactions.
        If (globals.menus.action) Then
            menuactions()
        End If
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' A left-button event at 0,0 lets the soft-key mouse handlers serve the keyboard too:
        ' pressing shows the down colour, and releasing (in menu_KeyUp) runs the key's action, as
        ' with the mouse.
        Dim me_args As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        Select Case (e.KeyCode)
            Case Keys.F1, Keys.Escape
                Me.picboxSoftA_MouseDown(sender, me_args)
            Case Keys.F2, Keys.Up
                Me.picboxSoftB_MouseDown(sender, me_args)
            Case Keys.F3, Keys.Down
                Me.picboxSoftC_MouseDown(sender, me_args)
            Case Keys.F4, Keys.Enter
                Me.picboxSoftD_MouseDown(sender, me_args)

        End Select


    End Sub
    ''' <summary>
    ''' When True, the next KeyUp only clears it, so that release runs no soft-key action; this form
    ''' never sets it.
    ''' </summary>
    Public buttonheld As Boolean
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim me_args As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        If Not buttonheld Then
            Select Case (e.KeyCode)
                Case Keys.F1, Keys.Escape
                    Me.picboxSoftA_MouseUp(sender, me_args)
                Case Keys.F2, Keys.Up
                    Me.picboxSoftB_MouseUp(sender, me_args)
                Case Keys.F3, Keys.Down
                    Me.picboxSoftC_MouseUp(sender, me_args)
                Case Keys.F4, Keys.Enter
                    Me.picboxSoftD_MouseUp(sender, me_args)
                Case Keys.Left
                    ' On items without the showmultiple flag the Left and Right keys do nothing.
                    If ((globals.menus.item(globals.menus.curpos).flags And classmenu.flagvalues.showmultiple) <> 0) Then
                        globals.menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right
                    If ((globals.menus.item(globals.menus.curpos).flags And classmenu.flagvalues.showmultiple) <> 0) Then
                        globals.menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            buttonheld = False
        End If
    End Sub
    ''' <summary>
    ''' Soft key A (F1 or Escape) always requests quit.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        globals.menus.action = classmenu.menuaction.quit
        menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Up and Down skip menuactions: the cursor moves and the menu is redrawn at once, with no
        ' snapshot and no change to the header timer.
        globals.menus.Menu_Up()
        Dim graph As Graphics = Me.CreateGraphics()

        globals.menus.drawmenu(graph)
        graph.Dispose()

    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        globals.menus.Menu_Down()
        Dim graph As Graphics = Me.CreateGraphics()

        globals.menus.drawmenu(graph)
        graph.Dispose()

    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        globals.menus.action = classmenu.menuaction.selected

        menuactions()

    End Sub

   
    ''' <summary>
    ''' Friend rather than Private like the other soft-key handlers, so other code in the same
    ''' assembly can call it.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = colourandconnect.COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)

    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Each soft key paints its label from its own lang.keyrefs entry in the shared font, pen
        ' and brush.
        globals.drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, globals.enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = colourandconnect.COLOUR_BUTTON_B_DOWN

    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, globals.enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = colourandconnect.COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, globals.enumButtonTypes.middleleft)
    End Sub
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = colourandconnect.COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        globals.drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, globals.enumButtonTypes.middleleft)
    End Sub
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redraws the current label text into the same bitmap on every tick, then assigns it to
        ' the picture box again.
        colourandconnect.drawHeader(headerbitmap, labTitle.Text, False, False)
        Me.picboxHeaderInfo.Image = headerbitmap
    End Sub
    Private Sub frmOBDAREX_MenuTemplate_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' Order matters: clearing to BackColor first wipes old drawing, then the frame is drawn
        ' and the menu goes on top of it.
        e.Graphics.Clear(Me.BackColor)
        globals.drawmenuframe(e.Graphics, True)
        globals.menus.drawmenu(e.Graphics)
    End Sub


    Private Sub labTitle_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles labTitle.ParentChanged

    End Sub
End Class
