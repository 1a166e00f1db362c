Option Strict Off
Option Explicit On
Module modJB2

    '-----------------
    'CONSTANTS
    '-----------------

    'SEGMENT HEADER FLAG (Type)
    ' TYPE	       MNEMONIC   DESCRIPTION                 Jul 1999
    ' 0             sydic     Symbol Dictionary segment
    ' 4	            intr	  Intermediate  Text region
    ' 6	            imtr	  Immediate  Text region
    ' 7	            imltr	  Immediate Lossless Text
    ' region
    ' 16            padic 	  Pattern Dictionary segment
    ' 20	        inhr	  Intermediate  Halftone
    ' region
    ' 22	        imhr	  Immediate  Halftone region
    ' 23	        imlhr	  Immediate Lossless
    ' Halftone region
    ' 36	        ingr	  Intermediate Generic
    ' region
    ' 38	        imgr	  Immediate  Generic region
    ' 39	        imlgr	  Immediate Lossless Generic
    ' region
    ' 40            ingrr     Intermediate Generic Refinement region
    ' 42            imgrr     Immediate Generic Refinement region
    ' 43            imlgrr    Immediate Lossless Generic Refinement region
    ' 48	        pginf  	  Page Information segment
    ' 49	        endpg	  End of page segment
    ' 50	        endst	  End Of Stripe segment
    ' 51	        endfl	  End of File segment
    ' 52            profs     Embedded stream segment
    ' 53            tabls     Huffman Table segment
    ' 54-61            Reserved
    ' 62            xtnsn     Extension Segment
    ' 63            Reserved
    '
    Public Const JB2_SEGTYPE_SYDIC As Byte = &H0
    Public Const JB2_SEGTYPE_INTR As Byte = &H4
    Public Const JB2_SEGTYPE_IMTR As Byte = &H6
    Public Const JB2_SEGTYPE_IMLTR As Byte = &H7
    Public Const JB2_SEGTYPE_PADIC As Byte = &H10
    Public Const JB2_SEGTYPE_INHR As Byte = &H14
    Public Const JB2_SEGTYPE_IMHR As Byte = &H16
    Public Const JB2_SEGTYPE_IMLHR As Byte = &H17
    Public Const JB2_SEGTYPE_INGR As Byte = &H24
    Public Const JB2_SEGTYPE_IMGR As Byte = &H26
    Public Const JB2_SEGTYPE_IMLGR As Byte = &H27
    Public Const JB2_SEGTYPE_INGRR As Byte = &H28
    Public Const JB2_SEGTYPE_IMGRR As Byte = &H2A
    Public Const JB2_SEGTYPE_IMLGRR As Byte = &H2B
    Public Const JB2_SEGTYPE_PGINF As Byte = &H30
    Public Const JB2_SEGTYPE_ENDPG As Byte = &H31
    Public Const JB2_SEGTYPE_ENDST As Byte = &H32
    Public Const JB2_SEGTYPE_ENDFL As Byte = &H33
    Public Const JB2_SEGTYPE_PROFS As Byte = &H34
    Public Const JB2_SEGTYPE_TABLS As Byte = &H35
    Public Const JB2_SEGTYPE_XTNSN As Byte = &H3E

    '-----------------
    'FUNCTIONS
    '-----------------

    Public Function JB2read_GetImageInfo(ByVal jb2FileName As String, ByRef jb2Width As Integer, ByRef jb2Height As Integer, ByRef jb2DPIx As Integer, ByRef jb2DPIy As Integer, Optional ByVal jb2Offset As Long = 1) As Boolean

        Dim iFile As Integer
        Dim blnOrganisation As Boolean
        Dim shOrganisation As Short
        Dim jb2Header As String
        Dim jb2FileHeader As String
        Dim jb2HeaderBytes() As Byte
        Dim jb2SegmentOffset As Long
        Dim jb2SegmentLength As Integer
        Dim jb2SegmentType As Byte

        'Set DPI to 0 (unknown)
        jb2DPIx = 0
        jb2DPIy = 0

        'set offset to a minimum of 1
        jb2SegmentOffset = jb2Offset : If jb2SegmentOffset < 1 Then jb2SegmentOffset = 1

        'JBIG-2 File Format File Header
        ' Length 9 bytes.
        ' Bytes of data:
        ' 1       ID String 0x97          
        ' 2-7     ID String 0x4A42325PCFF 
        ' 8       Bit 0: File organisation type. 1 = Sequential, 0 = Random Access.
        '             Bits 1-7:  Reserved   0
        ' 9 	 If Bit 1 in 8th byte says the number of pages is unknown then No of Pages is omitted here
        '          ELSE No of Pages  4 byte int.

        'open file for binary access (first fail-point)
        On Error GoTo JB2read_GetImageInfo_ErrorHandler
        FileNum_OpenBINARY(jb2FileName, iFile)
        On Error GoTo 0

        'ID Strings at the start of file
        jb2FileHeader = Chr(&H97) & "JB2" & vbCrLf & Chr(&H1A) & vbLf
        jb2Header = Space$(8)
        FileNum_Binary_GetString((iFile), jb2Offset, -1, jb2Header)

        'if ID string not found, then is not Jb2 file.
        If jb2Header <> jb2FileHeader Then GoTo JB2read_GetImageInfo_ErrorHandler

        'Bit 0: File organisation type. 1 = Sequential, 0 = Random Access.
        '--Bits 1-7:  Reserved   0

        'Nb: Don't forget that the bit 1s and 0s are backwards in a byte. 
        'What look like the 1st bits in a byte are really the 7th).
        'Get byte containing above data.
        ReDim jb2HeaderBytes(1)
        FileNum_Binary_GetBytes((iFile), jb2SegmentOffset + 8, -1, jb2HeaderBytes)
        blnOrganisation = jb2HeaderBytes(0) Mod 2 = 1
        shOrganisation = jb2HeaderBytes(0) Mod 2
        jb2HeaderBytes(0) = CShort(jb2HeaderBytes(0)) - shOrganisation
        jb2HeaderBytes(0) = CShort(jb2HeaderBytes(0)) / 2

        'the first segment follows the 9-byte file header and the 4-byte number of pages,
        'which is left out when the number of pages is unknown (bit 1, now bit 0)
        jb2SegmentOffset = jb2SegmentOffset + 9
        If jb2HeaderBytes(0) Mod 2 = 0 Then jb2SegmentOffset = jb2SegmentOffset + 4

        'Read in all segments (each header followed by its data, as a sequential file has them)
        'until the page information segment or the end of the file
        Do

            JB2file_ReadSegment(jb2FileName, jb2SegmentOffset, jb2SegmentLength, jb2SegmentType, iFile)

            If jb2SegmentType = JB2_SEGTYPE_PGINF Then

                'its data follows the 11-byte segment header: width, height, then the
                'horizontal and vertical resolution in pixels per metre (0 if unknown)
                ReDim jb2HeaderBytes(15)
                FileNum_Binary_GetBytes((iFile), jb2SegmentOffset + 11, -1, jb2HeaderBytes)
                jb2Width = JB2_4BytesToLONG(jb2HeaderBytes(0), jb2HeaderBytes(1), jb2HeaderBytes(2), jb2HeaderBytes(3))
                jb2Height = JB2_4BytesToLONG(jb2HeaderBytes(4), jb2HeaderBytes(5), jb2HeaderBytes(6), jb2HeaderBytes(7))
                jb2DPIx = CInt(JB2_4BytesToLONG(jb2HeaderBytes(8), jb2HeaderBytes(9), jb2HeaderBytes(10), jb2HeaderBytes(11)) / 39.3700787)
                jb2DPIy = CInt(JB2_4BytesToLONG(jb2HeaderBytes(12), jb2HeaderBytes(13), jb2HeaderBytes(14), jb2HeaderBytes(15)) / 39.3700787)

                'close the file
                FileNum_Close((iFile))

                JB2read_GetImageInfo = True

                Exit Function

            End If

            jb2SegmentOffset = jb2SegmentOffset + jb2SegmentLength

        Loop Until jb2SegmentOffset > FileNum_GetFileSize(iFile)

JB2read_GetImageInfo_ErrorHandler:

        'close the file
        FileNum_Close((iFile))

        'reset values
        jb2Width = 0
        jb2Height = 0
        jb2DPIx = 0
        jb2DPIy = 0

        JB2read_GetImageInfo = False

    End Function

    '-----------------
    ' ROUTINES (private)
    '-----------------

    Private Function JB2file_ReadSegment(ByVal jb2FileName As String, ByVal jb2SegmentOffset As Long, ByRef jb2SegmentLength As Integer, ByRef jb2SegmentType As Byte, Optional ByVal openFileNumber As Integer = -1) As Boolean

        Dim iFile As Integer
        Dim jb2SegmentHeader() As Byte
        Dim jb2SegmentFlags As Integer
        Dim jb2SegmentPageNumber As Integer
        Dim jb2SegmentDataLength As Integer

        If openFileNumber = -1 Then
            'open the file for binary access
            On Error GoTo JB2file_ReadSegment_ErrorHandler
            FileNum_OpenBINARY(jb2FileName, iFile)
            On Error GoTo 0
        Else
            'use open file number
            iFile = openFileNumber
        End If

        'get segment info
        ReDim jb2SegmentHeader(0 To 20)
        FileNum_Binary_GetBytes((iFile), jb2SegmentOffset, -1, jb2SegmentHeader)

        'Extract data from header
        jb2SegmentFlags = JB2_4BytesToLONG(jb2SegmentHeader(0), jb2SegmentHeader(1), jb2SegmentHeader(2), jb2SegmentHeader(3))
        jb2SegmentType = jb2SegmentHeader(4) And &H3F 'bits 0-5; bits 6-7 are flags
        jb2SegmentPageNumber = jb2SegmentHeader(5)

        'get data length
        jb2SegmentDataLength = JB2_4BytesToLONG(jb2SegmentHeader(7), jb2SegmentHeader(8), jb2SegmentHeader(9), jb2SegmentHeader(10))
        jb2SegmentLength = jb2SegmentDataLength + 11 'add 11 bytes for header

        If openFileNumber = -1 Then
            'close the file
            FileNum_Close((iFile))
        End If

        'return success
        JB2file_ReadSegment = True

        Exit Function

JB2file_ReadSegment_ErrorHandler:

        If openFileNumber = -1 Then
            'close the file
            FileNum_Close((iFile))
        End If

        'reset return values
        JB2file_ReadSegment = False
        jb2SegmentType = 0
        jb2SegmentLength = -1

    End Function

    Private Function JB2_4BytesToLONG(ByVal ByteHigh As Byte, ByVal ByteMidH As Byte, ByVal ByteMidL As Byte, ByVal ByteLow As Byte) As Integer 'changes 4 bytes to 1 long integer

        Dim i0 As Integer, i1 As Integer, i2 As Integer, i3 As Integer
        Dim ii As Integer

        i0 = ByteHigh
        i1 = ByteMidH
        i2 = ByteMidL
        i3 = ByteLow

        If i0 > 127 Then
            i0 = i0 Xor 128
            ii = (i0 * 16777216) + (i1 * 65536) + (i2 * 256) + i3
            'note: this is really bizarre and is probably a misinterpretation
            ''      of two's-compliment
            ii = ii - 2147483648
        Else
            ii = (i0 * 16777216) + (i1 * 65536) + (i2 * 256) + i3
        End If

        'return result
        JB2_4BytesToLONG = ii

    End Function

End Module
