Imports Microsoft.Win32
Imports Remover = Update_DalnoLio_C3D___Remover

''' <summary>
''' The remover's start and Remove, through its frmMain, on a kit that the updater deployed first.
''' </summary>
Public Class RemoverTests

    ''' <summary>
    ''' Show raises Load on the default instance, so MainStart has run and the labels are set before
    ''' Start returns.
    ''' </summary>
    Private Shared Function Start() As Remover.frmMain
        Dim form As Remover.frmMain = Remover.My.MyProject.Forms.frmMain
        form.Show()
        Return form
    End Function

    ''' <summary>Starts the remover, clicks Remove and gives back its labels.</summary>
    Private Shared Function Remove() As String()
        Dim form = Start()
        Try
            form.btnRemove.PerformClick()
            ' The labels are read before Finally closes the form, which runs MainEnd through
            ' Closing.
            Return {form.lblMajor.Text, form.lblMinor.Text}
        Finally
            form.Close()
        End Try
    End Function

    <Fact>
    Public Sub Start_ReadsTheOptionsAndTheAppsSettings()
        Dim pc As New Machine()
        Dim form = Start()
        Try
            Assert.Equal("Update DalnoLio C3D - Remover - Version: 1.0.0.0", form.Text)
            Assert.Equal("Remove the DalnoLio C3D kit from this computer", form.lblMinor.Text)
            Assert.True(form.btnRemove.Enabled)
        Finally
            ' Exit goes through Me.Close, so the log is closed and complete before it is read
            ' below.
            form.btnExit.PerformClick()
        End Try
        Dim log As String = pc.Log("Update DalnoLio C3D - Remover")
        ' The settings lines show that the options were read, and the AppsShortcut line shows that
        ' the apps section was read too.
        Assert.Contains(">>> StateKitIni_Deployed = " & pc.P("APPDATA"), log)
        Assert.Contains(">>> AppsShortcut = " & pc.P("Stnd"), log)
        Assert.Contains("End of log file for: Update DalnoLio C3D - Remover", log)
    End Sub

    ' With the registry profile found under the default PROFILE_FOLDERS, and a section whose
    ' Target is blank passed over
    <Fact>
    Public Sub Remove_TakesAwayAllThatTheUpdaterDeployed()
        Dim pc As New Machine()
        Dim kitIni As String = Path.Combine(pc.Kit, "DalnoLio.bundle", "Res", "deploywiconfig.ini")
        ' SECTIONS goes from 3 to 4, and a 4=BLANK entry plus a [BLANK] section with an empty
        ' Target are appended to the kit's INI before it is served.
        File.WriteAllText(kitIni, File.ReadAllText(kitIni).Replace("SECTIONS=3", "SECTIONS=4").Replace("3=SHORTCUT", "3=SHORTCUT" & vbLf & "4=BLANK") & vbLf & "[BLANK]" & vbLf & "Source=Template" & vbLf & "Target=" & vbLf)
        pc.Serve()
        Machine.Deploy(Function(form) form.btnInstall)
        ' The profile key is made again after the install, so its absence afterwards is the
        ' remover's work.
        Registry.CurrentUser.CreateSubKey(Machine.PROFILE_KEY).SetValue("ACAD", "profile")
        File.WriteAllText(pc.Autodesk("C3D 2026", "DalnoLio1.tmp"), "")
        ' Renaming the section header hides [PROFILE_FOLDERS] from the remover.
        File.WriteAllText(pc.IniFile, File.ReadAllText(pc.IniFile).Replace("[PROFILE_FOLDERS]", "[UNUSED]"))

        Assert.Equal({"Removal Completed Successfully", "The DalnoLio C3D kit has been removed from this computer"}, Remove())
        Assert.False(Directory.Exists(pc.Autodesk("ApplicationPlugins", "DalnoLio.bundle")))
        Assert.False(File.Exists(pc.Autodesk("C3D 2026", "DalnoLio1.tmp")))
        Assert.Null(Registry.CurrentUser.OpenSubKey(Machine.PROFILE_KEY))
        Assert.False(Directory.Exists(pc.P("Stnd", "Apps")))
        Assert.False(Directory.Exists(pc.P("Downloads")))
        Assert.Empty(Directory.GetFiles(Machine.Desktop))
    End Sub

    ' While Civil 3D runs, nothing is removed
    <Fact>
    Public Sub Remove_WhileCivil3DRuns_RemovesNothing()
        Dim pc As New Machine()
        pc.DownloadedOnly()
        Machine.Deploy(Function(form) form.btnRepair)
        ' /bin/sleep copied under the name acad gives a process with that name that lives 60
        ' seconds, and the test expects the remover to take it for a running Civil 3D.
        File.Copy("/bin/sleep", pc.P("acad"))
        Machine.Run("chmod", "+x " & pc.P("acad"))
        Using civil3D = Process.Start(New ProcessStartInfo(pc.P("acad"), "60") With {.UseShellExecute = False})
            Try
                Assert.Equal({"Remove failed for Civil 3D 2026", "Civil 3D 2026 is currently active. Close all versions of Civil 3D before continuing."}, Remove())
            Finally
                ' Killed in Finally so the sleeping process never outlives the test.
                civil3D.Kill()
            End Try
        End Using
        ' The check fails before any removal starts, so the deployed INI and the download folder
        ' both remain.
        Assert.True(File.Exists(pc.DeployedIni))
        Assert.True(Directory.Exists(pc.P("Downloads", "DalnoLio_2026")))
    End Sub

    ' A version with nothing deployed is passed over
    <Fact>
    Public Sub Remove_WithNothingDeployed_Succeeds()
        Dim pc As New Machine()
        ' With the apps turned off, the result depends only on the version loop and the post step.
        pc.SetIni("StateKit_HasApps", "False", "GLOBAL_OPTIONS")
        Assert.Equal("Removal Completed Successfully", Remove()(0))
    End Sub

End Class
