' Appends new objects to the end of a PDF file and reads page information from it. The overlay
' routine first closes any open page or form stream and reads the target page's dictionary
' entries. It then writes a new content stream that draws a form XObject, followed by a
' replacement Page object whose Contents array places that stream before or after the existing
' content, and points the page's slot in PDFwrite_PageResArray at the new object. The write
' helpers share one pattern: a file number of 1 or more is used as given and left open, otherwise
' the file is opened and closed inside the call, and data is written at the file size plus one, so
' it is appended. PDFwrite_WriteResFromPDFfile copies one object from another PDF token by token,
' renumbering listed indirect references and block-copying stream data through
' PDFwrite_WriteBytesFromFile. The remaining functions collect page offsets from the page tree and
' format a file's date, time and attribute flags.
Partial Friend Class clsPDF


	''' <summary>
	''' Object id and generation of the Pages node. The overlay routine writes these as the new
	''' page's /Parent reference in place of the value read from the original page.
	''' </summary>
	Private PDFwrite_PagesID As Integer
	Private PDFwrite_PagesGen As Integer
	''' <summary>
	''' Set to True once the overlay routine has written a replacement page; nothing in these
	''' routines clears it.
	''' </summary>
	Private PDFwrite_PagesModified As Boolean


	''' <summary>
	''' Replaces page pgToModify with a copy whose content also draws form XObject pdfFormID at the
	''' given position, size and rotation. The form is drawn under the old content when underLay is
	''' True and over it otherwise. Returns the result of the last write, or False if the file
	''' cannot be opened.
	''' </summary>
	Public Function PDFwrite_OverlayPageWithXObject(ByVal pdfFileName As String, ByVal pgToModify As Integer, ByVal pdfFormID As String, ByVal formPosX As Double, ByVal formPosY As Double, ByVal formDrawWidth As Double, ByVal formDrawHeight As Double, ByVal formRotation As Double, ByVal underLay As Boolean, Optional ByVal openFileNumber As Integer = -1) As Boolean

		Dim readFN As Integer
		Dim pgOffset As Long
		Dim isOK As Boolean

		Dim FORMcontentStr As String
		Dim FORMdictStr As String
		Dim FORMentryStr As String
		Dim FORMentryLen As Integer

		Dim FORMobj As Integer
		Dim FORMgen As Integer
		Dim FORMoffset As Long

		Dim newFormObj As Integer
		Dim newFormGen As Integer

		Dim contentsRefID As Integer
		Dim contentsRefGen As Integer
		Dim contentsRefOffset As Long
		Dim contentsRefValue As String

		Dim pgParentStr As String

		' A file number below 1 means the caller has no open handle, so the file is opened here
		' and closed before each exit; otherwise the caller's handle is used and left open.
		If openFileNumber < 1 Then
			On Error GoTo ErrorHandler
			FileNum_OpenBINARY(pdfFileName, readFN)
			On Error GoTo 0
		Else
			readFN = openFileNumber
		End If

		' Finishes any page or form stream left open by earlier calls before new objects are
		' appended to the file.
		If (PDFwrite_PageStreamStartOffset > 0) Then
			PDFwrite_EndPage(pdfFileName, readFN)
		End If
		If (PDFwrite_FormStreamStartOffset > 0) Then
			PDFwrite_AddRes_EndFormXObject(pdfFileName, readFN)
		End If


		Dim objNum As Integer
		' pgOffset receives the page object's file offset, and objNum receives the index used at
		' the end to point PDFwrite_PageResArray at the replacement page.
		isOK = PDFwrite_GetPageInfo(pdfFileName, pgToModify, pgOffset, 0, 0, objNum)

		'get the Parent string
		pgParentStr = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/Parent", readFN, False, False)
		' The value just read is discarded in favour of the stored Pages node reference; for
		' example, id 3 and generation 0 give "3 0 R".
		pgParentStr = CStr(PDFwrite_PagesID) & " " & CStr(PDFwrite_PagesGen) & " R"

		'*** copy all the 'official' page attributes from the original page ***
		Dim pgLastModified As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/LastModified", readFN, False, False)
		' Each entry read here is copied verbatim into the new page object below, but only when it
		' is non-empty.
		Dim pgMediaBox As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/MediaBox", readFN, True, False)
		Dim pgCropBox As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/CropBox", readFN, False, False)
		Dim pgBleedBox As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/BleedBox", readFN, False, False)
		Dim pgTrimBox As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/TrimBox", readFN, False, False)
		Dim pgArtBox As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/ArtBox", readFN, False, False)
		Dim pgBoxColorInfo As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/BoxColorInfo", readFN, False, False)
		Dim pgRotate As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/Rotate", readFN, False, False)
		Dim pgGroup As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/Group", readFN, False, False)
		Dim pgThumb As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/Thumb", readFN, False, False)
		Dim pgB As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/B", readFN, False, False)
		Dim pgDur As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/Dur", readFN, False, False)
		Dim pgTrans As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/Trans", readFN, False, False)
		Dim pgAnnots As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/Annots", readFN, False, False)
		Dim pgAA As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/AA", readFN, False, False)
		Dim pgMetadata As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/Metadata", readFN, False, False)
		Dim pgPieceInfo As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/PieceInfo", readFN, False, False)
		Dim pgStructParents As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/StructParents", readFN, False, False)
		Dim pgID As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/ID", readFN, False, False)
		Dim pgPZ As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/PZ", readFN, False, False)
		Dim pgSeparationInfo As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/SeparationInfo", readFN, False, False)
		Dim pgTabs As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/Tabs", readFN, False, False)
		Dim pgTemplateInstantiated As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/TemplateInstantiated", readFN, False, False)
		Dim pgPresSteps As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/PresSteps", readFN, False, False)
		Dim pgUserUnit As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/UserUnit", readFN, False, False)
		Dim pgVP As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/VP", readFN, False, False)

		' Resources and Contents are not copied verbatim; both are rebuilt below.
		Dim pgResources As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/Resources", readFN, True, False)
		Dim pgContents As String = PDFwrite_GetResourceItemValue(pdfFileName, pgOffset, "/Contents", readFN, False, False)

		Dim pgNewContents As String = ""

		'a single contents reference is replaced by the referenced value (unless it is a dictionary)
		If InStr(1, pgContents, "[") = 0 Then
			isOK = PDF_GetObjectInfoFromObjRefString(pgContents, contentsRefID, contentsRefGen)
			If isOK Then
				contentsRefOffset = PDFwrite_GetResourceOffset(pdfFileName, contentsRefID, contentsRefGen)
				contentsRefValue = PDFwrite_GetResourceItemValue(pdfFileName, contentsRefOffset, "", readFN, False, False)
				If InStr(contentsRefValue, "<<") = 0 Then
					If contentsRefValue <> "" Then
						pgContents = contentsRefValue
					End If
				End If
			End If
		End If

		' The form stream takes the next free object id. The page object takes the id after it,
		' once PDFwrite_NextID has been incremented.
		newFormObj = PDFwrite_NextID
		newFormGen = 0

		'ADD Form
		If (pdfFormID <> "") Then

			' Builds the drawing operators for the form; their length becomes the stream header's
			' length value. Rotation is rounded to a whole number by CInt.
			FORMentryStr = PDF_BuildStreamEntry_FormXObject(pdfFormID, formPosX, formPosY, formDrawWidth, formDrawHeight, CInt(formRotation), False)
			FORMentryLen = Len(FORMentryStr)

			FORMcontentStr = PDF_BuildStreamHeaderString(newFormObj, newFormGen, CStr(FORMentryLen))
			FORMcontentStr = FORMcontentStr & FORMentryStr
			FORMcontentStr = FORMcontentStr & PDF_BuildStreamTrailerString()

			' The offset is recorded before the write, as file length plus one, which matches the
			' size-plus-one position where the write helpers append.
			FORMoffset = PDF_FileLen(pdfFileName, readFN) + 1
			isOK = PDFwrite_AddResToArray(pdfFileName, newFormObj, newFormGen, pdfFileName, FORMoffset, "")

			isOK = PDFwrite_WriteString(pdfFileName, FORMcontentStr, readFN)

			'update next object ID number
			PDFwrite_NextID = PDFwrite_NextID + 1

			'get the form IDs
			pgContents = Replace(pgContents, "[", "")
			pgContents = Replace(pgContents, "]", "")

			If underLay = True Then
				pgContents = "[ " & newFormObj & " " & newFormGen & " R  " & Trim(pgContents) & " ]"
			Else
				pgContents = "[ " & Trim(pgContents) & " " & newFormObj & " " & newFormGen & " R ]"
			End If

		End If

		'get the array of page resource info
		Dim pgProcSetArrayStrings(0) As String

		Dim pgFontArray(0) As String
		Dim pgFontArrayIDs(0) As Integer
		Dim pgFontArrayGens(0) As Integer

		Dim pgExtGStateArray(0) As String
		Dim pgExtGStateArrayIDs(0) As Integer
		Dim pgExtGStateArrayGens(0) As Integer

		Dim pgColorSpaceArray(0) As String
		Dim pgColorSpaceArrayIDs(0) As Integer
		Dim pgColorSpaceArrayGens(0) As Integer

		Dim pgPatternArray(0) As String
		Dim pgPatternArrayIDs(0) As Integer
		Dim pgPatternArrayGens(0) As Integer

		Dim pgShadingArray(0) As String
		Dim pgShadingArrayIDs(0) As Integer
		Dim pgShadingArrayGens(0) As Integer

		Dim pgPropertiesArray(0) As String
		Dim pgPropertiesArrayIDs(0) As Integer
		Dim pgPropertiesArrayGens(0) As Integer

		Dim pgXOBjectArray(0) As String
		Dim pgXOBjectArrayIDs(0) As Integer
		Dim pgXOBjectArrayGens(0) As Integer

		'PROCSET
		Dim pgProcSetArrayStringCount As Integer
		' Each resource category is split out of the original /Resources string into parallel
		' arrays of names, object ids and generations plus a count, so entries can be added before
		' the dictionary is rebuilt.
		PDF_GetEntryFromResourcesString_Array(pgResources, "/ProcSet", pgProcSetArrayStrings, pgProcSetArrayStringCount)

		'FONTS
		Dim numFontLevels As Integer
		PDF_GetEntryFromResourcesString_Dictionary(pgResources, "/Font", pgFontArray, pgFontArrayIDs, pgFontArrayGens, numFontLevels)

		'EXTGStates
		Dim numEXTGStateLevels As Integer
		PDF_GetEntryFromResourcesString_Dictionary(pgResources, "/ExtGState", pgExtGStateArray, pgExtGStateArrayIDs, pgExtGStateArrayGens, numEXTGStateLevels)

		'COLORSPACEs
		Dim numCOLORSPACELevels As Integer
		PDF_GetEntryFromResourcesString_Dictionary(pgResources, "/ColorSpace", pgColorSpaceArray, pgColorSpaceArrayIDs, pgColorSpaceArrayGens, numCOLORSPACELevels)

		'PATTERNs
		Dim numPATTERNLevels As Integer
		PDF_GetEntryFromResourcesString_Dictionary(pgResources, "/Pattern", pgPatternArray, pgPatternArrayIDs, pgPatternArrayGens, numPATTERNLevels)

		'SHADINGs
		Dim numSHADINGLevels As Integer
		PDF_GetEntryFromResourcesString_Dictionary(pgResources, "/Shading", pgShadingArray, pgShadingArrayIDs, pgShadingArrayGens, numSHADINGLevels)

		'PROPERTIES
		Dim numPROPERTIESLevels As Integer
		PDF_GetEntryFromResourcesString_Dictionary(pgResources, "/Properties", pgPropertiesArray, pgPropertiesArrayIDs, pgPropertiesArrayGens, numPROPERTIESLevels)

		'XOBJECTs
		Dim numXOBJECTLevels As Integer
		PDF_GetEntryFromResourcesString_Dictionary(pgResources, "/XObject", pgXOBjectArray, pgXOBjectArrayIDs, pgXOBjectArrayGens, numXOBJECTLevels)

		Dim pdfFidRes As pdfResourceIDMap
		' Looks up the form name among the image resources, using the name as passed, before a
		' leading slash is added below. A non-zero object id means the form must be added to the
		' page's /XObject entries.
		pdfFidRes = PDFwrite_GetResourceIDMapFromID(pdfFormID, PDFwrite_ImageResArray, PDFwrite_ImageResCount)
		'make sure the input formId has the beginning slash -> add if missing
		If Not (Left(pdfFormID, 1) = "/") And Not (pdfFormID = "") Then
			pdfFormID = "/" & pdfFormID
		End If
		'add the image if it is referenced in the 'missing' resources
		If (pdfFormID <> "") AndAlso (pdfFidRes.resObjID <> 0) Then
			'add the resource
			numXOBJECTLevels = numXOBJECTLevels + 1
			' Shifts the existing entries up one slot so the form becomes entry 0. Example: with
			' two existing XObjects the count becomes 3, entries 1 and 0 move to 2 and 1, and
			' index 0 receives the form.
			ReDim Preserve pgXOBjectArray(numXOBJECTLevels - 1)
			ReDim Preserve pgXOBjectArrayIDs(numXOBJECTLevels - 1)
			ReDim Preserve pgXOBjectArrayGens(numXOBJECTLevels - 1)
			Dim fi As Integer
			For fi = numXOBJECTLevels - 2 To 0 Step -1
				pgXOBjectArray(fi + 1) = pgXOBjectArray(fi)
				pgXOBjectArrayIDs(fi + 1) = pgXOBjectArrayIDs(fi)
				pgXOBjectArrayGens(fi + 1) = pgXOBjectArrayGens(fi)
			Next
			pgXOBjectArray(0) = pdfFormID
			pgXOBjectArrayIDs(0) = pdfFidRes.resObjID
			pgXOBjectArrayGens(0) = pdfFidRes.resObjGen

		End If

		'BUILD the Resources entry dictionaries
		pgResources = "<< "

		'PROCSET
		Dim procsetENTRYstr As String
		' The resources dictionary is reassembled from the arrays in a fixed order: ProcSet, Font,
		' ExtGState, ColorSpace, Pattern, Shading, Properties, XObject.
		procsetENTRYstr = PDFstring_BuildArrayString(pgFontArray, pgProcSetArrayStrings, pgProcSetArrayStringCount, "/ProcSet")
		pgResources = pgResources & procsetENTRYstr


		'FONTS
		Dim fontENTRYstr As String
		fontENTRYstr = PDFstring_BuildDictionaryString(pgFontArray, pgFontArrayIDs, pgFontArrayGens, numFontLevels, "/Font")
		pgResources = pgResources & fontENTRYstr

		'EXTGSTATES
		Dim extGStateENTRYstr As String
		extGStateENTRYstr = PDFstring_BuildDictionaryString(pgExtGStateArray, pgExtGStateArrayIDs, pgExtGStateArrayGens, numEXTGStateLevels, "/ExtGState")
		pgResources = pgResources & extGStateENTRYstr

		'COLORSPACEs
		Dim colorSpaceENTRYstr As String
		colorSpaceENTRYstr = PDFstring_BuildDictionaryString(pgColorSpaceArray, pgColorSpaceArrayIDs, pgColorSpaceArrayGens, numCOLORSPACELevels, "/ColorSpace")
		pgResources = pgResources & colorSpaceENTRYstr

		'PATTERNs
		Dim patternENTRYstr As String
		patternENTRYstr = PDFstring_BuildDictionaryString(pgPatternArray, pgPatternArrayIDs, pgPatternArrayGens, numPATTERNLevels, "/Pattern")
		pgResources = pgResources & patternENTRYstr

		'SHADINGs
		Dim shadingENTRYstr As String
		shadingENTRYstr = PDFstring_BuildDictionaryString(pgShadingArray, pgShadingArrayIDs, pgShadingArrayGens, numSHADINGLevels, "/Shading")
		pgResources = pgResources & shadingENTRYstr

		'PROPERTIES
		Dim propertiesENTRYstr As String
		propertiesENTRYstr = PDFstring_BuildDictionaryString(pgPropertiesArray, pgPropertiesArrayIDs, pgPropertiesArrayGens, numPROPERTIESLevels, "/Properties")
		pgResources = pgResources & propertiesENTRYstr

		'XOBJECT
		Dim xObjectENTRYstr As String
		xObjectENTRYstr = PDFstring_BuildDictionaryString(pgXOBjectArray, pgXOBjectArrayIDs, pgXOBjectArrayGens, numXOBJECTLevels, "/XObject")
		pgResources = pgResources & xObjectENTRYstr

		pgResources = pgResources & " >>"

		'***NOW build new Page object and add to the filename specified
		FORMobj = PDFwrite_NextID
		FORMgen = 0

		'init the new page string
		FORMdictStr = "" & CStr(FORMobj) & " " & CStr(FORMgen) & " obj" & vbLf
		FORMdictStr = FORMdictStr & "<</Type /Page" & vbLf
		'add the Parent entry
		If Not (pgParentStr = "") Then
			FORMdictStr = FORMdictStr & "/Parent " & pgParentStr & vbLf
		End If

		'copy each existing Page entry (if it exists in the original) and add to the new page object
		If Not (pgLastModified = "") Then
			FORMdictStr = FORMdictStr & "/LastModified " & pgLastModified & vbLf
		End If
		If Not (pgMediaBox = "") Then
			FORMdictStr = FORMdictStr & "/MediaBox " & pgMediaBox & vbLf
		End If
		If Not (pgCropBox = "") Then
			FORMdictStr = FORMdictStr & "/CropBox " & pgCropBox & vbLf
		End If
		If Not (pgBleedBox = "") Then
			FORMdictStr = FORMdictStr & "/BleedBox " & pgBleedBox & vbLf
		End If
		If Not (pgTrimBox = "") Then
			FORMdictStr = FORMdictStr & "/TrimBox " & pgTrimBox & vbLf
		End If
		If Not (pgArtBox = "") Then
			FORMdictStr = FORMdictStr & "/ArtBox " & pgArtBox & vbLf
		End If
		If Not (pgBoxColorInfo = "") Then
			FORMdictStr = FORMdictStr & "/BoxColorInfo " & pgBoxColorInfo & vbLf
		End If
		If Not (pgRotate = "") Then
			FORMdictStr = FORMdictStr & "/Rotate " & pgRotate & vbLf
		End If
		If Not (pgGroup = "") Then
			FORMdictStr = FORMdictStr & "/Group " & pgGroup & vbLf
		End If
		If Not (pgThumb = "") Then
			FORMdictStr = FORMdictStr & "/Thumb " & pgThumb & vbLf
		End If
		If Not (pgB = "") Then
			FORMdictStr = FORMdictStr & "/B " & pgB & vbLf
		End If
		If Not (pgDur = "") Then
			FORMdictStr = FORMdictStr & "/Dur " & pgDur & vbLf
		End If
		If Not (pgTrans = "") Then
			FORMdictStr = FORMdictStr & "/Trans " & pgTrans & vbLf
		End If
		If Not (pgAnnots = "") Then
			FORMdictStr = FORMdictStr & "/Annots " & pgAnnots & vbLf
		End If
		If Not (pgAA = "") Then
			FORMdictStr = FORMdictStr & "/AA " & pgAA & vbLf
		End If
		If Not (pgMetadata = "") Then
			FORMdictStr = FORMdictStr & "/Metadata " & pgMetadata & vbLf
		End If
		If Not (pgPieceInfo = "") Then
			FORMdictStr = FORMdictStr & "/PieceInfo " & pgPieceInfo & vbLf
		End If
		If Not (pgStructParents = "") Then
			FORMdictStr = FORMdictStr & "/StructParents " & pgStructParents & vbLf
		End If
		If Not (pgID = "") Then
			FORMdictStr = FORMdictStr & "/ID " & pgID & vbLf
		End If
		If Not (pgPZ = "") Then
			FORMdictStr = FORMdictStr & "/PZ " & pgPZ & vbLf
		End If
		If Not (pgSeparationInfo = "") Then
			FORMdictStr = FORMdictStr & "/SeparationInfo " & pgSeparationInfo & vbLf
		End If
		If Not (pgTabs = "") Then
			FORMdictStr = FORMdictStr & "/Tabs " & pgTabs & vbLf
		End If
		If Not (pgTemplateInstantiated = "") Then
			FORMdictStr = FORMdictStr & "/TemplateInstantiated " & pgTemplateInstantiated & vbLf
		End If
		If Not (pgPresSteps = "") Then
			FORMdictStr = FORMdictStr & "/PresSteps " & pgPresSteps & vbLf
		End If
		If Not (pgUserUnit = "") Then
			FORMdictStr = FORMdictStr & "/UserUnit " & pgUserUnit & vbLf
		End If
		If Not (pgVP = "") Then
			FORMdictStr = FORMdictStr & "/VP " & pgVP & vbLf
		End If

		'add the new contents and resources
		If Not (pgContents = "") Then
			FORMdictStr = FORMdictStr & "/Contents " & pgContents & vbLf
		End If

		If Not (pgResources = "") Then
			FORMdictStr = FORMdictStr & "/Resources " & pgResources & vbLf
		End If

		'END OBJECT
		FORMdictStr = FORMdictStr & ">>" & vbLf
		FORMdictStr = FORMdictStr & "endobj" & vbLf

		' The offset is recorded under "/Page" before the write. The page's slot in
		' PDFwrite_PageResArray is then pointed at the new object, so later lookups of this page
		' find the replacement rather than the original.
		FORMoffset = PDF_FileLen(pdfFileName, readFN) + 1
		isOK = PDFwrite_AddResToArray(pdfFileName, FORMobj, FORMgen, pdfFileName, FORMoffset, "/Page")

		isOK = PDFwrite_WriteString(pdfFileName, FORMdictStr, readFN)

		PDFwrite_NextID = PDFwrite_NextID + 1
		PDFwrite_PageResArray(objNum).resObjID = FORMobj
		PDFwrite_PageResArray(objNum).resObjGen = FORMgen
		PDFwrite_PageResArray(objNum).resObjOffset = FORMoffset

		If openFileNumber < 1 Then FileNum_Close(readFN)

		PDFwrite_PagesModified = True
		PDFwrite_OverlayPageWithXObject = isOK
Exit Function

' Reached only when opening the file fails, so the return value stays False.
ErrorHandler:
	If openFileNumber < 1 Then FileNum_Close(readFN)
	Exit Function

	End Function

	''' <summary>
	''' Appends inputNumBytes bytes of inputFileName, starting at inputOffset, to the end of
	''' pdfFileName in blocks of at most 32000 bytes, so large streams are never held in memory
	''' whole. Either file may be passed already open; handles opened here are closed here. A count
	''' of zero returns True without opening anything.
	''' </summary>
	Private Function PDFwrite_WriteBytesFromFile(ByVal pdfFileName As String, ByVal inputFileName As String, ByVal inputOffset As Long, ByVal inputNumBytes As Long, Optional ByVal pdfOpenFileNumber As Integer = -1, Optional ByVal inputFileNumber As Integer = -1) As Boolean

		Dim NUMBYTES As Integer
		Dim TSbytes() As Byte

		Dim FileOffset As Integer
		Dim fn As Integer
		Dim blockLen As Integer
		Dim TSoffset As Long
		Dim pdfFN As Integer
		Dim pdfFileOffset As Long

		If (inputNumBytes = 0) Then
			'just do nothing and say it was OK
			PDFwrite_WriteBytesFromFile = True
			Exit Function
		End If

		FileOffset = 0

		If (inputFileNumber < 1) Then
			FileNum_OpenBINARY_ReadOnly(inputFileName, fn)
		Else
			fn = inputFileNumber
		End If

		TSoffset = inputOffset


		If pdfOpenFileNumber < 1 Then
			FileNum_OpenBINARY(pdfFileName, pdfFN)
		Else
			pdfFN = pdfOpenFileNumber
		End If

		pdfFileOffset = FileNum_GetFileSize(pdfFN) + 1

		NUMBYTES = 32000
		ReDim TSbytes(NUMBYTES - 1)
		blockLen = NUMBYTES

		' Each pass copies one block, and the final block shrinks the buffer to the remainder.
		' Example: 70000 bytes are copied as 32000, 32000, then a 6000-byte buffer.
		Do
			If (inputNumBytes - FileOffset) > NUMBYTES Then
				'a full block is read
			Else
				blockLen = inputNumBytes - FileOffset
				'resize the array
				ReDim TSbytes(blockLen - 1)
			End If
			' The buffer is filled from the current input offset and written at the current output
			' offset. Both offsets and the running total then advance by blockLen.
			FileNum_Binary_GetBytes(fn, TSoffset, -1, TSbytes)
			FileNum_Binary_PutBytes(pdfFN, pdfFileOffset, TSbytes)

			FileOffset = FileOffset + blockLen
			TSoffset = TSoffset + blockLen
			pdfFileOffset = pdfFileOffset + blockLen

			If (FileOffset >= inputNumBytes) Then
				Exit Do
			End If
		Loop

		'close the temp file number if it was opened in the call
		If pdfOpenFileNumber < 1 Then
			FileNum_Close(pdfFN)
		End If

		If (inputFileNumber < 1) Then
			FileNum_Close(fn)
		End If


		PDFwrite_WriteBytesFromFile = True
	End Function


	''' <summary>
	''' Copies the object at pdfResourceOffset in resPDFfileName to the end of the open output file,
	''' token by token. Each indirect reference or object header whose id appears in resIDsToReplace
	''' is rewritten with the matching entries of newResIDs and newResGens. Copying stops after
	''' endobj has been written or when no further token position is found.
	''' </summary>
	Public Function PDFwrite_WriteResFromPDFfile(ByVal pdfFileName As String, ByVal resPDFfileName As String, ByVal pdfResourceOffset As Long, ByRef resIDsToReplace() As Integer, ByRef newResIDs() As Integer, ByRef newResGens() As Integer, ByRef resArraysMAX As Integer, ByVal openOutputFileNumber As Integer, Optional ByVal openInputFileNumber As Integer = -1) As Boolean

		Dim outFN As Integer
		Dim outFileOffset As Long
		Dim readFN As Integer
		Dim res1 As String
		Dim res1Len As Integer
		Dim resEnd1 As Long
		Dim resStart1 As Long
		Dim resCur1 As Long
		Dim curOutputOffset As Long

		Dim gotIndirect As Boolean
		Dim gotStream As Boolean
		Dim gotEndObj As Boolean

		' Tokens pass through a three-slot window (Prv2, Prv1, current) with matching offsets and
		' lengths. A token is written only when it reaches Prv2, which leaves two tokens of
		' lookahead so the id and generation in "12 0 R" or "12 0 obj" can be renumbered before
		' they are emitted.
		Dim TStokenStrPrv2 As String
		Dim TStokenStrPrv1 As String
		Dim TStokenStr As String
		Dim streamHeadStr As String

		Dim streamEntryLen As Long
		Dim streamDataStart As Long
		Dim newPos As Integer
		Dim TStokenLen As Integer
		Dim TStokenLenPrv1 As Integer
		Dim TStokenLenPrv2 As Integer

		Dim outString As String

		Dim TSgen As Integer
		Dim TSid As Integer
		Dim arrayIndex As Integer

		Dim tokenCount As Integer


		outFN = openOutputFileNumber
		outFileOffset = FileNum_GetFileSize(outFN) + 1

		'file must exist to have a resource or resource offset (read it)
		If (openInputFileNumber < 1) Then
			FileNum_OpenBINARY_ReadOnly(resPDFfileName, readFN)
		Else
			readFN = openInputFileNumber
		End If

		TStokenStr = ""
		TStokenStrPrv2 = ""
		TStokenStrPrv1 = ""
		res1 = ""

		'default set the flags to false 
		gotStream = False
		gotIndirect = False
		gotEndObj = False

		curOutputOffset = pdfResourceOffset
		'loop through the resource tokens, replacing the indirect references that are in the replace list
		Do

			'printing the 'non-indirect' text from the orig -> new tokens before the 'new' indirect
			If (resEnd1 > 0) Then
				' Nothing is written until the window is full. When the token leaving the window
				' is "stream" and a length was found, the keyword and a line feed are written and
				' the raw data is block-copied unchanged. Otherwise the oldest token is written,
				' followed by the original bytes between its end and the next token's start, which
				' keeps whitespace and delimiters as they were.
				If (streamEntryLen > 0) And (StrComp(TStokenStrPrv2, "stream", CompareMethod.Text) = 0) Then
					'starting a new stream data
					'print the stream token
					outString = "stream" & vbLf
					FileNum_Binary_PutString(outFN, outFileOffset, outString)
					outFileOffset = outFileOffset + Len(outString)

					PDFwrite_WriteBytesFromFile(pdfFileName, resPDFfileName, streamDataStart, streamEntryLen, outFN, readFN)

					outFileOffset = outFileOffset + streamEntryLen
				Else
					'sitting on the next token

					If TStokenStrPrv1 = "stream" Then
						'get the next 'stop' position -> determine what to do
						resStart1 = PDFfile_FindNextStopPos(resPDFfileName, resEnd1, readFN)
					End If

					' Example: a token starting at offset 100 with length 3, whose successor
					' starts at 104, leaves one gap byte, which is read from offset 103.
					outString = Space(resStart1 - resEnd1 - TStokenLenPrv2)

					If Len(outString) > 0 Then
						FileNum_Binary_GetString(readFN, resEnd1 + TStokenLenPrv2, -1, outString)
					End If

					outString = TStokenStrPrv2 & outString

					FileNum_Binary_PutString(outFN, outFileOffset, outString)
					outFileOffset = outFileOffset + Len(outString)

				End If
			End If

			' The loop ends only after endobj has passed through the window and been written, so
			' the whole object is copied, including its closing keyword.
			If gotEndObj = True Then
				If StrComp(TStokenStrPrv2, "endobj", CompareMethod.Text) = 0 Then
					Exit Do
				End If
			End If

			' Reads the token at the current offset. The branches below track streams, references,
			' literal strings, comments and endobj.
			res1 = PDFfile_ReadItem(resPDFfileName, curOutputOffset, readFN)
			res1Len = Len(res1)

			' On a stream keyword, the data starts at the byte after the first line feed within
			' the next 32 bytes, and the length is obtained from the object at pdfResourceOffset.
			' The read position jumps past the data so those bytes are never tokenized.
			If StrComp(res1, "stream", CompareMethod.Text) = 0 Then
				If gotIndirect = False Then
					'get the stream start and size
					streamHeadStr = Space(32)
					FileNum_Binary_GetString(readFN, curOutputOffset, -1, streamHeadStr)

					'find the first EOL character
					'the stream data is written directly from the file, so large files need very little memory
					newPos = InStr(1, streamHeadStr, vbLf, CompareMethod.Binary)
					streamDataStart = curOutputOffset + newPos

					streamEntryLen = PDFread_GetResourceStreamLength(resPDFfileName, pdfResourceOffset, readFN)

					curOutputOffset = streamDataStart + streamEntryLen

					gotStream = True
				End If
			ElseIf res1 = "R" Or StrComp(res1, "obj", CompareMethod.Text) = 0 Then
				If gotIndirect = False Then
					'get the object key
					TSid = CInt(Val(TStokenStrPrv1))
					TSgen = CInt(Val(TStokenStr))

					'determine if the indirect reference needs to be replaced
					arrayIndex = ArrayL_FindItem(resIDsToReplace, resArraysMAX, TSid)

					If arrayIndex > -1 Then
						TStokenStrPrv1 = CStr(newResIDs(arrayIndex))
						TStokenStr = CStr(newResGens(arrayIndex))
					End If
				End If

			ElseIf res1 = "(" Then
				'inside a string -> avoid any internal indirect objects
				gotIndirect = True

			ElseIf res1 = ")" Then
				gotIndirect = False

			ElseIf res1 = "%" Then
				If gotIndirect = False Then
					'find the next EOL position and continue
					curOutputOffset = PDFfile_FindNextEOLpos(resPDFfileName, curOutputOffset, readFN)
				End If

			ElseIf StrComp(res1, "endobj", CompareMethod.Text) = 0 Then
				If gotIndirect = False Then
					gotEndObj = True
				End If
			End If

			' The message queue is pumped every 1000 tokens so a long copy does not freeze the
			' user interface.
			tokenCount = tokenCount + 1
			If tokenCount > 1000 Then
				Application.DoEvents()
				tokenCount = 0
			End If

			' Shifts the window: offsets, lengths and token text each move one slot older, and the
			' newest token takes the current slot. After a stream, the offset already points past
			' the data, so the stop-position search is skipped for that pass.
			resEnd1 = resStart1
			resStart1 = resCur1
			resCur1 = curOutputOffset

			TStokenLenPrv2 = TStokenLenPrv1
			TStokenLenPrv1 = TStokenLen
			TStokenLen = res1Len

			TStokenStrPrv2 = TStokenStrPrv1
			TStokenStrPrv1 = TStokenStr
			TStokenStr = res1
			If gotStream = False Then
				curOutputOffset = PDFfile_FindNextStopPos(resPDFfileName, curOutputOffset, readFN)
			End If
			gotStream = False
		Loop Until curOutputOffset < 1

		'close the temp file number if it was opened in the call
		If (openInputFileNumber < 1) Then
			FileNum_Close(readFN)
		End If


		PDFwrite_WriteResFromPDFfile = True

	End Function

	''' <summary>
	''' Appends outBytes to the end of the file. An array with no elements returns True without
	''' opening the file; UBound on an unallocated array raises an error, which is suppressed, so
	''' bytesU0 stays -1.
	''' </summary>
	Public Function PDFwrite_WriteBytes(ByVal pdfFileName As String, ByRef outBytes() As Byte, Optional ByVal openFileNumber As Integer = -1) As Boolean

		Dim fn As Integer
		Dim fileOffset As Long
		Dim bytesL0 As Integer
		Dim bytesU0 As Integer			'ubound (all elements)

		'if no bytes exist, just say OK
		bytesU0 = -1
		On Error Resume Next
		bytesU0 = UBound(outBytes, 1)
		On Error GoTo 0
		If bytesU0 = -1 Then
			PDFwrite_WriteBytes = True
			Exit Function
		End If
		bytesL0 = LBound(outBytes, 1)

		If (openFileNumber < 1) Then
			On Error GoTo ErrorHandler
			FileNum_OpenBINARY(pdfFileName, fn)
			On Error GoTo 0
		Else
			fn = openFileNumber
		End If

		fileOffset = FileNum_GetFileSize(fn) + 1

		'printing the bytes takes care of the offset
		FileNum_Binary_PutBytes(fn, fileOffset, outBytes)

		If openFileNumber < 1 Then
			FileNum_Close(fn)
		End If

		PDFwrite_WriteBytes = True
		Exit Function

' Reached only when opening the file fails, so the function returns False.
ErrorHandler:
	If (openFileNumber < 1) Then
		FileNum_Close(fn)
	End If
	PDFwrite_WriteBytes = False

	End Function

	''' <summary>
	''' Appends the whole stream from position 0, whatever its current position, by reading it into
	''' one byte array. An empty stream returns True without opening the file.
	''' </summary>
	Public Function PDFwrite_WriteStream(ByVal pdfFileName As String, ByRef outStream As System.IO.Stream, Optional ByVal openFileNumber As Integer = -1) As Boolean

		Dim fn As Integer
		Dim fileOffset As Long

		If (outStream.Length < 1) Then
			PDFwrite_WriteStream = True
			Exit Function
		End If

		If (openFileNumber < 1) Then
			On Error GoTo ErrorHandler
			FileNum_OpenBINARY(pdfFileName, fn)
			On Error GoTo 0
		Else
			fn = openFileNumber
		End If

		fileOffset = FileNum_GetFileSize(fn) + 1

		Dim outBytes(CInt(outStream.Length - 1)) As Byte
		outStream.Position = 0
		outStream.Read(outBytes, 0, CInt(outStream.Length))
		'printing the bytes takes care of the offset
		FileNum_Binary_PutBytes(fn, fileOffset, outBytes)

		If openFileNumber < 1 Then
			FileNum_Close(fn)
		End If


		PDFwrite_WriteStream = True
		Exit Function

ErrorHandler:
	If (openFileNumber < 1) Then
		FileNum_Close(fn)
	End If
	PDFwrite_WriteStream = False


	End Function


	''' <summary>
	''' Appends outStr at the end of the file. The empty-string shortcut applies only when this
	''' function opens the file itself; with a caller's handle, an empty string is still passed to
	''' the put routine.
	''' </summary>
	Public Function PDFwrite_WriteString(ByRef pdfFileName As String, ByRef outStr As String, Optional ByVal openFileNumber As Integer = -1) As Boolean

		Dim fn As Integer
		Dim fileOffset As Long

		If (openFileNumber < 1) Then
			If Len(outStr) = 0 Then
				PDFwrite_WriteString = True
				Exit Function
			End If
			On Error GoTo ErrorHandler
			FileNum_OpenBINARY(pdfFileName, fn)
			On Error GoTo 0
			fileOffset = FileNum_GetFileSize(fn) + 1

			FileNum_Binary_PutString(fn, fileOffset, outStr)

			FileNum_Close(fn)
		Else
			fileOffset = FileNum_GetFileSize(openFileNumber) + 1
			FileNum_Binary_PutString(openFileNumber, fileOffset, outStr)
		End If

		PDFwrite_WriteString = True
		Exit Function

ErrorHandler:
	If (openFileNumber < 1) Then
		FileNum_Close(fn)
	End If
	PDFwrite_WriteString = False

	End Function

	''' <summary>
	''' Fills pgOffsetArray with the file offset of each page reference returned by the page-tree
	''' call, in that order, and sets pdfPageCount. A missing root object gives a count of -1 and
	''' returns False; with zero pages the array keeps one element and the count is 0.
	''' </summary>
	Public Function PDFread_GetPageOffsetArray(ByVal pdfFileName As String, ByRef pgOffsetArray() As Long, ByRef pdfPageCount As Integer) As Boolean

		'clears the 'cached' Catalog dictionary information flag and forces a 'new' search for the current file
		PDFread_RES_CurrentFN = ""

		Dim i As Integer
		ReDim pgOffsetArray(0)

		Dim ProfTime0 As String
		ProfTime0 = TimeString

		Dim rootID As Integer
		Dim rootGen As Integer
		Dim isOK As Boolean
		isOK = PDFread_GetRootID(pdfFileName, rootGen, rootID)
		Dim rootOffset As Long = PDFread_FindResource(pdfFileName, rootGen, rootID, -1).resOffset
		' An offset of -1 from the lookup means the root object was not found.
		If rootOffset = -1 Then
			pdfPageCount = -1
			PDFread_GetPageOffsetArray = False
			Exit Function
		End If

		Dim pageTreeOffset As Long
		Dim pageTreeGen As Integer
		Dim pageTreeID As Integer
		Dim pagesCount As Integer

		ProfTime0 = TimeString
		isOK = PDFread_GetRootInfo(pdfFileName, rootOffset, pageTreeGen, pageTreeID, 0, 0)
		pageTreeOffset = PDFread_FindResource(pdfFileName, pageTreeGen, pageTreeID, -1).resOffset

		ProfTime0 = TimeString
		Dim kidsID(0) As Integer
		Dim kidsGen(0) As Integer

		' The page-tree call returns the page references in kidsID and kidsGen and their number in
		' pagesCount. Each reference is then looked up for its file offset.
		isOK = PDFread_GetPagetreeInfo(pdfFileName, pageTreeOffset, kidsID, kidsGen, pagesCount)

		If (pagesCount > 0) Then
			ProfTime0 = TimeString
			ReDim pgOffsetArray(pagesCount - 1)
			For i = 0 To pagesCount - 1
				pgOffsetArray(i) = PDFread_FindResource(pdfFileName, kidsID(i), kidsGen(i), -1).resOffset
				pdfPageCount = i + 1
			Next
		Else
			ReDim pgOffsetArray(0)
		End If

		pdfPageCount = pagesCount
		PDFread_GetPageOffsetArray = True

	End Function


	''' <summary>
	''' Splits the file's last-modified date/time at the first space into date and time, and builds
	''' a letter code from its attribute bits. A missing file clears all three outputs and returns
	''' False.
	''' </summary>
	Public Function PDFfile_GetFileProps(ByVal pdfFileName As String, ByRef pdfFileModDate As String, ByRef pdfFileModTime As String, ByRef pdfFileAttribs As String) As Boolean

		Dim pos As Integer
		Dim fileDateTimeStr As String
		Dim timeStr As String
		Dim dateStr As String
		Dim attribsInt As Integer
		Dim attribsStr As String

		If Not (PDFfile_FileExists(pdfFileName) = True) Then
			pdfFileModDate = ""
			pdfFileModTime = ""
			pdfFileAttribs = ""
			PDFfile_GetFileProps = False
			Exit Function
		End If

		fileDateTimeStr = FileDateTime(pdfFileName)

		pos = InStr(fileDateTimeStr, " ")

		' If the formatted value has no space, the whole text is taken as the date and the time is
		' left empty.
		If pos > 0 Then
			dateStr = Left(fileDateTimeStr, pos - 1)
			timeStr = Mid(fileDateTimeStr, pos + 1)
		Else
			dateStr = fileDateTimeStr
			timeStr = ""
		End If

		' Letters are added in the order A, R, S, H, D for the archive (32), read-only (1), system
		' (4), hidden (2) and directory (16) bits. Example: attributes 33 give "AR".
		attribsInt = GetAttr(pdfFileName)

		attribsStr = ""
		If (attribsInt And 32) = 32 Then
			attribsStr = attribsStr & "A"
		End If
		If (attribsInt And 1) = 1 Then
			attribsStr = attribsStr & "R"
		End If
		If (attribsInt And 4) = 4 Then
			attribsStr = attribsStr & "S"
		End If
		If (attribsInt And 2) = 2 Then
			attribsStr = attribsStr & "H"
		End If
		If (attribsInt And 16) = 16 Then
			attribsStr = attribsStr & "D"
		End If

		pdfFileModDate = dateStr
		pdfFileModTime = timeStr
		pdfFileAttribs = attribsStr

		PDFfile_GetFileProps = True

	End Function

End Class
