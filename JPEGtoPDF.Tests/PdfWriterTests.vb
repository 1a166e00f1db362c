Imports System.Drawing.Imaging
Imports JPEGtoPDF

Public Class PdfWriterTests

    ' Writes one page per JPEG through clsPDF as JPEGtoPDF_Convert_SinglePDF does.
    Private Shared Function WritePdf(ByVal pdfName As String, ByVal ParamArray jpegNames() As String) As Boolean
        Dim fileNumber As Integer
        Dim writer As clsPDF = CreatePdf(pdfName, fileNumber)
        Dim w, h, dpiX, dpiY, bitsPerPixel, bitsPerComponent As Integer, icc As Boolean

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

    <Fact>
    Public Sub A_coloured_line_is_stroked_in_its_colour_and_turned_text_runs_counter_clockwise()
        Dim pdfName As String = Path.Combine(NewFolder(), "drawn.pdf")
        Dim fileNumber As Integer
        Dim writer As clsPDF = CreatePdf(pdfName, fileNumber)

        Assert.True(writer.PDFwrite_AddRes_Type1Font(pdfName, "Helvetica", "F1", fileNumber))
        Assert.True(writer.PDFwrite_BeginPage(pdfName, 200, 200, fileNumber))
        Assert.True(writer.PDFwrite_AddPageObject_Line(pdfName, 10, 10, 190, 10, 2, 255, 0, 0, fileNumber))
        Assert.True(writer.PDFwrite_AddPageObject_Text(pdfName, "Up", 100, 100, "F1", 12, 90, 0, 0, 0, 100, 0, fileNumber))
        Assert.True(writer.PDFwrite_AddPageObject_Text_Bytes(pdfName, New Byte() {85, 112}, 2, 120, 100, "F1", 12, 90, 0, 0, 0, 100, 0, 0, fileNumber))
        Assert.True(writer.PDFwrite_AddPageObject_Line(pdfName, 10, 20, 190, 20, 1, 0, 0, 0, fileNumber))
        Assert.True(writer.PDFwrite_EndPage(pdfName, fileNumber))
        ClosePdf(writer, pdfName, fileNumber)

        Dim pdf As New PdfFile(pdfName)
        Dim content As String = pdf.Content(pdf.Pages.Single())
        ' the red line sets the stroking colour and sets it back to black after S
        Assert.Contains("1.0 0 0 RG" & vbLf & "2.0 w" & vbLf & "0 J" & vbLf & "10.0 10.0 m" & vbLf & "190.0 10.0 l" & vbLf & "S" & vbLf & "0 0 0 RG" & vbLf, content)
        Assert.DoesNotContain(" rg", content)
        ' 90 degrees counter-clockwise: the x axis turns to point up the page
        Assert.Equal(2, content.Split(New String() {"0.0 1.0 -1.0 0.0 0 0 cm" & vbLf}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub Resources_keep_their_own_images_their_grey_range_and_a_placed_link()
        Dim pdfName As String = Path.Combine(NewFolder(), "resources.pdf")
        Dim fileNumber As Integer
        Dim grey() As Byte = {0, 128, 255, 64}
        Dim writer As clsPDF = CreatePdf(pdfName, fileNumber)

        Assert.True(writer.PDFwrite_AddRes_ImageDataS_Group4(pdfName, "abc", 3, 8, 2, "G0", fileNumber))
        Assert.True(writer.PDFwrite_AddRes_ImageDataS_Group4(pdfName, "defgh", 5, 16, 4, "G1", fileNumber))
        Assert.True(writer.PDFwrite_AddRes_ColoredTilePatternBytes_8bitGrey(pdfName, "P1", 0, 0, 0, grey, 4, 2, 2, 10, 10, 10, 10, 0, 0, fileNumber))
        Assert.True(writer.PDFwrite_AddRes_Annotation_WebLink(pdfName, 10, 10, 60, 30, "http://example.com/", "L1", fileNumber))
        Assert.True(writer.PDFwrite_BeginPage(pdfName, 100, 100, fileNumber))
        Assert.True(writer.PDFwrite_AddPageObject_ImageRef_1bit(pdfName, 0, 100, 8, 2, 0, "G0", 0, 0, 0, fileNumber))
        Assert.True(writer.PDFwrite_AddPageObject_ImageRef_1bit(pdfName, 0, 50, 16, 4, 0, "G1", 0, 0, 0, fileNumber))
        Assert.True(writer.PDFwrite_AddPageObject_ColoredPatternRect(pdfName, 0, 0, 20, 20, "P1", fileNumber))
        Assert.True(writer.PDFwrite_AddPageObject_Annotation(pdfName, "L1", fileNumber))
        Assert.True(writer.PDFwrite_EndPage(pdfName, fileNumber))
        ClosePdf(writer, pdfName, fileNumber)

        Dim pdf As New PdfFile(pdfName)
        Dim page As String = pdf.Pages.Single()
        Dim images As List(Of String) = pdf.Images(page)
        Assert.Equal(2, images.Count)
        Assert.Contains("/Width 8" & vbLf, images(0))
        Assert.Contains("/Width 16" & vbLf, images(1))
        ' 8-bit grey samples decode into the 0 to 1 grey range
        Assert.Contains("/BPC 8" & vbLf & "/D [1 0]" & vbLf, pdf.Reference(pdf.Reference(page, "/Resources"), "/P1"))
        Dim annots As String = pdf.Reference(page, "/Annots")
        Assert.Contains("/URI (http://example.com/)", pdf.ObjectText(CInt(Text.RegularExpressions.Regex.Match(annots, "\[(\d+) 0 R").Groups(1).Value)))
    End Sub

    <Fact>
    Public Sub Group_boxes_keep_a_decimal_point_where_the_culture_uses_a_comma()
        Dim pdfName As String = Path.Combine(NewFolder(), "groups.pdf")
        Dim writer As clsPDF = Nothing
        Dim fileNumber As Integer
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            writer = CreatePdf(pdfName, fileNumber, "1.4")
            Assert.True(writer.PDFwrite_AddRes_TransparencyGroup(pdfName, "T1", New String() {}, 0, 100.5, 50.25, "GS1", fileNumber))
            Assert.True(writer.PDFwrite_AddRes_TransparencyGroupEX(pdfName, "T2", New String() {}, New Double() {}, New Double() {}, New Double() {}, New Double() {}, 0, 20.75, 10.5, "GS1", fileNumber))
            ClosePdf(writer, pdfName, fileNumber)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try

        Dim text As String = File.ReadAllText(pdfName)
        Assert.Contains("/BBox [0 0 100.5 50.25]" & vbLf, text)
        Assert.Contains("/BBox [0 0 20.75 10.5]" & vbLf, text)
    End Sub

    <Fact>
    Public Sub A_blank_page_is_added_to_a_copy_under_the_output_name()
        Dim folder As String = NewFolder()
        Dim pdfName As String = Path.Combine(folder, "one.pdf")
        Dim outName As String = Path.Combine(folder, "two.pdf")
        Assert.True(WritePdf(pdfName, WriteImage(Path.Combine(folder, "a.jpg"), 40, ImageFormat.Jpeg, 72, 30)))
        Dim before() As Byte = File.ReadAllBytes(pdfName)

        Assert.True(New clsPDF().PDFfile_AddBlankPage(pdfName, outName, 2, 3))

        Assert.Equal(before, File.ReadAllBytes(pdfName))
        Dim pdf As New PdfFile(outName)
        Assert.Equal(New String() {"0 0 60 50", "0 0 144 216"}, pdf.Pages.Select(Function(p) pdf.MediaBox(p)).ToArray())
    End Sub

End Class
