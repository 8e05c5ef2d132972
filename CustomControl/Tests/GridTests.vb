Imports System.Collections
Imports System.Linq
Imports CustomControl
Imports Xunit
Imports H = Tests.DesignAndStatusTests

Namespace Tests
    ''' <summary>
    ''' The grids and calendars that wait for CustomJournal's key class: CalendarControl with its
    ''' pop-up frmPopupDate, BookingGrid, CustomGridView and ReportView, driven through their own
    ''' input as a host uses them.
    ''' </summary>
    Public Class GridTests

        '---------------------------------------------------------------- CalendarControl

        ''' <summary>A shown calendar, 700 wide so each day is 100 pixels, painted once so its layout is known.</summary>
        Private Shared Function NewCalendar(host As Form, dt As Date) As CalendarControl
            ' The host is 20 pixels larger than the calendar each way, so the whole control lies
            ' inside the shown client area and every cell can be painted and hit.
            host.ClientSize = New Size(720, 420)
            Dim cal As New CalendarControl() With {.Bounds = New Rectangle(0, 0, 703, 403), .BeepDisabled = True}
            host.Controls.Add(cal)
            host.Show()
            ' The date is set only after Show; the paint that follows lays out the weeks of that
            ' month, which DayPoint then reads.
            cal.SelectedDate = dt
            H.Snap(cal).Dispose()
            Return cal
        End Function

        ''' <summary>Centre of the cell where the calendar drew the day dt.</summary>
        Private Shared Function DayPoint(cal As CalendarControl, dt As Date) As Point
            ' Each entry of the day matrix is read late-bound through m_dtDate and m_objRec. Dates
            ' are compared exactly, so dt must carry no time of day.
            For Each objDay In H.Field(Of ArrayList)(cal, "m_arrDayMatrix")
                If objDay.m_dtDate = dt Then
                    Dim r As Rectangle = objDay.m_objRec
                    Return New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2)
                End If
            Next
            ' Asking for a day outside the shown weeks fails here, rather than clicking at a wrong
            ' point.
            Throw New ArgumentException("not shown: " & dt)
        End Function

        ''' <summary>
        ''' The key table is a Hashtable, so szKey must have the same type the control stored it
        ''' under. The calendar and booking grid use names such as "DOWN", the report uses digit
        ''' strings and the grid view uses integers. An absent key makes the CType yield Nothing,
        ''' and the next line then fails.
        ''' </summary>
        Private Shared Function KeyPoint(c As Control, szKey As Object) As Point
            Dim objKey = CType(H.Field(Of Hashtable)(c, "m_CollKeys")(szKey), CustomJournalKey)
            Return New Point(objKey.ixPos + objKey.iWidth \ 2, objKey.iyPos + objKey.iHeight \ 2)
        End Function

        ''' <summary>
        ''' Down and up at one point with no move between make a plain click; tests that need a hold
        ''' or a double-click send the events themselves.
        ''' </summary>
        Private Shared Sub Click(c As Control, p As Point)
            H.Mouse(c, "OnMouseDown", p.X, p.Y)
            H.Mouse(c, "OnMouseUp", p.X, p.Y)
        End Sub

        <Fact>
        Public Sub CalendarSelectsTheDayClicked()
            Using host As New Form(), cal = NewCalendar(host, New Date(2026, 12, 15))
                Dim changed As New List(Of Date)
                AddHandler cal.OnChangeDay, Sub(o, e) changed.Add(e.DateSelected)
                Dim p = DayPoint(cal, New Date(2026, 12, 23))
                Dim before As Color
                Using bmp = H.Snap(cal)
                    ' A pixel off the centre of the cell is sampled before the click; after the
                    ' click the same pixel must differ, showing the cell was repainted as
                    ' selected.
                    before = bmp.GetPixel(p.X - 30, p.Y + 10)
                End Using
                Click(cal, p)
                Assert.Equal(New Date(2026, 12, 23), cal.SelectedDate)
                ' Exactly one OnChangeDay is raised for the click, and it carries the new day.
                Assert.Equal({New Date(2026, 12, 23)}, changed.ToArray())
                Using bmp = H.Snap(cal)
                    Assert.NotEqual(before.ToArgb(), bmp.GetPixel(p.X - 30, p.Y + 10).ToArgb())
                End Using
                ' A day of the next month shown greyed at the end moves the calendar on.
                Click(cal, DayPoint(cal, New Date(2027, 1, 2)))
                ' That month starts on a Tuesday and ends on a Thursday, so its weeks run from the
                ' Monday before the 1st to the Sunday on the 3rd of the next month. The greyed 2nd
                ' is therefore in the matrix, and selecting it switches the month text.
                Assert.Equal(New Date(2027, 1, 2), cal.SelectedDate)
                Assert.Equal("January", cal.MonthText)
            End Using
        End Sub

        <Fact>
        Public Sub CalendarArrowsTurnTheMonth()
            Using host As New Form(), cal = NewCalendar(host, New Date(2026, 3, 31))
                Dim changed As New List(Of Date)
                AddHandler cal.OnChangeDay, Sub(o, e) changed.Add(e.DateSelected)
                Click(cal, New Point(15, 15))                  ' left arrow
                Click(cal, New Point(700 - 15, 15))            ' right arrow
                ' From the 31st, the left arrow lands on the 28th, February's last day in that
                ' non-leap year. The right arrow then keeps the 28th rather than going back to the
                ' 31st, so each event reports the clamped day.
                Assert.Equal({New Date(2026, 2, 28), New Date(2026, 3, 28)}, changed.ToArray())
            End Using
        End Sub

        <Fact>
        Public Sub CalendarShowsTheCountOfADay()
            Using host As New Form(), cal = NewCalendar(host, New Date(2026, 12, 15))
                Dim p = DayPoint(cal, New Date(2026, 12, 9))
                ' The count is written small at the bottom right of the day.
                Dim r As New Rectangle(p.X + 18, p.Y, 30, 20)
                ' The ink already in that corner is measured first, so only pixels added by the
                ' counts pass the check.
                Dim before As Integer
                Using bmp = H.Snap(cal)
                    before = H.Dark(bmp, r)
                End Using
                ' Two counts are added for the same date, one of them with a time of day; the test
                ' checks only that more than five dark pixels appear, not which number is drawn.
                cal.addCount(New Date(2026, 12, 9, 14, 30, 0), 3)
                cal.addCount(New Date(2026, 12, 9), 4)
                Using bmp = H.Snap(cal)
                    Assert.True(H.Dark(bmp, r) > before + 5, "count drawn at the bottom of the day")
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub CalendarSelectsAnAppointmentAndReportsADoubleClick()
            Using host As New Form(), cal = NewCalendar(host, New Date(2026, 12, 15))
                ' The default list is cleared, so the two added appointments are the only ones and
                ' index 1 is the second one added.
                cal.ClearAppointments()
                cal.AddApointMent("Smith 19:00", 42)
                cal.AddApointMent("Jones 20:00", 43)
                ' The control is painted after the list changes, so the rectangle read next
                ' belongs to the new list.
                H.Snap(cal).Dispose()
                Dim objRec As Rectangle = H.Field(Of ArrayList)(cal, "m_arrApointMents")(1).m_objRec
                ' The point is 50 pixels in from the appointment's left edge and halfway down it.
                Dim p As New Point(objRec.X + 50, objRec.Y + objRec.Height \ 2)
                Click(cal, p)
                ' ItemData is the second value given to AddApointMent for that line, 43.
                Assert.Equal(43, cal.SelectedApointment.ItemData)
                Dim opened As CalendarControl.cApointmentRec = Nothing
                AddHandler cal.OnDoubleClickApointMent, Sub(o, e) opened = e.ApointMent
                ' A double-click at the same point must raise OnDoubleClickApointMent with the
                ' record the click selected.
                H.Mouse(cal, "OnMouseDoubleClick", p.X, p.Y, 2)
                Assert.Equal("Jones 20:00", opened.Text)
            End Using
        End Sub

        <Fact>
        Public Sub CalendarScrollKeyMovesTheAppointmentsOneRowPerClickAndRepeatsWhileHeld()
            Using host As New Form(), cal = NewCalendar(host, New Date(2026, 12, 15))
                ' Nothing is cleared here, so the calendar's own appointment list is scrolled; one
                ' press moves the start row from 1 to 2.
                Dim down = KeyPoint(cal, "DOWN")
                Click(cal, down)
                ' With a condition that is never true, the wait runs its whole 1200 ms, long
                ' enough for a repeat to fire if a single click had started one; the row must
                ' still be 2.
                WaitFor(Function() False, 1200)
                Assert.Equal(2, H.Field(Of Integer)(cal, "m_iStartRow"))
                ' Held, the key repeats until the last appointment is at the top.
                H.Mouse(cal, "OnMouseDown", down.X, down.Y)
                ' Reaching row 10 within four seconds, with no further clicks, shows that the
                ' pressed key repeats.
                Assert.True(WaitFor(Function() H.Field(Of Integer)(cal, "m_iStartRow") = 10, 4000), "held key repeats")
                ' Releasing stops the repeat before the up key is clicked, so one step back leaves
                ' 9.
                H.Mouse(cal, "OnMouseUp", down.X, down.Y)
                Click(cal, KeyPoint(cal, "UP"))
                WaitFor(Function() False, 700)
                Assert.Equal(9, H.Field(Of Integer)(cal, "m_iStartRow"))
            End Using
        End Sub

        <Fact>
        Public Sub CalendarScrollKeysKeepTheSelectedAppointment()
            Using host As New Form(), cal = NewCalendar(host, New Date(2026, 12, 15))
                Dim objRec As Rectangle = H.Field(Of ArrayList)(cal, "m_arrApointMents")(1).m_objRec
                Click(cal, New Point(objRec.X + 50, objRec.Y + objRec.Height \ 2))
                ' Scrolling down one row must not change which appointment is selected, even
                ' though its drawn place moves.
                Click(cal, KeyPoint(cal, "DOWN"))
                Assert.Equal("Line 2", cal.SelectedApointment?.Text)
                ' A quick second click on a key is also a double-click.
                Dim up = KeyPoint(cal, "UP")
                ' The three events follow the order Windows uses for the second press of a
                ' double-click: down, double-click, up.
                H.Mouse(cal, "OnMouseDown", up.X, up.Y)
                H.Mouse(cal, "OnMouseDoubleClick", up.X, up.Y, 2)
                H.Mouse(cal, "OnMouseUp", up.X, up.Y)
                Assert.Equal("Line 2", cal.SelectedApointment?.Text)
            End Using
        End Sub

        <Fact>
        Public Sub CalendarScrollKeyOnAnEmptyListLeavesLaterAppointmentsShown()
            Using host As New Form(), cal = NewCalendar(host, New Date(2026, 12, 15))
                ' With the list empty, a press of the down key has nothing to scroll. The
                ' assertion below then shows that the first appointment added afterwards is drawn
                ' and can be hit, so the start row was not left past it.
                cal.ClearAppointments()
                Click(cal, KeyPoint(cal, "DOWN"))
                cal.AddApointMent("Smith 19:00", 42)
                H.Snap(cal).Dispose()
                Dim objRec As Rectangle = H.Field(Of ArrayList)(cal, "m_arrApointMents")(0).m_objRec
                Dim opened As CalendarControl.cApointmentRec = Nothing
                AddHandler cal.OnDoubleClickApointMent, Sub(o, e) opened = e.ApointMent
                ' Only a double-click event is sent, with no down or up before it, so that event
                ' alone must find the appointment.
                H.Mouse(cal, "OnMouseDoubleClick", objRec.X + 50, objRec.Y + objRec.Height \ 2, 2)
                Assert.Equal(42, opened?.ItemData)
            End Using
        End Sub

        <Fact>
        Public Sub CalendarArrowDoubleClickedTurnsTheMonthOncePerClick()
            Using host As New Form(), cal = NewCalendar(host, New Date(2026, 3, 15))
                Dim p As New Point(700 - 15, 15)               ' right arrow
                Click(cal, p)
                ' After the first click turns the calendar to April, the second press arrives as
                ' down, double-click, up. The month must turn exactly once more, to May.
                H.Mouse(cal, "OnMouseDown", p.X, p.Y, 2)
                H.Mouse(cal, "OnMouseDoubleClick", p.X, p.Y, 2)
                H.Mouse(cal, "OnMouseUp", p.X, p.Y)
                Assert.Equal(New Date(2026, 5, 15), cal.SelectedDate)
            End Using
        End Sub

        <Theory>
        <InlineData(2021, 2, 4)>      ' 28 days from a Monday
        <InlineData(2026, 12, 5)>
        <InlineData(2021, 8, 6)>      ' 31 days from a Sunday
        Public Sub CalendarShowsWholeWeeksFromMonday(iYear As Integer, iMonth As Integer, iRows As Integer)
            Using host As New Form(), cal = NewCalendar(host, New Date(iYear, iMonth, 10))
                ' February 2021 starts on a Monday and has 28 days, so it fills exactly four rows.
                ' August 2021 starts on a Sunday, so its first row begins on July 26, and its
                ' 31st, a Tuesday, needs a sixth row. December 2026 starts on a Tuesday and fills
                ' five rows.
                Assert.Equal(iRows, cal.CalRows)
                ' The matrix is an untyped ArrayList, so it is cast to Object and each date is
                ' read late-bound.
                Dim days = H.Field(Of ArrayList)(cal, "m_arrDayMatrix").Cast(Of Object).Select(Function(d) CDate(d.m_dtDate)).ToList()
                Assert.Equal(iRows * 7, days.Count)
                Assert.Equal(DayOfWeek.Monday, days(0).DayOfWeek)
                ' The month's last day is the 1st plus one month less one day, for example the
                ' 31st for August, so the shown weeks must cover the whole month.
                Assert.True(days(0) <= New Date(iYear, iMonth, 1) AndAlso days.Last() >= New Date(iYear, iMonth, 1).AddMonths(1).AddDays(-1))
            End Using
        End Sub

        '---------------------------------------------------------------- frmPopupDate

        Private Shared Function NewPopupDate(tb As TextBox, dt As Date, Optional parent As Control = Nothing, Optional iTop As Integer = 100) As frmPopupDate
            ' Only the top, the text box, the parent and the start date vary between tests; every
            ' popup gets the same values for the other arguments.
            Return New frmPopupDate(iTop, 0, tb, 0, Color.SteelBlue, Color.White, parent, True, dt, Color.LightGreen)
        End Function

        <Fact>
        Public Sub DatePopupReturnsTheDayPickedOnOK()
            Using tb As New TextBox(), f = NewPopupDate(tb, New Date(2024, 3, 15))
                f.Show()
                ' The calendar and the buttons are found by their control names in the form's own
                ' Controls collection, then painted so DayPoint has cells.
                Dim cal = CType(f.Controls("CalendarControl1"), CalendarControl)
                H.Snap(cal).Dispose()
                Click(cal, DayPoint(cal, New Date(2024, 3, 27)))
                Dim ok = CType(f.Controls("btnOK"), fsButton)
                ' The OK button is clicked 10 pixels in from its corner.
                H.ClickMessage(ok, 10, 10)
                Assert.Equal(DialogResult.OK, f.DialogResult)
                Assert.Equal(New Date(2024, 3, 27), f.DateTimeValue)
                ' The expected text is made with CStr as well, so the check compares against the
                ' current culture's date format.
                Assert.Equal(CStr(New Date(2024, 3, 27)), tb.Text)
            End Using
        End Sub

        <Fact>
        Public Sub DatePopupCancelKeepsTheDatePassedIn()
            Using tb As New TextBox() With {.Text = "before"}, f = NewPopupDate(tb, New Date(2024, 3, 15))
                f.Show()
                Dim cal = CType(f.Controls("CalendarControl1"), CalendarControl)
                H.Snap(cal).Dispose()
                Click(cal, DayPoint(cal, New Date(2024, 3, 27)))
                ' Cancel is pressed after a different day was clicked. The value stays the one
                ' passed in, and the text box keeps its old text.
                H.ClickMessage(CType(f.Controls("btnExit"), fsButton), 10, 10)
                Assert.Equal(DialogResult.Cancel, f.DialogResult)
                Assert.Equal(New Date(2024, 3, 15), f.DateTimeValue)
                Assert.Equal("before", tb.Text)
            End Using
        End Sub

        <Fact>
        Public Sub DatePopupWithoutADateOpensOnToday()
            Using tb As New TextBox(), f = NewPopupDate(tb, Date.MinValue)
                ' The popup is never shown here, so the calendar's date comes from construction
                ' alone; no date given means today.
                Assert.Equal(Date.Today, CType(f.Controls("CalendarControl1"), CalendarControl).SelectedDate)
            End Using
        End Sub

        <Fact>
        Public Sub DatePopupOpensAtTheTopAskedForOrCentredOnItsParent()
            Using tb As New TextBox(), f = NewPopupDate(tb, Date.Today, iTop:=40)
                f.Show()
                ' With no parent, the top passed in is used as it stands.
                Assert.Equal(40, f.Top)
            End Using
            Using p As New Form() With {.StartPosition = FormStartPosition.Manual, .Bounds = New Rectangle(20, 30, 800, 700)},
                  tb As New TextBox(), f = NewPopupDate(tb, Date.Today, p)
                ' The parent is shown first, so its bounds are in place when the popup positions
                ' itself. It sits at (20, 30) and is 800 x 700, so its centre is at (420, 380).
                p.Show()
                f.Show()
                ' The popup's top must be 380 less half its own height, within one pixel either
                ' way for the rounding of integer halves. The default top of 100, passed along
                ' with the parent, is not used.
                Assert.InRange(f.Top, p.Top + p.Height \ 2 - f.Height \ 2 - 1, p.Top + p.Height \ 2 - f.Height \ 2 + 1)
                Assert.InRange(f.Left, p.Left + p.Width \ 2 - f.Width \ 2 - 1, p.Left + p.Width \ 2 - f.Width \ 2 + 1)
            End Using
        End Sub


        '---------------------------------------------------------------- BookingGrid

        Private Shared Function NewBooking(host As Form, Optional iWidth As Integer = 600, Optional iHeight As Integer = 300) As BookingGrid
            ' The host is 20 pixels larger than the grid each way, so the whole grid is on screen.
            host.ClientSize = New Size(iWidth + 20, iHeight + 20)
            ' A white background gives the paint checks a known colour to compare against.
            Dim bg As New BookingGrid() With {.Bounds = New Rectangle(0, 0, iWidth, iHeight), .BackColor = Color.White}
            host.Controls.Add(bg)
            host.Show()
            Return bg
        End Function

        <Theory>
        <InlineData(9, 0, 22, 0, 15, 52)>
        <InlineData(9, 0, 10, 0, 30, 2)>
        <InlineData(10, 0, 10, 0, 15, 0)>
        Public Sub BookingGridHasAColumnForEachIntervalBeforeTheEnd(h0 As Integer, m0 As Integer, h1 As Integer, m1 As Integer, iStep As Integer, iCols As Integer)
            Using host As New Form(), bg = NewBooking(host)
                ' 9:00 to 22:00 in 15-minute steps gives 13 x 4 = 52 columns, and 9:00 to 10:00 in
                ' 30-minute steps gives 2. Equal start and end give none, because a slot that
                ' would start at the end time is not counted.
                bg.SetTimeSpan(h0, m0, h1, m1, iStep, 30)
                Dim cols = H.Field(Of Hashtable)(bg, "m_arrCols")
                Assert.Equal(iCols, cols.Count)
                ' Columns are keyed 1 to n, so cols(iCols) is the last. Its title is the end time
                ' less one step, for example 21:45 or 09:30. The colon is escaped, as TimeSpan
                ' custom formats require.
                If iCols > 0 Then Assert.Equal(New TimeSpan(h1, m1, 0).Add(TimeSpan.FromMinutes(-iStep)).ToString("hh\:mm"), CType(cols(iCols), BookingGrid.cTimeSlot).Title)
            End Using
        End Sub

        <Fact>
        Public Sub BookingGridDrawsATitledRowOfCellsUnderTheTimes()
            Using host As New Form(), bg = NewBooking(host)
                ' Two hours in 30-minute steps give four columns; the 60 matches the cell width
                ' asserted below.
                bg.SetTimeSpan(9, 0, 11, 0, 30, 60)
                bg.AddRow(1, "Table 1")
                bg.AddRow(3, "Table 3")
                Using bmp = H.Snap(bg)
                    ' Row titles on the left, four columns of cells 60 wide, three rows (row 2 untitled).
                    Assert.True(H.Dark(bmp, New Rectangle(0, 20, bg.RowTitleWidth - 2, 28)) > 20, "title")
                    ' Data cells are keyed by "row:col" strings, so "3:4" is the last cell of the
                    ' third row.
                    Dim cell = CType(H.Field(Of Hashtable)(bg, "m_arrData")("3:4"), BookingGrid.cBookingCell)
                    Assert.Equal(60, cell.Rect.Width)
                    ' The one-pixel-wide strip at the cell's right edge must carry its outline.
                    Assert.True(H.Dark(bmp, New Rectangle(cell.Rect.Right, cell.Rect.Top, 1, cell.Rect.Height)) > 20, "cell outline")
                    ' The top 14 pixels above the first column hold its time label.
                    Assert.True(H.Dark(bmp, New Rectangle(bg.RowTitleWidth, 0, 60, 14)) > 10, "time label")
                End Using
            End Using
        End Sub

        <Theory>
        <InlineData(False, True)>       ' more rows than fit
        <InlineData(True, False)>       ' more time slots than fit
        <InlineData(True, True)>
        Public Sub BookingGridScrollKeysShowAndScrollWhatDoesNotFit(bManyCols As Boolean, bManyRows As Boolean)
            Using host As New Form(), bg = NewBooking(host)
                bg.ShowScrollKeys = True
                ' Ending at 22:00 gives 52 columns of 40 pixels, 2080 in all, far wider than 600;
                ' ending at 10:00 gives four columns, 160 pixels, which fit. Thirty rows are the
                ' overflowing case and two the fitting one.
                bg.SetTimeSpan(9, 0, If(bManyCols, 22, 10), 0, 15, 40)
                For i As Integer = 1 To If(bManyRows, 30, 2)
                    bg.AddRow(i, "R" & i)
                Next
                ' Each If needs an empty String array on its false side so that both branches
                ' share one type; up and down come before left and right.
                Dim szKeys = If(bManyRows, {"UP", "DOWN"}, New String() {}).Concat(If(bManyCols, {"LEFT", "RIGHT"}, New String() {})).ToArray()
                ' The screen paints of a shown grid place its keys.
                WaitFor(Function() szKeys.All(Function(k) bg.ClientRectangle.Contains(KeyPoint(bg, k))), 2000)
                ' Every key the case calls for must sit inside the control rather than off its
                ' edge.
                For Each szKey In szKeys
                    Dim p = KeyPoint(bg, szKey)
                    Assert.True(bg.ClientRectangle.Contains(p), szKey & " key inside the control at " & p.ToString())
                Next
                ' When rows overflow, the down key is tested, otherwise the right key, each with
                ' the start field that key moves.
                Dim szScroll = If(bManyRows, "DOWN", "RIGHT")
                Dim szField = If(bManyRows, "m_iStartRow", "m_iStartCol")
                Click(bg, KeyPoint(bg, szScroll))
                ' The full wait gives a repeat time to fire if one click had started it; the start
                ' must still be 2.
                WaitFor(Function() False, 700)
                Assert.Equal(2, H.Field(Of Integer)(bg, szField))
                Using bmp = H.Snap(bg)
                    ' The key is drawn where it is hit.
                    Dim p = KeyPoint(bg, szScroll)
                    ' After the paint, the key's centre must not be background white.
                    Assert.NotEqual(Color.White.ToArgb(), bmp.GetPixel(p.X, p.Y).ToArgb())
                End Using
            End Using
        End Sub


        '---------------------------------------------------------------- CustomGridView

        ''' <summary>A shown 3 x 10 grid, 300 x 220 with its scroll keys, each cell named "r:c".</summary>
        Private Shared Function NewGrid(host As Form) As CustomGridView
            host.ClientSize = New Size(320, 240)
            ' Cols is set before any row is added, so each AddRow returns three cells.
            Dim gv As New CustomGridView() With {.Bounds = New Rectangle(0, 0, 300, 220), .Cols = 3}
            host.Controls.Add(gv)
            host.Show()
            For r As Integer = 1 To 10
                ' AddRow returns the new row's cells with Row and Col already set, so each cell is
                ' named after its own place.
                For Each objCell As CustomGridView.cGridCell In gv.AddRow()
                    objCell.Item = objCell.Row & ":" & objCell.Col
                Next
            Next
            H.Snap(gv).Dispose()
            Return gv
        End Function

        ''' <summary>Centre of the cell drawn at visible row iRow, column iCol (1-based, 100 x 30 cells).</summary>
        Private Shared Function CellPoint(iRow As Integer, iCol As Integer, Optional iTop As Integer = 0) As Point
            ' With a header band 30 high, iTop shifts every point down by that amount; row 1,
            ' column 1 then becomes (50, 45).
            Return New Point((iCol - 1) * 100 + 50, iTop + (iRow - 1) * 30 + 15)
        End Function

        <Fact>
        Public Sub GridShowsTheTextOfItsCells()
            Using host As New Form(), gv = NewGrid(host)
                ' Ten AddRow calls give ten rows.
                Assert.Equal(10, gv.Rows)
                ' Emptying cell 2:2 must leave its inside free of ink. The two rectangles are
                ' column 2 (x 100 to 200), inset by two pixels, at y 30 to 60 and 60 to 90.
                gv.Cell(2, 2).Item = ""
                Using bmp = H.Snap(gv)
                    Assert.True(H.Dark(bmp, New Rectangle(102, 32, 96, 26)) = 0, "emptied cell")
                    Assert.True(H.Dark(bmp, New Rectangle(102, 62, 96, 26)) > 10, "cell 3:2")
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub GridSelectsAndReportsTheCellClickedButNotAReadOnlyOne()
            Using host As New Form(), gv = NewGrid(host)
                Dim clicked As New List(Of String)
                AddHandler gv.OnCellClick, Sub(o, e) clicked.Add(CStr(e.Cell.Item))
                ' Row 3, column 2 is hit at (150, 75).
                Click(gv, CellPoint(3, 2))
                Assert.Equal({"3:2"}, clicked.ToArray())
                Assert.Equal("3:2", gv.SeletedCell.Item)
                Using bmp = H.Snap(gv)
                    ' The rectangle is one pixel wider and taller than the cell, so both edges of
                    ' an outline are counted; more than 100 near-blue pixels, within a tolerance
                    ' of 60, must be found.
                    Assert.True(H.Count(bmp, New Rectangle(100, 60, 101, 31), Color.Blue, 60) > 100, "selected cell outlined")
                End Using
                ' A read-only cell ignores the click: the selection stays on 3:2 and no second
                ' event is raised.
                gv.Cell(4, 2).ReadOnlyCell = True
                Click(gv, CellPoint(4, 2))
                Assert.Equal("3:2", gv.SeletedCell.Item)
                Assert.Single(clicked)
            End Using
        End Sub

        <Fact>
        Public Sub GridTapOnAKeyStripSelectsNoCell()
            Using host As New Form(), gv = NewGrid(host)
                Dim clicked As New List(Of String)
                AddHandler gv.OnCellClick, Sub(o, e) clicked.Add(CStr(e.Cell.Item))
                ' y 215 is in the last five pixels of the 220-high control, the strip that holds
                ' the horizontal keys; a tap there must not fall through to a cell.
                Click(gv, New Point(150, 215))               ' between the left and right keys
                Assert.Empty(clicked)
                Assert.Null(gv.SeletedCell)
                gv.DefaultColWidth = 90                      ' column 4 starts at x 270, under the right strip
                gv.Cols = 4
                ' The repaint lays out the fourth column before the tap.
                H.Snap(gv).Dispose()
                Click(gv, New Point(285, 100))               ' between the up and down keys
                Assert.Empty(clicked)
                Assert.Null(gv.SeletedCell)
            End Using
        End Sub

        <Fact>
        Public Sub GridScrollKeysMoveTheFirstRowAndColumnShown()
            Using host As New Form(), gv = NewGrid(host)
                ' Grid keys are stored under integers. One press of down and one of right make 2:2
                ' the top-left cell shown.
                Click(gv, KeyPoint(gv, 2))                   ' down
                Click(gv, KeyPoint(gv, 4))                   ' right
                ' The wait gives any repeat time to show, and the repaint places the cells where
                ' they now are before the hit.
                WaitFor(Function() False, 700)
                H.Snap(gv).Dispose()
                Click(gv, CellPoint(1, 1))
                Assert.Equal("2:2", gv.SeletedCell.Item)
                ' No wait is needed after up: one click steps back one row at once, giving 1:2.
                Click(gv, KeyPoint(gv, 1))                   ' up
                H.Snap(gv).Dispose()
                Click(gv, CellPoint(1, 1))
                Assert.Equal("1:2", gv.SeletedCell.Item)
                ' Every cell shown is the one hit, whatever was shown there before.
                For i As Integer = 1 To 3
                    Click(gv, KeyPoint(gv, 2))
                Next
                H.Snap(gv).Dispose()
                ' After three more presses of down, the top row shown is 4 and the first column is
                ' 2, so visible cell (r, c) holds r+3 : c+1. For example, the point of row 6,
                ' column 2 at (150, 165) must select 9:3.
                For iRow As Integer = 1 To 6
                    For iCol As Integer = 1 To 2
                        Click(gv, CellPoint(iRow, iCol))
                        Assert.Equal((iRow + 3) & ":" & (iCol + 1), gv.SeletedCell.Item)
                    Next
                Next
            End Using
        End Sub

        <Fact>
        Public Sub GridShowsColumnHeadersAboveTheRows()
            Using host As New Form(), gv = NewGrid(host)
                ' gv(1) is the first column, reached through the grid's default member.
                gv(1).HeaderText = "Name"
                gv.ShowHeaders = True
                H.Snap(gv).Dispose()
                Using bmp = H.Snap(gv)
                    Assert.True(H.Dark(bmp, New Rectangle(2, 2, 96, 26)) > 10, "header")
                End Using
                ' Headers take the first 30 pixels, so cells are hit with a 30-pixel offset.
                Click(gv, CellPoint(1, 1, 30))
                Assert.Equal("1:1", gv.SeletedCell.Item)
            End Using
        End Sub

        <Fact>
        Public Sub GridMovesAndDeletesRowsKeepingTheSelectionOnTheMovedRow()
            Using host As New Form(), gv = NewGrid(host)
                Click(gv, CellPoint(3, 1))
                ' MoveRowUp(3) swaps rows 3 and 2. The selected cell moves with its row: it keeps
                ' the text 3:1 but now reports row 2, and row 3 holds the old 2:1.
                gv.MoveRowUp(3)
                Assert.Equal("3:1", gv.SeletedCell.Item)
                Assert.Equal(2, gv.SeletedCell.Row)
                Assert.Equal("2:1", gv.Cell(3, 1).Item)
                ' MoveRowDown(2) undoes the swap and puts the selected cell back on row 3.
                gv.MoveRowDown(2)
                Assert.Equal("3:1", gv.Cell(3, 1).Item)
                Assert.Equal(3, gv.SeletedCell.Row)
                ' Deleting row 1 moves every later row up by one: row 1 now shows the old second
                ' row and row 9 the old tenth, while the texts keep their first names.
                gv.DeleteRow(1)
                Assert.Equal(9, gv.Rows)
                Assert.Equal("2:3", gv.Cell(1, 3).Item)
                Assert.Equal("10:1", gv.Cell(9, 1).Item)
            End Using
        End Sub

        <Fact>
        Public Sub GridMovingOtherRowsLeavesTheSelectionWhereItIs()
            Using host As New Form(), gv = NewGrid(host)
                Click(gv, CellPoint(5, 1))
                ' Rows 2 and 3 are swapped and then swapped back; row 5 takes part in neither
                ' swap, so the selection stays on it.
                gv.MoveRowUp(3)
                Assert.Equal("5:1", gv.SeletedCell.Item)
                gv.MoveRowDown(2)
                Assert.Equal("5:1", gv.SeletedCell.Item)
            End Using
        End Sub

        <Fact>
        Public Sub GridScrolledDownWithNoRowsShowsTheFirstRowAdded()
            ' This grid is built without NewGrid, so it starts with no rows.
            Using host As New Form(), gv As New CustomGridView() With {.Bounds = New Rectangle(0, 0, 300, 220), .Cols = 3}
                host.Controls.Add(gv)
                host.Show()
                H.Snap(gv).Dispose()
                ' Down is pressed while there are no rows; the row added afterwards must still be
                ' drawn at the top.
                Click(gv, KeyPoint(gv, 2))                   ' down
                For Each objCell As CustomGridView.cGridCell In gv.AddRow()
                    objCell.Item = "new"
                Next
                H.Snap(gv).Dispose()
                Click(gv, CellPoint(1, 1))
                ' The null-conditional keeps a missing selection from throwing, so the assertion
                ' is what reports the failure.
                Assert.Equal("new", gv.SeletedCell?.Item)
            End Using
        End Sub

        <Fact>
        Public Sub GridKeepsAnObjectAsTheItemDataOfACell()
            Using host As New Form(), gv = NewGrid(host)
                Dim objData As New Object()
                gv.Cell(1, 1).ItemData = objData
                ' Same checks reference identity: the object itself is kept, not a copy or a
                ' converted value.
                Assert.Same(objData, gv.Cell(1, 1).ItemData)
            End Using
        End Sub


        '---------------------------------------------------------------- ReportView

        ''' <summary>A shown 400 x 240 report: a red heading and 30 two-column lines, "Item n" and "n.00".</summary>
        Private Shared Function NewReport(host As Form) As ReportView
            host.ClientSize = New Size(420, 260)
            Dim rv As New ReportView() With {.Bounds = New Rectangle(0, 0, 400, 240), .BackColor = Color.White, .BeepDisabled = True}
            host.Controls.Add(rv)
            host.Show()
            ' The columns are defined before the heading and lines, so every line is laid out in
            ' them.
            TwoColumns(rv)
            rv.AddHeading("Sales", cFonts.DefaultFontName())
            For i As Integer = 1 To 30
                ' Each line gives one text per column, so "Item n" goes to column 1 and "n.00" to
                ' column 2.
                rv.AddLine({"Item " & i, i & ".00"}, ReportViewLine.enumPrinterLineTypes.eStdReportDetail)
            Next
            H.Snap(rv).Dispose()
            Return rv
        End Function

        ''' <summary>Column 1 at 0, 200 wide, left-aligned; column 2 at 200, 150 wide, right-aligned.</summary>
        Private Shared Sub TwoColumns(rv As ReportView)
            Dim szFont = cFonts.DefaultFontName()
            ' The first two numbers are each column's left edge and width as given in the summary;
            ' Near aligns left and Far aligns right.
            rv.ColInfo(1, New ReportViewCol(0, 200, StringAlignment.Near, 10, szFont))
            rv.ColInfo(2, New ReportViewCol(200, 150, StringAlignment.Far, 10, szFont))
        End Sub

        Private Shared Function TopRow(rv As ReportView) As Long
            ' The start row is a Long and is 1 while the first line is at the top.
            Return H.Field(Of Long)(rv, "m_lStartRow")
        End Function

        ''' <summary>Dark pixels in the first 200 pixels of line iLine's band as last drawn.</summary>
        Private Shared Function LineInk(rv As ReportView, bmp As Bitmap, iLine As Integer) As Integer
            Dim objLine = rv.GetLineType(iLine)
            ' Only the left 200 pixels, the first column, are measured.
            Return H.Dark(bmp, New Rectangle(0, objLine.Y1, 200, objLine.Y2 - objLine.Y1))
        End Function

        <Fact>
        Public Sub ReportShowsItsHeadingAndLinesInTheirColumns()
            Using host As New Form(), rv = NewReport(host)
                ' DetailLines counts the 30 added lines; the heading is not among them.
                Assert.Equal(30, rv.DetailLines)
                Dim objLine = rv.GetLineType(1)
                Using bmp = H.Snap(rv)
                    Assert.True(H.Count(bmp, New Rectangle(0, 0, 200, objLine.Y1), Color.Red, 80) > 10, "red heading")
                    Dim band As New Rectangle(0, objLine.Y1, 400, objLine.Y2 - objLine.Y1)
                    Assert.True(H.Dark(bmp, New Rectangle(0, band.Y, 100, band.Height)) > 10, "first column at the left")
                    ' Right alignment within 200 to 350 puts a short text such as "1.00" against
                    ' the right edge, so 300 to 350 has ink and 200 to 290 has none.
                    Assert.True(H.Dark(bmp, New Rectangle(300, band.Y, 50, band.Height)) > 5, "second column right-aligned")
                    Assert.Equal(0, H.Dark(bmp, New Rectangle(200, band.Y, 90, band.Height)))
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub ReportScrollKeysMoveOneLinePerClickAndRepeatWhileHeld()
            Using host As New Form(), rv = NewReport(host)
                Dim n As Integer = 0
                ' Every OnScroll raised is counted, and a single click must raise at least one.
                AddHandler rv.OnScroll, Sub(o, e) n += 1
                ' The report's keys are stored under digit strings. As the assertions show, "2"
                ' scrolls down one line, "1" up one line, "4" a page down and "3" a page up.
                Click(rv, KeyPoint(rv, "2"))
                WaitFor(Function() False, 700)
                Assert.Equal(2L, TopRow(rv))
                Assert.True(n > 0, "OnScroll")
                Dim down = KeyPoint(rv, "2")
                H.Mouse(rv, "OnMouseDown", down.X, down.Y)
                Assert.True(WaitFor(Function() TopRow(rv) >= 6, 3000), "held key repeats")
                H.Mouse(rv, "OnMouseUp", down.X, down.Y)
                ' The row reached at release must not change over the next 700 ms, so releasing
                ' stops the repeat.
                Dim stopped = TopRow(rv)
                WaitFor(Function() False, 700)
                Assert.Equal(stopped, TopRow(rv))
                Click(rv, KeyPoint(rv, "1"))
                ' Up moves by one line at once, with no wait.
                Assert.Equal(stopped - 1, TopRow(rv))
            End Using
        End Sub

        <Fact>
        Public Sub ReportScrollKeyDownKeepsALineThatFitsShown()
            Using host As New Form(), rv = NewReport(host)
                ' The report is rebuilt with one column, a heading and a single line; after a
                ' press of down, that line must still carry ink.
                rv.ClearReport()
                Dim szFont = cFonts.DefaultFontName()
                rv.ColInfo(1, New ReportViewCol(0, 200, StringAlignment.Near, 10, szFont))
                rv.AddHeading("Sales", szFont)
                rv.AddLine({"Total"}, ReportViewLine.enumPrinterLineTypes.eStdReportDetail)
                H.Snap(rv).Dispose()
                Click(rv, KeyPoint(rv, "2"))
                Using bmp = H.Snap(rv)
                    Assert.True(LineInk(rv, bmp, 1) > 10, "the line")
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub ReportScrollKeyDownReachesTheLastLineUnderAHeading()
            Using host As New Form(), rv = NewReport(host)
                For i As Integer = 1 To 30
                    ' Thirty presses, each followed by a paint, are enough to reach the end of
                    ' thirty lines.
                    Click(rv, KeyPoint(rv, "2"))
                    H.Snap(rv).Dispose()
                Next
                Dim objLine = rv.GetLineType(30)
                ' The last line must lie wholly inside the control and start below its top, so
                ' scrolling stops where the last line just fits under the heading.
                Assert.True(objLine.Y1 > 0 AndAlso objLine.Y2 <= rv.Height, "last line shown whole")
                Using bmp = H.Snap(rv)
                    Assert.True(LineInk(rv, bmp, 30) > 10, "the last line")
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub ReportPageKeyDownStartsAtTheFirstLineNotShownWhole()
            Using host As New Form(), rv = NewReport(host)
                Dim iWhole = Enumerable.Range(1, 30).TakeWhile(Function(i) rv.GetLineType(i).Y2 > 0 AndAlso rv.GetLineType(i).Y2 <= rv.Height).Count()
                Click(rv, KeyPoint(rv, "4"))
                Assert.Equal(1L + iWhole, TopRow(rv))
            End Using
        End Sub

        <Theory>
        <InlineData(False)>
        <InlineData(True)>
        Public Sub ReportPageKeysPageOrTellTheHost(bEvents As Boolean)
            Using host As New Form(), rv = NewReport(host)
                ' Set before the press, this flag chooses between paging and raising an event to
                ' the host.
                rv.PageKeysTriggerEvents = bEvents
                Dim pages As New List(Of String)
                AddHandler rv.OnPageDownPressed, Sub(o, e) pages.Add("down")
                AddHandler rv.OnPageUpPressed, Sub(o, e) pages.Add("up")
                ' m_lLinesInView is read before the press; it is the page size the key moves by.
                Dim inView = H.Field(Of Long)(rv, "m_lLinesInView")
                Click(rv, KeyPoint(rv, "4"))
                If bEvents Then
                    Assert.Equal({"down"}, pages.ToArray())
                    ' With events on, the host is told and the report does not move.
                    Assert.Equal(1L, TopRow(rv))
                Else
                    Assert.Empty(pages)
                    Assert.Equal(1L + inView, TopRow(rv))
                    H.Snap(rv).Dispose()
                    Click(rv, KeyPoint(rv, "3"))
                    Assert.Equal(1L, TopRow(rv))
                End If
            End Using
        End Sub

        <Fact>
        Public Sub ReportSelectsTheBlockOfLinesTapped()
            Using host As New Form(), rv = NewReport(host)
                rv.BlockSelectMode = True
                rv.ItemData(3) = "A"
                rv.ItemData(4) = "A"
                rv.ItemData(5) = "B"
                Dim objLine = rv.GetLineType(3)
                Click(rv, New Point(50, (objLine.Y1 + objLine.Y2) \ 2))
                Assert.Equal("A", rv.SelectedKey)
                Assert.Equal({False, True, True, False}, {2, 3, 4, 5}.Select(Function(i) rv.GetLineType(i).Selected).ToArray())
                Using bmp = H.Snap(rv)
                    Assert.True(H.Count(bmp, New Rectangle(0, objLine.Y1, 350, objLine.Y2 - objLine.Y1), Color.FromArgb(252, 254, 150), 10) > 500, "highlighted")
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub ReportFollowsADragAndCoastsAfterAFling()
            Using host As New Form(), rv = NewReport(host)
                H.Mouse(rv, "OnMouseDown", 100, 200)
                For y As Integer = 180 To 100 Step -20
                    ' The moves go straight to OnMouseMove with the left button held, so no real
                    ' pointer is involved.
                    H.Input(rv, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 100, y, 0))
                Next
                Dim dragged = TopRow(rv)
                Assert.True(dragged >= 4, "drag scrolled to " & dragged)
                H.Mouse(rv, "OnMouseUp", 100, 100)
                ' After release the scroll must keep going: within two seconds the start row must
                ' pass where the drag left it.
                Assert.True(WaitFor(Function() TopRow(rv) > dragged, 2000), "coasts on after release")
            End Using
        End Sub

        <Fact>
        Public Sub ReportDragMovesNothingOnASidewaysMove()
            Using host As New Form(), rv = NewReport(host)
                H.Mouse(rv, "OnMouseDown", 100, 200)
                ' The first move is at the press point and moves nothing; the next two go up 100
                ' pixels, and the last is purely sideways.
                For Each p In {New Point(100, 200), New Point(100, 150), New Point(100, 100), New Point(150, 100)}
                    H.Input(rv, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, p.X, p.Y, 0))
                Next
                ' Only the vertical part counts, so the start row is exactly 3 after the sideways
                ' move.
                Assert.Equal(3L, TopRow(rv))
                H.Mouse(rv, "OnMouseUp", 150, 100)
                ' Releasing after the sideways move still coasts upward, so the row goes past 3.
                Assert.True(WaitFor(Function() TopRow(rv) > 3, 2000), "coasts on upward")
            End Using
        End Sub

        <Fact>
        Public Sub ReportDragOnASingleLineKeepsItShown()
            Using host As New Form(), rv = NewReport(host)
                ' With a single line, dragging up and releasing must leave that line at the top.
                rv.ClearReport()
                rv.ColInfo(1, New ReportViewCol(0, 200, StringAlignment.Near, 10, cFonts.DefaultFontName()))
                rv.AddLine({"Total"}, ReportViewLine.enumPrinterLineTypes.eStdReportDetail)
                H.Mouse(rv, "OnMouseDown", 100, 200)
                For y As Integer = 180 To 100 Step -20
                    H.Input(rv, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 100, y, 0))
                Next
                Assert.Equal(1L, TopRow(rv))
                H.Mouse(rv, "OnMouseUp", 100, 100)
                ' Pump(500) lets half a second pass, long enough for any coasting to show before
                ' the second check.
                Pump(500)
                Assert.Equal(1L, TopRow(rv))
                Using bmp = H.Snap(rv)
                    Assert.True(LineInk(rv, bmp, 1) > 10, "the line")
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub ReportDrawsAnImageLine()
            ' The logo is 40 x 20, 800 red pixels in all, and the Using also disposes it.
            Using host As New Form(), rv = NewReport(host), logo As New Bitmap(40, 20)
                Using g = Graphics.FromImage(logo)
                    g.Clear(Color.Red)
                End Using
                rv.ClearReport()
                ' Column 2 runs from 300 to 350, 50 wide, so the 40-pixel image fits inside it.
                rv.ColInfo(1, New ReportViewCol(0, 300, StringAlignment.Near, 10, cFonts.DefaultFontName()))
                rv.ColInfo(2, New ReportViewCol(300, 50, StringAlignment.Near, 10, cFonts.DefaultFontName()))
                ' AddImage on a cleared report returns 1, the row it used.
                Dim lRow = rv.AddImage(logo, 2, New Rectangle(0, 0, 40, 20))
                Assert.Equal(1L, lRow)
                Using bmp = H.Snap(rv)
                    ' More than 600 of the logo's 800 pixels must appear red within the top-left
                    ' 360 x 40.
                    Assert.True(H.Count(bmp, New Rectangle(0, 0, 360, 40), Color.Red, 10) > 600, "image drawn centred in its column")
                End Using
            End Using
        End Sub


        <Fact>
        Public Sub ReportGivesBackTheDetailsOfAnImageLine()
            Using host As New Form(), rv = NewReport(host), logo As New Bitmap(40, 20)
                ' Here the image follows NewReport's thirty lines, so column 2 is the one at 200
                ' set by TwoColumns.
                Dim lRow = rv.AddImage(logo, 2, New Rectangle(0, 0, 40, 20))
                Dim objDetails = rv.GetDetails(lRow)
                ' GetDetails gives one entry per column: column 1 has none on an image line, while
                ' column 2 holds its column layout.
                Assert.Null(objDetails(0))
                Assert.Equal(200, objDetails(1).CollInfo.Left)
            End Using
        End Sub

        <Fact>
        Public Sub ReportUnderlinesTheColumnsAskedFor()
            Using host As New Form(), rv = NewReport(host)
                rv.ClearReport()
                TwoColumns(rv)
                Dim szFont = cFonts.DefaultFontName()
                rv.AddLine({"Total", "9.00"}, ReportViewLine.enumPrinterLineTypes.eStdReportDetail)
                ' The flags choose which columns get an underline: only the second one here.
                rv.AddUnderLine({False, True}, szFont, 10, FontStyle.Regular, True)
                Using bmp = H.Snap(rv)
                    Dim objLine = rv.GetLineType(2)
                    Dim band As New Rectangle(0, objLine.Y1, 400, objLine.Y2 - objLine.Y1)
                    ' Nothing is drawn under the first column, from x 0 to 199.
                    Assert.Equal(0, H.Dark(bmp, New Rectangle(0, band.Y, 199, band.Height)))
                    ' At least 140 dark pixels must appear in the 148-pixel span from 201 to 349,
                    ' so the underline runs nearly the full width of the column.
                    Assert.True(H.Dark(bmp, New Rectangle(201, band.Y, 148, band.Height)) >= 140, "line under the second column")
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub ReportFullWidthUnderlineLeavesTheColumnsOfLaterLinesShown()
            Using host As New Form(), rv = NewReport(host)
                rv.ClearReport()
                TwoColumns(rv)
                Dim szFont = cFonts.DefaultFontName()
                rv.AddLine({"Total", "9.00"}, ReportViewLine.enumPrinterLineTypes.eStdReportDetail)
                ' Passing Nothing for the flags asks for an underline across the full width.
                rv.AddUnderLine(Nothing, szFont, 14, FontStyle.Bold, True)
                ' autoCalcWidths runs after the underline and before the next line is added.
                rv.autoCalcWidths()
                Dim lRow = rv.AddLine({"Tax", "1.00"}, ReportViewLine.enumPrinterLineTypes.eStdReportDetail)
                Using bmp = H.Snap(rv)
                    Dim objLine = rv.GetLineType(CInt(lRow))
                    ' The later line must still show ink at x 300 to 350.
                    Assert.True(H.Dark(bmp, New Rectangle(300, objLine.Y1, 50, objLine.Y2 - objLine.Y1)) > 5, "second column of the later line")
                End Using
            End Using
        End Sub

    End Class
End Namespace
