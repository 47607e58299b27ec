''' <summary>
''' Holds the updater's configuration: one set of global options plus a VersionOptions record for
''' each supported Civil 3D year, kept in a dictionary keyed by year. ParseCommandLine finds an
''' optional INI path. Then either BuildDefaultDictionary fills fixed defaults, or
''' BuildDictionaryFromIni reads the INI and falls back to those defaults when the file is missing.
''' Both builders refill myVersionList and iniGlobal, select each year in myC3DInit and myC3DConfig,
''' fill the shared myAppParams buffer and store a copy per year. A build must run before
''' UpdateVersion or GetVersionOptions, or those calls find no dictionary.
''' </summary>
Public Class clsAppOptions

    'Constants for Ini Sections
    Const INI_SECTION As String = "C3D_YYYY_OPTIONS"
    ''' <summary>
    ''' INI section for settings shared by all years: silent mode, automatic start, the
    ''' comma-separated year list, the downloads and home folders, the what's-new URL and the apps
    ''' flag.
    ''' </summary>
    Const INI_SECTION_GLOBAL As String = "GLOBAL_OPTIONS"
    ''' <summary>
    ''' INI section that maps each year, used as the key name, to a Civil 3D version ID. For
    ''' example, key 2026 in this section supplies the ID for 2026.
    ''' </summary>
    Const INI_SECTION_VERSION As String = "C3D_VERSION_ID"
    ''' <summary>
    ''' INI section that maps each year, as a key name, to its Civil 3D registry folder. It is read
    ''' the same way as the version-ID section.
    ''' </summary>
    Const INI_SECTION_REGISTRY As String = "PROFILE_FOLDERS"

    ''' <summary>
    ''' The years to configure, cleared and refilled by each build method. Both build loops walk
    ''' this list. VersionList hands out this same object, so callers see later rebuilds, and any
    ''' change a caller makes alters the list used here.
    ''' </summary>
    Private myVersionList As New List(Of Integer)

    ''' <summary>
    ''' Global settings filled once per build. When an INI is read, each installed year copies its
    ''' silent-mode and automatic-start flags from here instead of reading its own section.
    ''' </summary>
    Public Structure GlobalOptions
        Dim UpdateInSilentMode As Boolean
        Public StartUpdateAutomatically As Boolean
        Public StartDownloadAutomatically As Boolean
        Dim AddDesktopIcon As Boolean
        Public SupportedVersions As String
        Public DownloadsFolder As String
        Public StateKitHomeFolder As String
        Public DefaultIniFile As String
        Public WhatsNewURL As String        'The URL which points to the "Update what's new" page
        Public HelpURL As String            'The URL which points to the "Update Help" page
        Public StateKit_HasApps As Boolean
    End Structure
    ''' <summary>
    ''' Holds whatever the last build method set. Because it is a structure, GlobalSettings returns
    ''' a copy, and a caller changing that copy does not change this field.
    ''' </summary>
    Private iniGlobal As GlobalOptions

    ''' <summary>
    ''' One record per year: install and initialization state, update flags, script names, download
    ''' and deploy locations, and the executable paths used to detect the install.
    ''' </summary>
    Public Structure VersionOptions
        Public VersionYear As Integer       'Civil 3D Version
        Public IsCivil3DInstalled As Boolean
        Public IsCivil3DInitialized As Boolean
        Public IsStormAndSanitaryInstalled As Boolean
        Public IsUpdatePending As Boolean   'Indicates the there are updates ready to install
        Public Update As Boolean            'Flag to indicate if this version is updated
        Public ClearC3DInitialization As Boolean
        Public ForceUpdate As Boolean       'Overwrite files
        Public UpdateInSilentMode As Boolean
        Public StartUpdateAutomatically As Boolean
        Public AddDesktopIcon As Boolean
        Public UpdateGroupPolicy As Boolean 'Update the Group Policy Registry Settings
        Public ScriptToRunBeforeUpdate As String
        Public ScriptToRunAfterUpdate As String
        Public ScriptToRunBeforeDownload As String
        Public ScriptToRunAfterDownload As String
        Public StateKitProfileName As String
        Public StateKit_SourceZIP As String
        Public StateKit_DateFile As String
        Public StateKit_DateFile_Deployed As String
        Public StateKit_DateFile_Download As String
        Public StateKitFolder_Download As String
        Public StateKitIni_Download As String
        Public StateKitIni_Deployed As String
        Public RegistryTextFile_Download As String
        Public Civil3DVersionID As String
        Public Civil3DRegistryFolder As String
        Public Civil3D_Shortcut As String
        Public Downloaded_Standards_Source As String
        Public Civil3DPath As String        'Path to the Civil 3D Executable
        Public StormAndSanitaryPath As String
        ''' <summary>
        ''' Only the default build assigns this. It sets the string "01/01/1900", which converts to
        ''' 1 January 1900 whether read month-first or day-first.
        ''' </summary>
        Public NewestUpdateDate As Date     'Date from the date file
    End Structure
    ''' <summary>
    ''' Scratch buffer reused for every year in both build loops. VersionOptions is a value type, so
    ''' adding it to the dictionary stores a copy, and the next year's assignments leave earlier
    ''' entries untouched.
    ''' </summary>
    Private myAppParams As VersionOptions

    ''' <summary>
    ''' Keyed by VersionYear. It is Nothing until a build method runs, and each build replaces it
    ''' with a new, empty dictionary.
    ''' </summary>
    Private myAppDict As Dictionary(Of Integer, VersionOptions)

    '========================================
    ' Procedure:    ParseCommandLine
    ' Purpose:      See if there is a Command line option specifying an alternate Ini file
    ' Inputs:       None
    ' Outputs:      String/Indicates Ini file path
    '========================================
    Public Function ParseCommandLine() As String
        Dim strCommandLine As String
        ' Element 0 of GetCommandLineArgs is the program itself, so a count of 1 means no switches
        ' were given. The loop below still visits element 0 along with the real arguments.
        If System.Environment.GetCommandLineArgs.Count > 1 Then
            For Each strCommandLine In System.Environment.GetCommandLineArgs
                ' Select Case True runs the first Case whose test is True, so an argument
                ' containing both "-ini" and "-?" counts as an INI switch. The first argument that
                ' matches either test ends the search. Matching is by substring and ignores case,
                ' so "-INI=C:\cfg\site.ini" and "--ini=C:\cfg\site.ini" both return
                ' "C:\cfg\site.ini".
                Select Case True
                    Case InStr(strCommandLine, "-ini", CompareMethod.Text) > 0
                        ' The path is all that follows the first "="; without one no INI is named.
                        Return If(InStr(strCommandLine, "=") > 0, Mid(strCommandLine, InStr(strCommandLine, "=") + 1), "")
                    ' Help request: after the usage box, the caller gets Nothing. That differs
                    ' from the empty string returned when no INI is named, so callers can tell the
                    ' two apart.
                    Case InStr(strCommandLine, "-?", CompareMethod.Text) > 0
                        MsgBox(My.Application.Info.ProductName & " usage:" & vbCrLf &
                               "[-ini=<full path to parameter ini file>]Optional .ini file containing custom download and update settings")
                        Return Nothing
                End Select
            Next
        End If
        ' Reached when there are no arguments or none matched. It returns the same empty string as
        ' an -ini switch written without "=".
        Return ""
    End Function

    '========================================
    ' Procedure:    BuildDefaultDictionary
    ' Purpose:      Builds the dictionary with the default options
    '========================================
    Public Sub BuildDefaultDictionary()
        ' A fresh dictionary discards any earlier build, so calling either build method again
        ' starts over instead of adding a year twice.
        myAppDict = New Dictionary(Of Integer, VersionOptions)
        myLog.WriteLine("")
        myLog.WriteLine("-------------------------------------------------------------------------")
        myLog.WriteLine("Initializing Default Dictionary")
        ' Global defaults. DefaultIniFile and WhatsNewURL are emptied, and HelpURL points at the
        ' user's guide PDF in the program folder. HelpURL and WhatsNewURL are not logged here.
        With iniGlobal
            .DefaultIniFile = ""
            .UpdateInSilentMode = False
            myLog.WriteLine(vbTab & vbTab & ">>> UpdateInSilentMode = " & .UpdateInSilentMode.ToString)
            .StartUpdateAutomatically = False
            myLog.WriteLine(vbTab & vbTab & ">>> StartUpdateAutomatically = " & .StartUpdateAutomatically.ToString)
            .AddDesktopIcon = True
            myLog.WriteLine(vbTab & vbTab & ">>> AddDesktopIcon = " & .AddDesktopIcon.ToString)
            .SupportedVersions = "2026"
            myLog.WriteLine(vbTab & vbTab & ">>> SupportedVersions = " & .SupportedVersions.ToString)
            .DownloadsFolder = "C:\DalnoLio\Downloads"
            myLog.WriteLine(vbTab & vbTab & ">>> DownloadsFolder = " & .DownloadsFolder.ToString)
            .StateKitHomeFolder = "C:\DalnoLio\Stnd"
            myLog.WriteLine(vbTab & vbTab & ">>> StateKitHomeFolder = " & .StateKitHomeFolder.ToString)
            .HelpURL = IO.Path.Combine(My.Application.Info.DirectoryPath, "Update DalnoLio C3D - User's Guide.pdf")
            .WhatsNewURL = ""
            .StateKit_HasApps = True
            myLog.WriteLine(vbTab & vbTab & ">>> StateKit_HasApps = " & .StateKit_HasApps.ToString)
        End With

        myVersionList.Clear()
        ' The string converts implicitly to the Integer 2026. The default build configures only
        ' this one year, matching the SupportedVersions text set above.
        myVersionList.Add("2026")

        For Each C3DVersion As Integer In myVersionList
            myLog.WriteLine(vbTab & "-> Dictionary for: " & C3DVersion.ToString)
            ' The year is selected in myC3DInit, with the Other profile, and in myC3DConfig before
            ' any of myC3DInit's install properties are read below. This way the flags are only
            ' read after this year has been chosen.
            myC3DInit.SetVersionDefault(C3DVersion, clsCivil3D_Initalization.Civil3DProfile.Other)
            myC3DConfig.SetVersion(C3DVersion)
            With myAppParams
                .VersionYear = C3DVersion
                .NewestUpdateDate = "01/01/1900"
                .IsCivil3DInstalled = myC3DInit.IsCivil3DInstalled
                .IsUpdatePending = False
                .IsCivil3DInitialized = myC3DInit.IsCivil3DInitialized
                .IsStormAndSanitaryInstalled = myC3DInit.IsStormAndSanitaryInstalled
                ' By default, updating is on exactly when Civil 3D was found installed for this
                ' year.
                .Update = .IsCivil3DInstalled
                .AddDesktopIcon = True
                .ClearC3DInitialization = False
                .ForceUpdate = False
                .UpdateInSilentMode = False
                .StartUpdateAutomatically = False

                .UpdateGroupPolicy = False

                .ScriptToRunAfterUpdate = ""
                .ScriptToRunBeforeUpdate = ""
                .ScriptToRunAfterDownload = ""
                .ScriptToRunBeforeDownload = ""

                ' The URLs, profile name, bundle INI paths, version ID and registry folder are
                ' fixed values regardless of C3DVersion. Only the download folder name, the date
                ' file names and the two executable paths include the year.
                .StateKit_SourceZIP = "http://standards.example/Content/doc/c3d-64bit/Stnd/2026/WisDOTC3D2026.zip"
                .StateKit_DateFile = "http://standards.example/Content/doc/c3d-64bit/Stnd/2026/update2026.txt"
                .StateKitProfileName = "2026wisdot"
                .StateKitFolder_Download = "DalnoLio_" & C3DVersion.ToString
                .StateKitIni_Download = "Stnd\C3D2026_Local\C3D_bundle\Wi25.1.bundle\Res\deploywiconfig.ini"
                .StateKitIni_Deployed = "C:\ProgramData\Autodesk\ApplicationPlugins\Wi25.1.bundle\Res\deploywiconfig.ini"
                .Downloaded_Standards_Source = "Stnd"

                ' Example: "...\Res\deploywiconfig.ini" with 2026 gives
                ' "deploywiconfig_2026_Date.txt". The deployed copy sits beside the deployed INI
                ' in its Res folder, and the downloaded copy sits in App_Temp_Path.
                Dim strDateFilename As String = IO.Path.GetFileNameWithoutExtension(.StateKitIni_Deployed) & "_" & C3DVersion.ToString & "_Date.txt"
                .StateKit_DateFile_Deployed = IO.Path.Combine(IO.Path.GetDirectoryName(.StateKitIni_Deployed), strDateFilename)

                .StateKit_DateFile_Download = IO.Path.Combine(App_Temp_Path, strDateFilename)
                .RegistryTextFile_Download = ""

                .Civil3DVersionID = "R25.1"
                .Civil3DRegistryFolder = "ACAD-9100:409"
                .Civil3D_Shortcut = ""

                .Civil3DPath = DefaultCivil3DPath(C3DVersion)
                .StormAndSanitaryPath = DefaultStormAndSanitaryPath(C3DVersion)

                ' Add throws if the year is already a key. With the single default year, this
                ' cannot happen within one build.
                myAppDict.Add(C3DVersion, myAppParams)
                myLog.WriteLine("")
            End With
        Next
        myLog.WriteLine("Default Dictionary Initialized")
        myLog.WriteLine("-------------------------------------------------------------------------")
    End Sub

    '========================================
    ' Procedure:    BuildDictionaryFromIni
    ' Purpose:      Creates the dictionary based on the specified Ini file
    ' Inputs:       String/iniFilename
    ' Outputs:      None
    '========================================
    Public Sub BuildDictionaryFromIni(iniFilename As String)

        ' The dictionary is created before the file check. The missing-file branch then calls
        ' BuildDefaultDictionary, which creates yet another dictionary, so that result is exactly
        ' the default build.
        myAppDict = New Dictionary(Of Integer, VersionOptions)
        myLog.WriteLine("")
        myLog.WriteLine("Initializing Dictionary from ini file")
        myLog.WriteLine(vbTab & "-> " & iniFilename)
        If Not System.IO.File.Exists(iniFilename) Then
            myLog.WriteLine("!!!!!!!!!!!!!!!!!!!!!!!")
            myLog.WriteLine("Ini file not found")
            myLog.WriteLine("Default dictionary will be used")
            myLog.WriteLine("!!!!!!!!!!!!!!!!!!!!!!!")
            myLog.WriteLine("")
            BuildDefaultDictionary()
            Exit Sub
        Else
            ' Using disposes the INI reader after all years are read. Each lookup passes the file
            ' name, a section, a key and a fallback value.
            Using myIniFile As New clsIniFile
                Dim strSection As String = INI_SECTION_GLOBAL, intVersion As Integer

                myLog.WriteLine(vbTab & "-> Global Settings")
                With iniGlobal
                    .DefaultIniFile = iniFilename
                    ' The looked-up value is converted implicitly to Boolean. Text such as "True",
                    ' "false" or a number converts; text like "yes" raises an InvalidCastException
                    ' and stops the build.
                    .UpdateInSilentMode = myIniFile.GetINIString(iniFilename, strSection, "UpdateInSilentMode", "False")
                    myLog.WriteLine(vbTab & vbTab & ">>> UpdateInSilentMode = " & .UpdateInSilentMode.ToString)
                    .StartUpdateAutomatically = myIniFile.GetINIString(iniFilename, strSection, "StartUpdateAutomatically", "False")
                    myLog.WriteLine(vbTab & vbTab & ">>> StartUpdateAutomatically = " & .StartUpdateAutomatically.ToString)
                    .AddDesktopIcon = myIniFile.GetINIString(iniFilename, strSection, "AddDesktopIcon", "True")
                    myLog.WriteLine(vbTab & vbTab & ">>> AddDesktopIcon = " & .AddDesktopIcon.ToString)
                    .SupportedVersions = myIniFile.GetINIString(iniFilename, strSection, "SupportedVersions", "2026")
                    myLog.WriteLine(vbTab & vbTab & ">>> SupportedVersions = " & .SupportedVersions.ToString)
                    ' Example: "2024, 2026" splits into "2024" and " 2026". Trim drops the space,
                    ' and each piece converts implicitly to an Integer as it enters the list. An
                    ' empty or non-numeric piece, such as one left by a trailing comma, throws
                    ' here. A year listed twice fails later at myAppDict.Add.
                    Dim arrSourceVersions() As String = Split(.SupportedVersions, ",")
                    myVersionList.Clear()
                    For I As Integer = LBound(arrSourceVersions) To UBound(arrSourceVersions)
                        myVersionList.Add(Trim(arrSourceVersions(I)))
                    Next
                    .DownloadsFolder = myIniFile.GetINIString(iniFilename, strSection, "DownloadsFolder", "C:\DalnoLio\Downloads")
                    myLog.WriteLine(vbTab & vbTab & ">>> DownloadsFolder = " & .DownloadsFolder.ToString)
                    .StateKitHomeFolder = myIniFile.GetINIString(iniFilename, strSection, "StateKitHomeFolder", "C:\DalnoLio\Stnd")
                    myLog.WriteLine(vbTab & vbTab & ">>> StateKitHomeFolder = " & .StateKitHomeFolder.ToString)
                    .WhatsNewURL = myIniFile.GetINIString(iniFilename, strSection, "WhatsNewURL", "")
                    myLog.WriteLine(vbTab & vbTab & ">>> WhatsNewURL = " & .WhatsNewURL)
                    ' HelpURL is never read from the INI; it is set to the guide PDF in the
                    ' program folder, as in the default build.
                    .HelpURL = IO.Path.Combine(My.Application.Info.DirectoryPath, "Update DalnoLio C3D - User's Guide.pdf")
                    myLog.WriteLine(vbTab & vbTab & ">>> HelpURL = " & .HelpURL)
                    ' The fallback here is the Boolean True rather than the string used for the
                    ' other Boolean keys.
                    .StateKit_HasApps = myIniFile.GetINIString(iniFilename, strSection, "StateKit_HasApps", True)
                    myLog.WriteLine(vbTab & vbTab & ">>> StateKit_HasApps = " & .StateKit_HasApps.ToString)
                End With

                myLog.WriteLine("")
                For Each intVersion In myVersionList
                    myLog.WriteLine(vbTab & "-> " & intVersion.ToString)
                    ' Here the year is selected with the Imperial profile, where the default build
                    ' uses Other.
                    myC3DInit.SetVersionDefault(intVersion, clsCivil3D_Initalization.Civil3DProfile.Imperial)
                    myC3DConfig.SetVersion(intVersion)
                    ' Example: year 2025 reads its per-version keys from section
                    ' "C3D_2025_OPTIONS".
                    strSection = Replace(INI_SECTION, "YYYY", intVersion.ToString)
                    With myAppParams
                        .VersionYear = intVersion
                        .IsUpdatePending = False

                        'Civil 3D Path
                        .Civil3DPath = myIniFile.GetINIString(iniFilename, strSection, "Civil3DPath", DefaultCivil3DPath(intVersion))
                        myLog.WriteLine(vbTab & vbTab & ">>> Civil 3D Path = " & .Civil3DPath)

                        'Storm and Sanitary Path
                        .StormAndSanitaryPath = myIniFile.GetINIString(iniFilename, strSection, "StormAndSanitaryPath", DefaultStormAndSanitaryPath(intVersion))
                        myLog.WriteLine(vbTab & vbTab & ">>> Storm and Sanitary Path = " & .StormAndSanitaryPath)
                        ' The INI paths, or the standard install paths when the keys are absent,
                        ' are passed to myC3DInit before the install flags are read. The flags
                        ' therefore come after any custom location has been set.
                        myC3DInit.SetAlternateVersionPath(intVersion, .Civil3DPath, .StormAndSanitaryPath)

                        .IsCivil3DInstalled = myC3DInit.IsCivil3DInstalled
                        .IsCivil3DInitialized = myC3DInit.IsCivil3DInitialized
                        .IsStormAndSanitaryInstalled = myC3DInit.IsStormAndSanitaryInstalled
                        ' A year without Civil 3D still gets a dictionary entry with Update False.
                        ' None of its remaining keys are read from the INI.
                        If Not .IsCivil3DInstalled Then
                            .Update = False
                            myLog.WriteLine(vbTab & vbTab & ">>> Civil 3D " & .VersionYear.ToString & " is not installed")
                            myLog.WriteLine(vbTab & vbTab & "    Remaining values for this version will be ignored")
                        Else
                            ' For an installed year, updating is on unless the section sets Update
                            ' to False.
                            .Update = myIniFile.GetINIString(iniFilename, strSection, "Update", "True")
                            myLog.WriteLine(vbTab & vbTab & ">>> Update = " & .Update.ToString)
                            .AddDesktopIcon = myIniFile.GetINIString(iniFilename, strSection, "AddDesktopIcon", "True")
                            myLog.WriteLine(vbTab & vbTab & ">>> AddDesktopIcon = " & .AddDesktopIcon.ToString)

                            .ForceUpdate = myIniFile.GetINIString(iniFilename, strSection, "ForceUpdate", "False")
                            myLog.WriteLine(vbTab & vbTab & ">>> ForceUpdate = " & .ForceUpdate.ToString)
                            ' The per-version silent and automatic-start flags are not read from
                            ' the version section; they copy the global values read above.
                            .UpdateInSilentMode = iniGlobal.UpdateInSilentMode
                            myLog.WriteLine(vbTab & vbTab & ">>> UpdateInSilentMode = " & .UpdateInSilentMode.ToString)
                            .StartUpdateAutomatically = iniGlobal.StartUpdateAutomatically
                            myLog.WriteLine(vbTab & vbTab & ">>> StartUpdateAutomatically = " & .StartUpdateAutomatically.ToString)

                            .UpdateGroupPolicy = myIniFile.GetINIString(iniFilename, strSection, "UpdateGroupPolicy", "False")
                            myLog.WriteLine(vbTab & vbTab & ">>> UpdateGroupPolicy = " & .UpdateGroupPolicy.ToString)

                            'Script to run after download
                            .ScriptToRunAfterDownload = myIniFile.GetINIString(iniFilename, strSection, "ScriptToRunAfterDownload", "")
                            myLog.WriteLine(vbTab & vbTab & ">>> ScriptToRunAfterDownload = " & .ScriptToRunAfterDownload)

                            'Script to run before Download
                            .ScriptToRunBeforeDownload = myIniFile.GetINIString(iniFilename, strSection, "ScriptToRunBeforeDownload", "")
                            myLog.WriteLine(vbTab & vbTab & ">>> ScriptToRunBeforeDownload = " & .ScriptToRunBeforeDownload)

                            'Script to run after Update
                            .ScriptToRunAfterUpdate = myIniFile.GetINIString(iniFilename, strSection, "ScriptToRunAfterUpdate", "")
                            myLog.WriteLine(vbTab & vbTab & ">>> ScriptToRunAfterUpdate = " & .ScriptToRunAfterUpdate)

                            'Script to run before Update
                            .ScriptToRunBeforeUpdate = myIniFile.GetINIString(iniFilename, strSection, "ScriptToRunBeforeUpdate", "")
                            myLog.WriteLine(vbTab & vbTab & ">>> ScriptToRunBeforeUpdate = " & .ScriptToRunBeforeUpdate)

                            ' The INI key is "ProfileName", not the field name
                            ' StateKitProfileName.
                            .StateKitProfileName = myIniFile.GetINIString(iniFilename, strSection, "ProfileName", "2026wisdot")
                            myLog.WriteLine(vbTab & vbTab & ">>> StateKitProfileName = " & .StateKitProfileName)
                            .StateKit_SourceZIP = myIniFile.GetINIString(iniFilename, strSection, "StateKit_SourceZIP", "http://standards.example/Content/doc/c3d-64bit/Stnd/2026/WisDOTC3D2026.zip")
                            ' Within this method, only the source ZIP, the date file URL and the
                            ' deployed INI path pass through ExpandEnvironmentVariable. The other
                            ' path keys are used exactly as written.
                            Using myWinShortCuts As New clsWindowsShortcuts
                                .StateKit_SourceZIP = myWinShortCuts.ExpandEnvironmentVariable(.StateKit_SourceZIP)
                            End Using
                            myLog.WriteLine(vbTab & vbTab & ">>> StateKit_SourceZIP = " & .StateKit_SourceZIP)

                            .StateKit_DateFile = myIniFile.GetINIString(iniFilename, strSection, "StateKit_DateFile", "http://standards.example/Content/doc/c3d-64bit/Stnd/2026/update2026.txt")
                            Using myWinShortCuts As New clsWindowsShortcuts
                                .StateKit_DateFile = myWinShortCuts.ExpandEnvironmentVariable(.StateKit_DateFile)
                            End Using
                            myLog.WriteLine(vbTab & vbTab & ">>> StateKit_DateFile = " & .StateKit_DateFile)

                            'Redirect for Downloaded Standards files
                            .StateKitFolder_Download = myIniFile.GetINIString(iniFilename, strSection, "StateKitFolder_Download", "DalnoLio_" & intVersion.ToString)
                            myLog.WriteLine(vbTab & vbTab & ">>> StateKitFolder_Download = " & .StateKitFolder_Download)
                            ' The fallback is a relative path; no folder is combined with it here.
                            .StateKitIni_Download = myIniFile.GetINIString(iniFilename, strSection, "StateKitIni_Download", "Stnd\C3D2026_Local\C3D_bundle\Wi25.1.bundle\Res\deploywiconfig.ini")
                            myLog.WriteLine(vbTab & vbTab & ">>> StateKitIni_Download = " & .StateKitIni_Download)
                            .StateKitIni_Deployed = myIniFile.GetINIString(iniFilename, strSection, "StateKitIni_Deployed", "C:\ProgramData\Autodesk\ApplicationPlugins\Wi25.1.bundle\Res\deploywiconfig.ini")
                            Using myWinShortCuts As New clsWindowsShortcuts
                                .StateKitIni_Deployed = myWinShortCuts.ExpandEnvironmentVariable(.StateKitIni_Deployed)
                            End Using
                            myLog.WriteLine(vbTab & vbTab & ">>> StateKitIni_Deployed = " & .StateKitIni_Deployed)

                            ' The names come from the deployed INI path after expansion, so a
                            ' custom StateKitIni_Deployed renames both date files. Example:
                            ' "C:\X\cfg.ini" with 2025 gives "C:\X\cfg_2025_Date.txt" and
                            ' App_Temp_Path plus "cfg_2025_Date.txt".
                            Dim strDateFilename As String = IO.Path.GetFileNameWithoutExtension(.StateKitIni_Deployed) & "_" & intVersion.ToString & "_Date.txt"
                            .StateKit_DateFile_Deployed = IO.Path.Combine(IO.Path.GetDirectoryName(.StateKitIni_Deployed), strDateFilename)
                            .StateKit_DateFile_Download = IO.Path.Combine(App_Temp_Path, strDateFilename)
                            myLog.WriteLine(vbTab & vbTab & ">>> StateKit_DateFile_Download = " & .StateKit_DateFile_Download)
                            myLog.WriteLine(vbTab & vbTab & ">>> StateKit_DateFile_Deployed = " & .StateKit_DateFile_Deployed)
                            .Downloaded_Standards_Source = myIniFile.GetINIString(iniFilename, strSection, "Downloaded_Standards_Source", "Stnd")
                            myLog.WriteLine(vbTab & vbTab & ">>> Downloaded_Standards_Source = " & .Downloaded_Standards_Source)

                            .RegistryTextFile_Download = myIniFile.GetINIString(iniFilename, strSection, "RegistryTextFile_Download", "")
                            myLog.WriteLine(vbTab & vbTab & ">>> RegistryTextFile_Download = " & .RegistryTextFile_Download)

                            ' The version ID and registry folder come from shared sections keyed
                            ' by year, not from the version's own section. For example, key 2026
                            ' in the version-ID section, with "R25.1" and "ACAD-9100:409" as
                            ' fallbacks.
                            .Civil3DVersionID = myIniFile.GetINIString(iniFilename, INI_SECTION_VERSION, intVersion.ToString, "R25.1")
                            myLog.WriteLine(vbTab & vbTab & ">>> Civil 3D Version ID = " & .Civil3DVersionID)
                            .Civil3DRegistryFolder = myIniFile.GetINIString(iniFilename, INI_SECTION_REGISTRY, intVersion.ToString, "ACAD-9100:409")
                            myLog.WriteLine(vbTab & vbTab & ">>> Civil 3D Registry Folder = " & .Civil3DRegistryFolder)
                            .Civil3D_Shortcut = myIniFile.GetINIString(iniFilename, strSection, "Civil3D_Shortcut", "")  'Shortcut to Civil 3D
                            myLog.WriteLine(vbTab & vbTab & ">>> Civil3D_Shortcut = " & .Civil3D_Shortcut)

                        End If
                        ' Every listed year gets an entry, installed or not. A duplicate year
                        ' throws here, and the build stops.
                        myAppDict.Add(intVersion, myAppParams)
                        myLog.WriteLine("")
                    End With
                Next
            End Using
        End If
        myLog.WriteLine("Dictionary Initialized")
        myLog.WriteLine("-------------------------------------------------------------------------")
    End Sub

    ''' <summary>
    ''' Replaces the stored record for UpdatedOptions.VersionYear, or adds it if the year is new, so
    ''' a year outside VersionList can enter the dictionary. It returns an empty string on success.
    ''' On any exception, such as when no build has created the dictionary yet, it logs the error
    ''' and returns the message text.
    ''' </summary>
    Public Function UpdateVersion(UpdatedOptions As VersionOptions) As String
        Dim strMsg As String = ""
        Try
            If myAppDict.ContainsKey(UpdatedOptions.VersionYear) Then myAppDict.Remove(UpdatedOptions.VersionYear)
            myAppDict.Add(UpdatedOptions.VersionYear, UpdatedOptions)
            Return ""

        Catch ex As Exception
            strMsg = "Exception updating options for Civil 3D " & UpdatedOptions.VersionYear.ToString & vbCrLf & ex.Message
            myLog.WriteError(strMsg, "clsAppOptions", "UpdateVersion")
            Return strMsg
        End Try


    End Function
    ''' <summary>
    ''' Example: 2026 gives "C:\Program Files\Autodesk\AutoCAD 2026\acad.exe".
    ''' </summary>
    Private Function DefaultCivil3DPath(VersionYear As Integer) As String
        Return Replace("C:\Program Files\Autodesk\AutoCAD YYYY\acad.exe", "YYYY", VersionYear.ToString)
    End Function

    ''' <summary>
    ''' Example: 2026 gives "C:\Program Files (x86)\Autodesk\SSA 2026\StormSanitary.exe".
    ''' </summary>
    Private Function DefaultStormAndSanitaryPath(VersionYear As Integer) As String
        Return Replace("C:\Program Files (x86)\Autodesk\SSA YYYY\StormSanitary.exe", "YYYY", VersionYear.ToString)
    End Function

    ''' <summary>
    ''' An unknown year, or a call before any build, lands in the Catch and returns an empty record:
    ''' VersionYear 0, every flag False, strings Nothing and the default Date. Callers can detect
    ''' this by checking VersionYear.
    ''' </summary>
    Public Function GetVersionOptions(VersionYear As Integer) As VersionOptions
        Try
            Return myAppDict(VersionYear)
        Catch
            Return New VersionOptions()
        End Try
    End Function

    ''' <summary>
    ''' Returns a copy of the structure, so callers cannot change the stored global options through
    ''' it.
    ''' </summary>
    Public ReadOnly Property GlobalSettings() As GlobalOptions
        Get
            Return iniGlobal
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list, not a copy. The next build clears and refills it in place.
    ''' </summary>
    Public ReadOnly Property VersionList() As List(Of Integer)
        Get
            Return myVersionList
        End Get
    End Property

End Class
