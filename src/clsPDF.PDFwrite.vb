Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Friend Class clsPDF

#Region "Write PDF objects, primarily raster image XObjects and PDF structure objects and resources"


    ''' <summary>
    ''' Writes two objects: a 1024-byte palette stream (256 entries of 4 CMYK bytes) and an Indexed
    ''' color space that refers to it. For example, with PDFwrite_NextID = 10 the palette is object
    ''' 10, the color space is object 11, and PDFwrite_NextID ends at 12.
    ''' </summary>
    Function PDFwrite_AddRes_ColorSpace_IndexedCMYK(ByVal pdfFilename As String, ByVal colorSpaceID As String, ByRef cmykValueArray_0to1023() As Byte, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean

        'Check conditions
        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFilename, pdfOpenFileNumber)

        'Check if resource has already been added and found then 
        'add it an return the result.
        Dim resName As String = colorSpaceID
        ' When the name is already known, colorSpaceID is mapped onto the existing object and
        ' nothing new is written.
        If PDFwrite_IsResourceOriginalNameTaken(resName) Then
            Dim pdfResMap As clsPDF.pdfResourceIDMap = PDFwrite_GetResourceIDMapFromOriginalName(resName, PDFwrite_CSpaceResArray, PDFwrite_CSpaceResCount)
            PDFwrite_AddColorSpaceResToArray(pdfResMap.resObjID, pdfResMap.resObjGen, pdfResMap.resObjOffset, colorSpaceID, resName)
            Return True
        End If

        Dim resID As Integer
        Dim resGen As Integer
        Dim resString As String
        Dim resOffset As Long
        Dim writeBool As Boolean

        'Write palette string to PDF file

        'If the stream is a palette, write out the stream and set it's resource id
        'so it can be referenced from the image resource as an indexed to CMYK colorspace.
        resID = PDFwrite_NextID
        resGen = 0
        ' /Length is fixed at 1024, so the array must hold at least 1024 bytes.
        Dim paletteString As String = ArrayB_GetString(cmykValueArray_0to1023, 0, 1024)
        resString = resID & " " & resGen & " obj" & vbLf & "<< /Length 1024 >>" & vbLf & "stream" & vbLf
        resString = resString & paletteString & vbLf
        resString = resString & "endstream" & vbLf & "endobj" & vbLf
        ' The offset is read before the write, so it marks where the "n 0 obj" header starts.
        ' Every method here adds 1 in the same way.
        resOffset = PDF_FileLen(pdfFilename, pdfOpenFileNumber) + 1
        ' writeBool is overwritten by each call, so the value returned reflects only the last
        ' write.
        writeBool = PDFwrite_AddResToArray(pdfFilename, resID, resGen, pdfFilename, resOffset, "")
        writeBool = PDFwrite_WriteString(pdfFilename, resString, pdfOpenFileNumber)
        PDFwrite_NextID = PDFwrite_NextID + 1

        'Build the color space resource
        Dim csID As Integer
        Dim csGen As Integer
        ' Taken after the increment above, so the color space is always the palette's object
        ' number plus one.
        csID = PDFwrite_NextID
        csGen = 0


        Dim csString As String = PDF_BuildColorSpace_Indexed8bitCMYK_String(csID, csGen, resID, resGen)
        resOffset = PDF_FileLen(pdfFilename, pdfOpenFileNumber) + 1
        writeBool = PDFwrite_AddResToArray(pdfFilename, csID, csGen, pdfFilename, resOffset, "ColorSpace")
        ' Recorded twice: once as an object for the file, and once under colorSpaceID so pages can
        ' name it.
        writeBool = PDFwrite_AddColorSpaceResToArray(csID, csGen, resOffset, colorSpaceID, resName)
        writeBool = PDFwrite_WriteString(pdfFilename, csString, pdfOpenFileNumber)
        PDFwrite_NextID = PDFwrite_NextID + 1

        Return writeBool

    End Function

    ''' <summary>
    ''' Concatenates the TIFF strips or tiles into one CCITTFaxDecode stream and copies the bytes
    ''' straight from the TIFF file without decoding them.
    ''' </summary>
    Function PDFwrite_AddRes_Tiff_Group3or4(ByVal pdfFilename As String, ByVal tifFilename As String, ByVal tifWidth As Integer, ByVal tifHeight As Integer, ByRef tifChunkOffsetArray() As Long, ByRef tifChunkSizeArray() As Integer, ByVal tifChunkCount As Integer, ByVal tifRowsPerChunk As Integer, ByVal ccittFlags As Integer, ByVal ccittGroupNumber As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean
        'The Tiff data is stored in multiple data chunks in the TIFF file. If each chunk were compressed separately then 
        'each would be a complete compressed data stream. The PDF CCITTFaxDecode filter works on a single compressed data
        'stream. So, the chunks are concatenated into a single compressed data stream. 
        'This concatenation might split a compressed code value. Thus, an EncodedByteAlign setting should not be specified
        'when processing images with chunks.
        'Only the ImageMask = True case is processed here. In a CCITT bilevel image a 0 bit = black, a 1 bit = white.
        'In the PDF 1 paints and 0 leaves the paint mark unchanged. 
        'In the ImageMask = False case, 1 is told to be black and 0 is told to be white.
        'The PDF viewer "inverts" the colors, so that on the screen a 0 bit = black and a 1 bit = white.
        'In both cases the viewer expects the PDF data to have been inverted.


        'Check conditions
        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFilename, pdfOpenFileNumber)

        Dim resID As Integer
        Dim resGen As Integer
        Dim resString As String
        Dim resOffset As Long

        Dim writeBool As Boolean

        resID = PDFwrite_NextID
        resGen = 0

        ' A pdfImageID already in use fails before any reuse check, and no object number is used
        ' up.
        If PDFwrite_IsResourceIDTaken(pdfImageID) Then
            Return False
        End If

        ' The reuse key is the file name followed by the first chunk offset, e.g. "scan.tif" with
        ' offset 8 gives "scan.tif8". Identical image data from the same file therefore maps to a
        ' single object.
        Dim resName As String = tifFilename & tifChunkOffsetArray(0)
        If PDFwrite_IsResourceOriginalNameTaken(resName) Then
            Dim pdfResMap As clsPDF.pdfResourceIDMap = PDFwrite_GetResourceIDMapFromOriginalName(resName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            PDFwrite_AddImageResToArray(pdfResMap.resObjID, pdfResMap.resObjGen, pdfResMap.resObjOffset, pdfImageID, resName)
            Return True
        End If

        Dim chunkIndex As Integer
        Dim blackIs1 As String
        Dim streamBytes As Integer
        Dim lastChunkIndex As Integer

        'Count no more chunks than tifChunkCount
        lastChunkIndex = ArrayL_GetUBound(tifChunkSizeArray)
        ' Limits the length sum to tifChunkCount chunks. The write loop below runs to
        ' tifChunkCount - 1 directly, so /Length matches the bytes written only when tifChunkCount
        ' is no larger than the array.
        If (tifChunkCount - 1) < lastChunkIndex Then lastChunkIndex = tifChunkCount - 1

        'stream length = sum of the stream chunk lengths
        streamBytes = 0
        For chunkIndex = 0 To lastChunkIndex
            streamBytes = streamBytes + tifChunkSizeArray(chunkIndex)
        Next chunkIndex

        ' /K selects the CCITT coding. Group 3 gives 0 (one-dimensional), or 1 (mixed) when bit 0
        ' of ccittFlags is set. Any other group number gives -1, pure two-dimensional Group 4
        ' coding.
        If ccittGroupNumber = 3 Then
            If ccittFlags Mod 2 = 0 Then blackIs1 = "0" Else blackIs1 = "1"
        Else
            blackIs1 = "-1"
        End If

        ' An empty stream writes nothing. This runs after the reuse check, so a reused name still
        ' returns True.
        If streamBytes < 1 Then Return False

        resString = resID & " " & resGen & " obj" & vbLf
        resString = resString & "<</Type /XObject" & vbLf
        resString = resString & "/Subtype /Image" & vbLf
        resString = resString & "/ImageMask true" & vbLf
        resString = resString & "/Filter /CCITTFaxDecode" & vbLf
        resString = resString & "/DecodeParms <</K " & blackIs1 & " /Columns " & tifWidth & ">>" & vbLf
        resString = resString & "/BitsPerComponent 1" & vbLf
        resString = resString & "/Width " & tifWidth & vbLf
        resString = resString & "/Height " & tifHeight & vbLf
        resString = resString & "/Length " & streamBytes & ">>" & vbLf
        resString = resString & "stream" & vbLf

        resOffset = PDF_FileLen(pdfFilename, pdfOpenFileNumber) + 1

        writeBool = PDFwrite_AddResToArray(pdfFilename, resID, resGen, pdfFilename, resOffset, "/XObject")
        writeBool = PDFwrite_AddImageResToArray(resID, resGen, resOffset, pdfImageID, resName)
        writeBool = PDFwrite_WriteString(pdfFilename, resString, pdfOpenFileNumber)
        For chunkIndex = 0 To tifChunkCount - 1
            'ChunkSizeArray should be 0 based.
            writeBool = PDFwrite_WriteBytesFromFile(pdfFilename, tifFilename, tifChunkOffsetArray(chunkIndex), tifChunkSizeArray(chunkIndex), pdfOpenFileNumber, -1)
        Next chunkIndex
        ' The line feed before "endstream" is allowed by PDF and is not counted in /Length.
        writeBool = PDFwrite_WriteString(pdfFilename, vbLf & "endstream" & vbLf & "endobj" & vbLf, pdfOpenFileNumber)

        PDFwrite_NextID = PDFwrite_NextID + 1

        Return writeBool

    End Function

    ''' <summary>
    ''' Writes a Group 4 image from bytes already in memory as one complete XObject.
    ''' </summary>
    Function PDFwrite_AddRes_TiffBytes_Group4(ByVal pdfFilename As String, ByVal tifWidth As Integer, ByVal tifHeight As Integer, ByRef tifImageBytes() As Byte, ByRef tifImageByteCount As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean
        'Only the ImageMask = True case is processed here. In a CCITT bilevel image a 0 bit = black, a 1 bit = white.
        'In the PDF 1 paints and 0 leaves the paint mark unchanged.
        'In the ImageMask = False case, 1 is told to be black and 0 is told to be white.
        'The PDF viewer "inverts" the colors, so that on the screen a 0 bit = black and a 1 bit = white.
        'In both cases the viewer expects the PDF data to have been inverted.

        'Check conditions
        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFilename, pdfOpenFileNumber)

        Dim resID As Integer
        Dim resGen As Integer
        Dim resString As String
        Dim resOffset As Long

        Dim writeBool As Boolean

        resID = PDFwrite_NextID
        resGen = 0

        If PDFwrite_IsResourceIDTaken(pdfImageID) Then
            Return False
        End If

        Dim resName As String = pdfImageID
        If PDFwrite_IsResourceOriginalNameTaken(resName) Then
            Dim pdfResMap As clsPDF.pdfResourceIDMap = PDFwrite_GetResourceIDMapFromOriginalName(resName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            PDFwrite_AddImageResToArray(pdfResMap.resObjID, pdfResMap.resObjGen, pdfResMap.resObjOffset, pdfImageID, resName)
            Return True
        End If

        resString = resID & " " & resGen & " obj" & vbLf
        resString = resString & "<</Type /XObject" & vbLf
        resString = resString & "/Subtype /Image" & vbLf
        resString = resString & "/ImageMask true" & vbLf
        resString = resString & "/Filter /CCITTFaxDecode" & vbLf
        resString = resString & "/DecodeParms <</K -1 /Columns " & tifWidth & ">>" & vbLf
        resString = resString & "/BitsPerComponent 1" & vbLf
        resString = resString & "/Width " & tifWidth & vbLf
        resString = resString & "/Height " & tifHeight & vbLf
        ' /Length comes from tifImageByteCount, and that many bytes of tifImageBytes are written.
        resString = resString & "/Length " & tifImageByteCount & ">>" & vbLf
        resString = resString & "stream" & vbLf

        resOffset = PDF_FileLen(pdfFilename, pdfOpenFileNumber) + 1

        writeBool = PDFwrite_AddResToArray(pdfFilename, resID, resGen, pdfFilename, resOffset, "/XObject")
        writeBool = PDFwrite_AddImageResToArray(resID, resGen, resOffset, pdfImageID, resName)
        writeBool = PDFwrite_WriteString(pdfFilename, resString, pdfOpenFileNumber)
        writeBool = PDFwrite_WriteString(pdfFilename, ArrayB_GetString(tifImageBytes, 0, tifImageByteCount), pdfOpenFileNumber)
        writeBool = PDFwrite_WriteString(pdfFilename, vbLf & "endstream" & vbLf & "endobj" & vbLf, pdfOpenFileNumber)

        PDFwrite_NextID = PDFwrite_NextID + 1

        Return writeBool

    End Function

    ''' <summary>
    ''' Opens a Group 4 image stream whose length is not yet known. The caller writes the data next
    ''' and then calls PDFwrite_AddRes_EndImageData.
    ''' </summary>
    Function PDFwrite_AddRes_BeginImageData_TiffGroup4(ByVal pdfFilename As String, ByVal tifWidth As Integer, ByVal tifHeight As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean
        'Only the ImageMask = True case is processed here. In a CCITT bilevel image a 0 bit = black, a 1 bit = white.
        'In the PDF 1 paints and 0 leaves the paint mark unchanged.
        'In the ImageMask = False case, 1 is told to be black and 0 is told to be white.
        'The PDF viewer "inverts" the colors, so that on the screen a 0 bit = black and a 1 bit = white.
        'In both cases the viewer expects the PDF data to have been inverted.

        'Check conditions
        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFilename, pdfOpenFileNumber)

        Dim resID As Integer
        Dim resGen As Integer
        Dim resString As String
        Dim resOffset As Long

        Dim writeBool As Boolean

        resID = PDFwrite_NextID
        resGen = 0

        If PDFwrite_IsResourceIDTaken(pdfImageID) Then
            Return False
        End If

        Dim resName As String = pdfImageID
        If PDFwrite_IsResourceOriginalNameTaken(resName) Then
            Dim pdfResMap As clsPDF.pdfResourceIDMap = PDFwrite_GetResourceIDMapFromOriginalName(resName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            PDFwrite_AddImageResToArray(pdfResMap.resObjID, pdfResMap.resObjGen, pdfResMap.resObjOffset, pdfImageID, resName)
            Return True
        End If

        resString = resID & " " & resGen & " obj" & vbLf
        resString = resString & "<</Type /XObject" & vbLf
        resString = resString & "/Subtype /Image" & vbLf
        resString = resString & "/ImageMask true" & vbLf
        resString = resString & "/Filter /CCITTFaxDecode" & vbLf
        resString = resString & "/DecodeParms <</K -1 /Columns " & tifWidth & ">>" & vbLf
        resString = resString & "/BitsPerComponent 1" & vbLf
        resString = resString & "/Width " & tifWidth & vbLf
        resString = resString & "/Height " & tifHeight & vbLf
        ' Indirect length: the object after this one holds the byte count. Example: resID 20 gives
        ' "/Length 21 0 R", and EndImageData must then write object 21. No other object may be
        ' numbered between the two calls.
        resString = resString & "/Length " & CStr(resID + 1) & " 0 R >>" & vbLf
        resString = resString & "stream" & vbLf

        resOffset = PDF_FileLen(pdfFilename, pdfOpenFileNumber) + 1

        writeBool = PDFwrite_AddResToArray(pdfFilename, resID, resGen, pdfFilename, resOffset, "/XObject")
        writeBool = PDFwrite_AddImageResToArray(resID, resGen, resOffset, pdfImageID, resName)
        ' The stream is left open on purpose; the image bytes follow directly after "stream".
        writeBool = PDFwrite_WriteString(pdfFilename, resString, pdfOpenFileNumber)

        PDFwrite_NextID = PDFwrite_NextID + 1

        Return writeBool

    End Function

    ''' <summary>
    ''' Closes a stream opened by a BeginImageData method and writes the length object that the
    ''' stream's /Length points to. imageDataLength must equal the bytes written after "stream".
    ''' </summary>
    Function PDFwrite_AddRes_EndImageData(ByVal pdfFilename As String, ByVal imageDataLength As Integer, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean

        'Check conditions
        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFilename, pdfOpenFileNumber)

        Dim resID As Integer
        Dim resGen As Integer
        Dim resString As String
        Dim resOffset As Long

        Dim writeBool As Boolean

        ' This must still be the begin call's resID + 1 for the /Length reference to resolve.
        resID = PDFwrite_NextID
        resGen = 0

        writeBool = PDFwrite_WriteString(pdfFilename, vbLf & "endstream" & vbLf & "endobj" & vbLf, pdfOpenFileNumber)

        resString = resID & " " & resGen & " obj" & vbLf
        resString = resString & imageDataLength & vbLf
        resString = resString & "endobj" & vbLf
        ' Read after "endstream" is written, so the offset points at the length object, not at the
        ' image.
        resOffset = PDF_FileLen(pdfFilename, pdfOpenFileNumber) + 1
        writeBool = PDFwrite_AddResToArray(pdfFilename, resID, resGen, pdfFilename, resOffset, "")
        writeBool = PDFwrite_WriteString(pdfFilename, resString, pdfOpenFileNumber)
        PDFwrite_NextID = PDFwrite_NextID + 1

        Return writeBool

    End Function

    ''' <summary>
    ''' Writes the CharProcs and Encoding objects for glyphs fontFirstCharVal to fontLastCharVal,
    ''' using the object numbers set aside earlier instead of PDFwrite_NextID.
    ''' </summary>
    Function PDFwrite_AddRes_EndType3Font(ByVal pdfFilename As String, ByVal fontFirstCharVal As Integer, ByVal fontLastCharVal As Integer, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean
        
        'Check conditions
        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFilename, pdfOpenFileNumber)
        ' Both numbers must have been set aside. A second call returns False because they are
        ' zeroed below.
        If PDFwrite_Type3cpObjID < 1 Or PDFwrite_Type3encObjID < 1 Then Return False

        Dim resID As Integer
        Dim resGen As Integer
        Dim resString As String
        Dim resOffset As Long
        Dim writeBool As Boolean

        'Build charProcs resource and write to file
        resID = PDFwrite_Type3cpObjID
        resGen = 0
        resString = PDF_BuildCharProcsString(PDFwrite_Type3cpObjID, 0, PDFwrite_Type3cpIDs, PDFwrite_Type3cpObjID, fontFirstCharVal, fontLastCharVal)
        resOffset = PDF_FileLen(pdfFilename, pdfOpenFileNumber) + 1
        writeBool = PDFwrite_AddResToArray(pdfFilename, resID, resGen, pdfFilename, resOffset, "")
        writeBool = PDFwrite_WriteString(pdfFilename, resString, pdfOpenFileNumber)

        ' Cleared so the same CharProcs object cannot be written twice.
        PDFwrite_Type3cpObjID = 0


        'Build encoding resource and write to file
        resID = PDFwrite_Type3encObjID
        resGen = 0
        resString = PDF_BuildType3EncodingString(PDFwrite_Type3encObjID, 0, PDFwrite_Type3cpIDs, PDFwrite_Type3encObjID, fontFirstCharVal, fontLastCharVal)
        resOffset = PDF_FileLen(pdfFilename, pdfOpenFileNumber) + 1
        writeBool = PDFwrite_AddResToArray(pdfFilename, resID, resGen, pdfFilename, resOffset, "")
        writeBool = PDFwrite_WriteString(pdfFilename, resString, pdfOpenFileNumber)

        PDFwrite_Type3encObjID = 0


        ' Only the result of the last write is returned.
        PDFwrite_AddRes_EndType3Font = writeBool
    End Function

    ''' <summary>
    ''' Writes an uncompressed 1-bit image mask as a complete XObject.
    ''' </summary>
    Function PDFwrite_AddRes_RasterBytes_1bit(ByVal pdfFilename As String, ByVal bmpWidth As Integer, ByVal bmpHeight As Integer, ByRef bmpImageBytes() As Byte, ByRef bmpImageByteCount As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean
        'Only the ImageMask = True case is processed here. In a CCITT bilevel image a 0 bit = black, a 1 bit = white. The "BlackIs1 = false" setting is the same as "Decode [1 0]".
        'In the PDF 1 paints and 0 leaves the paint mark unchanged.
        'In the ImageMask = False case, 1 is told to be black and 0 is told to be white.
        'The PDF viewer "inverts" the colors, so that on the screen a 0 bit = black and a 1 bit = white.
        'In both cases the viewer expects the PDF data to have been inverted.

        'Check conditions
        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFilename, pdfOpenFileNumber)

        Dim resID As Integer
        Dim resGen As Integer
        Dim resString As String
        Dim resOffset As Long

        Dim writeBool As Boolean

        resID = PDFwrite_NextID
        resGen = 0

        If PDFwrite_IsResourceIDTaken(pdfImageID) Then
            Return False
        End If

        Dim resName As String = pdfImageID
        If PDFwrite_IsResourceOriginalNameTaken(resName) Then
            Dim pdfResMap As clsPDF.pdfResourceIDMap = PDFwrite_GetResourceIDMapFromOriginalName(resName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            PDFwrite_AddImageResToArray(pdfResMap.resObjID, pdfResMap.resObjGen, pdfResMap.resObjOffset, pdfImageID, resName)
            Return True
        End If

        resString = resID & " " & resGen & " obj" & vbLf
        resString = resString & "<</Type /XObject" & vbLf
        resString = resString & "/Subtype /Image" & vbLf
        resString = resString & "/ImageMask true" & vbLf
        resString = resString & "/BitsPerComponent 1" & vbLf
        resString = resString & "/Width " & bmpWidth & vbLf
        resString = resString & "/Height " & bmpHeight & vbLf
        ' With /ImageMask true, /Decode [1 0] makes 1 bits paint the current fill color and 0 bits
        ' leave the page unchanged.
        resString = resString & "/Decode [1 0]" & vbLf
        ' /Length comes from bmpImageByteCount, and that many bytes of bmpImageBytes are written.
        resString = resString & "/Length " & bmpImageByteCount & ">>" & vbLf
        resString = resString & "stream" & vbLf

        resOffset = PDF_FileLen(pdfFilename, pdfOpenFileNumber) + 1

        writeBool = PDFwrite_AddResToArray(pdfFilename, resID, resGen, pdfFilename, resOffset, "/XObject")
        writeBool = PDFwrite_AddImageResToArray(resID, resGen, resOffset, pdfImageID, resName)
        writeBool = PDFwrite_WriteString(pdfFilename, resString, pdfOpenFileNumber)
        writeBool = PDFwrite_WriteString(pdfFilename, ArrayB_GetString(bmpImageBytes, 0, bmpImageByteCount), pdfOpenFileNumber)
        writeBool = PDFwrite_WriteString(pdfFilename, vbLf & "endstream" & vbLf & "endobj" & vbLf, pdfOpenFileNumber)

        PDFwrite_NextID = PDFwrite_NextID + 1

        Return writeBool

    End Function

    ''' <summary>
    ''' Writes one Type 3 glyph procedure: a d1 header and an inline 1-bit image mask scaled from
    ''' pixels to glyph units.
    ''' </summary>
    Function PDFwrite_AddRes_Type3char_RasterString_1bit(ByVal pdfFilename As String, ByVal type3CharVal As Integer, ByVal bmpWidth As Integer, ByVal bmpHeight As Integer, ByVal charDPIx As Integer, ByVal charDPIy As Integer, ByRef bmpImageBytes As String, ByVal bmpCharInc As Double, ByVal bmpCharBLoffset As Integer, ByVal bmpCharAspace As Integer, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean
        'Only the ImageMask = True case is processed here. In a CCITT bilevel image a 0 bit = black, a 1 bit = white. The "BlackIs1 = false" setting is the same as "Decode [1 0]".
        'In the PDF 1 paints and 0 leaves the paint mark unchanged.
        'In the ImageMask = False case, 1 is told to be black and 0 is told to be white.
        'The PDF viewer "inverts" the colors, so that on the screen a 0 bit = black and a 1 bit = white.
        'In both cases the viewer expects the PDF data to have been inverted.

        'Check conditions
        If charDPIx = 0 Then charDPIx = 72
        If charDPIy = 0 Then charDPIy = 72
        Dim charXmult As Double = 72 / charDPIx
        Dim charYmult As Double = 72 / charDPIy

        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFilename, pdfOpenFileNumber)

        Dim resID As Integer
        Dim resGen As Integer
        Dim resString As String
        Dim resOffset As Long

        Dim writeBool As Boolean

        resID = PDFwrite_NextID
        resGen = 0

        ' Set before writing so the CharProcs and Encoding builders can find this glyph. The array
        ' must already cover type3CharVal.
        PDFwrite_Type3cpIDs(type3CharVal) = resID

        ' An empty raster becomes all zeros, which paint nothing under /D [1 0]. Rows are padded
        ' to whole bytes: width 13 and height 10 give 2 bytes per row, 20 bytes in all.
        If bmpImageBytes = "" Then
            Dim rowByteFactor As Integer = bmpWidth
            If rowByteFactor Mod 8 <> 0 Then
                rowByteFactor = rowByteFactor + (8 - rowByteFactor Mod 8)
            End If
            ' rowByteFactor is a multiple of 8 here, so the division is exact.
            rowByteFactor = rowByteFactor / 8
            rowByteFactor = rowByteFactor * bmpHeight
            bmpImageBytes = New String(Chr(0), rowByteFactor)
        End If
        resString = ""
        ' d1 must be the first operator of a Type 3 glyph procedure. It sets the advance width to
        ' bmpCharInc and the glyph box to 0 0 bmpWidth bmpHeight.
        resString = resString & PDF_FormatNumber(bmpCharInc / 1) & " 0 0 0 " & PDF_FormatNumber(bmpWidth / 1) & " " & PDF_FormatNumber(bmpHeight / 1) & " d1" & vbLf
        resString = resString & "q" & vbLf
        ' Moves the bitmap so that bmpCharBLoffset rows lie above the baseline. For example,
        ' offset 8 and height 10 give -2, so 2 rows hang below.
        Dim charYoff As Integer = bmpCharBLoffset - bmpHeight
        resString = resString & "1 0 0 1 " & PDF_FormatNumber(bmpCharAspace * charXmult) & " " & PDF_FormatNumber(charYoff * charYmult) & " cm" & vbLf
        ' Scales the unit square that an inline image fills to the bitmap size in glyph units.
        resString = resString & PDF_FormatNumber(bmpWidth * charXmult) & " 0 0 " & PDF_FormatNumber(bmpHeight * charYmult) & " 0 0 cm" & vbLf
        resString = resString & "BI" & vbLf
        ' A PDF comment that labels the glyph; readers ignore it.
        resString = resString & "% CharVal=" & type3CharVal & " % " & vbLf
        resString = resString & "/IM true" & vbLf
        resString = resString & "/W " & bmpWidth & " /H " & bmpHeight & vbLf
        resString = resString & "/BPC 1" & vbLf
        resString = resString & "/D [1 0]" & vbLf
        resString = resString & "ID" & vbLf
        ' The line feed separates the raw bytes from EI.
        resString = resString & bmpImageBytes & vbLf
        resString = resString & "EI" & vbLf
        resString = resString & "Q" & vbLf

        Dim resHead As String
        resHead = resID & " " & resGen & " obj" & vbLf
        ' Counts characters in resString, so it equals the byte length only when
        ' PDFwrite_WriteString writes one byte per character.
        resHead = resHead & "<</Length " & CStr(Len(resString)) & ">>" & vbLf
        resHead = resHead & "stream" & vbLf

        Dim resTail As String
        resTail = "endstream" & vbLf
        resTail = resTail & "endobj" & vbLf

        resOffset = PDF_FileLen(pdfFilename, pdfOpenFileNumber) + 1

        writeBool = PDFwrite_AddResToArray(pdfFilename, resID, resGen, pdfFilename, resOffset, "")
        writeBool = PDFwrite_WriteString(pdfFilename, resHead & resString & resTail, pdfOpenFileNumber)
        PDFwrite_NextID = PDFwrite_NextID + 1

        PDFwrite_AddRes_Type3char_RasterString_1bit = writeBool

    End Function

    ''' <summary>
    ''' Opens a 1-bit image mask stream with an indirect length, like the Group 4 version. It must
    ''' be followed by the image bytes and then PDFwrite_AddRes_EndImageData.
    ''' </summary>
    Function PDFwrite_AddRes_BeginImageData_Raster1bit(ByVal pdfFilename As String, ByVal bmpWidth As Integer, ByVal bmpHeight As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean
        'For 1 bit images. The rendering color is set apart from the image object.
        'Only the ImageMask = True case is processed here. In a CCITT bilevel image a 0 bit = black, a 1 bit = white.
        'In the PDF 1 paints and 0 leaves the paint mark unchanged.
        'In the ImageMask = False case, 1 is told to be black and 0 is told to be white.
        'The PDF viewer "inverts" the colors, so that on the screen a 0 bit = black and a 1 bit = white.
        'The PDF viewer expects the PDF data to have been inverted in the ImageMask = False case.

        'Check conditions
        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFilename, pdfOpenFileNumber)

        Dim resID As Integer
        Dim resGen As Integer
        Dim resString As String
        Dim resOffset As Long

        Dim writeBool As Boolean

        resID = PDFwrite_NextID
        resGen = 0

        If PDFwrite_IsResourceIDTaken(pdfImageID) Then
            Return False
        End If

        Dim resName As String = pdfImageID
        If PDFwrite_IsResourceOriginalNameTaken(resName) Then
            Dim pdfResMap As clsPDF.pdfResourceIDMap = PDFwrite_GetResourceIDMapFromOriginalName(resName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            PDFwrite_AddImageResToArray(pdfResMap.resObjID, pdfResMap.resObjGen, pdfResMap.resObjOffset, pdfImageID, resName)
            Return True
        End If

        resString = resID & " " & resGen & " obj" & vbLf
        resString = resString & "<</Type /XObject" & vbLf
        resString = resString & "/Subtype /Image" & vbLf
        resString = resString & "/ImageMask true" & vbLf
        resString = resString & "/BitsPerComponent 1" & vbLf
        resString = resString & "/Width " & bmpWidth & vbLf
        resString = resString & "/Height " & bmpHeight & vbLf
        resString = resString & "/Decode [1 0]" & vbLf
        resString = resString & "/Length " & CStr(resID + 1) & " 0 R >>" & vbLf
        resString = resString & "stream" & vbLf

        resOffset = PDF_FileLen(pdfFilename, pdfOpenFileNumber) + 1

        writeBool = PDFwrite_AddResToArray(pdfFilename, resID, resGen, pdfFilename, resOffset, "/XObject")
        writeBool = PDFwrite_AddImageResToArray(resID, resGen, resOffset, pdfImageID, resName)
        writeBool = PDFwrite_WriteString(pdfFilename, resString, pdfOpenFileNumber)

        PDFwrite_NextID = PDFwrite_NextID + 1

        Return writeBool

    End Function

    ''' <summary>
    ''' Begins an inline image inside the open page stream. The caller writes the raw bytes next and
    ''' must then call PDFwrite_AddPageObject_EndImageData, which closes the "q" opened here.
    ''' </summary>
    Function PDFwrite_AddPageObject_BeginImageData_Raster1bit(ByVal pdfFilename As String, ByVal rasterWidth As Integer, ByVal rasterHeight As Integer, ByVal imgXpos As Double, ByVal imgYpos As Double, ByVal imgDrawWidth As Double, ByVal imgDrawHeight As Double, ByVal imgRed As Integer, ByVal imgGreen As Integer, ByVal imgBlue As Integer, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean
        'Use if the types of images might be mixed on the page. The rendering color is specified in the Page Stream rather than
        'in the Image Stream.
        'Only the ImageMask = True case is processed here. In a CCITT bilevel image a 0 bit = black, a 1 bit = white.
        'In the PDF 1 paints and 0 leaves the paint mark unchanged.
        'In the ImageMask = False case, 1 is told to be black and 0 is told to be white.
        'The PDF viewer "inverts" the colors, so that on the screen a 0 bit = black and a 1 bit = white.
        'The PDF viewer expects the PDF data to have been inverted in the ImageMask = False case.

        'Check conditions
        If PDFwrite_PageStreamStartOffset < 1 Then Return False
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFilename, pdfOpenFileNumber)

        Dim imgColor As String = ""
        Dim imgDefaultColor As String = ""
        ' Any nonzero component sets a fill color, e.g. red 128 gives 128/255, about 0.5. All zero
        ' writes no color operator, and the current fill color is used.
        If (imgRed Or imgGreen Or imgBlue) <> 0 Then
            imgColor = PDF_FormatNumber(imgRed / 255) & " " & PDF_FormatNumber(imgGreen / 255) & " " & PDF_FormatNumber(imgBlue / 255) & " rg" & vbLf
            imgDefaultColor = "0 0 0 rg" & vbLf
        End If

        ' imgYpos is taken as the top edge, and PDF places images by their lower-left corner. Y
        ' 700 with height 100 puts the image between 600 and 700.
        Dim imgYoff As Double = imgYpos - imgDrawHeight

        Dim pageString As String = "q" & vbLf
        pageString = pageString & "1 0 0 1 " & PDF_FormatNumber(imgXpos) & " " & PDF_FormatNumber(imgYoff) & " cm" & vbLf
        pageString = pageString & PDF_FormatNumber(imgDrawWidth) & " 0 0 " & PDF_FormatNumber(imgDrawHeight) & " 0 0 cm" & vbLf
        pageString = pageString & imgColor
        pageString = pageString & "BI" & vbLf
        pageString = pageString & "/IM true" & vbLf
        pageString = pageString & "/W " & rasterWidth & vbLf
        pageString = pageString & "/H " & rasterHeight & vbLf
        pageString = pageString & "/BPC 1" & vbLf
        pageString = pageString & "/D [1 0]" & vbLf
        pageString = pageString & "ID" & vbLf

        PDFwrite_AddPageObject_BeginImageData_Raster1bit = PDFwrite_WriteString(pdfFilename, pageString, pdfOpenFileNumber)

    End Function

    Function PDFwrite_AddPageObject_EndImageData(ByVal pdfFilename As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean
        'Revised to reset the Default Color Space fill color to black after drawing
        'an image.

        'Check conditions
        If PDFwrite_PageStreamStartOffset < 1 Then Return False
        If PDFwrite_FormStreamStartOffset > 0 Then PDFwrite_AddRes_EndFormXObject(pdfFilename, pdfOpenFileNumber)

        ' The leading line feed ends the raw image bytes before EI.
        Dim pageString As String = vbLf & "EI" & vbLf
        ' Resets the fill to black, so a color set by the begin call does not carry over to later
        ' drawing.
        pageString = pageString & "0 0 0 rg" & vbLf
        pageString = pageString & "Q" & vbLf

        PDFwrite_AddPageObject_EndImageData = PDFwrite_WriteString(pdfFilename, pageString, pdfOpenFileNumber)

    End Function

#End Region '#Region "Write PDF objects, primarily raster image XObjects and PDF structure objects and resources"

End Class
