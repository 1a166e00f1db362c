Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Drawing
Imports System.IO

Partial Friend Class clsPDF

    ''' <summary>
    ''' Finds the array objArrayVarName (case-insensitive) in the object at objOffset and returns
    ''' its references as ID/gen pairs with their count. Returns False with count 0 if endobj comes
    ''' before the name. Always opens and closes its own file number.
    ''' </summary>
    Private Function PDFread_GetResourceItemValue_RefArray(ByVal pdfFileName As String, ByVal objOffset As Long, ByVal objArrayVarName As String, ByRef arrayObjIDs() As Integer, ByRef arrayObjGens() As Integer, ByRef arrayObjCount As Integer) As Boolean

        Dim pdfOpenFileNumber As Integer
        Dim loopCount As Integer
        Dim arrayObjGen As Integer
        Dim arrayObjID As Integer
        Dim currentOffset As Long
        Dim parsingString As String

        '//  Read the data
        Call FileNum_OpenBINARY_ReadOnly(pdfFileName, pdfOpenFileNumber)
        ' On no match or an empty array the arrays keep one slot and the count stays 0; go by
        ' arrayObjCount.
        arrayObjCount = 0
        ReDim arrayObjIDs(0)
        ReDim arrayObjGens(0)
        '//
        '//  Find the next variable name
        currentOffset = objOffset
        Do
            currentOffset = PDFfile_FindNextStopPos(pdfFileName, currentOffset, pdfOpenFileNumber)
            parsingString = PDFfile_ReadItem(pdfFileName, currentOffset, pdfOpenFileNumber)
            If parsingString = "endobj" Then Exit Do
            If StrComp(parsingString, objArrayVarName, CompareMethod.Text) = 0 Then Exit Do
        Loop


        If parsingString = "endobj" Then
            Call FileNum_Close(pdfOpenFileNumber)
            PDFread_GetResourceItemValue_RefArray = False
            Exit Function
        End If
        '//  The next parsingString will be = array size
        loopCount = 0
        Do
            currentOffset = PDFfile_FindNextStopPos(pdfFileName, currentOffset, pdfOpenFileNumber)
            parsingString = PDFfile_ReadItem(pdfFileName, currentOffset, pdfOpenFileNumber)
            ' Collection stops at the closing bracket, the next name or endobj.
            If StrComp(parsingString, "]", CompareMethod.Binary) = 0 Then Exit Do
            If StrComp(Left(parsingString, 1), "/", CompareMethod.Binary) = 0 Then Exit Do
            If StrComp(parsingString, "endobj", CompareMethod.Text) = 0 Then Exit Do
            ' Only a token with a positive numeric value starts an entry; "[", "R" and other words
            ' give Val 0 and are passed over. The gen is read right after the ID, so gen 0 is
            ' kept; e.g. "[4 0 R 9 0 R]" gives IDs 4 and 9, gens 0 and 0.
            If Val(parsingString) > 0 Then
                arrayObjID = Val(parsingString)
                currentOffset = PDFfile_FindNextStopPos(pdfFileName, currentOffset, pdfOpenFileNumber)
                parsingString = PDFfile_ReadItem(pdfFileName, currentOffset, pdfOpenFileNumber)
                arrayObjGen = Val(parsingString)
                ReDim Preserve arrayObjIDs(arrayObjCount)
                ReDim Preserve arrayObjGens(arrayObjCount)
                arrayObjIDs(arrayObjCount) = arrayObjID
                arrayObjGens(arrayObjCount) = arrayObjGen
                arrayObjCount += 1
            End If

            loopCount += 1
            ' Yields to the Windows Forms message loop every 2000 items so the window stays
            ' responsive. Events handled here may call back into this class mid-scan.
            If loopCount > 2000 Then
                loopCount = 0
                System.Windows.Forms.Application.DoEvents()
            End If
        Loop
        PDFread_GetResourceItemValue_RefArray = True

        Call FileNum_Close(pdfOpenFileNumber)
    End Function

    ''' <summary>
    ''' Looks up a source object by ID and gen in PDFread_RES_Array after PDFread_LoadFileResources
    ''' has loaded it for this file. The first match wins. On a miss or a failed load the result has
    ''' ID, gen and offset -1 and empty strings; callers test resOffset.
    ''' </summary>
    Private Function PDFread_FindResource(ByVal pdfFileName As String, ByVal pdfObjID As Integer, ByVal pdfObjGen As Integer, Optional ByVal openFileNumber As Integer = -1) As PDFResource
        Dim loopCount As Integer
        Dim loopResCount As Integer
        Dim goodLoad As Boolean

        goodLoad = PDFread_LoadFileResources(pdfFileName, openFileNumber)
        If goodLoad Then
            '//  Now that we are sure that the saved parsed data is for this file, return the resource object...
            For loopResCount = 0 To PDFread_RES_Count - 1
                If PDFread_RES_Array(loopResCount).resObjID = pdfObjID Then
                    If PDFread_RES_Array(loopResCount).resObjGen = pdfObjGen Then
                        PDFread_FindResource = PDFread_RES_Array(loopResCount)
                        Exit Function
                    End If
                End If
                loopCount += 1
                If loopCount > 2000 Then
                    loopCount = 0
                    System.Windows.Forms.Application.DoEvents()
                End If
            Next loopResCount
        End If

        '//  If we get to here, then the search was unsuccessful
        PDFread_FindResource.resFileName = ""
        PDFread_FindResource.resObjGen = -1
        PDFread_FindResource.resObjID = -1
        PDFread_FindResource.resOffset = -1
        PDFread_FindResource.resType = ""
    End Function

    '  These functions are used to READ source PDF files

#Region "PDF WRITE"
    '  These functions are used to WRITE PDF files
    Dim PDFwrite_RES_CurrentFN As String
    ''' <summary>
    ''' Object table for the file being written; PDFwrite_RES_CurrentFN names the file it belongs
    ''' to.
    ''' </summary>
    Dim PDFwrite_RES_Array() As PDFResource
    Dim PDFwrite_RES_Count As Integer

#Region "Add PDF Resources"
    Dim PDFwrite_PageResArray() As pdfResourceIDMap
    Dim PDFwrite_PageResCount As Integer

    ''' <summary>
    ''' Searches only the write-side list, without reading the file, so only objects registered
    ''' through the write functions are found. A miss returns -1 fields as in PDFread_FindResource.
    ''' </summary>
    Private Function PDFwrite_FindResource(ByVal pdfFileName As String, ByVal pdfObjID As Integer, ByVal pdfObjGen As Integer, Optional ByVal openFileNumber As Integer = -1) As PDFResource
        Dim loopCount As Integer
        Dim loopResCount As Integer

        '//  Return the resource object...
        For loopResCount = 0 To PDFwrite_RES_Count - 1
            If PDFwrite_RES_Array(loopResCount).resObjID = pdfObjID Then
                If PDFwrite_RES_Array(loopResCount).resObjGen = pdfObjGen Then
                    PDFwrite_FindResource = PDFwrite_RES_Array(loopResCount)
                    Exit Function
                End If
            End If
            loopCount += 1
            If loopCount > 2000 Then
                loopCount = 0
                System.Windows.Forms.Application.DoEvents()
            End If
        Next loopResCount

        '//  If we get to here, then the search was unsuccessful
        PDFwrite_FindResource.resFileName = ""
        PDFwrite_FindResource.resObjGen = -1
        PDFwrite_FindResource.resObjID = -1
        PDFwrite_FindResource.resOffset = -1
        PDFwrite_FindResource.resType = ""
    End Function

    ''' <summary>
    ''' Appends a colored tile pattern built from 8-bit grey raster bytes to the file being written
    ''' and registers it as /Pattern under pdfPatternID. Returns False without writing while a page
    ''' content stream is open.
    ''' </summary>
    Public Function PDFwrite_AddRes_ColoredTilePatternBytes_8bitGrey(ByVal pdfFileName As String, ByVal pdfPatternID As String, ByVal patRed As Integer, ByVal patGreen As Integer, ByVal patBlue As Integer, ByRef patRasterBytes() As Byte, ByVal patRasterByteCount As Integer, ByVal patRasterWidth As Integer, ByVal patRasterHeight As Integer, ByVal patternWidth As Double, ByVal patternHeight As Double, ByVal tileXinc As Double, ByVal tileYinc As Double, ByVal tileOriginX As Double, ByVal tileOriginY As Double, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean
        Dim goodWrite As Boolean
        Dim pdfNextID As Integer
        Dim pdfNextGen As Integer
        Dim pdfPatternString As String
        Dim objByteOffset As Long

        If PDFwrite_PageStreamStartOffset > 0 Then
            '  Illegal to add resources to a PDF page while adding to a stream
            '  Return failure
            PDFwrite_AddRes_ColoredTilePatternBytes_8bitGrey = False
            Exit Function
        End If

        ' An open form XObject is ended first so the pattern is not written inside it.
        If PDFwrite_FormStreamStartOffset > 0 Then Call PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        '//  Get a new ID for this object
        pdfNextID = PDFwrite_NextID
        ' New objects get generation 0. PDFwrite_NextID advances only after the write, and nothing
        ' in between reads it, so each pattern takes the next free number.
        pdfNextGen = 0
        '//  Build the pattern string
        pdfPatternString = PDF_BuildColoredTilePatternString_8bitGrey(pdfNextID, pdfNextGen, patRasterBytes, patRasterByteCount, patRasterWidth, patRasterHeight, patternWidth, patternHeight, tileXinc, tileYinc, tileOriginX, tileOriginY)

        '//  Add it to the end of the file
        objByteOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        '//  Add the pattern ID to the Resource List for the current page
        goodWrite = PDFwrite_AddResToArray(pdfFileName, pdfNextID, pdfNextGen, pdfFileName, objByteOffset, "/Pattern")
        ' Both lists get the same ID, gen and offset. The offset is one past the file length taken
        ' before the write, so it marks where the pattern object begins.
        goodWrite = PDFwrite_AddPatternResToArray(pdfNextID, pdfNextGen, objByteOffset, pdfPatternID)

        '//  Write the pattern string
        goodWrite = PDFwrite_WriteString(pdfFileName, pdfPatternString, pdfOpenFileNumber)


        '//  Increase the next ID
        PDFwrite_NextID += 1

        ' goodWrite holds only the PDFwrite_WriteString result at this point.
        PDFwrite_AddRes_ColoredTilePatternBytes_8bitGrey = goodWrite
    End Function
    ''' <summary>
    ''' Same steps as the 8-bit grey version; patRed, patGreen and patBlue go to the pattern
    ''' builder.
    ''' </summary>
    Public Function PDFwrite_AddRes_ColoredTilePatternBytes_1bit(ByVal pdfFileName As String, ByVal pdfPatternID As String, ByVal patRed As Integer, ByVal patGreen As Integer, ByVal patBlue As Integer, ByRef patRasterBytes() As Byte, ByVal patRasterByteCount As Integer, ByVal patRasterWidth As Integer, ByVal patRasterHeight As Integer, ByVal patternWidth As Double, ByVal patternHeight As Double, ByVal tileXinc As Double, ByVal tileYinc As Double, ByVal tileOriginX As Double, ByVal tileOriginY As Double, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean
        Dim goodWrite As Boolean
        Dim pdfNextID As Integer
        Dim pdfNextGen As Integer
        Dim pdfPatternString As String
        Dim objByteOffset As Long

        If PDFwrite_PageStreamStartOffset > 0 Then
            '  Illegal to add resources to a PDF page while adding to a stream
            '  Return failure
            PDFwrite_AddRes_ColoredTilePatternBytes_1bit = False
            Exit Function
        End If

        If PDFwrite_FormStreamStartOffset > 0 Then Call PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)

        '//  Get a new ID for this object
        pdfNextID = PDFwrite_NextID
        pdfNextGen = 0
        '//  Build the pattern string
        pdfPatternString = PDF_BuildColoredTilePatternString_1bit(pdfNextID, pdfNextGen, patRasterBytes, patRasterByteCount, patRasterWidth, patRasterHeight, patternWidth, patternHeight, tileXinc, tileYinc, patRed, patGreen, patBlue, tileOriginX, tileOriginY)

        '//  Add it to the end of the file
        objByteOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        '//  Add the pattern ID to the Resource List for the current page
        goodWrite = PDFwrite_AddResToArray(pdfFileName, pdfNextID, pdfNextGen, pdfFileName, objByteOffset, "/Pattern")
        goodWrite = PDFwrite_AddPatternResToArray(pdfNextID, pdfNextGen, objByteOffset, pdfPatternID)

        '//  Write the pattern string
        goodWrite = PDFwrite_WriteString(pdfFileName, pdfPatternString, pdfOpenFileNumber)


        '//  Increase the next ID
        PDFwrite_NextID += 1

        PDFwrite_AddRes_ColoredTilePatternBytes_1bit = goodWrite
    End Function

    ''' <summary>
    ''' Records a written resource under its identifier in one of the PDFwrite_*ResArray lists, so
    ''' that PDFwrite_IsResourceIDTaken, PDFwrite_GetResourceIDMapFromOriginalName and the page
    ''' objects find it. The requirements are the identifiers and types the resource needs on a
    ''' page. Always adds and returns True.
    ''' </summary>
    Private Function PDFwrite_AddResIDMapToArray(ByRef resIDmapArray() As pdfResourceIDMap, ByRef resIDmapCount As Integer, ByVal resID As Integer, ByVal resGen As Integer, ByVal resOffset As Long, ByVal resIdentifier As String, ByVal resOriginalName As String, ByRef reqIdentifiers() As String, ByRef reqTypes() As String, ByVal reqCount As Integer) As Boolean
        Dim i As Integer

        ReDim Preserve resIDmapArray(resIDmapCount)
        With resIDmapArray(resIDmapCount)
            .resObjID = resID
            .resObjGen = resGen
            .resObjOffset = resOffset
            .resIdentifier = resIdentifier
            .resOriginalName = resOriginalName
            .resRequirementCount = reqCount
            ReDim .resRequirements(reqCount)
            For i = 0 To reqCount - 1
                .resRequirements(i).resIdentifier = reqIdentifiers(i)
                .resRequirements(i).resType = reqTypes(i)
            Next i
        End With
        resIDmapCount = resIDmapCount + 1
        Return True
    End Function

    Private Function PDFwrite_AddImageResToArray(ByVal resID As Integer, ByVal resGen As Integer, ByVal resOffset As Long, ByVal resIdentifier As String, ByVal resOriginalName As String) As Boolean
        Return PDFwrite_AddResIDMapToArray(PDFwrite_ImageResArray, PDFwrite_ImageResCount, resID, resGen, resOffset, resIdentifier, resOriginalName, Nothing, Nothing, 0)
    End Function

    Private Function PDFwrite_AddImageResToArrayEX(ByVal resID As Integer, ByVal resGen As Integer, ByVal resOffset As Long, ByVal resIdentifier As String, ByVal resOriginalName As String, ByRef reqIdentifiers() As String, ByRef reqTypes() As String, ByVal reqCount As Integer) As Boolean
        Return PDFwrite_AddResIDMapToArray(PDFwrite_ImageResArray, PDFwrite_ImageResCount, resID, resGen, resOffset, resIdentifier, resOriginalName, reqIdentifiers, reqTypes, reqCount)
    End Function

    Private Function PDFwrite_AddFontResToArray(ByVal resID As Integer, ByVal resGen As Integer, ByVal resOffset As Long, ByVal resIdentifier As String, ByVal resOriginalName As String) As Boolean
        Return PDFwrite_AddResIDMapToArray(PDFwrite_FontResArray, PDFwrite_FontResCount, resID, resGen, resOffset, resIdentifier, resOriginalName, Nothing, Nothing, 0)
    End Function

    Private Function PDFwrite_AddColorSpaceResToArray(ByVal resID As Integer, ByVal resGen As Integer, ByVal resOffset As Long, ByVal resIdentifier As String, ByVal resOriginalName As String) As Boolean
        Return PDFwrite_AddResIDMapToArray(PDFwrite_CSpaceResArray, PDFwrite_CSpaceResCount, resID, resGen, resOffset, resIdentifier, resOriginalName, Nothing, Nothing, 0)
    End Function

    Private Function PDFwrite_AddFunctionResToArray(ByVal resID As Integer, ByVal resGen As Integer, ByVal resOffset As Long, ByVal resIdentifier As String, ByVal resOriginalName As String) As Boolean
        Return PDFwrite_AddResIDMapToArray(PDFwrite_FuncResArray, PDFwrite_FuncResCount, resID, resGen, resOffset, resIdentifier, resOriginalName, Nothing, Nothing, 0)
    End Function

    ' Patterns and graphics states are recorded without an original name.
    Private Function PDFwrite_AddPatternResToArray(ByVal resID As Integer, ByVal resGen As Integer, ByVal resOffset As Long, ByVal resIdentifier As String) As Boolean
        Return PDFwrite_AddResIDMapToArray(PDFwrite_PatternResArray, PDFwrite_PatternResCount, resID, resGen, resOffset, resIdentifier, "", Nothing, Nothing, 0)
    End Function

    Private Function PDFwrite_AddGStateResToArray(ByVal resID As Integer, ByVal resGen As Integer, ByVal resOffset As Long, ByVal resIdentifier As String) As Boolean
        Return PDFwrite_AddResIDMapToArray(PDFwrite_GStateResArray, PDFwrite_GStateResCount, resID, resGen, resOffset, resIdentifier, "", Nothing, Nothing, 0)
    End Function
#End Region

    ''' <summary>
    ''' Returns the page count only when pdfFileName matches the cached file name (case-insensitive)
    ''' and -1 otherwise, so 0 means a matching file with no pages.
    ''' </summary>
    Public Function PDFwrite_GetNumPages(ByVal pdfFileName As String) As Integer
        If StrComp(PDFwrite_RES_CurrentFN, pdfFileName, CompareMethod.Text) = 0 Then
            '  Load the information from the cache array
            Return PDFwrite_PageResCount
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Finds a page by its stored resPageNumber, not by array index; the first match wins. On a
    ''' miss all outputs are -1 and the result is False. retArrayPos indexes PDFwrite_PageResArray.
    ''' </summary>
    Public Function PDFwrite_GetPageInfo(ByVal pdfFileName As String, ByVal pgNumber As Integer, ByRef retPgOffset As Long, ByRef retPgObjID As Integer, ByRef retPgObjGen As Integer, ByRef retArrayPos As Integer) As Boolean
        Dim loopPageCount As Integer
        Dim itemFound As Boolean

        retPgOffset = -1
        retPgObjID = -1
        retPgObjGen = -1
        retArrayPos = -1

        itemFound = False
        For loopPageCount = 0 To PDFwrite_PageResCount - 1
            If PDFwrite_PageResArray(loopPageCount).resPageNumber = pgNumber Then
                retPgOffset = PDFwrite_PageResArray(loopPageCount).resObjOffset
                retPgObjID = PDFwrite_PageResArray(loopPageCount).resObjID
                retPgObjGen = PDFwrite_PageResArray(loopPageCount).resObjGen
                retArrayPos = loopPageCount
                itemFound = True
                Exit For
            End If
        Next loopPageCount

        PDFwrite_GetPageInfo = itemFound

    End Function

    ''' <summary>
    ''' Fonts are searched before images, so a font and an image sharing an identifier resolve to
    ''' the font. The match is case-sensitive, and only the font and image lists are searched.
    ''' </summary>
    Public Function PDFwrite_GetResourceOffsetFromID(ByVal pdfResourceID As String) As Long
        Dim loopCount As Integer
        Dim loopFontCount As Integer
        Dim resOffset As Long

        '//  Return -1 if resource not found...

        resOffset = -1

        For loopFontCount = 0 To PDFwrite_FontResCount - 1
            If PDFwrite_FontResArray(loopFontCount).resIdentifier = pdfResourceID Then
                resOffset = PDFwrite_FontResArray(loopFontCount).resObjOffset
                Exit For
            End If
            loopCount += 1
            If loopCount > 2000 Then
                loopCount = 0
                System.Windows.Forms.Application.DoEvents()
            End If
        Next loopFontCount

        If resOffset = -1 Then
            For loopFontCount = 0 To PDFwrite_ImageResCount - 1
                If PDFwrite_ImageResArray(loopFontCount).resIdentifier = pdfResourceID Then
                    resOffset = PDFwrite_ImageResArray(loopFontCount).resObjOffset
                    Exit For
                End If
                loopCount += 1
                If loopCount > 2000 Then
                    loopCount = 0
                    System.Windows.Forms.Application.DoEvents()
                End If
            Next loopFontCount
        End If

        PDFwrite_GetResourceOffsetFromID = resOffset
    End Function
#End Region

    ''' <summary>
    ''' Returns the value of itemName (case-insensitive, outside parenthesised strings) from a
    ''' source file object. A reference comes back as "ID_gen_R", an array as its elements without
    ''' brackets, anything else as one token. Returns "" if stream or endobj comes first. A file
    ''' number passed in is used and left open; otherwise the file is opened and closed here.
    ''' </summary>
    Public Function PDFread_GetResourceItemValue(ByVal pdfFileName As String, ByVal pdfResourceOffset As Long, ByVal itemName As String, Optional ByVal openFileNumber As Integer = -1) As String
        Dim loopCount As Integer
        Dim pdfOpenFileNumber As Integer
        Dim lineInQuotes As Boolean
        Dim inArray As Boolean
        Dim resultValue As String
        Dim currentOffset As Long
        Dim nextOffset, nextOffset2, nextOffset3 As Long
        Dim lastParsingString As String
        Dim parsingString, parsingString2, parsingString3 As String
        Dim refID, refGen As Integer

        '//  Read the data
        If openFileNumber < 1 Then
            Call FileNum_OpenBINARY_ReadOnly(pdfFileName, pdfOpenFileNumber)
        Else
            pdfOpenFileNumber = openFileNumber
        End If
        loopCount = 0

        '//  Initialize the read position to the specified offset
        currentOffset = pdfResourceOffset

        lastParsingString = ""
        '//  Get the first item - should be the objid
        nextOffset = PDFfile_FindNextStopPos(pdfFileName, currentOffset, pdfOpenFileNumber)
        parsingString = PDFfile_ReadItem(pdfFileName, nextOffset, pdfOpenFileNumber)

        '//  Get the second item - should be the gen
        nextOffset2 = PDFfile_FindNextStopPos(pdfFileName, nextOffset, pdfOpenFileNumber)
        parsingString2 = PDFfile_ReadItem(pdfFileName, nextOffset2, pdfOpenFileNumber)

        '//  Get the third item - should be the "obj"
        nextOffset3 = PDFfile_FindNextStopPos(pdfFileName, nextOffset2, pdfOpenFileNumber)
        parsingString3 = PDFfile_ReadItem(pdfFileName, nextOffset3, pdfOpenFileNumber)

        '//  Now we should be at the beginning of the data
        lineInQuotes = False
        inArray = False
        resultValue = ""

        '//  Loop thru the resources
        Do
            ' Shifts a four-token window. A match on lastParsingString leaves the value in
            ' parsingString and the two following tokens in parsingString2 and parsingString3,
            ' enough to spot "ID gen R".
            currentOffset = nextOffset
            nextOffset = nextOffset2
            nextOffset2 = nextOffset3
            lastParsingString = parsingString
            parsingString = parsingString2
            parsingString2 = parsingString3
            nextOffset3 = PDFfile_FindNextStopPos(pdfFileName, nextOffset3, pdfOpenFileNumber)
            parsingString3 = PDFfile_ReadItem(pdfFileName, nextOffset3, pdfOpenFileNumber)

            If StrComp(lastParsingString, itemName, CompareMethod.Text) = 0 And lineInQuotes = False Then
                '//  If the first item in the line is what we are expecting, we can return it....
                If parsingString = "[" Then
                    ' Elements are joined with a trailing space and no brackets; e.g. "/Kids [3 0
                    ' R 5 0 R]" returns "3 0 R 5 0 R ".
                    inArray = True
                    resultValue &= parsingString2 & " "
                End If
                If inArray Then
                    If parsingString3 = "]" Then Exit Do
                Else
                    If parsingString3 = "R" Then
                        '//  Since is is a reference, convert it to:   "objID_objGen_R"
                        refID = Val(parsingString)
                        refGen = Val(parsingString2)
                        ' E.g. "/Font 7 0 R" returns "7_0_R".
                        resultValue = refID & "_" & refGen & "_R"
                        Exit Do
                    Else
                        resultValue = parsingString
                        Exit Do
                    End If
                End If
            End If

            If inArray Then
                If parsingString3 = "]" Then Exit Do
                resultValue &= parsingString3 & " "
            End If

            If StrComp(parsingString3, "stream", CompareMethod.Text) = 0 Then
                '//  This is the end of the header - no more useful information
                Exit Do
            End If

            If parsingString3 = "(" Then
                '//  Starting a Text String
                lineInQuotes = True
            ElseIf parsingString3 = ")" Then
                '//  Ending a Text String
                lineInQuotes = False
            ElseIf parsingString3 = "%" Then
                '//  If we have come to to a Comment, then read until the next linefeed
                If lineInQuotes = False Then
                    '//  Starting a Comment - Find the next Linefeed
                    nextOffset3 = PDFfile_FindNextEOLpos(pdfFileName, nextOffset3, pdfOpenFileNumber)
                    ' Moves past the comment text so words in it are not taken as names or values.
                    nextOffset3 = PDFfile_FindNextStopPos(pdfFileName, nextOffset3, pdfOpenFileNumber)
                End If
            ElseIf StrComp(parsingString3, "endobj", CompareMethod.Text) = 0 Then
                '//  This is the end of the header - no more useful information
                If lineInQuotes = False Then
                    Exit Do
                End If

            End If

            loopCount += 1
            If loopCount > 1000 Then
                System.Windows.Forms.Application.DoEvents()
                loopCount = 0
            End If
        Loop

        '//  Close the data file
        If openFileNumber < 1 Then
            Call FileNum_Close(pdfOpenFileNumber)
        End If
        PDFread_GetResourceItemValue = resultValue
    End Function

    ''' <summary>
    ''' Returns the trimmed value of itemName (case-insensitive) in an object of the file being
    ''' written: a reference as "ID gen R", an array with its brackets, a dictionary with its nested
    ''' contents, or one token. Returns "" if stream or endobj comes first. resolveReference swaps a
    ''' reference for the body of its target; checkParent retries on /Parent objects when nothing is
    ''' found.
    ''' </summary>
    Public Function PDFwrite_GetResourceItemValue(ByVal pdfFileName As String, ByVal pdfResourceOffset As Long, ByVal itemName As String, Optional ByVal openFileNumber As Integer = -1, Optional ByVal resolveReference As Boolean = False, Optional ByVal checkParent As Boolean = False) As String
        Dim loopCount As Integer
        Dim pdfOpenFileNumber As Integer
        Dim eolPos As Long
        Dim lineInQuotes As Boolean
        Dim inArray As Boolean
        Dim inDict As Integer
        Dim resultValue As String
        Dim currentOffset As Long
        Dim nextOffset, nextOffset2, nextOffset3 As Long
        Dim lastParsingString As String
        Dim parsingString, parsingString2, parsingString3 As String
        Dim isReference As Boolean
        Dim refID, refGen As Integer
        Dim pdfResRef As PDFResource
        Dim parentString As String
        Dim parentID, parentGen As Integer
        Dim parentRes As PDFResource
        Dim parentResOffset As Long

        '//  Read the data
        If openFileNumber < 1 Then
            Call FileNum_OpenBINARY_ReadOnly(pdfFileName, pdfOpenFileNumber)
        Else
            pdfOpenFileNumber = openFileNumber
        End If
        loopCount = 0

        '//  Initialize the read position to the specified offset
        currentOffset = pdfResourceOffset

        lastParsingString = ""
        '//  Get the first item - should be the objid
        nextOffset = PDFfile_FindNextStopPos(pdfFileName, currentOffset, pdfOpenFileNumber)
        parsingString = PDFfile_ReadItem(pdfFileName, nextOffset, pdfOpenFileNumber)

        '//  Get the second item - should be the gen
        nextOffset2 = PDFfile_FindNextStopPos(pdfFileName, nextOffset, pdfOpenFileNumber)
        parsingString2 = PDFfile_ReadItem(pdfFileName, nextOffset2, pdfOpenFileNumber)

        '//  Get the third item - should be the "obj"
        nextOffset3 = PDFfile_FindNextStopPos(pdfFileName, nextOffset2, pdfOpenFileNumber)
        parsingString3 = PDFfile_ReadItem(pdfFileName, nextOffset3, pdfOpenFileNumber)

        '//  Now we should be at the beginning of the data
        lineInQuotes = False
        inArray = False
        inDict = 0
        isReference = False
        resultValue = ""

        '//  Loop thru the resources
        Do
            currentOffset = nextOffset
            nextOffset = nextOffset2
            nextOffset2 = nextOffset3
            lastParsingString = parsingString
            parsingString = parsingString2
            parsingString2 = parsingString3
            eolPos = PDFfile_FindNextStopPos(pdfFileName, nextOffset3, pdfOpenFileNumber)
            nextOffset3 = eolPos
            parsingString3 = PDFfile_ReadItem(pdfFileName, nextOffset3, pdfOpenFileNumber)

            ' This branch has no stream check, so only endobj ends the collection.
            If itemName = "" Then
                '//  Special Case - Return value after obj marker if name = ""
                resultValue &= parsingString2 & " "
                If StrComp(parsingString3, "endobj", CompareMethod.Text) = 0 Then
                    Exit Do
                End If

            Else
                If StrComp(lastParsingString, itemName, CompareMethod.Text) = 0 And lineInQuotes = False Then
                    '//  If the first item in the line is what we are expecting, we can return it....
                    If parsingString3 = "R" Then
                        resultValue = parsingString & " " & parsingString2 & " " & parsingString3
                        isReference = True
                        refID = Val(parsingString)
                        refGen = Val(parsingString2)
                        Exit Do
                    End If
                    resultValue = parsingString
                    ' Brackets are kept; e.g. "/MediaBox [0 0 612 792]" returns "[ 0 0 612 792 ]".
                    If parsingString = "[" Then
                        inArray = True
                        resultValue = parsingString & " " & parsingString2
                    End If
                    If parsingString = "<<" Then
                        ' inDict counts nesting depth and any nonzero value is True below. E.g.
                        ' "/Resources << /Font << /F1 5 0 R >> >>" returns "<< /Font << /F1 5 0 R
                        ' >> >>", ending only when the depth falls back to 0.
                        inDict = 1
                        resultValue = parsingString & " " & parsingString2
                    End If
                End If
                If inArray Then
                    resultValue &= " " & parsingString3
                    If parsingString3 = "]" Then Exit Do
                End If
                If inDict Then
                    resultValue &= " " & parsingString3
                    If parsingString3 = "<<" Then
                        '//  Another dict is starting
                        inDict += 1
                    End If
                    If parsingString3 = ">>" Then
                        '//  Dict ending
                        inDict -= 1
                        If inDict = 0 Then
                            '//  Last dict is ending
                            Exit Do
                        End If
                    End If
                End If

                If lineInQuotes = False Then
                    If StrComp(parsingString3, "stream", CompareMethod.Text) = 0 Then
                        '//  This is the end of the header - no more useful information
                        Exit Do
                    End If

                    If parsingString3 = "%" Then
                        '//  If we have come to to a Comment, then read until the next linefeed
                        If lineInQuotes = False Then
                            '//  Starting a Comment - Find the next Linefeed
                            nextOffset3 = PDFfile_FindNextEOLpos(pdfFileName, nextOffset3, pdfOpenFileNumber)
                            nextOffset3 = PDFfile_FindNextStopPos(pdfFileName, nextOffset3, pdfOpenFileNumber)
                        End If
                    ElseIf StrComp(parsingString3, "endobj", CompareMethod.Text) = 0 Then
                        '//  This is the end of the header - no more useful information
                        Exit Do

                    End If

                Else
                    '//  We are in a "line in quotes", so if the last character is a ")", then mark this line as not in quotes
                    '//  and keep checking...
                    If Right(parsingString3, 1) = ")" And Not Right(parsingString3, 2) = "\)" Then
                        lineInQuotes = False
                    End If
                End If
            End If

            loopCount += 1
            If loopCount > 1000 Then
                System.Windows.Forms.Application.DoEvents()
                loopCount = 0
            End If
        Loop

        ' The target is looked up in the write-side list only. Its whole body replaces the "ID gen
        ' R" text through the empty item name mode.
        If resolveReference And isReference Then
            pdfResRef = PDFwrite_FindResource(pdfFileName, refID, refGen, pdfOpenFileNumber)
            parentResOffset = pdfResRef.resOffset
            ' A target missing from the list (offset -1) leaves the "ID gen R" text.
            If parentResOffset > 0 Then resultValue = PDFwrite_GetResourceItemValue(pdfFileName, parentResOffset, "", pdfOpenFileNumber, resolveReference, checkParent)
        End If

        If resultValue = "" Then
            ' Page attributes such as /Resources or /MediaBox may be inherited from the page tree
            ' in PDF. checkParent is passed on, so the search keeps climbing until a value is
            ' found or an object has no /Parent.
            If checkParent Then
                If Not isReference Then
                    parentString = PDFwrite_GetResourceItemValue(pdfFileName, pdfResourceOffset, "/Parent", openFileNumber, False)
                    If Not parentString = "" Then
                        ' E.g. "12 0 R" becomes "12 0" and is split at the first space into ID 12
                        ' and gen 0.
                        parentString = Trim(Replace(parentString, "R", ""))
                        currentOffset = InStr(1, parentString, " ")
                        parentID = Val(Left(parentString, currentOffset - 1))
                        parentGen = Val(Mid(parentString, currentOffset + 1))

                        '//  Look up the Res offset in the array
                        parentRes = PDFwrite_FindResource(pdfFileName, parentID, parentGen, openFileNumber)


                        parentResOffset = parentRes.resOffset
                        ' A failed lookup gives resOffset -1, which ends the climb here.
                        If parentResOffset > 0 Then
                            resultValue = PDFwrite_GetResourceItemValue(pdfFileName, parentResOffset, itemName, pdfOpenFileNumber, resolveReference, checkParent)
                        End If
                    End If
                End If
            End If
        End If

        '//  Close the data file
        If openFileNumber < 1 Then
            Call FileNum_Close(pdfOpenFileNumber)
        End If

        ' Trim drops the separator left at the end by the empty item name mode.
        PDFwrite_GetResourceItemValue = Trim(resultValue)
    End Function

    ''' <summary>
    ''' Returns the byte count from pdfResourceOffset to the first token after endobj, so the gap
    ''' before the next object is included. E.g. start 1000 and next token at 1250 give 250. The
    ''' Long result is converted to String by the return type.
    ''' </summary>
    Public Function PDFread_GetResourceSize(ByVal pdfFileName As String, ByVal pdfResourceOffset As Long, Optional ByVal openFileNumber As Integer = -1) As String
        Dim loopCount As Integer
        Dim pdfOpenFileNumber As Integer
        Dim lineInQuotes As Boolean
        Dim inArray As Boolean
        Dim resultStringLen As Long
        Dim resultValue As String
        Dim currentOffset As Long
        Dim nextOffset, nextOffset2, nextOffset3 As Long
        Dim lastParsingString As String
        Dim parsingString, parsingString2, parsingString3 As String

        '//  Read the data
        If openFileNumber < 1 Then
            Call FileNum_OpenBINARY_ReadOnly(pdfFileName, pdfOpenFileNumber)
        Else
            pdfOpenFileNumber = openFileNumber
        End If
        loopCount = 0

        '//  Initialize the read position to the specified offset
        currentOffset = pdfResourceOffset

        lastParsingString = ""
        '//  Get the first item - should be the objid
        nextOffset = PDFfile_FindNextStopPos(pdfFileName, currentOffset, pdfOpenFileNumber)
        parsingString = PDFfile_ReadItem(pdfFileName, nextOffset, pdfOpenFileNumber)

        '//  Get the second item - should be the gen
        nextOffset2 = PDFfile_FindNextStopPos(pdfFileName, nextOffset, pdfOpenFileNumber)
        parsingString2 = PDFfile_ReadItem(pdfFileName, nextOffset2, pdfOpenFileNumber)

        '//  Get the third item - should be the "obj"
        nextOffset3 = PDFfile_FindNextStopPos(pdfFileName, nextOffset2, pdfOpenFileNumber)
        parsingString3 = PDFfile_ReadItem(pdfFileName, nextOffset3, pdfOpenFileNumber)

        '//  Now we should be at the beginning of the data
        lineInQuotes = False
        inArray = False
        resultValue = ""

        '//  Loop thru the resources
        Do
            currentOffset = nextOffset
            nextOffset = nextOffset2
            nextOffset2 = nextOffset3
            lastParsingString = parsingString
            parsingString = parsingString2
            parsingString2 = parsingString3
            nextOffset3 = PDFfile_FindNextStopPos(pdfFileName, nextOffset3, pdfOpenFileNumber)
            parsingString3 = PDFfile_ReadItem(pdfFileName, nextOffset3, pdfOpenFileNumber)

            If StrComp(parsingString3, "stream", CompareMethod.Text) = 0 Then
                '//  This is the end of the header - skip forward #bytes in the stream
                Dim sLen As Long
                ' Jumps over the stream body by its length so binary data is not read as "(", "%"
                ' or endobj.
                sLen = PDFread_GetResourceStreamLength(pdfFileName, pdfResourceOffset, pdfOpenFileNumber)
                nextOffset3 = nextOffset3 + sLen
            ElseIf parsingString3 = "(" Then
                '//  Starting a Text String
                lineInQuotes = True
            ElseIf parsingString3 = ")" Then
                '//  Ending a Text String
                lineInQuotes = False
            ElseIf parsingString3 = "%" Then
                '//  If we have come to to a Comment, then read until the next linefeed
                If lineInQuotes = False Then
                    '//  Starting a Comment - Find the next Linefeed
                    nextOffset3 = PDFfile_FindNextEOLpos(pdfFileName, nextOffset3, pdfOpenFileNumber)
                    nextOffset3 = PDFfile_FindNextStopPos(pdfFileName, nextOffset3, pdfOpenFileNumber)
                End If
            ElseIf StrComp(parsingString3, "endobj", CompareMethod.Text) = 0 Then
                '//  This is the end of the object
                If lineInQuotes = False Then
                    nextOffset3 = PDFfile_FindNextStopPos(pdfFileName, nextOffset3, pdfOpenFileNumber)
                    ' The end is the start of the token after endobj, not the last byte of endobj.
                    resultStringLen = nextOffset3
                    Exit Do
                End If

            End If

            loopCount += 1
            If loopCount > 1000 Then
                System.Windows.Forms.Application.DoEvents()
                loopCount = 0
            End If
        Loop

        '//  Close the data file
        If openFileNumber < 1 Then
            Call FileNum_Close(pdfOpenFileNumber)
        End If

        PDFread_GetResourceSize = resultStringLen - pdfResourceOffset
    End Function

    ''' <summary>
    ''' Collects the unique references (ID and gen) in the object at pdfResourceOffset into
    ''' reqResIDs/reqResGens, with the count in reqResCount. With GetSubRequirements it also
    ''' collects those of every object reached. Returns False only if allocating the arrays or
    ''' opening the file fails.
    ''' </summary>
    Public Function PDFread_GetResourceRequirements(ByVal pdfFileName As String, ByVal pdfResourceOffset As Long, ByRef reqResIDs() As Integer, ByRef reqResGens() As Integer, ByRef reqResCount As Integer, Optional ByVal openFileNumber As Integer = -1, Optional ByVal GetSubRequirements As Boolean = True, Optional ByVal pvtResourceLevel As Integer = 0) As Boolean

        '//  Returns ResIDs/Gens if present, or 0 if none are found
        '//      If an error is encountered, reset reqResCount and return a value of
        '//      "FALSE".

        Dim i As Integer
        Dim goodRead As Boolean
        Dim loopCount As Integer
        Dim pdfOpenFileNumber As Integer
        Dim boolIntext As Boolean
        Dim refID, refGen As Integer
        Dim currentOffset As Long
        Dim firstOffset As Integer
        Dim nextOffset, nextOffset2, nextOffset3 As Long
        Dim parsingString, parsingString1, parsingString2, parsingString3 As String
        Dim isReference As Boolean
        Dim subResOffset As Long
        Dim tempreqResCount As Integer
        Dim goodSubRes As Boolean

        ' Only the outer call (level 0) allocates and starts the list empty; callers leave
        ' pvtResourceLevel at 0. ReDim to 500 gives 501 slots, indices 0 to 500.
        If pvtResourceLevel = 0 Then
            '//
            '//  On the first call, allocate memory for the output array objects
            '// if this fails then exit - otherwise you will get an "out of memory" error
            '// 500 chunks should be a good start
            tempreqResCount = 500
            On Error GoTo PDFread_GetResourceRequirements_Exit
            ReDim reqResIDs(tempreqResCount)
            ReDim reqResGens(tempreqResCount)
            tempreqResCount = -1
            tempreqResCount = UBound(reqResIDs)
            On Error GoTo 0
        Else
            tempreqResCount = UBound(reqResIDs)
        End If
        '//  Read the FULL data header
        If openFileNumber < 1 Then
            On Error GoTo PDFread_GetResourceRequirements_Exit
            Call FileNum_OpenBINARY_ReadOnly(pdfFileName, pdfOpenFileNumber)
            On Error GoTo 0
        Else
            pdfOpenFileNumber = openFileNumber
        End If
        loopCount = 0

        '//  Initialize the read position to the specified offset
        currentOffset = pdfResourceOffset

        parsingString = ""
        '//  Get the first item - should be the objid
        nextOffset = PDFfile_FindNextStopPos(pdfFileName, currentOffset, pdfOpenFileNumber)
        parsingString1 = PDFfile_ReadItem(pdfFileName, nextOffset, pdfOpenFileNumber)

        '//  Get the second item - should be the gen
        nextOffset2 = PDFfile_FindNextStopPos(pdfFileName, nextOffset, pdfOpenFileNumber)
        parsingString2 = PDFfile_ReadItem(pdfFileName, nextOffset2, pdfOpenFileNumber)

        '//  Get the third item - should be the "obj"
        nextOffset3 = PDFfile_FindNextStopPos(pdfFileName, nextOffset2, pdfOpenFileNumber)
        parsingString3 = PDFfile_ReadItem(pdfFileName, nextOffset3, pdfOpenFileNumber)

        '//  Now we should be at the beginning of the data
        boolIntext = False
        isReference = False
        If pvtResourceLevel = 0 Then
            firstOffset = 0
        Else
            ' Nested calls continue after the entries the caller has already collected.
            firstOffset = reqResCount
        End If

        '//  Loop thru the resources looking for "R"eferences
        Do
            currentOffset = nextOffset
            nextOffset = nextOffset2
            nextOffset2 = nextOffset3

            parsingString = parsingString1
            parsingString1 = parsingString2
            parsingString2 = parsingString3

            '//  NextOffset3 = Offset to the NEXT WORD
            nextOffset3 = PDFfile_FindNextStopPos(pdfFileName, nextOffset3, pdfOpenFileNumber)
            '//  ParsingString3 = The NEXT WORD
            parsingString3 = PDFfile_ReadItem(pdfFileName, nextOffset3, pdfOpenFileNumber)

            If StrComp(parsingString3, "stream", CompareMethod.Text) = 0 Then
                '//  This is the end of the header - no more useful information
                If boolIntext = False Then
                    isReference = True

                    ' The header ends at stream, so the stream body is never scanned for
                    ' references.
                    Exit Do
                End If

            ElseIf parsingString3 = "R" Then
                ' The window reads "key ID gen R", so parsingString is the key; e.g. "/Font 5 0 R"
                ' gives ID 5, gen 0. /Parent, /Last and /Prev are passed over so the walk does not
                ' climb back up a tree or back along a linked chain. References inside a
                ' parenthesised string are ignored.
                If boolIntext = False And Not StrComp(parsingString, "/Parent", CompareMethod.Text) = 0 And Not StrComp(parsingString, "/Last", CompareMethod.Text) = 0 And Not StrComp(parsingString, "/Prev", CompareMethod.Text) = 0 Then
                    '//  A reference is found
                    If firstOffset > tempreqResCount Then
                        '  need to allocate more space in the output array objects
                        tempreqResCount = tempreqResCount + 100
                        ' Grows by 100 slots each time the next index passes the upper bound, e.g.
                        ' from 501 to 601 slots.
                        ReDim Preserve reqResIDs(tempreqResCount)
                        ReDim Preserve reqResGens(tempreqResCount)
                    End If
                    If firstOffset <= tempreqResCount Then
                        refID = Val(parsingString1)
                        refGen = Val(parsingString2)


                        '//  Loop thru the array to see if it has already been added - else Exit
                        '//      NOTE:  This function just gets a list of unique resource ids/gens.
                        For i = 0 To firstOffset - 1
                            If reqResIDs(i) = refID Then
                                If reqResGens(i) = refGen Then
                                    '  This resource is already in the list
                                    GoTo PDFgetResourceRequirements_NextResource
                                End If
                            End If
                        Next i

                        '//  Add this Resource to the Output List
                        reqResIDs(firstOffset) = refID
                        reqResGens(firstOffset) = refGen
                        firstOffset += 1

                        If GetSubRequirements Then
                            '//
                            '//  Add subresource requirements if necessary
                            Dim pdfResourceItem As PDFResource
                            pdfResourceItem = PDFread_FindResource(pdfFileName, refID, refGen, pdfOpenFileNumber)

                            subResOffset = pdfResourceItem.resOffset

                            ' Passing firstOffset as reqResCount lets the nested call append to
                            ' the same arrays and hand back the new count ByRef. When it returns,
                            ' firstOffset already counts everything the sub-object pulled in.
                            goodSubRes = PDFread_GetResourceRequirements(pdfFileName, subResOffset, reqResIDs, reqResGens, firstOffset, pdfOpenFileNumber, GetSubRequirements, pvtResourceLevel + 1)
                            ' The nested call trims the shared arrays to its own count before
                            ' returning. The capacity must be reread here, or the next add would
                            ' index past the end.
                            tempreqResCount = UBound(reqResIDs)
                        End If
                    End If
                End If
PDFgetResourceRequirements_NextResource:
            ElseIf parsingString3 = "(" Then
                '//  Starting a Text String
                boolIntext = True
            ElseIf parsingString3 = ")" Then
                '//  Ending a Text String
                boolIntext = False
            ElseIf parsingString3 = "%" Then
                '//  If we have come to to a Comment, then read until the next linefeed
                If boolIntext = False Then
                    '//  Starting a Comment - Find the next Linefeed
                    nextOffset3 = PDFfile_FindNextEOLpos(pdfFileName, nextOffset3, pdfOpenFileNumber)
                    nextOffset3 = PDFfile_FindNextStopPos(pdfFileName, nextOffset3, pdfOpenFileNumber)
                End If
            ElseIf StrComp(parsingString3, "endobj", CompareMethod.Text) = 0 Then
                '//  This is the end of the header - no more useful information
                If boolIntext = False Then
                    Exit Do
                End If
            End If

            loopCount += 1
            If loopCount > 1000 Then
                System.Windows.Forms.Application.DoEvents()
                loopCount = 0
            End If

        Loop Until nextOffset3 < 1
        '//
        '//  Close the data file
        If firstOffset = 0 Then
            '//  No requirements found
            ReDim reqResIDs(0)
            ReDim reqResGens(0)
            If openFileNumber < 1 Then
                Call FileNum_Close(pdfOpenFileNumber)
            End If
            ' With no references the arrays keep one unused slot and the count is 0; go by
            ' reqResCount, not UBound.
            reqResCount = firstOffset
            PDFread_GetResourceRequirements = True
            Exit Function
        End If
        '//  No error, so truncate the list
        ReDim Preserve reqResIDs(firstOffset - 1)
        ' Trims spare capacity so UBound is reqResCount - 1 on return; a caller higher in the
        ' recursion relies on this when it rereads UBound.
        ReDim Preserve reqResGens(firstOffset - 1)

        If openFileNumber < 1 Then
            Call FileNum_Close(pdfOpenFileNumber)
        End If
        reqResCount = firstOffset
        PDFread_GetResourceRequirements = True
        Exit Function
' Only the allocation and the file open are trapped; errors later in the scan go to the caller. A
' file number passed in by the caller stays open.
PDFread_GetResourceRequirements_Exit:
        '// error trap - if we have a problem getting requirements
        If openFileNumber < 1 Then
            Call FileNum_Close(pdfOpenFileNumber)
        End If
        PDFread_GetResourceRequirements = False
    End Function

    ''' <summary>
    ''' Returns the single token after "ID gen obj", or for an array the raw file text of its
    ''' elements.
    ''' </summary>
    Public Function PDFread_GetResourceValue(ByVal pdfFileName As String, ByVal pdfResOffset As Long, Optional ByVal openFileNumber As Integer = -1) As String
        Dim pdfOpenFileNumber As Integer
        Dim boolIntext As Boolean
        Dim ChkOffset As Long
        Dim parsingString As String
        Dim resultString As String
        Dim stringLen As Long

        '//  Open the source file
        If openFileNumber < 1 Then
            Call FileNum_OpenBINARY_ReadOnly(pdfFileName, pdfOpenFileNumber)
        Else
            pdfOpenFileNumber = openFileNumber
        End If


        resultString = ""


        '//  Skip the objID, the gen and the "obj" marker
        ChkOffset = pdfResOffset
        ChkOffset = PDFfile_FindNextStopPos(pdfFileName, ChkOffset, pdfOpenFileNumber)
        ChkOffset = PDFfile_FindNextStopPos(pdfFileName, ChkOffset, pdfOpenFileNumber)
        ChkOffset = PDFfile_FindNextStopPos(pdfFileName, ChkOffset, pdfOpenFileNumber)
        parsingString = PDFfile_ReadItem(pdfFileName, ChkOffset, pdfOpenFileNumber)
        boolIntext = False
        If parsingString = "[" Then
            '//  It's an array so we have to read the first part of the array
            ChkOffset = PDFfile_FindNextStopPos(pdfFileName, ChkOffset, pdfOpenFileNumber)
            ' Start of the first element; the raw text is read back from here so the array's
            ' original spacing is kept.
            stringLen = ChkOffset
            Do
                resultString = PDFfile_ReadItem(pdfFileName, ChkOffset, pdfOpenFileNumber)
                ' A "]" inside a parenthesised string does not end the array.
                If resultString = "]" And Not boolIntext Then Exit Do
                parsingString = parsingString & " " & resultString
                If resultString = "(" Then boolIntext = True
                If resultString = ")" And boolIntext Then boolIntext = False
                ChkOffset = PDFfile_FindNextStopPos(pdfFileName, ChkOffset, pdfOpenFileNumber)
            Loop Until ChkOffset < 1
            ' The span runs from the first element through the closing bracket token; e.g. first
            ' element at 101 and "]" at 106 give 106 - 101 + 1 = 6 characters. An array left open
            ' at the end of the file keeps the items read.
            If ChkOffset > 0 Then
                parsingString = New String(" "c, ChkOffset - stringLen + Len(resultString))
                Call FileNum_Binary_GetString(pdfOpenFileNumber, stringLen, -1, parsingString)
            End If
        End If

        PDFread_GetResourceValue = parsingString

        '//  Close the source file
        If openFileNumber < 1 Then
            Call FileNum_Close(pdfOpenFileNumber)
        End If

    End Function

End Class
