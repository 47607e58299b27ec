Imports Microsoft.Win32
Imports Updater = Update_DalnoLio_C3D

''' <summary>
''' The updater's start, Install, Refresh, automatic run, pages and detailed log, through its
''' frmMain, and the rules they rest on.
''' </summary>
Public Class UpdaterTests

    ''' <summary>
    ''' Start shares Machine's default form instance, so each test reaches the same frmMain that
    ''' Deploy uses.
    ''' </summary>
    Private Shared Function Start() As Updater.frmMain
        Return Machine.StartUpdater()
    End Function

    Private Shared Sub Close(form As Updater.frmMain)
        ' A form that closed itself after a successful run is left alone.
        If Not form.IsDisposed Then form.Close()
    End Sub

    Private Shared Function Row(form As Updater.frmMain) As String()
        ' The text of each cell of the first row, left to right, so a whole row can be compared at
        ' once.
        Return (From cell As ListViewItem.ListViewSubItem In form.lvCivil3DVersions.Items(0).SubItems Select cell.Text).ToArray()
    End Function

    ' Start and scan, then Exit
    <Fact>
    Public Sub Start_ListsInstalledVersionWithItsPendingUpdateSelected()
        Dim pc As New Machine()
        Dim form = Start()
        Try
            Assert.Equal(1, form.lvCivil3DVersions.Items.Count)
            ' With nothing deployed yet, the status carries the served date from update2026.txt
            ' and the last two cells stay empty; compare the up-to-date row in the scan test.
            Assert.Equal({"Civil 3D 2026", "True", "True", "Update Pending - 12/01/2026", "", ""}, Row(form))
            ' The pending row starts selected, unlike the up-to-date row in the scan test.
            Assert.True(form.lvCivil3DVersions.Items(0).Selected)
            Assert.Equal("Select version(s) to install", form.lblMinor.Text)
            Assert.True(form.btnWhatsNew.Visible)
            ' Refresh stays hidden while no kit zip sits in the download folder.
            Assert.False(form.btnRepair.Visible)
            Using config As New Updater.clsCivil3D_Configuration
                ' IsProfileInstalled is asked only after SetVersion picks 2026.
                config.SetVersion(2026)
                Assert.True(config.IsProfileInstalled("C3D_Imperial"))
            End Using
        Finally
            form.btnExit.PerformClick()
        End Try
        ' Exit disposes the form, which lets the log be read whole.
        Assert.True(form.IsDisposed)
        Assert.Contains("End of log file for: Update DalnoLio C3D", pc.Log("Update DalnoLio C3D"))
    End Sub

    ' On a computer where Civil 3D and Storm and Sanitary were never started
    <Fact>
    Public Sub Install_DeploysTheSelectedVersionAndCloses()
        ' Neither host program is run first, so the LOCALAPPDATA folder and the Storm and Sanitary
        ' database checked below have to come from the install itself.
        Dim pc As New Machine(initialized:=False)
        pc.Serve()
        ' Both scripts append to scripts.log in the working folder, which Machine set to its root,
        ' so the file's two lines prove the order: before, then after.
        pc.SetIni("ScriptToRunBeforeUpdate", pc.Script("before.sh", "echo before >> scripts.log"))
        pc.SetIni("ScriptToRunAfterUpdate", pc.Script("after.sh", "echo after >> scripts.log"))
        ' A stale profile value that the install must clear, as the null check on this key
        ' expects.
        Registry.CurrentUser.CreateSubKey(Machine.PROFILE_KEY).SetValue("ACAD", "old profile")

        Machine.Deploy(Function(form) form.btnInstall)
        Assert.True(File.Exists(pc.Autodesk("C3D 2026", "enu", "Support", "Profiles", "C3D_Imperial", "Profile.aws")))
        Assert.True(Directory.Exists(pc.P("LOCALAPPDATA", "Autodesk", "C3D 2026")))
        Assert.Single(Directory.GetFiles("C:\ProgramData\Autodesk\SSA 2026\Database"))
        Assert.Equal("before" & vbLf & "after" & vbLf, File.ReadAllText(pc.P("scripts.log")))
        Assert.True(File.Exists(pc.DeployedIni))
        ' The deployed date file's first line is the served date.
        Assert.Equal("12/01/2026", File.ReadAllLines(Path.Combine(Path.GetDirectoryName(pc.DeployedIni), "deploywiconfig_2026_Date.txt"))(0))
        Assert.True(File.Exists(pc.Autodesk("C3D 2026", "enu", "Template", "DalnoLio.dwt")))
        Assert.True(File.Exists(pc.P("Stnd", "Apps", "ReadMe.txt")))
        ' Sorted because GetFiles gives no set order.
        Assert.Equal({"Civil 3D 2026.lnk", "DalnoLio Civil 3D Apps.lnk", "DalnoLio Standards 2026.lnk", "Update DalnoLio C3D.lnk"},
                     Directory.GetFiles(Machine.Desktop).Select(AddressOf Path.GetFileName).OrderBy(Function(name) name))
        Assert.Null(Registry.CurrentUser.OpenSubKey(Machine.PROFILE_KEY))
        Assert.Equal("2026dalnolio", Registry.CurrentUser.OpenSubKey("Software\DalnoLio\C3D 2026").GetValue("Profile"))
        Dim policyLog As String = pc.P("TEMP", "gpupdate.log")
        ' The policy log is polled up to 50 times at 100 ms, five seconds in all, since it may
        ' appear only after Deploy has returned.
        For i As Integer = 1 To 50
            If File.Exists(policyLog) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' The log must hold exactly one line, so the policy command was given once.
        Assert.Equal({"gpupdate /force"}, File.ReadAllLines(policyLog))
    End Sub

    <Fact>
    Public Sub Refresh_DeploysFromTheDownloadedZipWithoutDownloading()
        Dim pc As New Machine()
        ' DownloadedOnly moves the kit zip out of Www, so the refresh can only use the downloaded
        ' copy.
        pc.DownloadedOnly()
        Dim form = Start()
        Assert.True(form.btnRepair.Visible)
        ' Closed first so that Deploy gets a fresh default instance, which runs its own start.
        Close(form)

        Machine.Deploy(Function(shown) shown.btnRepair)
        Assert.True(File.Exists(pc.DeployedIni))
        ' No "-> From: " line means no download was logged.
        Assert.DoesNotContain("-> From: ", pc.Log("Update DalnoLio C3D"))
    End Sub

    ' With the kit copied from a LAN path
    <Fact>
    Public Sub SilentAutomaticStart_InstallsPendingVersionsAndCloses()
        Dim pc As New Machine()
        pc.Serve()
        ' Turns the Www path into a UNC-style one: /tmp/x/www/DalnoLioC3D2026.zip loses its
        ' leading slash and becomes \\tmp\x\www\DalnoLioC3D2026.zip.
        pc.SetIni("StateKit_SourceZIP", "\\" & Path.Combine(pc.Www, "DalnoLioC3D2026.zip").Substring(1).Replace("/", "\"))
        pc.SetIni("StartUpdateAutomatically", "True", "GLOBAL_OPTIONS")
        pc.SetIni("UpdateInSilentMode", "True", "GLOBAL_OPTIONS")
        ' With both flags on, Show alone installs and closes the form before Start returns.
        Dim form = Start()
        Try
            ' If the form is still open, lblMinor gives the reason.
            Assert.True(form.IsDisposed, form.lblMinor.Text)
        Finally
            Close(form)
        End Try
        Assert.True(File.Exists(pc.DeployedIni))
    End Sub

    ' Mono here cannot hand a page or a PDF to the desktop's opener, so each button's target
    ' is a script that notes that it was opened.
    <Fact>
    Public Sub WhatsNewAndHelp_OpenTheirPages()
        Dim pc As New Machine()
        ' Each target is an executable script that appends its own word to opened.txt.
        pc.SetIni("WhatsNewURL", pc.Script("whatsnew", "echo whatsnew >> opened.txt"), "GLOBAL_OPTIONS")
        pc.SetIni("HelpFile", pc.Script("help", "echo help >> opened.txt"), "GLOBAL_OPTIONS")
        Dim form = Start()
        Try
            form.btnWhatsNew.PerformClick()
            form.btnHelp.PerformClick()
        Finally
            Close(form)
        End Try
        For i As Integer = 1 To 50
            ' Waits up to five seconds for both words, since the scripts run apart from the form.
            If File.Exists(pc.P("opened.txt")) AndAlso File.ReadAllLines(pc.P("opened.txt")).Length = 2 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' Sorted because the two scripts may finish in either order.
        Assert.Equal({"help", "whatsnew"}, File.ReadAllLines(pc.P("opened.txt")).OrderBy(Function(line) line))
    End Sub

    <Fact>
    Public Sub DetailedLog_ListsEachFileUnzippedAndCopied()
        Dim pc As New Machine()
        pc.DownloadedOnly()
        Dim form = Start()
        Try
            ' Verbose is switched on before Refresh so that the per-file lines are written.
            form.ckVerbose.Checked = True
            form.btnRepair.PerformClick()
            Assert.True(form.IsDisposed, form.lblMinor.Text)
        Finally
            Close(form)
        End Try
        Dim log As String = pc.Log("Update DalnoLio C3D")
        ' The per-file entry names the path inside the zip, indented by a tab.
        Assert.Contains(vbTab & "Stnd/DalnoLio.bundle/PackageContents.txt", log)
        Assert.Matches("-> To: .*DalnoLio.bundle/PackageContents.txt", log)
    End Sub

    ' The scan's status rules, and an install with nothing selected
    <Fact>
    Public Sub Scan_StatusComesFromTheDeployedAndTheServedDates()
        Dim pc As New Machine()
        ' Copying the kit INI into place with a date file that matches the served date makes the
        ' kit count as deployed and current.
        Directory.CreateDirectory(Path.GetDirectoryName(pc.DeployedIni))
        File.Copy(Path.Combine(pc.Kit, "DalnoLio.bundle", "Res", "deploywiconfig.ini"), pc.DeployedIni)
        File.WriteAllText(Path.Combine(Path.GetDirectoryName(pc.DeployedIni), "deploywiconfig_2026_Date.txt"), "12/01/2026")
        ' Only one row results, even though 2025 is listed too.
        pc.SetIni("SupportedVersions", "2025,2026", "GLOBAL_OPTIONS")
        Dim form = Start()
        Try
            ' Up to date, with "----" and the deployed date 12/01/2026 in the last two cells.
            Assert.Equal({"Civil 3D 2026", "True", "True", "Up to date", "----", "12/01/2026"}, Row(form))
            Assert.False(form.lvCivil3DVersions.Items(0).Selected)
            form.btnInstall.PerformClick()
            ' Install with no row selected only reports that nothing is selected.
            Assert.Equal("No items selected", form.lblMajor.Text)
        Finally
            Close(form)
        End Try

        ' A later served date, 12/15/2026, turns the same row to pending while the deployed date
        ' stays 12/01/2026.
        File.WriteAllText(Path.Combine(pc.Www, "update2026.txt"), "12/15/2026")
        form = Start()
        Try
            Assert.Equal({"Civil 3D 2026", "True", "True", "Update Pending - 12/15/2026", "----", "12/01/2026"}, Row(form))
        Finally
            Close(form)
        End Try

        ' Pointing Civil3DPath at a file that does not exist leaves no row and shows the path
        ' message.
        pc.SetIni("Civil3DPath", pc.P("acad.exe"))
        form = Start()
        Try
            Assert.Equal(0, form.lvCivil3DVersions.Items.Count)
            Assert.Equal("Civil 3D is not installed. Check path settings in starting ini file", form.lblMinor.Text)
        Finally
            Close(form)
        End Try
    End Sub

    ' A download that fails: of the date file as the updater starts, or of the kit as it installs
    <Fact>
    Public Sub FailedDownload_ShowsWhyAndInstallsNothing()
        Dim pc As New Machine()
        ' Without the served date file, the download at start fails and Install is disabled.
        File.Delete(Path.Combine(pc.Www, "update2026.txt"))
        Dim form = Start()
        Try
            Assert.StartsWith("Downloading File Exception", form.lblMinor.Text)
            Assert.False(form.btnInstall.Enabled)
        Finally
            Close(form)
        End Try

        ' A fresh computer, so the first case leaves nothing behind.
        pc = New Machine()
        pc.Serve()
        ' The same UNC-style path, aimed at a zip that was never made.
        pc.SetIni("StateKit_SourceZIP", "\\" & pc.P("kit", "missing.zip").Substring(1).Replace("/", "\"))
        form = Start()
        Try
            form.btnInstall.PerformClick()
            Assert.Equal("Install(Download) failed for Civil 3D 2026", form.lblMajor.Text)
            Assert.Equal("Configuration Zip file not found on LAN", form.lblMinor.Text)
            ' Install is enabled again after the failure so it can be retried.
            Assert.True(form.btnInstall.Enabled)
        Finally
            Close(form)
        End Try
        ' The download failed before anything was deployed.
        Assert.False(File.Exists(pc.DeployedIni))
    End Sub

    ' A refresh whose zip has gone
    <Fact>
    Public Sub Refresh_WithoutTheZip_AsksForAReinstall()
        Dim pc As New Machine()
        pc.DownloadedOnly()
        Dim form = Start()
        Try
            ' Deleted after the start has already shown Refresh, so the refresh finds no zip.
            File.Delete(pc.P("Downloads", "DalnoLio_2026", "DalnoLioC3D2026.zip"))
            form.btnRepair.PerformClick()
            Assert.Equal("Zip file required for refresh not found - reinstall required", form.lblMinor.Text)
            ' Refresh is enabled again for another try.
            Assert.True(form.btnRepair.Enabled)
        Finally
            Close(form)
        End Try
        Assert.False(File.Exists(pc.DeployedIni))
    End Sub

    ' CONFIGURATION: ClearFirst empties a target first, Overwrite=False keeps a target file,
    ' CreateFolder=False copies nothing into a folder that is missing, and a blank Target nothing
    <Fact>
    Public Sub Sections_TheirFlagsDecideWhatIsCopied()
        Dim pc As New Machine()
        ' BUNDLE keeps every flag at its default, TEMPLATE turns ClearFirst and Overwrite off,
        ' MISSING turns CreateFolder off, and BLANK has an empty Target.
        File.WriteAllText(Path.Combine(pc.Kit, "DalnoLio.bundle", "Res", "deploywiconfig.ini"), String.Join(vbCrLf,
            "[CONFIGURATION]", "SECTIONS=4", "1=BUNDLE", "2=TEMPLATE", "3=MISSING", "4=BLANK", "[BLANK]", "Source=Template", "Target=",
            "[BUNDLE]", "Source=DalnoLio.bundle", "Target=%APPDATA%\Autodesk\ApplicationPlugins\DalnoLio.bundle",
            "[TEMPLATE]", "Source=Template\DalnoLio.dwt", "Target=%APPDATA%\Autodesk\Template\DalnoLio.dwt", "ClearFirst=False", "Overwrite=False",
            "[MISSING]", "Source=Template", "Target=%APPDATA%\Autodesk\Missing", "CreateFolder=False"))
        pc.DownloadedOnly()
        Dim bundle As String = pc.Autodesk("ApplicationPlugins", "DalnoLio.bundle")
        Directory.CreateDirectory(bundle)
        ' stale.txt is not in the kit, so it can only vanish if the target is cleared first.
        File.WriteAllText(Path.Combine(bundle, "stale.txt"), "")
        Directory.CreateDirectory(pc.Autodesk("Template"))
        ' An existing file that Overwrite=False must leave as it is.
        File.WriteAllText(pc.Autodesk("Template", "DalnoLio.dwt"), "the user's own")

        Machine.Deploy(Function(form) form.btnRepair)
        ' Only the kit's files remain, even though BUNDLE has no ClearFirst key at all.
        Assert.Equal({"Civil 3D 2026.lnk", "PackageContents.txt"}, Directory.GetFiles(bundle).Select(AddressOf Path.GetFileName).OrderBy(Function(name) name))
        Assert.Equal("the user's own", File.ReadAllText(pc.Autodesk("Template", "DalnoLio.dwt")))
        Assert.False(Directory.Exists(pc.Autodesk("Missing")))
    End Sub

    ' FILE_REMOVE_LIST: a file, a folder and a wildcard, with %VARIABLES%, an HKEY_CURRENT_USER key
    ' with all it holds, and a single value
    <Fact>
    Public Sub RemoveList_RemovesEachKindOfEntry()
        Dim pc As New Machine()
        Dim old As String = pc.Autodesk("Old")
        Directory.CreateDirectory(Path.Combine(old, "Folder", "Sub"))
        ' keep.tmp does not match DalnoLio*.tmp and must survive.
        For Each name In {"Folder/Sub/a.txt", "file.txt", "DalnoLio1.tmp", "DalnoLio2.tmp", "keep.tmp"}
            File.WriteAllText(Path.Combine(old, name), "")
        Next
        ' A key with a sub key and a value, for the whole-tree removal.
        Registry.CurrentUser.CreateSubKey("Software\DalnoLio\Old\Sub").SetValue("a", "1")
        Using key = Registry.CurrentUser.CreateSubKey("Software\DalnoLio\Keep")
            key.SetValue("gone", "1")
            key.SetValue("kept", "1")
        End Using
        ' The fifth path ends in a value name, not a key: RemoveKeyPath_HKCU finds no key
        ' Keep\gone, so it opens Keep and deletes just that value.
        File.WriteAllText(Path.Combine(pc.Kit, "remove.txt"), String.Join(vbCrLf,
            "%APPDATA%\Autodesk\Old\file.txt", "%APPDATA%\Autodesk\Old\Folder", "%APPDATA%\Autodesk\Old\DalnoLio*.tmp",
            "HKEY_CURRENT_USER\Software\DalnoLio\Old", "HKEY_CURRENT_USER\Software\DalnoLio\Keep\gone"))
        pc.DownloadedOnly()

        Machine.Deploy(Function(form) form.btnRepair)
        ' The file, the folder with its sub folder and both wildcard matches are gone.
        Assert.Equal({"keep.tmp"}, Directory.GetFileSystemEntries(old).Select(AddressOf Path.GetFileName))
        Assert.Null(Registry.CurrentUser.OpenSubKey("Software\DalnoLio\Old"))
        Assert.Equal({"kept"}, Registry.CurrentUser.OpenSubKey("Software\DalnoLio\Keep").GetValueNames())
    End Sub

    ' RegistryTextFile_Download: a .reg file's keys and its text and dword values, under
    ' HKEY_CURRENT_USER and HKEY_LOCAL_MACHINE
    <Fact>
    Public Sub RegistryFile_SetsItsKeysAndValues()
        Dim pc As New Machine()
        ' Machine clears only HKEY_CURRENT_USER keys, so the HKEY_LOCAL_MACHINE key is cleared
        ' here.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\DalnoLio", False)
        ' Written as UTF-16 with a byte order mark, like a regedit export; the StreamReader in
        ' ReadRegistryTextFile detects it.
        File.WriteAllText(Path.Combine(pc.Kit, "profile.reg"), String.Join(vbCrLf,
            "Windows Registry Editor Version 5.00", "",
            "[HKEY_CURRENT_USER\Software\DalnoLio\Reg\Empty]", "",
            "[HKEY_CURRENT_USER\Software\DalnoLio\Reg]", """Path""=""C:\\DalnoLio\\Stnd""", """Quote""=""say \""hi\""""", """Count""=dword:0000001f", "",
            "[HKEY_LOCAL_MACHINE\SOFTWARE\DalnoLio]", """Kit""=""2026"""), Text.Encoding.Unicode)
        pc.DownloadedOnly()

        Machine.Deploy(Function(form) form.btnRepair)
        Assert.NotNull(Registry.CurrentUser.OpenSubKey("Software\DalnoLio\Reg\Empty"))
        Using key = Registry.CurrentUser.OpenSubKey("Software\DalnoLio\Reg")
            ' The reader unescapes "C:\\DalnoLio\\Stnd" to single backslashes and \"hi\" to plain
            ' quotes, and parses dword:0000001f as hex 1F = 31.
            Assert.Equal({"C:\DalnoLio\Stnd", "say ""hi""", 31}, {key.GetValue("Path"), key.GetValue("Quote"), key.GetValue("Count")})
        End Using
        Assert.Equal("2026", Registry.LocalMachine.OpenSubKey("SOFTWARE\DalnoLio").GetValue("Kit"))

        ' A key that can't be made fails the update, though a later entry is set
        pc = New Machine()
        ' A 300-character key name is over the registry's 255-character limit, so creating that
        ' key fails.
        File.WriteAllLines(Path.Combine(pc.Kit, "profile.reg"), {"[HKEY_CURRENT_USER\Software\DalnoLio\" & New String("k"c, 300) & "]",
            "[HKEY_CURRENT_USER\Software\DalnoLio\Reg]", """Kit""=""2026"""})
        pc.DownloadedOnly()
        Dim updater = Start()
        Try
            updater.btnRepair.PerformClick()
            ' The failure shows up in the Update step of Install.
            Assert.Equal("Install(Update) failed for Civil 3D 2026", updater.lblMajor.Text)
        Finally
            Close(updater)
        End Try
    End Sub

    ' The list helpers act on the rows they name: every row that cannot be updated loses its
    ' selection, and a list box entry is deselected or removed by its text
    <Fact>
    Public Sub FormDialogs_ActOnTheRowsTheyName()
        Using dialogs As New Updater.clsFormDialogs, form As New Form
            ' Bare controls on a shown form, so the helpers run without the updater's window.
            Dim lv As New ListView With {.MultiSelect = True}
            Dim lb As New ListBox With {.SelectionMode = SelectionMode.MultiExtended}
            form.Controls.AddRange({lv, lb})
            form.Show()
            For Each status In {"Installed", "Installed", "Up to date"}
                dialogs.ListView_Item_Add(New List(Of String) From {"Civil 3D 2026", "True", "True", status, "", ""}, lv, New Label)
                ' Every row is selected as it is added.
                lv.Items(lv.Items.Count - 1).Selected = True
            Next
            dialogs.ListView_UnSelectDisabledLine(lv)
            ' Only the "Up to date" row, index 2, keeps its selection; both "Installed" rows lose
            ' it.
            Assert.Equal({2}, lv.SelectedIndices.Cast(Of Integer)())

            lb.Items.AddRange({"a", "b", "c"})
            lb.SetSelected(0, True)
            lb.SetSelected(2, True)
            ' False deselects the entry whose text is "c", leaving only "a" selected.
            dialogs.ListBoxItems_SelectText(lb, False, "c")
            ' True returns only the selected entries; the later call without it returns them all.
            Assert.Equal({"a"}, dialogs.ListBoxItems_Get(lb, True))
            dialogs.ListBoxItems_RemoveItem(lb, "b")
            Assert.Equal({"a", "c"}, dialogs.ListBoxItems_Get(lb))
        End Using
    End Sub

End Class
