' Renders the single-measurement screen into the off-screen bitmap bmmeasbuff and then copies it
' onto the form's Graphics. drawMeasDisp is the entry point. It opens gmeasbuff on the bitmap,
' then draws one of three pages: an animated auto-zero wait page, an animated stabilising page, or
' a result page chosen from the sensor's scale equation. Result pages decode a flag string from
' formatmeasurement that sets the background, the digit colour and a limit strike-through. They
' draw digits with draw7seg and list extra fields through drawMeasDispData. Result and stabilising
' pages finish with drawMeasDispCommonItems and a blit. Every page draws into the shared
' gmeasbuff, so drawMeasDisp must run first to create it.
Imports System.Text
Imports ADP400.tec
Imports ADP400.optics
Imports ADP400.alarms
Imports ADP400.files
Imports ADP400.polsensor
Imports ADP400.teccontrol

Partial Public Class frmMeasurementDisplay
    Inherits System.Windows.Forms.Form

#Region "Vars"
#End Region

#Region "SingularMeasurement"

#Region "Display"

    'purpose: to decide which screen to draw
    Public Sub drawMeasDisp(ByRef g As Graphics, Optional ByVal _redrawheader As Boolean = True)
        Dim sensor As Integer
        gmeasbuff = Graphics.FromImage(bmmeasbuff) 'the std and stabilising draws dispose it
        ' When _redrawheader is False, only the measurement area is repainted and the header is
        ' left as it was.
        If _redrawheader Then redrawheader()

        ' No result is shown until auto-zero reaches the apply state. The wait page is skipped
        ' while ondisplay is 2, and the progress bar is updated with a fixed 90 on every pass.
        If autozero <> enumAutoZeroPol.apply Then
            If Not ondisplay = 2 Then Call drawMeasAutoCalibWait(g)
            globals.drawPolBufBar(90, BsVertProgressBar1) 'TESTING
        Else
            If result.saved = optics.enumsaved.stabilising Then
                drawMeasDispStabilising(g)
            Else
                ' From readingzeroed onwards the layout follows the method stored in the result,
                ' not the currently selected method, so the page matches the method that produced
                ' the reading.
                If result.saved >= optics.enumsaved.readingzeroed Then
                    sensor = result.method.scaleequation
                Else
                    sensor = globals.methods.selectedmethod.scaleequation
                End If
                ' Each known sensor gets the split layout with a side column. Any other scale
                ' equation falls back to the full-width drawMeasDispStd.
                Select Case sensor
                    Case settings.PolSensors.sr
                        drawMeasDisp_SR(g)
                    Case settings.PolSensors.con
                        drawMeasDisp_CON(g)
                    Case settings.PolSensors.pu
                        drawMeasDisp_PU(g)
                    Case settings.PolSensors.pi
                        drawMeasDisp_PI(g)
                    Case settings.PolSensors.pc
                        drawMeasDisp_PC(g)
                    Case settings.PolSensors.srm
                        drawMeasDisp_SRM(g)
                    Case Else
                        drawMeasDispStd(g)
                End Select
            End If
            ' Marks a measurement page as shown. Only the value 2 suppresses the wait page above.
            ondisplay = 3
        End If
    End Sub

    ''' <summary>
    ''' Draws one frame of the auto-zero wait animation, a title, a divider and a hint that depends
    ''' on the peltier setting, then blits the buffer. Each call advances the animation by one
    ''' frame.
    ''' </summary>
    Public Sub drawMeasAutoCalibWait(ByRef g As Graphics)
        Const step1 As Integer = 80
        Dim strSource As Rectangle
        Dim strDest As Rectangle

        Dim strfmt As New StringFormat(StringFormatFlags.NoClip)
        Dim size As SizeF
        Dim rectf As RectangleF
        ' The width test below uses the joined dialogs 112 and 113 text. The rectangle is two text
        ' lines high so a wrapped title fits.
        size = g.MeasureString(lang.dialogs(112) & lang.dialogs(113), stdfontbold)
        rectf = New RectangleF(121, 102 - footerheight + 4, 322, size.Height * 2)

        gmeasbuff.Clear(backgroundcolour)

        ' Static, so the frame index survives between calls. With 80-pixel frames the sprite strip
        ' is read at x = 0, 80, … 560 and wraps after 8 frames.
        Static countup As Integer = 0

        strSource = New Rectangle(step1 * countup, 0, step1, step1)
        strDest = New Rectangle(18, 90 - footerheight + 4, step1, step1)
        gmeasbuff.DrawImage(My.Resources.bm_largerwhiteongrey, strDest, strSource, GraphicsUnit.Pixel)

        countup = countup + 1
        If countup > 7 Then countup = 0
        ' A title wider than the 322-pixel box will wrap, so the box moves up by one line height
        ' to make room for the second line.
        If size.Width > rectf.Width Then rectf.Y -= size.Height
        gmeasbuff.DrawString(lang.dialogsnext(112, 1), stdfontbold, stdbrushblack, rectf, strfmt)

        gmeasbuff.DrawLine(stdpen, 117, 130 - footerheight + 4, 434, 130 - footerheight + 4)

        Dim text As String
        If instrument.usepeltier Then
            text = lang.dialogsnext(570, 1)
        Else
            text = lang.dialogsnext(209, 1)
        End If

        size = g.MeasureString(text, stdfont)

        'SKIP LINE IF TO BIG
        If size.Width > rectf.Width And Not text.Contains(" ") Then
            Dim i As New Integer
            i = 1
            Do
                size = g.MeasureString(text.Substring(0, i), stdfont)
                i = i + 1
            Loop Until size.Width > rectf.Width Or i = text.Length
            ' i - 2 steps back over the final increment and the overflowing character. If the
            ' first 10 characters overflow, i ends at 11 and the space goes after 9 characters,
            ' which were measured to fit.
            text = text.Substring(0, i - 2) & " " & text.Substring(i - 2)
        End If

        rectf.Y = 136 - footerheight + 4
        gmeasbuff.DrawString(text, stdfont, stdbrushblack, rectf, strfmt)

        g.DrawImage(bmmeasbuff, 0, footerheight + 4)
    End Sub

    ''' <summary>
    ''' Encodes the current result as three flag characters followed by the display text, read by
    ''' drawMeasDispParaResult and drawMeasDispStd. The flags are: mode M when pol.od is 3 or more,
    ''' else W; limit T when limlo + limhi is positive, else F; digit colour M or B. For example,
    ''' pol.od 4, a positive limit sum, stabstatusvalue(1) and display 12.34 give MTM12.34.
    ''' </summary>
    Private Function formatmeasurement() As String
        Dim text As String

        ' With no reading, or with status stabstatusvalue(0), the fixed placeholder WFB------
        ' means a white background, no strike-through and blue dashes.
        If result.saved <> optics.enumsaved.noreading And result.stabstatus <> stabstatusvalue(0) Then
            If pol.od >= 3 Then
                text = "M"
            Else
                text = "W"
            End If
            If result.limlo + result.limhi > 0 Then
                text = text & "T"
            Else
                text = text & "F"
            End If

            ' Inside this branch stabstatus already differs from stabstatusvalue(0), so M here
            ' comes only from stabstatusvalue(1); every other status gives B.
            If result.stabstatus = stabstatusvalue(0) Or result.stabstatus = stabstatusvalue(1) Then
                text = text & "M"
            Else
                text = text & "B"
            End If

            Dim display As String = ""
            globals.variabledisplay(result.reading, result.numformat, display)
            text = text & display
        Else
            text = "WFB------"
        End If

        Return text

    End Function

    ''' <summary>
    ''' Draws the reading into the left 270x112 panel from the formatmeasurement code. dashdisplay
    ''' forces the placeholder code, so a freshly zeroed reading shows dashes.
    ''' </summary>
    Private Sub drawMeasDispParaResult(ByRef g As Graphics, Optional ByVal dashdisplay As Boolean = False)
        Dim moded As String
        Dim tempBM As Bitmap()
        Dim text As String

        If dashdisplay Then
            text = "WFB------"
        Else
            text = formatmeasurement()
        End If

        Dim whiteBrush As New SolidBrush(Color.White)

        moded = text.Substring(0, 1)
        ' Mode M uses the 7-segment background image; mode W fills the panel white.
        If moded = "M" Then
            g.DrawImage(My.Resources.Res_7_Segment.background, 0, 0)
        Else '"W"
            g.FillRectangle(whiteBrush, 0, 0, 270, 112)
        End If
        whiteBrush.Dispose()


        Dim unitstring As String

        'draw the units
        If moded = "M" Then
            ' The scale name is drawn eight times at one-pixel offsets around (13,4) in stdbrush,
            ' then once in black at the centre, which gives outlined text over the image
            ' background.
            g.DrawString(methods.items(methods.selected).scale, stdsmallfont, stdbrush, 14, 5)
            g.DrawString(methods.items(methods.selected).scale, stdsmallfont, stdbrush, 14, 3)
            g.DrawString(methods.items(methods.selected).scale, stdsmallfont, stdbrush, 12, 5)
            g.DrawString(methods.items(methods.selected).scale, stdsmallfont, stdbrush, 12, 3)
            g.DrawString(methods.items(methods.selected).scale, stdsmallfont, stdbrush, 12, 4)
            g.DrawString(methods.items(methods.selected).scale, stdsmallfont, stdbrush, 13, 3)
            g.DrawString(methods.items(methods.selected).scale, stdsmallfont, stdbrush, 14, 4)
            g.DrawString(methods.items(methods.selected).scale, stdsmallfont, stdbrush, 13, 5)
            g.DrawString(methods.items(methods.selected).scale, stdsmallfont, stdbrushblack, 13, 4)
        Else
            unitstring = methods.items(methods.selected).scale
            g.DrawString(unitstring, stdsmallfont, stdinvbrush, 13, 4)
        End If

        'remove Mode
        text = text.Substring(1)

        ' After the mode flag is removed, the next character is the limit flag and the one after
        ' it is the colour flag; whatever remains is drawn as digits.
        Dim limit As String
        limit = text.Substring(0, 1)
        text = text.Substring(1)

        ' v = value
        If text.Substring(0, 1) = "B" Then ' v=blue 7seg
            text = text.Substring(1)
            If moded = "W" Then
                tempBM = globals.bm7segsmallblueonwhite
            Else
                tempBM = globals.bm7segsmallblueonmid
            End If
        Else ' v=mid 7seg
            text = text.Substring(1)
            If moded = "W" Then
                tempBM = globals.bm7segsmallmidonwhite
            Else
                tempBM = globals.bm7segsmallmidonmid
            End If
        End If
        ' Digits are centred on x = 135, the middle of the 270-pixel panel.
        draw7seg(g, text, 135, 37, tempBM)

        ' check limits
        If limit = "T" Then
            ' The 3-pixel diagonal strike is drawn only when the code says T and the result still
            ' has a positive limit sum. The dash placeholder carries F, so it never gets a strike.
            If result.limlo + result.limhi > 0 Then
                Dim redpen As New Pen(Color.Black, 3)
                g.DrawLine(redpen, 25, 30, 245, 103)
                redpen.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Split layout: the result panel sits on the left. The cleared right column lists the degree,
    ''' eqconsts(3) to four decimals and, when methods are in use, the tube length. Common items
    ''' follow, and the page is blitted below the header.
    ''' </summary>
    Public Sub drawMeasDisp_SR(ByRef g As Graphics)
        Dim value As String = ""
        Dim limit As String = ""

        Dim noof As Integer

        'fill in values depending on reading
        If result.saved = optics.enumsaved.readingzeroed Then
            ' A zeroed reading shows dashes in the panel and zero in the degree field below.
            drawMeasDispParaResult(gmeasbuff, True)
        Else
            drawMeasDispParaResult(gmeasbuff)
        End If

        'remove right side of screen
        gmeasbuff.FillRectangle(stdinvbrush, 270, 0, Me.Width - 270 - 1, 112)

        ' The arrays hold five rows, one more than the four that drawMeasDispData accepts.
        Dim drawncaption(4) As String
        Dim drawnvalue(4) As String

        'draw the 'degree a'
        drawncaption(0) = "°a:"
        ' Degree field: a zeroed reading shows 0 in the method's degree format. A reading whose
        ' status is not stabstatusvalue(0) shows workings.degree. Anything else shows dashes.
        If result.saved = optics.enumsaved.readingzeroed Then
            drawnvalue(0) = CDbl(0).ToString(methods.selectedmethod.returndegaformat)
        ElseIf result.stabstatus <> stabstatusvalue(0) And result.saved <> optics.enumsaved.noreading Then
            drawnvalue(0) = ((workings.degree)).ToString(methods.selectedmethod.returndegaformat)
        Else
            drawnvalue(0) = "------"
        End If

        drawncaption(1) = lang.names(191)
        drawnvalue(1) = result.eqconsts(3).ToString("0.0000")
        ' noof counts the filled rows; drawMeasDispData picks the row spacing from it.
        noof = 2

        If methods.usemethods Then
            noof = 3
            drawncaption(2) = lang.names(189)
            drawnvalue(2) = result.tubelength.ToString("0") & "mm"
        End If

        drawMeasDispData(gmeasbuff, noof, drawncaption, drawnvalue)

        drawMeasDispCommonItems(gmeasbuff)

        ' The headerheight + 4 offset places the page directly below the header.
        g.DrawImage(bmmeasbuff, 0, headerheight + 4)

    End Sub

    ''' <summary>
    ''' Same layout as drawMeasDisp_SR, except the second row shows eqconsts(2) to two decimals
    ''' under lang.names(193).
    ''' </summary>
    Public Sub drawMeasDisp_CON(ByRef g As Graphics)
        Dim value As String = ""
        Dim limit As String = ""

        Dim noof As Integer

        'fill in values depending on reading
        If result.saved = optics.enumsaved.readingzeroed Then
            drawMeasDispParaResult(gmeasbuff, True)
        Else
            drawMeasDispParaResult(gmeasbuff)
        End If

        'remove right side of screen
        gmeasbuff.FillRectangle(stdinvbrush, 270, 0, Me.Width - 270 - 1, 112)

        Dim drawncaption(4) As String
        Dim drawnvalue(4) As String

        'draw the 'degree a'
        drawncaption(0) = "°a:"
        If result.saved = optics.enumsaved.readingzeroed Then
            drawnvalue(0) = CDbl(0).ToString(methods.selectedmethod.returndegaformat)
        ElseIf result.stabstatus <> stabstatusvalue(0) And result.saved <> optics.enumsaved.noreading Then
            drawnvalue(0) = ((workings.degree)).ToString(methods.selectedmethod.returndegaformat)
        Else
            drawnvalue(0) = "------"
        End If

        drawncaption(1) = lang.names(193)
        drawnvalue(1) = result.eqconsts(2).ToString("0.00")
        noof = 2

        If methods.usemethods Then
            noof = 3
            drawncaption(2) = lang.names(189)
            drawnvalue(2) = result.tubelength.ToString("0") & "mm"
        End If

        drawMeasDispData(gmeasbuff, noof, drawncaption, drawnvalue)

        drawMeasDispCommonItems(gmeasbuff)

        g.DrawImage(bmmeasbuff, 0, headerheight + 4)

    End Sub

    ''' <summary>
    ''' Degree-z row from eqconsts(0), an optional POL row, an eqconsts(3) row and an optional tube
    ''' length. noof grows as rows are added and ends between 2 and 4.
    ''' </summary>
    Public Sub drawMeasDisp_PU(ByRef g As Graphics)
        Dim value As String = ""
        Dim limit As String = ""

        Dim noof As Integer

        'fill in values depending on reading
        If result.saved = optics.enumsaved.readingzeroed Then
            drawMeasDispParaResult(gmeasbuff, True)
        Else
            drawMeasDispParaResult(gmeasbuff)
        End If

        'remove right side of screen
        gmeasbuff.FillRectangle(stdinvbrush, 270, 0, Me.Width - 270 - 1, 112)

        Dim drawncaption(4) As String
        Dim drawnvalue(4) As String

        'draw the 'degree z'
        drawncaption(0) = "°z:"
        If result.saved = optics.enumsaved.readingzeroed Then
            drawnvalue(0) = CDbl(0).ToString(methods.selectedmethod.returndegaformat)
        ElseIf result.stabstatus <> stabstatusvalue(0) And result.saved <> optics.enumsaved.noreading Then
            drawnvalue(0) = result.eqconsts(0).ToString("0.00")
        Else
            drawnvalue(0) = "------"
        End If
        ' Rows are appended at index noof, so they stay contiguous whichever optional rows are
        ' present.
        noof = 1

        ' The POL row appears only when the csvequation entry picked by consts(3) of the current
        ' method's scale evaluates to zero. Its value is eqconsts(6) in the result's number
        ' format.
        If CDbl(rfmcollectdata.csvequation(CInt(scales.items(scales.findindex(methods.items(methods.selected).scale, True)).consts(3)))) = 0 Then
            drawncaption(noof) = "POL:"
            globals.variabledisplay(result.eqconsts(6), result.numformat, value)
            drawnvalue(noof) = value
            noof = noof + 1
        End If

        drawncaption(noof) = lang.names(188)
        drawnvalue(noof) = result.eqconsts(3).ToString("0.00")
        noof = noof + 1

        If methods.usemethods Then
            drawncaption(noof) = lang.names(189)
            drawnvalue(noof) = result.tubelength.ToString("0") & "mm"
            noof = noof + 1
        End If

        drawMeasDispData(gmeasbuff, noof, drawncaption, drawnvalue)

        drawMeasDispCommonItems(gmeasbuff)

        g.DrawImage(bmmeasbuff, 0, headerheight + 4)
    End Sub

    ''' <summary>
    ''' Same as drawMeasDisp_SR, except eqconsts(3) is shown to three decimals.
    ''' </summary>
    Public Sub drawMeasDisp_PI(ByRef g As Graphics)
        Dim value As String = ""
        Dim limit As String = ""

        Dim noof As Integer

        'fill in values depending on reading
        If result.saved = optics.enumsaved.readingzeroed Then
            drawMeasDispParaResult(gmeasbuff, True)
        Else
            drawMeasDispParaResult(gmeasbuff)
        End If

        'remove right side of screen
        gmeasbuff.FillRectangle(stdinvbrush, 270, 0, Me.Width - 270 - 1, 112)

        Dim drawncaption(4) As String
        Dim drawnvalue(4) As String

        'draw the 'degree a'
        drawncaption(0) = "°a:"
        If result.saved = optics.enumsaved.readingzeroed Then
            drawnvalue(0) = CDbl(0).ToString(methods.selectedmethod.returndegaformat)
        ElseIf result.stabstatus <> stabstatusvalue(0) And result.saved <> optics.enumsaved.noreading Then
            drawnvalue(0) = ((workings.degree)).ToString(methods.selectedmethod.returndegaformat)
        Else
            drawnvalue(0) = "------"
        End If

        drawncaption(1) = lang.names(191)
        drawnvalue(1) = result.eqconsts(3).ToString("0.000")
        noof = 2

        If methods.usemethods Then
            noof = 3
            drawncaption(2) = lang.names(189)
            drawnvalue(2) = result.tubelength.ToString("0") & "mm"
        End If

        drawMeasDispData(gmeasbuff, noof, drawncaption, drawnvalue)

        drawMeasDispCommonItems(gmeasbuff)

        g.DrawImage(bmmeasbuff, 0, headerheight + 4)
    End Sub

    ''' <summary>
    ''' Like drawMeasDisp_PI, except a live degree field shows eqconsts(0) to two decimals instead
    ''' of workings.degree. A zeroed reading still uses the degree format.
    ''' </summary>
    Public Sub drawMeasDisp_PC(ByRef g As Graphics)
        Dim value As String = ""
        Dim limit As String = ""

        Dim noof As Integer

        'fill in values depending on reading
        If result.saved = optics.enumsaved.readingzeroed Then
            drawMeasDispParaResult(gmeasbuff, True)
        Else
            drawMeasDispParaResult(gmeasbuff)
        End If

        'remove right side of screen
        gmeasbuff.FillRectangle(stdinvbrush, 270, 0, Me.Width - 270 - 1, 112)

        Dim drawncaption(4) As String
        Dim drawnvalue(4) As String

        'draw the 'degree a'
        drawncaption(0) = "°a:"
        If result.saved = optics.enumsaved.readingzeroed Then
            drawnvalue(0) = CDbl(0).ToString(methods.selectedmethod.returndegaformat)
        ElseIf result.stabstatus <> stabstatusvalue(0) And result.saved <> optics.enumsaved.noreading Then
            drawnvalue(0) = result.eqconsts(0).ToString("0.00")
        Else
            drawnvalue(0) = "------"
        End If

        drawncaption(1) = lang.names(191)
        drawnvalue(1) = result.eqconsts(3).ToString("0.000")
        noof = 2

        If methods.usemethods Then
            noof = 3
            drawncaption(2) = lang.names(189)
            drawnvalue(2) = result.tubelength.ToString("0") & "mm"
        End If

        drawMeasDispData(gmeasbuff, noof, drawncaption, drawnvalue)

        drawMeasDispCommonItems(gmeasbuff)

        g.DrawImage(bmmeasbuff, 0, headerheight + 4)
    End Sub

    ''' <summary>
    ''' Adds a third fixed row, eqconsts(4) under lang.names(309), so noof is 3, or 4 with the tube
    ''' length.
    ''' </summary>
    Public Sub drawMeasDisp_SRM(ByRef g As Graphics)
        Dim value As String = ""
        Dim limit As String = ""

        Dim noof As Integer

        'fill in values depending on reading
        If result.saved = optics.enumsaved.readingzeroed Then
            drawMeasDispParaResult(gmeasbuff, True)
        Else
            drawMeasDispParaResult(gmeasbuff)
        End If

        'remove right side of screen
        gmeasbuff.FillRectangle(stdinvbrush, 270, 0, Me.Width - 270 - 1, 112)

        Dim drawncaption(4) As String
        Dim drawnvalue(4) As String

        'draw the 'degree a'
        drawncaption(0) = "°a:"
        If result.saved = optics.enumsaved.readingzeroed Then
            drawnvalue(0) = CDbl(0).ToString(methods.selectedmethod.returndegaformat)
        ElseIf result.stabstatus <> stabstatusvalue(0) And result.saved <> optics.enumsaved.noreading Then
            drawnvalue(0) = workings.degree.ToString(methods.selectedmethod.returndegaformat)
        Else
            drawnvalue(0) = "------"
        End If

        drawncaption(1) = lang.names(191)
        drawnvalue(1) = result.eqconsts(3).ToString("0.0000")

        drawncaption(2) = lang.names(309)
        drawnvalue(2) = result.eqconsts(4).ToString("0.0000")
        noof = 3

        If methods.usemethods Then
            noof = 4
            drawncaption(3) = lang.names(189)
            drawnvalue(3) = result.tubelength.ToString("0") & "mm"
        End If
        drawMeasDispData(gmeasbuff, noof, drawncaption, drawnvalue)

        drawMeasDispCommonItems(gmeasbuff)

        g.DrawImage(bmmeasbuff, 0, headerheight + 4)
    End Sub

    ''' <summary>
    ''' Lays out 2 to 4 caption/value rows in the right column of gmeasbuff; any other count draws
    ''' nothing. y0 and ydy, indexed by noof, give the first row's top and the row pitch. For
    ''' example, noof 3 puts rows at 11, 43 and 75, and noof 4 at 4, 30, 56 and 82.
    ''' </summary>
    Public Sub drawMeasDispData(ByRef g As Graphics, ByRef noof As Integer, ByRef caption() As String, ByRef value() As String)
        If noof < 2 Or noof > 4 Then Exit Sub
        Dim y0() As Integer = {0, 0, 22, 11, 4}
        Dim ydy() As Integer = {0, 0, 40, 32, 26}
        Dim fieldno As Integer
        For fieldno = 0 To noof - 1
            gmeasbuff.DrawString(caption(fieldno), stdfont, stdbrushblack, 285, y0(noof) + (fieldno * ydy(noof)))
            ' Captions start at x = 285. Values are right-aligned in a 93-wide box starting at x =
            ' 343, so they end at 436.
            DrawStringRightAlign(gmeasbuff, value(fieldno), stdfont, stdbrushblack, New RectangleF(342 + 1, y0(noof) + (fieldno * ydy(noof)), 93, 30))
        Next fieldno
    End Sub

    ''' <summary>
    ''' Draws the stabilising page: an animated 60-pixel frame, a title, a status line that depends
    ''' on the stability mode, then common items and the blit. It disposes gmeasbuff at the end, so
    ''' drawMeasDisp must create it again before the next draw.
    ''' </summary>
    Public Sub drawMeasDispStabilising(ByRef g As Graphics)
        Const step1 As Integer = 60
        Dim symbol As String = ""
        Dim text As String = ""
        Dim strSource As Rectangle
        Dim strDest As Rectangle

        ' This frame counter is separate from the one in drawMeasAutoCalibWait. It advances after
        ' drawing, so the first call shows frame 0.
        Static countup As Integer = 0

        Dim sb As New StringBuilder
        gmeasbuff.FillRectangle(stdbrushwhite, 0, 0, 480, 112)

        strSource = New Rectangle(step1 * countup, 0, step1, step1)
        strDest = New Rectangle(28, 28, step1, step1)
        gmeasbuff.DrawImage(My.Resources.bm_smallergreyonwhite, strDest, strSource, GraphicsUnit.Pixel)

        Dim title As String = lang.names(120)
        Dim physical As String

        ' The generic waiting text is shown while the buffer is not stable or the stability mode
        ' is 0.
        If pol.polbufstatus <> classPol.polbufstatuses.stable Or methods.selectedmethod.stability.mode = 0 Then
            physical = lang.names(130)
        Else
            If methods.selectedmethod.stability.mode = 1 Then
                'get time left and edit language string
                Dim tleft As Integer = methods.selectedmethod.stability.noof - pol.timerBufferFull.Elapsed.TotalSeconds
                If tleft < 0 Then tleft = 0
                sb.AppendFormat(lang.dialogs(294), tleft.ToString("0"))
                physical = sb.ToString
                ' The singular substitution only changes text that contains the English word
                ' seconds.
                If tleft = 1 Then physical = physical.Replace("seconds", "second")
            Else
                ' Any other mode fills the format with the tolerance value to one decimal, the
                ' seconds spent within tolerance so far, and the required count.
                sb.AppendFormat(lang.dialogs(296), _
                                methods.selectedmethod.stability.value.ToString("0.0"), _
                                tec.teccontrol.timerInStabTol.Elapsed.TotalSeconds.ToString("0"), _
                                methods.items(methods.selected).stability.noof.ToString).ToString()
                physical = sb.ToString
            End If
        End If
        gmeasbuff.DrawString(title, stdfontbold, stdbrushblack, 60 + 52, 28 + 4)
        gmeasbuff.DrawString(physical, stdfont, stdbrushblack, 60 + 52, 28 + 28)

        drawMeasDispCommonItems(gmeasbuff)
        g.DrawImage(bmmeasbuff, 0, headerheight + 4)
        gmeasbuff.Dispose()
        countup = countup + 1
        If countup > 7 Then countup = 0
    End Sub

    ''' <summary>
    ''' Full-width result page: background across 480 pixels, large digits centred on the form, a
    ''' 5-pixel strike-through when the limit flag is T, then common items, the blit and disposal of
    ''' gmeasbuff.
    ''' </summary>
    Public Sub drawMeasDispStd(ByRef g As Graphics)

        Dim symbol As String = ""
        Dim text As String = ""


        'List of potential return variables (if a function based routine)
        Dim moded As String
        Dim limit As String

        'fill in values depending on reading
        text = formatmeasurement()

        Dim whiteBrush As New SolidBrush(Color.White)

        moded = text.Substring(0, 1)
        If moded = "M" Then
            whiteBrush.Color = COLOUR_PALETTE_FLINTGREY
            gmeasbuff.DrawImage(My.Resources.Res_7_Segment.background, 0, 0)
        Else '"W"
            gmeasbuff.FillRectangle(whiteBrush, 0, 0, 480, 112)
        End If
        whiteBrush.Dispose()

        'remove Mode
        text = text.Substring(1)

        limit = text.Substring(0, 1)
        text = text.Substring(1)

        ' v = value
        If text.Substring(0, 1) = "B" Then ' v=blue 7seg
            text = text.Substring(1)
            If moded = "W" Then
                ' Digits are centred horizontally on the form width, with their top at y = 13.
                draw7seg(gmeasbuff, text, Me.Width / 2, 13, bm7seglargeblueonwhite)
            Else
                draw7seg(gmeasbuff, text, Me.Width / 2, 13, bm7seglargeblueonmid)
            End If
        Else ' v = mid 7seg
            text = text.Substring(1)
            If moded = "W" Then
                draw7seg(gmeasbuff, text, Me.Width / 2, 13, bm7seglargemidonwhite)
            Else
                draw7seg(gmeasbuff, text, Me.Width / 2, 13, bm7seglargemidonmid)
            End If
        End If

        ' check limits
        If limit = "T" Then ' limited = true
            ' Unlike the split panel, the strike here depends only on the T flag, which
            ' formatmeasurement already set from the limit sum.
            Dim redpen As New Pen(Color.Black, 5)
            gmeasbuff.DrawLine(redpen, 40, 7, 439, 106)
            redpen.Dispose()
        End If

        drawMeasDispCommonItems(gmeasbuff)

        g.DrawImage(bmmeasbuff, 0, headerheight + 4)
        gmeasbuff.Dispose()
    End Sub

    ''' <summary>
    ''' Draws s as font text centred on x, with a space inserted before each 1 so narrow ones take
    ''' up a similar width. For example, 112 becomes " 1 12" before it is measured.
    ''' </summary>
    Public Sub drawlarge7seg(ByRef g As Graphics, ByVal s As String, ByRef f As Font, ByVal x As Integer, ByVal y As Integer, ByRef b As Brush)
        Dim i As New Integer
        Dim ioffset As New Byte
        Dim text As String = ""
        Dim size As New SizeF

        For i = 0 To s.Length - 1
            If s.Substring(i, 1) <> "1" Then
                ioffset = ioffset + 1
            Else
                text = text & " "
            End If
            text = text & s.Substring(i, 1)
        Next

        size = g.MeasureString(text, f)
        ' Centring subtracts half the measured width from x.
        g.DrawString(text, f, b, x - size.Width / 2, y)
    End Sub

    ''' <summary>
    ''' Draws s as bitmap digits centred on x. bm holds digits 0 to 9 at indices 0 to 9, the minus
    ''' sign at 10, a fallback glyph for any other character at 11 and the decimal point at 12. All
    ''' geometry is taken from bm(0).
    ''' </summary>
    Public Sub draw7seg(ByRef g As Graphics, ByVal s As String, ByVal x As Integer, ByVal y As Integer, ByRef bm As Bitmap())
        Dim digitimage As Image
        Dim digitno As Integer
        Dim noofdigits As Integer
        Dim pitch As Integer
        Dim dotx As Integer
        Dim doty As Integer
        Dim unused As String = ""

        digitno = 0
        noofdigits = 0
        ' Pitch and decimal-point offsets are fractions of the digit size. For example, a 40x60
        ' digit gives pitch 45, dotx 34 and doty 53.
        pitch = CInt(bm(0).Width * 1.13)
        doty = CInt(bm(0).Height * 0.88)
        dotx = CInt(bm(0).Width * 0.849)

        'count the digits, the decimal point takes no place
        Dim left As Integer
        For charno As Integer = 1 To s.Length
            If s.Substring(charno - 1, 1) <> "." Then noofdigits = noofdigits + 1
        Next
        ' Only non-point characters count, so the decimal point does not shift the centring.
        ' "12.34" with pitch 45 has 4 digits, giving left = x - 90.
        left = CInt(x - noofdigits * pitch / 2)

        'draw the digits
        For charno As Integer = 0 To s.Length - 1
            If s.Substring(charno, 1) <> "." Then
                Select Case s.Substring(charno, 1)
                    Case "0"
                        digitimage = bm(0)
                    Case "1"
                        digitimage = bm(1)
                    Case "2"
                        digitimage = bm(2)
                    Case "3"
                        digitimage = bm(3)
                    Case "4"
                        digitimage = bm(4)
                    Case "5"
                        digitimage = bm(5)
                    Case "6"
                        digitimage = bm(6)
                    Case "7"
                        digitimage = bm(7)
                    Case "8"
                        digitimage = bm(8)
                    Case "9"
                        digitimage = bm(9)
                    Case "-"
                        digitimage = bm(10)
                    Case Else
                        digitimage = bm(11)
                End Select
                ' The k-th digit is drawn at left + pitch * k.
                g.DrawImage(digitimage, left + pitch * digitno, y)
                digitno = digitno + 1
            End If
        Next

        'draw the decimal point
        digitno = 0
        ' Each point goes at the lower right of the preceding digit cell. In "12.34" digitno is 2
        ' at the point, so it lands at left + 45 + 34, y + 53. A point before any digit lands one
        ' pitch left of the first cell.
        For charno As Integer = 0 To s.Length - 1
            If s.Substring(charno, 1) = "." Then
                g.DrawImage(bm(12), left + (pitch * (digitno - 1) + dotx), y + doty)
            Else
                digitno = digitno + 1
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Turns the half-second timer on or off.
    ''' </summary>
    Private Sub backgroundtasksenabled(ByVal value As Boolean)
        TimerHalfSecond.Enabled = value
    End Sub

#End Region

End Class
