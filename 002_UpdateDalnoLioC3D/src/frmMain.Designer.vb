<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.lvCivil3DVersions = New System.Windows.Forms.ListView()
        Me.lblCivil3DVersions = New System.Windows.Forms.Label()
        Me.pBar = New System.Windows.Forms.ProgressBar()
        Me.lblMajor = New System.Windows.Forms.Label()
        Me.lblMinor = New System.Windows.Forms.Label()
        Me.btnInstall = New System.Windows.Forms.Button()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.btnRepair = New System.Windows.Forms.Button()
        Me.btnWhatsNew = New System.Windows.Forms.Button()
        Me.btnHelp = New System.Windows.Forms.Button()
        Me.ckVerbose = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'lvCivil3DVersions
        '
        Me.lvCivil3DVersions.FullRowSelect = True
        Me.lvCivil3DVersions.HideSelection = False
        Me.lvCivil3DVersions.Location = New System.Drawing.Point(13, 41)
        Me.lvCivil3DVersions.Name = "lvCivil3DVersions"
        Me.lvCivil3DVersions.Size = New System.Drawing.Size(645, 111)
        Me.lvCivil3DVersions.TabIndex = 0
        Me.lvCivil3DVersions.UseCompatibleStateImageBehavior = False
        Me.lvCivil3DVersions.View = System.Windows.Forms.View.Details
        '
        'lblCivil3DVersions
        '
        Me.lblCivil3DVersions.AutoSize = True
        Me.lblCivil3DVersions.Location = New System.Drawing.Point(10, 25)
        Me.lblCivil3DVersions.Name = "lblCivil3DVersions"
        Me.lblCivil3DVersions.Size = New System.Drawing.Size(86, 13)
        Me.lblCivil3DVersions.TabIndex = 1
        Me.lblCivil3DVersions.Text = "Civil 3D Versions"
        '
        'pBar
        '
        Me.pBar.Location = New System.Drawing.Point(13, 200)
        Me.pBar.Name = "pBar"
        Me.pBar.Size = New System.Drawing.Size(645, 20)
        Me.pBar.TabIndex = 2
        '
        'lblMajor
        '
        Me.lblMajor.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMajor.Location = New System.Drawing.Point(16, 155)
        Me.lblMajor.Name = "lblMajor"
        Me.lblMajor.Size = New System.Drawing.Size(642, 21)
        Me.lblMajor.TabIndex = 3
        Me.lblMajor.Text = "lblMajor"
        Me.lblMajor.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblMinor
        '
        Me.lblMinor.Location = New System.Drawing.Point(13, 176)
        Me.lblMinor.Name = "lblMinor"
        Me.lblMinor.Size = New System.Drawing.Size(645, 21)
        Me.lblMinor.TabIndex = 4
        Me.lblMinor.Text = "lblMinor"
        Me.lblMinor.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnInstall
        '
        Me.btnInstall.Location = New System.Drawing.Point(242, 249)
        Me.btnInstall.Name = "btnInstall"
        Me.btnInstall.Size = New System.Drawing.Size(91, 28)
        Me.btnInstall.TabIndex = 5
        Me.btnInstall.Text = "Install"
        Me.btnInstall.UseVisualStyleBackColor = True
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(339, 249)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(91, 28)
        Me.btnExit.TabIndex = 6
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'btnRepair
        '
        Me.btnRepair.Location = New System.Drawing.Point(566, 241)
        Me.btnRepair.Name = "btnRepair"
        Me.btnRepair.Size = New System.Drawing.Size(91, 36)
        Me.btnRepair.TabIndex = 7
        Me.btnRepair.Text = "Refresh from local download"
        Me.btnRepair.UseVisualStyleBackColor = True
        '
        'btnWhatsNew
        '
        Me.btnWhatsNew.Location = New System.Drawing.Point(12, 249)
        Me.btnWhatsNew.Name = "btnWhatsNew"
        Me.btnWhatsNew.Size = New System.Drawing.Size(91, 28)
        Me.btnWhatsNew.TabIndex = 8
        Me.btnWhatsNew.Text = "What's New"
        Me.btnWhatsNew.UseVisualStyleBackColor = True
        '
        'btnHelp
        '
        Me.btnHelp.Image = CType(resources.GetObject("btnHelp.Image"), System.Drawing.Image)
        Me.btnHelp.Location = New System.Drawing.Point(626, 2)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(32, 32)
        Me.btnHelp.TabIndex = 9
        Me.btnHelp.UseVisualStyleBackColor = True
        '
        'ckVerbose
        '
        Me.ckVerbose.AutoSize = True
        Me.ckVerbose.Location = New System.Drawing.Point(266, 226)
        Me.ckVerbose.Name = "ckVerbose"
        Me.ckVerbose.Size = New System.Drawing.Size(139, 17)
        Me.ckVerbose.TabIndex = 10
        Me.ckVerbose.Text = "Create Detailed Log File"
        Me.ckVerbose.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(670, 288)
        Me.Controls.Add(Me.ckVerbose)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.btnWhatsNew)
        Me.Controls.Add(Me.btnRepair)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.btnInstall)
        Me.Controls.Add(Me.lblMinor)
        Me.Controls.Add(Me.lblMajor)
        Me.Controls.Add(Me.pBar)
        Me.Controls.Add(Me.lblCivil3DVersions)
        Me.Controls.Add(Me.lvCivil3DVersions)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "frmMain"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lvCivil3DVersions As ListView
    Friend WithEvents lblCivil3DVersions As Label
    Friend WithEvents pBar As ProgressBar
    Friend WithEvents lblMajor As Label
    Friend WithEvents lblMinor As Label
    Friend WithEvents btnInstall As Button
    Friend WithEvents btnExit As Button
    Friend WithEvents btnRepair As Button
    Friend WithEvents btnWhatsNew As Button
    Friend WithEvents btnHelp As Button
    Friend WithEvents ckVerbose As CheckBox
End Class
