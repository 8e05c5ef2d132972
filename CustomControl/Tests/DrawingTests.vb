Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports CustomControl
Imports Xunit

Namespace Tests
    ''' <summary>
    ''' The colour and fill rules the themes rest on, the themes themselves through cUtils.DrawButton,
    ''' and the controls of the drawing core: fsButton, cBaseDraw, RoundedPanel, ComboBoxEx2 with
    ''' ComboBoxExItem, ButtonOptionsList's scroll repeat and the screen-saver type combo.
    ''' </summary>
    Public Class DrawingTests

        ''' <summary>
        ''' Background that every drawing test clears to first, so CountOther(bmp, Back) counts
        ''' exactly the pixels a drawing call changed; a 100 x 60 key has 6000 pixels in all.
        ''' </summary>
        Private Shared ReadOnly Back As Color = Color.FromArgb(255, 0, 255)

        ''' <summary>Number of pixels of bmp that differ from c.</summary>
        Private Shared Function CountOther(bmp As Bitmap, c As Color) As Integer
            ' Visits every pixel once with GetPixel, column by column, and counts those that Same
            ' does not match to c, so the result runs from 0 (untouched) to Width * Height (fully
            ' covered).
            Dim n As Integer = 0
            For x As Integer = 0 To bmp.Width - 1
                For y As Integer = 0 To bmp.Height - 1
                    If Not Same(bmp.GetPixel(x, y), c) Then n += 1
                Next
            Next
            Return n
        End Function

        '---------------------------------------------------------------- colour rules

        <Theory>
        <InlineData(0, 255, 255, 255)>
        <InlineData(100, 0, 0, 0)>
        <InlineData(50, 128, 128, 128)>
        Public Sub OpacityMixBlendsTheSecondColourOverTheFirstByPercent(pct As Integer, r As Integer, g As Integer, b As Integer)
            ' The three cases trace the blend of black over white: 0 % keeps white (255), 100 %
            ' gives black (0), 50 % gives about 128; the one-step tolerance per channel lets a
            ' rounding to 127 or 129 pass.
            Dim c As Color = OpacityMix(Color.White, Color.Black, pct)
            Assert.InRange(CInt(c.R), r - 1, r + 1)
            Assert.InRange(CInt(c.G), g - 1, g + 1)
            Assert.InRange(CInt(c.B), b - 1, b + 1)
            ' The mix must come out fully opaque whatever the percentage.
            Assert.Equal(255, CInt(c.A))
        End Sub

        <Fact>
        Public Sub DarkenAndBrightenMoveEveryChannelTheRightWay()
            ' Each channel starts well away from 0 and 255, so a change in either direction can
            ' show on every channel.
            Dim c As Color = Color.FromArgb(100, 150, 200)
            Dim d As Color = DarkenColour(c, 10)
            Dim l As Color = BrightenColour(c, 10)
            Assert.True(d.R < c.R AndAlso d.G < c.G AndAlso d.B < c.B, "darker: " & d.ToString())
            Assert.True(l.R > c.R AndAlso l.G > c.G AndAlso l.B > c.B, "lighter: " & l.ToString())
            ' A bigger amount goes further.
            Assert.True(DarkenColour(c, 30).G < d.G)
            ' The amount is graded, not a fixed step: 30 must move the green channel further than
            ' 10 in both directions.
            Assert.True(BrightenColour(c, 30).G > l.G)
        End Sub

        <Fact>
        Public Sub FillRoundedRectangleLeavesTheCornersUnpainted()
            ' The rounded fill covers the whole 40 x 30 bitmap, so only the radius-6 corners may
            ' stay white.
            Using bmp As New Bitmap(40, 30), g = Graphics.FromImage(bmp), b As New SolidBrush(Color.Black)
                g.Clear(Color.White)
                FillRoundedRectangle(b, 6, New Rectangle(0, 0, 40, 30), g)
                For Each p In {New Point(0, 0), New Point(39, 0), New Point(0, 29), New Point(39, 29)}
                    ' R > 200 rather than exactly white leaves room for antialiased edge pixels
                    ' that are partly covered.
                    Assert.True(bmp.GetPixel(p.X, p.Y).R > 200, "corner " & p.ToString())
                Next
                ' Both the centre and a pixel one row down on the straight top edge must be pure
                ' black, so the rounding stays confined to the corners.
                Assert.True(Same(bmp.GetPixel(20, 15), Color.Black))
                Assert.True(Same(bmp.GetPixel(20, 1), Color.Black), "the straight top edge is filled")
            End Using
        End Sub

        <Fact>
        Public Sub ClearControlBackgroundClearsToTheColourOrToTheParentWhenTransparent()
            Using bmp As New Bitmap(20, 20), g = Graphics.FromImage(bmp), parent As New Panel()
                g.Clear(Color.Red)
                ' An opaque colour is painted as given, with no parent needed.
                ClearControlBackground(g, Color.Blue, Nothing, New Rectangle(0, 0, 20, 20))
                Assert.True(Same(bmp.GetPixel(10, 10), Color.Blue))
                parent.BackColor = Color.Green
                ' Transparent gives way to the parent's BackColor, here green over the earlier
                ' blue.
                ClearControlBackground(g, Color.Transparent, parent, New Rectangle(0, 0, 20, 20))
                Assert.True(Same(bmp.GetPixel(10, 10), Color.Green))
                ' Callers pass the buffer's Graphics unchecked.
                ClearControlBackground(Nothing, Color.Blue, Nothing, New Rectangle(0, 0, 20, 20))
            End Using
        End Sub

        <Fact>
        Public Sub MeasureStringExtendWrapsToTheWidthUnlessAskedNotTo()
            ' The 10 x 10 bitmap only supplies a Graphics to measure with; nothing is drawn on it.
            Using bmp As New Bitmap(10, 10), g = Graphics.FromImage(bmp), f As New Font(FontFamily.GenericSansSerif, 10)
                Dim szText As String = "one two three four five six seven eight"
                ' Same text and width 60, with the last argument switched: False wraps at the
                ' width, True keeps one line; the checks compare the height against the returned
                ' line height.
                Dim wrapped = MeasureStringExtend(g, szText, f, 60, False)
                Dim single1 = MeasureStringExtend(g, szText, f, 60, True)
                Assert.True(wrapped.szSize.Height >= 2 * wrapped.sLineHeight, "several lines")
                Assert.True(wrapped.szSize.Width <= 60, "no line wider than the width: " & wrapped.szSize.Width)
                Assert.True(single1.szSize.Height < 2 * single1.sLineHeight, "one line")
            End Using
        End Sub

        '---------------------------------------------------------------- themes

        Public Shared Function AllThemes() As IEnumerable(Of Object())
            ' One object array per enum value, so the theory runs once for each theme, including
            ' any added to fsButton.Themes later.
            Return [Enum].GetValues(GetType(fsButton.Themes)).Cast(Of fsButton.Themes).Select(Function(t) New Object() {t})
        End Function

        ''' <summary>
        ''' Returns a 100 x 60 bitmap the caller owns and disposes, holding the key captioned "Key"
        ''' in the given theme and state, with a SteelBlue face colour and black text over the Back
        ''' colour.
        ''' </summary>
        Private Shared Function DrawKey(eTheme As fsButton.Themes, eState As Theme.States) As Bitmap
            Dim bmp As New Bitmap(100, 60)
            Using g = Graphics.FromImage(bmp), f As New Font(FontFamily.GenericSansSerif, 10)
                g.Clear(Back)
                Theme.cUtils.DrawButton(g, "Key", "", "", eTheme, 0, 0, 100, 60, eState, Color.SteelBlue, Color.Black, False,
                                        Theme.ImagePosition.CentreNoSizing, Nothing, False, f, False, Theme.TextAlignment.Centre, Nothing, Nothing)
            End Using
            Return bmp
        End Function

        <Theory>
        <MemberData(NameOf(AllThemes))>
        Public Sub EveryThemeDrawsAButton(eTheme As fsButton.Themes)
            ' The threshold of 3000 asks for more than half of the 6000 pixels; NoTheme only has
            ' to show its caption, so 20 changed pixels suffice.
            Using bmp = DrawKey(eTheme, Theme.States.Normal)
                ' Most of the 6000 pixels are the face, not the background. NoTheme fills no face
                ' by design: only its caption shows.
                Assert.True(CountOther(bmp, Back) > If(eTheme = fsButton.Themes.NoTheme, 20, 3000), eTheme.ToString())
            End Using
        End Sub

        <Fact>
        Public Sub BottomRightTextIsDrawnAtTheRight()
            ' Nothing and "" drive the two DrawButton calls, one without the trailing argument and
            ' one with an empty string, and both must place "99" the same way.
            For Each szTopLeft In {Nothing, ""}
                Using bmp As New Bitmap(200, 60), g = Graphics.FromImage(bmp), f As New Font(FontFamily.GenericSansSerif, 12)
                    g.Clear(Color.White)
                    If szTopLeft Is Nothing Then
                        Theme.cUtils.DrawButton(g, "", "", "99", fsButton.Themes.NoTheme, 0, 0, 200, 60, Theme.States.Normal, Color.White, Color.Black, False,
                                                Theme.ImagePosition.CentreNoSizing, Nothing, False, f, False, Theme.TextAlignment.Centre, Nothing, Nothing)
                    Else
                        Theme.cUtils.DrawButton(g, "", "", "99", fsButton.Themes.NoTheme, 0, 0, 200, 60, Theme.States.Normal, Color.White, Color.Black, False,
                                                Theme.ImagePosition.CentreNoSizing, Nothing, False, f, False, Theme.TextAlignment.Centre, Nothing, Nothing, szTopLeft)
                    End If
                    ' Counts dark pixels (red below 128) in the bottom band, rows 38 to 59, split
                    ' at the middle column 100; the text must fall wholly in the right half.
                    Dim iLeft As Integer = 0, iRight As Integer = 0
                    For x As Integer = 0 To 199
                        For y As Integer = 38 To 59
                            If bmp.GetPixel(x, y).R < 128 Then If x < 100 Then iLeft += 1 Else iRight += 1
                        Next
                    Next
                    Assert.True(iRight > 0 AndAlso iLeft = 0, "left " & iLeft & ", right " & iRight)
                End Using
            Next
        End Sub

        <Theory>
        <InlineData(fsButton.Themes.SoftGlassXP)>
        <InlineData(fsButton.Themes.Aqua)>
        <InlineData(fsButton.Themes.Hover3D)>
        <InlineData(fsButton.Themes.OfficeXP)>
        <InlineData(fsButton.Themes.Office2003)>
        <InlineData(fsButton.Themes.Macintosh)>
        Public Sub PressedAndDisabledLooksDifferFromNormal(eTheme As fsButton.Themes)
            ' The same key drawn three times, normal, pressed and disabled, so pixels can be
            ' compared at equal positions.
            Using n = DrawKey(eTheme, Theme.States.Normal), d = DrawKey(eTheme, Theme.States.MouseDown), x = DrawKey(eTheme, Theme.States.Disabled)
                ' Pressed passes if any one of three points differs from normal: lower face, upper
                ' face or left edge, so each theme may mark the press in any of these places.
                Assert.False(Same(n.GetPixel(50, 45), d.GetPixel(50, 45)) AndAlso Same(n.GetPixel(50, 15), d.GetPixel(50, 15)) AndAlso Same(n.GetPixel(1, 30), d.GetPixel(1, 30)), "pressed")
                ' Disabled is checked at the lower face point alone.
                Assert.False(Same(n.GetPixel(50, 45), x.GetPixel(50, 45)), "disabled")
            End Using
        End Sub

        <Fact>
        Public Sub WindowsXPDrawsABodyUnderTheMouse()
            ' (50, 30) is the centre of the 100 x 60 key.
            Using n = DrawKey(fsButton.Themes.WindowsXP, Theme.States.Normal), o = DrawKey(fsButton.Themes.WindowsXP, Theme.States.MouseOver)
                ' Not the dark blue base alone: a light face, unlike the normal body.
                Assert.True(o.GetPixel(50, 30).GetBrightness() > 0.5, o.GetPixel(50, 30).ToString())
                Assert.False(Same(n.GetPixel(50, 30), o.GetPixel(50, 30)), "differs from normal")
            End Using
        End Sub

        <Fact>
        Public Sub WindowsXPHoverBodyStaysInsideAButtonAwayFromTheOrigin()
            ' The button sits at (20, 20) inside a 140 x 100 bitmap, leaving a 20-pixel margin on
            ' every side.
            Using bmp As New Bitmap(140, 100), g = Graphics.FromImage(bmp), f As New Font(FontFamily.GenericSansSerif, 10)
                g.Clear(Back)
                Theme.cUtils.DrawButton(g, "", "", "", fsButton.Themes.WindowsXP, 20, 20, 100, 60, Theme.States.MouseOver, Color.SteelBlue, Color.Black, False,
                                        Theme.ImagePosition.CentreNoSizing, Nothing, False, f, False, Theme.TextAlignment.Centre, Nothing, Nothing)
                ' The clone is the top 20-row strip above the button; finding no changed pixel
                ' there shows the hover body is placed from the button's own origin, not from (0,
                ' 0).
                Using bmpAbove = bmp.Clone(New Rectangle(0, 0, 140, 20), bmp.PixelFormat)
                    Assert.Equal(0, CountOther(bmpAbove, Back)) ' nothing above the button
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub LiquidChromeRimIsMixedFromTheThemeColour()
            ' Drawn on a fresh theme object, so the colour of this very call must reach the rim.
            Using bmp = DrawKey(fsButton.Themes.LiquidChromeXP, Theme.States.Normal)
                ' The left edge at mid-height must match exactly a 45 % mix of the SteelBlue
                ' passed in DrawKey over black.
                Assert.True(Same(bmp.GetPixel(0, 30), OpacityMix(Color.Black, Color.SteelBlue, 45)), bmp.GetPixel(0, 30).ToString())
            End Using
        End Sub

        '---------------------------------------------------------------- fsButton

        Private Class TestButton
            Inherits fsButton
            ''' <summary>
            ''' Builds a left-button event at (10, 10), inside the test buttons, and calls the
            ''' protected handlers directly, so no real mouse input is needed.
            ''' </summary>
            Public Sub Press(bDown As Boolean)
                Dim e As New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0)
                If bDown Then OnMouseDown(e) Else OnMouseUp(e)
            End Sub
        End Class

        <Fact>
        Public Sub FsButtonPaintsAndRaisesItsClick()
            ' The form is painted in Back, and the 3000-pixel test on the 100 x 60 key asks that
            ' the Aqua face cover more than half of it.
            Using f As New Form() With {.BackColor = Back}, b As New TestButton() With {.Size = New Size(100, 60), .ButtonTheme = fsButton.Themes.Aqua, .BeepDisabled = True, .Text = "OK"}
                f.Controls.Add(b)
                ' Showing the form gives the button a handle, which DrawToBitmap and the mouse
                ' handlers work on.
                f.Show()
                Using bmp As New Bitmap(100, 60)
                    b.DrawToBitmap(bmp, New Rectangle(0, 0, 100, 60))
                    Assert.True(CountOther(bmp, Back) > 3000)
                End Using
                Dim iClicks As Integer = 0
                ' The handler counts each click raised, so the asserts can tell one click from
                ' none or two.
                AddHandler b.OnButtonClick, Sub() iClicks += 1
                b.Press(True)
                Assert.True(b.IsButtonDown, "held down after the press")
                b.Press(False)
                ' One press followed by one release raises exactly one click, and only on the
                ' release.
                Assert.Equal(1, iClicks)
                ' A release without a press raises nothing.
                b.Press(False)
                Assert.Equal(1, iClicks)
            End Using
        End Sub

        '---------------------------------------------------------------- cBaseDraw and RoundedPanel

        <Fact>
        Public Sub DrawBaseFillsTheFormAndTheWindows10TitleStrip()
            ' One cBaseDraw serves both draws, disposed with the form, bitmap and Graphics at the
            ' end.
            Using f As New Form(), bmp As New Bitmap(200, 100), g = Graphics.FromImage(bmp), objDraw As New cBaseDraw()
                g.Clear(Back)
                Dim r As New Rectangle(0, 0, 200, 100)
                ' In the default theme the face must cover all 200 x 100 pixels, stay red-dominant
                ' and run from lighter at the top row 2 to darker near the bottom row 97.
                objDraw.DrawBase(f, g, r, 5, Color.Red, True, Color.Blue)
                Assert.Equal(200 * 100, CountOther(bmp, Back)) ' no background pixel left
                Dim cTop = bmp.GetPixel(100, 2), cBottom = bmp.GetPixel(100, 97)
                Assert.True(cTop.R > cTop.B AndAlso cBottom.R > cBottom.B, "red face")
                Assert.True(cTop.GetBrightness() > cBottom.GetBrightness(), "light at the top, dark at the bottom")

                ' Reset comes before the switch to eWindows10 and the title height is set before
                ' drawing, the order the second draw relies on.
                objDraw.Reset()
                objDraw.Theme = cBaseDraw.eTheme.eWindows10
                ' The title height is taken from a 20-pixel-high rectangle, so row 10 lies inside
                ' the blue strip and row 60 on the flat red face below it.
                objDraw.SetTitleHeight(New Rectangle(0, 0, 200, 20))
                objDraw.DrawBase(f, g, r, 5, Color.Red, True, Color.Blue)
                Assert.True(Same(bmp.GetPixel(100, 10), Color.Blue), "title strip")
                Assert.True(Same(bmp.GetPixel(100, 60), Color.Red), "flat face")
            End Using
        End Sub

        <Fact>
        Public Sub RoundedPanelShowsTheParentInItsCorners()
            ' A red panel on a green form; the bitmap then shows what the panel paints over its
            ' parent.
            Using f As New Form() With {.BackColor = Color.Green, .ClientSize = New Size(200, 200)}, p As New RoundedPanel() With {.BackColor = Color.Red, .Bounds = New Rectangle(10, 10, 100, 60)}
                f.Controls.Add(p)
                f.Show()
                Using bmp As New Bitmap(100, 60)
                    p.DrawToBitmap(bmp, New Rectangle(0, 0, 100, 60))
                    ' The corner pixel must carry the parent's green exactly, while the centre
                    ' stays the panel's red.
                    Assert.True(Same(bmp.GetPixel(0, 0), Color.Green), "corner")
                    Assert.True(Same(bmp.GetPixel(50, 30), Color.Red), "face")
                End Using
            End Using
        End Sub

        '---------------------------------------------------------------- ComboBoxEx2 and its items

        Private Class TestCombo
            Inherits ComboBoxEx2
            ''' <summary>
            ''' A down and an up at the same point, in control coordinates, make one full click.
            ''' </summary>
            Public Sub Click(x As Integer, y As Integer)
                Dim e As New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)
                OnMouseDown(e)
                OnMouseUp(e)
            End Sub
        End Class

        ''' <summary>A 300 x 30 combo shown in f, one column, iItems items "Item n" with ItemData n * 10.</summary>
        Private Shared Function NewCombo(f As Form, iItems As Integer) As TestCombo
            ' The 400 x 400 client area leaves room below the 30-pixel combo for its list to drop
            ' down.
            f.ClientSize = New Size(400, 400)
            ' SingleClickSelection lets one click on a list row choose that row, which the
            ' selection tests rely on.
            Dim c As New TestCombo() With {.Bounds = New Rectangle(0, 0, 300, 30), .BeepDisabled = True, .SingleClickSelection = True}
            f.Controls.Add(c)
            f.Show()
            ' Column 1 is the key the items fill through objItem(1) and the tests read back
            ' through SelectedItem(1).
            c.AddCol(1, 200)
            For i As Integer = 1 To iItems
                Dim objItem As New ComboBoxExItem()
                objItem(1) = "Item " & i
                ' Item n carries n * 10, so the second item's data is 20.
                objItem.ItemData = i * 10
                c.Items.Add(objItem)
            Next
            Return c
        End Function

        <Fact>
        Public Sub ComboSelectsTheItemClickedInItsList()
            Using f As New Form(), c = NewCombo(f, 3)
                Dim iChanged As Integer = 0
                AddHandler c.SelectedIndexChanged, Sub() iChanged += 1
                ' The first click on the closed box grows the control, so its height shows the
                ' list is open.
                c.Click(10, 10)                   ' opens the list
                Assert.True(c.Height > 30, "dropped down")
                ' The offsets place the click at y = 72: below the 30-pixel box and a 2-pixel gap,
                ' past one 30-pixel row, 10 pixels into the second.
                c.Click(10, 30 + 2 + 30 + 10)     ' the second row
                Assert.Equal(1, c.SelectedIndex)
                Assert.Equal("Item 2", CStr(c.SelectedItem(1)))
                Assert.Equal(20, CInt(c.SelectedItemData))
                Assert.Equal(1, iChanged)
                ' After the pick the list closes and the control is back to its 30-pixel height.
                Assert.Equal(30, c.Height)
            End Using
        End Sub

        <Fact>
        Public Sub ComboWithNoSelectionOpensALongListAtItsFirstRow()
            ' Fifteen items is more than the ten rows the existing comment names, so the list must
            ' scroll.
            Using f As New Form(), c = NewCombo(f, 15)     ' more than the ten rows
                ' With no selection, the open list must start at item 0; y = 30 + 2 + 10 then hits
                ' that row and not a later one.
                c.SelectedIndex = -1
                c.Click(10, 10)                   ' opens the list
                Assert.True(c.Height > 30, "dropped down")
                c.Click(10, 30 + 2 + 10)          ' the first row
                Assert.Equal(0, c.SelectedIndex)
            End Using
        End Sub

        <Fact>
        Public Sub ComboShowsTheItemPickedWithTheWheel()
            ' The form is shown at the screen origin because the check reads real screen pixels
            ' with CopyFromScreen.
            Using f As New Form() With {.StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0), .ClientSize = New Size(400, 100)}, c As New TestCombo() With {.Bounds = New Rectangle(0, 0, 300, 30), .BeepDisabled = True}
                f.Controls.Add(c)
                f.Show()
                c.AddCol(1, 200)
                ' An empty item and a wide run of W's: the second item's text leaves many dark
                ' pixels where the first leaves none.
                For Each szText In {"", "WWWWWWWW"}
                    Dim objItem As New ComboBoxExItem()
                    objItem(1) = szText
                    c.Items.Add(objItem)
                Next
                Pump(300)
                ' One wheel notch down (delta -120) must move the selection to index 1.
                DesignAndStatusTests.Input(c, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 10, 10, -120))
                Pump(300)
                Assert.Equal(1, c.SelectedIndex)
                Using bmp As New Bitmap(200, 20)
                    Using g = Graphics.FromImage(bmp)
                        ' Copies a 200 x 20 screen area from (5, 5) inside the combo, so the check
                        ' sees what is actually on screen.
                        g.CopyFromScreen(c.PointToScreen(New Point(5, 5)), Point.Empty, bmp.Size)
                    End Using
                    Assert.True(DesignAndStatusTests.Dark(bmp, New Rectangle(0, 0, 200, 20)) > 20, "new item shown")
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub ScreenSaverTypeComboListsTheFourModes()
            ' The combo is used without a form; only its items are examined.
            Using c As New ComboBoxEx2()
                ' With one item already there, expecting exactly four afterwards shows the call
                ' leaves no earlier item in the list.
                c.Items.Add(New ComboBoxExItem())
                ScreenSaver.InitScreenSaverTypeCombo(c)
                ' Texts come from column 1 and data from ItemData, and both must follow the order
                ' None, Text, Pictures, Power Save.
                Assert.Equal({"None", "Text", "Pictures", "Power Save"}, c.Items.Cast(Of ComboBoxExItem).Select(Function(i) CStr(i(1))).ToArray())
                Assert.Equal({ScreenSaver.enumMode.eNone, ScreenSaver.enumMode.eScrollText, ScreenSaver.enumMode.ePictures, ScreenSaver.enumMode.ePowerSave},
                             c.Items.Cast(Of ComboBoxExItem).Select(Function(i) CType(i.ItemData, ScreenSaver.enumMode)).ToArray())
            End Using
        End Sub

        '---------------------------------------------------------------- ButtonOptionsList

        Private Class TestOptionsList
            Inherits ButtonOptionsList
            ''' <summary>
            ''' Sends a left-button down or up at p, in control coordinates, straight to the
            ''' protected handlers.
            ''' </summary>
            Public Sub Mouse(bDown As Boolean, p As Point)
                Dim e As New MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0)
                If bDown Then OnMouseDown(e) Else OnMouseUp(e)
            End Sub
            ''' <summary>Centre of the down arrow, laid out by the control.</summary>
            Public Function DownArrow() As Point
                ' Reads the private field m_arrComponents by reflection as a dictionary keyed by
                ' eNumType, so renaming that field or changing its type breaks this helper.
                Dim objComponents = CType(GetType(ButtonOptionsList).GetField("m_arrComponents", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Me), IDictionary)
                Dim objDown = CType(objComponents(ButtonOptionsList.cScrollBlock.eNumType.eScrollDown), ButtonOptionsList.cScrollBlock)
                ' The arrow is visible only when the list scrolls, so the test stops here rather
                ' than clicking an empty spot.
                Assert.True(objDown.Visible, "the list scrolls")
                ' Integer division gives the centre of the arrow block in control coordinates.
                Return New Point(objDown.Left + objDown.Width \ 2, objDown.Top + objDown.Height \ 2)
            End Function
        End Class

        <Fact>
        Public Sub HeldScrollArrowRepeatsUntilReleased()
            ' Thirty sections in a 300 x 300 list are enough to need scrolling.
            Using f As New Form() With {.ClientSize = New Size(400, 400)}, l As New TestOptionsList() With {.Bounds = New Rectangle(0, 0, 300, 300), .BeepDisabled = True}
                f.Controls.Add(l)
                f.Show()
                For i As Integer = 1 To 30
                    l.AddSection()
                Next
                Dim p As Point = l.DownArrow()
                ' The press scrolls one step at once, before any repeat, so TopIndex is 1 straight
                ' after it.
                l.Mouse(True, p)
                Assert.Equal(1L, l.TopIndex)
                ' 500 ms to the first repeat, then faster.
                Assert.True(WaitFor(Function() l.TopIndex >= 3, 3000), "repeats while held: " & l.TopIndex)
                ' After the release, 700 ms is longer than the 500 ms first repeat, so a repeat
                ' still running would have moved TopIndex.
                l.Mouse(False, p)
                Dim lStopped As Long = l.TopIndex
                Pump(700)
                Assert.Equal(lStopped, l.TopIndex)
            End Using
        End Sub

        <Fact>
        Public Sub ProgramDragAlongARowAfterPagingBackMarksBothButtons()
            ' ProgramMode is on, the mode in which dragging along a row marks several buttons.
            Using f As New Form() With {.ClientSize = New Size(400, 400)}, l As New TestOptionsList() With {.Bounds = New Rectangle(0, 0, 300, 300), .BeepDisabled = True, .ProgramMode = True}
                f.Controls.Add(l)
                f.Show()
                ' objTop is kept to read its buttons' rectangles later; only the first section
                ' holds it.
                Dim objTop As New ButtonOptionsList.cButtonOptionsListSection.cButtonOptionsRow
                For i As Integer = 1 To 30
                    Dim objSection As New ButtonOptionsList.cButtonOptionsListSection
                    objSection.AddRow(If(i = 1, objTop, New ButtonOptionsList.cButtonOptionsListSection.cButtonOptionsRow))
                    l.AddSection(objSection)
                Next
                ' Paging down and back up leaves the rows of the other page laid out under these.
                For Each lTop In {0, 10, 0}
                    ' Each TopIndex is followed by Refresh so the rows of that page are laid out
                    ' before the next change.
                    l.TopIndex = lTop
                    l.Refresh()
                Next
                ' Centres of the first two items of the top row, taken from their laid-out
                ' rectangles in control coordinates.
                Dim p() As Point = objTop.m_arrCols.Cast(Of ButtonOptionsList.cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem).Take(2).Select(Function(b) New Point(b.m_objRect.X + b.m_objRect.Width \ 2, b.m_objRect.Y + b.m_objRect.Height \ 2)).ToArray()
                ' Press on the first button, move to the second and release there: both must end
                ' up in the selection.
                l.Mouse(True, p(0))
                Move(l, p(1).X, p(1).Y)
                l.Mouse(False, p(1))
                Assert.Equal(2, l.GetSelected().m_arrSelected.Count)
            End Using
        End Sub
    End Class
End Namespace
