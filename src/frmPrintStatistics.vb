''' <summary>
''' Collects the readings of a statistics run and shows, prints or saves their statistics. Each Load
''' stores optics.result into a new classresult in the next slot of statresults. calcstats then
''' recomputes mean, minimum, maximum, spread and sample standard deviation for reading, temperature
''' and OD, and Paint draws them as a table. Soft key A discards the set, C keeps it for another
''' reading while slots remain, and D passes the set to outputstats before clearing it.
''' statresults.count is the state carried between openings of the screen and must be cleared only
''' after outputstats has read it.
''' </summary>
Public Class frmPrintStatistics
    Private headerbitmap As New Bitmap(480, headerheight)

    'layout
    Private yinc As Integer = 26
    Private xpadding As Integer = 8
    ''' <summary>
    ''' Left and right margin of the table.
    ''' </summary>
    Private xoffset As Integer = 32
    ''' <summary>
    ''' Four equal columns inside a 32-pixel margin, as on the multi results screen: the caption,
    ''' then reading, temperature and OD.
    ''' </summary>
    Private colA As Integer = xoffset + ((screenwidth - (xoffset * 2)) / 4 * 0)
    ''' <summary>
    ''' For a screen width of 480 each column is (480 - 64) / 4 = 104 pixels, so colB, colC and colD
    ''' fall at 136, 240 and 344.
    ''' </summary>
    Private colB As Integer = xoffset + ((screenwidth - (xoffset * 2)) / 4 * 1)
    Private colC As Integer = xoffset + ((screenwidth - (xoffset * 2)) / 4 * 2)
    Private colD As Integer = xoffset + ((screenwidth - (xoffset * 2)) / 4 * 3)

    'stats of the readings collected in statresults: index 0 reading, 1 temperature, 2 OD
    Friend mean(2), min(2), max(2), spread(2), stddev(2) As Double

    Public buttonheld As Boolean

    ''' <summary>
    ''' Each reading of a statistics run opens this screen once. The reading just taken joins the
    ''' set in statresults, which holds at most 11; a full set can only be ended.
    ''' </summary>
    Private Sub frmPrintStatistics_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        globals.layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        Me.BackColor = backgroundcolour
        labTitle.Font = stdfont
        labTitle.Text = lang.values(58 + enumrecordmode.statistics)

        ' When all slots are full the reading is not stored, count stays at the array length, and
        ' the statistics are recomputed over the existing set.
        If statresults.count < statresults.measurement.Length Then
            ' Each slot gets a new classresult, so no slot holds the optics.result object itself.
            statresults.measurement(statresults.count) = New optics.classresult
            optics.result.copycontents(optics.result, statresults.measurement(statresults.count))
            ' count is raised after the slot is filled, so count - 1 is the newest reading.
            statresults.count += 1
        End If
        calcstats()

        ' The header is drawn once directly so it appears before the timer's first interval.
        Call timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True
    End Sub

    ''' <summary>
    ''' Sample statistics of the collected set. As for multi readings, each value is taken at its
    ''' display precision, and a single reading has no standard deviation (0).
    ''' </summary>
    Friend Sub calcstats()
        ' Each value goes through ToString at its display format and back into the Double x, so
        ' the statistics match what is shown; a reading of 1.2345 shown with two decimals counts
        ' as 1.23.
        Dim x As Double
        Dim n As Integer = statresults.count
        For p As Integer = 0 To 2
            Dim sumx As Double = 0
            Dim sumx2 As Double = 0
            For i As Integer = 0 To n - 1
                With statresults.measurement(i)
                    If p = 0 Then
                        x = .reading.ToString(dformToStringFormat(.numformat))
                    ElseIf p = 1 Then
                        x = .temp(0).ToString("0.0")
                    Else
                        x = .od.ToString("0.0")
                    End If
                End With
                sumx += x
                sumx2 += x ^ 2
                ' Or evaluates both sides, but with i = 0 the first value replaces whatever max
                ' and min held from an earlier set.
                If i = 0 Or x > max(p) Then max(p) = x
                If i = 0 Or x < min(p) Then min(p) = x
            Next
            ' With n = 0 this is 0 / 0, which gives NaN for Double.
            mean(p) = sumx / n
            spread(p) = max(p) - min(p)
            stddev(p) = 0
            If n > 1 Then
                ' Sample standard deviation from the running sums. For 1, 2 and 3: n = 3, sumx =
                ' 6, sumx2 = 14, so (42 - 36) / (3 * 2) = 1 and the result is 1.
                stddev(p) = Math.Sqrt(((n * sumx2) - (sumx ^ 2)) / (n * (n - 1)))
                ' For equal values, rounding can leave the numerator slightly below zero;
                ' Math.Sqrt of a negative number returns NaN, which is shown as 0 instead.
                If Double.IsNaN(stddev(p)) Then stddev(p) = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' Prints the set and its statistics, or writes them as a PDF when the printer is the PDF
    ''' file, as the multi results do.
    ''' </summary>
    Private Sub outputstats()
        ' The list holds the first count slots in the order they were collected.
        Dim readings As New List(Of optics.classresult)
        For i As Integer = 0 To statresults.count - 1
            readings.Add(statresults.measurement(i))
        Next
        ' The first reading supplies the date, batch, number format and scale used for the file
        ' name and the headings, so the list must hold at least one reading here.
        Dim first As optics.classresult = readings(0)

        If config.record.printer = 3 Then
            ' The message is drawn before the PDF is created, so it is on screen while the file is
            ' written.
            Call DrawPopupMessage(Me.CreateGraphics, lang.names(120), stdfontbold, "")
            If pdfoutput.createmulti(readings, mean, min, max, spread, stddev, "", pdfoutput.createfilename(first.datenum, first.batch)) Then
                ' An MD5 digest is 16 bytes, indices 0 to 15. The log entry is written only when
                ' createmulti and Md5HashCalcAndWriteFile both return True.
                Dim md5hash(15) As Byte
                If Md5HashCalcAndWriteFile(colourandconnect.pdfoutput.path + colourandconnect.pdfoutput.filename, md5hash) Then
                    syslog.add(classsyslog.types.Information, "Statistics result PDF created (File " + pdfoutput.filename + ", MD5 " + Md5HashFormat(md5hash) + ")")
                End If
            End If
        ElseIf openprinterconnection() Then
            Dim sb As New Text.StringBuilder
            Call print24columnheader(False, first, config.record.printer, False)
            For Each r As optics.classresult In readings
                ' One compact line per reading, each with its own time, date, scale, stability
                ' status, format and first temperature.
                Call printoutdatacompact(sb, r.time, r.vdate, r.method.returnscale.id, r.stabstatus, r.reading, r.numformat, r.temp(0))
            Next
            ' The builder is cleared before each analysis section, so printanalysisdata receives
            ' only that section's heading, both as the builder and as its text.
            sb.Length = 0
            sb.AppendFormat("Analysis ({0}) ----------\r\n", first.method.returnscale.id)
            Call printanalysisdata(config.record.printer, sb, readings.Count, sb.ToString, first.numformat, mean(0), min(0), max(0), spread(0), stddev(0))
            sb.Length = 0
            sb.AppendFormat("Analysis ('C) ----------\r\n")
            ' Temperature uses the statistics at index 1; the OD statistics at index 2 reach only
            ' the PDF call.
            Call printanalysisdata(config.record.printer, sb, readings.Count, sb.ToString, 19, mean(1), min(1), max(1), spread(1), stddev(1))
            sendstringtoprinter("\r\n\r\n", config.record.printer)
            sendformfeedtoprinter(config.record.printer)
            Call closeprinterconnection(config.record.printer)
        End If
    End Sub

    ''' <summary>
    ''' Key-down only colours a soft key, and the action runs on key-up; F3 is the only key for C
    ''' here.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case (e.KeyCode)
            Case Keys.F1, Keys.Escape
                picboxSoftA_MouseDown(sender, Nothing)
            Case Keys.F2
                picboxSoftB_MouseDown(sender, Nothing)
            Case Keys.F3
                picboxSoftC_MouseDown(sender, Nothing)
            Case Keys.F4, Keys.Enter
                picboxSoftD_MouseDown(sender, Nothing)
        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' When buttonheld is set, the next key release only clears it, so a held key does not also
        ' fire the click.
        If buttonheld = False Then
            Select Case (e.KeyCode)
                Case Keys.F1, Keys.Escape
                    picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.F2
                    picboxSoftB_MouseUp(sender, Nothing)
                Case Keys.F3
                    picboxSoftC_MouseUp(sender, Nothing)
                Case Keys.F4, Keys.Enter
                    picboxSoftD_MouseUp(sender, Nothing)
            End Select
        Else
            buttonheld = False
        End If
    End Sub

    ''' <summary>
    ''' A abandons the set without output.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Resetting count makes the next Load start a new set at slot 0, overwriting the old
        ' slots.
        statresults.count = 0
        timerUpdateHeader.Enabled = False
        ' Setting DialogResult closes the modal form, and the caller sees Cancel.
        Me.DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' B has no action, and its button is painted with an empty label.
    ''' </summary>
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' C keeps the set and goes back for the next reading, while there is room for one.
    ''' </summary>
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' When the set is full, C does nothing and its Paint draws no label, so only A or D can
        ' follow.
        If statresults.count < statresults.measurement.Length Then
            timerUpdateHeader.Enabled = False
            Me.DialogResult = DialogResult.OK
        End If
    End Sub

    ''' <summary>
    ''' D ends the set: its statistics are output and the next reading starts a new set.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' outputstats reads statresults.count, so count is cleared only after the output; clearing
        ' it first would leave the list empty.
        timerUpdateHeader.Enabled = False
        Call outputstats()
        statresults.count = 0
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Mouse-down only colours the button; MouseUp restores the colour and then runs the Click
    ''' handler.
    ''' </summary>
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
        Dim s As String = ""
        ' The label follows the same test as picboxSoftC_Click, so it shows only while a slot is
        ' free.
        If statresults.count < statresults.measurement.Length Then s = lang.keyrefs(22)
        Call drawbutton(s, e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub

    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        Call picboxSoftD_Click(sender, e)
    End Sub

    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        Call drawbutton(lang.keyrefs(25), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redraws the header on each tick so its clock stays current.
        Call drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' The table has a caption row, then the number of readings and the statistics rows with the
    ''' same captions as the printout.
    ''' </summary>
    Private Sub frmPrintStatistics_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim g As Graphics = e.Graphics
        ' Rows start 8 pixels below the header.
        Dim ypos As Integer = headerheight + 8
        Dim captions() As String = {"Mean:", "Std dev:", "Min:", "Max:", "Spread:"}
        ' The jagged array holds the field arrays themselves, in caption order, so values(r)(p) is
        ' statistic r of quantity p as last computed by calcstats.
        Dim values()() As Double = {mean, stddev, min, max, spread}

        g.Clear(Me.BackColor)
        drawmenuframe(g, True)

        ' The rule sits 4 pixels above the n row. The vertical dividers span seven rows of yinc:
        ' the caption row, n and the five statistics.
        g.DrawLine(stdpen, xoffset, ypos + yinc + 2, screenwidth - xoffset, ypos + yinc + 2)
        g.DrawLine(stdpen, colB, ypos, colB, ypos + (yinc * 7))
        g.DrawLine(stdpen, colC, ypos, colC, ypos + (yinc * 7))
        g.DrawLine(stdpen, colD, ypos, colD, ypos + (yinc * 7))
        g.DrawString(lang.names(17), stdfont, stdbrushblack, colB + xpadding, ypos)
        ' An ordinary colon and a full-width colon are trimmed from both ends, since the column
        ' heading needs none.
        g.DrawString(lang.names(91).Trim(":"c, "："c), stdfont, stdbrushblack, colC + xpadding, ypos)
        g.DrawString(lang.names(212), stdfont, stdbrushblack, colD + xpadding, ypos)

        ypos += yinc + 6
        g.DrawString("n:", stdfont, stdbrushblack, colA, ypos)
        g.DrawString(statresults.count.ToString, stdfont, stdbrushblack, colB + xpadding, ypos)
        ' With no readings only n: 0 is drawn, and statresults.measurement(0) is never read.
        If statresults.count = 0 Then Exit Sub
        ' The first reading's format is used for every value in the reading column.
        Dim numformat As Integer = statresults.measurement(0).numformat
        For r As Integer = 0 To 4
            ypos += yinc
            g.DrawString(captions(r), stdfont, stdbrushblack, colA, ypos)
            ' The standard deviation shows one more decimal, as printed.
            If r = 1 Then
                g.DrawString(formatreading(values(r)(0), numformat + 16), stdfont, stdbrushblack, colB + xpadding, ypos)
                g.DrawString(values(r)(1).ToString("0.00"), stdfont, stdbrushblack, colC + xpadding, ypos)
                g.DrawString(values(r)(2).ToString("0.00"), stdfont, stdbrushblack, colD + xpadding, ypos)
            Else
                g.DrawString(formatreading(values(r)(0), numformat), stdfont, stdbrushblack, colB + xpadding, ypos)
                g.DrawString(values(r)(1).ToString("0.0"), stdfont, stdbrushblack, colC + xpadding, ypos)
                g.DrawString(values(r)(2).ToString("0.0"), stdfont, stdbrushblack, colD + xpadding, ypos)
            End If
        Next
    End Sub

End Class
