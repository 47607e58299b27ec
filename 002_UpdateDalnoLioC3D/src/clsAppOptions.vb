''' <summary>
''' Application options, read from an ini file or set to defaults
''' </summary>
Public Class clsAppOptions

    ''' <summary>
    ''' Builds and holds the updater's option set: one GlobalOptions value plus one VersionOptions
    ''' entry per supported Civil 3D version year, keyed by year in a dictionary. ParseCommandLine
    ''' tells the caller whether an ini path was given, and the caller then runs either
    ''' BuildDictionaryFromIni or BuildDefaultDictionary; both rebuild the dictionary and the year
    ''' list from scratch. While building each year, the code first points myC3DInit and myC3DConfig
    ''' at that year and then copies their installation flags into the entry. After a build,
    ''' GetVersionOptions, UpdateVersion, GlobalSettings and VersionList read or replace the stored
    ''' values.
    ''' </summary>
    Const INI_SECTION As String = "C3D_YYYY_OPTIONS"
    Const INI_SECTION_GLOBAL As String = "GLOBAL_OPTIONS"
    Const INI_SECTION_VERSION As String = "C3D_VERSION_ID"
    Const INI_SECTION_REGISTRY As String = "PROFILE_FOLDERS"

    ''' <summary>
    ''' Filled only by the two Build methods, which clear it first. Its years are the keys of
    ''' myAppDict after a build.
    ''' </summary>
    Private myVersionList As New List(Of Integer)       'numeric list of available highway versions
    Private iniGlobal As GlobalOptions
    ''' <summary>
    ''' Working copy filled for one year at a time. VersionOptions is a Structure, so adding it to
    ''' myAppDict stores a copy, and later changes to this field do not reach entries already added.
    ''' </summary>
    Private myAppParams As VersionOptions
    ''' <summary>
    ''' Keyed by version year. Each Build method replaces it with a new instance, so it stays
    ''' Nothing until one of them has run.
    ''' </summary>
    Private myAppDict As Dictionary(Of Integer, VersionOptions)

    ''' <summary>
    ''' Reads command line for INI file source
    ''' supported command line: -ini="full path to ini filename"
    ''' </summary>
    ''' <returns>null string= command line error; "" = no ini file specified (use defaults)
    ''' otherwise absolute path to ini file</returns>
    Public Function ParseCommandLine() As String

        Const KeySwitch As String = "-"                         'Prefix for INI file
        Const KeyIni As String = "ini"                          'External ini file
        'is there a command line?
        If Environment.GetCommandLineArgs.Count > 1 Then
            ' GetCommandLineArgs includes the program path as element 0, so the loop checks it
            ' too. The first argument that matches a case decides the result, and the remaining
            ' arguments are ignored.
            For Each CmdLine As String In Environment.GetCommandLineArgs
                Select Case True
                    ' The match is a case-insensitive substring test. "-ini=C:\cfg\opt.ini"
                    ' returns "C:\cfg\opt.ini", "-INI=x.ini" returns "x.ini", and "-ini" with no
                    ' "=" returns "", which means defaults.
                    Case InStr(CmdLine, KeySwitch & KeyIni, CompareMethod.Text) > 0
                        'Filename of downloaded update
                        '>----------------------------
                        ' The path is all that follows the first "="; without one no INI is named.
                        Return If(InStr(CmdLine, "=") > 0, Mid(CmdLine, InStr(CmdLine, "=") + 1), "")
                    ' Select Case True tests the cases in order, so an argument is checked for
                    ' "-?" only after it has failed to match "-ini".
                    Case InStr(CmdLine, KeySwitch & "?", CompareMethod.Text) > 0
                        MsgBox(My.Application.Info.ProductName & " usage:" & vbCrLf &
                                "[-ini=<full path to parameter ini file>]" &
                                    "Optional .ini file containing custom download and update settings")

                        ' With VB's = operator, Nothing and "" compare as equal, so callers must
                        ' use Is Nothing to tell a usage request apart from the no-ini case.
                        Return Nothing
                    Case Else
                        'do nothing
                End Select
            Next
        End If
        'if no requested options, pass empty string
        Return ""

    End Function

    ''' <summary>
    ''' Defaults - used when no INI file is specified in command line
    ''' </summary>
    Public Sub BuildDefaultDictionary()

        Dim VersionYear As Integer

        ' A fresh dictionary drops every entry from an earlier build or UpdateVersion call.
        myAppDict = New Dictionary(Of Integer, VersionOptions)

        myLog.WriteLine("")
        myLog.WriteLine("-------------------------------------------------------------------------")
        myLog.WriteLine("Initializing Default Dictionary")

        ' These are the same fallback values BuildDictionaryFromIni uses when a global key is
        ' missing, except that DefaultIniFile is "" here, which shows that no ini was read.
        With iniGlobal
            .DefaultIniFile = ""
            .UpdateInSilentMode = False
            myLog.WriteLine(vbTab & vbTab & ">>> UpdateInSilentMode = " & .UpdateInSilentMode.ToString)

            .StartUpdateAutomatically = False
            myLog.WriteLine(vbTab & vbTab & ">>> StartUpdateAutomatically = " & .StartUpdateAutomatically.ToString)

            .AddDesktopIcon = True
            myLog.WriteLine(vbTab & vbTab & ">>> AddDesktopIcon = " & .AddDesktopIcon.ToString)

            ' The list of years built below comes from DEFAULT_VERSION, not from this text, so the
            ' two values are set independently.
            .SupportedVersions = "2026"
            myLog.WriteLine(vbTab & vbTab & ">>> SupportedVersions = " & .SupportedVersions.ToString)

            .DownloadsFolder = "C:\DalnoLio\Downloads"
            myLog.WriteLine(vbTab & vbTab & ">>> DownloadsFolder = " & .DownloadsFolder.ToString)

            .StateKitHomeFolder = "C:\DalnoLio\Stnd"
            myLog.WriteLine(vbTab & vbTab & ">>> StateKitHomeFolder = " & .StateKitHomeFolder.ToString)

            ' The help file is looked for next to the executable.
            .HelpURL = IO.Path.Combine(My.Application.Info.DirectoryPath, "Update DalnoLio C3D - User's Guide.pdf")
            .WhatsNewURL = ""
            .StateKit_HasApps = True
            myLog.WriteLine(vbTab & vbTab & ">>> StateKit_HasApps = " & .StateKit_HasApps.ToString)

        End With

        ' The default build always contains exactly one year.
        myVersionList.Clear()
        myVersionList.Add(CInt(DEFAULT_VERSION))

        For Each VersionYear In myVersionList
            myLog.WriteLine(vbTab & "-> Dictionary for: " & VersionYear.ToString)

            'initialize Civil 3D versions
            myC3DInit.SetVersionDefault(VersionYear, clsCivil3D_Initalization.Civil3DProfile.Other)

            ' Both calls come before the flags are read from myC3DInit, so the flags reflect the
            ' year set here.
            myC3DConfig.SetVersion(VersionYear)

            With myAppParams

                ' myAppParams is not reset before this block, so every field the entry needs is
                ' assigned explicitly in it.
                .VersionYear = VersionYear

                .NewestUpdateDate = CDate(DATE_MIN)
                .IsCivil3DInstalled = myC3DInit.IsCivil3DInstalled
                .IsUpdatePending = False

                .IsCivil3DInitialized = myC3DInit.IsCivil3DInitialized
                .IsStormAndSanitaryInstalled = myC3DInit.IsStormAndSanitaryInstalled
                ' Only a year whose Civil 3D is detected as installed is marked for update by
                ' default.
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

                .StateKit_SourceZIP = "https://standards.example/Content/doc/c3d-64bit/Stnd/MDU/WisDOTC3D2026.zip"
                .StateKitProfileName = "2026wisdot"

                .StateKitFolder_Download = "DalnoLio_" & VersionYear.ToString

                .StateKitIni_Download = "Stnd\C3D2026_Local\C3D2026_bundle\Wi25.1.bundle\Res\deploywiconfig.ini"
                Using mylink As New clsWindowsShortcuts
                    .StateKit_DateFile = mylink.ExpandEnvironmentVariable("https://standards.example/Content/doc/c3d-64bit/Stnd/MDU/update2026.txt")
                    .StateKitIni_Deployed = mylink.ExpandEnvironmentVariable("%AppData%\Autodesk\ApplicationPlugins\Wi25.1.bundle\Res\deploywiconfig.ini")
                End Using

                .Downloaded_Standards_Source = "Stnd"
                ' The name is derived from the deployed ini. For "...\Res\deploywiconfig.ini" and
                ' year 2026 it is "deploywiconfig_2026_Date.txt", stored both beside that ini and
                ' in App_Temp_Path.
                Dim IniFilename As String = IO.Path.GetFileNameWithoutExtension(.StateKitIni_Deployed) & "_" & VersionYear.ToString & "_Date.txt"
                .StateKit_DateFile_Deployed = IO.Path.Combine(IO.Path.GetDirectoryName(.StateKitIni_Deployed), IniFilename)
                .StateKit_DateFile_Download = IO.Path.Combine(App_Temp_Path, IniFilename)
                .RegistryTextFile_Download = ""
                .Civil3DVersionID = "R25.1"
                .Civil3DRegistryFolder = "ACAD-9100:409"

                .Civil3D_Shortcut = ""

                ' For 2026 these give "C:\Program Files\Autodesk\AutoCAD 2026\acad.exe" and
                ' "C:\Program Files (x86)\Autodesk\SSA 2026\StormSanitary.exe".
                .Civil3DPath = DefaultCivil3DPath(VersionYear)
                .StormAndSanitaryPath = DefaultStormAndSanitaryPath(VersionYear)

            End With

            ' Dictionary.Add throws if the year is already a key. With a one-year list this cannot
            ' happen here.
            myAppDict.Add(VersionYear, myAppParams)
            myLog.WriteLine("")

        Next VersionYear
        myLog.WriteLine("Default Dictionary Initialized")
        myLog.WriteLine("-------------------------------------------------------------------------")

    End Sub

    Public Sub BuildDictionaryFromIni(ByVal iniFilename As String)


        Dim VersionYear As Integer          'for looping

        myAppDict = New Dictionary(Of Integer, VersionOptions)

        myLog.WriteLine("")
        myLog.WriteLine("Initializing Dictionary from ini file")
        myLog.WriteLine(vbTab & "-> " & iniFilename)

        ' A missing file does not raise an error. It silently falls back to the default build,
        ' which also resets the global options and the year list.
        If IO.File.Exists(iniFilename) = False Then
            myLog.WriteLine("!!!!!!!!!!!!!!!!!!!!!!!")
            myLog.WriteLine("Ini file not found")
            myLog.WriteLine("Default dictionary will be used")
            myLog.WriteLine("!!!!!!!!!!!!!!!!!!!!!!!")
            myLog.WriteLine("")
            BuildDefaultDictionary()
            Exit Sub
        End If


        Using myIniFile As New clsIniFile
            Dim iniFileSection As String        'defined section for various C3D versions

            ' Global keys come from [GLOBAL_OPTIONS]. Per-year keys come later from
            ' [C3D_YYYY_OPTIONS] with the year substituted.
            iniFileSection = INI_SECTION_GLOBAL

            myLog.WriteLine(vbTab & "-> Global Settings")

            With iniGlobal

                .DefaultIniFile = iniFilename
                ' CType from String to Boolean accepts "True"/"False" in any case and also numeric
                ' text ("0" gives False, other numbers give True). Any other text throws, and
                ' nothing in this method catches it.
                .UpdateInSilentMode = CType(myIniFile.GetINIString(iniFilename, iniFileSection, "UpdateInSilentMode", "False"), Boolean)
                myLog.WriteLine(vbTab & vbTab & ">>> UpdateInSilentMode = " & .UpdateInSilentMode.ToString)

                .StartUpdateAutomatically = CType(myIniFile.GetINIString(iniFilename, iniFileSection, "StartUpdateAutomatically", "False"), Boolean)
                myLog.WriteLine(vbTab & vbTab & ">>> StartUpdateAutomatically = " & .StartUpdateAutomatically.ToString)

                .AddDesktopIcon = CType(myIniFile.GetINIString(iniFilename, iniFileSection, "AddDesktopIcon", "True"), Boolean)
                myLog.WriteLine(vbTab & vbTab & ">>> AddDesktopIcon = " & .AddDesktopIcon.ToString)

                .SupportedVersions = myIniFile.GetINIString(iniFilename, iniFileSection, "SupportedVersions", "2026")
                myLog.WriteLine(vbTab & vbTab & ">>> SupportedVersions = " & .SupportedVersions.ToString)

                ' For example, "2025, 2026" splits into "2025" and " 2026", which are trimmed and
                ' become the years 2025 and 2026, in ini order.
                Dim myversions() As String = Split(.SupportedVersions, ",")

                myVersionList.Clear()
                ' VersionYear serves here as an array index and is reused as a year in the loop
                ' below. An empty or non-numeric entry such as "2026," makes CType throw. A
                ' repeated year makes the later myAppDict.Add throw.
                For VersionYear = LBound(myversions) To UBound(myversions)
                    myVersionList.Add(CType(Trim(myversions(VersionYear)), Integer))
                Next VersionYear

                .DownloadsFolder = myIniFile.GetINIString(iniFilename, iniFileSection, "DownloadsFolder", "C:\DalnoLio\Downloads")
                myLog.WriteLine(vbTab & vbTab & ">>> DownloadsFolder = " & .DownloadsFolder.ToString)

                .StateKitHomeFolder = myIniFile.GetINIString(iniFilename, iniFileSection, "StateKitHomeFolder", "C:\DalnoLio\Stnd")
                myLog.WriteLine(vbTab & vbTab & ">>> StateKitHomeFolder = " & .StateKitHomeFolder.ToString)

                .WhatsNewURL = myIniFile.GetINIString(iniFilename, iniFileSection, "WhatsNewURL", "")
                myLog.WriteLine(vbTab & vbTab & ">>> WhatsNewURL = " & .WhatsNewURL)

                .HelpURL = myIniFile.GetINIString(iniFilename, iniFileSection, "HelpFile", "Update DalnoLio C3D - User's Guide.pdf")
                myLog.WriteLine(vbTab & vbTab & ">>> HelpURL = " & .HelpURL)

                .StateKit_HasApps = CType(myIniFile.GetINIString(iniFilename, iniFileSection, "StateKit_HasApps", True), Boolean)
                myLog.WriteLine(vbTab & vbTab & ">>> StateKit_HasApps = " & .StateKit_HasApps.ToString)

            End With

            myLog.WriteLine("")

            ' Entries are added in the order of SupportedVersions. Each year gets its own section
            ' and its own myC3DInit and myC3DConfig setup.
            For Each VersionYear In myVersionList

                myLog.WriteLine(vbTab & "-> " & VersionYear.ToString)
                ' Each version starts empty, so none keeps the values of the version before it.
                myAppParams = New VersionOptions

                'initialize Civil 3D versions
                myC3DInit.SetVersionDefault(VersionYear, clsCivil3D_Initalization.Civil3DProfile.Imperial)

                myC3DConfig.SetVersion(VersionYear)
                ' For 2026, "C3D_YYYY_OPTIONS" becomes "C3D_2026_OPTIONS".
                iniFileSection = Replace(INI_SECTION, "YYYY", VersionYear.ToString)


                With myAppParams

                    .VersionYear = VersionYear
                    .IsUpdatePending = False

                    ' If the ini does not set these paths, they fall back to the standard install
                    ' locations built by the two Default path functions.
                    .Civil3DPath = myIniFile.GetINIString(iniFilename, iniFileSection, "Civil3DPath", DefaultCivil3DPath(VersionYear))
                    myLog.WriteLine(vbTab & vbTab & ">>> Civil 3D Path = " & .Civil3DPath)

                    .StormAndSanitaryPath = myIniFile.GetINIString(iniFilename, iniFileSection, "StormAndSanitaryPath", DefaultStormAndSanitaryPath(VersionYear))
                    myLog.WriteLine(vbTab & vbTab & ">>> Storm and Sanitary Path = " & .StormAndSanitaryPath)

                    ' The ini paths are handed to myC3DInit before the flags are read, so the
                    ' installed and initialized flags below follow any custom executable
                    ' locations.
                    myC3DInit.SetAlternateVersionPath(VersionYear, .Civil3DPath, .StormAndSanitaryPath)

                    .IsCivil3DInstalled = myC3DInit.IsCivil3DInstalled
                    .IsCivil3DInitialized = myC3DInit.IsCivil3DInitialized
                    .IsStormAndSanitaryInstalled = myC3DInit.IsStormAndSanitaryInstalled
                    ' For a version that is not installed, every field after this point keeps its
                    ' New VersionOptions value: False for flags, Nothing for strings. Callers must
                    ' not expect paths or URLs for it.
                    If Not .IsCivil3DInstalled Then
                        .Update = False
                        myLog.WriteLine(vbTab & vbTab & ">>> Civil 3D " & .VersionYear.ToString & " is not installed")
                        myLog.WriteLine(vbTab & vbTab & "    Remaining values for this version will be ignored")
                    Else

                        .Update = CType(myIniFile.GetINIString(iniFilename, iniFileSection, "Update", "True"), Boolean)
                        myLog.WriteLine(vbTab & vbTab & ">>> Update = " & .Update.ToString)

                        .AddDesktopIcon = CType(myIniFile.GetINIString(iniFilename, iniFileSection, "AddDesktopIcon", "True"), Boolean)
                        myLog.WriteLine(vbTab & vbTab & ">>> AddDesktopIcon = " & .AddDesktopIcon.ToString)

                        .ForceUpdate = CType(myIniFile.GetINIString(iniFilename, iniFileSection, "ForceUpdate", "False"), Boolean)
                        myLog.WriteLine(vbTab & vbTab & ">>> ForceUpdate = " & .ForceUpdate.ToString)

                        ' These two settings are copied from the global values, not read per
                        ' version, so the ini controls them only once, in [GLOBAL_OPTIONS].
                        .UpdateInSilentMode = iniGlobal.UpdateInSilentMode
                        myLog.WriteLine(vbTab & vbTab & ">>> UpdateInSilentMode = " & .UpdateInSilentMode.ToString)

                        .StartUpdateAutomatically = iniGlobal.StartUpdateAutomatically
                        myLog.WriteLine(vbTab & vbTab & ">>> StartUpdateAutomatically = " & .StartUpdateAutomatically.ToString)

                        .UpdateGroupPolicy = CType(myIniFile.GetINIString(iniFilename, iniFileSection, "UpdateGroupPolicy", "False"), Boolean)
                        myLog.WriteLine(vbTab & vbTab & ">>> UpdateGroupPolicy = " & .UpdateGroupPolicy.ToString)

                        .ScriptToRunAfterDownload = myIniFile.GetINIString(iniFilename, iniFileSection, "ScriptToRunAfterDownload", "")
                        myLog.WriteLine(vbTab & vbTab & ">>> ScriptToRunAfterDownload = " & .ScriptToRunAfterDownload)

                        .ScriptToRunBeforeDownload = myIniFile.GetINIString(iniFilename, iniFileSection, "ScriptToRunBeforeDownload", "")
                        myLog.WriteLine(vbTab & vbTab & ">>> ScriptToRunBeforeDownload = " & .ScriptToRunBeforeDownload)

                        .ScriptToRunAfterUpdate = myIniFile.GetINIString(iniFilename, iniFileSection, "ScriptToRunAfterUpdate", "")
                        myLog.WriteLine(vbTab & vbTab & ">>> ScriptToRunAfterUpdate = " & .ScriptToRunAfterUpdate)

                        .ScriptToRunBeforeUpdate = myIniFile.GetINIString(iniFilename, iniFileSection, "ScriptToRunBeforeUpdate", "")
                        myLog.WriteLine(vbTab & vbTab & ">>> ScriptToRunBeforeUpdate = " & .ScriptToRunBeforeUpdate)

                        .StateKitProfileName = myIniFile.GetINIString(iniFilename, iniFileSection, "ProfileName", "2026wisdot")
                        myLog.WriteLine(vbTab & vbTab & ">>> StateKitProfileName = " & .StateKitProfileName)

                        .StateKit_SourceZIP = myIniFile.GetINIString(iniFilename, iniFileSection, "StateKit_SourceZIP", "https://standards.example/Content/doc/c3d-64bit/Stnd/MDU/WisDOTC3D2026.zip")

                        Using mylink As New clsWindowsShortcuts
                            ' The URL read from the ini, or its default, goes through
                            ' ExpandEnvironmentVariable before it is logged and stored.
                            ' StateKit_DateFile and StateKitIni_Deployed below are handled the
                            ' same way.
                            .StateKit_SourceZIP = mylink.ExpandEnvironmentVariable(.StateKit_SourceZIP)
                        End Using
                        myLog.WriteLine(vbTab & vbTab & ">>> StateKit_SourceZIP = " & .StateKit_SourceZIP)

                        .StateKit_DateFile = myIniFile.GetINIString(iniFilename, iniFileSection, "StateKit_DateFile", "https://standards.example/Content/doc/c3d-64bit/Stnd/MDU/update2026.txt")

                        Using mylink As New clsWindowsShortcuts
                            .StateKit_DateFile = mylink.ExpandEnvironmentVariable(.StateKit_DateFile)
                        End Using
                        myLog.WriteLine(vbTab & vbTab & ">>> StateKit_DateFile = " & .StateKit_DateFile)

                        .StateKitFolder_Download = myIniFile.GetINIString(iniFilename, iniFileSection, "StateKitFolder_Download", "DalnoLio_" & VersionYear.ToString)
                        myLog.WriteLine(vbTab & vbTab & ">>> StateKitFolder_Download = " & .StateKitFolder_Download)

                        .StateKitIni_Download = myIniFile.GetINIString(iniFilename, iniFileSection, "StateKitIni_Download", "Stnd\C3D2026_Local\C3D2026_bundle\Wi25.1.bundle\Res\deploywiconfig.ini")
                        myLog.WriteLine(vbTab & vbTab & ">>> StateKitIni_Download = " & .StateKitIni_Download)

                        .StateKitIni_Deployed = myIniFile.GetINIString(iniFilename, iniFileSection, "StateKitIni_Deployed", "%AppData%\Autodesk\ApplicationPlugins\Wi25.1.bundle\Res\deploywiconfig.ini")

                        Using mylink As New clsWindowsShortcuts
                            .StateKitIni_Deployed = mylink.ExpandEnvironmentVariable(.StateKitIni_Deployed)
                        End Using
                        myLog.WriteLine(vbTab & vbTab & ">>> StateKitIni_Deployed = " & .StateKitIni_Deployed)

                        ' The date file name uses the expanded deployed ini path, so a custom
                        ' StateKitIni_Deployed also moves and renames both date files. See the
                        ' default build for a worked example.
                        Dim DateFilename As String = IO.Path.GetFileNameWithoutExtension(.StateKitIni_Deployed) & "_" & VersionYear.ToString & "_Date.txt"
                        .StateKit_DateFile_Deployed = IO.Path.Combine(IO.Path.GetDirectoryName(.StateKitIni_Deployed), DateFilename)
                        .StateKit_DateFile_Download = IO.Path.Combine(App_Temp_Path, DateFilename)

                        myLog.WriteLine(vbTab & vbTab & ">>> StateKit_DateFile_Download = " & .StateKit_DateFile_Download)
                        myLog.WriteLine(vbTab & vbTab & ">>> StateKit_DateFile_Deployed = " & .StateKit_DateFile_Deployed)

                        .Downloaded_Standards_Source = myIniFile.GetINIString(iniFilename, iniFileSection, "Downloaded_Standards_Source", "Stnd")
                        myLog.WriteLine(vbTab & vbTab & ">>> Downloaded_Standards_Source = " & .Downloaded_Standards_Source)

                        .RegistryTextFile_Download = myIniFile.GetINIString(iniFilename, iniFileSection, "RegistryTextFile_Download", "")
                        myLog.WriteLine(vbTab & vbTab & ">>> RegistryTextFile_Download = " & .RegistryTextFile_Download)

                        '****************************************
                        'from PROFILE_FOLDERS
                        .Civil3DVersionID = myIniFile.GetINIString(iniFilename, INI_SECTION_VERSION, VersionYear.ToString, "R25.1")
                        myLog.WriteLine(vbTab & vbTab & ">>> Civil 3D Version ID = " & .Civil3DVersionID)
                        ' These two lookups use other sections with the year itself as the key. A
                        ' line "2026=ACAD-9100:409" in [PROFILE_FOLDERS] supplies the folder for
                        ' 2026.
                        .Civil3DRegistryFolder = myIniFile.GetINIString(iniFilename, INI_SECTION_REGISTRY, VersionYear.ToString, "ACAD-9100:409")
                        myLog.WriteLine(vbTab & vbTab & ">>> Civil 3D Registry Folder = " & .Civil3DRegistryFolder)

                        '----
                        .Civil3D_Shortcut = myIniFile.GetINIString(iniFilename, iniFileSection, "Civil3D_Shortcut", "")
                        myLog.WriteLine(vbTab & vbTab & ">>> Civil3D_Shortcut = " & .Civil3D_Shortcut)

                    End If

                End With    'myAppParams
                'add to dictionary
                myAppDict.Add(VersionYear, myAppParams)
                myLog.WriteLine("")
            Next VersionYear
        End Using
        myLog.WriteLine("Dictionary Initialized")
        myLog.WriteLine("-------------------------------------------------------------------------")

    End Sub

    ''' <summary>
    ''' Updates Dictionary Entry for specified version
    ''' </summary>
    ''' <param name="UpdatedOptions">New version options ( after update ini GUI )</param>
    ''' <returns>"" if no error; message if error</returns>
    Public Function UpdateVersion(ByVal UpdatedOptions As VersionOptions) As String

        Dim ErrMsg As String = ""

        Try
            ' Removing then adding replaces an existing year in place. A year not present yet is
            ' simply added, so this can also extend the dictionary.
            If myAppDict.ContainsKey(UpdatedOptions.VersionYear) Then
                myAppDict.Remove(UpdatedOptions.VersionYear)
            End If
            myAppDict.Add(UpdatedOptions.VersionYear, UpdatedOptions)

            Return ""

        Catch ex As Exception
            ' The catch also covers the case where neither Build method has run, because myAppDict
            ' is then Nothing. The message is logged and returned, not thrown.
            ErrMsg = "Exception updating options for Civil 3D " &
                UpdatedOptions.VersionYear.ToString & vbCrLf & ex.Message
            myLog.WriteError(ErrMsg, "clsAppOptions", "UpdateVersion")

            Return ErrMsg
        End Try

    End Function

    Private Function DefaultCivil3DPath(ByVal VersionYear As Integer) As String

        ' Only the literal "YYYY" is replaced. Year 2025 gives "C:\Program Files\Autodesk\AutoCAD
        ' 2025\acad.exe".
        Return Replace("C:\Program Files\Autodesk\AutoCAD YYYY\acad.exe", "YYYY", VersionYear.ToString)

    End Function

    Private Function DefaultStormAndSanitaryPath(ByVal VersionYear As Integer) As String
        ' Year 2025 gives "C:\Program Files (x86)\Autodesk\SSA 2025\StormSanitary.exe".
        Return Replace("C:\Program Files (x86)\Autodesk\SSA YYYY\StormSanitary.exe", "YYYY", VersionYear.ToString)
    End Function

    ''' <param name="VersionYear">Civil 3D version year</param>
    ''' <returns>Shallow copy of the version options</returns>
    ''' <remarks>Returns copy of structure; not a reference</remarks>
    Public Function GetVersionOptions(ByVal VersionYear As Integer) As VersionOptions
        Try
            ' Item throws for a year that is not a key, or when no build has run. The catch turns
            ' both cases into the return below.
            Return myAppDict.Item(VersionYear)
        Catch
            ' For a Structure, Nothing is a default instance: VersionYear is 0, every flag is
            ' False and every string is Nothing. A VersionYear of 0 therefore marks a missing
            ' year.
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' infused with global parameters from ini file
    ''' Only includes values not version-specific
    ''' </summary>
    Public ReadOnly Property GlobalSettings As GlobalOptions
        Get
            ' GlobalOptions is a Structure, so callers receive a copy, and changing it does not
            ' alter the stored settings.
            Return iniGlobal
        End Get
    End Property

    ''' <summary>
    ''' List of year numbers of supported C3d Versions
    ''' Includes installed and not installed versions 
    ''' </summary>
    ''' <remarks>Modifying list does not change 
    '''     info in AppOptions dictionary</remarks>
    Public ReadOnly Property VersionList As List(Of Integer)
        Get
            ' This returns the live list held in myVersionList. Changes made through it persist
            ' until the next Build call clears it.
            Return myVersionList
        End Get
    End Property

    ''' <summary>
    ''' Values not version-specific
    ''' </summary>
    Public Structure GlobalOptions
        Dim UpdateInSilentMode As Boolean                   'include update log in UpdateSettings
        Dim StartUpdateAutomatically As Boolean             'include in UpdateSettings
        Dim StartDownloadAutomatically As Boolean           'download files automatically
        Dim AddDesktopIcon As Boolean                       'add updater icon to desktop
        Dim SupportedVersions As String                     'comma-delimited String
        Dim DownloadsFolder As String                       'download updates here
        Dim StateKitHomeFolder As String                    'Home folder where updated Stnd folder Is located
        Dim DefaultIniFile As String                        'full path name to default ini file
        Dim WhatsNewURL As String                           'Launch webpage here explaining WHY updates are needed
        Dim HelpURL As String                               'Help file
        Dim StateKit_HasApps As Boolean                     'includes Apps folder = True(Default)
    End Structure

    ''' <summary>
    ''' No default values; always store all values used with c3d version
    ''' </summary>
    Public Structure VersionOptions
        Dim VersionYear As Integer

        ''' <summary>
        ''' These four flags are copies taken from myC3DInit at build time and are not refreshed
        ''' afterwards.
        ''' </summary>
        Dim IsCivil3DInstalled As Boolean
        Dim IsCivil3DInitialized As Boolean
        Dim IsStormAndSanitaryInstalled As Boolean
        Dim IsUpdatePending As Boolean

        Dim Update As Boolean
        ''' <summary>
        ''' BuildDefaultDictionary sets this to False. BuildDictionaryFromIni never reads it, so it
        ''' keeps the structure default, False.
        ''' </summary>
        Dim ClearC3DInitialization As Boolean               'If true, C3D registry values are cleared before
        'update of Support Files search path
        Dim ForceUpdate As Boolean                          'if true, when clicking Update, will
        'download and update regardless of AutoCAD state
        Dim UpdateInSilentMode As Boolean                   'include update log in UpdateSettings
        Dim StartUpdateAutomatically As Boolean             'include in UpdateSettings
        Dim AddDesktopIcon As Boolean                       'create icon for standards update
        Dim UpdateGroupPolicy As Boolean                    'If true, grouppolicy is updated before installing Support Files search path
        Dim ScriptToRunBeforeUpdate As String               'if not nullstring execute before Update of a version year
        Dim ScriptToRunAfterUpdate As String                'if not nullstring execute after Update of a version year
        Dim ScriptToRunBeforeDownload As String             'if not nullstring execute before Download of a version year
        Dim ScriptToRunAfterDownload As String              'if not nullstring execute after Download of a version year

        Dim StateKitProfileName As String                   '"2026wisdot"
        Dim StateKit_SourceZIP As String                    'URL of standards zip
        Dim StateKit_DateFile As String                     'URL of update date file
        ''' <summary>
        ''' The Deployed and Download date file paths are derived from StateKitIni_Deployed and
        ''' App_Temp_Path. Neither is read from the ini.
        ''' </summary>
        Dim StateKit_DateFile_Deployed As String            '%appdata%(roaming)\Autodesk\ApplicationPlugins\Wi25.1.bundle\Res\deploywiconfig_YYYY_Date.txt
        Dim StateKit_DateFile_Download As String            'temp folder\deploywiconfig_YYYY_Date.txt
        Dim StateKitFolder_Download As String               'DalnoLio_YYYY
        Dim StateKitIni_Download As String                  'Stnd\C3D2026_Local\C3D2026_bundle\Wi25.1.bundle\Res\deploywiconfig.ini
        Dim StateKitIni_Deployed As String                  '%appdata%(roaming)\Autodesk\ApplicationPlugins\Wi25.1.bundle\Res\deploywiconfig.ini
        Dim RegistryTextFile_Download As String


        Dim Civil3DVersionID As String                      'Applies to Civil 3D 2018+ only: Used to link registry settings.
        'R25.1 is current release of 2025
        Dim Civil3DRegistryFolder As String                 'Civil 3D R25.1 = "ACAD-9100:409" default
        Dim Civil3D_Shortcut As String                      'path to Civil 3D shortcut
        Dim Downloaded_Standards_Source As String           '"Stnd"
        Dim Civil3DPath As String                           'path to acad.exe
        Dim StormAndSanitaryPath As String                  'path to Storm and Sanitary executable
        Dim NewestUpdateDate As Date                        'not currently used
    End Structure

End Class
