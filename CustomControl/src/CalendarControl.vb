' Draws a month calendar with a scrollable list of text rows under it. Setting SelectedDate builds
' day cells that cover whole Monday-to-Sunday weeks, and calcWidthHeight lays them out in a grid
' whose cell size comes from the control size, the week count and DetailRows. DrawControl paints
' the header, the day names, the day cells with per-day counts from addCount, and the visible
' slice of rows starting at m_iStartRow, and it records each row's rectangle and the scroll key
' positions as it draws. The mouse handlers hit-test against those recorded rectangles, so they
' depend on an earlier paint. A held scroll key keeps scrolling through a timer that speeds up on
' each tick.
Imports CustomControl.Theme
Imports CustomControl


Namespace CustomControl
Public Class CalendarControl

    ''' <summary>
    ''' Month numbers as returned by Date.Month, from January = 1 to December = 12.
    ''' </summary>
    Public Enum eMonth
        eJan = 1
        eFeb = 2
        eMar = 3
        eApr = 4
        eMay = 5
        eJun = 6
        eJul = 7
        eAug = 8
        eSep = 9
        eOct = 10
        eNov = 11
        eDec = 12

    End Enum

    Private m_iCalItemWidth As Integer = 0
    Private m_iCalItemHeight As Integer = 0
    ''' <summary>
    ''' Backing value for ThemeColor. It is read on every paint.
    ''' </summary>
    Private m_objColour As Color = Color.LightGray
    ''' <summary>
    ''' Always a date with no time part, because the SelectedDate setter strips it; day cells are
    ''' compared with it by plain equality.
    ''' </summary>
    Private m_dtSelectedDate As Date
    ''' <summary>
    ''' Day cells (cCalDay) in display order, Monday first, covering whole weeks; rebuilt by
    ''' CalcDayMatrix and positioned by calcWidthHeight.
    ''' </summary>
    Private m_arrDayMatrix As New ArrayList()
    ''' <summary>
    ''' Left edge of the calendar in pixels; day cells, the header arrows and the detail rows all
    ''' start here.
    ''' </summary>
    Private m_iStartX As Integer = 1
    ''' <summary>
    ''' Top of the first week row. It starts at 0 and DrawControl sets it to header height plus
    ''' day-name height, so cell rectangles reach their final place only after the first paint.
    ''' </summary>
    Private m_iStartY As Integer = 0
    ''' <summary>
    ''' Number of week rows in the current matrix, counted by CalcDayMatrix; CalItemHeight uses it.
    ''' </summary>
    Private m_iCalRowTotal As Integer
    ''' <summary>
    ''' How many appointment rows are shown below the grid; CalItemHeight also gives each of them a
    ''' share of the height.
    ''' </summary>
    Private m_iDetailRows As Integer = 3
    ''' <summary>
    ''' Optional off-screen bitmap. When set, painting goes into it and it is then copied to the
    ''' screen; it is dropped on resize when its size no longer matches.
    ''' </summary>
    Private m_bmpOffscreen As Bitmap = Nothing
    ''' <summary>
    ''' Height of the month/year bar and arrows, copied from m_iKeySize in DrawControl; zero until
    ''' the first paint.
    ''' </summary>
    Private m_iHeadHeight As Integer
    ''' <summary>
    ''' Height of the day-name strip, recomputed from the font on every paint.
    ''' </summary>
    Private m_iDaysHeight As Integer = 30
    ''' <summary>
    ''' Scroll keys by name ("UP", "DOWN") built by InitKey; DrawScrollKeys writes their positions
    ''' and the mouse handlers hit-test against them.
    ''' </summary>
    Private m_CollKeys As New Hashtable()
    ''' <summary>
    ''' Side in pixels of each scroll key and also the height of the header bar.
    ''' </summary>
    Private m_iKeySize As Integer = 30
    ''' <summary>
    ''' Theme given to every key that InitKey creates or updates.
    ''' </summary>
    Private m_objTheme As fsButton.Themes = fsButton.Themes.SoftTouch
    ''' <summary>
    ''' 1-based index of the first appointment drawn in the detail area; the scroll code keeps it
    ''' between 1 and the appointment count.
    ''' </summary>
    Private m_iStartRow As Integer = 1
    Private m_arrApointMents As New ArrayList()
    Private m_objLeftArrow As Bitmap
    Private m_objRightArrow As Bitmap
    Private m_objLightGreyBrush As SolidBrush
    ''' <summary>
    ''' Per-day counters keyed by a midnight Date, so lookups with day-cell dates match.
    ''' </summary>
    Private m_arrCounters As New Hashtable()
    Private m_BeepDisabled As Boolean = False
    Private m_bMouseDown As Boolean = False
    ''' <summary>
    ''' Key currently held down; it is set from a key press until the next mouse-up, and each timer
    ''' tick acts on it.
    ''' </summary>
    Private m_objRepeatKey As CustomJournalKey
    ''' <summary>
    ''' Repeats the scroll step while a key is held; it starts at 500 ms and shortens on each tick.
    ''' </summary>
    Private WithEvents m_RepeatTimer As New Timer()

    ''' <summary>
    ''' Mutable holder, so addCount can raise a count stored in the Hashtable in place.
    ''' </summary>
    Private Class cCounter
        Public m_lCount As Integer
    End Class

    ''' <summary>
    ''' One day cell: its date, the rectangle from calcWidthHeight and the states used to draw it.
    ''' m_eOriginalState is Disabled outside the selected month, Normal inside it and MouseDown for
    ''' the selected day; DrawControl draws m_eCurrentState.
    ''' </summary>
    Private Class cCalDay
        Public m_dtDate As Date
        Public m_objRec As Rectangle
        Public m_eCurrentState As CustomControl.Theme.States
        Public m_eOriginalState As CustomControl.Theme.States

        Public Sub New(ByVal dtDate As Date)
            m_dtDate = dtDate
        End Sub
    End Class


    ''' <summary>
    ''' Carries the newly selected date, already without its time part, to OnChangeDay handlers.
    ''' </summary>
    Public Class CalanderControlEventArgs
        Inherits EventArgs
        Private m_dtDateSelected As Date

        Public ReadOnly Property DateSelected() As Date
            Get
                DateSelected = m_dtDateSelected
            End Get
        End Property


        Public Sub New(ByVal dtDate As Date)
            m_dtDateSelected = dtDate
        End Sub

    End Class

    ''' <summary>
    ''' Carries the double-clicked appointment to OnDoubleClickApointMent handlers.
    ''' </summary>
    Public Class CalanderApointMentEventArgs
        Inherits EventArgs
        Private m_objApointMent As cApointmentRec

        Public ReadOnly Property ApointMent() As cApointmentRec
            Get
                Return m_objApointMent
            End Get
        End Property

        Public Sub New(ByVal objApointMent As cApointmentRec)
            m_objApointMent = objApointMent
        End Sub

    End Class

    Public Delegate Sub OnChangeDayEventHandler(sender As Object, e As CalanderControlEventArgs)
    ''' <summary>
    ''' Raised by the SelectedDate setter only when the day actually changes, before the repaint is
    ''' requested.
    ''' </summary>
    Public Event OnChangeDay As OnChangeDayEventHandler

    Public Delegate Sub OnDoubleClickApointMentEventHandler(sender As Object, e As CalanderApointMentEventArgs)
    ''' <summary>
    ''' Raised from OnMouseDoubleClick when the second click lands on a visible appointment row.
    ''' </summary>
    Public Event OnDoubleClickApointMent As OnDoubleClickApointMentEventHandler

    ''' <summary>
    ''' Adds iCount to the counter for dtDate's calendar day, creating that counter at zero first.
    ''' The time of day is dropped, so several calls for one day share a counter, and a negative
    ''' iCount subtracts. The total appears as the bottom-right text of that day's cell on the next
    ''' paint; this method itself does not repaint.
    ''' </summary>
    Public Sub addCount(ByVal dtDate As Date, ByVal iCount As Integer)
        Dim objCounter As cCounter
        'Let's make sure we just allow the day part thru
        Dim dtDay As Date = New Date(dtDate.Year, dtDate.Month, dtDate.Day)
        If m_arrCounters.ContainsKey(dtDay) Then
            objCounter = m_arrCounters.Item(dtDay)
        Else
            objCounter = New cCounter
            m_arrCounters.Add(dtDay, objCounter)
        End If

        objCounter.m_lCount += iCount
    End Sub

    ''' <summary>
    ''' How many rows in the calendar for the selected month?
    ''' </summary>
    Public ReadOnly Property CalRows() As Integer
        Get
            Return m_iCalRowTotal
        End Get
    End Property

    Public Property BeepDisabled() As Boolean
        Get
            Return m_BeepDisabled
        End Get
        Set(ByVal value As Boolean)
            m_BeepDisabled = value
        End Set
    End Property

    ''' <summary>
    ''' Take into account client, borders etc by subtracting 3 pixels from width.
    ''' </summary>
    Public ReadOnly Property ViewWidth() As Integer
        Get
            If (Width >= 3) Then
                ViewWidth = Width - 3
            Else
                ViewWidth = 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Take into account client, borders etc by subtracting 3 pixels from height.
    ''' </summary>
    Public ReadOnly Property ViewHeight() As Integer
        Get
            If (Height >= 3) Then
                ViewHeight = Height - 3
            Else
                ViewHeight = 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Disposes the off-screen bitmap, if there is one, and clears the reference, so later paints
    ''' draw straight onto the screen Graphics. Any error from Dispose is ignored.
    ''' </summary>
    Public Sub CleanMemory()
        If m_bmpOffscreen IsNot Nothing Then

            Try
                m_bmpOffscreen.Dispose()
            Catch ex As Exception

            End Try
            m_bmpOffscreen = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Column width is one seventh of ViewWidth unless m_iCalItemWidth is positive. CInt rounds to
    ''' the nearest whole number: Width 360 gives ViewWidth 357, and 357 / 7 = 51.
    ''' </summary>
    Public ReadOnly Property CalItemWidth() As Integer
        Get
            If m_iCalItemWidth <= 0 Then
                CalItemWidth = CInt(ViewWidth / 7)
            Else
                CalItemWidth = m_iCalItemWidth
            End If
        End Get
    End Property

    ''' <summary>
    ''' A change re-lays out the day cells and repaints, because CalItemHeight splits the height
    ''' between week rows and detail rows.
    ''' </summary>
    Public Property DetailRows() As Integer
        Get
            DetailRows = m_iDetailRows
        End Get
        Set(ByVal Value As Integer)
            If m_iDetailRows <> Value Then
                m_iDetailRows = Value
                calcWidthHeight()
                Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the day matrix for the current SelectedDate and requests a repaint.
    ''' </summary>
    Public Sub Init()
        CalcDayMatrix()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Height of one week row and of one detail row. Example: Height 403 gives ViewHeight 400.
    ''' After the first paint, m_iStartY is the header (30) plus the day strip (say 30), which is
    ''' 60. With 5 weeks and 3 detail rows the gap is 8, and (400 - 60) / 8 = 42.5, which CInt
    ''' rounds to 42.
    ''' </summary>
    Public ReadOnly Property CalItemHeight() As Integer
        Get
            If m_iCalItemHeight <= 0 Then
                If (CalRows > 0) Then
                    'We have calendar rows and Detail rows
                    Dim iGap As Integer = CalRows + 1
                    ' The divisor starts as CalRows + 1 and becomes CalRows + DetailRows only when
                    ' detail rows are shown; for example, 5 weeks with DetailRows 0 divides by 6.
                    If DetailRows > 0 Then
                        iGap = CalRows + DetailRows
                    End If
                    CalItemHeight = CInt((ViewHeight - m_iStartY) / (iGap))
                Else
                    'We only have detail rows!
                    CalItemHeight = ViewHeight - m_iStartY
                End If
            Else
                CalItemHeight = m_iCalItemHeight
            End If
        End Get
    End Property

    ''' <summary>
    ''' Assign items to a matrix
    ''' </summary>
    Private Sub CalcDayMatrix()
        Dim dtDay As Date
        Dim objNewDay As cCalDay
        Dim iCount As Integer

        ' Rebuilds the cells from scratch for SelectedDate's month. If the first of the month
        ' cannot be built, dtDay keeps the default Date, whose year is 1.
        m_arrDayMatrix.Clear()
        Try
            dtDay = New Date(SelectedDate.Year, SelectedDate.Month, 1)
        Catch ex As Exception
        End Try

        ' Year 1 also means SelectedDate has never been set, so the matrix stays empty until the
        ' first assignment.
        If dtDay.Year > 1 Then
            'If the 1st of the month is a wednesday, subtract 1 until we
            'find the start day that is a Monday
            Do
                ' Steps back to the Monday on or before the 1st; when the 1st is itself a Monday,
                ' the grid starts there.
                If (dtDay.DayOfWeek = DayOfWeek.Monday) Then
                    Exit Do
                End If
                dtDay = dtDay.AddDays(-1)
            Loop While True

            Dim iStartDayX As Integer = m_iStartX
            Dim iWidth As Integer = CalItemWidth

            ' iCount tracks the position within the week, from 1 to 7. Every seventh cell
            ' completes a row, so m_iCalRowTotal ends as the number of whole weeks.
            iCount = 1
            m_iCalRowTotal = 0
            Do
                objNewDay = New cCalDay(dtDay)

                If (iCount >= 7) Then
                    iCount = 1
                    m_iCalRowTotal += 1
                Else
                    iCount = iCount + 1
                End If

                ' dtDay now holds the next cell's date; the loop condition tests this next date,
                ' not the one just added.
                dtDay = dtDay.AddDays(1)

                'Check whether the day belongs in this month
                If objNewDay.m_dtDate.Month <> Me.SelectedDate.Month Then
                    'Disabled!
                    objNewDay.m_eOriginalState = CustomControl.Theme.States.Disabled
                Else
                    objNewDay.m_eOriginalState = CustomControl.Theme.States.Normal
                End If

                'Check whether we are selected
                If Me.SelectedDate = objNewDay.m_dtDate Then
                    ' The selected day is drawn pressed; equality works because both SelectedDate
                    ' and the cell date are at midnight.
                    objNewDay.m_eOriginalState = CustomControl.Theme.States.MouseDown
                End If

                objNewDay.m_eCurrentState = objNewDay.m_eOriginalState
                ' The loop stops once the next date is a Monday in another month, so the last week
                ' is filled with days from the following month. Days before the 1st cannot end it,
                ' because at most six of them come first. Example: a 31-day month starting on a
                ' Wednesday gets 2 leading days, 31 own days and 2 trailing days, which is 35
                ' cells in 5 rows.
                m_arrDayMatrix.Add(objNewDay)

            Loop Until dtDay.Month <> Me.SelectedDate.Month And dtDay.DayOfWeek = DayOfWeek.Monday

            'Calcuate widths, heights of the days of the month
            Me.calcWidthHeight()
        End If
    End Sub

    ''' <summary>
    ''' Places each cell from left to right, starting at m_iStartX, and wraps to a new row every
    ''' seven cells, stepping down by CalItemHeight from m_iStartY. It must run again after any
    ''' change to the control size, DetailRows, m_iStartY or the matrix, because the mouse handlers
    ''' hit-test these rectangles.
    ''' </summary>
    Private Sub calcWidthHeight()
        Dim iStartDayX As Integer = m_iStartX
        Dim iStartDayY As Integer = m_iStartY
        Dim iCount As Integer = 1

        For Each objDay As cCalDay In m_arrDayMatrix
            ' CalItemWidth and CalItemHeight are read again for each cell, but they depend only on
            ' size and row counts, so every cell gets the same size.
            objDay.m_objRec = New Rectangle(iStartDayX, iStartDayY, CalItemWidth, CalItemHeight)

            If (iCount >= 7) Then
                iCount = 1
                iStartDayY = iStartDayY + CalItemHeight
                iStartDayX = m_iStartX
            Else
                iStartDayX = iStartDayX + CalItemWidth
                iCount = iCount + 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the first selected appointment among the visible rows, which start at m_iStartRow
    ''' and run for DetailRows rows. A selected appointment that is scrolled out of view gives
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property SelectedApointment() As cApointmentRec
        Get
            Dim iRow As Integer = m_iStartRow
            Dim objSelectedAppoint As cApointmentRec

            For iCount As Integer = 1 To DetailRows
                If iRow <= m_arrApointMents.Count Then
                    objSelectedAppoint = m_arrApointMents.Item(iRow - 1)
                    If objSelectedAppoint.Selected Then
                        Return objSelectedAppoint
                    End If
                End If
                iRow += 1
            Next
            Return Nothing
        End Get
    End Property

    Public Property SelectedDate() As Date
        Get
            Return m_dtSelectedDate
        End Get
        Set(ByVal objValue As Date)
            ' The time of day is dropped. Assigning the same day again does nothing, and
            ' OnChangeDay is not raised.
            Dim dtDay As New Date(objValue.Year, objValue.Month, objValue.Day)
            If m_dtSelectedDate <> dtDay Then
                ' The old month and year are read before the field is overwritten; they decide
                ' whether the cells must be rebuilt.
                Dim iMonth As Integer = m_dtSelectedDate.Month
                Dim iYear As Integer = m_dtSelectedDate.Year
                ' Stored before CalcDayMatrix runs, because CalcDayMatrix reads SelectedDate.
                m_dtSelectedDate = dtDay
                If (iMonth <> dtDay.Month) Or (iYear <> dtDay.Year) Then
                    'Calculate a new matrix
                    CalcDayMatrix()
                Else
                    'No need to recalc matrix - just update it
                    For Each objDay As cCalDay In m_arrDayMatrix
                        ' Same month: the cells stay and only their states are reset, which moves
                        ' the pressed state from the old day to the new one.
                        If objDay.m_dtDate.Month <> Me.SelectedDate.Month Then
                            'Disabled!
                            objDay.m_eOriginalState = CustomControl.Theme.States.Disabled
                        Else
                            objDay.m_eOriginalState = CustomControl.Theme.States.Normal
                        End If

                        If Me.SelectedDate = objDay.m_dtDate Then
                            objDay.m_eOriginalState = CustomControl.Theme.States.MouseDown
                        End If

                        objDay.m_eCurrentState = objDay.m_eOriginalState
                    Next
                End If


                RaiseEvent OnChangeDay(Me, New CalanderControlEventArgs(dtDay))
                Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Background of the header and base colour of the drawn buttons. It is read on each paint, and
    ''' the setter does not repaint on its own.
    ''' </summary>
    Public Property ThemeColor() As System.Drawing.Color
        Get
            ThemeColor = m_objColour
        End Get
        Set(ByVal Value As System.Drawing.Color)
            If m_objColour <> Value Then
                m_objColour = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' English name of SelectedDate's month, shown in the header bar together with the year.
    ''' </summary>
    Public ReadOnly Property MonthText() As String
        Get
            MonthText = "Invalid Month"
            Select Case Me.SelectedDate.Month
                Case Is = 1
                    MonthText = "January"
                Case Is = 2
                    MonthText = "February"
                Case Is = 3
                    MonthText = "March"
                Case Is = 4
                    MonthText = "April"
                Case Is = 5
                    MonthText = "May"
                Case Is = 6
                    MonthText = "June"
                Case Is = 7
                    MonthText = "July"
                Case Is = 8
                    MonthText = "August"
                Case Is = 9
                    MonthText = "September"
                Case Is = 10
                    MonthText = "October"
                Case Is = 11
                    MonthText = "November"
                Case Is = 12
                    MonthText = "December"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' With an off-screen bitmap the base background paint is skipped, because DoOnPaintEvent
    ''' clears the bitmap to BackColor and draws it over the control.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal pevent As System.Windows.Forms.PaintEventArgs)
        If m_bmpOffscreen Is Nothing Then
            MyBase.OnPaintBackground(pevent)
        End If
    End Sub


    ''' <summary>
    ''' Draws into the off-screen bitmap when one exists and then hands it to
    ''' modColorFunctions.DrawImage for the screen; otherwise it draws straight onto the paint
    ''' Graphics. If no Graphics can be made from the bitmap, nothing is drawn on that paint.
    ''' </summary>
    Private Sub DoOnPaintEvent(ByVal pe As System.Windows.Forms.PaintEventArgs)
        If m_bmpOffscreen IsNot Nothing Then
            Dim g As Graphics
            Try
                g = Graphics.FromImage(m_bmpOffscreen)
            Catch ex As Exception
                g = Nothing
            End Try

            If g IsNot Nothing Then
                'Fast background clear
                g.Clear(Me.BackColor)

                'Draw the calendar control
                DrawControl(g)

                'Draw offscreen bmp
                modColorFunctions.DrawImage(pe.Graphics, m_bmpOffscreen)

                ' The bitmap Graphics is created for each paint and disposed here.
                g.Dispose()
                g = Nothing
            End If
        Else
            'Draw directly to screen
            DrawControl(pe.Graphics)
        End If

    End Sub

    ''' <summary>
    ''' Day 1 is Monday, which matches a matrix that always starts on a Monday; values outside 1 to
    ''' 7 give an empty string.
    ''' </summary>
    Private Function DayName(ByVal iDay As Integer) As String
        Select Case iDay
            Case Is = 1
                Return "Mon"
            Case Is = 2
                Return "Tue"

            Case Is = 3
                Return "Wed"

            Case Is = 4
                Return "Thr"

            Case Is = 5
                Return "Fri"


            Case Is = 6
                Return "Sat"


            Case Is = 7
                Return "Sun"

            Case Else
                Return String.Empty
        End Select

    End Function


    ''' <summary>
    ''' Fills a key-wide grey column at the right edge of the detail area, at iWidth - m_iKeySize,
    ''' and places UP at its top and DOWN at its bottom. The mouse handlers hit-test the positions
    ''' written into the shared key objects, so a key can be hit only after a paint has drawn it.
    ''' </summary>
    Private Sub DrawScrollKeys(ByVal g As Graphics, ByVal iLeft As Integer, ByVal iTop As Integer, ByVal iHeight As Integer, ByVal iWidth As Integer)
        Dim objKey As CustomJournalKey
        Dim fnArial As Font = cFonts.GetFont(Me.Font.Name, Me.Font.Size, FontStyle.Bold)

        g.FillRectangle(m_objLightGreyBrush, iWidth - m_iKeySize, iTop, m_iKeySize, iHeight)

        'Draw UP key
        objKey = DirectCast(m_CollKeys.Item("UP"), CustomJournalKey)
        objKey.iHeight = m_iKeySize
        objKey.iWidth = objKey.iHeight
        objKey.ixPos = iWidth - m_iKeySize
        objKey.iyPos = iTop
        DrawKey(objKey, g, fnArial)

        'Draw DOWN Key
        objKey = CType(m_CollKeys("DOWN"), CustomJournalKey)
        objKey.iHeight = m_iKeySize
        objKey.iWidth = objKey.iHeight
        objKey.ixPos = iWidth - m_iKeySize
        objKey.iyPos = iTop + iHeight - m_iKeySize
        DrawKey(objKey, g, fnArial)

        ' The bold font comes from cFonts.GetFont for this call and is disposed once both keys are
        ' drawn.
        fnArial.Dispose()
        fnArial = Nothing

    End Sub

    ''' <summary>
    ''' Passes one key's text, theme, position, size, state, colours and image to cUtils.DrawButton,
    ''' centred with no image sizing.
    ''' </summary>
    Private Sub DrawKey(ByVal KeyRec As CustomJournalKey, ByVal e As Graphics, ByVal objFont As Font)
        cUtils.DrawButton(e, KeyRec.szKeyText, KeyRec.BottomLeftText, KeyRec.BottomRightText, KeyRec.fsTheme, _
                          KeyRec.ixPos, KeyRec.iyPos, KeyRec.iWidth, KeyRec.iHeight, KeyRec.fsState, _
                          KeyRec.fsThemeColour, KeyRec.objTextColour, False, ImagePosition.CentreNoSizing, _
                          KeyRec.ButtonImage, False, objFont, False, TextAlignment.Centre, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Paints in a fixed order: header background, day names, arrows and month/year bar, day cells,
    ''' then the detail area. It also updates layout state on the way (m_iDaysHeight, m_iHeadHeight,
    ''' m_iStartY, each drawn appointment's m_objRec and the key positions), which the mouse
    ''' handlers rely on.
    ''' </summary>
    Private Sub DrawControl(ByVal g As Graphics)
        'Calc width to allow for Scroll keys
        Dim iToolbarWidth As Integer
        Dim iLastY As Integer
        Dim objSize As SizeF
        Dim objLeftRec As Rectangle
        Dim objRightRec As Rectangle
        Dim objHeadRec As Rectangle
        Dim objDayRec As Rectangle
        Dim objRec As Rectangle
        Dim objBack As SolidBrush
        Dim objCalDay As cCalDay
        Dim objCounter As cCounter

        ' The calendar spans exactly seven columns, so after rounding its width can differ from
        ' ViewWidth by a few pixels.
        iToolbarWidth = (CalItemWidth * 7)

        'Calculate the Y pos of the days
        objSize = g.MeasureString("A", Me.Font)
        ' The day-name strip is one text line high plus 2 pixels.
        m_iDaysHeight = CInt(objSize.Height + 2)

        'Draw Year and Month bar
        m_iHeadHeight = m_iKeySize
        objLeftRec = New Rectangle(m_iStartX, 0, m_iHeadHeight, m_iHeadHeight)
        objRightRec = New Rectangle(iToolbarWidth - m_iHeadHeight, 0, m_iHeadHeight, m_iHeadHeight)
        objHeadRec = New Rectangle(m_iStartX + objLeftRec.Width, 0, iToolbarWidth - objLeftRec.Width - objRightRec.Width, m_iHeadHeight)
        objDayRec = New Rectangle(m_iStartX, m_iHeadHeight, CalItemWidth, m_iDaysHeight)
        'Align X with Y pos
        Dim iTemp As Integer = m_iStartY
        ' Week rows start below the header and the day-name strip. When that position moves, for
        ' example after a font change, the cells are laid out again before they are drawn.
        m_iStartY = m_iHeadHeight + m_iDaysHeight
        If (iTemp <> m_iStartY) Then
            calcWidthHeight()
        End If

        objRec = New Rectangle(m_iStartX, 0, iToolbarWidth, m_iStartY)
        'Fill background out
        objBack = New SolidBrush(ThemeColor)
        g.FillRectangle(objBack, objRec)
        objBack.Dispose()

        'Draw days of week along the top.
        For iCount As Integer = 1 To 7
            cUtils.DrawText(Nothing, ImagePosition.CentreNoSizing, g, States.Normal, DayName(iCount), Me.Font, Me.ForeColor, True, objDayRec, False, String.Empty, String.Empty, TextAlignment.Centre, Nothing, Nothing)
            ' Steps one column to the right for each of the seven names.
            objDayRec.X += objDayRec.Width
        Next

        'Draw the Back/Forward buttons
        cUtils.DrawButton(g, String.Empty, String.Empty, String.Empty, fsButton.Themes.LiquidChromeXP, objLeftRec.X, objLeftRec.Y, objLeftRec.Width, objLeftRec.Height, _
                          States.Normal, ThemeColor, Me.ForeColor, False, ImagePosition.CentreNoSizing, m_objLeftArrow, False, Me.Font, False, TextAlignment.Centre, Nothing, Nothing)
        cUtils.DrawButton(g, String.Empty, String.Empty, String.Empty, fsButton.Themes.LiquidChromeXP, objRightRec.X, objRightRec.Y, objRightRec.Width, objRightRec.Height, _
                          States.Normal, ThemeColor, Me.ForeColor, False, ImagePosition.CentreNoSizing, m_objRightArrow, False, Me.Font, False, TextAlignment.Centre, Nothing, Nothing)

        'Draw month/Year bar
        cUtils.DrawButton(g, Me.MonthText & " " & Me.SelectedDate.Year, String.Empty, String.Empty, fsButton.Themes.LiquidChromeXP, objHeadRec.X, objHeadRec.Y, objHeadRec.Width, objHeadRec.Height, _
                          States.Normal, ThemeColor, Me.ForeColor, False, ImagePosition.CentreNoSizing, Nothing, False, Me.Font, False, TextAlignment.Centre, Nothing, Nothing)

        'Draw each day
        For Each objCalDay In m_arrDayMatrix
            ' The counter lookup uses the cell's midnight date, which matches the keys that
            ' addCount stores.
            If m_arrCounters.ContainsKey(objCalDay.m_dtDate) Then
                objCounter = CType(m_arrCounters.Item(objCalDay.m_dtDate), cCounter)
            Else
                objCounter = Nothing
            End If

            Dim szCount As String = String.Empty
            If (objCounter IsNot Nothing) Then
                ' The count becomes the cell's bottom-right text; days without a counter show
                ' none.
                szCount = objCounter.m_lCount
            End If

            cUtils.DrawButton(g, CStr(objCalDay.m_dtDate.Day), String.Empty, szCount, fsButton.Themes.LiquidChromeXP, objCalDay.m_objRec.X, objCalDay.m_objRec.Y, objCalDay.m_objRec.Width, objCalDay.m_objRec.Height, _
                              objCalDay.m_eCurrentState, ThemeColor, Me.ForeColor, False, ImagePosition.CentreNoSizing, Nothing, False, Me.Font, True, TextAlignment.Centre, Nothing, Nothing)
            ' iLastY ends at the bottom of the last week row, where the detail area begins.
            If (objCalDay.m_objRec.Top + objCalDay.m_objRec.Height) > iLastY Then
                iLastY = objCalDay.m_objRec.Top + objCalDay.m_objRec.Height
            End If
        Next

        If (DetailRows > 0) Then
            'Do we have any apointments for this month?
            If (m_arrApointMents.Count > 0) Then
                ' Grey fill behind the rows, from the bottom of the grid to the bottom of the
                ' control.
                g.FillRectangle(m_objLightGreyBrush, m_iStartX, iLastY, (iToolbarWidth - m_iStartX), (Me.Height - iLastY))
                Dim iScrollYStart As Integer = iLastY
                Dim iScrollHeight As Integer = 0
                Dim iRow As Integer = m_iStartRow
                Dim objAppoint As cApointmentRec

                For iCount As Integer = 1 To DetailRows
                    ' Rows past the end of the list stay blank but still take their height, so the
                    ' key column always spans DetailRows rows.
                    If iRow <= m_arrApointMents.Count Then
                        objAppoint = m_arrApointMents.Item(iRow - 1)
                        ' The mouse handlers test this stored rectangle. Rows are narrower than
                        ' the calendar by the key size plus 2, which leaves room for the scroll
                        ' keys.
                        objAppoint.m_objRec = New Rectangle(m_iStartX, iLastY, (iToolbarWidth - (m_iKeySize + 2)), CalItemHeight)

                        Dim objApointColour As Color = Color.White

                        If objAppoint.Selected Then
                            ' Selected rows are drawn light blue and the others white.
                            objApointColour = Color.LightBlue
                        End If
                        cUtils.DrawButton(g, objAppoint.Text, String.Empty, String.Empty, fsButton.Themes.LiquidChromeXP, m_iStartX, iLastY, (iToolbarWidth - (m_iKeySize + 2)), CalItemHeight, _
                                          States.Normal, objApointColour, Me.ForeColor, False, ImagePosition.CentreNoSizing, Nothing, False, Me.Font, True, TextAlignment.Centre, Nothing, Nothing)
                    End If

                    iLastY = iLastY + CalItemHeight
                    iScrollHeight += CalItemHeight
                    iRow += 1
                Next

                DrawScrollKeys(g, m_iStartX, iScrollYStart, iScrollHeight, iToolbarWidth)
            Else
                ' With no appointments, only the grey fill is drawn below the grid.
                g.FillRectangle(m_objLightGreyBrush, m_iStartX, iLastY, (iToolbarWidth - m_iStartX), (Me.Height - iLastY))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends a row to the end of the list without repainting; it shows on the next paint if it
    ''' falls in the visible range.
    ''' </summary>
    Public Sub AddApointMent(ByVal szText As String, ByVal objItemData As Object)
        Dim objNew As cApointmentRec = New cApointmentRec()
        objNew.Text = szText
        objNew.ItemData = objItemData
        m_arrApointMents.Add(objNew)
    End Sub

    ''' <summary>
    ''' Empties the list and repaints. m_iStartRow is not reset, but any later scroll step clamps it
    ''' back to 1 while the list is empty.
    ''' </summary>
    Public Sub ClearAppointments()
        'Clear all the current apointments
        m_arrApointMents.Clear()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Any exception from DoOnPaintEvent is caught and ignored, which leaves that paint incomplete.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Try
            DoOnPaintEvent(e)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Left clicks are tested in order: scroll keys, then the back and forward arrows, then day
    ''' cells, then appointment rows. The first hit ends the handler.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If (e.Button = MouseButtons.Left) Then
            Dim szKey As String = String.Empty
            Dim objKeyEntry As DictionaryEntry
            Dim objKeyItem As CustomJournalKey

            'Do we pressed a scroll key?
            Dim objKeysEnum As IDictionaryEnumerator = m_CollKeys.GetEnumerator()
            While objKeysEnum.MoveNext()
                objKeyEntry = CType(objKeysEnum.Current, DictionaryEntry)
                objKeyItem = CType(objKeyEntry.Value, CustomJournalKey)
                'If the mouse has been clicked "inside" the key rectangle then we have the "clicked"key
                If ((e.X > objKeyItem.ixPos) And (e.X < (objKeyItem.ixPos + objKeyItem.iWidth)) And (e.Y > objKeyItem.iyPos) And (e.Y < (objKeyItem.iyPos + objKeyItem.iHeight))) Then
                    objKeyItem.fsState = States.MouseDown
                    m_bMouseDown = True
                    m_objRepeatKey = objKeyItem
                    Invalidate()

                    ' One step happens at once, and the timer started below repeats it while the
                    ' button stays down. Example: with 10 appointments, the start row can go from
                    ' 1 up to 10, so the last view shows row 10 followed by blank rows.
                    Select Case (m_objRepeatKey.eKeyType)
                        Case Is = CustomJournalKey.enumButtonType.eScrollUp
                            m_iStartRow = m_iStartRow - 1
                            If m_iStartRow < 1 Then
                                m_iStartRow = 1
                            End If

                        Case Is = CustomJournalKey.enumButtonType.eScrollDown
                            m_iStartRow = m_iStartRow + 1
                            If (m_iStartRow > m_arrApointMents.Count) Then
                                ' Math.Max keeps the start row at 1 when the list is empty.
                                m_iStartRow = Math.Max(1, m_arrApointMents.Count)
                            End If

                    End Select

                    m_RepeatTimer.Interval = 500
                    m_RepeatTimer.Enabled = True
                    'This is our key
                    szKey = CStr(objKeyEntry.Key)
                    Exit While
                End If
            End While

            If szKey <> String.Empty Then
                Return
            End If

            'Calculate Borders
            Dim iToolbarWidth As Integer
            Dim objLeftRec As Rectangle
            Dim objRightRec As Rectangle

            ' A key hit leaves the handler above; any other click is tested
            ' against the arrows, days and rows. m_iHeadHeight is set by DrawControl, so before
            ' the first paint the arrow rectangles have zero size.
            iToolbarWidth = (CalItemWidth * 7)
            objLeftRec = New Rectangle(m_iStartX, 0, m_iHeadHeight, m_iHeadHeight)
            objRightRec = New Rectangle(iToolbarWidth - m_iHeadHeight, 0, m_iHeadHeight, m_iHeadHeight)

            ' Unlike the key test, these bounds are inclusive. AddMonths keeps the day where it
            ' can and clamps it to the target month's length (the 31st moved into a 30-day month
            ' becomes the 30th), and the setter then rebuilds the matrix.
            If e.X >= objLeftRec.X And e.X <= (objLeftRec.X + objLeftRec.Width) And _
               e.Y >= objLeftRec.Y And e.Y <= (objLeftRec.Y + objLeftRec.Height) Then
                'Click on left arrow
                Me.SelectedDate = Me.SelectedDate.AddMonths(-1)
                Return
            ElseIf e.X >= objRightRec.X And e.X <= (objRightRec.X + objRightRec.Width) And _
               e.Y >= objRightRec.Y And e.Y <= (objRightRec.Y + objRightRec.Height) Then
                'Click on Right Arrow
                Me.SelectedDate = Me.SelectedDate.AddMonths(1)
                Return
            End If

            Dim objCalDay As cCalDay
            Dim iSelectedDay As Integer = 0
            Dim objSelectedDay As cCalDay = Nothing

            ' iSelectedDay counts the hit cell plus any cell whose drawn state differs from its
            ' base state; a nonzero count skips the appointment test.
            For Each objCalDay In m_arrDayMatrix
                If e.X >= objCalDay.m_objRec.X And e.X <= (objCalDay.m_objRec.X + objCalDay.m_objRec.Width) And _
                   e.Y >= objCalDay.m_objRec.Y And e.Y <= (objCalDay.m_objRec.Y + objCalDay.m_objRec.Height) Then
                    'Click on this day item
                    objSelectedDay = objCalDay
                    iSelectedDay += 1
                Else
                    If (objCalDay.m_eCurrentState <> objCalDay.m_eOriginalState) Then
                        'We have changed this item - reset it
                        iSelectedDay += 1
                    End If
                End If
            Next

            If objSelectedDay IsNot Nothing Then
                ' The setter raises OnChangeDay and repaints; if the clicked day is already
                ' selected, it does nothing.
                Me.SelectedDate = objSelectedDay.m_dtDate
                Return
            End If

            If iSelectedDay < 1 Then
                'We didn't match a key, nor did we match a day, nor did we match an apointment
                'so reset the selectedApointment
                Dim iRow As Integer = m_iStartRow
                Dim objAppoint As cApointmentRec

                ' Only visible rows are scanned, and each scanned row is unselected. On a hit,
                ' every appointment is unselected before the hit one is selected, so after a hit
                ' exactly one is selected.
                For iCount As Integer = 1 To DetailRows
                    If iRow <= m_arrApointMents.Count Then
                        Try
                            objAppoint = m_arrApointMents.Item(iRow - 1)
                        Catch ex As Exception
                            objAppoint = Nothing
                        End Try

                        'As we are not REALLY double clicking - go ahead and select this apointment
                        If (objAppoint IsNot Nothing) Then
                            objAppoint.Selected = False

                            If e.X >= objAppoint.m_objRec.X And e.X <= (objAppoint.m_objRec.X + objAppoint.m_objRec.Width) And _
                               e.Y >= objAppoint.m_objRec.Y And e.Y <= (objAppoint.m_objRec.Y + objAppoint.m_objRec.Height) Then

                                For iCount2 As Integer = 0 To m_arrApointMents.Count - 1
                                    Dim objOldAppoint As cApointmentRec
                                    objOldAppoint = CType(m_arrApointMents.Item(iCount2), cApointmentRec)
                                    objOldAppoint.Selected = False

                                Next

                                objAppoint.Selected = True
                                iSelectedDay += 1
                                Exit For
                            End If

                        End If
                    End If

                    iRow = iRow + 1
                Next

            End If


            ' Repaints only when a cell was counted or a row was hit.
            If iSelectedDay > 0 Then
                Me.Invalidate()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Ends a press on a scroll key: the key is drawn normal again and the repeat that
    ''' OnMouseDown started stops, wherever the button is released.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)

        If m_objRepeatKey IsNot Nothing Then
            m_objRepeatKey.fsState = States.Normal
            Invalidate()
            m_objRepeatKey = Nothing
            ' The interval goes back to 500, so the next press starts at the slow repeat rate.
            m_RepeatTimer.Interval = 500
            m_RepeatTimer.Enabled = False
        End If

        m_bMouseDown = False
    End Sub

    ''' <summary>
    ''' Runs the same tests as OnMouseDown once more for a double-click. The framework has already
    ''' sent a mouse-down for each of the two clicks, so the clicked day is already selected and a
    ''' key has already stepped twice. Here a key steps once more and restarts the timer, an arrow
    ''' does nothing further, and a row hit also raises OnDoubleClickApointMent.
    ''' </summary>
    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        If (e.Button = MouseButtons.Left) Then
            Dim szKey As String = String.Empty
            Dim objKeyEntry As DictionaryEntry
            Dim objKeyItem As CustomJournalKey

            'Do we pressed a scroll key?
            Dim objKeysEnum As IDictionaryEnumerator = m_CollKeys.GetEnumerator()
            While objKeysEnum.MoveNext()
                objKeyEntry = CType(objKeysEnum.Current, DictionaryEntry)
                objKeyItem = CType(objKeyEntry.Value, CustomJournalKey)
                'If the mouse has been clicked "inside" the key rectangle then we have the "clicked"key
                If ((e.X > objKeyItem.ixPos) And (e.X < (objKeyItem.ixPos + objKeyItem.iWidth)) And (e.Y > objKeyItem.iyPos) And (e.Y < (objKeyItem.iyPos + objKeyItem.iHeight))) Then
                    objKeyItem.fsState = States.MouseDown
                    m_bMouseDown = True
                    m_objRepeatKey = objKeyItem
                    Invalidate()

                    Select Case (m_objRepeatKey.eKeyType)
                        Case Is = CustomJournalKey.enumButtonType.eScrollUp
                            m_iStartRow = m_iStartRow - 1
                            If m_iStartRow < 1 Then
                                m_iStartRow = 1
                            End If

                        Case Is = CustomJournalKey.enumButtonType.eScrollDown
                            m_iStartRow = m_iStartRow + 1
                            If (m_iStartRow > m_arrApointMents.Count) Then
                                m_iStartRow = Math.Max(1, m_arrApointMents.Count)
                            End If

                    End Select

                    m_RepeatTimer.Interval = 500
                    m_RepeatTimer.Enabled = True
                    'This is our key
                    szKey = CStr(objKeyEntry.Key)
                    Exit While
                End If
            End While

            If szKey <> String.Empty Then
                Return
            End If

            'Calculate Borders
            Dim iToolbarWidth As Integer
            Dim objLeftRec As Rectangle
            Dim objRightRec As Rectangle

            iToolbarWidth = (CalItemWidth * 7)
            objLeftRec = New Rectangle(m_iStartX, 0, m_iHeadHeight, m_iHeadHeight)
            objRightRec = New Rectangle(iToolbarWidth - m_iHeadHeight, 0, m_iHeadHeight, m_iHeadHeight)

            If e.X >= objLeftRec.X And e.X <= (objLeftRec.X + objLeftRec.Width) And _
               e.Y >= objLeftRec.Y And e.Y <= (objLeftRec.Y + objLeftRec.Height) Then
                'Click on left arrow
                'Both mouse-downs have already moved the month
                Return
            ElseIf e.X >= objRightRec.X And e.X <= (objRightRec.X + objRightRec.Width) And _
               e.Y >= objRightRec.Y And e.Y <= (objRightRec.Y + objRightRec.Height) Then
                'Click on Right Arrow
                'Both mouse-downs have already moved the month
                Return
            End If

            Dim objCalDay As cCalDay
            Dim iSelectedDay As Integer = 0
            Dim objSelectedDay As cCalDay = Nothing

            For Each objCalDay In m_arrDayMatrix
                If e.X >= objCalDay.m_objRec.X And e.X <= (objCalDay.m_objRec.X + objCalDay.m_objRec.Width) And _
                   e.Y >= objCalDay.m_objRec.Y And e.Y <= (objCalDay.m_objRec.Y + objCalDay.m_objRec.Height) Then
                    'Click on this day item
                    objSelectedDay = objCalDay
                    iSelectedDay += 1
                Else
                    If (objCalDay.m_eCurrentState <> objCalDay.m_eOriginalState) Then
                        'We have changed this item - reset it
                        iSelectedDay += 1
                    End If
                End If
            Next

            If objSelectedDay IsNot Nothing Then
                ' SelectedDate normally already equals this day from the preceding mouse-down, so
                ' the setter returns without raising OnChangeDay.
                Me.SelectedDate = objSelectedDay.m_dtDate
                Return
            End If

            If iSelectedDay < 1 Then
                'We didn't match a key, nor did we match a day, nor did we match an apointment
                'so reset the selectedApointment
                Dim iRow As Integer = m_iStartRow
                Dim objAppoint As cApointmentRec

                For iCount As Integer = 1 To DetailRows
                    If iRow <= m_arrApointMents.Count Then
                        objAppoint = m_arrApointMents.Item(iRow - 1)
                        objAppoint.Selected = False

                        If e.X >= objAppoint.m_objRec.X And e.X <= (objAppoint.m_objRec.X + objAppoint.m_objRec.Width) And _
                           e.Y >= objAppoint.m_objRec.Y And e.Y <= (objAppoint.m_objRec.Y + objAppoint.m_objRec.Height) Then

                            For iCount2 As Integer = 0 To m_arrApointMents.Count - 1
                                Dim objOldAppoint As cApointmentRec
                                objOldAppoint = CType(m_arrApointMents.Item(iCount2), cApointmentRec)
                                objOldAppoint.Selected = False
                            Next

                            objAppoint.Selected = True
                            iSelectedDay += 1
                            ' Handlers receive the appointment after it has been marked as the
                            ' only selected one.
                            RaiseEvent OnDoubleClickApointMent(Me, New CalanderApointMentEventArgs(objAppoint))
                            Exit For
                        End If
                    End If

                    iRow = iRow + 1
                Next
            End If


            If iSelectedDay > 0 Then
                Me.Invalidate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Repeats the held key's scroll step, then halves the interval. The / operator gives a Double,
    ''' which is rounded into the Integer, so the interval goes 500, 250, 125, 62, 31, 16, and then
    ''' stays at 20.
    ''' </summary>
    Private Sub m_RepeatTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_RepeatTimer.Tick
        If (m_objRepeatKey IsNot Nothing) Then
            Select Case (m_objRepeatKey.eKeyType)
                Case Is = CustomJournalKey.enumButtonType.eScrollUp
                    m_iStartRow = m_iStartRow - 1
                    If m_iStartRow < 1 Then
                        m_iStartRow = 1
                    End If

                Case Is = CustomJournalKey.enumButtonType.eScrollDown
                    m_iStartRow = m_iStartRow + 1
                    If (m_iStartRow > m_arrApointMents.Count) Then
                        m_iStartRow = Math.Max(1, m_arrApointMents.Count)
                    End If

            End Select

            Me.Invalidate()

            ' The timer is stopped while its Interval changes and started again afterwards.
            m_RepeatTimer.Enabled = False

            'Reduce Tick by half - so that holding down the up/down key
            'scrolls faster and faster, down to a minimum interval
            Dim iZero As Integer = m_RepeatTimer.Interval / 2

            If m_RepeatTimer.Interval > 20 Then
                m_RepeatTimer.Interval = iZero
            Else
                Try
                    m_RepeatTimer.Interval = 20
                Catch ex As Exception

                End Try

            End If

            m_RepeatTimer.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Re-lays the cells out for the new size and drops the off-screen bitmap when its size no
    ''' longer matches the control.
    ''' </summary>
    Private Sub CustomJournal_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        calcWidthHeight()

        If m_bmpOffscreen IsNot Nothing AndAlso m_bmpOffscreen.Size() <> Me.Size Then

            Try
                m_bmpOffscreen.Dispose()
            Catch ex As Exception

            End Try

            m_bmpOffscreen = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Creates or updates the key stored under szKey; calling it again with the same name changes
    ''' that key's fields instead of adding a second entry. DrawScrollKeys sets the position and
    ''' size later.
    ''' </summary>
    Private Sub InitKey(ByVal szKey As String, ByVal cColour As Color, ByVal bVisible As Boolean, ByVal eType As CustomJournalKey.enumButtonType, ByVal szText As String, ByVal objTextColor As Color, Optional ByVal objImage As Image = Nothing)
        Dim objKey As CustomJournalKey = Nothing

        If m_CollKeys.ContainsKey(szKey) Then
            objKey = CType(m_CollKeys.Item(szKey), CustomJournalKey)
        Else
            objKey = New CustomJournalKey()
            m_CollKeys.Add(szKey, objKey)
        End If

        objKey.szKeyText = szText
        objKey.fsThemeColour = cColour
        objKey.bVisible = bVisible
        objKey.eKeyType = eType
        objKey.fsTheme = m_objTheme
        objKey.objTextColour = objTextColor
        objKey.ButtonImage = objImage
    End Sub

    ''' <summary>
    ''' One detail row: display text, caller data carried along unchanged, a selection flag, and the
    ''' rectangle where the row was last drawn.
    ''' </summary>
    Public Class cApointmentRec
        Private m_szText As String
        ''' <summary>
        ''' DrawControl writes it each time the row is drawn, and the mouse handlers read it; a row
        ''' that was never drawn keeps the default rectangle.
        ''' </summary>
        Public m_objRec As Rectangle
        Private m_bSelected As Boolean
        Private objItemData As Object

        Public Property ItemData() As Object
            Get
                Return objItemData
            End Get
            Set(ByVal value As Object)
                objItemData = value
            End Set
        End Property

        Public Property Selected() As Boolean
            Get
                Return m_bSelected
            End Get
            Set(ByVal Value As Boolean)
                m_bSelected = Value
            End Set
        End Property

        Public Property Text() As String
            Get
                ' Never returns Nothing; an unset text reads as an empty string.
                If m_szText Is Nothing Then
                    Text = String.Empty
                Else
                    Text = m_szText
                End If
            End Get
            Set(ByVal Value As String)
                m_szText = Value
            End Set
        End Property
    End Class

    Public Sub New()

        Try
            m_objLeftArrow = cImageCache.LoadResource(My.Resources.Left)
        Catch ex As Exception

        End Try

        Try
            m_objRightArrow = cImageCache.LoadResource(My.Resources.Right)
        Catch ex2 As Exception

        End Try

        ' Grey brush shared by the detail area and the key column; it is created once and reused
        ' on every paint.
        m_objLightGreyBrush = New SolidBrush(Color.LightGray)

        Dim bmpUp As Bitmap = Nothing
        Dim bmpDown As Bitmap = Nothing

        Try
            bmpUp = cImageCache.LoadResource(My.Resources.Up)
        Catch ex1 As Exception

        End Try

        Try
            bmpDown = cImageCache.LoadResource(My.Resources.Down)
        Catch ex2 As Exception

        End Try
        'Initialise keys
        InitKey("UP", Color.LightGray, True, CustomJournalKey.enumButtonType.eScrollUp, "", Me.ForeColor, bmpUp)
        InitKey("DOWN", Color.LightGray, True, CustomJournalKey.enumButtonType.eScrollDown, "", Me.ForeColor, bmpDown)

        'This call is required by the Windows.Forms
        'Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        'Stop Flicker
        MyBase.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.SupportsTransparentBackColor, True)
        Dim iCount As Integer
        ' Assigning today moves SelectedDate off its default year 1, so the setter sees a new
        ' month and builds the matrix.
        Me.SelectedDate = Date.Now
        For iCount = 1 To 10
            Me.AddApointMent("Line " & iCount, Nothing)
        Next
    End Sub
End Class
End Namespace
