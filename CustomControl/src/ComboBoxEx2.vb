' Implements a combo box that paints itself: a closed box shows the selected item's columns beside
' a drop button, and opening it grows the control's own height downwards to show a scrollable list
' of rows. Items are ComboBoxExItem entries in an ArrayList, and each is drawn as columns whose
' pixel widths come from AddCol or AddColFromChars. Mouse handlers hit-test the cKey buttons and
' the list rows, then route presses through HandleKey, which opens, closes or scrolls the list; a
' timer repeats held scroll presses. Painting is skipped and counted between BeginUpdate and
' EndUpdate. Selection changes raise SelectedIndexChanged and SelectedValueChanged with Nothing as
' the event arguments.
Namespace CustomControl
Partial Public Class ComboBoxEx2
    Inherits System.Windows.Forms.Control

    ''' <summary>
    ''' Models one clickable button of the control: its kind, paint state, image and the rectangle
    ''' used both for drawing and for the mouse handlers' hit tests.
    ''' </summary>
    Public Class cKey

        ''' <summary>
        ''' Kinds of button; InitButtons creates one of each except eUnknown, and HandleKey switches
        ''' on this value.
        ''' </summary>
        Public Enum enumButtonType
            eUnknown
            eUp
            eDown
            eScrollUp
            eScrollDown
        End Enum

        ''' <summary>
        ''' Text handed to the button drawer; InitButtons never sets it, so the buttons show only
        ''' their images.
        ''' </summary>
        Public szKeyText As String

        ''' <summary>
        ''' Paint state. PaintIt does not draw Disabled buttons and the mouse handlers do not
        ''' hit-test them, which is how the scroll buttons stay hidden while the list is closed.
        ''' </summary>
        Public fsState As Theme.States

        Public eKeyType As enumButtonType


        ''' <summary>
        ''' Image drawn on the button, loaded in InitButtons; it stays Nothing if loading failed.
        ''' </summary>
        Public objImage As Image

        Public eImagePos As Theme.ImagePosition

        Public m_bRepeatKey As Boolean

        ''' <summary>
        ''' Rectangle is a structure, so SetRect and the position setters change this field in
        ''' place, while ButtonRect hands callers a copy.
        ''' </summary>
        Private m_rect As Rectangle = Nothing

        Public ReadOnly Property ButtonRect() As Rectangle
            Get
                Return m_rect
            End Get
        End Property

        ''' <summary>
        ''' Places and sizes the button in control coordinates; HandleKey calls it for the scroll
        ''' buttons each time the list opens, and InitButtons calls it for the other two.
        ''' </summary>
        Public Sub SetRect(ByVal x As Integer, ByVal y As Integer, ByVal iWidth As Integer, ByVal iHeight As Integer)
            m_rect.X = x
            m_rect.Y = y
            m_rect.Width = iWidth
            m_rect.Height = iHeight
        End Sub

        ''' <summary>
        ''' The position setters move the button without changing its size.
        ''' </summary>
        Public Property XPos() As Integer
            Get
                Return m_rect.X
            End Get
            Set(ByVal value As Integer)
                m_rect.X = value
            End Set
        End Property

        Public Property YPos() As Integer
            Get
                Return m_rect.Y
            End Get
            Set(ByVal value As Integer)
                m_rect.Y = value
            End Set
        End Property

        ''' <summary>
        ''' Right edge, one past the last pixel column. The mouse handlers require e.X to lie
        ''' strictly between XPos and X2Pos, so a click on the left edge pixel does not count.
        ''' </summary>
        Public ReadOnly Property X2Pos() As Integer
            Get
                Return m_rect.X + m_rect.Width
            End Get
        End Property

        ''' <summary>
        ''' Bottom edge, one past the last pixel row, tested against e.Y in the same strict way.
        ''' </summary>
        Public ReadOnly Property Y2Pos() As Integer
            Get
                Return m_rect.Y + m_rect.Height
            End Get
        End Property

    End Class


#Region "Variables"
    ''' <summary>
    ''' Repeat timer interval in milliseconds for the first repeat after a scroll press, and the
    ''' value OnMouseUp restores.
    ''' </summary>
    Private MIN_INTERVAL As Integer = 600

    ''' <summary>
    ''' The list of ComboBoxExItem entries. It is exposed directly through Items, so callers add and
    ''' clear entries without the control repainting.
    ''' </summary>
    Private m_arrItems As New ArrayList
    ''' <summary>
    ''' Side length of the square drop button and width of the scroll button column; InitButtons
    ''' sets it equal to the closed height.
    ''' </summary>
    Private m_iButtonHeight As Integer = 0
    ''' <summary>
    ''' Height of the closed control, taken in InitButtons. It is also the height of each list row
    ''' and the offset where the list begins.
    ''' </summary>
    Private m_iOriginalHeight As Integer = 0
    ''' <summary>
    ''' True when every item fits in the open list, so the scroll buttons stay disabled and the list
    ''' spans the full width.
    ''' </summary>
    Private m_bAllDropDownsShown As Boolean = False
    ''' <summary>
    ''' Rows shown when open. HandleKey may lower this permanently, either to the item count or to
    ''' the number of rows that fit in the parent.
    ''' </summary>
    Private m_iMaxDropItems As Integer = 10
    Private m_eButtonStyle As fsButton.Themes
    Private m_objButtonColour As Color
    Private m_objButtonTextColour As Color
    Private m_arrButtons As New ArrayList
    Private m_BeepDisabled As Boolean
    ''' <summary>
    ''' Scroll button that the repeat timer presses again on each tick; set on mouse down, cleared
    ''' on mouse up.
    ''' </summary>
    Private m_objRepeatKey As cKey = Nothing
    ''' <summary>
    ''' Selected index into m_arrItems, where -1 means no selection. Readers bound-check it, so an
    ''' out-of-range value only means nothing is drawn or returned.
    ''' </summary>
    Private m_iCurrentArrayPos As Integer = 0
    Private m_bDroppedDown As Boolean = False
    ''' <summary>
    ''' Selection when the list opened; HideDropDown compares against it to decide whether to raise
    ''' the change events.
    ''' </summary>
    Private m_iIndexBeforeDropDown As Integer = -1
    ''' <summary>
    ''' Drives the scroll repeat; its Tick handler runs HandleKey again for m_objRepeatKey.
    ''' </summary>
    Private WithEvents m_RepeatTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Index of the item drawn in the first row of the open list.
    ''' </summary>
    Private m_iTopListIndex As Integer = 0
    Private m_arrDropItems As New ArrayList

#End Region

    ''' <summary>
    ''' Reports when the selected index has changed.
    ''' </summary>
    ''' <param name="sender">The control that reports the event.</param>
    ''' <param name="e">Information about the selection and itemdata values.</param>
    Public Event SelectedIndexChanged(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Reports when the selected value has changed.
    ''' </summary>
    ''' <param name="sender">The control that reports the event.</param>
    ''' <param name="e">Information about the selection and itemdata values.</param>
    Public Event SelectedValueChanged(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Lets SafeInvalidate marshal a call to itself onto the control's thread through Invoke.
    ''' </summary>
    Private Delegate Sub DelegateInvalidate()

    Private m_iLastTickCount As Integer
    Private m_bmpOffscreen As Bitmap = Nothing
    ''' <summary>
    ''' OnPaint holds this lock, so one paint pass cannot overlap another.
    ''' </summary>
    Private m_objPaintLock As New Object
    ''' <summary>
    ''' Selects the offscreen bitmap path in DoOnPaintMessage; the constructor sets it to False.
    ''' </summary>
    Private m_bUseDoubleBuffer As Boolean = True

    Private m_objBackgroundColour As Color = Color.White

    ''' <summary>
    ''' Column layout, with one entry per displayed column holding its width in pixels; column n of
    ''' an item is drawn from entry n - 1.
    ''' </summary>
    Private m_arrCols() As ExtendedListColoum
    Public Structure ExtendedListColoum
        Public lSize As Integer
    End Structure
    ''' <summary>
    ''' BeginUpdate and EndUpdate toggle this. While it is set, OnPaint counts skipped paints in
    ''' m_iSuspendUpdateCount instead of drawing.
    ''' </summary>
    Private m_bSuspendUpdate As Boolean = False
    Private m_iSuspendUpdateCount As Integer = 0
    Private m_bSingleClickSelection As Boolean = True

    ''' <summary>
    ''' When True, a single click on a list row both selects it and closes the list; when False the
    ''' click only selects, and a double click closes.
    ''' </summary>
    Public Property SingleClickSelection() As Boolean
        Get
            SingleClickSelection = m_bSingleClickSelection
        End Get
        Set(ByVal value As Boolean)
            m_bSingleClickSelection = value
        End Set
    End Property

    ''' <summary>
    ''' Releases the offscreen bitmap; DoOnPaintMessage creates a new one on the next paint if
    ''' double buffering is in use.
    ''' </summary>
    Public Sub CleanMemory()
        If (m_bmpOffscreen IsNot Nothing) Then
            Try
                m_bmpOffscreen.Dispose()
            Catch ex As Exception

            End Try
            m_bmpOffscreen = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Measures the pixel width of a string drawn in this control's font face at the given size and
    ''' style. Being the default property, it is read as combo(text, size, style). A null string is
    ''' measured as "X", a size below 1 falls back to the control's font size, and 0 is returned if
    ''' no Graphics object can be created.
    ''' </summary>
    Default Public ReadOnly Property GetCharWidth(ByVal szChars As String, ByVal iSize As Integer, ByVal eStyle As FontStyle) As Single
        Get
            If szChars Is Nothing Then
                szChars = "X"
            End If
            If iSize < 1 Then iSize = CInt(Font.Size)
            Dim objFont As Font = cFonts.GetFont(Font.Name, iSize, eStyle)
            Dim g As Graphics
            Dim bounds As SizeF = New SizeF
            Try
                g = CreateGraphics()
            Catch ex As Exception
                g = Nothing
            End Try
            If g IsNot Nothing Then
                bounds = g.MeasureString(szChars, objFont)
                g.Dispose()
                g = Nothing
            End If
            objFont.Dispose()
            objFont = Nothing
            Return bounds.Width
        End Get
    End Property

    ''' <summary>
    ''' Sets the width of a 1-based column from the measured width of sample text, with the same
    ''' resizing rules as AddCol. Passing Nothing as the style gives FontStyle value 0, which is
    ''' Regular; for example AddColFromChars(2, "0000") makes column 2 as wide as four zeros.
    ''' </summary>
    Public Sub AddColFromChars(ByVal column As Integer, ByVal szCharsForSize As String)
        Dim i As Long
        i = column - 1
        If i = 0 Then
            ReDim m_arrCols(i)
        Else
            ReDim Preserve m_arrCols(i)
        End If
        m_arrCols(i).lSize = CInt(GetCharWidth(szCharsForSize, -1, Nothing))
    End Sub

    ''' <summary>
    ''' InitLPTPorts - fills the list with values of NONE, LPT1, LPT2 etc
    ''' </summary>
    ''' <remarks>
    ''' The ItemData of each entry gives the port number (0 = 'NONE', 1 = 'LPT: 1' etc).
    ''' </remarks>
    Public Sub InitLPTPorts()
        ' Rebuilds the list as a single 400-pixel column, because AddCol(1, ...) discards any
        ' earlier columns. Items.Clear does not touch m_iCurrentArrayPos, so a previous index
        ' carries over and, if it is still in range, selects the new item at that position.
        Me.SuspendLayout()
        AddCol(1, 400)
        Items.Clear()
        Dim objItem As ComboBoxExItem
        objItem = New ComboBoxExItem
        objItem(1) = "NONE"
        objItem.ItemData = 0
        Items.Add(objItem)
        For ipOrt As Integer = 1 To 4
            objItem = New ComboBoxExItem
            objItem(1) = "LPT: " & ipOrt
            objItem.ItemData = ipOrt
            Items.Add(objItem)
        Next
        Me.ResumeLayout()
    End Sub
    ''' <summary>
    ''' BeginUpdate
    ''' </summary>
    Public Sub BeginUpdate()
        ' Not nested: a second BeginUpdate while suspended is ignored, and the first EndUpdate
        ' resumes drawing.
        If Not m_bSuspendUpdate Then
            m_bSuspendUpdate = True
            m_iSuspendUpdateCount = 0
        End If

    End Sub

    ''' <summary>
    ''' EndUpdate
    ''' </summary>
    Public Sub EndUpdate()
        If m_bSuspendUpdate Then
            m_bSuspendUpdate = False
            ' Repaints only if OnPaint was skipped at least once while suspended, so an update
            ' batch that drew no paint requests causes no redraw.
            If m_iSuspendUpdateCount > 0 Then
                Invalidate()
                m_iSuspendUpdateCount = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' AddCol
    ''' </summary>
    Public Sub AddCol(ByVal column As Integer, ByVal size As Integer)
        Dim i As Long
        i = column - 1
        ' Column 1 resets the layout to a single column, since ReDim without Preserve drops every
        ' entry. Higher numbers grow or shrink the array to that many columns and keep the earlier
        ' widths, so columns must be added in order. Example: AddCol(1, 100) then AddCol(2, 50)
        ' draws column 1 from x 0 to 100 and column 2 from x 100 to 150.
        If i = 0 Then
            ReDim m_arrCols(i)
        Else
            ReDim Preserve m_arrCols(i)
        End If
        m_arrCols(i).lSize = size
    End Sub

    ''' <summary>
    ''' Get or set the Background colour.
    ''' </summary>
    Public Property BackgroundColour() As Color
        Get
            Return m_objBackgroundColour
        End Get
        Set(ByVal value As Color)
            ' Repaints only on an actual change.
            If Not m_objBackgroundColour = value Then
                m_objBackgroundColour = value
                Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Get or set the the number of items to show in the drop down.
    ''' </summary>
    Public Property MaxDropItems() As Integer
        Get
            Return (m_iMaxDropItems)
        End Get
        Set(ByVal value As Integer)
            ' No repaint and no clamp; the value takes effect on the next drop, and HandleKey may
            ' lower it again.
            m_iMaxDropItems = value
        End Set
    End Property

    ''' <summary>
    ''' Get or Set the ButtonTextColour on all buttons.
    ''' </summary>
    Public Property ButtonTextColour() As Color
        Get
            Return m_objButtonTextColour
        End Get
        Set(ByVal value As Color)
            If value <> m_objButtonTextColour Then
                m_objButtonTextColour = value
                SafeInvalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Safely invalidates the control.
    ''' </summary>
    Public Sub SafeInvalidate()

        ' When called from another thread, it runs itself again on the control's thread via
        ' Invoke. Any exception from Invoke is swallowed, and that repaint is then lost.
        If Me.InvokeRequired Then
            Dim d As New DelegateInvalidate(AddressOf SafeInvalidate)
            Try
                Me.Invoke(d)
            Catch ex As Exception

            End Try
        Else
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Get or Set the ButtonColour on all buttons.
    ''' </summary>
    Public Property ButtonColour() As Color
        Get
            Return m_objButtonColour
        End Get
        Set(ByVal value As Color)
            If m_objButtonColour <> value Then
                m_objButtonColour = value
                SafeInvalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Empties the list and clears the selection without repainting or raising events.
    ''' </summary>
    Public Sub ClearItem()
        m_iCurrentArrayPos = -1
        m_arrItems.Clear()
    End Sub


    ''' <summary>
    ''' Returns the live list rather than a copy; changes made through it are not repainted
    ''' automatically.
    ''' </summary>
    Public ReadOnly Property Items() As ArrayList
        Get
            Return m_arrItems
        End Get
    End Property

    ''' <summary>
    ''' When False, button presses and text-area clicks play Sounds.DoClick.
    ''' </summary>
    Public Property BeepDisabled() As Boolean
        Get
            Return m_BeepDisabled
        End Get
        Set(ByVal value As Boolean)
            m_BeepDisabled = (value)
        End Set
    End Property

    ''' <summary>
    ''' Theme passed to the button drawer for every button; the control repaints when it changes.
    ''' </summary>
    Public Property ButtonTheme() As fsButton.Themes
        Get
            Return m_eButtonStyle
        End Get
        Set(ByVal value As fsButton.Themes)
            If value <> m_eButtonStyle Then
                m_eButtonStyle = value
                SafeInvalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' SelectFirstItem  Selects the first item in the list.
    ''' </summary>
    Public Sub SelectFirstItem()
        ' Sets the index directly, so no selection events are raised, and only the closed text
        ' area is repainted.
        If (m_arrItems.Count > 0) Then
            m_iCurrentArrayPos = 0
        Else
            m_iCurrentArrayPos = -1
        End If
        InvalidateTextRegion()
    End Sub

    ''' <summary>
    ''' Invalidates the text region.
    ''' </summary>
    Private Sub InvalidateTextRegion()
        ' Limits the repaint to the closed box, so an open list is not redrawn.
        Dim r As Rectangle = Nothing
        r.X = 0
        r.Y = 0
        r.Width = Width
        ' The closed area, from the top down to the closed height.
        r.Height = m_iOriginalHeight
        Invalidate(r)
    End Sub

    ''' <summary>
    ''' Raises the Paint Event
    ''' </summary>
    ''' <param name="e">The object that raised the event</param>
    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        ' While updates are suspended, the paint is counted for EndUpdate and skipped. Exceptions
        ' thrown while drawing are caught and discarded.
        SyncLock (m_objPaintLock)



            If m_bSuspendUpdate Then
                m_iSuspendUpdateCount += 1
                Exit Sub
            End If
            Try
                DoOnPaintMessage(e)
            Catch ex As Exception
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Draws the borders around the control.
    ''' </summary>
    ''' <param name="g">The Graphics object to use</param>
    ''' <remarks>None</remarks>
    Private Sub PaintIt(ByVal g As Graphics, ByVal r As Rectangle)
        ' Draws the whole control from back to front: the closed box frame, the focus rectangle,
        ' enabled buttons touching the clip rectangle, the selected item's text, and then, when
        ' open, the list frame and its visible rows. r is only used to skip buttons outside the
        ' clip; every other part is redrawn on each pass. The brushes, pen and format are created
        ' per call and disposed at the end.
        Dim objButton As cKey
        Dim objRect As Rectangle = Nothing
        Dim objStringFormat As New StringFormat
        Dim objItem As ComboBoxExItem
        Dim szDrawItem As String = String.Empty
        Dim objFrgBrush As New SolidBrush(Me.ForeColor)
        Dim objBrush2 As New SolidBrush(Color.DarkGray)
        Dim objClientBrush As New SolidBrush(Me.BackgroundColour)
        Dim objMouseClickBrush As New SolidBrush(Color.LightBlue)
        Dim newPen As New Pen(Color.Red)
        Dim objDisabledColBrush As New SolidBrush(Color.LightGray)

        newPen.Width = 2
        ' The frame is a dark grey rounded rectangle with a background-coloured one drawn 1 pixel
        ' inside it, leaving a 1-pixel border. It spans the closed height and stops short of the
        ' drop button.
        FillRoundedRectangle(objBrush2, 2, New Rectangle(0, 1, Me.Width - m_iButtonHeight, m_iOriginalHeight - 2), g)
        FillRoundedRectangle(objClientBrush, 2, New Rectangle(1, 2, Me.Width - m_iButtonHeight - 1, m_iOriginalHeight - 4), g)

        If Focused = True Then
            g.DrawRectangle(newPen, New Rectangle(1, 1, Me.Width - m_iButtonHeight - 3, Me.m_iOriginalHeight - 3))
        End If

        ' When scroll buttons are in use, the button column below the closed box is filled light
        ' grey behind them.
        If m_bDroppedDown = True Then
            If Not m_bAllDropDownsShown Then
                FillRoundedRectangle(objDisabledColBrush, 2, New Rectangle(Me.Width - m_iButtonHeight, Me.m_iButtonHeight + 2, Me.Width - 2, Me.Height - 4), g)
            End If
        End If

        ' Text is left aligned and vertically centred in each column cell.
        objStringFormat.Alignment = StringAlignment.Near
        objStringFormat.LineAlignment = StringAlignment.Center

        For Each objButton In m_arrButtons
            If objButton.fsState <> Theme.States.Disabled Then
                If r.IntersectsWith(objButton.ButtonRect) Then DrawKey(Font, objButton, g)
            End If
        Next objButton


        objRect.X = 0
        objRect.Y = 2
        objRect.Width = Me.Width - m_iButtonHeight
        objRect.Height = m_iOriginalHeight - 4

        Dim ipos As Integer = 0


        ' Draws the selected item across the columns, each cell starting where the previous one
        ' ended; widths 100 and 50 put column 2 at x 100. A null cell value is not drawn but still
        ' takes up its width.
        If m_arrItems.Count > 0 Then
            If m_iCurrentArrayPos >= 0 Then
                If m_iCurrentArrayPos < m_arrItems.Count Then

                    objItem = m_arrItems.Item(m_iCurrentArrayPos)


                    If objItem IsNot Nothing Then
                        ipos = 0
                        For ic As Integer = 0 To UBound(m_arrCols)
                            szDrawItem = CStr(objItem(ic + 1))
                            If szDrawItem IsNot Nothing Then g.DrawString(szDrawItem, Font, objFrgBrush, New RectangleF(ipos, 2, m_arrCols(ic).lSize, Me.m_iOriginalHeight - 4), objStringFormat)
                            ipos += m_arrCols(ic).lSize
                        Next
                    End If
                End If
            End If
        End If


        If m_bDroppedDown = True Then

            ' A list with every item shown takes the full width; otherwise it stops at the scroll
            ' button column.
            If m_bAllDropDownsShown = True Then
                FillRoundedRectangle(objBrush2, 2, New Rectangle(0, Me.m_iOriginalHeight + 2, Me.Width, Me.Height - Me.m_iOriginalHeight - 4), g)
                FillRoundedRectangle(objClientBrush, 2, New Rectangle(1, Me.m_iOriginalHeight + 3, Me.Width - 2, Me.Height - Me.m_iOriginalHeight - 6), g)
            Else
                FillRoundedRectangle(objBrush2, 2, New Rectangle(0, Me.m_iOriginalHeight + 2, Me.Width - Me.m_iButtonHeight, Me.Height - Me.m_iOriginalHeight - 4), g)
                FillRoundedRectangle(objClientBrush, 2, New Rectangle(1, Me.m_iOriginalHeight + 3, Me.Width - Me.m_iButtonHeight - 2, Me.Height - Me.m_iOriginalHeight - 6), g)
            End If

            Dim iTTopListIndex As Integer = Me.m_iTopListIndex


            If m_arrItems.Count > 0 Then
                If iTTopListIndex >= 0 Then

                    ' Rows start 2 pixels below the closed box and are m_iOriginalHeight apart;
                    ' each highlight and text cell is 4 pixels shorter than a row.
                    Dim iVPos As Integer = Me.m_iOriginalHeight + 2
                    Dim i As Integer

                    For i = iTTopListIndex To m_arrItems.Count - 1

                        objItem = DirectCast(m_arrItems.Item(i), ComboBoxExItem)

                        ' The selected row gets a light blue highlight before its text is drawn
                        ' over it.
                        If m_iCurrentArrayPos = i Then
                            If m_bAllDropDownsShown Then
                                FillRoundedRectangle(objMouseClickBrush, 2, New Rectangle(1, iVPos, Me.Width - 2, Me.m_iOriginalHeight - 4), g)
                            Else
                                FillRoundedRectangle(objMouseClickBrush, 2, New Rectangle(1, iVPos, Me.Width - Me.m_iButtonHeight - 2, Me.m_iOriginalHeight - 4), g)
                            End If
                        End If
                        If objItem IsNot Nothing Then
                            ipos = 0
                            For ic As Integer = 0 To UBound(m_arrCols)

                                szDrawItem = CStr(objItem(ic + 1))
                                If szDrawItem IsNot Nothing Then g.DrawString(szDrawItem, Font, objFrgBrush, New RectangleF(ipos, iVPos, m_arrCols(ic).lSize, Me.m_iOriginalHeight - 4), objStringFormat)
                                ipos += m_arrCols(ic).lSize
                            Next

                        End If
                        iVPos += Me.m_iOriginalHeight
                        ' Example: with a closed height of 24 and 10 rows the control is 264 high,
                        ' rows start at 26, 50 and so on up to 242, and the loop ends when the
                        ' next start, 266, passes 264.
                        If iVPos > Height Then Exit For
                    Next


                End If

            End If


        End If

        objFrgBrush.Dispose()
        objFrgBrush = Nothing

        objMouseClickBrush.Dispose()
        objMouseClickBrush = Nothing

        objClientBrush.Dispose()
        objClientBrush = Nothing

        objBrush2.Dispose()
        objBrush2 = Nothing
        objDisabledColBrush.Dispose()
        objDisabledColBrush = Nothing
        newPen.Dispose()
        newPen = Nothing

        objStringFormat.Dispose()
        objStringFormat = Nothing
    End Sub

    ''' <summary>
    ''' Turning the wheel towards the user (negative Delta) scrolls an open list down one row; on a
    ''' closed box it moves the selection to the previous item, wrapping from the first item (or
    ''' from none) to the last. The other direction scrolls an open list up, or moves to the next
    ''' item and wraps from the last to the first. Events are raised only when the index changed and
    ''' the item lookup succeeded.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseWheel(e)

        Dim objItem As ComboBoxExItem

        If e.Delta < 0 Then

            If m_bDroppedDown Then
                ' The wheel can advance the top index one step further than the scroll button, up
                ' to Count - MaxDropItems + 1, which matches the clamp in HandleKey.
                If Me.m_iTopListIndex <= m_arrItems.Count - MaxDropItems Then
                    Me.m_iTopListIndex += 1
                    Invalidate()
                    Exit Sub
                End If


            Else
                Dim iPreSelectedIndex As Integer = Me.m_iCurrentArrayPos
                Me.m_iCurrentArrayPos -= 1
                ' From 0 or -1 the index wraps to Count - 1; with an empty list that is -1 again,
                ' so nothing changes.
                If m_iCurrentArrayPos < 0 Then m_iCurrentArrayPos = m_arrItems.Count - 1

                If iPreSelectedIndex <> m_iCurrentArrayPos Then
                    objItem = Nothing

                    Try
                        objItem = DirectCast(m_arrItems.Item(m_iCurrentArrayPos), ComboBoxExItem)


                    Catch ex As Exception
                        objItem = Nothing
                    End Try
                    If objItem IsNot Nothing Then
                        ' Only the closed box needs repainting, since the list is not open in this
                        ' branch.
                        Me.InvalidateTextRegion()

                        RaiseEvent SelectedIndexChanged(Me, Nothing)
                        RaiseEvent SelectedValueChanged(Me, Nothing)
                    End If
                End If
            End If
        Else
            If m_bDroppedDown Then
                If Me.m_iTopListIndex > 0 Then
                    Me.m_iTopListIndex -= 1
                    Invalidate()
                    Exit Sub
                End If

            Else
                Dim iPreSelectedIndex As Integer = Me.m_iCurrentArrayPos
                Me.m_iCurrentArrayPos += 1
                ' With an empty list the index becomes 0, the lookup below throws and is caught,
                ' and no event is raised.
                If m_iCurrentArrayPos > m_arrItems.Count - 1 Then m_iCurrentArrayPos = 0
                If iPreSelectedIndex <> m_iCurrentArrayPos Then
                    objItem = Nothing

                    Try
                        objItem = DirectCast(m_arrItems.Item(m_iCurrentArrayPos), ComboBoxExItem)


                    Catch ex As Exception
                        objItem = Nothing
                    End Try
                    If objItem IsNot Nothing Then
                        Me.InvalidateTextRegion()

                        RaiseEvent SelectedIndexChanged(Me, Nothing)
                        RaiseEvent SelectedValueChanged(Me, Nothing)
                    End If
                End If

            End If
        End If


    End Sub

    ''' <summary>
    ''' Repeats the held scroll press and shortens the next delay. The interval is halved while it
    ''' is at least 100 and set to 100 below that, so from 600 the delays run 300, 150, 75, 100, 50,
    ''' 100, 50 and so on. Turning Enabled off and on restarts the countdown with the new interval.
    ''' </summary>
    Private Sub m_RepeatTimer_Tick(sender As Object, e As System.EventArgs) Handles m_RepeatTimer.Tick
        If m_objRepeatKey IsNot Nothing Then
            HandleKey(m_objRepeatKey)
            m_RepeatTimer.Enabled = False

            ' Decrease interval
            Dim iIntMin As Integer = 100
            Dim iInt As Integer = CInt(m_RepeatTimer.Interval / 2)
            If m_RepeatTimer.Interval >= iIntMin Then
                m_RepeatTimer.Interval = iInt
            Else
                m_RepeatTimer.Interval = iIntMin
            End If
            m_RepeatTimer.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Creates the four buttons on the first call, then lays out the closed box from the current
    ''' Height. The scroll buttons start Disabled and are placed by HandleKey when the list opens,
    ''' and a failed image load leaves objImage as Nothing. The constructor and the Resize handler
    ''' call this; the handler skips it while the list is open, so the grown height is not taken as
    ''' the closed height.
    ''' </summary>
    Private Sub InitButtons()
        Dim objButton As cKey

        If m_arrButtons.Count = 0 Then

            objButton = New cKey
            objButton.eKeyType = cKey.enumButtonType.eUp
            objButton.fsState = Theme.States.Normal
            objButton.eImagePos = Theme.ImagePosition.CentreNoSizing
            Try
                objButton.objImage = cImageCache.LoadResource(My.Resources._1uparrow_32)
            Catch ex As Exception

            End Try

            m_arrButtons.Add(objButton)

            objButton = New cKey
            objButton.eKeyType = cKey.enumButtonType.eDown
            objButton.eImagePos = Theme.ImagePosition.CentreNoSizing
            Try
                objButton.objImage = cImageCache.LoadResource(My.Resources._1downarrow1_32)
            Catch ex As Exception

            End Try
            objButton.fsState = Theme.States.Normal
            m_arrButtons.Add(objButton)

            objButton = New cKey
            objButton.eKeyType = cKey.enumButtonType.eScrollUp
            objButton.eImagePos = Theme.ImagePosition.CentreNoSizing
            Try
                objButton.objImage = cImageCache.LoadResource(My.Resources._1uparrow_32)
            Catch ex As Exception

            End Try
            objButton.fsState = Theme.States.Disabled
            m_arrButtons.Add(objButton)

            objButton = New cKey
            objButton.eKeyType = cKey.enumButtonType.eScrollDown
            objButton.eImagePos = Theme.ImagePosition.CentreNoSizing
            Try
                objButton.objImage = cImageCache.LoadResource(My.Resources._1downarrow1_32)
            Catch ex As Exception

            End Try
            objButton.fsState = Theme.States.Disabled
            m_arrButtons.Add(objButton)

        End If

        ' The current height becomes both the closed height and the drop button size, which makes
        ' the drop button a square at the right edge.
        m_iOriginalHeight = Height
        m_iButtonHeight = m_iOriginalHeight
        For Each objButton In m_arrButtons
            Select Case objButton.eKeyType
                Case cKey.enumButtonType.eUp
                    ' eUp gets an empty rectangle, so the strict hit tests never match it, and
                    ' HandleKey has no action for it either.
                    objButton.SetRect(0, 0, 0, 0)
                Case cKey.enumButtonType.eDown
                    objButton.SetRect(Width - m_iButtonHeight, 0, m_iButtonHeight, m_iButtonHeight)
            End Select
        Next objButton
    End Sub

    ''' <summary>
    ''' Handles Mouse Clicks. If the mouse is clicked over any of the spinner buttons,
    ''' puts the spinner button into a mousedown state, and starts the repeat timer.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        ' Handles left presses in three stages: enabled buttons first; then, if none was hit and
        ' the list is open, the rows; and then, if still nothing was hit, the text area of the
        ' closed box, which acts like the drop button. Pressing a scroll button also arms the
        ' repeat timer.
        MyBase.OnMouseDown(e)

        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            If Not Focused Then
                Focus()
                Invalidate()
            End If


            ' Click on drop down
            Dim iHits As Integer = 0
            For Each objButton As cKey In m_arrButtons
                If objButton.fsState <> Theme.States.Disabled Then
                    ' The strict comparisons exclude the button's edge pixels.
                    If e.X > objButton.XPos And e.X < objButton.X2Pos And e.Y > objButton.YPos And e.Y < objButton.Y2Pos Then

                        iHits += 1

                        ' A button already shown as pressed is not handled again, so one press
                        ' acts once.
                        If objButton.fsState <> Theme.States.MouseDown Then
                            objButton.fsState = Theme.States.MouseDown
                            HandleKey(objButton)

                            If m_BeepDisabled = False Then
                                Sounds.DoClick()
                            End If

                            Dim bRepeatKey As Boolean

                            If objButton.eKeyType = cKey.enumButtonType.eScrollDown Then
                                bRepeatKey = True
                            End If


                            If objButton.eKeyType = cKey.enumButtonType.eScrollUp Then
                                bRepeatKey = True
                            End If

                            If bRepeatKey Then
                                m_objRepeatKey = objButton

                                m_RepeatTimer.Interval = MIN_INTERVAL
                                m_RepeatTimer.Enabled = True
                            End If
                            Invalidate(objButton.ButtonRect)
                        End If


                    Else
                        ' Any other enabled button that was left pressed is returned to Normal.
                        If objButton.fsState <> Theme.States.Normal Then
                            objButton.fsState = Theme.States.Normal
                            Invalidate(objButton.ButtonRect)
                        End If

                    End If
                End If
            Next

            ' No button was hit, so when the list is open the visible rows are tested next.
            If iHits = 0 Then
                If m_bDroppedDown Then

                    Dim iTTopListIndex As Integer = Me.m_iTopListIndex
                    Dim objItem As ComboBoxExItem
                    Dim objRect As Rectangle = Nothing
                    If m_arrItems.Count > 0 Then
                        If iTTopListIndex >= 0 Then

                            Dim iVPos As Integer = Me.m_iOriginalHeight + 2
                            Dim i As Integer

                            For i = iTTopListIndex To m_arrItems.Count - 1

                                objItem = DirectCast(m_arrItems.Item(i), ComboBoxExItem)

                                ' Row hit areas follow PaintIt's row layout but exclude the scroll
                                ' button column and the 4-pixel gap at the bottom of each row.
                                objRect = New Rectangle(0, iVPos, Me.Width - Me.m_iButtonHeight, Me.m_iOriginalHeight - 4)
                                If (e.X > (objRect.X) And e.X < (objRect.X + objRect.Width) And e.Y > (objRect.Y) And e.Y < (objRect.Y + objRect.Height)) Then
                                    Me.m_iCurrentArrayPos = i
                                    iHits += 1
                                    ' With single-click selection the click also goes through
                                    ' DoDblClick, which closes the list; otherwise the row is only
                                    ' selected and a double click closes it.
                                    If Not SingleClickSelection Then Exit For
                                    DoDblClick(e)
                                    Exit For
                                End If

                                iVPos += Me.m_iOriginalHeight
                                If iVPos > Height Then Exit For
                            Next

                        End If

                    End If
                    If iHits > 0 Then Invalidate()
                End If
            End If


            ' Click on text

            If iHits = 0 Then
                ' Click on drop down

                Dim objRect As Rectangle = New Rectangle(0, 0, Width - m_iButtonHeight - 3, m_iOriginalHeight - 3)
                ' A hit in the text area opens or closes the list exactly as the drop button does,
                ' by running HandleKey on the eDown button.
                If (e.X > (objRect.X) And e.X < (objRect.X + objRect.Width) And e.Y > (objRect.Y) And e.Y < (objRect.Y + objRect.Height)) Then
                    For Each objButton As cKey In m_arrButtons
                        If objButton.eKeyType = cKey.enumButtonType.eDown Then

                            HandleKey(objButton)

                            If m_BeepDisabled = False Then
                                Sounds.DoClick()
                            End If
                        End If
                    Next

                End If
            End If


        End If
    End Sub
    ''' <summary>
    ''' Closes the open list when the point lies on a visible row, using the same row layout as
    ''' OnMouseDown. It does not change the selection itself: the preceding mouse down already set
    ''' it, and HideDropDown raises the change events if it differs from the index at opening.
    ''' </summary>
    Private Sub DoDblClick(e As MouseEventArgs)

        Dim iRowsHit As Integer = 0
        If m_bDroppedDown Then


            Dim iTTopListIndex As Integer = Me.m_iTopListIndex
            Dim objItem As ComboBoxExItem
            Dim objRect As Rectangle = Nothing
            If m_arrItems.Count > 0 Then
                If iTTopListIndex >= 0 Then

                    Dim iVPos As Integer = Me.m_iOriginalHeight + 2
                    Dim i As Integer

                    For i = iTTopListIndex To m_arrItems.Count - 1

                        objItem = DirectCast(m_arrItems.Item(i), ComboBoxExItem)

                        objRect = New Rectangle(0, iVPos, Me.Width - Me.m_iButtonHeight, Me.m_iOriginalHeight - 4)
                        If (e.X > (objRect.X) And e.X < (objRect.X + objRect.Width) And e.Y > (objRect.Y) And e.Y < (objRect.Y + objRect.Height)) Then
                            iRowsHit += 1
                            Exit For
                        End If

                        iVPos += Me.m_iOriginalHeight
                        If iVPos > Height Then Exit For
                    Next

                End If
            End If
            If iRowsHit > 0 Then
                HideDropDown()
                Invalidate()
            End If
        End If

    End Sub
    ''' <summary>
    ''' A double click closes the list only when single-click selection is off, because otherwise
    ''' the first click has already closed it.
    ''' </summary>
    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)

        If Not SingleClickSelection Then

            DoDblClick(e)

        End If
    End Sub
    ''' <summary>
    ''' Handles Mouse Clicks.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        ' Releasing the mouse button stops any scroll repeat and restores the first-repeat
        ' interval for the next press.
        m_objRepeatKey = Nothing
        m_RepeatTimer.Interval = MIN_INTERVAL
        m_RepeatTimer.Enabled = False

        For Each objButton As cKey In m_arrButtons
            If objButton.fsState <> Theme.States.Disabled Then
                If objButton.fsState <> Theme.States.Normal Then
                    objButton.fsState = Theme.States.Normal
                    Invalidate(objButton.ButtonRect)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Handles mouse moves
    ''' If the mouse is clicked over any of the spinner buttons, puts the spinner 
    ''' button into a mousedown state
    ''' </summary>
    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        ' Dragging with the left button held presses each enabled button the pointer enters,
        ' calling HandleKey once per entry, and releases the buttons it leaves. Entering a button
        ' here does not arm the repeat timer, and a timer armed in OnMouseDown keeps running until
        ' OnMouseUp.
        If e.Button = System.Windows.Forms.MouseButtons.Left Then

            For Each objButton As cKey In m_arrButtons
                If objButton.fsState <> Theme.States.Disabled Then
                    If e.X > objButton.XPos And e.X < objButton.X2Pos And e.Y > objButton.YPos And e.Y < objButton.Y2Pos Then


                        If objButton.fsState <> Theme.States.MouseDown Then
                            objButton.fsState = Theme.States.MouseDown
                            HandleKey(objButton)

                            If m_BeepDisabled = False Then
                                Sounds.DoClick()
                            End If


                            Invalidate(objButton.ButtonRect)
                        End If


                    Else
                        If objButton.fsState <> Theme.States.Normal Then
                            objButton.fsState = Theme.States.Normal
                            Invalidate(objButton.ButtonRect)
                        End If

                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' ItemData of the selected item converted to Long. It is 0 when nothing is selected or the
    ''' conversion fails, which cannot be told apart from an item whose data is 0, such as the first
    ''' entry of InitComPorts.
    ''' </summary>
    Public ReadOnly Property LongSelectedItemData() As Long
        Get
            Dim result As Long = 0

            Dim m As ComboBoxExItem = Me.SelectedItem
            If m IsNot Nothing Then
                Try
                    result = CLng(m.ItemData)

                Catch ex As Exception
                    ' e.g. InvalidCastException
                    result = 0
                End Try
            End If

            Return result


        End Get
    End Property

    ''' <summary>
    ''' Get or Set the ItemData of the selected item.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property SelectedItemData() As Object
        Get
            ' Backup plan - let's see if the application is interested in the selected
            ' combobox item at least.

            Dim m As ComboBoxExItem = Me.SelectedItem
            If m IsNot Nothing Then
                Return m.ItemData
            End If

            Return Nothing
        End Get

        Set(value As Object)

            ' In any case, the properties of the combobox item are the best guess
            ' if there is no ItemData assigned to the combobox.

            If TypeOf (value) Is String Then

                ' Strings match each item's ItemData text without regard to case, so "com1"
                ' matches data "COM1", and the first match is selected. This branch does not
                ' repaint.
                For n As Integer = 0 To Items.Count - 1

                    Dim m As ComboBoxExItem = DirectCast(Items(n), ComboBoxExItem)

                    If m.ItemData IsNot Nothing Then

                        If (m.ItemData.ToString().ToUpper() = value.ToString().ToUpper()) Then
                            SelectedIndex = n
                            Exit For
                        End If
                    End If
                Next

            Else

                ' Other values use Visual Basic's late-bound equality on Object, so numbers of
                ' different types can match; an Integer 9600 equals a Long 9600. A comparison that
                ' throws counts as no match, and no match leaves the selection unchanged. Neither
                ' branch raises the change events.
                Dim bFound As Boolean = False
                For n As Integer = 0 To Items.Count - 1

                    Dim m As ComboBoxExItem = DirectCast(Items(n), ComboBoxExItem)

                    If m.ItemData IsNot Nothing Then

                        Try
                            If (m.ItemData = value) Then
                                bFound = True
                            End If
                        Catch ex As Exception
                            ' e.g. InvalidArgumentException and InvalidCastException
                            bFound = False
                        End Try

                        If (bFound = True) Then
                            SelectedIndex = n
                            Exit For
                        End If
                    End If
                Next

                If (bFound = True) Then

                    Me.SafeInvalidate()
                End If

            End If

        End Set
    End Property

    ''' <summary>
    ''' Same lookup as SelectedItemData but on ItemData2, with no string branch and no Try around
    ''' the comparison, so a comparison that throws reaches the caller; setting it does not repaint.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property SelectedItemData2() As Object
        Get
            ' Backup plan - let's see if the application is interested in the selected
            ' combobox item at least.

            Dim m As ComboBoxExItem = Me.SelectedItem
            If m IsNot Nothing Then
                Return m.ItemData2
            End If

            Return Nothing
        End Get

        Set(value As Object)
            For n As Integer = 0 To Items.Count - 1

                Dim m As ComboBoxExItem = DirectCast(Items(n), ComboBoxExItem)

                If m.ItemData2 IsNot Nothing Then
                    If (m.ItemData2 = value) Then
                        SelectedIndex = n
                        Exit For
                    End If
                End If
            Next
        End Set
    End Property
    ''' <summary>
    ''' Get or Set the Selected Index.
    ''' </summary>
    Public Property SelectedIndex() As Integer
        Get
            Return m_iCurrentArrayPos
        End Get
        Set(value As Integer)
            ' Any value below the item count is stored, including -1 to clear the selection;
            ' larger values are ignored. Setting it neither repaints nor raises the change events.
            If m_iCurrentArrayPos <> value Then
                If value < m_arrItems.Count Then m_iCurrentArrayPos = value
            End If
        End Set

    End Property

    ''' <summary>
    ''' Fills the list with three alignment choices whose ItemData is the matching StringAlignment,
    ''' using the same single 400-pixel column reset as InitLPTPorts.
    ''' </summary>
    Public Sub InitStringAlignMent()
        Me.SuspendLayout()
        Me.AddCol(1, 400)
        Me.Items.Clear()

        Dim objItem As ComboBoxExItem
        objItem = New ComboBoxExItem
        objItem(1) = "Left"
        objItem.ItemData = StringAlignment.Near
        Me.Items.Add(objItem)
        objItem = New ComboBoxExItem
        objItem(1) = "Right"
        objItem.ItemData = StringAlignment.Far
        Me.Items.Add(objItem)
        objItem = New ComboBoxExItem
        objItem(1) = "Center"
        objItem.ItemData = StringAlignment.Center
        Me.Items.Add(objItem)

        Me.ResumeLayout()
    End Sub
    ''' <summary>
    ''' Fills the list with standard serial baud rates, each stored both as the shown text and as an
    ''' Integer ItemData.
    ''' </summary>
    Public Sub InitBaudRates()

        Me.SuspendLayout()
        Me.AddCol(1, 400)
        Me.Items.Clear()
        Dim objItem As ComboBoxExItem
        objItem = New ComboBoxExItem
        objItem(1) = "1200"
        objItem.ItemData = 1200
        Me.Items.Add(objItem)
        objItem = New ComboBoxExItem
        objItem(1) = "2400"
        objItem.ItemData = 2400
        Me.Items.Add(objItem)
        objItem = New ComboBoxExItem
        objItem(1) = "4800"
        objItem.ItemData = 4800
        Me.Items.Add(objItem)
        objItem = New ComboBoxExItem
        objItem(1) = "9600"
        objItem.ItemData = 9600
        Me.Items.Add(objItem)

        objItem = New ComboBoxExItem
        objItem(1) = "14400"
        objItem.ItemData = 14400
        Me.Items.Add(objItem)

        objItem = New ComboBoxExItem
        objItem(1) = "19200"
        objItem.ItemData = 19200
        Me.Items.Add(objItem)

        objItem = New ComboBoxExItem
        objItem(1) = "38400"
        objItem.ItemData = 38400
        Me.Items.Add(objItem)


        objItem = New ComboBoxExItem
        objItem(1) = "57600"
        objItem.ItemData = 57600
        Me.Items.Add(objItem)
        objItem = New ComboBoxExItem
        objItem(1) = "115200"
        objItem.ItemData = 115200
        Me.Items.Add(objItem)

        Me.ResumeLayout()
    End Sub
    ''' <summary>
    ''' Selects the first item whose ItemData and ItemData2 both equal the given values. And
    ''' evaluates both comparisons, items with no ItemData are skipped, and no match leaves the
    ''' selection as it is.
    ''' </summary>
    Public Sub SelectItem(itemData1 As Integer, itemData2 As Integer)
        For n As Integer = 0 To Items.Count - 1

            Dim m As ComboBoxExItem = DirectCast(Items(n), ComboBoxExItem)

            If m.ItemData IsNot Nothing AndAlso (m.ItemData = itemData1 And m.ItemData2 = itemData2) Then
                SelectedIndex = n
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills the list with a none entry of ItemData 0, whose text the caller may choose, followed
    ''' by COM: 1 to COM: 20 with ItemData 1 to 20.
    ''' </summary>
    Public Sub InitComPorts(Optional szNoneText As String = "NONE")
        Me.SuspendLayout()
        Me.AddCol(1, 400)
        Me.Items.Clear()
        Dim objItem As ComboBoxExItem
        objItem = New ComboBoxExItem
        objItem(1) = szNoneText
        objItem.ItemData = 0
        Me.Items.Add(objItem)
        For ipOrt As Integer = 1 To 20
            objItem = New ComboBoxExItem
            objItem(1) = "COM: " & ipOrt
            objItem.ItemData = ipOrt
            Me.Items.Add(objItem)
        Next
        Me.ResumeLayout()
    End Sub
    ''' <summary>
    ''' Reports whether any item carries the given ItemData, with the same matching rules as the
    ''' SelectedItemData setter: case-insensitive text for strings, late-bound equality otherwise,
    ''' and a throwing comparison counted as no match.
    ''' </summary>
    Public ReadOnly Property HasItemData(objItemData As Object) As Boolean
        Get

            Dim result As Boolean = False

            If TypeOf (objItemData) Is String Then

                For n As Integer = 0 To Items.Count - 1

                    Dim m As ComboBoxExItem = DirectCast(Items(n), ComboBoxExItem)


                    If m.ItemData IsNot Nothing Then
                        If (m.ItemData.ToString().ToUpper() = objItemData.ToString().ToUpper()) Then
                            result = True
                            Exit For
                        End If
                    End If
                Next
            Else
                For n As Integer = 0 To Items.Count - 1

                    Dim m As ComboBoxExItem = DirectCast(Items(n), ComboBoxExItem)


                    If m.ItemData IsNot Nothing Then

                        Try
                            If (m.ItemData = objItemData) Then
                                result = True
                            End If
                        Catch ex As Exception
                            ' e.g. InvalidArgumentException and InvalidCastException
                            result = False
                        End Try

                        If result = True Then
                            Exit For
                        End If
                    End If
                Next

            End If

            Return result

        End Get
    End Property


    ''' <summary>
    ''' Returns the selected item, or Nothing when the index is out of range or the entry is not a
    ''' ComboBoxExItem.
    ''' </summary>
    Public Property SelectedItem() As ComboBoxExItem
        Get
            Dim objItem As ComboBoxExItem = Nothing

            If m_iCurrentArrayPos > -1 Then
                If m_iCurrentArrayPos < m_arrItems.Count Then
                    Try
                        objItem = DirectCast(m_arrItems.Item(m_iCurrentArrayPos), ComboBoxExItem)


                    Catch ex As Exception
                    End Try
                End If
            End If

            Return objItem


        End Get
        Set(value As ComboBoxExItem)
            ' The setter finds an entry equal to value and writes value back at that position. It
            ' does not change which item is selected, and a value not in the list is ignored.
            Dim iItemPos As Integer = m_arrItems.IndexOf(value)
            If iItemPos >= 0 Then
                m_arrItems.Item(iItemPos) = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Handles the key passed into the routine.
    ''' </summary>
    ''' <param name="objKey">The key to handle</param>
    ''' <remarks>None</remarks>
    Private Sub HandleKey(objKey As cKey)

        ' Acts on a button press: eDown opens the list, or closes it if it is open; the scroll
        ' buttons move the top row by one; eUp does nothing. It is called from mouse down, mouse
        ' move, the text-area click and the repeat timer.
        Select Case objKey.eKeyType

            Case cKey.enumButtonType.eUp


            Case cKey.enumButtonType.eDown

                If Not m_bDroppedDown Then

                    ' Brings the control above its siblings so the grown list is drawn over them.
                    Me.BringToFront()
                    m_bDroppedDown = True
                    m_iIndexBeforeDropDown = m_iCurrentArrayPos

                    If m_arrItems.Count < MaxDropItems Then
                        MaxDropItems = m_arrItems.Count
                    End If
                    ' The open height is the closed box plus one row per visible item; with a
                    ' closed height of 24 and 10 rows it is 24 + 240 = 264.
                    Dim iNewHeight As Integer = m_iOriginalHeight + (m_iOriginalHeight * MaxDropItems)

                    Dim iMaxBottom As Integer = -1
                    If Parent IsNot Nothing Then
                        ' The list must end 20 pixels above the parent's bottom edge. Without a
                        ' parent, iMaxBottom stays -1 and no limit applies.
                        iMaxBottom = Parent.Height - 20
                    End If
                    If iMaxBottom > -1 Then
                        ' Example: a closed height of 24, 10 rows, Top 50 and a parent 300 high
                        ' give a limit of 280. Since 50 + 264 passes it, the loop below counts 8
                        ' rows (50 + 216 = 266 fits, 50 + 240 = 290 does not), and the height
                        ' becomes 216.
                        If (Top + iNewHeight) > iMaxBottom Then
                            ' Reduce the number of visible items so the list fits inside the parent
                            System.Threading.Thread.Sleep(0)
                            Dim iRowsThatFit As Integer = 0
                            iNewHeight = m_iOriginalHeight
                            For i = 1 To MaxDropItems
                                iNewHeight += m_iOriginalHeight
                                If (Top + iNewHeight) > iMaxBottom Then Exit For
                                iRowsThatFit += 1
                            Next
                            ' As with the short-list cap above, the fitted count replaces MaxDropItems
                            ' for later drops.
                            MaxDropItems = iRowsThatFit
                            iNewHeight = m_iOriginalHeight + (m_iOriginalHeight * MaxDropItems)
                        End If
                    End If

                    ' Height is still the closed height at this point, so the loop below ends
                    ' after its first pass, and only the row at m_iTopListIndex counts as visible.
                    Dim bSelectionVisible As Boolean = False
                    Dim iVPos As Integer = Me.m_iOriginalHeight + 2

                    m_bAllDropDownsShown = False

                    For i = Me.m_iTopListIndex To m_arrItems.Count - 1
                        If m_iCurrentArrayPos = i Then bSelectionVisible = True
                        iVPos += Me.m_iOriginalHeight
                        If iVPos > Height Then Exit For
                    Next

                    If bSelectionVisible = False Then
                        ' Scrolls so the selection is the first visible row, clamped near the end.
                        ' Example: 30 items, 10 rows and selection 25 give a top index of 21.
                        ' With no selection (-1) the list starts at its first row.
                        Me.m_iTopListIndex = Math.Max(0, m_iCurrentArrayPos)
                        If m_arrItems.Count <= m_iMaxDropItems Then
                            m_bAllDropDownsShown = True
                            Me.m_iTopListIndex = 0
                        Else
                            If Me.m_iTopListIndex > m_arrItems.Count - m_iMaxDropItems Then Me.m_iTopListIndex = m_arrItems.Count - m_iMaxDropItems + 1
                        End If
                    End If

                    ' Applies the all-shown rule even when the selection was found visible, so a
                    ' short list starts at its first item.
                    If m_arrItems.Count <= m_iMaxDropItems Then
                        m_bAllDropDownsShown = True
                        Me.m_iTopListIndex = 0
                    End If

                    ' Scroll buttons sit in the button column below the drop button: up at the top
                    ' of the list, and down ending at the list's bottom. With 5 or more rows each
                    ' is two rows tall; with a closed height of 24 and 10 rows, up covers y 24 to
                    ' 72 and down covers y 216 to 264.
                    If Not m_bAllDropDownsShown Then

                        For Each objKey In m_arrButtons

                            Select Case objKey.eKeyType

                                Case cKey.enumButtonType.eScrollUp

                                    If Me.MaxDropItems >= 5 Then
                                        objKey.SetRect(Width - (m_iButtonHeight), m_iButtonHeight, m_iButtonHeight, Me.m_iButtonHeight * 2)
                                    Else
                                        objKey.SetRect(Width - (m_iButtonHeight), Me.m_iButtonHeight, m_iButtonHeight, Me.m_iButtonHeight)
                                    End If
                                    objKey.fsState = Theme.States.Normal

                                Case cKey.enumButtonType.eScrollDown
                                    If Me.MaxDropItems >= 5 Then
                                        objKey.SetRect(Width - (m_iButtonHeight), iNewHeight - (Me.m_iButtonHeight * 2), m_iButtonHeight, Me.m_iButtonHeight * 2)
                                    Else
                                        objKey.SetRect(Width - (m_iButtonHeight), iNewHeight - (Me.m_iButtonHeight), m_iButtonHeight, Me.m_iButtonHeight)
                                    End If
                                    objKey.fsState = Theme.States.Normal

                            End Select

                        Next objKey
                    End If
                    ' Set last: m_bDroppedDown is already True, so the Resize this triggers skips
                    ' InitButtons and the closed height is kept.
                    Height = iNewHeight

                Else
                    HideDropDown()
                End If


            Case cKey.enumButtonType.eScrollDown
                ' Scrolling down stops when the last item reaches the bottom row; with 30 items
                ' and 10 rows the top index goes no higher than 20, showing items 20 to 29.
                If Me.m_iTopListIndex <= m_arrItems.Count - MaxDropItems - 1 Then
                    Me.m_iTopListIndex += 1
                    Invalidate()
                End If


            Case cKey.enumButtonType.eScrollUp
                If Me.m_iTopListIndex > 0 Then
                    Me.m_iTopListIndex -= 1
                    Invalidate()
                End If


        End Select
    End Sub

    ''' <summary>
    ''' Closes the list and raises both change events when the selection differs from the one at
    ''' opening. It disables the scroll buttons so they are neither drawn nor hit-tested, and
    ''' restores the closed height. It does nothing when the list is already closed, so LostFocus
    ''' can call it at any time.
    ''' </summary>
    Private Sub HideDropDown()
        If m_bDroppedDown Then
            m_bDroppedDown = False
            If Me.m_iIndexBeforeDropDown <> Me.m_iCurrentArrayPos Then
                RaiseEvent SelectedIndexChanged(Me, Nothing)
                RaiseEvent SelectedValueChanged(Me, Nothing)
            End If
            For Each objButton As cKey In m_arrButtons

                Select Case objButton.eKeyType

                    Case cKey.enumButtonType.eScrollUp

                        objButton.fsState = Theme.States.Disabled

                    Case cKey.enumButtonType.eScrollDown
                        objButton.fsState = Theme.States.Disabled

                End Select

            Next objButton
            ' m_bDroppedDown was cleared first, so the Resize this triggers runs InitButtons again
            ' with the closed height.
            Height = m_iOriginalHeight

        End If
    End Sub

    ''' <summary>
    ''' Hands the button's rectangle, state and image, together with the control's theme and
    ''' colours, to the shared theme drawer.
    ''' </summary>
    Private Sub DrawKey(objfont As Font, objKey As cKey, e As Graphics)

        Theme.cUtils.DrawButton(e, objKey.szKeyText, String.Empty, String.Empty, Me.ButtonTheme, objKey.ButtonRect.X, objKey.ButtonRect.Y, objKey.ButtonRect.Width, objKey.ButtonRect.Height, objKey.fsState, ButtonColour, ButtonTextColour, False, objKey.eImagePos, objKey.objImage, False, objfont, False, Theme.TextAlignment.Centre, Nothing, Nothing)

    End Sub


    ''' <summary>
    ''' The constructor of the class.
    ''' Initialises the control, and any variables that can be set.
    ''' </summary>
    Public Sub New()

        ' One column of width 0 until AddCol or AddColFromChars sets a layout, so PaintIt's column
        ' loop has a valid bound before any layout is set.
        ReDim m_arrCols(0)

        m_bUseDoubleBuffer = False

        ' User painting with framework double buffering; while m_bUseDoubleBuffer is False, these
        ' styles are the only buffering in use.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Runs after InitializeComponent, so the button layout uses the height the control has at
        ' that point.
        InitButtons()

    End Sub

    ''' <summary>
    ''' Losing focus closes an open list, raising the change events if the selection moved, and
    ''' repaints to remove the red focus frame.
    ''' </summary>
    Private Sub UpDownEx_LostFocus(sender As Object, e As EventArgs) Handles Me.LostFocus
        HideDropDown()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Drops a cached offscreen bitmap of the wrong size so the next paint recreates it. The closed
    ''' box is laid out again only while the list is closed, since opening and closing the list set
    ''' the height themselves.
    ''' </summary>
    Private Sub UpDownEx_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If m_bmpOffscreen IsNot Nothing Then
            If m_bmpOffscreen.Size <> Size Then
                Try
                    m_bmpOffscreen.Dispose()
                Catch ex As Exception

                End Try
                m_bmpOffscreen = Nothing

            End If
        End If

        If Not m_bDroppedDown Then
            InitButtons()
        End If
    End Sub

    ''' <summary>
    ''' With m_bUseDoubleBuffer set, this draws into a cached bitmap the size of the client area,
    ''' which first goes through ClearControlBackground and then PaintIt before DrawImage copies it
    ''' to the screen. Otherwise PaintIt draws straight onto the paint Graphics.
    ''' </summary>
    Private Sub DoOnPaintMessage(e As PaintEventArgs)

        If m_bUseDoubleBuffer Then
            If m_bmpOffscreen Is Nothing Then
                Try
                    m_bmpOffscreen = New Bitmap(ClientSize.Width, ClientSize.Height)
                Catch ex As Exception

                End Try
            End If

            Dim g As Graphics
            Try
                g = Graphics.FromImage(m_bmpOffscreen)
            Catch ex As Exception
                g = Nothing
            End Try

            ClearControlBackground(g, BackColor, Parent, Bounds)

            PaintIt(g, e.ClipRectangle)

            DrawImage(e.Graphics, m_bmpOffscreen)

            g.Dispose()
            g = Nothing

        Else

            PaintIt(e.Graphics, e.ClipRectangle)

        End If
    End Sub

    ''' <summary>
    ''' Background painting is skipped while updates are suspended, and also when an offscreen
    ''' bitmap exists, because that path calls ClearControlBackground itself.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(e As System.Windows.Forms.PaintEventArgs)
        If Not m_bSuspendUpdate Then
            If m_bmpOffscreen Is Nothing Then
                Try
                    MyBase.OnPaintBackground(e)
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

End Class
End Namespace
