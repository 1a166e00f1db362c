' Collects image files into frmMulti.ListView1, one row per file, with the bare name as Text and
' its folder (ending in a separator) as Tag, then turns that list into PDF files through clsPDF.
' JPEGtoPDF_Convert_SinglePDF writes every page of every listed image into one PDF, and
' JPEGtoPDF_Convert_MultiPDF writes one PDF per image page. Both read the output folder, page
' size, margins, units and layout switches from frmMulti's controls at call time, so the form must
' be loaded and the list filled first. JPEG and JPEG 2000 files are embedded as they are, while
' other formats go through JPEGtoPDF_GetImageNumPages and JPEGtoPDF_ConvertImage, which re-encode
' each page to a temporary JPEG with GDI+. The shared flag JPEGtoPDF_InCMDmode silences some
' message boxes, a context menu reorders, sorts or clears the rows, and the remaining helpers
' split delimited strings, keep string arrays sorted and order page numbers.
Option Explicit On
Option Strict Off

Module modJPEGtoPDF

    Public JPEGtoPDF_LastPath As String
    ''' <summary>
    ''' When True, AddDroppedFiles shows no load error and Convert_SinglePDF replaces an existing
    ''' PDF without asking. AddFiles and the conversion error prompts do not read it.
    ''' </summary>
    Public JPEGtoPDF_InCMDmode As Boolean = False

    ''' <summary>
    ''' Plain factor-of-ten conversions: 25 mm gives 2.5 cm, and 2.5 cm gives 25 mm.
    ''' </summary>
    Public Function JPEGtoPDF_mm2cm(ByVal NumMillimeters As Double) As Double
        Return NumMillimeters / 10
    End Function

    Public Function JPEGtoPDF_cm2mm(ByVal NumCentimeters As Double) As Double
        Return NumCentimeters * 10
    End Function

    ''' <summary>
    ''' Uses 25.3999998 mm per inch, so a 210 mm width comes out near 8.2677 in. JPEGtoPDF_In2mm
    ''' multiplies by the same factor, so a round trip returns the input up to floating-point error.
    ''' </summary>
    Public Function JPEGtoPDF_mm2In(ByVal NumMillimeters As Double) As Double
        Return NumMillimeters / 25.3999998
    End Function

    Public Function JPEGtoPDF_In2mm(ByVal numInches As Double) As Double
        Return numInches * 25.3999998
    End Function

    ''' <summary>
    ''' The centimetre pair uses one tenth of the millimetre factor, so 21 cm and 210 mm give the
    ''' same inch value.
    ''' </summary>
    Public Function JPEGtoPDF_cm2In(ByVal NumCentimeters As Double) As Double
        Return NumCentimeters / 2.53999998
    End Function

    Public Function JPEGtoPDF_In2cm(ByVal numInches As Double) As Double
        Return numInches * 2.53999998
    End Function

    ''' <summary>
    ''' Adds the first droppedFileCount paths of droppedFiles to the list; each entry may be a file
    ''' or a folder and may be wrapped in double quotes. On Error Resume Next skips any statement
    ''' that throws, so the remaining paths are still processed. A path whose folder and name
    ''' already match a row is ignored.
    ''' </summary>
    Public Sub JPEGtoPDF_AddDroppedFiles(ByRef droppedFiles() As String, ByVal droppedFileCount As Integer)
        On Error Resume Next
        Dim I As Integer, CHK As Integer, J As Integer
        Dim tmpFile As String
        Dim tmpPath As String
        Dim tmpFName As String
        Dim tmpExt As String
        Dim itmX As ListViewItem

        Dim imgWidth As Integer, imgHeight As Integer, imgDPI_X As Integer, imgDPI_Y As Integer
        Dim imgBitsPp As Integer
        Dim imgHasICCprofile As Boolean = False
        Dim imgRead As Boolean

        Dim alreadyListed As Boolean = False
        Dim wasCMDmode As Boolean

        For I = 0 To droppedFileCount - 1
            tmpFile = droppedFiles(I)
            ' Quote characters are removed wherever they appear, so a quoted path such as "C:\a
            ' b.jpg" becomes the plain path without them.
            tmpFile = Replace(tmpFile, Chr(34), "")
            ' Splits at the last backslash or platform separator: "C:\a\b.jpg" gives path "C:\a\"
            ' and name "b.jpg". With neither the path is "" and the name is the whole string.
            J = File_GetLastSeparatorPos(tmpFile)
            tmpPath = Left(tmpFile, J)
            tmpFName = Mid(tmpFile, J + 1)

            alreadyListed = False
            ' A row counts as a duplicate only when its Tag equals the split folder and its Text
            ' equals the split name, both compared as whole strings. The same file reached through
            ' a differently written folder path is therefore listed again.
            For CHK = 0 To frmMulti.ListView1.Items.Count - 1
                If frmMulti.ListView1.Items.Item(CHK).Tag.ToString = tmpPath Then
                    If frmMulti.ListView1.Items.Item(CHK).Text = tmpFName Then
                        alreadyListed = True
                        Exit For
                    End If
                End If
            Next

            If alreadyListed = False Then
                ' A folder is walked depth first: its files are added through one recursive call,
                ' then its subfolders through another. Both calls receive full paths, which are
                ' split again at the top of the loop.
                If FileAPI_FolderExists(tmpFile) Then
                    Dim strArray(0) As String
                    ' The flag is set so that unreadable files inside the folder raise no message
                    ' box; it is set back to what it was afterwards.
                    wasCMDmode = JPEGtoPDF_InCMDmode
                    JPEGtoPDF_InCMDmode = True
                    strArray = System.IO.Directory.GetFiles(tmpFile)
                    JPEGtoPDF_AddDroppedFiles(strArray, strArray.Length)

                    strArray = System.IO.Directory.GetDirectories(tmpFile)
                    JPEGtoPDF_AddDroppedFiles(strArray, strArray.Length)
                    JPEGtoPDF_InCMDmode = wasCMDmode
                Else
                    ' The extension runs from the last dot anywhere in the path. A path with no
                    ' dot is skipped with no message, and a dot that appears only in a folder name
                    ' yields a string such as ".B\PHOTO", which matches no case below.
                    J = InStrRev(tmpFile, ".")
                    If J <> 0 Then
                        tmpExt = UCase(Mid(tmpFile, J))
                        imgRead = False

                        ' JPEG and JPEG 2000 files must have headers that their GetImageInfo
                        ' readers can parse. The GDI+ formats are only checked for existence here
                        ' and are decoded at conversion time. Any other extension leaves imgRead
                        ' False and reaches the error branch.
                        Select Case tmpExt
                            Case ".JPG", ".JPEG", ".JPE"
                                imgRead = JPGread_GetImageInfo(tmpFile, imgWidth, imgHeight, imgDPI_X, imgDPI_Y, imgBitsPp, 0, imgHasICCprofile, 1)

                            Case ".JP2", ".JPF"
                                imgRead = JP2read_GetImageInfo(tmpFile, imgWidth, imgHeight, imgDPI_X, imgDPI_Y, imgBitsPp, 0, 1)

                            Case ".J2K"
                                imgRead = J2Kread_GetImageInfo(tmpFile, imgWidth, imgHeight, imgDPI_X, imgDPI_Y, imgBitsPp, 0, 1)

                            Case ".BMP", ".PNG", ".GIF", ".TIF", ".TIFF", ".WMF", ".EMF"
                                imgRead = FileAPI_FileExists(tmpFile)

                        End Select

                        If imgRead Then
                            If imgDPI_X < 2 Then imgDPI_X = 72
                            If imgDPI_Y < 2 Then imgDPI_Y = 72

                            ' Conversion rebuilds the full path as Tag followed by Text, so the
                            ' two must stay together; JPEGtoPDF_SwapListItems moves both.
                            itmX = frmMulti.ListView1.Items.Add(tmpFName)
                            itmX.Tag = tmpPath

                        Else
                            ' Outside command mode, every unreadable file and every unsupported
                            ' extension gets its own message box.
                            If JPEGtoPDF_InCMDmode = False Then MsgBox("Unable to load image file: " & tmpFile, vbExclamation, "Image Error")
                        End If

                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds bare file names that all live in theFilePath. Unlike AddDroppedFiles, it reads each
    ''' supported file's header before the duplicate check, always shows the error message box, and
    ''' does not expand folders. Names without a dot are skipped silently.
    ''' </summary>
    Public Sub JPEGtoPDF_AddFiles(ByVal theFilePath As String, ByRef theFileArray() As String, ByVal theFileCount As Integer)
        Dim alreadyListed As Boolean
        Dim I As Integer, J As Integer, CHK As Integer

        ' The trailing separator keeps Tags comparable with those written by AddDroppedFiles:
        ' "C:\img" becomes "C:\img\", and "/home/img" "/home/img/".
        If Right(theFilePath, 1) <> IO.Path.DirectorySeparatorChar Then theFilePath = theFilePath & IO.Path.DirectorySeparatorChar

        Dim imgHeight As Integer
        Dim imgWidth As Integer
        Dim imgDPI_X As Integer
        Dim imgDPI_Y As Integer
        Dim imgHasICCprofile As Boolean = False

        Dim tmpFileExt As String

        Dim imgRead As Boolean
        Dim itmX As ListViewItem

        alreadyListed = False
        For I = 0 To theFileCount - 1

            ' Only the text after the last dot chooses the reader, so "scan.final.TIF" is handled
            ' as ".TIF".
            J = InStrRev(theFileArray(I), ".")
            If J <> 0 Then
                tmpFileExt = UCase(Mid(theFileArray(I), J))
                imgRead = False

                Select Case tmpFileExt
                    Case ".JPG", ".JPEG", ".JPE"
                        imgRead = JPGread_GetImageInfo(theFilePath & theFileArray(I), imgWidth, imgHeight, imgDPI_X, imgDPI_Y, 0, 0, imgHasICCprofile, 1)

                    Case ".JP2", ".JPF"
                        imgRead = JP2read_GetImageInfo(theFilePath & theFileArray(I), imgWidth, imgHeight, imgDPI_X, imgDPI_Y, 0, 0, 1)

                    Case ".J2K"
                        imgRead = J2Kread_GetImageInfo(theFilePath & theFileArray(I), imgWidth, imgHeight, imgDPI_X, imgDPI_Y, 0, 0, 1)

                    Case ".BMP", ".PNG", ".GIF", ".TIF", ".TIFF", ".WMF", ".EMF"
                        imgRead = FileAPI_FileExists(theFilePath & theFileArray(I))

                End Select

                ' Only a file that was read successfully is checked against the existing rows.
                If imgRead Then
                    If imgDPI_X = 0 Then imgDPI_X = 72
                    If imgDPI_Y = 0 Then imgDPI_Y = 72

                    alreadyListed = False
                    For CHK = 0 To frmMulti.ListView1.Items.Count - 1
                        ' The duplicate test matches AddDroppedFiles: Tag equal to the folder with
                        ' its trailing separator, and Text equal to the name.
                        If frmMulti.ListView1.Items.Item(CHK).Tag.ToString = theFilePath Then
                            If frmMulti.ListView1.Items.Item(CHK).Text = theFileArray(I) Then
                                alreadyListed = True
                                Exit For
                            End If
                        End If
                    Next
                    If alreadyListed = False Then
                        itmX = frmMulti.ListView1.Items.Add(theFileArray(I))
                        itmX.Tag = theFilePath
                    End If
                Else
                    MsgBox("Unable to load image file: " & theFileArray(I), vbExclamation, "Image Error")
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes one PDF, named by Text3, into the folder in Text1, with one page per page of each
    ''' listed image, in list order. It returns True for an empty list without creating a file;
    ''' False when the folder cannot be made, the user declines to overwrite, or PDFwrite_CreateFile
    ''' fails; and otherwise the result of PDFwrite_CloseFile. The clsPDF calls follow a fixed
    ''' order: CreateFile, open the handle, AddComment, then for each page an AddRes call,
    ''' BeginPage, AddPageObject_ImageRef and EndPage, and finally CloseFile before the handle is
    ''' closed.
    ''' </summary>
    Public Function JPEGtoPDF_Convert_SinglePDF() As Boolean
        Dim imgIndex As Integer
        Dim imgDotPos As Integer
        Dim imgBaseName As String
        Dim imgFname As String
        Dim imgFext As String
        Dim imgPpath As String
        Dim imgSrcPath As String
        Dim tmpPath As String

        Dim imgPDFpageHeight As Double
        Dim imgPDFpageWidth As Double

        Dim imgHeight As Integer
        Dim imgWidth As Integer
        Dim imgDPI_X As Integer
        Dim imgDPI_Y As Integer
        Dim imgBitsPerComponent As Integer
        Dim imgBitsPerPixel As Integer
        Dim imgHasICCprofile As Boolean = False
        Dim imgRead As Boolean
        Dim imgRenderedWidth As Integer
        Dim imgRenderedHeight As Integer

        Dim imgdrawX As Double
        Dim imgdrawY As Double

        Dim tmpDirPath As String

        Dim tmpPrintableWidth As Integer
        Dim tmpPrintableHeight As Integer

        Dim tClass As clsPDF
        Dim tStr As String
        Dim fileCreated As Boolean
        Dim tmpPdfFileHandle As Integer

        Dim marginLeft As Double, marginRight As Double, marginTop As Double, marginBottom As Double

        Dim DoneMessage As MsgBoxResult
        Dim tmpFormHandle As Integer

        Dim imgPageIndex As Integer

        Dim tmpImageCount As Integer

        Dim tmpDocWidth As Integer, tmpDocHeight As Integer

        If frmMulti.ListView1.Items.Count = 0 Then Return True

        ' Dir_Make is asked to create the folder, and success is judged only by whether the folder
        ' exists afterwards, so an existing folder passes either way.
        Dir_Make(frmMulti.Text1.Text)
        If System.IO.Directory.Exists(frmMulti.Text1.Text) = False Then
            Return False
        End If

        '__________________________Start

        tmpDirPath = frmMulti.Text1.Text
        If Right(tmpDirPath, 1) <> "\" Then tmpDirPath = tmpDirPath & "\"

        ' Val reads the leading number of each box: "8.5" gives 8.5, "8.5 in" also gives 8.5, and
        ' an empty or non-numeric box gives 0. Page sizes stay in the chosen unit until they are
        ' converted below.
        imgPDFpageWidth = Val(frmMulti.Text2.Text)
        imgPDFpageHeight = Val(frmMulti.Text4.Text)

        ' Multiplying by 72 before the unit conversion leaves margins in points for every unit;
        ' with inches, 0.5 becomes 36 points.
        marginTop = Val(frmMulti.Text5.Text) * 72
        marginBottom = Val(frmMulti.Text6.Text) * 72
        marginLeft = Val(frmMulti.Text7.Text) * 72
        marginRight = Val(frmMulti.Text8.Text) * 72

        ' With centimetres, the page size becomes inches, and each margin (already times 72)
        ' becomes points: a 2 cm margin gives 144 / 2.53999998, about 56.7 points.
        If frmMulti.RadioButton2.Checked = True Then
            imgPDFpageWidth = JPEGtoPDF_cm2In(imgPDFpageWidth)
            imgPDFpageHeight = JPEGtoPDF_cm2In(imgPDFpageHeight)

            marginTop = JPEGtoPDF_cm2In(marginTop)
            marginBottom = JPEGtoPDF_cm2In(marginBottom)
            marginLeft = JPEGtoPDF_cm2In(marginLeft)
            marginRight = JPEGtoPDF_cm2In(marginRight)
        End If
        ' With millimetres, a 10 mm margin gives 720 / 25.3999998, about 28.35 points, and a 210
        ' mm width gives about 8.27 in. With neither button checked, the boxes are taken as
        ' inches.
        If frmMulti.RadioButton3.Checked = True Then
            imgPDFpageWidth = JPEGtoPDF_mm2In(imgPDFpageWidth)
            imgPDFpageHeight = JPEGtoPDF_mm2In(imgPDFpageHeight)

            marginTop = JPEGtoPDF_mm2In(marginTop)
            marginBottom = JPEGtoPDF_mm2In(marginBottom)
            marginLeft = JPEGtoPDF_mm2In(marginLeft)
            marginRight = JPEGtoPDF_mm2In(marginRight)
        End If

        tmpFormHandle = 0
        ' The form's window handle becomes part of the temporary JPEG names built in the page
        ' loop.
        tmpFormHandle = frmMulti.Handle.ToInt32

        ' Temporary JPEGs are written to the application's own folder, so that folder must be
        ' writable for the GDI+ formats.
        imgPpath = My.Application.Info.DirectoryPath
        If Right(imgPpath, 1) <> IO.Path.DirectorySeparatorChar Then imgPpath = imgPpath & IO.Path.DirectorySeparatorChar

        tClass = New clsPDF

        tStr = tmpDirPath & frmMulti.Text3.Text

        ' The test ignores case: "scan" becomes "scan.PDF", and "scan.pdf" is left as it is.
        If UCase(Right(tStr, 4)) <> ".PDF" Then
            tStr = tStr & ".PDF"
        End If

        ' In command mode an existing file is replaced without asking; otherwise "No" returns
        ' False before anything is written.
        If FileAPI_FileExists(tStr) Then
            If JPEGtoPDF_InCMDmode = False Then
                DoneMessage = MsgBox("The PDF file """ & tStr & """ already exists.  Replace the file?", vbQuestion Or vbYesNo, "Overwrite existing PDF?")
            Else
                DoneMessage = vbYes
            End If
            If DoneMessage = vbNo Then
                Return False
            End If
        End If

        fileCreated = tClass.PDFwrite_CreateFile(tStr, "1.3")
        If fileCreated = False Then
            Return False
        End If
        ' DoneMessage doubles as the continue flag for the loops below. It must be Yes here,
        ' because when no overwrite prompt ran it still holds zero, and that would end the loop at
        ' the first check.
        DoneMessage = vbYes
        tmpImageCount = 0

        'CREATE PDF FILE
        FileNum_OpenBINARY(tStr, tmpPdfFileHandle)
        tClass.PDFwrite_AddComment(tStr, "ImageToPDF written by Sample Developer -- www.sampledev.example", tmpPdfFileHandle)

        ' List order is page order. Each resource name is "I", the item index, "_" and the page
        ' index, such as "I3_0", which keeps every image unique within the one file.
        For imgIndex = 0 To frmMulti.ListView1.Items.Count - 1
            imgFname = frmMulti.ListView1.Items.Item(imgIndex).Text
            imgSrcPath = frmMulti.ListView1.Items.Item(imgIndex).Tag.ToString
            If Right(imgSrcPath, 1) <> "\" Then imgSrcPath = imgSrcPath & "\"

            ' The extension is taken from the last dot and imgBaseName from the first dot: "a.b.tif"
            ' gives ".TIF" and "a". Items added by the adders in this module always contain a dot.
            imgDotPos = InStrRev(imgFname, ".")

            imgFext = UCase(Mid(imgFname, imgDotPos))

            imgBaseName = imgFname
            imgDotPos = InStr(imgBaseName, ".")
            If imgDotPos > 0 Then imgBaseName = Left(imgBaseName, imgDotPos - 1)

            ' Returns 1 for JPEG, JPEG 2000 and GIF without opening them, the GDI+ page count for
            ' other formats, and 0 when the file cannot be opened or decoded. A 0 leads to the
            ' prompt after the page loop.
            tmpImageCount = JPEGtoPDF_GetImageNumPages(imgSrcPath & imgFname)

            If tmpImageCount > 0 Then
                For imgPageIndex = 0 To tmpImageCount - 1

                    Select Case imgFext
                        Case ".JPG", ".JPEG", ".JPE"

                            imgRead = JPGread_GetImageInfo(imgSrcPath & imgFname, imgWidth, imgHeight, imgDPI_X, imgDPI_Y, imgBitsPerPixel, imgBitsPerComponent, imgHasICCprofile, 1)
                            If imgRead Then
                                imgRead = tClass.PDFwrite_AddRes_Jpeg(tStr, imgSrcPath & imgFname, imgWidth, imgHeight, imgBitsPerComponent, imgBitsPerPixel, "I" & CStr(imgIndex) & "_" & CStr(imgPageIndex), tmpPdfFileHandle)
                            Else
                                ' Each failure prompt asks whether to go on. "Yes" leaves imgRead
                                ' False, so this page is skipped. "No" leaves the page loop, after
                                ' which the item loop also ends, and the PDF is still closed with
                                ' the pages written so far.
                                DoneMessage = MsgBox("The image '" & imgSrcPath & imgFname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbCrLf & vbCrLf & "Continue processing?", vbYesNo Or vbCritical, "Error Converting Image")
                                If DoneMessage <> vbYes Then Exit For
                            End If

                        Case ".JP2", ".JPF"

                            imgRead = JP2read_GetImageInfo(imgSrcPath & imgFname, imgWidth, imgHeight, imgDPI_X, imgDPI_Y, imgBitsPerPixel, imgBitsPerComponent, 1)
                            If imgRead Then
                                imgRead = tClass.PDFwrite_AddRes_Jpeg2000(tStr, imgSrcPath & imgFname, imgWidth, imgHeight, imgBitsPerComponent, imgBitsPerPixel, "I" & CStr(imgIndex) & "_" & CStr(imgPageIndex), tmpPdfFileHandle)
                            Else
                                DoneMessage = MsgBox("The image '" & imgSrcPath & imgFname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbCrLf & vbCrLf & "Continue processing?", vbYesNo Or vbCritical, "Error Converting Image")
                                If DoneMessage <> vbYes Then Exit For
                            End If

                        Case ".J2K"
                            imgRead = J2Kread_GetImageInfo(imgSrcPath & imgFname, imgWidth, imgHeight, imgDPI_X, imgDPI_Y, imgBitsPerPixel, imgBitsPerComponent, 1)
                            If imgRead Then
                                imgRead = tClass.PDFwrite_AddRes_Jpeg2000(tStr, imgSrcPath & imgFname, imgWidth, imgHeight, imgBitsPerComponent, imgBitsPerPixel, "I" & CStr(imgIndex) & "_" & CStr(imgPageIndex), tmpPdfFileHandle)
                            Else
                                DoneMessage = MsgBox("The image '" & imgSrcPath & imgFname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbCrLf & vbCrLf & "Continue processing?", vbYesNo Or vbCritical, "Error Converting Image")
                                If DoneMessage <> vbYes Then Exit For
                            End If

                        ' GDI+ formats: page imgPageIndex is re-encoded to a temporary JPEG in the
                        ' application folder and embedded from there. Any stale file of that name
                        ' is deleted first. Example name: "2_0_Temp<handle>.JPG".
                        Case Else 'Case ".BMP", ".PNG", ".GIF", ".TIF", ".TIFF", ".WMF", ".EMF"
                            tmpPath = imgPpath & CStr(imgIndex) & "_" & CStr(imgPageIndex) & "_Temp" & CStr(tmpFormHandle) & ".JPG"
                            FileAPI_DeleteFile(tmpPath)

                            ' Because tmpPath ends in ".JPG", JPEGtoPDF_ConvertImage saves page
                            ' imgPageIndex as JPEG, which is then read and embedded like any JPEG
                            ' file.
                            imgRead = JPEGtoPDF_ConvertImage(imgSrcPath & imgFname, tmpPath, imgPageIndex)
                            If imgRead = False Then
                                DoneMessage = MsgBox("The image '" & imgSrcPath & imgFname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbCrLf & vbCrLf & "Continue processing?", vbYesNo Or vbCritical, "Error Converting Image")
                                If DoneMessage <> vbYes Then Exit For
                            Else
                                imgRead = JPGread_GetImageInfo(tmpPath, imgWidth, imgHeight, imgDPI_X, imgDPI_Y, imgBitsPerPixel, imgBitsPerComponent, imgHasICCprofile, 1)
                                If imgRead Then
                                    imgRead = tClass.PDFwrite_AddRes_Jpeg(tStr, tmpPath, imgWidth, imgHeight, imgBitsPerComponent, imgBitsPerPixel, "I" & CStr(imgIndex) & "_" & CStr(imgPageIndex), tmpPdfFileHandle)
                                Else
                                    DoneMessage = MsgBox("The image '" & imgSrcPath & imgFname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbCrLf & vbCrLf & "Continue processing?", vbYesNo Or vbCritical, "Error Converting Image")
                                    If DoneMessage <> vbYes Then Exit For
                                End If
                                ' The temporary file is removed once the resource call has
                                ' returned, and only on this path, where the conversion itself
                                ' succeeded.
                                FileAPI_DeleteFile(tmpPath)
                            End If

                    End Select

                    If DoneMessage <> vbYes Then Exit For

                    ' A page is added only when its resource was added, so a skipped image page
                    ' leaves no blank page behind.
                    If imgRead Then

                        If imgDPI_X < 2 Then imgDPI_X = 72
                        If imgDPI_Y < 2 Then imgDPI_Y = 72

                        ' Pixels become points at 72 per inch: a 2400-pixel width at 300 DPI
                        ' renders 576 points wide. A DPI below 2 is treated as 72, so that same
                        ' width would then render 2400 points. The result is rounded to whole
                        ' points on assignment.
                        imgRenderedWidth = ((imgWidth * 72) / imgDPI_X)
                        imgRenderedHeight = ((imgHeight * 72) / imgDPI_Y)

                        ' Option2 uses the fixed page size from the boxes, so 8.5 by 11 inches
                        ' gives 612 by 792 points. Otherwise the page is the rendered image plus
                        ' margins, so 576 by 432 with 36-point margins gives 648 by 504.
                        If frmMulti.Option2.Checked = True Then
                            tmpDocWidth = imgPDFpageWidth * 72
                            tmpDocHeight = imgPDFpageHeight * 72
                        Else
                            tmpDocWidth = marginLeft + marginRight + imgRenderedWidth
                            tmpDocHeight = marginTop + marginBottom + imgRenderedHeight
                        End If

                        imgRead = tClass.PDFwrite_BeginPage(tStr, tmpDocWidth, tmpDocHeight, tmpPdfFileHandle)

                        ' The printable area is the page minus its margins; when the page size
                        ' comes from the boxes, this area can be smaller than the image.
                        tmpPrintableWidth = tmpDocWidth - marginLeft - marginRight
                        tmpPrintableHeight = tmpDocHeight - marginTop - marginBottom

                        ' Check1 shrinks an image that overflows, width first and then height,
                        ' keeping the pixel aspect ratio. For example, 800 by 600 in a 540 by 720
                        ' area becomes 540 by 405, which then fits the height.
                        If frmMulti.Check1.CheckState = CheckState.Checked Then
                            'limit to printable region of page
                            If imgRenderedWidth > tmpPrintableWidth Then
                                imgRenderedWidth = tmpPrintableWidth
                                imgRenderedHeight = imgRenderedWidth * (imgHeight / imgWidth)
                            End If

                            If imgRenderedHeight > tmpPrintableHeight Then
                                imgRenderedHeight = tmpPrintableHeight
                                imgRenderedWidth = imgRenderedHeight * (imgWidth / imgHeight)
                            End If
                        End If

                        ' Check2 enlarges a narrow image to the full printable width, then shrinks
                        ' it again if it is too tall. For example, 200 by 300 in a 540 by 720 area
                        ' first becomes 540 by 810, then 480 by 720.
                        If frmMulti.Check2.CheckState = CheckState.Checked Then
                            'stretch image to fit printable region of page?
                            If imgRenderedWidth < tmpPrintableWidth Then
                                imgRenderedWidth = tmpPrintableWidth
                                imgRenderedHeight = imgRenderedWidth * (imgHeight / imgWidth)
                            End If

                            If imgRenderedHeight > tmpPrintableHeight Then
                                imgRenderedHeight = tmpPrintableHeight
                                imgRenderedWidth = imgRenderedHeight * (imgWidth / imgHeight)
                            End If
                        End If

                        ' Option5 centres the image in the printable area; otherwise it sits at
                        ' the top-left margin. The top offset is then turned into a y measured up
                        ' from the page bottom. Centring a 405-point-high image on a 792-point
                        ' page with 36-point margins gives a top offset of 193.5 and a y of 598.5,
                        ' which is the height of the image's top edge.
                        If frmMulti.Option5.Checked = True Then
                            imgdrawX = (tmpDocWidth - marginLeft - marginRight) / 2 - imgRenderedWidth / 2
                            imgdrawX = imgdrawX + marginLeft
                            imgdrawY = (tmpDocHeight - marginTop - marginBottom) / 2 - imgRenderedHeight / 2
                            imgdrawY = imgdrawY + marginTop
                            imgdrawY = tmpDocHeight - imgdrawY
                        Else
                            ' Top-left placement on a 792-point page with 36-point margins gives
                            ' an x of 36 and a y of 756.
                            imgdrawX = marginLeft
                            imgdrawY = marginTop
                            imgdrawY = tmpDocHeight - imgdrawY
                        End If

                        imgRead = tClass.PDFwrite_AddPageObject_ImageRef(tStr, imgdrawX, imgdrawY, imgRenderedWidth, imgRenderedHeight, 0, "I" & CStr(imgIndex) & "_" & CStr(imgPageIndex), imgBitsPerPixel, tmpPdfFileHandle)

                        imgRead = tClass.PDFwrite_EndPage(tStr, tmpPdfFileHandle)
                    End If
                Next
            Else

                DoneMessage = MsgBox("The image '" & imgSrcPath & imgFname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbCrLf & vbCrLf & "Continue processing?", vbYesNo Or vbCritical, "Error Converting Image")
                If DoneMessage <> vbYes Then Exit For
            End If

            If DoneMessage <> vbYes Then Exit For
        Next imgIndex

        ' The handle is closed only after PDFwrite_CloseFile has finished writing through it.
        ' Failures of individual images appear only as prompts, so the return value reflects just
        ' the close.
        imgRead = tClass.PDFwrite_CloseFile(tStr, tmpPdfFileHandle)

        FileNum_Close(tmpPdfFileHandle)
        tClass = Nothing

        Return imgRead

    End Function

    ''' <summary>
    ''' Writes one PDF per page of each listed image into the folder in Text1, each file holding a
    ''' single page and a single image resource named "I1". It returns True for an empty list; False
    ''' when the folder cannot be made or any PDFwrite_CreateFile fails; and True otherwise. Images
    ''' that cannot be read cause prompts or deleted files but do not change the result. Page size,
    ''' margins and layout follow the same controls and arithmetic as Convert_SinglePDF, plus a cap
    ''' on the rendered size.
    ''' </summary>
    Public Function JPEGtoPDF_Convert_MultiPDF() As Boolean
        Dim imgIndex As Integer
        Dim imgDotPos As Integer
        Dim imgBaseName As String
        Dim imgFname As String
        Dim imgFext As String
        Dim imgPpath As String
        Dim imgSrcPath As String
        Dim imgPDFpageHeight As Double
        Dim imgPDFpageWidth As Double

        Dim imgHeight As Integer
        Dim imgWidth As Integer
        Dim imgDPI_X As Integer
        Dim imgDPI_Y As Integer
        Dim imgBitsPerComponent As Integer
        Dim imgBitsPerPixel As Integer
        Dim imgHasICCprofile As Boolean = False
        Dim imgRead As Boolean
        Dim imgRenderedWidth As Integer
        Dim imgRenderedHeight As Integer

        Dim imgdrawX As Double
        Dim imgdrawY As Double

        Dim tmpDirPath As String

        Dim tmpPrintableWidth As Integer
        Dim tmpPrintableHeight As Integer

        Dim tClass As clsPDF
        Dim fileCreated As Boolean
        Dim tmpPDFfilePath As String
        Dim tmpPdfFileHandle As Integer
        Dim tmpPDFfileName As String

        Dim marginLeft As Double, marginRight As Double, marginTop As Double, marginBottom As Double

        Dim DoneMessage As MsgBoxResult
        Dim tmpFormHandle As Integer

        Dim imgPageIndex As Integer

        Dim tmpImageCount As Integer

        Dim tmpDocWidth As Integer, tmpDocHeight As Integer

        If frmMulti.ListView1.Items.Count = 0 Then Return True

        Dir_Make(frmMulti.Text1.Text)
        If System.IO.Directory.Exists(frmMulti.Text1.Text) = False Then
            Return False
        End If
        '__________________________Start

        Dim aok As Boolean
        ' aok becomes False only when a PDF file cannot be created; the loop then carries on with
        ' the next page.
        aok = True

        tmpDirPath = frmMulti.Text1.Text
        If Right(tmpDirPath, 1) <> "\" Then tmpDirPath = tmpDirPath & "\"

        imgPDFpageWidth = Val(frmMulti.Text2.Text)
        imgPDFpageHeight = Val(frmMulti.Text4.Text)

        marginTop = Val(frmMulti.Text5.Text) * 72
        marginBottom = Val(frmMulti.Text6.Text) * 72
        marginLeft = Val(frmMulti.Text7.Text) * 72
        marginRight = Val(frmMulti.Text8.Text) * 72

        If frmMulti.RadioButton2.Checked = True Then
            imgPDFpageWidth = JPEGtoPDF_cm2In(imgPDFpageWidth)
            imgPDFpageHeight = JPEGtoPDF_cm2In(imgPDFpageHeight)

            marginTop = JPEGtoPDF_cm2In(marginTop)
            marginBottom = JPEGtoPDF_cm2In(marginBottom)
            marginLeft = JPEGtoPDF_cm2In(marginLeft)
            marginRight = JPEGtoPDF_cm2In(marginRight)
        End If
        If frmMulti.RadioButton3.Checked = True Then
            imgPDFpageWidth = JPEGtoPDF_mm2In(imgPDFpageWidth)
            imgPDFpageHeight = JPEGtoPDF_mm2In(imgPDFpageHeight)

            marginTop = JPEGtoPDF_mm2In(marginTop)
            marginBottom = JPEGtoPDF_mm2In(marginBottom)
            marginLeft = JPEGtoPDF_mm2In(marginLeft)
            marginRight = JPEGtoPDF_mm2In(marginRight)
        End If

        imgPpath = My.Application.Info.DirectoryPath
        If Right(imgPpath, 1) <> IO.Path.DirectorySeparatorChar Then imgPpath = imgPpath & IO.Path.DirectorySeparatorChar

        tClass = New clsPDF

        ' Starting at Yes keeps the checks that end the loops from firing before any prompt has
        ' been answered.
        DoneMessage = MsgBoxResult.Yes
        tmpImageCount = 0

        For imgIndex = 0 To frmMulti.ListView1.Items.Count - 1
            imgFname = frmMulti.ListView1.Items.Item(imgIndex).Text
            imgSrcPath = frmMulti.ListView1.Items.Item(imgIndex).Tag.ToString
            If Right(imgSrcPath, 1) <> "\" Then imgSrcPath = imgSrcPath & "\"

            imgDotPos = InStrRev(imgFname, ".")

            imgFext = UCase(Mid(imgFname, imgDotPos))

            imgBaseName = imgFname
            imgDotPos = InStr(imgBaseName, ".")
            If imgDotPos > 0 Then imgBaseName = Left(imgBaseName, imgDotPos - 1)
            ' The PDF name uses the text before the first dot, so "a.b.tif" and "a.tif" both start
            ' with "a".
            tmpPDFfileName = imgBaseName

            tmpImageCount = JPEGtoPDF_GetImageNumPages(imgSrcPath & imgFname)

            If tmpImageCount > 0 Then
                For imgPageIndex = 0 To tmpImageCount - 1

                    'CREATE PDF FILE
                    If tmpImageCount > 1 Then
                        ' A three-page "scan.tif" yields "scan_1of3_TIF.PDF" through
                        ' "scan_3of3_TIF.PDF", and a one-page "photo.jpg" yields "photo_JPG.PDF".
                        ' Rows from different folders with the same base name and extension map to
                        ' the same path.
                        tmpPDFfilePath = tmpDirPath & tmpPDFfileName & "_" & CStr(imgPageIndex + 1) & "of" & CStr(tmpImageCount) & "_" & Mid(imgFext, 2) & ".PDF"
                    Else
                        tmpPDFfilePath = tmpDirPath & tmpPDFfileName & "_" & Mid(imgFext, 2) & ".PDF"
                    End If

                    ' No handle has been opened yet when creation fails, so the page can be
                    ' skipped without closing anything.
                    fileCreated = tClass.PDFwrite_CreateFile(tmpPDFfilePath, "1.3")
                    If fileCreated = False Then
                        aok = False
                        Continue For
                    End If

                    'ADD RESOURCE
                    FileNum_OpenBINARY(tmpPDFfilePath, tmpPdfFileHandle)
                    tClass.PDFwrite_AddComment(tmpPDFfilePath, "ImageToPDF written by Sample Developer -- www.sampledev.example", tmpPdfFileHandle)

                    Select Case imgFext
                        Case ".JPG", ".JPEG", ".JPE"

                            imgRead = JPGread_GetImageInfo(imgSrcPath & imgFname, imgWidth, imgHeight, imgDPI_X, imgDPI_Y, imgBitsPerPixel, imgBitsPerComponent, imgHasICCprofile, 1)
                            If imgRead Then
                                ' Every output file holds just one image, so the fixed name "I1"
                                ' cannot clash.
                                imgRead = tClass.PDFwrite_AddRes_Jpeg(tmpPDFfilePath, imgSrcPath & imgFname, imgWidth, imgHeight, imgBitsPerComponent, imgBitsPerPixel, "I1", tmpPdfFileHandle)
                            Else
                                DoneMessage = MsgBox("The image '" & imgSrcPath & imgFname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbCrLf & vbCrLf & "Continue processing?", vbYesNo Or vbCritical, "Error Converting Image")
                                If DoneMessage <> vbYes Then Exit For
                            End If

                        Case ".JP2", ".JPF"

                            imgRead = JP2read_GetImageInfo(imgSrcPath & imgFname, imgWidth, imgHeight, imgDPI_X, imgDPI_Y, imgBitsPerPixel, imgBitsPerComponent, 1)
                            If imgRead Then
                                imgRead = tClass.PDFwrite_AddRes_Jpeg2000(tmpPDFfilePath, imgSrcPath & imgFname, imgWidth, imgHeight, imgBitsPerComponent, imgBitsPerPixel, "I1", tmpPdfFileHandle)
                            Else
                                DoneMessage = MsgBox("The image '" & imgSrcPath & imgFname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbCrLf & vbCrLf & "Continue processing?", vbYesNo Or vbCritical, "Error Converting Image")
                                If DoneMessage <> vbYes Then Exit For
                            End If

                        Case ".J2K"
                            imgRead = J2Kread_GetImageInfo(imgSrcPath & imgFname, imgWidth, imgHeight, imgDPI_X, imgDPI_Y, imgBitsPerPixel, imgBitsPerComponent, 1)

                            If imgRead Then
                                imgRead = tClass.PDFwrite_AddRes_Jpeg2000(tmpPDFfilePath, imgSrcPath & imgFname, imgWidth, imgHeight, imgBitsPerComponent, imgBitsPerPixel, "I1", tmpPdfFileHandle)
                            Else
                                DoneMessage = MsgBox("The image '" & imgSrcPath & imgFname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbCrLf & vbCrLf & "Continue processing?", vbYesNo Or vbCritical, "Error Converting Image")
                                If DoneMessage <> vbYes Then Exit For
                            End If

                        Case Else 'Case ".BMP", ".PNG", ".GIF", ".TIF", ".TIFF", ".WMF", ".EMF"
                            ' tmpFormHandle is never assigned in this function and stays 0, so every
                            ' page uses "<app folder>0_Temp.JPG".
                            FileAPI_DeleteFile(imgPpath & CStr(tmpFormHandle) & "_Temp.JPG")

                            ' The page is converted from the original file each time, picking
                            ' frame imgPageIndex, so a multi-page TIFF is decoded once per output
                            ' PDF.
                            imgRead = JPEGtoPDF_ConvertImage(imgSrcPath & imgFname, imgPpath & CStr(tmpFormHandle) & "_Temp.JPG", imgPageIndex)

                            If imgRead = False Then
                                ' On "No", the temporary JPEG is deleted here; the partly written PDF
                                ' is closed and deleted after the page loop, as for the other formats.
                                DoneMessage = MsgBox("The image '" & imgSrcPath & imgFname & "' could not be converted.  Try saving this image again in a different format." & vbCrLf & vbCrLf & "Continue processing?", vbYesNo Or vbCritical, "Error Converting Image")
                                If DoneMessage <> vbYes Then
                                    FileAPI_DeleteFile(imgPpath & CStr(tmpFormHandle) & "_Temp.JPG")
                                    Exit For
                                End If
                            Else
                                imgRead = JPGread_GetImageInfo(imgPpath & CStr(tmpFormHandle) & "_Temp.JPG", imgWidth, imgHeight, imgDPI_X, imgDPI_Y, imgBitsPerPixel, imgBitsPerComponent, imgHasICCprofile, 1)
                                If imgRead Then
                                    imgRead = tClass.PDFwrite_AddRes_Jpeg(tmpPDFfilePath, imgPpath & CStr(tmpFormHandle) & "_Temp.JPG", imgWidth, imgHeight, imgBitsPerComponent, imgBitsPerPixel, "I1", tmpPdfFileHandle)
                                Else
                                    DoneMessage = MsgBox("The image '" & imgSrcPath & imgFname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbCrLf & vbCrLf & "Continue processing?", vbYesNo Or vbCritical, "Error Converting Image")
                                    If DoneMessage <> vbYes Then Exit For
                                End If
                                FileAPI_DeleteFile(imgPpath & CStr(tmpFormHandle) & "_Temp.JPG")
                            End If

                    End Select

                    ' An image that could not be read or added gets no page: its unfinished PDF is
                    ' closed and deleted, and the next page goes on.
                    If imgRead = False Then
                        FileNum_Close(tmpPdfFileHandle)
                        FileAPI_DeleteFile(tmpPDFfilePath)
                        Continue For
                    End If

                    ' The pixel-to-point arithmetic is the same as in Convert_SinglePDF: 2400
                    ' pixels at 300 DPI give 576 points.
                    If imgDPI_X < 2 Then imgDPI_X = 72
                    If imgDPI_Y < 2 Then imgDPI_Y = 72

                    imgRenderedWidth = ((imgWidth * 72) / imgDPI_X)
                    imgRenderedHeight = ((imgHeight * 72) / imgDPI_Y)

                    ' A render larger than 32400 points is scaled down in proportion, width first:
                    ' 40000 by 20000 becomes 32400 by 16200, and a remaining height overflow
                    ' scales both dimensions again. Convert_SinglePDF applies no such limit.
                    If imgRenderedWidth > (32400) Then
                        imgRenderedHeight = imgRenderedHeight * (32400 / imgRenderedWidth)
                        imgRenderedWidth = 32400
                    End If
                    If imgRenderedHeight > (32400) Then
                        imgRenderedWidth = imgRenderedWidth * (32400 / imgRenderedHeight)
                        imgRenderedHeight = 32400
                    End If

                    'ADD PAGE
                    If frmMulti.Option2.Checked = True Then
                        tmpDocWidth = imgPDFpageWidth * 72
                        tmpDocHeight = imgPDFpageHeight * 72
                    Else
                        tmpDocWidth = marginLeft + marginRight + imgRenderedWidth
                        tmpDocHeight = marginTop + marginBottom + imgRenderedHeight
                    End If

                    imgRead = tClass.PDFwrite_BeginPage(tmpPDFfilePath, tmpDocWidth, tmpDocHeight, tmpPdfFileHandle)

                    tmpPrintableWidth = tmpDocWidth - marginLeft - marginRight
                    tmpPrintableHeight = tmpDocHeight - marginTop - marginBottom

                    ' The shrink and stretch rules match Convert_SinglePDF and are applied after
                    ' the size cap.
                    If frmMulti.Check1.CheckState = CheckState.Checked Then
                        'limit to printable region of page
                        If imgRenderedWidth > tmpPrintableWidth Then
                            imgRenderedWidth = tmpPrintableWidth
                            imgRenderedHeight = imgRenderedWidth * (imgHeight / imgWidth)
                        End If

                        If imgRenderedHeight > tmpPrintableHeight Then
                            imgRenderedHeight = tmpPrintableHeight
                            imgRenderedWidth = imgRenderedHeight * (imgWidth / imgHeight)
                        End If
                    End If

                    If frmMulti.Check2.CheckState = CheckState.Checked Then
                        'stretch image to fill to printing area
                        If imgRenderedWidth < tmpPrintableWidth Then
                            imgRenderedWidth = tmpPrintableWidth
                            imgRenderedHeight = imgRenderedWidth * (imgHeight / imgWidth)
                        End If

                        If imgRenderedHeight > tmpPrintableHeight Then
                            imgRenderedHeight = tmpPrintableHeight
                            imgRenderedWidth = imgRenderedHeight * (imgWidth / imgHeight)
                        End If

                    End If

                    ' Placement matches Convert_SinglePDF: centred in the printable area or at the
                    ' top-left margin, with y measured up from the page bottom to the image's top
                    ' edge.
                    If frmMulti.Option5.Checked = True Then
                        imgdrawX = (tmpDocWidth - marginLeft - marginRight) / 2 - imgRenderedWidth / 2
                        imgdrawX = imgdrawX + marginLeft
                        imgdrawY = (tmpDocHeight - marginTop - marginBottom) / 2 - imgRenderedHeight / 2
                        imgdrawY = imgdrawY + marginTop
                        imgdrawY = tmpDocHeight - imgdrawY
                    Else
                        imgdrawX = marginLeft
                        imgdrawY = marginTop
                        imgdrawY = tmpDocHeight - imgdrawY
                    End If

                    imgRead = tClass.PDFwrite_AddPageObject_ImageRef(tmpPDFfilePath, imgdrawX, imgdrawY, imgRenderedWidth, imgRenderedHeight, 0, "I1", imgBitsPerPixel, tmpPdfFileHandle)

                    imgRead = tClass.PDFwrite_EndPage(tmpPDFfilePath, tmpPdfFileHandle)

                    ' Each file is finished and its handle closed before the next page creates a
                    ' new file.
                    imgRead = tClass.PDFwrite_CloseFile(tmpPDFfilePath, tmpPdfFileHandle)

                    FileNum_Close(tmpPdfFileHandle)

                Next
            Else

                ' An image with no readable pages produces no file; answering "No" here ends the
                ' item loop through the check below.
                DoneMessage = MsgBox("The image '" & imgSrcPath & imgFname & "' could not be converted.  Try saving this image again in a different format, or make sure the file is not locked by another program." & vbCrLf & vbCrLf & "Continue processing?", vbYesNo Or vbCritical, "Error Converting Image")
                If DoneMessage <> vbYes Then Exit For
            End If

            ' A "No" leaves the page loop with that page's PDF still open and unfinished: it is
            ' closed and deleted, and the remaining images are not converted.
            If DoneMessage <> vbYes Then
                FileNum_Close(tmpPdfFileHandle)
                FileAPI_DeleteFile(tmpPDFfilePath)
                Exit For
            End If
        Next imgIndex

        tClass = Nothing
        Return aok

    End Function

    ''' <summary>
    ''' Shows a popup menu over frmMulti with move up, move down, sort and clear entries, and
    ''' applies the chosen one to ListView1; an empty list shows nothing. The menu is destroyed
    ''' before the choice is acted on, and hMnuSelID is compared with each entry's ID variable to
    ''' pick the action.
    ''' </summary>
    Public Sub JPEGtoPDF_ShowMenu(ByVal selCount As Integer, ByVal itemCount As Integer)
        If itemCount = 0 Then Exit Sub

        Dim i As Integer, j As Integer
        Dim moveUpMenuID As Integer
        Dim moveDNmenuID As Integer
        Dim clearListMenuID As Integer
        Dim sortListAZmenu As Integer
        Dim hMnu As Integer
        Dim hMnuSelID As Integer

        hMnu = modMenu.hMenu_Create(True)

        modMenu.hMenu_AddMenuItem(hMnu, "Move Selection Up", moveUpMenuID, 0)
        modMenu.hMenu_AddMenuItem(hMnu, "Move Selection Down", moveDNmenuID, 0)

        modMenu.hMenu_AddMenuItem(hMnu, "-", 0, 0)

        modMenu.hMenu_AddMenuItem(hMnu, "Sort List A-Z", sortListAZmenu, 0)

        modMenu.hMenu_AddMenuItem(hMnu, "-", 0, 0)

        modMenu.hMenu_AddMenuItem(hMnu, "Clear List", clearListMenuID, 0)

        ' When selCount is below 1, the state of the two move entries is changed through
        ' hMenu_ModifyMenuItem_ByID before the menu is shown.
        If selCount < 1 Then
            modMenu.hMenu_ModifyMenuItem_ByID(hMnu, moveUpMenuID, True, True, False, False, False)
            modMenu.hMenu_ModifyMenuItem_ByID(hMnu, moveDNmenuID, True, True, False, False, False)
        End If

        modMenu.hPopUpMenu_Show(frmMulti.Handle.ToInt32, hMnu, hMnuSelID, "", -1, -1)

        modMenu.hMenu_Destroy(hMnu)

        ' Scans from the top: a selected row swaps with an unselected row above it. Because the
        ' swap carries the selection along, a block of selected rows moves up one step together;
        ' rows 2 and 3 selected become rows 1 and 2. A block already touching row 0 stays where it
        ' is.
        If hMnuSelID = moveUpMenuID Then
            For i = 1 To frmMulti.ListView1.Items.Count - 1
                If frmMulti.ListView1.Items.Item(i).Selected = True Then
                    If frmMulti.ListView1.Items.Item(i - 1).Selected = False Then
                        'do not move group up if item above selected
                        JPEGtoPDF_SwapListItems(i - 1, i)
                    End If
                End If
            Next
        End If

        ' Mirrors the move up, scanning from the bottom, so a selected block moves down one row
        ' together and a block touching the last row stays.
        If hMnuSelID = moveDNmenuID Then
            For i = frmMulti.ListView1.Items.Count - 2 To 0 Step -1
                If frmMulti.ListView1.Items.Item(i).Selected = True Then
                    If frmMulti.ListView1.Items.Item(i + 1).Selected = False Then
                        'do not move group down if item below selected
                        JPEGtoPDF_SwapListItems(i + 1, i)
                    End If
                End If
            Next
        End If

        ' Bubbles each name down to its place, A to Z ignoring case, through the same swap as
        ' the moves above.
        If hMnuSelID = sortListAZmenu Then
            For i = 0 To frmMulti.ListView1.Items.Count - 2
                For j = frmMulti.ListView1.Items.Count - 1 To i + 1 Step -1
                    If StrComp(frmMulti.ListView1.Items.Item(j).Text, frmMulti.ListView1.Items.Item(j - 1).Text, CompareMethod.Text) < 0 Then
                        JPEGtoPDF_SwapListItems(j - 1, j)
                    End If
                Next
            Next
        End If


        ' Clear removes every row; the conversions then return True without writing anything.
        If hMnuSelID = clearListMenuID Then
            frmMulti.ListView1.Items.Clear()
        End If


    End Sub

    ''' <summary>
    ''' Swaps the Text, Tag and Selected of two list rows, in that order; the ListViewItem objects
    ''' stay in place, so each file keeps its folder.
    ''' </summary>
    Private Sub JPEGtoPDF_SwapListItems(ByVal index1 As Integer, ByVal index2 As Integer)
        Dim tmpFile As String = frmMulti.ListView1.Items.Item(index1).Text
        Dim tmpPath As String = frmMulti.ListView1.Items.Item(index1).Tag.ToString
        Dim tmpIsSelected As Boolean = frmMulti.ListView1.Items.Item(index1).Selected

        frmMulti.ListView1.Items.Item(index1).Text = frmMulti.ListView1.Items.Item(index2).Text
        frmMulti.ListView1.Items.Item(index1).Tag = frmMulti.ListView1.Items.Item(index2).Tag
        frmMulti.ListView1.Items.Item(index1).Selected = frmMulti.ListView1.Items.Item(index2).Selected

        frmMulti.ListView1.Items.Item(index2).Text = tmpFile
        frmMulti.ListView1.Items.Item(index2).Tag = tmpPath
        frmMulti.ListView1.Items.Item(index2).Selected = tmpIsSelected
    End Sub


    ''' <summary>
    ''' Returns the ValueNumber-th field of StringToScan, counted from 1 and split by
    ''' DelimiterString, or "" when there are fewer fields. A delimiter is appended when missing, so
    ''' the last field also ends at a delimiter. With IgnoreDelimiterWithinQuotes, a delimiter
    ''' counts only when an even number of double quotes precede it, and the quotes stay in the
    ''' returned field.
    ''' </summary>
    Public Function JPEGtoPDF_GetValueFromDelimitedString(ByVal StringToScan As String, ByVal DelimiterString As String, ByVal ValueNumber As Integer, Optional ByVal IgnoreDelimiterWithinQuotes As Boolean = False) As String
        Dim I As Integer
        Dim tmpDelimiterLength As Integer
        Dim tmpDelimiterPos As Integer
        Dim tmpDelimiterCounts As Boolean

        Dim tmpPrevDelimiterPos As Integer
        Dim tmpFieldCount As Integer
        Dim tmpResult As String

        Dim tmpScanChar As String

        Dim tmpQuoteCount As Integer

        tmpResult = ""

        tmpFieldCount = 0
        tmpPrevDelimiterPos = 0

        tmpDelimiterLength = Len(DelimiterString)

        If Right(StringToScan, tmpDelimiterLength) <> DelimiterString Then
            StringToScan = StringToScan & DelimiterString
        End If

        Do
            ' The search resumes one past the last hit. For ("a,b,c", ",", 2), the scanned text is
            ' "a,b,c,"; the comma at 2 ends field 1, the comma at 4 ends field 2, and Mid from 3
            ' for 1 character gives "b".
            tmpDelimiterPos = InStr(tmpDelimiterPos + 1, StringToScan, DelimiterString, CompareMethod.Binary)
            If tmpDelimiterPos < 1 Then Exit Do

            tmpDelimiterCounts = True

            If IgnoreDelimiterWithinQuotes = False Then
                tmpFieldCount = tmpFieldCount + 1
            Else
                tmpQuoteCount = 0
                ' Counts quotes from the start of the text up to the delimiter. In "x,y",z the
                ' comma at position 3 follows one quote and is skipped, while the comma at 6
                ' follows two and ends field 1 as "x,y" with its quotes.
                For I = 1 To tmpDelimiterPos
                    tmpScanChar = Mid(StringToScan, I, 1)
                    If tmpScanChar = Chr(34) Then
                        tmpQuoteCount = tmpQuoteCount + 1
                    End If
                Next
                If (tmpQuoteCount Mod 2) = 0 Then
                    tmpFieldCount = tmpFieldCount + 1
                Else
                    tmpDelimiterCounts = False
                End If
            End If

            If tmpFieldCount = ValueNumber Then
                tmpResult = Mid(StringToScan, tmpPrevDelimiterPos + 1, tmpDelimiterPos - (tmpPrevDelimiterPos + 1))
                Exit Do
            End If

            If tmpDelimiterCounts = True Then
                ' The next field starts after the whole delimiter: with "::" found at 2, the next
                ' field begins at 4. Skipped delimiters do not move the start, so a quoted
                ' delimiter stays inside its field.
                tmpPrevDelimiterPos = tmpDelimiterPos + (tmpDelimiterLength - 1)
            End If
        Loop

        Return tmpResult
    End Function

    ''' <summary>
    ''' Decodes inpImageFileName with GDI+, selects frame pageIndex and saves it under
    ''' outImageFileName in the format named by that name's extension. It returns False when
    ''' decoding fails, when pageIndex is past the last page, or when saving throws. The FileStream
    ''' is opened outside any Try, so a missing or locked input raises to the caller.
    ''' </summary>
    Public Function JPEGtoPDF_ConvertImage(ByVal inpImageFileName As String, ByVal outImageFileName As String, ByVal pageIndex As Integer) As Boolean

        Dim fs1 As System.IO.FileStream = New System.IO.FileStream(inpImageFileName, System.IO.FileMode.Open, System.IO.FileAccess.Read, IO.FileShare.Read)

        Dim bytesInt As Integer
        Dim bytesArr As Byte()

        Dim img As System.Drawing.Image = Nothing
        ' The whole file is copied into this stream, sized to the file length, in 32000-byte
        ' chunks, and the image is decoded from the copy.
        Dim imgStream As New System.IO.MemoryStream(CInt(fs1.Length))
        Dim iPageCount As Integer

        Dim nBmp As System.Drawing.Bitmap
        Dim grpImage As System.Drawing.Graphics

        Dim ReadOk As Boolean
        ReadOk = True

        bytesInt = 32000
        ReDim bytesArr(bytesInt - 1)

        Do
            ' Each read asks for at most as many bytes as the previous read returned, and never
            ' more than the buffer holds; a return of 0 marks the end of the file.
            bytesInt = fs1.Read(bytesArr, 0, bytesInt)
            If bytesInt = 0 Then
                Exit Do
            End If
            imgStream.Write(bytesArr, 0, bytesInt)
        Loop

        imgStream.Position = 0


        Try
            img = System.Drawing.Image.FromStream(imgStream)
        Catch ex As Exception
            ReadOk = False
        End Try

        If ReadOk = False Then
            fs1.Close()
            imgStream.Close()

            fs1.Dispose()
            imgStream.Dispose()
            Return False
        End If

        ' A GIF is taken to have one page because of its extension, so any pageIndex above 0
        ' returns False for it.
        If UCase(Right(inpImageFileName, 4)) = ".GIF" Then
            iPageCount = 1
        Else
            iPageCount = img.GetFrameCount(System.Drawing.Imaging.FrameDimension.Page)
        End If

        ' A pageIndex past the last frame returns False without writing anything. Frame 0 is the one
        ' an image opens on, so only a later page is selected: a GIF of several frames has no Page
        ' frames to select.
        If iPageCount > pageIndex Then
            If pageIndex > 0 Then img.SelectActiveFrame(System.Drawing.Imaging.FrameDimension.Page, pageIndex)
        Else
            fs1.Close()
            imgStream.Close()

            fs1.Dispose()
            imgStream.Dispose()
            Return False
        End If

        ' The JPEG branch saves this Bitmap copy of the active frame; the other branches save the
        ' decoded image itself.
        nBmp = New System.Drawing.Bitmap(img)

        grpImage = System.Drawing.Graphics.FromImage(nBmp)

        Dim outImageType As String
        outImageType = ""
        Dim tmpValPos As Integer
        tmpValPos = 0

        ' The type is the text after the last dot, upper-cased: "tmp.JPG" gives "JPG". An ending
        ' such as "JPEG" or "TIFF" matches no case, so nothing is saved and True is still
        ' returned.
        tmpValPos = InStrRev(outImageFileName, ".")
        outImageType = UCase(Mid(outImageFileName, tmpValPos + 1))

        Try
            Select Case outImageType
                Case "JPG"
                    nBmp.Save(outImageFileName, System.Drawing.Imaging.ImageFormat.Jpeg)

                Case "PNG"
                    img.Save(outImageFileName, System.Drawing.Imaging.ImageFormat.Png)

                Case "BMP"
                    img.Save(outImageFileName, System.Drawing.Imaging.ImageFormat.Bmp)

                Case "EMF"
                    img.Save(outImageFileName, System.Drawing.Imaging.ImageFormat.Emf)

                Case "GIF"
                    img.Save(outImageFileName, System.Drawing.Imaging.ImageFormat.Gif)

                Case "WMF"
                    img.Save(outImageFileName, System.Drawing.Imaging.ImageFormat.Wmf)

                Case "TIF"
                    img.Save(outImageFileName, System.Drawing.Imaging.ImageFormat.Tiff)

            End Select

        Catch ex As Exception
            ReadOk = False
        End Try

        ' Every object created above is disposed on this path, including both streams.
        nBmp.Dispose()
        grpImage.Dispose()
        img.Dispose()
        fs1.Close()
        imgStream.Close()
        fs1.Dispose()
        imgStream.Dispose()

        Return ReadOk

    End Function

    ''' <summary>
    ''' Returns how many pages a file holds for conversion. The JPEG, JPEG 2000 and GIF extensions
    ''' give 1 without opening the file. A file that cannot be opened or decoded by GDI+ gives 0.
    ''' Otherwise the result is the frame count along the page dimension, such as 3 for a three-page
    ''' TIFF.
    ''' </summary>
    Public Function JPEGtoPDF_GetImageNumPages(ByVal inpImageFileName As String) As Integer

        Dim fs1 As IO.FileStream
        Dim bytesInt As Integer
        Dim bytesArr As Byte()
        Dim imgStream As IO.MemoryStream
        Dim ReadGood As Boolean
        Dim img As Image
        Dim iPageCount As Integer
        Dim inFileType As String

        ' Path.GetExtension keeps the dot, so "a.jpg" gives ".JPG" after upper-casing.
        inFileType = UCase(System.IO.Path.GetExtension(inpImageFileName))
        If inFileType = ".JP2" Or inFileType = ".JPF" Or inFileType = ".J2K" Or inFileType = ".JPEG2000" Or inFileType = ".JPG" Or inFileType = ".JPEG" Or inFileType = ".GIF" Then
            Return 1
        End If

        fs1 = Nothing
        Try
            fs1 = New IO.FileStream(inpImageFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        Catch ex As Exception
            'item not added because file is locked open
        End Try

        ' fs1 still being Nothing is the only sign that the open failed; 0 pages makes the callers
        ' show their conversion prompt.
        If fs1 Is Nothing Then Return 0

        ' Uses the same chunked copy into memory as JPEGtoPDF_ConvertImage and decodes from the
        ' copy.
        imgStream = New System.IO.MemoryStream(CInt(fs1.Length))

        bytesInt = 32000
        ReDim bytesArr(bytesInt - 1)

        ReadGood = True

        Do
            bytesInt = fs1.Read(bytesArr, 0, bytesInt)
            If bytesInt = 0 Then
                Exit Do
            End If
            imgStream.Write(bytesArr, 0, bytesInt)
        Loop

        imgStream.Position = 0

        img = Nothing

        Try
            img = System.Drawing.Image.FromStream(imgStream)
        Catch ex As Exception
            ReadGood = False
        End Try

        If ReadGood = False Then
            fs1.Close()
            imgStream.Close()

            fs1.Dispose()
            imgStream.Dispose()
            Return 0
        End If

        iPageCount = img.GetFrameCount(System.Drawing.Imaging.FrameDimension.Page)

        img.Dispose()
        fs1.Close()
        imgStream.Close()
        fs1.Dispose()
        imgStream.Dispose()
        Return iPageCount

    End Function

    ''' <summary>
    ''' Opens an empty slot at firstItemToShift by moving items firstItemToShift through
    ''' strArrayItemCount-1 up one index, growing the array by one element when the used items
    ''' already reach its upper bound. For example, {"a","c",""} with 2 items and firstItemToShift 1
    ''' becomes {"a","","c"}. An unallocated array is given a single element, and nothing is
    ''' shifted.
    ''' </summary>
    Private Sub ArrayS_ShiftItemsRight(ByRef strArray() As String, ByVal strArrayItemCount As Integer, ByVal firstItemToShift As Integer)
        Dim I As Integer
        Dim lowBound As Integer = 0
        Dim highBound As Integer = -1

        ' LBound and UBound raise on an unallocated array; the error is ignored so the defaults 0
        ' and -1 mark the array as empty.
        On Error Resume Next
        lowBound = LBound(strArray, 1)
        highBound = UBound(strArray, 1)
        On Error GoTo 0

        If highBound < lowBound Then
            ReDim strArray(0)
            Exit Sub
        End If

        ' The array counts as full when the last used index is at or past the upper bound; 3 items
        ' in a three-element array trigger growth to four.
        If strArrayItemCount - 1 + lowBound >= highBound Then
            ReDim Preserve strArray(highBound + 1)
        End If

        For I = strArrayItemCount - 1 To firstItemToShift Step -1
            strArray(I + 1) = strArray(I)
        Next
        strArray(firstItemToShift) = ""
    End Sub

    ''' <summary>
    ''' Inserts strItemToAdd into dstArray, whose first dstItemCount items are kept in ascending
    ''' binary order, then increments dstItemCount and returns the insert index. An empty string is
    ''' not inserted and 0 is returned. With NoDupesAllowed, an exact match already present returns
    ''' -1 and changes nothing.
    ''' </summary>
    Private Function ArraySsorted_AddItem(ByRef dstArray() As String, ByRef dstItemCount As Integer, ByVal strItemToAdd As String, ByVal NoDupesAllowed As Boolean) As Integer
        Dim I As Integer
        Dim insertPos As Integer
        Dim lowBound As Integer = 0
        Dim highBound As Integer = -1

        On Error Resume Next
        lowBound = LBound(dstArray, 1)
        highBound = UBound(dstArray, 1)
        On Error GoTo 0

        If Len(strItemToAdd) = 0 Then Exit Function

        ' An unallocated array becomes a one-element array holding the item at index 0.
        If highBound < lowBound Then
            ReDim dstArray(0)
            dstArray(0) = strItemToAdd
            dstItemCount = 1
            ArraySsorted_AddItem = 0
            Exit Function
        End If

        ' FindItemPos returns the index of an equal item, or the first index whose item sorts
        ' after the new one, so an equal item goes in front of the existing copy.
        insertPos = ArraySsorted_FindItemPos(dstArray, dstItemCount, strItemToAdd)

        If NoDupesAllowed Then
            ' The bounds check keeps an append position past the upper bound from being read.
            If insertPos <= highBound And insertPos >= lowBound Then
                If StrComp(dstArray(insertPos), strItemToAdd, CompareMethod.Binary) = 0 Then
                    ArraySsorted_AddItem = -1
                    Exit Function
                End If
            End If
        End If

        ArrayS_ShiftItemsRight(dstArray, dstItemCount, insertPos)
        dstArray(insertPos) = strItemToAdd
        dstItemCount = dstItemCount + 1
        ArraySsorted_AddItem = insertPos

        ' After each insert, the whole used part is checked for ascending order with <, and any
        ' pair out of order shows a message box.
        If dstItemCount > 1 Then
            For I = 1 To dstItemCount - 1
                If dstArray(I) < dstArray(I - 1) Then
                    MsgBox("ERROR", MsgBoxStyle.OkOnly)
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Binary search over the first strArrayItemCount items, which are expected in ascending binary
    ''' order. It returns the index of an equal item, or the index where the string would be
    ''' inserted. With {"b","d"}, "c" gives 1, "e" gives 2 and "a" gives 0. An unallocated array or
    ''' a count below 1 gives 0.
    ''' </summary>
    Private Function ArraySsorted_FindItemPos(ByRef strArray() As String, ByVal strArrayItemCount As Integer, ByVal strToFindPos As String) As Integer
        Dim lowBound As Integer = 0
        Dim highBound As Integer = -1
        Dim midPos As Integer
        Dim lowPos As Integer
        Dim highPos As Integer
        Dim cmpResult As Integer

        On Error Resume Next
        lowBound = LBound(strArray, 1)
        highBound = UBound(strArray, 1)
        On Error GoTo 0

        If highBound < lowBound Then
            ArraySsorted_FindItemPos = 0
            Exit Function
        End If

        If strArrayItemCount < 1 Then
            ArraySsorted_FindItemPos = 0
            Exit Function
        End If

        lowPos = lowBound
        highPos = strArrayItemCount - 1 + lowBound
        Do
            ' Fix truncates the midpoint, so lowPos 0 and highPos 1 give 0.
            midPos = CInt(Fix((highPos + lowPos) / 2))
            cmpResult = StrComp(strToFindPos, strArray(midPos), CompareMethod.Binary)
            If cmpResult = 1 Then
                ' When the string sorts after every remaining item, lowPos passes highPos and
                ' becomes the append position.
                lowPos = midPos + 1
                If lowPos > highPos Then
                    midPos = lowPos
                    Exit Do
                End If
            ElseIf cmpResult = -1 Then
                ' highPos moves to midPos rather than one below it, because midPos itself may be
                ' the insert position. The loop stops when the range has narrowed to a single
                ' index.
                highPos = midPos
                If highPos = lowPos Then Exit Do
            ElseIf cmpResult = 0 Then
                Exit Do
            End If
        Loop

        ArraySsorted_FindItemPos = midPos
    End Function

    ''' <summary>
    ''' Reorders strArray so plain file paths come first and folders follow, each group sorted in
    ''' binary order through ArraySsorted_AddItem; fewer than two entries leave the array unchanged.
    ''' Folders are detected with Directory.Exists, so a path that no longer exists counts as a
    ''' file. Empty strings are dropped, because ArraySsorted_AddItem does not insert them.
    ''' </summary>
    Public Sub JPEGtoPDF_Array_SortFileNames(ByRef strArray() As String, ByVal strCount As Integer)
        If strCount < 2 Then Exit Sub

        Dim I As Integer
        ' Both work arrays are sized to strCount, so neither has to grow while items are added.
        Dim strDirs(strCount - 1) As String
        Dim dirCount As Integer
        Dim strFiles(strCount - 1) As String
        Dim FileCount As Integer

        dirCount = 0
        FileCount = 0
        For I = 0 To strCount - 1 Step 1
            If System.IO.Directory.Exists(strArray(I)) = True Then
                ArraySsorted_AddItem(strDirs, dirCount, strArray(I), False)
            Else
                ArraySsorted_AddItem(strFiles, FileCount, strArray(I), False)
            End If
        Next

        ' strArray takes the files array and is resized, keeping the files at indexes 0 to
        ' FileCount-1; the folders are then copied in starting at index FileCount.
        strArray = strFiles
        ReDim Preserve strArray(FileCount + dirCount)
        Array.Copy(strDirs, 0, strArray, FileCount, dirCount)

    End Sub


    ''' <summary>
    ''' Pads inpArray with -1 to a multiple of four entries, then fills outArray with pairs taken
    ''' from the middle outward: in(K) and in(K+1), then in(K-1) and in(K+2), and so on, where K is
    ''' half the padded count minus one. Four entries 0 to 3 give 1, 2, 0, 3. Five entries 0 to 4
    ''' are padded to eight and give 3, 4, 2, -1, 1, -1, 0, -1. Because inpArray is passed ByRef,
    ''' the caller sees the padding.
    ''' </summary>
    Private Sub JPEGtoPDF_Array_SortForBooklet(ByRef inpArray() As Integer, ByRef outArray() As Integer, ByVal inpItemCount As Integer)
        Dim I As Integer
        Dim J As Integer
        Dim K As Integer

        Dim iModulus As Integer

        ' Five items leave a remainder of 1, so three -1 entries are added to reach eight.
        iModulus = inpItemCount Mod 4
        If (iModulus <> 0) Then
            iModulus = 4 - iModulus
            ReDim Preserve inpArray(inpItemCount + iModulus)
            For I = 0 To iModulus - 1 Step 1
                inpArray(inpItemCount + I) = -1
            Next
            inpItemCount = inpItemCount + iModulus
        End If

        K = 0
        If (inpItemCount Mod 2) = 0 Then
            K = inpItemCount \ 2
        Else
            K = (inpItemCount + 1) \ 2
        End If
        K = K - 1

        Dim tmpModulus As Integer

        J = inpItemCount

        tmpModulus = J Mod 4
        If tmpModulus <> 0 Then
            J = J + (4 - tmpModulus)
        End If

        ReDim outArray(J - 1)

        Dim tmpResultIndex As Integer
        tmpResultIndex = 0

        J = 0
        Do
            ' Each pass writes one pair: the entry J below the middle, then the entry J+1 above
            ' it. The loop stops after the pair that used index 0.
            outArray(tmpResultIndex) = inpArray(K - J)
            outArray(tmpResultIndex + 1) = inpArray(K + (J + 1))

            tmpResultIndex = tmpResultIndex + 2
            J = J + 1

            If (K - J) < 0 Then
                Exit Do
            End If
        Loop

    End Sub

End Module
