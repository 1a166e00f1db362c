' Writes a PDF file step by step: PDFwrite_BeginPage writes a page object and opens its content
' stream, drawing output is appended to that stream, and PDFwrite_EndPage closes it and writes its
' length, resources and annotations objects. Every object's number and 1-based file offset are
' recorded through PDFwrite_AddResToArray, and PDFwrite_CloseFile turns that record into the
' cross-reference table after it writes the page tree and catalog. PDFwrite_NextID hands out
' object numbers, and PDFwrite_PageStreamStartOffset and PDFwrite_FormStreamStartOffset are
' nonzero only while a page or form stream is open. PDFwrite_PageResArray holds each page with its
' order number, which MovePage and DeletePages change before CloseFile sorts the page tree.
' Smaller helpers sort resources by ID, look up identifiers and names, and measure string widths.
Partial Friend Class clsPDF

    ' To be called just after end page stream
    Public Function PDFwrite_EndPage(ByVal pdfFileName As String, Optional ByVal openFileNumber As Integer = -1) As Boolean
        ' Closes the content stream that PDFwrite_BeginPage opened and writes the three objects
        ' the page object already refers to. BeginPage left PDFwrite_NextID at page number N+2, so
        ' the length, resources and annotations objects become N+2, N+3 and N+4 only if no other
        ' object number is handed out between the two calls. Each next offset grows by the length
        ' of the string just written, so every character counts as one byte.
        Dim locPos As Long, writeOK As Boolean
        Dim LenStream As Long
        Dim resString As String
        Dim resID As Integer, resGen As Integer
        Dim nextStartPos As Long
        ' Get current file pointer
        locPos = PDF_FileLen(pdfFileName, openFileNumber)
        ' Calculate stream len
        LenStream = locPos + 1 - PDFwrite_PageStreamStartOffset
        ' Write end of stream
        resString = PDF_BuildStreamTrailerString
        ' LenStream is taken before this trailer is written, so the trailer is not counted. If the
        ' stream started at offset 101 and the file holds 150 bytes, the length is 150 + 1 - 101 =
        ' 50.
        writeOK = PDFwrite_WriteString(pdfFileName, resString, openFileNumber)
        ' The length object starts at the first position after the trailer, in the same 1-based
        ' count as PDF_FileLen + 1.
        nextStartPos = locPos + 1 + Len(resString)
        ' Write stream length object
        resID = PDFwrite_NextID : resGen = 0
        resString = PDF_BuildValueResourceString(resID, resGen, LenStream)
        ' The offset is recorded before the write, so the entry points at the object's first byte
        ' in the cross-reference table that PDFwrite_CloseFile builds.
        PDFwrite_AddResToArray(pdfFileName, resID, resGen, pdfFileName, nextStartPos, "")
        writeOK = PDFwrite_WriteString(pdfFileName, resString, openFileNumber)
        PDFwrite_NextID = PDFwrite_NextID + 1
        ' Write page resources object
        resID = PDFwrite_NextID : resGen = 0
        nextStartPos = nextStartPos + Len(resString)
        ' Built from the per-page lists that PDFwrite_BeginPage emptied, so it names only
        ' resources added since that page began.
        resString = PDF_BuildPageResourcesString(resID, resGen, PDFwrite_PageProcs, PDFwrite_PageProcCount, PDFwrite_PageFonts, PDFwrite_PageFontCount, PDFwrite_PageXobjs, PDFwrite_PageXobjCount, PDFwrite_PagePatterns, PDFwrite_PagePatternCount, PDFwrite_PageCSpaces, PDFwrite_PageCSpaceCount, PDFwrite_PageGStates, PDFwrite_PageGStateCount)
        PDFwrite_AddResToArray(pdfFileName, resID, resGen, pdfFileName, nextStartPos, "")
        writeOK = PDFwrite_WriteString(pdfFileName, resString, openFileNumber)
        PDFwrite_NextID = PDFwrite_NextID + 1
        ' Write page annots resource object
        resID = PDFwrite_NextID : resGen = 0
        nextStartPos = nextStartPos + Len(resString)
        resString = PDF_BuildPageAnnotsString(resID, resGen, PDFwrite_PageAnnots, PDFwrite_PageAnnotCount)
        PDFwrite_AddResToArray(pdfFileName, resID, resGen, pdfFileName, nextStartPos, "")
        writeOK = PDFwrite_WriteString(pdfFileName, resString, openFileNumber)
        PDFwrite_NextID = PDFwrite_NextID + 1
        ' Zero marks that no page stream is open; BeginPage and CloseFile test this to decide
        ' whether to close a page first.
        PDFwrite_PageStreamStartOffset = 0
        Return writeOK
    End Function

    ' Opens a page of pageWidth x pageHeight points: writes the page object and the start of its
    ' content stream, so that the PDFwrite_AddPageObject_* calls draw into it and PDFwrite_EndPage
    ' closes it. With page object N the contents are N+1, and the page names N+3 and N+4 as its
    ' resources and annotations, the numbers PDFwrite_EndPage takes after the stream length N+2.
    Public Function PDFwrite_BeginPage(ByVal pdfFileName As String, ByVal pageWidth As Integer, ByVal pageHeight As Integer, Optional ByVal openFileNumber As Integer = -1) As Boolean
        ' PDFwrite_PagesID must already hold the page tree's number, because each page names it as
        ' its parent while CloseFile writes the tree object itself.
        Dim writeOK As Boolean
        Dim resString As String
        Dim resID As Integer
        Dim nextStartPos As Long

        ' Any open page or form stream is closed first, so pages can be started one after another
        ' without an explicit EndPage.
        If PDFwrite_PageStreamStartOffset > 0 Then PDFwrite_EndPage(pdfFileName, openFileNumber)
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, openFileNumber)

        ' The new page starts with empty resource lists
        ReDim PDFwrite_PageProcs(0) : PDFwrite_PageProcCount = 0
        ReDim PDFwrite_PageFonts(0) : PDFwrite_PageFontCount = 0
        ReDim PDFwrite_PageXobjs(0) : PDFwrite_PageXobjCount = 0
        ReDim PDFwrite_PagePatterns(0) : PDFwrite_PagePatternCount = 0
        ReDim PDFwrite_PageCSpaces(0) : PDFwrite_PageCSpaceCount = 0
        ReDim PDFwrite_PageGStates(0) : PDFwrite_PageGStateCount = 0
        ReDim PDFwrite_PageAnnots(0) : PDFwrite_PageAnnotCount = 0

        ' Write page object, and record it as the next page
        resID = PDFwrite_NextID
        ' Example: with PDFwrite_NextID at 7, the page is object 7 with contents "8 0 R",
        ' resources "10 0 R" and annots "11 0 R", and 9 is left for the stream length.
        resString = PDF_BuildPageString(resID, 0, pageWidth, pageHeight, PDFwrite_PagesID, PDFwrite_PagesGen, (resID + 1) & " 0 R", (resID + 3) & " 0 R", (resID + 4) & " 0 R")
        nextStartPos = PDF_FileLen(pdfFileName, openFileNumber) + 1
        PDFwrite_AddResToArray(pdfFileName, resID, 0, pdfFileName, nextStartPos, "/Page")
        writeOK = PDFwrite_WriteString(pdfFileName, resString, openFileNumber)
        ' Grows the page list by one. resPageNumber starts as the creation index, so pages stay in
        ' creation order until PDFwrite_MovePage or PDFwrite_DeletePages renumber them.
        ReDim Preserve PDFwrite_PageResArray(PDFwrite_PageResCount)
        With PDFwrite_PageResArray(PDFwrite_PageResCount)
            .resObjID = resID
            .resObjGen = 0
            .resObjOffset = nextStartPos
            .resIdentifier = CStr(PDFwrite_PageResCount)
            .resOriginalName = ""
            .resPageNumber = PDFwrite_PageResCount
        End With
        PDFwrite_PageResCount = PDFwrite_PageResCount + 1
        ' Write start of the content stream, whose length is the object written first by EndPage
        nextStartPos = nextStartPos + Len(resString)
        resString = PDF_BuildStreamHeaderString(resID + 1, 0, (resID + 2) & " 0 R")
        PDFwrite_AddResToArray(pdfFileName, resID + 1, 0, pdfFileName, nextStartPos, "")
        writeOK = PDFwrite_WriteString(pdfFileName, resString, openFileNumber) And writeOK
        ' Stream data begins right after the header, so EndPage subtracts this offset to get the
        ' stream length; a value above zero also marks the page as open.
        PDFwrite_PageStreamStartOffset = nextStartPos + Len(resString)
        ' Only the page and its content object are used here; N+2 onward are left for EndPage.
        PDFwrite_NextID = resID + 2
        Return writeOK
    End Function

    ' Finishes the file: the page tree under PDFwrite_PagesID, the catalog, the cross-reference
    ' table of every recorded object and the trailer. The caller closes the file number afterwards.
    Public Function PDFwrite_CloseFile(ByVal pdfFileName As String, Optional ByVal openFileNumber As Integer = -1) As Boolean
        ' The pages and catalog are written in the same way as the objects before them, so their
        ' offsets enter the table too.
        Dim writeOK As Boolean
        Dim resString As String
        Dim pgIDs() As Integer, pgGens() As Integer
        Dim catalogID As Integer, i As Integer
        Dim xrefOffsets() As Long, xrefGens() As Integer, xrefPos As Long

        If PDFwrite_PageStreamStartOffset > 0 Then PDFwrite_EndPage(pdfFileName, openFileNumber)
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFileName, openFileNumber)

        ' Write page tree
        PDFwrite_GetSortedPageArrays(pgIDs, pgGens)
        ' The page tree takes the fixed PDFwrite_PagesID instead of a new number, because every
        ' page written earlier already names it as parent.
        resString = PDF_BuildPagesString(PDFwrite_PagesID, PDFwrite_PagesGen, pgIDs, pgGens)
        PDFwrite_AddResToArray(pdfFileName, PDFwrite_PagesID, PDFwrite_PagesGen, pdfFileName, PDF_FileLen(pdfFileName, openFileNumber) + 1, "/Pages")
        writeOK = PDFwrite_WriteString(pdfFileName, resString, openFileNumber)
        ' Write catalog
        catalogID = PDFwrite_NextID
        resString = PDF_BuildValueResourceString(catalogID, 0, "<</Type /Catalog" & vbLf & "/Pages " & PDFwrite_PagesID & " " & PDFwrite_PagesGen & " R" & vbLf & ">>")
        PDFwrite_AddResToArray(pdfFileName, catalogID, 0, pdfFileName, PDF_FileLen(pdfFileName, openFileNumber) + 1, "/Catalog")
        writeOK = PDFwrite_WriteString(pdfFileName, resString, openFileNumber) And writeOK
        PDFwrite_NextID = PDFwrite_NextID + 1

        ' One xref entry per object number; a number recorded again takes its last offset, and a
        ' number never written (or freed, offset -1) is a free entry.
        ReDim xrefOffsets(catalogID)
        ReDim xrefGens(catalogID)
        For i = 0 To PDFwrite_RES_Count - 1
            If PDFwrite_RES_Array(i).resObjID > 0 And PDFwrite_RES_Array(i).resObjID <= catalogID Then
                xrefOffsets(PDFwrite_RES_Array(i).resObjID) = PDFwrite_RES_Array(i).resOffset
                xrefGens(PDFwrite_RES_Array(i).resObjID) = PDFwrite_RES_Array(i).resObjGen
            End If
        Next i
        ' Taken before the table is written, so it points at the "xref" keyword.
        xrefPos = PDF_FileLen(pdfFileName, openFileNumber) + 1
        ' Example: with catalogID 12 the section header is "0 13", followed by entry 0 and one
        ' line for each of objects 1 to 12; an object recorded at offset 101 is listed as
        ' 0000000100 with a five-digit generation.
        resString = "xref" & vbLf & "0 " & (catalogID + 1) & vbLf & "0000000000 65535 f " & vbLf
        For i = 1 To catalogID
            If xrefOffsets(i) > 0 Then
                ' Recorded offsets count from 1, xref offsets from 0
                resString = resString & Format(xrefOffsets(i) - 1, "0000000000") & " " & Format(xrefGens(i), "00000") & " n " & vbLf
            Else
                resString = resString & "0000000000 65535 f " & vbLf
            End If
        Next i
        resString = resString & PDF_BuildFileTrailerString(catalogID, catalogID, 0, xrefPos)
        writeOK = PDFwrite_WriteString(pdfFileName, resString, openFileNumber) And writeOK
        Return writeOK
    End Function

    ' To be called just after end form xobject stream
    Public Function PDFwrite_AddRes_EndFormXObject(ByVal pdfFileName As String, Optional ByVal openFileNumber As Integer = -1) As Boolean
        ' Does the same steps as PDFwrite_EndPage for a form XObject stream that starts at
        ' PDFwrite_FormStreamStartOffset. It writes the trailer, a length object and a resources
        ' object taken from the current page resource lists, and moves PDFwrite_NextID on by two,
        ' but writes no annotations object.
        Dim locPos As Long, writeOK As Boolean
        Dim LenStream As Long
        Dim resString As String
        Dim resID As Integer, resGen As Integer
        Dim nextStartPos As Long

        ' Returns False without writing when no form stream is open, which lets BeginPage and
        ' CloseFile call it after checking the same marker.
        If PDFwrite_FormStreamStartOffset = 0 Then Return False
        ' Get current file pointer
        locPos = PDF_FileLen(pdfFileName, openFileNumber)
        ' Calculate stream len
        LenStream = locPos + 1 - PDFwrite_FormStreamStartOffset
        ' Write end of stream
        resString = PDF_BuildStreamTrailerString
        writeOK = PDFwrite_WriteString(pdfFileName, resString, openFileNumber)
        nextStartPos = locPos + 1 + Len(resString)
        ' Write stream length object
        resID = PDFwrite_NextID : resGen = 0
        resString = PDF_BuildValueResourceString(resID, resGen, LenStream)
        PDFwrite_AddResToArray(pdfFileName, resID, resGen, pdfFileName, nextStartPos, "")
        writeOK = PDFwrite_WriteString(pdfFileName, resString, openFileNumber)
        PDFwrite_NextID = PDFwrite_NextID + 1
        ' Write page resources object
        resID = PDFwrite_NextID : resGen = 0
        nextStartPos = nextStartPos + Len(resString)
        resString = PDF_BuildPageResourcesString(resID, resGen, PDFwrite_PageProcs, PDFwrite_PageProcCount, PDFwrite_PageFonts, PDFwrite_PageFontCount, PDFwrite_PageXobjs, PDFwrite_PageXobjCount, PDFwrite_PagePatterns, PDFwrite_PagePatternCount, PDFwrite_PageCSpaces, PDFwrite_PageCSpaceCount, PDFwrite_PageGStates, PDFwrite_PageGStateCount)
        PDFwrite_AddResToArray(pdfFileName, resID, resGen, pdfFileName, nextStartPos, "")
        writeOK = PDFwrite_WriteString(pdfFileName, resString, openFileNumber)
        PDFwrite_NextID = PDFwrite_NextID + 1
        ' Clears the marker that BeginPage and CloseFile check.
        PDFwrite_FormStreamStartOffset = 0
        Return writeOK
    End Function
    ' Return 2 arrays, one of page object IDs ordered by page, and one of page generations ordered by page
    Private Sub PDFwrite_GetSortedPageArrays(ByRef pgIDs() As Integer, ByRef pgGens() As Integer)
        ' Puts each page's object ID at the slot given by its resPageNumber, so the result follows
        ' page order instead of creation order. This needs resPageNumber to hold each value from 0
        ' to PDFwrite_PageResCount - 1 exactly once, which BeginPage, MovePage and DeletePages
        ' keep.
        Dim i As Integer, pg As Integer

        If PDFwrite_PageResCount = 0 Then
            ' With no pages, both arrays hold a single 0 entry instead of being empty.
            ReDim pgIDs(0) : ReDim pgGens(0)
            Exit Sub
        End If

        ReDim pgIDs(PDFwrite_PageResCount - 1)
        ReDim pgGens(PDFwrite_PageResCount - 1)
        For i = 0 To PDFwrite_PageResCount - 1
            pg = PDFwrite_PageResArray(i).resPageNumber
            pgIDs(pg) = PDFwrite_PageResArray(i).resObjID
            pgGens(pg) = PDFwrite_PageResArray(i).resObjGen
        Next i

    End Sub

    ''' <summary>
    ''' Fills orderArray with indexes into pdfResArray, ordered by resObjID, and leaves pdfResArray
    ''' unchanged. Returns False if the array has no bounds or orderArray cannot be sized to match
    ''' it.
    ''' </summary>
    Private Function PDFwrite_GetSortedResourceOrder(ByRef pdfResArray() As PDFResource, ByRef orderArray() As Integer) As Boolean
        Dim count As Integer
        Dim i As Integer, j As Integer, index As Integer, curID As Integer, toMove As Integer
        Dim maxIndex As Integer = -1

        ' Errors are suppressed only while the bounds are read. An array that is Nothing makes
        ' UBound fail and leaves maxIndex at -1.
        On Error Resume Next
        maxIndex = UBound(pdfResArray)
        If maxIndex < 0 Then
            ReDim orderArray(0)
            Return False
        End If
        ReDim orderArray(maxIndex)
        If UBound(orderArray) <> maxIndex Then
            Return False
        End If
        On Error GoTo 0

        count = 0
        ' This is an insertion sort of indexes by object ID, ascending. For example, IDs 5, 3, 9
        ' give the order 1, 0, 2. Objects with ID 0 are placed after all others.
        For i = 0 To maxIndex
            If pdfResArray(i).resObjID = 0 Then orderArray(i) = i : GoTo NextIteration

            curID = pdfResArray(i).resObjID
            toMove = 0
            ' The backward scan skips entries with ID 0, so a later nonzero ID is inserted ahead
            ' of any zero entries already placed.
            For j = i - 1 To 0 Step -1
                index = pdfResArray(orderArray(j)).resObjID
                If index <> 0 And index < curID Then
                    toMove = j + 1 : Exit For
                End If
            Next j
            ' Shifts the indexes already ordered, from toMove upward, one slot higher to make room
            ' for i.
            For j = i To toMove + 1 Step -1
                orderArray(j) = orderArray(j - 1)
            Next j
            orderArray(toMove) = i
NextIteration:
            count = count + 1
            ' Every 1000 entries, Application.DoEvents lets pending Windows Forms messages run
            ' during a long sort.
            If count > 1000 Then
                count = 0 : System.Windows.Forms.Application.DoEvents()
            End If
        Next i
        Return True
    End Function

    ''' <summary>
    ''' Searches the first pdfResourceIDmapCount entries in order and returns the first whose
    ''' resIdentifier gives StrComp 0, or Nothing if none does.
    ''' </summary>
    Private Function PDFwrite_GetResourceIDMapFromID(ByVal pdfObjIdentifier As String, ByRef pdfResourceIDmapArray() As pdfResourceIDMap, ByVal pdfResourceIDmapCount As Integer) As pdfResourceIDMap
        Dim i As Integer
        For i = 0 To pdfResourceIDmapCount - 1
            If StrComp(pdfResourceIDmapArray(i).resIdentifier, pdfObjIdentifier) = 0 Then
                Return pdfResourceIDmapArray(i)
            End If
        Next i
        Return Nothing
    End Function

    ''' <summary>
    ''' Same search, keyed on resOriginalName.
    ''' </summary>
    Private Function PDFwrite_GetResourceIDMapFromOriginalName(ByVal pdfObjOriginalName As String, ByRef pdfResourceIDmapArray() As pdfResourceIDMap, ByVal pdfResourceIDmapCount As Integer) As pdfResourceIDMap
        Dim i As Integer
        For i = 0 To pdfResourceIDmapCount - 1
            If StrComp(pdfResourceIDmapArray(i).resOriginalName, pdfObjOriginalName) = 0 Then
                Return pdfResourceIDmapArray(i)
            End If
        Next i
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds up CharWidths at each character's Asc code, so the table needs an entry for every code
    ''' the string produces; an empty string gives 0. Example: for "AB" the result is CharWidths(65)
    ''' + CharWidths(66).
    ''' </summary>
    Private Function PDFwrite_GetStringWidth(ByVal theString As String, ByRef CharWidths() As Integer, ByRef charWidthCount As Integer) As Integer
        Dim i As Integer, charCode As Integer
        Dim thisWidth As Integer, totWidth As Integer
        Dim slen As Integer

        slen = Len(theString)

        totWidth = 0
        For i = 1 To slen
            charCode = Asc(Mid(theString, i, 1))
            thisWidth = CharWidths(charCode)
            totWidth = totWidth + thisWidth
        Next i

        Return totWidth
    End Function

    Private Sub PDFwrite_InitConstants()
        ' These will init as erasing, so don't need explicit init
    End Sub

    ''' <summary>
    ''' Returns True as soon as pdfResourceID matches the identifier of a font, image or pattern
    ''' resource, checked in that order. Entries with an empty identifier are skipped.
    ''' </summary>
    Private Function PDFwrite_IsResourceIDTaken(ByVal pdfResourceID As String) As Boolean
        Dim i As Integer, lowerBound As Integer, upperBound As Integer = -1

        ' An array that was never allocated makes the bounds read fail, which leaves upperBound at
        ' -1 and skips its loop.
        On Error Resume Next
        lowerBound = LBound(PDFwrite_FontResArray)
        upperBound = UBound(PDFwrite_FontResArray)
        On Error GoTo 0
        If upperBound > -1 Then
            For i = lowerBound To upperBound
                If Len(PDFwrite_FontResArray(i).resIdentifier) > 0 Then
                    If StrComp(PDFwrite_FontResArray(i).resIdentifier, pdfResourceID) = 0 Then Return True
                End If
            Next i
        End If

        ' upperBound is reset so a bound from the previous array is not reused if this read fails.
        upperBound = -1
        On Error Resume Next
        lowerBound = LBound(PDFwrite_ImageResArray)
        upperBound = UBound(PDFwrite_ImageResArray)
        On Error GoTo 0
        If upperBound > -1 Then
            For i = lowerBound To upperBound
                If Len(PDFwrite_ImageResArray(i).resIdentifier) > 0 Then
                    If StrComp(PDFwrite_ImageResArray(i).resIdentifier, pdfResourceID) = 0 Then Return True
                End If
            Next i
        End If

        upperBound = -1
        On Error Resume Next
        lowerBound = LBound(PDFwrite_PatternResArray)
        upperBound = UBound(PDFwrite_PatternResArray)
        On Error GoTo 0
        If upperBound > -1 Then
            For i = lowerBound To upperBound
                If Len(PDFwrite_PatternResArray(i).resIdentifier) > 0 Then
                    If StrComp(PDFwrite_PatternResArray(i).resIdentifier, pdfResourceID) = 0 Then Return True
                End If
            Next i
        End If

        Return False
    End Function

    ''' <summary>
    ''' Works like PDFwrite_IsResourceIDTaken but matches resOriginalName and checks only the font
    ''' and image arrays. An entry counts only when its identifier is not empty.
    ''' </summary>
    Private Function PDFwrite_IsResourceOriginalNameTaken(ByVal pdfResourceOriginalName As String) As Boolean
        Dim i As Integer, lowerBound As Integer, upperBound As Integer = -1

        On Error Resume Next
        lowerBound = LBound(PDFwrite_FontResArray)
        upperBound = UBound(PDFwrite_FontResArray)
        On Error GoTo 0
        If upperBound > -1 Then
            For i = lowerBound To upperBound
                If Len(PDFwrite_FontResArray(i).resIdentifier) > 0 Then
                    If StrComp(PDFwrite_FontResArray(i).resOriginalName, pdfResourceOriginalName) = 0 Then Return True
                End If
            Next i
        End If

        upperBound = -1
        On Error Resume Next
        lowerBound = LBound(PDFwrite_ImageResArray)
        upperBound = UBound(PDFwrite_ImageResArray)
        On Error GoTo 0
        If upperBound > -1 Then
            For i = lowerBound To upperBound
                If Len(PDFwrite_ImageResArray(i).resIdentifier) > 0 Then
                    If StrComp(PDFwrite_ImageResArray(i).resOriginalName, pdfResourceOriginalName) = 0 Then Return True
                End If
            Next i
        End If

        Return False

    End Function

    ''' <summary>
    ''' Changes page numbers only, with no writing. Pages are 0-based, and moveAfterPage -1 moves
    ''' the page to the front.
    ''' </summary>
    Public Function PDFwrite_MovePage(ByVal pdfFileName As String, ByVal pageToMove As Integer, ByVal moveAfterPage As Integer) As Boolean
        Dim i As Integer
        ' We're only moving the page in this array - the page resource is "allowed" to move within
        ' the specific file, then it will be "restored" when the whole file is merged at the end
        ' NB this func has been proven to work for swapping two pages

        If pageToMove > PDFwrite_PageResCount - 1 Or pageToMove < 0 Then Return False
        If moveAfterPage > PDFwrite_PageResCount - 1 Or moveAfterPage < -1 Then Return False

        ' Moving toward the front shifts the pages between the target and the old position up by
        ' one. Example: moving page 3 after page 0 turns 1 and 2 into 2 and 3, and page 3 into 1.
        ' When pageToMove equals moveAfterPage + 1, neither branch runs.
        If pageToMove > moveAfterPage + 1 Then
            For i = 0 To PDFwrite_PageResCount - 1
                If (PDFwrite_PageResArray(i).resPageNumber > moveAfterPage) And (PDFwrite_PageResArray(i).resPageNumber < pageToMove) Then
                    PDFwrite_PageResArray(i).resPageNumber = PDFwrite_PageResArray(i).resPageNumber + 1
                ElseIf PDFwrite_PageResArray(i).resPageNumber = pageToMove Then
                    PDFwrite_PageResArray(i).resPageNumber = moveAfterPage + 1
                End If
            Next i
        ElseIf pageToMove < moveAfterPage + 1 Then
            ' Moving toward the back shifts the pages after the old position, up to moveAfterPage,
            ' down by one. Example: moving page 1 after page 3 turns 2 and 3 into 1 and 2, and
            ' page 1 into 3.
            For i = 0 To PDFwrite_PageResCount - 1
                If (PDFwrite_PageResArray(i).resPageNumber <= moveAfterPage) And (PDFwrite_PageResArray(i).resPageNumber > pageToMove) Then
                    PDFwrite_PageResArray(i).resPageNumber = PDFwrite_PageResArray(i).resPageNumber - 1
                ElseIf PDFwrite_PageResArray(i).resPageNumber = pageToMove Then
                    PDFwrite_PageResArray(i).resPageNumber = moveAfterPage
                End If
            Next i
        End If

        Return True
    End Function

    ''' <summary>
    ''' Removes pages from the page list and closes the gap in the numbering. Their entries in
    ''' PDFwrite_RES_Array remain, so CloseFile still lists them in the cross-reference table.
    ''' </summary>
    Public Function PDFwrite_DeletePages(ByVal pdfFileName As String, ByVal startPage As Integer, ByVal numPagesToDelete As Integer) As Boolean
        Dim i As Integer, j As Integer

        ' We're only deleting the page from this array - the page resource is "allowed" to exist in
        ' the specific file, it just won't make the page tree, or not be part of the final PDF

        If numPagesToDelete < 1 Then Return True
        If startPage > PDFwrite_PageResCount - 1 Or startPage < 0 Then Return False
        ' Only the pages from startPage to the last one can be deleted.
        If numPagesToDelete > PDFwrite_PageResCount - startPage Then numPagesToDelete = PDFwrite_PageResCount - startPage

        ' To make sure we delete pages starting with the lowest page num first
        For i = PDFwrite_PageResCount - 1 To 0 Step -1
            ' Example: with five pages, startPage 1 and two to delete, pages 1 and 2 are removed
            ' and 3 and 4 become 1 and 2. Slots are visited from the end because a removal shifts
            ' higher slots left, and those slots were already handled.
            If PDFwrite_PageResArray(i).resPageNumber > startPage + numPagesToDelete - 1 Then
                PDFwrite_PageResArray(i).resPageNumber = PDFwrite_PageResArray(i).resPageNumber - numPagesToDelete
            ElseIf (PDFwrite_PageResArray(i).resPageNumber >= startPage) And (PDFwrite_PageResArray(i).resPageNumber <= startPage + numPagesToDelete - 1) Then
                For j = i To PDFwrite_PageResCount - 1 - 1
                    PDFwrite_PageResArray(j) = PDFwrite_PageResArray(j + 1)
                Next j
                ' The vacated last slot is blanked; the ReDim Preserve below cuts it off.
                PDFwrite_PageResArray(PDFwrite_PageResCount - 1).resIdentifier = ""
                PDFwrite_PageResArray(PDFwrite_PageResCount - 1).resObjGen = 0
                PDFwrite_PageResArray(PDFwrite_PageResCount - 1).resObjID = 0
                PDFwrite_PageResArray(PDFwrite_PageResCount - 1).resObjOffset = -1
                PDFwrite_PageResArray(PDFwrite_PageResCount - 1).resOriginalName = ""
                PDFwrite_PageResArray(PDFwrite_PageResCount - 1).resPageNumber = -1
            End If
        Next i

        PDFwrite_PageResCount = PDFwrite_PageResCount - numPagesToDelete
        ' Deleting every page leaves PDFwrite_PageResCount at 0 and an empty array.
        ReDim Preserve PDFwrite_PageResArray(PDFwrite_PageResCount - 1)

        Return True
    End Function

End Class
