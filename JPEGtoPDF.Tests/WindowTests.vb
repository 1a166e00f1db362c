Imports System.Drawing.Imaging
Imports JPEGtoPDF

Public Class WindowTests

    <Fact>
    Public Sub The_start_opens_frmMulti_with_its_controls()
        Dim app As New Global.JPEGtoPDF.My.MyApplication()
        Global.JPEGtoPDF.My.MyProject.Forms.frmMulti = Nothing
        GetType(Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase).GetMethod("OnCreateMainForm", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(app, Nothing)

        Assert.Same(MainWindow, app.ApplicationContext.MainForm)
        MainWindow.Show()
        For Each ctl As Control In New Control() {MainWindow.ListView1, MainWindow.Text1, MainWindow.Text3, MainWindow.Text2, MainWindow.Text4, MainWindow.Text5, MainWindow.Text8, MainWindow.RadioButton2, MainWindow.RadioButton3, MainWindow.Option2, MainWindow.Option5, MainWindow.Check1, MainWindow.Check2}
            Assert.Same(MainWindow, ctl.FindForm())
        Next
        Assert.True(Directory.Exists(MainWindow.Text1.Text))
    End Sub

    <Fact>
    Public Sub AddFiles_lists_each_image_with_its_folder_and_skips_one_already_listed()
        Dim form As frmMulti = FreshWindow()
        Dim folder As String = NewFolder()
        WriteImage(Path.Combine(folder, "a.jpg"), 40, ImageFormat.Jpeg, 72, 30)
        WriteImage(Path.Combine(folder, "b.png"), 40, ImageFormat.Png, 72, 30)

        JPEGtoPDF_AddFiles(folder, New String() {"a.jpg", "b.png"}, 2)
        JPEGtoPDF_AddFiles(folder, New String() {"b.png"}, 1)

        Assert.Equal(New String() {"a.jpg", "b.png"}, form.ListView1.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
        Assert.All(form.ListView1.Items.Cast(Of ListViewItem), Sub(i) Assert.Equal(folder & Path.DirectorySeparatorChar, i.Tag))
    End Sub

    <Fact>
    Public Sub A_drop_of_a_folder_and_files_lists_the_images_and_skips_other_files_and_duplicates()
        Dim form As frmMulti = FreshWindow()
        Dim folder As String = NewFolder()
        Dim inner As String = Path.Combine(folder, "scans")
        Directory.CreateDirectory(inner)
        WriteImage(Path.Combine(inner, "x.jpg"), 40, ImageFormat.Jpeg, 72, 30)
        WriteImage(Path.Combine(inner, "y.png"), 40, ImageFormat.Png, 72, 30)
        File.WriteAllText(Path.Combine(inner, "notes.txt"), "not an image")
        Dim loneFile As String = WriteImage(Path.Combine(folder, "z.png"), 40, ImageFormat.Png, 72, 30)

        RaiseControlEvent(form.ListView1, "OnDragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, New String() {inner, loneFile, loneFile}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))

        Assert.Equal(New String() {"z.png", "x.jpg", "y.png"}, form.ListView1.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray())
        Assert.Equal(New String() {folder & "/", inner & "/", inner & "/"}, form.ListView1.Items.Cast(Of ListViewItem).Select(Function(i) i.Tag.ToString).ToArray())
    End Sub

    <Fact>
    Public Sub Switching_units_converts_page_size_and_margins()
        Dim form As frmMulti = FreshWindow()

        form.RadioButton2.Checked = True
        Assert.Equal("21.59", form.Text2.Text)
        Assert.Equal("1.27", form.Text5.Text)
        form.RadioButton3.Checked = True
        Assert.Equal("215.9", form.Text2.Text)
        form.RadioButton1.Checked = True
        Assert.Equal("8.5", form.Text2.Text)
    End Sub

    ' Types the name into the file dialog's name box and clicks the button of that caption.
    Private Shared Function ChooseFile(ByVal fileName As String, ByVal caption As String) As Action(Of Form)
        Return Sub(dialog)
                   dialog.Controls.OfType(Of ComboBox).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
                   ClickButton(caption)(dialog)
               End Sub
    End Function

    <Fact>
    Public Sub The_file_dialogs_take_a_pattern_ending_in_a_separator_and_give_the_chosen_file()
        Dim owner As Form = FreshWindow()
        Dim folder As String = NewFolder()
        WriteImage(Path.Combine(folder, "a.jpg"), 40, ImageFormat.Jpeg, 72, 30)
        Dim chosenFile As String = "", chosen As Boolean, selPath As String = "", selNames() As String = Nothing, selCount As Integer

        AnswerDialogs(ChooseFile("a.jpg", "Open"), Sub() chosenFile = CmDlgDLL_ShowOpen_SingleFile("Images", "*.jpg|", owner, folder), 500)
        Assert.Equal(Path.Combine(folder, "a.jpg"), chosenFile)
        AnswerDialogs(ChooseFile("a.jpg", "Open"), Sub() chosen = CmDlgDLL_ShowOpen("Images", "*.jpg|", owner, selPath, selNames, selCount, True, folder), 500)
        Assert.True(chosen)
        Assert.Equal(New String() {folder, "a.jpg"}, New String() {selPath, selNames.Single()})
        AnswerDialogs(ChooseFile("b.pdf", "Save"), Sub() chosenFile = CmDlgDLL_ShowSave("PDF files", "*.pdf|", owner, folder, "b.pdf", False), 500)
        Assert.Equal(Path.Combine(folder, "b.pdf"), chosenFile)

        chosen = False
        AnswerDialogs(ChooseFile("a.jpg", "Open"), Sub() chosen = CmDlgDLL_ShowOpenEx(New String() {"Images"}, New String() {"*.jpg"}, owner, selPath, selNames, selCount, True, folder), 500)
        Assert.True(chosen)
        Assert.Equal(New String() {folder, "a.jpg"}, New String() {selPath, selNames.Single()})
    End Sub

    <Fact>
    Public Sub The_font_dialog_offers_underline_unless_style_selection_is_disabled()
        Dim owner As Form = FreshWindow()
        Dim fontName As String = "", fontSize As Double, bold As Boolean, italic As Boolean, underline As Boolean, strike As Boolean, fontColor As Integer
        Dim underlineWhereOffered As Action(Of Form) = Sub(dialog)
                                                           Dim underlined As CheckBox = dialog.Controls.OfType(Of GroupBox).Single(Function(g) g.Text = "Effects").Controls.OfType(Of CheckBox).Single(Function(c) c.Text = "Underlined")
                                                           If underlined.Visible Then underlined.Checked = True
                                                           ClickButton("OK")(dialog)
                                                       End Sub

        AnswerDialogs(underlineWhereOffered, Sub() Assert.True(CmDlgDLL_ShowFont(owner, fontName, fontSize, bold, italic, underline, strike, fontColor)))
        Assert.True(underline)
        AnswerDialogs(underlineWhereOffered, Sub() Assert.True(CmDlgDLL_ShowFont(owner, fontName, fontSize, bold, italic, underline, strike, fontColor, True)))
        Assert.False(underline)
    End Sub

End Class
