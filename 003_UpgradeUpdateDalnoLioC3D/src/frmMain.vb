Public Class frmMain

    ''' <summary>
    ''' The upgrade runs as the form loads; its result stays in the labels until Exit.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = My.Application.Info.Title & VersionID()
        lblMajor.Text = My.Application.Info.Title
        lblMinor.Text = ""
        Dim sResult As String = MainStart()
        If sResult.Length > 0 Then lblMinor.Text = sResult
    End Sub

    Private Sub frmMain_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        Call MainEnd()
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

End Class
