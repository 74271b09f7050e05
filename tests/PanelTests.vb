Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports Local_Panel_Emulator
Imports Local_Panel_Emulator.Tests.Emulator

''' <summary>Jobs 1 to 3, 23 and 24: how the program starts, Ctrl+P and the backlight.</summary>
Public Class PanelTests
    ''' <summary>
    ''' Path of the built program; every launch copies it into a fresh folder under the file name
    ''' the test needs.
    ''' </summary>
    Private Shared ReadOnly Exe As String = GetType(pnlScreen).Assembly.Location

    ''' <summary>Runs the exe, copied under this name into a new folder, from that folder.</summary>
    Private Function Run(ByVal name As String, ByRef folder As String) As Process
        ' A random temp folder per run keeps copies from clashing; it goes back through the ByRef
        ' parameter so the caller can delete it after the process ends.
        folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        ' On Linux the backslashes in a name such as "\USB Storage\LACT.exe" are plain characters,
        ' so this is one file directly inside the folder.
        File.Copy(Exe, Path.Combine(folder, name))
        ' Mono runs the quoted relative name from the working directory, so the program sees
        ' exactly the name it was launched as.
        Return Process.Start(New ProcessStartInfo("mono", """" & name & """") With {.WorkingDirectory = folder, .UseShellExecute = False})
    End Function

    Private Function WindowShown(ByVal title As String) As Boolean
        Return Until(Function()
                         ' xdotool treats the title as a regular expression and exits with 0 only
                         ' when some window matches, so the search is retried until a window
                         ' appears or the 15000 limit passes.
                         Using search As Process = Process.Start(New ProcessStartInfo("xdotool", "search --name """ & title & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                             search.WaitForExit()
                             Return search.ExitCode = 0
                         End Using
                     End Function, 15000)
    End Function

    <Fact>
    Public Sub Start_OpensThePanelScreen()
        Dim folder As String = Nothing
        Using program As Process = Run("LocalPanelEmulator.exe", folder)
            Assert.True(WindowShown("^Front Panel Emulator \(v" & GetType(pnlScreen).Assembly.GetName().Version.ToString().Replace(".", "\.") & "\)$"))
            program.Kill()
        End Using
        ' The process is killed before its folder is deleted.
        Directory.Delete(folder, True)

        Using panel As New Emulator(pick:=False)
            Assert.StartsWith("Version : 1.", CType(Field(panel.Screen, "lblInfo"), Label).Text)
            ' the tx and rx lights lie over the version panel
            Assert.IsType(Of PictureBox)(panel.Screen.GetChildAtPoint(New Point(990, 1)))
            Assert.IsType(Of PictureBox)(panel.Screen.GetChildAtPoint(New Point(1010, 1)))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateScreen_RunFromUsbStorage_InstallCopiesToTheHardDisk()
        Dim folder As String = Nothing
        ' The launch name alone makes the program show its Update screen instead of the panel.
        Using program As Process = Run("\USB Storage\LACT.exe", folder)
            Assert.True(WindowShown("^Update$"))
            program.Kill()
        End Using

        ' The Update screen is made in this process, so the current directory is pointed at the
        ' run's folder, where the check below looks for the installed copy.
        Environment.CurrentDirectory = folder
        Using screen As New Update
            screen.Show()
            CType(Field(screen, "btnInstall"), Button).PerformClick()
            Assert.True(File.Exists(Path.Combine(folder, "\Hard Disk\LACT.exe")))
            Assert.True(CType(Field(screen, "lblReboot"), Label).Visible)
            Assert.False(CType(Field(screen, "btnInstall"), Button).Visible)
        End Using
        ' Set back to the temp folder so that later tests do not work from a deleted directory.
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub UpdateScreen_FailedCopyRestoresTheButton_TestUpdateOpensThePanel()
        ' No folder from Run is used here, and the test expects the install to fail.
        Environment.CurrentDirectory = Path.GetTempPath()
        Using screen As New Update
            screen.Show()
            Dim install As Button = Field(screen, "btnInstall")
            install.PerformClick()
            Assert.True(install.Enabled)
            Assert.Equal("Install Update To Flash", install.Text)
            Dim run As Button = Field(screen, "btnRun")
            Assert.True(run.Visible)

            Dim opened As pnlScreen = Nothing
            ' The timer closes the opened panel after 500 ms. This only works if the Run click
            ' does not return until the panel closes, since the tick has to fire inside that
            ' click. If the click returned at once, opened would still be Nothing.
            Dim closer As New Timer With {.Interval = 500}
            AddHandler closer.Tick, Sub()
                                        closer.Stop()
                                        opened = Application.OpenForms.OfType(Of pnlScreen).FirstOrDefault()
                                        opened?.Close()
                                    End Sub
            closer.Start()
            run.PerformClick()
            Assert.NotNull(opened)
        End Using
    End Sub

    <Fact>
    Public Sub HandOff_HardDiskCopyStartsTheUsbCopyAndExits()
        ' Mono's Process.Start reads "\USB Storage\LACT.exe" as /USB Storage/LACT.exe, the
        ' device's own folder, before it runs the name as given.
        Dim device As String = "/USB Storage"
        ' Records whether the test made /USB Storage itself, so the Finally block removes only a
        ' folder it created.
        Dim made As Boolean = Not Directory.Exists(device)
        Directory.CreateDirectory(device)
        File.Copy(Exe, Path.Combine(device, "LACT.exe"), True)
        Dim folder As String = Nothing
        Try
            Using program As Process = Run("\Hard Disk\LACT.exe", folder)
                ' The USB copy is placed after the hard-disk copy has started. That process must
                ' then exit by itself with code 0.
                File.Copy(Exe, Path.Combine(folder, "\USB Storage\LACT.exe"))
                Assert.True(program.WaitForExit(15000))
                Assert.Equal(0, program.ExitCode)
            End Using
            Dim usb As Process = Nothing
            Assert.True(Until(Function()
                                  ' The started copy is not a child that can be held, so it is
                                  ' found by its command line.
                                  usb = Process.GetProcesses().FirstOrDefault(Function(p) CommandLine(p).Contains("\USB Storage\LACT.exe"))
                                  Return usb IsNot Nothing
                              End Function))
            usb.Kill()
            usb.WaitForExit()
            Directory.Delete(folder, True)
        Finally
            If made Then Directory.Delete(device, True)
        End Try
    End Sub

    Private Function CommandLine(ByVal p As Process) As String
        Try
            ' Linux /proc gives each process's arguments separated by NUL characters, and Contains
            ' still matches within one argument. A process that exits before the read, or one that
            ' cannot be read, gives "" and is skipped.
            Return File.ReadAllText("/proc/" & p.Id & "/cmdline")
        Catch
            Return ""
        End Try
    End Function

    <Fact>
    Public Sub CtrlP_SavesAPngIntoMyPictures()
        Dim pictures As String = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)
        Directory.CreateDirectory(pictures)
        ' Files already present are noted so that Single below demands exactly one new png.
        Dim before As String() = Directory.GetFiles(pictures, "*.png")
        Using panel As New Emulator()
            ' The copy is taken from the screen: the form stands where all of it is on the screen.
            panel.Screen.Location = Point.Empty
            Pump(100)
            KeyDown(panel.Screen, Keys.Control Or Keys.P)
        End Using
        Dim saved As String = Directory.GetFiles(pictures, "*.png").Except(before).Single()
        Using png As Image = Image.FromFile(saved)
            ' 1024 by 600 is the whole form.
            Assert.Equal(New Size(1024, 600), png.Size)
        End Using
        File.Delete(saved)
    End Sub

    <Fact>
    Public Sub Backlight_BlanksAfterTheTimeout_ATouchWakes_InputIgnoredAWhileLonger()
        Using panel As New Emulator()
            panel.ShowPage("main")
            Dim blank As Panel = Field(panel.Screen, "BacklightPanel")
            Dim blanking As Timer = Field(panel.Screen, "BacklightTimer")
            Assert.True(blanking.Enabled)
            ' The backlight blanks after 3600000 ms, one hour. It is cut to 300 ms so the test
            ' runs quickly.
            Assert.Equal(3600000, blanking.Interval)
            blanking.Interval = 300
            ' a touch restarts the countdown
            panel.Touch(panel.Items(0))
            Assert.False(blank.Visible)
            Assert.True(Until(Function() blank.Visible))
            ' The blank panel covers the middle of the screen, so it takes the touches there.
            Assert.Equal(blank, panel.Screen.GetChildAtPoint(New Point(500, 300)))

            panel.ClearSent()
            panel.Touch(panel.Items(1))
            panel.Touch(blank)
            Assert.False(blank.Visible)
            ' This touch comes inside the ignore window after waking. Neither it nor the touch
            ' made while blank may send a press.
            panel.Touch(panel.Items(1))
            Assert.DoesNotContain("<press", panel.Sent)

            Dim ignoring As Timer = Field(panel.Screen, "KeypressIgnoreTimer")
            Assert.Equal(2000, ignoring.Interval)
            Assert.True(Until(Function() Not ignoring.Enabled))
            panel.Touch(panel.Items(1))
            ' Items(1) sends id 2. Passing Sent as the message shows what was sent if the wait
            ' fails.
            Assert.True(panel.WaitSent("<press id=""2""/>"), panel.Sent)
        End Using
    End Sub
End Class
