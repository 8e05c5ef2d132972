' Draws the list control and handles its keyboard search, double-click hit testing and
' toggled-item queries. OnPaint renders through PaintIt, either into an offscreen bitmap or
' straight onto the screen. PaintIt sizes the footer once, draws the side keys, then has
' PaintItems lay out visible rows from m_iTopIndex downward. Each drawn row's rectangle is
' recorded in m_collSlots under keys 1, 2, 3 and so on, and OnMouseDoubleClick later walks those
' same slots to map a click back to an item index, so the slots describe only the latest paint.
' Typed characters build up in m_szSearchChars, which expires after ClearBufferDelay seconds
' without a key, and every change raises SearchCharsChanged.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Rebar
Namespace CustomControl
Partial Public Class RoundedListview
    Inherits Control

#Region "Properties"

    Private m_objBackCol As Color = Color.Black
    ''' <summary>
    ''' Index of the first item PaintItems tries to draw; PaintIt resets it to 0 when it points past
    ''' the end of the list, and a negative value suppresses item drawing entirely.
    ''' </summary>
    Private m_iTopIndex As Integer = 0
    Private m_bRedraw As Boolean = True

    ''' <summary>
    ''' Holds RoundedListViewItem entries in display order; GetSelectedToggledItemsSorted reorders
    ''' it in place, which changes what is painted.
    ''' </summary>
    Private m_arrItems As ArrayList = New System.Collections.ArrayList
    Private m_arrCopyItems As ArrayList = New System.Collections.ArrayList

    ''' <summary>
    ''' The OK and cancel text properties read entries "5" and "6", matching the key numbers passed
    ''' to InitKey for eOK and eCANCEL in the constructor.
    ''' </summary>
    Private m_CollKeys As Hashtable = New System.Collections.Hashtable()
    ''' <summary>
    ''' When true, PaintItems highlights every item whose Selected flag is set; when false, only the
    ''' item at m_iCurrentSelected is highlighted.
    ''' </summary>
    Private m_bMultiSelectMode As Boolean = False
    Private m_bMouseDown As Boolean = False
    Private m_iCurrCol As Integer = 0 ' Keep trut of selected column in search
    Private m_cHilightForeColour As Color = Color.Black
    Private m_cHilightBackColour As Color = Color.White
    Private m_iDefaultFontSize As Single = 0
    Private m_objMouseScroll As MOUSE_SCROLL = New MOUSE_SCROLL
    Private m_iDefault_KeySize As Integer = 0

    Private WithEvents m_RepeatTimer As System.Windows.Forms.Timer = New Timer

    Private WithEvents m_ScrollTimer As System.Windows.Forms.Timer = New Timer
    Private WithEvents m_FlashTimer As System.Windows.Forms.Timer = New Timer

    Private m_bFlashState As Boolean = False

    Private m_eButtonTheme As fsButton.Themes = fsButton.Themes.SoftTouch
    Private m_bShowScrollKeys As Boolean = True
    ''' <summary>
    ''' Incremental search buffer fed by OnKeyPress and passed whole to SearchList after each key.
    ''' </summary>
    Private m_szSearchChars As String = String.Empty
    Private m_bUseFilteredSearch As Boolean = False
    Private m_iClearBufferDelay As Integer = 2

    Private m_ItemPadding As Integer = 0

    ' Work out of text and image is larger than cell
    Private m_iSizeToCol As Integer = 0

    Private m_BeepDisabled As Boolean = False
    Private m_bAllowHilightItem As Boolean = True
    ''' <summary>
    ''' Pixels reserved above the first row when ShowHeaders is true; rows then start at 3 plus this
    ''' value, 33 by default.
    ''' </summary>
    Private m_iHeaderHeight As Integer = 30

    Private m_lLastIndex As Integer = -1 ' Last Index
    Private m_lSearchCol As Integer = 2
    Private m_szNoRecordsText As String = String.Empty
    ''' <summary>
    ''' -1 means not yet measured; PaintIt fills it in on the first paint and keeps that value
    ''' afterwards.
    ''' </summary>
    Private m_iFooterHeight As Integer = -1
    Private m_bAllowSort As Boolean = True
    Private m_bEnableKineticScroll As Boolean = False
    ''' <summary>
    ''' Chooses between the offscreen bitmap path and direct drawing in OnPaint.
    ''' </summary>
    Private m_bUseDoubleBuffer As Boolean = True
    Private m_arrFixedColWidth As Hashtable = New Hashtable

    ''' <summary>
    ''' Raised with the full buffer after each append, after removing a last character, and after
    ''' clearing a non-empty buffer.
    ''' </summary>
    Public Event SearchCharsChanged As SearchCharsChangedEventHandler

    ' Statics resources

#End Region

#Region "Paint functions"
    ''' <summary>
    ''' Lays out rows top to bottom starting at y = iStart, giving each drawn row a slot key
    ''' counting up from 1 that is also passed to DrawItem. Hidden items get no slot and no key, so
    ''' keys follow screen position, not item index. iSelected counts highlighted rows drawn so
    ''' PaintIt can tell when none was.
    ''' </summary>
    Private Sub PaintItems(g As Graphics, iStart As Integer, iPadding As Integer, ByRef iSelected As Integer)
        Dim iKey As Integer = 1
        Dim d As RoundedListViewItem

        ' Which item do we start at?
        For i As Integer = m_iTopIndex To m_arrItems.Count - 1

            ' Does this item exist?
            Try
                ' A failed lookup or cast leaves d as Nothing, so that entry is skipped instead of
                ' stopping the paint.
                d = CType(m_arrItems.Item(i), RoundedListViewItem)
            Catch ex As System.Exception
                d = Nothing
            End Try

            If d IsNot Nothing Then

                ' Is it hidden ?
                If d.ItemHidden = False Then

                    ' We have an item do we have room to draw it?
                    If (i > m_arrItems.Count - 1) Then Exit For

                    Dim objRECT As cRECT = New cRECT
                    Dim objFont As Font
                    Dim textSize As SizeF


                    ' Get the height of the items if can use multiple row data
                    For iRow As Integer = 1 To d.Rows
                        If (d.RowFontSize(iRow) > 0) Then
                            objFont = cFonts.GetFont(DefaultFontName, d.RowFontSize(iRow), Me.Font.Style)
                        Else
                            objFont = cFonts.GetFont(DefaultFontName, DefaultFontSize, Me.Font.Style)
                        End If

                        textSize = g.MeasureString("A", objFont)

                        objRECT.Height += textSize.Height
                        objFont.Dispose()
                        objFont = Nothing

                    Next iRow

                    ' Do we have space to draw this item ?
                    objRECT.Height += ItemPadding
                    ' Leaves room on the right for the key strip, KeySize plus one pixel.
                    objRECT.Width = Me.Width - (Me.KeySize + 1)

                    ' Stops once a row's bottom would pass ListHeight minus the top and bottom
                    ' padding. With ListHeight 300 and padding 3, a row at y 270 of height 30 ends
                    ' at 300, past 294, so neither it nor any later item is drawn.
                    If ((iStart + objRECT.Height) > Me.ListHeight - (iPadding * 2)) Then Exit For

                    objRECT.y = iStart
                    objRECT.ItemIndex = i

                    ' ItemIndex keeps the mapping from slot back to item index, which double-click
                    ' hit testing reads.
                    If m_collSlots IsNot Nothing Then
                        m_collSlots.Add(objRECT, iKey)
                    End If
                    ' DRAW IT
                    If m_bMultiSelectMode Then
                        If d.Selected Then

                            DrawItem(g, iKey, DrawState.DrawHilight)
                            iSelected += 1

                        Else
                            DrawItem(g, iKey, DrawState.DrawNormal)

                        End If

                    Else

                        ' Single-select mode compares the item index itself against
                        ' m_iCurrentSelected, so a selection scrolled out of view draws no
                        ' highlight.
                        If (m_iCurrentSelected = i) Then
                            DrawItem(g, iKey, DrawState.DrawHilight)
                            iSelected += 1

                        Else
                            DrawItem(g, iKey, DrawState.DrawNormal)

                        End If
                    End If
                    ' Counts drawn rows; PaintIt zeroes it before each layout.
                    m_iItemsInView += 1


                    iKey += 1
                    iStart += objRECT.Height
                    ' A second stop test against the control's full height rather than ListHeight.
                    If (iStart > Me.Height - (iPadding * 2)) Then Exit For
                End If



            End If

        Next i


    End Sub


    ''' <summary>
    ''' Paints one frame in a fixed order: footer height, side keys, reset of the slot collection,
    ''' then either the item rows or the no-records message. The slots must be reset before
    ''' PaintItems adds to them, or stale rows from the previous frame would stay hit-testable.
    ''' </summary>
    Private Sub PaintIt(g As Graphics)

        ' Where do we start drawing the text
        Dim iStartTextAt As Integer

        ' Padding used on top and bottom of call
        Dim iPadding As Integer = 3

        ' Measured here because it needs a Graphics; the height of "A" in the default font plus
        ' m_ItemPadding plus 2 is fixed at the first paint, so a later ItemPadding change does not
        ' alter it.
        If (Me.m_iFooterHeight = -1) Then
            Dim objFont As Font = cFonts.GetFont(DefaultFontName, DefaultFontSize, Me.Font.Style)

            Dim textSize As SizeF
            textSize = g.MeasureString("A", objFont)

            Me.m_iFooterHeight = textSize.Height + m_ItemPadding + 2
            objFont.Dispose()
            objFont = Nothing
        End If

        PaintKeys(g)

        If (ShowHeaders) Then
            iStartTextAt = iPadding + Me.m_iHeaderHeight
        Else
            iStartTextAt = iPadding
        End If

        m_iItemsInView = 0

        If m_collSlots Is Nothing Then
            m_collSlots = New Collection
        Else
            m_collSlots.Clear()
        End If

        ' A top index past the end, for example after items were removed, restarts drawing from
        ' the first item.
        If m_iTopIndex >= 0 Then
            If m_iTopIndex > m_arrItems.Count - 1 Then m_iTopIndex = 0
            Dim iSelected As Integer = 0
            If m_arrItems.Count > 0 Then
                PaintItems(g, iStartTextAt, iPadding, iSelected)
            ElseIf NoRecordsText.Length > 0 Then
                Dim rect As Rectangle
                rect = New Rectangle
                rect.X = 0
                rect.Y = 0
                rect.Width = Me.ClientRectangle.Width - (Me.KeySize + 1)
                rect.Height = Me.ListHeight
                Dim objFont As Font = cFonts.GetFont(DefaultFontName, DefaultFontSize, Me.Font.Style)

                Dim objStringFormat As StringFormat = New StringFormat

                objStringFormat.Alignment = StringAlignment.Center
                objStringFormat.FormatFlags = StringFormatFlags.NoWrap
                objStringFormat.LineAlignment = StringAlignment.Center

                Dim brush As SolidBrush = New SolidBrush(Color.White)

                g.DrawString(NoRecordsText, objFont, brush, rect, objStringFormat)
                objFont.Dispose()
                objFont = Nothing

                objStringFormat.Dispose()
                objStringFormat = Nothing

                brush.Dispose()
                brush = Nothing
            End If

            ' Fires on every paint where no highlighted row was drawn, which includes an empty
            ' list and a selection scrolled out of view.
            If iSelected = 0 Then
                RaiseEvent OnItemSelChanged(Me, New RoundedListviewEventArgs(Nothing))
            End If
        End If

    End Sub


    ''' <summary>
    ''' On the buffered path the bitmap is created once at the current client size and reused; if
    ''' creating it or its Graphics throws, that frame is simply not drawn. The bitmap is cleared
    ''' with BackColor before each frame, then copied to the screen.
    ''' </summary>
    Protected Overrides Sub OnPaint(pe As PaintEventArgs)

        If m_bUseDoubleBuffer Then
            If Me.m_bmpOffscreen Is Nothing Then
                Try
                    m_bmpOffscreen = New Bitmap(ClientSize.Width, ClientSize.Height)
                Catch ex As System.Exception
                End Try
            End If

            If Me.m_bmpOffscreen IsNot Nothing Then
                Dim g As Graphics
                Try
                    g = Graphics.FromImage(m_bmpOffscreen)
                Catch ex As System.Exception
                    g = Nothing
                End Try
                If g IsNot Nothing Then

                    g.Clear(Me.BackColor)
                    PaintIt(g)

                    modColorFunctions.DrawImage(pe.Graphics, m_bmpOffscreen)
                    g.Dispose()
                    g = Nothing
                End If
            End If
        Else
            PaintIt(pe.Graphics)
        End If

    End Sub

#End Region


    ''' <summary>
    ''' Sets up custom painting, touch handling, cached images, a font measurement and the six side
    ''' keys.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor, True)
        ' Reading Me.Handle forces the window handle to be created here in the constructor.
        NativeMethods.HandleTouchEvents(Me.Handle)

        ' Each image is loaded only if not already set, and a load failure is swallowed, leaving
        ' that image as Nothing.
        If m_objMinusSign Is Nothing Then
            Try
                m_objMinusSign = cImageCache.LoadResource(My.Resources.minus_sign)
            Catch ex As System.Exception

            End Try
        End If
        If m_objPlusSign Is Nothing Then
            Try
                m_objPlusSign = cImageCache.LoadResource(My.Resources.plus_sign)
            Catch ex As System.Exception

            End Try
        End If

        If m_objChecked Is Nothing Then
            Try
                m_objChecked = cImageCache.LoadResource(My.Resources.Checked_Checkbox_50)
            Catch ex As System.Exception

            End Try
        End If

        If m_objUnChecked Is Nothing Then
            Try
                m_objUnChecked = cImageCache.LoadResource(My.Resources.Unchecked_Checkbox_50)
            Catch ex As System.Exception

            End Try
        End If

        If m_objUpArrow2 Is Nothing Then
            Try
                m_objUpArrow2 = cImageCache.LoadResource(My.Resources.Up)
            Catch ex As System.Exception

            End Try
        End If

        If m_objUpArrow1 Is Nothing Then
            Try
                m_objUpArrow1 = cImageCache.LoadResource(My.Resources.Up)
            Catch ex As System.Exception

            End Try
        End If

        If m_objUpArrow2 Is Nothing Then
            Try
                m_objUpArrow2 = cImageCache.LoadResource(My.Resources.Up)
            Catch ex As System.Exception

            End Try
        End If
        If m_objDownArrow1 Is Nothing Then
            Try
                m_objDownArrow1 = cImageCache.LoadResource(My.Resources.Down)
            Catch ex As System.Exception

            End Try
        End If

        If m_objDownArrow2 Is Nothing Then
            Try
                m_objDownArrow2 = cImageCache.LoadResource(My.Resources.Down)
            Catch ex As System.Exception

            End Try
        End If

        ' Measures "A" in the control font into m_objSize; if CreateGraphics throws, m_objSize
        ' keeps its prior value.
        Dim g As Graphics
        Try
            g = Me.CreateGraphics
        Catch ex As System.Exception
            g = Nothing
        End Try
        If g IsNot Nothing Then
            m_objSize = g.MeasureString("A", Me.Font)
            g.Dispose()
            g = Nothing
        End If
        ' Line scrolling uses the first arrow images and paging the second; keys 5 and 6 carry the
        ' OK and ESC text that OKButtonText and CancelButtonText read and write.
        InitKey(1, Color.LightGray, True, CustomJournalKey.enumButtonType.eScrollUp, "", Me.ForeColor, m_objUpArrow1)
        InitKey(2, Color.LightGray, True, CustomJournalKey.enumButtonType.eScrollDown, "", Me.ForeColor, m_objDownArrow1)
        InitKey(3, Color.LightGray, True, CustomJournalKey.enumButtonType.ePageUP, "", Me.ForeColor, m_objUpArrow2)
        InitKey(4, Color.LightGray, True, CustomJournalKey.enumButtonType.ePageDown, "", Me.ForeColor, m_objDownArrow2)
        InitKey(5, Color.Green, True, CustomJournalKey.enumButtonType.eOK, "OK", Me.ForeColor, Nothing)
        InitKey(6, Color.Red, True, CustomJournalKey.enumButtonType.eCANCEL, "ESC", Me.ForeColor, Nothing)


    End Sub
#Region "Key handle during Search"
    ''' <summary>
    ''' Reads or writes the text of key 6. Reading returns an empty string when that key is absent,
    ''' and writing is then ignored. Setting the text does not itself trigger a repaint.
    ''' </summary>
    Public Property CancelButtonText As String
        Get
            Dim vKey As CustomJournalKey = Nothing

            Const iKey As String = "6"
            If m_CollKeys.ContainsKey(iKey) Then
                vKey = CType(m_CollKeys.Item(iKey), CustomJournalKey)
            End If

            If vKey IsNot Nothing Then
                Return vKey.szKeyText
            Else
                Return String.Empty
            End If
        End Get
        Set
            Dim vKey As CustomJournalKey = Nothing

            Const iKey As String = "6"
            If m_CollKeys.ContainsKey(iKey) Then
                vKey = CType(m_CollKeys.Item(iKey), CustomJournalKey)
            End If

            If vKey IsNot Nothing Then
                vKey.szKeyText = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same as CancelButtonText but for key 5.
    ''' </summary>
    Public Property OKButtonText As String
        Get
            Dim vKey As CustomJournalKey = Nothing

            Const iKey As String = "5"
            If m_CollKeys.ContainsKey(iKey) Then
                vKey = CType(m_CollKeys.Item(iKey), CustomJournalKey)
            End If

            If vKey IsNot Nothing Then
                Return vKey.szKeyText
            Else
                Return String.Empty
            End If
        End Get
        Set
            Dim vKey As CustomJournalKey = Nothing

            Const iKey As String = "5"
            If m_CollKeys.ContainsKey(iKey) Then
                vKey = CType(m_CollKeys.Item(iKey), CustomJournalKey)
            End If

            If vKey IsNot Nothing Then
                vKey.szKeyText = Value
            End If
        End Set
    End Property

#End Region
    ''' <summary>
    ''' I nvoked by keyDown event, used to test if KKeys.UP,Down,Pageup and pagedown have been pressed
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Returning True marks the four navigation keys as consumed, so they go no further in key
        ' processing; every other key returns False.
        Dim bRet As Boolean = False
        Select Case keyData
            Case Keys.PageUp
                bRet = True
                PageUP()

            Case Keys.PageDown
                bRet = True
                PageDOWN()

            Case Keys.Up
                bRet = True
                ScrollUP(True)

            Case Keys.Down
                bRet = True
                ScrollDOWN(True)


        End Select
        Return bRet
    End Function

    Public ReadOnly Property SearchChars() As String
        Get
            Return m_szSearchChars
        End Get

    End Property

#Region "Search functions"
    ''' <summary>
    ''' Raises the event only when there was something to clear, so repeated calls do not fire it
    ''' again.
    ''' </summary>
    Public Sub ClearSearchChars()
        If m_szSearchChars <> String.Empty Then
            m_szSearchChars = String.Empty
            RaiseEvent SearchCharsChanged(Me, m_szSearchChars)
        End If

    End Sub
    ''' <summary>
    ''' Removes one character from the end; an empty buffer is left as is and no event is raised.
    ''' </summary>
    Public Sub ClearLastSearchChar()
        If m_szSearchChars <> String.Empty Then
            m_szSearchChars = m_szSearchChars.Substring(0, m_szSearchChars.Length - 1)
            RaiseEvent SearchCharsChanged(Me, m_szSearchChars)
        End If

    End Sub

    Private Sub AppendSearchChars(szNew As String)
        m_szSearchChars = m_szSearchChars & szNew
        RaiseEvent SearchCharsChanged(Me, m_szSearchChars)

    End Sub

    ''' <summary>
    ''' If the due time has passed, the buffer is emptied before this key is handled, and the due
    ''' time is then moved ClearBufferDelay seconds ahead. Example: with a 2 second delay, keys at 0
    ''' s and 1.5 s build "ab", while a key at 4 s starts a new search.
    ''' </summary>
    Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
        MyBase.OnKeyPress(e)

        If Now > m_dtDue Then
            ClearSearchChars()
        End If

        m_dtDue = Now.AddSeconds(Me.ClearBufferDelay)

        Select Case e.KeyChar

            ' Enter clears the search and, when OK and Cancel keys are shown, raises OnOkPressed
            ' for the current item; if the selected index does not resolve to an item, no event is
            ' raised.
            Case Microsoft.VisualBasic.ChrW(13) ' Cariage return

                ClearSearchChars()
                If m_bShowOKCancelKeys = True Then


                    Dim obj As RoundedListViewItem
                    Try
                        obj = CType(m_arrItems.Item(Me.m_iCurrentSelected), RoundedListViewItem)
                    Catch ex As System.Exception
                        obj = Nothing
                    End Try
                    If obj IsNot Nothing Then
                        RaiseEvent OnOkPressed(Me, New RoundedListviewEventArgs(obj))
                    End If
                End If

            Case Microsoft.VisualBasic.ChrW(27) ' Escape
                ClearSearchChars()
                If m_bShowOKCancelKeys = True Then
                    RaiseEvent OnCancelPressed(Me, New RoundedListviewEventArgs(Nothing))
                End If


            Case Else
                ' Characters above code 13 are appended, backspace (8) removes the last character,
                ' and SearchList then runs on the current buffer for every key reaching this
                ' branch, even one that left the buffer unchanged.
                If (Asc(e.KeyChar) > 13) Then

                    AppendSearchChars(e.KeyChar)
                End If
                If Asc(e.KeyChar) = 8 Then ClearLastSearchChar()
                SearchList(m_szSearchChars, SearchCol)

        End Select
        ' Marking every key handled stops any further default handling of the character.
        e.Handled = True

    End Sub
#End Region

    ''' <summary>
    ''' Hit-tests the click against the slots from the last paint. X must lie strictly right of the
    ''' slot's x and left of the key strip, and Y strictly inside the row. The first matching slot
    ''' sets the selection, raises OnItemDoubleClicked and ends the search.
    ''' </summary>
    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)

        If m_collSlots IsNot Nothing Then
            ' Find the mouse in the slots
            Dim objRect As cRECT
            Dim iKey As Integer

            For iKey = 1 To m_collSlots.Count
                Try
                    objRect = CType(m_collSlots.Item(iKey), cRECT)
                Catch ex As System.Exception
                    objRect = Nothing
                End Try
                If objRect IsNot Nothing Then
                    If e.X > objRect.x And e.X < (Me.Width - Me.KeySize) And e.Y > objRect.y And e.Y < objRect.y + objRect.Height Then
                        m_iCurrentSelected = objRect.ItemIndex

                        ' Get the object
                        Dim obj As RoundedListViewItem
                        Try
                            obj = CType(m_arrItems.Item(Me.m_iCurrentSelected), RoundedListViewItem)
                        Catch ex As System.Exception
                            obj = Nothing
                        End Try
                        ' If the slot's index no longer resolves to an item, the loop ends with no
                        ' click sound and no event.
                        If obj Is Nothing Then Exit For
                        If m_BeepDisabled = False Then
                            Sounds.DoClick()
                        End If

                        ' What column was clicked ?
                        Dim iColNum As Integer = -1
                        Dim iStartX As Integer = 0
                        If m_arrCols IsNot Nothing Then
                            ' Walks each column group's widths from x = 0. The first span holding
                            ' X sets SearchCol (1-based) and iColNum (0-based). Example: widths
                            ' 100 and 150 with X = 120 give SearchCol 2 and iColNum 1. Both edges
                            ' are inclusive, so X = 100 matches the first column. Exit For leaves
                            ' only the inner loop, so a later group can overwrite the result. A
                            ' click past every column leaves iColNum at -1 and SearchCol
                            ' unchanged.
                            For iGrp As Integer = 0 To m_arrCols.Length - 1
                                iStartX = 0
                                For i As Integer = 0 To m_arrCols(iGrp).arrSize.Length - 1
                                    If e.X >= iStartX And e.X <= (iStartX + m_arrCols(iGrp).arrSize(i)) Then
                                        SearchCol = i + 1
                                        iColNum = i
                                        Exit For
                                    End If
                                    iStartX += m_arrCols(iGrp).arrSize(i)
                                Next
                            Next
                        End If


                        RaiseEvent OnItemDoubleClicked(Me, New RoundedListviewEventArgs(obj, iColNum))

                        Exit For
                    End If
                End If
            Next
        End If


    End Sub

    ''' <summary>
    ''' Sorts m_arrItems in place, using a RoundedListViewItem configured with the column and order
    ''' as the comparer, so the displayed order changes too. It then builds the same result as
    ''' GetSelectedToggledItems.
    ''' </summary>
    Public Function GetSelectedToggledItemsSorted(iColToSort As Integer, eSortOrder As RoundedListViewItem.eSortOrder) As ArrayList
        Dim collItems As ArrayList = New ArrayList
        Dim obj As RoundedListViewItem
        Dim bIsToggleItem As Boolean = False

        If m_arrItems IsNot Nothing Then

            ' Sort the items
            Dim obj1 As RoundedListViewItem = New RoundedListViewItem
            obj1.SortOrder = eSortOrder
            obj1.SortCol = iColToSort
            m_arrItems.Sort(obj1)


            ' Only the first item flagged SelectAllItem decides the mode. If it is toggled on, the
            ' result is every item except select-all items, whatever their own toggle state;
            ' otherwise it is every toggled item, including when no select-all item exists.
            For Each obj In m_arrItems
                If obj.SelectAllItem = True Then
                    If obj.ToggleState = True Then
                        bIsToggleItem = True
                    End If
                    Exit For
                End If
            Next
            If bIsToggleItem = True Then
                ' Return Unselected items
                For Each obj In m_arrItems
                    If obj.SelectAllItem = False Then
                        collItems.Add(obj)
                    End If

                Next
            Else
                ' Return selected toggled items in the list
                For Each obj In m_arrItems
                    If obj.ToggleState Then collItems.Add(obj)

                Next

            End If
        End If

        Return collItems

    End Function

    ''' <summary>
    ''' Same selection rules as the sorted variant but keeps the current list order and does not
    ''' reorder m_arrItems.
    ''' </summary>
    Public Function GetSelectedToggledItems() As ArrayList
        Dim collItems As ArrayList = New ArrayList
        Dim obj As RoundedListViewItem
        Dim bIsToggleItem As Boolean = False

        If m_arrItems IsNot Nothing Then


            For Each obj In m_arrItems
                If obj.SelectAllItem = True Then
                    If obj.ToggleState = True Then
                        bIsToggleItem = True
                    End If
                    Exit For
                End If
            Next
            If bIsToggleItem = True Then
                ' Return Unselected items
                For Each obj In m_arrItems
                    If obj.SelectAllItem = False Then
                        collItems.Add(obj)
                    End If

                Next
            Else
                ' Return selected toggled items in the list
                For Each obj In m_arrItems
                    If obj.ToggleState Then collItems.Add(obj)

                Next

            End If
        End If

        Return collItems

    End Function


End Class
End Namespace
