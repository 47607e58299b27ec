''' <summary>
''' Holds the local and remote locations of one release year's configuration zip and its date file,
''' and fetches, dates and unpacks that zip. SetVersionYear must run first, because it fills the
''' shared WebSettings record that every other member reads. A typical pass is DownloadDateFile,
''' then GetDateAndVersion or GetDate to read the release date, then DownloadStateKit to copy or
''' download the zip, then UnZipStateKit to extract it into the download folder. Errors come back as
''' message strings, with an empty string meaning success, and are also written to the shared log;
''' clsWebZip does the actual transfer and extraction.
''' </summary>
Public Class clsStateKit_Web_Server
    Implements IDisposable

    ''' <summary>
    ''' Local and Server Path and File information for StateKit Zip and Date file
    ''' </summary>
    Public Structure WebSettings
        Public VersionYear As Integer
        ''' <summary>
        ''' Bare file name taken from the last segment of webZipFilename; joined to downloadPath, it
        ''' gives localZipFilename.
        ''' </summary>
        Public zipFilename As String
        Public dateFilename As String
        Public downloadPath As String
        ''' <summary>
        ''' Path of an INI file whose modified date GetAlternateDate tries first as a fallback
        ''' release date.
        ''' </summary>
        Public downloadIni As String
        Public localDateFilename As String
        Public localZipFilename As String
        ''' <summary>
        ''' Source of the zip, either a URL or a LAN or local path; DownloadStateKit decides between
        ''' copying and downloading from its path type.
        ''' </summary>
        Public webZipFilename As String
        Public webDateFilename As String
    End Structure

    ''' <summary>
    ''' Web Server Attributes
    ''' </summary>
    Private myClassData As New WebSettings

    ' ----------------------------------------------------------------------------------------------------------------------------------------------------
    ' Class Properties
    ' ----------------------------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Web Server Settings - Local and Path settings
    ''' </summary>
    ''' <value>As WebSettings</value>
    ''' <returns>WebSettings</returns>
    ''' <remarks>WebSettings</remarks>
    Public Property WebServerSettings() As WebSettings
        Get
            ' WebSettings is a Structure, so Get hands back a copy: changing a field on the result
            ' leaves this object untouched, and a modified record must be assigned back whole
            ' through Set.
            Return myClassData
        End Get
        Set(ByVal value As WebSettings)
            myClassData = value
        End Set
    End Property

    ''' <summary>
    ''' Checks if the local zip file exists
    ''' </summary>
    ''' <returns>Boolean - Local Zip file exists</returns>
    Public ReadOnly Property LocalZipFileExists() As Boolean
        Get
            Return IO.File.Exists(myClassData.localZipFilename)
        End Get
    End Property
    Public ReadOnly Property LocalZipFilename() As String
        Get
            Return myClassData.localZipFilename
        End Get
    End Property

    Public ReadOnly Property LocalDownloadPath() As String
        Get
            Return myClassData.downloadPath
        End Get
    End Property

    Public Sub New()
        ' Cleared here; only SetVersionYear gives it a real path, so call SetVersionYear before
        ' any download, copy or unzip member.
        myClassData.localZipFilename = "" 'Allows to know if the local zip file has been downloaded
    End Sub

    ''' <summary>
    ''' Same File.Exists test as the LocalZipFileExists property, in method form.
    ''' </summary>
    Public Function LocalZipFilenameExists() As Boolean
        Return System.IO.File.Exists(myClassData.localZipFilename)
    End Function

    ''' <summary>
    ''' Sets up the version specific data from the version options file and settings
    ''' </summary>
    ''' <param name="versionOptions"></param>
    Public Sub SetVersionYear(ByVal versionOptions As clsAppOptions.VersionOptions)
        With myClassData
            Dim srcArray() As String
            Dim dateArray() As String

            .VersionYear = versionOptions.VersionYear
            ' The download folder is the global downloads folder plus the version's own subfolder;
            ' both the zip and its extracted contents end up here.
            .downloadPath = IO.Path.Combine(myGlobalOptions.DownloadsFolder, versionOptions.StateKitFolder_Download)
            .downloadIni = versionOptions.StateKitIni_Download
            .webZipFilename = versionOptions.StateKit_SourceZIP
            .webDateFilename = versionOptions.StateKit_DateFile
            ' Backslashes become slashes so one Split handles URLs and UNC or drive paths alike;
            ' for example folder\sub/Kit.zip splits into three parts and UBound picks Kit.zip,
            ' while a value with no separator is kept whole.
            srcArray = Split(Replace(.webZipFilename, "\", "/"), "/")
            dateArray = Split(Replace(.webDateFilename, "\", "/"), "/")
            .zipFilename = srcArray(UBound(srcArray))
            .dateFilename = dateArray(UBound(dateArray))

            ' The local date file path is used as the options give it, not built from
            ' downloadPath.
            .localDateFilename = versionOptions.StateKit_DateFile_Download
            .localZipFilename = IO.Path.Combine(.downloadPath, .zipFilename)

        End With
    End Sub

    ''' <summary>
    ''' Gets the Date and Version From the StateKit Zip File Download date ini
    ''' </summary>
    Public Sub GetDateAndVersion(ByRef zipDate As Date, ByRef zipVersion As String)
        ' Everything between the dashed banners goes to the shared log as one block, including the
        ' lines GetAlternateDate writes.
        With myLog
            Dim s As String

            .WriteLine("")
            .WriteLine("------------------------------------------------------")
            .WriteLine("Reading date file:")

            ' The fallbacks are set before reading, so the caller still gets the alternate date if
            ' the INI read or CDate fails; when only the date conversion throws, zipVersion
            ' already holds the INI value.
            zipDate = GetAlternateDate()
            zipVersion = ""

            If IO.File.Exists(myClassData.localDateFilename) Then
                Try
                    Using ini As New clsIniFile
                        ' Both keys come from the DATE_VERSION section; "01/01/1900" and "----"
                        ' are the values passed as the fallback arguments for the date and the
                        ' version.
                        s = ini.GetINIString(myClassData.localDateFilename, "DATE_VERSION", "DATE", "01/01/1900")
                        zipVersion = ini.GetINIString(myClassData.localDateFilename, "DATE_VERSION", "VERSION", "----")
                        myLog.WriteLine(vbTab & "From  -> " & myClassData.localDateFilename)
                        myLog.WriteLine(vbTab & "Date Value -> " & s)
                        myLog.WriteLine(vbTab & "Version Value -> " & zipVersion)
                        ' CDate parses with the current culture, so the INI date must be in a form
                        ' that culture accepts; a failure here is logged by the Catch.
                        zipDate = CDate(s)
                    End Using
                Catch ex As Exception
                    myLog.WriteError(ex.Message, "", "GetDateAndVersion")
                End Try
            Else
                myLog.WriteLine(vbTab & "-> Local Date file not found - using alternate date")
            End If

            .WriteLine("Reading Complete")
            .WriteLine("------------------------------------------------------")
        End With
    End Sub

    ''' <summary>
    ''' Gets the Date From the StateKit Zip File Download date file
    ''' </summary>
    ''' <returns>Date - either the date from a download date file or an alternate date</returns>
    Public Function GetDate() As Date
        Dim s As String
        Dim d As Date
        Dim reader As IO.StreamReader = Nothing

        With myLog
            .WriteLine("")
            .WriteLine("------------------------------------------------------")
            .WriteLine("Reading date file:")

            d = GetAlternateDate()

            If IO.File.Exists(myClassData.localDateFilename) Then
                Try
                    ' Unlike GetDateAndVersion, this reads the date file as plain text and parses
                    ' only its first line; Finally closes the reader whether or not parsing
                    ' succeeds.
                    reader = New IO.StreamReader(myClassData.localDateFilename)
                    s = reader.ReadLine()
                    myLog.WriteLine(vbTab & "From  -> " & myClassData.localDateFilename)
                    myLog.WriteLine(vbTab & "Value -> " & s)
                    d = CDate(s)
                Catch ex As Exception
                    myLog.WriteError(ex.Message, "", "GetDate")
                Finally
                    If reader IsNot Nothing Then reader.Close()
                End Try
            Else
                myLog.WriteLine(vbTab & "-> Local Date file not found - using alternate date")
            End If

            .WriteLine("Reading Complete")
            .WriteLine("------------------------------------------------------")

            Return d
        End With
    End Function

    Private Function GetAlternateDate() As Date
        ' Result kept when none of the cases below matches.
        Dim d As Date = CDate("01/01/1900")
        myLog.WriteLine(vbTab & "-> Checking alternate date")
        Try

            ' Select Case True takes the first test that holds, so the priority is: modified date
            ' of the download INI, else modified date of the local zip, else creation date of the
            ' Stnd subfolder of downloadPath. The time of day is dropped with .Date. If an
            ' exception occurs, it is logged and d keeps 1 January 1900.
            Select Case True
                Case IO.File.Exists(myClassData.downloadIni)
                    d = FileSystem.FileDateTime(myClassData.downloadIni).Date

                Case IO.File.Exists(myClassData.localZipFilename)
                    d = FileSystem.FileDateTime(myClassData.localZipFilename).Date

                Case IO.Directory.Exists(IO.Path.Combine(myClassData.downloadPath, "Stnd"))
                    d = IO.Directory.GetCreationTime(IO.Path.Combine(myClassData.downloadPath, "Stnd")).Date

            End Select
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsWeb-Server", "GetAlternateDate")
        End Try
        myLog.WriteLine(vbTab & "-> Alternate Date: " & d.ToShortDateString())

        Return d
    End Function


    ''' <summary>
    ''' Opens the URL with the system's default handler through clsWebZip.OpenURL and returns an
    ''' empty string or the exception message.
    ''' </summary>
    Public Function ShowWebPage(ByVal webURL As String) As String
        Using myZip As New clsWebZip
            Return (myZip.OpenURL(webURL))
        End Using
    End Function


    Public Function DownloadFile(ByVal WebPath As String, ByVal LocalPath As String) As String
        Dim s As String = ""

        With myLog
            .WriteLine("")
            .WriteLine(vbTab & "Downloading file:")
            .WriteLine(vbTab & vbTab & "From  -> " & WebPath)
            .WriteLine(vbTab & vbTab & "To    -> " & LocalPath)
            .WriteLine(vbTab & vbTab & "Start -> " & Date.Now.ToLongTimeString)
        End With

        Try
            ' The old copy is deleted first so that a failed download cannot leave a stale file
            ' that passes later existence checks; if it cannot be removed, the method returns at
            ' once without downloading.
            If IO.File.Exists(LocalPath) Then
                IO.File.Delete(LocalPath)
            End If
        Catch ex As Exception
            myLog.WriteError(ex.Message, "", "")
            Return ("Exception removing existing file: " & ex.Message & vbNewLine & LocalPath)
        End Try

        Using myZip As New clsWebZip
            s = myZip.DownloadFile(WebPath, LocalPath)
        End Using
        myLog.WriteLine(vbTab & "End   -> " & Date.Now.ToLongTimeString)
        ' A non-empty result is an error; both paths are appended before logging and returning it,
        ' so the message shows which transfer failed.
        If s.Length > 0 Then
            s = s & vbNewLine & WebPath & vbNewLine & LocalPath
            myLog.WriteError(s, "", "")
        End If
        myLog.WriteLine("Download Completed")
        myLog.WriteLine("------------------------------------------------------")

        Return s

    End Function


    Public Function DownloadDateFile() As String

        With myLog
            .WriteLine("")
            .WriteLine("------------------------------------------------------")
            .WriteLine("Date File")

            ' Fetches webDateFilename to localDateFilename through DownloadFile; the result is
            ' empty on success.
            Return (DownloadFile(myClassData.webDateFilename, myClassData.localDateFilename))
        End With

    End Function


    Public Function DownloadStateKit() As String
        Dim s As String = ""

        With myLog
            .WriteLine("")
            .WriteLine("------------------------------------------------------")
            .WriteLine("StateKit Zip File")
        End With
        ' The progress bar runs from 0 to 3 in steps of 1; the unzip later sets it up again for
        ' the entry count.
        myDialog.ProgressBarSetup(0, 3, 1)
        myDialog.ProgressUpdate("Downloading Configuration Zip file for C3D " & myClassData.VersionYear.ToString, " Please wait")

        'Remember - the WebServerPath is set in the InitOptions file - Updates Section.

        '****************
        'Since most of the StateKit files are now being stored on the LAN
        '   if need be we'll check to see how to download (server or URL),
        '   set the correct download path, and act appropriately.
        '
        'Latest Release year has the Zip file stored on the DALNOLIO Server
        Dim zipPath As String = myClassData.webZipFilename

        Dim pType As clsFilesAndFolders.PathType
        Try
            ' Removing the old zip matters for the copy branch, because File.Copy in
            ' CopyStateKitFromServer does not overwrite and would throw if the file were still
            ' there. A delete failure is returned as the bare exception message and is not logged.
            If IO.File.Exists(myClassData.localZipFilename) Then
                IO.File.Delete(myClassData.localZipFilename)
            End If
        Catch ex As Exception
            Return (ex.Message)
        End Try
        Using foldersNfiles As New clsFilesAndFolders
            pType = foldersNfiles.GetPathType(zipPath)
        End Using
        ' UNC shares, mapped drives and local drives are copied as files; any other path type is
        ' downloaded as a URL.
        If pType = clsFilesAndFolders.PathType.LAN_UNC Or pType = clsFilesAndFolders.PathType.LAN_DRIVE Or pType = clsFilesAndFolders.PathType.LOCAL_DRIVE Then
            s = CopyStateKitFromServer(zipPath, myClassData.localZipFilename)
        Else
            s = DownloadFile(zipPath, myClassData.localZipFilename)
        End If
        ' The transfer's own error is returned first; with no error, a missing local zip is still
        ' reported as a failure, and otherwise the empty string signals success.
        Select Case True
            Case s.Length > 0
                Return s
            Case Not IO.File.Exists(myClassData.localZipFilename)
                Return ("Local Zip File Download not found")
        End Select

        Return (s)
    End Function

    Public Function CopyStateKitFromServer(ByVal WebPath As String, ByVal LocalPath As String) As String
        Dim s As String = ""

        With myLog
            .WriteLine("")
            .WriteLine(vbTab & "Copying file:")
            .WriteLine(vbTab & vbTab & "From  -> " & WebPath)
            .WriteLine(vbTab & vbTab & "To    -> " & LocalPath)
            .WriteLine(vbTab & vbTab & "Start -> " & Date.Now.ToLongTimeString)
        End With

        Try
            ' A missing source is reported as a message rather than an exception; the target's
            ' parent folder is created first because File.Copy does not create folders.
            If IO.File.Exists(WebPath) Then
                Dim localDir As String = (IO.Directory.GetParent(LocalPath)).ToString
                If Not IO.Directory.Exists(localDir) Then
                    IO.Directory.CreateDirectory(localDir)
                End If
                IO.File.Copy(WebPath, LocalPath)
                s = ""
            Else
                s = "Configuration Zip file not found on LAN"
            End If
        Catch ex As Exception
            ' Any exception, including one from an existing target file, becomes the returned
            ' message and is logged.
            s = ex.Message
            myLog.WriteError(s, "clsStateKit-Web-Server", "CopyStateKitFromServer")
        End Try

        Return (s)
    End Function

    ' ----------------------------------------------------------------------------------------------------
    ' Unzip Functions
    ' ----------------------------------------------------------------------------------------------------
    Private Function UnZipFile(ByVal ZipFilename As String, ByVal UnZipPath As String) As String
        Dim result As String = ""
        With myLog
            .WriteLine("")
            .WriteLine("------------------------------------------------------")
            .WriteLine("Unzipping zip file:")
            .WriteLine(vbTab & "Zip File  -> " & ZipFilename)
            .WriteLine(vbTab & "To Folder -> " & UnZipPath)

            .WriteLine(vbTab & "Start -> " & Date.Now.ToLongTimeString)
        End With

        Using myZip As New clsWebZip
            ' Extraction is handed to clsWebZip.UnZipFile, which reports problems as a returned
            ' string instead of throwing.
            result = myZip.UnZipFile(ZipFilename, UnZipPath)
        End Using

        myLog.WriteLine(vbTab & "End   -> " & Date.Now.ToLongTimeString)
        If result.Length > 0 Then
            myLog.WriteError(result, "", "")
        End If

        myLog.WriteLine("Unzip Completed")
        myLog.WriteLine("------------------------------------------------------")

        Return result
    End Function

    Public Function UnZipStateKit() As String
        myLog.WriteLine("")
        myLog.WriteLine("------------------------------------------------------")
        myLog.WriteLine("StateKit Zip File")

        ' Extracts into downloadPath, which is the same folder that holds the zip, since
        ' SetVersionYear builds localZipFilename from it.
        Return (UnZipFile(myClassData.localZipFilename, myClassData.downloadPath))
    End Function

#Region "IDisposable Support"

    Private disposedValue As Boolean

    ''' <summary>
    ''' The class holds no disposable resources, so this only records that Dispose ran; that is
    ''' enough for callers to wrap it in Using blocks.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

#End Region

End Class
