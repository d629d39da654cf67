''' <summary>
''' Service menu form for viewing and editing a single wavelength-correction constant. Keyboard keys
''' and the four soft buttons all funnel into menuactions. On select, menuactions opens the shared
''' numin entry dialog on one of two constants, chosen by wavelength and correction method, then
''' saves the calibration. The shared menus object is copied to a backup before each action and
''' restored afterwards; setuptext and menuupdate then rebuild the title and the single item, and
''' the menu is redrawn. A timer redraws the header bitmap with the current title.
''' </summary>
Public Class MenuServiceCalibrationWave
    ''' <summary>
    ''' Created once and redrawn in place on every header timer tick, then reassigned as the header
    ''' picture box image.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)
    Dim softkeycaption() As String = {"Quit", "Up", "Down", "Select"}

    ''' <summary>
    ''' While true, the next KeyUp fires no soft-key or left/right action and only clears this flag.
    ''' </summary>
    Public buttonheld As Boolean
    Private Sub MenuServiceCalibrationWave_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        layoutstdobjection(Me.picboxSoftA, Me.picboxSoftB, Me.picboxSoftC, Me.picboxSoftD, Me.labTitle, Me.picboxHeaderInfo)
        Me.BackColor = backgroundcolour
        ' Calls the tick handler directly so the header shows before the timer first fires.
        timerUpdateHeader_Tick(sender, e)
        setuptext(True)
    End Sub

    'when menu forms opens update wav correction
    Public Sub menuupdate()
        ' At 589 or with correction method 0 the stored calibration constant applies; otherwise
        ' the temporary constant is shown. "E06" gives six decimals and a three-digit exponent,
        ' e.g. 0.00123 displays as 1.230000E-003.
        If instrument.wavelength = 589 Or instrument.wavecorrmethod850 = 0 Then
            menus.item(0).value = calib.wavconst.ToString("E06")
        Else
            menus.item(0).value = instrument.wavecorrconsttemp.ToString("E06")
        End If
    End Sub

    'do menu actions
    Public Sub menuactions()
        Dim backup As New classmenu

        ' Held off during the action, including the modal numin dialog, so the header is not
        ' redrawn mid-edit; it is re-enabled once the menu has been redrawn.
        timerUpdateHeader.Enabled = False

        ' The menu state is copied here and restored near the end, so whatever the action changes
        ' in menus is undone before the text is rebuilt.
        menus.backupto(backup)

        ' Items flagged noenter skip select and left/right handling, but a quit or dma action
        ' still reaches the checks below.
        If (menus.item(menus.curpos).flags And classmenu.menufl.noenter) = 0 Then
            If (menus.action And classmenu.menuaction.selected) <> 0 Then
                Dim i As Integer

                i = menus.curpos

                ' Item 0 is the only entry, because setuptext sets the count to 1.
                If i = 0 Then       'wave calib
                    numin.title = menus.item(0).name
                    numin.caption = "Value:"
                    numin.dform = classnumin.numformat.floating
                    numin.minst = classnumin.states.negative
                    numin.maxst = classnumin.states.negativeexp

                    ' Same branch test as menuupdate, so the dialog edits exactly the value the
                    ' menu displays.
                    If instrument.wavelength = 589 Or instrument.wavecorrmethod850 = 0 Then
                        numin.value = calib.wavconst
                        numin.showdialog()

                        ' The value is stored only when the dialog reports entered; any other
                        ' result leaves the constant unchanged.
                        If numin.action = classnumin.actionresults.entered Then
                            calib.wavconst = numin.value
                            calib.save()
                            ' Only this branch pushes the new numbers to the polarimeter.
                            polsensor.sendpolcalib()               'send new polarimeter calib numbers to polarimeter
                        End If
                    Else
                        numin.value = instrument.wavecorrconsttemp
                        numin.showdialog()

                        If numin.action = classnumin.actionresults.entered Then
                            instrument.wavecorrconsttemp = numin.value
                            ' The temporary constant is persisted through the same calib.save call
                            ' and is not sent to the polarimeter.
                            calib.save()
                        End If
                    End If

                End If

                ' Cleared so the quit test below cannot act on a select.
                menus.action = classmenu.menuaction.none
            ElseIf (menus.action And (classmenu.menuaction.left Or classmenu.menuaction.right)) <> 0 Then
                Dim i As Integer

                i = menus.curpos

                ' Left/right presses are consumed with no edit on this menu.
                menus.action = classmenu.menuaction.none
            End If
        End If

        If (menus.action And classmenu.menuaction.dma) <> 0 Then
        ElseIf (menus.action And classmenu.menuaction.quit) <> 0 Then
            Me.DialogResult = DialogResult.Cancel
        End If

        menus.restorefrom(backup)

        setuptext()
        menuupdate()

        'draw the current menu
        Dim formgraphics As Graphics
        ' Draws straight onto the form rather than waiting for a Paint; the Graphics object must
        ' be disposed afterwards.
        formgraphics = Me.CreateGraphics()
        menus.drawmenu(formgraphics)
        formgraphics.Dispose()

        timerUpdateHeader.Enabled = True
    End Sub

    ''' <summary>
    ''' Rebuilds the title, the single item and the count from scratch, which is why menuactions
    ''' calls it after restoring the backup.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        menus.title = "Wave Len. Correction"
        menus.item(0).setup("Wave Const", 1, "")
        menus.count = 1

        ' The label text drives the header, because the timer tick draws labTitle.Text.
        labTitle.Font = stdfont
        labTitle.Text = menus.title

        menuupdate()
    End Sub

    'pass these to the menu class
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        ' The menu class turns the character into an action; menuactions runs only if an action
        ' was produced.
        menus.Menu_KeyPress(sender, e)

        If menus.action <> classmenu.menuaction.none Then
            menuactions()
        End If
    End Sub

    
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Synthetic left-button args at position zero let the key handlers reuse the mouse
        ' handlers.
        Dim args As MouseEventArgs = New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)


        ' Key down only shows the button pressed; the action fires on key up, matching a mouse
        ' release.
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                Me.picboxSoftA_MouseDown(sender, args)
            Case Keys.F2, Keys.Up
                Me.picboxSoftB_MouseDown(sender, args)
            Case Keys.F3, Keys.Down
                Me.picboxSoftC_MouseDown(sender, args)
            Case Keys.F4, Keys.Enter
                Me.picboxSoftD_MouseDown(sender, args)
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim args As MouseEventArgs = New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        ' Left/Right act only when the current item has the left_right_edit flag.
        If Not Me.buttonheld Then
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    Me.picboxSoftA_MouseUp(sender, args)
                Case Keys.F2, Keys.Up
                    Me.picboxSoftB_MouseUp(sender, args)
                Case Keys.F3, Keys.Down
                    Me.picboxSoftC_MouseUp(sender, args)
                Case Keys.F4, Keys.Enter
                    Me.picboxSoftD_MouseUp(sender, args)
                Case Keys.Left
                    If (menus.item(menus.curpos).flags And classmenu.menufl.left_right_edit) <> 0 Then
                        menus.action = classmenu.menuaction.left
                        menuactions()
                    End If
                Case Keys.Right
                    If (menus.item(menus.curpos).flags And classmenu.menufl.left_right_edit) <> 0 Then
                        menus.action = classmenu.menuaction.right
                        menuactions()
                    End If
            End Select
        Else
            Me.buttonheld = False
        End If
    End Sub


    ''' <summary>
    ''' Soft key A, F1 or Escape quits via menuactions.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.quit

        menuactions()
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Up and down only move the cursor and redraw; they do not go through menuactions, so the
        ' timer stays on.
        menus.Menu_Up()

        'draw the current menu
        Dim formgraphics As Graphics
        formgraphics = Me.CreateGraphics()
        menus.drawmenu(formgraphics)
        formgraphics.Dispose()
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.Menu_Down()

        'draw the current menu
        Dim formgraphics As Graphics
        formgraphics = Me.CreateGraphics()
        menus.drawmenu(formgraphics)
        formgraphics.Dispose()
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        Me.picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        ' The colour is restored before the click runs, so the action happens on release.
        Me.picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Button labels come from lang.keyrefs: index 1 for A, and 6, 7 and 8 for B, C and D.
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        Me.picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        Me.picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        Me.picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        Me.picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        Me.picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        Me.picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redraws the header into the same bitmap each tick, using the title label text.
        drawHeader(Me.headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub MenuServiceCalibrationWave_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' A full repaint clears the form, draws the frame, then draws the menu on top.
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub
End Class
