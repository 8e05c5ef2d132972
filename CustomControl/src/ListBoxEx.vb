' Owner-drawn list box whose entries are ListBoxExItem objects. Each entry holds a grid of cells,
' addressed by 1-based column and row, and a cell holds text or an image. The control keeps one
' shared layout in m_arrCols, with one entry per item row giving each column's pixel width, its
' text alignment and whether it is a toggle column. AddCol and SetToggleCol fill this layout, and
' it must be set up before items are drawn. MeasureItem sizes each entry from its rows' font
' heights plus LinePadding, and DrawItem then splits that height evenly over the rows and paints
' cells left to right by column width. In MultiSelectMode a click flips the clicked item's
' ToggleState, a SelectAllItem entry drives or tracks the others, and GetSelectedToggledItems
' reads that state back.
Namespace CustomControl
Public Class ListBoxEx

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        ' Chains to the parameterless constructor so the layout setup runs, then adds the control
        ' to the container so it is disposed with it.
        MyClass.New()
        Container.Add(Me)
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        MyBase.New()

        InitializeComponent()

        ' Starts with one layout row whose arrays are all Nothing; DrawItem skips any layout row
        ' without column widths, so nothing is painted until AddCol runs.
        ReDim m_arrCols(0)
        Items.Clear()
        ' OwnerDrawVariable makes the base list box raise MeasureItem for each entry, so entries
        ' can differ in height, and DrawItem for painting.
        DrawMode = DrawMode.OwnerDrawVariable
        ' Double buffering, with all painting done in WM_PAINT, keeps Invalidate's full repaints
        ' from flickering.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.SupportsTransparentBackColor, True)
        BorderStyle = Windows.Forms.BorderStyle.None
    End Sub

    Private Structure ITEM_STRUCT
        Dim arrColData() As Object 'array of coloumn data
    End Structure

    ''' <summary>
    ''' Each array is indexed by 0-based column for one item row and holds the width in pixels, the
    ''' toggle flag or the alignment. The three arrays are sized independently, so bToggleCol is
    ''' only read after checking that it exists and is long enough.
    ''' </summary>
    Public Structure ExtendedListColoum
        Dim lSize() As Integer
        Dim bToggleCol() As Boolean
        Dim eJustify() As StringAlignment
    End Structure

    ''' <summary>
    ''' Indexed by 0-based item row and shared by every entry, so row N of every item uses the same
    ''' column widths. Item rows map to layout rows by index, so the layout needs at least as many
    ''' rows as any item.
    ''' </summary>
    Private m_arrCols() As ExtendedListColoum
    Private m_iMaxCol As Integer
    Private m_lMaxItems As Long

    Private m_iLinePadding As Integer = 0
    ''' <summary>
    ''' When True, clicks flip ToggleState on items as well as selecting them.
    ''' </summary>
    Private m_MultiSelectMode As Boolean = False
    ''' <summary>
    ''' Texts drawn in toggle columns for the on and off states; one pair serves every toggle
    ''' column.
    ''' </summary>
    Dim m_szToggleOn As String
    Dim m_szToggleOff As String
    ''' <summary>
    ''' Text colour used for the selected entry in place of its row colour.
    ''' </summary>
    Private m_cHilightForeColour As Color = Color.White
    Private m_ThemeColour As Color

    Public Property HilightForeColour As Color
        Get
            Return m_cHilightForeColour
        End Get
        Set(ByVal Value As Color)
            m_cHilightForeColour = Value
        End Set
    End Property

    Public Property MultiSelectMode As Boolean
        Get
            Return m_MultiSelectMode
        End Get
        Set(ByVal Value As Boolean)
            m_MultiSelectMode = Value
        End Set
    End Property

    Public Property LinePadding() As Integer
        Get
            Return m_iLinePadding
        End Get
        Set(ByVal Value As Integer)
            m_iLinePadding = Value
        End Set
    End Property

    ''' <summary>
    ''' Row and column numbers are 1-based. The layout array is resized to exactly iItemRow entries,
    ''' and that row's width and alignment arrays to exactly iColNo entries. Calls must therefore
    ''' come in ascending order, because a lower number than before drops the later rows or columns.
    ''' Skipped columns keep width 0 and Near alignment. Example: AddCol(1,1,50) then
    ''' AddCol(2,1,80,Center) gives row 0 the widths {50,80}.
    ''' </summary>
    Public Sub AddCol(ByVal iColNo As Integer, _
           ByVal iItemRow As Integer, _
           ByVal iSize As Integer, _
           Optional ByVal eJustify As StringAlignment = StringAlignment.Near)


        'resize array if required
        Dim lRow As Long = iItemRow - 1
        Dim iCol As Integer
        ReDim Preserve m_arrCols(lRow)

        iCol = iColNo - 1
        ReDim Preserve m_arrCols(lRow).lSize(iCol)
        ReDim Preserve m_arrCols(lRow).eJustify(iCol)
        'store size of this list element
        m_arrCols(lRow).lSize(iCol) = iSize
        m_arrCols(lRow).eJustify(iCol) = eJustify

    End Sub

    ''' <summary>
    ''' Marks a 1-based column as a toggle column, in which DrawItem shows the on or off text
    ''' according to each item's ToggleState instead of the cell's data. The texts are stored for
    ''' the whole control, so a later call replaces them for every toggle column.
    ''' </summary>
    Public Sub SetToggleCol(ByVal iColNo As Integer, szToggleOn As String, szToggleOff As String)
        Dim iCol As Integer
        Dim lRow As Long
        iCol = iColNo - 1
        ' Grows the flag array only when it is too short, so flags already set for higher columns
        ' are kept.
        If m_arrCols(0).bToggleCol Is Nothing OrElse m_arrCols(0).bToggleCol.Length <= iCol Then
            ReDim Preserve m_arrCols(0).bToggleCol(iCol)
        End If
        ' lRow is never assigned and stays 0, so toggle flags are only ever set on the first
        ' layout row. The flag array grows to fit the highest column given.
        m_arrCols(lRow).bToggleCol(iCol) = True
        m_szToggleOn = szToggleOn
        m_szToggleOff = szToggleOff
    End Sub

    'returns the data item for the current object
    Default Public ReadOnly Property ItemValue(ByVal iListRow As Integer, ByVal lCol As Integer, ByVal lItemRow As Integer) As String
        Get
            ' iListRow is the 0-based list index, while lCol and lItemRow are 1-based and go to
            ' the item's Item property, which returns an empty string when out of range.
            Return CType(Items.Item(iListRow), ListBoxExItem).Item(lCol, lItemRow)
        End Get
    End Property

    ''' <summary>
    ''' Clears only each item's own Selected flag; the list box's selection and the toggle states
    ''' are left as they are.
    ''' </summary>
    Public Sub ResetSelected()
        Dim x As Integer
        Dim i As ListBoxExItem
        For x = 0 To Items.Count - 1
            i = CType(Items(x), ListBoxExItem)
            If i.Selected = True Then
                i.Selected = False
            End If
        Next
    End Sub

    Private Sub ListBoxEx_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        If MultiSelectMode = True Then
            Dim ListBoxExItem As ListBoxExItem = Me.SelectedItem
            If Not ListBoxExItem Is Nothing Then
                ListBoxExItem.ToggleState = Not ListBoxExItem.ToggleState
                ' A select-all item pushes its new state to every item, itself included, so
                ' ticking it ticks all of them and unticking it clears all of them.
                If ListBoxExItem.SelectAllItem = True Then
                    'the toggle state has changed
                    'change all of em!
                    For Each item As ListBoxExItem In Me.Items
                        item.ToggleState = ListBoxExItem.ToggleState
                    Next
                Else
                    'check to see if there is a select ALL
                    If ListBoxExItem.ToggleState = False Then
                        'we have unselected an item
                        'check to see if there is a selectAll in the list
                        For Each item As ListBoxExItem In Me.Items
                            ' Unticking an ordinary item also unticks each select-all item.
                            ' Ticking the last ordinary item does not tick select-all back on.
                            If item.SelectAllItem = True Then
                                'there is a selllect all, unselect it....
                                item.ToggleState = ListBoxExItem.ToggleState
                            End If
                        Next

                    End If
                End If
                ' Toggle texts are painted in DrawItem, so the list is repainted to show the
                ' changed states.
                Me.Invalidate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Paints one entry by dividing its height evenly among the item's rows. Each row is drawn from
    ''' x = 0 across its layout row's columns, and each cell is drawn as a scaled image, a toggle
    ''' text or a string.
    ''' </summary>
    Private Sub ListBoxEX_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles MyBase.DrawItem

        Dim iRow As Integer
        Dim iCol As Integer
        Dim iCurrentX As Integer
        Dim iCurrentY As Integer
        Dim iMaxRows As Integer
        Dim fAdjustHeight As Double
        Dim fontThis As Font = Nothing


        'Check the item's index before painting... 
        If e.Index >= 0 Then
            ' Fills the background in the selected or normal colour, according to e.State, before
            ' any cell is drawn over it.
            e.DrawBackground()
            iCurrentY = e.Bounds.Y

            Dim item As ListBoxExItem
            Try
                ' An entry that is not a ListBoxExItem fails the cast and is left with only its
                ' background painted.
                item = CType(Items(e.Index), ListBoxExItem)
            Catch ex As Exception
                item = Nothing
            End Try
            If item Is Nothing Then
                Exit Sub
            End If
            iMaxRows = item.Rows

            'work out the max cell height in this item
            'for this row
            fAdjustHeight = e.Bounds.Height / iMaxRows
            item = CType(Items(e.Index), ListBoxExItem)
            ' Every row gets an equal share whatever its own font, so a 40-pixel entry with 2 rows
            ' gives 20 pixels per row. MeasureItem sums per-row font heights, so rows with
            ' different fonts are drawn in equal bands rather than at their measured heights. An
            ' item with zero rows skips this loop.
            For iRow = 0 To iMaxRows - 1
                'draw each row of the item
                iCurrentX = 0
                ' A layout row without widths is skipped but still advances iCurrentY, which
                ' leaves an empty band.
                If m_arrCols(iRow).lSize Is Nothing Then
                Else
                    ' RowFontSize is 1-based and returns 0 when unset, in which case the control's
                    ' own font is used.
                    If item.RowFontSize(iRow + 1) > 0 Then
                        fontThis = cFonts.GetFont(Me.Font.Name, item.RowFontSize(iRow + 1), Me.Font.Style)
                    Else
                        fontThis = Me.Font
                    End If
                    If item.RowColour(iRow + 1) = Color.Empty Then
                        ' An unset row colour is written back into the item as the control's
                        ' ForeColor, so the item keeps that colour even if ForeColor changes
                        ' later.
                        item.RowColour(iRow + 1) = Me.ForeColor
                    End If

                    'create a new brush for colours etc
                    Dim brush As Brush = Nothing

                    'Determine the ForeColor based on whether or not the Item is selected... 
                    If (e.State And DrawItemState.Selected) = DrawItemState.Selected Then
                        ' A selected entry draws every cell's text in HilightForeColour instead of
                        ' its row colour.
                        brush = New SolidBrush(HilightForeColour)
                    Else
                        brush = New SolidBrush(item.RowColour(iRow + 1))
                    End If

                    ' The column count comes from the layout, not the item; cells the item lacks
                    ' return an empty string and draw nothing visible.
                    For iCol = 0 To m_arrCols(iRow).lSize.Length - 1
                        'draw obs bitmaps
                        If TypeOf (item.Item(iCol + 1, iRow + 1)) Is Image Then
                            Dim img As Image = CType(item.Item(iCol + 1, iRow + 1), Image)
                            'the image will be scaled to the row height 
                            Dim iMaxWidth As Integer = CInt(fAdjustHeight)
                            ' Both limits are the row height, so the image is fitted into a square
                            ' as tall as its row band.
                            Dim iMaxHeight As Integer = CInt(fAdjustHeight)


                            Dim w As Integer
                            Dim h As Integer

                            Try
                                w = img.Width
                            Catch ex As Exception
                                w = 0
                            End Try
                            Try
                                h = img.Height
                            Catch ex As Exception
                                h = 0
                            End Try
                            Dim x As Integer
                            Dim y As Integer

                            ' An image whose size cannot be read is treated as 0x0 and skipped,
                            ' which avoids dividing by zero.
                            If w > 0 And h > 0 Then
                                Dim ratiox As Double = iMaxWidth / w
                                Dim ratioy As Double = iMaxHeight / h
                                ' The smaller ratio is used so the image keeps its aspect ratio
                                ' and fits both limits. A 64x32 image in a 20-pixel row gives
                                ' ratios 0.3125 and 0.625, so it is drawn 20x10 at the cell's
                                ' top-left.
                                If ratiox < ratioy Then
                                    x = w * ratiox
                                    y = h * ratiox
                                Else
                                    x = w * ratioy
                                    y = h * ratioy
                                End If
                                Try
                                    e.Graphics.DrawImage(img, New Rectangle(iCurrentX, iCurrentY, x, y))
                                Catch ex As Exception
                                End Try
                            End If

                            'end drawing image
                        ElseIf (TypeOf (item.Item(iCol + 1, iRow + 1)) Is Bitmap) Then
                            Try
                                e.Graphics.DrawImage(item.Item(iCol + 1, iRow + 1), iCurrentX, iCurrentY)
                            Catch ex As Exception

                            End Try
                        Else  'try to draw the item
                            Dim sizMeasureText As SizeF
                            Dim bToggle As Boolean = False
                            Dim szToggle As String
                            ' The flag array may be absent or shorter than the column count, so
                            ' both cases are checked before it is read.
                            If Not m_arrCols(iRow).bToggleCol Is Nothing Then
                                If iCol < m_arrCols(iRow).bToggleCol.Length AndAlso m_arrCols(iRow).bToggleCol(iCol) Then
                                    bToggle = True
                                End If

                            End If
                            If bToggle Then
                                'texts checked
                                szToggle = ""
                                ' The toggle text follows the item's ToggleState, not the list's
                                ' selection.
                                If item.ToggleState Then
                                    szToggle = m_szToggleOn
                                Else
                                    szToggle = m_szToggleOff
                                End If
                                sizMeasureText = e.Graphics.MeasureString(szToggle, fontThis)
                                Dim a1Y As Integer = CInt(fAdjustHeight / 2)
                                Dim a2Y As Integer = CInt(sizMeasureText.Height / 2)
                                ' Shifts the text so its middle sits on the middle of the row
                                ' band: a 20-pixel band and 14-pixel text give 10 - 7 = 3 pixels
                                ' down.
                                Dim iCenY As Integer = a1Y - a2Y
                                e.Graphics.DrawString(szToggle, fontThis, brush, iCurrentX, iCurrentY + iCenY)
                            Else
                                sizMeasureText = e.Graphics.MeasureString(item.Item(iCol + 1, iRow + 1), fontThis)
                                Dim a1Y As Integer = CInt(fAdjustHeight / 2)
                                Dim a2Y As Integer = CInt(sizMeasureText.Height / 2)
                                Dim iCenY As Integer = a1Y - a2Y
                                Dim stringformat As New StringFormat()
                                ' The point origin is moved within the column: Center centres the
                                ' text in it and Far ends the text at its right edge. Text is not
                                ' clipped to the column width.
                                stringformat.Alignment = m_arrCols(iRow).eJustify(iCol)
                                Dim fTextX As Single = iCurrentX
                                If stringformat.Alignment = StringAlignment.Center Then
                                    ' A 100-pixel Center column starting at x = 50 draws with
                                    ' origin 100, so the string is centred on the middle of the
                                    ' column.
                                    fTextX += m_arrCols(iRow).lSize(iCol) / 2.0F
                                ElseIf stringformat.Alignment = StringAlignment.Far Then
                                    fTextX += m_arrCols(iRow).lSize(iCol)
                                End If
                                e.Graphics.DrawString(item.Item(iCol + 1, iRow + 1), fontThis, brush, fTextX, iCurrentY + iCenY, stringformat)
                                stringformat.Dispose()
                                stringformat = Nothing
                            End If
                        End If
                        ' Columns sit side by side, each starting where the previous one's layout
                        ' width ended, whatever was actually drawn in it.
                        iCurrentX += m_arrCols(iRow).lSize(iCol)
                    Next
                    ' A brush is created for each row, so it is released before the next row
                    ' starts.
                    brush.Dispose()
                    brush = Nothing
                End If
                ' iCurrentY is an Integer, so the fractional row height is rounded on each
                ' addition.
                iCurrentY += fAdjustHeight
            Next

            ' Draws the focus rectangle only when e.State marks the entry as focused.
            e.DrawFocusRectangle()
        End If
    End Sub

    ''' <summary>
    ''' Sets each entry's height to the sum, over its rows, of the tallest text height among that
    ''' row's cells, plus LinePadding.
    ''' </summary>
    Private Sub ListBoxEx_MeasureItem(ByVal sender As Object, ByVal e As System.Windows.Forms.MeasureItemEventArgs) Handles MyBase.MeasureItem
        Dim height As Double = 0
        Dim iLines As Integer
        Dim lFontHeight As SizeF
        Dim fontThis As Font
        Dim iSubLine As Integer


        Dim item As ListBoxExItem
        Try
            item = CType(Items(e.Index), ListBoxExItem)
        Catch ex As Exception
            item = Nothing
        End Try
        If Not item Is Nothing Then
            iLines = item.Rows
            For x As Integer = 1 To iLines
                'get the rows string count
                Dim fThisRowHeight As Single = 0
                ' item(x) is the default Cols property: the number of cells stored in that 1-based
                ' row.
                Dim iSubLines As Integer = item(x)
                For iSubLine = 1 To iSubLines
                    ' Every cell in a row uses the same row font, so for any row with at least one
                    ' cell the inner loop yields that font's height.
                    If item.RowFontSize(x) > 0 Then
                        fontThis = cFonts.GetFont(Me.Font.Name, item.RowFontSize(x), Me.Font.Style)
                    Else
                        fontThis = Me.Font
                    End If

                    ' The height of a single capital letter is taken as the line height for that
                    ' font.
                    lFontHeight = e.Graphics.MeasureString("A", fontThis)
                    If lFontHeight.Height > fThisRowHeight Then
                        fThisRowHeight = lFontHeight.Height
                    End If
                Next
                ' A row with no cells still takes one line of the control's font, so empty rows
                ' keep their place.
                If iSubLines = 0 Then
                    lFontHeight = e.Graphics.MeasureString("A", Me.Font)
                    If lFontHeight.Height > fThisRowHeight Then
                        fThisRowHeight = lFontHeight.Height
                    End If
                End If
                height += fThisRowHeight
            Next
        End If

        ' Rows measuring 15 and 20 pixels with LinePadding 4 give a height of 39. An entry that is
        ' not a ListBoxExItem gets just the padding.
        e.ItemHeight = CInt(height + m_iLinePadding)
    End Sub

    Public Property ThemeColour As Color
        Get
            Return m_ThemeColour
        End Get
        Set(ByVal Value As Color)
            m_ThemeColour = Value
        End Set
    End Property

    Property SelectedItemData As Object
        'selects 
        Get
            ' Returns Nothing when no entry is selected, otherwise that entry's ItemData.
            Dim li As ListBoxExItem = CType(Me.SelectedItem, ListBoxExItem)
            If Not li Is Nothing Then
                Return li.ItemData
            Else
                Return Nothing
            End If
        End Get
        Set(value As Object)
            Dim li As ListBoxExItem
            For Each li In Me.Items
                ' Stops at the first item whose ItemData compares equal to value; with no match
                ' the selection is left unchanged.
                If li.ItemData = value Then
                    li.Selected = True
                    Me.SelectedItem = li
                    Me.Invalidate()
                    Exit Property
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Returns the items counted as chosen. If the first select-all item in the list is ticked,
    ''' that is every item that is not a select-all item, whatever its own toggle. Otherwise it is
    ''' each item whose ToggleState is True.
    ''' </summary>
    Public Function GetSelectedToggledItems() As ArrayList
        Dim ls As ListBoxExItem
        Dim lstResults As New ArrayList

        'check to see if we have a select all
        Dim bSelectAll As Boolean = False

        For Each ls In Me.Items
            ' Only the first select-all item decides, because the loop stops there whether it is
            ' ticked or not.
            If ls.SelectAllItem = True Then
                If ls.ToggleState = True Then
                    bSelectAll = True
                    Exit For
                Else
                    Exit For
                End If
            End If
        Next
        If bSelectAll = True Then
            'find just the toggles
            For Each ls In Me.Items
                If ls.SelectAllItem = False Then
                    lstResults.Add(ls)
                End If
            Next
        Else
            'Find only the selected..
            For Each ls In Me.Items
                If ls.ToggleState Then
                    lstResults.Add(ls)
                End If
            Next
        End If
        Return lstResults
    End Function

    ''' <summary>
    ''' Holds one list entry as rows of cells with 1-based row and column numbers. Alongside the
    ''' cells it keeps a text colour and font size per row, two free data slots, and the Selected,
    ''' ToggleState and SelectAllItem flags that the list reads.
    ''' </summary>
    Public Class ListBoxExItem
        Private Structure DATA_STRUCT
            Dim szData() As Object
            Dim objColour As Color
            Dim lFontSize As Single
        End Structure
        Public Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' One element per row, grown on demand by the Item setter; Rows reports its length.
        ''' </summary>
        Private m_ArrData() As DATA_STRUCT
        ''' <summary>
        ''' Caller-owned value that SelectedItemData uses to find and report the entry.
        ''' </summary>
        Private m_ItemData As Object
        Private m_ItemData2 As Object
        Private m_bSelected As Boolean
        Private m_bToggleOn As Boolean
        Private m_bSelectALLItem As Boolean

        Public Property ToggleState As Boolean
            Get
                Return m_bToggleOn
            End Get
            Set(ByVal Value As Boolean)
                m_bToggleOn = Value
            End Set
        End Property
        Public Property ItemData As Object
            Get
                Return m_ItemData
            End Get
            Set(ByVal Value As Object)
                m_ItemData = Value
            End Set
        End Property
        Public Property ItemData2 As Object
            Get
                Return m_ItemData2
            End Get
            Set(ByVal Value As Object)
                m_ItemData2 = Value
            End Set
        End Property
        Public Property SelectAllItem As Boolean
            Get
                Return m_bSelectALLItem
            End Get
            Set(ByVal Value As Boolean)
                m_bSelectALLItem = Value
            End Set
        End Property
        Public ReadOnly Property Rows As Integer
            Get
                If m_ArrData Is Nothing Then
                    Return 0
                Else
                    Return m_ArrData.Length
                End If
            End Get
        End Property
        Default Public ReadOnly Property Cols(iRow As Integer) As Integer
            Get
                If m_ArrData Is Nothing Then
                    Return 0
                Else
                    ' Returns 0 for a row beyond the stored rows or for a row with no cells.
                    If m_ArrData.Length < iRow Then Return 0
                    If m_ArrData(iRow - 1).szData Is Nothing Then Return 0
                    Return m_ArrData(iRow - 1).szData.Length
                End If
            End Get
        End Property
        ''' <summary>
        ''' Uses the same bounds rules as Item, but the cell is cast to String, so it suits text
        ''' cells.
        ''' </summary>
        Public ReadOnly Property StringItem(ByVal lCol As Integer, ByVal lItemRow As Integer) As String
            Get
                Dim szResult As String = String.Empty
                If m_ArrData Is Nothing Then
                    Return szResult
                Else
                    'check bounds
                    If m_ArrData.Length < lItemRow Then
                        Return szResult
                    End If
                    If m_ArrData(lItemRow - 1).szData Is Nothing OrElse m_ArrData(lItemRow - 1).szData.Length < lCol Then
                        Return szResult
                    End If
                    'we have a good index to return
                    szResult = CType(m_ArrData(lItemRow - 1).szData(lCol - 1), String)
                    Return szResult
                End If
            End Get
        End Property

        Public Property Item(ByVal lCol As Integer, ByVal lItemRow As Integer) As Object
            Get
                ' Out-of-range reads return an empty string rather than failing, which lets
                ' DrawItem walk layout columns the item never filled.
                If m_ArrData Is Nothing Then
                    Return ""
                Else
                    'check bounds
                    If m_ArrData.Length < lItemRow Then
                        Return ""
                    End If
                    If m_ArrData(lItemRow - 1).szData Is Nothing OrElse m_ArrData(lItemRow - 1).szData.Length < lCol Then
                        Return ""
                    End If
                    'we have a good index to return
                    Return m_ArrData(lItemRow - 1).szData(lCol - 1)

                End If
            End Get

            Set(ByVal Value As Object)
                ' Writing a cell grows the row array, and that row's cell array, just enough to
                ' hold it while keeping existing contents; skipped rows and cells stay empty.
                ' Example: setting Item(3, 2) on a new item creates 2 rows, and row 2 holds 3
                ' cells of which only the third is set.
                If m_ArrData Is Nothing Then
                    ReDim m_ArrData(lItemRow - 1)
                End If
                If m_ArrData.Length < lItemRow Then
                    ReDim Preserve m_ArrData(lItemRow - 1)
                End If

                If m_ArrData(lItemRow - 1).szData Is Nothing Then
                    ReDim m_ArrData(lItemRow - 1).szData(lCol - 1)
                End If
                If m_ArrData(lItemRow - 1).szData.Length < lCol Then
                    ReDim Preserve m_ArrData(lItemRow - 1).szData(lCol - 1)
                End If
                'store data
                m_ArrData(lItemRow - 1).szData(lCol - 1) = Value

            End Set
        End Property
        Public Property Selected() As Boolean
            Set(ByVal Value As Boolean)
                m_bSelected = Value
            End Set
            Get
                Return m_bSelected
            End Get
        End Property
        ''' <summary>
        ''' An unset or out-of-range row reads as Color.Empty, which DrawItem replaces with the
        ''' control's ForeColor. The setter needs the row to exist already, so set a cell in that
        ''' row first.
        ''' </summary>
        Public Property RowColour(ByVal lItemRow As Integer) As Color
            Get
                If m_ArrData Is Nothing Then
                    Return Nothing
                Else
                    'check bounds
                    If m_ArrData.Length < lItemRow Then
                        Return Nothing
                    End If
                    'we have a good index to return
                    Return m_ArrData(lItemRow - 1).objColour
                End If
            End Get

            Set(ByVal Value As Color)
                'we have a good index to store 
                m_ArrData(lItemRow - 1).objColour = Value
            End Set
        End Property
        ''' <summary>
        ''' 0 means unset, and DrawItem and MeasureItem then use the control's own font; as with
        ''' RowColour, the setter needs the row to exist.
        ''' </summary>
        Public Property RowFontSize(ByVal lItemRow As Integer) As Single
            Get
                If m_ArrData Is Nothing Then
                    Return 0
                Else
                    'check bounds
                    If lItemRow < 1 Then
                        Return 0
                    End If
                    If m_ArrData.Length < lItemRow Then
                        Return 0
                    End If
                    'we have a good index to return
                    Return m_ArrData(lItemRow - 1).lFontSize
                End If
            End Get

            Set(ByVal Value As Single)
                'we have a good index to store 
                m_ArrData(lItemRow - 1).lFontSize = Value
            End Set
        End Property
    End Class

End Class
End Namespace
