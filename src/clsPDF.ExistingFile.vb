Option Strict Off
Option Explicit On

Imports System.Collections.Generic

Partial Class clsPDF

    'The following group of resource arrays track all the
    'resources that are available to be used for writing (outputting)
    'the PDF.  Therefore, as any image and font information is determined
    'an array of the appropriate resource structure must be allocated
    'to reflect that.  And as each unique resource is output to the actual
    'PDF, those appropriate array values must be initialized

    'Pages Object ID

    'Next available Object ID number

    'indicator that page sub-tree needs to be updated

    'track number of charstrings used in a Type 3 font

    'need to track what resources are used within a particular page

    'array to keep track of where individual pages
    'are in the output file and where the /Contents
    'object ID and Resources object ID are located

    'array used to track the Object and Generation
    'numbers of Page objects so that they can be
    'referenced by Annotations etc

    'track the offsets of the start of the streams

    'offsets of the Names tree nodes already read while walking /Kids
    Private PDFread_NamesVisitedOffsets As New HashSet(Of Int64)

    '//////////////////////////////////////////////////////
    '//////////////////////////////////////////////////////
    '
    'Editing/Updating
    '
    '//////////////////////////////////////////////////////
    '//////////////////////////////////////////////////////
    Public Function PDFwrite_CreateFileFromExistingFile(ByVal existingPDFfileName As String, ByVal outPDFfileName As String) As Boolean
        'take a complete and valid existing PDF file
        'and 'update' it by adding to the end
        Dim namesCatalogID As Int32 = 0
        Dim namesCatalogGen As Int32 = 0
        Dim i As Int32 = 0
        Dim rootID As Int32 = 0
        Dim rootGen As Int32 = 0
        Dim pagesID As Int32 = 0
        Dim pagesGen As Int32 = 0
        Dim pagesOffset As Int64 = 0
        Dim resRootOffset As Int64 = 0
        Dim p As Int32 = 0
        Dim pgCount As Int32 = 0
        Dim kidPagesIDs() As Int32
        Dim kidPagesGens() As Int32
        Dim pgOffsets() As Int64
        Dim ok As Boolean = PDFfile_IsPDFcomplete(existingPDFfileName)
        Dim outFileNum As Int32 = 0
        Dim kidPagesCount As Int32
        Dim existingXrefOffset As Int32 = PDFread_GetXrefOffset(existingPDFfileName)
        Dim namesCatalogRes As PDFResource
        Dim existingXrefFound As Boolean = False
        Dim xrefOffsets() As Int32
        Dim xrefIDs() As Int32
        Dim xrefGens() As Int32
        Dim trailerSize As Int32 = 0
        Dim xrefCount As Int32
        Dim existingTrailerOffset As Int32 = 0

        ReDim xrefIDs(0)
        ReDim xrefGens(0)
        ReDim xrefOffsets(0)
        existingXrefFound = PDFread_GetXrefInfo(existingPDFfileName, existingXrefOffset, xrefIDs, xrefGens, xrefOffsets, xrefCount, trailerSize, existingTrailerOffset)
        ' From here on this holds the trailer offset found by the xref read. The copy below stops
        ' just before it, so the old table and trailer are not carried into the output.
        existingXrefOffset = existingTrailerOffset
        ok = PDFread_GetRootID(existingPDFfileName, rootID, rootGen)
        resRootOffset = PDFread_GetResourceOffset(existingPDFfileName, rootID, rootGen)
        'determine Pages Catalog offset
        ok = PDFread_GetRootInfo(existingPDFfileName, resRootOffset, pagesID, pagesGen, namesCatalogID, namesCatalogGen)
        'need Pages attributes offset so that /Kids can be obtained
        pagesOffset = PDFread_GetResourceOffset(existingPDFfileName, pagesID, pagesGen)


        'populate the Names dictionary arrays
        ReDim PDFwrite_NamesDict_IDs(0)
        ReDim PDFwrite_NamesDict_Gens(0)
        ReDim PDFwrite_NamesDict_Names(0)
        PDFwrite_NamesDict_Count = 0
        ' Names are read only when the catalog names an object above 0 that can be found.
        ' Otherwise the names arrays keep one empty slot and a count of 0.
        If (namesCatalogID > 0) Then
            namesCatalogRes = PDFread_FindResource(existingPDFfileName, namesCatalogID, namesCatalogGen)
            If (namesCatalogRes.resObjID <> 0) Then
                PDFread_GetNamesArray(existingPDFfileName, namesCatalogRes.resOffset, PDFwrite_NamesDict_IDs, PDFwrite_NamesDict_Gens, PDFwrite_NamesDict_Names, PDFwrite_NamesDict_Count)

            End If
        End If

        'previous (existing) pages info
        ReDim pgOffsets(0)
        ok = PDFread_GetPageOffsetArray(existingPDFfileName, pgOffsets, pgCount)
        ReDim kidPagesIDs(0)
        ReDim kidPagesGens(0)
        ok = PDFread_GetPagetreeInfo(existingPDFfileName, pagesOffset, kidPagesIDs, kidPagesGens, kidPagesCount)

        'same as new file, except we will need to track page information and fix up Pages object
        FileNum_OpenOUTPUT(outPDFfileName, outFileNum)
        FileNum_Close(outFileNum)
        FileNum_OpenBINARY(outPDFfileName, outFileNum)
        ' Copying from position 1 keeps every byte offset of the existing file unchanged in the
        ' output. That is why the xref offsets below can be stored with the output file name.
        ok = PDFwrite_WriteBytesFromFile(outPDFfileName, existingPDFfileName, 1, existingXrefOffset - 1, outFileNum)
        FileNum_Close(outFileNum)


        'make sure to set PDFwrite_RES_CurrentFN to the output file
        PDFwrite_RES_CurrentFN = outPDFfileName
        PDFwrite_PageStreamStartOffset = 0
        PDFwrite_FormStreamStartOffset = 0
        PDFwrite_PagesID = pagesID
        PDFwrite_PagesGen = pagesGen
        ' New objects are numbered after the existing xref entries. For example, 12 entries give
        ' 13 as the next ID.
        PDFwrite_NextID = xrefCount + 1
        PDFwrite_PagesModified = False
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

        'populate PDFwrite_RES_Array with existing resources and .resPageNumber field
        ReDim PDFwrite_RES_Array(xrefCount - 1)
        For i = 0 To xrefCount - 1
            ' Entries with object ID 0 are skipped and take no slot.
            If (Not xrefIDs(i) = 0) Then
                If (Not (xrefIDs(i) = pagesID)) Then
                    ' The offset is stored against the output file name, which holds the same
                    ' bytes at the same offsets.
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resFileName = outPDFfileName
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resObjID = xrefIDs(i)
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resObjGen = xrefGens(i)
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resOffset = xrefOffsets(i)
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resType = ""
                    ' An object is marked as a /Page only when its xref offset equals one of the
                    ' page offsets read from the file. All others keep an empty type.
                    For p = 0 To pgCount - 1
                        If (pgOffsets(p) = xrefOffsets(i)) Then
                            PDFwrite_RES_Array(PDFwrite_RES_Count).resType = "/Page"
                            Exit For
                        End If
                    Next p
                    PDFwrite_RES_Count = PDFwrite_RES_Count + 1
                Else
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resFileName = outPDFfileName
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resObjID = xrefIDs(i)
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resObjGen = xrefGens(i)
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resOffset = xrefOffsets(i)
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resType = "/Pages"
                    PDFwrite_RES_Count = PDFwrite_RES_Count + 1
                End If
            End If
        Next i
        ' The count is set to the number of xref entries, not to the number of slots filled above.
        ' When entries with ID 0 were skipped, the trailing slots keep default values and are
        ' still counted.
        PDFwrite_RES_Count = xrefCount

        ' Kid i is paired with page offset i by position, so both lists must be in the same order.
        ' Kids beyond pgCount get -1 as their offset.
        ReDim PDFwrite_PageResArray(kidPagesCount - 1)
        For i = 0 To kidPagesCount - 1
            PDFwrite_PageResArray(PDFwrite_PageResCount).resIdentifier = CStr(i)
            PDFwrite_PageResArray(PDFwrite_PageResCount).resObjGen = kidPagesGens(i)
            PDFwrite_PageResArray(PDFwrite_PageResCount).resObjID = kidPagesIDs(i)
            If (i < pgCount) Then
                PDFwrite_PageResArray(PDFwrite_PageResCount).resObjOffset = pgOffsets(i)
            Else
                PDFwrite_PageResArray(PDFwrite_PageResCount).resObjOffset = -1
            End If
            PDFwrite_PageResArray(PDFwrite_PageResCount).resOriginalName = ""
            ' Page numbers are zero based. PDFwrite_GetPageDimensions matches pgNumber against
            ' this value.
            PDFwrite_PageResArray(PDFwrite_PageResCount).resPageNumber = i
            PDFwrite_PageResCount = PDFwrite_PageResCount + 1
        Next i


        ' This always returns True; the results of the read steps are stored in ok but not tested.
        PDFwrite_CreateFileFromExistingFile = True
    End Function
    Public Function PDFwrite_AppendExistingFile(ByVal existingPDFfileName As String) As Boolean
        'take a complete and valid existing PDF file
        'and 'update' it by adding to the end
        Dim namesCatalogID As Int32 = 0
        Dim namesCatalogGen As Int32 = 0
        Dim i As Int32 = 0
        Dim rootID As Int32 = 0
        Dim rootGen As Int32 = 0
        Dim pagesID As Int32 = 0
        Dim pagesGen As Int32 = 0
        Dim pagesOffset As Int64 = 0
        Dim resRootOffset As Int64 = 0
        Dim p As Int32 = 0
        Dim pgCount As Int32 = 0
        Dim kidPagesIDs() As Int32
        Dim kidPagesGens() As Int32
        Dim pgOffsets() As Int64
        Dim ok As Boolean = PDFfile_IsPDFcomplete(existingPDFfileName)
        Dim outFileNum As Int32 = 0
        Dim kidPagesCount As Int32
        Dim existingXrefOffset As Int32 = PDFread_GetXrefOffset(existingPDFfileName)
        Dim namesCatalogRes As PDFResource
        Dim existingXrefFound As Boolean = False
        Dim xrefOffsets() As Int32
        Dim xrefIDs() As Int32
        Dim xrefGens() As Int32
        Dim trailerSize As Int32 = 0
        Dim xrefCount As Int32
        Dim existingTrailerOffset As Int32 = 0

        ReDim xrefIDs(0)
        ReDim xrefGens(0)
        ReDim xrefOffsets(0)
        existingXrefFound = PDFread_GetXrefInfo(existingPDFfileName, existingXrefOffset, xrefIDs, xrefGens, xrefOffsets, xrefCount, trailerSize, existingTrailerOffset)
        existingXrefOffset = existingTrailerOffset
        ok = PDFread_GetRootID(existingPDFfileName, rootID, rootGen)
        resRootOffset = PDFread_GetResourceOffset(existingPDFfileName, rootID, rootGen)
        'determine Pages Catalog offset
        ok = PDFread_GetRootInfo(existingPDFfileName, resRootOffset, pagesID, pagesGen, namesCatalogID, namesCatalogGen)
        'need Pages attributes offset so that /Kids can be obtained
        pagesOffset = PDFread_GetResourceOffset(existingPDFfileName, pagesID, pagesGen)


        'populate the Names dictionary arrays
        ReDim PDFwrite_NamesDict_IDs(0)
        ReDim PDFwrite_NamesDict_Gens(0)
        ReDim PDFwrite_NamesDict_Names(0)
        PDFwrite_NamesDict_Count = 0
        If (namesCatalogID > 0) Then
            namesCatalogRes = PDFread_FindResource(existingPDFfileName, namesCatalogID, namesCatalogGen)

            If (namesCatalogRes.resObjID <> 0) Then

                PDFread_GetNamesArray(existingPDFfileName, namesCatalogRes.resOffset, PDFwrite_NamesDict_IDs, PDFwrite_NamesDict_Gens, PDFwrite_NamesDict_Names, PDFwrite_NamesDict_Count)
            End If
        End If

        'previous (existing) pages info
        ReDim pgOffsets(0)
        ok = PDFread_GetPageOffsetArray(existingPDFfileName, pgOffsets, pgCount)
        ReDim kidPagesIDs(0)
        ReDim kidPagesGens(0)
        ok = PDFread_GetPagetreeInfo(existingPDFfileName, pagesOffset, kidPagesIDs, kidPagesGens, kidPagesCount)


        'reopen (or create if doesn't exist)
        FileNum_OpenBINARY(existingPDFfileName, outFileNum)
        ' This cuts the existing file itself to existingXrefOffset bytes, dropping everything from
        ' that offset on in place. Until new data is appended, the file has no cross-reference
        ' data at its end.
        FileNum_SetFileSize(outFileNum, existingXrefOffset)
        FileNum_Close(outFileNum)


        'make sure to set PDFwrite_RES_CurrentFN to the output file
        PDFwrite_RES_CurrentFN = existingPDFfileName


        PDFwrite_PageStreamStartOffset = 0
        PDFwrite_FormStreamStartOffset = 0
        PDFwrite_PagesID = pagesID
        PDFwrite_PagesGen = pagesGen
        PDFwrite_NextID = xrefCount + 1
        PDFwrite_PagesModified = False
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

        'populate PDFwrite_RES_Array with existing resources and .resPageNumber field
        ReDim PDFwrite_RES_Array(xrefCount - 1)
        For i = 0 To xrefCount - 1
            If (Not xrefIDs(i) = 0) Then
                ' Unlike the file-creating variant, the /Pages object is left out of the resource
                ' array here.
                If (Not (xrefIDs(i) = pagesID)) Then
                    ' The file is updated in place, so offsets stay tied to the existing file
                    ' name.
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resFileName = existingPDFfileName
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resObjID = xrefIDs(i)
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resObjGen = xrefGens(i)
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resOffset = xrefOffsets(i)
                    PDFwrite_RES_Array(PDFwrite_RES_Count).resType = ""
                    For p = 0 To pgCount - 1
                        If (pgOffsets(p) = xrefOffsets(i)) Then
                            PDFwrite_RES_Array(PDFwrite_RES_Count).resType = "/Page"
                            Exit For
                        End If
                    Next p
                    PDFwrite_RES_Count = PDFwrite_RES_Count + 1
                End If
            End If
        Next i
        ' Here the count is one less than the number of xref entries.
        PDFwrite_RES_Count = xrefCount - 1

        ReDim PDFwrite_PageResArray(kidPagesCount - 1)
        For i = 0 To kidPagesCount - 1
            PDFwrite_PageResArray(PDFwrite_PageResCount).resIdentifier = CStr(i)
            PDFwrite_PageResArray(PDFwrite_PageResCount).resObjGen = kidPagesGens(i)
            PDFwrite_PageResArray(PDFwrite_PageResCount).resObjID = kidPagesIDs(i)
            If (i < pgCount) Then
                PDFwrite_PageResArray(PDFwrite_PageResCount).resObjOffset = pgOffsets(i)
            Else
                PDFwrite_PageResArray(PDFwrite_PageResCount).resObjOffset = -1
            End If
            PDFwrite_PageResArray(PDFwrite_PageResCount).resOriginalName = ""

            PDFwrite_PageResArray(PDFwrite_PageResCount).resPageNumber = i
            PDFwrite_PageResCount = PDFwrite_PageResCount + 1
        Next i


        ' This always returns True, whatever the read steps returned.
        PDFwrite_AppendExistingFile = True
    End Function
    '//////////////////////////////////////////////////////
    '//////////////////////////////////////////////////////
    '
    'Private PDFfile Routines
    '
    '//////////////////////////////////////////////////////
    '//////////////////////////////////////////////////////
    Private Structure PDFResource
        ''' <summary>
        ''' One entry per object in the file, where resOffset is the byte offset of the object. The
        ''' loading routines above set resType to "/Page", "/Pages" or an empty string.
        ''' </summary>
        Dim resObjID As Int32
        Dim resObjGen As Int32
        Dim resOffset As Int64
        Dim resType As String
        Dim resFileName As String
    End Structure
    Private Structure PDFResourceRequirement
        Dim resIdentifier As String
        Dim resType As String
    End Structure
    Private Structure pdfResourceIDMap
        'the object ID and Generation ID for a PDF
        'object that in considered to be a resource
        Dim resObjID As Int32
        Dim resObjGen As Int32
        'the offset in the file to the start of the
        'object dictionary that is a resource
        Dim resObjOffset As Int64
        'the unique identifier used in the drawing
        'stream for this resource object
        Dim resIdentifier As String
        'the original name associated with the
        'resource (e.g. /F0 for fonts, etc)
        Dim resOriginalName As String
        'an array that holds references to the 
        'resource types and identifiers that are
        'required to create/render the object
        Dim resRequirements() As PDFResourceRequirement
        Dim resRequirementCount As Int32
        'the page number that the resource is
        'associated with (pages, resources, annots, etc)
        Dim resPageNumber As Int32
    End Structure
    '//////////////////////////////////////////////////////////////////////////
    'END Resource storage structures
    '//////////////////////////////////////////////////////////////////////////

    '*******************************************
    '*****Print PDF File Tests

    '******************
    ' Test whether a file exists
    '******************
    Private Function PDFfile_FileExists(ByVal pdfFileName As String) As Boolean
        Dim x As String = ""
        ' Any error, such as an invalid path, leaves x empty and the result False. A blank name is
        ' never passed to Dir.
        On Error Resume Next
        If (Not Trim(pdfFileName) = "") Then
            x = Dir(pdfFileName, FileAttribute.ReadOnly Or FileAttribute.System Or FileAttribute.Archive)
        End If
        If (Len(x) > 0) Then
            PDFfile_FileExists = True
        Else
            PDFfile_FileExists = False
        End If
    End Function

    '******************
    ' Obtain the PDF Version Number from PDF File
    '******************
    Public Function PDFfile_GetVersion(ByVal pdfFileName As String) As String
        Dim FN As Int32
        ' Only this 512-character buffer is searched, so a header that begins further into the
        ' file is not found.
        Dim TestString As New String(Chr(0), 512)
        Dim ndx As Int32
        FileNum_OpenBINARY_ReadOnly(pdfFileName, FN)
        FileNum_Binary_GetString(FN, 1, -1, TestString)
        ndx = InStr(1, TestString, "%PDF-")
        If (ndx > 0) Then
            ' This skips the five characters of "%PDF-". With the header at position 1, reading
            ' starts at 6, on the version number.
            ndx = ndx + 5
            PDFfile_GetVersion = PDFfile_ReadItem(pdfFileName, ndx, FN)
        Else
            PDFfile_GetVersion = ""
        End If
        FileNum_Close(FN)
    End Function

    '******************
    ' Determine whether the PDF File contains all necessary and required information
    ' such as a Cross-Reference Table
    '******************
    Public Function PDFfile_IsPDFcomplete(ByVal pdfFileName As String) As Boolean
        'determines if the PDF file is complete
        Dim FN As Int32
        Dim TestString As New String(Chr(0), 512)
        Dim ndx As Int32
        Dim xrefOffset As Int32 = -1
        FileNum_OpenBINARY_ReadOnly(pdfFileName, FN)
        FileNum_Binary_GetString(FN, 1, -1, TestString)
        ndx = InStr(1, TestString, "%PDF-")
        If (ndx > 0) Then
            xrefOffset = PDFread_GetXrefOffset(pdfFileName, FN)
        End If
        FileNum_Close(FN)
        ' Complete means the header was found and an xref offset above 0 was read. The file is
        ' closed before deciding.
        If (ndx > 0) Then
            If (xrefOffset > 0) Then
                PDFfile_IsPDFcomplete = True
            Else
                PDFfile_IsPDFcomplete = False
            End If
        Else
            PDFfile_IsPDFcomplete = False
        End If
    End Function
    Public Function PDFwrite_GetCurrentPageImages(ByVal pdfFileName As String, ByRef pgImageIDs() As String, ByRef pgImageCount As Int32) As Boolean
        'this functions returns all the image object ID numbers used by the current
        'page content streams
        Dim i As Int32
        ' With no images the array still holds one empty element, so callers must use pgImageCount
        ' rather than the array length. The result is always True.
        If (PDFwrite_PageXobjCount < 1) Then
            ReDim pgImageIDs(0)
            pgImageCount = 0
            PDFwrite_GetCurrentPageImages = True
        Else
            ReDim pgImageIDs(PDFwrite_PageXobjCount - 1)
            For i = 0 To PDFwrite_PageXobjCount - 1
                pgImageIDs(i) = PDFwrite_PageXobjs(i)
            Next i
            pgImageCount = PDFwrite_PageXobjCount
            PDFwrite_GetCurrentPageImages = True
        End If

    End Function
    Public Function PDFwrite_GetPageDimensions(ByVal pdfFileName As String, ByVal pgNumber As Int32, ByRef mboxLeft As Double, ByRef mboxBottom As Double, ByRef mboxRight As Double, ByRef mboxTop As Double, ByRef mboxRotation As Double, Optional ByVal openFileNumber As Int32 = -1) As Boolean
        'make use of the routine in PDFread for this
        Dim i As Int32
        Dim pgOffset As Int64
        Dim mBoxVal As String
        Dim cBoxVal As String
        Dim rotVal As String
        Dim retArrayCount As Int32
        Dim retArray() As String


        pgOffset = -1
        ' Only the first entry with this page number is used. If none matches, the offset stays -1
        ' and is passed on as is.
        For i = 0 To PDFwrite_PageResCount - 1
            If (PDFwrite_PageResArray(i).resPageNumber = pgNumber) Then
                pgOffset = PDFwrite_PageResArray(i).resObjOffset
                Exit For
            End If
        Next i
        mBoxVal = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/MediaBox", openFileNumber, True, True)
        cBoxVal = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/CropBox", openFileNumber, True, True)
        rotVal = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/Rotate", openFileNumber, True, True)

        ' Once the brackets are removed, the four numbers must be separated by single spaces.
        ' Split on " " yields empty items for repeated spaces, and Val turns those into 0.
        mBoxVal = Replace(mBoxVal, "[", "")
        mBoxVal = Replace(mBoxVal, "]", "")
        mBoxVal = Trim(mBoxVal)

        retArrayCount = -1
        retArray = Split(mBoxVal, " ")
        On Error Resume Next
        retArrayCount = UBound(retArray)
        On Error GoTo 0
        ' At least four items are required. Otherwise the box arguments keep the values the caller
        ' passed in.
        If (retArrayCount > 2) Then
            mboxLeft = Val(retArray(0))
            mboxBottom = Val(retArray(1))
            mboxRight = Val(retArray(2))
            mboxTop = Val(retArray(3))
        End If
        ' A missing /Rotate gives an empty string, and Val returns 0 for it.
        mboxRotation = Val(rotVal)

        ' This is True whenever a /MediaBox value was found, even if it held fewer than four
        ' numbers.
        PDFwrite_GetPageDimensions = (Not mBoxVal = "")
    End Function
    Private Function PDFread_GetNamesArray(ByVal pdfFileName As String, ByVal namesOffset As Int64, ByRef namesIDs() As Int32, ByRef namesGens() As Int32, ByRef namesStrings() As String, ByRef namesCount As Int32, Optional ByVal openFileNumber As Int32 = -1) As Boolean
        'namesOffset is the location to the Names Dictionary
        namesCount = 0
        ReDim namesIDs(0)
        ReDim namesGens(0)
        ReDim namesStrings(0)

        ' The set is cleared for each traversal, so offsets from a previous file or call do not
        ' block nodes of this one.
        PDFread_NamesVisitedOffsets.Clear()
        Call PDFread_GetNamesArray_Pvt(pdfFileName, namesOffset, namesIDs, namesGens, namesStrings, namesCount)

    End Function
    Private Function PDFread_GetNamesArray_Pvt(ByVal pdfFileName As String, ByVal namesOffset As Int64, ByRef namesIDs() As Int32, ByRef namesGens() As Int32, ByRef namesStrings() As String, ByRef namesCount As Int32, Optional ByVal openFileNumber As Int32 = -1) As Boolean
        'namesOffset is the location to the Names Dictionary

        Dim i As Int32
        Dim retArrayCount As Int32
        Dim retArray(0) As String
        Dim objIDs() As Int32
        Dim objGens() As Int32
        Dim ok As Boolean
        Dim kidPagesOffset As Int64

        ' Add returns False when this offset was already read. A /Kids loop, or a node shared by
        ' two parents, is therefore read only once and adds no duplicate names.
        If (Not PDFread_NamesVisitedOffsets.Add(namesOffset)) Then
            Return False
        End If

        ReDim objIDs(0)
        ReDim objGens(0)
        ok = PDFread_GetResourceItemValue_RefArray(pdfFileName, namesOffset, "/Kids", objIDs, objGens, retArrayCount)

        ' A node with /Kids is an inner node, and only its children are read. Otherwise its own
        ' names are taken, and if it has none, a single /Pages reference is followed.
        If (retArrayCount <> 0) Then
            For i = 0 To retArrayCount - 1
                kidPagesOffset = PDFread_GetResourceOffset(pdfFileName, objIDs(i), objGens(i))
                ' Kids whose offset cannot be found (-1) are skipped.
                If (Not kidPagesOffset = -1) Then
                    Call PDFread_GetNamesArray_Pvt(pdfFileName, kidPagesOffset, namesIDs, namesGens, namesStrings, namesCount, openFileNumber)
                End If
            Next i
        Else
            'if this is not a kid, then get this pages names
            ok = PDFread_GetNamestreeNames(pdfFileName, namesOffset, retArray, objIDs, objGens, retArrayCount)
            If (retArrayCount > 0) Then

                ' The arrays grow by retArrayCount while keeping earlier entries, so names stay in
                ' the order their nodes are visited. On the first leaf, the single empty slot from
                ' the caller is overwritten.
                ReDim Preserve namesStrings(namesCount + retArrayCount - 1)
                ReDim Preserve namesIDs(namesCount + retArrayCount - 1)
                ReDim Preserve namesGens(namesCount + retArrayCount - 1)
                For i = 0 To retArrayCount - 1
                    namesStrings(namesCount) = retArray(i)
                    namesIDs(namesCount) = objIDs(i)
                    namesGens(namesCount) = objGens(i)
                    namesCount = namesCount + 1
                Next i
            Else
                PDFread_GetResourceItemValue_RefArray(pdfFileName, namesOffset, "/Pages", objIDs, objGens, retArrayCount)
                If (retArrayCount = 1) Then

                    kidPagesOffset = PDFread_GetResourceOffset(pdfFileName, objIDs(0), objGens(0))

                    Call PDFread_GetNamesArray_Pvt(pdfFileName, kidPagesOffset, namesIDs, namesGens, namesStrings, namesCount, openFileNumber)
                End If
            End If
        End If
    End Function
    Private Function PDF_GetObjectInfoFromObjRefString(ByVal objRefString As String, ByRef objID As Int32, ByRef objGen As Int32) As Boolean
        'this function takes the object information from a PDF formatted 'object reference'
        Dim ndxFirst As Int32
        Dim ndxSecond As Int32
        objRefString = Trim(objRefString)
        objID = 0
        objGen = 0
        ' A positive number is needed before the first space, with a second space after it. For
        ' "12 0 R", objID becomes 12. The result is True only when objID is above 0.
        ndxFirst = InStr(1, objRefString, " ")
        If (ndxFirst > 1) Then
            ndxSecond = InStr(ndxFirst + 1, objRefString, " ")
            If (Not ndxSecond = 0) Then
                ' Val reads the leading digits and stops at the space, so the trailing space in
                ' Left does not change the result.
                If (Val(Left(objRefString, ndxFirst)) > 0) Then
                    objID = Val(Left(objRefString, ndxFirst))
                    objGen = Val(Mid(objRefString, ndxFirst + 1, ndxSecond - ndxFirst))
                End If
            End If
        End If
        PDF_GetObjectInfoFromObjRefString = (objID > 0)
    End Function


End Class
