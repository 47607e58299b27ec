Option Explicit On

Imports System.IO

''' <summary>
''' Builds the executable, database and profile paths for one release year by replacing every "YYYY"
''' token, then starts, detects and kills the design and storm-sewer programs for that year.
''' </summary>
Public Class clsCivil3D_Initalization
    Implements IDisposable

    Const C3D_EXE_NAME As String = "acad"
    Public Const C3D_PATH As String = "C:\Program Files\Autodesk\AutoCAD YYYY\acad.exe"
    Const C3D_IMPERIAL_PROFILE As String = "/ld ""C:\Program Files\Autodesk\AutoCAD YYYY\\AecBase.dbx"" /p ""<<C3D_Imperial>>"" /product ""C3D"""
    Const C3D_METRIC_PROFILE As String = "/ld ""C:\Program Files\Autodesk\AutoCAD YYYY\\AecBase.dbx"" /p ""<<C3D_Metric>>"" /product ""C3D"" /language ""en-US"""
    Const C3D_OTHER_PROFILE As String = "/ld ""C:\Program Files\Autodesk\AutoCAD YYYY\\AecBase.dbx"" /p ""OTHER_PROFILE"" /product ""C3D"" /language ""en-US"""
    Const SSA_EXE_NAME As String = "StormSanitary"
    Public Const SSA_PATH As String = "C:\Program Files (x86)\Autodesk\SSA YYYY\StormSanitary.exe"
    Const SSA_DATABASE As String = "C:\ProgramData\Autodesk\SSA YYYY\Database"
    Const SLEEP_VALUE_SSA As Integer = 20000
    Const SLEEP_VALUE As Integer = 20000

    Const PROFILE_PATH As String = "%APPDATA%\Autodesk\C3D YYYY\enu\Support\Profiles\C3D_Imperial\Profile.aws"
    Const PROFILE_PATH_26 As String = "%Appdata%\Autodesk\ApplicationPlugins\C3D YYYY\enu\Support\Profiles\C3D_Imperial\Profile.aws"

    Public Enum Civil3DProfile
        Imperial
        Metric
        Other
    End Enum

    Public Structure Civil3DParameters
        Public Path As String 'The location of the Civil3D executable file (acad.exe)
        Public ProfileDefault As String ' The profile to launch the Civil3d program to load the default C3D_Imperial profile
        Public ProfileImperial As String ' the full text string for loading the imperial profile
        Public ProfileMetric As String ' the full test string for loading the metric profile
        Public ProfileOther As String ' the full text string for loading an "Other" profile
        Public VersionYear As Integer
        Public StormSanitaryPath As String
        Public StormSanitaryDatabase As String
    End Structure

    Private myC3D As Civil3DParameters
    Private Profile_Other As String = ""
    Private ProfilePath As String



    Public Sub New()
        ' Paths are built here, before any other member runs, for Civil3DYear with the imperial
        ' profile.
        SetVersionDefault(Civil3DYear, Civil3DProfile.Imperial)
    End Sub


    ''' <summary>
    ''' Example: with 2024, C3D_PATH becomes "C:\Program Files\Autodesk\AutoCAD 2024\acad.exe" and
    ''' ProfilePath becomes the expanded %APPDATA% path ending in "C3D
    ''' 2024\enu\Support\Profiles\C3D_Imperial\Profile.aws".
    ''' </summary>
    Public Sub SetVersionDefault(VersionYear As Integer, C3DProfile As Civil3DProfile)
        With myC3D
            .VersionYear = VersionYear
            .Path = Replace(C3D_PATH, "YYYY", VersionYear.ToString)
            .StormSanitaryPath = Replace(SSA_PATH, "YYYY", VersionYear.ToString)
            .StormSanitaryDatabase = Replace(SSA_DATABASE, "YYYY", VersionYear.ToString)

            .ProfileImperial = Replace(C3D_IMPERIAL_PROFILE, "YYYY", VersionYear.ToString)
            .ProfileMetric = Replace(C3D_METRIC_PROFILE, "YYYY", VersionYear.ToString)
            .ProfileOther = Replace(C3D_OTHER_PROFILE, "YYYY", VersionYear.ToString)
            ProfilePath = Replace(PROFILE_PATH, "YYYY", VersionYear.ToString)
            Using myShortcuts As New clsWindowsShortcuts
                ProfilePath = myShortcuts.ExpandEnvironmentVariable(ProfilePath)
            End Using

        End With
    End Sub

    ''' <summary>
    ''' Both executable paths are used as given, but the database, the profile switches and
    ''' ProfilePath are still derived from VersionYear, so the year must match the installed
    ''' release.
    ''' </summary>
    Public Sub SetAlternateVersionPath(VersionYear As Integer, ByVal C3D_Pathname As String, ByVal SSA_Pathname As String)
        With myC3D
            .VersionYear = VersionYear
            .Path = C3D_Pathname
            .StormSanitaryPath = SSA_Pathname
            .StormSanitaryDatabase = Replace(SSA_DATABASE, "YYYY", VersionYear.ToString)

            .ProfileImperial = Replace(C3D_IMPERIAL_PROFILE, "YYYY", VersionYear.ToString)
            .ProfileMetric = Replace(C3D_METRIC_PROFILE, "YYYY", VersionYear.ToString)
            .ProfileOther = Replace(C3D_OTHER_PROFILE, "YYYY", VersionYear.ToString)

            ProfilePath = Replace(PROFILE_PATH, "YYYY", VersionYear.ToString)
            Using myShortcuts As New clsWindowsShortcuts
                ProfilePath = myShortcuts.ExpandEnvironmentVariable(ProfilePath)
            End Using
        End With
    End Sub

    Public Sub UpdateGroupPolicy()
        With myLog
            .WriteLine("")
            .WriteLine("-----------------------------------------------------")
            .WriteLine("Updating Windows Group Policy")
            .WriteLine("-----------------------------------------------------")
            .WriteLine("")
        End With

        ' gpupdate is started without waiting, so this returns before the policy refresh finishes.
        Process.Start("gpupdate", "/force")

    End Sub

    ''' <summary>
    ''' Function determines if Civil 3D is instaled, based on the path to where current is expected to be
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsCivil3DInstalled() As Boolean
        Return File.Exists(myC3D.Path)
    End Function

    ''' <summary>
    ''' Returns TRUE if the Civil 3D process is running (any version)
    ''' </summary>
    ''' <returns></returns>
    Public Function IsCivil3DRunning() As Boolean
        Try
            ' Matches on the process name alone, so any running release counts.
            Return Process.GetProcessesByName(C3D_EXE_NAME).Length > 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The year only has to appear anywhere in the executable path, e.g. "2024" in "...\AutoCAD
    ''' 2024\acad.exe".
    ''' </summary>
    Public Function IsCivil3DRunning(VersionYear As Integer) As Boolean
        Dim processPaths As List(Of String) = GetActiveCivil3DPaths()

        For Each processPath As String In processPaths
            If InStr(processPath, VersionYear.ToString) > 0 Then Return True

        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns a list of full pathnames of which instance of version running in active memory
    ''' </summary>
    ''' <returns></returns>
    Private Function GetActiveCivil3DPaths() As List(Of String)

        Dim myModules As New List(Of String)

        ' Skips enumerating every process when no acad process exists.
        If Not IsCivil3DRunning() Then Return myModules

        Dim myProcesses() As Process = Process.GetProcesses
        For Each p As Process In myProcesses
            If p.ProcessName = C3D_EXE_NAME Then
                Try
                    ' The first module is the executable. A process whose modules cannot be read
                    ' is passed over, and the later processes are still checked.
                    myModules.Add(p.Modules(0).FileName)
                Catch ex As Exception
                End Try
            End If

        Next
        Return myModules

    End Function

    ''' <summary>
    ''' Opens the Civil 3D executable. Optionally, can be used to open a Civil 3D drawing database
    ''' when called with a dwgFilename argument 
    ''' </summary>
    ''' <param name="dwgFilename">Optional name of the drawing to be opened when Civil 3D is launched</param>
    ''' <returns></returns>
    Public Function StartCivil3D(ByVal dwgFilename As String) As Boolean
        ' A missing or empty dwgFilename launches with only the imperial profile switches. An
        ' existing drawing is appended after them.
        Dim args As String = ""
        If File.Exists(dwgFilename) Then
            args = myC3D.ProfileImperial & " """ & dwgFilename & """"
        Else
            args = myC3D.ProfileImperial
        End If

        ' True means only that the launch request succeeded, not that the program has finished
        ' loading.
        If Not IsCivil3DInstalled() Then Return False
        Try
            Process.Start(myC3D.Path, args)
        Catch
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    '''  Closes Civil 3D.  If optional "AllVerisons:=TRUE", then it will close all Civil 3D processes, 
    ''' otherwise it will only close the processes of that have a matching Verion Year as stored in myC3D
    ''' </summary>
    ''' <param name="AllVersions"></param>
    ''' <returns></returns>
    Public Function StopCivil3D(Optional ByVal AllVersions As Boolean = False) As Boolean
        Dim cPath As String
        Dim isMatch As Boolean = False
        ' Nothing to stop counts as success.
        If Not IsCivil3DRunning() Then Return True

        Dim myProcesses() As Process = Process.GetProcesses
        For Each myProcess As Process In myProcesses
            If myProcess.ProcessName = C3D_EXE_NAME Then
                Try
                    cPath = myProcess.Modules(0).FileName
                Catch ex As Exception
                    Return False 'cannot read which release the process is
                End Try
                isMatch = False
                If AllVersions Then
                    isMatch = True
                Else
                    ' Same year-substring rule as IsCivil3DRunning(VersionYear).
                    If InStr(cPath, myC3D.VersionYear.ToString) > 0 Then isMatch = True
                End If
                If isMatch Then
                    Try
                        myProcess.Kill()
                    Catch ex As Exception
                        ' The first failed kill ends the loop, so any later matching processes are
                        ' left running.
                        Return False 'failed to terminate process
                    End Try

                End If


            End If
        Next

        Return True

    End Function

    Public Function DefaultProfileExists() As Boolean
        Return File.Exists(ProfilePath)
    End Function

    Public Sub InitializeCivil3D()

        myDialog.ProgressBarSetup(1, 3, 1)
        With myLog
            .WriteLine("")
            .WriteLine("----------------------------------------------------")
            .WriteLine("Initializing")
            .WriteLine(vbTab & "-> Civil 3D")
            .WriteLine(vbTab & "-> Profile:")
            .WriteLine(vbTab & vbTab & "=> " & ProfilePath)
        End With

        myDialog.ProgressUpdate("Initializing Applications", "Civil 3D")
        ' An empty name fails File.Exists, so the program starts with the imperial profile and no
        ' drawing.
        StartCivil3D("") ' bring up the OEM profile

        ' The profile is checked only after each 20 s wait, so this takes at least 20 s and at
        ' most 60 s. It exits early once Profile.aws exists.
        For i As Integer = 1 To 3
            Threading.Thread.Sleep(SLEEP_VALUE) ' wait for the default profile to appear
            If DefaultProfileExists() Then Exit For
        Next

        ' Kills only processes whose path contains the year. The profile check afterwards decides
        ' what is logged.
        StopCivil3D() ' for the specific version year
        If DefaultProfileExists() Then
            myLog.WriteLine(vbTab & vbTab & "=> Initialization successful")
        Else
            myLog.WriteLine(vbTab & vbTab & "=> Initialization failed")
        End If

        With myLog
            .WriteLine("----------------------------------------------------")
            .WriteLine("")
        End With
    End Sub

    Public Function IsProfileInstalled(ProfileName As String) As Boolean

        ' Example: ProfileName "C3D_Imperial" with 2024 gives "%APPDATA%\Autodesk\C3D
        ' 2024\enu\Support\Profiles\C3D_Imperial\Profile.aws".
        Dim PathName As String = Path.Combine(Path.Combine(Environ("APPDATA"),
                                       "Autodesk\C3D " & myC3D.VersionYear.ToString & "\enu\Support\Profiles\" & ProfileName), "Profile.aws")

        Return File.Exists(PathName)

    End Function

    ''' <summary>
    ''' A profile folder that does not exist still returns True. False is returned only when the
    ''' delete throws.
    ''' </summary>
    Public Function RemoveProfile(ProfileName As String) As Boolean
        Dim ReturnValue As Boolean = True
        Dim PathName As String = Path.Combine(Environ("APPDATA"),
                                      "Autodesk\C3D " & myC3D.VersionYear.ToString & "\enu\Support\Profiles\" & ProfileName)
        Try
            If Directory.Exists(PathName) Then
                Using myFolder As New clsFilesAndFolders
                    myFolder.DeleteFolder(PathName)
                End Using
            End If
        Catch
            ReturnValue = False
        End Try

        Return ReturnValue

    End Function

    Public Function IsCivil3DInitialized() As Boolean

        Dim pathName1 As String = Path.Combine(Environ("LOCALAPPDATA"), "Autodesk\C3D " & myC3D.VersionYear.ToString)
        Dim pathName2 As String = Path.Combine(Environ("APPDATA"), "Autodesk\C3D " & myC3D.VersionYear.ToString)
        ' Both the roaming and the local folder must exist.
        Return IO.Directory.Exists(pathName1) And IO.Directory.Exists(pathName2)

    End Function

    Public Function RemoveCivil3DUserAppDataFolders() As Boolean
        Dim pathName1 As String = Path.Combine(Environ("LOCALAPPDATA"), "Autodesk\C3D " & myC3D.VersionYear.ToString)
        Dim pathName2 As String = Path.Combine(Environ("APPDATA"), "Autodesk\C3D " & myC3D.VersionYear.ToString)

        Try
            ' Directory.Delete throws when a folder is missing, so an absent folder returns False.
            ' If the first delete succeeds and the second fails, the first folder stays deleted.
            Directory.Delete(pathName1, True)
            Directory.Delete(pathName2, True)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function


    Public Sub InitializeSSA()
        With myDialog
            .ProgressBarSetup(1, 3, 1)
            .ProgressUpdate("Initializing Applications", "Storm and Sanitary")
        End With

        With myLog
            .WriteLine("")
            .WriteLine("----------------------------------------------------")
            .WriteLine("Initializing")
            .WriteLine(vbTab & "-> Storm and Sanitary")
        End With

        StartSSA()

        ' A fixed wait with no check that the database was created before the program is killed.
        Threading.Thread.Sleep(SLEEP_VALUE_SSA)

        StopSSA()

        With myLog
            .WriteLine("----------------------------------------------------")
            .WriteLine("")
        End With
    End Sub

    Public Function IsStormAndSanitaryInitialized() As Boolean
        If Directory.Exists(myC3D.StormSanitaryDatabase) Then
            ' Only files directly in the database folder count; subfolders alone give False.
            Return (Directory.GetFiles(myC3D.StormSanitaryDatabase).ToList.Count > 0)
        Else
            Return False
        End If

    End Function

    Public Function IsStormAndSanitaryInstalled() As Boolean
        Return File.Exists(myC3D.StormSanitaryPath)
    End Function

    Public Function IsSSARunning() As Boolean
        Try
            Return Process.GetProcessesByName(SSA_EXE_NAME).Length > 0
        Catch
            Return False
        End Try
    End Function

    Public Function StartSSA() As Boolean
        If Not File.Exists(myC3D.StormSanitaryPath) Then Return False

        Try
            ' Started minimized so the window stays out of the way while it builds its database.
            Process.Start(New ProcessStartInfo() With {
               .FileName = myC3D.StormSanitaryPath,
                .WindowStyle = ProcessWindowStyle.Minimized})
        Catch
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Same rules as StopCivil3D: the year is matched as a substring of the path, and the first
    ''' failed kill stops the loop.
    ''' </summary>
    Public Function StopSSA(Optional ByVal AllVersions As Boolean = False) As Boolean
        Dim cPath As String
        Dim isMatch As Boolean = False

        If Not IsSSARunning() Then Return True

        Dim myProcesses() As Process = Process.GetProcesses
        For Each myProcess As Process In myProcesses
            If myProcess.ProcessName = SSA_EXE_NAME Then
                Try
                    cPath = myProcess.Modules(0).FileName
                Catch ex As Exception
                    Return False 'cannot read which release the process is
                End Try
                isMatch = False
                If AllVersions Then
                    isMatch = True
                Else
                    If InStr(cPath, myC3D.VersionYear.ToString) > 0 Then isMatch = True
                End If

                If isMatch Then
                    Try
                        myProcess.Kill()
                    Catch ex As Exception
                        Return False  'failed to terminate process
                    End Try

                End If


            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Civil3DParameters is a Structure, so callers get a copy, and changing it does not alter this
    ''' instance.
    ''' </summary>
    Public ReadOnly Property Civil3DProperties As Civil3DParameters
        Get
            Return myC3D
        End Get
    End Property

    ''' <summary>
    ''' "Other Profile". This is an instance of Civil3D, "attached" to a defined profile.
    ''' </summary>
    ''' <returns></returns>
    Public Property OtherProfileName As String
        Get
            Return Profile_Other
        End Get
        Set(value As String)
            Profile_Other = value
        End Set
    End Property

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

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

#End Region

End Class
