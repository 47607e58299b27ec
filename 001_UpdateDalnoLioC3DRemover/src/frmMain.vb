''' <summary>
''' Drives the remover's single window. Load runs MainStart, which opens the log and reads the
''' options; a non-empty result is shown in lblMinor and Remove stays disabled, so Remove only runs
''' once the shared objects exist. Remove works through the versions, then the apps, then the post
''' step, and each step runs only while sResult is still empty. The labels name the last activity
''' tried. Closing, whether from Exit or otherwise, calls MainEnd to close the log.
''' </summary>
Public Class frmMain

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = My.Application.Info.Title & VersionID()
        lblMajor.Text = My.Application.Info.Title
        Dim sResult As String = MainStart()
        If sResult.Length > 0 Then
            lblMinor.Text = sResult
            btnRemove.Enabled = False
        Else
            lblMinor.Text = "Remove the DalnoLio C3D kit from this computer"
        End If
    End Sub

    Private Sub frmMain_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        Call MainEnd()
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Removes each deployed version's kit and download, then the apps and what the updater put on
    ''' the desktop and in the downloads folder. The first failure stops the removal.
    ''' </summary>
    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        Dim sResult As String = ""
        Dim sActivity As String = ""
        btnRemove.Enabled = False

        ' A version whose IsInstalled is False is skipped and leaves sResult as it was; SetVersion
        ' is called first because IsInstalled takes no version of its own.
        For Each iVersion As Integer In myAppOptions.VersionList
            myC3DConfig.SetVersion(iVersion)
            If myC3DConfig.IsInstalled Then
                sActivity = "Civil 3D " & iVersion.ToString
                sResult = myC3DConfig.RemoveStateKit(iVersion)
                If sResult.Length = 0 Then sResult = myC3DConfig.RemoveDownload(iVersion)
                If sResult.Length > 0 Then Exit For
            End If
        Next

        If sResult.Length = 0 AndAlso myGlobalOptions.StateKit_HasApps Then
            sActivity = "Civil 3D Apps"
            sResult = myC3DApps.RemoveApps()
        End If
        If sResult.Length = 0 Then
            sActivity = "Post"
            sResult = myC3DConfig.StateKitRemovePostProcess()
        End If

        If sResult.Length > 0 Then
            lblMajor.Text = "Remove failed for " & sActivity
            lblMinor.Text = sResult
            ' Remove is enabled again so the user can retry once the cause, for example a running
            ' Civil 3D, has been dealt with.
            btnRemove.Enabled = True
        Else
            pBar.Value = pBar.Maximum
            lblMajor.Text = "Removal Completed Successfully"
            lblMinor.Text = "The DalnoLio C3D kit has been removed from this computer"
        End If
    End Sub

End Class
