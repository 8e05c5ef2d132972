Imports System.Linq
Imports System.Reflection
Imports CustomControl
Imports CustomControl.KeyboardControl
Imports Xunit

Namespace Tests
    ''' <summary>
    ''' A 300 x 340 keyboard of 3 x 3 keys under a 40 px header: each key is 100 x 100, key (c,r)
    ''' starts at x = 100 * (c - 1), y = 40 + 100 * (r - 1).
    ''' </summary>
    Public Class KeyboardControlTests
        Implements IDisposable

        ''' <summary>Reaches the control's own protected input methods.</summary>
        Private Class TestKeyboard
            Inherits KeyboardControl
            ''' <summary>
            ''' Down, Move and Up feed the protected mouse handlers directly. Move reports zero
            ''' clicks, as a drag would.
            ''' </summary>
            Public Sub Down(x As Integer, y As Integer)
                OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
            End Sub
            Public Sub Move(x As Integer, y As Integer)
                OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, x, y, 0))
            End Sub
            Public Sub Up(x As Integer, y As Integer)
                OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
            End Sub
            Public Sub Click(c As Integer, r As Integer)
                ' 100 * c - 50 and 100 * r - 10 are the centre of key (c,r) under the 40 px
                ' header. For example, key (2,1) is tapped at (150, 90), inside y 40 to 140.
                Down(100 * c - 50, 100 * r - 10)
                Up(100 * c - 50, 100 * r - 10)
            End Sub
            Public Sub Drop(e As DragEventArgs)
                OnDragDrop(e)
            End Sub
        End Class

        Private ReadOnly m_objForm As Form
        Private ReadOnly m_kb As TestKeyboard

        ''' <summary>
        ''' xUnit builds a new instance, and so a new form and keyboard, for each test, and calls
        ''' Dispose after it. The form is shown so the keyboard has a window, for example for
        ''' PointToScreen in the drop test.
        ''' </summary>
        Public Sub New()
            m_objForm = New Form() With {.ClientSize = New Size(320, 360), .StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0)}
            m_kb = New TestKeyboard() With {.Size = New Size(300, 340)}
            m_objForm.Controls.Add(m_kb)
            m_objForm.Show()
            ' Design mode creates the 9 keys of page 1.
            m_kb.DrawKeyboard(True, 0, 1)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_objForm.Close()
            m_objForm.Dispose()
        End Sub

        Private Function Key(c As Integer, r As Integer) As cButton
            ' Keys of a page are held under the text "c,r", so key (2,3) is looked up as "2,3".
            Return CType(m_kb.GetKeys(m_kb.CurrentPage)(c & "," & r), cButton)
        End Function

        Private Function Draw() As Bitmap
            Dim bmp As New Bitmap(m_kb.Width, m_kb.Height)
            m_kb.DrawToBitmap(bmp, New Rectangle(0, 0, bmp.Width, bmp.Height))
            Return bmp
        End Function

        Private Sub RunMode()
            ' Switches the keyboard to run mode and paints once. Tests read Rect, HasDrawn or the
            ' pixels only after this paint.
            m_kb.DrawKeyboard(False, 0, 1)
            Draw().Dispose()
        End Sub

        ''' <summary>
        ''' Pumps messages so that the control's timers can fire, until bDone holds or ms have
        ''' passed. A timeout fails nothing here; the caller's asserts decide.
        ''' </summary>
        Private Shared Sub Pump(ms As Integer, bDone As Func(Of Boolean))
            Dim sw = Diagnostics.Stopwatch.StartNew()
            Do While sw.ElapsedMilliseconds < ms AndAlso Not bDone()
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop
        End Sub

        <Fact>
        Public Sub APageIsLaidOutAndDrawn()
            Key(2, 2).ButtonColour = Color.Blue
            RunMode()

            ' Key (2,2) starts at x 100 and y 40 + 100 = 140, as the header layout predicts.
            Assert.Equal(New Rectangle(100, 140, 100, 100), Key(2, 2).Rect)
            Assert.True(Key(3, 3).HasDrawn)
            Using bmp = Draw()
                ' The centre of the blue key (2,2) must be clearly more blue than red.
                Dim px = bmp.GetPixel(150, 190)
                Assert.True(px.B > px.R + 60, px.ToString())
                ' The centre of key (1,1), which has no colour set, must have its blue and red
                ' within 40 of each other.
                px = bmp.GetPixel(50, 90)
                Assert.True(Math.Abs(CInt(px.B) - px.R) < 40, px.ToString())
            End Using
        End Sub

        <Fact>
        Public Sub ARunModePressRaisesOnButtonUpForTheKeyReleasedOn()
            Key(2, 1).KeyText = "Cola"
            RunMode()
            Dim arrUp As New List(Of String)
            AddHandler m_kb.OnButtonUp, Sub(s, e) arrUp.Add(e.Key.KeyText)

            m_kb.Click(2, 1)
            ' This press starts on key (2,1) and is released on key (3,1), 100 px to the right. It
            ' adds nothing to arrUp.
            m_kb.Down(150, 90)
            m_kb.Up(250, 90)

            Assert.Equal({"Cola"}, arrUp)
        End Sub

        <Fact>
        Public Sub AStickyKeyTogglesDownAndUpOnEachClick()
            Key(1, 1).StickyKey = True
            RunMode()

            ' The first click leaves a sticky key down and the second brings it back to Normal.
            m_kb.Click(1, 1)
            Assert.Equal(Theme.States.MouseDown, Key(1, 1).ButtonState)
            m_kb.Click(1, 1)
            Assert.Equal(Theme.States.Normal, Key(1, 1).ButtonState)
        End Sub

        <Fact>
        Public Sub APushKeyStaysDownUntilAnotherKeyOfItsGroupIsPressed()
            For Each c In {1, 2, 3}
                Key(c, 3).PushKey = True
                ' Keys (1,3) and (2,3) are in group 1 and key (3,3) is in group 2.
                Key(c, 3).PushKeyGroup = If(c = 3, 2, 1)
            Next
            RunMode()

            m_kb.Click(3, 3)
            m_kb.Click(1, 3)
            ' Pressing (2,3) releases (1,3) of the same group. Key (3,3), in group 2, stays down.
            m_kb.Click(2, 3)

            Assert.Equal(Theme.States.Normal, Key(1, 3).ButtonState)
            Assert.Equal(Theme.States.MouseDown, Key(2, 3).ButtonState)
            Assert.Equal(Theme.States.MouseDown, Key(3, 3).ButtonState)
        End Sub

        <Fact>
        Public Sub AHeldRepeatKeyRepeatsUntilReleased()
            Key(3, 2).RepeatKey = True
            RunMode()
            Dim iRepeats As Integer = 0
            AddHandler m_kb.OnRepeatKey, Sub(s, e) iRepeats += 1

            ' Key (3,2) is held at its centre, (250, 190).
            m_kb.Down(250, 190)
            Pump(3000, Function() iRepeats >= 3)
            m_kb.Up(250, 190)
            Dim iHeld As Integer = iRepeats
            ' After release, 1.2 seconds more of pumping must bring no further repeats.
            Pump(1200, Function() False)

            Assert.True(iHeld >= 3, "repeats while held: " & iHeld)
            Assert.Equal(iHeld, iRepeats)
        End Sub

        <Fact>
        Public Sub PagesAreInsertedAdvancedGoneBackAndRemoved()
            Key(1, 1).KeyText = "one"
            ' The new page becomes the current one, so "two" is written on page 2, which it later
            ' leaves to become page 3.
            m_kb.InsertPage(String.Empty, False)
            Key(1, 1).KeyText = "two"
            m_kb.CurrentPage = 1
            ' Inserting after page 1 moves the old page 2 up to 3.
            m_kb.InsertPage(String.Empty, False)
            Assert.Equal(3, m_kb.MaxPage)
            Assert.Equal(2, m_kb.CurrentPage)
            Assert.Equal("two", CType(m_kb.GetKeys(3)("1,1"), cButton).KeyText)

            m_kb.AdvancePage()
            Assert.Equal(3, m_kb.CurrentPage)
            ' Advancing from the last page, 3, wraps round to page 1, and BackPage wraps from 1 to
            ' 3.
            m_kb.AdvancePage()
            Assert.Equal(1, m_kb.CurrentPage)
            m_kb.BackPage()
            Assert.Equal(3, m_kb.CurrentPage)

            ' Goes back to page 2, the page inserted second, which is then removed. The old page 3
            ' closes up to become page 2.
            m_kb.BackPage()
            m_kb.RemoveCurrentPage()
            Assert.Equal(2, m_kb.MaxPage)
            Assert.Equal(1, m_kb.CurrentPage)
            Assert.Equal("two", CType(m_kb.GetKeys(2)("1,1"), cButton).KeyText)
        End Sub

        <Fact>
        Public Sub DesignModeDragSelectsMergesAndSplits()
            ' Painted once in the design mode left by the constructor, with no RunMode.
            Draw().Dispose()
            Dim objUp As cKeyboardEventArgs = Nothing
            AddHandler m_kb.OnButtonUp, Sub(s, e) objUp = e

            ' The drag runs from key (3,1) at (250, 90) to key (2,2) at (150, 190). It marks the 2
            ' x 2 block of columns 2 to 3 and rows 1 to 2.
            m_kb.Down(250, 90)
            m_kb.Move(150, 190)
            m_kb.Up(150, 190)

            Assert.Equal(4, m_kb.Hilighted())
            ' Start and end are reported in drag order, so StartCol 3 is greater than EndCol 2.
            Assert.Equal({3, 2, 1, 2}, {objUp.StartCol, objUp.EndCol, objUp.StartRow, objUp.EndRow})

            ' The merged key is the block's top left, (2,1), spanning two keys each way and 200 x
            ' 200 px. Covered keys such as (3,2) get KeysRight 0.
            Assert.True(m_kb.MergeSelectedButtons())
            Assert.Equal({2, 2}, {Key(2, 1).KeysRight, Key(2, 1).KeysDown})
            Assert.Equal(0, Key(3, 2).KeysRight)
            Assert.Equal(New Size(200, 200), Key(2, 1).Rect.Size)

            Assert.True(m_kb.SplitSelectedButton())
            ' The split gives every key of the block back a span of one.
            Assert.Equal({1, 1, 1}, {Key(2, 1).KeysRight, Key(3, 2).KeysRight, Key(3, 2).KeysDown})
        End Sub

        <Fact>
        Public Sub TheBulkSettersChangeOnlyTheHilightedKeys()
            Key(1, 1).Hilight = True
            Key(3, 3).Hilight = True

            ' Each Set... call changes only the two highlighted keys. Key (2,2) keeps its
            ' UnAssigned type and its own colour.
            m_kb.SetHilightThemeColour(Color.Green)
            m_kb.SetHilightTextColour(Color.White)
            m_kb.SetHilightKeyType(cButton.enumKeyTypes.FunctionKey)
            m_kb.SetHilightFont("Serif", 20, FontStyle.Bold)

            For Each k In {Key(1, 1), Key(3, 3)}
                Assert.Equal({Color.Green, Color.White}, {k.ButtonColour, k.TextColour})
                Assert.Equal(cButton.enumKeyTypes.FunctionKey, k.KeyType)
                Assert.Equal(20.0F, k.FontSize)
            Next
            Assert.Equal(cButton.enumKeyTypes.UnAssigned, Key(2, 2).KeyType)
            Assert.NotEqual(Color.Green, Key(2, 2).ButtonColour)
            Assert.Equal(2, m_kb.GetHilightedKeys().Count)
        End Sub

        <Fact>
        Public Sub ADropAssignsTheKeyUnderItAndRaisesOnDrop()
            Dim arrDropped As New List(Of cButton)
            AddHandler m_kb.OnDrop, Sub(s, e) arrDropped.Add(e.Key)
            ' The dropped text is one record whose fields are joined by Chr(3). The asserts below
            ' show that the third field becomes KeyText, the second KeyType and the fourth
            ' KeyOffset.
            Dim szRec = String.Join(Chr(3), {"1", CStr(CInt(cButton.enumKeyTypes.Plu)), "Tea", "42", "", ""})
            ' DragEventArgs carries screen coordinates, so the centre of key (2,2) is converted
            ' with PointToScreen before the drop.
            Dim ptScreen = m_kb.PointToScreen(New Point(150, 190))

            m_kb.Drop(New DragEventArgs(New DataObject(DataFormats.Text, szRec), 0, ptScreen.X, ptScreen.Y, DragDropEffects.Move, DragDropEffects.Move))

            Assert.Equal({Key(2, 2)}, arrDropped)
            Assert.Equal("Tea", Key(2, 2).KeyText)
            Assert.Equal(cButton.enumKeyTypes.Plu, Key(2, 2).KeyType)
            Assert.Equal(42L, Key(2, 2).KeyOffset)
        End Sub

        <Fact>
        Public Sub KeysAreFoundByPageByTypeAndByOffset()
            Key(1, 2).KeyType = cButton.enumKeyTypes.Plu
            Key(1, 2).KeyOffset = 7
            Key(3, 1).KeyType = cButton.enumKeyTypes.Plu
            ' Inserting a page makes it current, so the next Key(2,2) belongs to page 2.
            m_kb.InsertPage(String.Empty, False)
            Key(2, 2).KeyType = cButton.enumKeyTypes.Plu
            Key(2, 2).KeyOffset = 7

            Assert.Equal(9, m_kb.GetKeys(1).Count)
            ' A page that does not exist gives Nothing rather than an empty set.
            Assert.Null(m_kb.GetKeys(5))
            ' Keys of GetKeysForType are "page:c,r" and span every page.
            Assert.Equal({"1:1,2", "1:3,1", "2:2,2"}, m_kb.GetKeysForType(cButton.enumKeyTypes.Plu).Keys.Cast(Of String)().OrderBy(Function(s) s).ToArray())
            ' The offset 7 is used on both pages, and the key on page 2 is the one found.
            Assert.Same(Key(2, 2), m_kb.FindKey(cButton.enumKeyTypes.Plu, 7))
            Assert.Null(m_kb.FindKey(cButton.enumKeyTypes.Plu, 8))
        End Sub

        <Fact>
        Public Sub SecurityIsSetPerHilightedKey()
            Key(2, 3).Hilight = True
            ' Both calls act only on the highlighted key (2,3). Key (1,3), not highlighted, stays
            ' disabled and permits level 3.
            m_kb.SetSecurity("0105")
            m_kb.SetSecurityEnabled(True)

            Assert.True(Key(2, 3).SecurityEnabled)
            Assert.True(Key(2, 3).SecurityPermitted(5))
            Assert.False(Key(2, 3).SecurityPermitted(3))
            Assert.False(Key(1, 3).SecurityEnabled)
            Assert.True(Key(1, 3).SecurityPermitted(3))
        End Sub

        <Fact>
        Public Sub AGridSetByTheHostLaysOutItsKeysAndAPressHitsThem()
            m_kb.KeysAccross = 4
            m_kb.KeysDown = 2
            m_kb.InsertPage(String.Empty, False)
            ' DrawKeyboard is given page 2, the page created after the grid was set to 4 x 2.
            m_kb.DrawKeyboard(False, 0, 2)
            Draw().Dispose()
            Dim szUp As String = Nothing
            AddHandler m_kb.OnButtonUp, Sub(s, e) szUp = e.Key.Key

            ' Keys of 75 x 150 under the header: key 4,2 spans x 225 to 300, y 190 to 340.
            m_kb.Down(260, 260)
            m_kb.Up(260, 260)

            Assert.Equal(8, m_kb.GetKeys(2).Count)
            Assert.Equal("4,2", szUp)
        End Sub

        <Fact>
        Public Sub SidePageKeysPageForwardAndBackWithTheGridBetweenThem()
            m_kb.Width = 360
            m_kb.ShowPageScrollKeys = ePageScrollPos.eSides
            m_kb.InsertPage(String.Empty, False)
            m_kb.InsertPage(String.Empty, False)
            RunMode()
            ' The handler pages by the offset of the released key. PageDown advances, and any
            ' other key goes back.
            AddHandler m_kb.OnButtonUp, Sub(s, e)
                                            If e.Key.KeyOffset = ePageDir.PageDown Then m_kb.AdvancePage() Else m_kb.BackPage()
                                        End Sub

            ' The 40 px side keys leave 280 px: three keys of 93 from x 40.
            Assert.Equal(40, Key(1, 2).xPos)
            ' The right edge of the third key is 40 + 3 * 93 = 319, just short of the right side
            ' key.
            Assert.Equal(319, Key(3, 2).Rect.Right)
            ' x 340 lies on the right side key and x 20 on the left one. RunMode shows page 1, so
            ' the taps go to 2 and back to 1.
            m_kb.Down(340, 190)
            m_kb.Up(340, 190)
            Assert.Equal(2, m_kb.CurrentPage)
            m_kb.Down(20, 190)
            m_kb.Up(20, 190)
            Assert.Equal(1, m_kb.CurrentPage)
        End Sub

        <Fact>
        Public Sub ALowStockKeyFedByTheHostFlashesAndOthersDoNot()
            For Each c In {1, 2}
                With Key(c, 1)
                    .KeyType = cButton.enumKeyTypes.Plu
                    .KeyOffset = 12
                    .StockEnabled = True
                    ' Both PLU keys have offset 12, with stock 2 and 5. Only the 2 is below the
                    ' threshold of 3 set next.
                    .StockQty = If(c = 1, 2, 5)
                End With
            Next
            m_kb.SetStockEnabled(12, eNumCountDownType.ePLU, True)
            m_kb.FlashWhenStockQtyBelow = 3
            RunMode()

            Dim bRed As Boolean = False
            Dim bOtherRed As Boolean = False
            ' Pumping for up to 3 s, each pass redraws and samples the centres of (1,1) and (2,1).
            ' It stops once (1,1) shows red, and a red (2,1) on any pass is remembered.
            Pump(3000, Function()
                           Using bmp = Draw()
                               Dim px = bmp.GetPixel(50, 90)
                               Dim pxOther = bmp.GetPixel(150, 90)
                               bRed = px.R > px.G + 60
                               bOtherRed = bOtherRed OrElse pxOther.R > pxOther.G + 60
                           End Using
                           Return bRed
                       End Function)

            Assert.True(bRed)
            Assert.False(bOtherRed)
        End Sub

        <Fact>
        Public Sub AVideoKeyHasItsPlayerPlayItsFileOverTheKey()
            m_kb.ImageFolder = "/tmp/keys/"
            ' The path is ImageFolder followed by the file name, which is asserted below as
            ' "/tmp/keys/advert.avi".
            Key(2, 2).SetImageFileName(String.Empty, "advert.avi")
            RunMode()

            ' The media item DrawKey keeps for the key: the file its player was asked to play, and
            ' where. Under Mono the player cannot play, and the key stays drawn.
            Dim objItem As Object = CType(GetType(KeyboardControl).GetField("m_collVideoFiles", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(m_kb), Hashtable)("1:2,2")
            Assert.Equal("/tmp/keys/advert.avi", objItem.m_szFileName)
            ' The player's window is placed over the key's own rectangle.
            Assert.Equal(Key(2, 2).Rect, objItem.m_objMedia.WindowRect)
            Assert.True(Key(2, 2).HasDrawn)
            ' Play clears an AbortWait left pending, so a cleared one shows that a new file was played.
            objItem.m_objMedia.AbortWait()
            Key(2, 2).SetImageFileName(String.Empty, "menu.avi")
            RunMode()
            Assert.False(CBool(GetType(cMediaPlayer).GetField("m_bAbortWait", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(objItem.m_objMedia)))
        End Sub
    End Class
End Namespace
