Imports System.Drawing.Imaging
Imports System.Text.RegularExpressions
Imports JPEGtoPDF

Public Class ConvertTests

    <Fact>
    Public Sub One_PDF_holds_every_image_page_in_list_order_on_pages_sized_to_each_image()
        Dim folder As String = NewFolder()
        WriteImage(Path.Combine(folder, "a.jpg"), 40, ImageFormat.Jpeg, 72, 30)
        WriteImage(Path.Combine(folder, "b.jpg"), 300, ImageFormat.Jpeg, 300, 150)
        WriteImage(Path.Combine(folder, "c.png"), 30, ImageFormat.Png, 72, 20)
        WriteImage(Path.Combine(folder, "d.tif"), 50, ImageFormat.Tiff, 72, 20, 40)
        Dim form As frmMulti = WindowWithImages(folder, "a.jpg", "b.jpg", "c.png", "d.tif")
        form.Option1.Checked = True
        form.Text3.Text = "all"

        Assert.True(JPEGtoPDF_Convert_SinglePDF())

        Dim pdf As New PdfFile(Path.Combine(folder, "out", "all.PDF"))
        ' Each page is the image at its resolution plus half-inch margins.
        Assert.Equal(New String() {"0 0 112 102", "0 0 144 108", "0 0 102 92", "0 0 122 92", "0 0 122 112"}, pdf.Pages.Select(Function(p) pdf.MediaBox(p)).ToArray())
        Assert.Equal(New String() {"40 30", "300 150", "30 20", "50 20", "50 40"}, pdf.Pages.Select(Function(p) Regex.Match(pdf.Images(p).Single(), "/Width (\d+)\n/Height (\d+)").Result("$1 $2")).ToArray())
        Assert.Matches("1 0 0 1 36.0 36.0 cm\n.*\n72.0 0 0 36.0 0 0 cm\n/I1_0 Do", pdf.Content(pdf.Pages(1)))
    End Sub

    <Fact>
    Public Sub A_fixed_page_size_in_cm_centres_the_image_within_the_margins()
        Dim folder As String = NewFolder()
        WriteImage(Path.Combine(folder, "square.jpg"), 288, ImageFormat.Jpeg, 72, 288)
        Dim form As frmMulti = WindowWithImages(folder, "square.jpg")
        form.RadioButton2.Checked = True

        Assert.True(JPEGtoPDF_Convert_SinglePDF())

        Dim pdf As New PdfFile(Path.Combine(folder, "out", form.Text3.Text & ".PDF"))
        Assert.Equal("0 0 612 792", pdf.MediaBox(pdf.Pages.Single()))
        Assert.Matches("1 0 0 1 162.0 252.0 cm\n.*\n288.0 0 0 288.0 0 0 cm", pdf.Content(pdf.Pages.Single()))
    End Sub

    <Fact>
    Public Sub Shrink_and_stretch_fit_the_image_to_the_printable_area()
        Dim folder As String = NewFolder()
        WriteImage(Path.Combine(folder, "tall.jpg"), 100, ImageFormat.Jpeg, 72, 1000)
        WriteImage(Path.Combine(folder, "small.jpg"), 100, ImageFormat.Jpeg, 72, 50)
        Dim form As frmMulti = WindowWithImages(folder, "tall.jpg", "small.jpg")
        form.Check2.Checked = True

        Assert.True(JPEGtoPDF_Convert_SinglePDF())

        Dim pdf As New PdfFile(Path.Combine(folder, "out", form.Text3.Text & ".PDF"))
        ' A letter page with half-inch margins prints 540 x 720 points.
        Assert.Contains(vbLf & "72.0 0 0 720.0 0 0 cm", pdf.Content(pdf.Pages(0)))
        Assert.Contains(vbLf & "540.0 0 0 270.0 0 0 cm", pdf.Content(pdf.Pages(1)))
    End Sub

    <Fact>
    Public Sub One_PDF_per_image_page_is_named_after_the_image_and_its_page()
        Dim folder As String = NewFolder()
        WriteImage(Path.Combine(folder, "photo.jpg"), 40, ImageFormat.Jpeg, 72, 30)
        WriteImage(Path.Combine(folder, "scan.tif"), 50, ImageFormat.Tiff, 72, 20, 30, 40)
        ' A GIF of two frames, which GDI+ keeps along Time, not Page, gives one PDF
        File.WriteAllBytes(Path.Combine(folder, "two.gif"), New Byte() {&H47, &H49, &H46, &H38, &H39, &H61, 2, 0, 2, 0, &HF0, 0, 0, &HFF, 0, 0, 0, 0, 0, &H21, &HF9, 4, 0, 0,
            0, 0, 0, &H21, &HFF, &HB, &H4E, &H45, &H54, &H53, &H43, &H41, &H50, &H45, &H32, &H2E, &H30, 3, 1, 0, 0, 0, &H2C, 0,
            0, 0, 0, 2, 0, 2, 0, 0, 2, 2, &H84, &H51, 0, &H21, &HF9, 4, 0, 0, 0, 0, 0, &H2C, 0, 0,
            0, 0, 2, 0, 2, 0, &H80, 0, 0, &HFF, 0, 0, 0, 2, 2, &H84, &H51, 0, &H3B})
        WindowWithImages(folder, "photo.jpg", "scan.tif", "two.gif")

        Assert.True(JPEGtoPDF_Convert_MultiPDF())

        Assert.Equal(New String() {"photo_JPG.PDF", "scan_1of3_TIF.PDF", "scan_2of3_TIF.PDF", "scan_3of3_TIF.PDF", "two_GIF.PDF"}, Directory.GetFiles(Path.Combine(folder, "out")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
        Assert.Contains("/Height 30" & vbLf, New PdfFile(Path.Combine(folder, "out", "scan_2of3_TIF.PDF")).Images(New PdfFile(Path.Combine(folder, "out", "scan_2of3_TIF.PDF")).Pages.Single()).Single())
    End Sub

    <Fact>
    Public Sub An_existing_PDF_is_replaced_without_a_question_in_command_mode()
        Dim folder As String = NewFolder()
        WriteImage(Path.Combine(folder, "a.jpg"), 40, ImageFormat.Jpeg, 72, 30)
        Dim form As frmMulti = WindowWithImages(folder, "a.jpg")
        Directory.CreateDirectory(form.Text1.Text)
        File.WriteAllText(Path.Combine(form.Text1.Text, "old.PDF"), "an older file that is much longer than the new PDF will be" & New String("x"c, 9000))
        form.Text3.Text = "old"

        JPEGtoPDF_InCMDmode = True
        Try
            Assert.True(JPEGtoPDF_Convert_SinglePDF())
        Finally
            JPEGtoPDF_InCMDmode = False
        End Try

        Assert.Single(New PdfFile(Path.Combine(form.Text1.Text, "old.PDF")).Pages)
    End Sub

    <Fact>
    Public Sub A_JPEG_2000_image_is_embedded_as_it_is()
        Dim folder As String = NewFolder()
        File.WriteAllBytes(Path.Combine(folder, "pic.jp2"), Jp2Bytes)
        WindowWithImages(folder, "pic.jp2")

        Assert.True(JPEGtoPDF_Convert_SinglePDF())

        Dim pdf As New PdfFile(Path.Combine(folder, "out", MainWindow.Text3.Text & ".PDF"))
        Dim image As String = pdf.Images(pdf.Pages.Single()).Single()
        Assert.Contains("/Filter /JPXDecode", image)
        Assert.EndsWith(System.Text.Encoding.GetEncoding(28591).GetString(Jp2Bytes) & vbLf & "endstream" & vbLf, image)
    End Sub

    <Fact>
    Public Sub A_folder_dropped_in_command_mode_leaves_command_mode_on()
        Dim folder As String = NewFolder()
        Dim inner As String = Path.Combine(folder, "scans")
        Directory.CreateDirectory(inner)
        WriteImage(Path.Combine(inner, "x.jpg"), 40, ImageFormat.Jpeg, 72, 30)
        Dim form As frmMulti = FreshWindow()
        form.Text1.Text = folder
        form.Text3.Text = "old"
        File.WriteAllText(Path.Combine(folder, "old.PDF"), "an older file")
        Dim converted As Boolean

        JPEGtoPDF_InCMDmode = True
        Try
            RaiseControlEvent(form.ListView1, "OnDragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, New String() {inner}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
            Assert.Empty(AnswerDialogs(ClickButton("No"), Sub() converted = JPEGtoPDF_Convert_SinglePDF()))
        Finally
            JPEGtoPDF_InCMDmode = False
        End Try

        Assert.True(converted)
        Assert.Single(New PdfFile(Path.Combine(folder, "old.PDF")).Pages)
    End Sub

    <Fact>
    Public Sub A_converted_PNG_or_TIFF_can_be_saved_over_afterwards()
        Dim folder As String = NewFolder()
        WriteImage(Path.Combine(folder, "c.png"), 30, ImageFormat.Png, 72, 20)
        WriteImage(Path.Combine(folder, "d.tif"), 50, ImageFormat.Tiff, 72, 20, 40)
        WindowWithImages(folder, "c.png", "d.tif")

        Assert.True(JPEGtoPDF_Convert_SinglePDF())

        For Each image As String In New String() {"c.png", "d.tif"}
            File.WriteAllBytes(Path.Combine(folder, image), File.ReadAllBytes(Path.Combine(folder, image)))
        Next
    End Sub

    ' Lists JPEG pictures under these names (a ".gif" is listed by its existence alone), then
    ' writes text over those named unreadable, as if they were replaced after being listed.
    Private Shared Sub ListImagesThenSpoil(ByVal folder As String, ByVal imageNames() As String, ByVal ParamArray unreadable() As String)
        For Each image As String In imageNames
            WriteImage(Path.Combine(folder, image), 40, ImageFormat.Jpeg, 72, 30)
        Next
        WindowWithImages(folder, imageNames)
        For Each image As String In unreadable
            File.WriteAllText(Path.Combine(folder, image), "not an image")
        Next
    End Sub

    <Fact>
    Public Sub One_PDF_per_image_answered_No_at_an_unreadable_image_stops_and_leaves_no_file_behind_or_open()
        Dim openFiles As Integer = FileNum_GetOpenFileCount()

        For Each unreadable As String In New String() {"a.gif", "a.jpg"}
            Dim folder As String = NewFolder()
            ListImagesThenSpoil(folder, New String() {unreadable, "b.jpg"}, unreadable)

            Assert.Equal(New String() {"Error Converting Image"}, AnswerDialogs(ClickButton("No"), Sub() JPEGtoPDF_Convert_MultiPDF()).ToArray())

            Assert.Empty(Directory.GetFiles(Path.Combine(folder, "out")))
            Assert.Equal(openFiles, FileNum_GetOpenFileCount())
        Next
    End Sub

    <Fact>
    Public Sub One_PDF_per_image_answered_Yes_at_unreadable_images_writes_only_the_readable_ones()
        Dim folder As String = NewFolder()
        ListImagesThenSpoil(folder, New String() {"a.jpg", "b.gif", "c.jpg", "d.jpg"}, "b.gif", "c.jpg")
        Dim openFiles As Integer = FileNum_GetOpenFileCount()
        Dim converted As Boolean

        Assert.Equal(New String() {"Error Converting Image", "Error Converting Image"}, AnswerDialogs(ClickButton("Yes"), Sub() converted = JPEGtoPDF_Convert_MultiPDF()).ToArray())

        Assert.True(converted)
        Assert.Equal(openFiles, FileNum_GetOpenFileCount())
        Assert.Equal(New String() {"a_JPG.PDF", "d_JPG.PDF"}, Directory.GetFiles(Path.Combine(folder, "out")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
        For Each written As String In Directory.GetFiles(Path.Combine(folder, "out"))
            Dim pdf As New PdfFile(written)
            Assert.Contains("/Width 40" & vbLf, pdf.Images(pdf.Pages.Single()).Single())
        Next
    End Sub

End Class
