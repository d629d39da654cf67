' Stand-in for O2S.Components.PDF4NET.Security (PDF4NET Compact): passwords and permissions,
' applied with PDFsharp's RC4 128-bit security handler when the document is saved.

Namespace O2S.Components.PDF4NET.Security

    Public Enum EncryptionAlgorithm
        RC4 = 0
    End Enum

    Public Enum EncryptionKeySize
        Bits128 = 0
    End Enum

    'RC4 with a 128-bit key is the only choice the program makes, so those two settings are not read
    Public Class PDFSecurityManager
        Public Property EncryptionAlgorithm As EncryptionAlgorithm
        Public Property KeySize As EncryptionKeySize
        Public Property UserPassword As Byte()
        Public Property OwnerPassword As Byte()
        Public Property AllowPrint As Boolean
        Public Property FullQualityPrint As Boolean
        Public Property AllowModifyDocument As Boolean
        Public Property AllowExtractContent As Boolean
        Public Property AllowInteractiveEdit As Boolean
        Public Property AllowFormsFill As Boolean
        'PDFsharp has no separate permission for this one
        Public Property AllowAccessibilityExtractContent As Boolean
        Public Property AllowAssembleDocument As Boolean

        Friend Sub apply(ByVal doc As PdfSharp.Pdf.PdfDocument)
            With doc.SecuritySettings
                .UserPassword = text(UserPassword)
                .OwnerPassword = text(OwnerPassword)
                .PermitPrint = AllowPrint
                .PermitFullQualityPrint = FullQualityPrint
                .PermitModifyDocument = AllowModifyDocument
                .PermitExtractContent = AllowExtractContent
                .PermitAnnotations = AllowInteractiveEdit
                .PermitFormsFill = AllowFormsFill
                .PermitAssembleDocument = AllowAssembleDocument
            End With
            doc.SecurityHandler.SetEncryptionToV2With128Bits()
        End Sub

        Private Shared Function text(ByVal bytes As Byte()) As String
            If bytes Is Nothing Then Return ""
            Return System.Text.Encoding.ASCII.GetString(bytes)
        End Function
    End Class

End Namespace
