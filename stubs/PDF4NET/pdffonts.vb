' Stand-in for O2S.Components.PDF4NET.Graphics.Fonts (PDF4NET Compact): the fonts, as PDFsharp
' XFonts over Debian's font files (fontresolver.vb).
Imports PdfSharp.Drawing

Namespace O2S.Components.PDF4NET.Graphics.Fonts

    Public Enum PDFFontFace
        Arial = 3
    End Enum

    Public Enum CJKFontFace
        SimplifiedChinese = 0
        Korean = 1
    End Enum

    Public MustInherit Class PDFFontBase
        Private size As Double
        Private _bold, _italic As Boolean
        Private fonts As New Dictionary(Of String, XFont)

        Friend Sub New(ByVal fontsize As Double)
            size = fontsize
        End Sub

        Public Property Bold As Boolean
            Get
                Return _bold
            End Get
            Set(ByVal value As Boolean)
                _bold = value
                fonts.Clear()
            End Set
        End Property

        Public Property Italic As Boolean
            Get
                Return _italic
            End Get
            Set(ByVal value As Boolean)
                _italic = value
                fonts.Clear()
            End Set
        End Property

        Friend Function xfont(ByVal family As String) As XFont
            If Not fonts.ContainsKey(family) Then
                fontresolver.register()
                Dim style As XFontStyleEx = XFontStyleEx.Regular
                If _bold Then style = style Or XFontStyleEx.Bold
                If _italic Then style = style Or XFontStyleEx.Italic
                fonts(family) = New XFont(family, size, style)
            End If
            Return fonts(family)
        End Function

        'the text cut into pieces that one font file each can show
        Friend Overridable Function runs(ByVal text As String) As List(Of KeyValuePair(Of String, XFont))
            Return New List(Of KeyValuePair(Of String, XFont)) From {New KeyValuePair(Of String, XFont)(text, xfont(fontresolver.western))}
        End Function

        'width of the text in points
        Public Function MeasureString(ByVal text As String) As Double
            Dim width As Double = 0
            For Each run As KeyValuePair(Of String, XFont) In runs(If(text, ""))
                width += fontresolver.measure.MeasureString(run.Key, run.Value).Width
            Next
            Return width
        End Function
    End Class

    'the face is always Arial
    Public Class PDFFont
        Inherits PDFFontBase

        Public Sub New(ByVal face As PDFFontFace, ByVal size As Double)
            MyBase.New(size)
        End Sub
    End Class

    'Chinese/Japanese and Korean characters are drawn from their own font files, all other
    'characters (digits, Latin, Cyrillic) with the Arial ones; the face does not matter
    Public Class CJKFont
        Inherits PDFFontBase

        Public Sub New(ByVal face As CJKFontFace, ByVal size As Double)
            MyBase.New(size)
        End Sub

        Private Shared Function family(ByVal c As Char) As String
            Dim u As Integer = AscW(c)
            If (u >= &H1100 And u <= &H11FF) Or (u >= &H3130 And u <= &H318F) Or (u >= &HAC00 And u <= &HD7AF) Then Return fontresolver.hangul
            If (u >= &H2E80 And u <= &H9FFF) Or (u >= &HF900 And u <= &HFAFF) Or (u >= &HFF00 And u <= &HFFEF) Then Return fontresolver.cjk
            Return fontresolver.western
        End Function

        Friend Overrides Function runs(ByVal text As String) As List(Of KeyValuePair(Of String, XFont))
            Dim list As New List(Of KeyValuePair(Of String, XFont))
            Dim start As Integer = 0
            For i As Integer = 1 To text.Length
                If i = text.Length OrElse family(text(i)) <> family(text(start)) Then
                    list.Add(New KeyValuePair(Of String, XFont)(text.Substring(start, i - start), xfont(family(text(start)))))
                    start = i
                End If
            Next
            If list.Count = 0 Then list.Add(New KeyValuePair(Of String, XFont)("", xfont(fontresolver.western)))
            Return list
        End Function
    End Class

End Namespace
