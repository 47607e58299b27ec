' Desktop shortcut helpers: expand one %name% variable inside a string, find the OneDrive folder
' and its Desktop subfolder, build .lnk files through the WScript.Shell COM object, and copy,
' remove or look for a named shortcut on the personal and common desktops. CopyShortcutToDesktop
' calls DesktopShortcutRemove before copying, so by default a same-named shortcut is cleared from
' both desktops before the new one is placed on one of them. Failures are reported to the caller,
' not thrown: string results are empty on success and hold the error text otherwise, and the
' Boolean results are False on failure. Errors and verbose messages go to the shared myLog, and
' verbose output depends on the global VERBOSE_LOG_FILE. The class holds no resources, so Dispose
' only records that it has run.
Imports System.IO

Public Class clsWindowsShortcuts
    Implements IDisposable

    ''' <summary>
    ''' Chooses which desktop DesktopShortcutRemove deletes from; dstNone matches no Case, so
    ''' nothing is deleted and the call still returns True.
    ''' </summary>
    Enum DesktopShortcutType
        dstNone
        dstPersonal
        dstCommon
        dstBoth
    End Enum

    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Only the first %name% pair is expanded, for example "%APPDATA%\x" splits into "", "APPDATA"
    ''' and "\x" and becomes the variable's value followed by "\x". With a single % the read of
    ''' parts(2) throws, the error is logged and the input comes back unchanged.
    ''' </summary>
    Public Function ExpandEnvironmentVariable(strValue As String) As String
        Dim strReturn As String = strValue
        If InStr(strValue, "%") > 0 Then
            Try
                Dim parts() As String = Split(strValue, "%")
                strReturn = parts(0) & Environ(parts(1)) & parts(2)
                If VERBOSE_LOG_FILE Then myLog.WriteLine(vbTab & vbTab & "Replaced Windows variable %" & parts(1) & "% with " & Environ(parts(1)))
            Catch ex As Exception
                myLog.WriteError(ex.Message, "clsWindowsShortcuts", "ExpandEnvironmentVariable")
            End Try
        End If
        Return strReturn
    End Function

    ''' <summary>
    ''' Gives the OneDrive Desktop subfolder when it exists, otherwise the OneDrive root itself, and
    ''' an empty string when the OneDrive variable is not set.
    ''' </summary>
    Public Function OneDriveDesktop() As String
        Dim oneDrivePathRoot As String = OneDrivePath()
        Dim result As String = oneDrivePathRoot
        If oneDrivePathRoot.Length > 0 Then
            Dim oneDesktop As String = Path.Combine(oneDrivePathRoot, "Desktop")
            If Directory.Exists(oneDesktop) Then
                result = oneDesktop
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns an empty string rather than Nothing, so callers can test Length without a null
    ''' check.
    ''' </summary>
    Public Function OneDrivePath() As String
        Dim result As String = ""
        Try
            ' Environ gives Nothing, not an error, when the variable is not set.
            result = Environ("OneDrive")
            If IsNothing(result) Then result = ""
        Catch
            result = ""
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Writes ShortCutPath\ShortCutName.lnk through late binding on WScript.Shell and returns an
    ''' empty string on success or the exception message on failure. A Nothing Args throws inside
    ''' the Try and comes back as that message.
    ''' </summary>
    Function CreateShortCut(TargetName As String, ShortCutPath As String, ShortCutName As String, Args As String) As String
        Dim sReturn As String
        Try
            Dim shortcut As Object = CreateObject("WScript.Shell").CreateShortcut(ShortCutPath & "\" & ShortCutName & ".lnk")
            shortcut.TargetPath = TargetName
            ' In WScript.Shell, window style 1 opens the target in a normal, activated window.
            shortcut.WindowStyle = 1
            If Args.Length > 0 Then shortcut.Arguments = Args
            shortcut.Save()
            sReturn = ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsWindowsShortcuts", "CreateShortCut")
            sReturn = ex.Message
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' SourceShortCutPath must point at an existing .lnk file; when it does not, nothing is copied
    ''' and the result is still an empty string.
    ''' </summary>
    Public Function CopyShortcutToDesktop(SourceShortCutPath As String, Optional ToPersonalDesktop As Boolean = True, Optional DeleteExistingIcons As Boolean = True) As String
        Dim FileName As String = Path.GetFileName(SourceShortCutPath)
        Dim sReturn As String = ""


        'first, get rid of any existing icons
        If DeleteExistingIcons Then Call DesktopShortcutRemove(Path.GetFileNameWithoutExtension(FileName))

        'now, create the new icon
        Dim sPath As String
        If ToPersonalDesktop Then
            sPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), FileName)
        Else
            sPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory), FileName)
        End If

        myLog.WriteLine("")
        myLog.WriteLine("Shortcut output path: " & sPath)
        myLog.WriteLine("")
        If File.Exists(SourceShortCutPath) Then
            Try
                ' The True argument lets the copy overwrite a file already at the target.
                File.Copy(SourceShortCutPath, sPath, True)
            Catch ex As Exception
                sReturn = ex.Message
                'if we got an error, probably due to permissions, try moving it to personal desktop instead of common desktop
                If ToPersonalDesktop = False Then
                    sPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), FileName)
                    Try
                        File.Copy(SourceShortCutPath, sPath, True)
                    Catch exPersonal As Exception
                        sReturn = exPersonal.Message
                    End Try
                End If
                ' Success is judged by a file being present at the final target path, which clears
                ' whatever error message was recorded.
                If File.Exists(sPath) Then sReturn = ""
            End Try
        End If


        Return sReturn
    End Function

    ''' <summary>
    ''' Returns True whenever no exception occurs, so an absent shortcut counts as success; only a
    ''' failed delete gives False.
    ''' </summary>
    Public Function DesktopShortcutRemove(ShortCutName As String, Optional ShortcutType As DesktopShortcutType = DesktopShortcutType.dstBoth) As Boolean
        Dim sPathPersonalDesktop As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), ShortCutName & ".lnk")
        Dim sPathCommonDesktop As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory), ShortCutName & ".lnk")

        Try
            Select Case ShortcutType
                Case DesktopShortcutType.dstBoth
                    If File.Exists(sPathPersonalDesktop) Then File.Delete(sPathPersonalDesktop)
                    If File.Exists(sPathCommonDesktop) Then File.Delete(sPathCommonDesktop)
                Case DesktopShortcutType.dstCommon
                    If File.Exists(sPathCommonDesktop) Then File.Delete(sPathCommonDesktop)
                Case DesktopShortcutType.dstPersonal
                    If File.Exists(sPathPersonalDesktop) Then File.Delete(sPathPersonalDesktop)
            End Select

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Checks if shortcut exists on either personal or common desktop
    ''' </summary>
    ''' <param name="ShortCutName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DesktopShortcutExists(ShortCutName As String) As Boolean
        Dim sPathPersonalDesktop As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), ShortCutName & ".lnk")
        Dim sPathCommonDesktop As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory), ShortCutName & ".lnk")

        If File.Exists(sPathPersonalDesktop) Then
            Return True
        ElseIf File.Exists(sPathCommonDesktop) = True Then
            Return True
        Else
            Return False
        End If

    End Function

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then

        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
End Class
