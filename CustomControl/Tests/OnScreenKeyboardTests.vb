Imports System.Reflection
Imports CustomControl
Imports Xunit

Namespace Tests
    ''' <summary>
    ''' xUnit creates a new instance for each test and disposes it afterwards, so each test gets a
    ''' fresh host form, text box and keyboard.
    ''' </summary>
    Public Class OnScreenKeyboardTests
        Implements IDisposable

        Private ReadOnly m_frmHost As New Form With {.ClientSize = New Size(700, 300)}
        Private ReadOnly m_txtEdit As New TextBox With {.Width = 300}
        Private ReadOnly m_objKeyboard As New OnScreenKeyboard With {.Top = 40, .Size = New Size(650, 200), .BeepDisabled = True}

        Public Sub New()
            m_frmHost.Controls.Add(m_txtEdit)
            m_frmHost.Controls.Add(m_objKeyboard)
            m_objKeyboard.FocusControl = m_txtEdit
            ' Showing the form creates the window handles, so the text box has a working caret and
            ' selection for the keyboard to type at.
            m_frmHost.Show()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Disposing the form also disposes the controls added to it, extra keyboards included.
            m_frmHost.Dispose()
        End Sub

        ''' <summary>Presses the key whose caption (unshifted character) is szKey through the keyboard's own mouse input.</summary>
        Friend Shared Sub Press(objKeyboard As OnScreenKeyboard, szKey As String)
            ' The keys live in the private m_arrKeys list. First throws when no key has the
            ' caption szKey, so a misspelt caption fails the test at once.
            Dim arrKeys = CType(GetType(OnScreenKeyboard).GetField("m_arrKeys", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(objKeyboard), ArrayList)
            Dim objKey = arrKeys.Cast(Of OnScreenKeyboard.cKey)().First(Function(k) k.szKeyText = szKey)
            Dim ptCentre As New Point(objKey.ButtonRect.X + objKey.ButtonRect.Width \ 2, objKey.ButtonRect.Y + objKey.ButtonRect.Height \ 2)
            Dim e As New MouseEventArgs(MouseButtons.Left, 1, ptCentre.X, ptCentre.Y, 0)
            ' Invoking the methods through Control's MethodInfo runs OnScreenKeyboard's overrides,
            ' in the order down then up, as a real click would.
            For Each szMethod In {"OnMouseDown", "OnMouseUp"}
                GetType(Control).GetMethod(szMethod, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(objKeyboard, New Object() {e})
            Next
        End Sub

        Private Sub Type(ParamArray arrKeys As String())
            For Each szKey In arrKeys
                Press(m_objKeyboard, szKey)
            Next
        End Sub

        <Fact>
        Public Sub KeysTypeAtTheCaretAndBackRemovesTheCharBeforeIt()
            m_txtEdit.Text = "ac"
            ' Worked trace: the caret sits between "a" and "c"; "b" makes "abc" and Space makes
            ' "ab c", leaving the caret at 3; Back removes the space before it, giving "abc" with
            ' the caret at 2.
            m_txtEdit.Select(1, 0)
            Type("b", "Space")
            Assert.Equal("ab c", m_txtEdit.Text)
            Type("Back")
            Assert.Equal("abc", m_txtEdit.Text)
            Assert.Equal(2, m_txtEdit.SelectionStart)
        End Sub

        <Theory>
        <InlineData(False, "Aa!1")>
        <InlineData(True, "Aa11")>
        Public Sub ShiftLastsOneKeyAndShiftsDigitsUnlessDontShiftNumbers(bDontShiftNumbers As Boolean, szExpected As String)
            m_objKeyboard.DontShiftNumbers = bDontShiftNumbers
            ' Shift applies to one key only: "A", then "a", then a shifted "1" typed as "!", then
            ' "1". With DontShiftNumbers the shifted digit stays "1", giving "Aa11".
            Type("Shift", "a", "a", "Shift", "1", "1")
            Assert.Equal(szExpected, m_txtEdit.Text)
        End Sub

        <Fact>
        Public Sub CapsLockStaysOnAndShiftTurnsItBackForOneLetter()
            ' Caps gives "AB"; Shift with Caps on types a lower-case "c" and is then used up, so
            ' "1" stays a digit; Caps again turns the lock off, so "d" is lower case and CapsLock
            ' ends False.
            Type("Caps", "a", "b", "Shift", "c", "1", "Caps", "d")
            Assert.Equal("ABc1d", m_txtEdit.Text)
            Assert.False(m_objKeyboard.CapsLock)
        End Sub

        <Fact>
        Public Sub MaxCharsStopsTypingButLetsASelectionBeReplaced()
            m_objKeyboard.MaxChars = 2
            ' The third character is refused once the text holds 2.
            Type("a", "b", "c")
            Assert.Equal("ab", m_txtEdit.Text)
            ' Selecting one character lets "x" replace it, even though the text is already at the
            ' limit.
            m_txtEdit.Select(0, 1)
            Type("x")
            Assert.Equal("xb", m_txtEdit.Text)
        End Sub

        <Fact>
        Public Sub AddEuroGivesAEuroKey()
            m_objKeyboard.AddEuro()
            ' The "1" typed after the euro sign is removed by Back, so only the euro sign remains.
            Type("€", "1", "Back")
            Assert.Equal("€", m_txtEdit.Text)
        End Sub

        <Fact>
        Public Sub ArrowPadMovesTheCaretOfTheTextBox()
            ' A second keyboard with the arrow-key layout drives the same text box; it sits at Top
            ' 250, below the main keyboard.
            Dim objPad As New OnScreenKeyboard With {.ArrowKeys = True, .Top = 250, .Size = New Size(170, 108), .BeepDisabled = True, .FocusControl = m_txtEdit}
            m_frmHost.Controls.Add(objPad)
            ' Multiline lets Up and Down move the caret between the two lines.
            m_txtEdit.Multiline = True
            m_txtEdit.Height = 60
            m_txtEdit.Text = "abc" & vbCrLf & "de"
            ' The caret starts at the very end, index 7, after "de".
            m_txtEdit.Select(m_txtEdit.TextLength, 0)
            Press(objPad, ChrW(&H2190))         ' left: d|e
            Press(objPad, ChrW(&H2191))         ' up:   a|bc
            Type("x")
            Press(objPad, "End")
            Type("y")
            Press(objPad, "Home")
            Type("z")
            ' After "z" the caret sits just after it on line one, so Down lands after "d", Right
            ' moves past "e", and "w" is appended, giving "dew".
            Press(objPad, ChrW(&H2193))         ' down: |de
            Press(objPad, ChrW(&H2192))
            Type("w")
            Assert.Equal("zaxbcy" & vbCrLf & "dew", m_txtEdit.Text)
        End Sub

        <Theory>
        <InlineData(False, "OnButton Enter OnButtonEnter AfterOnButton", "")>
        <InlineData(True, "OnButton Enter AfterOnButton", vbCrLf)>
        Public Sub EnterRaisesOnButtonEnterUnlessMultiLine(bMultiLine As Boolean, szEvents As String, szText As String)
            Dim arrSeen As New List(Of String)
            ' Both the keyboard and the text box switch mode together. In single-line mode Enter
            ' raises OnButtonEnter between OnButton and AfterOnButton and types nothing; in
            ' multi-line mode that event is skipped and a line break is typed.
            m_objKeyboard.MultiLine = bMultiLine
            m_txtEdit.Multiline = bMultiLine
            AddHandler m_objKeyboard.OnButton, Sub(s, e) arrSeen.Add("OnButton " & e.ButtonText)
            AddHandler m_objKeyboard.OnButtonEnter, Sub(s, e) arrSeen.Add("OnButtonEnter")
            AddHandler m_objKeyboard.AfterOnButton, Sub(s, e) arrSeen.Add("AfterOnButton")
            Type("Enter")
            Assert.Equal(szEvents, String.Join(" ", arrSeen))
            Assert.Equal(szText, m_txtEdit.Text)
        End Sub

        <Fact>
        Public Sub UserKeyIsHiddenUntilItHasACaptionAndTypesNothing()
            Dim arrSeen As New List(Of OnScreenKeyboard.OnButtonEventArgs)
            AddHandler m_objKeyboard.OnButton, Sub(s, e) arrSeen.Add(e)
            ' A user key with no caption is found by the empty text, and pressing it raises no
            ' OnButton.
            Type("")
            Assert.Empty(arrSeen)
            m_objKeyboard.UserKey1 = "Messages"
            Type("Messages")
            ' Key (7, 4) gets the caption "Done" and the user-key type, so both presses are
            ' reported as user keys and neither types text.
            m_objKeyboard.InitKey(7, 4, "Done", OnScreenKeyboard.eKeyTypes.eUserKey1)
            Type("Done")
            Assert.Equal({"Messages", "Done"}, arrSeen.Select(Function(e) e.ButtonText))
            Assert.True(arrSeen.All(Function(e) e.ButtonKey.IsUserKey))
            Assert.Equal("", m_txtEdit.Text)
        End Sub

        ''' <summary>A list like RoundedListview: searches on OnKeyPress, scrolls on ProcessCmdKey.</summary>
        Private Class KeyList
            Inherits Control
            ''' <summary>
            ''' Records what reaches the control by each route, so the test can tell which path a
            ''' key took.
            ''' </summary>
            Public szSeen As String = ""
            Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
                MyBase.OnKeyPress(e)
                ' Back-space arrives at OnKeyPress as character 8.
                szSeen &= If(e.KeyChar = ChrW(8), "<back>", e.KeyChar.ToString())
                e.Handled = True
            End Sub
            Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
                ' The down arrow is expected through ProcessCmdKey rather than OnKeyPress.
                If keyData = Keys.Down Then szSeen &= "<down>" : Return True
                Return MyBase.ProcessCmdKey(msg, keyData)
            End Function
        End Class

        <Fact>
        Public Sub AnotherControlGetsTheKeysThroughItsOwnKeyHandling()
            Dim objList As New KeyList With {.Top = 250}
            m_frmHost.Controls.Add(objList)
            ' With FocusControl cleared, the main keyboard must send its keys to the window handle
            ' in FocusHandle.
            m_objKeyboard.FocusControl = Nothing
            m_objKeyboard.FocusHandle = objList.Handle
            ' The arrow keyboard is never added to the form; its FocusControl points straight at
            ' the list.
            Dim objPad As New OnScreenKeyboard With {.ArrowKeys = True, .Size = New Size(170, 108), .BeepDisabled = True, .FocusControl = objList}
            Type("Shift", "b", "Back")
            Press(objPad, ChrW(&H2193))
            ' Shift with "b" arrives as "B", Back as "<back>" and the arrow as "<down>", while the
            ' text box stays empty.
            Assert.Equal("B<back><down>", objList.szSeen)
            Assert.Equal("", m_txtEdit.Text)
        End Sub
    End Class

    ''' <summary>frmPopupKeyboard: the keyboard dialog that edits a TextBox and copies the text back on OK.</summary>
    Public Class PopupKeyboardTests

        Private Shared Function NewPopup(txtTarget As TextBox) As frmPopupKeyboard
            Return New frmPopupKeyboard(txtTarget, Color.Navy, Color.Blue, Color.LightGray, Color.White, fsButton.Themes.SoftTouch,
                                        True, 0, False, "Name", Color.Black, frmPopupKeyboard.enumLookAndFeel.eStandard)
        End Function

        Private Shared Function Keyboard(frm As Form) As OnScreenKeyboard
            ' Looks up the keyboard by its control name; the lookup gives Nothing if no child has
            ' that name.
            Return CType(frm.Controls("InputKeyboard1"), OnScreenKeyboard)
        End Function

        ''' <summary>A left click as the window gets it: button down, then up (which makes the Click).</summary>
        Private Shared Sub Click(ctl As Control)
            ' The Windows mouse message packs the point as y in the high word and x in the low
            ' word, so this is client point (10, 10).
            Dim lParam As New IntPtr((10 << 16) Or 10)
            ' &H201 and &H202 are the standard left button down and up messages, and wParam 1
            ' marks the left button as held. OnMessage delivers each message straight away,
            ' without going through the message queue.
            ctl.WindowTarget.OnMessage(Message.Create(ctl.Handle, &H201, New IntPtr(1), lParam))
            ctl.WindowTarget.OnMessage(Message.Create(ctl.Handle, &H202, IntPtr.Zero, lParam))
        End Sub

        ''' <summary>ShowDialog, ended with Abort after 10 s should the dialog not close itself.</summary>
        Private Shared Sub ShowGuarded(frm As frmPopupKeyboard, Optional frmOwner As Form = Nothing)
            ' A forms Timer ticks on the UI thread inside the modal loop, so after 10 seconds it
            ' can close a stuck dialog with Abort and the asserts then fail instead of the run
            ' hanging.
            Using tmrGuard As New Timer With {.Interval = 10000}
                AddHandler tmrGuard.Tick, Sub() frm.DialogResult = DialogResult.Abort
                tmrGuard.Start()
                If frmOwner Is Nothing Then frm.ShowDialog() Else frm.ShowDialog(frmOwner)
            End Using
        End Sub

        <Fact>
        Public Sub EnterClosesWithOkAndGivesTheTextToTheControl()
            Using txtTarget As New TextBox With {.Text = "old"}, frm = NewPopup(txtTarget)
                ' ShowDialog blocks, so the keys are pressed from Shown. The dialog's text is
                ' cleared first so that Shift, "o" and "k" give exactly "Ok".
                AddHandler frm.Shown, Sub()
                                          frm.Text = ""
                                          For Each szKey In {"Shift", "o", "k", "Enter"}
                                              OnScreenKeyboardTests.Press(Keyboard(frm), szKey)
                                          Next
                                      End Sub
                ShowGuarded(frm)
                Assert.Equal(DialogResult.OK, frm.DialogResult)
                Assert.Equal("Ok", txtTarget.Text)
            End Using
        End Sub

        <Fact>
        Public Sub ExitButtonClosesWithCancelAndLeavesTheControl()
            Using txtTarget As New TextBox With {.Text = "old"}, frm = NewPopup(txtTarget)
                AddHandler frm.Shown, Sub()
                                          ' The typed "x" must be thrown away when the dialog is
                                          ' left through btnExit.
                                          OnScreenKeyboardTests.Press(Keyboard(frm), "x")
                                          Click(frm.Controls("btnExit"))
                                      End Sub
                ShowGuarded(frm)
                Assert.Equal(DialogResult.Cancel, frm.DialogResult)
                Assert.Equal("old", txtTarget.Text)
            End Using
        End Sub

        <Fact>
        Public Sub OpenFromBottomWithAnOwnerSlidesUpAndTakesTheKeys()
            Using frmOwner As New Form, txtTarget As New TextBox, frm = NewPopup(txtTarget), tmrKeys As New Timer With {.Interval = 50}
                frm.SlideMode = frmPopupKeyboard.eSlideMode.eOpenFromBottom
                ' Enter once the dialog has slid up to the bottom of the screen, or after a second: the
                ' slide thread starts before the window exists, and its steps can be lost then.
                Dim iTicks As Integer = 0
                AddHandler tmrKeys.Tick, Sub()
                                             iTicks += 1
                                             ' A bottom edge still more than 4 pixels past the
                                             ' screen means the slide is unfinished. After 20
                                             ' ticks of 50 ms, about a second, the keys go in
                                             ' anyway.
                                             If frm.Bottom > Screen.PrimaryScreen.Bounds.Height + 4 AndAlso iTicks < 20 Then Return
                                             tmrKeys.Stop()
                                             OnScreenKeyboardTests.Press(Keyboard(frm), "a")
                                             OnScreenKeyboardTests.Press(Keyboard(frm), "Enter")
                                         End Sub
                frmOwner.Show()
                ' The timer starts from Shown, once the modal loop that runs its ticks is active.
                AddHandler frm.Shown, Sub() tmrKeys.Start()
                ShowGuarded(frm, frmOwner)
                Assert.Equal("a", txtTarget.Text)
            End Using
        End Sub

        <Fact>
        Public Sub UserKeyOffersTheMessagesAndThePickedOneClosesWithOk()
            Using txtTarget As New TextBox, frm = NewPopup(txtTarget), tmrPick As New Timer With {.Interval = 200}
                ' The messages are listed in this order, so row index 1 is "Call back".
                frm.AddMessage("Table ready")
                frm.AddMessage("Call back")
                Dim szTitle As String = Nothing
                ' The message list is a modal frmSelectItem: pick its second row and press its OK.
                AddHandler tmrPick.Tick, Sub()
                                             ' Pressing Messages opens the list modally and does
                                             ' not return, so this 200 ms poll runs inside the
                                             ' list's loop; FirstOrDefault gives Nothing until the
                                             ' list exists.
                                             Dim frmSelect = Application.OpenForms.OfType(Of frmSelectItem)().FirstOrDefault()
                                             If frmSelect Is Nothing Then Return
                                             tmrPick.Stop()
                                             szTitle = frmSelect.Title
                                             CType(frmSelect.Controls("RoundedListview1"), RoundedListview).SelectedIndex = 1
                                             frmSelect.CloseForm(DialogResult.OK)
                                         End Sub
                AddHandler frm.Shown, Sub()
                                          ' The timer is started before the press because the
                                          ' press returns only after the list closes.
                                          tmrPick.Start()
                                          OnScreenKeyboardTests.Press(Keyboard(frm), "Messages")
                                      End Sub
                ShowGuarded(frm)
                Assert.Equal("Select Message", szTitle)
                Assert.Equal(DialogResult.OK, frm.DialogResult)
                ' The picked message becomes both the dialog's text and the target's text.
                Assert.Equal("Call back", frm.Text)
                Assert.Equal("Call back", txtTarget.Text)
            End Using
        End Sub
    End Class

    ''' <summary>frmPopupKeyboardV2: the keyboard that slides up under the first form and types into an InputBox.</summary>
    Public Class PopupKeyboardV2Tests

        ''' <summary>
        ''' Pumps messages every 10 ms until fnDone is true or 10 seconds pass, and returns either
        ''' way; callers assert the outcome themselves.
        ''' </summary>
        Private Shared Sub PumpUntil(fnDone As Func(Of Boolean))
            Dim dtEnd As Date = Now.AddSeconds(10)
            While Not fnDone() AndAlso Now < dtEnd
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
        End Sub

        ''' <summary>Shows the keyboard for objInput and waits until it has slid up (in steps of 4) to the bottom of the host form.</summary>
        Private Shared Function ShownOver(frmHost As Form, objInput As InputBox) As frmPopupKeyboardV2
            Dim frm As New frmPopupKeyboardV2(objInput, Color.Navy, Color.Blue, Color.LightGray, Color.White, fsButton.Themes.SoftTouch,
                                              True, 0, False, "", Color.Black, frmPopupKeyboardV2.enumLookAndFeel.eStandard)
            frm.AddMessage("Table ready")
            ' The code that follows relies on ShowDialog returning while the keyboard stays open,
            ' since it goes on to pump messages and press keys.
            frm.ShowDialog()
            ' The slide has settled when Top is within one 4 pixel step of sitting flush with the
            ' host's bottom edge.
            PumpUntil(Function() frm.Top <= frmHost.Bottom - frm.Height + 4)
            Return frm
        End Function

        <Fact>
        Public Sub KeysGoAfterTheInputBoxTextAndEnterEndsWithOnDialogClose()
            Using frmHost As New Form With {.ClientSize = New Size(800, 400)}, objInput As New InputBox
                frmHost.Controls.Add(objInput)
                frmHost.Show()
                objInput.TextControl.Text = "Tbl "
                Using frm = ShownOver(frmHost, objInput)
                    Dim bClosed As Boolean = False
                    AddHandler frm.OnDialogClose, Sub() bClosed = True
                    Dim objKeyboard = CType(frm.Controls("InputKeyboard1"), OnScreenKeyboard)
                    ' "c" is removed by Back, then "d" and "e" follow the text already in the
                    ' InputBox, giving "Tbl de".
                    For Each szKey In {"c", "Back", "d", "e"}
                        OnScreenKeyboardTests.Press(objKeyboard, szKey)
                    Next
                    Assert.Equal("Tbl de", objInput.TextControl.Text)
                    OnScreenKeyboardTests.Press(objKeyboard, "Enter")
                    PumpUntil(Function() bClosed)
                    Assert.True(bClosed)
                    Assert.Equal(DialogResult.OK, frm.DialogResult)
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub TheKeyboardLinesUpWithAMovedHostAndEnterTwiceClosesItOnce()
            ' The host is placed at (100, 50), so the left-edge check proves the keyboard follows
            ' the host's position.
            Using frmHost As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Point(100, 50), .ClientSize = New Size(800, 400)}, objInput As New InputBox
                frmHost.Controls.Add(objInput)
                frmHost.Show()
                Using frm = ShownOver(frmHost, objInput)
                    Assert.Equal(frmHost.Left, frm.Left)
                    Dim iClosed As Integer = 0
                    AddHandler frm.OnDialogClose, Sub() iClosed += 1
                    Dim objKeyboard = CType(frm.Controls("InputKeyboard1"), OnScreenKeyboard)
                    OnScreenKeyboardTests.Press(objKeyboard, "Enter")
                    ' Enter is pressed twice; OnDialogClose must still be counted only once.
                    OnScreenKeyboardTests.Press(objKeyboard, "Enter")
                    PumpUntil(Function() iClosed > 0)
                    ' After the first close, messages are pumped for another 500 ms so that a late
                    ' second raise would be counted.
                    Dim dtEnd As Date = Now.AddMilliseconds(500)
                    PumpUntil(Function() Now > dtEnd)
                    Assert.Equal(1, iClosed)
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub APickedMessageGoesIntoTheInputBox()
            Using frmHost As New Form With {.ClientSize = New Size(800, 400)}, objInput As New InputBox, tmrPick As New Timer With {.Interval = 200}
                frmHost.Controls.Add(objInput)
                frmHost.Show()
                Using frm = ShownOver(frmHost, objInput)
                    ' The message list is a modal frmSelectItem: pick its row and press its OK.
                    AddHandler tmrPick.Tick, Sub()
                                                 Dim frmSelect = Application.OpenForms.OfType(Of frmSelectItem)().FirstOrDefault()
                                                 If frmSelect Is Nothing Then Return
                                                 tmrPick.Stop()
                                                 ' Row 0 is "Table ready", the only message added by
                                                 ' ShownOver.
                                                 CType(frmSelect.Controls("RoundedListview1"), RoundedListview).SelectedIndex = 0
                                                 frmSelect.CloseForm(DialogResult.OK)
                                             End Sub
                    ' The timer is started before the press, because Press waits inside the modal
                    ' list until the timer closes it.
                    tmrPick.Start()
                    OnScreenKeyboardTests.Press(CType(frm.Controls("InputKeyboard1"), OnScreenKeyboard), "Messages")
                    Assert.Equal("Table ready", objInput.TextControl.Text)
                End Using
            End Using
        End Sub
    End Class
End Namespace
