' Builds PDF content-stream fragments for text, image and form XObjects, object wrappers and
' transparency group dictionaries, and edits existing PDF files in place: adding a blank page,
' removing a page reference from the page tree, rewriting the header version and picking fonts by
' character range. The text builder escapes its bytes through PDF_FormatText_Bytes_ToString, and
' every number it writes goes through PDF_FormatNumber. The XObject builders size their offset
' with PDF_GetRotatedRectRange, which rotates corners through PDF_RotatePoint. File-level routines
' take an optional openFileNumber: below 1 they open and close their own handle, otherwise they
' use the caller's handle and leave it open. In-place edits overwrite bytes with strings of equal
' length, so the offsets of everything after them stay put.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Friend Class clsPDF

    ''' <summary>
    ''' Returns one text block wrapped in q/Q, so its transform, font, spacing and colour settings
    ''' are gone once it ends. An empty font ID returns "" and nothing is drawn. The first
    ''' pdfTextLength bytes of pdfTextBytes are escaped as a PDF literal string. Example: font F1 at
    ''' size 12 at (72, 700), with no rotation, colour or spacing, gives "q BT 72.0 700.0 Td /F1
    ''' 12.0 Tf (Hi) Tj ET Q", each part on its own line.
    ''' </summary>
    Private Function PDF_BuildStreamEntry_Text_Bytes(ByRef pdfTextBytes() As Byte, ByVal pdfTextLength As Integer, ByVal pdfTextX As Double, ByVal pdfTextY As Double, ByRef pdfFontID As String, ByVal pdfFontSize As Double, ByVal pdfFontRotation As Integer, ByVal txtRed As Integer, ByVal txtGreen As Integer, ByVal txtBlue As Integer, ByVal txtHscale As Double, ByVal txtAdditionalSpaceWidth_Points As Double, ByVal txtAdditionalCharWidth_Points As Double) As String

        Dim setColorRGBstr As String
        Dim setColorDefaultRGBstr As String
        Dim addSpaceStr As String
        Dim addCrStr As String
        Dim pdfFontIDsizeStr As String
        Dim textTextStr As String
        Dim transformTranslateStr As String
        Dim transformRotateStr As String
        Dim horizontalScaleStr As String

        If VB.Len(pdfFontID) = 0 Then
            PDF_BuildStreamEntry_Text_Bytes = ""
            Exit Function
        End If

        transformRotateStr = ""
        ' An Integer used as a condition is true for any non-zero value. When rotated, a cm matrix
        ' moves the origin to (x, y) before BT and the rotation matrix follows, so no Td is
        ' written and the text starts at the moved origin. Without rotation, Td inside BT does the
        ' positioning.
        If pdfFontRotation Then
            transformRotateStr = "1 0 0 1 " & PDF_FormatNumber(pdfTextX) & " " & PDF_FormatNumber(pdfTextY) & " cm" & vbLf & PDF_BuildStreamEntryEx_SetTransformRotation(pdfFontRotation)
            transformTranslateStr = ""
        Else
            transformTranslateStr = PDF_FormatNumber(pdfTextX) & " " & PDF_FormatNumber(pdfTextY) & " Td" & vbLf
        End If

        horizontalScaleStr = ""
        ' Tz takes a percentage and 100 is the PDF default, so nothing is written for it. Zero or
        ' negative scales also write nothing.
        If Not txtHscale = 100 Then
            If txtHscale > 0 Then horizontalScaleStr = PDF_FormatNumber(txtHscale) & " Tz" & vbLf
        End If

        addSpaceStr = ""
        ' Tw sets extra word spacing. Zero is the default, so it is left out.
        If Not txtAdditionalSpaceWidth_Points = 0 Then
            addSpaceStr = PDF_FormatNumber(txtAdditionalSpaceWidth_Points) & " Tw" & vbLf
        End If

        addCrStr = ""
        ' The empty Then branch means only a non-zero character spacing writes a Tc line.
        If txtAdditionalCharWidth_Points = 0 Then
        Else
            addCrStr = PDF_FormatNumber(txtAdditionalCharWidth_Points) & " Tc" & vbLf
        End If

        setColorRGBstr = ""
        setColorDefaultRGBstr = ""
        ' The bitwise Or is non-zero when any component is non-zero, so pure black (0,0,0) writes
        ' no rg at all. Components are divided by 255 into the 0..1 range: (255, 128, 0) becomes
        ' "1.0 0.502 0 rg". The fill is set back to black after Tj, still inside the q/Q pair.
        If (txtRed Or txtGreen Or txtBlue) Then
            setColorRGBstr = PDF_FormatNumber(txtRed / 255) & " " & PDF_FormatNumber(txtGreen / 255) & " " & PDF_FormatNumber(txtBlue / 255) & " rg" & vbLf
            setColorDefaultRGBstr = "0 0 0 rg" & vbLf
        End If

        pdfFontIDsizeStr = PDF_FormatNumber(pdfFontSize)

        textTextStr = PDF_FormatText_Bytes_ToString(pdfTextBytes, pdfTextLength)
        ' Operator order matters: Tf must come after BT, and the spacing, scale and colour must be
        ' set before Tj draws the string.
        PDF_BuildStreamEntry_Text_Bytes = "q" & vbLf & transformRotateStr & "BT" & vbLf & transformTranslateStr & "/" & pdfFontID & " " & pdfFontIDsizeStr & " Tf" & vbLf & addSpaceStr & horizontalScaleStr & addCrStr & setColorRGBstr & "(" & textTextStr & ") Tj" & vbLf & setColorDefaultRGBstr & "ET" & vbLf & "Q" & vbLf

    End Function

    ''' <summary>
    ''' Wraps a value in indirect-object syntax: (5, 0, "&lt;&lt;&gt;&gt;") gives "5 0 obj",
    ''' "&lt;&lt;&gt;&gt;", "endobj" on three lines.
    ''' </summary>
    Private Function PDF_BuildValueResourceString(ByVal objID As Integer, ByVal objGen As Integer, ByVal resValue As String) As String
        PDF_BuildValueResourceString = objID & " " & objGen & " obj" & vbLf & resValue & vbLf & "endobj" & vbLf
    End Function

    ''' <summary>
    ''' Draws a named image XObject. The box is rotated about its centre to find its lowest point
    ''' for the Y offset, then the unit square the image paints into is translated, rotated and
    ''' scaled to pdfObjDrawWidth by pdfObjDrawHeight. An empty name returns "".
    ''' </summary>
    Private Function PDF_BuildStreamEntry_XObject(ByVal xobjectName As String, ByVal pdfObjX As Double, ByVal pdfObjY As Double, ByVal pdfObjDrawWidth As Double, ByVal pdfObjDrawHeight As Double, ByVal pdfObjRotation As Integer, ByVal pdfObjBlendWithBackground As Boolean) As String
        Dim rotationNewLeft As Double
        Dim rotationNewTop As Double
        Dim rotationNewRight As Double
        Dim rotationNewBottom As Double
        Dim tmpX As Double
        Dim tmpY As Double
        Dim setBlendStr As String
        Dim transformTranslateStr As String
        Dim transformRotateStr As String

        If VB.Len(xobjectName) = 0 Then
            PDF_BuildStreamEntry_XObject = ""
            Exit Function
        End If

        ' The outputs are positional against the callee's (newTop, newLeft, newBottom, newRight)
        ' order. rotationNewLeft therefore receives min Y and rotationNewTop receives min X. Only
        ' rotationNewBottom, the largest Y of the rotated box, is used afterwards.
        PDF_GetRotatedRectRange(0, 0, pdfObjDrawWidth, pdfObjDrawHeight, (pdfObjDrawWidth / 2), (pdfObjDrawHeight / 2), pdfObjRotation, rotationNewLeft, rotationNewTop, rotationNewBottom, rotationNewRight)

        tmpX = pdfObjX
        ' Worked case, rotation 0, height 50: the corner Ys come back as -25 and 25, so
        ' rotationNewBottom is 25. With pdfObjY = 700 this gives 700 - 25 - 25 = 650, meaning the
        ' passed Y acts as the top edge. X is used unchanged.
        tmpY = ((pdfObjY - rotationNewBottom) - (pdfObjDrawHeight / 2))
        pdfObjX = tmpX
        pdfObjY = tmpY

        ' The rotation is negated before the matrix is built, while the text builder passes its
        ' rotation through unchanged. Images and text therefore get opposite signs from the same
        ' value.
        pdfObjRotation = -pdfObjRotation
        transformRotateStr = PDF_BuildStreamEntryEx_SetTransformRotation(pdfObjRotation)

        setBlendStr = ""
        ' When blending is requested, the literal line "/OP true" is written just before the Do
        ' operator.
        If pdfObjBlendWithBackground = True Then setBlendStr = "/OP true" & vbLf

        transformTranslateStr = "q" & vbLf & "1 0 0 1 " & PDF_FormatNumber(pdfObjX) & " " & PDF_FormatNumber(pdfObjY) & " cm" & vbLf
        ' Order: save the state, translate to (x, y), rotate, scale the unit square to the draw
        ' size, paint with Do, then restore. Scaling must come after the rotation so that the
        ' rotation turns the already-placed image.
        PDF_BuildStreamEntry_XObject = transformTranslateStr & transformRotateStr & PDF_FormatNumber(pdfObjDrawWidth) & " 0 0 " & PDF_FormatNumber(pdfObjDrawHeight) & " 0 0 cm" & vbLf & setBlendStr & "/" & xobjectName & " Do" & vbLf & "Q" & vbLf
    End Function

    ''' <summary>
    ''' Uses the same placement and Y offset as PDF_BuildStreamEntry_XObject, but the scale matrix
    ''' is fixed at 1.0. The draw width and height affect only the Y offset, and the form is painted
    ''' at its own size.
    ''' </summary>
    Private Function PDF_BuildStreamEntry_FormXObject(ByVal xobjectName As String, ByVal pdfObjX As Double, ByVal pdfObjY As Double, ByVal pdfObjDrawWidth As Double, ByVal pdfObjDrawHeight As Double, ByVal pdfObjRotation As Integer, ByVal pdfObjBlendWithBackground As Boolean) As String
        Dim rotationNewLeft As Double
        Dim rotationNewTop As Double
        Dim rotationNewRight As Double
        Dim rotationNewBottom As Double
        Dim tmpX As Double
        Dim tmpY As Double
        Dim setBlendStr As String
        Dim transformTranslateStr As String
        Dim transformRotateStr As String

        If VB.Len(xobjectName) = 0 Then
            PDF_BuildStreamEntry_FormXObject = ""
            Exit Function
        End If

        PDF_GetRotatedRectRange(0, 0, pdfObjDrawWidth, pdfObjDrawHeight, (pdfObjDrawWidth / 2), (pdfObjDrawHeight / 2), pdfObjRotation, rotationNewLeft, rotationNewTop, rotationNewBottom, rotationNewRight)

        tmpX = pdfObjX
        tmpY = ((pdfObjY - rotationNewBottom) - (pdfObjDrawHeight / 2))
        pdfObjX = tmpX
        pdfObjY = tmpY

        pdfObjRotation = -pdfObjRotation
        transformRotateStr = PDF_BuildStreamEntryEx_SetTransformRotation(pdfObjRotation)

        setBlendStr = ""
        If pdfObjBlendWithBackground = True Then setBlendStr = "/OP true" & vbLf

        transformTranslateStr = "q" & vbLf & "1 0 0 1 " & PDF_FormatNumber(pdfObjX) & " " & PDF_FormatNumber(pdfObjY) & " cm" & vbLf
        PDF_BuildStreamEntry_FormXObject = transformTranslateStr & transformRotateStr & PDF_FormatNumber(1) & " 0 0 " & PDF_FormatNumber(1) & " 0 0 cm" & vbLf & setBlendStr & "/" & xobjectName & " Do" & vbLf & "Q" & vbLf
    End Function

    ''' <summary>
    ''' Builds an isolated (/I true) transparency group dictionary as an indirect object. A leading
    ''' slash is stripped first, so "/DeviceRGB" and "DeviceRGB" both give "/CS /DeviceRGB".
    ''' </summary>
    Private Function PDF_BuildGroupDictionaryString(ByVal objID As Integer, ByVal objGen As Integer, ByVal groupColorSpace As String) As String
        Dim theStr As String

        If VB.Left(groupColorSpace, 1) = "/" Then groupColorSpace = VB.Mid(groupColorSpace, 2)

        theStr = objID & " " & objGen & " obj" & vbLf & "<</Type /Group" & vbLf & "/S /Transparency" & vbLf & "/CS /" & groupColorSpace & vbLf
        theStr = theStr & "/I true" & vbLf & ">>" & vbLf & "endobj" & vbLf

        PDF_BuildGroupDictionaryString = theStr
    End Function

    ''' <summary>
    ''' Glyph widths are in thousandths of the font size: 500 units at 12 pt is 500 × 12 × 0.001 = 6
    ''' pt.
    ''' </summary>
    Public Function PDF_ConvertFontUnitsToPoints(ByVal theVal_FontUnits As Integer, ByVal fontPointSize As Double) As Double
        PDF_ConvertFontUnitsToPoints = theVal_FontUnits * fontPointSize * 0.001
    End Function

    ''' <summary>
    ''' Rotates all four corners of the rectangle and returns their bounding box, as newTop = min Y,
    ''' newLeft = min X, newBottom = max Y, newRight = max X. The sentinels 32767 and -32768 only
    ''' give correct results when the rotated corners fall inside that range.
    ''' </summary>
    Private Sub PDF_GetRotatedRectRange(ByVal rectX1 As Double, ByVal rectY1 As Double, ByVal rectX2 As Double, ByVal rectY2 As Double, ByVal rotationPointX As Double, ByVal rotationPointY As Double, ByVal rotationAngle As Double, ByRef newTop As Double, ByRef newLeft As Double, ByRef newBottom As Double, ByRef newRight As Double)
        Dim pt1X As Double
        Dim pt1Y As Double
        Dim pt2X As Double
        Dim pt2Y As Double
        Dim pt3X As Double
        Dim pt3Y As Double
        Dim pt4X As Double
        Dim pt4Y As Double
        Dim minX As Double
        Dim maxX As Double
        Dim minY As Double
        Dim maxY As Double

        ' The four corners are (x1,y1), (x1,y2), (x2,y1) and (x2,y2). Each is rotated separately
        ' because after rotation any corner can become the extreme one on either axis.
        PDF_RotatePoint(rectX1, rectY1, rotationAngle, pt1X, pt1Y, rotationPointX, rotationPointY, False)
        PDF_RotatePoint(rectX1, rectY2, rotationAngle, pt2X, pt2Y, rotationPointX, rotationPointY, False)
        PDF_RotatePoint(rectX2, rectY1, rotationAngle, pt3X, pt3Y, rotationPointX, rotationPointY, False)
        PDF_RotatePoint(rectX2, rectY2, rotationAngle, pt4X, pt4Y, rotationPointX, rotationPointY, False)

        minX = 32767
        maxX = -32768.0#
        minY = 32767
        maxY = -32768.0#

        If pt1X < minX Then minX = pt1X
        If pt1X > maxX Then maxX = pt1X
        If pt2X < minX Then minX = pt2X
        If pt2X > maxX Then maxX = pt2X
        If pt3X < minX Then minX = pt3X
        If pt3X > maxX Then maxX = pt3X
        If pt4X < minX Then minX = pt4X
        If pt4X > maxX Then maxX = pt4X

        If pt1Y < minY Then minY = pt1Y
        If pt1Y > maxY Then maxY = pt1Y
        If pt2Y < minY Then minY = pt2Y
        If pt2Y > maxY Then maxY = pt2Y
        If pt3Y < minY Then minY = pt3Y
        If pt3Y > maxY Then maxY = pt3Y
        If pt4Y < minY Then minY = pt4Y
        If pt4Y > maxY Then maxY = pt4Y

        newTop = minY
        newLeft = minX
        newBottom = maxY
        newRight = maxX
    End Sub
    ''' <summary>
    ''' Sums CharWidths by each character's Asc code, in whatever unit the array holds. A code
    ''' outside the array's bounds raises an error that Resume Next skips, so that character adds
    ''' nothing. Empty text returns 0.
    ''' </summary>
    Private Function PDF_GetTextWidth_Long(ByVal theText As String, ByRef CharWidths() As Integer) As Double
        Dim j As Integer
        Dim theChar As Integer
        Dim theTextLen As Integer

        theTextLen = VB.Len(theText)
        For j = 1 To theTextLen
            theChar = VB.Asc(VB.Mid(theText, j, 1))
            On Error Resume Next
            PDF_GetTextWidth_Long = PDF_GetTextWidth_Long + CharWidths(theChar)
            On Error GoTo 0
        Next j
    End Function

    ''' <summary>
    ''' The angle in degrees is multiplied by PDF_Degrees2Radians. Y is negated before and after the
    ''' standard rotation, so the turn happens in a Y-down frame. The origin is added after the
    ''' rotation, so the point turns about (0,0) and is then shifted by (originX, -originY).
    ''' Example: (1, 0) at 90° with origin (0, 0) becomes about (0, -1).
    ''' </summary>
    Private Sub PDF_RotatePoint(ByVal aPoint_X As Double, ByVal aPoint_Y As Double, ByVal RotateAngle As Double, ByRef newPoint_X As Double, ByRef newPoint_Y As Double, Optional ByVal originPoint_X As Double = 0, Optional ByVal originPoint_Y As Double = 0, Optional ByVal PositiveIsClockWise As Boolean = False)

        Dim rotateAngleRadians As Double

        rotateAngleRadians = RotateAngle * PDF_Degrees2Radians

        aPoint_Y = -aPoint_Y

        newPoint_X = ((aPoint_X * System.Math.Cos(rotateAngleRadians)) - (aPoint_Y * System.Math.Sin(rotateAngleRadians)))
        newPoint_Y = ((aPoint_Y * System.Math.Cos(rotateAngleRadians)) + (aPoint_X * System.Math.Sin(rotateAngleRadians)))

        newPoint_X = newPoint_X + originPoint_X
        newPoint_Y = newPoint_Y + originPoint_Y

        newPoint_Y = -newPoint_Y

    End Sub

    ''' <summary>
    ''' Returns the size of the file through FileNum_GetFileSize. Only the open step is covered by
    ''' the error handler, and a failed open returns -1. A caller's handle is measured and left
    ''' open.
    ''' </summary>
    Private Function PDF_FileLen(ByVal pdfFileName As String, Optional ByVal openFileNumber As Integer = -1) As Long
        Dim fileNum As Integer

        If openFileNumber < 1 Then
            On Error GoTo PDF_FileLenERR
            Call FileNum_OpenBINARY_ReadOnly(pdfFileName, fileNum)
            On Error GoTo 0
            PDF_FileLen = FileNum_GetFileSize(fileNum)
            Call FileNum_Close(fileNum)
        Else
            PDF_FileLen = FileNum_GetFileSize(openFileNumber)
        End If
        Exit Function

PDF_FileLenERR:
        PDF_FileLen = -1
        If openFileNumber < 1 Then Call FileNum_Close(fileNum)
    End Function

    ''' <summary>
    ''' Formats with at least one and at most three decimals and no thousands grouping: 12 gives
    ''' "12.0", 0.5 gives "0.5", 1.23456 gives "1.235". Zero returns "0" instead of "0.0". Commas
    ''' become dots, so locales that use a comma as the decimal separator still produce valid PDF
    ''' numbers.
    ''' </summary>
    Private Function PDF_FormatNumber(ByRef aNumber As Double) As String
        Dim tempStr As String

        If aNumber = 0 Then
            PDF_FormatNumber = "0"
        Else
            tempStr = VB.Format(aNumber, "######0.0##")
            tempStr = Replace(tempStr, ",", ".")
            PDF_FormatNumber = Replace(tempStr, Chr(160), ".") ' this is to prevent a transient "bad" char in string
        End If
    End Function

    ''' <summary>
    ''' Same as PDF_FormatNumber but keeps up to six decimals: 1.2345678 gives "1.234568".
    ''' </summary>
    Private Function PDF_FormatNumberPRECISE(ByRef aNumber As Double) As String
        Dim tempStr As String

        If aNumber = 0 Then
            PDF_FormatNumberPRECISE = "0"
        Else
            tempStr = VB.Format(aNumber, "######0.0#####")
            tempStr = Replace(tempStr, ",", ".")
            PDF_FormatNumberPRECISE = Replace(tempStr, Chr(160), ".") ' this is to prevent a transient "bad" char in string
        End If
    End Function
    ''' <summary>
    ''' Escapes the first textTextLength characters of theText for a PDF literal string. Tab, LF, FF
    ''' and CR become \t, \n, \f and \r, while parentheses and backslash get a backslash prefix.
    ''' "a(b" becomes "a\(b". textTextLength must not exceed Len(theText), and zero returns "".
    ''' </summary>
    Private Function PDF_FormatText(ByVal theText As String, ByVal textTextLength As Integer) As String
        Dim fixedText As String
        Dim i As Integer
        Dim textCharNum As Integer
        Dim j As Integer

        ' Twice the length covers the worst case where every character is escaped. j is the
        ' 1-based next write position, and the Mid statement overwrites the buffer in place.
        fixedText = Space((textTextLength + textTextLength))
        j = 1
        For i = 1 To textTextLength
            textCharNum = VB.Asc(VB.Mid(theText, i, 1))
            Select Case textCharNum
                Case 9
                    Mid(fixedText, j, 2) = "\t"
                    j = j + 2
                Case 10
                    Mid(fixedText, j, 2) = "\n"
                    j = j + 2
                Case 12
                    Mid(fixedText, j, 2) = "\f"
                    j = j + 2
                Case 13
                    Mid(fixedText, j, 2) = "\r"
                    j = j + 2
                Case 40
                    Mid(fixedText, j, 2) = "\("
                    j = j + 2
                Case 41
                    Mid(fixedText, j, 2) = "\)"
                    j = j + 2
                Case 92
                    Mid(fixedText, j, 2) = "\\"
                    j = j + 2
                Case Else
                    Mid(fixedText, j, 1) = VB.Mid(theText, i, 1)
                    j = j + 1
            End Select
        Next i
        If j > 1 Then
            PDF_FormatText = VB.Left(fixedText, j - 1)
        Else
            PDF_FormatText = ""
        End If
    End Function
    ''' <summary>
    ''' Byte form of the same escaping. ReDim with an inclusive upper bound allocates 2n+1 bytes,
    ''' and the array is then trimmed to the j bytes written. Empty input leaves a one-element array
    ''' with a length of 0, so callers must read fixedTextBytesLength rather than UBound.
    ''' </summary>
    Private Sub PDF_FormatText_Bytes(ByRef textBytes() As Byte, ByVal textBytesLength As Integer, ByRef fixedTextBytes() As Byte, ByRef fixedTextBytesLength As Integer)
        Dim i As Integer
        Dim textCharNum As Integer
        Dim j As Integer
        Dim c_formfeed As Byte
        Dim c_cr As Byte
        Dim c_lf As Byte
        Dim c_lb As Byte
        Dim c_rb As Byte
        Dim c_bs As Byte
        Dim c_tab As Byte

        ReDim fixedTextBytes(textBytesLength + textBytesLength)

        ' The escape letters are stored as bytes and written after a backslash byte, so tab (9)
        ' becomes the two bytes "\" and "t".
        c_tab = Asc("t")
        c_lf = Asc("n")
        c_formfeed = Asc("f")
        c_cr = Asc("r")
        c_lb = 40
        c_rb = 41
        c_bs = 92

        j = 0
        For i = 0 To textBytesLength - 1
            textCharNum = textBytes(i)
            Select Case textCharNum
                Case 9
                    fixedTextBytes(j) = c_bs
                    fixedTextBytes(j + 1) = c_tab
                    j = j + 2
                Case 10
                    fixedTextBytes(j) = c_bs
                    fixedTextBytes(j + 1) = c_lf
                    j = j + 2
                Case 12
                    fixedTextBytes(j) = c_bs
                    fixedTextBytes(j + 1) = c_formfeed
                    j = j + 2
                Case 13
                    fixedTextBytes(j) = c_bs
                    fixedTextBytes(j + 1) = c_cr
                    j = j + 2
                Case 40
                    fixedTextBytes(j) = c_bs
                    fixedTextBytes(j + 1) = c_lb
                    j = j + 2
                Case 41
                    fixedTextBytes(j) = c_bs
                    fixedTextBytes(j + 1) = c_rb
                    j = j + 2
                Case 92
                    fixedTextBytes(j) = c_bs
                    fixedTextBytes(j + 1) = c_bs
                    j = j + 2
                Case Else
                    fixedTextBytes(j) = textCharNum
                    j = j + 1
            End Select
        Next i
        If j > 0 Then
            ReDim Preserve fixedTextBytes(j - 1)
        Else
            ReDim fixedTextBytes(0)
        End If
        fixedTextBytesLength = j
    End Sub

    ''' <summary>
    ''' String form of the escaping, used by the text builder. Each unescaped byte becomes one
    ''' character through Chr. For empty input j stays at 1 and Left(fixedText, 0) returns "".
    ''' textBytesLength must not exceed the array's size.
    ''' </summary>
    Private Function PDF_FormatText_Bytes_ToString(ByRef textBytes() As Byte, ByVal textBytesLength As Integer) As String
        Dim i As Integer
        Dim textCharNum As Integer
        Dim j As Integer
        Dim fixedText As String

        fixedText = New String(Chr(0), (textBytesLength + textBytesLength))

        j = 1
        For i = 0 To textBytesLength - 1
            textCharNum = textBytes(i)
            Select Case textCharNum
                Case 9
                    Mid(fixedText, j, 2) = "\t"
                    j = j + 2
                Case 10
                    Mid(fixedText, j, 2) = "\n"
                    j = j + 2
                Case 12
                    Mid(fixedText, j, 2) = "\f"
                    j = j + 2
                Case 13
                    Mid(fixedText, j, 2) = "\r"
                    j = j + 2
                Case 40
                    Mid(fixedText, j, 2) = "\("
                    j = j + 2
                Case 41
                    Mid(fixedText, j, 2) = "\)"
                    j = j + 2
                Case 92
                    Mid(fixedText, j, 2) = "\\"
                    j = j + 2
                Case Else
                    Mid(fixedText, j, 1) = Chr(textCharNum)
                    j = j + 1
            End Select
        Next i
        PDF_FormatText_Bytes_ToString = Left(fixedText, j - 1)
    End Function

    ''' <summary>
    ''' Linear search over indexes 0 to arrayMax inclusive. It returns the first index holding
    ''' numVal, so with duplicates the lowest index wins, and -1 when there is no match. arrayMax
    ''' must not exceed the array's upper bound. Every 2001 non-matching items it calls DoEvents to
    ''' keep the UI responsive.
    ''' </summary>
    Private Function ArrayL_FindItem(ByRef numArray() As Integer, ByVal arrayMax As Integer, ByVal numVal As Integer) As Integer
        Dim foundIdx As Integer
        Dim i As Integer
        Dim arrCtr As Integer

        foundIdx = -1
        arrCtr = 0
        For i = 0 To arrayMax
            If numArray(i) = numVal Then
                foundIdx = i
                Exit For
            End If
            arrCtr = arrCtr + 1
            If arrCtr > 2000 Then
                arrCtr = 0
                Application.DoEvents()
            End If
        Next i
        ArrayL_FindItem = foundIdx
    End Function

    ''' <summary>
    ''' Upper bound of the array, or -1 when it was never dimensioned.
    ''' </summary>
    Private Function ArrayL_GetUBound(ByRef numArray() As Integer) As Integer
        ArrayL_GetUBound = -1
        On Error Resume Next
        ArrayL_GetUBound = UBound(numArray)
    End Function

    ''' <summary>
    ''' One character per byte, byteCount bytes from byteStart on. Bytes above 127 pass through
    ''' Chr, as in PDF_FormatText_Bytes_ToString, so PDFwrite_WriteString writes the same bytes back.
    ''' </summary>
    Private Function ArrayB_GetString(ByRef byteArray() As Byte, ByVal byteStart As Integer, ByVal byteCount As Integer) As String
        Dim i As Integer
        Dim sb As New System.Text.StringBuilder(byteCount)

        ' byteStart + byteCount - 1 must lie inside the array. A byteCount of 0 skips the loop and
        ' returns "".
        For i = byteStart To byteStart + byteCount - 1
            sb.Append(Chr(byteArray(i)))
        Next i
        ArrayB_GetString = sb.ToString
    End Function
    ''' <summary>
    ''' Inches are turned into points at 72 per inch, so 8.5 × 11 gives 612 × 792. Only the result
    ''' of PDFwrite_CloseFile is returned, because each earlier result is overwritten.
    ''' </summary>
    Public Function PDFfile_AddBlankPage(ByVal pdfFileName As String, ByVal outPDFfileName As String, ByVal pgWidth_Inches As Double, ByVal pgHeight_Inches As Double) As Boolean
        Dim tmpBool As Boolean

        ' The page is added to a copy written as outPDFfileName; the same name adds it in place.
        If pdfFileName = outPDFfileName Then
            tmpBool = PDFwrite_AppendExistingFile(pdfFileName)
        Else
            tmpBool = PDFwrite_CreateFileFromExistingFile(pdfFileName, outPDFfileName)
        End If
        ' CInt rounds to the nearest integer with halves going to even: 8.27 × 72 = 595.44 becomes
        ' 595.
        tmpBool = PDFwrite_BeginPage(outPDFfileName, CInt(pgWidth_Inches * 72), CInt(pgHeight_Inches * 72), -1)
        tmpBool = PDFwrite_EndPage(outPDFfileName, -1)
        tmpBool = PDFwrite_CloseFile(outPDFfileName, -1)
        PDFfile_AddBlankPage = tmpBool
    End Function

    ''' <summary>
    ''' Walks a /Pages node starting at pagetreeOffset and reads each "id gen R" kid in /Kids. A
    ''' /Pages kid is handled recursively, and a /Page kid is counted through the ByRef currPageNum
    ''' shared across the recursion. At the target page the reference is blanked with spaces and
    ''' this node's /Count is lowered by one. The function always returns True; success is reported
    ''' in removedSuccess. The first page gets whatever number currPageNum held at the outermost
    ''' call.
    ''' </summary>
    Private Function PDFfile_RemoveEntryFromPagetree(ByVal pdfFileName As String, ByVal pagetreeOffset As Long, ByVal delPageNumber As Integer, ByRef currPageNum As Integer, ByVal openFileNumber As Integer, ByRef removedSuccess As Boolean) As Boolean
        Dim objID As Integer
        Dim objGen As Integer
        Dim kidOff As Long
        Dim nextOff1 As Long
        Dim nextOff2 As Long
        Dim loopCtr As Integer
        Dim tmpLng As Long
        Dim tmpStr As String
        Dim resObj As PDFResource
        Dim newOffsetStr As String

        ' Only the call that starts counting at 0 clears the flag. Nested calls keep the value
        ' their caller set.
        If currPageNum = 0 Then removedSuccess = False
        kidOff = pagetreeOffset
        ' Skips tokens case-insensitively until /Kids. The node is expected to contain that key.
        Do
            kidOff = PDFfile_FindNextStopPos(pdfFileName, kidOff, openFileNumber)
            tmpStr = PDFfile_ReadItem(pdfFileName, kidOff, openFileNumber)
        Loop Until StrComp(tmpStr, "/kids", vbTextCompare) = 0
        Do
            kidOff = PDFfile_FindNextStopPos(pdfFileName, kidOff, openFileNumber)
            tmpStr = PDFfile_ReadItem(pdfFileName, kidOff, openFileNumber)
            ' A "]" ends the kids array, and "/" (another key) or endobj mean the node has ended.
            If StrComp(tmpStr, "]", vbBinaryCompare) = 0 Then
                Exit Do
            ElseIf StrComp(tmpStr, "/", vbBinaryCompare) = 0 Then
                Exit Do
            ElseIf StrComp(tmpStr, "endobj", vbTextCompare) = 0 Then
                Exit Do
            End If

            ' A positive number starts a reference. The next two tokens are the generation and R,
            ' and nextOff2 is where the R token sits.
            If Val(tmpStr) > 0 Then
                objID = Val(tmpStr)
                nextOff1 = PDFfile_FindNextStopPos(pdfFileName, kidOff, openFileNumber)
                tmpStr = PDFfile_ReadItem(pdfFileName, nextOff1, openFileNumber)
                objGen = Val(tmpStr)
                nextOff2 = PDFfile_FindNextStopPos(pdfFileName, nextOff1, openFileNumber)
                tmpStr = PDFfile_ReadItem(pdfFileName, nextOff2, openFileNumber)

                resObj = PDFread_FindResource(pdfFileName, objID, objGen, openFileNumber)

                If StrComp(resObj.resType, "/pages", vbTextCompare) = 0 Then
                    tmpLng = PDFread_GetResourceOffset(pdfFileName, objID, objGen)
                    Call PDFfile_RemoveEntryFromPagetree(pdfFileName, tmpLng, delPageNumber, currPageNum, openFileNumber, removedSuccess)
                    If removedSuccess = True Then Exit Do
                Else
                    If StrComp(resObj.resType, "/page", vbTextCompare) = 0 Then
                        If currPageNum = delPageNumber Then
                            ' Overwrites everything from the id through the R with spaces of the
                            ' same length, so no later offset moves. If the tokens start at 1000,
                            ' 1003 and 1005 ("12 0 R"), six spaces are written.
                            tmpStr = Space(nextOff2 - kidOff + 1)
                            Call FileNum_Binary_PutString(openFileNumber, kidOff, tmpStr)
                            removedSuccess = True
                            'change count
                            kidOff = pagetreeOffset
                            ' Rescans this node from its own start to find /Count.
                            Do
                                kidOff = PDFfile_FindNextStopPos(pdfFileName, kidOff, openFileNumber)
                                tmpStr = PDFfile_ReadItem(pdfFileName, kidOff, openFileNumber)
                            Loop Until StrComp(tmpStr, "/count", vbTextCompare) = 0

                            nextOff1 = PDFfile_FindNextStopPos(pdfFileName, kidOff, openFileNumber)
                            tmpStr = PDFfile_ReadItem(pdfFileName, nextOff1, openFileNumber)
                            ' kidOff is reused to hold the new count. When the count loses a digit
                            ' ("10" becomes "9"), one leading space keeps the overwrite the same
                            ' width, giving " 9".
                            kidOff = CInt(Val(tmpStr) - 1)
                            newOffsetStr = CStr(kidOff)
                            If Len(newOffsetStr) <> Len(tmpStr) Then newOffsetStr = " " & newOffsetStr
                            Call FileNum_Binary_PutString(openFileNumber, nextOff1, newOffsetStr)
                            Exit Do
                        Else
                            ' Pages that are not the target advance the shared counter.
                            currPageNum = currPageNum + 1
                        End If
                    End If
                End If
                ' Scanning resumes at the R token, so the next read lands on the token after it.
                kidOff = nextOff2
            End If
            ' Calls DoEvents once every 2001 tokens read in /Kids.
            loopCtr = loopCtr + 1
            If loopCtr > 2000 Then
                loopCtr = 0
                Application.DoEvents()
            End If
        Loop
        PDFfile_RemoveEntryFromPagetree = True
    End Function
    ''' <summary>
    ''' Rewrites the header line in place at its original length and returns True, or False on an
    ''' error. Any version that is not exactly three characters after trimming becomes "1.4": " 1.5
    ''' " stays "1.5", but "2" becomes "1.4".
    ''' </summary>
    Public Function PDFfile_SetVersion(ByVal pdfFileName As String, ByVal pdfVersion As String, Optional ByVal openFileNumber As Integer = -1) As Boolean
        Dim fileNum As Integer
        Dim firstLine As String
        Dim chrPos As Integer
        Dim newFirstLine As String

        pdfVersion = Trim(pdfVersion)
        If Len(pdfVersion) <> 3 Then pdfVersion = "1.4"

        If openFileNumber < 1 Then
            On Error GoTo PDFfile_SetVersionERR
            Call FileNum_OpenBINARY(pdfFileName, fileNum)
        Else
            fileNum = openFileNumber
        End If

        ' Only the first 100 bytes are read, so the first line feed has to occur within them.
        firstLine = Space(100)
        Call FileNum_Binary_GetString(fileNum, 1, -1, firstLine)
        'if first line was at least a marker for the linebreak...
        chrPos = InStr(1, firstLine, vbLf)
        ' The new line is spaces of the old length plus LF, with the header overlaid from the
        ' first position. For "%PDF-1.3" followed by CR and LF, chrPos is 10 and the result is
        ' "%PDF-1.4", a space and LF: the CR becomes a space.
        newFirstLine = Space(chrPos - 1) & vbLf
        Mid(newFirstLine, 1) = "%PDF-" & pdfVersion
        Call FileNum_Binary_PutString(fileNum, 1, newFirstLine)

        If openFileNumber < 1 Then Call FileNum_Close(fileNum)
        PDFfile_SetVersion = True
        Exit Function

PDFfile_SetVersionERR:
        If openFileNumber < 1 Then Call FileNum_Close(fileNum)
        Exit Function
    End Function
    ''' <summary>
    ''' Returns the offset of the first font whose character count (LastChar - FirstChar + 1)
    ''' reaches minNumberOfChars. If none does, it returns the font with the largest count, where
    ''' the earliest wins a tie, and -1 if the font list cannot be read. With counts of 95 and 256
    ''' and a minimum of 200, the second font is returned.
    ''' </summary>
    Public Function PDFread_GetFirstUsefulFontOffset(ByVal pdfFileName As String, ByVal minNumberOfChars As Integer, Optional ByVal openFileNumber As Integer = -1) As Long
        Dim fileNum As Integer
        Dim i As Integer
        Dim pdfFontInfoVals() As String
        Dim pdfFontInfoOffsets() As Long
        Dim pdfFontInfoUBound As Integer
        Dim pdfFontInfo_FirstChar As Integer
        Dim pdfFontInfo_LastChar As Integer
        Dim tempVal As Boolean
        Dim foundIdx As Integer
        Dim foundMax As Integer

        ReDim pdfFontInfoVals(0) : ReDim pdfFontInfoOffsets(0)
        ' foundMax starts at -1, so even a font whose count is zero becomes the fallback when no
        ' better one exists.
        foundMax = -1 : foundIdx = -1
        If openFileNumber < 1 Then
            Call FileNum_OpenBINARY_ReadOnly(pdfFileName, fileNum)
        Else
            fileNum = openFileNumber
        End If

        tempVal = PDFread_GetFileFontArray(pdfFileName, pdfFontInfoVals, pdfFontInfoOffsets, pdfFontInfoUBound, fileNum)

        If tempVal = False Then
            GoTo PDFread_GetFirstUsefulFontOffsetERR
        End If
        ' The loop covers indexes 0 to pdfFontInfoUBound - 1.
        For i = 0 To pdfFontInfoUBound - 1
            Call PDFread_GetFontInfo_StartAndEnd(pdfFileName, pdfFontInfoOffsets(i), pdfFontInfo_FirstChar, pdfFontInfo_LastChar, fileNum)
            If (pdfFontInfo_LastChar - pdfFontInfo_FirstChar + 1) > foundMax Then
                foundIdx = i
                foundMax = pdfFontInfo_LastChar - pdfFontInfo_FirstChar + 1
            End If
            If (pdfFontInfo_LastChar - pdfFontInfo_FirstChar + 1) >= minNumberOfChars Then
                PDFread_GetFirstUsefulFontOffset = pdfFontInfoOffsets(i)
                If openFileNumber < 1 Then Call FileNum_Close(fileNum)
                Exit Function
            End If
        Next i
        If foundIdx > -1 Then
            PDFread_GetFirstUsefulFontOffset = pdfFontInfoOffsets(foundIdx)
        Else
            GoTo PDFread_GetFirstUsefulFontOffsetERR
        End If
        If openFileNumber < 1 Then Call FileNum_Close(fileNum)
        Exit Function

PDFread_GetFirstUsefulFontOffsetERR:
        PDFread_GetFirstUsefulFontOffset = -1
        If openFileNumber < 1 Then Call FileNum_Close(fileNum)
    End Function
    ''' <summary>
    ''' Returns the offset of the font with the largest character count, where the earliest wins a
    ''' tie. Because foundMax starts at 0, only fonts with a count above zero can be picked. It
    ''' returns -1 when no font qualifies or the font list cannot be read.
    ''' </summary>
    Public Function PDFread_GetMostUsefulFontOffset(ByVal pdfFileName As String, Optional ByVal openFileNumber As Integer = -1) As Long
        Dim fileNum As Integer
        Dim i As Integer
        Dim pdfFontInfoVals() As String
        Dim pdfFontInfoOffsets() As Long
        Dim pdfFontInfoUBound As Integer
        Dim pdfFontInfo_FirstChar As Integer
        Dim pdfFontInfo_LastChar As Integer
        Dim tempVal As Boolean
        Dim foundIdx As Integer
        Dim foundMax As Integer

        ReDim pdfFontInfoVals(0) : ReDim pdfFontInfoOffsets(0)
        foundMax = 0 : foundIdx = -1
        If openFileNumber < 1 Then
            Call FileNum_OpenBINARY_ReadOnly(pdfFileName, fileNum)
        Else
            fileNum = openFileNumber
        End If

        tempVal = PDFread_GetFileFontArray(pdfFileName, pdfFontInfoVals, pdfFontInfoOffsets, pdfFontInfoUBound, fileNum)

        If tempVal = False Then
            GoTo PDFread_GetMostUsefulFontOffsetERR
        End If
        For i = 0 To pdfFontInfoUBound - 1
            Call PDFread_GetFontInfo_StartAndEnd(pdfFileName, pdfFontInfoOffsets(i), pdfFontInfo_FirstChar, pdfFontInfo_LastChar, fileNum)
            If (pdfFontInfo_LastChar - pdfFontInfo_FirstChar + 1) > foundMax Then
                foundIdx = i
                foundMax = pdfFontInfo_LastChar - pdfFontInfo_FirstChar + 1
            End If
        Next i
        If foundIdx > -1 Then
            PDFread_GetMostUsefulFontOffset = pdfFontInfoOffsets(foundIdx)
        Else
            GoTo PDFread_GetMostUsefulFontOffsetERR
        End If
        If openFileNumber < 1 Then Call FileNum_Close(fileNum)
        Exit Function

PDFread_GetMostUsefulFontOffsetERR:
        PDFread_GetMostUsefulFontOffset = -1
        If openFileNumber < 1 Then Call FileNum_Close(fileNum)
    End Function

    ''' <summary>
    ''' Fills pdfCharWidths indexed by character code from the font's /Widths value, which is split
    ''' on spaces, with FirstChar and LastChar setting where the values go. Widths are in font units
    ''' and can be converted with PDF_ConvertFontUnitsToPoints. With FirstChar 32 and widths "250
    ''' 333", index 32 gets 250 and index 33 gets 333.
    ''' </summary>
    Public Function PDFread_GetFontInfo_TrueTypeCharWidths_FontUnits(ByVal pdfFileName As String, ByVal pdfFontOffset As Long, ByRef pdfCharWidths() As Integer, ByRef pdfCharFirst As Integer, ByRef pdfCharLast As Integer, Optional ByVal openFileNumber As Integer = -1) As Integer
        Dim i As Integer
        Dim pdfFontWidthsStr As String
        Dim pdfFontWidthsVals() As String
        Dim arrLen As Integer
        Dim widthCount As Integer

        pdfFontWidthsStr = PDFread_GetResourceItemValue(pdfFileName, pdfFontOffset, "/Widths", openFileNumber)
        pdfFontWidthsVals = Split(pdfFontWidthsStr, " ")

        Call PDFread_GetFontInfo_StartAndEnd(pdfFileName, pdfFontOffset, pdfCharFirst, pdfCharLast, openFileNumber)
        i = -1
        ' The array runs to LastChar, and widths are stored at FirstChar + widthCount, the count
        ' read so far, so empty pieces left by extra spaces move nothing. Indexes below FirstChar
        ' stay 0. The function always returns -1.
        ReDim pdfCharWidths(pdfCharLast)
        arrLen = -1
        ' If Split yields no array, arrLen stays -1 and the loop is skipped.
        On Error Resume Next
        arrLen = UBound(pdfFontWidthsVals)
        On Error GoTo 0
        For i = 0 To arrLen
            pdfFontWidthsVals(i) = Trim(pdfFontWidthsVals(i))
            If Len(pdfFontWidthsVals(i)) Then
                pdfCharWidths(widthCount + pdfCharFirst) = Val(pdfFontWidthsVals(i))
                widthCount = widthCount + 1
            End If
        Next i

        PDFread_GetFontInfo_TrueTypeCharWidths_FontUnits = -1

    End Function


End Class
