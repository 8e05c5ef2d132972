' Paints a report inside a Windows Forms control: fixed heading rows on top, detail rows in
' numbered columns scrolling beneath them, and four constructor-made keys on the right edge that
' step or page through the rows. ColInfo stores column definitions, and AddLine, AddUnderLine,
' AddImage and AddHeading copy them into each cell of the rows they append, so a later change to a
' definition does not reach rows already added. DoDraw paints from m_lStartRow and records each
' row's vertical span and how many rows fit. The scroll methods and mouse handlers read these to
' clamp m_lStartRow and to hit-test clicks. Dragging scrolls one row per move, and releasing
' starts a decaying fling. Slot 0 of each row and column array stays empty.
Namespace CustomControl
Public Class ReportView : Inherits Control

    ''' <summary>
    ''' Per-drag state shared by the mouse handlers and m_ScrollTimer_Tick: the direction of the
    ''' last row step, whether the button is up, the previous pointer Y and event time, and a window
    ''' of recent moves with its fill index. MouseDown resets most fields and MouseMove appends
    ''' moves. MouseUp turns the moves into a fling interval and stamps m_dtTimerStart, so the fling
    ''' can end three seconds after release.
    ''' </summary>
    Private Structure MOUSE_SCROLL
        Public m_eDirection As ReportView.eDirection
        Public m_bMouseUP As Boolean
        Public m_iLastY As Integer
        Public m_dtLastTime As Date
        Public m_iIndex As Integer
        Public m_dtTimerStart As Date
        Public m_arrLastMoves() As cLastMoves
    End Structure
    ''' <summary>
    ''' One recorded drag move. m_iFactor is the absolute vertical distance in pixels since the
    ''' previous move, and m_dMS is the milliseconds since it (0 for the first move after a press).
    ''' Only m_iFactor is read when the fling speed is computed.
    ''' </summary>
    Private Class cLastMoves
        Public m_iFactor As Integer
        Public m_dMS As Double
    End Class
    ''' <summary>
    ''' Direction of the last drag step. eUP means the pointer moved up, which advances m_lStartRow;
    ''' eDown moves it back.
    ''' </summary>
    Public Enum eDirection
        eNONE
        eUP
        eDown
    End Enum

    ''' <summary>
    ''' Scroll keys, keyed by the decimal string of their number ("1" to "4" from the constructor).
    ''' MouseDown hit-tests the names "1" through Count, and the Resize handler reads the four keys
    ''' by name, so all four must exist.
    ''' </summary>
    Private m_CollKeys As New Hashtable
    ''' <summary>
    ''' Number of the key pressed last. MouseUp uses it to return that key to its normal look, and
    ''' nothing here clears it after release.
    ''' </summary>
    Private m_iCurrCol As Integer
    ''' <summary>
    ''' Repeats a held scroll key. MouseDown starts it at 500 ms and MouseUp stops it.
    ''' </summary>
    Private WithEvents m_RepeatTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Key whose action m_RepeatTimer repeats while the button is held; MouseUp clears it.
    ''' </summary>
    Private m_objRepeatKey As CustomJournalKey = Nothing
    ''' <summary>
    ''' Upper limit in pixels for a scroll key's side, and the width ScrollKeyWidth reports when key
    ''' "1" is absent.
    ''' </summary>
    Private m_iScrollKeySize As Integer = 40
    ''' <summary>
    ''' Theme that InitKey copies into each key. Drawing uses m_eButtonTheme instead.
    ''' </summary>
    Private m_Theme As fsButton.Themes = fsButton.Themes.SoftTouch

    ''' <summary>
    ''' When set, a click outside the keys selects every row that shares the clicked row's ItemData.
    ''' </summary>
    Private m_bBlockSelectMode As Boolean
    ''' <summary>
    ''' ItemData of the row last clicked in block-select mode. It is empty when the click hit no row
    ''' or a row without data.
    ''' </summary>
    Private m_szCurrentSelectedKey As String
    ''' <summary>
    ''' When set, the page keys raise OnPageUpPressed or OnPageDownPressed instead of scrolling, and
    ''' they do not auto-repeat.
    ''' </summary>
    Private m_bPageKeysTriggerEvents As Boolean
    Private m_bShowScrollKeys As Boolean = True
    ''' <summary>
    ''' Offscreen buffer, sized to the client area on the first paint. Resize and CleanMemory drop
    ''' it, so the next paint builds a fresh one.
    ''' </summary>
    Private m_bmpOffscreen As Bitmap = Nothing
    ''' <summary>
    ''' When cleared, DoDraw paints only the background and the scroll keys.
    ''' </summary>
    Private m_bReportVisible As Boolean = True
    Private m_eButtonTheme As fsButton.Themes = fsButton.Themes.SoftGlassXP
    ''' <summary>
    ''' Drives the fling after a drag. Each tick steps one row in the last drag direction.
    ''' </summary>
    Private WithEvents m_ScrollTimer As New System.Windows.Forms.Timer
    Private m_bUseDoubleBuffer As Boolean = True
    Private m_bBeepDisabled As Boolean = False

    ''' <summary>
    ''' Raised from MouseDown in place of scrolling when PageKeysTriggerEvents is set; the handler
    ''' decides what a page means.
    ''' </summary>
    Public Event OnPageUpPressed(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event OnPageDownPressed(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Raised by the four scroll methods and by MouseDown and MouseUp. Row changes made by dragging
    ''' or by the fling timer do not raise it.
    ''' </summary>
    Public Event OnScroll(ByVal sender As Object, ByVal e As System.EventArgs)

#Region "ThreadSafe Calls"
    Private Delegate Sub DelegateVisible(ByVal bVisible As Boolean)
    ''' <summary>
    ''' Sets Visible from any thread. Off the UI thread it re-enters itself through Invoke. Any
    ''' exception from Invoke is dropped, and the call then does nothing.
    ''' </summary>
    Public Sub SafeSetVisible(ByVal bVisible As Boolean)
        If Me.InvokeRequired Then
            Dim d As New DelegateVisible(AddressOf SafeSetVisible)
            Try
                Me.Invoke(d, New Object() {[bVisible]})
            Catch ex As Exception

            End Try

            Return
        Else
            Me.Visible = bVisible
        End If
    End Sub

    Private Delegate Sub DelegateInvalidate()
    ''' <summary>
    ''' Invalidates from any thread, marshalled the same way as SafeSetVisible. Every redraw this
    ''' class requests goes through it.
    ''' </summary>
    Public Sub SafeInvalidate()
        If Me.InvokeRequired Then
            Dim d As New DelegateInvalidate(AddressOf SafeInvalidate)
            Try
                Me.Invoke(d)
            Catch ex As Exception

            End Try

            Return
        Else
            Me.Invalidate()
        End If
    End Sub
#End Region

#Region "Properties"

    Public Property BeepDisabled() As Boolean
        Get
            Return Me.m_bBeepDisabled
        End Get
        Set(ByVal value As Boolean)
            Me.m_bBeepDisabled = value
        End Set
    End Property

    ''' <summary>
    ''' Redraws only when the value actually changes.
    ''' </summary>
    Public Property ReportVisible() As Boolean
        Get
            Return Me.m_bReportVisible
        End Get
        Set(ByVal value As Boolean)
            If Me.m_bReportVisible <> value Then
                Me.m_bReportVisible = value
                Me.SafeInvalidate()
            End If
        End Set
    End Property

    Public Property ButtonTheme() As fsButton.Themes
        Get
            Return Me.m_eButtonTheme
        End Get
        Set(ByVal value As fsButton.Themes)
            Me.m_eButtonTheme = value
        End Set
    End Property

    ''' <summary>
    ''' Same change check as ReportVisible. Hiding the keys also makes ScrollKeyWidth 0, so
    ''' ViewWidth counts no key column.
    ''' </summary>
    Public Property ShowScrollKeys() As Boolean
        Get
            Return Me.m_bShowScrollKeys
        End Get
        Set(ByVal value As Boolean)
            If Me.m_bShowScrollKeys <> value Then
                Me.m_bShowScrollKeys = value
                Me.SafeInvalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Releases the offscreen buffer. OnPaint allocates a new one on the next paint, so the control
    ''' keeps painting after this call.
    ''' </summary>
    Public Sub CleanMemory()
        If Me.m_bmpOffscreen IsNot Nothing Then
            Try
                Me.m_bmpOffscreen.Dispose()
            Catch ex As Exception

            End Try
            Me.m_bmpOffscreen = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Measures the pixel width of szChars in the control's font face at size iSize and style
    ''' eStyle; only the face name is taken from Me.Font, never a cell's own face. Sizes arrive as
    ''' Integer, so a 9.75-point font is measured at 10. The result is 0 when CreateGraphics fails,
    ''' because lResult stays an empty SizeF.
    ''' </summary>
    Default Public ReadOnly Property GetCharWidth(ByVal szChars As String, ByVal iSize As Integer, ByVal eStyle As System.Drawing.FontStyle) As Single
        Get
            Dim objGraph As Graphics
            Dim lResult As SizeF
            Dim objTempFont As Font

            ' Nothing is measured as a single "X". A size below 1 falls back to the control's font
            ' size, rounded to a whole number.
            If szChars Is Nothing Then szChars = "X"
            If iSize < 1 Then iSize = Me.Font.Size

            objTempFont = cFonts.GetFont(Me.Font.Name, iSize, eStyle)
            lResult = New SizeF
            Try
                objGraph = Me.CreateGraphics()
            Catch ex As Exception
                objGraph = Nothing
            End Try
            If objGraph IsNot Nothing Then
                lResult = objGraph.MeasureString(szChars, objTempFont)
                objGraph.Dispose()
                objGraph = Nothing
            End If
            objTempFont.Dispose()
            objTempFont = Nothing

            Return lResult.Width
        End Get
    End Property

    Public Property PageKeysTriggerEvents() As Boolean
        Get
            Return Me.m_bPageKeysTriggerEvents
        End Get
        Set(ByVal value As Boolean)
            Me.m_bPageKeysTriggerEvents = value
        End Set
    End Property

    Public ReadOnly Property SelectedKey() As String
        Get
            Return m_szCurrentSelectedKey
        End Get
    End Property

    Public Property BlockSelectMode() As Boolean
        Get
            Return Me.m_bBlockSelectMode
        End Get
        Set(ByVal value As Boolean)
            Me.m_bBlockSelectMode = value
        End Set
    End Property
#End Region


    Public Delegate Sub DelegateScrollDown()
    ''' <summary>
    ''' Moves the view one detail row down while keeping the last row visible. m_lStartRow is
    ''' clamped to Length - m_lLinesInView, then raised to at least 1. With 20 detail rows (Length
    ''' 21) and 8 rows in view, the start stops at 13, showing rows 13 to 20. The clamp uses
    ''' m_lLinesInView from the last paint.
    ''' </summary>
    Public Sub ScrollDOWN()
        If Me.InvokeRequired Then
            Dim d As New DelegateScrollDown(AddressOf ScrollDOWN)
            Try
                Me.Invoke(d)
            Catch ex As Exception

            End Try

            Return
        Else
            If m_Lines Is Nothing Then Exit Sub
            With Me
                m_lStartRow += 1
                If m_lStartRow > m_Lines.Length - m_lLinesInView Then
                    m_lStartRow = m_Lines.Length - m_lLinesInView
                End If
                ' The lower clamp comes last, so a report shorter than the view starts at row 1.
                ' For example, 3 rows with 8 in view gives -4, which becomes 1.
                If m_lStartRow < 1 Then m_lStartRow = 1
                RaiseEvent OnScroll(Me, EventArgs.Empty)
                .SafeInvalidate()
            End With
        End If
    End Sub

    Public Delegate Sub DelegateScrollup()
    ''' <summary>
    ''' Moves up one row. Only the lower bound needs checking, so this path does not test m_Lines.
    ''' </summary>
    Public Sub ScrollUP()
        If Me.InvokeRequired Then
            Dim d As New DelegateScrollDown(AddressOf ScrollUP)
            Try
                Me.Invoke(d)
            Catch ex As Exception

            End Try

            Return
        Else
            With Me
                m_lStartRow -= 1
                If m_lStartRow < 1 Then m_lStartRow = 1
                RaiseEvent OnScroll(Me, EventArgs.Empty)
                .SafeInvalidate()
            End With
        End If
    End Sub

    ''' <summary>
    ''' Advances a whole view's worth of rows, with the same clamps as ScrollDOWN. With 20 rows and
    ''' 8 in view, a start of 5 requests 13, which is kept; a start of 10 requests 18, which is cut
    ''' back to 13.
    ''' </summary>
    Public Sub PageDOWN()
        If Me.InvokeRequired Then
            Dim d As New DelegateScrollDown(AddressOf PageDOWN)
            Try
                Me.Invoke(d)
            Catch ex As Exception

            End Try

            Return
        Else
            If m_Lines Is Nothing Then Exit Sub
            With Me
                m_lStartRow += m_lLinesInView
                If m_lStartRow > m_Lines.Length - m_lLinesInView Then
                    m_lStartRow = m_Lines.Length - m_lLinesInView
                End If
                If m_lStartRow < 1 Then m_lStartRow = 1
                RaiseEvent OnScroll(Me, EventArgs.Empty)
                .SafeInvalidate()
            End With
        End If
    End Sub
    ''' <summary>
    ''' Count of detail rows, excluding the empty slot 0. Same value as DetailLines.
    ''' </summary>
    ReadOnly Property Lines() As Integer
        Get
            Dim iLines As Integer = 0
            If Me.m_Lines IsNot Nothing Then
                If Me.m_Lines.Length > 0 Then iLines = Me.m_Lines.Length - 1 Else iLines = 0
            Else
                iLines = 0
            End If
            Return iLines
        End Get
    End Property
    ''' <summary>
    ''' Moves back a view's worth of rows, stopping at row 1.
    ''' </summary>
    Public Sub PageUP()
        If Me.InvokeRequired Then
            Dim d As New DelegateScrollDown(AddressOf PageUP)
            Try
                Me.Invoke(d)
            Catch ex As Exception

            End Try

            Return
        Else
            With Me
                m_lStartRow -= m_lLinesInView
                If m_lStartRow < 1 Then m_lStartRow = 1
                RaiseEvent OnScroll(Me, EventArgs.Empty)
                .SafeInvalidate()
            End With
        End If
    End Sub

    ''' <summary>
    ''' While a buffer exists the background is skipped, because OnPaint clears the buffer with
    ''' BackColor and puts the whole client area over it. Painting the background as well would draw
    ''' the area twice per paint.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        If Me.m_bmpOffscreen Is Nothing Then
            Call MyBase.OnPaintBackground(e)
        End If
    End Sub

    Public Overrides Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As Color)
            If value.A = 0 Then
                If value.R = 0 AndAlso value.G = 0 AndAlso value.B = 0 Then
                    MyBase.BackColor = Color.White
                End If
            End If
            MyBase.BackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Renders into the offscreen bitmap, then hands it with the paint Graphics to
    ''' modColorFunctions.DrawImage. If the bitmap or its Graphics cannot be created (Bitmap rejects
    ''' a zero width or height), this paint draws nothing. Direct drawing happens only when
    ''' m_bUseDoubleBuffer is off.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal pe As System.Windows.Forms.PaintEventArgs)
        If m_bUseDoubleBuffer Then
            If Me.m_bmpOffscreen Is Nothing Then
                Try
                    Me.m_bmpOffscreen = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height)
                Catch ex As Exception
                    Me.m_bmpOffscreen = Nothing
                End Try
            End If
            If Me.m_bmpOffscreen IsNot Nothing Then
                Dim g As Graphics
                Try
                    g = Graphics.FromImage(Me.m_bmpOffscreen)
                Catch ex As Exception
                    g = Nothing
                End Try
                If g IsNot Nothing Then
                    g.Clear(Me.BackColor)
                    Me.DoDraw(g)
                    modColorFunctions.DrawImage(pe.Graphics, Me.m_bmpOffscreen)
                    g.Dispose()
                    g = Nothing
                    Exit Sub
                End If
            End If
        Else
            DoDraw(pe.Graphics)
        End If

    End Sub
    ''' <summary>
    ''' Draws one scroll key through the theme helper with its current state, colour and image, the
    ''' image centred without resizing. fsState is MouseDown while the key is pressed and Normal
    ''' after MouseUp.
    ''' </summary>
    Private Sub DrawKey(ByVal KeyRec As CustomJournalKey, ByVal e As System.Drawing.Graphics, ByVal eTheme As fsButton.Themes)
        Dim g As Graphics = e

        CustomControl.Theme.cUtils.DrawButton(g, KeyRec.szKeyText, String.Empty, String.Empty, eTheme, KeyRec.ixPos, KeyRec.iyPos, KeyRec.iWidth, KeyRec.iHeight, KeyRec.fsState, KeyRec.fsThemeColour, Me.ForeColor, False, CustomControl.Theme.ImagePosition.CentreNoSizing, KeyRec.ButtonImage, False, Font, False, CustomControl.Theme.TextAlignment.Centre, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Stores the definition of column lCol, growing m_Colls to fit. A Left of -1 asks for
    ''' automatic placement right after column lCol - 1, so lCol must then be at least 1. The
    ''' caller's object itself is stored, so later changes to it reach m_Colls, though not rows
    ''' already added.
    ''' </summary>
    Public Sub ColInfo(ByVal lCol As Integer, ByVal objCol As ReportViewCol)
        Dim objPrevCol As ReportViewCol

        If Me.m_Colls Is Nothing Then ReDim m_Colls(0)
        If Me.m_Colls.Length - 1 < lCol Then
            ReDim Preserve m_Colls(lCol)
        End If

        If objCol.Left = -1 Then
            objPrevCol = Me.m_Colls(lCol - 1)
            If objPrevCol Is Nothing Then
                objCol.Left = 0
            Else
                objCol.Left = objPrevCol.Left + objPrevCol.Width
                ' After a right-aligned column a 2-pixel gap is added. A previous column with Left
                ' 10 and Width 80 aligned Far gives Left 92; any other alignment gives 90.
                If Me.m_Colls(lCol - 1).StringAlignment = StringAlignment.Far Then
                    objCol.Left += 2
                End If
            End If
        End If

        Me.m_Colls(lCol) = objCol
    End Sub

    ''' <summary>
    ''' Appends a row of horizontal rules. With bUnderLine Nothing, each defined column from 1 gets
    ''' a rule. Otherwise the flags go to columns 1, 2 and so on in order, and a False flag leaves
    ''' that column without one. Unlike AddLine, this does not create m_Lines, so the array must
    ''' already exist; the constructor makes it, and ClearReport and Close remove it. bPrintTheLine
    ''' only chooses PrinterLineType.
    ''' </summary>
    Public Sub AddUnderLine(ByVal bUnderLine() As Boolean, ByVal szFont As String, ByVal iFontSize As Integer, ByVal eStyle As System.Drawing.FontStyle, ByVal bPrintTheLine As Boolean)
        Dim lNewRow As Long
        Dim lCntr As Integer = 1

        lNewRow = Me.m_Lines.Length
        ReDim Preserve Me.m_Lines(lNewRow)

        Me.m_Lines(lNewRow) = New ReportViewLine
        Me.m_Lines(lNewRow).LineType = ReportViewLine.enumLineTypes.eLINE
        If bPrintTheLine Then
            Me.m_Lines(lNewRow).PrinterLineType = ReportViewLine.enumPrinterLineTypes.eFullWidthLine
        Else
            Me.m_Lines(lNewRow).PrinterLineType = ReportViewLine.enumPrinterLineTypes.eNone
        End If
        ' In this branch a Nothing szFont keeps the column's font, and iFontSize is used as given,
        ' without the fallback the other branch applies.
        If bUnderLine Is Nothing Then
            If Me.m_Colls IsNot Nothing Then
                Dim lUB As Integer = Me.m_Colls.Length - 1
                lCntr = 1
                Dim objCol As ReportViewCol

                Do While lCntr <= lUB
                    ' A copy of the m_Colls entry, as AddLine takes, so the font set below and
                    ' the widths autoCalcWidths gives this line stay off the column definition.
                    objCol = New ReportViewCol(DefaultTextColor)
                    If Me.m_Colls(lCntr) IsNot Nothing Then
                        objCol.StringAlignment = Me.m_Colls(lCntr).StringAlignment
                        objCol.Font = Me.m_Colls(lCntr).Font
                        objCol.FontColour = Me.m_Colls(lCntr).FontColour
                        objCol.StringFormat = Me.m_Colls(lCntr).StringFormat
                        objCol.Left = Me.m_Colls(lCntr).Left
                        objCol.Width = Me.m_Colls(lCntr).Width
                    End If
                    Me.m_Lines(lNewRow).ColData(lCntr)
                    Me.m_Lines(lNewRow).ColData(lCntr).CollInfo = objCol

                    If szFont IsNot Nothing Then
                        Me.m_Lines(lNewRow).ColData(lCntr).CollInfo.Font = cFonts.GetFont(szFont, iFontSize, eStyle)
                    End If

                    ' Text holds the flag. DoDraw draws a rule only where Text compares equal to
                    ' "True".
                    Me.m_Lines(lNewRow).ColData(lCntr).Text = True
                    lCntr += 1
                Loop
                Exit Sub
            End If
        Else
            Dim bColUnderLine As Boolean
            Dim bVisible As Boolean
            For Each bColUnderLine In bUnderLine
                bVisible = False
                Dim objNewColInfo As ReportViewCol = Nothing
                ' The column counter advances only when column lCntr has a definition. After the
                ' first undefined column, the remaining flags all test that same slot.
                If Me.m_Colls IsNot Nothing AndAlso Me.m_Colls.Length - 1 >= lCntr Then
                    If Me.m_Colls(lCntr) IsNot Nothing Then
                        objNewColInfo = New ReportViewCol(DefaultTextColor)
                        objNewColInfo.StringAlignment = Me.m_Colls(lCntr).StringAlignment
                        objNewColInfo.Font = Me.m_Colls(lCntr).Font
                        objNewColInfo.FontColour = Me.m_Colls(lCntr).FontColour
                        objNewColInfo.StringFormat = Me.m_Colls(lCntr).StringFormat
                        objNewColInfo.Left = Me.m_Colls(lCntr).Left
                        objNewColInfo.Width = Me.m_Colls(lCntr).Width
                        bVisible = True
                    End If
                End If

                ' A negative size falls back to the control's font size for this column and every
                ' column after it.
                If iFontSize < 0 Then iFontSize = Me.Font.Size

                If bVisible Then
                    Me.m_Lines(lNewRow).ColData(lCntr)
                    Me.m_Lines(lNewRow).ColData(lCntr).CollInfo = objNewColInfo
                    Me.m_Lines(lNewRow).ColData(lCntr).CollInfo.Font = cFonts.GetFont(szFont, iFontSize, eStyle)
                    Me.m_Lines(lNewRow).ColData(lCntr).Text = bColUnderLine
                    lCntr += 1
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Caller-defined string for row lLine. In block-select mode, rows with the same value are
    ''' selected together, and the clicked row's value becomes SelectedKey.
    ''' </summary>
    Public Property ItemData(ByVal lLine As Long) As String
        Get
            Return Me.m_Lines(lLine).ItemData
        End Get
        Set(ByVal value As String)
            Me.m_Lines(lLine).ItemData = value
        End Set
    End Property

    ''' <summary>
    ''' Appends an image row with the image in column iCol only, drawn at the size of
    ''' objImageBounds. On the next paint the row height becomes the bounds' height plus 4. Returns
    ''' the new row index, or 0 when objImage is Nothing, since Nothing converts to 0 for Long.
    ''' </summary>
    Public Function AddImage(ByVal objImage As Image, ByVal iCol As Integer, ByVal objImageBounds As Rectangle) As Long
        If objImage Is Nothing Then
            Return Nothing
        End If

        Dim lNewRow As Long
        Dim objNewColInfo As ReportViewCol
        If Me.m_Lines Is Nothing Then ReDim Me.m_Lines(0)
        lNewRow = Me.m_Lines.Length
        ReDim Preserve Me.m_Lines(lNewRow)
        Me.m_Lines(lNewRow) = New ReportViewLine
        Me.m_Lines(lNewRow).LineType = ReportViewLine.enumLineTypes.eIMAGE
        Me.m_Lines(lNewRow).PrinterLineType = ReportViewLine.enumPrinterLineTypes.eImage
        objNewColInfo = New ReportViewCol(DefaultTextColor)

        If Me.m_Colls IsNot Nothing AndAlso Me.m_Colls.Length - 1 >= iCol Then
            If Me.m_Colls(iCol) IsNot Nothing Then
                objNewColInfo.StringAlignment = Me.m_Colls(iCol).StringAlignment
                objNewColInfo.Font = Me.m_Colls(iCol).Font
                objNewColInfo.FontColour = Me.m_Colls(iCol).FontColour
                objNewColInfo.StringFormat = Me.m_Colls(iCol).StringFormat
                objNewColInfo.Left = Me.m_Colls(iCol).Left
                objNewColInfo.Width = Me.m_Colls(iCol).Width
            End If
        End If

        Me.m_Lines(lNewRow).ColData(iCol)
        Me.m_Lines(lNewRow).ColData(iCol).CollInfo = objNewColInfo
        ' Font is cleared and the colour is set to the all-zero value, which GetFontColour maps to
        ' DefaultTextColor. Image rows draw no text.
        Me.m_Lines(lNewRow).ColData(iCol).CollInfo.Font = Nothing
        Me.m_Lines(lNewRow).ColData(iCol).CollInfo.FontColour = New Color
        Me.m_Lines(lNewRow).ColData(iCol).Image = objImage
        Me.m_Lines(lNewRow).ColData(iCol).CollInfo.ImageBounds = objImageBounds

        Return lNewRow

    End Function
    ''' <summary>
    ''' Drops all rows and column definitions but keeps the headings. The AddLine overloads rebuild
    ''' m_Lines with its empty slot 0, while AddUnderLine needs it rebuilt first.
    ''' </summary>
    Public Sub Close()
        If Me.m_Lines IsNot Nothing Then
            Array.Clear(Me.m_Lines, 0, Me.m_Lines.Length)
            Me.m_Lines = Nothing
        End If
        If Me.m_Colls IsNot Nothing Then
            Array.Clear(Me.m_Colls, 0, Me.m_Colls.Length)
            Me.m_Colls = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Lays out columns from the measured text of rows not yet laid out, grouping rows by
    ''' PrinterLineType so each kind gets its own widths. For each group the widest cell per column
    ''' is found, then each row's cells are placed left to right with a 3-pixel gap. Rows are then
    ''' flagged HasAutoCalcedWidth, so a later call lays out only newly added rows, with widths
    ''' measured from those rows alone.
    ''' </summary>
    Public Sub autoCalcWidths()
        Dim objLine As ReportViewLine
        Dim colFirstLines As New ArrayList
        Dim eType As ReportViewLine.enumPrinterLineTypes
        Dim objData As ReportViewColData
        Dim lCntr As Integer

        ' First pass: collect the distinct PrinterLineType values in order of first appearance.
        If Me.m_Lines IsNot Nothing Then
            For Each objLine In Me.m_Lines
                If objLine IsNot Nothing Then
                    If colFirstLines.Contains(objLine.PrinterLineType) = False Then
                        colFirstLines.Add(objLine.PrinterLineType)
                    End If
                End If
            Next
        End If
        Dim lWidth As Single
        lWidth = 0
        For Each eType In colFirstLines
            Dim lColWidths() As Integer = {0}
            For Each objLine In Me.m_Lines
                If objLine IsNot Nothing Then
                    If objLine.HasAutoCalcedWidth = False Then
                        If objLine.PrinterLineType = eType Then
                            ' The width table grows to this row's last column. Widths are stored
                            ' as whole pixels after rounding the measured Single.
                            If lColWidths.Length < objLine.Cols + 1 Then
                                ReDim Preserve lColWidths(objLine.Cols)
                            End If
                            For lCntr = 0 To objLine.Cols
                                objData = objLine.ColData(lCntr)
                                If objData IsNot Nothing Then
                                    ' Each cell measured here needs CollInfo and its Font set. The
                                    ' text is measured in the control's face at that font's size
                                    ' and style.
                                    lWidth = GetCharWidth(objData.Text, objData.CollInfo.Font.Size, objData.CollInfo.Font.Style)
                                    If lColWidths(lCntr) < lWidth Then
                                        lColWidths(lCntr) = lWidth
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next
            Dim lLeft As Integer = 0
            Dim lGap As Integer = 3
            For Each objLine In Me.m_Lines
                If objLine IsNot Nothing Then
                    If objLine.HasAutoCalcedWidth = False Then
                        If objLine.PrinterLineType = eType Then
                            lLeft = 0

                            For lCntr = 0 To objLine.Cols
                                objData = objLine.ColData(lCntr)
                                If objData IsNot Nothing Then
                                    objData.CollInfo.Left = lLeft
                                    ' A full-width line gives all its width to column 1, which
                                    ' gets the view width minus the key column. Its other columns
                                    ' get Width 0, and DoDraw skips those.
                                    If eType = ReportViewLine.enumPrinterLineTypes.eFullWidthLine Then
                                        If lCntr = 1 Then
                                            objData.CollInfo.Width = Me.ViewWidth
                                        Else
                                            objData.CollInfo.Width = 0
                                        End If
                                    Else
                                        objData.CollInfo.Width = lColWidths(lCntr) + lGap
                                    End If
                                End If
                                ' Left advances even past empty cells, so columns line up across
                                ' all rows of the group. Example: with nothing in column 0 and
                                ' widest texts of 50 and 30 pixels in columns 1 and 2, column 1
                                ' gets Left 3 and Width 53, and column 2 gets Left 56 and Width
                                ' 33.
                                lLeft += lColWidths(lCntr) + lGap
                            Next
                            objLine.HasAutoCalcedWidth = True
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Appends a text row and returns its index. Each non-Nothing entry of arrText fills the next
    ''' column from 1; Nothing entries are skipped without using up a column, so {"A", Nothing, "B"}
    ''' puts B in column 2. A Nothing arrText makes a blank row with one empty cell. Font, size and
    ''' style apply to every cell, and FontColour replaces the column's colour.
    ''' </summary>
    Public Function AddLine(ByVal arrText() As String, ByVal szFont As String, ByVal iFontSize As Integer, ByVal eStyle As System.Drawing.FontStyle, ByVal FontColour As Color, ByVal ePrinterLineType As ReportViewLine.enumPrinterLineTypes, ByVal bIsJournalData As Boolean) As Long
        Dim lNewRow As Long
        Dim lCntr As Integer = 1

        ' A missing array is recreated with the empty slot 0, so the first row lands at index 1.
        If Me.m_Lines Is Nothing Then ReDim Me.m_Lines(0)
        lNewRow = Me.m_Lines.Length
        ReDim Preserve Me.m_Lines(lNewRow)
        Me.m_Lines(lNewRow) = New ReportViewLine

        If arrText Is Nothing Then
            ReDim arrText(0)
            arrText(0) = String.Empty
            Me.m_Lines(lNewRow).LineType = ReportViewLine.enumLineTypes.eBLANKLINE
            Me.m_Lines(lNewRow).PrinterLineType = ReportViewLine.enumPrinterLineTypes.eBlankLine
            Me.m_Lines(lNewRow).IsJournalData = bIsJournalData
        Else
            Me.m_Lines(lNewRow).LineType = ReportViewLine.enumLineTypes.eTEXT
            Me.m_Lines(lNewRow).PrinterLineType = ePrinterLineType
            Me.m_Lines(lNewRow).IsJournalData = bIsJournalData
        End If

        For Each szText As String In arrText
            If szText IsNot Nothing Then
                Dim objNewColInfo As ReportViewCol

                objNewColInfo = New ReportViewCol(DefaultTextColor)
                ' Column lCntr's definition is copied only when it exists. Otherwise the cell
                ' keeps the column info built just above.
                If Me.m_Colls IsNot Nothing AndAlso Me.m_Colls.Length - 1 >= lCntr Then
                    If Me.m_Colls(lCntr) IsNot Nothing Then
                        objNewColInfo.StringAlignment = Me.m_Colls(lCntr).StringAlignment
                        objNewColInfo.Font = Me.m_Colls(lCntr).Font
                        objNewColInfo.FontColour = Me.m_Colls(lCntr).FontColour
                        objNewColInfo.StringFormat = Me.m_Colls(lCntr).StringFormat
                        objNewColInfo.Left = Me.m_Colls(lCntr).Left
                        objNewColInfo.Width = Me.m_Colls(lCntr).Width
                    End If
                End If

                If iFontSize < 0 Then iFontSize = Me.Font.Size
                ' In Visual Basic a Nothing string compares equal to String.Empty, so both fall
                ' back to the control's font name.
                If szFont = String.Empty Then
                    szFont = Me.Font.Name
                End If
                Dim Len As Integer = szFont.Length
                Me.m_Lines(lNewRow).ColData(lCntr)
                Me.m_Lines(lNewRow).ColData(lCntr).CollInfo = objNewColInfo
                Me.m_Lines(lNewRow).ColData(lCntr).CollInfo.Font = cFonts.GetFont(szFont, iFontSize, eStyle)
                Me.m_Lines(lNewRow).ColData(lCntr).CollInfo.FontColour = FontColour
                Me.m_Lines(lNewRow).ColData(lCntr).Text = szText
                lCntr += 1
            End If
        Next

        Return lNewRow
    End Function

    ''' <summary>
    ''' Same as the first overload, except that each cell keeps the colour of its copied column
    ''' info, and IsJournalData is False in both branches.
    ''' </summary>
    Public Function AddLine(ByVal arrText() As String, ByVal szFont As String, ByVal iFontSize As Integer, ByVal eStyle As System.Drawing.FontStyle, ByVal ePrinterLineType As ReportViewLine.enumPrinterLineTypes) As Long
        Dim lNewRow As Long
        Dim lCntr As Integer = 1

        If Me.m_Lines Is Nothing Then ReDim Me.m_Lines(0)
        lNewRow = Me.m_Lines.Length
        ReDim Preserve Me.m_Lines(lNewRow)
        Me.m_Lines(lNewRow) = New ReportViewLine

        If arrText Is Nothing Then
            ReDim arrText(0)
            arrText(0) = String.Empty
            Me.m_Lines(lNewRow).LineType = ReportViewLine.enumLineTypes.eBLANKLINE
            Me.m_Lines(lNewRow).PrinterLineType = ReportViewLine.enumPrinterLineTypes.eBlankLine
            Me.m_Lines(lNewRow).IsJournalData = False
        Else
            Me.m_Lines(lNewRow).LineType = ReportViewLine.enumLineTypes.eTEXT
            Me.m_Lines(lNewRow).PrinterLineType = ePrinterLineType
            Me.m_Lines(lNewRow).IsJournalData = False
        End If

        For Each szText As String In arrText
            If szText IsNot Nothing Then
                Dim objNewColInfo As ReportViewCol

                objNewColInfo = New ReportViewCol(DefaultTextColor)

                If Me.m_Colls IsNot Nothing AndAlso Me.m_Colls.Length - 1 >= lCntr Then
                    If Me.m_Colls(lCntr) IsNot Nothing Then
                        objNewColInfo.StringAlignment = Me.m_Colls(lCntr).StringAlignment
                        objNewColInfo.Font = Me.m_Colls(lCntr).Font
                        objNewColInfo.FontColour = Me.m_Colls(lCntr).FontColour
                        objNewColInfo.StringFormat = Me.m_Colls(lCntr).StringFormat
                        objNewColInfo.Left = Me.m_Colls(lCntr).Left
                        objNewColInfo.Width = Me.m_Colls(lCntr).Width
                    End If
                End If

                If iFontSize < 0 Then iFontSize = Me.Font.Size
                If szFont = String.Empty Then
                    szFont = Me.Font.Name
                End If
                Dim Len As Integer = szFont.Length
                Me.m_Lines(lNewRow).ColData(lCntr)
                Me.m_Lines(lNewRow).ColData(lCntr).CollInfo = objNewColInfo
                Me.m_Lines(lNewRow).ColData(lCntr).CollInfo.Font = cFonts.GetFont(szFont, iFontSize, eStyle)
                Me.m_Lines(lNewRow).ColData(lCntr).CollInfo.FontColour = objNewColInfo.FontColour
                Me.m_Lines(lNewRow).ColData(lCntr).Text = szText
                lCntr += 1
            End If
        Next

        Return lNewRow
    End Function

    ''' <summary>
    ''' Like the first overload, plus per-cell alignment. arrAlignMent(0) goes to column 1,
    ''' arrAlignMent(1) to column 2, and so on, counted over filled columns only.
    ''' </summary>
    Public Function AddLine(ByVal arrText() As String, ByVal arrAlignMent() As StringAlignment, ByVal szFont As String, ByVal iFontSize As Integer, ByVal eStyle As System.Drawing.FontStyle, ByVal FontColour As Color, ByVal ePrinterLineType As ReportViewLine.enumPrinterLineTypes, ByVal bIsJournalData As Boolean) As Long
        Dim lNewRow As Long
        Dim lCntr As Integer = 1


        If Me.m_Lines Is Nothing Then ReDim Me.m_Lines(0)
        lNewRow = Me.m_Lines.Length
        ReDim Preserve Me.m_Lines(lNewRow)
        Me.m_Lines(lNewRow) = New ReportViewLine

        If arrText Is Nothing Then
            ReDim arrText(0)
            arrText(0) = String.Empty
            Me.m_Lines(lNewRow).LineType = ReportViewLine.enumLineTypes.eBLANKLINE
            Me.m_Lines(lNewRow).PrinterLineType = ReportViewLine.enumPrinterLineTypes.eBlankLine
            Me.m_Lines(lNewRow).IsJournalData = bIsJournalData
        Else
            Me.m_Lines(lNewRow).LineType = ReportViewLine.enumLineTypes.eTEXT
            Me.m_Lines(lNewRow).PrinterLineType = ePrinterLineType
            Me.m_Lines(lNewRow).IsJournalData = bIsJournalData
        End If

        For Each szText As String In arrText
            If szText IsNot Nothing Then
                Dim objNewColInfo As ReportViewCol

                objNewColInfo = New ReportViewCol(DefaultTextColor)

                If Me.m_Colls IsNot Nothing AndAlso Me.m_Colls.Length - 1 >= lCntr Then
                    If Me.m_Colls(lCntr) IsNot Nothing Then
                        objNewColInfo.StringAlignment = Me.m_Colls(lCntr).StringAlignment
                        objNewColInfo.Font = Me.m_Colls(lCntr).Font
                        objNewColInfo.FontColour = Me.m_Colls(lCntr).FontColour
                        objNewColInfo.StringFormat = Me.m_Colls(lCntr).StringFormat
                        objNewColInfo.Left = Me.m_Colls(lCntr).Left
                        objNewColInfo.Width = Me.m_Colls(lCntr).Width
                    End If
                End If
                ' If the alignment array is shorter than the text array, the remaining columns
                ' keep the alignment of their column definition. The index error is caught and
                ' ignored.
                If arrAlignMent IsNot Nothing Then
                    Try
                        objNewColInfo.StringAlignment = arrAlignMent(lCntr - 1)
                    Catch ex As Exception

                    End Try
                End If

                If iFontSize < 0 Then iFontSize = Me.Font.Size
                If szFont = String.Empty Then
                    szFont = Me.Font.Name
                End If
                Dim Len As Integer = szFont.Length
                Me.m_Lines(lNewRow).ColData(lCntr)
                Me.m_Lines(lNewRow).ColData(lCntr).CollInfo = objNewColInfo
                Me.m_Lines(lNewRow).ColData(lCntr).CollInfo.Font = cFonts.GetFont(szFont, iFontSize, eStyle)
                Me.m_Lines(lNewRow).ColData(lCntr).CollInfo.FontColour = FontColour
                Me.m_Lines(lNewRow).ColData(lCntr).Text = szText
                lCntr += 1
            End If
        Next

        Return lNewRow

    End Function

    ''' <summary>
    ''' Shorthand for the currency overload, with an empty override symbol.
    ''' </summary>
    Public Function AddLine(ByVal arrText() As String, ByVal ePrinterLineType As ReportViewLine.enumPrinterLineTypes) As Long

        Return AddLine(arrText, ePrinterLineType, String.Empty)
    End Function

    Private m_objDefaultTextColor As Color = Color.Black

    ''' <summary>
    ''' Colour given to new cell info, and used for cells whose colour is the all-zero value.
    ''' Setting that all-zero value stores Black instead, so GetFontColour cannot hand the all-zero
    ''' colour back through this property.
    ''' </summary>
    Public Property DefaultTextColor() As Color
        Get
            Return m_objDefaultTextColor
        End Get
        Set(ByVal value As Color)
            If value.A = 0 AndAlso value.R = 0 AndAlso value.B = 0 AndAlso value.G = 0 Then
                m_objDefaultTextColor = Color.Black
            Else
                m_objDefaultTextColor = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Appends a text row whose cells take font, colour and placement from the column definitions
    ''' alone. Unlike the other overloads, every element uses up a column, Nothing included, and a
    ''' Nothing element leaves that cell's Text unset. With arrText Nothing, a blank row gets one
    ''' empty string per defined column. The override symbol is stored on the row; this class does
    ''' not read it.
    ''' </summary>
    Public Function AddLine(ByVal arrText() As String, ByVal ePrinterLineType As ReportViewLine.enumPrinterLineTypes, ByVal szOverrideCurrencySymbol As String) As Long
        Dim lNewRow As Long
        Dim lCntr As Integer = 1
        If Me.m_Lines Is Nothing Then ReDim Me.m_Lines(0)
        lNewRow = Me.m_Lines.Length
        ReDim Preserve Me.m_Lines(lNewRow)
        Me.m_Lines(lNewRow) = New ReportViewLine

        Dim lCols As Integer = 0
        If arrText IsNot Nothing Then lCols = arrText.Length
        ' Without column definitions, m_Colls is created with one empty slot per text plus slot 0.
        ' None of those slots is filled here, so the cells get the default column info.
        If Me.m_Colls Is Nothing Then ReDim Me.m_Colls(lCols)

        If arrText Is Nothing Then
            ' Slot 0 stays Nothing but is still iterated. These entries therefore fill columns 1
            ' to m_Colls.Length, and column 1 gets no Text.
            ReDim arrText(Me.m_Colls.Length - 1)
            For lCntr = 1 To Me.m_Colls.Length - 1
                arrText(lCntr) = ""
            Next
            Me.m_Lines(lNewRow).LineType = ReportViewLine.enumLineTypes.eBLANKLINE
            Me.m_Lines(lNewRow).PrinterLineType = ReportViewLine.enumPrinterLineTypes.eBlankLine
        Else
            Me.m_Lines(lNewRow).LineType = ReportViewLine.enumLineTypes.eTEXT
            Me.m_Lines(lNewRow).PrinterLineType = ePrinterLineType
        End If
        Me.m_Lines(lNewRow).OverrideCurrencySymbol = szOverrideCurrencySymbol

        lCntr = 1
        For Each szText As String In arrText
            Dim objNewColInfo As New ReportViewCol(DefaultTextColor)

            If Me.m_Colls IsNot Nothing AndAlso Me.m_Colls.Length - 1 >= lCntr Then
                If Me.m_Colls(lCntr) IsNot Nothing Then
                    objNewColInfo.StringAlignment = Me.m_Colls(lCntr).StringAlignment
                    objNewColInfo.Font = Me.m_Colls(lCntr).Font
                    objNewColInfo.FontColour = Me.m_Colls(lCntr).FontColour
                    objNewColInfo.StringFormat = Me.m_Colls(lCntr).StringFormat
                    objNewColInfo.Left = Me.m_Colls(lCntr).Left
                    objNewColInfo.Width = Me.m_Colls(lCntr).Width
                End If
            End If

            Dim objColData As ReportViewColData = Me.m_Lines(lNewRow).ColData(lCntr)
            objColData.CollInfo = objNewColInfo
            If szText IsNot Nothing Then
                objColData.Text = szText
            End If

            lCntr += 1
        Next
        Return lNewRow
    End Function
    ''' <summary>
    ''' Count of heading rows, excluding slot 0.
    ''' </summary>
    ReadOnly Property HeadingLines() As Integer
        Get
            If Me.m_Headings Is Nothing Then
                Return 0
            Else
                Return Me.m_Headings.Length - 1
            End If
        End Get
    End Property
    ReadOnly Property DetailLines() As Integer
        Get
            If Me.m_Lines Is Nothing Then
                Return 0
            Else
                Return Me.m_Lines.Length - 1
            End If
        End Get
    End Property
    ''' <summary>
    ''' Drops all column definitions. Rows already added keep their own copies.
    ''' </summary>
    Public Sub ClearCols()
        If Me.m_Colls IsNot Nothing Then
            Array.Clear(Me.m_Colls, 0, Me.m_Colls.Length)
            Me.m_Colls = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Removes headings, rows and column definitions. Afterwards AddUnderLine needs an AddLine or
    ''' AddImage call first, to recreate m_Lines.
    ''' </summary>
    Public Sub ClearReport()
        If Me.m_Headings IsNot Nothing Then
            Array.Clear(Me.m_Headings, 0, Me.m_Headings.Length)
            Me.m_Headings = Nothing
        End If
        If Me.m_Lines IsNot Nothing Then
            Array.Clear(Me.m_Lines, 0, Me.m_Lines.Length)
            Me.m_Lines = Nothing
        End If
        Me.ClearCols()
    End Sub

    ''' <summary>
    ''' Appends a heading row holding arrText in column 1 only, drawn bold, 12-point and red in
    ''' szFontName whatever the column definition says. Placement and width still come from column
    ''' 1's definition, and DoDraw draws the heading only if that width is above 0.
    ''' </summary>
    Public Sub AddHeading(ByVal arrText As String, ByVal szFontName As String)
        Dim lNewRow As Long
        Dim lCntr As Integer = 1

        If Me.m_Headings Is Nothing Then ReDim Me.m_Headings(0)
        lNewRow = Me.m_Headings.Length
        ReDim Preserve Me.m_Headings(lNewRow)
        Me.m_Headings(lNewRow) = New ReportViewLine
        Me.m_Headings(lNewRow).LineType = ReportViewLine.enumLineTypes.eTEXT
        Me.m_Headings(lNewRow).PrinterLineType = ReportViewLine.enumPrinterLineTypes.eReportHeader

        Dim objNewColInfo As ReportViewCol

        objNewColInfo = New ReportViewCol(DefaultTextColor)

        If Me.m_Colls IsNot Nothing AndAlso Me.m_Colls.Length - 1 >= lCntr Then
            If Me.m_Colls(lCntr) IsNot Nothing Then
                objNewColInfo.StringAlignment = Me.m_Colls(lCntr).StringAlignment
                objNewColInfo.Font = Me.m_Colls(lCntr).Font
                objNewColInfo.FontColour = Me.m_Colls(lCntr).FontColour
                objNewColInfo.StringFormat = Me.m_Colls(lCntr).StringFormat
                objNewColInfo.Left = Me.m_Colls(lCntr).Left
                objNewColInfo.Width = Me.m_Colls(lCntr).Width
            End If
        End If

        Dim objColData As ReportViewColData = Me.m_Headings(lNewRow).ColData(lCntr)
        objNewColInfo.Font = cFonts.GetFont(szFontName, 12, FontStyle.Bold)
        objNewColInfo.FontColour = Color.Red
        objColData.CollInfo = objNewColInfo
        objColData.Text = arrText

        lCntr += 1
    End Sub
    Dim m_bMouseDown As Boolean = False
    ''' <summary>
    ''' Handles a press. It stops any fling, resets the drag state, then either acts on a scroll key
    ''' under the pointer or, outside the keys, arms drag scrolling and, in block-select mode,
    ''' selects rows. The GoTo skips the remaining key checks once a key has been handled.
    ''' </summary>
    Private Sub ReportViewer_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        Dim iLine As Integer

        Dim bDefaultHandled As Boolean
        Dim bHandled As Boolean
        Dim szLine As String

        If Me.m_ScrollTimer IsNot Nothing Then
            Me.m_ScrollTimer.Enabled = False
        End If

        ' An m_iLastY of 0 and a 1900 time tell MouseMove that no move is recorded yet, so the
        ' first move neither scrolls nor measures a time gap. m_iIndex 0 makes the next move
        ' overwrite the window of recorded moves.
        Me.m_objMouseScroll.m_bMouseUP = False
        Me.m_objMouseScroll.m_iLastY = Nothing
        Me.m_objMouseScroll.m_iIndex = Nothing
        Me.m_objMouseScroll.m_dtLastTime = New Date(1900, 1, 1)
        RaiseEvent OnScroll(Me, EventArgs.Empty)
        '// Has a key been pressed? Scroll up/down etc
        If m_bShowScrollKeys Then
            With Me
                Dim KeyRec As CustomJournalKey
                ' Keys are checked by the names "1" to Count, so a key stored under any other name
                ' is drawn but never hit.
                Dim lcr As Integer = Me.m_CollKeys.Count
                For iLine = 1 To lcr
                    szLine = iLine
                    If Me.m_CollKeys.ContainsKey(szLine) Then
                        KeyRec = Me.m_CollKeys(szLine)
                        ' Edges are excluded: a point exactly on a key's border is not a hit.
                        If e.X > KeyRec.ixPos And e.X < (KeyRec.ixPos + KeyRec.iWidth) And e.Y > KeyRec.iyPos And e.Y < (KeyRec.iyPos + KeyRec.iHeight) Then
                            m_iCurrCol = iLine
                            bDefaultHandled = True
                            KeyRec.fsState = CustomControl.Theme.States.MouseDown
                            m_bMouseDown = True
                            m_objRepeatKey = KeyRec
                            bHandled = True
                            ' Scroll keys, and page keys outside event mode, act once immediately;
                            ' m_RepeatTimer then repeats the action after 500 ms while the button
                            ' is held.
                            Select Case m_objRepeatKey.eKeyType
                                Case CustomJournalKey.enumButtonType.eScrollDown
                                    ScrollDOWN()
                                    m_RepeatTimer.Interval = 500
                                    m_RepeatTimer.Enabled = True
                                Case CustomJournalKey.enumButtonType.eScrollUp
                                    ScrollUP()
                                    m_RepeatTimer.Interval = 500
                                    m_RepeatTimer.Enabled = True
                                Case CustomJournalKey.enumButtonType.ePageUP
                                    ' The event path does not start the repeat timer, so the page
                                    ' event fires once per press.
                                    If Me.m_bPageKeysTriggerEvents Then
                                        RaiseEvent OnPageUpPressed(Me, EventArgs.Empty)
                                        GoTo EndFunct
                                    Else
                                        PageUP()
                                        m_RepeatTimer.Interval = 500
                                        m_RepeatTimer.Enabled = True
                                    End If
                                Case CustomJournalKey.enumButtonType.ePageDown
                                    If Me.m_bPageKeysTriggerEvents Then
                                        RaiseEvent OnPageDownPressed(Me, EventArgs.Empty)
                                        GoTo EndFunct
                                    Else
                                        PageDOWN()
                                        m_RepeatTimer.Interval = 500
                                        m_RepeatTimer.Enabled = True
                                    End If
                            End Select
                            GoTo EndFunct
                        End If
                    End If
                Next
            End With
        End If
EndFunct:

        ' A press outside the keys also arms drag scrolling through m_bMouseDown.
        If bDefaultHandled = False Then
            m_bMouseDown = True
            m_szCurrentSelectedKey = String.Empty
            '// Last Scroll?
            If Me.m_bBlockSelectMode AndAlso Me.m_Lines IsNot Nothing Then
                Dim objLine As ReportViewLine
                ' Only rows from the current start are tested, against the Y1/Y2 spans DoDraw
                ' recorded on the last paint, with Y1 inclusive and Y2 exclusive. The first span
                ' containing e.Y supplies the key.
                Dim row As Long = m_lStartRow

                Dim ct As Long
                Dim LastLine As Int32 = m_Lines.Length() - 1
                For ct = row To LastLine
                    Dim count = m_Lines(ct).Cols
                    If e.Y >= m_Lines(ct).Y1 And e.Y < m_Lines(ct).Y2 Then

                        m_szCurrentSelectedKey = m_Lines(ct).ItemData
                        Exit For
                    End If
                Next

                ' Selection is rebuilt from scratch. Every row is cleared, then each row whose
                ' ItemData equals the clicked key is marked, so rows sharing a key light up as one
                ' block. An empty key selects nothing.
                For Each objLine In Me.m_Lines
                    If objLine IsNot Nothing Then
                        objLine.Selected = False
                        If objLine.ItemData = m_szCurrentSelectedKey AndAlso m_szCurrentSelectedKey <> "" Then
                            objLine.Selected = True
                        End If
                    End If
                Next
                bHandled = True
            End If
        End If
        If bHandled Then
            Me.SafeInvalidate()
        End If

    End Sub

    ''' <summary>
    ''' Returns the row object at lRow itself, or Nothing when no rows exist. lRow must lie within
    ''' m_Lines.
    ''' </summary>
    Public Function GetLineType(ByVal lRow As Integer) As ReportViewLine
        Dim objALine As ReportViewLine
        If Me.m_Lines IsNot Nothing Then
            objALine = Me.m_Lines(lRow)
        Else
            objALine = Nothing
        End If
        Return objALine
    End Function

    ''' <summary>
    ''' Replaces the image of one existing cell. Out-of-range rows or columns, missing cells and
    ''' cells with zero width are ignored.
    ''' </summary>
    Public Sub SetImage(ByVal lRow As Integer, ByVal iCol As Integer, ByVal objImage As Image)
        If Me.m_Lines Is Nothing Then Return

        If Me.m_Lines.Length <= lRow Then Return
        If Me.m_Lines(lRow) Is Nothing Then Return
        If Me.m_Lines(lRow).Cols < iCol Then Return

        Dim objData As ReportViewColData = Me.m_Lines(lRow).ColData(iCol)
        If objData Is Nothing Then Return

        If objData.CollInfo.Width <= 0 Then Return

        Me.m_Lines(lRow).ColData(iCol).Image = objImage
    End Sub

    ''' <summary>
    ''' Returns copies of row lRow's visible cells (Width above 0), with the cell for column c at
    ''' index c - 1. Hidden columns before the last visible one leave Nothing entries, and a row
    ''' with no visible cells returns Nothing. The copies carry text, alignment, Left, Width and
    ''' Font, but not colour or image.
    ''' </summary>
    Public Function GetDetails(ByVal lRow As Integer) As ReportViewColData()
        Dim objData() As ReportViewColData = Nothing

        If Me.m_Lines IsNot Nothing Then
            Dim iLastCol As Integer
            Dim lCntr As Integer
            Dim objCol As ReportViewCol

            If Me.m_Lines(lRow) Is Nothing Then
                iLastCol = 0
            Else
                iLastCol = Me.m_Lines(lRow).Cols
            End If

            For lCntr = 1 To iLastCol
                Dim objColData As ReportViewColData = Me.m_Lines(lRow).ColData(lCntr)
                objCol = If(objColData Is Nothing, Nothing, objColData.CollInfo)
                If objCol IsNot Nothing AndAlso objCol.Width > 0 Then
                    If objData Is Nothing Then
                        ReDim objData(lCntr - 1)
                    End If
                    ' The array grows to the current column each time. For example, visible
                    ' columns 1 and 3 give a three-entry array whose index 1 is Nothing.
                    ReDim Preserve objData(lCntr - 1)
                    objData(lCntr - 1) = New ReportViewColData
                    objData(lCntr - 1).Text = objColData.Text
                    objData(lCntr - 1).CollInfo = New ReportViewCol(DefaultTextColor)
                    objData(lCntr - 1).CollInfo.StringAlignment = objCol.StringAlignment
                    objData(lCntr - 1).CollInfo.Left = objCol.Left
                    objData(lCntr - 1).CollInfo.Width = objCol.Width
                    objData(lCntr - 1).CollInfo.Font = objCol.Font
                End If
            Next
        End If
        If objData Is Nothing Then
            System.Threading.Thread.Sleep(0)
        End If
        Return objData
    End Function

    ''' <summary>
    ''' Heading counterpart of GetDetails, with the same copying rules applied to m_Headings.
    ''' </summary>
    Public Function GetHeadings(ByVal lRow As Integer) As ReportViewColData()
        Dim objData() As ReportViewColData = Nothing

        If Me.m_Headings IsNot Nothing Then
            Dim iLastCol As Integer
            Dim lCntr As Integer
            Dim objCol As ReportViewCol

            If Me.m_Headings(lRow) Is Nothing Then
                iLastCol = 0
            Else
                iLastCol = Me.m_Headings(lRow).Cols
            End If

            For lCntr = 1 To iLastCol
                Dim objColData As ReportViewColData = Me.m_Headings(lRow).ColData(lCntr)
                objCol = objColData.CollInfo
                If objCol.Width > 0 Then
                    If objData Is Nothing Then
                        ReDim objData(lCntr - 1)
                    End If
                    ReDim Preserve objData(lCntr - 1)
                    objData(lCntr - 1) = New ReportViewColData
                    objData(lCntr - 1).Text = objColData.Text
                    objData(lCntr - 1).CollInfo = New ReportViewCol(DefaultTextColor)
                    objData(lCntr - 1).CollInfo.StringAlignment = objCol.StringAlignment
                    objData(lCntr - 1).CollInfo.Left = objCol.Left
                    objData(lCntr - 1).CollInfo.Width = objCol.Width
                    objData(lCntr - 1).CollInfo.Font = objCol.Font
                End If
            Next
        End If
        Return objData
    End Function

    ''' <summary>
    ''' Draws objImage centred in objDrawRect. An image larger than the rectangle minus 6 pixels in
    ''' either direction is shrunk by the smaller of the two fit ratios, which keeps its aspect
    ''' ratio. A smaller image keeps its own size.
    ''' </summary>
    Private Sub DrawImage(ByVal e As System.Drawing.Graphics, ByVal objImage As Image, ByVal objDrawRect As RectangleF)
        Dim iResImageWidth As Integer = 0
        Dim iResImageHeight As Integer = 0
        Dim iAreaWidth As Integer
        Dim iAreaHeight As Integer
        Dim iTempResImageWidth As Integer
        Dim iTempResImageHeight As Integer

        iAreaWidth = objDrawRect.Width - 6
        iAreaHeight = objDrawRect.Height - 6

        Try
            iResImageWidth = objImage.Width
        Catch ex As Exception
            iResImageWidth = 0
        End Try
        Try
            iResImageHeight = objImage.Height
        Catch ex As Exception
            iResImageHeight = 0
        End Try

        If iResImageWidth > 0 And iResImageHeight > 0 Then
            Dim ImageTop As Integer
            Dim ImageLeft As Integer
            If iResImageHeight > iAreaHeight Or iResImageWidth > iAreaWidth Then
                '// Scale together...
                Dim iNewHeight As Integer = 0
                Dim iNewWidth As Integer = 0

                iTempResImageWidth = iAreaWidth
                iTempResImageHeight = iAreaHeight

                ' Here iNewHeight holds the image width and iNewWidth its height, so lScaleA is
                ' the width ratio and lScaleB the height ratio.
                Try
                    iNewHeight = objImage.Width
                Catch ex As Exception
                    iNewHeight = 0
                End Try
                Try
                    iNewWidth = objImage.Height
                Catch ex As Exception
                    iNewWidth = 0
                End Try

                If iNewHeight > 0 And iNewWidth > 0 Then
                    Dim lScaleA As Double = iTempResImageWidth / iNewHeight
                    Dim lScaleB As Double = iTempResImageHeight / iNewWidth
                    ' Example: a 200x100 image in a 100x50 rectangle has an area of 94x44. The
                    ' ratios are 0.47 and 0.44, so 0.44 wins and the image is drawn at 88x44, 6
                    ' pixels from the left and 3 from the top.
                    If lScaleA < lScaleB Then
                        iResImageWidth = iNewHeight * lScaleA
                        iResImageHeight = iNewWidth * lScaleA
                    Else
                        iResImageWidth = iNewHeight * lScaleB
                        iResImageHeight = iNewWidth * lScaleB
                    End If
                End If
            End If

            ImageTop = objDrawRect.Height / 2 - iResImageHeight / 2
            ImageLeft = objDrawRect.Width / 2 - iResImageWidth / 2

            modColorFunctions.DrawImage(objImage, New Rectangle(objDrawRect.Left + ImageLeft, objDrawRect.Top + ImageTop, iResImageWidth, iResImageHeight), e, True)
        End If
    End Sub

    ''' <summary>
    ''' Maps the all-zero colour, which AddImage stores and a default Color value has, to
    ''' DefaultTextColor. Any other colour passes through unchanged, transparent ones included.
    ''' </summary>
    Private Function GetFontColour(ByVal objColour As Color) As Color
        Dim objColor As Color
        If objColour.A = 0 AndAlso objColour.R = 0 AndAlso objColour.G = 0 AndAlso objColour.B = 0 Then
            objColor = DefaultTextColor
        Else
            objColor = objColour
        End If
        Return objColor
    End Function

    ''' <summary>
    ''' Paints the whole control onto g: background, scroll keys, headings, then detail rows from
    ''' m_lStartRow until the control's height is passed. Along the way it caches each row's
    ''' measured height and width and stores each painted row's top and bottom in Y1/Y2 for click
    ''' tests. It also recounts m_lLinesInView, which the scroll methods use on their next call.
    ''' </summary>
    Private Sub DoDraw(g As Graphics)
        Dim rect As RectangleF
        Dim iColumn As Integer
        Dim objKey As CustomJournalKey

        Dim objEntry As DictionaryEntry
        Dim objEnumerator As IDictionaryEnumerator
        ' With the report hidden, only the background and keys are painted, and Y1/Y2 and
        ' m_lLinesInView keep their previous values.
        If Me.m_bReportVisible = False Then
            g.Clear(Me.BackColor)
            If Me.m_bShowScrollKeys Then
                objEnumerator = Me.m_CollKeys.GetEnumerator
                While objEnumerator.MoveNext()
                    objEntry = objEnumerator.Current
                    objKey = objEntry.Value
                    If objKey IsNot Nothing Then
                        DrawKey(objKey, g, Me.m_eButtonTheme)
                    End If
                End While
            End If
            Exit Sub
        End If

        If Me.m_lStartRow > 0 Then
            Dim lPrintRowCntr As Long
            Dim lMaxCols As Integer
            Dim lPos As Long

            g.Clear(Me.BackColor)

            '////////////////////
            '// Redraw full screen
            '////////////////////

            If Me.m_bShowScrollKeys Then
                Dim objKeyImage As CustomJournalKey
                Dim objKeyEntry As DictionaryEntry
                Dim objKeyEnumerator As IDictionaryEnumerator

                objKeyEnumerator = Me.m_CollKeys.GetEnumerator
                While objKeyEnumerator.MoveNext()
                    objKeyEntry = objKeyEnumerator.Current
                    objKeyImage = objKeyEntry.Value
                    If objKeyImage IsNot Nothing Then
                        DrawKey(objKeyImage, g, Me.m_eButtonTheme)
                    End If
                End While
            End If

            ' m_lLinesInView counts the detail rows drawn whole, or 1 when the first one already
            ' crosses the bottom edge. ScrollDOWN and PageDOWN step and clamp with it.
            Me.m_lLinesInView = 0
            lPos = 0

            If Me.m_Headings IsNot Nothing Then
                ' Headings are painted from the top on every paint, and each one advances lPos by
                ' its tallest measured cell.
                For lPrintRowCntr = 1 To Me.m_Headings.Length - 1
                    Dim iLastCol As Integer = 0
                    If m_Headings(lPrintRowCntr) Is Nothing Then
                        iLastCol = 0
                    Else
                        iLastCol = Me.m_Headings(lPrintRowCntr).Cols
                    End If
                    Dim lRowHeight As Single = 0

                    For iColumn = 1 To iLastCol
                        Dim objData As ReportViewColData = m_Headings(lPrintRowCntr).ColData(iColumn)
                        Dim objInfo As ReportViewCol = objData.CollInfo
                        If objInfo.Width > 0 Then
                            Dim szText As String = objData.Text

                            Dim sz As SizeF = g.MeasureString(szText, objInfo.Font)
                            If sz.Height > lRowHeight Then
                                lRowHeight = sz.Height
                            End If

                            rect.X = objInfo.Left
                            rect.Y = lPos
                            rect.Width = objInfo.Width
                            ' rect.Height is the tallest cell measured so far in this heading row,
                            ' so a cell drawn before a taller one gets the shorter height.
                            rect.Height = lRowHeight

                            Dim tmpFontColour As Color = Me.GetFontColour(objInfo.FontColour)

                            Dim objBrush = New SolidBrush(tmpFontColour)
                            Dim objStringFormat As New StringFormat
                            objStringFormat.FormatFlags = objInfo.StringFormat
                            objStringFormat.Alignment = objInfo.StringAlignment
                            g.DrawString(szText, objInfo.Font, objBrush, rect, objStringFormat)
                            objStringFormat.Dispose()
                            objStringFormat = Nothing
                            objBrush.Dispose()
                        End If
                    Next
                    ' Heading rows are drawn above the detail rows on every paint and do not
                    ' scroll, so they do not count toward m_lLinesInView.
                    lPos += lRowHeight
                    ' Height, not ClientSize, decides when painting stops. A row that only partly
                    ' fits is still drawn before the loop ends.
                    If lPos > Me.Height Then Exit For

                Next
            End If

            If Me.m_Lines IsNot Nothing Then
                ' Detail rows are drawn from m_lStartRow at the running position lPos, below any
                ' headings.
                For lPrintRowCntr = Me.m_lStartRow To Me.m_Lines.Length - 1
                    lMaxCols = Me.m_Lines(lPrintRowCntr).Cols

                    '// Calc the max height for the row...
                    If Me.m_Lines(lPrintRowCntr).MaxRowHeight = -1 Then
                        ' A MaxRowHeight of -1 marks an unmeasured row. The measured height is
                        ' cached, so a later change to a row's text or font does not change its
                        ' height.
                        Dim lRowHeight As Single = 0
                        Dim lRowWidth As Single = 0
                        Dim szText As String
                        For iColumn = 1 To lMaxCols
                            Dim objData As ReportViewColData = Me.m_Lines(lPrintRowCntr).ColData(iColumn)
                            ' An image line has only its own column; the columns before it stay
                            ' empty and are skipped like cells without column info.
                            Dim objInfo As ReportViewCol = If(objData Is Nothing, Nothing, objData.CollInfo)
                            If objInfo IsNot Nothing Then
                                If Me.m_Lines(lPrintRowCntr).LineType = ReportViewLine.enumLineTypes.eIMAGE Then
                                    If objData.Image IsNot Nothing Then
                                        ' An image row is as tall as its image bounds plus 4
                                        ' pixels; for example, 32-pixel bounds give a 36-pixel
                                        ' row.
                                        If lRowHeight < (objData.CollInfo.ImageBounds.Height + 4) Then
                                            lRowHeight = objData.CollInfo.ImageBounds.Height + 4
                                        End If
                                    End If
                                Else
                                    ' Empty or missing text is measured as "X", so blank cells
                                    ' still give the row the height of one text line.
                                    szText = objData.Text
                                    If szText Is Nothing Then
                                        szText = "X"
                                    ElseIf szText.Length = 0 Then
                                        szText = "X"
                                    End If
                                    If objInfo.Width > 0 Then
                                        Dim sz As SizeF = g.MeasureString(szText, objInfo.Font)
                                        If sz.Height > lRowHeight Then
                                            lRowHeight = sz.Height
                                        End If
                                    End If
                                End If
                                lRowWidth += objInfo.Width
                            End If
                        Next

                        ' MaxRowWidth is the sum of the column widths and sets the width of the
                        ' selection highlight below.
                        Me.m_Lines(lPrintRowCntr).MaxRowHeight = lRowHeight
                        Me.m_Lines(lPrintRowCntr).MaxRowWidth = lRowWidth
                    End If

                    ' A selected row gets a pale yellow fill behind its cells, from x 0 across
                    ' MaxRowWidth.
                    If Me.m_Lines(lPrintRowCntr).Selected Then
                        Dim objBackFill As New SolidBrush(Color.FromArgb(252, 254, 150))
                        g.FillRectangle(objBackFill, 0, lPos, Me.m_Lines(lPrintRowCntr).MaxRowWidth, Me.m_Lines(lPrintRowCntr).MaxRowHeight)
                        objBackFill.Dispose()
                    End If

                    '////////////////////
                    '// Actual Print
                    '////////////////////
                    Select Case Me.m_Lines(lPrintRowCntr).LineType

                        Case (ReportViewLine.enumLineTypes.eTEXT)
                            Dim objData As ReportViewColData = Nothing
                            Dim objInfo As ReportViewCol = Nothing
                            For iColumn = 1 To lMaxCols
                                objData = Me.m_Lines(lPrintRowCntr).ColData(iColumn)
                                objInfo = objData.CollInfo
                                If objInfo.Width > 0 Then
                                    If objData.Text IsNot Nothing Then

                                        ' A cell with Left below 1 is moved to 1, and the change
                                        ' is written back to the cell's column info.
                                        If objInfo.Left < 1 Then
                                            objInfo.Left = 1
                                        End If
                                        rect.X = objInfo.Left
                                        rect.Y = lPos
                                        rect.Width = objInfo.Width
                                        rect.Height = Me.m_Lines(lPrintRowCntr).MaxRowHeight - 3
                                        Dim tmpFontColour As Color = Me.GetFontColour(objInfo.FontColour)

                                        Dim objBrush = New SolidBrush(tmpFontColour)
                                        Dim objStringFormat As New StringFormat
                                        objStringFormat.FormatFlags = objInfo.StringFormat
                                        objStringFormat.Alignment = objInfo.StringAlignment
                                        g.DrawString(objData.Text, objInfo.Font, objBrush, rect, objStringFormat)
                                        objStringFormat.Dispose()
                                        objStringFormat = Nothing
                                        objBrush.Dispose()
                                    End If
                                    ' An image set on a text cell through SetImage is drawn by
                                    ' DrawImage, scaled into the same rectangle, on top of any
                                    ' text.
                                    If objData.Image IsNot Nothing Then

                                        If objInfo.Left < 1 Then
                                            objInfo.Left = 1
                                        End If
                                        rect.X = objInfo.Left
                                        rect.Y = lPos
                                        rect.Width = objInfo.Width
                                        rect.Height = Me.m_Lines(lPrintRowCntr).MaxRowHeight - 3
                                        DrawImage(g, objData.Image, rect)
                                    End If
                                End If
                            Next
                        Case (ReportViewLine.enumLineTypes.eLINE)
                            Dim objData As ReportViewColData = Nothing
                            Dim objInfo As ReportViewCol = Nothing
                            For iColumn = 1 To lMaxCols
                                objData = Me.m_Lines(lPrintRowCntr).ColData(iColumn)
                                objInfo = objData.CollInfo
                                If objInfo.Width > 0 Then
                                    ' Underline rows store their flag as text. The rule spans the
                                    ' column's width at half the row height; a 15-pixel row puts
                                    ' it 8 pixels down, because 7.5 rounds to even.
                                    If objData.Text = "True" Then
                                        Dim iHeight As Integer
                                        iHeight = Me.m_Lines(lPrintRowCntr).MaxRowHeight / 2
                                        Dim objColor As Color = Me.GetFontColour(objData.CollInfo.FontColour)
                                        Dim objPen As New Pen(objColor)
                                        g.DrawLine(objPen, objInfo.Left, lPos + iHeight, objInfo.Left + objInfo.Width, lPos + iHeight)
                                        objPen.Dispose()
                                    End If
                                End If
                            Next


                        ' Blank rows draw nothing and only take up their measured height.
                        Case (ReportViewLine.enumLineTypes.eBLANKLINE)
                            Dim objData As ReportViewColData = Nothing
                            Dim objInfo As ReportViewCol = Nothing

                            objData = Me.m_Lines(lPrintRowCntr).ColData(1)
                            objInfo = objData.CollInfo

                        Case (ReportViewLine.enumLineTypes.eIMAGE)
                            Dim objData As ReportViewColData = Nothing
                            Dim objInfo As ReportViewCol = Nothing
                            For iColumn = 1 To lMaxCols
                                objData = Me.m_Lines(lPrintRowCntr).ColData(iColumn)
                                objInfo = If(objData Is Nothing, Nothing, objData.CollInfo)
                                If objInfo IsNot Nothing AndAlso objInfo.Width > 0 Then
                                    If objData.Image IsNot Nothing Then

                                        If objInfo.Left < 1 Then
                                            objInfo.Left = 1
                                        End If
                                        rect.X = objInfo.Left
                                        rect.Y = lPos
                                        rect.Width = objInfo.Width
                                        ' The image is drawn at exactly the ImageBounds size,
                                        ' centred in the column and row whatever its own pixel
                                        ' size, with the whole source image scaled into that box.
                                        rect.Height = Me.m_Lines(lPrintRowCntr).MaxRowHeight

                                        '//Center Image
                                        Dim iDrawTop As Integer = (rect.Height - objInfo.ImageBounds.Height) / 2
                                        Dim iDrawLeft As Integer = (rect.Width - objInfo.ImageBounds.Width) / 2
                                        Dim objDest As Rectangle = New Rectangle(rect.X + iDrawLeft, rect.Y + iDrawTop, objInfo.ImageBounds.Width, objInfo.ImageBounds.Height)

                                        Dim objSrc As Rectangle = New Rectangle(0, 0, objData.Image.Width, objData.Image.Height)

                                        ' A failing draw is dropped, and the paint continues with
                                        ' the next cell.
                                        Try
                                            g.DrawImage(objData.Image, objDest, objSrc, GraphicsUnit.Pixel)
                                        Catch ex As Exception
                                        End Try

                                    End If
                                End If
                            Next
                    End Select
                    ' Y1/Y2 record where this row was painted. MouseDown compares clicks with
                    ' them, so they are only as current as the last paint.
                    Me.m_Lines(lPrintRowCntr).Y1 = lPos
                    Me.m_Lines(lPrintRowCntr).Y2 = lPos + Me.m_Lines(lPrintRowCntr).MaxRowHeight

                    lPos += Me.m_Lines(lPrintRowCntr).MaxRowHeight
                    ' Example with no headings, a 100-pixel control and 15-pixel rows: the rows
                    ' ending at 15 to 90 count (6 rows). The seventh ends at 105, so it is drawn
                    ' but not counted, and it ends the loop.
                    If lPos <= Me.Height OrElse Me.m_lLinesInView = 0 Then Me.m_lLinesInView += 1
                    If lPos > Me.Height Then Exit For

                Next

            End If
        Else
            If Me.m_bShowScrollKeys Then
                Dim objKeyImage As CustomJournalKey
                Dim objKeyEntry As DictionaryEntry
                Dim objKeyEnumerator As IDictionaryEnumerator

                objKeyEnumerator = Me.m_CollKeys.GetEnumerator
                While objKeyEnumerator.MoveNext()
                    objKeyEntry = objKeyEnumerator.Current
                    objKeyImage = objKeyEntry.Value
                    If objKeyImage IsNot Nothing Then
                        DrawKey(objKeyImage, g, Me.m_eButtonTheme)
                    End If
                End While
            End If

        End If
    End Sub

    ''' <summary>
    ''' Assigning Nothing to a structure gives every field its default value, so the move window
    ''' starts as Nothing and the index at 0.
    ''' </summary>
    Private m_objMouseScroll As MOUSE_SCROLL = Nothing


    'Implement a Mouse Scroll View
    Private Sub ReportViewer_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        ' While the button is held, each move compares the pointer's Y with the previous move and
        ' records the distance and time gap in a sliding window of recent moves.
        If m_bMouseDown Then
            Dim iDif As Integer = 0


            ' m_iLastY is used as a condition, so a previous Y of exactly 0 counts as no previous
            ' move and gives no difference.
            If m_objMouseScroll.m_iLastY Then
                iDif = m_objMouseScroll.m_iLastY - e.Y
            Else
                iDif = 0
            End If
            ' The time gap is measured only when a real time was stored; the 1900 marker from
            ' MouseDown gives 0 ms.
            Dim objTimeDif As TimeSpan = Date.Now - m_objMouseScroll.m_dtLastTime
            Dim dblDifTime As Double = 0
            If m_objMouseScroll.m_dtLastTime.Year > 1900 Then
                objTimeDif = Date.Now - m_objMouseScroll.m_dtLastTime
                dblDifTime = objTimeDif.TotalMilliseconds
            End If

            Dim iTotalDif As Integer
            iTotalDif = iDif
            If iDif < 0 Then
                iTotalDif *= -1

            End If
            ' Each move event scrolls exactly one row, whatever the pixel distance. A positive
            ' iDif means the pointer moved up, which advances the start row. A move with no
            ' vertical change, including the first move after a press, moves nothing.
            If iDif > 0 Then
                m_objMouseScroll.m_eDirection = eDirection.eUP
                m_lStartRow += 1
                If Not m_Lines Is Nothing Then
                    ' Dragging up can bring the start to the second-to-last detail row, for
                    ' example row 19 of 20 (Length 21). This limit does not use m_lLinesInView.
                    If m_lStartRow > m_Lines.Length - 2 Then m_lStartRow = m_Lines.Length - 2
                    If m_lStartRow < 1 Then m_lStartRow = 1
                End If
            ElseIf iDif < 0 Then
                m_objMouseScroll.m_eDirection = eDirection.eDown
                m_lStartRow -= 1
                If m_lStartRow < 1 Then m_lStartRow = 1
            End If
            ' Window rule: once 11 moves are stored, entry 0 is dropped and the rest shift down
            ' before the new move is appended at index 10. The window therefore holds the latest
            ' 11 moves.
            If m_objMouseScroll.m_iIndex > 10 Then

                Dim bNewLastMoves() As cLastMoves = Nothing
                Dim lUB As Integer = 0
                If Not m_objMouseScroll.m_arrLastMoves Is Nothing AndAlso m_objMouseScroll.m_arrLastMoves.Length > 1 Then
                    For lCntr = 1 To m_objMouseScroll.m_arrLastMoves.Length - 1
                        If bNewLastMoves Is Nothing Then
                            lUB = 0
                        Else
                            lUB = bNewLastMoves.Length
                        End If
                        ReDim Preserve bNewLastMoves(lUB)
                        bNewLastMoves(lUB) = m_objMouseScroll.m_arrLastMoves(lCntr)
                    Next
                End If

                m_objMouseScroll.m_arrLastMoves = bNewLastMoves
                If Not m_objMouseScroll.m_arrLastMoves Is Nothing Then
                    m_objMouseScroll.m_iIndex = m_objMouseScroll.m_arrLastMoves.Length
                Else
                    m_objMouseScroll.m_iIndex = 0
                End If

            End If
            ' ReDim Preserve to m_iIndex also cuts the array back after MouseDown reset the index
            ' to 0, which discards the previous drag's moves.
            ReDim Preserve m_objMouseScroll.m_arrLastMoves(m_objMouseScroll.m_iIndex)
            m_objMouseScroll.m_arrLastMoves(m_objMouseScroll.m_iIndex) = New ReportView.cLastMoves
            m_objMouseScroll.m_arrLastMoves(m_objMouseScroll.m_iIndex).m_dMS = dblDifTime
            m_objMouseScroll.m_arrLastMoves(m_objMouseScroll.m_iIndex).m_iFactor = iTotalDif

            m_objMouseScroll.m_iIndex += 1

            m_objMouseScroll.m_iLastY = e.Y

            m_objMouseScroll.m_dtLastTime = Date.Now
            Me.SafeInvalidate()
        End If
    End Sub

    ''' <summary>
    ''' On release, the recent drag moves decide whether to fling: moves over 3 pixels are averaged,
    ''' and the faster the average, the shorter m_ScrollTimer's interval. The pressed key returns to
    ''' normal and any key repeat stops.
    ''' </summary>
    Private Sub ReportViewer_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp

        m_bMouseDown = False

        m_objMouseScroll.m_bMouseUP = True

        If Not m_objMouseScroll.m_arrLastMoves Is Nothing AndAlso m_objMouseScroll.m_arrLastMoves.Length > 0 AndAlso m_objMouseScroll.m_iIndex > 0 Then
            Dim lW As Integer
            Dim lDif As Integer
            ' Moves of 3 pixels or less are ignored, so a drag made only of such moves starts no
            ' fling.
            For Each objLast As cLastMoves In m_objMouseScroll.m_arrLastMoves
                If objLast.m_iFactor > 3 Then
                    lW += 1
                    lDif += objLast.m_iFactor
                End If
            Next

            If lW > 0 Then
                Dim dblFactorAverage As Double = lDif / lW
                Dim dblSeconds As Double
                Dim lMS As Integer
                If Not Me.m_ScrollTimer Is Nothing Then

                    ' The interval in ms is 100 divided by the average move, rounded up. An
                    ' average of 15 pixels gives 6.67, so 7 ms; an average of 4 gives 25 ms.
                    dblSeconds = 1 / dblFactorAverage
                    dblSeconds *= 100

                    lMS = roundUp(dblSeconds)
                    ' A zero from roundUp, its error result, leaves the timer off. Windows Forms
                    ' timers reject intervals below 1.
                    If lMS > 0 Then

                        m_objMouseScroll.m_dtTimerStart = Date.Now
                        Me.m_ScrollTimer.Interval = lMS

                        Me.m_ScrollTimer.Enabled = True
                    Else
                        Me.m_ScrollTimer.Enabled = False
                    End If
                End If
            Else
                Me.m_ScrollTimer.Enabled = False
            End If
        Else
            Me.m_ScrollTimer.Enabled = False
        End If
        RaiseEvent OnScroll(Me, EventArgs.Empty)

        ' The key pressed last is shown as released. m_iCurrCol keeps its number afterwards, so
        ' later releases reset the same key again.
        If Me.m_bShowScrollKeys Then
            If Me.m_iCurrCol > 0 Then
                Dim objKeyRec As CustomJournalKey
                Dim szCurr As String

                szCurr = Me.m_iCurrCol
                If Me.m_CollKeys.ContainsKey(szCurr) Then
                    objKeyRec = Me.m_CollKeys(szCurr)
                    objKeyRec.fsState = CustomControl.Theme.States.Normal
                    Me.SafeInvalidate()
                End If
                m_bMouseDown = False
            End If
        End If

        ' Resets the repeat interval to 500 ms for the next press and stops repeating.
        If Me.m_objRepeatKey IsNot Nothing Then
            Me.m_objRepeatKey = Nothing
            Me.m_RepeatTimer.Interval = 500
            Me.m_RepeatTimer.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Repeats the held key's action and shortens the delay. The interval halves while it is above
    ''' 20 ms, with Visual Basic's round-to-even conversion, giving 500, 250, 125, 62, 31, 16, then
    ''' 20 ms from there on.
    ''' </summary>
    Private Sub m_RepeatTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_RepeatTimer.Tick
        Dim lNextVal As Integer
        If Me.m_objRepeatKey IsNot Nothing Then
            Select Case Me.m_objRepeatKey.eKeyType
                Case CustomJournalKey.enumButtonType.eScrollDown
                    Me.ScrollDOWN()
                Case CustomJournalKey.enumButtonType.eScrollUp
                    Me.ScrollUP()

                Case CustomJournalKey.enumButtonType.ePageDown
                    Me.PageDOWN()
                Case CustomJournalKey.enumButtonType.ePageUP
                    Me.PageUP()
            End Select
            ' The timer is stopped before the interval changes and restarted after, so the new
            ' delay counts from this tick.
            Me.m_RepeatTimer.Enabled = False


            lNextVal = Me.m_RepeatTimer.Interval / 2
            If Me.m_RepeatTimer.Interval > 20 Then
                Me.m_RepeatTimer.Interval = lNextVal
            Else
                Try
                    Me.m_RepeatTimer.Interval = 20
                Catch ex As Exception

                End Try

            End If
            Me.m_RepeatTimer.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Rounds a positive value up to the next whole number by way of text. The value is formatted
    ''' with 8 decimals and reduced by Val; if the result still has a decimal point, its integer
    ''' part plus 1 is returned, otherwise the value itself. So 12.5 gives 13 and 25 gives 25. Any
    ''' conversion error returns 0, which the callers treat as no interval.
    ''' </summary>
    Public Function roundUp(ByVal dblValue As Double) As Double
        Dim sNum As String
        Dim lPos As Long

        On Error GoTo SafeExit

        'Determine if the value is a whole number or not.
        sNum = Val(Format(dblValue, "#0.00000000"))
        lPos = InStr(1, sNum, ".", vbTextCompare)


        If lPos > 0 Then
            roundUp = CDbl(Mid(sNum, 1, lPos)) + 1
        Else
            roundUp = Val(Format(dblValue, "#0.00000000")) + 0
        End If


        Exit Function

SafeExit:
        roundUp = 0
    End Function

    ''' <summary>
    ''' Each fling tick steps one row in the direction of the last drag move, with the same clamps
    ''' as MouseMove. After release the interval grows by a quarter per tick, rounded up (7, 9, 12,
    ''' 15, 19 ms and so on). The fling ends 3 seconds after release or once the interval reaches
    ''' 1000 ms.
    ''' </summary>
    Private Sub m_ScrollTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_ScrollTimer.Tick

        If Me.m_Lines IsNot Nothing Then


            Select Case m_objMouseScroll.m_eDirection
                Case eDirection.eUP
                    m_lStartRow += 1
                    If Not m_Lines Is Nothing Then
                        If m_lStartRow > m_Lines.Length - 2 Then m_lStartRow = m_Lines.Length - 2
                        If m_lStartRow < 1 Then m_lStartRow = 1
                    End If
                Case eDirection.eDown
                    m_lStartRow -= 1
                    If m_lStartRow < 1 Then m_lStartRow = 1
            End Select
            If m_objMouseScroll.m_bMouseUP Then
                Dim dblCurrentInterval As Double = 0
                If Not Me.m_ScrollTimer Is Nothing Then
                    dblCurrentInterval = m_ScrollTimer.Interval
                End If

                dblCurrentInterval *= 1.25

                Dim lMS As Integer = roundUp(dblCurrentInterval)

                Dim objDif As TimeSpan = Date.Now - m_objMouseScroll.m_dtTimerStart
                If objDif.TotalSeconds >= 3 Then
                    Me.m_ScrollTimer.Enabled = False
                Else
                    If Not Me.m_ScrollTimer Is Nothing AndAlso lMS > 0 Then
                        Me.m_ScrollTimer.Interval = lMS
                        If Me.m_ScrollTimer.Interval >= 1000 Then
                            Me.m_ScrollTimer.Enabled = False
                        End If
                    End If
                End If


            End If

            Me.SafeInvalidate()

        End If
    End Sub

    ''' <summary>
    ''' Creates key iCol, or updates the existing key under the same name, setting its caption,
    ''' colour, visibility, action and image. Position and size are set only by the Resize handler,
    ''' which places keys "1" to "4".
    ''' </summary>
    Public Sub InitKey(ByVal iCol As Integer, ByVal cColour As Color, ByVal bVisible As Boolean, ByVal eType As CustomJournalKey.enumButtonType, ByVal szText As String, Optional ByVal objImage As Bitmap = Nothing)
        Dim objKeyRec As CustomJournalKey = Nothing
        Dim szCurr As String

        szCurr = iCol

        If Me.m_CollKeys.ContainsKey(szCurr) Then
            objKeyRec = Me.m_CollKeys.Item(szCurr)
        Else
            objKeyRec = New CustomJournalKey
            Me.m_CollKeys.Add(szCurr, objKeyRec)
        End If
        objKeyRec.szKeyText = szText
        objKeyRec.fsThemeColour = cColour
        objKeyRec.bVisible = bVisible
        objKeyRec.eKeyType = eType
        objKeyRec.fsTheme = Me.m_Theme
        objKeyRec.ButtonImage = objImage

    End Sub
    ''' <summary>
    ''' Arrow images shared by the line and page keys of each direction. A failed load leaves them
    ''' Nothing and the keys without an image.
    ''' </summary>
    Private m_objUPBMP As Bitmap = Nothing
    Private m_objDowmBMP As Bitmap = Nothing
    ''' <summary>
    ''' Prepares empty row and column arrays holding only slot 0, starts at row 1, turns on owner
    ''' painting, and creates the four keys that Resize and ScrollKeyWidth expect.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        '//This call is required by the Windows Form Designer.
        InitializeComponent()

        '//Add any initialization after the InitializeComponent() call.
        Me.m_Colls = New ReportViewCol(0) {}
        Me.m_Lines = New ReportViewLine(0) {}
        Me.m_lStartRow = 1

        ' UserPaint with AllPaintingInWmPaint routes all painting through OnPaint and
        ' OnPaintBackground. SupportsTransparentBackColor lets BackColor carry an alpha value.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint, True)
        Try
            m_objUPBMP = cImageCache.LoadResource(My.Resources.Up)
        Catch ex As Exception

        End Try
        Try
            m_objDowmBMP = cImageCache.LoadResource(My.Resources.Down)
        Catch ex As Exception

        End Try


        ' Key numbers matter: Resize places 3 at the top, 1 below it, 4 at the bottom and 2 above
        ' 4.
        Me.InitKey(1, System.Drawing.Color.LightGray, True, CustomJournalKey.enumButtonType.eScrollUp, "", m_objUPBMP)
        Me.InitKey(2, System.Drawing.Color.LightGray, True, CustomJournalKey.enumButtonType.eScrollDown, "", m_objDowmBMP)
        Me.InitKey(3, System.Drawing.Color.LightGray, True, CustomJournalKey.enumButtonType.ePageUP, "", m_objUPBMP)
        Me.InitKey(4, System.Drawing.Color.LightGray, True, CustomJournalKey.enumButtonType.ePageDown, "", m_objDowmBMP)

    End Sub

    ''' <summary>
    ''' Jumps to row 1 and stops any fling in progress.
    ''' </summary>
    Public Sub ScrollToTop()
        If Me.m_objMouseScroll.m_bMouseUP Then
            Me.m_objMouseScroll.m_bMouseUP = False
        End If

        If Not m_ScrollTimer Is Nothing Then m_ScrollTimer.Enabled = False

        m_lStartRow = 1
        SafeInvalidate()
    End Sub

    ''' <summary>
    ''' Width of the key column: key "1"'s width when that key exists, otherwise m_iScrollKeySize,
    ''' and 0 when the keys are hidden.
    ''' </summary>
    ReadOnly Property ScrollKeyWidth() As Integer
        Get

            If Me.ShowScrollKeys Then
                If m_CollKeys.Contains("1") Then
                    ScrollKeyWidth = CType(m_CollKeys("1"), CustomJournalKey).iWidth
                Else
                    ScrollKeyWidth = m_iScrollKeySize
                End If
            Else
                ScrollKeyWidth = 0
            End If
        End Get
    End Property


    ''' <summary>
    ''' Width left for report columns; a 400-pixel control with 38-pixel keys gives 360.
    ''' autoCalcWidths gives full-width lines this width.
    ''' </summary>
    ReadOnly Property ViewWidth() As Integer
        Get
            If Me.Width > 0 Then
                Return Me.Width - Me.ScrollKeyWidth - 2
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Drops a buffer whose size no longer matches, then lays out the four keys in a strip on the
    ''' right edge. The key side is a quarter of the height, capped at 40, minus 2. Example for
    ''' height 300: side 38, with PageUp ("3") at y 0, ScrollUp ("1") at 42, ScrollDown ("2") at 220
    ''' and PageDown ("4") at 262, all at x = Width - 38.
    ''' </summary>
    Private Sub CustomJournal_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        If Not m_bmpOffscreen Is Nothing Then
            If m_bmpOffscreen.Size <> Me.Size Then
                Try
                    m_bmpOffscreen.Dispose()
                    m_bmpOffscreen = Nothing
                Catch ex As Exception

                End Try
            End If
        End If
        Dim objKeyRec As CustomJournalKey
        Dim iWid As Integer

        ' Integer conversion of Height / 4 rounds to even; a height of 102 gives 25.5 and
        ' therefore 26.
        iWid = Me.Height / 4
        If iWid > m_iScrollKeySize Then
            '//Always make buttons square
            iWid = m_iScrollKeySize
        End If
        If Not Me.m_CollKeys Is Nothing Then
            objKeyRec = Me.m_CollKeys("3")
            objKeyRec.iHeight = iWid - 2
            objKeyRec.iWidth = objKeyRec.iHeight
            objKeyRec.ixPos = Me.Width - (iWid - 2)
            objKeyRec.iyPos = 0

            objKeyRec = Me.m_CollKeys("1")
            objKeyRec.iHeight = iWid - 2
            objKeyRec.iWidth = objKeyRec.iHeight
            objKeyRec.ixPos = Me.Width - (iWid - 2)
            objKeyRec.iyPos = 0 + iWid + 2

            objKeyRec = Me.m_CollKeys("4")
            objKeyRec.iHeight = iWid - 2
            objKeyRec.iWidth = objKeyRec.iHeight
            objKeyRec.ixPos = Me.Width - (iWid - 2)
            objKeyRec.iyPos = Me.Height - objKeyRec.iHeight

            objKeyRec = Me.m_CollKeys("2")
            objKeyRec.iHeight = iWid - 2
            objKeyRec.iWidth = objKeyRec.iHeight
            objKeyRec.ixPos = Me.Width - (iWid - 2)
            objKeyRec.iyPos = Me.Height - objKeyRec.iHeight - (iWid + 2)
        End If


    End Sub

#Region "Global IVars"
    ''' <summary>
    ''' Column definitions by column number. Rows copy from slot 1 upward.
    ''' </summary>
    Private m_Colls() As ReportViewCol
    ''' <summary>
    ''' Detail rows in display order. Slot 0 stays empty, so row numbers start at 1.
    ''' </summary>
    Private m_Lines() As ReportViewLine
    ''' <summary>
    ''' Heading rows, created on the first AddHeading, with the same slot-0 layout.
    ''' </summary>
    Private m_Headings() As ReportViewLine
    ''' <summary>
    ''' First detail row drawn, counted from 1.
    ''' </summary>
    Private m_lStartRow As Long
    ''' <summary>
    ''' Detail rows that fit in the last paint, as counted by DoDraw; 0 until the first paint.
    ''' </summary>
    Private m_lLinesInView As Long
    Private m_lMax As Long
#End Region

End Class
End Namespace
