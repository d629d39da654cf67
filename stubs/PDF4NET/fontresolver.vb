' Part of the PDF4NET stand-in: finds the TrueType files for PDFsharp, which looks for no system
' fonts itself. Arial is Liberation Sans (Debian fonts-liberation or fonts-liberation2), else
' DejaVu Sans (fonts-dejavu-core); Chinese/Japanese characters come from Droid Sans Fallback
' (fonts-droid-fallback), Korean ones from Nanum Gothic (fonts-nanum), each else from the Arial files.
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts

Namespace O2S.Components.PDF4NET

    Friend Class fontresolver
        Implements IFontResolver

        Friend Const western As String = "Arial"
        Friend Const cjk As String = "CJK"
        Friend Const hangul As String = "Hangul"

        Private Shared fontdirs() As String = {"/usr/share/fonts/truetype/liberation/", "/usr/share/fonts/truetype/liberation2/"}
        Private Shared _measure As XGraphics

        'regular, bold, italic, bold italic
        Private Shared liberationfiles() As String = {"LiberationSans-Regular.ttf", "LiberationSans-Bold.ttf", "LiberationSans-Italic.ttf", "LiberationSans-BoldItalic.ttf"}
        Private Shared dejavufiles() As String = {"DejaVuSans.ttf", "DejaVuSans-Bold.ttf", "DejaVuSans-Oblique.ttf", "DejaVuSans-BoldOblique.ttf"}
        Private Const dejavudir As String = "/usr/share/fonts/truetype/dejavu/"
        Private Const droidfile As String = "/usr/share/fonts/truetype/droid/DroidSansFallbackFull.ttf"
        Private Shared nanumfiles() As String = {"/usr/share/fonts/truetype/nanum/NanumGothic.ttf", "/usr/share/fonts/truetype/nanum/NanumGothicBold.ttf"}

        Friend Shared Sub register()
            If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New fontresolver()
        End Sub

        Friend Shared ReadOnly Property measure As XGraphics
            Get
                If _measure Is Nothing Then _measure = XGraphics.CreateMeasureContext(New XSize(2000, 2000), XGraphicsUnit.Point, XPageDirection.Downwards, Nothing)
                Return _measure
            End Get
        End Property

        Private Shared Function westernfile(ByVal style As Integer) As String
            For Each dir As String In fontdirs
                If IO.File.Exists(dir & liberationfiles(style)) Then Return dir & liberationfiles(style)
            Next
            Return dejavudir & dejavufiles(style)
        End Function

        'the face name handed to PDFsharp is the file's path
        Public Function ResolveTypeface(ByVal familyName As String, ByVal isBold As Boolean, ByVal isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            If familyName = cjk AndAlso IO.File.Exists(droidfile) Then Return New FontResolverInfo(droidfile, isBold, isItalic)
            If familyName = hangul AndAlso IO.File.Exists(nanumfiles(If(isBold, 1, 0))) Then Return New FontResolverInfo(nanumfiles(If(isBold, 1, 0)), False, isItalic)
            Return New FontResolverInfo(westernfile(If(isBold, 1, 0) + If(isItalic, 2, 0)))
        End Function

        Public Function GetFont(ByVal faceName As String) As Byte() Implements IFontResolver.GetFont
            Return IO.File.ReadAllBytes(faceName)
        End Function
    End Class

End Namespace
