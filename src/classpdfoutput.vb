Imports O2S.Components.PDF4NET
Imports O2S.Components.PDF4NET.Graphics
Imports O2S.Components.PDF4NET.Graphics.Fonts

Partial Module colourandconnect
    Partial Class classpdfoutput
        ''' <summary>
        ''' The document and its page, both replaced by each createnewpdf call and drawn on by the
        ''' output methods.
        ''' </summary>
        Dim pdfDoc As PDFDocument
        Dim pdfPage As PDFPage

        'conversion factor to pdf default units (1/72in) = 1pt to mm
        Public toMM As Single = 2.834646
        ' pdf A4 size = 595 pt = 210 mm  - A4 landscape 842 * 595 
        'A4 size = 595 pt x 841 pt - = 210 mm * 297.028 mm 
        Public pageWidth As Single = 210 * toMM
        ''' <summary>
        ''' Field initializers run in declaration order, so toMM must stay declared above these
        ''' sizes; 210 mm times 2.834646 gives about 595.3 pt wide and 297 mm about 841.9 pt high.
        ''' createnewpdf overwrites both for the chosen orientation.
        ''' </summary>
        Public pageHeight As Single = 297 * toMM

        'basic page tab alignments
        Public pageLeftMargin As Single = 20 * toMM
        ''' <summary>
        ''' Every margin and spacing is millimetres times toMM, so the 20 mm margin is about 56.7 pt
        ''' and one 6 mm line step about 17 pt.
        ''' </summary>
        Public pageLineSpacing As Single = 6 * toMM 'based on 11 pt textsize
        Public pageTopMargin As Single = 20 * toMM

        ''' <summary>
        ''' Portrait tab stops in mm: A sits halfway between the left margin and the centre, 20 +
        ''' (105 - 20) / 2 = 62.5; B is the centre, 105; C mirrors A in the right half, 147.5.
        ''' createnewpdf recomputes these whenever the page width changes.
        ''' </summary>
        Public pageTabAPos As Single = pageLeftMargin + (pageWidth / 2 - pageLeftMargin) / 2
        Public pageTabBPos As Single = pageWidth / 2
        Public pageTabCPos As Single = pageTabBPos + (pageWidth / 2 - pageLeftMargin) / 2


        ''' <summary>
        ''' D and E split the span from A to the right margin into fifths and sit at three and four
        ''' fifths: in portrait 62.5 + 127.5 * 3 / 5 = 139 mm and 62.5 + 127.5 * 4 / 5 = 164.5 mm,
        ''' so D lies left of C.
        ''' </summary>
        Public pageTabDPos As Single = pageTabAPos + (pageWidth - pageTabAPos - pageLeftMargin) / 5 * 3
        Public pageTabEPos As Single = pageTabAPos + (pageWidth - pageTabAPos - pageLeftMargin) / 5 * 4

        ''' <summary>
        ''' Font settings start as western face 3 at 11 pt; createnewpdf replaces type, face and
        ''' size from the loaded language before building the font objects.
        ''' </summary>
        Private fntNormalType As enumFntType = enumFntType.western
        Private fntNormalFace As Integer = 3  'arial
        Private fntNormalSize As Integer = 11 '11 pt - english and some other western languages
        Private fntSmallSize As Integer = 9 '9 pt small text

        ''' <summary>
        ''' These stay Nothing until createnewpdf first builds them, so drawing must not start
        ''' before that call.
        ''' </summary>
        Private fntSmall As PDFFontBase
        Private fntNormal As PDFFontBase
        Private fntNormalBold As PDFFontBase
        Private fntNormalNonProp As PDFFontBase ' this is used for drawing fixed width text to ensure alignment of columns (used in silt analysis)
        Private brushBlack As PDFBrush = New PDFBrush(New PDFRgbColor(0, 0, 0))
        Private penBlack As PDFPen = New PDFPen(New PDFRgbColor(0, 0, 0), 0.5)

        ''' <summary>
        ''' Running vertical position in points from the page top; outputheader resets it to the top
        ''' margin and each drawn row advances it.
        ''' </summary>
        Public currY As Single = pageTopMargin

        ''' <summary>
        ''' createnewpdf fills both; filename keeps its earlier value when a call passes no new
        ''' name.
        ''' </summary>
        Public path, filename As String

        ''' <summary>
        ''' createnewpdf refuses to start a document once the target folder already holds this many
        ''' files of any kind.
        ''' </summary>
        Public Const MAXFILES As Integer = 999

        '#######################################################################################################################################################
        'return a proposed filename based on the given date/time and the batch name
        '#######################################################################################################################################################
        Function createfilename(ByVal _datenum As Date, ByVal batch As String) As String
            ' This local shadows the class field filename, so the field is not changed here.
            Dim filename As String = ""
            Dim replacechars() As String = {"<", ">", "/", "\", "|", "?", "*", Chr(34), ":"}

            'create new file in output folder
            filename = globals.instrument.serialno & "_" & _datenum.ToString("yyMMdd_HHmmss")
            ' Only when batch use is on is the batch name appended and the whole name, serial
            ' number included, cleaned: each character not allowed in a file name becomes #, so
            ' batch lot/7 yields a name ending _lot#7.pdf.
            If globals.config.glp.batch > 0 Then
                filename += "_" & batch
                For Each character As String In replacechars
                    If filename.Contains(character) Then filename = filename.Replace(character, "#")
                Next
            End If
            filename &= ".pdf"

            createfilename = filename
        End Function

        '#######################################################################################################################################################
        ' create a new document and page
        '#######################################################################################################################################################
        Function createnewpdf(Optional ByVal _path As String = "", Optional ByVal _filename As String = "", Optional ByVal _orientation As Integer = 0) As Boolean

            ' Starts as True and is cleared by the folder or file-count checks; the document is
            ' built only while it stays True.
            createnewpdf = True

            ' Static keeps the language the fonts were last built for between calls, so fonts are
            ' rebuilt only when the loaded language changes; on the first call it is empty and the
            ' fonts get built.
            Static customlang As String = ""
            Dim files As String()


            ' Any orientation other than 0 gives landscape. The tab stops below depend on
            ' pageWidth and are recomputed; in landscape the centre tab B moves to 148.5 mm.
            If _orientation = 0 Then
                'A4 portrait
                pageWidth = 210 * toMM
                pageHeight = 297 * toMM
            Else
                'A4 landscape
                pageWidth = 297 * toMM
                pageHeight = 210 * toMM
            End If

            pageTabAPos = pageLeftMargin + (pageWidth / 2 - pageLeftMargin) / 2
            pageTabBPos = pageWidth / 2
            pageTabCPos = pageTabBPos + (pageWidth / 2 - pageLeftMargin) / 2
            pageTabDPos = pageTabAPos + (pageWidth - pageTabAPos - pageLeftMargin) / 5 * 3
            pageTabEPos = pageTabAPos + (pageWidth - pageTabAPos - pageLeftMargin) / 5 * 4

            If Not customlang = globals.lang.loaded.ToLower Then
                'configure fonts for chinese/japanese etc
                If globals.lang.loaded.ToLower = "chinese" And Not customlang = "chinese" Then
                    ' Chinese, Japanese, Korean and Russian select a CJK font with the face and
                    ' size listed per branch; any other language falls through to western Arial at
                    ' 11 pt.
                    fntNormalType = enumFntType.cjk
                    fntNormalFace = CJKFontFace.SimplifiedChinese
                    fntNormalSize = 11
                ElseIf globals.lang.loaded.ToLower = "japanese" And Not customlang = "japanese" Then
                    fntNormalType = enumFntType.cjk
                    fntNormalFace = CJKFontFace.SimplifiedChinese
                    fntNormalSize = 11
                ElseIf globals.lang.loaded.ToLower = "korean" And Not customlang = "korean" Then
                    fntNormalType = enumFntType.cjk
                    fntNormalFace = CJKFontFace.Korean
                    fntNormalSize = 11
                ElseIf globals.lang.loaded.ToLower = "russian" And Not customlang = "russian" Then
                    fntNormalType = enumFntType.cjk
                    fntNormalFace = CJKFontFace.Korean
                    fntNormalSize = 8
                ElseIf Not globals.lang.loaded.ToLower = customlang Then
                    'use a standard western text face for all other languages
                    fntNormalType = enumFntType.western
                    fntNormalFace = PDFFontFace.Arial
                    fntNormalSize = 11
                End If

                'create the font
                If fntNormalType = enumFntType.western Then
                    ' Bold is a property of the font object, so the bold variant is a separate
                    ' instance with Bold set; the small font uses fntSmallSize, 9 pt, whatever the
                    ' language.
                    fntNormal = New PDFFont(fntNormalFace, fntNormalSize)
                    fntNormalBold = New PDFFont(fntNormalFace, fntNormalSize)
                    fntSmall = New PDFFont(fntNormalFace, fntSmallSize)
                    With CType(fntNormalBold, PDFFont)
                        .Bold = True
                    End With
                Else
                    fntNormal = New CJKFont(fntNormalFace, fntNormalSize)
                    fntNormalBold = New CJKFont(fntNormalFace, fntNormalSize)
                    fntSmall = New CJKFont(fntNormalFace, fntSmallSize)
                    With CType(fntNormalBold, CJKFont)
                        .Bold = True
                    End With
                End If
                ' Recorded only after the fonts are built, so a later call with the same language
                ' skips this whole block.
                customlang = globals.lang.loaded.ToLower
            End If


            'create folder if required
            If _path <> "" Then
                ' An empty _path falls back to the shared User folder.
                path = _path
            Else
                path = "\SDMemory\ADP400\User\" 'use same folder for all PDF outputs
            End If
            If Not _filename = "" Then filename = _filename

            ' The folder is checked again after CreateDirectory so that a failed create shows a
            ' dialog and returns False before anything is written.
            If Not IO.Directory.Exists(path) Then
                IO.Directory.CreateDirectory(path)
                If Not IO.Directory.Exists(path) Then
                    msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(345, 1), lang.keyrefsmuli(1, 0, 0, 0), 3, False, False, False, False, False, False, False)
                    createnewpdf = False
                    Exit Function
                End If
            End If

            'if more than maximum allowed 999 files in pdf directory then dont create any more
            files = IO.Directory.GetFiles(path)
            ' At the limit a dialog is shown and the result becomes False; the function carries
            ' on, but the If below then skips building the document.
            If files.Length >= MAXFILES Then
                'signal error message to user; data not saved!
                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(347, 3), lang.keyrefsmuli(1, 0, 0, 0), 3, False, False, False, False, False, False, False)
                createnewpdf = False
            End If


            If createnewpdf Then
                'create new document (closes old insance of document if required)
                pdfDoc = New PDFDocument()
                'add a new page and set it to a4 size and alignment
                pdfPage = pdfDoc.AddPage()
                ' Size is set to A4 and orientation to the passed value, matching the pageWidth
                ' and pageHeight chosen above.
                pdfPage.Size = PDFPageSize.PDFPageA4
                pdfPage.Orientation = _orientation

                'Configure the security for PDF4Compact
                pdfDoc.SecurityManager = New O2S.Components.PDF4NET.Security.PDFSecurityManager()
                'Set the algorithm to RC4
                pdfDoc.SecurityManager.EncryptionAlgorithm = O2S.Components.PDF4NET.Security.EncryptionAlgorithm.RC4
                'Set the key size to 128 bits
                pdfDoc.SecurityManager.KeySize = O2S.Components.PDF4NET.Security.EncryptionKeySize.Bits128
                'Set the open document password.
                pdfDoc.SecurityManager.UserPassword = System.Text.Encoding.ASCII.GetBytes("")
                'The owner password can be used to edit the document
                Dim ownerbytes(15) As Byte
                ' The owner password comes from 16 random bytes in Base64, which is 24 ASCII
                ' characters; it is made anew for each document and not stored, while the empty
                ' user password lets the file open without a prompt under the permissions set
                ' below.
                Dim rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
                rng.GetBytes(ownerbytes)
                pdfDoc.SecurityManager.OwnerPassword = System.Text.Encoding.ASCII.GetBytes(Convert.ToBase64String(ownerbytes))
                'Set the required rights
                pdfDoc.SecurityManager.AllowPrint = True
                pdfDoc.SecurityManager.FullQualityPrint = True
                pdfDoc.SecurityManager.AllowModifyDocument = False
                pdfDoc.SecurityManager.AllowExtractContent = True
                pdfDoc.SecurityManager.AllowInteractiveEdit = True
                pdfDoc.SecurityManager.AllowFormsFill = False
                pdfDoc.SecurityManager.AllowAccessibilityExtractContent = True
                pdfDoc.SecurityManager.AllowAssembleDocument = True

                ' Create the document information
                Dim documentInfo As PDFDocumentInformation = New PDFDocumentInformation()
                ' Author joins the instrument serial number with the name of the logged-in user,
                ' looked up by the users.loggedin index.
                documentInfo.Creator = instrument.model
                documentInfo.Author = instrument.serialno & " " & users.member(users.loggedin).name
                documentInfo.Producer = "Example Instruments"
                ' Assign the document information
                pdfDoc.DocumentInformation = documentInfo
            End If
        End Function

        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'create a pdf with one result
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Function createsingle(ByRef result As optics.classresult, Optional ByVal _path As String = "", Optional ByVal _filename As String = "") As Boolean
            ' With no path given, results are filed by the result's own date into year and month
            ' folders, the month padded to two digits, so month 3 gives a folder named 03.
            If _path = "" Then
                _path = "\SDMemory\ADP400\User\PDFs\" & result.datenum.Year.ToString("0000") & "\" & result.datenum.Month.ToString("00") & "\"
            End If

            ' Nothing is drawn unless the document was created; the output steps then run in a
            ' fixed order, header and read info first, then the result, footer and outputfinished.
            createsingle = createnewpdf(_path, _filename)
            If createsingle Then
                outputheader(result)
                outputreadinfo(result, False)
                outputsingleresult(result)
                outputfooter(0)
                outputfinished()
            End If

            Return createsingle
        End Function

        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'create a pdf header for multiple results
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Function multiheader(ByRef result As optics.classresult) As Boolean
            ' Same year and month folder as createsingle, but no file name is passed, so the
            ' filename field keeps whatever it held before.
            Dim npath As String = "\SDMemory\ADP400\User\PDFs\" & result.datenum.Year.ToString("0000") & "\" & result.datenum.Month.ToString("00") & "\"
            multiheader = createnewpdf(npath)
            ' Only the header and read info are drawn; unlike createsingle it calls neither
            ' outputfooter nor outputfinished, leaving the document open for further drawing.
            If multiheader Then
                outputheader(result)
                outputreadinfo(result, False)
            End If
        End Function

        Private Function headerbitmap() As Bitmap
            ' A custom logo file takes precedence over the built-in resource; reading all bytes
            ' into a MemoryStream means the file itself is not held open while the bitmap is in
            ' use.
            If IO.File.Exists("\SDMemory\ADP400\User\Customisation\headerlogo.bmp") Then
                Return New Bitmap(New IO.MemoryStream(IO.File.ReadAllBytes("\SDMemory\ADP400\User\Customisation\headerlogo.bmp")))
            Else
                Return My.Resources.bm_defaultheaderlogo
            End If
        End Function

        ''' <summary>
        ''' Draws the header from the top margin: the model and optional location beside a
        ''' right-aligned logo, the report title with any overdue marker and underline, then serial
        ''' number and software version on tab stops, leaving currY one blank line below.
        ''' result.software is read even when resultavailable is False, so result must still be set.
        ''' </summary>
        Function outputheader(ByRef result As optics.classresult, Optional ByVal resultavailable As Boolean = True) As Boolean
            ':     create the header part of a PDF documents

            Dim l As String = ""

            'reset y position for new page
            currY = pageTopMargin

            'add the instrument model and location near to logo
            If Not globals.config.glp.instrlocation = "-" And globals.config.glp.instrlocation <> "" Then
                ' When a location is set (not empty and not "-") the model goes 7 mm and the
                ' location 13 mm below the top; otherwise the model alone sits at 10 mm.
                pdfPage.Canvas.DrawText(globals.instrument.Model, fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY + 7 * toMM, 0, PDFTextAlign.TopLeft)
                pdfPage.Canvas.DrawText(globals.config.glp.instrlocation, fntNormal, Nothing, brushBlack, pageLeftMargin, currY + 13 * toMM, 0, PDFTextAlign.TopLeft)
            Else
                pdfPage.Canvas.DrawText(globals.instrument.Model, fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY + 10 * toMM, 0, PDFTextAlign.TopLeft)
            End If

            'add bitmap logo
            Dim imageLogo = New Shapes.PDFImage(headerbitmap)
            ' The logo is 47 mm wide with its right edge on the right margin; in portrait its left
            ' edge is at 210 - 47 - 20 = 143 mm.
            pdfPage.Canvas.DrawImage(imageLogo, pageWidth - 47 * toMM - pageLeftMargin, currY, 47 * toMM, 1.0, 0)

            ' Moves below the logo band, from the 20 mm margin down to 45 mm.
            currY += 25 * toMM

            'add report type
            l = globals.lang.dialogs(351)
            If resultavailable Then
                ' An overdue service status is read as comma-separated text and needs at least one
                ' comma; the part after the first comma is appended between asterisks, so
                ' overdue,5 days shows *** 5 days ***.
                If result.servicestatus.toLOWER.Contains("overdue") Then
                    Dim subcalstrings() As String = result.servicestatus.Split(",")
                    l &= "  *** " & subcalstrings(1) & " ***"
                End If
            Else
                ' Without a result, the overdue state and the remaining-days text come from the
                ' instrument's own service inspection instead.
                If globals.maintenance.serviceinspection.overdue() Then
                    l &= "  *** " & globals.maintenance.serviceinspection.daysuntilnextdue(False) & " ***"
                End If
            End If
            pdfPage.Canvas.DrawText(l, fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, PDFTextAlign.TopLeft)
            ' The underline runs from margin to margin, 1.5 mm below the title's top edge.
            pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + 1.5 * toMM, pageWidth - pageLeftMargin, currY + 1.5 * toMM)

            currY += pageLineSpacing

            'serial number & software version number
            pdfPage.Canvas.DrawText(globals.lang.dialogs(352), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, PDFTextAlign.TopLeft)
            pdfPage.Canvas.DrawText(globals.instrument.serialno, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, PDFTextAlign.TopLeft)
            pdfPage.Canvas.DrawText(globals.lang.names(406) & ":", fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, PDFTextAlign.TopLeft)
            pdfPage.Canvas.DrawText(result.software, fntNormal, Nothing, brushBlack, pageTabCPos, currY, 0, PDFTextAlign.TopLeft)

            ' Two line steps after the serial row leave one empty line, 12 mm in all, before
            ' whatever is drawn next.
            currY += pageLineSpacing

            'next line
            currY += pageLineSpacing

        End Function


    End Class
End Module
