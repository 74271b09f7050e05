' Drives a grid-based touch panel: a fixed pool of dbPanel slots on a host panel is laid out,
' styled and filled from XML page and update packets, and touches on those slots become XML press
' messages for the comms callback. DecodeXml is the entry point; it resets page state and lays out
' the grid, then hands each item element to SetItemInfo for a full page, UpdateItemInfo for an
' update, or AddLiveInfo when the page has a live report background. Style attributes are
' space-separated "name" or "name=value" tokens read through GetStyleByName. Per-page state is
' shared by these methods: grid size, font sizes, the page hash, the edit slot and the alarm
' arrays. ItemClicked, the scroll buttons and the alarm panel handlers respond to touches, open
' the keyboard through the KeyBoard host and report through the callbacks. DecodeXml, SetItemInfo
' and UpdateItemInfo re-run themselves on the UI thread through Invoke when called from another
' thread.
Imports System
Imports System.Xml
Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms
Imports System.IO.Ports
Imports System.Collections

''' <summary>
''' Typed collection of the item slots; a slot's position in the list is its slot index, and the XML
''' id of an item is that index plus one.
''' </summary>
Public Class dbItemArray
    Inherits CollectionBase

    ''' <summary>
    ''' Casts the stored entry back to dbPanel; Index must be between 0 and Count - 1, which
    ''' DecodeXml and the span loop in SetItemInfo check before indexing.
    ''' </summary>
    Default Public Property Item(ByVal Index As Integer) As dbPanel
        Get
            Return DirectCast(List.Item(Index), dbPanel)
        End Get

        Set(ByVal value As dbPanel)
            List.Item(Index) = value
        End Set
    End Property

    ''' <summary>
    ''' Parent of every control this class creates; its size places the report controls and its
    ''' BackColor is used as the press highlight colour.
    ''' </summary>
    Private HostPanel As Panel
    Private HostKB As KeyBoard
    ''' <summary>
    ''' Passed to the keyboard unchanged as the callback for finished edits.
    ''' </summary>
    Private KBAction As Action
    ''' <summary>
    ''' Receives each outgoing XML press or alarm message; every call in this class passes True as
    ''' the second argument.
    ''' </summary>
    Private HostComms As Action(Of String, Boolean)
    ''' <summary>
    ''' Invoked with a short reason string as the first step of every click handler, before any
    ''' check that might ignore the click.
    ''' </summary>
    Public BacklightReset As Action(Of String)
    ''' <summary>
    ''' Hash from the last full page that carried a hash element; DecodeXml rejects an update whose
    ''' hash differs from it.
    ''' </summary>
    Public panelHash As String = ""

    ''' <summary>
    ''' One report text box for the whole page: the report text of any item is written here, and
    ''' clicking a report item shows it with the three buttons below.
    ''' </summary>
    Private txtReport As TextBox
    Private btnUp As Button
    Private btnDown As Button
    Private btnExit As Button

    ''' <summary>
    ''' Each text report scroll click sends SCROLL_LINES + 1 line messages; the value is also the
    ''' offset that parks btnExit just past the host's right edge.
    ''' </summary>
    Const SCROLL_LINES As Integer = 10

    ''' <summary>
    ''' Fixed-size clipping window for a live report; pnlLiveReport inside it is taller and is moved
    ''' up and down to scroll, and txtLiveReport holds the static background text under the live
    ''' value boxes.
    ''' </summary>
    Private pnlLiveReportWindow As Panel
    Private pnlLiveReport As Panel
    Private txtLiveReport As TextBox

    ''' <summary>
    ''' Highest line number the live report must show; it sizes pnlLiveReport and grows when a live
    ''' point arrives with a larger y.
    ''' </summary>
    Private liveLineCount As Integer
    Private IsLiveReport As Boolean = False

    ' Create the Timer.
    Private WithEvents TimerHighlight As New System.Windows.Forms.Timer
    ''' <summary>
    ''' The one item currently shown in the highlight colour, restored by the next timer tick; a
    ''' second press within the interval replaces it.
    ''' </summary>
    Private HighlightItem As dbPanel

    ''' <summary>
    ''' Font sizes for the current page, reset to the global defaults by each full page and
    ''' replaceable through the page's fs style; SetItemInfo picks big or small per element.
    ''' </summary>
    Private fsTitleBig As Integer
    Private fsTitleSmall As Integer
    Private fsValueBig As Integer
    Private fsValueSmall As Integer
    Private fsUnitsBig As Integer
    Private fsUnitsSmall As Integer

    ''' <summary>
    ''' Item defaults and the page background; bgThisPage is set per page and painted onto slots
    ''' that no item claims.
    ''' </summary>
    Private fgItemDefault = Color.Black
    Private bgItemDefault = Color.LightGray
    Private bgPageDefault = Color.White
    Private bgThisPage As Color

    ''' <summary>
    ''' Slot being edited through the keyboard, or -1; while it is 0 or more ItemClicked ignores
    ''' slot presses, and a new page sets it back to -1.
    ''' </summary>
    Public EditItemId = -1
    Public Enabled = False
    Public IsFatalError = False

    ''' <summary>
    ''' Grid shape and cell size in pixels, recomputed on each full page and used by SetItemInfo to
    ''' size spanning items.
    ''' </summary>
    Public Columns = DEFAULT_NUM_COLUMNS
    Public Rows = DEFAULT_NUM_ROWS
    Public ColumnWidth = 0
    Public RowHeight = 0

    ''' <summary>
    ''' set if page is not in new layout 'size'
    ''' </summary>
    ''' <remarks></remarks>
    Private LegacyLayout = True

    ''' <summary>
    ''' DoWholePress makes any press send id 0 instead of the slot's own id; both flags are reset
    ''' per page and set by an item with id 0.
    ''' </summary>
    Public DoWholePress = False
    Public LogWholePress = True

    ''' <summary>
    ''' When True, a press only resets the backlight and is otherwise dropped.
    ''' </summary>
    Public IgnoreKeypress As Boolean = False

    ''' <summary>
    ''' Parallel arrays describing the alarm list, one entry per row and always the same length; the
    ''' current page's first shown entry is AlarmListIndex.
    ''' </summary>
    Private AlarmItemsText() As String = Nothing
    Private AlarmItemsDate() As String = Nothing
    Private AlarmItemsId() As Integer = Nothing
    Private AlarmItemsState() As Integer = Nothing
    Private AlarmListIndex = 0
    ''' <summary>
    ''' Overlay sized to the LCD that holds the alarm rows and its own up, down and exit buttons,
    ''' rebuilt by UpdateAlarms.
    ''' </summary>
    Private AlarmPanel As Panel = Nothing

    ''' <summary>
    ''' Builds every control once on the host and keeps the callbacks. Controls added earlier sit
    ''' above later ones in WinForms z-order, so the report box, buttons, live window and alarm
    ''' panel cover the item slots added at the end when they are visible. The report and live
    ''' controls start hidden.
    ''' </summary>
    Public Sub New(ByVal host As Panel, ByVal kb As KeyBoard, ByVal kbCallback As Action, _
                   ByVal commsCallback As Action(Of String, Boolean), ByVal backlightCallback As Action(Of String))
        Dim i As Integer
        Dim dbItem As dbPanel

        HostPanel = host
        HostKB = kb
        KBAction = kbCallback
        HostComms = commsCallback
        BacklightReset = backlightCallback

        ' Report box fills the host less a 4 pixel margin on each side and shows no scroll bars,
        ' because scrolling is done by the up and down buttons.
        txtReport = New System.Windows.Forms.TextBox
        host.Controls.Add(txtReport)
        With txtReport
            .Top = 4
            .Left = 4
            .Width = HostPanel.Width - 8
            .Height = HostPanel.Height - 8
            .BorderStyle = BorderStyle.None
            .ReadOnly = True
            .Multiline = True
            .ScrollBars = ScrollBars.None
            .Visible = False
            .Font = New Font(FontFamily.GenericMonospace, REPORT_FONTSIZE, FontStyle.Bold)
            .BackColor = bgItemDefault
        End With

        btnUp = New System.Windows.Forms.Button
        host.Controls.Add(btnUp)
        With btnUp
            .Width = REPORT_BUTTON_WIDTH
            .Height = REPORT_BUTTON_HEIGHT
            ' All three buttons sit on the host's right edge: up at the top, down at the bottom,
            ' exit centred vertically between them.
            .Left = HostPanel.Width - 4 - .Width
            .Top = 4
            .Visible = False
            .Text = "é"
            .Font = New Font("Wingdings", 28, FontStyle.Bold)
            .BringToFront()
            AddHandler btnUp.Click, AddressOf btnUp_Click
            .FlatStyle = FlatStyle.Flat
        End With

        btnDown = New System.Windows.Forms.Button
        host.Controls.Add(btnDown)
        With btnDown
            .Width = REPORT_BUTTON_WIDTH
            .Height = REPORT_BUTTON_HEIGHT
            .Left = HostPanel.Width - 4 - .Width
            .Top = HostPanel.Height - 4 - .Height
            .Visible = False
            .Text = "ê"
            .Font = New Font("Wingdings", 28, FontStyle.Bold)
            .BringToFront()
            AddHandler btnDown.Click, AddressOf btnDown_Click
            .FlatStyle = FlatStyle.Flat
        End With

        btnExit = New System.Windows.Forms.Button
        host.Controls.Add(btnExit)
        With btnExit
            .Width = REPORT_BUTTON_WIDTH
            .Height = REPORT_BUTTON_HEIGHT
            .Left = HostPanel.Width - 4 - .Width
            .Top = (HostPanel.Height - 4 - .Height) / 2
            .Visible = False
            .Text = "Exit"
            .Font = New Font("Tahoma", REPORT_BUTTON_FONTSIZE, FontStyle.Bold)
            .BringToFront()
            AddHandler btnExit.Click, AddressOf btnExit_Click
            .FlatStyle = FlatStyle.Flat
        End With

        ' The window and the inner panel start the same size; DecodeXml later makes the inner
        ' panel taller for the background text, and the scroll buttons move its Top.
        pnlLiveReportWindow = New Panel
        host.Controls.Add(pnlLiveReportWindow)
        With pnlLiveReportWindow
            .Top = 4
            .Left = 4
            .Width = HostPanel.Width - 8
            .Height = HostPanel.Height - 8
            .Visible = False
            .BackColor = bgItemDefault

            pnlLiveReport = New Panel
            .Controls.Add(pnlLiveReport)
            With pnlLiveReport
                .Top = 0
                .Left = 0
                .Width = pnlLiveReportWindow.Width
                .Height = pnlLiveReportWindow.Height
                .BackColor = bgItemDefault

                ' Background text box is the first child of pnlLiveReport; AddLiveInfo and
                ' DecodeXml rely on it ending up as the last child once live points are brought to
                ' the front.
                txtLiveReport = New System.Windows.Forms.TextBox
                .Controls.Add(txtLiveReport)
                With txtLiveReport
                    .Width = pnlLiveReportWindow.Width
                    .Height = pnlLiveReportWindow.Height
                    .Font = New Font(FontFamily.GenericMonospace, 16, FontStyle.Bold)
                    .BackColor = bgItemDefault
                    .WordWrap = False
                    .Multiline = True
                    .BorderStyle = BorderStyle.None
                    .ReadOnly = True
                    .Cursor = Cursors.Arrow
                End With

            End With

        End With

        ' Alarm panel is sized from the LCD constants rather than the host and stays empty until
        ' UpdateAlarms fills it.
        AlarmPanel = New Panel
        With AlarmPanel
            .Left = 4
            .Top = 4
            .Width = LCD_WIDTH - 8
            .Height = LCD_HEIGHT - 8
        End With
        host.Controls.Add(AlarmPanel)

        ' Highlight lasts one tick of 250 ms; the tick handler then disables the timer.
        TimerHighlight.Interval = 250

        Columns = DEFAULT_NUM_COLUMNS
        Rows = DEFAULT_NUM_ROWS
        ' Cell size shares the screen among the columns after ITEM_SPACING gaps on both sides and
        ' between them; for example, if the width were 1024 with spacing 4, two columns give (1024
        ' - 12) / 2 = 506.
        ColumnWidth = (LCD_WIDTH - ((Columns + 1) * ITEM_SPACING)) / Columns
        RowHeight = (LCD_HEIGHT - ((Rows + 1) * ITEM_SPACING)) / Rows

        ' Creates the full pool of MAX_NUM_ITEMS slots up front; pages only move, restyle, show
        ' and hide them, so a page can never use more slots than this.
        For i = 0 To MAX_NUM_ITEMS - 1
            dbItem = New dbPanel(Me)
            host.Controls.Add(dbItem)
            List.Add(dbItem)
            With dbItem
                .Top = 0
                .Left = 0
                ' Count - 1 is the index the slot was just given, so Tag holds the slot index.
                .Tag = Count - 1
            End With
        Next
    End Sub

    ''' <summary>
    ''' Lets UpdateItemInfo re-run itself on the UI thread with the same arguments.
    ''' </summary>
    Private Delegate Sub UpdateItemInfoInvoker(ByVal id As Integer, ByVal nodeItem As XmlNode)

    ''' <summary>
    ''' Applies an update packet to one slot without relayout: only title, value, units and report
    ''' texts change, fonts and sizes stay as the last full page set them.
    ''' </summary>
    Private Sub UpdateItemInfo(ByVal id As Integer, ByVal nodeUpdate As XmlNode)
        Dim dbItem As dbPanel
        Dim nodeTitle, nodeValue, nodeUnits As XmlNode
        Dim nodeChild As XmlNode
        Dim anyChanges As Boolean

        dbItem = Me(id)
        ' Invoke blocks until the UI thread has run the call; the Exit Sub keeps this thread from
        ' touching the controls after it.
        If dbItem.InvokeRequired Then
            ' http://www.codeproject.com/KB/cs/threadsafeformcontrols.aspx
            ' http://www.codeproject.com/KB/cpp/C__Threads.aspx
            dbItem.Invoke(New UpdateItemInfoInvoker(AddressOf UpdateItemInfo), id, nodeUpdate)
            Exit Sub
        End If

        anyChanges = False

        ' Items whose style is above TOGGLE_STYLE_A take their new text from the tg style through
        ' SetToggleInfo, so the tg rules decide which label gets which text.
        If (dbItem.Style > TOGGLE_STYLE_A) Then
            nodeTitle = GetChildByName(nodeUpdate, "title")
            nodeValue = GetChildByName(nodeUpdate, "value")
            nodeUnits = GetChildByName(nodeUpdate, "units")
            SetToggleInfo(id, dbItem, nodeUpdate, nodeTitle, nodeValue, nodeUnits)
            anyChanges = True
        Else
            ' An element that is missing from the update leaves that label as it is; a present but
            ' empty element clears it. Each "|" becomes a line break.
            nodeChild = GetChildByName(nodeUpdate, "title")
            If nodeChild IsNot Nothing Then
                dbItem.Title.Text = ConvertPipeToCrLf(nodeChild.InnerText)
                anyChanges = True
            End If

            nodeChild = GetChildByName(nodeUpdate, "value")
            If nodeChild IsNot Nothing Then
                dbItem.Value.Text = ConvertPipeToCrLf(nodeChild.InnerText)
                anyChanges = True
            End If

            nodeChild = GetChildByName(nodeUpdate, "units")
            If nodeChild IsNot Nothing Then
                dbItem.Units.Text = ConvertPipeToCrLf(nodeChild.InnerText)
                anyChanges = True
            End If

            ' Report text goes to the shared report box, replacing whatever any other item put
            ' there.
            nodeChild = GetChildByName(nodeUpdate, "report")
            If nodeChild IsNot Nothing Then
                txtReport.Text = nodeChild.InnerText
                anyChanges = True
            End If
        End If

        ' Repaints only when at least one text was written; every toggle-path update counts as a
        ' change.
        If anyChanges Then dbItem.Invalidate()
    End Sub

    Private Delegate Function SetToggleInfoInvoker(ByVal item As dbPanel, ByVal nodeItem As XmlNode, _
                                                   ByVal nodeTitle As XmlNode, ByVal nodeValue As XmlNode, ByVal nodeUnits As XmlNode) As Boolean

    ''' <summary>
    ''' Set toggle control if style tg is on item, symbol attribute present
    ''' </summary>
    ''' <param name="dbItem"></param>
    ''' <param name="nodeItem"></param>
    ''' <remarks></remarks>
    Private Function SetToggleInfo(ByVal id As Integer, ByVal dbItem As dbPanel, _
                                   ByVal nodeItem As XmlNode, _
                                   ByVal nodeTitle As XmlNode, ByVal nodeValue As XmlNode, ByVal nodeUnits As XmlNode) As Boolean
        ' Reads a tg token and writes the chosen text into one label. The first field is state,
        ' target and source: state a or b picks TOGGLE_STYLE_A or TOGGLE_STYLE_B, the digit picks
        ' Title, Value or Units, and the letter picks the source text. Later fields are the toggle
        ' bit, on background and on foreground. Returns True only for states a and b; any other
        ' state, a missing style or a short first field returns False and changes nothing.
        Dim nodeToggle As XmlNode
        Dim styles() As String
        Dim toggle As String
        Dim values() As String
        Dim state, redraw, position As String
        Dim current As String
        Dim anyChanges As Boolean = False

        '<item id="101" style="tg=b1,0,0,0,0">
        '  <title>Button Off</title>
        '  <units/>
        '  <value/>
        '</item>

        ' styles are space separated
        ' toggle=[a/b][1/2/3][p/c]
        '        [a/b]=size large, small
        '        [1]value[2]units[3]title
        '        [t/i/v/u/n] - text, icon, value, units, none
        ' toggle=[a/b][1-3][t/i/v/u/n],bit,obc,ofc
        nodeToggle = nodeItem.Attributes.GetNamedItem("style")
        ' Without a style attribute the item is not a toggle at all.
        If nodeToggle IsNot Nothing Then
            ' Splits on single spaces, so two spaces in a row produce an empty token that matches
            ' no style.
            styles = nodeToggle.InnerText.Split(" ")
            toggle = GetStyleByName(styles, "tg")
            If (toggle IsNot Nothing) Then
                ' toggle=[a/b][1/2/3][vuto]
                values = toggle.Split(",")
                ' For example "tg=b2vu,3,00ff00,000000" gives state b, target 2 (Value), source v
                ' with u appended, toggle bit 3, on background 00ff00 and on foreground 000000.
                If values.Length > 0 Then
                    ' Fewer than three characters in the first field means no usable state, target
                    ' and source, so the item is left unchanged.
                    If values(0).Length >= 3 Then
                        state = values(0).Substring(0, 1)
                        redraw = values(0).Substring(1, 1)
                        position = values(0).Substring(2, 1)
                        current = String.Empty
                        ' Sources t, n and i all read the title element; an unknown source letter
                        ' leaves current empty.
                        Select Case position
                            Case "t", "n", "i"
                                ' one line added in decode
                                If nodeTitle IsNot Nothing Then
                                    current = ConvertPipeToCrLf(nodeTitle.InnerText)
                                End If
                            Case "v"
                                ' value
                                If nodeValue IsNot Nothing Then
                                    current = ConvertPipeToCrLf(nodeValue.InnerText)
                                End If
                                ' A fourth character u after v appends the units text after a
                                ' space; for value 21 and units C the label gets "21 C".
                                If values(0).Length > 3 Then
                                    If values(0).Substring(3, 1) = "u" Then
                                        ' value units
                                        If nodeUnits IsNot Nothing Then
                                            current += " " + ConvertPipeToCrLf(nodeUnits.InnerText)
                                        End If
                                    End If
                                End If
                            Case "u"
                                ' units
                                If nodeUnits IsNot Nothing Then
                                    current = ConvertPipeToCrLf(nodeUnits.InnerText)
                                End If
                        End Select
                        ' States a and b differ only in the layout style they set; SetItemInfo
                        ' lays out the three labels from TOGGLE_STYLE_A or TOGGLE_STYLE_B.
                        Select Case state
                            Case "a"
                                ' set onlly if present in layout
                                Select Case redraw
                                    Case "1"
                                        ' An empty result never overwrites a label, so a source
                                        ' element that is missing or empty keeps the old text.
                                        If current <> String.Empty Then dbItem.Title.Text = current
                                    Case "2"
                                        If current <> String.Empty Then dbItem.Value.Text = current
                                    Case "3"
                                        If current <> String.Empty Then dbItem.Units.Text = current
                                End Select
                                dbItem.Style = TOGGLE_STYLE_A
                                SetToggleInfo = True
                                anyChanges = True
                            Case "b"
                                ' set always - may not be present in layout
                                Select Case redraw
                                    Case "1"
                                        If current <> String.Empty Then dbItem.Title.Text = current
                                    Case "2"
                                        If current <> String.Empty Then dbItem.Value.Text = current
                                    Case "3"
                                        If current <> String.Empty Then dbItem.Units.Text = current
                                End Select
                                dbItem.Style = TOGGLE_STYLE_B
                                SetToggleInfo = True
                                anyChanges = True
                        End Select
                        ' The extra fields are read only for a recognised state; missing trailing
                        ' fields leave the item's current bit and colours.
                        If (anyChanges) Then
                            If values.Length > 1 Then
                                ' The toggle bit is the position this item takes in the toggle
                                ' list that a T button sends; SetItemInfo treats only a bit of 0
                                ' or more as a toggle.
                                TryParse(values(1), dbItem.ToggleBit)
                            End If
                            If values.Length > 2 Then
                                dbItem.ToggleOnBgCol = MakeColour(values(2))
                            End If
                            If values.Length > 3 Then
                                dbItem.ToggleOnFgCol = MakeColour(values(3))
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Lets AddLiveInfo re-run itself on the UI thread.
    ''' </summary>
    Private Delegate Sub AddLiveInfoInvoker(ByVal id As Integer, ByVal nodeItem As XmlNode, ByVal IsUpdate As Boolean)

    ''' <summary>
    ''' Places or refreshes one live value text box over the live report background. A new point
    ''' gets x, y and width from the attributes in character cells, while an update only changes its
    ''' text.
    ''' </summary>
    Private Sub AddLiveInfo(ByVal id As Integer, ByVal nodeItem As XmlNode, ByVal IsUpdate As Boolean)
        Dim livePoint As liveTextBox
        Dim node, nodeAlign As XmlNode
        Dim x, y, w As Integer
        Dim align As String
        Dim nodeX, nodeY, nodeWidth As XmlNode

        ' Points are created on demand and indexed by id. The background box counts as one child,
        ' so ids are expected to start at 1 and rise by one: id 1 finds one child and adds a
        ' point, id 2 finds two and adds another.
        If id >= pnlLiveReport.Controls.Count Then
            livePoint = New liveTextBox()
            pnlLiveReport.Controls.Add(livePoint)
            With livePoint
                .Name = "point" + id.ToString()
                .Visible = True
                .BringToFront()
                .Font = txtLiveReport.Font
                .Height = LIVE_REPORT_CHAR_HEIGHT
                .BackColor = .Parent.BackColor
                .Cursor = Cursors.Arrow
            End With
        Else
            ' Each new point is brought to the front, which moves it to child index 0 and pushes
            ' older points and the background box back. With points 1 and 2 added, there are three
            ' children and id 1 maps to index 3 - 1 - 1 = 1, which is point 1; id 2 maps to index
            ' 0.
            livePoint = DirectCast(pnlLiveReport.Controls(pnlLiveReport.Controls.Count - 1 - id), liveTextBox)
        End If

        If livePoint.InvokeRequired Then
            livePoint.Invoke(New AddLiveInfoInvoker(AddressOf AddLiveInfo), id, nodeItem, IsUpdate)
        End If

        ' Only a full page sets position, size and alignment; an update keeps the existing
        ' placement.
        If Not IsUpdate Then
            ' new point or clear message, get location
            x = 0
            y = 0
            w = 20
            nodeX = nodeItem.Attributes.GetNamedItem("x")
            If nodeX IsNot Nothing Then TryParse(nodeX.InnerText, x)
            nodeY = nodeItem.Attributes.GetNamedItem("y")
            If nodeY IsNot Nothing Then TryParse(nodeY.InnerText, y)
            nodeWidth = nodeItem.Attributes.GetNamedItem("width")
            If nodeWidth IsNot Nothing Then TryParse(nodeWidth.InnerText, w)
            nodeAlign = nodeItem.Attributes.GetNamedItem("align")
            If nodeAlign IsNot Nothing Then
                align = nodeAlign.InnerText
                Select Case align
                    Case "left"
                        livePoint.Format.Alignment = StringAlignment.Near
                    Case "right"
                        livePoint.Format.Alignment = StringAlignment.Far
                End Select
            End If
            With livePoint
                ' Positions are in character cells plus a 4 pixel left margin; x = 10, y = 3,
                ' width 8 gives Left 4 + 10 cells, Top 3 rows and a width of 8 cells.
                .Left = 4 + (x * LIVE_REPORT_CHAR_WIDTH)
                .Top = y * LIVE_REPORT_CHAR_HEIGHT
                .Width = w * LIVE_REPORT_CHAR_WIDTH
                .Height = LIVE_REPORT_CHAR_HEIGHT
                ' Grows the scrolling panel when a point lands below the lines declared by the
                ' background, so the down button can reach it.
                If y > liveLineCount Then
                    liveLineCount = y
                    pnlLiveReport.Height = (liveLineCount + 1) * LIVE_REPORT_CHAR_HEIGHT
                End If
            End With
        End If

        ' Text is replaced only when it differs. Right-aligned points lose leading spaces and all
        ' others lose trailing spaces, and only updates repaint here, because a new page is drawn
        ' when the layout resumes.
        node = GetChildByName(nodeItem, "value")
        If node IsNot Nothing Then
            If livePoint.Text <> node.InnerText Then
                livePoint.Text = node.InnerText
                If livePoint.Format.Alignment = StringAlignment.Far Then
                    livePoint.Text = LTrim(livePoint.Text)
                Else
                    livePoint.Text = RTrim(livePoint.Text)
                End If
                If IsUpdate Then livePoint.Invalidate()
            End If
        Else
            ' A missing value element blanks the point.
            livePoint.Text = ""
        End If
    End Sub

    Private Delegate Sub SetItemInfoInvoker(ByVal id As Integer, ByVal nodeItem As XmlNode)
    ''' <summary>
    ''' Configures one slot from a page item: reads the style tokens for span, flags, colours,
    ''' fonts, list, toggle, report and alarms, reads the type letters, sizes the slot over the
    ''' cells it spans, hides the covered slots, sets the texts and finally lays out the labels by
    ''' style. The slot must be fresh (InUse -1) for the full path to run.
    ''' </summary>
    Private Sub SetItemInfo(ByVal id As Integer, ByVal nodeItem As XmlNode)
        Dim dbItem As dbPanel
        Dim toggled As Boolean
        Dim nodeStyle, nodeType As XmlNode
        Dim boxColumns, boxRows As Integer
        Dim nodeChild As XmlNode
        Dim listitems() As String = Nothing
        Dim listitemsid() As Integer = Nothing

        dbItem = Me(id)

        ' Same blocking Invoke pattern as UpdateItemInfo; nothing below runs on the calling
        ' thread.
        If dbItem.InvokeRequired Then
            ' http://www.codeproject.com/KB/cs/threadsafeformcontrols.aspx
            ' http://www.codeproject.com/KB/cpp/C__Threads.aspx
            dbItem.Invoke(New SetItemInfoInvoker(AddressOf SetItemInfo), id, nodeItem)
            Exit Sub
        End If

        toggled = False

        ' take titles based on split/toggle
        boxColumns = 1  ' columns in grid
        boxRows = 1     ' columns in grid
        Dim titleText = ""
        Dim valueText = ""
        Dim unitsText = ""
        Dim nodeTitle = GetChildByName(nodeItem, "title")
        Dim nodeValue = GetChildByName(nodeItem, "value")
        Dim nodeUnits = GetChildByName(nodeItem, "units")

        ' A slot whose InUse is not -1 has already been claimed on this page by itself or by an
        ' earlier spanning item, so only its toggle text is refreshed and it keeps its size and
        ' visibility. This is why a page must list spanning items before the items in the cells
        ' they cover.
        If dbItem.InUse <> -1 Then
            SetToggleInfo(id, dbItem, nodeItem, nodeTitle, nodeValue, nodeUnits)
            Exit Sub
        End If
        '
        ' set style
        '
        ' <title>|First|line|of|text</title>
        Dim listItemsPerPage = 4
        ' List settings start from the global defaults and are replaced field by field from a list
        ' style.
        Dim listBgNormal = Globals.LIST_NORMAL_BG_COL
        Dim listFgNormal = Globals.LIST_NORMAL_FG_COL
        Dim listBgHighlight = Globals.LIST_HIGHLIGHT_BG_COL
        Dim listFgHighlight = Globals.LIST_HIGHLIGHT_FG_COL

        ' Every item starts as style 7 (title, value and units all shown) in the default colours;
        ' the id style below can narrow it.
        dbItem.Style = 7
        dbItem.Title.ForeColor = fgItemDefault
        dbItem.Value.ForeColor = fgItemDefault
        dbItem.Units.ForeColor = fgItemDefault
        dbItem.Colour = bgItemDefault

        Const BASE_MARGINS = 4
        Dim fstitle = FontStyle.Regular
        Dim fsvalue = FontStyle.Regular
        Dim fsunits = FontStyle.Regular
        ' Small sizes are the default for all three labels; only a single-element style switches
        ' that label to its big size.
        Dim baseTitleSize = fsTitleSmall
        Dim baseValueSize = fsValueSmall
        Dim baseUnitsSize = fsUnitsSmall
        Dim listFontSize As Integer

        listFontSize = -1

#Region "alv"

        ' Without a style attribute the item keeps style 7, default colours and small fonts, and
        ' only the type attribute and texts apply.
        nodeStyle = nodeItem.Attributes.GetNamedItem("style")

        If (nodeStyle IsNot Nothing) Then
            Dim styles() As String = nodeStyle.InnerText.Split(" ")

            '
            ' L
            '
            Dim listinfo = GetStyleByName(styles, "list")
            ' For example "list=6,,,ff0000" shows six rows per page, keeps both normal colours and
            ' the highlight foreground, and uses ff0000 as the highlight background.
            If (listinfo IsNot Nothing) Then
                ' The list fields are: rows per page, normal bg, normal fg, highlight bg,
                ' highlight fg. Empty fields keep the Globals defaults.
                Dim values() As String = listinfo.Split(",")
                Dim count As Integer
                'empty string fudging
                If values.Length > 0 Then
                    TryParse(values(0), listItemsPerPage)
                End If
                If (values.Length > 1) AndAlso (values(1).Length > 0) Then
                    listBgNormal = MakeColour(values(1))
                End If
                If (values.Length > 2) AndAlso (values(2).Length > 0) Then
                    listFgNormal = MakeColour(values(2))
                End If
                If (values.Length > 3) AndAlso (values(3).Length > 0) Then
                    listBgHighlight = MakeColour(values(3))
                End If
                If (values.Length > 4) AndAlso (values(4).Length > 0) Then
                    listFgHighlight = MakeColour(values(4))
                End If
                ' Each direct list child becomes one row; its text is the row text and its id
                ' attribute the row id, kept in two arrays of equal length.
                Dim nodelist As XmlNodeList = nodeItem.SelectNodes("./list")
                'REDIM for these array's
                listitems = New String(nodelist.Count - 1) {}
                listitemsid = New Integer(nodelist.Count - 1) {}
                For count = 0 To nodelist.Count - 1
                    Dim node As XmlNode = nodelist.Item(count)
                    listitems(count) = node.InnerText
                    Dim fAttribute As XmlNode = node.Attributes.GetNamedItem("id")
                    TryParse(fAttribute.Value, listitemsid(count))
                Next
            End If

            ' A bare nolog token marks this item's press messages with nolog="true".
            Dim nolog = GetStyleByName(styles, "nolog")
            If nolog IsNot Nothing Then
                dbItem.LogButtonPress = False
            End If

            '
            ' I
            '
            Dim iddetail = GetStyleByName(styles, "id")
            ' The id token gives the span end and the flag letters. Letters t, n, i, v and u
            ' choose which labels are shown, g makes a gauge, e makes the item ignore presses, and
            ' a, b, B, f, T, p and P set edit options.
            If (iddetail IsNot Nothing) Then
                Dim toid As Integer = id
                ' A page without a valid size style uses the legacy forms, where only a single
                ' digit at character index 1, or index 2 after a comma, is read as the span end.
                If LegacyLayout Then
                    ' style id=* - applies to whole page
                    Select Case iddetail.Length
                        Case 0, 1
                            ' legacy id=@ or id=*
                        Case 2
                            ' legacy id=@n
                            If TryParse(iddetail(1), toid) Then
                                toid -= 1
                            Else
                                ' legacy - must be a *
                            End If
                        Case Else
                            ' legacy id=@n,n,
                            ' get second (spanto) value
                            Dim valueStart As Integer = 1
                            If iddetail(1) = "," Then valueStart = 2
                            If TryParse(iddetail(valueStart), toid) Then
                                toid -= 1
                            Else
                                ' may be a *
                            End If
                    End Select
                Else
                    ' style id=@n,n,
                    ' get second (spanto) value
                    Dim fields() = iddetail.Split(",")
                    ' The span end is the run of leading digits in the second field, minus one to
                    ' make it a slot index; "1,6tv" gives 5. No digits give 0 - 1 = -1, which
                    ' means the item covers only its own slot.
                    If fields.Length > 1 Then
                        toid = 0
                        For count As Integer = 0 To fields(1).Length - 1
                            If Not IsNumeric(fields(1).Chars(count)) Then Exit For
                            toid = (toid * 10) + Integer.Parse(fields(1).Chars(count))
                        Next
                        toid -= 1
                        If toid = -1 Then toid = id
                    End If
                End If
                ' Returns before fonts, size and visibility are set when the item's own slot lies
                ' outside the grid or the span end is greater than Columns * Rows.
                If ((id >= Columns * Rows) Or (toid > Columns * Rows)) Then
                    Exit Sub
                End If
                ' The span is counted in whole rows and columns from the owner. With Columns 4, id
                ' 1 and span end 6, the difference is 5: 5 Mod 4 + 1 = 2 columns and 5 \ 4 + 1 = 2
                ' rows, covering slots 1, 2, 5 and 6. A span end before the owner is clamped to
                ' one cell.
                boxColumns = ((toid - id) Mod Columns) + 1
                If (boxColumns < 1) Then boxColumns = 1
                If (boxColumns > Columns) Then boxColumns = Columns
                boxRows = ((toid - id) \ Columns) + 1
                If (boxRows < 1) Then boxRows = 1
                If (boxRows > Rows) Then boxRows = Rows
                ' Style is rebuilt from the letters, starting from nothing, so the id token fully
                ' replaces the default of 7.
                dbItem.Style = 0
                ' An e anywhere in the token skips all display letters and makes the item ignore
                ' presses.
                If (InStr(iddetail, "e") = 0) Then
                    Dim n = InStr(iddetail, "g")
                    ' A gauge shows only the title flags from the letters; the character right
                    ' after g chooses vertical (v) or horizontal (h) and otherwise keeps the
                    ' item's current orientation.
                    If (n <> 0) Then
                        dbItem.IsGauge = True
                        If iddetail.Length > n Then
                            If iddetail(n) = "v" Then
                                dbItem.GaugeVertical = True
                            ElseIf iddetail(n) = "h" Then
                                dbItem.GaugeVertical = False
                            End If
                        End If
                        If (InStr(iddetail, "t") <> 0) Then
                            dbItem.Style += FLAG_SHOW_TITLE
                        End If
                        If (InStr(iddetail, "n") <> 0) Then
                            dbItem.Style += FLAG_SHOW_TITLE
                        End If
                        If (InStr(iddetail, "i") <> 0) Then
                            dbItem.Style += FLAG_SHOW_TITLE
                        End If
                    Else
                        If (InStr(iddetail, "t") <> 0) Then
                            dbItem.Style += FLAG_SHOW_TITLE
                        End If
                        If (InStr(iddetail, "n") <> 0) Then
                            dbItem.Style += FLAG_SHOW_TITLE
                        End If
                        If (InStr(iddetail, "i") <> 0) Then
                            dbItem.Style += FLAG_SHOW_TITLE
                        End If
                        If (InStr(iddetail, "v") <> 0) Then
                            dbItem.Style += FLAG_SHOW_VALUE
                        End If
                        If (InStr(iddetail, "u") <> 0) Then
                            dbItem.Style += FLAG_SHOW_UNITS
                        End If
                        ' A token with no display letters falls back to showing all three labels.
                        If (dbItem.Style = 0) Then
                            dbItem.Style = 7
                        End If
                    End If
                Else
                    dbItem.IgnorePress = True
                End If

                ' Edit options are independent letters and may be combined, so "1,1sab" marks the
                ' item as both auto-edit and blank-edit.
                If (InStr(iddetail, "a") <> 0) Then
                    dbItem.IsAutoEdit = True
                End If
                If (InStr(iddetail, "b") <> 0) Then
                    dbItem.BlankEdit = True
                End If
                If (InStr(iddetail, "B") <> 0) Then
                    dbItem.BlankTopEdit = True
                End If
                If InStr(iddetail, "f") <> 0 Then
                    ' f (easier than all other letters) - don't allow empty string edit results - must always set something (eg. kb entry)
                    dbItem.DisallowEmpty = True
                End If

                If InStr(iddetail, "T") <> 0 Then
                    ' T - item can process toggle collection accept (otherwise item is stateful, such as i/s/d types)
                    dbItem.IsToggleAccept = True
                End If

                ' Lower-case p makes a hidden PIN entry and upper-case P a visible one. A single
                ' digit after it sets the PIN length if it is from 1 to MAX_LEN_PIN - 1, otherwise
                ' the length stays MAX_LEN_PIN; "p4" gives length 4.
                Dim pin As Integer
                pin = InStr(iddetail, "p")
                If pin = 0 Then
                    pin = InStr(iddetail, "P")
                    If pin > 0 Then dbItem.PinVisible = True
                End If
                If pin > 0 Then
                    dbItem.IsPin = True
                    dbItem.PinSize = MAX_LEN_PIN
                    If Len(iddetail) > pin Then
                        Dim pins = Mid(iddetail, pin + 1, 1)
                        Dim pnum As Integer
                        If TryParse(pins, pnum) Then
                            If (pnum > 0 AndAlso pnum < MAX_LEN_PIN) Then
                                dbItem.PinSize = pnum
                            End If
                        End If
                    End If
                End If
                ' Picks big fonts for a label that is shown alone. The layout Select further down
                ' treats style 1 as title, 2 as value and 4 as units, so 1, 2 and 4 enlarge that
                ' one label and combinations keep small sizes, with 6 as the exception using big
                ' value and units.
                Select Case dbItem.Style
                    Case 1
                        baseTitleSize = fsTitleBig
                    Case 2
                        baseValueSize = fsValueBig
                    Case 3
                        baseTitleSize = fsTitleSmall
                        baseValueSize = fsValueSmall
                    Case 4
                        baseUnitsSize = fsUnitsBig
                    Case 5
                        baseTitleSize = fsTitleSmall
                        baseUnitsSize = fsUnitsSmall
                    Case 6
                        baseValueSize = fsValueBig
                        baseUnitsSize = fsUnitsBig
                    Case 7
                        baseTitleSize = fsTitleSmall
                        baseValueSize = fsValueSmall
                        baseUnitsSize = fsUnitsSmall
                End Select
            End If

            '
            ' F
            '
            Dim fg = GetStyleByName(styles, "fg")
            ' One colour applies to all three labels; three comma-separated fields set title,
            ' value and units, with an empty field keeping its colour. Any other count is ignored.
            If (fg IsNot Nothing) Then
                Dim rgbs() As String = fg.Split(",")
                ' For example "fg=ff0000" colours every label red, while "fg=,0000ff," only turns
                ' the value blue.
                If (rgbs.Length = 1) Then
                    dbItem.Title.ForeColor = MakeColour(rgbs(0))
                    dbItem.Value.ForeColor = dbItem.Title.ForeColor
                    dbItem.Units.ForeColor = dbItem.Title.ForeColor
                ElseIf (rgbs.Length = 3) Then
                    If (rgbs(0).Length > 0) Then dbItem.Title.ForeColor = MakeColour(rgbs(0))
                    If (rgbs(1).Length > 0) Then dbItem.Value.ForeColor = MakeColour(rgbs(1))
                    If (rgbs(2).Length > 0) Then dbItem.Units.ForeColor = MakeColour(rgbs(2))
                End If
            End If

            '
            ' B
            '
            Dim bg = GetStyleByName(styles, "bg")
            ' The item background is stored in Colour and copied onto the slot and labels after
            ' the style pass, and the highlight timer restores it.
            If (bg IsNot Nothing) Then
                dbItem.Colour = MakeColour(bg)
            End If

            '
            ' T
            '
            Dim st = GetStyleByName(styles, "st")
            ' Three fields for title, value and units, each an optional size in leading digits
            ' followed by style letters b, i, s and u. "st=24b,,10i" makes the title 24 bold,
            ' leaves the value as it is and makes the units 10 italic. The count must be exactly
            ' three.
            If (st IsNot Nothing) Then
                Dim rgbs() As String = st.Split(",")
                Dim count As Integer

                If (rgbs.Length = 3) Then
                    If (rgbs(0).Length > 0) Then
                        ' Only the title size is also handed to the list, as its font size; -1
                        ' tells InitList that no size was given.
                        If (IsNumeric((rgbs(0).Chars(0)))) Then
                            baseTitleSize = 0
                            For count = 0 To rgbs(0).Length - 1
                                If Not IsNumeric(rgbs(0).Chars(count)) Then Exit For
                                baseTitleSize = baseTitleSize * 10 + Integer.Parse(rgbs(0).Chars(count))
                            Next
                            listFontSize = baseTitleSize
                        End If
                        If (InStr(rgbs(0), "b") <> 0) Then
                            fstitle = fstitle Or FontStyle.Bold
                        End If
                        If (InStr(rgbs(0), "i") <> 0) Then
                            fstitle = fstitle Or FontStyle.Italic
                        End If
                        If (InStr(rgbs(0), "s") <> 0) Then
                            fstitle = fstitle Or FontStyle.Strikeout
                        End If
                        If (InStr(rgbs(0), "u") <> 0) Then
                            fstitle = fstitle Or FontStyle.Underline
                        End If
                    End If
                    If (rgbs(1).Length > 0) Then
                        If (IsNumeric((rgbs(1).Chars(0)))) Then
                            baseValueSize = 0
                            For count = 0 To rgbs(1).Length - 1
                                If Not IsNumeric(rgbs(1).Chars(count)) Then Exit For
                                baseValueSize = baseValueSize * 10 + Integer.Parse(rgbs(1).Chars(count))
                            Next
                        End If
                        If (InStr(rgbs(1), "b") <> 0) Then
                            fsvalue = fsvalue Or FontStyle.Bold
                        End If
                        If (InStr(rgbs(1), "i") <> 0) Then
                            fsvalue = fsvalue Or FontStyle.Italic
                        End If
                        If (InStr(rgbs(1), "s") <> 0) Then
                            fsvalue = fsvalue Or FontStyle.Strikeout
                        End If
                        If (InStr(rgbs(1), "u") <> 0) Then
                            fsvalue = fsvalue Or FontStyle.Underline
                        End If
                    End If
                    If (rgbs(2).Length > 0) Then
                        If (IsNumeric((rgbs(2).Chars(0)))) Then
                            baseUnitsSize = 0
                            For count = 0 To rgbs(2).Length - 1
                                If Not IsNumeric(rgbs(2).Chars(count)) Then Exit For
                                baseUnitsSize = baseUnitsSize * 10 + Integer.Parse(rgbs(2).Chars(count))
                            Next
                        End If
                        If (InStr(rgbs(2), "b") <> 0) Then
                            fsunits = fsunits Or FontStyle.Bold
                        End If
                        If (InStr(rgbs(2), "i") <> 0) Then
                            fsunits = fsunits Or FontStyle.Italic
                        End If
                        If (InStr(rgbs(2), "s") <> 0) Then
                            fsunits = fsunits Or FontStyle.Strikeout
                        End If
                        If (InStr(rgbs(2), "u") <> 0) Then
                            fsunits = fsunits Or FontStyle.Underline
                        End If
                    End If
                End If
            End If

            ' A tg token with a valid state and a toggle bit of 0 or more turns the item into a
            ' toggle. It starts off in the global off colours, replacing any fg and bg set above,
            ' and its on colours are used when it is pressed.
            If (SetToggleInfo(id, dbItem, nodeItem, nodeTitle, nodeValue, nodeUnits) AndAlso (dbItem.ToggleBit >= 0)) Then
                ' is a toggle item on styles
                dbItem.IsToggleActive = False
                dbItem.IsToggle = True
                dbItem.Colour = Globals.TOGGLE_OFF_BGCOL
                dbItem.Title.ForeColor = Globals.TOGGLE_OFF_FGCOL
                dbItem.Value.ForeColor = Globals.TOGGLE_OFF_FGCOL
                dbItem.Units.ForeColor = Globals.TOGGLE_OFF_FGCOL
            End If

            '
            ' R
            '
            Dim report = GetStyleByName(styles, "report")
            ' Sets the report box font size for the page, keeping the monospace bold face; a size
            ' that fails to parse leaves the previous font.
            If (report IsNot Nothing) Then
                Dim rvalues() As String = report.Split(",")
                If (rvalues.Length > 0) Then
                    Dim fontSize As Integer
                    If TryParse(rvalues(0), fontSize) Then
                        txtReport.Font = New Font(FontFamily.GenericMonospace, fontSize, FontStyle.Bold)
                    End If
                End If
            End If

            '
            ' A
            '
            Dim alarms = GetStyleByName(styles, "alarms")
            ' Builds the alarm panel from this item's alarm children and keeps it hidden until the
            ' item is pressed, which then shows the panel from its first entry.
            If (alarms IsNot Nothing) Then
                ' no values
                dbItem.IsAlarm = True
                UpdateAlarms(nodeItem)
                AlarmPanel.BackColor = HostPanel.BackColor
                AlarmListIndex = 0
                AlarmPanel.Visible = False
            End If
        End If

#End Region

        ' these must be set once style has been updated
        dbItem.Title.Font = New Font("Tahoma", baseTitleSize, fstitle)
        ' New Font objects are made on every call from the sizes and styles gathered above, and
        ' the background is copied to the labels so the whole slot is one colour.
        dbItem.Value.Font = New Font("Tahoma", baseValueSize, fsvalue)
        dbItem.Units.Font = New Font("Tahoma", baseUnitsSize, fsunits)
        dbItem.Title.BackColor = dbItem.Colour
        dbItem.Value.BackColor = dbItem.Colour
        dbItem.Units.BackColor = dbItem.Colour
        dbItem.BackColor = dbItem.Colour

        ' Type letters add edit behaviour only for items that are not toggles: b button, s string
        ' edit, d number edit with decimals, i whole number edit, z resettable number. A toggle
        ' ignores its type attribute.
        nodeType = nodeItem.Attributes.GetNamedItem("type")
        If (nodeType IsNot Nothing) Then
            If Not dbItem.IsToggle Then
                Dim ttype = nodeType.InnerText
                If (InStr(ttype, "b") <> 0) Then
                    dbItem.IsButton = True
                End If
                If (InStr(ttype, "s") <> 0) Then
                    dbItem.IsStringEdit = True
                End If
                If (InStr(ttype, "d") <> 0) Then
                    dbItem.IsNumberEdit = True
                    dbItem.IsDouble = True
                End If
                If (InStr(ttype, "i") <> 0) Then
                    dbItem.IsNumberEdit = True
                End If
                If (InStr(ttype, "z") <> 0) Then
                    dbItem.IsResetToN = True
                End If
            End If
        End If

        ' Only buttons and number edits get the hand cursor; string edits keep the default.
        If (dbItem.IsButton Or dbItem.IsNumberEdit) Then
            dbItem.Cursor = Cursors.Hand
        End If

        ' The reset attribute is read only for z types and is passed to the number keyboard as the
        ' reset value.
        If (dbItem.IsResetToN) Then
            Dim node As XmlNode = nodeItem.Attributes.GetNamedItem("reset")
            If node IsNot Nothing Then
                TryParse(node.InnerText, dbItem.ResetValue)
            End If
        End If

        '
        ' Adjust button size from style
        '
        ' On the default 2x4 grid (506x145 cells), a 2x3 span is (506+4)*2-4 = 1016 wide and
        ' (145+4)*3-4 = 443 high. The gaps between the covered cells are absorbed into the item.
        dbItem.Width = ((ColumnWidth + BASE_MARGINS) * boxColumns) - BASE_MARGINS
        dbItem.Height = ((RowHeight + BASE_MARGINS) * boxRows) - BASE_MARGINS

        ' take up spaces vacated by expanding control
        Dim boxColumn, boxRow As Integer
        ' Marks every cell of the span, the owner included, as claimed by the owner and hides it;
        ' the owner is made visible again just below. With id 1 spanning 2x2 on four columns,
        ' slots 1, 2, 5 and 6 get InUse 1. Cells past the last slot end their row early.
        For boxRow = 0 To boxRows - 1
            Dim n = id + (boxRow * Columns)
            For boxColumn = 0 To boxColumns - 1
                If n < 0 OrElse n >= Count Then Exit For
                With Me(n)
                    .InUse = id
                    .xmlItem = Nothing
                    .Visible = False
                End With
                n += 1
            Next
        Next

        ' An item element with no children shows nothing but still claims its cells, so the cells
        ' stay hidden.
        If (nodeItem.HasChildNodes) Then
            dbItem.Visible = True
            dbItem.xmlItem = nodeItem
        Else
            dbItem.Visible = False
            dbItem.xmlItem = Nothing
        End If

        If Not (nodeItem.HasChildNodes) Then
            Exit Sub
        End If

        ' set title,value,units before list
        If (listitems IsNot Nothing) Then
            ' do this out here to avoid settingvalues which will be over-ridden anyway
            dbItem.InitList(listitems, listitemsid, listItemsPerPage, listBgNormal, listFgNormal, listBgHighlight, listFgHighlight, listFontSize)
        End If

        ' Toggle styles skip this block, because SetToggleInfo already wrote their one label;
        ' other styles write all three texts, so a missing element clears its label.
        If dbItem.Style < TOGGLE_STYLE_START Then
            If (nodeTitle IsNot Nothing) AndAlso (Not toggled) Then titleText = ConvertPipeToCrLf(nodeTitle.InnerText)
            If (nodeValue IsNot Nothing) AndAlso (Not toggled) Then valueText = ConvertPipeToCrLf(nodeValue.InnerText)
            If (nodeUnits IsNot Nothing) AndAlso (Not toggled) Then unitsText = ConvertPipeToCrLf(nodeUnits.InnerText)
            nodeChild = GetChildByName(nodeItem, "report")
            If (nodeChild IsNot Nothing) AndAlso (Not toggled) Then
                txtReport.Text = nodeChild.InnerText
                dbItem.IsReport = True
            End If
            ' A QR code needs a parseable width attribute; the base64 text is decoded and passed
            ' with the width and pixels per block, and without a width the item shows no code.
            nodeChild = GetChildByName(nodeItem, "qrcode")
            If (nodeChild IsNot Nothing) AndAlso (Not toggled) Then
                Dim nodePpb, nodeWidth As XmlNode
                Dim ppb As Integer  ' qrcodelib pixels per image pixel
                ppb = QRCODE_DEFAULT_PPB
                nodePpb = nodeChild.Attributes.GetNamedItem("ppb")
                If nodePpb IsNot Nothing Then
                    TryParse(nodePpb.InnerText, ppb)
                End If
                nodeWidth = nodeChild.Attributes.GetNamedItem("width")
                If (nodeWidth IsNot Nothing) Then
                    Dim w As Integer
                    If TryParse(nodeWidth.InnerText, w) Then
                        Dim array() As Byte = Convert.FromBase64String(nodeChild.InnerText)
                        dbItem.SetQRCode(array, w, ppb)
                        dbItem.IsQRCode = True
                    End If
                End If
            End If
            If (Not toggled) Then
                dbItem.Title.Text = titleText
                dbItem.Value.Text = valueText
                dbItem.Units.Text = unitsText
            End If
        End If

        ' While the keyboard is on screen, only slot 0 is laid out, and other items keep their
        ' previous label layout though texts, fonts and size are already set.
        If (HostKB.isVisible) AndAlso (id > 0) Then
            Exit Sub
        End If

        ' Each label gets a rectangle inside a 4 pixel margin. Style 0 (a gauge without title) is
        ' left to the slot's own drawing.
        Select Case dbItem.Style
            Case 0
            Case 1
                dbItem.Title.SetLayout(BASE_MARGINS, BASE_MARGINS, dbItem.Width - (BASE_MARGINS * 2), dbItem.Height - (BASE_MARGINS * 2), _
                                       StringAlignment.Center, StringAlignment.Center)
            Case 2
                dbItem.Value.SetLayout(BASE_MARGINS, BASE_MARGINS, dbItem.Width - (BASE_MARGINS * 2), dbItem.Height - (BASE_MARGINS * 2), _
                                       StringAlignment.Center, StringAlignment.Center)
            ' Title takes the top 40 percent and value the rest; for a height of 145 the title is
            ' 58 high and the value starts at 4 + 58 = 62 and is 87 high.
            Case 3
                dbItem.Title.SetLayout(BASE_MARGINS, BASE_MARGINS, _
                                       dbItem.Width - (BASE_MARGINS * 2), dbItem.Height * 0.4, _
                                       StringAlignment.Near, StringAlignment.Center)
                dbItem.Value.SetLayout(BASE_MARGINS, BASE_MARGINS + (dbItem.Height * 0.4), _
                                       (dbItem.Width * 0.8), (dbItem.Height * 0.6), _
                                       StringAlignment.Center, StringAlignment.Center)
            Case 4
                dbItem.Units.SetLayout(BASE_MARGINS, BASE_MARGINS, dbItem.Width, dbItem.Height, _
                                       StringAlignment.Center, StringAlignment.Center)
            Case 5
                dbItem.Title.SetLayout(BASE_MARGINS, BASE_MARGINS, _
                                       dbItem.Width, dbItem.Height * 0.4, _
                                       StringAlignment.Near, StringAlignment.Center)
                dbItem.Units.SetLayout(BASE_MARGINS, BASE_MARGINS + (dbItem.Height * 0.4), _
                                       dbItem.Width, dbItem.Height * 0.6, _
                                       StringAlignment.Center, StringAlignment.Center)
            ' Value and units share one line, with the value right-aligned in the left 60 percent
            ' and units left-aligned after a margin.
            Case 6
                dbItem.Value.SetLayout(BASE_MARGINS, BASE_MARGINS, _
                                       (dbItem.Width * 0.6) - BASE_MARGINS, dbItem.Height, _
                                       StringAlignment.Far, StringAlignment.Center)
                dbItem.Units.SetLayout((dbItem.Width * 0.6) + BASE_MARGINS, BASE_MARGINS, _
                                       (dbItem.Width * UNITS_WIDTH) - BASE_MARGINS, dbItem.Height, _
                                       StringAlignment.Near, StringAlignment.Center)
            Case 7
                dbItem.Title.SetLayout(BASE_MARGINS, BASE_MARGINS, _
                                       (dbItem.Width) - (BASE_MARGINS * 2), dbItem.Height * 0.4, _
                                       StringAlignment.Near, StringAlignment.Center)
                dbItem.Value.SetLayout(BASE_MARGINS, BASE_MARGINS + (dbItem.Height * 0.4), _
                                       (dbItem.Width * 0.8) - BASE_MARGINS, dbItem.Height * 0.6, _
                                       StringAlignment.Far, StringAlignment.Center)
                dbItem.Units.SetLayout((dbItem.Width * 0.8) + BASE_MARGINS, BASE_MARGINS + (dbItem.Height * 0.4), _
                                       (dbItem.Width * UNITS_WIDTH) - BASE_MARGINS, dbItem.Height * 0.6, _
                                       StringAlignment.Near, StringAlignment.Center)
            ' Toggle layouts place each label at fractions of the slot given by the TOGGLE_A and
            ' TOGGLE_B constants, so any of the three labels can hold the toggle text.
            Case TOGGLE_STYLE_A
                dbItem.Title.SetLayout(BASE_MARGINS + (dbItem.Width * TOGGLE_A1_LEFT), BASE_MARGINS + (dbItem.Height * TOGGLE_A1_TOP), _
                                       (dbItem.Width * TOGGLE_A1_WIDTH) - BASE_MARGINS, (dbItem.Height * TOGGLE_A1_HEIGHT) - BASE_MARGINS, _
                                       StringAlignment.Center, StringAlignment.Center)
                dbItem.Value.SetLayout(BASE_MARGINS + (dbItem.Width * TOGGLE_A2_LEFT), BASE_MARGINS + (dbItem.Height * TOGGLE_A2_TOP), _
                                       (dbItem.Width * TOGGLE_A2_WIDTH) - BASE_MARGINS, (dbItem.Height * TOGGLE_A2_HEIGHT) - BASE_MARGINS, _
                                       StringAlignment.Center, StringAlignment.Center)
                dbItem.Units.SetLayout(BASE_MARGINS + (dbItem.Width * TOGGLE_A3_LEFT), BASE_MARGINS + (dbItem.Height * TOGGLE_A3_TOP), _
                                      (dbItem.Width * TOGGLE_A3_WIDTH) - BASE_MARGINS, (dbItem.Height * TOGGLE_A3_HEIGHT) - BASE_MARGINS, _
                                      StringAlignment.Center, StringAlignment.Center)
            Case TOGGLE_STYLE_B
                dbItem.Title.SetLayout(BASE_MARGINS + (dbItem.Width * TOGGLE_B1_LEFT), BASE_MARGINS + (dbItem.Height * TOGGLE_B1_TOP), _
                                       (dbItem.Width * TOGGLE_B1_WIDTH) - BASE_MARGINS, (dbItem.Height * TOGGLE_B1_HEIGHT) - BASE_MARGINS, _
                                       StringAlignment.Center, StringAlignment.Center)
                dbItem.Value.SetLayout(BASE_MARGINS + (dbItem.Width * TOGGLE_B2_LEFT), BASE_MARGINS + (dbItem.Height * TOGGLE_B2_TOP), _
                                       (dbItem.Width * TOGGLE_B2_WIDTH) - BASE_MARGINS, (dbItem.Height * TOGGLE_B2_HEIGHT) - BASE_MARGINS, _
                                       StringAlignment.Center, StringAlignment.Center)
                dbItem.Units.SetLayout(BASE_MARGINS + (dbItem.Width * TOGGLE_B3_LEFT), BASE_MARGINS + (dbItem.Height * TOGGLE_B3_TOP), _
                                      (dbItem.Width * TOGGLE_B3_WIDTH) - BASE_MARGINS, (dbItem.Height * TOGGLE_B3_HEIGHT) - BASE_MARGINS, _
                                      StringAlignment.Center, StringAlignment.Center)
        End Select

        ' One repaint after all changes, so the slot is drawn once with its final layout.
        dbItem.Invalidate()
    End Sub

    ''' <summary>
    ''' Page XML writes line breaks in item texts as "|"; "Low|Level" becomes two lines.
    ''' </summary>
    Private Function ConvertPipeToCrLf(ByVal str As String) As String
        Return str.Replace("|", vbCrLf)
    End Function

    ''' <summary>
    ''' Hides every slot and the live report window and records whether the stop is fatal; the
    ''' report box and alarm panel are not touched. Stored XML is kept, so Refresh can draw the same
    ''' page again.
    ''' </summary>
    Public Sub Hide(ByVal isFatal As Boolean)
        Enabled = False
        IsFatalError = isFatal
        Try
            Dim i As Integer
            HostPanel.SuspendLayout()
            For i = 0 To Count - 1
                Me.Item(i).Visible = False
            Next
            HostPanel.ResumeLayout()
            pnlLiveReportWindow.Visible = False
        Catch ex As Exception
            '
            ' called from non-invokable from device config
            ' - just leave.
            '
        End Try
    End Sub

    ''' <summary>
    ''' Shows the stored page again under one layout suspension; unlike DecodeXml it does not switch
    ''' to the UI thread itself, and the grid and font settings from the last page stay as they are.
    ''' </summary>
    Public Shadows Sub Refresh()
        Enabled = True
        HostPanel.SuspendLayout()

        For i = 0 To Count - 1
            ' Only owning slots with stored XML are replayed. Covered slots are skipped. Each owner
            ' is reset first, as a new page does, so SetItemInfo lays it out and shows it again.
            Dim node = Me(i).xmlItem
            If (node IsNot Nothing) Then
                If (Me(i).InUse = i) Then
                    Me(i).Reset()
                    SetItemInfo(i, node)
                End If
            End If
        Next
        HostPanel.ResumeLayout()
    End Sub

    Private Delegate Function DecodeXmlInvoker(ByVal xmlRoot As XmlDocument) As Boolean

    ''' <summary>
    ''' Applies one XML packet and returns False only for an update meant for another page. An
    ''' alarms packet only rebuilds the alarm panel. A full page resets page state, lays out the
    ''' grid, clears live points and report controls, then applies items. An update only changes
    ''' texts of owning slots. Auto-edit and the live window are handled at the end.
    ''' </summary>
    Public Function DecodeXml(ByVal xmlRoot As XmlDocument) As Boolean
        ' Invoke waits for the UI thread and hands its Boolean back to the caller.
        If HostPanel.InvokeRequired Then
            ' http://www.codeproject.com/KB/cs/threadsafeformcontrols.aspx
            ' http://www.codeproject.com/KB/cpp/C__Threads.aspx

            ' Nooooo - invoke is a hard "back from the event thread" call
            ' would better be an asynchronous method that DecodeXmlPacket kicks off (like the timer thing) 
            Return CBool(HostPanel.Invoke(New DecodeXmlInvoker(AddressOf DecodeXml), xmlRoot))
        End If

        ' Every return path below resumes layout before leaving.
        HostPanel.SuspendLayout()

        ' The page type, hash check and page styles are read from the document's first child.
        Dim nodeItem = xmlRoot.FirstChild

        ' special xml node for alarm panel
        Dim nodeAlarmList = xmlRoot.GetElementsByTagName("alarms")

        ' A packet that contains an alarms element is handled only as an alarm list: items, hash
        ' and grid are left untouched, and the panel rows are refilled from the first entry.
        If nodeAlarmList.Count > 0 Then
            UpdateAlarms(nodeAlarmList(0))
            SetAlarmIndex(0)
            HostPanel.ResumeLayout()
            Return True
        End If

        ' otherwise
        ' check for top level hash tag - will not come in if update, but will need to be checked for a page
        Dim nodeHashList = xmlRoot.GetElementsByTagName("hash")
        ' Update packets keep the current layout and only push new texts; any other packet is
        ' treated as a full page.
        Dim isUpdate As Boolean = False

        Dim attr = nodeItem.Attributes.GetNamedItem("t")
        If attr IsNot Nothing AndAlso attr.InnerText = "update" Then
            ' An update is rejected when it carries a hash that differs from the stored page hash;
            ' an update without a hash is always applied.
            If nodeHashList.Count > 0 AndAlso panelHash <> nodeHashList(0).InnerText Then
                ' update not for panel
                HostPanel.ResumeLayout()
                Return False
            End If
            isUpdate = True
        Else
            ' A page without a hash keeps the previous hash, so later updates are compared against
            ' it.
            If nodeHashList.Count > 0 Then
                panelHash = nodeHashList(0).InnerText
            End If

            ' set default values for columns/rows (backward compatible)
            ' - for text layout, columns/rows and font-sizes need resetting too

            'Page bg colour
            bgThisPage = bgPageDefault

            ' Page-level state returns to defaults before the page style is read, so a page
            ' without a size style uses the default legacy grid.
            Columns = DEFAULT_NUM_COLUMNS
            Rows = DEFAULT_NUM_ROWS
            LegacyLayout = True
            DoWholePress = False
            LogWholePress = True

            ' Clearing the arrays leaves no alarm list until an alarms style or packet builds one.
            AlarmItemsText = Nothing
            AlarmItemsDate = Nothing
            AlarmItemsId = Nothing
            AlarmItemsState = Nothing

            ' show alarm panel button on main page if style alarms given
            If AlarmPanel IsNot Nothing Then AlarmPanel.Visible = False

            ' font sizes
            fsTitleBig = TITLE_FONTSIZE_BIG
            fsTitleSmall = TITLE_FONTSIZE_SMALL
            fsValueBig = VALUE_FONTSIZE_BIG
            fsValueSmall = VALUE_FONTSIZE_SMALL
            fsUnitsBig = UNITS_FONTSIZE_BIG
            fsUnitsSmall = UNITS_FONTSIZE_SMALL

            ' Page style tokens: size=COLUMNSxROWS, fs with six font sizes, and bg for the page
            ' background.
            Dim nodeStyle = nodeItem.Attributes.GetNamedItem("style")

            If (nodeStyle IsNot Nothing) Then
                Dim styles() As String = nodeStyle.InnerText.Split(" ")

                '
                ' Columns / Rows
                '
                Dim columnrow = GetStyleByName(styles, "size")
                If (columnrow IsNot Nothing) Then
                    Dim cr() As String = columnrow.Split("x")
                    If cr.Length = 2 Then
                        Dim sizeColumns As Integer = Columns
                        Dim sizeRows As Integer = Rows
                        TryParse(cr(0), sizeColumns)
                        TryParse(cr(1), sizeRows)
                        ' A size is used only when both parts are positive and the grid fits in
                        ' the slot pool; "3x4" needs at least 12 slots. A rejected size keeps the
                        ' default grid and legacy id parsing.
                        If sizeColumns > 0 AndAlso sizeRows > 0 AndAlso sizeColumns <= Count AndAlso sizeRows <= Count _
                           AndAlso sizeColumns * sizeRows <= Count Then
                            Columns = sizeColumns
                            Rows = sizeRows
                            LegacyLayout = False
                        End If
                    End If
                End If

                ' Exactly six sizes are required, in the order title big, title small, value big,
                ' value small, units big, units small; any other count keeps all defaults.
                Dim fs = GetStyleByName(styles, "fs")
                If (fs IsNot Nothing) Then
                    Dim sizes() As String = fs.Split(",")
                    If (sizes.Length = 6) Then
                        TryParse(sizes(0), fsTitleBig)
                        TryParse(sizes(1), fsTitleSmall)
                        TryParse(sizes(2), fsValueBig)
                        TryParse(sizes(3), fsValueSmall)
                        TryParse(sizes(4), fsUnitsBig)
                        TryParse(sizes(5), fsUnitsSmall)
                    End If
                End If

                Dim bg = GetStyleByName(styles, "bg")
                If (bg IsNot Nothing) Then
                    bgThisPage = MakeColour(bg)
                End If
            End If

            ' Cell size is recomputed for the chosen grid, as in the constructor.
            ColumnWidth = (LCD_WIDTH - ((Columns + 1) * ITEM_SPACING)) / Columns
            RowHeight = (LCD_HEIGHT - ((Rows + 1) * ITEM_SPACING)) / Rows


            ' Slots are placed row by row, so slot j * Columns + i is row j, column i; with two
            ' columns, slot 3 is row 1, column 1. Slots beyond Columns * Rows keep their old
            ' positions.
            For j = 0 To Rows - 1
                For i = 0 To Columns - 1
                    With Me(j * Columns + i)
                        .Top = (j * (RowHeight + ITEM_SPACING)) + ITEM_SPACING
                        .Left = (i * (ColumnWidth + ITEM_SPACING)) + ITEM_SPACING
                    End With
                Next
            Next

            ' background colour / choice of pages
            HostPanel.BackColor = bgThisPage
            Enabled = True
            EditItemId = -1
            HostKB.Hide()
            ' Every slot is reset so that SetItemInfo finds it unclaimed; the reset must happen
            ' before any item of the new page is applied.
            For i = 0 To Count - 1
                Dim dbItem = Me.Item(i)
                dbItem.Reset()
            Next
            pnlLiveReportWindow.Visible = False

            ' remove any live report points
            Dim cnt = pnlLiveReport.Controls.Count
            ' Removes index 0 one time fewer than the child count. Since live points were brought
            ' to the front, this removes all points and leaves the background text box, which sits
            ' last.
            If cnt > 1 Then
                For j = 1 To cnt - 1
                    pnlLiveReport.Controls.RemoveAt(0)
                Next
            End If
            ' Report controls are hidden and btnExit is parked off screen, so a new page starts
            ' with no report overlay.
            IsLiveReport = False

            HideReportControls()
        End If

        ' find background
        Dim nodeBackgroundList = xmlRoot.GetElementsByTagName("background")
        ' A background element switches the page to live report mode. Its text has literal "\r\n"
        ' turned into line breaks and b and u tags removed, and its lines attribute (100 if
        ' absent) sets the height; 20 lines give 21 character rows. Top is reset to show the first
        ' line.
        If nodeBackgroundList.Count > 0 Then
            Dim nodeBackground = nodeBackgroundList.Item(0)
            ' convert string for red/black signifiers
            ' fix CRLF strings with \r\n escapes to actual CRLF
            txtLiveReport.Text = nodeBackground.InnerText.Replace("\r\n", vbCrLf) _
                                                          .Replace("<b>", "").Replace("</b>", "") _
                                                          .Replace("<u>", "").Replace("</u>", "")
            liveLineCount = 100
            Dim nodeLineCount = nodeBackground.Attributes.GetNamedItem("lines")
            If nodeLineCount IsNot Nothing Then TryParse(nodeLineCount.InnerText, liveLineCount)
            txtLiveReport.Height = (liveLineCount + 1) * LIVE_REPORT_CHAR_HEIGHT
            pnlLiveReport.Height = txtLiveReport.Height
            IsLiveReport = True
            pnlLiveReport.Top = 0
        End If


        '
        ' now we have got all the page items coming in, find all top level item nodes (for each line)
        '
        Dim nodeitemList = xmlRoot.GetElementsByTagName("item")
        ' for each item info, see if it is new information. If so, create a string so that we can flag the item as changed ???? for the moment, just unconditionally update
        For i = 0 To nodeitemList.Count - 1

            '
            ' find the text for the item, then determine the item, then Set information in single pass (display page and callbacks)
            '

            Dim nodeItem2 = nodeitemList.Item(i)
            ' Items are applied in document order. That order matters because a spanning item
            ' claims the cells after it and later items in those cells are then only
            ' toggle-refreshed.
            Dim nodeId = nodeItem2.Attributes.GetNamedItem("id")

            If nodeId IsNot Nothing Then
                Dim id As Integer
                id = nodeId.InnerText

                ' Item id 0 is not a slot; it carries page-wide press settings: "id=*" makes every
                ' press send id 0, and nolog marks those presses.
                If id = 0 Then
                    ' 'id=0' - handle in-line settings
                    Dim nodeStyle = nodeItem2.Attributes.GetNamedItem("style")
                    If (nodeStyle IsNot Nothing) Then
                        Dim styles() As String = nodeStyle.InnerText.Split(" ")
                        Dim iddetail = GetStyleByName(styles, "id")
                        If iddetail = "*" Then
                            DoWholePress = True
                        End If

                        Dim nolog = GetStyleByName(styles, "nolog")
                        If nolog IsNot Nothing Then
                            LogWholePress = False
                        End If

                    End If
                Else
                    '
                    ' generate flag or push updates to live report
                    '
                    If (IsLiveReport) Then
                        ' set new item info in window (indexed by date - id is a count of 64 
                        AddLiveInfo(id, nodeItem2, isUpdate)
                    Else
                        ' XML ids are 1-based, so id 1 is slot 0; ids outside the pool are
                        ' ignored. Updates reach only owning slots, whose InUse equals their own
                        ' index.
                        id -= 1
                        If (id >= 0) AndAlso (id < Count) Then
                            Dim dbItem = Me.Item(id)
                            If isUpdate Then
                                If dbItem.InUse = id Then
                                    UpdateItemInfo(id, nodeItem2)
                                End If
                            Else
                                ' The node is stored after SetItemInfo even for covered or empty
                                ' slots; Refresh replays only slots that own themselves, so those
                                ' are skipped.
                                SetItemInfo(id, nodeItem2)
                                dbItem.xmlItem = nodeItem2
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' check any background colour change if not empty packet (invalid)
        ' do this all anyway - not too protentially wasteful

        ' clear invalid items
        If (nodeitemList.Count > 0) AndAlso (Not isUpdate) Then
            ' After a non-empty page, slots that no item claimed are painted in the page
            ' background.
            For i = 0 To Count - 1
                Dim dbItem = Me.Item(i)
                If dbItem.InUse = -1 Then
                    dbItem.BackColor = bgThisPage
                End If
            Next
        End If

        ' alter content this way (eg set pages keyboard takes over, then user can just type over the functionality)
        If (Not isUpdate) Then
            ' Only the first auto-edit item in slot order opens a keyboard. Its flags are added
            ' like the click path below, except that FLAG_SHOW_CANCEL is not added.
            For i = 0 To Count - 1
                ' Unlike a click, auto-edit opens the keyboard even while the item is marked
                ' auto-edit, and number edits get the item's reset value and slot 0's height.
                Dim dbItem = Me.Item(i)
                If (dbItem.IsAutoEdit) Then
                    EditItemId = i
                    Dim keyboardstyle = dbItem.Style
                    If (dbItem.BlankEdit) Then
                        keyboardstyle += FLAG_BLANK_EDIT
                    End If
                    If (dbItem.BlankTopEdit) Then
                        keyboardstyle += FLAG_BLANK_TOP_ROW
                    End If
                    If (dbItem.IsNumberEdit) Then
                        If (dbItem.IsDouble) Then
                            keyboardstyle += FLAG_IS_DOUBLE
                        End If
                        If (dbItem.IsResetToN) Then
                            keyboardstyle += FLAG_DISALLOW_RESETVALUE
                        End If
                        If dbItem.IsPin Then
                            keyboardstyle += FLAG_PIN_MODE
                        End If
                        If dbItem.PinVisible Then
                            keyboardstyle += FLAG_PIN_VISIBLE
                        End If
                        HostKB.ShowNumber(dbItem, keyboardstyle, dbItem.ResetValue, Me.Item(0).Height, KBAction)
                    Else
                        If Not dbItem.DisallowEmpty Then
                            ' allowEmpty is set in style b+ (i, d, s sets empty not-permitted). In editing multiple rows
                            ' each page must allow for one row to be empty, unless the in-memory field appropriate to that
                            ' row is also part of the same page display edit.
                            ' By default, the page code must set a valid value for i, d and s field I/e when displaying rows
                            ' where the data is not yet available
                            keyboardstyle += FLAG_ALLOW_EMPTY
                        End If
                        HostKB.ShowAlpha(KBAction, keyboardstyle, Item(0).Height)
                    End If
                    Exit For
                End If
            Next
        End If

        ' Live report controls are shown only after layout resumes; the scroll buttons appear only
        ' when the background text is taller than the window.
        HostPanel.ResumeLayout(True)
        If IsLiveReport Then
            pnlLiveReportWindow.Visible = True
            If txtLiveReport.Height > pnlLiveReportWindow.Height Then
                btnUp.Visible = True
                btnDown.Visible = True
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns the first direct child whose name matches exactly, or Nothing; deeper descendants
    ''' are not searched.
    ''' </summary>
    Private Function GetChildByName(ByVal node As XmlNode, ByVal name As String) As XmlNode
        Dim child As XmlNode
        Dim i As Integer

        For i = 0 To node.ChildNodes.Count - 1
            child = node.ChildNodes.Item(i)
            If (child.Name = name) Then Return child
        Next i

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns "" for a bare token, the text after "name=" for a valued token, and Nothing when
    ''' neither is present. For "id=1,6tv nolog bg=ff0000", nolog gives "", bg gives "ff0000" and fg
    ''' gives Nothing.
    ''' </summary>
    Private Function GetStyleByName(ByVal styles() As String, ByVal name As String) As String
        Dim i As Integer

        For i = 0 To styles.Length - 1
            ' Bare tokens are checked first across all tokens, so a bare "tg" wins over a later
            ' "tg=..."; the "=" suffix keeps "bg" from matching a token such as "bgx=1".
            If styles(i) = name Then Return ""
        Next i

        name = name & "="
        For i = 0 To styles.Length - 1
            If (styles(i).StartsWith(name)) Then Return styles(i).Substring(name.Length)
        Next i

        Return Nothing
    End Function

    ''' <summary>
    ''' Reads six hex digits as red, green and blue. Shorter strings are left-padded with zeros and
    ''' longer ones keep their last six characters; "80" becomes "000080", a blue of 128. VB
    ''' converts the "&amp;h" strings as hex when they are passed as integers.
    ''' </summary>
    Private Function MakeColour(ByVal s As String) As Color
        s = Right("000000" & s.ToString(), 6)
        Return Color.FromArgb("&h" & s.Substring(0, 2), "&h" & s.Substring(2, 2), "&h" & s.Substring(4, 2))
    End Function

    ''' <summary>
    ''' Both searches treat -1 as an empty entry and return -1 when every entry is empty; together
    ''' they bound the used range of the toggle list.
    ''' </summary>
    Private Function FindFirstUsed(ByRef array() As Integer) As Integer
        Dim i As Integer
        For i = 0 To array.Length - 1
            If array(i) <> -1 Then Return i
        Next i

        Return -1
    End Function

    Private Function FindLastUsed(ByRef array() As Integer) As Integer
        Dim i As Integer
        For i = array.Length - 1 To 0 Step -1
            If array(i) <> -1 Then Return i
        Next i

        Return -1
    End Function

    ''' <summary>
    ''' Handles a press on any slot or alarm row. Checks run in order: backlight reset, ignored
    ''' keypress, whole-panel press, open edit, alarm panel, then the slot's own behaviour by kind
    ''' (button, list, report, alarm, toggle, edit), first match only. Presses are sent as one-line
    ''' XML such as &lt;panel&gt;&lt;press id="3"/&gt;&lt;/panel&gt;.
    ''' </summary>
    Public Sub ItemClicked(ByVal item As dbPanel)
        Dim i, j As Integer
        Dim s As String
        BacklightReset.Invoke("item click")
        If IgnoreKeypress Then
            Exit Sub
        End If
        ' Whole-panel press mode sends id 0 for any slot and skips all per-item behaviour.
        If DoWholePress Then
            s = "<panel><press "
            If Not LogWholePress Then
                s += "nolog=""true"" "
            End If
            s += "id=""0""/></panel>" + vbCrLf
            HostComms.Invoke(s, True)
            Exit Sub
        End If

        ' A keyboard edit in progress blocks every slot press until a new page clears EditItemId.
        If EditItemId >= 0 Then Exit Sub

        ' While the alarm panel is up, the pressed row's Tag is its alarm id. A row whose alarm is
        ' unaccepted sends an alarm message and flashes; a row found in any other state does
        ' nothing, and an id not found in the list also sends.
        If (AlarmPanel.Visible) Then
            Dim alarmId As Object = item.Tag
            For i = 0 To AlarmItemsId.Length - 1
                If alarmId = AlarmItemsId(i) Then
                    ' only connect action if state is set or cleared
                    Dim alarmState As Integer = AlarmItemsState(i)
                    If alarmState = ALARM_STATE_UNACC OrElse alarmState = ALARM_STATE_SET_UNACC Then
                        Exit For
                    Else
                        Exit Sub
                    End If
                End If
            Next
            ' The flash paints the row in the host background until the timer tick restores its
            ' colour.
            Dim backgroundCol As Color = HostPanel.BackColor
            item.BackColor = backgroundCol
            item.Title.BackColor = backgroundCol
            item.Value.BackColor = backgroundCol
            HighlightItem = item
            TimerHighlight.Enabled = True
            s = "<panel><alarm id=""" & alarmId & """/></panel>" & vbCrLf
            HostComms.Invoke(s, True)
            Exit Sub
        End If

        ' Finds the slot index of the pressed item, since the id sent is that index plus one.
        For i = 0 To Count - 1
            If (Me.Item(i).Equals(item)) Then

                With item
                    If (.IsButton) Then
                        ' clear current toggle bits
                        Dim toggles As String = ""
                        ' The toggle list is indexed by toggle bit, so each active toggle's bit
                        ' must be below Count.
                        Dim tlist(Count - 1) As Integer
                        If .IsToggleAccept Then
                            Dim firstFound As Integer
                            Dim lastFound As Integer
                            For j = 0 To Count - 1
                                tlist(j) = -1
                            Next
                            ' Records the 1-based slot of each active toggle at its bit. Active
                            ' toggles at slot 3 with bit 0 and slot 6 with bit 2 give 3 and 6,
                            ' which are sent as toggle="3,6" in bit order, skipping empty bits.
                            For j = 0 To Count - 1
                                Dim v As dbPanel = Me.Item(j)
                                If (v.IsToggle) AndAlso (v.IsToggleActive) AndAlso (v.ToggleBit >= 0) Then
                                    tlist(v.ToggleBit) = j + 1
                                End If
                            Next
                            firstFound = FindFirstUsed(tlist)
                            lastFound = FindLastUsed(tlist)
                            If (firstFound > -1) AndAlso (lastFound > -1) Then
                                For bitIndex = firstFound To lastFound Step 1
                                    Dim bit = tlist(bitIndex)
                                    If bit <> -1 Then toggles &= bit & ","
                                Next
                                ' Drops the trailing comma left by the loop.
                                toggles = toggles.Substring(0, toggles.Length - 1)
                                toggles = " toggle=""" & toggles & """"
                            End If
                        End If

                        ' The button sends its press, flashes until the next tick, and ignores
                        ' further presses until the tick clears IgnorePress.
                        s = "<panel><press "
                        If Not .LogButtonPress Then
                            s += "nolog=""true"" "
                        End If
                        s += "id=""" & (i + 1) & """" & toggles & "/></panel>" + vbCrLf
                        HostComms.Invoke(s, True)

                        Dim backgroundCol As Color = HostPanel.BackColor
                        .BackColor = backgroundCol
                        .Title.BackColor = backgroundCol
                        .Value.BackColor = backgroundCol
                        .Units.BackColor = backgroundCol
                        HighlightItem = item
                        TimerHighlight.Enabled = True

                        .IgnorePress = True
                    ElseIf (.IsList) Then
                        s = "<panel><press "
                        If Not .LogButtonPress Then
                            s += "nolog=""true"" "
                        End If
                        s += "id=""" & (i + 1) & """ index=""" & .ListValue & """/></panel>" + vbCrLf
                        HostComms.Invoke(s, True)
                        .IgnorePress = True
                    ElseIf (.IsReport) Then
                        txtReport.Visible = True
                        btnUp.Visible = True
                        btnDown.Visible = True
                        btnExit.Visible = True
                        btnExit.Left = HostPanel.Width - 4 - btnExit.Width
                    ElseIf (.IsAlarm) Then
                        SetAlarmIndex(0)
                        AlarmPanel.Visible = True
                        AlarmPanel.BringToFront()
                    ElseIf (.IsToggle) Then
                        Dim newBG As Color
                        Dim newFG As Color
                        If (.IsToggleActive) Then
                            newBG = Globals.TOGGLE_OFF_BGCOL
                            newFG = Globals.TOGGLE_OFF_FGCOL
                        Else
                            newBG = .ToggleOnBgCol
                            newFG = .ToggleOnFgCol
                        End If
                        .IsToggleActive = Not .IsToggleActive
                        .BackColor = newBG
                        .Title.BackColor = newBG
                        .Value.BackColor = newBG
                        .Units.BackColor = newBG
                        .Title.ForeColor = newFG
                        .Value.ForeColor = newFG
                        .Units.ForeColor = newFG
                    Else
                        If Not .IsAutoEdit Then
                            ' Keyboard style is the layout style plus the FLAG_ bits. For example, a
                            ' style 7 double number edit with a pin is 7+16+32+128 = 183.
                            Dim style = .Style
                            If (.BlankEdit) Then
                                style += FLAG_BLANK_EDIT
                            End If
                            If (.BlankTopEdit) Then
                                style += FLAG_BLANK_TOP_ROW
                            End If
                            ' Number and string edits record EditItemId, which blocks other
                            ' presses while the keyboard is open; only number edits get the cancel
                            ' flag and reset value.
                            If (.IsNumberEdit) Then
                                EditItemId = i
                                style += FLAG_SHOW_CANCEL
                                If (.IsDouble) Then
                                    style += FLAG_IS_DOUBLE
                                End If
                                If (.IsResetToN) Then
                                    style += FLAG_DISALLOW_RESETVALUE
                                End If
                                If .IsPin Then
                                    style += FLAG_PIN_MODE
                                End If
                                If .PinVisible Then
                                    style += FLAG_PIN_VISIBLE
                                End If
                                HostKB.ShowNumber(item, style, .ResetValue, Me.Item(0).Height, KBAction)
                            ElseIf (.IsStringEdit) Then
                                EditItemId = i
                                If Not .DisallowEmpty Then
                                    ' allowEmpty is set in style b+ (i, d, s sets empty not-permitted). In editing multiple rows
                                    ' each page must allow for one row to be empty, unless the in-memory field appropriate to that
                                    ' row is also part of the same page display edit.
                                    ' By default, the page code must set a valid value for i, d and s field I/e when displaying rows
                                    ' where the data is not yet available
                                    style += FLAG_ALLOW_EMPTY
                                End If
                                HostKB.ShowAlpha(KBAction, style, Me.Item(0).Height)
                            End If
                            ' Set for any non auto-edit item that reaches here, including one that
                            ' is neither number nor string edit.
                            .IgnorePress = True
                        End If
                    End If
                End With
                Exit For
            End If
        Next i
    End Sub

    ''' <summary>
    ''' One-shot: restores the highlighted item's background from Colour, allows presses again and
    ''' stops the timer, so each highlight lasts one interval.
    ''' </summary>
    Private Sub TimerHighlight_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerHighlight.Tick
        If HighlightItem IsNot Nothing Then
            With HighlightItem
                ' Turn highlighting off.
                .BackColor = .Colour
                .Title.BackColor = .Colour
                .Value.BackColor = .Colour
                .Units.BackColor = .Colour
                .IgnorePress = False
            End With
            HighlightItem = Nothing
        End If
        TimerHighlight.Enabled = False
    End Sub

    ''' <summary>
    ''' Scrolls the live report by moving the inner panel down three character rows, never past the
    ''' top; with rows of 30 and Top at -60 the result would be 30 and is clamped to 0. Otherwise it
    ''' scrolls the report box by line messages.
    ''' </summary>
    Private Sub btnUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        BacklightReset.Invoke("btn up")
        txtReport.SuspendLayout()
        If IsLiveReport Then
            Dim top As Double = pnlLiveReport.Top
            top += (LIVE_REPORT_CHAR_HEIGHT * 3)
            If top > 0 Then top = 0
            pnlLiveReport.Top = top
        Else
            ' The loop runs from 0 to SCROLL_LINES inclusive, so each click sends 11 WM_VSCROLL
            ' messages.
            For i As Integer = 0 To SCROLL_LINES
                SendMessageW(txtReport.Handle, WM_VSCROLL, SB_LINEUP, 0)
            Next
        End If
        txtReport.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Moves the live panel up three rows, but not beyond the point where its bottom meets the
    ''' window's bottom. With a panel 3030 high in a 500 high window, Top stops at -2530.
    ''' </summary>
    Private Sub btnDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        BacklightReset.Invoke("btn down")
        txtReport.SuspendLayout()
        If IsLiveReport Then
            Dim top As Double = pnlLiveReport.Top
            top -= (LIVE_REPORT_CHAR_HEIGHT * 3)
            Dim max As Integer
            max = pnlLiveReport.Height - pnlLiveReportWindow.Height
            If top < -max Then top = -max
            pnlLiveReport.Top = top
        Else
            For i As Integer = 0 To SCROLL_LINES
                SendMessageW(txtReport.Handle, WM_VSCROLL, SB_LINEDOWN, 0)
            Next
        End If
        txtReport.ResumeLayout()
    End Sub

    ''' <summary>
    ''' btnExit stays visible and is only moved past the host's right edge, so showing a report
    ''' again just restores its Left.
    ''' </summary>
    Private Sub HideReportControls()
        txtReport.Visible = False
        btnUp.Visible = False
        btnDown.Visible = False
        btnExit.Left = HostPanel.Width + SCROLL_LINES
    End Sub

    ''' <summary>
    ''' Hides the report overlay under one layout suspension.
    ''' </summary>
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        BacklightReset.Invoke("btn exit")
        HostPanel.SuspendLayout()
        HideReportControls()
        HostPanel.ResumeLayout(True)
    End Sub

    ' <alarms id="110" variable="@alarms@"/>

#Region "Alarms Panel"

    ''' <summary>
    ''' Fills the fixed alarm rows from entry idx onward, one page at a time. Rows after the last
    ''' entry are hidden, and each row gets the alarm id in Tag for ItemClicked. Any exception, such
    ''' as when no list has been built and AlarmItemsText is Nothing, is caught and written to the
    ''' console.
    ''' </summary>
    Private Sub SetAlarmIndex(ByVal idx As Integer)
        Dim row As Integer
        Try
            AlarmListIndex = idx
            Dim length As Integer = AlarmItemsText.Length
            Dim rowCount As Integer = length
            If rowCount > ALARMS_PER_PAGE Then
                rowCount = ALARMS_PER_PAGE
            End If
            For row = 0 To rowCount - 1
                ' Rows start at child index 3 because UpdateAlarms adds the rows first and then
                ' three buttons, each brought to the front and so moved ahead of the rows.
                Dim item As dbPanel = DirectCast(AlarmPanel.Controls(row + 3), dbPanel)
                Dim alarmIndex As Integer = row + AlarmListIndex
                If alarmIndex >= length Then
                    item.Visible = False
                Else
                    item.Tag = AlarmItemsId(alarmIndex)
                    item.Visible = True
                    item.Title.Text = AlarmItemsDate(alarmIndex)
                    item.Value.Text = AlarmItemsText(alarmIndex)
                    Dim stateFG As Color
                    ' Colour shows alarm state: unaccepted entries use the unaccepted colour,
                    ' except the Accept All row, which has its own; set and cleared alarms have
                    ' their own colours.
                    Select Case AlarmItemsState(alarmIndex)
                        Case ALARM_STATE_UNACC, ALARM_STATE_SET_UNACC
                            If AlarmItemsId(alarmIndex) = ALARM_STATE_ACCEPT_ALL Then
                                stateFG = Globals.ALARM_STATE_ACCEPT_ALL_FGCOL
                            Else
                                stateFG = Globals.ALARM_STATE_UNACC_FGCOL
                            End If
                        Case ALARM_STATE_SET
                            stateFG = Globals.ALARM_STATE_SET_FGCOL
                        Case Else
                            stateFG = Globals.ALARM_STATE_CLEAR_FGCOL
                    End Select
                    item.Value.ForeColor = stateFG
                    item.Invalidate()
                End If
            Next
        Catch ex As Exception
            Console.WriteLine("oops")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the alarm arrays and the panel's rows and buttons from the alarm children of
    ''' nodeItem. Each alarm needs id, state and date attributes; an id or state that does not parse
    ''' becomes -1 or cleared. An empty list shows one "No active alarms" row. Exceptions are
    ''' swallowed, which leaves a partly built panel.
    ''' </summary>
    Private Sub UpdateAlarms(ByVal nodeItem As XmlNode)
        Try
            Dim alarmnodes As XmlNodeList = nodeItem.SelectNodes("./alarm")
            Dim lastIndex As Integer
            lastIndex = (alarmnodes.Count - 1)
            If (alarmnodes.Count = 0) Then
                Me.AlarmItemsText = New String(0) {"No active alarms"}
                Me.AlarmItemsId = New Integer(0) {-1}
                Me.AlarmItemsState = New Integer(0) {ALARM_STATE_CLEAR}
                Me.AlarmItemsDate = New String(0) {""}
                lastIndex = 0
            Else
                Me.AlarmItemsText = New String(lastIndex) {}
                Me.AlarmItemsId = New Integer(lastIndex) {}
                Me.AlarmItemsState = New Integer(lastIndex) {}
                Me.AlarmItemsDate = New String(lastIndex) {}
                Dim acceptCount = 0
                For i = 0 To lastIndex
                    Dim alarmItem As XmlNode = alarmnodes.Item(i)
                    Me.AlarmItemsText(i) = alarmItem.InnerText
                    Dim alarmsValueId As XmlNode = alarmItem.Attributes.GetNamedItem("id")
                    If Not Globals.TryParse(alarmsValueId.InnerText, Me.AlarmItemsId(i)) Then
                        Me.AlarmItemsId(i) = -1
                    End If
                    Dim alarmsValueState As XmlNode = alarmItem.Attributes.GetNamedItem("state")
                    If Not Globals.TryParse(alarmsValueState.InnerText, Me.AlarmItemsState(i)) Then
                        Me.AlarmItemsState(i) = ALARM_STATE_CLEAR
                    End If
                    ' Counts entries still waiting to be accepted, in either unaccepted state.
                    If Me.AlarmItemsState(i) = ALARM_STATE_UNACC Or Me.AlarmItemsState(i) = ALARM_STATE_SET_UNACC Then
                        acceptCount += 1
                    End If
                    Dim alarmsValueDate As XmlNode = alarmItem.Attributes.GetNamedItem("date")
                    Me.AlarmItemsDate(i) = alarmsValueDate.InnerText
                Next
                ' With more than one unaccepted alarm an Accept All entry is appended. Its state
                ' is unaccepted so ItemClicked lets it send; three alarms with two unaccepted give
                ' four entries.
                If acceptCount > 1 Then
                    lastIndex += 1
                    ReDim Preserve Me.AlarmItemsText(lastIndex)
                    ReDim Preserve Me.AlarmItemsId(lastIndex)
                    ReDim Preserve Me.AlarmItemsState(lastIndex)
                    ReDim Preserve Me.AlarmItemsDate(lastIndex)
                    Me.AlarmItemsText(lastIndex) = "Accept All"
                    Me.AlarmItemsId(lastIndex) = ALARM_STATE_ACCEPT_ALL
                    Me.AlarmItemsState(lastIndex) = ALARM_STATE_SET_UNACC
                    Me.AlarmItemsDate(lastIndex) = ""
                End If
            End If
            ' Old rows and buttons are removed and disposed before rebuilding, so the +3 index
            ' offset in SetAlarmIndex holds.
            Dim oldControls(AlarmPanel.Controls.Count - 1) As Control
            AlarmPanel.Controls.CopyTo(oldControls, 0)
            AlarmPanel.Controls.Clear()
            For Each oldControl As Control In oldControls
                oldControl.Dispose()
            Next


            ' Row sizes come from the LCD: each row gets an equal share of the height minus 4,
            ' less a 4 pixel gap. If the height were 600 and five rows fit a page, each row is
            ' 119.2 apart, so tops are 0, 119, 238, and each row is 115 high.
            Dim totalWidth As Integer = LCD_WIDTH - 8
            Dim dateWidth As Integer = totalWidth * ALARMS_DATE_WIDTH
            Dim textWidth As Integer = totalWidth - dateWidth
            Dim fullHeight As Double = (((LCD_HEIGHT - 4)) / ALARMS_PER_PAGE)
            Dim childHeight As Integer = (Math.Floor(fullHeight) - 4)
            ' Rows are created for one page at most; SetAlarmIndex reuses them when paging.
            If (lastIndex > ALARMS_PER_PAGE) Then
                lastIndex = ALARMS_PER_PAGE - 1
            End If

            For i = 0 To lastIndex
                Dim row As New dbPanel(Me)
                AlarmPanel.Controls.Add(row)
                With row
                    .Height = childHeight
                    .Width = totalWidth
                    .Left = 0
                    ' Each row is sent to the back so rows keep their creation order behind the
                    ' buttons added next.
                    .Top = Math.Floor(i * fullHeight)
                    .BackColor = Globals.ALARM_STATE_BGCOL
                    .Colour = Globals.ALARM_STATE_BGCOL
                    .Tag = AlarmItemsId(i)
                    .SendToBack()
                    .Title.SetLayout(ALARMS_DATE_OFFSET, 0, dateWidth, childHeight, StringAlignment.Near, StringAlignment.Center)
                    .Title.Font = New Font(FontFamily.GenericSansSerif, ALARMS_TEXTSIZE_DATE, FontStyle.Regular)
                    .Title.ForeColor = Color.Black
                    .Style = 3
                    .Value.SetLayout(ALARMS_DATE_OFFSET + dateWidth, 0, textWidth, childHeight, StringAlignment.Near, StringAlignment.Center)
                    .Value.Font = New Font(FontFamily.GenericSansSerif, ALARMS_TEXTSIZE, FontStyle.Regular)
                End With
            Next

            ' Panel buttons are local to this call and created afresh each time the panel is
            ' rebuilt, separate from the report buttons of the same names.
            Dim btnUp As New Button
            AlarmPanel.Controls.Add(btnUp)
            With btnUp
                .Width = REPORT_BUTTON_WIDTH
                .Height = REPORT_BUTTON_HEIGHT
                .Text = "é"
                .Font = New Font("Wingdings", 28, FontStyle.Bold)
                .Top = 0
                .Left = AlarmPanel.Width - .Width
                .BringToFront()
                AddHandler btnUp.Click, AddressOf btnAlarmUp_Click
                .FlatStyle = FlatStyle.Flat
            End With

            Dim btnDown As New Button
            AlarmPanel.Controls.Add(btnDown)
            With btnDown
                .Width = REPORT_BUTTON_WIDTH
                .Height = REPORT_BUTTON_HEIGHT
                .Text = "ê"
                .Font = New Font("Wingdings", 28, FontStyle.Bold)
                .Top = AlarmPanel.Height - .Height
                .Left = AlarmPanel.Width - .Width
                .BringToFront()
                AddHandler btnDown.Click, AddressOf btnAlarmDown_Click
                .FlatStyle = FlatStyle.Flat
            End With

            Dim btnExit As New Button
            AlarmPanel.Controls.Add(btnExit)
            With btnExit
                .Width = REPORT_BUTTON_WIDTH
                .Height = REPORT_BUTTON_HEIGHT
                .Left = AlarmPanel.Width - 4 - .Width
                .Top = (AlarmPanel.Height - 4 - .Height) / 2
                .Text = "Exit"
                .Font = New Font("Tahoma", REPORT_BUTTON_FONTSIZE, FontStyle.Bold)
                .BringToFront()
                AddHandler btnExit.Click, AddressOf btnAlarmExit_Click
                .FlatStyle = FlatStyle.Flat
            End With

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Steps back one page, doing nothing on the first page.
    ''' </summary>
    Private Sub btnAlarmUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        BacklightReset.Invoke("btn alarm up")
        If AlarmListIndex = 0 Then Exit Sub
        SetAlarmIndex(AlarmListIndex - ALARMS_PER_PAGE)
    End Sub

    Private Sub btnAlarmDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        BacklightReset.Invoke("btn alarm down")
        ' Stops when the current page already reaches the end. With 12 entries and five per page
        ' it moves from 0 to 5 to 10, and 10 is the last start because 10 >= 12 - 5.
        If (AlarmListIndex >= AlarmItemsText.Length - ALARMS_PER_PAGE) Then Exit Sub
        SetAlarmIndex(AlarmListIndex + ALARMS_PER_PAGE)
    End Sub

    ''' <summary>
    ''' Only hides the panel; the list and the current page are kept for the next time it is shown.
    ''' </summary>
    Private Sub btnAlarmExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        BacklightReset.Invoke("btn alarm exit")
        AlarmPanel.Visible = False
    End Sub

#End Region

    ''' <summary>
    ''' Win32 scroll request values: WM_VSCROLL with SB_LINEUP or SB_LINEDOWN scrolls a multiline
    ''' text box by one line per message.
    ''' </summary>
    Private Const SB_LINEUP As Integer = 0
    Private Const SB_LINEDOWN As Integer = 1
    Private Const WM_VSCROLL As Integer = &H115

    ''' <summary>
    ''' Platform call to the user32 SendMessageW function, used to scroll the report box, which has
    ''' no visible scroll bars.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll", ExactSpelling:=True, SetLastError:=True)> _
    Public Shared Function SendMessageW(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

End Class
