Imports System.Drawing.Imaging
Imports JPEGtoPDF

Public Class PdfWriterTests

    ' Writes one page per JPEG through clsPDF as JPEGtoPDF_Convert_SinglePDF does.
    Private Shared Function WritePdf(ByVal pdfName As String, ByVal ParamArray jpegNames() As String) As Boolean
        Dim writer As New clsPDF()
        Dim fileNumber As Integer
        Dim w, h, dpiX, dpiY, bitsPerPixel, bitsPerComponent As Integer, icc As Boolean

        Assert.True(writer.PDFwrite_CreateFile(pdfName, "1.3"))
        FileNum_OpenBINARY(pdfName, fileNumber)
        For i As Integer = 0 To jpegNames.Length - 1
            Assert.True(JPGread_GetImageInfo(jpegNames(i), w, h, dpiX, dpiY, bitsPerPixel, bitsPerComponent, icc, 1))
            Assert.True(writer.PDFwrite_AddRes_Jpeg(pdfName, jpegNames(i), w, h, bitsPerComponent, bitsPerPixel, "I" & i, fileNumber))
            Assert.False(writer.PDFwrite_AddRes_Jpeg(pdfName, jpegNames(0), w, h, bitsPerComponent, bitsPerPixel, "I" & i, fileNumber))
            Assert.True(writer.PDFwrite_BeginPage(pdfName, w + 20, h + 20, fileNumber))
            Assert.True(writer.PDFwrite_AddPageObject_ImageRef(pdfName, 10, h + 10, w, h, 0, "I" & i, bitsPerPixel, fileNumber))
            Assert.True(writer.PDFwrite_EndPage(pdfName, fileNumber))
        Next
        WritePdf = writer.PDFwrite_CloseFile(pdfName, fileNumber)
        FileNum_Close(fileNumber)
    End Function

    <Fact>
    Public Sub A_two_page_PDF_has_a_true_xref_a_page_tree_of_both_sizes_and_draws_each_image()
        Dim folder As String = NewFolder()
        Dim pdfName As String = Path.Combine(folder, "two.pdf")

        Assert.True(WritePdf(pdfName, WriteImage(Path.Combine(folder, "a.jpg"), 40, ImageFormat.Jpeg, 72, 30), WriteImage(Path.Combine(folder, "b.jpg"), 20, ImageFormat.Jpeg, 72, 50)))

        Dim pdf As New PdfFile(pdfName)
        Assert.Equal(New String() {"0 0 60 50", "0 0 40 70"}, pdf.Pages.Select(Function(p) pdf.MediaBox(p)).ToArray())
        For i As Integer = 0 To 1
            Assert.Contains("/I" & i & " Do", pdf.Content(pdf.Pages(i)))
            Assert.Contains("/Width " & {40, 20}(i) & vbLf, pdf.Images(pdf.Pages(i)).Single())
        Next
        Assert.StartsWith("%PDF-1.3" & vbLf, File.ReadAllText(pdfName))
    End Sub

    <Fact>
    Public Sub A_file_with_no_page_closes_into_an_empty_page_tree()
        Dim pdfName As String = Path.Combine(NewFolder(), "empty.pdf")

        Assert.True(WritePdf(pdfName))

        Assert.Empty(New PdfFile(pdfName).Pages)
    End Sub

End Class
