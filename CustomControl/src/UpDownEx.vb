' Implements a Windows Forms control that shows one selected entry from a list of UpDownExArgs
' items and lets the user step through it with painted buttons, the mouse wheel or, in the
' drop-down layout, a list that opens below the closed row. InitButtons records the closed height
' and lays out the buttons for the chosen ButtonPosition. PaintIt draws the buttons, the current
' text and, when the list is open, its rows, storing each row's rectangle on its item so that the
' mouse handlers can hit-test it later. Button presses go through HandleKey, which either moves
' the selection with wrap-around or opens and closes the list, and a timer repeats the held button
' at shrinking intervals. Every selection change passes through SetIndex, which raises
' onValueChanged; button and wheel steps also raise onButtonPressed.
Imports CustomControl.Theme


Namespace CustomControl
Public Class UpDownEx
    Inherits Control
    ''' <summary>
    ''' Holds the UpDownExArgs items in display order; m_iCurrentArrayPos indexes into it.
    ''' </summary>
    Private m_arrText As New ArrayList
    ''' <summary>
    ''' Side length of the buttons in pixels, set by InitButtons from the closed height and the
    ''' layout; in the drop-down layout it equals the closed height.
    ''' </summary>
    Private m_iButtonHeight As Integer = 0
    ''' <summary>
    ''' Height of the closed control, also used as the row spacing of the open list. The Resize
    ''' handler skips InitButtons while the list is open, so this keeps the closed value while the
    ''' control is taller.
    ''' </summary>
    Private m_iOriginalHeight As Integer = 0
    ''' <summary>
    ''' Number of rows the open list is sized for. Opening the list may lower it to fit the parent,
    ''' and the lowered value stays for later openings.
    ''' </summary>
    Private m_iMaxDropItems As Integer = 10
    Private m_eButtonStyle As fsButton.Themes
    Private m_objButtonColour As Color
    Private m_objButtonTextColour As Color
    ''' <summary>
    ''' Holds the four cKey buttons that InitButtons creates once: up, down, scroll up and scroll
    ''' down.
    ''' </summary>
    Private m_arrButtons As New ArrayList
    Private m_BeepDisabled As Boolean
    ''' <summary>
    ''' Button repeated by the timer while it is held; Nothing makes the Tick handler do nothing.
    ''' </summary>
    Private m_objRepeatKey As cKey = Nothing
    ''' <summary>
    ''' Index of the selected item, or -1 for none; it starts at 0, so the first seeded item is
    ''' selected from the start.
    ''' </summary>
    Private m_iCurrentArrayPos As Integer = 0
    ''' <summary>
    ''' True while the list is open; the Resize handler and HideDropDown depend on it being set or
    ''' cleared before Height changes.
    ''' </summary>
    Private m_bDroppedDown As Boolean = False
    Private WithEvents m_RepeatTimer As New Timer
    ''' <summary>
    ''' Index of the item drawn in the first row of the open list.
    ''' </summary>
    Private m_iTopListIndex As Integer = 0
    Private m_arrDropItems As New ArrayList
    Private m_iLastTickCount As Integer
    ''' <summary>
    ''' Offscreen bitmap for the double-buffered paint path; it is created lazily and dropped on a
    ''' size change or by CleanMemory.
    ''' </summary>
    Private m_bmpOffscreen As Bitmap = Nothing
    ''' <summary>
    ''' Serialises OnPaint calls.
    ''' </summary>
    Private m_objPaintLock As New Object
    ''' <summary>
    ''' Chooses between painting through m_bmpOffscreen and painting straight to the paint event's
    ''' Graphics; the constructor turns it off.
    ''' </summary>
    Private m_bUseDoubleBuffer As Boolean = True

    Private m_objBackgroundColour As Color = Color.White
    ''' <summary>
    ''' Raised after a button press, a held-button repeat or a wheel step has moved the selection
    ''' onto an item, carrying that item.
    ''' </summary>
    Public Event onButtonPressed(ByVal sender As Object, ByVal e As UpDownExArgs)
    ''' <summary>
    ''' Raised by SetIndex whenever the index changes to a position that holds an item; a button
    ''' step raises it before onButtonPressed.
    ''' </summary>
    Public Event onValueChanged(ByVal sender As Object, ByVal e As UpDownExArgs)

    ''' <summary>
    ''' Releases the offscreen bitmap and ignores errors from Dispose; the next double-buffered
    ''' paint creates a new one at the current client size.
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
    ''' Fill colour of the closed area and the list background; assigning the colour it already has
    ''' skips the repaint.
    ''' </summary>
    Public Property BackgroundColour() As Color
        Get
            Return m_objBackgroundColour
        End Get
        Set(ByVal value As Color)
            If m_objBackgroundColour = value Then
                Return
            End If
            m_objBackgroundColour = value
            Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Read when the list opens, to size it, and by the scroll limits; setting it neither repaints
    ''' nor resizes a list that is already open.
    ''' </summary>
    Public Property MaxDropItems() As Integer
        Get
            Return m_iMaxDropItems
        End Get
        Set(ByVal value As Integer)
            m_iMaxDropItems = value
        End Set
    End Property
    Private m_eButtonPos As eButtonPos
    ''' <summary>
    ''' Button layouts: up and down buttons above and below the text, stacked at the left, stacked
    ''' at the right, or a single drop button at the right that opens a list.
    ''' </summary>
    Public Enum eButtonPos As Byte
        eTopBottom
        eLeft
        eRight
        eDropDown
    End Enum
    ''' <summary>
    ''' Changing the layout reruns InitButtons so that the button rectangles and m_iButtonHeight
    ''' match the new layout before the repaint.
    ''' </summary>
    Public Property ButtonPosition() As eButtonPos
        Get
            Return m_eButtonPos
        End Get
        Set(ByVal value As eButtonPos)
            If value = m_eButtonPos Then
                Return
            End If
            m_eButtonPos = value
            Me.InitButtons()
            Invalidate()
        End Set
    End Property
    Public Property ButtonTextColour() As Color
        Get
            Return m_objButtonTextColour
        End Get
        Set(ByVal value As Color)
            If value = m_objButtonTextColour Then
                Return
            End If
            m_objButtonTextColour = value
            SafeInvalidate()
        End Set
    End Property
    Private Delegate Sub DelegateInvalidate()

    ''' <summary>
    ''' Repaints from any thread: called off the control's thread, it re-enters itself on the UI
    ''' thread through Invoke, and any exception from Invoke is ignored.
    ''' </summary>
    Public Sub SafeInvalidate()
        If MyBase.InvokeRequired = True Then
            Dim d As New DelegateInvalidate(AddressOf SafeInvalidate)
            Try
                MyBase.Invoke(d)
            Catch ex As Exception
            End Try
        Else
            MyBase.Invalidate()
        End If
    End Sub

    Public Property ButtonColour() As Color
        Get
            Return m_objButtonColour
        End Get
        Set(ByVal value As Color)
            If m_objButtonColour = value Then
                Return
            End If
            m_objButtonColour = value
            SafeInvalidate()
        End Set
    End Property

    ''' <summary>
    ''' Deselects before emptying the list; SetIndex(-1) raises no onValueChanged because there is
    ''' no item at -1.
    ''' </summary>
    Public Sub ClearItem()
        Me.SetIndex(-1)
        m_arrText.Clear()
    End Sub

    ''' <summary>
    ''' Appends without changing the selection or repainting.
    ''' </summary>
    Public Sub AddItem(ByVal objItem As UpDownExArgs)
        m_arrText.Add(objItem)
    End Sub
    ''' <summary>
    ''' Returns the live list, so changes made through it bypass SetIndex, the events and any
    ''' repaint.
    ''' </summary>
    Public ReadOnly Property Items As ArrayList
        Get
            Return m_arrText
        End Get
    End Property

    ''' <summary>
    ''' Single point for changing the selection. It does nothing when x equals the current index;
    ''' otherwise it stores x without a range check and raises onValueChanged only when x falls
    ''' inside the list, so -1 or an out-of-range step stays silent.
    ''' </summary>
    Private Sub SetIndex(ByVal x As Integer)
        Dim objItem As UpDownExArgs
        If m_iCurrentArrayPos = x Then Return
        m_iCurrentArrayPos = x
        objItem = Me.SelectedItem
        If objItem IsNot Nothing Then
            RaiseEvent onValueChanged(Me, objItem)
        End If
    End Sub
    ''' <summary>
    ''' Finds objSearchItem by reference, not by text. It selects the item and repaints the closed
    ''' area only when the item is not already selected, and returns its index; an item not in the
    ''' list returns -1 and leaves the selection alone.
    ''' </summary>
    Public Function SelectItem(ByVal objSearchItem As UpDownExArgs) As Integer
        Dim objStatus As UpDownExArgs

        For x = 0 To m_arrText.Count - 1
            objStatus = m_arrText(x)
            If objStatus IsNot Nothing Then
                If objStatus Is objSearchItem Then
                    If m_iCurrentArrayPos <> x Then
                        Me.SetIndex(x)
                        Me.InvalidateTextRegion()
                    End If
                    Return x
                End If
            End If
        Next
        Return -1
    End Function
    Public Property BeepDisabled() As Boolean
        Get
            Return m_BeepDisabled
        End Get
        Set(ByVal value As Boolean)
            m_BeepDisabled = value
        End Set
    End Property
    Public Property ButtonTheme() As fsButton.Themes
        Get
            Return m_eButtonStyle
        End Get
        Set(ByVal value As fsButton.Themes)
            If value = m_eButtonStyle Then
                Return
            End If
            m_eButtonStyle = value
            SafeInvalidate()
        End Set
    End Property
    ''' <summary>
    ''' Selected item, or Nothing when the list is empty or the index is -1 or past the end.
    ''' </summary>
    Public ReadOnly Property SelectedItem() As UpDownExArgs
        Get
            If m_arrText.Count > 0 AndAlso _
                      m_iCurrentArrayPos >= 0 AndAlso _
                      m_iCurrentArrayPos < m_arrText.Count Then
                Return m_arrText(m_iCurrentArrayPos)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Replaces the items with one per integer from iMin to iMax inclusive, with both text and data
    ''' set to the number; iMin above iMax leaves the list empty. The selection index is not reset,
    ''' so it now refers to the same position in the new list.
    ''' </summary>
    Public Sub InitRange(ByVal iMin As Integer, ByVal iMax As Integer)
        Dim x As Integer
        Dim objItem As UpDownExArgs

        m_arrText.Clear()
        For x = iMin To iMax
            objItem = New UpDownExArgs(x.ToString, x)
            m_arrText.Add(objItem)
        Next
    End Sub
    ''' <summary>
    ''' Like the overload above, but also selects the item equal to iSelectValue, raising
    ''' onValueChanged; when iSelectValue lies outside the range the index is left as it was. For
    ''' example, InitRange(1, 12, 6) selects index 5.
    ''' </summary>
    Public Sub InitRange(ByVal iMin As Integer, ByVal iMax As Integer, ByVal iSelectValue As Integer)
        Dim x As Integer
        Dim objItem As UpDownExArgs

        m_arrText.Clear()
        For x = iMin To iMax
            objItem = New UpDownExArgs(x.ToString, x)
            m_arrText.Add(objItem)
            If x = iSelectValue Then
                Me.SetIndex(m_arrText.Count - 1)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Fills the list with 21 years, from ten before to ten after the current year.
    ''' </summary>
    Public Sub InitYears()
        Dim iBase As Integer
        Dim iLast As Integer

        iBase = DateTime.Now.Year - 10
        iLast = DateTime.Now.Year + 10

        Me.InitRange(iBase, iLast)
    End Sub
    ''' <summary>
    ''' Fills the list with 101 years, from a hundred years ago up to the current year.
    ''' </summary>
    Public Sub InitYearsDOB()
        Dim iBase As Integer
        Dim iLast As Integer

        iBase = DateTime.Now.Year - 100
        iLast = DateTime.Now.Year

        Me.InitRange(iBase, iLast)
    End Sub
    ''' <summary>
    ''' Numeric view of the selection, based on the item's text rather than its ItemData.
    ''' </summary>
    Public Property Value() As Long
        Get
            Dim szText As String
            Dim lValue As Long

            szText = String.Empty

            If m_arrText.Count > 0 AndAlso _
                         m_iCurrentArrayPos >= 0 AndAlso _
                         m_iCurrentArrayPos < m_arrText.Count Then
                szText = CType(m_arrText(m_iCurrentArrayPos), UpDownExArgs).Text
            End If
            ' When nothing is selected, or the text is something CLng cannot convert such as
            ' "abc", the result is 0.
            lValue = 0
            Try
                lValue = CLng(szText)
            Catch ex As Exception
                lValue = 0
            End Try
            Return lValue
        End Get
        Set(ByVal value As Long)
            Dim x As Integer

            ' Selects the first item whose text equals the number's string form, so Value = 5
            ' matches text "5" but not "05". With no match the selection stays as it was and no
            ' event is raised.
            For x = 0 To m_arrText.Count - 1
                If CType(m_arrText(x), UpDownExArgs).Text = value.ToString Then
                    If m_iCurrentArrayPos = x Then
                        Return
                    End If
                    Me.SetIndex(x)
                    InvalidateTextRegion()
                    Return
                End If
            Next
        End Set
    End Property
    ''' <summary>
    ''' Selects index 0, or -1 for an empty list, and repaints the closed area even when nothing
    ''' changed.
    ''' </summary>
    Public Sub SelectFirstItem()
        If m_arrText.Count > 0 Then
            SetIndex(0)
        Else
            SetIndex(-1)
        End If
        Me.InvalidateTextRegion()
    End Sub
    ''' <summary>
    ''' Repaints only the closed row, which is enough when just the current text changed; an open
    ''' list is not redrawn by this.
    ''' </summary>
    Private Sub InvalidateTextRegion()
        Dim objRect As New Rectangle
        objRect.X = 0
        objRect.Y = 0
        objRect.Width = Me.Width
        ' The closed area, from the top down to the closed height.
        objRect.Height = m_iOriginalHeight
        Me.Invalidate(objRect)
    End Sub
    ''' <summary>
    ''' Paints under m_objPaintLock and swallows any exception from painting, so a failing draw
    ''' leaves the area unpainted instead of throwing.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        SyncLock m_objPaintLock
            Try
                DoOnPaintMessage(e)
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Draws the whole control into g: the closed background and focus border, the enabled buttons
    ''' that meet the clip rectangle r, the current text in the area the layout leaves free and,
    ''' when the list is open, the visible rows. It also stores each drawn row's rectangle in the
    ''' item's m_objDropRec, which OnMouseDown and DoDblClick use for hit testing.
    ''' </summary>
    Private Sub PaintIt(ByVal g As System.Drawing.Graphics, ByVal r As System.Drawing.Rectangle)
        Dim objKey As cKey
        Dim objStringRect As New Rectangle
        Dim x As Integer
        Dim objStrFormat As New StringFormat
        Dim szText As String
        Dim fsForeground As SolidBrush
        Dim fsBackground As SolidBrush
        Dim fsSelectBackground As SolidBrush
        Dim fsBorderPen As Pen
        Dim sbDropped As SolidBrush
        Dim objItem As UpDownExArgs
        Dim iTop As Integer

        szText = String.Empty
        fsForeground = New SolidBrush(ForeColor)


        fsBackground = New SolidBrush(BackgroundColour)
        fsSelectBackground = New SolidBrush(Color.LightBlue)
        fsBorderPen = New Pen(Color.Red)
        sbDropped = New SolidBrush(Color.LightGray)

        fsBorderPen.Width = 2

        ' Fills the closed row with a one-pixel inset at top and bottom; the focus border below is
        ' drawn over the same rectangle.
        FillRoundedRectangle(fsBackground, 2, New Rectangle(0, 1, Me.Width, m_iOriginalHeight - 2), g)
        If Focused = True Then
            g.DrawRectangle(fsBorderPen, New Rectangle(0, 1, Me.Width, m_iOriginalHeight - 2))
        End If
        ' Shades the column on the right, under the closed row, where the scroll buttons sit while
        ' the list is open.
        If m_bDroppedDown Then
            FillRoundedRectangle(sbDropped, 2, New Rectangle(Me.Width - m_iButtonHeight, m_iButtonHeight + 2, _
                          Me.Width - 2, Me.Height - 4), g)
        End If

        objStrFormat.Alignment = StringAlignment.Center
        objStrFormat.LineAlignment = StringAlignment.Center

        ' Skipping disabled buttons hides the scroll buttons while the list is shut, and buttons
        ' outside the clip rectangle are not redrawn.
        For Each objKey In m_arrButtons
            If objKey.fsState <> Theme.States.Disabled AndAlso r.IntersectsWith(objKey.ButtonRect) Then
                Me.DrawKey(Me.Font, objKey, g)
            End If
        Next

        ' Text area for each layout. With top and bottom buttons 20 high on a 70-high control, the
        ' text takes rows 20 to 50; the side layouts take the full height minus one button width,
        ' and the drop-down layout insets the text 2 pixels at top and bottom.
        Select Case Me.ButtonPosition
            Case eButtonPos.eTopBottom
                objStringRect.X = 0
                objStringRect.Y = m_iButtonHeight
                objStringRect.Width = Me.Width
                objStringRect.Height = m_iOriginalHeight - (m_iButtonHeight * 2)
            Case eButtonPos.eLeft
                objStringRect.X = m_iButtonHeight
                objStringRect.Y = 0
                objStringRect.Width = Me.Width - m_iButtonHeight
                objStringRect.Height = m_iOriginalHeight
            Case eButtonPos.eRight
                objStringRect.X = 0
                objStringRect.Y = 0
                objStringRect.Width = Me.Width - m_iButtonHeight
                objStringRect.Height = m_iOriginalHeight
            Case eButtonPos.eDropDown
                objStringRect.X = 0
                objStringRect.Y = 2
                objStringRect.Width = Me.Width - m_iButtonHeight
                objStringRect.Height = m_iOriginalHeight - 4
        End Select

        ' Empty text is drawn when no valid item is selected.
        If m_arrText.Count > 0 AndAlso _
                  m_iCurrentArrayPos >= 0 AndAlso _
                  m_iCurrentArrayPos < m_arrText.Count Then

            objItem = m_arrText(m_iCurrentArrayPos)
            szText = objItem.Text
        End If
        g.DrawString(szText, (Me.Font), fsForeground, objStringRect, objStrFormat)

        ' Paint the drop items.
        If m_bDroppedDown Then
            ' List background, from just under the closed row to the bottom of the control,
            ' leaving the button column free.
            FillRoundedRectangle(fsBackground, 2, New Rectangle(0, m_iOriginalHeight + 2, Me.Width - m_iButtonHeight, Me.Height - m_iOriginalHeight - 4), g)
            x = m_iTopListIndex
            iTop = m_iOriginalHeight + 2

            If m_arrText.Count > 0 AndAlso _
                    x >= 0 Then
                x = m_iTopListIndex
                iTop = m_iOriginalHeight + 2
                ' Rows are spaced one closed height apart and drawn 4 pixels shorter. With a
                ' 30-high closed row, rows start at 32, 62, 92 and so on, and the loop stops after
                ' drawing the row whose next start would lie below the control.
                For x = x To m_arrText.Count - 1
                    objItem = m_arrText(x)
                    objItem.m_objDropRec.X = 0
                    objItem.m_objDropRec.Y = iTop
                    objItem.m_objDropRec.Width = Me.Width - m_iButtonHeight
                    objItem.m_objDropRec.Height = m_iOriginalHeight - 4
                    ' The selected item gets a light blue highlight behind its text.
                    If m_iCurrentArrayPos = x Then
                        FillRoundedRectangle(fsSelectBackground, 2, objItem.m_objDropRec, g)
                    End If
                    g.DrawString(objItem.Text, (Me.Font), fsForeground, objItem.m_objDropRec, objStrFormat)
                    iTop += m_iOriginalHeight
                    If iTop > Me.Height Then Exit For
                Next
            End If

        End If


        ' Disposes the brushes, pen and format that were created for this paint.
        fsForeground.Dispose()
        fsForeground = Nothing

        fsSelectBackground.Dispose()
        fsSelectBackground = Nothing

        fsBackground.Dispose()
        fsBackground = Nothing

        sbDropped.Dispose()
        sbDropped = Nothing

        fsBorderPen.Dispose()
        fsBorderPen = Nothing

        objStrFormat.Dispose()
        objStrFormat = Nothing

    End Sub
    ''' <summary>
    ''' While the list is open the wheel scrolls the visible rows. Otherwise it steps the selection
    ''' with wrap-around: a negative Delta lowers the index and a positive one raises it.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        If e.Delta < 0 Then
            ' Down
            If m_bDroppedDown Then
                ' The top index can go no higher than Count - MaxDropItems + 1; with 20 items and
                ' 10 rows it stops at 11.
                If m_iTopListIndex <= m_arrText.Count - MaxDropItems Then
                    m_iTopListIndex += 1
                    Invalidate()
                End If
                Return
            End If
            Dim iOldPos As Integer = m_iCurrentArrayPos
            ' Index 0 first goes to -1, which raises nothing, and then wraps to the last item;
            ' with 10 items, 0 becomes 9.
            SetIndex(m_iCurrentArrayPos - 1)
            If m_iCurrentArrayPos < 0 Then
                SetIndex(m_arrText.Count - 1)
            End If
            ' onButtonPressed fires only when the index really moved and points at an item, so a
            ' one-item list raises nothing.
            If iOldPos <> m_iCurrentArrayPos Then
                Dim objItem As UpDownExArgs = Nothing
                Try
                    objItem = CType(m_arrText.Item(m_iCurrentArrayPos), UpDownExArgs)
                Catch ex As Exception
                    objItem = Nothing
                End Try
                If objItem IsNot Nothing Then
                    RaiseEvent onButtonPressed(Me, m_arrText.Item(m_iCurrentArrayPos))
                    Me.InvalidateTextRegion()
                End If

            End If
        Else
            If m_bDroppedDown Then
                ' Scrolling up stops at the first row.
                If m_iTopListIndex > 0 Then
                    m_iTopListIndex -= 1
                    Invalidate()
                End If
                Return
            End If
            ' Up
            Dim iOldPos As Integer = m_iCurrentArrayPos
            ' Stepping past the last item wraps to 0, for example from 9 to 0 in a 10-item list.
            SetIndex(m_iCurrentArrayPos + 1)
            If m_iCurrentArrayPos > m_arrText.Count - 1 Then
                SetIndex(0)
            End If
            If iOldPos <> m_iCurrentArrayPos Then
                Dim objItem As UpDownExArgs = Nothing
                Try
                    objItem = CType(m_arrText.Item(m_iCurrentArrayPos), UpDownExArgs)
                Catch ex As Exception
                    objItem = Nothing
                End Try
                If objItem IsNot Nothing Then
                    RaiseEvent onButtonPressed(Me, m_arrText.Item(m_iCurrentArrayPos))
                    Me.InvalidateTextRegion()
                End If

            End If

        End If
    End Sub
    ''' <summary>
    ''' Repeats the held button and speeds up as it goes. The first tick comes 1001 ms after the
    ''' press; each tick halves an interval of 100 or more and otherwise sets it to 100. CInt rounds
    ''' halves to even, so the intervals run 1001, 500, 250, 125, 62, and then alternate between 100
    ''' and 50.
    ''' </summary>
    Private Sub m_RepeatTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_RepeatTimer.Tick
        If m_objRepeatKey IsNot Nothing Then
            Me.HandleKey(m_objRepeatKey)
            m_RepeatTimer.Enabled = False
            Dim iMinimum As Integer = 100
            Dim iNewVal As Integer
            iNewVal = CInt(m_RepeatTimer.Interval / 2)
            If m_RepeatTimer.Interval >= iMinimum Then
                m_RepeatTimer.Interval = iNewVal
            Else
                m_RepeatTimer.Interval = iMinimum
            End If
            m_RepeatTimer.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Creates the four buttons on the first call only, then on every call records the current
    ''' Height as the closed height and places the up and down buttons for the layout. The scroll
    ''' buttons start disabled and are placed only when the list opens.
    ''' </summary>
    Private Sub InitButtons()
        Dim objKey As cKey
        Dim iButtonHeight As Integer = 0

        If m_arrButtons.Count = 0 Then
            objKey = New cKey()
            objKey.eKeyType = cKey.enumButtonType.eUp
            objKey.fsState = Theme.States.Normal
            objKey.eImagePos = Theme.ImagePosition.CentreNoSizing
            Try
                objKey.objImage = cImageCache.LoadResource(My.Resources._1uparrow_32)
            Catch ex As Exception

            End Try
            m_arrButtons.Add(objKey)


            objKey = New cKey()
            objKey.eKeyType = cKey.enumButtonType.eDown
            objKey.eImagePos = Theme.ImagePosition.CentreNoSizing
            Try
                objKey.objImage = cImageCache.LoadResource(My.Resources._1downarrow1_32)
            Catch ex As Exception

            End Try
            objKey.fsState = Theme.States.Normal
            m_arrButtons.Add(objKey)


            objKey = New cKey()
            objKey.eKeyType = cKey.enumButtonType.eScrollUp
            objKey.eImagePos = Theme.ImagePosition.CentreNoSizing
            Try
                objKey.objImage = cImageCache.LoadResource(My.Resources._1uparrow_32)
            Catch ex As Exception

            End Try
            objKey.fsState = Theme.States.Disabled
            m_arrButtons.Add(objKey)


            objKey = New cKey()
            objKey.eKeyType = cKey.enumButtonType.eScrollDown
            objKey.eImagePos = Theme.ImagePosition.CentreNoSizing
            Try
                objKey.objImage = cImageCache.LoadResource(My.Resources._1downarrow1_32)
            Catch ex As Exception

            End Try
            objKey.fsState = Theme.States.Disabled
            m_arrButtons.Add(objKey)


        End If

        ' The Resize handler skips InitButtons while the list is open, so on a resize this records
        ' the closed height.
        m_iOriginalHeight = Me.Height

        Select Case Me.ButtonPosition
            Case eButtonPos.eTopBottom
                ' Each button takes 1/3.5 of the height: a 70-high control gets full-width buttons
                ' 20 high at the top and the bottom.
                iButtonHeight = CInt((m_iOriginalHeight / 3.5))
                m_iButtonHeight = iButtonHeight
                For Each objKey In m_arrButtons
                    Select Case objKey.eKeyType
                        Case cKey.enumButtonType.eUp
                            objKey.SetRect(0, 0, Me.Width, m_iButtonHeight)
                        Case cKey.enumButtonType.eDown
                            objKey.SetRect(0, Me.Height - m_iButtonHeight, Me.Width, m_iButtonHeight)
                    End Select
                Next
            Case eButtonPos.eLeft
                ' Two square buttons of half the height are stacked at the left; a 40-high control
                ' gets 20 by 20 buttons at y 0 and y 20.
                iButtonHeight = CInt(m_iOriginalHeight / 2)
                m_iButtonHeight = iButtonHeight
                For Each objKey In m_arrButtons
                    Select Case objKey.eKeyType
                        Case cKey.enumButtonType.eUp
                            objKey.SetRect(0, 0, iButtonHeight, m_iButtonHeight)
                        Case cKey.enumButtonType.eDown
                            objKey.SetRect(0, iButtonHeight, iButtonHeight, m_iButtonHeight)
                    End Select
                Next
            Case eButtonPos.eRight
                ' Same as the left layout, but aligned to the right edge.
                iButtonHeight = CInt(m_iOriginalHeight / 2)
                m_iButtonHeight = iButtonHeight
                For Each objKey In m_arrButtons
                    Select Case objKey.eKeyType
                        Case cKey.enumButtonType.eUp
                            objKey.SetRect(Me.Width - iButtonHeight, 0, iButtonHeight, m_iButtonHeight)
                        Case cKey.enumButtonType.eDown
                            objKey.SetRect(Me.Width - iButtonHeight, iButtonHeight, iButtonHeight, m_iButtonHeight)
                    End Select
                Next
            Case eButtonPos.eDropDown
                ' The up button gets an empty rectangle, so it is never drawn or hit, and the down
                ' button becomes a square drop button as tall as the control at the right edge.
                m_iButtonHeight = m_iOriginalHeight
                For Each objKey In m_arrButtons
                    Select Case objKey.eKeyType
                        Case cKey.enumButtonType.eUp
                            objKey.SetRect(0, 0, 0, 0)
                        Case cKey.enumButtonType.eDown
                            objKey.SetRect(Me.Width - m_iButtonHeight, 0, m_iButtonHeight, m_iButtonHeight)
                    End Select
                Next
        End Select
    End Sub
    ''' <summary>
    ''' Takes focus on a left click, then hit-tests every enabled button with exclusive edges. A
    ''' newly pressed button acts once through HandleKey, clicks unless BeepDisabled is set and arms
    ''' the repeat timer, while the other buttons go back to Normal. When no button was hit and the
    ''' list is open, the click selects the row under the pointer.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If Focused = False Then
                Focus()
                Invalidate()
            End If
            Dim objKey As cKey
            Dim iCount As Integer = 0
            Dim bRepeat As Boolean

            For Each objKey In m_arrButtons
                If objKey.fsState <> Theme.States.Disabled Then
                    If e.X > objKey.XPos And e.X < objKey.X2Pos And _
                                    e.Y > objKey.YPos And e.Y < objKey.Y2Pos Then
                        iCount += 1
                        ' A button already shown as pressed is not acted on again.
                        If objKey.fsState <> Theme.States.MouseDown Then
                            objKey.fsState = Theme.States.MouseDown
                            Me.HandleKey(objKey)
                            If m_BeepDisabled = False Then
                                Sounds.DoClick()
                            End If
                            ' In the drop-down layout only the scroll buttons repeat, so holding
                            ' the drop button does not open and close the list over and over.
                            If Me.ButtonPosition <> eButtonPos.eDropDown Then
                                m_objRepeatKey = objKey
                                m_RepeatTimer.Interval = 1001
                                m_RepeatTimer.Enabled = True
                            Else
                                If objKey.eKeyType = cKey.enumButtonType.eScrollDown Then
                                    bRepeat = True
                                End If
                                If objKey.eKeyType = cKey.enumButtonType.eScrollUp Then
                                    bRepeat = True
                                End If
                                If bRepeat Then
                                    m_objRepeatKey = objKey
                                    m_RepeatTimer.Interval = 1001
                                    m_RepeatTimer.Enabled = True
                                End If
                            End If
                            Invalidate(objKey.ButtonRect)
                        End If
                    Else
                        If objKey.fsState <> Theme.States.Normal Then
                            objKey.fsState = Theme.States.Normal
                            Invalidate(objKey.ButtonRect)
                        End If
                    End If
                End If
            Next
            ' Row rectangles come from the last PaintIt, so they match what is on screen. A hit
            ' selects the row through SetIndex but leaves the list open; a double click closes it.
            If iCount = 0 And m_bDroppedDown Then
                Dim objItem As UpDownExArgs
                Dim iTop As Integer
                Dim x As Integer

                x = m_iTopListIndex


                If m_arrText.Count > 0 AndAlso _
                             x >= 0 Then
                    iTop = m_iOriginalHeight + 2
                    For x = x To m_arrText.Count - 1
                        objItem = m_arrText(x)
                        If e.X > objItem.m_objDropRec.X And e.X < objItem.m_objDropRec.X + objItem.m_objDropRec.Width And _
                                               e.Y > objItem.m_objDropRec.Y And e.Y < objItem.m_objDropRec.Y + objItem.m_objDropRec.Height Then
                            ' Has been selected.
                            SetIndex(x)
                            iCount += 1
                            Exit For
                        End If

                        ' The same stop rule as in PaintIt keeps the search to the rows that were
                        ' drawn.
                        iTop += m_iOriginalHeight
                        If iTop > Me.Height Then Exit For
                    Next
                End If

                If iCount > 0 Then
                    Me.Invalidate()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Closes the open list when a double click lands on a row; the clicks that make up the double
    ''' click have already selected that row in OnMouseDown. A double click elsewhere, or with the
    ''' list shut, does nothing.
    ''' </summary>
    Private Sub DoDblClick(ByVal e As System.Windows.Forms.MouseEventArgs)

        Dim iCount As Integer = 0

        ' Handle the drop down list.
        If m_bDroppedDown Then
            Dim objItem As UpDownExArgs
            Dim x As Integer

            x = m_iTopListIndex


            If m_arrText.Count > 0 AndAlso _
                     x >= 0 Then

                For x = x To m_arrText.Count - 1
                    objItem = m_arrText(x)
                    If e.X > objItem.m_objDropRec.X And e.X < objItem.m_objDropRec.X + objItem.m_objDropRec.Width And _
                                         e.Y > objItem.m_objDropRec.Y And e.Y < objItem.m_objDropRec.Y + objItem.m_objDropRec.Height Then
                        ' Has been selected.
                        iCount += 1
                        Exit For
                    End If

                Next
            End If
        End If


        If iCount > 0 Then
            Me.HideDropDown()
            Me.Invalidate()
        End If
    End Sub
    Protected Overrides Sub OnMouseDoubleClick(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        DoDblClick(e)


    End Sub
    ''' <summary>
    ''' Ends any repeat, restores the first-repeat delay and returns every enabled button to Normal,
    ''' repainting only the buttons that changed.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim objKey As cKey
        m_objRepeatKey = Nothing
        m_RepeatTimer.Interval = 1001
        m_RepeatTimer.Enabled = False
        For Each objKey In m_arrButtons
            If objKey.fsState <> Theme.States.Disabled Then
                If objKey.fsState <> Theme.States.Normal Then
                    objKey.fsState = Theme.States.Normal
                    Invalidate(objKey.ButtonRect)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' While the left button is held, sliding onto a button presses it as OnMouseDown does and
    ''' sliding off returns it to Normal; in the drop-down layout no button repeats on this path.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim objKey As cKey
        If e.Button = Windows.Forms.MouseButtons.Left Then
            For Each objKey In m_arrButtons
                If objKey.fsState <> Theme.States.Disabled Then
                    If e.X > objKey.XPos And e.X < objKey.X2Pos And e.Y > objKey.YPos And _
                                    e.Y < objKey.Y2Pos Then
                        If objKey.fsState <> Theme.States.MouseDown Then
                            objKey.fsState = Theme.States.MouseDown
                            HandleKey(objKey)
                            If m_BeepDisabled = False Then
                                Sounds.DoClick()
                            End If
                            If ButtonPosition <> eButtonPos.eDropDown Then
                                m_objRepeatKey = objKey
                                m_RepeatTimer.Interval = 1001
                                m_RepeatTimer.Enabled = True
                            End If
                            Invalidate(objKey.ButtonRect)
                        End If
                    Else
                        If objKey.fsState <> Theme.States.Normal Then
                            objKey.fsState = Theme.States.Normal
                            Invalidate(objKey.ButtonRect)
                        End If
                    End If
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Performs one button action. In the three stepping layouts, up raises the index and down
    ''' lowers it, both with wrap-around, and a real move onto an item raises onButtonPressed. In
    ''' the drop-down layout the down button toggles the list and the scroll buttons move the first
    ''' visible row by one.
    ''' </summary>
    Private Sub HandleKey(ByVal objKey As cKey)
        Dim iOldPos As Integer
        If ButtonPosition <> eButtonPos.eDropDown Then
            iOldPos = m_iCurrentArrayPos
            Select Case objKey.eKeyType
                Case cKey.enumButtonType.eUp
                    ' Stepping past the end wraps to 0; the out-of-range SetIndex in between
                    ' raises nothing.
                    SetIndex(m_iCurrentArrayPos + 1)
                    If m_iCurrentArrayPos > m_arrText.Count - 1 Then
                        SetIndex(0)
                    End If
                Case cKey.enumButtonType.eDown
                    SetIndex(m_iCurrentArrayPos - 1)
                    If m_iCurrentArrayPos < 0 Then
                        SetIndex(m_arrText.Count - 1)
                    End If
            End Select
            If iOldPos <> m_iCurrentArrayPos Then
                Dim objItem As UpDownExArgs = Nothing
                Try
                    objItem = CType(m_arrText.Item(m_iCurrentArrayPos), UpDownExArgs)
                Catch ex As Exception
                    objItem = Nothing
                End Try
                If objItem IsNot Nothing Then
                    RaiseEvent onButtonPressed(Me, m_arrText.Item(m_iCurrentArrayPos))
                    Me.InvalidateTextRegion()
                End If
            End If
            Return
        End If
        ' Drop down.
        Select Case objKey.eKeyType
            Case cKey.enumButtonType.eDown
                If m_bDroppedDown Then
                    Me.HideDropDown()
                Else
                    ' Drop down.
                    m_bDroppedDown = True
                    ' Needs to be dropped down.
                    Dim iBottom As Integer
                    ' The open height is MaxDropItems rows of the closed height, the closed row
                    ' counting as one of them; with a 30-high row and 10 rows the control grows to
                    ' 300.
                    iBottom = m_iOriginalHeight * MaxDropItems
                    Dim iParentHeight As Integer = -1
                    If Parent IsNot Nothing Then
                        iParentHeight = Parent.Height - 20 ' Allow for the frame.
                    End If
                    ' When the open control would reach past the parent's usable height,
                    ' MaxDropItems is lowered to the number of rows that fit, and the lowered
                    ' value is kept for later openings.
                    If iParentHeight > -1 AndAlso _
                                Me.Top + iBottom > iParentHeight Then
                        Threading.Thread.Sleep(0)
                        Dim iNewMaxDropItems As Integer = 0

                        iBottom = Me.Top + m_iOriginalHeight
                        ' Counts how many rows fit below the closed row inside the parent. With a
                        ' 40 high row at Top 0 and iParentHeight 300, counting stops once (n + 1) *
                        ' 40 passes 300, which gives 6.
                        For iItem As Integer = 1 To MaxDropItems
                            iBottom += m_iOriginalHeight
                            If iBottom > iParentHeight Then Exit For
                            iNewMaxDropItems += 1
                        Next
                        MaxDropItems = iNewMaxDropItems
                        iBottom = m_iOriginalHeight * MaxDropItems
                    End If

                    ' Scroll up sits just below the closed row and scroll down at the bottom of
                    ' the open height, both in the button column; switching them to Normal makes
                    ' them drawn and clickable.
                    For Each objKey In m_arrButtons
                        Select Case objKey.eKeyType
                            Case cKey.enumButtonType.eScrollUp
                                objKey.SetRect(Me.Width - m_iButtonHeight, m_iButtonHeight, m_iButtonHeight, m_iButtonHeight)
                                objKey.fsState = Theme.States.Normal
                            Case cKey.enumButtonType.eScrollDown
                                objKey.SetRect(Me.Width - m_iButtonHeight, iBottom - m_iButtonHeight, m_iButtonHeight, m_iButtonHeight)
                                objKey.fsState = Theme.States.Normal
                        End Select
                    Next
                    ' Find out if the listbox needs scrolling.
                    Dim bCurrentFound As Boolean = False
                    Dim iTop As Integer
                    Dim x As Integer

                    x = m_iTopListIndex
                    iTop = m_iOriginalHeight + 2
                    For x = x To m_arrText.Count - 1
                        If m_iCurrentArrayPos = x Then
                            bCurrentFound = True
                        End If
                        iTop += m_iOriginalHeight
                        If iTop > Me.Height Then Exit For
                    Next

                    If bCurrentFound = False Then
                        ' With no current item (-1) the list starts at its first row.
                        m_iTopListIndex = Math.Max(0, m_iCurrentArrayPos)
                        ' Keeps the list from scrolling past its end. For example, with 20 items,
                        ' 10 rows and current item 15, 15 is more than 10, so the top index
                        ' becomes 11. A list shorter than that starts at 0.
                        If m_iTopListIndex > m_arrText.Count - MaxDropItems Then
                            m_iTopListIndex = Math.Max(0, m_arrText.Count - MaxDropItems + 1)
                        End If
                    End If

                    ' Setting Height raises Resize, but m_bDroppedDown is already True, so the
                    ' handler skips InitButtons and m_iOriginalHeight and the button layout keep
                    ' their closed values.
                    Me.Height = iBottom
                End If

            Case cKey.enumButtonType.eScrollDown
                ' Same limit as the wheel: the top index stops at Count - MaxDropItems + 1.
                If m_iTopListIndex <= m_arrText.Count - MaxDropItems Then
                    m_iTopListIndex += 1
                    Invalidate()
                End If
            Case cKey.enumButtonType.eScrollUp
                If m_iTopListIndex > 0 Then
                    m_iTopListIndex -= 1
                    Invalidate()
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Closes the list: it disables both scroll buttons so they are neither drawn nor hit, then
    ''' restores the closed height. The flag is cleared first, so the Resize that follows reruns
    ''' InitButtons at the closed height.
    ''' </summary>
    Private Sub HideDropDown()
        If m_bDroppedDown = False Then
            Return
        End If
        m_bDroppedDown = False
        For Each objKey As cKey In m_arrButtons
            Select Case objKey.eKeyType
                Case cKey.enumButtonType.eScrollUp
                    objKey.fsState = Theme.States.Disabled
                Case cKey.enumButtonType.eScrollDown
                    objKey.fsState = Theme.States.Disabled
            End Select
        Next
        Me.Height = m_iOriginalHeight
    End Sub
    ''' <summary>
    ''' Draws one button through Theme.cUtils.DrawButton at its rectangle, with its state and image
    ''' and the control's button theme and colours.
    ''' </summary>
    Private Sub DrawKey(ByVal objfont As Font, ByVal objKey As cKey, ByVal e As System.Drawing.Graphics)
        Dim x, y As Integer
        x = objKey.ButtonRect.X
        y = objKey.ButtonRect.Y

        Theme.cUtils.DrawButton(e, objKey.szKeyText, String.Empty, String.Empty, _
                                Me.ButtonTheme, x, y, _
                                objKey.ButtonRect.Width, objKey.ButtonRect.Height, objKey.fsState, _
                                Me.ButtonColour, Me.ButtonTextColour, False, _
                                objKey.eImagePos, objKey.objImage, False, objfont, False, _
                                Theme.TextAlignment.Centre, Nothing, Nothing)


    End Sub

    ''' <summary>
    ''' List item and event argument in one: display text, item data of any type and the row
    ''' rectangle that PaintIt writes while the list is open.
    ''' </summary>
    Public Class UpDownExArgs
        Inherits EventArgs


        Private m_objItemData As Object
        Private m_szText As String
        Private m_bHilight As Boolean
        ''' <summary>
        ''' Row rectangle written by PaintIt for each drawn row and read by OnMouseDown and
        ''' DoDblClick for hit tests.
        ''' </summary>
        Public m_objDropRec As New Rectangle
        Public Property ItemData() As Object
            Get
                Return m_objItemData
            End Get
            Set(ByVal value As Object)
                m_objItemData = value
            End Set
        End Property
        Public Property Text() As String
            Get
                Return m_szText
            End Get
            Set(ByVal value As String)
                m_szText = value
            End Set
        End Property
        ''' <summary>
        ''' szText is what is shown and what Value parses; objItemData is stored as given.
        ''' </summary>
        Public Sub New(ByVal szText As String, ByVal objItemData As Object)
            m_szText = szText
            m_objItemData = objItemData
        End Sub
    End Class

    Public Class cDropItem
        Public m_objItem As UpDownExArgs
        Public m_objRect As Rectangle
        Public m_bHilight As Boolean
    End Class

    ''' <summary>
    ''' One painted button, holding its type, visual state, image and rectangle. The control's hit
    ''' tests compare against XPos, X2Pos, YPos and Y2Pos with strict inequalities, so points on the
    ''' edges do not count.
    ''' </summary>
    Public Class cKey
        Public szKeyText As String
        Public fsState As Theme.States
        Public eKeyType As enumButtonType
        Public objImage As Image
        Public eImagePos As Theme.ImagePosition
        Public m_bRepeatKey As Boolean


        Private m_rect As New Rectangle

        Enum enumButtonType
            eUnknown
            eUp
            eDown
            eScrollUp
            eScrollDown
        End Enum

        Public ReadOnly Property ButtonRect() As Rectangle
            Get
                Return m_rect
            End Get
        End Property
        ''' <summary>
        ''' Replaces the whole rectangle; a zero-size rectangle makes the button impossible to hit.
        ''' </summary>
        Public Sub SetRect(ByVal x As Integer, ByVal y As Integer, ByVal iWidth As Integer, ByVal iHeight As Integer)
            m_rect.X = x
            m_rect.Y = y
            m_rect.Width = iWidth
            m_rect.Height = iHeight
        End Sub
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
        Public ReadOnly Property X2Pos() As Integer
            Get
                Return m_rect.X + m_rect.Width
            End Get
        End Property
        Public ReadOnly Property Y2Pos() As Integer
            Get
                Return m_rect.Y + m_rect.Height
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Losing focus closes the list and repaints, which also removes the focus border.
    ''' </summary>
    Private Sub UpDownEx_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.LostFocus
        HideDropDown()
        Invalidate()
    End Sub
    ''' <summary>
    ''' Drops an offscreen bitmap that no longer matches the control size, so the next
    ''' double-buffered paint recreates it, then lays the buttons out again unless the list is open.
    ''' </summary>
    Private Sub UpDownEx_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

        If m_bmpOffscreen IsNot Nothing Then
            If m_bmpOffscreen.Size <> Me.Size Then
                Try
                    m_bmpOffscreen.Dispose()
                Catch ex As Exception
                End Try
                m_bmpOffscreen = Nothing
            End If
        End If

        ' While the list is open, Height is the open height, and rerunning InitButtons would store
        ' it as the closed height.
        If m_bDroppedDown = True Then Return
        Me.InitButtons()
    End Sub
    ''' <summary>
    ''' Turns off the control's own offscreen bitmap and relies on the control styles for double
    ''' buffering, then seeds ten items whose text and data run from 0 to 9 and lays out the
    ''' buttons.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.m_bUseDoubleBuffer = False
        Me.SetStyle(ControlStyles.UserPaint Or _
                                           ControlStyles.SupportsTransparentBackColor Or _
                                           ControlStyles.AllPaintingInWmPaint Or _
                                           ControlStyles.OptimizedDoubleBuffer, True)
        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()
        Me.AddItem(New UpDownExArgs("0", 0))
        Me.AddItem(New UpDownExArgs("1", 1))
        Me.AddItem(New UpDownExArgs("2", 2))
        Me.AddItem(New UpDownExArgs("3", 3))
        Me.AddItem(New UpDownExArgs("4", 4))
        Me.AddItem(New UpDownExArgs("5", 5))
        Me.AddItem(New UpDownExArgs("6", 6))
        Me.AddItem(New UpDownExArgs("7", 7))
        Me.AddItem(New UpDownExArgs("8", 8))
        Me.AddItem(New UpDownExArgs("9", 9))
        Me.InitButtons()
    End Sub
    ''' <summary>
    ''' With m_bUseDoubleBuffer on, paints into a bitmap created lazily at the client size and
    ''' copies it to the screen; otherwise PaintIt draws straight onto the event's Graphics. The
    ''' constructor turns the flag off, so the direct path is the one taken.
    ''' </summary>
    Private Sub DoOnPaintMessage(ByVal e As System.Windows.Forms.PaintEventArgs)
        If m_bUseDoubleBuffer = True Then
            Dim gToUse As Graphics
            If m_bmpOffscreen Is Nothing Then
                Try
                    m_bmpOffscreen = New Bitmap(ClientSize.Width, ClientSize.Height)
                Catch ex As Exception
                End Try
            End If

            Try
                gToUse = Graphics.FromImage(m_bmpOffscreen)
            Catch ex As Exception
                gToUse = Nothing
            End Try
            ClearControlBackground(gToUse, BackColor, Parent, Bounds)
            PaintIt(gToUse, e.ClipRectangle)
            DrawImage(e.Graphics, m_bmpOffscreen)
            gToUse.Dispose()
            gToUse = Nothing
        Else
            PaintIt(e.Graphics, e.ClipRectangle)
        End If

    End Sub
    ''' <summary>
    ''' The base background is painted only while no offscreen bitmap exists; when one exists, the
    ''' buffered path paints the background itself.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        If m_bmpOffscreen Is Nothing Then
            Try
                MyBase.OnPaintBackground(e)
            Catch ex As Exception
            End Try
        End If
    End Sub

End Class
End Namespace
