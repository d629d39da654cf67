' A three-page screen of service and backup information, with softkeys to page through it, to
' print or save a maintenance report, and to close it. Keyboard keys are routed into the softkey
' mouse handlers: key down only highlights a key, and the action runs on key up. Every page is
' drawn by one routine, which paints straight onto the form when the form repaints and, after a
' page change, into an off-screen bitmap that is then copied to the form. Two timers share the
' form's lifetime: one redraws the header strip and the other closes the form after inactivity.
Imports System.Text

Public Class MenuMaintenanceService

    ''' <summary>
    ''' Header image 480 pixels wide. It is redrawn in place on each header timer tick and handed to
    ''' picboxHeaderInfo.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, headerheight)
    ''' <summary>
    ''' Armed in Load through menus.setupIdleExit and kicked on each key or softkey press. Its Tick
    ''' closes the form along the same path as softkey A.
    ''' </summary>
    Private WithEvents timerIdleExit As New Timer


    Public standbymode As Boolean

    ''' <summary>
    ''' Current page, kept between 0 and 2 by the softkey C and D handlers. It selects what
    ''' DrawScreenToGraphics shows and whether the C and D labels are painted.
    ''' </summary>
    Private page As Integer
    ''' <summary>
    ''' Off-screen page image, sized to the full screen in Load. It must exist before the first
    ''' ReDrawScreen call.
    ''' </summary>
    Private bmbuffer As Bitmap

    ''' <summary>
    ''' While True, the next KeyUp releases no softkey and only clears this flag, so one key release
    ''' is swallowed.
    ''' </summary>
    Public buttonheld As Boolean

    '=============================================================================================================
    Private Sub MenuMaintenanceService_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Both timers are stopped so neither can tick against a form that is closing. An idle tick
        ' would otherwise run the close path a second time.
        timerIdleExit.Enabled = False
        Me.timerUpdateHeader.Enabled = False


    End Sub
    Private Sub MenuMaintenanceService_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        globals.layoutstdobjection(Me.picboxSoftA, Me.picboxSoftB, Me.picboxSoftC, Me.picboxSoftD, Me.labTitle, Me.picboxHeaderInfo)

        Me.BackColor = globals.backgroundcolour
        ' Created here, before any page change can call ReDrawScreen, which draws into this
        ' bitmap.
        bmbuffer = New Bitmap(globals.screenwidth, globals.screenheight)
        Me.BackColor = backgroundcolour

        ' Starting on page 0 means softkey C (back) paints blank and softkey D (forward) is shown.
        page = 0

        ' The Tick handler is called directly so the header appears at once instead of after the
        ' first timer interval.
        timerUpdateHeader_Tick(sender, e)
        Me.timerUpdateHeader.Enabled = True


        'retrigger idle exit timer on user input
        menus.setupIdleExit(Me.timerIdleExit, 0)
    End Sub 'eof loadform display main menu

    '==============================================================================================================================================
    'process KEY DOWN and UP as if they were the corresponding button presses
    Private Sub menu_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        'retrigger idle exit timer on user input
        menus.kickIdleExit(Me.timerIdleExit)

        ' Nothing is passed as MouseEventArgs. The MouseDown handlers ignore e and only kick the
        ' idle timer and set the pressed colour.
        Select Case e.KeyCode
            Case Keys.F1, Keys.Escape                   'Softkey 1 = F1 = Escape
                picboxSoftA_MouseDown(sender, Nothing)
            Case Keys.F2, Keys.Up                       'Softkey 2 = F2 = Up Arrow
                picboxSoftB_MouseDown(sender, Nothing)
            Case Keys.F3, Keys.Down                     'Softkey 3 = F3 = Down Arrow
                picboxSoftC_MouseDown(sender, Nothing)
            Case Keys.F4, Keys.Enter                    'Softkey 4 = F4 =  Enter
                picboxSoftD_MouseDown(sender, Nothing)
        End Select
    End Sub
    Private Sub menu_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        ' The actual softkey action runs here on release, through the MouseUp handlers, which then
        ' call the matching Click routine.
        If Me.buttonheld = False Then
            'retrigger idle exit timer on user input
            menus.kickIdleExit(Me.timerIdleExit)

            Select Case e.KeyCode
                Case Keys.F1, Keys.Escape                   'Softkey 1 = F1 = Escape
                    picboxSoftA_MouseUp(sender, Nothing)
                Case Keys.F2, Keys.Up                       'Softkey 2 = F2 = Up Arrow
                    picboxSoftB_MouseUp(sender, Nothing)
                Case Keys.F3, Keys.Down                     'Softkey 3 = F3 = Down Arrow
                    picboxSoftC_MouseUp(sender, Nothing)
                Case Keys.F4, Keys.Enter                    'Softkey 4 = F4 =  Enter
                    picboxSoftD_MouseUp(sender, Nothing)
            End Select
        Else
            Me.buttonheld = False
        End If
    End Sub

    ''' <summary>
    ''' Shared close path, used by softkey A, by the idle timer and, when the menus say so, after
    ''' printing. Setting DialogResult closes a form shown with ShowDialog.
    ''' </summary>
    Private Sub picboxSoftA_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.timerUpdateHeader.Enabled = False
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub
    Private Sub picboxSoftB_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The time is captured once, so the printed date and time come from the same instant.
        Dim somethingelseonscreen As Date = Now
        Dim stringtoprinter As New Text.StringBuilder
        Dim okpressed As Boolean = True

        ' The idle exit is stopped while the report is produced so the form cannot close
        ' mid-output. The end of this method either kicks it again or closes the form.
        Me.timerIdleExit.Enabled = False

        '==============
        'no printer option, or printer not installed
        If config.record.mode = config.enummode.ixPluseTerminal Or config.record.mode = config.enummode.OtterTerminal Or config.record.printer = 0 Then
            ' This is the same condition under which softkey B paints no label, so the key does
            ' nothing visible in these modes.
            menus.kickIdleExit(Me.timerIdleExit)
            Exit Sub

            '========================================
        End If

        ' With no printer present, nothing is produced, no popup is shown, and control falls
        ' through to the quit-or-kick step at the end.
        If globals.printerthere Then

            ' Printer setting 3 produces a PDF file instead of sending text to a printer
            ' connection.
            If config.record.printer = 3 Then
                ' The name follows the pattern serial_yyMMdd_HHmmss_MaintenanceReport.pdf. Its
                ' resolution is one second, so two reports made in the same second get the same
                ' name.
                Dim filename As String = globals.instrument.serialno & "_" & Now.ToString("yyMMdd_HHmmss") & "_MaintenanceReport.pdf"
                okpressed = colourandconnect.pdfoutput.outputinstrumentmaintenancereport(filename)
                If okpressed Then
                    ' Sixteen bytes (indices 0 to 15) hold the 128-bit MD5 digest. The log entry
                    ' is written only when hashing and writing the hash file succeed.
                    Dim filehash(15) As Byte
                    If Md5HashCalcAndWriteFile((colourandconnect.pdfoutput.path & filename), filehash) Then
                        globals.syslog.add(classsyslog.types.pdf_report_created, "Maintenance Report created (File " & filename & ", MD5 " & Md5HashFormat(filehash) & ")")
                    End If
                End If

            Else
                '===================================================================================================
                ' OPEN STD PRINTER DEVICE
                If colourandconnect.openprinterconnection(0, Nothing) Then

                    'move 5 lines down
                    sendstringtoprinter(" \r\n", config.record.printer)

                    Dim s As String
                    ' VB string literals do not process backslash escapes, so each \r\n here
                    ' reaches sendstringtoprinter as the four literal characters.
                    sendstringtoprinter("Maintenance Report\r\n", config.record.printer)
                    sendstringtoprinter("------------------\r\n", config.record.printer)

                    s = somethingelseonscreen.ToString(globals.config.datetime.currentdateformat) & " " & somethingelseonscreen.ToString("HH:mm")
                    stringtoprinter.AppendFormat("Printed {0}\r\n\r\n", s)
                    sendstringtoprinter(stringtoprinter.ToString, config.record.printer)
                    ' Setting Length to zero empties the builder so it can be reused for the next
                    ' line.
                    stringtoprinter.Length = 0

                    stringtoprinter.AppendFormat("{0} Serial {1}\r\n", globals.instrument.model, globals.instrument.serialno)
                    sendstringtoprinter(stringtoprinter.ToString, config.record.printer)
                    stringtoprinter.Length = 0

                    sendstringtoprinter("Last Service/Inspection\r\n", config.record.printer)
                    sendstringtoprinter("-----------------------\r\n", config.record.printer)
                    ' Each label and value pair goes through format24coldata with the same 0 and
                    ' 10 arguments, so all rows of the section share one layout.
                    sendstringtoprinter(globals.format24coldata("Date:", globals.maintenance.serviceinspection.lastservice.timedate.ToString(globals.config.datetime.currentdateformat), 0, 10), config.record.printer)
                    sendstringtoprinter(globals.format24coldata("Time:", globals.maintenance.serviceinspection.lastservice.timedate.ToString("HH:mm:ss"), 0, 10), config.record.printer)
                    sendstringtoprinter(globals.format24coldata("Report No:", globals.maintenance.serviceinspection.lastservice.reportno, 0, 10), config.record.printer)
                    sendstringtoprinter(globals.format24coldata("Engineer:", globals.maintenance.serviceinspection.lastservice.engineer, 0, 10), config.record.printer)
                    sendstringtoprinter(globals.format24coldata("Company:", globals.maintenance.serviceinspection.lastservice.engineercompany, 0, 10), config.record.printer)
                    ' The authorisation is printed as "official", "authorised" or, for any other
                    ' value, "none".
                    If globals.maintenance.serviceinspection.lastservice.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.official Then
                        sendstringtoprinter(globals.format24coldata("Accreditation:", "official", 0, 10), config.record.printer)
                    ElseIf globals.maintenance.serviceinspection.lastservice.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.authorised Then
                        sendstringtoprinter(globals.format24coldata("Accreditation:", "authorised", 0, 10), config.record.printer)
                    Else
                        sendstringtoprinter(globals.format24coldata("Accreditation:", "none", 0, 10), config.record.printer)
                    End If
                    sendstringtoprinter(globals.format24coldata("Contact:", globals.maintenance.serviceinspection.lastservice.engineercontact, 0, 10), config.record.printer)
                    ' The extra line breaks after Interval and Due set the backup section apart
                    ' from the service section.
                    sendstringtoprinter(globals.format24coldata("Interval:", globals.maintenance.serviceinspection.recommendedfrequencystring(99, True), 0, 10) & "\r\n", config.record.printer)
                    sendstringtoprinter(globals.format24coldata("Due:", globals.maintenance.serviceinspection.daysuntilnextdue(True), 0, 10) & "\r\n\r\n", config.record.printer)

                    sendstringtoprinter("Last USB Backup\r\n", config.record.printer)
                    ' The underline is built from 24 dash characters.
                    sendstringtoprinter(New String("-"c, 24) & "\r\n", config.record.printer)
                    sendstringtoprinter(globals.format24coldata("Date:", globals.config.maint.backuplast.ToString(globals.config.datetime.currentdateformat), 0, 10), config.record.printer)
                    sendstringtoprinter(globals.format24coldata("Time:", globals.config.maint.backuplast.ToString("HH:mm:ss"), 0, 10), config.record.printer)
                    sendstringtoprinter("\r\n\r\n", config.record.printer)

                    '========================
                    'zebra printer does something at end of printout that blanks off last 4 lines.
                    'so no need to pad out beyond normal amount
                    If globals.config.service.usezebraprinter Then

                        'add in some blank lines at end for non zebra printer, so it goes up a few lines for tearoff
                    Else
                        ' Only a non-Zebra printer gets two more blank lines before the form feed.
                        sendstringtoprinter("\r\n\r\n", config.record.printer)
                    End If
                    sendformfeedtoprinter(config.record.printer)

                    'close printer connection
                    colourandconnect.closeprinterconnection(config.record.printer)
                Else
                    ' A failed connection clears okpressed, which suppresses the confirmation
                    ' popup below.
                    okpressed = False
                End If
            End If

            ' Shown after both the PDF and the printer paths. For a PDF, okpressed reflects only
            ' the file creation, not the hash step.
            If okpressed Then
                'The report was created OK.
                'so display popup for user to press OK.
                msgpopup.showdialog(lang.names(289), lang.dialogs(431), lang.keyrefsmuli(1, 0, 0, 16), 2, False, False, False, False, False, False, False)
            End If


            '=============================================================
        End If ' confirm printer is there

        '====================================
        'either quit to standard measurement display, or reset the idle timeout
        If menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.no Then
            ' The idle timer is restarted here because it was disabled at the start of this
            ' method.
            menus.kickIdleExit(Me.timerIdleExit)
        Else
            ' Closes the form through the softkey A path.
            picboxSoftA_Click(Nothing, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Goes back one page, never below 0. C and D are refreshed so their labels appear or vanish at
    ''' the page limits, and ReDrawScreen shows the new page at once.
    ''' </summary>
    Private Sub picboxSoftC_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If page > 0 Then
            page -= 1
            picboxSoftC.Refresh()
            picboxSoftD.Refresh()
            ReDrawScreen()
        End If
    End Sub
    ''' <summary>
    ''' Goes forward one page, never past 2. For example, going from page 1 to page 2 leaves D blank
    ''' and C shown.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If page < 2 Then
            page += 1
            picboxSoftC.Refresh()
            picboxSoftD.Refresh()
            ReDrawScreen()
        End If
    End Sub

    'softkeys
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        ' A press only highlights the key and restarts the idle countdown. The action happens on
        ' MouseUp.
        menus.kickIdleExit(Me.timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, Me.picboxSoftA, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        menus.kickIdleExit(Me.timerIdleExit)
        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        Me.picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        ' The empty branch leaves softkey B unlabelled in the modes where its click returns
        ' straight away.
        If config.record.mode = config.enummode.ixPluseTerminal Or config.record.mode = config.enummode.OtterTerminal Or config.record.printer = 0 Then
        Else
            drawbutton(lang.keyrefs(33), e.Graphics, Me.picboxSoftB, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
        End If
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        menus.kickIdleExit(Me.timerIdleExit)
        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        ' The back label appears only when there is a previous page.
        If Me.page > 0 Then
            drawbutton(lang.keyrefs(26), e.Graphics, Me.picboxSoftC, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
        End If
    End Sub
    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        menus.kickIdleExit(Me.timerIdleExit)
        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        ' The forward label appears only when there is a next page.
        If Me.page < 2 Then
            drawbutton(lang.keyrefs(22), e.Graphics, Me.picboxSoftD, globals.stdfont, globals.stdpen, globals.stdbrush, globals.enumButtonTypes.middleleft)
        End If
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick

        ' The header is redrawn into the same bitmap on each tick, so no new bitmap is created per
        ' tick.
        colourandconnect.drawHeader(headerbitmap, lang.names(289), False, False)
        picboxHeaderInfo.Image = headerbitmap
    End Sub
 
    ''' <summary>
    ''' A repaint draws the current page directly onto the form rather than copying bmbuffer.
    ''' </summary>
    Private Sub MenuMaintenanceService_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

        'Paint background from Bitmap
        Me.DrawScreenToGraphics(e.Graphics)
    End Sub

    ''' <summary>
    ''' The page is drawn fully into bmbuffer first and then copied to the form with one DrawImage,
    ''' so a half-drawn page is never shown.
    ''' </summary>
    Private Sub ReDrawScreen()
        'Create graphics object
        Dim GraphicsPage As Graphics = Me.CreateGraphics

        Me.UpdateScreenBuffer()

        'Paint background from Bitmap
        GraphicsPage.DrawImage(Me.bmbuffer, 0, 0)

        'Dispose
        GraphicsPage.Dispose()

    End Sub

    Private Sub UpdateScreenBuffer()

        'Draw title and icons
        Dim BufferGraphics As Graphics = Graphics.FromImage(Me.bmbuffer)
        Me.DrawScreenToGraphics(BufferGraphics)
        BufferGraphics.Dispose()
    End Sub

    ''' <summary>
    ''' startheader is the running y position. It starts at 49 and each row advances it by
    ''' lineheight (30).
    ''' </summary>
    Private Sub DrawScreenToGraphics(ByRef g As Graphics)
        Dim drawtext As String = ""

        Dim startheader As Integer = 49

        '=============
        'initialise the standard format parameters that will always be the same
        Dim starty As Integer = 24
        Dim startfunc As Integer = 115
        Dim startunits As Integer = 185
        Dim startdp As Integer = 24

        ' Left margin for text. It is also half of the 48 pixels taken off screenwidth for the
        ' banner text width.
        Const tab As Integer = 24

        Dim stdbrushwhite As New SolidBrush(Color.White)
        Dim lineheight As Integer = 30

        '======================
        'display current setings of the instrument
        Dim stdbrush As SolidBrush = colourandconnect.stdbrushblack  'standard brush

        ' The whole surface is cleared before the frame is drawn, because the buffer keeps the
        ' previous page's pixels.
        g.Clear(backgroundcolour)
        drawmenuframe(g, True)

        Dim symbolindent As Integer = 0
        ' Pages 0 and 1 share a heading that includes an authorisation icon. Page 2 gets a plain
        ' heading.
        If Me.page = 0 Or Me.page = 1 Then
            If globals.maintenance.serviceinspection.lastservice.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.authorised Then
                ' symbolindent picks a 30x30 cell from the symbol strip at y 90: x 0 when the
                ' engineer has no authorisation, x 30 when authorised, x 60 when official.
                symbolindent = 30
            ElseIf globals.maintenance.serviceinspection.lastservice.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.official Then
                symbolindent = 60
            End If

            g.DrawString(lang.dialogs(428), stdfontbold, colourandconnect.stdbrushblack, tab, startheader)
            'draw separator line under header
            Dim lockoffset As SizeF = g.MeasureString(lang.dialogs(428), stdfontbold)

            Dim iconrectSOURCE As Rectangle = New Rectangle(symbolindent, 90, 30, 30)
            ' The icon is placed 8 pixels after the measured heading text, top-aligned with it.
            Dim iconrectOUTPUT As Rectangle = New Rectangle(CInt(tab + lockoffset.Width + 8), startheader, 30, 30)
            g.DrawImage(My.Resources.bm_serviceauthsymbol, iconrectOUTPUT, iconrectSOURCE, GraphicsUnit.Pixel)
            ' The rule starts 46 pixels after the text (8 gap, 30 icon, 8 gap), runs at the text's
            ' vertical middle, and ends at x 448.
            g.DrawLine(Pens.Black, CInt(tab + lockoffset.Width + 8 + 8 + 30), CInt(startheader + (lockoffset.Height / 2)), 448, CInt(startheader + (lockoffset.Height / 2)))

            startheader += lineheight
        ElseIf Me.page = 2 Then
            g.DrawString(lang.names(425) & ":", stdfontbold, colourandconnect.stdbrushblack, tab, startheader)
            'draw separator line under header
            Dim lockoffset As SizeF = g.MeasureString(lang.names(425) & ":", stdfontbold)
            ' With no icon on this page, the rule starts only 8 pixels after the heading text.
            g.DrawLine(Pens.Black, CInt(tab + lockoffset.Width + 8), CInt(startheader + (lockoffset.Height / 2)), 448, CInt(startheader + (lockoffset.Height / 2)))

            startheader += lineheight
        End If


        If Me.page = 0 Then
            drawVersionData(g, startheader, lang.names(295) & ":", globals.maintenance.serviceinspection.recommendedfrequencystring(99, False), "")
            startheader += lineheight

            ' Banner colour: overdue gives danger, due within 14 days gives warning, otherwise
            ' success, and success draws no stripe.
            Dim banner As Color = colourandconnect.COLOUR_HEADER_SUCCESS
            If globals.maintenance.serviceinspection.overdue Then
                banner = colourandconnect.COLOUR_HEADER_DANGER
            ElseIf globals.maintenance.serviceinspection.soon(New TimeSpan(14, 0, 0, 0)) Then
                banner = colourandconnect.COLOUR_HEADER_WARNING
            End If

            ' ToArgb compares only the colour values. Color equality also compares how the colour
            ' was created, so two colours with the same ARGB can differ under that test.
            If Not banner.ToArgb = colourandconnect.COLOUR_HEADER_SUCCESS.ToArgb Then
                ' Text on a coloured stripe is drawn with the white brush instead of the black
                ' one.
                stdbrush = stdbrushwhite
                Using bannerbrush As New SolidBrush(banner)
                    ' If the due text is wider than screenwidth - 48, the stripe is two lines high
                    ' (60 pixels). Otherwise it is 38 pixels (30 + 8).
                    If g.MeasureString(globals.maintenance.serviceinspection.daysuntilnextdue(False), globals.stdfontbold).Width > screenwidth - 48 Then
                        'if extends beyond screen then use double height stripe
                        g.FillRectangle(bannerbrush, 0, startheader, screenwidth, lineheight * 2)
                    Else
                        g.FillRectangle(bannerbrush, 0, startheader, screenwidth, lineheight + 8)
                    End If
                End Using
            End If
            ' A quarter line is 7.5, and the result is rounded back into an Integer. For example,
            ' 109 + 7.5 = 116.5 becomes 116, because the conversion rounds halves to the even
            ' number.
            startheader = startheader + (lineheight / 4)
            ' When wraptext returns True, one more line height is added so that anything drawn
            ' later clears the text.
            If wraptext(globals.maintenance.serviceinspection.daysuntilnextdue(False), tab, startheader, screenwidth - 48, stdfontbold, stdbrush, g) Then
                startheader += lineheight
            End If

        ElseIf Me.page = 1 Then

            ' Page 1 lists the last service's timestamp, report number, engineer, company and
            ' contact, one row per lineheight.
            drawVersionData(g, startheader, lang.names(136), globals.maintenance.serviceinspection.lastservice.timedate.ToString(globals.config.datetime.currentdateformat & " HH:mm:ss"), "")
            startheader += lineheight
            drawVersionData(g, startheader, lang.names(292) & ":", globals.maintenance.serviceinspection.lastservice.reportno, "")
            startheader += lineheight
            drawVersionData(g, startheader, lang.names(293) & ":", globals.maintenance.serviceinspection.lastservice.engineer, "")
            startheader += lineheight
            drawVersionData(g, startheader, lang.names(294) & ":", globals.maintenance.serviceinspection.lastservice.engineercompany, "")
            startheader += lineheight
            drawVersionData(g, startheader, lang.names(286) & ":", globals.maintenance.serviceinspection.lastservice.engineercontact, "")
            startheader += lineheight


        ElseIf Me.page = 2 Then
            ' Page 2 shows only the timestamp of the last USB backup.
            drawVersionData(g, startheader, lang.names(136), globals.config.maint.backuplast.ToString(globals.config.datetime.currentdateformat & " HH:mm:ss"), "")
            startheader += lineheight

        End If

        ' stdbrush may point at this brush, but it is used only within this method, so disposing
        ' it here is after its last use.
        stdbrushwhite.Dispose()


    End Sub

    ''' <summary>
    ''' After the menus' idle action runs, the form closes through the same path as softkey A.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        Me.picboxSoftA_Click(Nothing, Nothing)
    End Sub

End Class
