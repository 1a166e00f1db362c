Imports VB = Microsoft.VisualBasic
Partial Friend Class clsPDF

    ''' <summary>
    ''' This is the degrees-to-radians factor, pi / 180.
    ''' </summary>
    Private Const PDF_Degrees2Radians As Double = 0.017453292519943278

    '*** PDF-writing data structures
    '* PDF document resources
    Private PDFwrite_FontResArray() As pdfResourceIDMap
    ''' <summary>
    ''' Each resource array is kept with the count declared after it, and the two are passed
    ''' together to PDFwrite_GetResourceIDMapFromID.
    ''' </summary>
    Private PDFwrite_FontResCount As Integer
    Private PDFwrite_ImageResArray() As pdfResourceIDMap
    Private PDFwrite_ImageResCount As Integer
    Private PDFwrite_PatternResArray() As pdfResourceIDMap
    Private PDFwrite_PatternResCount As Integer
    Private PDFwrite_CSpaceResArray() As pdfResourceIDMap
    Private PDFwrite_CSpaceResCount As Integer
    Private PDFwrite_GStateResArray() As pdfResourceIDMap
    Private PDFwrite_GStateResCount As Integer

    '*** Creates a Type3 Font object string
    ' objID               - object ID for the new object string
    ' objGen              - object generation code for the new object string
    ' fontFirstChar       - first character code in the font
    ' fontLastChar        - last character code in the font
    ' fontCharWidths      - array of character widths (in font pixels), starting at fontFirstChar
    ' fontCharProcsObjID  - object ID of the CharProcs object
    ' fontCharProcsObjGen - object generation code of the CharProcs object
    ' fontEncodingObjID   - object ID of the Encoding object
    ' fontEncodingObjGen  - object generation code of the Encoding object
    ' fontDPIx, fontDPIy  - resolution of the font glyphs (0 = 72 DPI)
    ' *** Returns: string of PDF object (full string)
    Private Function PDF_BuildFontString_Type3(ByVal objID As Integer, ByVal objGen As Integer, ByVal fontFirstChar As Integer, ByVal fontLastChar As Integer, ByRef fontCharWidths() As Integer, ByVal fontCharProcsObjID As Integer, ByVal fontCharProcsObjGen As Integer, ByVal fontEncodingObjID As Integer, ByVal fontEncodingObjGen As Integer, ByVal fontDPIx As Integer, ByVal fontDPIy As Integer, ByVal fontMaxWidth As Integer, ByVal fontMaxHeight As Integer) As String

        Dim i As Integer, strPdfString As String, scaleX As Double, scaleY As Double

        ' A resolution of 0 means 72 DPI, a scale of 1. Otherwise font pixels are scaled to points
        ' by 72 / DPI: at 300 DPI the factor is 0.24, so a 25-pixel-wide glyph gets a width of 6.
        If fontDPIx = 0 Then fontDPIx = 72
        If fontDPIy = 0 Then fontDPIy = 72

        scaleX = 72.0# / fontDPIx
        scaleY = 72.0# / fontDPIy

        ' An all-zero FontBBox tells a PDF reader not to assume any glyph bounds. Encoding and
        ' CharProcs are given as references, so those objects must be written under the given IDs
        ' and generations.
        strPdfString = objID & " " & objGen & " obj" & vbLf & _
                        "<</Type /Font" & vbLf & _
                        "/Subtype /Type3" & vbLf & _
                        "/FontBBox [ 0  0  0  0 ]" & vbLf & _
                        "/FontMatrix [ " & PDF_FormatNumber(scaleX) & " 0 0 " & PDF_FormatNumber(scaleY) & " 0 0 ]" & vbLf & _
                        "/FirstChar " & fontFirstChar & vbLf & _
                        "/LastChar " & fontLastChar & vbLf & _
                        "/Encoding " & fontEncodingObjID & " " & fontEncodingObjGen & " R" & vbLf & _
                        "/CharProcs " & fontCharProcsObjID & " " & fontCharProcsObjGen & " R" & vbLf & _
                        "/Widths ["
        ' fontCharWidths is indexed from 0 for fontFirstChar and needs at least fontLastChar -
        ' fontFirstChar + 1 entries. If fontLastChar is below fontFirstChar, the loop is skipped
        ' and Widths is empty.
        For i = fontFirstChar To fontLastChar
            strPdfString = strPdfString & PDF_FormatNumber(fontCharWidths(i - fontFirstChar) * scaleX) & vbLf
        Next
        strPdfString = strPdfString & "]" & vbLf & ">>" & vbLf & "endobj" & vbLf

        PDF_BuildFontString_Type3 = strPdfString
    End Function

    '*** Creates basic Page Annotations string
    ' objID             - object ID for the new object string
    ' objGen            - object generation code for the new object string
    ' pdfAnnotIDArray   - array of names of annotations (image XObjects)
    ' pdfAnnotCount     - number of annotations (images) to add
    ' *** Returns: string of PDF object (full string)
    Private Function PDF_BuildPageAnnotsString(ByVal objID As Integer, ByVal objGen As Integer, ByRef pdfAnnotIDArray() As String, ByVal pdfAnnotCount As Integer) As String

        Dim i As Integer, strPdfString As String, objMapData As pdfResourceIDMap
        strPdfString = ""

        i = 0
        ' Each annotation ID is looked up in the image resource map and written as an indirect
        ' reference. A count of 0 produces an empty array.
        strPdfString = objID & " " & objGen & " obj" & vbLf & "["
        For i = 0 To pdfAnnotCount - 1
            objMapData = PDFwrite_GetResourceIDMapFromID(pdfAnnotIDArray(i), PDFwrite_ImageResArray, PDFwrite_ImageResCount)

            strPdfString = strPdfString & objMapData.resObjID & " " & objMapData.resObjGen & " R "
        Next
        strPdfString = strPdfString & "]" & vbLf & "endobj" & vbLf

        PDF_BuildPageAnnotsString = strPdfString
    End Function

    '*** Creates basic Page Resources string
    ' objID             - object ID for the new object string
    ' objGen            - object generation code for the new object string
    ' pdfProcArray      - array of names of resource PROCSET entities for page
    ' pdfProcCount      - number of resource name strings in pdfProcArray
    ' pdfFontIDArray    - array of resource IDs for PageFONT resources
    ' pdfFontIDcount    - number of font resource IDs in pdfFontIDArray
    ' pdfXObjectIDarray - array of resource IDs for PageXObject resources
    ' pdfXobjectIDcount - number of XObject resource name strings in pdfXObjectIDarray
    ' pdfPatternIDarray - array of resource IDs for PagePattern resources
    ' pdfPatternIDcount - number of Pattern resource name strings in pdfPatternIDarray
    ' pdfCSpaceIDarray  - array of resource IDs for PageColorSpace resources
    ' pdfCSpaceIDcount  - number of ColorSpace resource name strings in pdfCSpaceArray
    ' pdfGStateArray    - array of resource IDs for PageGState resources
    ' pdfGStateIDcount  - number of GState resource name strings in pdfGStateArray
    ' *** Returns: string of PDF object (full string)
    Private Function PDF_BuildPageResourcesString(ByVal objID As Integer, ByVal objGen As Integer, ByRef pdfProcArray() As String, ByVal pdfProcCount As Integer, ByRef pdfFontIDArray() As String, ByVal pdfFontIDcount As Integer, ByRef pdfXObjectIDarray() As String, ByVal pdfXobjectIDcount As Integer, ByRef pdfPatternIDarray() As String, ByVal pdfPatternIDcount As Integer, ByRef pdfCSpaceIDarray() As String, ByVal pdfCSpaceIDcount As Integer, ByRef pdfGStateIDarray() As String, ByVal pdfGStateIDcount As Integer) As String

        Dim i As Integer, strPdfString As String, objMapData As pdfResourceIDMap

        strPdfString = ""

        strPdfString = strPdfString & objID & " " & objGen & " obj" & vbLf
        ' /PDF and /Text are always listed, so the loop skips those names, ignoring case, to avoid
        ' duplicates, and also skips empty entries. Names are given without the leading slash.
        strPdfString = strPdfString & "<</ProcSet [/PDF /Text "

        For i = 0 To pdfProcCount - 1
            If VB.Len(pdfProcArray(i)) > 0 Then
                If VB.StrComp(pdfProcArray(i), "PDF", CompareMethod.Text) <> 0 AndAlso VB.StrComp(pdfProcArray(i), "TEXT", CompareMethod.Text) <> 0 Then
                    strPdfString = strPdfString & " /" & pdfProcArray(i)
                End If
            End If
        Next
        strPdfString = strPdfString & "]" & vbLf

        ' Each resource group is written only when its count is above 0, and empty IDs are
        ' skipped. An ID is written after "/" as it stands, so it must be a valid PDF name and
        ' already be registered in the matching resource array for the lookup.
        If pdfFontIDcount > 0 Then
            strPdfString = strPdfString & "/Font <<" & vbLf
            For i = 0 To pdfFontIDcount - 1
                If VB.Len(pdfFontIDArray(i)) > 0 Then

                    objMapData = PDFwrite_GetResourceIDMapFromID(pdfFontIDArray(i), PDFwrite_FontResArray, PDFwrite_FontResCount)

                    strPdfString = strPdfString & "/" & pdfFontIDArray(i) & " " & objMapData.resObjID & " " & objMapData.resObjGen & " R" & vbLf
                End If
            Next
            strPdfString = strPdfString & ">>" & vbLf
        End If

        If pdfXobjectIDcount > 0 Then
            strPdfString = strPdfString & "/XObject <<" & vbLf
            For i = 0 To pdfXobjectIDcount - 1
                If VB.Len(pdfXObjectIDarray(i)) > 0 Then

                    objMapData = PDFwrite_GetResourceIDMapFromID(pdfXObjectIDarray(i), PDFwrite_ImageResArray, PDFwrite_ImageResCount)

                    strPdfString = strPdfString & "/" & pdfXObjectIDarray(i) & " " & objMapData.resObjID & " " & objMapData.resObjGen & " R" & vbLf
                End If
            Next
            strPdfString = strPdfString & ">>" & vbLf
        End If

        If pdfPatternIDcount > 0 Then
            strPdfString = strPdfString & "/Pattern <<" & vbLf
            For i = 0 To pdfPatternIDcount - 1
                If VB.Len(pdfPatternIDarray(i)) > 0 Then

                    objMapData = PDFwrite_GetResourceIDMapFromID(pdfPatternIDarray(i), PDFwrite_PatternResArray, PDFwrite_PatternResCount)

                    strPdfString = strPdfString & "/" & pdfPatternIDarray(i) & " " & objMapData.resObjID & " " & objMapData.resObjGen & " R" & vbLf
                End If
            Next
            strPdfString = strPdfString & ">>" & vbLf
        End If

        If pdfCSpaceIDcount > 0 Then
            strPdfString = strPdfString & "/ColorSpace <<" & vbLf
            For i = 0 To pdfCSpaceIDcount - 1
                If VB.Len(pdfCSpaceIDarray(i)) > 0 Then

                    objMapData = PDFwrite_GetResourceIDMapFromID(pdfCSpaceIDarray(i), PDFwrite_CSpaceResArray, PDFwrite_CSpaceResCount)

                    strPdfString = strPdfString & "/" & pdfCSpaceIDarray(i) & " " & objMapData.resObjID & " " & objMapData.resObjGen & " R" & vbLf
                End If
            Next
            strPdfString = strPdfString & ">>" & vbLf
        End If

        If pdfGStateIDcount > 0 Then
            strPdfString = strPdfString & "/ExtGState <<" & vbLf
            For i = 0 To pdfGStateIDcount - 1
                If VB.Len(pdfGStateIDarray(i)) > 0 Then

                    objMapData = PDFwrite_GetResourceIDMapFromID(pdfGStateIDarray(i), PDFwrite_GStateResArray, PDFwrite_GStateResCount)

                    strPdfString = strPdfString & "/" & pdfGStateIDarray(i) & " " & objMapData.resObjID & " " & objMapData.resObjGen & " R" & vbLf
                End If
            Next
            strPdfString = strPdfString & ">>" & vbLf
        End If
        ' This closes the resources dictionary opened with ProcSet.
        strPdfString = strPdfString & ">>" & vbLf & "endobj" & vbLf

        PDF_BuildPageResourcesString = strPdfString

    End Function

    '*** Creates PDF Pages string (assumes a single-level hierarchy, only one Kids array)
    ' objID             - object ID for the new object string
    ' objGen            - object generation code for the new object string
    ' pageIDarray       - array of pageIDs
    ' pageGenArray      - array of page generation values
    ' *** Returns: string of PDF object (full string)
    Private Function PDF_BuildPagesString(ByVal objID As Integer, ByVal objGen As Integer, ByRef pageIDarray() As Integer, ByRef pageGenArray() As Integer) As String

        Dim i As Integer, objCount As Integer, objUbound As Integer
        Dim strPdfString As String

        objCount = 0

        objUbound = -1
        ' UBound fails on an array that was never dimensioned. Errors are ignored for this one
        ' call, so objUbound stays -1, the same value UBound gives for a zero-length array. In
        ' both cases the function exits without building a Pages object.
        On Error Resume Next
        objUbound = UBound(pageIDarray)
        On Error GoTo 0

        If objUbound = -1 Then
            PDF_BuildPagesString = False : Exit Function
        End If

        strPdfString = ""
        strPdfString = strPdfString & objID & " " & objGen & " obj" & vbLf
        strPdfString = strPdfString & "<</Type /Pages" & vbLf
        strPdfString = strPdfString & "/Kids ["
        For i = 0 To objUbound
            ' Page IDs of 0 are skipped, so unused slots can stay in the array, and /Count counts
            ' only the non-zero entries written to Kids. pageGenArray must have an entry for every
            ' index up to the upper bound of pageIDarray.
            If pageIDarray(i) <> 0 Then
                strPdfString = strPdfString & pageIDarray(i) & " " & pageGenArray(i) & " R "
                objCount = objCount + 1
            End If
        Next
        ' RTrim drops the space after the last " R ". With no non-zero IDs the result is "/Kids
        ' []" with /Count 0.
        strPdfString = RTrim(strPdfString) & "]" & vbLf
        strPdfString = strPdfString & "/Count " & objCount & vbLf
        strPdfString = strPdfString & ">>" & vbLf
        strPdfString = strPdfString & "endobj" & vbLf

        PDF_BuildPagesString = strPdfString
    End Function

    '*** Creates basic colored tile pattern string, using a monochrome 1-bit (2-color) raster image
    ' objID                 - object ID for the new object string
    ' objGen                - object generation code for the new object string
    ' rasterBytes           - raster data bytes
    ' rasterByteCount       - number of bytes of raster data in rasterBytes
    ' rasterColumns         - number of pixel columns in the raster
    ' rasterRows            - number of pixel rows in the raster
    ' patternWidth          - output width of the tiled pattern (in Points)
    ' patternHeight         - output height of the tiled pattern (in Points)
    ' patternXinc           - offset for adjacent copies of the tiled pattern along the X axis
    ' patternYinc           - offset for adjacent copies of the tiled pattern along the Y axis
    ' patRed                - red value for the RGB color used to fill the 1-bit image
    ' patGreen              - green value for the RGB color used to fill the 1-bit image
    ' patBlue               - blue value for the RGB color used to fill the 1-bit image
    ' tileOriginX           - X offset for pattern origin on the page (0 to start at the page's left corner)
    ' tileOriginY           - Y offset for pattern origin on the page (0 to start at the page's lower corner)
    ' *** Returns: string of PDF object (full string)
    Private Function PDF_BuildColoredTilePatternString_1bit(ByVal objID As Integer, ByVal objGen As Integer, ByRef rasterBytes() As Byte, ByVal rasterByteCount As Integer, ByVal rasterColumns As Integer, ByVal rasterRows As Integer, ByRef patternWidth As Double, ByVal patternHeight As Double, ByVal patternXinc As Double, ByVal patternYinc As Double, ByVal patRed As Integer, ByVal patGreen As Integer, ByVal patBlue As Integer, Optional ByVal tileOriginX As Double = 0.0#, Optional ByVal tileOriginY As Double = 0.0#) As String

        ' PaintType 1 makes this a coloured tiling pattern, so the colour is set inside the tile
        ' content. XStep and YStep space adjacent tiles, and Matrix shifts the whole tile grid by
        ' tileOriginX, tileOriginY on the page.
        Dim patColorStr As String, patDefaultCSstr As String, patternHeightStr As String, patternWidthStr As String, patInlineStrL1 As String, patInlineStrL3 As String, patLen As Integer, patStr As String

        patColorStr = ""
        patDefaultCSstr = ""
        ' A black colour (0, 0, 0) emits no colour operator and no reset. Components are divided
        ' by 255, so 128 becomes about 0.502.
        If patRed <> 0 Or patGreen <> 0 Or patBlue <> 0 Then
            'Convert RGB values (0-255) to PDF color components (0-1)
            patColorStr = PDF_FormatNumber(patRed / 255) & " " & PDF_FormatNumber(patGreen / 255) & " " & PDF_FormatNumber(patBlue / 255) & " rg" & vbLf
            patDefaultCSstr = "0 0 0 rg" & vbLf
        End If

        ' In the inline image, /IM true makes the bits a stencil painted in the current fill
        ' colour, and /D [1 0] reverses the default so that 1 bits are painted and 0 bits are left
        ' clear. The cm scales the image's unit square to patternWidth by patternHeight points,
        ' which is also the BBox of one tile.
        patternWidthStr = PDF_FormatNumber(patternWidth)
        patternHeightStr = PDF_FormatNumber(patternHeight)

        'XObject stream layer 1
        patInlineStrL1 = "q" & vbLf & patternWidthStr & " 0 0 " & patternHeightStr & " 0 0 cm" & vbLf & patColorStr & "BI" & vbLf & "/IM true" & vbLf & "/W " & rasterColumns & vbLf & "/H " & rasterRows & vbLf & "/BPC 1" & vbLf & "/D [1 0]" & vbLf & "ID" & vbLf

        'XObject stream layer 3
        patInlineStrL3 = vbLf & "EI" & vbLf & patDefaultCSstr & "Q" & vbLf

        'XObject stream length
        patLen = Len(patInlineStrL1) + rasterByteCount + Len(patInlineStrL3)

        ' The Length above adds the character counts of the two text pieces to rasterByteCount. It
        ' equals the byte length only while both pieces stay single-byte text and exactly
        ' rasterByteCount raster bytes are inserted here. Inline image rows are padded to whole
        ' bytes, so 10 columns by 4 rows needs 2 bytes per row and a rasterByteCount of 8.
        patStr = ArrayB_GetString(rasterBytes, 0, rasterByteCount)

        'Compile the object
        PDF_BuildColoredTilePatternString_1bit = objID & " " & objGen & " obj" & vbLf & _
                        "<</Type /Pattern" & vbLf & _
                        "/PatternType 1" & vbLf & _
                        "/PaintType 1" & vbLf & _
                        "/TilingType 3" & vbLf & _
                        "/BBox [0 0 " & patternWidthStr & " " & patternHeightStr & "]" & vbLf & _
                        "/XStep " & PDF_FormatNumber(patternXinc) & vbLf & _
                        "/YStep " & PDF_FormatNumber(patternYinc) & vbLf & _
                        "/Matrix [1 0 0 1 " & PDF_FormatNumber(tileOriginX) & " " & PDF_FormatNumber(tileOriginY) & "]" & vbLf & _
                        "/Resources << >>" & vbLf & _
                        "/Length " & patLen & ">>" & vbLf & _
                        "stream" & vbLf & _
                        patInlineStrL1 & _
                        patStr & _
                        patInlineStrL3 & _
                        "endstream" & vbLf & _
                        "endobj" & vbLf
    End Function

    '*** Creates basic colored tile pattern string, using a grayscale 8-bit/color grey raster image
    ' objID                 - object ID for the new object string
    ' objGen                - object generation code for the new object string
    ' rasterBytes           - raster data bytes
    ' rasterByteCount       - number of bytes of raster data in rasterBytes
    ' rasterColumns         - number of pixel columns in the raster
    ' rasterRows            - number of pixel rows in the raster
    ' patternWidth          - output width of the tiled pattern (in Points)
    ' patternHeight         - output height of the tiled pattern (in Points)
    ' patternXinc           - offset for adjacent copies of the tiled pattern along the X axis
    ' patternYinc           - offset for adjacent copies of the tiled pattern along the Y axis
    ' tileOriginX           - X offset for pattern origin on the page (0 to start at the page's left corner)
    ' tileOriginY           - Y offset for pattern origin on the page (0 to start at the page's lower corner)
    ' *** Returns: string of PDF object (full string)
    Private Function PDF_BuildColoredTilePatternString_8bitGrey(ByVal objID As Integer, ByVal objGen As Integer, ByRef rasterBytes() As Byte, ByVal rasterByteCount As Integer, ByVal rasterColumns As Integer, ByVal rasterRows As Integer, ByRef patternWidth As Double, ByVal patternHeight As Double, ByVal patternXinc As Double, ByVal patternYinc As Double, Optional ByVal tileOriginX As Double = 0.0#, Optional ByVal tileOriginY As Double = 0.0#) As String

        Dim patternWidthStr As String, patternHeightStr As String, patInlineStrL1 As String, patInlineStrL3 As String, patLen As Integer, patStr As String

        ' There are no colour parameters here because the grey samples carry the tile's colour,
        ' using /CS G with 8 bits per component. The empty Resources dictionary is enough because
        ' the tile content uses only an inline image and operators.
        patternWidthStr = PDF_FormatNumber(patternWidth)
        patternHeightStr = PDF_FormatNumber(patternHeight)

        'XObject stream layer 1
        patInlineStrL1 = "q" & vbLf & patternWidthStr & " 0 0 " & patternHeightStr & " 0 0 cm" & vbLf & "BI" & vbLf & vbLf & "/W " & rasterColumns & vbLf & "/H " & rasterRows & vbLf & "/CS G" & vbLf & "/BPC 8" & vbLf & "/D [1 0]" & vbLf & "ID" & vbLf

        'XObject stream layer 3
        patInlineStrL3 = vbLf & "EI" & vbLf & "Q" & vbLf

        'XObject stream length
        patLen = Len(patInlineStrL1) + rasterByteCount + Len(patInlineStrL3)

        ' As in the 1-bit pattern, Length is the text character counts plus rasterByteCount, and
        ' it holds only for single-byte text. An 8-bit grey raster needs one byte per pixel, so 10
        ' columns by 4 rows is 40 bytes.
        patStr = ArrayB_GetString(rasterBytes, 0, rasterByteCount)

        'Compile the object
        PDF_BuildColoredTilePatternString_8bitGrey = objID & " " & objGen & " obj" & vbLf & _
                        "<</Type /Pattern" & vbLf & _
                        "/PatternType 1" & vbLf & _
                        "/PaintType 1" & vbLf & _
                        "/TilingType 3" & vbLf & _
                        "/BBox [0 0 " & patternWidthStr & " " & patternHeightStr & "]" & vbLf & _
                        "/XStep " & PDF_FormatNumber(patternXinc) & vbLf & _
                        "/YStep " & PDF_FormatNumber(patternYinc) & vbLf & _
                        "/Matrix [1 0 0 1 " & PDF_FormatNumber(tileOriginX) & " " & PDF_FormatNumber(tileOriginY) & "]" & vbLf & _
                        "/Resources << >>" & vbLf & _
                        "/Length " & patLen & ">>" & vbLf & _
                        "stream" & vbLf & _
                        patInlineStrL1 & _
                        patStr & _
                        patInlineStrL3 & _
                        "endstream" & vbLf & _
                        "endobj" & vbLf
    End Function

    '*** Creates PDF instructions to draw a line on the page
    ' lineX1, lineY1        - start point of the line, offset from left and bottom of page (in Points)
    ' lineX2, lineY2        - end point of the line, offset from left and bottom of page (in Points)
    ' lineWidth             - width of the line (in Points)
    ' lineRed               - red value for the RGB color used to draw the line (or use non-zero RGB values to control color)
    ' lineGreen             - green value for the RGB color used to draw the line
    ' lineBlue              - blue value for the RGB color used to draw the line
    '*** Returns: string of PDF instructions
    Private Function PDF_BuildStreamEntry_Line(ByVal lineX1 As Double, ByVal lineY1 As Double, ByVal lineX2 As Double, ByVal lineY2 As Double, ByVal lineWidth As Double, Optional ByVal lineRed As Integer = 0, Optional ByVal lineGreen As Integer = 0, Optional ByVal lineBlue As Integer = 0) As String

        Dim lineColorStr As String, defaultCSstr As String, strPdfString As String

        lineColorStr = ""
        defaultCSstr = ""
        ' Only a non-black value emits an RG (stroking colour) operator, and it is set back to
        ' 0 0 0 after S, so later entries start from black.
        If lineRed <> 0 Or lineGreen <> 0 Or lineBlue <> 0 Then
            'Convert RGB values (0-255) to PDF color components (0-1)
            lineColorStr = PDF_FormatNumber(lineRed / 255) & " " & PDF_FormatNumber(lineGreen / 255) & " " & PDF_FormatNumber(lineBlue / 255) & " RG" & vbLf
            defaultCSstr = "0 0 0 RG" & vbLf
        End If

        ' Neither the line width nor the butt cap (0 J) is wrapped in q/Q, so both stay in force
        ' for every later stroke in the same content stream.
        strPdfString = lineColorStr & PDF_FormatNumber(lineWidth) & " w" & vbLf
        strPdfString = strPdfString & "0 J" & vbLf
        strPdfString = strPdfString & PDF_FormatNumber(lineX1) & " " & PDF_FormatNumber(lineY1) & " m" & vbLf
        strPdfString = strPdfString & PDF_FormatNumber(lineX2) & " " & PDF_FormatNumber(lineY2) & " l" & vbLf
        strPdfString = strPdfString & "S" & vbLf & defaultCSstr

        PDF_BuildStreamEntry_Line = strPdfString
    End Function

    '*** Creates PDF instructions to draw and fill a rectangle on the page
    ' rectX                 - left offset of the rectangle anchor from left edge of page (in Points)
    ' rectY                 - upper offset of the rectangle anchor from lower edge of page (in Points)
    ' rectWidth             - width of the rectangle (in Points)
    ' rectHeight            - height of the rectangle (in Points)
    ' rectRed               - red value for the RGB color used fill the rectangle (no default to ensure fills and clears always specified fully)
    ' rectGreen             - green value for the RGB color used fill the rectangle (no default to ensure fills and clears always specified fully)
    ' rectBlue              - blue value for the RGB color used fill the rectangle (no default to ensure fills and clears always specified fully)
    '*** Returns: string of PDF instructions
    Private Function PDF_BuildStreamEntry_Rect(ByVal rectX As Double, ByVal rectY As Double, ByVal rectWidth As Double, ByVal rectHeight As Double, ByVal rectRed As Integer, ByVal rectGreen As Integer, ByVal rectBlue As Integer) As String

        Dim rectColorStr As String, strPdfString As String

        ' rectY is the top edge, while re takes the lower-left corner, so the height is
        ' subtracted: rectY 700 with height 50 gives a corner at y 650. A black fill emits no rg,
        ' so the rectangle is filled with whatever fill colour is current. A coloured fill sets
        ' the fill colour back to black afterwards, since no q/Q is used.
        If rectRed <> 0 Or rectGreen <> 0 Or rectBlue <> 0 Then
            'Convert RGB values (0-255) to PDF color components (0-1)
            rectColorStr = PDF_FormatNumber(rectRed / 255) & " " & PDF_FormatNumber(rectGreen / 255) & " " & PDF_FormatNumber(rectBlue / 255) & " rg" & vbLf & _
                        PDF_FormatNumber(rectX) & " " & PDF_FormatNumber(rectY - rectHeight) & " " & PDF_FormatNumber(rectWidth) & " " & PDF_FormatNumber(rectHeight) & " re" & vbLf & _
                        "f" & vbLf & _
                        "0 0 0 rg" & vbLf
            strPdfString = rectColorStr
        Else
            strPdfString = PDF_FormatNumber(rectX) & " " & PDF_FormatNumber(rectY - rectHeight) & " " & PDF_FormatNumber(rectWidth) & " " & PDF_FormatNumber(rectHeight) & " re" & vbLf & _
                        "f" & vbLf
        End If

        PDF_BuildStreamEntry_Rect = strPdfString
    End Function

    '*** Creates PDF instructions to draw a colored pattern rectangle on the page
    ' rectColorPatternID     - name of a defined color fill pattern to use to fill the rectangle
    ' rectX1                 - left offset of the rectangle from left edge of page (in Points)
    ' rectY1                 - lower offset of the rectangle from lower edge of page (in Points)
    ' rectWidth             - width of the rectangle (in Points)
    ' rectHeight            - height of the rectangle (in Points)
    '*** Returns: string of PDF instructions
    Private Function PDF_BuildStreamEntry_ColoredPatternRect(ByVal rectColorPatternID As String, ByVal rectX1 As Double, ByVal rectY1 As Double, ByVal rectWidth As Double, ByVal rectHeight As Double) As String

        ' Unlike PDF_BuildStreamEntry_Rect, rectY1 here is the lower edge and is passed to re
        ' unchanged. The pattern name must appear in the page's /Pattern resources, and the q/Q
        ' pair restores the fill colour space and colour afterwards.
        PDF_BuildStreamEntry_ColoredPatternRect = "q" & vbLf & _
                    "/Pattern cs" & vbLf & _
                    "/" & rectColorPatternID & " scn" & vbLf & _
                    PDF_FormatNumber(rectX1) & " " & PDF_FormatNumber(rectY1) & " " & PDF_FormatNumber(rectWidth) & " " & PDF_FormatNumber(rectHeight) & " re" & vbLf & _
                    "f" & vbLf & _
                    "/DeviceRGB cs" & vbLf & _
                    "Q" & vbLf
    End Function

    '*** Creates PDF instructions to set a Graphical State for subsequent operators
    ' GStateName    - name of a defined, registered graphical state for page
    ' *** Returns: string of PDF instructions
    Private Function PDF_BuildStreamEntry_SetGState(ByVal GStateName As String) As String
        ' The name must be registered in the page's /ExtGState resources. gs changes the graphics
        ' state without q/Q, so the change lasts until the caller restores it.
        PDF_BuildStreamEntry_SetGState = "/" & GStateName & " gs" & vbLf
    End Function

    '*** Creates PDF instructions to alter the Current Transformation Matrix.
    ' These are cumulative transformations, so anything they apply to (path operations) needs to be reversed after.
    ' Supports simple counter-clockwise rotations.
    ' ccwRotation   - degrees of counter-clockwise rotation to apply to subsequent page content
    ' *** Returns: string of PDF instructions
    Public Function PDF_BuildStreamEntryEx_SetTransformRotation(ByVal ccwRotation As Integer) As String

        Dim rotationRadians As Double

        ' The angle is converted to radians, so 90 degrees gives about 1.5708. The matrix is then
        ' [cos sin -sin cos 0 0], so 90 gives roughly 0 1 -1 0.
        rotationRadians = ccwRotation * PDF_Degrees2Radians

        ' cm multiplies into the current matrix rather than replacing it, so callers bracket it
        ' with q and Q, as the text builder does.
        PDF_BuildStreamEntryEx_SetTransformRotation = PDF_FormatNumber(Math.Cos(rotationRadians)) & " " & PDF_FormatNumber(Math.Sin(rotationRadians)) & " " & PDF_FormatNumber(-Math.Sin(rotationRadians)) & " " & PDF_FormatNumber(Math.Cos(rotationRadians)) & " 0 0 cm" & vbLf
    End Function

    '*** Creates PDF instructions to apply a simple offset in the Current Transformation Matrix.
    ' These are cumulative transformations, so anything they apply to (path operations) needs to be reversed after.
    ' Assumes unity scaling (ie, standard unit transformation matrix except for the offsets)
    ' theOffsetX    - offset (translate) to apply to the subsequent points along the X axis
    ' theOffsetY    - offset (translate) to apply to the subsequent points along the Y axis
    ' *** Returns: string of PDF instructions
    Public Function PDF_BuildStreamEntryEx_SetTransformOffset(ByVal theOffsetX As Double, ByVal theOffsetY As Double) As String

        ' Each call adds to the earlier cm operators, so two calls with 10, 0 move content 20
        ' points.
        PDF_BuildStreamEntryEx_SetTransformOffset = "1 0 0 1 " & PDF_FormatNumber(theOffsetX) & " " & PDF_FormatNumber(theOffsetY) & " cm" & vbLf
    End Function

    '*** Creates PDF instructions to set a DeviceRGB value for the non-stroking color
    ' This is used to fill an area (ie, fill in a 1-bit image with a background color)
    ' colorR    - red component of RGB color
    ' colorG    - green component of RGB color
    ' colorB    - blue component of RGB color
    ' *** Returns: string of PDF instructions
    Public Function PDF_BuildStreamEntryEx_SetNonStrokingColor(ByVal colorR As Integer, ByVal colorG As Integer, ByVal colorB As Integer) As String

        ' Unlike the other colour code, this always emits rg, even for black. Inputs of 0 to 255
        ' map to 0 to 1, so 255 gives 1.
        PDF_BuildStreamEntryEx_SetNonStrokingColor = PDF_FormatNumber(colorR / 255) & " " & PDF_FormatNumber(colorG / 255) & " " & PDF_FormatNumber(colorB / 255) & " rg" & vbLf
    End Function

    '*** Creates the header string for a PDF stream object
    ' objID             - object ID for the Stream object (not manipulated,  included in output string)
    ' objGen            - object generation code for the Stream object (not manipulated, included in output string)
    ' lengthAsString    - stream length as a string, or reference to Length object, as a string (length of the Stream raw data object)
    ' *** Returns: string of PDF object header
    Private Function PDF_BuildStreamHeaderString(ByVal objID As Integer, ByVal objGen As Integer, ByVal lengthAsString As String) As String
        ' The length may be a number or an indirect reference such as "12 0 R", which lets it be
        ' written as a separate object once the data is known. The data that follows must be
        ' exactly that many bytes, followed by the stream trailer string.
        PDF_BuildStreamHeaderString = objID & " " & objGen & " obj" & vbLf & "<</Length " & lengthAsString & ">>" & vbLf & "stream" & vbLf
    End Function

    '*** Creates the footer string for a PDF stream object
    '* Returns: string of PDF object footer
    Private Function PDF_BuildStreamTrailerString() As String
        PDF_BuildStreamTrailerString = "endstream" & vbLf & "endobj" & vbLf
    End Function

    '*** Creates the final string in a PDF file; pointer to "startxref"
    ' pdfObjectCount    - highest ID value for objects in PDF file
    ' pdfCatalogID      - object ID for the CatalogRoot object
    ' pdfCatalogGen     - object generation code for the CatalogRoot object
    ' pdfXrefOffset     - offset start of Xref object from beginning of file
    '*** Returns: string of PDF object footer
    Private Function PDF_BuildFileTrailerString(ByVal pdfObjectCount As Integer, ByVal pdfCatalogID As Integer, ByVal pdfCatalogGen As Integer, ByVal pdfXrefOffset As Long) As String

        Dim strPdfString As String

        ' /Size is one more than the highest object ID because the cross-reference table also
        ' holds entry 0, so a file whose highest ID is 12 gets /Size 13. pdfObjectCount is ByVal,
        ' so the caller's value is unchanged.
        pdfObjectCount = pdfObjectCount + 1
        ' The startxref value written is one less than pdfXrefOffset, so 1025 becomes 1024. Since
        ' startxref is a zero-based byte offset, the value passed must be the position of the xref
        ' keyword counted from 1.
        pdfXrefOffset = pdfXrefOffset - 1

        strPdfString = ""
        strPdfString = strPdfString & "trailer <</Size " & pdfObjectCount & " /Root " & pdfCatalogID & " " & pdfCatalogGen & " R>>" & vbLf

        strPdfString = strPdfString & vbLf
        strPdfString = strPdfString & "startxref" & vbLf
        strPdfString = strPdfString & pdfXrefOffset & vbLf
        strPdfString = strPdfString & "%%EOF" & vbLf

        PDF_BuildFileTrailerString = strPdfString
    End Function

    '*** Creates PDF instructions to draw text on the page using the selected font and location
    ' pdfText                       - text to print
    ' pdfTextLength                 - length of pdfText
    ' pdfTextX, pdfTextY            - X,Y Cartesian coordinate location for the text anchor (starting baseline start point) (in Points)
    ' pdfFontID                     - resource ID for loaded font to use
    ' pdfFontSize                   - font size to use (in Points)
    ' pdfFontRotation               - counter-clockwise rotation to apply to the text (in Degrees)
    ' txtRed                        - red value for the RGB color used to draw the text
    ' txtGreen                      - green value for the RGB color used to draw the text
    ' txtBlue                       - blue value for the RGB color used to draw the text
    ' txtHscale                     - percentage amount to scale pdfText along the X axis (100 = no scaling, default) (percentage scale... NO FRACTIONAL OR NEGATIVE VALUES)
    ' txtAdditionalSpaceWidth_Points - additional character spacing to apply to space characters (0.0 = no addl char spacing, default)
    '*** Returns: string of PDF instructions
    Private Function PDF_BuildStreamEntry_Text(ByVal pdfText As String, ByVal pdfTextLength As Integer, ByVal pdfTextX As Double, ByVal pdfTextY As Double, ByVal pdfFontID As String, ByVal pdfFontSize As Double, ByVal pdfFontRotation As Integer, Optional ByVal txtRed As Integer = 0, Optional ByVal txtGreen As Integer = 0, Optional ByVal txtBlue As Integer = 0, Optional ByVal txtHscale As Double = 100.0#, Optional ByVal txtAdditionalSpaceWidth_Points As Double = 0.0#) As String

        Dim fontRotationStr As String, fontSizeStr As String, strColorSet As String, strDefaultCS As String, txtHscaleStr As String, txtSpacingStr As String

        ' An empty font ID returns an empty string, so nothing is drawn. Otherwise Tf needs a name
        ' registered in the page's /Font resources.
        If VB.Len(pdfFontID) = 0 Then PDF_BuildStreamEntry_Text = "" : Exit Function
        'Control the output text string for Literal Characters (embedded in parentheses) with required escape sequences
        pdfText = PDF_FormatText(pdfText, pdfTextLength)

        'Convert font size to a string with controlled decimal location to avoid shifts on systems using comma rather than period for decimal separator
        fontSizeStr = PDF_FormatNumber(pdfFontSize)

        fontRotationStr = ""
        If pdfFontRotation <> 0 Then
            'Font rotation specified; the matrix built turns counter-clockwise for a positive angle
            fontRotationStr = PDF_BuildStreamEntryEx_SetTransformRotation(pdfFontRotation)
        End If

        txtHscaleStr = ""
        ' Scaling is emitted only for positive values other than 100; zero or negative values are
        ' ignored and the text stays at the default 100. A value of 80 gives "80 Tz", drawing
        ' glyphs at 80 percent width.
        If txtHscale <> 100.0# AndAlso txtHscale > 0.0# Then
            'Horizontal scaling is used; horizontal scaling is specified as a percentage (expected integer value, not fraction)
            txtHscaleStr = PDF_FormatNumber(txtHscale) & " Tz" & vbLf
        End If

        txtSpacingStr = ""
        ' Tw adds space only after the single-byte character code 32, so it widens word gaps
        ' without touching other letters. A negative value narrows them.
        If txtAdditionalSpaceWidth_Points <> 0.0# Then
            'Additional word spacing requested
            txtSpacingStr = PDF_FormatNumber(txtAdditionalSpaceWidth_Points) & " Tw" & vbLf
        End If

        strColorSet = ""
        strDefaultCS = ""
        If txtRed <> 0 Or txtGreen <> 0 Or txtBlue <> 0 Then
            'Convert RGB values (0-255) to PDF color components (0-1)
            strColorSet = PDF_FormatNumber(txtRed / 255) & " " & PDF_FormatNumber(txtGreen / 255) & " " & PDF_FormatNumber(txtBlue / 255) & " rg" & vbLf
            strDefaultCS = "0 0 0 rg" & vbLf
        End If

        ' The translation comes before the rotation, so the text turns about its own anchor point;
        ' reversing the two would swing the anchor around the page origin. The q and Q around the
        ' block restore the matrix, colour, font, Tz and Tw afterwards, since text state belongs
        ' to the graphics state.
        PDF_BuildStreamEntry_Text = "q" & vbLf & "1 0 0 1 " & PDF_FormatNumber(pdfTextX) & " " & PDF_FormatNumber(pdfTextY) & " cm" & vbLf & _
                        fontRotationStr & _
                        "BT" & vbLf & "/" & pdfFontID & " " & fontSizeStr & " Tf" & vbLf & _
                        txtSpacingStr & txtHscaleStr & strColorSet & _
                        "(" & pdfText & ") Tj" & vbLf & _
                        strDefaultCS & _
                        "ET" & vbLf & "Q" & vbLf
    End Function

    '*** Creates the first lines of a PDF file
    ' pdfVersion        - version written after "%PDF-", e.g. "1.3"
    ' addBinaryComment  - adds a comment line of four characters above 127, which marks the file as binary
    '*** Returns: header string
    Private Function PDF_BuildFileHeaderString(ByVal pdfVersion As String, ByVal addBinaryComment As Boolean) As String
        PDF_BuildFileHeaderString = "%PDF-" & pdfVersion & vbLf
        If addBinaryComment Then PDF_BuildFileHeaderString = PDF_BuildFileHeaderString & "%" & Chr(226) & Chr(227) & Chr(207) & Chr(211) & vbLf
    End Function

    '*** Creates a TrueType Font object string (WinAnsiEncoding)
    ' fontCharWidths      - array of character widths (in glyph units), starting at fontFirstChar
    ' fontDescriptorObjID - object ID of the FontDescriptor object
    ' *** Returns: string of PDF object (full string)
    Private Function PDF_BuildFontString_TrueType(ByVal objID As Integer, ByVal objGen As Integer, ByVal fontPSname As String, ByVal fontFirstChar As Integer, ByVal fontLastChar As Integer, ByRef fontCharWidths() As Integer, ByVal fontDescriptorObjID As Integer, ByVal fontDescriptorObjGen As Integer) As String
        Dim i As Integer, strPdfString As String

        strPdfString = objID & " " & objGen & " obj" & vbLf & _
                        "<</Type /Font" & vbLf & _
                        "/Subtype /TrueType" & vbLf & _
                        "/BaseFont /" & fontPSname & vbLf & _
                        "/FirstChar " & fontFirstChar & vbLf & _
                        "/LastChar " & fontLastChar & vbLf & _
                        "/FontDescriptor " & fontDescriptorObjID & " " & fontDescriptorObjGen & " R" & vbLf & _
                        "/Encoding /WinAnsiEncoding" & vbLf & _
                        "/Widths ["
        For i = fontFirstChar To fontLastChar
            strPdfString = strPdfString & fontCharWidths(i - fontFirstChar) & vbLf
        Next
        strPdfString = strPdfString & "]" & vbLf & ">>" & vbLf & "endobj" & vbLf

        PDF_BuildFontString_TrueType = strPdfString
    End Function

    '*** Creates a FontDescriptor object string for an embedded TrueType font program
    ' fontBBoxX, fontBBoxY, fontBBoxWidth, fontBBoxHeight - lower left corner and size of the font box
    ' fontFileObjID       - object ID of the FontFile2 stream
    ' fontWidthClass      - 1 (ultra-condensed) to 9 (ultra-expanded)
    ' *** Returns: string of PDF object (full string)
    Private Function PDF_BuildFontDescriptorString(ByVal objID As Integer, ByVal objGen As Integer, ByVal fontPSname As String, ByVal fontBBoxX As Integer, ByVal fontBBoxY As Integer, ByVal fontBBoxWidth As Integer, ByVal fontBBoxHeight As Integer, ByVal fontItalicAngle As Integer, ByVal fontAscent As Integer, ByVal fontDescent As Integer, ByVal fontCapHeight As Integer, ByVal fontStemV As Integer, ByVal fontFlags As Integer, ByVal fontMaxWidth As Integer, ByVal fontAvgWidth As Integer, ByVal fontMissingWidth As Integer, ByVal fontFileObjID As Integer, ByVal fontFileObjGen As Integer, ByVal fontFamilyName As String, ByVal fontWeightClass As Integer, ByVal fontWidthClass As Integer) As String
        Dim strStretch As String = ""

        If fontWidthClass >= 1 And fontWidthClass <= 9 Then
            strStretch = "/FontStretch /" & Choose(fontWidthClass, "UltraCondensed", "ExtraCondensed", "Condensed", "SemiCondensed", "Normal", "SemiExpanded", "Expanded", "ExtraExpanded", "UltraExpanded") & vbLf
        End If

        PDF_BuildFontDescriptorString = objID & " " & objGen & " obj" & vbLf & _
                        "<</Type /FontDescriptor" & vbLf & _
                        "/FontName /" & fontPSname & vbLf & _
                        "/FontFamily (" & PDF_FormatText(fontFamilyName, Len(fontFamilyName)) & ")" & vbLf & _
                        strStretch & _
                        "/FontWeight " & fontWeightClass & vbLf & _
                        "/Flags " & fontFlags & vbLf & _
                        "/FontBBox [" & fontBBoxX & " " & fontBBoxY & " " & (fontBBoxX + fontBBoxWidth) & " " & (fontBBoxY + fontBBoxHeight) & "]" & vbLf & _
                        "/ItalicAngle " & fontItalicAngle & vbLf & _
                        "/Ascent " & fontAscent & vbLf & _
                        "/Descent " & fontDescent & vbLf & _
                        "/CapHeight " & fontCapHeight & vbLf & _
                        "/StemV " & fontStemV & vbLf & _
                        "/MaxWidth " & fontMaxWidth & vbLf & _
                        "/AvgWidth " & fontAvgWidth & vbLf & _
                        "/MissingWidth " & fontMissingWidth & vbLf & _
                        "/FontFile2 " & fontFileObjID & " " & fontFileObjGen & " R" & vbLf & _
                        ">>" & vbLf & "endobj" & vbLf
    End Function

    '*** Creates the CharProcs dictionary of a Type3 font: glyph name /cNNN for each character code
    ' that has a glyph stream in charProcIDs (0 = no glyph)
    ' *** Returns: string of PDF object (full string)
    Private Function PDF_BuildCharProcsString(ByVal objID As Integer, ByVal objGen As Integer, ByRef charProcIDs() As Integer, ByVal charProcsObjID As Integer, ByVal fontFirstChar As Integer, ByVal fontLastChar As Integer) As String
        Dim i As Integer, strPdfString As String

        strPdfString = objID & " " & objGen & " obj" & vbLf & "<<" & vbLf
        For i = fontFirstChar To fontLastChar
            If charProcIDs(i) > 0 Then strPdfString = strPdfString & "/c" & i & " " & charProcIDs(i) & " 0 R" & vbLf
        Next
        PDF_BuildCharProcsString = strPdfString & ">>" & vbLf & "endobj" & vbLf
    End Function

    '*** Creates the Encoding object of a Type3 font, naming the same glyphs as PDF_BuildCharProcsString
    ' *** Returns: string of PDF object (full string)
    Private Function PDF_BuildType3EncodingString(ByVal objID As Integer, ByVal objGen As Integer, ByRef charProcIDs() As Integer, ByVal encodingObjID As Integer, ByVal fontFirstChar As Integer, ByVal fontLastChar As Integer) As String
        Dim i As Integer, strPdfString As String

        strPdfString = objID & " " & objGen & " obj" & vbLf & "<</Type /Encoding" & vbLf & "/Differences ["
        For i = fontFirstChar To fontLastChar
            If charProcIDs(i) > 0 Then strPdfString = strPdfString & i & " /c" & i & vbLf
        Next
        PDF_BuildType3EncodingString = strPdfString & "]" & vbLf & ">>" & vbLf & "endobj" & vbLf
    End Function

    '*** Creates a Link annotation that opens annotURL, over the rectangle annotX1,annotY1 - annotX2,annotY2 (in Points)
    ' *** Returns: string of PDF object (full string)
    Private Function PDF_BuildAnnotationString_WebLink(ByVal objID As Integer, ByVal objGen As Integer, ByVal annotX1 As Double, ByVal annotY1 As Double, ByVal annotX2 As Double, ByVal annotY2 As Double, ByVal annotURL As String) As String
        PDF_BuildAnnotationString_WebLink = objID & " " & objGen & " obj" & vbLf & _
                        "<</Type /Annot" & vbLf & _
                        "/Subtype /Link" & vbLf & _
                        "/Rect [" & PDF_FormatNumber(annotX1) & " " & PDF_FormatNumber(annotY1) & " " & PDF_FormatNumber(annotX2) & " " & PDF_FormatNumber(annotY2) & "]" & vbLf & _
                        "/Border [0 0 0]" & vbLf & _
                        "/A <</S /URI /URI (" & PDF_FormatText(annotURL, Len(annotURL)) & ")>>" & vbLf & _
                        ">>" & vbLf & "endobj" & vbLf
    End Function

    '*** Creates an Indexed colour space of 256 CMYK colours whose palette is the stream paletteObjID
    ' *** Returns: string of PDF object (full string)
    Private Function PDF_BuildColorSpace_Indexed8bitCMYK_String(ByVal objID As Integer, ByVal objGen As Integer, ByVal paletteObjID As Integer, ByVal paletteObjGen As Integer) As String
        PDF_BuildColorSpace_Indexed8bitCMYK_String = PDF_BuildValueResourceString(objID, objGen, "[/Indexed /DeviceCMYK 255 " & paletteObjID & " " & paletteObjGen & " R]")
    End Function

    '*** Creates an ICCBased colour space that refers to the profile stream profileObjID
    ' *** Returns: string of PDF object (full string)
    Private Function PDF_BuildColorSpace_ICC_String(ByVal objID As Integer, ByVal objGen As Integer, ByVal profileObjID As Integer, ByVal profileObjGen As Integer) As String
        PDF_BuildColorSpace_ICC_String = PDF_BuildValueResourceString(objID, objGen, "[/ICCBased " & profileObjID & " " & profileObjGen & " R]")
    End Function

    '*** Creates the stream object of an ICC profile with iccNumComponents colour components (1, 3 or 4)
    ' *** Returns: string of PDF object (full string)
    Private Function PDF_BuildColorProfileStream_ICC_String(ByVal objID As Integer, ByVal objGen As Integer, ByRef iccBytes() As Byte, ByVal iccByteCount As Integer, ByVal iccNumComponents As Integer) As String
        Dim strAlternate As String = "DeviceRGB"

        If iccNumComponents = 1 Then strAlternate = "DeviceGray"
        If iccNumComponents = 4 Then strAlternate = "DeviceCMYK"

        PDF_BuildColorProfileStream_ICC_String = objID & " " & objGen & " obj" & vbLf & _
                        "<</N " & iccNumComponents & vbLf & _
                        "/Alternate /" & strAlternate & vbLf & _
                        "/Length " & iccByteCount & ">>" & vbLf & _
                        "stream" & vbLf & _
                        ArrayB_GetString(iccBytes, 0, iccByteCount) & vbLf & _
                        "endstream" & vbLf & "endobj" & vbLf
    End Function

End Class
