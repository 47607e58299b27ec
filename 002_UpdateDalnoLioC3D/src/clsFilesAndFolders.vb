' Provides file-system helpers: classifying path strings, copying folder trees with optional
' renaming, deleting folders and files, and working through a text list of files, folders and HKCU
' registry keys to remove. Both CopyFolder overloads recurse through subfolders and return a file
' count that is made negative once an exception is caught, and CreateFolderFromTemplate relies on
' that sign. The delete helpers mostly swallow per-item errors and report only whether the root
' path existed. Progress and errors go through the shared myLog and myDialog objects. Apart from a
' dispose flag the class holds no state, so its methods can be called in any order.
Imports System.IO
''' <summary>
''' Instances carry only the dispose flag, so a new instance can be made per use, as the Using block
''' does for clsRegistry.
''' </summary>
Public Class clsFilesAndFolders
    Implements IDisposable

    ''' <summary>
    ''' Enumerator to determine type of path provided by user
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Enum PathType
        Unknown = 0
        HTTP = 1
        FTP = 2
        ''' <summary>
        ''' GetPathType returns this for any drive letter other than C, without checking whether the
        ''' drive is actually mapped.
        ''' </summary>
        LAN_DRIVE = 3
        LAN_UNC = 4
        ''' <summary>
        ''' Only drive C is treated as local by GetPathType.
        ''' </summary>
        LOCAL_DRIVE = 5
    End Enum

    ''' <summary>
    ''' Enumerator to determine whether a path is a folder or a file 
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Enum FileFolderType
        IsUnknown = 0
        IsFile = 1
        IsFolder = 2
    End Enum

    ''' <summary>
    ''' Classifies a path by its leading characters only, never touching the disk; the first
    ''' matching Case wins, so a drive-letter path is tested before UNC and URL forms.
    ''' </summary>
    Public Function GetPathType(ByVal pathName As String) As PathType
        Try
            Dim returnType As PathType
            Select Case True
                ' Characters 2-3 must be ":\", so "d:\data" gives LAN_DRIVE and "C:\x" gives
                ' LOCAL_DRIVE, while "C:" alone or "C:data" falls through to Unknown.
                Case Mid$(pathName, 2, 2) = ":\"
                    If LCase$(Left$(pathName, 1)) = "c" Then
                        returnType = PathType.LOCAL_DRIVE
                    Else
                        returnType = PathType.LAN_DRIVE
                    End If
                Case Left$(pathName, 2) = "\\"
                    returnType = PathType.LAN_UNC
                ' "https:" is matched here too, so secure URLs are reported as HTTP.
                Case LCase$(Left$(pathName, 5)) = "http:" Or LCase$(Left$(pathName, 6)) = "https:"
                    returnType = PathType.HTTP
                Case LCase$(Left$(pathName, 4)) = "ftp:"
                    returnType = PathType.FTP
                Case Else
                    returnType = PathType.Unknown
            End Select
            Return returnType
        Catch
            ' Any exception while slicing the string ends up as Unknown instead of reaching the
            ' caller.
            Return PathType.Unknown
        End Try
    End Function

    ''' <summary>
    ''' File.Exists is checked first; missing paths, and paths the Exists calls cannot read, give
    ''' IsUnknown.
    ''' </summary>
    Public Function IsFileOrFolder(ByVal pathName As String) As FileFolderType
        Select Case True
            Case File.Exists(pathName)
                Return FileFolderType.IsFile
            Case Directory.Exists(pathName)
                Return FileFolderType.IsFolder
            Case Else
                Return FileFolderType.IsUnknown
        End Select
    End Function

    ''' <summary>
    ''' Trims the string, turns forward slashes into backslashes and replaces *, &gt;, &lt; and ?
    ''' with "-": " a/b?c " becomes "a\b-c". Other characters such as ":" or "|" are kept, and a
    ''' Nothing input throws.
    ''' </summary>
    Public Function FormatPath(ByVal inPath As String) As String
        Return inPath.Trim().Replace("/", "\").Replace("*", "-").Replace(">", "-").Replace("<", "-").Replace("?", "-")
    End Function

    ''' <summary>
    ''' Copies templatePath\templateFolderName into outputPath\newFolderName, renaming top-level
    ''' entries whose names contain templateFolderName. Returns True only when at least one file was
    ''' copied, so an empty template also gives False.
    ''' </summary>
    Public Function CreateFolderFromTemplate(ByVal templatePath As String, ByVal outputPath As String, ByVal templateFolderName As String, ByVal newFolderName As String) As Boolean
        Dim outStatus As Boolean = False
        Try
            Dim ThisTemplateFolder = Path.Combine(templatePath, templateFolderName)
            Dim NewTargetFolder = Path.Combine(outputPath, newFolderName)
            ' An existing target is never merged into; the user is warned and False is returned
            ' without copying.
            If Directory.Exists(NewTargetFolder) Then
                MsgBox("Output folder already exists: " & NewTargetFolder, MsgBoxStyle.Exclamation, Application.ProductName)
            Else
                Directory.CreateDirectory(NewTargetFolder)

                If Not Directory.Exists(NewTargetFolder) Then
                    MsgBox("Output folder was not created: " & NewTargetFolder, MsgBoxStyle.Exclamation, Application.ProductName)
                Else
                    ' A failed copy gives a negative count, so only a positive count is success.
                    outStatus = CopyFolder(ThisTemplateFolder, NewTargetFolder, templateFolderName, newFolderName) > 0
                End If
            End If
        Catch ex As Exception
            MsgBox("CopyFolderFromTemplate Execption: " & ex.Message)
        End Try
        Return outStatus
    End Function


    ''' <summary>
    ''' Copies the files and subfolders of inPath into outPath, renaming entries at this level whose
    ''' names contain oldName. Returns the number of files copied, -1 for a path problem, or the
    ''' negated running count after an exception.
    ''' </summary>
    Public Function CopyFolder(ByVal inPath As String, ByVal outPath As String, oldName As String, newName As String, Optional MakeWritable As Boolean = True) As Integer
        Dim ErrMsg As String = ""
        Dim iFile As Integer
        Dim iCopy As Integer = 0
        Dim iSubCopy As Integer = 0
        Dim FilesList() As String, foldersList() As String

        Dim baseName As String, newFilename As String, newFolderPath As String
        Dim DoRename As Boolean
        Try
            If Not Directory.Exists(inPath) Then
                ErrMsg = "CopyFolder: Input folder does not exist - " & inPath
                myLog.WriteError(ErrMsg, "", "")
            End If
            If Not Directory.Exists(outPath) Then
                Directory.CreateDirectory(outPath)
                If Not Directory.Exists(outPath) Then
                    ErrMsg = "CopyFolder: Cannot create output folder - " & outPath
                    myLog.WriteError(ErrMsg, "", "")
                End If
            End If
            ' Both path checks run before this test, so both problems are logged before the single
            ' -1 return.
            If ErrMsg.Length > 0 Then
                myDialog.ProgressUpdate("Path Error => ", ErrMsg)
                Return -1
            End If

            'RENAME FILE AND FOLDER
            DoRename = Not oldName.Equals(newName)
            FilesList = System.IO.Directory.GetFiles(inPath)
            foldersList = System.IO.Directory.GetDirectories(inPath)

            'build path to new file
            For iFile = LBound(FilesList) To UBound(FilesList)
                newFilename = GetFolderFromPath(FilesList(iFile))    'filename and extension only
                File.Copy(FilesList(iFile), Path.Combine(outPath, newFilename), True)
                iCopy += 1
                ' Clears the read-only attribute on the copy, not on the source file.
                If MakeWritable Then SetFileReadOnly(Path.Combine(outPath, newFilename), False)

                ' The base name (no extension) is tested for oldName, but the replacement runs on
                ' the name plus extension: with oldName "Old" and newName "New", "Old_plan.dwg" is
                ' copied and then moved to "New_plan.dwg". If that target already exists,
                ' File.Move throws and the catch negates the count.
                If DoRename Then
                    newFilename = GetBaseName(FilesList(iFile))
                    If newFilename.Contains(oldName) Then
                        newFilename = Path.Combine(outPath, GetFolderFromPath(FilesList(iFile)))
                        baseName = Path.Combine(outPath, GetFolderFromPath(FilesList(iFile)).Replace(oldName, newName))
                        File.Move(newFilename, baseName)
                    End If
                End If
            Next iFile

            For iFile = LBound(foldersList) To UBound(foldersList)
                newFilename = GetFolderFromPath(foldersList(iFile))    'folder name only
                baseName = Path.Combine(outPath, newFilename)
                ' The folder is first created under its source name and then moved to the renamed
                ' path, so the recursion below must target the renamed path held in newFilename.
                Directory.CreateDirectory(baseName)

                If DoRename Then
                    If newFilename.Contains(oldName) Then
                        newFilename = newFilename.Replace(oldName, newName)
                        newFolderPath = Path.Combine(outPath, newFilename)
                        Directory.Move(baseName, newFolderPath)
                    End If
                End If
                ' The two True arguments match the Boolean overload, so subfolders are copied with
                ' CreateFolder and OverwriteFiles set and without any further renaming.
                iSubCopy = CopyFolder(foldersList(iFile), Path.Combine(outPath, newFilename), True, True)
                ' Math.Abs drops a subfolder's failure sign, so a nested error does not by itself
                ' make this level's result negative.
                iCopy += Math.Abs(iSubCopy)
            Next iFile

        Catch ex As Exception
            ErrMsg = "CopyFolder Exception: " & ex.Message
            myLog.WriteError(ErrMsg, "", "")
            ' The count of files already copied is kept but negated; if the first file fails, 0 *
            ' -1 is still 0.
            iCopy = iCopy * -1
        End Try
        Return iCopy
    End Function

    ''' <summary>
    ''' Copies files from the input folder to the output folder
    ''' </summary>
    ''' <param name="inPath"></param>
    ''' <param name="outPath"></param>
    ''' <param name="CreateFolder"></param>
    ''' <param name="OverwriteFiles"></param>
    ''' <returns></returns>
    Public Function CopyFolder(ByVal inPath As String, ByVal outPath As String, Optional CreateFolder As Boolean = True, Optional OverwriteFiles As Boolean = True) As Integer
        ' The Boolean overload copies files and recurses without renaming, returning the file
        ' count, 0 when outPath is missing and may not be created, -1 when inPath is missing, or a
        ' negative count after a caught exception.
        Dim ErrMsg As String = ""
        Dim iFile As Integer
        Dim iCopy As Integer = 0
        Dim iSubCopy As Integer = 0
        Dim newFilename As String
        Dim FilesList() As String, foldersList() As String
        Try
            If Not Directory.Exists(inPath) Then
                ErrMsg = "CopyFolder: Input folder does not exist - " & inPath
                myLog.WriteError(ErrMsg, "", "")
            End If
            If Not Directory.Exists(outPath) And CreateFolder Then
                Directory.CreateDirectory(outPath)
                myLog.WriteLine("Creating folder " & outPath)
            End If
            ' This check runs before the ErrMsg test, so a missing outPath with CreateFolder False
            ' returns 0 even when inPath is also missing.
            If Not Directory.Exists(outPath) And Not CreateFolder Then
                myLog.WriteLine("Folder does not exist and CreateFolder set to false")
                myLog.WriteLine("-> Files not copied")
                Return 0
            End If

            If ErrMsg.Length > 0 Then
                myDialog.ProgressUpdate("Path Error => ", ErrMsg)
                Return -1
            End If
        Catch ex As Exception
            ErrMsg = "CopyFolder Exception (Create Folder): " & ex.Message
            myLog.WriteError(ErrMsg, "", "")
            ' iCopy is still 0 here, so this leaves it at 0 and execution continues to the listing
            ' below.
            iCopy = iCopy * -1
        End Try

        ' These listings sit outside any Try, so an exception here, for example after the first
        ' block failed, goes to the caller instead of becoming a negative count.
        FilesList = Directory.GetFiles(inPath)
        foldersList = Directory.GetDirectories(inPath)
        Dim newFolderName As String
        Dim newPath As String
        Dim ParentFolder As String

        Try
            If VERBOSE_LOG_FILE Then
                myLog.WriteLine("")
                myLog.WriteLine(vbTab & "Source: " & inPath)
                myLog.WriteLine(vbTab & vbTab & "File count: " & (System.IO.Directory.GetFiles(inPath)).Count.ToString)
            End If

            If VERBOSE_LOG_FILE Then myLog.WriteLine(vbTab & vbTab & "Copying Files")

            For iFile = LBound(FilesList) To UBound(FilesList)
                newFilename = GetFolderFromPath(FilesList(iFile))    'filename and extension only
                newPath = Path.Combine(outPath, newFilename)
                ParentFolder = Path.GetDirectoryName(newPath)
                ' Only the first file triggers the target-folder check; ParentFolder is the
                ' directory part of newPath, which is outPath for every file in the loop.
                If iFile = LBound(FilesList) Then
                    'only set this on first pass.
                    If VERBOSE_LOG_FILE Then
                        If Directory.Exists(ParentFolder) Then
                            myLog.WriteLine(vbTab & vbTab & "==> Target folder exists")
                        Else
                            myLog.WriteLine(vbTab & vbTab & "==> Creating target folder")
                            Directory.CreateDirectory(ParentFolder)
                        End If
                    Else
                        If Not Directory.Exists(ParentFolder) Then
                            Directory.CreateDirectory(ParentFolder)
                        End If
                    End If
                End If

                If VERBOSE_LOG_FILE Then
                    myLog.WriteLine(vbTab & vbTab & "-> From: " & FilesList(iFile))
                    myLog.WriteLine(vbTab & vbTab & "-> To: " & newPath)
                End If
                ' With OverwriteFiles False an existing target makes File.Copy throw, which skips
                ' the remaining files of this folder and negates the count.
                File.Copy(FilesList(iFile), newPath, OverwriteFiles)
                iCopy += 1
            Next iFile

            If VERBOSE_LOG_FILE Then
                myLog.WriteLine(vbTab & "Target: " & outPath)
                myLog.WriteLine(vbTab & vbTab & "File count: " & (System.IO.Directory.GetFiles(outPath)).Count.ToString)
                myLog.WriteLine("")
            End If

        Catch ex As Exception
            ErrMsg = "CopyFolder Exception (copy files): " & ex.Message
            myLog.WriteError(ErrMsg, "", "")
            ' Example: three files copied and the fourth fails, so iCopy becomes -3; a subfolder
            ' that then returns 2 moves it to -5.
            iCopy = iCopy * -1
        End Try

        Try
            'setup copies of all subfolders.
            For iFile = LBound(foldersList) To UBound(foldersList)
                newFolderName = GetFolderFromPath(foldersList(iFile))
                ' The subfolder is created before recursion so that the recursive call finds
                ' outPath present whatever CreateFolder is; the caller's flags are passed down.
                Directory.CreateDirectory(Path.Combine(outPath, newFolderName))
                iSubCopy = CopyFolder(foldersList(iFile), Path.Combine(outPath, newFolderName), CreateFolder, OverwriteFiles)
                ' A count already negated by a failed file copy stays negative as it grows.
                If iCopy < 0 Then iCopy -= Math.Abs(iSubCopy) Else iCopy += Math.Abs(iSubCopy)
            Next iFile
        Catch ex As Exception
            ErrMsg = "CopyFolder Exception (create sub folders): " & ex.Message
            myLog.WriteError(ErrMsg, "", "")
            ' Forces the result negative whatever sign the running count had.
            iCopy = -Math.Abs(iCopy)
        End Try

        Return iCopy
    End Function

    ''' <summary>
    ''' Deletes a folder and all files within, including read only files
    ''' </summary>
    ''' <param name="inPath"></param>
    ''' <returns></returns>
    Public Function DeleteFolder(ByVal inPath As String) As Boolean
        Dim iFile As Integer
        Dim FoldersList() As String, FilesList() As String

        Try
            ' Removes the tree depth-first with non-recursive deletes; read-only flags are cleared
            ' first so the deletes can proceed.
            If Not Directory.Exists(inPath) Then Return False

            FilesList = Directory.GetFiles(inPath)
            FoldersList = Directory.GetDirectories(inPath)

            For iFile = LBound(FilesList) To UBound(FilesList)
                SetFileReadOnly(FilesList(iFile), False)
                File.Delete(FilesList(iFile))
            Next iFile

            For iFile = LBound(FoldersList) To UBound(FoldersList)
                ' Clears the read-only attribute on the subfolder itself before recursing into it.
                SetFolderReadAccess(FoldersList(iFile), False)
                ' The result of the recursive call is ignored; if a subfolder is left behind,
                ' Directory.Delete on this folder throws and the method returns False.
                Call DeleteFolder(FoldersList(iFile))
            Next iFile
            ' Non-recursive delete, which only succeeds because the loops above emptied the
            ' folder.
            Directory.Delete(inPath)

            Return True

        Catch ex As Exception
            ' Any failure, including one deep in the recursion, only shows up as False; items
            ' already deleted stay deleted.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recurse down a root folder and delete all sub folders
    ''' </summary>
    ''' <param name="inPath">TOP LEVEL path to delete folders from</param>
    ''' <returns></returns>
    Public Function DeleteFolders(ByVal inPath As String) As Boolean
        Dim iCount As Integer
        Dim retVal As Boolean = False
        ' inPath itself is never deleted; only folders below it are.
        If Not Directory.Exists(inPath) Then Return retVal

        Dim dirList As List(Of String)
        ' The listing is taken once up front, and each folder appears before the folders inside
        ' it, so walking the array backward reaches children before parents.
        dirList = New List(Of String)(IO.Directory.EnumerateDirectories(inPath, "*", SearchOption.AllDirectories))
        Dim dirArray() As String = dirList.ToArray

        For iCount = UBound(dirArray) To LBound(dirArray) Step -1
            If Directory.Exists(dirArray(iCount)) Then
                Try
                    ' Non-recursive delete: folders that still hold files throw and are skipped
                    ' silently, so only empty folder branches are removed. The method returns True
                    ' whatever was deleted.
                    Directory.Delete(dirArray(iCount))
                Catch
                End Try
            End If
        Next iCount

        Return True
    End Function

    ''' <summary>
    ''' Recurse down a root folder and delete sub folders containing the searchstring
    ''' </summary>
    ''' <param name="inPath">TOP LEVEL path to delete folders from</param>
    ''' <returns></returns>
    Public Function DeleteFoldersContainingString(ByVal inPath As String, ByVal SearchString As String, Optional ByVal StartParentPath As String = "") As Boolean
        Dim iCount As Integer, StartParentLen As Integer
        Dim retVal As Boolean = False

        If Not Directory.Exists(inPath) Then Return retVal
        ' An empty search string falls back to removing every empty subfolder.
        If SearchString.Length = 0 Then Return DeleteFolders(inPath)

        Dim FolderList As List(Of String)
        FolderList = New List(Of String)(IO.Directory.EnumerateDirectories(inPath, "*", SearchOption.AllDirectories))
        ' StartParentPath lets the caller exclude a leading part of each path from the search, so
        ' a match inside that prefix does not count.
        StartParentLen = StartParentPath.Length
        Dim DoRemove As Boolean = False
        Dim FolderArray() As String = FolderList.ToArray

        For iCount = UBound(FolderArray) To LBound(FolderArray) Step -1
            Dim d As String = FolderArray(iCount)
            If Directory.Exists(d) Then
                ' Matching is case-insensitive and runs over the full path, so a folder below a
                ' matching folder matches too.
                If StartParentLen = 0 Then
                    If InStr(d, SearchString, CompareMethod.Text) > 0 Then
                        DoRemove = True
                    Else
                        DoRemove = False
                    End If
                Else    'have to find the searchstring outside of the StartParentPath string.
                    If StrComp(Left(d, StartParentLen), StartParentPath, CompareMethod.Text) = 0 Then
                        ' Example: StartParentPath "C:\Temp" (length 7) and SearchString "temp":
                        ' "C:\Temp\x" is searched from position 8 and kept, while
                        ' "C:\Temp\old_temp" matches after the prefix and is removed.
                        If InStr(StartParentLen + 1, d, SearchString, CompareMethod.Text) > 0 Then
                            DoRemove = True
                        Else
                            DoRemove = False
                        End If
                    Else    'not equal to the Start Parent...
                        If InStr(d, SearchString, CompareMethod.Text) > 0 Then
                            DoRemove = True
                        Else
                            DoRemove = False
                        End If
                    End If
                End If
                If DoRemove Then
                    Try
                        ' Like DeleteFolders, only empty folders are actually removed; a failed
                        ' delete is ignored.
                        Directory.Delete(d)
                    Catch
                    End Try
                End If
            End If
        Next iCount

        Return True

    End Function

    ''' <summary>
    ''' Deletes every file below inPath, clearing read-only first, but leaves the folders in place.
    ''' Returns False only when inPath does not exist.
    ''' </summary>
    Public Function DeleteFilesFromFolder(ByVal inPath As String) As Boolean
        Dim retVal As Boolean = False
        If Not Directory.Exists(inPath) Then Return retVal

        Dim FilesList As List(Of String)
        ' The file list is built completely before any delete, so deleting does not disturb the
        ' enumeration.
        FilesList = New List(Of String)(IO.Directory.EnumerateFiles(inPath, "*.*", SearchOption.AllDirectories))

        For Each outFile In FilesList
            If File.Exists(outFile) Then
                Try
                    Call SetFileReadOnly(outFile, False)
                    File.Delete(outFile)
                Catch
                    'doesn't matter
                End Try
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Deletes files in the tree whose names end with FileType, for example ".tmp" giving the
    ''' pattern "*.tmp". Read-only is not cleared here, so such files fail their delete silently.
    ''' </summary>
    Public Function DeleteFilesFromFolderByType(ByVal inPath As String, ByVal FileType As String) As Boolean
        Dim retVal As Boolean = False
        If Not Directory.Exists(inPath) Then Return retVal

        Dim FilesList As List(Of String)
        FilesList = New List(Of String)(IO.Directory.EnumerateFiles(inPath, "*" & FileType, SearchOption.AllDirectories))

        For Each outFile In FilesList
            If File.Exists(outFile) Then
                Try
                    File.Delete(outFile)
                Catch
                    'doesn't matter
                End Try
            End If
        Next

        Return True

    End Function
    ''' <summary>
    ''' Function to delete files from a list file. Locations of files to delete are provided one per line in the file with path information.
    ''' Registry keys can also be entered one per line starting with "HKEY_CURRENT_USER".
    ''' Wildcard entries that specify individual files and not folders can also be used with an *. For example Temp_*.zip if all files are to be removed starting with
    ''' Temp_ and ending with .zip. Files without wildcards will have the entire folder removed if they are a folder and not just the single file. 
    ''' </summary>
    ''' <param name="ListFilename"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DeleteFilesFromListFile(ByVal ListFilename As String) As String
        ' Returns "" when the list file is missing or every entry was handled; otherwise returns
        ' the first error message and stops, leaving later entries unprocessed.
        Dim inFileStream As StreamReader
        Dim TempItem As String
        Dim ErrString As String = ""
        Dim IsRegistryKey As Boolean = False, HasWildcard As Boolean = False
        Dim regKeyStatus As String = ""
        Dim tempFile As String

        If Not File.Exists(ListFilename) Then
            myLog.WriteLine("")
            myLog.WriteLine("No delete list file found")
            myLog.WriteLine("")
            Return ""
        End If
        myLog.WriteLine("")
        myLog.WriteLine("#########################################################################")
        myLog.WriteLine("Deleting files listed in: " & ListFilename)

        inFileStream = New StreamReader(ListFilename)
        ' Finally closes the list file also when an entry ends the run early.
        Try
            While inFileStream.EndOfStream = False

                TempItem = inFileStream.ReadLine
                myLog.WriteLine(vbTab & TempItem)
                ' Expands one %NAME% environment variable per entry: "%TEMP%\x.log" becomes the
                ' TEMP value followed by "\x.log".
                If InStr(TempItem, "%") > 0 Then
                    Try
                        ' The split is read as exactly three parts: a single "%" throws and
                        ' returns its message, and text after a third "%" is dropped.
                        Dim subFolders = Split(TempItem, "%")
                        'Assume a string with 2 percent symbols.
                        TempItem = subFolders(0) & Environ(subFolders(1)) & subFolders(2)
                        myLog.WriteLine(vbTab & vbTab & "Replaced Windows variable %" & subFolders(1) & "% with" & Environ(subFolders(1)))
                    Catch ex As Exception
                        Return ex.Message
                    End Try
                End If

                ' The prefix is matched before the wildcard test, and 18 and 20 are the lengths of
                ' the two prefixes, so Mid from 19 or 21 keeps the key path relative to
                ' HKEY_CURRENT_USER.
                If StrComp(Left$(TempItem, 18), "HKEY_CURRENT_USER\") = 0 Then
                    TempItem = Mid(TempItem, 19)
                    IsRegistryKey = True
                ElseIf StrComp(Left$(TempItem, 20), "\\HKEY_CURRENT_USER\") = 0 Then
                    TempItem = Mid(TempItem, 21)
                    IsRegistryKey = True
                Else
                    IsRegistryKey = False
                End If

                myLog.WriteLine(vbTab & vbTab & "File entry is a Registry Key? -> " & IsRegistryKey.ToString)

                If InStr(TempItem, "*") > 0 Then
                    HasWildcard = True
                Else
                    HasWildcard = False
                End If
                myLog.WriteLine(vbTab & vbTab & "File entry Contains a Wildcard? -> " & HasWildcard.ToString)

                If IsRegistryKey Then
                    myLog.WriteLine(vbTab & vbTab & "Removing registry key")
                    'RemoveKey path returns a blank string "" if no errors, or an error messages if not.
                    'TempItem ends in either a key name or a value name. Removing the key also removes all the values within.
                    Using registry As New clsRegistry
                        ' A non-empty status from RemoveKeyPath_HKCU is treated as an error
                        ' message.
                        regKeyStatus = registry.RemoveKeyPath_HKCU(TempItem)
                    End Using

                    If regKeyStatus.Length > 0 Then
                        myLog.WriteError(regKeyStatus, "clsFilesAndFolders", "DeleteFilesFromListFile")
                        Return regKeyStatus
                    End If
                Else
                    ' Cases are tested in order: a wildcard entry, then an existing file, then an
                    ' existing folder; an entry that matches none of them is logged and skipped
                    ' without error.
                    Select Case True
                        Case HasWildcard
                            Dim SearchPath = System.IO.Path.GetDirectoryName(TempItem)
                            Dim Filename = System.IO.Path.GetFileName(TempItem)
                            ' The wildcard may only be in the file name part. GetFiles runs
                            ' outside the inner Try, so a missing search folder throws past this
                            ' method after the Finally closes the list file.
                            Dim MyFiles = System.IO.Directory.GetFiles(SearchPath, Filename).ToList()
                            Try
                                For Each tempFile In MyFiles
                                    If File.Exists(tempFile) Then
                                        myLog.WriteLine(vbTab & vbTab & "Removing files from wildcard list")
                                        myLog.WriteLine(vbTab & vbTab & vbTab & tempFile)
                                        ' Read-only is not cleared first, so a read-only match
                                        ' throws and ends the run with that message.
                                        File.Delete(tempFile)
                                    End If
                                Next
                            Catch ex As Exception
                                myLog.WriteError(ex.Message, "clsFilesAndFolders", "DeleteFilesFromListFile")
                                Return ex.Message
                            End Try
                        Case File.Exists(TempItem)
                            Try
                                myLog.WriteLine(vbTab & vbTab & "Removing file")
                                File.Delete(TempItem)
                            Catch ex As Exception
                                myLog.WriteError(ex.Message, "clsFilesAndFolders", "DeleteFilesFromListFile")
                                Return ex.Message
                            End Try
                        Case Directory.Exists(TempItem)
                            Try
                                myLog.WriteLine(vbTab & vbTab & "File entry is a Folder")
                                myLog.WriteLine(vbTab & vbTab & vbTab & "Removing all files from folder")
                                ' The True argument deletes the folder together with everything
                                ' inside it.
                                System.IO.Directory.Delete(TempItem, True)
                            Catch ex As Exception
                                myLog.WriteError(ex.Message, "clsFilesAndFolders", "DeleteFilesFromListFile")
                                Return ex.Message
                            End Try
                    End Select
                End If

            End While
        Finally
            ' Runs on the early Return paths as well, so the list file is never left open by them.
            inFileStream.Close()
        End Try
        myLog.WriteLine("File deletion completed")
        myLog.WriteLine("#########################################################################")
        myLog.WriteLine("")

        Return ""
    End Function

    ''' <summary>
    ''' Returns the text after the last backslash or slash: "C:\a\b.txt" gives "b.txt", and a
    ''' trailing separator gives "".
    ''' </summary>
    Public Function GetFolderFromPath(ByVal inPath As String) As String
        ' Splitting on both separators gives the last segment; a Nothing input throws inside the
        ' Try and leaves the result "".
        Dim ParsedPath() As String
        Dim retVal As String = ""
        Try
            ParsedPath = inPath.Split("\"c, "/"c)
            retVal = ParsedPath(UBound(ParsedPath))
        Catch ex As Exception
            'Leave return value as blank
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Returns the file name without its last extension: "C:\a\b.tar.gz" gives "b.tar"; an
    ''' exception from Path gives "".
    ''' </summary>
    Public Function GetBaseName(ByVal inFileName As String) As String
        Try
            Return System.IO.Path.GetFileNameWithoutExtension(inFileName)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The extension includes the dot, for example ".gz", and is "" when there is none or Path
    ''' throws.
    ''' </summary>
    Public Function GetExtension(ByVal inFileName As String) As String
        Try
            Return System.IO.Path.GetExtension(inFileName)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Creates a folder path if it does not exist.
    ''' </summary>
    ''' <param name="inPath"></param>
    ''' <returns></returns>
    Public Function CreatePath(ByVal inPath As String) As Boolean
        If Directory.Exists(inPath) Then Return True
        Dim i As Integer, iStart As Integer, iEnd As Integer, tempFolder As String
        ' Splits only on backslashes: "C:\a\b" gives "C:", "a" and "b", and the loop then builds
        ' "C:\a" and "C:\a\b" in turn.
        Dim ParsedPath() As String = Split(inPath, "\")
        iStart = LBound(ParsedPath) + 1 'skip first token as it is expected to be a disk drive.
        iEnd = UBound(ParsedPath)
        tempFolder = ParsedPath(iStart - 1)
        For i = iStart To iEnd
            tempFolder = tempFolder & "\" & ParsedPath(i)
            ' A segment that already exists as a file is skipped, so the deeper folders cannot be
            ' created and the final check returns False. Exceptions from CreateDirectory are not
            ' caught here.
            If Not File.Exists(tempFolder) AndAlso Not Directory.Exists(tempFolder) Then Directory.CreateDirectory(tempFolder)
        Next i
        Return Directory.Exists(inPath)
    End Function

    ''' <summary>
    ''' Compares two file dates.
    ''' </summary>
    ''' <param name="dateOld">Date of the orginal file or date for comparison</param>
    ''' <param name="dateNew">date of the updated file or date to compare the Orignal date To</param>
    ''' <returns>TRUE if dateOld is more recent than dateNew, false if not</returns>
    ''' <remarks></remarks>
    Public Function IsDateNewer(dateOld As Date, dateNew As Date) As Boolean
        ' Equal dates give False; only a strictly later dateOld returns True.
        Return dateOld > dateNew
    End Function

    ''' <summary>
    ''' Sets or clears only the ReadOnly bit, keeping other attributes; there is no existence check
    ''' or Try, so a missing folder makes the attribute access throw to the caller.
    ''' </summary>
    Public Sub SetFolderReadAccess(ByVal FolderName As String, ByVal SetReadOnly As Boolean)
        Dim folder As New System.IO.DirectoryInfo(FolderName)
        If SetReadOnly Then
            folder.Attributes = folder.Attributes Or IO.FileAttributes.ReadOnly
        Else
            folder.Attributes = folder.Attributes And Not IO.FileAttributes.ReadOnly
        End If
    End Sub

    Public Sub SetFileReadAccess(ByVal FileName As String, SetReadOnly As Boolean)
        Dim tFile As New System.IO.FileInfo(FileName)
        ' Unlike SetFileReadOnly this has no existence check or Try, so a missing file makes the
        ' setter throw.
        tFile.IsReadOnly = SetReadOnly
    End Sub

    ''' <summary>
    ''' Set a file to AsReadOnly State
    ''' </summary>
    ''' <param name="iFile"></param>
    ''' <param name="AsReadOnly"></param>
    Public Sub SetFileReadOnly(ByVal iFile As String, Optional ByVal AsReadOnly As Boolean = True)
        Try
            ' A missing file is a silent no-op, and attribute errors are swallowed, which lets the
            ' copy and delete loops call this freely.
            If Not File.Exists(iFile) Then Return
            Dim Fileinfo As New System.IO.FileInfo(iFile)
            If AsReadOnly Then
                Fileinfo.Attributes = Fileinfo.Attributes Or IO.FileAttributes.ReadOnly
            Else
                Fileinfo.Attributes = Fileinfo.Attributes And Not IO.FileAttributes.ReadOnly
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub SetFolderReadOnly(ByVal Foldername As String, Optional ByVal AsReadOnly As Boolean = True)
        Dim folder As System.IO.DirectoryInfo

        ' A missing folder is skipped, but attribute errors are not caught.
        If Not Directory.Exists(Foldername) Then Return

        folder = New System.IO.DirectoryInfo(Foldername)
        If AsReadOnly Then
            folder.Attributes = folder.Attributes Or IO.FileAttributes.ReadOnly
        Else
            folder.Attributes = folder.Attributes And Not IO.FileAttributes.ReadOnly
        End If

    End Sub

    Public Function IsFolderReadOnly(ByVal Foldername As String) As Boolean
        Dim folder As New System.IO.DirectoryInfo(Foldername)
        ' Masks out the ReadOnly bit; any non-zero result converts to True.
        Return CBool(folder.Attributes And System.IO.FileAttributes.ReadOnly)
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Marks that Dispose has run; the class owns no resources, so the disposal branches have
    ''' nothing to release.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        ' Set after the first call, so later calls do nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' The call only skips finalization, since the class declares no finalizer.
        GC.SuppressFinalize(Me)
    End Sub
#End Region


End Class
