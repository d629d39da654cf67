' A WinForms dialog for factory span calibration. It lists the last span date, the spanconst and
' vledsp constants, and an effective wavelength worked out from spanconst. Selecting row 1 or 2
' opens a numeric entry dialog, and a confirmed value is written to optics.calib.factory, sent to
' polsensor and saved. F1–F4, Escape, Up, Down and Enter act like the four soft buttons: a press
' only recolours the button, and the release runs the action. Every action goes through
' menuactions, which saves the shared menus cursor state, handles the action, restores that state,
' rebuilds the rows and redraws them.
Partial Public Class MenuServiceCalibrationFactoryspan

#Region "Member Variables"
    ''' <summary>
    ''' Redrawn on every header timer tick and then shown in picboxHeaderInfo; it is 480 pixels wide
    ''' and headerheight pixels tall.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)

    Dim softkeycaption() As String = {"Quit", "Up", "Down", "Select"}
    ''' <summary>
    ''' While True, the next KeyUp only clears this flag, so that one key release does not fire a
    ''' soft button.
    ''' </summary>
    Public buttonheld As Boolean
#End Region


    ''' <summary>
    ''' Draws the header once right away instead of waiting for the first timer tick, then builds
    ''' the rows with init so the cursor starts at the top.
    ''' </summary>
    Private Sub MenuServiceCalibrationFactoryspan_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour

        timerUpdateHeader_Tick(sender, e)

        setuptext(True)
    End Sub
    ''' <summary>
    ''' Refreshes the displayed values from optics.calib.factory. It is called after every rebuild
    ''' and action, so edits show up at once.
    ''' </summary>
    Public Sub menuupdate()

        'Values and setup
        Dim lscalib(,) As Single = {{278.5679F, 310.8627F}, {422.0138F, 457.9712F}}

        menus.item(0).value = optics.calib.factory.lastspandate
        menus.item(1).value = optics.calib.factory.spanconst.ToString("0.00000")
        menus.item(2).value = optics.calib.factory.vledsp.ToString("0.000")
        Dim lambdaeffective As Single
        lambdaeffective = lscalib(0, 0) * optics.calib.factory.spanconst + lscalib(0, 1)
        menus.item(3).value = lambdaeffective.ToString("0.0")


    End Sub
    ''' <summary>
    ''' The header timer is stopped while an action runs and is re-enabled only at the end, after
    ''' the redraw.
    ''' </summary>
    Public Sub menuactions()
        Dim savestate As New classmenu

        timerUpdateHeader.Enabled = False

        ' The cursor state is saved here and put back after the action, so opening a dialog or
        ' changing values does not move the selection.
        menus.backupto(savestate)

        ' Rows whose flags include the bit with value 4 skip all selection handling. Quit is still
        ' checked below.
        If (menus.item(menus.curpos).flags And 4) = 0 Then
            If menus.action And classmenu.menuaction.selected Then
                ' Only rows 1 and 2 open an entry dialog. Selecting any other row just clears the
                ' action.
                Select Case menus.curpos
                    Case 1, 2
                        With numin
                            .title = menus.item(menus.curpos).name
                            .caption = "Value:"
                            .dform = classnumin.dateformat.normal
                            .minst = classnumin.states.negative
                            .maxst = classnumin.states.exponent
                            If menus.curpos = 1 Then
                                .value = optics.calib.factory.spanconst
                            Else
                                .value = optics.calib.factory.vledsp
                            End If
                            .showdialog()
                            ' If the dialog closes in any other way, the stored constants stay as
                            ' they were.
                            If .action = classnumin.actionresults.entered Then
                                If menus.curpos = 1 Then
                                    optics.calib.factory.spanconst = .value
                                Else
                                    optics.calib.factory.vledsp = .value
                                End If

                                ' The new value goes to the sensor first and is then saved, so the
                                ' instrument and the stored calibration stay in step.
                                polsensor.sendpolcalib()
                                optics.calib.save()
                            End If
                        End With
                End Select
                menus.action = classmenu.menuaction.none
            ElseIf menus.action And (classmenu.menuaction.dateselect Or classmenu.menuaction.timeselect Or classmenu.menuaction.numinentry Or classmenu.menuaction.listselect) Then
                Dim pointer As Integer = menus.curpos

                menus.action = classmenu.menuaction.none

            End If

        End If

        If menus.action And classmenu.menuaction.dma Then

        ElseIf menus.action And classmenu.menuaction.quit Then
            ' Setting DialogResult closes a form that was shown with ShowDialog and reports Cancel
            ' to the caller.
            Me.DialogResult = DialogResult.Cancel
        End If
        menus.restorefrom(savestate)

        ' setuptext keeps curpos and toppos, so after every action the cursor stays on its row.
        setuptext()
        menuupdate()

        ' Draws straight onto the form instead of invalidating it, so the menu updates before the
        ' timer starts again.
        Dim mygraphics As Graphics = Me.CreateGraphics()

        menus.drawmenu(mygraphics)
        mygraphics.Dispose()
        timerUpdateHeader.Enabled = True
    End Sub


    ''' <summary>
    ''' Defines the five rows (indexes 0–4). Only when init is True does it reset toppos and curpos
    ''' to 0. Otherwise the current scroll and selection are kept.
    ''' </summary>
    Public Sub setuptext(Optional ByVal init As Boolean = False)
        menus.dma = ""
        menus.title = "Factory Span"

        menus.item(0).setup("Date", 1)
        menus.item(1).setup("spanconst", 1)
        menus.item(2).setup("vledsp", 1)
        menus.item(3).setup("Eff. Wavelength", 1)


        menus.item(4).setup("Re-Span...", 0)


        If init Then
            menus.toppos = 0
            menus.curpos = 0
        End If

        ' The count must match the five rows set up above.
        menus.count = 5

        labTitle.Font = stdfont
        labTitle.Text = menus.title

        menuupdate()

    End Sub

    ''' <summary>
    ''' The menu object reads the key first. Any nonzero action it sets is then handled by
    ''' menuactions.
    ''' </summary>
    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress


        menus.Menu_KeyPress(sender, e)

        If menus.action Then
            menuactions()

        End If

    End Sub
    ''' <summary>
    ''' These handlers only change the button colour. The matching KeyUp triggers the actual action,
    ''' so holding a key does not repeat it.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim mousebutton As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0) 'Mouse eventargs for the button press simulations

        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, mousebutton)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, mousebutton)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, mousebutton)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, mousebutton)

        End Select
    End Sub

    ''' <summary>
    ''' Left and Right go to menuactions only when the current row's flags include the bit with
    ''' value 2. On other rows they do nothing.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim mousebutton As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0) 'Mouse eventargs for the button press simulations
        If Not buttonheld Then
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, mousebutton)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, mousebutton)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, mousebutton)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, mousebutton)
                Case Keys.Left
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
    ''' <summary>
    ''' Quit is handled inside menuactions, which sets the Cancel dialog result.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        menus.action = classmenu.menuaction.quit
        menuactions()

    End Sub

    ''' <summary>
    ''' Moving the cursor redraws the menu but does not go through menuactions, so the values are
    ''' not reloaded.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.Menu_Up()

        Dim mygraphics As Graphics = Me.CreateGraphics()
        menus.drawmenu(mygraphics)
        mygraphics.Dispose()
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.Menu_Down()
        Dim mygraphics As Graphics = Me.CreateGraphics()
        menus.drawmenu(mygraphics)
        mygraphics.Dispose()
    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        menus.action = classmenu.menuaction.selected
        menuactions()
    End Sub
    ''' <summary>
    ''' Friend access lets other code in the assembly show this button as pressed.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    ''' <summary>
    ''' The Click subs have no Handles clause, so this MouseUp, or a KeyUp that calls it, is the
    ''' only way their action runs.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP

        Me.picboxSoftA_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Each soft button's label comes from lang.keyrefs: indexes 1, 6, 7 and 8 for buttons A to D.
    ''' </summary>
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP

        Me.picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(lang.keyrefs(6), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP

        Me.picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(lang.keyrefs(7), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP

        Me.picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(lang.keyrefs(8), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub
    ''' <summary>
    ''' Repaints the shared header bitmap with the current title and hands it back to the picture
    ''' box on each tick.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text)

        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' A full repaint clears the form, then draws the frame and the menu rows in that order, so the
    ''' rows sit on top of the frame.
    ''' </summary>
    Private Sub MenuServiceCalibrationFactoryspan_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
        menus.drawmenu(e.Graphics)
    End Sub
End Class
