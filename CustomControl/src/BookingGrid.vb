' Draws a booking grid: a header of time slots, a column of row titles, and one rectangle per row
' and slot, with optional scroll keys that move the first visible row and column. SetTimeSpan
' fills the slot table and AddRow fills the row table. OnPaint reaches DrawControl through
' DoOnPaintEvent; DrawControl sizes the fonts, draws the grid, stores the position of each slot,
' row and cell, and raises the scroll flags when the grid overflows. OnMouseDown hit-tests keys
' and cells against those stored positions, so it depends on an earlier paint. A pressed key
' scrolls once, and the repeat timer keeps scrolling, faster each tick, until OnMouseUp.
Imports CustomControl.Theme

Namespace CustomControl
Partial Public Class BookingGrid
    ''' <summary>
    ''' When this bitmap is set, painting is done into it and the base background paint is skipped.
    ''' Resize disposes it once its size no longer matches the control.
    ''' </summary>
    Private m_bmpOffscreen As Bitmap = Nothing
    ''' <summary>
    ''' Row number to cBookingRow. Numbers are 1-based and may have gaps, which DrawControl fills
    ''' with untitled rows.
    ''' </summary>
    Private m_arrRows As New Hashtable
    ''' <summary>
    ''' Slot number (1 to m_iMaxCol) to cTimeSlot, rebuilt by each SetTimeSpan call.
    ''' </summary>
    Private m_arrCols As New Hashtable
    Private m_bShowScrollKeys As Boolean
    ''' <summary>
    ''' Raised by DrawControl when the columns or rows do not all fit. The next paint then reserves
    ''' a strip of m_iKeySize pixels for the keys.
    ''' </summary>
    Private m_bShowHScroll As Boolean
    Private m_bShowVScroll As Boolean
    ''' <summary>
    ''' The four scroll keys, stored under "UP", "DOWN", "LEFT" and "RIGHT". DrawScrollKeys gives
    ''' them their positions and OnMouseDown hit-tests them.
    ''' </summary>
    Private m_CollKeys As New Hashtable
    ''' <summary>
    ''' Side length of each square key, and also the width of the strip each row of keys sits in.
    ''' </summary>
    Private m_iKeySize As Integer = 30
    Private m_objTheme As fsButton.Themes = fsButton.Themes.SoftTouch
    ''' <summary>
    ''' Highest row number added, which is not the same as the count of rows when there are gaps.
    ''' </summary>
    Private m_iMaxRow As Integer = 0
    ''' <summary>
    ''' Count of time slots made by SetTimeSpan; 0 when the span is empty.
    ''' </summary>
    Private m_iMaxCol As Integer = 0
    ''' <summary>
    ''' First visible row and slot, both 1-based, moved and clamped by the scroll keys.
    ''' </summary>
    Private m_iStartRow As Integer = 1
    Private m_iStartCol As Integer = 1
    ''' <summary>
    ''' A value below 1 makes DrawControl split the control's width evenly among the slots.
    ''' </summary>
    Private m_iColWidth As Integer = 30
    Private m_iRowHeight As Integer = 30
    Private m_iTitleRowWidth As Integer = 40
    ''' <summary>
    ''' Fonts are cached between paints and only rebuilt when DrawControl shrinks them to fit.
    ''' </summary>
    Private m_objTimeFont As System.Drawing.Font = Nothing
    Private m_objRowFont As System.Drawing.Font = Nothing
    ''' <summary>
    ''' Longest row title by character count, measured to size the title column.
    ''' </summary>
    Private m_szMaxRowTitle As String = String.Empty
    Private m_arrData As New Hashtable
    ''' <summary>
    ''' Set when the time font cannot be shrunk enough to fit a label. Labels are then drawn at
    ''' their natural width on every other slot. SetTimeSpan clears it.
    ''' </summary>
    Private m_bByPass1Time As Boolean = False
    Private m_bMouseDown As Boolean = False
    ''' <summary>
    ''' The key currently held down. The timer repeats its scroll step until mouse-up clears this
    ''' field.
    ''' </summary>
    Private m_objRepeatKey As CustomJournalKey
    Private WithEvents m_RepeatTimer As New Timer
    ''' <summary>
    ''' Cell under the last left press that missed every key; Nothing if the press hit no cell.
    ''' </summary>
    Private m_objDownCell As cBookingCell = Nothing

    ''' <summary>
    ''' One header column: its 1-based slot number, its start time and the label rectangle
    ''' DrawControl gives it.
    ''' </summary>
    Public Class cTimeSlot

        Public m_iTimeSlot As Integer
        Public m_iStartHour As Integer
        Public m_iStartMin As Integer

        Private m_objLayoutRect As New RectangleF

        Public ReadOnly Property Title As String
            Get
                ' Both parts are zero-padded to two digits, so hour 9 and minute 5 give "09:05".
                Return m_iStartHour.ToString.PadLeft(2, "0"c) + ":" + m_iStartMin.ToString.PadLeft(2, "0"c)
            End Get
        End Property

        Public Property xPos() As Single
            Get
                Return m_objLayoutRect.X
            End Get
            Set(ByVal Value As Single)
                ' RectangleF is a structure held in a field, so these setters change the stored
                ' rectangle in place.
                m_objLayoutRect.X = Value
            End Set
        End Property

        Public Property yPos() As Single
            Get
                Return m_objLayoutRect.Y
            End Get
            Set(ByVal Value As Single)
                m_objLayoutRect.Y = Value
            End Set
        End Property

        Public Property Width() As Single
            Get
                Return m_objLayoutRect.Width
            End Get
            Set(ByVal Value As Single)
                m_objLayoutRect.Width = Value
            End Set
        End Property

        Public Property Height() As Single
            Get
                Return m_objLayoutRect.Height
            End Get
            Set(ByVal Value As Single)
                m_objLayoutRect.Height = Value
            End Set
        End Property

        Public ReadOnly Property LayoutRect() As RectangleF
            Get
                ' Returns a copy; changing it does not move the slot.
                Return m_objLayoutRect
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One grid cell, created lazily under the key "row:col". Its rectangle uses whole pixels, so
    ''' the Single setters round with CInt (12.5 becomes 12, 13.5 becomes 14).
    ''' </summary>
    Public Class cBookingCell

        Public m_szRef As String
        Public m_iRow As Integer
        Public m_iTimeSlot As Integer
        Public m_iStatus As Integer
        Public m_bDisabled As Boolean

        Private m_objLayoutRect As New Rectangle

        Public Property xPos() As Single
            Get
                Return m_objLayoutRect.X
            End Get
            Set(ByVal Value As Single)
                m_objLayoutRect.X = CInt(Value)
            End Set
        End Property

        Public Property yPos() As Single
            Get
                Return m_objLayoutRect.Y
            End Get
            Set(ByVal Value As Single)
                m_objLayoutRect.Y = CInt(Value)
            End Set
        End Property

        Public Property Width() As Single
            Get
                Return m_objLayoutRect.Width
            End Get
            Set(ByVal Value As Single)
                m_objLayoutRect.Width = CInt(Value)
            End Set
        End Property

        Public Property Height() As Single
            Get
                Return m_objLayoutRect.Height
            End Get
            Set(ByVal Value As Single)
                m_objLayoutRect.Height = CInt(Value)
            End Set
        End Property

        Public ReadOnly Property Rect As Rectangle
            Get
                Return m_objLayoutRect
            End Get
        End Property

        ''' <summary>
        ''' The slot comes first and the row second; callers pass (iCol, iRow).
        ''' </summary>
        Public Sub New(iTimeSlot As Integer, iRow As Integer)
            m_iRow = iRow
            m_iTimeSlot = iTimeSlot
        End Sub
    End Class

    ''' <summary>
    ''' One grid row: its number, its title and the rectangle of its title cell.
    ''' </summary>
    Public Class cBookingRow

        Private m_szTitle As String
        Private m_iRowNo As Integer
        Private m_objLayoutRect As New RectangleF

        Public Property xPos() As Single
            Get
                Return m_objLayoutRect.X
            End Get
            Set(ByVal Value As Single)
                m_objLayoutRect.X = Value
            End Set
        End Property

        Public Property yPos() As Single
            Get
                Return m_objLayoutRect.Y
            End Get
            Set(ByVal Value As Single)
                m_objLayoutRect.Y = Value
            End Set
        End Property

        Public Property Width() As Single
            Get
                Return m_objLayoutRect.Width
            End Get
            Set(ByVal Value As Single)
                m_objLayoutRect.Width = Value
            End Set
        End Property

        Public Property Height() As Single
            Get
                Return m_objLayoutRect.Height
            End Get
            Set(ByVal Value As Single)
                m_objLayoutRect.Height = Value
            End Set
        End Property

        Public ReadOnly Property LayoutRect() As RectangleF
            Get
                Return m_objLayoutRect
            End Get
        End Property

        Public ReadOnly Property RowNo As Integer
            Get
                Return m_iRowNo
            End Get
        End Property

        Public Property Title() As String
            Get
                ' An unset title reads as empty, so DrawControl can test its Length safely.
                If m_szTitle Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szTitle
                End If
            End Get
            Set(ByVal Value As String)
                m_szTitle = Value
            End Set
        End Property

        Public Sub New(iRowNo As Integer)
            m_iRowNo = iRowNo
        End Sub
    End Class

    ''' <summary>
    ''' Gets the key stored under szKey, or makes and stores a new one. Calling it again with the
    ''' same name updates that key instead of adding a second entry, which Hashtable.Add would
    ''' reject. The theme is taken from m_objTheme at the time of the call.
    ''' </summary>
    Private Sub InitKey(ByVal szKey As String, ByVal cColour As Color,
                            ByVal bVisible As Boolean, ByVal eType As CustomJournalKey.enumButtonType, ByVal szText As String,
                                ByVal objTextColor As Color, Optional ByVal objImage As Image = Nothing)

        Dim objKey As CustomJournalKey = Nothing

        If (m_CollKeys.ContainsKey(szKey)) Then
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

    Public Sub New()
        MyBase.New()
        ' The keys exist before InitializeComponent runs, so their text colour is the ForeColor
        ' the control has at this point.
        InitKey("UP", Color.LightGray, True, CustomJournalKey.enumButtonType.eScrollUp, "", Me.ForeColor, My.Resources.Resources.Up)
        InitKey("DOWN", Color.LightGray, True, CustomJournalKey.enumButtonType.eScrollDown, "", Me.ForeColor, My.Resources.Resources.Down)
        InitKey("LEFT", Color.LightGray, True, CustomJournalKey.enumButtonType.eScrollLeft, "", Me.ForeColor, My.Resources.Resources.Left)
        InitKey("RIGHT", Color.LightGray, True, CustomJournalKey.enumButtonType.eScrollRight, "", Me.ForeColor, My.Resources.Resources.Right)
        InitializeComponent()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.SupportsTransparentBackColor, True)
        ' Default span is 09:00 to 22:00 in 15-minute steps: 780 / 15 = 52 slots, each 30 pixels
        ' wide.
        SetTimeSpan(9, 0, 22, 0, 15, 30)
        AddRow(1, "")
        AddRow(2, "")
    End Sub

    ''' <summary>
    ''' Today's date is used only as a base for stepping through the times. The end time is
    ''' excluded: 09:00 to 10:00 every 15 minutes gives 09:00, 09:15, 09:30 and 09:45. The Date
    ''' constructor throws for hours or minutes out of range. iMinInterval must be positive for the
    ''' loop to move forward. If the end is not after the start, no slots are made.
    ''' </summary>
    Public Sub SetTimeSpan(iStartHour As Integer, iStartMin As Integer,
                            iEndHour As Integer, iEndMin As Integer, iMinInterval As Integer, ByVal iColWidth As Integer)
        Dim dtStart As Date
        Dim dtEnd As Date
        Dim objTimeSlot As cTimeSlot
        m_arrCols.Clear()
        m_iMaxCol = 0

        dtStart = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, iStartHour, iStartMin, 0)
        dtEnd = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, iEndHour, iEndMin, 0)
        ' Clearing this lets the next paint try full-width labels again for the new slots.
        m_bByPass1Time = False
        ' Also overwrites the ColWidth property.
        m_iColWidth = iColWidth

        Do While dtStart < dtEnd
            m_iMaxCol += 1
            objTimeSlot = New cTimeSlot
            objTimeSlot.m_iStartHour = dtStart.Hour
            objTimeSlot.m_iStartMin = dtStart.Minute
            objTimeSlot.m_iTimeSlot = m_iMaxCol

            m_arrCols.Add(objTimeSlot.m_iTimeSlot, objTimeSlot)
            dtStart = dtStart.AddMinutes(iMinInterval)
        Loop

    End Sub

    ''' <summary>
    ''' Adding row 1 clears all rows and the longest-title record, so a list is loaded from 1
    ''' upward. Adding an existing number only replaces its title. m_iMaxRow keeps the highest
    ''' number seen.
    ''' </summary>
    Public Sub AddRow(ByVal iRowNo As Integer, ByVal szTitle As String)
        Dim objRow As cBookingRow

        If iRowNo = 1 Then
            m_szMaxRowTitle = String.Empty
            m_arrRows.Clear()
            m_iMaxRow = 0
        End If

        If (m_arrRows.ContainsKey(iRowNo)) Then
            objRow = CType(m_arrRows.Item(iRowNo), cBookingRow)
        Else
            objRow = New cBookingRow(iRowNo)
            m_arrRows.Add(iRowNo, objRow)
        End If

        objRow.Title = szTitle

        If iRowNo > m_iMaxRow Then
            m_iMaxRow = iRowNo
        End If

        ' Compares character counts, not drawn width.
        If szTitle.Length > m_szMaxRowTitle.Length Then
            m_szMaxRowTitle = szTitle
        End If
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal pevent As PaintEventArgs)
        ' With the bitmap in use, DoOnPaintEvent clears it to BackColor itself, so painting the
        ' background as well would only cause flicker.
        If m_bmpOffscreen Is Nothing Then
            MyBase.OnPaintBackground(pevent)
        End If
    End Sub

    Private Sub DoOnPaintEvent(ByVal pe As PaintEventArgs)
        If Not m_bmpOffscreen Is Nothing Then
            Dim gObj As Graphics
            Try
                ' If no Graphics can be made from the bitmap, nothing is drawn in this pass.
                gObj = Graphics.FromImage(m_bmpOffscreen)
            Catch ex As Exception
                gObj = Nothing
            End Try

            If Not gObj Is Nothing Then
                ' The bitmap is cleared, fully drawn, then passed with the screen Graphics to
                ' modColorFunctions.DrawImage.
                gObj.Clear(Me.BackColor)
                Me.DrawControl(gObj)
                modColorFunctions.DrawImage(pe.Graphics, m_bmpOffscreen)
                gObj.Dispose()
                gObj = Nothing
            End If
        Else
            Me.DrawControl(pe.Graphics)
        End If
    End Sub

    Private Sub DrawKey(ByVal KeyRec As CustomJournalKey, ByVal e As Graphics, ByVal objFont As System.Drawing.Font)
        cUtils.DrawButton(e, KeyRec.szKeyText, KeyRec.BottomLeftText, KeyRec.BottomRightText, KeyRec.fsTheme, KeyRec.ixPos, KeyRec.iyPos, KeyRec.iWidth, KeyRec.iHeight, KeyRec.fsState, KeyRec.fsThemeColour, KeyRec.objTextColour, False, ImagePosition.CentreNoSizing, KeyRec.ButtonImage, False, objFont, False, TextAlignment.Centre, Nothing, Nothing)
    End Sub

    Private Sub DrawControl(ByVal g As Graphics)
        Dim objView As Rectangle = Nothing

        ' The view starts as the whole client area and is cut down below when key strips are
        ' reserved.
        objView = New Rectangle(0, 0, Me.Width, Me.Height)

        ' Space for the keys is reserved only if a scroll flag was set earlier. The flags are set
        ' later in this same pass, so the reservation first applies on the next paint, which is
        ' asked for at the end of this one. LEFT and RIGHT sit in a strip below the grid, UP and
        ' DOWN in a strip right of it.
        Dim bHadHScroll As Boolean = Me.m_bShowHScroll
        Dim bHadVScroll As Boolean = Me.m_bShowVScroll
        If Me.m_bShowScrollKeys Then
            If Me.m_bShowHScroll Then
                objView.Height = Me.Height - m_iKeySize
            End If
            If Me.m_bShowVScroll Then
                objView.Width = Me.Width - m_iKeySize
            End If
        End If

        Dim szTime As SizeF = Nothing
        Dim szRowTitle As SizeF = Nothing
        Dim sngTimeFontSize As Single = Me.Font.Size
        Dim sngRowTitleFontSize As Single = Me.Font.Size
        Dim objTimeFormat As StringFormat = New StringFormat
        Dim objRowTitleformat As StringFormat = New StringFormat

        objTimeFormat.Alignment = StringAlignment.Center
        objTimeFormat.LineAlignment = StringAlignment.Center

        objRowTitleformat.Alignment = StringAlignment.Near
        objRowTitleformat.LineAlignment = StringAlignment.Center

        ' Both fonts are created from the control font on first use. The row font is built at
        ' sngTimeFontSize, which at this point equals the row size.
        If m_objTimeFont Is Nothing Then
            m_objTimeFont = cFonts.GetFont(Me.Font.Name, sngTimeFontSize, Me.Font.Style)
        End If

        If m_objRowFont Is Nothing Then
            m_objRowFont = cFonts.GetFont(Me.Font.Name, sngTimeFontSize, Me.Font.Style)
        End If

        ' "99:99" stands for the widest label, since every title is HH:MM.
        szTime = g.MeasureString("99:99", m_objTimeFont)

        If m_szMaxRowTitle.Length > 0 Then
            szRowTitle = g.MeasureString(m_szMaxRowTitle, m_objRowFont)
        Else
            ' With no titles, "A" still gives a line height for sizing rows.
            szRowTitle = g.MeasureString("A", m_objRowFont)
        End If

        ' A row height below 1 means automatic: title text height plus 2.
        If Me.RowHeight < 1 Then
            Me.RowHeight = CInt(szRowTitle.Height + 2)
        End If

        ' The title column grows to fit the longest title plus 2 but never shrinks here. With no
        ' titles it collapses to 0.
        If m_szMaxRowTitle.Length > 0 Then
            If Me.RowTitleWidth < 1 Then
                Me.RowTitleWidth = CInt(szRowTitle.Width + 2)
            End If
            If szRowTitle.Width > Me.RowTitleWidth Then
                Me.RowTitleWidth = CInt(szRowTitle.Width + 2)
            End If
        Else
            Me.RowTitleWidth = 0
        End If

        Dim iLoopCount As Integer = 0
        iLoopCount = 0

        ' Shrinks the row font one point at a time, at most three times, to fit the title column.
        Do While szRowTitle.Width > Me.RowTitleWidth
            sngRowTitleFontSize -= 1
            m_objRowFont.Dispose()
            m_objRowFont = Nothing
            m_objRowFont = cFonts.GetFont(Me.Font.Name, sngRowTitleFontSize, Me.Font.Style)
            szRowTitle = g.MeasureString(m_szMaxRowTitle, m_objRowFont)
            iLoopCount += 1
            If iLoopCount > 2 Then
                Exit Do
            End If
        Loop

        Dim iColWidth As Integer = Me.ColWidth

        ' Automatic width divides the whole control width less the title column. For example, (440
        ' - 40) / 16 slots = 25.
        If iColWidth < 1 AndAlso m_iMaxCol > 0 Then
            iColWidth = CInt((Me.Width - Me.RowTitleWidth) / m_iMaxCol)
        End If

        iLoopCount = 0

        ' Shrinks the time font up to three points. If "99:99" still does not fit, the grid
        ' switches to drawing alternate labels, and that choice lasts until the next SetTimeSpan.
        Do While szTime.Width > iColWidth
            sngTimeFontSize -= 1
            m_objTimeFont.Dispose()
            m_objTimeFont = Nothing
            m_objTimeFont = cFonts.GetFont(Me.Font.Name, sngTimeFontSize, Me.Font.Style)
            szTime = g.MeasureString("99:99", m_objTimeFont)
            iLoopCount += 1
            If iLoopCount > 2 Then
                m_bByPass1Time = True
                Exit Do
            End If
        Loop

        ' Nothing is drawn in the grid area when no row has been added.
        If Me.m_iMaxRow > 0 Then

            Dim iXPos As Integer = objView.X
            Dim iYPos As Integer = objView.Y
            Dim objRow As cBookingRow
            Dim objCol As cTimeSlot
            Dim objCell As cBookingCell
            Dim szKey As String
            Dim iRow As Integer
            Dim iCol As Integer
            Dim iTimeSlotSkip As Integer
            iXPos = objView.X + Me.RowTitleWidth
            ' Runs 1, 2, 1, 2 across the slots, and a label is drawn only on 1, so every other
            ' slot gets a label.
            iTimeSlotSkip = 1

            For iCol = m_iStartCol To m_iMaxCol

                If m_arrCols.ContainsKey(iCol) Then
                    objCol = CType(m_arrCols(iCol), cTimeSlot)
                Else
                    objCol = Nothing
                End If

                If Not objCol Is Nothing Then
                    objCol.xPos = iXPos
                    objCol.yPos = iYPos
                    objCol.Height = szTime.Height
                    If m_bByPass1Time Then
                        objCol.Width = szTime.Width
                    Else
                        objCol.Width = iColWidth
                    End If

                    If m_bByPass1Time Then
                        If iTimeSlotSkip = 1 Then
                            g.DrawString(objCol.Title, m_objTimeFont, Brushes.Black, objCol.LayoutRect, objTimeFormat)
                        End If
                        If iTimeSlotSkip >= 2 Then
                            iTimeSlotSkip = 0
                        End If
                        iTimeSlotSkip += 1
                    Else
                        g.DrawString(objCol.Title, m_objTimeFont, Brushes.Black, objCol.LayoutRect, objTimeFormat)
                    End If
                End If

                ' Steps the full column width even for a missing slot, so the columns stay aligned
                ' with the cells below.
                iXPos += iColWidth

                ' Stops as soon as the next column would cross the view's right edge. With a view
                ' 300 wide, a 40-pixel title column and 30-pixel columns, slots start at 40, 70,
                ' …, 250, so eight fit. Stopping on the last slot does not count as overflow.
                If iXPos + iColWidth > objView.Width Then
                    If iCol = Me.m_iMaxCol Then
                        Exit For
                    End If
                    Me.m_bShowHScroll = True
                    Exit For
                End If
            Next

            ' Rows start 2 pixels below the header text.
            iYPos = CInt(iYPos + (szTime.Height + 2))

            For iRow = m_iStartRow To Me.m_iMaxRow

                iXPos = objView.X

                If m_arrRows.ContainsKey(iRow) Then
                    objRow = CType(m_arrRows(iRow), cBookingRow)
                Else
                    ' Row numbers that were skipped get an untitled row here, so every number up
                    ' to m_iMaxRow has an entry.
                    objRow = New cBookingRow(iRow)
                    m_arrRows.Add(iRow, objRow)
                End If

                objRow.xPos = iXPos
                objRow.yPos = iYPos
                objRow.Width = Me.RowTitleWidth
                objRow.Height = Me.RowHeight

                If objRow.Title.Length > 0 Then
                    g.DrawString(objRow.Title, Me.m_objRowFont, Brushes.Black, objRow.LayoutRect, objRowTitleformat)
                End If

                iXPos = CInt(iXPos + objRow.Width)

                For iCol = m_iStartCol To Me.m_iMaxCol
                    ' Cells are made as they first come into view; row 3, slot 5 is stored under
                    ' "3:5". The position stored here is what InCell tests.
                    szKey = iRow & ":" & iCol
                    If m_arrData.ContainsKey(szKey) Then
                        objCell = CType(m_arrData(szKey), cBookingCell)
                    Else
                        objCell = New cBookingCell(iCol, iRow)
                        m_arrData.Add(szKey, objCell)
                    End If
                    objCell.xPos = iXPos
                    objCell.yPos = iYPos
                    objCell.Width = iColWidth
                    objCell.Height = Me.RowHeight
                    g.DrawRectangle(Pens.Black, objCell.Rect)
                    iXPos += iColWidth
                    ' Same fit test as the header loop, so each row shows the same slots as the
                    ' header.
                    If iXPos + iColWidth > objView.Width Then
                        Exit For
                    End If
                Next
                iYPos += Me.RowHeight

                ' The row that crosses the bottom edge is already drawn, partly clipped. Ending on
                ' the last row does not count as overflow.
                If iYPos > objView.Height Then
                    If iRow = m_iMaxRow Then
                        Exit For
                    End If
                    Me.m_bShowVScroll = True
                    Exit For
                End If
            Next

        End If

        objTimeFormat.Dispose()
        objRowTitleformat.Dispose()
        ' The keys are drawn after the grid so they sit on top of anything that reaches into their
        ' strips.
        Me.DrawScrollKeys(g, objView)
        If Me.m_bShowScrollKeys AndAlso (bHadHScroll <> Me.m_bShowHScroll Or bHadVScroll <> Me.m_bShowVScroll) Then
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' The positions written onto the keys here are what OnMouseDown hit-tests. A key that is not
    ''' drawn keeps the position it had before.
    ''' </summary>
    Private Sub DrawScrollKeys(g As Graphics, objGridView As Rectangle)
        If m_bShowScrollKeys Then
            Dim objKey As CustomJournalKey
            ' A bold font is made for each call and disposed at the end.
            Dim objFont As Font = cFonts.GetFont(Me.Font.Name, Me.Font.Size, FontStyle.Bold)

            If m_bShowVScroll Then
                g.FillRectangle(Brushes.LightGray, Me.Width - m_iKeySize, 0, Me.Width - m_iKeySize, Me.Height)

                ' UP sits at the top of the right strip and DOWN at its bottom. Both start at the
                ' grid view's width, which is Me.Width - m_iKeySize once the strip is reserved.
                objKey = CType(m_CollKeys.Item("UP"), CustomJournalKey)
                objKey.iHeight = m_iKeySize
                objKey.iWidth = objKey.iHeight
                objKey.ixPos = objGridView.Width
                objKey.iyPos = objGridView.Top
                DrawKey(objKey, g, objFont)

                objKey = CType(m_CollKeys.Item("DOWN"), CustomJournalKey)
                objKey.iHeight = m_iKeySize
                objKey.iWidth = objKey.iHeight
                objKey.ixPos = objGridView.Width
                objKey.iyPos = objGridView.Top + objGridView.Height - m_iKeySize
                DrawKey(objKey, g, objFont)
            End If

            If m_bShowHScroll Then
                g.FillRectangle(Brushes.LightGray, 0, objGridView.Top + objGridView.Height, objGridView.Top + objGridView.Width, m_iKeySize)

                ' LEFT sits at the left end of the bottom strip and RIGHT at its right end, both
                ' just below the grid view.
                objKey = CType(m_CollKeys.Item("LEFT"), CustomJournalKey)
                objKey.iHeight = m_iKeySize
                objKey.iWidth = objKey.iHeight
                objKey.ixPos = objGridView.X
                objKey.iyPos = objGridView.Top + objGridView.Height
                DrawKey(objKey, g, objFont)

                objKey = CType(m_CollKeys.Item("RIGHT"), CustomJournalKey)
                objKey.iHeight = m_iKeySize
                objKey.iWidth = objKey.iHeight
                objKey.ixPos = objGridView.Left + objGridView.Width - m_iKeySize
                objKey.iyPos = objGridView.Top + objGridView.Height
                DrawKey(objKey, g, objFont)
            End If

            objFont.Dispose()
            objFont = Nothing
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)

        If Not m_objRepeatKey Is Nothing Then
            ' The key's normal look comes back, the repeat stops and the interval goes back to
            ' 500, wherever the button is released.
            m_objRepeatKey.fsState = Theme.States.Normal
            Invalidate()
            m_objRepeatKey = Nothing
            m_RepeatTimer.Interval = 500
            m_RepeatTimer.Enabled = False
        End If

        ' Cleared on every release, whether or not a key was held.
        m_bMouseDown = False
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Takes focus on any button so the control receives keyboard input.
        Focus()

        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            Dim szKey As String = String.Empty
            Dim objEntry As DictionaryEntry
            Dim objKey As CustomJournalKey
            Dim bFound As Boolean = False

            For Each objEntry In m_CollKeys
                objKey = CType(objEntry.Value, CustomJournalKey)

                ' The bounds test is strict, so a click exactly on a key's edge misses it. Every
                ' key in the table is tested against its stored position, and the first match in
                ' Hashtable order wins.
                If e.X > objKey.ixPos And e.X < objKey.ixPos + objKey.iWidth _
                    And e.Y > objKey.iyPos And e.Y < objKey.iyPos + objKey.iHeight Then
                    objKey.fsState = Theme.States.MouseDown
                    m_bMouseDown = True
                    m_objRepeatKey = objKey
                    Invalidate()
                    bFound = True

                    ' Scrolls one step at once. The timer then repeats the step after 500 ms. Down
                    ' stops at m_iMaxRow so the last row can still be the first shown. Right stops
                    ' at m_iMaxCol, and Math.Max keeps the value at 1 when there are no slots.
                    Select Case m_objRepeatKey.eKeyType
                        Case CustomJournalKey.enumButtonType.eScrollUp
                            m_iStartRow = m_iStartRow - 1
                            If m_iStartRow < 1 Then
                                m_iStartRow = 1
                            End If
                        Case CustomJournalKey.enumButtonType.eScrollDown
                            m_iStartRow = m_iStartRow + 1
                            If m_iStartRow > m_iMaxRow Then
                                m_iStartRow = m_iMaxRow
                            End If
                        Case CustomJournalKey.enumButtonType.eScrollLeft
                            m_iStartCol = m_iStartCol - 1
                            If m_iStartCol < 1 Then
                                m_iStartCol = 1
                            End If
                        Case CustomJournalKey.enumButtonType.eScrollRight
                            m_iStartCol = m_iStartCol + 1
                            If m_iStartCol > m_iMaxCol Then
                                m_iStartCol = Math.Max(1, m_iMaxCol)
                            End If
                    End Select

                    m_RepeatTimer.Interval = 500
                    m_RepeatTimer.Enabled = True
                    Exit For
                End If
            Next

            ' A press that misses every key records the cell under the pointer, or Nothing.
            If bFound = False Then
                m_objDownCell = InCell(e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scans the visible range row by row and returns the first cell whose stored rectangle
    ''' strictly contains the point. Cells created here have an empty rectangle, and the strict test
    ''' means they can never match.
    ''' </summary>
    Private Function InCell(e As MouseEventArgs) As cBookingCell
        Dim szKey As String
        Dim objCell As cBookingCell
        For iRow As Integer = m_iStartRow To Me.m_iMaxRow
            For iCol As Integer = m_iStartCol To Me.m_iMaxCol
                szKey = iRow & ":" & iCol
                If m_arrData.ContainsKey(szKey) Then
                    objCell = CType(m_arrData(szKey), cBookingCell)
                Else
                    objCell = New cBookingCell(iCol, iRow)
                    m_arrData.Add(szKey, objCell)
                End If

                If e.X > objCell.xPos And e.X < objCell.xPos + objCell.Width _
                    And e.Y > objCell.yPos And e.Y < objCell.yPos + objCell.Height Then
                    Return objCell
                End If
            Next
        Next
        Return Nothing
    End Function

    Private Sub m_RepeatTimer_Tick(sender As Object, e As EventArgs) Handles m_RepeatTimer.Tick
        If Not m_objRepeatKey Is Nothing Then

            ' Same step and clamps as OnMouseDown, so holding a key behaves like repeated clicks.
            Select Case m_objRepeatKey.eKeyType
                Case CustomJournalKey.enumButtonType.eScrollUp
                    m_iStartRow = m_iStartRow - 1
                    If m_iStartRow < 1 Then
                        m_iStartRow = 1
                    End If
                Case CustomJournalKey.enumButtonType.eScrollDown
                    m_iStartRow = m_iStartRow + 1
                    If m_iStartRow > m_iMaxRow Then
                        m_iStartRow = m_iMaxRow
                    End If
                Case CustomJournalKey.enumButtonType.eScrollLeft
                    m_iStartCol = m_iStartCol - 1
                    If m_iStartCol < 1 Then
                        m_iStartCol = 1
                    End If
                Case CustomJournalKey.enumButtonType.eScrollRight
                    m_iStartCol = m_iStartCol + 1
                    If m_iStartCol > m_iMaxCol Then
                        m_iStartCol = Math.Max(1, m_iMaxCol)
                    End If
            End Select

            Invalidate()
            ' The timer is stopped and restarted so the new interval counts from this tick.
            m_RepeatTimer.Enabled = False
            ' Each tick halves the interval. The floor test looks at the old value, so from 500
            ' the run is 250, 125, 62, 31, 16, then 20 on every later tick (CInt rounds 15.5 to
            ' 16).
            Dim iInterval As Integer = CInt(m_RepeatTimer.Interval / 2)

            If m_RepeatTimer.Interval > 20 Then
                m_RepeatTimer.Interval = iInterval
            Else
                Try
                    m_RepeatTimer.Interval = 20
                Catch ex As Exception

                End Try
            End If

            m_RepeatTimer.Enabled = True
        End If
    End Sub

    Public Property ShowScrollKeys As Boolean
        Get
            Return Me.m_bShowScrollKeys
        End Get
        Set(ByVal value As Boolean)
            ' Only stores the flag. The keys appear on the next paint that finds the grid
            ' overflowing.
            Me.m_bShowScrollKeys = value
        End Set
    End Property

    ''' <summary>
    ''' Below 1 means automatic width. SetTimeSpan also writes this value.
    ''' </summary>
    Public Property ColWidth() As Integer
        Get
            Return m_iColWidth
        End Get
        Set(ByVal Value As Integer)
            m_iColWidth = Value
        End Set
    End Property

    ''' <summary>
    ''' DrawControl may widen this to fit titles, or set it to 0 when no row has a title.
    ''' </summary>
    Public Property RowTitleWidth() As Integer
        Get
            Return m_iTitleRowWidth
        End Get
        Set(ByVal Value As Integer)
            m_iTitleRowWidth = Value
        End Set
    End Property

    ''' <summary>
    ''' Below 1 means automatic, and DrawControl then sets it from the title font height.
    ''' </summary>
    Public Property RowHeight() As Integer
        Get
            Return m_iRowHeight
        End Get
        Set(ByVal Value As Integer)
            m_iRowHeight = Value
        End Set
    End Property

    Private Sub CustomJournal_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Drops the bitmap once its size no longer matches the control, so later paints draw
        ' straight to the screen.
        If Not m_bmpOffscreen Is Nothing Then
            If m_bmpOffscreen.Size <> Me.Size Then
                Try
                    m_bmpOffscreen.Dispose()
                Catch ex As Exception

                End Try
                m_bmpOffscreen = Nothing
            End If
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Try
            ' Any exception during drawing is discarded and leaves the control as it was.
            ' MyBase.OnPaint is not called, so handlers of the Paint event are not raised.
            Me.DoOnPaintEvent(e)
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
