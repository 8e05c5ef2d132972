' Implements searching, selection and column layout for the rounded list view. On a match, the
' selection methods walk m_arrItems in order, set that item's Selected flag and store its index in
' m_iCurrentSelected; the scrolling variants also store a first visible row in m_iTopIndex,
' derived from m_iItemsInView, and then SafeInvalidate is called so painting picks up the change.
' Filtered search rebuilds m_arrItems from m_arrCopyItems, so that copy must hold the full list
' before a search. Column layout lives in m_arrCols, one entry per item row, each holding parallel
' arrays of width, alignment, header text and data type indexed from zero, while the public
' methods take one-based numbers.
Imports System.Math
Imports System.Drawing.Drawing2D

Namespace CustomControl
Partial Public Class RoundedListview
    Inherits Control

    'True = filters by contents
    'false = finds first instance beginning with search text

    Private Sub SearchList(szText As String, lSearchCol As Integer)
        'Finds and selects and shows any items inthe list that begin with chars in edit box
        Dim objItem As RoundedListViewItem
        Dim szItemStart As String
        Dim iTopIndex As Integer
        Dim iCurrentSelected As Integer
        Dim bClearArray As Boolean


        ' There are two search modes. With m_bUseFilteredSearch set, m_arrItems is rebuilt from
        ' m_arrCopyItems, keeping only items whose value in column lSearchCol, row 1, contains
        ' szText anywhere, ignoring case. Otherwise the list is left as it is, and the first item
        ' whose value starts with szText is selected and scrolled into view. Bitmaps, Nothing and
        ' values that fail the String conversion are all treated as an empty string.
        iTopIndex = 0
        iCurrentSelected = 0
        ' bClearArray stays True until the first item is kept, so m_arrItems is emptied only once
        ' and only when there is something to put back; if no item matches, the previous list
        ' stays on screen and no event is raised.
        bClearArray = True
        If m_bUseFilteredSearch Then


            For Each objItem In m_arrCopyItems
                ' Empty search text copies every item back from m_arrCopyItems, so an empty search
                ' undoes an earlier filter.
                If szText.Length = 0 Then
                    If bClearArray Then
                        m_arrItems.Clear()
                        bClearArray = False
                    End If
                    m_arrItems.Add(objItem)
                Else
                    If Not objItem.Item(lSearchCol, 1) Is Nothing Then
                        If TypeOf (objItem.Item(lSearchCol, 1)) Is Bitmap Then
                            szItemStart = String.Empty
                        Else
                            Try
                                szItemStart = CType(objItem.Item(lSearchCol, 1), String).ToLower
                            Catch ex As Exception
                                'for some reason CStr(objItem.Item(lSearchCol, 1) breaks ?!
                                szItemStart = String.Empty
                            End Try
                        End If
                    Else
                        szItemStart = String.Empty
                    End If
                    ' An empty szItemStart never contains non-empty search text, so bitmaps and
                    ' empty cells drop out of a filtered list. Example: text "an" keeps "Banana"
                    ' because "banana".IndexOf("an") is 1.
                    If szItemStart.IndexOf(szText.ToLower) > -1 Then
                        If bClearArray Then
                            m_arrItems.Clear()
                            bClearArray = False
                        End If
                        m_arrItems.Add(objItem)
                    End If
                End If
            Next objItem
            ' After a filter, the view returns to the top and the first remaining item becomes
            ' current; the event carries that item, or Nothing when it cannot be fetched.
            If Not bClearArray Then
                m_iTopIndex = 0
                m_iCurrentSelected = 0
                If Not m_arrItems Is Nothing Then
                    If m_arrItems.Count > 0 Then
                        Try
                            objItem = m_arrItems(m_iCurrentSelected)
                        Catch ex As Exception
                            objItem = Nothing
                        End Try
                    Else
                        objItem = Nothing
                    End If
                Else
                    objItem = Nothing
                End If
                RaiseEvent OnItemSelChanged(Me, New RoundedListviewEventArgs(objItem))
                SafeInvalidate()
            End If
        Else



            For Each objItem In m_arrItems
                If Not objItem.Item(lSearchCol, 1) Is Nothing Then
                    If TypeOf (objItem.Item(lSearchCol, 1)) Is Bitmap Then
                        szItemStart = String.Empty
                    Else
                        Try
                            ' Mid$ cuts the value to the search length, returning the whole value
                            ' if it is shorter, so the equality test below is a case-insensitive
                            ' prefix match. With empty search text every value cuts to an empty
                            ' string, so the first item matches.
                            szItemStart = Mid$(CType(objItem.Item(lSearchCol, 1), String), 1, szText.Length).ToLower
                        Catch ex As Exception
                            'for some reason CStr(objItem.Item(lSearchCol, 1) breaks ?!
                            szItemStart = String.Empty
                        End Try
                    End If
                Else
                    szItemStart = String.Empty
                End If
                If szItemStart = szText.ToLower Then
                    ' Only the matching item is set; Selected on other items is not cleared here,
                    ' and the search stops at the first match.
                    objItem.Selected = True
                    m_iTopIndex = iTopIndex
                    m_iCurrentSelected = iCurrentSelected
                    RaiseEvent OnItemSelChanged(Me, New RoundedListviewEventArgs(objItem))
                    SafeInvalidate()
                    Exit For
                Else
                    ' iCurrentSelected counts the items passed, which gives the match's index.
                    ' iTopIndex grows once for each passed item beyond the first m_iItemsInView,
                    ' leaving the match on the last visible row. Example: with 5 rows in view and
                    ' a match at index 7, counts 5, 6 and 7 each add one, so iTopIndex is 3 and
                    ' rows 3 to 7 show.
                    iCurrentSelected += 1
                    If m_iItemsInView > 0 Then
                        If iCurrentSelected >= m_iItemsInView Then
                            iTopIndex += 1
                        End If
                    End If
                End If
            Next objItem
        End If
    End Sub

    Public Sub unselectAll()


        ' Clears the selection cursor as well as every Selected flag; -1 means there is no current
        ' item. It repaints even when nothing was selected.
        m_iCurrentSelected = -1
        If Not m_arrItems Is Nothing Then
            If m_arrItems.Count > 0 Then

                For Each objItem As RoundedListViewItem In m_arrItems
                    If objItem.Selected Then
                        objItem.Selected = False
                    End If
                Next objItem
            End If
        End If
        SafeInvalidate()
    End Sub


    Public Function HasItemData(objItemData As Object) As Boolean
        If Not m_arrItems Is Nothing Then
            If m_arrItems.Count > 0 Then

                For Each objItem As RoundedListViewItem In m_arrItems
                    ' Compares with VB's = on Object values, so the match is by value under
                    ' late-bound rules rather than by reference; the first equal item ends the
                    ' search.
                    If objItem.ItemData = objItemData Then

                        Return True
                    End If
                Next objItem
            End If
        End If
        Return False
    End Function

    Public Sub SelectItemFromItemData(objItemData As Object)
        Dim objItem As RoundedListViewItem
        Dim iTopIndex As Integer
        Dim iCurrentSelected As Integer
        Dim g As Graphics

        If Not m_arrItems Is Nothing Then
            If m_arrItems.Count > 0 Then
                ' The scroll arithmetic below needs m_iItemsInView. While it is still 0, PaintIt
                ' runs once on a temporary Graphics before the loop. If CreateGraphics fails, the
                ' loop runs with the count unchanged, and the guard below then keeps iTopIndex at
                ' 0.
                If m_iItemsInView = 0 Then
                    Try
                        g = CreateGraphics()
                    Catch ex As Exception
                        g = Nothing
                    End Try
                    If Not g Is Nothing Then
                        PaintIt(g)
                        g.Dispose()
                        g = Nothing
                    End If
                End If


                ' This is the same walk as the prefix search: the match becomes current, and the
                ' view scrolls so that it sits on the last visible row when it lies beyond the
                ' first page. Unlike SearchList, no OnItemSelChanged event is raised, and an
                ' unmatched value changes nothing.
                For Each objItem In m_arrItems
                    If objItem.ItemData = objItemData Then
                        objItem.Selected = True
                        m_iTopIndex = iTopIndex
                        m_iCurrentSelected = iCurrentSelected
                        SafeInvalidate()
                        Exit For
                    Else
                        iCurrentSelected += 1
                        If m_iItemsInView > 0 Then
                            If iCurrentSelected >= m_iItemsInView Then
                                iTopIndex += 1
                            End If
                        End If
                    End If
                Next objItem
            End If
        End If
    End Sub

    Public Sub SelectItemFromItemDataNoScroll(objItemData As Object)

        Dim iCurrentSelected As Integer
        'Sets selected to item without scrolling
        If Not m_arrItems Is Nothing Then
            If m_arrItems.Count > 0 Then

                For Each objItem As RoundedListViewItem In m_arrItems
                    ' Only the current index moves. m_iTopIndex keeps its value, so the item may
                    ' be off screen.
                    If objItem.ItemData = objItemData Then
                        objItem.Selected = True
                        m_iCurrentSelected = iCurrentSelected

                        SafeInvalidate()
                        Exit For
                    Else
                        iCurrentSelected += 1

                    End If
                Next objItem
            End If
        End If
    End Sub

    Public Sub SelectItemFromItemData2NoScroll(objItemData As Object)


        Dim iCurrentSelected As Integer
        'Sets selected to item without scrolling

        If Not m_arrItems Is Nothing Then
            If m_arrItems.Count > 0 Then

                For Each objItem As RoundedListViewItem In m_arrItems
                    ' Works the same as SelectItemFromItemDataNoScroll, but matches on ItemData2.
                    If objItem.ItemData2 = objItemData Then
                        objItem.Selected = True
                        m_iCurrentSelected = iCurrentSelected

                        SafeInvalidate()
                        Exit For
                    Else
                        iCurrentSelected += 1

                    End If
                Next objItem
            End If
        End If
    End Sub

    Public Sub SelectItemFromItem(objListViewItem As RoundedListViewItem)
        Dim objItem As RoundedListViewItem
        Dim iTopIndex As Integer
        Dim iCurrentSelected As Integer
        Dim iHasSelected As Integer

        ' Passing Nothing clears the selection: the view returns to the top, the cursor goes to
        ' -1, and a repaint happens only if at least one item was deselected.
        If objListViewItem Is Nothing Then
            m_iTopIndex = 0
            m_iCurrentSelected = -1
            For Each objItem In m_arrItems
                If objItem.Selected Then
                    objItem.Selected = False
                    iHasSelected += 1
                End If
            Next objItem
            If iHasSelected > 0 Then
                SafeInvalidate()
            End If
        Else


            For Each objItem In m_arrItems
                ' Matches by reference with Is, so an equal but different item object will not be
                ' found.
                If objItem Is objListViewItem Then
                    objItem.Selected = True
                    m_iTopIndex = iTopIndex
                    m_iCurrentSelected = iCurrentSelected


                    SafeInvalidate()
                    Exit For
                Else
                    iCurrentSelected += 1
                    ' This test has no m_iItemsInView > 0 guard. With a count of 0, every passed
                    ' item adds one, so iTopIndex equals the match's index and the match is
                    ' scrolled to the top row. With 5 rows in view, a match at index 7 still gives
                    ' 3, as in the prefix search.
                    If iCurrentSelected >= m_iItemsInView Then
                        iTopIndex += 1
                    End If
                End If
            Next objItem
        End If
    End Sub

    Public Sub SelectItemFromItem_NoScroll(objListViewItem As RoundedListViewItem)
        'Sets selected to item without scrolling
        Dim objItem As RoundedListViewItem
        Dim iTopIndex As Integer
        Dim iCurrentSelected As Integer
        Dim iHasSelected As Integer

        ' Passing Nothing still resets m_iTopIndex to 0, so this clearing path scrolls, unlike the
        ' match path below.
        If objListViewItem Is Nothing Then
            m_iTopIndex = 0
            m_iCurrentSelected = -1
            For Each objItem In m_arrItems
                If objItem.Selected Then
                    objItem.Selected = False
                    iHasSelected += 1
                End If
            Next objItem
            If iHasSelected > 0 Then
                SafeInvalidate()
            End If
        Else


            For Each objItem In m_arrItems
                If objItem Is objListViewItem Then
                    objItem.Selected = True
                    ' m_iTopIndex is left alone here, so the view does not move.
                    m_iCurrentSelected = iCurrentSelected


                    SafeInvalidate()
                    Exit For
                Else
                    iCurrentSelected += 1


                End If
            Next objItem
        End If
    End Sub

    ''' <summary>
    ''' Neither highlight colour setter repaints; a change appears on the next invalidate of the
    ''' control.
    ''' </summary>
    Public Property HilightForeColour As Color
        Get
            Return m_cHilightForeColour
        End Get
        Set(value As Color)
            m_cHilightForeColour = value
        End Set
    End Property

    Public Property HilightBackColour As Color
        Get
            Return m_cHilightBackColour
        End Get
        Set(value As Color)
            m_cHilightBackColour = value
        End Set
    End Property


    Public Property MultiSelectMode As Boolean
        Get
            Return m_bMultiSelectMode


        End Get
        Set(value As Boolean)
            Dim i As Integer
            Dim objItem As RoundedListViewItem

            ' Turning multi-select off deselects every item and repaints; turning it on leaves the
            ' current Selected flags as they are.
            m_bMultiSelectMode = value

            If Not value Then
                'Unhilight all items


                For i = 0 To m_arrItems.Count - 1
                    ' An index that cannot be read yields Nothing and is skipped.
                    Try
                        objItem = m_arrItems(i)
                    Catch ex As Exception
                        objItem = Nothing
                    End Try
                    If Not objItem Is Nothing Then
                        objItem.Selected = False
                    End If
                Next i
                SafeInvalidate()
            End If


        End Set
    End Property
    ''' <summary>
    ''' Moves the cursor to the first row and scrolls to the top, without setting any item's
    ''' Selected flag or raising OnItemSelChanged.
    ''' </summary>
    Public Sub HilightFirstItem()
        m_iTopIndex = 0
        m_iCurrentSelected = 0
        SafeInvalidate()
    End Sub
    Public Property MultiToggleMode As Boolean
        Get
            Return m_bMultiToggleMode
        End Get
        Set(value As Boolean)
            Dim i As Integer
            Dim objItem As RoundedListViewItem

            ' Same clearing rule as MultiSelectMode: switching off deselects all items, and
            ' switching on changes nothing.
            m_bMultiToggleMode = value

            If Not value Then
                'Unhilight all items


                For i = 0 To m_arrItems.Count - 1
                    Try
                        objItem = m_arrItems(i)
                    Catch ex As Exception
                        objItem = Nothing
                    End Try
                    If Not objItem Is Nothing Then
                        objItem.Selected = False
                    End If
                Next i
                SafeInvalidate()
            End If
        End Set
    End Property
    ''' <summary>
    ''' This is the default property, so the control can be indexed as ctl(n) to get column n's last
    ''' sort order, with n counted from 1.
    ''' </summary>
    Default Public Property LastSortOrder(lCol As Integer) As RoundedListViewItem.eSortOrder
        Get
            ' With no stored orders the getter answers descending; for a column past the stored
            ' range it answers ascending.
            If m_eLastSortOrder Is Nothing Then
                Return RoundedListViewItem.eSortOrder.eSortDecending
            ElseIf m_eLastSortOrder.Length < lCol Then
                Return RoundedListViewItem.eSortOrder.eSortAssending
            Else
                Return m_eLastSortOrder(lCol - 1)
            End If
        End Get
        Set(value As RoundedListViewItem.eSortOrder)
            ' A column of 0 or below is ignored. The array grows to lCol + 1 slots when it is too
            ' short. Example: setting column 3 on a fresh control makes one slot, grows it to four
            ' and writes slot 2; slot 3 keeps the enum's default, so reading column 4 returns that
            ' default rather than ascending.
            If lCol > 0 Then
                If m_eLastSortOrder Is Nothing Then
                    ReDim m_eLastSortOrder(0)
                End If
                If m_eLastSortOrder.Length < lCol Then
                    ReDim Preserve m_eLastSortOrder(lCol)
                End If
                m_eLastSortOrder(lCol - 1) = value
            End If
        End Set
    End Property

    Public Property HeaderText(iColNo As Integer) As String
        Get
            ' Header text and data type are read and written on the first item row only, by
            ' one-based column number. The setters do nothing while the column arrays are missing,
            ' but the getters have no such checks.
            Return m_arrCols(0).szHeaderText(iColNo - 1)
        End Get
        Set(value As String)
            If Not m_arrCols Is Nothing Then
                If m_arrCols.Length > 0 Then
                    If Not m_arrCols(0).szHeaderText Is Nothing Then
                        m_arrCols(0).szHeaderText(iColNo - 1) = value
                    End If
                End If
            End If
        End Set
    End Property
    Public Property DataType(iColNo As Integer) As enumDataType
        Get
            Return m_arrCols(0).eDataType(iColNo - 1)
        End Get
        Set(value As enumDataType)
            If Not m_arrCols Is Nothing Then
                If m_arrCols.Length > 0 Then
                    If Not m_arrCols(0).eDataType Is Nothing Then
                        m_arrCols(0).eDataType(iColNo - 1) = value
                    End If
                End If
            End If
        End Set
    End Property

    Public Sub FixedColWidth(iColNo As Integer)
        ' Stores the zero-based column index as a key with no value; marking the same column again
        ' is ignored.
        If Not m_arrFixedColWidth.ContainsKey(iColNo - 1) Then
            m_arrFixedColWidth.Add(iColNo - 1, Nothing)
        End If
    End Sub

    Public Sub AutoSetHeaderFont()
        Dim lTotalWidth As Integer
        Dim i As Integer
        Dim j As Integer
        Dim szHeader As String

        ' Shrinks DefaultFontSize one step at a time until the first row's column widths add up to
        ' no more than the control's width. If they already fit, the first pass ends the loop with
        ' nothing changed.
        lTotalWidth = 0
        If Not m_arrCols Is Nothing Then
            If Not m_arrCols(0) Is Nothing Then
                Do
                    lTotalWidth = 0
                    If Not m_arrCols Is Nothing Then
                        For i = 0 To m_arrCols(0).arrSize.Length - 1
                            lTotalWidth = lTotalWidth + m_arrCols(0).arrSize(i)
                        Next i
                    End If
                    If lTotalWidth > Width Then
                        'Keep reducing font size until col sizes less than listview
                        lTotalWidth = 0
                        DefaultFontSize -= 1
                        For i = 0 To m_arrCols(0).arrSize.Length - 1
                            ' Each column is re-measured from SizeChars(i), falling back to its
                            ' header text when that is empty. Widths set earlier by AddCol or
                            ' ColSize are overwritten.
                            szHeader = m_arrCols(0).SizeChars(i)
                            If szHeader.Length = 0 Then
                                szHeader = m_arrCols(0).HeaderText(i)
                            End If
                            m_arrCols(0).arrSize(i) = GetCharWidth(szHeader, -1, FontStyle.Regular)
                            lTotalWidth = lTotalWidth + m_arrCols(0).arrSize(i)
                        Next i
                    End If
                    ' The size check runs after the decrement, so the smallest size tried is 7. At
                    ' size 8 with columns still too wide, one pass at 7 is measured and the loop
                    ' then stops, even if the columns still do not fit.
                    If DefaultFontSize < 8 Then
                        Exit Do
                    End If
                Loop Until lTotalWidth <= Width

            End If
        End If
    End Sub

    Public Sub SizeToCols(iResizeCol As Integer)
        'Last visiblwe column automatically resizes to take up remaing space
        'UNLESS you specify a col number in which case it resizes to that
        Dim i As Integer
        Dim lTotal As Integer, iResize As Integer


        ' The requested column is kept in m_iSizeToCol even when no width is changed below.
        m_iSizeToCol = iResizeCol   'so width always chaNges
        iResize = iResizeCol - 1
        lTotal = 0

        If Not m_arrCols Is Nothing Then
            If Not m_arrCols(0) Is Nothing Then
                If Not m_arrCols Is Nothing Then
                    ' Sums every first-row column except the one being resized.
                    For i = 0 To m_arrCols(0).arrSize.Length - 1
                        If i <> iResize Then
                            lTotal = lTotal + m_arrCols(0).arrSize(i)
                        End If
                    Next i
                End If
                ' Nothing is resized when the other columns total 0, when iResizeCol is 0 or less,
                ' or when they leave no room. Example: Width 500, KeySize 20 and other columns of
                ' 100 and 150 give the target column 230. An index past the column arrays is
                ' swallowed.
                If lTotal <> 0 Then
                    If iResize > -1 Then
                        lTotal = Width - KeySize - lTotal
                        If lTotal > 0 Then
                            Try
                                m_arrCols(0).arrSize(iResize) = lTotal
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Public Sub ClearCols()
        ' Drops all column definitions; AddCol must run again before HeaderText, DataType or the
        ' sizing methods have anything to work on.
        m_arrCols = Nothing
    End Sub
    Public ReadOnly Property Coloums As Integer
        Get
            ' Counts the item rows in m_arrCols, not the columns within a row.
            If Not m_arrCols Is Nothing Then
                Coloums = m_arrCols.Length
            Else
                Coloums = 0
            End If
        End Get
    End Property

    Public Sub AddCol(iColNo As Integer, iItemRow As Integer, iSize As Integer, eJustify As StringAlignment, szHeaderText As String)
        Dim lItemRow As Long, lColNo As Integer, i As Integer

        ' Row and column arrive one-based and are stored zero-based. m_arrCols grows to reach the
        ' row, and the row's four parallel arrays are created sized to reach the column.
        lItemRow = iItemRow - 1
        lColNo = iColNo - 1

        If m_arrCols Is Nothing Then
            ReDim m_arrCols(lItemRow)
        ElseIf m_arrCols.Length < lItemRow + 1 Then
            ReDim Preserve m_arrCols(lItemRow)
        End If
        If m_arrCols(lItemRow) Is Nothing Then
            m_arrCols(lItemRow) = New cExtendedListColoum
        End If
        If m_arrCols(lItemRow).arrSize Is Nothing Then
            ReDim m_arrCols(lItemRow).arrSize(lColNo)
        End If
        If m_arrCols(lItemRow).eJustify Is Nothing Then
            ReDim m_arrCols(lItemRow).eJustify(lColNo)
        End If
        If m_arrCols(lItemRow).szHeaderText Is Nothing Then
            ReDim m_arrCols(lItemRow).szHeaderText(lColNo)
        End If
        If m_arrCols(lItemRow).eDataType Is Nothing Then
            ReDim m_arrCols(lItemRow).eDataType(lColNo)
        End If


        ' Only arrSize's length is tested, so all four arrays must stay the same length; they grow
        ' together and never shrink. Example: AddCol(3, 1, ...) on an empty control makes row 0
        ' with three slots, and slots 0 and 1 keep their defaults until their own AddCol calls.
        If m_arrCols(lItemRow).arrSize.Length < lColNo + 1 Then

            ReDim Preserve m_arrCols(lItemRow).arrSize(lColNo)
            ReDim Preserve m_arrCols(lItemRow).eJustify(lColNo)
            ReDim Preserve m_arrCols(lItemRow).szHeaderText(lColNo)
            ReDim Preserve m_arrCols(lItemRow).eDataType(lColNo)

        End If
        m_arrCols(lItemRow).Size(lColNo) = iSize

        m_arrCols(lItemRow).Justify(lColNo) = eJustify
        m_arrCols(lItemRow).HeaderText(lColNo) = szHeaderText
        ' This overload always resets the column's data type to eNotSet.
        m_arrCols(lItemRow).DataType(lColNo) = enumDataType.eNotSet

    End Sub
    ''' <summary>
    ''' Same as the other AddCol, but stores the given data type instead of eNotSet.
    ''' </summary>
    Public Sub AddCol(iColNo As Integer, iItemRow As Integer, iSize As Integer, eJustify As StringAlignment, szHeaderText As String, eDataType As enumDataType)
        Dim lItemRow As Long, lColNo As Integer, i As Integer

        lItemRow = iItemRow - 1
        lColNo = iColNo - 1

        If m_arrCols Is Nothing Then
            ReDim m_arrCols(lItemRow)
        ElseIf m_arrCols.Length < lItemRow + 1 Then
            ReDim Preserve m_arrCols(lItemRow)
        End If
        If m_arrCols(lItemRow) Is Nothing Then
            m_arrCols(lItemRow) = New cExtendedListColoum
        End If
        If m_arrCols(lItemRow).arrSize Is Nothing Then
            ReDim m_arrCols(lItemRow).arrSize(lColNo)
        End If
        If m_arrCols(lItemRow).eJustify Is Nothing Then
            ReDim m_arrCols(lItemRow).eJustify(lColNo)
        End If
        If m_arrCols(lItemRow).szHeaderText Is Nothing Then
            ReDim m_arrCols(lItemRow).szHeaderText(lColNo)
        End If
        If m_arrCols(lItemRow).eDataType Is Nothing Then
            ReDim m_arrCols(lItemRow).eDataType(lColNo)
        End If


        If m_arrCols(lItemRow).arrSize.Length < lColNo + 1 Then

            ReDim Preserve m_arrCols(lItemRow).arrSize(lColNo)
            ReDim Preserve m_arrCols(lItemRow).eJustify(lColNo)
            ReDim Preserve m_arrCols(lItemRow).szHeaderText(lColNo)
            ReDim Preserve m_arrCols(lItemRow).eDataType(lColNo)

        End If
        m_arrCols(lItemRow).Size(lColNo) = iSize

        m_arrCols(lItemRow).Justify(lColNo) = eJustify
        m_arrCols(lItemRow).HeaderText(lColNo) = szHeaderText
        m_arrCols(lItemRow).DataType(lColNo) = eDataType

    End Sub

    Public Sub ColSizeFromChar(iColNo As Integer, szChars As String)
        Dim lItemRow As Long

        lItemRow = 0

        ' Does nothing while no columns exist. The width comes from GetCharWidth of the sample
        ' text, and any failure while writing it is swallowed.
        If Not m_arrCols Is Nothing Then
            ' This sizes the column of the first item row. A column out of range is ignored.
            If m_arrCols.Length >= lItemRow + 1 Then
                If m_arrCols(lItemRow) Is Nothing Then
                    m_arrCols(lItemRow) = New cExtendedListColoum
                End If
                Try
                    m_arrCols(lItemRow).arrSize(iColNo - 1) = GetCharWidth(szChars, -1, FontStyle.Regular)
                Catch ex As Exception

                End Try

            End If
        End If
    End Sub

    ''' <summary>
    ''' Same first-row rule as ColSizeFromChar. The getter returns 0 for a missing column, and the
    ''' setter is then ignored.
    ''' </summary>
    Public Property ColSize(iColNo As Integer) As Single
        Get
            Dim lItemRow As Long = 0, fResult As Single = 0
            If Not m_arrCols Is Nothing Then
                If m_arrCols.Length >= lItemRow + 1 Then
                    If Not m_arrCols(lItemRow) Is Nothing Then
                        Try
                            fResult = m_arrCols(lItemRow).arrSize(iColNo - 1)
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If
            Return fResult
        End Get
        Set(value As Single)
            Dim lItemRow As Long = 0
            If Not m_arrCols Is Nothing Then
                If m_arrCols.Length >= lItemRow + 1 Then
                    If m_arrCols(lItemRow) Is Nothing Then
                        m_arrCols(lItemRow) = New cExtendedListColoum
                    End If
                    Try
                        ' The setter first creates an empty first row if that slot is Nothing,
                        ' then writes the width; any failure in the write is swallowed.
                        m_arrCols(lItemRow).arrSize(iColNo - 1) = value
                    Catch ex As Exception
                    End Try
                End If
            End If
        End Set
    End Property


End Class

End Namespace
