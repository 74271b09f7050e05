Imports Local_Panel_Emulator
Imports Local_Panel_Emulator.Tests.Emulator

''' <summary>Jobs 12 to 14: the number pad, PIN entry and the letter keyboard.</summary>
Public Class KeyboardTests

    ''' <summary>
    ''' Reads one of the keyboard's labels by field name, through Emulator.Field's reflection.
    ''' </summary>
    Private Function Shown(ByVal panel As Emulator, ByVal name As String) As Label
        Return CType(Field(panel.Kb, name), Label)
    End Function

    <Fact>
    Public Sub NumberEdit_EnterSendsTheValue_KeyboardHidesLater()
        Using panel As New Emulator()
            panel.ShowPage("numbers")
            panel.Touch(panel.Items(0))
            ' Touching the first number item opens the keyboard on it, titled with the value's
            ' type and showing the current value with its units.
            Assert.True(panel.Kb.isVisible)
            Assert.Equal("Integer", Shown(panel, "kbInputTitle").Text)
            Assert.Equal("Current value" & vbCrLf & "10 l", Shown(panel, "kbInputCurrent").Text)
            panel.Key("1")
            panel.Key("2")
            panel.Key("ENTER")
            ' The CRLF after the closing tag is part of what is waited for, so the packet must end
            ' its line.
            Assert.True(panel.WaitSent("<panel><value id=""1"">12</value></panel>" & vbCrLf), panel.Sent)
            panel.Show("<panel><ackack/></panel>")
            ' Half a second after the ack the keyboard is still up; it must then go within two
            ' seconds more.
            Pump(500)
            Assert.True(panel.Kb.isVisible)
            Assert.True(Until(Function() Not panel.Kb.isVisible, 2000))
        End Using
    End Sub

    <Fact>
    Public Sub NumberEdit_ResetValueRefused_OnePeriod_MinusFirstOnly_CancelSendsNothing()
        Using panel As New Emulator()
            panel.ShowPage("numbers")
            Dim enter As Button = Field(panel.Kb, "btnEnterNumeric")

            ' The third item shows no current value; a lone 0 keeps Enter off, and deleting it for
            ' a 5 turns Enter on.
            panel.Touch(panel.Items(2))
            Assert.False(Shown(panel, "kbInputCurrent").Visible)
            panel.Key("0")
            Assert.False(enter.Enabled)
            panel.Key("DEL")
            panel.Key("5")
            Assert.True(enter.Enabled)
            ' Cancel hides the keyboard and ends the edit without sending, as the last assertion
            ' checks for id 3.
            panel.Key("CANCEL")
            Assert.False(panel.Kb.isVisible)
            Assert.Equal(-1, panel.Items.EditItemId)

            panel.Touch(panel.Items(1))
            ' Traced: the first "-" is taken, the second is refused as not first, the first "." is
            ' taken and the second refused, leaving "-1.5".
            For Each key As String In {"-", "1", "-", ".", "5", "."}
                panel.Key(key)
            Next
            Assert.Equal("-1.5", panel.Kb.GetInputText())
            panel.Key("ENTER")
            Assert.True(panel.WaitSent("<value id=""2"">-1.5</value>"), panel.Sent)
            Assert.DoesNotContain("<value id=""3""", panel.Sent)
        End Using
    End Sub

    <Fact>
    Public Sub Pin_MaskedOrVisible_EnterOnlyAtTheSetLength()
        Using panel As New Emulator()
            panel.ShowPage("pin")
            Dim enter As Button = Field(panel.Kb, "btnEnterNumeric")
            panel.Touch(panel.Items(0))
            For Each key As String In {"1", "2", "3"}
                panel.Key(key)
            Next
            ' The first PIN item masks each digit with an asterisk; Enter stays off until the
            ' fourth digit, after which further digits such as 5 are disabled.
            Assert.Equal("***", Shown(panel, "kbInputValue").Text)
            Assert.False(enter.Enabled)
            panel.Key("4")
            Assert.True(enter.Enabled)
            Assert.False(Emulator.Buttons(panel.Screen).First(Function(b) b.Text = "5").Enabled)
            panel.Key("ENTER")
            Assert.True(panel.WaitSent("<value id=""1"">1234</value>"), panel.Sent)
            panel.Show("<panel><ackack/></panel>")
            Assert.True(Until(Function() Not panel.Kb.isVisible, 2000))

            ' The second PIN item shows its digits plainly and still wants the full length before
            ' Enter.
            panel.Touch(panel.Items(1))
            panel.Key("7")
            Assert.Equal("7", Shown(panel, "kbInputValue").Text)
            Assert.False(enter.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub StringEdit_ShiftSymbolsDelSpaceAndAmpersand_SentEscaped()
        Using panel As New Emulator()
            panel.ShowPage("text")
            panel.Touch(panel.Items(0))
            Dim enter As Button = Field(panel.Kb, "btnEnterAlpha")
            ' Enter starts enabled on the first text item, and a space typed into the empty input
            ' is dropped.
            Assert.True(enter.Enabled)
            panel.Key(" ")
            Assert.Equal("", panel.Kb.GetInputText())
            ' Traced: A, then SHIFT turns the letter keys to lower case for b, then the symbol
            ' keys, where "&&" is how a button shows one ampersand; DEL takes the first ampersand
            ' off and the next press puts it back, then a space, back to letters, and C.
            For Each key As String In {"A", "SHIFT", "b", "12#", "&&", "DEL", "&&"}
                panel.Key(key)
            Next
            panel.Key(" ")
            panel.Key("ABC")
            panel.Key("C")
            Assert.Equal("Ab&& C", panel.Kb.GetInputText())
            panel.Key("ENTER")
            ' The input holds "&&" but the value goes out with one ampersand, escaped for XML.
            Assert.True(panel.WaitSent("<value id=""1"">Ab&amp; C</value>"), panel.Sent)

            ' f: an empty text is not sent
            panel.Show("<panel><ackack/></panel>")
            Assert.True(Until(Function() Not panel.Kb.isVisible, 2000))
            ' The second text item is empty, so Enter starts disabled there.
            panel.Touch(panel.Items(1))
            Assert.False(enter.Enabled)
        End Using
    End Sub
End Class
