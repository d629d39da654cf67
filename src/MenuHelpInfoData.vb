' Shows one of three read-only information screens (software versions, hardware identity or
' network settings), chosen by datamode, which must be set before the form loads. Four soft
' buttons work by mouse or by F1–F4 (with Escape and Enter as aliases), and every press restarts
' the idle timer. A second page (page = 1) exists only in software mode with a Peltier fitted, or
' in hardware mode when a modification list is present. In those cases soft key D pages forward
' and C prints. printreport writes the same data to a PDF or to a printer. The form closes with
' Cancel on soft key A or on idle timeout.
Option Explicit On


Public Class MenuHelpInfoData
    ''' <summary>
    ''' Set up in Load through menus.setupIdleExit and restarted by each key or button press; its
    ''' tick closes the form along the same path as soft key A.
    ''' </summary>
    Private WithEvents timerIdleExit As New Timer
    ''' <summary>
    ''' One bitmap is reused for every header redraw, so no new bitmap is made per tick.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, headerheight)

    ''' <summary>
    ''' Both network strings are read once in Load and shared by drawPage and printreport; later
    ''' timer ticks repaint these values but never re-read them.
    ''' </summary>
    Private ipaddress As String = ""
    Private dhcpenabled As String = ""

    ''' <summary>
    ''' Load and the button logic test only for 0 and 1, so any other value is treated as network
    ''' mode.
    ''' </summary>
    Public datamode As Byte
    Public Const DATAMODE_SOFTWARE As Byte = 0
    Public Const DATAMODE_HARDWARE As Byte = 1
    Public Const DATAMODE_NETWORK As Byte = 2

    ''' <summary>
    ''' 0 is the first page and 1 the second. Load resets it to 0, and only soft key D moves it to
    ''' 1; nothing in this form moves it back.
    ''' </summary>
    Public page As Byte
    ''' <summary>
    ''' When True, the next KeyUp is swallowed and the flag is cleared. Nothing in this form sets it
    ''' to True.
    ''' </summary>
    Public buttonheld As Boolean

    ''' <summary>
    ''' Both timers are stopped so neither can tick and draw on a form that is closing.
    ''' </summary>
    Private Sub MenuHelpInfoData_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        timerIdleExit.Enabled = False
        timerUpdateHeader.Enabled = False
    End Sub

    Private Sub MenuHelpInfoData_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim networksubkey As Microsoft.Win32.RegistryKey

        'Standard Main Menu Display Layout...
        layoutstdobjection(picboxSoftA, picboxSoftB, picboxSoftC, picboxSoftD, labTitle, picboxHeaderInfo)
        BackColor = backgroundcolour

        'Title, etc.
        If datamode = DATAMODE_SOFTWARE Then
            labTitle.Text = "Software"
        ElseIf datamode = DATAMODE_HARDWARE Then
            labTitle.Text = "Hardware"
        Else
            labTitle.Text = "Network"
        End If

        ' Each opening starts on the first page.
        page = 0

        'Fetch Network Data...
        networksubkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(config.network.tcpipregkey, False)
        dhcpenabled = lang.values(2 + CInt(networksubkey.GetValue("EnableDHCP", "")))
        networksubkey.Close()

        If EthernetConnected() Then
            ipaddress = GetIPv4Address()
        Else
            ipaddress = "Not connected"
        End If

        ' Runs the tick once by hand so the header (and, in network mode, the page) is drawn
        ' before the first timer interval passes.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Enabled = True

        'Idle Timer...
        menus.setupIdleExit(timerIdleExit, 0)

    End Sub

    ''' <summary>
    ''' Maps keys to the soft buttons' MouseDown: F1/Escape to A, F2 to B, F3 to C, F4/Enter to D.
    ''' This shows the pressed colour. The event args are passed as Nothing, and those handlers
    ''' never read them.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        'Keydown - ready for button to be lifted

        'Reset the Idle Shut-Down
        menus.kickIdleExit(timerIdleExit)

        Select Case e.KeyCode
            Case System.Windows.Forms.Keys.F1, System.Windows.Forms.Keys.Escape
                picboxSoftA_MouseDown(sender, Nothing)
            Case System.Windows.Forms.Keys.F2
                picboxSoftB_MouseDown(sender, Nothing)
            Case System.Windows.Forms.Keys.F3
                picboxSoftC_MouseDown(sender, Nothing)
            Case System.Windows.Forms.Keys.F4, System.Windows.Forms.Keys.Enter
                picboxSoftD_MouseDown(sender, Nothing)
        End Select

    End Sub

    ''' <summary>
    ''' Completes a key press through the matching MouseUp, which restores the colour and runs the
    ''' button's action, so a key acts on release just as a click does.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        'Keyup - treat as far as possible as a button press...

        If buttonheld = False Then
            'Reset the Idle Shut-Down
            menus.kickIdleExit(timerIdleExit)

            Select Case e.KeyCode
                Case System.Windows.Forms.Keys.F1, System.Windows.Forms.Keys.Escape
                    picboxSoftA_MouseUp(sender, Nothing)
                Case System.Windows.Forms.Keys.F2
                    picboxSoftB_MouseUp(sender, Nothing)
                Case System.Windows.Forms.Keys.F3
                    picboxSoftC_MouseUp(sender, Nothing)
                Case System.Windows.Forms.Keys.F4, System.Windows.Forms.Keys.Enter
                    picboxSoftD_MouseUp(sender, Nothing)
            End Select
        Else
            ' The held release is consumed without any action, ready for the next one.
            buttonheld = False
        End If

    End Sub

    Private Sub picboxSoftA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub
    Private Sub picboxSoftB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'Nothing.
    End Sub
    ''' <summary>
    ''' Print moves to C only when a second page exists, because D is then used for paging. In
    ''' network mode C does nothing.
    ''' </summary>
    Private Sub picboxSoftC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If datamode = DATAMODE_SOFTWARE And instrument.usepeltier Then
            printreport()
        ElseIf datamode = DATAMODE_HARDWARE And instrument.modlist <> "none" Then
            printreport()
        End If
    End Sub
    ''' <summary>
    ''' With a second page available, D only advances from page 0 to 1, and Refresh repaints it; on
    ''' page 1 it does nothing. In every other case D prints.
    ''' </summary>
    Private Sub picboxSoftD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If datamode = DATAMODE_SOFTWARE And instrument.usepeltier Then
            If page = 0 Then
                page = 1
                Me.Refresh()
            End If
        ElseIf datamode = DATAMODE_HARDWARE And instrument.modlist <> "none" Then
            If page = 0 Then
                page = 1
                Me.Refresh()
            End If
        Else
            printreport()
        End If
    End Sub


    ''' <summary>
    ''' Friend access lets other code drive soft key A, which the key handlers also reuse.
    ''' </summary>
    Friend Sub picboxSoftA_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseDown
        'Reset the Idle Shut-Down
        menus.kickIdleExit(timerIdleExit)
        picboxSoftA.BackColor = COLOUR_BUTTON_A_DOWN
    End Sub
    Friend Sub picboxSoftA_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftA.MouseUp
        picboxSoftA.BackColor = COLOUR_BUTTON_A_UP
        picboxSoftA_Click(sender, e)
    End Sub
    Private Sub picboxSoftA_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftA.Paint
        drawbutton(lang.keyrefs(1), e.Graphics, picboxSoftA, stdfont, stdpen, stdbrush, enumButtonTypes.left)
    End Sub

    Private Sub picboxSoftB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseDown
        'Reset the Idle Shut-Down
        menus.kickIdleExit(timerIdleExit)

        picboxSoftB.BackColor = COLOUR_BUTTON_B_DOWN
    End Sub
    Private Sub picboxSoftB_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftB.MouseUp
        picboxSoftB.BackColor = COLOUR_BUTTON_B_UP
        picboxSoftB_Click(sender, e)
    End Sub
    Private Sub picboxSoftB_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftB.Paint
        ' B has no action, so it is drawn with an empty label.
        drawbutton("", e.Graphics, picboxSoftB, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
    End Sub

    Private Sub picboxSoftC_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseDown
        'Reset the Idle Shut-Down
        menus.kickIdleExit(timerIdleExit)

        picboxSoftC.BackColor = COLOUR_BUTTON_C_DOWN
    End Sub
    Private Sub picboxSoftC_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftC.MouseUp
        picboxSoftC.BackColor = COLOUR_BUTTON_C_UP
        picboxSoftC_Click(sender, e)
    End Sub
    ''' <summary>
    ''' The label is drawn under the same condition that makes the C click print, so a blank button
    ''' is one that does nothing.
    ''' </summary>
    Private Sub picboxSoftC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftC.Paint
        If (datamode = DATAMODE_SOFTWARE And instrument.usepeltier) _
                    Or (datamode = DATAMODE_HARDWARE And instrument.modlist <> "none") Then
            drawbutton(lang.keyrefs(5), e.Graphics, picboxSoftC, stdfont, stdpen, stdbrush, enumButtonTypes.middleleft)
        End If
    End Sub

    Private Sub picboxSoftD_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseDown
        'Reset the Idle Shut-Down
        menus.kickIdleExit(timerIdleExit)

        picboxSoftD.BackColor = COLOUR_BUTTON_D_DOWN
    End Sub
    Private Sub picboxSoftD_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picboxSoftD.MouseUp
        picboxSoftD.BackColor = COLOUR_BUTTON_D_UP
        picboxSoftD_Click(sender, e)
    End Sub
    ''' <summary>
    ''' On page 1 of a two-page mode D stays blank, matching its click, which then does nothing.
    ''' Otherwise it shows the page-forward label, or the print label in place of C.
    ''' </summary>
    Private Sub picboxSoftD_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picboxSoftD.Paint
        If datamode = DATAMODE_SOFTWARE And instrument.usepeltier Then
            If page = 0 Then
                drawbutton(lang.keyrefs(22), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)
            End If
        ElseIf datamode = DATAMODE_HARDWARE And instrument.modlist <> "none" Then
            If page = 0 Then
                drawbutton(lang.keyrefs(22), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)
            End If
        Else
            'Note: Replace the Print menu button...
            drawbutton(lang.keyrefs(5), e.Graphics, picboxSoftD, stdfont, stdpen, stdbrush, enumButtonTypes.right)
        End If

    End Sub


    ''' <summary>
    ''' Each tick redraws the header. In network mode it also paints the page straight onto the form
    ''' through CreateGraphics, outside Paint, at the same offset Paint uses.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        'Update Heading...
        drawHeader(headerbitmap, labTitle.Text, False, False)
        picboxHeaderInfo.Image = headerbitmap

        If datamode = DATAMODE_NETWORK Then
            'Refresh...
            Dim newPage As Bitmap
            Dim g As Graphics = Me.CreateGraphics

            'Draw on Bitmap The New Screen Page
            newPage = New Bitmap(screenwidth, screenheight - headerheight - footerheight - 4 - 4)
            Dim newgraph As Graphics = Graphics.FromImage(newPage)
            drawPage(newgraph)
            g.DrawImage(newPage, 0, headerheight + 4)
            newgraph.Dispose()
            newPage.Dispose()

            g.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Draws the menu frame, then composes the page off-screen and copies it in one call below the
    ''' header gap. Each bitmap and Graphics is disposed after use.
    ''' </summary>
    Private Sub MenuHelpInfoData_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim g As Graphics = e.Graphics

        drawmenuframe(e.Graphics, True)

        'Draw on Bitmap The New Screen Page
        Dim newgraph As Graphics
        Dim newPage As New Bitmap(screenwidth, screenheight - headerheight - footerheight - 4 - 4)
        newgraph = Graphics.FromImage(newPage)
        drawPage(newgraph)
        g.DrawImage(newPage, 0, headerheight + 4)
        newgraph.Dispose()
        newPage.Dispose()
    End Sub

    ''' <summary>
    ''' The caption goes at x = 24. The code goes in a rectangle from x = 225, 223 wide, so long
    ''' text such as a multi-line notes list wraps downward. The optional version is drawn in the
    ''' small font 10 pixels past the code's measured width and 8 pixels lower. For example, a code
    ''' 100 pixels wide puts the version at x = 335.
    ''' </summary>
    Private Sub drawVersionData(ByVal g As Graphics, ByVal y As Integer, ByVal caption As String, ByVal codeno As String, Optional ByVal version As String = "")
        Dim rect As New RectangleF(225, y, 223, screenheight)
        g.DrawString(caption, stdfont, stdbrushblack, 24, y)
        g.DrawString(codeno, stdfont, stdbrushblack, rect, New StringFormat())

        If version <> "" Then
            Dim TextSize As SizeF
            TextSize = g.MeasureString(codeno, stdfont)
            g.DrawString(version, stdsmallfont, stdbrushblack, 225 + TextSize.Width + 10, y + 8)
        End If
    End Sub

    ''' <summary>
    ''' Rows are 38 pixels apart, starting at y = 3, so the five software rows sit at 3, 41, 79, 117
    ''' and 155. Each branch draws only its own rows, onto a cleared background.
    ''' </summary>
    Private Sub drawPage(ByRef g As Graphics)
        Dim lineheight As Integer = 38
        Dim y As Integer = 3

        Dim instrumenttext As String
        Dim codenotext As String

        Dim allmodifications() As String = {"70-057-03 to 05", _
                                        "70-057-06+", _
                                        "61-A45"}

        ' Clearing first is needed because the tick path reuses no earlier image, and stale text
        ' would otherwise show through.
        g.Clear(backgroundcolour)

        If datamode = DATAMODE_SOFTWARE Then
            If page = 0 Then
                ' Every entry except the keypad driver gets a "Rev." suffix beside its code.
                drawVersionData(g, y, "Application:", instrument.softwareinfo.application.outputcodever, "Rev. " & instrument.softwareinfo.application.outputrev)
                y += lineheight
                drawVersionData(g, y, "Hardware Driver:", instrument.softwareinfo.hardware.outputcodever, "Rev. " & instrument.softwareinfo.hardware.outputrev)
                y += lineheight
                drawVersionData(g, y, "Keypad Driver:", instrument.softwareinfo.keypad.outputcodever)
                y += lineheight
                drawVersionData(g, y, "Software Platform:", instrument.softwareinfo.platform.outputcodever, "Rev. " & instrument.softwareinfo.platform.outputrev)
                y += lineheight
                drawVersionData(g, y, "Language:", lang.code & "-" & lang.version, "Rev. " & lang.revision)
                y += lineheight
            Else
                ' Second software page, reachable only when a Peltier is fitted.
                drawVersionData(g, y, "TEC Driver:", instrument.softwareinfo.tecboard.outputcodever, "Rev. " & instrument.softwareinfo.tecboard.outputrev)
                y += lineheight
            End If
        ElseIf datamode = DATAMODE_HARDWARE Then
            If page = 0 Then
                'Main/Serial Number/...
                drawVersionData(g, y, "Serial No:", instrument.serialno)
                y += lineheight

                'Model/PCB
                'rightPCBSubModel...
                instrumenttext = ""
                ' A suffix is added to the processor PCB code only for the two recognised module
                ' types; any other type leaves it empty.
                If ReturnSOMType() = SOMTypes.tx53 Then
                    instrumenttext = " - TX53"
                ElseIf ReturnSOMType() = SOMTypes.txul Then
                    instrumenttext = " - TXUL"
                End If

                drawVersionData(g, y, "Model:", instrument.model)
                y += lineheight
                drawVersionData(g, y, "Main:", instrument.ReturnProcessorPCBCode() & instrumenttext)
                y += lineheight
                ' The TEC code is a fixed string, and y is not advanced after it because it is the
                ' last row.
                drawVersionData(g, y, "TEC:", "61-A55")
            Else
                'Format a descriptive string...
                codenotext = instrument.modlist.Replace(vbTab, "," & vbCrLf)

                drawVersionData(g, y, "Additional Notes:", codenotext)
            End If
        ElseIf datamode = DATAMODE_NETWORK Then
            ' Shows the values captured in Load.
            drawVersionData(g, y, "DHCP Enabled:", dhcpenabled)
            y += lineheight
            drawVersionData(g, y, "IP Address:", ipaddress)

        End If
    End Sub


    ''' <summary>
    ''' Runs the shared idle-exit action, then closes with Cancel exactly as soft key A does.
    ''' </summary>
    Private Sub timerIdleExit_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerIdleExit.Tick
        menus.actionIdleExit()
        picboxSoftA_Click(Nothing, Nothing)
    End Sub

    Private Sub printreport()
        Dim sTime As DateTime
        Dim sb As New System.Text.StringBuilder
        Dim filename As String
        Dim success As Boolean = True

        sTime = Now

        'Suspend IdleTimeout Timer...
        timerIdleExit.Enabled = False

        'Printer Off/Test Mode...
        If config.record.mode = 0 Or config.record.mode = 2 Or config.record.printer = 0 Then
            menus.kickIdleExit(timerIdleExit)
            Exit Sub
        End If

        If config.record.printer = 3 Then
            ' The name is the serial number, then the local time as yyMMdd_HHmmss, then
            ' "InformationReport.pdf", so each report gets a distinct file to the second.
            filename = instrument.serialno & "_" & Now.ToString("yyMMdd_HHmmss") & "_" & "InformationReport" & ".pdf"

            success = pdfoutput.outputinstrumentinforeport(filename, instrument.softwareinfo, dhcpenabled, ipaddress)

            If success Then
                ' A 16-byte MD5 of the written PDF is stored. The report is logged with its hash
                ' only if hashing and writing succeed.
                Dim md5hash(15) As Byte
                If Md5HashCalcAndWriteFile(pdfoutput.path & filename, md5hash) Then
                    syslog.add(classsyslog.types.info, "Information Report created (File " & filename & ", MD5 " & Md5HashFormat(md5hash) & ")")
                End If
            End If
        Else
            ' Each line is sent separately. In Visual Basic "\r\n" holds literal characters, not
            ' escapes, so any line-break meaning comes from sendstringtoprinter.
            If colourandconnect.openprinterconnection(0, Nothing) Then
                'NEWLINES
                sendstringtoprinter(" \r\n", config.record.printer)
                sendstringtoprinter("Instrument Information\r\n", config.record.printer)
                sendstringtoprinter("----------------------\r\n", config.record.printer)

                'PRINT THE DATE
                Dim stimeString As String
                ' The date uses the configured format, followed by the 24-hour time taken when the
                ' report began.
                stimeString = sTime.ToString(config.datetime.currentdateformat) & " " & sTime.ToString("HH:mm")
                sb.AppendFormat("Printed {0}\r\n\r\n", stimeString)
                sendstringtoprinter(sb.ToString, config.record.printer)
                ' Clears the builder so it could be reused.
                sb.Length = 0

                '*** Print the settings. Be careful as no page eject, as number of lines/sytems may overfill the page *** 
                'PRINT INSTRUMENT HARDWARE
                Dim modeltext As String
                Dim analogmoduletext As String

                'Hardware...
                sendstringtoprinter("Hardware\r\n", config.record.printer)
                sendstringtoprinter(New String("-", 24) & "\r\n", config.record.printer)
                sendstringtoprinter(format24coldata("Serial No:", instrument.serialno, 0, 10), config.record.printer)
                ' The location line is skipped when it is empty or "-".
                If config.glp.instrlocation <> "-" And config.glp.instrlocation <> "" Then sendstringtoprinter(format24coldata("Location:", config.glp.instrlocation, 0, 10), config.record.printer)

                'Model & PCB...
                modeltext = ""
                analogmoduletext = ""
                If ReturnSOMType() = SOMTypes.tx53 Then
                    analogmoduletext = " - TX53"
                ElseIf ReturnSOMType() = SOMTypes.txul Then
                    analogmoduletext = " - TXUL"
                End If
                sendstringtoprinter(format24coldata("Model:", instrument.model & modeltext, 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Main:", instrument.ReturnProcessorPCBCode & analogmoduletext, 0, 10), config.record.printer)

                ' The first tab-separated note goes beside "Add Notes:" and each later one goes on
                ' its own line with a blank caption, keeping them in the value column.
                If instrument.modlist <> "none" Then
                    Dim i As Integer
                    Dim descriptors() As String
                    descriptors = instrument.modlist.Split(vbTab)
                    sendstringtoprinter(format24coldata("Add Notes:", descriptors(0), 0, 10), config.record.printer)
                    For i = 1 To descriptors.Count - 1
                        sendstringtoprinter(format24coldata("", descriptors(i), 0, 10), config.record.printer)
                    Next
                End If

                'Software...
                sendstringtoprinter(" \r\n", config.record.printer)
                sendstringtoprinter("Software\r\n", config.record.printer)
                sendstringtoprinter(New String("-", 24) & "\r\n", config.record.printer)

                'Software info...
                sendstringtoprinter(format24coldata("Application:", instrument.softwareinfo.application.output24col, 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Hardware:", instrument.softwareinfo.hardware.output24col, 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Keypad:", instrument.softwareinfo.keypad.outputcodever, 0, 10), config.record.printer)
                ' The TEC line appears only when a Peltier is used, matching the on-screen second
                ' software page.
                If instrument.usepeltier Then sendstringtoprinter(format24coldata("TEC:", instrument.softwareinfo.tecboard.output24col, 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Platform:", instrument.softwareinfo.platform.output24col, 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Language:", lang.code & "-" & lang.version & " " & lang.revision, 0, 10), config.record.printer)

                'Network...
                sendstringtoprinter(" \r\n", config.record.printer)
                sendstringtoprinter("Network\r\n", config.record.printer)
                sendstringtoprinter(New String("-", 24) & "\r\n", config.record.printer)

                sendstringtoprinter(format24coldata("DHCP:", dhcpenabled, 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("IP Add.:", ipaddress, 0, 10), config.record.printer)

                ' A form feed ends the report before the connection is closed.
                sendformfeedtoprinter(config.record.printer)

                colourandconnect.closeprinterconnection(config.record.printer)
            Else
                ' A failed connection clears success, so no completion popup appears.
                success = False

            End If
        End If

        'Print-out Complete Dialog...
        If success Then msgpopup.showdialog(lang.names(4), lang.dialogs(431), lang.keyrefsmuli(New Integer() {0, 0, 0, 16}), 5, False, False, False, False, False, False, False)

        'Back to Menu...
        If menus.quittomeasurementdisplay Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
        menus.kickIdleExit(timerIdleExit)
    End Sub

End Class
