Imports System.Drawing.Imaging
Imports System.Text.RegularExpressions
Imports JPEGtoPDF

''' <summary>
''' clsPDF's page and resource calls on a file being written, and its reading of an existing PDF
''' when it is carried into a new one.
''' </summary>
Public Class PdfReaderTests

    ' Starts a PDF of one page per JPEG, as JPEGtoPDF_Convert_SinglePDF does, and leaves the last
    ' page open for the caller to add to and close.
    Private Shared Function StartPdf(ByVal pdfName As String, ByRef fileNumber As Integer, ByVal ParamArray jpegNames() As String) As clsPDF
        Dim writer As clsPDF = CreatePdf(pdfName, fileNumber)
        Dim w, h, dpiX, dpiY, bitsPerPixel, bitsPerComponent As Integer, icc As Boolean

        For i As Integer = 0 To jpegNames.Length - 1
            Assert.True(JPGread_GetImageInfo(jpegNames(i), w, h, dpiX, dpiY, bitsPerPixel, bitsPerComponent, icc, 1))
            Assert.True(writer.PDFwrite_AddRes_Jpeg(pdfName, jpegNames(i), w, h, bitsPerComponent, bitsPerPixel, "I" & i, fileNumber))
            Assert.True(writer.PDFwrite_BeginPage(pdfName, w + 20, h + 20, fileNumber))
            Assert.True(writer.PDFwrite_AddPageObject_ImageRef(pdfName, 10, h + 10, w, h, 0, "I" & i, bitsPerPixel, fileNumber))
            If i < jpegNames.Length - 1 Then Assert.True(writer.PDFwrite_EndPage(pdfName, fileNumber))
        Next
        Return writer
    End Function

    <Fact>
    Public Sub The_open_page_lists_its_images_and_deleting_past_the_last_page_keeps_the_pages_before()
        Dim folder As String = NewFolder()
        Dim pdfName As String = Path.Combine(folder, "two.pdf")
        Dim fileNumber As Integer
        Dim writer As clsPDF = StartPdf(pdfName, fileNumber, WriteImage(Path.Combine(folder, "a.jpg"), 40, ImageFormat.Jpeg, 72, 30), WriteImage(Path.Combine(folder, "b.jpg"), 20, ImageFormat.Jpeg, 72, 50))
        Dim imageIDs() As String = Nothing, imageCount As Integer = -1

        Assert.True(writer.PDFwrite_GetCurrentPageImages(pdfName, imageIDs, imageCount))
        Assert.Equal(1, imageCount)
        Assert.Equal("I1", imageIDs(0))

        Assert.True(writer.PDFwrite_DeletePages(pdfName, 1, 5))
        Assert.Equal(1, writer.PDFwrite_GetNumPages(pdfName))
        ClosePdf(writer, pdfName, fileNumber)

        Dim pdf As New PdfFile(pdfName)
        Assert.Equal("0 0 60 50", pdf.MediaBox(pdf.Pages.Single()))
    End Sub

    <Fact>
    Public Sub A_graphics_state_without_overprint_keeps_its_opacity()
        Dim pdfName As String = Path.Combine(NewFolder(), "gs.pdf")
        Dim fileNumber As Integer
        Dim writer As clsPDF = CreatePdf(pdfName, fileNumber)

        Assert.True(writer.PDFwrite_AddRes_ExtGState(pdfName, "GS1", False, False, False, "", 50, 25, fileNumber))
        ClosePdf(writer, pdfName, fileNumber)

        Dim gs As String = New PdfFile(pdfName).ObjectText(2)
        Assert.Contains("/Type /ExtGState", gs)
        Assert.Contains("/CA 0.5" & vbLf, gs)
        Assert.Contains("/ca 0.25" & vbLf, gs)
    End Sub

    <Fact>
    Public Sub Wrapped_text_breaks_a_word_longer_than_the_line_and_writes_all_of_it()
        Dim pdfName As String = Path.Combine(NewFolder(), "wrap.pdf")
        Dim fileNumber, lineCount As Integer, lastLineWidth As Double
        Dim widths(255) As Integer
        For i As Integer = 0 To 255 : widths(i) = 500 : Next
        Dim writer As clsPDF = CreatePdf(pdfName, fileNumber)

        Assert.True(writer.PDFwrite_AddRes_Type1Font(pdfName, "Helvetica", "F1", fileNumber))
        Assert.True(writer.PDFwrite_BeginPage(pdfName, 100, 100, fileNumber))
        ' 10 points of 500 units give 5 points a letter, so four fit in a 20 point line
        Assert.True(writer.PDFwrite_AddPageObject_WrapText(pdfName, "to abcdefghij", 10, 80, "F1", 10, 0, 0, 0, 0, 20, widths, 256, "L", 12, lineCount, lastLineWidth, -1, fileNumber))
        ClosePdf(writer, pdfName, fileNumber)

        Assert.Equal(4, lineCount)
        Dim pdf As New PdfFile(pdfName)
        Dim shown As String() = Regex.Matches(pdf.Content(pdf.Pages.Single()), "\((.*)\) Tj").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
        Assert.Equal(New String() {"to", "abcd", "efgh", "ij"}, shown)
    End Sub

    <Fact>
    Public Sub A_page_whose_contents_name_an_array_of_a_later_generation_gets_that_array_with_the_overlay()
        Dim folder As String = NewFolder()
        Dim existingName As String = Path.Combine(folder, "existing.pdf")
        Dim outName As String = Path.Combine(folder, "out.pdf")
        ' Object 3, the page's contents array, was rewritten once, so it has generation 1
        Dim bodies() As String = {"<</Type /Pages /Kids [2 0 R] /Count 1>>", "<</Type /Page /Parent 1 0 R /MediaBox [0 0 50 50] /Contents 3 1 R /Resources << /ProcSet [/PDF] >> >>",
            "[4 0 R]", "<</Length 8>>" & vbLf & "stream" & vbLf & "0 0 m S" & vbLf & "endstream", "<</Type /Catalog /Pages 1 0 R>>"}
        Dim gens() As Integer = {0, 0, 1, 0, 0}
        Dim text As New System.Text.StringBuilder("%PDF-1.3" & vbLf)
        Dim xref As String = "xref" & vbLf & "0 6" & vbLf & "0000000000 65535 f " & vbLf
        For i As Integer = 0 To 4
            xref &= text.Length.ToString("0000000000") & " " & gens(i).ToString("00000") & " n " & vbLf
            text.Append((i + 1) & " " & gens(i) & " obj" & vbLf & bodies(i) & vbLf & "endobj" & vbLf)
        Next
        File.WriteAllText(existingName, text.ToString() & xref & "trailer" & vbLf & "<</Size 6 /Root 5 0 R>>" & vbLf & "startxref" & vbLf & text.Length & vbLf & "%%EOF" & vbLf)
        Dim jpegName As String = WriteImage(Path.Combine(folder, "a.jpg"), 40, ImageFormat.Jpeg, 72, 30)
        Dim w, h, dpiX, dpiY, bitsPerPixel, bitsPerComponent As Integer, icc As Boolean
        Assert.True(JPGread_GetImageInfo(jpegName, w, h, dpiX, dpiY, bitsPerPixel, bitsPerComponent, icc, 1))

        Dim editor As New clsPDF()
        Dim fileNumber As Integer
        Assert.True(editor.PDFwrite_CreateFileFromExistingFile(existingName, outName))
        FileNum_OpenBINARY(outName, fileNumber)
        Assert.True(editor.PDFwrite_AddRes_Jpeg(outName, jpegName, w, h, bitsPerComponent, bitsPerPixel, "I0", fileNumber))
        Assert.True(editor.PDFwrite_OverlayPageWithXObject(outName, 0, "I0", 0, 0, 40, 30, 0, False, fileNumber))
        ClosePdf(editor, outName, fileNumber)

        Dim outText As String = File.ReadAllText(outName)
        Dim kid As String = Regex.Match(outText.Substring(outText.LastIndexOf("/Type /Pages")), "/Kids \[(\d+) 0 R\]").Groups(1).Value
        Dim page As String = Regex.Match(outText, "(?s)\n" & kid & " 0 obj\n(.*?)endobj").Groups(1).Value
        Assert.Matches("/Contents \[ 4 0 R \d+ 0 R \]", page)
    End Sub

End Class
