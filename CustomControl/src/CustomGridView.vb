' Draws a scrollable grid of text cells on a Windows Forms control, with an optional header row
' and four scroll keys along the right and bottom edges. Cells live in a table keyed by "row:col"
' strings and are created on first read or first paint. Column and row settings sit in tables
' keyed by number and fall back to default sizes. OnPaint renders through PaintIt into an
' offscreen bitmap, and PaintIt records each drawn cell's rectangle, which the mouse handlers test
' to select cells, raise OnCellClick and press scroll keys. Row moves and deletes rekey the cell
' table so each key and its cell's Row agree.
Imports System.Drawing.Drawing2D
Imports CustomControl.Theme

Namespace CustomControl
Public Class CustomGridView
    Inherits System.Windows.Forms.Control


#Region "Classes"
    ''' <summary>
    ''' Holds one cell's value, extra data and drawing options. The grid stores it under the key
    ''' "Row:Col", so Row must match the key it is stored under.
    ''' </summary>
    Public Class cGridCell

        Private m_objItem As Object
        Private m_objItemData As Object
        ''' <summary>
        ''' Becomes True when Item or ItemData is set to a different value, and nothing in this
        ''' class sets it back, so it tells whether the cell has ever been changed.
        ''' </summary>
        Private m_bDataHasChanged As Boolean = False
        Private m_iCol As Integer
        Private m_iRow As Integer
        ''' <summary>
        ''' An empty name and a zero size make DrawCell use the control's own font name and size.
        ''' </summary>
        Private m_szFontName As String = String.Empty
        Private m_iFontSize As Single = 0
        Private m_objFontColor As Color = Color.Black
        Private m_bBold As Boolean
        Private m_bItalic As Boolean
        Private m_bUnderLine As Boolean
        ''' <summary>
        ''' Both are passed to the StringFormat in DrawCell: text sits at the near side horizontally
        ''' and is centred vertically unless changed.
        ''' </summary>
        Private m_eStringAlignment As StringAlignment = StringAlignment.Near
        Private m_eLineAlignment As StringAlignment = StringAlignment.Center
        ''' <summary>
        ''' The mouse handlers skip read-only cells, so these cells cannot be selected or clicked.
        ''' </summary>
        Private m_bReadonly As Boolean
        ''' <summary>
        ''' DrawCell draws TopLine and BottomLine as 2-pixel black rules along the cell's upper and
        ''' lower edges.
        ''' </summary>
        Private m_bTopLine As Boolean
        Private m_bBottomLine As Boolean
        Private m_bLeftLine As Boolean
        Private m_bRightLine As Boolean

#Region "Properties"
        Public ReadOnly Property DataHasChanged() As Boolean
            Get
                Return m_bDataHasChanged
            End Get
        End Property
        ''' <summary>
        ''' Col is fixed at construction. The row moves change Row but not the column, and they
        ''' rebuild keys from Col.
        ''' </summary>
        Public ReadOnly Property Col() As Integer
            Get
                Return m_iCol
            End Get
        End Property

        ''' <summary>
        ''' MoveRowUp, MoveRowDown and DeleteRow rewrite Row when they move the cell to another key.
        ''' Setting Row alone does not move the cell's entry in the grid.
        ''' </summary>
        Public Property Row() As Integer
            Get
                Return m_iRow
            End Get
            Set(ByVal Value As Integer)
                m_iRow = Value
            End Set
        End Property

        Public Property ReadOnlyCell() As Boolean
            Get
                Return m_bReadonly
            End Get
            Set(ByVal Value As Boolean)
                m_bReadonly = Value
            End Set
        End Property
        Public Property TopLine() As Boolean
            Get
                Return m_bTopLine
            End Get
            Set(ByVal Value As Boolean)
                m_bTopLine = Value
            End Set
        End Property
        Public Property BottomLine() As Boolean
            Get
                Return m_bBottomLine
            End Get
            Set(ByVal Value As Boolean)
                m_bBottomLine = Value
            End Set
        End Property
        Public Property LeftLine() As Boolean
            Get
                Return m_bLeftLine
            End Get
            Set(ByVal Value As Boolean)
                m_bLeftLine = Value
            End Set
        End Property
        Public Property RightLine() As Boolean
            Get
                Return m_bRightLine
            End Get
            Set(ByVal Value As Boolean)
                m_bRightLine = Value
            End Set
        End Property
        Public Property StringAlignMent() As StringAlignment
            Get
                Return (m_eStringAlignment)
            End Get
            Set(ByVal Value As StringAlignment)
                m_eStringAlignment = Value
            End Set
        End Property
        Public Property LineAlignMent() As StringAlignment
            Get
                Return m_eLineAlignment
            End Get
            Set(ByVal Value As StringAlignment)
                m_eLineAlignment = Value
            End Set
        End Property

        Public Property UnderLine() As Boolean
            Get
                Return m_bUnderLine
            End Get
            Set(ByVal Value As Boolean)
                m_bUnderLine = Value
            End Set
        End Property

        Public Property Italic() As Boolean
            Get
                Return m_bItalic
            End Get
            Set(ByVal Value As Boolean)
                m_bItalic = Value
            End Set
        End Property

        Public Property Bold() As Boolean
            Get
                Return m_bBold
            End Get
            Set(ByVal Value As Boolean)
                m_bBold = Value
            End Set
        End Property

        Public Property FontColour() As Color
            Get
                Return m_objFontColor
            End Get
            Set(ByVal Value As Color)
                m_objFontColor = Value
            End Set
        End Property

        Public Property FontSize() As Single
            Get
                Return m_iFontSize
            End Get
            Set(ByVal Value As Single)
                m_iFontSize = Value
            End Set
        End Property

        Public Property FontName() As String
            Get
                Return m_szFontName
            End Get
            Set(ByVal Value As String)
                m_szFontName = Value
            End Set
        End Property

        ''' <summary>
        ''' DataHasChanged is flagged only when the new value differs from the current one, so
        ''' assigning the same value again leaves the flag untouched.
        ''' </summary>
        Public Property Item() As Object
            Get
                Return m_objItem
            End Get
            Set(ByVal Value As Object)
                If m_objItem <> Value Then
                    m_objItem = Value
                    m_bDataHasChanged = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Object.Equals handles Nothing on either side, so the first assignment and clearing the
        ''' data both count as changes.
        ''' </summary>
        Public Property ItemData() As Object
            Get
                Return m_objItemData
            End Get
            Set(ByVal Value As Object)
                If Not Object.Equals(m_objItemData, Value) Then
                    m_objItemData = Value
                    m_bDataHasChanged = True
                End If
            End Set
        End Property

#End Region

#Region "Procedures"

#End Region

#Region " Constructor "

        ''' <summary>
        ''' The grid passes the same row and column numbers it uses in the cell's key.
        ''' </summary>
        Public Sub New(ByVal iRow As Integer, ByVal iCol As Integer)
            m_iRow = iRow
            m_iCol = iCol
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Per-column settings, reached through the default ColProp property. PaintIt reads Width to
    ''' lay out the column and HeaderText for the header row.
    ''' </summary>
    Public Class cGridCol
        Private m_iWidth As Integer
        Private m_szHeaderText As String

        Private m_objItemData As Object
        Public Property ItemData() As Object
            Get
                Return m_objItemData
            End Get
            Set(ByVal Value As Object)
                m_objItemData = Value
            End Set
        End Property

        Public Property Width() As Integer
            Get
                Return m_iWidth
            End Get
            Set(ByVal Value As Integer)
                m_iWidth = Value
            End Set
        End Property

        Public Property HeaderText() As String
            Get
                ' A header that was never set reads as an empty string, so the header row draws
                ' that column blank.
                If m_szHeaderText Is Nothing Then Return String.Empty Else Return m_szHeaderText
            End Get
            Set(ByVal Value As String)
                m_szHeaderText = Value
            End Set
        End Property

        ''' <summary>
        ''' Width comes from the grid's default column width at the moment the column object is
        ''' made.
        ''' </summary>
        Public Sub New(ByVal iCol As Integer, ByVal iWidth As Integer)
            m_iWidth = iWidth

        End Sub
    End Class

    ''' <summary>
    ''' Holds a row's height. Rows without an entry in m_arrRows use DefaultRowHeight, and DeleteRow
    ''' renumbers the entries it finds.
    ''' </summary>
    Private Class cGridRow
        Private m_iHeight As Integer
        Public Property Height() As Integer
            Get
                Return m_iHeight
            End Get
            Set(ByVal Value As Integer)
                m_iHeight = Value
            End Set
        End Property
        Public Sub New(ByVal iRow As Integer, ByVal iHeight As Integer)
            m_iHeight = iHeight
        End Sub
    End Class
    ''' <summary>
    ''' The screen rectangle a cell occupied in the last paint. It is used for hit-testing and to
    ''' decide which cell gets the selection frame.
    ''' </summary>
    Private Class cGridCellLocation
        Private m_iRow As Integer
        Private m_icol As Integer
        Private m_objRect As New Rectangle
        Private m_objLayRect As New RectangleF
        ''' <summary>
        ''' Built the same way as the keys of the cell table, so a location can look up its cell and
        ''' be compared with the selected key.
        ''' </summary>
        Public ReadOnly Property Key() As String
            Get
                Return m_iRow & ":" & m_icol
            End Get
        End Property
        Public Sub New(ByVal iRow As Integer, ByVal iCol As Integer)
            m_iRow = iRow
            m_icol = iCol
        End Sub
        Public Property XPos() As Integer
            Get
                Return m_objRect.X
            End Get
            Set(ByVal Value As Integer)
                m_objRect.X = Value
            End Set
        End Property
        Public Property YPos() As Integer
            Get
                Return m_objRect.Y
            End Get
            Set(ByVal Value As Integer)
                m_objRect.Y = Value
            End Set
        End Property
        Public Property Width() As Integer
            Get
                Return m_objRect.Width
            End Get
            Set(ByVal Value As Integer)
                m_objRect.Width = Value
            End Set
        End Property
        Public Property Height() As Integer
            Get
                Return m_objRect.Height
            End Get
            Set(ByVal Value As Integer)
                m_objRect.Height = Value
            End Set
        End Property
        ''' <summary>
        ''' Returns a copy of the rectangle structure, while the setters above change the stored
        ''' one.
        ''' </summary>
        Public ReadOnly Property Rect() As Rectangle
            Get
                Return m_objRect
            End Get
        End Property
        ''' <summary>
        ''' Copies the integer rectangle into a RectangleF on each read, because DrawString takes a
        ''' floating-point layout rectangle.
        ''' </summary>
        Public ReadOnly Property LayRect() As RectangleF
            Get
                m_objLayRect.X = m_objRect.X
                m_objLayRect.Y = m_objRect.Y
                m_objLayRect.Width = m_objRect.Width
                m_objLayRect.Height = m_objRect.Height
                Return m_objLayRect
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds every cell that has been read, set or painted, keyed "row:col". Positions never
    ''' touched have no entry.
    ''' </summary>
    Private m_collCells As New Hashtable()

    ''' <summary>
    ''' Row and column counts. The Cell accessor and AddRow can raise the row count, and DeleteRow
    ''' lowers it.
    ''' </summary>
    Private m_iRows As Integer
    Private m_iCols As Integer
    ''' <summary>
    ''' Column and row settings keyed by number. A missing entry means the default width or height.
    ''' </summary>
    Private m_arrCols As New Hashtable()
    Private m_arrRows As New Hashtable()
    Private m_iStdColWidth As Integer = 100
    Private m_iStdRowHeight As Integer = 30
    ''' <summary>
    ''' Rebuilt on each paint with the cells laid out at that time. The mouse handlers search it.
    ''' </summary>
    Private m_arrCellLocations As New Hashtable()
    Private m_objCellOutLinePen As New Pen(Color.LightGray)
    Private m_objCellHiLightPen As New Pen(Color.Blue)
    Private m_bShowScrollKeys As Boolean = True
    Private m_bShowHeaders As Boolean

    ''' <summary>
    ''' Scroll key records keyed 1 to 4 for up, down, left and right. PaintIt reads all four by
    ''' those numbers, so the constructor must create them.
    ''' </summary>
    Private m_CollKeys As New Hashtable()
    Private m_Theme As fsButton.Themes = fsButton.Themes.SoftTouch
    ''' <summary>
    ''' Sets the thickness of the key strips along the right and bottom edges and the side length of
    ''' each square key.
    ''' </summary>
    Private m_iKeySize As Integer = 30

    Private m_objMainGridColour As System.Drawing.Color = Color.White
    Private m_bMouseDown As Boolean = False
    ''' <summary>
    ''' The key currently held down. The repeat timer keeps scrolling in its direction until
    ''' OnMouseUp clears it.
    ''' </summary>
    Private m_objRepeatKey As CustomJournalKey
    Private WithEvents m_RepeatTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Key of the selected cell, or empty when nothing is selected.
    ''' </summary>
    Private m_szCurrentCellKey As String = String.Empty
    ''' <summary>
    ''' First visible column and row, counted from 1. The scroll keys move them, and PaintIt starts
    ''' laying out from them.
    ''' </summary>
    Private m_ixArrayPos As Integer = 1
    Private m_iyArrayPos As Integer = 1
    ''' <summary>
    ''' Offscreen buffer matching the control size. The resize handler sets it to Nothing so OnPaint
    ''' builds a new one.
    ''' </summary>
    Private m_bmpOffscreen As Bitmap = Nothing

#End Region

    ''' <summary>
    ''' Raised from OnMouseUp when the press and the release both land on the same selectable cell.
    ''' The arguments carry the stored cell itself.
    ''' </summary>
    Public Event OnCellClick(ByVal sender As Object, ByVal e As CustomGridViewEventArgs)
    ''' <summary>
    ''' Walks the whole cell table, so only cells that already exist are returned, and their order
    ''' follows the hashtable rather than row numbers.
    ''' </summary>
    Public Function GetCellsForCol(ByVal iCol As Integer) As ArrayList
        Dim collCells As New ArrayList
        Dim objCell As cGridCell
        Dim objDictionaryNode As DictionaryEntry

        Dim enumerator As IDictionaryEnumerator = m_collCells.GetEnumerator()

        While enumerator.MoveNext()
            objDictionaryNode = enumerator.Current
            objCell = CType(objDictionaryNode.Value, cGridCell)
            If objCell.Col = iCol Then
                collCells.Add(objCell)
            End If
        End While

        Return collCells

    End Function

    ''' <summary>
    ''' Used for columns that have no entry yet and for entries created afterwards. Existing entries
    ''' keep their width.
    ''' </summary>
    Public Property DefaultColWidth() As Integer
        Get
            Return m_iStdColWidth
        End Get
        Set(ByVal Value As Integer)
            m_iStdColWidth = Value
        End Set
    End Property

    Public Property DefaultRowHeight() As Integer
        Get
            Return m_iStdRowHeight
        End Get
        Set(ByVal Value As Integer)
            m_iStdRowHeight = Value
        End Set
    End Property

    ''' <summary>
    ''' PaintIt uses this colour to fill the grid area behind the cells. Setting it does not request
    ''' a repaint.
    ''' </summary>
    Public Property GridColour() As Color
        Get
            Return m_objMainGridColour
        End Get
        Set(ByVal value As Color)
            m_objMainGridColour = value
        End Set
    End Property

    ''' <summary>
    ''' When True, PaintIt shrinks the grid area and draws the keys. Setting it does not request a
    ''' repaint.
    ''' </summary>
    Public Property ShowScrollKeys() As Boolean
        Get
            Return m_bShowScrollKeys
        End Get
        Set(ByVal Value As Boolean)
            m_bShowScrollKeys = Value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the count and repaints. Cells beyond a lowered count stay in the table.
    ''' </summary>
    Public Property Rows() As Integer
        Get
            Return m_iRows
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_iRows Then
                m_iRows = Value
                Me.Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Creates and stores a column entry on first access so that settings made through it persist.
    ''' For example, grid(3).Width = 150 adds column 3 with the default width and then sets it to
    ''' 150.
    ''' </summary>
    Default Public ReadOnly Property ColProp(ByVal iColNo As Integer) As cGridCol
        Get
            Dim objColProp As cGridCol

            If m_arrCols.ContainsKey(iColNo) Then
                objColProp = CType(m_arrCols(iColNo), cGridCol)
            Else
                objColProp = New cGridCol(iColNo, m_iStdColWidth)
                m_arrCols.Add(iColNo, objColProp)
            End If
            Return objColProp

        End Get
    End Property

    ''' <summary>
    ''' As with Rows, changing the count only repaints. Stored cells and column entries are kept.
    ''' </summary>
    Public Property Cols() As Integer
        Get
            Return m_iCols
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_iCols Then
                m_iCols = Value
                Me.Invalidate()
            End If
        End Set
    End Property


    ''' <summary>
    ''' Appends row Rows + 1 by reading each cell through Cell, which creates the cell and raises
    ''' the row count. With 5 rows and 3 columns it creates cells 6:1 to 6:3, and Rows becomes 6.
    ''' Columns left of the horizontal scroll position are not created here, and no repaint is
    ''' requested.
    ''' </summary>
    Public Function AddRow() As ArrayList
        Dim objCell As cGridCell
        Dim objColProp As cGridCol
        Dim iRow As Int32
        Dim collCells As New ArrayList

        iRow = Me.Rows + 1

        For iCount As Integer = m_ixArrayPos To m_iCols
            If m_arrCols.ContainsKey(iCount) Then
                objColProp = CType(m_arrCols(iCount), cGridCol)
            Else
                objColProp = New cGridCol(iCount, m_iStdColWidth)
            End If
            objCell = Me.Cell(iRow, iCount)
            collCells.Add(objCell)
        Next

        Return (collCells)

    End Function

    ''' <summary>
    ''' Reading a missing position creates and stores an empty cell, and reading past the row count
    ''' extends it. Reading Cell(10, 2) on a 5-row grid makes Rows 10.
    ''' </summary>
    Public Property Cell(ByVal iRow As Integer, ByVal iCol As Integer) As cGridCell
        Get
            Dim objCell As cGridCell
            Dim szKey As String = iRow & ":" & iCol

            If m_collCells.ContainsKey(szKey) Then
                objCell = CType(m_collCells(szKey), cGridCell)
            Else
                objCell = New cGridCell(iRow, iCol)
                m_collCells.Add(szKey, objCell)
                If iRow > m_iRows Then
                    m_iRows = iRow
                End If
            End If
            Return (objCell)
        End Get
        Set(ByVal value As cGridCell)

            ' The given object is stored as it is. Its own Row and Col are not changed, and the
            ' row moves later rebuild keys from Col, so pass a cell made for this position.
            If iRow > m_iRows Then
                m_iRows = iRow
            End If

            Dim szKey As String = iRow & ":" & iCol

            If m_collCells.ContainsKey(szKey) Then
                m_collCells.Remove(szKey)
            End If
            ' Hashtable.Add throws on a duplicate key, so any existing entry is removed before the
            ' new one is added.
            m_collCells.Add(szKey, value)

            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Passes the key's text, theme, position, size, state and image to cUtils.DrawButton, together
    ''' with a bold font based on the control's font. The font is disposed after the call.
    ''' </summary>
    Private Sub DrawKey(ByVal KeyRec As CustomJournalKey, ByVal e As Graphics)
        Dim objFont As Font

        objFont = cFonts.GetFont(Me.Font.Name, Me.Font.Size, FontStyle.Bold)

        cUtils.DrawButton(e, KeyRec.szKeyText, KeyRec.BottomLeftText, KeyRec.BottomRightText, KeyRec.fsTheme, KeyRec.ixPos, KeyRec.iyPos, KeyRec.iWidth, KeyRec.iHeight, KeyRec.fsState, KeyRec.fsThemeColour, KeyRec.objTextColour, False, ImagePosition.CentreNoSizing, KeyRec.ButtonImage, False, objFont, False, TextAlignment.Centre, Nothing, Nothing)

        objFont.Dispose()
        objFont = Nothing

    End Sub

    ''' <summary>
    ''' When on, PaintIt adds a header row of the default row height above the cells. The header is
    ''' not hit-tested.
    ''' </summary>
    Public Property ShowHeaders() As Boolean
        Get
            Return (m_bShowHeaders)
        End Get
        Set(ByVal Value As Boolean)
            If m_bShowHeaders <> Value Then
                m_bShowHeaders = Value
                Me.Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Redraws the whole grid into g in this order: background, optional header row, cells from the
    ''' scroll position until the grid area is filled, then the key strips with the four keys on
    ''' top.
    ''' </summary>
    Private Sub PaintIt(ByVal g As Graphics, ByVal r As Rectangle)
        Dim objKeyRec As CustomJournalKey
        Dim iRow As Integer
        Dim iColumn As Integer
        Dim objRowProp As cGridRow
        Dim objColProp As cGridCol
        Dim objCell As cGridCell
        Dim szKey As String
        Dim objLocation As cGridCellLocation
        Dim ixPos As Integer = 0
        Dim iyPos As Integer = 0

        Dim objGridBackColour As New SolidBrush(m_objMainGridColour)
        Dim objMainGridRect As New Rectangle

        objMainGridRect.X = 0
        objMainGridRect.Y = 0
        objMainGridRect.Width = Me.Width
        objMainGridRect.Height = Me.Height

        ' With scroll keys shown, the grid area loses one key size on each axis. A 400 by 300
        ' control leaves a 370 by 270 grid area.
        If m_bShowScrollKeys Then
            objMainGridRect.Width = Me.Width - m_iKeySize
            objMainGridRect.Height = Me.Height - m_iKeySize
        End If

        g.FillRectangle(objGridBackColour, objMainGridRect)

        ' Header cells are temporary row-0 cells built from each column's HeaderText. They follow
        ' the horizontal scroll position but are never stored or added to the locations, so
        ' clicking them selects nothing.
        If Me.ShowHeaders = True Then
            iyPos = 0
            objRowProp = New cGridRow(0, m_iStdRowHeight)

            For iColumn = m_ixArrayPos To m_iCols
                objCell = New cGridCell(0, iColumn)
                objLocation = New cGridCellLocation(0, iColumn)

                If m_arrCols.ContainsKey(iColumn) Then
                    objColProp = CType(m_arrCols(iColumn), cGridCol)
                Else
                    objColProp = New cGridCol(iColumn, m_iStdColWidth)
                End If

                objCell.Item = objColProp.HeaderText
                objCell.Bold = True

                objLocation.XPos = ixPos
                objLocation.YPos = iyPos
                objLocation.Width = objColProp.Width
                objLocation.Height = objRowProp.Height

                DrawCell(g, objCell, objRowProp, objColProp, objLocation)

                ixPos += objColProp.Width
            Next
            ' Body rows start below the header, one default row height down.
            iyPos += objRowProp.Height
        End If

        ' Each cell from the first visible one that starts inside the grid area is laid out and
        ' its location is stored for hit-testing; rows and columns under the key strips are not.
        ' The bitmap clips the drawing. Locations of cells scrolled out of view are dropped first, so a
        ' click only finds cells shown now.
        m_arrCellLocations.Clear()
        For iRow = m_iyArrayPos To m_iRows
            ' A row that starts inside the area is drawn whole. With a 270-pixel area, a 30-pixel
            ' header and 30-pixel rows, rows start at 30, 60 and so on up to 240, so eight rows
            ' are drawn.
            If iyPos >= objMainGridRect.Height Then Exit For

            If m_arrRows.ContainsKey(iRow) Then
                objRowProp = CType(m_arrRows(iRow), cGridRow)
            Else
                objRowProp = New cGridRow(iRow, m_iStdRowHeight)
            End If

            ixPos = 0

            For iColumn = m_ixArrayPos To m_iCols
                If ixPos >= objMainGridRect.Width Then Exit For

                If m_arrCols.ContainsKey(iColumn) Then
                    objColProp = CType(m_arrCols(iColumn), cGridCol)
                Else
                    objColProp = New cGridCol(iColumn, m_iStdColWidth)
                End If

                szKey = iRow & ":" & iColumn

                ' Every painted position gets a stored cell, so hit-testing and SeletedCell find a
                ' cell for anything on screen.
                If m_collCells.ContainsKey(szKey) Then
                    objCell = CType(m_collCells(szKey), cGridCell)
                Else
                    objCell = New cGridCell(iRow, iColumn)
                    m_collCells.Add(szKey, objCell)
                End If

                If m_arrCellLocations.ContainsKey(szKey) Then
                    objLocation = CType(m_arrCellLocations(szKey), cGridCellLocation)
                Else
                    objLocation = New cGridCellLocation(iRow, iColumn)
                    m_arrCellLocations.Add(szKey, objLocation)
                End If

                objLocation.XPos = ixPos
                objLocation.YPos = iyPos
                objLocation.Width = objColProp.Width
                objLocation.Height = objRowProp.Height

                DrawCell(g, objCell, objRowProp, objColProp, objLocation)

                ixPos += objColProp.Width
            Next
            iyPos += objRowProp.Height
        Next

        ' The strips are filled after the cells, so parts of edge cells that run past the grid
        ' area are painted over.
        If m_bShowScrollKeys Then
            g.FillRectangle(Brushes.LightGray, 0, (objMainGridRect.Top + objMainGridRect.Height), objMainGridRect.Top + objMainGridRect.Width, m_iKeySize)
            g.FillRectangle(Brushes.LightGray, Me.Width - m_iKeySize, 0, Me.Width - m_iKeySize, Me.Height)

            ' OnMouseDown and OnMouseUp test against the key positions set here. With the 370 by
            ' 270 area above, up sits at (370, 0), down at (370, 240), left at (0, 270) and right
            ' at (340, 270).
            objKeyRec = CType(m_CollKeys.Item(1), CustomJournalKey)
            objKeyRec.iHeight = m_iKeySize
            objKeyRec.iWidth = objKeyRec.iHeight
            objKeyRec.ixPos = objMainGridRect.Width
            objKeyRec.iyPos = objMainGridRect.Top
            Me.DrawKey(objKeyRec, g)

            objKeyRec = CType(m_CollKeys.Item(2), CustomJournalKey)
            objKeyRec.iHeight = m_iKeySize
            objKeyRec.iWidth = objKeyRec.iHeight
            objKeyRec.ixPos = objMainGridRect.Width
            objKeyRec.iyPos = (objMainGridRect.Top + objMainGridRect.Height) - m_iKeySize
            Me.DrawKey(objKeyRec, g)

            objKeyRec = CType(m_CollKeys.Item(3), CustomJournalKey)
            objKeyRec.iHeight = m_iKeySize
            objKeyRec.iWidth = objKeyRec.iHeight
            objKeyRec.ixPos = objMainGridRect.X
            objKeyRec.iyPos = (objMainGridRect.Top + objMainGridRect.Height)
            Me.DrawKey(objKeyRec, g)

            objKeyRec = CType(m_CollKeys.Item(4), CustomJournalKey)
            objKeyRec.iHeight = m_iKeySize
            objKeyRec.iWidth = objKeyRec.iHeight
            objKeyRec.ixPos = (objMainGridRect.Left + objMainGridRect.Width) - m_iKeySize
            objKeyRec.iyPos = (objMainGridRect.Top + objMainGridRect.Height)
            Me.DrawKey(objKeyRec, g)
        End If
        objGridBackColour.Dispose()

    End Sub

    ''' <summary>
    ''' Once the buffer exists, the base background is skipped because OnPaint covers the control
    ''' with the bitmap. This keeps the background from flashing before the bitmap is drawn.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        If m_bmpOffscreen Is Nothing Then
            MyBase.OnPaintBackground(e)
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

        ' Create our graphics buffers if necessary.
        Dim objCanvas As Graphics

        If m_bmpOffscreen Is Nothing Then
            Try
                ' Creating a Bitmap fails for a zero width or height. The buffer then stays
                ' Nothing, Graphics.FromImage below fails as well, and no grid is drawn into it.
                m_bmpOffscreen = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height)
            Catch ex As Exception
                ' IGNORE: The window is probably null
            End Try
        End If

        Try
            objCanvas = Graphics.FromImage(m_bmpOffscreen)
        Catch ex As Exception
            objCanvas = Nothing
        End Try

        If Not objCanvas Is Nothing Then
            objCanvas.Clear(Me.BackColor)
        End If

        If Not e Is Nothing Then
            If Not objCanvas Is Nothing Then
                PaintIt(objCanvas, e.ClipRectangle)
            End If
        End If

        ' Draw the offscreen graphics.
        DrawImage(e.Graphics, m_bmpOffscreen)
        If Not objCanvas Is Nothing Then
            objCanvas.Dispose()
        End If

        objCanvas = Nothing

    End Sub

    ''' <summary>
    ''' Compares the buffer with the control's size and drops it when they differ, so OnPaint builds
    ''' a buffer of the new client size.
    ''' </summary>
    Private Sub CustomJournal_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Make sure the size matches.  If not,
        ' dispose of the offscreen buffers so
        ' they are recreated when we repaint.
        If Not m_bmpOffscreen Is Nothing AndAlso Not CType(m_bmpOffscreen, Image).Size.Equals(Me.Size) Then
            CType(m_bmpOffscreen, Image).Dispose()
            m_bmpOffscreen = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Draws one cell: a light grey outline, optional top and bottom rules, the Item text in the
    ''' cell's font and alignment, and a blue frame when it is the selected cell.
    ''' </summary>
    Private Sub DrawCell(ByVal g As Graphics, ByVal objcell As cGridCell, ByVal objrowProp As CustomGridView.cGridRow, ByVal objColProp As CustomGridView.cGridCol, ByVal objLocation As cGridCellLocation)

        g.DrawRectangle(m_objCellOutLinePen, objLocation.Rect)

        Dim iStyle As Integer = 0
        Dim fsStyle As FontStyle
        Dim objFont As Font
        Dim objBrush As SolidBrush
        Dim szFontName As String = Me.Font.Name
        Dim szFontSize As Single = Me.Font.Size
        Dim objStringFormat As New StringFormat
        Dim objPen As New Pen(Color.Black)

        objPen.Width = 2

        ' FontStyle values are separate bit flags, so adding them gives the same result as
        ' combining them with Or. Bold plus Italic gives 3.
        If objcell.Bold Then iStyle += FontStyle.Bold
        If objcell.Italic Then iStyle += FontStyle.Italic
        If objcell.UnderLine Then iStyle += FontStyle.Underline

        fsStyle = CType(iStyle, FontStyle)

        objBrush = New SolidBrush(objcell.FontColour)

        ' An empty FontName, or a FontSize of zero or less, keeps the control's font for that
        ' part.
        If objcell.FontName.Length > 0 Then
            szFontName = objcell.FontName
        End If

        If objcell.FontSize > 0 Then
            szFontSize = objcell.FontSize
        End If

        ' The rules use the 2-pixel pen and are drawn before the text, along the top and bottom
        ' edges of the location rectangle.
        If objcell.TopLine Then
            g.DrawLine(objPen, objLocation.XPos, objLocation.YPos, objLocation.XPos + objLocation.Width, objLocation.YPos)
        End If
        If objcell.BottomLine Then
            g.DrawLine(objPen, objLocation.XPos, objLocation.YPos + objLocation.Height, objLocation.XPos + objLocation.Width, objLocation.YPos + objLocation.Height)
        End If

        objFont = cFonts.GetFont(szFontName, szFontSize, fsStyle)

        objStringFormat.Alignment = objcell.StringAlignMent
        objStringFormat.LineAlignment = objcell.LineAlignMent

        g.DrawString(objcell.Item, objFont, objBrush, objLocation.LayRect, objStringFormat)

        ' The selection frame is drawn last so it sits over the outline and text. Header cells use
        ' row 0, so they never match a selection made by clicking.
        If m_szCurrentCellKey = objLocation.Key Then
            g.DrawRectangle(m_objCellHiLightPen, objLocation.Rect)
        End If

        objBrush.Dispose()

        objFont.Dispose()
        objStringFormat.Dispose()
        objPen.Dispose()

    End Sub
    ''' <summary>
    ''' Creates the key record for the given number, or restyles the existing one. It copies the
    ''' text, colours, visibility, type, image and the control's current theme, and PaintIt sets
    ''' position and size later.
    ''' </summary>
    Public Sub InitKey(ByVal iCol As Integer, ByVal cColour As Color, ByVal bVisible As Boolean, ByVal eType As CustomJournalKey.enumButtonType, ByVal szText As String, ByVal objTextColor As Color, Optional ByVal objImage As Image = Nothing)

        Dim objKeyRec As CustomJournalKey = Nothing

        If m_CollKeys.ContainsKey(iCol) Then
            objKeyRec = CType(m_CollKeys.Item(iCol), CustomJournalKey)
        Else
            objKeyRec = New CustomJournalKey
            m_CollKeys.Add(iCol, objKeyRec)
        End If

        objKeyRec.szKeyText = szText
        objKeyRec.fsThemeColour = cColour
        objKeyRec.bVisible = bVisible
        objKeyRec.eKeyType = eType
        objKeyRec.fsTheme = m_Theme
        objKeyRec.objTextColour = objTextColor
        objKeyRec.ButtonImage = objImage

    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        m_objCellHiLightPen.Width = 2

        ' Up, down, left and right take the numbers that PaintIt places at the top right, the
        ' lower right, the bottom left and the bottom right.
        InitKey(1, Color.LightGray, True, CustomJournalKey.enumButtonType.eScrollUp, "", Me.ForeColor, My.Resources.Up)
        InitKey(2, Color.LightGray, True, CustomJournalKey.enumButtonType.eScrollDown, "", Me.ForeColor, My.Resources.Down)
        InitKey(3, Color.LightGray, True, CustomJournalKey.enumButtonType.eScrollLeft, "", Me.ForeColor, My.Resources.Left)
        InitKey(4, Color.LightGray, True, CustomJournalKey.enumButtonType.eScrollRight, "", Me.ForeColor, My.Resources.Right)

    End Sub

    ''' <summary>
    ''' Releases any pressed scroll key wherever the mouse is, then runs the cell hit test so a
    ''' click completes on the same cell.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseUp(e)

        If Not (m_objRepeatKey Is Nothing) Then
            If (e.X > m_objRepeatKey.ixPos And e.X < m_objRepeatKey.ixPos + m_objRepeatKey.iWidth And e.Y > m_objRepeatKey.iyPos And e.Y < m_objRepeatKey.iyPos + m_objRepeatKey.iHeight) Then
                Select Case m_objRepeatKey.eKeyType
                    Case CustomJournalKey.enumButtonType.eScrollDown
                    Case CustomJournalKey.enumButtonType.eScrollLeft
                    Case CustomJournalKey.enumButtonType.eScrollRight
                    Case CustomJournalKey.enumButtonType.eScrollUp
                End Select
            End If
            ' The key returns to its normal state, the timer stops, and its interval goes back to
            ' 500 ms for the next press.
            m_objRepeatKey.fsState = States.Normal
            Me.Invalidate()
            m_objRepeatKey = Nothing
            m_RepeatTimer.Interval = 500
            m_RepeatTimer.Enabled = False

        End If

        Dim objCellLocation As cGridCellLocation
        Dim objCell As cGridCell

        Dim szCell As String = String.Empty
        Dim enumerator As IDictionaryEnumerator = m_arrCellLocations.GetEnumerator
        Dim objDictionaryNode As DictionaryEntry

        While enumerator.MoveNext()
            objDictionaryNode = enumerator.Current
            objCellLocation = CType(objDictionaryNode.Value, cGridCellLocation)

            ' Edges are exclusive, so a release exactly on a cell border hits no cell.
            If (e.X > objCellLocation.XPos And e.X < objCellLocation.XPos + objCellLocation.Width And e.Y > objCellLocation.YPos And e.Y < objCellLocation.YPos + objCellLocation.Height) Then
                If m_collCells.ContainsKey(objCellLocation.Key) Then
                    objCell = CType(m_collCells(objCellLocation.Key), cGridCell)

                    ' Read-only cells are passed over and the search continues.
                    If objCell.ReadOnlyCell Then Continue While

                    szCell = objCellLocation.Key

                    ' OnMouseDown has already made the pressed cell current, so this matches when
                    ' the press and the release land on the same cell. Releasing on a different
                    ' cell raises nothing.
                    If m_szCurrentCellKey = szCell Then
                        RaiseEvent OnCellClick(Me, New CustomGridViewEventArgs(objCell))

                        ' Only the clicked cell's rectangle is repainted, and only if its data has
                        ' ever changed. The flag is never cleared, so later clicks on that cell
                        ' repaint it too.
                        If objCell.DataHasChanged Then
                            Me.Invalidate(objCellLocation.Rect)
                        End If
                    End If

                Else
                    szCell = objCellLocation.Key
                End If

                Exit While

            End If

        End While

        Me.m_bMouseDown = False

    End Sub

    ''' <summary>
    ''' Swaps row iRowNo with the row above across columns 1 to Cols, in three steps so that no key
    ''' is added while still in use. First the upper row's cells are lifted out, then the lower
    ''' row's cells are rekeyed upward, then the lifted cells go back under the lower row. Row 1 has
    ''' no row above and is left alone.
    ''' </summary>
    Public Sub MoveRowUp(ByVal iRowNo As Integer)
        Dim szKey As String
        Dim szNewKey As String
        Dim iTempRow As Integer = iRowNo - 1
        Dim objCell As cGridCell

        Dim collCells As New ArrayList
        Dim objSelectedCell As cGridCell

        If (iTempRow > 0) Then

            'First Move the Row Above down
            For iCol As Integer = 1 To m_iCols
                szKey = iTempRow & ":" & iCol

                If m_collCells.ContainsKey(szKey) Then
                    objCell = CType(m_collCells(szKey), cGridCell)
                    collCells.Add(objCell)
                    m_collCells.Remove(szKey)
                End If

            Next

            For iCol As Integer = 1 To m_iCols
                szKey = iRowNo & ":" & iCol

                If m_collCells.ContainsKey(szKey) Then
                    objCell = CType(m_collCells(szKey), cGridCell)
                    objCell.Row = iTempRow
                    m_collCells.Remove(szKey)

                    szNewKey = iTempRow & ":" & iCol
                    m_collCells.Add(szNewKey, objCell)
                End If

            Next

            For Each objCell In collCells
                objCell.Row = iRowNo
                szNewKey = objCell.Row & ":" & objCell.Col
                m_collCells.Add(szNewKey, objCell)
            Next

            'update the current row
            objSelectedCell = Me.SeletedCell
            ' SeletedCell reads the old key, which now holds the other row's cell, and that cell's
            ' Row shows which way the selected cell went. With 3:2 selected, MoveRowUp(3) finds
            ' the cell that came from row 2, now Row 3, and moves the key to 2:2, where the
            ' selected cell now lives.
            If (Not (objSelectedCell Is Nothing)) Then
                If (objSelectedCell.Row = iRowNo) Then
                    m_szCurrentCellKey = iTempRow & ":" & objSelectedCell.Col
                ElseIf (objSelectedCell.Row = iTempRow) Then
                    m_szCurrentCellKey = iRowNo & ":" & objSelectedCell.Col
                End If
            End If
            Me.Invalidate()

        End If

    End Sub

    ''' <summary>
    ''' Mirrors MoveRowUp using the row below. The last row, where iRowNo is not below Rows, is left
    ''' alone.
    ''' </summary>
    Public Sub MoveRowDown(ByVal iRowNo As Integer)
        Dim szKey As String
        Dim szNewKey As String
        Dim iTempRow As Integer = iRowNo + 1
        Dim objCell As cGridCell

        Dim collCells As New ArrayList
        Dim objSelectedCell As cGridCell

        If (iRowNo < m_iRows) Then

            'First Move the Row Below Up

            For iCol As Integer = 1 To m_iCols
                szKey = (iTempRow) & ":" & iCol

                If m_collCells.ContainsKey(szKey) Then
                    objCell = CType(m_collCells(szKey), cGridCell)
                    collCells.Add(objCell)
                    m_collCells.Remove(szKey)
                End If

            Next

            For iCol As Integer = 1 To m_iCols
                szKey = iRowNo & ":" & iCol

                If m_collCells.ContainsKey(szKey) Then
                    objCell = CType(m_collCells(szKey), cGridCell)
                    objCell.Row = iTempRow
                    m_collCells.Remove(szKey)

                    szNewKey = (iTempRow) & ":" & iCol
                    m_collCells.Add(szNewKey, objCell)

                End If

            Next

            For Each objCell In collCells
                objCell.Row = iRowNo
                szNewKey = objCell.Row & ":" & objCell.Col
                m_collCells.Add(szNewKey, objCell)
            Next

            'update the current row
            objSelectedCell = Me.SeletedCell
            ' Applies the same selection adjustment as MoveRowUp, toward the row below.
            If (Not (objSelectedCell Is Nothing)) Then
                If (objSelectedCell.Row = iRowNo) Then
                    m_szCurrentCellKey = iTempRow & ":" & objSelectedCell.Col
                ElseIf (objSelectedCell.Row = iTempRow) Then
                    m_szCurrentCellKey = iRowNo & ":" & objSelectedCell.Col
                End If
            End If
            Me.Invalidate()

        End If

    End Sub

    ''' <summary>
    ''' Removes the row's height entry, cells and locations, then shifts every later row up by one,
    ''' renumbering height entries, cell keys and each cell's Row. Deleting row 2 of 5 turns rows 3,
    ''' 4 and 5 into 2, 3 and 4, and Rows becomes 4.
    ''' </summary>
    Public Sub DeleteRow(ByVal iRowNo As Integer)
        Dim iq As Integer
        Dim szKey As String
        Dim objCell As cGridCell
        ' The last row is read before anything changes, so the shift covers every row that
        ' existed.
        Dim iTotalRows As Int32 = m_iRows

        Dim objRow As cGridRow

        Dim iTo As Integer
        Dim iFrom As Integer

        'Delete the row object
        If (m_arrRows.ContainsKey(iRowNo)) Then
            m_arrRows.Remove(iRowNo)
        End If

        'Delete all the cell Objects for it

        For iq = 1 To m_iCols

            szKey = iRowNo & ":" & iq
            If m_collCells.ContainsKey(szKey) Then m_collCells.Remove(szKey)
            If m_arrCellLocations.ContainsKey(szKey) Then m_arrCellLocations.Remove(szKey)

        Next

        iTo = iRowNo 'change to be the row that we get rid of
        iFrom = iRowNo + 1


        ' Rows move in ascending order, so each target key has already been emptied by the step
        ' before, or by the deletion for the first one.
        For ix As Integer = iFrom To iTotalRows
            'Update the Row Object
            If m_arrRows.ContainsKey(ix) Then
                objRow = CType(m_arrRows(ix), cGridRow)

                m_arrRows.Remove(ix)

                m_arrRows.Add(iTo, objRow)

            End If
            For iColumn As Integer = 1 To m_iCols
                szKey = ix & ":" & iColumn
                'Update Cell
                If m_collCells.ContainsKey(szKey) Then
                    objCell = CType(m_collCells(szKey), cGridCell)
                    objCell.Row = iTo
                    m_collCells.Remove(szKey)

                    szKey = iTo & ":" & iColumn
                    m_collCells.Add(szKey, objCell)
                End If

            Next
            iTo += 1

        Next


        ' Only a row within the count lowers it. Deleting past Rows leaves the count unchanged.
        If m_iRows >= iRowNo Then m_iRows -= 1

        ' Locations of the shifted rows are not renumbered here; the repaint rebuilds them.
        Me.Invalidate()

    End Sub

    ''' <summary>
    ''' Returns Nothing when nothing is selected or the selected key no longer has a stored cell, as
    ''' happens after its row is deleted.
    ''' </summary>
    Public ReadOnly Property SeletedCell() As cGridCell
        Get
            Dim objCell As cGridCell = Nothing

            If (m_szCurrentCellKey) Is Nothing Then
            ElseIf (m_szCurrentCellKey.Length > 0) Then
                If m_collCells.ContainsKey(m_szCurrentCellKey) Then objCell = CType(m_collCells(m_szCurrentCellKey), cGridCell)
            End If

            Return objCell

        End Get
    End Property

    ''' <summary>
    ''' Takes focus, then for the left button tests the scroll keys first. A hit presses that key,
    ''' scrolls one step at once, starts the repeat timer at 500 ms and leaves the selection alone.
    ''' </summary>
    Protected Overloads Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Me.Focus()
        If e.Button = Nothing Then
        ElseIf e.Button = MouseButtons.Left Then
            Dim objDictionaryNode As DictionaryEntry
            Dim objKeyRec As CustomJournalKey
            Dim objCellLocation As cGridCellLocation
            Dim szCell As String = String.Empty
            Dim bClickKey As Boolean = False

            Dim enumerator As IDictionaryEnumerator = m_CollKeys.GetEnumerator

            While enumerator.MoveNext()
                objDictionaryNode = enumerator.Current
                objKeyRec = CType(objDictionaryNode.Value, CustomJournalKey)

                If (e.X > objKeyRec.ixPos And e.X < objKeyRec.ixPos + objKeyRec.iWidth And e.Y > objKeyRec.iyPos And e.Y < objKeyRec.iyPos + objKeyRec.iHeight) Then
                    objKeyRec.fsState = States.MouseDown
                    m_bMouseDown = True
                    m_objRepeatKey = objKeyRec
                    Me.Invalidate()
                    bClickKey = True
                    ' The row position stays between 1 and Rows and the column position between 1
                    ' and Cols. With no rows, the down step still gives 1 because the lower clamp
                    ' runs last.
                    Select Case m_objRepeatKey.eKeyType
                        Case CustomJournalKey.enumButtonType.eScrollDown
                            m_iyArrayPos += 1
                            If m_iyArrayPos > m_iRows Then m_iyArrayPos = m_iRows
                            If m_iyArrayPos < 1 Then m_iyArrayPos = 1
                        Case CustomJournalKey.enumButtonType.eScrollLeft
                            m_ixArrayPos -= 1
                            If m_ixArrayPos < 1 Then m_ixArrayPos = 1
                        Case CustomJournalKey.enumButtonType.eScrollRight
                            m_ixArrayPos += 1
                            If m_ixArrayPos > m_iCols Then m_ixArrayPos = m_iCols
                            If m_ixArrayPos < 1 Then m_ixArrayPos = 1
                        Case CustomJournalKey.enumButtonType.eScrollUp

                            m_iyArrayPos -= 1
                            If m_iyArrayPos < 1 Then m_iyArrayPos = 1

                    End Select

                    m_RepeatTimer.Interval = 500
                    m_RepeatTimer.Enabled = True

                    Exit While

                End If

            End While

            ' Starting from the current key means a click on no cell, or only on a read-only one,
            ' keeps the previous selection.
            szCell = m_szCurrentCellKey

            If bClickKey = False Then

                enumerator = m_arrCellLocations.GetEnumerator

                While enumerator.MoveNext()
                    objDictionaryNode = enumerator.Current
                    objCellLocation = CType(objDictionaryNode.Value, cGridCellLocation)

                    If (e.X > objCellLocation.XPos And e.X < objCellLocation.XPos + objCellLocation.Width And e.Y > objCellLocation.YPos And e.Y < objCellLocation.YPos + objCellLocation.Height) Then

                        If m_collCells.ContainsKey(objCellLocation.Key) Then

                            Dim objCell = CType(m_collCells(objCellLocation.Key), cGridCell)

                            If (objCell.ReadOnlyCell) Then Continue While

                            szCell = objCellLocation.Key

                            Exit While

                        Else
                            ' A laid-out position that has no stored cell is still selected by its
                            ' key.
                            szCell = objCellLocation.Key
                            Exit While

                        End If

                    End If

                End While

                ' Repaints only when the selection moves, so the blue frame follows it.
                If szCell <> m_szCurrentCellKey Then 'changed selected item
                    Me.Invalidate()
                End If

                If szCell.Length > 0 Then
                    m_szCurrentCellKey = szCell
                Else
                    m_szCurrentCellKey = String.Empty
                End If
            End If


        End If

    End Sub

    ''' <summary>
    ''' While a key is held, each tick repeats the same one-step scroll and halves the interval,
    ''' rounding half to even. The interval runs 500, 250, 125, 62, 31, 16, and then stays at 20,
    ''' because any interval of 20 or less is set to 20.
    ''' </summary>
    Private Sub m_RepeatTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_RepeatTimer.Tick
        If (m_objRepeatKey IsNot Nothing) Then
            Select Case m_objRepeatKey.eKeyType
                Case CustomJournalKey.enumButtonType.eScrollDown
                    m_iyArrayPos += 1
                    If m_iyArrayPos > m_iRows Then m_iyArrayPos = m_iRows
                    If m_iyArrayPos < 1 Then m_iyArrayPos = 1
                Case CustomJournalKey.enumButtonType.eScrollLeft
                    m_ixArrayPos -= 1
                    If m_ixArrayPos < 1 Then m_ixArrayPos = 1
                Case CustomJournalKey.enumButtonType.eScrollRight
                    m_ixArrayPos += 1
                    If m_ixArrayPos > m_iCols Then m_ixArrayPos = m_iCols
                    If m_ixArrayPos < 1 Then m_ixArrayPos = 1
                Case CustomJournalKey.enumButtonType.eScrollUp
                    m_iyArrayPos -= 1
                    If m_iyArrayPos < 1 Then m_iyArrayPos = 1

            End Select

            Me.Invalidate()

            ' The timer is stopped while its interval changes and then restarted, so the next tick
            ' waits the new interval.
            m_RepeatTimer.Enabled = False

            Dim ix As Integer

            ix = m_RepeatTimer.Interval / 2

            If (m_RepeatTimer.Interval > 20) Then
                m_RepeatTimer.Interval = ix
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
    ''' Carries the stored cell object rather than a copy, so a handler that changes Item or the
    ''' formatting changes the grid's cell.
    ''' </summary>
    Public Class CustomGridViewEventArgs
        Inherits System.EventArgs
        Private m_objCell As cGridCell

#Region "Public Properties"
        Public ReadOnly Property Cell() As cGridCell
            Get
                Return m_objCell
            End Get
        End Property

#End Region

#Region "Constructors"

        ' Initializes a new instance of the CustomGridViewEventArgs Class
        Public Sub New(ByVal objCell As cGridCell)
            m_objCell = objCell
        End Sub
#End Region
    End Class

End Class
End Namespace
