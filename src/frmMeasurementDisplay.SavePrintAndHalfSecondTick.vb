' Drives the measurement screen: its softkey labels, the shared middle band of the display, the
' path a finished reading takes to print, save or export, and the periodic tick that keeps it all
' current. The tick polls the comms channels and the RFID reader, recomputes softkeys, redraws,
' auto-saves readings at the cfr level, runs any scheduled exports and then re-arms itself.
' saveorprintresult runs the pre-save checks and prompts before handing off to printorsavedresult,
' which prints or writes a PDF, saves to the database, opens the statistics or multi dialogs,
' sends LIMS output through outputlimsresult and redraws. formLeaving and formReturning pause and
' resume the sensor, the data collector and the timers around dialogs and exports, and are used as
' a pair. State is shared through the global result, config, users and polsensor objects, and
' result.saved acts as the stage the current reading has reached.
Imports System.Drawing
Imports Microsoft.WindowsCE.Forms
Imports System.Runtime.InteropServices

Partial Public Class frmMeasurementDisplay
    Inherits System.Windows.Forms.Form

#Region "Overrides"
    '*******************************************************************************
    Private Overloads Sub UpdateSoftkeys()
        ' The old labels are kept so that, at the end, only the picture boxes whose text changed
        ' are refreshed, rather than all four on every tick.
        Dim oldsoftkeys(4) As String 'need to update symbols if softkey contents change

        Dim ctr As Integer

        For ctr = 0 To UBound(softKeys)
            oldsoftkeys(ctr) = softKeys(ctr)
        Next

        ' Below the cfr protection level, keys A and B only get labels once autozero is 2 and the
        ' polarisation buffer is past populating; at cfr level and above they follow the zero and
        ' stabilising state instead.
        If users.protectionlevel < classusers.protectionlevels.cfr Then

            If polsensor.autozero = 2 And polsensor.pol.polbufstatus > classPol.polbufstatuses.populating Then
                ' In manual stability the zero label shows whenever the buffer condition holds;
                ' otherwise it appears only after a reading has been taken or saved, so it stays
                ' hidden while a reading is stabilising.
                If methods.selectedmethod.stability.mode = enumstabilities.manual Then  'zero option
                    softKeys(0) = lang.names(6)
                Else
                    If result.saved = enumsaved.readingtaken Or result.saved = enumsaved.readingsaved Then
                        softKeys(0) = lang.names(6)
                    Else
                        softKeys(0) = ""
                    End If
                End If

                ' Multi mode always offers print on key B, while immediate or statistics (print)
                ' and auto or both (save) offer it only while result.saved is exactly
                ' readingtaken; once printorsavedresult marks the reading readingsaved the key
                ' empties.
                If config.record.mode = enumrecordmode.multi Then
                    softKeys(1) = lang.keyrefs(33)
                ElseIf (config.record.mode = enumrecordmode.immediate Or config.record.mode = enumrecordmode.statistics) And result.saved = enumsaved.readingtaken Then
                    softKeys(1) = lang.keyrefs(33) 'print key
                ElseIf (config.record.mode = enumrecordmode.auto Or config.record.mode = enumrecordmode.both) And result.saved = enumsaved.readingtaken Then
                    softKeys(1) = lang.keyrefs(20) 'save key
                Else
                    softKeys(1) = ""
                End If
            Else
                softKeys(0) = ""
                softKeys(1) = ""
            End If
        Else
            ' At cfr level with autozero 2 and no reading stabilising, A and B carry two fixed
            ' labels; while stabilising, the keyrefs(17) label sits on B if a zero has been
            ' requested and on A otherwise.
            If polsensor.autozero = 2 And (result.saved <> enumsaved.stabilising) Then
                softKeys(0) = lang.keyrefs(4)
                softKeys(1) = lang.names(6)
            ElseIf polsensor.autozero = 2 And result.saved = enumsaved.stabilising Then
                If polsensor.pol.zerorequested = True Then
                    softKeys(0) = ""
                    softKeys(1) = lang.keyrefs(17)
                Else
                    softKeys(0) = lang.keyrefs(17)
                    softKeys(1) = ""
                End If
            Else
                softKeys(0) = ""
                softKeys(1) = ""
            End If
        End If

        If methods.usemethods Then
            ' Key C is blank when method names are hidden and there are at most two methods; when
            ' methods are not used it becomes the print statistics key.
            If methods.hidenom And methods.items.Count <= 2 Then
                softKeys(2) = ""
            Else

                softKeys(2) = lang.keyrefs(3)
            End If
        Else
            softKeys(2) = lang.keyrefs(32)    'print statistics key
        End If

        softKeys(3) = lang.keyrefs(2)

        ' For example, when result.saved moves from readingtaken to readingsaved in auto mode, key
        ' B goes from the save label to empty and only picboxSoftB repaints.
        If softKeys(0) <> oldsoftkeys(0) Then Me.picboxSoftA.Refresh()
        If softKeys(1) <> oldsoftkeys(1) Then Me.picboxSoftB.Refresh()
        If softKeys(2) <> oldsoftkeys(2) Then Me.picboxSoftC.Refresh()
        If softKeys(3) <> oldsoftkeys(3) Then Me.picboxSoftD.Refresh()
    End Sub

    ''' <summary>
    ''' Paints the band between the buttons and the softkeys. On non-handheld displays it draws a
    ''' right column of method, scale, temperature compensation and optional tube length. A left
    ''' column shows either the cfr audit data or the temperature and OD values, and then the
    ''' visibility of the buffer bar is set. fnt is compared with stdfont by reference so the shared
    ''' font is not disposed with the ones created here.
    ''' </summary>
    Private Overloads Sub drawMeasDispCommonItems(ByRef gb As Graphics)
        Dim azbasis As String
        Dim rngMeth As Integer
        Dim rowheight As Integer

        Dim fnt As Font = stdfont
        Dim fntwest As New Font(stdwestfontface, 15, FontStyle.Regular)
        Dim PosnResults As New RectangleF(260, 0, 190, 20)
        Dim myBrush As New SolidBrush(Color.Black)
        Dim writehdr As Boolean = True
        Dim txtSize, txtSize2 As SizeF
        Dim tx53drawing As Boolean = True
        Dim mymethod As New classmethods.classmethod

        ' On the tx53 module the West font is rebuilt with CreateFont and ClearType quality; the
        ' Font created above is disposed first so it is not left behind.
        If ReturnSOMType() = SOMTypes.tx53 Then
            fntwest.Dispose()
            fntwest = CreateFont(stdwestfontface, 15, LogFontWeight.Normal, LogFontQuality.ClearType)
        End If
        ' Write name of method
        Using greyBrush As New SolidBrush(COLOUR_PALETTE_GOOSEGREY)
            ' The fill starts at y 112, and its height removes the header, the footer and an
            ' 8-pixel margin, clearing the band before anything is drawn over it.
            gb.FillRectangle(greyBrush, 0, 112, screenwidth, screenheight - 112 - headerheight - footerheight - 8)  'over wright section between buttons and softkeys
        End Using

        If writehdr Then
            ' writehdr is always True here, so tx53drawing stays True only when methods are not in
            ' use and the selected method's tube length does not format to "0"; that adds a tube
            ' length row.
            If methods.usemethods Or (methods.selectedmethod.tubelength.ToString("0") = "0") Then tx53drawing = False
        End If

        If config.disp.configuration <> enumdispconfig.handheld Then    'draw right hand column for bench or reader

            ' Once a reading exists the column describes the method stored with the result rather
            ' than the selected one, so changing method afterwards does not alter what is shown.
            If result.saved >= enumsaved.readingtaken Then
                mymethod = result.method
            Else
                mymethod = methods.selectedmethod()
            End If

            ' When a method row or tube length row must fit, rows are 23 pixels apart from y 116
            ' in bold narrow fonts; otherwise the two rows sit 35 apart from y 121.
            If methods.usemethods Or tx53drawing Then 'draw method name and number
                fntwest.Dispose()
                fnt = New Font(stdnarrowfontface, 15, FontStyle.Bold)
                fntwest = New Font(stdwestnarrowfontface, 15, FontStyle.Bold)
                If ReturnSOMType() = SOMTypes.tx53 Then
                    fnt.Dispose()
                    fntwest.Dispose()
                    fnt = CreateFont(stdnarrowfontface, 15, LogFontWeight.Bold, LogFontQuality.ClearType)
                    fntwest = CreateFont(stdwestnarrowfontface, 15, LogFontWeight.Bold, LogFontQuality.ClearType)
                End If

                rngMeth = 116
                rowheight = 23

                If methods.usemethods Then
                    gb.DrawString(lang.names(138), fnt, myBrush, 260, rngMeth) 'METHOD

                    azbasis = mymethod.name
                    PosnResults.Y = rngMeth

                    txtSize = gb.MeasureString(lang.names(138), fnt)
                    ' The value area starts 4 pixels after the caption and ends at x 450; for
                    ' example, a caption 60 pixels wide gives X 324 and width 126 for the
                    ' right-aligned method name.
                    PosnResults.X = 260 + txtSize.Width + 4     'add in extra gap
                    PosnResults.Width = 450 - PosnResults.X
                    DrawStringRightAlign(gb, azbasis, fntwest, myBrush, PosnResults)

                    rngMeth = rngMeth + rowheight
                    ' The box goes back to its original 260 to 450 span so the following rows
                    ' right-align across the full column width.
                    PosnResults = New RectangleF(260, 0, 190, 20)
                End If
            Else
                rngMeth = 121
                rowheight = 35
            End If

            'SCALE
            txtSize = (gb.MeasureString(lang.names(102), fnt)) 'smaller width as with space
            gb.DrawString(lang.names(102), fnt, myBrush, 260, rngMeth)   'row left, centred

            Dim checkifmorethanonerow As Boolean = True
            Dim tmpscale As String

            If result.saved >= enumsaved.readingtaken Then
                azbasis = result.method.returnscale.id
            Else
                ' Before a reading, the scale id comes from the selected method's scale index
                ' through scales.returnid.
                azbasis = scales.returnid(methods.selectedmethod.scale)
            End If
            ' For scale equations 109, 110 and 2 the id is decorated with the multiplier and/or
            ' "+r"; for example, id S with multi 2.0 on equation 109 outside range 3 becomes
            ' "(S+r)x2.00". A decorated id is never swapped for the scale's long name.
            Select Case mymethod.scaleequation
                Case pol.enumscaleequation.scaleequation109, pol.enumscaleequation.scaleequation110, pol.enumscaleequation.scaleequation2
                    If mymethod.multi <> 1.0 Then
                        If mymethod.range <> 3 And mymethod.scaleequation = pol.enumscaleequation.scaleequation109 Then
                            azbasis = "(" & azbasis & "+r)x" & mymethod.multi.ToString("0.00")
                        Else
                            azbasis += " x " & mymethod.multi.ToString("0.00")
                        End If
                        checkifmorethanonerow = False
                    Else
                        If mymethod.range <> 3 And mymethod.scaleequation = pol.enumscaleequation.scaleequation109 Then
                            azbasis += "+r"
                            checkifmorethanonerow = False
                        End If
                    End If
            End Select
            If checkifmorethanonerow Then
                ' The long scale name replaces the id only when caption width plus name width plus
                ' 8 is less than the column width, which is PosnResults.Left + Width - 260 = 190
                ' here; otherwise the shorter id is kept.
                If scales.findindex(azbasis) >= 0 Then
                    tmpscale = scales.items(scales.findindex(azbasis)).name
                    txtSize2 = gb.MeasureString(tmpscale, fntwest)

                    If txtSize.Width + txtSize2.Width + 8 < PosnResults.Left + PosnResults.Width - 260 Then azbasis = tmpscale
                End If
            End If
            PosnResults.Y = rngMeth
            ' Apostrophes in the scale text are drawn as degree signs.
            DrawStringRightAlign(gb, azbasis.Replace("'", "°"), fntwest, stdbrushblack, PosnResults)

            rngMeth = rngMeth + rowheight
            'TEMP COMP
            txtSize = gb.MeasureString(lang.names(90), fnt)
            gb.DrawString(lang.names(90), fnt, myBrush, 260, rngMeth)
            If result.saved >= enumsaved.readingtaken Then
                azbasis = result.method.tc
            Else
                azbasis = tcs.returnid(methods.selectedmethod.tc)
            End If
            ' The same id-or-name fit rule as the scale row, applied to the temperature
            ' compensation list.
            If tcs.findindex(azbasis) >= 0 Then
                tmpscale = tcs.items(tcs.findindex(azbasis)).name
                txtSize2 = gb.MeasureString(tmpscale, fntwest)
                If txtSize.Width + txtSize2.Width + 8 < PosnResults.Left + PosnResults.Width - 260 Then azbasis = tmpscale
            End If
            PosnResults.Y = rngMeth
            DrawStringRightAlign(gb, azbasis, fntwest, myBrush, PosnResults)

            If tx53drawing Then
                rngMeth += rowheight
                gb.DrawString(lang.names(275), fnt, myBrush, 260, rngMeth)
                PosnResults.Y = rngMeth
                DrawStringRightAlign(gb, methods.selectedmethod.returntubelentext(, True), fntwest, stdbrushblack, PosnResults)
            End If

        End If
        '*****************************************************************************End of right column

        fntwest.Dispose()
        ' From here the value box starts at X 30 but keeps width 190, so left-column values
        ' right-align to x 220.
        fntwest = New Font(stdwestfontface, 15, FontStyle.Bold)
        PosnResults.X = 30

        ' The audit rows (time, user, batch) replace temperature and OD only when showCFRData is
        ' set, the level is cfr and a reading has been taken.
        If showCFRData And users.protectionlevel = classusers.protectionlevels.cfr And result.saved >= enumsaved.readingtaken Then
            If fnt IsNot stdfont Then fnt.Dispose()
            fntwest.Dispose()
            fnt = New Font(stdnarrowfontface, 15, FontStyle.Bold)
            fntwest = New Font(stdwestnarrowfontface, 15, FontStyle.Bold)

            rngMeth = 116
            rowheight = 23

            ' For any language setting other than English, the value box is shifted right by 5
            ' pixels and widened by 13.
            If config.disp.language.ToLower <> "english" Then
                PosnResults.X += 5
                PosnResults.Width += 13
            End If
            gb.DrawString(lang.names(136), fnt, myBrush, 20, rngMeth)  'Time:
            PosnResults.Y = rngMeth
            DrawStringRightAlign(gb, result.vdate & " " & result.time, fntwest, stdbrushblack, PosnResults)
            rngMeth += rowheight
            gb.DrawString(lang.names(200) & ":", fnt, myBrush, 20, rngMeth)  'User:
            PosnResults.Y = rngMeth
            DrawStringRightAlign(gb, result.user, fntwest, myBrush, PosnResults)
            rngMeth += rowheight

            gb.DrawString(config.glp.sampleidcaption, fnt, myBrush, 20, rngMeth)  'Batch:

            PosnResults.Y = rngMeth
            txtSize = gb.MeasureString(config.glp.sampleidcaption, fnt) 'smaller with as with space
            ' The batch value is squeezed between the caption end plus 4 pixels and x 220, so a
            ' longer caption leaves less room for the batch.
            PosnResults.X = 20 + txtSize.Width + 4     'add in extra gap
            PosnResults.Width = 220 - PosnResults.X

            Dim s5 As String
            s5 = ""
            ' The batch is trimmed from the left to fit that width, and a full stop is appended
            ' when trimstring returns a positive count.
            If trimstring(s5, result.batch, PosnResults.Width, enumtrimside.left, fnt, gb) > 0 Then
                s5 &= "."
            End If
            DrawStringRightAlign(gb, s5, fntwest, myBrush, PosnResults)
        Else
            ' The temperature row shows the reading's first stored temperature to one decimal once
            ' a reading exists, and "-.-" before that.
            If config.disp.temp Then
                PosnResults.Y = 121      'row 1
                gb.DrawString(lang.names(91), stdfontbold, myBrush, 30, PosnResults.Y)
                If result.saved >= enumsaved.readingtaken Then
                    azbasis = result.temp(0).ToString("0.0")
                Else
                    azbasis = "-.-"
                End If
                DrawStringRightAlign(gb, azbasis, fntwest, myBrush, PosnResults)
            End If

            If config.disp.od Then

                PosnResults.Y = 121 + 35       'row 2
                gb.DrawString(lang.names(212) & ":", stdfontbold, stdbrushblack, 30, PosnResults.Y)
                If result.saved >= enumsaved.readingtaken Then
                    ' OD also shows "-.-" when the reading's stability status equals the first
                    ' entry of stabstatusvalue.
                    If result.stabstatus = stabstatusvalue(0) Then
                        azbasis = "-.-"
                    Else
                        azbasis = result.od.ToString("0.0")
                    End If
                Else
                    azbasis = "-.-"
                End If
                DrawStringRightAlign(gb, azbasis, fntwest, myBrush, PosnResults)
            End If
        End If


        'polarisation circles

        Dim DoEnableDisable As Boolean = True
        ' The bar shows while no reading has been taken, or at any stage under manual stability,
        ' and hides once a reading exists in other stability modes; at cfr level it is also hidden
        ' when there is no reading at all.
        If users.protectionlevel = classusers.protectionlevels.cfr Then
            If result.saved = enumsaved.noreading Then DoEnableDisable = False
        End If

        If methods.selectedmethod.stability.mode = enumstabilities.manual Then
            drawPolBufBar(Av, Me.BsVertProgressBar1)
        Else
            If result.saved < enumsaved.readingtaken Then
                drawPolBufBar(Av, Me.BsVertProgressBar1)
            Else
                DoEnableDisable = False
            End If
        End If
        BsVertProgressBar1.Visible = DoEnableDisable
        If fnt IsNot stdfont Then fnt.Dispose()
        fntwest.Dispose()
        myBrush.Dispose()

    End Sub

    ''' <summary>
    ''' Runs the checks in order (memory capacity, overdue calibration, operator, batch, special
    ''' scale data) and each runs only while status is still True; printorsavedresult is reached
    ''' only if all pass.
    ''' </summary>
    Private Overloads Sub saveorprintresult()

        Dim nohistmem As Boolean = False
        Dim samplescount As Integer

        Dim status As Boolean
        Dim frmQuestion As String

        If config.record.mode = enumrecordmode.auto Then
            frmQuestion = lang.dialogs(24)
        ElseIf config.record.mode = enumrecordmode.both Then
            frmQuestion = lang.dialogs(25)
        Else
            frmQuestion = lang.dialogs(23)
        End If

        status = True
        ' alphain.action is reset to enter before any prompt, so a quit chosen during batch entry
        ' can be detected at the final check.
        alphain.action = classalphain.alphainaction.enter

        If config.record.mode = enumrecordmode.auto Or config.record.mode = enumrecordmode.both Then
            ' In modes that save to memory, a True return from capacitywarnings (which also fills
            ' samplescount) stops the whole save or print.
            status = Not result.capacitywarnings(samplescount)
            If Not status Then nohistmem = True
        End If

        If status Then
            ' When calibration is overdue, the whole days since the last span are shown; only the
            ' button that returns 8 continues, and it is logged as an ignored warning; any other
            ' choice cancels.
            If config.calib.overdue(calib.current.lastspanday) Then
                Dim timegonec As TimeSpan
                timegonec = Now.Subtract(calib.current.lastspanday)
                frmQuestion = lang.dialogsnext(211, 2)
                Dim msg As New System.Text.StringBuilder
                msg.AppendFormat(frmQuestion, timegonec.Days.ToString("0"))
                If msgpopup.showdialog(lang.dialogs(9), msg.ToString, lang.keyrefsmuli(1, 0, 0, 21)) = 8 Then
                    syslog.add(classsyslog.types.general, "Calibration warning ignored. (" & timegonec.Days.ToString & " days since last span)")
                Else : status = False
                End If
            End If
        End If

        If status Then
            ' In statistics mode operator data is asked for only on the first reading of a set
            ' (statresults.count 0), and in every other mode each time; when keeploggedin is 0 the
            ' user is then logged out.
            If config.record.mode <> enumrecordmode.statistics _
                Or (config.record.mode = enumrecordmode.statistics And (statresults.count = 0)) Then

                status = getOperatorData(result.user, lang.dialogs(11))

                If users.keeploggedin = 0 Then
                    users.logoutuser()
                End If
            End If
        End If
        If status Then status = getBatchData(result.batch, lang.dialogs(11))

        If status Then
            status = getSpecialScaleData()
        End If

        If status Then
            ' With batch entry on, a quit recorded in alphain.action stops the output even though
            ' status is still True.
            If (config.glp.batch <> enumglpbatchmode.off And alphain.action <> classalphain.alphainaction.quit) Or (config.glp.batch = enumglpbatchmode.off) Then
                If status Then
                    printorsavedresult(status, nohistmem, gform)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sends the reading on according to record mode: immediate prints, auto saves to the database,
    ''' both does both, and statistics and multi open their own dialogs. status is ByRef, so a print
    ''' failure here reaches the caller; it also gates the database save, the readingsaved mark and
    ''' LIMS output.
    ''' </summary>
    Private Overloads Sub printorsavedresult(ByRef status As Boolean, ByRef cannotsavememoryfull As Boolean, ByRef g As Graphics)
        'send reading to printer/clipboard/other
        Dim frmQuestion As String
        If config.record.mode = enumrecordmode.auto Then
            frmQuestion = lang.dialogs(24)
        ElseIf config.record.mode = enumrecordmode.both Then
            frmQuestion = lang.dialogs(25)
        Else
            frmQuestion = lang.dialogs(23)
        End If
        Dim noofresults As Long
        If config.record.mode = enumrecordmode.auto Or config.record.mode = enumrecordmode.both Then
            noofresults = result.noofsavedresults(False)
            ' In saving modes the popup shows the number the new result will take; for example, 41
            ' saved results gives "(42)".
            frmQuestion &= " (" & (noofresults + 1).ToString & ")"
        End If
        If Not config.record.mode = enumrecordmode.statistics _
           And Not config.record.mode = enumrecordmode.multi Then
            DrawPopupMessage(g, frmQuestion, stdfont)
        End If
        Dim saveresult As Boolean = False

        If config.record.mode = enumrecordmode.immediate Or config.record.mode = enumrecordmode.both Then

            ' Printer setting 3 writes a PDF named from the result's date and batch and logs its
            ' MD5 instead of printing; status is not changed in that branch.
            If config.record.printer = 3 Then
                Dim myMd5Array(15) As System.Byte
                Dim bo As Boolean

                bo = pdfoutput.createsingle(result, , pdfoutput.createfilename(result.datenum, result.batch))

                If bo Then
                    If Md5HashCalcAndWriteFile(pdfoutput.path & pdfoutput.filename, myMd5Array) Then
                        syslog.add(classsyslog.types.moduluppdatering, "Result PDF created (File " & pdfoutput.filename & ", MD5 " & Md5HashFormat(myMd5Array) & ")")
                    End If
                End If

            Else
                status = printresult()
            End If

            ' A failed print sends the reading back to noreading.
            If Not status Then result.saved = enumsaved.noreading
            saveresult = True
        End If

        If status Then
            ' In both mode the database save is skipped when memory was reported full, while the
            ' print above still happens.
            If config.record.mode = enumrecordmode.auto Or (config.record.mode = enumrecordmode.both And Not cannotsavememoryfull) Then
                result.savetodatabase()
                saveresult = True
            End If
        End If

        ' The lowest bit of statsmode turns on recording of the average phase for each reading
        ' that was printed or saved.
        If config.service.statsmode And 1 Then
            If saveresult Then statsreadings.recordreading((polsensor.pol.phaseavg))
        End If

        If config.record.mode = enumrecordmode.statistics Then
            frmPrintStatistics.ShowDialog()

        End If

        ' readingsaved is set before the multi dialog and LIMS output, and it is this value that
        ' clears key B in UpdateSoftkeys.
        If status Then result.saved = enumsaved.readingsaved

        If config.record.mode = enumrecordmode.multi Then
            frmMulti.ShowDialog()
        End If


        If status Then
            If config.record.mode <> enumrecordmode.multi Then
                If config.record.mode <> enumrecordmode.statistics Then
                    If config.record.limsformat > 0 Then outputlimsresult()
                End If
            End If
        End If

        If menus.quittomeasurementdisplay <> classmenu.enumquittomeasdisplay.no Then users.logoutuser()

        ' The redraw and softkey update come last so both reflect the final result.saved.
        drawMeasDisp(g, False)
        UpdateSoftkeys()

    End Sub

    ''' <summary>
    ''' Opens the printer, sends the 24-column header and data in immediate or both mode, then a
    ''' form feed, and closes; it returns False only when the connection cannot be opened.
    ''' </summary>
    Private Function printresult() As Boolean

        Dim az As String = formatreading(result.reading, result.numformat)
        Dim aa As New Stopwatch
        Dim sbsentab As New System.Text.StringBuilder
        Dim status As Boolean
        status = True

        If openprinterconnection() Then

            If status Then
                If (config.record.mode = enumrecordmode.immediate Or config.record.mode = enumrecordmode.both) Then
                    print24columnheader(False, result, config.record.printer)
                    print24columndata(result, config.record.printer)

                    sendstringtoprinter("\r\n\r\n", 255)

                End If
            End If
            sendformfeedtoprinter(config.record.printer)

            closeprinterconnection(config.record.printer)

        Else
            status = False
        End If
        Return status
    End Function

    ''' <summary>
    ''' Builds the result as CSV (plus a newline) or XML, as limsformat selects, and sends it to the
    ''' USB serial port, a UDP port, a USB disk or the internal memory path. UDP and file errors set
    ''' the returned status to False, and filename receives the full path of a written file.
    ''' </summary>
    Function outputlimsresult(Optional ByRef filename As String = "") As Boolean

        Dim s As String
        Dim b() As Byte
        Dim status As Boolean = True

        s = ""

        If config.record.limsformat = enumfileformat.csv Then
            s = result.outputcsv(False, config.record.limsoutputfields)
            s &= vbNewLine
        ElseIf config.record.limsformat = enumfileformat.xml Then
            s = result.outputxml()
        End If

        If config.record.limsdest = enumexportdest.usbserial Then
            If opencsvconnection() Then
                ' On a write failure a message is shown and the serial handle is closed and
                ' zeroed, so this check skips the write while the handle stays 0.
                If ftdi_com_handle <> 0 Then
                    If Not serialinterface_write("USBSERIAL", s) Then
                        msgpopup.showdialog(lang.names(325), lang.dialogsnext(558, 1), lang.keyrefsmuli(1, 0, 0, 0))
                        D2XX_mod.FT_Close(ftdi_com_handle)
                        ftdi_com_handle = 0
                    End If
                End If
            End If
        ElseIf config.record.limsdest = enumexportdest.tcpip Then
            Dim udpClient As New System.Net.Sockets.UdpClient()
            ' Sent by UDP to port 11000. There is no delivery confirmation, so status stays True
            ' unless the connect or send fails.
            ' ASCII encoding turns non-ASCII characters into "?".
            Try
                udpClient.Connect(config.record.limsipaddress, 11000)
                ' Sends a message to the host to which you have connected.
                b = System.Text.Encoding.ASCII.GetBytes(s) 'convert string data to bytes
                udpClient.Send(b, b.Length)
            Catch ex As Exception
                status = False
            Finally
                udpClient.Close()
            End Try
        ElseIf (config.record.limsdest >= enumexportdest.usbdisk) And status Then
            Dim comport As String
            comport = ""

            If config.record.limsdest = enumexportdest.usbdisk Then
                ' Repeats until a USB disk is found, prompting each time; the button that returns
                ' 1 abandons the export.
                Do Until usbdisk.singleusbdiskname(comport) Or (status = False)
                    If msgpopup.showdialog(lang.names(350), lang.dialogsnext(514, 1), lang.keyrefsmuli(1, 0, 0, 24)) = 1 Then
                        status = False
                    End If
                Loop

                If status Then        'if can see USBdisk
                    comport &= "\"

                    Try
                        ' On a USB disk, files go under a folder named after the instrument serial
                        ' number.
                        If Not System.IO.Directory.Exists(comport & instrument.serialno) Then
                            System.IO.Directory.CreateDirectory(comport & instrument.serialno)
                        End If

                        comport = comport & instrument.serialno & "\"
                    Catch ex As Exception
                        status = False
                    End Try

                End If
            Else
                ' Any other destination at or above usbdisk writes to the fixed internal memory
                ' path.
                comport = "\SDMemory\ADP400\User\"
            End If


            If status Then
                If comport <> "" Then
                    Dim fileextension As String
                    fileextension = "csv"
                    If config.record.limsformat = enumfileformat.xml Then fileextension = "xml"

                    Try
                        If Not System.IO.Directory.Exists(comport & "LIMS Data") Then
                            System.IO.Directory.CreateDirectory(comport & "LIMS Data")
                        End If

                        ' The file name comes from the result timestamp in yyyyMMddHHmmss form, so
                        ' a reading at 14:05:09 ends in "140509.csv"; the StreamWriter appends, so
                        ' two exports with the same timestamp share one file.
                        comport = comport & "LIMS Data\" & result.datenum.ToString("yyyyMMddHHmmss") & "." & fileextension

                        filename = comport

                        Dim sw As New System.IO.StreamWriter(comport, True)
                        sw.Write(s)
                        sw.Close()
                        CType(sw, IDisposable).Dispose()
                    Catch ex As Exception
                        status = False
                    End Try
                    If status Then
                        Dim myMd5Array(15) As System.Byte

                        ' The MD5 of the written file is logged with its name, alongside the PDF
                        ' logging in printorsavedresult.
                        If Md5HashCalcAndWriteFile(comport, myMd5Array) Then
                            syslog.add(classsyslog.types.moduluppdatering, "Result CSV file created (File " & System.IO.Path.GetFileName(comport) & ", MD5 " & Md5HashFormat(myMd5Array) & ")")
                        End If
                    End If
                End If
            End If
        End If
        Return status
    End Function
#End Region

    '********************************************
    Private Sub TimeHalfSecond_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerHalfSecond.Tick
        ' sw1 times the work of this tick so the next interval can be shortened by it.
        Dim sw1 As New Stopwatch

        Dim exportsyslog, exportsavedresults, exportmaintresults As Boolean

        exportsyslog = False : exportsavedresults = False : exportmaintresults = False

        ' The timer stays off for the whole handler so a slow tick cannot re-enter, and it is
        ' switched back on at the end only while the form is home.
        TimerHalfSecond.Enabled = False

        sw1.Start()
        Me.picboxHeaderInfo.Image = headerbitmap
        ' Each channel (TCP, USB, USB serial) that has pending data is handled by serialinterface
        ' before the display is updated.
        If TCPDataAvailable() Then serialinterface("TCP")
        If USBCommsDataAvailable() = True Then serialinterface("USB")

        If ftdi.commsDataAvailable(CInt(ftdi_com_handle)) Then serialinterface("USBSERIAL")

        If config.datetime.timeserver <> "" Then
            ' The Static value persists across ticks and holds the previous tick's time of day; a
            ' negative difference means midnight has passed, which triggers one automatic network
            ' clock sync.
            Static dtLastSyncTime As TimeSpan = Now.TimeOfDay

            If Now.TimeOfDay.Subtract(dtLastSyncTime).Ticks < 0 Then ' time jump over midnight 
                config.datetime.syncroniseclocktonetwork(classconfig.classdatetime.enumsyncclockmode.auto)
            End If

            dtLastSyncTime = Now.TimeOfDay
        End If

        If RFID_Status() Then       ' new RFID data - process it
            Dim rfidarray(15) As Byte
            Dim tagid As String
            Dim userno As Integer

            userno = 0
            RFID_Read(17, rfidarray)
            ' RFID data is read on every new tag, but acted on only when keeploggedin is above 0.
            If users.keeploggedin > 0 Then     'if auto logout > 0 still allow to enable autologout from QWERTY keys
                ' The tag id is built from 10 bytes, starting after the first byte of the buffer.
                tagid = convertarrayofbytestostring(rfidarray, 1, 10) 'skip first byte
                users.findtagid(tagid, userno)
                ' findtagid gives 0 when there is no match and a one-based user number otherwise;
                ' presenting the tag of the user already logged in logs them out, and any other
                ' known tag logs that user in.
                If userno > 0 Then
                    userno -= 1
                    If userno = users.loggedin Then     'toggle if not required
                        users.drawlogged(gform, classusers.drawlogged_result.loggedout)
                        users.logoutuser()
                    Else                'user already logged in so replace
                        users.loginuser(userno)
                        users.drawlogged(gform, classusers.drawlogged_result.loggedin)
                    End If
                Else
                    users.drawlogged(gform, classusers.drawlogged_result.unknown)
                End If
                screenchanged(picboxHeaderInfo, headerbitmap, labTitle)
                ' ondisplay is reset to 0 before the redraw, as formReturning also does.
                ondisplay = 0
                drawMeasDisp(gform)

            End If
        End If

        UpdateSoftkeys()

        ' A blocked polarisation buffer makes autodeselectspanmethod run on every tick until the
        ' state changes.
        If polsensor.pol.polbufstatus = classPol.polbufstatuses.blocked Then
            autodeselectspanmethod()
        End If

        drawMeasDisp(gform)

        If users.protectionlevel = classusers.protectionlevels.cfr Then
            ' At cfr level a measurement is printed or saved automatically as soon as it is taken,
            ' unless a zero is requested; printorsavedresult then moves result.saved off
            ' readingtaken, so this fires once per reading.
            If (result.saved = enumsaved.readingtaken And Not polsensor.pol.zerorequested) And result.readtype = resultreadtypes.measurement Then
                Dim b As Boolean
                b = True
                printorsavedresult(b, False, gform)
            End If
        End If

        If instrument.cfrenabled Then
            If users.loggedin > 0 Then
                ' Auto logout needs the last key press, the last presser movement and the login
                ' time all to be more than keeploggedin seconds old.
                If Now > (lastkeypressdate.AddSeconds(users.keeploggedin)) And Now > lastpressermove.AddSeconds(users.keeploggedin) And Now > users.timeloggedin.AddSeconds(users.keeploggedin) Then
                    users.drawlogged(gform, classusers.drawlogged_result.loggedout)
                    users.logoutuser()
                    ondisplay = 0
                    drawMeasDisp(gform)
                End If
            End If
        End If

        Dim stoperror As Boolean = False

        ' The data collector runs only while the selected method uses scale equation 104 and the
        ' purity scale has a nonzero ymax; in every other case a running collector is told to
        ' finish.
        If methods.selectedmethod.scaleequation = pol.enumscaleequation.scaleequation104 Then
            If scales.items(scales.findindex("purity", True)).consts(pol.enumconst.ymax) <> 0.0F Then
                If rfmcollectdata.running = False Then rfmcollectdata.start()
            Else
                stoperror = True
            End If
        Else
            stoperror = True
        End If
        If stoperror Then
            If rfmcollectdata.running Then rfmcollectdata.finish = True
        End If

        Dim check_firstprint As Boolean = False

        ' At cfr level scheduled exports wait until no reading is stabilising; at other levels
        ' they are checked on every tick.
        If users.protectionlevel = classusers.protectionlevels.cfr Then
            If result.saved <> enumsaved.stabilising Then check_firstprint = True
        Else
            check_firstprint = True
        End If
        If check_firstprint Then
            'check if we need schedule export results
            If config.syslogopts.scheduledexportrequired Then
                exportsyslog = True
            End If
            If config.savedresultsopts.scheduledexportrequired Then
                exportsavedresults = True
            End If
            If config.maint.scheduledexportrequired Then
                exportmaintresults = True
            End If

        End If

        ' Any pending export first cancels the current reading; formLeaving then pauses
        ' measurement and the timers so keys are not handled here during the export, and
        ' formReturning restarts them.
        If (exportsyslog = True) Or (exportsavedresults = True) Or (exportmaintresults = True) Then
            'Cancel Current Reading if required -----------------------
            CancelReadingOrZero()
            '--------------------------------------------------------
            formLeaving()           'added so keypress e.g. return to code does not come in here
            scheduledexport(exportsyslog, exportsavedresults, exportmaintresults)
            formReturning()         'form re-draw all has to put back to ondisplay=0
        End If

        sw1.Stop()
        ' The target period is 333 ms: a tick that takes 120 ms sets the interval to 213, and one
        ' that takes 333 ms or more uses the full 333. When the form is away the timer stays off
        ' until formReturning turns it on.
        If formHome Then
            If sw1.ElapsedMilliseconds < 333 Then
                TimerHalfSecond.Interval = (333 - sw1.ElapsedMilliseconds)
            Else
                TimerHalfSecond.Interval = 333
            End If
            TimerHalfSecond.Enabled = True
        End If

    End Sub
    '***********************************************************************************
    Public Sub formLeaving()
        ' Marks the form as away and pauses the sensor, the data collector and both timers;
        ' formReturning reverses each of these.
        formAway = True
        formHome = Not formAway
        headershowusericon = False
        polsensor.pol.pause = True
        rfmcollectdata.pause = True
        TimerHalfSecond.Enabled = False
        timerKeydown.Enabled = False
    End Sub
    '*********************************************************************************
    Public Sub formReturning(Optional ByVal clearreading As Boolean = True)
        formAway = False
        formHome = Not formAway
        headershowusericon = True
        ' Measurement is restarted, and the call blocks in 10 ms sleeps until the sensor reports
        ' an update, so the next draw uses fresh data; at cfr level with autozero set it is not
        ' restarted here.
        If users.protectionlevel < classusers.protectionlevels.cfr Or polsensor.autozero = 0 Then
            polsensor.pol.updated = False
            polsensor.pol.pause = False 'restart measurement
            Do While polsensor.pol.updated = False 'wait for an update
                Threading.Thread.Sleep(10)
            Loop
        End If
        rfmcollectdata.pause = False 'restart measurement
        lastkeypressdate = Now()
        ondisplay = 0 'the current 'screen' being display on this form
        globalheadercolour = COLOUR_HEADER_SUCCESS
        ' A pending quit-to-measurement-display request logs the user out and is then cleared.
        If menus.quittomeasurementdisplay <> classmenu.enumquittomeasdisplay.no Then users.logoutuser()
        menus.quittomeasurementdisplay = classmenu.enumquittomeasdisplay.no
        ' Any RFID data queued while the form was away is purged, so a tag read during a dialog
        ' does not log a user in or out on return.
        rfidpurge()
        TimerHalfSecond.Enabled = True

        screenchanged(picboxHeaderInfo, headerbitmap, labTitle, True, False)

        ' At cfr level, returning clears any reading that is not spanned, unless the caller passes
        ' clearreading False.
        If clearreading And users.protectionlevel = classusers.protectionlevels.cfr Then
            If Not result.saved = enumsaved.readingspanned Then result.saved = enumsaved.noreading
        End If
        ' swSinceReturned counts from zero each time the form returns.
        swSinceReturned.Reset()
        swSinceReturned.Start()
        Me.Focus()   'Mono without a window manager gives the keys back to no form when a dialog or menu closes
    End Sub


End Class
