' Writes the saved measurement results that match a filter into a PDF table, one row per result,
' and holds helpers that add a page and measure or wrap text for that layout.
' outputsavedresultlist counts the matching results and opens a new document through createnewpdf.
' It draws a title and an instrument block, then opens the results database and fetches rows one
' at a time by id, walking upward or downward by sort order. All drawing shares the class fields
' pdfDoc, pdfPage and the vertical cursor currY, so page breaks and column headers are decided
' from currY before each row is drawn. After the loop every page gets a footer, the database is
' closed and outputfinished gives the return value. SplitStringMaxWidth and MeasureStringApprox
' measure text on a throwaway one-pixel bitmap.
Partial Module colourandconnect
    Partial Public Class classpdfoutput

        'diese Klasse enthält alles, was für die PDF-Erzeugung gebraucht wird.
        'da es sehr viele Kombinationsmöglichkeiten für Header, Footer, Unterschriften, Grafiken usw. gibt,
        'wird diese Klasse diese Dinge drucken.

        'Diese Objekte enthalten oft verwendete Schriftarten aller göße

        '_____________________________________________________________________________________________________________________________________________________

        Public Function outputsavedresultlist(ByVal _filename As String, ByVal _path As String, ByRef picprogress As PictureBox,
                                              ByRef picboxIcon As PictureBox, ByVal filteroptions As classconfig.classlogoptions.classfilteroptions) As Boolean
            'Messungen drucken

            'Liste der Messorgänge ausdrucken
            Dim numberofmeasurements As Long = optics.result.count(filteroptions, False) 'Funktion auswerten, macht im Assistenten Sinn

            ' path and filename are class fields: createnewpdf receives them, and the footer loop
            ' prints filename in the middle of every page.
            path = _path
            filename = _filename
            ' Taken once, so every page footer shows the same creation time.
            Dim currenttime As DateTime = Now
            ' Stays True when no result matches, so an empty selection returns True without
            ' creating any file.
            Dim ok As Boolean = True
            ' One result object serves every row: wheretext supplies the filter clause and
            ' loadfromdatabase refills it for each id found.
            Dim elements As New optics.classresult
            If numberofmeasurements > 0 Then 'It doesn't make any sense in printing a certificate for an empty series!
                ok = createnewpdf(path, filename, 1)
                ' Left edges of the 13 table columns in millimetres. rescaleArrayFromMM converts
                ' them in place, so every later cells(n) is a drawing coordinate. In the result
                ' table, column 0 holds the row number and columns 1 to 12 hold resulttostring(0)
                ' to (11); the instrument block uses columns 0 to 5.
                Dim cells As Integer() = New Integer() {20, 35, 50, 65, 90, 115, 130, 145, 160, 200, 215, 235, 255}
                rescaleArrayFromMM(cells)
                If ok Then


                    '____________ Kopf der Tabelle:
                    Dim i As Integer
                    ' Vertical positions are written as millimetres times toMM, so 4.5 * toMM is
                    ' one table line.
                    currY = pageTopMargin
                    Dim pdfFnt As Object = createpdffont(fntNormalType, fntNormalFace, 13, False, False)
                    Dim pdffntname As Object = createpdffont(fntNormalType, fntNormalFace, 8, False, False)
                    Dim pdffntname_b As Object = createpdffont(fntNormalType, fntNormalFace, 8, True, False)
                    Dim pdfFntroot As Object = createpdffont(fntNormalType, fntNormalFace, 6.5F, False, True)
                    Dim brushgreen As New O2S.Components.PDF4NET.Graphics.PDFBrush(New O2S.Components.PDF4NET.Graphics.PDFRgbColor(204, 255, 204))
                    Dim brushorange As New O2S.Components.PDF4NET.Graphics.PDFBrush(New O2S.Components.PDF4NET.Graphics.PDFRgbColor(128, 128, 128))
                    ' Title centred on the page width, with a full-width rule 1.5 mm below it.
                    pdfPage.Canvas.DrawText(instrument.model & " " & lang.names(13), pdfFnt, Nothing, brushBlack, pdfPage.Width / 2, currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.BottomCenter)
                    pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + 1.5 * toMM, pdfPage.Width - pageLeftMargin, currY + 1.5 * toMM)

                    'Meta-daten wie Seriennummer, Ort des Instruments etc.
                    currY += pageLineSpacing
                    currY += pageLineSpacing

                    Dim headery As Double = currY
                    ' Top rule of the three-line instrument block. Lines are 4.5 mm apart and each
                    ' gets a rule 2.25 mm below its middle, so every rule falls halfway between
                    ' two lines.
                    Dim lineytop As Double = currY - 2.25 * toMM
                    pdfPage.Canvas.DrawLine(penBlack, cells(0), lineytop, cells(5), lineytop)
                    pdfPage.Canvas.DrawText(lang.names(388), pdffntname_b, Nothing, brushBlack, cells(0), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.MiddleLeft)
                    pdfPage.Canvas.DrawText(instrument.model, pdffntname, Nothing, brushBlack, cells(2), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.MiddleLeft)
                    pdfPage.Canvas.DrawLine(penBlack, cells(0), currY + 2.25 * toMM, cells(5), currY + 2.25 * toMM)

                    currY += 4.5 * toMM 'lineheight
                    pdfPage.Canvas.DrawText(trimendofstring(lang.dialogs(352), 1), pdffntname_b, Nothing, brushBlack, cells(0), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.MiddleLeft)
                    pdfPage.Canvas.DrawText(instrument.serialno, pdffntname, Nothing, brushBlack, cells(2), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.MiddleLeft)
                    pdfPage.Canvas.DrawLine(penBlack, cells(0), currY + 2.25 * toMM, cells(5), currY + 2.25 * toMM)

                    currY += 4.5 * toMM 'lineheight
                    pdfPage.Canvas.DrawText(lang.names(389), pdffntname_b, Nothing, brushBlack, cells(0), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.MiddleLeft)
                    pdfPage.Canvas.DrawText(config.glp.instrlocation, pdffntname, Nothing, brushBlack, cells(2), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.MiddleLeft)
                    pdfPage.Canvas.DrawLine(penBlack, cells(0), currY + 2.1 * toMM, cells(5), currY + 2.1 * toMM)

                    Dim footery As Double = currY
                    ' Two 4.2 mm steps leave a gap between the instrument block and the result
                    ' table.
                    currY += 4.2 * toMM 'lineheight

                    currY += 4.2 * toMM 'lineheight
                    lineytop = currY - 2.25 * toMM

                    'moderne Version:
                    Dim lastid As String = ""

                    'alte Version:
                    Dim lastiterator As Long
                    ' Rebuilt for each row as the filter clause followed by an id bound.
                    Dim dbiterminstr As String = ""
                    ' Counts the rows fetched so far; it is also printed as the row number,
                    ' starting at 0.
                    Dim iterator As Long = 0
                    Dim abortdatabaseloop As Boolean = False
                    Dim columnset As Integer = 31
                    Dim columnsetcount As Integer = 39
                    If Not abortdatabaseloop Then
                        ' The connection stays open for the whole loop and is closed only after
                        ' the footers are drawn.
                        SQL.DB_Open(True, "\SDMemory\ADP400\Databases\results.sdf", "<database-password>")
                        ' lastiterator is the id bound for the next query. -1 lies below any id of
                        ' 0 or more when walking upward with min(i), and Long.MaxValue lies above
                        ' every id when walking downward with max(i).
                        If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                            lastiterator = -1
                        Else
                            lastiterator = Long.MaxValue
                        End If
                    End If

                    currY += 4.5 * toMM
                    picprogress.Visible = True
                    ' True until the first column header is drawn, so the first row draws its
                    ' header on the current page without adding a new one.
                    Dim lastwasheader As Boolean = True
                    Dim pagecounter As Integer = 1 'Zähler für die Reihenteiligkeit
                    ' Indexes 0 to 11. tostringarray fills them, then indexes 8 to 11 are
                    ' overwritten below before drawing.
                    Dim resulttostring(11) As String 'Liste, die den Text für einen Eintrag enthält

                    Dim groupheight As Integer = 0
                    ' Ends after numberofmeasurements rows or as soon as a fetch or a draw has set
                    ' abortdatabaseloop.
                    Do While (iterator < numberofmeasurements) And Not abortdatabaseloop
                        ' The progress text reads the current row number, lang.names(88), then the
                        ' total, e.g. 3 and 10 for the third of ten results.
                        drawprogress(picprogress, picboxIcon, lang.names(120), lang.names(303) + lang.names(13), (iterator + 1).ToString + lang.names(88) + numberofmeasurements.ToString)

                        'Die Iterator Bedingung checken:
                        dbiterminstr = elements.wheretext(filteroptions)
                        ' The brackets keep any or-terms inside the filter from binding with the
                        ' appended id bound. With an empty filter only the bound remains.
                        If dbiterminstr <> "" Then dbiterminstr = "(" & dbiterminstr & ") and " 'Nur ergänzen wenn für die Kandidaten, nach denen man sucht, welche girbt.
                        If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then
                            dbiterminstr = dbiterminstr & "(i >= " & lastiterator.ToString & ")"
                            ' Example, oldest first: ids 4, 7 and 9 match and lastiterator is -1,
                            ' so min(i) gives 4. After that row the bound becomes 5 and the query
                            ' gives 7, then the bound becomes 8 and it gives 9. Newest first
                            ' mirrors this with max(i), i <= bound and a falling bound.
                            SQL.Get_Text_Generic("min(i)", "results", dbiterminstr, lastid)
                        Else
                            dbiterminstr = dbiterminstr & "(i <= " & lastiterator.ToString & ")"
                            SQL.Get_Text_Generic("max(i)", "results", dbiterminstr, lastid)
                        End If

                        ' A conversion or load exception ends the loop. The footers, progress
                        ' reset and database close below still run.
                        Try
                            ' lastiterator now holds the id actually found, which may skip over
                            ' gaps in the ids; the step at the end of the loop then moves the
                            ' bound one past it.
                            lastiterator = Convert.ToInt64(lastid)
                            elements.loadfromdatabase(lastiterator, True, True)
                            elements.tostringarray(resulttostring) 'Die Resultate eines Messorganges in Strings umwandeln.
                        Catch ex As Exception
                            abortdatabaseloop = True
                            Exit Do
                        End Try


                        ' Columns 2 and 3 are measured against width 180 in stdfont. More than one
                        ' piece means that column needs an extra line in this row.
                        Dim splittedText2 As String() = SplitStringMaxWidth(resulttostring(2), 180, stdfont)
                        Dim splittedText3 As String() = SplitStringMaxWidth(resulttostring(3), 180, stdfont)
                        ' Ends up 0, 1 or 2: the number of extra lines this row takes.
                        groupheight = 0
                        If splittedText2.Count > 1 Then groupheight += 1
                        If splittedText3.Count > 1 Then groupheight += 1

                        If groupheight > 0 Then
                            ' If the row, its extra lines and one more line would pass 200 mm,
                            ' currY jumps to 300 mm so the check below must start a new page
                            ' first. Example: groupheight 1 at 190 mm gives 190 + 3 × 4.5 = 203.5,
                            ' which is over 200.
                            If currY + (groupheight + 2) * (4.5 * toMM) > 200 * toMM Then 'A4 - Header - Footer
                                currY = 300 * toMM
                            End If
                        End If

                        'Limits check:
                        If elements.method.limits.items.Count > 0 Then
                            ' Column 8 shows one keyref in lower case when limlo plus limhi is
                            ' zero and the other keyref otherwise. It shows a dash when the method
                            ' has no limits.
                            If (elements.limlo + elements.limhi = 0) Then
                                resulttostring(8) = lang.keyrefs(50).ToLower
                            Else
                                resulttostring(8) = lang.keyrefs(51).ToLower
                            End If
                        Else
                            resulttostring(8) = "-"
                        End If

                        'Signatures:
                        resulttostring(9) = elements.signaturesubmitter.resultstring(False)
                        resulttostring(10) = elements.signaturereviewer.resultstring(False)
                        resulttostring(11) = elements.signatureapprover.resultstring(False)

                        ' A header is drawn for the first row and whenever two more 4.5 mm lines
                        ' would pass 200 mm. Example: at 192 mm, 192 + 9 = 201 breaks the page.
                        If lastwasheader Or (currY + 2 * (4.5 * toMM) > 200 * toMM) Then    'A4 - Header - Footer   '2 Lines.
                            ' The first header uses the page that createnewpdf left in pdfPage.
                            ' Later headers add a landscape A4 page, restart at the top margin and
                            ' count the page.
                            If Not lastwasheader Then
                                pdfPage = pdfDoc.AddPage()
                                pdfPage.Size = O2S.Components.PDF4NET.PDFPageSize.A4
                                pdfPage.Orientation = O2S.Components.PDF4NET.PDFPageOrientation.Landscape
                                currY = pageTopMargin
                                pagecounter += 1
                            End If

                            ' Headers are top-aligned at currY, with a rule 1.5 mm below them. The
                            ' first row is then drawn one line lower.
                            pdfPage.Canvas.DrawText(lang.names(419), pdffntname_b, Nothing, brushBlack, cells(0), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.TopLeft)
                            pdfPage.Canvas.DrawText(trimendofstring(lang.names(136), 1), pdffntname_b, Nothing, brushBlack, cells(1), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.TopLeft)
                            pdfPage.Canvas.DrawText(trimendofstring(lang.names(89), 1), pdffntname_b, Nothing, brushBlack, cells(2), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.TopLeft) 'ID
                            pdfPage.Canvas.DrawText(trimendofstring(config.glp.sampleidcaption, 1), pdffntname_b, Nothing, brushBlack, cells(3), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.TopLeft) 'ID
                            pdfPage.Canvas.DrawText(trimendofstring(lang.names(71), 1), pdffntname_b, Nothing, brushBlack, cells(4), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.TopLeft)
                            pdfPage.Canvas.DrawText(lang.names(17), pdffntname_b, Nothing, brushBlack, cells(5), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.TopLeft)
                            pdfPage.Canvas.DrawText(trimendofstring(lang.names(91), 1), pdffntname_b, Nothing, brushBlack, cells(6), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.TopLeft) 'Datum
                            pdfPage.Canvas.DrawText(lang.names(212), pdffntname_b, Nothing, brushBlack, cells(7), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.TopLeft)
                            pdfPage.Canvas.DrawText(lang.names(323), pdffntname_b, Nothing, brushBlack, cells(8), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.TopLeft)
                            pdfPage.Canvas.DrawText(lang.names(54), pdffntname_b, Nothing, brushBlack, cells(9), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.TopLeft) 'aufgestellt
                            pdfPage.Canvas.DrawText(lang.names(381), pdffntname_b, Nothing, brushBlack, cells(10), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.TopLeft)
                            pdfPage.Canvas.DrawText(lang.names(382), pdffntname_b, Nothing, brushBlack, cells(11), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.TopLeft)
                            pdfPage.Canvas.DrawText(lang.names(383), pdffntname_b, Nothing, brushBlack, cells(12), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.TopLeft)
                            pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + 1.5 * toMM, pdfPage.Width - pageLeftMargin, currY + 1.5 * toMM)
                            lastwasheader = False
                        End If
                        ' A drawing failure stops any further rows. The row counter and the id
                        ' bound still advance before the loop condition is checked.
                        Try
                            currY += (4.5 * toMM)
                            ' Prints the zero-based row count, not the database id.
                            pdfPage.Canvas.DrawText(iterator.ToString, pdffntname, Nothing, brushBlack, cells(0), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.MiddleLeft)
                            pdfPage.Canvas.DrawText(resulttostring(0), pdffntname, Nothing, brushBlack, cells(1), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.MiddleLeft)
                            pdfPage.Canvas.DrawText(resulttostring(1), pdffntname, Nothing, brushBlack, cells(2), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.MiddleLeft)
                            ' When a column wraps, currY moves down one line after it is drawn, so
                            ' every column drawn later starts lower. With both wrapped, column 4
                            ' sits one line lower and columns 5 to 12 sit two lines lower than
                            ' columns 0 to 3.
                            If groupheight > 0 Then
                                pdfPage.Canvas.DrawText(resulttostring(2), pdffntname, Nothing, brushBlack, cells(3), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.MiddleLeft)
                                If splittedText2.Count > 1 Then
                                    currY += (4.5 * toMM)
                                End If
                                pdfPage.Canvas.DrawText(resulttostring(3), pdffntname, Nothing, brushBlack, cells(4), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.MiddleLeft)
                                If splittedText3.Count > 1 Then
                                    currY += (4.5 * toMM)
                                End If
                            Else
                                pdfPage.Canvas.DrawText(resulttostring(2), pdffntname, Nothing, brushBlack, cells(3), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.MiddleLeft)
                                pdfPage.Canvas.DrawText(resulttostring(3), pdffntname, Nothing, brushBlack, cells(4), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.MiddleLeft)
                            End If

                            pdfPage.Canvas.DrawText(resulttostring(4), pdffntname, Nothing, brushBlack, cells(5), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.MiddleLeft)
                            pdfPage.Canvas.DrawText(resulttostring(5), pdffntname, Nothing, brushBlack, cells(6), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.MiddleLeft)
                            pdfPage.Canvas.DrawText(resulttostring(6), pdffntname, Nothing, brushBlack, cells(7), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.MiddleLeft)
                            pdfPage.Canvas.DrawText(resulttostring(7), pdffntname, Nothing, brushBlack, cells(8), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.MiddleLeft)
                            pdfPage.Canvas.DrawText(resulttostring(8), pdffntname, Nothing, brushBlack, cells(9), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.MiddleLeft)
                            pdfPage.Canvas.DrawText(resulttostring(9), pdffntname, Nothing, brushBlack, cells(10), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.MiddleLeft)
                            pdfPage.Canvas.DrawText(resulttostring(10), pdffntname, Nothing, brushBlack, cells(11), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.MiddleLeft)
                            pdfPage.Canvas.DrawText(resulttostring(11), pdffntname, Nothing, brushBlack, cells(12), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.MiddleLeft)
                        Catch ex As Exception
                            abortdatabaseloop = True
                        End Try
                        iterator += 1
                        ' Moving the bound one past the current id stops the next min or max query
                        ' from returning the same row again.
                        If filteroptions.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst Then lastiterator += 1 Else lastiterator -= 1
                    Loop
                    ' Footers sit at the fixed 200 mm line that the page-break checks keep the
                    ' rows above.
                    currY = 200 * toMM    'A4 - Header - Footer
                    ' Page numbers in the text start at 1 while the collection is indexed from 0.
                    ' The total comes from pdfDoc.Pages.Count, so footers can only be drawn once
                    ' every page exists.
                    For i = 1 To pdfDoc.Pages.Count
                        ' Rule 2.5 mm above the footer text, across the page width less both
                        ' margins.
                        pdfDoc.Pages(i - 1).Canvas.DrawLine(penBlack, pageLeftMargin, currY - 2.5 * toMM, pdfPage.Width - pageLeftMargin, currY - 2.5 * toMM)
                        pdfDoc.Pages(i - 1).Canvas.DrawText(lang.names(392) & " " & currenttime.ToString(config.datetime.currentdateformat() & " HH:mm:ss"), pdfFntroot, Nothing, brushBlack, cells(0), currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.TopLeft)
                        pdfDoc.Pages(i - 1).Canvas.DrawText(filename, pdfFntroot, Nothing, brushBlack, pdfPage.Width / 2, currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.TopCenter)
                        'Footer:
                        pdfDoc.Pages(i - 1).Canvas.DrawText(lang.names(337) & " " & i.ToString & lang.names(88) & pdfDoc.Pages.Count.ToString, pdfFntroot, Nothing, brushBlack, pdfPage.Width - pageLeftMargin, currY, 0, O2S.Components.PDF4NET.Graphics.PDFTextAlign.TopRight)
                    Next

                    picprogress.Visible = False
                    SQL.DB_Open(False, "", "") 'close the db
                    ' ok is the save's result, whatever happened in the loop.
                    ok = outputfinished()
                End If
            End If
            ' False only when createnewpdf or outputfinished reports failure. With no matching
            ' results it is True.
            Return ok
        End Function


        '_____________________________________________________________________________________________________________________________________________________
        Public Sub newpage()
            ' Makes the new A4 page the current drawing target and moves the cursor back to the
            ' top margin.
            pdfPage = pdfDoc.AddPage()
            pdfPage.Size = O2S.Components.PDF4NET.PDFPageSize.A4
            currY = pageTopMargin
        End Sub

        '_____________________________________________________________________________________________________________________________________________________

        Public Function SplitStringMaxWidth(ByVal source As String, ByVal width As Single, ByVal targetfont As System.Drawing.Font) As String()
            ' Collects the pieces of source in order. Joined together they give back the text that
            ' was split.
            Dim split As New List(Of String)
            Dim remaining As String
            Dim imgtmp As Bitmap
            Dim gfx As System.Drawing.Graphics

            remaining = source
            ' The 1×1 bitmap only supplies a Graphics object for measuring; nothing is drawn on
            ' it, and both are disposed before returning.
            imgtmp = New Bitmap(1, 1)
            gfx = Graphics.FromImage(imgtmp)
            Dim currentline As String = ""

            Dim weiter As Boolean = True
            While weiter = True
                ' trimstring leaves the next leading piece in currentline. True makes the loop
                ' continue on the text after that piece, and False makes this the last pass.
                If trimstring(currentline, remaining, width, enumtrimside.left, targetfont, gfx) Then
                    remaining = remaining.Substring(currentline.Length)
                Else
                    weiter = False
                End If
                ' The piece from the last pass is added as well, so the array always has at least
                ' one entry. Callers treat a Count above 1 as wrapping.
                split.Add(currentline)
            End While
            gfx.Dispose()
            imgtmp.Dispose()
            Return split.ToArray
        End Function

        '_____________________________________________________________________________________________________________________________________________________

        Public Function MeasureStringApprox(ByVal source As String, ByVal targetfont As Font) As Single
            'Messe die Länge eines Strings
            Dim width As Single
            ' Uses the same throwaway bitmap measuring as SplitStringMaxWidth, and disposes both
            ' before returning.
            Dim imgtmp As New Bitmap(1, 1)
            Dim gfx As Graphics = Graphics.FromImage(imgtmp)
            ' Returns only the width of the measured size, in the units of this bitmap's Graphics
            ' object.
            width = gfx.MeasureString(source, targetfont).Width
            gfx.Dispose()
            imgtmp.Dispose()
            Return width
        End Function

        '_____________________________________________________________________________________________________________________________________________________


    End Class
End Module
