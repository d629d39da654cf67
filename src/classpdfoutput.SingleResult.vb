' Draws measurement results onto the current PDF page, either as a full labelled block for one
' result or as a compact table with one row per result and its own header. Every method writes to
' pdfPage.Canvas at the left margin and shared tab positions, and moves the shared currY down by
' pageLineSpacing after each row, so calls must be made in the order the rows should appear.
' outputcompactresultheader and outputsingleresultcompact must get the same scaleequation. For
' 104, each switches to six-column tabs before drawing and back to four columns afterwards, so the
' extra columns line up only when both use it. Values that fail a method limit are marked with "
' (*)".
Option Strict Off
Option Explicit On

Imports O2S.Components.PDF4NET
Imports O2S.Components.PDF4NET.Graphics
Imports O2S.Components.PDF4NET.Graphics.Fonts

Partial Module colourandconnect
    Partial Class classpdfoutput

        ''' <summary>
        ''' Builds the full block from top to bottom: a heading, date and time, rows that depend on
        ''' the scale equation, then reading, stability, temperature and OD. Next comes
        ''' outputlimitfailnote, and last a signature table that is drawn only when at least one
        ''' signature has a result.
        ''' </summary>
        Public Function outputsingleresult(ByRef result As ADP400.optics.classresult) As Boolean

            Dim resStr As String

            Dim scale As String = ""

            pdfPage.Canvas.DrawText(lang.dialogs(359), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY)
            ' The underline is drawn 1.5*toMM below the heading's y position. It runs from the
            ' left margin to pageWidth minus the same margin.
            pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + 1.5 * toMM, pageWidth - pageLeftMargin, currY + 1.5 * toMM)

            currY += pageLineSpacing
            pdfPage.Canvas.DrawText(lang.names(136), fntNormal, Nothing, brushBlack, pageLeftMargin, currY) : pdfPage.Canvas.DrawText(result.vdate, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            currY += pageLineSpacing
            pdfPage.Canvas.DrawText(lang.names(89), fntNormal, Nothing, brushBlack, pageLeftMargin, currY) : pdfPage.Canvas.DrawText(result.time, fntNormal, Nothing, brushBlack, pageTabAPos, currY)

            currY += pageLineSpacing
            ' Only equations 102 to 107 add rows here. For any other value, nothing is drawn and
            ' the reading row follows the time row directly. Every case except 104 draws the same
            ' single row: the lang.names(274) label with eqconsts(0).
            Select Case result.method.scaleequation()

                Case 102, 107 '102=AbsorbaOD,ConstOD. Reflect
                    scale = formatreading(result.eqconsts(0), result.numformat)
                    pdfPage.Canvas.DrawText(lang.names(274), fntNormal, Nothing, brushBlack, pageLeftMargin, currY) : pdfPage.Canvas.DrawText(scale, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                    currY += pageLineSpacing

                Case 103 '103=Y-Value
                    scale = formatreading(result.eqconsts(0), result.numformat)
                    pdfPage.Canvas.DrawText(lang.names(274), fntNormal, Nothing, brushBlack, pageLeftMargin, currY) : pdfPage.Canvas.DrawText(scale, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                    currY += pageLineSpacing

                Case 104 '104=L,a,b
                    scale = formatreading(result.eqconsts(0), result.numformat)
                    ' For 104, the scale value row uses a fixed "°Z:" label instead of a lang
                    ' entry, and is followed by an optional POL row and further colour rows.
                    pdfPage.Canvas.DrawText("°Z:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY) : pdfPage.Canvas.DrawText(scale, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                    currY += pageLineSpacing

                    'POL
                    If (rfmcollectdata.csvequation(scales.items(scales.findindex(result.method.scale, True)).consts(3))) = 0 Then
                        ' The POL row is printed only when csvequation returns 0 for consts(3) of
                        ' the scale found for the result's own method. It shows eqconsts(6).
                        scale = formatreading(result.eqconsts(6), result.numformat)
                        pdfPage.Canvas.DrawText("POL:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY) : pdfPage.Canvas.DrawText(scale, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                        currY += pageLineSpacing
                    End If

                    ' eqconsts(3) uses a fixed two-decimal format rather than the result's
                    ' numformat, so 1.5 prints as 1.50 whatever the method's format is.
                    pdfPage.Canvas.DrawText(lang.names(188), fntNormal, Nothing, brushBlack, pageLeftMargin, currY) : pdfPage.Canvas.DrawText(result.eqconsts(3).ToString("0.00"), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                    currY += pageLineSpacing

                    ' This test reads consts(3) of the scale named "purity", not the scale of the
                    ' result's own method. The extra row with eqconsts(5) at three decimals
                    ' therefore depends only on that scale's settings.
                    If CInt(scales.returnscale("purity").consts(3)) = 3 Then
                        pdfPage.Canvas.DrawText(lang.names(276), fntNormal, Nothing, brushBlack, pageLeftMargin, currY) : pdfPage.Canvas.DrawText(result.eqconsts(5).ToString("0.000"), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                        currY += pageLineSpacing
                    End If

                Case 105 '105=Trans,Refl Check

                    scale = formatreading(result.eqconsts(0), result.numformat)
                    pdfPage.Canvas.DrawText(lang.names(274), fntNormal, Nothing, brushBlack, pageLeftMargin, currY) : pdfPage.Canvas.DrawText(scale, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                    currY += pageLineSpacing

                Case 106 '106=Equation A
                    scale = formatreading(result.eqconsts(0), result.numformat)
                    pdfPage.Canvas.DrawText(lang.names(274), fntNormal, Nothing, brushBlack, pageLeftMargin, currY) : pdfPage.Canvas.DrawText(scale, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                    currY += pageLineSpacing
            End Select

            ' The reading is formatted with the result's numformat. The reading, temperature and
            ' OD rows below each get " (*)" only when limitfailed reports that parameter as
            ' failed.
            resStr = formatreading(result.reading, result.numformat)
            If result.limitfailed(classmethods.classmethod.classlimits.parameters.reading) Then
                resStr = resStr & " (*)"
            End If

            pdfPage.Canvas.DrawText(lang.names(17) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY) : pdfPage.Canvas.DrawText(resStr, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.names(53) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY) : pdfPage.Canvas.DrawText(result.stabstatus, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.names(22) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            ' Only the first temperature element is printed, with one decimal and a °C suffix, so
            ' 21.46 becomes "21.5°C".
            resStr = result.temp(0).ToString("0.0") & "°C"
            If result.limitfailed(classmethods.classmethod.classlimits.parameters.temp) Then
                resStr = resStr & " (*)"
            End If
            pdfPage.Canvas.DrawText(resStr, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.names(212) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
            ' OD is printed with one decimal and no unit.
            resStr = result.od.ToString("0.0")
            If result.limitfailed(classmethods.classmethod.classlimits.parameters.od) Then
                resStr = resStr & " (*)"
            End If
            pdfPage.Canvas.DrawText(resStr, fntNormal, Nothing, brushBlack, pageTabAPos, currY)
            currY += pageLineSpacing

            ' This is called after the measurement rows, so whatever it draws starts at the currY
            ' reached here.
            outputlimitfailnote(result)

            ' The signature table is drawn when the sum of the three signature results is above
            ' zero. Inside it, each row always shows resultstring(False), but adds date, name and
            ' type only when that signature's own result is above zero.
            If (result.signaturesubmitter.result + result.signaturereviewer.result + result.signatureapprover.result) > 0 Then
                Dim tabpos As Integer
                ' The detail column sits halfway between tabs A and B. The value is stored in an
                ' Integer, so a fractional midpoint is rounded. For example, A=40 and B=101 give
                ' 70.5, which becomes 70.
                tabpos = pageTabAPos + (pageTabBPos - pageTabAPos) / 2
                ' This extra step leaves a blank line between the limit note and the signature
                ' heading.
                currY += pageLineSpacing
                pdfPage.Canvas.DrawText(lang.names(380), fntNormalBold, Nothing, Me.brushBlack, pageLeftMargin, currY)
                ' The column heading joins the date and time labels, each passed through
                ' trimendofstring with 1, followed by two further lang entries. This matches the
                ' "datetime, name, type" text drawn in each signature row.
                pdfPage.Canvas.DrawText(trimendofstring(lang.names(136), 1) & " " & trimendofstring(lang.names(89), 1) & ", " & lang.names(396) & ", " & lang.names(395), fntNormal, Nothing, brushBlack, tabpos, currY)
                pdfPage.Canvas.DrawLine(Me.penBlack, pageLeftMargin, currY + 1.5 * toMM, pageWidth - pageLeftMargin, currY + 1.5 * toMM)
                currY += pageLineSpacing
                pdfPage.Canvas.DrawText(lang.names(381), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(result.signaturesubmitter.resultstring(False), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                If (result.signaturesubmitter.result > 0) Then
                    ' The timestamp combines the configured date format with a 24-hour time, for
                    ' example the current date pattern followed by 14:05:09.
                    pdfPage.Canvas.DrawText(result.signaturesubmitter.datetime.ToString(config.datetime.currentdateformat() & " HH:mm:ss") & ", " & result.signaturesubmitter.name & ", " & result.signaturesubmitter.type, fntNormal, Nothing, brushBlack, tabpos, currY)
                End If
                currY += pageLineSpacing
                pdfPage.Canvas.DrawText(lang.names(382), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(result.signaturereviewer.resultstring(False), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                If (result.signaturereviewer.result > 0) Then
                    pdfPage.Canvas.DrawText(result.signaturereviewer.datetime.ToString(config.datetime.currentdateformat() & " HH:mm:ss") & ", " & result.signaturereviewer.name & ", " & result.signaturereviewer.type, fntNormal, Nothing, brushBlack, tabpos, currY)
                End If
                currY += pageLineSpacing
                pdfPage.Canvas.DrawText(lang.names(383), fntNormal, Nothing, brushBlack, pageLeftMargin, currY)
                pdfPage.Canvas.DrawText(result.signatureapprover.resultstring(False), fntNormal, Nothing, brushBlack, pageTabAPos, currY)
                If (result.signatureapprover.result > 0) Then
                    pdfPage.Canvas.DrawText(result.signatureapprover.datetime.ToString(config.datetime.currentdateformat() & " HH:mm:ss") & ", " & result.signatureapprover.name & ", " & result.signatureapprover.type, fntNormal, Nothing, brushBlack, tabpos, currY)
                End If
                currY += pageLineSpacing
            End If

        End Function

        ''' <summary>
        ''' Draws the heading and column captions for the compact table. An empty title falls back
        ''' to the same lang.dialogs(359) heading used by the full layout.
        ''' </summary>
        Public Function outputcompactresultheader(Optional ByVal title As String = "", Optional ByVal scaleequation As Integer = 0) As Boolean

            Dim string1 As String = title

            If title = "" Then string1 = lang.dialogs(359)

            ' Tabs D and E are used only for equation 104, so the six-column layout is set before
            ' any caption is drawn.
            If scaleequation = 104 Then
                calcTab6Cols()
            End If

            pdfPage.Canvas.DrawText(string1, fntNormalBold, Nothing, Me.brushBlack, pageLeftMargin, currY)
            pdfPage.Canvas.DrawLine(Me.penBlack, pageLeftMargin, currY + 1.5 * toMM, pageWidth - pageLeftMargin, currY + 1.5 * toMM)
            currY += pageLineSpacing
            ' The temperature caption has its trailing colons trimmed and " (°C)" appended,
            ' because compact rows print the bare number without a unit.
            pdfPage.Canvas.DrawText(lang.names(32), fntNormal, Nothing, Me.brushBlack, pageLeftMargin, currY) : pdfPage.Canvas.DrawText(lang.names(17), fntNormal, Nothing, Me.brushBlack, pageTabAPos, currY) : pdfPage.Canvas.DrawText(lang.names(91).TrimEnd(":"c) & " (°C)", fntNormal, Nothing, Me.brushBlack, pageTabBPos, currY) : pdfPage.Canvas.DrawText(lang.names(212), fntNormal, Nothing, Me.brushBlack, pageTabCPos, currY)
            If scaleequation = 104 Then
                pdfPage.Canvas.DrawText(lang.names(188).TrimEnd(":"c), fntNormal, Nothing, Me.brushBlack, pageTabDPos, currY) : pdfPage.Canvas.DrawText("°z", fntNormal, Nothing, Me.brushBlack, pageTabEPos, currY)
            End If
            ' Switching back here resets the tab positions to four columns for whatever is drawn
            ' next. Each compact row therefore has to set the six-column layout again itself.
            If scaleequation = 104 Then
                calcTab4Cols()
            End If
            currY += pageLineSpacing
        End Function

        ''' <summary>
        ''' Draws one table row under the header from outputcompactresultheader. Limit markers are
        ''' checked only when averagedresult is True. Individual rows never get " (*)", even when
        ''' their own values are out of limits.
        ''' </summary>
        Public Function outputsingleresultcompact(ByVal result As ADP400.optics.classresult, Optional ByVal averagedresult As Boolean = False, Optional ByVal scaleequation As Integer = 0) As Boolean

            Dim resStr As String
            If scaleequation = 104 Then
                calcTab6Cols()
            End If

            ' An averaged row has no single timestamp, so the lang.dialogs(467) label takes the
            ' place of the time and date.
            If averagedresult = False Then
                ' The time comes from datenum in 24-hour form and is followed by rdate(), for
                ' example "14:05:09 " plus the date text.
                pdfPage.Canvas.DrawText(result.datenum.ToString("HH:mm:ss") & " " & result.rdate(), fntNormal, Nothing, Me.brushBlack, pageLeftMargin, currY)
            Else
                pdfPage.Canvas.DrawText(lang.dialogs(467), fntNormal, Nothing, Me.brushBlack, pageLeftMargin, currY)
            End If

            resStr = formatreading(result.reading, result.numformat)
            If averagedresult Then
                If result.limitfailed(classmethods.classmethod.classlimits.parameters.reading) Then
                    resStr = resStr & " (*)"
                End If
            End If
            pdfPage.Canvas.DrawText(resStr, fntNormal, Nothing, Me.brushBlack, pageTabAPos, currY)

            resStr = result.temp(0).ToString("0.0")
            If averagedresult Then
                If result.limitfailed(classmethods.classmethod.classlimits.parameters.temp) Then
                    resStr = resStr & " (*)"
                End If
            End If
            pdfPage.Canvas.DrawText(resStr, fntNormal, Nothing, Me.brushBlack, pageTabBPos, currY)

            resStr = result.od.ToString("0.0")
            If averagedresult Then
                If result.limitfailed(classmethods.classmethod.classlimits.parameters.od) Then
                    resStr = resStr & " (*)"
                End If
            End If
            pdfPage.Canvas.DrawText(resStr, fntNormal, Nothing, Me.brushBlack, pageTabCPos, currY)
            ' For 104, column D shows eqconsts(3) at two decimals and column E shows eqconsts(0)
            ' in numformat. This matches the header's caption order of the lang.names(188) text
            ' and then "°z".
            If scaleequation = 104 Then
                pdfPage.Canvas.DrawText(result.eqconsts(3).ToString("0.00"), fntNormal, Nothing, Me.brushBlack, pageTabDPos, currY)
                resStr = formatreading(result.eqconsts(0), result.numformat)
                pdfPage.Canvas.DrawText(resStr, fntNormal, Nothing, Me.brushBlack, pageTabEPos, currY)
            End If
            currY += pageLineSpacing
            ' Restoring four columns after the row means the next header or row starts from the
            ' default layout. That layout is also in place for any other output that reads the tab
            ' positions.
            If scaleequation = 104 Then
                calcTab4Cols()
            End If
        End Function

    End Class
End Module
