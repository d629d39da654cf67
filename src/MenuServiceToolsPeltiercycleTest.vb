' Runs a timed Peltier temperature-cycling test on a service form. Load first backs up the
' setpoint, tick tolerance and temperature-recording setting, then creates a CSV log, drives the
' setpoint to the lower value and starts two timers. timerCheckProgress_Tick is a state machine
' over the PROGRESS_ constants. At each setpoint it waits for the controller to be in tick, allows
' a stabilising period, then holds for a set number of minutes while noting any drop out of tick,
' alternating lower and upper setpoints for noofcycles cycles. Per-cycle timings go into the
' results list and each step is appended to the log through recordProgress. The cancel soft key
' moves the machine to PROGRESS_CLOSE, whose tick writes the summary if needed, restores the
' backed-up settings and closes the dialog.
Imports O2S.Components.PDF4NET
Imports O2S.Components.PDF4NET.PDFFile
Public Class MenuServiceToolsPeltiercycleTest
    ''' <summary>
    ''' Header image redrawn by timerUpdateHeader_Tick; width fixed at 480 pixels, height from the
    ''' shared headerheight value.
    ''' </summary>
    Dim headerbitmap As New System.Drawing.Bitmap(480, headerheight)
    ''' <summary>
    ''' Test parameters are public so the caller can set them before showing the form; setpoints go
    ''' straight to tec.changepeltiersetpoint and durations are compared against elapsed minutes in
    ''' the hold phases.
    ''' </summary>
    Public uppersetpoint As Integer = 25
    Public lowersetpoint As Integer = 20
    Public lowerdurationmins As Integer = 30
    Public upperdurationmins As Integer = 30
    Public noofcycles As Integer = 3
    ''' <summary>
    ''' Written to config.temp.ticktol for the duration of the test and replaced by the backed-up
    ''' value on close.
    ''' </summary>
    Public tickcriteria As Double = 0.2
    ''' <summary>
    ''' Seconds the controller must stay continuously in tick after reaching a setpoint before the
    ''' hold phase starts; leaving tick restarts this count from zero.
    ''' </summary>
    Public tickinitialdurationsecs As Integer = 60
    Dim summaryRecorded As Boolean
    ''' <summary>
    ''' Bit flag OR-ed into fail; the result screen tests it with And to list faults.
    ''' </summary>
    Const PELTIERCYCTEST_FAIL_FELLOUTOFTICK As Integer = &H1

    ''' <summary>
    ''' The order matters: the reach-setpoint states are advanced with progress += 1, so each WAITAT
    ''' value must stay exactly one above its WAITTOREACH value (1 to 2, 3 to 4).
    ''' </summary>
    Const PROGRESS_START As Integer = 0
    Const PROGRESS_WAITTOREACHLOWER As Integer = 1
    Const PROGRESS_WAITATLOWER As Integer = 2
    Const PROGRESS_WAITTOREACHUPPER As Integer = 3
    Const PROGRESS_WAITATUPPER As Integer = 4
    Const PROGRESS_SHOWRESULTA As Integer = 5
    Const PROGRESS_WAITINGQUIT As Integer = 6
    Const PROGRESS_CLOSE As Integer = 7

    Dim progress As Integer

    ''' <summary>
    ''' Timings for one lower/upper cycle: secstolower and secstoupper hold seconds from the
    ''' setpoint change until the stabilising period ended, and felloutoftick holds one
    ''' "seconds,setpoint" string per drop out of tick during a hold.
    ''' </summary>
    Private Class classResult
        Public secstolower As Double
        Public felloutoftick As New List(Of String)
        Public secstoupper As Double
    End Class
    Dim logfilename As String
    Public Const OUTPUTLOCATIONOPTION_FTP As Integer = 0
    Public Const OUTPUTLOCATIONOPTION_USB As Integer = 1
    Public outputlocationoption As Integer = OUTPUTLOCATIONOPTION_FTP
    ''' <summary>
    ''' Index matches the OUTPUTLOCATIONOPTION_ constants, 0 for ftp and 1 for usb.
    ''' </summary>
    Public outputlocationoptions As String() = {"ftp", "usb"}
    ''' <summary>
    ''' Times the hold phase at each setpoint; restarted when stabilising ends and read in minutes
    ''' against lowerdurationmins or upperdurationmins.
    ''' </summary>
    Dim sw As New System.Diagnostics.Stopwatch
    Dim ts As String
    ''' <summary>
    ''' fail collects PELTIERCYCTEST_ bit flags; zero at the end means the test passed.
    ''' </summary>
    Dim ypos, fail, quit, i, ok As Byte
    ''' <summary>
    ''' Saved on load and written back both by the PROGRESS_CLOSE step and by the Closing handler.
    ''' </summary>
    Dim backupsetpoint, backuprecordtempdata, backuptickcriteria As Single
    ''' <summary>
    ''' When True, the next KeyUp only clears this flag, so no soft-button release action fires for
    ''' it.
    ''' </summary>
    Public buttonheld As Boolean
    ''' <summary>
    ''' Saves the settings the test alters before anything is changed, so both close paths can
    ''' restore them.
    ''' </summary>
    Private Sub MenuServiceToolsPeltiercycleTest_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ts As String

        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour

        backupsetpoint = tec.teccontrol.setpoint
        backuprecordtempdata = config.service.recordtempdata
        backuptickcriteria = config.temp.ticktol


        ' The results panels sit over the progress panel, so switching Visible flags swaps one
        ' screen for another.
        panelResultsA.Location = panelProgress.Location
        panelResultsB.Location = panelProgress.Location
        'Create the log file
        'get a folder location to save the log in
        ts = "\SDMemory\ADP400\User\"
        ' With the USB option and no single USB disk found, the dialog returns OK before the
        ' timers are enabled, so no test runs and no log is written.
        If outputlocationoption = OUTPUTLOCATIONOPTION_USB Then
            If usbdisk.singleusbdiskname(ts) = False Then
                'Continue without logging - abort the function
                Me.DialogResult = DialogResult.OK
                Exit Sub
            Else
                ts = ts & "\"
            End If
        End If
        ts = ts & "Logs\"
        ' The Logs folder is created on first use; CreateDirectory also makes any missing parent
        ' folders.
        If System.IO.Directory.Exists(ts) = False Then
            System.IO.Directory.CreateDirectory(ts)
        End If
        ' One new CSV file per test run, named by the start time down to the second.
        logfilename = ts & Now.ToString("yyyyMMddHHmmss") & "_PeltierCycleTest.csv"

        Me.panelProgress.Visible = True
        Me.panelResultsA.Visible = False
        Me.panelResultsB.Visible = False

        'Set the setpoint
        backupsetpoint = tec.teccontrol.setpoint
        ' Cleared so the PROGRESS_CLOSE step knows whether the summary has already been logged.
        summaryRecorded = False
        config.temp.ticktol = tickcriteria
        ' Set to False for the test and back to True by both close paths before the saved setpoint
        ' is restored.
        tec.teccontrol.setpointfromactmethod = False
        ' The test always begins by heading for the lower setpoint; the state machine then
        ' alternates lower and upper.
        tec.changepeltiersetpoint(lowersetpoint)
        sw.Reset()
        sw.Start()
        starttime = Date.Now
        fail = 0
        cycle_count = 0
        ' results starts with one entry for the first cycle and gains another only when a new
        ' cycle begins, so results.Last is always the cycle in progress.
        results.Clear()
        results.Add(New classResult)

        ' The first timer tick leaves PROGRESS_START, writes the opening log lines and starts the
        ' setpoint timer.
        progress = PROGRESS_START

        Me.timerCheckProgress.Enabled = True
        Me.timerUpdateHeader.Enabled = True

        ' Called directly so the header is drawn immediately instead of after the first timer
        ' interval.
        timerUpdateHeader_Tick(sender, e)
        Me.timerUpdateHeader.Enabled = True
    End Sub

    ''' <summary>
    ''' Runs on any close of the form, including after PROGRESS_CLOSE, so the same backed-up values
    ''' are written back a second time in that case.
    ''' </summary>
    Private Sub MenuServiceToolsPeltiercycleTest_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyClass.Closing
        Me.timerCheckProgress.Enabled = False
        Me.timerUpdateHeader.Enabled = False
        tec.teccontrol.setpointfromactmethod = True
        System.Threading.Thread.Sleep(1000)
        tec.changepeltiersetpoint(backupsetpoint)
        config.service.recordtempdata = backuprecordtempdata
        config.temp.ticktol = backuptickcriteria
    End Sub

    Private Sub menu_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyClass.KeyPress

        menus.Menu_KeyPress(sender, e)

        If menus.action <> enumMenuUIActions.NothingFocused Then
        End If

    End Sub
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Keys are forwarded to the soft-button handlers with a left-button event, so F1 to F4 and
        ' Escape, Up, Down and Enter act like the four on-screen buttons.
        Dim o2 As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        'assume that res screen is open
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, o2)
            Case Keys.F2, Keys.Up
                picboxSoftB_MouseDown(sender, o2)
            Case Keys.F3, Keys.Down
                picboxSoftC_MouseDown(sender, o2)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, o2)
        End Select
    End Sub
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim o2 As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        If buttonheld = False Then
            'assume that res screen is open
            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, o2)
                Case Keys.F2, Keys.Up
                    picboxSoftB_MouseUp(sender, o2)
                Case Keys.F3, Keys.Down
                    picboxSoftC_MouseUp(sender, o2)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, o2)
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    ''' <summary>
    ''' Cancel only requests PROGRESS_CLOSE; the next timerCheckProgress tick carries it out, and
    ''' the later state assignments in that handler check for it so they do not overwrite it.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        progress = PROGRESS_CLOSE
    End Sub

    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        ' Release restores the up colour and then runs the click action, so the action fires on
        ' release rather than on press.
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' The A button is drawn with the cancel caption from the language table.
        drawbutton(lang.keyrefs(keys_.cancel), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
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
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redraws the header into the shared bitmap each tick and reassigns it to the picture box.
        drawHeader(headerbitmap, labTitle.Text, False, False)
        Me.picboxHeaderInfo.Image = headerbitmap
    End Sub

    Private Sub MenuServiceToolsPeltiercycleTest_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        e.Graphics.Clear(Me.BackColor)
        drawmenuframe(e.Graphics, True)
    End Sub

    Dim starttime As DateTime, timeout As DateTime
    ''' <summary>
    ''' Draws the wait image on the progress panel at offset 34,38, using the colour of its top-left
    ''' pixel as a transparent colour key.
    ''' </summary>
    Sub drawhourglass()
        Dim source As Bitmap
        source = New Bitmap(Me.PictureBoxWait.Image)
        Dim sourceAttributes As New System.Drawing.Imaging.ImageAttributes
        sourceAttributes.SetColorKey(source.GetPixel(0, 0), _
                                     source.GetPixel(0, 0))
        Dim sourceLocation As New Rectangle(34, 38, _
                                            source.Width, source.Height)

        Dim g As System.Drawing.Graphics

        g = Me.panelProgress.CreateGraphics
        g.DrawImage(source, sourceLocation, 0, 0, source.Width, source.Height, GraphicsUnit.Pixel, sourceAttributes)
        g.Dispose()
        sourceAttributes.Dispose()
        source.Dispose()

    End Sub
    ''' <summary>
    ''' In tick only when tec.peltiercontrol is 1 and tec.peltier.status is 0 at the moment of the
    ''' call; the state machine polls this on every timer tick.
    ''' </summary>
    Function intick() As Boolean
        intick = (tec.peltiercontrol = 1) And (tec.peltier.status = 0)
    End Function

    Dim cycle_count As Integer = 0
    Dim results As New List(Of classResult)

    ''' <summary>
    ''' Each tick advances at most one state. The Static stopwatches keep their values between
    ''' ticks: swuppertimer counts from the last setpoint change and supplies reach times and
    ''' fall-out timestamps, while swlowertimer, used at both setpoints, counts the stabilising
    ''' period.
    ''' </summary>
    Sub timerCheckProgress_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerCheckProgress.Tick
        Static swlowertimer As New System.Diagnostics.Stopwatch
        Static swuppertimer As New Diagnostics.Stopwatch
        Static felloutoftick As Boolean = False
        Dim setpointtime As Integer

        ' Logs the start and the first setpoint, which Load has already set to lowersetpoint.
        If progress = PROGRESS_START Then
            If progress <> PROGRESS_CLOSE Then
                progress = PROGRESS_WAITTOREACHLOWER
            End If
            recordProgress("Test started")
            recordProgress("Cycle count=" & cycle_count.ToString)
            recordProgress("Setpoint changed to " & tec.teccontrol.setpoint.ToString & ".")
            Me.panelProgress.Visible = True
            Me.panelResultsA.Visible = False
            Me.panelResultsB.Visible = False

            Me.bsprogressbar.Visible = False
            Me.labProgress.Text = "Waiting for tick at " & tec.teccontrol.setpoint.ToString & "."
            Me.labCycleCount.Text = "Cycle Count: " & (cycle_count + 1).ToString
            ' With noofcycles zero or less the label shows no total.
            If noofcycles > 0 Then
                Me.labCycleCount.Text &= " of " & noofcycles
            End If
            swuppertimer.Reset()
            swuppertimer.Start()
            drawhourglass()
        ElseIf (progress = PROGRESS_WAITTOREACHLOWER) Or (progress = PROGRESS_WAITTOREACHUPPER) Then
            If intick() Then
                ' First tick found in tick: start the stabilising count and show an empty progress
                ' bar.
                If swlowertimer.IsRunning = False Then
                    swlowertimer.Reset()
                    swlowertimer.Start()
                    Me.bsprogressbar.value = 0
                    Me.bsprogressbar.Visible = True
                Else
                    If swlowertimer.Elapsed.TotalSeconds < tickinitialdurationsecs Then
                        Me.labProgress.Text = "Allowing " & tickinitialdurationsecs.ToString & " seconds to stabilise tick."
                        ' Bar shows the stabilising fraction, e.g. 30 of 60 seconds gives 50.
                        Me.bsprogressbar.value = swlowertimer.Elapsed.TotalSeconds / tickinitialdurationsecs * 100
                    Else
                        If progress = PROGRESS_WAITTOREACHLOWER Then
                            ' Reach time runs from the setpoint change to the end of stabilising,
                            ' so it includes tickinitialdurationsecs; e.g. in tick after 100 s and
                            ' steady for 60 s records about 160.
                            results.Last.secstolower = swuppertimer.Elapsed.TotalSeconds
                        Else
                            results.Last.secstoupper = swuppertimer.Elapsed.TotalSeconds
                        End If
                        recordProgress("Setpoint " & tec.teccontrol.setpoint.ToString & " reached, duration (secs) = " & swuppertimer.Elapsed.TotalSeconds)
                        ' sw now starts timing the hold phase.
                        sw.Reset()
                        sw.Start()
                        swlowertimer.Stop()
                        If progress = PROGRESS_WAITTOREACHLOWER Then
                            Me.labProgress.Text = "Testing tick for " & lowerdurationmins.ToString("0") & " minutes."
                        Else
                            Me.labProgress.Text = "Testing tick for " & upperdurationmins.ToString("0") & " minutes."
                        End If
                        Me.bsprogressbar.value = 0
                        ' Cleared so the first drop out of tick in the hold phase is recorded.
                        felloutoftick = False
                        If progress <> PROGRESS_CLOSE Then
                            ' Moves WAITTOREACHLOWER to WAITATLOWER or WAITTOREACHUPPER to
                            ' WAITATUPPER.
                            progress += 1
                        End If
                    End If
                End If
            Else
                ' Out of tick while reaching: the stabilising count stops, so the next time in
                ' tick it restarts from zero, and the label shows time waited since the setpoint
                ' change.
                If Me.bsprogressbar.Visible Then Me.bsprogressbar.Visible = False
                If swlowertimer.IsRunning Then swlowertimer.Stop()
                Me.labProgress.Text = "Waiting for tick at " & tec.teccontrol.setpoint.ToString & ". (" & returnSensiblePeriodString(swuppertimer.Elapsed) & ")"
            End If
        ElseIf (progress = PROGRESS_WAITATLOWER) Or (progress = PROGRESS_WAITATUPPER) Then
            If progress = PROGRESS_WAITATLOWER Then
                setpointtime = lowerdurationmins
            Else
                setpointtime = upperdurationmins
            End If

            If Me.bsprogressbar.Visible = False Then
                Me.bsprogressbar.Visible = True
            End If
            ' A drop out of tick is logged once per excursion: felloutoftick stays True until a
            ' later in-tick tick clears it, so a dip lasting many ticks adds one entry and sets
            ' the fail flag.
            If intick() = False Then
                If felloutoftick = False Then
                    results.Last.felloutoftick.Add(swuppertimer.Elapsed.TotalSeconds.ToString & "," & tec.teccontrol.setpoint.ToString)
                    fail = fail Or PELTIERCYCTEST_FAIL_FELLOUTOFTICK
                    felloutoftick = True
                End If
            Else
                ' The hold can only finish on a tick that is in tick; sw keeps running while out
                ' of tick, so that time still counts toward the hold duration.
                If sw.Elapsed.TotalMinutes >= setpointtime Then
                    If progress = PROGRESS_WAITATUPPER Then
                        cycle_count += 1
                        ' The count rises after each upper hold; with noofcycles 3 the third
                        ' completed upper hold ends the test. With noofcycles zero or less the
                        ' count never equals it and cycling goes on until cancelled.
                        If cycle_count = noofcycles Then
                            If progress <> PROGRESS_CLOSE Then
                                progress = PROGRESS_SHOWRESULTA
                                ' Writing the summary here sets summaryRecorded, so PROGRESS_CLOSE
                                ' does not log it twice.
                                recordResultSummary()
                            End If
                        Else
                            Me.labCycleCount.Text = "Cycle Count: " & (cycle_count + 1).ToString
                            If noofcycles > 0 Then
                                Me.labCycleCount.Text &= " of " & noofcycles
                            End If
                            recordProgress("Cycle count=" & cycle_count.ToString)
                            tec.changepeltiersetpoint(lowersetpoint)
                            recordProgress("Setpoint changed to " & tec.teccontrol.setpoint.ToString & ".")
                            If progress <> PROGRESS_CLOSE Then
                                progress = PROGRESS_WAITTOREACHLOWER
                            End If
                            results.Add(New classResult)
                        End If
                    Else
                        tec.changepeltiersetpoint(uppersetpoint)
                        recordProgress("Setpoint changed to " & tec.teccontrol.setpoint.ToString & ".")
                        If progress <> PROGRESS_CLOSE Then
                            progress = PROGRESS_WAITTOREACHUPPER
                        End If
                    End If
                    ' Restarted on every setpoint change so the next reach time starts from zero.
                    swuppertimer.Reset()
                    swuppertimer.Start()
                    Me.bsprogressbar.Visible = False
                Else
                    felloutoftick = False
                    If progress = PROGRESS_WAITATLOWER Then
                        Me.labProgress.Text = "Testing tick for " & lowerdurationmins.ToString("0") & " minutes."
                    Else
                        Me.labProgress.Text = "Testing tick for " & upperdurationmins.ToString("0") & " minutes."
                    End If
                End If
            End If
            ' Hold progress in percent, e.g. 15 of 30 minutes gives 50.
            Me.bsprogressbar.value = sw.Elapsed.TotalMinutes / setpointtime * 100
        ElseIf progress = PROGRESS_SHOWRESULTA Then
            Me.bsprogressbar.Visible = False
            ' Shows pass or fail once, then parks in PROGRESS_WAITINGQUIT, which does nothing
            ' until cancel sets PROGRESS_CLOSE.
            If fail = 0 Then
                Me.labResult.Text = "Pass"
            Else
                Me.labResult.Text = "Fail"
            End If
            Me.labFaults.Text = ""
            If (fail And PELTIERCYCTEST_FAIL_FELLOUTOFTICK) <> 0 Then
                Me.labFaults.Text &= "Fell out of tick." & vbCrLf
            End If
            Me.panelProgress.Visible = False
            Me.panelResultsA.Visible = True
            Me.panelResultsB.Visible = False
            Me.picboxSoftD.Refresh()
            progress = PROGRESS_WAITINGQUIT

        ElseIf progress = PROGRESS_WAITINGQUIT Then

        ElseIf progress = PROGRESS_CLOSE Then
            'Shut everything down.
            Me.timerCheckProgress.Enabled = False
            Me.timerUpdateHeader.Enabled = False
            ' On cancel before completion the summary is written here, including the partly run
            ' last cycle.
            If summaryRecorded = False Then
                recordResultSummary()
            End If
            ' Same restore order as the Closing handler: setpointfromactmethod back to True, a
            ' one-second pause, then the saved setpoint and settings.
            tec.teccontrol.setpointfromactmethod = True
            System.Threading.Thread.Sleep(1000)
            tec.changepeltiersetpoint(backupsetpoint)
            config.service.recordtempdata = backuprecordtempdata
            config.temp.ticktol = backuptickcriteria
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If

    End Sub
    ''' <summary>
    ''' Picks a format by size: under a minute as whole seconds, e.g. 42 secs; under an hour as
    ''' m:ss, e.g. 90 s gives 1:30 mm:ss; under a day as h:mm:ss, e.g. 3725 s gives 1:02:05
    ''' hh:mm:ss; otherwise with days first.
    ''' </summary>
    Public Function returnSensiblePeriodString(ByVal period As System.TimeSpan) As String
        If period.TotalMinutes < 1 Then
            Return period.TotalSeconds.ToString("0") & " secs"
        ElseIf period.TotalHours < 1 Then
            Return period.Minutes.ToString("0") & ":" & period.Seconds.ToString("00") & " mm:ss"
        ElseIf period.TotalHours < 24 Then
            Return period.Hours.ToString & ":" & period.Minutes.ToString("00") & ":" & period.Seconds.ToString("00") & " hh:mm:ss"
        Else
            Return period.Days.ToString("0") & ":" & period.Hours.ToString("00") & ":" & period.Minutes.ToString("00") & ":" & period.Seconds.ToString("00") & " dd:hh:mm:ss"
        End If
    End Function
    ''' <summary>
    ''' Each call opens the file for append, writes one line of the form timestamp,"comment" and
    ''' closes it, so each step is on disk straight away; any error while opening or writing is
    ''' caught and ignored, so logging never stops the test.
    ''' </summary>
    Public Sub recordProgress(ByVal comment As String)
        'Appends comment to the logfile
        Dim sw As IO.StreamWriter
        Try
            sw = IO.File.AppendText(logfilename)
            sw.WriteLine(Now.ToString("yyyyMMddHHmmss") & ",""" & comment & """")
            'Close the file
            sw.Close()
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Writes one row per cycle started, then, only if some cycle fell out of tick, one row per
    ''' recorded drop with the zero-based cycle index, the drop index and its "seconds,setpoint"
    ''' data; setting summaryRecorded first makes PROGRESS_CLOSE skip it.
    ''' </summary>
    Public Sub recordResultSummary()
        'writes the summary results to the log file.
        Dim faulted As Boolean = False
        summaryRecorded = True
        If results.Count > 0 Then
            'About to hard code for up to 4 parameters per test. If the tests become more complex... consider changing how this works.
            recordProgress("Results Summary")
            recordProgress("---------------")
            recordProgress("secstolower,secstoupper,felloutoftick.Count")
            For i As Integer = 0 To results.Count - 1
                ' Reach times print with one decimal; a cycle cancelled before reaching the upper
                ' setpoint shows 0.0 for secstoupper.
                recordProgress(results(i).secstolower.ToString("0.0") & "," & results(i).secstoupper.ToString("0.0") & "," & results(i).felloutoftick.Count)
                If results(i).felloutoftick.Count > 0 Then faulted = True
            Next
            If faulted Then
                recordProgress("Fell out of tick")
                recordProgress("----------------")
                recordProgress("cycle,instance,data")
                For i As Integer = 0 To results.Count - 1
                    If results(i).felloutoftick.Count > 0 Then
                        For j As Integer = 0 To results(i).felloutoftick.Count - 1
                            recordProgress(i.ToString & "," & j.ToString & "," & results(i).felloutoftick.Item(j))
                        Next
                    End If
                Next
            End If

        End If
    End Sub
End Class
