Imports System.Reflection
Imports CustomControl
Imports Xunit

Namespace Tests
    ''' <summary>
    ''' The small touch controls: BitSelector, ButtonToggleControl, ListBoxEx, DigiView, LcdPanel,
    ''' cLEDDesign, ScrollBarEx, SlideMenu, SlidingButtonControl and UpDownEx. Mouse input goes
    ''' through each control's own protected On... methods, as the window would send it.
    ''' </summary>
    Public Class ControlsTests

        '---------------------------------------------------------------- helpers

        ''' <summary>Calls a protected On... method of the control with e.</summary>
        Private Shared Sub Raise(c As Control, sMethod As String, e As EventArgs)
            ' Looks up the method on the control's runtime type, including protected ones it
            ' inherits, by name and by the exact runtime type of e, so a MouseEventArgs finds
            ' OnMouseWheel(MouseEventArgs). If no overload matches, GetMethod returns Nothing and
            ' the Invoke call fails. An exception thrown inside the handler reaches the test
            ' wrapped in a TargetInvocationException.
            c.GetType().GetMethod(sMethod, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {e.GetType()}, Nothing).Invoke(c, {e})
        End Sub

        Private Shared Function Args(x As Integer, y As Integer) As MouseEventArgs
            ' A single left-button click at x, y with a wheel delta of 0. It is used only for the
            ' double click on the drop-down list.
            Return New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)
        End Function

        ''' <summary>What the control paints, at its own size (the control sits at 0,0).</summary>
        Private Shared Function Paint(c As Control) As Bitmap
            ' The bitmap belongs to the caller. Several tests dispose it at once because they
            ' paint only to make the control lay itself out.
            Dim bmp As New Bitmap(c.Width, c.Height)
            ' Renders the whole control into the bitmap at 0,0, so bitmap coordinates are the
            ' control's client coordinates.
            c.DrawToBitmap(bmp, New Rectangle(0, 0, c.Width, c.Height))
            Return bmp
        End Function

        ''' <summary>Number of pixels in r darker than mid grey.</summary>
        Private Shared Function CountDark(bmp As Bitmap, r As Rectangle) As Integer
            Dim n As Integer = 0
            ' Walks r column by column. r must lie inside bmp, or GetPixel throws.
            For x As Integer = r.Left To r.Right - 1
                For y As Integer = r.Top To r.Bottom - 1
                    ' GetBrightness is the HSL lightness from 0 to 1. Black counts as dark, white
                    ' does not, and a full red or lime sits at exactly 0.5, so it is not counted.
                    If bmp.GetPixel(x, y).GetBrightness() < 0.5 Then n += 1
                Next
            Next
            Return n
        End Function

        ''' <summary>Number of pixels in r that differ between a and b.</summary>
        Private Shared Function CountDiff(a As Bitmap, b As Bitmap, r As Rectangle) As Integer
            Dim n As Integer = 0
            For x As Integer = r.Left To r.Right - 1
                For y As Integer = r.Top To r.Bottom - 1
                    ' Compares pixel by pixel with the class's own Same, so both bitmaps must
                    ' cover r.
                    If Not Same(a.GetPixel(x, y), b.GetPixel(x, y)) Then n += 1
                Next
            Next
            Return n
        End Function

        '---------------------------------------------------------------- BitSelector

        ''' <summary>Standard view: eight 32 px boxes, 128 at the left; the On row lies below the captions.</summary>
        Private Shared Function BitBox(iIndex As Integer) As Point
            ' Centre of box iIndex on the On row: index 0 gives 16,40 (the 128 bit) and index 7
            ' gives 240,40 (the 1 bit).
            Return New Point(32 * iIndex + 16, 40)
        End Function

        ''' <summary>
        ''' Value 5 is binary 00000101. With 128 in box 0, box i carries bit 128 &gt;&gt; i, so only
        ''' boxes 5 (value 4) and 7 (value 1) must show the ForeColor at their centres.
        ''' </summary>
        <Fact>
        Public Sub BitSelectorShowsTheValueAsFilledBoxes()
            Using b As New BitSelector() With {.Size = New Size(260, 62)}
                b.Value = 5
                Assert.Equal(5, b.Value)
                Using bmp = Paint(b)
                    For i As Integer = 0 To 7
                        Dim p = BitBox(i)
                        Dim bOn As Boolean = (i = 5 OrElse i = 7) ' the 4 and 1 bits
                        ' Each box must show the ForeColor exactly when its bit is set, and any
                        ' other colour when it is clear.
                        Assert.True(Same(bmp.GetPixel(p.X, p.Y), b.ForeColor) = bOn, "box " & i)
                    Next
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Each click flips one bit, and the event carries the value after that click: 5 + 128 =
        ''' 133, then 133 - 4 = 129.
        ''' </summary>
        <Fact>
        Public Sub BitSelectorClickTogglesABitAndReportsTheNewValue()
            Using b As New BitSelector() With {.Size = New Size(260, 62)}
                b.Value = 5
                ' Hit-testing uses the rows laid out by the first paint, so a click before any
                ' paint would find no box.
                Paint(b).Dispose() ' rows are laid out by the first paint
                Dim lstValues As New List(Of Integer)
                AddHandler b.OnValueChanged, Sub(s, e) lstValues.Add(e.Value)
                Down(b, BitBox(0).X, BitBox(0).Y)
                Down(b, BitBox(5).X, BitBox(5).Y)
                Assert.Equal({133, 129}, lstValues)
                Assert.Equal(129, b.Value)
            End Using
        End Sub

        ''' <summary>
        ''' In the advanced view a box holds three states (Ignore, On, Off) in three rows under the
        ''' caption, and only a change in the resulting number raises OnValueChanged.
        ''' </summary>
        <Fact>
        Public Sub BitSelectorAdvancedViewSetsEachOfTheThreeStates()
            Using b As New BitSelector() With {.Size = New Size(260, 62), .TitleWidth = 60, .ViewType = BitSelector.eViewType.eAdvanced}
                b.Value = 1
                Paint(b).Dispose()
                ' Caption, then the Ignore, On and Off rows, as the control works them out.
                Dim fText As Single
                Using bmp As New Bitmap(10, 10), g = Graphics.FromImage(bmp)
                    ' The caption height comes from measuring one character in the control's font,
                    ' the same way the control sizes its caption.
                    fText = g.MeasureString("X", b.Font).Height
                End Using
                ' Splits the height left after the caption and 2 px into three rows. If fText were
                ' 14, iRow = CInt(CInt(46) / 3) = 15, iOn = 14 + 15 + 7 = 36 and iOff = 14 + 30 +
                ' 7 = 51.
                Dim iRow As Integer = CInt(CInt(62 - 2 - fText) / 3)
                ' Middle of the third row, Off: caption height plus two rows plus half a row.
                Dim iOff As Integer = CInt(fText) + 2 * iRow + iRow \ 2
                ' Middle of the second row, On. The first row under the caption is Ignore.
                Dim iOn As Integer = CInt(fText) + iRow + iRow \ 2
                ' Boxes are (200 - 8) / 8 = 24 wide from x 60: the 1 bit is the last, the 2 bit before it.
                Dim lstValues As New List(Of Integer)
                AddHandler b.OnValueChanged, Sub(s, e) lstValues.Add(e.Value)
                ' The 2 bit is clear in 1 whether ignored or off, so the value stays 1 and no
                ' event is raised.
                Down(b, 60 + 6 * 24 + 12, iOff) ' 2 bit: ignored to off, still 0
                Assert.Empty(lstValues)
                ' Box 7 at x 240 is the 1 bit. Going from on to off drops the value to 0 and
                ' raises the first event.
                Down(b, 60 + 7 * 24 + 12, iOff) ' 1 bit: on to off
                ' Box 0 at x 72 is the 128 bit, which gives the second event, 128.
                Down(b, 60 + 12, iOn)           ' 128 bit on
                Assert.Equal({0, 128}, lstValues)
                ' The box clicked in the Off row keeps that state even though the number did not
                ' change.
                Assert.Equal(BitSelector.cBox.eCheckState.eNotChecked, CType(b.GetBits(6), BitSelector.cBox).m_eCheckState)
            End Using
        End Sub

        ''' <summary>
        ''' SetBit counts positions from 1 at the low end, so position 8 is 128 and position 2 is 2,
        ''' giving 130. Position 9 lies outside the eight boxes and changes nothing. Neither call
        ''' raises OnValueChanged.
        ''' </summary>
        <Fact>
        Public Sub BitSelectorSetBitTakesThePositionAndResetClearsAllWithoutEvents()
            Using b As New BitSelector()
                Dim iEvents As Integer = 0
                AddHandler b.OnValueChanged, Sub() iEvents += 1
                b.SetBit(8, BitSelector.cBox.eCheckState.eChecked)
                b.SetBit(2, BitSelector.cBox.eCheckState.eChecked)
                b.SetBit(9, BitSelector.cBox.eCheckState.eChecked) ' no such bit
                Assert.Equal(130, b.Value)
                b.Reset()
                Assert.Equal(0, b.Value)
                Assert.Equal(0, iEvents)
            End Using
        End Sub

        '---------------------------------------------------------------- ButtonToggleControl

        Private Shared Function ToggleStrip(iButtons As Integer) As ButtonToggleControl
            ' A 300 px strip, so three buttons are 100 px each and two are 150 px each. Lime and
            ' red make the on and off states easy to tell apart by their channels.
            Dim t As New ButtonToggleControl() With {.Size = New Size(300, 50), .OnColour = Color.Lime, .OffColour = Color.Red}
            For i As Integer = 1 To iButtons
                ' Buttons are numbered from 1 in m_iButton, and the indexer used below is also
                ' 1-based.
                t.AddButton(New ButtonToggleControl.cButtonToggleItem() With {.m_szDescription = "Opt " & i, .m_iButton = i})
            Next
            Return t
        End Function

        ''' <summary>
        ''' x 150 falls in the second 100 px button and x 250 in the third. Selecting the third
        ''' clears the second's m_bSelected, so only one button is selected at a time.
        ''' </summary>
        <Fact>
        Public Sub ButtonToggleClickSelectsOneButtonAndRaisesIt()
            Using t = ToggleStrip(3)
                Dim lstSelected As New List(Of ButtonToggleControl.cButtonToggleItem)
                AddHandler t.OnButtonSelect, Sub(s, e) lstSelected.Add(e.Button)
                Tap(t, 150, 25)
                Tap(t, 250, 25)
                Assert.Equal({t(2), t(3)}, lstSelected)
                Assert.Same(t(3), t.SelectedItem)
                Assert.False(t(2).m_bSelected)
            End Using
        End Sub

        ''' <summary>
        ''' With two 150 px buttons, x 75 is inside the first and x 225 inside the second. The
        ''' colours are compared by which channel is stronger rather than for an exact match.
        ''' </summary>
        <Fact>
        Public Sub ButtonToggleDrawsTheSelectedButtonInTheOnColour()
            Using t = ToggleStrip(2)
                t.SelectedItem = t(2)
                Using bmp = Paint(t)
                    Dim cOff = bmp.GetPixel(75, 25), cOn = bmp.GetPixel(225, 25)
                    Assert.True(cOff.R > cOff.G, "first button: " & cOff.ToString())
                    Assert.True(cOn.G > cOn.R, "selected button: " & cOn.ToString())
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Four columns over 300 px make 75 px buttons. Two buttons fill x 0 to 149, so x 200 lands
        ''' in an empty column and raises nothing, while x 100 lands in the second button.
        ''' </summary>
        <Fact>
        Public Sub ButtonToggleColsSetsTheButtonWidth()
            Using t = ToggleStrip(2)
                t.Cols = 4 ' 75 px each, the last two columns empty
                Dim iEvents As Integer = 0
                AddHandler t.OnButtonSelect, Sub() iEvents += 1
                Tap(t, 200, 25)
                Assert.Equal(0, iEvents)
                Tap(t, 100, 25)
                Assert.Same(t(2), t.SelectedItem)
            End Using
        End Sub

        ''' <summary>
        ''' A button's first column and first row belong to it: x 100 is the second button's left
        ''' edge, and y 0 and x 0 belong to the first row and the first button.
        ''' </summary>
        <Fact>
        Public Sub ButtonToggleClickOnAButtonsLeftOrTopEdgeSelectsIt()
            Using t = ToggleStrip(3) ' 100 px each
                Tap(t, 100, 0)
                Assert.Same(t(2), t.SelectedItem)
                Tap(t, 0, 25)
                Assert.Same(t(1), t.SelectedItem)
            End Using
        End Sub

        ''' <summary>
        ''' The indexer replaces the item in slot 2. The new item has no m_iButton set, yet a tap in
        ''' that slot still returns it.
        ''' </summary>
        <Fact>
        Public Sub ButtonToggleButtonSetThroughTheIndexerIsClickable()
            Using t = ToggleStrip(3)
                Dim objNew As New ButtonToggleControl.cButtonToggleItem() With {.m_szDescription = "New"}
                t(2) = objNew
                Tap(t, 150, 25)
                Assert.Same(objNew, t.SelectedItem)
            End Using
        End Sub

        '---------------------------------------------------------------- ListBoxEx

        Private Shared Function ListItem(szText As String, objData As Object) As ListBoxEx.ListBoxExItem
            ' Item(column, row) sets the text of one cell, with both counted from 1. ItemData is
            ' what SelectedItemData searches by.
            Dim objItem As New ListBoxEx.ListBoxExItem() With {.ItemData = objData}
            objItem.Item(1, 1) = szText
            Return objItem
        End Function

        ''' <summary>Raises DrawItem for entry iIndex into a white 200 by 20 bitmap.</summary>
        Private Shared Function DrawEntry(lb As ListBoxEx, iIndex As Integer) As Bitmap
            Dim bmp As New Bitmap(200, 20)
            Using g = Graphics.FromImage(bmp)
                ' A white background, so any dark pixel afterwards comes from the control's text.
                g.Clear(Color.White)
                ' Draws the entry as an unselected item in black on white, into a 200 by 20
                ' rectangle at 0,0.
                Raise(lb, "OnDrawItem", New DrawItemEventArgs(g, lb.Font, New Rectangle(0, 0, 200, 20), iIndex, DrawItemState.None, Color.Black, Color.White))
            End Using
            Return bmp
        End Function

        ''' <summary>
        ''' AddCol(column, row, width) lays out two 100 px columns. Text only in column 2 must leave
        ''' x 0 to 99 blank and darken x 100 to 199.
        ''' </summary>
        <Fact>
        Public Sub ListBoxExDrawsEachColumnAtItsOffset()
            Using lb As New ListBoxEx()
                lb.AddCol(1, 1, 100)
                lb.AddCol(2, 1, 100)
                Dim objItem = ListItem("", Nothing)
                objItem.Item(2, 1) = "WWW"
                lb.Items.Add(objItem)
                Using bmp = DrawEntry(lb, 0)
                    Assert.Equal(0, CountDark(bmp, New Rectangle(0, 0, 100, 20)))
                    Assert.True(CountDark(bmp, New Rectangle(100, 0, 100, 20)) > 10)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' SetToggleCol makes column 2 show the first text, WWW, when the item's ToggleState is
        ''' True and the second, empty, text when it is False. The item's own column-2 text stays
        ''' unset throughout.
        ''' </summary>
        <Fact>
        Public Sub ListBoxExToggleColumnShowsTheTickText()
            Using lb As New ListBoxEx()
                lb.AddCol(1, 1, 100)
                lb.AddCol(2, 1, 100)
                lb.SetToggleCol(2, "WWW", "")
                Dim objItem = ListItem("", Nothing)
                lb.Items.Add(objItem)
                Using bmp = DrawEntry(lb, 0)
                    Assert.Equal(0, CountDark(bmp, New Rectangle(100, 0, 100, 20)))
                End Using
                objItem.ToggleState = True
                Using bmp = DrawEntry(lb, 0)
                    Assert.True(CountDark(bmp, New Rectangle(100, 0, 100, 20)) > 10)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Both columns are toggle columns. The item is ticked before it is drawn, and the tick
        ''' text must still appear in the second column.
        ''' </summary>
        <Fact>
        Public Sub ListBoxExSecondToggleColumnAlsoShowsTheTickText()
            Using lb As New ListBoxEx()
                lb.AddCol(1, 1, 100)
                lb.AddCol(2, 1, 100)
                lb.SetToggleCol(1, "WWW", "")
                lb.SetToggleCol(2, "WWW", "")
                Dim objItem = ListItem("", Nothing)
                objItem.ToggleState = True
                lb.Items.Add(objItem)
                Using bmp = DrawEntry(lb, 0)
                    Assert.True(CountDark(bmp, New Rectangle(100, 0, 100, 20)) > 10)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' With StringAlignment.Far, WWW must end against the column's right edge at x 200, leaving
        ''' x 100 to 149 blank.
        ''' </summary>
        <Fact>
        Public Sub ListBoxExFarColumnEndsItsTextAtTheColumnsRightEdge()
            Using lb As New ListBoxEx()
                lb.AddCol(1, 1, 100)
                lb.AddCol(2, 1, 100, StringAlignment.Far)
                Dim objItem = ListItem("", Nothing)
                objItem.Item(2, 1) = "WWW"
                lb.Items.Add(objItem)
                Using bmp = DrawEntry(lb, 0)
                    Assert.Equal(0, CountDark(bmp, New Rectangle(0, 0, 150, 20)))
                    Assert.True(CountDark(bmp, New Rectangle(150, 0, 50, 20)) > 10)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' A second row in column 1 is declared at the same 100 px width. The item has text only in
        ''' that row, yet it must still get a positive height and draw within column 1.
        ''' </summary>
        <Fact>
        Public Sub ListBoxExItemWithOnlyItsSecondRowSetIsMeasuredAndDrawn()
            Using lb As New ListBoxEx(), bmp As New Bitmap(10, 10), g = Graphics.FromImage(bmp)
                lb.AddCol(1, 1, 100)
                lb.AddCol(1, 2, 100)
                Dim objItem As New ListBoxEx.ListBoxExItem()
                objItem.Item(1, 2) = "WWW"
                lb.Items.Add(objItem)
                Dim e As New MeasureItemEventArgs(g, 0)
                Raise(lb, "OnMeasureItem", e)
                Assert.True(e.ItemHeight > 0)
                Using bmpItem = DrawEntry(lb, 0)
                    Assert.True(CountDark(bmpItem, New Rectangle(0, 0, 100, 20)) > 10)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' No columns are added here. Measuring still works from the rows the items carry.
        ''' </summary>
        <Fact>
        Public Sub ListBoxExMeasuresEachRowAndAddsThePadding()
            Using lb As New ListBoxEx(), bmp As New Bitmap(10, 10), g = Graphics.FromImage(bmp)
                Dim objOne = ListItem("a", Nothing)
                Dim objTwo = ListItem("a", Nothing)
                objTwo.Item(1, 2) = "b"
                Dim objBig = ListItem("a", Nothing)
                objBig.Item(1, 2) = "b"
                ' The second row of this item uses a 30 pt font, so its height must exceed the
                ' plain two-row item by more than 20 px.
                objBig.RowFontSize(2) = 30
                lb.Items.AddRange({objOne, objTwo, objBig})
                Dim iHeights(2) As Integer
                For i As Integer = 0 To 2
                    Dim e As New MeasureItemEventArgs(g, i)
                    Raise(lb, "OnMeasureItem", e)
                    iHeights(i) = e.ItemHeight
                Next
                ' Two rows measure about twice one row. The 1 px slack allows for rounding of each
                ' row's height.
                Assert.InRange(iHeights(1), 2 * iHeights(0) - 1, 2 * iHeights(0) + 1)
                Assert.True(iHeights(2) > iHeights(1) + 20, "a 30 pt row is taller")
                lb.LinePadding = 4
                Dim ePadded As New MeasureItemEventArgs(g, 0)
                Raise(lb, "OnMeasureItem", ePadded)
                ' LinePadding adds exactly its value to the measured height: one row plus 4.
                Assert.Equal(iHeights(0) + 4, ePadded.ItemHeight)
            End Using
        End Sub

        ''' <summary>
        ''' In MultiSelectMode a click toggles the item at SelectedIndex. Item 0 is a select-all
        ''' item, and it is never returned among the ticked items.
        ''' </summary>
        <Fact>
        Public Sub ListBoxExMultiSelectClickTicksItemsAndSelectAll()
            Using lb As New ListBoxEx() With {.MultiSelectMode = True}
                Dim objAll = ListItem("All", Nothing)
                objAll.SelectAllItem = True
                Dim objItems = {ListItem("a", 1), ListItem("b", 2), ListItem("c", 3)}
                lb.Items.Add(objAll)
                lb.Items.AddRange(objItems)

                ' Index 2 is b, the second data item, because the select-all item sits at index 0.
                lb.SelectedIndex = 2
                Raise(lb, "OnClick", EventArgs.Empty)
                Assert.Equal({objItems(1)}, lb.GetSelectedToggledItems().Cast(Of ListBoxEx.ListBoxExItem))

                lb.SelectedIndex = 0 ' select all ticks every item
                Raise(lb, "OnClick", EventArgs.Empty)
                Assert.True(objItems.All(Function(i) i.ToggleState))
                ' All three data items are returned in list order, without the select-all item.
                Assert.Equal(objItems, lb.GetSelectedToggledItems().Cast(Of ListBoxEx.ListBoxExItem))

                ' Index 1 is a. Unticking it also clears the select-all item, leaving b and c
                ' ticked.
                lb.SelectedIndex = 1 ' unticking one unticks select all
                Raise(lb, "OnClick", EventArgs.Empty)
                Assert.False(objAll.ToggleState)
                Assert.Equal({objItems(1), objItems(2)}, lb.GetSelectedToggledItems().Cast(Of ListBoxEx.ListBoxExItem))
            End Using
        End Sub

        <Fact>
        Public Sub ListBoxExSelectsByItemData()
            Using lb As New ListBoxEx()
                lb.Items.AddRange({ListItem("a", 10), ListItem("b", 20), ListItem("c", 30)})
                ' The setter finds the item whose ItemData equals 20 and selects it, which is
                ' index 1.
                lb.SelectedItemData = 20
                Assert.Equal(1, lb.SelectedIndex)
                Assert.Equal(20, CInt(lb.SelectedItemData))
                ' With all three arguments at 1, the indexer reads b, the text of item 1.
                Assert.Equal("b", lb(1, 1, 1))
            End Using
        End Sub

        '---------------------------------------------------------------- DigiView

        <Fact>
        Public Sub DigiViewShowsEachCharacterInItsNumberedBox()
            ' Three digits in 300 px give one box per 100 px: box 1 is tested at x 10 to 89 and
            ' box 2 at x 110 to 189, below a caption strip at y 3 to 17.
            Using d As New DigiView() With {.Size = New Size(300, 80), .Digits = 3}
                ' Creating the window before any text is set means the first paint shows an empty
                ' display.
                d.CreateControl() ' its window is made with no text set yet
                Using bmp = Paint(d)
                    Assert.Equal(0, CountDark(bmp, New Rectangle(10, 25, 80, 50)))
                End Using
                d.Text = "8"
                Using bmp = Paint(d)
                    Assert.True(CountDark(bmp, New Rectangle(10, 25, 80, 50)) > 5, "first box")
                    Assert.Equal(0, CountDark(bmp, New Rectangle(110, 25, 80, 50)))
                    ' Box 2 stays empty, but its caption above still draws, so the boxes are
                    ' numbered whether or not they hold a character.
                    Assert.True(CountDark(bmp, New Rectangle(110, 3, 80, 15)) > 5, "caption 2")
                End Using
            End Using
        End Sub

        '---------------------------------------------------------------- LcdPanel

        <Fact>
        Public Sub LcdPanelDrawsEachCharacterAsDots()
            ' Height 39 gives 4 px dots on a 5 px pitch; a cell is 5 * 5 + 5 = 30 px wide.
            Using p As New LcdPanel() With {.Size = New Size(500, 39), .ForeColor = Color.Yellow}
                ' A dash lights the fourth dot row of all five columns. On a 5 px pitch the fourth
                ' row spans y 15 to 19, whose centre is 17, while y 2 in the first row stays the
                ' BackColor.
                p.Text = "-"
                Using bmp = Paint(p)
                    For iCol As Integer = 0 To 4 ' the fourth row of every column
                        ' Column iCol's dot centre is at x iCol * 5 + 2.
                        Assert.True(Same(bmp.GetPixel(iCol * 5 + 2, 17), Color.Yellow), "dot " & iCol)
                        Assert.True(Same(bmp.GetPixel(iCol * 5 + 2, 2), p.BackColor), "dark " & iCol)
                    Next
                End Using
                ' A character not in the map keeps its cell empty.
                p.Text = "§-"
                Using bmp = Paint(p)
                    Assert.True(Same(bmp.GetPixel(2, 17), p.BackColor))
                    Assert.True(Same(bmp.GetPixel(30 + 2, 17), Color.Yellow))
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The right part fills the end of a Cols-wide line and the left part is cut to the space
        ''' that remains: 5 + 10 spaces + 5 = 20, or 16 characters + 4. An empty right part leaves
        ''' the left unpadded. A right part of 20 or more characters is dropped. Nothing on the left
        ''' becomes 19 spaces before 9. The result replaces Text.
        ''' </summary>
        <Theory>
        <InlineData("Total", "12.50", "Total          12.50")>
        <InlineData("A very long first part", "1.00", "A very long firs1.00")>
        <InlineData("Total", "", "Total")>
        <InlineData("Total", "12345678901234567890", "Total")>
        <InlineData(Nothing, "9", "                   9")>
        Public Sub LcdPanelRightJustifiesTheSecondPartToCols(szLeft As String, szRight As String, szLine As String)
            Using p As New LcdPanel()
                Assert.Equal(20, p.Cols)
                p.AddLineWithRightJustify(szLeft, szRight)
                Assert.Equal(szLine, p.Text)
            End Using
        End Sub

        ''' <summary>
        ''' Expected counts from the size: 900 by 40 fits 30 cells, which means 30 px per cell, and
        ''' 300 by 100 fits 4. At 5 by 5 the expected count is 20, the same as the default.
        ''' </summary>
        <Theory>
        <InlineData(300, 100, 4)>
        <InlineData(900, 40, 30)>
        <InlineData(5, 5, 20)>
        Public Sub LcdPanelWorksOutHowManyCharactersFit(iWidth As Integer, iHeight As Integer, iCols As Integer)
            Using p As New LcdPanel() With {.Size = New Size(iWidth, iHeight)}
                p.AutoCalcCols()
                Assert.Equal(iCols, p.Cols)
            End Using
        End Sub

        '---------------------------------------------------------------- cLEDDesign

        Private Shared Function LedGrid() As cLEDDesign
            ' Two columns of three rows of 20 px cells.
            Dim l As New cLEDDesign() With {.Size = New Size(40, 60)}
            ' 40 by 60 split into 2 columns and 3 rows gives 20 px cells.
            l.Cols = 2
            l.Rows = 3
            Return l
        End Function

        <Fact>
        Public Sub LedDesignClickTogglesADot()
            Using l = LedGrid()
                ' x 30, y 50 is column 2, row 3. The string lists column 1 top to bottom and then
                ' column 2, so this dot is the last character.
                Down(l, 30, 50)
                Assert.Equal("000001", l.GetCharString())
                Using bmp = Paint(l)
                    ' A lit dot paints LightGreen across its cell, and the unlit cell at 10,10
                    ' does not.
                    Assert.True(Same(bmp.GetPixel(30, 50), Color.LightGreen))
                    Assert.False(Same(bmp.GetPixel(10, 10), Color.LightGreen))
                End Using
                ' A second click on the same dot turns it off again.
                Down(l, 30, 50)
                Assert.Equal("000000", l.GetCharString())
            End Using
        End Sub

        ''' <summary>
        ''' Characters are read column by column into the six dots. A short string leaves the rest
        ''' off, a seventh character is ignored, and x counts as off, so x1 lights only the second
        ''' dot.
        ''' </summary>
        <Theory>
        <InlineData("101001", "101001")>
        <InlineData("1", "100000")>
        <InlineData("1111111", "111111")>
        <InlineData("x1", "010000")>
        Public Sub LedDesignLoadsAndWritesColumnByColumn(szIn As String, szOut As String)
            Using l = LedGrid()
                l.LoadFromCharString(szIn)
                Assert.Equal(szOut, l.GetCharString())
                l.Clear()
                Assert.Equal("000000", l.GetCharString())
            End Using
        End Sub

        '---------------------------------------------------------------- ScrollBarEx

        ''' <summary>200 by 20: 20 px arrows and eight 20 px steps between them.</summary>
        Private Shared Function HScroll() As ScrollBarEx
            ' At 200 px, 20 px arrows at both ends leave 160 px of track, split into 8 steps of 20
            ' px. Step k, counted from 0, spans x 20 + 20k to 39 + 20k.
            Dim s As New ScrollBarEx() With {.Size = New Size(200, 20)}
            s.Items = 8
            Return s
        End Function

        ''' <summary>
        ''' Events report the 1-based item and CurrentValue the 0-based one: events 2, 3, 2 leave
        ''' CurrentValue at 1. The left arrow at item 1 and the right arrow at the last item, 7,
        ''' change nothing.
        ''' </summary>
        <Fact>
        Public Sub ScrollBarArrowsStepWithinTheItems()
            Using s = HScroll()
                Dim lstValues As New List(Of Integer)
                AddHandler s.ValueChanged, Sub(o, e) lstValues.Add(e.Value)
                Tap(s, 10, 10) ' already at the first item
                Tap(s, 190, 10)
                Tap(s, 190, 10)
                Tap(s, 10, 10)
                Assert.Equal({2, 3, 2}, lstValues) ' 1-based
                Assert.Equal(1, s.CurrentValue)
                s.CurrentValue = 7
                Tap(s, 190, 10)
                Assert.Equal(7, s.CurrentValue)
            End Using
        End Sub

        <Fact>
        Public Sub ScrollBarTrackJumpsAndDrags()
            Using s = HScroll()
                ' (130 - 20) \ 20 = 5, the sixth step counted from 0.
                Down(s, 130, 10) ' the sixth step
                Assert.Equal(5, s.CurrentValue)
                ' While the button is held, moving to x 50 gives (50 - 20) \ 20 = 1.
                Move(s, 50, 10)
                Assert.Equal(1, s.CurrentValue)
                Up(s, 50, 10)
                ' Once the button is released, movement no longer drives the value.
                Move(s, 150, 10) ' no longer held
                Assert.Equal(1, s.CurrentValue)
                Using bmp = Paint(s)
                    ' The block is drawn over step 1 at x 40 to 59, and step 5 shows the plain
                    ' BackColor.
                    Assert.False(Same(bmp.GetPixel(50, 10), s.BackColor), "block")
                    Assert.True(Same(bmp.GetPixel(130, 10), s.BackColor), "free track")
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The vertical bar uses the same geometry along y. At value 0 the block covers y 20 to 39,
        ''' a press at y 130 gives 5, and the bottom arrow at y 190 steps to 6.
        ''' </summary>
        <Fact>
        Public Sub ScrollBarVerticalRunsTopToBottom()
            Using s As New ScrollBarEx() With {.ScrollType = ScrollBarEx.eScrollType.eVScroll, .Size = New Size(20, 200)}
                s.Items = 8
                Using bmp = Paint(s)
                    Assert.False(Same(bmp.GetPixel(10, 30), s.BackColor), "block at the top")
                End Using
                Down(s, 10, 130)
                Up(s, 10, 130)
                Assert.Equal(5, s.CurrentValue)
                Using bmp = Paint(s)
                    Assert.True(Same(bmp.GetPixel(10, 30), s.BackColor), "top step free")
                    Assert.False(Same(bmp.GetPixel(10, 130), s.BackColor), "block moved down")
                End Using
                Tap(s, 10, 190) ' down arrow
                Assert.Equal(6, s.CurrentValue)
            End Using
        End Sub

        ''' <summary>
        ''' A held arrow changes more than 50 of the 400 pixels in its 20 by 20 square. After
        ''' release it must match the first paint exactly.
        ''' </summary>
        <Fact>
        Public Sub ScrollBarDrawsAHeldArrowPressed()
            Using s = HScroll()
                Dim rArrow As New Rectangle(0, 0, 20, 20)
                Using bmpNormal = Paint(s)
                    Down(s, 10, 10)
                    Using bmpHeld = Paint(s)
                        Assert.True(CountDiff(bmpNormal, bmpHeld, rArrow) > 50)
                    End Using
                    Up(s, 10, 10)
                    Using bmpUp = Paint(s)
                        Assert.Equal(0, CountDiff(bmpNormal, bmpUp, rArrow))
                    End Using
                End Using
            End Using
        End Sub

        '---------------------------------------------------------------- SlideMenu

        <Fact>
        Public Sub SlideMenuShowsItsItemsSideBySide()
            ' Three items in view over 300 px give 100 px slots. Two items fill the first two
            ' slots and leave the third blank.
            Using m As New SlideMenu() With {.Size = New Size(300, 40)}
                m.ItemsInView = 3
                m.AddItem(0, New SlideMenu.SlideMenuItem() With {.Text = "One"})
                m.AddItem(1, New SlideMenu.SlideMenuItem() With {.Text = "Two"})
                Using bmp = Paint(m)
                    Assert.True(CountDark(bmp, New Rectangle(10, 5, 80, 30)) > 5)
                    Assert.True(CountDark(bmp, New Rectangle(110, 5, 80, 30)) > 5)
                    Assert.Equal(0, CountDark(bmp, New Rectangle(210, 5, 80, 30))) ' no third item
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Four items and three slots at x 0, 100 and 200. A click on the right-hand slot moves
        ''' that item into the centre slot, and a click on the centre item leaves it there.
        ''' </summary>
        <Fact>
        Public Sub SlideMenuSlidesAClickedSideItemToTheCentreAndLeavesTheCentreOneThere()
            Using m As New SlideMenu() With {.Size = New Size(300, 40)}
                m.ItemsInView = 3
                Dim arrItems = Enumerable.Range(0, 4).Select(Function(i) New SlideMenu.SlideMenuItem() With {.Text = "Item" & i}).ToArray()
                For i As Integer = 0 To 3
                    m.AddItem(i, arrItems(i))
                Next
                ' Item positions are read from Rect only after a paint, so each click is followed
                ' by one.
                Paint(m).Dispose()
                Down(m, 250, 20)                   ' Item2, in the right slot
                Paint(m).Dispose()
                Assert.Equal(100, arrItems(2).Rect.X)
                Down(m, 150, 20)
                Paint(m).Dispose()
                Assert.Equal(100, arrItems(2).Rect.X)
            End Using
        End Sub

        '---------------------------------------------------------------- SlidingButtonControl

        ''' <summary>300 by 60 with ten 56 px buttons at x 2, 60, 118 ...</summary>
        Private Shared Function Strip(f As Form) As SlidingButtonControl
            ' The strip is placed on f, and each test shows that form before the buttons are
            ' tapped or dragged. With ten buttons the strip is 582 px long, wider than the 300 px
            ' control, so it can scroll.
            Dim s As New SlidingButtonControl() With {.Size = New Size(300, 60)}
            f.Controls.Add(s)
            For i As Integer = 1 To 10
                s.AddButton(New SlidingButtonControl.cSlidingButton() With {.m_szKeyText = "K" & i, .m_fsThemeColour = Color.SteelBlue})
            Next
            Return s
        End Function

        Private Shared Function TappedKey(s As SlidingButtonControl, x As Integer) As String
            Dim szKey As String = Nothing
            ' Keeps the handler in a variable so the same delegate can be removed after the tap.
            ' The result stays Nothing when no click is raised.
            Dim h As SlidingButtonControl.OnButtonClickEventHandler = Sub(o, e) szKey = e.Button.m_szKeyText
            AddHandler s.OnButtonClick, h
            Tap(s, x, 30)
            ' Removing the handler keeps later calls from recording into an earlier call's
            ' variable.
            RemoveHandler s.OnButtonClick, h
            Return szKey
        End Function

        ''' <summary>A slow drag: held for over 200 ms, so it does not glide on.</summary>
        Private Shared Sub Drag(s As SlidingButtonControl, x1 As Integer, x2 As Integer)
            Down(s, x1, 30)
            Move(s, x2, 30)
            ' Waiting 250 ms between the last move and the release keeps the drag from counting as
            ' a flick.
            Threading.Thread.Sleep(250)
            Up(s, x2, 30)
        End Sub

        ''' <summary>
        ''' x 70 lies in the second button (60 to 115) and x 10 in the first (2 to 57).
        ''' </summary>
        <Fact>
        Public Sub SlidingButtonTapRaisesTheButtonUnderIt()
            Using f As New Form() With {.ClientSize = New Size(400, 100)}
                Dim s = Strip(f)
                f.Show()
                Assert.Equal("K2", TappedKey(s, 70))
                Assert.Equal("K1", TappedKey(s, 10))
            End Using
        End Sub

        ''' <summary>
        ''' A 50 px drag to the left must raise no click. Afterwards x 20 shows what was at x 70,
        ''' the second button.
        ''' </summary>
        <Fact>
        Public Sub SlidingButtonDragMovesTheStripWithoutAClick()
            Using f As New Form() With {.ClientSize = New Size(400, 100)}
                Dim s = Strip(f)
                f.Show()
                Dim iClicks As Integer = 0
                AddHandler s.OnButtonClick, Sub() iClicks += 1
                Drag(s, 200, 150)
                Assert.Equal(0, iClicks)
                ' Lets the control settle before the tap that checks the new position.
                Pump(300)
                ' Moved 50 px left: x 20 now shows the second button.
                Assert.Equal("K2", TappedKey(s, 20))
            End Using
        End Sub

        ''' <summary>
        ''' Dragging 40 px to the right past the start leaves a gap at x 20. The strip must return
        ''' on its own within 3 s, after which x 70 is the second button again.
        ''' </summary>
        <Fact>
        Public Sub SlidingButtonSpringsBackWhenPulledPastTheStart()
            Using f As New Form() With {.ClientSize = New Size(400, 100)}
                Dim s = Strip(f)
                f.Show()
                Drag(s, 100, 140)
                Using bmp = Paint(s)
                    Assert.True(Same(bmp.GetPixel(20, 30), s.BackColor), "gap at the left")
                End Using
                Assert.True(WaitFor(Function()
                                        Using bmp = Paint(s)
                                            Return Not Same(bmp.GetPixel(20, 30), s.BackColor)
                                        End Using
                                    End Function, 3000), "pulled back")
                Pump(300)
                Assert.Equal("K2", TappedKey(s, 70))
            End Using
        End Sub

        ''' <summary>
        ''' At 600 px the control is wider than the 582 px strip. Even so, a drag to the right must
        ''' spring back until x 6, inside the first button at x 2, is covered again.
        ''' </summary>
        <Fact>
        Public Sub SlidingButtonStripNarrowerThanTheControlSpringsBackToTheStart()
            Using f As New Form() With {.ClientSize = New Size(700, 100)}
                Dim s = Strip(f)
                s.Width = 600 ' ten buttons take 582 px
                f.Show()
                Drag(s, 100, 140)
                Assert.True(WaitFor(Function()
                                        Using bmp = Paint(s)
                                            Return Not Same(bmp.GetPixel(6, 30), s.BackColor)
                                        End Using
                                    End Function, 3000), "first button back at x 2")
            End Using
        End Sub

        ''' <summary>
        ''' The release comes right after the move with no pause, so the strip keeps moving. A later
        ''' paint must differ from the one taken at release within 2 s.
        ''' </summary>
        <Fact>
        Public Sub SlidingButtonFlickGlidesOnAfterRelease()
            Using f As New Form() With {.ClientSize = New Size(400, 100)}
                Dim s = Strip(f)
                f.Show()
                Down(s, 200, 30)
                Move(s, 100, 30)
                Up(s, 100, 30)
                Using bmpReleased = Paint(s)
                    Assert.True(WaitFor(Function()
                                            Using bmp = Paint(s)
                                                Return CountDiff(bmpReleased, bmp, New Rectangle(0, 0, 300, 60)) > 0
                                            End Using
                                        End Function, 2000), "still moving")
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The control is 40 px high, and this test expects each button to add 38 px after a 2 px
        ''' start. Buttons are numbered 1, 2 and 3 in the order added. After removing one the width
        ''' shrinks by 38, and removing all gives 0.
        ''' </summary>
        <Fact>
        Public Sub SlidingButtonWidthFollowsItsButtons()
            Using s As New SlidingButtonControl() With {.Size = New Size(300, 40)}
                Dim objButtons As New List(Of SlidingButtonControl.cSlidingButton)
                For i As Integer = 1 To 3
                    objButtons.Add(New SlidingButtonControl.cSlidingButton())
                    s.AddButton(objButtons.Last())
                Next
                Assert.Equal(3 * 38 + 2, s.MaxControlWidth)
                Assert.Equal({1, 2, 3}, objButtons.Select(Function(b) b.m_iKeyno))
                s.RemoveButton(objButtons(1))
                Assert.Equal(2 * 38 + 2, s.MaxControlWidth)
                s.RemoveAllButtons()
                Assert.Equal(0, s.MaxControlWidth)
            End Using
        End Sub

        '---------------------------------------------------------------- UpDownEx

        ''' <summary>80 by 100, buttons on top and bottom: up 0-29, text, down 71-100.</summary>
        Private Shared Function Spinner() As UpDownEx
            ' 80 by 100 with buttons above and below the text. BeepDisabled keeps taps silent.
            Return New UpDownEx() With {.Size = New Size(80, 100), .BeepDisabled = True, .ButtonColour = Color.LightGray}
        End Function

        ''' <summary>
        ''' The default list runs from 0 to 9 and wraps at both ends. Each button press raises both
        ''' events with the new text.
        ''' </summary>
        <Fact>
        Public Sub UpDownButtonsStepAndWrap()
            Using u = Spinner()
                Dim lstChanged As New List(Of String), lstPressed As New List(Of String)
                AddHandler u.onValueChanged, Sub(o, e) lstChanged.Add(e.Text)
                AddHandler u.onButtonPressed, Sub(o, e) lstPressed.Add(e.Text)
                Tap(u, 40, 10)  ' up
                Tap(u, 40, 85)  ' down
                Tap(u, 40, 85)  ' down past 0 wraps to 9
                Assert.Equal({"1", "0", "9"}, lstChanged)
                Assert.Equal({"1", "0", "9"}, lstPressed)
                Assert.Equal(9L, u.Value)
                Tap(u, 40, 10)  ' up past 9 wraps to 0
                Assert.Equal(0L, u.Value)
            End Using
        End Sub

        ''' <summary>
        ''' Two 20 px buttons sit at the left (x 0 to 19) or the right (x 100 to 119) of a 120 by 40
        ''' control, up in the top half and down in the bottom half. A tap on the text area between
        ''' them must not change the value.
        ''' </summary>
        <Theory>
        <InlineData(UpDownEx.eButtonPos.eLeft, 10, 60)>
        <InlineData(UpDownEx.eButtonPos.eRight, 110, 50)>
        Public Sub UpDownSideButtonsStackUpOverDown(ePos As UpDownEx.eButtonPos, iButtonX As Integer, iTextX As Integer)
            ' 120 by 40: two 20 px square buttons, up above down.
            Using u As New UpDownEx() With {.Size = New Size(120, 40), .BeepDisabled = True, .ButtonPosition = ePos}
                Tap(u, iButtonX, 10)
                Assert.Equal(1L, u.Value)
                Tap(u, iTextX, 20) ' the text is no button
                Tap(u, iButtonX, 30)
                Tap(u, iButtonX, 30)
                Assert.Equal(9L, u.Value)
            End Using
        End Sub

        ''' <summary>
        ''' The form is shown before the button is held. A held up button steps once at once, then
        ''' repeats until the value reaches at least 3. After release the value must stay the same
        ''' for 1.3 s.
        ''' </summary>
        <Fact>
        Public Sub UpDownHeldButtonRepeats()
            Using f As New Form(), u = Spinner()
                f.Controls.Add(u)
                f.Show()
                Down(u, 40, 10)
                Assert.Equal(1L, u.Value)
                Assert.True(WaitFor(Function() u.Value >= 3, 3000), "repeats while held: " & u.Value)
                Up(u, 40, 10)
                Dim lStopped As Long = u.Value
                Pump(1300)
                Assert.Equal(lStopped, u.Value)
            End Using
        End Sub

        ''' <summary>
        ''' Reads real screen pixels, so the form is placed at 0,0 and shown. The text area at 10,35
        ''' (60 by 30) lies between the two 30 px buttons. The test needs that part of the screen to
        ''' show this window.
        ''' </summary>
        <Fact>
        Public Sub UpDownShowsTheNewValueOnScreen()
            Using f As New Form() With {.StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0), .ClientSize = New Size(200, 200)}, u = Spinner()
                f.Controls.Add(u)
                f.Show()
                u.Focus()
                Pump(300)
                Dim rText As New Rectangle(u.PointToScreen(New Point(10, 35)), New Size(60, 30))
                Using bmpBefore As New Bitmap(60, 30), bmpAfter As New Bitmap(60, 30)
                    Using g = Graphics.FromImage(bmpBefore)
                        g.CopyFromScreen(rText.Location, Point.Empty, rText.Size)
                    End Using
                    ' The starting value 0 must already show as dark text on the screen.
                    Assert.True(CountDark(bmpBefore, New Rectangle(0, 0, 60, 30)) > 5, "0 shown")
                    Tap(u, 40, 10)
                    Pump(300)
                    Using g = Graphics.FromImage(bmpAfter)
                        g.CopyFromScreen(rText.Location, Point.Empty, rText.Size)
                    End Using
                    ' After one step up, the screen text must change.
                    Assert.True(CountDiff(bmpBefore, bmpAfter, New Rectangle(0, 0, 60, 30)) > 5, "1 shown")
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' InitRange(1, 31, 15) loads the items 1 to 31 with 15 current. The drop button at x 100
        ''' opens ten 40 px rows, giving a 400 px height, with 15 on the row starting at y 42, 16 at
        ''' 82 and 17 at 122.
        ''' </summary>
        <Fact>
        Public Sub UpDownDropDownListPicksARow()
            Using f As New Form() With {.ClientSize = New Size(400, 600)}, u As New UpDownEx() With {.Size = New Size(120, 40), .BeepDisabled = True, .ButtonPosition = UpDownEx.eButtonPos.eDropDown}
                f.Controls.Add(u)
                f.Show()
                u.InitRange(1, 31, 15)
                Dim lstChanged As New List(Of String)
                AddHandler u.onValueChanged, Sub(o, e) lstChanged.Add(e.Text)
                Tap(u, 100, 20) ' the drop button opens ten rows of 40
                Assert.Equal(400, u.Height)
                Paint(u).Dispose() ' rows at 42, 82, 122 ... from the current item
                ' y 140 falls in the row from 122, so 17. A single tap changes the value but
                ' leaves the list open.
                Tap(u, 40, 140)
                Assert.Equal({"17"}, lstChanged)
                Assert.Equal(400, u.Height) ' still open
                ' A double click on the same row closes the list back to 40 px and keeps 17.
                Raise(u, "OnMouseDoubleClick", Args(40, 140))
                Assert.Equal(40, u.Height)
                Assert.Equal(17L, u.Value)
            End Using
        End Sub

        ''' <summary>
        ''' x 100 on the open list holds the scroll keys: at y 380 the list moves one item down and
        ''' at y 60 one item up. x 40 at y 60 is the first row. From 15, one step down gives 16 and
        ''' two steps up give 14.
        ''' </summary>
        <Fact>
        Public Sub UpDownDropDownScrollKeysMoveTheList()
            Using f As New Form() With {.ClientSize = New Size(400, 600)}, u As New UpDownEx() With {.Size = New Size(120, 40), .BeepDisabled = True, .ButtonPosition = UpDownEx.eButtonPos.eDropDown}
                f.Controls.Add(u)
                f.Show()
                u.InitRange(1, 31, 15)
                Tap(u, 100, 20)   ' open: 15 is the first row
                Tap(u, 100, 380)  ' scroll-down key at the bottom right
                Paint(u).Dispose()
                Tap(u, 40, 60)
                Assert.Equal(16L, u.Value)
                Tap(u, 100, 60)   ' scroll-up key below the drop button
                Tap(u, 100, 60)
                Paint(u).Dispose()
                Tap(u, 40, 60)
                Assert.Equal(14L, u.Value)
            End Using
        End Sub

        ''' <summary>
        ''' With five items and ten rows, the list starts at item 1 rather than at the current 3, so
        ''' the second row at y 82 to 121 is 2. After ClearItem and a list with no current item, the
        ''' first row is 1.
        ''' </summary>
        <Fact>
        Public Sub UpDownDropDownStartsAtTheFirstRowWhenTheCurrentItemCannotBeTheTop()
            Using f As New Form() With {.ClientSize = New Size(400, 600)}, u As New UpDownEx() With {.Size = New Size(120, 40), .BeepDisabled = True, .ButtonPosition = UpDownEx.eButtonPos.eDropDown}
                f.Controls.Add(u)
                f.Show()
                u.InitRange(1, 5, 3)  ' fewer items than the ten rows
                Tap(u, 100, 20)
                Paint(u).Dispose()
                Tap(u, 40, 100)       ' the second row
                Assert.Equal(2L, u.Value)
                Tap(u, 100, 20)       ' closes
                u.ClearItem()
                u.InitRange(1, 20)    ' a long list with no current item
                Tap(u, 100, 20)
                Paint(u).Dispose()
                Tap(u, 40, 60)        ' the first row
                Assert.Equal(1L, u.Value)
            End Using
        End Sub

        <Fact>
        Public Sub UpDownDropDownFitsInsideItsParent()
            ' The control sits at y 60 in a form with only 300 px of client height, too little for
            ' ten rows.
            Using f As New Form() With {.ClientSize = New Size(400, 300)}, u As New UpDownEx() With {.Bounds = New Rectangle(0, 60, 120, 40), .BeepDisabled = True, .ButtonPosition = UpDownEx.eButtonPos.eDropDown}
                f.Controls.Add(u)
                f.Show()
                Tap(u, 100, 20)
                ' Top + (n + 1) * 40 must stay within the parent height less 20.
                Dim iRows As Integer = (f.Height - 20 - 60 - 40) \ 40
                Assert.True(iRows < 10, "the parent is too short for ten rows")
                Assert.Equal(iRows, u.MaxDropItems)
                Assert.Equal(iRows * 40, u.Height)
                Tap(u, 100, 20) ' closes again
                Assert.Equal(40, u.Height)
            End Using
        End Sub

        ''' <summary>
        ''' A negative wheel delta steps down and a positive one steps up, wrapping like the
        ''' buttons: 0 goes to 9 and back to 0.
        ''' </summary>
        <Fact>
        Public Sub UpDownWheelStepsLikeTheButtons()
            Using u = Spinner()
                Raise(u, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 40, 50, -120))
                Assert.Equal(9L, u.Value)
                Raise(u, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 40, 50, 120))
                Assert.Equal(0L, u.Value)
            End Using
        End Sub

        ''' <summary>
        ''' The third argument of InitRange makes 15 current, and its ItemData holds the number 15.
        ''' Setting a value finds the item with that value. A value not in the list, 99, is ignored.
        ''' InitYears then loads 21 items, the first ten years before the current year.
        ''' </summary>
        <Fact>
        Public Sub UpDownValueSelectsTheMatchingItem()
            Using u As New UpDownEx()
                u.InitRange(1, 31, 15)
                Assert.Equal(15L, u.Value)
                Assert.Equal(15, CInt(u.SelectedItem.ItemData))
                u.Value = 20
                Assert.Equal("20", u.SelectedItem.Text)
                u.Value = 99 ' not in the list
                Assert.Equal(20L, u.Value)
                u.InitYears()
                Assert.Equal(21, u.Items.Count)
                Assert.Equal(CStr(Date.Now.Year - 10), CType(u.Items(0), UpDownEx.UpDownExArgs).Text)
            End Using
        End Sub
    End Class
End Namespace
