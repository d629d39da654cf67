''' <summary>
''' Runs a timed series of readings and ends with summary statistics. Load resets the state, starts
''' the stopwatches and timers, and takes the first reading at once. Each tick of timerRecord copies
''' the current optics.result, adds it to running sums for reading, temperature and OD, prints or
''' exports it, and stops the run when the set duration or the PDF limit is reached. Stopping by
''' timeout or by soft key D runs calcstats and then outputstats, which either builds a PDF of all
''' kept results or prints analysis blocks. gfrm draws the progress band and the last-results table
''' straight onto the form.
''' </summary>
Public Class frmMultiResults
    Private headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Draws onto the window outside Paint, so whatever it draws is lost on the next repaint and
    ''' must be redrawn by the owning routines.
    ''' </summary>
    Private gfrm As Graphics = Me.CreateGraphics
    ''' <summary>
    ''' swDuration measures the whole run from Load, and swInterval measures the time since the last
    ''' reading for the countdown.
    ''' </summary>
    Private swDuration, swInterval As Stopwatch
    Private WithEvents timerRecord As New Timer
    Private usbfilename As String = ""
    ''' <summary>
    ''' Stays Nothing until the first reading has been handled, so it marks the first tick (for the
    ''' print header) and later names the PDF file.
    ''' </summary>
    Private dateFirstResult As Date
    Private stopped As Boolean = False
    Private Const PDFLIMIT As Integer = 500
    Private pdflimitreached As Boolean = False

    'layout
    Private yinc As Integer = 28
    Private xpadding As Integer = 8
    Private ypadding As Integer = 8
    Private xoffset As Integer = 32
    ''' <summary>
    ''' The usable width between the two xoffset margins is split into four equal columns; for a
    ''' width of 480 the step is (480-64)/4 = 104, giving columns at 32, 136, 240 and 344.
    ''' </summary>
    Private colA As Integer = xoffset + ((screenwidth - (xoffset * 2)) / 4 * 0)
    Private colB As Integer = xoffset + ((screenwidth - (xoffset * 2)) / 4 * 1)
    Private colC As Integer = xoffset + ((screenwidth - (xoffset * 2)) / 4 * 2)
    Private colD As Integer = xoffset + ((screenwidth - (xoffset * 2)) / 4 * 3)

    'stats
    Private lastResults As New List(Of optics.classresult)
    Private noofresults As Long
    ''' <summary>
    ''' Index 0 is the reading, 1 is the temperature and 2 is the OD; element 3 is never used, and x
    ''' holds the current value inside the tick loop (hence Me.x there).
    ''' </summary>
    Private sumx(3), sumx2(3), min(3), max(3), mean(3), spread(3), stddev(3), x As Double

    Public buttonheld As Boolean

    Private Sub frmMultiResults_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The old Graphics belongs to the window that existed when the field was initialised, so
        ' it is replaced to draw on the current one.
        gfrm.Dispose()
        gfrm = Me.CreateGraphics   'a shown-again form has a new window
        globals.layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour
        labTitle.Text = lang.names(145)

        ' The form can be shown again, so every piece of run state is reset; min and max need no
        ' reset because the first reading overwrites them.
        dateFirstResult = Nothing
        usbfilename = ""
        stopped = False
        pdflimitreached = False
        lastResults.Clear()
        noofresults = 0
        For x As Integer = 0 To 2
            sumx(x) = 0 : sumx2(x) = 0 : stddev(x) = 0
        Next

        ' The interval is configured in seconds and the Timer expects milliseconds.
        timerRecord.Interval = (config.record.multiinterval * 1000)
        timerRecord.Enabled = True
        swDuration = Stopwatch.StartNew
        swInterval = Stopwatch.StartNew

        Call timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True

        ' Takes the first reading immediately instead of waiting one full interval.
        Call timerRecord_Tick()
    End Sub

    Private Sub timerRecord_Tick() Handles timerRecord.Tick
        ' Static, so the flag survives between ticks and a tick that arrives while the previous
        ' one is still running is skipped.
        Static isExecuting As Boolean = False 'Protection from reentrant code
        ' The countdown restarts on every tick, even one that the guard skips.
        swInterval.Reset()
        swInterval.Start()

        If isExecuting = False Then
            isExecuting = True 'Set the flag just incase this routine takes longer than _timer.Interval to run

            'get new results
            Dim nextresult As optics.classresult
            nextresult = New optics.classresult
            ' Takes a snapshot, so later changes to the shared optics.result do not change
            ' readings already stored.
            Call optics.result.copycontents(optics.result, nextresult)
            lastResults.Add(nextresult)
            noofresults += 1

            'keep running sum
            For x As Integer = 0 To 2
                If x = 0 Then
                    ' Values go through their display format before becoming a Double, so the
                    ' statistics use the rounded figures that are shown and printed.
                    Me.x = nextresult.reading.ToString(dformToStringFormat(nextresult.numformat))
                ElseIf x = 1 Then
                    Me.x = nextresult.temp(0).ToString("0.0")
                ElseIf x = 2 Then
                    Me.x = nextresult.od.ToString("0.0")
                End If

                sumx(x) += Me.x
                sumx2(x) += Me.x ^ 2
                ' The noofresults = 1 test seeds min and max from the first reading, so the values
                ' left over from an earlier run do not matter.
                If noofresults = 1 Or Me.x > max(x) Then max(x) = Me.x
                If noofresults = 1 Or Me.x < min(x) Then min(x) = Me.x
            Next

            If config.record.printer <> 3 Then
                'eat memory, only keep past 3 results
                If lastResults.Count > 3 Then
                    lastResults.RemoveAt(0)
                End If
            End If

            updateLastResults()

            If config.record.printer <> 3 Then
                ' dateFirstResult is set only further down, so the column header is printed once,
                ' on the first tick.
                If dateFirstResult = Nothing Then
                    'print header
                    Call print24columnheader(False, nextresult, config.record.printer, False)
                End If

                Dim sb As New Text.StringBuilder
                Call printoutdatacompact(sb, nextresult.time, nextresult.vdate, nextresult.method.returnscale.id, nextresult.stabstatus, nextresult.reading, nextresult.numformat, nextresult.temp(0))
            End If

            'output to LIMS file
            If config.record.limsformat > 0 Then
                ' Copies the reading back into the shared optics.result before the LIMS output
                ' call; if that call fails, both timers stop and DialogResult Abort closes the
                ' dialog, though the rest of this tick still runs.
                Call optics.result.copycontents(nextresult, optics.result)
                If frmMeasurementDisplay.outputlimsresult(usbfilename) = False Then
                    'error
                    timerRecord.Enabled = False
                    timerUpdateHeader.Enabled = False
                    Me.DialogResult = Windows.Forms.DialogResult.Abort
                End If
            End If

            If dateFirstResult = Nothing Then dateFirstResult = nextresult.datenum

            If config.record.printer = 3 Then 'pdf we limit memory to 500 readings
                ' Only the PDF path keeps the full list, so the list length is what caps memory
                ' there.
                If lastResults.Count >= PDFLIMIT Then pdflimitreached = True
            End If

            If ((config.record.multiduration > 0) Or pdflimitreached) Then
                ' Stops when the next tick would fall past the duration, with 0.5 s of slack for
                ' timer jitter; for 1 minute at 10 s the ticks at 0, 10 … 60 give seven readings,
                ' since at 60 s 70 > 60.5 but at 50 s 60 is not.
                If (swDuration.Elapsed.TotalSeconds + config.record.multiinterval) > ((config.record.multiduration * 60) + 0.5) Or pdflimitreached = True Then
                    timerRecord.Enabled = False
                    ' The timer is already disabled, so the progress band now shows the finished
                    ' status text.
                    Call updateProgress()
                    'stop, print stats
                    Call calcstats()
                    Call outputstats()
                    ' Repaints button D, which shows its label only while recording, so it goes
                    ' blank.
                    picboxSoftD.Refresh()
                End If
            End If
            isExecuting = False
        End If
    End Sub

    ''' <summary>
    ''' Expects calcstats to have run first; the PDF branch uses the whole kept list, and the print
    ''' branch uses lastResults(0) for the scale id and number format.
    ''' </summary>
    Private Sub outputstats()
        If config.record.printer = 3 Then
            Call DrawPopupMessage(gfrm, lang.names(120), stdfontbold, "")

            'print pdf
            Dim s As String = pdfoutput.createfilename(dateFirstResult, lastResults(0).batch)
            If pdfoutput.createmulti(lastResults, mean, min, max, spread, stddev, "", s) Then
                Dim md5hash(15) As Byte
                ' The MD5 is written to its own file and logged only when both the PDF and the
                ' hash file succeed.
                If Md5HashCalcAndWriteFile(colourandconnect.pdfoutput.path + colourandconnect.pdfoutput.filename, md5hash) Then
                    syslog.add(classsyslog.types.Information, "Multi result PDF created (File " + pdfoutput.filename + ", MD5 " + Md5HashFormat(md5hash) + ")")
                End If
            End If
            Call updateProgress()

            'update last results panel to show next page of results
            Call updateLastResults()
        Else
            'print stats
            Dim sb As New Text.StringBuilder
            ' Only the reading (index 0) and the temperature (index 1) get analysis blocks; the OD
            ' statistics are computed but not printed.
            For x As Integer = 0 To 1
                Dim numformat As Integer
                If x = 0 Then
                    sb.AppendFormat("Analysis ({0}) ----------\r\n", lastResults(0).method.returnscale.id) : numformat = lastResults(0).numformat
                ElseIf x = 1 Then
                    sb.AppendFormat("Analysis ('C) ----------\r\n") : numformat = 19
                End If

                Call printanalysisdata(config.record.printer, sb, noofresults, sb.ToString, numformat, mean(x), min(x), max(x), spread(x), stddev(x))

            Next

            ' Printer 4 is USB: a form feed ejects the page and the connection is closed, because
            ' the run is over.
            If config.record.printer = 4 Then 'usb
                sendformfeedtoprinter(config.record.printer)
                Call closeprinterconnection(config.record.printer)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps function keys onto the on-screen soft buttons: F1 or Escape for A, F4 or Enter for D.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim ee As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case (e.KeyCode)
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, ee)
            Case Keys.F2
                picboxSoftB_MouseDown(sender, ee)
            Case Keys.F3
                picboxSoftC_MouseDown(sender, ee)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, ee)
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim ee As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        ' While buttonheld is set, one key release is swallowed without a click and the flag is
        ' cleared.
        If buttonheld = False Then
            Select Case (e.KeyCode)
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, ee)
                Case Keys.F2
                    picboxSoftB_MouseUp(sender, ee)
                Case Keys.F3
                    picboxSoftC_MouseUp(sender, ee)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, ee)
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Closes the USB printer only if the run is still going; a run that finished already did
        ' this in outputstats.
        If timerRecord.Enabled = True Then
            If config.record.printer = 4 Then 'USB
                sendformfeedtoprinter(config.record.printer)
                Call closeprinterconnection(config.record.printer)
            End If
        End If

        timerUpdateHeader.Enabled = False
        timerRecord.Enabled = False

        ' Setting DialogResult closes the modally shown form.
        Me.DialogResult = DialogResult.Cancel
    End Sub


    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Acts only while recording, so after the run has ended button D does nothing.
        If timerRecord.Enabled = True Then
            'stop the reading
            timerRecord.Enabled = False
            ' Makes updateProgress show the manual-stop text instead of the normal finished text.
            stopped = True
            'display results
            Call calcstats()
            Call outputstats()

            ' Called directly to redraw the header and the progress band with the stopped status.
            Call timerUpdateHeader_Tick(Nothing, Nothing)
        End If
    End Sub

    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub

    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        Call picboxSoftA_Click(sender, e)
    End Sub

    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        Call drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub

    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        Call picboxSoftB_Click(sender, e)
    End Sub

    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        Call drawbutton("", e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub

    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        Call picboxSoftC_Click(sender, e)
    End Sub

    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        Call drawbutton("", e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        Call picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        Dim s As String = ""
        ' The label appears only while recording, which matches the click handler ignoring presses
        ' after the run.
        If timerRecord.Enabled = True Then
            s = lang.keyrefs(25)
        End If

        Call drawbutton(s, e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)
    End Sub

    ''' <summary>
    ''' Also called directly from Load and from soft key D, with empty arguments.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        Call drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
        Call updateProgress()
    End Sub

    Private Sub frmMultiResults_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        drawmenuframe(e.Graphics, True)

        ' A repaint erases what gfrm drew; with only the first reading held, the band and table
        ' are redrawn after the paint that follows Load.
        If lastResults.Count = 1 Then
            'refresh
            Call updateProgress()
            Call updateLastResults()
        End If
    End Sub

    Private Sub updateProgress()
        Dim s As String = ""
        Dim ypos As Integer = headerheight + 8

        ' Clears two text rows below the header before redrawing, so shorter text leaves no
        ' remains.
        gfrm.FillRectangle(stdinvbrush, 0, ypos, screenwidth, yinc * 2)
        gfrm.DrawString(lang.names(333), stdfont, stdbrushblack, colA, ypos)
        If timerRecord.Enabled = True Then
            Dim elapsed As TimeSpan
            elapsed = swDuration.Elapsed
            ' With no duration set, elapsed time is shown as m:ss, or as h:mm:ss from one hour on,
            ' e.g. 75 minutes gives 1:15:00, each form with its own suffix.
            If config.record.multiduration = 0 Then
                If elapsed.TotalHours < 1 Then
                    s = elapsed.Minutes.ToString("0") + ":" + elapsed.Seconds.ToString("00") + lang.names(336)
                Else
                    s = Fix(elapsed.TotalHours).ToString("0") + ":" + elapsed.Minutes.ToString("00") + ":" + elapsed.Seconds.ToString("00") + lang.names(338)
                End If
            Else
                ' With a duration set, total minutes are shown against the target, e.g. 90 s of 5
                ' gives 1:30 followed by the separator, 5 and the suffix.
                s = Fix(elapsed.TotalMinutes).ToString("0") + ":" + elapsed.Seconds.ToString("00") + lang.names(88) + config.record.multiduration.ToString + lang.names(336)
            End If
            gfrm.DrawString(s, stdfont, stdbrushblack, colB, ypos)

            Dim sb As New Text.StringBuilder
            ' Countdown to the next reading, clamped at zero; with a 10 s interval and 3.6 s gone,
            ' 6.4 is shown rounded as 6.
            Dim x As Single = config.record.multiinterval - (swInterval.Elapsed.TotalSeconds)
            If x < 0 Then x = 0

            sb.AppendFormat(lang.dialogsnext(578, 1), x.ToString("0"))
            gfrm.DrawString(sb.ToString, stdfont, stdbrushblack, colB, ypos + yinc)
        Else
            ' When not recording, the PDF-limit text takes priority over the manual-stop text, and
            ' anything else gets the default finished text.
            If pdflimitreached = True Then
                s = lang.dialogs(580)
            ElseIf stopped = True Then
                s = lang.names(334)
            Else
                s = lang.names(335)
            End If
            gfrm.DrawString(s, stdfont, stdbrushblack, colB, ypos)
        End If

    End Sub

    Private Sub updateLastResults()
        Dim ypos As Integer = 110
        ' Clears from y = 110 down to 8 pixels above the footer, then draws the header row, the
        ' rule under it and three column dividers four rows tall.
        gfrm.FillRectangle(stdinvbrush, 0, ypos, screenwidth, screenheight - ypos - footerheight - 8)

        gfrm.DrawLine(stdpen, xoffset, ypos + yinc + ypadding - 6, screenwidth - xoffset, ypos + yinc + ypadding - 6)
        gfrm.DrawLine(stdpen, colB, ypos, colB, ypos + (yinc * 4))
        gfrm.DrawLine(stdpen, colC, ypos, colC, ypos + (yinc * 4))
        gfrm.DrawLine(stdpen, colD, ypos, colD, ypos + (yinc * 4))

        ' Trims a trailing ASCII or full-width colon from the label texts used as column headings.
        gfrm.DrawString(lang.names(89).Trim(":"c, "："c), stdfont, stdbrushblack, colA + xpadding, ypos)
        gfrm.DrawString(lang.names(17), stdfont, stdbrushblack, colB + xpadding, ypos)
        gfrm.DrawString(lang.names(91).Trim(":"c, "："c), stdfont, stdbrushblack, colC + xpadding, ypos)
        gfrm.DrawString(lang.names(212), stdfont, stdbrushblack, colD + xpadding, ypos)

        'add recent history
        Dim noofresults As Integer = lastResults.Count
        ' This local count shadows the field and caps the table at three rows.
        If noofresults > 3 Then noofresults = 3

        For x As Integer = 0 To noofresults - 1
            Dim res(3) As String
            ' Rows run from newest to oldest: with five kept results, row 0 uses index 4; row x is
            ' drawn at 110 + 28*(x+1) + 8.
            res(0) = lastResults(lastResults.Count - x - 1).time
            res(1) = lastResults(lastResults.Count - x - 1).formattedreading
            res(2) = lastResults(lastResults.Count - x - 1).temp(0).ToString("0.0")
            res(3) = lastResults(lastResults.Count - x - 1).od.ToString("0.0")

            gfrm.DrawString(res(0), stdfont, stdbrushblack, colA + xpadding, ypos + (yinc * (x + 1)) + ypadding)
            gfrm.DrawString(res(1), stdfont, stdbrushblack, colB + xpadding, ypos + (yinc * (x + 1)) + ypadding)
            gfrm.DrawString(res(2), stdfont, stdbrushblack, colC + xpadding, ypos + (yinc * (x + 1)) + ypadding)
            gfrm.DrawString(res(3), stdfont, stdbrushblack, colD + xpadding, ypos + (yinc * (x + 1)) + ypadding)
        Next

    End Sub

    ''' <summary>
    ''' Uses the sums kept by the tick, so no list of readings is needed; stddev keeps its reset
    ''' value of 0 when there is only one reading.
    ''' </summary>
    Private Sub calcstats()
        For x As Integer = 0 To 2
            mean(x) = sumx(x) / noofresults
            spread(x) = max(x) - min(x)
            If noofresults > 1 Then
                ' Sample standard deviation from running sums; for readings 2 and 4, n = 2, Σx =
                ' 6, Σx² = 20, so (40 - 36)/(2*1) = 2 and the result is about 1.414.
                stddev(x) = Math.Sqrt(((noofresults * sumx2(x)) - (sumx(x) ^ 2)) / (noofresults * (noofresults - 1)))
                ' Rounding can make the term under the root slightly negative when all readings
                ' are equal, and the NaN from that case is shown as 0.
                If Double.IsNaN(stddev(x)) Then stddev(x) = 0
            End If
        Next
    End Sub
End Class
