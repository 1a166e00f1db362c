Option Strict Off
Option Explicit On

Partial Friend Class clsPDF

    ''' <summary>
    ''' Next free object number. Each writer takes it and increments only after the object is
    ''' written.
    ''' </summary>
    Private PDFwrite_NextID As Integer
    ''' <summary>
    ''' Greater than 0 while a page content stream is open. Resource writers that check it return
    ''' False instead of writing into the page.
    ''' </summary>
    Private PDFwrite_PageStreamStartOffset As Long
    ''' <summary>
    ''' Greater than 0 while a form XObject is open. Resource writers that check it close the form
    ''' before writing their own object.
    ''' </summary>
    Private PDFwrite_FormStreamStartOffset As Long
    ''' <summary>
    ''' Resized when a Type 3 font begins so a character code is used directly as the index. Slot 0
    ''' is never used.
    ''' </summary>
    Private PDFwrite_Type3cpIDs() As Integer
    ''' <summary>
    ''' Object numbers held back for the current Type 3 font's CharProcs and Encoding. They are set
    ''' only by PDFwrite_AddRes_BeginType3Font.
    ''' </summary>
    Private PDFwrite_Type3cpObjID As Integer
    Private PDFwrite_Type3encObjID As Integer

#Region "pdfResourceIDMap Declarations"
#End Region

#Region "PDF Writing Functions - Resources"
    ''' <summary>
    ''' Writes an ExtGState dictionary with overprint and opacity settings. Returns False when a
    ''' page stream is open or the ID is taken. An open form XObject is closed first. An opacity
    ''' below 100 raises the file version to 1.4 after the object is written, since transparency
    ''' needs PDF 1.4.
    ''' </summary>
    Public Function PDFwrite_AddRes_ExtGState(ByVal pdfFileName As String, ByVal pdfExtGStateID As String, ByVal overprintStroking As Boolean, ByVal overprintNonStroking As Boolean, ByVal overprintWhiteIsClear As Boolean, ByVal overprintBlendMode As String, ByVal opacityStroking0to100 As Single, ByVal opacityNonStroking0to100 As Single, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean

        Dim objectID, objectgen As Integer
        Dim origName As String
        Dim filePosOfObject As Long
        Dim resourceString As String
        Dim withinPage As Boolean

        'If we are writing a page stream or an XObject form template then cancel
        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        'Test for creating resource from within PDF stream
        If PDFwrite_FormStreamStartOffset > 0 Then
            PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)
        End If

        'Set the initial object ID and generation ID
        objectID = PDFwrite_NextID
        ' The number is only read here. NextID advances only after a successful write, so an early
        ' return uses up no object number.
        objectgen = 0

        'If we already have used the current pdfResourceID then cancel
        If PDFwrite_IsResourceIDTaken(pdfExtGStateID) Then Return False

        'Determine the original name
        origName = pdfExtGStateID

        'Check if we already have a Resource that has the same original name
        If PDFwrite_IsResourceOriginalNameTaken(origName) Then
            ' A repeated original name maps the new ID onto the existing object's number and
            ' offset. Nothing is written and NextID is unchanged.
            With PDFwrite_GetResourceIDMapFromOriginalName(origName, PDFwrite_GStateResArray, PDFwrite_GStateResCount)
                PDFwrite_AddGStateResToArray(.resObjID, .resObjGen, .resObjOffset, pdfExtGStateID)
            End With
            Return True
        End If

        'Set the Resource Dictionary string
        resourceString = PDF_BuildExtGStateString(objectID, objectgen, overprintStroking, overprintNonStroking, overprintWhiteIsClear, overprintBlendMode, opacityStroking0to100, opacityNonStroking0to100)

        'Determine the filepos of the object
        filePosOfObject = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        'Add the resource to the pdfResourceArray
        withinPage = PDFwrite_AddResToArray(pdfFileName, objectID, objectgen, pdfFileName, filePosOfObject, "ExtGState")
        ' filePosOfObject is the current length plus one: the 1-based position of the first byte
        ' about to be written. For a 1000-byte file it is 1001. It is taken before the write so it
        ' points at the object's start. withinPage is overwritten by each call, so only the last
        ' result is returned.
        withinPage = PDFwrite_AddGStateResToArray(objectID, objectgen, filePosOfObject, pdfExtGStateID)

        'Write the Resource Dictionary string to the file
        withinPage = PDFwrite_WriteString(pdfFileName, resourceString, pdfOpenFileNumber)

        'Increment the objectID
        PDFwrite_NextID += 1

        'Return True
        PDFwrite_AddRes_ExtGState = withinPage

        'Set the version to 1.4 if necessary
        If opacityStroking0to100 < 100.0F Or opacityNonStroking0to100 < 100.0F Then PDFfile_SetVersion(pdfFileName, "1.4", pdfOpenFileNumber)

    End Function

    ''' <summary>
    ''' Embeds a TrueType file as three objects in order: the font program, its descriptor and the
    ''' font dictionary. Their numbers are consecutive, for example 10, 11 and 12. Each object
    ''' refers back to the one before, so the order must not change. Returns False when the file is
    ''' missing or empty, or the ID is taken.
    ''' </summary>
    Public Function PDFwrite_AddRes_TrueTypeFont(ByVal pdfFileName As String, ByVal ttfFileName As String, ByVal pdfFontID As String, ByVal ttfPSname As String, ByVal ttfBBoxX As Integer, ByVal ttfBBoxY As Integer, ByVal ttfBBoxWidth As Integer, ByVal ttfBBoxHeight As Integer, ByVal ttfItalicAngle As Integer, ByVal ttfAscent As Integer, ByVal ttfDescent As Integer, ByVal ttfCapHeight As Integer, ByVal ttfStemV As Integer, ByVal ttfFlags As Integer, ByVal ttfMaxWidth As Integer, ByVal ttfAvgWidth As Integer, ByVal ttfMissingWidth As Integer, ByVal ttfFamilyName As String, ByVal ttfWeightClass As Integer, ByVal ttfWidthClass As Integer, ByVal ttfFirstChar As Integer, ByVal ttfLastChar As Integer, ByRef ttfCharWidths() As Integer, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean

        'Declarations
        Dim ttfFileLen As Integer

        Dim font_objID As Integer
        Dim font_objgen As Integer
        Dim descriptor_objID As Integer
        Dim descriptor_objgen As Integer
        Dim program_objID As Integer
        Dim program_objgen As Integer

        Dim origName As String

        Dim descriptor_filePosOfObject As Long
        Dim descriptor_resourceString As String

        Dim font_filePosOfObject As Long
        Dim font_resourceString As String

        Dim program_filePosOfObject As Long
        Dim program_resourceString As String

        Dim withinPage As Boolean

        'Determine the byte length of the ttfFileName
        On Error Resume Next
        ' A missing file or a length too large for Integer raises an error that is swallowed.
        ' ttfFileLen then stays 0 and the next test rejects the font.
        ttfFileLen = FileLen(ttfFileName)
        ' Restores normal error handling so later failures are not hidden.
        On Error GoTo 0

        'If the bytelen is less than one then cancel, file not found
        If ttfFileLen < 1 Then Return False

        'If we already have used the current pdfFontID then cancel
        If PDFwrite_IsResourceIDTaken(pdfFontID) Then Return False

        'Determine the original name
        origName = ttfFileName
        'Check if we already have a Resource that has the same original name
        If PDFwrite_IsResourceOriginalNameTaken(origName) Then
            ' Keyed by the font file path, so the same file under a second ID shares the objects
            ' already written.
            With PDFwrite_GetResourceIDMapFromOriginalName(origName, PDFwrite_FontResArray, PDFwrite_FontResCount)
                PDFwrite_AddFontResToArray(.resObjID, .resObjGen, .resObjOffset, pdfFontID, origName)
            End With
            Return True
        End If

        'Set the Font Dictionary string
        'NOTE - The referenced Font Descriptor dictionary MUST come before the Font dictionary
        'NOTE - The referenced TrueType Font Program (WithLengths stream dictionary) MUST come before the Font Descriptor dictionary

        'TTF PROGRAM
        '--------------------------------------------------------------------------------

        'Set the initial object ID and generation ID
        program_objID = PDFwrite_NextID
        program_objgen = 0

        'Determine the filepos of the object
        program_filePosOfObject = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        'Assemble the TTF Program (WithLengths stream dictionary) string
        program_resourceString = program_objID & " " & program_objgen & " obj" & vbLf _
                            & "<</Length " & ttfFileLen & vbLf _
                            & "/Length1 " & ttfFileLen & vbLf _
                            & ">>" & vbLf _
                            & "stream" & vbLf
        'NOTE - We will write the trailer strings later

        'Add the WithLengths stream reference to the pdfResourceArray and write the ResourceString
        withinPage = PDFwrite_AddResToArray(pdfFileName, program_objID, program_objgen, pdfFileName, program_filePosOfObject, "/FontFile2") 'NOTE - No Requirements string
        ' The header ends at "stream" plus LF. The raw file bytes follow unfiltered, which is why
        ' /Length and /Length1 are both the file size, for example 40000 and 40000. The LF before
        ' endstream is not counted.
        withinPage = PDFwrite_WriteString(pdfFileName, program_resourceString, pdfOpenFileNumber)

        'Write the TTF stream to the file (no filters and without the trailing eol char)
        withinPage = PDFwrite_WriteBytesFromFile(pdfFileName, ttfFileName, 1, ttfFileLen, pdfOpenFileNumber, -1) 'NOTE - This long syntax is necessary to select the correct overloaded method

        'Write the stream trailer strings
        withinPage = PDFwrite_WriteString(pdfFileName, vbLf _
                            & "endstream" & vbLf _
                            & "endobj" & vbLf, _
                            pdfOpenFileNumber)

        'Increment the objectID
        PDFwrite_NextID += 1
        '--------------------------------------------------------------------------------


        'TTF FONT DESCRIPTOR
        '--------------------------------------------------------------------------------

        'Set the initial object ID and generation ID
        descriptor_objID = PDFwrite_NextID
        descriptor_objgen = 0

        'Assemble the Descriptor Resource Dictionary string
        descriptor_resourceString = PDF_BuildFontDescriptorString(descriptor_objID, descriptor_objgen, ttfPSname, ttfBBoxX, ttfBBoxY, ttfBBoxWidth, ttfBBoxHeight, ttfItalicAngle, ttfAscent, ttfDescent, ttfCapHeight, ttfStemV, ttfFlags, ttfMaxWidth, ttfAvgWidth, ttfMissingWidth, program_objID, program_objgen, ttfFamilyName, ttfWeightClass, ttfWidthClass)

        'Determine the filepos of the descriptor object
        descriptor_filePosOfObject = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        'Add the descriptor resource to the pdfResourceArray
        withinPage = PDFwrite_AddResToArray(pdfFileName, descriptor_objID, descriptor_objgen, pdfFileName, descriptor_filePosOfObject, "/FontDescriptor") 'NOTE - No Requirements string

        'Write the descriptor to the file
        withinPage = PDFwrite_WriteString(pdfFileName, descriptor_resourceString, pdfOpenFileNumber)

        'Increment the objectID
        PDFwrite_NextID += 1
        '--------------------------------------------------------------------------------


        'TTF FONT
        '--------------------------------------------------------------------------------

        'Set the initial object ID and generation ID
        font_objID = PDFwrite_NextID
        ' The font dictionary refers to the descriptor, so this number must follow
        ' descriptor_objID.
        font_objgen = 0

        'Assemble the Font Resource Dictionary string
        font_resourceString = PDF_BuildFontString_TrueType(font_objID, font_objgen, ttfPSname, ttfFirstChar, ttfLastChar, ttfCharWidths, descriptor_objID, descriptor_objgen)

        'Determine the filepos of the object
        font_filePosOfObject = (PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1)

        'Add the font resource by specifying the pdfFontResourceID (convert origName into pdfPSName)
        withinPage = PDFwrite_AddFontResToArray(font_objID, font_objgen, font_filePosOfObject, pdfFontID, origName)

        'Add the font resource to the pdfResourceArray
        withinPage = PDFwrite_AddResToArray(pdfFileName, font_objID, font_objgen, pdfFileName, font_filePosOfObject, "/Font") 'NOTE - No Requirements string

        'Write the font to the file
        withinPage = PDFwrite_WriteString(pdfFileName, font_resourceString, pdfOpenFileNumber)

        'Increment the objectID
        PDFwrite_NextID += 1
        '--------------------------------------------------------------------------------

        'Return True
        Return withinPage

    End Function

    ''' <summary>
    ''' Starts a Type 3 font by writing its font dictionary and reserving two more object numbers.
    ''' Returns False only when pdfFontID is taken. Otherwise it returns the result of the last
    ''' write. The base font name is stored as the font's original name.
    ''' </summary>
    Public Function PDFwrite_AddRes_BeginType3Font(ByVal pdfFileName As String, ByVal pdfFontID As String, ByVal fontFirstChar As Integer, ByVal fontLastChar As Integer, ByRef fontCharWidths() As Integer, ByVal fontDPIx As Integer, ByVal fontDPIy As Integer, ByVal fontMaxWidth As Integer, ByVal fontMaxHeight As Integer, ByVal fontBaseFontName As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean

        'NOTE - The pdfFontID must be stored here in a form that will allow the file to be loaded at a later date

        'Declarations
        Dim origName As String
        Dim font_objID As Integer
        Dim font_objgen As Integer
        Dim font_filePosOfObject As Long
        Dim font_resourceString As String

        'If we already have used the current pdfFontID then cancel
        If PDFwrite_IsResourceIDTaken(pdfFontID) Then Return False

        'Determine the original name
        origName = pdfFontID & fontFirstChar & "*" & fontLastChar

        'Set the initial object ID and generation ID
        font_objID = PDFwrite_NextID
        ' The font dictionary names objects font_objID + 1 and font_objID + 2 as its CharProcs and
        ' Encoding before they exist. The reservations below take exactly those numbers, so no
        ' other object may be numbered between writing this font and reserving them. For font 20,
        ' CharProcs is 21, Encoding is 22 and NextID ends at 23.
        font_objgen = 0

        'Set the Text Dictionary string
        font_resourceString = PDF_BuildFontString_Type3(font_objID, font_objgen, fontFirstChar, fontLastChar, fontCharWidths, (font_objID + 1), 0, (font_objID + 2), 0, fontDPIx, fontDPIy, fontMaxWidth, fontMaxHeight)

        'Determine the filepos of the object
        font_filePosOfObject = (PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1)

        'Add the resource by specifying the pdfFontResourceID (convert origName into pdfPSName)
        PDFwrite_AddRes_BeginType3Font = PDFwrite_AddFontResToArray(font_objID, font_objgen, font_filePosOfObject, pdfFontID, fontBaseFontName)

        'Add the resource to the pdfResourceArray
        PDFwrite_AddRes_BeginType3Font = PDFwrite_AddResToArray(pdfFileName, font_objID, font_objgen, pdfFileName, font_filePosOfObject, "/Font") 'NOTE - No Requirements for Font resources

        'Write the resource to the file
        PDFwrite_AddRes_BeginType3Font = PDFwrite_WriteString(pdfFileName, font_resourceString, pdfOpenFileNumber)

        'Increment the objectID
        PDFwrite_NextID += 1

        'Reserve the next 2 objectIDs for the CharProcs DictObject and the Encoding object
        PDFwrite_Type3cpObjID = PDFwrite_NextID
        ' CharProcs must be reserved first and Encoding second to match the +1 and +2 offsets
        ' already written into the font dictionary.
        PDFwrite_NextID += 1
        PDFwrite_Type3encObjID = PDFwrite_NextID
        ' Next, Type3cpIDs is redimensioned to indices 0 through fontLastChar without Preserve.
        ' Entries from an earlier Type 3 font are discarded, and each character code indexes its
        ' own slot.
        PDFwrite_NextID += 1

        'Initialise the charprocs object IDS storage memory
        ReDim PDFwrite_Type3cpIDs(fontLastChar) 'NOTE - element 0 will be wasted

    End Function

    ''' <summary>
    ''' Writes a link annotation for a rectangle and URL. The original name joins the four
    ''' coordinates and the URL with "/" and "\" replaced by "*". Coordinates 10, 20, 110 and 40
    ''' with URL "a/b\c" give "10_20_110_40_a*b*c". Doubles are turned into text with the current
    ''' culture.
    ''' </summary>
    Public Function PDFwrite_AddRes_Annotation_WebLink(ByVal pdfFileName As String, ByVal annotX1 As Double, ByVal annotY1 As Double, ByVal annotX2 As Double, ByVal annotY2 As Double, ByVal annotURL As String, ByVal pdfAnnotationID As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean

        'Declarations
        Dim objectID, objectgen As Integer
        Dim origName As String
        Dim filePosOfObject As Long
        Dim resourceString As String
        Dim withinPage As Boolean

        'If we are writing a page stream or an XObject form template then cancel
        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        'Test for creating resource from within PDF stream
        If PDFwrite_FormStreamStartOffset > 0 Then
            PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)
        End If

        'Set the initial object ID and generation ID
        objectID = PDFwrite_NextID
        objectgen = 0

        'If we already have used the current pdfResourceID then cancel
        If PDFwrite_IsResourceIDTaken(pdfAnnotationID) Then Return False

        'Derive the original name
        Dim strFormattedUrl As String = annotURL
        strFormattedUrl = Replace(strFormattedUrl, "/", "*")
        strFormattedUrl = Replace(strFormattedUrl, "\", "*")
        origName = annotX1 & "_" & annotY1 & "_" & annotX2 & "_" & annotY2 & "_" & strFormattedUrl
        'Check if we already have a Resource that has the same original name
        If PDFwrite_IsResourceOriginalNameTaken(origName) Then
            ' Annotations are stored in the image resource array, so they share lookups with
            ' images and groups.
            With PDFwrite_GetResourceIDMapFromOriginalName(origName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
                PDFwrite_AddImageResToArray(.resObjID, .resObjGen, .resObjOffset, pdfAnnotationID, origName) 'NOTE - No Requirements string
            End With
            Return True
        End If

        'Set the Resource Dictionary string
        resourceString = PDF_BuildAnnotationString_WebLink(objectID, objectgen, annotX1, annotY1, annotX2, annotY2, annotURL)

        'Determine the filepos of the object
        filePosOfObject = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        'Add the resource to the pdfResourceArray
        withinPage = PDFwrite_AddResToArray(pdfFileName, objectID, objectgen, pdfFileName, filePosOfObject, "/Annot")
        withinPage = PDFwrite_AddImageResToArray(objectID, objectgen, filePosOfObject, pdfAnnotationID, origName)

        'Write the Resource Dictionary string to the file
        withinPage = PDFwrite_WriteString(pdfFileName, resourceString, pdfOpenFileNumber)

        'Increment the objectID
        PDFwrite_NextID += 1

        'Return True
        PDFwrite_AddRes_Annotation_WebLink = withinPage

    End Function

    ''' <summary>
    ''' Writes a JPEG file as an image XObject, copying its bytes unchanged under DCTDecode. Returns
    ''' False when a page stream is open, the ID is taken or the file is missing or empty. The
    ''' original name is checked before the file is read, so a repeated path reuses the earlier
    ''' object even if the file has since changed.
    ''' </summary>
    Public Function PDFwrite_AddRes_Jpeg(ByVal pdfFileName As String, ByVal jpgFileName As String, ByVal jpgWidth As Integer, ByVal jpgHeight As Integer, ByVal jpgBitsPerComponent As Integer, ByVal jpgBitsPerPixel As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean

        'Declarations
        Dim objectID As Integer
        Dim objectgen As Integer
        Dim origName As String
        Dim filePosOfObject As Long
        Dim resourceString As String

        Dim jpgFileLen As Integer
        Dim jpgColorSpaceName As String

        Dim withinPage As Boolean

        'If we are writing a page stream or an XObject form template then cancel
        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        'Test for creating resource from within PDF stream
        If PDFwrite_FormStreamStartOffset > 0 Then
            PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)
        End If

        'Set the initial object ID and generation ID
        objectID = PDFwrite_NextID
        objectgen = 0

        'If we already have used the current pdfResourceID then cancel
        If PDFwrite_IsResourceIDTaken(pdfImageID) Then Return False

        'Check if we already have a Resource that has the same original name
        origName = jpgFileName
        If PDFwrite_IsResourceOriginalNameTaken(origName) Then
            With PDFwrite_GetResourceIDMapFromOriginalName(origName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
                PDFwrite_AddImageResToArray(.resObjID, .resObjGen, .resObjOffset, pdfImageID, origName)
            End With
            Return True
        End If

        'Determine the byte length of the jpgFileName
        On Error Resume Next
        ' An error from FileLen, including a length too large for Integer, is swallowed and leaves
        ' jpgFileLen at 0. Nothing is written and NextID is unchanged.
        jpgFileLen = FileLen(jpgFileName)
        On Error GoTo 0

        'If the bytelen is less than one then cancel, file not found
        If jpgFileLen < 1 Then Return False

        'Determine the PDF colorspace
        Select Case jpgBitsPerPixel
            ' 8 and 16 bits per pixel map to DeviceGray, 24 to DeviceRGB and 32 to DeviceCMYK. Any
            ' other value falls back to DeviceRGB. /ColorTransform 0 tells the DCT decoder to
            ' apply no colour conversion.
            Case 8
                jpgColorSpaceName = "DeviceGray"
            Case 16
                jpgColorSpaceName = "DeviceGray"
            Case 24
                jpgColorSpaceName = "DeviceRGB"
            Case 32
                jpgColorSpaceName = "DeviceCMYK"
            Case Else
                jpgColorSpaceName = "DeviceRGB"
        End Select

        'Set the Resource Dictionary string
        resourceString = objectID & " " & objectgen & " obj" & vbLf _
                    & "<</Type /XObject" & vbLf _
                    & "/Subtype /Image" & vbLf _
                    & "/Filter /DCTDecode" & vbLf _
                    & "/ColorTransform 0" & vbLf _
                    & "/BitsPerComponent " & jpgBitsPerComponent & vbLf _
                    & "/ColorSpace /" & jpgColorSpaceName & vbLf _
                    & "/Width " & jpgWidth & vbLf _
                    & "/Height " & jpgHeight & vbLf _
                    & "/Length " & jpgFileLen & ">>" & vbLf _
                    & "stream" & vbLf
        'NOTE - We will write the trailer strings later

        'Determine the filepos of the object
        filePosOfObject = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        'Add the resource to the pdfResourceArray
        withinPage = PDFwrite_AddResToArray(pdfFileName, objectID, objectgen, pdfFileName, filePosOfObject, "/XObject") 'NOTE - No Requirements string
        ' The recorded offset is the start of the object header, not of the image bytes that
        ' follow it.
        withinPage = PDFwrite_AddImageResToArray(objectID, objectgen, filePosOfObject, pdfImageID, origName)

        'Write the Resource Dictionary string to the file
        withinPage = PDFwrite_WriteString(pdfFileName, resourceString, pdfOpenFileNumber)

        'Write the JPG stream to the file (no filters and without the trailing eol char)
        withinPage = PDFwrite_WriteBytesFromFile(pdfFileName, jpgFileName, 1, jpgFileLen, pdfOpenFileNumber, -1) 'NOTE - This long syntax is necessary to select the correct overloaded method

        'Write the stream trailer strings
        withinPage = PDFwrite_WriteString(pdfFileName, vbLf _
                             & "endstream" & vbLf _
                             & "endobj" & vbLf, _
                             pdfOpenFileNumber)

        'Increment the objectID
        PDFwrite_NextID += 1

        'Return True
        PDFwrite_AddRes_Jpeg = withinPage

    End Function

    ''' <summary>
    ''' Writes a JPEG image XObject from an open stream. Returns False when a page stream is open,
    ''' the ID is taken or the stream is empty. An open form XObject is closed first.
    ''' </summary>
    Public Function PDFwrite_AddRes_JpegStream(ByVal pdfFileName As String, ByVal jpgStream As System.IO.Stream, ByVal jpgWidth As Integer, ByVal jpgHeight As Integer, ByVal jpgBitsPerComponent As Integer, ByVal jpgBitsPerPixel As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean

        'Declarations
        Dim objectID As Integer
        Dim objectgen As Integer
        Dim origName As String
        Dim filePosOfObject As Long
        Dim resourceString As String

        Dim jpgFileLen As Integer
        Dim jpgColorSpaceName As String

        Dim withinPage As Boolean

        'If we are writing a page stream or an XObject form template then cancel
        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        'Test for creating resource from within PDF stream
        If PDFwrite_FormStreamStartOffset > 0 Then
            PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)
        End If

        'Set the initial object ID and generation ID
        objectID = PDFwrite_NextID
        objectgen = 0

        'If we already have used the current pdfResourceID then cancel
        If PDFwrite_IsResourceIDTaken(pdfImageID) Then Return False

        'Check if we already have a Resource that has the same original name
        origName = "stream" & jpgStream.Length & "JPG" & PDF_FileLen(pdfFileName, pdfOpenFileNumber) 'isn't quite what's required but best concatenation of parameters to uniquely identify. Filenames can't be used as multiple streams may be written concurrently
        ' The name is built from the stream length and the current PDF length. A 5000-byte stream
        ' added when the PDF is 12000 bytes long gives "stream5000JPG12000". Every write lengthens
        ' the PDF, so a match is found only when nothing was written since an earlier stream of
        ' the same length. jpgStream must not be Nothing and must report Length, because this line
        ' reads it outside the error handler.
        If PDFwrite_IsResourceOriginalNameTaken(origName) Then
            With PDFwrite_GetResourceIDMapFromOriginalName(origName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
                PDFwrite_AddImageResToArray(.resObjID, .resObjGen, .resObjOffset, pdfImageID, origName)
            End With
            Return True
        End If

        'Determine the byte length of the jpgStream
        On Error Resume Next
        ' Length is a Long. An error here, including a length too large for Integer, skips the
        ' assignment and leaves jpgFileLen at 0, which the next test rejects.
        jpgFileLen = jpgStream.Length
        On Error GoTo 0

        'If the bytelen is less than one then cancel, empty stream
        If jpgFileLen < 1 Then Return False

        'Determine the PDF colorspace
        Select Case jpgBitsPerPixel
            Case 8
                jpgColorSpaceName = "DeviceGray"
            Case 16
                jpgColorSpaceName = "DeviceGray"
            Case 24
                jpgColorSpaceName = "DeviceRGB"
            Case 32
                jpgColorSpaceName = "DeviceCMYK"
            Case Else
                jpgColorSpaceName = "DeviceRGB"
        End Select

        'Set the Resource Dictionary string
        resourceString = objectID & " " & objectgen & " obj" & vbLf _
                    & "<</Type /XObject" & vbLf _
                    & "/Subtype /Image" & vbLf _
                    & "/Filter /DCTDecode" & vbLf _
                    & "/ColorTransform 0" & vbLf _
                    & "/BitsPerComponent " & jpgBitsPerComponent & vbLf _
                    & "/ColorSpace /" & jpgColorSpaceName & vbLf _
                    & "/Width " & jpgWidth & vbLf _
                    & "/Height " & jpgHeight & vbLf _
                    & "/Length " & jpgFileLen & ">>" & vbLf _
                    & "stream" & vbLf
        'NOTE - We will write the trailer strings later

        'Determine the filepos of the object
        filePosOfObject = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        'Add the resource to the pdfResourceArray
        withinPage = PDFwrite_AddResToArray(pdfFileName, objectID, objectgen, pdfFileName, filePosOfObject, "/XObject") 'NOTE - No Requirements string
        withinPage = PDFwrite_AddImageResToArray(objectID, objectgen, filePosOfObject, pdfImageID, origName)

        'Write the Resource Dictionary string to the file
        withinPage = PDFwrite_WriteString(pdfFileName, resourceString, pdfOpenFileNumber)

        'Write the JPG stream to the file (no filters and without the trailing eol char)
        withinPage = PDFwrite_WriteStream(pdfFileName, jpgStream, pdfOpenFileNumber)

        'Write the stream trailer strings
        withinPage = PDFwrite_WriteString(pdfFileName, vbLf _
                             & "endstream" & vbLf _
                             & "endobj" & vbLf, _
                             pdfOpenFileNumber)

        'Increment the objectID
        PDFwrite_NextID += 1

        'Return True
        PDFwrite_AddRes_JpegStream = withinPage

    End Function

    ''' <summary>
    ''' Writes a JPEG held in a byte array as an image XObject. The array ID itself is the original
    ''' name. /Length and the written bytes both come from the whole array.
    ''' </summary>
    Public Function PDFwrite_AddRes_JpegBytes(ByVal pdfFileName As String, ByVal jpgWidth As Integer, ByVal jpgHeight As Integer, ByVal jpgBitsPerComponent As Integer, ByVal jpgBitsPerPixel As Integer, ByRef jpegImageBytes() As Byte, ByVal jpegImageByteCount As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean

        'Declarations
        Dim objectID As Integer
        Dim objectgen As Integer
        Dim origName As String
        Dim filePosOfObject As Long
        Dim resourceString As String

        Dim jpgFileLen As Integer
        Dim jpgColorSpaceName As String

        Dim withinPage As Boolean

        'If we are writing a page stream or an XObject form template then cancel
        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        'Test for creating resource from within PDF stream
        If PDFwrite_FormStreamStartOffset > 0 Then
            PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)
        End If

        'Set the initial object ID and generation ID
        objectID = PDFwrite_NextID
        objectgen = 0

        'If we already have used the current pdfResourceID then cancel
        If PDFwrite_IsResourceIDTaken(pdfImageID) Then Return False

        'Check if we already have a Resource that has the same original name
        origName = pdfImageID
        If PDFwrite_IsResourceOriginalNameTaken(origName) Then
            With PDFwrite_GetResourceIDMapFromOriginalName(origName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
                PDFwrite_AddImageResToArray(.resObjID, .resObjGen, .resObjOffset, pdfImageID, origName)
            End With
            Return True
        End If

        'Determine the byte length of the jpegImageBytes
        On Error Resume Next
        ' A Nothing array throws here. The error is swallowed and leaves jpgFileLen at 0, so the
        ' call returns False without writing.
        jpgFileLen = jpegImageBytes.Length
        On Error GoTo 0

        'If the bytelen is less than one then cancel, no image data
        If jpgFileLen < 1 Then Return False

        'Determine the PDF colorspace
        Select Case jpgBitsPerPixel
            Case 8
                jpgColorSpaceName = "DeviceGray"
            Case 16
                jpgColorSpaceName = "DeviceGray"
            Case 24
                jpgColorSpaceName = "DeviceRGB"
            Case 32
                jpgColorSpaceName = "DeviceCMYK"
            Case Else
                jpgColorSpaceName = "DeviceRGB"
        End Select

        'Set the Resource Dictionary string
        resourceString = objectID & " " & objectgen & " obj" & vbLf _
                    & "<</Type /XObject" & vbLf _
                    & "/Subtype /Image" & vbLf _
                    & "/Filter /DCTDecode" & vbLf _
                    & "/ColorTransform 0" & vbLf _
                    & "/BitsPerComponent " & jpgBitsPerComponent & vbLf _
                    & "/ColorSpace /" & jpgColorSpaceName & vbLf _
                    & "/Width " & jpgWidth & vbLf _
                    & "/Height " & jpgHeight & vbLf _
                    & "/Length " & jpgFileLen & ">>" & vbLf _
                    & "stream" & vbLf
        'NOTE - We will write the trailer strings later

        'Determine the filepos of the object
        filePosOfObject = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        'Add the resource to the pdfResourceArray
        withinPage = PDFwrite_AddResToArray(pdfFileName, objectID, objectgen, pdfFileName, filePosOfObject, "/XObject") 'NOTE - No Requirements string
        withinPage = PDFwrite_AddImageResToArray(objectID, objectgen, filePosOfObject, pdfImageID, origName)

        'Write the Resource Dictionary string to the file
        withinPage = PDFwrite_WriteString(pdfFileName, resourceString, pdfOpenFileNumber)

        'Write the JPG stream to the file (no filters and without the trailing eol char)
        withinPage = PDFwrite_WriteBytes(pdfFileName, jpegImageBytes, pdfOpenFileNumber)

        'Write the stream trailer strings
        withinPage = PDFwrite_WriteString(pdfFileName, vbLf _
                             & "endstream" & vbLf _
                             & "endobj" & vbLf, _
                             pdfOpenFileNumber)

        'Increment the objectID
        PDFwrite_NextID += 1

        'Return True
        PDFwrite_AddRes_JpegBytes = withinPage

    End Function

    ''' <summary>
    ''' Writes a transparency group as two objects: a group dictionary with colour space DeviceCMYK,
    ''' then a Form XObject that points to it. Returns False when a page stream is open or
    ''' pdfGroupID is taken. An open form XObject is closed first. Nothing is reused by original
    ''' name.
    ''' </summary>
    Public Function PDFwrite_AddRes_TransparencyGroup(ByVal pdfFileName As String, ByVal pdfGroupID As String, ByRef grpObjectIDs() As String, ByVal grpObjectCount As Integer, ByVal grpBox_Width As Double, ByVal grpBox_Height As Double, ByVal grpExtGStateID As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean

        Dim groupContentString As String
        Dim stringLength As Integer
        Dim cLoop, rLoop As Integer

        Dim gs_filePosOfObject As Long
        Dim gs_objgen As Integer
        Dim gs_objID As Integer
        Dim gs_resourceString As String

        Dim objectgen As Integer
        Dim objectID As Integer
        Dim filePosOfObject As Long
        Dim resourceString As String

        Dim withinPage As Boolean

        Dim cResCount As Integer
        Dim cResIdentifiers() As String
        Dim cResTypes() As String
        Dim cIDMap As pdfResourceIDMap

        'If we are writing a page stream or an XObject form template then cancel
        If PDFwrite_PageStreamStartOffset > 0 Then Return False
        'Test for creating resource from within PDF stream
        If PDFwrite_FormStreamStartOffset > 0 Then
            PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)
        End If

        'If we already have used the current pdfResourceID then cancel
        If PDFwrite_IsResourceIDTaken(pdfGroupID) Then Return False

        'Strip any leading "/" from the resource name
        If Left(grpExtGStateID, 1) = "/" Then grpExtGStateID = Mid(grpExtGStateID, 2)

        'Initialise the requirements array with the references to the low alpha Graphic State dictionary required for the transparency group (desired background colour)
        cResCount = 1
        ' Entry 0 is always the ExtGState, so cResCount starts at 1. For objects A needing F1 and
        ' B needing nothing, the list becomes GS, F1, A, B with a count of 4.
        ReDim cResIdentifiers(0)
        ReDim cResTypes(0)
        cResIdentifiers(0) = grpExtGStateID
        cResTypes(0) = "/ExtGState"

        'Assemble the group appearance stream string
        groupContentString = ""

        'Add a q/Q pair to preserve state
        groupContentString &= "q" & vbLf

        'Turn on the low alpha Graphic State dictionary required for the current transparency group (desired background colour)
        groupContentString &= "/" & grpExtGStateID & " gs" & vbLf

        'Loop through each grouped object ID. For each ID determine the resource requirements. Generate an array of identifiers and type categories required in a shared resources dictionary
        For cLoop = 0 To grpObjectCount - 1

            'Get the Resource Map object for the current object ID
            cIDMap = PDFwrite_GetResourceIDMapFromID(grpObjectIDs(cLoop), PDFwrite_ImageResArray, PDFwrite_ImageResCount)

            'Retrieve the resources required by the whole object
            'Loop thru resource requirements for the object and add them to the resource list
            For rLoop = 0 To cIDMap.resRequirementCount - 1

                'redim preserve cResources array by 1 element
                ReDim Preserve cResIdentifiers(cResCount)
                ReDim Preserve cResTypes(cResCount)

                cResIdentifiers(cResCount) = cIDMap.resRequirements(rLoop).resIdentifier
                cResTypes(cResCount) = cIDMap.resRequirements(rLoop).resType

                'Increment the iterator
                cResCount += 1

            Next rLoop

            'Add a redundant string stating that this object reference resource is required to that objects resource analysis code can correctly process and allocate object refs in the pdf resource dictionary (that are declared in the parent object of course)
            groupContentString &= "/" & grpObjectIDs(cLoop) & " Do" & vbLf

            'Add the object to the resource list as a requirement for the group
            ReDim Preserve cResIdentifiers(cResCount)
            ReDim Preserve cResTypes(cResCount)
            cResIdentifiers(cResCount) = grpObjectIDs(cLoop)
            cResTypes(cResCount) = "/XObject"

            'Increment the iterator
            cResCount += 1

        Next cLoop

        'Add a q/Q pair to preserve state
        groupContentString &= "Q" & vbLf

        'Determine the length of the group appearance content string
        stringLength = Len(groupContentString)

        'Set the Group Subsidiary dictionary string
        '--------------------------------------------------------------------------------

        'Set the initial object ID and generation ID
        gs_objID = PDFwrite_NextID
        ' The form refers to this dictionary as gs_objID R, so it must be numbered, registered and
        ' written before the form. With NextID at 30, the dictionary is 30, the form is 31 and
        ' NextID ends at 32.
        gs_objgen = 0

        'Assemble the Group Dictionary string
        gs_resourceString = PDF_BuildGroupDictionaryString(gs_objID, gs_objgen, "DeviceCMYK")

        'Determine the filepos of the object
        gs_filePosOfObject = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1

        'Add the resource to the pdfResourceArray BEFORE any dependent resources
        withinPage = PDFwrite_AddResToArray(pdfFileName, gs_objID, gs_objgen, pdfFileName, gs_filePosOfObject, "/Group")

        'Write the Group Dictionary string to the file
        withinPage = PDFwrite_WriteString(pdfFileName, gs_resourceString, pdfOpenFileNumber)

        'Increment the objectID
        PDFwrite_NextID += 1


        'Set the Group object string
        '--------------------------------------------------------------------------------

        'Set the initial object ID and generation ID
        objectID = PDFwrite_NextID
        objectgen = 0

        'Assemble the Group object string
        resourceString = objectID & " " & objectgen & " obj" & vbLf _
                    & "<</Type /XObject" & vbLf _
                    & "/Subtype /Form" & vbLf _
                    & "/Group " & gs_objID & " " & gs_objgen & " R" & vbLf _
                    & "/BBox [0 0 " & PDF_FormatNumber(grpBox_Width) & " " & PDF_FormatNumber(grpBox_Height) & "]" & vbLf _
                    & "/Length " & stringLength & vbLf _
                    & ">>" & vbLf _
                    & "stream" & vbLf _
                    & groupContentString _
                    & "endstream" & vbLf _
                    & "endobj" & vbLf


        'Determine the filepos of the object
        filePosOfObject = (PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1)

        'Add the resource to the pdfResourceArray and update the array of resource identifiers and types required by the transparency group - This is an override of the usual method because object references created within a resource (low alpha object requirement within the group object reference list) need to be added as requirements BEFORE any sub-resource references, hence the manual sorting is no longer applicable
        withinPage = PDFwrite_AddResToArray(pdfFileName, objectID, objectgen, pdfFileName, filePosOfObject, "/XObject")
        ' The extended form stores the prebuilt requirement list and uses pdfGroupID as both the
        ' ID and the original name.
        withinPage = PDFwrite_AddImageResToArrayEX(objectID, objectgen, filePosOfObject, pdfGroupID, pdfGroupID, cResIdentifiers, cResTypes, cResCount)

        'Write the Group object string to the file
        withinPage = PDFwrite_WriteString(pdfFileName, resourceString, pdfOpenFileNumber)

        'Return True
        PDFwrite_AddRes_TransparencyGroup = withinPage

        'Increment the objectID
        PDFwrite_NextID += 1

    End Function

#End Region

End Class
