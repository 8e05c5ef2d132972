Imports CustomControl.Theme

Namespace CustomControl
Partial Public Class RoundedListview
    Inherits Control

    ' The cell of an eButton column held down, released in OnMouseUp.
    Private m_objPressedButtonItem As RoundedListViewItem = Nothing
    Private m_iPressedButtonCol As Integer = -1
    Private m_iPressedButtonRow As Integer = 0

#Region "Layout properties"

    ''' <summary>
    ''' Width of the right-hand column of scroll and page keys; 0 while the scroll keys are hidden.
    ''' </summary>
    Public Property KeySize As Integer
        Get
            If m_bShowScrollKeys Then
                Return DEFAULT_KEYSIZE
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            m_iDefault_KeySize = value
        End Set
    End Property

    ''' <summary>
    ''' Height taken by the header and the rows: the control height less the OK/ESC key row and the
    ''' footer when they are shown.
    ''' </summary>
    Public ReadOnly Property ListHeight As Integer
        Get
            Dim iHeight As Integer = Me.Height
            If m_bShowOKCancelKeys Then iHeight -= DEFAULT_KEYSIZE
            If m_bShowFooters AndAlso m_iFooterHeight > 0 Then iHeight -= m_iFooterHeight
            Return iHeight
        End Get
    End Property

    Public Property TopIndex As Long
        Get
            Return m_iTopIndex
        End Get
        Set(value As Long)
            m_iTopIndex = value
            SafeInvalidate()
        End Set
    End Property

    ''' <summary>
    ''' 1-based column that takes up the spare width when the control is resized; 0 leaves that to
    ''' the column last given to SizeToCols.
    ''' </summary>
    Public Property ResizeColNo As Integer
        Get
            Return m_iResizeColNo
        End Get
        Set(value As Integer)
            m_iResizeColNo = value
        End Set
    End Property

    ''' <summary>
    ''' True draws a toggle column as checkbox images instead of the SetToggleCol texts.
    ''' </summary>
    Public Property WantGraphicToggle As Boolean
        Get
            Return m_bWantGraphicToggle
        End Get
        Set(value As Boolean)
            m_bWantGraphicToggle = value
            SafeInvalidate()
        End Set
    End Property

    ''' <summary>
    ''' The current row's item, or Nothing when nothing is selected.
    ''' </summary>
    Public ReadOnly Property SelectedItem As RoundedListViewItem
        Get
            If m_iCurrentSelected < 0 OrElse m_iCurrentSelected > m_arrItems.Count - 1 Then Return Nothing
            Return CType(m_arrItems.Item(m_iCurrentSelected), RoundedListViewItem)
        End Get
    End Property

#End Region

#Region "Sort"

    ''' <summary>
    ''' Sorts the shown items on a 1-based column with the column's data type, remembers the order
    ''' in LastSortOrder and raises OnSort.
    ''' </summary>
    Public Sub Sort(iCol As Integer, eOrder As RoundedListViewItem.eSortOrder)
        Dim objComparer As RoundedListViewItem = New RoundedListViewItem
        objComparer.SortOrder = eOrder
        objComparer.SortCol = iCol
        If m_arrCols IsNot Nothing AndAlso m_arrCols(0) IsNot Nothing Then
            objComparer.DataFormat = m_arrCols(0).DataType(iCol - 1)
        End If
        m_arrItems.Sort(objComparer)

        LastSortOrder(iCol) = eOrder
        RaiseEvent OnSort(Me, New RoundedListViewSortArgs(iCol, eOrder))
        SafeInvalidate()
    End Sub

#End Region

#Region "Scroll"

    ''' <summary>
    ''' One row up. bScrollTheBar True moves the selection bar and the view follows it; False moves
    ''' only the view and leaves the selection where it is (drag scrolling).
    ''' </summary>
    Public Sub ScrollUP(ByVal bScrollTheBar As Boolean)
        If InvokeRequired Then
            Try
                Invoke(New DelegateScrollup(AddressOf ScrollUP), bScrollTheBar)
            Catch ex As Exception
            End Try
        Else
            Dim iOldSelected As Integer = m_iCurrentSelected
            Dim bMoved As Boolean = False
            If bScrollTheBar Then
                bMoved = KeyListLogic.ScrollUp(m_iTopIndex, m_iCurrentSelected)
            ElseIf m_iTopIndex > 0 Then
                m_iTopIndex -= 1
                bMoved = True
            End If
            If bMoved Then SafeInvalidate()
            If iOldSelected <> m_iCurrentSelected Then RaiseSelChanged()
        End If
    End Sub

    ''' <summary>
    ''' One row down; bScrollTheBar as for ScrollUP.
    ''' </summary>
    Public Sub ScrollDOWN(ByVal bScrollTheBar As Boolean)
        If InvokeRequired Then
            Try
                Invoke(New DelegateScrollDown(AddressOf ScrollDOWN), bScrollTheBar)
            Catch ex As Exception
            End Try
        Else
            Dim iOldSelected As Integer = m_iCurrentSelected
            Dim bMoved As Boolean = False
            If bScrollTheBar Then
                Dim iPos As Integer = 1
                If m_collSlots IsNot Nothing Then
                    For Each objRect As cRECT In m_collSlots
                        If objRect.ItemIndex = m_iCurrentSelected Then Exit For
                        iPos += 1
                    Next
                End If
                bMoved = KeyListLogic.ScrollDown(m_iTopIndex, m_iCurrentSelected, iPos, m_iItemsInView, m_arrItems.Count)
            ElseIf m_arrItems.Count > m_iTopIndex + m_iItemsInView Then
                m_iTopIndex += 1
                bMoved = True
            End If
            If bMoved Then SafeInvalidate()
            If iOldSelected <> m_iCurrentSelected Then RaiseSelChanged()
        End If
    End Sub

    Public Sub PageUP()
        If InvokeRequired Then
            Try
                Invoke(New DelegatePageup(AddressOf PageUP))
            Catch ex As Exception
            End Try
        Else
            Dim iOldSelected As Integer = m_iCurrentSelected
            If KeyListLogic.PageUp(m_iTopIndex, m_iCurrentSelected, m_iItemsInView) Then SafeInvalidate()
            If iOldSelected <> m_iCurrentSelected Then RaiseSelChanged()
        End If
    End Sub

    Public Sub PageDOWN()
        If InvokeRequired Then
            Try
                Invoke(New DelegatePageDown(AddressOf PageDOWN))
            Catch ex As Exception
            End Try
        Else
            Dim iOldSelected As Integer = m_iCurrentSelected
            If KeyListLogic.PageDown(m_iTopIndex, m_iCurrentSelected, m_iItemsInView, m_arrItems.Count) Then SafeInvalidate()
            If iOldSelected <> m_iCurrentSelected Then RaiseSelChanged()
        End If
    End Sub

    Private Sub RaiseSelChanged()
        RaiseEvent OnItemSelChanged(Me, New RoundedListviewEventArgs(SelectedItem))
    End Sub

#End Region

#Region "Keys"

    ''' <summary>
    ''' Keys are stored under their number as text. Calling this again for the same number updates
    ''' the existing key instead of adding one.
    ''' </summary>
    Private Sub InitKey(ByVal iKey As Integer, ByVal objColour As Color, ByVal bVisible As Boolean, ByVal eType As CustomJournalKey.enumButtonType, ByVal szText As String, ByVal objTextColour As Color, Optional ByVal objImage As Image = Nothing)
        CustomJournalKey.InitKey(m_CollKeys, iKey, objColour, bVisible, eType, szText, m_eButtonTheme, objTextColour, objImage)
    End Sub

    Private Function KeyHit(ByVal objKey As CustomJournalKey, ByVal x As Integer, ByVal y As Integer) As Boolean
        Return objKey.bVisible AndAlso objKey.HitTest(x, y)
    End Function

    Private Sub PlaceKey(ByVal szKey As String, ByVal bVisible As Boolean, ByVal x As Integer, ByVal y As Integer, ByVal iWidth As Integer, ByVal iHeight As Integer, ByVal g As Graphics)
        Dim objKey As CustomJournalKey = CType(m_CollKeys.Item(szKey), CustomJournalKey)
        objKey.bVisible = bVisible
        If Not bVisible Then Exit Sub
        objKey.ixPos = x
        objKey.iyPos = y
        objKey.iWidth = iWidth
        objKey.iHeight = iHeight
        objKey.fsTheme = m_eButtonTheme
        DrawKey(objKey, g)
    End Sub

    ''' <summary>
    ''' Fills the rounded list area with BackGroundColour and lays out and draws the keys: "3", "1",
    ''' "2", "4" (page up, up, down, page down) down the right-hand column of width KeySize, "5" OK
    ''' and "6" ESC across the bottom, the header keys ("7" is column 1) and the footer row.
    ''' </summary>
    Private Sub PaintKeys(g As Graphics)
        Dim iKeySize As Integer = KeySize
        Dim iListHeight As Integer = ListHeight
        Dim iFooterHeight As Integer = 0
        If m_bShowFooters AndAlso m_iFooterHeight > 0 Then iFooterHeight = m_iFooterHeight
        Dim iColumnHeight As Integer = iListHeight + iFooterHeight

        Dim objBackBrush As SolidBrush = New SolidBrush(m_objBackCol)
        FillRoundedRectangle(objBackBrush, 6, New Rectangle(0, 0, Me.Width - (iKeySize + 1), iColumnHeight), g)
        objBackBrush.Dispose()

        ' Scroll column: page keys at the ends, single-row keys between them.
        Dim iKeyHeight As Integer = CInt(Math.Floor(iColumnHeight / 4))
        Dim x As Integer = Me.Width - iKeySize
        PlaceKey("3", m_bShowScrollKeys, x, 0, iKeySize, iKeyHeight, g)
        PlaceKey("1", m_bShowScrollKeys, x, iKeyHeight, iKeySize, iKeyHeight, g)
        PlaceKey("2", m_bShowScrollKeys, x, iKeyHeight * 2, iKeySize, iKeyHeight, g)
        PlaceKey("4", m_bShowScrollKeys, x, iKeyHeight * 3, iKeySize, iColumnHeight - iKeyHeight * 3, g)

        ' OK / ESC row
        Dim iHalf As Integer = CInt(Math.Floor(Me.Width / 2))
        PlaceKey("5", m_bShowOKCancelKeys, 0, Me.Height - DEFAULT_KEYSIZE, iHalf, DEFAULT_KEYSIZE, g)
        PlaceKey("6", m_bShowOKCancelKeys, iHalf, Me.Height - DEFAULT_KEYSIZE, Me.Width - iHalf, DEFAULT_KEYSIZE, g)

        ' Header keys, one per column of the first item row; a tap sorts on that column.
        If m_arrCols IsNot Nothing AndAlso m_arrCols(0) IsNot Nothing AndAlso m_arrCols(0).arrSize IsNot Nothing Then
            Dim iX As Integer = 0
            For i As Integer = 0 To m_arrCols(0).arrSize.Length - 1
                Dim szKey As String = CStr(i + 7)
                If Not m_CollKeys.ContainsKey(szKey) Then
                    InitKey(i + 7, Color.LightGray, False, CustomJournalKey.enumButtonType.eHeaderClick, String.Empty, Color.Black)
                End If
                Dim objKey As CustomJournalKey = CType(m_CollKeys.Item(szKey), CustomJournalKey)
                objKey.iCol = i + 1
                objKey.szKeyText = m_arrCols(0).HeaderText(i)
                ' A header that would run into the key column is trimmed to end at it.
                Dim iWidth As Integer = m_arrCols(0).arrSize(i)
                If iX + iWidth > Me.Width - iKeySize Then iWidth = Me.Width - iKeySize - iX
                PlaceKey(szKey, m_bShowHeaders AndAlso iWidth > 0, iX, 0, iWidth, m_iHeaderHeight, g)
                iX += m_arrCols(0).arrSize(i)
            Next
        End If

        If iFooterHeight > 0 AndAlso m_objFooterItem IsNot Nothing Then
            Dim objSlot As cRECT = New cRECT
            objSlot.y = iListHeight
            objSlot.Height = iFooterHeight
            objSlot.Width = Me.Width - (iKeySize + 1)
            DrawRow(g, m_objFooterItem, objSlot, DrawState.DrawNormal)
        End If
    End Sub

#End Region

#Region "Items"

    ''' <summary>
    ''' A single-row item uses the whole slot height; several rows share the height less ItemPadding.
    ''' </summary>
    Private Function RowHeight(ByVal objSlot As cRECT, ByVal objItem As RoundedListViewItem) As Double
        Dim iRows As Integer = Math.Max(objItem.Rows, 1)
        If iRows = 1 Then Return objSlot.Height
        Return (objSlot.Height - m_ItemPadding) / iRows
    End Function

    ''' <summary>
    ''' The 0-based column under x in 1-based item row iRow, with the cell's rectangle; -1 when x is
    ''' past the last column.
    ''' </summary>
    Private Function CellAt(ByVal x As Integer, ByVal iRow As Integer, ByVal objSlot As cRECT, ByVal dRowHeight As Double, ByRef objCell As Rectangle) As Integer
        If m_arrCols Is Nothing Then Return -1
        Dim objCols As cExtendedListColoum = m_arrCols(Math.Min(iRow - 1, m_arrCols.Length - 1))
        If objCols Is Nothing OrElse objCols.arrSize Is Nothing Then Return -1
        Dim iStartX As Integer = objSlot.x
        For i As Integer = 0 To objCols.arrSize.Length - 1
            If x >= iStartX AndAlso x < iStartX + objCols.arrSize(i) Then
                objCell = New Rectangle(iStartX, CInt(objSlot.y + (iRow - 1) * dRowHeight), objCols.arrSize(i), CInt(dRowHeight))
                Return i
            End If
            iStartX += objCols.arrSize(i)
        Next
        Return -1
    End Function

    Private Sub DrawItem(g As Graphics, iSlotKey As Integer, eState As DrawState)
        Dim objSlot As cRECT = CType(m_collSlots.Item(iSlotKey), cRECT)
        Dim objItem As RoundedListViewItem
        Try
            objItem = CType(m_arrItems.Item(objSlot.ItemIndex), RoundedListViewItem)
        Catch ex As Exception
            objItem = Nothing
        End Try
        If objItem IsNot Nothing Then DrawRow(g, objItem, objSlot, eState)
    End Sub

    ''' <summary>
    ''' Draws one item in its slot: the highlight bar (or the flash bar of a FlashLine row while the
    ''' flash is on), then each cell by its column type.
    ''' </summary>
    Private Sub DrawRow(ByVal g As Graphics, ByVal objItem As RoundedListViewItem, ByVal objSlot As cRECT, ByVal eState As DrawState)
        Dim bHilight As Boolean = (eState = DrawState.DrawHilight) AndAlso m_bAllowHilightItem
        Dim bFlash As Boolean = objItem.FlashLine AndAlso m_bFlashState AndAlso Not bHilight
        Dim objBar As Rectangle = New Rectangle(objSlot.x, objSlot.y, objSlot.Width, objSlot.Height)

        If bHilight Then
            Dim objBarBrush As SolidBrush = New SolidBrush(m_cHilightBackColour)
            FillRoundedRectangle(objBarBrush, 3, objBar, g)
            objBarBrush.Dispose()
        ElseIf bFlash Then
            Dim objBarBrush As SolidBrush = New SolidBrush(objItem.RowColour(1))
            FillRoundedRectangle(objBarBrush, 3, objBar, g)
            objBarBrush.Dispose()
        End If

        If m_arrCols Is Nothing Then Exit Sub

        Dim objFormat As StringFormat = New StringFormat
        objFormat.FormatFlags = StringFormatFlags.NoWrap
        objFormat.LineAlignment = StringAlignment.Center
        Dim dRowHeight As Double = RowHeight(objSlot, objItem)
        Dim y As Double = objSlot.y

        For iRow As Integer = 1 To objItem.Rows
            Dim objCols As cExtendedListColoum = m_arrCols(Math.Min(iRow - 1, m_arrCols.Length - 1))
            If objCols Is Nothing OrElse objCols.arrSize Is Nothing Then Exit For

            Dim eStyle As FontStyle = Me.Font.Style
            If objItem.RowBold(iRow) Then eStyle = eStyle Or FontStyle.Bold
            Dim objFont As Font
            If objItem.RowFontSize(iRow) > 0 Then
                objFont = cFonts.GetFont(DefaultFontName, objItem.RowFontSize(iRow), eStyle)
            Else
                objFont = cFonts.GetFont(DefaultFontName, DefaultFontSize, eStyle)
            End If
            Dim objTextColour As Color
            If bHilight Then
                objTextColour = m_cHilightForeColour
            ElseIf bFlash Then
                objTextColour = m_objBackCol
            Else
                objTextColour = objItem.RowColour(iRow)
            End If
            Dim objTextBrush As SolidBrush = New SolidBrush(objTextColour)

            Dim x As Integer = objSlot.x
            For i As Integer = 0 To objCols.arrSize.Length - 1
                Dim objCell As Rectangle = New Rectangle(x, CInt(y), objCols.arrSize(i), CInt(dRowHeight))
                Dim objValue As Object = objItem.Item(i + 1, iRow)
                objFormat.Alignment = objCols.Justify(i)

                Select Case objCols.ColType(i)
                    Case eColType.eToggleCol
                        If m_bWantGraphicToggle Then
                            Dim objImage As Image = If(objItem.ToggleState, m_objChecked, m_objUnChecked)
                            If objImage IsNot Nothing Then DrawItemImage(g, objImage, objCell)
                        Else
                            g.DrawString(If(objItem.ToggleState, m_szToggleOn, m_szToggleOff), objFont, objTextBrush, objCell, objFormat)
                        End If

                    Case eColType.eQtyCol
                        ' [-] value [+]: the signs take a square of the row height at each end.
                        Dim iSign As Integer = Math.Min(objCell.Height, objCell.Width \ 3)
                        If m_objMinusSign IsNot Nothing Then DrawItemImage(g, m_objMinusSign, New Rectangle(objCell.X, objCell.Y, iSign, objCell.Height))
                        If m_objPlusSign IsNot Nothing Then DrawItemImage(g, m_objPlusSign, New Rectangle(objCell.Right - iSign, objCell.Y, iSign, objCell.Height))
                        Dim objCentre As StringFormat = New StringFormat(objFormat)
                        objCentre.Alignment = StringAlignment.Center
                        g.DrawString(CStr(objValue), objFont, objTextBrush, New Rectangle(objCell.X + iSign, objCell.Y, objCell.Width - iSign * 2, objCell.Height), objCentre)
                        objCentre.Dispose()

                    Case eColType.eButton
                        cUtils.DrawButton(g, CStr(objValue), String.Empty, String.Empty, m_eButtonTheme, objCell.X + 1, objCell.Y + 1, objCell.Width - 2, objCell.Height - 2,
                                          objItem.ButtonState(i + 1, iRow), Color.LightGray, Color.Black, False, ImagePosition.CentreNoSizing, Nothing, False, objFont, True, TextAlignment.Centre, Nothing, Nothing)

                    Case Else
                        If TypeOf objValue Is Image Then
                            DrawItemImage(g, CType(objValue, Image), objCell)
                        ElseIf objValue IsNot Nothing Then
                            g.DrawString(CStr(objValue), objFont, objTextBrush, objCell, objFormat)
                        End If
                End Select
                x += objCols.arrSize(i)
            Next

            objTextBrush.Dispose()
            objFont.Dispose()
            y += dRowHeight
        Next
        objFormat.Dispose()
    End Sub

#End Region

#Region "Mouse"

    ''' <summary>
    ''' The item under (x, y) from the slots of the last paint, with its index, its 1-based row, the
    ''' 0-based column (-1 off the columns) and that cell's rectangle. Nothing off the rows.
    ''' </summary>
    Private Function ItemAt(ByVal x As Integer, ByVal y As Integer, ByRef iIndex As Integer, ByRef iRow As Integer, ByRef iCol As Integer, ByRef objCell As Rectangle) As RoundedListViewItem
        If m_collSlots Is Nothing Then Return Nothing
        For Each objSlot As cRECT In m_collSlots
            If x > objSlot.x And x < (Me.Width - Me.KeySize) And y > objSlot.y And y < objSlot.y + objSlot.Height Then
                Dim objItem As RoundedListViewItem
                Try
                    objItem = CType(m_arrItems.Item(objSlot.ItemIndex), RoundedListViewItem)
                Catch ex As Exception
                    Return Nothing
                End Try
                Dim dRowHeight As Double = RowHeight(objSlot, objItem)
                iIndex = objSlot.ItemIndex
                iRow = Math.Min(CInt(Math.Floor((y - objSlot.y) / dRowHeight)) + 1, Math.Max(objItem.Rows, 1))
                iCol = CellAt(x, iRow, objSlot, dRowHeight, objCell)
                Return objItem
            End If
        Next
        Return Nothing
    End Function

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left Then Exit Sub
        Focus()

        ' Keys: scroll and page keys act at once and repeat while held (m_RepeatTimer); OK, ESC and
        ' the headers act on release over the same key.
        For Each objKey As CustomJournalKey In m_CollKeys.Values
            If KeyHit(objKey, e.X, e.Y) Then
                objKey.fsState = Theme.States.MouseDown
                m_objRepeatKey = objKey
                If Not m_BeepDisabled Then Sounds.DoClick()
                ' Only the single-row keys repeat while held; a page key acts once.
                If RepeatKey(objKey) AndAlso (objKey.eKeyType = CustomJournalKey.enumButtonType.eScrollUp OrElse objKey.eKeyType = CustomJournalKey.enumButtonType.eScrollDown) Then
                    m_RepeatTimer.Interval = 500
                    m_RepeatTimer.Enabled = True
                End If
                SafeInvalidate()
                Exit Sub
            End If
        Next

        ' The list: a press starts a possible drag (OnMouseMove) and picks the row under it.
        m_bMouseDown = True
        m_objMouseScroll.m_OrigY = e.Y
        m_objMouseScroll.m_lDiff = 0
        m_objMouseScroll.m_bMouseUP = False
        m_ScrollTimer.Enabled = False

        Dim iIndex As Integer, iRow As Integer, iCol As Integer = -1
        Dim objCell As Rectangle
        Dim objItem As RoundedListViewItem = ItemAt(e.X, e.Y, iIndex, iRow, iCol, objCell)
        If objItem Is Nothing Then Exit Sub

        m_iCurrentSelected = iIndex
        Dim eType As eColType = eColType.eText
        If iCol > -1 Then eType = m_arrCols(Math.Min(iRow - 1, m_arrCols.Length - 1)).ColType(iCol)

        Select Case eType
            Case eColType.eToggleCol
                If Not objItem.DisableItemToggle Then KeyListLogic.ToggleItem(objItem, m_arrItems)

            Case eColType.eQtyCol
                ' The left third-square steps down, the right one steps up, within MinVal and
                ' MaxVal (a MaxVal of 0 sets no upper limit).
                Dim iSign As Integer = Math.Min(objCell.Height, objCell.Width \ 3)
                Dim iStep As Integer = 0
                If e.X < objCell.X + iSign Then iStep = -objItem.StepValue(iCol + 1, iRow)
                If e.X >= objCell.Right - iSign Then iStep = objItem.StepValue(iCol + 1, iRow)
                If iStep <> 0 Then
                    Dim iOld As Integer = CInt(Val(CStr(objItem.Item(iCol + 1, iRow))))
                    Dim iNew As Integer = iOld + iStep
                    If objItem.MaxVal(iCol + 1, iRow) > 0 AndAlso iNew > objItem.MaxVal(iCol + 1, iRow) Then iNew = objItem.MaxVal(iCol + 1, iRow)
                    If iNew < objItem.MinVal(iCol + 1, iRow) Then iNew = objItem.MinVal(iCol + 1, iRow)
                    If iNew <> iOld Then
                        objItem.Item(iCol + 1, iRow) = iNew
                        RaiseEvent OnItemQtyChanged(Me, New RoundedListviewEventArgs(objItem, iCol))
                    End If
                End If

            Case eColType.eButton
                objItem.ButtonState(iCol + 1, iRow) = Theme.States.MouseDown
                m_objPressedButtonItem = objItem
                m_iPressedButtonCol = iCol
                m_iPressedButtonRow = iRow

            Case Else
                If m_bMultiToggleMode AndAlso Not objItem.DisableItemToggle Then KeyListLogic.ToggleItem(objItem, m_arrItems)
        End Select

        If m_bMultiSelectMode Then
            objItem.Selected = Not objItem.Selected
        Else
            objItem.Selected = True
        End If
        SafeInvalidate()
        If Not m_BeepDisabled Then Sounds.DoClick()
        RaiseEvent ItemClicked(Me, New RoundedListviewEventArgs(objItem, iCol))
        RaiseSelChanged()
    End Sub

    ''' <summary>
    ''' Runs the action of a scroll or page key; False for the other keys.
    ''' </summary>
    Private Function RepeatKey(ByVal objKey As CustomJournalKey) As Boolean
        Select Case objKey.eKeyType
            Case CustomJournalKey.enumButtonType.eScrollUp
                ScrollUP(True)
            Case CustomJournalKey.enumButtonType.eScrollDown
                ScrollDOWN(True)
            Case CustomJournalKey.enumButtonType.ePageUP
                PageUP()
            Case CustomJournalKey.enumButtonType.ePageDown
                PageDOWN()
            Case Else
                Return False
        End Select
        Return True
    End Function

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        m_bMouseDown = False
        ' A running kinetic scroll now runs down (m_ScrollTimer_Tick).
        m_objMouseScroll.m_bMouseUP = True

        If m_objRepeatKey IsNot Nothing Then
            Dim objKey As CustomJournalKey = m_objRepeatKey
            m_objRepeatKey = Nothing
            ' The interval goes back to 500 so the next press starts slow again.
            m_RepeatTimer.Enabled = False
            m_RepeatTimer.Interval = 500
            objKey.fsState = Theme.States.Normal

            If KeyHit(objKey, e.X, e.Y) Then
                Select Case objKey.eKeyType
                    Case CustomJournalKey.enumButtonType.eOK
                        ClearSearchChars()
                        Dim objItem As RoundedListViewItem = SelectedItem
                        If objItem IsNot Nothing Then RaiseEvent OnOkPressed(Me, New RoundedListviewEventArgs(objItem))
                    Case CustomJournalKey.enumButtonType.eCANCEL
                        ClearSearchChars()
                        RaiseEvent OnCancelPressed(Me, New RoundedListviewEventArgs(Nothing))
                    Case CustomJournalKey.enumButtonType.eHeaderClick
                        ' Each header tap flips that column's order.
                        If m_bAllowSort Then
                            If LastSortOrder(objKey.iCol) = RoundedListViewItem.eSortOrder.eSortAssending Then
                                Sort(objKey.iCol, RoundedListViewItem.eSortOrder.eSortDecending)
                            Else
                                Sort(objKey.iCol, RoundedListViewItem.eSortOrder.eSortAssending)
                            End If
                        End If
                End Select
            End If
            SafeInvalidate()
        End If

        If m_objPressedButtonItem IsNot Nothing Then
            Dim objPressed As RoundedListViewItem = m_objPressedButtonItem
            Dim iCol As Integer = m_iPressedButtonCol
            objPressed.ButtonState(iCol + 1, m_iPressedButtonRow) = Theme.States.Normal
            m_objPressedButtonItem = Nothing
            ' OnButton is raised only when the release lands on the cell that went down.
            Dim iIndex As Integer, iRow As Integer, iUpCol As Integer = -1
            Dim objCell As Rectangle
            If ItemAt(e.X, e.Y, iIndex, iRow, iUpCol, objCell) Is objPressed AndAlso iUpCol = iCol AndAlso iRow = m_iPressedButtonRow Then
                RaiseEvent OnButton(Me, New RoundedListviewEventArgs(objPressed, iCol))
            End If
            SafeInvalidate()
        End If
    End Sub

#End Region

#Region "Handlers"

    ''' <summary>
    ''' The offscreen bitmap is made at the client size of the first paint, so it is dropped here and
    ''' made again at the new size; the resize column takes up the new spare width.
    ''' </summary>
    Private Sub RoundedListview_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If m_bmpOffscreen IsNot Nothing Then
            m_bmpOffscreen.Dispose()
            m_bmpOffscreen = Nothing
        End If
        If m_iResizeColNo > 0 Then
            SizeToCols(m_iResizeColNo)
        ElseIf m_iSizeToCol > 0 Then
            SizeToCols(m_iSizeToCol)
        End If
        SafeInvalidate()
    End Sub

    ''' <summary>
    ''' Turns the flash bar of FlashLine rows on and off; stops once no row flashes.
    ''' </summary>
    Private Sub m_FlashTimer_Tick(sender As Object, e As EventArgs) Handles m_FlashTimer.Tick
        Dim bAnyFlash As Boolean = False
        For Each objItem As RoundedListViewItem In m_arrItems
            If objItem.FlashLine Then
                bAnyFlash = True
                Exit For
            End If
        Next
        If bAnyFlash Then
            m_bFlashState = Not m_bFlashState
        Else
            m_bFlashState = False
            StopFlashTimer()
        End If
        SafeInvalidate()
    End Sub

    ''' <summary>
    ''' Repeats the held scroll key, halving the period down to 20 ms.
    ''' </summary>
    Private Sub m_RepeatTimer_Tick(sender As Object, e As EventArgs) Handles m_RepeatTimer.Tick
        If m_objRepeatKey Is Nothing Then Exit Sub
        RepeatKey(m_objRepeatKey)
        CustomJournalKey.RepeatFaster(m_RepeatTimer)
    End Sub

    ''' <summary>
    ''' Kinetic scroll: one row per tick in the drag direction, the view only. After release the
    ''' drag distance loses a fifth each tick, so the period grows by a quarter until it passes
    ''' 1000 ms and the scroll stops.
    ''' </summary>
    Private Sub m_ScrollTimer_Tick(sender As Object, e As EventArgs) Handles m_ScrollTimer.Tick
        If m_objMouseScroll.m_bMoveUp Then
            ScrollUP(False)
        Else
            ScrollDOWN(False)
        End If
        If m_objMouseScroll.m_bMouseUP Then
            m_objMouseScroll.m_lDiff = CLng(Math.Floor(m_objMouseScroll.m_lDiff * 0.8))
            If m_objMouseScroll.m_lDiff <= 3 Then
                m_objMouseScroll.m_lDiff = 0
                m_ScrollTimer.Enabled = False
            Else
                m_ScrollTimer.Interval = CInt(3 / m_objMouseScroll.m_lDiff * 1000)
            End If
        End If
    End Sub

#End Region

    Partial Public Class RoundedListviewEventArgs

        ' The clicked 0-based column, -1 when none.
        Private m_iColNum As Integer = -1

        Public Sub New(ByVal objItem As RoundedListViewItem, ByVal iColNum As Integer)
            m_objItem = objItem
            m_iColNum = iColNum
        End Sub

        Public ReadOnly Property Item As RoundedListViewItem
            Get
                Return m_objItem
            End Get
        End Property

        Public ReadOnly Property ColNum As Integer
            Get
                Return m_iColNum
            End Get
        End Property
    End Class

End Class
End Namespace
