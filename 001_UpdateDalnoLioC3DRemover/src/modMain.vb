Imports System.IO

Module modMain

    Public Const DEFAULT_VERSION As String = "2026"
    Public Const DEFAULT_INI As String = "StandardDesktopConfiguration.ini"

    Public VERBOSE_LOG_FILE As Boolean
    ''' <summary>
    ''' Together with App_Temp_Path, this puts the log at
    ''' %TEMP%\&lt;CompanyName&gt;\&lt;Title&gt;\&lt;Title&gt;.log.
    ''' </summary>
    Private ReadOnly LOG_FILENAME As String = My.Application.Info.Title & ".log"
    Public myLog As clsLogFile
    Public myC3DInit As clsCivil3D_Initalization
    Public myC3DConfig As clsCivil3D_Configuration
    Public myAppOptions As clsAppOptions
    Public myGlobalOptions As clsAppOptions.GlobalOptions
    Public myVersionOptions As clsAppOptions.VersionOptions
    Public myDialog As clsFormDialogs
    Public myC3DApps As clsCivil3D_Apps
    Public App_Temp_Path As String
    Public UpdateFileChecks As Integer      'years of update files
    ''' <summary>
    ''' Starts as 2026, the integer value of DEFAULT_VERSION.
    ''' </summary>
    Public Civil3DYear As Integer = CInt(DEFAULT_VERSION)

    ''' <summary>
    ''' Opens the log in the temp folder and reads the options: -ini=, else the INI beside the
    ''' executable, else the defaults. Returns "" or the error message.
    ''' </summary>
    Public Function MainStart() As String
        ' The temp folder has to exist before the log is opened inside it; on failure MainStart
        ' returns before myLog is assigned, which is why MainEnd swallows errors.
        MainStart = CreateTempFolder()
        If MainStart.Length > 0 Then Exit Function

        myLog = New clsLogFile
        With myLog
            .OpenFile_ForWrite(Path.Combine(App_Temp_Path, LOG_FILENAME))
            .WriteHeader()
            .WriteLine("")
        End With
        VERBOSE_LOG_FILE = False
        ' btnRemove_Click uses these shared objects; Load leaves Remove enabled only when
        ' MainStart returned "", and by then all of them exist.
        myAppOptions = New clsAppOptions
        myC3DInit = New clsCivil3D_Initalization
        myC3DConfig = New clsCivil3D_Configuration
        myDialog = New clsFormDialogs
        myC3DApps = New clsCivil3D_Apps

        Dim sIniFile As String = myAppOptions.ParseCommandLine()
        ' Both Nothing and "" from ParseCommandLine fall back to the INI beside the executable.
        If String.IsNullOrEmpty(sIniFile) Then sIniFile = Path.Combine(My.Application.Info.DirectoryPath, DEFAULT_INI)
        ' A named INI that does not exist is not an error: the default dictionary is built
        ' instead.
        If File.Exists(sIniFile) Then
            myAppOptions.BuildDictionaryFromIni(sIniFile)
        Else
            myAppOptions.BuildDefaultDictionary()
        End If
        myGlobalOptions = myAppOptions.GlobalSettings
        ' ReadINI takes the defaults itself when the INI is missing.
        If myGlobalOptions.StateKit_HasApps Then myC3DApps.ReadINI(sIniFile)
    End Function

    'Closes the log file
    Public Sub MainEnd()
        Try
            myLog.CloseFile_ForWrite()
        Catch
        End Try
    End Sub

    Public Function VersionID() As String
        VersionID = " - Version: " & My.Application.Info.Version.ToString
    End Function

    Private Function CreateTempFolder() As String
        Try
            App_Temp_Path = Path.Combine(Environ("TEMP"), My.Application.Info.CompanyName & "\" & My.Application.Info.Title)
            ' An existing folder is kept and handed to DeleteFilesFromFolder; a missing one is
            ' created, so the log has a folder either way.
            If Directory.Exists(App_Temp_Path) Then
                Using fil As New clsFilesAndFolders
                    fil.DeleteFilesFromFolder(App_Temp_Path)
                End Using
            Else
                Directory.CreateDirectory(App_Temp_Path)
            End If
            Return ""
        Catch ex As Exception
            ' Any exception, such as a path that cannot be created, becomes the message that Load
            ' shows.
            Return ex.Message
        End Try
    End Function

End Module
