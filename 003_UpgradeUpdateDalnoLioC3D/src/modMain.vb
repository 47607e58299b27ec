#Region " Imports "

Imports System.IO

#End Region

''' <summary>
''' Holds the state shared by the upgrade run: the log, the options, the dialog helper and the temp
''' path. MainStart creates myLog, so MainEnd and any other code that logs must run after it.
''' </summary>
Module modMain

    Public myLog As clsLogFile
    ''' <summary>
    ''' MainStart combines this with App_Temp_Path. The copy loop excludes DEFAULT_UPGRADE_LOG by
    ''' full path, and that names the same file only when the application title equals APP_NAME.
    ''' </summary>
    Private LOG_FILENAME As String = My.Application.Info.Title & ".log"
    Public myAppOptions As clsAppOptions
    Public myGlobalOptions As clsAppOptions.GlobalOptions
    Public myDialog As clsFormDialogs
    ''' <summary>
    ''' Only CreateTempFolder sets this. Every download, unzip and copy-source path in MainStart is
    ''' built from it, so it stays empty until MainStart has reached that step.
    ''' </summary>
    Public App_Temp_Path As String

#Region " Constants "

    Public Const APP_NAME As String = "Upgrade Update DalnoLio C3D"
    Public Const APP_NAME_INSTALLER As String = "Upgrade Update DalnoLio C3D"
    Public Const DEFAULT_INI As String = APP_NAME & ".ini"

    Public Const DEFAULT_SOURCEPATH As String = "C:\DalnoLio\Server Test\UpdateWisDOTC3D.zip"
    Public Const DEFAULT_UPDATE_DALNOLIO_EXE As String = "Update DalnoLio C3D.exe"

    Public Const DEFAULT_REMOVE_DALNOLIO_EXE As String = "Update DalnoLio C3D - Remover.exe"
    Public Const DEFAULT_INSTALL_PATH As String = "C:\Program Files\Privolix DOT\Update DalnoLio C3D"
    Public Const DEFAULT_HELP_FILE As String = "Update DalnoLio C3D - User's Guide.pdf"
    Public Const DEFAULT_OPERATIONS_FILE As String = "Update DalnoLio C3D - Operational Guide.pdf"
    Public Const DEFAULT_STANDARDDESKTOP_INI As String = "StandardDesktopConfiguration.ini"

    Public Const DEFAULT_UPGRADE_INI As String = APP_NAME & ".ini"
    Public Const DEFAULT_ZIP_DLL As String = "Ionic.Zip.dll"
    Public Const DEFAULT_UPGRADE_EXE As String = APP_NAME & ".exe"
    Public Const DEFAULT_UPGRADE_LOG As String = APP_NAME & ".log"
    Public Const DEFAULT_VERSION As String = "2026"
    Public Const DEFAULT_DOWNLOADS_FOLDER As String = "C:\DalnoLio\Downloads"
    Public Const DEFAULT_STATEKIT_HOME_FOLDER As String = "C:\DalnoLio\Stnd"
    Public Const DEFAULT_PROFILE_NAME As String = "2026wisdot"
    Public Const DEFAULT_STATEKIT_PREFIX As String = "DalnoLio"
    Public Const DEFAULT_STATEKITINI_DOWNLOAD As String = "Stnd\C3D2026_Local\C3D_bundle\Wi25.1.bundle\Res\deploywiconfig.ini"
    Public Const DEFAULT_STATEKITINI_FILE As String = "C:\ProgramData\Autodesk\ApplicationPlugins\Wi25.1.bundle\Res\deploywiconfig.ini"
    Public Const DEFAULT_STATEKITDATE_FILE As String = "C:\ProgramData\Autodesk\ApplicationPlugins\Wi25.1.bundle\Res\update2024.txt"
    Public Const DEFAULT_STATEKIT_SOURCEZIP As String = "http://c3dkb.example/Content/doc/c3d-64bit/Stnd/2026/WisDOTC3D2026.zip"
    Public Const DEFAULT_STATEKIT_DATEFILE As String = "http://c3dkb.example/Content/doc/c3d-64bit/Stnd/2026/update2026.txt"
    Public Const DEFAULT_ACAD_VERSION_ID As String = "R25.1"
    Public Const DEFAULT_ACAD_REGISTRY_FOLDER As String = "ACAD-9100:409"

    Public Const DEFAULT_DOWNLOADED_STANDARDS_SOURCE As String = "Stnd"

    Public Const DEFAULT_STATEKIT_HAS_APPS As Boolean = True
    Public Const DEFAULT_APPS_SOURCEZIP As String = "http://c3dkb.example/Content/doc/c3d-64bit/Stnd/Apps/wisdotapps.zip"
    Public Const DEFAULT_APPSFOLDER As String = "Apps"
    Public Const DEFAULT_APPS_ZIPFILENAME As String = "wisdotapps.zip"
    Public Const DEFAULT_APPS_SHORTCUT As String = "C:\DalnoLio\Stnd\Apps\DalnoLio Civil 3D Apps.lnk"


    Public Const DATE_MIN As String = "01/01/1900"
    Public Const VERSION_IS_DATE As Boolean = True

    Public Const STATEKIT_STATUS_C3D_NOTINSTALLED As String = "Civil 3D Not Installed"
    Public Const STATEKIT_STATUS_UPTODATE As String = "Up to date"
    Public Const STATEKIT_STATUS_PENDING As String = "Update Pending"
    Public Const STATEKIT_STATUS_INSTALLED As String = "Installed"
    Public Const STATEKIT_STATUS_UNAVAILABLE As String = "Not Installed/Not Available"

#End Region

#Region " Public Variables "

    Public VERBOSE_LOG_FILE As Boolean

#End Region

#Region " Public Functions "

    ''' <summary>
    ''' Runs the whole upgrade in a fixed order: admin check, temp folder, log, options, config,
    ''' download, unzip, package check, then copy. It returns "" on success, or the message text of
    ''' the first failure, after which nothing further runs.
    ''' </summary>
    Public Function MainStart() As String

        Dim tmpString As String = ""

        Using sec As New clsWindowsSecurity
            ' This check comes first, so a user without admin rights gets a return before the temp
            ' folder or the log exists. myLog is then Nothing, and MainEnd's Catch absorbs the
            ' resulting failure.
            If sec.IsUserAnAdmin = False Then
                tmpString = "You must have administrative access to your computer to run this application"
                Return tmpString
            End If
        End Using


        'Creates temporary folder if it doesn't already exist 
        tmpString = CreateTempFolder()
        ' The log file lives in App_Temp_Path, so the folder must exist before the log opens. An
        ' error here is returned without being logged.
        If tmpString.Length > 0 Then Return tmpString

        Dim logFile As String = Path.Combine(App_Temp_Path, LOG_FILENAME)

        'Create new error log, or use existing
        myLog = New clsLogFile
        With myLog

            .OpenFile_ForWrite(logFile)
            .WriteHeader()
            .WriteLine("")

        End With

        VERBOSE_LOG_FILE = False

        myAppOptions = New clsAppOptions
        myDialog = New clsFormDialogs

        'Parse command line
        Dim configFile As String = myAppOptions.ParseCommandLine

        'Setup path to ini file
        Select Case True
            ' Select Case True takes the first Case that is true, so the Nothing test runs before
            ' Length is read on a Nothing value. For example, with no command-line config, the
            ' path becomes "<exe folder>\Upgrade Update DalnoLio C3D.ini".
            Case IsNothing(configFile) : configFile = Path.Combine(My.Application.Info.DirectoryPath, DEFAULT_INI)
            Case configFile.Length = 0 : configFile = Path.Combine(My.Application.Info.DirectoryPath, DEFAULT_INI)
        End Select


        Dim downloadFrom As String = ""
        ' This fixed download name is one of four temp-folder paths that the copy loop skips.
        Dim myDownload As String = Path.Combine(App_Temp_Path, "UpdateWisDOTC3D.zip")
        Dim UnZipDLL As String = Path.Combine(App_Temp_Path, DEFAULT_ZIP_DLL)
        Dim UpgradeEXE As String = Path.Combine(App_Temp_Path, DEFAULT_UPGRADE_EXE)
        Dim UpgradeLog As String = Path.Combine(App_Temp_Path, DEFAULT_UPGRADE_LOG)

        ' When the ini file is missing, the local DEFAULT_SOURCEPATH is used. Otherwise, the
        ' string ReadIni returns is passed unchanged to DownloadFile as the source.
        If File.Exists(configFile) Then
            downloadFrom = myAppOptions.ReadIni(configFile)
        Else
            downloadFrom = DEFAULT_SOURCEPATH
        End If

        Try
            ' If the old download cannot be deleted, the error is logged and the run stops before
            ' any network access.
            If File.Exists(myDownload) Then File.Delete(myDownload)
        Catch ex As Exception
            myLog.WriteError(ex.Message, "modMain", "deleting previously downloaded zip")
            Return ex.Message
        End Try


        Using myWebFile As New clsStateKit_Web_Server

            ' DownloadFile returns "" on success, which the Length check depends on.
            tmpString = myWebFile.DownloadFile(downloadFrom, myDownload)
            If tmpString.Length > 0 Then Return tmpString

        End Using

        Using myzip As New clsWebZip
            ' The package is extracted into App_Temp_Path itself, next to the zip, the zip DLL,
            ' this exe and its log. The copy loop tells them apart only by full path.
            tmpString = myzip.UnZipFile(myDownload, App_Temp_Path)
        End Using


        ' The check sits after End Using, so the zip helper is disposed before an error is
        ' returned.
        If tmpString.Length > 0 Then Return tmpString

        myDialog.ProgressBarSetup(0, 10, 1)


        myDialog.ProgressUpdate("Copying in upgraded application files", "")
        'Setup files

        Dim updateWisDOTC3DEXE As String = Path.Combine(App_Temp_Path, DEFAULT_UPDATE_DALNOLIO_EXE)
        Dim updateWisDOTC3DEXEInstall As String = Path.Combine(DEFAULT_INSTALL_PATH, DEFAULT_UPDATE_DALNOLIO_EXE)
        Dim updateWisDOTC3DRemoveEXE As String = Path.Combine(App_Temp_Path, DEFAULT_REMOVE_DALNOLIO_EXE)
        Dim updateWisDOTC3DRemoveEXEInstall As String = Path.Combine(DEFAULT_INSTALL_PATH, DEFAULT_REMOVE_DALNOLIO_EXE)
        Dim updateWisDOTC3DHelp As String = Path.Combine(App_Temp_Path, DEFAULT_HELP_FILE)
        Dim updateWisDOTC3DHelpInstall As String = Path.Combine(DEFAULT_INSTALL_PATH, DEFAULT_HELP_FILE)
        Dim updateWisDOTC3DOperations As String = Path.Combine(App_Temp_Path, DEFAULT_OPERATIONS_FILE)
        Dim updateWisDOTC3DOperationsInstall As String = Path.Combine(DEFAULT_INSTALL_PATH, DEFAULT_OPERATIONS_FILE)

        myDialog.ProgressUpdate("Copying in upgraded application files", "Initializing")

        myLog.WriteLine("")
        myLog.WriteLine("Checking for unzipped Update DalnoLio C3D.exe")
        myLog.WriteLine(updateWisDOTC3DEXE)
        ' Both executables must be present in the extracted package before any installed file is
        ' touched. An incomplete package therefore leaves the install folder as it was.
        If Not File.Exists(updateWisDOTC3DEXE) Then
            tmpString = "Upgraded Update DalnoLio C3D application not found"
            myLog.WriteError(tmpString, "", "")
            Return tmpString
        End If

        myLog.WriteLine("")
        myLog.WriteLine("Checking for unzipped Update DalnoLio C3D - Remover.exe")
        myLog.WriteLine(updateWisDOTC3DRemoveEXE)
        If Not File.Exists(updateWisDOTC3DRemoveEXE) Then
            tmpString = "Upgraded Update DalnoLio C3D - Remove application not found"
            myLog.WriteError(tmpString, "", "")
            Return tmpString
        End If

        Dim oldVersion As String

        Dim oldVersionInfo = GetFileVersionInfo(updateWisDOTC3DEXEInstall)
        Dim newVersionInfo = GetFileVersionInfo(updateWisDOTC3DEXE)
        If IsNothing(oldVersionInfo) Then
            oldVersion = "0.0.0.0"
        Else
            oldVersion = oldVersionInfo.ToString
        End If

        'Copy files into install directory

        Dim myFilePaths As List(Of String) = System.IO.Directory.GetFiles(App_Temp_Path).ToList
        Dim myFile As String
        Dim myFileName As String = ""
        Dim myDestination As String

        Try
            myLog.WriteLine("")
            myLog.WriteLine("Copying Files:")

            For Each myFile In myFilePaths
                ' StrComp with CompareMethod.Text compares without regard to case, so a path that
                ' differs only in letter case is still excluded. Every other file is copied to
                ' DEFAULT_INSTALL_PATH under its own name.
                If StrComp(myFile, myDownload, CompareMethod.Text) <> 0 And
                   StrComp(myFile, UnZipDLL, CompareMethod.Text) <> 0 And
                   StrComp(myFile, UpgradeEXE, CompareMethod.Text) <> 0 And
                   StrComp(myFile, UpgradeLog, CompareMethod.Text) <> 0 Then
                    myFileName = Path.GetFileName(myFile)
                    myDestination = Path.Combine(DEFAULT_INSTALL_PATH, myFileName)
                    myDialog.ProgressUpdate("Copying in upgraded application files", myDestination)
                    myLog.WriteLine(" ->" & myDestination)

                    ' If the delete or the copy throws, for instance on a locked file, the Catch
                    ' logs myFileName (the file being copied) and returns. Files already copied
                    ' stay in place.
                    If File.Exists(myDestination) Then File.Delete(myDestination)
                    File.Copy(myFile, myDestination, True)
                End If
            Next

        Catch ex As Exception
            myLog.WriteError(ex.Message, "modMain", "Copying " & myFileName)
            Return ex.Message
        End Try

        myLog.WriteLine("")
        myLog.WriteLine("-----------------------------------------------------------------------------------------------------------------")
        myLog.WriteLine("Upgrade complete")
        ' newVersionInfo comes from the extracted exe, whose existence was checked before copying
        ' began.
        myLog.WriteLine(vbCrLf & "Old Version: " & oldVersion & " - New Version: " & newVersionInfo.ToString)
        myLog.WriteLine("-----------------------------------------------------------------------------------------------------------------")
        myLog.WriteLine("")

        myDialog.ProgressUpdate("Upgrade complete", "Old Version: " & oldVersion & " - New Version: " & newVersionInfo.ToString)

        Return ""

    End Function

    ''' <summary>
    ''' Closes the log opened by MainStart. Any exception is swallowed, including the one raised
    ''' when MainStart returned before myLog was created.
    ''' </summary>
    Public Sub MainEnd()

        Try
            myLog.CloseFile_ForWrite()
        Catch
            'okay if already closed
        End Try

    End Sub

    Public Function GetFileVersionInfo(filename As String) As Version
        If Not File.Exists(filename) Then Return Nothing
        Return Version.Parse(FileVersionInfo.GetVersionInfo(filename).FileVersion)
    End Function

    Public Function VersionID() As String
        Return " - Version: " & My.Application.Info.Version.ToString
    End Function

    ''' <summary>
    ''' Sets App_Temp_Path as a side effect and returns "" on success, or the exception message on
    ''' failure.
    ''' </summary>
    Private Function CreateTempFolder() As String

        Try

            ' Gives %TEMP%\<company>\<title>. CreateDirectory creates both levels if neither
            ' exists.
            App_Temp_Path = Path.Combine(Environ("TEMP"), My.Application.Info.CompanyName & "\" & My.Application.Info.Title)

            If Not Directory.Exists(App_Temp_Path) Then
                Directory.CreateDirectory(App_Temp_Path)
            Else
                ' An existing folder is emptied so that files left from an earlier run are not
                ' picked up by MainStart's copy loop and installed.
                Using myFiles As New clsFilesAndFolders
                    myFiles.DeleteFilesFromFolder(App_Temp_Path)
                End Using

            End If

            Return ""

        Catch ex As Exception
            Return ex.Message
        End Try

    End Function
#End Region

End Module
