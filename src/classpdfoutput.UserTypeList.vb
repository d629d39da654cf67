' Builds a landscape PDF table of user types and their rights, and separately reports whether any
' saved PDFs exist locally. outputusertypelist creates the document through createnewpdf in a
' year/month folder, then draws a header block with the instrument model, serial number and
' location. It then writes one row per user type, showing its name, approval text and eight rights
' flags, starting a new page whenever the rows reach the 200 mm limit. Finally it stamps a footer
' on every page and calls outputfinished. It reads and writes state shared across the partial
' class: filename, path, pdfDoc, pdfPage, currY, the margins and toMM. localfilesavailable
' searches the folders two levels below the PDFs folder for any .pdf file.
Option Strict Off
Option Explicit On

Imports O2S.Components.PDF4NET
Imports O2S.Components.PDF4NET.Graphics
Imports O2S.Components.PDF4NET.Graphics.Fonts
Imports O2S.Components.PDF4NET.Graphics.Shapes
Imports O2S.Components.PDF4NET.PDFFile
Imports System.IO
Imports ADP400.globals

Partial Module colourandconnect

    Partial Class classpdfoutput

        Public Function outputusertypelist(ByVal _filename As String) As Boolean
            Dim startt As Date
            Dim membercount As Long
            Dim i As Integer

            filename = _filename

            startt = Now()
            ' The count is taken from users.member minus three, so a report is produced only when
            ' that collection holds more than three entries. With a Count of 3, membercount is 0
            ' and nothing is written.
            membercount = users.member.Count - 2 - 1

            ' The result defaults to True, so skipping the report because there are too few
            ' entries still counts as success.
            outputusertypelist = True

            If membercount > 0 Then
                Dim sd As Date = Now
                ' The folder comes from today's date, with the year as four digits and the month
                ' as two, so month 3 gives a folder named 03.
                path = "\SDMemory\ADP400\User\\PDFs\" & sd.Year.ToString("0000") & "\" & sd.Month.ToString("00") & "\"

                ' All drawing below runs only if createnewpdf returns True, and that value is then
                ' returned unchanged until the final assignment.
                outputusertypelist = createnewpdf(path, filename, 1)

                'calculate array for lhs rotated integer page
                Dim tab(9) As Integer
                ' Column x positions are given in mm. Name is at 20 and approval at 55, and the
                ' eight rights columns start at 80 and are 25 mm apart. rescaleArrayFromMM
                ' converts them in place to page units.
                tab(0) = 20
                tab(1) = 55
                tab(2) = 80
                tab(3) = 105
                tab(4) = 130
                tab(5) = 155
                tab(6) = 180
                tab(7) = 205
                tab(8) = 230
                tab(9) = 255

                'rescale array based on mm conversion factor
                rescaleArrayFromMM(tab)
                Dim iendy As Double
                Dim istarty As Double
                Dim pass As Integer
                Dim firstpage As Boolean

                If outputusertypelist Then

                    currY = pageTopMargin

                    'file header
                    Dim fntH As Object = createpdffont(fntNormalType, fntNormalFace, 13, False, False)
                    Dim fntH2 As Object = createpdffont(fntNormalType, fntNormalFace, 8, False, False)
                    Dim fntCouH As Object = createpdffont(fntNormalType, fntNormalFace, 8, True, False)
                    Dim fntFooter As Object = createpdffont(fntNormalType, fntNormalFace, 6.5, False, True)
                    Dim backBrush As New PDFBrush(New PDFRgbColor(204, 255, 204))
                    Dim backBrushDark As New PDFBrush(New PDFRgbColor(128, 128, 128))

                    Dim alternate As Byte = 0

                    pdfPage.Canvas.DrawText(lang.names(399), fntH, Nothing, brushBlack, pdfPage.Width / 2, currY, 0, PDFTextAlign.MiddleCenter)
                    pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + 1.5 * toMM, pdfPage.Width - (pageLeftMargin), currY + 1.5 * toMM)
                    currY = currY + pageLineSpacing
                    currY = currY + pageLineSpacing

                    'save the y coord of the top of the list so we can draw the lines
                    istarty = currY
                    ' iendy sits 2.25 mm above the current text row, so the first rule is drawn
                    ' just above the model row.
                    iendy = currY - (2.25 * toMM)
                    'draw first line & print column headings
                    pdfPage.Canvas.DrawLine(penBlack, tab(0), iendy, tab(3), iendy)
                    pdfPage.Canvas.DrawText(lang.names(388), fntCouH, Nothing, brushBlack, tab(0), currY, 0, PDFTextAlign.TopLeft)

                    pdfPage.Canvas.DrawText(instrument.model, fntH2, Nothing, brushBlack, tab(1), currY, 0, PDFTextAlign.TopLeft)

                    ' Each header row gets a rule 2.25 mm below its text, and then currY moves
                    ' down 4.5 mm to the next row.
                    pdfPage.Canvas.DrawLine(penBlack, tab(0), currY + (2.25 * toMM), tab(3), currY + (2.25 * toMM))
                    currY = currY + (4.5 * toMM)

                    pdfPage.Canvas.DrawText(trimendofstring(lang.dialogs(352), 1), fntCouH, Nothing, brushBlack, tab(0), currY, 0, PDFTextAlign.TopLeft)

                    pdfPage.Canvas.DrawText(instrument.serialno, fntH2, Nothing, brushBlack, tab(1), currY, 0, PDFTextAlign.TopLeft)

                    pdfPage.Canvas.DrawLine(penBlack, tab(0), currY + (2.25 * toMM), tab(3), currY + (2.25 * toMM))
                    currY = currY + (4.5 * toMM)

                    pdfPage.Canvas.DrawText(lang.names(389), fntCouH, Nothing, brushBlack, tab(0), currY, 0, PDFTextAlign.TopLeft)

                    pdfPage.Canvas.DrawText(config.glp.instrlocation, fntH2, Nothing, brushBlack, tab(1), currY, 0, PDFTextAlign.TopLeft)

                    pdfPage.Canvas.DrawLine(penBlack, tab(0), currY + (2.1 * toMM), tab(3), currY + (2.1 * toMM))
                    Dim linesy As Double 'y coord to draw lines for column calcs.
                    linesy = currY


                    ' These two 4.2 mm steps, plus the 4.5 mm step below, leave a gap between the
                    ' header block and the table headings. The headings are drawn bottom-aligned
                    ' on currY.
                    currY = currY + (4.2 * toMM)
                    currY = currY + (4.2 * toMM)


                    iendy = currY - (2.25 * toMM)
                    Dim pagewidth As Integer = 31
                    Dim namewidth As Integer = 39

                    currY = currY + (4.5 * toMM)
                    firstpage = True
                    pass = 1
                    ' Indexing starts at 2, so the first two user types are never listed.
                    For i = 2 To users.usertype.Count - 1

                        ' firstpage forces headings on the first pass. After that, a break happens
                        ' when the space for (2 + alternate) more rows would pass 200 mm. Since
                        ' alternate stays 0, this needs 9 mm of room: a currY of 195 mm gives 204
                        ' mm, which triggers a new page.
                        If firstpage Or (currY + ((2 + alternate) * (4.5 * toMM))) > 200 * toMM Then

                            If Not firstpage Then
                                ' Each new page is A4 landscape and currY restarts at the top
                                ' margin, so the column headings are repeated. pass only counts
                                ' pages.
                                pdfPage = pdfDoc.AddPage
                                pdfPage.Size = PDFPageSize.A4
                                pdfPage.Orientation = PDFPageOrientation.Landscape
                                currY = pageTopMargin
                                pass = pass + 1

                            End If

                            'print column headings
                            pdfPage.Canvas.DrawText(trimendofstring(lang.names(76), 1), fntCouH, Nothing, brushBlack, tab(0), currY, 0, PDFTextAlign.BottomLeft)
                            pdfPage.Canvas.DrawText(lang.names(402), fntCouH, Nothing, brushBlack, tab(1), currY, 0, PDFTextAlign.BottomLeft)
                            pdfPage.Canvas.DrawText(lang.keyrefs(4), fntCouH, Nothing, brushBlack, tab(2), currY, 0, PDFTextAlign.BottomLeft)
                            pdfPage.Canvas.DrawText(lang.names(403), fntCouH, Nothing, brushBlack, tab(3), currY, 0, PDFTextAlign.BottomLeft)

                            pdfPage.Canvas.DrawText(lang.names(404), fntCouH, Nothing, brushBlack, tab(4), currY, 0, PDFTextAlign.BottomLeft)
                            pdfPage.Canvas.DrawText(lang.names(6), fntCouH, Nothing, brushBlack, tab(5), currY, 0, PDFTextAlign.BottomLeft)

                            pdfPage.Canvas.DrawText(lang.names(247), fntCouH, Nothing, brushBlack, tab(6), currY, 0, PDFTextAlign.BottomLeft)
                            pdfPage.Canvas.DrawText(lang.names(278), fntCouH, Nothing, brushBlack, tab(7), currY, 0, PDFTextAlign.BottomLeft)
                            pdfPage.Canvas.DrawText(lang.names(3), fntCouH, Nothing, brushBlack, tab(8), currY, 0, PDFTextAlign.BottomLeft)
                            pdfPage.Canvas.DrawText(lang.names(279), fntCouH, Nothing, brushBlack, tab(9), currY, 0, PDFTextAlign.BottomLeft)

                            ' The rule under the headings spans the full width between the
                            ' margins.
                            pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * toMM), pdfPage.Width - (pageLeftMargin), currY + (1.5 * toMM))

                            firstpage = False
                        End If
                        ' Any exception while drawing a row is swallowed, which leaves that row
                        ' partly drawn. currY is advanced first, so later rows still keep their
                        ' spacing.
                        Try

                            currY = currY + (4.5 * toMM)

                            pdfPage.Canvas.DrawText(users.usertype(i).name, fntH2, Nothing, brushBlack, tab(0), currY, 0, PDFTextAlign.TopLeft)

                            pdfPage.Canvas.DrawText(users.usertype(i).approvalstring(), fntH2, Nothing, brushBlack, tab(1), currY, 0, PDFTextAlign.TopLeft)

                            For j2 As Integer = 0 To 7
                                Dim _text As String = lang.values(2)

                                ' Bit j2 of rights selects the text for column tab(2 + j2). For
                                ' example, rights 5 (binary 101) shows lang.values(3) in the first
                                ' and third rights columns and lang.values(2) in the other six.
                                If (CLng(users.usertype(i).rights) And (CLng(2) ^ j2)) Then
                                    _text = lang.values(3)
                                End If
                                pdfPage.Canvas.DrawText(_text, fntH2, Nothing, brushBlack, tab(2 + j2), currY, 0, PDFTextAlign.TopLeft)

                            Next
                        Catch ex As Exception

                        End Try
                    Next

                    ' The footer is placed at a fixed 200 mm on every page, with a rule 2.5 mm
                    ' above it. The left side shows the start time in the configured date format,
                    ' the centre shows the file name, and the right side shows page p of the
                    ' total. Pages are indexed from zero, hence p - 1.
                    currY = 200 * toMM
                    For p As Integer = 1 To pdfDoc.Pages.Count
                        pdfDoc.Pages(p - 1).Canvas.DrawLine(penBlack, pageLeftMargin, currY - (2.5 * toMM), pdfPage.Width - (pageLeftMargin), currY - (2.5 * toMM))
                        pdfDoc.Pages(p - 1).Canvas.DrawText(lang.names(392) & " " & startt.ToString(config.datetime.currentdateformat() & " HH:mm:ss"), fntFooter, Nothing, brushBlack, tab(0), currY, 0, PDFTextAlign.BottomLeft)
                        pdfDoc.Pages(p - 1).Canvas.DrawText(filename, fntFooter, Nothing, brushBlack, pdfPage.Width / 2, currY, 0, PDFTextAlign.BottomCenter)

                        pdfDoc.Pages(p - 1).Canvas.DrawText(lang.names(337) & " " & p.ToString & lang.names(88) & pdfDoc.Pages.Count.ToString, fntFooter, Nothing, brushBlack, pdfPage.Width - pageLeftMargin, currY, 0, PDFTextAlign.BottomRight)

                    Next

                    outputusertypelist = True
                    ' outputfinished is reached only when the PDF was created and drawn.
                    outputfinished()

                End If
            End If

        End Function

        Public Function localfilesavailable() As Boolean
            'check local copy versions of pdfs are available when in offline mode (only coded for user types at present, no blueprints)
            Dim dir As New DirectoryInfo("\SDMemory\ADP400\User\")
            ' The User folder is created if it is missing, so later saves have a parent folder.
            If Not dir.Exists Then
                dir.Create()
            End If

            Dim dirs() As DirectoryInfo
            Dim subdirs() As DirectoryInfo
            Dim filel() As FileInfo

            localfilesavailable = False
            ' Only files matching PDFs\<year>\<month>\*.pdf are counted; PDFs placed directly in
            ' the PDFs folder or in a year folder are ignored.
            If System.IO.Directory.Exists("\SDMemory\ADP400\User\PDFs") Then
                dir = New DirectoryInfo("\SDMemory\ADP400\User\PDFs")
                dirs = dir.GetDirectories
                For i As Integer = 0 To dirs.Length - 1
                    subdirs = dirs(i).GetDirectories
                    For ii As Integer = 0 To subdirs.Length - 1
                        filel = subdirs(ii).GetFiles("*.pdf")
                        If filel.Length > 0 Then
                            localfilesavailable = True

                            ' This leaves only the month loop, and the check below then leaves the
                            ' year loop as soon as one file has been found.
                            Exit For
                        End If
                    Next
                    If localfilesavailable Then
                        Exit For
                    End If
                Next
            End If

        End Function

    End Class

End Module
