Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO

Partial Friend Class clsPDF


#Region "    PDF reading - Declares & Private vars"

    'resource readahead variables
    Private PDFread_RES_CurrentFN As String
#End Region

#Region "    PDF reading - Resource private structure/array"
    ''' <summary>
    ''' Cached byte length that goes with PDFread_RES_CurrentFN. Both scanners below use it instead
    ''' of asking the open handle for its size, but only when the requested file name matches that
    ''' one (compared case-insensitively), so it must be kept in step with the name.
    ''' </summary>
    Private PDFread_RES_CurrentFLen As Long
#End Region

#Region "    PDF writing - Private vars"
    ''' <summary>
    ''' Guards the recursion in PDFread_GetPagetreeInfo. A /Pages node's offset is added before
    ''' descending into it and removed in a Finally block afterwards. A kid that points back to a
    ''' node still being walked makes HashSet.Add return False and is skipped instead of recursing
    ''' without end.
    ''' </summary>
    Private PDFread_PagetreeWalkOffsets As New System.Collections.Generic.HashSet(Of Long) 'offsets of page tree nodes currently being walked

#End Region

#Region "    DCT declarations"
#End Region


#Region "   PDFfile_FindNextStopPos - static variables for optimization"
    ''' <summary>
    ''' Memory of the previous PDFfile_FindNextStopPos call: the file name, the position it
    ''' returned, the buffer it read, the index where scanning stopped and the file position of the
    ''' buffer's first byte. When the next call starts at exactly the returned position in the same
    ''' file, scanning resumes inside this buffer instead of reading the file again, which is the
    ''' usual case when tokens are read one after another.
    ''' </summary>
    Private fns_PrevFN As String
    Private fns_PrevPos As Long
    ''' <summary>
    ''' Shared read buffer, sized to the chunk size or smaller for the last chunk of the file, and
    ''' kept between calls for the resume path.
    ''' </summary>
    Private fns_PrevBufr() As Byte
    ''' <summary>
    ''' Index in fns_PrevBufr where the last scan stopped, or the chunk size when the loop ran to
    ''' the end of the buffer.
    ''' </summary>
    Private fns_PrevBufrPos As Integer
    ''' <summary>
    ''' File position of fns_PrevBufr(0); when the stop was found inside the buffer, adding
    ''' fns_PrevBufrPos to it gives back the returned stop position.
    ''' </summary>
    Private fns_PrevBufrOffset As Long
#End Region


#Region "    PDF file reading function"
    ''' <summary>
    ''' Writes an in-memory CCITT Group 4 image (K -1) as a 1-bit image mask XObject and registers
    ''' it under pdfImageID. It refuses empty data, a call while a page content stream is open, and
    ''' an ID already in use; an open form XObject is closed first. If the original name was already
    ''' written, only another ID mapping to the existing object is added and nothing goes into the
    ''' file.
    ''' </summary>
    Public Function PDFwrite_AddRes_ImageDataS_Group4(ByVal pdfFileName As String, ByRef imgData As String, ByVal imgDataLen As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean

        If imgDataLen < 1 Then
            Return False
        End If
        Dim thisResObjId As Integer
        Dim thisResObjGen As Integer
        Dim thisResOrigName As String
        Dim thisResObjStr As String
        Dim thisResObjOff As Long
        If PDFwrite_PageStreamStartOffset > 0 Then
            'wrong resource would break PDF
            Return False
        End If
        If PDFwrite_FormStreamStartOffset > 0 Then
            PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)
        End If

        If PDFwrite_IsResourceIDTaken(pdfImageID) Then
            Return False
        End If

        ' The object number is read from PDFwrite_NextID, but the counter is only advanced after
        ' the object is written, so the alias branch leaves it unchanged.
        thisResObjId = PDFwrite_NextID
        thisResObjGen = 0
        thisResOrigName = pdfImageID
        If PDFwrite_IsResourceOriginalNameTaken(thisResOrigName) Then
            ' image has been processed already - only add another name for it
            Dim resMap As pdfResourceIDMap
            ' Fetches the object number, generation and offset of the earlier copy so the new ID
            ' points at the same object.
            resMap = PDFwrite_GetResourceIDMapFromOriginalName(thisResOrigName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            PDFwrite_AddImageResToArray(resMap.resObjID, resMap.resObjGen, resMap.resObjOffset, pdfImageID, thisResOrigName)
            Return True

        End If ' imgRes is taken

        ' Columns and Width both carry imgWidth, and /Length must match the length of the data
        ' written from imgData, which the caller passes as imgDataLen. For example, a 1728 x 2200
        ' page gives "/DecodeParms <</K -1 /Columns 1728>>", "/Width 1728" and "/Height 2200".
        thisResObjStr = thisResObjId & " " & thisResObjGen & " obj" & vbLf & "<</Type /XObject" & vbLf & "/Subtype /Image" & vbLf & "/ImageMask true" & vbLf & "/Filter /CCITTFaxDecode" & vbLf & "/DecodeParms <</K -1 /Columns " & imgWidth & ">>" & vbLf & "/BitsPerComponent 1" & vbLf & "/Width " & imgWidth & vbLf & "/Height " & imgHeight & vbLf & "/Length " & imgDataLen & ">>" & vbLf & "stream" & vbLf
        ' The object is appended next, so its offset is recorded as the position just past the
        ' current end of the file.
        thisResObjOff = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        Dim writeOK As Boolean
        writeOK = PDFwrite_AddResToArray(pdfFileName, thisResObjId, thisResObjGen, pdfFileName, thisResObjOff, "/XObject")
        writeOK = PDFwrite_AddImageResToArray(thisResObjId, thisResObjGen, thisResObjOff, pdfImageID, thisResOrigName)
        ' writeOK is assigned afresh here, so the returned value reflects the three writes only.
        ' And evaluates both sides, so every write is still attempted after an earlier one fails.
        writeOK = PDFwrite_WriteString(pdfFileName, thisResObjStr, pdfOpenFileNumber)
        writeOK = writeOK And PDFwrite_WriteString(pdfFileName, imgData, pdfOpenFileNumber)
        writeOK = writeOK And PDFwrite_WriteString(pdfFileName, vbLf & "endstream" & vbLf & "endobj" & vbLf, pdfOpenFileNumber)

        ' Advanced whether or not the writes succeeded, so a failed write still uses up the
        ' number.
        PDFwrite_NextID = PDFwrite_NextID + 1
        Return writeOK

    End Function

    ''' <summary>
    ''' Copies PackBits-compressed TIFF strips straight from the TIFF file into a RunLengthDecode
    ''' grayscale image XObject without decoding them, since PDF's run-length filter reads the
    ''' PackBits format. It returns False while a page content stream is open, for a taken ID, or
    ''' when the strip sizes add up to no bytes. An open form XObject is closed first.
    ''' </summary>
    Public Function PDFwrite_AddRes_Tiff_PackBits(ByVal pdfFileName As String, ByVal tifFileName As String, ByVal tifWidth As Integer, ByVal tifHeight As Integer, ByRef tifChunkOffsetArray() As Integer, ByRef tifChunkSizeArray() As Integer, ByVal tifChunkCount As Integer, ByVal tifBitsPerPixel As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean

        Dim thisResObjId As Integer
        Dim thisResObjGen As Integer
        Dim thisResOrigName As String
        Dim thisResObjStr As String
        Dim thisResObjOff As Long
        If PDFwrite_PageStreamStartOffset > 0 Then
            'wrong resource would break PDF
            Return False
        End If
        If PDFwrite_FormStreamStartOffset > 0 Then
            PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)
        End If

        thisResObjId = PDFwrite_NextID
        thisResObjGen = 0
        If PDFwrite_IsResourceIDTaken(pdfImageID) Then
            Return False
        End If

        ' The original name is the TIFF path joined with the first strip offset; "scan.tif" and 8
        ' give "scan.tif8". The same strips of the same file therefore map to one object however
        ' many IDs ask for them.
        thisResOrigName = tifFileName & tifChunkOffsetArray(0)
        If PDFwrite_IsResourceOriginalNameTaken(thisResOrigName) Then
            ' image has been processed already - only add another name for it
            Dim resMap As pdfResourceIDMap
            resMap = PDFwrite_GetResourceIDMapFromOriginalName(thisResOrigName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            PDFwrite_AddImageResToArray(resMap.resObjID, resMap.resObjGen, resMap.resObjOffset, pdfImageID, thisResOrigName)
            Return True
        End If ' imgRes is taken

        Dim chunkLen As Integer
        Dim j As Integer
        ' Sums at most tifChunkCount sizes and never past the array end. With a size array bounded
        ' at 9 and tifChunkCount 4, indices 0 to 3 make up /Length.
        Dim tmpChunkMaxIndex As Integer = ArrayL_GetUBound(tifChunkSizeArray)
        If tmpChunkMaxIndex > tifChunkCount - 1 Then tmpChunkMaxIndex = tifChunkCount - 1

        ' find full strip data length
        chunkLen = 0
        For j = 0 To tmpChunkMaxIndex
            chunkLen = chunkLen + tifChunkSizeArray(j)
        Next j
        ' Nothing has been registered or written yet, so a zero total leaves the file and
        ' PDFwrite_NextID untouched.
        If chunkLen < 1 Then
            Return False
        End If

        thisResObjStr = thisResObjId & " " & thisResObjGen & " obj" & vbLf & "<</Type /XObject" & vbLf & "/Subtype /Image" & vbLf & "/Filter /RunLengthDecode" & vbLf & "/BitsPerComponent " & tifBitsPerPixel & vbLf & "/ColorSpace /DeviceGray" & vbLf & "/Width " & tifWidth & vbLf & "/Height " & tifHeight & vbLf & "/Length " & chunkLen & ">>" & vbLf & "stream" & vbLf
        thisResObjOff = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        Dim writeOK As Boolean
        writeOK = PDFwrite_AddResToArray(pdfFileName, thisResObjId, thisResObjGen, pdfFileName, thisResObjOff, "/XObject")
        writeOK = PDFwrite_AddImageResToArray(thisResObjId, thisResObjGen, thisResObjOff, pdfImageID, thisResOrigName)
        writeOK = PDFwrite_WriteString(pdfFileName, thisResObjStr, pdfOpenFileNumber)
        ' Copies each strip's bytes in order. This loop indexes both arrays up to tifChunkCount -
        ' 1 without the clamp used for the length, so both arrays must hold that many entries and
        ' the sizes must add up to the /Length written above.
        For j = 0 To tifChunkCount - 1
            writeOK = writeOK And PDFwrite_WriteBytesFromFile(pdfFileName, tifFileName, tifChunkOffsetArray(j), tifChunkSizeArray(j), pdfOpenFileNumber, -1)
        Next j
        writeOK = writeOK And PDFwrite_WriteString(pdfFileName, vbLf & "endstream" & vbLf & "endobj" & vbLf, pdfOpenFileNumber)

        PDFwrite_NextID = PDFwrite_NextID + 1
        Return writeOK

    End Function

    ''' <summary>
    ''' Returns the file position of the first CR or LF after currPos, or -1 when there is none or
    ''' currPos is already at the last byte or beyond. It reads 4000 bytes at a time from currPos +
    ''' 1. It yields to the message loop about every 12000 bytes, since the counter first passes
    ''' 10000 after the third chunk and is then reset.
    ''' </summary>
    Private Function PDFfile_FindNextEOLpos(ByVal pdfFileName As String, ByVal currPos As Long, ByVal openFileNumber As Integer) As Long

        Dim openedFileNum As Integer
        openedFileNum = openFileNumber

        Dim fileLen As Long
        ' The stored length is used when the name matches the cached resource file; otherwise the
        ' size comes from the handle, so openFileNumber must already be open.
        If (VB.StrComp(PDFread_RES_CurrentFN, pdfFileName, CompareMethod.Text) = 0) Then
            fileLen = PDFread_RES_CurrentFLen
        Else
            fileLen = FileNum_GetFileSize(openedFileNum)
        End If


        Dim loopPos As Long

        loopPos = currPos + 1
        ' chunk size for loop
        Dim chunkSize As Integer

        ' at least one char buffer (character code)
        Dim charByte As Integer
        Dim charBufr() As Byte
        Dim j As Integer

        ' no chunk loop
        Dim noChunkLoopCount As Integer
        Dim noChunkLoopMaxCount As Integer
        Dim timeoutCount As Integer

        If loopPos > fileLen Then
            PDFfile_FindNextEOLpos = -1
            Exit Function
        End If

        chunkSize = 4000
        noChunkLoopMaxCount = 10000
        noChunkLoopCount = 0 'reset chunk counter
        timeoutCount = 0

        ReDim charBufr(chunkSize - 1)

PDFread_ParseChunk_01:

        ' Positions of bytes in charBufr are loopPos plus their index.
        FileNum_Binary_GetBytes(openedFileNum, loopPos, -1, charBufr)

        For j = 0 To chunkSize - 1
            charByte = charBufr(j)
            If charByte = 10 Or charByte = 13 Then
                ' Turns the buffer index back into a file position; with loopPos 101 and a LF at
                ' index 5 the result is 106.
                PDFfile_FindNextEOLpos = loopPos + j
                Exit Function
            End If

        Next j

        noChunkLoopCount = noChunkLoopCount + 1

        ' inc. file pos for next chunk
        loopPos = loopPos + chunkSize

        ' pervent eternal loop - exit condition for re-loop
        timeoutCount = timeoutCount + chunkSize

        ' check for timeout
        If timeoutCount > noChunkLoopMaxCount Then
            timeoutCount = 0
            Application.DoEvents()
        End If

        ' Loops while the next chunk still starts inside the file.
        If loopPos <= fileLen Then GoTo PDFread_ParseChunk_01

        ' no line break up to the end of the file
        PDFfile_FindNextEOLpos = -1

    End Function

    ''' <summary>
    ''' Tokenizer step used by every reader below. Given the first byte of the current token, it
    ''' returns where the next token starts: the first delimiter after currPos, or the first
    ''' non-white, non-delimiter byte after white space. With the usual PDF white-space and
    ''' delimiter sets, "12 0 obj" starting at the "1" at position 1 notes the space at 3 and
    ''' returns 4. Starting at the first "/" of "/Type /Page", it returns the second "/". When
    ''' nothing follows it returns -1.
    ''' </summary>
    Public Function PDFfile_FindNextStopPos(ByVal pdfFileName As String, ByVal currPos As Long, ByVal openFileNumber As Integer) As Long

        Dim openedFileNum As Integer
        openedFileNum = openFileNumber

        Dim fileLen As Long
        If (VB.StrComp(PDFread_RES_CurrentFN, pdfFileName, CompareMethod.Text) = 0) Then
            fileLen = PDFread_RES_CurrentFLen
        Else
            fileLen = FileNum_GetFileSize(openedFileNum)
        End If

        Dim loopPos As Long

        loopPos = currPos + 1
        ' chunk size for loop
        Dim chunkSize As Integer

        ' at least one char buffer (character code)
        Dim testByte As Byte
        Dim charByte As Byte
        Dim j As Integer

        ' no chunk loop
        Dim noChunkLoopCount As Integer
        Dim noChunkLoopMaxCount As Integer
        Dim timeoutCount As Integer

        ' white space last char
        Dim wspLastChar As Integer
        Dim wspLastCharPos As Long

        If loopPos > fileLen Then
            PDFfile_FindNextStopPos = -1
            Exit Function
        End If


        PDFread_InitConstants()


        chunkSize = 4000
        noChunkLoopMaxCount = 10000
        noChunkLoopCount = 0 'reset chunk counter
        timeoutCount = 0


        ' Stays -1 unless a stop is found or white space was seen before the end of the file.
        PDFfile_FindNextStopPos = -1

        wspLastChar = -1
        wspLastCharPos = -1


        ' check for delimiter or terminating white space if last char was white space
        FileNum_Binary_GetByte(openedFileNum, currPos, testByte)
        ' For a token starting with "<" or ">", the next byte is read as well. If it is the same
        ' bracket ("<<" or ">>"), the scan later starts one byte further so both brackets form one
        ' token. Otherwise charByte keeps its default of 0.
        If testByte = CByte(60) Or testByte = CByte(62) Then
            FileNum_Binary_GetByte(openedFileNum, currPos + 1, charByte)
        End If

        ' A delimiter other than "%" and "/" is a token by itself, so it is treated like preceding
        ' white space; "[1" starting at "[" returns the position of "1". A "/" or "%" instead
        ' begins a token that runs on to the next white space or delimiter.
        If PDFread_DelimiterChars(testByte) And Not testByte = CByte(37) And Not testByte = CByte(47) Then
            wspLastChar = CInt(testByte)
        End If


        ' reserve mem for charBufr and one byte before for unproc last char
        Dim charBufrStart As Integer
        charBufrStart = 0
        ' Resume path: when this call starts where the previous call stopped in the same file,
        ' loopPos and the start index are restored from the saved buffer. No bytes are read, and
        ' scanning begins one byte past the previous stop.
        If currPos = fns_PrevPos AndAlso VB.StrComp(pdfFileName, fns_PrevFN, CompareMethod.Text) = 0 Then
            loopPos = fns_PrevBufrOffset
            charBufrStart = fns_PrevBufrPos + 1
            If charByte = testByte Then
                ' only increase of EOF has been reached - the byte at position currPos is still unproc
                charBufrStart = charBufrStart + 1
            End If
            GoTo PDFread_ParseChunk_02
        End If
        If charByte = testByte Then
            ' only increase of EOF has been reached - the byte at position currPos is still unproc
            charBufrStart = charBufrStart + 1
        End If

        ' Fresh buffer for a normal start; the resume path jumps past this so the saved buffer
        ' survives.
        ReDim fns_PrevBufr(chunkSize - 1)

PDFread_ParseChunk_01:
        ' Positions run from 1 to fileLen, so the last chunk is cut to what remains. With fileLen
        ' 10000 and loopPos 8001 the chunk becomes 2000 bytes and the buffer is resized to match;
        ' a size below 1 means loopPos is past the end.
        If chunkSize + loopPos > fileLen Then
            chunkSize = fileLen - loopPos + 1
            If chunkSize < 1 Then
                ' end of file reached
                ' terminating newline
                GoTo PDFread_ParseChunk_Stop
            End If
            ReDim fns_PrevBufr(chunkSize - 1)
        End If
        ' binary reads must be performed in chunks of max. 4K
        FileNum_Binary_GetBytes(openedFileNum, loopPos, -1, fns_PrevBufr)

PDFread_ParseChunk_02:
        ' Repeated here because the resume path enters below the first check.
        If chunkSize + loopPos > fileLen Then
            chunkSize = fileLen - loopPos + 1
            If chunkSize < 1 Then
                ' end of file reached
                ' terminating newline
                GoTo PDFread_ParseChunk_Stop
            End If
        End If
        For j = charBufrStart To chunkSize - 1

            ' White space only marks that the current token has ended; its file position is kept
            ' for the end-of-file case below.
            If PDFread_SpaceChars(fns_PrevBufr(j)) Then
                wspLastChar = fns_PrevBufr(j)
                wspLastCharPos = loopPos + j
            Else
                ' A delimiter always starts a new token, with or without white space before it, so
                ' its own position is the result.
                If PDFread_DelimiterChars(fns_PrevBufr(j)) Then
                    'stop pos is the char AFTER whitespace OR actual delim. char
                    'terminating newline
                    PDFfile_FindNextStopPos = loopPos + j
                    GoTo PDFread_ParseChunk_Stop
                End If
                ' es besteht kein Wspace und kein actDelimChar
                If wspLastChar <> -1 Then
                    'terminating newline
                    PDFfile_FindNextStopPos = loopPos + j
                    GoTo PDFread_ParseChunk_Stop
                End If
            End If

        Next j
        'terminating newline

        loopPos = loopPos + chunkSize

        noChunkLoopCount = noChunkLoopCount + 1

        ' Only the first chunk of a call can start part-way into the buffer.
        charBufrStart = 0

        ' pervent eternal loop - exit condition for re-loop
        timeoutCount = timeoutCount + chunkSize

        ' check for timeout
        If timeoutCount > noChunkLoopMaxCount Then
            timeoutCount = 0
            Application.DoEvents()
        End If

        If loopPos <= fileLen Then GoTo PDFread_ParseChunk_01

PDFread_ParseChunk_Stop:
        If openFileNumber < 1 Then
            FileNum_Close(openedFileNum)
        End If

        ' At the end of the file with no stop found, the last white-space position is returned if
        ' one was seen. If only a starting delimiter was seen, wspLastCharPos is still -1 and so
        ' is the result.
        If PDFfile_FindNextStopPos = -1 Then
            If wspLastChar <> -1 Then
                ' end of data is terminating space char or delimiter posiion, kept as a file
                ' position because loopPos has moved past its chunk by now
                PDFfile_FindNextStopPos = wspLastCharPos
            End If
        End If

        ' Saves the state for the resume path. After a stop inside the buffer, j is its index and
        ' loopPos is the buffer start; after a full pass, j equals the chunk size and loopPos has
        ' already moved on.
        fns_PrevFN = pdfFileName
        fns_PrevPos = PDFfile_FindNextStopPos
        fns_PrevBufrPos = j
        fns_PrevBufrOffset = loopPos

    End Function

    ''' <summary>
    ''' Reads the three tokens at pdfResOffset and accepts them as an object header only when the
    ''' third is "obj" in any case. "12 0 obj" yields objID 12, objGen 0 and True; anything else
    ''' sets both to -1 and returns False. A read-only handle is opened and closed here only when
    ''' none is passed in.
    ''' </summary>
    Public Function PDFfile_GetResourceInfoFromOffset(ByVal pdfFileName As String, ByVal pdfResOffset As Long, ByRef objID As Integer, ByRef objGen As Integer, Optional ByVal openFileNumber As Integer = -1) As Boolean
        Dim binOpen As Integer
        If openFileNumber < 1 Then
            'open file
            FileNum_OpenBINARY_ReadOnly(pdfFileName, binOpen)
        Else
            binOpen = openFileNumber
        End If
        Dim tmpPos As Long
        Dim tmpStr As String
        Dim tmpObjID As String, tmpObjGen As String
        tmpPos = pdfResOffset
        ' The first token starts at the offset itself; each later one starts where
        ' PDFfile_FindNextStopPos says the previous one ends.
        tmpObjID = PDFfile_ReadItem(pdfFileName, tmpPos, binOpen)

        tmpPos = PDFfile_FindNextStopPos(pdfFileName, tmpPos, binOpen)
        tmpObjGen = PDFfile_ReadItem(pdfFileName, tmpPos, binOpen)

        tmpPos = PDFfile_FindNextStopPos(pdfFileName, tmpPos, binOpen)
        tmpStr = PDFfile_ReadItem(pdfFileName, tmpPos, binOpen)


        If VB.StrComp(tmpStr, "obj", CompareMethod.Text) = 0 Then
            objID = Val(tmpObjID)
            objGen = Val(tmpObjGen)
            PDFfile_GetResourceInfoFromOffset = True
        Else
            objID = -1
            objGen = -1
            PDFfile_GetResourceInfoFromOffset = False
        End If
        If openFileNumber < 1 Then
            ' close file only if file has been opened here
            FileNum_Close(binOpen)
        End If

    End Function

    ''' <summary>
    ''' Returns the raw text of the token at itemPos: the bytes up to the one before the next stop
    ''' position, with trailing NUL, tab, LF, FF, CR and space removed. In "12 0 obj" with itemPos
    ''' on "1", the stop is at "0", and the three bytes "12 " trim to "12". A file opened here is
    ''' closed before returning.
    ''' </summary>
    Public Function PDFfile_ReadItem(ByVal pdfFileName As String, ByVal itemPos As Long, Optional ByVal openFileNumber As Integer = -1) As String
        Dim openedFileNum As Integer
        Dim tmpAsc As Integer

        Dim itmcp As Long
        itmcp = itemPos

        If openFileNumber < 1 Then
            ' The error handler covers only opening the file; a failed open returns "".
            On Error GoTo PDFread_ReadItem_ERR
            ' open file only if it has not yet been opened
            FileNum_OpenBINARY_ReadOnly(pdfFileName, openedFileNum)
            On Error GoTo 0
        Else
            openedFileNum = openFileNumber
        End If

        Dim startOff As Long
PDFfile_ReadItem_01:

        startOff = PDFfile_FindNextStopPos(pdfFileName, itemPos, openedFileNum)
        If startOff = itmcp Then
            itmcp = itmcp + 1
            GoTo PDFfile_ReadItem_01
        End If
        ' A stop before the token start, including -1 when nothing follows, gives an empty result,
        ' so a token with nothing after it reads as "".
        If startOff < itmcp Then
            If openFileNumber < 1 Then
                'close file only if it has not yet been opened before
                FileNum_Close(openedFileNum)
            End If
            PDFfile_ReadItem = ""
            Exit Function
        End If

        Dim chunkStr As String
        ' Space sizes the string to startOff - itmcp bytes, for example 3 for itmcp 100 and
        ' startOff 103, and the read fills it from positions 100 to 102.
        chunkStr = Space(startOff - 1 - itmcp + 1)
        FileNum_Binary_GetString(openedFileNum, itmcp, -1, chunkStr)
        If openFileNumber < 1 Then
            'close file only if it has not yet been opened before
            FileNum_Close(openedFileNum)
        End If

        Dim j As Integer
        'trailing spaces
        For j = VB.Len(chunkStr) To 1 Step -1
            tmpAsc = Asc(VB.Mid(chunkStr, j, 1))
            If Not tmpAsc = 0 And Not tmpAsc = 9 And Not tmpAsc = 10 And Not tmpAsc = 12 And Not tmpAsc = 13 And Not tmpAsc = 32 Then
                chunkStr = VB.Left(chunkStr, j)
                Exit For
            End If
        Next j


        PDFfile_ReadItem = chunkStr
        Exit Function
PDFread_ReadItem_ERR:
        PDFfile_ReadItem = ""
        Exit Function

    End Function

    ''' <summary>
    ''' Lists the simple (non-CID) fonts of a file after loading its resources into
    ''' PDFread_RES_Array. An entry is added with its name and offset when its type is /Font in any
    ''' case, its /Subtype lacks "CIDFontType", and its resolved name is not empty. Both arrays end
    ''' sized to exactly pdfFontCount entries, or one empty slot when the count is 0, and the
    ''' function always returns True.
    ''' </summary>
    Public Function PDFread_GetFileFontArray(ByVal pdfFileName As String, ByRef pdfFontNameArray() As String, ByRef pdfFontOffsetArray() As Long, ByRef pdfFontCount As Integer, Optional ByVal openFileNumber As Integer = -1) As Boolean

        ' walk through resources
        PDFread_LoadFileResources(pdfFileName, openFileNumber)

        Dim pdfFontName As String
        Dim pdfFontSubtype As String

        ' resource counters
        Dim i As Integer

        Dim MAX_COUNT As Integer
        MAX_COUNT = 10

        ' The arrays start with 11 slots (0 to 10) and grow by 10 when needed.
        ReDim pdfFontNameArray(MAX_COUNT)
        ReDim pdfFontOffsetArray(MAX_COUNT)
        pdfFontCount = 0

        For i = 0 To PDFread_RES_Count - 1

            If VB.StrComp(PDFread_RES_Array(i).resType, "/font", CompareMethod.Text) = 0 Then

                ' Each resource is read by its own stored file name, not pdfFileName.
                pdfFontSubtype = PDFread_GetFontInfo_Subtype(PDFread_RES_Array(i).resFileName, PDFread_RES_Array(i).resOffset, openFileNumber)
                If VB.InStr(1, pdfFontSubtype, "CIDFontType", CompareMethod.Text) = 0 Then

                    ' font is no CID - find font name
                    pdfFontName = PDFread_GetFontInfo_FontName(PDFread_RES_Array(i).resFileName, PDFread_RES_Array(i).resOffset, openFileNumber)
                    If VB.Len(pdfFontName) > 0 Then

                        ' Grows only once the count passes the upper bound. The 12th font arrives
                        ' with pdfFontCount 11 > 10, so the bound becomes 20 before index 11 is
                        ' written.
                        If pdfFontCount > MAX_COUNT Then
                            MAX_COUNT = MAX_COUNT + 10
                            ReDim Preserve pdfFontNameArray(MAX_COUNT)
                            ReDim Preserve pdfFontOffsetArray(MAX_COUNT)
                        End If

                        pdfFontNameArray(pdfFontCount) = pdfFontName
                        pdfFontOffsetArray(pdfFontCount) = PDFread_RES_Array(i).resOffset

                        pdfFontCount = pdfFontCount + 1

                    End If

                End If

            End If

        Next i

        If pdfFontCount = 0 Then
            ReDim pdfFontNameArray(0)
            ReDim pdfFontOffsetArray(0)
        Else
            ReDim Preserve pdfFontNameArray(pdfFontCount - 1)
            ReDim Preserve pdfFontOffsetArray(pdfFontCount - 1)
        End If

        PDFread_GetFileFontArray = True


    End Function

    ''' <summary>
    ''' Returns a font name without its leading "/" or subset tag. /BaseFont is read first, but when
    ''' /FontDescriptor holds a reference, that descriptor's /FontName replaces it. A name whose
    ''' eighth character is "+", such as "/ABCDEF+Helvetica", loses its first eight characters;
    ''' otherwise only the first is dropped, so "/Helvetica" also gives "Helvetica".
    ''' </summary>
    Public Function PDFread_GetFontInfo_FontName(ByVal pdfFileName As String, ByVal pdfFontOffset As Long, Optional ByVal openFileNumber As Integer = -1) As String

        Dim i As Integer
        Dim fontDesc As String
        Dim fontDescRadix As Integer
        Dim fontDescIdx As Integer
        Dim fontDescOffset As Long

        PDFread_GetFontInfo_FontName = ""

        PDFread_GetFontInfo_FontName = PDFread_GetResourceItemValue(pdfFileName, pdfFontOffset, "/BaseFont", openFileNumber)
        fontDesc = PDFread_GetResourceItemValue(pdfFileName, pdfFontOffset, "/FontDescriptor", openFileNumber)
        ' A reference value ends in "_R", with the object number before the first "_" and the
        ' generation after it. "12_0_R" gives 12 and 0, which PDFread_FindResource turns into the
        ' descriptor's offset.
        If VB.Right(fontDesc, 2) = "_R" Then
            fontDescRadix = Val(fontDesc)
            i = VB.InStr(1, fontDesc, "_", CompareMethod.Binary)
            fontDescIdx = Val(VB.Mid(fontDesc, i + 1))
            fontDescOffset = PDFread_FindResource(pdfFileName, fontDescRadix, fontDescIdx, openFileNumber).resOffset
            fontDesc = PDFread_GetResourceItemValue(pdfFileName, fontDescOffset, "/FontName", openFileNumber)

            If VB.Mid(fontDesc, 8, 1) = "+" Then
                fontDesc = VB.Mid(fontDesc, 9)
            Else
                fontDesc = VB.Mid(fontDesc, 2)
            End If
            PDFread_GetFontInfo_FontName = fontDesc
        Else

            If VB.Mid(PDFread_GetFontInfo_FontName, 8, 1) = "+" Then
                PDFread_GetFontInfo_FontName = VB.Mid(PDFread_GetFontInfo_FontName, 9)
            Else
                PDFread_GetFontInfo_FontName = VB.Mid(PDFread_GetFontInfo_FontName, 2)
            End If
        End If

    End Function

    ''' <summary>
    ''' Collects every leaf page below a page tree node, in order. It skips tokens up to /Kids and
    ''' reads the kids as number/generation pairs; each /Page is appended, and each /Pages node is
    ''' walked recursively with its pages appended. Reading stops at "]", a lone "/" or "endobj";
    ''' "[" and the "R" after each pair have Val 0 and are passed over. The file gets its own handle
    ''' here and is closed at the end.
    ''' </summary>
    Public Function PDFread_GetPagetreeInfo(ByVal pdfFileName As String, ByVal pdfPagetreeOffset As Long, ByRef pgObjIDs() As Integer, ByRef pgObjGens() As Integer, ByRef pgCount As Integer) As Boolean
        Dim binOpen As Integer
        'open file
        FileNum_OpenBINARY(pdfFileName, binOpen)

        pgCount = 0
        ReDim pgObjIDs(0)
        ReDim pgObjGens(0)

        Dim i As Integer

        Dim tmpPos As Long
        Dim tmpStr As String
        Dim tmpObjID As Integer, tmpObjGen As Integer
        Dim objCount As Integer
        tmpPos = pdfPagetreeOffset
        Do
            tmpPos = PDFfile_FindNextStopPos(pdfFileName, tmpPos, binOpen)
            tmpStr = PDFfile_ReadItem(pdfFileName, tmpPos, binOpen)

        Loop While Not VB.StrComp(tmpStr, "/kids", CompareMethod.Text) = 0
        Dim kidIDs() As Integer
        ReDim kidIDs(0)
        Dim kidGens() As Integer
        ReDim kidGens(0)
        Dim kidCount As Integer
        i = 0
        Do
            tmpPos = PDFfile_FindNextStopPos(pdfFileName, tmpPos, binOpen)
            tmpStr = PDFfile_ReadItem(pdfFileName, tmpPos, binOpen)
            If VB.StrComp(tmpStr, "]", CompareMethod.Binary) = 0 Then
                Exit Do
            End If
            If VB.StrComp(tmpStr, "/", CompareMethod.Binary) = 0 Then
                Exit Do
            End If
            If VB.StrComp(tmpStr, "endobj", CompareMethod.Text) = 0 Then
                Exit Do
            End If
            ' Only a positive number starts a reference; the next token is taken as its
            ' generation.
            If Val(tmpStr) > 0 Then
                tmpObjID = Val(tmpStr)
                tmpPos = PDFfile_FindNextStopPos(pdfFileName, tmpPos, binOpen)
                tmpStr = PDFfile_ReadItem(pdfFileName, tmpPos, binOpen)
                tmpObjGen = Val(tmpStr)

                ' test fr infinity loop
                Dim tmpRS As PDFResource
                tmpRS = PDFread_FindResource(pdfFileName, tmpObjID, tmpObjGen, binOpen)
                If VB.StrComp(tmpRS.resType, "/pages", CompareMethod.Text) = 0 Then
                    ' Skips a /Pages kid that is this node itself or a node still being walked
                    ' further up, so a cyclic tree can't recurse without end. The Finally removes
                    ' the offset again, so the same subtree may still be reached from another
                    ' branch.
                    If tmpRS.resOffset <> pdfPagetreeOffset AndAlso PDFread_PagetreeWalkOffsets.Add(tmpRS.resOffset) Then
                        Try
                            ' The recursive call resets kidIDs, kidGens and kidCount itself, so
                            ' nothing from an earlier /Pages kid carries over.
                            PDFread_GetPagetreeInfo(pdfFileName, tmpRS.resOffset, kidIDs, kidGens, kidCount)
                        Finally
                            PDFread_PagetreeWalkOffsets.Remove(tmpRS.resOffset)
                        End Try
                        ' Sized with one spare slot, so callers must rely on pgCount rather than
                        ' the array length.
                        ReDim Preserve pgObjIDs(pgCount + kidCount)
                        ReDim Preserve pgObjGens(pgCount + kidCount)
                        For objCount = 0 To kidCount - 1
                            pgObjIDs(objCount + pgCount) = kidIDs(objCount)
                            pgObjGens(objCount + pgCount) = kidGens(objCount)
                        Next
                        pgCount = pgCount + kidCount
                    End If

                ElseIf VB.StrComp(tmpRS.resType, "/page", CompareMethod.Text) = 0 Then
                    ReDim Preserve pgObjIDs(pgCount)
                    ReDim Preserve pgObjGens(pgCount)
                    pgObjIDs(pgCount) = tmpObjID
                    pgObjGens(pgCount) = tmpObjGen
                    pgCount = pgCount + 1
                End If

            End If
            i = i + 1
            ' Yields to the message loop after every 2001 tokens.
            If i > 2000 Then
                i = 0
                Application.DoEvents()
            End If

        Loop

        PDFread_GetPagetreeInfo = True

        'close file
        FileNum_Close(binOpen)
    End Function

    ''' <summary>
    ''' Lists only the direct kids of a page tree node as number/generation pairs, without looking
    ''' up their type or descending, so /Pages and /Page children both appear. Token handling and
    ''' stop rules match PDFread_GetPagetreeInfo; the file is opened read-only here and closed at
    ''' the end.
    ''' </summary>
    Public Function PDFread_GetPagetreeKids(ByVal pdfFileName As String, ByVal pdfPagetreeOffset As Long, ByRef pgObjIDs() As Integer, ByRef pgObjGens() As Integer, ByRef pgCount As Integer) As Boolean
        Dim binOpen As Integer
        'open file
        FileNum_OpenBINARY_ReadOnly(pdfFileName, binOpen)

        pgCount = 0
        ReDim pgObjIDs(0)
        ReDim pgObjGens(0)

        Dim i As Integer

        Dim tmpPos As Long
        Dim tmpStr As String
        Dim tmpObjID As Integer, tmpObjGen As Integer
        tmpPos = pdfPagetreeOffset
        Do
            tmpPos = PDFfile_FindNextStopPos(pdfFileName, tmpPos, binOpen)
            tmpStr = PDFfile_ReadItem(pdfFileName, tmpPos, binOpen)

        Loop While Not VB.StrComp(tmpStr, "/kids", CompareMethod.Text) = 0
        i = 0
        Do
            tmpPos = PDFfile_FindNextStopPos(pdfFileName, tmpPos, binOpen)
            tmpStr = PDFfile_ReadItem(pdfFileName, tmpPos, binOpen)
            If VB.StrComp(tmpStr, "]", CompareMethod.Binary) = 0 Then
                Exit Do
            End If
            If VB.StrComp(tmpStr, "/", CompareMethod.Binary) = 0 Then
                Exit Do
            End If
            If VB.StrComp(tmpStr, "endobj", CompareMethod.Text) = 0 Then
                Exit Do
            End If
            If Val(tmpStr) > 0 Then
                tmpObjID = Val(tmpStr)
                tmpPos = PDFfile_FindNextStopPos(pdfFileName, tmpPos, binOpen)
                tmpStr = PDFfile_ReadItem(pdfFileName, tmpPos, binOpen)
                tmpObjGen = Val(tmpStr)

                ReDim Preserve pgObjIDs(pgCount)
                ReDim Preserve pgObjGens(pgCount)
                pgObjIDs(pgCount) = tmpObjID
                pgObjGens(pgCount) = tmpObjGen
                pgCount = pgCount + 1
            End If
            i = i + 1
            If i > 2000 Then
                i = 0
                Application.DoEvents()
            End If

        Loop

        PDFread_GetPagetreeKids = True

        'close file
        FileNum_Close(binOpen)
    End Function

    ''' <summary>
    ''' Reads the /Names array of a name tree node into parallel name, object number and generation
    ''' arrays. It returns False with empty arrays and a zero count when "endobj" comes before
    ''' /Names, and True otherwise.
    ''' </summary>
    Public Function PDFread_GetNamestreeNames(ByVal pdfFileName As String, ByVal pdfNamestreeOffset As Long, ByRef arrayObjNames() As String, ByRef arrayObjIDs() As Integer, ByRef arrayObjGens() As Integer, ByRef arrayObjCount As Integer) As Boolean


        Dim binOpen As Integer
        'open file
        FileNum_OpenBINARY_ReadOnly(pdfFileName, binOpen)

        arrayObjCount = 0
        ReDim arrayObjNames(0)
        ReDim arrayObjIDs(0)
        ReDim arrayObjGens(0)

        Dim i As Integer

        Dim tmpPos As Long
        Dim tmpStr As String
        Dim tmpName As String
        Dim tmpObjID As Integer, tmpObjGen As Integer
        tmpPos = pdfNamestreeOffset
        Do
            tmpPos = PDFfile_FindNextStopPos(pdfFileName, tmpPos, binOpen)
            tmpStr = PDFfile_ReadItem(pdfFileName, tmpPos, binOpen)
            ' Stops the search at the end of the object, so a node without /Names doesn't run on
            ' into the next object.
            If tmpStr = "endobj" Then
                Exit Do
            End If

        Loop While Not VB.StrComp(tmpStr, "/Names", CompareMethod.Text) = 0
        If tmpStr = "endobj" Then
            ' end of array reached
            ' close file
            FileNum_Close(binOpen)
            PDFread_GetNamestreeNames = False
            Exit Function
        End If
        i = 0
        Do
            tmpPos = PDFfile_FindNextStopPos(pdfFileName, tmpPos, binOpen)
            tmpStr = PDFfile_ReadItem(pdfFileName, tmpPos, binOpen)
            If VB.StrComp(tmpStr, "]", CompareMethod.Binary) = 0 Then
                Exit Do
            End If
            If VB.StrComp(tmpStr, "/", CompareMethod.Binary) = 0 Then
                Exit Do
            End If
            If VB.StrComp(tmpStr, "endobj", CompareMethod.Text) = 0 Then
                Exit Do
            End If
            ' An entry starts at a token beginning with "(". The next token is the name, the one
            ' after is passed over, and the two after that are the object number and generation.
            ' With "(" and ")" as tokens of their own, "(Intro) 5 0 R" yields Intro, 5 and 0, and
            ' the leftover "R" is skipped next time round.
            If VB.Left(tmpStr, 1) = "(" Then
                tmpPos = PDFfile_FindNextStopPos(pdfFileName, tmpPos, binOpen)
                tmpStr = PDFfile_ReadItem(pdfFileName, tmpPos, binOpen)
                tmpName = tmpStr
                tmpPos = PDFfile_FindNextStopPos(pdfFileName, tmpPos, binOpen)
                tmpStr = PDFfile_ReadItem(pdfFileName, tmpPos, binOpen)
                tmpPos = PDFfile_FindNextStopPos(pdfFileName, tmpPos, binOpen)
                tmpStr = PDFfile_ReadItem(pdfFileName, tmpPos, binOpen)
                tmpObjID = Val(tmpStr)
                tmpPos = PDFfile_FindNextStopPos(pdfFileName, tmpPos, binOpen)
                tmpStr = PDFfile_ReadItem(pdfFileName, tmpPos, binOpen)
                tmpObjGen = Val(tmpStr)

                ReDim Preserve arrayObjNames(arrayObjCount)
                ReDim Preserve arrayObjIDs(arrayObjCount)
                ReDim Preserve arrayObjGens(arrayObjCount)
                arrayObjNames(arrayObjCount) = tmpName
                arrayObjIDs(arrayObjCount) = tmpObjID
                arrayObjGens(arrayObjCount) = tmpObjGen
                arrayObjCount = arrayObjCount + 1
            End If
            i = i + 1
            If i > 2000 Then
                i = 0
                Application.DoEvents()
            End If
        Loop

        PDFread_GetNamestreeNames = True

        'close file
        FileNum_Close(binOpen)
    End Function


#End Region

End Class
