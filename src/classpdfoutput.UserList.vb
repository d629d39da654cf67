Imports O2S.Components.PDF4NET.Graphics.Fonts
Imports O2S.Components.PDF4NET
Imports O2S.Components.PDF4NET.Graphics


Partial Module colourandconnect
    Partial Public Class classpdfoutput

        '-----------------------------------------------------------------------------
        ' margin and header definitions
        '-----------------------------------------------------------------------------
        '-----------------------------------------------------------------------------
        ' font and string default definitions
        '-----------------------------------------------------------------------------
        '-----------------------------------------------------------------------------
        ' the current y position that needs to be updated for the text output
        '-----------------------------------------------------------------------------

        Public Function outputuserlist(_filename As String) As Boolean
            ' The filename is stored in the shared field because the footer loop below prints it
            ' on every page.
            Me.filename = _filename
            ' The print time is read once, so every page footer shows the same timestamp.
            Dim printdate As DateTime = Now
            Dim i As Long
            Dim title As String
            Dim x As Byte
            Dim firstpage As Boolean
            Dim currpage As Integer
            Dim x1 As Integer
            Dim x2 As Integer
            Dim xx As Integer

            ' The user rows start at member index 2, so i is the index of the last row to print.
            ' For example, Count = 3 gives i = 0 and one row, and Count = 2 gives -1, which means
            ' no PDF is made.
            i = users.member.Count - 2 - 1
            ' With nothing to print, the function still reports True.
            outputuserlist = True

            If i >= 0 Then
                Dim tmstart As DateTime = Now

                ' The folder is split by the year as four digits and the month as two, so March
                ' becomes 03.
                path = "\SDMemory\ADP400\User\\PDFs\" & tmstart.Year.ToString("0000") & "\" & tmstart.Month.ToString("00") & "\"
                ' The result of createnewpdf becomes the return value, so a failure here skips all
                ' drawing and returns False.
                outputuserlist = createnewpdf(path, filename, 1)

                ' Column positions in mm for name, actual name, user type, PIN, login method,
                ' active, creation date, last PIN change and locked state.
                Dim xpos() As Integer = {20, 55, 110, 145, 180, 195, 210, 235, 260}

                ' Each mm value is multiplied by toMM and stored back into the Integer array, so
                ' later DrawText calls get page units.
                rescaleArrayFromMM(xpos)

                If outputuserlist Then
                    ' These are declared as Object because createpdffont returns either a PDFFont
                    ' or a CJKFont, depending on the font type.
                    Dim fntHeadline As Object
                    Dim fntMid As Object
                    Dim fntTitle As Object
                    Dim fntDate As Object

                    currY = pageTopMargin

                    '-------------------------------------------------------------
                    ' define fonts (of fonttype e.g. western, cjk) and colors
                    '-------------------------------------------------------------
                    fntHeadline = createpdffont(fntNormalType, fntNormalFace, 13)
                    fntMid = createpdffont(fntNormalType, fntNormalFace, 8)
                    fntTitle = createpdffont(fntNormalType, fntNormalFace, 8, True)
                    ' The bold argument is skipped, so it takes its default of False, and italic
                    ' is True. 6.5! is a Single literal to match the fontsize parameter.
                    fntDate = createpdffont(fntNormalType, fntNormalFace, 6.5!, , True)


                    Dim yy As Double
                    Dim lastY As Double

                    Dim brushLightgreen As New PDFBrush(New PDFRgbColor(204, 255, 204))
                    Dim brushGray As New PDFBrush(New PDFRgbColor(128, 128, 128))

                    ' x is never changed after this, so the page-break test below always reserves
                    ' exactly two rows.
                    x = 0

                    'draw headline
                    pdfPage.Canvas.DrawText(lang.names(390), fntHeadline, Nothing, brushBlack, pdfPage.Width / 2, currY, 0, PDFTextAlign.AlignHCenter Or PDFTextAlign.AlignBottom)

                    ' The rule sits 1.5 mm below the headline baseline and runs between the left
                    ' and right margins.
                    pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + 1.5 * toMM, pdfPage.Width - pageLeftMargin, currY + 1.5 * toMM)

                    ' Two line spacings separate the headline from the instrument block.
                    currY += pageLineSpacing
                    currY += pageLineSpacing

                    'draw first header lines
                    lastY = currY
                    ' The top rule of the instrument block sits half a 4.5 mm row above the first
                    ' label's centre line.
                    yy = currY - (2.25 * toMM)
                    ' The rules of the instrument block span only the first three column
                    ' positions, not the full page width.
                    pdfPage.Canvas.DrawLine(penBlack, xpos(0), yy, xpos(2), yy)


                    ' Each block row has a bold label in column 0 and its value in column 1,
                    ' centred on currY. A rule 2.25 mm below closes the row, so adjacent 4.5 mm
                    ' rows share their rules.
                    pdfPage.Canvas.DrawText(lang.names(388), fntTitle, Nothing, brushBlack, xpos(0), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignVCenter)
                    pdfPage.Canvas.DrawText(instrument.model, fntMid, Nothing, brushBlack, xpos(1), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignVCenter)
                    pdfPage.Canvas.DrawLine(penBlack, xpos(0), currY + (2.25 * toMM), xpos(2), currY + (2.25 * toMM))

                    currY += 4.5 * toMM
                    pdfPage.Canvas.DrawText(trimendofstring(lang.dialogs(352), 1), fntTitle, Nothing, brushBlack, xpos(0), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignVCenter)
                    pdfPage.Canvas.DrawText(instrument.serialno, fntMid, Nothing, brushBlack, xpos(1), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignVCenter)
                    pdfPage.Canvas.DrawLine(penBlack, xpos(0), currY + (2.25 * toMM), xpos(2), currY + (2.25 * toMM))

                    currY += 4.5 * toMM
                    pdfPage.Canvas.DrawText(lang.names(389), fntTitle, Nothing, brushBlack, xpos(0), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignVCenter)
                    pdfPage.Canvas.DrawText(config.glp.instrlocation, fntMid, Nothing, brushBlack, xpos(1), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignVCenter)
                    ' The last block row uses a 2.1 mm rule and a 4.2 mm step instead of 2.25 and
                    ' 4.5.
                    pdfPage.Canvas.DrawLine(penBlack, xpos(0), currY + (2.1 * toMM), xpos(2), currY + (2.1 * toMM))


                    lastY = currY
                    currY += 4.2 * toMM

                    '-----------------------------------------
                    ' user list
                    '-----------------------------------------

                    currY += 4.2 * toMM
                    yy = currY - (2.25 * toMM)


                    x2 = 31
                    x1 = 39

                    '-------------------------------------------------------------
                    ' draw table header
                    '-------------------------------------------------------------
                    currY += 4.5 * toMM
                    ' On the first pass, the header is drawn on the page from createnewpdf without
                    ' adding a page.
                    firstpage = True
                    currpage = 1
                    ' Members 0 and 1 are never listed, which matches the Count - 3 check above.
                    For xx = 2 To users.member.Count - 1
                        ' A new page starts when two more 4.5 mm rows would pass 200 mm, where the
                        ' footers are drawn. For example, currY at 192 mm gives 192 + 9 = 201, so
                        ' a page break follows.
                        If firstpage Or currY + (2 + x) * (4.5 * toMM) > 200 * toMM Then

                            If Not firstpage Then

                                ' Added pages are A4 landscape, with currY reset to the top margin
                                ' and the page counter advanced.
                                pdfPage = pdfDoc.AddPage()
                                pdfPage.Size = O2S.Components.PDF4NET.PDFPageSize.A4
                                pdfPage.Orientation = O2S.Components.PDF4NET.PDFPageOrientation.Landscape
                                currY = pageTopMargin
                                currpage += 1
                            End If

                            ' The column headers sit on the baseline at currY, with a full-width
                            ' rule 1.5 mm below them.
                            pdfPage.Canvas.DrawText(lang.names(160), fntTitle, Nothing, brushBlack, xpos(0), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignBaseline)
                            pdfPage.Canvas.DrawText(lang.names(396), fntTitle, Nothing, brushBlack, xpos(1), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignBaseline)
                            pdfPage.Canvas.DrawText(lang.names(395), fntTitle, Nothing, brushBlack, xpos(2), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignBaseline)
                            pdfPage.Canvas.DrawText(lang.names(397), fntTitle, Nothing, brushBlack, xpos(3), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignBaseline)
                            pdfPage.Canvas.DrawText(lang.names(398), fntTitle, Nothing, brushBlack, xpos(4), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignBaseline)
                            pdfPage.Canvas.DrawText(lang.names(391), fntTitle, Nothing, brushBlack, xpos(5), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignBaseline)
                            pdfPage.Canvas.DrawText(lang.names(392), fntTitle, Nothing, brushBlack, xpos(6), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignBaseline)
                            pdfPage.Canvas.DrawText(lang.names(394), fntTitle, Nothing, brushBlack, xpos(7), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignBaseline)
                            pdfPage.Canvas.DrawText(lang.names(393), fntTitle, Nothing, brushBlack, xpos(8), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignBaseline)
                            pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + 1.5 * toMM, pdfPage.Width - pageLeftMargin, currY + 1.5 * toMM)
                            firstpage = False

                        End If
                        ' An exception while drawing a member's row is swallowed. Any text already
                        ' drawn for that row stays, and the loop moves on to the next member.
                        Try
                            ' currY is advanced before drawing, so each row is centred 4.5 mm
                            ' below the previous one, or below the header.
                            currY += 4.5 * toMM

                            pdfPage.Canvas.DrawText(users.member(xx).name, fntMid, Nothing, brushBlack, xpos(0), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignVCenter)
                            pdfPage.Canvas.DrawText(users.member(xx).actualname, fntMid, Nothing, brushBlack, xpos(1), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignVCenter)
                            pdfPage.Canvas.DrawText(users.member(xx).usertype, fntMid, Nothing, brushBlack, xpos(2), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignVCenter)

                            ' Under cfr protection, the PIN column always shows a placeholder
                            ' text. Otherwise an empty PIN shows a different placeholder, and a
                            ' non-empty PIN is printed as stored.
                            If users.protectionlevel = classusers.protectionlevels.cfr Then
                                pdfPage.Canvas.DrawText("* " & lang.names(400) & " *", fntMid, Nothing, brushBlack, xpos(3), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignVCenter)
                            Else
                                If users.member(xx).pin = "" Then
                                    pdfPage.Canvas.DrawText("* " & lang.names(401) & " *", fntMid, Nothing, brushBlack, xpos(3), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignVCenter)
                                Else
                                    pdfPage.Canvas.DrawText(users.member(xx).pin, fntMid, Nothing, brushBlack, xpos(3), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignVCenter)
                                End If
                            End If

                            ' The login method column defaults to lang.values(7) and switches to
                            ' lang.values(80) when the member has a non-empty tagid.
                            title = lang.values(7)
                            If users.member(xx).tagid <> "" Then
                                title = lang.values(80)
                            End If

                            pdfPage.Canvas.DrawText(title, fntMid, Nothing, brushBlack, xpos(4), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignVCenter)
                            ' The active value is added to 2 as an index into lang.values. For
                            ' example, an active value of 0 selects values(2).
                            pdfPage.Canvas.DrawText(lang.values(2 + users.member(xx).active), fntMid, Nothing, brushBlack, xpos(5), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignVCenter)
                            pdfPage.Canvas.DrawText(users.member(xx).dob.ToString(config.datetime.currentdateformat() + " HH:mm:ss"), fntMid, Nothing, brushBlack, xpos(6), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignVCenter)
                            pdfPage.Canvas.DrawText(users.member(xx).lastpinchange.ToString(config.datetime.currentdateformat() + " HH:mm:ss"), fntMid, Nothing, brushBlack, xpos(7), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignVCenter)

                            ' A lockout of 0 means no member is shown as locked. With a lockout of
                            ' 3, a member with 3 failed logins shows values(3), and any lower
                            ' count shows values(2).
                            If users.userlockout > 0 And users.member(xx).failedlogin >= users.userlockout Then
                                pdfPage.Canvas.DrawText(lang.values(3), fntMid, Nothing, brushBlack, xpos(8), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignVCenter)

                            Else
                                pdfPage.Canvas.DrawText(lang.values(2), fntMid, Nothing, brushBlack, xpos(8), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignVCenter)
                            End If

                        Catch ex As Exception
                        End Try
                    Next

                    ' Footers are drawn only after all rows, because the total page count is known
                    ' only then.
                    currY = 200 * toMM

                    ' Each page gets a rule 2.5 mm above the footer line, the print time on the
                    ' left, the filename in the centre and "page n of total" on the right.
                    For xx = 1 To pdfDoc.Pages.Count
                        pdfDoc.Pages(xx - 1).Canvas.DrawLine(penBlack, pageLeftMargin, currY - (2.5 * toMM), pdfPage.Width - pageLeftMargin, currY - (2.5 * toMM))

                        pdfDoc.Pages(xx - 1).Canvas.DrawText(lang.names(392) & " " & printdate.ToString(config.datetime.currentdateformat() + " HH:mm:ss"), fntDate, Nothing, brushBlack, xpos(0), currY, 0, PDFTextAlign.AlignLeft Or PDFTextAlign.AlignBaseline)
                        pdfDoc.Pages(xx - 1).Canvas.DrawText(filename, fntDate, Nothing, brushBlack, pdfPage.Width / 2, currY, 0, PDFTextAlign.AlignHCenter Or PDFTextAlign.AlignBaseline)
                        pdfDoc.Pages(xx - 1).Canvas.DrawText(lang.names(337) & " " & xx.ToString & lang.names(88) & pdfDoc.Pages.Count.ToString, fntDate, Nothing, brushBlack, pdfPage.Width - pageLeftMargin, currY, 0, PDFTextAlign.AlignRight Or PDFTextAlign.AlignBaseline)
                    Next

                    ' The return of outputfinished below is not used, so the function reports True
                    ' once drawing is done.
                    outputuserlist = True

                    outputfinished()

                End If
            End If
        End Function


        ''' <summary>
        ''' Western font types get a PDFFont and all other types get a CJKFont, each with bold and
        ''' italic applied. The result is returned as Object so either kind can be passed to
        ''' DrawText.
        ''' </summary>
        Private Function createpdffont(ByVal fonttype As enumFntType, ByVal fontface As Integer, ByVal fontsize As Single, Optional ByVal bold As Boolean = False, Optional ByVal italic As Boolean = False) As Object
            If fonttype = enumFntType.western Then
                createpdffont = New PDFFont(fontface, fontsize)
                ' The cast is needed because the function's result variable is typed Object, so
                ' Bold and Italic are not reachable without it.
                With CType(createpdffont, PDFFont)
                    .Bold = bold
                    .Italic = italic
                End With
            Else
                createpdffont = New CJKFont(fontface, fontsize)
                With CType(createpdffont, CJKFont)
                    .Bold = bold
                    .Italic = italic
                End With
            End If
        End Function

    End Class


End Module
