' Tests of the PDF reports: the saved-results list is written through classpdfoutput, as the saved results
' screen writes it, and read back with PDFsharp.
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports PdfSharp.Pdf.Content
Imports PdfSharp.Pdf.Content.Objects

Public Class PdfReportTests
    Private Const Folder As String = "\SDMemory\ADP400\User\Exported\test\"

    ' Saved readings 1, 2, 3 … with three decimals, then the list of them as a PDF; returns its file path.
    Private Shared Function WriteList(ByVal readings As Integer) As String
        LayDatabases()
        lang.loadavailable(False)
        lang.loadlanguage("ENGLISH")
        users.loadfromdatabase()
        instrument.model = "ADP450"
        instrument.serialno = "54321"
        For i As Integer = 1 To readings
            Dim reading As New optics.classresult
            reading.reading = i + 0.125
            reading.numformat = &H32
            reading.batch = "B-" & i
            reading.datenum = New Date(2026, 3, 4, 5, 6, 7)
            reading.savetodatabase()
        Next
        Dim filter As New classconfig.classlogoptions.classfilteroptions
        filter.order = classconfig.classlogoptions.classfilteroptions.sortorder.oldestfirst
        If System.IO.Directory.Exists(AppFolder & "/User/Exported/test") Then System.IO.Directory.Delete(AppFolder & "/User/Exported/test", True)
        Assert.True(pdfoutput.outputsavedresultlist("list.pdf", Folder, New PictureBox, New PictureBox With {.Image = New Bitmap(70, 70)}, filter))
        Return AppFolder & "/User/Exported/test/list.pdf"
    End Function

    ' The text shown on a page: the strings of its text operators, in the order they are drawn.
    Private Shared Function PageText(ByVal page As PdfPage) As String
        Dim sb As New System.Text.StringBuilder()
        Collect(ContentReader.ReadContent(page), sb)
        Return sb.ToString()
    End Function

    Private Shared Sub Collect(ByVal obj As CObject, ByVal sb As System.Text.StringBuilder)
        If TypeOf obj Is CString Then
            sb.Append(CType(obj, CString).Value).Append(" ")
        ElseIf TypeOf obj Is COperator Then
            Collect(CType(obj, COperator).Operands, sb)
        ElseIf TypeOf obj Is CSequence Then
            For Each o As CObject In CType(obj, CSequence)
                Collect(o, sb)
            Next
        End If
    End Sub

    <Fact>
    Public Sub SavedResultListShowsTheSavedReadings()
        Using doc As PdfDocument = PdfReader.Open(WriteList(2), PdfDocumentOpenMode.Import)
            Assert.Equal(1, doc.PageCount)
            Assert.Equal(842, CInt(doc.Pages(0).Width.Point))
            Dim text As String = PageText(doc.Pages(0))
            Assert.Contains("54321", text)
            Assert.Contains("1.125", text)
            Assert.Contains("B-2", text)
            Assert.Contains("2.125", text)
        End Using
    End Sub

    ' Rows that pass the footer line go on a new page; every page's footer counts the pages at the end.
    <Fact>
    Public Sub LongListGoesOnOntoASecondPage()
        Using doc As PdfDocument = PdfReader.Open(WriteList(40), PdfDocumentOpenMode.Import)
            Assert.Equal(2, doc.PageCount)
            Assert.Contains("Page 1 of 2", PageText(doc.Pages(0)))
            Assert.Contains("40.125", PageText(doc.Pages(1)))
            Assert.Contains("Page 2 of 2", PageText(doc.Pages(1)))
        End Using
    End Sub

    ' The report opens without a password, but only its random owner password would let it be changed.
    <Fact>
    Public Sub ReportCannotBeChangedWithoutTheOwnerPassword()
        Dim file As String = WriteList(1)
        Assert.Throws(Of PdfReaderException)(Function() PdfReader.Open(file, "", PdfDocumentOpenMode.Modify))
    End Sub

End Class
