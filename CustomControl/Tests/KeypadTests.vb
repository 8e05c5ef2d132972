Imports System.Reflection
Imports CustomControl
Imports Xunit

Namespace Tests
    ''' <summary>
    ''' Keypad pressed through its own mouse input, at the centre of the key at (col, row).
    ''' </summary>
    Friend Class PressableKeypad
        Inherits Keypad

        ''' <summary>
        ''' Reads the key's rectangle through the indexer's m_rect and sends one left click at its
        ''' centre to the keypad's own mouse handlers, so the press passes the same hit test as a
        ''' real click. Down and then up follow the order of a real button press.
        ''' </summary>
        Public Sub Press(ByVal iCol As Integer, ByVal iRow As Integer)
            Dim r As Rectangle = Me(iCol, iRow).m_rect
            Dim e As New MouseEventArgs(MouseButtons.Left, 1, r.X + r.Width \ 2, r.Y + r.Height \ 2, 0)
            OnMouseDown(e)
            OnMouseUp(e)
        End Sub

        ''' <summary>Presses the keys of the standard layout named by the characters of szKeys.</summary>
        Public Sub Type(ByVal szKeys As String)
            ' Each character goes through StandardKeyAt, so any character other than the digits,
            ' '.', 'C' and 'X' presses Enter; for example, "407" presses (1, 2), then (2, 4), then
            ' (1, 1).
            For Each c As Char In szKeys
                Dim p As Point = KeypadTests.StandardKeyAt(c)
                Press(p.X, p.Y)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Each test builds its own pad and label inside Using blocks, so no keypad state carries from
    ''' one test to the next.
    ''' </summary>
    Public Class KeypadTests
        ''' <summary>
        ''' Where the standard layout puts each key: 7 8 9 / 4 5 6 / 1 2 3 / . 0 C / Cancel Enter.
        ''' 'C' is clear or back-space, 'X' Cancel and 'E' Enter.
        ''' </summary>
        Friend Shared Function StandardKeyAt(ByVal c As Char) As Point
            Select Case c
                Case "1"c To "9"c
                    ' For example, '7' gives i = 6, column 6 Mod 3 + 1 = 1 and row 3 - 6 \ 3 = 1,
                    ' the top left key; '1' gives (1, 3), and '5' gives (2, 2).
                    Dim i As Integer = AscW(c) - AscW("1"c)
                    Return New Point(i Mod 3 + 1, 3 - i \ 3)
                Case "."c
                    Return New Point(1, 4)
                Case "0"c
                    Return New Point(2, 4)
                Case "C"c
                    Return New Point(3, 4)
                Case "X"c
                    Return New Point(1, 5)
                ' Every character not listed above, 'E' included, lands here as Enter at (2, 5),
                ' beside Cancel at (1, 5).
                Case Else
                    Return New Point(2, 5)
            End Select
        End Function

        Private Shared Function NewPad(ByVal lbl As Label, ByVal bBackSpace As Boolean) As PressableKeypad
            Dim pad As New PressableKeypad() With {.Size = New Size(260, 258)}
            ' The two layouts differ at (3, 4): with the back-space layout that key removes the
            ' last digit, and with the standard layout it empties the entry, as
            ' ClearEmptiesTheEntryAndBackSpaceRemovesTheLastDigit expects.
            If bBackSpace Then
                pad.InitStandardLayoutWithBkSpace(lbl, Color.Blue, Color.White, True, fsButton.Themes.LiquidChromeXP, "Arial", 12, FontStyle.Regular, False)
            Else
                pad.InitStandardLayout(lbl, Color.Blue, Color.White, True, fsButton.Themes.LiquidChromeXP, "Arial", 12, FontStyle.Regular, False, Color.Yellow)
            End If
            Return pad
        End Function

        <Fact>
        Public Sub DigitKeysTypeTheEntryIntoTheDisplay()
            ' The label passed to the layout is the display, so the test checks both Value and
            ' lbl.Text.
            Using lbl As New Label(), pad As PressableKeypad = NewPad(lbl, False)
                pad.Type("407")
                Assert.Equal("407", pad.Value)
                Assert.Equal("407", lbl.Text)
            End Using
        End Sub

        <Theory>
        <InlineData(2, 0, 0L, "1.234", "1.23")>
        <InlineData(0, 0, 0L, "1.5", "15")>
        <InlineData(2, 0, 0L, "..5", "0.5")>
        <InlineData(0, 3, 0L, "12345", "123")>
        <InlineData(0, 0, 50L, "596", "5")>
        <InlineData(0, 0, 50L, "50", "50")>
        Public Sub EntryKeepsToDecimalPlacesLengthAndMaxValue(ByVal iDp As Integer, ByVal iMaxLen As Integer, ByVal lMax As Long, ByVal szKeys As String, ByVal szExpected As String)
            ' Worked rows: with 2 decimal places, "1.234" stops at "1.23"; with 0, the point is
            ' ignored and "1.5" gives "15"; "..5" gives "0.5", with a leading zero and the second
            ' point dropped; a length of 3 cuts "12345" to "123"; a maximum of 50 refuses the 9
            ' and the 6 after the 5 in "596", because 59 and 56 exceed 50, but accepts exactly
            ' "50". In these rows a zero length or maximum sets no limit.
            Using lbl As New Label(), pad As PressableKeypad = NewPad(lbl, False)
                pad.DecimalPlaces = iDp
                pad.MaxEntryLength = iMaxLen
                pad.MaxValue = lMax
                pad.Type(szKeys)
                Assert.Equal(szExpected, pad.Value)
            End Using
        End Sub

        <Theory>
        <InlineData(False, "")>
        <InlineData(True, "1")>
        Public Sub ClearEmptiesTheEntryAndBackSpaceRemovesTheLastDigit(ByVal bBackSpace As Boolean, ByVal szExpected As String)
            Using lbl As New Label(), pad As PressableKeypad = NewPad(lbl, bBackSpace)
                ' "12" followed by the key at (3, 4): clearing leaves "", and back-space leaves
                ' "1", in both Value and the label.
                pad.Type("12C")
                Assert.Equal(szExpected, pad.Value)
                Assert.Equal(szExpected, lbl.Text)
            End Using
        End Sub

        <Fact>
        Public Sub PasswordMasksTheDisplayButKeepsTheValue()
            Using lbl As New Label(), pad As PressableKeypad = NewPad(lbl, False)
                pad.Password = True
                ' The label shows one '*' for each digit, while Value keeps the digits themselves.
                pad.Type("1234")
                Assert.Equal("****", lbl.Text)
                Assert.Equal("1234", pad.Value)
            End Using
        End Sub

        <Fact>
        Public Sub EnterAndCancelRaiseTheirEventsOnlyWhileEnableRaisingEvents()
            Using lbl As New Label(), pad As PressableKeypad = NewPad(lbl, False)
                Dim arrRaised As New List(Of String)
                AddHandler pad.OnButton, Sub(s, e) arrRaised.Add("button" & e.Col)
                AddHandler pad.OnButtonEnter, Sub(s, e) arrRaised.Add("enter")
                AddHandler pad.OnButtonCancel, Sub(s, e) arrRaised.Add("cancel")
                ' "EX" presses (2, 5) and then (1, 5). For each key, OnButton comes first,
                ' carrying the column, and then that key's own event.
                pad.Type("EX")
                Assert.Equal(New String() {"button2", "enter", "button1", "cancel"}, arrRaised.ToArray())

                arrRaised.Clear()
                ' With EnableRaisingEvents off, no event fires, but the digit still enters, and
                ' the Enter and Cancel presses that follow leave "7" in place.
                pad.EnableRaisingEvents = False
                pad.Type("7EX")
                Assert.Empty(arrRaised)
                Assert.Equal("7", pad.Value)
            End Using
        End Sub

        <Fact>
        Public Sub EnterIsRefusedWhileTheEntryIsShorterThanMinEntryLength()
            Using lbl As New Label(), pad As PressableKeypad = NewPad(lbl, False)
                Dim iEnter As Integer = 0
                AddHandler pad.OnButtonEnter, Sub(s, e) iEnter += 1
                pad.MinEntryLength = 2
                ' "1" then Enter is refused because a length of 1 is below 2; "2" makes "12", so
                ' the next Enter raises the event once.
                pad.Type("1E")
                Assert.Equal(0, iEnter)
                pad.Type("2E")
                Assert.Equal(1, iEnter)
            End Using
        End Sub

        ''' <summary>
        ''' A key is drawn in its colour over the background, and a key that is not visible is not.
        ''' </summary>
        <Fact>
        Public Sub KeysAreDrawnInTheirColour()
            ' A 200 by 60 pad with two columns and one row puts the key centres near (50, 30) and
            ' (150, 30). The hidden key's spot must keep the exact white of BackColor, and the red
            ' check keeps a margin because the theme shades the key face.
            Using pad As New PressableKeypad() With {.Size = New Size(200, 60), .BackColor = Color.White}
                pad.Cols = 2
                pad.Rows = 1
                pad.InitKey(1, 1, Color.Red, True, Keypad.Keypadkey.enumButtonType.eButtonNONE, "", Nothing, Theme.ImagePosition.CentreNoSizing, False, 1, "", Nothing, 0)
                ' This call differs from the one above only in the fourth argument, which the
                ' assertions treat as the key's visibility.
                pad.InitKey(2, 1, Color.Red, False, Keypad.Keypadkey.enumButtonType.eButtonNONE, "", Nothing, Theme.ImagePosition.CentreNoSizing, False, 1, "", Nothing, 0)
                Using bmp As New Bitmap(200, 60)
                    pad.DrawToBitmap(bmp, New Rectangle(0, 0, 200, 60))
                    Dim cKey As Color = bmp.GetPixel(50, 30)
                    Dim cHidden As Color = bmp.GetPixel(150, 30)
                    Assert.True(cKey.R > cKey.B + 60, "key centre " & cKey.ToString())
                    Assert.Equal(Color.White.ToArgb(), cHidden.ToArgb())
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' WantABCText writes the phone letters in the lower part of the digit keys 2 to 9 only.
        ''' </summary>
        <Theory>
        <InlineData("2"c, True)>
        <InlineData("1"c, False)>
        Public Sub WantABCTextWritesTheLettersUnderTheDigits(ByVal cKey As Char, ByVal bLetters As Boolean)
            Using lbl As New Label(), pad As PressableKeypad = NewPad(lbl, False)
                Dim p As Point = StandardKeyAt(cKey)
                Dim r As Rectangle = pad(p.X, p.Y).m_rect
                ' Only the lower half of the key rectangle is sampled, the part where the letters
                ' go.
                Dim rLower As New Rectangle(r.X, r.Y + r.Height \ 2, r.Width, r.Height \ 2)
                Dim fnLower As Func(Of List(Of Integer)) =
                    Function()
                        Dim arr As New List(Of Integer)
                        Using bmp As New Bitmap(pad.Width, pad.Height)
                            pad.DrawToBitmap(bmp, New Rectangle(0, 0, pad.Width, pad.Height))
                            For y As Integer = rLower.Top To rLower.Bottom - 1
                                For x As Integer = rLower.Left To rLower.Right - 1
                                    arr.Add(bmp.GetPixel(x, y).ToArgb())
                                Next
                            Next
                        End Using
                        Return arr
                    End Function
                ' The plain drawing is captured before the flag is turned on; the pixels must
                ' differ exactly when letters are expected, so '2' changes and '1' does not.
                Dim arrPlain As List(Of Integer) = fnLower()
                pad.WantABCText = True
                Assert.Equal(bLetters, Not arrPlain.SequenceEqual(fnLower()))
            End Using
        End Sub

        ''' <summary>frmPopupKeypad's pad, found among its controls.</summary>
        Private Shared Function PadOf(ByVal frm As Form) As Keypad
            ' Single throws unless exactly one Keypad is a direct child of the form, so a missing
            ' pad fails the test here.
            Return frm.Controls.OfType(Of Keypad)().Single()
        End Function

        Private Shared Sub Press(ByVal pad As Keypad, ByVal c As Char)
            Dim p As Point = StandardKeyAt(c)
            Dim r As Rectangle = pad(p.X, p.Y).m_rect
            Dim e As New MouseEventArgs(MouseButtons.Left, 1, r.X + r.Width \ 2, r.Y + r.Height \ 2, 0)
            ' The dialog's pad is a plain Keypad, whose mouse handlers are protected, so they are
            ' reached by reflection. Invoking Control's MethodInfo still runs the Keypad override.
            Dim t As Type = GetType(Control)
            t.GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(pad, New Object() {e})
            t.GetMethod("OnMouseUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(pad, New Object() {e})
        End Sub

        Private Shared Function NewPopupKeypad(ByVal txt As TextBox, ByVal iDp As Integer) As frmPopupKeypad
            Return New frmPopupKeypad(txt, iDp, Color.DarkBlue, Color.Blue, Color.SteelBlue, Color.White, fsButton.Themes.LiquidChromeXP, True, "Arial", 12, FontStyle.Regular, Color.White, False)
        End Function

        ''' <summary>
        ''' The dialog starts with the text box's text (empty for "0"); typing replaces it, and Enter
        ''' with nothing typed hands it back.
        ''' </summary>
        <Theory>
        <InlineData("0", False, 0, "12.5", "125")>
        <InlineData("0", True, 2, "3.4", "3.40")>
        <InlineData("0", True, 0, "42", "42")>
        <InlineData("7.5", False, 2, "", "7.5")>
        <InlineData("7.5", True, 2, "", "7.50")>
        <InlineData("7.5", False, 2, "6", "6")>
        Public Sub PopupKeypadReturnsTheEntryOnEnter(ByVal szStart As String, ByVal bFormat As Boolean, ByVal iDp As Integer, ByVal szKeys As String, ByVal szExpected As String)
            Using txt As New TextBox() With {.Text = szStart}, frm As frmPopupKeypad = NewPopupKeypad(txt, iDp)
                ' FormatAsValue is set after construction but before any key is pressed.
                frm.FormatAsValue = bFormat
                ' "E" is appended so that every row ends with Enter. Worked rows: start "0" with
                ' no format and "12.5" at 0 places gives "125"; formatted "3.4" at 2 places gives
                ' "3.40"; "7.5" with nothing typed comes back as "7.5", or "7.50" when formatted;
                ' typing "6" replaces "7.5" entirely.
                For Each c As Char In szKeys & "E"
                    Press(PadOf(frm), c)
                Next
                Assert.Equal(DialogResult.OK, frm.DialogResult)
                Assert.Equal(szExpected, txt.Text)
            End Using
        End Sub

        <Fact>
        Public Sub PopupKeypadCancelKeyLeavesTheTextAndReturnsCancel()
            Using txt As New TextBox() With {.Text = "9"}, frm As frmPopupKeypad = NewPopupKeypad(txt, 0)
                ' "1" is typed and then Cancel at (1, 5), so the typed digit must not reach the
                ' text box.
                Press(PadOf(frm), "1"c)
                Press(PadOf(frm), "X"c)
                Assert.Equal(DialogResult.Cancel, frm.DialogResult)
                Assert.Equal("9", txt.Text)
            End Using
        End Sub

        Private Shared Function NewPopupMessage() As frmPopupMessage
            Return New frmPopupMessage("Title", "Save changes?", Color.White, Color.DarkBlue, Color.SteelBlue, fsButton.Themes.LiquidChromeXP, "Arial", 12, FontStyle.Regular, Color.White, True)
        End Function

        Private Shared Sub PressButton(ByVal frm As frmPopupMessage, ByVal iButton As Integer)
            Dim pad As Keypad = PadOf(frm)
            Dim r As Rectangle = pad(iButton, 1).m_rect
            Dim e As New MouseEventArgs(MouseButtons.Left, 1, r.X + r.Width \ 2, r.Y + r.Height \ 2, 0)
            ' Only the mouse-down is sent; the test expects the choice to take effect on that
            ' alone.
            GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(pad, New Object() {e})
        End Sub

        <Fact>
        Public Sub PopupMessageReturnsTheButtonChosen()
            Using frm As frmPopupMessage = NewPopupMessage()
                frm.initYesNo()
                frm.ButtonText(3, "Later")
                ' After initYesNo and a caption for button 3, the button row has no fourth key.
                Assert.Null(PadOf(frm)(4, 1))
                PressButton(frm, 2)
                Assert.Equal(DialogResult.OK, frm.DialogResult)
                Assert.Equal(frmPopupMessage.eButtonSelected.eButton2, frm.ButtonSelected)
            End Using
        End Sub

        <Fact>
        Public Sub PopupMessageReturnsTheDefaultButtonWhenItsCountdownEnds()
            Using frm As frmPopupMessage = NewPopupMessage()
                frm.initOKCancel()
                ' Showing the form gives it a window, so its countdown can tick while the loop
                ' below pumps messages.
                frm.Show()
                frm.SetAutoCloseTimeOut(1, frmPopupMessage.eButtonSelected.eButton2)
                Dim dtEnd As DateTime = DateTime.Now.AddSeconds(10)
                ' Messages are pumped until the countdown sets DialogResult, with a 10 second
                ' limit so that a countdown that never fires fails the test instead of hanging it.
                Do While frm.DialogResult = DialogResult.None AndAlso DateTime.Now < dtEnd
                    Application.DoEvents()
                    Threading.Thread.Sleep(20)
                Loop
                Assert.Equal(DialogResult.OK, frm.DialogResult)
                Assert.Equal(frmPopupMessage.eButtonSelected.eButton2, frm.ButtonSelected)
            End Using
        End Sub
    End Class
End Namespace
