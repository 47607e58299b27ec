Imports System.IO

Public Class clsCivil3D_Configuration
    Implements IDisposable

#Region " Constants "
    ''' <summary>
    ''' Template for the per-user profiles folder. SetVersion puts the version year in place of YYYY
    ''' and then expands %APPDATA%, so 2024 gives ...\C3D 2024\enu\Support\Profiles\ under the
    ''' roaming application data folder.
    ''' </summary>
    Private Const PROFILE_PATH As String = "%APPDATA%\Autodesk\C3D YYYY\enu\Support\Profiles\"
    ''' <summary>
    ''' Template for the HKCU profiles key. SetVersion fills RRRR with the version options'
    ''' Civil3DVersionID and AAAA with Civil3DRegistryFolder, and appends &lt;&lt;profile
    ''' name&gt;&gt; when a profile is configured.
    ''' </summary>
    Private Const PROFILE_REGISTRY_PATH As String = "SOFTWARE\Autodesk\AutoCAD\RRRR\AAAA\Profiles\"
#End Region

#Region " Structures "
    ''' <summary>
    ''' Values read from one kit ini and its date file. ClearIniParameters gives the empty state.
    ''' ConfigurationExists becomes True only when LoadIniParameters reads the ini without an
    ''' exception.
    ''' </summary>
    Structure IniParameters
        ''' <summary>
        ''' DATE_MIN from clsDateFunctions marks an unknown date. IsUpToDate and DeployedDate treat
        ''' that value as unset.
        ''' </summary>
        Public LastUpdateInstalled As DateTime
        ''' <summary>
        ''' LoadIniParameters sets this to "----" on a successful load. IsVersionUptoDate and
        ''' DeployedVersion read it.
        ''' </summary>
        Public StateKitVersion As String
        Public RegistrySettings As String
        ''' <summary>
        ''' Always the downloads folder combined with the version's kit download folder, for the
        ''' deployed ini as well as the downloaded one.
        ''' </summary>
        Public UpdatePath As String
        ''' <summary>
        ''' File name, relative to the download kit folder, of a list file whose entries
        ''' PerformUpdate and RemoveStateKit delete before copying or removing sections.
        ''' </summary>
        Public FileRemoveList As String
        ''' <summary>
        ''' SetVersion fills this and the deployed name after a successful load, passing each
        ''' through IniOrTxt.
        ''' </summary>
        Public IniFilenameDownload As String
        Public IniFilenameDepolyed As String
        Public DateFilename As String
        Public ConfigurationExists As Boolean
    End Structure

    ''' <summary>
    ''' Copy sections of one ini. SectionNames keeps the CONFIGURATION order that install and
    ''' removal walk, and SectionDict gives each section's settings by name. After a good load Count
    ''' equals the dictionary size; for a missing or failed ini Count is 0 and both collections are
    ''' Nothing.
    ''' </summary>
    Structure ConfigurationSectionData
        Public Count As Integer
        Public SectionNames As List(Of String)
        Public SectionDict As Dictionary(Of String, ConfigUpdatePath)
    End Structure

    ''' <summary>
    ''' One copy rule taken from a named ini section. ClearFirst, CreateFolder and Overwrite default
    ''' to true when their keys are absent.
    ''' </summary>
    Structure ConfigUpdatePath
        Public SectionName As String
        Public SourcePath As String
        Public TargetPath As String
        Public CreateFolder As Boolean
        Public Overwrite As Boolean
        Public ClearFirst As Boolean
        ''' <summary>
        ''' Source resolved against the download folder, or against its standards subfolder when one
        ''' is configured. Install copies from here.
        ''' </summary>
        Public SourceFullPath As String
    End Structure

    ''' <summary>
    ''' Paths worked out by SetVersion for the selected year. An entry is an empty string when the
    ''' matching version option is absent.
    ''' </summary>
    Structure Civil3DConfiguration
        Public VersionYear As Integer
        ''' <summary>
        ''' Downloads folder plus the version's kit download folder.
        ''' </summary>
        Public DownloadPath As String
        Public IniPathDownload As String
        Public IniPathDeployed As String
        Public DateFileDownload As String
        Public DateFileDeployed As String
        ''' <summary>
        ''' Registry key of the configured profile, ending in a &lt;&lt;name&gt;&gt; segment, or
        ''' empty when no profile name is configured.
        ''' </summary>
        Public ProfileRegistryPath As String
        Public ProfileUserPath As String
        ''' <summary>
        ''' True when the downloaded ini loaded, so a repair has something to reinstall from.
        ''' </summary>
        Public isRepairable As Boolean
    End Structure
#End Region

#Region " New and Set Version "
    ''' <summary>
    ''' Starts with cleared parameters, so the date and status queries report the unset state until
    ''' SetVersion runs.
    ''' </summary>
    Public Sub New()
        Me.CurrentVersionProfile = ""
        Me.myIniParamsDeployed = ClearIniParameters()
        Me.myIniParamsDownload = ClearIniParameters()
    End Sub

    ''' <summary>
    ''' Rebuilds all per-version state in a fixed order: paths first, then both ini parameter sets,
    ''' then both section lists. Each load reads the paths written before it, so the steps cannot be
    ''' reordered. Every call replaces the previous version's paths and parameters, and the calling
    ''' action methods rely on this.
    ''' </summary>
    Public Sub SetVersion(ByVal VersionYear As Integer)
        myVersionOptions = myAppOptions.GetVersionOptions(VersionYear)
        Me.CurrentVersionProfile = Replace(PROFILE_PATH, "YYYY", VersionYear.ToString())

        With Me.myC3DConfig
            .VersionYear = VersionYear

            ' With no download ini configured, both download paths stay empty, so IsDownloaded
            ' reports false and LoadDownloadIni finds no file.
            If IsNothing(myVersionOptions.StateKitIni_Download) Then
                .IniPathDownload = ""
                .DownloadPath = ""
            Else
                ' Relative option values are rooted in the global downloads folder.
                .DownloadPath = System.IO.Path.Combine(myGlobalOptions.DownloadsFolder, myVersionOptions.StateKitFolder_Download)
                .IniPathDownload = System.IO.Path.Combine(.DownloadPath, myVersionOptions.StateKitIni_Download)
            End If

            If IsNothing(myVersionOptions.StateKitIni_Deployed) Then
                .IniPathDeployed = ""
            Else
                .IniPathDeployed = myVersionOptions.StateKitIni_Deployed
            End If
            ' Empty names pass through IniOrTxt unchanged. Otherwise the .txt spelling is used
            ' when only that file exists.
            .IniPathDownload = IniOrTxt(.IniPathDownload)
            .IniPathDeployed = IniOrTxt(.IniPathDeployed)

            If IsNothing(myVersionOptions.StateKit_DateFile_Download) Then
                .DateFileDownload = ""
            Else
                .DateFileDownload = myVersionOptions.StateKit_DateFile_Download
            End If

            If IsNothing(myVersionOptions.StateKit_DateFile_Deployed) Then
                .DateFileDeployed = ""
            Else
                .DateFileDeployed = myVersionOptions.StateKit_DateFile_Deployed
            End If

            ' The two placeholders are replaced one after the other in the same string.
            .ProfileRegistryPath = Replace(PROFILE_REGISTRY_PATH, "RRRR", myVersionOptions.Civil3DVersionID)
            .ProfileRegistryPath = Replace(.ProfileRegistryPath, "AAAA", myVersionOptions.Civil3DRegistryFolder)
            .ProfileUserPath = Me.CurrentVersionProfile
            ' The profiles folder is expanded once here and also kept in CurrentVersionProfile,
            ' which IsProfileInstalled combines with a profile name.
            Using myShortcuts As New clsWindowsShortcuts
                .ProfileUserPath = myShortcuts.ExpandEnvironmentVariable(.ProfileUserPath)
            End Using
            Me.CurrentVersionProfile = .ProfileUserPath

            ' With a profile name N, the registry path gains a final <<N>> segment and the user
            ' path gains an N subfolder. Without one, both are cleared, so the Length checks in
            ' RemoveRegistryProfile skip them.
            If Not IsNothing(myVersionOptions.StateKitProfileName) Then
                .ProfileRegistryPath = .ProfileRegistryPath & "<<" & myVersionOptions.StateKitProfileName & ">>"
                .ProfileUserPath = System.IO.Path.Combine(.ProfileUserPath, myVersionOptions.StateKitProfileName)
            Else
                .ProfileRegistryPath = ""
                .ProfileUserPath = ""
            End If

            ' Each call clears and refills its parameter set from the ini and date file paths
            ' built above.
            LoadDeployedIni()
            LoadDownloadIni()

            If Me.myIniParamsDownload.ConfigurationExists Then
                ' The download ini is looked up inside UpdatePath, that is the downloads folder
                ' plus the kit download folder.
                Me.myIniParamsDownload.IniFilenameDownload = System.IO.Path.Combine(myIniParamsDownload.UpdatePath, myVersionOptions.StateKitIni_Download)
                Me.myIniParamsDownload.IniFilenameDepolyed = myVersionOptions.StateKitIni_Deployed
                Me.myIniParamsDownload.IniFilenameDownload = IniOrTxt(myIniParamsDownload.IniFilenameDownload)
                Me.myIniParamsDownload.IniFilenameDepolyed = IniOrTxt(myIniParamsDownload.IniFilenameDepolyed)
                Me.myConfigSectionsDownload = LoadIniSections(Me.myIniParamsDownload.IniFilenameDownload, Me.myIniParamsDownload.UpdatePath)
            End If
            If Me.myIniParamsDeployed.ConfigurationExists Then
                Me.myIniParamsDeployed.IniFilenameDownload = System.IO.Path.Combine(myIniParamsDeployed.UpdatePath, myVersionOptions.StateKitIni_Download)
                Me.myIniParamsDeployed.IniFilenameDepolyed = myVersionOptions.StateKitIni_Deployed
                Me.myIniParamsDeployed.IniFilenameDownload = IniOrTxt(myIniParamsDeployed.IniFilenameDownload)
                Me.myIniParamsDeployed.IniFilenameDepolyed = IniOrTxt(myIniParamsDeployed.IniFilenameDepolyed)
                ' Deployed sections come from the deployed ini, with their sources resolved
                ' against the download folder's UpdatePath.
                Me.myConfigSectionsDeployed = LoadIniSections(Me.myIniParamsDeployed.IniFilenameDepolyed, myIniParamsDownload.UpdatePath)
            End If

            ' Repair is offered only when a downloaded configuration exists to copy from.
            Me.myC3DConfig.isRepairable = Me.myIniParamsDownload.ConfigurationExists
        End With
    End Sub

    ''' <summary>
    ''' Chooses between the .ini and .txt spellings of a file. The given name wins if it exists;
    ''' otherwise the other extension is tried and kept only if that file exists. For example,
    ''' C:\Kit\setup.ini missing with C:\Kit\setup.txt present returns the .txt path, and with
    ''' neither present the original name comes back. Other extensions are returned unchanged.
    ''' </summary>
    Private Function IniOrTxt(ByVal Filename As String) As String
        Dim strResult As String = Filename
        ' An empty name returns before any Path call, so GetDirectoryName never sees it.
        If strResult.Length = 0 Then
            Return strResult
        ElseIf System.IO.File.Exists(strResult) Then
            Return strResult
        End If
        Dim strExt As String = LCase(System.IO.Path.GetExtension(strResult))
        strResult = System.IO.Path.GetFileNameWithoutExtension(strResult)
        Select Case True
            Case strExt = ".ini"
                strResult = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Filename), strResult & ".txt")
            Case strExt = ".txt"
                strResult = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Filename), strResult & ".ini")
            Case Else
                strResult = Filename
        End Select
        If Not System.IO.File.Exists(strResult) Then strResult = Filename
        Return strResult
    End Function

#End Region

#Region " Public Class Private Data "
    ''' <summary>
    ''' Expanded profiles folder of the current version, without a profile name. It is empty until
    ''' SetVersion runs.
    ''' </summary>
    Private CurrentVersionProfile As String
    Private myIniParamsDeployed As IniParameters
    Private myIniParamsDownload As IniParameters
    ''' <summary>
    ''' Deployed sections, walked by RemoveStateKitFiles.
    ''' </summary>
    Private myConfigSectionsDeployed As ConfigurationSectionData
    ''' <summary>
    ''' Downloaded sections, walked by UpdatesCopy.
    ''' </summary>
    Private myConfigSectionsDownload As ConfigurationSectionData
    Private myC3DConfig As Civil3DConfiguration
#End Region

#Region " Public Properties "
    ''' <summary>
    ''' Returns the flag that SetVersion set from the download ini load.
    ''' </summary>
    Public Function IsRepairable() As Boolean
        Return myC3DConfig.isRepairable
    End Function

    ''' <summary>
    ''' Checks the resolved download ini path. An empty path reports false.
    ''' </summary>
    Public Function IsDownloaded() As Boolean
        Return System.IO.File.Exists(myC3DConfig.IniPathDownload)
    End Function

    Public Function IsInstalled() As Boolean
        Return System.IO.File.Exists(myC3DConfig.IniPathDeployed)
    End Function

    ''' <summary>
    ''' Looks for a fixed settings file in the per-user application plug-ins folder after expanding
    ''' %AppData%.
    ''' </summary>
    Public Function IsDefaultInstalled() As Boolean
        Dim strPath As String
        Using ShortcutFunc As New clsWindowsShortcuts
            strPath = ShortcutFunc.ExpandEnvironmentVariable("%AppData%\Autodesk\ApplicationPlugins\Wi25.1.bundle\Res\deploywiconfig.ini")
            strPath = Replace(strPath, "2026", myC3DConfig.VersionYear.ToString)
            Return System.IO.File.Exists(strPath)
        End Using
    End Function

    ''' <summary>
    ''' True only when the downloaded and deployed dates match and are set. Both at DATE_MIN, as
    ''' after a failed or missing load, gives false. Two equal real dates give true. Any mismatch
    ''' gives false.
    ''' </summary>
    Public Function IsUpToDate() As Boolean
        Using myDate As New clsDateFunctions
            If myDate.AreDatesEqual(myIniParamsDownload.LastUpdateInstalled, myIniParamsDeployed.LastUpdateInstalled) Then
                If myDate.AreDatesEqual(myIniParamsDownload.LastUpdateInstalled, CDate(clsDateFunctions.DATE_MIN)) Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If
        End Using
    End Function

    ''' <summary>
    ''' Compares a date supplied by the caller with the deployed date through AreDatesEqual. Unlike
    ''' the overload above, there is no unset-date check.
    ''' </summary>
    Public Function IsUpToDate(ByVal WebDate As Date) As Boolean
        Using myDate As New clsDateFunctions
            If myDate.AreDatesEqual(WebDate, myIniParamsDeployed.LastUpdateInstalled) Then
                Return True
            Else
                Return False
            End If
        End Using
    End Function

    ''' <summary>
    ''' Needs an exact StrComp match. After a load the deployed version holds "----", and with
    ''' nothing deployed it holds an empty string.
    ''' </summary>
    Public Function IsVersionUptoDate(ByVal WebVersion As String) As Boolean
        Return StrComp(WebVersion, myIniParamsDeployed.StateKitVersion) = 0
    End Function

    ''' <summary>
    ''' A profile counts as installed when its Profile.aws exists under the current version's
    ''' profiles folder. Before SetVersion the folder is empty and the check uses a relative path.
    ''' </summary>
    Public Function IsProfileInstalled(ProfileName As String) As Boolean
        Return System.IO.File.Exists(System.IO.Path.Combine(System.IO.Path.Combine(CurrentVersionProfile, ProfileName), "Profile.aws"))
    End Function

    ''' <summary>
    ''' Short date string of the deployed date, or an empty string when that date is still DATE_MIN.
    ''' </summary>
    Public ReadOnly Property DeployedDate As String
        Get
            Using myDate As New clsDateFunctions
                If myDate.AreDatesEqual(myIniParamsDeployed.LastUpdateInstalled, CDate(clsDateFunctions.DATE_MIN)) Then
                    Return ""
                Else
                    Return myIniParamsDeployed.LastUpdateInstalled.ToShortDateString
                End If
            End Using
        End Get
    End Property
    Public ReadOnly Property DeployedVersion As String
        Get
            Return myIniParamsDeployed.StateKitVersion
        End Get
    End Property

    ''' <summary>
    ''' Reloads download parameters from the paths SetVersion built. The section list is not
    ''' reloaded here.
    ''' </summary>
    Public Function LoadDownloadIni() As IniParameters
        Me.myIniParamsDownload = LoadIniParameters(myC3DConfig.IniPathDownload, myC3DConfig.DateFileDownload)
        Return Me.myIniParamsDownload
    End Function

    ''' <summary>
    ''' Reloads deployed parameters the same way, leaving the deployed section list as it is.
    ''' </summary>
    Public Function LoadDeployedIni() As IniParameters
        Me.myIniParamsDeployed = LoadIniParameters(myC3DConfig.IniPathDeployed, myC3DConfig.DateFileDeployed)
        Return Me.myIniParamsDeployed
    End Function

    ''' <summary>
    ''' The setter replaces the stored parameters directly. The next SetVersion call overwrites them
    ''' again.
    ''' </summary>
    Public Property IniParameters_Download() As IniParameters
        Get
            Return myIniParamsDownload
        End Get
        Set(ByVal value As IniParameters)
            myIniParamsDownload = value
        End Set
    End Property

    Public Property IniParameters_Deployed() As IniParameters
        Get
            Return myIniParamsDeployed
        End Get
        Set(ByVal value As IniParameters)
            myIniParamsDeployed = value
        End Set
    End Property

#End Region

#Region " Private Properties "
    ''' <summary>
    ''' Returns only the first line of the date file. A missing file, or a read that fails, returns
    ''' an empty string; a failure is also logged.
    ''' </summary>
    Private Function GetDateFromFile(ByVal dateFileName As String) As String
        myLog.WriteLine(vbTab & "-> Reading date file: " & dateFileName)
        Dim reader As IO.StreamReader
        Dim strDate As String = ""
        If System.IO.File.Exists(dateFileName) Then
            Try
                reader = New IO.StreamReader(dateFileName)
                strDate = reader.ReadLine
                myLog.WriteLine(vbTab & "Value -> " & strDate)
                reader.Close()
            Catch ex As Exception
                myLog.WriteError(ex.Message, "", "GetDate")
            End Try
        End If
        Return strDate
    End Function

    ''' <summary>
    ''' Builds parameters for one ini. Cleared values come back when neither the ini nor its .txt
    ''' twin exists. Otherwise the remove list and registry file names come from the ini and the
    ''' date from the date file. An exception leaves ConfigurationExists False, but fields set
    ''' before it remain.
    ''' </summary>
    Private Function LoadIniParameters(ByVal iniFileName As String, ByVal dateFileName As String) As IniParameters
        Dim Params As IniParameters = ClearIniParameters()
        iniFileName = IniOrTxt(iniFileName)
        If Not System.IO.File.Exists(iniFileName) Then Return Params
        Try
            Using myIni = New clsIniFile
                Dim strDate As String = GetDateFromFile(dateFileName)
                Params.StateKitVersion = "----"
                Params.UpdatePath = System.IO.Path.Combine(myGlobalOptions.DownloadsFolder, myVersionOptions.StateKitFolder_Download)
                ' Both names come from the File key of their own section, with an empty default.
                Params.FileRemoveList = myIni.GetINIString(iniFileName, "FILE_REMOVE_LIST", "File", "")
                Params.RegistrySettings = myIni.GetINIString(iniFileName, "REGISTRY_SETTINGS", "File", "")
                Using myDateFunctions As New clsDateFunctions
                    ' The date text decides the outcome. Empty text, or text starting with "00",
                    ' uses GetAlternateDate on the ini. Anything else goes through CDate, and a
                    ' parse failure also falls back to the alternate date.
                    Select Case True
                        Case Len(Trim(strDate)) = 0
                            Params.LastUpdateInstalled = myDateFunctions.GetAlternateDate(iniFileName)
                        Case Left(Trim(strDate), 2) = "00"
                            Params.LastUpdateInstalled = myDateFunctions.GetAlternateDate(iniFileName)
                        Case Else
                            Try
                                Params.LastUpdateInstalled = CDate(strDate)
                            Catch
                                Params.LastUpdateInstalled = myDateFunctions.GetAlternateDate(iniFileName)
                            End Try
                    End Select
                End Using
            End Using
            Params.ConfigurationExists = True
        Catch ex As Exception
            Params.ConfigurationExists = False
        End Try
        Return Params
    End Function
    ''' <summary>
    ''' Returns the empty state. The date starts at DATE_MIN, which the date checks read as unset.
    ''' </summary>
    Private Function ClearIniParameters() As IniParameters
        Dim myParameters As New IniParameters
        With myParameters
            .LastUpdateInstalled = CDate(clsDateFunctions.DATE_MIN)
            .StateKitVersion = ""
            .UpdatePath = ""
            .FileRemoveList = ""
            .RegistrySettings = ""
            .IniFilenameDepolyed = ""
            .IniFilenameDownload = ""
            .ConfigurationExists = False
            .DateFilename = ""
        End With
        Return myParameters
    End Function

    ''' <summary>
    ''' Reads SECTIONS from CONFIGURATION and then keys 1 to N, each naming a section whose keys
    ''' become one ConfigUpdatePath. Blank entries are skipped and Count is reset to the stored
    ''' number, so SECTIONS=4 with key 2 blank gives Count 3. A missing file returns Count 0 with
    ''' Nothing collections.
    ''' </summary>
    Public Function LoadIniSections(ByVal iniFilename As String, ByVal UpdatePath As String) As ConfigurationSectionData
        Dim Result As ConfigurationSectionData
        Dim strDownloadSourcePath As String = ""
        ' When a standards subfolder is configured, every source resolves under UpdatePath plus
        ' that subfolder instead of UpdatePath itself.
        If myVersionOptions.Downloaded_Standards_Source.Length > 0 Then
            strDownloadSourcePath = Path.Combine(UpdatePath, myVersionOptions.Downloaded_Standards_Source)
        End If
        If Not File.Exists(iniFilename) Then
            Result.Count = 0
            Result.SectionDict = Nothing
            Result.SectionNames = Nothing
            Return Result
        End If
        ' A non-numeric SECTIONS value, a flag CBool cannot convert, or a repeated section name
        ' throws. The catch logs it and returns Nothing, a default structure whose Count is 0.
        Try
            Using myIni As New clsIniFile
                Result.Count = CInt(myIni.GetINIString(iniFilename, "CONFIGURATION", "SECTIONS", "0"))
                Result.SectionNames = New List(Of String)
                Result.SectionDict = New Dictionary(Of String, ConfigUpdatePath)
                For I As Integer = 1 To Result.Count
                    Dim strData As String = myIni.GetINIString(iniFilename, "CONFIGURATION", I.ToString, "")
                    If strData.Length > 0 Then
                        Dim myConfigPath As ConfigUpdatePath
                        myConfigPath.SectionName = strData
                        myConfigPath.ClearFirst = CBool(myIni.GetINIString(iniFilename, strData, "ClearFirst", "true"))
                        myConfigPath.CreateFolder = CBool(myIni.GetINIString(iniFilename, strData, "CreateFolder", "true"))
                        myConfigPath.Overwrite = CBool(myIni.GetINIString(iniFilename, strData, "Overwrite", "true"))
                        ' Slashes become backslashes and one leading backslash is dropped, so
                        ' "/Support/Files" ends as "Support\Files". A rooted second argument would
                        ' make Path.Combine drop the base folder.
                        myConfigPath.SourcePath = Replace(myIni.GetINIString(iniFilename, strData, "Source", ""), "/", "\")
                        If Left(myConfigPath.SourcePath, 1) = "\" Then
                            myConfigPath.SourcePath = Mid(myConfigPath.SourcePath, 2)
                        End If
                        ' Targets may contain environment variables such as %APPDATA%, which are
                        ' expanded next.
                        myConfigPath.TargetPath = Replace(myIni.GetINIString(iniFilename, strData, "Target", ""), "/", "\")
                        Using myShortcuts As New clsWindowsShortcuts
                            myConfigPath.TargetPath = myShortcuts.ExpandEnvironmentVariable(myConfigPath.TargetPath)
                        End Using
                        If strDownloadSourcePath.Length > 0 Then
                            myConfigPath.SourceFullPath = System.IO.Path.Combine(strDownloadSourcePath, myConfigPath.SourcePath)
                        Else
                            myConfigPath.SourceFullPath = System.IO.Path.Combine(UpdatePath, myConfigPath.SourcePath)
                        End If
                        Result.SectionNames.Add(strData)
                        ' Dictionary.Add throws on a repeated section name, which abandons the
                        ' whole load through the catch below.
                        Result.SectionDict.Add(strData, myConfigPath)
                    End If
                Next
                ' Count now reflects the sections actually stored, not the SECTIONS value.
                Result.Count = Result.SectionDict.Count
            End Using
            Return Result
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsCivil3D_Configuration", "LoadIniSections")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up a download section by name. It returns a default structure, with empty strings and
    ''' false flags, when no sections are loaded, the name is absent, or the lookup throws. The
    ''' Count check comes first because a missing ini leaves SectionNames Nothing.
    ''' </summary>
    Private Function GetSectionDownload(ByVal SectionName As String) As ConfigUpdatePath
        If myConfigSectionsDownload.Count <= 0 Then Return Nothing
        Try
            If myConfigSectionsDownload.SectionNames.Contains(SectionName) Then
                Return myConfigSectionsDownload.SectionDict.Item(SectionName)
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same lookup over the deployed sections, with the same default result.
    ''' </summary>
    Private Function GetSectionDeployed(ByVal SectionName As String) As ConfigUpdatePath
        If Me.myConfigSectionsDeployed.Count <= 0 Then Return Nothing
        Try
            If Me.myConfigSectionsDeployed.SectionNames.Contains(SectionName) Then
                Return Me.myConfigSectionsDeployed.SectionDict.Item(SectionName)
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        End Try
    End Function
#End Region

#Region " Remove StateKit Functions "
    ''' <summary>
    ''' Deletes the configured profile's user folder and its HKCU key. The returned text is empty on
    ''' every path, and both callers ignore it.
    ''' </summary>
    Private Function RemoveRegistryProfile() As String
        Dim strError As String = ""
        With myLog
            .WriteLine("")
            .WriteLine("Removing C3D Profile")

            ' Nothing is tested before Length, so a missing profile name cannot raise a null
            ' reference in the second case.
            Select Case True
                Case IsNothing(myVersionOptions.StateKitProfileName)
                    myLog.WriteLine(vbTab & "Profile Name is not defined - no profile removed")
                    Return strError
                Case myVersionOptions.StateKitProfileName.Length = 0
                    myLog.WriteLine(vbTab & "Profile Name is not defined - no profile removed")
                    Return strError
                Case Else
                    myLog.WriteLine(vbTab & "Profile Name: " & myVersionOptions.StateKitProfileName)
            End Select

            If Me.myC3DConfig.ProfileUserPath.Length > 0 Then
                If System.IO.Directory.Exists(Me.myC3DConfig.ProfileUserPath) Then
                    With myLog
                        .WriteLine(vbTab & "Removing Profile from user location")
                        .WriteLine(vbTab & Me.myC3DConfig.ProfileUserPath)
                        .WriteLine("")
                    End With
                    Using ObjFolder As New clsFilesAndFolders
                        ' Files go first, then subfolders, and finally the now-empty folder
                        ' itself.
                        ObjFolder.DeleteFilesFromFolder(Me.myC3DConfig.ProfileUserPath)
                        ObjFolder.DeleteFolders(Me.myC3DConfig.ProfileUserPath)
                        If System.IO.Directory.Exists(Me.myC3DConfig.ProfileUserPath) Then System.IO.Directory.Delete(Me.myC3DConfig.ProfileUserPath)
                    End Using
                End If
            End If

            If Me.myC3DConfig.ProfileRegistryPath.Length > 0 Then
                With myLog
                    .WriteLine(vbTab & "Removing Profile from registry")
                    .WriteLine(vbTab & Me.myC3DConfig.ProfileRegistryPath)
                    .WriteLine("")
                End With
                Using myReg As New clsRegistry
                    ' Removes the key path that ends in the <<profile>> segment built by
                    ' SetVersion.
                    strError = myReg.RemoveKeyPath_HKCU(Me.myC3DConfig.ProfileRegistryPath)
                    strError = ""
                End Using
            End If
            myLog.WriteLine("")
        End With
        Return strError
    End Function

    ''' <summary>
    ''' Removes the application's desktop shortcut by its file name without extension, using the
    ''' dstBoth shortcut type.
    ''' </summary>
    Public Sub RemoveC3DDesktopShortcut()
        Dim ShortcutFilename As String = System.IO.Path.GetFileNameWithoutExtension(myVersionOptions.Civil3D_Shortcut)
        Using shortcuts = New clsWindowsShortcuts
            shortcuts.DesktopShortcutRemove(ShortcutFilename, clsWindowsShortcuts.DesktopShortcutType.dstBoth)
        End Using
    End Sub

#End Region

#Region " Remove / Update State Kit "
    ''' <summary>
    ''' Refuses while the application is running. Otherwise it deletes the local zip and the
    ''' extracted download folder for the year and returns error text, which is empty on success.
    ''' SetVersion runs first and reloads all ini state.
    ''' </summary>
    Public Function RemoveDownload(ByVal VersionYear As String) As String
        Dim strError As String = ""
        myVersionOptions = myAppOptions.GetVersionOptions(VersionYear)
        SetVersion(VersionYear)
        myC3DInit.SetAlternateVersionPath(VersionYear, myVersionOptions.Civil3DPath, myVersionOptions.StormAndSanitaryPath)

        If myC3DInit.IsCivil3DRunning Then Return "Civil 3D " & VersionYear.ToString & " is currently active. Close all versions of Civil 3D before continuing."

        Using zipFunctions As New clsStateKit_Web_Server
            zipFunctions.SetVersionYear(myVersionOptions)
            With zipFunctions.WebServerSettings
                If System.IO.File.Exists(.localZipFilename) Then System.IO.File.Delete(.localZipFilename)
                If System.IO.Directory.Exists(.downloadPath) Then
                    Using myFolders As New clsFilesAndFolders
                        ' The True branch of DeleteFolder is empty: success just carries on to
                        ' return the empty error text.
                        If myFolders.DeleteFolder(.downloadPath) Then

                        Else
                            strError = "Error removing old State Kit download"
                            myLog.WriteError(strError, "clsCivil3D_Configuration", "RemoveDownload")
                            Return strError
                        End If
                    End Using
                End If
            End With
        End Using
        Return strError
    End Function

    ''' <summary>
    ''' Uninstall order: entries in the remove list, then every deployed section, then the registry
    ''' profile. With AsPreInstall it stops there, keeping the desktop shortcut and the deployed ini
    ''' for a following install. Otherwise both are deleted too. Error text from the remove list or
    ''' section removal ends the run early.
    ''' </summary>
    Public Function RemoveStateKit(ByVal VersionYear As String, Optional ByVal AsPreInstall As Boolean = False) As String
        Dim strError As String = ""
        myVersionOptions = myAppOptions.GetVersionOptions(VersionYear)
        SetVersion(VersionYear)
        myC3DInit.SetAlternateVersionPath(VersionYear, myVersionOptions.Civil3DPath, myVersionOptions.StormAndSanitaryPath)

        If myC3DInit.IsCivil3DRunning Then Return "Civil 3D " & VersionYear.ToString & " is currently active. Close all versions of Civil 3D before continuing."

        Dim strFile As String = System.IO.Path.Combine(myGlobalOptions.DownloadsFolder, myVersionOptions.StateKitFolder_Download)
        ' With an empty FileRemoveList the combined path is the folder itself. File.Exists reports
        ' false for a folder, so this step is skipped.
        strFile = System.IO.Path.Combine(strFile, myIniParamsDownload.FileRemoveList)

        If System.IO.File.Exists(strFile) Then
            Using myFolder = New clsFilesAndFolders
                strError = myFolder.DeleteFilesFromListFile(strFile)
            End Using
        End If

        If strError.Length > 0 Then Return strError
        strError = StateKitRemove(VersionYear)
        If strError.Length > 0 Then Return strError
        RemoveRegistryProfile()
        If VERBOSE_LOG_FILE Then myLog.WriteLine("Registry Profile removed")
        If AsPreInstall Then Return strError
        If VERBOSE_LOG_FILE Then myLog.WriteLine("RemoveC3DDesktopShortcut")
        RemoveC3DDesktopShortcut()
        Try
            If VERBOSE_LOG_FILE Then
                myLog.WriteLine("")
                myLog.WriteLine("Deleting file")
                myLog.WriteLine(myVersionOptions.StateKitIni_Deployed)
                myLog.WriteLine("")
            End If
            ' A failed delete is only logged; the method still returns the empty error text.
            File.Delete(myVersionOptions.StateKitIni_Deployed)
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsCivil3D_Configuration", "RemoveStateKit")
        End Try
        Return strError
    End Function

    ''' <summary>
    ''' Calls SetVersion to reload the deployed sections, removes each one under a progress dialog,
    ''' then reloads the deployed sections from the deployed ini. With no deployed sections it
    ''' returns an error text and removes nothing.
    ''' </summary>
    Public Function StateKitRemove(ByVal VersionYear As Integer) As String

        Dim strError As String = ""
        With myLog
            .WriteLine("")
            .WriteLine("--------------------------------------------------------------------")
            .WriteLine("Removing StateKit Files")
        End With

        Me.SetVersion(VersionYear)

        If myConfigSectionsDeployed.Count <= 0 Then
            strError = "No files/folders found to remove - Configuration sections = 0"
            myLog.WriteLine(vbTab & strError)
            Return strError
        End If

        Using myDialog = New clsFormDialogs
            myDialog.ProgressBarSetup(0, myConfigSectionsDeployed.Count, 1)
            If strError.Length = 0 Then
                Try
                    RemoveStateKitFiles(myDialog)
                Catch ex As Exception
                    myLog.WriteError(ex.Message, "", "")
                    strError = "Remove files exception during uninstall: " & ex.Message
                End Try
                If strError.Length > 0 Then Return strError
                ' Reloading makes the field match whatever deployed ini remains after removal.
                Me.myConfigSectionsDeployed = LoadIniSections(Me.myC3DConfig.IniPathDeployed, myIniParamsDeployed.UpdatePath)
            End If

        End Using
        Return strError
    End Function

    ''' <summary>
    ''' Final cleanup after uninstall. It removes this tool's own desktop shortcut when
    ''' AddDesktopIcon is set, then empties and deletes the whole downloads folder. Folder errors
    ''' are only logged; only a shortcut failure is returned.
    ''' </summary>
    Public Function StateKitRemovePostProcess() As String
        Dim strError As String = ""
        If myGlobalOptions.AddDesktopIcon Then
            Using myShortcut As New clsWindowsShortcuts
                If Not myShortcut.DesktopShortcutRemove("Update DalnoLio C3D", clsWindowsShortcuts.DesktopShortcutType.dstBoth) Then
                    strError = "Cannot remove the Update DalnoLio C3D desktop shortcut"
                End If
            End Using
        End If

        Using myFolder As New clsFilesAndFolders
            Try
                If System.IO.Directory.Exists(myGlobalOptions.DownloadsFolder) Then
                    With myLog
                        .WriteLine("")
                        .WriteLine("Removing Downloads Folder")
                        .WriteLine(vbTab & "-> " & myGlobalOptions.DownloadsFolder)
                    End With
                    myFolder.DeleteFilesFromFolder(myGlobalOptions.DownloadsFolder)
                    myFolder.DeleteFolders(myGlobalOptions.DownloadsFolder)
                    ' A non-recursive Directory.Delete works here because the two calls above have
                    ' emptied the folder.
                    System.IO.Directory.Delete(myGlobalOptions.DownloadsFolder)
                End If
            Catch ex As Exception
                myLog.WriteError(ex.Message, "clsCivil3D_Configuration", "StateKitRemovePostProcess")
            End Try
        End Using
        Return strError
    End Function

    ''' <summary>
    ''' Walks the deployed sections in ini order and undoes each by its target. Desktop shortcut
    ''' targets remove the shortcut named after the source file. File targets are deleted, and
    ''' folder targets emptied, only when ClearFirst is set. The progress range is the section count
    ''' plus three.
    ''' </summary>
    Private Function RemoveStateKitFiles(ByVal myDialog As clsFormDialogs) As Integer
        Dim intFileCount As Integer = 0
        Dim intSectionCount As Integer = 0

        myLog.WriteLine("")
        myLog.WriteLine("---------------------------------------------------------")
        myLog.WriteLine("Removing StateKit Files")
        myLog.WriteLine("")

        Using myFolder = New clsFilesAndFolders
            myDialog.ProgressBarSetup(0, myConfigSectionsDeployed.Count + 3, 1)

            For Each strSectionName In myConfigSectionsDeployed.SectionNames
                Dim isSpecialShortcut As Boolean = False
                Dim isDesktopIconInstallerShortcut As Boolean = False
                intSectionCount += 1
                Dim mySection As ConfigUpdatePath = myConfigSectionsDeployed.SectionDict.Item(strSectionName)

                With myLog
                    .WriteLine(vbTab & ".............................")
                    .WriteLine(vbTab & "Configuration Section " & intSectionCount.ToString)
                    .WriteLine(vbTab & vbTab & "--> Name: " & mySection.SectionName)
                    .WriteLine(vbTab & vbTab & "--> Source: " & mySection.SourceFullPath)
                    .WriteLine(vbTab & vbTab & "--> Target: " & mySection.TargetPath)
                    ' A target counts as a desktop shortcut when it ends in .lnk and its folder
                    ' path contains "Desktop".
                    If LCase(System.IO.Path.GetExtension(mySection.TargetPath)) = ".lnk" AndAlso InStr(System.IO.Path.GetDirectoryName(mySection.TargetPath), "Desktop") > 0 Then
                        isSpecialShortcut = True
                        ' This tool's own shortcut is kept when AddDesktopIcon is on;
                        ' StateKitRemovePostProcess removes that one separately.
                        If mySection.TargetPath.Contains(My.Application.Info.Title) Then
                            isDesktopIconInstallerShortcut = myGlobalOptions.AddDesktopIcon
                        End If
                        Using myShortcut As New clsWindowsShortcuts
                            ' When OneDriveDesktop returns a folder, it replaces the target for
                            ' logging. Removal itself goes by the shortcut name.
                            Dim TargetPath As String = myShortcut.OneDriveDesktop()
                            If TargetPath.Length > 0 Then
                                mySection.TargetPath = TargetPath
                                .WriteLine(vbTab & vbTab & "--> Windows Desktop target changed for OneDrive connection: " & mySection.TargetPath)
                            End If
                        End Using
                    End If
                End With
                myDialog.ProgressUpdate("Civil 3D " & myC3DConfig.VersionYear.ToString & " - Processing Section: " & mySection.SectionName, mySection.SourceFullPath & " -> " & mySection.TargetPath)
                Dim strTarget As String = Trim(mySection.TargetPath)
                If strTarget.Length > 0 Then
                    Dim strSource As String = Trim(mySection.SourceFullPath)
                    ' Removal classifies the target path, whereas UpdatesCopy classifies the
                    ' source path.
                    Dim FileFolderType As clsFilesAndFolders.FileFolderType = myFolder.IsFileOrFolder(strTarget)
                    If isSpecialShortcut Then
                        If isDesktopIconInstallerShortcut = False Then
                            Using myShortcut As New clsWindowsShortcuts
                                Dim strName As String = System.IO.Path.GetFileNameWithoutExtension(strSource)
                                myShortcut.DesktopShortcutRemove(strName, clsWindowsShortcuts.DesktopShortcutType.dstBoth)
                            End Using
                        End If
                    Else
                        Select Case True
                            Case FileFolderType = clsFilesAndFolders.FileFolderType.IsFile
                                myLog.WriteLine(vbTab & vbTab & vbTab & "---> Target is a file")
                                ' DoEvents lets the progress dialog repaint during long runs.
                                System.Windows.Forms.Application.DoEvents()
                                If mySection.ClearFirst Then
                                    If File.Exists(strTarget) Then
                                        ' Read-only is cleared first because File.Delete cannot
                                        ' delete a read-only file.
                                        myFolder.SetFileReadOnly(strTarget, False)
                                        File.Delete(strTarget)
                                    End If
                                End If
                            Case FileFolderType = clsFilesAndFolders.FileFolderType.IsFolder
                                myLog.WriteLine(vbTab & vbTab & vbTab & "---> Target is a folder")
                                If mySection.ClearFirst Then
                                    myFolder.SetFolderReadOnly(strTarget, False)
                                    myFolder.DeleteFilesFromFolder(strTarget)
                                    myFolder.DeleteFolders(strTarget)
                                    Try
                                        ' The emptied folder itself is deleted only for sections
                                        ' allowed to create it. Failures, such as leftover
                                        ' content, are ignored.
                                        If mySection.CreateFolder Then Directory.Delete(strTarget)
                                    Catch
                                    End Try
                                End If
                            Case Else
                                With myLog
                                    .WriteLine(vbTab & vbTab & vbTab & "---> Target is not recognized as either a file or folder")
                                    .WriteLine(vbTab & vbTab & vbTab & "---> Nothing removed")
                                End With
                        End Select
                    End If
                Else
                    myLog.WriteLine(vbTab & vbTab & vbTab & "---> Trimmed target path variable is blank, nothing removed")
                End If
                myLog.WriteLine("")
            Next
        End Using
        Return intFileCount
    End Function

#End Region

#Region " New State Kit Install "
    ''' <summary>
    ''' Fresh download for one year. It refuses while the application runs, deletes the old zip and
    ''' extracted folder, downloads, and unzips into the download folder. Then it shows a progress
    ''' step and waits five seconds. Any error text stops the run and is returned.
    ''' </summary>
    Public Function PeformDownload(ByVal VersionYear As Integer) As String
        Dim strError As String = ""
        myVersionOptions = myAppOptions.GetVersionOptions(VersionYear)
        SetVersion(VersionYear)

        myC3DInit.SetAlternateVersionPath(VersionYear, myVersionOptions.Civil3DPath, myVersionOptions.StormAndSanitaryPath)

        If myC3DInit.IsCivil3DRunning Then Return "Civil 3D is currently active. Close all versions of Civil 3D before continuing."

        Using zipFunctions As New clsStateKit_Web_Server
            zipFunctions.SetVersionYear(myVersionOptions)
            With zipFunctions.WebServerSettings
                If System.IO.File.Exists(.localZipFilename) Then System.IO.File.Delete(.localZipFilename)
                If System.IO.Directory.Exists(.downloadPath) Then
                    Using myFolders As New clsFilesAndFolders
                        If myFolders.DeleteFolder(.downloadPath) Then

                        Else
                            strError = "Error removing old Configuration download"
                            myLog.WriteError(strError, "clsCivil3D_Configuration", "PerformDownload")
                            Return strError
                        End If
                    End Using
                End If
                ' Returns error text, which is empty on success.
                strError = zipFunctions.DownloadStateKit
                If strError.Length > 0 Then Return strError

                Using zipFile = New clsWebZip
                    strError = zipFile.UnZipFile(.localZipFilename, .downloadPath)
                End Using
            End With
            If strError.Length = 0 Then
                myDialog.ProgressBarSetup(0, 2, 1)
                myDialog.ProgressUpdate("Completing Zip Extraction", "Please Wait")
                ' Fixed five-second pause after a successful extraction, before returning.
                System.Threading.Thread.Sleep(5000)
            End If
        End Using
        Return strError
    End Function

    ''' <summary>
    ''' Install or repair for one year, in order: check the downloaded ini exists, refuse while the
    ''' application runs, initialise storm and sanitary and the application if needed, keep the
    ''' deployed date when repairing, run the pre-update script, apply the remove list, copy every
    ''' download section, drop the registry profile, apply registry text entries, run the
    ''' post-update script, copy the date file, and copy the application shortcut to the desktop.
    ''' The first error text ends the run.
    ''' </summary>
    Public Function PerformUpdate(ByVal VersionYear As Integer, ByVal AsRepair As Boolean) As String
        Dim strError As String = ""
        myVersionOptions = myAppOptions.GetVersionOptions(VersionYear)
        SetVersion(VersionYear)
        myC3DInit.SetAlternateVersionPath(VersionYear, myVersionOptions.Civil3DPath, myVersionOptions.StormAndSanitaryPath)
        ' Without a downloaded ini, a repair returns empty text quietly, while an update logs and
        ' returns an error.
        If Not File.Exists(System.IO.Path.Combine(System.IO.Path.Combine(myGlobalOptions.DownloadsFolder, myVersionOptions.StateKitFolder_Download), myVersionOptions.StateKitIni_Download)) Then
            If Not AsRepair Then
                strError = "Deployment ini file not found: " & myVersionOptions.StateKitIni_Download
                myLog.WriteError(strError, "clsCivil3D_Configuration", "PerformUpdate")
            End If
            Return strError
        End If

        If myC3DInit.IsCivil3DRunning Then Return "Civil 3D is currently active. Close all versions of Civil 3D before continuing."
        If myC3DInit.IsStormAndSanitaryInstalled AndAlso Not myC3DInit.IsStormAndSanitaryInitialized Then myC3DInit.InitializeSSA()
        If Not myC3DInit.IsCivil3DInitialized Then myC3DInit.InitializeCivil3D()

        ' When repairing, the deployed date file overwrites the downloaded one. The copy back near
        ' the end then leaves the deployed date unchanged.
        If AsRepair AndAlso File.Exists(myVersionOptions.StateKit_DateFile_Deployed) Then
            File.Copy(myVersionOptions.StateKit_DateFile_Deployed, myVersionOptions.StateKit_DateFile_Download, True)
        End If

        If System.IO.File.Exists(myVersionOptions.ScriptToRunBeforeUpdate) Then
            With myLog
                .WriteLine("")
                .WriteLine("--------------------------------------------------------------------")
                .WriteLine("Running Pre Update Script")
                .WriteLine(myVersionOptions.ScriptToRunBeforeUpdate)
                Using myScript = New clsScriptFile()
                    ' The script's result is not checked.
                    myScript.RunScript(myVersionOptions.ScriptToRunBeforeUpdate, "", False, True)
                End Using
                .WriteLine("--------------------------------------------------------------------")
                .WriteLine("")
            End With
        End If

        Dim strFile As String = System.IO.Path.Combine(myGlobalOptions.DownloadsFolder, myVersionOptions.StateKitFolder_Download)
        strFile = System.IO.Path.Combine(strFile, myIniParamsDownload.FileRemoveList)

        If System.IO.File.Exists(strFile) Then
            Using myFolder = New clsFilesAndFolders
                strError = myFolder.DeleteFilesFromListFile(strFile)
            End Using
        End If

        If strError.Length > 0 Then Return strError
        ' Copies every download section. An error here ends the update before any registry or date
        ' change.
        strError = UpdatesInstall(VersionYear)
        If strError.Length > 0 Then Return strError
        RemoveRegistryProfile()
        If myVersionOptions.RegistryTextFile_Download.Length > 0 Then
            Dim strRegFile As String = System.IO.Path.Combine(myGlobalOptions.DownloadsFolder, myVersionOptions.StateKitFolder_Download)
            strRegFile = System.IO.Path.Combine(strRegFile, myVersionOptions.RegistryTextFile_Download)
            If System.IO.File.Exists(strRegFile) Then
                Using myRegistry = New clsRegistry
                    ' Entries without a key name only create the key path; the others write a
                    ' value of the given kind. Each entry goes to HKCU or HKLM as flagged. The
                    ' first failing entry stops the loop and the update.
                    Dim list As List(Of clsRegistry.RegInfo) = myRegistry.ReadRegistryTextFile(strRegFile)
                    For Each myEntry As clsRegistry.RegInfo In list
                        If myEntry.KeyName.Length = 0 Then
                            If myEntry.isCurrentUser Then
                                strError = myRegistry.CreateSubKey_HKCU(myEntry.KeyPath)
                            Else
                                strError = myRegistry.CreateSubKey_HKLM(myEntry.KeyPath)
                            End If
                        Else
                            If myEntry.isCurrentUser Then
                                strError = myRegistry.UpdateKeyValue_HKCU(myEntry.KeyPath, myEntry.KeyName, myEntry.KeyValue, myEntry.KeyValueKind, True)
                            Else
                                strError = myRegistry.UpdateKeyValue_HKLM(myEntry.KeyPath, myEntry.KeyName, myEntry.KeyValue, myEntry.KeyValueKind, True)
                            End If
                        End If
                        If strError.Length > 0 Then Exit For
                    Next
                    If strError.Length > 0 Then Return strError
                End Using
            End If
        End If
        If System.IO.File.Exists(myVersionOptions.ScriptToRunAfterUpdate) Then
            With myLog
                .WriteLine("")
                .WriteLine("--------------------------------------------------------------------")
                .WriteLine("Running Post Update Script")
                .WriteLine(myVersionOptions.ScriptToRunAfterUpdate)
                Using myScript = New clsScriptFile()
                    myScript.RunScript(myVersionOptions.ScriptToRunAfterUpdate, "", False, True)
                End Using
                .WriteLine("--------------------------------------------------------------------")
                .WriteLine("")
            End With
        End If

        With myLog
            .WriteLine("")
            .WriteLine("Copy date file to install location")
            .WriteLine(vbTab & "Source: " & myVersionOptions.StateKit_DateFile_Download)
            .WriteLine(vbTab & "Target: " & myVersionOptions.StateKit_DateFile_Deployed)
            .WriteLine("")
        End With
        Try
            ' This copy records the install. LoadDeployedIni later reads this date, and IsUpToDate
            ' compares it with the downloaded one. A copy failure returns its message.
            System.IO.File.Copy(myVersionOptions.StateKit_DateFile_Download, myVersionOptions.StateKit_DateFile_Deployed, True)
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsCivil3D_Configuration", "UpdatePostProcess")
            Return ex.Message
        End Try

        With myLog
            .WriteLine("")
            .WriteLine("Copy Civil 3D shortcut to windows desktop")
            .WriteLine(vbTab & "Source: " & myVersionOptions.Civil3D_Shortcut)
            .WriteLine("")
        End With

        Using myShortcut As New clsWindowsShortcuts
            ' The shortcut path may contain environment variables. A missing shortcut file is
            ' skipped without error.
            Dim ShortCutPath As String = myShortcut.ExpandEnvironmentVariable(myVersionOptions.Civil3D_Shortcut)
            myLog.WriteLine(vbTab & "Source: " & ShortCutPath)
            If System.IO.File.Exists(ShortCutPath) Then
                strError = myShortcut.CopyShortcutToDesktop(ShortCutPath, True, True)
                If strError.Length > 0 Then
                    myLog.WriteError("Cannot copy Civil 3D " & VersionYear.ToString & " shortcut to windows desktop", "clsCivil3D_Configuration", "UpdatePostProcess")
                    Return strError
                End If
            End If
        End Using
        Return strError
    End Function

    ''' <summary>
    ''' Runs once after all selected versions. The group policy update fires at most once, for the
    ''' first version whose options request it. Because SetVersion runs for each year, the last year
    ''' in the list stays as the current state. Application icons and, if enabled, this tool's own
    ''' shortcut are then copied; only the shortcut result is returned.
    ''' </summary>
    Public Function UpdatePostProcess(ByVal VersionList As List(Of Integer)) As String
        Dim strMessage As String = ""
        Dim C3DVersion As Integer
        Dim GroupPolicyUpdated As Boolean = False

        For Each C3DVersion In VersionList
            myVersionOptions = myAppOptions.GetVersionOptions(C3DVersion)
            SetVersion(C3DVersion)

            If myVersionOptions.UpdateGroupPolicy And GroupPolicyUpdated = False Then
                myC3DInit.UpdateGroupPolicy()
                GroupPolicyUpdated = True
            End If
        Next


        If myGlobalOptions.StateKit_HasApps Then
            myC3DApps.CopyIcon()
        End If

        If myGlobalOptions.AddDesktopIcon Then
            ' The shortcut is expected next to the executable, named after the assembly with a
            ' .lnk extension.
            Dim strShortcutFile As String = Path.Combine(My.Application.Info.DirectoryPath, My.Application.Info.AssemblyName & ".lnk")
            Using myShortcut As New clsWindowsShortcuts
                strMessage = myShortcut.CopyShortcutToDesktop(strShortcutFile, True, True)
            End Using
        End If
        Return strMessage
    End Function

    ''' <summary>
    ''' Reloads state through SetVersion, copies every download section under a progress dialog,
    ''' then reloads the download sections. An empty section list, or a copy count of zero, is
    ''' returned as error text. An exception during copying becomes "Copy files exception..." text.
    ''' </summary>
    Public Function UpdatesInstall(ByVal VersionYear As Integer) As String

        Dim strError As String = ""
        With myLog
            .WriteLine("")
            .WriteLine("--------------------------------------------------------------------")
            .WriteLine("Installing Updates")
        End With

        Me.SetVersion(VersionYear)

        If myConfigSectionsDownload.Count <= 0 Then
            strError = "No files/folders found to update - Configuration sections = 0"
            myLog.WriteLine(vbTab & strError)
            Return strError
        End If

        Using myDialog = New clsFormDialogs
            myDialog.ProgressBarSetup(0, myConfigSectionsDownload.Count, 1)
            If strError.Length = 0 Then
                Dim intFileCount As Integer = 0
                Try
                    ' UpdateFileChecks is reset before each copy run.
                    UpdateFileChecks = 0
                    intFileCount = UpdatesCopy(myDialog)
                    ' A run that copies nothing counts as a failure. Examples are a download with
                    ' only shortcut sections, or every file target already present with Overwrite
                    ' off.
                    If intFileCount > 0 Then
                        myLog.WriteLine("")
                        myLog.WriteLine("**********************************************************")
                        myLog.WriteLine("")
                        myLog.WriteLine(vbTab & "Total number of files copied: " & Math.Abs(intFileCount).ToString)
                        myLog.WriteLine("")
                        myLog.WriteLine("**********************************************************")
                        strError = ""
                    Else
                        strError = "No files copied"
                    End If
                Catch ex As Exception
                    myLog.WriteError(ex.Message, "", "")
                    strError = "Copy files exception during update: " & ex.Message
                End Try
                If strError.Length > 0 Then Return strError
                Me.myConfigSectionsDownload = LoadIniSections(Me.myC3DConfig.IniPathDownload, myIniParamsDownload.UpdatePath)
            End If

        End Using
        Return strError
    End Function

    ''' <summary>
    ''' Walks the download sections in ini order and copies source to target according to each
    ''' section's flags. It returns the number of files copied, summing single-file copies and
    ''' CopyFolder results. The progress range is the section count plus three.
    ''' </summary>
    Private Function UpdatesCopy(ByVal myDialog As clsFormDialogs) As Integer
        Dim intFileCount As Integer = 0
        Dim intTotalFiles As Integer = 0
        Dim intSectionCount As Integer = 0

        myLog.WriteLine("")
        myLog.WriteLine("---------------------------------------------------------")
        myLog.WriteLine("Copying Updates")
        myLog.WriteLine("")

        Using myFolder = New clsFilesAndFolders
            myDialog.ProgressBarSetup(0, myConfigSectionsDownload.Count + 3, 1)

            For Each strSectionName In myConfigSectionsDownload.SectionNames
                Dim isSpecialShortcut As Boolean = False
                Dim isDesktopIconInstallerShortcut As Boolean = False
                Dim intFilesCopied As Integer = 0
                intSectionCount += 1
                Dim mySection As ConfigUpdatePath = myConfigSectionsDownload.SectionDict.Item(strSectionName)

                With myLog
                    .WriteLine(vbTab & ".............................")
                    .WriteLine(vbTab & "Configuration Section " & intSectionCount.ToString)
                    .WriteLine(vbTab & vbTab & "--> Name: " & mySection.SectionName)
                    .WriteLine(vbTab & vbTab & "--> Source: " & mySection.SourceFullPath)
                    .WriteLine(vbTab & vbTab & "--> Target: " & mySection.TargetPath)
                    .WriteLine(vbTab & vbTab & "--> Create: " & mySection.CreateFolder.ToString)
                    .WriteLine(vbTab & vbTab & "--> ClearFirst: " & mySection.ClearFirst.ToString)
                    .WriteLine(vbTab & vbTab & "--> Overwrite: " & mySection.Overwrite.ToString)
                    ' Same desktop-shortcut test as in removal, including the OneDrive desktop
                    ' target swap.
                    If LCase(System.IO.Path.GetExtension(mySection.TargetPath)) = ".lnk" AndAlso InStr(System.IO.Path.GetDirectoryName(mySection.TargetPath), "Desktop") > 0 Then
                        isSpecialShortcut = True
                        If mySection.TargetPath.Contains(My.Application.Info.Title) Then
                            isDesktopIconInstallerShortcut = myGlobalOptions.AddDesktopIcon
                        End If
                        Using myShortcut As New clsWindowsShortcuts
                            Dim TargetPath As String = myShortcut.OneDriveDesktop()
                            If TargetPath.Length > 0 Then
                                mySection.TargetPath = TargetPath
                                .WriteLine(vbTab & vbTab & "--> Windows Desktop target changed for OneDrive connection: " & mySection.TargetPath)
                            End If
                        End Using
                    End If
                End With

                ' Verbose mode shows the full source and target paths in the dialog.
                If VERBOSE_LOG_FILE Then
                    myDialog.ProgressUpdate("Civil 3D " & myC3DConfig.VersionYear.ToString & " - Processing Section: " & mySection.SectionName, mySection.SourceFullPath & " -> " & mySection.TargetPath)
                Else
                    myDialog.ProgressUpdate("Civil 3D " & myC3DConfig.VersionYear.ToString, "Processing Section: " & mySection.SectionName)
                End If

                Dim strTarget As String = Trim(mySection.TargetPath)
                If strTarget.Length > 0 Then

                    Dim strSource As String = Trim(mySection.SourceFullPath)
                    ' The source decides between file and folder handling. A source that is
                    ' neither matches no case and the section is skipped.
                    Dim FileFolderType As clsFilesAndFolders.FileFolderType = myFolder.IsFileOrFolder(strSource)

                    If isSpecialShortcut Then
                        ' This tool's own shortcut is skipped when AddDesktopIcon is on, because
                        ' UpdatePostProcess copies it. A shortcut copy sets only the per-section
                        ' flag, not the returned count.
                        If isDesktopIconInstallerShortcut = False Then
                            Using myShortcut As New clsWindowsShortcuts
                                Dim strResult As String = myShortcut.CopyShortcutToDesktop(strSource, True, True)
                                If strResult.Length = 0 Then
                                    myLog.WriteLine(vbTab & vbTab & "--> Windows Shortcut copied to desktop")
                                    intFilesCopied = 1
                                Else
                                    myLog.WriteLine(vbTab & vbTab & "--> Error copying Windows Shortcut to desktop")
                                    intFilesCopied = 0
                                End If
                            End Using
                        End If
                    Else
                        Select Case True
                            Case FileFolderType = clsFilesAndFolders.FileFolderType.IsFile
                                myLog.WriteLine(vbTab & vbTab & vbTab & "---> Source is a file")
                                System.Windows.Forms.Application.DoEvents()
                                intFilesCopied = 0
                                ' With ClearFirst the target is deleted first, so the next test
                                ' takes the fresh-copy branch.
                                If mySection.ClearFirst Then
                                    If File.Exists(strTarget) Then
                                        myFolder.SetFileReadOnly(strTarget, False)
                                        File.Delete(strTarget)
                                    End If
                                End If
                                ' A new target gets its parent folder created first. Copy errors
                                ' are logged and the section adds nothing to the count.
                                If Not File.Exists(strTarget) Then
                                    Try
                                        Dim strPath As String = Path.GetDirectoryName(strTarget)
                                        If Not Directory.Exists(strPath) Then
                                            Directory.CreateDirectory(strPath)
                                        End If
                                        File.Copy(strSource, strTarget, True)
                                        intFileCount += 1
                                        intTotalFiles += 1
                                        myLog.WriteLine(vbTab & vbTab & vbTab & "---> Target does not exist, file copied")
                                        ' intFilesCopied is a per-section 0 or 1 used only in the
                                        ' log; intFileCount is what the method returns.
                                        If File.Exists(strTarget) Then intFilesCopied = 1
                                    Catch ex As Exception
                                        myLog.WriteError(ex.Message, "", "")
                                    End Try
                                Else
                                    ' An existing target is replaced only when Overwrite is set,
                                    ' after clearing read-only. With Overwrite off the file is
                                    ' left alone but still logs as present.
                                    If mySection.Overwrite Then
                                        If VERBOSE_LOG_FILE Then myLog.WriteLine(vbTab & vbTab & vbTab & "---> Target exists, Overwrite = True")
                                        myFolder.SetFileReadOnly(strTarget, False)
                                        File.Copy(strSource, strTarget, True)
                                        intFileCount += 1
                                        intTotalFiles += 1
                                    Else
                                        If VERBOSE_LOG_FILE Then myLog.WriteLine(vbTab & vbTab & vbTab & "---> Target exists, Overwrite = False, file not copied")
                                    End If
                                    If File.Exists(strTarget) Then intFilesCopied = 1
                                End If
                                myLog.WriteLine("")
                                myLog.WriteLine(vbTab & "Files copied: " & intFilesCopied.ToString)
                                myLog.WriteLine("")
                            Case FileFolderType = clsFilesAndFolders.FileFolderType.IsFolder
                                myLog.WriteLine(vbTab & vbTab & vbTab & "---> Source is a folder")
                                If mySection.ClearFirst Then
                                    myLog.WriteLine(vbTab & vbTab & vbTab & "---> Removing any existing files/and subfolders")
                                    ' Clearing empties the target of files, then subfolders, and
                                    ' pauses 100 ms before CopyFolder writes into it.
                                    myFolder.SetFolderReadOnly(strTarget, False)
                                    myFolder.DeleteFilesFromFolder(strTarget)
                                    myFolder.DeleteFolders(strTarget)
                                    If VERBOSE_LOG_FILE Then myLog.WriteLine(vbTab & vbTab & vbTab & "---> Removal complete, wait .1 second before continuing")
                                    System.Threading.Thread.Sleep(100)
                                End If
                                ' CopyFolder receives the CreateFolder and Overwrite flags. Its
                                ' return value is added to the total as an absolute value.
                                intTotalFiles = myFolder.CopyFolder(strSource, strTarget, mySection.CreateFolder, mySection.Overwrite)
                                intFileCount += Math.Abs(intTotalFiles)
                        End Select
                    End If
                End If
                myLog.WriteLine("")
            Next
        End Using
        Return intFileCount
    End Function
#End Region

#Region " Dispose Implementation"
    ''' <summary>
    ''' Standard dispose pattern. The class holds nothing to release, so it only records that
    ''' disposal happened.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' dispose managed state (managed objects).
            End If
        End If
        Me.disposedValue = True
    End Sub


#Region " IDisposable Support "
    Private disposedValue As Boolean
    ''' <summary>
    ''' Public dispose entry point. There is no finalizer, so only this call runs Dispose(True).
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region

#End Region


End Class
