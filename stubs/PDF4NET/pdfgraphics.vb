' Stand-in for O2S.Components.PDF4NET.Graphics (PDF4NET Compact): colours, pens, brushes, text
' alignment and the page canvas, drawing with PDFsharp's XGraphics.
Imports PdfSharp.Drawing
Imports O2S.Components.PDF4NET.Graphics.Fonts
Imports O2S.Components.PDF4NET.Graphics.Shapes

Namespace O2S.Components.PDF4NET.Graphics

    'horizontal and vertical bits, and the combined names
    <Flags>
    Public Enum PDFTextAlign
        AlignLeft = 1
        AlignHCenter = 2
        AlignRight = 4
        AlignTop = 16
        AlignVCenter = 32
        AlignBottom = 64
        AlignBaseline = 128
        TopLeft = AlignTop Or AlignLeft
        TopCenter = AlignTop Or AlignHCenter
        TopRight = AlignTop Or AlignRight
        MiddleLeft = AlignVCenter Or AlignLeft
        MiddleCenter = AlignVCenter Or AlignHCenter
        BottomLeft = AlignBottom Or AlignLeft
        BottomCenter = AlignBottom Or AlignHCenter
        BottomRight = AlignBottom Or AlignRight
    End Enum

    Public Class PDFRgbColor
        Friend color As XColor

        Public Sub New(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer)
            color = XColor.FromArgb(r, g, b)
        End Sub
    End Class

    Public Class PDFBrush
        Friend brush As XSolidBrush

        Public Sub New(ByVal color As PDFRgbColor)
            brush = New XSolidBrush(color.color)
        End Sub
    End Class

    Public Class PDFPen
        Friend pen As XPen

        Public Sub New(ByVal color As PDFRgbColor, ByVal width As Double)
            pen = New XPen(color.color, width)
        End Sub
    End Class

    Public Class PDFGraphics
        Private gfx As XGraphics

        Friend Sub New(ByVal g As XGraphics)
            gfx = g
        End Sub

        Friend Sub close()
            gfx.Dispose()
        End Sub

        'x, y is the anchor point: middle-aligned text is centred on it, any other sits on its baseline
        'there, so that a rule drawn 1.5 mm below the anchor underlines it; pen and angle are not used
        Public Sub DrawText(ByVal text As String, ByVal font As PDFFontBase, ByVal pen As PDFPen, ByVal brush As PDFBrush, ByVal x As Double, ByVal y As Double, Optional ByVal angle As Double = 0, Optional ByVal align As PDFTextAlign = PDFTextAlign.TopLeft)
            Dim format As New XStringFormat()
            If (align And PDFTextAlign.AlignRight) <> 0 Then
                format.Alignment = XStringAlignment.Far
            ElseIf (align And PDFTextAlign.AlignHCenter) <> 0 Then
                format.Alignment = XStringAlignment.Center
            Else
                format.Alignment = XStringAlignment.Near
            End If
            If (align And PDFTextAlign.AlignVCenter) <> 0 Then
                format.LineAlignment = XLineAlignment.Center
            Else
                format.LineAlignment = XLineAlignment.BaseLine
            End If
            Dim runs As List(Of KeyValuePair(Of String, XFont)) = font.runs(If(text, ""))
            If runs.Count > 1 Then
                'pieces in different fonts follow each other from the left end of the whole text
                x -= font.MeasureString(text) * If(format.Alignment = XStringAlignment.Far, 1, If(format.Alignment = XStringAlignment.Center, 0.5, 0))
                format.Alignment = XStringAlignment.Near
            End If
            For Each run As KeyValuePair(Of String, XFont) In runs
                gfx.DrawString(run.Key, run.Value, brush.brush, x, y, format)
                x += gfx.MeasureString(run.Key, run.Value).Width
            Next
        End Sub

        Public Sub DrawLine(ByVal pen As PDFPen, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
            gfx.DrawLine(pen.pen, x1, y1, x2, y2)
        End Sub

        'a height of 1 or less keeps the image's own proportions for the given width
        Public Sub DrawImage(ByVal image As PDFImage, ByVal x As Double, ByVal y As Double, ByVal width As Double, ByVal height As Double, ByVal angle As Double)
            If height <= 1 Then height = width * image.ximage.PixelHeight / image.ximage.PixelWidth
            gfx.DrawImage(image.ximage, x, y, width, height)
        End Sub
    End Class

End Namespace

Namespace O2S.Components.PDF4NET.Graphics.Shapes

    Public Class PDFImage
        Friend ximage As XImage

        Public Sub New(ByVal bitmap As System.Drawing.Bitmap)
            Dim ms As New IO.MemoryStream()
            bitmap.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
            ms.Position = 0
            ximage = XImage.FromStream(ms)
        End Sub
    End Class

End Namespace
