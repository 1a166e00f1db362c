Option Explicit On
Module modCmDlgDLL

    'presents a Color dialog to the user, returns the selected color (or -1 for canceled)
    Public Function CmDlgDLL_ShowColor(ByRef ownerForm As System.Windows.Forms.Form, _
                                        Optional ByVal Just256 As Boolean = False, _
                                        Optional ByVal defaultColor As Integer = -1) As Integer
        Dim cmnColor As System.Windows.Forms.ColorDialog
        Dim formResult As System.Windows.Forms.DialogResult
        Dim tmpForeColor As Integer

        cmnColor = New System.Windows.Forms.ColorDialog()
        cmnColor.SolidColorOnly = Just256
        ' FromArgb of the default -1 sets all 32 bits, so the dialog opens on opaque white (A, R,
        ' G and B all 255).
        cmnColor.Color = System.Drawing.Color.FromArgb(defaultColor)
        formResult = cmnColor.ShowDialog(ownerForm)

        ' Any result other than Cancel counts as a choice, so the colour is read back as a signed
        ' ARGB integer.
        tmpForeColor = -1 'cancel
        If formResult <> System.Windows.Forms.DialogResult.Cancel Then
            tmpForeColor = cmnColor.Color.ToArgb
        End If

        cmnColor.Dispose()
        CmDlgDLL_ShowColor = tmpForeColor
    End Function

    'presents a Font dialog to the user, returns a selected font's information (or Cancel if e.g. no such font exists)
    Public Function CmDlgDLL_ShowFont(ByRef ownerForm As System.Windows.Forms.Form, _
                                       ByRef retFontName As String, _
                                       ByRef retFontSize As Double, _
                                       ByRef retBold As Boolean, _
                                       ByRef retItalic As Boolean, _
                                       ByRef retUnderLine As Boolean, _
                                       ByRef retStrike As Boolean, _
                                       ByRef retColor As Integer, _
                                       Optional ByVal disableStyleSelection As Boolean = False) As Boolean
        Dim cmnFont As System.Windows.Forms.FontDialog
        Dim formResult As System.Windows.Forms.DialogResult
        Dim fontOK As Boolean

        cmnFont = New System.Windows.Forms.FontDialog()
        cmnFont.FontMustExist = True
        cmnFont.ShowEffects = Not disableStyleSelection 'no strike through and underline selections when disabled

        ' On cancel the ByRef outputs are left unchanged, so callers must check the return value
        ' before using them.
        fontOK = False 'cancel
        formResult = cmnFont.ShowDialog(ownerForm)
        If formResult <> System.Windows.Forms.DialogResult.Cancel Then
            retFontName = cmnFont.Font.Name
            ' Font.Size is a Single and is widened here to Double.
            retFontSize = cmnFont.Font.Size
            retBold = cmnFont.Font.Bold
            retItalic = cmnFont.Font.Italic
            retUnderLine = cmnFont.Font.Underline
            retStrike = cmnFont.Font.Strikeout
            ' The colour is read even when the effects section is hidden, in which case it is the
            ' dialog's default colour.
            retColor = cmnFont.Color.ToArgb()
            fontOK = True
        End If

        cmnFont.Dispose()
        CmDlgDLL_ShowFont = fontOK
    End Function

    'presents a dialog for selecting a single file, and returns the fullfile name, or "" if cancel
    Public Function CmDlgDLL_ShowOpen_SingleFile(ByVal sFileType As String, _
                                                  ByVal sFilePattern As String, _
                                                  ByRef ownerForm As System.Windows.Forms.Form, _
                                                  ByVal sDefaultPath As String) As String
        Dim cmnOpen As System.Windows.Forms.OpenFileDialog
        Dim formResult As System.Windows.Forms.DialogResult
        Dim sPattern As String
        Dim fileSelected As String

        cmnOpen = New System.Windows.Forms.OpenFileDialog()
        ' Filter needs "description|pattern" pairs, e.g. "JPEG files|*.jpg;*.jpeg". An odd number
        ' of parts makes the Filter setter throw ArgumentException.
        If Right(sFilePattern, 1) = "|" Then
            sFilePattern = Left(sFilePattern, Len(sFilePattern) - 1)
        End If
        sPattern = sFileType & "|" & sFilePattern
        With cmnOpen
            .AddExtension = True
            .CheckFileExists = True
            .CheckPathExists = True
            .FilterIndex = 0
            .Filter = sPattern
            .InitialDirectory = sDefaultPath
            .Multiselect = False
            .ShowReadOnly = False
        End With
        formResult = cmnOpen.ShowDialog(ownerForm)
        fileSelected = ""
        If formResult <> System.Windows.Forms.DialogResult.Cancel Then
            fileSelected = cmnOpen.FileName
        End If

        cmnOpen.Dispose()
        CmDlgDLL_ShowOpen_SingleFile = fileSelected
    End Function

    'presents a dialog for selecting files, and returns the file names in a VB string array
    Public Function CmDlgDLL_ShowOpen(ByVal sFileType As String, _
                                       ByVal sFilePattern As String, _
                                       ByRef ownerForm As System.Windows.Forms.Form, _
                                       ByRef retSelPath As String, _
                                       ByRef retSelFileNames() As String, _
                                       ByRef retSelFileCount As Integer, _
                                       ByVal MultiSelect As Boolean, _
                                       ByVal sDefaultPath As String) As Boolean

        Dim i As Integer
        Dim lastIndex As Integer
        Dim cmnOpen As System.Windows.Forms.OpenFileDialog
        Dim formResult As System.Windows.Forms.DialogResult
        Dim sPattern As String
        Dim selOK As Boolean
        ' Cancel leaves a one-element array holding Nothing, so callers must loop on
        ' retSelFileCount, not on the array length.
        ReDim retSelFileNames(0)
        retSelFileCount = 0

        cmnOpen = New System.Windows.Forms.OpenFileDialog()
        If Right(sFilePattern, 1) = "|" Then
            sFilePattern = Left(sFilePattern, Len(sFilePattern) - 1)
        End If
        sPattern = sFileType & "|" & sFilePattern
        With cmnOpen
            .AddExtension = True
            .CheckFileExists = True
            .CheckPathExists = True
            .FilterIndex = 0
            .Filter = sPattern
            .InitialDirectory = sDefaultPath
            .Multiselect = MultiSelect
            .ShowReadOnly = False
        End With
        formResult = cmnOpen.ShowDialog(ownerForm)
        selOK = False
        If formResult <> System.Windows.Forms.DialogResult.Cancel Then
            ' With multiple selection all files share one folder, so the folder of FileName
            ' applies to every entry.
            lastIndex = File_GetLastSeparatorPos(cmnOpen.FileName)
            ' For "C:\img\a.jpg" lastIndex is 7, giving "C:\img". For "C:\a.jpg" it is 3, giving
            ' "C:". For "/home/img/a.jpg" it is 10, giving "/home/img".
            retSelPath = Left(cmnOpen.FileName, lastIndex - 1)
            ' A bare drive such as "C:" gets its backslash back, so the result is "C:\", the root
            ' rather than the drive's current directory.
            If Right(retSelPath, 1) = ":" Then
                retSelPath = retSelPath & "\"
            End If

            ' This replaces the placeholder array with the dialog's full paths, which the loop
            ' below then shortens.
            retSelFileNames = cmnOpen.FileNames
            retSelFileCount = cmnOpen.FileNames.Length

            'keep only the file names in the array, not the path
            For i = 0 To retSelFileCount - 1
                lastIndex = File_GetLastSeparatorPos(retSelFileNames(i))
                ' If a name has no backslash, InStrRev returns 0 and Mid from 1 keeps the whole
                ' name.
                retSelFileNames(i) = Mid(retSelFileNames(i), lastIndex + 1)
            Next

            'Sort the file names in case MultiSelect enabled
            Array.Sort(retSelFileNames)

            selOK = True
        End If

        cmnOpen.Dispose()
        CmDlgDLL_ShowOpen = selOK
    End Function

    'presents a dialog for selecting a single file, and returns the fullfile name, or "" if cancel
    Public Function CmDlgDLL_ShowOpenEx_SingleFile(ByRef sFileTypeArray() As String, _
                                                    ByRef sFilePatternArray() As String, _
                                                    ByRef ownerForm As System.Windows.Forms.Form, _
                                                    ByVal sDefaultPath As String) As String
        Dim i As Integer
        Dim cmnOpen As System.Windows.Forms.OpenFileDialog
        Dim formResult As System.Windows.Forms.DialogResult
        Dim sPattern As String
        Dim lastIndex As Integer
        Dim fileSelected As String

        cmnOpen = New System.Windows.Forms.OpenFileDialog()
        sPattern = ""

        ' sFileTypeArray is ByRef and is rewritten in place, so the caller sees the decorated
        ' labels. sFilePatternArray must have at least as many entries.
        For i = 0 To sFileTypeArray.Length - 1
            ' Empty type entries are skipped together with their patterns, so they never produce
            ' an empty filter pair.
            If sFileTypeArray(i) <> "" Then
                ' Any existing "(...)" suffix is cut before the pattern is appended. This lets a
                ' label that has already been decorated pass through again without doubling, e.g.
                ' "JPEG (*.jpg)" stays "JPEG (*.jpg)".
                lastIndex = InStr(sFileTypeArray(i), "(")
                If lastIndex > 0 Then
                    sFileTypeArray(i) = Left(sFileTypeArray(i), lastIndex - 1)
                End If
                sFileTypeArray(i) = Trim(sFileTypeArray(i))
                sFileTypeArray(i) = sFileTypeArray(i) & " (" & sFilePatternArray(i) & ")"
                ' Each pair ends in "|", e.g. "JPEG (*.jpg)|*.jpg|PNG (*.png)|*.png|".
                sPattern = sPattern & sFileTypeArray(i) & "|" & sFilePatternArray(i) & "|"
            End If
        Next i

        ' The trailing separator must go, otherwise Filter sees an unpaired empty part. If every
        ' type was empty, the filter stays "".
        If Right(sPattern, 1) = "|" Then
            sPattern = Left(sPattern, Len(sPattern) - 1)
        End If
        With cmnOpen
            .AddExtension = True
            .CheckFileExists = True
            .CheckPathExists = True
            .FilterIndex = 0
            .Filter = sPattern
            .InitialDirectory = sDefaultPath
            .Multiselect = False
            .ShowReadOnly = False
        End With
        formResult = cmnOpen.ShowDialog(ownerForm)
        fileSelected = ""
        If formResult <> System.Windows.Forms.DialogResult.Cancel Then
            fileSelected = cmnOpen.FileName
        End If

        cmnOpen.Dispose()
        CmDlgDLL_ShowOpenEx_SingleFile = fileSelected
    End Function

    'presents a dialog for selecting files, and returns the file names in a VB string array
    Public Function CmDlgDLL_ShowOpenEx(ByRef sFileTypeArray() As String, _
                                         ByRef sFilePatternArray() As String, _
                                         ByRef ownerForm As System.Windows.Forms.Form, _
                                         ByRef retSelPath As String, _
                                         ByRef retSelFileNames() As String, _
                                         ByRef retSelFileCount As Integer, _
                                         ByVal MultiSelect As Boolean, _
                                         ByVal sDefaultPath As String) As Boolean
        Dim i As Integer
        Dim lastIndex As Integer
        Dim cmnOpen As System.Windows.Forms.OpenFileDialog
        Dim formResult As System.Windows.Forms.DialogResult
        Dim sPattern As String
        Dim selOK As Boolean
        ReDim retSelFileNames(0)
        retSelFileCount = 0

        cmnOpen = New System.Windows.Forms.OpenFileDialog()
        sPattern = ""

        ' sFileTypeArray is ByRef and is rewritten in place, the same as in
        ' CmDlgDLL_ShowOpenEx_SingleFile. Skipped empty entries never reach the filter.
        For i = 0 To sFileTypeArray.Length - 1
            If sFileTypeArray(i) <> "" Then
                lastIndex = InStr(sFileTypeArray(i), "(")
                If lastIndex > 0 Then
                    sFileTypeArray(i) = Left(sFileTypeArray(i), lastIndex - 1)
                End If
                sFileTypeArray(i) = Trim(sFileTypeArray(i))
                sFileTypeArray(i) = sFileTypeArray(i) & " (" & sFilePatternArray(i) & ")"
                sPattern = sPattern & sFileTypeArray(i) & "|" & sFilePatternArray(i) & "|"
            End If
        Next i

        ' The final "|" is removed so the pairs stay balanced for Filter.
        If Right(sPattern, 1) = "|" Then
            sPattern = Left(sPattern, Len(sPattern) - 1)
        End If
        With cmnOpen
            .AddExtension = True
            .CheckFileExists = True
            .CheckPathExists = True
            .FilterIndex = 0
            .Filter = sPattern
            .InitialDirectory = sDefaultPath
            .Multiselect = MultiSelect
            .ShowReadOnly = False
        End With
        formResult = cmnOpen.ShowDialog(ownerForm)
        selOK = False
        If formResult <> System.Windows.Forms.DialogResult.Cancel Then
            ' The folder comes from the first file, with the same drive-root handling as in
            ' CmDlgDLL_ShowOpen, e.g. "D:\x.png" gives "D:\".
            lastIndex = File_GetLastSeparatorPos(cmnOpen.FileName)
            retSelPath = Left(cmnOpen.FileName, lastIndex - 1)
            If Right(retSelPath, 1) = ":" Then
                retSelPath = retSelPath & "\"
            End If

            retSelFileNames = cmnOpen.FileNames
            retSelFileCount = cmnOpen.FileNames.Length

            'keep only the file names in the array, not the path
            For i = 0 To retSelFileCount - 1
                lastIndex = File_GetLastSeparatorPos(retSelFileNames(i))
                retSelFileNames(i) = Mid(retSelFileNames(i), lastIndex + 1)
            Next

            'Sort the file names in case MultiSelect enabled
            Array.Sort(retSelFileNames)

            selOK = True
        End If

        cmnOpen.Dispose()
        CmDlgDLL_ShowOpenEx = selOK
    End Function

    'opens a folder selection dialog
    Public Function CmDlgDLL_ShowOpenFolder(ByRef ownerForm As System.Windows.Forms.Form, ByVal titleText As String) As String
        Dim cmnOpen As System.Windows.Forms.FolderBrowserDialog
        Dim sFileFull As String
        Dim formResult As System.Windows.Forms.DialogResult

        cmnOpen = New System.Windows.Forms.FolderBrowserDialog()
        ' The user may create a new folder from the dialog, so the returned path can be one that
        ' did not exist before it opened.
        cmnOpen.ShowNewFolderButton = True
        cmnOpen.Description = titleText

        formResult = cmnOpen.ShowDialog(ownerForm)
        sFileFull = ""
        If formResult <> System.Windows.Forms.DialogResult.Cancel Then
            sFileFull = cmnOpen.SelectedPath
        End If

        cmnOpen.Dispose()
        CmDlgDLL_ShowOpenFolder = sFileFull
    End Function

    'MSDN: The CheckFileExists and CheckPathExists properties affect whether the dialog
    'box returned by CommonDialog displays a warning when an invalid file name or path is typed into the dialog box FileName edit control.
    'Therefore, the Open-style dialog boxes automatically warn users if they specify nonexistent files.
    'However, setting CheckFileExists to true does not mean that the file names are checked for existence and validity in all situations.
    'File names are not checked if the AutoUpgradeEnabled property is set to true and the FileName member is the name of a group of projects.

    'presents a dialog for saving one file, and returns the fullfile name, or "" if cancel
    Public Function CmDlgDLL_ShowSave(ByVal sFileType As String, _
                                       ByVal sFilePattern As String, _
                                       ByRef ownerForm As System.Windows.Forms.Form, _
                                       ByVal sDefaultPath As String, _
                                       ByVal sDefaultFileName As String, _
                                       ByVal showOverwritePrompt As Boolean) As String
        Dim cmnSave As System.Windows.Forms.SaveFileDialog
        Dim formResult As System.Windows.Forms.DialogResult
        Dim sPattern As String
        Dim fileSelected As String

        cmnSave = New System.Windows.Forms.SaveFileDialog()
        ' The save dialog uses the same single "description|pattern" pair format as the open
        ' dialog.
        If Right(sFilePattern, 1) = "|" Then
            sFilePattern = Left(sFilePattern, Len(sFilePattern) - 1)
        End If
        sPattern = sFileType & "|" & sFilePattern
        With cmnSave
            ' AddExtension appends the active filter's extension when the typed name has none.
            .AddExtension = True
            ' CheckFileExists is not set here, because a save target is normally a new file.
            .CheckPathExists = True
            .FilterIndex = 0
            .OverwritePrompt = showOverwritePrompt
            ' The default name is preset, so the user can accept it without typing.
            .FileName = sDefaultFileName
            .Filter = sPattern
            .InitialDirectory = sDefaultPath
        End With
        formResult = cmnSave.ShowDialog(ownerForm)
        fileSelected = ""
        If formResult <> System.Windows.Forms.DialogResult.Cancel Then
            fileSelected = cmnSave.FileName
        End If

        cmnSave.Dispose()
        CmDlgDLL_ShowSave = fileSelected
    End Function


End Module
