' Shows the last zero and span calibration dates and details, and the fourth soft key writes them
' out as a report, either to a PDF file or as text lines to a printer. Keys F1–F4, Escape and
' Enter are routed to the four soft-key picture boxes' MouseDown and MouseUp handlers, and each
' MouseUp then runs that box's Click action. While the form is open, timerUpdateHeader redraws the
' header and timerIdleExit closes the form through the first soft key; the closing handler stops
' both timers. The report action disables the idle timer while it runs and calls kickIdleExit
' afterwards unless a quit to the measurement display is pending.
Imports System.Text
Public Class MenuCalibrationReport
    ''' <summary>
    ''' The same 480-pixel-wide bitmap is redrawn on every header tick and reassigned to
    ''' picboxHeaderInfo.Image.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    Private WithEvents timerIdleExit As Timer = New Timer
    Public datamode As Byte
    ''' <summary>
    ''' Five slots, indices 0 to 4. Index 3 is both the D button caption and the switch that decides
    ''' whether picboxSoftD_Click produces a report: an empty caption means nothing is output.
    ''' </summary>
    Dim softkeycaption(4) As String
    ''' <summary>
    ''' When True, the next KeyUp only clears this flag instead of releasing a soft key. It is
    ''' public, and nothing in this class sets it True.
    ''' </summary>
    Public buttonheld As Boolean

    ''' <summary>
    ''' Both timers are stopped so that neither ticks against a form that is closing.
    ''' </summary>
    Private Sub MenuCalibrationReport_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        timerUpdateHeader.Enabled = False
        timerIdleExit.Enabled = False
    End Sub
    ''' <summary>
    ''' The captions are recomputed each time the form regains focus, so changes to the record mode
    ''' or printer setting take effect without reloading the form.
    ''' </summary>
    Private Sub MenuCalibrationReport_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.GotFocus
        Dim g As Graphics
        g = CreateGraphics()

        BackColor = backgroundcolour

        softkeycaption(0) = lang.keyrefs(enumFunctionKey.right)
        ' No report is offered in crmsingle or datalogger5min mode, or when no output device is
        ' configured. The empty caption blanks the D button and makes picboxSoftD_Click skip all
        ' output.
        If config.record.mode = enumDataModes.crmsingle Or config.record.mode = enumDataModes.datalogger5min Or config.record.printer = enumOutputDevices.none Then
            softkeycaption(3) = ""
        Else
            softkeycaption(3) = lang.keyrefs(enumFunctionKey.enter)
        End If
        g.Dispose()

    End Sub
    ''' <summary>
    ''' Lays out the form, draws the header once through screenchanged, then starts the periodic
    ''' header refresh and the idle-exit timer.
    ''' </summary>
    Private Sub MenuCalibrationReport_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)

        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)
        timerUpdateHeader.Enabled = True

        menus.setupIdleExit(timerIdleExit, 0)
    End Sub
    ''' <summary>
    ''' F1 or Escape acts as button A, and F4 or Enter as button D. Nothing is passed as the mouse
    ''' arguments, so the button handlers must not read e.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        menus.kickIdleExit(timerIdleExit)
        Select Case e.KeyCode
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
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        menus.kickIdleExit(timerIdleExit)
        ' A KeyUp that follows a held button is swallowed once, so no Click action fires for it.
        If Not buttonheld Then
            Select Case e.KeyCode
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
    ''' Setting DialogResult on a form shown modally closes it. The closing handler then stops the
    ''' idle timer.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        timerUpdateHeader.Enabled = False
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The time is taken once at the press, so the printed time is unaffected by how long the
        ' output takes.
        Dim time As Date = Now
        Dim message As New StringBuilder
        Dim result As Boolean = True

        ' The static flag persists between calls. If the handler is entered again before the first
        ' call finishes, the second call skips output and goes straight to the exit check.
        Static running As Boolean = False

        ' Prevents the idle timer from closing the form partway through producing the report.
        timerIdleExit.Enabled = False

        If Not running Then
            running = True
            If softkeycaption(3) <> "" Then
                Dim g As Graphics
                g = CreateGraphics()
                Dim filename As String
                Dim MD5sum() As Byte
                ' The popup is drawn straight onto the form's surface. Me.Refresh below repaints
                ' over it.
                DrawPopupMessage(g, lang.dialogsnext(243, 1), stdfont, "")
                g.Dispose()
                If config.record.printer = enumOutputDevices.pdffile Then
                    ' The format yyMMdd_HHmmss gives six date digits, an underscore and six time
                    ' digits, so each press makes a new file name.
                    filename = instrument.serialno & "_" & Now.ToString("yyMMdd_HHmmss") & "_CalibReport" & ".pdf"

                    result = pdfoutput.outputcalibreport(filename)
                    If result = True Then
                        'success
                        ReDim MD5sum(15)
                        ' MD5sum holds 16 bytes (indices 0 to 15), the length of an MD5 digest. A
                        ' failed hash only skips the log entry; result stays True and the success
                        ' popup still shows.
                        If Md5HashCalcAndWriteFile(pdfoutput.path & filename, MD5sum) Then
                            syslog.add(classsyslog.types.reportcreated, "Calibration Report created (File " & filename & ", MD5 " & Md5HashFormat(MD5sum) & ")")
                        End If
                    End If
                Else
                    ' If the printer cannot be opened, result becomes False and the success popup
                    ' is suppressed.
                    If openprinterconnection(enumOutputDevices.none, Nothing) Then
                        ' VB string literals have no backslash escapes, so "\r\n" here, and in the
                        ' AppendFormat patterns, reaches sendstringtoprinter as four literal
                        ' characters. Any line breaking depends on that routine.
                        sendstringtoprinter(" " & "\r\n", 255)
                        sendstringtoprinter("Calibration Report" & "\r\n", 255)
                        sendstringtoprinter("------------------" & "\r\n", 255)
                        Dim s As String = time.ToString(config.datetime.currentdateformat) & " " & time.ToString("HH:mm")
                        message.AppendFormat("Printed {0}\r\n\r\n", s)
                        sendstringtoprinter(message.ToString, 255)

                        ' Setting Length to 0 empties the builder so it can be reused for the next
                        ' block.
                        message.Length = 0
                        message.AppendFormat("{0} Serial No {1}\r\n\r\n", instrument.model, instrument.serialno)
                        sendstringtoprinter(message.ToString, 255)

                        message.Length = 0
                        sendstringtoprinter("Last Zero:" & "\r\n", 255)
                        sendstringtoprinter(" Date:" & "\r\n", 255)
                        message.AppendFormat("  {0}\r\n", config.datetime.datestrformat(calib.current.lastzerodate))
                        sendstringtoprinter(message.ToString, 255)

                        message.Length = 0
                        sendstringtoprinter(" Details:" & "\r\n", 255)
                        ' 22 characters plus the two-space indent fills the same 24 columns used
                        ' for wrapping. For example, a 30-character detail becomes a 32-character
                        ' string that is passed to SplitStringFixedCol with width 24.
                        If calib.current.lastzerodetails.Length <= 22 Then
                            message.AppendFormat("  {0}\r\n\r\n", calib.current.lastzerodetails)
                        Else
                            message.AppendFormat("{0}\r\n\r\n", SplitStringFixedCol(24, "  " & calib.current.lastzerodetails))
                        End If
                        sendstringtoprinter(message.ToString, 255)

                        message.Length = 0
                        sendstringtoprinter("Last Span:" & "\r\n", 255)
                        sendstringtoprinter(" Date:" & "\r\n", 255)
                        message.AppendFormat("  {0}\r\n", config.datetime.datestrformat(calib.current.lastspandate))
                        sendstringtoprinter(message.ToString, 255)

                        message.Length = 0
                        sendstringtoprinter(" Details:" & "\r\n", 255)
                        Dim span_details As String = calib.current.lastspandetails
                        If span_details.Length > 22 Then
                            'this as part of the r2r2 project output alcometer as a ppm value in the output details...
                            'This causes a line length issue when printing with a long r2r2 value...
                            If span_details.Contains("(") Then
                                'try to widen out the possably truncated r2r2 ppm value output...
                                span_details = calib.current.lastspandetails.Substring(0, calib.current.lastspandetails.IndexOf("(")) & "\r\n"
                                span_details &= SplitStringFixedCol(24, "  " & calib.current.lastspandetails.Substring(calib.current.lastspandetails.IndexOf("(")))
                            End If
                        End If
                        message.AppendFormat("  {0}\r\n\r\n", span_details)
                        sendstringtoprinter(message.ToString, 255)

                        message.Length = 0
                        sendstringtoprinter("Signed:" & "\r\n\r\n\r\n", 255)
                        sendstringtoprinter("   .................\r\n\r\n", 255)
                        sendstringtoprinter("Date:" & "\r\n\r\n", 255)
                        sendstringtoprinter("   .................\r\n\r\n", 255)

                        If config.service.usezebraprinter <> enumyesno.no Then
                            'do not print a new line or zebra emulation cannot print in the label region when prefixed with escape!!!
                        Else
                            sendstringtoprinter("\r\n\r\n", 255)
                        End If

                        sendformfeedtoprinter(config.record.printer)
                        closeprinterconnection(config.record.printer)
                    Else
                        result = False
                    End If
                End If

                ' Shown only when the PDF was written or the printer connection opened.
                If result Then
                    msgpopup.showdialog(lang.dialogs(110), lang.dialogs(431), lang.keyrefsmuli(New Integer() {enumFunctionKey.right, 0, 0, 16}), _
                    enumMsgStyles.information, False, False, False, False, False, False, False)
                End If

                ' Repaints the form so that the "please wait" popup drawn earlier is cleared.
                Me.Refresh()

            End If

            running = False
        End If

        ' This check runs whether or not a report was produced. A pending quit closes this form
        ' through button A's action.
        If menus.quittomeasurementdisplay <> classmenu.enumquittomeasdisplay.no Then
            picboxSoftA_Click(Nothing, Nothing)
        Else
            menus.kickIdleExit(timerIdleExit)
        End If

    End Sub


    ''' <summary>
    ''' The button only changes colour on press. Its action runs from MouseUp, so holding a key or
    ''' the stylus does not repeat the action.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        ' Button A draws its key caption directly and does not read softkeycaption(0).
        drawbutton(lang.keyrefs(enumFunctionKey.right), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        drawbutton(softkeycaption(1), e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        drawbutton(softkeycaption(2), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        menus.kickIdleExit(timerIdleExit)
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        drawbutton(softkeycaption(3), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub


    ''' <summary>
    ''' Redraws the shared header bitmap with the screen title on each tick, so header contents stay
    ''' current while the form is open.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, lang.dialogs(110), False, False)
        picboxHeaderInfo.Image = headerbitmap

    End Sub

    ''' <summary>
    ''' The values are indented to x = 83 (21 + 62), so trimmed text may use screenwidth − 83 − 8
    ''' pixels. The zero block has rows at y = 44, 70 and 101, and the span block repeats them 92
    ''' pixels lower, at 136, 162 and 193.
    ''' </summary>
    Private Sub MenuCalibrationReport_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim g As Graphics

        Dim tempstr As String = ""

        g = e.Graphics

        drawmenuframe(g, True)

        'specifics - Calibration Info
        g.DrawString(lang.names(6), stdfontbold, stdbrushblack, 21, 44)
        Using linepen As New Pen(Color.Black)
            g.DrawLine(linepen, 21 + stringwidth(lang.names(6), stdfontbold, g) + 8, 44 + 13, screenwidth - 21, 44 + 13)
        End Using
        g.DrawString(config.datetime.datestrformat(calib.current.lastzerodate), stdfont, stdbrushblack, 21 + 62, 70)
        ' trimstring fills tempstr with the details shortened to fit. When it reports that it had
        ' to trim, a "." is appended to mark the cut.
        If trimstring(tempstr, calib.current.lastzerodetails, screenwidth - 83 - 8, enumtrimside.left, stdfont, g) Then
            tempstr &= "."
        End If
        g.DrawString(tempstr, stdfont, stdbrushblack, 21 + 62, 70 + 31)

        g.DrawString(lang.names(7), stdfontbold, stdbrushblack, 21, 44 + 92)
        Using linepen As New Pen(Color.Black)
            g.DrawLine(linepen, 21 + stringwidth(lang.names(7), stdfontbold, g) + 8, 44 + 13 + 92, screenwidth - 21, 44 + 13 + 92)
        End Using
        g.DrawString(config.datetime.datestrformat(calib.current.lastspandate), stdfont, stdbrushblack, 21 + 62, 70 + 92)
        If trimstring(tempstr, calib.current.lastspandetails, screenwidth - 83 - 8, enumtrimside.left, stdfont, g) Then
            tempstr &= "."
        End If
        g.DrawString(tempstr, stdfont, stdbrushblack, 21 + 62, 70 + 31 + 92)

    End Sub

    ''' <summary>
    ''' menus.actionIdleExit runs first, and then the form closes the same way as a button A press.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        picboxSoftA_Click(Nothing, Nothing)
    End Sub
End Class
