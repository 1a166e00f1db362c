Option Strict Off
Option Explicit On
Module modJPG
	'
	' Contents:
	'  JPG_GetAPP0Info       - Retrieves DPI info.
	'  JPG_GetAPP2Info       - Retrieves APP2 info.
	'  JPG_GetStartOfFrameInfo   - Retrieves information about an image.
	'
	' Notes:
	'  Internally, JPG values are stored in big-endian "byte-order".  4-byte
	'  integers have the high byte stored first (at lowest address).
	'
	'  This byte order is reversed from the Intel architecture (least-
	'  significant byte at lowest address), so, in general, most processors use
	'  the reverse byte order that JPEG's choose.  All Microsoft file types use
	'  the Intel architecture byte-order (low-byte at lower address).
	'
	' =======================================================================
	Private Const JPG_StartOfCodeStream As Byte = &H4F 'Start of code stream
	Private Const JPG_StartOfFrame As Byte = &HC0 'Huffman, baseline, DCT
	Private Const JPG_StartOfFrameES As Byte = &HC1 'Huffman, extended sequential, DCT
	Private Const JPG_StartOfFrameP As Byte = &HC2 'Huffman, progressive, DCT
	Private Const JPG_StartOfFrameL As Byte = &HC3 'Huffman, lossless
	Private Const JPG_DefHuffmanTable As Byte = &HC4 'Define/Tables Huffman
	Private Const JPG_StartOfFrameDS As Byte = &HC5 'Differential, sequential, DCT
	Private Const JPG_StartOfFrameDP As Byte = &HC6 'Differential, progressive, DCT
	Private Const JPG_StartOfFrameDL As Byte = &HC7 'Differential, lossless
	Private Const JPG_Reserved As Byte = &HC8
	Private Const JPG_StartOfFrameESA As Byte = &HC9 'Arithmetic, extended sequential, DCT
	Private Const JPG_StartOfFramePA As Byte = &HCA 'Arithmetic, progressive, DCT
	Private Const JPG_StartOfFrameLA As Byte = &HCB 'Arithmetic, lossless
	Private Const JPG_DefArithmetic As Byte = &HCC
	Private Const JPG_StartOfFrameDSA As Byte = &HCD 'Differential, sequential, DCT
	Private Const JPG_StartOfFrameDPA As Byte = &HCE 'Differential, progressive, DCT
	Private Const JPG_StartOfFrameDLA As Byte = &HCF 'Differential, lossless
	Private Const JPG_StartOfImage As Byte = &HD8
	Private Const JPG_EndOfImage As Byte = &HD9
	Private Const JPG_StartOfScan As Byte = &HDA
	Private Const JPG_DefQuantTable As Byte = &HDB
	Private Const JPG_DefNumLines As Byte = &HDC
	Private Const JPG_DefRestartInterval As Byte = &HDD
	Private Const JPG_DefHierarchialProg As Byte = &HDE
	Private Const JPG_ExpandRefComps As Byte = &HDF
	Private Const JPG_APP0 As Byte = &HE0
	Private Const JPG_APP1 As Byte = &HE1
	Private Const JPG_APP2 As Byte = &HE2
	Private Const JPG_APP3 As Byte = &HE3
	Private Const JPG_APP4 As Byte = &HE4
	Private Const JPG_APP5 As Byte = &HE5
	Private Const JPG_APP6 As Byte = &HE6
	Private Const JPG_APP7 As Byte = &HE7
	Private Const JPG_APP8 As Byte = &HE8
	Private Const JPG_APP9 As Byte = &HE9
	Private Const JPG_APPA As Byte = &HEA
	Private Const JPG_APPB As Byte = &HEB
	Private Const JPG_APPC As Byte = &HEC
	Private Const JPG_APPD As Byte = &HED
	Private Const JPG_APPE As Byte = &HEE
	Private Const JPG_APPF As Byte = &HEF
	Private Const JPG_Comment As Byte = &HFE

  Private Sub JPG_GetStartOfFrameInfo(ByRef jpgChunkBytes() As Byte, ByRef jpgWidth As Integer, ByRef jpgHeight As Integer, ByRef jpgBitsPerSample As Integer, ByRef jpgSamplesPerPixel As Integer)
    ' This routine is called once a Start of Frame chunk is found (chr(255) + chr(192)).
    ' It is where the primary properties of a image are stored.
    jpgBitsPerSample = jpgChunkBytes(4)
    jpgHeight = JPG_4BytesToLONG(0, 0, jpgChunkBytes(5), jpgChunkBytes(6))
    jpgWidth = JPG_4BytesToLONG(0, 0, jpgChunkBytes(7), jpgChunkBytes(8))
    jpgSamplesPerPixel = jpgChunkBytes(9)
  End Sub
  Private Sub JPG_GetAPP2Info(ByRef jpgChunkBytes() As Byte, ByRef iccProfilePresent As Boolean, ByRef iccChunkNum As Integer, ByRef iccTotalChunks As Integer)
    ' This routine is called once a APP2 chunk is found (chr(255) + chr(226)).
    ' It tests if the ICC profile is present.  If it is, the chunk number and
    ' total chunks are retrieved.
    Dim ncnt As Integer             ' Standard counter variable
    Dim headerName As String        ' Stores the APP2 header
    Dim ByteReadLimit As Integer    ' The limit for bytes to read in chunk

    iccProfilePresent = False
    ByteReadLimit = 14
    If jpgChunkBytes.Length - 4 < 11 Then
      ByteReadLimit = jpgChunkBytes.Length - 1
    End If
    headerName = ""
    For ncnt = 4 To ByteReadLimit
      headerName = headerName & Chr(jpgChunkBytes(ncnt))
    Next ncnt
    If headerName = "ICC_PROFILE" Then
      iccProfilePresent = True
      iccChunkNum = jpgChunkBytes(16)
      iccTotalChunks = jpgChunkBytes(17)
    End If
  End Sub
  Private Sub JPG_GetAPP2Info_ICCdata(ByRef jpgChunkBytes() As Byte, ByRef iccProfilePresent As Boolean, ByRef iccChunkNum As Integer, ByRef iccTotalChunks As Integer, ByRef iccBytes() As Byte, ByRef iccByteCount As Integer)
    ' This routine is called once a APP2 chunk is found (chr(255) + chr(226)).
    ' It tests if the ICC profile is present.  If it is, the chunk number and
    ' total chunks are retrieved. Also, the ICC profile binary data is retrieved.
    Dim ncnt As Integer             ' Standard counter variable
    Dim headerName As String        ' Stores the APP2 header
    Dim ByteReadLimit As Integer    ' The limit for bytes to read in chunk

    iccProfilePresent = False
    ByteReadLimit = 14
    If jpgChunkBytes.Length - 4 < 11 Then
      ByteReadLimit = jpgChunkBytes.Length - 1
    End If
    headerName = ""
    For ncnt = 4 To ByteReadLimit
      headerName = headerName & Chr(jpgChunkBytes(ncnt))
    Next ncnt
    If headerName = "ICC_PROFILE" Then
      iccProfilePresent = True
      iccChunkNum = jpgChunkBytes(16)
      iccTotalChunks = jpgChunkBytes(17)
      iccByteCount = jpgChunkBytes.Length - 18
      ReDim iccBytes(iccByteCount - 1)
      Array.Copy(jpgChunkBytes, 18, iccBytes, 0, iccByteCount)
    End If
  End Sub
  Private Sub JPG_GetAPP0Info(ByRef jpgChunkBytes() As Byte, ByRef jpgDPIx As Integer, ByRef jpgDPIy As Integer)
    ' This routine is called once a APP0 chunk is found (chr(255) + chr(224)).
    ' It tests if the APP0 chunk type is JFIF.  If it is, the y-Density and
    ' x-Density are retrieved.
    Dim jpgType As String           ' Holds the APP0 identifier
    Dim jpgDensity As Integer       ' Units, 1-dpi, 2-dots/cm, 0-undefined
    Dim jpgDensityX As Integer      ' Horizontal pixel density
    Dim jpgDensityY As Integer      ' Vertical pixel density

    jpgType = Chr(jpgChunkBytes(4)) & Chr(jpgChunkBytes(5)) & Chr(jpgChunkBytes(6)) & Chr(jpgChunkBytes(7)) & Chr(jpgChunkBytes(8))

    If jpgType <> "JFIF" & Chr(0) Then
      jpgDPIx = 0
      jpgDPIy = 0
    Else
      jpgDensity = jpgChunkBytes(11)
      jpgDensityX = JPG_4BytesToLONG(0, 0, jpgChunkBytes(12), jpgChunkBytes(13))
      jpgDensityY = JPG_4BytesToLONG(0, 0, jpgChunkBytes(14), jpgChunkBytes(15))
      If jpgDensity = 2 Then
        'Units are dots/cm
        jpgDPIx = jpgDensityX * 2.53999998
        jpgDPIy = jpgDensityY * 2.53999998
      Else
        'This option handles both density = 1 and density = 0.
        jpgDPIx = jpgDensityX
        jpgDPIy = jpgDensityY
      End If
    End If
  End Sub
  Public Function JPGread_GetImageInfo _
  (ByVal jpgFileName As String, _
   ByRef jpgWidth As Integer, _
   ByRef jpgHeight As Integer, _
   ByRef jpgDPIx As Integer, _
   ByRef jpgDPIy As Integer, _
   ByRef jpgBitsPerPixel As Integer, _
   ByRef jpgBitsPerComponent As Integer, _
   ByRef jpgContainsICCprofile As Boolean, _
   Optional ByVal jpgOffset As Long = 1) As Boolean
    ' This function returns various properties of the JPG image.
    ' The chunk lengths are stored in 2-bytes using HI-LO byte order
    ' The JPG file is stored in network arrangement (HI-LO byte order)
    Dim jpgFileNum As Integer       ' The file number used for reading the JPG
    Dim jpgChunkLength As Integer   ' Holds the chunklength, start of chunk to before next chunk
    Dim jpgChunkType As Byte        ' Holds the chunk type
    Dim jpgSamplesPerPixel As Integer    ' Holds the samples per pixel
    Dim jpgChunkBytes() As Byte       ' Holds the raw binary chunk data
    Dim jpgBitsPerSample As Integer
    Dim isICCprofilePresent As Boolean
    Dim jpgBytes() As Byte
    Dim jpgTest As Integer
    Dim jpgChunkOffset As Long

    jpgWidth = 0
    jpgHeight = 0
    jpgDPIx = 0
    jpgDPIy = 0
    jpgContainsICCprofile = False

    jpgChunkOffset = jpgOffset
    If jpgChunkOffset < 1 Then
      jpgChunkOffset = 1
    End If
    ' Open the file for reading
    On Error GoTo error_exitGetImageInfo
    FileNum_OpenBINARY_ReadOnly(jpgFileName, jpgFileNum)
    On Error GoTo 0

    ' Check that Start of File marker is correct
    Const mrk As Integer = &HFFD8
    ReDim jpgBytes(1)

    FileNum_Binary_GetBytes(jpgFileNum, jpgChunkOffset, -1, jpgBytes)
    jpgTest = JPG_4BytesToLONG(0, 0, jpgBytes(0), jpgBytes(1))
    If jpgTest <> mrk Then ' Not the correct start marker
      GoTo error_exitGetImageInfo
    End If

    ' Loop through file until EOF, or image properties found

    Do
      JPGfile_ReadChunk(jpgFileName, jpgChunkOffset, jpgChunkLength, jpgChunkType, jpgFileNum)
      ' The file ended first (past the end the chunk reads as zeros)
      If jpgChunkOffset > FileNum_GetFileSize(jpgFileNum) Then GoTo error_exitGetImageInfo

      If jpgChunkType = JPG_EndOfImage Or jpgChunkType = JPG_StartOfScan Then 'These two chunk types end the search
        Exit Do
      End If

      ' Gather data for APP0 chunk
      If (jpgChunkType = JPG_APP0) AndAlso (jpgDPIx = 0 And jpgDPIy = 0) Then
        ReDim jpgChunkBytes(jpgChunkLength - 1)   ' Dimension buffer to length to true length
        FileNum_Binary_GetBytes(jpgFileNum, jpgChunkOffset, -1, jpgChunkBytes)
        JPG_GetAPP0Info(jpgChunkBytes, jpgDPIx, jpgDPIy)
      End If

      ' Gather data for APP2 chunk
      If jpgChunkType = JPG_APP2 Then
        ReDim jpgChunkBytes(jpgChunkLength - 1)   ' Dimension buffer
        FileNum_Binary_GetBytes(jpgFileNum, jpgChunkOffset, -1, jpgChunkBytes)
        Dim iccChunkNum As Integer = 0
        Dim iccChunkTotal As Integer = 0
        JPG_GetAPP2Info(jpgChunkBytes, isICCprofilePresent, iccChunkNum, iccChunkTotal)
        If isICCprofilePresent Then
          jpgContainsICCprofile = True
        End If
      End If

      ' Gather data for Start of Frame chunk
      If jpgChunkType = JPG_StartOfFrame Or    'Baseline
         jpgChunkType = JPG_StartOfFrameES Or  'Extended Sequential
         jpgChunkType = JPG_StartOfFrameP Or   'Progressive
         jpgChunkType = JPG_StartOfFrameL Or   'Sequential lossless
         jpgChunkType = JPG_StartOfFrameDS Or  'Differential sequential
         jpgChunkType = JPG_StartOfFrameDP Or  'Differential progressive
         jpgChunkType = JPG_StartOfFrameDL Or  'Differential lossless
         jpgChunkType = JPG_StartOfFrameESA Or 'Arithmetic extended sequential
         jpgChunkType = JPG_StartOfFramePA Or  'Arithmetic progressive
         jpgChunkType = JPG_StartOfFrameLA Or  'Arithmetic lossless
         jpgChunkType = JPG_StartOfFrameDSA Or 'Arithmetic differential sequential
         jpgChunkType = JPG_StartOfFrameDPA Or 'Arithmetic differential progressive
         jpgChunkType = JPG_StartOfFrameDLA Then  'Arithmetic differential lossless
        ReDim jpgChunkBytes(jpgChunkLength - 1)   ' Dimension buffer
        FileNum_Binary_GetBytes(jpgFileNum, jpgChunkOffset, -1, jpgChunkBytes)
        JPG_GetStartOfFrameInfo(jpgChunkBytes, jpgWidth, jpgHeight, jpgBitsPerSample, jpgSamplesPerPixel)
        jpgBitsPerPixel = jpgBitsPerSample * jpgSamplesPerPixel
        jpgBitsPerComponent = jpgBitsPerSample
      End If

      jpgChunkOffset = jpgChunkOffset + jpgChunkLength

    Loop
    FileNum_Close(jpgFileNum)
    JPGread_GetImageInfo = True
    Exit Function

error_exitGetImageInfo:
    'Handler to trap the read error, but still close file.
    'This is needed because if the file is already open then the read fucntion
    'closes it when it encounters an error.  If the FileNum_Close function
    'is then called, an error occurs because you cannot close a file that
    'is not open.  This error handler eliminates that potential error condition.
    FileNum_Close(jpgFileNum)
    jpgWidth = 0
    jpgHeight = 0
    jpgDPIx = 0
    jpgDPIy = 0
    jpgBitsPerPixel = 0
    jpgBitsPerComponent = 0
    JPGread_GetImageInfo = False
    Exit Function

  End Function
  Private Function JPGfile_ReadChunk _
  (ByVal jpgFileName As String, _
  ByVal jpgChunkOffset As Long, _
  ByRef jpgChunkLength As Integer, _
  ByRef jpgChunkType As Byte, _
  Optional ByVal openFileNumber As Integer = -1) As Boolean
    ' This routine retrieves the chunk length and type, given its offset in the JPG
    ' file.  It is designed to allow reading the entire file without actually using
    ' the whole of the file.  The only used information is the chunk type to identify
    ' the chunk, and the chunk length, to get to the next chunk in the file.

    ' It reads from the jpgFileName at the specified chunk offset into the variables
    ' jpgChunkLength and jpgChunkType. The variable openFileNumber is the number
    ' of a previously opened file.  If it is not specified or it is -1, the file
    ' will be opened first then closed afterward.  If it represents the number of
    ' a previously open file then the file stays open after the function returns.

    ' Returns true if the file read succeeds.

    Dim jpgFileNum As Integer
    Dim lenbyteArray(3) As Byte

    If openFileNumber = -1 Then
      On Error GoTo error_exitJPGReadChunk
      FileNum_OpenBINARY_ReadOnly(jpgFileName, jpgFileNum)
      On Error GoTo 0
    Else 'file is already open and openFileNumber is the file number.
      jpgFileNum = openFileNumber
    End If

    Call FileNum_Binary_GetBytes(jpgFileNum, jpgChunkOffset, -1, lenbyteArray)
    jpgChunkType = lenbyteArray(1)
    If jpgChunkType = JPG_StartOfImage Then
      jpgChunkLength = 2
    Else
      jpgChunkLength = JPG_4BytesToLONG(0, 0, lenbyteArray(2), lenbyteArray(3)) + 2
    End If
    If openFileNumber < 1 Then FileNum_Close(jpgFileNum)
    JPGfile_ReadChunk = True
    Exit Function

error_exitJPGReadChunk:
    If openFileNumber < 1 Then FileNum_Close(jpgFileNum)
    JPGfile_ReadChunk = False
    jpgChunkType = 0
    jpgChunkLength = -1
    Exit Function
  End Function
  Public Function JPGread_GetICCprofileInfo(ByVal jpgFileName As String, ByRef iccByteArray() As Byte, ByRef iccByteCount As Integer, Optional ByVal jpgOffset As Long = 1) As Boolean
    ' This function returns the ICC profile data stored in the JPG image
    ' The chunk lengths are stored in 2-bytes using HI-LO byte order
    ' The JPG file is stored in network arrangement (HI-LO byte order)
    Dim jpgFileNum As Integer       ' The file number used for reading the JPG
    Dim jpgChunkLength As Integer   ' Holds the chunklength, start of chunk to before next chunk
    Dim jpgChunkType As Byte        ' Holds the chunk type
    Dim jpgChunkBytes() As Byte       ' Holds the raw binary chunk data
    Dim iccChunkNum As Integer          'The current ICC chunk number
    Dim iccTotalChunks As Integer       'The total number of chunks containing the ICC profile
    Dim isICCprofilePresent As Boolean  'True if the ICC profile is present
    Dim iccByteCountTemp As Integer     'Number of ICC bytes in each chunk iteration
    Dim jpgBytes() As Byte
    Dim jpgTest As Integer              'Test variable for chunk identifier
    Dim jpgChunkOffset As Long
    Dim byteArrayTemp(0) As Byte        'Dummy array to hold one-byte for default assignment
    iccByteCount = 0                    'Initialize the ICC byte count

    jpgChunkOffset = jpgOffset
    If jpgChunkOffset < 1 Then
      jpgChunkOffset = 1
    End If
    ' Open the file for reading
    On Error GoTo error_exitGetImageInfo
    FileNum_OpenBINARY_ReadOnly(jpgFileName, jpgFileNum)
    On Error GoTo 0

    ' Check that SOF marker is correct
    Const mrk As Integer = &HFFD8
    ReDim jpgBytes(1)

    'Check that the marker (first 2 bytes) is equal to SOF marker.
    FileNum_Binary_GetBytes(jpgFileNum, jpgChunkOffset, -1, jpgBytes)
    jpgTest = JPG_4BytesToLONG(0, 0, jpgBytes(0), jpgBytes(1))
    If jpgTest <> mrk Then ' Not the SOF marker
      GoTo error_exitGetImageInfo
    End If

    ' Loop through file until EOF, Start of Scan or ICC profile found
    Do
      JPGfile_ReadChunk(jpgFileName, jpgChunkOffset, jpgChunkLength, jpgChunkType, jpgFileNum)
      ' The file ended first (past the end the chunk reads as zeros)
      If jpgChunkOffset > FileNum_GetFileSize(jpgFileNum) Then GoTo error_exitGetImageInfo

      If jpgChunkType = JPG_EndOfImage Or jpgChunkType = JPG_StartOfScan Then Exit Do

      ' Gather data for APP2 chunk
      If jpgChunkType = JPG_APP2 Then
        ReDim jpgChunkBytes(jpgChunkLength - 1)
        FileNum_Binary_GetBytes(jpgFileNum, jpgChunkOffset, -1, jpgChunkBytes)
        JPG_GetAPP2Info_ICCdata(jpgChunkBytes, isICCprofilePresent, iccChunkNum, iccTotalChunks, byteArrayTemp, iccByteCountTemp)

        If isICCprofilePresent Then
          'Add bytes in byteArrayTemp to the byte array in JPG_GetICCprofileInfo
          ReDim Preserve iccByteArray(iccByteCount + iccByteCountTemp - 1)
          Array.Copy(byteArrayTemp, 0, iccByteArray, iccByteCount, iccByteCountTemp)
          iccByteCount = iccByteCount + iccByteCountTemp
        End If
      End If

      jpgChunkOffset = jpgChunkOffset + jpgChunkLength
    Loop
    FileNum_Close(jpgFileNum)
    JPGread_GetICCprofileInfo = True
    Exit Function

error_exitGetImageInfo:
    'Handler to trap the read error, but still close file.
    'This is needed because if the file is already open then the read fucntion
    'closes it when it encounters an error.  If the FileNum_Close function
    'is then called, an error occurs because you cannot close a file that
    'is not open.  This error handler eliminates that potential error condition.
    FileNum_Close(jpgFileNum)
    JPGread_GetICCprofileInfo = False
    Exit Function

  End Function

  Private Function JPG_4BytesToLONG _
     (ByVal ByteHigh As Byte, ByVal ByteMidH As Byte, _
      ByVal ByteMidL As Byte, ByVal ByteLow As Byte) As Integer

    'ABSTRACT
    'Returns the 4-byte value as an integer (4-byte value), given the four parts of the
    'integer in Big-Endian format (High Mh Ml Low).  The least significant byte of
    'the integer returned is defined as Low.
    '
    'Parameters Returns
    'ByteHigh   The 2^24 byte of the integer to convert (in Big-Endian format).
    'ByteMidH   The 2^16 byte of the integer to convert (in Big-Endian format).
    'ByteMidL   The 2^8 byte of the integer to convert (in Big-Endian format).
    'ByteLow    The 2^0 byte of the integer to convert (in Big-Endian format).
    'Function   The value of the Big-Endian formatted number converted to
    '           Intel standard integer format is returned as the function result.
    '
    Dim mlHigh As Integer = ByteHigh
    Dim mlLow As Integer
    Dim mlMidH As Integer = ByteMidH
    Dim mlMidL As Integer = ByteMidL
    mlLow = ByteLow
    Dim mlTemp2 As Integer

    If mlHigh > &H7F Then
      mlHigh = mlHigh Xor &H80
      mlTemp2 = mlHigh * &H1000000 + mlMidH * &H10000 + mlMidL * &H100 + mlLow
      mlTemp2 = CInt(mlTemp2 - 2147483648L)
    Else
      mlTemp2 = mlHigh * &H1000000 + mlMidH * &H10000 + mlMidL * &H100 + mlLow
    End If

    JPG_4BytesToLONG = mlTemp2
  End Function
  Public Function JPGfile_SetDPI _
  (ByVal jpgFileName As String, _
   ByVal jpgDPIx As Integer, _
   ByVal jpgDPIy As Integer, _
   Optional ByVal jpgOffset As Long = 1) As Boolean
    'This routine is not needed and was not written

  End Function
End Module
