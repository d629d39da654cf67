' Draws the closing parts of a PDF report: a statistics table with mean, standard deviation,
' minimum, maximum and spread rows, an optional limit note, page footers, and the final save. It
' also builds a separate one-page PDF that lists the stored methods. Every drawing call writes at
' currY, the shared vertical cursor, and then moves it down by pageLineSpacing, so the order of
' the calls decides the layout. The footer methods reset currY to the bottom of the page, so they
' belong after the body. outputfinished saves and disposes pdfDoc, so it must run last;
' outputmethodlist runs the whole sequence itself, from createnewpdf through outputheader to
' outputfinished.
Imports O2S.Components.PDF4NET
Imports O2S.Components.PDF4NET.Graphics
Imports O2S.Components.PDF4NET.Graphics.Fonts
Partial Module colourandconnect
    Partial Public Class classpdfoutput

        ''' <summary>
        ''' Draws up to five statistic rows starting at currY, each with a label at the left margin
        ''' and one formatted value per column. Each value array must have at least three elements,
        ''' or five when scaleequation is 104, and dforms gives each column's format.
        ''' </summary>
        Public Function outputanalysis(noofresults As Integer, dforms As Integer(),
                               mean As Double(), min As Double(), max As Double(),
                               spread As Double(), stddev As Double(), scaleequation As Integer,
                               showmean As Boolean, includepadding As Boolean,
                               showlimit As Boolean) As Boolean
            Dim formatted As String
            Dim ok As Boolean

            ' When scaleequation is 104, the tab positions are recalculated for six columns so
            ' that columns D and E have positions; calcTab4Cols at the end restores the normal
            ' layout.
            If scaleequation = 104 Then calcTab6Cols()
            ' Padding adds one blank line between the preceding output and the table.
            If includepadding Then currY += pageLineSpacing

            Dim ystart As Single = currY

            'Mean row
            If showmean Then
                pdfPage.Canvas.DrawText(lang.names(117), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                formatted = formatreading(mean(0), dforms(0))
                pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                formatted = formatreading(mean(1), dforms(1))
                pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabBPos, currY)
                formatted = formatreading(mean(2), dforms(2))
                pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabCPos, currY)
                If scaleequation = 104 Then
                    formatted = formatreading(mean(3), dforms(3))
                    pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabDPos, currY)
                    formatted = formatreading(mean(4), dforms(4))
                    pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabEPos, currY)
                End If
                ' currY only advances when the mean row is drawn, so hiding that row leaves no
                ' empty gap.
                currY += pageLineSpacing
            End If

            'sd row
            pdfPage.Canvas.DrawText(lang.names(118), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            ' A standard deviation needs at least two results, so with zero or one result each
            ' column shows a dash instead.
            If noofresults > 1 Then
                ' The format argument here is each column's dforms value plus 16, so this row is
                ' formatted differently from the others. For example, a dforms(0) of 2 passes 18
                ' to formatreading.
                formatted = formatreading(stddev(0), dforms(0) + 1 + 15)
                pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                formatted = formatreading(stddev(1), dforms(1) + 1 + 15)
                pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabBPos, currY)
                formatted = formatreading(stddev(2), dforms(2) + 1 + 15)
                pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabCPos, currY)
                If scaleequation = 104 Then
                    formatted = formatreading(stddev(3), dforms(3) + 1 + 15)
                    pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabDPos, currY)
                    formatted = formatreading(stddev(4), dforms(4) + 1 + 15)
                    pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabEPos, currY)
                End If
            Else
                'n<2 sd not valid
                pdfPage.Canvas.DrawText("-", fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                pdfPage.Canvas.DrawText("-", fntNormal, Nothing, brushBlack, pageTabBPos, currY)
                pdfPage.Canvas.DrawText("-", fntNormal, Nothing, brushBlack, pageTabCPos, currY)
                If scaleequation = 104 Then
                    pdfPage.Canvas.DrawText("-", fntNormal, Nothing, brushBlack, pageTabDPos, currY)
                    pdfPage.Canvas.DrawText("-", fntNormal, Nothing, brushBlack, pageTabEPos, currY)
                End If
            End If
            currY += pageLineSpacing

            'min row
            pdfPage.Canvas.DrawText(lang.names(115), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            formatted = formatreading(min(0), dforms(0))
            pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            formatted = formatreading(min(1), dforms(1))
            pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabBPos, currY)
            formatted = formatreading(min(2), dforms(2))
            pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabCPos, currY)
            If scaleequation = 104 Then
                formatted = formatreading(min(3), dforms(3))
                pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabDPos, currY)
                formatted = formatreading(min(4), dforms(4))
                pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabEPos, currY)
            End If
            currY += pageLineSpacing

            'max row
            pdfPage.Canvas.DrawText(lang.names(116), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            formatted = formatreading(max(0), dforms(0))
            pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            formatted = formatreading(max(1), dforms(1))
            pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabBPos, currY)
            formatted = formatreading(max(2), dforms(2))
            pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabCPos, currY)
            If scaleequation = 104 Then
                formatted = formatreading(max(3), dforms(3))
                pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabDPos, currY)
                formatted = formatreading(max(4), dforms(4))
                pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabEPos, currY)
            End If
            currY += pageLineSpacing

            'spread row
            pdfPage.Canvas.DrawText(lang.names(124), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            formatted = formatreading(spread(0), dforms(0))
            pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            formatted = formatreading(spread(1), dforms(1))
            pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabBPos, currY)
            formatted = formatreading(spread(2), dforms(2))
            pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabCPos, currY)
            If scaleequation = 104 Then
                formatted = formatreading(spread(3), dforms(3))
                pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabDPos, currY)
                formatted = formatreading(spread(4), dforms(4))
                pdfPage.Canvas.DrawText(formatted, fntNormal, Nothing, brushBlack, pageTabEPos, currY)
            End If
            currY += pageLineSpacing

            ' This puts back the four-column tab positions, so that any later output is not drawn
            ' with the six-column layout.
            If scaleequation = 104 Then calcTab4Cols()

            ' The limit note reads optics.result, not one of this method's parameters, so it
            ' reflects whatever result is current there.
            If showlimit Then outputlimitfailnote(optics.result)

            ' The result is True on every path, whatever was drawn.
            ok = True
            Return ok

        End Function

        ''' <summary>
        ''' Adds one note line, and advances currY, only when a limit was hit.
        ''' </summary>
        Public Function outputlimitfailnote(result As classresult) As Boolean
            ' The note is drawn when the sum of limlo and limhi is positive. For example, limlo 0
            ' and limhi 1 draws it, while both at 0 draws nothing and leaves currY unchanged.
            If result.limlo + result.limhi > 0 Then
                pdfPage.Canvas.DrawText("(*) " + lang.dialogs(360), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                currY += pageLineSpacing
            End If
        End Function

        Public Sub outputfooters(currenttime As Date)
            Dim pageno As Integer
            ' Page numbers run from 1 for display, but the Pages collection is zero-based, so page
            ' n is passed as Pages(n - 1). Each page gets "page n" followed by lang.names(88) and
            ' the total count.
            For pageno = 1 To pdfDoc.Pages.Count
                outputfooter(pdfDoc.Pages(pageno - 1), currenttime, pageno, pdfDoc.Pages.Count)
            Next
        End Sub

        ''' <summary>
        ''' Draws a footer on the current pdfPage using the present time. A page number is added
        ''' only when pageno is above 0, and no total is shown.
        ''' </summary>
        Public Function outputfooter(Optional ByVal pageno As Integer = 0) As Boolean
            'pageno=0 for all lines on same page
            currY = pageHeight - pageTopMargin
            pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY, pageWidth - pageLeftMargin, currY)
            currY += 5 * toMM
            Dim footerline As String = Now.ToString(config.datetime.currentdateformat() & " HH:mm:ss")
            If pageno > 0 Then footerline &= " - " & lang.names(337) & " " & pageno.ToString
            pdfPage.Canvas.DrawText(footerline, fntNormal, Nothing, brushBlack, pageLeftMargin, currY)

            ' The file name is split into pieces no wider than 650, measured in stdfont. Each
            ' piece is drawn right-aligned at the right margin on its own line.
            Dim footerlines As String() = SplitStringMaxWidth(filename, 650, stdfont)
            Dim footer As String
            For Each footer In footerlines
                pdfPage.Canvas.DrawText(footer, fntNormal, Nothing, brushBlack, pageWidth - pageLeftMargin, currY, 0, PDFTextAlign.TopRight)
                currY += pageLineSpacing
            Next

        End Function

        ''' <summary>
        ''' Draws a footer on the given page rather than on pdfPage, so it can be applied to every
        ''' page after they have all been built. It still overwrites the shared currY.
        ''' </summary>
        Public Function outputfooter(ByRef page As O2S.Components.PDF4NET.PDFPage, ByVal footertimedate As Date, ByVal pageno As Integer, ByVal noofpages As Integer) As Boolean
            'outputs footer on a given page
            currY = pageHeight - pageTopMargin
            page.Canvas.DrawLine(penBlack, pageLeftMargin, currY, pageWidth - pageLeftMargin, currY)
            currY += 5 * toMM
            Dim footerline As String = footertimedate.ToString(config.datetime.currentdateformat() & " HH:mm:ss")
            If pageno > 0 Then footerline &= " - " & lang.names(337) & " " & pageno.ToString & lang.names(88) & noofpages.ToString
            page.Canvas.DrawText(footerline, fntNormal, Nothing, brushBlack, pageLeftMargin, currY)

            ' A file name narrower than 500 fits on the same line as the date. A longer one is
            ' split into pieces of at most 475 in the small font, which moves down one line per
            ' piece.
            If MeasureStringApprox(filename, stdfont) < 500 Then
                page.Canvas.DrawText(filename, fntNormal, Nothing, brushBlack, pageWidth - pageLeftMargin, currY, 0, PDFTextAlign.TopRight)
            Else
                Dim footerlines As String() = SplitStringMaxWidth(filename, 475, stdsmallfont)
                Dim footer As String
                For Each footer In footerlines
                    page.Canvas.DrawText(footer, fntSmall, Nothing, brushBlack, pageWidth - pageLeftMargin, currY, 0, PDFTextAlign.TopRight)
                    currY += pageLineSpacing
                Next
            End If
        End Function

        Public Function outputfinished() As Boolean
            Dim ok As Boolean = True
            Try
                ' The path is expected to end with a separator, as the one built in
                ' outputmethodlist does.
                pdfDoc.Save(path & filename)
            Catch ex As Exception
                ok = False
            End Try
            ' Dispose runs whether or not the save succeeded, so pdfDoc cannot be drawn to again
            ' until a new document is created.
            pdfDoc.Dispose()
            Return ok
        End Function

        ''' <summary>
        ''' Builds and saves a one-page PDF listing the method names in two columns of up to 32
        ''' entries each, numbered the same way the list is shown on screen. Returns False if there
        ''' are too many entries or creating or saving the file fails.
        ''' </summary>
        Public Function outputmethodlist(_filename As String) As Boolean
            Dim i As Integer
            Dim ok As Boolean = False
            ' Row 0 holds the three-digit number strings and row 1 the method names. Only up to 64
            ' entries are ever printed.
            Dim printline(2, 200) As String
            Dim printlinecount As Integer = 0
            Dim currentdate As Date
            Dim xoffset As Single
            Dim xtab As Single
            Dim yhead As Single
            'setup list of methods exactly as displayed to user including number in first column
            If methods.hidenom = 0 Then
                For i = 0 To methods.items.Count - 1
                    printline(0, printlinecount) = (i + 1).ToString("000")
                    printline(1, printlinecount) = methods.items(i).name
                    printlinecount += 1
                Next
            Else 'names start with ref
                For i = 2 To methods.items.Count - 1
                    printline(0, printlinecount) = (i - 1).ToString("000")
                    printline(1, printlinecount) = methods.items(i).name
                    printlinecount += 1
                Next
            End If
            ' 64 is the capacity of two columns of 32 rows.
            If printlinecount <= 64 Then
                currentdate = Now
                ' The folder is built from the current year and month, padded to four and two
                ' digits. For example, a March date ends the path in a 03 folder followed by a
                ' backslash, which outputfinished relies on.
                path = "\SDMemory\ADP400\User\\PDFs\" & currentdate.Year.ToString("0000") & "\" & currentdate.Month.ToString("00") & "\"
                filename = _filename
                ok = createnewpdf(path, filename, 0)
                If ok Then
                    ' The header is given an empty classresult, since a method list belongs to no
                    ' measurement.
                    outputheader(New classresult, False)
                    pdfPage.Canvas.DrawText(lang.names(140), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
                    pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + 1.5 * toMM, pageWidth - pageLeftMargin, currY + 1.5 * toMM)
                    currY += pageLineSpacing
                    pdfPage.Canvas.DrawText(lang.names(266), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                    ' The column label drops the final character of lang.names(76) and sits 20 mm
                    ' left of the tab position, next to the numbers.
                    pdfPage.Canvas.DrawText(lang.names(76).Substring(0, lang.names(76).Length - 1), fntNormal, Nothing, brushBlack, pageTabAPos - 20 * toMM, currY)
                    ' The second column's headings are drawn only when the list spills past 32
                    ' entries.
                    If printlinecount > 32 Then
                        pdfPage.Canvas.DrawText(lang.names(266), fntNormal, Nothing, brushBlack, pageTabBPos, currY)
                        pdfPage.Canvas.DrawText(lang.names(76).Substring(0, lang.names(76).Length - 1), fntNormal, Nothing, brushBlack, pageTabCPos - 20 * toMM, currY)
                    End If
                    currY += pageLineSpacing
                    yhead = currY
                    For i = 0 To printlinecount - 1
                        If i < 32 Then
                            xoffset = pageLeftMargin
                            xtab = pageTabAPos - 20 * toMM
                        Else
                            xoffset = pageTabBPos
                            xtab = pageTabCPos - 20 * toMM
                        End If
                        ' At the 33rd entry currY returns to the first data row, so the right
                        ' column starts level with the left. With 40 entries, entries 0 to 31 fill
                        ' the left column and 32 to 39 take its first eight rows on the right.
                        If i = 32 Then currY = yhead
                        pdfPage.Canvas.DrawText(printline(0, i), fntNormal, Nothing, brushBlack, xoffset, currY)
                        pdfPage.Canvas.DrawText(printline(1, i), fntNormal, Nothing, brushBlack, xtab, currY)
                        currY += pageLineSpacing
                    Next
                    ' The footer has no page number because the list is always a single page.
                    outputfooter()
                    ok = outputfinished()
                End If
            Else
                ' For more than 64 entries, a dialog is shown instead, no file is created, and ok
                ' stays False.
                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(246, 3), lang.keyrefsmuli({1, 0, 0, 0}), 2, False, False, False, False, False, False, False)
            End If

            Return ok

        End Function

    End Class


End Module
