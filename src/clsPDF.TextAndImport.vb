Option Strict Off
Option Explicit On

Partial Friend Class clsPDF

    Private PDFwrite_PageFonts() As String
    Private PDFwrite_PageFontCount As Integer

    Public Function PDFwrite_GetResourceValue(ByVal pdfFileName As String, ByVal pdfResOffset As Long, Optional ByVal openFileNumber As Integer = -1) As String

        Dim bTemp As Boolean
        Dim lTmp As Long
        Dim i As Long
        Dim sTest As String
        Dim fn As Integer
        Dim sRet As String

        ' A file number below 1 means this function opens the file and closes it afterwards. A
        ' caller's open file is used and left open.
        If openFileNumber < 1 Then
            FileNum_OpenBINARY_ReadOnly(pdfFileName, fn)
        Else
            fn = openFileNumber
        End If

        sRet = ""

        ' Three stop positions are skipped from the given offset before the value is read. A
        ' non-array value comes back as that single item.
        i = pdfResOffset
        i = PDFfile_FindNextStopPos(pdfFileName, i, fn)
        i = PDFfile_FindNextStopPos(pdfFileName, i, fn)
        i = PDFfile_FindNextStopPos(pdfFileName, i, fn)
        sTest = PDFfile_ReadItem(pdfFileName, i, fn)
        bTemp = False
        If sTest = "[" Then
            'read array...
            i = PDFfile_FindNextStopPos(pdfFileName, i, fn)
            lTmp = i
            Do
                sRet = PDFfile_ReadItem(pdfFileName, i, fn)
                ' A "]" inside a parenthesised string does not end the array, because bTemp is
                ' True between "(" and ")".
                If sRet = "]" And bTemp = False Then Exit Do
                sTest = sTest & " " & sRet
                If sRet = "(" Then bTemp = True
                If sRet = ")" And bTemp = True Then bTemp = False
                i = PDFfile_FindNextStopPos(pdfFileName, i, fn)
            Loop Until i < 1
            '...now read the raw text of the array (one left open at the end of the file keeps
            'the items read)...
            If i > 0 Then
                sTest = New String(" "c, CInt(i - lTmp + Len(sRet)))
                FileNum_Binary_GetString(fn, lTmp, -1, sTest)
            End If
        End If

        PDFwrite_GetResourceValue = sTest
        If openFileNumber < 1 Then
            FileNum_Close(fn)
        End If

    End Function

    Public Function PDFread_GetRootID(ByVal pdfFileName As String, ByRef rootObjID As Integer, ByRef rootObjGen As Integer) As Boolean
        Dim fn As Integer
        Dim lOffset As Long
        Dim sTest As String
        Dim xrefEntryCount As Integer
        Dim iLoops As Integer

        'Step 1: Find xref offset...
        lOffset = PDFread_GetXrefOffset(pdfFileName, -1)
        If lOffset < 1 Then
            '...invalid...
            PDFread_GetRootID = False
            Exit Function
        End If

        'Step 2: Read xref table to end entry (skipping xref and number entries)
        FileNum_OpenBINARY_ReadOnly(pdfFileName, fn)
        ' The first item read is the "xref" keyword. The two moves that follow land on the entry
        ' count of the first subsection header.
        sTest = PDFfile_ReadItem(pdfFileName, lOffset, fn)
        lOffset = PDFfile_FindNextStopPos(pdfFileName, lOffset, fn)
        lOffset = PDFfile_FindNextStopPos(pdfFileName, lOffset, fn)
        sTest = PDFfile_ReadItem(pdfFileName, lOffset, fn)
        xrefEntryCount = CInt(Val(sTest))
        ' Each xref entry is exactly 20 bytes, so the count read from the subsection header jumps
        ' straight past the entries. For example, 15 entries skip 300 bytes. Only this first
        ' subsection is skipped before the scan for "trailer" begins.
        lOffset = lOffset + CLng(xrefEntryCount * 20)

        '...find "trailer" statement...
        Do
            lOffset = PDFfile_FindNextStopPos(pdfFileName, lOffset, fn)
            sTest = PDFfile_ReadItem(pdfFileName, lOffset, fn)
            If StrComp(sTest, "trailer", CompareMethod.Text) = 0 Then Exit Do
            ' A position below 1 from PDFfile_FindNextStopPos is the end-of-scan signal that every
            ' loop here relies on.
            If lOffset < 1 Then Exit Do
        Loop

        If lOffset < 1 Then
            '...terminated abnormally...
            PDFread_GetRootID = False
            FileNum_Close(fn)
            Exit Function
        End If

        '...now read forward until a /root entry is found
        Do
            lOffset = PDFfile_FindNextStopPos(pdfFileName, lOffset, fn)
            sTest = PDFfile_ReadItem(pdfFileName, lOffset, fn)
            ' StrComp with CompareMethod.Text matches "/Root" in any letter case. The next two
            ' items are read as the object number and the generation.
            If StrComp(sTest, "/root", CompareMethod.Text) = 0 Then
                '...found root so return its object #...
                lOffset = PDFfile_FindNextStopPos(pdfFileName, lOffset, fn)
                rootObjID = CInt(Val(PDFfile_ReadItem(pdfFileName, lOffset, fn)))
                lOffset = PDFfile_FindNextStopPos(pdfFileName, lOffset, fn)
                rootObjGen = CInt(Val(PDFfile_ReadItem(pdfFileName, lOffset, fn)))
                PDFread_GetRootID = True
                FileNum_Close(fn)
                Exit Function
            End If
            iLoops = iLoops + 1
            ' DoEvents runs every 2000 items so the form stays responsive during a long scan.
            If iLoops > 2000 Then
                iLoops = 0
                System.Windows.Forms.Application.DoEvents()
            End If
            If lOffset < 1 Then
                '...terminated abnormally...
                FileNum_Close(fn)
                PDFread_GetRootID = False
                Exit Function
            End If
        Loop

    End Function

    Private Function PDFread_GetRootInfo(ByVal pdfFileName As String, ByVal pdfRootOffset As Long, ByRef pagetreeID As Integer, ByRef pagetreeGen As Integer, ByRef namesdictID As Integer, ByRef namesdictGen As Integer) As Boolean

        Dim fn As Integer
        Dim lOffset As Long
        Dim sTest As String

        ' Outputs start at 0, so an entry missing before "endobj" reads as 0.
        pagetreeID = 0
        pagetreeGen = 0
        namesdictID = 0
        namesdictGen = 0

        lOffset = pdfRootOffset
        FileNum_OpenBINARY_ReadOnly(pdfFileName, fn)

        Do
            lOffset = PDFfile_FindNextStopPos(pdfFileName, lOffset, fn)
            If lOffset < 1 Then Exit Do
            sTest = PDFfile_ReadItem(pdfFileName, lOffset, fn)
            ' Keys are compared ignoring case, so "/Pages" and "/Names" match. Scanning stops at
            ' "endobj" or at the end of the file.
            If StrComp(sTest, "/pages", CompareMethod.Text) = 0 Then
                '...read the ID and gen...
                lOffset = PDFfile_FindNextStopPos(pdfFileName, lOffset, fn)
                pagetreeID = CInt(Val(PDFfile_ReadItem(pdfFileName, lOffset, fn)))
                lOffset = PDFfile_FindNextStopPos(pdfFileName, lOffset, fn)
                pagetreeGen = CInt(Val(PDFfile_ReadItem(pdfFileName, lOffset, fn)))
            End If
            If StrComp(sTest, "/names", CompareMethod.Text) = 0 Then
                '...read the ID and gen...
                lOffset = PDFfile_FindNextStopPos(pdfFileName, lOffset, fn)
                namesdictID = CInt(Val(PDFfile_ReadItem(pdfFileName, lOffset, fn)))
                lOffset = PDFfile_FindNextStopPos(pdfFileName, lOffset, fn)
                namesdictGen = CInt(Val(PDFfile_ReadItem(pdfFileName, lOffset, fn)))
            End If
            If StrComp(sTest, "endobj", CompareMethod.Text) = 0 Then Exit Do
        Loop

        FileNum_Close(fn)

        ' True only when a nonzero page-tree ID was read; its generation is usually 0. The names
        ' entry never affects the result.
        If pagetreeID = 0 Then
            PDFread_GetRootInfo = False
        Else
            PDFread_GetRootInfo = True
        End If

    End Function

    Public Sub PDFtest_ParseRootRecursive(ByVal pdfFileName As String)

        Dim iRes() As Integer
        Dim igenRes() As Integer
        Dim resCount As Integer
        Dim startTime As String
        Dim rootID As Integer
        Dim rootGen As Integer
        Dim offset As Long
        Dim success As Boolean

        ' TimeString has one-second resolution, so these timings are whole seconds.
        startTime = TimeString

        success = PDFread_GetRootID(pdfFileName, rootID, rootGen)
        Dim PDFres As PDFResource
        PDFres = PDFread_FindResource(pdfFileName, rootID, rootGen, -1)
        offset = PDFres.resOffset

        MsgBox("Found Root (and loaded resources)  " & startTime & " - " & TimeString)

        '...now, let's try to get all of the components of the root...
        startTime = TimeString

        ' The arrays start with one slot, and PDFread_GetResourceRequirements fills them along
        ' with resCount.
        ReDim iRes(0)
        ReDim igenRes(0)
        PDFread_GetResourceRequirements(pdfFileName, offset, iRes, igenRes, resCount, -1, True, 0)

        MsgBox("Enumerated " & resCount & " resources.   " & startTime & " - " & TimeString)

    End Sub

    Public Function PDFwrite_AddPageObject_Line(ByVal pdfFileName As String, ByVal lineX1 As Double, ByVal lineY1 As Double, ByVal lineX2 As Double, ByVal lineY2 As Double, ByVal lineWidth As Double, ByVal lineRed As Integer, ByVal lineGreen As Integer, ByVal lineBlue As Integer, Optional ByVal openFileNumber As Integer = -1) As Boolean

        Dim sStream As String
        sStream = PDF_BuildStreamEntry_Line(lineX1, lineY1, lineX2, lineY2, lineWidth, lineRed, lineGreen, lineBlue)

        PDFwrite_AddPageObject_Line = PDFwrite_WriteString(pdfFileName, sStream, openFileNumber)

    End Function
    Public Function PDFwrite_AddPageObject_Rect(ByRef pdfFileName As String,
                   ByVal rectX As Double,
                   ByVal rectY As Double,
                   ByVal rectWidth As Double,
                   ByVal rectHeight As Double,
                   ByVal rectRed As Integer, ByVal rectGreen As Integer,
                   ByVal rectBlue As Integer,
                   Optional ByVal openFileNumber As Integer = -1) As Boolean

        'Returns TRUE for success and FALSE for failure

        Dim strObjDef As String

        strObjDef = PDF_BuildStreamEntry_Rect(rectX, rectY, rectWidth, rectHeight, rectRed, rectGreen, rectBlue)
        PDFwrite_AddPageObject_Rect = PDFwrite_WriteString(pdfFileName, strObjDef, openFileNumber)

    End Function
    Public Function PDFwrite_AddPageObject_InvokeExtGState(ByRef pdfFileName As String,
                                                           ByVal pdfExtGStateID As String,
                                                           Optional ByVal openFileNumber As Integer = -1) As Boolean

        'Returns TRUE for success and FALSE for failure

        Dim strObjDef As String

        strObjDef = PDF_BuildStreamEntry_SetGState(pdfExtGStateID)
        PDFwrite_AddPageObject_InvokeExtGState = PDFwrite_WriteString(pdfFileName, strObjDef, openFileNumber)

        'ID should be placed in list of page graphics states if not already there...
        Call ArraySsorted_AddItem(PDFwrite_PageGStates, PDFwrite_PageGStateCount, pdfExtGStateID)

    End Function
    Public Function PDFwrite_AddPageObject_Text(ByVal pdfFileName As String,
               ByVal pdfText As String,
               ByVal txtX As Double,
               ByVal txtY As Double,
               ByVal pdfFontID As String,
               ByVal pdfFontSize As Single,
               ByVal txtRotation As Integer,
               ByVal txtRed As Integer,
               ByVal txtGreen As Integer,
               ByVal txtBlue As Integer,
               ByVal txtHscale As Double,
               ByVal txtAdditionalSpaceWidth_Points As Double,
               Optional ByVal openFileNumber As Integer = -1) As Boolean

        Dim lLen As Integer
        Dim strObjDef As String

        lLen = Len(pdfText)
        ' Empty text returns True without writing and without adding the font to the page font
        ' list.
        If lLen < 1 Then
            PDFwrite_AddPageObject_Text = True
            Exit Function
        End If

        strObjDef = PDF_BuildStreamEntry_Text(pdfText, lLen,
            txtX, txtY, pdfFontID, pdfFontSize, txtRotation, txtRed, txtGreen, txtBlue, txtHscale, txtAdditionalSpaceWidth_Points)
        PDFwrite_AddPageObject_Text = PDFwrite_WriteString(pdfFileName, strObjDef, openFileNumber)

        'ID should be placed in list of page fonts if not already there...
        Call ArraySsorted_AddItem(PDFwrite_PageFonts, PDFwrite_PageFontCount, pdfFontID)

    End Function
    Public Function PDFwrite_AddPageObject_WrapText(ByVal pdfFileName As String,
           ByVal pdfText As String,
           ByVal txtX As Double,
           ByVal txtY As Double,
           ByVal pdfFontID As String,
           ByVal pdfFontSize As Single,
           ByVal txtRotation As Integer,
           ByVal txtRed As Integer,
           ByVal txtGreen As Integer,
           ByVal txtBlue As Integer,
           ByVal wrapWidth As Double,
           ByRef charWidths_FontUnits() As Integer,
           ByVal charWidthCount As Integer,
           ByVal txtAlignment As String,
           ByVal lineIncrement As Double,
           ByRef retLineCount As Integer,
           ByRef retLastLineWidth As Double,
           Optional ByVal startXpos As Double = -1, 'if specified, then each additional line will start from this x-position (otherwise, assume left-margin of orig-x-pos)
           Optional ByVal openFileNumber As Integer = -1) As Boolean

        'NOTE: Returns TRUE for success and FALSE for failure.

        Dim start As Integer
        Dim charCode As Integer
        Dim charWidth As Integer
        Dim this As Integer
        Dim ls As Integer
        Dim i As Integer, j As Integer
        Dim txtArray() As String
        Dim txtArrayCount As Integer
        Dim lineStart As Integer
        Dim line As String
        Dim lineWidth As Integer
        Dim scf As Double
        Dim bRet As Boolean

        scf = 0.001 * pdfFontSize

        ' Alignment is trimmed and upper-cased, so "c" or " R " are accepted. Any value other than
        ' C or R means left alignment.
        txtAlignment = UCase(Trim(txtAlignment))
        If startXpos = -1 Then startXpos = txtX

        'NOTE: For font-wrap: starting from beginning, insert breaks at first 'break
        '       char' before operative-max. The widths must reflect only what is '
        '       to be rendered on each line...
        'NOTE: Currently, 'break chars' are: space and hyphen

        'Break string into linearray...
        '...set linewidth to zero...
        'Search/Find next 'break char'
        'If linewidth = operative max, then
        '   (Add the prev line to linearray)
        '   Set linewidth to zero
        '   Add this string to line
        'Else if linewidth > operative max and so is this..
        '   (Add the prev line to linearray)
        '   Set linewidth to zero
        '   Chop the last portion of this line and add to linearray
        'Else
        '   Add 'this string' to next line...
        'End If
        '...but when adding to prev line, OR this string to its own line, I don't think we should count the
        'length of the trailing break char...at least not if it's a standard break char (ie!...not a hyphen)

        'Extract the string into the linearray...

        ls = Len(pdfText)
        ' Empty text writes nothing and does not register the font, yet it reports one line of
        ' width 0.
        If ls < 1 Then
            retLineCount = 1
            retLastLineWidth = 0
            PDFwrite_AddPageObject_WrapText = True
            Exit Function
        End If

        ReDim txtArray(0)
        lineStart = 1
        lineWidth = 0
        ' Widths from charWidths_FontUnits are in 1/1000 of the font size, so scf turns them into
        ' points: a width of 500 at 12 pt gives 500 * 0.012 = 6 points. Each character's width is
        ' rounded with CInt before it is added, so lineWidth is a sum of rounded values. The array
        ' is indexed by the code Asc returns, so it must have an entry for every character code in
        ' pdfText.
        For start = 1 To ls
            charCode = Asc(Mid(pdfText, start, 1))
            charWidth = CInt(charWidths_FontUnits(charCode) * scf)
            If lineWidth + charWidth > wrapWidth Then
                '...CurrentWidth (before adding current char/width) was 'as close as possible'
                'to wrapWidth without going over, so find the prev 'break char'...
                For this = start To lineStart Step -1
                    charCode = Asc(Mid(pdfText, this, 1))
                    If charCode = 32 Then
                        '...a space is a break char. Now, if there was more than one space that
                        'came before that, then we need to skip past those...
                        For j = this - 1 To lineStart Step -1
                            charCode = Asc(Mid(pdfText, j, 1))
                            If charCode <> 32 Then
                                '...j now points at the first 'non-space' char before the last break char (a space)...
                                'add-add-add to txtArray...IMPORTANT: On this line, 'this' breakChar is to be treated as
                                'part of the next line so add only up to and including 'j' char...
                                line = Mid(pdfText, lineStart, j - lineStart + 1)
                                ReDim Preserve txtArray(txtArrayCount)
                                txtArray(txtArrayCount) = line
                                txtArrayCount = txtArrayCount + 1

                                '...the 'this' char is being rendered on this line, so set lineWidth = 0 and start searching loop over...
                                lineWidth = 0
                                ' Setting start to the break position makes Next resume at the
                                ' character just after the break. Characters already measured
                                ' beyond the break are measured again from a lineWidth of 0 for
                                ' the new line.
                                start = this
                                lineStart = this + 1
                                Exit For
                            End If
                        Next j
                        Exit For
                    End If
                    If charCode = 45 Then
                        '...a hyphen is a break char. Since it's included in the original string, we can start a new line
                        'with the next char, but this is not necessarily as simple as lineWidth=charwidth; start=this. We should
                        'keep processing the for-next loop to see if this char would fit into the next category...
                        'add-add-add...
                        line = Mid(pdfText, lineStart, this - lineStart + 1)
                        ReDim Preserve txtArray(txtArrayCount)
                        txtArray(txtArrayCount) = line
                        txtArrayCount = txtArrayCount + 1
                        lineWidth = 0

                        lineStart = this + 1

                        start = this

                        Exit For
                    End If
                Next this
                If lineStart <= start Then
                    '...no break char on this line, so it breaks before the char that does not fit
                    '(a char wider than wrapWidth takes a line of its own)...
                    line = Mid(pdfText, lineStart, Math.Max(start - lineStart, 1))
                    ReDim Preserve txtArray(txtArrayCount)
                    txtArray(txtArrayCount) = line
                    txtArrayCount = txtArrayCount + 1
                    lineWidth = 0
                    lineStart = lineStart + Len(line)
                    start = lineStart - 1
                End If
            Else
                '...currentWidth + thisChar.Width <= operativeMax so we don't need to do
                'anything at all but check if it's the last char and process it to the
                'textArray if it is!...
                If start = ls Then
                    '...we're all the way thru the string and no further processing can be done on the string. Just add the rest to the box...
                    'add-add-add...
                    line = Mid(pdfText, lineStart, start - lineStart + 1)
                    ReDim Preserve txtArray(txtArrayCount)
                    txtArray(txtArrayCount) = line
                    txtArrayCount = txtArrayCount + 1
                    lineWidth = 0
                    Exit For
                End If
                lineWidth = lineWidth + charWidth
            End If
        Next start

        'Write the lines of the original string to the stream...
        'NOTE: Stream coordinate system for text is with LOWER-LEFT corner of text at the set specified x and y...
        For i = 0 To txtArrayCount - 1
            'NOTE: Get stringwidth to take into account string-specific kerning:
            lineWidth = CInt(PDF_GetTextWidth_Long(txtArray(i), charWidths_FontUnits) * scf)

            Dim strObjDef As String

            'align could be done here...ie...find the stringwidth in points; if right then
            'orig-max-x becomes orig-max-x - stringwidthInPoints. If center, then
            'origMaxX - (stringWidth / 2)
            'MODIFIED to accept 'txtalignment' and adjust X-start point based on that if necessary...
            Select Case txtAlignment
                Case "C"
                    'CENTER the line in the box based on the line width
                    strObjDef = PDF_BuildStreamEntry_Text(txtArray(i), Len(txtArray(i)),
                        txtX - lineWidth / 2, txtY, pdfFontID, pdfFontSize, txtRotation, txtRed, txtGreen, txtBlue, 100, 0)
                Case "R"
                    'RIGHT-ALIGN the line in the box based on the line width
                    strObjDef = PDF_BuildStreamEntry_Text(txtArray(i), Len(txtArray(i)),
                        txtX - lineWidth, txtY, pdfFontID, pdfFontSize, txtRotation, txtRed, txtGreen, txtBlue, 100, 0)
                Case Else
                    'LEFT-ALIGN the line in the box (no other adjustments needed)...
                    strObjDef = PDF_BuildStreamEntry_Text(txtArray(i), Len(txtArray(i)),
                        txtX, txtY, pdfFontID, pdfFontSize, txtRotation, txtRed, txtGreen, txtBlue, 100, 0)
            End Select

            bRet = PDFwrite_WriteString(pdfFileName, strObjDef, openFileNumber)
            ' Each line is placed lower by lineIncrement. With txtY = 700 and lineIncrement = 14,
            ' the lines sit at 700, 686, 672 and so on.
            txtY = txtY - lineIncrement
            txtX = startXpos
        Next i

        ' bRet is overwritten on every line, so only the result of the last line's write is
        ' returned.
        PDFwrite_AddPageObject_WrapText = bRet

        'tell caller "how many lines"...
        retLineCount = txtArrayCount
        ' This is the measured width in points of the last line written, as computed in the output
        ' loop.
        retLastLineWidth = lineWidth

        'ID should be placed in list of page fonts if not already there...
        Call ArraySsorted_AddItem(PDFwrite_PageFonts, PDFwrite_PageFontCount, pdfFontID)


    End Function

    Public Function PDFwrite_AddPageObject_Text_Bytes(ByVal pdfFileName As String,
           ByRef pdfTextBytes() As Byte,
           ByVal textBytesLength As Integer,
           ByVal txtX As Double,
           ByVal txtY As Double,
           ByRef pdfFontID As String,
           ByVal pdfFontSize As Double,
           ByVal txtRotation As Integer,
           ByVal txtRed As Integer,
           ByVal txtGreen As Integer,
           ByVal txtBlue As Integer,
           ByVal txtHscale As Double,
           ByVal txtAdditionalSpaceWidth_Points As Double,
           ByVal txtAdditionalCharWidth_Points As Double,
           ByVal openFileNumber As Integer) As Boolean

        Dim strObjDef As String

        ' A length below 1 returns True without writing and without registering the font.
        If textBytesLength < 1 Then
            PDFwrite_AddPageObject_Text_Bytes = True
            Exit Function
        End If

        strObjDef = PDF_BuildStreamEntry_Text_Bytes(pdfTextBytes, textBytesLength,
            txtX, txtY, pdfFontID, pdfFontSize, txtRotation, txtRed, txtGreen, txtBlue, txtHscale, txtAdditionalSpaceWidth_Points, txtAdditionalCharWidth_Points)
        PDFwrite_AddPageObject_Text_Bytes = PDFwrite_WriteString(pdfFileName, strObjDef, openFileNumber)

        'ID should be placed in list of page fonts if not already there...
        Call ArraySsorted_AddItem(PDFwrite_PageFonts, PDFwrite_PageFontCount, pdfFontID)


    End Function
    Public Function PDFwrite_AddRes_Type1Font(ByVal pdfFileName As String, ByVal pdfBaseFontName As String, ByVal pdfFontID As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean

        'test if we are already writing objects to the page stream...
        If PDFwrite_PageStreamStartOffset > 0 Then
            PDFwrite_AddRes_Type1Font = False
            Exit Function
        End If

        'test if we are already writing objects to a form xobject stream...
        If PDFwrite_FormStreamStartOffset > 0 Then
            PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)
        End If

        Dim objID As Integer
        Dim objGen As Integer
        Dim ok As Boolean
        Dim offset As Long
        Dim objDef As String
        Dim originalName As String 'Friendly name (if available) of the object...

        'Always build own ID and gen so that it is reliable before we start looking for funky problems
        'that will have to be "corrected" later...
        objID = PDFwrite_NextID
        objGen = 0

        ' A font ID already in use is refused, so each ID names exactly one font mapping.
        If PDFwrite_IsResourceIDTaken(pdfFontID) Then
            PDFwrite_AddRes_Type1Font = False
            Exit Function
        End If

        '...build the font definition string...
        originalName = pdfBaseFontName
        If PDFwrite_IsResourceOriginalNameTaken(originalName) Then
            Dim fontItem As pdfResourceIDMap
            fontItem = PDFwrite_GetResourceIDMapFromOriginalName(originalName, PDFwrite_FontResArray, PDFwrite_FontResCount)
            'just one more "mapping" for this original object reference...
            Call PDFwrite_AddFontResToArray(fontItem.resObjID, fontItem.resObjGen, fontItem.resObjOffset, pdfFontID, originalName)
            PDFwrite_AddRes_Type1Font = True
            Exit Function
        Else
            objDef = PDF_BuildFontString_Type1(objID, objGen, pdfBaseFontName)
        End If

        ' The offset is file length + 1, the 1-based position where the object will start. It is
        ' recorded in both lists before the object is written.
        offset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        ok = PDFwrite_AddResToArray(pdfFileName, objID, objGen, pdfFileName, offset, "/Font")

        'ADD ITEM to "FontArray"
        ok = PDFwrite_AddFontResToArray(objID, objGen, offset, pdfFontID, originalName)

        ok = PDFwrite_WriteString(pdfFileName, objDef, pdfOpenFileNumber)
        ' NextID advances after the write whether or not the write succeeded.
        PDFwrite_NextID = PDFwrite_NextID + 1

        PDFwrite_AddRes_Type1Font = ok

    End Function
    Public Function PDFwrite_AddRes_FontFromPDFfile(ByVal pdfFileName As String,
           ByVal pdfFontFileName As String,
           ByVal pdfFontOffset As Long,
           ByVal pdfFontID As String,
           Optional ByVal openOutputFileNumber As Integer = -1,
           Optional ByVal openFontFileNumber As Integer = -1) As Boolean

        'Returns TRUE for success and FALSE for failure

        'pdffilename      : Name of the PDF file TO which resources are to be added.
        'pdfFontFilename  : Name of the PDF file FROM which resources are to be taken.
        'pdfFontOffset    : Offset to actual beginning of the object (not necessarily the obj num)
        '                   Values below 1 mean 'FIND the most likely correct object and return 'true'
        '                   if added successfully, otherwise 'false', meaning no acceptable object
        '                   could be found"
        'pdfFontID        : ID to use for "Font" resource

        If PDFwrite_PageStreamStartOffset > 0 Then
            PDFwrite_AddRes_FontFromPDFfile = False
            Exit Function
        End If

        'test if we are already writing objects to a form xobject stream...
        If PDFwrite_FormStreamStartOffset > 0 Then
            PDFwrite_AddRes_EndFormXObject(pdfFileName, openOutputFileNumber)
        End If

        Dim fnIn As Integer
        Dim fnOut As Integer

        Dim exID As Integer
        Dim exGen As Integer
        Dim objID As Integer
        Dim objGen As Integer
        Dim ok As Boolean
        Dim offset As Long
        Dim resIndex As Integer

        Dim i As Integer
        Dim uPreResGen() As Integer 'does not include RES obj itself...
        Dim uPreResID() As Integer
        Dim preResCount As Integer
        Dim preRes() As Integer
        Dim preResDefGen() As Integer
        Dim preResDefID() As Integer
        Dim preResFirst As Integer

        Dim retFontObjGen As Integer 'Returned by the objID of the RES obj itself.
        Dim retFontObjID As Integer 'Direct ref to the firstRes (returned)
        Dim retFontObjOffset As Long 'Offset to returned

        Dim currentOutputID As Integer
        Dim objDef As String
        Dim originalName As String 'Friendly name (if available) of the object...

        Dim ret As Boolean

        'Always build own ID and gen so that it is reliable before we start looking for funk problems
        'that will have to be "corrected" later...
        currentOutputID = PDFwrite_NextID
        resIndex = 0

        '...test for duplicate ADDITION here...
        ret = PDFwrite_IsResourceIDTaken(pdfFontID)
        If ret = True Then
            PDFwrite_AddRes_FontFromPDFfile = False
            Exit Function
        End If

        ' An empty font file name skips the existence test, and the open call that follows decides
        ' the outcome.
        If pdfFontFileName <> "" Then
            'Test for file existing
            If PDFfile_FileExists(pdfFontFileName) = False Then
                PDFwrite_AddRes_FontFromPDFfile = False
                Exit Function
            End If
        End If

        If openFontFileNumber < 1 Then
            ' The error handler is active only around the open call. It closes only the files this
            ' function opened itself.
            On Error GoTo AddRes_FontFromPDFFile_Err
            FileNum_OpenBINARY_ReadOnly(pdfFontFileName, fnIn)
            On Error GoTo 0
        Else
            fnIn = openFontFileNumber
        End If


        'Get the offset of the FONT obj itself in the passed font container file
        '...determine if a font is to be found in the file and if so
        'what is the most useful....we must be passed a valid FONT offset...
        If pdfFontOffset < 1 Then
            pdfFontOffset = PDFread_GetMostUsefulFontOffset(pdfFontFileName, fnIn)
            If pdfFontOffset < 1 Then
                If openFontFileNumber < 1 Then FileNum_Close(fnIn)
                PDFwrite_AddRes_FontFromPDFfile = False
                Exit Function
            End If
        End If

        '...read friendly name, if avail, otherwise build one from file name and offset...
        originalName = PDFread_GetFontInfo_FontName(pdfFontFileName, pdfFontOffset, fnIn)
        If Len(originalName) = 0 Then
            ' Without a font name, the file name and offset are joined, for example "a.pdf" and
            ' 1234 give "a.pdf1234". Copying the same object from the same file again then matches
            ' the name already recorded.
            originalName = pdfFontFileName & pdfFontOffset
        End If

        Dim fontItem As pdfResourceIDMap
        ' A font already copied under another ID gets one more ID mapping to the same object.
        ' Nothing is written and NextID is unchanged.
        If PDFwrite_IsResourceOriginalNameTaken(originalName) Then
            'just one more "mapping" for this original object reference...
            fontItem = PDFwrite_GetResourceIDMapFromOriginalName(originalName, PDFwrite_FontResArray, PDFwrite_FontResCount)
            Call PDFwrite_AddFontResToArray(fontItem.resObjID, fontItem.resObjGen, fontItem.resObjOffset, pdfFontID, originalName)
            PDFwrite_AddRes_FontFromPDFfile = True
            If openFontFileNumber < 1 Then
                FileNum_Close(fnIn)
            End If

            Exit Function
        End If

        'We could be adding a font that is in a font-package, so must check for and add all "additional" objects needed...
        Dim defObjID As Integer
        Dim defObjGen As Integer
        Dim retOffset As Long
        Dim defObjType As String
        Call PDFfile_GetResourceInfoFromOffset(pdfFontFileName, pdfFontOffset, defObjID, defObjGen, fnIn)

        '...get additional resources...
        ReDim preResDefID(0)
        ReDim preResDefGen(0)
        Call PDFread_GetResourceRequirements(pdfFontFileName, pdfFontOffset, preResDefID, preResDefGen, preResCount, fnIn, True, 0)
        ReDim Preserve preResDefID(preResCount)
        ReDim Preserve preResDefGen(preResCount)
        ' The font object is appended after its requirements, so it is the final entry in the
        ' source-ID list.
        preResDefID(preResCount) = defObjID
        preResDefGen(preResCount) = defObjGen
        preResCount = preResCount + 1

        'pre-calculate all of the unique increment-able
        ReDim preRes(preResCount - 1)
        ' uPreResGen is only sized, so every copied object is written with generation 0.
        ReDim uPreResGen(preResCount - 1)
        For i = 0 To preResCount - 1
            ' New IDs are handed out in sequence from PDFwrite_NextID, and the font object itself
            ' comes last. With NextID = 10 and 3 required objects, those get 10, 11 and 12, the
            ' font gets 13, and NextID becomes 14.
            preRes(i) = currentOutputID + i
        Next i

        If openOutputFileNumber < 1 Then
            On Error GoTo AddRes_FontFromPDFFile_Err
            FileNum_OpenBINARY(pdfFileName, fnOut)
            On Error GoTo 0
        Else
            fnOut = openOutputFileNumber
        End If

        For i = 0 To preResCount - 1
            'get resource "type" string from source file...
            Dim pdfres As PDFResource
            pdfres = PDFread_FindResource(pdfFontFileName, preResDefID(i), preResDefGen(i), fnIn)
            retOffset = pdfres.resOffset
            pdfres = PDFread_FindResource(pdfFontFileName, preResDefID(i), preResDefGen(i), fnIn)
            defObjType = pdfres.resType

            'get the offset in the future output file so that we can store it
            'in the main res list we are to add here...
            offset = FileNum_GetFileSize(fnOut) + 1

            Call PDFwrite_AddResToArray(pdfFileName, preRes(i), uPreResGen(i), pdfFontFileName, offset, defObjType)

            'ADD ITEM to "FontArray" (if it is a font)...
            If defObjType = "/Font" Then
                Call PDFwrite_AddFontResToArray(preRes(i), uPreResGen(i), offset, pdfFontID, originalName)
            End If

            ' preResDefID and preRes are passed as parallel arrays: source ID at index i pairs
            ' with new ID at index i, and preResCount - 1 is their last index.
            Call PDFwrite_WriteResFromPDFfile(pdfFileName, pdfFontFileName, retOffset, preResDefID, preRes, uPreResGen, preResCount - 1, fnOut, fnIn)
        Next i
        PDFwrite_NextID = currentOutputID + preResCount

        If openOutputFileNumber < 1 Then
            FileNum_Close(fnOut)
        End If

        If openFontFileNumber < 1 Then
            FileNum_Close(fnIn)
        End If

        PDFwrite_AddRes_FontFromPDFfile = True

        Exit Function

AddRes_FontFromPDFFile_Err:

        If openOutputFileNumber < 1 Then
            FileNum_Close(fnOut)
        End If

        If openFontFileNumber < 1 Then
            FileNum_Close(fnIn)
        End If

        PDFwrite_AddRes_FontFromPDFfile = False

    End Function
    Public Function PDFwrite_AddRes_PageFromPDFfile(ByVal pdfFileName As String,
           ByVal pdfPageFileName As String,
           ByVal pdfPageOffset As Long,
           Optional ByVal openOutputFileNumber As Integer = -1,
           Optional ByVal openPageFileNumber As Integer = -1) As Boolean

        'Returns TRUE for success and FALSE for failure

        'pdffilename      : Name of the PDF file TO which resources are to be added.
        'pdfpageFilename  : Name of the PDF file FROM which resources are to be taken.
        'pdfpageOffset    : Offset to actual beginning of the object (not necessarily the obj num)

        MsgBox("DO NOT USE THIS FUNCTION.  ")

        If PDFwrite_PageStreamStartOffset > 0 Then
            PDFwrite_AddRes_PageFromPDFfile = False
            Exit Function
        End If

        'test if we are already writing objects to a form xobject stream...
        If PDFwrite_FormStreamStartOffset > 0 Then
            PDFwrite_AddRes_EndFormXObject(pdfFileName, openOutputFileNumber)
        End If

        Dim fnIn As Integer
        Dim fnOut As Integer

        Dim exID As Integer
        Dim exGen As Integer
        Dim objID As Integer
        Dim objGen As Integer
        Dim ok As Boolean
        Dim offset As Long
        Dim resIndex As Integer

        Dim i As Integer
        Dim uPreResGen() As Integer 'does not include RES obj itself...
        Dim uPreResID() As Integer
        Dim preResCount As Integer
        Dim preRes() As Integer
        Dim preResDefGen() As Integer
        Dim preResDefID() As Integer
        Dim preResFirst As Integer

        Dim retPageObjGen As Integer 'Returned by the objID of the RES obj itself.
        Dim retPageObjID As Integer 'Direct ref to the firstRes (returned)
        Dim retPageObjOffset As Long 'Offset to returned

        Dim currentOutputID As Integer
        Dim objDef As String
        Dim originalName As String 'Friendly name (if available) of the object...

        'Always build own ID and gen so that it is reliable before we start looking for funk problems
        'that will have to be "corrected" later...
        currentOutputID = PDFwrite_NextID
        resIndex = 0

        If openPageFileNumber < 1 Then
            On Error GoTo AddRes_PageFromPDFFile_Err
            FileNum_OpenBINARY_ReadOnly(pdfPageFileName, fnIn)
            On Error GoTo 0
        Else
            fnIn = openPageFileNumber
        End If

        Dim defObjType As String
        Call PDFfile_GetResourceInfoFromOffset(pdfPageFileName, pdfPageOffset, objID, objGen, fnIn)

        Dim ID As clsPDF.PDFResource
        '...get additional resources...
        Dim preResFiles() As String
        Dim preResFileCount As Integer
        Dim pageDefObj() As String
        Dim sizeDef As Integer
        ReDim uPreResGen(0)
        ReDim uPreResID(0)
        Call PDFread_GetResourceRequirements(pdfPageFileName, pdfPageOffset, uPreResID, uPreResGen, preResCount, fnIn, True, 0)

        Dim parentPageItem As String
        Dim originalParentID As Integer
        Dim originalParentGen As Integer
        Dim parentPageType As String

        '...we have to obtain the highest parent first...
        parentPageItem = PDFread_GetResourceItemValue(pdfPageFileName, pdfPageOffset, "/Parent", fnIn)
        originalParentID = CInt(Val(parentPageItem))
        originalParentGen = InStr(1, parentPageItem, "_")
        originalParentGen = CInt(Val(Mid(parentPageItem, originalParentGen + 1)))

        ReDim Preserve uPreResID(preResCount + 1)
        ReDim Preserve uPreResGen(preResCount + 1)
        uPreResID(preResCount) = objID
        uPreResGen(preResCount) = objGen
        preResCount = preResCount + 1
        uPreResID(preResCount) = originalParentID
        uPreResGen(preResCount) = 0
        preResCount = preResCount + 1

        'pre-calculate all of the unique increment-able
        ReDim preRes(preResCount - 1)
        ReDim preResDefGen(preResCount - 1)
        For i = 0 To preResCount - 1
            preRes(i) = currentOutputID + i
        Next i
        preRes(preResCount - 1) = 1
        preResDefGen(preResCount - 1) = 0

        If openOutputFileNumber < 1 Then
            On Error GoTo AddRes_PageFromPDFFile_Err
            FileNum_OpenBINARY(pdfFileName, fnOut)
            On Error GoTo 0
        Else
            fnOut = openOutputFileNumber
        End If

        For i = 0 To preResCount - 1
            'get resource "type" string from source file...
            Dim pdfres As PDFResource
            pdfres = PDFread_FindResource(pdfPageFileName, uPreResID(i), uPreResGen(i), fnIn)
            Dim tOffset As Long = pdfres.resOffset
            pdfres = PDFread_FindResource(pdfPageFileName, uPreResID(i), uPreResGen(i), fnIn)
            Dim tType As String = pdfres.resType

            'get the offset in the future output file so that we can store it
            'in the main res list we are to add here...
            offset = FileNum_GetFileSize(fnOut) + 1
            Call PDFwrite_AddResToArray(pdfFileName, preRes(i), preResDefGen(i), pdfPageFileName, offset, tType)
            Call PDFwrite_WriteResFromPDFfile(pdfFileName, pdfPageFileName, tOffset, uPreResID, preRes, preResDefGen, preResCount - 1, fnOut, fnIn)
        Next i
        PDFwrite_NextID = currentOutputID + preResCount

        If openOutputFileNumber < 1 Then
            FileNum_Close(fnOut)
        End If

        If openPageFileNumber < 1 Then
            FileNum_Close(fnIn)
        End If

        PDFwrite_AddRes_PageFromPDFfile = True

        Exit Function

AddRes_PageFromPDFFile_Err:

        If openOutputFileNumber < 1 Then
            FileNum_Close(fnOut)
        End If

        If openPageFileNumber < 1 Then
            FileNum_Close(fnIn)
        End If

        PDFwrite_AddRes_PageFromPDFfile = False

    End Function
    Private Function PDFwrite_ModifyResInArray(ByVal currentPDFfilename As String, ByVal resID As Integer, ByRef resGen As Integer, ByVal resFileName As String, ByVal resOffset As Long, ByVal resObjType As String, Optional ByVal openFileNumber As Integer = -1) As Boolean

        'Modify a resource in the list of resources that have been written to the file, and
        'that are to be written later in the "Resources" section of the file...
        'Will return "False" if resID/resGen is not found in the main array.
        '...the resFileName should be the name of the file as it is being WRITTEN, the
        'MODIFIED name...that is, the main output file name.
        Dim i As Integer
        Dim lMatchingObj As Integer
        lMatchingObj = -1

        ' Only the first entry matching both ID and generation is changed. The ID and generation
        ' themselves are never overwritten.
        For i = 0 To PDFwrite_RES_Count - 1
            'match on ID and gen only...
            If PDFwrite_RES_Array(i).resObjID = resID Then
                If PDFwrite_RES_Array(i).resObjGen = resGen Then
                    'don't check types - leave complete control of type up to the caller...
                    lMatchingObj = i
                    Exit For
                End If
            End If
        Next i
        If lMatchingObj = -1 Then
            'not found...
            PDFwrite_ModifyResInArray = False
        Else
            '...overwrite...
            PDFwrite_RES_Array(lMatchingObj).resOffset = resOffset
            PDFwrite_RES_Array(lMatchingObj).resFileName = resFileName
            ' Unlike the add path, the type is stored exactly as given, with no "/" prefix added.
            PDFwrite_RES_Array(lMatchingObj).resType = resObjType
            PDFwrite_ModifyResInArray = True
        End If

    End Function
    Private Function PDFwrite_AddResToArray(ByVal currentPDFfilename As String, ByVal resID As Integer, ByRef resGen As Integer, ByVal resFileName As String, ByVal resOffset As Long, ByVal resObjType As String) As Boolean

        'Add a resource to the list of resources that have been written to the file, and
        'that are to be written later in the "Resources" section of the file...

        'Always adds to the array and returns true.
        '...the resFileName should be the name of the file as it is being WRITTEN, the
        'MODIFIED name...that is, the main output file name.
        Dim resArr() As PDFResource
        Dim lUBound As Integer
        Dim i As Integer

        'check for prefix...
        If Len(resObjType) > 0 Then
            If Left(resObjType, 1) <> "/" Then
                resObjType = "/" & resObjType
            End If
        End If

        'dump data if this is a diff currentPDFname...
        If StrComp(currentPDFfilename, PDFwrite_RES_CurrentFN, CompareMethod.Text) <> 0 Then 'CONTAINERS are potentially different...
            If currentPDFfilename <> "" Then
                'dump old values without resetting nextID number...
                ReDim PDFwrite_RES_Array(100)
                PDFwrite_RES_Count = 0
                PDFwrite_RES_CurrentFN = currentPDFfilename
            End If
        End If

        'Test for ub > count and cause growth when necessary...
        Dim lUB As Integer
        lUB = -1
        On Error Resume Next
        lUB = UBound(PDFwrite_RES_Array)
        On Error GoTo 0
        ' Under On Error Resume Next, an array that was never allocated leaves lUB at -1. The
        ' array then grows by 1000 slots: from nothing to 1000 slots, or from 101 full slots to
        ' 1101.
        If PDFwrite_RES_Count > lUB Then
            lUB = lUB + 1000
            ReDim Preserve PDFwrite_RES_Array(lUB)
        End If
        PDFwrite_RES_Array(PDFwrite_RES_Count).resFileName = resFileName
        PDFwrite_RES_Array(PDFwrite_RES_Count).resObjID = resID
        PDFwrite_RES_Array(PDFwrite_RES_Count).resObjGen = resGen

        PDFwrite_RES_Array(PDFwrite_RES_Count).resOffset = resOffset
        PDFwrite_RES_Array(PDFwrite_RES_Count).resType = resObjType
        PDFwrite_RES_Count = PDFwrite_RES_Count + 1

        ' Duplicates are not checked, so the same ID and generation can appear more than once.
        PDFwrite_AddResToArray = True

    End Function
End Class
