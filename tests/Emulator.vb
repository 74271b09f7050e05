Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports Local_Panel_Emulator

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The panel as the program runs it: a pnlScreen shown on the test's thread, a pty linked as COM3
''' in a folder of its own, made by socat as the start command makes it, the launcher's receive
''' event, the port picked through the status strip, and the controller's end of the line on a
''' loopback socket.
''' </summary>
Public Class Emulator
    Implements IDisposable

    Private Shared launcher As Type = Type.GetType("Launcher.Launcher, Launcher")
    Private Shared receiving As Thread
    Public Shared ReadOnly Pages As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/pages")

    Public Screen As pnlScreen
    Public Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private socat As Process
    Private line As NetworkStream
    Private received As New StringBuilder

    Public Sub New(Optional ByVal pick As Boolean = True)
        Directory.CreateDirectory(Folder)
        Environment.CurrentDirectory = Folder
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        socat = Process.Start("socat", "pty,raw,echo=0,link=COM3 TCP-LISTEN:" & port & ",bind=127.0.0.1")
        Dim client As TcpClient = Nothing
        Until(Function()
                  Try
                      client = New TcpClient(IPAddress.Loopback.ToString(), port)
                  Catch
                  End Try
                  Return client IsNot Nothing
              End Function)
        line = client.GetStream()
        Dim reader As New Thread(AddressOf Read)
        reader.IsBackground = True
        reader.Start()

        If receiving Is Nothing Then
            ' As Launcher.Main does: the receive event's thread and SendMessageW's handler.
            receiving = New Thread(Sub() Call launcher.GetMethod("RaiseDataReceived", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, Nothing))
            receiving.IsBackground = True
            receiving.Start()
            launcher.GetMethod("SetSendMessageHandler", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, New Object() {Field(Nothing, "sendMessage", launcher)})
        End If

        Screen = New pnlScreen
        Screen.Show()
        Pump(100)
        If pick Then Me.Pick("COM3")
    End Sub

    Private Sub Read()
        Dim bytes(4095) As Byte
        Try
            Do
                Dim n As Integer = line.Read(bytes, 0, bytes.Length)
                If n <= 0 Then Exit Do
                SyncLock received
                    received.Append(Encoding.UTF8.GetString(bytes, 0, n))
                End SyncLock
            Loop
        Catch
        End Try
    End Sub

    ''' <summary>What the panel has sent to the controller so far.</summary>
    Public ReadOnly Property Sent As String
        Get
            SyncLock received
                Return received.ToString()
            End SyncLock
        End Get
    End Property

    Public Sub ClearSent()
        SyncLock received
            received.Clear()
        End SyncLock
    End Sub

    Public Function WaitSent(ByVal text As String, Optional ByVal timeout As Integer = 5000) As Boolean
        Return Until(Function() Sent.Contains(text), timeout)
    End Function

    ''' <summary>Writes to the line as the controller does.</summary>
    Public Sub Send(ByVal text As String)
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(text)
        line.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>Sends packets and waits until the panel has decoded as many.</summary>
    Public Sub Show(ByVal text As String, Optional ByVal packets As Integer = 1)
        Dim before As Integer = DebugLines("Decode_Packet").Count
        Send(text)
        Until(Function() DebugLines("Decode_Packet").Count >= before + packets)
        Pump(100)
    End Sub

    Public Sub ShowPage(ByVal name As String)
        Dim page As New Xml.XmlDocument
        page.Load(Path.Combine(Pages, name & ".xml"))
        Show(page.DocumentElement.OuterXml)
    End Sub

    Public Function DebugLines(ByVal start As String) As List(Of String)
        Dim list As ListBox = Field(Screen, "dbgListBox")
        Return list.Items.Cast(Of String).Where(Function(s) s.StartsWith(start)).ToList()
    End Function

    Public Sub Pick(ByVal port As String)
        Dim ports As ToolStripDropDownButton = Field(Screen, "tsCommPort")
        ports.DropDownItems.Cast(Of ToolStripItem).First(Function(i) i.Text = port).PerformClick()
        Pump(100)
    End Sub

    Public ReadOnly Property Items As dbItemArray
        Get
            Return Field(Screen, "itemArray")
        End Get
    End Property

    Public ReadOnly Property Kb As KeyBoard
        Get
            Return Field(Screen, "kb")
        End Get
    End Property

    ''' <summary>A touch on a tile, as the mouse gives it.</summary>
    Public Sub Touch(ByVal item As Control)
        Call item.GetType().GetMethod("OnMouseDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(item, New Object() {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
        Pump(50)
    End Sub

    ''' <summary>A key pressed while the control has the focus.</summary>
    Public Shared Sub KeyDown(ByVal target As Control, ByVal keys As Keys)
        Call GetType(Control).GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, New Object() {New KeyEventArgs(keys)})
    End Sub

    ''' <summary>Clicks the visible button with this text, as the keyboard's and the report's keys are clicked.</summary>
    Public Sub Key(ByVal text As String)
        Dim button As Button = Buttons(Screen).First(Function(b) b.Text = text AndAlso b.Visible AndAlso b.Parent.Visible)
        button.PerformClick()
        Pump(20)
    End Sub

    Public Shared Function Buttons(ByVal parent As Control) As IEnumerable(Of Button)
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) If(TypeOf c Is Button, {CType(c, Button)}, Buttons(c)))
    End Function

    Public Shared Function Field(ByVal target As Object, ByVal name As String, Optional ByVal type As Type = Nothing) As Object
        type = If(type, target.GetType())
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
        Dim member As FieldInfo = type.GetField(name, flags)
        If member IsNot Nothing Then Return member.GetValue(target)
        Return type.GetProperty(name, flags).GetValue(target, Nothing)
    End Function

    Public Shared Sub SetField(ByVal target As Object, ByVal name As String, ByVal value As Object)
        target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).SetValue(target, value)
    End Sub

    Public Shared Function Until(ByVal condition As Func(Of Boolean), Optional ByVal timeout As Integer = 5000) As Boolean
        Dim ends As DateTime = DateTime.Now.AddMilliseconds(timeout)
        Do
            If condition() Then Return True
            Pump(10)
        Loop While DateTime.Now < ends
        Return condition()
    End Function

    Public Shared Sub Pump(ByVal milliseconds As Integer)
        Dim ends As DateTime = DateTime.Now.AddMilliseconds(milliseconds)
        Do
            Application.DoEvents()
            Thread.Sleep(5)
        Loop While DateTime.Now < ends
    End Sub

    ''' <summary>The packet's crc as DecodeXML checks it: djb2 over the text before "&lt;crc&gt;".</summary>
    Public Shared Function WithCrc(ByVal text As String) As String
        Dim hash As UInt64 = 5381
        For Each b As Byte In Encoding.UTF8.GetBytes(text)
            hash = (hash << 5) + hash + b
        Next
        Return text & "<crc>" & hash.ToString("X") & "</crc></panel>"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The form's timers are not its components: stopped here, they tick no more on a closed form.
        For Each owner As Object In {Screen, Items}
            For Each timer As FieldInfo In owner.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).Where(Function(f) f.FieldType Is GetType(System.Windows.Forms.Timer))
                CType(timer.GetValue(owner), System.Windows.Forms.Timer).Enabled = False
            Next
        Next
        If Not Screen.IsDisposed Then Screen.Close()
        Pump(50)
        line.Close()
        If Not socat.HasExited Then socat.Kill()
        socat.WaitForExit()
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(Folder, True)
    End Sub
End Class
