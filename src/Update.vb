Imports System.Threading
Imports System.IO
''' <summary>
''' Lets the user either copy LACT.exe from USB storage onto the Hard Disk volume, after which only
''' a reboot message stays visible, or open a pnlScreen dialog directly. The install handler puts
''' the buttons into a busy state first and restores them if the copy throws.
''' </summary>
Public Class Update
    Public Declare Function FindWindow Lib "coredll.dll" (ByVal className As String, ByVal windowName As String) As Integer
    Public Declare Function ShowWindow Lib "coredll.dll" (ByVal hWnd As Integer, ByVal nCmdShow As Integer) As Integer
    Public Declare Function EnableWindow Lib "coredll.dll" (ByVal hwnd As Integer, ByVal bEnable As Boolean) As Integer
    Dim mainPanel As pnlScreen

    Private Sub btnInstall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInstall.Click
        btnInstall.Enabled = False
        btnInstall.Text = "Copying ..."
        btnRun.Visible = False

        ' DoEvents lets the disabled button and "Copying ..." text repaint before the copy blocks
        ' the UI thread.
        Application.DoEvents()
        Try

            ' Overwrite is True so the program already in flash is replaced.
            File.Copy("\USB Storage\LACT.exe", "\Hard Disk\LACT.exe", True)
            ' Keeps the busy state on screen for two more seconds before the reboot message
            ' appears; this also blocks the UI thread.
            Thread.Sleep(2000)

            btnInstall.Visible = False
            btnRun.Visible = False
            lblReboot.Visible = True
        Catch
            ' Any exception from the copy, such as a missing source file, lands here and puts the
            ' buttons back to their starting state so the user can retry.
            btnInstall.Enabled = True
            btnInstall.Text = "Install Update To Flash"
            btnRun.Visible = True
        End Try
    End Sub

    Private Sub btnRun_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRun.Click
        mainPanel = New pnlScreen
        mainPanel.ShowDialog()
        ' ShowDialog blocks until the dialog closes, so disposing here is safe to do at once; each
        ' click builds a fresh pnlScreen.
        mainPanel.Dispose()
    End Sub

    Private Sub Update_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub
End Class
