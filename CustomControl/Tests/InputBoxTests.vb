Imports System.Reflection
Imports CustomControl
Imports Xunit

Namespace Tests
    ''' <summary>
    ''' InputBox driven through its own handlers: the pop-up button, and the keys typed into its text box.
    ''' </summary>
    Public Class InputBoxTests
        Private Const NonPublic As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

        ''' <summary>
        ''' The handler is looked up by name among the private instance methods and called with the
        ''' box as sender, as if its event had fired. A name that no longer matches makes GetMethod
        ''' return Nothing and the test fails at Invoke.
        ''' </summary>
        Private Shared Sub CallHandler(ByVal box As InputBox, ByVal szName As String, ByVal e As EventArgs)
            GetType(InputBox).GetMethod(szName, NonPublic).Invoke(box, New Object() {box, e})
        End Sub

        ''' <summary>
        ''' Presses the pop-up button. While the modal frmPopupKeypad is open, a timer types szKeys
        ''' (standard layout, see KeypadTests.StandardKeyAt) on its pad; a pad left open is closed.
        ''' </summary>
        Private Shared Sub PopUpAndType(ByVal box As InputBox, ByVal szKeys As String)
            ' Counts every tick, including those before the keypad form exists. Together with the
            ' 250 ms interval this bounds how long a pad may stay open.
            Dim iTicks As Integer = 0
            ' The timer is started before btnTrigger_Click because the click only returns once the
            ' modal pad has closed. The modal loop still dispatches Tick, so the typing happens
            ' from inside that call.
            Using tmr As New Timer() With {.Interval = 250}
                AddHandler tmr.Tick,
                    Sub()
                        iTicks += 1
                        Dim frm As frmPopupKeypad = Application.OpenForms.OfType(Of frmPopupKeypad)().FirstOrDefault()
                        If frm Is Nothing Then Return
                        ' From the 41st tick on, about ten seconds in, a pad that is still open is
                        ' closed with Abort so the test cannot hang. Keys that leave the pad open
                        ' are typed again on every tick until then.
                        If iTicks > 40 Then
                            frm.DialogResult = DialogResult.Abort
                            Return
                        End If
                        ' The timer is paused while the keys are pressed, so no tick can run in
                        ' the middle of a sequence.
                        tmr.Stop()
                        Dim pad As Keypad = frm.Controls.OfType(Of Keypad)().Single()
                        For Each c As Char In szKeys
                            ' Each character is turned into a column and row of the standard
                            ' layout, and that key is pressed at the centre of its m_rect. For
                            ' example, a rectangle at (0, 0) of 60 x 40 is pressed at (30, 20).
                            Dim p As Point = KeypadTests.StandardKeyAt(c)
                            Dim r As Rectangle = pad(p.X, p.Y).m_rect
                            Dim e As New MouseEventArgs(MouseButtons.Left, 1, r.X + r.Width \ 2, r.Y + r.Height \ 2, 0)
                            ' The protected mouse handlers are invoked directly, down and then up
                            ' at the same point, which is the pad's own tap.
                            GetType(Control).GetMethod("OnMouseDown", NonPublic).Invoke(pad, New Object() {e})
                            GetType(Control).GetMethod("OnMouseUp", NonPublic).Invoke(pad, New Object() {e})
                        Next
                        tmr.Start()
                    End Sub
                tmr.Start()
                ' This call returns only after the pad has closed, whether by the typed keys or by
                ' the Abort. The Using block then disposes the timer.
                CallHandler(box, "btnTrigger_Click", EventArgs.Empty)
            End Using
        End Sub

        Private Shared Function NumericBox(ByVal iDp As Integer, ByVal szText As String) As InputBox
            ' DecimalPlaces is set before Text is assigned, so the starting text is already shaped
            ' by it, as IntegerFieldCutsTheTextAtThePoint shows.
            Dim box As New InputBox() With {.PopupType = InputBox.MaskOptions.eNumeric, .DecimalPlaces = iDp, .BeepDisabled = True}
            box.Text = szText
            Return box
        End Function

        <Fact>
        Public Sub NumericPopupWritesTheFormattedEntryAndRaisesOnPopUpOK()
            Using box As InputBox = NumericBox(2, "1.00")
                Dim arrRaised As New List(Of String)
                AddHandler box.OnPopUpOK, Sub(s, e) arrRaised.Add(e.DataString)
                ' The keys 3, ., 4 are typed and E finishes the entry. With two decimal places,
                ' 3.4 comes back as 3.40, both in Text and in the single OnPopUpOK.
                PopUpAndType(box, "3.4E")
                Assert.Equal("3.40", box.Text)
                Assert.Equal(New String() {"3.40"}, arrRaised.ToArray())
            End Using
        End Sub

        ''' <summary>
        ''' Row one enters 7 and keeps it. In row two the OnPopUpOK handler sets Cancel, so 5 stays.
        ''' In row three X leaves the pad, and 5 stays even though the handler does not cancel.
        ''' </summary>
        <Theory>
        <InlineData("7E", False, "7")>
        <InlineData("7E", True, "5")>
        <InlineData("7X", False, "5")>
        Public Sub NumericPopupCancelledKeepsTheText(ByVal szKeys As String, ByVal bCancelInHandler As Boolean, ByVal szExpected As String)
            Using box As InputBox = NumericBox(0, "5")
                AddHandler box.OnPopUpOK, Sub(s, e) e.Cancel = bCancelInHandler
                PopUpAndType(box, szKeys)
                Assert.Equal(szExpected, box.Text)
            End Using
        End Sub

        ''' <summary>
        ''' A numeric field takes digits, '-', '.' and back-space; an integer field refuses the point.
        ''' </summary>
        <Theory>
        <InlineData(2, "5"c, False)>
        <InlineData(2, "."c, False)>
        <InlineData(2, "a"c, True)>
        <InlineData(0, "."c, True)>
        <InlineData(0, ChrW(8), False)>
        Public Sub NumericFieldFiltersTheKeysTyped(ByVal iDp As Integer, ByVal cKey As Char, ByVal bRefused As Boolean)
            Using box As InputBox = NumericBox(iDp, "")
                Dim e As New KeyPressEventArgs(cKey)
                CallHandler(box, "txtEdit_KeyPress", e)
                ' Handled True is how the key handler refuses a character. A backspace is accepted
                ' even with zero decimal places.
                Assert.Equal(bRefused, e.Handled)
            End Using
        End Sub

        ''' <summary>A card or key reader filter on a numeric field keeps the field's block of a letter.</summary>
        <Theory>
        <InlineData(False, "a"c)>
        <InlineData(True, "A"c)>
        Public Sub NumericFieldWithAReaderFilterStillRefusesLetters(ByVal bDallas As Boolean, ByVal cKey As Char)
            Using box As InputBox = NumericBox(2, "")
                ' Each row turns exactly one of the two reader filters on: the swipe card filter
                ' with 'a', the Dallas filter with 'A'.
                box.SwipeCardFilterEnabled = Not bDallas
                box.DallasFilterEnabled = bDallas
                Dim e As New KeyPressEventArgs(cKey)
                CallHandler(box, "txtEdit_KeyPress", e)
                Assert.True(e.Handled)
            End Using
        End Sub

        <Fact>
        Public Sub IntegerFieldCutsTheTextAtThePoint()
            Using box As InputBox = NumericBox(0, "12.75")
                ' With zero decimal places the fraction is cut off rather than rounded, so 12.75
                ' becomes 12 and not 13.
                Assert.Equal("12", box.Text)
            End Using
        End Sub
    End Class
End Namespace
