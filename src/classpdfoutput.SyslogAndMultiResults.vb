' Writes two kinds of PDF report on shared page state: a landscape table of system-log entries,
' and a list of repeated optical results followed by their statistics. Both start with
' createnewpdf, then move a running vertical position (currY) down the current page, add pages
' when it passes a limit, and end with outputfinished. The log export walks matching database rows
' one key at a time, drawing each row before marking it exported or deleting it. The results list
' draws its rows through outputsinglemultiresult, which switches the shared tab positions between
' four- and six-column layouts.
Imports O2S.Components.PDF4NET
Imports O2S.Components.PDF4NET.Graphics
Imports O2S.Components.PDF4NET.Graphics.Fonts

Partial Module colourandconnect
    Partial Class classpdfoutput

        ''' <summary>
        ''' Returns True when there is nothing to export. Otherwise it returns the outcome of
        ''' outputfinished, or False if a row failed to draw. path and filename are stored in the
        ''' shared fields so the footer and outputfinished can use them.
        ''' </summary>
        Public Function outputsyslog(_filename As String, _path As String, ByRef picprogress As PictureBox, ByRef picboxIcon As PictureBox, autoclear As Boolean, filteroptions As classconfig.classlogoptions.classfilteroptions) As Boolean
            path = _path
            filename = _filename
            ' Taken once so every page footer shows the same generation time.
            Dim now As DateTime = Date.Now
            ' Counts rows matching the filter, and this bounds the loop below; the rows themselves
            ' are fetched later with the same filter text.
            Dim count As Long = syslog.count(filteroptions, False)
            Dim result As Boolean = True
            If count > 0 Then
                result = createnewpdf(path, filename, 1)
                ' Column left edges in millimetres for the six table columns (row number, date,
                ' time, type, user, text), converted to page units by rescaleArrayFromMM.
                Dim x(5) As Integer
                x(0) = 20
                x(1) = 35
                x(2) = 50
                x(3) = 65
                x(4) = 80
                x(5) = 110
                rescaleArrayFromMM(x)
                If result Then
                    currY = pageTopMargin
                    Dim fntBigHdrFont = createpdffont(fntNormalType, fntNormalFace, 13, False, False)
                    Dim fntStdFont = createpdffont(fntNormalType, fntNormalFace, 8, False, False)
                    Dim fntStdBoldFont = createpdffont(fntNormalType, fntNormalFace, 8, True, False)
                    Dim fntFilenameFont = createpdffont(fntNormalType, fntNormalFace, 6.5, False, True)
                    Dim fntValueFont = createpdffont(fntNormalType, fntNormalFace, 8, False, True)
                    Dim brushHighlightGreen As New PDFBrush(New PDFRgbColor(204, 255, 204))
                    Dim brushHighligtGrey As New PDFBrush(New PDFRgbColor(128, 128, 128))
                    ' Set to 1 when a row carries change info, which needs one extra line, so the
                    ' page-fit checks reserve room for it.
                    Dim flagOverflow As Byte = 0

                    '===
                    'do the page 1 top bit
                    '===
                    pdfPage.Canvas.DrawText(instrument.model & " " & lang.names(196), fntBigHdrFont, Nothing, brushBlack, pdfPage.Width / 2, currY, 0, PDFTextAlign.BottomCenter)
                    pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + 1.5 * toMM, pdfPage.Width - pageLeftMargin, currY + 1.5 * toMM)
                    currY += pageLineSpacing
                    currY += pageLineSpacing

                    Dim backTop As Double = currY
                    ' Each label/value row below is ruled 2.25 mm under its centre, and the rows
                    ' are 4.5 mm apart, so the rules fall halfway between rows.
                    Dim backBot = currY - (2.25 * toMM)
                    pdfPage.Canvas.DrawLine(penBlack, x(0), backBot, x(5), backBot)
                    pdfPage.Canvas.DrawText(lang.names(388), fntStdBoldFont, Nothing, brushBlack, x(0), currY, 0, PDFTextAlign.MiddleLeft)
                    pdfPage.Canvas.DrawText(instrument.model, fntStdFont, Nothing, brushBlack, x(2), currY, 0, PDFTextAlign.MiddleLeft)
                    pdfPage.Canvas.DrawLine(penBlack, x(0), currY + (2.25 * toMM), x(5), currY + (2.25 * toMM))
                    currY += 4.5 * toMM

                    pdfPage.Canvas.DrawText(trimendofstring(lang.dialogs(352), 1), fntStdBoldFont, Nothing, brushBlack, x(0), currY, 0, PDFTextAlign.MiddleLeft)
                    pdfPage.Canvas.DrawText(instrument.serialno, fntStdFont, Nothing, brushBlack, x(2), currY, 0, PDFTextAlign.MiddleLeft)
                    pdfPage.Canvas.DrawLine(penBlack, x(0), currY + (2.25 * toMM), x(5), currY + (2.25 * toMM))
                    currY += 4.5 * toMM

                    pdfPage.Canvas.DrawText(lang.names(389), fntStdBoldFont, Nothing, brushBlack, x(0), currY, 0, PDFTextAlign.MiddleLeft)
                    pdfPage.Canvas.DrawText(config.glp.instrlocation, fntStdFont, Nothing, brushBlack, x(2), currY, 0, PDFTextAlign.MiddleLeft)
                    pdfPage.Canvas.DrawLine(penBlack, x(0), currY + (2.1 * toMM), x(5), currY + (2.1 * toMM))
                    Dim backRight As Double = currY
                    currY += 4.2 * toMM

                    currY += 4.2 * toMM
                    'hdr line

                    '===
                    'do the results table
                    '===
                    backBot = currY - (2.25 * toMM)
                    Dim lastI As String = ""
                    Dim scrollText As String = ""
                    Dim i As Long = 0
                    Dim cancelClicked = False
                    ' fetchdirection is a key cursor, not a count; the loop seeks the next
                    ' matching key from it instead of using an offset.
                    Dim fieldstart = 31
                    Dim fieldend = 39
                    Dim fetchdirection As Long
                    If Not cancelClicked Then
                        DB_Open(True, "\SDMemory\ADP400\Databases\syslog.sdf", "YOUR_DB_PASSWORD")
                        ' Starting values let the first query match every key: -1 lies below any
                        ' key for ascending order, Int64.MaxValue lies above any key for
                        ' descending order.
                        If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                            fetchdirection = -1
                        Else
                            fetchdirection = Int64.MaxValue
                        End If
                    End If

                    currY = currY + (4.5 * toMM)
                    picprogress.Visible = True
                    Dim newpageflag As Boolean = True
                    Dim pcount As Integer = 1
                    ' Ends after count rows or once a drawing error has set cancelClicked.
                    Do Until i >= count Or cancelClicked
                        drawprogress(picprogress, picboxIcon, lang.names(120), lang.names(303) & lang.names(196), (i + 1).ToString & lang.names(88) & count.ToString)
                        ' Finds the nearest matching key at or beyond the cursor, so gaps in the
                        ' keys and rows removed by autoclear are skipped. Example: with the cursor
                        ' at 5 and matching keys 7 and 9, min(i) gives 7, the cursor becomes 8
                        ' after the row, and the next query gives 9.
                        If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                            scrollText = "(" & syslog.wheretext(filteroptions) & ") and i >= " & fetchdirection.ToString
                            Get_Text_Generic("min(i)", "syslog", scrollText, lastI)
                        Else
                            scrollText = "(" & syslog.wheretext(filteroptions) & ") and i <= " & fetchdirection.ToString
                            Get_Text_Generic("max(i)", "syslog", scrollText, lastI)
                        End If
                        fetchdirection = Convert.ToInt64(lastI)

                        ' Reads the chosen row's columns as one tab-separated string: temp(0)
                        ' datetime, temp(2) type code, temp(3) user, temp(4) text and temp(5)
                        ' comment, whose presence is checked further down.
                        Get_Text_Generic("datetime,exported,type,username,text,comment", "syslog", "i=" & fetchdirection.ToString, lastI)
                        Dim temp() As String = lastI.Split(Chr(9))
                        Dim time As DateTime = CDate(temp(0))
                        ' Cells drawn for the row: formatted date, time, type text, user and
                        ' message text.
                        Dim ta() As String = {time.ToString(config.datetime.currentdateformat), time.ToString("HH:mm:ss"), syslog.typetext(CInt(temp(2)), True), temp(3), temp(4)}
                        If temp(5) <> "" Then flagOverflow = 1 Else flagOverflow = 0

                        'split the text text bit to fit the pages - assumes a page fits the first part of the text without havinng to be broken
                        Dim brokentext = SplitStringMaxWidth(ta(4), 1200, stdfont)
                        If brokentext.Count > 1 Then
                            ' A wrapped row that would cross the 200 mm content limit forces currY
                            ' to 300 mm, which is past the limit, so the next check starts a new
                            ' page and the row is not split across pages.
                            If currY + ((1 + brokentext.Count + flagOverflow) * (4.5 * toMM)) > (200 * toMM) Then currY = (300 * toMM)
                        End If
                        ' Reserves two row heights plus one for change info. The first pass uses
                        ' the page from createnewpdf and only draws the column headings on it.
                        If newpageflag Or currY + (2 + flagOverflow) * (4.5 * toMM) > 200 * toMM Then
                            If Not newpageflag Then
                                pdfPage = pdfDoc.AddPage
                                pdfPage.Size = PDFPageSize.A4
                                pdfPage.Orientation = PDFPageOrientation.Landscape
                                ' A new page restarts at the top margin, and the column headings
                                ' are drawn again at that position.
                                currY = pageTopMargin
                                pcount += 1
                            End If
                            pdfPage.Canvas.DrawText(lang.names(419), fntStdBoldFont, Nothing, brushBlack, x(0), currY, 0, PDFTextAlign.TopLeft)
                            pdfPage.Canvas.DrawText(trimendofstring(lang.names(136), 1), fntStdBoldFont, Nothing, brushBlack, x(1), currY, 0, PDFTextAlign.TopLeft)
                            pdfPage.Canvas.DrawText(trimendofstring(lang.names(89), 1), fntStdBoldFont, Nothing, brushBlack, x(2), currY, 0, PDFTextAlign.TopLeft)
                            pdfPage.Canvas.DrawText(lang.names(199), fntStdBoldFont, Nothing, brushBlack, x(3), currY, 0, PDFTextAlign.TopLeft)
                            pdfPage.Canvas.DrawText(lang.names(200), fntStdBoldFont, Nothing, brushBlack, x(4), currY, 0, PDFTextAlign.TopLeft)
                            pdfPage.Canvas.DrawText(lang.names(201), fntStdBoldFont, Nothing, brushBlack, x(5), currY, 0, PDFTextAlign.TopLeft)
                            pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + 1.5 * toMM, pdfPage.Width - pageLeftMargin, currY + 1.5 * toMM)
                            newpageflag = False
                        End If

                        Try
                            ' Advances one row height before drawing, so currY marks the centre of
                            ' the row being drawn.
                            currY = currY + (4.5 * toMM)
                            ' Shows the running row counter starting at 0, not the database key.
                            pdfPage.Canvas.DrawText(i.ToString(), fntStdFont, Nothing, brushBlack, x(0), currY, 0, PDFTextAlign.MiddleLeft)
                            pdfPage.Canvas.DrawText(ta(0), fntStdFont, Nothing, brushBlack, x(1), currY, 0, PDFTextAlign.MiddleLeft)
                            pdfPage.Canvas.DrawText(ta(1), fntStdFont, Nothing, brushBlack, x(2), currY, 0, PDFTextAlign.MiddleLeft)
                            pdfPage.Canvas.DrawText(ta(2), fntStdFont, Nothing, brushBlack, x(3), currY, 0, PDFTextAlign.MiddleLeft)
                            pdfPage.Canvas.DrawText(ta(3), fntStdFont, Nothing, brushBlack, x(4), currY, 0, PDFTextAlign.MiddleLeft)
                            For i2 As Integer = 0 To brokentext.Count - 1
                                pdfPage.Canvas.DrawText(brokentext(i2), fntStdFont, Nothing, brushBlack, x(5), currY, 0, PDFTextAlign.MiddleLeft)
                                currY = currY + (4.5 * toMM)
                            Next
                            ' Steps back once because the loop above advanced after the last text
                            ' line as well, leaving currY on that line.
                            currY = currY - (4.5 * toMM)

                            If temp.Length = 6 Then
                                If temp(5) <> "" Then
                                    'output the change info
                                    Dim txt As String = temp(5)
                                    ' Parses the comment by position: skip the first character,
                                    ' take text up to the first comma, then up to the next space,
                                    ' then up to "]", and keep the rest. Example: "[abc,12
                                    ' 34]rest" gives orgstr "abc", orgval "12", val "34", txt
                                    ' "rest". Text without these markers makes Substring throw,
                                    ' which the Catch turns into cancellation.
                                    txt = txt.Substring(1)
                                    Dim orgstr As String = txt.Substring(0, txt.IndexOf(","))
                                    txt = txt.Substring(txt.IndexOf(",") + 1)
                                    Dim orgval As String = txt.Substring(0, txt.IndexOf(" "))
                                    txt = txt.Substring(txt.IndexOf(" ") + 1)
                                    Dim val As String = txt.Substring(0, txt.IndexOf("]"))
                                    txt = txt.Substring(txt.IndexOf("]") + 1)
                                    ' Change info goes on its own grey line beneath the row.
                                    currY = currY + (4.5 * toMM)
                                    pdfPage.Canvas.DrawText(config.datetime.datestrformat(orgval), fntValueFont, Nothing, brushHighligtGrey, x(1), currY, 0, PDFTextAlign.MiddleLeft)
                                    pdfPage.Canvas.DrawText(val, fntValueFont, Nothing, brushHighligtGrey, x(2), currY, 0, PDFTextAlign.MiddleLeft)
                                    pdfPage.Canvas.DrawText(lang.names(379), fntValueFont, Nothing, brushHighligtGrey, x(3), currY, 0, PDFTextAlign.MiddleLeft)
                                    pdfPage.Canvas.DrawText(orgstr, fntValueFont, Nothing, brushHighligtGrey, x(4), currY, 0, PDFTextAlign.MiddleLeft)
                                    pdfPage.Canvas.DrawText(txt, fntValueFont, Nothing, brushHighligtGrey, x(5), currY, 0, PDFTextAlign.MiddleLeft)
                                End If
                            End If
                        Catch ex As Exception
                            ' Any drawing or parsing failure stops the export. The current row is
                            ' then neither marked nor cleared, because the next block checks this
                            ' flag.
                            cancelClicked = True
                        End Try

                        ' The row is cleared or marked as exported only after it has been drawn.
                        If Not cancelClicked Then
                            If autoclear Then
                                ' With autoclear the row is deleted. Otherwise its exported flag
                                ' is set to 1.
                                syslog.clearindividual(CInt(fetchdirection), True)
                            Else
                                Set_Text_Generic("exported", "syslog", "i=" & fetchdirection.ToString, 1)
                            End If
                        End If

                        ' Moves the cursor one past the key just used, so the next seek cannot
                        ' return the same row again.
                        i += 1
                        If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                            fetchdirection += 1
                        Else
                            fetchdirection -= 1
                        End If
                    Loop

                    '===
                    'then the footers
                    '===
                    currY = (200 * toMM)
                    ' Footers are drawn once all pages exist, so "page n of total" can use the
                    ' final page count. Each footer sits at 200 mm, under the content limit used
                    ' above.
                    For page = 1 To pdfDoc.Pages.Count
                        pdfDoc.Pages(page - 1).Canvas.DrawLine(penBlack, pageLeftMargin, currY - (2.5 * toMM), pdfPage.Width - pageLeftMargin, currY - (2.5 * toMM))
                        pdfDoc.Pages(page - 1).Canvas.DrawText(lang.names(392) & " " & now.ToString(config.datetime.currentdateformat & " HH:mm:ss"), fntFilenameFont, Nothing, brushBlack, x(0), currY, 0, PDFTextAlign.TopLeft)
                        pdfDoc.Pages(page - 1).Canvas.DrawText(filename, fntFilenameFont, Nothing, brushBlack, pdfPage.Width / 2, currY, 0, PDFTextAlign.TopCenter)
                        pdfDoc.Pages(page - 1).Canvas.DrawText(lang.names(337) & " " & page.ToString & lang.names(88) & pdfDoc.Pages.Count.ToString, fntFilenameFont, Nothing, brushBlack, pdfPage.Width - pageLeftMargin, currY, 0, PDFTextAlign.TopRight)
                    Next

                    picprogress.Visible = False

                    ' Closes the database opened before the loop, and this runs whether the loop
                    ' finished or was cancelled.
                    DB_Open(False, "", "")
                    result = True
                    ' The return value is what outputfinished reports, and False if a row could not be drawn.
                    result = outputfinished() AndAlso Not cancelClicked
                End If
            End If
            Return result
        End Function

        'for multi results
        Public Function createmulti(lastResults As List(Of optics.classresult), mean() As Double, min As Double(), max As Double(), spread As Double(), stddev() As Double, Optional ByVal _path As String = "", Optional ByVal _filename As String = "") As Boolean
            Dim result As Boolean
            ' With no path given, files go in year and month subfolders taken from the current
            ' result's date, zero-padded as "0000" and "00".
            If _path = "" Then _path = "\SDMemory\ADP400\User\\PDFs\" & optics.result.datenum.Year.ToString("0000") & "\" & optics.result.datenum.Month.ToString("00") & "\"

            result = createnewpdf(_path, _filename, 0)

            If result Then
                ' The header is built from the last result and the read information from the
                ' first.
                outputheader(lastResults.Last, True)
                outputreadinfo(lastResults.First, True)
                outputcompactresultheader("", globals.methods.selectedmethod().scaleequation)

                Dim col() As Integer
                ' Each result is one line. The page check runs before drawing, and a new page
                ' repeats the compact column header.
                For scn = 0 To lastResults.Count - 1
                    'Check if at end of page and if so go to next one.
                    If currY > pageHeight - pageTopMargin - (10 * toMM) Then
                        pdfPage = pdfDoc.AddPage
                        pdfPage.Size = PDFPageSize.A4
                        currY = pageTopMargin
                        outputcompactresultheader("", globals.methods.selectedmethod().scaleequation)
                    End If
                    Dim ta(5) As String
                    'Time and date
                    ta(0) = lastResults(scn).time & " " & lastResults(scn).datenum.ToString(config.datetime.currentdateformat())

                    ta(1) = lastResults(scn).formattedreading
                    ta(2) = lastResults(scn).temp(0).ToString("0.0")
                    'OD
                    ta(3) = lastResults(scn).od.ToString("0.0")
                    ' Scale equation 104 adds two columns, eqconsts(3) as a slope and eqconsts(0)
                    ' formatted with the result's number format, and this matches the six-column
                    ' layout in outputsinglemultiresult.
                    If globals.methods.selectedmethod().scaleequation = 104 Then
                        'Slope
                        ta(4) = lastResults(scn).eqconsts(3).ToString("0.00")
                        'LOD
                        Dim tstr As String = formatreading(lastResults(scn).eqconsts(0), lastResults(scn).numformat)
                        ta(5) = tstr
                    End If

                    outputsinglemultiresult(ta, globals.methods.selectedmethod().scaleequation)
                Next

                'output analysis for lastresults using mean values from analysis routine
                Dim lastpageflag As Boolean = True
                ' Leaves room for five more line spacings for the analysis block. If that room is
                ' missing, a new page is started and lastpageflag is passed as False to
                ' outputanalysis.
                If currY > pageHeight - pageTopMargin - (10 * toMM) - pageLineSpacing * 5 Then
                    pdfPage = pdfDoc.AddPage
                    pdfPage.Size = PDFPageSize.A4
                    currY = pageTopMargin
                    outputcompactresultheader("", globals.methods.selectedmethod().scaleequation)
                    lastpageflag = False
                End If
                ' Column widths for the analysis table; the first and last follow the first
                ' result's number format.
                col = New Integer() {lastResults(0).numformat, 19, 19, 35, lastResults(0).numformat}
                pdfoutput.outputanalysis(lastResults.Count, col, mean, min, max, spread, stddev, globals.methods.selectedmethod().scaleequation, True, lastpageflag, False)

                outputfooters(Date.Now)
                result = outputfinished()
            End If

            Return result
        End Function

        ''' <summary>
        ''' Draws one results row at the shared tab positions and moves down one line spacing. For
        ''' equation 104 it switches to the six-column tabs only while drawing, then restores the
        ''' four-column tabs, so the rows that follow and the headers see the usual layout.
        ''' </summary>
        Public Function outputsinglemultiresult(ta() As String, scaleequation As Integer) As Boolean
            If scaleequation = 104 Then
                calcTab6Cols()
            End If
            pdfPage.Canvas.DrawText(ta(0), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, PDFTextAlign.BottomLeft)
            pdfPage.Canvas.DrawText(ta(1), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, PDFTextAlign.BottomLeft)
            pdfPage.Canvas.DrawText(ta(2), fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, PDFTextAlign.BottomLeft)
            pdfPage.Canvas.DrawText(ta(3), fntNormal, Nothing, brushBlack, pageTabCPos, currY, 0, PDFTextAlign.BottomLeft)
            If scaleequation = 104 Then
                pdfPage.Canvas.DrawText(ta(4), fntNormal, Nothing, brushBlack, pageTabDPos, currY, 0, PDFTextAlign.BottomLeft)
                pdfPage.Canvas.DrawText(ta(5), fntNormal, Nothing, brushBlack, pageTabEPos, currY, 0, PDFTextAlign.BottomLeft)
            End If
            currY += pageLineSpacing
            If scaleequation = 104 Then
                calcTab4Cols()
            End If
        End Function

        Private Sub calcTab4Cols()
            ' Splits the width into quarters between the margins and centre. Example: pageWidth
            ' 210 and pageLeftMargin 15 give A = 15 + (105 − 15) / 2 = 60, B = 105, C = 150.
            pageTabAPos = pageLeftMargin + ((pageWidth / 2 - pageLeftMargin) / 2)
            pageTabBPos = (pageWidth / 2)
            pageTabCPos = pageTabBPos + ((pageWidth / 2 - pageLeftMargin) / 2)
        End Sub

        Private Sub calcTab6Cols()
            'evenly spaced 5 col tabs
            Dim tabstep = (pageWidth - pageTabAPos - pageLeftMargin) / 5
            pageTabBPos = pageTabAPos + (tabstep * 1)
            pageTabCPos = pageTabAPos + (tabstep * 2)
        End Sub

        Public Sub rescaleArrayFromMM(ByRef array() As Integer)
            For i = 0 To array.Length - 1
                ' Converts each millimetre value in place, and the product is stored back as an
                ' Integer, so page units are whole numbers.
                array(i) = array(i) * toMM
            Next
        End Sub

    End Class

End Module
