' Emulates a touch-screen front panel that talks to a controller over a serial port, drawing the
' screens the controller sends and sending back the values the user enters. Received text builds
' up in rxBuff until whole <panel>…</panel> packets can be cut out, checked against an optional
' crc and passed to dbItemArray for drawing. Outgoing messages that need an ack are kept in
' txLastMessage and resent by TimerAck until an ackack arrives or the retries run out. TimerUpdate
' acts as a watchdog that shows the fault screen when packets stop. Other timers blank the screen
' when idle and flash the TX/RX lights. Because DataReceived runs on the serial port's own thread,
' every change to a control goes through Invoke.
Imports system.IO
Imports system.IO.Ports
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Text.Encoding
Imports System.Windows.Forms

Public Class pnlScreen

    ''' <summary>
    ''' Delegates for Invoke, so code on the serial port's thread can read or change controls on the
    ''' UI thread; dlgDBPanelIsVisible hands its result back through Invoke's return value.
    ''' </summary>
    Public Delegate Sub dlgPanelVisible(ByRef item As Panel, ByVal visible As Boolean)
    Public Delegate Sub dlgDBPanelVisible(ByRef item As dbPanel, ByVal visible As Boolean)
    Public Delegate Function dlgDBPanelIsVisible(ByRef item As dbPanel) As Boolean
    Public Delegate Sub dlgTimerEnable(ByRef tmr As Timer, ByVal enable As Boolean)
    Public Delegate Sub dlgAddListItem(ByRef item As ListBox, ByVal s As String)
    Private Delegate Sub dlgBackColour(ByRef pic As PictureBox, ByVal col As Color)

    Private kb As KeyBoard
    ''' <summary>
    ''' Holds received text across DataReceived events until a full packet is present; whatever
    ''' DecodeXML leaves unused stays here for the next event.
    ''' </summary>
    Private rxBuff As String

    ''' <summary>
    ''' With 5, the first send plus four resends go out, and the fifth 2-second ack timeout raises
    ''' the fault screen, about 10 seconds in all.
    ''' </summary>
    Private Const MAX_COMMS_RETRIES As Integer = 5
    ''' <summary>
    ''' Last message that needs an ack; the empty string means none is pending. ackack clears it,
    ''' which makes a TimerAck tick already queued do nothing.
    ''' </summary>
    Private txLastMessage = ""

    Private itemPanel As Panel
    Private itemArray As dbItemArray
    ''' <summary>
    ''' Red "Controller Fault" screen laid over itemPanel; DecodeXML hides it again when data
    ''' returns, unless itemArray reports a fatal error.
    ''' </summary>
    Private itemFault As dbPanel

    Private txLight As New PictureBox
    Private WithEvents TxTimer As New Timer
    Private rxLight As New PictureBox
    Private WithEvents RxTimer As New Timer
    Private BacklightPanel As New Panel
    Private WithEvents BacklightTimer As New Timer
    Private WithEvents KeypressIgnoreTimer As New Timer

    Private ssBottom As StatusStrip
    Private WithEvents tsCommPort As ToolStripDropDownButton
    Private WithEvents tsViewMode As ToolStripDropDownButton

    Private WithEvents dbgListBox As ListBox

    ''' <summary>
    ''' Watchdog: DecodeXML restarts it on each packet whose root is panel, so it only fires after
    ''' 10 seconds without one.
    ''' </summary>
    Private WithEvents TimerUpdate As New Timer
    Private WithEvents TimerAck As New Timer
    Private WithEvents TimerKB As New Timer
    ''' <summary>
    ''' Ack timeouts counted so far for txLastMessage; SendComms resets it to 0 only for a new
    ''' message that needs an ack.
    ''' </summary>
    Private RetryCount = 0

    ' --------------------------------------------------------------------------
    ' * DECLARE THE FINDWINDOW FUNCTION
    ' --------------------------------------------------------------------------
    Public Declare Function FindWindow Lib "coredll.dll" (ByVal className As String, ByVal windowName As String) As Integer
    Public Declare Function ShowWindow Lib "coredll.dll" (ByVal hWnd As Integer, ByVal nCmdShow As Integer) As Integer
    Public Declare Function EnableWindow Lib "coredll.dll" (ByVal hwnd As Integer, ByVal bEnable As Boolean) As Integer

    Public Declare Function AddFontResource Lib "coredll.dll" (ByVal lpFileName As String) As Integer
    Public Declare Function RemoveFontResource Lib "coredll.dll" (ByVal lpFileName As String) As Integer

    Public Declare Function SendMessage Lib "coredll.dll" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    Private Sub Panel_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed

        ' Restores the backlight and stops the timers so none ticks after the form closes: the
        ' watchdog and the ack wait would Invoke on the closed form.
        Backlight_On()
        BacklightTimer.Enabled = False
        KeypressIgnoreTimer.Enabled = False
        TimerUpdate.Enabled = False
        TimerAck.Enabled = False
    End Sub


    Private Sub Panel_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblInfo.Text += [Assembly].GetExecutingAssembly().GetName().Version.ToString()

        'transmission light
        With txLight
            .BackColor = Color.DarkRed
            ' The TX light sits at x 988 and the RX light at x 1004, each 16 wide, so the two meet
            ' side by side along the top edge.
            .Left = 988
            .Top = 0
            .Width = 16
            .Height = 4
        End With
        Controls.Add(txLight)
        txLight.BringToFront()
        TxTimer.Interval = 200

        'recieve light
        With rxLight
            .BackColor = Color.DarkGreen
            .Left = 1004
            .Top = 0
            .Width = 16
            .Height = 4
        End With
        Controls.Add(rxLight)
        rxLight.BringToFront()
        RxTimer.Interval = 200

        ' Makes the form taller to leave room for the status strip added below the panel area.
        Me.Height += 22

        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle

        ssBottom = New StatusStrip
        With ssBottom
            .RenderMode = ToolStripRenderMode.Professional
            .SizingGrip = False
        End With
        Controls.Add(ssBottom)

        'comms port select
        tsCommPort = New ToolStripDropDownButton
        tsCommPort.Width = 150
        tsCommPort.AutoSize = False

        ssBottom.Items.Add(tsCommPort)

        'viewing mode select
        tsViewMode = New ToolStripDropDownButton("Normal")
        With tsViewMode
            .Width = 100
            .AutoSize = False
            .DropDownItems.Add("Normal")
            .DropDownItems.Add("Debug")
        End With
        ssBottom.Items.Add(tsViewMode)

        'debug screen, normal screen, show all debug info
        dbgListBox = New ListBox
        With dbgListBox
            .Left = 0
            ' Starts at y 4, below the 4-pixel-high lights, and covers the panel area only while
            ' Debug view is chosen.
            .Top = 4
            .Width = LCD_WIDTH
            .Height = LCD_HEIGHT
            .SelectionMode = Windows.Forms.SelectionMode.MultiExtended
            .Visible = False
        End With
        Controls.Add(dbgListBox)

        Me.Text = "Front Panel Emulator (v" & [Assembly].GetExecutingAssembly().GetName().Version.ToString() & ")"

        'keyboard
        kb = New KeyBoard(Me, Nothing, AddressOf BacklightReset)

        'create a new panel, this will hold our itemArray
        itemPanel = New Windows.Forms.Panel
        With itemPanel
            .Left = 0
            .Top = 0
            .Width = LCD_WIDTH
            .Height = LCD_HEIGHT
            .Visible = True
        End With
        Controls.Add(itemPanel)

        'create a new itemArray
        itemArray = New dbItemArray(itemPanel, kb, AddressOf KeyboardDone, AddressOf SendComms, AddressOf BacklightReset)

        'alloc fault screen
        itemFault = New dbPanel(Nothing)
        itemFault.BackColor = Color.Red
        Controls.Add(itemFault)
        With itemFault
            .Left = 4
            .Top = 4
            .Width = LCD_WIDTH - 8
            .Height = LCD_HEIGHT - 8
            .Style = dbPanel.pnlStyle.pnlStyleNone
            .Title.SetLayout(4, 4, .Width - 8, .Height - 8, StringAlignment.Center, StringAlignment.Center)
            .Title.Text = "Controller Fault" & vbCrLf & vbCrLf & "Please Report"
            .Title.Font = New Font("Tahoma", 60, FontStyle.Bold)
            .IgnorePress = True
            .Visible = False
            ' Sits 4 pixels in from each edge; IgnorePress and BringToFront keep touches from
            ' reaching the items underneath while it shows.
            .BringToFront()
        End With

        'backlight blanking, hidden until BacklightTimer_Tick; a touch on it wakes the panel
        With BacklightPanel
            .Left = 0
            .Top = 0
            .Width = LCD_WIDTH
            .Height = LCD_HEIGHT
            .BackColor = Color.Black
            .Visible = False
        End With
        AddHandler BacklightPanel.MouseDown, AddressOf Backlight_MouseDown
        Controls.Add(BacklightPanel)
        BacklightTimer.Interval = BACKLIGHT_TIMEOUT
        KeypressIgnoreTimer.Interval = KEYPRESS_IGNORE_TIMEOUT
        ' The blanking countdown starts at load; BacklightReset restarts it on each touch.
        BacklightTimer.Enabled = True

        ' Watchdog 10 s, ack wait 2 s, and 1.25 s before TimerKB hides the keyboard after a send.
        TimerUpdate.Interval = 10 * 1000
        TimerAck.Interval = 2 * 1000
        TimerKB.Interval = 1250

        rxBuff = ""

        'get the correct encoding mode for our fonts
        SerialPort.Encoding = System.Text.Encoding.UTF8

        ' Must run after tsCommPort exists, since it fills that button's drop-down list.
        RescanCommsPorts()

    End Sub

    ''' <summary>
    ''' When one event brings "&lt;panel&gt;&lt;a/&gt;" and the next "&lt;/panel&gt;&lt;pan", both
    ''' tests pass on the second event; DecodeXML uses the packet and hands back "&lt;pan" to wait
    ''' for more. The two tests don't check order, and DecodeXML copes with a closing tag that comes
    ''' first.
    ''' </summary>
    Private Sub SerialPort1_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort.DataReceived

        BackColour(rxLight, System.Drawing.Color.LightGreen)
        Invoke(New dlgTimerEnable(AddressOf TimerEnable), RxTimer, True)

        Dim tmpstring As String = ""
        ' Keeps reading until nothing is waiting, so bytes that arrive during a read are taken in
        ' the same event.
        Do While SerialPort.BytesToRead <> 0
            tmpstring += SerialPort.ReadExisting()
        Loop

        Invoke(New dlgAddListItem(AddressOf AddListItem), dbgListBox, "RX: " & tmpstring)
        rxBuff += tmpstring

        If InStr(rxBuff, "<panel") > 0 AndAlso InStrRev(rxBuff, "</panel>") > 0 Then
            rxBuff = DecodeXML(rxBuff)
        End If

    End Sub

    ''' <summary>
    ''' Called from the serial thread (DecodeXML), from timers and from itemArray, so logging and
    ''' lights go through Invoke, which runs the delegate directly when already on the UI thread.
    ''' Callers add their own line ending.
    ''' </summary>
    Public Sub SendComms(ByVal s As String, ByVal bNeedAck As Boolean)

        'can we resend ?
        If s Is Nothing Then
            ' Nothing means resend the last message. RetryCount is kept so TimerAck can count
            ' attempts; a new message that needs an ack resets it, and one that needs none (the
            ' NAK) leaves the message waiting for its ack to be resent.
            s = CStr(txLastMessage)
            Invoke(New dlgAddListItem(AddressOf AddListItem), dbgListBox, "TX RETRY !!")
        ElseIf bNeedAck Then
            txLastMessage = s
            RetryCount = 0
        End If

        Invoke(New dlgAddListItem(AddressOf AddListItem), dbgListBox, "TX: " & s)
        BackColour(txLight, System.Drawing.Color.Red)
        Invoke(New dlgTimerEnable(AddressOf TimerEnable), TxTimer, True)
        SerialPort.Write(s)

        'wait for ACK/NAK (unless we want to fire and forget )
        If bNeedAck Then
            Invoke(New dlgTimerEnable(AddressOf TimerEnable), TimerAck, True)
        End If

    End Sub

    Private Sub DBPanelVisible(ByRef item As dbPanel, ByVal visible As Boolean)
        item.Visible = visible
    End Sub
    Private Function DBPanelIsVisible(ByRef item As dbPanel) As Boolean
        Return item.Visible
    End Function

    Private Sub PanelVisible(ByRef item As Panel, ByVal visible As Boolean)
        item.Visible = visible
    End Sub
    Private Sub TimerEnable(ByRef tmr As Timer, ByVal enable As Boolean)
        tmr.Enabled = enable
    End Sub

    ''' <summary>
    ''' Runs on the UI thread, so the controls could be changed directly; Invoke is used here as
    ''' well.
    ''' </summary>
    Private Sub TimerUpdate_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerUpdate.Tick

        'this timer getting called tells us we have no data/changes after 10 sec and are presently in 'comms error state'

        TimerUpdate.Enabled = False

        'hide all the pop up items
        itemArray.Hide(False)
        kb.Hide()

        'hide the main panel and show the fault panel
        itemPanel.Visible = False
        Invoke(New dlgDBPanelVisible(AddressOf DBPanelVisible), itemFault, True)

        'invalidate the hash so it forces an update next time data is recieved
        itemArray.panelHash = ""

    End Sub

    Private Sub TimerAck_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerAck.Tick

        'timer will only be called (if enabled) if we are waiting for an ACK that fails to appear
        TimerAck.Enabled = False

        'were we waiting for an ACK ?
        If txLastMessage = "" Then Exit Sub

        'retry if needed
        RetryCount += 1
        ' Trace: ticks 1 to 4 raise RetryCount to 1–4 and resend; tick 5 makes it 5, which fails
        ' the test and falls through to the fault handling.
        If RetryCount < MAX_COMMS_RETRIES Then
            SendComms(Nothing, True)
            Exit Sub
        End If

        'we have failed to get a response from the controller.
        'pop up the fault screen
        itemArray.Hide(True)
        kb.Hide()

        Invoke(New dlgDBPanelVisible(AddressOf DBPanelVisible), itemFault, True)

        'close the com port
        SerialPort.Close()

    End Sub

    Private Sub TxTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TxTimer.Tick
        TxTimer.Enabled = False
        BackColour(txLight, System.Drawing.Color.DarkRed)
    End Sub

    Private Sub RxTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles RxTimer.Tick
        RxTimer.Enabled = False
        BackColour(rxLight, System.Drawing.Color.DarkGreen)
    End Sub

    ''' <summary>
    ''' When called off the UI thread it calls itself again through the PictureBox's Invoke, and
    ''' that second call takes the Else branch.
    ''' </summary>
    Private Sub BackColour(ByRef pic As PictureBox, ByVal col As Color)
        If pic.InvokeRequired Then
            pic.Invoke(New dlgBackColour(AddressOf BackColour), pic, col)
        Else
            pic.BackColor = col
        End If
    End Sub

    ''' <summary>
    ''' djb2-style hash: start at 5381, then for each UTF-8 byte hash = hash·32 + hash + byte, i.e.
    ''' hash·33 + byte. For the single character "A" (byte 65): 5381·33 + 65 = 177638, written
    ''' "2B5E6" by the "X" format DecodeXML compares against.
    ''' </summary>
    Private Function getStringHash(ByRef s As String) As ULong
        Dim hash As UInt64 = 5381

        Dim strBytes() As Byte = UTF8.GetBytes(s)

        For x As Integer = 0 To strBytes.Length - 1
            hash = (hash << 5) + hash + strBytes(x)
        Next

        Return hash
    End Function

    ''' <summary>
    ''' Cuts each complete &lt;panel&gt;…&lt;/panel&gt; packet out of s, parses it and acts on it,
    ''' then returns the unused remainder for rxBuff. s is shortened before each packet is parsed,
    ''' so a packet that throws is dropped and the rest still goes back to the caller.
    ''' </summary>
    Private Function DecodeXML(ByRef s As String) As String

        Invoke(New dlgAddListItem(AddressOf AddListItem), dbgListBox, "Decode: " & s)
        Dim listCollection As XmlNodeList
        Dim hashCollection As XmlNodeList
        Dim bVisible As Boolean
        Dim node As XmlNode
        Dim xmlDoc As New XmlDocument
        ' Stops the parser from loading any external DTD or entity a packet refers to.
        xmlDoc.XmlResolver = Nothing

        Dim p1, p2 As Integer

        Try

            p1 = InStr(s, "<panel")
            If p1 = 0 Then Exit Try

            p2 = InStr(p1, s, "</panel>")

            Do While (p1 > 0) And (p2 > 0)
                Dim xmlString As String
                ' 8 is the length of "</panel>". For "xx<panel><a/></panel>yy": p1 = 3, p2 = 14,
                ' length 14 − 3 + 8 = 19, giving "<panel><a/></panel>", and s becomes "yy". Text
                ' before p1 is thrown away.
                xmlString = Mid(s, p1, p2 - p1 + 8)

                s = Mid(s, p2 + 8)
                p1 = InStr(s, "<panel")
                ' InStr needs a start of at least 1; when no further "<panel" exists p1 is 0 and
                ' the loop ends anyway.
                p2 = InStr(Math.Max(p1, 1), s, "</panel>")

                Invoke(New dlgAddListItem(AddressOf AddListItem), dbgListBox, "Decode_Packet: " & xmlString)

                xmlDoc.LoadXml(xmlString)
                hashCollection = xmlDoc.GetElementsByTagName("crc")
                If hashCollection.Count > 0 Then
                    ' The hash covers the packet text exactly as received, up to but not including
                    ' "<crc>", so any change to spacing before the crc makes it fail.
                    Dim x As Integer = xmlString.IndexOf("<crc>")

                    Dim hash As ULong = getStringHash(xmlString.Substring(0, x))

                    If hashCollection(0).InnerText <> hash.ToString("X") Then
                        ' On a mismatch a NAK is sent without waiting for an ack, and the rest of
                        ' the buffer is thrown away, not just this packet.
                        SendComms("<panel><naknak/></panel>", False)
                        s = ""
                        Exit Try
                    End If
                End If

                node = xmlDoc.FirstChild
                ' Only a document whose first node is the panel element counts; if it starts with
                ' an XML declaration, the packet is skipped without restarting the watchdog.
                If node.Name <> "panel" Then
                    Continue Do
                End If

                'update timer for data "timeout detect"
                Invoke(New dlgTimerEnable(AddressOf TimerEnable), TimerUpdate, False)
                Invoke(New dlgTimerEnable(AddressOf TimerEnable), TimerUpdate, True)

                ' A podpod element stops the timers and closes the application.
                hashCollection = xmlDoc.GetElementsByTagName("podpod")
                If hashCollection.Count > 0 Then
                    Panel_Closed(Nothing, Nothing)
                    Application.Exit()
                End If

                'check for ackack
                listCollection = xmlDoc.GetElementsByTagName("ackack")
                ' An ack stops the resend timer, clears the pending message and ends any edit; the
                ' GoTo skips drawing, so ack packets are never passed to itemArray.
                If listCollection.Count > 0 Then
                    Invoke(New dlgTimerEnable(AddressOf TimerEnable), TimerAck, False)
                    txLastMessage = ""
                    'Stop Edititing IMMEDIATELY
                    itemArray.EditItemId = -1
                    GoTo ack_processed
                End If

                Invoke(New dlgPanelVisible(AddressOf PanelVisible), pnlInfo, False)

                'stop defauly pnlScreen being shown
                bVisible = CBool(Invoke(New dlgDBPanelIsVisible(AddressOf DBPanelIsVisible), itemFault))
                If bVisible Then
                    'we are STILL in fault condition. No more input sent
                    If itemArray.IsFatalError Then Continue Do

                    Invoke(New dlgPanelVisible(AddressOf PanelVisible), itemPanel, True)

                    'hide the fault screen
                    Invoke(New dlgDBPanelVisible(AddressOf DBPanelVisible), itemFault, False)

                    'we have recoverable fault state, so send a refresh
                    SendRefresh()

                End If

                ' A packet that fails to decode triggers a refresh and drops the rest of the
                ' buffer.
                If itemArray.DecodeXml(xmlDoc) = False Then
                    'failed to decode the item. Refresh
                    SendRefresh()
                    s = ""
                    Exit Try
                End If

ack_processed:
            Loop
        Catch ex As Exception
            Invoke(New dlgAddListItem(AddressOf AddListItem), dbgListBox, "Decode_Error: " & ex.ToString())
        End Try

        ' Logs any text left over for the next call, such as an unfinished packet.
        If s <> "" Then Invoke(New dlgAddListItem(AddressOf AddListItem), dbgListBox, "Decode_Unused: (" & s.Length & ") " & s)

        DecodeXML = s
    End Function

    ''' <summary>
    ''' Called when the keyboard finishes an edit of item EditItemId (zero-based). EditItemId 2 with
    ''' text 15 sends &lt;panel&gt;&lt;value id="3"&gt;15&lt;/value&gt;&lt;/panel&gt; with CRLF,
    ''' plus nolog="true" when the item doesn't log presses. After a send the keyboard stays up; a
    ''' cancel, or an id out of range, hides it.
    ''' </summary>
    Public Sub KeyboardDone()

        If itemArray.EditItemId >= 0 AndAlso itemArray.EditItemId < itemArray.Count Then
            Dim item As dbPanel = itemArray(itemArray.EditItemId)

            item.IgnorePress = False

            If Not kb.wasCancelled Then
                Dim s As String = "<panel><value "

                If item.LogButtonPress = False Then s += "nolog=""true"" "

                s = s & "id=""" & (itemArray.EditItemId + 1) & """>" & kb.GetInputText(True) & "</value></panel>" & vbCrLf
                SendComms(s, True)

                If item.IsAutoEdit = False Then
                    ' For items that aren't auto-edit, TimerKB hides the keyboard after 1.25 s if
                    ' it is still marked as sending.
                    Invoke(New dlgTimerEnable(AddressOf TimerEnable), TimerKB, True)
                End If
                Exit Sub
            Else
                itemArray.EditItemId = -1
            End If
        End If

        kb.Hide()

        ' ugly hack for now to clean up kb RXed by invoke
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' One-shot: it turns itself off whether or not it hid the keyboard.
    ''' </summary>
    Private Sub TimerKB_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerKB.Tick
        If kb.isSending Then
            kb.isSending = False
            kb.Hide()
        End If

        TimerKB.Enabled = False
    End Sub

    ''' <summary>
    ''' Writes a poweron message with this program's version straight to the port, skipping
    ''' SendComms, so there is no ack wait, TX light or log entry.
    ''' </summary>
    Private Sub SendRefresh()
        'attempt reset
        SerialPort.Write("<panel><poweron ver=""" & [Assembly].GetExecutingAssembly().GetName().Version.ToString() & """/></panel>" & vbCrLf)
    End Sub
    ''' <summary>
    ''' Probes COM1 to COM99 by opening and closing each one; only ports that open are listed, and
    ''' failures such as a port in use are ignored. The port is closed first so the port already in
    ''' use can be probed too. DoEvents lets the progress text repaint.
    ''' </summary>
    Private Sub RescanCommsPorts()

        If SerialPort.IsOpen = True Then
            SerialPort.Close()
        End If

        Dim tscollection = tsCommPort.DropDownItems
        tscollection.Clear()
        tscollection.Add("[Rescan]")
        tscollection.Add("[Disconnect]")

        For i As Integer = 1 To 99
            Try
                SerialPort.PortName = "COM" & CStr(i)
                tsCommPort.Text = "Rescan " & CStr(i) & "/99"
                Application.DoEvents()
                SerialPort.Open()

                'com port detected. Close and add.
                SerialPort.Close()
                tscollection.Add("COM" & CStr(i))

            Catch ex As Exception
            End Try
        Next
        tsCommPort.Text = "Select Comms Port"

    End Sub

    ''' <summary>
    ''' A port name opens that port and sends a refresh so the controller sends its screen; any
    ''' error is shown in a message box.
    ''' </summary>
    Private Sub tsCommPort_DropDownItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles tsCommPort.DropDownItemClicked

        Try

            Select Case e.ClickedItem.Text
                Case "[Rescan]"
                    RescanCommsPorts()
                Case "[Disconnect]"
                    If SerialPort.IsOpen Then
                        SerialPort.Close()
                    End If
                    tsCommPort.Text = "Select Comms Port"
                Case Else

                    SerialPort.PortName = e.ClickedItem.Text
                    tsCommPort.Text = e.ClickedItem.Text
                    SerialPort.Open()
                    SendRefresh()
            End Select

        Catch ex As Exception
            MsgBox(ex.ToString())
        End Try

    End Sub
    Private Sub tsViewMode_DropDownItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles tsViewMode.DropDownItemClicked

        Select Case e.ClickedItem.Text

            Case "Normal"
                dbgListBox.Visible = False
            Case "Debug"
                dbgListBox.Visible = True
                dbgListBox.BringToFront()

        End Select
        tsViewMode.Text = e.ClickedItem.Text
    End Sub
    ''' <summary>
    ''' Adds a log line and keeps the list scrolled to the end only if the user was already viewing
    ''' the end. E.g. a 130-pixel client with 13-pixel items shows 10 rows; with 50 items, TopIndex
    ''' 40 or more counts as being at the end. Past 10000 items the oldest one is removed.
    ''' </summary>
    Private Sub AddListItem(ByRef list As ListBox, ByVal s As String)

        With list.Items

            'MSDN VB9 'Apply Code' --> make sure ScrollBar is lock to the bottom if needed

            Dim ScrollBarIsLocked As Boolean = False
            Dim NumItemsVisible As Integer = CInt(list.ClientSize.Height / list.ItemHeight)

            If .Count < NumItemsVisible Then
                ScrollBarIsLocked = True
            End If

            If ScrollBarIsLocked = False Then
                If (list.TopIndex >= .Count - NumItemsVisible) Then
                    ScrollBarIsLocked = True
                End If
            End If

            'if list too big, remove older items
            If .Count >= 10000 Then
                .RemoveAt(0)
            End If

            .Add(s)

            If ScrollBarIsLocked = True Then
                list.TopIndex = .Count - 1
            End If

        End With
    End Sub

    ''' <summary>
    ''' Ctrl+C copies the selected lines, or every line when none is selected, one per line.
    ''' </summary>
    Private Sub DebugKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles dbgListBox.KeyDown
        Select Case e.KeyCode

            Case Windows.Forms.Keys.C
                If e.Control = True Then
                    Dim textClip As String = ""

                    If dbgListBox.SelectedItems.Count > 0 Then
                        Dim items = dbgListBox.SelectedItems
                        For x As Integer = 0 To items.Count - 1
                            textClip += items.Item(x).ToString() & vbCrLf
                        Next
                    Else
                        With dbgListBox.Items
                            For x As Integer = 0 To .Count - 1
                                textClip += .Item(x).ToString() & vbCrLf
                            Next
                        End With
                    End If

                    System.Windows.Forms.Clipboard.SetText(textClip)
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Ctrl+P saves a PNG of the panel area to the Pictures folder, named by the current time.
    ''' Copying starts 3 and 25 pixels in from the form's outer corner; the copy uses the form's
    ''' size, but only the LCD-sized bitmap is kept.
    ''' </summary>
    Private Sub Panel_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        If e.Control And e.KeyCode = Keys.P Then
            Dim bounds As Rectangle = Me.Bounds
            Dim image As New Bitmap(LCD_WIDTH, LCD_HEIGHT)
            Dim g As Graphics = Graphics.FromImage(image)
            g.CopyFromScreen(New Point(bounds.Left + 3, bounds.Top + 25), Point.Empty, bounds.Size)
            g.Dispose()
            Dim dlgFilePath As String = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)
            image.Save(IO.Path.Combine(dlgFilePath, String.Format("{0:yyyyMMddhhmmss}", DateTime.Now) & ".png"), System.Drawing.Imaging.ImageFormat.Png)
            image.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' The string argument isn't used; it only gives the signature KeyBoard and dbItemArray call
    ''' back with.
    ''' </summary>
    Public Sub BacklightReset(ByVal s As String)
        ' Every touch restarts the blanking countdown.
        BacklightTimer.Enabled = False
        BacklightTimer.Enabled = True
    End Sub

    ''' <summary>
    ''' Blanks the screen with the black panel on top and stops the items and keyboard from taking
    ''' input until a touch wakes it.
    ''' </summary>
    Private Sub BacklightTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles BacklightTimer.Tick
        BacklightTimer.Enabled = False

        BacklightPanel.Visible = True
        BacklightPanel.BringToFront()
        Backlight_Off()

        itemArray.IgnoreKeypress = True
        kb.IgnoreKeypress = True
    End Sub
    ''' <summary>
    ''' Runs once after a wake-up, so the touch that woke the screen can't also press the item under
    ''' it; it then restarts the blanking countdown.
    ''' </summary>
    Private Sub KeypressIgnoreTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles KeypressIgnoreTimer.Tick
        KeypressIgnoreTimer.Enabled = False

        itemArray.IgnoreKeypress = False
        kb.IgnoreKeypress = False

        BacklightTimer.Enabled = True

    End Sub
    ''' <summary>
    ''' A touch on the blank panel hides it and starts the ignore period that
    ''' KeypressIgnoreTimer_Tick ends.
    ''' </summary>
    Private Sub Backlight_MouseDown(ByVal sender As Object, ByVal e As System.EventArgs)
        BacklightPanel.Visible = False
        Backlight_On()
        KeypressIgnoreTimer.Enabled = True
    End Sub
    Private Sub Backlight_On()

    End Sub
    Private Sub Backlight_Off()

    End Sub
End Class
