Partial Friend Class clsPDF

    ''' <summary>
    ''' Writes a transparency group as two objects: a /Group dictionary and a form XObject that
    ''' draws each listed image at its position and size under one ExtGState. The form is registered
    ''' as an image resource under pdfGroupID, so pages draw it with Do like an image. Returns False
    ''' if a page is open or the ID is taken.
    ''' </summary>
    Public Function PDFwrite_AddRes_TransparencyGroupEX(ByVal pdfFileName As String, ByVal pdfGroupID As String, ByRef grpObjectIDs() As String, ByRef grpObjectPositionsX() As Double, ByRef grpObjectPositionsY() As Double, ByRef grpObjectSizesX() As Double, ByRef grpObjectSizesY() As Double, ByVal grpObjectCount As Integer, ByVal grpBox_Width As Double, ByVal grpBox_Height As Double, ByVal grpExtGStateID As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean
        ' Currently, OnScreenTransparency Groups are implemented using XObject Forms. This adds next step of resource entry.

        ' * demonstration (Transparency Group)

        ' /Alpha2 << /CA 0.2 >>
        ' 6 0 obj
        ' << /Type /ExtGState
        ' /ca 0.6
        ' >>
        ' endobj

        ' Build an XObject First 
        ' 11 0 obj
        ' << /Type /XObject
        ' /Subtype /Form
        ' /Group 12 0 R
        ' /BBox [0 0 612 792]
        ' /Resources << /ExtGState << /Alpha2 6 0 R
        ' /Font << /F1 << /Type /Font 
        '                 /Subtype /Type1 
        '                 /BaseFont /Times-Roman 
        '                 >> 
        '         >>
        ' >>
        ' /Length 12
        ' >>
        ' stream
        ' /Alpha2 gs
        ' /F1 ( Transparent Text ) Tj
        ' endstream
        ' endobj

        ' the Group Dictionary
        ' 12 0 obj
        ' << /Type /Group
        ' /S /Transparency
        ' /CS /DeviceCMYK
        ' >>
        ' endobj

        ' Thereafter the Transparency Group XObject Form data can be used with the various transparent painting operators in the content stream.

        Dim strGrpContent As String
        Dim intGrpContentLen As Integer
        Dim intResObjID As Integer
        Dim intResObjGen As Integer
        Dim pdfResReqName As String
        Dim lngObjOffset As Long
        Dim strGroupDictionary As String
        Dim blnReturnValue As Boolean

        ' Refuse while a page stream is open; nothing has been written yet.
        If PDFwrite_PageStreamStartOffset > 0 Then
            PDFwrite_AddRes_TransparencyGroupEX = False
            Exit Function
        End If

        ' Finish off any Form XObjects
        If PDFwrite_FormStreamStartOffset > 0 Then
            ' Close an open form first so the group objects are not appended inside its stream.
            PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)
        End If

        ' A duplicate group ID is rejected before any object number is used.
        If PDFwrite_IsResourceIDTaken(pdfGroupID) = True Then
            PDFwrite_AddRes_TransparencyGroupEX = False
            Exit Function
        End If

        ' Get the Resource IDs of the XObjectImages
        If Left(grpExtGStateID, 1) = "/" Then
            ' The content stream adds its own slash, so a leading one is dropped. For example,
            ' "/Alpha2" becomes "Alpha2" and is written as "/Alpha2 gs".
            grpExtGStateID = Mid(grpExtGStateID, 2)
        End If
        Dim intArrayCount As Integer
        ' Entry 0 is always the ExtGState. Later entries are appended one at a time, and
        ' intArrayCount stays equal to the number of used entries.
        Dim arrResNames(0) As String
        Dim arrResTypes(0) As String
        arrResNames(0) = grpExtGStateID
        arrResTypes(0) = "/ExtGState"
        intArrayCount = 1
        Dim ri As Integer
        Dim rxmap As pdfResourceIDMap
        Dim ric As Integer


        '' Setup variables for the group content stream
        strGrpContent = ""
        ' The outer q is matched by the final Q, so the gs setting does not outlast the group.
        strGrpContent = strGrpContent & "q" & vbLf

        ' a: Set the graphics state
        strGrpContent = strGrpContent & "/" & grpExtGStateID & " gs" & vbLf

        ' b: Draw the XObjectImage 
        For ri = 0 To grpObjectCount - 1

            ' The image's own requirements, such as a colour space, are copied into the form's
            ' list so the form's resources name everything the image needs.
            rxmap = PDFwrite_GetResourceIDMapFromID(grpObjectIDs(ri), PDFwrite_ImageResArray, PDFwrite_ImageResCount)


            ' dimg: add the individual resources
            For ric = 0 To (rxmap.resRequirementCount - 1)
                ' Both arrays grow together by one slot, keeping names and types at the same
                ' index.
                ReDim Preserve arrResNames(intArrayCount)
                ReDim Preserve arrResTypes(intArrayCount)
                arrResNames(intArrayCount) = rxmap.resRequirements(ric).resIdentifier
                arrResTypes(intArrayCount) = rxmap.resRequirements(ric).resType
                intArrayCount = intArrayCount + 1
            Next


            ' draw image
            strGrpContent = strGrpContent & "q" & vbLf

            ' (position)
            strGrpContent = strGrpContent & "1 0 0 1 " & PDF_FormatNumber(grpObjectPositionsX(ri)) & " " & PDF_FormatNumber(grpObjectPositionsY(ri)) & " cm" & vbLf

            ' (scale) - 1x1 to PageDim
            strGrpContent = strGrpContent & PDF_FormatNumber(grpObjectSizesX(ri)) & " 0 0 " & PDF_FormatNumber(grpObjectSizesY(ri)) & " 0 0 cm" & vbLf

            ' (draw image)
            strGrpContent = strGrpContent & "/" & grpObjectIDs(ri) & " Do" & vbLf
            ' Q restores the matrix, so each object's translate-then-scale applies only to that
            ' object. For example, position 100,200 and size 50x80 map the unit image square onto
            ' 100..150 by 200..280.
            strGrpContent = strGrpContent & "Q" & vbLf

            ' The image itself is listed as an /XObject requirement after its own dependencies.
            ReDim Preserve arrResNames(intArrayCount)
            ReDim Preserve arrResTypes(intArrayCount)
            arrResNames(intArrayCount) = grpObjectIDs(ri)
            arrResTypes(intArrayCount) = "/XObject"
            intArrayCount = intArrayCount + 1
        Next

        ' Closes the q opened before the gs line.
        strGrpContent = strGrpContent & "Q" & vbLf
        ' Measured before the stream is wrapped, so it counts only the content between "stream"
        ' and "endstream", including the last line feed.
        intGrpContentLen = Len(strGrpContent)

        '' Create the Group Dictionary Object (Immediate)

        ' Collect Dictionary Settings
        pdfResReqName = pdfGroupID
        ' The group dictionary takes the current number and the form takes the next one. For
        ' example, NextID 11 gives group 11 and form 12, and NextID ends at 13.
        intResObjID = PDFwrite_NextID
        intResObjGen = 0

        ' Build the set of Dictionary Items
        strGroupDictionary = PDF_BuildGroupDictionaryString(intResObjID, intResObjGen, "DeviceCMYK")

        ' Record Dictionary into resources
        lngObjOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        ' The offset is recorded before the write, because writing moves the end of the file.
        blnReturnValue = PDFwrite_AddResToArray(pdfFileName, intResObjID, intResObjGen, pdfFileName, lngObjOffset, "/Group")

        ' Write Group Dictionary Out
        blnReturnValue = (PDFwrite_WriteString(pdfFileName, strGroupDictionary, pdfOpenFileNumber))

        '' Create the Form XObject (Immediate)

        ' collect resources
        PDFwrite_NextID = PDFwrite_NextID + 1
        Dim intFormObjID As Integer
        ' The form's number follows the group's, and its /Group entry refers back to the group
        ' object.
        intFormObjID = PDFwrite_NextID
        Dim intFormObjGen As Integer
        intFormObjGen = 0

        ' build the Form XObject
        Dim strFormXObject As String
        strFormXObject = intFormObjID & " " & intFormObjGen & " obj" & vbLf
        strFormXObject = strFormXObject & "<</Type /XObject" & vbLf
        strFormXObject = strFormXObject & "/Subtype /Form" & vbLf
        strFormXObject = strFormXObject & "/Group " & intResObjID & " " & intResObjGen & " R" & vbLf
        strFormXObject = strFormXObject & "/BBox [0 0 " & PDF_FormatNumber(grpBox_Width) & " " & PDF_FormatNumber(grpBox_Height) & "]" & vbLf
        ' The length of the content written between stream and endstream.
        strFormXObject = strFormXObject & "/Length " & intGrpContentLen & vbLf
        strFormXObject = strFormXObject & ">>" & vbLf
        strFormXObject = strFormXObject & "stream" & vbLf
        strFormXObject = strFormXObject & strGrpContent
        strFormXObject = strFormXObject & "endstream" & vbLf
        strFormXObject = strFormXObject & "endobj" & vbLf

        lngObjOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1
        ' Recorded both as a plain object and as an image resource. The second entry carries the
        ' collected ExtGState, image and requirement names for page resource dictionaries.
        blnReturnValue = PDFwrite_AddResToArray(pdfFileName, intFormObjID, intFormObjGen, pdfFileName, lngObjOffset, "/XObject")
        blnReturnValue = PDFwrite_AddImageResToArrayEX(intFormObjID, intFormObjGen, lngObjOffset, pdfGroupID, pdfResReqName, arrResNames, arrResTypes, intArrayCount)


        ' write Form XObject
        blnReturnValue = PDFwrite_WriteString(pdfFileName, strFormXObject, pdfOpenFileNumber)

        '' provide success feedback 
        PDFwrite_AddRes_TransparencyGroupEX = blnReturnValue

        ' Advanced past the form, so the next resource gets a fresh number.
        PDFwrite_NextID = PDFwrite_NextID + 1
    End Function

    ''' <summary>
    ''' Copies a JPEG 2000 file unchanged into a /JPXDecode image object. When the same file was
    ''' already added, the new ID is only mapped to the existing object and nothing is written.
    ''' </summary>
    Public Function PDFwrite_AddRes_Jpeg2000(ByVal pdfFileName As String, ByVal jpgFileName As String, ByVal jpgWidth As Integer, ByVal jpgHeight As Integer, ByVal jpgBitsPerComponent As Integer, ByVal jpgBitsPerPixel As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean
        ' To add a JPEG2000 image

        Dim lngJpgFileLen As Integer
        Dim intThisResObjID As Integer
        Dim intThisResObjGen As Integer
        Dim strImgResReqName As String
        Dim lngImgResOffset As Long
        Dim blnReturnValue As Boolean
        Dim pdfResObjHeader As String
        Dim pdfColorSpace As String

        ''''''''''''''''''''''

        ' Make sure no pages are open
        If PDFwrite_PageStreamStartOffset > 0 Then
            PDFwrite_AddRes_Jpeg2000 = False
            Exit Function
        End If

        ' Finish off any Form XObjects
        If PDFwrite_FormStreamStartOffset > 0 Then
            PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)
        End If

        ' Rest of the code
        intThisResObjID = PDFwrite_NextID
        ' Taken before the checks but only advanced once an object is written, so a rejected call
        ' leaves the number for the next resource.
        intThisResObjGen = 0

        ' Each image ID may be registered once; a duplicate returns False.
        If PDFwrite_IsResourceIDTaken(pdfImageID) = True Then
            PDFwrite_AddRes_Jpeg2000 = False
            Exit Function
        End If

        ' The source file name is the reuse key: one file added under several IDs shares a single
        ' image object.
        strImgResReqName = jpgFileName

        ' Check if the Resources has already been created
        If PDFwrite_IsResourceOriginalNameTaken(strImgResReqName) = True Then
            ' the Resource has already been added to the Page
            Dim prsmap As pdfResourceIDMap
            ' Reuse writes nothing and leaves NextID alone; only the new ID is recorded against
            ' the existing object and offset.
            prsmap = PDFwrite_GetResourceIDMapFromOriginalName(strImgResReqName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)

            ' add the existing Resource
            blnReturnValue = PDFwrite_AddImageResToArray(prsmap.resObjID, prsmap.resObjGen, prsmap.resObjOffset, pdfImageID, strImgResReqName)
            PDFwrite_AddRes_Jpeg2000 = True
            Exit Function
        End If

        ' Check if the JPEG2000 file is ok
        On Error Resume Next
        ' A missing or unreadable file, or one too long for an Integer, leaves the length at 0,
        ' which is rejected below.
        lngJpgFileLen = FileLen(jpgFileName)
        On Error GoTo 0

        ' An empty file is rejected as well as a missing one.
        If lngJpgFileLen < 1 Then
            PDFwrite_AddRes_Jpeg2000 = False
            Exit Function
        End If

        ' calculate header
        ' For JPEG image ...
        Select Case jpgBitsPerPixel
            ' The colour space is chosen from bits per pixel: 8 and 16 give DeviceGray, 24 gives
            ' DeviceRGB, 32 gives DeviceCMYK, and any other value falls back to DeviceRGB.
            Case 8
                pdfColorSpace = "DeviceGray"
            Case 16
                pdfColorSpace = "DeviceGray"
            Case 24
                pdfColorSpace = "DeviceRGB"
            Case 32
                pdfColorSpace = "DeviceCMYK"
            Case Else
                pdfColorSpace = "DeviceRGB"
        End Select

        ' Write out the resource object information
        pdfResObjHeader = intThisResObjID & " " & intThisResObjGen & _
                          " obj" & vbLf & "<</Type /XObject" & vbLf & _
                          "/Subtype /Image" & vbLf & _
                          "/Filter /JPXDecode" & vbLf & _
                          "/BitsPerComponent " & CStr(jpgBitsPerComponent) & vbLf & _
                          "/ColorSpace /" & pdfColorSpace & vbLf & _
                          "/Width " & CStr(jpgWidth) & vbLf & _
                          "/Height " & CStr(jpgHeight) & vbLf & _
                          "/Length " & CStr(lngJpgFileLen) & ">>" & vbLf & _
                          "stream" & vbLf


        'Write out Resource Header
        lngImgResOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1 ' File offset
        ' The offset is captured before the header is written, so it points at the "N 0 obj" line.
        blnReturnValue = PDFwrite_AddResToArray(pdfFileName, intThisResObjID, intThisResObjGen, pdfFileName, lngImgResOffset, "/XObject")
        blnReturnValue = PDFwrite_AddImageResToArray(intThisResObjID, intThisResObjGen, lngImgResOffset, pdfImageID, strImgResReqName)

        ' The header ends with "stream" and a line feed; the file bytes must follow directly.
        blnReturnValue = PDFwrite_WriteString(pdfFileName, pdfResObjHeader, pdfOpenFileNumber)

        ' Copy and Write the JPEG 2000 image stream
        blnReturnValue = PDFwrite_WriteBytesFromFile(pdfFileName, jpgFileName, 1, lngJpgFileLen, pdfOpenFileNumber, -1)

        ' write out the Resource Footer
        blnReturnValue = PDFwrite_WriteString(pdfFileName, vbLf & "endstream" & vbLf & "endobj" & vbLf, pdfOpenFileNumber)

        ' increment the resource object id 
        PDFwrite_NextID = PDFwrite_NextID + 1
        ' Reports only the result of the last write.
        PDFwrite_AddRes_Jpeg2000 = blnReturnValue

    End Function

    ''' <summary>
    ''' Writes a JPEG file as a /DCTDecode image whose /ColorSpace refers to a colour space object
    ''' registered earlier under newColorSpaceID.
    ''' </summary>
    Public Function PDFwrite_AddRes_Jpeg_WithNewColorSpace(ByVal pdfFileName As String, ByVal jpgFileName As String, ByVal jpgWidth As Integer, ByVal jpgHeight As Integer, ByVal jpgBitsPerComponent As Integer, ByVal jpgBitsPerPixel As Integer, ByVal pdfImageID As String, ByVal newColorSpaceID As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean
        ' To add a JPEG image when the ColorSpace has to be one already added to the Resource Dictionary

        Dim lngJpgFileLen As Integer
        Dim intCspaceObjID As Integer
        Dim intCspaceObjGen As Integer
        Dim intThisResObjID As Integer
        Dim intThisResObjGen As Integer
        Dim strImgResReqName As String
        Dim lngImgResOffset As Long
        Dim blnReturnValue As Boolean
        Dim pdfResObjHeader As String
        Dim pdfColorSpace As String
        Dim arrResNames(0) As String
        Dim arrResTypes(0) As String
        Dim rxmap As pdfResourceIDMap

        ''''''''''''''''''''''

        ' Make sure no pages are open
        If PDFwrite_PageStreamStartOffset > 0 Then
            PDFwrite_AddRes_Jpeg_WithNewColorSpace = False
            Exit Function
        End If

        ' Finish off any Form XObjects
        If PDFwrite_FormStreamStartOffset > 0 Then
            PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)
        End If

        '' Rest of the code

        ' Get the ColorSpace IDs if it has already been added to the page
        Dim rcsmap As pdfResourceIDMap
        ' The colour space must already be registered. An empty resIdentifier means it was not
        ' found. Debug.Assert stops only debug builds; release builds just return False.
        rcsmap = PDFwrite_GetResourceIDMapFromID(newColorSpaceID, PDFwrite_CSpaceResArray, PDFwrite_CSpaceResCount)
        If rcsmap.resIdentifier = "" Then
            ' the ColorSpace has not already been defined
            Debug.Assert(False, "Error: ColorSpace needs to be written to the Page first!")

            PDFwrite_AddRes_Jpeg_WithNewColorSpace = False
            Exit Function
        Else
            intCspaceObjID = rcsmap.resObjID
            intCspaceObjGen = rcsmap.resObjGen
        End If

        ' Same numbering rule as the other writers: this number is used only if an object is
        ' written.
        intThisResObjID = PDFwrite_NextID
        intThisResObjGen = 0

        If PDFwrite_IsResourceIDTaken(pdfImageID) = True Then
            PDFwrite_AddRes_Jpeg_WithNewColorSpace = False
            Exit Function
        End If

        ' Reuse is keyed by the JPEG file name, as for JPEG 2000 images.
        strImgResReqName = jpgFileName

        ' Check if the Resources has already been created
        If PDFwrite_IsResourceOriginalNameTaken(strImgResReqName) = True Then
            Dim prsmap As pdfResourceIDMap

            ' the Resource has already been added to the Page
            prsmap = PDFwrite_GetResourceIDMapFromOriginalName(strImgResReqName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)

            ' add the existing Resource
            arrResNames(0) = newColorSpaceID
            arrResTypes(0) = "/ColorSpace"
            ' A reused image still lists the colour space as a requirement, so pages that draw it
            ' also name that colour space.
            blnReturnValue = PDFwrite_AddImageResToArrayEX(prsmap.resObjID, prsmap.resObjGen, prsmap.resObjOffset, pdfImageID, strImgResReqName, arrResNames, arrResTypes, 1)
            PDFwrite_AddRes_Jpeg_WithNewColorSpace = True
            Exit Function
        End If

        ' Check if the JPEG file is ok
        On Error Resume Next
        ' A missing file, or one too long for an Integer, leaves the length at 0 and the call
        ' returns False.
        lngJpgFileLen = FileLen(jpgFileName)
        On Error GoTo 0

        If lngJpgFileLen < 1 Then
            PDFwrite_AddRes_Jpeg_WithNewColorSpace = False
            Exit Function
        End If

        '' Calculate header

        ' For JPEG image ... write out the resource object information


        pdfResObjHeader = intThisResObjID & " " & intThisResObjGen & _
                          " obj" & vbLf & "<</Type /XObject" & vbLf & _
                          "/Subtype /Image" & vbLf & _
                          "/Filter /DCTDecode" & vbLf & _
                          "/BitsPerComponent " & CStr(jpgBitsPerComponent) & vbLf & _
                          "/ColorSpace " & CStr(intCspaceObjID) & " " & CStr(intCspaceObjGen) & " R" & vbLf & _
                          "/Width " & CStr(jpgWidth) & vbLf & _
                          "/Height " & CStr(jpgHeight) & vbLf & _
                          "/Length " & CStr(lngJpgFileLen) & ">>" & vbLf & _
                          "stream" & vbLf


        'Write out Resource Header
        lngImgResOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1 ' File offset
        ' The colour space goes into the header by object number, and into the resource list by
        ' name for page dictionaries.
        blnReturnValue = PDFwrite_AddResToArray(pdfFileName, intThisResObjID, intThisResObjGen, pdfFileName, lngImgResOffset, "/XObject")
        arrResNames(0) = newColorSpaceID
        arrResTypes(0) = "/ColorSpace"
        blnReturnValue = PDFwrite_AddImageResToArrayEX(intThisResObjID, intThisResObjGen, lngImgResOffset, pdfImageID, strImgResReqName, arrResNames, arrResTypes, 1)

        ' Header, raw file bytes and footer are written in this order and must not be interleaved
        ' with other writes.
        blnReturnValue = PDFwrite_WriteString(pdfFileName, pdfResObjHeader, pdfOpenFileNumber)

        ' Copy and Write the JPEG image stream

        blnReturnValue = PDFwrite_WriteBytesFromFile(pdfFileName, jpgFileName, 1, lngJpgFileLen, pdfOpenFileNumber, -1)

        ' write out the Resource Footer
        blnReturnValue = PDFwrite_WriteString(pdfFileName, vbLf & "endstream" & vbLf & "endobj" & vbLf, pdfOpenFileNumber)

        ' Advanced only after a new image object is written.
        PDFwrite_NextID = PDFwrite_NextID + 1
        PDFwrite_AddRes_Jpeg_WithNewColorSpace = blnReturnValue

    End Function

    ''' <summary>
    ''' Writes a type 4 (PostScript calculator) function object with the given Domain, Range and
    ''' body. A function ID already recorded as an original name is reused without writing.
    ''' </summary>
    Public Function PDFwrite_AddRes_PostScriptFunction(ByVal pdfFileName As String, ByVal psFunctionDomain As String, ByVal psFunctionRange As String, ByVal psFunctionStream As String, ByVal psFunctionID As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean
        ' to add a Post Script Function
        '
        '     '      Adds the Resource
        '     '      11 0 obj
        '     '      << /FunctionType 4
        '     '      /Domain [ 0 1 ]
        '     '      /Range [ 0 1 ]
        '     '      /ColorBurnMyFunction 
        '     'stream
        '     '{ 1 exch sub dup 0 lt { pop 0 } if exch dup 1 dt { pop 1 } if sub neg }
        '     'endstream
        '     'endobj

        Dim intThisResObjID As Integer
        Dim intThisResObjGen As Integer
        Dim strResReqName As String
        Dim lngResOffset As Long
        Dim blnReturnValue As Boolean
        Dim pdfResObjHeader As String
        Dim intFuncLen As Integer

        ''''''''''''''''''''''

        ' Rest of the code


        ' Make sure no pages are open
        If PDFwrite_PageStreamStartOffset > 0 Then
            PDFwrite_AddRes_PostScriptFunction = False
            Exit Function
        End If

        ' Finish off any Form XObjects
        If PDFwrite_FormStreamStartOffset > 0 Then
            PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)
        End If

        ' Tests for possible re-use support
        strResReqName = psFunctionID
        ' The reuse check runs before the taken-ID check. Adding the same function ID again maps
        ' to the existing object instead of returning False.
        If PDFwrite_IsResourceOriginalNameTaken(strResReqName) = True Then
            ' the Resource has already been added to the Page
            Dim prsmap As pdfResourceIDMap
            prsmap = PDFwrite_GetResourceIDMapFromOriginalName(strResReqName, PDFwrite_FuncResArray, PDFwrite_FuncResCount)
            ' add the existing Resource
            blnReturnValue = PDFwrite_AddFunctionResToArray(prsmap.resObjID, prsmap.resObjGen, prsmap.resObjOffset, psFunctionID, strResReqName)
            PDFwrite_AddRes_PostScriptFunction = True
            Exit Function
        End If

        ' Checks ... ... ...    
        If Left(psFunctionDomain, 1) <> "[" Then psFunctionDomain = "[" & psFunctionDomain
        ' Brackets are added only where missing. For example, "0 1" becomes "[0 1]" and "[0 1]" is
        ' left as it is.
        If Right(psFunctionDomain, 1) <> "]" Then psFunctionDomain = psFunctionDomain & "]"

        If Left(psFunctionRange, 1) <> "[" Then psFunctionRange = "[" & psFunctionRange
        If Right(psFunctionRange, 1) <> "]" Then psFunctionRange = psFunctionRange & "]"

        ' A type 4 body must be enclosed in braces. For example, "dup mul" becomes "{dup mul}".
        If Left(psFunctionStream, 1) <> "{" Then psFunctionStream = "{" & psFunctionStream
        If Right(psFunctionStream, 1) <> "}" Then psFunctionStream = psFunctionStream & "}"

        intThisResObjID = PDFwrite_NextID
        intThisResObjGen = 0

        ' A taken ID returns False without writing anything or using an object number.
        If PDFwrite_IsResourceIDTaken(psFunctionID) = True Then
            PDFwrite_AddRes_PostScriptFunction = False
        Else
            ' Counts the braced body only; the line feed before endstream is outside /Length.
            intFuncLen = Len(psFunctionStream)
            ' The whole object, stream and footer included, is written in one string.
            pdfResObjHeader = intThisResObjID & _
                              " " & intThisResObjGen & " obj" & vbLf & _
                              "<</FunctionType 4" & vbLf & _
                              "/Domain " & psFunctionDomain & vbLf & _
                              "/Range " & psFunctionRange & vbLf & _
                              "/Length " & intFuncLen & ">>" & vbLf & _
                              "stream" & vbLf & _
                              psFunctionStream & _
                              vbLf & "endstream" & vbLf & "endobj" & vbLf


            'Write Resource Header
            lngResOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1 ' File offset
            blnReturnValue = PDFwrite_AddResToArray(pdfFileName, intThisResObjID, intThisResObjGen, pdfFileName, lngResOffset, "Function")
            blnReturnValue = PDFwrite_AddFunctionResToArray(intThisResObjID, intThisResObjGen, lngResOffset, psFunctionID, strResReqName)
            blnReturnValue = PDFwrite_WriteString(pdfFileName, pdfResObjHeader, pdfOpenFileNumber)

            ' Advanced only on the branch that wrote an object.
            PDFwrite_NextID = PDFwrite_NextID + 1

            PDFwrite_AddRes_PostScriptFunction = blnReturnValue
        End If

    End Function

    ''' <summary>
    ''' Writes JPEG data held in memory as a /DCTDecode image that refers to an already registered
    ''' colour space.
    ''' </summary>
    Public Function PDFwrite_AddRes_JpegBytes_WithNewColorSpace(ByVal pdfFileName As String, ByVal jpgWidth As Integer, ByVal jpgHeight As Integer, ByVal jpgBitsPerComponent As Integer, ByVal newColorSpaceID As String, ByRef jpegImageBytes() As Byte, ByVal jpegImageByteCount As Integer, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean
        Dim intCspaceObjID As Integer
        Dim intCspaceObjGen As Integer
        Dim intThisResObjID As Integer
        Dim intThisResObjGen As Integer
        Dim strImgResReqName As String
        Dim lngImgResOffset As Long
        Dim blnReturnValue As Boolean
        Dim pdfResObjHeader As String
        Dim arrResNames(0) As String
        Dim arrResTypes(0) As String

        ''''''''''''''''''''''

        ' Make sure no pages are open
        If PDFwrite_PageStreamStartOffset > 0 Then
            PDFwrite_AddRes_JpegBytes_WithNewColorSpace = False
            Exit Function
        End If

        ' Finish off any Form XObjects
        If PDFwrite_FormStreamStartOffset > 0 Then
            PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)
        End If

        '' Rest of the code

        ' Get the ColorSpace IDs if it has already been added to the page
        Dim rcsmap As pdfResourceIDMap
        ' The colour space must already be registered, as in the file-based version.
        rcsmap = PDFwrite_GetResourceIDMapFromID(newColorSpaceID, PDFwrite_CSpaceResArray, PDFwrite_CSpaceResCount)
        If rcsmap.resIdentifier = "" Then
            ' the ColorSpace has not already been defined
            Debug.Assert(False, "Error: ColorSpace needs to be written to the Page first!")
            PDFwrite_AddRes_JpegBytes_WithNewColorSpace = False
            Exit Function
        Else
            intCspaceObjID = rcsmap.resObjID
            intCspaceObjGen = rcsmap.resObjGen
        End If

        intThisResObjID = PDFwrite_NextID
        intThisResObjGen = 0

        If PDFwrite_IsResourceIDTaken(pdfImageID) = True Then
            PDFwrite_AddRes_JpegBytes_WithNewColorSpace = False
            Exit Function
        End If

        ' Here the image ID itself is the reuse key, since there is no source file name.
        strImgResReqName = pdfImageID
        ' Check if the Resources has already been created
        If PDFwrite_IsResourceOriginalNameTaken(strImgResReqName) = True Then
            Dim prsmap As pdfResourceIDMap

            ' the Resource has already been added to the Page
            prsmap = PDFwrite_GetResourceIDMapFromOriginalName(strImgResReqName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)

            ' add the existing Resource
            arrResNames(0) = newColorSpaceID
            arrResTypes(0) = "/ColorSpace"
            blnReturnValue = PDFwrite_AddImageResToArrayEX(prsmap.resObjID, prsmap.resObjGen, prsmap.resObjOffset, pdfImageID, strImgResReqName, arrResNames, arrResTypes, 1)
            PDFwrite_AddRes_JpegBytes_WithNewColorSpace = True
            Exit Function
        End If

        ' calculate header
        pdfResObjHeader = intThisResObjID & " " & intThisResObjGen & _
                          " obj" & vbLf & "<</Type /XObject" & vbLf & _
                          "/Subtype /Image" & vbLf & _
                          "/Filter /DCTDecode" & vbLf & _
                          "/BitsPerComponent " & CStr(jpgBitsPerComponent) & vbLf & _
                          "/ColorSpace " & CStr(intCspaceObjID) & " " & CStr(intCspaceObjGen) & " R" & vbLf & _
                          "/Width " & CStr(jpgWidth) & vbLf & _
                          "/Height " & CStr(jpgHeight) & vbLf & _
                          "/Length " & CStr(jpegImageByteCount) & ">>" & vbLf & _
                          "stream" & vbLf

        'Write out Resource Header
        lngImgResOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1 ' File offset
        ' /Length uses jpegImageByteCount, so that count must equal the number of bytes written
        ' from the array.
        blnReturnValue = PDFwrite_AddResToArray(pdfFileName, intThisResObjID, intThisResObjGen, pdfFileName, lngImgResOffset, "/XObject")
        arrResNames(0) = newColorSpaceID
        arrResTypes(0) = "/ColorSpace"
        blnReturnValue = PDFwrite_AddImageResToArrayEX(intThisResObjID, intThisResObjGen, lngImgResOffset, pdfImageID, strImgResReqName, arrResNames, arrResTypes, 1)

        ' The header ends with "stream", and the image bytes must follow it directly.
        blnReturnValue = PDFwrite_WriteString(pdfFileName, pdfResObjHeader, pdfOpenFileNumber)

        ' write image data
        blnReturnValue = PDFwrite_WriteString(pdfFileName, ArrayB_GetString(jpegImageBytes, 0, jpegImageByteCount), pdfOpenFileNumber)

        ' write out the Resource Footer
        blnReturnValue = PDFwrite_WriteString(pdfFileName, vbLf & "endstream" & vbLf & "endobj" & vbLf, pdfOpenFileNumber)

        ' Advanced only after a new image object is written.
        PDFwrite_NextID = PDFwrite_NextID + 1
        PDFwrite_AddRes_JpegBytes_WithNewColorSpace = blnReturnValue


    End Function

    ''' <summary>
    ''' Opens an 8-bit /DCTDecode image object and writes only its header up to "stream". The caller
    ''' writes the data, closes the stream, and supplies the length object.
    ''' </summary>
    Public Function PDFwrite_AddRes_BeginImageData_Jpeg8bit(ByVal pdfFileName As String, ByVal jpgWidth As Integer, ByVal jpgHeight As Integer, ByVal newColorSpaceID As String, ByVal pdfImageID As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean
        Dim strColorSpace As String
        ' color
        Dim intCspaceObjID As Integer
        Dim intCspaceObjGen As Integer
        ' image
        Dim intThisResObjID As Integer
        Dim intThisResObjGen As Integer
        Dim strImgResReqName As String
        Dim lngImgResOffset As Long
        Dim blnReturnValue As Boolean
        Dim pdfResObjHeader As String

        ''''''''''''''''''''''

        ' Make sure no pages are open
        If PDFwrite_PageStreamStartOffset > 0 Then
            PDFwrite_AddRes_BeginImageData_Jpeg8bit = False
            Exit Function
        End If

        ' Finish off any Form XObjects
        If PDFwrite_FormStreamStartOffset > 0 Then
            PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)
        End If

        '' Rest of the code

        ' Build the Colorspace string
        If newColorSpaceID <> "" Then
            ' Get the ColorSpace IDs if it has already been added to the page
            Dim rcsmap As pdfResourceIDMap
            ' With an ID, the colour space must already be registered; otherwise DeviceGray is
            ' used.
            rcsmap = PDFwrite_GetResourceIDMapFromID(newColorSpaceID, PDFwrite_CSpaceResArray, PDFwrite_CSpaceResCount)
            If rcsmap.resIdentifier = "" Then
                ' the ColorSpace has not already been defined
                Debug.Assert(False, "Error: ColorSpace needs to be written to the Page first!")
                PDFwrite_AddRes_BeginImageData_Jpeg8bit = False
                Exit Function
            Else
                intCspaceObjID = rcsmap.resObjID
                intCspaceObjGen = rcsmap.resObjGen
                ' Refers to the colour space object by number; its name goes into the resource
                ' list below.
                strColorSpace = "/ColorSpace " & intCspaceObjID & " " & intCspaceObjGen & " R" & vbLf
            End If
        Else
            ' image does not refer to a colorspace object
            strColorSpace = "/ColorSpace /DeviceGray" & vbLf
        End If

        ' /Length is given as a reference to the object numbered one past this one, because the
        ' data size is not known yet.
        intThisResObjID = PDFwrite_NextID
        intThisResObjGen = 0

        ' A duplicate image ID returns False before anything is written.
        If PDFwrite_IsResourceIDTaken(pdfImageID) = True Then
            PDFwrite_AddRes_BeginImageData_Jpeg8bit = False
            Exit Function
        End If

        ' The image ID is the reuse key.
        strImgResReqName = pdfImageID

        ' Record the resource name so that it can be re-used in the future
        Dim arrResNames(0) As String
        Dim arrResTypes(0) As String
        If newColorSpaceID <> "" Then
            arrResNames(0) = newColorSpaceID
            arrResTypes(0) = "/ColorSpace"
        End If

        ' Check if the Resources has already been created
        If PDFwrite_IsResourceOriginalNameTaken(strImgResReqName) = True Then
            ' the Resource has already been added to the Page
            Dim prsmap As pdfResourceIDMap
            ' add the existing Resource
            prsmap = PDFwrite_GetResourceIDMapFromOriginalName(strImgResReqName, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
            ' Reuse writes nothing, so no open stream is left and no length object is expected.
            blnReturnValue = PDFwrite_AddImageResToArrayEX(prsmap.resObjID, prsmap.resObjGen, prsmap.resObjOffset, pdfImageID, strImgResReqName, arrResNames, arrResTypes, 1)
            PDFwrite_AddRes_BeginImageData_Jpeg8bit = True
            Exit Function
        End If

        ' calculate header
        pdfResObjHeader = intThisResObjID & " " & intThisResObjGen & _
                          " obj" & vbLf & _
                          "<</Type /XObject" & vbLf & _
                          "/Subtype /Image" & vbLf & _
                          "/Filter /DCTDecode" & vbLf & _
                          "/BitsPerComponent 8" & vbLf & _
                          strColorSpace & _
                          "/Width " & CStr(jpgWidth) & vbLf & _
                          "/Height " & CStr(jpgHeight) & vbLf & _
                          "/Length " & CStr(intThisResObjID + 1) & " 0 R" & " >>" & vbLf & _
                          "stream" & vbLf


        'Write out Resource Header
        lngImgResOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1 ' File offset
        ' The offset is recorded before the header so it points at the object start.
        blnReturnValue = PDFwrite_AddResToArray(pdfFileName, intThisResObjID, intThisResObjGen, pdfFileName, lngImgResOffset, "/XObject")

        ' Write out Resource Info
        blnReturnValue = PDFwrite_AddImageResToArrayEX(intThisResObjID, intThisResObjGen, lngImgResOffset, pdfImageID, strImgResReqName, arrResNames, arrResTypes, 1)

        ' The stream is left open: no data, endstream or endobj is written here.
        blnReturnValue = PDFwrite_WriteString(pdfFileName, pdfResObjHeader, pdfOpenFileNumber)

        ' NextID now equals the number that /Length refers to. The caller must give that number to
        ' the length object and must not let another resource take it first.
        PDFwrite_NextID = PDFwrite_NextID + 1
        PDFwrite_AddRes_BeginImageData_Jpeg8bit = blnReturnValue

    End Function

    ''' <summary>
    ''' Writes a /Separation colour space array of component name, alternate space and
    ''' tint-transform function. The function must already be written so its object number can be
    ''' referenced.
    ''' </summary>
    Public Function PDFwrite_AddRes_ColorSpace_Separation(ByVal pdfFileName As String, ByVal colorSpaceID As String, ByVal colorComponentName As String, ByVal outColorSpaceName As String, ByVal psFunctionID As String, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean
        ' This Colorspace allows drawing with a single colour component which can be altered without effecting the other colors which may
        ' be also drawn on the same page or fill area. It also, theoretically saves space as the colorSeparation is done directly and not
        ' an end result (using a JPEG Colorspace for example).
        ' The cost of drawing with a ColorSpace separation (or Indexed ColorSpace) is more CPU power is required (to calculate the output color).
        '
        '    '  11 0 obj
        '    '  [
        '    '  /Separation
        '    '  /OperatorName
        '    '  /DeviceRGB ...... indirectly via Function ID
        '    '  11 0 R
        '    '  ]
        '    '  endobj
        '
        ' The Output color space can be used with a JPEG image, or itself (see, Indexed color spaces, ICCBased color spaces, and CalRGB color
        ' spaces for alternative methods of defining precise color for display devices).
        ' Color spaces that contain a single component (such as CalGray spaces) are not suitable for use as an alternative color space in
        ' a Separation color space as the source color contains 2 components. Single component Spot Color profiles would be a more
        ' appropriate solution to solve this problem.
        ' (source clause 3.10.3.2.2 New Colorspaces "Separations"; "3rd Edition PDF" )

        Dim intThisResObjID As Integer
        Dim intThisResObjGen As Integer
        Dim strResReqName As String
        Dim lngResOffset As Long
        Dim blnReturnValue As Boolean
        Dim pdfResObjHeader As String
        ''''''''''''''''''''''

        ' Make sure no pages are open
        If PDFwrite_PageStreamStartOffset > 0 Then
            PDFwrite_AddRes_ColorSpace_Separation = False
            Exit Function
        End If

        ' Finish off any Form XObjects
        If PDFwrite_FormStreamStartOffset > 0 Then
            PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)
        End If

        ' The alternate space must be a PDF name. For example, "DeviceCMYK" becomes "/DeviceCMYK".
        If Left(outColorSpaceName, 1) <> "/" Then outColorSpaceName = "/" & outColorSpaceName

        ' Rest of the code 
        intThisResObjID = PDFwrite_NextID
        intThisResObjGen = 0

        If PDFwrite_IsResourceIDTaken(psFunctionID) = True Then
            PDFwrite_AddRes_ColorSpace_Separation = False
            Exit Function
        End If

        ' Tests for possible re-use support
        strResReqName = colorSpaceID
        ' Reuse is keyed by colorSpaceID; a reused colour space writes nothing and keeps NextID.
        If PDFwrite_IsResourceOriginalNameTaken(strResReqName) = True Then
            ' the Resource has already been added to the Page
            Dim prsmap As pdfResourceIDMap
            prsmap = PDFwrite_GetResourceIDMapFromOriginalName(strResReqName, PDFwrite_CSpaceResArray, PDFwrite_CSpaceResCount)
            ' add the existing Resource
            blnReturnValue = PDFwrite_AddColorSpaceResToArray(prsmap.resObjID, prsmap.resObjGen, prsmap.resObjOffset, colorSpaceID, strResReqName)
            PDFwrite_AddRes_ColorSpace_Separation = True
            Exit Function
        End If


        Dim psfmap As pdfResourceIDMap
        ' The function is found by its original name in the function table; its object number goes
        ' into the array.
        psfmap = PDFwrite_GetResourceIDMapFromOriginalName(psFunctionID, PDFwrite_FuncResArray, PDFwrite_FuncResCount)

        ' For example, "[/Separation /Spot /DeviceCMYK 11 0 R]" when the function is object 11.
        pdfResObjHeader = intThisResObjID & _
                          " " & intThisResObjGen & " obj" & vbLf & _
                           "[/Separation" & vbLf & "/" & colorComponentName & vbLf & outColorSpaceName & vbLf & psfmap.resObjID & " " & psfmap.resObjGen & " R" & "]" & vbLf & _
                          "endobj" & vbLf


        'Write Resource Header
        lngResOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1 ' File offset
        'save object as a Resource in Color space Dictionary 
        blnReturnValue = PDFwrite_AddResToArray(pdfFileName, intThisResObjID, intThisResObjGen, pdfFileName, lngResOffset, "ColorSpace")
        ' Registered under colorSpaceID, which is the name image writers look up in the colour
        ' space table.
        blnReturnValue = PDFwrite_AddColorSpaceResToArray(intThisResObjID, intThisResObjGen, lngResOffset, colorSpaceID, strResReqName)
        'save object to PDF file
        blnReturnValue = PDFwrite_WriteString(pdfFileName, pdfResObjHeader, pdfOpenFileNumber)

        ' Advanced only after the array object is written.
        PDFwrite_NextID = PDFwrite_NextID + 1
        PDFwrite_AddRes_ColorSpace_Separation = blnReturnValue

    End Function

    ''' <summary>
    ''' Writes an ICC profile stream and an /ICCBased colour space array that refers to it. Only the
    ''' array is registered under colorSpaceID.
    ''' </summary>
    Public Function PDFwrite_AddRes_ColorSpace_ICC(ByVal pdfFileName As String, ByVal colorSpaceID As String, ByRef iccByteArray() As Byte, ByRef iccByteCount As Integer, ByRef iccNumComponents As Integer, Optional ByVal pdfOpenFileNumber As Integer = -1) As Boolean

        ' Important Note: If monochrome input converts to 4 output component colors these will yield different results to those colors
        ' natively defined using a 4color source profile. This includes black and white differences.

        ' '  11 0 obj
        ' '  [/ICCBased
        ' '  12 0 R] 
        ' '  endobj
        ' '  
        ' '  12 0 obj
        ' '  << /N 3 
        ' '  /Alternate /DeviceRGB  
        ' '  /Length 2596 
        ' '  >>stream
        ' '  <<------- ICC RGB PROFILE ------->>
        ' '  
        ' '  endstream
        ' '  endobj


        Dim strResReqName As String
        Dim lngResOffset As Long
        Dim blnReturnValue As Boolean
        ''''''''''''''''''''''

        ' Make sure no pages are open
        If PDFwrite_PageStreamStartOffset > 0 Then
            PDFwrite_AddRes_ColorSpace_ICC = False
            Exit Function
        End If

        ' Finish off any Form XObjects
        If PDFwrite_FormStreamStartOffset > 0 Then
            PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfOpenFileNumber)
        End If

        ' Rest of the code 
        ' tests for possible re-use support
        strResReqName = colorSpaceID
        If PDFwrite_IsResourceOriginalNameTaken(strResReqName) = True Then
            ' the Resource has already been added to the Page
            Dim prsmap As pdfResourceIDMap
            prsmap = PDFwrite_GetResourceIDMapFromOriginalName(strResReqName, PDFwrite_CSpaceResArray, PDFwrite_CSpaceResCount)
            ' add the existing Resource
            blnReturnValue = PDFwrite_AddColorSpaceResToArray(prsmap.resObjID, prsmap.resObjGen, prsmap.resObjOffset, colorSpaceID, strResReqName)
            PDFwrite_AddRes_ColorSpace_ICC = True
            Exit Function
        End If

        ' build the resource Color Profile
        Dim intICCObjID As Integer
        Dim intICCObjGen As Integer
        Dim strColorProfileStream As String
        Dim intIndirectProfileCSpaceObjID As Integer
        Dim intIndirectProfileCSpaceObjGen As Integer
        Dim strColorSpace As String

        ' Uses two object numbers: the profile takes NextID and the colour space takes the next
        ' one. For example, NextID 20 gives profile 20 and colour space 21, and NextID ends at 22.
        intICCObjID = PDFwrite_NextID
        intICCObjGen = 0
        strColorProfileStream = ""
        strColorProfileStream = PDF_BuildColorProfileStream_ICC_String(intICCObjID, intICCObjGen, iccByteArray, iccByteCount, iccNumComponents)

        'save object containing the color profile(which is used by the Colorspace Object) to the PDF file
        lngResOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1 ' File offset
        ' The empty type keeps the profile out of named resources; pages reach it only through the
        ' colour space array.
        blnReturnValue = PDFwrite_AddResToArray(pdfFileName, intICCObjID, intICCObjGen, pdfFileName, lngResOffset, "")
        blnReturnValue = PDFwrite_WriteString(pdfFileName, strColorProfileStream, pdfOpenFileNumber)


        ' build the Colorspace object
        PDFwrite_NextID = PDFwrite_NextID + 1
        ' The profile is already written, so its number is known when the array that refers to it
        ' is built.
        intIndirectProfileCSpaceObjID = PDFwrite_NextID
        intIndirectProfileCSpaceObjGen = 0

        strColorSpace = PDF_BuildColorSpace_ICC_String(intIndirectProfileCSpaceObjID, intIndirectProfileCSpaceObjGen, intICCObjID, intICCObjGen)

        'save object to PDF file
        lngResOffset = PDF_FileLen(pdfFileName, pdfOpenFileNumber) + 1 ' File offset
        blnReturnValue = PDFwrite_AddResToArray(pdfFileName, intIndirectProfileCSpaceObjID, intIndirectProfileCSpaceObjGen, pdfFileName, lngResOffset, "ColorSpace")
        ' colorSpaceID maps to the array object, not to the profile stream.
        blnReturnValue = PDFwrite_AddColorSpaceResToArray(intIndirectProfileCSpaceObjID, intIndirectProfileCSpaceObjGen, lngResOffset, colorSpaceID, strResReqName)
        blnReturnValue = PDFwrite_WriteString(pdfFileName, strColorSpace, pdfOpenFileNumber)

        ' prepare for next object
        PDFwrite_NextID = PDFwrite_NextID + 1

        ' Reports only the result of the last write.
        PDFwrite_AddRes_ColorSpace_ICC = blnReturnValue

    End Function

End Class
