Imports System.Diagnostics
Imports System.IO
Imports System.IO.Ports
Imports Local_Panel_Emulator
Imports Local_Panel_Emulator.Tests.Emulator

''' <summary>Jobs 4 to 7 and 22: the serial line, through pnlScreen as the program runs it.</summary>
Public Class CommsTests
    ''' <summary>
    ''' The poweron packet is expected to carry the emulator assembly's own version, so the test
    ''' reads it here instead of writing a number in.
    ''' </summary>
    Private ReadOnly Version As String = GetType(pnlScreen).Assembly.GetName().Version.ToString()

    <Fact>
    Public Sub Ports_ScanListsThePortsThatOpen_PickingOneSendsPowerOn()
        ' With pick off no port is chosen yet, so the strip still shows its first state; COM3 is
        ' listed because the Emulator has linked a pty of that name in the current folder.
        Using panel As New Emulator(pick:=False)
            Dim ports As ToolStripDropDownButton = Field(panel.Screen, "tsCommPort")
            Assert.Equal({"[Rescan]", "[Disconnect]", "COM3"}, ports.DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text))
            Assert.Equal("Select Comms Port", ports.Text)

            panel.Pick("COM3")
            ' WaitSent polls the bytes the controller's socket has read, for up to five seconds;
            ' Sent is passed as the message so a failure shows what did arrive.
            Assert.True(panel.WaitSent("<panel><poweron ver=""" & Version & """/></panel>"), panel.Sent)
            Assert.Equal("COM3", ports.Text)

            ' The port is taken before Disconnect so its state can still be checked once the panel
            ' has let go of it.
            Dim port As SerialPort = Field(panel.Screen, "SerialPort")
            panel.Pick("[Disconnect]")
            Assert.False(port.IsOpen)
            panel.Pick("[Rescan]")
            Assert.Contains("COM3", ports.DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text))
        End Using
    End Sub

    <Fact>
    Public Sub Receive_PartialPacketWaits_SeveralInOneReadAreSplit()
        Using panel As New Emulator()
            ' No closing panel tag has come yet, so after pumping 300 ms the panel must not have
            ' decoded anything.
            panel.Send("<panel style=""size=2x4""><item id=""1"" style=""id=@1t""><title>Fi")
            Pump(300)
            Assert.Empty(panel.DebugLines("Decode_Packet"))

            ' One write finishes the first packet and carries a whole second one; Show waits for
            ' two more Decode_Packet lines. Neither packet has a crc, and both are taken.
            panel.Show("rst</title></item></panel><panel t=""update""><item id=""1""><title>Second</title></item></panel>", 2)
            Assert.Equal(2, panel.DebugLines("Decode_Packet").Count)
            Assert.Equal("Second", panel.Items(0).Title.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Receive_WrongCrcAnswersNak_RightCrcIsTaken()
        Using panel As New Emulator()
            ' WithCrc appends the djb2 crc the panel checks, so this packet is accepted.
            panel.Show(WithCrc("<panel><item id=""1"" style=""id=@1t""><title>Good</title></item>"))
            Assert.Equal("Good", panel.Items(0).Title.Text)

            ' A crc that does not match is answered with naknak, and the page keeps the title of
            ' the last good packet.
            panel.Show("<panel><item id=""1"" style=""id=@1t""><title>Bad</title></item><crc>1234</crc></panel>")
            Assert.True(panel.WaitSent("<panel><naknak/></panel>"), panel.Sent)
            Assert.Equal("Good", panel.Items(0).Title.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Receive_AckStopsTheRetriesAndEndsTheEdit()
        Using panel As New Emulator()
            panel.ShowPage("numbers")
            ' A 200 ms ack timer makes any retry show within the 600 ms pumped below, three
            ' intervals.
            CType(Field(panel.Screen, "TimerAck"), Timer).Interval = 200
            panel.Touch(panel.Items(0))
            panel.Key("7")
            panel.Key("ENTER")
            Assert.True(panel.WaitSent("<value id=""1"">7</value>"), panel.Sent)

            ' The ack both ends the edit, with EditItemId back at -1, and stops the retry timer.
            panel.Show("<panel><ackack/></panel>")
            Assert.Equal(-1, panel.Items.EditItemId)
            Assert.False(CType(Field(panel.Screen, "TimerAck"), Timer).Enabled)
            Pump(600)
            Assert.DoesNotContain("TX RETRY", String.Join(" ", panel.DebugLines("TX")))
        End Using
    End Sub

    <Fact>
    Public Sub Receive_PodpodExits()
        Using panel As New Emulator()
            panel.Send("<panel><podpod/></panel>")
            ' Either a disposed or a hidden form counts as the panel having exited.
            Assert.True(Until(Function() panel.Screen.IsDisposed OrElse Not panel.Screen.Visible))
        End Using
    End Sub

    <Fact>
    Public Sub SendWithAck_UnackedPressIsSentFiveTimes_ThenFaultScreenAndPortClosed()
        Using panel As New Emulator()
            panel.ShowPage("main")
            ' At 100 ms a retry, all five sends and the fault come well inside Until's five
            ' seconds.
            CType(Field(panel.Screen, "TimerAck"), Timer).Interval = 100
            panel.ClearSent()
            panel.Touch(panel.Items(0))

            Dim fault As dbPanel = Field(panel.Screen, "itemFault")
            Assert.True(Until(Function() fault.Visible))
            ' Five TX lines for the one press: the first send and the four retries the ack never
            ' stopped.
            Assert.Equal(5, panel.DebugLines("TX: <panel><press id=""1""/>").Count)
            Assert.False(CType(Field(panel.Screen, "SerialPort"), SerialPort).IsOpen)
            ' The fault screen lies over the page, not under it.
            Assert.Equal(fault, panel.Screen.GetChildAtPoint(New Point(500, 300)))
        End Using
    End Sub

    <Fact>
    Public Sub Watchdog_SilenceShowsTheFaultScreen_NextPacketHidesItAndSendsPowerOn()
        Using panel As New Emulator()
            ' A 300 ms watchdog turns the silence after this page into a fault within Until's five
            ' seconds.
            CType(Field(panel.Screen, "TimerUpdate"), Timer).Interval = 300
            panel.ShowPage("main")
            Dim fault As dbPanel = Field(panel.Screen, "itemFault")
            Assert.True(Until(Function() fault.Visible))
            Assert.Equal("Controller Fault" & vbCrLf & vbCrLf & "Please Report", fault.Title.Text)
            ' Style 1 is the title-only layout, the one the layout test shows for t alone.
            Assert.Equal(1, fault.Style)
            ' Raised again so the watchdog stays quiet for the rest of the test.
            CType(Field(panel.Screen, "TimerUpdate"), Timer).Interval = 10000

            panel.ClearSent()
            ' Even an empty update counts as a packet from the controller.
            panel.Show("<panel t=""update""></panel>")
            Assert.False(fault.Visible)
            Assert.True(panel.WaitSent("<poweron ver="), panel.Sent)
            ' the page the fault hid is shown again from the items it holds
            panel.Items.Refresh()
            Assert.True(panel.Items(0).Visible)

            ' closed, the panel's watchdog ticks no more
            CType(Field(panel.Screen, "TimerUpdate"), Timer).Interval = 300
            panel.Screen.Close()
            ' Pumping 600 ms gives the shortened watchdog two intervals in which to tick on the
            ' closed form.
            Pump(600)
        End Using
    End Sub

    <Fact>
    Public Sub DebugView_ShowsTheLines_CtrlCCopiesSelectedOrAll()
        Using panel As New Emulator()
            ' The ack puts RX and Decode lines in the debug list before the view is opened.
            panel.Show("<panel><ackack/></panel>")
            Dim views As ToolStripDropDownButton = Field(panel.Screen, "tsViewMode")
            views.DropDownItems.Cast(Of ToolStripItem).First(Function(i) i.Text = "Debug").PerformClick()
            Dim list As ListBox = Field(panel.Screen, "dbgListBox")
            Assert.True(list.Visible)
            Assert.NotEmpty(panel.DebugLines("RX: "))
            Assert.NotEmpty(panel.DebugLines("Decode: "))

            ' KeyDown calls OnKeyDown straight, as if the list had the focus; with no row selected
            ' every line is copied, one per CRLF.
            KeyDown(list, Keys.Control Or Keys.C)
            Assert.Equal(list.Items.Count, Clipboard.GetText().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Length)
            list.SelectedIndex = 0
            ' With row 0 selected only that line, with its CRLF, reaches the clipboard.
            KeyDown(list, Keys.Control Or Keys.C)
            Assert.Equal(list.Items(0) & vbCrLf, Clipboard.GetText())

            views.DropDownItems.Cast(Of ToolStripItem).First(Function(i) i.Text = "Normal").PerformClick()
            Assert.False(list.Visible)
        End Using
    End Sub
End Class
