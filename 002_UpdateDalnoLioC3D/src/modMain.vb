' Prepares the installer's run. It empties or creates a temp folder, opens a log there, loads
' options from a command-line or default INI file, and then fills the main form's version list
' with the status of each configured Civil 3D year. MainStart must run first, because it creates
' the shared module objects (log, options, web server, configuration helpers) that the rest of the
' program reads. MainEnd closes the log. Both MainStart and CreateTempFolder return an empty
' string on success and an error message on failure.
Imports System.IO
Imports Update_DalnoLio_C3D.clsAppOptions

Module modMain

    'these are application specific to Update DalnoLio C3D installer
    Public Const APP_NAME As String = "Update DalnoLio C3D"          'main application name
    Public Const APP_NAME_INSTALLER As String = APP_NAME  'installer application name
    Public Const DEFAULT_VERSION As String = "2026" 'default version if newer C3D release has not been incorporated into this installer program and no command line version available
    Public Const DEFAULT_DOWNLOADS_FOLDER As String = "C:\DalnoLio\Downloads"
    Public Const DEFAULT_STATEKIT_HOME_FOLDER As String = "C:\DalnoLio\Stnd"
    Public Const DEFAULT_PROFILE_NAME As String = "2026wisdot"
    Public Const DEFAULT_STATEKIT_PREFIX As String = "DalnoLio"
    Public Const DEFAULT_STATEKITINI_DOWNLOAD As String = "Stnd\C3D2026_Local\C3D2026_bundle\Wi25.1.bundle\Res\deploywiconfig.ini"
    ''' <summary>
    ''' The %AppData% token is kept as literal text inside this constant and is not expanded here.
    ''' </summary>
    Public Const DEFAULT_STATEKITINI_FILE As String = "%AppData%\Autodesk\ApplicationPlugins\Wi25.1.bundle\Res\deploywiconfig.ini"
    Public Const DEFAULT_STATEKITDATE_FILE As String = "%AppData%\Autodesk\ApplicationPlugins\Wi25.1.bundle\Res\update2026.txt"
    Public Const DEFAULT_STATEKIT_SOURCEZIP As String =
                    "https://cadstandards.example/Content/doc/c3d-64bit/Stnd/MDU/WisDOTC3D2026.zip"
    Public Const DEFAULT_STATEKIT_DATEFILE As String =
                     "https://cadstandards.example/Content/doc/c3d-64bit/Stnd/MDU/update2026.txt"
    Public Const DEFAULT_ACAD_VERSION_ID As String = "R25.1"
    Public Const DEFAULT_ACAD_REGISTRY_FOLDER As String = "ACAD-9100:409"
    Public Const DEFAULT_HELP_FILE As String = "Update DalnoLio C3D - User's Guide.pdf"
    Public Const DEFAULT_DOWNLOADED_STANDARDS_SOURCE As String = "Stnd"
    Public Const DEFAULT_STATEKIT_HAS_APPS As Boolean = True
    Public Const DEFAULT_APPS_SOURCEZIP As String =
                                                          "https://cadstandards.example/Content/doc/c3d-64bit/Stnd/Apps/wisdotapps.zip"
    Public Const DEFAULT_APPSFOLDER As String = "Apps"
    Public Const DEFAULT_APPS_ZIPFILENAME As String = "wisdotapps.zip"
    Public Const DEFAULT_APPS_SHORTCUT As String = "C:\DalnoLio\Stnd\Apps\DalnoLio Civil 3D Apps.lnk"

    Public Const DEFAULT_INI As String = "StandardDesktopConfiguration.ini"

    Public Const DATE_MIN As String = "01/01/1900"

    Public Const VERSION_IS_DATE As Boolean = True

    ''' <summary>
    ''' Of these texts, MainStart sets only the not-installed, up-to-date and pending statuses, and
    ''' it appends " - " and the web date to the pending one.
    ''' </summary>
    Public Const STATEKIT_STATUS_C3D_NOTINSTALLED As String = "Civil 3D Not Installed"
    Public Const STATEKIT_STATUS_UPTODATE As String = "Up to date"
    Public Const STATEKIT_STATUS_PENDING As String = "Update Pending"
    Public Const STATEKIT_STATUS_INSTALLED As String = "Installed"
    Public Const STATEKIT_STATUS_UNAVAILABLE As String = "Not Installed/Not Available"

    Public VERBOSE_LOG_FILE As Boolean   'False when GUI interface; True when using automation
    ''' <summary>
    ''' The log name comes from the assembly title plus ".log", and MainStart joins it to
    ''' App_Temp_Path, so the log always lives inside the temp folder.
    ''' </summary>
    Private ReadOnly LOG_FILENAME As String = My.Application.Info.Title & ".log"
    Public myLog As clsLogFile
    Public myC3DInit As clsCivil3D_Initalization
    Public myC3DConfig As clsCivil3D_Configuration
    Public myAppOptions As clsAppOptions
    Public myGlobalOptions As GlobalOptions
    Public myVersionOptions As VersionOptions
    Public myDialog As clsFormDialogs
    Public myWebServer As clsStateKit_Web_Server
    Public myC3DApps As clsCivil3D_Apps
    ''' <summary>
    ''' CreateTempFolder sets this, and it must succeed before the log file can be opened.
    ''' </summary>
    Public App_Temp_Path As String
    ''' <summary>
    ''' This flag is ORed across every version checked, so one version with a local zip is enough to
    ''' make it True.
    ''' </summary>
    Public RepairsAvailable As Boolean
    Public UpdateFileChecks As Integer      'years of update files
    ''' <summary>
    ''' CInt converts the constant, so Civil3DYear starts as 2026.
    ''' </summary>
    Public Civil3DYear As Integer = CInt(DEFAULT_VERSION)
    'Initializes the global options, version options, and performs other tasks

    Public Function MainStart() As String
        ' The function's own return value doubles as the error holder: an empty string means
        ' success, and any text is a message that stopped processing.
        Dim sOutput As String
        Dim sLogFilename As String

        ' The temp folder comes first because the log is written inside it, so a failure here can
        ' only be reported by message box.
        MainStart = CreateTempFolder()
        If MainStart.Length > 0 Then
            MsgBox(MainStart)
            Exit Function
        End If
        sLogFilename = Path.Combine(App_Temp_Path, LOG_FILENAME)
        myLog = New clsLogFile
        With myLog
            .OpenFile_ForWrite(sLogFilename)
            .WriteHeader()
            .WriteLine("")
        End With
        VERBOSE_LOG_FILE = False
        myAppOptions = New clsAppOptions
        myC3DInit = New clsCivil3D_Initalization
        myC3DConfig = New clsCivil3D_Configuration
        myDialog = New clsFormDialogs
        myWebServer = New clsStateKit_Web_Server
        myC3DApps = New clsCivil3D_Apps
        ' ParseCommandLine may return Nothing or an empty string, and both fall back to the
        ' default INI beside the executable.
        sOutput = myAppOptions.ParseCommandLine()
        With myAppOptions
            If IsNothing(sOutput) Then
                sOutput = Path.Combine(My.Application.Info.DirectoryPath, DEFAULT_INI)
            ElseIf sOutput.Length = 0 Then
                sOutput = Path.Combine(My.Application.Info.DirectoryPath, DEFAULT_INI)
            End If

            ' With an INI file, its path is remembered in the registry. Without one, defaults are
            ' used and every saved setting for APP_NAME is deleted, and the empty Catch absorbs
            ' the error DeleteSetting raises when no such key exists.
            If File.Exists(sOutput) Then
                .BuildDictionaryFromIni(sOutput)
                Call SaveSetting(APP_NAME, "Deployment", "INI_Filename", sOutput)
            Else
                .BuildDefaultDictionary()
                Try
                    Call DeleteSetting(APP_NAME)
                Catch
                End Try
            End If
        End With

        ' Global settings are read only after the dictionary is built. Apps configuration comes
        ' from the same INI, or from defaults, and only when the state kit has apps.
        myGlobalOptions = myAppOptions.GlobalSettings
        If myGlobalOptions.StateKit_HasApps Then
            If File.Exists(sOutput) Then
                myC3DApps.ReadINI(sOutput)
            Else
                myC3DApps.SetDefaults()
            End If
        End If

        Dim sStatus = ""                'setup a default output string
        Dim bStatus = True              'default is that C3D is installed
        Dim dtDate As Date
        Dim sDate = ""              'default to no date available
        Dim mylist As List(Of Integer)
        Dim lsVersion As List(Of String)

        RepairsAvailable = False
        lsVersion = New List(Of String)
        mylist = myAppOptions.VersionList

        ' For each version, the options, configuration and install paths are switched to that year
        ' before any install or date check runs.
        For Each iVersion In mylist
            'set the selected Civil 3D version
            myVersionOptions = myAppOptions.GetVersionOptions(iVersion)
            myC3DConfig.SetVersion(iVersion)
            myC3DInit.SetAlternateVersionPath(iVersion, myVersionOptions.Civil3DPath, myVersionOptions.StormAndSanitaryPath)

            lsVersion.Clear()

            If myC3DInit.IsCivil3DInstalled Then 'then check for application online
                'get the web server statekit filedate
                With myWebServer
                    .SetVersionYear(myVersionOptions)
                    ' Checking for a local zip happens before the date download, so it counts even
                    ' when the download then fails.
                    RepairsAvailable = RepairsAvailable Or .LocalZipFilenameExists()
                    ' A non-empty result from the download ends MainStart at once, leaving in the
                    ' list view only the rows already added for earlier versions.
                    MainStart = .DownloadDateFile                        'read in the date file and compares to last downloaded date
                    If MainStart.Length > 0 Then
                        Exit Function
                    End If
                    ' dtDate is assigned only for installed versions, and the Select below tests
                    ' the not-installed case first, so IsUpToDate never sees a date left over from
                    ' an earlier version.
                    dtDate = .GetDate
                    sDate = "---"
                End With
            End If
            ' The first true case wins. For example, an installed version whose web date differs
            ' from the deployed one shows "Update Pending - " plus the date in the current
            ' culture's short format.
            Select Case True
                Case Not myC3DInit.IsCivil3DInstalled
                    sStatus = STATEKIT_STATUS_C3D_NOTINSTALLED
                    ' A False status keeps this version out of the list view entirely.
                    bStatus = False
                Case myC3DConfig.IsUpToDate(dtDate)
                    sStatus = STATEKIT_STATUS_UPTODATE
                    bStatus = True
                Case Else
                    sStatus = STATEKIT_STATUS_PENDING & " - " & dtDate.ToShortDateString   '"Update Pending" if the new web server has a date not equal to the deployed date
                    bStatus = True
            End Select

            ' Six columns are added in a fixed order (name, installed, initialized, status,
            ' deployed date, deployed version), and the list view receives them in that order.
            If bStatus Then
                lsVersion.Add("Civil 3D " & iVersion.ToString)
                lsVersion.Add(myC3DInit.IsCivil3DInstalled.ToString)
                lsVersion.Add(myC3DInit.IsCivil3DInitialized.ToString)
                lsVersion.Add(sStatus)
                lsVersion.Add(myC3DConfig.DeployedDate)
                lsVersion.Add(myC3DConfig.DeployedVersion)
                Using mydialogs As New clsFormDialogs
                    'update the list box of versions being processed
                    mydialogs.ListView_Item_Add(lsVersion, frmMain.lvCivil3DVersions, frmMain.lblMajor)
                End Using
            End If
        Next

    End Function

    'Closes the log files and closes any opened ini files
    Public Sub MainEnd()
        ' The error is swallowed because myLog is still Nothing when MainStart stopped at the temp
        ' folder step.
        Try
            myLog.CloseFile_ForWrite()
        Catch
        End Try
    End Sub

    'Gets the version id of the application (helper function for menus)

    Public Function VersionID() As String
        VersionID = " - Version: " & My.Application.Info.Version.ToString
    End Function

    Private Function CreateTempFolder() As String
        Try
            ' The path is TEMP\CompanyName\Title, so each run reuses the same folder.
            App_Temp_Path = Path.Combine(Environ("TEMP"), My.Application.Info.CompanyName & "\" & My.Application.Info.Title)
            ' An existing folder is emptied of its files rather than recreated, so leftovers from
            ' a previous run do not linger. Any exception's message is returned instead of being
            ' thrown.
            If Directory.Exists(App_Temp_Path) Then   'make sure all files are removed from the files and sub-folders
                Using fil As New clsFilesAndFolders
                    fil.DeleteFilesFromFolder(App_Temp_Path)
                End Using
            Else
                Directory.CreateDirectory(App_Temp_Path)
            End If
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Module
