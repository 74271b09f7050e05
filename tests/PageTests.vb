Imports Local_Panel_Emulator
Imports Local_Panel_Emulator.Tests.Emulator

''' <summary>Jobs 8 to 11 and 15 to 21: pages from the line, and presses on them.</summary>
Public Class PageTests

    <Fact>
    Public Sub Layout_SizeFontsColoursSpansAndTextLayouts()
        Using panel As New Emulator()
            panel.ShowPage("layout")
            ' The layout page sets four columns, and its hash is kept as the one later updates
            ' must match.
            Dim items As dbItemArray = panel.Items
            Assert.Equal(4, items.Columns)
            Assert.Equal("1002", items.panelHash)

            ' id=@1,6tvu: a 2x2 span with title, value and units; fg=,0000FF,C00000 st=20b,48bi,18u
            Dim span As dbPanel = items(0)
            ' The span runs from slot 1 to slot 6 over four columns, so it covers indices 0, 1, 4
            ' and 5: two columns by two rows, with the covered slots hidden or unused.
            Assert.Equal(New Size(506, 294), span.Size)
            Assert.False(items(1).Visible)
            Assert.Equal(0, items(5).InUse)
            ' Style 7 is t, v and u together, matching 1 for t alone and 2 for v alone below.
            Assert.Equal(7, span.Style)
            ' The empty first colour leaves the title black; the value and units take 0000FF and
            ' C00000.
            Assert.Equal(Color.Black.ToArgb(), span.Title.ForeColor.ToArgb())
            Assert.Equal(Color.FromArgb(0, 0, 255), span.Value.ForeColor)
            Assert.Equal(Color.FromArgb(&HC0, 0, 0), span.Units.ForeColor)
            ' st gives each text a size and letters: 20 bold for the title, 48 bold italic for the
            ' value, underline for the units.
            Assert.Equal(20, span.Title.Font.Size)
            Assert.Equal(FontStyle.Bold Or FontStyle.Italic, span.Value.Font.Style)
            Assert.Equal(FontStyle.Underline, span.Units.Font.Style)
            Assert.Equal(Color.FromArgb(&HC0, &HE0, &HFF), span.BackColor)

            ' fs=36,18,30,22,28,14: t alone takes the big title size, v alone the big value size.
            Assert.Equal(1, items(2).Style)
            Assert.Equal(36, items(2).Title.Font.Size)
            Assert.Equal(2, items(3).Style)
            Assert.Equal(30, items(3).Value.Font.Size)
            ' Style 6 is value and units together, 2 plus 4.
            Assert.Equal(6, items(10).Style)
            Assert.Equal("Line one" & vbCrLf & "line two", items(12).Title.Text)

            ' e: no text layout and no presses
            Assert.Equal(0, items(11).Style)
            Assert.Equal(True, items(11).IgnorePress)
            ' an unused slot takes the page colour
            Assert.Equal(Color.FromArgb(&HFF, &HFF, &HE0), items(13).BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub Layout_SizeOverSixtyFourSlotsOrFontSizesShortOfSixAreIgnored()
        Using panel As New Emulator()
            ' size=8x9 asks for 72 slots, more than 64, so the grid is two columns by four rows;
            ' fs gives two sizes where six are needed, so the title keeps 32.
            panel.Show("<panel style=""size=8x9 fs=40,20""><item id=""1"" style=""id=@1t""><title>x</title></item></panel>")
            Assert.Equal(2, panel.Items.Columns)
            Assert.Equal(4, panel.Items.Rows)
            Assert.Equal(32, panel.Items(0).Title.Font.Size)
        End Using
    End Sub

    <Fact>
    Public Sub Updates_WithThePagesHashChangeTheItem_AnotherHashIsRefusedWithPowerOn()
        Using panel As New Emulator()
            panel.ShowPage("numbers")
            ' The hash 1004 matches the numbers page, so the update replaces the item's title,
            ' value and units.
            panel.Show("<panel t=""update""><hash>1004</hash><item id=""1""><title>Litres</title><value>77</value><units>L</units></item></panel>")
            Assert.Equal("Litres 77 L", String.Join(" ", panel.Items(0).Title.Text, panel.Items(0).Value.Text, panel.Items(0).Units.Text))

            panel.ClearSent()
            ' A hash that does not match leaves the value at 77 and is answered with poweron, to
            ' which the Controller module answers with its first page.
            panel.Show("<panel t=""update""><hash>9999</hash><item id=""1""><value>88</value></item></panel>")
            Assert.Equal("77", panel.Items(0).Value.Text)
            Assert.True(panel.WaitSent("<poweron ver="), panel.Sent)
        End Using
    End Sub

    <Fact>
    Public Sub Press_SendsTheIdWithNolog_HighlightsFor250ms_WholePagePressSendsIdZero()
        Using panel As New Emulator()
            panel.ShowPage("toggles")
            Dim button As dbPanel = panel.Items(5)
            ' Touching the sixth item turns it white and shuts it to further presses while it is
            ' lit.
            panel.Touch(button)
            Assert.Equal(Color.White.ToArgb(), button.BackColor.ToArgb())
            Assert.Equal(True, button.IgnorePress)
            Assert.True(panel.WaitSent("<panel><press nolog=""true"" id=""6""/></panel>" & vbCrLf), panel.Sent)
            ' Within a second, well past the 250 ms highlight, the colour is back to the item's
            ' own and presses are taken again.
            Assert.True(Until(Function() button.BackColor = button.Colour, 1000))
            Assert.Equal(False, button.IgnorePress)

            ' On the wholepage page a press anywhere is sent with id 0.
            panel.ShowPage("wholepage")
            panel.Touch(panel.Items(0))
            Assert.True(panel.WaitSent("<panel><press nolog=""true"" id=""0""/></panel>"), panel.Sent)
        End Using
    End Sub

    <Fact>
    Public Sub Toggles_PressSwapsColours_AcceptSendsActiveSlotsInBitOrder()
        Using panel As New Emulator()
            panel.ShowPage("toggles")
            Dim pump1 As dbPanel = panel.Items(0)
            ' An inactive toggle is light grey; active, it turns pure green.
            Assert.Equal(Color.LightGray, pump1.BackColor)
            ' Pump 1 is on bit 3, Pump 2 on bit 0, Pump 4 on bit 1.
            For Each slot As Integer In {0, 1, 3}
                ' Slots 0, 1 and 3 hold ids 1, 2 and 4, so Pump 1, 2 and 4 go active.
                panel.Touch(panel.Items(slot))
            Next
            Assert.Equal(Color.FromArgb(0, 255, 0), pump1.BackColor)
            Assert.True(pump1.IsToggleActive)
            panel.Touch(panel.Items(4))
            ' The accept item, id 5, lists the active ids in bit order: bit 0 gives 2, bit 1 gives
            ' 4, bit 3 gives 1, so "2,4,1".
            Assert.True(panel.WaitSent("<press id=""5"" toggle=""2,4,1""/>"), panel.Sent)
            ' Lets the accept item's highlight lapse so the next touches are taken.
            Pump(300)

            panel.Touch(pump1)
            ' Touched again, Pump 1 goes back to grey with a grey title and drops out of the next
            ' list.
            Assert.Equal(Color.LightGray, pump1.BackColor)
            Assert.Equal(Color.Gray, pump1.Title.ForeColor)
            panel.Touch(panel.Items(4))
            Assert.True(panel.WaitSent("<press id=""5"" toggle=""2,4""/>"), panel.Sent)
        End Using
    End Sub

    <Fact>
    Public Sub AutoEdit_TheKeyboardOpensWhenThePageArrives()
        Using panel As New Emulator()
            panel.ShowPage("autoedit")
            ' The autoedit page opens the keyboard as it arrives, editing the first slot, and the
            ' value goes out as after a touch.
            Assert.True(panel.Kb.isVisible)
            Assert.Equal(0, panel.Items.EditItemId)
            panel.Key("5")
            panel.Key("ENTER")
            Assert.True(panel.WaitSent("<value id=""1"">5</value>"), panel.Sent)
        End Using
    End Sub

    <Fact>
    Public Sub List_RowsAPageWithArrows_ARowSendsItsIndex()
        Using panel As New Emulator()
            panel.ShowPage("list")
            Dim list As dbPanel = panel.Items(0)
            Dim rows As Panel = Field(list, "ListPanel")
            Dim labels = rows.Controls.OfType(Of listLabel)().ToList()
            ' The list shows five rows at a time and starts at the top, where Up is disabled.
            Assert.Equal({"Main menu", "Page layout", "Toggles", "Number edits", "PIN entry"}, labels.Select(Function(l) l.Text))
            Dim up As Button = Field(list, "ListButtonUp")
            Assert.False(up.Enabled)

            CType(Field(list, "ListButtonDown"), Button).PerformClick()
            ' Down moves a whole page of five rows and enables Up.
            Assert.Equal({"Text edit", "Auto edit", "Report", "Live report", "Gauges"}, labels.Select(Function(l) l.Text))
            Assert.True(up.Enabled)
            panel.Touch(labels(0))
            ' The first row on the second page is the sixth entry, so index 6: rows count from 1
            ' across pages.
            Assert.True(panel.WaitSent("<panel><press id=""1"" index=""6""/></panel>"), panel.Sent)

            ' the next page frees the rows and their buttons
            panel.ShowPage("main")
            Assert.True(rows.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub Report_OpensFullScreen_DownAndUpScroll_ExitCloses()
        Using panel As New Emulator()
            panel.ShowPage("report")
            panel.Touch(panel.Items(0))
            Dim report As TextBox = Field(panel.Items, "txtReport")
            Dim quit As Button = Field(panel.Items, "btnExit")
            Assert.True(report.Visible)
            Assert.StartsWith("DAILY REPORT", report.Text)
            ' The Exit button's left edge sits at 1024 - 4 - 64 = 956.
            Assert.Equal(1024 - 4 - 64, quit.Left)

            ' The bar is TextBoxBase's own vscroll field, the one the launcher's WM_VSCROLL
            ' handler moves.
            Dim bar As ScrollBar = Field(report, "vscroll", GetType(TextBoxBase))
            CType(Field(panel.Items, "btnDown"), Button).PerformClick()
            Dim down As Integer = bar.Value
            Assert.True(down > 0)
            CType(Field(panel.Items, "btnUp"), Button).PerformClick()
            Assert.True(bar.Value < down)

            quit.PerformClick()
            ' Exit hides the report and moves the button past the right edge of the screen.
            Assert.False(report.Visible)
            Assert.True(quit.Left > 1024)
        End Using
    End Sub

    <Fact>
    Public Sub LiveReport_BackgroundWithPlacedPoints_UpdatesAndScrolling()
        Using panel As New Emulator()
            panel.ShowPage("livereport")
            Dim window As Panel = Field(panel.Items, "pnlLiveReportWindow")
            Dim report As Panel = Field(panel.Items, "pnlLiveReport")
            Assert.True(window.Visible)
            Assert.Contains("Flow rate  :", CType(Field(panel.Items, "txtLiveReport"), TextBox).Text)
            ' point 1 at x=13, y=2, right aligned
            Dim point As liveTextBox = report.Controls(report.Controls.Count - 2)
            ' A point at x=13, y=2 lands 4 + 13 × 13 = 173 across and 2 × 23 = 46 down.
            Assert.Equal(New Point(4 + 13 * 13, 2 * 23), point.Location)
            Assert.Equal("12", point.Text)
            ' a repaint of the lower half alone draws there what a whole repaint does
            Dim strip As New Rectangle(0, point.Height \ 2, point.Width, point.Height - point.Height \ 2)
            ' Painted paints into a blank bitmap with only the given rectangle clipped, so each
            ' pixel of the strip must match the whole paint.
            Dim whole As Bitmap = Painted(point, point.ClientRectangle)
            Dim half As Bitmap = Painted(point, strip)
            Assert.True(Enumerable.Range(strip.Top, strip.Height).All(Function(y) Enumerable.Range(0, strip.Width).All(Function(x) whole.GetPixel(x, y) = half.GetPixel(x, y))))

            panel.Show("<panel t=""update""><hash>1010</hash><item id=""1""><value>   99</value></item></panel>")
            ' The padded value "   99" is shown as "99".
            Assert.Equal("99", point.Text)

            CType(Field(panel.Items, "btnDown"), Button).PerformClick()
            ' Down moves the report up three rows of 23 px, to -69; Up brings it back to 0.
            Assert.Equal(-3 * 23, report.Top)
            CType(Field(panel.Items, "btnUp"), Button).PerformClick()
            Assert.Equal(0, report.Top)
        End Using
    End Sub

    <Fact>
    Public Sub Alarms_ListColouredByState_PagesOfEight_ARowSendsItsId_AlarmsPacketRefreshes()
        Using panel As New Emulator()
            panel.ShowPage("main")
            ' Touching the thirteenth slot of the main page opens the alarm list, whose eight rows
            ' are its controls from index 3 on.
            panel.Touch(panel.Items(12))
            Dim alarms As Panel = Field(panel.Items, "AlarmPanel")
            Assert.True(alarms.Visible)
            Dim rows = Enumerable.Range(3, 8).Select(Function(i) CType(alarms.Controls(i), dbPanel)).ToList()
            Assert.Equal("Tank 1 high level", rows(0).Value.Text)
            ' Each alarm's colour follows its state: red in the first row, orange in the fourth,
            ' green in the fifth.
            Assert.Equal(Color.Red, rows(0).Value.ForeColor)
            Assert.Equal(Color.FromArgb(255, 153, 51), rows(3).Value.ForeColor)
            Assert.Equal(Color.Green, rows(4).Value.ForeColor)

            ' ten alarms, four unaccepted: the second page holds two and Accept All
            Buttons(alarms).First(Function(b) b.Text = "ê").PerformClick()
            ' Accept All takes the row after the last alarm, in its own blue, and the rows after
            ' it are hidden.
            Assert.Equal("Accept All", rows(2).Value.Text)
            Assert.Equal(Color.FromArgb(36, 107, 178), rows(2).Value.ForeColor)
            Assert.False(rows(3).Visible)
            panel.Touch(rows(2))
            ' Accept All is sent as alarm id -1, which the Controller module reads as every alarm.
            Assert.True(panel.WaitSent("<panel><alarm id=""-1""/></panel>"), panel.Sent)
            Assert.True(Until(Function() rows(2).IgnorePress = False, 1000))

            ' An alarms packet rebuilds the rows: the old ones are disposed and the new list holds
            ' the one alarm sent.
            panel.Show("<panel><alarms><alarm id=""3"" state=""0"" date=""d"">Pump 1 overload</alarm></alarms></panel>")
            Assert.True(rows(0).IsDisposed)
            Dim row As dbPanel = alarms.Controls(3)
            Assert.Equal("Pump 1 overload", row.Value.Text)
            Assert.Equal(Color.Green, row.Value.ForeColor)
            ' State 0 is green, and a press on it sends nothing.
            panel.Touch(row)
            Pump(100)
            Assert.DoesNotContain("<alarm id=""3""", panel.Sent)

            Buttons(alarms).First(Function(b) b.Text = "Exit").PerformClick()
            Assert.False(alarms.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub Gauge_BarFilledToTheValuesPercent()
        Using panel As New Emulator()
            ' Slots 1 and 5 lie one above the other in four columns, so the vertical gauge is one
            ' column wide and two rows tall; 2 and 3 sit side by side for the horizontal one.
            panel.Show("<panel style=""size=4x2""><item id=""1"" style=""id=@1,5gv""><value>40</value></item><item id=""2"" style=""id=@2,3gh""><value>70</value></item></panel>")
            Dim vertical As Bitmap = Drawn(panel.Items(0))
            ' 596 px tall: 582 inside the frame, 40% is 233 px up from the bottom
            Assert.Equal(Color.Green.ToArgb(), vertical.GetPixel(50, 596 - 7 - 220).ToArgb())
            ' Green 220 px above the frame's bottom and not at 250 brackets the 233 px fill.
            Assert.NotEqual(Color.Green.ToArgb(), vertical.GetPixel(50, 596 - 7 - 250).ToArgb())
            Dim horizontal As Bitmap = Drawn(panel.Items(1))
            Assert.Equal(Color.Green.ToArgb(), horizontal.GetPixel(340, 100).ToArgb())
            Assert.NotEqual(Color.Green.ToArgb(), horizontal.GetPixel(370, 100).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub QRCode_Base64BitsDrawnWithAWhiteBorder()
        Using panel As New Emulator()
            panel.ShowPage("qrcode")
            Assert.True(panel.Items(0).IsQRCode)
            Dim code As Bitmap = Field(panel.Items(0), "qrBitmap")
            ' 25 modules and a 4-module border, 6 px a module; a finder pattern at the top left
            Assert.Equal(33 * 6, code.Width)
            Assert.Equal(Color.White.ToArgb(), code.GetPixel(4 * 6 - 1, 4 * 6 - 1).ToArgb())
            Assert.Equal(Color.Black.ToArgb(), code.GetPixel(4 * 6, 4 * 6).ToArgb())
            Assert.Equal(Color.White.ToArgb(), code.GetPixel(5 * 6, 5 * 6).ToArgb())
            Assert.Equal(Color.Black.ToArgb(), code.GetPixel(6 * 6, 6 * 6).ToArgb())
            ' On the item the 198 px code is centred, (1016 - 198) / 2 across and (294 - 198) / 2
            ' down, so 24 px more reaches the first black module.
            Assert.Equal(Color.Black.ToArgb(), Drawn(panel.Items(0)).GetPixel((1016 - 198) \ 2 + 24, (294 - 198) \ 2 + 24).ToArgb())
        End Using
    End Sub

    ''' <summary>
    ''' Calls OnPaint straight with a clipped Graphics, so only the clip's pixels are painted into
    ''' the blank bitmap.
    ''' </summary>
    Private Function Painted(ByVal box As Control, ByVal clip As Rectangle) As Bitmap
        Dim image As New Bitmap(box.Width, box.Height)
        Using g As Graphics = Graphics.FromImage(image)
            g.SetClip(clip)
            Call box.GetType().GetMethod("OnPaint", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(box, New Object() {New PaintEventArgs(g, clip)})
        End Using
        Return image
    End Function

    Private Function Drawn(ByVal item As dbPanel) As Bitmap
        Dim image As New Bitmap(item.Width, item.Height)
        item.DrawToBitmap(image, New Rectangle(0, 0, item.Width, item.Height))
        Return image
    End Function
End Class
