' A scrollable grid editor for laying out text fields: fields are added by drag and drop, moved by
' dragging their body, widened or narrowed by dragging their right edge, and the grid's row and
' column counts are changed by dragging its bottom or right border. All drawing goes into an
' off-screen bitmap that SaveSnapshot rebuilds from the grid and every non-deleted ObjectClass
' through DrawObject, and DrawPicture copies that bitmap to the screen shifted by
' AutoScrollPosition. The mouse handlers share state: MouseDown chooses a mode and stores it in
' m_eSizeMode, m_objSizingObject or m_objCurrentObject, MouseMove draws blue previews over the
' buffered picture, and MouseUp commits the change, rebuilds the snapshot and clears the mode.
' Pointer positions are turned into layout coordinates by subtracting AutoScrollPosition and then
' snapped to cells of m_iGridSpacing pixels. Events report drops, double-click edits and changes
' to the row or column count.
Imports System.ComponentModel
Namespace CustomControl
Public Class VoucherDesign
    Inherits ScrollableControl
    ''' <summary>
    ''' Pixel size of one grid cell. Every conversion between cells and pixels multiplies or divides
    ''' by it.
    ''' </summary>
    Private m_iGridSpacing As Integer = 5
    ''' <summary>
    ''' The last finished snapshot, which paints and previews copy to the screen. Each SaveSnapshot
    ''' replaces it with a new bitmap.
    ''' </summary>
    Private m_BufferBitmap As Bitmap
    ''' <summary>
    ''' Graphics for the bitmap being built. DrawGrid draws the border lines through it, so
    ''' SaveSnapshot must point it at the new bitmap before calling DrawGrid.
    ''' </summary>
    Private m_BufferGraphics As Graphics
    ''' <summary>
    ''' Holds ObjectClass items. Deleted items stay in the list, but drawing and hit tests skip
    ''' them.
    ''' </summary>
    Private m_arrObjects As New ArrayList()
    ''' <summary>
    ''' The field being dragged, from MouseDown until MouseUp commits or drops it.
    ''' </summary>
    Private m_objCurrentObject As ObjectClass
    ''' <summary>
    ''' The field whose right edge is being dragged to change its width. It is cleared on MouseUp.
    ''' </summary>
    Private m_objSizingObject As ObjectClass
    ''' <summary>
    ''' Grid size in cells. With the default spacing of 5, 47 cells give a 235-pixel grid.
    ''' </summary>
    Private m_iCols As Integer = 47
    Private m_iRows As Integer = 47
    ''' <summary>
    ''' Set by MouseDown when the press lands on the grid's bottom or right border, and reset to
    ''' eNoSize at the end of MouseUp.
    ''' </summary>
    Private m_eSizeMode As eSizeMode = eSizeMode.eNoSize
    Private Const WM_HSCROLL As Integer = &H114
    Private Const WM_VSCROLL As Integer = &H115
    ''' <summary>
    ''' These pens and brushes live as long as the control. The constructor widens the blue and red
    ''' pens to 2 pixels, and DrawGrid widens the black pen only for the border lines.
    ''' </summary>
    Private m_objBluePen As New Pen(Color.Blue)
    Private m_objBlackBrush As New SolidBrush(Color.Black)
    Private m_objBlackPen As New Pen(Color.Black)
    Private m_objRedPen As New Pen(Color.Red)
    Private m_objLightGreyBrush As New SolidBrush(Color.LightGray)


    ''' <summary>
    ''' eSizeBottom drags the bottom border and changes Rows. eSizeLeft is chosen when the press is
    ''' on the right border (x at Cols × spacing) and changes Cols.
    ''' </summary>
    Private Enum eSizeMode
        eNoSize
        eSizeBottom
        eSizeLeft
    End Enum

    ''' <summary>
    ''' OnItemDropped and OnItemEdit pass the field with Rows and Cols set to 0. RowColsChanged
    ''' passes Nothing with the current counts.
    ''' </summary>
    Public Event OnItemDropped(ByVal sender As Object, ByVal e As VoucherDesignEventArgs)
    Public Event RowColsChanged(ByVal sender As Object, ByVal e As VoucherDesignEventArgs)
    Public Event OnItemEdit(ByVal sender As Object, ByVal e As VoucherDesignEventArgs)


    ''' <summary>
    ''' Event payload. It carries either a field or the grid's row and column counts, depending on
    ''' which event raises it.
    ''' </summary>
    Public Class VoucherDesignEventArgs
        Inherits EventArgs
        Private m_obj As ObjectClass
        Private m_iRows As Integer
        Private m_iCols As Integer

        Public Property Rows As Integer
            Get
                Return m_iRows
            End Get
            Set(value As Integer)
                m_iRows = value
            End Set
        End Property

        Public Property ItemObject As ObjectClass
            Get
                Return m_obj
            End Get
            Set(value As ObjectClass)
                m_obj = value
            End Set
        End Property

        Public Property Cols As Integer
            Get
                Return m_iCols
            End Get
            Set(value As Integer)
                m_iCols = value
            End Set
        End Property

        Public Sub New(obj As ObjectClass, iRows As Integer, iCols As Integer)
            m_obj = obj
            m_iRows = iRows
            m_iCols = iCols
        End Sub
    End Class

    ''' <summary>
    ''' One placed text field. Its position and width are in grid cells, and its height is one or
    ''' two rows. It also holds scratch values that the mouse handlers fill during a drag and read
    ''' back on MouseUp.
    ''' </summary>
    Public Class ObjectClass
        Implements System.ICloneable
        Private m_iCol As Integer
        Private m_iRow As Integer
        Private m_szText As String
        Private m_eFontStyle As FontStyle
        Private m_eJustify As StringAlignment
        Private m_bDblWidth As Boolean
        Private m_bDblHeight As Boolean
        Private m_iMaxWidth As Integer
        Public Enum eOrintation
            eHorizontal
            eVertical
        End Enum
        Private m_eOrintation As eOrintation
        ''' <summary>
        ''' Starts at -1. Nothing in this control assigns it.
        ''' </summary>
        Private m_lDataBaseID As Long = -1
        Private m_bDeleted As Boolean
        Private m_eFieldType As eFieldType
        ''' <summary>
        ''' Set while a drag would move the field to a negative cell. MouseUp then skips the move.
        ''' </summary>
        Private m_bMoveError As Boolean
        ''' <summary>
        ''' The cell position at the moment of the press. Drag offsets are measured from it.
        ''' </summary>
        Private m_iMouseDownCol As Integer
        Private m_iMouseDownRow As Integer
        ''' <summary>
        ''' Pixel offset of the press inside the field's rectangle. It is subtracted from the
        ''' pointer so the field keeps its grip point instead of jumping its top-left corner to the
        ''' cursor.
        ''' </summary>
        Private m_objClickPointX As Integer
        Private m_objClickPointY As Integer
        ''' <summary>
        ''' The position under preview during a drag. MouseUp copies it into Col and Row only when
        ''' HasMoved is set and MoveError is clear.
        ''' </summary>
        Private m_iNewCol As Integer
        Private m_iNewRow As Integer
        Private m_bHasMoved As Boolean

        Public Property HasMoved As Boolean
            Get
                Return m_bHasMoved
            End Get
            Set(value As Boolean)
                m_bHasMoved = value
            End Set
        End Property

        Public Property NewCol As Integer
            Get
                Return m_iNewCol
            End Get
            Set(value As Integer)
                m_iNewCol = value
            End Set
        End Property

        Public Property NewRow As Integer
            Get
                Return m_iNewRow
            End Get
            Set(value As Integer)
                m_iNewRow = value
            End Set
        End Property

        Public Property ClickX As Integer
            Get
                Return m_objClickPointX
            End Get
            Set(value As Integer)
                m_objClickPointX = value
            End Set
        End Property

        Public Property ClickY As Integer
            Get
                Return m_objClickPointY
            End Get
            Set(value As Integer)
                m_objClickPointY = value
            End Set
        End Property

        Public Property MouseDownCol As Integer
            Get
                Return m_iMouseDownCol
            End Get
            Set(value As Integer)
                m_iMouseDownCol = value
            End Set
        End Property

        Public Property MouseDownRow As Integer
            Get
                Return m_iMouseDownRow
            End Get
            Set(value As Integer)
                m_iMouseDownRow = value
            End Set
        End Property

        Public Property MoveError As Boolean
            Get
                Return m_bMoveError
            End Get
            Set(value As Boolean)
                m_bMoveError = value
            End Set
        End Property

        ''' <summary>
        ''' A shallow MemberwiseClone. Every field is a value type or an immutable String, so the
        ''' copy can be changed without affecting the source.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Return MemberwiseClone()
        End Function

        Public Property FieldType As eFieldType
            Get
                Return m_eFieldType
            End Get
            Set(value As eFieldType)
                m_eFieldType = value
            End Set
        End Property

        Public Property Deleted As Boolean
            Get
                Return m_bDeleted
            End Get
            Set(value As Boolean)
                m_bDeleted = value
            End Set
        End Property

        Public Property DataBaseID As Long
            Get
                Return m_lDataBaseID
            End Get
            Set(value As Long)
                m_lDataBaseID = value
            End Set
        End Property

        Public Property Orintation As eOrintation
            Get
                Return m_eOrintation
            End Get
            Set(value As eOrintation)
                m_eOrintation = value
            End Set
        End Property

        ''' <summary>
        ''' Converts cells to layout pixels, without any scroll offset. For example, Col 3, Row 2,
        ''' MaxWidth 10 and DoubleHeight at spacing 5 give X 15, Y 10, width 50 and height 10.
        ''' </summary>
        Public Function GetRect(iGridSpace As Integer) As Rectangle
            Dim objR As New Rectangle
            objR.X = Col * iGridSpace
            objR.Y = Row * iGridSpace
            objR.Height = Height * iGridSpace
            objR.Width = MaxWidth * iGridSpace
            Return objR
        End Function

        Public Property DoubleWidth As Boolean
            Get
                Return m_bDblWidth
            End Get
            Set(value As Boolean)
                m_bDblWidth = value
            End Set
        End Property

        Public Property DoubleHeight As Boolean
            Get
                Return m_bDblHeight
            End Get
            Set(value As Boolean)
                m_bDblHeight = value
            End Set
        End Property

        Public Property Justification As StringAlignment
            Get
                Return m_eJustify
            End Get
            Set(value As StringAlignment)
                m_eJustify = value
            End Set
        End Property

        Public Property FontStyle As FontStyle
            Get
                Return m_eFontStyle
            End Get
            Set(value As FontStyle)
                m_eFontStyle = value
            End Set
        End Property

        Public Property Text As String
            Get
                Return m_szText
            End Get
            Set(value As String)
                m_szText = value
            End Set
        End Property

        Public Property Col As Integer
            Get
                Return m_iCol
            End Get
            Set(value As Integer)
                m_iCol = value
            End Set
        End Property

        Public Property Row As Integer
            Get
                Return m_iRow
            End Get
            Set(value As Integer)
                m_iRow = value
            End Set
        End Property

        Public Property MaxWidth As Integer
            Get
                Return m_iMaxWidth
            End Get
            Set(value As Integer)
                m_iMaxWidth = value
            End Set
        End Property

        ''' <summary>
        ''' The number of rows the field occupies. DoubleWidth does not change it, but DrawObject
        ''' uses DoubleWidth to halve the glyph bitmap.
        ''' </summary>
        Public ReadOnly Property Height As Integer
            Get
                If m_bDblHeight Then
                    Return 2
                Else
                    Return 1
                End If
            End Get
        End Property
    End Class

    Public Enum eFieldType
        eNone
        eUserText
    End Enum


    ''' <summary>
    ''' Returns the live list, not a copy. Changes made through it show up at the next SaveSnapshot.
    ''' </summary>
    Public ReadOnly Property GetObjects As ArrayList
        Get
            Return m_arrObjects
        End Get
    End Property

    ''' <summary>
    ''' Only appends the field. The caller must call SaveNewSnapshot to see it.
    ''' </summary>
    Public Sub AddObject(obj As ObjectClass)
        m_arrObjects.Add(obj)
    End Sub

    ''' <summary>
    ''' Each character is drawn into its own one-cell box on a bitmap one cell tall, and that bitmap
    ''' is then stretched onto the field's rectangle. DoubleWidth halves the bitmap's cell count, so
    ''' stretching doubles each letter's width. DoubleHeight makes the target two cells tall, so
    ''' letters stretch vertically.
    ''' </summary>
    Public Sub DrawObject(obj As ObjectClass, g As Graphics)
        Dim fGrid As Font
        Dim strFormat As New StringFormat
        strFormat.Alignment = StringAlignment.Center
        strFormat.LineAlignment = StringAlignment.Center
        Dim bm As Bitmap
        Dim iW As Integer
        iW = obj.MaxWidth
        ' The "/" result is a Double that is rounded back to Integer with halves going to even.
        ' MaxWidth 7 therefore gives 4 cells, and MaxWidth 5 gives 2. MaxWidth 1 keeps one cell,
        ' as a bitmap cannot be zero wide.
        If obj.DoubleWidth Then iW = Math.Max(1, iW / 2)
        iW = iW * m_iGridSpacing
        ' A field with zero or negative MaxWidth gets no bitmap, so neither its text nor its
        ' outline is drawn.
        If obj.MaxWidth > 0 And obj.Height > 0 Then
            ' The bitmap is one cell tall whatever DoubleHeight is. The extra height comes only
            ' from the stretch in DrawImage.
            bm = New Bitmap(iW, m_iGridSpacing)
        Else
            bm = Nothing
        End If
        If bm IsNot Nothing Then
            Dim bmGraphics As Graphics = Graphics.FromImage(bm)
            Dim szText As String = obj.Text
            Dim i As Integer
            Dim newrectLetter As Rectangle
            newrectLetter = New Rectangle
            newrectLetter.Width = m_iGridSpacing
            newrectLetter.Height = m_iGridSpacing
            newrectLetter.Y = 0
            ' The point size is fixed at 8 whatever the grid spacing is. Only the style comes from
            ' the field.
            fGrid = cFonts.GetFont(cFonts.DefaultFontName(), 8, obj.FontStyle)
            Dim szLetter As String
            ' Text width in pixels at one cell per character.
            Dim iLength As Integer = szText.Length * m_iGridSpacing
            ' Example at spacing 5 with a 50-pixel bitmap and 4 characters (iLength 20): Center
            ' starts at 25 - 10 = 15, and Far starts at 50 - 20 = 30. Text wider than the bitmap
            ' gives a negative start, and letters before 0 fall off the bitmap.
            Select Case obj.Justification
                Case StringAlignment.Center
                    ' The Double result is rounded to Integer with halves going to even.
                    newrectLetter.X = ((bm.Width / 2) - (iLength / 2))
                Case StringAlignment.Far
                    newrectLetter.X = bm.Width - iLength
                Case Else
                    newrectLetter.X = 0
            End Select
            ' Mid is 1-based, so i runs from 1 to Length. The box then advances one cell per
            ' character.
            For i = 1 To szText.Length
                szLetter = Mid(szText, i, 1)
                If szLetter.Length > 0 Then
                    bmGraphics.DrawString(szLetter, fGrid, m_objBlackBrush, newrectLetter, strFormat)
                End If
                newrectLetter.X += m_iGridSpacing
            Next
            strFormat.Dispose() : strFormat = Nothing
            fGrid.Dispose() : fGrid = Nothing
            ' Any failure of the stretch is ignored. The outline below is still drawn.
            Try
                g.DrawImage(bm, obj.GetRect(m_iGridSpacing), New Rectangle(0, 0, bm.Width, bm.Height), GraphicsUnit.Pixel)
            Catch ex As Exception
            End Try
            ' The outline uses the shared black pen, which DrawGrid leaves at width 1.
            g.DrawRectangle(m_objBlackPen, obj.GetRect(m_iGridSpacing))
            If bmGraphics IsNot Nothing Then
                bmGraphics.Dispose() : bmGraphics = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Changing the spacing rebuilds the snapshot and resizes the scroll area. Setting the current
    ''' value does nothing.
    ''' </summary>
    Public Property GridSpacing As Integer
        Get
            Return m_iGridSpacing
        End Get
        Set(ByVal value As Integer)
            If m_iGridSpacing <> value Then
                m_iGridSpacing = value
                SaveSnapshot()
                Dim iTotalWidth, iTotalHeight As Integer
                ' Scroll size is the grid plus a margin of three cells and 2 pixels. The default
                ' 47 cells at spacing 5 give 235 + 15 + 2 = 252.
                iTotalWidth = m_iCols * m_iGridSpacing + (m_iGridSpacing * 3) + 2
                iTotalHeight = m_iRows * m_iGridSpacing + (m_iGridSpacing * 3) + 2
                If AutoScrollMinSize.Height <> iTotalHeight Or AutoScrollMinSize.Width <> iTotalWidth Then AutoScrollMinSize = New Size(iTotalWidth, iTotalHeight)
                Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' A real change rebuilds the snapshot, updates the scroll area, raises RowColsChanged with the
    ''' current Rows, and invalidates. Setting the same value raises no event.
    ''' </summary>
    Public Property Cols As Integer
        Get
            Return m_iCols
        End Get
        Set(ByVal value As Integer)
            If m_iCols <> value Then
                m_iCols = value
                SaveSnapshot()
                Dim iTotalWidth, iTotalHeight As Integer
                iTotalWidth = m_iCols * m_iGridSpacing + (m_iGridSpacing * 3) + 2
                iTotalHeight = m_iRows * m_iGridSpacing + (m_iGridSpacing * 3) + 2
                If AutoScrollMinSize.Height <> iTotalHeight Or AutoScrollMinSize.Width <> iTotalWidth Then AutoScrollMinSize = New Size(iTotalWidth, iTotalHeight)
                RaiseEvent RowColsChanged(Me, New VoucherDesignEventArgs(Nothing, Rows, m_iCols))
                Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Mirrors Cols, with the event carrying the new row count and the current Cols.
    ''' </summary>
    Public Property Rows As Integer
        Get
            Return m_iRows
        End Get
        Set(ByVal value As Integer)
            If m_iRows <> value Then
                m_iRows = value
                SaveSnapshot()
                Dim iTotalWidth, iTotalHeight As Integer
                iTotalWidth = m_iCols * m_iGridSpacing + (m_iGridSpacing * 3) + 2
                iTotalHeight = m_iRows * m_iGridSpacing + (m_iGridSpacing * 3) + 2
                If AutoScrollMinSize.Height <> iTotalHeight Or AutoScrollMinSize.Width <> iTotalWidth Then AutoScrollMinSize = New Size(iTotalWidth, iTotalHeight)

                RaiseEvent RowColsChanged(Me, New VoucherDesignEventArgs(Nothing, m_iRows, Cols))
                Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds a new bitmap at least as large as both the grid (plus its margin) and the client
    ''' area, clears it to BackColor, draws grid dots and borders, then draws the fields in list
    ''' order so later fields cover earlier ones.
    ''' </summary>
    Public Sub SaveSnapshot()
        Dim bOriginal As Bitmap
        Dim iTotalWidth As Integer
        Dim iTotalHeight As Integer
        Dim objOB As ObjectClass

        iTotalWidth = Cols * m_iGridSpacing + (m_iGridSpacing * 3) + 2
        iTotalHeight = Rows * m_iGridSpacing + (m_iGridSpacing * 3) + 2
        ' The bitmap is stretched to the client area so the area beyond the grid is painted in
        ' BackColor too.
        If ClientRectangle.Width > iTotalWidth Then iTotalWidth = ClientRectangle.Width
        If ClientRectangle.Height > iTotalHeight Then iTotalHeight = ClientRectangle.Height
        If iTotalWidth > 0 And iTotalHeight > 0 Then
            bOriginal = New Bitmap(iTotalWidth, iTotalHeight)
        Else
            bOriginal = Nothing
        End If
        If bOriginal IsNot Nothing Then
            ' The previous Graphics is disposed before being rebound to the new bitmap, which
            ' DrawGrid and DrawObject draw on.
            If m_BufferGraphics IsNot Nothing Then
                m_BufferGraphics.Dispose() : m_BufferGraphics = Nothing
            End If
            m_BufferGraphics = Graphics.FromImage(bOriginal)
            m_BufferGraphics.Clear(Me.BackColor)
            DrawGrid(bOriginal)

            Dim fTitle As Font
            fTitle = cFonts.GetFont(cFonts.DefaultFontName(), 8, FontStyle.Bold)
            Dim strLeft As New StringFormat
            strLeft.Alignment = StringAlignment.Near
            strLeft.LineAlignment = StringAlignment.Center
            fTitle.Dispose() : fTitle = Nothing
            strLeft.Dispose()
            For Each objOB In m_arrObjects
                If objOB.Deleted = False Then
                    DrawObject(objOB, m_BufferGraphics)
                End If
            Next
            ' The buffer is swapped in only after drawing is complete.
            m_BufferBitmap = bOriginal
        End If
        Return
    End Sub

    ''' <summary>
    ''' AutoScrollPosition is zero or negative, so drawing at it shifts the layout up and left by
    ''' the scrolled amount. Drawing errors are ignored.
    ''' </summary>
    Private Sub DrawPicture(gr As Graphics)
        If m_BufferBitmap IsNot Nothing Then
            Try
                gr.DrawImage(m_BufferBitmap, AutoScrollPosition.X, AutoScrollPosition.Y)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Dropped text is split on Chr(2). Part 1 is the field type, part 2 the justification, part 3
    ''' the width in cells and part 5 the text. Val turns non-numeric parts into 0, and text with
    ''' fewer than six parts throws IndexOutOfRangeException.
    ''' </summary>
    Private Sub ReceiptDesign_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragDrop
        If e.Data.GetDataPresent(DataFormats.Text, True) Then
            Dim szText As String
            szText = e.Data.GetData(DataFormats.Text).ToString
            If szText.Length > 0 Then
                Dim szDetails() As String
                szDetails = szText.Split(New Char() {Chr(2)}, StringSplitOptions.None)
                Dim eFieldType As eFieldType = Val(szDetails(1))
                Dim eJustification As StringAlignment = Val(szDetails(2))
                Dim iMaxWidth As Integer = Val(szDetails(3))
                Dim szTextLabel As String = szDetails(4)
                Dim szItemText As String = szDetails(5)
                Dim iX, iY As Integer
                Dim iRow, iCol As Integer

                Dim ptLocation As Point
                ' Drag coordinates are in screen pixels. They are converted to client pixels, then
                ' to layout pixels by removing the scroll offset.
                ptLocation = PointToClient(New Point(e.X, e.Y))
                iX = ptLocation.X - AutoScrollPosition.X : iY = ptLocation.Y - AutoScrollPosition.Y
                SnapToGrid(iX, iY)

                ' After snapping, the division is exact. A drop at client (23, 41) with no scroll
                ' snaps to (25, 40) and becomes Col 5, Row 8.
                iRow = iY / m_iGridSpacing
                iCol = iX / m_iGridSpacing
                Dim objO As ObjectClass
                objO = New ObjectClass
                objO.Col = iCol
                objO.Row = iRow
                objO.FieldType = eFieldType
                objO.Justification = eJustification
                objO.MaxWidth = iMaxWidth
                objO.Text = szItemText
                AddObject(objO)
                ' Rebuilds the buffer and paints it at once so the new field appears before the
                ' event is raised.
                SaveNewSnapshot()

                RaiseEvent OnItemDropped(Me, New VoucherDesignEventArgs(objO, 0, 0))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Move is allowed only when the snapped point lies within the grid's right and bottom borders,
    ''' with the border line itself included. For non-text data, e.Effect is left unchanged.
    ''' </summary>
    Private Sub ReceiptDesign_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragOver
        Dim iX, iY, iGridX, iGridY As Integer
        Dim szText As String
        Dim bAllow As Boolean
        Dim ptLocation As Point = PointToClient(New Point(e.X, e.Y))
        iX = ptLocation.X - AutoScrollPosition.X : iY = ptLocation.Y - AutoScrollPosition.Y
        SnapToGrid(iX, iY)
        Dim iIndex As Integer = 0
        If e.Data.GetDataPresent(DataFormats.Text, True) Then
            bAllow = True
            szText = e.Data.GetData(DataFormats.Text).ToString()
            iIndex = Val(szText.Split(New Char() {Chr(2)}, StringSplitOptions.None)(0))
            If iX > m_iCols * m_iGridSpacing Then bAllow = False
            If iY > m_iRows * m_iGridSpacing Then bAllow = False
            If bAllow Then
                e.Effect = DragDropEffects.Move
            Else
                e.Effect = DragDropEffects.None
            End If
        End If
    End Sub

    ''' <summary>
    ''' The hit test is strict, so a click on a field's border line does not count. The first
    ''' non-deleted field in list order that contains the point is reported.
    ''' </summary>
    Private Sub ReceiptDesign_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles MyBase.MouseDoubleClick
        If e.Button = Windows.Forms.MouseButtons.Left Then
            m_objCurrentObject = Nothing

            Dim rectObject As Rectangle
            rectObject = New Rectangle
            Dim iX, iY As Integer
            Dim objO As ObjectClass
            iX = e.X - AutoScrollPosition.X : iY = e.Y - AutoScrollPosition.Y

            For Each objO In m_arrObjects
                If objO.Deleted = False Then
                    rectObject = objO.GetRect(m_iGridSpacing)
                    If iX > rectObject.X And iX < rectObject.X + rectObject.Width And iY > rectObject.Y And iY < rectObject.Y + rectObject.Height Then
                        RaiseEvent OnItemEdit(Me, New VoucherDesignEventArgs(objO, 0, 0))
                        Exit Sub
                    End If
                End If
            Next
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' Decides what the drag will do. The grid border checks run first, and the right border wins
    ''' at the corner because it is checked second. A field's right-edge band of ±2 pixels comes
    ''' next, and only when no field edge is hit is the field body tested for a move.
    ''' </summary>
    Private Sub picCanvas_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Left Then
            m_objCurrentObject = Nothing
            Dim rectObject As Rectangle
            rectObject = New Rectangle
            Dim iX, iY As Integer
            Dim objO As ObjectClass
            Dim iBottomRightY As Integer
            Dim iBottomRightX As Integer
            iX = e.X - AutoScrollPosition.X : iY = e.Y - AutoScrollPosition.Y
            iBottomRightY = m_iRows * m_iGridSpacing
            iBottomRightX = m_iCols * m_iGridSpacing
            ' The border band is 3 pixels deep, from the border line to 2 pixels past it.
            If iY >= iBottomRightY And iY <= iBottomRightY + 2 Then
                m_eSizeMode = eSizeMode.eSizeBottom
                Cursor = Cursors.SizeNS
            End If

            If iX >= iBottomRightX And iX <= iBottomRightX + 2 Then
                m_eSizeMode = eSizeMode.eSizeLeft
                Cursor = Cursors.SizeWE
            End If

            m_objSizingObject = Nothing
            For Each objO In m_arrObjects
                If objO.Deleted = False Then
                    ' Example at spacing 5: Col 3 and MaxWidth 10 put the edge at 65, so the band
                    ' covers x 63 to 67 across the field's rows, widened by 2 pixels above and
                    ' below.
                    If iX >= ((objO.Col + objO.MaxWidth) * m_iGridSpacing) - 2 And iX <= ((objO.Col + objO.MaxWidth) * m_iGridSpacing) + 2 Then
                        If iY >= (objO.Row * m_iGridSpacing) - 2 And iY <= ((objO.Row + objO.Height) * m_iGridSpacing) + 2 Then
                            m_objSizingObject = objO
                            m_objSizingObject.MouseDownCol = m_objSizingObject.Col
                            m_objSizingObject.MouseDownRow = m_objSizingObject.Row
                            m_objSizingObject.MoveError = False
                            Cursor = Cursors.SizeWE
                            Exit For
                        End If
                    End If
                End If
            Next
            If m_objSizingObject Is Nothing Then
                For Each objO In m_arrObjects
                    If objO.Deleted = False Then
                        rectObject = objO.GetRect(m_iGridSpacing)
                        ' The last 2 pixels of the width are excluded so a press near the right
                        ' edge is left to the sizing test above.
                        If iX > rectObject.X And iX < rectObject.X + rectObject.Width - 2 And iY > rectObject.Y And iY < rectObject.Y + rectObject.Height Then
                            m_objCurrentObject = objO
                            m_objCurrentObject.MouseDownCol = m_objCurrentObject.Col
                            m_objCurrentObject.MouseDownRow = m_objCurrentObject.Row
                            m_objCurrentObject.MoveError = False
                            m_objCurrentObject.HasMoved = False
                            ' ClickX and ClickY are measured from the field's rectangle in layout
                            ' pixels.
                            m_objCurrentObject.ClickX = iX - rectObject.X
                            m_objCurrentObject.ClickY = iY - rectObject.Y
                            Exit Sub
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' X and Y are layout coordinates. Each preview redraws the buffered picture first, which
    ''' erases the previous preview, then draws a blue shape in client coordinates.
    ''' </summary>
    Private Sub picCanvas_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        Dim X As Integer = e.X - AutoScrollPosition.X : Dim Y As Integer = e.Y - AutoScrollPosition.Y
        Dim rectOld As Rectangle
        rectOld = New Rectangle
        Dim gr As Graphics
        Dim objO, objBottomRight As ObjectClass
        objBottomRight = Nothing
        Dim iBottomRightY As Integer
        Dim iBottomRightX As Integer
        iBottomRightY = m_iRows * m_iGridSpacing
        iBottomRightX = m_iCols * m_iGridSpacing
        ' The hover cursor is updated only when no border drag or field move is in progress. It
        ' shows resize arrows over the grid borders and over a field's right edge.
        If m_eSizeMode = eSizeMode.eNoSize Then
            If m_objCurrentObject Is Nothing Then
                If Y >= iBottomRightY And Y <= iBottomRightY + 2 Then
                    Cursor = Cursors.SizeNS
                Else
                    If X >= iBottomRightX And X <= iBottomRightX + 2 Then
                        Cursor = Cursors.SizeWE
                    Else
                        For Each objO In m_arrObjects
                            If objO.Deleted = False Then
                                If Y >= objO.Row * m_iGridSpacing And Y <= (objO.Row + objO.Height) * m_iGridSpacing Then
                                    If X >= ((objO.Col + objO.MaxWidth) * m_iGridSpacing) - 2 And X <= ((objO.Col + objO.MaxWidth) * m_iGridSpacing) + 2 Then
                                        objBottomRight = objO
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                        If objBottomRight IsNot Nothing Then
                            Cursor = Cursors.SizeWE
                        Else
                            Cursor = Cursors.Default
                        End If
                    End If
                End If
            End If
        End If
        ' Previews the new bottom border. The line is drawn only when the snapped row count still
        ' covers the lowest occupied row, so fields are never cut off in the preview.
        If m_eSizeMode = eSizeMode.eSizeBottom Then
            Dim sX As Integer = e.X : Dim sY As Integer = e.Y
            SnapToGrid(sX, sY) : SnapToGrid(X, Y)
            Dim iNewTotalRows As Integer
            Dim i As Integer
            iNewTotalRows = Y / m_iGridSpacing
            For Each objO In m_arrObjects
                If objO.Deleted = False Then
                    ' i starts at 0 and ends as the largest Row + Height among live fields.
                    If objO.Row + objO.Height > i Then
                        i = objO.Row + objO.Height
                    End If
                End If
            Next
            If i <= iNewTotalRows Then
                ' Converts the snapped row back to a client y by adding the scroll offset.
                Y = (iNewTotalRows * m_iGridSpacing) + AutoScrollPosition.Y
                gr = Nothing
                Try
                    gr = CreateGraphics()

                Catch ex As Exception
                    gr = Nothing
                End Try
                If gr IsNot Nothing Then
                    DrawPicture(gr)
                    gr.DrawLine(m_objBluePen, 0, Y, iBottomRightX, Y)
                    gr.Dispose() : gr = Nothing
                End If
            End If
        End If
        ' X is not snapped here, but the Integer division rounds it. Example: MouseDownCol 3,
        ' MaxWidth 10 and X 77 give 15.4 → 15, a gain of 15 - 13 = 2, and a 12-cell preview. The
        ' preview never shrinks below one cell.
        If Not m_objSizingObject Is Nothing Then
            Dim iNewMaxWidth, iNewRows As Integer
            Dim iNewMaxWidthGain, iNewRowsGain As Integer
            Dim rect As New Rectangle
            iNewMaxWidth = X / m_iGridSpacing
            iNewRows = Y / m_iGridSpacing
            iNewMaxWidthGain = iNewMaxWidth - (m_objSizingObject.MouseDownCol + m_objSizingObject.MaxWidth)
            iNewRowsGain = iNewRows - (m_objSizingObject.MouseDownRow + m_objSizingObject.Height)

            rect.X = m_objSizingObject.MouseDownCol * m_iGridSpacing
            rect.Y = m_objSizingObject.MouseDownRow * m_iGridSpacing
            rect.Height = m_objSizingObject.Height * m_iGridSpacing
            rect.Width = (m_objSizingObject.MaxWidth + iNewMaxWidthGain) * m_iGridSpacing
            rect.X += AutoScrollPosition.X : rect.Y += AutoScrollPosition.Y
            If rect.Width < m_iGridSpacing Then rect.Width = m_iGridSpacing
            gr = Nothing
            Try
                gr = CreateGraphics()
            Catch ex As Exception
                gr = Nothing
            End Try
            If gr IsNot Nothing Then
                DrawPicture(gr)
                gr.DrawRectangle(m_objBluePen, rect)
                gr.Dispose() : gr = Nothing
            End If
        End If
        ' Previews the new right border. X is rounded to a column by the division, and the line
        ' appears only if no field would extend past it.
        If m_eSizeMode = eSizeMode.eSizeLeft Then
            Dim sX As Integer = e.X : Dim sY As Integer = e.Y
            SnapToGrid(sX, sY)
            Dim iNewTotalCols As Integer
            Dim i As Integer
            Dim objOBtemp As ObjectClass
            For Each objOBtemp In m_arrObjects
                If objOBtemp.Deleted = False Then
                    If objOBtemp.Col + objOBtemp.MaxWidth > i Then
                        i = objOBtemp.Col + objOBtemp.MaxWidth
                    End If
                End If
            Next
            ' Example at spacing 5: X 122 gives 24.4 → 24 columns. If a field reaches Col +
            ' MaxWidth 26, no line is drawn.
            iNewTotalCols = X / m_iGridSpacing
            If i <= iNewTotalCols Then
                X = (iNewTotalCols * m_iGridSpacing) + AutoScrollPosition.X
                gr = Nothing
                Try
                    gr = CreateGraphics()
                Catch ex As Exception
                    gr = Nothing
                End Try
                If gr IsNot Nothing Then
                    DrawPicture(gr)
                    gr.DrawLine(m_objBluePen, X, 0, X, iBottomRightY)
                    gr.Dispose() : gr = Nothing
                End If
            End If
        End If
        If m_objCurrentObject IsNot Nothing Then
            ' The test uses the rounded cell of the grip-adjusted point. At spacing 5, ClickX 7
            ' and X 20 give 13 / 5 = 2.6 → 3, which passes. X 8 gives 0.2 → 0, which also passes.
            If CInt((X - m_objCurrentObject.ClickX) / m_iGridSpacing) >= 0 And CInt((Y - m_objCurrentObject.ClickY) / m_iGridSpacing) >= 0 Then
                m_objCurrentObject.MoveError = False
                Dim rect As Rectangle
                rect = New Rectangle
                X -= m_objCurrentObject.ClickX : Y -= m_objCurrentObject.ClickY
                SnapToGrid(X, Y)
                Dim iNewCol, iNewRow As Integer
                Dim iColChange, iRowChange As Integer
                ' After the snap, the division is exact. NewCol and NewRow end up equal to these
                ' cells, because the change is measured from MouseDownCol and MouseDownRow and
                ' then added back.
                iNewCol = X / m_iGridSpacing : iNewRow = Y / m_iGridSpacing
                iColChange = iNewCol - m_objCurrentObject.MouseDownCol
                iRowChange = iNewRow - m_objCurrentObject.MouseDownRow
                m_objCurrentObject.NewCol = m_objCurrentObject.MouseDownCol + iColChange
                m_objCurrentObject.NewRow = m_objCurrentObject.MouseDownRow + iRowChange
                m_objCurrentObject.HasMoved = True
                rect.X = m_objCurrentObject.NewCol * m_iGridSpacing
                rect.Y = m_objCurrentObject.NewRow * m_iGridSpacing
                rect.Height = m_objCurrentObject.Height * m_iGridSpacing
                rect.Width = m_objCurrentObject.MaxWidth * m_iGridSpacing
                rect.X += AutoScrollPosition.X : rect.Y += AutoScrollPosition.Y
                gr = Nothing
                Try
                    gr = CreateGraphics()
                Catch ex As Exception
                    gr = Nothing
                End Try
                If gr IsNot Nothing Then
                    DrawPicture(gr)
                    gr.DrawRectangle(m_objBluePen, rect)
                    gr.Dispose() : gr = Nothing
                End If
                Cursor = Cursors.Hand
            Else
                ' A field that would snap above or left of the layout marks the move as failed, and
                ' MouseUp then leaves the field where it was. A later move back inside the layout
                ' clears the flag.
                m_objCurrentObject.MoveError = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Commits whichever drag was active. Border resizing is handled first, then field width, then
    ''' field move, and the size mode is reset last.
    ''' </summary>
    Private Sub picCanvas_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        Me.Cursor = Cursors.Default

        Dim X As Integer = e.X - AutoScrollPosition.X : Dim Y As Integer = e.Y - AutoScrollPosition.Y
        If m_eSizeMode = eSizeMode.eSizeBottom Then
            Dim sX As Integer = e.X : Dim sY As Integer = e.Y
            SnapToGrid(X, Y)
            Dim iNewTotalRows As Integer
            ' Example at spacing 5: a release at y 103 snaps to 105, giving 21 rows. If a field
            ' has Row 24 and Height 1, i is 25 and Rows becomes 25, so the grid never cuts off a
            ' field.
            iNewTotalRows = Y / m_iGridSpacing
            Dim i As Integer
            Dim objOBtemp As ObjectClass
            For Each objOBtemp In m_arrObjects
                If objOBtemp.Deleted = False Then
                    If objOBtemp.Row + objOBtemp.Height > i Then
                        i = objOBtemp.Row + objOBtemp.Height
                    End If
                End If
            Next
            If i <= iNewTotalRows Then
                ' Assigning Rows rebuilds the snapshot and raises RowColsChanged when the value
                ' changes. SaveNewSnapshot then paints the result, which also clears the preview
                ' line.
                Rows = iNewTotalRows
            Else
                Rows = i
            End If
            SaveNewSnapshot()
        End If
        If m_eSizeMode = eSizeMode.eSizeLeft Then
            Dim sX As Integer = e.X : Dim sY As Integer = e.Y
            SnapToGrid(X, Y)
            Dim iNewTotalCols As Integer
            ' Same clamp as for rows: Cols never drops below the rightmost Col + MaxWidth of any
            ' live field.
            iNewTotalCols = X / m_iGridSpacing
            Dim i As Integer
            Dim objOBtemp As ObjectClass
            For Each objOBtemp In m_arrObjects
                If objOBtemp.Deleted = False Then
                    If objOBtemp.Col + objOBtemp.MaxWidth > i Then
                        i = objOBtemp.Col + objOBtemp.MaxWidth
                    End If
                End If
            Next
            If i <= iNewTotalCols Then
                Cols = iNewTotalCols
            Else
                Cols = i
            End If
            SaveNewSnapshot()
        End If
        If Not m_objSizingObject Is Nothing Then
            If m_objSizingObject.MoveError = False Then
                SnapToGrid(X, Y)
                Dim iNewMaxWidth, iNewRows As Integer
                Dim iNewMaxWidthDiff, iNewRowsDiff As Integer
                ' X is snapped, so the division is exact. Example at spacing 5: MouseDownCol 3,
                ' MaxWidth 10 and a release at 75 give 15 - 13 = 2, so MaxWidth becomes 12.
                iNewMaxWidth = X / m_iGridSpacing
                iNewRows = Y / m_iGridSpacing
                iNewMaxWidthDiff = iNewMaxWidth - (m_objSizingObject.MouseDownCol + m_objSizingObject.MaxWidth)
                iNewRowsDiff = iNewRows - (m_objSizingObject.MouseDownRow + m_objSizingObject.Height)
                m_objSizingObject.MaxWidth += iNewMaxWidthDiff
                ' A drag to or past the left edge still leaves a one-cell field.
                If m_objSizingObject.MaxWidth < 1 Then
                    m_objSizingObject.MaxWidth = 1
                End If
            End If
            ' The snapshot is rebuilt in every case so the blue preview rectangle disappears.
            SaveNewSnapshot()
            m_objSizingObject = Nothing
        End If
        If Not m_objCurrentObject Is Nothing Then
            If m_objCurrentObject.MoveError = False Then
                ' A click without any movement leaves HasMoved false, so the field keeps its
                ' position.
                If m_objCurrentObject.HasMoved Then
                    m_objCurrentObject.Row = m_objCurrentObject.NewRow
                    m_objCurrentObject.Col = m_objCurrentObject.NewCol
                End If
                m_objCurrentObject.HasMoved = False
            End If
            ' Rebuilt even when the move is rejected, to erase the preview rectangle.
            SaveNewSnapshot()
            m_objCurrentObject = Nothing
        End If
        m_eSizeMode = eSizeMode.eNoSize
    End Sub

    ''' <summary>
    ''' Rebuilds the buffer and paints it straight onto the control through CreateGraphics instead
    ''' of waiting for an Invalidate. If no Graphics can be created, only the buffer is updated.
    ''' </summary>
    Public Sub SaveNewSnapshot()
        SaveSnapshot()
        Dim gr As Graphics
        Try
            gr = CreateGraphics()
        Catch ex As Exception
            gr = Nothing
        End Try
        If gr IsNot Nothing Then
            DrawPicture(gr)
            gr.Dispose() : gr = Nothing
        End If
    End Sub

    ''' <summary>
    ''' CInt rounds to the nearest cell, with halves going to even. At spacing 10, 25 → 2.5 → 2 → 20
    ''' and 35 → 3.5 → 4 → 40. At spacing 5, 12 → 10 and 13 → 15. Small negative values such as -2
    ''' round to 0.
    ''' </summary>
    Private Sub SnapToGrid(ByRef X As Integer, ByRef Y As Integer)
        X = m_iGridSpacing * CInt(X / m_iGridSpacing)
        Y = m_iGridSpacing * CInt(Y / m_iGridSpacing)
    End Sub

    ''' <summary>
    ''' Puts a black dot at every cell corner from 0 to the far grid edges inclusive. SetPixel
    ''' errors for points on or beyond the bitmap edge are caught and skipped.
    ''' </summary>
    Private Sub DrawGrid(ByVal bm As Bitmap)
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim iMaxHeight, iMaxWidth As Integer
        iMaxHeight = m_iRows * m_iGridSpacing
        iMaxWidth = m_iCols * m_iGridSpacing
        For i = 0 To iMaxWidth Step m_iGridSpacing
            For j = 0 To iMaxHeight Step m_iGridSpacing
                If i <= bm.Width And j <= bm.Height Then
                    Try
                        bm.SetPixel(i, j, Color.Black)
                    Catch ex As Exception
                    End Try
                End If
            Next
        Next
        bm.SetPixel(1, bm.Height - 1, Color.Black)
        bm.SetPixel(bm.Width - 1, 1, Color.Black)

        ' The right and bottom grid borders are 2 pixels wide. The pen is set back to 1 because
        ' DrawObject outlines fields with the same pen.
        m_objBlackPen.Width = 2
        m_BufferGraphics.DrawLine(m_objBlackPen, iMaxWidth, 0, iMaxWidth, iMaxHeight)
        m_BufferGraphics.DrawLine(m_objBlackPen, 0, iMaxHeight, iMaxWidth, iMaxHeight)
        m_objBlackPen.Width = 1
    End Sub

    ''' <summary>
    ''' Paints only from the buffer, so any layout change must be followed by SaveSnapshot to
    ''' appear.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        DrawPicture(e.Graphics)
    End Sub

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        m_objBluePen.Width = 2
        m_objRedPen.Width = 2
        ' Builds the first buffer so the first paint has a grid to show.
        SaveSnapshot()
        ' Both scroll bars are turned on. The scroll area set below is 252 by 252 pixels at the
        ' default 47 cells and spacing of 5.
        VerticalScroll.Enabled = True : HorizontalScroll.Enabled = True : HorizontalScroll.Visible = True : VerticalScroll.Visible = True

        Dim iTotalWidth, iTotalHeight As Integer
        iTotalWidth = m_iCols * m_iGridSpacing + (m_iGridSpacing * 3) + 2
        iTotalHeight = m_iRows * m_iGridSpacing + (m_iGridSpacing * 3) + 2
        If AutoScrollMinSize.Height <> iTotalHeight Or AutoScrollMinSize.Width <> iTotalWidth Then AutoScrollMinSize = New Size(iTotalWidth, iTotalHeight)
    End Sub

End Class

End Namespace
