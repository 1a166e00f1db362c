' Builds the text of PDF objects (Type1 fonts, graphics states, pages, form XObject headers and
' linearization dictionaries) and reads a PDF's cross-reference tables to find where its objects
' lie. Reading starts with PDFread_GetXrefOffset, which finds the last "startxref" near the end of
' the file and returns a one-based position shifted by the offset of the "%PDF-" header.
' PDFread_LoadFileResources and PDFread_GetXrefInfo then walk each xref section and follow /Prev
' links back to older sections. LoadFileResources fills the shared PDFread_RES_Array and
' PDFread_RES_Count through PDFread_AddResToArray, ties them to PDFread_RES_CurrentFN so a repeat
' call for the same file returns at once, and finally reorders them. PDFwrite_CreateFile creates
' or empties the output file, writes the header, and resets every PDFwrite_ counter and table.
Option Strict On
Option Explicit On

Imports System.Drawing.Text
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Math

Partial Friend Class clsPDF


    'Access through PDFread_LoadFileResources function:
    '===================================================================
    Private PDFread_RES_CurrentFileStartOffset As Integer
    ''' <summary>
    ''' The font name is appended straight after a slash, so callers pass it without its own leading
    ''' slash. Only /BaseFont and /Encoding are written, with no widths or descriptor.
    ''' </summary>
    Private Function PDF_BuildFontString_Type1(ByVal objID As Integer, ByVal objGen As Integer, ByVal pdfBaseFontName As String) As String
        PDF_BuildFontString_Type1 = CStr(objID) & " " & CStr(objGen) & " obj" & vbLf & _
                         "<</Type /Font" & vbLf & _
                         "/Subtype /Type1" & vbLf & _
                         "/BaseFont /" & pdfBaseFontName & vbLf & _
                         "/Encoding /WinAnsiEncoding  " & vbLf & _
                         ">>" & vbLf & _
                         "endobj" & vbLf
    End Function

    ''' <summary>
    ''' Opacities are percentages from 0 to 100 and are divided by 100 before formatting, so 50
    ''' becomes 0.5 in /CA or /ca. An empty blend mode leaves /BM out, and an opacity of 100 or more
    ''' leaves its key out.
    ''' </summary>
    Private Function PDF_BuildExtGStateString(objID As Integer, objGen As Integer, overprintStroking As Boolean, overprintNonStroking As Boolean, overprintWhiteIsClear As Boolean, overprintBlendMode As String, opacityStroking0to100 As Single, opacityNonStroking0to100 As Single) As String
        ' Accepts a blend mode with or without a leading slash, so "Multiply" and "/Multiply" both
        ' produce "/BM /Multiply".
        If Left(overprintBlendMode, 1) = "/" Then overprintBlendMode = Mid(overprintBlendMode, 2)
        Dim tempstring As String
        tempstring = ""

        'Relevant to PDF 1.2:
        If overprintStroking = True Then tempstring = tempstring & "/OP true" & vbLf Else tempstring = tempstring & "/OP false" & vbLf
        ' /OP and /op are always written, so the dictionary always has at least these two lines
        ' and /OPM.
        If overprintNonStroking = True Then tempstring = tempstring & "/op true" & vbLf Else tempstring = tempstring & "/op false" & vbLf
        ' A True overprintWhiteIsClear selects overprint mode 1, and False writes mode 0
        ' explicitly rather than omitting the key.
        If overprintWhiteIsClear = True Then tempstring = tempstring & "/OPM 1" & vbLf Else tempstring = tempstring & "/OPM 0" & vbLf

        'Relevant to PDF 1.4:
        If overprintBlendMode <> "" Then tempstring = tempstring & "/BM /" & overprintBlendMode & vbLf
        Dim numString As String
        ' /CA is written only for an opacity below 100, the case that raises the file to PDF 1.4.
        If opacityStroking0to100 < 100.0F Then
            ' For example 75 becomes 0.75 before PDF_FormatNumber turns it into text.
            numString = PDF_FormatNumber(opacityStroking0to100 / 100)
            tempstring = tempstring & "/CA " & numString & vbLf
        End If
        ' /ca follows the non-stroking opacity in the same way.
        If opacityNonStroking0to100 < 100.0F Then
            numString = PDF_FormatNumber(opacityNonStroking0to100 / 100)
            tempstring = tempstring & "/ca " & numString & vbLf
        End If

        ' Wraps the collected keys in a complete indirect object that ends with endobj and a line
        ' feed.
        PDF_BuildExtGStateString = CStr(objID) & " " & CStr(objGen) & " obj" & vbLf & _
                              "<</Type /ExtGState" & vbLf & _
                              tempstring & _
                              ">>" & vbLf & _
                              "endobj" & vbLf
    End Function
    ''' <summary>
    ''' Contents, Resources and Annots are inserted as given, so callers pass ready-made text such
    ''' as an indirect reference "12 0 R" or an inline array or dictionary.
    ''' </summary>
    Private Function PDF_BuildPageString(ByVal objID As Integer, ByVal objGen As Integer, ByVal pdfPageW As Integer, ByVal pdfPageH As Integer, ByVal pdfPageParentID As Integer, ByVal pdfPageParentGen As Integer, ByVal pageContentsString As String, ByVal pageResourcesString As String, ByVal pageAnnotsString As String) As String
        Dim tempMBstring As String
        tempMBstring = "" 'Optional (can inherit from parent page nodes)
        ' The MediaBox is written only when both sides are positive. For example 612 and 792 give
        ' "/MediaBox [0 0 612 792]", while a zero in either leaves the key out.
        If pdfPageW > 0 And pdfPageH > 0 Then
            tempMBstring = tempMBstring & _
                  "/MediaBox [0 0 " & CStr(pdfPageW) & " " & CStr(pdfPageH) & "]" & vbLf
        End If

        ' An empty annotations string leaves the /Annots key out entirely rather than writing an
        ' empty key.
        If pageAnnotsString <> "" Then pageAnnotsString = "/Annots " & pageAnnotsString & vbLf

        PDF_BuildPageString = CStr(objID) & " " & CStr(objGen) & " obj" & vbLf & _
                         "<</Type /Page" & vbLf & _
                         "/Parent " & CStr(pdfPageParentID) & " " & CStr(pdfPageParentGen) & " R" & vbLf & _
                         tempMBstring & _
                         "/Contents " & pageContentsString & vbLf & _
                         "/Resources " & pageResourcesString & vbLf & _
                         pageAnnotsString & _
                         ">>" & vbLf & _
                         "endobj" & vbLf
    End Function

    ''' <summary>
    ''' Unlike the other builders, this one stops right after "stream" and a line feed. The caller
    ''' must write the stream data and then the closing endstream and endobj itself.
    ''' </summary>
    Private Function PDF_BuildFormXObjectString(ByVal objID As Integer, ByVal objGen As Integer, ByVal pdfFormW As Integer, ByVal pdfFormH As Integer, ByVal formStreamLengthString As String, ByVal formResourcesString As String, Optional ByVal groupID As Integer = 0, Optional ByVal groupGen As Integer = 0) As String
        Dim tempBBstring As String
        tempBBstring = "" 'Optional (can inherit from parent page nodes)
        If pdfFormW > 0 And pdfFormH > 0 Then
            tempBBstring = "/BBox [0 0 " & CStr(pdfFormW) & " " & CStr(pdfFormH) & "]" & vbLf
        End If

        Dim tempGroupString As String
        tempGroupString = ""
        ' The default groupID of 0 writes no /Group. A positive ID adds a reference to that object
        ' using groupGen.
        If groupID > 0 Then
            tempGroupString = "/Group " & CStr(groupID) & " " & CStr(groupGen) & " R" & vbLf
        End If

        ' The /Length value is inserted as text, so either a plain number or an indirect reference
        ' fits. The matrix is the identity, with its ones written by PDF_FormatNumberPRECISE.
        PDF_BuildFormXObjectString = CStr(objID) & " " & CStr(objGen) & " obj" & vbLf & _
                         "<</Type /XObject" & vbLf & _
                         "/Subtype /Form" & vbLf & _
                         tempGroupString & _
                         "/FormType 1" & vbLf & _
                         tempBBstring & _
                         "/Matrix [" & PDF_FormatNumberPRECISE(1) & " 0 0 " & PDF_FormatNumberPRECISE(1) & " 0 0]" & vbLf & _
                         "/Resources " & formResourcesString & vbLf & _
                         "/Length " & formStreamLengthString & " >>" & vbLf & _
                         "stream" & vbLf
    End Function

    ''' <summary>
    ''' Every value is written exactly as the caller supplies it. The function computes no offsets,
    ''' so the caller must already know the file length, hint stream position and first-page end.
    ''' </summary>
    Private Function PDF_BuildLinearizationDictionaryString(ByVal objID As Integer, ByVal objGen As Integer, ByVal pdfFileLength As Integer, ByVal hintstreamOffset As Long, ByVal hintstreamLength As Integer, ByVal firstpageObjID As Integer, ByVal firstpageEndingOffset As Integer, ByVal pdfFileNumPages As Integer, ByVal pdfFileXrefFirstEntryOffset As Integer) As String
        PDF_BuildLinearizationDictionaryString = CStr(objID) & " " & CStr(objGen) & " obj" & vbLf & _
                       "<</Linearized 1.0" & vbLf & _
                       "/L " & CStr(pdfFileLength) & vbLf & _
                       "/H [" & CStr(hintstreamOffset) & " " & CStr(hintstreamLength) & "]" & vbLf & _
                       "/O " & CStr(firstpageObjID) & vbLf & _
                       "/E " & CStr(firstpageEndingOffset) & vbLf & _
                       "/N " & CStr(pdfFileNumPages) & vbLf & _
                       "/T " & CStr(pdfFileXrefFirstEntryOffset) & vbLf & _
                       ">>" & vbLf & _
                       "endobj" & vbLf
    End Function
    ''' <summary>
    ''' Reads up to 32000 bytes from the start of the file and searches them for "%PDF-". A header
    ''' found at the first byte gives 0, and one preceded by 10 other bytes gives 10.
    ''' </summary>
    Private Function PDFread_LoadFileResources_GetFileStartOffset(ByVal pdfFNum As Integer) As Integer
        'Starts reading at BOF to locate "%PDF", which may not be at byte 0 in some files, and reflects offset adjustment needed when calculating file size

        'Returns -1 if not found in seek range, otherwise returns file start offset

        Dim tempPDFstartOffset As Integer
        tempPDFstartOffset = -1
        Dim testString As String
        testString = ""
        Dim fpos As Integer
        fpos = 0
        ' The search is limited to these bytes, so a header that lies further in reports -1.
        modFileAPI.FileNum_Binary_GetString(pdfFNum, 1, 32000, testString)
        fpos = InStr(1, testString, "%PDF-", CompareMethod.Binary)
        ' InStr gives a one-based position, so subtracting 1 yields the count of bytes before the
        ' header.
        If fpos > 0 Then tempPDFstartOffset = fpos - 1

        PDFread_LoadFileResources_GetFileStartOffset = tempPDFstartOffset
    End Function
    ''' <summary>
    ''' Reads each xref entry marked "n" and looks up its object's /type. It stores object number,
    ''' generation, one-based offset and type for each. Entries marked "f" are skipped. An in-use
    ''' entry that points past the end of the file fails the whole load.
    ''' </summary>
    Private Function PDFread_LoadFileResources(ByVal pdfFileName As String, Optional ByVal openFileNumber As Integer = -1) As Boolean
        'Fills PDFread_RES_Array() with resource info for all resources referenced in trailer and xref tables (PDFread_RES_Count set with qty found)
        'Populates Resources in order of resource occurance in file
        '
        '"ErrorHandler:" is used when file error occurs.


        If StrComp(PDFread_RES_CurrentFN, pdfFileName, CompareMethod.Text) = 0 Then Return True

        ' The array starts with a single slot and a count of zero. PDFread_AddResToArray grows it
        ' in steps of 2000 as entries arrive.
        PDFread_RES_Array = New PDFResource(0) {}
        PDFread_RES_Count = 0
        ' The name is set before reading, so a later call with the same name, compared
        ' case-insensitively, returns True without reloading. A failed load clears it again.
        PDFread_RES_CurrentFN = pdfFileName

        Dim i As Integer
        i = 0



        Dim pdfFNum As Integer
        Dim pdfFLen As Long

        ' Failures while opening or sizing jump to ErrorHandler, which closes the file only if this function
        ' opened it.
        On Error GoTo ErrorHandler
        ' A file number below 1 means this function opens the file itself and must close it on
        ' every exit. Otherwise the caller's file stays open.
        If openFileNumber < 1 Then
            modFileAPI.FileNum_OpenBINARY_ReadOnly(pdfFileName, pdfFNum)
        Else
            pdfFNum = openFileNumber
        End If
        pdfFLen = modFileAPI.FileNum_GetFileSize(pdfFNum)
        On Error GoTo 0
        PDFread_RES_CurrentFLen = pdfFLen

        'Load pdfRES_fileStartOffset/pdfRES_currentFN variables for use with PDFread_buildResourceUID() and PDFwrite_GetSortedResourceOrder():
        PDFread_RES_CurrentFileStartOffset = PDFread_LoadFileResources_GetFileStartOffset(pdfFNum)

        Dim pdfXrefOffset As Long
        ' The returned position is already one-based and adjusted for the header offset. Any value
        ' below 1, including the -1 returned when no startxref is found, ends the load as a
        ' failure.
        pdfXrefOffset = PDFread_GetXrefOffset(pdfFileName, pdfFNum)
        If pdfXrefOffset < 1 Then
            If openFileNumber < 1 Then modFileAPI.FileNum_Close(pdfFNum)
            PDFread_RES_CurrentFN = ""
            Return False
        End If

        Dim xrefCount As Integer
        Dim xrefnum As Integer
        Dim xrefLetter As String
        Dim xrefID As Integer
        Dim xrefGen As Integer
        Dim xrefOffset As Long

        Dim pstr As String
        Dim ppos As Long
        Dim pprev As Long
        Dim tempT As Integer

        Dim currentPos As Long
        currentPos = pdfXrefOffset

' Each /Prev found in a trailer jumps back here with currentPos set to the older section.
NextXrefSection:

        Do
            System.Windows.Forms.Application.DoEvents()
            ' Reads the section header pair "first count". For example "0 6" gives xrefID 0 and
            ' xrefCount 6, which numbers the entries as objects 0 to 5.
            ppos = PDFfile_FindNextStopPos(pdfFileName, currentPos, pdfFNum)
            xrefID = CInt(Val((PDFfile_ReadItem(pdfFileName, ppos, pdfFNum))))
            ppos = PDFfile_FindNextStopPos(pdfFileName, ppos, pdfFNum)
            xrefCount = CInt(Val((PDFfile_ReadItem(pdfFileName, ppos, pdfFNum))))
            xrefnum = xrefID
            ' Each entry is read as three items: offset, generation and letter. Meeting "trailer"
            ' in the first two positions ends the section early when it holds fewer entries than
            ' its count.
            For tempT = 0 To xrefCount - 1
                ppos = PDFfile_FindNextStopPos(pdfFileName, ppos, pdfFNum)
                pstr = PDFfile_ReadItem(pdfFileName, ppos, pdfFNum)
                If StrComp(pstr, "trailer", CompareMethod.Binary) = 0 Then Exit For
                ' Xref offsets are zero-based, so 1 is added and the header offset shifted in. An
                ' entry of 17 gives 18 with the header at byte 0, and 28 with 10 bytes before it.
                ' If no header was found, the -1 start offset cancels the added 1.
                xrefOffset = CInt(Val(pstr)) + 1 + PDFread_RES_CurrentFileStartOffset

                ppos = PDFfile_FindNextStopPos(pdfFileName, ppos, pdfFNum)
                pstr = PDFfile_ReadItem(pdfFileName, ppos, pdfFNum)
                If StrComp(pstr, "trailer", CompareMethod.Binary) = 0 Then Exit For
                xrefGen = CInt(Val(pstr))

                ppos = PDFfile_FindNextStopPos(pdfFileName, ppos, pdfFNum)
                xrefLetter = PDFfile_ReadItem(pdfFileName, ppos, pdfFNum)

                ' The letter is compared case-insensitively here, so "N" is also treated as in
                ' use.
                If StrComp(xrefLetter, "n", CompareMethod.Text) = 0 Then

                    'Add Resource to pdfResourceIDarray:
                    If xrefOffset <= pdfFLen Then
                        Dim pResourceType As String
                        ' Looks up the /type value inside the object found at the entry's offset,
                        ' to store with the resource.
                        pResourceType = PDFread_GetResourceItemValue(pdfFileName, xrefOffset, "/type", pdfFNum)
                        ' xrefnum is the object number, counted upward from the section's first
                        ' ID.
                        PDFread_AddResToArray(pdfFileName, PDFread_RES_Array, PDFread_RES_Count, xrefnum, xrefGen, pdfFileName, xrefOffset, pResourceType)
                    Else
                        ' Leads to the same cleanup as an open failure: the file is closed if
                        ' opened here, the cached name is cleared, and False is returned.
                        GoTo ErrorHandler
                    End If

                ElseIf StrComp(xrefLetter, "f", CompareMethod.Text) = 0 Then
                ElseIf StrComp(xrefLetter, "trailer", CompareMethod.Binary) = 0 Then
                    Exit For
                End If

                i = i + 1
                ' Every 2000 entries the message queue is pumped, so long tables do not freeze the
                ' window.
                If i > 2000 Then
                    i = 0
                    System.Windows.Forms.Application.DoEvents()
                End If

                ' Increments for every entry, free ones included, because an entry's object number
                ' comes only from its position in the section.
                xrefnum = xrefnum + 1
            Next
            ' Scans the items after the section for /Prev. It stops at the end of the file or at
            ' the end of the trailer dictionary, whether that arrives as a single ">>" item or as
            ' two ">" items.
            Do
                ppos = PDFfile_FindNextStopPos(pdfFileName, ppos, pdfFNum)

                If ppos < 1 Then Exit Do

                pstr = PDFfile_ReadItem(pdfFileName, ppos, pdfFNum)
                If StrComp(pstr, "/prev", CompareMethod.Text) = 0 Then
                    ppos = PDFfile_FindNextStopPos(pdfFileName, ppos, pdfFNum)
                    pstr = PDFfile_ReadItem(pdfFileName, ppos, pdfFNum)
                    ' The /Prev value is a zero-based byte offset, so 1 is added to match the
                    ' one-based positions used by the reader.
                    pprev = CInt(Val(pstr))
                    currentPos = pprev + 1
                    ' Sections are processed from newest to oldest, so entries from older sections
                    ' are appended after those of newer ones.
                    GoTo NextXrefSection
                ElseIf pstr = ">>" Then
                    Exit Do
                ElseIf StrComp(pstr, ">", CompareMethod.Binary) = 0 Then
                    Dim ppos2 As Long
                    ppos2 = PDFfile_FindNextStopPos(pdfFileName, ppos, pdfFNum)
                    pstr = PDFfile_ReadItem(pdfFileName, ppos2, pdfFNum)
                    ' ppos2 serves only as a look-ahead. If the next item is not ">", scanning
                    ' continues from the ">" just read.
                    If pstr = ">" Then Exit Do
                End If
            Loop
            Exit Do
        Loop

        If openFileNumber < 1 Then modFileAPI.FileNum_Close(pdfFNum)

        Dim numRES As Integer
        Dim pOrd() As Integer
        numRES = PDFread_RES_Count
        ' pOrd is filled by PDFwrite_GetSortedResourceOrder with source indices in the new order.
        ReDim pOrd(numRES)
        PDFwrite_GetSortedResourceOrder(PDFread_RES_Array, pOrd)
        Dim targRES() As PDFResource
        ' Reorders through a temporary array, because writing in place would overwrite entries
        ' still to be read. With pOrd = {2, 0, 1}, the new order is the old entries 2, 0, 1.
        ReDim targRES(UBound(PDFread_RES_Array))
        For tempT = 0 To UBound(PDFread_RES_Array)
            targRES(tempT) = PDFread_RES_Array(pOrd(tempT))
        Next
        For tempT = 0 To UBound(PDFread_RES_Array) 'Copy values for reordered resources array to the target array
            PDFread_RES_Array(tempT) = targRES(tempT)
        Next
        Return True

' Reached from failures while opening or sizing the file, and from an in-use entry that points
' past the file's end. Clearing the cached name makes the next call reload the file.
ErrorHandler:
        If openFileNumber < 1 Then modFileAPI.FileNum_Close(pdfFNum)
        PDFread_RES_CurrentFN = ""
        Return False
    End Function
    ''' <summary>
    ''' Walks the same xref chain but reads no objects. Every "n" and "f" entry goes into three
    ''' parallel arrays, while objCount and highestObjID report how many entries were read and the
    ''' largest object number. Offsets here are one-based and not shifted by the header offset.
    ''' firstXrefOffset ends as the position of the last section visited, which is the oldest one in
    ''' the /Prev chain.
    ''' </summary>
    Private Function PDFread_GetXrefInfo(ByVal pdfFileName As String, ByVal xrefOffset As Integer, ByRef objIDarray() As Integer, ByRef objGenArray() As Integer, ByRef objOffsetArray() As Integer, ByRef objCount As Integer, ByRef highestObjID As Integer, ByRef firstXrefOffset As Integer, Optional ByVal openFileNumber As Integer = -1) As Boolean
        'Returns objIDarray(),objGenArray(),objOffsetArray() with xref entries upon successful completion.
        'Returns objCount and highestObjID (= 0 if none found).
        'Set ObjCount = -1 if error.

        Const maxROWS As Integer = 5000
        Dim arrayCurrentMaxRows As Integer
        arrayCurrentMaxRows = maxROWS
        ' Each array starts with 5001 slots, indices 0 to 5000, and grows by 5000 as needed.
        ReDim objIDarray(arrayCurrentMaxRows)
        ReDim objGenArray(arrayCurrentMaxRows)
        ReDim objOffsetArray(arrayCurrentMaxRows)
        objCount = 0
        highestObjID = 0
        ' Set again at the start of every section, so only the final section's position remains
        ' when the walk ends.
        firstXrefOffset = xrefOffset

        Dim i As Integer
        i = 0

        Dim pdfFNum As Integer
        Dim pdfFLen As Long

        On Error GoTo ErrorHandler
        If openFileNumber < 1 Then
            modFileAPI.FileNum_OpenBINARY_ReadOnly(pdfFileName, pdfFNum)
        Else
            pdfFNum = openFileNumber
        End If
        pdfFLen = modFileAPI.FileNum_GetFileSize(pdfFNum)
        On Error GoTo 0

        Dim xrefCount As Integer
        Dim xrefnum As Integer
        Dim xrefLetter As String
        Dim xrefID As Integer
        Dim xrefGen As Integer
        Dim entryOffset As Integer

        Dim pstr As String
        Dim ppos As Long
        Dim pprev As Integer
        Dim tempT As Integer

        Dim currentPos As Integer
        currentPos = xrefOffset

NextXrefSection:

        Do
            firstXrefOffset = currentPos
            System.Windows.Forms.Application.DoEvents()
            ppos = PDFfile_FindNextStopPos(pdfFileName, currentPos, pdfFNum)
            xrefID = CInt(Val((PDFfile_ReadItem(pdfFileName, ppos, pdfFNum))))
            ppos = PDFfile_FindNextStopPos(pdfFileName, ppos, pdfFNum)
            xrefCount = CInt(Val((PDFfile_ReadItem(pdfFileName, ppos, pdfFNum))))
            xrefnum = xrefID
            For tempT = 0 To xrefCount - 1
                ppos = PDFfile_FindNextStopPos(pdfFileName, ppos, pdfFNum)
                pstr = PDFfile_ReadItem(pdfFileName, ppos, pdfFNum)
                If StrComp(pstr, "trailer", CompareMethod.Binary) = 0 Then Exit For
                ' Only 1 is added to reach a one-based offset. No header adjustment is applied
                ' here.
                entryOffset = CInt(Val(pstr)) + 1

                ppos = PDFfile_FindNextStopPos(pdfFileName, ppos, pdfFNum)
                pstr = PDFfile_ReadItem(pdfFileName, ppos, pdfFNum)
                If StrComp(pstr, "trailer", CompareMethod.Binary) = 0 Then Exit For
                xrefGen = CInt(Val(pstr))

                ppos = PDFfile_FindNextStopPos(pdfFileName, ppos, pdfFNum)
                xrefLetter = PDFfile_ReadItem(pdfFileName, ppos, pdfFNum)

                ' Unlike PDFread_LoadFileResources, the letter is compared case-sensitively, so
                ' only lowercase "n" and "f" are recorded.
                If xrefLetter = "n" Or xrefLetter = "f" Then

                    'Add xref entry to xref arrays:
                    If objCount > arrayCurrentMaxRows Then
                        ' Growth happens only once objCount passes the upper bound. Entries 0 to
                        ' 5000 fit, and the 5002nd entry, at objCount 5001, raises the bound to
                        ' 10000.
                        arrayCurrentMaxRows = arrayCurrentMaxRows + 5000
                        ReDim Preserve objIDarray(arrayCurrentMaxRows)
                        ReDim Preserve objGenArray(arrayCurrentMaxRows)
                        ReDim Preserve objOffsetArray(arrayCurrentMaxRows)
                    End If

                    objIDarray(objCount) = xrefnum
                    objGenArray(objCount) = xrefGen
                    ' A free entry for object 0 keeps its offset value. Every other free entry is
                    ' marked -1 so callers can tell reusable numbers apart.
                    If xrefLetter = "f" And xrefnum <> 0 Then
                        objOffsetArray(objCount) = -1 'Special value used denote freed object that may be reused
                    Else
                        objOffsetArray(objCount) = entryOffset
                    End If

                    objCount = objCount + 1
                    ' Counts free entries too, so the highest number covers every slot listed in
                    ' any section.
                    If xrefnum > highestObjID Then highestObjID = xrefnum

                ElseIf StrComp(xrefLetter, "trailer", CompareMethod.Binary) = 0 Then
                    Exit For
                End If

                i = i + 1
                If i > 2000 Then
                    i = 0
                    System.Windows.Forms.Application.DoEvents()
                End If

                xrefnum = xrefnum + 1
            Next

            ' Here the trailer scan stops at the first ">" item, with no look-ahead for a second
            ' one.
            Do
                ppos = PDFfile_FindNextStopPos(pdfFileName, ppos, pdfFNum)

                'If EOF is found, stop searching:
                If ppos < 1 Then Exit Do

                pstr = PDFfile_ReadItem(pdfFileName, ppos, pdfFNum)
                If StrComp(pstr, "/prev", CompareMethod.Text) = 0 Then
                    ppos = PDFfile_FindNextStopPos(pdfFileName, ppos, pdfFNum)
                    pstr = PDFfile_ReadItem(pdfFileName, ppos, pdfFNum)
                    pprev = CInt(Val(pstr))
                    ' The /Prev value is converted to a one-based position before jumping back to
                    ' read the older section.
                    currentPos = pprev + 1
                    GoTo NextXrefSection

                ElseIf StrComp(pstr, ">", CompareMethod.Binary) = 0 Then
                    Exit Do
                End If
            Loop

            Exit Do
        Loop

        If openFileNumber < 1 Then modFileAPI.FileNum_Close(pdfFNum)

        'Truncate xref arrays (if required):
        If objCount > 0 Then
            ' Trims the arrays to exactly objCount entries. With no entries at all, they keep
            ' their 5001 slots while objCount reports 0.
            ReDim Preserve objIDarray(objCount - 1)
            ReDim Preserve objGenArray(objCount - 1)
            ReDim Preserve objOffsetArray(objCount - 1)
        End If
        Return True

ErrorHandler:    'Error handler:
        If openFileNumber < 1 Then modFileAPI.FileNum_Close(pdfFNum)
        ' On failure the arrays shrink to one slot and objCount is set to -1, which tells callers
        ' the read failed.
        ReDim objIDarray(0)
        ReDim objGenArray(0)
        ReDim objOffsetArray(0)
        objCount = -1
        Return False
    End Function
    ''' <summary>
    ''' Indexes the array with the field PDFread_RES_Count rather than the parameter. This relies on
    ''' the caller passing that same field ByRef as pdfResourceCount, as PDFread_LoadFileResources
    ''' does, so the increment below advances it.
    ''' </summary>
    Private Function PDFread_AddResToArray(ByVal currentPDFfilename As String, ByRef pdfResourceArray() As PDFResource, ByRef pdfResourceCount As Integer, ByVal resID As Integer, ByRef resGen As Integer, ByVal resFileName As String, ByVal resOffset As Long, ByVal resObjType As String) As Boolean
        'Adds a referenced object to the arrays of resources used by this PDF file.
        'If overflow condition detected (i.e. More resources than current array size), array size is increased by 2000 items
        'pdfResourceCount = number of resources in array after successful addition

        On Error Resume Next
        ' A call for a different file than the cached one starts the array over with a single
        ' empty slot.
        If StrComp(currentPDFfilename, PDFread_RES_CurrentFN, CompareMethod.Text) <> 0 Then ReDim pdfResourceArray(0)

        'Get current actual max array size (if arr uninitialized, value stays -1):
        Dim arrayCurrentMaxItems As Integer
        arrayCurrentMaxItems = -1
        ' UBound raises an error on an array that was never created, so the -1 set above is kept
        ' and marks the array as uninitialized.
        arrayCurrentMaxItems = UBound(pdfResourceArray)

        On Error GoTo 0
        If arrayCurrentMaxItems = -1 Then
            'Resource arrays are uninitialized (i.e. no resources added yet):
            pdfResourceCount = 0
            ' Taking the uninitialized path also records this file as the current one for later
            ' calls.
            PDFread_RES_CurrentFN = currentPDFfilename
        End If

        'Expand array size if required:
        If PDFread_RES_Count > arrayCurrentMaxItems Then
            ' Grows once the count passes the upper bound. For example, a count of 1 with upper
            ' bound 0 raises the bound to 2000.
            arrayCurrentMaxItems = arrayCurrentMaxItems + 2000
            ReDim Preserve pdfResourceArray(arrayCurrentMaxItems)
        End If

        'Add object to array:
        If PDFread_RES_Count <= arrayCurrentMaxItems Then
            ' Writes all five fields into slot PDFread_RES_Count, the next free slot.
            pdfResourceArray(PDFread_RES_Count).resFileName = resFileName
            pdfResourceArray(PDFread_RES_Count).resObjID = resID
            pdfResourceArray(PDFread_RES_Count).resObjGen = resGen
            pdfResourceArray(PDFread_RES_Count).resOffset = resOffset
            pdfResourceArray(PDFread_RES_Count).resType = resObjType
            pdfResourceCount = pdfResourceCount + 1
        End If

        ' Always returns True, since no step here reports failure.
        Return True
    End Function
    ''' <summary>
    ''' The returned position is one-based and includes the header offset, matching what the xref
    ''' walkers expect for currentPos.
    ''' </summary>
    Private Function PDFread_GetXrefOffset(ByVal pdfFileName As String, Optional ByVal openFileNumber As Integer = -1) As Integer
        'Calculate the one-based offset for the first item in the first xref table in the file:

        'If error occurs while loading/searching the file, or if "startXref" not found, then returns negative number.

        Dim pdfFNum As Integer
        Dim pdfFLen As Long
        On Error GoTo ErrorHandler
        If openFileNumber < 1 Then
            modFileAPI.FileNum_OpenBINARY_ReadOnly(pdfFileName, pdfFNum)
        Else
            pdfFNum = openFileNumber
        End If
        pdfFLen = modFileAPI.FileNum_GetFileSize(pdfFNum)
        On Error GoTo 0

        Dim lseekOffset As Long
        Dim tempLRF As Long
        Dim tempPos As Long
        Dim tempStr As String
        Dim tempTS As Integer

        If pdfFLen > 2048 Then
            tempTS = 2048
            ' Reads only the last 2048 bytes. For a 10000-byte file this starts at one-based
            ' position 7953 and covers bytes 7953 to 10000.
            lseekOffset = pdfFLen - tempTS + 1
        Else
            tempTS = CInt(pdfFLen)
            lseekOffset = 1
        End If
        ' The buffer is sized first to the number of bytes wanted, and the string read fills it.
        tempStr = Space(tempTS)
        modFileAPI.FileNum_Binary_GetString(pdfFNum, lseekOffset, -1, tempStr)
        ' InStrRev finds the last "startxref" in the buffer, case-insensitively, so in a file with
        ' appended updates the final pointer is used.
        tempLRF = InStrRev(tempStr, "startxref", -1, CompareMethod.Text)
        If tempLRF = 0 Then
            PDFread_GetXrefOffset = -1
            If openFileNumber < 1 Then modFileAPI.FileNum_Close(pdfFNum)
            Exit Function
        End If
        ' Converts the buffer position to a file position. A match at buffer position 2000 with a
        ' start of 7953 gives 9952.
        tempLRF = tempLRF + lseekOffset - 1

        tempPos = PDFfile_FindNextStopPos(pdfFileName, tempLRF, pdfFNum)
        tempStr = PDFfile_ReadItem(pdfFileName, tempLRF, pdfFNum)

        'Make sure startxref setting is valid (ie <EOL>startxref<EOL>999): Do this by validating that pdfPos returned by ffnsp function indicates a different line
        If tempPos = 0 Then
            ' A zero position from the stop-position search means nothing follows the keyword, so
            ' the file is treated as having no usable startxref.
            PDFread_GetXrefOffset = -1
            If openFileNumber < 1 Then modFileAPI.FileNum_Close(pdfFNum)
            Exit Function
        End If

        Dim tempStartXrefItem As String
        Dim tempStartXrefRecord As Long
        Dim tempStartXref As Long
        tempStartXrefItem = PDFfile_ReadItem(pdfFileName, tempPos, pdfFNum)
        ' The startxref value is zero-based, so 1 is added. For example 9500 becomes 9501 before
        ' the header offset is added.
        tempStartXrefRecord = CInt(Val(tempStartXrefItem)) + 1

        ' The header offset is added so that files with bytes before "%PDF-" still land on the
        ' right byte.
        tempStartXref = PDFread_LoadFileResources_GetFileStartOffset(pdfFNum)

        tempStartXrefRecord = tempStartXrefRecord + tempStartXref

        PDFread_GetXrefOffset = CInt(tempStartXrefRecord)
        If openFileNumber < 1 Then modFileAPI.FileNum_Close(pdfFNum)
        Exit Function

ErrorHandler:
        'Error Handler:
        If openFileNumber < 1 Then modFileAPI.FileNum_Close(pdfFNum)
        ' Failures while opening or sizing the file come here, returning -1 after closing the file
        ' if this function opened it.
        PDFread_GetXrefOffset = -1
        Exit Function

    End Function
    ''' <summary>
    ''' The comment text is written unchanged between a line feed and a "%" before it and a line
    ''' feed after it.
    ''' </summary>
    Public Function PDFwrite_AddComment(ByVal pdfFileName As String, ByVal strComment As String, Optional ByVal openFileNumber As Integer = -1) As Boolean
        'Adds <LF> + "%" + strComment + <LF> to file
        Return PDFwrite_WriteString(pdfFileName, vbLf & "%" & strComment & vbLf, openFileNumber)
    End Function

    Public Function PDFwrite_CreateFile(ByVal pdfFileName As String, Optional ByVal pdfVersion As String = "1.2") As Boolean
        'Use this fxn to create a new file or to clear an existing file.

        Dim writeString As String
        writeString = PDF_BuildFileHeaderString(pdfVersion, True)

        ' The second header line is a comment holding the current date and time.
        writeString = writeString & "%-[" & DateString & " " & TimeString & "]-%" & vbLf

        pdfVersion = Trim(pdfVersion)
        If Len(pdfVersion) <> 3 Then pdfVersion = "1.4"


        Dim pdfFNum As Integer
        pdfFNum = 0
        On Error GoTo ErrorHandler
        ' Opening for output and closing at once creates the file or empties an existing one. The
        ' header is then written by file name.
        modFileAPI.FileNum_OpenOUTPUT(pdfFileName, pdfFNum)
        On Error GoTo 0
        modFileAPI.FileNum_Close(pdfFNum)

        Dim tempReturn As Boolean
        tempReturn = PDFwrite_WriteString(pdfFileName, writeString, -1)

        ' Object 1 is set aside as PDFwrite_PagesID, so new objects start at number 2.
        PDFwrite_RES_CurrentFN = pdfFileName
        PDFwrite_PageStreamStartOffset = 0
        PDFwrite_FormStreamStartOffset = 0
        PDFwrite_PagesID = 1
        PDFwrite_PagesGen = 0
        PDFwrite_NextID = 2
        PDFwrite_PagesModified = False

        ' Every table is reset to one slot with a count of zero, so nothing left from an earlier
        ' output file carries into the new one.
        ReDim PDFwrite_NamesDict_IDs(0)
        ReDim PDFwrite_NamesDict_Gens(0)
        ReDim PDFwrite_NamesDict_Names(0)
        PDFwrite_NamesDict_Count = 0

        PDFwrite_Type3cpObjID = 0
        ReDim PDFwrite_Type3cpIDs(0)
        PDFwrite_Type3cpCount = 0
        PDFwrite_Type3encObjID = 0

        ReDim PDFwrite_RES_Array(0)
        PDFwrite_RES_Count = 0

        ReDim PDFwrite_FontResArray(0)
        PDFwrite_FontResCount = 0
        ReDim PDFwrite_ImageResArray(0)
        PDFwrite_ImageResCount = 0
        ReDim PDFwrite_PageResArray(0)
        PDFwrite_PageResCount = 0
        ReDim PDFwrite_PatternResArray(0)
        PDFwrite_PatternResCount = 0
        ReDim PDFwrite_CSpaceResArray(0)
        PDFwrite_CSpaceResCount = 0
        ReDim PDFwrite_GStateResArray(0)
        PDFwrite_GStateResCount = 0
        ReDim PDFwrite_FuncResArray(0)
        PDFwrite_FuncResCount = 0

        ReDim PDFwrite_PageProcs(0)
        PDFwrite_PageProcCount = 0
        ReDim PDFwrite_PageFonts(0)
        PDFwrite_PageFontCount = 0
        ReDim PDFwrite_PageXobjs(0)
        PDFwrite_PageXobjCount = 0
        ReDim PDFwrite_PagePatterns(0)
        PDFwrite_PagePatternCount = 0
        ReDim PDFwrite_PageAnnots(0)
        PDFwrite_PageAnnotCount = 0

        Return tempReturn

        'Error Handler:
ErrorHandler:
        ' Only opening the file can lead here. The write state is left as it was, and False is
        ' returned.
        modFileAPI.FileNum_Close(pdfFNum)
        Return False

    End Function


    'Variables:
    '===================================================================

    Private PDFwrite_Type3cpCount As Integer

    ''' <summary>
    ''' Paired with PDFwrite_FuncResCount. PDFwrite_CreateFile resets both to one slot and zero.
    ''' </summary>
    Private PDFwrite_FuncResArray() As pdfResourceIDMap

    Private PDFwrite_FuncResCount As Integer
    ''' <summary>
    ''' The three name-dictionary arrays are parallel and indexed together up to
    ''' PDFwrite_NamesDict_Count. PDFwrite_CreateFile resets all three at once.
    ''' </summary>
    Private PDFwrite_NamesDict_IDs() As Integer
    Private PDFwrite_NamesDict_Gens() As Integer
    Private PDFwrite_NamesDict_Names() As String
    Private PDFwrite_NamesDict_Count As Integer

End Class
