''' <summary>
''' Touch keyboard drawn onto the host form, with an input strip, a letter keyboard, a number pad
''' and a mask panel. Flag bits used here: FLAG_ALLOW_EMPTY lets letter input be empty,
''' FLAG_SHOW_CANCEL shows Cancel, FLAG_IS_DOUBLE shows the period and parses as Double,
''' FLAG_DISALLOW_RESETVALUE rejects the reset value and hides the current value, FLAG_PIN_MODE
''' is PIN mode, FLAG_PIN_VISIBLE with it turns masking off, FLAG_BLANK_EDIT hides the title, and
''' FLAG_BLANK_TOP_ROW masks the whole top area.
''' </summary>
Public Class KeyBoard
    Inherits System.Collections.CollectionBase

    ''' <summary>
    ''' Letter keyboard: holds the 33 alpha keys and is shown only by ShowAlpha.
    ''' </summary>
    Dim kbAlphaPanel As Panel
    Dim kbNumberPanel As Panel
    Dim kbInputPanel As Panel
    Dim kbInputValue As Label
    Dim kbInputTitle As Label
    Dim kbInputCurrent As Label
    Dim HostForm As Form
    ''' <summary>
    ''' Set by each ShowAlpha or ShowNumber call and invoked on Enter or Cancel, so the caller can
    ''' then read GetInputText, wasCancelled and isSending.
    ''' </summary>
    Dim kbCallBack As Action
    Public BacklightReset As Action(Of String)
    ''' <summary>
    ''' While True, key presses still call BacklightReset but change nothing else.
    ''' </summary>
    Public IgnoreKeypress As Boolean = False
    ''' <summary>
    ''' Panel laid over the host form's upper area (y 0 to 300) while a keyboard is up, placed by
    ''' the FLAG_BLANK_TOP_ROW and rowHeight rules in the Show methods.
    ''' </summary>
    Dim kbMaskPanel As Panel

    Private Const KEYBOARD_MARGIN As Integer = 12
    ''' <summary>
    ''' Each alpha key is its width factor times this, so SHIFT (1.5) is 150 px wide and the space
    ''' bar (5) is 500 px.
    ''' </summary>
    Private Const KEY_WIDTH_10KEYS As Double = 100
    Private Const KEY_WIDTH_9KEYS As Double = 100
    ''' <summary>
    ''' Row 1 has nine keys (A to L), so it is shifted right by half a key width to sit centred
    ''' under the ten-key row.
    ''' </summary>
    Private Const KEY_OFFSET_9KEYS As Double = 50
    Private Const KEY_HEIGHT As Integer = 75
    ''' <summary>
    ''' X offset of the number pad's first column; the current-value label's width also derives from
    ''' it.
    ''' </summary>
    Private Const NUMBER_KB_LEFT As Double = 307.2
    Private Const FONTSIZE_SMALL As Integer = 56
    Private Const FONTSIZE_PINMODE As Integer = 90
    Private Const FONTSIZE_KEYS As Integer = 28
    Private kbMode As kbModeTypes
    ''' <summary>
    ''' True once a decimal point is in the numeric input, so at most one period can be typed; DEL
    ''' clears it when it removes a trailing ".".
    ''' </summary>
    Private gotPeriod As Boolean
    ''' <summary>
    ''' State read by the caller: wasCancelled tells Cancel from Enter, and isSending blocks every
    ''' further key press until the next Show call resets it.
    ''' </summary>
    Public wasCancelled = False, isVisible = False, isSending = False
    Private btnEnterAlpha, btnEnterNumeric, btnCancelNumeric, _
        btnPeriodNumeric, btnMinusNumeric As Button
    Private optFlags = 0, resetValue As Integer, maxPinSize As Integer
    ''' <summary>
    ''' Real PIN digits while masking is active; the label then holds only asterisks.
    ''' </summary>
    Private inputPinText As String

    ''' <summary>
    ''' One key button with its label for each alpha mode (upper, lower, symbols); number-pad keys
    ''' use only textUpper.
    ''' </summary>
    Private Structure key
        Dim button As Button
        Dim textUpper As String
        Dim textLower As String
        Dim textNumber As String
        Dim row As Integer
        Dim col As Integer
        Dim width As Integer
        Public Sub New(ByVal txtUpper As String, ByVal txtLower As String, _
            ByVal txtNumber As String, ByVal row As Integer, ByVal col As Integer, _
            ByVal width As Double)
            Me.textUpper = txtUpper
            Me.textLower = txtLower
            Me.textNumber = txtNumber
            Me.row = row
            Me.col = col
            Me.width = width
            button = New Button
            With button
                ' Uses the Double parameter, not the Integer field, so a 1.5 factor gives 150 px
                ' instead of a rounded value.
                .Width = width * KEY_WIDTH_10KEYS
                .Height = KEY_HEIGHT
                .Text = textUpper
                .Font = keyFont
                ' Tag encodes position as row*10+col, which the click handlers switch on: alpha
                ' SHIFT (2,0) is 20, DEL (2,8) is 28, space (3,2) is 32, 12# (3,7) is 37 and ENTER
                ' (3,8) is 38.
                .Tag = row * 10 + col
                .FlatStyle = FlatStyle.Flat
            End With
        End Sub
        ' Change case of keyboard
        Public Sub ToUpper()
            Me.button.Text = textUpper
        End Sub
        Public Sub ToLower()
            Me.button.Text = textLower
        End Sub
        Public Sub ToNumber()
            Me.button.Text = textNumber
        End Sub
    End Structure
    Private keyAlphaArray(), keyNumberArray() As key
    ''' <summary>
    ''' Shared by every key button of every instance.
    ''' </summary>
    Public Shared keyFont = New Font("Tahoma", FONTSIZE_KEYS)

    Public Sub AlphaClickHandler _
    (ByVal sender As Object, ByVal e As EventArgs)
        ' Runs before the isSending/IgnoreKeypress guard, so even ignored presses reset the
        ' backlight.
        BacklightReset.Invoke("kbalpha")

        If isSending Or IgnoreKeypress Then
            Exit Sub
        End If

        ' Display current selection
        Dim b As Button
        Dim x As Integer
        b = CType(sender, Button)
        ' Get length of string.
        x = Len(kbInputValue.Text)
        ' Handle special keys
        Select Case b.Tag
            ' SHIFT only toggles between upper and lower case; in symbol mode it does nothing.
            Case 20     ' SHIFT pressed. Change key mode
                Select Case kbMode
                    Case kbModeTypes.KBMODE_LOWERCASE        ' If lower, go upper
                        kbMode = kbModeTypes.KBMODE_UPPERCASE
                        For n = 0 To keyAlphaArray.Length - 1
                            keyAlphaArray(n).ToUpper()
                        Next
                    Case kbModeTypes.KBMODE_UPPERCASE        ' If upper, go lower
                        kbMode = kbModeTypes.KBMODE_LOWERCASE
                        For n = 0 To keyAlphaArray.Length - 1
                            keyAlphaArray(n).ToLower()
                        Next
                    Case Else
                        Exit Select
                End Select
            Case 28     ' when DEL key pressed
                Dim dropCount As Integer = 1
                ' The "&" symbol key inserts "&&" so the label shows a single ampersand, so DEL
                ' must drop both characters to remove it whole.
                If Right(GetInputText(), 2) = "&&" Then
                    dropCount = 2
                End If

                If x >= dropCount Then
                    Me.SetInputText(Left(Me.GetInputText(), x - dropCount))
                End If
            Case 32     ' when space pressed
                ' make sure we don't go crazy people
                If x > 0 Then
                    Me.SetInputText(Me.GetInputText() & " ")
                End If
            ' Toggles symbol mode; leaving it always returns to upper case, whatever case was
            ' active before.
            Case 37     ' when 12# is pressed (number keys)
                Select Case kbMode
                    Case kbModeTypes.KBMODE_NUMERIC          ' If number, go upper
                        kbMode = kbModeTypes.KBMODE_UPPERCASE
                        For n = 0 To keyAlphaArray.Length - 1
                            keyAlphaArray(n).ToUpper()
                        Next
                    Case kbModeTypes.KBMODE_UPPERCASE, kbModeTypes.KBMODE_LOWERCASE
                        kbMode = kbModeTypes.KBMODE_NUMERIC
                        For n = 0 To keyAlphaArray.Length - 1
                            keyAlphaArray(n).ToNumber()
                        Next
                    Case Else
                End Select
            Case 38 ' Enter pressed
                ' Enter turns into a disabled orange "Sending" button and sets isSending, so no
                ' key works until ShowAlpha or ShowNumber runs again; the early exit skips the
                ' Enter-enable check below.
                With b
                    .Text = "Sending"
                    .BackColor = Color.Orange
                    .Enabled = False
                End With
                isSending = True
                kbCallBack.Invoke()
                Exit Sub
            Case Else
                ' make sure we don't go crazy people
                If x < MAX_LEN_ALPHA Then
                    Me.SetInputText(Me.GetInputText() & b.Text)
                End If
        End Select

        ' With FLAG_ALLOW_EMPTY clear, empty input keeps Enter disabled.
        If (optFlags And FLAG_ALLOW_EMPTY) = 0 And (Len(kbInputValue.Text) = 0) Then
            btnEnterAlpha.Enabled = False
        Else
            btnEnterAlpha.Enabled = True
        End If

    End Sub
    ''' <summary>
    ''' Handles every number-pad press: edits the input under the PIN, decimal and length rules,
    ''' then checks whether the current text is a valid value and enables or disables Enter to
    ''' match.
    ''' </summary>
    Public Sub NumberClickHandler(ByVal sender As Object, ByVal e As EventArgs)

        BacklightReset.Invoke("kbnum")

        If isSending Or IgnoreKeypress Then
            Exit Sub
        End If

        ' Display current selection
        Dim b As Button
        Dim x As Integer
        b = CType(sender, Button)
        ' Get length of string.
        x = Len(kbInputValue.Text)
        ' Handle special keys
        Select Case b.Tag
            ' Cancel (Tag 3) sets wasCancelled before the callback so the caller can tell it from
            ' Enter.
            Case 3      ' Cancel pressed
                wasCancelled = True
                kbCallBack.Invoke()
                Exit Sub
            Case 23     ' DEL key pressed
                If Right(kbInputValue.Text, 1) = "." Then
                    gotPeriod = False
                End If
                If x > 0 Then
                    Me.SetInputText(Left(Me.GetInputText(), x - 1))
                End If
                ' Digit keys may have been disabled when the PIN reached full length; removing a
                ' digit enables them again.
                If (optFlags And FLAG_PIN_MODE) > 0 Then
                    For n = 0 To keyNumberArray.Length - 1
                        If IsNumeric(keyNumberArray(n).textUpper) Then
                            keyNumberArray(n).button.Enabled = True
                        End If
                    Next
                End If
            Case 31     ' Period pressed
                If gotPeriod = False Then
                    ' The period counts only if SetInputText accepted the longer text, so a
                    ' rejected period can be typed again later.
                    gotPeriod = Me.SetInputText(Me.GetInputText() & ".")
                End If
            Case 32     ' Minus pressed. Only allow at start.
                ' Minus is accepted only on empty input, so it can only lead the number.
                If x = 0 Then
                    Me.SetInputText("-")
                End If
            Case 33     ' Enter pressed
                With b
                    .Text = "Sending"
                    .BackColor = Color.Orange
                    .Enabled = False
                End With
                isSending = True
                kbCallBack.Invoke()
                Exit Sub
            Case Else
                Dim okToPrint As Boolean = True
                If (optFlags And FLAG_PIN_MODE) > 0 Then ' if PIN keyboard
                    ' At full PIN length the digit is dropped; one short of it, the digit keys are
                    ' disabled first and this digit completes the PIN, e.g. with maxPinSize 4 and
                    ' "123" shown, pressing 5 disables the digits and shows four characters.
                    If x = maxPinSize Then
                        okToPrint = False
                    ElseIf x = maxPinSize - 1 Then
                        For n = 0 To keyNumberArray.Length - 1
                            If IsNumeric(keyNumberArray(n).textUpper) Then
                                keyNumberArray(n).button.Enabled = False
                            End If
                        Next
                    End If
                ElseIf (optFlags And FLAG_IS_DOUBLE) = 0 And x >= 10 And Not btnEnterNumeric.Enabled Then
                    okToPrint = False
                ElseIf x = MAX_LEN_NUMBER Then ' no-one gets to input more than 18 numbers.
                    okToPrint = False
                End If
                If okToPrint Then
                    Me.SetInputText(Me.GetInputText() & b.Text)
                End If
        End Select
        ' Set default to disable
        Dim enabled = False
        ' Enable buttons if min/max is satisfied
        Try
            ' Enter is enabled only when the code reaches the assignment below; a failed parse
            ' (empty, "-", ".", or an Integer overflow) lands in the empty Catch and leaves it
            ' False, e.g. "-" throws in Parse and Enter stays disabled.
            If (optFlags And FLAG_IS_DOUBLE) > 0 Then
                Dim doubleValue = Double.Parse(kbInputValue.Text)
                If (optFlags And FLAG_DISALLOW_RESETVALUE) > 0 AndAlso doubleValue = resetValue Then
                    Exit Try
                End If
            ElseIf (optFlags And FLAG_PIN_MODE) > 0 Then ' check pin length not 0 or less than custom length (or max when custom length is 10)
                ' PIN is valid when it is not empty and, if maxPinSize is below MAX_LEN_PIN, has
                ' exactly maxPinSize digits; with maxPinSize equal to MAX_LEN_PIN any non-empty
                ' length is accepted.
                If (kbInputValue.Text.Length = 0) _
                        Or (maxPinSize < MAX_LEN_PIN And kbInputValue.Text.Length <> maxPinSize) Then
                    Exit Try
                End If
            Else
                Dim intValue = Integer.Parse(kbInputValue.Text)
                If (optFlags And FLAG_DISALLOW_RESETVALUE) > 0 AndAlso intValue = resetValue Then
                    Exit Try
                End If
            End If
            enabled = True
        Catch
        End Try
        Me.btnEnterNumeric.Enabled = enabled

    End Sub
    ''' <summary>
    ''' Builds both key sets and all four panels on the host form, wires every key to its click
    ''' handler and keeps references to the special buttons; everything starts hidden until
    ''' ShowAlpha or ShowNumber.
    ''' </summary>
    Public Sub New(ByVal host As Form, ByVal type As Integer, _
        ByVal backlightCallback As Action(Of String))

        ' Create keyboard array
        keyAlphaArray = _
        New key() _
        {New key("Q", "q", "1", 0, 0, 1), _
        New key("W", "w", "2", 0, 1, 1), _
        New key("E", "e", "3", 0, 2, 1), _
        New key("R", "r", "4", 0, 3, 1), _
        New key("T", "t", "5", 0, 4, 1), _
        New key("Y", "y", "6", 0, 5, 1), _
        New key("U", "u", "7", 0, 6, 1), _
        New key("I", "i", "8", 0, 7, 1), _
        New key("O", "o", "9", 0, 8, 1), _
        New key("P", "p", "0", 0, 9, 1), _
        New key("A", "a", "!", 1, 0, 1), _
        New key("S", "s", "@", 1, 1, 1), _
        New key("D", "d", "#", 1, 2, 1), _
        New key("F", "f", "$", 1, 3, 1), _
        New key("G", "g", "%", 1, 4, 1), _
        New key("H", "h", "&&", 1, 5, 1), _
        New key("J", "j", "*", 1, 6, 1), _
        New key("K", "k", "?", 1, 7, 1), _
        New key("L", "l", "/", 1, 8, 1), _
        New key("SHIFT", "SHIFT", "SHIFT", 2, 0, 1.5), _
        New key("Z", "z", "_", 2, 1, 1), _
        New key("X", "x", """", 2, 2, 1), _
        New key("C", "c", "\", 2, 3, 1), _
        New key("V", "v", "(", 2, 4, 1), _
        New key("B", "b", ")", 2, 5, 1), _
        New key("N", "n", "-", 2, 6, 1), _
        New key("M", "m", "+", 2, 7, 1), _
        New key("DEL", "DEL", "DEL", 2, 8, 1.5), _
        New key("@", "'", ";", 3, 0, 1), _
        New key(".", ".", ":", 3, 1, 1), _
        New key(" ", " ", " ", 3, 2, 5), _
        New key("12#", "12#", "ABC", 3, 7, 1), _
        New key("ENTER", "ENTER", "ENTER", 3, 8, 2)}

        ' Number pad in four rows; CANCEL, DEL and ENTER are two keys wide in column 3, and Tags
        ' come out as 3 (Cancel), 23 (DEL), 31 (period), 32 (minus) and 33 (Enter).
        keyNumberArray = _
        New key() _
        {New key("7", "", "", 0, 0, 1), _
        New key("8", "", "", 0, 1, 1), _
        New key("9", "", "", 0, 2, 1), _
        New key("CANCEL", "", "", 0, 3, 2), _
        New key("4", "", "", 1, 0, 1), _
        New key("5", "", "", 1, 1, 1), _
        New key("6", "", "", 1, 2, 1), _
        New key("1", "", "", 2, 0, 1), _
        New key("2", "", "", 2, 1, 1), _
        New key("3", "", "", 2, 2, 1), _
        New key("DEL", "", "", 2, 3, 2), _
        New key("0", "", "", 3, 0, 1), _
        New key(".", "", "", 3, 1, 1), _
        New key("-", "", "", 3, 2, 1), _
        New key("ENTER", "", "", 3, 3, 2)}

        ' Save a reference to the form
        Me.HostForm = host
        Me.BacklightReset = backlightCallback
        ' Create a panel to host the keyboard
        kbInputPanel = New Panel
        'Add the panel to the form
        Me.HostForm.Controls.Add(kbInputPanel)
        With kbInputPanel
            ' Input strip spans y 150 to 300, directly above the keyboard panels, which start at y
            ' 300.
            .Top = 150
            .Left = 0
            .Width = LCD_WIDTH
            .Height = 150
            .Visible = False
            .BackColor = Color.LightGray
        End With

        kbInputTitle = New Label
        kbInputPanel.Controls.Add(kbInputTitle)
        With kbInputTitle
            .Top = 5 : .Left = 10 : .Width = LCD_WIDTH - (2 * .Left) : .Height = 50
            .Visible = True
            .BackColor = kbInputPanel.BackColor
            .Font = New Font("Tahoma", 24)
            .TextAlign = ContentAlignment.TopLeft
        End With

        kbInputCurrent = New Label
        kbInputPanel.Controls.Add(kbInputCurrent)
        With kbInputCurrent
            ' Current-value label ends 5 px left of the number pad: width is 307.2 minus 15.
            .Top = 60 : .Left = 10 : .Width = NUMBER_KB_LEFT - (.Left + 5) : .Height = 80
            .Visible = True
            .BackColor = kbInputPanel.BackColor
            .Font = New Font("Tahoma", 16)
            .TextAlign = ContentAlignment.TopLeft
        End With

        kbInputValue = New Label
        kbInputPanel.Controls.Add(kbInputValue)
        With kbInputValue
            ' Default position only; ShowAlpha and ShowNumber lay this label out again for their
            ' mode.
            .Top = 65 : .Left = 300 : .Width = LCD_WIDTH - 320 : .Height = 80
            .Visible = True
            .BackColor = Color.WhiteSmoke
            .Font = New Font(FontFamily.GenericMonospace, 45)
            .TextAlign = ContentAlignment.TopRight
        End With

        ' Create a panel to host the alphabet keyboard
        kbAlphaPanel = New Panel
        'Add the panel to the form
        Me.HostForm.Controls.Add(kbAlphaPanel)
        ' Format the panel
        With kbAlphaPanel
            .Top = 300 : .Left = 0 : .Width = LCD_WIDTH : .Height = 300
            .Visible = False
            .BackColor = Color.LightGray
        End With

        Dim bWork As Button
        Dim kWork As key
        Dim Left As Integer
        Dim Width As Double
        ' Create keyboard collection
        For i As Integer = 0 To keyAlphaArray.Length - 1
            kWork = keyAlphaArray(i)
            bWork = kWork.button
            With bWork
                Left = KEYBOARD_MARGIN
                Width = KEY_WIDTH_10KEYS
                If kWork.row = 1 Then
                    Left += KEY_OFFSET_9KEYS
                End If
                ' Row 2 starts with the 1.5-wide SHIFT key, so its other keys shift right by half
                ' a key, e.g. Z (row 2, col 1) lands at 12 + 50 + 100 = 162, right after SHIFT's
                ' 12 to 162.
                If kWork.row = 2 AndAlso kWork.col <> 0 Then
                    Left += Width / 2
                End If
                .Location = New Point(Left + kWork.col * Width, _
                    kWork.row * KEY_HEIGHT)
                ' Handle keypresses
                AddHandler .Click, AddressOf Me.AlphaClickHandler
                ' Enter is kept so the handlers and ShowAlpha can restore and enable or disable
                ' it.
                If kWork.textUpper = "ENTER" Then
                    btnEnterAlpha = kWork.button
                End If
            End With
            ' Add button to panel
            kbAlphaPanel.Controls.Add(keyAlphaArray(i).button)
        Next

        ' create number keyboard panel
        kbNumberPanel = New Panel
        'Add the panel to the form
        Me.HostForm.Controls.Add(kbNumberPanel)
        ' Format the panel
        With kbNumberPanel
            .Top = 300 : .Left = 0 : .Width = LCD_WIDTH : .Height = 300
            .Visible = False
            .BackColor = Color.LightGray
        End With
        ' Add number keyboard
        For i As Integer = 0 To keyNumberArray.Length - 1
            kWork = keyNumberArray(i)
            bWork = kWork.button
            With bWork
                ' Number keys sit on a plain grid from NUMBER_KB_LEFT, e.g. CANCEL (col 3) at x
                ' 607.2.
                .Location = _
                New Point(NUMBER_KB_LEFT + (kWork.col * KEY_WIDTH_9KEYS), kWork.row * KEY_HEIGHT)
                ' Handle keypresses
                AddHandler .Click, AddressOf Me.NumberClickHandler
                ' Save button references
                If kWork.textUpper = "ENTER" Then
                    btnEnterNumeric = kWork.button
                ElseIf kWork.textUpper = "CANCEL" Then
                    btnCancelNumeric = kWork.button
                ElseIf kWork.textUpper = "." Then
                    btnPeriodNumeric = kWork.button
                ElseIf kWork.textUpper = "-" Then
                    btnMinusNumeric = kWork.button
                End If
            End With
            ' Add button to panel
            kbNumberPanel.Controls.Add(keyNumberArray(i).button)
        Next

        kbMaskPanel = New Panel()
        Me.HostForm.Controls.Add(kbMaskPanel)
        With kbMaskPanel
            .Top = 0 : .Left = 0 : .Width = LCD_WIDTH : .Height = 300
            .Visible = False
            .BackColor = Color.LightGray
        End With

    End Sub
    ''' <summary>
    ''' Default indexer over the CollectionBase list, casting each entry to Button.
    ''' </summary>
    Default Public Property Item(ByVal Index As Integer) As Button
        Get
            Return CType(List(Index), Button)
        End Get
        Set(ByVal value As Button)
            List(Index) = value
        End Set
    End Property
    ' Popups the keyboard in different modes
    Public Sub ShowAlpha(ByVal callback As Action, ByVal flags As Integer, ByVal rowHeight As Integer)
        ' When called off the UI thread, the call is re-run on the control's thread with the same
        ' arguments, and this call returns without doing anything else.
        If kbInputValue.InvokeRequired Then
            kbInputValue.Invoke(New ShowAlphaInvoker(AddressOf ShowAlpha), New Object() {callback, flags, rowHeight})
            Exit Sub
        End If

        ' UPPERCASE
        kbCallBack = callback
        ' optFlags and kbMode must be set before SetInputText, which reads them for masking and
        ' length limits.
        optFlags = flags
        kbMode = kbModeTypes.KBMODE_UPPERCASE
        ' Each alpha session starts in upper case, whatever mode the last session ended in.
        For n = 0 To keyAlphaArray.Length - 1
            keyAlphaArray(n).ToUpper()
        Next

        Me.SetInputText("")
        With kbInputValue
            ' Alpha input uses the full strip width, since title and current value are hidden.
            .Top = 60 : .Left = 10 : .Width = LCD_WIDTH - (2 * .Left) : .Height = 80
            .TextAlign = ContentAlignment.TopRight
            .Font = New Font(FontFamily.GenericMonospace, FONTSIZE_SMALL)
        End With
        isVisible = True
        wasCancelled = False

        kbInputTitle.Visible = False
        kbInputCurrent.Visible = False
        kbInputPanel.Visible = True

        kbAlphaPanel.Visible = True
        ' FLAG_BLANK_TOP_ROW masks from the top. Otherwise the mask starts 8 px below a row
        ' shorter than 150 px, and no mask is shown for taller rows.
        If (flags And FLAG_BLANK_TOP_ROW) > 0 Then
            kbMaskPanel.Top = 0 : kbMaskPanel.Visible = True
        Else
            ' Both the flag and the rowHeight test decide the mask; with neither applying, the
            ' mask keeps whatever visibility and position it had before this call.
            If rowHeight < 150 Then
                kbMaskPanel.Top = rowHeight + 8 : kbMaskPanel.Visible = True
            End If
        End If

        ' Resets the Enter button from its "Sending" state left by the previous session.
        btnEnterAlpha.Text = "ENTER"
        btnEnterAlpha.BackColor = Color.LightGray
        btnEnterAlpha.Enabled = True
        ' Empty input is only valid with FLAG_ALLOW_EMPTY, so Enter starts disabled otherwise.
        If (flags And FLAG_ALLOW_EMPTY) = 0 Then
            btnEnterAlpha.Enabled = False
        End If

        isSending = False

    End Sub
    ''' <summary>
    ''' Shows the number pad for one item: PIN mode gets a large centred masked value, otherwise
    ''' title, optional current value and a right-aligned entry field, then keys and Enter are reset
    ''' for new input.
    ''' </summary>
    Public Sub ShowNumber(ByVal item As dbPanel, ByVal flags As Integer, ByVal reset As Integer, ByVal rowHeight As Integer, ByVal callback As Action)

        If kbInputValue.InvokeRequired Then
            kbInputValue.Invoke(New ShowNumberInvoker(AddressOf ShowNumber), New Object() {item, flags, reset, rowHeight, callback})
            Exit Sub
        End If

        kbCallBack = callback
        optFlags = flags
        resetValue = reset

        kbMode = kbModeTypes.KBMODE_NUMBERPAD
        Me.SetInputText("")
        ' A single "&" in a label is a mnemonic prefix, so it is doubled to show literally; CRLF
        ' becomes a space to keep the title on one line.
        kbInputTitle.Text = item.Title.Text.Replace("&", "&&")
        kbInputTitle.Text = kbInputTitle.Text.Replace(ChrW(13) & ChrW(10), " ")
        If (flags And FLAG_PIN_MODE) > 0 Then
            kbInputTitle.Visible = False
            kbInputCurrent.Visible = False
            With kbInputValue
                .Top = 10 : .Left = 10 : .Width = LCD_WIDTH - (2 * .Left) : .Height = 110
                .TextAlign = ContentAlignment.TopCenter
                .Font = New Font(FontFamily.GenericMonospace, FONTSIZE_PINMODE)
            End With
            btnMinusNumeric.Visible = False
            ' Read by NumberClickHandler to cap digits and by the Enter check for the exact
            ' required length.
            maxPinSize = item.PinSize
        Else
            ' SET CURRENT VALUE UNLESS FLAG IS SET
            Dim currentInfoVisible As Boolean = False
            If (flags And FLAG_BLANK_EDIT) > 0 Then
                kbInputTitle.Visible = False
            Else
                kbInputTitle.Visible = True
                ' Under FLAG_DISALLOW_RESETVALUE, the current value is not shown.
                If (flags And FLAG_DISALLOW_RESETVALUE) = 0 Then
                    ' Value and units are escaped the same way for display.
                    kbInputCurrent.Text = "Current value" & vbCrLf & item.Value.Text.Replace("&", "&&") & " " & item.Units.Text.Replace("&", "&&")
                    currentInfoVisible = True
                End If
            End If
            kbInputCurrent.Visible = currentInfoVisible
            With kbInputValue
                .Top = 60
                ' With the current value shown, the entry field moves right of it; otherwise it
                ' spans the full width.
                If currentInfoVisible Then
                    .Left = 307 : .Width = 704
                Else
                    .Left = 10 : .Width = LCD_WIDTH - (2 * .Left)
                End If
                .Height = 80
                .TextAlign = ContentAlignment.TopRight
                .Font = New Font(FontFamily.GenericMonospace, FONTSIZE_SMALL)
            End With
            btnMinusNumeric.Visible = True
        End If
        ' New input has no period yet.
        gotPeriod = False
        isVisible = True
        wasCancelled = False
        kbInputPanel.Visible = True
        kbNumberPanel.Visible = True
        If (flags And FLAG_BLANK_TOP_ROW) > 0 Then
            kbMaskPanel.Top = 0 : kbMaskPanel.Visible = True
        Else
            If rowHeight < 150 Then
                kbMaskPanel.Top = rowHeight + 8 : kbMaskPanel.Visible = True
            End If
        End If
        ' Enables all keys again, including digits a previous full PIN left disabled.
        For n = 0 To keyNumberArray.Length - 1
            keyNumberArray(n).button.Enabled = True
        Next

        btnEnterNumeric.Text = "ENTER"
        btnEnterNumeric.BackColor = Color.LightGray
        ' Enter starts disabled because empty input is never valid here; the handler enables it
        ' once the value checks pass.
        btnEnterNumeric.Enabled = False
        isSending = False

        ' Cancel and period only appear with their flags; ShowAlpha has no cancel key.
        If (flags And FLAG_SHOW_CANCEL) > 0 Then
            btnCancelNumeric.Visible = True
        Else
            btnCancelNumeric.Visible = False
        End If

        If (flags And FLAG_IS_DOUBLE) > 0 Then
            btnPeriodNumeric.Visible = True
        Else
            btnPeriodNumeric.Visible = False
        End If


    End Sub
    ''' <summary>
    ''' Hides every panel; off the UI thread the call is re-run on the control's thread first.
    ''' </summary>
    Public Sub Hide()
        ' Hide the Panel
        If kbInputValue.InvokeRequired Then
            kbAlphaPanel.Invoke(New HideInvoker(AddressOf Hide))
            Exit Sub
        End If
        isVisible = False
        kbAlphaPanel.Visible = False
        kbNumberPanel.Visible = False
        kbInputPanel.Visible = False
        kbMaskPanel.Visible = False

    End Sub
    ''' <summary>
    ''' Sets the displayed input and returns True, or leaves it unchanged and returns False when s
    ''' is not shorter than the mode's limit.
    ''' </summary>
    Public Function SetInputText(ByVal s As String) As Boolean
        Dim limit As Integer
        If (kbMode = kbModeTypes.KBMODE_NUMBERPAD) > 0 Then
            limit = MAX_LEN_NUMBER ' No-one gets to input more than 18 numbers.
        Else
            ' There is a limitation in XML on 7260s and 7060s greater than 25 chars
            ' if special characters are used
            limit = MAX_LEN_ALPHA
        End If
        ' Strictly less: the accepted text is at most limit minus one characters long.
        If s.Length < limit Then
            ' Masking needs FLAG_PIN_MODE set and FLAG_PIN_VISIBLE clear. The real digits go to
            ' inputPinText, and the label gets one "*" per digit, so label length still equals the
            ' PIN length.
            If (optFlags And (FLAG_PIN_MODE Or FLAG_PIN_VISIBLE)) = FLAG_PIN_MODE Then
                ' Digits are kept here and the label gets one "*" each, so "1234" shows as "****".
                inputPinText = s
                kbInputValue.Text = StrDup(s.Length, "*")
            Else
                kbInputValue.Text = s
            End If

            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns the real input (the PIN digits when masked), optionally escaped for XML and trimmed.
    ''' </summary>
    Public Function GetInputText(Optional ByVal getXML As Boolean = False) As String

        Dim s As String
        If (optFlags And (FLAG_PIN_MODE Or FLAG_PIN_VISIBLE)) = FLAG_PIN_MODE Then
            s = inputPinText
        Else
            s = kbInputValue.Text
        End If

        ' Order matters. "&&" is first turned back into "&", and "&" must become "&amp;" before
        ' the other entities are added, or their own "&" would be escaped again.
        If getXML Then
            ' Example: "A&&B <x>" becomes "A&B <x>", then "A&amp;B <x>", then "A&amp;B &lt;x&gt;".
            s = s.Replace("&&", "&")
            s = s.Replace("&", "&amp;")
            s = s.Replace("""", "&quot;")
            s = s.Replace("<", "&lt;")
            s = s.Replace(">", "&gt;")
            s = s.Trim()
        End If
        Return s
    End Function
    ''' <summary>
    ''' NUMERIC is the alpha keyboard showing its symbol labels; NUMBERPAD is the separate number
    ''' panel.
    ''' </summary>
    Public Enum kbModeTypes
        KBMODE_UPPERCASE
        KBMODE_LOWERCASE
        KBMODE_NUMERIC
        KBMODE_NUMBERPAD
    End Enum

    ''' <summary>
    ''' Delegate signatures used with Control.Invoke to re-run Hide, ShowAlpha and ShowNumber on the
    ''' UI thread.
    ''' </summary>
    Private Delegate Sub HideInvoker()
    Private Delegate Sub ShowAlphaInvoker(ByVal callback As System.Action, ByVal flags As Integer, ByVal rowHeight As Integer)
    Private Delegate Sub ShowNumberInvoker(ByVal item As dbPanel, ByVal flags As Integer, ByVal reset As Integer, ByVal rowHeight As Integer, ByVal callback As System.Action)
End Class
