' Provides a scrollable design surface on which receipt fields are laid out on a character grid
' and grouped into horizontal zones. Fields (ObjectClass) and zones (SepBars) live in two
' ArrayLists. After every change, SaveSnapshot renders the grid, the zones and the fields into an
' off-screen bitmap, and DrawPicture copies that bitmap to the screen at the current scroll
' offset. A drag-and-drop text payload becomes a new field placed by InZone. MouseDown picks a
' drag mode, MouseMove draws a preview straight onto the screen and sets MoveError, and MouseUp
' commits the change unless MoveError is set, then clears the mode. Grid height is always Rows
' plus one header row per zone.
Imports System.Drawing.Printing
Imports System.Windows.Forms

Namespace CustomControl

Public Partial Class ReceiptDesign
    Inherits ScrollableControl

    ''' <summary>
    ''' Field kinds carried in the second field of a dropped payload and stored on each object;
    ''' within this control they are only copied into objects and event arguments, never branched
    ''' on.
    ''' </summary>
    Public Enum eFieldType

        eNone = 0
        eClerkName = &H1
        eTerminalDesc = &H2
        eDateTime = &H3
        eTransNo = &H4
        eItemQty = &H5
        eItemDesc = &H6
        eItemVal = &H7
        eItemCount = &H8
        eVatDesc = &H9
        eVatVal = &HA
        eSaleTotal = &HB
        eMediaDesc = &HC
        eMediaValue = &HD
        eChange = &HE
        eHeadingText = &HF
        eFooterText = &H10
        eUserText = &H11
        eTransactionInfoText = &H12
    End Enum

    ''' <summary>
    ''' Placement class of a field and of a zone. eAny fields may sit outside every zone or in the
    ''' body of any zone; a field with one of the other values named in the acceptance Select blocks
    ''' is accepted only in the body of a zone whose LineType is equal.
    ''' </summary>
    Public Enum eLineType

        eAny = 0
        eItems = &H1
        ePayMethods = &H2
        eTaxLines = &H3
        eHeadings = &H4
        eTransactionInfo = &H5
        eFooters = &H6
        eVoucherItems = &H7
    End Enum

    ''' <summary>
    ''' One argument type serves all three events. Each constructor fills a different subset of
    ''' fields and leaves the rest at Nothing or zero, so a handler must read only the members that
    ''' match the event it handles.
    ''' </summary>
    Public Class ReceiptDesignEventArgs
        Inherits EventArgs

        Private m_eLineType As eLineType
        Private m_eFieldType As eFieldType
        ''' <summary>
        ''' Nothing when a drop landed outside every zone.
        ''' </summary>
        Private m_objZone As SepBars
        Private m_lRows As Integer
        Private m_lCols As Integer
        Private m_objItem As ReceiptDesign.ObjectClass

        Public ReadOnly Property LineType() As eLineType
            Get
                Return Me.m_eLineType
            End Get
        End Property

        ''' <summary>
        ''' The live object held in the control's list, since ObjectClass is a reference type, so
        ''' edits made by an OnItemEdit handler change the design directly and show after
        ''' SaveNewSnapshot.
        ''' </summary>
        Public ReadOnly Property Item() As ReceiptDesign.ObjectClass
            Get
                Return Me.m_objItem
            End Get
        End Property

        Public ReadOnly Property FieldType() As eFieldType
            Get
                Return Me.m_eFieldType
            End Get
        End Property

        Public ReadOnly Property Zone() As SepBars
            Get
                Return Me.m_objZone
            End Get
        End Property

        Public ReadOnly Property Rows() As Integer
            Get
                Return Me.m_lRows
            End Get
        End Property

        Public ReadOnly Property Cols() As Integer
            Get
                Return Me.m_lCols
            End Get
        End Property

        ''' <summary>
        ''' Used for OnItemDropped; Rows, Cols and Item stay at their defaults.
        ''' </summary>
        Public Sub New(ByVal LineType As eLineType, ByVal FieldType As eFieldType, ByVal objZone As SepBars)

            Me.m_eLineType = LineType
            Me.m_eFieldType = FieldType
            Me.m_objZone = objZone
        End Sub

        ''' <summary>
        ''' Used for RowColsChanged; line type, field type, zone and item stay at their defaults.
        ''' </summary>
        Public Sub New(ByVal lRows As Integer, ByVal lCols As Integer)

            Me.m_lRows = lRows
            Me.m_lCols = lCols
        End Sub

        ''' <summary>
        ''' Used for OnItemEdit; only Item is filled.
        ''' </summary>
        Public Sub New(ByVal objItem As ReceiptDesign.ObjectClass)

            Me.m_objItem = objItem
        End Sub
    End Class

    ''' <summary>
    ''' One zone. Row is the grid row of its one-row header band, and Height counts the body rows
    ''' below it, so the zone covers Height + 1 rows starting at Row. ZoneNo links it to fields
    ''' whose Zone equals it. MouseDownRow, SizeMode, MoveError and InHeader are scratch state that
    ''' the control rewrites during hit tests and drags.
    ''' </summary>
    Public Class SepBars

        Private m_iRow As Integer
        Private m_szDesc As String
        Private m_bLocked As Boolean
        Private m_iMouseDownRow As Integer
        Private m_eLineType As eLineType
        Private m_iZoneNo As Integer
        Private m_iHeight As Integer
        Private m_eSizeMode As eSizeMode
        Private m_bMoveError As Boolean
        ''' <summary>
        ''' Written by InZone on the bar it returns, so it only describes the point passed to the
        ''' most recent InZone call.
        ''' </summary>
        Private m_bInHeader As Boolean

        Public Property InHeader() As Boolean
            Get
                Return m_bInHeader
            End Get
            Set(ByVal value As Boolean)
                m_bInHeader = value
            End Set
        End Property
        ''' <summary>
        ''' Set by MouseMove when a preview position is refused; MouseUp then leaves Row and Height
        ''' unchanged.
        ''' </summary>
        Public Property MoveError() As Boolean
            Get
                Return Me.m_bMoveError
            End Get
            Set(ByVal Value As Boolean)
                Me.m_bMoveError = Value
            End Set
        End Property

        ''' <summary>
        ''' Pixel rectangle of the whole zone, header included. Example: spacing 5, Row 2, Height 3
        ''' and 47 columns give X 0, Y 10, height 20 (four rows) and width 235.
        ''' </summary>
        Public Function GetRect(ByVal iGridSpace As Integer, ByVal iMaxCols As Integer) As System.Drawing.Rectangle

            Dim b As Rectangle = New Rectangle

            b.X = 0
            b.Y = Me.m_iRow * iGridSpace
            b.Height = (Me.m_iHeight * iGridSpace) + iGridSpace
            b.Width = iMaxCols * iGridSpace

            Return b
        End Function

        ''' <summary>
        ''' Which zone drag is in progress: eMoveZone starts from the header band, eSizeZone from
        ''' the bottom edge.
        ''' </summary>
        Public Enum eSizeMode
            eNone
            eMoveZone
            eSizeZone
        End Enum

        Public Property SizeMode() As eSizeMode
            Get
                Return Me.m_eSizeMode
            End Get
            Set(ByVal Value As eSizeMode)
                Me.m_eSizeMode = Value
            End Set
        End Property

        Public Property Height() As Integer
            Get
                Return Me.m_iHeight
            End Get
            Set(ByVal Value As Integer)
                Me.m_iHeight = Value
            End Set
        End Property

        Public Property ZoneNo() As Integer
            Get
                Return Me.m_iZoneNo
            End Get
            Set(ByVal Value As Integer)
                Me.m_iZoneNo = Value
            End Set
        End Property

        Public Property LineType() As eLineType
            Get
                Return Me.m_eLineType
            End Get
            Set(ByVal Value As eLineType)
                Me.m_eLineType = Value
            End Set
        End Property

        ''' <summary>
        ''' For a move it holds Row at press time. For a resize it holds Row + Height, the last body
        ''' row, which MouseMove and MouseUp subtract from the pointer row.
        ''' </summary>
        Public Property MouseDownRow() As Integer
            Get
                Return Me.m_iMouseDownRow
            End Get
            Set(ByVal Value As Integer)
                Me.m_iMouseDownRow = Value
            End Set
        End Property

        Public Property Locked() As Boolean
            Get
                Return Me.m_bLocked
            End Get
            Set(ByVal Value As Boolean)
                Me.m_bLocked = Value
            End Set
        End Property

        Public Property Row() As Integer
            Get
                Return Me.m_iRow
            End Get
            Set(ByVal Value As Integer)
                Me.m_iRow = Value
            End Set
        End Property

        Public Property Description() As String
            Get
                Return Me.m_szDesc
            End Get
            Set(ByVal Value As String)
                Me.m_szDesc = Value
            End Set
        End Property

        Public Sub New(ByVal iZoneNo As Integer, ByVal Row As Integer, ByVal szDesc As String, ByVal Locked As Boolean, ByVal LineType As eLineType)

            Me.m_iZoneNo = iZoneNo
            Me.m_iRow = Row
            Me.m_szDesc = szDesc
            Me.m_bLocked = Locked
            Me.m_eLineType = LineType

        End Sub

    End Class

    ''' <summary>
    ''' One field placed on the grid. Col and Row are cell coordinates, MaxWidth is its width in
    ''' cells, and Height (1 or 2) comes from DoubleHeight. Zone holds the ZoneNo of the zone it
    ''' belongs to, or 0 outside any zone. The MouseDown, Click, New and HasMoved members hold drag
    ''' state: MouseMove writes a pending position into NewCol, NewRow and NewZone, and MouseUp
    ''' copies it only when MoveError is false.
    ''' </summary>
    Public Class ObjectClass
        Implements ICloneable

        Private m_iCol As Integer
        Private m_iRow As Integer
        Private m_szText As String
        Private m_eFontStyle As FontStyle
        Private m_eJustify As StringAlignment
        Private m_bDblWidth As Boolean
        Private m_bDblHeight As Boolean
        ''' <summary>
        ''' Width in grid cells, not pixels; GetRect, hit tests and resize previews all multiply it
        ''' by the grid spacing.
        ''' </summary>
        Private m_iMaxWidth As Integer
        Private m_eOrintation As eOrintation
        ''' <summary>
        ''' Set to -1 by the constructor; nothing in this control changes it afterwards.
        ''' </summary>
        Private m_lDataBaseID As Long
        ''' <summary>
        ''' Deleted fields stay in the list; every draw, hit test and bounds scan skips them.
        ''' </summary>
        Private m_bDeleted As Boolean
        Private m_eFieldType As eFieldType
        Private m_eLineType As eLineType
        Private m_iZone As Integer
        Private m_bMoveError As Boolean
        Private m_iMouseDownCol As Integer
        Private m_iMouseDownRow As Integer
        ''' <summary>
        ''' Pixel offset of the press point inside the field's rectangle. Subtracting it from the
        ''' pointer keeps the grabbed spot under the cursor while dragging.
        ''' </summary>
        Private m_objClickPointX As Integer
        Private m_objClickPointY As Integer
        Private m_iNewCol As Integer
        Private m_iNewRow As Integer
        Private m_iNewZone As Integer
        ''' <summary>
        ''' True once MouseMove has accepted at least one position; a plain click with no movement
        ''' leaves Row and Col untouched on release.
        ''' </summary>
        Private m_bHasMoved As Boolean

        Public Property HasMoved() As Boolean
            Get
                Return Me.m_bHasMoved
            End Get
            Set(ByVal Value As Boolean)
                Me.m_bHasMoved = Value
            End Set
        End Property

        Public Property NewCol() As Integer
            Get
                Return Me.m_iNewCol
            End Get
            Set(ByVal Value As Integer)
                Me.m_iNewCol = Value
            End Set
        End Property

        Public Property NewZone() As Integer
            Get
                Return Me.m_iNewZone
            End Get
            Set(ByVal Value As Integer)
                Me.m_iNewZone = Value
            End Set
        End Property

        Public Property NewRow() As Integer
            Get
                Return Me.m_iNewRow
            End Get
            Set(ByVal Value As Integer)
                Me.m_iNewRow = Value
            End Set
        End Property

        Public Property ClickX() As Integer
            Get
                Return Me.m_objClickPointX
            End Get
            Set(ByVal Value As Integer)
                Me.m_objClickPointX = Value
            End Set
        End Property

        Public Property ClickY() As Integer
            Get
                Return Me.m_objClickPointY
            End Get
            Set(ByVal Value As Integer)
                Me.m_objClickPointY = Value
            End Set
        End Property

        Public Property MouseDownCol() As Integer
            Get
                Return Me.m_iMouseDownCol
            End Get
            Set(ByVal Value As Integer)
                Me.m_iMouseDownCol = Value
            End Set
        End Property

        Public Property MouseDownRow() As Integer
            Get
                Return Me.m_iMouseDownRow
            End Get
            Set(ByVal Value As Integer)
                Me.m_iMouseDownRow = Value
            End Set
        End Property

        Public Property MoveError() As Boolean
            Get
                Return Me.m_bMoveError
            End Get
            Set(ByVal Value As Boolean)
                Me.m_bMoveError = Value
            End Set
        End Property

        ''' <summary>
        ''' A shallow copy. Every field is a value type or an immutable String, so the copy shares
        ''' nothing that can be changed through the original.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone

            Return CType(Me.MemberwiseClone, ReceiptDesign.ObjectClass)
        End Function

        Public Property Zone() As Integer
            Get
                Return Me.m_iZone
            End Get
            Set(ByVal Value As Integer)
                Me.m_iZone = Value
            End Set
        End Property

        Public Property LineType() As eLineType
            Get
                Return Me.m_eLineType
            End Get
            Set(ByVal Value As eLineType)
                Me.m_eLineType = Value
            End Set
        End Property

        Public Property FieldType() As eFieldType
            Get
                Return Me.m_eFieldType
            End Get
            Set(ByVal Value As eFieldType)
                Me.m_eFieldType = Value
            End Set
        End Property

        Public Property Deleted() As Boolean
            Get
                Return Me.m_bDeleted
            End Get
            Set(ByVal Value As Boolean)
                Me.m_bDeleted = Value
            End Set
        End Property

        Public Property DataBaseID() As Long
            Get
                Return Me.m_lDataBaseID
            End Get
            Set(ByVal Value As Long)
                Me.m_lDataBaseID = Value
            End Set
        End Property

        Public Enum eOrintation
            eHorizontal
            eVertical
        End Enum

        Public Property Orintation() As eOrintation
            Get
                Return Me.m_eOrintation
            End Get
            Set(ByVal Value As eOrintation)
                Me.m_eOrintation = Value
            End Set
        End Property

        ''' <summary>
        ''' Pixel rectangle from cell coordinates. Example: spacing 5, Col 4, Row 10, MaxWidth 8 and
        ''' DoubleHeight give (20, 50, 40, 10).
        ''' </summary>
        Public Function GetRect(ByVal iGridSpace As Integer) As System.Drawing.Rectangle

            Dim b As Rectangle = New Rectangle

            b.X = Me.Col * iGridSpace
            b.Y = Me.Row * iGridSpace
            b.Height = Me.Height * iGridSpace
            b.Width = Me.MaxWidth * iGridSpace

            Return b

        End Function

        Public Property DoubleWidth() As Boolean
            Get
                Return Me.m_bDblWidth
            End Get
            Set(ByVal Value As Boolean)
                Me.m_bDblWidth = Value
            End Set
        End Property

        Public Property DoubleHeight() As Boolean
            Get
                Return Me.m_bDblHeight
            End Get
            Set(ByVal Value As Boolean)
                Me.m_bDblHeight = Value
            End Set
        End Property

        Public Property Justification() As StringAlignment
            Get
                Return Me.m_eJustify
            End Get
            Set(ByVal Value As StringAlignment)
                Me.m_eJustify = Value
            End Set
        End Property

        Public Property FontStyle() As FontStyle
            Get
                Return Me.m_eFontStyle
            End Get
            Set(ByVal Value As FontStyle)
                Me.m_eFontStyle = Value
            End Set
        End Property

        Public Property Text() As String
            Get
                Return Me.m_szText
            End Get
            Set(ByVal Value As String)
                Me.m_szText = Value
            End Set
        End Property

        Public Property Col() As Integer
            Get
                Return Me.m_iCol
            End Get
            Set(ByVal Value As Integer)
                Me.m_iCol = Value
            End Set
        End Property

        Public Property Row() As Integer
            Get
                Return Me.m_iRow
            End Get
            Set(ByVal Value As Integer)
                Me.m_iRow = Value
            End Set
        End Property

        Public Property MaxWidth() As Integer
            Get
                Return Me.m_iMaxWidth
            End Get
            Set(ByVal Value As Integer)
                Me.m_iMaxWidth = Value
            End Set
        End Property

        ''' <summary>
        ''' Derived only from DoubleHeight; DoubleWidth never changes it, and it is never below 1.
        ''' </summary>
        Public ReadOnly Property Height() As Integer
            Get
                If (Me.m_bDblHeight) Then
                    Return 2
                End If
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' Fields other than DataBaseID keep their defaults: cell 0,0, width 0, zone 0, Near
        ''' alignment.
        ''' </summary>
        Public Sub New()

            Me.m_lDataBaseID = -1
        End Sub
    End Class
    ''' <summary>
    ''' State of a whole-canvas resize. eSizeBottom drags the bottom border to change Rows;
    ''' eSizeLeft drags the right-hand border at Cols times the spacing to change Cols.
    ''' </summary>
    Private Enum eSizeMode

        eNoSize
        eSizeBottom
        eSizeLeft

    End Enum
    ''' <summary>
    ''' Raised after each drop whose payload parses, even when no field was added.
    ''' </summary>
    Public Event OnItemDropped(ByVal sender As Object, ByVal e As ReceiptDesignEventArgs)
    ''' <summary>
    ''' Raised by the Rows and Cols setters after the buffer has been rebuilt at the new size.
    ''' </summary>
    Public Event RowColsChanged(ByVal sender As Object, ByVal e As ReceiptDesignEventArgs)
    ''' <summary>
    ''' Raised on a left double-click over a field, carrying that field.
    ''' </summary>
    Public Event OnItemEdit(ByVal sender As Object, ByVal e As ReceiptDesignEventArgs)
    ''' <summary>
    ''' Pixels per grid cell. Every position is divided by it and DrawGrid steps by it, so it must
    ''' stay above zero.
    ''' </summary>
    Private m_iGridSpacing As Integer
    ''' <summary>
    ''' Last fully rendered image of the whole content area; SaveSnapshot swaps in a new one instead
    ''' of drawing over it.
    ''' </summary>
    Private m_BufferBitmap As Bitmap
    ''' <summary>
    ''' Graphics over the newest buffer. DrawGrid draws its border lines through it, so SaveSnapshot
    ''' sets it before calling DrawGrid.
    ''' </summary>
    Private m_BufferGraphics As Graphics
    Private m_arrObjects As ArrayList
    Private m_arrSepBars As ArrayList
    ''' <summary>
    ''' Field being moved; set only when no width handle and no zone was hit on press, and cleared
    ''' on release.
    ''' </summary>
    Private m_objCurrentObject As ObjectClass
    ''' <summary>
    ''' Field whose right edge is being dragged to change MaxWidth.
    ''' </summary>
    Private m_objSizingObject As ObjectClass
    ''' <summary>
    ''' Zone being moved or resized; its SizeMode tells which.
    ''' </summary>
    Private m_objCurrentBar As SepBars
    Private m_iCols As Integer
    ''' <summary>
    ''' Body rows only; zone header rows are added on top wherever the grid height is computed.
    ''' </summary>
    Private m_iRows As Integer
    Private m_eSizeMode As eSizeMode

    Private Const WM_HSCROLL = &H114 ' (276) horizontal scroll
    Private Const WM_VSCROLL = &H115 ' (277) vertical scroll
    ''' <summary>
    ''' Blue is used for drag previews, red for zone outlines and zone-resize previews. Both are
    ''' widened to 2 in the constructor, and DrawGrid temporarily widens the shared black pen.
    ''' </summary>
    Private m_objBluePen As Pen
    Private m_objBlackBrush As SolidBrush
    Private m_objBlackPen As Pen
    Private m_objRedPen As Pen
    Private m_objLightGreyBrush As SolidBrush

    ''' <summary>
    ''' The live list, deleted fields included; a caller that changes it must call SaveNewSnapshot
    ''' to see the result.
    ''' </summary>
    Public ReadOnly Property GetObjects() As ArrayList
        Get
            Return Me.m_arrObjects
        End Get
    End Property

    ''' <summary>
    ''' The live zone list. Its order matters: InZone returns the first match, and the default
    ''' indexer uses 1-based positions in it.
    ''' </summary>
    Public ReadOnly Property GetSepObjects() As ArrayList
        Get
            Return Me.m_arrSepBars
        End Get
    End Property
    ''' <summary>
    ''' Only appends; nothing is redrawn until SaveSnapshot or SaveNewSnapshot runs.
    ''' </summary>
    Public Sub AddObject(ByVal obj As ReceiptDesign.ObjectClass)

        Me.m_arrObjects.Add(obj)

    End Sub

    ''' <summary>
    ''' Renders one field. Each character is drawn centred in its own grid cell on a temporary
    ''' bitmap one cell tall, which is passed with the field's rectangle to
    ''' modColorFunctions.DrawImage; a black outline is then drawn on the target. The sub is called
    ''' with the buffer Graphics, so all coordinates are content pixels.
    ''' </summary>
    Public Sub DrawObject(ByVal obj As ObjectClass, ByVal g As Graphics)

        Dim objFText As Font
        Dim sf As StringFormat
        Dim i As Integer
        Dim objTextHolder As Bitmap
        Dim iAdjWidth As Integer
        Dim iWidth As Integer
        Dim iX As Integer
        Dim gTemp As Graphics

        sf = New StringFormat

        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Center

        ' A double-width field spends two cells per character, so half as many cells are laid out.
        ' CInt rounds halves to even: MaxWidth 9 gives CInt(4.5) = 4 cells, 20 px at spacing 5.
        iAdjWidth = obj.MaxWidth
        If obj.DoubleWidth Then
            iAdjWidth = CInt(iAdjWidth / 2)
        End If
        iWidth = iAdjWidth * m_iGridSpacing

        ' A zero-width bitmap cannot be created, so a field with MaxWidth 0 gets no text and no
        ' outline; Height is always 1 or 2.
        If obj.MaxWidth > 0 And obj.Height > 0 Then
            objTextHolder = New Bitmap(iWidth, m_iGridSpacing)
        Else
            objTextHolder = Nothing
        End If

        If (objTextHolder IsNot Nothing) Then
            gTemp = Graphics.FromImage(objTextHolder)

            Dim szText As String = obj.Text
            Dim objRect As New Rectangle
            objRect.Width = m_iGridSpacing
            objRect.Height = m_iGridSpacing
            objRect.Y = 0

            objFText = cFonts.GetFont(cFonts.DefaultFontName, 8.0!, obj.FontStyle)
            Dim szLetter As String

            ' Pixel width of the text at one cell per character, used to place the first cell.
            iX = (szText.Length * m_iGridSpacing)

            ' Example: a 40 px holder and 3 characters (15 px). Center gives 20 - 7.5 = 12.5,
            ' stored in the Integer X as 12; Far gives 25; Near gives 0. Text wider than the
            ' holder gets a negative start, and its leading characters fall outside the bitmap.
            Select Case obj.Justification
                Case StringAlignment.Center
                    objRect.X = (objTextHolder.Width / 2) - (iX / 2)

                Case StringAlignment.Far
                    objRect.X = objTextHolder.Width - iX

                Case StringAlignment.Near
                    objRect.X = 0

            End Select

            ' Mid is 1-based. X advances one cell per character whether or not anything was drawn.
            For i = 1 To szText.Length
                szLetter = Mid(szText, i, 1)
                If (szLetter.Length > 0) Then
                    gTemp.DrawString(szLetter, objFText, m_objBlackBrush, objRect, sf)
                End If
                objRect.X = objRect.X + m_iGridSpacing
            Next

            sf.Dispose()
            sf = Nothing
            objFText.Dispose()
            objFText = Nothing

            ' The field's full rectangle, not the halved text width, is passed as the destination.
            modColorFunctions.DrawImage(objTextHolder, obj.GetRect(m_iGridSpacing), g, True)
            g.DrawRectangle(Me.m_objBlackPen, obj.GetRect(m_iGridSpacing))

            If (gTemp IsNot Nothing) Then
                gTemp.Dispose()
                gTemp = Nothing
            End If
            objTextHolder.Dispose()
            objTextHolder = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Changing the spacing rescales everything: the buffer is re-rendered and the scroll extent
    ''' recomputed. The extent adds three cells plus 2 px of margin; at spacing 5 with 47 columns,
    ''' 47 rows and 6 zones that is 252 by 282.
    ''' </summary>
    Public Property GridSpacing() As Integer
        Get
            Return Me.m_iGridSpacing
        End Get
        Set(ByVal Value As Integer)
            ' Returning early on an unchanged value skips a full re-render.
            If (Me.m_iGridSpacing = Value) Then
                Return
            End If
            Me.m_iGridSpacing = Value

            SaveSnapshot()

            Dim iWidth As Integer = (m_iCols * m_iGridSpacing) + (m_iGridSpacing * 3) + 2
            Dim iHieght As Integer = ((m_iRows + m_arrSepBars.Count) * m_iGridSpacing) + (m_iGridSpacing * 3) + 2
            ' AutoScrollMinSize is assigned only when one of its dimensions differs from the
            ' computed size.
            If ((Me.AutoScrollMinSize.Height = iHieght) = False Or (Me.AutoScrollMinSize.Width = iWidth) = False) Then
                Me.AutoScrollMinSize = New Size(iWidth, iHieght)
            End If
            Me.Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' Same rebuild as GridSpacing, followed by RowColsChanged. Invalidate makes OnPaint copy the
    ''' new buffer to the screen.
    ''' </summary>
    Public Property Cols() As Integer
        Get
            Return Me.m_iCols
        End Get
        Set(ByVal Value As Integer)
            If (Me.m_iCols = Value) Then
                Return
            End If

            Me.m_iCols = Value

            SaveSnapshot()

            Dim iWidth As Integer = (m_iCols * m_iGridSpacing) + (m_iGridSpacing * 3) + 2
            Dim iHieght As Integer = ((m_iRows + m_arrSepBars.Count) * m_iGridSpacing) + (m_iGridSpacing * 3) + 2

            If ((Me.AutoScrollMinSize.Height = iHieght) = False Or (Me.AutoScrollMinSize.Width = iWidth) = False) Then
                Me.AutoScrollMinSize = New Size(iWidth, iHieght)
            End If

            ' Raised after the buffer has been rebuilt, so a handler that reads Cols or the lists
            ' sees the new state.
            RaiseEvent RowColsChanged(Me, New ReceiptDesignEventArgs(Me.Rows, Me.m_iCols))

            Me.Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' Default indexer over zones, 1-based in list order, so ctl(1) is the first zone's header row.
    ''' The getter returns 0 for an index past the end; an index of 0 or less reaches ArrayList.Item
    ''' with a negative index. The setter ignores negative rows and indexes past the end, does not
    ''' move the zone's fields and does not redraw.
    ''' </summary>
    Public Default Property SeperatorRow(ByVal iRow As Integer) As Integer
        Get
            If iRow <= m_arrSepBars.Count Then
                Dim objBar As SepBars = CType(m_arrSepBars.Item(iRow - 1), SepBars)
                If objBar Is Nothing = False Then
                    Return objBar.Row
                End If
            End If
            Return 0
        End Get
        Set(ByVal Value As Integer)
            If Value <= -1 Then
                Return
            End If
            If iRow > m_arrSepBars.Count Then
                Return
            End If

            Dim objBar As SepBars = CType(m_arrSepBars.Item(iRow - 1), SepBars)
            objBar.Row = Value
        End Set
    End Property


    ''' <summary>
    ''' Same indexing rules as the default indexer, applied to the zone's body-row count.
    ''' </summary>
    Public Property SeperatorHeight(ByVal iRow As Integer) As Integer
        Get
            If iRow <= m_arrSepBars.Count Then
                Dim objBar As SepBars = CType(m_arrSepBars.Item(iRow - 1), SepBars)
                If objBar Is Nothing = False Then
                    Return objBar.Height
                End If
            End If
            Return 0
        End Get
        Set(ByVal Value As Integer)
            If Value <= -1 Then
                Return
            End If
            If iRow > m_arrSepBars.Count Then
                Return
            End If

            Dim objBar As SepBars = CType(m_arrSepBars.Item(iRow - 1), SepBars)
            objBar.Height = Value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the buffer and the scroll extent like Cols. The value counts body rows only, so the
    ''' drawn grid is Rows plus the zone count tall.
    ''' </summary>
    Public Property Rows() As Integer
        Get
            Return Me.m_iRows
        End Get
        Set(ByVal Value As Integer)
            If (Me.m_iRows = Value) Then
                Return
            End If
            Me.m_iRows = Value

            SaveSnapshot()

            Dim iWidth As Integer = (m_iCols * m_iGridSpacing) + (m_iGridSpacing * 3) + 2
            Dim iHieght As Integer = ((m_iRows + m_arrSepBars.Count) * m_iGridSpacing) + (m_iGridSpacing * 3) + 2

            If ((Me.AutoScrollMinSize.Height = iHieght) = False Or (Me.AutoScrollMinSize.Width = iWidth) = False) Then
                Me.AutoScrollMinSize = New Size(iWidth, iHieght)
            End If

            RaiseEvent RowColsChanged(Me, New ReceiptDesignEventArgs(Me.m_iRows, Me.Cols))

            Me.Invalidate()

        End Set
    End Property

    ''' <summary>
    ''' Full re-render into a new bitmap sized to the larger of the grid extent and the client area,
    ''' so any window area beyond the grid is filled with BackColor. Order matters: clear, grid dots
    ''' and border, zones, then fields, so fields sit on top of zone shading. The finished bitmap
    ''' replaces the old one only at the end.
    ''' </summary>
    Public Sub SaveSnapshot()

        Dim iWidth As Integer = (Me.Cols * m_iGridSpacing) + (m_iGridSpacing * 3) + 2
        Dim iHieght As Integer = ((Me.Rows + m_arrSepBars.Count) * m_iGridSpacing) + (m_iGridSpacing * 3) + 2
        Dim g As Graphics
        Dim objItem As ObjectClass

        If Me.ClientRectangle.Width > iWidth Then
            iWidth = Me.ClientRectangle.Width
        End If
        If Me.ClientRectangle.Height > iHieght Then
            iHieght = Me.ClientRectangle.Height
        End If

        Dim objTempBuffer As Bitmap

        ' With no positive size nothing is rendered, and the previous buffer stays in use.
        If (iWidth > 0 And iHieght > 0) Then
            objTempBuffer = New Bitmap(iWidth, iHieght)
        Else
            objTempBuffer = Nothing
        End If

        If (objTempBuffer IsNot Nothing) Then
            ' The old Graphics is released before a new one is bound to the new bitmap; the old
            ' bitmap itself survives until the swap below.
            If Me.m_BufferGraphics IsNot Nothing Then
                Me.m_BufferGraphics.Dispose()
                Me.m_BufferGraphics = Nothing
            End If
            Me.m_BufferGraphics = Graphics.FromImage(objTempBuffer)
            Me.m_BufferGraphics.Clear(Me.BackColor)
            Me.DrawGrid(objTempBuffer)

            Dim objRect As System.Drawing.Rectangle = New Rectangle
            Dim objRectO As System.Drawing.Rectangle = New Rectangle
            Dim objFontEx As Font = cFonts.GetFont(cFonts.DefaultFontName, 8.0!, Drawing.FontStyle.Bold)
            Dim sf As StringFormat = New StringFormat

            sf.Alignment = StringAlignment.Near
            sf.LineAlignment = StringAlignment.Center

            ' Each zone draws a grey one-row header band with its description in bold, a black
            ' border around the band, and a red outline around the whole zone. Example: spacing 5,
            ' Row 2, Height 3 gives a band from y 10 to 15 and an outline from y 10 to 30.
            For Each objCurrent As SepBars In Me.m_arrSepBars
                objRect.X = 0
                objRect.Y = objCurrent.Row * m_iGridSpacing
                objRect.Width = m_iCols * m_iGridSpacing
                objRect.Height = m_iGridSpacing

                objRectO.X = 0
                objRectO.Y = objCurrent.Row * m_iGridSpacing
                objRectO.Width = m_iCols * m_iGridSpacing
                objRectO.Height = (objCurrent.Height * m_iGridSpacing) + m_iGridSpacing

                Me.m_BufferGraphics.FillRectangle(Me.m_objLightGreyBrush, objRect)
                Me.m_BufferGraphics.DrawString(objCurrent.Description, objFontEx, Me.m_objBlackBrush, objRect, sf)
                Me.m_BufferGraphics.DrawRectangle(m_objBlackPen, objRect)
                Me.m_BufferGraphics.DrawRectangle(m_objRedPen, objRectO)
            Next

            objFontEx.Dispose()
            objFontEx = Nothing
            sf.Dispose()
            sf = Nothing

            ' Fields are drawn in list order, so a later field paints over an earlier one where
            ' they overlap.
            For Each objItem In m_arrObjects
                If objItem.Deleted = False Then
                    Me.DrawObject(objItem, Me.m_BufferGraphics)
                End If
            Next

            ' The swap happens after all drawing, so DrawPicture only ever copies a finished
            ' image.
            If Me.m_BufferBitmap IsNot Nothing Then
                Me.m_BufferBitmap.Dispose()
            End If
            Me.m_BufferBitmap = objTempBuffer
        End If

    End Sub

    ''' <summary>
    ''' Copies the buffer so that content point (x, y) lands at client (x + AutoScrollPosition.X, y
    ''' + AutoScrollPosition.Y); the scroll position is zero or negative. The drag previews call it
    ''' first to wipe their previous outline. Drawing errors are swallowed.
    ''' </summary>
    Private Sub DrawPicture(gr As Graphics)

        If Me.m_BufferBitmap Is Nothing = False Then
            Try
                gr.DrawImage(Me.m_BufferBitmap, Me.AutoScrollPosition.X, Me.AutoScrollPosition.Y)
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Returns the first zone, in list order, whose pixel span contains yPos, and sets InHeader on
    ''' it; zones span the full width, so only the vertical position is tested. Example at spacing 5
    ''' with Row 2 and Height 3: top 10, header bottom 15, zone bottom 30. y 12 is in the header, y
    ''' 25 in the body, and y 30 lies outside because the span is half-open. Nothing is returned
    ''' when no zone matches.
    ''' </summary>
    Public Function InZone(ByVal xPos As Integer, ByVal yPos As Integer) As SepBars

        Dim objCurrentBar As SepBars = Nothing
        Dim objNextBar As SepBars = Nothing
        Dim iCount As Integer
        Dim iZoneBottom As Integer
        Dim iZoneTop As Integer
        Dim iZoneHeaderBottom As Integer
        Dim objRet As SepBars

        objRet = Nothing
        For iCount = 0 To Me.m_arrSepBars.Count - 1

            objCurrentBar = CType(Me.m_arrSepBars.Item(iCount), SepBars)
            If (iCount <> Me.m_arrSepBars.Count - 1) Then
                objNextBar = CType(Me.m_arrSepBars.Item(iCount + 1), SepBars)
                Dim i As Integer = objNextBar.Row - objCurrentBar.Row
            End If

            iZoneHeaderBottom = (objCurrentBar.Row * m_iGridSpacing) + m_iGridSpacing
            iZoneTop = objCurrentBar.Row * m_iGridSpacing
            iZoneBottom = ((objCurrentBar.Row + objCurrentBar.Height) * m_iGridSpacing) + m_iGridSpacing

            If (yPos >= iZoneTop And yPos < iZoneBottom) Then
                objRet = objCurrentBar
                If (yPos >= iZoneTop And yPos < iZoneHeaderBottom) Then
                    objRet.InHeader = True
                Else
                    objRet.InHeader = False
                End If
                Exit For
            End If
        Next

        Return objRet

    End Function

    ''' <summary>
    ''' Builds a field from a text payload split on character code 2. It needs at least six parts: 0
    ''' line type, 1 field type, 2 justification, 3 width in cells and 5 text; part 4 is not read.
    ''' The drop point is snapped to the grid, converted to a cell, and the field is placed either
    ''' outside all zones (eAny only) or in a zone's body.
    ''' </summary>
    Private Sub ReceiptDesign_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragDrop

        Dim szArgs As String
        Dim X As Integer
        Dim Y As Integer
        Dim iLineType As eLineType
        Dim iFieldType As eFieldType
        Dim iJustification As StringAlignment
        Dim iMaxWidth As Integer
        Dim szText As String
        Dim objZone As SepBars
        Dim iCol As Integer
        Dim iRow As Integer

        If e.Data.GetDataPresent(DataFormats.Text, True) = False Then
            Return
        End If

        szArgs = e.Data.GetData(DataFormats.Text).ToString
        If szArgs.Length <= 0 Then
            Return
        End If

        Dim szData() As String
        szData = szArgs.Split(Chr(2))
        If szData.Length < 6 Then
            Return
        End If

        ' Val reads a leading number and yields 0 for non-numeric text, so a malformed part
        ' becomes eAny, eNone, Near alignment or width 0.
        iLineType = CInt(Val(szData(0)))
        iFieldType = CInt(Val(szData(1)))
        iJustification = CInt(Val(szData(2)))
        iMaxWidth = CInt(Val(szData(3)))
        szText = szData(5)

        ' Drag coordinates are screen-based. PointToClient gives client pixels, and subtracting
        ' the non-positive scroll position gives content pixels: scrolled down 40 px, client y 12
        ' becomes content y 52.
        Dim objPoint As Point = PointToClient(New Point(e.X, e.Y))

        X = objPoint.X - AutoScrollPosition.X
        Y = objPoint.Y - AutoScrollPosition.Y

        ' Snapping happens before the zone test, so the zone is judged at the grid point the field
        ' will occupy. At spacing 5, x 13 becomes 15 and y 12 becomes 10.
        SnapToGrid(X, Y)

        objZone = InZone(X, Y)

        ' The snapped values are exact multiples, so these divisions give whole cell numbers.
        iRow = CInt(Y / Me.m_iGridSpacing)
        iCol = CInt(X / Me.m_iGridSpacing)

        ' An eAny field dropped outside every zone gets Zone 0. This branch and the next cannot
        ' both run, because one needs objZone to be Nothing and the other needs it set.
        If (iLineType = eLineType.eAny And objZone Is Nothing) Then
            Dim objItem As ObjectClass

            objItem = New ObjectClass

            objItem.Col = iCol
            objItem.Row = iRow
            objItem.FieldType = iFieldType
            objItem.LineType = iLineType
            objItem.Justification = iJustification
            objItem.MaxWidth = iMaxWidth
            objItem.Text = szText
            objItem.Zone = 0

            Me.AddObject(objItem)

            SaveNewSnapshot()
        End If

        ' Inside a zone body the line type is not rechecked here; the check is done in DragOver,
        ' whose None effect keeps a refused drop from reaching this handler. A drop on a header
        ' band adds nothing.
        If (objZone Is Nothing = False) Then
            If (objZone.InHeader = False) Then
                Dim objItem As ObjectClass
                objItem = New ObjectClass

                objItem.Col = iCol
                objItem.Row = iRow
                objItem.FieldType = iFieldType
                objItem.LineType = iLineType
                objItem.Justification = iJustification
                objItem.MaxWidth = iMaxWidth
                objItem.Text = szText
                objItem.Zone = objZone.ZoneNo

                AddObject(objItem)

                SaveNewSnapshot()
            End If
        End If
        ' Zone is Nothing for drops outside every zone; handlers cannot tell from the arguments
        ' alone whether a field was added.
        RaiseEvent OnItemDropped(Me, New ReceiptDesignEventArgs(iLineType, iFieldType, objZone))

    End Sub

    ''' <summary>
    ''' Decides on every drag movement whether the payload may land at the pointer, and shows Link
    ''' or None. It reads only the first two parts of the payload and applies the same placement
    ''' rules that MouseMove uses for moving existing fields, plus the grid bounds.
    ''' </summary>
    Private Sub ReceiptDesign_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles MyBase.DragOver
        Dim bOK As Boolean
        Dim X As Integer
        Dim Y As Integer
        Dim objPoint As Point = PointToClient(New Point(e.X, e.Y))

        X = objPoint.X - Me.AutoScrollPosition.X
        Y = objPoint.Y - Me.AutoScrollPosition.Y

        SnapToGrid(X, Y)
        If (e.Data.GetDataPresent(DataFormats.Text, True)) Then
            Dim objZone As SepBars
            Dim sArgs As String
            Dim iTemp As eLineType
            Dim lFieldType As Integer
            Dim szData() As String

            objZone = InZone(X, Y)
            sArgs = e.Data.GetData(DataFormats.Text).ToString
            szData = sArgs.Split(Chr(2))
            If szData.Length < 2 Then
                e.Effect = DragDropEffects.None
                Return
            End If

            iTemp = CType(CInt(Val(szData(0))), eLineType)
            lFieldType = CInt(Val(szData(1)))

            ' Outside every zone only an eAny field is accepted.
            If (iTemp = eLineType.eAny And objZone Is Nothing = True) Then
                bOK = True
            End If

            ' Inside a zone body an eAny field is always accepted; a field of any other listed
            ' type only in a zone whose LineType is the same. Header bands accept nothing.
            If (bOK = False And objZone Is Nothing = False) Then
                If sArgs.Length > 0 Then
                    If objZone.InHeader = False Then
                        Select Case iTemp
                            Case eLineType.eAny
                                bOK = True
                            Case eLineType.eItems
                                If objZone.LineType = iTemp Then
                                    bOK = True
                                End If
                            Case eLineType.eHeadings
                                If objZone.LineType = iTemp Then
                                    bOK = True
                                End If
                            Case eLineType.eTransactionInfo
                                If objZone.LineType = iTemp Then
                                    bOK = True
                                End If
                            Case eLineType.eFooters
                                If objZone.LineType = iTemp Then
                                    bOK = True
                                End If
                            Case eLineType.ePayMethods
                                If objZone.LineType = iTemp Then
                                    bOK = True
                                End If
                            Case eLineType.eTaxLines
                                If objZone.LineType = iTemp Then
                                    bOK = True
                                End If
                        End Select
                    End If
                End If
            End If

            ' Points past the drawn border are refused: at spacing 5 with 47 columns, any snapped
            ' x above 235.
            If X > (Me.m_iCols * m_iGridSpacing) Then
                bOK = False
            End If
            ' The height limit counts the zone header rows: (47 + 6) * 5 = 265 with the defaults.
            If Y > ((Me.m_iRows + Me.m_arrSepBars.Count) * m_iGridSpacing) Then
                bOK = False
            End If

            If (bOK = True) Then
                e.Effect = DragDropEffects.Link
            Else
                e.Effect = DragDropEffects.None
            End If
        End If
    End Sub

    ''' <summary>
    ''' Raises OnItemEdit for the first live field, in list order, whose rectangle strictly contains
    ''' the point, so points on an edge do not count. Only the left button counts. The pending drag
    ''' targets are cleared first.
    ''' </summary>
    Private Sub ReceiptDesign_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles MyBase.MouseDoubleClick

        Dim bOK As Boolean
        Dim objCurrent As Rectangle
        Dim X As Integer
        Dim Y As Integer

        If e.Button <> MouseButtons.Left Then
            Return
        End If

        m_objCurrentObject = Nothing
        m_objCurrentBar = Nothing

        objCurrent = New Rectangle
        X = e.X - AutoScrollPosition.X
        Y = e.Y - AutoScrollPosition.Y
        For Each objItem As ObjectClass In Me.m_arrObjects
            If Not objItem.Deleted Then
                objCurrent = objItem.GetRect(m_iGridSpacing)
                If X > objCurrent.X And X < (objCurrent.X + objCurrent.Width) And Y > objCurrent.Y And Y < (objCurrent.Y + objCurrent.Height) Then
                    RaiseEvent OnItemEdit(Me, New ReceiptDesignEventArgs(objItem))
                    Return
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Chooses the drag that MouseMove and MouseUp will carry out. Canvas border resizing is
    ''' flagged independently of everything else. A field's right edge takes precedence, then a zone
    ''' header or zone bottom edge, and a field body is picked for moving only when neither of those
    ''' was hit. Each hit band is a few pixels wide around the edge.
    ''' </summary>
    Private Sub picCanvas_MouseDown(sender As Object, e As MouseEventArgs) Handles MyBase.MouseDown

        If e.Button <> MouseButtons.Left Then
            Return
        End If

        m_objCurrentObject = Nothing
        m_objCurrentBar = Nothing

        Dim objCurrent As Rectangle

        objCurrent = New Rectangle
        Dim X As Integer = e.X - AutoScrollPosition.X
        Dim Y As Integer = e.Y - AutoScrollPosition.Y
        Dim iHieghtPos As Integer = (Me.m_iRows + Me.m_arrSepBars.Count) * m_iGridSpacing
        Dim iWidthPos As Integer = (Me.m_iCols) * m_iGridSpacing

        ' The bottom border lies at (Rows + zone count) * spacing; with the defaults, y 265 to 267
        ' starts a row resize.
        If (Y >= iHieghtPos And Y <= iHieghtPos + 2) Then
            m_eSizeMode = eSizeMode.eSizeBottom
            Me.Cursor = Cursors.SizeNS
        End If

        ' The right border works the same way for columns. At the corner both tests pass, and this
        ' later one wins.
        If X >= iWidthPos And X <= iWidthPos + 2 Then
            m_eSizeMode = eSizeMode.eSizeLeft
            Me.Cursor = Cursors.SizeWE
        End If

        m_objSizingObject = Nothing

        For Each objItem As ObjectClass In m_arrObjects
            If (objItem.Deleted = False) Then
                ' Right-edge handle: 2 px either side of the edge, over the field's rows with 2 px
                ' of slack. Col 4 with MaxWidth 8 at spacing 5 has its edge at x 60, so x 58 to 62
                ' grabs it.
                If X >= ((objItem.Col + objItem.MaxWidth) * m_iGridSpacing) - 2 And X <= ((objItem.Col + objItem.MaxWidth) * m_iGridSpacing) + 2 Then
                    If Y >= (objItem.Row * m_iGridSpacing) - 2 And Y <= ((objItem.Row + objItem.Height) * m_iGridSpacing) + 2 Then
                        m_objSizingObject = objItem
                        m_objSizingObject.MouseDownCol = m_objSizingObject.Col
                        m_objSizingObject.MouseDownRow = m_objSizingObject.Row
                        m_objSizingObject.MoveError = False
                        Me.Cursor = Cursors.SizeWE
                        Exit For
                    End If
                End If
            End If
        Next

        ' Zones are tested in list order and the loop does not stop, so where bands overlap the
        ' last zone in the list wins. Example, Row 2 and Height 3 at spacing 5: y 10 to 13 starts
        ' a move; y 28 to 32, around the bottom edge at 30, starts a resize.
        For Each objBar As SepBars In m_arrSepBars
            objCurrent.X = 0
            objCurrent.Y = objBar.Row * m_iGridSpacing
            objCurrent.Width = m_iCols * m_iGridSpacing
            objCurrent.Height = m_iGridSpacing
            If (Y >= objCurrent.Y And Y <= objCurrent.Y + objCurrent.Height - 2) Then
                m_objCurrentBar = objBar
                m_objCurrentBar.SizeMode = SepBars.eSizeMode.eMoveZone
                m_objCurrentBar.MouseDownRow = m_objCurrentBar.Row
                Me.Cursor = Cursors.Hand
            End If
            ' The rectangle's height is widened here from the header band to the whole zone, so
            ' the second test looks at the zone's bottom edge.
            objCurrent.Height = (objBar.Height * m_iGridSpacing) + m_iGridSpacing
            If (Y >= (objCurrent.Y + objCurrent.Height - 2) And Y <= (objCurrent.Y + objCurrent.Height + 2)) Then
                m_objCurrentBar = objBar
                m_objCurrentBar.SizeMode = SepBars.eSizeMode.eSizeZone
                m_objCurrentBar.MouseDownRow = m_objCurrentBar.Row + m_objCurrentBar.Height
                Me.Cursor = Cursors.SizeNS
            End If
        Next

        If (m_objSizingObject Is Nothing) Then

            If (m_objCurrentBar Is Nothing) Then

                For Each objItem As ObjectClass In Me.m_arrObjects
                    If objItem.Deleted = False Then
                        objCurrent = objItem.GetRect(m_iGridSpacing)
                        ' The right 2 px are excluded so that a press near the edge is not also
                        ' taken as a move.
                        If (X > objCurrent.X And X < (objCurrent.X + objCurrent.Width - 2) And Y > objCurrent.Y And Y < (objCurrent.Y + objCurrent.Height)) Then
                            m_objCurrentObject = objItem
                            m_objCurrentObject.MouseDownCol = m_objCurrentObject.Col
                            m_objCurrentObject.MouseDownRow = m_objCurrentObject.Row
                            m_objCurrentObject.MoveError = False
                            m_objCurrentObject.HasMoved = False
                            ' Offsets inside the rectangle, so the field keeps its position
                            ' relative to the pointer while dragging.
                            m_objCurrentObject.ClickX = X - objCurrent.X
                            m_objCurrentObject.ClickY = Y - objCurrent.Y
                            Return
                        End If
                    End If
                Next

            End If

        End If

    End Sub

    ''' <summary>
    ''' Runs up to five independent sections: hover cursor, row resize, field width resize, column
    ''' resize, field move and zone move or resize. Each preview first repaints the buffer through
    ''' DrawPicture to erase the last outline, then draws directly on the screen. Previews never
    ''' enter the buffer, so the next SaveNewSnapshot or paint removes them. Refused positions set
    ''' MoveError, which MouseUp checks.
    ''' </summary>
    Private Sub picCanvas_MouseMove(sender As Object, e As MouseEventArgs) Handles MyBase.MouseMove

        Dim X As Integer = e.X - AutoScrollPosition.X
        Dim Y As Integer = e.Y - AutoScrollPosition.Y
        Dim objCurrent As Rectangle

        objCurrent = New Rectangle
        Dim iHieghtPos As Integer = (Me.m_iRows + Me.m_arrSepBars.Count) * m_iGridSpacing
        Dim iWidthPos As Integer = (Me.m_iCols) * m_iGridSpacing

        ' With no drag in progress, only the cursor changes to hint at the border and right-edge
        ' handles.
        If m_eSizeMode = eSizeMode.eNoSize Then
            If m_objCurrentObject Is Nothing And m_objCurrentBar Is Nothing Then
                If Y >= iHieghtPos And Y <= iHieghtPos + 2 Then
                    Me.Cursor = Cursors.SizeNS
                Else
                    If X >= iWidthPos And X <= iWidthPos + 2 Then
                        Me.Cursor = Cursors.SizeWE
                    Else
                        Dim objReturn As ObjectClass = Nothing
                        For Each objItem As ObjectClass In Me.m_arrObjects
                            If objItem.Deleted = False Then
                                If Y >= (objItem.Row * m_iGridSpacing) And Y <= ((objItem.Row + objItem.Height) * m_iGridSpacing) Then
                                    If X >= ((objItem.Col + objItem.MaxWidth) * m_iGridSpacing) - 2 And X <= ((objItem.Col + objItem.MaxWidth) * m_iGridSpacing) + 2 Then
                                        objReturn = objItem
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                        If Not objReturn Is Nothing Then
                            Me.Cursor = Cursors.SizeWE
                        Else
                            Me.Cursor = Cursors.Default
                        End If
                    End If
                End If
            End If
        End If

        ' The row resize preview shows a blue line only at or below the lowest occupied row. A
        ' field counts Row + Height, a zone Row + Height + 1; the six default zones give row 6. At
        ' spacing 5, pointer y 20 (row 4) shows nothing and y 40 (row 8) draws a line.
        If m_eSizeMode = eSizeMode.eSizeBottom Then
            Dim objPicture As Graphics
            Dim X1 As Integer = e.X
            Dim Y1 As Integer = e.Y
            SnapToGrid(X1, Y1)

            SnapToGrid(X, Y)

            Dim lMaxRow As Integer = 0
            ' Y is already snapped, so this is a whole row number.
            Dim iCurrent As Integer = CInt(Y / Me.m_iGridSpacing)
            For Each objItem As ObjectClass In Me.m_arrObjects
                If objItem.Deleted = False Then
                    If objItem.Row + objItem.Height > lMaxRow Then
                        lMaxRow = objItem.Row + objItem.Height
                    End If
                End If
            Next
            For Each objBar As SepBars In Me.m_arrSepBars
                If objBar.Row + objBar.Height + 1 > lMaxRow Then
                    lMaxRow = objBar.Row + objBar.Height + 1
                End If
            Next

            ' The preview line is drawn only at or below the lowest object's or zone's bottom row,
            ' which matches the clamp in MouseUp. Both values here still include the header rows.
            If lMaxRow <= iCurrent Then
                ' Converted back to client coordinates for drawing on the screen.
                Y = (iCurrent * m_iGridSpacing) + Me.AutoScrollPosition.Y
                Try
                    objPicture = Me.CreateGraphics
                Catch ex As Exception
                    objPicture = Nothing
                End Try
                If objPicture Is Nothing = False Then
                    DrawPicture(objPicture)
                    objPicture.DrawLine(Me.m_objBluePen, 0, Y, iWidthPos, Y)
                    objPicture.Dispose()
                    objPicture = Nothing
                End If
            End If
        End If

        ' Width-resize preview. The new width is the pointer's column minus the field's column, at
        ' least one cell. Col 4, MaxWidth 8, pointer x 73 at spacing 5: CInt(14.6) = 15, so the
        ' adjustment is 3 and the outline is 11 cells (55 px) wide.
        If (m_objSizingObject IsNot Nothing) Then
            Dim mngColAdj As Integer
            Dim X1 As Integer
            Dim Y1 As Integer
            Dim iCurrent As Integer
            Dim iTempCurrent As Integer

            iTempCurrent = CInt(X / Me.m_iGridSpacing)
            iCurrent = CInt(Y / Me.m_iGridSpacing)

            mngColAdj = iTempCurrent - (m_objSizingObject.MouseDownCol + m_objSizingObject.MaxWidth)
            Dim mngRowAdj As Integer = (iCurrent - (m_objSizingObject.MouseDownRow + m_objSizingObject.Height))

            ' Measured from the column and row recorded at press, converted to client coordinates
            ' below.
            objCurrent.X = m_objSizingObject.MouseDownCol * Me.m_iGridSpacing
            objCurrent.Y = m_objSizingObject.MouseDownRow * Me.m_iGridSpacing
            objCurrent.Height = m_objSizingObject.Height * Me.m_iGridSpacing
            objCurrent.Width = ((m_objSizingObject.MaxWidth + mngColAdj)) * Me.m_iGridSpacing

            objCurrent.X = objCurrent.X + Me.AutoScrollPosition.X
            objCurrent.Y = objCurrent.Y + Me.AutoScrollPosition.Y

            If (objCurrent.Width < m_iGridSpacing) Then
                objCurrent.Width = m_iGridSpacing
            End If

            Dim objPictureBox As Graphics
            Try
                objPictureBox = Me.CreateGraphics()
            Catch ex As Exception
                objPictureBox = Nothing
            End Try

            If objPictureBox IsNot Nothing Then
                DrawPicture(objPictureBox)
                objPictureBox.DrawRectangle(m_objBluePen, objCurrent)
                objPictureBox.Dispose()
                objPictureBox = Nothing
            End If

        End If

        ' Column resize preview: a vertical line only at or right of the rightmost live field's
        ' edge. Zones take their width from Cols and do not limit it.
        If (m_eSizeMode = eSizeMode.eSizeLeft) Then

            Dim objPicture As Graphics
            Dim X1 As Integer = e.X
            Dim Y1 As Integer = e.Y
            SnapToGrid(X1, Y1)

            Dim lMaxCol As Integer = 0

            For Each objItem As ObjectClass In Me.m_arrObjects
                If objItem.Deleted = False Then
                    If objItem.Col + objItem.MaxWidth > lMaxCol Then
                        lMaxCol = objItem.Col + objItem.MaxWidth
                    End If
                End If
            Next

            ' X has not been snapped in this section, so CInt rounds the pointer to the nearest
            ' column.
            Dim iCurrent As Integer = CInt(X / Me.m_iGridSpacing)
            If lMaxCol <= iCurrent Then
                X = (iCurrent * m_iGridSpacing) + Me.AutoScrollPosition.X
                Try
                    objPicture = Me.CreateGraphics
                Catch ex As Exception
                    objPicture = Nothing
                End Try

                If objPicture Is Nothing = False Then
                    DrawPicture(objPicture)
                    objPicture.DrawLine(Me.m_objBluePen, X, 0, X, iHieghtPos)
                    objPicture.Dispose()
                    objPicture = Nothing
                End If
            End If
        End If

        If (m_objCurrentObject IsNot Nothing) Then
            Dim objPictureBox As Graphics
            Dim mngColAdj As Integer
            Dim mngRowAdj As Integer
            Dim X1 As Integer
            Dim Y1 As Integer
            Dim iCurrent As Integer
            Dim iTempCurrent As Integer

            ' X and Y are the pointer in content coordinates. An object corner that snaps left of
            ' or above the content origin marks the move as invalid.
            If CInt((X - m_objCurrentObject.ClickX) / m_iGridSpacing) >= 0 And CInt((Y - m_objCurrentObject.ClickY) / m_iGridSpacing) >= 0 Then
                ' The snapped top-left corner, not the pointer, decides the zone and the target
                ' cell. Spacing 5, ClickX 7, pointer x 58: 51 snaps to 50, which is column 10.
                m_objCurrentObject.MoveError = False
                X = X - m_objCurrentObject.ClickX
                Y = Y - m_objCurrentObject.ClickY
                SnapToGrid(X, Y)
                Dim objZone As SepBars = InZone(X, Y)
                Dim lNewZone As Integer
                Dim bOK As Boolean

                ' Outside every zone only an eAny field may be moved, and it then belongs to zone
                ' 0.
                If (objZone Is Nothing = True And m_objCurrentObject.LineType = eLineType.eAny) Then
                    bOK = True
                    lNewZone = 0
                End If

                ' The same acceptance rules as DragOver; a header band leaves bOK false.
                If (objZone Is Nothing = False) Then
                    If objZone.InHeader = False Then
                        lNewZone = objZone.ZoneNo
                        Select Case m_objCurrentObject.LineType
                            Case eLineType.eAny
                                bOK = True
                            Case eLineType.eItems
                                If objZone.LineType = m_objCurrentObject.LineType Then
                                    bOK = True
                                End If
                            Case eLineType.eHeadings
                                If objZone.LineType = m_objCurrentObject.LineType Then
                                    bOK = True
                                End If
                            Case eLineType.eTransactionInfo
                                If objZone.LineType = m_objCurrentObject.LineType Then
                                    bOK = True
                                End If
                            Case eLineType.eFooters
                                If objZone.LineType = m_objCurrentObject.LineType Then
                                    bOK = True
                                End If
                            Case eLineType.ePayMethods
                                If objZone.LineType = m_objCurrentObject.LineType Then
                                    bOK = True
                                End If
                            Case eLineType.eTaxLines
                                If objZone.LineType = m_objCurrentObject.LineType Then
                                    bOK = True
                                End If
                        End Select
                    End If
                End If

                ' Only the pending New* values and HasMoved change here; MouseUp copies them into
                ' Row, Col and Zone.
                If (bOK) Then
                    iCurrent = CInt(X / Me.m_iGridSpacing)
                    iTempCurrent = CInt(Y / Me.m_iGridSpacing)
                    ' MouseDownCol + (current - MouseDownCol) is just the current cell; the form
                    ' keeps it relative to the press position.
                    mngColAdj = iCurrent - m_objCurrentObject.MouseDownCol
                    mngRowAdj = iTempCurrent - m_objCurrentObject.MouseDownRow
                    m_objCurrentObject.NewCol = m_objCurrentObject.MouseDownCol + mngColAdj
                    m_objCurrentObject.NewRow = m_objCurrentObject.MouseDownRow + mngRowAdj
                    m_objCurrentObject.NewZone = lNewZone
                    m_objCurrentObject.HasMoved = True

                    objCurrent.X = m_objCurrentObject.NewCol * Me.m_iGridSpacing
                    objCurrent.Y = m_objCurrentObject.NewRow * Me.m_iGridSpacing
                    objCurrent.Height = m_objCurrentObject.Height * Me.m_iGridSpacing
                    objCurrent.Width = m_objCurrentObject.MaxWidth * Me.m_iGridSpacing

                    objCurrent.X = objCurrent.X + Me.AutoScrollPosition.X
                    objCurrent.Y = objCurrent.Y + Me.AutoScrollPosition.Y

                    Try
                        objPictureBox = Me.CreateGraphics
                    Catch ex As Exception
                        objPictureBox = Nothing
                    End Try
                    If objPictureBox Is Nothing = False Then
                        DrawPicture(objPictureBox)
                        objPictureBox.DrawRectangle(Me.m_objBluePen, objCurrent)
                        objPictureBox.Dispose()
                        objPictureBox = Nothing
                    End If
                    Me.Cursor = Cursors.Hand
                Else
                    ' A refused position is kept only as a flag; if the pointer is released while
                    ' it is set, the field stays where it was.
                    m_objCurrentObject.MoveError = True
                    Me.Cursor = Cursors.No
                End If
            Else
                ' Reached when the corner would snap to a negative column or row.
                m_objCurrentObject.MoveError = True
            End If
        End If

        ' Zone drag. The row adjustment is the pointer row minus MouseDownRow, and Row itself
        ' stays unchanged until release. Move example: Row 2 with pointer y 37 at spacing 5 gives
        ' CInt(7.4) = 7, an adjustment of 5 and a preview at row 7. The outline is tested against
        ' every other zone's rectangle, and the zone's own fields are previewed shifted by the
        ' same rows.
        If (m_objCurrentBar IsNot Nothing) Then
            m_objCurrentBar.MoveError = False
            ' A pointer at or above the content top refuses the drag outright.
            If Y > 0 Then
                Dim objPictureBox As Graphics
                Dim iCurrentRow As Integer = CInt(Y / Me.m_iGridSpacing)
                Dim mngRowAdj As Integer = (iCurrentRow - m_objCurrentBar.MouseDownRow)
                Try
                    objPictureBox = Me.CreateGraphics
                Catch ex As Exception
                    objPictureBox = Nothing
                End Try
                If objPictureBox IsNot Nothing Then
                    If m_objCurrentBar.SizeMode = SepBars.eSizeMode.eMoveZone Then
                        DrawPicture(objPictureBox)

                        objCurrent.X = 0
                        objCurrent.Y = ((m_objCurrentBar.Row + mngRowAdj) * Me.m_iGridSpacing) + Me.AutoScrollPosition.Y
                        objCurrent.Width = m_iCols * Me.m_iGridSpacing
                        objCurrent.Height = (m_objCurrentBar.Height * m_iGridSpacing) + Me.m_iGridSpacing
                        objPictureBox.DrawRectangle(Me.m_objBluePen, objCurrent)
                        Dim bError As Boolean
                        Dim objCurrentBar As SepBars
                        Dim objRect As Rectangle

                        objRect = New Rectangle

                        ' Any overlap with another zone's full rectangle refuses the position;
                        ' both rectangles use the same scroll offset, and X is 0 for both.
                        For Each obj As SepBars In m_arrSepBars
                            objCurrentBar = obj
                            If objCurrentBar.ZoneNo <> m_objCurrentBar.ZoneNo Then
                                objRect = objCurrentBar.GetRect(Me.m_iGridSpacing, Me.m_iCols)
                                objRect.Y = objRect.Y + Me.AutoScrollPosition.Y
                                If objCurrent.IntersectsWith(objRect) = True Then
                                    bError = True
                                    Exit For
                                End If
                            End If
                        Next

                        'check if bar moved below any other items
                        If m_objCurrentBar.Row + mngRowAdj + m_objCurrentBar.Height >= m_iRows + m_arrSepBars.Count Then
                            bError = True
                        End If
                        If bError Then
                            m_objCurrentBar.MoveError = True
                            Me.Cursor = Cursors.No
                        Else
                            Me.Cursor = Cursors.Hand
                        End If
                        ' Previews the zone's live fields at the rows they will take if released
                        ' here.
                        For Each objItem As ObjectClass In m_arrObjects
                            If objItem.Zone = m_objCurrentBar.ZoneNo Then
                                If objItem.Deleted = False Then
                                    objCurrent.X = (objItem.Col * Me.m_iGridSpacing) + Me.AutoScrollPosition.X
                                    objCurrent.Y = ((objItem.Row + mngRowAdj) * Me.m_iGridSpacing) + Me.AutoScrollPosition.Y
                                    objCurrent.Width = objItem.MaxWidth * Me.m_iGridSpacing
                                    objCurrent.Height = objItem.Height * Me.m_iGridSpacing
                                    objPictureBox.DrawRectangle(Me.m_objBluePen, objCurrent)
                                End If
                            End If
                        Next
                    End If

                    ' Resize: MouseDownRow is Row + Height, so Height + adjustment equals the
                    ' pointer row minus Row. Row 2, Height 3, pointer y 42 gives row 8, an
                    ' adjustment of 3 and a preview six rows (30 px) tall starting at y 10.
                    If m_objCurrentBar.SizeMode = SepBars.eSizeMode.eSizeZone Then
                        DrawPicture(objPictureBox)
                        objCurrent.X = 0
                        objCurrent.Y = (m_objCurrentBar.Row * (Me.m_iGridSpacing)) + Me.AutoScrollPosition.Y
                        objCurrent.Width = m_iCols * Me.m_iGridSpacing
                        objCurrent.Height = ((m_objCurrentBar.Height + mngRowAdj) * Me.m_iGridSpacing)

                        ' Height + adj is the pointer row minus Row. A value below 1 means the
                        ' pointer is on or above the zone's top row, and that is refused.
                        If m_objCurrentBar.Height + mngRowAdj >= 1 Then
                            Dim bError As Boolean
                            Dim objCurrentBar As SepBars
                            Dim objRect As Rectangle

                            objRect = New Rectangle

                            For Each obj As SepBars In m_arrSepBars
                                objCurrentBar = obj
                                If objCurrentBar.ZoneNo <> m_objCurrentBar.ZoneNo Then
                                    objRect = objCurrentBar.GetRect(Me.m_iGridSpacing, Me.m_iCols)
                                    objRect.Y = objRect.Y + Me.AutoScrollPosition.Y
                                    If objCurrent.IntersectsWith(objRect) = True Then
                                        bError = True
                                        Exit For
                                    End If
                                End If
                            Next

                            ' The zone's new bottom may not pass the grid's last row.
                            If m_objCurrentBar.Row + m_objCurrentBar.Height + mngRowAdj > (m_iRows) + (m_arrSepBars.Count) Then
                                bError = True
                            End If

                            If bError Then
                                Me.Cursor = Cursors.No
                                m_objCurrentBar.MoveError = True
                            Else
                                Me.Cursor = Cursors.SizeNS
                            End If
                            ' The red outline is drawn whether or not the size was accepted; the
                            ' cursor shows which.
                            objPictureBox.DrawRectangle(Me.m_objRedPen, objCurrent)
                        Else
                            Me.Cursor = Cursors.No
                            m_objCurrentBar.MoveError = True
                        End If
                    End If
                    objPictureBox.Dispose()
                    objPictureBox = Nothing
                End If
            Else
                m_objCurrentBar.MoveError = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Commits whichever drags MouseDown started, using the same rounding as the previews, then
    ''' clears all drag state. Each commit ends with SaveNewSnapshot, which also erases the preview.
    ''' </summary>
    Private Sub picCanvas_MouseUp(sender As Object, e As MouseEventArgs) Handles MyBase.MouseUp
        Me.Cursor = Cursors.Default
        Dim X As Integer = e.X - Me.AutoScrollPosition.X
        Dim Y As Integer = e.Y - Me.AutoScrollPosition.Y

        ' Rows excludes header rows, so the zone count is subtracted from both the pointer row and
        ' the lowest occupied row. Spacing 5 with 6 zones: pointer y 300 gives 60 - 6 = 54. A
        ' field at Row 20 with Height 1 gives a limit of 21 - 6 = 15, so pointer y 50 (4) yields
        ' Rows 15.
        If m_eSizeMode = eSizeMode.eSizeBottom Then
            Dim lMaxRow As Integer
            Dim X1 As Integer = e.X
            Dim Y1 As Integer = e.Y
            SnapToGrid(X, Y)

            Dim iCurrent As Integer = CInt((Y / Me.m_iGridSpacing) - Me.m_arrSepBars.Count)
            For Each objItem As ObjectClass In Me.m_arrObjects
                If objItem.Deleted = False Then
                    If objItem.Row + objItem.Height > lMaxRow Then
                        lMaxRow = objItem.Row + objItem.Height
                    End If
                End If
            Next
            ' The lowest object's or zone's bottom gets the same conversion, so Rows never cuts
            ' off an object or a zone.
            For Each objBar As SepBars In Me.m_arrSepBars
                If objBar.Row + objBar.Height + 1 > lMaxRow Then
                    lMaxRow = objBar.Row + objBar.Height + 1
                End If
            Next
            lMaxRow = lMaxRow - Me.m_arrSepBars.Count
            If lMaxRow <= iCurrent Then
                Me.Rows = iCurrent
            Else
                Me.Rows = lMaxRow
            End If
            SaveNewSnapshot()
        End If

        ' Cols becomes the pointer column, but never less than the rightmost live field's edge.
        If m_eSizeMode = eSizeMode.eSizeLeft Then
            Dim X1 As Integer = e.X
            Dim Y1 As Integer = e.Y
            SnapToGrid(X, Y)

            Dim iCurrent As Integer = CInt(X / Me.m_iGridSpacing)
            Dim lMaxCol As Integer
            For Each objItem As ObjectClass In Me.m_arrObjects
                If objItem.Deleted = False Then
                    If objItem.Col + objItem.MaxWidth > lMaxCol Then
                        lMaxCol = objItem.Col + objItem.MaxWidth
                    End If
                End If
            Next
            If lMaxCol <= iCurrent Then
                Me.Cols = iCurrent
            Else
                Me.Cols = lMaxCol
            End If
            SaveNewSnapshot()
        End If

        ' Applies the same width the preview showed: MaxWidth becomes the pointer's column minus
        ' Col, with a floor of one cell.
        If (m_objSizingObject IsNot Nothing) Then
            Dim mngColAdj, mngRowAdj As Integer
            Dim iCurrent, iTempCurrent As Integer

            If (m_objSizingObject.MoveError = False) Then
                SnapToGrid(X, Y)
                iCurrent = CInt(X / Me.m_iGridSpacing)
                iTempCurrent = CInt(Y / Me.m_iGridSpacing)
                mngColAdj = iCurrent - (m_objSizingObject.MouseDownCol + m_objSizingObject.MaxWidth)
                mngRowAdj = iTempCurrent - (m_objSizingObject.MouseDownRow + m_objSizingObject.Height)
                m_objSizingObject.MaxWidth = m_objSizingObject.MaxWidth + mngColAdj
                If (m_objSizingObject.MaxWidth < 1) Then
                    m_objSizingObject.MaxWidth = 1
                End If
            End If
            ' Redrawn even when nothing changed, to remove the preview outline.
            SaveNewSnapshot()

            m_objSizingObject = Nothing
        End If

        ' A refused last position or a plain click leaves the field in place; only an accepted
        ' move copies the pending cell and zone.
        If m_objCurrentObject IsNot Nothing Then
            If m_objCurrentObject.MoveError = False Then
                If m_objCurrentObject.HasMoved Then
                    m_objCurrentObject.Row = m_objCurrentObject.NewRow
                    m_objCurrentObject.Col = m_objCurrentObject.NewCol
                    m_objCurrentObject.Zone = m_objCurrentObject.NewZone
                End If
                m_objCurrentObject.HasMoved = False
            End If
            SaveNewSnapshot()
            m_objCurrentObject = Nothing
        End If

        ' iCurrentRow is the row delta from the press. A move shifts the bar and every live field
        ' with its ZoneNo by the same amount. Move example: Row 2, release at y 37 snaps to 35,
        ' row 7, delta 5, new Row 7.
        If m_objCurrentBar IsNot Nothing Then
            If m_objCurrentBar.MoveError = False Then
                Dim iCurrentRow As Integer

                SnapToGrid(X, Y)
                iCurrentRow = CInt(Y / Me.m_iGridSpacing) - m_objCurrentBar.MouseDownRow
                If m_objCurrentBar.SizeMode = SepBars.eSizeMode.eMoveZone Then
                    m_objCurrentBar.Row = m_objCurrentBar.Row + iCurrentRow
                    For Each objItem As ObjectClass In Me.m_arrObjects
                        If objItem.Deleted = False And objItem.Zone = m_objCurrentBar.ZoneNo Then
                            objItem.Row = objItem.Row + iCurrentRow
                        End If
                    Next

                End If
                ' The extra -1 is needed because the bottom edge lies one row below the last body
                ' row. Row 2, Height 3, release at y 45: row 9, delta 9 - 5 = 4, minus 1 gives
                ' Height 6, whose edge (2 + 6 + 1) * 5 = 45 matches the pointer and the preview.
                If m_objCurrentBar.SizeMode = SepBars.eSizeMode.eSizeZone Then
                    iCurrentRow = iCurrentRow - 1
                    m_objCurrentBar.Height = m_objCurrentBar.Height + iCurrentRow
                End If
            End If
            SaveNewSnapshot()
            m_objCurrentBar.SizeMode = SepBars.eSizeMode.eNone
            m_objCurrentBar = Nothing
        End If
        ' Cleared last so that the next MouseMove, with nothing else in progress, goes back to
        ' hover cursors.
        m_eSizeMode = eSizeMode.eNoSize

    End Sub

    ''' <summary>
    ''' Re-renders the buffer and copies it to the screen at once instead of waiting for a paint
    ''' message; this also wipes any preview drawn directly on the screen.
    ''' </summary>
    Public Sub SaveNewSnapshot()

        SaveSnapshot()
        Dim g As Graphics
        Try
            g = CreateGraphics
        Catch ex As Exception
            g = Nothing
        End Try
        If Not g Is Nothing Then
            DrawPicture(g)
            g.Dispose()
            g = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Rounds to the nearest grid line with CInt, which sends halves to the even multiple. At
    ''' spacing 10, 15 becomes 20 and 25 also becomes 20; at spacing 5, 12 becomes 10 and 13 becomes
    ''' 15.
    ''' </summary>
    Private Sub SnapToGrid(ByRef X As Integer, ByRef Y As Integer)

        X = m_iGridSpacing * CInt(X / m_iGridSpacing)
        Y = m_iGridSpacing * CInt(Y / m_iGridSpacing)

    End Sub
    ''' <summary>
    ''' Puts a black dot at every grid intersection, including the border row and column, then draws
    ''' 2 px lines along the right and bottom borders. The shared black pen is reset to width 1
    ''' afterwards, because field outlines and zone borders use it too.
    ''' </summary>
    Private Sub DrawGrid(bm As Bitmap)

        Dim X As Integer = 0
        Dim Y As Integer = 0
        Dim iHieghtPos As Integer = (Me.m_iRows + Me.m_arrSepBars.Count) * m_iGridSpacing
        Dim iWitdhPos As Integer = Me.m_iCols * m_iGridSpacing

        ' Both loops run up to and including the border, so with 47 columns and 53 total rows at
        ' spacing 5 there are 48 by 54 dots.
        For X = 0 To iWitdhPos Step m_iGridSpacing
            For Y = 0 To iHieghtPos Step m_iGridSpacing
                If X <= bm.Width And Y <= bm.Height Then
                    Try
                        bm.SetPixel(X, Y, Color.Black)
                    Catch ex As Exception

                    End Try
                End If
            Next
        Next
        bm.SetPixel(1, bm.Height - 1, Color.Black)
        bm.SetPixel(bm.Width - 1, 1, Color.Black)
        Me.m_objBlackPen.Width = 2
        Me.m_BufferGraphics.DrawLine(Me.m_objBlackPen, iWitdhPos, 0, iWitdhPos, iHieghtPos)
        Me.m_BufferGraphics.DrawLine(Me.m_objBlackPen, 0, iHieghtPos, iWitdhPos, iHieghtPos)
        Me.m_objBlackPen.Width = 1

    End Sub

    ''' <summary>
    ''' Painting only copies the buffer, so any change to the design must go through SaveSnapshot to
    ''' become visible.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

        MyBase.OnPaint(e)
        Me.DrawPicture(e.Graphics)


    End Sub

    ''' <summary>
    ''' Defaults: 5 px cells and 47 by 47 body rows and columns. There are six zones numbered 1 to 6
    ''' on rows 0 to 5, the first one locked. Each starts with Height 0, so it covers only its
    ''' header row and has no body in which a field could be dropped or moved until it is resized.
    ''' </summary>
    Public Sub New()

        Me.m_iGridSpacing = 5

        Me.m_arrObjects = New ArrayList
        Me.m_arrSepBars = New ArrayList
        Me.m_iCols = 47
        Me.m_iRows = 47
        Me.m_eSizeMode = eSizeMode.eNoSize

        Me.m_objBluePen = New Drawing.Pen(Color.Blue)
        Me.m_objBlackBrush = New Drawing.SolidBrush(Drawing.Color.Black)
        Me.m_objBlackPen = New Drawing.Pen(Drawing.Color.Black)
        Me.m_objRedPen = New Drawing.Pen(Drawing.Color.Red)
        Me.m_objLightGreyBrush = New Drawing.SolidBrush(Drawing.Color.LightGray)

        Me.InitializeComponent()

        Me.m_objBluePen.Width = 2
        Me.m_objRedPen.Width = 2

        Me.m_arrSepBars.Add(New SepBars(1, 0, "Header Text Lines", True, ReceiptDesign.eLineType.eHeadings))
        Me.m_arrSepBars.Add(New SepBars(2, 1, "Transaction Info Lines", False, ReceiptDesign.eLineType.eTransactionInfo))
        Me.m_arrSepBars.Add(New SepBars(3, 2, "Item Lines", False, ReceiptDesign.eLineType.eItems))
        Me.m_arrSepBars.Add(New SepBars(4, 3, "Tax Item Lines", False, ReceiptDesign.eLineType.eTaxLines))
        Me.m_arrSepBars.Add(New SepBars(5, 4, "Media Item Lines", False, ReceiptDesign.eLineType.ePayMethods))
        Me.m_arrSepBars.Add(New SepBars(6, 5, "Footer Text Lines", False, ReceiptDesign.eLineType.eFooters))

        ' First render, so OnPaint has a buffer to copy from the start.
        SaveSnapshot()

        Me.VerticalScroll.Enabled = True
        Me.HorizontalScroll.Enabled = True
        Me.HorizontalScroll.Visible = True
        Me.VerticalScroll.Visible = True

        ' Same scroll-extent formula as the GridSpacing, Cols and Rows setters.
        Dim iWidth As Integer = (m_iCols * m_iGridSpacing) + (m_iGridSpacing * 3) + 2
        Dim iHeight As Integer = ((m_iRows + m_arrSepBars.Count) * m_iGridSpacing) + (m_iGridSpacing * 3) + 2

        If ((Me.AutoScrollMinSize.Height = iHeight) = False Or (Me.AutoScrollMinSize.Width = iWidth) = False) Then
            Me.AutoScrollMinSize = New Size(iWidth, iHeight)
        End If

    End Sub

End Class
End Namespace
