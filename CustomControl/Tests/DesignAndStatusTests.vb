Imports System.Linq
Imports System.Reflection
Imports CustomControl
Imports Xunit

Namespace Tests
    ''' <summary>
    ''' The date/time pop-ups (frmPopupDateTime, frmPopupTime), the two status bars (StatusBar with
    ''' StatusBarItem, StatusBarControl with StatusBarControlItem), the screen saver and the two layout
    ''' designers (ReceiptDesign, VoucherDesign), each driven through its own input as a host uses it.
    ''' </summary>
    Public Class DesignAndStatusTests

        '---------------------------------------------------------------- helpers

        Friend Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance

        ''' <summary>Calls a protected On... input method of the control (MouseDown, DragDrop, KeyUp ...).</summary>
        Friend Shared Sub Input(c As Control, name As String, e As EventArgs)
            ' The method is picked by name and by the exact runtime type of e, so a MouseEventArgs
            ' selects OnMouseDown(MouseEventArgs) and a DragEventArgs selects
            ' OnDragOver(DragEventArgs). Invoking the base Control method still dispatches to the
            ' control's own override. If no overload matches, GetMethod gives Nothing and the
            ' Invoke call throws.
            GetType(Control).GetMethod(name, Flags, Nothing, {e.GetType()}, Nothing).Invoke(c, {e})
        End Sub

        ''' <summary>
        ''' Builds a left-button MouseEventArgs with a wheel delta of 0. Clicks defaults to 1, and
        ''' the double-click calls pass 2.
        ''' </summary>
        Friend Shared Sub Mouse(c As Control, name As String, x As Integer, y As Integer, Optional clicks As Integer = 1)
            Input(c, name, New MouseEventArgs(MouseButtons.Left, clicks, x, y, 0))
        End Sub

        ''' <summary>A left click as Windows sends it: button down and up messages through the control's WndProc.</summary>
        Friend Shared Sub ClickMessage(c As Control, x As Integer, y As Integer)
            ' WndProc is protected, so it is reached by reflection. Going through it sends the
            ' click down the same message path a real click takes, not straight to OnClick.
            Dim wnd = GetType(Control).GetMethod("WndProc", Flags)
            ' Packs the point the way Windows packs mouse messages: x in the low 16 bits and y in
            ' the high 16 bits. For example, x = 10 and y = 10 gives &HA000A. Both values must fit
            ' in 16 bits or they overlap.
            Dim lParam As New IntPtr((y << 16) Or x)
            ' &H201 is WM_LBUTTONDOWN, and wParam 1 marks the left button as held. Reading
            ' c.Handle creates the window handle if it does not exist yet.
            wnd.Invoke(c, {Message.Create(c.Handle, &H201, New IntPtr(1), lParam)})
            ' &H202 is WM_LBUTTONUP with no buttons held, at the same point. Together with the
            ' press, the control sees one complete click.
            wnd.Invoke(c, {Message.Create(c.Handle, &H202, IntPtr.Zero, lParam)})
        End Sub

        ''' <summary>
        ''' Reads a field by name from the object's own type or any base class. Private fields of a
        ''' base class are not returned by GetField on the derived type, so each BaseType is tried
        ''' in turn.
        ''' </summary>
        Friend Shared Function Field(Of T)(o As Object, name As String) As T
            Dim t0 As Type = o.GetType()
            Do While t0 IsNot Nothing
                Dim fi = t0.GetField(name, Flags)
                If fi IsNot Nothing Then Return CType(fi.GetValue(o), T)
                t0 = t0.BaseType
            Loop
            ' No type in the chain declares the name. This gives a clear exception rather than a
            ' Nothing cast to T.
            Throw New MissingFieldException(name)
        End Function

        ''' <summary>
        ''' Unlike Field, this looks only at the runtime type itself. A field declared only in a
        ''' base class gives Nothing here, and the SetValue call then throws.
        ''' </summary>
        Friend Shared Sub SetField(o As Object, name As String, value As Object)
            o.GetType().GetField(name, Flags).SetValue(o, value)
        End Sub

        ''' <summary>
        ''' Renders the control, children included, into a new bitmap of the control's full size.
        ''' The caller owns the bitmap and must dispose it, which is why every caller wraps it in
        ''' Using.
        ''' </summary>
        Friend Shared Function Snap(c As Control) As Bitmap
            Dim bmp As New Bitmap(c.Width, c.Height)
            c.DrawToBitmap(bmp, New Rectangle(0, 0, c.Width, c.Height))
            Return bmp
        End Function

        ''' <summary>Number of pixels in r that are close to colour c.</summary>
        Friend Shared Function Count(bmp As Bitmap, r As Rectangle, c As Color, Optional tol As Integer = 40) As Integer
            Dim n As Integer = 0
            For x As Integer = Math.Max(0, r.Left) To Math.Min(bmp.Width, r.Right) - 1
                For y As Integer = Math.Max(0, r.Top) To Math.Min(bmp.Height, r.Bottom) - 1
                    Dim p = bmp.GetPixel(x, y)
                    ' A pixel matches when each of R, G and B is within tol of the target; alpha
                    ' is ignored. For example, with tol 40 and SteelBlue (70,130,180), the pixel
                    ' (100,150,200) matches because it differs by 30, 20 and 20.
                    If Math.Abs(CInt(p.R) - c.R) <= tol AndAlso Math.Abs(CInt(p.G) - c.G) <= tol AndAlso Math.Abs(CInt(p.B) - c.B) <= tol Then n += 1
                Next
            Next
            Return n
        End Function

        ''' <summary>
        ''' Counts near-black pixels with a wide tolerance of 90 per channel, so anti-aliased grey
        ''' edges of text also count as ink.
        ''' </summary>
        Friend Shared Function Dark(bmp As Bitmap, r As Rectangle) As Integer
            Return Count(bmp, r, Color.Black, 90)
        End Function

        '---------------------------------------------------------------- frmPopupDateTime / frmPopupTime

        ''' <summary>Presses the up (or down) arrow of a spinner through its mouse input.</summary>
        Friend Shared Sub Spin(u As UpDownEx, bUp As Boolean, Optional times As Integer = 1)
            ' Each step is one press and release pair, so times = 3 gives three separate steps. A
            ' press 5 px from the top hits the up arrow and a press 5 px from the bottom hits the
            ' down arrow, both at the horizontal middle.
            For i As Integer = 1 To times
                Dim y As Integer = If(bUp, 5, u.Height - 5)
                Mouse(u, "OnMouseDown", u.Width \ 2, y)
                Mouse(u, "OnMouseUp", u.Width \ 2, y)
            Next
        End Sub

        ''' <summary>
        ''' Looks up a direct child of the form by its Name. A name that is not found gives Nothing,
        ''' and a control of another type makes the cast throw.
        ''' </summary>
        Private Shared Function Ctl(Of T As Control)(f As Form, name As String) As T
            Return CType(f.Controls(name), T)
        End Function

        ''' <summary>
        ''' Every pop-up here gets the same colours and fixed arguments. Only the top, the text box,
        ''' the starting date, the format, the parent and the date-of-birth flag vary, and the
        ''' starting date is what DateTimeValue reports until OK is accepted.
        ''' </summary>
        Private Shared Function NewDateTime(tb As TextBox, dt As Date, eFormat As frmPopupDateTime.eDisplayFormat,
                                            Optional parent As Control = Nothing, Optional bDOB As Boolean = False, Optional iTop As Integer = 100) As frmPopupDateTime
            Return New frmPopupDateTime(iTop, 0, tb, 0, Color.SteelBlue, Color.White, parent, True, dt, eFormat, bDOB, Color.LightGreen)
        End Function

        ''' <summary>
        ''' Friday 15 March 2024, 09:05:00. Each spinner step in the comments below is counted from
        ''' this value.
        ''' </summary>
        Private Shared ReadOnly Seed As New Date(2024, 3, 15, 9, 5, 0)

        ''' <summary>
        ''' Day down once, month up twice, year up once, hour up once and minute down once. From
        ''' 15/03/2024 09:05 this gives 14/05/2025 10:04. Every spinner is moved on its own, with no
        ''' carry between fields.
        ''' </summary>
        <Fact>
        Public Sub DateTimePopupReturnsTheSpunDateAndTimeOnOK()
            Using tb As New TextBox(), f = NewDateTime(tb, Seed, frmPopupDateTime.eDisplayFormat.eDateTme)
                f.Show()
                Spin(Ctl(Of UpDownEx)(f, "txtDay"), False)        ' 15 -> 14
                Spin(Ctl(Of UpDownEx)(f, "txtMonth"), True, 2)    ' 3 -> 5
                Spin(Ctl(Of UpDownEx)(f, "txtYear"), True)        ' 2024 -> 2025
                Spin(Ctl(Of UpDownEx)(f, "txtHour"), True)        ' 9 -> 10
                Spin(Ctl(Of UpDownEx)(f, "txtMinute"), False)     ' 5 -> 4
                Dim ok = Ctl(Of fsButton)(f, "btnOK")
                ClickMessage(ok, ok.Width \ 2, ok.Height \ 2)
                Assert.Equal(DialogResult.OK, f.DialogResult)
                Assert.Equal(New Date(2025, 5, 14, 10, 4, 0), f.DateTimeValue)
                ' The text box gets the date converted with CStr, which uses the current culture.
                ' The expected string is built the same way so the check holds under any culture.
                Assert.Equal(CStr(New Date(2025, 5, 14, 10, 4, 0)), tb.Text)
            End Using
        End Sub

        ''' <summary>
        ''' The text box starts with "before" so it can be seen that Cancel writes nothing back,
        ''' even after a spinner was moved.
        ''' </summary>
        <Fact>
        Public Sub DateTimePopupCancelKeepsTheValuePassedIn()
            Using tb As New TextBox() With {.Text = "before"}, f = NewDateTime(tb, Seed, frmPopupDateTime.eDisplayFormat.eDateTme)
                f.Show()
                Spin(Ctl(Of UpDownEx)(f, "txtDay"), True)
                Dim cancel = Ctl(Of fsButton)(f, "btnExit")
                ClickMessage(cancel, 10, 10)
                Assert.Equal(DialogResult.Cancel, f.DialogResult)
                Assert.Equal(Seed, f.DateTimeValue)
                Assert.Equal("before", tb.Text)
            End Using
        End Sub

        ''' <summary>
        ''' ShowDialog blocks and runs its own message loop. The Windows Forms timer ticks on that
        ''' loop, so the spin and the click happen while the pop-up is modal.
        ''' </summary>
        <Fact>
        Public Sub DateTimePopupShownModallyClosesWithOK()
            Using tb As New TextBox(), f = NewDateTime(tb, Seed, frmPopupDateTime.eDisplayFormat.eDateTme), t As New Timer() With {.Interval = 300}
                Dim ok = Ctl(Of fsButton)(f, "btnOK")
                AddHandler t.Tick, Sub()
                                       ' The timer is stopped first so the handler runs only once,
                                       ' even if the click takes longer than the 300 ms interval.
                                       t.Stop()
                                       Spin(Ctl(Of UpDownEx)(f, "txtMinute"), True)
                                       ClickMessage(ok, 10, 10)
                                   End Sub
                t.Start()
                Assert.Equal(DialogResult.OK, f.ShowDialog())
                ' One minute up from 09:05 gives 09:06 on the same day.
                Assert.Equal(Seed.AddMinutes(1), f.DateTimeValue)
            End Using
        End Sub

        ''' <summary>
        ''' Runs once for date only and once for time only. The spinners of the other half must be
        ''' hidden.
        ''' </summary>
        <Theory>
        <InlineData(frmPopupDateTime.eDisplayFormat.eDateOnly)>
        <InlineData(frmPopupDateTime.eDisplayFormat.eTimeOnly)>
        Public Sub DateTimePopupShowsOnlyTheSpinnersOfItsFormat(eFormat As frmPopupDateTime.eDisplayFormat)
            Using tb As New TextBox(), f = NewDateTime(tb, Seed, eFormat)
                f.Show()
                ' True for the date-only case. The time-only case expects the reverse visibility
                ' in both loops.
                Dim bDate = eFormat = frmPopupDateTime.eDisplayFormat.eDateOnly
                For Each name In {"txtDay", "txtMonth", "txtYear"}
                    Assert.Equal(bDate, f.Controls(name).Visible)
                Next
                For Each name In {"txtHour", "txtMinute"}
                    Assert.Equal(Not bDate, f.Controls(name).Visible)
                Next
                ' A person can only spin what is shown.
                Spin(Ctl(Of UpDownEx)(f, If(bDate, "txtDay", "txtHour")), True)
                Dim ok = Ctl(Of fsButton)(f, "btnOK")
                ClickMessage(ok, 10, 10)
                ' Date only drops the time; time only keeps the date that was passed in.
                Dim expected = If(bDate, New Date(2024, 3, 16), New Date(2024, 3, 15, 10, 5, 0))
                Assert.Equal(expected, f.DateTimeValue)
            End Using
        End Sub

        ''' <summary>
        ''' Runs for date only and for date and time. Both formats must refuse the same impossible
        ''' day.
        ''' </summary>
        <Theory>
        <InlineData(frmPopupDateTime.eDisplayFormat.eDateOnly)>
        <InlineData(frmPopupDateTime.eDisplayFormat.eDateTme)>
        Public Sub DateTimePopupKeepsThePreviousValueForAnImpossibleDate(eFormat As frmPopupDateTime.eDisplayFormat)
            ' Starts on 31 January, so one month up asks for 31 February, which does not exist in
            ' 2024.
            Using tb As New TextBox(), f = NewDateTime(tb, New Date(2024, 1, 31), eFormat)
                f.Show()
                Spin(Ctl(Of UpDownEx)(f, "txtMonth"), True)   ' 31 February
                Dim ok = Ctl(Of fsButton)(f, "btnOK")
                ClickMessage(ok, 10, 10)
                ' OK is refused: the pop-up stays open and nothing is written back.
                Assert.Equal(DialogResult.None, f.DialogResult)
                Assert.Equal(New Date(2024, 1, 31), f.DateTimeValue)
                ' The text box was never given text, so it stays empty when nothing is written
                ' back.
                Assert.Equal("", tb.Text)
            End Using
        End Sub

        ''' <summary>
        ''' The year 1900 passed in is not what the year spinner starts on when bDOB is set. It is
        ''' read before Show, so the constructor itself sets it.
        ''' </summary>
        <Fact>
        Public Sub DateOfBirthPopupStartsAnUnsetYearThirtyYearsBack()
            Using tb As New TextBox(), f = NewDateTime(tb, New Date(1900, 1, 1), frmPopupDateTime.eDisplayFormat.eDateOnly, bDOB:=True)
                Assert.Equal(Date.Now.Year - 30, Ctl(Of UpDownEx)(f, "txtYear").Value)
            End Using
        End Sub

        ''' <summary>
        ''' The first block has no parent, so the requested top is kept and the pop-up is centred
        ''' across the primary screen's width.
        ''' </summary>
        <Fact>
        Public Sub DateTimePopupOpensAtTheTopAskedForOrCentredOnItsParent()
            Using tb As New TextBox(), f = NewDateTime(tb, Seed, frmPopupDateTime.eDisplayFormat.eDateTme, iTop:=120)
                f.Show()
                Assert.Equal(120, f.Top)
                Assert.Equal(Screen.PrimaryScreen.Bounds.Width \ 2 - f.Width \ 2, f.Left)
            End Using
            ' The parent is placed at 50,40 and sized 700 x 500. With a parent given, the pop-up
            ' is centred on it in both directions and the requested top of 100 is not used.
            Using p As New Form() With {.StartPosition = FormStartPosition.Manual, .Bounds = New Rectangle(50, 40, 700, 500)},
                  tb As New TextBox(), f = NewDateTime(tb, Seed, frmPopupDateTime.eDisplayFormat.eDateTme, p)
                p.Show()
                f.Show()
                ' A tolerance of 1 px allows for rounding when halves are taken. For example, the
                ' expected top is 40 + 250 - f.Height \ 2.
                Assert.Equal(p.Top + p.Height \ 2 - f.Height \ 2, f.Top, 1.0)
                Assert.Equal(p.Left + p.Width \ 2 - f.Width \ 2, f.Left, 1.0)
            End Using
        End Sub

        ''' <summary>
        ''' Runs on a pop-up with the date and time format and the usual SteelBlue colours.
        ''' </summary>
        <Fact>
        Public Sub DateTimePopupPaintsItsBackgroundInTheColourGiven()
            Using tb As New TextBox(), f = NewDateTime(tb, Seed, frmPopupDateTime.eDisplayFormat.eDateTme)
                f.Show()
                Using bmp = Snap(f)
                    ' Left of the buttons at the bottom there is only background.
                    Assert.True(Count(bmp, New Rectangle(20, f.ClientSize.Height - 30, 100, 20), Color.SteelBlue, 60) > 1000)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Same seed and colours as NewDateTime, with no parent.
        ''' </summary>
        Private Shared Function NewTime(tb As TextBox, Optional iTop As Integer = 100) As frmPopupTime
            Return New frmPopupTime(iTop, 0, tb, Color.SteelBlue, Color.White, Nothing, True, Seed, Color.LightGreen)
        End Function

        <Fact>
        Public Sub TimePopupReturnsTheSpunTimeOnOK()
            Using tb As New TextBox(), f = NewTime(tb)
                f.Show()
                ' Three hour steps from 9 give 12.
                Spin(Ctl(Of UpDownEx)(f, "txtHour"), True, 3)     ' 9 -> 12
                ' Six minute steps down from 5 go 4, 3, 2, 1, 0 and then wrap to 59 without taking
                ' an hour off, so the result is 12:59.
                Spin(Ctl(Of UpDownEx)(f, "txtMinute"), False, 6)  ' 5 -> 59
                Dim ok = Ctl(Of fsButton)(f, "btnOK")
                ClickMessage(ok, 10, 10)
                Assert.Equal(DialogResult.OK, f.DialogResult)
                Assert.Equal(New Date(2024, 3, 15, 12, 59, 0), f.DateTimeValue)
                ' Unlike the date and time pop-up, this one writes the time as hours and minutes.
                Assert.Equal("12:59", tb.Text)
            End Using
        End Sub

        ''' <summary>
        ''' The text box starts with "09:05" so it can be seen that Cancel leaves it unchanged after
        ''' the hour was moved.
        ''' </summary>
        <Fact>
        Public Sub TimePopupCancelKeepsTheValuePassedIn()
            Using tb As New TextBox() With {.Text = "09:05"}, f = NewTime(tb)
                f.Show()
                Spin(Ctl(Of UpDownEx)(f, "txtHour"), True)
                Dim cancel = Ctl(Of fsButton)(f, "btnExit")
                ClickMessage(cancel, 10, 10)
                Assert.Equal(DialogResult.Cancel, f.DialogResult)
                Assert.Equal(Seed, f.DateTimeValue)
                Assert.Equal("09:05", tb.Text)
            End Using
        End Sub

        ''' <summary>
        ''' A top 50 px above the screen's bottom leaves no room for the pop-up below it. It is
        ''' expected to open with its bottom edge at the requested top: Top = iBottom - 50 -
        ''' f.Height.
        ''' </summary>
        <Fact>
        Public Sub TimePopupGoesAboveTheTopAskedForWhenItWouldLeaveTheScreen()
            Dim iBottom = Screen.PrimaryScreen.Bounds.Height
            Using tb As New TextBox(), f = NewTime(tb, iBottom - 50)
                f.Show()
                Assert.Equal(iBottom - 50 - f.Height, f.Top)
            End Using
            ' Near the top of the screen there is room, so the requested top of 60 is kept.
            Using tb As New TextBox(), f = NewTime(tb, 60)
                f.Show()
                Assert.Equal(60, f.Top)
            End Using
        End Sub


        '---------------------------------------------------------------- StatusBar / StatusBarControl

        ''' <summary>
        ''' One of the two near-identical status bars with the events it raised. The panes are added
        ''' through the bar's own AddItem with its own item class; the rest is called late-bound.
        ''' </summary>
        Private Class Bar
            Implements IDisposable
            ''' <summary>
            ''' The bar in use, typed as Control for mouse input and snapshots.
            ''' </summary>
            Public Ctl As Control
            ''' <summary>
            ''' The form is 600 x 60, enough for the 600 x 30 bar.
            ''' </summary>
            Public Host As New Form() With {.ClientSize = New Size(600, 60)}
            ''' <summary>
            ''' The items reported by PaneClick and LongPaneClick, in the order raised. The checks
            ''' compare them by reference with the objects returned from Add.
            ''' </summary>
            Public Clicks As New List(Of Object)
            Public LongClicks As New List(Of Object)

            ''' <summary>
            ''' Any kind other than "StatusBar" builds a StatusBarControl.
            ''' </summary>
            Public Sub New(kind As String)
                If kind = "StatusBar" Then
                    Dim sb As New CustomControl.StatusBar() With {.BeepDisabled = True}
                    AddHandler sb.PaneClick, Sub(o, e) Clicks.Add(e.Item)
                    AddHandler sb.LongPaneClick, Sub(o, e) LongClicks.Add(e.Item)
                    Ctl = sb
                Else
                    Dim sb As New StatusBarControl() With {.BeepDisabled = True}
                    AddHandler sb.PaneClick, Sub(o, e) Clicks.Add(e.Item)
                    AddHandler sb.LongPaneClick, Sub(o, e) LongClicks.Add(e.Item)
                    Ctl = sb
                End If
                ' The bar is 600 px wide, so three 200 px panes fit. The pixel rectangles below
                ' assume this width and height.
                Ctl.Bounds = New Rectangle(0, 0, 600, 30)
                Ctl.ForeColor = Color.Black
                Host.Controls.Add(Ctl)
                ' Showing the host gives the bar a window handle, so its painting and its timers
                ' can run.
                Host.Show()
            End Sub

            ''' <summary>Adds a pane; the pane type is the eStatusTypes value, shared by both enums.</summary>
            Public Function Add(eType As Integer, iPos As Integer, iWidth As Integer, szText As String, Optional bmp As Bitmap = Nothing, Optional szFlash As String = "") As Object
                Dim objItem As Object
                If TypeOf Ctl Is CustomControl.StatusBar Then
                    objItem = New StatusBarItem(iPos, iWidth, szText, bmp, "", StringAlignment.Near, True, 0, szFlash, StringAlignment.Near, 12)
                    CType(Ctl, CustomControl.StatusBar).AddItem(CType(eType, CustomControl.StatusBar.eStatusTypes), CType(objItem, StatusBarItem))
                Else
                    objItem = New StatusBarControlItem(iPos, iWidth, szText, bmp, "", StringAlignment.Near, True, 0, szFlash, StringAlignment.Near, 12)
                    CType(Ctl, StatusBarControl).AddItem(CType(eType, StatusBarControl.eStatusTypes), CType(objItem, StatusBarControlItem))
                End If
                ' The same item object is what later click events report, so Assert.Same can
                ' identify the pane.
                Return objItem
            End Function

            ''' <summary>The bar for late-bound calls of the members both bars share.</summary>
            Public ReadOnly Property Late As Object
                Get
                    Return Ctl
                End Get
            End Property

            ''' <summary>
            ''' Disposing the form also disposes the bar it holds.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                Host.Dispose()
            End Sub
        End Class

        ''' <summary>
        ''' Pane type values passed to Add and to the late-bound members. The same number stands for
        ''' the same pane in both bars.
        ''' </summary>
        Private Const eSignedOn As Integer = 0, eLocation As Integer = 1, ePriceLevel As Integer = 2, eTime As Integer = 11

        ''' <summary>
        ''' Runs once for each bar class. Both must lay out and draw panes the same way.
        ''' </summary>
        <Theory>
        <InlineData("StatusBar")>
        <InlineData("StatusBarControl")>
        Public Sub StatusBarShowsEachPaneTextAfterThePreviousPane(kind As String)
            Using b As New Bar(kind)
                ' Both panes are added at position 0. The second is expected to start where the
                ' first ends, so its Position reads 200.
                b.Add(eSignedOn, 0, 200, "")
                b.Add(eLocation, 0, 200, "")
                Assert.Equal(200, b.Late.Position(eLocation))
                b.Late.PaneText(eLocation) = "WWWWWW"
                Assert.Equal("WWWWWW", b.Late.PaneText(eLocation))
                ' The bar's default member reports whether a pane of that type was added.
                ' ePriceLevel never was.
                Assert.True(b.Late(eLocation))
                Assert.False(b.Late(ePriceLevel))
                Using bmp = Snap(b.Ctl)
                    ' The first pane has empty text, so its inner area has no dark pixels. The
                    ' wide "WWWWWW" in the second pane (x 200-400) must leave more than 30.
                    Assert.Equal(0, Dark(bmp, New Rectangle(10, 8, 180, 14)))
                    Assert.True(Dark(bmp, New Rectangle(210, 8, 180, 14)) > 30, "text in the second pane")
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Runs once for each bar class with two 200 px panes side by side.
        ''' </summary>
        <Theory>
        <InlineData("StatusBar")>
        <InlineData("StatusBarControl")>
        Public Sub StatusBarRaisesPaneClickForAPressAndReleaseOnOnePane(kind As String)
            Using b As New Bar(kind)
                b.Add(eSignedOn, 0, 200, "one")
                Dim second = b.Add(eLocation, 0, 200, "two")
                ' x = 300 lies inside the second pane (200-400), so one press and release there
                ' raises exactly one PaneClick for that item.
                Mouse(b.Ctl, "OnMouseDown", 300, 15)
                Mouse(b.Ctl, "OnMouseUp", 300, 15)
                Assert.Same(second, Assert.Single(b.Clicks))
                ' Pressed on one pane and released on another: no click.
                Mouse(b.Ctl, "OnMouseDown", 100, 15)
                Mouse(b.Ctl, "OnMouseUp", 300, 15)
                Assert.Single(b.Clicks)
                ' Dragged off the pane before release: no click either.
                Mouse(b.Ctl, "OnMouseDown", 100, 15)
                ' The move goes to x = 450, which is past both panes. Leaving the pane cancels the
                ' press even though the release comes back onto it.
                Input(b.Ctl, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 450, 15, 0))
                Mouse(b.Ctl, "OnMouseUp", 100, 15)
                Assert.Single(b.Clicks)
            End Using
        End Sub

        ''' <summary>
        ''' Runs once for each bar class with a single pane under the press.
        ''' </summary>
        <Theory>
        <InlineData("StatusBar")>
        <InlineData("StatusBarControl")>
        Public Sub StatusBarRaisesLongPaneClickForAHeldPane(kind As String)
            Using b As New Bar(kind)
                Dim first = b.Add(eSignedOn, 0, 200, "one")
                Mouse(b.Ctl, "OnMouseDown", 100, 15)
                ' The hold is 4 seconds; let it be due now and wait for the bar's own timer.
                SetField(b.Ctl, "m_StartDownTime", Date.Now)
                ' The long click comes from the bar's own timer, so the result is polled for up to
                ' 2.5 s and not checked at once.
                Assert.True(WaitFor(Function() b.LongClicks.Count > 0, 2500), "long press")
                Assert.Same(first, Assert.Single(b.LongClicks))
                ' The release after it raises no plain click as well.
                Mouse(b.Ctl, "OnMouseUp", 100, 15)
                Assert.Empty(b.Clicks)
                ' A release before the hold is over cancels it.
                Mouse(b.Ctl, "OnMouseDown", 100, 15)
                Mouse(b.Ctl, "OnMouseUp", 100, 15)
                ' A condition that never holds makes this a plain pause of 1.3 s. A cancelled hold
                ' would have fired in that time.
                WaitFor(Function() False, 1300)
                Assert.Single(b.LongClicks)
            End Using
        End Sub

        ''' <summary>
        ''' Runs for each bar class with both short and long dates.
        ''' </summary>
        <Theory>
        <InlineData("StatusBar", False)>
        <InlineData("StatusBar", True)>
        <InlineData("StatusBarControl", False)>
        <InlineData("StatusBarControl", True)>
        Public Sub StatusBarClockPaneShowsTheDateAndTime(kind As String, bShort As Boolean)
            Using b As New Bar(kind)
                b.Late.ShortDate = bShort
                b.Add(eTime, 0, 300, "")
                ' The clock pane is filled by the bar's timer, not by Add. The check waits until
                ' the text is no longer empty.
                Assert.True(WaitFor(Function() CStr(b.Late.PaneText(eTime)) <> "", 2500), "clock set by the timer")
                Dim n = Date.Now
                ' Escaped slashes keep a literal "/" whatever the culture's date separator is,
                ' giving for example "15/03/24". The long form follows the culture's short date
                ' pattern.
                Dim szDate = If(bShort, n.ToString("dd\/MM\/yy"), n.ToShortDateString())
                ' Only the date and the space after it are checked, because the time part changes
                ' from second to second.
                Assert.StartsWith(szDate & " ", CStr(b.Late.PaneText(eTime)))
            End Using
        End Sub

        ''' <summary>
        ''' Runs once for each bar class on a pane with both a main and an alternate text.
        ''' </summary>
        <Theory>
        <InlineData("StatusBar")>
        <InlineData("StatusBarControl")>
        Public Sub StatusBarPaneAlternatesWithItsAltText(kind As String)
            Using b As New Bar(kind)
                b.Add(eSignedOn, 0, 200, "main")
                b.Late.AltPaneText(eSignedOn) = "other"
                Dim seen As New HashSet(Of String)
                ' The pane text is sampled repeatedly until both texts have been seen, for up to
                ' 3.5 s.
                WaitFor(Function()
                            seen.Add(CStr(b.Late.PaneText(eSignedOn)))
                            Return seen.Count = 2
                        End Function, 3500)
                ' The texts are sorted so the order in which they alternate does not matter.
                Assert.Equal({"main", "other"}, seen.OrderBy(Function(x) x).ToArray())
            End Using
        End Sub

        ''' <summary>
        ''' Runs once for each bar class on a pane given flash text.
        ''' </summary>
        <Theory>
        <InlineData("StatusBar")>
        <InlineData("StatusBarControl")>
        Public Sub StatusBarBlinksTheTextThatAsksForAttention(kind As String)
            Using b As New Bar(kind)
                b.Add(eSignedOn, 0, 200, "OFFLINE", szFlash:="offline")
                Dim bShown, bBlank As Boolean
                ' Each sample of the pane's text area counts as shown when it has more than 20
                ' dark pixels and as blank otherwise. The loop stops once both states have been
                ' seen.
                WaitFor(Function()
                            Using bmp = Snap(b.Ctl)
                                If Dark(bmp, New Rectangle(4, 6, 150, 18)) > 20 Then bShown = True Else bBlank = True
                            End Using
                            Return bShown AndAlso bBlank
                        End Function, 3500)
                Assert.True(bShown, "text shown")
                Assert.True(bBlank, "text blanked")
            End Using
        End Sub

        ''' <summary>
        ''' Runs once for each bar class on a pane given an image.
        ''' </summary>
        <Theory>
        <InlineData("StatusBar")>
        <InlineData("StatusBarControl")>
        Public Sub StatusBarDrawsThePaneImageWithCyanTransparent(kind As String)
            Using b As New Bar(kind), icon As New Bitmap(16, 16)
                Using g = Graphics.FromImage(icon)
                    ' The icon is 16 x 16 and filled with pure cyan (0,255,255) around an 8 x 8
                    ' red square of 64 pixels.
                    g.Clear(Color.FromArgb(0, 255, 255))
                    g.FillRectangle(Brushes.Red, 4, 4, 8, 8)
                End Using
                b.Add(eSignedOn, 0, 200, "")
                b.Late.PaneBitMap(eSignedOn) = icon
                Using bmp = Snap(b.Ctl)
                    Dim r As New Rectangle(0, 0, 200, 30)
                    Assert.True(Count(bmp, r, Color.Red, 30) > 20, "image drawn")
                    ' More than 20 red pixels must appear while no pixel within 30 of cyan does,
                    ' so the cyan part of the image is not drawn.
                    Assert.Equal(0, Count(bmp, r, Color.FromArgb(0, 255, 255), 30))
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Runs once for each bar class.
        ''' </summary>
        <Theory>
        <InlineData("StatusBar")>
        <InlineData("StatusBarControl")>
        Public Sub StatusBarPaneTextCanBeSetFromAnotherThread(kind As String)
            Using b As New Bar(kind)
                b.Add(eSignedOn, 0, 200, "")
                ' SafeSetPaneText is called on a worker thread, not the thread that created the
                ' bar.
                Dim t As New Threading.Thread(Sub() b.Late.SafeSetPaneText(eSignedOn, "from worker"))
                t.Start()
                ' The worker ends only after the call returns. The text is then read back on the
                ' thread that owns the bar.
                Assert.True(WaitFor(Function() Not t.IsAlive, 3000))
                Assert.Equal("from worker", b.Late.PaneText(eSignedOn))
            End Using
        End Sub

        ''' <summary>
        ''' Runs once for each bar class with a single 200 px pane.
        ''' </summary>
        <Theory>
        <InlineData("StatusBar")>
        <InlineData("StatusBarControl")>
        Public Sub StatusBarPaintsPanesInTheBackColourOrTheTheme(kind As String)
            Using b As New Bar(kind)
                b.Add(eSignedOn, 0, 200, "")
                b.Late.BackPaneColor1 = Color.FromArgb(200, 40, 40)
                Dim plain As Integer
                Using bmp = Snap(b.Ctl)
                    plain = Count(bmp, New Rectangle(0, 0, 200, 30), Color.FromArgb(200, 40, 40), 40)
                    ' The 200 x 30 pane has 6000 pixels, and more than half must be within 40 of
                    ' (200,40,40).
                    Assert.True(plain > 3000, "pane filled with the colour")
                End Using
                b.Late.StatusTheme = fsButton.Themes.SoftTouch
                Using bmp = Snap(b.Ctl)
                    ' The check only requires that the theme changes the count. It does not say in
                    ' which direction.
                    Assert.NotEqual(plain, Count(bmp, New Rectangle(0, 0, 200, 30), Color.FromArgb(200, 40, 40), 40))
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Runs once for each bar class.
        ''' </summary>
        <Theory>
        <InlineData("StatusBar")>
        <InlineData("StatusBarControl")>
        Public Sub StatusBarKeepsTheFirstPaneOfATypeAndItsEdgesHitNoPane(kind As String)
            Using b As New Bar(kind)
                b.Add(eSignedOn, 0, 200, "first")
                ' A second pane of a type already present is ignored. The first pane keeps its
                ' text and its 200 px width.
                b.Add(eSignedOn, 0, 50, "second")
                Assert.Equal("first", b.Late.PaneText(eSignedOn))
                Assert.Equal(200, b.Late.ItemWidth(eSignedOn))
                ' The edge columns of a pane belong to no pane.
                Mouse(b.Ctl, "OnMouseDown", 0, 15)
                Mouse(b.Ctl, "OnMouseUp", 0, 15)
                Mouse(b.Ctl, "OnMouseDown", 200, 15)
                Mouse(b.Ctl, "OnMouseUp", 200, 15)
                Assert.Empty(b.Clicks)
            End Using
        End Sub


        '---------------------------------------------------------------- ScreenSaver

        ''' <summary>A shown screen saver on a black form; disposing stops its worker thread.</summary>
        Private Shared Function NewSaver(host As Form) As ScreenSaver
            ' The saver fills the 300 x 200 client area on black, so yellow text and coloured
            ' pictures stand out. In each Using block the saver is disposed before its host form.
            Dim ss As New ScreenSaver() With {.Bounds = New Rectangle(0, 0, 300, 200), .BackColor = Color.Black}
            host.ClientSize = New Size(300, 200)
            host.Controls.Add(ss)
            host.Show()
            Return ss
        End Function

        ''' <summary>Left-most column holding the colour c, or -1.</summary>
        Private Shared Function LeftMost(bmp As Bitmap, c As Color) As Integer
            ' Each column is scanned as a 1 px wide strip, from left to right, with a tolerance of
            ' 60. The result is the first column holding the colour.
            For x As Integer = 0 To bmp.Width - 1
                If Count(bmp, New Rectangle(x, 0, 1, bmp.Height), c, 60) > 0 Then Return x
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Shows the scroll-text mode drawing yellow text that moves left over time.
        ''' </summary>
        <Fact>
        Public Sub ScreenSaverScrollsItsTextToTheLeft()
            Using host As New Form(), ss = NewSaver(host)
                ss.TextColour = Color.Yellow
                ss.Mode = ScreenSaver.enumMode.eScrollText
                ss.ScrollText = "Welcome"
                ss.StartScreenSaver()
                Dim x0 As Integer = -1
                Assert.True(WaitFor(Function()
                                        Using bmp = Snap(ss)
                                            x0 = LeftMost(bmp, Color.Yellow)
                                        End Using
                                        Return x0 >= 0
                                    End Function, 2000), "text drawn")
                ' The text is first seen with its left edge between 140 and 160 in the 300 px wide
                ' control, near the middle.
                Assert.InRange(x0, 140, 160)
                ' Starting from x0 keeps the failure message meaningful if the text is never found
                ' again.
                Dim x1 As Integer = x0
                Assert.True(WaitFor(Function()
                                        Using bmp = Snap(ss)
                                            x1 = LeftMost(bmp, Color.Yellow)
                                        End Using
                                        ' The text must move more than 5 px left of where it was
                                        ' first seen within 3 s.
                                        Return x1 >= 0 AndAlso x1 < x0 - 5
                                    End Function, 3000), "text moved left from " & x0 & " to " & x1)
            End Using
        End Sub

        ''' <summary>
        ''' Shows the picture mode stepping through two one-colour pictures.
        ''' </summary>
        <Fact>
        Public Sub ScreenSaverShowsItsPicturesInTurn()
            Dim files As New List(Of String)
            Try
                For Each c In {Color.Red, Color.Lime}
                    ' Each picture file gets a unique name in the temp folder, so parallel runs do
                    ' not clash.
                    Dim szFile = IO.Path.Combine(IO.Path.GetTempPath(), "ctlB-ss-" & Guid.NewGuid().ToString("N") & ".png")
                    Using bmp As New Bitmap(20, 20), g = Graphics.FromImage(bmp)
                        g.Clear(c)
                        bmp.Save(szFile, Imaging.ImageFormat.Png)
                    End Using
                    ' The file is added to the list only after it is saved, so the Finally block
                    ' deletes only files that exist.
                    files.Add(szFile)
                Next
                Using host As New Form(), ss = NewSaver(host)
                    ss.Mode = ScreenSaver.enumMode.ePictures
                    ' Files are added in the order red, then lime.
                    files.ForEach(AddressOf ss.AddFile)
                    Assert.Equal(2, ss.FileCount)
                    ss.StartScreenSaver()
                    ' The run starts with the second file, stretched over the whole control.
                    Assert.True(WaitFor(Function()
                                            Using bmp = Snap(ss)
                                                ' 50000 of the 60000 pixels must be lime, so the 20
                                                ' x 20 picture is stretched over the whole control.
                                                Return Count(bmp, New Rectangle(0, 0, 300, 200), Color.Lime, 10) > 50000
                                            End Using
                                        End Function, 2000), "second picture")
                    ' A delay of 1 makes the next picture come within the 4 s wait.
                    ss.PictureDelay = 1
                    Assert.True(WaitFor(Function()
                                            Using bmp = Snap(ss)
                                                Return Count(bmp, New Rectangle(0, 0, 300, 200), Color.Red, 10) > 50000
                                            End Using
                                        End Function, 4000), "first picture next")
                    ss.StopScreenSaver()
                    ' Stopping the saver empties its file list.
                    Assert.Equal(0, ss.FileCount)
                End Using
            Finally
                ' Runs even when an assertion fails. The saver was already disposed when its Using
                ' block ended inside the Try.
                files.ForEach(AddressOf IO.File.Delete)
            End Try
        End Sub

        ''' <summary>
        ''' Sets a one-second time-out and counts how often OnTimeOut is raised.
        ''' </summary>
        <Fact>
        Public Sub ScreenSaverRaisesTimeOutOnceAfterTheTimeGiven()
            Using host As New Form(), ss = NewSaver(host)
                Dim n As Integer = 0
                ' Interlocked keeps the count correct whatever thread raises the event.
                AddHandler ss.OnTimeOut, Sub(o, e) Threading.Interlocked.Increment(n)
                ss.SetAutoCloseTimeOut(1)
                ' Right after the call the event has not yet been raised, so the time-out does not
                ' fire at once.
                Assert.Equal(0, n)
                Assert.True(WaitFor(Function() n > 0, 4000), "time-out")
                ' A pause of 1.3 s after the first event. The count must still be 1, so the
                ' time-out does not repeat.
                WaitFor(Function() False, 1300)
                Assert.Equal(1, n)
            End Using
        End Sub

        ''' <summary>
        ''' Scroll text and a colour are set, but the power-save mode must still draw nothing.
        ''' </summary>
        <Fact>
        Public Sub ScreenSaverInPowerSaveDrawsNothing()
            Using host As New Form(), ss = NewSaver(host)
                ss.TextColour = Color.Yellow
                ss.ScrollText = "Welcome"
                ss.Mode = ScreenSaver.enumMode.ePowerSave
                ss.StartScreenSaver()
                ' A 300 ms pause gives the saver time to draw if it were going to.
                WaitFor(Function() False, 300)
                Using bmp = Snap(ss)
                    Assert.Equal(-1, LeftMost(bmp, Color.Yellow))
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Each case passes a time iAhead seconds from now and 10 to the private TimerNowDue. A
        ''' time in the past is due, 5 s ahead is not, and 12 s ahead is due again.
        ''' </summary>
        <Theory>
        <InlineData(-5, True)>
        <InlineData(5, False)>
        <InlineData(12, True)>
        Public Sub ScreenSaverPictureIsDueOnceItsTimeHasComeOrTheClockWentBack(iAhead As Integer, bDue As Boolean)
            Using host As New Form(), ss = NewSaver(host)
                ' TimerNowDue is not public, so it is reached by reflection with the instance
                ' flags.
                Dim mi = GetType(ScreenSaver).GetMethod("TimerNowDue", Flags)
                Assert.Equal(bDue, CBool(mi.Invoke(ss, {Date.Now.AddSeconds(iAhead), 10})))
            End Using
        End Sub


        '---------------------------------------------------------------- ReceiptDesign / VoucherDesign

        ''' <summary>Shows a designer with 10-pixel cells in a form big enough for the whole grid.</summary>
        Private Shared Function ShowDesigner(Of T As ScrollableControl)(host As Form, c As T) As T
            ' The host is placed at the screen's origin and made larger than the 600 x 640
            ' designer, so the whole grid is on screen and client points map directly to cells.
            host.StartPosition = FormStartPosition.Manual
            host.Location = New Point(0, 0)
            host.ClientSize = New Size(620, 660)
            c.Bounds = New Rectangle(0, 0, 600, 640)
            ' Without AllowDrop the designer would not receive the drag events sent by Drag.
            c.AllowDrop = True
            host.Controls.Add(c)
            host.Show()
            ' Called late-bound because T is only known to be a ScrollableControl. With 10 px
            ' cells, a client point maps to a cell by integer division: x = 52 is column 5 and y =
            ' 205 is row 20.
            CObj(c).GridSpacing = 10
            Return c
        End Function

        ''' <summary>A palette entry dragged over (or dropped on) client point x, y of the designer.</summary>
        Private Shared Function Drag(c As Control, name As String, eLine As Integer, szText As String, iMaxWidth As Integer, x As Integer, y As Integer) As DragEventArgs
            ' The palette entry is carried as text, its parts joined by the character with code 2:
            ' line type, "17", "0", maximum width, "label" and the text.
            Dim szPayload = String.Join(Chr(2), {eLine.ToString(), "17", "0", iMaxWidth.ToString(), "label", szText})
            ' DragEventArgs carries screen coordinates, so the client point is converted first.
            Dim p = c.PointToScreen(New Point(x, y))
            ' The Effect starts as None. Whatever the handler sets it to is read back by the
            ' caller from the returned args.
            Dim e As New DragEventArgs(New DataObject(DataFormats.Text, szPayload), 0, p.X, p.Y, DragDropEffects.All, DragDropEffects.None)
            Input(c, name, e)
            Return e
        End Function

        ''' <summary>Press at one point, move to a second and release there.</summary>
        Private Shared Sub DragMouse(c As Control, x0 As Integer, y0 As Integer, x1 As Integer, y1 As Integer)
            ' Only one move event is sent between the press and the release, and it carries the
            ' left button.
            Mouse(c, "OnMouseDown", x0, y0)
            Input(c, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, x1, y1, 0))
            Mouse(c, "OnMouseUp", x1, y1)
        End Sub

        ''' <summary>Dark pixels inside the cells of a field, its outline left out.</summary>
        Private Shared Function Ink(c As Control, iCol As Integer, iRow As Integer, iCells As Integer) As Integer
            ' The rectangle is inset 2 px from each cell edge and is 6 px high, so the field's
            ' outline and the grid lines are left out. For column 5, row 20 and 8 cells it spans x
            ' 52-128 and y 202-208.
            Using bmp = Snap(c)
                Return Dark(bmp, New Rectangle(iCol * 10 + 2, iRow * 10 + 2, iCells * 10 - 4, 6))
            End Using
        End Function

        ''' <summary>
        ''' The receipt layout: zone 6 (footers) moved to row 10 with two body rows, and one free
        ''' field of the "any" line type at column 5, row 20.
        ''' </summary>
        Private Shared Function NewReceipt(host As Form) As ReceiptDesign
            ' The default member sets zone 6's row to 10, and SeperatorHeight gives it two more
            ' rows. Zone 6 then covers rows 10-12, pixels 100-129, with row 10 as its header.
            Dim rd = ShowDesigner(host, New ReceiptDesign())
            rd(6) = 10
            rd.SeperatorHeight(6) = 2
            ' The free field covers columns 5-12 and row 20, pixels x 50-130 and y 200-210. Later
            ' mouse positions are chosen against these bounds.
            rd.AddObject(New ReceiptDesign.ObjectClass() With {.Col = 5, .Row = 20, .MaxWidth = 8, .Text = "TOTAL", .LineType = ReceiptDesign.eLineType.eAny})
            rd.SaveNewSnapshot()
            Return rd
        End Function

        ''' <summary>
        ''' Each case gives a line type and a drop point, and whether the designer takes the field
        ''' there.
        ''' </summary>
        <Theory>
        <InlineData(ReceiptDesign.eLineType.eAny, 52, 302, True)>          ' outside every zone
        <InlineData(ReceiptDesign.eLineType.eItems, 52, 302, False)>
        <InlineData(ReceiptDesign.eLineType.eFooters, 52, 112, True)>      ' body of the footer zone
        <InlineData(ReceiptDesign.eLineType.eAny, 52, 112, True)>
        <InlineData(ReceiptDesign.eLineType.eItems, 52, 112, False)>
        <InlineData(ReceiptDesign.eLineType.eFooters, 52, 102, False)>     ' its header row
        <InlineData(ReceiptDesign.eLineType.eAny, 480, 302, False)>        ' right of the grid
        Public Sub ReceiptDesignTakesAFieldOnlyWhereItsLineTypeFits(eLine As ReceiptDesign.eLineType, x As Integer, y As Integer, bOK As Boolean)
            Using host As New Form(), rd = NewReceipt(host)
                Dim dropped As ReceiptDesign.ReceiptDesignEventArgs = Nothing
                AddHandler rd.OnItemDropped, Sub(o, e) dropped = e
                ' While a field is dragged over the designer, the Effect shows whether it would be
                ' taken: Link where it fits and None where it does not.
                Dim e1 = Drag(rd, "OnDragOver", eLine, "CASH", 6, x, y)
                Assert.Equal(If(bOK, DragDropEffects.Link, DragDropEffects.None), e1.Effect)
                If Not bOK Then Return
                Drag(rd, "OnDragDrop", eLine, "CASH", 6, x, y)
                Assert.NotNull(dropped)
                Assert.Equal(eLine, dropped.LineType)
                Dim objNew = CType(rd.GetObjects(rd.GetObjects.Count - 1), ReceiptDesign.ObjectClass)
                ' The new field lands in column 52 \ 10 = 5 and row y \ 10, with the width from
                ' the payload. Its zone is 0 outside every zone (y = 302, row 30) and 6 inside
                ' zone 6's body (y = 112, row 11).
                Assert.Equal({5, y \ 10, 6, If(y > 200, 0, 6)}, {objNew.Col, objNew.Row, objNew.MaxWidth, objNew.Zone})
                Assert.Equal("CASH", objNew.Text)
                Assert.True(Ink(rd, 5, y \ 10, 6) > 10, "the field is drawn with its text")
            End Using
        End Sub

        ''' <summary>
        ''' Moves the free field with a mouse drag and checks both its position and where it is
        ''' drawn.
        ''' </summary>
        <Fact>
        Public Sub ReceiptDesignMovesAFieldDraggedWithTheMouse()
            Using host As New Form(), rd = NewReceipt(host)
                Dim obj = CType(rd.GetObjects(0), ReceiptDesign.ObjectClass)
                Assert.True(Ink(rd, 5, 20, 8) > 10)
                ' The press at 62,205 is inside the field, 12 px right of its left edge. Moving by
                ' +30,+40 px moves it 3 columns and 4 rows, to 8,24.
                DragMouse(rd, 62, 205, 92, 245)
                Assert.Equal({8, 24}, {obj.Col, obj.Row})
                Assert.Equal(0, Ink(rd, 5, 20, 8))
                Assert.True(Ink(rd, 8, 24, 8) > 10, "drawn at its new place")
                ' Onto a zone header it may not go: it stays.
                DragMouse(rd, 92, 245, 92, 102)
                Assert.Equal({8, 24}, {obj.Col, obj.Row})
            End Using
        End Sub

        ''' <summary>
        ''' Drags the free field towards and past the left edge of the grid.
        ''' </summary>
        <Fact>
        Public Sub ReceiptDesignKeepsAFieldDraggedPastTheLeftEdgeOnTheGrid()
            Using host As New Form(), rd = NewReceipt(host)
                Dim obj = CType(rd.GetObjects(0), ReceiptDesign.ObjectClass)
                ' Released at 20, the left edge would be at -50, so the move is refused and the
                ' field stays at column 5.
                DragMouse(rd, 120, 205, 20, 205)        ' grabbed 70 px right of its left edge
                Assert.Equal({5, 20}, {obj.Col, obj.Row})
                DragMouse(rd, 120, 205, 67, 205)        ' its left edge 3 px short of the grid: column 0
                Assert.Equal({0, 20}, {obj.Col, obj.Row})
            End Using
        End Sub

        ''' <summary>
        ''' Widens and narrows the free field by its right edge.
        ''' </summary>
        <Fact>
        Public Sub ReceiptDesignWidensAFieldDraggedByItsRightEdge()
            Using host As New Form(), rd = NewReceipt(host)
                Dim obj = CType(rd.GetObjects(0), ReceiptDesign.ObjectClass)
                ' x = 130 is the field's right edge (50 + 8 cells), so the drag resizes it.
                ' Releasing at 160 makes the field end at column 16, giving 16 - 5 = 11 cells.
                DragMouse(rd, 130, 205, 160, 205)
                Assert.Equal(11, obj.MaxWidth)
                ' Dragging the right edge to 0, past the left edge, leaves the smallest width of 1
                ' cell.
                DragMouse(rd, 160, 205, 0, 205)
                Assert.Equal(1, obj.MaxWidth)
            End Using
        End Sub

        ''' <summary>
        ''' Resizes the grid by its bottom and right edges, with the free field limiting the right
        ''' edge.
        ''' </summary>
        <Fact>
        Public Sub ReceiptDesignResizesTheGridByItsEdgesButNotOverAField()
            Using host As New Form(), rd = NewReceipt(host)
                Dim changes As New List(Of Integer())
                ' RowColsChanged is raised once for each edge drag that changes the grid, with the
                ' rows and columns after it.
                AddHandler rd.RowColsChanged, Sub(o, e) changes.Add({e.Rows, e.Cols})
                DragMouse(rd, 100, 531, 100, 400)       ' bottom edge: 40 rows less the 6 zone headers
                DragMouse(rd, 471, 100, 300, 100)       ' right edge
                Assert.Equal({34, 30}, {rd.Rows, rd.Cols})
                ' After the bottom edge drag the grid is 34 rows by 47 columns. The right edge
                ' drag then gives 30 columns.
                Assert.Equal({New Integer() {34, 47}, New Integer() {34, 30}}, changes.ToArray())
                DragMouse(rd, 301, 100, 50, 100)        ' not left of the field's end
                ' The free field ends at column 5 + 8 = 13, so the right edge stops there and not
                ' at column 5.
                Assert.Equal(13, rd.Cols)
            End Using
        End Sub

        ''' <summary>
        ''' Moves zone 6 by its header, resizes it by its bottom line, and tries to move it onto
        ''' another zone.
        ''' </summary>
        <Fact>
        Public Sub ReceiptDesignMovesAZoneWithItsFieldsAndSizesIt()
            Using host As New Form(), rd = NewReceipt(host)
                ' A footer field in zone 6's first body row (row 11).
                Dim obj As New ReceiptDesign.ObjectClass() With {.Col = 2, .Row = 11, .MaxWidth = 5, .Text = "BYE", .LineType = ReceiptDesign.eLineType.eFooters, .Zone = 6}
                rd.AddObject(obj)
                ' Moving the header from row 10 to row 15 moves the zone's fields by the same 5
                ' rows, so the field goes from row 11 to row 16.
                DragMouse(rd, 50, 102, 50, 152)         ' header of zone 6, five rows down
                Assert.Equal(15, rd(6))
                Assert.Equal(16, obj.Row)
                ' With its header now at row 15 and two body rows, the zone's bottom line is row
                ' 18. Dragging it to row 21 gives 21 - 15 - 1 = 5 body rows.
                DragMouse(rd, 50, 180, 50, 210)         ' its bottom line (row 18) to row 21
                Assert.Equal(5, rd.SeperatorHeight(6))
                ' A zone may not be moved onto another one.
                DragMouse(rd, 50, 152, 50, 42)
                Assert.Equal(15, rd(6))
            End Using
        End Sub

        ''' <summary>
        ''' Uses a designer with only zone 6 moved to row 30 and no free field.
        ''' </summary>
        <Fact>
        Public Sub ReceiptDesignShrinksNeitherAZoneNorTheGridPastAZone()
            Using host As New Form(), rd = ShowDesigner(host, New ReceiptDesign())
                rd(6) = 30
                rd.SaveNewSnapshot()
                ' Dragging the bottom line up onto the zone's own header leaves 0 body rows, not a
                ' negative count.
                DragMouse(rd, 50, 310, 50, 300)         ' zone 6's bottom line onto its own top
                Assert.Equal(0, rd.SeperatorHeight(6))
                ' Dragging the grid's bottom edge far above zone 6 stops the grid at 25 rows. It
                ' does not cut off the zone.
                DragMouse(rd, 100, 531, 100, 100)       ' the grid's bottom edge far above zone 6
                Assert.Equal(25, rd.Rows)
            End Using
        End Sub

        ''' <summary>
        ''' Double-clicks first on an empty point and then on the free field.
        ''' </summary>
        <Fact>
        Public Sub ReceiptDesignAsksToEditADoubleClickedField()
            Using host As New Form(), rd = NewReceipt(host)
                Dim edited As Object = Nothing
                AddHandler rd.OnItemEdit, Sub(o, e) edited = e.Item
                ' The point 300,300 holds no field, so no edit is asked for.
                Mouse(rd, "OnMouseDoubleClick", 300, 300, 2)
                Assert.Null(edited)
                Mouse(rd, "OnMouseDoubleClick", 70, 205, 2)
                ' The event carries the field object itself, not a copy.
                Assert.Same(rd.GetObjects(0), edited)
            End Using
        End Sub

        ''' <summary>
        ''' Each case gives a y position and the zone expected there: zone 6 covers pixels 100-129.
        ''' </summary>
        <Theory>
        <InlineData(95, 0)>
        <InlineData(100, 6)>
        <InlineData(109, 6)>
        <InlineData(110, 6)>
        <InlineData(129, 6)>
        <InlineData(130, 0)>
        Public Sub ReceiptDesignZoneCoversItsHeaderAndBodyRows(y As Integer, iZone As Integer)
            Using host As New Form(), rd = NewReceipt(host)
                ' 95 lies above the zone's header row and 130 below its last body row. Either may
                ' give no zone or another one, so only zone 6 is ruled out there.
                Dim z = rd.InZone(0, y)
                If iZone = 0 Then
                    Assert.True(z Is Nothing OrElse z.ZoneNo <> 6)
                Else
                    Assert.Equal(iZone, z.ZoneNo)
                    ' Pixels 100-109 are the header row 10. Pixels 110-129 are the body rows 11
                    ' and 12.
                    Assert.Equal(y < 110, z.InHeader)
                End If
            End Using
        End Sub

        Private Shared Function NewVoucher(host As Form) As VoucherDesign
            ' The voucher's field has the same place and width as the receipt's free field, so the
            ' same mouse points hit it.
            Dim vd = ShowDesigner(host, New VoucherDesign())
            vd.AddObject(New VoucherDesign.ObjectClass() With {.Col = 5, .Row = 20, .MaxWidth = 8, .Text = "VOUCHER"})
            vd.SaveNewSnapshot()
            Return vd
        End Function

        ''' <summary>
        ''' Each case gives a drop point and whether the voucher designer takes the field there.
        ''' </summary>
        <Theory>
        <InlineData(52, 302, True)>
        <InlineData(480, 302, False)>
        <InlineData(52, 480, False)>
        Public Sub VoucherDesignTakesAFieldDroppedOnTheGrid(x As Integer, y As Integer, bOK As Boolean)
            Using host As New Form(), vd = NewVoucher(host)
                Dim dropped As VoucherDesign.ObjectClass = Nothing
                AddHandler vd.OnItemDropped, Sub(o, e) dropped = e.ItemObject
                ' This designer shows Move, not Link, for a drop it would take. The points right
                ' of (x = 480) and below (y = 480) the grid are refused.
                Dim e1 = Drag(vd, "OnDragOver", 0, "GIFT", 6, x, y)
                Assert.Equal(If(bOK, DragDropEffects.Move, DragDropEffects.None), e1.Effect)
                If Not bOK Then Return
                Drag(vd, "OnDragDrop", 0, "GIFT", 6, x, y)
                ' The dropped field is added after the existing one, at index 1, and the event
                ' carries that same object.
                Assert.Same(vd.GetObjects(1), dropped)
                Assert.Equal({5, 30, 6}, {dropped.Col, dropped.Row, dropped.MaxWidth})
                Assert.Equal("GIFT", dropped.Text)
                Assert.True(Ink(vd, 5, 30, 6) > 10, "the field is drawn with its text")
            End Using
        End Sub

        ''' <summary>
        ''' Moves and then widens the voucher's field with the mouse.
        ''' </summary>
        <Fact>
        Public Sub VoucherDesignMovesAndWidensAFieldWithTheMouse()
            Using host As New Form(), vd = NewVoucher(host)
                Dim obj = CType(vd.GetObjects(0), VoucherDesign.ObjectClass)
                ' A move of +30,+40 px puts the field at column 8, row 24, as in the receipt
                ' designer.
                DragMouse(vd, 62, 205, 92, 245)
                Assert.Equal({8, 24}, {obj.Col, obj.Row})
                Assert.True(Ink(vd, 8, 24, 8) > 10, "drawn at its new place")
                ' After the move, the right edge is at 80 + 80 = 160. Dragging it 40 px further
                ' gives 8 + 4 = 12 cells.
                DragMouse(vd, 160, 245, 200, 245)
                Assert.Equal(12, obj.MaxWidth)
            End Using
        End Sub

        ''' <summary>
        ''' Drags the voucher's field past the left edge and then past the top edge of the grid.
        ''' </summary>
        <Fact>
        Public Sub VoucherDesignKeepsAFieldDraggedPastTheLeftOrTopEdgeOnTheGrid()
            Using host As New Form(), vd = NewVoucher(host)
                Dim obj = CType(vd.GetObjects(0), VoucherDesign.ObjectClass)
                DragMouse(vd, 120, 205, 20, 205)        ' grabbed 70 px right of its left edge
                Assert.Equal({5, 20}, {obj.Col, obj.Row})
                DragMouse(vd, 120, 205, 67, 205)        ' its left edge 3 px short of the grid: column 0
                Assert.Equal({0, 20}, {obj.Col, obj.Row})
                ' The left edge falling 3 px short of the grid still snaps to column 0. Here the
                ' top would be 8 px above the grid, and that move is refused.
                DragMouse(vd, 20, 208, 20, 0)           ' grabbed 8 px below its top, its top 8 px above the grid
                Assert.Equal({0, 20}, {obj.Col, obj.Row})
            End Using
        End Sub

        ''' <summary>
        ''' Narrows a double-width field to a single cell and checks that it is still drawn.
        ''' </summary>
        <Fact>
        Public Sub VoucherDesignDrawsADoubleWidthFieldNarrowedToOneCell()
            Using host As New Form(), vd = NewVoucher(host)
                Dim obj = CType(vd.GetObjects(0), VoucherDesign.ObjectClass)
                obj.DoubleWidth = True
                ' Dragging the right edge from 130 past the left edge leaves the smallest width of
                ' 1 cell, even with DoubleWidth set.
                DragMouse(vd, 130, 205, 0, 205)         ' its right edge dragged past its left
                Assert.Equal(1, obj.MaxWidth)
                Assert.True(Ink(vd, 5, 20, 1) > 0, "the field is drawn with its text")
            End Using
        End Sub

        ''' <summary>
        ''' Resizes the voucher's grid by its bottom and right edges.
        ''' </summary>
        <Fact>
        Public Sub VoucherDesignResizesTheGridByItsEdges()
            Using host As New Form(), vd = NewVoucher(host)
                Dim changes As New List(Of Integer())
                AddHandler vd.RowColsChanged, Sub(o, e) changes.Add({e.Rows, e.Cols})
                DragMouse(vd, 100, 471, 100, 400)
                ' The field ends at column 13, so the right edge drag to 50 stops there.
                DragMouse(vd, 471, 100, 50, 100)        ' not left of the field's end
                Assert.Equal({40, 13}, {vd.Rows, vd.Cols})
                ' Each edge drag raises RowColsChanged once: first 40 by 47, then 40 by 13.
                Assert.Equal({New Integer() {40, 47}, New Integer() {40, 13}}, changes.ToArray())
            End Using
        End Sub

        ''' <summary>
        ''' Double-clicks inside the voucher's field at 70,205.
        ''' </summary>
        <Fact>
        Public Sub VoucherDesignAsksToEditADoubleClickedField()
            Using host As New Form(), vd = NewVoucher(host)
                Dim edited As Object = Nothing
                AddHandler vd.OnItemEdit, Sub(o, e) edited = e.ItemObject
                Mouse(vd, "OnMouseDoubleClick", 70, 205, 2)
                Assert.Same(vd.GetObjects(0), edited)
            End Using
        End Sub


        ''' <summary>
        ''' Runs once for each bar class on a pane with a solid red 16 x 16 image.
        ''' </summary>
        <Theory>
        <InlineData("StatusBar")>
        <InlineData("StatusBarControl")>
        Public Sub StatusBarFlashesAPaneImageOnAndOff(kind As String)
            Using b As New Bar(kind), icon As New Bitmap(16, 16)
                Using g = Graphics.FromImage(icon)
                    g.Clear(Color.Red)
                End Using
                b.Add(eSignedOn, 0, 200, "", icon)
                b.Late.FlashImage(eSignedOn) = True
                Dim bShown, bHidden As Boolean
                ' A sample of the first pane counts as shown with more than 100 red pixels and as
                ' hidden otherwise. Both states must be seen within 3.5 s.
                WaitFor(Function()
                            Using bmp = Snap(b.Ctl)
                                If Count(bmp, New Rectangle(0, 0, 200, 30), Color.Red, 30) > 100 Then bShown = True Else bHidden = True
                            End Using
                            Return bShown AndAlso bHidden
                        End Function, 3500)
                Assert.True(bShown, "image shown")
                Assert.True(bHidden, "image hidden")
            End Using
        End Sub

        ''' <summary>
        ''' Each case gives the bar class, an alignment, and the band of the 200 px pane where the
        ''' whole image must lie.
        ''' </summary>
        <Theory>
        <InlineData("StatusBar", StringAlignment.Near, 0, 40)>
        <InlineData("StatusBar", StringAlignment.Far, 160, 200)>
        <InlineData("StatusBar", StringAlignment.Center, 80, 120)>
        <InlineData("StatusBarControl", StringAlignment.Near, 0, 40)>
        <InlineData("StatusBarControl", StringAlignment.Far, 160, 200)>
        <InlineData("StatusBarControl", StringAlignment.Center, 80, 120)>
        Public Sub StatusBarPlacesThePaneImageByItsAlignment(kind As String, eAlign As StringAlignment, x0 As Integer, x1 As Integer)
            Using b As New Bar(kind), icon As New Bitmap(16, 16)
                Using g = Graphics.FromImage(icon)
                    g.Clear(Color.Red)
                End Using
                b.Add(eSignedOn, 0, 200, "", icon)
                ' The alignment is set from a worker thread, as in the pane text case.
                Dim t As New Threading.Thread(Sub() b.Late.SafeSetPaneBitMapAlignment(eSignedOn, eAlign))
                t.Start()
                Assert.True(WaitFor(Function() Not t.IsAlive, 3000))
                Using bmp = Snap(b.Ctl)
                    Dim n = Count(bmp, New Rectangle(0, 0, 200, 30), Color.Red, 30)
                    Assert.True(n > 100)
                    ' Every red pixel in the pane must lie inside the band: the first 40 px, the
                    ' last 40 px, or the middle 40 px.
                    Assert.Equal(n, Count(bmp, New Rectangle(x0, 0, x1 - x0, 30), Color.Red, 30))
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Runs once for each bar class, each time both with and without WinDblBuffer.
        ''' </summary>
        <Theory>
        <InlineData("StatusBar")>
        <InlineData("StatusBarControl")>
        Public Sub StatusBarRedrawsItsPanesAtANewSizeOrStraightOnScreen(kind As String)
            ' Each value gets a new bar, so no drawing state carries over from the first pass.
            For Each bDirect In {False, True}
                Using b As New Bar(kind)
                    b.Late.WinDblBuffer = bDirect
                    b.Add(eSignedOn, 0, 200, "")
                    b.Late.BackPaneColor1 = Color.FromArgb(200, 40, 40)
                    ' One snapshot at the first height of 30 px, so the bar has already drawn once
                    ' before it is resized.
                    Snap(b.Ctl).Dispose()
                    b.Ctl.Height = 50
                    Using bmp = Snap(b.Ctl)
                        ' The strip at y 36-44 lies below the old height. More than 1000 of its
                        ' 1440 pixels must now be the pane colour.
                        Assert.True(Count(bmp, New Rectangle(10, 36, 180, 8), Color.FromArgb(200, 40, 40), 40) > 1000, "pane fills the new height, direct " & bDirect)
                    End Using
                End Using
            Next
        End Sub


        ''' <summary>
        ''' Scrolls the receipt designer and drops a field into the scrolled view.
        ''' </summary>
        <Fact>
        Public Sub ReceiptDesignPlacesADropInTheScrolledViewWhereItIsShown()
            Using host As New Form(), rd = NewReceipt(host)
                ' At 300 x 200 the designer is smaller than its grid, so it can scroll.
                rd.Size = New Size(300, 200)
                rd.AutoScrollPosition = New Point(0, 100)
                ' AutoScrollPosition is set with a positive offset but reads back negative, as
                ' Windows Forms reports it.
                Assert.Equal(-100, rd.AutoScrollPosition.Y)
                Drag(rd, "OnDragDrop", ReceiptDesign.eLineType.eAny, "TIP", 4, 52, 152)
                Dim objNew = CType(rd.GetObjects(rd.GetObjects.Count - 1), ReceiptDesign.ObjectClass)
                ' The drop at client y = 152 lies 100 px down the content, at y = 252, so the
                ' field lands in row 25. Column 5 comes from x = 52.
                Assert.Equal({5, 25}, {objNew.Col, objNew.Row})
            End Using
        End Sub

    End Class
End Namespace
