Option Explicit On
Imports System.Runtime.InteropServices
''' <summary>
''' File access layer working on numeric handles. FileAPI_ routines take 0-based offsets and report
''' failure through their return value. FileNum_ routines take 1-based offsets and raise
''' vbObjectError + 513 on failure. In both, a negative offset means the current pointer.
''' </summary>
Module modFileAPI
    ' Kernel32 APIs
    Private Declare Sub CopyMemory_FromBYTEtoINT32 Lib "kernel32" Alias "RtlMoveMemory" (ByRef lpvDest As Int32, ByRef lpvSource As Byte, ByVal cbCopy As Int32)
    Private Declare Sub CopyMemory_FromINT32toBYTE Lib "kernel32" Alias "RtlMoveMemory" (ByRef lpvDest As Byte, ByRef lpvSource As Int32, ByVal cbCopy As Int32)
    Private Declare Sub CopyMemory_FromBYTEtoINT64 Lib "kernel32" Alias "RtlMoveMemory" (ByRef lpvDest As Int64, ByRef lpvSource As Byte, ByVal cbCopy As Int32)
    Private Declare Sub CopyMemory_FromINT64toBYTE Lib "kernel32" Alias "RtlMoveMemory" (ByRef lpvDest As Byte, ByRef lpvSource As Int64, ByVal cbCopy As Int32)

    Private Declare Function DeviceIoControl_NoUDT Lib "kernel32" Alias "DeviceIoControl" (ByVal hDevice As Int32, ByVal dwIoControlCode As Int32, ByRef lpInBuffer As Byte, ByVal nInBufferSize As Int32, ByRef lpOutBuffer As Byte, ByVal nOutBufferSize As Int32, ByRef lpBytesReturned As Byte, ByRef lpOverlapped As Byte) As Int32
    Private Const FSCTL_SET_SPARSE As Int32 = &H900C4
    Private Const FSCTL_SET_ZERO_DATA As Int32 = &H980C8
    Private Const FILEZERODATAINFO_UDTsize As Int32 = 16
    Private Const SECURITY_ATTRIBUTES_UDTsize As Int32 = 12

    Private Declare Function CreateFile98_NoUDT Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Int32, ByVal dwShareMode As Int32, ByVal lpSecurityAttributes As Int32, ByVal dwCreationDisposition As Int32, ByVal dwFlagsAndAttributes As Int32, ByVal hTemplateFile As Int32) As Int32
    ''' <summary>
    ''' Declared Unicode so the name reaches CreateFileW as UTF-16, which the \\?\ long-path form
    ''' needs. The other string APIs declared here are the ANSI versions.
    ''' </summary>
    Private Declare Unicode Function CreateFileW_NoUDT Lib "kernel32.dll" Alias "CreateFileW" (ByVal lpFileName As String, ByVal dwDesiredAccess As Int32, ByVal dwShareMode As Int32, ByRef lpSecurityAttributes As Byte, ByVal dwCreationDisposition As Int32, ByVal dwFlagsAndAttributes As Int32, ByVal hTemplateFile As Int32) As Int32
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Int32) As Int32
    Private Declare Function DeleteFile Lib "kernel32" Alias "DeleteFileA" (ByVal lpFileName As String) As Int32
    Private Declare Function GetLastError Lib "kernel32" () As Int32
    Private Declare Function SetEndOfFile Lib "kernel32" (ByVal hFile As Int32) As Int32
    Private Declare Function SetFilePointer Lib "kernel32" (ByVal hFile As Int32, ByVal lDistanceToMove As Int32, ByRef lpDistanceToMoveHigh As Int32, ByVal dwMoveMethod As Int32) As Int32
    Private Declare Function WriteFile_NoUDT Lib "kernel32" Alias "WriteFile" (ByVal hFile As Int32, ByRef lpBuffer As Byte, ByVal nNumberOfBytesToWrite As Int32, ByRef lpNumberOfBytesWritten As Int32, ByVal lpOverlapped As Int32) As Int32
    Private Declare Function ReadFile_NoUDT Lib "kernel32" Alias "ReadFile" (ByVal hFile As Int32, ByRef lpBuffer As Byte, ByVal nNumberOfBytesToRead As Int32, ByRef lpNumberOfBytesRead As Int32, ByVal lpOverlapped As Int32) As Int32
    Private Declare Function CopyFile Lib "kernel32" Alias "CopyFileA" (ByVal lpExistingFileName As String, ByVal lpNewFileName As String, ByVal bFailIfExists As Int32) As Int32
    Private Declare Function MoveFile Lib "kernel32" Alias "MoveFileA" (ByVal lpExistingFileName As String, ByVal lpNewFileName As String) As Int32
    Private Declare Function SetFileAttributes Lib "kernel32" Alias "SetFileAttributesA" (ByVal lpFileName As String, ByVal dwFileAttributes As Int32) As Int32
    Private Declare Function GetFileAttributes Lib "kernel32" Alias "GetFileAttributesA" (ByVal lpFileName As String) As Int32
    Private Declare Function SetCurrentDirectory Lib "kernel32" Alias "SetCurrentDirectoryA" (ByVal lpPathName As String) As Int32
    Private Declare Function GetCurrentDirectory Lib "kernel32" Alias "GetCurrentDirectoryA" (ByVal nBufferLength As Int32, ByVal lpBuffer As String) As Int32
    Private Declare Function CreateDirectory_NoUDT Lib "kernel32" Alias "CreateDirectoryA" (ByVal lpPathName As String, ByRef lpSecurityAttributes As Byte) As Int32
    Private Declare Function RemoveDirectory Lib "kernel32" Alias "RemoveDirectoryA" (ByVal lpPathName As String) As Int32
    Private Declare Function GetDiskFreeSpace Lib "kernel32" Alias "GetDiskFreeSpaceA" (ByVal lpRootPathName As String, ByRef lpSectorsPerCluster As Int32, ByRef lpBytesPerSector As Int32, ByRef lpNumberOfFreeClusters As Int32, ByRef lpTotalNumberOfClusters As Int32) As Int32
    Private Declare Function FindFirstFile_NoUDT Lib "kernel32" Alias "FindFirstFileA" (ByVal lpFileName As String, ByRef lpFindFileData As Byte) As Int32
    Private Declare Function FindNextFile_NoUDT Lib "kernel32" Alias "FindNextFileA" (ByVal hFindFile As Int32, ByRef lpFindFileData As Byte) As Int32
    Private Declare Function FindClose Lib "kernel32" (ByVal hFindFile As Int32) As Int32

    Private Const GENERIC_READ As Int32 = &H80000000
    Private Const GENERIC_WRITE As Int32 = &H40000000
    Private Const CREATE_NEW As Int32 = 1
    Private Const CREATE_ALWAYS As Int32 = 2
    Private Const OPEN_EXISTING As Int32 = 3
    Private Const FILE_SHARE_READ As Int32 = &H1
    Private Const FILE_SHARE_WRITE As Int32 = &H2
    Private Const FILE_SHARE_NONE As Int32 = &H0
    Private Const FILE_BEGIN As Int32 = &H0
    Private Const FILE_CURRENT As Int32 = &H1
    Private Const FILE_END As Int32 = &H2
    ''' <summary>
    ''' 44 bytes of fixed fields, a 260-byte ANSI name and a 14-byte short name: 44 + 260 + 14 =
    ''' 318.
    ''' </summary>
    Private Const WIN32_FIND_DATA_UDTsize As Int32 = 318
    Private Const W32FD_MAX_PATH As Int32 = 260

    Private Const FILE_ATTRIBUTE_READONLY As Int32 = &H1
    Private Const FILE_ATTRIBUTE_HIDDEN As Int32 = &H2
    Private Const FILE_ATTRIBUTE_SYSTEM As Int32 = &H4
    Private Const FILE_ATTRIBUTE_DIRECTORY As Int32 = &H10
    Private Const FILE_ATTRIBUTE_ARCHIVE As Int32 = &H20
    Private Const FILE_ATTRIBUTE_NORMAL As Int32 = &H80
    Private Const FILE_ATTRIBUTE_TEMPORARY As Int32 = &H100
    Private Const FILE_ATTRIBUTE_COMPRESSED As Int32 = &H800

    Private Const SHGFI_ICON As Int32 = &H100
    Private Const SHGFI_DISPLAYNAME As Int32 = &H200
    Private Const SHGFI_TYPENAME As Int32 = &H400
    Private Const SHGFI_ATTRIBUTES As Int32 = &H800
    Private Const SHGFI_ICONLOCATION As Int32 = &H1000
    Private Const SHGFI_EXETYPE As Int32 = &H2000
    Private Const SHGFI_SYSICONINDEX As Int32 = &H4000
    Private Const SHGFI_LINKOVERLAY As Int32 = &H8000
    Private Const SHGFI_SELECTED As Int32 = &H10000
    Private Const SHGFI_LARGEICON As Int32 = &H0
    Private Const SHGFI_SMALLICON As Int32 = &H1
    Private Const SHGFI_OPENICON As Int32 = &H2
    Private Const SHGFI_SHELLICONSIZE As Int32 = &H4
    Private Const SHGFI_PIDL As Int32 = &H8
    Private Const SHGFI_USEFILEATTRIBUTES As Int32 = &H10
    ''' <summary>
    ''' Three 4-byte fields, a 260-byte display name and an 80-byte type name: 12 + 260 + 80 = 352.
    ''' </summary>
    Private Const SHFILEINFO_UDTsize As Int32 = 352

    Private Declare Function SHGetFileInfo_NoUDT Lib "shell32.dll" Alias "SHGetFileInfoA" (ByVal pszPath As String, ByVal dwFileAttributes As Int32, ByRef psfi As Byte, ByVal cbFileInfo As Int32, ByVal uFlags As Int32) As IntPtr
    Private Declare Function GetShortPathNameA Lib "kernel32" (ByVal lpszLongPath As String, ByVal lpszShortPath As String, ByVal cchBuffer As Int32) As Int32
    Private Const OVERLAPPED_UDTsize As Int32 = 20
    ' End kernel32 APIs

    Private FileAPI_OpenFileCount As Int32
    ''' <summary>
    ''' Used off Windows NT only. Streams opened by FileAPI_OpenFile* stay here so their
    ''' handles remain valid until FileAPI_CloseFile. Entries 0 to FSHcount-1 are in use, and the
    ''' array may hold a spare slot.
    ''' </summary>
    Private FSHarray(0) As IO.FileStream
    Private FSHcount As Int32 = 0

    Public Function TempFile_GetTempPath() As String
        Return (System.IO.Path.GetTempPath())
    End Function
    Public Function TempFile_GetTempFile() As String
        ' Path.GetTempFileName creates an empty file with that name, so the caller owns it and
        ' must delete it.
        Return (System.IO.Path.GetTempFileName())
    End Function

    Public Function File_MoveFile(ByVal inpFile As String, ByVal dstFile As String, ByVal overwriteFile As Boolean) As Boolean
        '======================================================
        ' Move File from one folder to another.  An existing
        '  file with the same name in the destination path
        '  is deleted first.
        '======================================================
        Dim retVal As Boolean = False
        Dim delOK As Boolean = True

        ' An existing destination is deleted first through File_Delete, so the destination needs a
        ' backslash in its path, and wildcards in its name are expanded. If that delete fails,
        ' nothing is moved and False is returned.
        If System.IO.File.Exists(dstFile) Then
            delOK = File_Delete(dstFile)
            If Not delOK Then
                retVal = False
                Return (retVal)
            End If
        End If

        ' Any exception from the move gives False.
        Try
            System.IO.File.Move(inpFile, dstFile)
            retVal = True
        Catch ex As Exception
        End Try

        Return (retVal)
    End Function

    Public Function File_CopyFile(ByVal inpFile As String, ByVal dstFile As String, ByVal overwriteFile As Boolean) As Boolean
        '======================================================
        'overwriteFile not implemented
        '======================================================
        Dim retVal As Boolean = False
        Dim delOK As Boolean = True

        ' Same destination rule as File_MoveFile. The copy runs only after the old destination is
        ' gone, so a failed copy leaves no destination file.
        If System.IO.File.Exists(dstFile) Then
            delOK = File_Delete(dstFile)
            If Not delOK Then
                retVal = False
                Return (retVal)
            End If
        End If

        Try
            System.IO.File.Copy(inpFile, dstFile)
            retVal = True
        Catch ex As Exception
        End Try

        Return (retVal)
    End Function

    Private Function FileAPI_4BytesToLONG(ByRef ByteHigh As Byte, ByRef ByteMidH As Byte, ByRef ByteMidL As Byte, ByRef ByteLow As Byte, ByVal NumBitsForSIGN As Int32, ByVal reverseBytes As Boolean) As Int32
        '=======================================================
        ' Convert Four Unsigned Bytes to a 32-bit Integer
        '  using the MOST SIGNIFICANT BIT to indicate SIGN (+/-)
        ' Byte(4) = High byte
        ' Byte(3) = Mid-High byte
        ' Byte(2) = Mid-Low byte
        ' Byte(1) = Low byte
        '=======================================================
        Dim tmpBytes(3) As Byte
        Dim retValue As Int32
        Dim maxInteger As Double

        ' When not reversed, tmpBytes is filled least significant byte first, which is the order
        ' RtlMoveMemory needs to build a little-endian Int32. When reversed, ByteHigh is treated
        ' as the low byte.
        If reverseBytes = False Then
            tmpBytes(0) = ByteLow
            tmpBytes(1) = ByteMidL
            tmpBytes(2) = ByteMidH
            tmpBytes(3) = ByteHigh
        Else
            tmpBytes(0) = ByteHigh
            tmpBytes(1) = ByteMidH
            tmpBytes(2) = ByteMidL
            tmpBytes(3) = ByteLow
        End If

        ' Copies exactly four bytes starting at tmpBytes(0) into retValue, so the array must hold
        ' four bytes from that element on.
        CopyMemory_FromBYTEtoINT32(retValue, tmpBytes(0), 4)
        ' With NumBitsForSIGN n above zero, values above 2^(n-1)-1 are folded negative by
        ' subtracting 2^n. For n=16, 65535 becomes -1 and 32767 stays 32767. Zero or less keeps
        ' the raw Int32, whose top bit already gives the sign.
        If Not NumBitsForSIGN <= 0 Then
            maxInteger = (Math.Pow(2, NumBitsForSIGN - 1)) - 1
            If retValue > maxInteger Then
                retValue = CType(retValue - Math.Pow(2, NumBitsForSIGN), Int32)
            End If
        End If
        FileAPI_4BytesToLONG = retValue

    End Function

    ''' <summary>
    ''' Keeps the first dstItemCount items of dstArray sorted. Returns the index used, or -1 for a
    ''' refused duplicate. Allowed duplicates land next to their equals.
    ''' </summary>
    Private Function ArraySsorted_AddItem(ByRef dstArray() As String, ByRef dstItemCount As Int32, ByVal strItemToAdd As String, ByVal NoDupesAllowed As Boolean) As Int32
        '========================================================================
        ' Purpose is to find the two adjacent items and insert the
        '  StrItemToAdd.  If a duplicate is allowed, the duplicates will be
        '  sequential
        '========================================================================
        Dim lowBound As Int32 = 0
        Dim retItemNum As Int32
        Dim highBound As Int32 = -1
        Dim iNext As Int32
        Dim tInsertHere As Int32

        On Error Resume Next
        lowBound = LBound(dstArray)
        highBound = UBound(dstArray)
        On Error GoTo 0

        retItemNum = 0
        ' Empty strings are never stored and also return 0.
        If Len(strItemToAdd) = 0 Then Return (retItemNum)

        ' An array with no elements is replaced by a one-item array, and the count is set to 1
        ' whatever count was passed.
        If highBound < lowBound Then
            ReDim dstArray(0)
            dstArray(0) = strItemToAdd
            dstItemCount = 1
            retItemNum = 0
            Return (retItemNum)
        End If

        tInsertHere = ArraySsorted_FindItemPos(dstArray, dstItemCount, strItemToAdd)
        If NoDupesAllowed Then
            'REMINDER, If item already exists, tInsertHere points AT the item
            If tInsertHere <= highBound And tInsertHere >= lowBound Then
                If StrComp(dstArray(tInsertHere), strItemToAdd) = 0 Then
                    'Dont want this dupe, exit 
                    retItemNum = -1
                    Return (retItemNum)
                End If
            End If
        End If

        'REMINDER, If item does not exist, tInsertHere points Where item belongs
        '----------------------------
        ' Insert the New Item
        '----------------------------
        ArrayS_ShiftItemsRight(dstArray, dstItemCount, tInsertHere)
        dstArray(tInsertHere) = strItemToAdd
        dstItemCount = dstItemCount + 1
        retItemNum = tInsertHere
        If dstItemCount > 1 Then
            ' Re-checks the whole order with < after each insert and shows a message box if the
            ' order is broken, so each insert also costs a full pass.
            For iNext = 1 To dstItemCount - 1
                If dstArray(iNext) < dstArray(iNext - 1) Then
                    MsgBox("ERROR")
                End If
            Next iNext
        End If

        Return (retItemNum)
    End Function

    ''' <summary>
    ''' Makes room at firstItemToShift by moving items up one slot, growing the array by one when it
    ''' is full. Example: count 3 in a 3-slot array, insert at 1. The array grows to 4 slots, [2]
    ''' moves to [3], [1] moves to [2], and [1] is cleared.
    ''' </summary>
    Private Sub ArrayS_ShiftItemsRight(ByRef strArray() As String, ByVal strArrayItemCount As Int32, ByVal firstItemToShift As Int32)
        'Shift all items right 1 to make room for new item
        Dim lowBound As Int32 = 0
        Dim highBound As Int32 = -1
        Dim tNext As Int32

        On Error Resume Next
        lowBound = LBound(strArray)
        highBound = UBound(strArray)
        On Error GoTo 0

        ' An array with no elements becomes one empty slot and nothing is shifted; the caller then
        ' writes at index 0.
        If Not highBound >= lowBound Then
            ReDim strArray(0)
            Exit Sub
        End If

        ' The array is full when the last used index reaches the upper bound. With count 0 in a
        ' 1-slot array, nothing grows and the loop below does not run.
        If (strArrayItemCount - 1 + lowBound) >= highBound Then
            ReDim Preserve strArray(highBound + 1)
        End If

        For tNext = strArrayItemCount - 1 To firstItemToShift Step -1
            strArray(tNext + 1) = strArray(tNext)
        Next tNext

        strArray(firstItemToShift) = "" ' this makes new item available for inserting.
    End Sub

    Public Function Dir_Make(ByVal theDirName As String) As Boolean
        '====================================================
        ' Purpose is to auto-create one or more directories.
        '  "C:\WINNT\Just\Create\Four Directories\Please"
        '  Does not check security issues
        '====================================================
        Dim retVal As Boolean = False
        Dim dirMark As Int32

        ' Starting at 3 skips a drive prefix like C:\, so the first folder checked is the first
        ' one under the root. A UNC path skips one more backslash.
        dirMark = 3 ' Skips the "C:\" part.
        dirMark = InStr(dirMark + 1, theDirName, "\")
        If (Left(theDirName, 2) = "\\") Then
            'UNC Path, find 4th "\"
            dirMark = InStr(dirMark + 1, theDirName, "\")
        End If
        ' A name with no backslash after position 3, such as C:\PDF or /tmp/pdf, is checked
        ' whole.
        If dirMark = 0 Then
            dirMark = 3
            dirMark = Len(theDirName) + 1
        End If
        Do
            Dim dirToCheck As String = Left(theDirName, dirMark - 1)
            Try
                If Not System.IO.Directory.Exists(dirToCheck) Then
                    ' CreateDirectory gets the full path and creates every missing level at once.
                    System.IO.Directory.CreateDirectory(theDirName)
                    If Not System.IO.Directory.Exists(theDirName) Then
                        'CreateFailed, bail
                        Exit Do
                    End If
                End If
            Catch ex As Exception
            End Try
            'Try the next directory, then the full name (the appended "\" marks its end)
            dirMark = InStr(dirMark + 1, theDirName & "\", "\")
        Loop Until dirMark = 0
        ' The result only reports whether the full path exists at the end.
        retVal = System.IO.Directory.Exists(theDirName)

        Return (retVal)
    End Function

    ''' <summary>
    ''' Returns the number of subfolders and fills the array with names only. With none, the array
    ''' still has one empty slot. A missing folder throws, and nothing here catches it.
    ''' </summary>
    Public Function Dir_GetSubDirArray(ByVal theDirName As String, ByRef dirNameArray() As String) As Int32
        '====================================================
        ' Find out what sub-directories live in theDirName
        '====================================================
        Dim dirInfo As New System.IO.DirectoryInfo(theDirName)
        Dim subDir As System.IO.DirectoryInfo
        Dim subDirCount As Int32

        subDirCount = dirInfo.GetDirectories().Length
        If subDirCount < 1 Then
            ReDim dirNameArray(0)
        Else
            ReDim dirNameArray(subDirCount - 1)
            Dim count As Int32 = 0
            For Each subDir In dirInfo.GetDirectories
                dirNameArray(count) = subDir.Name
                count = count + 1
            Next
        End If

        dirInfo = Nothing
        subDir = Nothing

        Return (subDirCount)
    End Function

    Public Function Dir_FindFirstFile(ByVal pathToSearch As String, ByVal searchPattern As String) As String
        '==================================================
        ' Returns NAME ONLY, no path
        '==================================================
        Dim retFileName As String
        Dim fileNameArray(0) As String
        Dim numFilesFound As Int32

        ' Takes the first name of the sorted list, not the first in folder order.
        numFilesFound = Dir_GetFileArray(pathToSearch, searchPattern, fileNameArray, True, False, True, False)
        ' A -1 from an empty folder name also reads fileNameArray(0), which is empty then.
        If numFilesFound = 0 Then
            retFileName = ""
        Else
            retFileName = fileNameArray(0)
        End If

        Return (retFileName)
    End Function

    ''' <summary>
    ''' Binary search over the first strArrayItemCount items, using StrComp under this module's
    ''' Option Compare setting. Returns the index of an equal item, or the index where the item
    ''' belongs. For {"b","d"}, "a" gives 0, "c" gives 1 and "e" gives 2. An empty array or a count
    ''' below 1 gives 0.
    ''' </summary>
    Private Function ArraySsorted_FindItemPos(ByRef strArray() As String, ByVal strArrayItemCount As Int32, ByVal strToFindPos As String) As Int32
        Dim lowBound As Int32 = 0
        Dim retValue As Int32
        Dim foundPos As Int32
        Dim low As Int32
        Dim high As Int32
        Dim highBound As Int32 = -1

        On Error Resume Next
        lowBound = LBound(strArray)
        highBound = UBound(strArray)
        On Error GoTo 0

        If highBound < lowBound Then
            retValue = 0
            Return (retValue)
        End If

        If strArrayItemCount < 1 Then
            retValue = 0
            Return (retValue)
        End If
        low = lowBound
        high = strArrayItemCount - 1 + lowBound
        Dim rCompare As Int32
        Do While low <= high
            ' Truncating the midpoint means the lower of the two middle items is probed first.
            foundPos = Fix((high + low) / 2)
            rCompare = StrComp(strToFindPos, strArray(foundPos))
            If rCompare = 1 Then
                'Search Top Half
                low = foundPos + 1
                If low > high Then
                    'Entire set has been examined, insert after last element examined
                    foundPos = low
                    Exit Do
                End If
            ElseIf rCompare = -1 Then
                ' high takes the midpoint rather than midpoint - 1, because the probed slot may
                ' itself be the insertion point.
                high = foundPos
                If high = low Then
                    'Entire set has been examined, 1 element left, insert here
                    Exit Do
                End If
            ElseIf rCompare = 0 Then
                'found it
                Exit Do
            End If
        Loop

        retValue = foundPos

        Return (retValue)
    End Function


    Public Function FileAPI_GetFileModDate(ByVal theFileName As String) As String
        '==========================================
        ' Returns a string in form of 
        '  02-24-1999   Month-Day-Year
        '==========================================
        Dim retDateStr As String = ""
        Dim oneSlashMark As Int32
        Dim twoSlashMark As Int32
        Dim monthVal As Int32
        Dim yearVal As Int32
        Dim dayVal As Int32

        If FileAPI_FileExists(theFileName) Then
            ' The invariant culture writes the month first and "/" between the parts, as the
            ' parsing below needs, whatever the current culture.
            retDateStr = FileDateTime(theFileName).ToString(Globalization.CultureInfo.InvariantCulture)
            '--------------------------------------------
            'One formatting of the DateTime yields
            '02/24/1999 10:08:11 PM
            'Need to sort that out, remove time
            '--------------------------------------------
            oneSlashMark = InStr(retDateStr, " ")
            If oneSlashMark > 0 Then
                retDateStr = Left(retDateStr, oneSlashMark - 1)
            End If
        End If
        ' A missing file gives an empty string, as in FileAPI_GetFileModTime.
        If retDateStr = "" Then Return (retDateStr)
        oneSlashMark = InStr(1, retDateStr, "/")
        monthVal = CType(Val(Left(retDateStr, oneSlashMark - 1)), Int32)
        oneSlashMark = oneSlashMark + 1
        twoSlashMark = InStr(oneSlashMark + 1, retDateStr, "/")
        dayVal = CType(Val(Mid(retDateStr, oneSlashMark, twoSlashMark - oneSlashMark)), Int32)
        yearVal = CType(Val(Mid(retDateStr, twoSlashMark + 1)), Int32)
        ' Month and day are padded to two digits; the year is written as parsed.
        retDateStr = Format(monthVal, "00") & "-" & Format(dayVal, "00") & "-" & CStr(yearVal)

        Return (retDateStr)
    End Function

    Public Function FileAPI_GetFileModTime(ByVal theFileName As String) As String
        '==========================================
        ' Returns the time portion of the file's
        '  modification date and time
        '==========================================
        Dim retTimeStr As String = ""
        Dim spaceMark As Int32

        If FileAPI_FileExists(theFileName) Then
            ' Takes everything after the first space of the culture-formatted date and time, so a
            ' 12-hour culture keeps its AM/PM suffix. A missing file gives an empty string.
            retTimeStr = CStr(FileDateTime(theFileName))
            spaceMark = InStr(retTimeStr, " ")
            If spaceMark > 0 Then
                retTimeStr = Mid(retTimeStr, spaceMark + 1)
            End If
        End If

        Return (retTimeStr)
    End Function

    Public Function FileAPI_FileExists(ByVal theFileName As String) As Boolean
        '=======================================================================
        ' Purpose is to see if a specified file exists.
        '=======================================================================
        Return (IO.File.Exists(theFileName))
    End Function
    Public Function FileAPI_FolderExists(ByVal theDirName As String) As Boolean
        Return (System.IO.Directory.Exists(theDirName))
    End Function

    ''' <summary>
    ''' Position of the last "\" or platform separator in thePath, or 0 when it has neither:
    ''' "C:\img\a.jpg" gives 7, and "/home/img/a.jpg" gives 10 where the separator is "/".
    ''' </summary>
    Public Function File_GetLastSeparatorPos(ByVal thePath As String) As Int32
        Return (Math.Max(InStrRev(thePath, "\"), InStrRev(thePath, IO.Path.DirectorySeparatorChar)))
    End Function
    Public Function FileAPI_FindFirstFileInDir(ByVal fullPathAndPattern As String) As String
        '=======================================================================
        ' Purpose is to find the First file in a folder.
        ' 
        ' Input should look like  "C:\DIRNAME\*.*" or "C:\DIRNAME\*.dat" or
        '  "C:\DIRNAME\ABC.DAT"
        '=======================================================================
        Dim retFileName As String = ""
        Dim starMark As Int32 = 0
        Dim lastSlashPos As Int32
        Dim tempDirName As String
        Dim tempFilterSpec As String

        ' The folder is the text up to the last backslash before the first wildcard, and the
        ' pattern is everything after it. For example, C:\IMG\*.jpg searches C:\IMG\ for *.jpg.
        starMark = InStr(1, fullPathAndPattern, "*")
        If starMark = 0 Then
            starMark = InStr(1, fullPathAndPattern, "?")
        End If
        tempDirName = ""
        tempFilterSpec = ""
        tempDirName = fullPathAndPattern
        If starMark > 0 Then
            lastSlashPos = InStrRev(fullPathAndPattern, "\", starMark)
            tempFilterSpec = Mid(fullPathAndPattern, lastSlashPos + 1)
            tempDirName = Left(fullPathAndPattern, lastSlashPos)
        Else
            'No wildcard, just find it if it exists
            If IO.File.Exists(fullPathAndPattern) = True Then
                retFileName = fullPathAndPattern
            End If
        End If
        If retFileName = "" And starMark > 0 Then
            Dim FileList(0) As String
            ' Directory.GetFiles returns full paths in no guaranteed order; only the name is kept
            ' below.
            FileList = IO.Directory.GetFiles(tempDirName, tempFilterSpec)
            If FileList.Length > 0 Then
                retFileName = FileList(0)
            Else
                retFileName = ""
            End If
        End If
        'The full path name is returned. Get file name only.
        lastSlashPos = InStrRev(retFileName, "\")
        retFileName = Mid(retFileName, lastSlashPos + 1)

        Return (retFileName)
    End Function

    ''' <summary>
    ''' Byte offsets follow the ANSI WIN32_FIND_DATA layout. The size's high part (offset 28) comes
    ''' before the low part (offset 32), and the name starts at 44, after two reserved fields. The
    ''' name ends at the first zero byte or after 260 bytes.
    ''' </summary>
    Private Function UDT_GetWIN32_FIND_DATA_Info(ByRef udtBytes() As Byte, ByRef udtFileAttributes As Int32, ByRef udtFileName As String, ByRef udtFTCreationTimeLOW As Int32, ByRef udtFTCreationTimeHIGH As Int32, ByRef udtFTAccessTimeLOW As Int32, ByRef udtFTAccessTimeHIGH As Int32, ByRef udtFTModifyTimeLOW As Int32, ByRef udtFTModifyTimeHIGH As Int32, ByRef udtFileSizeLOW As Int32, ByRef udtFileSizeHIGH As Int32) As Int32
        Dim xp As Int32
        Dim tStr As String

        CopyMemory_FromBYTEtoINT32(udtFileAttributes, udtBytes(0), 4)
        CopyMemory_FromBYTEtoINT32(udtFTCreationTimeLOW, udtBytes(4), 4)
        CopyMemory_FromBYTEtoINT32(udtFTCreationTimeHIGH, udtBytes(8), 4)
        CopyMemory_FromBYTEtoINT32(udtFTAccessTimeLOW, udtBytes(12), 4)
        CopyMemory_FromBYTEtoINT32(udtFTAccessTimeHIGH, udtBytes(16), 4)
        CopyMemory_FromBYTEtoINT32(udtFTModifyTimeLOW, udtBytes(20), 4)
        CopyMemory_FromBYTEtoINT32(udtFTModifyTimeHIGH, udtBytes(24), 4)
        CopyMemory_FromBYTEtoINT32(udtFileSizeHIGH, udtBytes(28), 4)
        CopyMemory_FromBYTEtoINT32(udtFileSizeLOW, udtBytes(32), 4)
        tStr = ""
        For xp = 44 To 303
            If udtBytes(xp) = 0 Then Exit For
            tStr = tStr & Chr(udtBytes(xp))
        Next xp
        udtFileName = tStr

    End Function

    Private Sub UDT_InitWIN32_FIND_DATA(ByRef udtBytes() As Byte)
        ReDim udtBytes(WIN32_FIND_DATA_UDTsize - 1)
    End Sub

    Public Function FileNum_AppendFileWithFile(ByVal FrontFile As String, ByVal BackFile As String, Optional ByVal BackFileFirstByte As Int64 = 0, Optional ByVal BackFileLastByte As Int64 = -1, Optional ByVal FrontFileAppendOffset As Int64 = -1) As Boolean
        '======================================================================
        'Same as FileAPI_AppendFileWithFile, but all values are 1 based.
        '======================================================================
        If FrontFileAppendOffset = -1 Then FrontFileAppendOffset = 0
        ' Converts 1-based values to 0-based, and the defaults keep their meaning after the shift.
        ' First byte 0 becomes -1 and is clamped to 0. Last byte -1 becomes -2 and still means end
        ' of file. An append offset of -1 becomes 0, then -1, which appends at the end. First 1
        ' and last 10 copy the first ten bytes.
        Return (FileAPI_AppendFileWithFile(FrontFile, BackFile, BackFileFirstByte - 1, BackFileLastByte - 1, FrontFileAppendOffset - 1))
    End Function

    Public Function FileAPI_AppendFileWithFile(ByVal FrontFile As String, ByVal BackFile As String, Optional ByVal BackFileFirstByte As Int64 = 0, Optional ByVal BackFileLastByte As Int64 = -1, Optional ByVal FrontFileAppendOffset As Int64 = -1) As Boolean
        '======================================================================
        'Copy content of BackFile and append to end of Front File.
        'FrontFileAppendOffset is optional. If empty, Write will append
        ' to end of FrontFile. If specified, FrontFile is assumed to have
        ' atleast FrontFileAppendOffset bytes.  If not, routine terminates
        '======================================================================

        Dim byteCount As Int64
        Dim tmpString As String
        Dim tmpLen As Int32, chunksSinceDoEvents As Int32
        Dim FrontFileNum As Int32, BackFileNum As Int32
        Dim FrontFileNextOffset As Int64

        byteCount = 0
        chunksSinceDoEvents = 0
        FrontFile = FileAPI_GetUNCfileName(FrontFile)
        BackFile = FileAPI_GetUNCfileName(BackFile)
        FrontFileNum = FileAPI_OpenFile(FrontFile, False)
        FileAPI_AppendFileWithFile = False
        If FrontFileNum < 1 Then
            'Cant open front file, Call Error
            FileAPI_AppendFileWithFile = False
            Exit Function
        End If
        ' A negative offset appends at the front file's current size. An explicit offset writes
        ' there even if that overwrites bytes already in the file.
        If FrontFileAppendOffset < 0 Then
            'Use current size of FrontFile
            FrontFileNextOffset = FileAPI_GetFileSize(FrontFileNum)
        Else
            'Assume caller knows what He Is doing
            FrontFileNextOffset = FrontFileAppendOffset
        End If
        ' The front file is closed before giving up when the back file cannot be opened.
        BackFileNum = FileAPI_OpenFile(BackFile, False)
        If BackFileNum < 1 Then
            'Cant open back file, Call Error
            Call FileAPI_CloseFile(FrontFileNum)
            FileAPI_AppendFileWithFile = False
            Exit Function
        End If

        ' A negative first byte starts at 0. A negative last byte means the last byte of the back
        ' file.
        If BackFileFirstByte < 0 Then BackFileFirstByte = 0
        If BackFileLastByte < 0 Then
            BackFileLastByte = FileAPI_GetFileSize(BackFileNum) - 1
        End If

        Dim BackFileNextOffset As Int64 = BackFileFirstByte
        Dim targetByteCount As Int64
        Dim chunkByteCount As Int32
        ' The range is inclusive: bytes 0 to 99 give a count of 100.
        targetByteCount = BackFileLastByte - BackFileFirstByte + 1
        ' Copies in pieces of 32,766 bytes. For example, 100,000 bytes go as three full pieces
        ' (98,298 bytes) and a last piece of 1,702.
        chunkByteCount = 32766
        'Loop thru BackFile, grabbing small chunks at a time
        Do While byteCount < targetByteCount
            If targetByteCount >= byteCount + chunkByteCount Then
                ' The bytes travel through a string: GetString decodes them with the ANSI code page
                ' Asc uses, and PutString writes Asc of each character, one byte each.
                tmpString = New String(Chr(0), chunkByteCount)
                byteCount = byteCount + chunkByteCount
                tmpLen = chunkByteCount
                Call FileAPI_GetString(BackFileNum, BackFileNextOffset, tmpLen, tmpString)
                Call FileAPI_PutString(FrontFileNum, FrontFileNextOffset, tmpString)
            Else
                tmpString = New String(Chr(0), CType(targetByteCount - byteCount, Int32))
                Call FileAPI_GetString(BackFileNum, BackFileNextOffset, CType(targetByteCount - byteCount, Int32), tmpString)
                Call FileAPI_PutString(FrontFileNum, FrontFileNextOffset, tmpString)
                byteCount = byteCount + (targetByteCount - byteCount)
                tmpLen = CType(targetByteCount - byteCount, Int32)
            End If
            FrontFileNextOffset = FrontFileNextOffset + tmpLen
            BackFileNextOffset = BackFileNextOffset + tmpLen
            chunksSinceDoEvents = chunksSinceDoEvents + 1
            ' Lets the UI process messages every 51 pieces, about 1.7 MB. Event handlers that run
            ' here can reach this module's shared state while both files are open.
            If chunksSinceDoEvents > 50 Then
                chunksSinceDoEvents = 0
                System.Windows.Forms.Application.DoEvents()
            End If
        Loop

        Call FileAPI_CloseFile(BackFileNum)
        Call FileAPI_CloseFile(FrontFileNum)
        FileAPI_AppendFileWithFile = True
    End Function


    Public Function FileAPI_GetUNCfileName(ByVal inpFullFileName As String) As String
        '========================================================================
        ' Purpose is to "UNCify" the filename if it isnt already "UNCified"
        ' "UNCify" a file, add extended chars to path.
        ' 
        ' C:\DirName\FileName.Ext becomes \\?\C:\Dirname\FileName.Ext so
        ' the API call knows to expand to unicode and can try filepaths
        ' longer (>8) characters.
        '
        ' \\ServerName\DIRNAME\FileName.ext becomes
        ' \\?\UNC\SeverName\DIRNAME\FileName.ext
        ' 
        '========================================================================

        '--------------------------------------------------------
        'Kill all spaces on front and Remove that \\?\UNC\ stuff
        '--------------------------------------------------------
        inpFullFileName = Trim(inpFullFileName)
        ' Any existing long-path prefix is removed first, so the result never carries it twice.
        ' The match on \\?\UNC\ ignores case.
        If UCase(Left(inpFullFileName, 8)) = "\\?\UNC\" Then
            inpFullFileName = "\\" & Mid(inpFullFileName, 9)
        End If
        '--------------------------------------------------------
        'Remove that \\?\ stuff
        '--------------------------------------------------------
        If Left(inpFullFileName, 4) = "\\?\" Then inpFullFileName = Mid(inpFullFileName, 5)

        ' For example, C:\a\b.pdf becomes \\?\C:\a\b.pdf, \\srv\share\b.pdf becomes
        ' \\?\UNC\srv\share\b.pdf, and \\?\C:\a comes back unchanged.
        If Left(inpFullFileName, 2) = "\\" Then
            FileAPI_GetUNCfileName = "\\?\UNC\" & Mid(inpFullFileName, 3)
        Else
            FileAPI_GetUNCfileName = "\\?\" & inpFullFileName
        End If
    End Function

    ''' <summary>
    ''' The low Int32 goes to bytes 0-3 and the high one to bytes 4-7. The result is high * 2^32
    ''' plus low read as unsigned: high 1 with low -1 (&amp;HFFFFFFFF) gives 8,589,934,591, and a
    ''' negative high makes the result negative.
    ''' </summary>
    Private Function PVT_FileAPI_2Int32sToLong(ByVal lngValueHigh As Int32, ByVal lngValueLow As Int32) As Int64
        '================================================================
        ' Method to convert 2 Int32s into a signed 64-bit integer
        ' lngValue = "High Order Word" (Int64) "Low Order Word"
        ' The MSB is the SIGN bit.
        '================================================================

        Dim udtInt32s(8) As Byte ' If UDT, need 9 bytes to handle crossing boundary.

        'Returns Int64 (8 bytes)
        'lngValueLow=Int32 (4 bytes)
        'lngValueHigh=Int32 (4 bytes)
        Array.Copy(BitConverter.GetBytes(lngValueLow), 0, udtInt32s, 0, 4)
        Array.Copy(BitConverter.GetBytes(lngValueHigh), 0, udtInt32s, 4, 4)

        Return (BitConverter.ToInt64(udtInt32s, 0))
    End Function
    ''' <summary>
    ''' Files must be closed through here with the same value FileAPI_OpenFile* returned. Off Windows
    ''' NT the matching FileStream is closed and the list is compacted. On NT the value is closed
    ''' as an OS handle.
    ''' </summary>
    Public Function FileAPI_CloseFile(ByVal hFile As Int32) As Boolean
        Dim rCloseFile As Int32, xp As Int32
        Dim newFSHarray() As IO.FileStream, newFSHcount As Int32

        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then
            'Not Windows NT (Windows 9x, or Mono elsewhere) - use a FileStream object
            'Find the specified stream in our array
            For xp = 0 To FSHcount - 1
                If IsNothing(FSHarray(xp)) Then
                Else
                    ' Matches by raw handle value; only the first match is closed.
                    If FSHarray(xp).SafeFileHandle.DangerousGetHandle.ToInt32 = hFile Then
                        FSHarray(xp).Close()
                        FSHarray(xp) = Nothing
                        FileAPI_OpenFileCount = FileAPI_OpenFileCount - 1
                        FileAPI_CloseFile = True
                        Exit For
                    End If
                End If
            Next xp
            'Now remove the closed file from the list
            ReDim newFSHarray(FSHcount)
            newFSHcount = 0
            For xp = 0 To FSHcount - 1
                If IsNothing(FSHarray(xp)) Then
                Else
                    newFSHarray(newFSHcount) = FSHarray(xp)
                    newFSHcount = newFSHcount + 1
                End If
            Next xp
            FSHarray = newFSHarray
            FSHcount = newFSHcount
        Else
            'Windows NT
            rCloseFile = CloseHandle(hFile)
            ' The open count drops only when CloseHandle succeeds.
            If rCloseFile Then
                FileAPI_OpenFileCount = FileAPI_OpenFileCount - 1
            End If
            FileAPI_CloseFile = CBool(rCloseFile)
        End If

    End Function

    ''' <summary>
    ''' Off Windows NT, the FileStream that FSHarray holds for this handle value, or Nothing.
    ''' </summary>
    Private Function PVT_FileAPI_GetFileStream(ByVal hFile As Int32) As IO.FileStream
        Dim xp As Int32

        For xp = 0 To FSHcount - 1
            If FSHarray(xp).SafeFileHandle.DangerousGetHandle.ToInt32 = hFile Then Return (FSHarray(xp))
        Next xp
        Return (Nothing)
    End Function

    ''' <summary>
    ''' ReadFile, or off Windows NT a read from the handle's FileStream. Nonzero on success, also
    ''' when fewer bytes were left than asked for.
    ''' </summary>
    Private Function PVT_FileAPI_ReadFile(ByVal hFile As Int32, ByRef byteArray() As Byte, ByVal readNumBytes As Int32, ByRef numBytes As Int32) As Int32
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then Return (ReadFile_NoUDT(hFile, byteArray(0), readNumBytes, numBytes, Nothing))
        Try
            numBytes = PVT_FileAPI_GetFileStream(hFile).Read(byteArray, 0, readNumBytes)
            Return (1)
        Catch ex As Exception
            Return (0)
        End Try
    End Function

    ''' <summary>
    ''' WriteFile, or off Windows NT a write to the handle's FileStream. The stream is flushed so
    ''' other handles on the file see the bytes at once, as they do after WriteFile.
    ''' </summary>
    Private Function PVT_FileAPI_WriteFile(ByVal hFile As Int32, ByRef byteArray() As Byte, ByVal writeNumBytes As Int32, ByRef numBytes As Int32) As Int32
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then Return (WriteFile_NoUDT(hFile, byteArray(0), writeNumBytes, numBytes, Nothing))
        Try
            Dim theStream As IO.FileStream = PVT_FileAPI_GetFileStream(hFile)
            theStream.Write(byteArray, 0, writeNumBytes)
            theStream.Flush()
            numBytes = writeNumBytes
            Return (1)
        Catch ex As Exception
            Return (0)
        End Try
    End Function

    Private Sub PVT_FileAPI_ByteArrayToString(ByRef theByteArray() As Byte, ByVal theByteCount As Int32, ByRef retString As String)
        retString = System.Text.Encoding.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetString(theByteArray, 0, theByteCount)

    End Sub

    ''' <summary>
    ''' Inverse of PVT_FileAPI_2Int32sToLong. For example, 5,000,000,000 splits into high 1 and low
    ''' 705,032,704. Values whose low 32 bits reach 2^31 give a negative low part, which
    ''' SetFilePointer reads as unsigned because a high part is passed.
    ''' </summary>
    Private Sub PVT_FileAPI_LongTo2Int32s(ByVal lngValue As Int64, ByRef lngValueHigh As Int32, ByRef lngValueLow As Int32)
        Dim udtInt32s(8) As Byte ' If UDT, need 9 bytes to handle crossing boundary.

        Array.Copy(BitConverter.GetBytes(lngValue), 0, udtInt32s, 0, 8)
        lngValueLow = BitConverter.ToInt32(udtInt32s, 0) 'Int32 (4 bytes)
        lngValueHigh = BitConverter.ToInt32(udtInt32s, 4) 'Int32 (4 bytes)
    End Sub

    Public Function FileAPI_GetINT32(ByVal hFile As Int32, ByVal fileOffset As Int64, ByRef retInteger As Int32) As Boolean
        '===========================================================
        ' Reads a 32-bit integer (4 bytes) from the file
        'Input...
        'fileOffset is the byte offset in the file.  Starts from ZERO.
        ' fileOffset larger than File Size will cause error.
        ' If fileOffset is NOT in sequence, must be specified.
        ' If fileOffset is in sequence, may be omitted.
        '===========================================================
        Dim Success As Int32
        Dim numBytes As Int32

        ' A negative offset reads from the current pointer, so sequential reads skip the seek.
        If fileOffset > -1 Then
            Call FileAPI_SetFileOffset(hFile, fileOffset)
        End If
        Dim byteArray(0) As Byte
        byteArray = New Byte(4 - 1) {}

        Success = ReadFile_NoUDT(hFile, byteArray(0), 4, numBytes, Nothing)
        ' Both trailing arguments are Nothing, which arrive as 0 and False. So no sign folding is
        ' done, and byteArray(0) becomes the most significant byte. File bytes 00 00 01 02
        ' therefore give 258.
        retInteger = FileAPI_4BytesToLONG(byteArray(0), byteArray(1), byteArray(2), byteArray(3), Nothing, Nothing)
        FileAPI_GetINT32 = CBool(Success)
    End Function

    Public Function FileAPI_GetBytes(ByVal hFile As Int32, ByVal fileOffset As Int64, ByVal readNumBytes As Int32, ByRef byteArray() As Byte) As Boolean
        '===========================================================
        ' Read All Bytes from the file into a byteArray()
        'Create and fill a byteArray() with bytes from file
        'Input...
        'fileOffset is the byte offset in the file.  Starts from ZERO.
        ' fileOffset larger than File Size will cause error.
        'readNumBytes is the number of bytes starting at fileOffset
        ' to read from file.  readNumBytes cannot exceed EOF.
        ' If fileOffset is NOT in sequence, must be specified.
        ' If fileOffset is in sequence, may be omitted.
        ' If readNumBytes is omitted, reads ALL BYTES to fill array.
        '===========================================================
        Dim numBytes As Int32
        Dim Success As Int32
        If fileOffset > -1 Then
            Call FileAPI_SetFileOffset(hFile, fileOffset)
        End If
        ' A count below 1 means the array's current length. The array is then reallocated to
        ' exactly that count, which drops its contents.
        If readNumBytes < 1 Then
            readNumBytes = -1
            readNumBytes = UBound(byteArray) - LBound(byteArray) + 1
        End If
        numBytes = 0
        Success = 0
        If readNumBytes > 0 Then
            ' ReDim discards the old contents. On return the array has exactly readNumBytes slots,
            ' even if the read came up short.
            ReDim byteArray(readNumBytes - 1)
            Success = PVT_FileAPI_ReadFile(hFile, byteArray, readNumBytes, numBytes)
        End If
        FileAPI_GetBytes = CBool(Success)
    End Function

    Public Function FileAPI_GetByte(ByVal hFile As Int32, ByVal fileOffset As Int64, ByRef retByte As Byte) As Boolean
        '===========================================================
        ' Retrieves one 8-bit unsigned value from the specified fileOffset (zero-based)
        '===========================================================
        Dim Success As Int32
        Dim numBytes As Int32

        If fileOffset > -1 Then
            Call FileAPI_SetFileOffset(hFile, fileOffset)
        End If
        Dim byteArray() As Byte = {retByte}
        Success = PVT_FileAPI_ReadFile(hFile, byteArray, 1, numBytes)
        retByte = byteArray(0)
        FileAPI_GetByte = CBool(Success)
    End Function
    Public Function FileAPI_GetString(ByVal hFile As Int32, ByVal fileOffset As Int64, ByVal readNumBytes As Int32, ByRef retString As String) As Boolean
        '===========================================================
        ' Retrieves String from the specified file offset
        '===========================================================
        Dim Success As Int32
        Dim numBytes As Int32
        Dim tempString As String
        Dim byteArray() As Byte

        If fileOffset > -1 Then
            Call FileAPI_SetFileOffset(hFile, fileOffset)
        End If
        ' A count below 1 means the length of the caller's string. The line readers rely on this
        ' by passing a pre-filled string.
        If readNumBytes < 1 Then readNumBytes = Len(retString)
        numBytes = 0
        Success = 0
        tempString = ""
        If readNumBytes > 0 Then
            ReDim byteArray(readNumBytes - 1)
            Success = PVT_FileAPI_ReadFile(hFile, byteArray, readNumBytes, numBytes)
            ' Decodes with the culture's ANSI code page, the one Asc encodes with in
            ' PVT_FileAPI_StringToByteArray, so each byte maps to one character and back.
            PVT_FileAPI_ByteArrayToString(byteArray, numBytes, tempString)
        End If
        retString = tempString

        FileAPI_GetString = CBool(Success)
    End Function

    Public Function FileAPI_IsEOF(ByVal hFile As Int32) As Boolean
        Dim flen As Int64
        Dim curOff As Int64
        ' True once the pointer is at or past the size. The size lookup saves and restores the
        ' pointer.
        flen = FileAPI_GetFileSize(hFile)
        curOff = FileAPI_GetCurrentOffset(hFile)
        FileAPI_IsEOF = (curOff >= flen)
    End Function

    Public Function FileAPI_PutSparseZeros(ByVal hFile As Int32, ByVal fileOffset As Int64, ByVal writeNumBytes As Int64) As Boolean
        '==========================================================================================
        ' Fill area with user specified number of Hex00 characters.
        ' "Hex00 characters" are created by setting "Hex00 range"
        '==========================================================================================
        Dim Success As Int32
        Dim udtOverlapped() As Byte
        Dim udtFILEZERODATAINFO() As Byte
        Dim numBytes() As Byte

        If fileOffset > -1 Then
            Call FileAPI_SetFileOffset(hFile, fileOffset)
        End If
        ' A count below 1 returns False without calling the device.
        If writeNumBytes < 1 Then
            writeNumBytes = -1
            FileAPI_PutSparseZeros = False
            Exit Function
        End If
        ReDim udtFILEZERODATAINFO(0)
        UDT_InitFILEZERODATAINFO(udtFILEZERODATAINFO)
        ReDim udtOverlapped(0)
        UDT_InitOVERLAPPED(udtOverlapped)

        ReDim numBytes(0)
        If writeNumBytes > 0 Then
            Success = DeviceIoControl_NoUDT(hFile, FSCTL_SET_ZERO_DATA, udtFILEZERODATAINFO(0), FILEZERODATAINFO_UDTsize, Nothing, Nothing, numBytes(0), udtOverlapped(0))
        End If
        FileAPI_PutSparseZeros = CBool(Success)
    End Function

    Public Function FileAPI_PutBytes(ByVal hFile As Int32, ByVal fileOffset As Int64, ByVal writeNumBytes As Int32, ByRef byteArray() As Byte) As Boolean
        '===========================================================================================================
        ' Puts All Bytes from the byteArray() into the specified file
        'fileOffset is the 0-base byte offset in the file.  fileOffset larger than File Size will cause error.
        'writeNumBytes is the number of bytes starting at fileOffset's element in byteArray to write to file.
        ' writeNumBytes cannot exceed end of dimensioned array
        ' If fileOffset is NOT in sequence, must be specified.
        ' If fileOffset is in sequence, may be omitted.
        ' If writeNumBytes is omitted, changes ALL BYTES from the byteArray()
        '===========================================================================================================
        Dim numBytes As Int32, Success As Int32
        If fileOffset > -1 Then
            Call FileAPI_SetFileOffset(hFile, fileOffset)
        End If
        ' A count below 1 writes the whole array. An explicit count writes from byteArray(0)
        ' onward.
        If writeNumBytes < 1 Then
            writeNumBytes = -1
            writeNumBytes = UBound(byteArray) - LBound(byteArray) + 1
        End If
        If writeNumBytes > 0 Then
            ' Passing byteArray(0) ByRef passes the first element's address, so WriteFile reads
            ' writeNumBytes contiguous bytes from there. The count must not exceed the array
            ' length.
            Success = PVT_FileAPI_WriteFile(hFile, byteArray, writeNumBytes, numBytes)
        End If
        FileAPI_PutBytes = CBool(Success)
    End Function
    Public Function FileAPI_PutByte(ByVal hFile As Int32, ByVal fileOffset As Int64, ByVal outByte As Byte) As Boolean
        '===========================================================================================================
        ' Writes one 8-bit unsigned value at the specified fileOffset (zero-based)
        '===========================================================================================================
        Dim numBytes As Int32, Success As Int32

        If fileOffset > -1 Then
            Call FileAPI_SetFileOffset(hFile, fileOffset)
        End If
        Success = WriteFile_NoUDT(hFile, outByte, 1, numBytes, Nothing)
        FileAPI_PutByte = CBool(Success)

    End Function

    Public Function FileAPI_PutString(ByVal hFile As Int32, ByVal fileOffset As Int64, ByVal writeString As String) As Boolean
        '=============================================================
        ' Writes the string at the specified file offset
        '=============================================================
        Dim byteArray() As Byte
        Dim Success As Int32
        Dim ret As Boolean = False
        Dim byteArrayCount As Int32
        Dim numBytes As Int32
        If fileOffset > -1 Then
            'Set the desired location in the underlying file
            Call FileAPI_SetFileOffset(hFile, fileOffset)
        End If

        ' An empty string writes nothing and reports True, but the pointer has already been moved
        ' to fileOffset.
        If Len(writeString) = 0 Then
            'Nothing to write
            ret = True
        Else
            ReDim byteArray(0)
            ' Asc gives one byte per character, so byteArrayCount equals Len(writeString).
            PVT_FileAPI_StringToByteArray(writeString, byteArray, byteArrayCount)

            Success = PVT_FileAPI_WriteFile(hFile, byteArray, byteArrayCount, numBytes)
            ret = CBool(Success)
        End If
        FileAPI_PutString = ret
    End Function

    Public Function FileAPI_GetCurrentOffset(ByVal hFile As Int32) As Int64
        Dim lpDistanceToMoveHigh As Int32
        Dim dwMoveMethod As Int32
        Dim rSetFilePointer As Int32
        Dim tLastError As Int32
        Dim currentOffset As Int64

        ' Off Windows NT the handle's FileStream gives the pointer, and -1 means no such stream.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then
            Try
                Return (PVT_FileAPI_GetFileStream(hFile).Position)
            Catch ex As Exception
                Return (-1)
            End Try
        End If
        lpDistanceToMoveHigh = 0
        dwMoveMethod = FILE_CURRENT 'Unadorned Move method, don't move file pointer.
        rSetFilePointer = SetFilePointer(hFile, 0, lpDistanceToMoveHigh, dwMoveMethod)
        tLastError = 0
        ' SetFilePointer returns only the low 32 bits, and &HFFFFFFFF is also a valid low part for
        ' files past 4 GB. Only a nonzero GetLastError marks failure.
        If rSetFilePointer = &HFFFFFFFF Then
            tLastError = GetLastError
        End If
        ' -1 is the error value for callers. FileAPI_GetFileSize tests for it before seeking.
        currentOffset = -1 '-1 = Error, actual -ve offset impossible
        If tLastError = 0 Then
            ' Joins the updated high part with the returned low part. For example, high 1 and low
            ' -1 give 8,589,934,591.
            currentOffset = PVT_FileAPI_2Int32sToLong(lpDistanceToMoveHigh, rSetFilePointer)
        End If
        FileAPI_GetCurrentOffset = currentOffset
    End Function

    Public Function FileAPI_ReadLineFromBinaryFile(ByVal hFile As Int32, ByVal inpFoffset As Int64, ByVal inpFLen As Int64, ByVal EOLstring As String, ByRef retLineStr As String) As Boolean
        '=================================================================================
        'Read one line (not EOL included) from the file, starting at the offset
        ' passed in.
        'Return True if line was read
        '=================================================================================
        Dim inpStr As String
        Dim tmpInstr As Int32
        Dim offsetCounter As Int64
        Dim EOL_Length As Int32
        Dim tmpRetVal As Boolean

        retLineStr = ""
        ' A negative start offset continues from the current pointer.
        If inpFoffset < 0 Then
            inpFoffset = FileAPI_GetCurrentOffset(hFile)
        End If
        ' An inpFLen below 1 means read up to the file's size.
        If inpFLen < 1 Then inpFLen = FileAPI_GetFileSize(hFile)
        EOL_Length = Len(EOLstring)
        ' The result never changes from True.
        tmpRetVal = True

        offsetCounter = inpFoffset
        Do While offsetCounter <= inpFLen
            ' GetString reads Len(inpStr) bytes when given -1, so this 4000-space string sets the
            ' window size.
            inpStr = Space(4000)
            FileAPI_GetString(hFile, offsetCounter, -1, inpStr)
            tmpInstr = InStr(1, inpStr, EOLstring)
            If tmpInstr > 1 Then
                'EOLstring found on this iteration, add string and finished
                retLineStr = retLineStr & Left(inpStr, tmpInstr - 1)
                Exit Do
            ElseIf tmpInstr = 1 Then
                'EOLstring immediate, string has 0 length
                retLineStr = retLineStr & ""
                Exit Do
            Else
                'EOLstring not found
                retLineStr = retLineStr & Left(inpStr, 4000 - EOL_Length + 1)
            End If
            offsetCounter = offsetCounter + 4000 - EOL_Length + 1
        Loop
        ' Leaves the pointer just past the terminator, counting one byte per character of the
        ' line. EOL_Length is added even when no terminator was found.
        Call FileAPI_SetFileOffset(hFile, inpFoffset + Len(retLineStr) + EOL_Length)

        FileAPI_ReadLineFromBinaryFile = tmpRetVal
    End Function
    Public Function FileAPI_GetFileSize(ByVal hFile As Int32) As Int64
        Dim sizeLow As Int32, sizeHigh As Int32
        Dim retSize As Int64
        Dim filePos As Int64

        ' The current position is saved and restored around the seek to the end, so callers keep
        ' their place. On a handle whose position cannot be read, the result is -1 and the pointer
        ' is not moved.
        filePos = FileAPI_GetCurrentOffset(hFile)
        retSize = -1
        sizeLow = -1
        sizeHigh = 0
        If filePos > -1 And Environment.OSVersion.Platform <> PlatformID.Win32NT Then
            retSize = PVT_FileAPI_GetFileStream(hFile).Length
        ElseIf filePos > -1 Then
            ' Seeking 0 from FILE_END returns the size's low part and fills sizeHigh with the high
            ' part.
            sizeLow = SetFilePointer(hFile, 0, sizeHigh, FILE_END)
            retSize = PVT_FileAPI_2Int32sToLong(sizeHigh, sizeLow)
            Call FileAPI_SetFileOffset(hFile, filePos)
        End If
        FileAPI_GetFileSize = retSize
    End Function

    Public Function FileAPI_OpenFile(ByVal theFileName As String, ByVal createNewFile As Boolean) As Int32
        Dim CreationDisposition As Int32
        Dim retHandle As Int32
        Dim newFileStream As IO.FileStream

        'Always make an UNC filename to give intended filename the best chance it can get
        '-----------------------------------------------------------------------------------------
        ' ********************************************************************************
        ' *********************** DANGER DANGER DANGER ***********************************
        ' ********************************************************************************
        ' **** UNITEXTREAM.vb ASSUMES THAT ALL FILES ARE FIRST OPENED HERE.
        ' **** All files should be opened/created using this code.
        ' **** Changing code in this routine MAY cause FILE CORRUPTION during
        ' **** EXTRACT, ADD, DELETE, UPDATE operations!!!!!!!!
        ' ********************************************************************************
        Dim lpSecurityAttributes() As Byte
        ReDim lpSecurityAttributes(0)
        Call UDT_InitSECURITY_ATTRIBUTES(lpSecurityAttributes)

        ' CREATE_ALWAYS truncates an existing file to zero length or creates it. OPEN_EXISTING
        ' fails if the file is absent.
        If createNewFile = False Then
            'Dont create, existing file must EXIST
            CreationDisposition = OPEN_EXISTING
        Else
            'Create our Copy file (always add to existing data or create empty file)
            CreationDisposition = CREATE_ALWAYS
        End If
        ' Off Windows NT a FileStream owns the handle. It is kept in FSHarray so it is not closed
        ' when collected, and its raw handle value is what callers get back.
        If System.Environment.OSVersion.Platform <> PlatformID.Win32NT Then
            'Not Windows NT (Windows 9x, or Mono elsewhere) - use a FileStream object
            'Create the FileStream object
            newFileStream = Nothing
            Try
                If createNewFile = False Then
                    newFileStream = New IO.FileStream(theFileName, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                Else
                    newFileStream = New IO.FileStream(theFileName, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                End If
            Catch ex As Exception

            End Try
            If Not IsNothing(newFileStream) Then
                ' Grows by one slot per open. With FSHcount 0, the single slot from the
                ' declaration is used first.
                ReDim Preserve FSHarray(FSHcount)
                FSHarray(FSHcount) = newFileStream
                ' The raw OS handle becomes the file number, and FileAPI_CloseFile finds the
                ' stream again by comparing this value.
                retHandle = newFileStream.SafeFileHandle.DangerousGetHandle().ToInt32
                FSHcount = FSHcount + 1
            End If
        Else
            'Windows NT
            theFileName = FileAPI_GetUNCfileName(theFileName)
            ' Opens for read and write, shared for read and write, so other handles on the same
            ' file can coexist. CreateFileW reports failure as -1, so callers test for a value
            ' above zero.
            retHandle = CreateFileW_NoUDT(theFileName, GENERIC_READ Or GENERIC_WRITE, FILE_SHARE_READ Or FILE_SHARE_WRITE, lpSecurityAttributes(0), CreationDisposition, 0, 0)
        End If

        If retHandle > 0 Then
            FileAPI_OpenFileCount = FileAPI_OpenFileCount + 1
        End If

        FileAPI_OpenFile = retHandle
    End Function

    Public Function FileAPI_OpenFile_READONLY(ByVal theFileName As String, ByVal createNewFile As Boolean) As Int32
        Dim CreationDisposition As Int32
        Dim retHandle As Int32
        Dim newFileStream As IO.FileStream

        '-----------------------------------------------------------------------------------------
        ' ********************************************************************************
        ' *********************** DANGER DANGER DANGER ***********************************
        ' ********************************************************************************
        ' **** UNITEXTREAM.vb ASSUMES THAT ALL FILES ARE FIRST OPENED HERE.
        ' **** All files should be opened/created using this code.
        ' **** Changing code in this routine MAY cause FILE CORRUPTION during
        ' **** EXTRACT, ADD, DELETE, UPDATE operations!!!!!!!!
        ' ********************************************************************************
        Dim lpSecurityAttributes() As Byte
        ReDim lpSecurityAttributes(0)
        Call UDT_InitSECURITY_ATTRIBUTES(lpSecurityAttributes)

        If createNewFile = False Then
            'Dont create, existing file must EXIST
            CreationDisposition = OPEN_EXISTING
        Else
            'Create our Copy file (always add to existing data or create empty file)
            CreationDisposition = CREATE_ALWAYS
        End If
        If System.Environment.OSVersion.Platform <> PlatformID.Win32NT Then
            'Not Windows NT (Windows 9x, or Mono elsewhere) - use a FileStream object
            'Create the FileStream object
            newFileStream = Nothing
            Try
                If createNewFile = False Then
                    newFileStream = New IO.FileStream(theFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Else
                    newFileStream = New IO.FileStream(theFileName, IO.FileMode.Create, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                End If
            Catch ex As Exception

            End Try
            If Not IsNothing(newFileStream) Then
                ReDim Preserve FSHarray(FSHcount)
                FSHarray(FSHcount) = newFileStream
                retHandle = newFileStream.SafeFileHandle.DangerousGetHandle().ToInt32
                FSHcount = FSHcount + 1
            End If
        Else
            'Windows NT
            theFileName = FileAPI_GetUNCfileName(theFileName)
            ' GENERIC_READ only, so writes through this handle fail. Other handles may still
            ' write, because write sharing is granted.
            retHandle = CreateFileW_NoUDT(theFileName, GENERIC_READ, FILE_SHARE_READ Or FILE_SHARE_WRITE, lpSecurityAttributes(0), CreationDisposition, 0, 0)
        End If

        If retHandle > 0 Then
            FileAPI_OpenFileCount = FileAPI_OpenFileCount + 1
        End If

        FileAPI_OpenFile_READONLY = retHandle
    End Function


    Public Function FileAPI_OpenFile_LockAll(ByVal theFileName As String, ByVal createNewFile As Boolean) As Int32
        Dim CreationDisposition As Int32
        Dim retHandle As Int32
        Dim newFileStream As IO.FileStream

        'Always make an UNC filename to give intended filename the best chance it can get
        '-----------------------------------------------------------------------------------------
        ' ********************************************************************************
        ' *********************** DANGER DANGER DANGER ***********************************
        ' ********************************************************************************
        ' **** UNITEXTREAM.vb ASSUMES THAT ALL FILES ARE FIRST OPENED HERE.
        ' **** All files should be opened/created using this code.
        ' **** Changing code in this routine MAY cause FILE CORRUPTION during
        ' **** EXTRACT, ADD, DELETE, UPDATE operations!!!!!!!!
        ' ********************************************************************************
        Dim lpSecurityAttributes() As Byte
        ReDim lpSecurityAttributes(0)
        Call UDT_InitSECURITY_ATTRIBUTES(lpSecurityAttributes)

        If createNewFile = False Then
            'Dont create, existing file must EXIST
            CreationDisposition = OPEN_EXISTING
        Else
            'Create our Copy file (always add to existing data or create empty file)
            CreationDisposition = CREATE_ALWAYS
        End If
        If System.Environment.OSVersion.Platform <> PlatformID.Win32NT Then
            'Not Windows NT (Windows 9x, or Mono elsewhere) - use a FileStream object
            'Create the FileStream object
            newFileStream = Nothing
            Try
                If createNewFile = False Then
                    ' FileShare.None here mirrors FILE_SHARE_NONE on the NT branch.
                    newFileStream = New IO.FileStream(theFileName, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
                Else
                    newFileStream = New IO.FileStream(theFileName, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.None)
                End If
            Catch ex As Exception

            End Try
            If Not IsNothing(newFileStream) Then
                ReDim Preserve FSHarray(FSHcount)
                FSHarray(FSHcount) = newFileStream
                retHandle = newFileStream.SafeFileHandle.DangerousGetHandle().ToInt32
                FSHcount = FSHcount + 1
            End If
        Else
            'Windows NT
            theFileName = FileAPI_GetUNCfileName(theFileName)
            ' FILE_SHARE_NONE: this open fails if another handle is already open on the file, and
            ' any later open fails until this handle is closed.
            retHandle = CreateFileW_NoUDT(theFileName, GENERIC_READ Or GENERIC_WRITE, FILE_SHARE_NONE, lpSecurityAttributes(0), CreationDisposition, 0, 0)
        End If

        If retHandle > 0 Then
            FileAPI_OpenFileCount = FileAPI_OpenFileCount + 1
        End If

        FileAPI_OpenFile_LockAll = retHandle
    End Function

    Public Function FileAPI_SetFileSize(ByVal hFile As Int32, ByVal fileLength As Int64) As Boolean
        'Method to resize a file (expand or shrink).
        'If expanding beyond current End Of File, NULS are added from prior EOF to new EOF
        'If shriking, end of file character is shifted accordingly and remaing bytes are
        ' available to be overwritten when updating the file.
        Dim lngValueHigh As Int32
        Dim lngValueLow As Int32
        Dim rSetEndOfFile As Int32

        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then
            Try
                With PVT_FileAPI_GetFileStream(hFile)
                    .Position = fileLength
                    .SetLength(fileLength)
                End With
                Return (True)
            Catch ex As Exception
                Return (False)
            End Try
        End If
        Call PVT_FileAPI_LongTo2Int32s(fileLength, lngValueHigh, lngValueLow)
        ' SetEndOfFile cuts or extends at the pointer, so the pointer is
        ' left at fileLength afterwards.
        Call SetFilePointer(hFile, lngValueLow, lngValueHigh, FILE_BEGIN)
        rSetEndOfFile = SetEndOfFile(hFile)
        FileAPI_SetFileSize = CBool(rSetEndOfFile)
    End Function

    Public Function FileNum_SetFileSize(ByVal theFileNumber As Int32, ByVal fileLength As Int64) As Boolean
        '=============================================================================
        'Method to resize a file (expand or shrink).
        'If expanding beyond current End Of File, NULS are added from prior EOF to new EOF
        'If shriking, end of file character is shifted accordingly and remaing bytes are
        ' available to be overwritten when updating the file.
        '=============================================================================
        Dim success As Boolean = False

        success = FileAPI_SetFileSize(theFileNumber, fileLength)
        If Not success Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_SetFileSize.  FileNum=" & theFileNumber & " NewSize=" & fileLength)
        End If
        Return (success)
    End Function

    Public Function FileAPI_SetFileOffset(ByVal hFile As Int32, ByVal fileOffset As Int64) As Boolean
        '=============================================================================
        'Method to move the file pointer to the specified zero-based offset.
        'Returns True if the file pointer ends up at that offset.
        '=============================================================================
        Dim lngValueHigh As Int32
        Dim lngValueLow As Int32
        Dim retVal As Boolean

        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then
            Try
                PVT_FileAPI_GetFileStream(hFile).Position = fileOffset
                Return (True)
            Catch ex As Exception
                Return (False)
            End Try
        End If
        Call PVT_FileAPI_LongTo2Int32s(fileOffset, lngValueHigh, lngValueLow)
        Call SetFilePointer(hFile, lngValueLow, lngValueHigh, FILE_BEGIN)
        ' Success is judged by reading the pointer back, not by the SetFilePointer result. So this
        ' fails whenever the pointer cannot be read back.
        If FileAPI_GetCurrentOffset(hFile) = fileOffset Then
            retVal = True
        Else
            retVal = False
        End If
        FileAPI_SetFileOffset = retVal
    End Function

    Private Sub PVT_FileAPI_StringToByteArray(ByVal theString As String, ByRef theByteArray() As Byte, ByRef theByteCount As Int32)
        Dim xp As Int32
        theByteCount = Len(theString)
        ReDim theByteArray(theByteCount - 1)
        For xp = 0 To theByteCount - 1
            theByteArray(xp) = CType(Asc(Mid(theString, xp + 1, 1)), Byte)
        Next
    End Sub
    ''' <summary>
    ''' 32-bit layout: nLength, lpSecurityDescriptor and bInheritHandle, four bytes each. Only
    ''' nLength is set, as 12 in byte 0 (little-endian). The zeroed rest means default security and
    ''' a handle that child processes do not inherit.
    ''' </summary>
    Private Sub UDT_InitSECURITY_ATTRIBUTES(ByRef udtBytes() As Byte)
        ReDim udtBytes(SECURITY_ATTRIBUTES_UDTsize - 1)
        udtBytes(0) = SECURITY_ATTRIBUTES_UDTsize
    End Sub
    Public Function FileAPI_MarkFileSparse(ByVal hFile As Int32) As Boolean
        '==========================================================================
        'Sets NTFS file to "sparse (Compress selected ranges of zeros (Hex00)"
        ' to disk.  Only works on NTFS file system.
        'SPECIAL NOTE:  Sparse files have no performance penalty in Windows.
        ' However, PKZIP and Windows Explorer "Properties" ambivalently report
        ' expanded filesize, not compressed filesize (PKZIP reports actual disk
        ' filesize, Explorer "Properties" reports expanded filesize).
        'NO BIG DEAL, file works fine and is compressed.
        '==========================================================================
        Dim Success As Int32
        Dim numBytes() As Byte
        Dim udtOverlapped() As Byte

        ReDim udtOverlapped(0)
        Call UDT_InitOVERLAPPED(udtOverlapped)
        ReDim numBytes(0)
        ' FSCTL_SET_SPARSE needs no input buffer. On a file system without sparse support the call
        ' fails and False comes back.
        Success = DeviceIoControl_NoUDT(hFile, FSCTL_SET_SPARSE, 0, Nothing, Nothing, Nothing, numBytes(0), udtOverlapped(0))
        FileAPI_MarkFileSparse = CBool(Success)
    End Function

    Public Function FileNum_MarkFileSparse(ByVal theFileNumber As Int32) As Boolean
        '========================================================================================
        'Same as FileAPI_MarkFileSparse but uses Filenumber
        '========================================================================================
        FileNum_MarkFileSparse = FileAPI_MarkFileSparse(theFileNumber)
    End Function
    Public Function FileNum_Binary_GetLineString(ByVal theFileNumber As Int32, ByVal fileOffset As Int64, ByRef retString As String) As Boolean
        ' FileNum_ offsets are 1-based. A negative one is replaced by the current position, also
        ' read back 1-based. After subtracting one, the offset must be 0 or more, so offset 1 is
        ' the first byte.
        If ((theFileNumber > -1) And (fileOffset < 0)) Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)
        Dim retVal As Boolean = False

        fileOffset = fileOffset - 1
        ' File numbers must be positive. If this check fails, retVal stays False and the Err.Raise
        ' below reports it.
        If theFileNumber > 0 And fileOffset > -1 Then
            retVal = FileAPI_ReadLineFromBinaryFile(theFileNumber, fileOffset, -1, vbCrLf, retString)
        End If
        FileNum_Binary_GetLineString = retVal

        If Not retVal Then
            ' Err.Raise takes Number, Source and Description in that order, so this text arrives
            ' in Err.Source.
            Err.Raise(vbObjectError + 513, "Error in FileNum_Input_GetLineString.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
        End If
    End Function


    Public Function FileNum_Input_GetLineString(ByVal theFileNumber As Int32, ByVal fileOffset As Int64, ByRef retString As String) As Boolean
        If ((theFileNumber > -1) And (fileOffset < 0)) Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)
        Dim retVal As Boolean = False

        fileOffset = fileOffset - 1
        If theFileNumber > 0 And fileOffset > -1 Then
            retVal = FileAPI_ReadLineFromBinaryFile(theFileNumber, fileOffset, -1, vbCrLf, retString)
        End If
        FileNum_Input_GetLineString = retVal

        If Not retVal Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_Input_GetLineString.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
        End If
    End Function

    Private Function FileStream_ReadLineFromBinaryFile(ByRef theFileStream As IO.FileStream, ByVal inpFoffset As Int64, ByVal inpFLen As Int64, ByVal EOLstring As String, ByRef retLineStr As String) As Boolean
        '=================================================================================
        'Read one line (not EOL included) from the stream, starting at the offset
        ' passed in.
        'Return True if line was read
        '=================================================================================
        Dim inpStr As String
        Dim tmpInstr As Int32
        Dim offsetCounter As Int64
        Dim EOL_Length As Int32
        Dim tmpRetVal As Boolean
        Dim byteCount As Int32
        Dim byteArray() As Byte

        retLineStr = ""
        If inpFoffset < 0 Then
            inpFoffset = FileStream_GetCurrentOffset(theFileStream)
        End If
        If inpFLen < 1 Then inpFLen = theFileStream.Length
        EOL_Length = Len(EOLstring)
        tmpRetVal = True

        offsetCounter = inpFoffset
        ReDim byteArray(0)
        inpStr = ""
        byteCount = 4000
        Do While offsetCounter <= inpFLen
            ' The window shrinks to the bytes left in the stream and never grows back.
            If byteCount > theFileStream.Length - offsetCounter Then
                byteCount = CType(theFileStream.Length - offsetCounter, Int32)
            End If
            ReDim byteArray(byteCount - 1)
            theFileStream.Position = offsetCounter
            theFileStream.Read(byteArray, 0, byteArray.Length)
            inpStr = System.Text.Encoding.Default.GetString(byteArray)
            tmpInstr = InStr(1, inpStr, EOLstring)
            If tmpInstr > 1 Then
                'EOLstring found on this iteration, add string and finished
                retLineStr = retLineStr & Left(inpStr, tmpInstr - 1)
                Exit Do
            ElseIf tmpInstr = 1 Then
                'EOLstring immediate, string has 0 length
                retLineStr = retLineStr & ""
                Exit Do
            ElseIf offsetCounter + byteCount >= theFileStream.Length Then
                'EOLstring not found before the end of the stream, the rest is the line
                retLineStr = retLineStr & inpStr
                Exit Do
            Else
                'EOLstring not found
                retLineStr = retLineStr & Left(inpStr, byteCount - EOL_Length + 1)
            End If
            offsetCounter = offsetCounter + byteCount - EOL_Length + 1
        Loop
        ' Same rule as the handle version: the position ends just past the terminator, one byte
        ' per character.
        theFileStream.Position = inpFoffset + Len(retLineStr) + EOL_Length

        FileStream_ReadLineFromBinaryFile = tmpRetVal
    End Function
    Public Function FileNum_ReadLineFromBinaryFile(ByVal theFileNumber As Int32, ByVal fileOffset As Int64, ByVal inpFLen As Int64, ByVal EOLstring As String, ByRef retLineStr As String) As Boolean
        '=================================================================================
        'Read one line (not EOL included) from the file, starting at the 1-based
        ' offset passed in.
        'Return True if line was read
        '=================================================================================
        Dim retVal As Boolean = False

        fileOffset = fileOffset - 1
        retVal = FileAPI_ReadLineFromBinaryFile(theFileNumber, fileOffset, inpFLen, EOLstring, retLineStr)
        FileNum_ReadLineFromBinaryFile = retVal

        If Not retVal Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_ReadLineFromBinaryFile.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
        End If
    End Function

    Public Function FileNum_Binary_PutByte(ByVal theFileNumber As Int32, ByVal fileOffset As Int64, ByVal outByte As Byte) As Boolean
        If ((theFileNumber > -1) And (fileOffset < 0)) Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)
        Dim retVal As Boolean = False

        fileOffset = fileOffset - 1
        If theFileNumber > 0 And fileOffset > -1 Then
            retVal = FileAPI_PutByte(theFileNumber, fileOffset, outByte)
        End If
        FileNum_Binary_PutByte = retVal

        If Not retVal Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_Binary_PutByte.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
        End If
    End Function


    Public Function FileNum_Binary_GetByte(ByVal theFileNumber As Int32, ByVal fileOffset As Int64, ByRef retByte As Byte) As Boolean
        If ((theFileNumber > -1) And (fileOffset < 0)) Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)
        Dim retVal As Boolean = False

        fileOffset = fileOffset - 1
        If theFileNumber > 0 And fileOffset > -1 Then
            retVal = FileAPI_GetByte(theFileNumber, fileOffset, retByte)
        End If
        FileNum_Binary_GetByte = retVal

        If Not retVal Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_Binary_GetByte.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
        End If
    End Function

    Public Function FileNum_Binary_GetINT32(ByVal theFileNumber As Int32, ByVal fileOffset As Int64, ByRef retInteger As Int32) As Boolean
        If ((theFileNumber > -1) And (fileOffset < 0)) Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)
        Dim retVal As Boolean = False

        fileOffset = fileOffset - 1
        If theFileNumber > 0 And fileOffset > -1 Then
            retVal = FileAPI_GetINT32(theFileNumber, fileOffset, retInteger)
        End If
        FileNum_Binary_GetINT32 = retVal

        If Not retVal Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_Binary_GetINT32.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
        End If
    End Function


    Public Function FileNum_IsEOF(ByVal theFileNumber As Int32) As Boolean

        ' Numbers below 1 raise instead of returning.
        If theFileNumber < 1 Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_IsEOF.  FileNum=" & theFileNumber)
            Exit Function
        Else
            FileNum_IsEOF = FileAPI_IsEOF(theFileNumber)
        End If
    End Function

    Public Function FileStream_IsEOF(ByVal theFileStream As IO.FileStream) As Boolean

        If IsNothing(theFileStream) = True Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_IsEOF.  Stream is Nothing")
            Exit Function
        Else
            FileStream_IsEOF = (theFileStream.Position >= theFileStream.Length)
        End If
    End Function
    Public Function FileStream_SetFileSize(ByVal theFileStream As IO.FileStream, ByVal fileLength As Int64) As Boolean
        '=============================================================================
        'Method to resize a file (expand or shrink).
        'If expanding beyond current End Of File, NULS are added from prior EOF to new EOF
        'If shriking, end of file character is shifted accordingly and remaing bytes are
        ' available to be overwritten when updating the file.
        '=============================================================================
        Dim success As Boolean

        Try
            theFileStream.SetLength(fileLength)
            success = True
        Catch ex As Exception
            success = False
            Err.Raise(vbObjectError + 513, "Error in FileNum_SetFileSize.  StreamName=" & theFileStream.Name & " NewSize=" & fileLength)
        End Try
        FileStream_SetFileSize = success
    End Function

    Public Function FileStream_OpenBINARY_ReadOnly(ByVal theFileName As String, ByRef retFileStream As System.IO.FileStream) As Boolean
        '-----------------------------------------------------------------------------------------
        ' ********************************************************************************
        ' *********************** DANGER DANGER DANGER ***********************************
        ' ********************************************************************************
        ' **** UNITEXTREAM.vb ASSUMES THAT ALL FILES ARE FIRST OPENED HERE.
        ' **** All files should be opened/created using this code.
        ' **** Changing code in this routine MAY cause FILE CORRUPTION during
        ' **** EXTRACT, ADD, DELETE, UPDATE operations!!!!!!!!
        ' ********************************************************************************
        Dim retVal As Boolean = False
        Try
            retFileStream = New System.IO.FileStream(theFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            retVal = True
        Catch ex As Exception
        End Try

        Return (retVal)
    End Function

    Public Function FileStream_OpenBINARY(ByVal theFileName As String, ByRef retFileStream As System.IO.FileStream) As Boolean
        '-----------------------------------------------------------------------------------------
        ' ********************************************************************************
        ' *********************** DANGER DANGER DANGER ***********************************
        ' ********************************************************************************
        ' **** UNITEXTREAM.vb ASSUMES THAT ALL FILES ARE FIRST OPENED HERE.
        ' **** All files should be opened/created using this code.
        ' **** Changing code in this routine MAY cause FILE CORRUPTION during
        ' **** EXTRACT, ADD, DELETE, UPDATE operations!!!!!!!!
        ' ********************************************************************************
        Dim retVal As Boolean = False
        Try
            retFileStream = New System.IO.FileStream(theFileName, IO.FileMode.Open, IO.FileAccess.ReadWrite)
            retVal = True
        Catch ex As Exception
        End Try

        Return (retVal)
    End Function
    Public Function FileStream_OpenBINARY_LockALL(ByVal theFileName As String, ByRef retFileStream As System.IO.FileStream) As Boolean
        '-----------------------------------------------------------------------------------------
        ' ********************************************************************************
        ' *********************** DANGER DANGER DANGER ***********************************
        ' ********************************************************************************
        ' **** UNITEXTREAM.vb ASSUMES THAT ALL FILES ARE FIRST OPENED HERE.
        ' **** All files should be opened/created using this code.
        ' **** Changing code in this routine MAY cause FILE CORRUPTION during
        ' **** EXTRACT, ADD, DELETE, UPDATE operations!!!!!!!!
        ' ********************************************************************************
        Dim retVal As Boolean = False
        Try
            retFileStream = New System.IO.FileStream(theFileName, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
            retVal = True
        Catch ex As Exception
        End Try

        Return (retVal)
    End Function
    Public Function FileNum_OpenBINARY(ByVal theFileName As String, ByRef retFileNumber As Int32) As Boolean

        Dim retVal As Boolean = False
        retFileNumber = FileAPI_OpenFile(theFileName, False)
        retVal = retFileNumber > 0
        FileNum_OpenBINARY = retVal

        If Not retVal Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_OpenBinary.  FileName=" & theFileName)
        End If
    End Function

    Public Function FileNum_OpenBINARY_LockAll(ByVal theFileName As String, ByRef retFileNumber As Int32) As Boolean

        Dim retVal As Boolean = False
        retFileNumber = FileAPI_OpenFile_LockAll(theFileName, False)
        retVal = retFileNumber > 0
        FileNum_OpenBINARY_LockAll = retVal

        If Not retVal Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_OpenBinary_LockAll.  FileName=" & theFileName)
        End If
    End Function

    Public Function FileNum_OpenBINARY_ReadOnly(ByVal theFileName As String, ByRef retFileNumber As Int32) As Boolean

        Dim retVal As Boolean = False
        retFileNumber = FileAPI_OpenFile_READONLY(theFileName, False)
        retVal = retFileNumber > 0
        FileNum_OpenBINARY_ReadOnly = retVal

        If Not retVal Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_OpenBinary_ReadOnly.  FileName=" & theFileName)
        End If
    End Function

    Public Function FileNum_OpenOUTPUT_APPEND(ByVal theFileName As String, ByRef retFileNumber As Int32) As Boolean

        Dim retVal As Boolean = False
        Dim flen As Int64

        ' Opens with OPEN_EXISTING, so appending needs an existing file. FileNum_OpenOUTPUT would
        ' truncate it instead.
        retFileNumber = FileAPI_OpenFile(theFileName, False)
        retVal = retFileNumber > 0

        flen = FileAPI_GetFileSize(retFileNumber) 'Insure pointer is at END_OF_FILE
        ' A size of 100 gives 1-based offset 101, which is 0-based 100, right after the last byte.
        Call FileNum_SetCurrentOffset(retFileNumber, flen + 1)

        FileNum_OpenOUTPUT_APPEND = retVal

        If Not retVal Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_OpenOutput_Append.  FileName=" & theFileName)
        End If
    End Function

    Public Function FileNum_OpenOUTPUT(ByVal theFileName As String, ByRef retFileNumber As Int32) As Boolean

        Dim retVal As Boolean = False
        ' CREATE_ALWAYS cuts an existing file to zero length or creates a new one.
        retFileNumber = FileAPI_OpenFile(theFileName, True)
        retVal = retFileNumber > 0
        FileNum_OpenOUTPUT = retVal

        If Not retVal Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_OpenOutput.  FileName=" & theFileName)
        End If
    End Function
    Public Function FileNum_OpenOUTPUT_LockAll(ByVal theFileName As String, ByRef retFileNumber As Int32) As Boolean

        Dim retVal As Boolean = False
        retFileNumber = FileAPI_OpenFile_LockAll(theFileName, True)
        retVal = retFileNumber > 0
        FileNum_OpenOUTPUT_LockAll = retVal

        If Not retVal Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_OpenOutput_LockAll.  FileName=" & theFileName)
        End If
    End Function
    Public Function FileNum_OpenINPUT(ByVal theFileName As String, ByRef retFileNumber As Int32) As Boolean

        Dim retVal As Boolean = False
        retFileNumber = FileAPI_OpenFile_READONLY(theFileName, False)
        retVal = retFileNumber > 0
        FileNum_OpenINPUT = retVal

        If Not retVal Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_OpenInput.  FileName=" & theFileName)
        End If
    End Function


    Public Function FileNum_Binary_GetBytes(ByVal theFileNumber As Int32, ByVal fileOffset As Int64, ByVal readNumBytes As Int32, ByRef byteArray() As Byte) As Boolean
        If ((theFileNumber > -1) And (fileOffset < 0)) Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)
        Dim retVal As Boolean = False

        fileOffset = fileOffset - 1
        If theFileNumber > 0 And fileOffset > -1 Then
            retVal = FileAPI_GetBytes(theFileNumber, fileOffset, readNumBytes, byteArray)
        End If
        FileNum_Binary_GetBytes = retVal
        If Not retVal Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_Binary_GetBytes.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
        End If
    End Function


    Public Function FileNum_Binary_PutBytes(ByVal theFileNumber As Int32, ByVal fileOffset As Int64, ByRef byteArray() As Byte) As Boolean

        Dim numBytes As Int32
        If ((theFileNumber > -1) And (fileOffset < 0)) Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)
        Dim retVal As Boolean = False

        fileOffset = fileOffset - 1
        numBytes = -1
        ' The whole array is always written; there is no count argument.
        numBytes = UBound(byteArray) - LBound(byteArray) + 1
        If theFileNumber > 0 And fileOffset > -1 Then
            retVal = FileAPI_PutBytes(theFileNumber, fileOffset, numBytes, byteArray)
        End If
        FileNum_Binary_PutBytes = retVal

        If Not retVal Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_Binary_PutBytes.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
        End If
    End Function

    Public Function FileNum_Binary_PutSparseZeros(ByVal theFileNumber As Int32, ByVal fileOffset As Int64, ByVal numZeros As Int64) As Boolean

        If ((theFileNumber > -1) And (fileOffset < 0)) Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)
        Dim retVal As Boolean = False

        fileOffset = fileOffset - 1
        If theFileNumber > 0 And fileOffset > -1 Then
            retVal = FileAPI_PutSparseZeros(theFileNumber, fileOffset, numZeros)
        End If
        FileNum_Binary_PutSparseZeros = retVal

        If Not retVal Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_Binary_PutBytes.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
        End If
    End Function
    Public Function FileNum_Binary_PutString(ByVal theFileNumber As Int32, ByVal fileOffset As Int64, ByVal theString As String) As Boolean
        If ((theFileNumber > -1) And (fileOffset < 0)) Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)
        Dim retVal As Boolean = False

        fileOffset = fileOffset - 1
        If theFileNumber > 0 And fileOffset > -1 Then
            retVal = FileAPI_PutString(theFileNumber, fileOffset, theString)
        End If
        FileNum_Binary_PutString = retVal

        If Not retVal Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_Binary_PutString.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
        End If
    End Function

    Public Function FileNum_Output_PrintString(ByVal theFileNumber As Int32, ByVal fileOffset As Int64, ByVal theString As String) As Boolean
        If ((theFileNumber > -1) And (fileOffset < 0)) Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)
        Dim retVal As Boolean = False

        fileOffset = fileOffset - 1
        If theFileNumber > 0 And fileOffset > -1 Then
            ' Adds CR LF, so each call writes one line.
            retVal = FileAPI_PutString(theFileNumber, fileOffset, theString & vbCrLf)
        End If
        FileNum_Output_PrintString = retVal

        If Not retVal Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_Output_PrintString.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
        End If
    End Function
    Public Function FileNum_Binary_GetString(ByVal theFileNumber As Int32, ByVal fileOffset As Int64, ByVal readNumBytes As Int32, ByRef retString As String) As Boolean
        If ((theFileNumber > -1) And (fileOffset < 0)) Then fileOffset = FileNum_GetCurrentOffset(theFileNumber)
        Dim retVal As Boolean = False

        fileOffset = fileOffset - 1
        If theFileNumber > 0 And fileOffset > -1 Then
            retVal = FileAPI_GetString(theFileNumber, fileOffset, readNumBytes, retString)
        End If
        FileNum_Binary_GetString = retVal

        If Not retVal Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_Binary_GetString.  FileNum=" & theFileNumber & "  Offset=" & fileOffset)
        End If
    End Function

    Public Sub FileNum_Close(ByVal theFileNumber As Int32)
        Dim retVal As Boolean = False

        ' The close result is not reported and nothing is raised.
        retVal = FileAPI_CloseFile(theFileNumber)
        If theFileNumber < 1 Or retVal = False Then
        End If
        Exit Sub

    End Sub
    Public Function FileStream_SetCurrentOffset(ByVal theFileStream As IO.FileStream, ByVal newOffset As Int64) As Boolean
        Dim retVal As Boolean = False

        Try
            theFileStream.Position = newOffset
            retVal = True
        Catch ex As Exception
            retVal = False
            Err.Raise(vbObjectError + 513, "Error in FileNum_GetCurrentOffset.  StreamName=" & theFileStream.Name)
        End Try

        FileStream_SetCurrentOffset = retVal
    End Function

    Public Function FileNum_GetFileSize(ByVal theFileNumber As Int32) As Int64
        Dim retValue As Int64

        If theFileNumber < 1 Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_GetFileSize.  FileNum=" & theFileNumber)
        Else
            retValue = FileAPI_GetFileSize(theFileNumber)
        End If

        Return (retValue)
    End Function

    Public Function FileAPI_GetFileSizeOnDisk(ByVal theFileSize As Int64, ByVal driveLetter As String) As Int64
        '==========================================
        ' Returns the file size rounded up to a
        '  whole number of clusters on the drive
        '==========================================
        Dim clusterSize As Int32
        Dim bytesPerSector As Int32
        Dim sectorsPerCluster As Int32, totalNumClusters As Int32, numFreeClusters As Int32
        ' Rounds up to whole clusters of the drive named by the first letter. With 4,096-byte
        ' clusters, 5,000 becomes 8,192, while 8,192 and 0 stay as they are.
        driveLetter = UCase(Left(driveLetter, 1)) & ":\"
        GetDiskFreeSpace(driveLetter, sectorsPerCluster, bytesPerSector, numFreeClusters, totalNumClusters)
        clusterSize = bytesPerSector * sectorsPerCluster
        If theFileSize Mod clusterSize <> 0 Then
            theFileSize = theFileSize + clusterSize - theFileSize Mod clusterSize
        End If

        Return (theFileSize)
    End Function

    Public Function FileAPI_GetFileType(ByVal theFileName As String) As String
        Dim shFileInfo() As Byte
        Dim tempDispType As String

        theFileName = theFileName & Chr(0)
        ReDim shFileInfo(0)
        Call UDT_InitSHFILEINFO(shFileInfo)
        ' SHGFI_USEFILEATTRIBUTES makes the shell answer from the name alone, so the file need not
        ' exist and the type comes from its extension. SHGFI_TYPENAME fills the 80-byte type name
        ' field.
        Call SHGetFileInfo_NoUDT(theFileName, 0, shFileInfo(0), SHFILEINFO_UDTsize, SHGFI_TYPENAME Or SHGFI_USEFILEATTRIBUTES)
        tempDispType = ""
        Call UDT_GetSHFILEINFO_Info(shFileInfo, 0, 0, 0, "", tempDispType)

        Return (tempDispType)
    End Function

    Public Function FileStream_GetCurrentOffset(ByVal theFileStream As IO.FileStream) As Int64
        Try
            FileStream_GetCurrentOffset = theFileStream.Position
        Catch ex As Exception
            'This routine often receives a "File not found" error, cause unknown.
            ' No important effect known, turning into an exception gets rid of a
            ' bothersome error message.
            Err.Raise(vbObjectError + 513, "Error in FileNum_GetCurrentOffset.  StreamName=" & theFileStream.Name)
        End Try
    End Function


    Public Function FileNum_GetCurrentOffset(ByVal theFileNumber As Int32) As Int64
        Dim retOffset As Int64

        retOffset = -1
        If theFileNumber > 0 Then
            retOffset = FileAPI_GetCurrentOffset(theFileNumber)
            ' Converted to 1-based so the value can be passed back to the FileNum_ setters
            ' unchanged.
            retOffset = retOffset + 1
        End If
        FileNum_GetCurrentOffset = retOffset

        If theFileNumber < 1 Or retOffset < 0 Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_GetCurrentOffset.  FileNum=" & theFileNumber)
        End If
    End Function

    Public Function FileNum_SetCurrentOffset(ByVal theFileNumber As Int32, ByVal newOffset As Int64) As Boolean
        Dim retVal As Boolean = False

        ' Back to 0-based, so FileNum_SetCurrentOffset(1) moves to the first byte.
        newOffset = newOffset - 1
        retVal = FileAPI_SetFileOffset(theFileNumber, newOffset)
        FileNum_SetCurrentOffset = retVal

        If Not retVal Then
            Err.Raise(vbObjectError + 513, "Error in FileNum_GetCurrentOffset.  FileNum=" & theFileNumber)
        End If
    End Function

    Public Function FileAPI_GetOpenFileCount() As Int32
        FileAPI_GetOpenFileCount = FileAPI_OpenFileCount
    End Function

    Public Function FileNum_GetOpenFileCount() As Int32
        FileNum_GetOpenFileCount = FileAPI_GetOpenFileCount()
    End Function

    Public Function FileAPI_DeleteFile(ByVal theFileName As String) As Boolean

        ' Success means the file is absent afterwards, so a file that never existed also gives
        ' True. Exceptions are swallowed.
        Try
            IO.File.Delete(theFileName)
        Catch ex As Exception

        End Try
        FileAPI_DeleteFile = Not IO.File.Exists(theFileName)
    End Function
    Public Function FileAPI_GetFileSizeString(ByVal theFileSize As Int64) As String
        '==========================================
        ' Returns a string in the form of 
        '  x,xxx bytes
        '  x.xx KB
        '  x.xx MB
        '  x.xx GB
        '==========================================
        Dim retSizeStr As String = ""
        Dim scaledSize As Double
        Dim unitStr As String

        ' Units step by 1024. For example, 1,536 gives 1.50 KB, 15,360 gives 15.0 KB and 512,000
        ' gives 500 KB. The bounds from GB up use 1024L so the products are Int64; in Int32 they
        ' would overflow.
        scaledSize = 0
        unitStr = ""
        If theFileSize < 1024 Then
            '0 Byte < theFileSize <= 1023 Byte
            scaledSize = theFileSize
            unitStr = " bytes"
            retSizeStr = Format(scaledSize, "###,##0") & " bytes"
        ElseIf theFileSize < 1024 * 1024 Then
            '1 kB < theFileSize <= 1023 KB
            scaledSize = theFileSize / (1024)
            unitStr = " KB"
        ElseIf theFileSize < 1024 * 1024 * 1024 Then
            '1 MB < theFileSize <= 1023 MB
            scaledSize = theFileSize / (1024 * 1024)
            unitStr = " MB"
        ElseIf theFileSize < 1024L * 1024 * 1024 * (1024) Then
            '1 GB < theFileSize <= 1023 GB
            scaledSize = theFileSize / (1024 * 1024 * 1024)
            unitStr = " GB"
        ElseIf theFileSize < 1024L * 1024 * 1024 * 1024 * (1024) Then
            '1 TB < theFileSize <= 1023 TB
            scaledSize = theFileSize / (1024L * 1024 * 1024 * (1024))
            unitStr = " TB"
        End If
        If unitStr = " bytes" Then
            'Whole bytes, formatted above
        ElseIf scaledSize < 10 Then
            'A single digit precedes decimal
            retSizeStr = Format(scaledSize, "###,##0.00") & unitStr
        ElseIf scaledSize < 100 Then
            'Two digits precede decimal
            retSizeStr = Format(scaledSize, "###,##0.0") & unitStr
        Else
            'Three digits precede decimal.  No decimal places floating display second digit
            retSizeStr = Format(scaledSize, "###,##0") & unitStr
        End If

        Return (retSizeStr)
    End Function
    Private Sub UDT_InitSHFILEINFO(ByRef udtBytes() As Byte)
        '-----------------------------------------
        'Must init the following UDT
        'Private Type SHFILEINFO
        '0-3   hIcon              As Long      '4 bytes
        '4-7   iIcon              As Long      '4 bytes
        '8-11  dwAttributes       As Long      '4 bytes
        '12-271 szDisplayName     As String * MAX_PATH scalar 256 length
        '272-351 szTypeName       As String * 80 scalar 80 length
        'End Type
        '-----------------------------------------
        ReDim udtBytes(SHFILEINFO_UDTsize - 1) 'SHFILEINFO_UDTsize=352
    End Sub

    ''' <summary>
    ''' Each string ends at the first zero byte. Every byte maps through Chr, so the text is read in
    ''' the ANSI code page.
    ''' </summary>
    Private Function UDT_GetSHFILEINFO_Info(ByRef udtBytes() As Byte, ByRef hIcon As Int32, ByRef idxIcon As Int32, ByRef fAttribs As Int32, ByVal retDispName As String, ByRef retDispType As String) As Int32
        Dim xp As Int32
        Dim tStr As String

        CopyMemory_FromBYTEtoINT32(hIcon, udtBytes(0), 4)
        CopyMemory_FromBYTEtoINT32(idxIcon, udtBytes(4), 4)
        CopyMemory_FromBYTEtoINT32(fAttribs, udtBytes(8), 4)

        tStr = ""
        For xp = 12 To 271
            If udtBytes(xp) = 0 Then Exit For
            tStr = tStr & Chr(udtBytes(xp))
        Next xp
        retDispName = tStr
        tStr = ""
        For xp = 272 To 351
            If udtBytes(xp) = 0 Then Exit For
            tStr = tStr & Chr(udtBytes(xp))
        Next xp
        retDispType = tStr
    End Function

    Public Function Stream_Binary_PutString(ByRef theStream As IO.MemoryStream, ByVal fileOffset As Int64, ByVal theString As String) As Boolean
        '=============================================================
        ' Writes the string into the stream at the 1-based offset
        '=============================================================
        Dim byteArray() As Byte
        Dim retVal As Boolean

        ' Offsets here are 1-based, and a negative one writes at the current position. The string
        ' is encoded with Encoding.Default, so its byte count can differ from Len under multi-byte
        ' code pages.
        If fileOffset < 0 Then fileOffset = theStream.Position + 1
        fileOffset = fileOffset - 1
        byteArray = System.Text.Encoding.Default.GetBytes(theString)
        If fileOffset > -1 Then
            'Set the desired location in the underlying stream
            If byteArray.Length + fileOffset > theStream.Capacity Then
                theStream.Capacity = theStream.Capacity + byteArray.Length
            End If
            theStream.Position = fileOffset
            theStream.Write(byteArray, 0, byteArray.Length)
            retVal = True
        End If
        Return (retVal)
    End Function

    Public Function Stream_Input_GetLineString(ByRef theStream As IO.MemoryStream, ByVal fileOffset As Int64, ByRef retString As String) As Boolean
        ' Offsets here are 1-based, and a negative one reads from the current position.
        If (fileOffset < 0) Then fileOffset = theStream.Position + 1
        Dim retVal As Boolean = False

        fileOffset = fileOffset - 1
        If fileOffset > -1 Then
            retVal = Stream_ReadLineFromBinaryFile(theStream, fileOffset, -1, vbCrLf, retString)
        End If
        Stream_Input_GetLineString = retVal
    End Function
    Private Function Stream_ReadLineFromBinaryFile(ByRef theStream As IO.MemoryStream, ByVal inpFoffset As Int64, ByVal inpFLen As Int64, ByVal EOLstring As String, ByRef retLineStr As String) As Boolean
        '=================================================================================
        'Read one line (not EOL included) from the stream, starting at the offset
        ' passed in.
        'Return True if line was read
        '=================================================================================
        Dim inpStr As String
        Dim tmpInstr As Int32
        Dim offsetCounter As Int64
        Dim EOL_Length As Int32
        Dim tmpRetVal As Boolean
        Dim byteCount As Int32
        Dim byteArray() As Byte

        retLineStr = ""
        If inpFoffset < 0 Then
            inpFoffset = theStream.Position
        End If
        If inpFLen < 1 Then inpFLen = theStream.Length
        EOL_Length = Len(EOLstring)
        tmpRetVal = True

        offsetCounter = inpFoffset
        ReDim byteArray(0)
        inpStr = ""
        byteCount = 4000
        Do While offsetCounter <= inpFLen
            If byteCount > theStream.Length - offsetCounter Then
                byteCount = CType(theStream.Length - offsetCounter, Int32)
            End If
            ReDim byteArray(byteCount - 1)
            theStream.Position = offsetCounter
            theStream.Read(byteArray, 0, byteArray.Length)
            inpStr = System.Text.Encoding.Default.GetString(byteArray)
            tmpInstr = InStr(1, inpStr, EOLstring)
            If tmpInstr > 1 Then
                'EOLstring found on this iteration, add string and finished
                retLineStr = retLineStr & Left(inpStr, tmpInstr - 1)
                Exit Do
            ElseIf tmpInstr = 1 Then
                'EOLstring immediate, string has 0 length
                retLineStr = retLineStr & ""
                Exit Do
            ElseIf offsetCounter + byteCount >= theStream.Length Then
                'EOLstring not found before the end of the stream, the rest is the line
                retLineStr = retLineStr & inpStr
                Exit Do
            Else
                'EOLstring not found
                retLineStr = retLineStr & Left(inpStr, byteCount - EOL_Length + 1)
            End If
            offsetCounter = offsetCounter + byteCount - EOL_Length + 1
        Loop
        theStream.Position = inpFoffset + Len(retLineStr) + EOL_Length

        Stream_ReadLineFromBinaryFile = tmpRetVal
    End Function

    '==========================================================================================
    ' ******************* NO ROUTINES HAVE BEEN TESTED BELOW THIS LINE ***********************
    '==========================================================================================
    Private Sub UDT_InitOVERLAPPED(ByRef udtBytes() As Byte)
        ReDim udtBytes(OVERLAPPED_UDTsize - 1) 'OVERLAPPED_UDTsize=20
    End Sub

    Private Sub UDT_InitFILEZERODATAINFO(ByRef udtBytes() As Byte)
        ReDim udtBytes(FILEZERODATAINFO_UDTsize - 1) 'FILEZERODATAINFO_UDTsize=Int64(8) Int64(8)
    End Sub

    ''' <summary>
    ''' Fills the FSCTL_SET_ZERO_DATA range: bytes 0-7 hold the first zero offset, and bytes 8-15
    ''' hold the offset just past the last zero. Zeroing offsets 4096 to 8191 means passing 4096 and
    ''' 8192.
    ''' </summary>
    Private Sub UDT_SetFILEZERODATAINFO(ByRef udtBytes() As Byte, ByVal fzdOffset As Int64, ByVal fzdBeyondFinalZero As Int64)
        'fzdOffset is the offset of the first byte to change to hex00 for file-compression for sparse files (offset in file)
        'fzdBeyondFinalZero is the offset immediately beyond the final Hex00 byte (offset in file)
        CopyMemory_FromINT64toBYTE(udtBytes(0), fzdOffset, 8)
        CopyMemory_FromINT64toBYTE(udtBytes(8), fzdBeyondFinalZero, 8)
    End Sub

    ''' <summary>
    ''' Copies into a new sparse NTFS file, leaving long runs of zeros unallocated. Only the first
    ''' character of newFileName is used to find the drive, so the name must start with a drive
    ''' letter.
    ''' </summary>
    Public Function File_CopyToSparseNTFSfile(ByVal inpFileName As String, ByVal newFileName As String) As Boolean
        '--------------------------------------------------------------------------
        ' Requires the input File Name (inpFile) and new File Object to be
        '  created (CopyToFileName) exists on NTFS filesystem.  If not on NTFS
        '  filesystem, routine does nothing and returns False.
        ' This should only be used on an NTFS file system and when creating a
        '  new file.  As such, we always open existing file for read, and a
        '  new file to write in binary mode.
        '--------------------------------------------------------------------------
        Dim newFileHandle As Int32
        Dim byteArray() As Byte
        Dim filePos As Int64, chunkTestNextIndex As Int32
        Dim retVal As Boolean, zerosCount As Int64, inpFileStream As System.IO.FileStream
        Dim byteChunkArraySize As Int32, lastTimeDidDoEvents As Int32
        Dim copyByte As Byte
        Dim myDrive As System.IO.DriveInfo = New System.IO.DriveInfo(Left(newFileName, 1) & ":")
        Dim retDriveString As String = myDrive.DriveFormat.ToString()

        lastTimeDidDoEvents = 0
        If retDriveString <> "NTFS" Then
            retVal = False
        Else
            myDrive = Nothing
            '---------------------------
            ' Now start the main loop
            '---------------------------
            inpFileStream = New System.IO.FileStream(inpFileName, IO.FileMode.Open, IO.FileAccess.Read) 'Read-only
            ' Both the chunk size and the sparse threshold are 128,000 bytes.
            byteChunkArraySize = 1280 * 100
            ReDim byteArray(byteChunkArraySize - 1)
            filePos = 1
            zerosCount = 0
            ' OUTPUT creates the file or truncates it. The file is given its full length before
            ' being marked sparse, so any range that is not written reads as zeros.
            Call FileNum_OpenOUTPUT(newFileName, newFileHandle)
            Call FileNum_SetFileSize(newFileHandle, inpFileStream.Length)
            Call FileNum_MarkFileSparse(newFileHandle)

            filePos = 1

            Do
                ' FileStream positions are 0-based and filePos is 1-based, hence the minus one.
                inpFileStream.Position = filePos - 1
                zerosCount = 0
                ' Counts zero bytes from filePos chunk by chunk and stops at the first nonzero
                ' byte, which exits this inner loop.
                Do
                    lastTimeDidDoEvents = lastTimeDidDoEvents + 1
                    If lastTimeDidDoEvents > 1000 Then
                        System.Windows.Forms.Application.DoEvents()
                        lastTimeDidDoEvents = 0
                    End If
                    If inpFileStream.Position >= inpFileStream.Length - 1 Then Exit Do
                    If inpFileStream.Position + 1 + byteChunkArraySize >= inpFileStream.Length Then
                        byteChunkArraySize = CType((inpFileStream.Length - (inpFileStream.Position + 1)) + 1, Int32)
                        ReDim byteArray(byteChunkArraySize - 1)
                    End If
                    inpFileStream.Read(byteArray, 0, byteChunkArraySize)
                    For chunkTestNextIndex = 0 To byteChunkArraySize - 1
                        If byteArray(chunkTestNextIndex) <> 0 Then
                            Exit Do
                        Else
                            zerosCount = zerosCount + 1
                        End If
                    Next chunkTestNextIndex
                Loop

                ' Runs longer than one chunk become sparse, and filePos skips past them. Anything
                ' shorter is written as data from the last chunk read.
                If zerosCount > 1280 * 100 Then
                    Call FileNum_Binary_PutSparseZeros(newFileHandle, filePos, zerosCount)
                    filePos = filePos + zerosCount
                Else
                    Call FileNum_Binary_PutBytes(newFileHandle, filePos, byteArray)
                    filePos = filePos + byteChunkArraySize
                End If
            Loop While filePos <= inpFileStream.Length
            ' The final byte is copied on its own: Length - 1 here is 0-based and Length in the
            ' FileNum call is 1-based, and both name the last byte.
            inpFileStream.Position = inpFileStream.Length - 1 'zero-based byte counter
            copyByte = CType(inpFileStream.ReadByte, Byte)
            Call FileNum_Binary_PutByte(newFileHandle, inpFileStream.Length, copyByte)
            inpFileStream.Close()
            inpFileStream.Dispose()
            Call FileNum_Close(newFileHandle)
            retVal = True
        End If

        Return (retVal)

    End Function
    ''' <summary>
    ''' Compares byte for byte in 128,000-byte chunks. Files of different lengths return False
    ''' without reading. Opening either file can throw, and that is not caught here.
    ''' </summary>
    Public Function File_CompareWithFile(ByVal inpFileName1 As String, ByVal inpFileName2 As String) As Boolean
        Dim byteArray() As Byte, byteArray2() As Byte, byteCount As Int32
        Dim filePos As Int64, chunkTestNextIndex As Int32
        Dim retVal As Boolean, inpFileStream1 As IO.FileStream, inpFileStream2 As IO.FileStream

        '---------------------------
        ' Now start the main loop
        '---------------------------
        inpFileStream1 = New IO.FileStream(inpFileName1, IO.FileMode.Open, IO.FileAccess.Read) 'Read-only
        Try
            inpFileStream2 = New IO.FileStream(inpFileName2, IO.FileMode.Open, IO.FileAccess.Read) 'Read-only
        Catch ex As Exception
            inpFileStream1.Close()
            Throw
        End Try
        byteCount = 1280 * 100
        ReDim byteArray(byteCount - 1)
        ReDim byteArray2(byteCount - 1)
        filePos = 0

        If inpFileStream1.Length <> inpFileStream2.Length Then
            inpFileStream1.Close()
            inpFileStream1.Dispose()
            inpFileStream2.Close()
            inpFileStream2.Dispose()
            retVal = False
        Else
            Dim chunksSinceDoEvents As Int32 = 0
            retVal = True
            Do
                chunksSinceDoEvents = chunksSinceDoEvents + 1
                ' UI messages are processed every 1,000 chunks.
                If chunksSinceDoEvents > 1000 Then
                    chunksSinceDoEvents = 0
                    System.Windows.Forms.Application.DoEvents()
                End If
                If inpFileStream1.Position >= inpFileStream1.Length Then Exit Do
                ' The last chunk shrinks to what is left: a 300,000-byte file reads 128,000,
                ' 128,000, then 44,000.
                If inpFileStream1.Position + byteCount >= inpFileStream1.Length Then
                    byteCount = CType((inpFileStream1.Length - inpFileStream1.Position), Int32)
                    ReDim byteArray(byteCount - 1)
                    ReDim byteArray2(byteCount - 1)
                End If
                inpFileStream1.Read(byteArray, 0, byteCount)
                inpFileStream2.Read(byteArray2, 0, byteCount)
                For chunkTestNextIndex = 0 To byteCount - 1
                    If byteArray(chunkTestNextIndex) <> byteArray2(chunkTestNextIndex) Then
                        retVal = False
                        Exit Do
                    End If
                Next chunkTestNextIndex
            Loop

            inpFileStream1.Close()
            inpFileStream1.Dispose()
            inpFileStream2.Close()
            inpFileStream2.Dispose()
        End If

        File_CompareWithFile = retVal
    End Function

    Public Function File_GetDateModified(ByVal theFileName As String) As String
        Dim dateModified As String
        Dim tempDT As DateTime
        Dim theFileInfo As System.IO.FileInfo
        dateModified = ""

        Try
            theFileInfo = New System.IO.FileInfo(theFileName)
            ' Uses UTC, unlike FileAPI_GetFileModDate, which formats local time. The format is
            ' MM-DD-YYYY and does not depend on the culture.
            tempDT = theFileInfo.LastWriteTimeUtc
            dateModified = Format(tempDT.Month, "00") & "-" & Format(tempDT.Day, "00") & "-" & tempDT.Year
        Catch ex As Exception

        End Try

        Return (dateModified)
    End Function

    Public Function File_GetTimeModified(ByVal theFileName As String) As String
        Dim timeModified As String
        Dim tempDT As DateTime
        Dim theFileInfo As System.IO.FileInfo
        timeModified = ""

        Try
            theFileInfo = New System.IO.FileInfo(theFileName)
            ' Uses UTC, as 24-hour HH:MM:SS.
            tempDT = theFileInfo.LastWriteTimeUtc
            timeModified = Format(tempDT.Hour, "00") & ":" & Format(tempDT.Minute, "00") & ":" & Format(tempDT.Second, "00")
        Catch ex As Exception

        End Try

        Return (timeModified)
    End Function


    Public Function File_GetAttributes(ByVal theFileName As String, ByRef attrArchive As Boolean, ByRef attrReadOnly As Boolean, ByRef attrSystem As Boolean, ByRef attrHidden As Boolean, ByRef attrDirectory As Boolean) As Boolean

        Dim theFileInfo As System.IO.FileInfo
        Dim tempAttrib As System.IO.FileAttributes

        theFileInfo = New System.IO.FileInfo(theFileName)
        tempAttrib = theFileInfo.Attributes

        attrArchive = ((tempAttrib And System.IO.FileAttributes.Archive) = System.IO.FileAttributes.Archive)
        attrReadOnly = ((tempAttrib And System.IO.FileAttributes.ReadOnly) = System.IO.FileAttributes.ReadOnly)
        attrHidden = ((tempAttrib And System.IO.FileAttributes.Hidden) = System.IO.FileAttributes.Hidden)
        attrSystem = ((tempAttrib And System.IO.FileAttributes.System) = System.IO.FileAttributes.System)
        attrDirectory = ((tempAttrib And System.IO.FileAttributes.Directory) = System.IO.FileAttributes.Directory)
        File_GetAttributes = True
    End Function

    Public Function File_GetLongFileName(ByVal theFileName As String) As String
        Dim theFileInfo As System.IO.FileInfo
        Dim tempLongName As String

        If System.IO.File.Exists(theFileName) Then
            theFileInfo = New System.IO.FileInfo(theFileName)
            tempLongName = theFileInfo.FullName
            theFileInfo = Nothing
        Else
            tempLongName = ""
        End If

        File_GetLongFileName = tempLongName

    End Function
    Public Function File_GetAssociatedProgram(ByVal theFileName As String) As String
        Dim retOpenWithProg As String
        Dim retDotMark As Int32, retSlashMark As Int32
        Dim regOpenWithKey As String, regExtName As String

        ' Only the text after the last backslash is searched for the dot, so dots in folder names
        ' are ignored. No dot returns an empty string.
        retSlashMark = InStrRev(theFileName, "\")
        theFileName = Mid(theFileName, retSlashMark + 1)

        retDotMark = InStrRev(theFileName, ".")
        If retDotMark < 1 Then
            'Couldnt find a dot, get out now
            File_GetAssociatedProgram = ""
            Exit Function
        End If
        regExtName = Mid(theFileName, retDotMark)
        retOpenWithProg = ""
        ' Two lookups: the extension key, including its dot, names a ProgID, and that ProgID's
        ' shell\open\command default value holds the command line.
        retOpenWithProg = CStr(Microsoft.Win32.Registry.GetValue("HKEY_CLASSES_ROOT\" & regExtName, "", ""))
        regOpenWithKey = CStr(Microsoft.Win32.Registry.GetValue("HKEY_CLASSES_ROOT\" & retOpenWithProg & "\shell\open\command", "", ""))
        '-----------------------------------------------------------------------------------------------------------------
        'After the program name there is a space followed by the file name parameter;
        ' strip the " %1" part and the quotes
        '-----------------------------------------------------------------------------------------------------------
        retDotMark = InStrRev(regOpenWithKey, " %1")
        If retDotMark > 1 Then
            'We found " %1" near the end, get rid of it for the time being
            regOpenWithKey = Left(regOpenWithKey, retDotMark - 1)
        End If
        regOpenWithKey = Replace(regOpenWithKey, """", "", 1, -1)
        File_GetAssociatedProgram = regOpenWithKey
    End Function

    Public Function File_SetAttributes(ByVal theFileName As String, ByVal attrArchive As Boolean, ByVal attrReadOnly As Boolean, ByVal attrSystem As Boolean, ByVal attrHidden As Boolean) As Boolean
        Dim theFileInfo As System.IO.FileInfo
        Dim tempAttrib As System.IO.FileAttributes

        theFileInfo = New System.IO.FileInfo(theFileName)
        tempAttrib = theFileInfo.Attributes

        If attrArchive Then tempAttrib = tempAttrib Or System.IO.FileAttributes.Archive
        If attrReadOnly Then tempAttrib = tempAttrib Or System.IO.FileAttributes.ReadOnly
        If attrHidden Then tempAttrib = tempAttrib Or System.IO.FileAttributes.Hidden
        If attrSystem Then tempAttrib = tempAttrib Or System.IO.FileAttributes.System
        theFileInfo.Attributes = tempAttrib
        File_SetAttributes = True
    End Function

    Public Function Dir_GetFileArray(ByVal theDirName As String, ByVal searchPattern As String, ByRef retFileNameArray() As String, _
                                     Optional ByVal attribArchive As Boolean = True, Optional ByVal attribHidden As Boolean = True, _
                                     Optional ByVal attribReadOnly As Boolean = True, Optional ByVal attribSystem As Boolean = True) As Int32
        '=======================================================================
        'Generates a sorted list of files in the specified directory
        '=======================================================================
        ReDim retFileNameArray(0)
        Dim foundCount As Int32 = 0

        ' An empty folder name returns -1. Failing to list for any pattern returns 0, even when an
        ' earlier pattern found files.
        If Len(theDirName) = 0 Then
            Dir_GetFileArray = -1
            Exit Function
        End If
        If Len(searchPattern) = 0 Then searchPattern = "*.*"
        If Right(theDirName, 1) <> "\" Then theDirName = theDirName & "\"
        ' Several patterns may be joined with ";", as in "*.jpg; *.png", and each is trimmed.
        ' Duplicates are allowed, so a file matching two patterns is listed twice.
        Dim filterList() As String = Split(searchPattern, ";")
        Dim xp As Int32 = 0

        Dim fileInfo_FileNames(0) As System.IO.FileInfo
        Dim dirInfo As System.IO.DirectoryInfo
        Dim fileIdx As Int32
        For xp = 0 To filterList.Length - 1
            filterList(xp) = Trim(filterList(xp))
            Try
                dirInfo = New System.IO.DirectoryInfo(theDirName)
                fileInfo_FileNames = dirInfo.GetFiles(filterList(xp))
            Catch ex As Exception
                Dir_GetFileArray = 0
                Exit Function
            End Try

            For fileIdx = 0 To fileInfo_FileNames.Length - 1
                Call ArraySsorted_AddItem(retFileNameArray, foundCount, fileInfo_FileNames(fileIdx).Name, False)
            Next
        Next xp

        Dir_GetFileArray = foundCount
    End Function

    ''' <summary>
    ''' The last path part is used as a search pattern, so wildcards delete every match. A name
    ''' without a backslash returns False, and no match returns True.
    ''' </summary>
    Public Function File_Delete(ByVal theFileName As String) As Boolean
        Dim rv As Int32
        Dim fPath As String
        Dim fNames() As String
        Dim fCount As Int32
        Dim allDeleted As Boolean = True
        Dim delOK As Boolean

        rv = InStrRev(theFileName, "\")
        If rv = 0 Then
            'No full path
            File_Delete = False
            Exit Function
        Else
            fPath = Left(theFileName, rv - 1)
            Dim fName As String = Mid(theFileName, rv + 1)
            ReDim fNames(0)
            fCount = Dir_GetFileArray(fPath, fName, fNames)
            allDeleted = True
            For rv = 0 To fCount - 1
                delOK = FileAPI_DeleteFile(fPath & "\" & fNames(rv))
                If delOK Then
                    'Loop until file really deleted
                    Do
                        System.Windows.Forms.Application.DoEvents()
                    Loop While System.IO.File.Exists(fPath & "\" & fNames(rv))
                Else
                    ' A failure does not stop the loop. The remaining matches are still deleted,
                    ' and False is returned.
                    allDeleted = False
                End If
            Next rv

            File_Delete = allDeleted
        End If

    End Function

    Public Function FileNum_IsFileNumOpen(ByVal theFileNumber As Int32) As Boolean
        Dim fposition As Int64 = -1

        ' Probes the handle by reading its pointer, so any number that works as a handle counts as
        ' open.
        If theFileNumber > 0 Then
            fposition = FileAPI_GetCurrentOffset(theFileNumber)
            fposition = fposition + 1
        End If
        If theFileNumber < 1 Or fposition < 0 Then
            FileNum_IsFileNumOpen = False
        Else
            FileNum_IsFileNumOpen = True
        End If
    End Function

    ''' <summary>
    ''' Fills single drive letters, without colon, for CD and removable drives. With none, the array
    ''' has one empty slot and drvCount is 0. Always returns True, and a drive whose DriveInfo
    ''' throws is skipped.
    ''' </summary>
    Public Function Drives_GetAllRemovableDriveLetters(ByRef drvLetters() As String, ByRef drvCount As Int32) As Boolean
        Dim allDrives() As String
        Dim curDrive As String
        Dim count As Int32

        allDrives = IO.Directory.GetLogicalDrives()
        ' Sized for every drive plus one, then trimmed to drvCount.
        ReDim drvLetters(allDrives.Length)
        drvCount = 0
        curDrive = ""
        For count = 0 To allDrives.Length - 1
            curDrive = Left(allDrives(count), 1)
            Try
                Dim testDrv As System.IO.DriveInfo = New System.IO.DriveInfo(curDrive)
                Select Case testDrv.DriveType
                    Case IO.DriveType.CDRom, IO.DriveType.Removable
                        drvLetters(drvCount) = curDrive
                        drvCount = drvCount + 1
                End Select
            Catch ex As Exception
                'oh well
            End Try

        Next count
        If drvCount > 0 Then
            ReDim Preserve drvLetters(drvCount - 1)
        Else
            ReDim drvLetters(0)
        End If

        Drives_GetAllRemovableDriveLetters = True

    End Function

    ''' <summary>
    ''' Both sizes stay -1 and the result is False when the drive cannot be queried, for example an
    ''' empty CD drive.
    ''' </summary>
    Public Function Drive_GetSizeInfo(ByVal drvLetter As String, ByRef drvTotalBytes As Int64, ByRef drvFreeBytes As Int64) As Boolean
        drvTotalBytes = -1
        drvFreeBytes = -1
        Dim retVal As Boolean = True

        Try
            Dim testDrv As System.IO.DriveInfo = New System.IO.DriveInfo(Left(drvLetter, 1))
            drvTotalBytes = testDrv.TotalSize
            drvFreeBytes = testDrv.AvailableFreeSpace
        Catch ex As Exception
            retVal = False
        End Try

        Drive_GetSizeInfo = retVal
    End Function
    ''' <summary>
    ''' Same rules as Drives_GetAllRemovableDriveLetters, for fixed drives.
    ''' </summary>
    Public Function Drives_GetAllFixedDriveLetters(ByRef drvLetters() As String, ByRef drvCount As Int32) As Boolean
        Dim allDrives() As String
        Dim curDrive As String
        Dim count As Int32

        allDrives = IO.Directory.GetLogicalDrives()
        ReDim drvLetters(allDrives.Length)
        drvCount = 0
        curDrive = ""
        For count = 0 To allDrives.Length - 1
            curDrive = Left(allDrives(count), 1)
            Try
                Dim testDrv As System.IO.DriveInfo = New System.IO.DriveInfo(curDrive)
                Select Case testDrv.DriveType
                    Case IO.DriveType.Fixed
                        drvLetters(drvCount) = curDrive
                        drvCount = drvCount + 1
                End Select
            Catch ex As Exception
                'oh well
            End Try

        Next count
        If drvCount > 0 Then
            ReDim Preserve drvLetters(drvCount - 1)
        Else
            ReDim drvLetters(0)
        End If

        Drives_GetAllFixedDriveLetters = True

    End Function

End Module
