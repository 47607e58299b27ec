Imports System.Text.RegularExpressions
Imports Ionic.Zip
Imports Microsoft.Win32
Imports Updater = Update_DalnoLio_C3D

''' <summary>
''' One test's computer: Civil 3D 2026 (the stand-in in stubs/hosts), its own %TEMP%, %APPDATA%,
''' %LOCALAPPDATA% and working folder, an empty desktop, and a copy of stubs/kit that the test may
''' change before Serve zips it into the "web server" folder Www. The programs' INI beside their
''' executables is stubs/StandardDesktopConfiguration.ini pointed at this computer.
''' </summary>
Friend Class Machine
    Public Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Public Shared ReadOnly Stubs As String = Path.GetFullPath(Path.Combine(Bin, "../../../../stubs"))
    Public Shared ReadOnly Desktop As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
    Public Const PROFILE_KEY As String = "SOFTWARE\Autodesk\AutoCAD\R25.1\ACAD-9100:409\Profiles\<<2026dalnolio>>"
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "dalnolio-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Www As String = P("www")
    Public ReadOnly Kit As String = P("kit", "2026", "Stnd")
    Public ReadOnly IniFile As String = Path.Combine(Bin, "StandardDesktopConfiguration.ini")

    ''' <param name="initialized">Civil 3D and Storm and Sanitary have been started once already.</param>
    Public Sub New(Optional initialized As Boolean = True)
        For Each name In {"TEMP", "APPDATA", "LOCALAPPDATA"}
            Directory.CreateDirectory(P(name))
            Environment.SetEnvironmentVariable(name, P(name))
        Next
        Environment.CurrentDirectory = Root
        If Directory.Exists(Desktop) Then Directory.Delete(Desktop, True)
        Directory.CreateDirectory(Desktop)
        Registry.CurrentUser.DeleteSubKeyTree("Software\DalnoLio", False)
        Registry.CurrentUser.DeleteSubKeyTree(PROFILE_KEY, False)
        Copy(Path.Combine(Stubs, "kit"), P("kit"))
        Directory.CreateDirectory(Www)
        For Each name In {"update2026.txt", "whatsnew.html"}
            File.Copy(P("kit", name), Path.Combine(Www, name))
        Next
        File.WriteAllText(IniFile, File.ReadAllText(Path.Combine(Stubs, "StandardDesktopConfiguration.ini")).
            Replace("@ROOT@/run", Root).Replace("@ROOT@", Path.GetDirectoryName(Stubs)).Replace("http://127.0.0.1:8765", Www))
        If initialized Then
            Run(Path.Combine(Stubs, "hosts", "AutoCAD 2026", "acad.exe"), "/ld ""AutoCAD 2026\AecBase.dbx""")
            Run(Path.Combine(Stubs, "hosts", "SSA 2026", "StormSanitary.exe"), "")
        End If
    End Sub

    ''' <summary>A path in this computer's folder.</summary>
    Public Function P(ParamArray parts() As String) As String
        Return Path.Combine({Root}.Concat(parts).ToArray())
    End Function

    ''' <summary>A path in %APPDATA%\Autodesk.</summary>
    Public Function Autodesk(ParamArray parts() As String) As String
        Return Path.Combine({Root, "APPDATA", "Autodesk"}.Concat(parts).ToArray())
    End Function

    Public ReadOnly Property DeployedIni As String
        Get
            Return Autodesk("ApplicationPlugins", "DalnoLio.bundle", "Res", "deploywiconfig.ini")
        End Get
    End Property

    ''' <summary>Sets a key of the programs' INI, in the given section when the INI lacks it.</summary>
    Public Sub SetIni(key As String, value As String, Optional section As String = "C3D_2026_OPTIONS")
        Dim text As String = File.ReadAllText(IniFile)
        Dim line As New Regex("^" & key & "=.*$", RegexOptions.Multiline)
        text = If(line.IsMatch(text), line.Replace(text, key & "=" & value),
                  text.Replace("[" & section & "]", "[" & section & "]" & vbLf & key & "=" & value))
        File.WriteAllText(IniFile, text)
    End Sub

    ''' <summary>Zips the kit and the apps into Www, as the standards web server has them.</summary>
    Public Sub Serve()
        ZipFolder(P("kit", "2026"), Path.Combine(Www, "DalnoLioC3D2026.zip"))
        ZipFolder(P("kit", "apps"), Path.Combine(Www, "apps.zip"))
    End Sub

    ''' <summary>Puts the kit zip in the download folder only, as a refresh needs it.</summary>
    Public Sub DownloadedOnly()
        Serve()
        Directory.CreateDirectory(P("Downloads", "DalnoLio_2026"))
        File.Move(Path.Combine(Www, "DalnoLioC3D2026.zip"), P("Downloads", "DalnoLio_2026", "DalnoLioC3D2026.zip"))
    End Sub

    ''' <summary>Writes an executable shell script and returns its path.</summary>
    Public Function Script(name As String, body As String) As String
        File.WriteAllText(P(name), "#!/bin/sh" & vbLf & body & vbLf)
        Run("chmod", "+x """ & P(name) & """")
        Return P(name)
    End Function

    Public Shared Sub Run(program As String, arguments As String)
        Process.Start(New ProcessStartInfo(program, arguments) With {.UseShellExecute = False}).WaitForExit()
    End Sub

    Public Shared Function StartUpdater() As Updater.frmMain
        Dim form As Updater.frmMain = Updater.My.MyProject.Forms.frmMain
        form.Show()
        Return form
    End Function

    ''' <summary>Starts the updater and clicks Install or Refresh, which closes it when all went well.</summary>
    Public Shared Sub Deploy(button As Func(Of Updater.frmMain, Button))
        Dim form = StartUpdater()
        Try
            button(form).PerformClick()
            Assert.True(form.IsDisposed, form.lblMajor.Text & ": " & form.lblMinor.Text)
        Finally
            If Not form.IsDisposed Then form.Close()
        End Try
    End Sub

    ''' <summary>The log that a program wrote, once its form has closed.</summary>
    Public Function Log(title As String) As String
        Return File.ReadAllText(P("TEMP", "Privolix DOT", title, title & ".log"))
    End Function

    Private Shared Sub ZipFolder(folder As String, zipFilename As String)
        Using zip As New ZipFile
            zip.AddDirectory(folder)
            zip.Save(zipFilename)
        End Using
    End Sub

    Private Shared Sub Copy(source As String, target As String)
        Directory.CreateDirectory(target)
        For Each name In Directory.GetFiles(source)
            File.Copy(name, Path.Combine(target, Path.GetFileName(name)))
        Next
        For Each name In Directory.GetDirectories(source)
            Copy(name, Path.Combine(target, Path.GetFileName(name)))
        Next
    End Sub

End Class
