Option Strict Off
Option Explicit On
Module modJ2K

    '-----------------
    'CONSTANTS
    'from JPEG-2000 Part 1 (Core) Specification (Aug 2000)
    '-----------------

    'MAIN HEADER
    Private Const J2K_ChunkType_SOC As Byte = &H4F 'Start Of Codestream
    Private Const J2K_ChunkType_SIZ As Byte = &H51 'Image and tile Size
    Private Const J2K_ChunkType_COD As Byte = &H52 'Coding Style Default
    Private Const J2K_ChunkType_COC As Byte = &H53 'Coding Style Component
    Private Const J2K_ChunkType_TLM As Byte = &H55 'Tile-part Lengths
    Private Const J2K_ChunkType_PLM As Byte = &H57 'Packet Length, Main header
    Private Const J2K_ChunkType_PLT As Byte = &H58 'Packet Length, Tile-part header
    Private Const J2K_ChunkType_PPM As Byte = &H60 'Packed Packet headers, Main header
    Private Const J2K_ChunkType_PPT As Byte = &H61 'Packed Packet headers, Tile-part header
    Private Const J2K_ChunkType_QCD As Byte = &H5C 'Quantization Default
    Private Const J2K_ChunkType_QCC As Byte = &H5D 'Quantization Component
    Private Const J2K_ChunkType_RGN As Byte = &H5E 'Region of Interest
    Private Const J2K_ChunkType_POD As Byte = &H5F 'Progression Order Default
    Private Const J2K_ChunkType_CME As Byte = &H64 'Comment and Extension

    'TILE-PART HEADER
    Private Const J2K_ChunkType_SOT As Byte = &H90 'Start Of Tile-part
    Private Const J2K_ChunkType_SOP As Byte = &H91 'Start Of Packet
    Private Const J2K_ChunkType_EPH As Byte = &H92 'End of Packet Header

    'DATA
    Private Const J2K_ChunkType_SOD As Byte = &H93 'Start Of Data
    Private Const J2K_ChunkType_EOC As Byte = &HD9 'End Of Codestream

    '-----------------
    'ROUTINES
    '-----------------

    Public Function J2Kread_GetImageInfo(ByVal j2kFileName As String, ByRef j2kWidth As Integer, ByRef j2kHeight As Integer, ByRef j2kDPIx As Integer, ByRef j2kDPIy As Integer, ByRef j2kBitsPerPixel As Integer, ByRef j2kBitsPerComponent As Integer, Optional ByVal j2kOffset As Long = 1) As Boolean

        Dim iFile As Integer
        Dim j2kChunkLength As Integer
        Dim j2kChunkBytes() As Byte
        Dim j2kChunkType As Byte
        Dim j2kCheck As Integer
        Dim j2kNumComponents As Integer
        Dim j2kOffsetPosition As Long

        j2kDPIx = 0
        j2kDPIy = 0

        'j2kOffsetPosition should never be less than 1
        j2kOffsetPosition = j2kOffset : If j2kOffsetPosition < 1 Then j2kOffsetPosition = 1

        'open file for binary access (first fail-point)
        On Error GoTo J2Kread_GetImageInfo_ErrorHandler
        FileNum_OpenBINARY(j2kFileName, iFile)
        On Error GoTo 0

        'define required value for Pass/Fail test
        Const j2kHEX_PassStart As Integer = &HFF4F 'Pass to Start of Codestream

        'get PASS data
        ReDim j2kChunkBytes(1)
        FileNum_Binary_GetBytes((iFile), j2kOffsetPosition, -1, j2kChunkBytes)
        j2kCheck = J2K_4BytesToLONG(0, 0, j2kChunkBytes(0), j2kChunkBytes(1))

        'check PASS status (fail if test fails)
        If j2kCheck <> j2kHEX_PassStart Then GoTo J2Kread_GetImageInfo_ErrorHandler

        'Loop until end of Main Header
        Do Until j2kChunkType = J2K_ChunkType_SOD Or j2kChunkType = J2K_ChunkType_EOC

            'Get Chunk Type
            J2Kfile_ReadChunk(j2kFileName, j2kOffsetPosition, j2kChunkLength, j2kChunkType, iFile)

            'the file ended first (past the end the chunk reads as zeros)
            If j2kOffsetPosition > FileNum_GetFileSize(iFile) Then GoTo J2Kread_GetImageInfo_ErrorHandler

            'Get Info Based on Chunk Type
            If j2kChunkType = J2K_ChunkType_SIZ Then

                'resize array and get the bytes
                ReDim j2kChunkBytes(j2kChunkLength - 1)
                FileNum_Binary_GetBytes((iFile), j2kOffsetPosition, -1, j2kChunkBytes)

                'extract the data from the bytes
                J2K_GetSIZinfo(j2kChunkBytes, j2kWidth, j2kHeight, j2kNumComponents, j2kBitsPerComponent, j2kBitsPerPixel)

            End If

            'increment offset for next read
            j2kOffsetPosition = j2kOffsetPosition + j2kChunkLength

        Loop

        'close the file
        FileNum_Close((iFile))

        'return success
        J2Kread_GetImageInfo = True

        Exit Function

J2Kread_GetImageInfo_ErrorHandler:

        'close the file
        FileNum_Close((iFile))

        'reset values
        j2kWidth = 0
        j2kHeight = 0
        j2kDPIx = 0
        j2kDPIy = 0
        j2kBitsPerPixel = 0
        j2kBitsPerComponent = 0

        'failed
        Exit Function

    End Function

    Private Function J2K_4BytesToLONG(ByVal ByteHigh As Byte, ByVal ByteMidH As Byte, ByVal ByteMidL As Byte, ByVal ByteLow As Byte) As Integer 'changes 4 bytes to 1 long integer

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
        J2K_4BytesToLONG = ii

    End Function

    Private Function J2Kfile_ReadChunk(ByVal j2kFileName As String, ByVal j2kChunkOffset As Long, ByRef j2kChunkLength As Integer, ByRef j2kChunkType As Byte, Optional ByVal openFileNumber As Integer = -1) As Boolean

        Dim iFile As Integer
        Dim j2kHeaderBytes(3) As Byte

        If openFileNumber = -1 Then
            'open the file for binary access
            On Error GoTo J2Kfile_ReadChunk_ErrorHandler
            FileNum_OpenBINARY(j2kFileName, iFile)
            On Error GoTo 0
        Else
            'use open file number
            iFile = openFileNumber
        End If

        'get chunk info
        FileNum_Binary_GetBytes((iFile), j2kChunkOffset, -1, j2kHeaderBytes)
        j2kChunkType = j2kHeaderBytes(1)

        'determine chunk length
        If j2kChunkType = J2K_ChunkType_SOC Then
            'Start of Codestream has no data
            j2kChunkLength = 2
        Else
            'all other markers have data
            j2kChunkLength = J2K_4BytesToLONG(0, 0, j2kHeaderBytes(2), j2kHeaderBytes(3)) + 2
        End If

        If openFileNumber = -1 Then
            'close the file
            FileNum_Close((iFile))
        End If

        'return success
        J2Kfile_ReadChunk = True

        Exit Function

J2Kfile_ReadChunk_ErrorHandler:

        If openFileNumber = -1 Then
            'close the file
            FileNum_Close((iFile))
        End If

        'reset return values
        J2Kfile_ReadChunk = False
        j2kChunkType = 0
        j2kChunkLength = -1

    End Function

    Private Sub J2K_GetSIZinfo(ByRef j2kChunkBytes() As Byte, ByRef j2kWidth As Integer, ByRef j2kHeight As Integer, ByRef j2kNumComponents As Integer, ByRef j2kBitsPerComponent As Integer, ByRef j2kBitsPerPixel As Integer)

        Dim iComp As Integer

        'get width and height from bytes
        j2kWidth = J2K_4BytesToLONG(j2kChunkBytes(6), j2kChunkBytes(7), j2kChunkBytes(8), j2kChunkBytes(9))
        j2kHeight = J2K_4BytesToLONG(j2kChunkBytes(10), j2kChunkBytes(11), j2kChunkBytes(12), j2kChunkBytes(13))

        'get number of components
        j2kNumComponents = J2K_4BytesToLONG(0, 0, j2kChunkBytes(38), j2kChunkBytes(39))
        j2kBitsPerPixel = 0
        j2kBitsPerComponent = 0 'make sure this is set below or 0 will be returned.
        For iComp = 0 To j2kNumComponents - 1

            'Get Pixel Depth And Component Depth (bit 7 of the depth byte marks signed values)
            j2kBitsPerPixel = j2kBitsPerPixel + ((j2kChunkBytes(40 + (iComp * 3)) And &H7F) + 1)
            j2kBitsPerComponent = (j2kChunkBytes(40 + (iComp * 3)) And &H7F) + 1

        Next iComp

        'if 1 Component (and Greyscale image) the Bits Per Pixel
        'value returned equals the Bits Per Component value returned
        If j2kNumComponents = 1 Then j2kBitsPerComponent = j2kBitsPerPixel

    End Sub
End Module
