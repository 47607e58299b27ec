''' <summary>
''' Download Apps folder.
''' Apps folder may need to be updated in Options setup to coincide with
''' version of the standards download (currently Wi25.1)
''' </summary>
Public Class clsCivil3D_Apps
    Implements IDisposable

    ''' <summary>
    ''' Manages the standards Apps folder: it works out where the Apps zip comes from and where it
    ''' is installed, downloads and unzips it, removes it, and copies its shortcut to the desktop.
    ''' The settings come from SetDefaults or from the [C3D_APPS] ini section via ReadINI.
    ''' UpdatePaths then combines them with myGlobalOptions to produce the local zip and install
    ''' paths. PerformDownload recomputes those paths, clears the old zip and folder, downloads the
    ''' zip and unzips it. Each operation returns "" on success or an error message.
    ''' </summary>
    Private myC3DAppParams As AppParameters

#Region "Constructor and initialization"

    ''' <summary>
    ''' The constructor fills only the source settings. Apps_DownloadedZip and
    ''' AppsFolder_InstallPath stay empty until ReadINI or PerformDownload calls UpdatePaths.
    ''' </summary>
    Public Sub New()
        Call SetDefaults()
    End Sub

    Public Sub SetDefaults()
        With myC3DAppParams
            .Apps_SourceZip = "https://standards.example/Content/doc/c3d-64bit/Stnd/Apps/wisdotapps.zip"
            .AppsFolder = "Apps"
            .AppsShortcut = "C:\DalnoLio\Stnd\Apps\DalnoLio Civil 3D Apps.lnk"
            ' An empty IniFilename marks settings that did not come from an ini. ReadINI stores
            ' the path only when the file exists.
            .IniFilename = ""
        End With
    End Sub

    Public Sub ReadINI(ByVal iniFilename As String)

        myLog.WriteLine("")
        myLog.WriteLine("Initializing C3D Apps from ini file")
        myLog.WriteLine(vbTab & "-> " & iniFilename)

        ' When the file is missing, SetDefaults also resets IniFilename, so values from an earlier
        ' ReadINI are discarded.
        If IO.File.Exists(iniFilename) Then

            Using myIniFile As New clsIniFile

                Dim iniFileSection As String        'defined section for apps

                iniFileSection = INI_SECTION_APPS

                With myC3DAppParams
                    .IniFilename = iniFilename

                    .AppsFolder = myIniFile.GetINIString(iniFilename, iniFileSection, "AppsFolder", "Apps")
                    myLog.WriteLine(vbTab & vbTab & ">>> AppsFolder = " & .AppsFolder.ToString)

                    .Apps_SourceZip = myIniFile.GetINIString(iniFilename, iniFileSection, "Apps_SourceZip", "https://standards.example/Content/doc/c3d-64bit/Stnd/Apps/wisdotapps.zip")
                    myLog.WriteLine(vbTab & vbTab & ">>> Apps_SourceZip = " & .Apps_SourceZip.ToString)

                    .AppsShortcut = myIniFile.GetINIString(iniFilename, iniFileSection, "AppsShortcut", "C:\DalnoLio\Stnd\Apps\DalnoLio Civil 3D Apps.lnk")
                    myLog.WriteLine(vbTab & vbTab & ">>> AppsShortcut = " & .AppsShortcut.ToString)

                End With

            End Using
        Else
            myLog.WriteLine("!!!!!!!!!!!!!!!!!!!!!!!")
            myLog.WriteLine("Ini file not found")
            myLog.WriteLine("Defaults will be used")
            myLog.WriteLine("!!!!!!!!!!!!!!!!!!!!!!!")
            myLog.WriteLine("")

            SetDefaults()

        End If

        myLog.WriteLine("")
        myLog.WriteLine("C3D Apps Initialized")
        myLog.WriteLine("-------------------------------------------------------------------------")
        myLog.WriteLine("")

        ' Runs in both branches, so the derived paths always match the current settings and
        ' myGlobalOptions.
        Call UpdatePaths()

    End Sub
#End Region
    Private Sub UpdatePaths()
        With myC3DAppParams
            ' The local zip name is fixed, whatever Apps_SourceZip names. With DownloadsFolder
            ' "C:\DalnoLio\Downloads" and StateKitHomeFolder "C:\DalnoLio\Stnd", this gives
            ' "C:\DalnoLio\Downloads\wisdotapps.zip" and "C:\DalnoLio\Stnd\Apps".
            .Apps_DownloadedZip = IO.Path.Combine(myGlobalOptions.DownloadsFolder, "wisdotapps.zip")
            .AppsFolder_InstallPath = IO.Path.Combine(myGlobalOptions.StateKitHomeFolder, .AppsFolder)
        End With
    End Sub

    Public Function PerformDownload() As String
        Dim ErrMsg As String = ""

        ' Recomputing the paths here picks up any change to myGlobalOptions made since ReadINI.
        UpdatePaths()

        ''''''''''''''''''
        'Remove old apps zip
        If IO.File.Exists(myC3DAppParams.Apps_DownloadedZip) Then
            IO.File.Delete(myC3DAppParams.Apps_DownloadedZip)
        End If
        ''''''''''''''''''
        'Remove current folder
        If IO.Directory.Exists(myC3DAppParams.AppsFolder_InstallPath) Then
            ' The installed folder is removed before the download starts, so a failed download
            ' leaves no Apps folder in place.
            ErrMsg = RemoveApps()
            If ErrMsg.Length > 0 Then Return ErrMsg
        End If
        ''''''''''''''''''
        'Download apps update
        Using myserver As New clsStateKit_Web_Server
            ' A download error returns at once, so the unzip step is skipped. The unzip result
            ' becomes the method's return value.
            ErrMsg = myserver.DownloadFile(myC3DAppParams.Apps_SourceZip, myC3DAppParams.Apps_DownloadedZip)
            If ErrMsg.Length > 0 Then Return ErrMsg
            '''''''''''''''''''''''
            'Unzip Apps folder
            Using myZip As New clsWebZip
                ' The zip is extracted into StateKitHomeFolder, not into AppsFolder_InstallPath,
                ' so the folder structure inside the archive decides where the apps end up.
                ErrMsg = myZip.UnZipFile(myC3DAppParams.Apps_DownloadedZip, myGlobalOptions.StateKitHomeFolder)
            End Using

        End Using

        Return ErrMsg
    End Function

    ''' <summary>
    ''' Remove installed apps folder
    ''' </summary>
    ''' <returns>"" if no error; message if error</returns>
    Public Function RemoveApps() As String
        Dim ErrMsg As String = ""
        myLog.WriteLine("")
        myLog.WriteLine("---------------------------------------------------------")
        myLog.WriteLine("Removing Civil 3D Apps")
        myLog.WriteLine(vbTab & "-> Apps Path: " & myC3DAppParams.AppsFolder_InstallPath)
        myLog.WriteLine(vbTab & "Start: " & Date.Now.ToLongTimeString)

        '''''''''''''''''''''''''''''
        'Erase old apps download
        Using myFolder As New clsFilesAndFolders
            ' A False result from DeleteFolder is logged and returned as the message, and the end
            ' time is then not logged.
            If myFolder.DeleteFolder(myC3DAppParams.AppsFolder_InstallPath) = False Then
                ErrMsg = "Error removing old C3D Apps download"
                myLog.WriteError(ErrMsg, "clsCivil3D_Apps", "PerformDownload")
                Return ErrMsg
            End If
        End Using

        myLog.WriteLine(vbTab & "End: " & Date.Now.ToLongTimeString)
        myLog.WriteLine("---------------------------------------------------------")
        myLog.WriteLine("")

        Return ErrMsg
    End Function

    Public Function CopyIcon() As String
        Dim ErrMsg As String = ""

        Using mylink As New clsWindowsShortcuts
            ' The result from CopyShortcutToDesktop is returned unchanged, so "" means the copy
            ' worked.
            ErrMsg = mylink.CopyShortcutToDesktop(myC3DAppParams.AppsShortcut, True, True)

        End Using

        Return ErrMsg

    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Nothing is released. Disposing only sets the flag and leaves every file and folder
        ' untouched.
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Dispose clsCivil3D_Apps. Do NOT delete contents
    ''' of AppsFolder, even if deploymentIni file
    ''' has been deleted
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region

    Public Structure AppParameters
        Dim Apps_SourceZip As String
        Dim Apps_DownloadedZip As String
        Dim AppsFolder_InstallPath As String
        Dim AppsFolder As String
        Dim AppsShortcut As String

        Dim IniFilename As String
    End Structure

#Region "Constants"
    ''' <summary>
    ''' The section ReadINI reads the AppsFolder, Apps_SourceZip and AppsShortcut keys from.
    ''' </summary>
    Const INI_SECTION_APPS As String = "C3D_APPS"
#End Region
End Class
