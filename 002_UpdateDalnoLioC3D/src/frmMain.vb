''' <summary>
''' Main window that starts the update on load or on a button press, lets the user check Civil 3D
''' versions, and runs the install or repair sequence for them. StartInstall drives the work: it
''' reads the checked list entries, optionally downloads the applications, and for each version
''' either downloads the kit or, in repair mode, unzips a local copy. It then runs the per-version
''' update and finally one post-process step for all versions. The bRepair field is set by the
''' Install and Repair buttons just before StartInstall and chooses between those paths. Shared
''' globals carry the options, the web and configuration helpers and the progress dialog, and
''' closing the form calls MainEnd.
''' </summary>
Public Class frmMain

    ''' <summary>
    ''' Set by the button handlers right before StartInstall; reset to False when a run finishes or
    ''' when an update step fails.
    ''' </summary>
    Private bRepair As Boolean
    Private HelpFile As String

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    Private Sub btnInstall_Click(sender As Object, e As EventArgs) Handles btnInstall.Click
        bRepair = False
        Call StartInstall()
    End Sub

    ''' <summary>
    ''' A non-empty result from MainStart is an error message, so it is shown and Install is
    ''' disabled; otherwise the form may start the install by itself when the options ask for it.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        bRepair = False
        Me.Text = My.Application.Info.Title & VersionID()
        pBar.Enabled = False
        lblMajor.Text = My.Application.Info.Title
        ckVerbose.Checked = False
        Dim sResult As String = MainStart()

        If sResult.Length > 0 Then
            lblMinor.Text = sResult
            btnInstall.Enabled = False
        Else
            ' An empty version list is reported as Civil 3D not being installed.
            If lvCivil3DVersions.Items.Count = 0 Then
                lblMinor.Text = "Civil 3D is not installed. Check path settings in starting ini file"
            Else
                lblMinor.Text = "Select version(s) to install"
            End If
            btnWhatsNew.Visible = (myGlobalOptions.WhatsNewURL.Length > 0)
            btnRepair.Visible = RepairsAvailable

            If myGlobalOptions.StartUpdateAutomatically Then
                lblMinor.Text = ""
                Call StartInstall()
            End If
        End If

    End Sub

    ''' <summary>
    ''' MainEnd runs whenever the form closes, including the Me.Close calls at the end of an
    ''' automatic run.
    ''' </summary>
    Private Sub frmMain_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        Call MainEnd()
    End Sub

    Private Sub StartInstall()
        Dim sActivity As String = ""
        Dim sResult As String
        Dim strC3DList As List(Of String)

        Using myDialogs As New clsFormDialogs
            ' Each returned entry is a comma-separated string; the loop below uses its first part
            ' as the version name and its second part as a Boolean.
            strC3DList = myDialogs.ListView_GetItems(lvCivil3DVersions, True)
        End Using

        If strC3DList.Count = 0 Then
            ' In automatic mode, having nothing selected closes the form; the labels are still set
            ' and the Sub exits.
            If myGlobalOptions.StartUpdateAutomatically Then Me.Close()
            lblMajor.Text = "No items selected"
            lblMinor.Text = "Please select a Civil 3D entry from the above list"
            Exit Sub
        End If

        ' The verbose checkbox is read only when an install starts, so changing it during a run
        ' has no effect.
        VERBOSE_LOG_FILE = ckVerbose.Checked

        'show the form if we are told do
        If myGlobalOptions.StartUpdateAutomatically And myGlobalOptions.UpdateInSilentMode = False Then
            Me.Show()
        End If
        'disable the form
        Call DisableForDeploy(True)

        Dim iVersions As List(Of Integer)

        sResult = ""

        'Add the appplications step
        If bRepair = False AndAlso myGlobalOptions.StateKit_HasApps Then
            lblMajor.Text = "Installing Civil 3D Appplications"
            lblMinor.Text = "Initializing"
            sResult = myC3DApps.PerformDownload

            If sResult.Length > 0 Then
                lblMajor.Text = "Install(Download) failed for Civil 3D Apps"
                lblMinor.Text = sResult
                Call DisableForDeploy(False)
                Exit Sub
            End If
        End If

        If strC3DList.Count = 1 Then
            lblMajor.Text = "Installing Selected StateKit"
        Else
            lblMajor.Text = "Installing Selected StateKits"
        End If

        lblMinor.Text = "Initializing"

        'create the list of integers to be updated
        iVersions = New List(Of Integer)
        ' For example, "Civil 3D 2024,True" splits into "Civil 3D 2024" and "True", and "2024" is
        ' added as 2024. Entries whose second part is False or whose remainder is not numeric are
        ' skipped.
        For Each item As String In strC3DList
            Dim strParts() As String = Split(item, ",")
            Dim strVersion As String

            If CBool(strParts(1)) Then
                strVersion = Replace(strParts(0), "Civil 3D ", "")
                If IsNumeric(strVersion) Then iVersions.Add(CInt(strVersion))
            End If
        Next item

        'loop through each version and do the update
        For Each iversion As Integer In iVersions
            ' A repair needs this version's local zip file; myVersionOptions is loaded first so
            ' SetVersionYear points the web server at the right version.
            If bRepair Then
                myVersionOptions = myAppOptions.GetVersionOptions(iversion)
                myWebServer.SetVersionYear(myVersionOptions)
                If myWebServer.LocalZipFileExists Then
                    'just unzip the zip file
                    sResult = myWebServer.UnZipStateKit
                    If sResult.Length > 0 Then
                        lblMajor.Text = "Refresh(Unzip) failed for Civil 3D " & iversion.ToString
                        lblMinor.Text = sResult
                        Call DisableForDeploy(False)
                        Exit Sub
                    End If
                Else
                    lblMajor.Text = "Civil 3D " & iversion.ToString
                    lblMinor.Text = "Zip file required for refresh not found - reinstall required"
                    Call DisableForDeploy(False)
                    Exit Sub
                End If
            Else
                'download and unzip the zip file that contains the c3d install files
                sActivity = "Download/Unzip"
                ' The first failed version stops the loop; versions before it stay updated.
                sResult = myC3DConfig.PeformDownload(iversion)

                If sResult.Length > 0 Then
                    lblMajor.Text = "Install(Download) failed for Civil 3D " & iversion.ToString
                    lblMinor.Text = sResult
                    Call DisableForDeploy(False)
                    Exit Sub
                End If
            End If

            'now perform the deploy options
            sActivity = "Install"
            ' Runs for both paths, with bRepair passed so the update can tell a repair from a
            ' fresh install.
            sResult = myC3DConfig.PerformUpdate(iversion, bRepair)
            If sResult.Length > 0 Then
                lblMajor.Text = "Install(Update) failed for Civil 3D " & iversion.ToString
                lblMinor.Text = sResult
                Call DisableForDeploy(False)
                bRepair = False
                Exit Sub
            End If
        Next iversion

        'do any post updates
        If sResult.Length = 0 Then
            sActivity = "Post"
            ' Post-processing gets the whole version list once, after every per-version update has
            ' returned an empty result.
            sResult = myC3DConfig.UpdatePostProcess(iVersions)
        End If


        bRepair = False
        ' On success, the bar is filled and the completion message shown; a message box appears
        ' only in automatic, non-silent mode, then the form closes.
        If sResult.Length = 0 Then
            'no errors so show a success notification
            pBar.Value = pBar.Maximum
            myDialog.ProgressUpdate("Installation Completed Successfully", "Enjoy your Civil 3D experience")
            If myGlobalOptions.StartUpdateAutomatically And myGlobalOptions.UpdateInSilentMode = False Then MsgBox("Installation Completed Successfully", vbInformation, "Update DalnoLio C3D")
            Me.Close()
            Exit Sub
        Else
            'show an error icon
            lblMajor.Text = sActivity & " Process Failed"
            lblMinor.Text = sResult
            pBar.Value = pBar.Minimum
            Call DisableForDeploy(False)
        End If

        'if we are to show the form when complete, then do it
        If myGlobalOptions.StartUpdateAutomatically And myGlobalOptions.UpdateInSilentMode Then Me.Show()
    End Sub

    ''' <summary>
    ''' True locks every input control and enables the progress bar, False reverses both; the bar is
    ''' reset to its minimum either way.
    ''' </summary>
    Private Sub DisableForDeploy(bValue As Boolean)
        lvCivil3DVersions.Enabled = Not (bValue)
        btnExit.Enabled = Not (bValue)
        btnInstall.Enabled = Not (bValue)
        btnRepair.Enabled = Not (bValue)
        ckVerbose.Enabled = Not (bValue)
        pBar.Value = pBar.Minimum
        pBar.Enabled = bValue
    End Sub

    Private Sub btnRepair_Click(sender As Object, e As EventArgs) Handles btnRepair.Click
        bRepair = True
        Call StartInstall()
    End Sub

    ''' <summary>
    ''' The helper removes the selection from list lines that are disabled.
    ''' </summary>
    Private Sub lvCivil3DVersions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvCivil3DVersions.SelectedIndexChanged
        Using myDialogs As New clsFormDialogs
            myDialogs.ListView_UnSelectDisabledLine(lvCivil3DVersions)
        End Using
    End Sub

    Private Sub btnWhatsNew_Click(sender As Object, e As EventArgs) Handles btnWhatsNew.Click
        ' The URL is opened by the system's default handler for that address.
        Process.Start(myGlobalOptions.WhatsNewURL)
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As EventArgs) Handles btnHelp.Click
        Process.Start(myGlobalOptions.HelpURL)
    End Sub
End Class
