''' <summary>
''' A WinForms dialog runs a timed Peltier performance test as a state machine driven by
''' timerCheckProgress. On load it saves the current setpoint, sets the setpoint to 70 and asks for
''' the number of hours to hold at 70. If a number is entered, the timers start; otherwise the saved
''' setpoint is restored and the form returns Abort. Each tick advances `progress` through these
''' phases: reach tick at 70, hold for the given hours, recover after water at 20 is applied, reach
''' tick at 20, then recover again at 20. Timeouts and loss of tick are ORed into the `fail` bits,
''' which the result pages read. Soft key D moves from result page A to page B, soft key A cancels,
''' and Closing restores the saved setpoint.
''' </summary>
Public Class MenuServiceToolsPeltierPerformance
    ''' <summary>
    ''' Redrawn by each header tick and assigned to picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, globals.headerheight)

    ''' <summary>
    ''' The tick handler reads SEC20AT70 (300 s), MINTO20 (30 min) and SEC20AT20 (60 s) as phase
    ''' timeouts. The 15-minute limit for reaching 70 is written there directly as 900 * 1000 ms.
    ''' </summary>
    Const PELTIERPERTEST_MINTO70 As Integer = 15
    Const PELTIERPERTEST_MINAT70 As Integer = 720
    Const PELTIERPERTEST_SEC20AT70 As Integer = 300
    Const PELTIERPERTEST_MINTO20 As Integer = 30
    Const PELTIERPERTEST_SEC20AT20 As Integer = 60

    Const PELTIERPERTEST_PROGRESS_STABAT70 As Integer = 1
    Const PELTIERPERTEST_PROGRESS_PAUSEAT70 As Integer = 2
    Const PELTIERPERTEST_PROGRESS_STAB20AT70 As Integer = 4
    Const PELTIERPERTEST_PROGRESS_STABAT20 As Integer = 8
    Const PELTIERPERTEST_PROGRESS_STAB20AT20 As Integer = 16

    ''' <summary>
    ''' Each flag is a distinct power of two, so several combine in `fail` with Or and are tested
    ''' with And on result page A. For example, failing to reach 70 and failing to reach 20 gives 1
    ''' Or 8 = 9.
    ''' </summary>
    Const PELTIERPERTEST_FAIL_NOT70 As Integer = 1
    Const PELTIERPERTEST_FAIL_UNSTABAT70 As Integer = 2
    Const PELTIERPERTEST_FAIL_STAB20AT70 As Integer = 4
    Const PELTIERPERTEST_FAIL_STAB20 As Integer = 8
    Const PELTIERPERTEST_FAIL_STAB20AT20 As Integer = 16

    ''' <summary>
    ''' States of `progress`, listed in the order the tick handler walks them. SHOWRESULTA is
    ''' entered either after the last phase or early, when 70 is not reached.
    ''' </summary>
    Const PROGRESS_START As Integer = 0
    Const PROGRESS_WAITREACHTICK70 As Integer = 1
    Const PROGRESS_PAUSEAT70 As Integer = 2
    Const PROGRESS_STAB20AT70_WAITPRESSERUP As Integer = 3
    Const PROGRESS_STAB20AT70_WAITPRESSERDOWN As Integer = 4
    Const PROGRESS_STAB20AT70_CONTROL As Integer = 5
    Const PROGRESS_STAB20 As Integer = 6
    Const PROGRESS_STAB20AT20_WAITPRESSERUP As Integer = 7
    Const PROGRESS_STAB20AT20_WAITPRESSERDOWN As Integer = 8
    Const PROGRESS_STAB20AT20_CONTROL As Integer = 9
    Const PROGRESS_SHOWRESULTA As Integer = 10
    Const PROGRESS_SHOWRESULTB As Integer = 11
    Const PROGRESS_FINISH As Integer = 12

    ''' <summary>
    ''' `progress` is the current state. `sw` times the current phase and is reset at each phase
    ''' change, so every elapsed-time check is relative to the start of that phase.
    ''' </summary>
    Dim progress As Integer
    Dim sw As New Stopwatch
    Dim ts As String
    Dim ypos As Byte
    ''' <summary>
    ''' Holds the ORed fail flags; all five together make 31, which fits a Byte.
    ''' </summary>
    Dim fail As Byte
    ''' <summary>
    ''' Set to 255 when the hours dialog is not completed, otherwise 0.
    ''' </summary>
    Dim quit As Byte
    Dim i As Byte
    Dim ok As Byte
    ''' <summary>
    ''' The setpoint in force before the test. It is restored on cancel, on abort, on closing and
    ''' after a recovery at 20.
    ''' </summary>
    Dim backupsetpoint As Single
    ''' <summary>
    ''' The min_ values are phase durations in minutes and sec_stab20at20 is in seconds. peaktemp is
    ''' the highest teccontrol.tempdegc(4) seen on any progress tick.
    ''' </summary>
    Dim min_stab70, min_stab20, min_stab20at70, sec_stab20at20, hoursat70, peaktemp As Single
    Dim starttime As DateTime
    Dim timeout As DateTime
    Dim presetmenuindex As Integer = 0
    ''' <summary>
    ''' When True, the next KeyUp only clears this flag and does not fire a soft key.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub MenuServiceToolsPeltierPerformance_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour

        ' Captured before the setpoint is changed to 70, so the test can restore it.
        backupsetpoint = teccontrol.setpoint
        ' The result panels sit exactly over the progress panel, so each state only has to switch
        ' visibility.
        panelResultsA.Location = panelProgress.Location
        panelResultsB.Location = panelProgress.Location
        panelProgress.Visible = True
        panelResultsA.Visible = False
        panelResultsB.Visible = False

        backupsetpoint = teccontrol.setpoint
        ' Kept False for the whole test; Closing sets it back to True.
        teccontrol.setpointfromactmethod = False
        ' Heating starts and `sw` starts before the modal hours dialog. Time spent in the dialog
        ' therefore counts toward the 900 s reach window and toward min_stab70.
        changepeltiersetpoint(70)
        sw.Reset()
        sw.Start()
        starttime = DateTime.Now

        numin.title = "Peltier Performance Test"
        numin.caption = "Hours at 70'C:"
        numin.dform = &H80  '2 dp
        numin.minst = classnumin.states.decimalpoint
        numin.maxst = classnumin.states.negativeexp
        ' The dialog is pre-filled with 12 hours.
        numin.value = 12
        numin.showdialog()
        quit = 0
        ' Only an entered value starts the test. Cancelling restores the setpoint at once and ends
        ' the form with Abort.
        If numin.action = classnumin.actionresults.entered Then
            hoursat70 = numin.value
            ' Results are cleared before the timers are enabled, so the first tick starts from a
            ' clean state.
            fail = 0
            peaktemp = 0
            progress = PROGRESS_START
            timerCheckProgress.Enabled = True
            timerUpdateHeader.Enabled = True
        Else
            changepeltiersetpoint(backupsetpoint)
            DialogResult = Windows.Forms.DialogResult.Abort
            quit = 255
        End If

        ' Synchronize time display immediately
        timerUpdateHeader_Tick(sender, e)

        ' The header timer is enabled whichever way the dialog ended.
        timerUpdateHeader.Enabled = True

    End Sub

    Private Sub MenuServiceToolsPeltierPerformance_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        ' The timers are stopped before the setpoint is restored, so no later progress tick can
        ' change the setpoint again.
        teccontrol.setpointfromactmethod = True
        timerCheckProgress.Enabled = False
        timerUpdateHeader.Enabled = False

        Threading.Thread.Sleep(1000) 'needed to prevent a bang later due to im4 sending current over
        changepeltiersetpoint(backupsetpoint)
    End Sub

    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

        menus.Menu_KeyPress(sender, e)


        If menus.action Then
        End If
    End Sub

    ''' <summary>
    ''' F1/Escape, F2/Up, F3/Down and F4/Enter map to soft keys A to D, using synthetic left-button
    ''' arguments. KeyDown only shows the pressed colour; the action runs on KeyUp.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim mea As MouseEventArgs

        mea = New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)


        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, mea)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, mea)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, mea)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, mea)
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim mea As MouseEventArgs

        mea = New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        ' A held button suppresses exactly one KeyUp action.
        If buttonheld = False Then
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, mea)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, mea)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, mea)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, mea)
            End Select
        Else
            buttonheld = False
        End If
    End Sub


    ''' <summary>
    ''' Both timers stop before the setpoint is restored. Setting DialogResult closes a modally
    ''' shown form, and Closing then restores the setpoint a second time.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        timerCheckProgress.Enabled = False
        timerUpdateHeader.Enabled = False
        changepeltiersetpoint(backupsetpoint)
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Acts only on result page A. Page B is filled in by the next progress tick.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If progress = PROGRESS_SHOWRESULTA Then
            progress = PROGRESS_SHOWRESULTB
        End If
    End Sub


    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    ''' <summary>
    ''' MouseUp runs the click action, so mouse presses and keys share one path.
    ''' </summary>
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub

    ''' <summary>
    ''' The label text comes from lang.keyrefs(1).
    ''' </summary>
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        Dim s As String

        s = lang.keyrefs(1)
        drawbutton(s, e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub

    ''' <summary>
    ''' The D label is drawn only on result page A. The Refresh at the end of the page A state
    ''' triggers this handler.
    ''' </summary>
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        Dim s As String

        If progress = PROGRESS_SHOWRESULTA Then
            s = lang.keyrefs(22)
            drawbutton(s, e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        End If
    End Sub


    ''' <summary>
    ''' Called directly from Load as well as on timer ticks.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub MenuServiceToolsPeltierPerformance_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
    End Sub

    ''' <summary>
    ''' Draws a copy of PictureBoxWait's image onto panelProgress at (34, 38), with the colour of
    ''' its top-left pixel made transparent. The drawing goes through CreateGraphics, so it does not
    ''' persist across repaints; it is repeated on every tick while waiting to reach 70.
    ''' </summary>
    Private Sub drawquestionmark()
        'get the bitmap 
        Dim bm As Bitmap = New Bitmap(PictureBoxWait.Image)
        'set a color to be transparent
        Dim attr = New Imaging.ImageAttributes
        ' The same colour is used as the low and high key, so only that exact colour becomes
        ' transparent.
        attr.SetColorKey(bm.GetPixel(0, 0), bm.GetPixel(0, 0))
        'rectangle to draw bitmap image
        Dim rect = New Rectangle(34, 38, bm.Width, bm.Height)
        'get the graphic object from panelProgress
        Dim g As Graphics = Me.panelProgress.CreateGraphics
        'draw the bm on graphic g using the rectangle and draw with the attributes attr
        g.DrawImage(bm, rect, 0, 0, bm.Width, bm.Height, GraphicsUnit.Pixel, attr)
        ' The graphics object, the attributes and the bitmap copy are all disposed on every call.
        g.Dispose()
        attr.Dispose()
        bm.Dispose()
    End Sub


    ''' <summary>
    ''' True only when peltiercontrol is 1 and peltier.status is 0. `And` on Booleans does not
    ''' short-circuit, so both sides are always evaluated.
    ''' </summary>
    Function intick() As Boolean
        intick = (peltiercontrol = 1) And (peltier.status = 0)
    End Function

    ''' <summary>
    ''' The Static locals keep their values between ticks. Nothing in the handler resets
    ''' waitingintick or stabilisesw once they have been set.
    ''' </summary>
    Private Sub timerCheckProgress_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerCheckProgress.Tick
        Static waitingpresserup As Boolean = False
        Static stabilisesw As New Stopwatch
        Static waitingintick As Boolean = False

        ' The peak is tracked on every tick, in every state.
        If teccontrol.tempdegc(4) > peaktemp Then
            peaktemp = teccontrol.tempdegc(4)
        End If

        Select Case progress

            Case PROGRESS_START
                panelProgress.Visible = True
                labProgress.Text = "Waiting to reach tick."
                panelResultsA.Visible = False
                panelResultsB.Visible = False
                progress = PROGRESS_WAITREACHTICK70

            Case PROGRESS_WAITREACHTICK70
                drawquestionmark()
                ' Percent of 900 s; for example, 450 000 ms gives 50.
                bsprogressbar.value = sw.ElapsedMilliseconds / (900 * 1000) * 100 '15 mins
                ' The first in-tick tick starts stabilisesw. Once it reaches 60 s, waitingintick
                ' is set. On the next in-tick tick, min_stab70 is recorded. stabilisesw is never
                ' stopped when tick is lost, so the 60 s counts from the first entry into tick.
                If intick() Then
                    If waitingintick Then
                        min_stab70 = sw.ElapsedMilliseconds / 1000 / 60
                        sw.Reset()
                        sw.Start()
                        labProgress.Text = "Testing to stay in tick for " & hoursat70.ToString("0") & " hours."
                        bsprogressbar.value = 0
                        progress = PROGRESS_PAUSEAT70
                    Else
                        If Not stabilisesw.IsRunning Then
                            stabilisesw.Reset()
                            stabilisesw.Start()
                        Else
                            If stabilisesw.ElapsedMilliseconds < 60 * 1000 Then
                                labProgress.Text = "Allowing 60 seconds to stabilise at tick."
                            Else
                                waitingintick = True
                            End If
                        End If
                    End If
                Else
                    ' A fail is recorded only if the sample is out of tick after 900 s. If it is
                    ' in tick, the stabilisation path can still proceed.
                    If sw.ElapsedMilliseconds > 900 * 1000 Then
                        fail = fail Or PELTIERPERTEST_FAIL_NOT70
                        progress = PROGRESS_SHOWRESULTA    'maybe return to error
                    End If
                End If

            ' Losing tick sets a sticky fail bit but keeps the hold running. Completion is checked
            ' only on in-tick ticks. For example, 12 hours is 43 200 000 ms, and at 6 hours the
            ' bar shows 50.
            Case PROGRESS_PAUSEAT70
                If Not intick() Then
                    fail = fail Or PELTIERPERTEST_FAIL_UNSTABAT70
                Else
                    If sw.ElapsedMilliseconds > (hoursat70 * 60 * 60 * 1000) Then
                        progress = PROGRESS_STAB20AT70_WAITPRESSERUP
                        bsprogressbar.Visible = False
                        labProgress.Text = "Please apply water at 20'C"
                    Else
                        bsprogressbar.value = sw.ElapsedMilliseconds / 1000 / 60 / 60 / hoursat70 * 100
                    End If
                End If

            ' presserposition() must first return False and then True. This requires a fresh
            ' lowering of the presser after the prompt.
            Case PROGRESS_STAB20AT70_WAITPRESSERUP
                If Not presserposition() Then
                    progress = PROGRESS_STAB20AT70_WAITPRESSERDOWN
                End If

            Case PROGRESS_STAB20AT70_WAITPRESSERDOWN
                If presserposition() Then
                    progress = PROGRESS_STAB20AT70_CONTROL
                    sw.Reset()
                    sw.Start()
                    labProgress.Text = "Controlling sample back to 70"
                    bsprogressbar.value = 0
                    bsprogressbar.Visible = True
                    waitingpresserup = False
                End If

            ' The phase has two steps: first wait for the applied water to knock the sample out of
            ' tick, then time its return to tick, measured from presser down. Past 300 s a fail
            ' bit is set, but the state still waits for tick.
            Case PROGRESS_STAB20AT70_CONTROL
                If waitingpresserup Then
                    If intick() Then
                        min_stab20at70 = sw.ElapsedMilliseconds / 1000 / 60
                        ' The next phase targets 20, with `sw` restarted from this point.
                        changepeltiersetpoint(20)
                        sw.Reset()
                        sw.Start()
                        labProgress.Text = "Waiting to reach tick at 20'C."
                        progress = PROGRESS_STAB20
                    Else
                        'are we taking too long
                        If (sw.ElapsedMilliseconds / 1000) > PELTIERPERTEST_SEC20AT70 Then
                            fail = fail Or PELTIERPERTEST_FAIL_STAB20AT70
                        Else
                            bsprogressbar.value = sw.ElapsedMilliseconds / 1000 / PELTIERPERTEST_SEC20AT70 * 100
                        End If
                    End If
                Else
                    If Not intick() Then
                        waitingpresserup = True
                    End If
                End If

            Case PROGRESS_STAB20
                ' Past 30 minutes the fail bit is set, but the state still waits for tick. For
                ' example, 15 minutes gives a bar of 50.
                If intick() Then
                    min_stab20 = sw.ElapsedMilliseconds / 1000 / 60
                    sw.Reset()
                    sw.Start()
                    labProgress.Text = "Apply water at 20'C."
                    bsprogressbar.Visible = False
                    progress = PROGRESS_STAB20AT20_WAITPRESSERUP
                Else
                    'are we taking too long
                    If (sw.ElapsedMilliseconds / 1000 / 60) > PELTIERPERTEST_MINTO20 Then
                        fail = fail Or PELTIERPERTEST_FAIL_STAB20
                    Else
                        bsprogressbar.value = sw.ElapsedMilliseconds / 1000 / 60 / PELTIERPERTEST_MINTO20 * 100
                    End If
                End If

            ' The same up-then-down presser sequence as at 70.
            Case PROGRESS_STAB20AT20_WAITPRESSERUP
                If Not presserposition() Then
                    progress = PROGRESS_STAB20AT20_WAITPRESSERDOWN
                End If

            Case PROGRESS_STAB20AT20_WAITPRESSERDOWN
                If presserposition() Then
                    progress = PROGRESS_STAB20AT20_CONTROL
                    sw.Reset()
                    sw.Start()
                    labProgress.Text = "Controlling sample back to 20"
                    bsprogressbar.value = 0
                    bsprogressbar.Visible = True
                    waitingpresserup = False
                End If

            Case PROGRESS_STAB20AT20_CONTROL
                'look for 60 seconds
                If (sw.ElapsedMilliseconds / 1000) > PELTIERPERTEST_SEC20AT20 Then
                    If Not waitingpresserup Then
                        sec_stab20at20 = 0
                    Else
                        fail = fail Or PELTIERPERTEST_FAIL_STAB20AT20
                        sec_stab20at20 = 99.9
                    End If
                    progress = PROGRESS_SHOWRESULTA
                Else
                    bsprogressbar.value = sw.ElapsedMilliseconds / 1000 / 60 * 100
                End If
                ' This runs after the timeout check in the same tick. A recovery within the window
                ' records elapsed ms / 1,000 and restores the saved setpoint. The timeout path
                ' leaves the 20 °C setpoint for Closing or soft key A to restore.
                If waitingpresserup Then
                    If intick() Then
                        sec_stab20at20 = sw.ElapsedMilliseconds / 1000
                        changepeltiersetpoint(backupsetpoint)
                        labProgress.Text = "Finished."
                        bsprogressbar.Visible = False
                        progress = PROGRESS_SHOWRESULTA
                    End If
                Else
                    If Not intick() Then
                        waitingpresserup = True
                    End If
                End If

            Case PROGRESS_SHOWRESULTA

                ' Rebuilt on every tick while on page A. labFaults is cleared first so that lines
                ' do not accumulate.
                If fail = 0 Then
                    labResult.Text = "Pass"
                Else
                    labResult.Text = "Fail"
                End If
                labFaults.Text = ""

                If (fail And PELTIERPERTEST_FAIL_NOT70) <> 0 Then
                    labFaults.Text += "Failed to reach 70'C" & vbCrLf
                End If
                If (fail And PELTIERPERTEST_FAIL_UNSTABAT70) <> 0 Then
                    labFaults.Text += "Failed to stay in tick at 70'C" & vbCrLf
                End If
                If (fail And PELTIERPERTEST_FAIL_STAB20AT20) <> 0 Then
                    labFaults.Text += "Failed to stabilise sample at 20 to 20'C" & vbCrLf
                End If
                If (fail And PELTIERPERTEST_FAIL_STAB20AT70) <> 0 Then
                    labFaults.Text += "Failed to stabilise sample at 20 to 70'C" & vbCrLf
                End If
                If (fail And PELTIERPERTEST_FAIL_STAB20) <> 0 Then
                    labFaults.Text += "Failed to stabilise back to 20'C"
                End If
                panelProgress.Visible = False
                panelResultsA.Visible = True
                panelResultsB.Visible = False
                ' Repaints soft key D so its label appears on page A.
                picboxSoftD.Refresh()

            Case PROGRESS_SHOWRESULTB
                ' Page B copies the pass/fail text from page A and shows each phase time, with the
                ' peak temperature next to the time to 70.
                labResultsB.Text = labResult.Text
                labMinsTo70.Text = min_stab70.ToString("0.0") & " (" & peaktemp.ToString("0.0") & "°C max)"
                labSample20To70.Text = min_stab20at70.ToString("0.0")
                labMinsTo20.Text = min_stab20.ToString("0.0")
                labSample20To20.Text = sec_stab20at20.ToString("0.0")
                panelProgress.Visible = False
                panelResultsA.Visible = False
                panelResultsB.Visible = True

            Case PROGRESS_FINISH
                ' Restores the saved setpoint on every tick spent in this state.
                changepeltiersetpoint(backupsetpoint)

            Case Else
        End Select
    End Sub

End Class
