<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class pnlScreen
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
        Me.components = New System.ComponentModel.Container
        Me.SerialPort = New System.IO.Ports.SerialPort(Me.components)
        Me.lblInfo = New System.Windows.Forms.Label
        Me.pnlInfo = New System.Windows.Forms.Panel
        Me.pnlInfo.SuspendLayout()
        Me.SuspendLayout()
        '
        'SerialPort
        '
        Me.SerialPort.BaudRate = 57600
        Me.SerialPort.ReadBufferSize = 10240
        '
        'lblInfo
        '
        Me.lblInfo.Location = New System.Drawing.Point(0, 16)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(1023, 452)
        Me.lblInfo.Text = "Version : "
        Me.lblInfo.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'pnlInfo
        '
        Me.pnlInfo.Controls.Add(Me.lblInfo)
        Me.pnlInfo.Location = New System.Drawing.Point(0, 0)
        Me.pnlInfo.Name = "pnlInfo"
        Me.pnlInfo.Size = New System.Drawing.Size(1024, 600)
        '
        'pnlScreen
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(1024, 600)
        Me.Controls.Add(Me.pnlInfo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "pnlScreen"
        Me.Text = "Front Panel Emulator"
        Me.TopMost = True
        Me.pnlInfo.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents SerialPort As System.IO.Ports.SerialPort
    Friend WithEvents lblInfo As System.Windows.Forms.Label
    Friend WithEvents pnlInfo As System.Windows.Forms.Panel

End Class
