Option Explicit On

''' <summary>
''' The main window: the image list, the output file and the page options that modJPEGtoPDF
''' reads, and the buttons that add images and run the converters.
''' </summary>
Public Class frmMulti
    Inherits Form

    ''' <summary>
    ''' Friend, like the other option fields, so code outside this class can read the image list and
    ''' the page settings directly from the controls.
    ''' </summary>
    Friend ListView1 As New ListView()
    Friend Text1 As New TextBox()
    Friend Text3 As New TextBox()
    ''' <summary>
    ''' Text2 and Text4 hold the page width and height, and Text5 to Text8 hold the top, bottom,
    ''' left and right margins. All six numbers are in the unit given by unitIndex, and
    ''' Units_CheckedChanged rewrites them whenever that unit changes.
    ''' </summary>
    Friend Text2 As New TextBox()
    Friend Text4 As New TextBox()
    Friend Text5 As New TextBox()
    Friend Text6 As New TextBox()
    Friend Text7 As New TextBox()
    Friend Text8 As New TextBox()
    ''' <summary>
    ''' These are declared WithEvents because Units_CheckedChanged handles them. Their order here,
    ''' inches then cm then mm, is the 0, 1, 2 order that unitIndex uses.
    ''' </summary>
    Friend WithEvents RadioButton1 As New RadioButton()
    Friend WithEvents RadioButton2 As New RadioButton()
    Friend WithEvents RadioButton3 As New RadioButton()
    Friend Option1 As New RadioButton()
    Friend Option2 As New RadioButton()
    Friend Option4 As New RadioButton()
    Friend Option5 As New RadioButton()
    Friend Check1 As New CheckBox()
    Friend Check2 As New CheckBox()
    Friend WithEvents cmdAdd As New Button()
    Friend WithEvents cmdBrowse As New Button()
    Friend WithEvents cmdSinglePDF As New Button()
    Friend WithEvents cmdMultiPDF As New Button()

    ' 0 inches, 1 cm, 2 mm: the unit the numbers in the boxes are in now
    Private unitIndex As Integer = 0

    ''' <summary>
    ''' Builds every control in code, so there is no designer file. The group boxes must exist
    ''' before the calls that fill them, and the defaults are set only after every control is
    ''' placed.
    ''' </summary>
    Public Sub New()
        Text = "JPEG to PDF"
        ClientSize = New Size(640, 470)

        ListView1.SetBounds(10, 10, 400, 410)
        ListView1.View = View.Details
        ListView1.Columns.Add("Images (right-click for the menu, or drop files here)", 395)
        ListView1.HideSelection = False
        ListView1.AllowDrop = True
        Controls.Add(ListView1)
        AddHandler ListView1.MouseUp, AddressOf ListView1_MouseUp
        AddHandler ListView1.DragEnter, AddressOf ListView1_DragEnter
        AddHandler ListView1.DragDrop, AddressOf ListView1_DragDrop
        ' Each run of five arguments places one control: the control, its text, left, top and
        ' width.
        AddControls(Me, cmdAdd, "Add Images...", 10, 430, 130, cmdSinglePDF, "Create One PDF", 150, 430, 130, cmdMultiPDF, "One PDF per Image", 290, 430, 130)

        Dim grpOutput As New GroupBox(), grpUnits As New GroupBox(), grpSize As New GroupBox(), grpMargins As New GroupBox(), grpPlace As New GroupBox()
        AddControls(Me, grpOutput, "Output", 420, 5, 210, grpUnits, "Units", 420, 100, 210, grpSize, "Page Size", 420, 150, 210, grpMargins, "Margins", 420, 260, 210, grpPlace, "Placement", 420, 340, 210)
        ' Heights are set separately because AddControls keeps each control's own height.
        grpOutput.Height = 90 : grpUnits.Height = 45 : grpSize.Height = 105 : grpMargins.Height = 75 : grpPlace.Height = 120
        AddControls(grpOutput, New Label(), "Folder:", 5, 20, 45, Text1, "", 50, 17, 115, cmdBrowse, "...", 170, 16, 30, New Label(), "PDF file:", 5, 52, 45, Text3, "Images", 50, 49, 150)
        AddControls(grpUnits, RadioButton1, "inches", 5, 17, 65, RadioButton2, "cm", 75, 17, 60, RadioButton3, "mm", 140, 17, 60)
        AddControls(grpSize, Option1, "Page sized to each image", 5, 17, 200, Option2, "Fixed page size:", 5, 42, 200, New Label(), "Width:", 5, 74, 40, Text2, "8.5", 45, 71, 55, New Label(), "Height:", 105, 74, 45, Text4, "11", 150, 71, 55)
        AddControls(grpMargins, New Label(), "Top:", 5, 20, 45, Text5, "0.5", 50, 17, 50, New Label(), "Bottom:", 103, 20, 50, Text6, "0.5", 155, 17, 45, New Label(), "Left:", 5, 48, 45, Text7, "0.5", 50, 45, 50, New Label(), "Right:", 103, 48, 50, Text8, "0.5", 155, 45, 45)
        AddControls(grpPlace, Check1, "Shrink to printable area", 5, 17, 200, Check2, "Stretch to printable area", 5, 40, 200, Option4, "At top left margin", 5, 66, 200, Option5, "Centred", 5, 90, 200)
        ' Checking RadioButton1 raises Units_CheckedChanged. Its index, 0, equals unitIndex, so
        ' the handler exits and the default numbers stay as inches.
        RadioButton1.Checked = True
        Option2.Checked = True
        Option5.Checked = True
        Check1.Checked = True
        ' The default output folder is the user's documents folder.
        Text1.Text = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
    End Sub

    ' Adds controls to the container, each given as five values: control, text, left, top, width
    Private Sub AddControls(ByVal container As Control, ByVal ParamArray controlsTextLeftTopWidth() As Object)
        ' Walks the arguments five at a time, so the argument count must be a multiple of five or
        ' the last group reads past the end.
        For i As Integer = 0 To controlsTextLeftTopWidth.Length - 1 Step 5
            Dim newControl As Control = controlsTextLeftTopWidth(i)
            newControl.Text = controlsTextLeftTopWidth(i + 1)
            ' The Object arguments are converted implicitly to String and Integer here. The
            ' control's current height is passed back so only the position and width change.
            newControl.SetBounds(controlsTextLeftTopWidth(i + 2), controlsTextLeftTopWidth(i + 3), controlsTextLeftTopWidth(i + 4), newControl.Height)
            container.Controls.Add(newControl)
        Next
    End Sub

    Private Sub cmdAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAdd.Click
        Dim selPath As String = ""
        Dim selFileNames() As String = Nothing
        Dim selFileCount As Integer

        ' The last saved path is passed as a starting point. When the call returns True, selPath,
        ' selFileNames and selFileCount have been filled by reference, and the path is stored for
        ' the next call.
        If CmDlgDLL_ShowOpen("Images (JPEG, JPEG 2000, BMP, PNG, GIF, TIFF, WMF, EMF)", "*.jpg;*.jpeg;*.jpe;*.jp2;*.jpf;*.j2k;*.bmp;*.png;*.gif;*.tif;*.tiff;*.wmf;*.emf", Me, selPath, selFileNames, selFileCount, True, JPEGtoPDF_LastPath) Then
            JPEGtoPDF_LastPath = selPath
            JPEGtoPDF_AddFiles(selPath, selFileNames, selFileCount)
        End If
    End Sub

    Private Sub cmdBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdBrowse.Click
        Dim folderName As String = CmDlgDLL_ShowOpenFolder(Me, "Folder for the PDF files")
        ' An empty result leaves the current folder unchanged.
        If folderName <> "" Then Text1.Text = folderName
    End Sub

    Private Sub Convert_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSinglePDF.Click, cmdMultiPDF.Click
        ' One handler serves both buttons. The If operator evaluates only the branch that sender
        ' selects, so just one converter runs, and its Boolean result picks the message.
        If If(sender Is cmdSinglePDF, JPEGtoPDF_Convert_SinglePDF(), JPEGtoPDF_Convert_MultiPDF()) Then
            MsgBox("Done: the PDF is in " & Text1.Text, vbInformation, "JPEG to PDF")
        Else
            MsgBox("Not every PDF file could be written.", vbExclamation, "JPEG to PDF")
        End If
    End Sub

    Private Sub ListView1_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Only a right-button release opens the menu. It is given the selected and total item
        ' counts.
        If e.Button = MouseButtons.Right Then JPEGtoPDF_ShowMenu(ListView1.SelectedItems.Count, ListView1.Items.Count)
    End Sub

    Private Sub ListView1_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs)
        ' Without a Copy effect, Windows refuses the drop. Data that is not a file drop keeps no
        ' effect, so DragDrop never fires for it.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.Copy
    End Sub

    Private Sub ListView1_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs)
        ' A file drop carries an array of full paths, which is converted implicitly from Object
        ' here.
        Dim droppedFiles() As String = e.Data.GetData(DataFormats.FileDrop)
        Dim droppedCount As Integer = droppedFiles.Length

        JPEGtoPDF_Array_SortFileNames(droppedFiles, droppedCount)
        JPEGtoPDF_AddDroppedFiles(droppedFiles, droppedCount)
    End Sub

    ' Converts the page size and margins to the unit just chosen
    Private Sub Units_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles RadioButton1.CheckedChanged, RadioButton2.CheckedChanged, RadioButton3.CheckedChanged
        ' Maps the sender to 0, 1 or 2, which are the same values unitIndex uses.
        Dim newUnit As Integer = Array.IndexOf(New RadioButton() {RadioButton1, RadioButton2, RadioButton3}, sender)
        Dim numValue As Double

        ' CheckedChanged fires for the button being cleared as well as for the one being checked.
        ' Only the newly checked button continues.
        If Not CType(sender, RadioButton).Checked Or newUnit = unitIndex Then Exit Sub
        For Each numBox As TextBox In New TextBox() {Text2, Text4, Text5, Text6, Text7, Text8}
            ' Val reads the leading number of the text, so text that is not numeric becomes 0.
            numValue = Val(numBox.Text)
            ' Builds a key such as "0>1" from the old and new unit. Equal units have already been
            ' filtered out, so the six cases cover every pair.
            Select Case unitIndex & ">" & newUnit
                Case "0>1" : numValue = JPEGtoPDF_In2cm(numValue)
                Case "0>2" : numValue = JPEGtoPDF_In2mm(numValue)
                Case "1>0" : numValue = JPEGtoPDF_cm2In(numValue)
                Case "1>2" : numValue = JPEGtoPDF_cm2mm(numValue)
                Case "2>0" : numValue = JPEGtoPDF_mm2In(numValue)
                Case "2>1" : numValue = JPEGtoPDF_mm2cm(numValue)
            End Select
            ' Rounding to two places loses precision on each switch; for example, 21.589 becomes
            ' 21.59. Str adds a leading space to positive numbers, which Trim removes, and it
            ' writes a "." decimal point that Val reads back.
            numBox.Text = Trim(Str(Math.Round(numValue, 2)))
        Next
        ' The unit is updated only after all six boxes are converted, so the next switch converts
        ' from this unit.
        unitIndex = newUnit
    End Sub

End Class
