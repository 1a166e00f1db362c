Option Strict Off
Option Explicit On
Module modJP2

    '-----------------
    'CONSTANTS
    'from JPEG-2000 Part 1 (Core) Specification (Aug 2000)
    '-----------------
    Private Const JP2_ChunkType_JP2Signature As String = "jP  "
    Private Const JP2_ChunkType_FileType As String = "ftyp"
    Private Const JP2_ChunkType_CompoundHeader As String = "mhdr"

    Private Const JP2_ChunkType_DataReference As String = "dtbl"
    Private Const JP2_ChunkType_PageCollection As String = "pcol"
    Private Const JP2_ChunkType_Label As String = "lbl "
    Private Const JP2_ChunkType_PageLabel As String = "pagl"
    Private Const JP2_ChunkType_PageTable As String = "pagt"
    Private Const JP2_ChunkType_Page As String = "page"
    Private Const JP2_ChunkType_PageHeader As String = "phdr"
    Private Const JP2_ChunkType_Resolution As String = "res "
    Private Const JP2_ChunkType_BaseColor As String = "bcol"
    Private Const JP2_ChunkType_LayoutObj As String = "lobj"
    Private Const JP2_ChunkType_LayoutObjHeader As String = "lhdr"
    Private Const JP2_ChunkType_Object As String = "objc"
    Private Const JP2_ChunkType_ObjectHeader As String = "ohdr"

    Private Const JP2_ChunkType_JP2Header As String = "jp2h"
    Private Const JP2_ChunkType_CodeStream As String = "jp2c"

    Private Const JP2_ChunkType_ImageHeader As String = "ihdr"
    Private Const JP2_ChunkType_BitsPerComponent As String = "bpcc"
    Private Const JP2_ChunkType_ColorSpec As String = "colr"
    Private Const JP2_ChunkType_PaletteBox As String = "pclr"
    Private Const JP2_ChunkType_CaptureResolution As String = "resc"
    Private Const JP2_ChunkType_DefaultResolution As String = "resd"
    Private Const JP2_ChunkType_FragmentTable As String = "ftbl"
    Private Const JP2_ChunkType_FragmentList As String = "flst"
    Private Const JP2_ChunkType_Fragment As String = "frag"

    Private Const JP2_ChunkType_CrossReference As String = "cref"
    Private Const JP2_ChunkType_MediaData As String = "mdat"
    Private Const JP2_ChunkType_Free As String = "free"
    Private Const JP2_ChunkType_StreamIdentifier As String = "stid"

    '-----------------
    ' ROUTINES
    '-----------------
    Private Function JP2file_ReadChunk(ByVal jp2FileName As String, ByVal jp2ChunkOffset As Long, ByRef jp2ChunkLength As Integer, ByRef jp2ChunkType As String, Optional ByVal openFileNumber As Integer = -1) As Boolean

        Dim iFile As Integer
        Dim jp2HeaderBytes(0 To 7) As Byte
        Dim iVar As Integer

        If openFileNumber = -1 Then
            'open the file for binary access
            On Error GoTo JP2file_ReadChunk_ErrorHandler
            FileNum_OpenBINARY(jp2FileName, iFile)
            On Error GoTo 0
        Else
            'use open file number
            iFile = openFileNumber
        End If

        'chunk length is stored in 1st 4 bytes
        FileNum_Binary_GetBytes((iFile), jp2ChunkOffset, -1, jp2HeaderBytes)
        jp2ChunkLength = JP2_4BytesToLONG(jp2HeaderBytes(0), jp2HeaderBytes(1), jp2HeaderBytes(2), jp2HeaderBytes(3))

        'chunk type is stored in next 4 bytes
        jp2ChunkType = ""
        For iVar = 4 To 7
            jp2ChunkType = jp2ChunkType & Chr(jp2HeaderBytes(iVar))
        Next iVar

        If openFileNumber = -1 Then
            'close the file
            FileNum_Close((iFile))
        End If

        'return success
        JP2file_ReadChunk = True

        Exit Function

JP2file_ReadChunk_ErrorHandler:

        If openFileNumber = -1 Then
            'close the file
            FileNum_Close((iFile))
        End If

        'reset return values
        JP2file_ReadChunk = False
        jp2ChunkType = CStr(0)
        jp2ChunkLength = -1

    End Function
    Private Sub JP2read_GetImageInfo_RESC(ByVal jp2FileNum As Integer, ByRef jp2DPIx As Integer, ByRef jp2DPIy As Integer, ByVal rescOffset As Long)

        Dim tempData() As Byte
        Dim numV As Integer
        Dim numH As Integer
        Dim denomV As Integer
        Dim denomH As Integer
        Dim expV As Integer
        Dim expH As Integer

        numV = 0 : numH = 0
        denomV = 0 : denomH = 0
        expV = 0 : expH = 0

        ReDim tempData(0 To 20)
        'get RESC Chunk (the data follows the 8 bytes of length and type)
        FileNum_Binary_GetBytes(jp2FileNum, rescOffset, 20, tempData)

        'extract data, see page 71 2000 Dec 15 Addendum for details on RESC/RESD tags.
        numV = JP2_4BytesToLONG(0, 0, tempData(8), tempData(9))
        denomV = JP2_4BytesToLONG(0, 0, tempData(10), tempData(11))
        numH = JP2_4BytesToLONG(0, 0, tempData(12), tempData(13))
        denomH = JP2_4BytesToLONG(0, 0, tempData(14), tempData(15))
        expV = tempData(16) : If expV > 127 Then expV = expV - 256
        expH = tempData(17) : If expH > 127 Then expH = expH - 256

        jp2DPIx = CInt(((numH / denomH * 10 ^ expH) / 39.3700787))
        jp2DPIy = CInt(((numV / denomV * 10 ^ expV) / 39.3700787))

    End Sub

    Public Function JP2read_GetImageInfo(ByVal jp2FileName As String, ByRef jp2Width As Integer, ByRef jp2Height As Integer, ByRef jp2DPIx As Integer, ByRef jp2DPIy As Integer, ByRef jp2BitsPerPixel As Integer, ByRef jp2BitsPerComponent As Integer, Optional ByVal jp2Offset As Long = 1) As Boolean

        Dim iFile As Integer
        Dim jp2ChunkLength As Integer
        Dim jp2ChunkType As String
        Dim jp2ChunkBytes() As Byte
        Dim jp2Check As Integer
        Dim iOffsetPosition As Long

        Dim ij2kDPIx As Integer, ij2kDPIy As Integer

        'Set DPI to 0 (unknown)
        jp2DPIx = 0
        jp2DPIy = 0

        'iOffsetPosition should never be less than 1
        iOffsetPosition = jp2Offset : If iOffsetPosition < 1 Then iOffsetPosition = 1

        'open file for binary access (first fail-point)
        On Error GoTo JP2read_GetImageInfo_ErrorHandler
        FileNum_OpenBINARY_ReadOnly(jp2FileName, iFile)
        On Error GoTo 0

        jp2ChunkType = ""

        'get PASS data
        ReDim jp2ChunkBytes(1)
        FileNum_Binary_GetBytes((iFile), iOffsetPosition, -1, jp2ChunkBytes)
        jp2Check = JP2_4BytesToLONG(0, 0, jp2ChunkBytes(0), jp2ChunkBytes(1))

        'Loop Until first boxes Found, then quit.
        ij2kDPIx = 0
        ij2kDPIy = 0

        Do

            'Get Chunk Type and length to provide offset for next increment
            JP2file_ReadChunk(jp2FileName, iOffsetPosition, jp2ChunkLength, jp2ChunkType, iFile)

            If jp2ChunkType = JP2_ChunkType_JP2Header Or jp2ChunkType = JP2_ChunkType_Resolution Then

                'these boxes contain further boxes: skip only the 8-byte box header
                'so that the contained boxes are read next
                jp2ChunkLength = 8

            End If

            If jp2ChunkType = JP2_ChunkType_CaptureResolution Then

                'found RESC chunk - process immediately as may need to return
                'values (depending if is initialised (non zero before assigning
                JP2read_GetImageInfo_RESC((iFile), jp2DPIx, jp2DPIy, iOffsetPosition)

            End If

            If jp2ChunkType = JP2_ChunkType_CodeStream Then

                If Not J2Kread_GetImageInfo(jp2FileName, jp2Width, jp2Height, ij2kDPIx, ij2kDPIy, jp2BitsPerPixel, jp2BitsPerComponent, iOffsetPosition + 8) Then GoTo JP2read_GetImageInfo_ErrorHandler

                'Break Loop - Jp2c Is Last Sequenced Box
                If jp2DPIx = 0 Then jp2DPIx = ij2kDPIx
                If jp2DPIy = 0 Then jp2DPIy = ij2kDPIy

                Exit Do

            End If

            'a box of length 0 runs to the end of the file, and past the end the length reads as 0:
            'either way no code-stream box follows
            If jp2ChunkLength = 0 Then GoTo JP2read_GetImageInfo_ErrorHandler

            'increment offset for next read
            iOffsetPosition = iOffsetPosition + jp2ChunkLength

        Loop

        'close the file
        FileNum_Close((iFile))

        'return success
        JP2read_GetImageInfo = True

        Exit Function

JP2read_GetImageInfo_ErrorHandler:

        'close the file
        FileNum_Close((iFile))

        'reset values
        jp2Width = 0
        jp2Height = 0
        jp2DPIx = 0
        jp2DPIy = 0
        jp2BitsPerPixel = 0
        jp2BitsPerComponent = 0

        'failed
        JP2read_GetImageInfo = False

    End Function

    Private Function JP2_4BytesToLONG(ByVal ByteHigh As Byte, ByVal ByteMidH As Byte, ByVal ByteMidL As Byte, ByVal ByteLow As Byte) As Integer 'changes 4 bytes to 1 long integer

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
        JP2_4BytesToLONG = ii

    End Function

End Module
