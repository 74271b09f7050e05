Imports System.Xml

Public Class dbPanel
    Inherits Panel

    Private MyParent As dbItemArray

    Public Title As dbLabel
    Public Value As dbLabel
    Public Units As dbLabel

    ''' <summary>
    ''' Flags to indicate how the item should be used
    ''' </summary>
    Public Style As Integer

    ''' <summary>
    ''' Named values for Style; pnlStyleNone draws the title alone, with no value or units
    ''' </summary>
    Public Enum pnlStyle
        pnlStyleNone = 1
    End Enum

    ''' <summary>
    ''' A mechanism for disabling a panel at runtime
    ''' </summary>
    Public IgnorePress As Object = False

    Public InUse As Integer

    Public IsButton As Boolean

    ''' <summary>
    ''' If <c>True</c> then clicking the textbox generates an AutoEdit event
    ''' </summary>
    Public IsAutoEdit As Boolean

    ''' <summary>
    ''' If <c>True</c> then clicking the textbox generates a NumberEdit event
    ''' </summary>
    Public IsNumberEdit As Boolean

    ''' <summary>
    ''' If <c>True</c> then smallest and largest are doubles
    ''' </summary>
    Public IsDouble As Boolean

    ''' <summary>
    ''' If <c>True</c> then clicking the textbox generates a StringEdit event
    ''' </summary>
    Public IsStringEdit As Boolean

    ''' <summary>
    ''' When editing if <c>True</c> then reset the value to 0 if the input is not numeric - used for integer numbers
    ''' </summary>
    Public IsResetToN As Boolean

    ''' <summary>
    ''' Value to set the Value to when resetting
    ''' </summary>
    Public ResetValue As Integer

    ''' <summary>
    ''' If <c>True</c> then the edit field is blank on entry
    ''' </summary>
    Public BlankEdit As Boolean

    Public BlankTopEdit As Boolean
    Public DisallowEmpty As Boolean
    Public xmlItem As XmlNode

    Public IsReport As Boolean
    Public IsPin As Boolean
    Public PinSize As Integer
    Public PinVisible As Boolean

#Region "Gauge fields"

    Public IsGauge As Boolean

    Public GaugeVertical As Boolean

#End Region 'Gauge fields

    Public IsToggle As Boolean
    Public IsToggleActive As Boolean
    Public IsToggleAccept As Boolean
    Public ToggleBit As Integer
    Public ToggleOnBgCol As Color
    Public ToggleOnFgCol As Color
    Public LogButtonPress As Boolean

    Public IsQRCode As Boolean
    Private qrBitmap As Bitmap = Nothing

    Public IsList As Boolean
    Private ListLabelArray As listLabel() = Nothing
    Private ListPanel As Panel = Nothing
    Private ListButtonUp As Button = Nothing
    Private ListButtonDown As Button = Nothing
    Private ListCount As Integer
    Private ListItemHeight As Integer
    Private ListItemsText As String() = Nothing
    Private ListItemsValue As Integer() = Nothing
    Private ListIndex As Integer
    Public ListValue As Integer
    Private ListHighlightBgCol As Color
    Private ListHighlightFgCol As Color

    ''' <summary>
    ''' True if panel has an Alarm Indicator
    ''' </summary>
    Public IsAlarm As Boolean

    ''' <summary>
    ''' The radius of rounded corners for an Alarm Indicator
    ''' </summary>
    Public Radius As Integer

    ''' <summary>
    ''' The colour of the Alarm Indicator
    ''' </summary>
    Public Colour As Color

    Private DrawInverse As Object = False

    '''<summary>
    ''' Reset the panel to a known good state
    ''' </summary>
    Public Sub Reset()
        'live values - dont touch these if you can help it or strange things happen!
        InUse = -1
        IgnorePress = False

        'null everything else
        IsButton = False
        IsAutoEdit = False
        IsNumberEdit = False
        IsDouble = False
        IsStringEdit = False
        IsResetToN = False
        ResetValue = 0
        BlankEdit = False
        BlankTopEdit = False
        DisallowEmpty = False
        xmlItem = Nothing

        IsReport = False
        IsPin = False
        PinSize = 0
        PinVisible = False
        IsGauge = False
        ' Gauges default to vertical.
        GaugeVertical = True

        IsToggle = False
        IsToggleActive = False
        IsToggleAccept = False
        ToggleBit = -1
        ToggleOnBgCol = Globals.TOGGLE_ON_BGCOL
        ToggleOnFgCol = Globals.TOGGLE_ON_FGCOL
        LogButtonPress = True

        IsQRCode = False
        qrBitmap = Nothing

        IsList = False
        ' Removing the old list panel stops a later InitList from stacking a second panel on top
        ' of it; disposing it frees its labels and buttons.
        If Not ListPanel Is Nothing Then
            Me.Controls.Remove(ListPanel)
            ListPanel.Dispose()
        End If
        ListPanel = Nothing
        ListButtonUp = Nothing
        ListButtonDown = Nothing
        ListLabelArray = Nothing
        ListCount = 0
        ListItemHeight = 0
        ListItemsText = Nothing
        ListItemsValue = Nothing
        ListIndex = 0
        ' -1 means no list item has been chosen.
        ListValue = -1
        ListHighlightBgCol = Globals.LIST_HIGHLIGHT_BG_COL
        ListHighlightFgCol = Globals.LIST_HIGHLIGHT_FG_COL

        IsAlarm = False

        'reset visual attributes
        Title.Visible = False
        Title.Text = ""

        Value.Visible = False
        Value.Text = ""

        Units.Visible = False
        Units.Text = ""

        Title.Width = 0
        Value.Width = 0
        Units.Width = 0

        Me.Visible = False
        Me.Cursor = Cursors.Default

    End Sub

    Sub New(ByVal array As dbItemArray)
        MyParent = array

        'object - main panel
        With Me
            .Top = 4
            .Left = 4
            .Width = 0
            .Height = 0
            .Radius = 10
            .Colour = Color.Pink
            .Visible = False
        End With 'this

        'title - small label at top
        Title = New dbLabel

        With Title
            .Top = 10
            .Left = 10

            .Width = Me.Width - .Left - 8
            .Height = 40
            .Text = ""

            .BackColor = Color.Red
            .ForeColor = Color.Black

            .VerticalAlign = StringAlignment.Center

            .Format = New StringFormat
            .Format.Alignment = StringAlignment.Center
            .Format.FormatFlags = StringFormatFlags.NoWrap

            .Font = New Font(FontFamily.GenericSansSerif, 14, FontStyle.Regular)

            .Visible = False

        End With 'title
        Me.Controls.Add(Title)

        'value - big middle text
        Value = New dbLabel

        With Value
            .Top = 50
            .Left = 10

            .Width = Me.Width - .Left - 110 - 8
            .Height = Me.Height - .Top - 8
            .Text = ""

            .BackColor = Color.Green
            .ForeColor = Color.Black

            .VerticalAlign = StringAlignment.Center

            .Format = New StringFormat
            .Format.Alignment = StringAlignment.Far
            .Format.FormatFlags = StringFormatFlags.NoWrap

            .Font = New Font(FontFamily.GenericSansSerif, 26, FontStyle.Regular)

            .Visible = False

        End With 'value
        Me.Controls.Add(Value)

        'units - smaller units at right hand side
        Units = New dbLabel

        With Units
            .Top = 60
            .Left = Me.Width - .Left - 100 - 8

            .Width = 100
            .Height = Me.Height - .Top - 8

            .Text = ""

            .BackColor = Color.Blue
            .ForeColor = Color.Black

            .VerticalAlign = StringAlignment.Center

            .Format = New StringFormat
            .Format.Alignment = StringAlignment.Near
            .Format.FormatFlags = StringFormatFlags.NoWrap

            .Font = New Font(FontFamily.GenericSansSerif, 14, FontStyle.Regular)

            .Visible = False

        End With 'units
        Me.Controls.Add(Units)

    End Sub

#Region "List Functions"

    ''' <summary>
    ''' Moves back one whole page. ListIndex always stays a multiple of ListCount, so reaching 0
    ''' means this is the first page.
    ''' </summary>
    Private Sub btnListUp_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        ' The backlight is reset before the ignore check, so a press that is ignored still wakes
        ' the display.
        MyParent.BacklightReset.Invoke("listup")

        If IgnorePress Or ListIndex = 0 Then Exit Sub

        ListPanel.SuspendLayout()

        ListIndex -= ListCount
        If ListIndex = 0 Then
            ListButtonUp.Enabled = False
        End If

        For i As Integer = 0 To ListCount - 1
            ' This assumes the labels are the first ListCount children of ListPanel, in order.
            ' InitList adds them before the arrow buttons to keep that true.
            Dim l As listLabel = CType(ListPanel.Controls(i), listLabel)
            l.Text = ListItemsText(i + ListIndex)
            l.Tag = ListItemsValue(i + ListIndex)
            l.Visible = True
            ListButtonDown.Enabled = True
            l.Invalidate()
        Next i

        ListPanel.ResumeLayout()

    End Sub

    ''' <summary>
    ''' The last page can be partial. For example, with 7 items and 3 per page, pages start at 0, 3
    ''' and 6. At 6, 6 &gt;= 7 - 3, so Down is disabled and the last two labels are hidden.
    ''' </summary>
    Private Sub btnListDown_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        MyParent.BacklightReset.Invoke("listdown")

        If IgnorePress Or ListIndex >= ListItemsText.Length - ListCount Then Exit Sub

        ListPanel.SuspendLayout()

        ListButtonUp.Enabled = True
        ListIndex += ListCount
        If ListIndex >= ListItemsText.Length - ListCount Then
            ListButtonDown.Enabled = False
        End If

        For i As Integer = 0 To ListCount - 1
            Dim l As listLabel = CType(ListPanel.Controls(i), listLabel)
            ' Slots past the end of the list are hidden rather than left showing text from the
            ' previous page.
            If (i + ListIndex) >= ListItemsText.Length Then
                l.Text = ""
                l.Visible = False
            Else
                l.Text = ListItemsText(i + ListIndex)
                l.Tag = ListItemsValue(i + ListIndex)
                l.Visible = True
            End If
            l.Invalidate()
        Next i

        ListPanel.ResumeLayout()

    End Sub

    Private Sub btnListItem_MouseDown(ByVal sender As Object, ByVal e As System.EventArgs)

        MyParent.BacklightReset.Invoke("listitem")

        If IgnorePress Or MyParent.IgnoreKeypress Then Exit Sub

        Dim l As listLabel = CType(sender, listLabel)
        l.SuspendLayout()
        l.BackColor = ListHighlightBgCol
        l.ForeColor = ListHighlightFgCol
        l.ResumeLayout()
        ' ListValue is set before ItemClicked, so the owning screen can read the chosen value
        ' during that call. The highlight is not cleared here.
        ListValue = CInt(l.Tag)

        'clicked code here
        MyParent.ItemClicked(Me)

    End Sub

    ''' <summary>
    ''' itemsValue is indexed in step with itemsText, so it must be at least as long. A fontsize of
    ''' -1 selects a size based on the row pitch.
    ''' </summary>
    Public Sub InitList(ByVal itemsText() As String, ByVal itemsValue() As Integer, ByVal itemsPerPage As Integer, ByVal bgNormalCol As Color, ByVal fgNormalCol As Color, ByVal bgHighlightCol As Color, ByVal fgHighlightCol As Color, ByVal fontsize As Integer)
        IsList = True

        ListCount = itemsPerPage
        ' Row pitch lets the last row end flush with the bottom, with a 4-pixel gap between rows.
        ' For example, Height 116 and 4 per page gives a pitch of 30, an item height of 26 and an
        ' automatic font size of 12.
        Dim rowPitch As Double = (Me.Height + 4) / ListCount
        ListItemHeight = CInt(Math.Floor(rowPitch) - 4)
        Dim autofontsize As Integer = CInt(rowPitch / 2.5)
        If fontsize = -1 Then fontsize = autofontsize
        Dim fitsOnOnePage As Boolean = False
        ' When every item fits on one page, the rows shrink to the item count but keep the pitch
        ' set by itemsPerPage. No arrows are made, and the labels use the full width.
        If itemsText.Length <= ListCount Then
            ListCount = itemsText.Length
            fitsOnOnePage = True
        End If

        'create the panel containing all the labels
        ListPanel = New Panel()
        With ListPanel
            .BackColor = Me.BackColor
            .Width = Me.Width
            .Height = Me.Height

            'create all the labels to contain list
            For i As Integer = 0 To ListCount - 1
                Dim l As New listLabel
                .Controls.Add(l)

                'set up label
                l.Height = ListItemHeight
                If fitsOnOnePage Then
                    l.Width = Me.Width 'full width
                Else
                    ' This leaves a column that is ListItemHeight wide, plus a 4-pixel gap, for
                    ' the square arrow buttons on the right.
                    l.Width = Me.Width - ListItemHeight - 4 'shorter to give room for arrows
                End If
                l.Font = New Font(FontFamily.GenericSansSerif, fontsize, FontStyle.Regular)

                'set the data
                l.Text = itemsText(i)
                l.Tag = itemsValue(i)

                'set xy pos
                l.Left = 0
                l.Top = CInt(Math.Floor(i * rowPitch))

                l.BackColor = bgNormalCol
                l.ForeColor = fgNormalCol

                AddHandler l.MouseDown, AddressOf btnListItem_MouseDown

            Next i

            If Not fitsOnOnePage Then
                'add buttons
                ListButtonUp = New Button
                With ListButtonUp
                    .Width = ListItemHeight
                    .Height = ListItemHeight
                    ' The arrow glyphs depend on the Wingdings font being present.
                    .Text = "é"
                    .Font = New Font("Wingdings", CInt(autofontsize * 0.75), FontStyle.Bold)
                    .Top = 0
                    .Left = ListPanel.Width - ListItemHeight
                    .BackColor = Me.BackColor
                    ' The list always opens on the first page, so Up starts disabled.
                    .Enabled = False
                    AddHandler .Click, AddressOf btnListUp_Click
                End With
                .Controls.Add(ListButtonUp)

                ListButtonDown = New Button
                With ListButtonDown
                    .Width = ListItemHeight
                    .Height = ListItemHeight
                    .Text = "ê"
                    .Font = New Font("Wingdings", CInt(autofontsize * 0.75), FontStyle.Bold)
                    .Top = ListPanel.Height - ListItemHeight
                    .Left = ListPanel.Width - ListItemHeight
                    .BackColor = Me.BackColor
                    AddHandler .Click, AddressOf btnListDown_Click
                End With
                .Controls.Add(ListButtonDown)

            End If

        End With 'panel
        Me.Controls.Add(ListPanel)

        ListItemsText = itemsText
        ListItemsValue = itemsValue

        ListHighlightBgCol = bgHighlightCol
        ListHighlightFgCol = fgHighlightCol

        ListIndex = 0
    End Sub

#End Region 'List Functions

#Region "QRCode Functions"

    ''' <summary>
    ''' Reads width*width modules from data, eight per byte, from the top bit down. Bits run on from
    ''' one row into the next without starting a new byte. Each module is drawn as a ppb x ppb
    ''' block.
    ''' </summary>
    Public Sub SetQRCode(ByRef data() As Byte, ByVal width As Integer, ByVal ppb As Integer)
        ' A 4-module border goes on every side. For example, width 21 and ppb 4 gives (21 + 8) * 4
        ' = 116 pixels square.
        If qrBitmap IsNot Nothing Then qrBitmap.Dispose()
        qrBitmap = New Bitmap((width + 8) * ppb, (width + 8) * ppb) '+8 is for margins on all sides
        Dim g As Graphics = Graphics.FromImage(qrBitmap)
        g.FillRectangle(Brushes.White, 0, 0, qrBitmap.Width, qrBitmap.Height)
        g.Dispose()

        Dim byteIndex As Integer = 0
        Dim bitsWanted As Integer = 0
        Dim byteData As Byte = data(byteIndex)
        ' Drawing starts at module 4 in each direction so that the 4-module border stays white.
        For j As Integer = 4 To width + 4 - 1
            For i As Integer = 4 To width + 4 - 1
                Dim col As Color = If((byteData And 128) <> 0, Color.Black, Color.White)
                For x As Integer = 0 To ppb - 1
                    For y As Integer = 0 To ppb - 1
                        qrBitmap.SetPixel(i * ppb + x, j * ppb + y, col)
                    Next y
                Next x
                byteData *= 2
                bitsWanted += 1
                If bitsWanted = 8 Then
                    bitsWanted = 0
                    byteIndex += 1
                    byteData = data(byteIndex)
                End If
            Next i
        Next j

    End Sub

#End Region 'QRCode Functions

#Region "Gauge functions"

    ''' <summary>
    ''' Returns percent of max, rounded by CInt. For example, 25% of 86 is 21.5, which rounds to 22.
    ''' </summary>
    Private Function GetLength(ByVal percent As Integer, ByVal max As Integer) As Integer
        Return CInt(percent * max / 100)
    End Function

#End Region 'Gauge functions

#Region "Draw Things"

    ''' <summary>
    ''' Overrides the panel paint event
    ''' </summary>
    ''' <param name="e"></param>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)

        ' A list draws nothing here because its labels and buttons are child controls.
        If IsList Then Exit Sub

        If IsGauge Then

            'draw frame
            Dim frameWidth As Integer = 2

            Dim margin As Integer = 5

            Dim gaugeWidth As Integer = Me.Width - 2 * margin
            Dim gaugeHeight As Integer = Me.Height - 2 * margin

            Dim framePen As New Pen(Color.Black, frameWidth)
            e.Graphics.DrawRectangle(framePen, margin, margin, gaugeWidth, gaugeHeight)
            framePen.Dispose()

            gaugeWidth -= 2 * frameWidth
            gaugeHeight -= 2 * frameWidth

            'draw bars
            Dim gaugeValue As Integer = 0
            ' The gauge level is read from the Value text as a percentage and capped at 100.
            Globals.TryParse(Me.Value.Text, gaugeValue)

            Dim length As Integer = 0
            Dim barTop As Integer = 0

            Dim v As Integer = System.Math.Min(gaugeValue, 100)
            If GaugeVertical Then
                ' For example, a panel 100 high gives 90 inside the margins and 86 inside the
                ' frame. A value of 50 then fills 43 pixels, rising from the bottom.
                length = GetLength(v, gaugeHeight)
                barTop = gaugeHeight - length
                e.Graphics.FillRectangle(Brushes.Green, margin + frameWidth, margin + frameWidth + barTop, gaugeWidth, length)
            Else
                length = GetLength(v, gaugeWidth)
                e.Graphics.FillRectangle(Brushes.Green, margin + frameWidth, margin + frameWidth, length, gaugeHeight)
            End If

        End If

        ' The QR code is centred. When it is larger than the panel it is pinned to the top-left.
        ' Nothing else is drawn after it.
        If IsQRCode Then
            Dim x As Integer = CInt((Me.Width - qrBitmap.Width) / 2)
            If x < 0 Then x = 0
            Dim y As Integer = CInt((Me.Height - qrBitmap.Height) / 2)
            If y < 0 Then y = 0
            e.Graphics.DrawImage(qrBitmap, x, y)
            Exit Sub

        End If ' IsQRCode

        'draw title if any
        Select Case Style
            Case 1, 3, 5, 7, TOGGLE_STYLE_A, TOGGLE_STYLE_B

                Title.Draw()

        End Select 'title

        'draw value if any
        Select Case Style
            Case 2, 3, 6, 7, TOGGLE_STYLE_A, TOGGLE_STYLE_B

                Value.Draw()

        End Select 'value

        'draw units if any
        Select Case Style
            Case 4, 5, 6, 7, TOGGLE_STYLE_A, TOGGLE_STYLE_B

                Units.Draw()

        End Select 'units


    End Sub

#End Region 'Draw Things

#Region "MouseEvents"

    ''' <summary>
    ''' Sends a press through the same path as a real mouse down, so the IgnoreKeypress,
    ''' DoWholePress and IgnorePress checks still apply.
    ''' </summary>
    Public Sub MyMouseDown(ByVal e As MouseEventArgs)
        OnMouseDown(e)
    End Sub

    ''' <summary>
    ''' Overridden event to provide behaviour for panel pressed
    ''' </summary>
    ''' <param name="e"></param>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        'ONLY need to check the parent IgnoreKeypress, if parent is not there then ignore that check

        If Not MyParent Is Nothing AndAlso MyParent.IgnoreKeypress Then Exit Sub

        'now fire panel event for arbitrary panel
        If (Not MyParent Is Nothing AndAlso MyParent.DoWholePress) Or (Not IgnorePress) Then

            MyParent.ItemClicked(Me)
            Exit Sub

        End If 'arbitrary panel

    End Sub

#End Region 'MouseEvents

End Class 'dbPanel
