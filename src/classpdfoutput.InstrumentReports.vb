' Each function builds one PDF report: it makes a year/month folder path under a fixed root,
' stores it and the caller's filename in the shared path and filename fields, and calls
' createnewpdf. Only when that call returns True does it draw the header, the body rows and the
' footer, then call outputfinished. The function returns the result of createnewpdf. All drawing
' shares the currY cursor, which advances by pageLineSpacing after each row. Labels go at
' pageLeftMargin and values at the tab positions, so two DrawText calls made before an advance
' share one row.
Imports System.Math
Partial Module colourandconnect

    Partial Public Class classpdfoutput

        ''' <summary>
        ''' Calibration report with a last-zero section and a last-span section, each showing a date
        ''' and details, then two dotted placeholder rows. Returns False and draws nothing if
        ''' createnewpdf fails.
        ''' </summary>
        Function outputcalibreport(ByVal _filename As String) As Boolean
            Dim localnow As Date = Now
            Dim result As Boolean
            Dim tempstring As String
            Dim line() As String
            Dim str As String
            Dim str2 As String

            ' The year is padded to four digits and the month to two, so month 3 gives folder "03"
            ' and each month's reports share one folder.
            path = "\SDMemory\ADP400\User\" & "\PDFs\" & localnow.Year.ToString("0000") & "\" & localnow.Month.ToString("00") & "\"
            filename = _filename

            ' The path and filename fields set just above are the ones passed in, so they must be
            ' assigned before this call.
            result = createnewpdf(path, filename, 0)

            If result = True Then

                ' The body starts at whatever currY holds once the header has been drawn.
                outputheader(New optics.classresult(), False)
                pdfPage.Canvas.DrawText(lang.dialogs(96), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                ' The rule sits 1.5 mm below the heading's y position, with toMM scaling
                ' millimetres to page units. It runs from the left margin to the same distance in
                ' from the right edge.
                pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * toMM), pageWidth - pageLeftMargin, currY + (1.5 * toMM))
                currY += pageLineSpacing
                ' A second advance leaves one blank row after the heading.
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.dialogs(97), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                currY += pageLineSpacing
                pdfPage.Canvas.DrawText(lang.names(136), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(config.datetime.datestrformat(calib.current.lastzerodate), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.names(246) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                ' The zero details are wrapped to pieces no wider than 650 units in stdfont. The
                ' first piece shares the row with the label, and every piece advances currY.
                line = SplitStringMaxWidth(calib.current.lastzerodetails, 650, stdfont)
                For Each str In line
                    pdfPage.Canvas.DrawText(str, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                    currY += pageLineSpacing
                Next

                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.dialogs(98), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                currY += pageLineSpacing
                pdfPage.Canvas.DrawText(lang.names(136), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(config.datetime.datestrformat(calib.current.lastspandate), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.names(246) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                tempstring = calib.current.lastspandetails
                ' When the span details measure under 650, they go on one row and currY is not
                ' advanced inside this branch. Otherwise the text before the first "(" takes the
                ' label row, and the rest, starting at "(", is wrapped onto the following rows.
                ' For "A (B C)", "A " is drawn first and "(B C)" is drawn after it.
                If MeasureStringApprox(tempstring, stdfont) < 650 Then
                    pdfPage.Canvas.DrawText(calib.current.lastspandetails, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                Else
                    tempstring = calib.current.lastspandetails.Substring(0, calib.current.lastspandetails.IndexOf("("))
                    pdfPage.Canvas.DrawText(tempstring, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                    currY += pageLineSpacing
                    tempstring = calib.current.lastspandetails.Substring(calib.current.lastspandetails.IndexOf("("))
                    line = SplitStringMaxWidth(tempstring, 650, stdfont)
                    For Each str2 In line
                        pdfPage.Canvas.DrawText(str2, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                        currY += pageLineSpacing
                    Next
                End If
                ' In the short branch these three advances move past the details row and leave two
                ' blank rows. In the long branch the loop has already moved past its rows, so
                ' three blank rows remain.
                currY += pageLineSpacing
                currY += pageLineSpacing
                currY += pageLineSpacing

                ' Two label rows, each with a dotted line at tab A, separated by one blank row.
                pdfPage.Canvas.DrawText(lang.dialogs(99), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText("..................................", fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.names(136), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText("..................................", fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                ' The footer is drawn before outputfinished, which comes last for every report in
                ' this file.
                outputfooter(0)
                outputfinished()

            End If

            Return result
        End Function

        ''' <summary>
        ''' Instrument information report with optional notes, a software section, a hardware
        ''' section and a network section. The DHCP and IP strings are printed exactly as the caller
        ''' passes them.
        ''' </summary>
        Function outputinstrumentinforeport(ByVal _filename As String, ByVal softwareinfo As classinstrument.classInformation, ByVal dhcpenabled As String, ByVal ipaddress As String) As Boolean
            Dim localnow As Date = Now
            Dim result As Boolean
            Dim line() As String
            Dim i As Integer
            Dim str As String

            path = "\SDMemory\ADP400\User\PDFs\" & localnow.Year.ToString("0000") & "\" & localnow.Month.ToString("00") & "\"
            filename = _filename

            result = createnewpdf(path, filename, 0)

            If result = True Then

                outputheader(New optics.classresult(), False)

                ' The literal "none" means there are no notes. Otherwise modlist is split on tab
                ' characters and each field gets its own row at tab A, with the label on the first
                ' row only; "a<tab>b" gives two rows. One blank row follows whether or not notes
                ' were drawn.
                If instrument.modlist <> "none" Then
                    line = instrument.modlist.Split(vbTab)
                    pdfPage.Canvas.DrawText("Additional Notes:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                    For i = 0 To CInt(line.Count) - 1
                        pdfPage.Canvas.DrawText(line(i), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                        currY += pageLineSpacing
                    Next
                End If
                currY += pageLineSpacing

                ' The software section is drawn starting from the current currY. The Hardware
                ' heading is placed at whatever currY holds afterwards.
                softwareDetails(currY, softwareinfo)

                pdfPage.Canvas.DrawText("Hardware", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                currY += pageLineSpacing

                ' The suffix depends on the SOM type. Any other type leaves it empty, so only the
                ' processor PCB code is shown.
                str = ""
                If ReturnSOMType() = SOMTypes.tx53 Then
                    str = " - TX53"
                ElseIf ReturnSOMType() = SOMTypes.txul Then
                    str = " - TXU6LL"
                End If

                pdfPage.Canvas.DrawText("Main:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(instrument.ReturnProcessorPCBCode & str, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText("TEC:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                ' This value is a fixed literal and is not read from the instrument.
                pdfPage.Canvas.DrawText("61-A55", fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing
                ' The double advance leaves a blank row before the Network section.
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText("Network", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                currY += pageLineSpacing
                pdfPage.Canvas.DrawText("DHCP:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(dhcpenabled, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText("IP Address:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(ipaddress, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                outputfooter(0)
                outputfinished()

            End If

            Return result
        End Function

        ''' <summary>
        ''' Maintenance report showing the last service event and the last backup, each with the
        ''' date at tab A and the time at tab C.
        ''' </summary>
        Function outputinstrumentmaintenancereport(ByVal _filename As String) As Boolean
            Dim localnow As Date = Now
            Dim result As Boolean

            path = "\SDMemory\ADP400\User\PDFs\" & localnow.Year.ToString("0000") & "\" & localnow.Month.ToString("00") & "\"
            filename = _filename

            result = createnewpdf(path, filename, 0)

            If result = True Then

                outputheader(New optics.classresult(), False)

                pdfPage.Canvas.DrawText(lang.names(289), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                ' This uses the same underline geometry as the calibration report heading.
                pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * toMM), pageWidth - pageLeftMargin, currY + (1.5 * toMM))
                currY += pageLineSpacing
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.dialogs(428), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                currY += pageLineSpacing
                pdfPage.Canvas.DrawText(lang.names(136), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                ' The date follows the configured date format, while the time is always 24-hour
                ' "HH:mm:ss" regardless of configuration.
                pdfPage.Canvas.DrawText(maintenance.serviceinspection.lastservice.timedate.ToString(config.datetime.currentdateformat()), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                pdfPage.Canvas.DrawText(lang.names(89), fntNormal, Nothing, brushBlack, pageTabBPos, currY)
                pdfPage.Canvas.DrawText(maintenance.serviceinspection.lastservice.timedate.ToString("HH:mm:ss"), fntNormal, Nothing, brushBlack, pageTabCPos, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.names(292) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(maintenance.serviceinspection.lastservice.reportno, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.names(293) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(maintenance.serviceinspection.lastservice.engineer, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.names(294) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(maintenance.serviceinspection.lastservice.engineercompany, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.names(296) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                ' Official and authorised each map to their own name string. Any other
                ' authorisation value falls through to the third string.
                If maintenance.serviceinspection.lastservice.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.official Then
                    pdfPage.Canvas.DrawText(lang.names(308), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                ElseIf maintenance.serviceinspection.lastservice.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.authorised Then
                    pdfPage.Canvas.DrawText(lang.names(307), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                Else
                    pdfPage.Canvas.DrawText(lang.names(306), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                End If
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.names(295) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(maintenance.serviceinspection.recommendedfrequencystring(99, False), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                currY += pageLineSpacing

                ' The due text is drawn in bold at the left margin with no label, and a blank row
                ' follows it.
                pdfPage.Canvas.DrawText(maintenance.serviceinspection.daysuntilnextdue(False), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                currY += pageLineSpacing
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.names(425) & ":", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                currY += pageLineSpacing
                pdfPage.Canvas.DrawText(lang.names(136), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                ' The backup timestamp uses the same date-then-time layout as the service row
                ' above.
                pdfPage.Canvas.DrawText(config.maint.backuplast.ToString(config.datetime.currentdateformat()), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                pdfPage.Canvas.DrawText(lang.names(89), fntNormal, Nothing, brushBlack, pageTabBPos, currY)
                pdfPage.Canvas.DrawText(config.maint.backuplast.ToString("HH:mm:ss"), fntNormal, Nothing, brushBlack, pageTabCPos, currY)
                currY += pageLineSpacing


                ' No blank row is added before the footer, so it follows directly after the backup
                ' row.
                outputfooter(0)
                outputfinished()

            End If

            Return result
        End Function

    End Class

End Module
