<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Update
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnInstall = New System.Windows.Forms.Button()
        Me.btnRun = New System.Windows.Forms.Button()
        Me.lblReboot = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'btnInstall
        '
        Me.btnInstall.BackColor = System.Drawing.Color.Orange
        Me.btnInstall.Font = New System.Drawing.Font("Tahoma", 48.0!, System.Drawing.FontStyle.Regular)
        Me.btnInstall.Location = New System.Drawing.Point(100, 70)
        Me.btnInstall.Name = "btnInstall"
        Me.btnInstall.Size = New System.Drawing.Size(826, 191)
        Me.btnInstall.TabIndex = 0
        Me.btnInstall.Text = "Install Update To Flash"
        '
        'btnRun
        '
        Me.btnRun.BackColor = System.Drawing.Color.Green
        Me.btnRun.Font = New System.Drawing.Font("Tahoma", 48.0!, System.Drawing.FontStyle.Regular)
        Me.btnRun.Location = New System.Drawing.Point(100, 320)
        Me.btnRun.Name = "btnRun"
        Me.btnRun.Size = New System.Drawing.Size(822, 191)
        Me.btnRun.TabIndex = 1
        Me.btnRun.Text = "Test Update"
        '
        'lblReboot
        '
        Me.lblReboot.Font = New System.Drawing.Font("Tahoma", 64.0!, System.Drawing.FontStyle.Regular)
        Me.lblReboot.ForeColor = System.Drawing.Color.DarkGreen
        Me.lblReboot.Location = New System.Drawing.Point(100, 70)
        Me.lblReboot.Name = "lblReboot"
        Me.lblReboot.Size = New System.Drawing.Size(826, 441)
        Me.lblReboot.Text = "Install complete ..." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Remove USB Drive and Reboot"
        Me.lblReboot.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblReboot.Visible = False
        '
        'Update
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(1024, 600)
        Me.Controls.Add(Me.lblReboot)
        Me.Controls.Add(Me.btnRun)
        Me.Controls.Add(Me.btnInstall)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.Name = "Update"
        Me.Text = "Update"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnInstall As System.Windows.Forms.Button
    Friend WithEvents btnRun As System.Windows.Forms.Button
    Friend WithEvents lblReboot As System.Windows.Forms.Label
End Class
