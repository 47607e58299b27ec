''' <summary>
''' Upgrader options: the INI named on the command line, and where the upgrade zip is.
''' </summary>
Public Class clsAppOptions

    Const INI_SECTION_UPGRADE As String = "UPGRADE_OPTIONS"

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
            For Each CmdLine As String In Environment.GetCommandLineArgs
                Select Case True
                    Case InStr(CmdLine, KeySwitch & KeyIni, CompareMethod.Text) > 0
                        ' The path is all that follows the first "="; without one no INI is named.
                        Return If(InStr(CmdLine, "=") > 0, Mid(CmdLine, InStr(CmdLine, "=") + 1), "")
                    Case InStr(CmdLine, KeySwitch & "?", CompareMethod.Text) > 0
                        MsgBox(My.Application.Info.ProductName & " usage:" & vbCrLf &
                                "[-ini=<full path to parameter ini file>]" &
                                    "Optional .ini file containing the path or URL of the upgrade zip file")
                        Return Nothing
                End Select
            Next
        End If
        'if no requested options, pass empty string
        Return ""

    End Function

    ''' <summary>
    ''' Returns the path or URL of the upgrade zip file: SourcePath in [UPGRADE_OPTIONS], else
    ''' DEFAULT_SOURCEPATH.
    ''' </summary>
    Public Function ReadIni(ByVal iniFilename As String) As String
        Using myIniFile As New clsIniFile
            ReadIni = myIniFile.GetINIString(iniFilename, INI_SECTION_UPGRADE, "SourcePath", DEFAULT_SOURCEPATH)
        End Using
        myLog.WriteLine("Upgrade source from " & iniFilename & ": " & ReadIni)
    End Function

    ''' <summary>
    ''' Only the values that the shared download class reads.
    ''' </summary>
    Public Structure GlobalOptions
        Dim DownloadsFolder As String
    End Structure

    Public Structure VersionOptions
        Dim VersionYear As Integer
        Dim StateKit_SourceZIP As String
        Dim StateKit_DateFile As String
        Dim StateKit_DateFile_Download As String
        Dim StateKitFolder_Download As String
        Dim StateKitIni_Download As String
    End Structure

End Class
