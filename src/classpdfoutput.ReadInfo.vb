' Draws the measurement-information section of a PDF report onto the current page, reading the
' values from a result object and from global configuration. Each row is drawn at the shared
' vertical cursor currY, which is then advanced by pageLineSpacing. Later sections drawn by the
' same class therefore start below whatever this section used. Labels sit at the left margin and
' values at tab A, and a second label/value pair on the same row uses tabs B and C. Which rows
' appear depends on the method's equation, the instrument's Peltier setting, the GLP settings and
' the multioutput flag.
Option Explicit On

Imports System.IO.Ports
Imports Microsoft.WindowsCE.Forms
Imports O2S.Components.PDF4NET
Imports O2S.Components.PDF4NET.PDFFile
Imports O2S.Components.PDF4NET.Graphics
Imports O2S.Components.PDF4NET.Graphics.Fonts

Partial Module colourandconnect

    Partial Public Class classpdfoutput

        ''' <summary>
        ''' Draws the dates, parameters and optional sample blocks in that fixed order, and leaves
        ''' currY below the last row drawn. When multioutput is True, the stability and limit-check
        ''' rows are left out, and everything else is drawn the same way.
        ''' </summary>
        Public Function outputreadinfo(ByRef result As optics.classresult, Optional ByVal multioutput As Boolean = False) As Boolean

            Dim strTempText() As String
            Dim strTemp As String
            Dim fntTemp As PDFFontBase

            Dim halfpageposition As Boolean
            Dim holdingposition As Single

            Dim quantity As String = ""

            'title
            pdfPage.Canvas.DrawText(lang.dialogs(354), fntNormalBold, Nothing, brushBlack, CType(pageLeftMargin, Double), CType(currY, Double), 0)
            ' Section headings are underlined 1.5 mm below the text baseline, from the left margin
            ' to the same distance from the right edge.
            pdfPage.Canvas.DrawLine(penBlack, CType(pageLeftMargin, Double), CType(currY + (1.5 * toMM), Double), CType(pageWidth - pageLeftMargin, Double), CType(currY + (1.5 * toMM), Double))
            'space
            currY += pageLineSpacing
            'dates
            pdfPage.Canvas.DrawText(lang.dialogs(355), fntNormal, Nothing, brushBlack, CType(pageLeftMargin, Double), CType(currY, Double), 0)
            ' The formatted date is split into pieces no wider than 650 as measured with stdfont,
            ' and each piece takes its own row at tab A, so a long date pushes the following rows
            ' down. If the split returns no pieces, currY is not advanced and the next label lands
            ' on this row.
            strTempText = SplitStringMaxWidth(config.datetime.datestrformat(result.lastzero), 650, stdfont)
            For Each strTemp In strTempText
                pdfPage.Canvas.DrawText(strTemp, fntNormal, Nothing, brushBlack, CType(pageTabAPos, Double), CType(currY, Double), 0)
                currY += pageLineSpacing
            Next
            pdfPage.Canvas.DrawText(lang.dialogs(358), fntNormal, Nothing, brushBlack, CType(pageLeftMargin, Double), CType(currY, Double), 0)
            strTempText = SplitStringMaxWidth(config.datetime.datestrformat(result.lastspan), 650, stdfont)
            For Each strTemp In strTempText
                pdfPage.Canvas.DrawText(strTemp, fntNormal, Nothing, brushBlack, CType(pageTabAPos, Double), CType(currY, Double), 0)
                currY += pageLineSpacing
            Next
            'space
            currY += pageLineSpacing
            'parameters
            pdfPage.Canvas.DrawText(lang.names(25), fntNormalBold, Nothing, brushBlack, CType(pageLeftMargin, Double), CType(currY, Double), 0)
            pdfPage.Canvas.DrawLine(penBlack, CType(pageLeftMargin, Double), CType(currY + (1.5 * toMM), Double), CType(pageWidth - pageLeftMargin, Double), CType(currY + (1.5 * toMM), Double))
            currY += pageLineSpacing
            ' The method name row is drawn only when methods are in use, and otherwise the row is
            ' skipped and no space is left for it.
            If methods.usemethods <> 0 Then
                pdfPage.Canvas.DrawText(lang.dialogs(81), fntNormal, Nothing, brushBlack, CType(pageLeftMargin, Double), CType(currY, Double), 0)
                pdfPage.Canvas.DrawText(result.method.name, fntNormal, Nothing, brushBlack, CType(pageTabAPos, Double), CType(currY, Double), 0)
                currY += pageLineSpacing
            End If
            'scale
            strTemp = result.method.scale & " (" & result.method.scaleid & ")"
            ' These two scale texts already contain their unit in parentheses, so the scaleid
            ' suffix is dropped to avoid printing a second bracket.
            If result.method.scale = "angular (°a)" Or result.method.scale = "iss (°z)" Then
                strTemp = result.method.scale
            End If
            fntTemp = fntNormal
            pdfPage.Canvas.DrawText(lang.names(102), fntNormal, Nothing, brushBlack, CType(pageLeftMargin, Double), CType(currY, Double), 0)
            ' If the combined text is wider than 100 in the drawing font, only the bracketed id is
            ' printed, which keeps the value from running into the tab B column on the same row.
            ' fntTemp is fntNormal, so the measurement matches the font that is drawn.
            If fntTemp.MeasureString(strTemp) > 100 Then
                pdfPage.Canvas.DrawText("(" + result.method.scaleid + ")", fntNormal, Nothing, brushBlack, CType(pageTabAPos, Double), CType(currY, Double), 0)
            Else
                pdfPage.Canvas.DrawText(strTemp, fntNormal, Nothing, brushBlack, CType(pageTabAPos, Double), CType(currY, Double), 0)
            End If
            'temperature constant
            strTemp = result.method.tc & " (" & result.method.tcid & ")"
            ' The temperature constant shares the scale row in columns B and C and uses the same
            ' width rule, so currY is advanced only once both pairs are drawn.
            pdfPage.Canvas.DrawText(lang.names(90), fntNormal, Nothing, brushBlack, CType(pageTabBPos, Double), CType(currY, Double), 0)
            If fntTemp.MeasureString(strTemp) > 100 Then
                pdfPage.Canvas.DrawText("(" + result.method.tcid + ")", fntNormal, Nothing, brushBlack, CType(pageTabCPos, Double), CType(currY, Double), 0)
            Else
                pdfPage.Canvas.DrawText(strTemp, fntNormal, Nothing, brushBlack, CType(pageTabCPos, Double), CType(currY, Double), 0)
            End If
            currY += pageLineSpacing
            'pathlength
            pdfPage.Canvas.DrawText(lang.names(330) + " (mm):", fntNormal, Nothing, brushBlack, CType(pageLeftMargin, Double), CType(currY, Double), 0)
            ' The path length and the optional Peltier temperature share one row, and the row
            ' advances even when no temperature is drawn.
            pdfPage.Canvas.DrawText(result.method.returntubelentext(False, False), fntNormal, Nothing, brushBlack, CType(pageTabAPos, Double), CType(currY, Double), 0)
            'temperature (if selected, only peltier)
            If instrument.usepeltier <> 0 Then
                ' When the temperature mode is 0, a qualifier from lang.names(131) is appended in
                ' parentheses, and otherwise quantity stays empty and only the value with °C is
                ' shown.
                If config.temp.mode = 0 Then
                    quantity = " (" & lang.names(131) & ")"
                End If
                pdfPage.Canvas.DrawText(lang.names(52) + ":", fntNormal, Nothing, brushBlack, CType(pageTabBPos, Double), CType(currY, Double), 0)
                pdfPage.Canvas.DrawText(result.method.settemp.ToString("0.0") + "°C" + quantity, fntNormal, Nothing, brushBlack, CType(pageTabCPos, Double), CType(currY, Double), 0)
            End If
            currY += pageLineSpacing
            'equation resolution
            pdfPage.Canvas.DrawText(lang.names(27) + ":", fntNormal, Nothing, brushBlack, CType(pageLeftMargin, Double), CType(currY, Double), 0)
            ' The resolution text is looked up by offset, so resol 2 selects lang.values(25).
            ' CByte raises an overflow if 23 + resol falls outside 0 to 255.
            pdfPage.Canvas.DrawText(lang.values(CByte(23 + result.method.resol)), fntNormal, Nothing, brushBlack, CType(pageTabAPos, Double), CType(currY, Double), 0)
            currY += pageLineSpacing
            'prepare equations
            holdingposition = pageLeftMargin 'just a temporary variable
            halfpageposition = False
            ' The multiplier is shown only for equations 1, 100 and 101, and only when it differs
            ' from 1.0.
            If result.method.scaleequation = 100 Or result.method.scaleequation = 101 Or result.method.scaleequation = 1 Then
                If result.method.multi <> 1.0 Then 'nur, wenn multi != 1
                    pdfPage.Canvas.DrawText(lang.names(175) + ":", fntNormal, Nothing, brushBlack, CType(holdingposition, Double), CType(currY, Double), 0)
                    pdfPage.Canvas.DrawText(result.method.multi.ToString("0.00"), fntNormal, Nothing, brushBlack, CType(pageTabAPos, Double), CType(currY, Double), 0)
                    holdingposition = pageTabBPos
                End If
            End If
            If result.method.scaleequation = 100 Then
                If result.method.range <> 3 Then
                    pdfPage.Canvas.DrawText(lang.names(176) + ":", fntNormal, Nothing, brushBlack, CType(holdingposition, Double), CType(currY, Double), 0)
                    ' The value is offset from its label by the same gap tab A has from the left
                    ' margin. If the multiplier was drawn, the label goes at tab B and the value
                    ' at tabB + (tabA - margin).
                    pdfPage.Canvas.DrawText(lang.values(90 + result.method.range), fntNormal, Nothing, brushBlack, CType(holdingposition + (pageTabAPos - pageLeftMargin), Double), CType(currY, Double), 0)
                    holdingposition = pageTabBPos
                End If
            End If
            ' The row advances only if something moved the cursor off the left margin, compared at
            ' two decimals. For example, with multi 1.0 and range 3 nothing is drawn and no blank
            ' row is added.
            If holdingposition.ToString("0.00") <> pageLeftMargin.ToString("0.00") Then
                currY += pageLineSpacing
            End If
            ' Equations from 102 upward print constants from result.eqconsts: index 3 for 102, 105
            ' and 106, index 2 for 103, and indices 3 and 4 on two rows for 107. Equation 104 and
            ' any value above 107 add no row.
            If result.method.scaleequation >= 102 Then
                Select Case result.method.scaleequation
                    Case 102 'saettler
                        pdfPage.Canvas.DrawText(lang.names(177) + ":", fntNormal, Nothing, brushBlack, CType(pageLeftMargin, Double), CType(currY, Double), 0)
                        pdfPage.Canvas.DrawText(result.eqconsts(3).ToString("0.0000"), fntNormal, Nothing, brushBlack, CType(pageTabAPos, Double), CType(currY, Double), 0)
                        currY += pageLineSpacing
                    Case 107 'eppig (hydratation)
                        pdfPage.Canvas.DrawText(lang.names(177) + ":", fntNormal, Nothing, brushBlack, CType(pageLeftMargin, Double), CType(currY, Double), 0)
                        pdfPage.Canvas.DrawText(result.eqconsts(3).ToString("0.0000"), fntNormal, Nothing, brushBlack, CType(pageTabAPos, Double), CType(currY, Double), 0)
                        currY += pageLineSpacing
                        pdfPage.Canvas.DrawText(lang.names(309), fntNormal, Nothing, brushBlack, CType(pageLeftMargin, Double), CType(currY, Double), 0)
                        pdfPage.Canvas.DrawText(result.eqconsts(4).ToString("0.00"), fntNormal, Nothing, brushBlack, CType(pageTabAPos, Double), CType(currY, Double), 0)
                        currY += pageLineSpacing
                    Case 103 'berger
                        pdfPage.Canvas.DrawText(lang.names(193), fntNormal, Nothing, brushBlack, CType(pageLeftMargin, Double), CType(currY, Double), 0)
                        pdfPage.Canvas.DrawText(result.eqconsts(2).ToString("0.0000"), fntNormal, Nothing, brushBlack, CType(pageTabAPos, Double), CType(currY, Double), 0)
                        currY += pageLineSpacing
                    Case 104 'hill 
                    Case 105 'sadkowski
                        pdfPage.Canvas.DrawText(lang.names(184) + ":", fntNormal, Nothing, brushBlack, CType(pageLeftMargin, Double), CType(currY, Double), 0)
                        pdfPage.Canvas.DrawText(result.eqconsts(3).ToString("0.0000"), fntNormal, Nothing, brushBlack, CType(pageTabAPos, Double), CType(currY, Double), 0)
                        currY += pageLineSpacing
                    Case 106 'leiker
                        pdfPage.Canvas.DrawText(lang.names(184) + ":", fntNormal, Nothing, brushBlack, CType(pageLeftMargin, Double), CType(currY, Double), 0)
                        pdfPage.Canvas.DrawText(result.eqconsts(3).ToString("0.0000"), fntNormal, Nothing, brushBlack, CType(pageTabAPos, Double), CType(currY, Double), 0)
                        currY += pageLineSpacing
                End Select
            End If
            ' A combined multi-result report passes multioutput True, so these per-result
            ' summaries are omitted there.
            If multioutput = False Then
                'stability or limit check
                pdfPage.Canvas.DrawText(lang.names(53) + ":", fntNormal, Nothing, brushBlack, CType(pageLeftMargin, Double), CType(currY, Double), 0)
                pdfPage.Canvas.DrawText(result.method.stabilitysummary, fntNormal, Nothing, brushBlack, CType(pageTabAPos, Double), CType(currY, Double), 0)
                currY += pageLineSpacing
                pdfPage.Canvas.DrawText(lang.names(54) + ":", fntNormal, Nothing, brushBlack, CType(pageLeftMargin, Double), CType(currY, Double), 0)
                pdfPage.Canvas.DrawText(result.method.limitssummary, fntNormal, Nothing, brushBlack, CType(pageTabAPos, Double), CType(currY, Double), 0)
                currY += pageLineSpacing
            End If
            'sample information
            currY += pageLineSpacing
            ' The sample block appears if either GLP setting is nonzero, but each row inside it
            ' needs that setting to be greater than 0. A negative setting therefore draws the
            ' heading with no rows under it.
            If config.glp.batch <> 0 Or config.glp.loguser <> 0 Then
                pdfPage.Canvas.DrawText(lang.dialogs(357), fntNormalBold, Nothing, brushBlack, CType(pageLeftMargin, Double), CType(currY, Double), 0)
                pdfPage.Canvas.DrawLine(penBlack, CType(pageLeftMargin, Double), CType(currY + (1.5 * toMM), Double), CType(pageWidth - pageLeftMargin, Double), CType(currY + (1.5 * toMM), Double))
                currY += pageLineSpacing
                holdingposition = pageLeftMargin
                If config.glp.loguser > 0 Then
                    pdfPage.Canvas.DrawText(lang.names(71), fntNormal, Nothing, brushBlack, CType(pageLeftMargin, Double), CType(currY, Double), 0)
                    pdfPage.Canvas.DrawText(result.user, fntNormal, Nothing, brushBlack, CType(pageTabAPos, Double), CType(currY, Double), 0)
                    currY += pageLineSpacing
                End If
                If config.glp.batch > 0 Then
                    pdfPage.Canvas.DrawText(config.glp.sampleidcaption, fntNormal, Nothing, brushBlack, CType(pageLeftMargin, Double), CType(currY, Double), 0)
                    ' The batch text is wrapped to the same 650 width as the dates, and each
                    ' wrapped piece takes its own row.
                    strTempText = SplitStringMaxWidth(result.batch, 650, stdfont)
                    For Each strTemp In strTempText
                        pdfPage.Canvas.DrawText(strTemp, fntNormal, Nothing, brushBlack, CType(pageTabAPos, Double), CType(currY, Double), 0)
                        currY += pageLineSpacing
                    Next
                End If
                ' A trailing blank row separates this block from whatever the class draws next,
                ' and when the block is skipped only the blank row added before it remains.
                currY += pageLineSpacing
            End If
        End Function


    End Class

End Module
