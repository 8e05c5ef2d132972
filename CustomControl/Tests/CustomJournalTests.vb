Imports CustomControl
Imports Xunit

Namespace Tests
    ''' <summary>
    ''' CustomJournal as a till uses it: lines added, consolidated, inserted, removed and error
    ''' corrected, the subtotal strip, the header, selection by tap, the click events, the scroll
    ''' keys with their held repeat, the user keys and the transaction keys; and frmRearScreen, which
    ''' mirrors a till's journal or shows two LCD lines.
    ''' </summary>
    Public Class CustomJournalTests

        ''' <summary>Reaches the control's mouse input the way the window would.</summary>
        Private Class TestJournal
            Inherits CustomJournal
            ''' <summary>
            ''' OnMouseDown is protected, so only a subclass can call it; this passes a left press
            ''' with a click count of one at the given client point, as a real press would arrive.
            ''' </summary>
            Public Sub Down(x As Integer, y As Integer)
                OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
            End Sub
            Public Sub Up(x As Integer, y As Integer)
                OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
            End Sub
            ''' <summary>
            ''' The move reports the left button as still held with a click count of zero, so the
            ''' control sees a drag from the earlier press rather than a hover.
            ''' </summary>
            Public Sub MoveTo(x As Integer, y As Integer)
                OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, x, y, 0))
            End Sub
            ''' <summary>
            ''' Press and release land on the same point, so the control sees the release over the
            ''' line or key it was pressed on, which the click tests depend on.
            ''' </summary>
            Public Sub Tap(x As Integer, y As Integer)
                Down(x, y)
                Up(x, y)
            End Sub
            ''' <summary>
            ''' The double click is raised while the button is still down, before the release. The
            ''' double-tap test then checks that this release does not also count as a press on the
            ''' area below the lines.
            ''' </summary>
            Public Sub DoubleTap(x As Integer, y As Integer)
                Down(x, y)
                OnDoubleClick(EventArgs.Empty)
                Up(x, y)
            End Sub
        End Class

        ''' <summary>
        ''' Builds a plain PLU journal line in which only the description and the condiment flag
        ''' vary; every other constructor argument is fixed, with "$" as the currency and the
        ''' current time as the timestamp. The multi-select test relies on a condiment line added
        ''' straight after a line being treated as belonging to it.
        ''' </summary>
        Private Shared Function Line(szDesc As String, Optional bCondiment As Boolean = False) As CustomJournal.CJournalItem
            Return New CustomJournal.CJournalItem(CustomJournal.CJournalItem.eJournalLineType.eJournalLine, String.Empty, 0, -1, -1, szDesc,
                CustomJournal.eLineTypes.ePLU, 0, bCondiment, "$", False, 0, False, False, False, String.Empty, False, 0, False, Now, False, String.Empty)
        End Function

        ''' <summary>A journal 300 x 400 on a shown form, header 40 high.</summary>
        Private Shared Function Host(j As TestJournal) As Form
            ' The client area is exactly the journal's 300 x 400 bounds, so the pixel rectangles
            ' used below map directly onto the journal's own coordinates.
            Dim f As New Form() With {.ClientSize = New Size(300, 400), .StartPosition = FormStartPosition.Manual}
            j.Bounds = New Rectangle(0, 0, 300, 400)
            f.Controls.Add(j)
            ' The form is shown before the header height is set. Every rectangle that checks the
            ' header (y 0 to 40) or the strip below it assumes a header 40 high.
            f.Show()
            j.HeaderSize = 40
            Return f
        End Function

        ''' <summary>Paints the journal (which also lays its lines and keys out).</summary>
        Private Shared Function Shot(j As CustomJournal) As Bitmap
            ' The bitmap is the control's own size, so control coordinates and bitmap coordinates
            ' match. Line positions (XPos, YPos, Height) are meaningful only after a paint, which
            ' is why the tests take and discard a shot before reading them.
            Dim bmp As New Bitmap(j.Width, j.Height)
            j.DrawToBitmap(bmp, New Rectangle(0, 0, j.Width, j.Height))
            Return bmp
        End Function

        ''' <summary>
        ''' Colours are compared through ToArgb because Color equality also compares how the colour
        ''' was named, so Color.Red would not equal an identical pixel read back from the bitmap. A
        ''' rectangle that is entirely colour c gives Width x Height.
        ''' </summary>
        Private Shared Function CountColour(bmp As Bitmap, r As Rectangle, c As Color) As Integer
            Dim n As Integer = 0
            For x As Integer = r.Left To r.Right - 1
                For y As Integer = r.Top To r.Bottom - 1
                    If bmp.GetPixel(x, y).ToArgb() = c.ToArgb() Then n += 1
                Next
            Next
            Return n
        End Function

        ''' <summary>
        ''' Returns False at the first pixel that differs; an empty rectangle gives True. Both
        ''' bitmaps must cover r, or GetPixel throws.
        ''' </summary>
        Private Shared Function SameArea(a As Bitmap, b As Bitmap, r As Rectangle) As Boolean
            For x As Integer = r.Left To r.Right - 1
                For y As Integer = r.Top To r.Bottom - 1
                    If a.GetPixel(x, y).ToArgb() <> b.GetPixel(x, y).ToArgb() Then Return False
                Next
            Next
            Return True
        End Function

        ''' <summary>
        ''' The row's position comes from the item's XPos, YPos and Height, so it is valid only
        ''' after the journal has been painted with the item in view.
        ''' </summary>
        Private Shared Function RowOf(item As CustomJournal.CJournalItem) As Rectangle
            Return New Rectangle(item.XPos + 1, item.YPos, 250, item.Height)
        End Function

        '---------------------------------------------------------------- lines

        <Fact>
        Public Sub AddItemConsolidatesTheSameItemAtTheSamePriceIntoOneLine()
            ' The last argument asks for consolidation, and the value passed is the line total.
            ' Traced: k1 Burger 1 for 5 and k2 Burger 2 for 10 share a unit price of 5, giving one
            ' line with qty 3 and value 15. k3 at 6 starts a second Burger line. k4 is a Chips
            ' line. k5 refuses consolidation and stands alone. The eight coffees merge into one
            ' line, making 5 lines in all.
            Using j As New TestJournal()
                j.AddItem(Line("Burger"), "k1", 1, 5.0, False, False, True, True)
                j.AddItem(Line("Burger"), "k2", 2, 10.0, False, False, True, True)
                j.AddItem(Line("Burger"), "k3", 1, 6.0, False, False, True, True)   ' another price
                j.AddItem(Line("Chips"), "k4", 1, 2.0, False, False, True, True)
                j.AddItem(Line("Chips"), "k5", 1, 2.0, False, False, True, False)   ' not consolidated
                For i = 1 To 8
                    j.AddItem(Line("Coffee"), "c" & i, 1, 0.7, False, False, True, True)
                Next
                Assert.Equal(5, j.Items.Count)
                ' Index 4 is the coffee line, which holds all eight single adds at 0.7 each.
                Assert.Equal(8, CType(j.Items(4), CustomJournal.CJournalItem).TotalQty)
                Dim first = CType(j.Items(0), CustomJournal.CJournalItem)
                Assert.Equal(3, first.TotalQty)
                Assert.Equal(15.0, first.TotalVal)
                ' A merged line keeps the keys of every add folded into it, so k2 still finds the
                ' first Burger line.
                Assert.True(first.HasKey("k2"))
                ' k5 was not merged into k4's identical Chips line; it sits at index 3 on its own.
                Assert.Same(j.GetItem("k5"), j.Items(3))
            End Using
        End Sub

        <Fact>
        Public Sub InsertItemAfterPutsTheLineAfterTheKeyedLineOrAtTheEnd()
            Using j As New TestJournal()
                j.AddItem(Line("A"), "a", 1, 1, False, False, False, False)
                j.AddItem(Line("B"), "b", 1, 1, False, False, False, False)
                ' The line goes straight after the keyed line, so C lands between A and B.
                j.InsertItemAfter(Line("C"), "a", "c", 1, 1, False, False, False)
                ' No line has the key "nokey", so D goes to the end, giving the order ACBD.
                j.InsertItemAfter(Line("D"), "nokey", "d", 1, 1, False, False, False)
                Dim order = String.Join("", j.Items.Cast(Of CustomJournal.CJournalItem)().Select(Function(i) i.Description))
                Assert.Equal("ACBD", order)
            End Using
        End Sub

        <Fact>
        Public Sub RemoveItemTakesTheKeyedLineOut()
            Using j As New TestJournal()
                j.AddItem(Line("A"), "a", 1, 1, False, False, False, False)
                j.AddItem(Line("B"), "b", 1, 1, False, False, False, False)
                ' After removal the key no longer resolves (GetItem gives Nothing), and the other
                ' line's key is unaffected.
                j.RemoveItem("a")
                Assert.Equal(1, j.Items.Count)
                Assert.Null(j.GetItem("a"))
                Assert.NotNull(j.GetItem("b"))
            End Using
        End Sub

        <Fact>
        Public Sub AnErrorCorrectedLineIsStruckThroughInRed()
            Using j As New TestJournal(), f = Host(j)
                j.AddItem(Line("Burger"), "a", 1, 5, False, False, False, False)
                j.AddItem(Line("Chips"), "b", 1, 2, False, False, False, False)
                ' This first paint lays the two lines out so that their row rectangles can be
                ' read.
                Using Shot(j)
                End Using
                Dim a = CType(j.Items(0), CustomJournal.CJournalItem)
                Dim b = CType(j.Items(1), CustomJournal.CJournalItem)
                ' Only line "a" is marked. Its row must then show over 50 red pixels, while line
                ' "b" shows none, so the strike-through stays within one line.
                j.SetErrorCorrect("a", True)
                Using bmp = Shot(j)
                    Assert.True(CountColour(bmp, RowOf(a), Color.Red) > 50, "corrected line struck")
                    Assert.Equal(0, CountColour(bmp, RowOf(b), Color.Red))
                End Using
            End Using
        End Sub

        '---------------------------------------------------------------- subtotal

        ''' <summary>The strip at the bottom: the subtotal right, CHANGE/SHORT or the alternate total left.</summary>
        <Fact>
        Public Sub TheSubtotalShowsAsTotalChangeOrShort()
            Using j As New TestJournal(), f = Host(j)
                j.SubTotalCurrencyString = "$"
                j.ChangeCurrencySymbol = "$"
                ' Both areas lie in the bottom strip (y 362 to 398) and start to the right of x
                ' 60, where the key tests press the scroll keys. The right edges stop at 299 and
                ' 398 so GetPixel stays inside the 300 x 400 bitmap.
                Dim rLeft As New Rectangle(82, 362, 100, 36)
                Dim rRight As New Rectangle(200, 362, 99, 36)
                j.SubTotal = 0
                Using zero = Shot(j)
                    ' Each shot stays open in a nested Using so later states can be compared
                    ' against it.
                    j.SubTotal = 12.5
                    Using total = Shot(j)
                        Assert.False(SameArea(zero, total, rRight), "the subtotal is drawn")
                        Assert.True(SameArea(zero, total, rLeft), "nothing on the left")
                        ' Turning change on must alter only the left area, where the CHANGE
                        ' caption appears.
                        j.SubTotalAsChange = True
                        Using change = Shot(j)
                            Assert.False(SameArea(total, change, rLeft), "CHANGE")
                            ' Short media is turned on while change is still on. The next two
                            ' shots compare the left area with both flags set and with short media
                            ' alone.
                            j.SubTotalIsShortMedia = True
                            Using both = Shot(j)
                                j.SubTotalAsChange = False
                                Using shortOnly = Shot(j)
                                    ' SHORT wins over CHANGE.
                                    Assert.False(SameArea(change, both, rLeft))
                                    Assert.True(SameArea(shortOnly, both, rLeft))
                                End Using
                            End Using
                        End Using
                        ' Both flags are cleared before hiding the totals, so the hidden shot is
                        ' compared with a plain subtotal of 12.5.
                        j.SubTotalIsShortMedia = False
                        j.HideRunningTotals = True
                        Using hidden = Shot(j)
                            ' With running totals hidden, the right area must be entirely white:
                            ' 99 x 36 = 3564 pixels.
                            Assert.Equal(rRight.Width * rRight.Height, CountColour(hidden, rRight, Color.White))
                        End Using
                    End Using
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub TheAlternateSubtotalIsTheSubtotalAtTheExchangeRate()
            Using j As New TestJournal(), f = Host(j)
                Dim rLeft As New Rectangle(82, 362, 100, 36)
                j.AltSubTotalCurrencyString = "E"
                j.ShowAltSubTotal = True
                ' At a rate of 1 the alternate subtotal equals the subtotal, so the shots at 20
                ' and at 10 must differ in the left area.
                j.AltSubTotalExchRate = 1
                j.SubTotal = 20
                Using twenty = Shot(j)
                    j.SubTotal = 10
                    Using ten = Shot(j)
                        Assert.False(SameArea(twenty, ten, rLeft))
                        ' The rate set after the subtotal still applies: 10 x 2 shows as 20.
                        j.AltSubTotalExchRate = 2
                        Using doubled = Shot(j)
                            Assert.True(SameArea(twenty, doubled, rLeft))
                        End Using
                    End Using
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub TheHeaderShowsTheSeatBillCoversAndMessageTheHostSets()
            Using j As New TestJournal(), f = Host(j)
                ' The header font is fixed before the blank shot, so the later differences come
                ' only from the values set.
                j.HeaderFontSize = 9
                Using blank = Shot(j)
                    j.SeatNo = 2
                    j.BillNo = 3
                    j.Covers = 4
                    Using cols = Shot(j)
                        ' With a seat the header is four columns 75 wide: table, seat, bill, covers.
                        For x = 75 To 225 Step 75
                            Assert.False(SameArea(blank, cols, New Rectangle(x, 0, 75, 27)), "column at " & x)
                        Next
                        j.MessageText = "Closed"
                        Using msg = Shot(j)
                            ' The message must change the 40-high header both against the blank
                            ' header and against the header with columns.
                            Assert.False(SameArea(blank, msg, New Rectangle(0, 0, 300, 40)))
                            Assert.False(SameArea(cols, msg, New Rectangle(0, 0, 300, 40)))
                        End Using
                    End Using
                End Using
            End Using
        End Sub

        '---------------------------------------------------------------- selection and events

        <Fact>
        Public Sub ATapSelectsOneLineAndRaisesItemClicked()
            Using j As New TestJournal(), f = Host(j)
                For i = 1 To 3
                    ' No consolidation, so each of the three adds gives its own row.
                    j.AddItem(Line("Item " & i), "k" & i, 1, 1, False, False, False, False)
                Next
                Using Shot(j)
                End Using
                Dim clicked As CustomJournal.CJournalItem = Nothing
                ' The handler keeps the line reported by the click, so the line hit by the tap can
                ' be checked by identity.
                AddHandler j.OnJournalItemClicked, Sub(s, e) clicked = e.JournalItem
                Dim second = CType(j.Items(1), CustomJournal.CJournalItem)
                Dim third = CType(j.Items(2), CustomJournal.CJournalItem)
                ' Tapping two pixels below the line's top places the tap inside the second row.
                j.Tap(100, second.YPos + 2)
                Assert.Same(second, clicked)
                Using bmp = Shot(j)
                    Assert.True(CountColour(bmp, RowOf(second), Color.LightBlue) > 100, "selected line highlighted")
                    Assert.Equal(0, CountColour(bmp, RowOf(third), Color.LightBlue))
                End Using
                ' Outside multi-select mode, a tap on another line must move the highlight: the
                ' second row loses all light blue and the third gains it.
                j.Tap(100, third.YPos + 2)
                Using bmp = Shot(j)
                    Assert.Equal(0, CountColour(bmp, RowOf(second), Color.LightBlue))
                    Assert.True(CountColour(bmp, RowOf(third), Color.LightBlue) > 100)
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub AReleaseOffThePressedLineRaisesNoClick()
            Using j As New TestJournal(), f = Host(j)
                For i = 1 To 3
                    j.AddItem(Line("Item " & i), "k" & i, 1, 1, False, False, False, False)
                Next
                Using Shot(j)
                End Using
                Dim n As Integer = 0
                ' Both handlers share one counter, so any item click or area press during the
                ' slides below fails the check.
                AddHandler j.OnJournalItemClicked, Sub(s, e) n += 1
                AddHandler j.OnJournalAreaPressed, Sub(s, e) n += 1
                Dim y1 = CType(j.Items(0), CustomJournal.CJournalItem).YPos + 2
                Dim y3 = CType(j.Items(2), CustomJournal.CJournalItem).YPos + 2
                ' A scroll key pressed and let go over a line; a line pressed and let go over another.
                For Each yDown In {380, y3}
                    j.Down(20, yDown)
                    j.MoveTo(100, y1)
                    j.Up(100, y1)
                Next
                Assert.Equal(0, n)
            End Using
        End Sub

        <Fact>
        Public Sub MultiSelectTapsToggleSeveralLinesAndTheirCondiments()
            Using j As New TestJournal(), f = Host(j)
                j.MultiSelectMode = True
                ' Selecting a line also selects its condiments, so tapping "a" highlights "a1" as
                ' well.
                j.SelectionSelectsCondiments = True
                j.AddItem(Line("Burger"), "a", 1, 5, False, False, False, False)
                ' Passing True marks "Cheese" as a condiment; it is added straight after "a", and
                ' its key is a1.
                j.AddItem(Line("Cheese", True), "a1", 1, 0, False, False, False, False)
                j.AddItem(Line("Chips"), "b", 1, 2, False, False, False, False)
                Using Shot(j)
                End Using
                Dim a = CType(j.Items(0), CustomJournal.CJournalItem)
                Dim b = CType(j.Items(2), CustomJournal.CJournalItem)
                j.Tap(100, a.YPos + 2)
                ' In multi-select mode, a second tap adds "b" to the selection without clearing
                ' "a".
                j.Tap(100, b.YPos + 2)
                Assert.True(j.HiLighted("a"))
                Assert.True(j.HiLighted("a1"), "the condiment follows its line")
                Assert.True(j.HiLighted("b"))
                ' Tapping "a" again toggles it and its condiment off, and leaves "b" selected.
                j.Tap(100, a.YPos + 2)
                Assert.False(j.HiLighted("a"))
                Assert.False(j.HiLighted("a1"))
                Assert.True(j.HiLighted("b"))
            End Using
        End Sub

        <Fact>
        Public Sub ADoubleTapRaisesItemDoubleClickedAndATapBelowTheLinesAreaPressed()
            Using j As New TestJournal(), f = Host(j)
                j.AddItem(Line("Burger"), "a", 1, 5, False, False, False, False)
                Using Shot(j)
                End Using
                Dim a = CType(j.Items(0), CustomJournal.CJournalItem)
                Dim dbl As CustomJournal.CJournalItem = Nothing
                Dim area As Integer = 0
                ' Starting from a non-Nothing value proves that the area handler really set the
                ' item to Nothing.
                Dim areaItem As Object = "unset"
                AddHandler j.OnJournalItemDoubleClicked, Sub(s, e) dbl = e.JournalItem
                AddHandler j.OnJournalAreaPressed, Sub(s, e)
                                                       area += 1
                                                       areaItem = e.JournalItem
                                                   End Sub
                j.DoubleTap(100, a.YPos + 2)
                Assert.Same(a, dbl)
                ' The double tap must not be counted as a press on the area below the lines.
                Assert.Equal(0, area)
                ' y 300 is below the only line and above the bottom strip, so the press falls on
                ' the empty journal area, which reports no line.
                j.Tap(100, 300)
                Assert.Equal(1, area)
                Assert.Null(areaItem)
            End Using
        End Sub

        <Fact>
        Public Sub NoEventIsRaisedWhenRaisingEventsIsOff()
            Using j As New TestJournal(), f = Host(j)
                j.AddItem(Line("Burger"), "a", 1, 5, False, False, False, False)
                Using Shot(j)
                End Using
                Dim n As Integer = 0
                AddHandler j.OnJournalItemClicked, Sub(s, e) n += 1
                AddHandler j.OnJournalAreaPressed, Sub(s, e) n += 1
                ' With raising events off, neither the tap on the line nor the tap on the empty
                ' area reaches either handler.
                j.EnableRaisingEvents = False
                j.Tap(100, CType(j.Items(0), CustomJournal.CJournalItem).YPos + 2)
                j.Tap(100, 300)
                Assert.Equal(0, n)
            End Using
        End Sub

        '---------------------------------------------------------------- keys

        <Fact>
        Public Sub AHeldScrollKeyScrollsAtOnceThenRepeatsUntilReleased()
            Using j As New TestJournal(), f = Host(j)
                ' Forty lines overflow the 400-high journal, so there is room to scroll down.
                For i = 1 To 40
                    j.AddItem(Line("Item " & i), "k" & i, 1, 1, False, False, False, False)
                Next
                Using Shot(j)
                End Using
                Dim n As Integer = 0
                AddHandler j.OnJournalScroll, Sub(s, e) n += 1
                ' The scroll-down key is the second square of the bottom strip.
                Dim x As Integer = 60, y As Integer = 380
                ' The press scrolls at once: one event raised, and the top line moves from 0 to 1.
                j.Down(x, y)
                Assert.Equal(1, n)
                Assert.Equal(1, j.TopIndex)
                Pump(1500)
                j.Up(x, y)
                Dim held As Integer = n
                ' The count includes the first scroll. At least four events over the 1.5 s hold
                ' shows the key repeats.
                Assert.True(held >= 4, "repeats while held: " & held)
                ' TopIndex equals the event count, so each event moved the top line by exactly
                ' one.
                Assert.Equal(held, j.TopIndex)
                Pump(400)
                ' No further event arrives in the 400 ms after release, so the repeat stops when
                ' the key is let go.
                Assert.Equal(held, n)
                ' The up key scrolls back.
                j.Tap(20, y)
                ' The up key at x 20 in the same strip moves the top line back by one.
                Assert.Equal(held - 1, j.TopIndex)
            End Using
        End Sub

        <Fact>
        Public Sub TheButtonColourAndThemeReachTheKeysShown()
            Using j As New TestJournal(), f = Host(j)
                ' The bottom 40 rows of the journal hold the keys.
                Dim keys As New Rectangle(0, 360, 300, 40)
                Using before = Shot(j)
                    j.ButtonColour = Color.Red
                    Using red = Shot(j)
                        Assert.False(SameArea(before, red, keys), "colour")
                        ' The theme is changed while the colour stays red, so the difference in
                        ' the key area comes from the theme alone.
                        j.ButtonTheme = fsButton.Themes.FlatRoundTheme
                        Using flat = Shot(j)
                            Assert.False(SameArea(red, flat, keys), "theme")
                        End Using
                    End Using
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub ScrollingStopsAtTheEndsOfTheJournal()
            Using j As New TestJournal(), f = Host(j)
                For i = 1 To 3
                    j.AddItem(Line("Item " & i), "k" & i, 1, 1, False, False, False, False)
                Next
                Using Shot(j)
                End Using
                Dim n As Integer = 0
                AddHandler j.OnJournalScroll, Sub(s, e) n += 1
                ' All three lines are already in view, so scrolling is blocked both ways: no
                ' scroll event, and TopIndex stays 0.
                j.ScrollUp()
                j.ScrollDown()   ' everything is in view
                Assert.Equal(0, n)
                Assert.Equal(0, j.TopIndex)
            End Using
        End Sub

        <Fact>
        Public Sub UserKeysRaiseUserKeyPressWithTheirNumber()
            Using j As New TestJournal(), f = Host(j)
                ' The event reports 1 and 3, taken from the key types eUserKey1 and eUserKey3, not
                ' from the first arguments 3 and 5.
                j.InitKey(3, Color.LightGray, True, CustomJournalKey.enumButtonType.eUserKey1, "Void", Nothing)
                j.InitKey(5, Color.LightGray, True, CustomJournalKey.enumButtonType.eUserKey3, "Hold", Nothing)
                Using Shot(j)
                End Using
                Dim keys As New List(Of Integer)
                AddHandler j.OnUserKeyPress, Sub(s, e) keys.Add(e.UserKey)
                ' The two visible user keys share the bottom row (40 high) half and half.
                j.Tap(75, 380)
                j.Tap(225, 380)
                ' A press that slides off its key raises nothing.
                j.Down(75, 380)
                j.MoveTo(75, 200)
                j.Up(75, 200)
                Assert.Equal({1, 3}, keys.ToArray())
            End Using
        End Sub

        <Fact>
        Public Sub TheTransactionKeysRaiseTransactionChange()
            Using j As New TestJournal(), f = Host(j)
                ' A transaction name is set along with the selector, and the first shot lays out
                ' the strip below the 40-high header.
                j.ShowTransactionSelector = True
                j.TransactionName = "Table 5"
                Using Shot(j)
                End Using
                Dim moves As New List(Of Boolean)
                AddHandler j.OnTransactionChange, Sub(s, e) moves.Add(e.NextItem)
                ' The previous and next keys are squares at the ends of the strip under the header.
                j.Tap(20, 60)
                j.Tap(280, 60)
                Assert.Equal({False, True}, moves.ToArray())
            End Using
        End Sub

        '---------------------------------------------------------------- frmRearScreen

        <Fact>
        Public Sub TheRearScreenMirrorsTheTillJournal()
            Using till As New TestJournal(), rear As New frmRearScreen()
                till.AddItem(Line("Burger"), "a", 2, 10, False, False, False, False)
                Dim marker = New CustomJournal.CJournalItem(CustomJournal.CJournalItem.eJournalLineType.eJournalLine, String.Empty, 0, -1, -1, "Store",
                    CustomJournal.eLineTypes.eTrackStoreMarker, 0, False, "$", False, 0, False, False, False, String.Empty, False, 0, False, Now, False, String.Empty)
                ' A store marker line sits between the two item lines; the mirrored journal ends
                ' up with only Burger and Chips, so the marker is not copied.
                till.AddItem(marker, "m", 0, 0, False, False, False, False)
                ' The fifth argument True shows up as ErrorCorrected on the mirrored line.
                till.AddItem(Line("Chips"), "b", 1, 2.5, True, False, False, False)
                till.SubTotal = 10
                ' The mirror is the first CustomJournal among the rear form's top-level controls.
                Dim mirror = rear.Controls.OfType(Of CustomJournal)().First()
                rear.FillJournal(till)              ' two-line mode: no journal
                ' In the default two-line mode, a fill copies nothing into the mirror.
                Assert.Equal(0, mirror.Items.Count)
                rear.ScreenSystem = frmRearScreen.eScreenSystem.eJournal
                rear.FillJournal(till)
                Dim lines = mirror.Items.Cast(Of CustomJournal.CJournalItem)().ToList()
                Assert.Equal({"Burger", "Chips"}, lines.Select(Function(i) i.Description).ToArray())
                ' The mirrored line keeps the till's total quantity of 2 and total value of 10.
                Assert.Equal(2, lines(0).TotalQty)
                Assert.Equal(10.0, lines(0).TotalVal)
                Assert.True(lines(1).ErrorCorrected)
                ' The fill also copies the till's subtotal of 10.
                Assert.Equal(10.0, mirror.SubTotal)
                rear.AddSubTotal(-2.5)
                ' AddSubTotal adds to the mirror's subtotal: 10 + (-2.5) = 7.5.
                Assert.Equal(7.5, mirror.SubTotal)
                ' Clearing empties the mirror while the till keeps its lines.
                rear.ClearJournal()
                Assert.Equal(0, mirror.Items.Count)
            End Using
        End Sub

        <Fact>
        Public Sub ARefillOfTheRearJournalReplacesItsLines()
            Using till As New TestJournal(), rear As New frmRearScreen With {.ScreenSystem = frmRearScreen.eScreenSystem.eJournal}
                till.AddItem(Line("Burger"), "a", 1, 5, False, False, False, False)
                rear.FillJournal(till)
                till.AddItem(Line("Chips"), "b", 1, 2.5, False, False, False, False)
                ' The second fill leaves Burger, Chips rather than Burger, Burger, Chips, so a
                ' fill replaces the mirror's lines instead of appending to them.
                rear.FillJournal(till)
                Dim mirror = rear.Controls.OfType(Of CustomJournal)().First()
                Assert.Equal({"Burger", "Chips"}, mirror.Items.Cast(Of CustomJournal.CJournalItem)().Select(Function(i) i.Description).ToArray())
            End Using
        End Sub

        <Fact>
        Public Sub TheRearScreenShowsTheLcdLinesWithTheValueRightJustified()
            Using rear As New frmRearScreen()
                ' The two LCD panels are found by control name on the rear form.
                Dim lcd1 = CType(rear.Controls("LcdPanel1"), LcdPanel)
                Dim lcd2 = CType(rear.Controls("LcdPanel2"), LcdPanel)
                rear.AddLine1WithValue("Burger", "$", 1, 1234.5, True, frmRearScreen.eLineType.eItem)
                rear.AddLine2WithValue("Refund", "$", 1, -3.5, True, frmRearScreen.eLineType.eItem)
                Assert.StartsWith("Burger ", lcd1.Text)
                ' The value is formatted with the currency, a thousands separator and two
                ' decimals, and sits at the right end with the description at the left.
                Assert.EndsWith(" $1,234.50", lcd1.Text)
                ' A negative value puts the minus sign before the currency symbol.
                Assert.EndsWith(" -$3.50", lcd2.Text)
                ' With the value flag False and a total line type, the panel shows the description
                ' alone.
                rear.AddLine1WithValue("Total", "$", 1, 5, False, frmRearScreen.eLineType.eTotal)
                Assert.Equal("Total", lcd1.Text)
                ' In journal mode the panels are left alone.
                rear.ScreenSystem = frmRearScreen.eScreenSystem.eJournal
                rear.AddLine1WithValue("Chips", "$", 1, 2, True, frmRearScreen.eLineType.eItem)
                Assert.Equal("Total", lcd1.Text)
            End Using
        End Sub

    End Class
End Namespace
