' Reads font, page and resource details out of a PDF source file, and records which resources each
' output page needs as drawing commands are written. On the read side, each helper asks
' PDFread_GetResourceItemValue for one dictionary entry at an object's byte offset. A value ending
' in "_R" is treated as an indirect reference and resolved through PDFread_FindResource before Val
' turns the text into a number. On the write side, each PDFwrite_AddPageObject method writes a
' content command with PDFwrite_WriteString. It then adds names to the page-level class fields
' through ArraySsorted_AddItem, which keeps them sorted and free of duplicates, so they build up
' across calls. The string helpers build /Resources dictionary and array text from those lists and
' parse such text back into lists.
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.IO


Partial Friend Class clsPDF

    'Support for the PDF source methods
    Private PDFread_InitComplete As Boolean
    ''' <summary>
    ''' Indexed by character code 0 to 255 and filled once by PDFread_InitConstants;
    ''' PDFread_SpaceChars below uses the same indexing.
    ''' </summary>
    Private PDFread_DelimiterChars() As Boolean 'Array of characters that constitute legal delimiters
    Private PDFread_SpaceChars() As Boolean 'Array of characters that constitute spaces
    ''' <summary>
    ''' PDFread_LoadFileResources fills this table; PDFread_GetNextResourceOffset scans it in order
    ''' and relies on it being sorted by offset.
    ''' </summary>
    Private PDFread_RES_Array() As PDFResource 'Position-ordered list of the resources in the PDF source file
    ''' <summary>
    ''' Number of valid entries in PDFread_RES_Array; the loops and copies below stop here rather
    ''' than at the array bound.
    ''' </summary>
    Private PDFread_RES_Count As Integer

    'Support for the PDF output document methods:
    Private PDFwrite_PageProcs() As String 'List of ProcSet resources required by the page content.
    ''' <summary>
    ''' Each count field holds how many leading slots of its array are in use; ArraySsorted_AddItem
    ''' updates an array and its count together, so always pass them as a pair.
    ''' </summary>
    Private PDFwrite_PageProcCount As Integer
    Private PDFwrite_PageXobjs() As String 'List of XObject resources required by the page content.
    Private PDFwrite_PageXobjCount As Integer
    Private PDFwrite_PagePatterns() As String 'List of Pattern resources required by the page content.
    Private PDFwrite_PagePatternCount As Integer
    Private PDFwrite_PageCSpaces() As String 'List of ColorSpace resources required by the page content.
    Private PDFwrite_PageCSpaceCount As Integer
    Private PDFwrite_PageGStates() As String 'List of ExtGState resources required by the page content.
    Private PDFwrite_PageGStateCount As Integer
    Private PDFwrite_PageAnnots() As String 'List of annotation objects to place on the page
    Private PDFwrite_PageAnnotCount As Integer

    ''' <summary>
    ''' Returns one width in points per character code, indexed from 0 so codes below FirstChar stay
    ''' 0, and reports how many widths the /Widths value held. Widths beyond LastChar are counted
    ''' but not stored.
    ''' </summary>
    Public Function PDFread_GetFontInfo_TrueTypeCharWidths_Points(ByVal pdfFileName As String, ByVal pdfFontOffset As Long, _
                                                                  ByVal pdfFontPointSize As Double, ByRef pdfCharWidths() As Single, _
                                                                  ByRef pdfCharFirst As Integer, ByRef pdfCharLast As Integer, _
                                                                  Optional ByVal openFileNumber As Integer = -1) As Integer

        Dim strResValue As String
        Dim strWidths() As String
        Dim ItemCount As Integer
        Dim n As Integer
        Dim i As Integer

        'Get array of all the item widths:
        strResValue = PDFread_GetResourceItemValue(pdfFileName, pdfFontOffset, "/Widths", openFileNumber)
        ' The width list is split on single spaces, so runs of spaces leave empty pieces that the
        ' loop skips.
        strWidths = Split(strResValue, " ")

        'Establish req. first/last char numbers:
        Call PDFread_GetFontInfo_StartAndEnd(pdfFileName, pdfFontOffset, pdfCharFirst, pdfCharLast, openFileNumber)

        'Fill cwidths array as best we can:
        ItemCount = 0
        ' The array reaches from code 0 to LastChar. Max with -1 makes a negative LastChar give an
        ' empty array instead of failing.
        ReDim pdfCharWidths(Math.Max(pdfCharLast, -1))
        Dim Scalr As Double
        Dim charIndex As Integer
        ' PDF glyph widths are in thousandths of text space, so a width of 500 at 12 points gives
        ' 500 * 12 * 0.001 = 6 points.
        Scalr = pdfFontPointSize * 0.001
        n = -1
        ' Guards UBound so that a missing split result leaves n at -1 and the loop does nothing.
        On Error Resume Next
        n = UBound(strWidths)
        On Error GoTo 0
        For i = 0 To n
            strWidths(i) = Trim(strWidths(i))
            If Len(strWidths(i)) Then
                ' ItemCount counts the widths read so far, so empty pieces left by extra spaces
                ' move nothing. With FirstChar 32, the first width is the space character.
                charIndex = ItemCount + pdfCharFirst
                ' Drops widths whose code falls outside 0 to LastChar, for example when /Widths
                ' holds more entries than LastChar - FirstChar + 1.
                If charIndex >= 0 And charIndex <= UBound(pdfCharWidths) Then
                    pdfCharWidths(charIndex) = Val(strWidths(i)) * Scalr
                End If
                ItemCount = ItemCount + 1
            End If
        Next

        ' The count includes widths dropped by the bounds check, so callers can compare it with
        ' LastChar - FirstChar + 1.
        PDFread_GetFontInfo_TrueTypeCharWidths_Points = ItemCount

    End Function


    ''' <summary>
    ''' Reads /FirstChar and /LastChar into the ByRef arguments; Val of a missing entry gives 0.
    ''' Returns True when LastChar was found, or when the Type1 fallback applied.
    ''' </summary>
    Public Function PDFread_GetFontInfo_StartAndEnd(ByVal pdfFileName As String, ByVal pdfFontOffset As Long, _
                            ByRef fontFirstChar As Integer, ByRef fontLastChar As Integer, _
                            Optional ByVal openFileNumber As Integer = -1) As Boolean

        Dim strSubtype As String
        Dim strFirstChar As String
        Dim strLastChar As String

        strFirstChar = PDFread_GetResourceItemValue(pdfFileName, pdfFontOffset, "/FirstChar", openFileNumber)
        fontFirstChar = Val(strFirstChar)
        strLastChar = PDFread_GetResourceItemValue(pdfFileName, pdfFontOffset, "/LastChar", openFileNumber)
        fontLastChar = Val(strLastChar)
        ' A missing /LastChar is the only case that triggers the subtype check. A missing
        ' /FirstChar alone still returns True, with FirstChar 0.
        If Len(strLastChar) = 0 Then ' this is sometimes missed
            'Might be Type 1 font (/Type1):
            strSubtype = PDFread_GetFontInfo_Subtype(pdfFileName, pdfFontOffset, openFileNumber)
            ' Text comparison makes "Type1" match in any letter case; any other subtype returns
            ' False and leaves FirstChar and LastChar at their Val results.
            If StrComp(strSubtype, "Type1", CompareMethod.Text) = 0 Then
                'Assume std. 8-bit encoding:
                fontFirstChar = 0
                fontLastChar = 255
                PDFread_GetFontInfo_StartAndEnd = True
            Else
                PDFread_GetFontInfo_StartAndEnd = False
            End If
        Else
            PDFread_GetFontInfo_StartAndEnd = True
        End If

    End Function

    ''' <summary>
    ''' Returns the raw /Subtype text of the font dictionary at pdfFontOffset, as
    ''' PDFread_GetResourceItemValue gives it.
    ''' </summary>
    Public Function PDFread_GetFontInfo_Subtype(ByVal pdfFileName As String, ByVal pdfFontOffset As Long, _
                            Optional ByVal openFileNumber As Integer = -1) As String

        PDFread_GetFontInfo_Subtype = PDFread_GetResourceItemValue(pdfFileName, pdfFontOffset, "/Subtype", openFileNumber)

    End Function

    ''' <summary>
    ''' Follows the font's /FontDescriptor reference and returns its /MissingWidth in font units,
    ''' without the point scaling used for /Widths. It gives 0 when the descriptor is not a
    ''' reference or has no such entry.
    ''' </summary>
    Public Function PDFread_GetFontInfo_MissingWidth_FontUnits(ByVal pdfFileName As String, ByVal pdfFontOffset As Long, _
                            Optional ByVal openFileNumber As Integer = -1) As Integer

        Dim strResValue As String
        Dim n As Integer
        Dim tRESobjID As Integer
        Dim tRESobjGen As Integer
        Dim tRESoffset As Long
        Dim strValue As String
        strResValue = ""
        strValue = ""

        strResValue = PDFread_GetResourceItemValue(pdfFileName, pdfFontOffset, "/FontDescriptor", openFileNumber)
        ' References come back as text ending in "_R": Val reads the object number from the front,
        ' and the generation comes from after the first underscore, so "12_0_R" gives object 12,
        ' generation 0.
        If Right(strResValue, 2) = "_R" Then
            tRESobjID = Val(strResValue)
            n = InStr(1, strResValue, "_", CompareMethod.Binary)
            tRESobjGen = Val(Mid(strResValue, n + 1))
            tRESoffset = PDFread_FindResource(pdfFileName, tRESobjID, tRESobjGen, openFileNumber).resOffset
            strValue = PDFread_GetResourceItemValue(pdfFileName, tRESoffset, "/MissingWidth", openFileNumber)
        End If
        PDFread_GetFontInfo_MissingWidth_FontUnits = Val(strValue)

    End Function

    ''' <summary>
    ''' Finds where the object after pdfResOffset begins, so a caller can bound a read. With
    ''' resources at 100, 900 and 2000 and an input of 900, the result is 2000.
    ''' </summary>
    Private Function PDFread_GetNextResourceOffset(ByVal pdfFileName As String, ByVal pdfResOffset As Integer) As Long
        Dim n As Integer
        ' Makes sure the resource table is loaded for this file before it is scanned; -1 means no
        ' already-open file number is passed.
        PDFread_LoadFileResources(pdfFileName, -1)

        For n = 0 To PDFread_RES_Count - 1
            ' Strictly greater, so passing an object's own offset returns the next object's
            ' offset, not its own.
            If PDFread_RES_Array(n).resOffset > pdfResOffset Then
                PDFread_GetNextResourceOffset = PDFread_RES_Array(n).resOffset
                Exit Function
            End If
        Next n

        ' When no later object exists, one past the end of the file stands in as the bound, so a
        ' read up to this offset covers the rest of the file.
        PDFread_GetNextResourceOffset = CInt(FileLen(pdfFileName) + 1)
    End Function

    ''' <summary>
    ''' Fills width, height and rotation for the page object at pdfPageOffset and returns True only
    ''' when a non-zero width and height were found. Missing MediaBox and Rotate entries are taken
    ''' from the nearest ancestor in the /Parent chain.
    ''' </summary>
    Public Function PDFread_GetPageInfo(ByVal pdfFileName As String, ByVal pdfPageOffset As Long, _
                            ByRef pdfPageWidth As Integer, ByRef pdfPageHeight As Integer, _
                            ByRef pdfPageRotation As Integer) As Boolean


        'Pre set all the return variables to the default
        pdfPageWidth = 0
        pdfPageHeight = 0
        pdfPageRotation = 0

        Dim tRESobjID As Integer
        Dim tRESobjGen As Integer
        Dim tRESoffset As Long
        Dim strResValue As String
        Dim n As Integer
        Dim itemIndex As Integer
        Dim pdfSaveOffset As Long
        ' The MediaBox search moves pdfPageOffset up the tree, so the original is kept to start
        ' the Rotate search from the page itself.
        pdfSaveOffset = pdfPageOffset


        'POSSIBLE PATH 1: Get the page's dimensions, using the MediaBox
        'If page's Dict does not provide a MediaBox, search the Parents for one:
        strResValue = PDFread_GetResourceItemValue(pdfFileName, pdfPageOffset, "/MediaBox", -1)
        ' Climbs one /Parent per pass until a MediaBox is found, or until /Parent is missing or is
        ' not a reference, which stops the climb at the top of the tree.
        While Len(strResValue) = 0
            strResValue = PDFread_GetResourceItemValue(pdfFileName, pdfPageOffset, "/Parent", -1)
            If Right(strResValue, 2) <> "_R" Then Exit While
            tRESobjID = Val(strResValue)
            n = InStr(1, strResValue, "_", CompareMethod.Binary)
            tRESobjGen = Val(Mid(strResValue, n + 1))
            tRESoffset = PDFread_FindResource(pdfFileName, tRESobjID, tRESobjGen, -1).resOffset
            strResValue = PDFread_GetResourceItemValue(pdfFileName, tRESoffset, "/MediaBox", -1)
            pdfPageOffset = tRESoffset
        End While

        'Decode the MediaBox array:
        If Len(strResValue) Then
            'Page should specify the page size:
            If Right(strResValue, 2) = "_R" Then
                tRESobjID = Val(strResValue)
                n = InStr(1, strResValue, "_", CompareMethod.Binary)
                tRESobjGen = Val(Mid(strResValue, n + 1))
                tRESoffset = PDFread_FindResource(pdfFileName, tRESobjID, tRESobjGen, -1).resOffset
                strResValue = PDFread_GetResourceValue(pdfFileName, tRESoffset, -1)
            End If
            ' The token loop finds each number by the space after it, so the trailing space lets
            ' the last number be read too.
            strResValue = Trim(strResValue) & " " 'Ensure a trailing space
            Dim i As Integer
            Dim j As Integer
            Dim tItem As String
            Dim lowerLeftX As Double
            Dim lowerLeftY As Double

            ' i is the position of the previous space, so each token runs from i + 1 to the next
            ' space, space included; Val ignores that space.
            i = 0
            Do
                j = InStr(i + 1, strResValue, " ")
                If j = 0 Then Exit Do

                tItem = Mid(strResValue, i + 1, j - i)
                ' Only tokens whose first character is a digit 0 to 9 are counted, so other tokens
                ' are skipped and do not move itemIndex.
                If Asc(Left(tItem, 1)) > 47 And Asc(Left(tItem, 1)) < 58 Then
                    If itemIndex = 0 Then
                        lowerLeftX = Val(tItem)
                    ElseIf itemIndex = 1 Then
                        lowerLeftY = Val(tItem)
                    ElseIf itemIndex = 2 Then
                        ' Width and height are the upper-right corner minus the lower-left corner.
                        ' For "10 20 622 812", the width is 612 and the height is 792. Storing
                        ' them in Integer rounds any fractions.
                        pdfPageWidth = Val(tItem) - lowerLeftX
                    ElseIf itemIndex = 3 Then
                        pdfPageHeight = Val(tItem) - lowerLeftY
                    End If
                    itemIndex = itemIndex + 1
                End If
                i = j
            Loop
        End If

        'Now see if page has a rotate:
        pdfPageOffset = pdfSaveOffset
        ' Same parent-chain walk as for the MediaBox, this time for /Rotate, starting again from
        ' the page.
        strResValue = PDFread_GetResourceItemValue(pdfFileName, pdfPageOffset, "/Rotate", -1)
        While Len(strResValue) = 0
            strResValue = PDFread_GetResourceItemValue(pdfFileName, pdfPageOffset, "/Parent", -1)
            If Right(strResValue, 2) <> "_R" Then Exit While
            tRESobjID = Val(strResValue)
            n = InStr(1, strResValue, "_", CompareMethod.Binary)
            tRESobjGen = Val(Mid(strResValue, n + 1))
            tRESoffset = PDFread_FindResource(pdfFileName, tRESobjID, tRESobjGen, -1).resOffset
            strResValue = PDFread_GetResourceItemValue(pdfFileName, tRESoffset, "/Rotate", -1)
            pdfPageOffset = tRESoffset
        End While
        If Len(strResValue) Then
            'Page definitely specifies a rotate:
            If Right(strResValue, 2) = "_R" Then
                tRESobjID = Val(strResValue)
                n = InStr(1, strResValue, "_", CompareMethod.Binary)
                tRESobjGen = Val(Mid(strResValue, n + 1))
                tRESoffset = PDFread_FindResource(pdfFileName, tRESobjID, tRESobjGen, -1).resOffset
                strResValue = PDFread_GetResourceValue(pdfFileName, tRESoffset, -1)
            End If
            ' Val reads the rotation as a whole number such as 90; a missing /Rotate anywhere in
            ' the chain leaves the preset 0.
            pdfPageRotation = Val(strResValue)
        End If

        'We now have page size information...report success if we found a size:
        If (pdfPageWidth = 0) Or (pdfPageHeight = 0) Then
            PDFread_GetPageInfo = False
        Else
            PDFread_GetPageInfo = True
        End If
    End Function

    ''' <summary>
    ''' Copies the loaded resource table into four parallel arrays with one slot per resource, and
    ''' returns the result of loading the table.
    ''' </summary>
    Public Function PDFread_GetResourceInfoArrays(ByVal pdfFileName As String, _
                            ByRef resIDs() As Integer, _
                            ByRef resGens() As Integer, _
                            ByRef resOffsets() As Long, _
                            ByRef resTypes() As String, _
                            ByRef resCount As Integer, _
                            Optional ByVal openPDFfileNumber As Integer = -1) As Boolean

        Dim s As Boolean
        Dim i As Integer

        s = PDFread_LoadFileResources(pdfFileName, openPDFfileNumber)

        resCount = PDFread_RES_Count
        ' With no resources, resCount is 0 and each ReDim to -1 gives an empty array rather than
        ' failing.
        ReDim resIDs(resCount - 1)
        ReDim resGens(resCount - 1)
        ReDim resOffsets(resCount - 1)
        ReDim resTypes(resCount - 1)

        For i = 0 To resCount - 1
            resIDs(i) = PDFread_RES_Array(i).resObjID
            resGens(i) = PDFread_RES_Array(i).resObjGen
            resOffsets(i) = PDFread_RES_Array(i).resOffset
            resTypes(i) = PDFread_RES_Array(i).resType
        Next i

        PDFread_GetResourceInfoArrays = s
    End Function

    ''' <summary>
    ''' Offset of object objID, generation objGen in the source file, or -1 when the lookup returns
    ''' a record with no file name.
    ''' </summary>
    Public Function PDFread_GetResourceOffset(ByVal pdfFileName As String, ByVal objID As Integer, ByVal objGen As Integer) As Long
        Dim r As PDFResource
        r = PDFread_FindResource(pdfFileName, objID, objGen, -1)
        If Len(r.resFileName) = 0 Then
            PDFread_GetResourceOffset = -1
        Else
            PDFread_GetResourceOffset = r.resOffset
        End If
    End Function

    ''' <summary>
    ''' Same as the read-side lookup, but against the write-side table through
    ''' PDFwrite_FindResource, with -1 meaning not found.
    ''' </summary>
    Public Function PDFwrite_GetResourceOffset(ByVal pdfFileName As String, ByVal objID As Integer, ByVal objGen As Integer) As Long
        Dim r As PDFResource
        r = PDFwrite_FindResource(pdfFileName, objID, objGen, -1)
        If Len(r.resFileName) = 0 Then
            PDFwrite_GetResourceOffset = -1
        Else
            PDFwrite_GetResourceOffset = r.resOffset
        End If

    End Function

    ''' <summary>
    ''' Returns a stream's /Length. The value can be written directly or as an indirect object,
    ''' which is then read whole and converted with Val; a missing entry gives 0.
    ''' </summary>
    Private Function PDFread_GetResourceStreamLength(ByVal pdfFileName As String, ByVal pdfResourceOffset As Long, _
                            Optional ByVal openFileNumber As Integer = -1) As Long

        Dim tRESobjID As Integer
        Dim tRESobjGen As Integer
        Dim tRESoffset As Long

        Dim strResValue As String
        Dim n As Integer

        strResValue = PDFread_GetResourceItemValue(pdfFileName, pdfResourceOffset, "/Length", openFileNumber)
        If Right(strResValue, 2) = "_R" Then
            tRESobjID = Val(strResValue)
            n = InStr(1, strResValue, "_", CompareMethod.Binary)
            tRESobjGen = Val(Mid(strResValue, n + 1))
            tRESoffset = PDFread_FindResource(pdfFileName, tRESobjID, tRESobjGen, openFileNumber).resOffset
            strResValue = PDFread_GetResourceValue(pdfFileName, tRESoffset, openFileNumber)
        End If
        PDFread_GetResourceStreamLength = Val(strResValue)

    End Function

    ''' <summary>
    ''' Builds the two 256-entry lookup tables once per instance; the flag makes later calls return
    ''' at once.
    ''' </summary>
    Private Sub PDFread_InitConstants()

        If PDFread_InitComplete Then Exit Sub

        ReDim PDFread_DelimiterChars(255)
        ReDim PDFread_SpaceChars(255)
        Dim cTmp As Integer

        For cTmp = 0 To 255
            PDFread_DelimiterChars(cTmp) = False
            PDFread_SpaceChars(cTmp) = False
        Next

        ' The PDF delimiter characters; every other code stays False.
        PDFread_DelimiterChars(Asc("%")) = True
        PDFread_DelimiterChars(Asc("(")) = True
        PDFread_DelimiterChars(Asc(")")) = True
        PDFread_DelimiterChars(Asc("/")) = True
        PDFread_DelimiterChars(Asc("<")) = True
        PDFread_DelimiterChars(Asc(">")) = True
        PDFread_DelimiterChars(Asc("[")) = True
        PDFread_DelimiterChars(Asc("]")) = True
        PDFread_DelimiterChars(Asc("{")) = True
        PDFread_DelimiterChars(Asc("}")) = True

        ' The six PDF whitespace codes: NUL, tab, form feed, space, LF and CR.
        ' PDFstring_CleanUpWhiteSpace treats the same set as spaces.
        PDFread_SpaceChars(Asc(vbNullChar)) = True
        PDFread_SpaceChars(Asc(vbTab)) = True
        PDFread_SpaceChars(Asc(vbFormFeed)) = True
        PDFread_SpaceChars(Asc(Chr(32))) = True
        PDFread_SpaceChars(Asc(vbLf)) = True
        PDFread_SpaceChars(Asc(vbCr)) = True

        PDFread_InitComplete = True

    End Sub

    ''' <summary>
    ''' Builds one /Resources entry that maps names to indirect objects. For names "/F1" and "/F2",
    ''' IDs 5 and 6, generations 0 and "Font", the result is "/Font &lt;&lt;/F1 5 0 R" LF "/F2 6 0
    ''' R" LF "&gt;&gt;" LF. A count of 0 gives "".
    ''' </summary>
    Public Function PDFstring_BuildDictionaryString( _
                                ByRef objNames() As String, _
                                ByRef objIDs() As Integer, _
                                ByRef objGens() As Integer, _
                                ByVal objCount As Integer, _
                                ByVal dictionaryName As String) As String


        Dim bufOut As String
        Dim n As Integer

        If objCount = 0 Then
            PDFstring_BuildDictionaryString = ""
            Exit Function
        End If

        'Ensure dictionaryName starts with a slash (if required)
        If Left(dictionaryName, 1) <> "/" Then dictionaryName = "/" & dictionaryName

        bufOut = ""

        ' A single unnamed object gives the direct form: "/Font 5 0 R" followed by LF.
        If (objCount = 1) And (objNames(0) = "") Then
            'Construct a simple one-item resource reference.
            bufOut = dictionaryName & " " & objIDs(0) & " " & objGens(0) & " R" & vbLf

        Else
            'Construct a full dictionary reference:
            bufOut = dictionaryName & " <<"
            For n = 0 To objCount - 1
                ' Names go in as given, so callers must include their leading slash; each
                ' reference ends with LF.
                bufOut = bufOut & objNames(n) & " " & objIDs(n) & " " & objGens(n) & " R" & vbLf
            Next n
            bufOut = bufOut & ">>" & vbLf
        End If

        PDFstring_BuildDictionaryString = bufOut

    End Function

    ''' <summary>
    ''' Builds one named array entry. Items "/PDF" and "/Text" under "ProcSet" give "/ProcSet [/PDF
    ''' /Text ]" followed by LF; a count of 0 gives "".
    ''' </summary>
    Public Function PDFstring_BuildArrayString( _
                                ByRef objNames() As String, _
                                ByRef arrayItems() As String, _
                                ByVal arrayItemCount As Integer, _
                                ByVal arrayName As String) As String


        Dim bufOut As String
        Dim n As Integer

        If arrayItemCount = 0 Then
            PDFstring_BuildArrayString = ""
            Exit Function
        End If

        'Ensure arrayName starts with a slash (if required)
        If Left(arrayName, 1) <> "/" Then arrayName = "/" & arrayName

        'Construct the array:
        bufOut = arrayName & " ["
        For n = 0 To arrayItemCount - 1
            bufOut = bufOut & arrayItems(n) & " "
        Next n
        bufOut = bufOut & "]" & vbLf

        PDFstring_BuildArrayString = bufOut

    End Function

    ' Returns the text that follows entryName in a /Resources string, from its first non-space
    ' character on, or "" when the entry is missing.
    Private Function PDF_GetEntryValueFromResourcesString(ByVal resourcesString As String, ByVal entryName As String) As String
        Dim p As Integer

        If Left(entryName, 1) <> "/" Then entryName = "/" & entryName
        ' A binary, case-sensitive search that takes the first match anywhere in the string.
        p = InStr(1, resourcesString, entryName, CompareMethod.Binary)
        If p = 0 Then Return ""
        ' Everything after the name, with whitespace runs collapsed, so a value such as "
        ' <<...>>" comes back starting with "<<".
        Return PDFstring_CleanUpWhiteSpace(Mid(resourcesString, p + Len(entryName)))
    End Function

    ' The reverse of PDFstring_BuildDictionaryString: reads "/Font <</F1 5 0 R /F2 6 0 R>>" into
    ' names ("/F1", "/F2"), IDs and generations, or "/Font 5 0 R" into one unnamed entry.
    Private Sub PDF_GetEntryFromResourcesString_Dictionary(ByVal resourcesString As String, ByVal entryName As String, ByRef objNames() As String, ByRef objIDs() As Integer, ByRef objGens() As Integer, ByRef objCount As Integer)
        Dim entryValue As String
        Dim items() As String
        Dim n As Integer
        Dim curName As String

        objCount = 0
        entryValue = PDF_GetEntryValueFromResourcesString(resourcesString, entryName)
        ' The "<<" branch keeps only the text up to the first ">>". For "<</F1 5 0 R /F2 6 0 R>>",
        ' Mid from position 3 for InStr - 3 characters gives "/F1 5 0 R /F2 6 0 R".
        If Left(entryValue, 2) = "<<" Then
            entryValue = Mid(entryValue, 3, InStr(entryValue, ">>") - 3)
            ' "?" means no name is waiting, so numbers are ignored until a name is read; "" marks
            ' the single unnamed direct reference.
            curName = "?"
        ElseIf Val(entryValue) > 0 Then
            curName = ""
        Else
            Exit Sub
        End If

        ' A space goes before every slash so that names written together, such as "/F1/F2", split
        ' into separate items.
        items = Split(PDFstring_CleanUpWhiteSpace(Replace(entryValue, "/", " /")), " ")
        For n = 0 To UBound(items)
            If Left(items(n), 1) = "/" Then
                curName = items(n)
            ElseIf curName <> "?" And n + 2 <= UBound(items) And Val(items(n)) > 0 Then
                If items(n + 2) = "R" Then
                    ReDim Preserve objNames(objCount)
                    ReDim Preserve objIDs(objCount)
                    ReDim Preserve objGens(objCount)
                    objNames(objCount) = curName
                    ' In the dictionary example, items "/F1", "5", "0", "R" store /F1 with object
                    ' 5 and generation 0. The arrays grow by one slot per reference, so only the
                    ' first objCount slots are meaningful.
                    objIDs(objCount) = Val(items(n))
                    objGens(objCount) = Val(items(n + 1))
                    objCount = objCount + 1
                    ' A direct reference is the entry's only value
                    If curName = "" Then Exit Sub
                    curName = "?"
                    ' Moves past the generation and the "R"; the For's own step then lands on the
                    ' next name.
                    n = n + 2
                End If
            End If
        Next n
    End Sub

    ' The reverse of PDFstring_BuildArrayString: reads "/ProcSet [/PDF /Text]" into its items.
    Private Sub PDF_GetEntryFromResourcesString_Array(ByVal resourcesString As String, ByVal entryName As String, ByRef arrayItems() As String, ByRef arrayItemCount As Integer)
        Dim entryValue As String

        arrayItemCount = 0
        entryValue = PDF_GetEntryValueFromResourcesString(resourcesString, entryName)
        ' Only a value that starts with "[" is read; any other value leaves arrayItemCount at 0
        ' and arrayItems untouched.
        If Left(entryValue, 1) <> "[" Then Exit Sub
        ' For "[/PDF /Text]", the text between the brackets gets a space before each slash and is
        ' collapsed to "/PDF /Text", so Split gives exactly two items.
        entryValue = Trim(PDFstring_CleanUpWhiteSpace(Replace(Mid(entryValue, 2, InStr(entryValue, "]") - 2), "/", " /")))
        If entryValue = "" Then Exit Sub
        arrayItems = Split(entryValue, " ")
        arrayItemCount = UBound(arrayItems) + 1
    End Sub

    ''' <summary>
    ''' Works in place in a buffer of the input's length, with p as the next write position, because
    ''' the output is never longer than the input. For example, "  a" CR LF " b " becomes "a b".
    ''' </summary>
    Private Function PDFstring_CleanUpWhiteSpace(ByVal inpString As String) As String

        'Remove white space characters from the string, and substitute
        'with normal space characters. Avoids successive spaces in the
        'output string. Caters for leading and trailing white space.

        Dim pdfChar As String
        Dim pdfCharCode As Integer
        Dim newChar As String
        Dim n As Integer
        Dim inpLen As Integer
        Dim p As Integer
        Dim bufOut As String

        inpLen = Len(inpString)
        bufOut = Space(inpLen)
        p = 1

        For n = 1 To inpLen
            pdfChar = Mid(inpString, n, 1)
            pdfCharCode = Asc(pdfChar)

            newChar = pdfChar
            ' These are the same six whitespace codes as in PDFread_SpaceChars.
            Select Case pdfCharCode
                Case 0 : newChar = " "
                Case 9 : newChar = " "
                Case 12 : newChar = " "
                Case 32 : newChar = " "
                Case 10 : newChar = " "
                Case 13 : newChar = " "
            End Select

            If newChar = " " Then
                'Not transferring leading spaces, or successive spaces:
                If p = 1 Then
                    newChar = ""
                ElseIf Mid(bufOut, p - 1, 1) = " " Then
                    newChar = ""
                End If
                'If this is a space, add to output buffer:
                If newChar <> "" Then
                    Mid(bufOut, p, 1) = newChar
                    p = p + 1
                End If
            Else
                'Transfer non-space items in all cases:
                Mid(bufOut, p, 1) = pdfChar
                p = p + 1
            End If
        Next

        'Careful that we're not leaving trailing spaces:
        If p > 1 AndAlso Mid(bufOut, p - 1, 1) = " " Then p = p - 1
        bufOut = Left(bufOut, p - 1)

        PDFstring_CleanUpWhiteSpace = bufOut
    End Function

    ''' <summary>
    ''' Writes the command that places an image XObject, then records in the page lists what the
    ''' page needs to render it. An empty image ID does nothing and returns True. The result is that
    ''' of the write; the list updates after it do not change it.
    ''' </summary>
    Public Function PDFwrite_AddPageObject_ImageRef(ByVal pdfFileName As String, _
                            ByVal imgPosX As Double, ByVal imgPosY As Double, _
                            ByVal imgDrawWidth As Double, ByVal imgDrawHeight As Double, _
                            ByVal imgRotation As Integer, ByVal pdfImageID As String, _
                            Optional ByVal imgBitsPerPixel As Integer = 0, Optional ByVal openFileNumber As Integer = -1) As Boolean


        Dim tResMap As pdfResourceIDMap
        Dim n As Integer
        Dim imageOut As String
        Dim imgIsInline As Boolean

        If Len(pdfImageID) = 0 Then
            PDFwrite_AddPageObject_ImageRef = True
            Exit Function
        End If

        ' write image place command.
        imgIsInline = False
        imageOut = PDF_BuildStreamEntry_XObject(pdfImageID, imgPosX, imgPosY, imgDrawWidth, imgDrawHeight, imgRotation, imgIsInline)
        PDFwrite_AddPageObject_ImageRef = PDFwrite_WriteString(pdfFileName, imageOut, openFileNumber)

        'assume image sampling requires a rendering action:
        'add for both color JPEG and all PNG types (even 1 bit ones)
        If imgBitsPerPixel >= 24 Then
            ArraySsorted_AddItem(PDFwrite_PageProcs, PDFwrite_PageProcCount, "ImageC")
        Else
            If imgBitsPerPixel = 1 Then
                ArraySsorted_AddItem(PDFwrite_PageProcs, PDFwrite_PageProcCount, "ImageB")
            Else
                ArraySsorted_AddItem(PDFwrite_PageProcs, PDFwrite_PageProcCount, "ImageC")
                ArraySsorted_AddItem(PDFwrite_PageProcs, PDFwrite_PageProcCount, "ImageB")
                ArraySsorted_AddItem(PDFwrite_PageProcs, PDFwrite_PageProcCount, "ImageI")
            End If
        End If
        ArraySsorted_AddItem(PDFwrite_PageXobjs, PDFwrite_PageXobjCount, pdfImageID)

        ' The image's stored resource map lists what it depends on. ColorSpace, ExtGState and
        ' XObject entries are copied into the matching page lists, and all other types are
        ' ignored.
        tResMap = PDFwrite_GetResourceIDMapFromID(pdfImageID, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
        For n = 0 To tResMap.resRequirementCount - 1
            Dim resourceType As String
            resourceType = tResMap.resRequirements(n).resType
            If resourceType = "/ColorSpace" Then
                ArraySsorted_AddItem(PDFwrite_PageCSpaces, PDFwrite_PageCSpaceCount, tResMap.resRequirements(n).resIdentifier)
            ElseIf resourceType = "/ExtGState" Then
                ArraySsorted_AddItem(PDFwrite_PageGStates, PDFwrite_PageGStateCount, tResMap.resRequirements(n).resIdentifier)
            ElseIf resourceType = "/XObject" Then
                ArraySsorted_AddItem(PDFwrite_PageXobjs, PDFwrite_PageXobjCount, tResMap.resRequirements(n).resIdentifier)
            End If
        Next n

    End Function

    ''' <summary>
    ''' Same as the image placement above, but builds a form XObject command and adds no ProcSet
    ''' entries. Its requirements are still looked up in the image resource table.
    ''' </summary>
    Public Function PDFwrite_AddPageObject_FormXObject(ByVal pdfFileName As String, _
                            ByVal formPosX As Double, ByVal formPosY As Double, _
                            ByVal formDrawWidth As Double, ByVal formDrawHeight As Double, _
                            ByVal formRotation As Integer, ByVal pdfFormID As String, _
                            Optional ByVal openFileNumber As Integer = -1) As Boolean


        Dim tResMap As pdfResourceIDMap
        Dim n As Integer
        Dim formOut As String
        Dim formIsInline As Boolean

        If Len(pdfFormID) = 0 Then
            PDFwrite_AddPageObject_FormXObject = True
            Exit Function
        End If

        ' write form XObject place command.
        formIsInline = False
        formOut = PDF_BuildStreamEntry_FormXObject(pdfFormID, formPosX, formPosY, formDrawWidth, formDrawHeight, formRotation, formIsInline)
        PDFwrite_AddPageObject_FormXObject = PDFwrite_WriteString(pdfFileName, formOut, openFileNumber)

        ArraySsorted_AddItem(PDFwrite_PageXobjs, PDFwrite_PageXobjCount, pdfFormID)

        tResMap = PDFwrite_GetResourceIDMapFromID(pdfFormID, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
        For n = 0 To tResMap.resRequirementCount - 1
            Dim resourceType As String
            resourceType = tResMap.resRequirements(n).resType
            If resourceType = "/ColorSpace" Then
                ArraySsorted_AddItem(PDFwrite_PageCSpaces, PDFwrite_PageCSpaceCount, tResMap.resRequirements(n).resIdentifier)
            ElseIf resourceType = "/ExtGState" Then
                ArraySsorted_AddItem(PDFwrite_PageGStates, PDFwrite_PageGStateCount, tResMap.resRequirements(n).resIdentifier)
            ElseIf resourceType = "/XObject" Then
                ArraySsorted_AddItem(PDFwrite_PageXobjs, PDFwrite_PageXobjCount, tResMap.resRequirements(n).resIdentifier)
            End If
        Next n

    End Function


    ''' <summary>
    ''' Nothing is written to the content stream: the ID is only added to the page's annotation
    ''' list, and the result is True either way.
    ''' </summary>
    Public Function PDFwrite_AddPageObject_Annotation(ByVal pdfFileName As String, ByVal pdfAnnotID As String, _
                            Optional ByVal openFileNumber As Integer = -1) As Boolean

        If Len(pdfAnnotID) = 0 Then
            PDFwrite_AddPageObject_Annotation = True
        Else
            Call ArraySsorted_AddItem(PDFwrite_PageAnnots, PDFwrite_PageAnnotCount, pdfAnnotID)
            PDFwrite_AddPageObject_Annotation = True
        End If

    End Function


    ''' <summary>
    ''' Places a one-bit image as a stencil in a given fill colour, and records ImageB, the image
    ''' name and the image's mapped requirements for the page. An empty image ID does nothing and
    ''' returns True.
    ''' </summary>
    Public Function PDFwrite_AddPageObject_ImageRef_1bit(ByVal pdfFileName As String, _
                            ByVal imgPosX As Double, ByVal imgPosY As Double, _
                            ByVal imgDrawWidth As Double, ByVal imgDrawHeight As Double, _
                            ByVal imgRotation As Integer, ByVal pdfImageID As String, _
                            ByVal imgRed As Integer, ByVal imgGreen As Integer, ByVal imgBlue As Integer, _
                            Optional ByVal openFileNumber As Integer = -1) As Boolean


        Dim tResMap As pdfResourceIDMap
        Dim n As Integer
        Dim imageOut As String
        Dim imgIsInline As Boolean

        If Len(pdfImageID) = 0 Then
            PDFwrite_AddPageObject_ImageRef_1bit = True
            Exit Function
        End If

        ' write image place command.
        imgIsInline = False
        imageOut = ""

        ' A bitwise Or that is non-zero when any component is set. With 255, 0, 0, the output sets
        ' a red fill, draws the image, then sets the fill back to black.
        If (imgRed Or imgGreen Or imgBlue) Then
            'Set non-stroking color:
            imageOut = PDF_BuildStreamEntryEx_SetNonStrokingColor(imgRed, imgGreen, imgBlue)
            'Write image mask command:
            imageOut = imageOut & PDF_BuildStreamEntry_XObject(pdfImageID, _
                            imgPosX, imgPosY, imgDrawWidth, imgDrawHeight, imgRotation, imgIsInline)
            'Set non-stroking color to black:
            imageOut = imageOut & PDF_BuildStreamEntryEx_SetNonStrokingColor(0, 0, 0)
        Else
            imageOut = imageOut & PDF_BuildStreamEntry_XObject(pdfImageID, _
                            imgPosX, imgPosY, imgDrawWidth, imgDrawHeight, imgRotation, imgIsInline)
        End If


        PDFwrite_AddPageObject_ImageRef_1bit = PDFwrite_WriteString(pdfFileName, imageOut, openFileNumber)

        'add requirements to page record:
        ArraySsorted_AddItem(PDFwrite_PageProcs, PDFwrite_PageProcCount, "ImageB")
        ArraySsorted_AddItem(PDFwrite_PageXobjs, PDFwrite_PageXobjCount, pdfImageID)

        tResMap = PDFwrite_GetResourceIDMapFromID(pdfImageID, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
        For n = 0 To tResMap.resRequirementCount - 1
            Dim resourceType As String
            resourceType = tResMap.resRequirements(n).resType
            If resourceType = "/ColorSpace" Then
                ArraySsorted_AddItem(PDFwrite_PageCSpaces, PDFwrite_PageCSpaceCount, tResMap.resRequirements(n).resIdentifier)
            ElseIf resourceType = "/ExtGState" Then
                ArraySsorted_AddItem(PDFwrite_PageGStates, PDFwrite_PageGStateCount, tResMap.resRequirements(n).resIdentifier)
            ElseIf resourceType = "/XObject" Then
                ArraySsorted_AddItem(PDFwrite_PageXobjs, PDFwrite_PageXobjCount, tResMap.resRequirements(n).resIdentifier)
            End If
        Next n

    End Function


    ''' <summary>
    ''' Opens an empty slot at firstItemToShift by moving the items from there to the end of the
    ''' used count one place right. For example, {"A","C"} with count 2 and position 1 grows to
    ''' three slots and becomes {"A","","C"}.
    ''' </summary>
    Private Sub ArrayS_ShiftItemsRight(ByRef strArray() As String, _
                            ByVal strArrayItemCount As Integer, ByVal firstItemToShift As Integer)

        Dim n As Integer
        Dim ubArr As Integer
        n = 0
        ubArr = -1
        On Error Resume Next
        ubArr = UBound(strArray)
        On Error GoTo 0

        ' An array with no slots gets one slot and nothing to shift, as its only item will go at
        ' index 0.
        If ubArr = -1 Then
            ReDim strArray(0)
            Exit Sub
        End If

        ' The array grows by exactly one slot, and only when the used count already fills it, so
        ' its length tracks the count.
        If strArrayItemCount - 1 >= ubArr Then
            ReDim Preserve strArray(ubArr + 1)
        End If

        ' Walking from the right end down keeps each item from being overwritten before it has
        ' been moved.
        For n = strArrayItemCount - 1 To firstItemToShift Step -1
            strArray(n + 1) = strArray(n)
        Next

        strArray(firstItemToShift) = ""
    End Sub

    ''' <summary>
    ''' Inserts strItemToAdd in binary sort order unless it is empty or already present. For
    ''' example, adding "ImageI" to {"ImageB","ImageC"} inserts it at position 2 and raises the
    ''' count to 3.
    ''' </summary>
    Private Sub ArraySsorted_AddItem(ByRef dstArray() As String, _
                            ByRef dstItemCount As Integer, _
                            ByVal strItemToAdd As String)

        Dim comparePos As Integer
        Dim ubArr As Integer

        If Len(strItemToAdd) = 0 Then Exit Sub

        ubArr = -1
        On Error Resume Next
        ubArr = UBound(dstArray)
        On Error GoTo 0

        ' A missing or empty array is started with the new item; the existing count is replaced,
        ' not added to.
        If ubArr = -1 Then
            ReDim dstArray(0)
            dstArray(0) = strItemToAdd
            dstItemCount = 1
            Exit Sub
        End If

        comparePos = ArraySsorted_FindItemPos(dstArray, dstItemCount, strItemToAdd)
        ' comparePos can equal the count when the item sorts after everything, so it is
        ' bounds-checked before the duplicate test reads that slot.
        If (comparePos <= ubArr) And (comparePos >= 0) Then
            If StrComp(dstArray(comparePos), strItemToAdd, CompareMethod.Binary) = 0 Then
                'String already present...just exit
                Exit Sub
            End If
        End If

        'Shift items from 'comparePos' to the right, then copy the new item into the array:
        ArrayS_ShiftItemsRight(dstArray, dstItemCount, comparePos)

        dstArray(comparePos) = strItemToAdd
        dstItemCount = dstItemCount + 1
    End Sub


    ''' <summary>
    ''' Binary search over the first strArrayItemCount items. It returns the index of a match, or
    ''' the index where the item would be inserted to keep the order, and 0 for an empty array.
    ''' </summary>
    Private Function ArraySsorted_FindItemPos(ByRef strArray() As String, _
                            ByVal strArrayItemCount As Integer, ByVal strToFindPos As String) As Integer

        Dim lowerBound As Integer
        Dim upperBound As Integer
        Dim m As Integer

        lowerBound = 0
        upperBound = -1
        On Error Resume Next
        lowerBound = LBound(strArray)
        upperBound = UBound(strArray)
        On Error GoTo 0

        If upperBound < lowerBound Then
            ArraySsorted_FindItemPos = 0
            Exit Function
        End If

        If strArrayItemCount < 1 Then
            ArraySsorted_FindItemPos = 0
            Exit Function
        End If

        upperBound = strArrayItemCount - 1 + lowerBound
        Do
            ' Fix truncates toward zero, which for these non-negative bounds rounds the midpoint
            ' down.
            m = Fix((upperBound + lowerBound) / 2)
            Select Case StrComp(strToFindPos, strArray(m), CompareMethod.Binary)
                ' The item sorts after strArray(m), so the search moves right. If the range is
                ' then empty, lowerBound is the insertion point: searching {"B","D"} for "E" ends
                ' at 2.
                Case 1
                    lowerBound = m + 1
                    If lowerBound > upperBound Then
                        'Item does not appear in array between lowerBound and upperBound...
                        m = lowerBound
                        Exit Do
                    End If
                Case -1
                    ' upperBound moves to m, not m - 1, because m stays a candidate insertion point while
                    ' the item sorts before strArray(m). Since m < upperBound whenever lowerBound < upperBound, the range
                    ' always shrinks and the loop ends.
                    upperBound = m
                    If upperBound = lowerBound Then
                        'Item does not appear in array between lowerBound and upperBound...
                        Exit Do
                    End If
                Case 0
                    'Item found
                    Exit Do
            End Select
        Loop

        ' Searching {"B","D"} for "A" takes m = 0, compares as less, sets upperBound to 0, equal
        ' to lowerBound, and returns 0 as the insertion point.
        ArraySsorted_FindItemPos = m
    End Function


    ''' <summary>
    ''' Writes a rectangle command filled with the named pattern and records that pattern for the
    ''' page's resources. The result is that of the write.
    ''' </summary>
    Public Function PDFwrite_AddPageObject_ColoredPatternRect(ByVal pdfFileName As String, _
                            ByVal rectX1 As Double, ByVal rectY1 As Double, _
                            ByVal rectWidth As Double, ByVal rectHeight As Double, _
                            ByVal rectPatterID As String, _
                            Optional ByVal openFileNumber As Integer = -1) As Boolean


        Dim tmpOut As String

        'Create a colored pattern and add the color information to the end:

        tmpOut = PDF_BuildStreamEntry_ColoredPatternRect(rectPatterID, rectX1, rectY1, rectWidth, rectHeight)
        PDFwrite_AddPageObject_ColoredPatternRect = PDFwrite_WriteString(pdfFileName, tmpOut, openFileNumber)
        ArraySsorted_AddItem(PDFwrite_PagePatterns, PDFwrite_PagePatternCount, rectPatterID)

    End Function


End Class
