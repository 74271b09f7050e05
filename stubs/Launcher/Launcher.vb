' Stand-in for the serial driver's receive event. Mono's SerialPort never raises DataReceived:
' it holds an internal OnDataReceived that nothing calls. This launcher loads the emulator's exe
' given as its first argument, runs its entry point with the other arguments, and on one
' background thread raises DataReceived on the open port of each open pnlScreen whenever bytes
' wait to be read, one call at a time as .NET does. When the entry point returns it ends the
' process, as .NET does whatever its background threads are doing; Mono would wait for them.
' It also hands user32.c's stand-in SendMessageW the edit control's WM_VSCROLL, which Mono's
' TextBox leaves undone.
Imports System.IO.Ports
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms

Module Launcher
    Private Const WM_VSCROLL As Integer = &H115
    Private Const SB_LINEUP As Integer = 0

    Private Delegate Function SendMessageHandler(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    ' Held here so the collector leaves the delegate that native code calls.
    Private sendMessage As SendMessageHandler = AddressOf VScroll

    <DllImport("user32.dll")>
    Private Sub SetSendMessageHandler(ByVal handler As SendMessageHandler)
    End Sub

    <STAThread()>
    Sub Main(ByVal args As String())
        Dim exe As [Assembly] = [Assembly].LoadFrom(args(0))
        Dim poller As New Thread(AddressOf RaiseDataReceived)
        poller.IsBackground = True
        poller.Start()
        SetSendMessageHandler(sendMessage)
        exe.EntryPoint.Invoke(Nothing, New Object() {args.Skip(1).ToArray()})
        Environment.Exit(0)
    End Sub

    Private Sub RaiseDataReceived()
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Dim onDataReceived As MethodInfo = GetType(SerialPort).GetMethod("OnDataReceived", flags, Nothing, New Type() {GetType(SerialDataReceivedEventArgs)}, Nothing)
        Dim chars As Object = Activator.CreateInstance(GetType(SerialDataReceivedEventArgs), flags, Nothing, New Object() {SerialData.Chars}, Nothing)

        Do
            Thread.Sleep(10)
            Try
                For i As Integer = Application.OpenForms.Count - 1 To 0 Step -1
                    Dim form As Form = Application.OpenForms(i)
                    If form.GetType().Name <> "pnlScreen" Then Continue For
                    Dim port As SerialPort = form.GetType().GetProperty("SerialPort", flags).GetValue(form, Nothing)
                    If port.IsOpen AndAlso port.BytesToRead > 0 Then
                        onDataReceived.Invoke(port, New Object() {chars})
                    End If
                Next
            Catch ex As Exception
                ' A form or port that closed while it was being looked at is tried again next time.
                Console.Error.WriteLine(ex.GetBaseException().Message)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' SB_LINEUP and SB_LINEDOWN move a text box's view one line, through the scroll bar that
    ''' Mono's TextBoxBase keeps even when it shows none.
    ''' </summary>
    Private Function VScroll(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        Dim box As TextBoxBase = TryCast(Control.FromHandle(hWnd), TextBoxBase)
        If msg <> WM_VSCROLL OrElse box Is Nothing Then Return 0
        Dim bar As ScrollBar = GetType(TextBoxBase).GetField("vscroll", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(box)
        Dim value As Integer = bar.Value + If(wParam = SB_LINEUP, -1, 1) * box.Font.Height
        bar.Value = Math.Max(bar.Minimum, Math.Min(bar.Maximum - bar.LargeChange + 1, value))
        Return 0
    End Function
End Module
