Imports Upgrader = Upgrade_Update_DalnoLio_C3D

''' <summary>
''' The upgrader, through its frmMain, which upgrades as it loads.
''' </summary>
Public Class UpgraderTests

    ''' <summary>
    ''' DEFAULT_INSTALL_PATH, which File.Copy takes as folders below the working folder and File.Exists
    ''' as one folder of its whole name there: Upgrade links that name to the folders, as stubs/run.sh does.
    ''' </summary>
    Private Const INSTALL_FOLDER As String = "C:/Program Files/Privolix DOT/Update DalnoLio C3D"

    ''' <summary>
    ''' Zips the named files of the built programs (none: no zip), names the zip in the upgrader's
    ''' INI and starts the upgrader. Gives back its labels.
    ''' </summary>
    Private Shared Function Upgrade(pc As Machine, ParamArray files() As String) As String()
        Dim zipFilename As String = Path.Combine(pc.Www, "UpdateDalnoLioC3D.zip")
        If files.Length > 0 Then
            Using zip As New Ionic.Zip.ZipFile
                zip.AddFiles(files.Select(Function(name) Path.Combine(Machine.Bin, name)), "")
                zip.Save(zipFilename)
            End Using
        End If
        File.WriteAllText(Path.Combine(Machine.Bin, "Upgrade Update DalnoLio C3D.ini"), "[UPGRADE_OPTIONS]" & vbLf & "SourcePath=" & zipFilename & vbLf)
        Directory.CreateDirectory(INSTALL_FOLDER)
        Machine.Run("ln", "-sfn """ & INSTALL_FOLDER & """ """ & INSTALL_FOLDER.Replace("/", "\") & """")
        Dim form As Upgrader.frmMain = Upgrader.My.MyProject.Forms.frmMain
        form.Show()
        Try
            Return {form.lblMajor.Text, form.lblMinor.Text}
        Finally
            form.btnExit.PerformClick()
        End Try
    End Function

    <Fact>
    Public Sub Start_CopiesTheUpgradedProgramsIntoTheInstallFolder()
        Dim pc As New Machine()
        Dim files = {"Update DalnoLio C3D - Remover.exe", "Update DalnoLio C3D - User's Guide.pdf", "Update DalnoLio C3D.exe"}
        Assert.Equal({"Upgrade complete", "Old Version: 0.0.0.0 - New Version: 1.0.0.0"}, Upgrade(pc, files))
        Assert.Equal("Old Version: 1.0.0.0 - New Version: 1.0.0.0", Upgrade(pc, files)(1))
        Assert.Equal(files, Directory.GetFiles(INSTALL_FOLDER).Select(AddressOf Path.GetFileName).OrderBy(Function(name) name))
        Assert.Contains("Upgrade complete", pc.Log("Upgrade Update DalnoLio C3D"))
    End Sub

    ' A zip without the remover, and a zip that cannot be downloaded
    <Fact>
    Public Sub Start_WithoutTheRemoverOrTheZip_ShowsWhyAndCopiesNothing()
        Dim pc As New Machine()
        Assert.Equal("Upgraded Update DalnoLio C3D - Remove application not found", Upgrade(pc, "Update DalnoLio C3D.exe")(1))
        File.Delete(Path.Combine(pc.Www, "UpdateDalnoLioC3D.zip"))
        Assert.StartsWith("Downloading File Exception", Upgrade(pc)(1))
        Assert.Empty(Directory.GetFiles(INSTALL_FOLDER))
    End Sub

End Class
