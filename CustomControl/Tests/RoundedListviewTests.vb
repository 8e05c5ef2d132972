Imports System.Reflection
Imports CustomControl
Imports Xunit
Imports Item = CustomControl.RoundedListview.RoundedListViewItem
Imports ListArgs = CustomControl.RoundedListview.RoundedListviewEventArgs

Namespace Tests
    ''' <summary>
    ''' RoundedListview driven as a host would: columns and items through its public members, taps,
    ''' drags and keys through the control's own input methods, checked by its events, its state and
    ''' the pixels it paints. Then frmSelectItem and SearchListView, built on it.
    ''' </summary>
    Public Class RoundedListviewTests

        ' The test list: 500 x 300, the scroll keys in x 440..500 (four keys of 60 over the 240 of
        ' the list), OK in x 0..250 and ESC in x 250..500 along y 240..300.
        Private Const W As Integer = 500
        ''' <summary>
        ''' The list is laid out at W x H, and the pixel coordinates in every test below assume this
        ''' size.
        ''' </summary>
        Private Const H As Integer = 300
        ''' <summary>
        ''' The middle of the key column, x 440..500, so each side-key tap lands inside a key
        ''' whatever its height.
        ''' </summary>
        Private Const KEYX As Integer = 470
        ''' <summary>
        ''' A magenta that the control never uses as a colour. Paint clears to it first, so any
        ''' pixel still this colour was not drawn by OnPaint.
        ''' </summary>
        Private Shared ReadOnly Unpainted As Color = Color.FromArgb(255, 0, 255)

        ''' <summary>
        ''' Twenty names, so NewList(n) needs n of 20 or fewer. Blueberry sits at index 3, after
        ''' Cherry, so typing "BL" must pass over Banana, and sorting by name has to move it ahead
        ''' of Cherry.
        ''' </summary>
        Private Shared ReadOnly Names As String() = {"Apple", "Banana", "Cherry", "Blueberry", "Damson", "Elder", "Fig", "Grape", "Guava", "Kiwi",
                                                     "Lemon", "Lime", "Mango", "Melon", "Nectarine", "Olive", "Orange", "Papaya", "Peach", "Pear"}

        '---------------------------------------------------------------- helpers

        Private Shared Function Call_(c As Object, name As String, ParamArray args As Object()) As Object
            ' Only Control's own non-public instance methods are looked up, such as OnPaint,
            ' ProcessCmdKey and OnKeyPress. Invoking through the MethodInfo still dispatches to
            ' the list's overrides, so the control's own handlers run without a window or real
            ' input.
            Dim m As MethodInfo = GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance)
            ' Invoke returns Nothing for a Sub and the boxed result for a Function.
            Return m.Invoke(c, args)
        End Function

        Private Shared Function Key(c As Control, k As Keys) As Boolean
            ' An empty Message is enough because only the key data is read. The Boolean result is
            ' the control's answer to whether it handled the key, so Keys.A must give False.
            Return CBool(Call_(c, "ProcessCmdKey", New Message(), k))
        End Function

        Private Shared Sub Type(c As Control, s As String)
            ' Each character goes through OnKeyPress separately, just as typing does, so the
            ' search text grows one character at a time. ChrW(8) acts as backspace and ChrW(13) as
            ' Enter.
            For Each ch As Char In s
                Call_(c, "OnKeyPress", New KeyPressEventArgs(ch))
            Next
        End Sub

        ''' <summary>Runs the control's own OnPaint on a bitmap of its size, first filled with Unpainted.</summary>
        Private Shared Function Paint(c As Control) As Bitmap
            ' The bitmap matches the control's current size, so a test that resizes the list sees
            ' the new layout on its next Paint.
            Dim bmp As New Bitmap(c.Width, c.Height)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Unpainted)
                ' The clip is the whole client area, so all of the list is drawn into the bitmap
                ' rather than onto a screen, and this works for a control that has never been
                ' shown.
                Call_(c, "OnPaint", New PaintEventArgs(g, c.ClientRectangle))
            End Using
            ' The caller owns the bitmap and disposes it, which is why layout-only calls are
            ' written Paint(l).Dispose().
            Return bmp
        End Function

        ''' <summary>Pixels of bmp inside r that are not c.</summary>
        Private Shared Function CountOther(bmp As Bitmap, r As Rectangle, c As Color) As Integer
            Dim n As Integer = 0
            ' Right and Bottom are exclusive, so Rectangle(0, y, 100, h) checks exactly 100 x h
            ' pixels.
            For x As Integer = r.Left To r.Right - 1
                For y As Integer = r.Top To r.Bottom - 1
                    If Not Same(bmp.GetPixel(x, y), c) Then n += 1
                Next
            Next
            Return n
        End Function

        ''' <summary>Height of a one-line row: the text height of "A" plus ItemPadding, as the list lays it out.</summary>
        Private Shared Function RowHeight(l As RoundedListview) As Integer
            ' Measures with the font the list builds from DefaultFontName and DefaultFontSize
            ' rather than l.Font. A different font would give a different row height, and RowY
            ' would then miss the rows.
            Using g = l.CreateGraphics(), objFont = cFonts.GetFont(l.DefaultFontName, l.DefaultFontSize, l.Font.Style)
                ' CInt rounds the measured height, then ItemPadding is added. For example, "A"
                ' measuring 16.3 px gives 16 + 10 = 26.
                Return CInt(g.MeasureString("A", objFont).Height) + l.ItemPadding
            End Using
        End Function

        ''' <summary>The middle of the i-th shown row (0-based from the top of the view).</summary>
        Private Shared Function RowY(l As RoundedListview, i As Integer) As Integer
            ' Rows start 3 px below the top edge and, with headers shown, below the header row as
            ' well.
            Dim iTop As Integer = 3
            If l.ShowHeaders Then iTop += l.HeaderHeight
            Dim h As Integer = RowHeight(l)
            ' With h = 26, no headers and i = 3, this gives 3 + 78 + 13 = 94, the middle of the
            ' fourth shown row.
            Return iTop + h * i + h \ 2
        End Function

        Private Shared Function NewItem(szCode As String, szName As String, objData As Object) As Item
            ' Cells are addressed as (column, row within the item). This matches the column and
            ' row numbers given to AddCol.
            Dim o As New Item()
            o.Item(1, 1) = szCode
            o.Item(2, 1) = szName
            ' ItemData carries the test's own index, so assertions can tell which item was
            ' selected, clicked or sorted.
            o.ItemData = objData
            Return o
        End Function

        ''' <summary>Two columns (code 100, name 200) and n fruit items; item i carries ItemData i.</summary>
        Private Shared Function NewList(Optional n As Integer = 20) As RoundedListview
            ' Every later coordinate depends on these settings. Code spans x 0..100 and name spans
            ' x 100..300, so x 50 hits the code column, x 150 the name column and x 420 the empty
            ' space before the keys at x 440.
            Dim l As New RoundedListview()
            l.Font = New Font(FontFamily.GenericSansSerif, 10)
            l.Size = New Size(W, H)
            ' Beeps are turned off so that taps and keys make no sound during the run.
            l.BeepDisabled = True
            ' This adds the OK/ESC row along y 240..300, which the tests tap at y 270.
            l.ShowOkCancelKeys = True
            l.ItemPadding = 10
            ' The bright highlight colours let the paint test tell the selected row by a single
            ' pixel.
            l.HilightBackColour = Color.Blue
            l.HilightForeColour = Color.Yellow
            l.AddCol(1, 1, 100, StringAlignment.Near, "Code")
            l.AddCol(2, 1, 200, StringAlignment.Near, "Name")
            For i As Integer = 0 To n - 1
                ' Codes are zero-padded ("00" to "19"), so string order and numeric order agree.
                l.AddItem(NewItem(i.ToString("00"), Names(i), i))
            Next
            Return l
        End Function

        ''' <summary>The ItemData of the shown items in order.</summary>
        Private Shared Function Order(l As RoundedListview) As Integer()
            ' Every shown item must carry an Integer ItemData, otherwise CInt fails.
            Return l.Items.Cast(Of Item).Select(Function(o) CInt(o.ItemData)).ToArray()
        End Function

        '---------------------------------------------------------------- showing

        <Fact>
        Public Sub PaintShowsEachItemInItsRowAndHighlightsTheSelectedOne()
            Using l = NewList(3)
                ' Row 1 of three is selected, so rows 0 and 2 keep the plain background.
                l.SelectedIndex = 1
                Using bmp = Paint(l)
                    Dim h As Integer = RowHeight(l)
                    ' The selected row carries the highlight bar, the others the list background.
                    Assert.True(Same(bmp.GetPixel(420, RowY(l, 1)), Color.Blue))
                    ' A black list background is expected here, since nothing in NewList sets a
                    ' background colour.
                    Assert.True(Same(bmp.GetPixel(420, RowY(l, 0)), Color.Black))
                    ' Each item's code and name are written in their columns.
                    For i As Integer = 0 To 2
                        ' This is the top of row i, because RowY gives the middle and h \ 2 is
                        ' taken off.
                        Dim y As Integer = RowY(l, i) - h \ 2
                        ' More than 10 pixels that differ from the row's own background show that
                        ' text was drawn there. Row 1's background is the blue bar; the others are
                        ' black.
                        Assert.True(CountOther(bmp, New Rectangle(0, y, 100, h), If(i = 1, Color.Blue, Color.Black)) > 10, "code of row " & i)
                        Assert.True(CountOther(bmp, New Rectangle(100, y, 200, h), If(i = 1, Color.Blue, Color.Black)) > 10, "name of row " & i)
                    Next
                    ' Below the three items the list is empty.
                    Assert.Equal(0, CountOther(bmp, New Rectangle(10, RowY(l, 3), 420, h), Color.Black))
                    ' The key column and the OK/ESC row are drawn.
                    Assert.True(CountOther(bmp, New Rectangle(440, 0, 60, 240), Color.Black) > 1000)
                    ' The OK/ESC row across the bottom 60 px must be mostly drawn over, not left
                    ' black.
                    Assert.True(CountOther(bmp, New Rectangle(0, 240, 500, 60), Color.Black) > 1000)
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub ResizeRedrawsAtTheNewSizeAndTheResizeColumnTakesTheSpareWidth()
            Using l = NewList(3)
                ' The list is painted first at 300 wide, so its layout is built at that width
                ' before it grows back to W.
                l.Width = 300
                l.ResizeColNo = 2
                Paint(l).Dispose()
                l.Width = W
                ' Name takes what the code column and the key column leave.
                Assert.Equal(W - 60 - 100, CInt(l.ColSize(2)))
                Using bmp = Paint(l)
                    ' The rectangle holds 50 x 200 = 10000 pixels, and more than 9000 of them must
                    ' be painted over the magenta. That only holds if the keys were moved to the
                    ' new right edge.
                    Assert.True(CountOther(bmp, New Rectangle(445, 5, 50, 200), Unpainted) > 9000, "keys at the new right edge")
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub AutoSetHeaderFontSizesEachColumnFromItsOwnSample()
            Using l As New RoundedListview With {.Font = New Font(FontFamily.GenericSansSerif, 10), .Size = New Size(100, H)}
                ' This AddCol overload takes a sample string in place of a pixel width, and each
                ' column is sized from its own sample.
                l.AddCol(1, 1, "XX", StringAlignment.Near, "Code")
                l.AddCol(2, 1, New String("X"c, 20), StringAlignment.Near, "Description")
                l.AddCol(3, 1, "XXXXXX", StringAlignment.Near, "Price")
                l.AutoSetHeaderFont()
                ' The samples are 2, 6 and 20 characters long, so the widths must rank Code <
                ' Price < Description.
                Assert.True(l.ColSize(1) < l.ColSize(3) AndAlso l.ColSize(3) < l.ColSize(2))
            End Using
        End Sub

        <Fact>
        Public Sub ResizeColSizesTheFirstRowAlsoWhenTheItemsHaveTwoRows()
            Using l = NewList(3)
                ' A second row is added under column 1, so each item now has two rows in that
                ' column.
                l.AddCol(1, 2, 100, StringAlignment.Near, "Note")
                l.ResizeCol(1, 10)
                ' ResizeCol(1, 10) must give column 1 the width of ten "X" as GetCharWidth
                ' measures it, compared in whole pixels.
                Assert.Equal(CInt(l.GetCharWidth(New String("X"c, 10))), CInt(l.ColSize(1)))
            End Using
        End Sub

        <Fact>
        Public Sub AutoSetColWidthsKeepsAFixedWidthNarrowerThanItsTexts()
            Using l = NewList(3)
                ' With headers shown, the header texts are also measured by AutoSetColWidths.
                l.ShowHeaders = True
                ' 10 px is narrower than both "Code" and the codes "00".."02". Without
                ' FixedColWidth, AutoSetColWidths would be free to widen it.
                l.ColSize(1) = 10
                l.FixedColWidth(1)
                l.AutoSetColWidths()
                ' 10.0! is a Single literal, matching the type ColSize returns.
                Assert.Equal(10.0!, l.ColSize(1))
            End Using
        End Sub

        <Fact>
        Public Sub APictureInACellIsFittedToTheCellKeepingItsShape()
            ' NewList(0) gives the columns with no items, so the only row is the picture row added
            ' below.
            Using l = NewList(0), bmpPicture As New Bitmap(120, 20)
                Using g = Graphics.FromImage(bmpPicture)
                    g.Clear(Color.Red)
                End Using
                ' Column 1 is set to 220 px wide, wider than the picture, so the row height rather
                ' than the column width limits the fitted size.
                l.AddCol(1, 1, 220, StringAlignment.Near, "Picture")
                l.AddItem(NewItem("", "", 0))
                l.Items(0).Item(1, 1) = bmpPicture
                Using bmp = Paint(l)
                    ' The row height sets the scale: 120x20 fitted to a row h high is 6h wide, not h.
                    Assert.InRange(Enumerable.Range(0, 430).Count(Function(x) Same(bmp.GetPixel(x, RowY(l, 0)), Color.Red)), RowHeight(l) * 6 - 2, RowHeight(l) * 6 + 2)
                End Using
            End Using
        End Sub

        '---------------------------------------------------------------- selecting

        <Fact>
        Public Sub TapOnARowSelectsItAndRaisesItemClickedWithTheColumn()
            Using l = NewList()
                ' A paint first builds the row layout, which hit-testing of taps relies on.
                Paint(l).Dispose()
                Dim clicked As ListArgs = Nothing
                Dim changed As Item = Nothing
                AddHandler l.ItemClicked, Sub(s, e) clicked = e
                AddHandler l.OnItemSelChanged, Sub(s, e) changed = e.Item
                ' x 150 lies in the name column, and the middle of row 3 is the fourth item.
                Tap(l, 150, RowY(l, 3))
                Assert.Equal(3, l.SelectedIndex)
                Assert.Equal(3, CInt(l.SelectedItem.ItemData))
                Assert.Same(l.SelectedItem, clicked.Item)
                ' ColNum counts from 0, so the second column (Name) is 1.
                Assert.Equal(1, clicked.ColNum)
                ' OnItemSelChanged carries the same item object that is now selected.
                Assert.Same(l.SelectedItem, changed)
            End Using
        End Sub

        <Fact>
        Public Sub ArrowAndPageKeysMoveTheSelectionAndTheView()
            Using l = NewList()
                Paint(l).Dispose()
                ' A handled key returns True, which stops the form from also processing it.
                Assert.True(Key(l, Keys.Down))
                Assert.True(Key(l, Keys.Down))
                Key(l, Keys.Up)
                ' Two Downs and one Up end on index 1. Every row is still in view, so TopIndex
                ' stays 0.
                Assert.Equal(1, l.SelectedIndex)
                Assert.Equal(0, CInt(l.TopIndex))
                ' PageDown moves both the view and the selection by one page. TopIndex then equals
                ' the number of rows a page holds.
                Key(l, Keys.PageDown)
                Dim iInView As Integer = CInt(l.TopIndex)
                Assert.True(iInView > 3, "a page: " & iInView)
                ' The selection keeps its place in the view: it was 1 below the top and is still 1
                ' below the new top.
                Assert.Equal(1 + iInView, l.SelectedIndex)
                Key(l, Keys.PageUp)
                ' PageUp brings the view back to 0, and the selection ends on index 0, not on 1.
                Assert.Equal(0, CInt(l.TopIndex))
                Assert.Equal(0, l.SelectedIndex)
                ' A key the list has no use for returns False, so the host can act on it.
                Assert.False(Key(l, Keys.A))
            End Using
        End Sub

        <Fact>
        Public Sub DownFromTheLastShownRowScrollsTheViewAndStopsAtTheLastItem()
            ' Twelve items are more than one page, so scrolling can reach the end.
            Using l = NewList(12)
                Paint(l).Dispose()
                ' This measures the page size, iInView, as the TopIndex one PageDown leads to.
                Key(l, Keys.PageDown)
                Dim iInView As Integer = CInt(l.TopIndex)
                l.TopIndex = 0
                ' Puts the selection on the last fully shown row while the view is at the top.
                l.SelectedIndex = iInView - 1
                Paint(l).Dispose()
                Key(l, Keys.Down)
                ' Down from the last shown row selects the next item and scrolls the view by
                ' exactly one row.
                Assert.Equal(iInView, l.SelectedIndex)
                Assert.Equal(1, CInt(l.TopIndex))
                ' Twenty Downs are more than enough to reach the end. Repainting after each keeps
                ' the layout current as the view moves.
                For i As Integer = 1 To 20
                    Key(l, Keys.Down)
                    Paint(l).Dispose()
                Next
                ' Selection stops at the last of the 12 items.
                Assert.Equal(11, l.SelectedIndex)
                ' The view stops with the last item on the bottom row. For example, with 8 rows
                ' per page, TopIndex ends at 4.
                Assert.Equal(12 - iInView, CInt(l.TopIndex))
                ' Up at the top row takes the view with it.
                l.SelectedIndex = CInt(l.TopIndex)
                Key(l, Keys.Up)
                Assert.Equal(11 - iInView, CInt(l.TopIndex))
            End Using
        End Sub

        <Fact>
        Public Sub TypingSelectsTheFirstItemStartingWithTheTypedText()
            Using l = NewList()
                Dim texts As New List(Of String)
                ' SearchCharsChanged passes the whole search text after each character, not just
                ' the new character.
                AddHandler l.SearchCharsChanged, Sub(s, t) texts.Add(t)
                Type(l, "BL")
                ' "B" first lands on Banana; "BL" then moves to Blueberry. The match ignores case,
                ' since the name is "Blueberry".
                Assert.Equal("Blueberry", CStr(l.SelectedItem(2, 1)))
                ' The event passes the text in the case it was typed.
                Assert.Equal({"B", "BL"}, texts.ToArray())
                ' Backspace takes the last character off and searches again.
                Type(l, ChrW(8))
                ' Backspace leaves "B", and the first item starting with "B" is Banana.
                Assert.Equal("Banana", CStr(l.SelectedItem(2, 1)))
            End Using
        End Sub

        <Fact>
        Public Sub FilteredSearchShowsOnlyTheItemsContainingTheTextUntilItIsCleared()
            Using l = NewList()
                ' In filtered mode the text may match anywhere in an item, and the non-matching
                ' items leave Items.
                l.UseFilteredSearch = True
                Type(l, "an")
                ' "an" occurs in Banana, Mango and Orange only, kept in list order. The first of
                ' them becomes selected.
                Assert.Equal({"Banana", "Mango", "Orange"}, l.Items.Cast(Of Item).Select(Function(o) CStr(o(2, 1))).ToArray())
                Assert.Equal("Banana", CStr(l.SelectedItem(2, 1)))
                ' Text that matches nothing leaves the list as it was.
                Type(l, "q")
                ' "anq" matches nothing, so the three "an" items stay shown rather than the list
                ' emptying.
                Assert.Equal(3, l.ItemsCount)
                ' Three backspaces go "anq" → "an" → "a" → "", and empty text brings back all 20
                ' items.
                Type(l, ChrW(8) & ChrW(8) & ChrW(8))
                Assert.Equal(20, l.ItemsCount)
            End Using
        End Sub

        <Fact>
        Public Sub DoubleClickRaisesTheItemAndTheColumnUnderIt()
            Using l = NewList()
                Paint(l).Dispose()
                Dim got As ListArgs = Nothing
                AddHandler l.OnItemDoubleClicked, Sub(s, e) got = e
                ' x 50 lies in the code column, so ColNum is 0.
                Call_(l, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 50, RowY(l, 2), 0))
                Assert.Equal(2, CInt(got.Item.ItemData))
                Assert.Equal(0, got.ColNum)
                ' x 150 lies in the name column, so ColNum is 1.
                Call_(l, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 150, RowY(l, 4), 0))
                Assert.Equal(4, CInt(got.Item.ItemData))
                Assert.Equal(1, got.ColNum)
            End Using
        End Sub

        '---------------------------------------------------------------- side keys, drag

        <Fact>
        Public Sub ScrollKeyMovesOnceOnPressRepeatsWhileHeldAndStopsOnRelease()
            Using l = NewList()
                Paint(l).Dispose()
                ' Key "2", the second quarter from the bottom of the key column: one row down.
                Down(l, KEYX, 150)
                ' The press alone moves the selection one row, from 0 to 1.
                Assert.Equal(1, l.SelectedIndex)
                ' Holding the key keeps moving the selection. Within 2 s it must have repeated at
                ' least twice more.
                Assert.True(WaitFor(Function() l.SelectedIndex >= 3, 2000), "repeats while held: " & l.SelectedIndex)
                Up(l, KEYX, 150)
                Dim iHeld As Integer = l.SelectedIndex
                ' 700 ms pass after the release, and the selection must not move, which shows the
                ' repeat stopped on release.
                Pump(700)
                Assert.Equal(iHeld, l.SelectedIndex)
                ' Key "1" goes back up one row.
                Tap(l, KEYX, 90)
                Assert.Equal(iHeld - 1, l.SelectedIndex)
            End Using
        End Sub

        <Fact>
        Public Sub PageKeysMoveAPageOnceEvenWhenHeld()
            Using l = NewList()
                Paint(l).Dispose()
                ' The page size is learned from PageDown, then PageUp restores the start, so the
                ' side keys are measured against the same page.
                Key(l, Keys.PageDown)
                Dim iInView As Integer = CInt(l.TopIndex)
                Key(l, Keys.PageUp)
                ' Key "4", the bottom quarter of the key column, held.
                Down(l, KEYX, 210)
                ' Held for 900 ms, far longer than the repeat delay of the row keys, yet the page
                ' key must move only once.
                Pump(900)
                Up(l, KEYX, 210)
                ' One page down puts both the view top and the selection at iInView.
                Assert.Equal(iInView, CInt(l.TopIndex))
                Assert.Equal(iInView, l.SelectedIndex)
                ' Key "3", the top quarter.
                Tap(l, KEYX, 30)
                Assert.Equal(0, CInt(l.TopIndex))
                Assert.Equal(0, l.SelectedIndex)
            End Using
        End Sub

        <Fact>
        Public Sub KineticDragScrollsTheViewAndLeavesTheSelection()
            Using l = NewList()
                ' Kinetic scrolling must be switched on before a drag moves the view.
                l.EnableKineticScroll = True
                Paint(l).Dispose()
                ' A drag upwards shows the rows further down.
                Down(l, 150, RowY(l, 5))
                Move(l, 150, RowY(l, 5) - 100)
                Assert.True(WaitFor(Function() l.TopIndex >= 3, 2000), "scrolled: " & l.TopIndex)
                Up(l, 150, RowY(l, 5) - 100)
                ' The press selected row 5, and the drag moved only the view, so the selection is
                ' still 5.
                Assert.Equal(5, l.SelectedIndex)
                ' The other way back.
                Down(l, 150, RowY(l, 0))
                Move(l, 150, RowY(l, 0) + 100)
                Assert.True(WaitFor(Function() l.TopIndex = 0, 3000), "back: " & l.TopIndex)
                Up(l, 150, RowY(l, 0) + 100)
            End Using
        End Sub

        <Fact>
        Public Sub OkAndEscKeysRaiseTheirEventsOnlyWhenReleasedOnTheKey()
            ' OK spans x 0..250 and ESC spans x 250..500 along y 240..300, so x 100 and x 400 at y
            ' 270 hit them.
            Using l = NewList()
                Paint(l).Dispose()
                l.SelectedIndex = 2
                Dim ok As Item = Nothing
                Dim cancels As Integer = 0
                AddHandler l.OnOkPressed, Sub(s, e) ok = e.Item
                AddHandler l.OnCancelPressed, Sub(s, e) cancels += 1
                ' Pressed on OK but released on ESC: nothing.
                Down(l, 100, 270)
                Up(l, 400, 270)
                Assert.Null(ok)
                Assert.Equal(0, cancels)
                Tap(l, 100, 270)
                ' OnOkPressed carries the selected item, here index 2.
                Assert.Equal(2, CInt(ok.ItemData))
                Tap(l, 400, 270)
                ' Exactly one cancel, from the full tap on ESC.
                Assert.Equal(1, cancels)
            End Using
        End Sub

        '---------------------------------------------------------------- column types

        <Fact>
        Public Sub ToggleColumnTapsFeedGetSelectedToggledItemsWithTheSelectAllItem()
            ' NewList(0) gives the columns only, so the select-all item can be added first as row
            ' 0.
            Using l = NewList(0)
                ' ItemData -1 marks the select-all item, so any result containing it would fail
                ' the assertions.
                Dim all = NewItem("", "All", -1)
                all.SelectAllItem = True
                l.AddItem(all)
                For i As Integer = 1 To 3
                    ' Items 1..3 (Banana, Cherry, Blueberry) take rows 1..3.
                    l.AddItem(NewItem("", Names(i), i))
                Next
                ' Column 1, the code column at x 0..100, becomes the toggle, so taps at x 50 tick
                ' and untick.
                l.SetToggleCol(1, "Yes", "No")
                Paint(l).Dispose()
                Tap(l, 50, RowY(l, 2))
                ' Only the ticked item in row 2 is returned.
                Assert.Equal({2}, l.GetSelectedToggledItems().Cast(Of Item).Select(Function(o) CInt(o.ItemData)).ToArray())
                ' Select-all ticks every item; unticking one unticks select-all.
                Tap(l, 50, RowY(l, 0))
                ' Ticking select-all ticks every item, but the select-all item itself is not
                ' returned.
                Assert.Equal({1, 2, 3}, l.GetSelectedToggledItems().Cast(Of Item).Select(Function(o) CInt(o.ItemData)).ToArray())
                Tap(l, 50, RowY(l, 1))
                ' Unticking one item also unticks the select-all item.
                Assert.False(all.ToggleState)
                Assert.Equal({2, 3}, l.GetSelectedToggledItems().Cast(Of Item).Select(Function(o) CInt(o.ItemData)).ToArray())
                ' A tap on another column does not toggle.
                Tap(l, 150, RowY(l, 3))
                Assert.Equal({2, 3}, l.GetSelectedToggledItems().Cast(Of Item).Select(Function(o) CInt(o.ItemData)).ToArray())
            End Using
        End Sub

        <Fact>
        Public Sub QuantityColumnStepsWithinItsLimitsAndRaisesOnItemQtyChanged()
            Using l = NewList(2)
                ' Column 3 follows code (100) and name (200), so it starts at x 300. Its width
                ' comes from a ten-character sample.
                l.AddCol(3, 1, "XXXXXXXXXX", StringAlignment.Center, "Qty", RoundedListview.eColType.eQtyCol)
                Dim o As Item = CType(l.Items(1), Item)
                ' Value 4 with a maximum of 6 and a step of 2, on item 1 only.
                o.Item(3, 1) = 4
                o.MaxVal(3, 1) = 6
                o.StepValue(3, 1) = 2
                Dim changes As New List(Of Integer)
                ' OnItemQtyChanged passes ColNum counted from 0, so column 3 is 2.
                AddHandler l.OnItemQtyChanged, Sub(s, e) changes.Add(e.ColNum)
                Paint(l).Dispose()
                Dim x0 As Integer = 300, x1 As Integer = 300 + CInt(l.ColSize(3))
                Dim y As Integer = RowY(l, 1)
                ' A tap near the right edge of the cell steps up: 4 + 2 = 6.
                Tap(l, x1 - 3, y)
                Assert.Equal(6, CInt(o(3, 1)))
                Tap(l, x1 - 3, y)
                ' At the maximum a further step up leaves 6.
                Assert.Equal(6, CInt(o(3, 1)))
                ' Four taps near the left edge step down 6 → 4 → 2 → 0. The fourth tap stays at 0.
                Tap(l, x0 + 3, y)
                Tap(l, x0 + 3, y)
                Tap(l, x0 + 3, y)
                Tap(l, x0 + 3, y)
                Assert.Equal(0, CInt(o(3, 1)))
                ' The middle of the cell holds the value: no step.
                Tap(l, (x0 + x1) \ 2, y)
                ' A tap in the middle of the cell changes nothing.
                Assert.Equal(0, CInt(o(3, 1)))
                ' Four events: one step up and three steps down. The taps that left the value
                ' unchanged raised none.
                Assert.Equal({2, 2, 2, 2}, changes.ToArray())
            End Using
        End Sub

        <Fact>
        Public Sub ButtonColumnRaisesOnButtonWhenReleasedOnTheSameCell()
            Using l = NewList(3)
                ' Column 3 is a button column starting at x 300, and each item's cell shows "Go".
                l.AddCol(3, 1, "XXXXXXXX", StringAlignment.Center, "", RoundedListview.eColType.eButton)
                For Each o As Item In l.Items
                    o.Item(3, 1) = "Go"
                Next
                Paint(l).Dispose()
                Dim got As ListArgs = Nothing
                AddHandler l.OnButton, Sub(s, e) got = e
                ' This is the middle of the button cell.
                Dim x As Integer = 300 + CInt(l.ColSize(3)) \ 2
                Down(l, x, RowY(l, 1))
                ' Pressed on row 1 and released on row 2 is not a button press.
                Up(l, x, RowY(l, 2))
                Assert.Null(got)
                Tap(l, x, RowY(l, 2))
                Assert.Equal(2, CInt(got.Item.ItemData))
                ' The event carries the released row's item and ColNum 2 for column 3.
                Assert.Equal(2, got.ColNum)
            End Using
        End Sub

        '---------------------------------------------------------------- sorting

        <Fact>
        Public Sub SortOrdersTheItemsOnAColumnAndRaisesOnSort()
            ' Six items, in Names order with Blueberry after Cherry.
            Using l = NewList(6)
                Dim got As RoundedListViewSortArgs = Nothing
                AddHandler l.OnSort, Sub(s, e) got = e
                ' Sorting column 2 with eSortDecending gives the names alphabetically from Apple
                ' up.
                l.Sort(2, RoundedListview.RoundedListViewItem.eSortOrder.eSortDecending)
                Dim names = l.Items.Cast(Of Item).Select(Function(o) CStr(o(2, 1))).ToArray()
                Assert.Equal({"Apple", "Banana", "Blueberry", "Cherry", "Damson", "Elder"}, names)
                Assert.Equal(2, got.SortCol)
                Assert.Equal(RoundedListview.RoundedListViewItem.eSortOrder.eSortDecending, got.SortOrder)
                ' The list records the last order used for each column.
                Assert.Equal(RoundedListview.RoundedListViewItem.eSortOrder.eSortDecending, l.LastSortOrder(2))
                l.Sort(2, RoundedListview.RoundedListViewItem.eSortOrder.eSortAssending)
                ' Reverse works in place, so names now holds the expected eSortAssending order.
                Array.Reverse(names)
                Assert.Equal(names, l.Items.Cast(Of Item).Select(Function(o) CStr(o(2, 1))).ToArray())
            End Using
        End Sub

        ''' <summary>
        ''' The same three strings sort differently by column type: as numbers, 9 &lt; 10 &lt; 100;
        ''' as text, "10" &lt; "100" &lt; "9".
        ''' </summary>
        <Theory>
        <InlineData(RoundedListview.enumDataType.eDouble, "9,10,100")>
        <InlineData(RoundedListview.enumDataType.eString, "10,100,9")>
        Public Sub SortComparesByTheColumnDataType(eType As RoundedListview.enumDataType, szOrder As String)
            Using l = NewList(0)
                ' Only column 1's type is set, since that is the column sorted.
                l.DataType(1) = eType
                For Each s In {"100", "9", "10"}
                    l.AddItem(NewItem(s, s, 0))
                Next
                l.Sort(1, RoundedListview.RoundedListViewItem.eSortOrder.eSortDecending)
                Assert.Equal(szOrder, String.Join(",", l.Items.Cast(Of Item).Select(Function(o) CStr(o(1, 1)))))
            End Using
        End Sub

        ''' <summary>
        ''' Item 4 has a code and no name (iLastCell 1), or a third cell past a name left empty
        ''' (iLastCell 3); a pair with an item short of the name column compares on the codes.
        ''' </summary>
        <Theory>
        <InlineData(RoundedListview.enumDataType.eNotSet, 1, "0,1,3,2,4")>
        <InlineData(RoundedListview.enumDataType.eString, 3, "4,0,1,3,2")>
        Public Sub SortTakesAnItemWithoutTheSortedCell(eType As RoundedListview.enumDataType, iLastCell As Integer, szOrder As String)
            ' Items 0 (Apple) and 1 (Banana) come first. Then come item 4, item 2 (Cherry) and
            ' item 3 (Blueberry).
            Using l = NewList(2)
                l.DataType(2) = eType
                ' Item 4 is built by hand, so its cells can stop short of, or skip, the name
                ' column.
                Dim o As New Item() With {.ItemData = 4}
                o.Item(1, 1) = "04"
                ' With iLastCell 3, cell 2 is left empty and "Zed" goes in cell 3.
                If iLastCell > 1 Then o.Item(iLastCell, 1) = "Zed"
                l.AddItem(o)
                l.AddItem(NewItem("02", "Cherry", 2))
                l.AddItem(NewItem("03", "Blueberry", 3))
                l.Sort(2, RoundedListview.RoundedListViewItem.eSortOrder.eSortDecending)
                ' With no name, item 4 is compared on codes, and "04" beats every other code, so
                ' it goes last. With an empty name and a third cell it compares on names, the
                ' empty one sorts first, and item 4 leads.
                Assert.Equal(szOrder, String.Join(",", Order(l)))
            End Using
        End Sub

        <Fact>
        Public Sub EachHeaderTapSortsOnItsColumnTheOtherWay()
            Using l = NewList(5)
                ' Headers must be shown for the header row to take taps.
                l.ShowHeaders = True
                Dim got As New List(Of RoundedListViewSortArgs)
                AddHandler l.OnSort, Sub(s, e) got.Add(e)
                Paint(l).Dispose()
                ' The name header, x 100..300 of the header row.
                Tap(l, 200, 15)
                Dim first = Order(l)
                Tap(l, 200, 15)
                Dim second = Order(l)
                ' Each header tap raises OnSort once, for column 2.
                Assert.Equal(2, got.Count)
                Assert.True(got.All(Function(e) e.SortCol = 2))
                Assert.NotEqual(got(0).SortOrder, got(1).SortOrder)
                Assert.NotEqual(first, second)
                ' The five names are all different, so the second order is exactly the first
                ' reversed.
                Assert.Equal(first, second.Reverse().ToArray())
                ' No sorting when it is not allowed.
                l.AllowSort = False
                Tap(l, 200, 15)
                Assert.Equal(second, Order(l))
            End Using
        End Sub

        '---------------------------------------------------------------- flashing

        <Fact>
        Public Sub FlashingRowBlinksItsRowColour()
            ' Items 0..2 take rows 0..2, and the flashing item becomes row 3.
            Using l = NewList(3)
                ' A flashing item added to the list starts the flash.
                Dim o As Item = NewItem("03", "Flash", 3)
                o.FlashLine = True
                ' RowColour(1) colours row 1 of the item, the only row it has.
                o.RowColour(1) = Color.Red
                ' Adding an item that is already marked FlashLine starts its flashing.
                l.AddItem(o)
                ' The selection is kept off row 3, so the blue highlight cannot hide the flash.
                l.SelectedIndex = 0
                Dim sawOn As Boolean = False, sawOff As Boolean = False, otherRed As Boolean = False
                Dim sw = Diagnostics.Stopwatch.StartNew()
                ' Repaints for up to 2.5 s, stopping early once both the red and the plain state
                ' have been seen.
                Do While sw.ElapsedMilliseconds < 2500 AndAlso Not (sawOn AndAlso sawOff)
                    Using bmp = Paint(l)
                        If Same(bmp.GetPixel(420, RowY(l, 3)), Color.Red) Then sawOn = True Else sawOff = True
                        ' Row 1 must never turn red, so only the flashing row blinks.
                        If Same(bmp.GetPixel(420, RowY(l, 1)), Color.Red) Then otherRed = True
                    End Using
                    ' Pumping messages lets the flash timer tick between paints.
                    Pump(50)
                Loop
                Assert.True(sawOn, "the bar comes on")
                Assert.True(sawOff, "and goes off")
                Assert.False(otherRed)
            End Using
        End Sub

        '---------------------------------------------------------------- frmSelectItem

        Private Shared Function NewDialog() As frmSelectItem
            ' Six items, with codes "00".."05" and ItemData 0..5.
            Dim f As New frmSelectItem(True, Color.DimGray, Color.White, "Code", "Name")
            For i As Integer = 0 To 5
                f.AddItem(i.ToString("00"), Names(i), i)
            Next
            ' Show and DoEvents give the dialog and its list a handle and a layout before any
            ' taps.
            f.Show()
            Application.DoEvents()
            Return f
        End Function

        Private Shared Function ListOf(f As frmSelectItem) As RoundedListview
            ' The list is read through reflection because the dialog does not expose it publicly.
            ' Non-public and public bindings are both searched.
            Return CType(GetType(frmSelectItem).GetProperty("RoundedListview1", BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Public).GetValue(f), RoundedListview)
        End Function

        <Fact>
        Public Sub SelectItemReturnsTheItemTappedThenOk()
            Using f = NewDialog()
                Dim l = ListOf(f)
                Paint(l).Dispose()
                Tap(l, 150, RowY(l, 3))
                ' Selecting a row does not close the dialog by itself.
                Assert.Equal(DialogResult.None, f.DialogResult)
                ' A quarter of the width and 30 px above the bottom lands on OK, in the left half
                ' of the key row.
                Tap(l, l.Width \ 4, l.Height - 30)
                Assert.Equal(DialogResult.OK, f.DialogResult)
                ' The dialog returns the item selected before OK was pressed.
                Assert.Equal(3, CInt(f.SelectedItem.ItemData))
                f.Close()
            End Using
        End Sub

        <Fact>
        Public Sub SelectItemReturnsTheItemDoubleClickedOrPickedByKeys()
            Using f = NewDialog()
                Dim l = ListOf(f)
                Paint(l).Dispose()
                Call_(l, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 150, RowY(l, 4), 0))
                ' A double click picks the item at once, with no OK needed.
                Assert.Equal(DialogResult.OK, f.DialogResult)
                Assert.Equal(4, CInt(f.SelectedItem.ItemData))
                ' Resetting the result makes the next OK assertion depend on Enter alone.
                f.DialogResult = DialogResult.None
                Key(l, Keys.Up)
                ' Up moves the selection from 4 to 3, and Enter, sent as ChrW(13) through
                ' OnKeyPress, accepts it.
                Type(l, ChrW(13))
                Assert.Equal(DialogResult.OK, f.DialogResult)
                Assert.Equal(3, CInt(f.SelectedItem.ItemData))
                f.Close()
            End Using
        End Sub

        <Fact>
        Public Sub SelectItemEscCancels()
            Using f = NewDialog()
                Dim l = ListOf(f)
                Paint(l).Dispose()
                ' Three quarters of the width, in the bottom row, lands on ESC.
                Tap(l, l.Width * 3 \ 4, l.Height - 30)
                Assert.Equal(DialogResult.Cancel, f.DialogResult)
                f.Close()
            End Using
        End Sub

        '---------------------------------------------------------------- SearchListView

        Private Shared Function Child(Of T)(o As Object, name As String) As T
            ' The named child is read as a property, whether public or not, and cast to T.
            Return CType(o.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Public).GetValue(o), T)
        End Function

        ''' <summary>Presses and releases the on-screen key showing szText.</summary>
        Private Shared Sub TapKey(k As OnScreenKeyboard, szText As String)
            ' Every non-public field of the keyboard that holds a collection is searched for a key
            ' whose text matches exactly.
            For Each f In GetType(OnScreenKeyboard).GetFields(BindingFlags.NonPublic Or BindingFlags.Instance)
                Dim keys = TryCast(f.GetValue(k), IEnumerable)
                ' Strings are skipped because a String also enumerates, as its characters.
                If keys Is Nothing OrElse TypeOf keys Is String Then Continue For
                For Each o In keys
                    Dim objKey = TryCast(o, OnScreenKeyboard.cKey)
                    If objKey IsNot Nothing AndAlso objKey.szKeyText = szText Then
                        Dim r As Rectangle = objKey.ButtonRect
                        ' The tap goes to the centre of the key's ButtonRect, in keyboard
                        ' coordinates.
                        Tap(k, r.X + r.Width \ 2, r.Y + r.Height \ 2)
                        Return
                    End If
                Next
            Next
            ' Reached only when no key shows szText. The match is case-sensitive, so "b" and "B"
            ' are different keys.
            Throw New ArgumentException("no key " & szText)
        End Sub

        Private Shared Function NewSearch(f As Form) As SearchListView
            Dim s As New SearchListView()
            s.Size = New Size(600, 400)
            ' The control is added to the form before its properties are set, so it is parented
            ' when configured.
            f.Controls.Add(s)
            s.BeepDisabled = True
            ' The columns and items go to the inner list, ListControl.
            s.ListControl.AddCol(1, 1, 100, StringAlignment.Near, "Code")
            s.ListControl.AddCol(2, 1, 200, StringAlignment.Near, "Name")
            For i As Integer = 0 To 9
                s.ListControl.AddItem(NewItem(i.ToString("00"), Names(i), i))
            Next
            ' Show and DoEvents give the form, the search control and its keyboard real handles
            ' before the test starts.
            f.Show()
            Application.DoEvents()
            Return s
        End Function

        <Fact>
        Public Sub SearchListViewSearchesWhatItsKeyboardTypesAndEnterReturnsThePick()
            Using f As New Form() With {.ClientSize = New Size(600, 400)}
                Dim s = NewSearch(f)
                Dim k = Child(Of OnScreenKeyboard)(s, "InputKeyboard1")
                ' The keyboard starts hidden.
                Assert.False(k.Visible)
                ' A tap on the search bar brings up the keyboard.
                Call_(Child(Of Control)(s, "StatusBar1"), "OnClick", EventArgs.Empty)
                Assert.True(k.Visible)
                TapKey(k, "b")
                TapKey(k, "l")
                ' Keyboard taps feed the list's search text in the case the keys show.
                Assert.Equal("bl", s.ListControl.SearchChars)
                ' "bl" selects Blueberry, so the search ignores case.
                Assert.Equal("Blueberry", CStr(s.SelectedItem()(2, 1)))
                Dim picked As Item = Nothing
                Dim bOsk As Boolean = False
                ' OnButtonEnter passes the sender, whether Enter came from the on-screen keyboard,
                ' and the picked item.
                AddHandler s.OnButtonEnter, Sub(sender, bOskPress, objItem)
                                                picked = objItem
                                                bOsk = bOskPress
                                            End Sub
                TapKey(k, "Enter")
                Assert.Equal(3, CInt(picked.ItemData))
                ' Enter came from the keyboard, so bOskPress is True, while the control's OSKPress
                ' is False once the event has been handled.
                Assert.True(bOsk)
                Assert.False(s.OSKPress)
                ' Done puts the keyboard away.
                TapKey(k, "Done")
                Assert.False(k.Visible)
                f.Close()
            End Using
        End Sub

        <Fact>
        Public Sub SearchListViewPassesOnADoubleClickedItem()
            Using f As New Form() With {.ClientSize = New Size(600, 400)}
                Dim s = NewSearch(f)
                Dim l = s.ListControl
                ' A paint first lays out the rows for hit-testing.
                Paint(l).Dispose()
                Dim got As ListArgs = Nothing
                AddHandler s.OnItemDoubleClicked, Sub(sender, e) got = e
                ' Double-clicking the inner list reaches the host through SearchListView's own
                ' OnItemDoubleClicked.
                Call_(l, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 150, RowY(l, 2), 0))
                Assert.Equal(2, CInt(got.Item.ItemData))
                f.Close()
            End Using
        End Sub

    End Class
End Namespace
