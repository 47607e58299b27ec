' Wraps System.Net and the Ionic.Zip library: it lists an FTP folder, opens URLs and mail drafts
' through the shell, downloads files with WebClient, extracts archives and builds new ones.
' Results are strings, empty for success and an exception message otherwise, except
' GetFTPDirectoryList, which lets exceptions reach the caller. The myZip field is the shared
' state: CreateZipFile sets it, the AddToZipFile overloads and the one-argument UnZipFile read it,
' so CreateZipFile has to be called first, and Dispose releases it. Every extract overload checks
' each entry with IsWithinFolder, and entries whose names resolve outside the target folder are
' not written.
Imports System.Net
Imports Ionic.Zip
Imports System.IO

Public Class clsWebZip
   Implements IDisposable

   ''' <summary>
   ''' Archive created by CreateZipFile; it stays Nothing until then.
   ''' </summary>
   Private myZip As ZipFile


   Public Function GetFTPDirectoryList(ByVal ftpAddress As String, Optional Username As String = "", Optional Password As String = "", Optional FilterType As String = "") As List(Of String)

      Dim returnList As New List(Of String)
      Dim result As String

      ' WebRequest.Create returns an FtpWebRequest only for ftp: addresses, so for any other
      ' scheme the DirectCast throws and the exception reaches the caller.
      Dim ftpRequest As FtpWebRequest = DirectCast(WebRequest.Create(ftpAddress), FtpWebRequest)
      ftpRequest.Method = System.Net.WebRequestMethods.Ftp.ListDirectory

      ' Credentials are attached only when a user name is given; otherwise the request goes out
      ' without explicit credentials.
      If Username.Length > 0 Then
         ftpRequest.Credentials = New NetworkCredential(Username, Password)
      End If

      Dim response As FtpWebResponse = DirectCast(ftpRequest.GetResponse, FtpWebResponse)
      Dim responseStream As Stream = response.GetResponseStream

      Using responseReader As New StreamReader(responseStream)
         ' EndOfStream waits for the next network read, where Peek gives -1 while data is pending.
         While Not responseReader.EndOfStream
            ' The filter is compared with Path.GetExtension exactly, dot included and
            ' case-sensitive: FilterType ".zip" keeps a.zip but not a.ZIP or a.zipx.
            If FilterType.Length > 0 Then
               result = responseReader.ReadLine
               If Path.GetExtension(result) = FilterType Then
                  returnList.Add(result)
               End If
            Else
               returnList.Add(responseReader.ReadLine)
            End If
         End While
      End Using

      response.Close()

      Return returnList

   End Function

   Public Function OpenURL(ByVal strURL As String) As String
      Try
         ' Process.Start passes the string to the shell, which opens it with the associated
         ' program; any launch failure is returned as text.
         System.Diagnostics.Process.Start(strURL)
         Return ""
      Catch ex As Exception
         Return ("OpenURL Exception: " & ex.Message())
      End Try
   End Function

   'Launch default email client - with subject and body text
   ''' <summary>
   ''' Launches the default email client and populates subject and body text
   ''' </summary>
   ''' <param name="EmailAddress">String: the email address to send the email to</param>
   ''' <param name="Subject">String:: the subject of the email</param>
   ''' <param name="Body">String: the body of the email</param>
   ''' <returns>String results:: empty if no problems occurred, otherwise returns error message</returns>
   Public Function OpenEmail(ByVal EmailAddress As String, Optional ByVal Subject As String = "", Optional ByVal Body As String = "") As String
      Try
         Dim Email As String = EmailAddress

         ' The prefix test ignores case, so MAILTO:X is left as it is. For example, address X with
         ' subject "Hi there" and body "ok" gives mailto:X?subject=Hi%20there&body=ok; with no
         ' subject, the body takes the "?" instead.
         If LCase(Left(Email, 7)) <> "mailto:" Then
            Email = "mailto:" & Email
         End If

         If Subject <> "" Then
            Email = Email & "?subject=" & Uri.EscapeDataString(Subject)
         End If

         If Body <> "" Then
            Email = Email & IIf(Subject = "", "?", "&")
            Email = Email & "body=" & Uri.EscapeDataString(Body)
         End If

         System.Diagnostics.Process.Start(Email)
         Return ("")

      Catch ex As Exception
         Return ("Open Email Exception: " & ex.Message())
      End Try
   End Function


   Public Function DownloadFile(ByVal baseURLAddress As String, ByVal fileName As String, ByVal outPath As String) As String
      Try
         ' WebClient resolves fileName against BaseAddress, so fileName can be given relative to
         ' baseURLAddress.
         Using myClient As New WebClient With {.BaseAddress = baseURLAddress}
            myClient.DownloadFile(fileName, outPath)
         End Using

         If IO.File.Exists(outPath) Then
            Return ""
         Else
            Return ("Unknown error: File not downloaded")
         End If

      Catch ex As Exception
         Return ("Downloading File Exception: " & ex.Message())
      End Try
   End Function


   Public Function DownloadFile(ByVal inFileURL As String, ByVal outFilePath As String) As String
      Dim myClient As WebClient = Nothing
      Dim saveFolder As String = Path.GetDirectoryName(outFilePath)
      Try
         ' GetDirectoryName gives an empty string for a bare file name; in that case no folder is
         ' created and the path is used as it stands.
         If saveFolder.Length > 0 AndAlso Not Directory.Exists(saveFolder) Then
            Directory.CreateDirectory(saveFolder)
         End If
      Catch ex As Exception
         Return ("Downloading File Exception: " & ex.Message())
      End Try

      Try
         myClient = New WebClient
         ' DoEvents lets the UI process pending messages before and after the blocking download.
         My.Application.DoEvents()
         myClient.DownloadFile(inFileURL, outFilePath)
         My.Application.DoEvents()

         ' Success is reported only if the target file exists once the download returns.
         If IO.File.Exists(outFilePath) Then
            Return ""
         Else
            Return ("Unknown error: File not downloaded")
         End If

      Catch ex As Exception
         Return ("Downloading File Exception: " & ex.Message())
      Finally
         If myClient IsNot Nothing Then myClient.Dispose()
      End Try
   End Function

   Public Function UnZipFile(ByVal zipFileName As String, ByVal unzipPath As String, ByVal FileToExtract As String) As String
      ' Entry names use forward slashes, so the requested path is converted before the
      ' case-insensitive match. Only the first matching entry is handled, and a name that is not
      ' found or resolves outside the folder still returns an empty string.
      Dim iFilename As String = Replace(FileToExtract, "\", "/")
      Try
         Using zipfile As ZipFile = ZipFile.Read(zipFileName)
            Dim e As ZipEntry
            For Each e In zipfile
               If StrComp(e.FileName, iFilename, CompareMethod.Text) = 0 Then
                  If Not IsWithinFolder(unzipPath, e.FileName) Then
                     Exit For
                  End If
                  e.Extract(unzipPath, ExtractExistingFileAction.OverwriteSilently)
                  System.Threading.Thread.Sleep(2)
                  Exit For
               End If
            Next
         End Using
         Return ("")
      Catch ex As Exception
         Return ("UnZip Exception: " & ex.Message())
      End Try
   End Function

   Public Function UnZipFile(ByVal zipFileName As String, ByVal unzipPath As String) As String
      Try
         Using zipfile As ZipFile = ZipFile.Read(zipFileName)
            ' The bar length is the entry count plus 2, with one step per entry.
            myDialog.ProgressBarSetup(0, zipfile.Count + 2, 1)
            myDialog.ProgressUpdate("Extracting Package Files", zipFileName)
            Dim s As String
            Dim e As ZipEntry
            For Each e In zipfile
               s = Path.Combine(unzipPath, e.FileName)
               If VERBOSE_LOG_FILE Then
                  myLog.WriteLine(vbTab & e.FileName)
                  myDialog.ProgressUpdate("Extracting Package Files", Path.GetFileName(s))
               Else
                  myDialog.ProgressUpdate("", "")
               End If
               ' Entries that resolve outside unzipPath are logged and skipped; for the others,
               ' any existing target is deleted and then the entry is extracted in its place.
               If Not IsWithinFolder(unzipPath, e.FileName) Then
                  myLog.WriteLine(vbTab & "Skipped entry outside extraction folder: " & e.FileName)
                  Continue For
               End If
               If IO.File.Exists(s) Then
                  IO.File.Delete(s)
               End If
               e.Extract(unzipPath, ExtractExistingFileAction.OverwriteSilently)
               ' An entry named _placeholder_ is deleted right after extraction, so only the
               ' folder it was stored in remains; this lets the package carry otherwise empty
               ' folders.
               If StrComp(Path.GetFileName(s), "_placeholder_", CompareMethod.Text) = 0 Then
                  If IO.File.Exists(s) Then
                     IO.File.Delete(s)
                  End If
               End If
            Next
         End Using
         Return ("")
      Catch ex As Exception
         myLog.WriteError("UnZip Exception: " & ex.Message, "clsWebZip", "UnZipFile")
         Return ("UnZip Exception: " & ex.Message())
      End Try
   End Function

   Public Function UnZipFile(ByVal unzipPath As String) As String
      Try
         ' Reopens the archive from the file saved by CreateZipFile; if that was never called,
         ' myZip is Nothing and the resulting exception comes back as the UnZip message.
         Using zipfile As ZipFile = ZipFile.Read(myZip.Name)
            myDialog.ProgressBarSetup(0, zipfile.Count + 2, 1)
            myDialog.ProgressUpdate("Extracting Package Files", "Please Wait")
            myLog.WriteLine("Extracting files from zip")

            Dim e As ZipEntry
            For Each e In zipfile
               If VERBOSE_LOG_FILE Then
                  myLog.WriteLine(vbTab & e.FileName)
                  myDialog.ProgressUpdate("Extracting Package Files", e.FileName)
               Else
                  myDialog.ProgressUpdate("", "")
               End If
               If Not IsWithinFolder(unzipPath, e.FileName) Then
                  myLog.WriteLine(vbTab & "Skipped entry outside extraction folder: " & e.FileName)
                  Continue For
               End If
               e.Extract(unzipPath, ExtractExistingFileAction.OverwriteSilently)
               Threading.Thread.Sleep(2)
            Next
         End Using
         Return ("")
      Catch ex As Exception
         myLog.WriteError("UnZip Exception: " & ex.Message, "clsWebZip", "UnZipFile")
         Return ("UnZip Exception: " & ex.Message())
      End Try
   End Function

   Private Function IsWithinFolder(ByVal folder As String, ByVal entryName As String) As Boolean
      Try
         ' An empty folder means the current directory. The base is made to end in exactly one
         ' separator, so C:\out does not accept C:\outer\x. Example: with folder C:\out, entry
         ' sub\a.txt resolves to C:\out\sub\a.txt and passes, ..\x.txt resolves to C:\x.txt and
         ' fails, and "." resolves to C:\out and passes through the second comparison.
         Dim basePath As String = If(String.IsNullOrEmpty(folder), Directory.GetCurrentDirectory(), Path.GetFullPath(folder))
         basePath = basePath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
         Dim target As String = Path.GetFullPath(Path.Combine(basePath, entryName))
         Return target.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(target & Path.DirectorySeparatorChar, basePath, StringComparison.OrdinalIgnoreCase)
      Catch ex As Exception
         ' Names that GetFullPath rejects count as outside, so the caller skips them.
         Return False
      End Try
   End Function

   Public Function CreateZipFile(ByVal ZipFileName As String) As String
      Try
         If File.Exists(ZipFileName) Then
            File.Delete(ZipFileName)
         End If
         ' An empty archive is saved at once so that the later parameterless Save calls in
         ' AddToZipFile write to this same file name.
         myZip = New ZipFile
         myZip.Save(ZipFileName)

         If File.Exists(ZipFileName) Then
            Return ("")
         Else
            Return ("CreateZipFile: Unkown error creating zip file")
         End If
      Catch ex As Exception
         Return ("CreateZipFile Exception: " & ex.Message())
      End Try
   End Function

   Public Function AddToZipFile(ByVal fileName As String) As String
      Dim res As String = "AddToZipFile: File not found - " & fileName
      Try
         If File.Exists(fileName) Then
            ' Each single add saves the archive immediately; a missing file falls through to the
            ' not-found message held in res.
            myZip.AddFile(fileName)
            myZip.Save()
            Return ("")
         End If
      Catch ex As Exception
         Return ("AddToZipFile Exception: " & ex.Message())
      End Try
      Return res
   End Function

   Public Function AddToZipFile(ByVal fileArray() As String) As String
      Try
         Dim i As Integer
         For i = 0 To UBound(fileArray)
            ' Missing files are skipped silently, and the archive is saved once after the loop.
            If File.Exists(fileArray(i)) Then
               myZip.AddFile(fileArray(i))
            End If
         Next i
         myZip.Save()
         Return ("")
      Catch ex As Exception
         Return ("AddToZipFile Exception: " & ex.Message())
      End Try
   End Function

   Public Function AddToZipFile(ByVal fileArray() As String, ByVal sourcePathToRemove As String) As String
      Try
         Dim i As Integer
         Dim s As String
         Dim fn As String
         For i = 0 To UBound(fileArray)
            If File.Exists(fileArray(i)) Then
               fn = Path.GetFileName(fileArray(i))
               ' The folder inside the archive is the file's path with sourcePathToRemove cut out
               ' and the file name cut off, so C:\src\a\b.txt with C:\src\ gives a\. Replace is
               ' case-sensitive and removes every occurrence.
               s = Replace(fileArray(i), sourcePathToRemove, "")
               s = Left(s, s.Length - fn.Length)
               myZip.AddFile(fileArray(i), s)
            End If
         Next
         myZip.Save()
         Return ("")
      Catch ex As Exception
         Return ("AddToZipFile Exception: " & ex.Message())
      End Try
   End Function

#Region "IDisposable Support"

   Private disposedValue As Boolean

   Protected Overridable Sub Dispose(ByVal disposing As Boolean)
      If Not Me.disposedValue Then
         ' Releases the archive created by CreateZipFile, if there is one.
         If myZip IsNot Nothing Then myZip.Dispose()
      End If
      Me.disposedValue = True
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
   End Sub

#End Region

End Class
