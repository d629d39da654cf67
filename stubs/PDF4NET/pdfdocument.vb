' Stand-in for O2S.Components.PDF4NET (PDF4NET Compact): the document, its pages and the
' document information, handed on to PDFsharp. Only the members the program calls.
Imports PdfSharp.Drawing

Namespace O2S.Components.PDF4NET

    Public Enum PDFPageSize
        A4 = 0
        PDFPageA4 = 0
    End Enum

    Public Enum PDFPageOrientation
        Portrait = 0
        Landscape = 1
    End Enum

    Public Class PDFDocumentInformation
        Public Property Creator As String
        Public Property Author As String
        Public Property Producer As String
    End Class

    Public Class PDFDocument
        Friend doc As New PdfSharp.Pdf.PdfDocument()
        Private pagelist As New List(Of PDFPage)

        Public Property SecurityManager As Security.PDFSecurityManager
        Public Property DocumentInformation As PDFDocumentInformation

        Public ReadOnly Property Pages As PDFPageCollection
            Get
                Return New PDFPageCollection(pagelist)
            End Get
        End Property

        Public Function AddPage() As PDFPage
            Dim page As New PDFPage(doc.AddPage())
            pagelist.Add(page)
            Return page
        End Function

        Public Sub Save(ByVal filename As String)
            'drawing on a page ends when the document is saved
            For Each page As PDFPage In pagelist
                page.closecanvas()
            Next
            If DocumentInformation IsNot Nothing Then
                doc.Info.Creator = DocumentInformation.Creator
                doc.Info.Author = DocumentInformation.Author
                'PDFsharp keeps its own name as producer and adds this one in brackets
                doc.Info.Elements.SetString("/Producer", DocumentInformation.Producer)
            End If
            If SecurityManager IsNot Nothing Then SecurityManager.apply(doc)
            doc.Save(filename)
        End Sub

        Public Sub Dispose()
            doc.Dispose()
        End Sub
    End Class

    Public Class PDFPageCollection
        Private pagelist As List(Of PDFPage)

        Friend Sub New(ByVal pages As List(Of PDFPage))
            pagelist = pages
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pagelist.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As PDFPage
            Get
                Return pagelist(index)
            End Get
        End Property
    End Class

    Public Class PDFPage
        Private page As PdfSharp.Pdf.PdfPage
        Private gfx As Graphics.PDFGraphics

        Friend Sub New(ByVal p As PdfSharp.Pdf.PdfPage)
            page = p
        End Sub

        Public WriteOnly Property Size As PDFPageSize
            Set(ByVal value As PDFPageSize)
                ' The value is not read, so every page becomes A4, where PDF4NET sets the size it
                ' is given.
                page.Size = PdfSharp.PageSize.A4
            End Set
        End Property

        Public WriteOnly Property Orientation As PDFPageOrientation
            Set(ByVal value As PDFPageOrientation)
                page.Orientation = If(value = PDFPageOrientation.Landscape, PdfSharp.PageOrientation.Landscape, PdfSharp.PageOrientation.Portrait)
            End Set
        End Property

        Public ReadOnly Property Width As Double
            Get
                Return page.Width.Point
            End Get
        End Property

        'points, origin top left, y downwards; made on first use, after size and orientation are set
        Public ReadOnly Property Canvas As Graphics.PDFGraphics
            Get
                If gfx Is Nothing Then gfx = New Graphics.PDFGraphics(XGraphics.FromPdfPage(page))
                Return gfx
            End Get
        End Property

        Friend Sub closecanvas()
            If gfx IsNot Nothing Then gfx.close()
            gfx = Nothing
        End Sub
    End Class

End Namespace
