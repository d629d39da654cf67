''' <summary>
''' Runs a timed service test of the Peltier temperature control. The Tick handler of
''' timerCheckProgress moves the progress field through the PROGRESS_ stages, one stage per state:
''' reach and hold the tick at 20, hold a constant drive while it measures temperature spread,
''' measure the external ambient, control to that ambient, then cool 8 degrees below it while it
''' samples the drive voltages. Each check that misses its limit ORs a bit into fail. PROGRESS_DONE
''' restores the saved setpoint and shows either the fault list (panelResultsA, then soft key D to
''' continue) or the numeric summary (panelResultsB). Load saves recordtempdata and takes the
''' setpoint away from its usual source, and those settings stay changed until Closing puts them
''' back. Keyboard keys go to the same handlers as the four soft picture boxes.
''' </summary>
Public Class MenuServiceToolsPeltiercheck

    ''' <summary>
    ''' Off-screen header image, 480 pixels wide. timerUpdateHeader_Tick redraws it and hands it to
    ''' picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, globals.headerheight)

    ''' <summary>
    ''' Stage numbers for progress. Each timer tick runs the branch for the current value only, and
    ''' that branch sets the next value once its exit condition is met.
    ''' </summary>
    Const PROGRESS_START As Integer = 0
    Const PROGRESS_WAITREACHTICK20 As Integer = 1
    Const PROGRESS_STAYINTICK20 As Integer = 2
    Const PROGRESS_CONSTPAUSE As Integer = 3
    Const PROGRESS_CONSTDRIVE As Integer = 4
    Const PROGRESS_MEASEXTAMB As Integer = 5
    Const PROGRESS_CONTROLEXTAMB As Integer = 6
    Const PROGRESS_EXTAMBPAUSE As Integer = 7
    Const PROGRESS_COOLING As Integer = 8
    Const PROGRESS_DONE As Integer = 9
    Const PROGRESS_RESULTA As Integer = 10
    Const PROGRESS_RESULTB As Integer = 11
    Dim progress As Integer
    ''' <summary>
    ''' Bit set of PELTIERTEST_FAIL_ flags. Zero means pass. Load clears it; the stages after the
    ''' first OR bits into it.
    ''' </summary>
    Dim fail As Integer
    Dim quit As Boolean
    ''' <summary>
    ''' One stopwatch shared by every stage. Each stage transition calls Reset then Start, so
    ''' ElapsedMilliseconds always measures time in the current stage.
    ''' </summary>
    Dim sw As New Stopwatch
    Dim minintamb As Single
    Dim maxintamb As Single
    Dim mintcont As Single
    Dim maxtcont As Single
    Dim voutmon As Single
    Dim vout As Single
    Dim backupsetpoint As Single
    Dim peakvout As Single
    Dim peakvoutmon As Single
    Dim sec_stab20 As Single
    Dim sec_stabextamb As Single
    Dim sec_stab10below As Single
    Dim noise_intamb As Single
    Dim noise_tcont As Single
    ''' <summary>
    ''' Running sums of the two drive voltages during cooling. The averages use sumcount, which Load
    ''' resets to 0.
    ''' </summary>
    Dim sumvout As Single
    Dim sumvoutmon As Single
    Dim extamb As Single
    Dim sumcount As Integer
    ''' <summary>
    ''' Holds the caller's recordtempdata setting while this form forces it to 1. Closing writes it
    ''' back.
    ''' </summary>
    Dim backuprecordtempdata As Byte


    ''' <summary>
    ''' The % suffix makes these Integer literals, which are then widened to Single. Values suffixed
    ''' % are minutes or seconds as each stage uses them; the decimal ones are limits in degrees or
    ''' volts.
    ''' </summary>
    Const PELTIERTEST_MINSAT20 As Single = 5%
    Const PELTIERTEST_MINSTOEXTAMB As Single = 10%
    Const PELTIERTEST_STAB20TOUT As Single = 5%
    Const PELTIERTEST_CONSTPAUSE As Single = 20%
    Const PELTIERTEST_CONSTTEST As Single = 60%
    Const PELTIERTEST_DEGCBELOW As Single = 8%
    Const PELTIERTEST_SECSTABEXTAMB As Single = 30%
    Const PELTIERTEST_TCONTSTAB As Single = 0.05
    Const PELTIERTEST_INTAMBSTAB As Single = 0.04
    Const PELTIERTEST_DRIVEBAL As Single = 0.5
    Const PELTIERTEST_MINSBELOWPASS As Single = 15%
    Const PELTIERTEST_MINSBELOW As Single = 15%
    ''' <summary>
    ''' Single-bit values, so they can be ORed together into one result word.
    ''' </summary>
    Const PELTIERTEST_PROG_TCONT As Integer = 1
    Const PELTIERTEST_PROG_INTAMB As Integer = 2
    Const PELTIERTEST_PROG_DRIVEBAL As Integer = 4
    Const PELTIERTEST_PROG_STABAT20 As Integer = 8
    Const PELTIERTEST_PROG_STABATEXTAMB As Integer = 16
    Const PELTIERTEST_PROG_SEC10BELOW As Integer = 32
    Const PELTIERTEST_PROG_SEC10BELOWPASS As Integer = 64
    ''' <summary>
    ''' Each fail code is a distinct power of two, so updateResultsA can test every one on its own
    ''' with And. For example, 8 Or 32 = 40 reports both TCONT unstable and drive unbalanced.
    ''' </summary>
    Const PELTIERTEST_FAIL_TICK20FAIL As Integer = 1
    Const PELTIERTEST_FAIL_TICK20FAILLIMITED As Integer = 2
    Const PELTIERTEST_FAIL_HOLDTICK20 As Integer = 4
    Const PELTIERTEST_FAIL_TCONTUNSTAB As Integer = 8
    Const PELTIERTEST_FAIL_INTAMBUNSTSTAB As Integer = 16
    Const PELTIERTEST_FAIL_DRIVEUNBALANCED As Integer = 32
    Const PELTIERTEST_FAIL_NEVERLIMITED As Integer = 64
    Const PELTIERTEST_FAIL_STABATMINUS10 As Integer = 128
    Const PELTIERTEST_FAIL_STABATEXTAMB As Integer = 256


    ''' <summary>
    ''' When True, the next KeyUp only clears this flag and does not fire the soft-key release
    ''' action.
    ''' </summary>
    Public buttonheld As Boolean

    Private Sub MenuServiceToolsPeltiercheck_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        ' Undoes the Load changes: data recording goes back to its saved value, the setpoint goes
        ' back to its normal source, and any fixed drive left by an aborted run is released.
        globals.config.service.recordtempdata = backuprecordtempdata

        tec.teccontrol.setpointfromactmethod = True
        tec.teccontrol.teccontrolfix = False
        timerCheckProgress.Enabled = False
        timerUpdateHeader.Enabled = False

    End Sub

    ''' <summary>
    ''' While the check timer is stopped, regaining focus resets progress to PROGRESS_START, so the
    ''' sequence begins from the first stage.
    ''' </summary>
    Private Sub MenuServiceToolsPeltiercheck_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus

        If (timerCheckProgress.Enabled = False) Then
            progress = 0
        End If
        ' Both timers are turned on whenever the form gains focus, so the test resumes or starts
        ' automatically.
        timerCheckProgress.Enabled = True
        timerUpdateHeader.Enabled = True

    End Sub

    Private Sub MenuServiceToolsPeltiercheck_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Set generic font for small menu
        globals.layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = Globals.backgroundcolour

        ' Saves the current setting before it is overwritten, so Closing can restore it.
        backuprecordtempdata = globals.config.service.recordtempdata
        globals.config.service.recordtempdata = 1
        ' Stops the setpoint from following its usual source, so the changepeltiersetpoint calls
        ' in the stages control the target during the test.
        tec.teccontrol.setpointfromactmethod = False

        sumcount = 0
        fail = 0
        progress = PROGRESS_START
        panelResultsA.Visible = False
        panelResultsB.Visible = False

        ' The three panels share one position and only their Visible flags change, so the result
        ' views replace the progress view in place.
        panelResultsA.Location = panelProgress.Location
        panelResultsB.Location = panelProgress.Location

        setuptext(True)

        'Update header
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True

    End Sub

    Sub setuptext(Optional ByVal init As Boolean = False)

        'Set generic font for small menu
        labTitle.Font = globals.stdfont

        'Load structure with text and icons
        labTitle.Text = globals.menus.title

    End Sub

    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress

    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        ' A dummy left-button event, so keyboard presses can reuse the mouse handlers of the soft
        ' buttons.
        Dim mea As New System.Windows.Forms.MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        ' F1 to F4 map to soft keys A to D. Escape, Up, Down and Enter are aliases for the same
        ' four keys.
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

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

        Dim mea As New System.Windows.Forms.MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        If (buttonheld = False) Then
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

    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Stops both timers before the form closes, so no stage runs after cancel.
        timerCheckProgress.Enabled = False
        timerUpdateHeader.Enabled = False
        ' Turns the one-second background timer of the measurement display back on while this form
        ' exits.
        frmMeasurementDisplay.timerBackgroundTasksOneSecond.Enabled = True

        ' Setting DialogResult on a form shown with ShowDialog closes it, which raises Closing and
        ' restores the saved settings.
        DialogResult = Windows.Forms.DialogResult.Cancel

    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Soft key D only acts while the fault list is shown. It moves on to the summary, which
        ' the next tick draws.
        If (progress = PROGRESS_RESULTA) Then
            progress = PROGRESS_RESULTB
        End If

    End Sub

    'Handle mouse down on picture box
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown

        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN

    End Sub

    'Handle mouse up on picture box
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp

        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        ' The release restores the colour and then acts as a click. The MouseDown handler only
        ' shows the pressed colour.
        picboxSoftA_Click(sender, e)

    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint

        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)

    End Sub

    'Handle mouse down on picture box
    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown

        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN

    End Sub

    'Handle mouse up on picture box
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp

        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)

    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint

    End Sub

    'Handle mouse down on picture box
    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown

        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN

    End Sub

    'Handle mouse up on picture box
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp

        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)

    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint

    End Sub

    'Handle mouse down on picture box
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown

        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN

    End Sub

    'Handle mouse up on picture box
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp

        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)

    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint

        ' The D label is drawn only on the fault-list screen. The Refresh calls after a stage
        ' change make it appear or disappear.
        If (progress = PROGRESS_RESULTA) Then
            drawbutton(lang.keyrefs(22), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        End If

    End Sub

    'Update the header
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick

        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap

    End Sub

    Private Sub MenuServiceToolsPeltiercheck_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

        'Paint background displaying A B C D flags
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)

    End Sub

    Private Sub Panel1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles panelProgress.Paint

        ' Works on a copy of the wait image, and both the copy and the attributes are disposed
        ' after every paint.
        Dim imgoriginal As New Bitmap(PictureBoxWait.Image)
        Dim imgatt As New System.Drawing.Imaging.ImageAttributes
        ' Uses the colour of the top-left pixel as a colour key, so every pixel of that colour is
        ' drawn transparent over the panel.
        imgatt.SetColorKey(imgoriginal.GetPixel(0, 0), imgoriginal.GetPixel(0, 0))
        Dim destRect1 As New Rectangle(17, 35, imgoriginal.Width, imgoriginal.Height)
        e.Graphics.DrawImage(imgoriginal, destRect1, 0, 0, imgoriginal.Width, imgoriginal.Height, GraphicsUnit.Pixel, imgatt)
        imgatt.Dispose()
        imgoriginal.Dispose()
    End Sub

    Private Sub timerCheckProgress_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerCheckProgress.Tick

        'Select based on state of action
        If (progress = PROGRESS_START) Then

            'First reach tick
            progress = PROGRESS_WAITREACHTICK20
            sw.Reset()
            sw.Start()
            bsprogressbar.minimum = 0
            bsprogressbar.maximum = 100
            bsprogressbar.value = 0

            'Set point already backed up so save to be safe
            backupsetpoint = tec.teccontrol.setpoint
            labprogress.Text = "Waiting to reach tick."
            changepeltiersetpoint(PELTIERTEST_CONSTPAUSE)
            panelProgress.Visible = True

        ElseIf (progress = PROGRESS_WAITREACHTICK20) Then

            'Set progress bar
            bsprogressbar.value = (CSng(sw.ElapsedMilliseconds) / (PELTIERTEST_MINSAT20 * 60 * 1000)) * 100

            'Wait to reach tick
            If (intick() = True) Then

                'Save time to reach tick
                sec_stab20 = sw.ElapsedMilliseconds / 1000

                'Reset counter for next phase
                sw.Reset()
                sw.Start()
                labProgress.Text = "Testing to stay in tick for " & (PELTIERTEST_MINSAT20).ToString("0") & " mins."
                bsprogressbar.value = 0
                progress = PROGRESS_STAYINTICK20

            Else
                'Check to see if failed
                If (sw.ElapsedMilliseconds > (PELTIERTEST_MINSAT20 * 60 * 1000)) Then

                    'Fail
                    fail = PELTIERTEST_FAIL_TICK20FAIL
                    progress = PROGRESS_DONE

                End If

            End If

        ElseIf (progress = PROGRESS_STAYINTICK20) Then

            'Set progress bar
            bsprogressbar.value = (CSng(sw.ElapsedMilliseconds) / (PELTIERTEST_MINSAT20 * 60 * 1000)) * 100

            ' Leaving the tick only sets the flag. The stage moves on only once intick is True
            ' after more than the time limit.
            If (intick() = False) Then

                'Fail
                fail = fail Or PELTIERTEST_FAIL_HOLDTICK20

            ElseIf (sw.ElapsedMilliseconds > (PELTIERTEST_MINSAT20 * 60 * 1000)) Then

                'Takes control from setpoint
                tec.teccontrol.teccontrolfix = True
                sw.Reset()
                sw.Start()
                progress = PROGRESS_CONSTPAUSE
                labProgress.Text = "Constant drive, waiting " & PELTIERTEST_CONSTPAUSE.ToString("0") & " seconds."

            End If

        ElseIf (progress = PROGRESS_CONSTPAUSE) Then

            'Set progress bar
            bsprogressbar.value = (CSng(sw.ElapsedMilliseconds) / (PELTIERTEST_CONSTPAUSE * 1000)) * 100

            If (sw.ElapsedMilliseconds > (PELTIERTEST_CONSTPAUSE * 1000)) Then

                'Always have same temperature so consider these constants to start with
                mintcont = tec.teccontrol.tempdegc(5)
                maxtcont = tec.teccontrol.tempdegc(5)
                minintamb = tec.teccontrol.tempdegc(2)
                maxintamb = tec.teccontrol.tempdegc(2)


                sw.Reset()
                sw.Start()
                progress = PROGRESS_CONSTDRIVE
                labProgress.Text = "Constant drive, testing " & PELTIERTEST_CONSTTEST.ToString("0") & " seconds."

            End If

        ElseIf (progress = PROGRESS_CONSTDRIVE) Then

            'Set progress bar
            bsprogressbar.value = (CSng(sw.ElapsedMilliseconds) / (PELTIERTEST_CONSTTEST * 1000)) * 100

            ' Every tick widens the min/max window for tempdegc(5) and tempdegc(2) until the stage
            ' time runs out.
            If (tec.teccontrol.tempdegc(5) < mintcont) Then
                mintcont = tec.teccontrol.tempdegc(5)
            End If

            If (tec.teccontrol.tempdegc(5) > maxtcont) Then
                maxtcont = tec.teccontrol.tempdegc(5)
            End If

            If (tec.teccontrol.tempdegc(2) < minintamb) Then
                minintamb = tec.teccontrol.tempdegc(2)
            End If

            If (tec.teccontrol.tempdegc(2) > maxintamb) Then
                maxintamb = tec.teccontrol.tempdegc(2)
            End If


            'Split up tasks for different processor cycles to avoid display getting out of sync
            If (sw.ElapsedMilliseconds > (PELTIERTEST_CONSTTEST * 1000)) Then

                'Calculate stats
                noise_intamb = maxintamb - minintamb
                noise_tcont = maxtcont - mintcont

                'Check if stable
                If (noise_intamb > PELTIERTEST_INTAMBSTAB) Then
                    fail = fail Or PELTIERTEST_FAIL_INTAMBUNSTSTAB
                End If

                If (noise_tcont > PELTIERTEST_TCONTSTAB) Then
                    fail = fail Or PELTIERTEST_FAIL_TCONTUNSTAB
                End If

                'Start measuring external ambient
                sw.Reset()
                sw.Start()
                progress = PROGRESS_MEASEXTAMB
                labProgress.Text = "Measuring external ambient - " & PELTIERTEST_SECSTABEXTAMB.ToString("0") & " seconds."

            End If

        ElseIf (progress = PROGRESS_MEASEXTAMB) Then

            'Measure ext amb
            'Set progress bar
            bsprogressbar.value = (CSng(sw.ElapsedMilliseconds) / (PELTIERTEST_SECSTABEXTAMB * 1000)) * 100

            If (sw.ElapsedMilliseconds > (PELTIERTEST_SECSTABEXTAMB * 1000)) Then

                ' The ambient reading is taken once after the 30 s wait. It becomes the target for
                ' this stage and the base for the cooling target.
                extamb = tec.teccontrol.tempdegc(1)

                'Start fan up high
                Fan(1)
                FanSetPower(100)
                sw.Reset()
                sw.Start()
                progress = PROGRESS_CONTROLEXTAMB
                labProgress.Text = "Controlling to external ambient - " & extamb.ToString("0.0")

                'Allow set point to be controlled by app
                tec.teccontrol.teccontrolfix = False

                'Start controlling temperature to ext amb
                changepeltiersetpoint(extamb)

            End If

        ElseIf (progress = PROGRESS_CONTROLEXTAMB) Then

            'Set progress bar
            bsprogressbar.value = (CSng(sw.ElapsedMilliseconds) / (PELTIERTEST_MINSTOEXTAMB * 60 * 1000)) * 100

            'Wait to reach the external ambient but only if at least 10 second as like be good not be in 1 sec reading!
            If (sw.ElapsedMilliseconds > 10000 And intick()) Then

                'Save time to reach ext amb
                sec_stabextamb = sw.ElapsedMilliseconds / 1000

                'Reset counter for next phase
                sw.Reset()
                sw.Start()
                progress = PROGRESS_EXTAMBPAUSE
                labProgress.Text = "Pausing at Ext Amb"

            Else

                'Check to see if failed
                If (sw.ElapsedMilliseconds > (PELTIERTEST_MINSTOEXTAMB * 60 * 1000)) Then

                    'Fail
                    fail = fail Or PELTIERTEST_FAIL_STABATEXTAMB

                    sw.Reset()
                    sw.Start()
                    progress = PROGRESS_EXTAMBPAUSE

                End If

            End If


        ElseIf (progress = PROGRESS_EXTAMBPAUSE) Then

            'Set progress bar
            bsprogressbar.value = (sw.ElapsedMilliseconds / (60 * 1000)) * 100

            'Wait for a minute at ext ambient
            If (sw.ElapsedMilliseconds > 60000) Then

                'Cool down by 8 degrees
                changepeltiersetpoint(extamb - PELTIERTEST_DEGCBELOW)
                sw.Reset()
                sw.Start()
                progress = PROGRESS_COOLING
                labProgress.Text = "Cooling - Waiting to reach tick."

            End If

        ElseIf (progress = PROGRESS_COOLING) Then

            'Set progress bar
            bsprogressbar.value = (CSng(sw.ElapsedMilliseconds) / (PELTIERTEST_MINSBELOW * 60 * 1000)) * 100

            ' After 15 minutes the flag is set and sampling stops. The stage then waits 2 more
            ' minutes (17 in total) before PROGRESS_DONE.
            If (sw.ElapsedMilliseconds > (PELTIERTEST_MINSBELOW * 60 * 1000)) Then

                'Fail as too long to reach -10C
                fail = fail Or PELTIERTEST_FAIL_STABATMINUS10

                'Add extra 2mins to record time above ext amb
                If (sw.ElapsedMilliseconds > ((PELTIERTEST_MINSBELOW + 2) * 60 * 1000)) Then
                    progress = PROGRESS_DONE
                End If

            Else

                'Rest cooling tmp-1
                If (sw.ElapsedMilliseconds > 10000) Then

                    If (intick()) Then

                        'Record time
                        sec_stab10below = sw.ElapsedMilliseconds / 1000

                        'Flag when tested to show result screen next loop
                        progress = PROGRESS_DONE

                        'Check balance of drive voltages over time
                        If (sumcount > 0) Then
                            ' Compares the average of the two drive voltages over every sample.
                            ' For example, sums of 120 and 110 over 100 samples give 1.2 and 1.1,
                            ' a difference of 0.1, which is within 0.5.
                            If (Math.Abs((sumvout / sumcount) - (sumvoutmon / sumcount)) > PELTIERTEST_DRIVEBAL) Then
                                fail = fail Or PELTIERTEST_FAIL_DRIVEUNBALANCED
                            End If
                        Else
                            ' No voltage samples were taken, because the tick was met on the first
                            ' tick after 10 seconds.
                            fail = fail Or PELTIERTEST_FAIL_NEVERLIMITED
                        End If

                    Else

                        vout = tec.tecdatablockrx.volt(0)
                        voutmon = tec.tecdatablockrx.volt(1)

                        'Get peak output for peltiers during cooling whilst
                        'actively controlling the PID loop
                        If (vout < peakvout Or sumcount = 0) Then
                            peakvout = vout
                        End If

                        If (voutmon < peakvoutmon Or sumcount = 0) Then
                            peakvoutmon = voutmon
                        End If

                        sumvout += vout
                        sumvoutmon += voutmon
                        sumcount += 1
                    End If

                End If
            End If

        ElseIf (progress = PROGRESS_DONE) Then

            'Restore settings
            changepeltiersetpoint(backupsetpoint)
            ' Cleared first, because updateResultsA only appends lines to this label.
            labFaults.Text = ""
            panelProgress.Visible = False

            'Show pass
            If (fail > 0) Then
                labResult.Text = "Fail"
                updateResultsA()
                progress = PROGRESS_RESULTA
                picboxSoftD.Refresh()
                panelResultsA.Visible = True
                panelResultsB.Visible = False
            Else
                ' With no failures the fault list is skipped and the next tick shows the summary
                ' directly.
                progress = PROGRESS_RESULTB
            End If

        ElseIf (progress = PROGRESS_RESULTB) Then

            ' This branch runs on every later tick, so the summary labels are rewritten until the
            ' form closes.
            updateResultsB()
            picboxSoftD.Refresh()
            panelResultsA.Visible = False
            panelResultsB.Visible = True
        End If

    End Sub

    Private Sub updateResultsA()

        'Update results
        'Update reasons for failure
        Dim faultLabel As Label

        ' Each set flag adds one line, in a fixed order that does not follow the bit order, so
        ' several failures show as several lines.
        If ((fail And PELTIERTEST_FAIL_TICK20FAIL) <> 0) Then
            faultLabel = labFaults
            faultLabel.Text = faultLabel.Text & "Failed to reach 20" & vbCrLf
        End If

        If ((fail And PELTIERTEST_FAIL_TICK20FAILLIMITED) <> 0) Then
            faultLabel = labFaults
            faultLabel.Text = faultLabel.Text & "Failed to reach 20, drive limited" & vbCrLf
        End If

        If ((fail And PELTIERTEST_FAIL_HOLDTICK20) <> 0) Then
            faultLabel = labFaults
            faultLabel.Text = faultLabel.Text & "Failed to hold tick at 20" & vbCrLf
        End If


        If ((fail And PELTIERTEST_FAIL_INTAMBUNSTSTAB) <> 0) Then
            faultLabel = labFaults
            faultLabel.Text = faultLabel.Text & "Noise on SPARE1" & vbCrLf
        End If

        If ((fail And PELTIERTEST_FAIL_TCONTUNSTAB) <> 0) Then
            faultLabel = labFaults
            faultLabel.Text = faultLabel.Text & "TCONT unstabile" & vbCrLf
        End If

        If ((fail And PELTIERTEST_FAIL_STABATEXTAMB) <> 0) Then
            faultLabel = labFaults
            faultLabel.Text = faultLabel.Text & "Failed to reach ext amb" & vbCrLf
        End If

        If ((fail And PELTIERTEST_FAIL_STABATMINUS10) <> 0) Then
            faultLabel = labFaults
            faultLabel.Text = faultLabel.Text & "Failed to reach 10 below ext amb" & vbCrLf
        End If

        If ((fail And PELTIERTEST_FAIL_DRIVEUNBALANCED) <> 0) Then
            faultLabel = labFaults
            faultLabel.Text = faultLabel.Text & "Drive voltage not balanced" & vbCrLf
        End If

        If ((fail And PELTIERTEST_FAIL_NEVERLIMITED) <> 0) Then
            faultLabel = labFaults
            faultLabel.Text = faultLabel.Text & "Peltiers were never limited" & vbCrLf
        End If

    End Sub


    Private Sub updateResultsB()

        'Update results
        If (fail = 0) Then
            labResultsB.Text = "Pass"
        Else
            labResultsB.Text = "Fail"
        End If

        labNoiseSPARE1.Text = noise_intamb.ToString("0.000")
        labNoisetcont.Text = noise_tcont.ToString("0.000")
        ' Shows the absolute difference of the average drive voltages, followed by each average in
        ' brackets, from the sums built during cooling.
        labDriveDiff.Text = Math.Abs((sumvout / sumcount) - (sumvoutmon / sumcount)).ToString("0.000") & "  -  (" & Math.Abs(sumvout / sumcount).ToString("0.00") & "," & Math.Abs(sumvoutmon / sumcount).ToString("0.00") & ")"
        labSec10below.Text = sec_stab10below.ToString


    End Sub


End Class
