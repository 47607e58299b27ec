Imports System.IO
''' <summary>
''' Holds the apps folder, download and shortcut paths, and removes the installed apps folder and
''' its desktop shortcut.
''' </summary>
Public Class clsCivil3D_Apps
    Implements IDisposable

    Public Structure AppParameters
        Public Apps_SourceZip As String
        Public Apps_DownloadedZip As String
        Public AppsFolder_InstallPath As String

        Public AppsFolder As String
        Public AppsShortcut As String
        Public IniFilename As String

    End Structure
    ''' <summary>
    ''' Apps_DownloadedZip and AppsFolder_InstallPath are set only by UpdatePaths, which only
    ''' ReadINI calls. Until ReadINI runs, both are Nothing.
    ''' </summary>
    Private myC3DAppParams As AppParameters

    Private Const INI_SECTION_APPS As String = "C3D_APPS"

    '========================================
    ' Procedure:    New
    ' Purpose:      Sets the default values
    '========================================
    Public Sub New()
        SetDefaults()
    End Sub

    '========================================
    ' Procedure:    SetDefaults
    ' Purpose:      Set default values
    '========================================
    Public Sub SetDefaults()

        With myC3DAppParams
            .Apps_SourceZip = "http://standards.example/Content/doc/c3d-64bit/Stnd/Apps/wisdotapps.zip"
            .AppsFolder = "Apps"
            .AppsShortcut = "C:\DalnoLio\Stnd\Apps\DalnoLio Civil 3D Apps.lnk"
            ' An empty IniFilename marks that the defaults are in use.
            .IniFilename = ""
        End With
    End Sub

    '========================================
    ' Procedure:    ReadINI
    ' Purpose:      Gets the options from the Ini file if specified
    ' Inputs:       String/Ini file name
    ' Outputs:      None
    '========================================
    Public Sub ReadINI(iniFilename As String)
        myLog.WriteLine("")
        myLog.WriteLine("Initializing C3D Apps from ini file")
        myLog.WriteLine(vbTab & "-> " & iniFilename)
        If System.IO.File.Exists(iniFilename) Then
            Using myIniFile As New clsIniFile
                Dim strSection As String = INI_SECTION_APPS
                With myC3DAppParams
                    .IniFilename = iniFilename
                    .AppsFolder = myIniFile.GetINIString(iniFilename, strSection, "AppsFolder", "Apps")
                    myLog.WriteLine(vbTab & vbTab & ">>> AppsFolder = " & .AppsFolder.ToString)
                    .Apps_SourceZip = myIniFile.GetINIString(iniFilename, strSection, "Apps_SourceZip", "http://standards.example/Content/doc/c3d-64bit/Stnd/Apps/wisdotapps.zip")
                    myLog.WriteLine(vbTab & vbTab & ">>> Apps_SourceZip = " & .Apps_SourceZip.ToString)
                    .AppsShortcut = myIniFile.GetINIString(iniFilename, strSection, "AppsShortcut", "C:\DalnoLio\Stnd\Apps\DalnoLio Civil 3D Apps.lnk")
                    myLog.WriteLine(vbTab & vbTab & ">>> AppsShortcut = " & .AppsShortcut.ToString)
                End With
            End Using
        Else
            myLog.WriteLine("!!!!!!!!!!!!!!!!!!!!!!!")
            myLog.WriteLine("Ini file not found")
            myLog.WriteLine("Defaults will be used")
            myLog.WriteLine("!!!!!!!!!!!!!!!!!!!!!!!")
            myLog.WriteLine("")
            ' Also resets IniFilename to "" and discards values from any earlier read.
            SetDefaults()
        End If
        myLog.WriteLine("")
        myLog.WriteLine("C3D Apps Initialized")
        myLog.WriteLine("-------------------------------------------------------------------------")
        myLog.WriteLine("")

        ' Runs on both branches. It reads myGlobalOptions at this moment, so that must already be
        ' set, and later changes to it are not picked up.
        UpdatePaths()
    End Sub

    '--------------------------------------------------
    ' Procedure:    UpdatePaths
    ' Purpose:      Updates the paths for the Apps
    '               download and install folders
    ' Inputs:       None
    ' Outputs:      None
    '--------------------------------------------------
    Private Sub UpdatePaths()
        With myC3DAppParams
            ' The file name is fixed regardless of Apps_SourceZip. Example:
            ' "C:\DalnoLio\Downloads" gives "C:\DalnoLio\Downloads\wisdotapps.zip".
            .Apps_DownloadedZip = IO.Path.Combine(myGlobalOptions.DownloadsFolder, "wisdotapps.zip")
            ' Example: "C:\DalnoLio\Stnd" plus "Apps" gives "C:\DalnoLio\Stnd\Apps". A rooted
            ' AppsFolder replaces the home folder entirely.
            .AppsFolder_InstallPath = IO.Path.Combine(myGlobalOptions.StateKitHomeFolder, .AppsFolder)
        End With
    End Sub

    '========================================
    ' Procedure:    RemoveApps
    ' Purpose:      Removes the Civil 3D Apps folder and icon
    ' Inputs:       None
    ' Outputs:      String/Any error message
    '========================================
    Public Function RemoveApps() As String

        Dim strError As String = ""
        myLog.WriteLine("")
        myLog.WriteLine("---------------------------------------------------------")
        myLog.WriteLine("Removing Civil 3D Apps")
        myLog.WriteLine(vbTab & "-> Apps Path: " & myC3DAppParams.AppsFolder_InstallPath)
        myLog.WriteLine(vbTab & "Start: " & Date.Now.ToLongTimeString)
        ' RemoveIcon catches and logs its own errors, so the folder deletion still runs if
        ' shortcut removal fails.
        RemoveIcon()
        Using myFiles As New clsFilesAndFolders()
            ' Returns True when the folder is deleted, False when it is missing or cannot be.
            If Not myFiles.DeleteFolder(myC3DAppParams.AppsFolder_InstallPath) Then
                strError = "Error removing C3D Apps download"
                myLog.WriteError(strError, "clsCivil3D_Apps", "PerformDownload")
            End If
        End Using
        myLog.WriteLine(vbTab & "End: " & Date.Now.ToLongTimeString)
        myLog.WriteLine("---------------------------------------------------------")
        myLog.WriteLine("")
        Return strError

    End Function

    '========================================
    ' Procedure:    RemoveIcon
    ' Purpose:      Removes the Civil 3D Apps Icon 
    ' Inputs:       None
    ' Outputs:      None
    '========================================
    Public Sub RemoveIcon()
        Try
            myLog.WriteLine("Apps Shortcut:" & myC3DAppParams.AppsShortcut)
            ' Only the name is used to find desktop shortcuts. Example: the default gives
            ' "DalnoLio Civil 3D Apps".
            Dim strLinkName As String = Path.GetFileNameWithoutExtension(myC3DAppParams.AppsShortcut)
            myLog.WriteLine("Apps Shortcut Name:" & strLinkName)
            Using myShortCuts As New clsWindowsShortcuts
                ' Skipped when AppsShortcut is empty or has no file name.
                If strLinkName.Length > 0 Then _
                    myShortCuts.DesktopShortcutRemove(strLinkName, clsWindowsShortcuts.DesktopShortcutType.dstBoth)
            End Using
        Catch ex As Exception
            ' Errors are only logged, and callers never see them.
            myLog.WriteError(ex.Message, "clsCivil3D_Apps", "RemoveIcon")
        End Try

    End Sub

    ''' <summary>
    ''' Returns the error text from CopyShortcutToDesktop.
    ''' </summary>
    Public Function CopyIcon() As String
        Dim strError As String = ""
        Using myShortCuts As New clsWindowsShortcuts
            strError = myShortCuts.CopyShortcutToDesktop(myC3DAppParams.AppsShortcut, True, True)
        End Using
        Return strError
    End Function
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The class holds only strings, so there is nothing to release.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class
