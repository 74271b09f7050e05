' Stand-in for the embedded controller at the other end of the serial line. It reads the panel's
' packets on stdin (socat hands it the line) and answers on stdout with the pages in the folder
' named by its first argument, starting from the page named by the second ("main").
' Its own attributes in the page files, which the panel ignores:
'   go="page" on an item or list row: a press on it (or a value sent for it) sends that page;
'             go="exit" sends <podpod/>.
'   live="n" on an item: every 2 s its value steps by n, wrapping past 100, and is sent as an
'             update.
' Alarms accepted through <alarm id=".."/> stay accepted in the page held in memory.
Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Xml

Module Controller
    Private pagesFolder As String
    Private firstPage As String = "main"
    Private pages As New Dictionary(Of String, XmlDocument)
    Private page As XmlDocument
    Private output As Stream
    Private lastPacket As String = ""
    Private connected As Boolean = False

    Sub Main(ByVal args As String())
        pagesFolder = args(0)
        If args.Length > 1 Then firstPage = args(1)
        output = Console.OpenStandardOutput()
        Dim input As Stream = Console.OpenStandardInput()
        Dim decoder As Decoder = Encoding.UTF8.GetDecoder()
        Dim bytes(4095) As Byte
        Dim chars(4095) As Char
        Dim buffer As String = ""

        Dim live As New Thread(AddressOf SendLiveValues)
        live.IsBackground = True
        live.Start()

        Do
            Dim n As Integer = input.Read(bytes, 0, bytes.Length)
            If n <= 0 Then Exit Do
            buffer &= New String(chars, 0, decoder.GetChars(bytes, 0, n, chars, 0))
            Dim p As Integer = buffer.IndexOf("</panel>")
            Do While p >= 0
                Dim packet As String = buffer.Substring(0, p + 8)
                buffer = buffer.Substring(p + 8)
                Try
                    Answer(packet.Substring(packet.IndexOf("<panel")))
                Catch ex As Exception
                    Console.Error.WriteLine("controller: " & ex.Message)
                End Try
                p = buffer.IndexOf("</panel>")
            Loop
        Loop
    End Sub

    Private Sub Answer(ByVal packet As String)
        Dim xml As New XmlDocument
        xml.LoadXml(packet)
        Dim request As XmlElement = xml.DocumentElement.FirstChild
        Dim id As String = request.GetAttribute("id")

        SyncLock output
            Select Case request.Name
                Case "naknak"
                    Send(lastPacket)
                Case "poweron"
                    connected = True
                    SendPage(firstPage)
                Case "press"
                    Send("<panel><ackack/></panel>")
                    Dim target As XmlElement = FindItem(id)
                    If request.HasAttribute("index") AndAlso target IsNot Nothing Then
                        target = target.SelectSingleNode("list[@id='" & request.GetAttribute("index") & "']")
                    End If
                    If target IsNot Nothing AndAlso target.HasAttribute("go") Then SendPage(target.GetAttribute("go"))
                Case "value"
                    Send("<panel><ackack/></panel>")
                    Dim item As XmlElement = FindItem(id)
                    If item Is Nothing Then Exit Select
                    SetValue(item, request.InnerText)
                    Send("<panel t=""update"">" & PageHash() & "<item id=""" & id & """>" & item("value").OuterXml & "</item></panel>")
                    If item.HasAttribute("go") Then SendPage(item.GetAttribute("go"))
                Case "alarm"
                    Send("<panel><ackack/></panel>")
                    Dim alarms As New StringBuilder
                    For Each alarm As XmlElement In page.GetElementsByTagName("alarm")
                        If id = "-1" OrElse alarm.GetAttribute("id") = id Then
                            ' Accepting clears the unaccepted bit: 3 (set, unaccepted) becomes 1, 2 becomes 0.
                            alarm.SetAttribute("state", CStr(CInt(alarm.GetAttribute("state")) And 1))
                        End If
                        alarms.Append(alarm.OuterXml)
                    Next
                    Send("<panel><alarms>" & alarms.ToString() & "</alarms></panel>")
            End Select
        End SyncLock
    End Sub

    Private Sub SendLiveValues()
        Do
            Thread.Sleep(2000)
            SyncLock output
                If connected Then
                    Dim items As New StringBuilder
                    For Each item As XmlElement In page.SelectNodes("//item[@live]")
                        Dim value As Integer = 0
                        If item("value") IsNot Nothing Then Integer.TryParse(item("value").InnerText, value)
                        SetValue(item, CStr((value + CInt(item.GetAttribute("live"))) Mod 101))
                        items.Append("<item id=""" & item.GetAttribute("id") & """>" & item("value").OuterXml & "</item>")
                    Next
                    Send("<panel t=""update"">" & PageHash() & items.ToString() & "</panel>")
                End If
            End SyncLock
        Loop
    End Sub

    Private Sub SendPage(ByVal name As String)
        If name = "exit" Then
            Send("<panel><podpod/></panel>")
            Exit Sub
        End If
        If Not pages.ContainsKey(name) Then
            Dim xml As New XmlDocument
            xml.Load(Path.Combine(pagesFolder, name & ".xml"))
            pages(name) = xml
        End If
        page = pages(name)
        Send(page.DocumentElement.OuterXml)
    End Sub

    Private Function FindItem(ByVal id As String) As XmlElement
        Return page.SelectSingleNode("/panel/item[@id='" & id & "']")
    End Function

    Private Function PageHash() As String
        Dim hash As XmlNode = page.SelectSingleNode("//hash")
        If hash Is Nothing Then Return ""
        Return hash.OuterXml
    End Function

    Private Sub SetValue(ByVal item As XmlElement, ByVal value As String)
        If item("value") Is Nothing Then item.AppendChild(item.OwnerDocument.CreateElement("value"))
        item("value").InnerText = value
    End Sub

    ''' <summary>
    ''' Sends a packet with its crc: djb2 (hash * 33 + byte, from 5381) over the UTF-8 text from
    ''' "&lt;panel" up to "&lt;crc&gt;", in uppercase hex.
    ''' </summary>
    Private Sub Send(ByVal packet As String)
        Dim text As String = packet.Substring(0, packet.Length - "</panel>".Length)
        Dim hash As UInt64 = 5381
        For Each b As Byte In Encoding.UTF8.GetBytes(text)
            hash = (hash << 5) + hash + b
        Next
        lastPacket = packet
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(text & "<crc>" & hash.ToString("X") & "</crc></panel>")
        output.Write(bytes, 0, bytes.Length)
        output.Flush()
    End Sub
End Module
