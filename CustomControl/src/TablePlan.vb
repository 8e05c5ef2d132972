' A Windows Forms control that draws a plan of tables with seats on several levels, colours each
' table and seat from the status entries attached to it, and turns mouse, drag-and-drop and timer
' activity into events for the host. Tables live in m_CollTables keyed level & ":" & table number,
' and level headers live in m_CollHeaders keyed by level; only tables on m_iCurrentLevel are
' drawn, hit-tested or scaled. In normal mode OnPaint redraws the background and every table in
' the clip rectangle. In program mode it only copies a buffer built by SaveSnapshot, and drags and
' resizes are previewed straight onto a screen Graphics and committed on MouseUp. A worker thread
' started in the constructor toggles the flash state and raises OnTimer until Running is set
' False, and other threads repaint through the Safe* methods, which marshal onto the UI thread.
Imports System.Threading

Namespace CustomControl
Partial Public Class TablePlan
    Inherits Control
    ''' <summary>
    ''' Chooses which edge ChangeSize moves and in which direction; each step is one GridSpacing,
    ''' and the shrinking cases are refused once the size is down to one step.
    ''' </summary>
    Public Enum SizeOperation
        eTop_Up
        eTop_Down
        eBottom_Up
        eBottom_Down
        eLeft_Left
        eLeft_Right
        eRight_Left
        eRight_Right
    End Enum

    ''' <summary>
    ''' Shared by keyboard moves and mouse edits. ChangePosition treats Left, Right, Up and Down as
    ''' moving the whole table one grid step, but in the mouse handlers they mean resizing that
    ''' edge, eMoveDrag means moving the whole table and eMoveNone means a press with no edit.
    ''' </summary>
    Public Enum MoveOperation
        eMoveNone
        eMoveDrag
        eMoveLeft
        eMoveRight
        eMoveUp
        eMoveDown
    End Enum
    ''' <summary>
    ''' Chooses the one figure DrawDataBox prints under each table; eNONE prints nothing apart from
    ''' the disabled notice.
    ''' </summary>
    Public Enum eShowDataMode
        eNONE
        eTableOwner
        eTimeOpened
        eTimeLastOrdered
        eSubTotal
        eCovers
        eBillPrinted
        eCourseStatus
    End Enum
    ''' <summary>
    ''' eTablePlan hit-tests the tables in m_CollTables; eTableZoomed hit-tests the seat records in
    ''' m_CollZoomedItems instead.
    ''' </summary>
    Public Enum enumMode
        eTablePlan
        eTableZoomed
    End Enum

    ''' <summary>
    ''' Carries a table plus either dropped text (first constructor) or a status entry, a
    ''' status-request flag and a mode (second constructor); fields the chosen constructor doesn't
    ''' set stay Nothing, False or eTablePlan.
    ''' </summary>
    Class TablePlanEventArgs
        Inherits EventArgs
        Private m_objTable As TablePlanDetRec
        Private m_objBillInfo As cTablePlanStatusInfo
        Private m_bGetStatus As Boolean
        Private m_eMode As TablePlan.enumMode
        Private m_szData As String

        ''' <summary>
        ''' Never returns Nothing, so handlers can test Length directly.
        ''' </summary>
        Public ReadOnly Property DataString() As String
            Get
                If m_szData Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szData
                End If
            End Get
        End Property
        Public ReadOnly Property Table() As TablePlanDetRec
            Get
                Return m_objTable
            End Get
        End Property
        Public ReadOnly Property BillInfo() As cTablePlanStatusInfo
            Get
                Return m_objBillInfo
            End Get
        End Property
        ''' <summary>
        ''' True when the timer event asks the host to fetch fresh status; DoInactiveThread sets it
        ''' on every third tick.
        ''' </summary>
        Public ReadOnly Property GetStatus() As Boolean
            Get
                Return m_bGetStatus
            End Get
        End Property
        Public ReadOnly Property Mode() As TablePlan.enumMode
            Get
                Return m_eMode
            End Get
        End Property
        Public Sub New(ByVal objTable As TablePlanDetRec, ByVal szData As String)
            m_objTable = objTable
            m_szData = szData
        End Sub
        Public Sub New(ByVal objTable As TablePlanDetRec, ByVal objBillInfo As cTablePlanStatusInfo, ByVal bGetStatus As Boolean, ByVal eMode As TablePlan.enumMode)
            m_objTable = objTable
            m_objBillInfo = objBillInfo
            m_bGetStatus = bGetStatus
            m_eMode = eMode
        End Sub
    End Class
    ''' <summary>
    ''' The edit chosen on MouseDown, or found under the pointer in MouseMove, and applied in
    ''' MouseMove and MouseUp; MouseUp sets it back to eMoveNone after a commit.
    ''' </summary>
    Private m_MoveOperation As MoveOperation

    ''' <summary>
    ''' Raised on every left MouseDown, with a Nothing table when the press hits nothing.
    ''' </summary>
    Event TableSelected(ByVal sender As Object, ByVal e As TablePlanEventArgs)
    ''' <summary>
    ''' Raised on MouseUp after any press that hit a plan table, whether or not it was moved or
    ''' resized.
    ''' </summary>
    Event TableChanged(ByVal sender As Object, ByVal e As TablePlanEventArgs)
    Event TableDoubleClicked(ByVal sender As Object, ByVal e As TablePlanEventArgs)
    ''' <summary>
    ''' Raised with the table's single status entry, with Nothing when it has none, or with the
    ''' entry whose bill square was clicked on a highlighted table.
    ''' </summary>
    Event BillSelected(ByVal sender As Object, ByVal e As TablePlanEventArgs)
    ''' <summary>
    ''' Raised only when text is dropped strictly inside a table on the current level.
    ''' </summary>
    Event OnDropData(ByVal sender As Object, ByVal e As TablePlanEventArgs)
    ''' <summary>
    ''' Raised from the worker thread, not the UI thread, so handlers must marshal any control
    ''' access themselves.
    ''' </summary>
    Event OnTimer(ByVal sender As Object, ByVal e As TablePlanEventArgs)

    ''' <summary>
    ''' Used by the Safe* methods to call themselves again on the UI thread through Invoke.
    ''' </summary>
    Private Delegate Sub DelegateInvalidate()
    Private Delegate Sub DelegateInvalidateRect(ByVal r As Rectangle)
    Private Delegate Sub DelegateUpdate()

    ''' <summary>
    ''' Status colours read by DrawTable and GetSeatColour; the flash colour replaces a status
    ''' colour for inactive entries while m_bFlashOn is set.
    ''' </summary>
    Private m_objTableStatus_NotOpen As Color = Color.White
    Private m_objTableStatus_Stored As Color = Color.Green
    Private m_objTableStatus_StoredWithItems As Color = Color.Green
    Private m_objTableStatus_BillPrinted As Color = Color.Blue
    Private m_objTableStatus_InUse As Color = Color.Red
    Private m_objTableStatus_Flash As Color = Color.Yellow
    Private m_objTableStatus_Holding As Color = Color.Green
    Private m_iInactivityMain As Integer = 30
    Private m_iInactivityBill As Integer = 5
    ''' <summary>
    ''' Toggled by the worker thread on each pass, about every two seconds; tables drawn while it is
    ''' True show inactive bills in the flash colour.
    ''' </summary>
    Private m_bFlashOn As Boolean
    ''' <summary>
    ''' Only tables whose m_lLevelNo equals this value are drawn, hit-tested or scaled.
    ''' </summary>
    Private m_iCurrentLevel As Integer
    Private m_iMaxLevels As Integer
    Private m_bProgramMode As Boolean = False
    Private m_bShowTrackNameOnTablePlan As Boolean = False
    Private m_bShowTableNoOnTablePlan As Boolean = False
    Private m_eFontStyle As FontStyle
    Private m_szFontName As String
    Private m_iFontSize As Single
    ''' <summary>
    ''' Screen Graphics from CreateGraphics, used to preview edits outside the paint cycle; the
    ''' resize handler recreates it.
    ''' </summary>
    Private m_objGraphics As Graphics = Nothing
    Private m_InactiveThread As Thread
    ''' <summary>
    ''' Loop condition of the worker thread; that thread is a foreground thread, so the process
    ''' waits for it until this is False.
    ''' </summary>
    Private m_bRunning As Boolean = True
    Private m_bThreadEnabled As Boolean = False
    ''' <summary>
    ''' Serialises OnPaint; m_objLock separately guards the building of the snapshot.
    ''' </summary>
    Private m_objPaintLock As New Object
    ''' <summary>
    ''' Counts worker passes so that every third one asks for status.
    ''' </summary>
    Private m_lCount As Integer
    ''' <summary>
    ''' m_X1 and m_Y1 hold the pending position (or moved edge) during a mouse edit; MouseUp copies
    ''' them into the record.
    ''' </summary>
    Private m_X1 As Integer
    Private m_Y1 As Integer
    Private m_X2 As Integer
    Private m_Y2 As Integer
    ''' <summary>
    ''' Screen size stored with the current level's header; ScaleIt divides the control size by
    ''' these to get the scale.
    ''' </summary>
    Private m_PicX As Double
    Private m_PicY As Double
    ''' <summary>
    ''' Pointer position at MouseDown; MouseMove measures the drag distance from it.
    ''' </summary>
    Private m_lStartX As Integer
    Private m_lStartY As Integer
    ''' <summary>
    ''' Set when MouseDown hits something and cleared by MouseUp; while set, MouseMove previews an
    ''' edit instead of tracking hover.
    ''' </summary>
    Private m_Drawing As Boolean
    ''' <summary>
    ''' 1-based position of the hit item in m_CollTables or, in zoomed mode, m_CollZoomedItems; 0
    ''' means none, and MouseMove hover sets -1.
    ''' </summary>
    Private m_lCurrentIndex As Integer
    Private m_BeepDisabled As Boolean = False
    ''' <summary>
    ''' Pixel step for snapping, keyboard moves and the grid dots. It must stay above zero, since
    ''' SnapToGrid divides by it and SaveSnapshot steps its loops by it.
    ''' </summary>
    Private m_iGridSpacing As Integer = 10
    ''' <summary>
    ''' Side of the square each seat is drawn in; passed on to DrawTable as iSeatWidth.
    ''' </summary>
    Private m_iSeatSize As Integer = 10
    ''' <summary>
    ''' Program-mode snapshot holding the background, grid dots and current-level tables;
    ''' SaveSnapshot builds it and DrawPicture copies it out.
    ''' </summary>
    Private m_BufferBitmap As Bitmap
    Private m_BufferGraphics As Graphics
    Private m_bmpOffscreen As Bitmap = Nothing
    Const WM_HSCROLL As Integer = &H114
    Const WM_VSCROLL As Integer = &H115


    Private m_dScaleHeight As Double
    Private m_dScaleWidth As Double
    Public m_lDefaultSize As Integer = 3
    ''' <summary>
    ''' Shared by all instances, so it is loaded by the first constructor only.
    ''' </summary>
    Private Shared m_objCancelBMP As Bitmap = Nothing
    Private m_eMode As enumMode = enumMode.eTablePlan
    Private m_eShowDataMode As eShowDataMode = eShowDataMode.eNONE
    ''' <summary>
    ''' Headers are keyed CStr(level) and tables level &amp; ":" &amp; number, so level 2 table 15
    ''' is "2:15"; zoomed seats are added without keys and reached by position.
    ''' </summary>
    Private m_CollHeaders As New Collection
    Private m_CollTables As New Collection
    Private m_CollZoomedItems As New Collection
    Private m_objCurrentSelectedTable As TablePlanDetRec
    Private m_objCurrentHeader As cTablePlanHeadRec = Nothing
    Private m_objLock As New Object
    Private m_bMultiSelectMode As Boolean
    Private m_objLastSize As Size = New Size
    Private m_MouseEventsDisabled As Boolean = False
    Public Property MouseEventsDisabled() As Boolean
        Get
            Return m_MouseEventsDisabled
        End Get
        Set(ByVal value As Boolean)
            m_MouseEventsDisabled = value
        End Set
    End Property
    ''' <summary>
    ''' Turning multi-select off clears every highlight and repaints those tables.
    ''' </summary>
    Public Property MultiSelectMode() As Boolean
        Get
            Return m_bMultiSelectMode
        End Get
        Set(ByVal Value As Boolean)
            If m_bMultiSelectMode <> Value Then
                m_bMultiSelectMode = Value
                If Not m_bMultiSelectMode Then
                    unselectALL(True)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Only read by the worker thread; while False the thread keeps sleeping without toggling the
    ''' flash or raising OnTimer.
    ''' </summary>
    Public Property EnableTimer() As Boolean
        Get
            Return m_bThreadEnabled
        End Get
        Set(ByVal Value As Boolean)
            If m_bThreadEnabled <> Value Then
                m_bThreadEnabled = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Releases the drawing surfaces. SaveSnapshot and the resize handler rebuild the buffer and
    ''' screen Graphics when they find them Nothing, and dispose errors are ignored so each field is
    ''' still cleared.
    ''' </summary>
    Sub CleanMemory()
        If m_bmpOffscreen IsNot Nothing Then
            Try
                m_bmpOffscreen.Dispose()
            Catch exp As Exception
            End Try
            m_bmpOffscreen = Nothing
        End If

        If Not m_BufferBitmap Is Nothing Then
            Try
                m_BufferBitmap.Dispose()
            Catch exp As Exception
            End Try
            m_BufferBitmap = Nothing
        End If

        If Not m_objGraphics Is Nothing Then
            Try
                m_objGraphics.Dispose()
            Catch exp As Exception
            End Try
            m_objGraphics = Nothing
        End If
    End Sub
    Public Property BeepDisabled() As Boolean
        Get
            Return m_BeepDisabled
        End Get
        Set(ByVal Value As Boolean)
            If m_BeepDisabled <> Value Then
                m_BeepDisabled = Value
            End If
        End Set
    End Property
    Public Property ShowTrackNameOnTablePlan() As Boolean
        Get
            Return m_bShowTrackNameOnTablePlan
        End Get
        Set(ByVal Value As Boolean)
            m_bShowTrackNameOnTablePlan = Value
        End Set
    End Property
    Public Property ShowTableNoOnTablePlan() As Boolean
        Get
            Return m_bShowTableNoOnTablePlan
        End Get
        Set(ByVal Value As Boolean)
            m_bShowTableNoOnTablePlan = Value
        End Set
    End Property

    ''' <summary>
    ''' Fills a two-column combo with a first "&lt;&lt;NONE&gt;&gt;" row whose ItemData is Nothing,
    ''' then one row per table on every level in collection order, with the number in column 1 and
    ''' the caption in column 2.
    ''' </summary>
    Public Sub initCombo(ByRef objCombo As ComboBoxEx2)
        Dim objTable As TablePlanDetRec
        Dim objItem As ComboBoxExItem

        If m_CollTables Is Nothing = False Then
            objCombo.Items.Clear()
            objCombo.AddCol(1, 50)
            objCombo.AddCol(2, 230)

            objItem = New ComboBoxExItem
            objItem.Item(1) = "0"
            objItem.Item(2) = "<<NONE>>"
            objItem.ItemData = Nothing
            objCombo.Items.Add(objItem)

            For Each objTable In m_CollTables
                If Not objTable Is Nothing Then
                    objItem = New ComboBoxExItem
                    objItem.Item(1) = objTable.m_lTableNo
                    objItem.Item(2) = objTable.Caption
                    objItem.ItemData = objTable
                    objCombo.Items.Add(objItem)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Sets only the size; X2 and Y2 are left for the caller or the Table setter to recompute.
    ''' </summary>
    Public Sub setWidthHeight(ByVal objTable As TablePlanDetRec, ByVal iWidth As Integer, ByVal iHeight As Integer)
        objTable.m_lWidth = iWidth
        objTable.m_lHeight = iHeight
    End Sub
    ''' <summary>
    ''' In program mode the screen shows only the snapshot, so the snapshot is rebuilt and copied
    ''' out; otherwise invalidating the table's area is enough.
    ''' </summary>
    Public Sub RefreshTable(ByVal objTable As TablePlanDetRec)
        'Called By Setup
        If m_bProgramMode Then
            SaveNewSnapshot()
        Else
            If objTable Is Nothing = False Then
                SafeInvalidateRect(objTable.getRect)
            End If
        End If
    End Sub
    ''' <summary>
    ''' This setter and the ones below write a field only when the value differs, so repeated calls
    ''' with the same value change nothing.
    ''' </summary>
    Public Sub setResTableRef(ByVal objTable As TablePlanDetRec, ByVal szReservationRef As String)
        If objTable.ResTableRef <> szReservationRef Then
            objTable.ResTableRef = szReservationRef
        End If
    End Sub
    Public Sub setDeliveryCode(ByVal objTable As TablePlanDetRec, ByVal szDeliveryCode As String, ByVal szDeliveryLocation As String)
        If objTable.DeliveryCode <> szDeliveryCode Then
            objTable.DeliveryCode = szDeliveryCode
        End If
        If objTable.DeliveryLocation <> szDeliveryLocation Then
            objTable.DeliveryLocation = szDeliveryLocation
        End If
    End Sub
    Public Sub setCaption(ByVal objTable As TablePlanDetRec, ByVal szCaption As String)
        If objTable.Caption <> szCaption Then
            objTable.Caption = szCaption
        End If
    End Sub
    Public Sub setType(ByVal objTable As TablePlanDetRec, ByVal eType As TablePlanDetRec.TableType)
        If objTable.m_TblType <> eType Then
            objTable.m_TblType = eType
        End If
    End Sub
    Public Sub setAutoScale(ByVal objTable As TablePlanDetRec, ByVal bAutoScale As Boolean)
        If objTable.m_bAutoSizeTable <> bAutoScale Then
            objTable.m_bAutoSizeTable = bAutoScale
        End If
    End Sub
    ''' <summary>
    ''' A Nothing table is ignored; the counts feed DrawSeatsForRectangle and DrawSeatsForCircle.
    ''' </summary>
    Public Sub setSeats(ByVal objTable As TablePlanDetRec, ByVal iSeatsAccross As Integer, ByVal iSeatsDown As Integer)
        If objTable Is Nothing = False Then
            objTable.m_iSeatsAccross = iSeatsAccross
            objTable.m_iSeatsDown = iSeatsDown
        End If
    End Sub

    ReadOnly Property SeatSize() As Integer
        Get
            Return m_iSeatSize
        End Get
    End Property

    ''' <summary>
    ''' Moves one edge by one GridSpacing and changes width or height by the same step, then snaps
    ''' corners and size. With a grid of 10, eLeft_Left on X1 100 width 60 gives X1 90 width 70 and
    ''' leaves X2. The result is drawn over the current snapshot on the screen Graphics; the
    ''' snapshot itself is not rebuilt here.
    ''' </summary>
    Public Sub ChangeSize(ByVal eOpearation As SizeOperation, ByVal objTable As TablePlanDetRec)
        If objTable Is Nothing Then
            Return
        End If
        Select Case eOpearation
            Case SizeOperation.eLeft_Left
                objTable.m_X1 = objTable.m_X1 - GridSpacing
                objTable.m_lWidth = objTable.m_lWidth + GridSpacing
                ' SnapToGrid uses CInt, which rounds halves to even: with a grid of 10, 15 becomes
                ' 20 but 25 also becomes 20.
                SnapToGrid(objTable.m_X1, objTable.m_Y1)
                SnapToGrid(objTable.m_X2, objTable.m_Y2)
                SnapToGrid(objTable.m_lWidth, objTable.m_lHeight)
            Case SizeOperation.eLeft_Right
                ' Shrinking is refused once the width is one step or less, so these keys never
                ' take a table below one grid step; the other shrinking cases apply the same rule.
                If objTable.m_lWidth <= GridSpacing Then
                Else
                    objTable.m_X1 = objTable.m_X1 + GridSpacing
                    objTable.m_lWidth = objTable.m_lWidth - GridSpacing
                    SnapToGrid(objTable.m_X1, objTable.m_Y1)
                    SnapToGrid(objTable.m_X2, objTable.m_Y2)
                    SnapToGrid(objTable.m_lWidth, objTable.m_lHeight)
                End If
            Case SizeOperation.eRight_Left
                If objTable.m_lWidth <= GridSpacing Then
                Else
                    objTable.m_X2 = objTable.m_X2 - GridSpacing
                    objTable.m_lWidth = objTable.m_lWidth - GridSpacing
                    SnapToGrid(objTable.m_X1, objTable.m_Y1)
                    SnapToGrid(objTable.m_X2, objTable.m_Y2)
                    SnapToGrid(objTable.m_lWidth, objTable.m_lHeight)
                End If
            Case SizeOperation.eRight_Right
                objTable.m_X2 = objTable.m_X2 + GridSpacing
                objTable.m_lWidth = objTable.m_lWidth + GridSpacing
                SnapToGrid(objTable.m_X1, objTable.m_Y1)
                SnapToGrid(objTable.m_X2, objTable.m_Y2)
                SnapToGrid(objTable.m_lWidth, objTable.m_lHeight)
            Case SizeOperation.eTop_Up
                objTable.m_Y1 = objTable.m_Y1 - GridSpacing
                objTable.m_lHeight = objTable.m_lHeight + GridSpacing
                SnapToGrid(objTable.m_X1, objTable.m_Y1)
                SnapToGrid(objTable.m_X2, objTable.m_Y2)
                SnapToGrid(objTable.m_lWidth, objTable.m_lHeight)
            Case SizeOperation.eTop_Down
                If objTable.m_lHeight <= GridSpacing Then
                Else
                    objTable.m_Y1 = objTable.m_Y1 + GridSpacing
                    objTable.m_lHeight = objTable.m_lHeight - GridSpacing
                    SnapToGrid(objTable.m_X1, objTable.m_Y1)
                    SnapToGrid(objTable.m_X2, objTable.m_Y2)
                    SnapToGrid(objTable.m_lWidth, objTable.m_lHeight)
                End If
            Case SizeOperation.eBottom_Down
                objTable.m_Y2 = objTable.m_Y2 + GridSpacing
                objTable.m_lHeight = objTable.m_lHeight + GridSpacing
                SnapToGrid(objTable.m_X1, objTable.m_Y1)
                SnapToGrid(objTable.m_X2, objTable.m_Y2)
                SnapToGrid(objTable.m_lWidth, objTable.m_lHeight)
            Case SizeOperation.eBottom_Up
                If objTable.m_lHeight <= GridSpacing Then
                Else
                    objTable.m_Y2 = objTable.m_Y2 - GridSpacing
                    objTable.m_lHeight = objTable.m_lHeight - GridSpacing
                    SnapToGrid(objTable.m_X1, objTable.m_Y1)
                    SnapToGrid(objTable.m_X2, objTable.m_Y2)
                    SnapToGrid(objTable.m_lWidth, objTable.m_lHeight)
                End If
        End Select
        ' The snapshot is copied over the screen first so the table's old outline is covered
        ' before it is drawn at the new size.
        DrawPicture(m_objGraphics)
        Try
            DrawTable(objTable, m_objGraphics, objTable.m_X1, objTable.m_Y1, objTable.m_lWidth, objTable.m_lHeight, m_iSeatSize)
        Catch exp As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Moves the whole table one GridSpacing. Each move is allowed only while the leading edge is
    ''' still inside the control, so a table at Y1 0 can't go up and one whose X2 reaches Width
    ''' can't go right.
    ''' </summary>
    Public Sub ChangePosition(ByVal eOpearation As MoveOperation, ByVal objTable As TablePlanDetRec)
        If objTable Is Nothing Then
            Return
        End If

        Select Case eOpearation
            Case MoveOperation.eMoveUp
                ' With a grid of 10, Y1 10 moves to 0 and the next eMoveUp is refused.
                If objTable.m_Y1 > 0 Then
                    objTable.m_Y1 = objTable.m_Y1 - GridSpacing
                    objTable.m_Y2 = objTable.m_Y2 - GridSpacing
                    SnapToGrid(objTable.m_X1, objTable.m_Y1)
                    SnapToGrid(objTable.m_X2, objTable.m_Y2)
                    SnapToGrid(objTable.m_lWidth, objTable.m_lHeight)
                End If
            Case MoveOperation.eMoveDown
                If objTable.m_Y2 < Height Then
                    objTable.m_Y1 = objTable.m_Y1 + GridSpacing
                    objTable.m_Y2 = objTable.m_Y2 + GridSpacing
                    SnapToGrid(objTable.m_X1, objTable.m_Y1)
                    SnapToGrid(objTable.m_X2, objTable.m_Y2)
                    SnapToGrid(objTable.m_lWidth, objTable.m_lHeight)
                End If
            Case MoveOperation.eMoveLeft
                If objTable.m_X1 > 0 Then
                    objTable.m_X1 = objTable.m_X1 - GridSpacing
                    objTable.m_X2 = objTable.m_X2 - GridSpacing
                    SnapToGrid(objTable.m_X1, objTable.m_Y1)
                    SnapToGrid(objTable.m_X2, objTable.m_Y2)
                    SnapToGrid(objTable.m_lWidth, objTable.m_lHeight)
                End If
            Case MoveOperation.eMoveRight
                If objTable.m_X2 < Width Then
                    objTable.m_X1 = objTable.m_X1 + GridSpacing
                    objTable.m_X2 = objTable.m_X2 + GridSpacing
                    SnapToGrid(objTable.m_X1, objTable.m_Y1)
                    SnapToGrid(objTable.m_X2, objTable.m_Y2)
                    SnapToGrid(objTable.m_lWidth, objTable.m_lHeight)
                End If
        End Select
        DrawPicture(m_objGraphics)
        Try
            DrawTable(objTable, m_objGraphics, objTable.m_X1, objTable.m_Y1, objTable.m_lWidth, objTable.m_lHeight, m_iSeatSize)
        Catch exp As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Removes only from the current level: level 2 and number 15 give the key "2:15". In program
    ''' mode the snapshot is rebuilt but not copied to the screen; otherwise the table's old area is
    ''' invalidated.
    ''' </summary>
    Public Sub RemoveTable(ByVal lTableNo As Long)
        Dim szKey As String
        Dim objTable As TablePlanDetRec

        szKey = m_iCurrentLevel & ":" & lTableNo
        If m_CollTables Is Nothing Then
            Exit Sub
        End If
        If m_CollTables.Contains(szKey) Then
            objTable = m_CollTables(szKey)
            m_CollTables.Remove(szKey)
            If m_bProgramMode Then
                SaveSnapshot()
            End If
            If objTable Is Nothing = False Then
                SafeInvalidateRect(objTable.getRect)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Invoke is synchronous, so a worker thread waits until the UI thread has invalidated; an
    ''' exception from Invoke, such as when the control has no handle yet, is swallowed.
    ''' </summary>
    Public Sub SafeInvalidate()
        Dim dInvoke As DelegateInvalidate

        If InvokeRequired Then
            dInvoke = New DelegateInvalidate(AddressOf SafeInvalidate)
            Try
                Invoke(dInvoke)
            Catch exp As Exception
            End Try
        Else
            Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Forces any pending invalidated area to paint now, on the UI thread.
    ''' </summary>
    Public Sub SafeUpdate()
        Dim dInvoke As DelegateUpdate

        If InvokeRequired Then
            dInvoke = New DelegateUpdate(AddressOf SafeUpdate)
            Try
                Invoke(dInvoke)
            Catch exp As Exception
            End Try
        Else
            Try
                Update()
            Catch exp As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' The rectangle is boxed into the Invoke argument array and handed back to this method on the
    ''' UI thread.
    ''' </summary>
    Public Sub SafeInvalidateRect(ByVal r As Rectangle)
        Dim dInvoke As DelegateInvalidateRect

        If InvokeRequired Then
            dInvoke = New DelegateInvalidateRect(AddressOf SafeInvalidateRect)
            Try
                Invoke(dInvoke, New Object() {r})
            Catch exp As Exception
            End Try
        Else
            Invalidate(r)
        End If
    End Sub
    ''' <summary>
    ''' Raises OnTimer on the calling thread; the args carry no table or bill, only the
    ''' status-request flag.
    ''' </summary>
    Public Sub SafeRaiseTimerEvent(ByVal bGetStatus As Boolean)
        RaiseEvent OnTimer(Me, New TablePlanEventArgs(Nothing, Nothing, bGetStatus, enumMode.eTablePlan))
    End Sub
    ''' <summary>
    ''' Clears the transfer flag on tables of every level and repaints each one that had it set.
    ''' </summary>
    Public Sub RemoveTableTransfer()
        Dim objDetRec As TablePlanDetRec

        Try
            If m_CollTables Is Nothing Then Exit Sub
            For Each objDetRec In m_CollTables
                If objDetRec Is Nothing = False Then
                    If objDetRec.m_bInTransferMode Then
                        objDetRec.m_bInTransferMode = False
                        SafeInvalidateRect(objDetRec.getRect)
                    End If
                End If
            Next
        Catch exp As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Marks the first table with that number on the current level; a table already marked is left
    ''' alone and not repainted.
    ''' </summary>
    Public Sub SetTableTransfer(ByVal lTableNo As Long)
        Dim objDetRec As TablePlanDetRec

        If m_CollTables Is Nothing Then Exit Sub
        For Each objDetRec In m_CollTables
            If objDetRec Is Nothing = False Then
                If objDetRec.m_lLevelNo = m_iCurrentLevel Then
                    If objDetRec.m_lTableNo = lTableNo Then
                        If objDetRec.m_bInTransferMode Then
                            Exit Sub
                        End If
                        objDetRec.m_bInTransferMode = True
                        SafeInvalidateRect(objDetRec.getRect)
                        Exit Sub
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Copies every status entry of objFromTable onto table lTableNo on the current level, field by
    ''' field through AddInfo, then empties the source. The target's own entries are cleared first,
    ''' so the move replaces rather than merges, and the target is repainted after each entry.
    ''' </summary>
    Public Sub MoveTableStatus(ByVal lTableNo As Long, ByVal objFromTable As TablePlanDetRec)
        Dim objDetRec As TablePlanDetRec
        Dim bFound As Boolean
        Dim objInfo As cTablePlanStatusInfo

        If objFromTable Is Nothing Then Exit Sub
        If m_CollTables Is Nothing = False Then
            For Each objDetRec In m_CollTables
                If objDetRec Is Nothing = False Then
                    If objDetRec.m_lLevelNo = m_iCurrentLevel Then
                        If objDetRec.m_lTableNo = lTableNo Then
                            bFound = True
                            If objDetRec.StatusInfo Is Nothing = False Then
                                objDetRec.StatusInfo.Clear()
                                If objFromTable.StatusInfo Is Nothing = False Then
                                    For Each objInfo In objFromTable.StatusInfo
                                        If objInfo Is Nothing = False Then
                                            objDetRec.AddInfo(objInfo.m_bIsLocal, objInfo.FileName, objInfo.m_dSubTotal, objInfo.m_dtTimeBillPrinted, objInfo.m_dtTimeLastStored, objInfo.m_dtTimeOpened, objInfo.m_iOnEcr, objInfo.m_lBillNo, objInfo.m_lCovers, objInfo.m_lTableNo, objInfo.m_lClerkLastUsed, objInfo.m_lItemCount, objInfo.m_szSeatKeys, objInfo.m_szTrackDesc, objInfo.m_bIsEngineer, objInfo.m_bIsTraining, objInfo.m_iCourseStatus, objInfo.m_lCourseBreakColour, objInfo.ReservationTableRef, objInfo.TrackOwner, objInfo.CourseStatusDescription, objInfo.CurrencySymbol, objInfo.ResBookingRef, objInfo.ResCheckID)
                                            SafeInvalidateRect(objDetRec.getRect)
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If
        If bFound Then
            objFromTable.StatusInfo.Clear()
            SafeInvalidateRect(objFromTable.getRect)
        End If
    End Sub
#Region " Properties - Collections "
    ''' <summary>
    ''' Read by SnapToGrid, the keyboard moves, the mouse resize limits and the snapshot's grid
    ''' dots.
    ''' </summary>
    Public Property GridSpacing() As Integer
        Get
            Return m_iGridSpacing
        End Get
        Set(ByVal Value As Integer)
            m_iGridSpacing = Value
        End Set
    End Property
    ''' <summary>
    ''' A change repaints the whole control so every data box is redrawn.
    ''' </summary>
    Public Property ShowDataMode() As eShowDataMode
        Get
            Return m_eShowDataMode
        End Get
        Set(ByVal Value As eShowDataMode)
            If m_eShowDataMode <> Value Then
                m_eShowDataMode = Value
                SafeInvalidate()
            End If
        End Set
    End Property
    Public Property Mode() As enumMode
        Get
            Return m_eMode
        End Get
        Set(ByVal Value As enumMode)
            If Value <> m_eMode Then
                m_eMode = Value
                SafeInvalidate()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Any change rescales the current level's tables from their original coordinates and repaints.
    ''' </summary>
    Public Property ScaleHeight() As Double
        Get
            Return m_dScaleHeight
        End Get
        Set(ByVal Value As Double)
            If m_dScaleHeight <> Value Then
                m_dScaleHeight = Value
                ScaleIt()
                SafeInvalidate()
            End If
        End Set
    End Property
    Public Property ScaleWidth() As Double
        Get
            Return m_dScaleWidth
        End Get
        Set(ByVal Value As Double)
            If m_dScaleWidth <> Value Then
                m_dScaleWidth = Value
                ScaleIt()
                SafeInvalidate()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Switches painting to the snapshot and enables edge and drag edits, but doesn't rebuild the
    ''' snapshot itself. The worker thread ends its loop if it sees this True while enabled.
    ''' </summary>
    Public Property ProgramMode() As Boolean
        Get
            Return m_bProgramMode
        End Get
        Set(ByVal Value As Boolean)
            m_bProgramMode = Value
        End Set
    End Property
    ''' <summary>
    ''' Empty when the current level has no header or its entry is Nothing.
    ''' </summary>
    Public ReadOnly Property CurrentLevelName() As String
        Get
            If Not m_CollHeaders.Contains(CStr(m_iCurrentLevel)) Then
            Else
                Dim objHead As cTablePlanHeadRec
                objHead = m_CollHeaders(CStr(m_iCurrentLevel))
                If Not objHead Is Nothing Then
                    Return objHead.Description
                End If
            End If
            Return String.Empty
        End Get
    End Property
    ''' <summary>
    ''' The header's stored screen size becomes the reference for scaling. In program mode only the
    ''' snapshot is rebuilt, reaching the screen on the next paint; otherwise tables are rescaled
    ''' and the control repainted. With no header for the new level, the previous reference size and
    ''' header stay in use.
    ''' </summary>
    Public Property CurrentLevel() As Integer
        Get
            Return m_iCurrentLevel
        End Get
        Set(ByVal Value As Integer)
            Dim objHead As cTablePlanHeadRec = Nothing

            m_iCurrentLevel = Value
            If m_CollHeaders.Contains(CStr(m_iCurrentLevel)) = True Then
                objHead = m_CollHeaders(CStr(m_iCurrentLevel))
            End If
            If Not objHead Is Nothing Then
                m_PicX = objHead.m_ScreenWidth
                m_PicY = objHead.m_ScreenHeight
                m_objCurrentHeader = objHead
            End If
            If m_bProgramMode Then
                SaveSnapshot()
            Else
                ScaleIt()
                SafeInvalidate()
            End If
        End Set
    End Property
    Public Property Running() As Boolean
        Get
            Return m_bRunning
        End Get
        Set(ByVal Value As Boolean)
            m_bRunning = Value
        End Set
    End Property
    Private Delegate Sub DelegateRaiseTimerEvent(ByVal bGetStatus As Boolean)
    ''' <summary>
    ''' Runs on the worker thread. Each pass sleeps in two one-second steps, checking m_bRunning
    ''' before each, so it stops within about a second of Running being set False.
    ''' </summary>
    Private Sub DoInactiveThread()
        Dim bInDesign As Boolean = True
        ' DesignMode is read once when the thread starts; the flag holds True when not in design
        ' mode and never changes afterwards.
        bInDesign = Not Me.DesignMode
        Do While m_bRunning
            If bInDesign AndAlso m_bThreadEnabled Then
                ' Program mode ends the loop and with it the thread; nothing here starts the
                ' thread again.
                If m_bProgramMode Then Exit Do
                m_bFlashOn = Not m_bFlashOn
                Dim bEnabled As Boolean
                Try
                    ' Reading Enabled off the UI thread can throw; in that case the pass counts as
                    ' enabled.
                    bEnabled = Me.Enabled
                Catch ex As Exception
                    bEnabled = True
                End Try
                If bEnabled Then
                    m_lCount += 1
                    ' With passes of about two seconds, counts 1 and 2 raise OnTimer(False) and
                    ' count 3 raises OnTimer(True) and resets, so a status request goes out about
                    ' every six seconds.
                    If m_lCount > 2 Then
                        If m_bThreadEnabled Then SafeRaiseTimerEvent(True)
                        m_lCount = 0
                    Else
                        If m_bThreadEnabled Then SafeRaiseTimerEvent(False)
                    End If
                End If
            End If
            If m_bRunning Then Thread.Sleep(1000)
            If m_bRunning Then Thread.Sleep(1000)
        Loop
    End Sub
    ''' <summary>
    ''' A master table is one joined to itself; for it, every table joined to it, itself included,
    ''' is repainted. A linked or unjoined table repaints only its own area.
    ''' </summary>
    Private Sub UpdateLinkedTables(ByVal objTableRec As TablePlanDetRec)
        Dim objNextRec As TablePlanDetRec = Nothing

        If objTableRec.m_lJoinedToTableNo > 0 Then
            If objTableRec.m_lTableNo = objTableRec.m_lJoinedToTableNo Then
                'This is a master table
                If m_CollTables Is Nothing Then Exit Sub
                Dim l As Integer
                For l = 1 To m_CollTables.Count
                    Try
                        objNextRec = m_CollTables.Item(l)
                    Catch exp As Exception
                        objNextRec = Nothing
                    End Try
                    If objNextRec Is Nothing = False Then
                        If objNextRec.m_lJoinedToTableNo = objTableRec.m_lTableNo Then
                            SafeInvalidateRect(objNextRec.getRect)
                        End If
                    End If
                Next
            Else
                'This is a linked table
                SafeInvalidateRect(objTableRec.getRect)
            End If
        Else
            'This is a normal table
            SafeInvalidateRect(objTableRec.getRect)
        End If
    End Sub


    Public Property MaxLevels() As Integer
        Get
            Return m_iMaxLevels
        End Get
        Set(ByVal Value As Integer)
            m_iMaxLevels = Value
        End Set
    End Property
    Public Property InactivityMainTimeout() As Integer
        Get
            Return m_iInactivityMain
        End Get
        Set(ByVal Value As Integer)
            m_iInactivityMain = Value
        End Set
    End Property
    Public Property InactivityBillTimeout() As Integer
        Get
            Return m_iInactivityBill
        End Get
        Set(ByVal Value As Integer)
            m_iInactivityBill = Value
        End Set
    End Property

    Public Property Status_FlashColour() As Color
        Get
            Return m_objTableStatus_Flash
        End Get
        Set(ByVal Value As Color)
            If m_objTableStatus_Flash <> Value Then
                m_objTableStatus_Flash = Value
            End If
        End Set
    End Property
    Public Property Status_InUseColour() As Color
        Get
            Return m_objTableStatus_InUse
        End Get
        Set(ByVal Value As Color)
            If m_objTableStatus_InUse <> Value Then
                m_objTableStatus_InUse = Value
            End If
        End Set
    End Property
    Public Property Status_HoldingColour() As Color
        Get
            Return m_objTableStatus_Holding
        End Get
        Set(ByVal Value As Color)
            If m_objTableStatus_Holding <> Value Then
                m_objTableStatus_Holding = Value
            End If
        End Set
    End Property

    Public Property Status_BillPrintedColour() As Color
        Get
            Return m_objTableStatus_BillPrinted
        End Get
        Set(ByVal Value As Color)
            If m_objTableStatus_BillPrinted <> Value Then
                m_objTableStatus_BillPrinted = Value
            End If
        End Set
    End Property
    Public Property Status_NotOpenColour() As Color
        Get
            Return m_objTableStatus_NotOpen
        End Get
        Set(ByVal Value As Color)
            If m_objTableStatus_NotOpen <> Value Then
                m_objTableStatus_NotOpen = Value
            End If
        End Set
    End Property

    Public Property Status_StoredColour() As Color
        Get
            Return m_objTableStatus_Stored
        End Get
        Set(ByVal Value As Color)
            If m_objTableStatus_Stored <> Value Then
                m_objTableStatus_Stored = Value
            End If
        End Set
    End Property
    Public Property Status_StoredWithItemsColour() As Color
        Get
            Return m_objTableStatus_StoredWithItems
        End Get
        Set(ByVal Value As Color)
            If m_objTableStatus_StoredWithItems <> Value Then
                m_objTableStatus_StoredWithItems = Value
            End If
        End Set
    End Property
    ReadOnly Property Headers() As Microsoft.VisualBasic.Collection
        Get
            If m_CollHeaders Is Nothing Then
                m_CollHeaders = New Microsoft.VisualBasic.Collection
            End If
            Return m_CollHeaders
        End Get
    End Property
    ReadOnly Property Tables() As Microsoft.VisualBasic.Collection
        Get
            If m_CollTables Is Nothing Then
                m_CollTables = New Microsoft.VisualBasic.Collection
            End If
            Return m_CollTables
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Fills a rounded bar: two end circles whose diameter is the short side, and a rectangle
    ''' between their centres. A 60x20 rectangle at x 0 gets circles over 0-20 and 40-60 and a
    ''' middle fill over 10-50; a square becomes a single circle.
    ''' </summary>
    Private Sub FillPill(ByVal b As Brush, ByVal rect As Rectangle, ByVal e As Graphics)
        If rect.Width > rect.Height Then
            ' Anti-aliasing is used only for the curved ends; the straight middle is filled with
            ' default smoothing.
            e.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            e.FillEllipse(b, New Rectangle(rect.Left, rect.Top, rect.Height, rect.Height))
            e.FillEllipse(b, New Rectangle(rect.Left + rect.Width - rect.Height, rect.Top, rect.Height, rect.Height))
            e.SmoothingMode = Drawing2D.SmoothingMode.Default
            e.FillRectangle(b, New Rectangle(CInt(rect.Left + (rect.Height / 2)), rect.Top, rect.Width - rect.Height, rect.Height))
        ElseIf rect.Width < rect.Height Then
            e.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            e.FillEllipse(b, New Rectangle(rect.Left, rect.Top, rect.Width, rect.Width))
            e.FillEllipse(b, New Rectangle(rect.Left, rect.Top + rect.Height - rect.Width, rect.Width, rect.Width))
            e.SmoothingMode = Drawing2D.SmoothingMode.Default
            e.FillRectangle(b, New Rectangle(rect.Left, CInt(rect.Top + (rect.Width / 2)), rect.Width, rect.Height - rect.Width))
        ElseIf rect.Width = rect.Height Then
            e.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            e.FillEllipse(b, rect)
            e.SmoothingMode = Drawing2D.SmoothingMode.Default
        End If
    End Sub

    ''' <summary>
    ''' Finds the header below the current level, wrapping round to the highest. With levels 1, 2
    ''' and 4, current 4 gives 2; with current 1 the downward scan ends just after finding it, and
    ''' the wrap pass returns 4.
    ''' </summary>
    Public Function PrevHeader() As cTablePlanHeadRec
        Dim l As Integer, szCurrent As String, bFound As Boolean, objHead As cTablePlanHeadRec = Nothing, lMinHead As Integer = -1, lMaxHead As Integer = -1

        szCurrent = CurrentLevel
        bFound = False
        If m_CollHeaders Is Nothing Then Return Nothing
        ' This pass takes items by position, so every entry must be a header; it finds the lowest
        ' and highest level numbers.
        For l = 1 To m_CollHeaders.Count
            objHead = m_CollHeaders(l)
            If lMinHead = -1 Then
                lMinHead = objHead.m_Level
            End If
            If lMaxHead = -1 Then
                lMaxHead = objHead.m_Level
            End If
            'lMinhead is lowest number 
            If objHead.m_Level < lMinHead Then
                lMinHead = objHead.m_Level
            End If
            'lmaxhead is largest number
            If objHead.m_Level > lMaxHead Then
                lMaxHead = objHead.m_Level
            End If

        Next
        ' When any level is 0 or less the scans are skipped, and the result is the header last
        ' seen by the pass above; with no headers it is Nothing.
        If lMaxHead > 0 And lMinHead > 0 Then
            'Try and get previous header
            For l = lMaxHead To lMinHead Step -1
                szCurrent = CStr(l)
                If m_CollHeaders.Contains(szCurrent) = True Then
                    objHead = m_CollHeaders(szCurrent)
                    If objHead Is Nothing = False Then
                        If bFound = True Then
                            Return objHead
                        End If
                        If objHead.m_Level = CurrentLevel Then
                            bFound = True
                        End If
                    End If
                End If
            Next
            'Try and get last header
            For l = lMaxHead To lMinHead Step -1
                szCurrent = CStr(l)
                If m_CollHeaders.Contains(szCurrent) = True Then
                    objHead = m_CollHeaders(szCurrent)
                    Exit For
                End If
            Next
        End If
        Return objHead
    End Function
    ''' <summary>
    ''' Mirror of PrevHeader, scanning upward and wrapping to the lowest level: with levels 1, 2 and
    ''' 4, current 2 gives 4, and current 4 wraps to 1.
    ''' </summary>
    Public Function NextHeader() As cTablePlanHeadRec
        Dim l As Integer, szCurrent As String, bFound As Boolean, objHead As cTablePlanHeadRec = Nothing, lMinHead As Integer = -1, lMaxHead As Integer = -1

        szCurrent = CurrentLevel
        bFound = False
        If m_CollHeaders Is Nothing Then Return Nothing
        For l = 1 To m_CollHeaders.Count
            objHead = m_CollHeaders(l)
            If lMinHead = -1 Then
                lMinHead = objHead.m_Level
            End If
            If lMaxHead = -1 Then
                lMaxHead = objHead.m_Level
            End If
            'lMinhead is lowest number 
            If objHead.m_Level < lMinHead Then
                lMinHead = objHead.m_Level
            End If
            'lmaxhead is largest number
            If objHead.m_Level > lMaxHead Then
                lMaxHead = objHead.m_Level
            End If

        Next
        If lMaxHead > 0 And lMinHead > 0 Then
            'Try and get next header
            For l = lMinHead To lMaxHead
                szCurrent = CStr(l)
                If m_CollHeaders.Contains(szCurrent) = True Then
                    objHead = m_CollHeaders(szCurrent)
                    If objHead Is Nothing = False Then
                        If bFound = True Then
                            Return objHead
                        End If
                        If objHead.m_Level = CurrentLevel Then
                            bFound = True
                        End If
                    End If
                End If
            Next
            'Try and get first header
            For l = lMinHead To lMaxHead
                szCurrent = CStr(l)
                If m_CollHeaders.Contains(szCurrent) = True Then
                    objHead = m_CollHeaders(szCurrent)
                    Exit For
                End If
            Next
        End If
        Return objHead
    End Function
    ''' <summary>
    ''' One header per level, keyed CStr(level). An existing header is updated in place rather than
    ''' replaced. The background image is looked for in the folder Images/TablePlan under
    ''' szAppPath.
    ''' </summary>
    Public Function AddHeader(ByVal szAppPath As String, ByVal iLevel As Integer, ByVal iScreenHeight As Integer, ByVal iScreenWidth As Integer, ByVal szBackImage As String, ByVal szDescription As String, ByVal bIgnoreTableReservations As Boolean) As cTablePlanHeadRec
        Dim szKey As String, objHead As cTablePlanHeadRec
        szKey = CStr(iLevel)
        If m_CollHeaders.Contains(szKey) = True Then
            objHead = m_CollHeaders(szKey)
        Else
            objHead = New cTablePlanHeadRec
            m_CollHeaders.Add(objHead, szKey)
        End If
        objHead.m_Level = iLevel
        objHead.m_ScreenHeight = iScreenHeight
        objHead.m_ScreenWidth = iScreenWidth
        objHead.BackImage = szBackImage
        objHead.Description = szDescription
        objHead.m_bIgnoreTableReservations = bIgnoreTableReservations
        ' InitImage receives the folder with a trailing separator, such as
        ' appPath\Images\TablePlan\ on Windows.
        objHead.InitImage(IO.Path.Combine(szAppPath, "Images", "TablePlan") & IO.Path.DirectorySeparatorChar)
        Return objHead
    End Function
    ''' <summary>
    ''' Default property, so plan(3) returns the level 3 header, or Nothing when there is none.
    ''' </summary>
    Default ReadOnly Property Header(ByVal llevel As Integer) As cTablePlanHeadRec
        Get
            Dim szKey As String, objHead As cTablePlanHeadRec

            szKey = CStr(llevel)
            If m_CollHeaders.Contains(szKey) = True Then
                objHead = m_CollHeaders(szKey)
            Else
                objHead = Nothing
            End If
            Return objHead
        End Get
    End Property
    ''' <summary>
    ''' Rebuilds the program-mode buffer without showing it; SaveNewSnapshot adds the copy to the
    ''' screen. A zero-size client leaves the old buffer untouched. The buffer is only allocated
    ''' when Nothing, so a size change needs it disposed first, as the resize handler does.
    ''' </summary>
    Sub SaveSnapshot()
        Dim objTable As TablePlanDetRec
        Dim ObjHead As cTablePlanHeadRec
        Dim lX As Integer
        Dim lY As Integer

        'This gets background and data
        If Me.ClientRectangle.Width <= 0 Or Me.ClientRectangle.Height <= 0 Then Exit Sub
        ' Keeps two builds of the buffer from overlapping; painting uses m_objPaintLock, not this
        ' lock.
        SyncLock m_objLock
            Try
                If m_BufferBitmap Is Nothing Then
                    Try
                        m_BufferBitmap = New Bitmap(ClientRectangle.Width, ClientRectangle.Height)
                    Catch exp As Exception
                        m_BufferBitmap = Nothing
                    End Try
                    ' A new bitmap makes the old buffer Graphics stale, so that Graphics is
                    ' disposed here and rebuilt below for the new bitmap.
                    If m_BufferGraphics IsNot Nothing Then
                        Try
                            m_BufferGraphics.Dispose()
                        Catch exp As Exception
                        End Try
                        m_BufferGraphics = Nothing
                    End If
                End If
                If m_BufferBitmap Is Nothing = False Then
                    If m_BufferGraphics Is Nothing Then
                        Try
                            m_BufferGraphics = Graphics.FromImage(m_BufferBitmap)
                        Catch exp As Exception
                            m_BufferGraphics = Nothing
                        End Try
                    End If
                    If m_BufferGraphics Is Nothing = False Then
                        'Fill the rectangle with the image
                        ObjHead = Nothing
                        If m_CollHeaders.Contains(CStr(m_iCurrentLevel)) = True Then
                            ObjHead = m_CollHeaders(CStr(m_iCurrentLevel))
                        End If
                        If Not ObjHead Is Nothing Then
                            If Not ObjHead.Image Is Nothing Then
                                modColorFunctions.DrawImage(ObjHead.Image, ClientRectangle, m_BufferGraphics, True)
                            Else
                                m_BufferGraphics.Clear(BackColor)
                            End If
                        Else
                            m_BufferGraphics.Clear(BackColor)
                        End If

                        'Draw guidelines on bitmap
                        For lY = 0 To m_BufferBitmap.Height - 1 Step Me.GridSpacing
                            For lX = 0 To m_BufferBitmap.Width - 1 Step Me.GridSpacing
                                Try
                                    m_BufferBitmap.SetPixel(lX, lY, Color.Black)
                                Catch exp As Exception
                                End Try
                            Next
                        Next
                        'Draw data into bitmap
                        Try
                            If m_CollTables Is Nothing = False Then
                                For Each objTable In m_CollTables
                                    If objTable Is Nothing = False Then
                                        If objTable.m_lLevelNo = m_iCurrentLevel Then
                                            ' Tables are drawn at their live coordinates, so the
                                            ' snapshot shows the plan as it is at the moment it is
                                            ' taken.
                                            DrawTable(objTable, m_BufferGraphics, objTable.m_X1, objTable.m_Y1, objTable.m_lWidth, objTable.m_lHeight, m_iSeatSize)
                                        End If
                                    End If
                                Next
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If

            Catch ex As Exception
                ' Any failure leaves the buffer as far as it got.
                Exit Sub
            End Try
        End SyncLock
    End Sub
    Private Sub DrawPicture(ByVal gr As Graphics)
        'Fast routine to draw from one graphics to another
        'This will be paint/invalidate, so no point in updating changes
        'with graphics during this event - only draws from current graphics to target graphics
        If m_BufferBitmap Is Nothing = False Then
            modColorFunctions.DrawImage(gr, m_BufferBitmap)
        End If
    End Sub
    ''' <summary>
    ''' Adds to arrTables every table on any level that is joined to objRec, except objRec's own
    ''' number, keyed by table number; a number already present keeps the first record added.
    ''' </summary>
    Sub GetJoinedTables(ByVal objRec As TablePlanDetRec, ByRef arrTables As Hashtable)
        Dim objTable As TablePlanDetRec

        If m_CollTables Is Nothing = False Then
            Try
                For Each objTable In m_CollTables
                    If objTable Is Nothing = False Then
                        If objTable.m_lJoinedToTableNo = objRec.m_lTableNo Then
                            If objTable.m_lTableNo <> objRec.m_lTableNo Then
                                If arrTables.ContainsKey(objTable.m_lTableNo) = False Then
                                    arrTables.Add(objTable.m_lTableNo, objTable)
                                End If
                            End If
                        End If
                    End If
                Next
            Catch exp As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Returns the highlighted tables of every level in collection order; lLowest receives the
    ''' smallest table number among them and keeps its passed value when none is highlighted.
    ''' </summary>
    Function GetHilightedTables(ByRef lLowest As Long) As ArrayList
        Dim objArr As New ArrayList, objTable As TablePlanDetRec, lLow As Long

        lLow = Long.MaxValue
        If m_CollTables Is Nothing = False Then
            Try
                For Each objTable In m_CollTables
                    If objTable Is Nothing = False Then
                        If objTable.m_bHiLight Then
                            If objTable.m_lTableNo < lLow Then
                                lLow = objTable.m_lTableNo
                            End If
                            objArr.Add(objTable)
                        End If
                    End If
                Next
            Catch exp As Exception
            End Try
        End If
        If objArr.Count > 0 Then
            lLowest = lLow
        End If
        Return objArr
    End Function
    ''' <summary>
    ''' Clears every highlight and then highlights each table with that number on any level; the
    ''' last one found becomes the selection. Nothing is repainted, so the caller must invalidate.
    ''' </summary>
    Sub SelectedTableNo(ByVal lTableNo As Long)
        Dim objTable As TablePlanDetRec

        If m_CollTables Is Nothing = False Then
            Try
                For Each objTable In m_CollTables
                    If objTable Is Nothing = False Then
                        If objTable.m_bHiLight = True Then
                            objTable.m_bHiLight = False
                        End If
                        If objTable.m_lTableNo = lTableNo Then
                            objTable.m_bHiLight = True
                            m_objCurrentSelectedTable = objTable
                        End If
                    End If
                Next
            Catch exp As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Returns True when at least one table was highlighted; MouseDown uses this to decide whether
    ''' the program-mode snapshot needs rebuilding.
    ''' </summary>
    Function unselectALL(ByVal bInvalidate As Boolean) As Boolean
        Dim objTable As TablePlanDetRec, bFound As Boolean

        If m_CollTables Is Nothing = False Then
            Try
                For Each objTable In m_CollTables
                    If objTable Is Nothing = False Then
                        If objTable.m_bHiLight = True Then
                            bFound = True
                            objTable.m_bHiLight = False
                            If bInvalidate Then SafeInvalidateRect(objTable.getRect)
                        End If
                    End If
                Next
            Catch exp As Exception
            End Try
        End If
        m_objCurrentSelectedTable = Nothing
        Return bFound
    End Function
    ''' <summary>
    ''' One list row per status entry with the requested status, so a table with several bills can
    ''' appear several times. Tables with no entries appear only for eAvailable, with a new status
    ''' entry built from the table. Seat records are skipped. Any exception returns an empty list
    ''' rather than a partial one.
    ''' </summary>
    Public Function ReturnList(ByVal eType As TablePlanDetRec.TableStatus) As ArrayList
        Dim objTable As TablePlanDetRec
        Dim objList As New ArrayList
        Dim objItem As RoundedListview.RoundedListViewItem
        Dim objInfo As cTablePlanStatusInfo

        If Not m_CollTables Is Nothing Then
            Try
                For Each objTable In m_CollTables
                    If Not objTable Is Nothing Then
                        If objTable.m_bIsSeat = False Then
                            If Not objTable.StatusInfo Is Nothing Then
                                If objTable.StatusInfo.Count > 0 Then
                                    For Each objInfo In objTable.StatusInfo
                                        If objInfo.m_eBillStatus = eType Then
                                            objItem = New RoundedListview.RoundedListViewItem
                                            ' Columns are level, table number and caption;
                                            ' ItemData holds the status entry so the caller can
                                            ' reach the bill.
                                            objItem.Item(1, 1) = objTable.m_lLevelNo
                                            objItem.Item(2, 1) = objTable.m_lTableNo
                                            objItem.Item(3, 1) = objTable.Caption
                                            objItem.ItemData = objInfo
                                            objList.Add(objItem)
                                        End If
                                    Next
                                Else
                                    If eType = TablePlanDetRec.TableStatus.eAvailable Then
                                        objItem = New RoundedListview.RoundedListViewItem
                                        objItem.Item(1, 1) = objTable.m_lLevelNo
                                        objItem.Item(2, 1) = objTable.m_lTableNo
                                        objItem.Item(3, 1) = objTable.Caption
                                        objInfo = New cTablePlanStatusInfo
                                        objInfo.m_eBillStatus = eType
                                        objInfo.m_lTableNo = objTable.m_lTableNo
                                        objInfo.ReservationTableRef = objTable.ResTableRef
                                        objInfo.m_szTrackDesc = objTable.Caption
                                        objItem.ItemData = objInfo
                                        objList.Add(objItem)
                                    End If
                                End If
                            Else
                                If eType = TablePlanDetRec.TableStatus.eAvailable Then
                                    objItem = New RoundedListview.RoundedListViewItem
                                    objItem.Item(1, 1) = objTable.m_lLevelNo
                                    objItem.Item(2, 1) = objTable.m_lTableNo
                                    objItem.Item(3, 1) = objTable.Caption
                                    objInfo = New cTablePlanStatusInfo
                                    objInfo.m_eBillStatus = eType
                                    objInfo.m_lTableNo = objTable.m_lTableNo
                                    objInfo.ReservationTableRef = objTable.ResTableRef
                                    objInfo.m_szTrackDesc = objTable.Caption
                                    objItem.ItemData = objInfo
                                    objList.Add(objItem)
                                End If
                            End If
                        End If
                    End If
                Next
            Catch exp As Exception
                objList.Clear()
            End Try
        End If
        Return objList
    End Function
    ''' <summary>
    ''' Each header's image is released before the collection is emptied.
    ''' </summary>
    Sub ClearHeaders()
        Dim objHead As cTablePlanHeadRec
        If Not m_CollHeaders Is Nothing Then
            For Each objHead In m_CollHeaders
                objHead.ClearImage()
            Next
            m_CollHeaders.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Highest table number across all levels, and 0 when there are no tables.
    ''' </summary>
    ReadOnly Property MaxTableNo() As Long
        Get
            Dim objTable As TablePlanDetRec, lReturn As Long

            lReturn = 0
            If m_CollTables Is Nothing = False Then
                For Each objTable In m_CollTables
                    If objTable Is Nothing = False Then
                        If objTable.m_lTableNo > lReturn Then lReturn = objTable.m_lTableNo
                    End If
                Next
            End If
            Return lReturn
        End Get
    End Property

    ''' <summary>
    ''' Getter and setter both use the key level &amp; ":" &amp; number. Setting replaces any record
    ''' under that key, recomputes X2 and Y2 from position and size, and stores the results as the
    ''' originals that ScaleIt scales from: X1 100 with width 50 gives X2 150, and a later scale of
    ''' 1.5 yields X1 150, X2 225, width 75.
    ''' </summary>
    Property Table(ByVal llevel As Integer, ByVal lTableNo As Long, ByVal iJoinedToTable As Integer) As TablePlanDetRec
        Get
            Dim szKey As String, objTable As TablePlanDetRec

            szKey = CStr(llevel) & ":" & CStr(lTableNo)
            If Not m_CollTables Is Nothing Then
                If m_CollTables.Contains(szKey) Then
                    objTable = m_CollTables(szKey)
                Else
                    objTable = Nothing
                End If
            Else
                objTable = Nothing
            End If
            Return objTable
        End Get
        Set(ByVal value As TablePlanDetRec)
            Dim szKey As String
            szKey = CStr(llevel) & ":" & CStr(lTableNo)
            If Not m_CollTables Is Nothing Then
                Try
                    ' A failed removal or add is ignored, so a bad key leaves the collection as it
                    ' was.
                    If m_CollTables.Contains(szKey) Then m_CollTables.Remove(szKey)
                Catch ex As Exception
                End Try
                value.m_X2 = value.m_lWidth + value.m_X1
                value.m_Y2 = value.m_lHeight + value.m_Y1
                value.m_OriginalX2 = value.m_X2
                value.m_OriginalY2 = value.m_Y2
                value.m_OriginalX1 = value.m_X1
                value.m_OriginalY1 = value.m_Y1
                Try
                    m_CollTables.Add(value, szKey)
                Catch ex As Exception
                End Try
            End If
        End Set
    End Property
    Public Sub ClearAllStatus()
        Dim objTable As TablePlanDetRec
        Try
            If m_CollTables Is Nothing = False Then
                For Each objTable In m_CollTables
                    If objTable Is Nothing = False Then
                        objTable.ClearStatus()
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Clears the tables and then the headers, releasing the header images.
    ''' </summary>
    Sub ClearTables()
        If m_CollTables Is Nothing = False Then
            Try
                m_CollTables.Clear()
            Catch exp As Exception
            End Try
        End If
        ClearHeaders()
    End Sub

    ''' <summary>
    ''' e.X and e.Y arrive in screen coordinates and are converted to client ones. The first table
    ''' on the current level whose interior strictly contains the point gets the data; a drop on an
    ''' edge or outside every table is ignored.
    ''' </summary>
    Private Sub TablePlan_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        Dim lX, lY As Integer, objPoint As Point, objRect As Rectangle, objTable As TablePlanDetRec

        lX = e.X
        lY = e.Y
        If e.Data.GetDataPresent(DataFormats.Text, True) Then
            objPoint = PointToClient(New Point(e.X, e.Y))
            lX = objPoint.X
            lY = objPoint.Y
            'Are we over a table on this level
            objRect = New Rectangle
            If m_CollTables Is Nothing = False Then
                For Each objTable In m_CollTables
                    If Not objTable Is Nothing Then
                        If objTable.m_lLevelNo = m_iCurrentLevel Then
                            objRect.X = objTable.m_X1
                            objRect.Y = objTable.m_Y1
                            objRect.Width = objTable.m_lWidth
                            objRect.Height = objTable.m_lHeight
                            If lX > objRect.X And lX < (objRect.X + objRect.Width) And lY > objRect.Y And lY < (objRect.Y + objRect.Height) Then
                                'Yes
                                Thread.Sleep(0)
                                ' The dropped text is handed to the host through DataString.
                                Dim s As String = e.Data.GetData(DataFormats.Text).ToString
                                RaiseEvent OnDropData(sender, New TablePlanEventArgs(objTable, s))
                                Return
                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Shows Copy only over a table on the current level, using the same test DragDrop applies;
    ''' data that isn't text leaves the effect unchanged.
    ''' </summary>
    Private Sub KeyboardControl_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver
        If e.Data.GetDataPresent(DataFormats.Text, True) Then
            Dim lX, lY As Integer, objPoint As Point, bOverTable As Boolean
            Dim objTable As TablePlanDetRec
            Dim objRect As Rectangle

            lX = e.X
            lY = e.Y
            objPoint = PointToClient(New Point(e.X, e.Y))
            lX = objPoint.X
            lY = objPoint.Y
            'Test to see if we are over a table in any level
            bOverTable = False
            'Are we over a table
            objRect = New Rectangle
            If m_CollTables Is Nothing = False Then
                For Each objTable In m_CollTables
                    If Not objTable Is Nothing Then
                        If objTable.m_lLevelNo = m_iCurrentLevel Then
                            objRect.X = objTable.m_X1
                            objRect.Y = objTable.m_Y1
                            objRect.Width = objTable.m_lWidth
                            objRect.Height = objTable.m_lHeight
                            If lX > objRect.X And lX < (objRect.X + objRect.Width) And lY > objRect.Y And lY < (objRect.Y + objRect.Height) Then
                                e.Effect = DragDropEffects.Copy
                                bOverTable = True
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If
            If Not bOverTable Then
                e.Effect = DragDropEffects.None
            End If
        End If
    End Sub
    ''' <summary>
    ''' This follows the same hit test and master resolution as MouseDown, but it also sets
    ''' m_Drawing, so the following MouseUp raises TableChanged for this table as well (for a
    ''' table, not for a zoomed seat).
    ''' </summary>
    Private Sub TablePlan_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
        Dim bFound As Boolean

        If m_MouseEventsDisabled Then Return
        If e.Button <> Windows.Forms.MouseButtons.Left Then
            Exit Sub
        End If
        ' Unlike MouseDown, this handler ignores double clicks on a disabled control; if reading
        ' Enabled throws, the click is handled.
        Try
            If Me.Enabled = False Then
                Exit Sub
            End If
        Catch exp As Exception
        End Try
        Dim y As Single
        y = e.Y
        Dim i As Integer
        Dim objTable As TablePlanDetRec
        objTable = Nothing
        If m_eMode = enumMode.eTablePlan Then
            If m_CollTables Is Nothing = False Then
                For i = 1 To m_CollTables.Count
                    Try
                        objTable = m_CollTables.Item(i)
                    Catch exp As Exception
                        objTable = Nothing
                    End Try
                    If objTable Is Nothing = False Then
                        If objTable.m_lLevelNo = m_iCurrentLevel Then
                            If e.X >= objTable.m_X1 And e.X <= objTable.m_X2 And y >= objTable.m_Y1 And y <= objTable.m_Y2 Then
                                Dim bValid As Integer = 1
                                bFound = True
                                If bValid Then
                                    m_MoveOperation = MoveOperation.eMoveNone
                                    m_X1 = objTable.m_X1
                                    m_Y1 = objTable.m_Y1
                                    m_lCurrentIndex = i
                                    'Is this a joined table - If so try to return master table instead
                                    Dim objTempRec As TablePlanDetRec
                                    ' GetMasterTable rewrites m_lCurrentIndex, so the index read
                                    ' back below points at the master rather than the part that
                                    ' was clicked.
                                    objTempRec = GetMasterTable(objTable.m_lJoinedToTableNo, m_lCurrentIndex)
                                    If objTempRec Is Nothing = False Then
                                        'Yup - Return master table insrtead
                                        objTable = objTempRec
                                    End If
                                End If

                                If m_bProgramMode Then

                                Else
                                    If objTable.StatusInfo Is Nothing = False Then
                                        ' A bill is chosen here only when the table has exactly
                                        ' one entry or none; with more, the host waits for a click
                                        ' on a bill square.
                                        If objTable.StatusInfo.Count = 1 Then
                                            RaiseEvent BillSelected(Me, New TablePlanEventArgs(objTable, objTable.StatusInfo(1), False, TablePlan.enumMode.eTablePlan))
                                        End If
                                        If objTable.StatusInfo.Count = 0 Then
                                            RaiseEvent BillSelected(Me, New TablePlanEventArgs(objTable, Nothing, False, TablePlan.enumMode.eTablePlan))
                                        End If
                                    End If
                                End If
                                Exit For
                            Else
                                Dim objInfo As cTablePlanStatusInfo
                                ' On a miss, the bill squares recorded on a highlighted table's
                                ' status entries are tested, so a click there still picks that
                                ' bill.
                                If objTable.m_bHiLight Then
                                    If objTable.StatusInfo Is Nothing = False Then
                                        For Each objInfo In objTable.StatusInfo
                                            If e.X > objInfo.m_BillSquare_x And e.X < (objInfo.m_BillSquare_x + objInfo.m_BillSquare_Width) And y > objInfo.m_BillSquare_y And y < (objInfo.m_BillSquare_y + objInfo.m_BillSquare_Height) Then
                                                RaiseEvent BillSelected(Me, New TablePlanEventArgs(objTable, objInfo, False, TablePlan.enumMode.eTablePlan))
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If

        If m_eMode = enumMode.eTableZoomed Then
            If m_CollZoomedItems Is Nothing = False Then
                For i = 1 To m_CollZoomedItems.Count
                    objTable = m_CollZoomedItems.Item(i)
                    If objTable.m_lLevelNo = m_iCurrentLevel Then
                        If e.X >= objTable.m_X1 And e.X <= objTable.m_X2 And y >= objTable.m_Y1 And y <= objTable.m_Y2 Then
                            Dim bValid As Integer = 1
                            bFound = True
                            If bValid Then
                                m_MoveOperation = MoveOperation.eMoveNone
                                m_X1 = objTable.m_X1
                                m_Y1 = objTable.m_Y1
                                m_lCurrentIndex = i
                            End If
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

        If bFound Then
            If m_lCurrentIndex > 0 Then
                If m_eMode = enumMode.eTablePlan Then
                    If Not m_CollTables Is Nothing Then
                        Try
                            objTable = m_CollTables(m_lCurrentIndex)
                        Catch exp As Exception
                            objTable = Nothing
                        End Try
                    End If
                End If
                If m_eMode = enumMode.eTableZoomed Then
                    If Not m_CollZoomedItems Is Nothing Then
                        Try
                            objTable = m_CollZoomedItems(m_lCurrentIndex)
                        Catch exp As Exception
                            objTable = Nothing
                        End Try
                        If Not objTable Is Nothing Then
                            HilightTable(objTable.m_lTableNo, True)
                        End If
                    End If
                End If
                ' m_Drawing set here is what makes the next MouseUp commit the operation and raise
                ' TableChanged for a table of the plan.
                m_Drawing = True
                m_lStartX = e.X
                m_lStartY = e.Y
                m_X1 = objTable.m_X1
                m_Y1 = objTable.m_Y1
                If m_eMode = enumMode.eTablePlan Then
                    If objTable Is Nothing = False Then
                        If MultiSelectMode Then
                            ' In multi-select a double click flips only this table's highlight,
                            ' whereas MouseDown also flips the tables joined to it.
                            objTable.Hilight = Not objTable.Hilight
                            SafeInvalidateRect(objTable.getRect)
                        Else
                            HilightTable(objTable.m_lTableNo, True)
                        End If
                    End If
                    m_objCurrentSelectedTable = objTable
                End If
                If Not objTable Is Nothing Then
                    ' The args always report eTablePlan, even in zoomed mode.
                    RaiseEvent TableDoubleClicked(Me, New TablePlanEventArgs(objTable, Nothing, False, TablePlan.enumMode.eTablePlan))
                End If
            Else
                m_objCurrentSelectedTable = Nothing
            End If
        Else
            If m_eMode = enumMode.eTablePlan Then
                If MultiSelectMode = False Then
                    unselectALL(True)
                End If
            End If
            m_lCurrentIndex = 0
            m_objCurrentSelectedTable = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Sets the given highlight on the table with that number and on every table joined to it, on
    ''' any level, and repaints only those that change; all other tables keep their state.
    ''' </summary>
    Sub HilightTableMultiSelect(ByVal lTableNo As Long, ByVal bHiLight As Boolean)
        Dim objTable As TablePlanDetRec, bSearchedFound As Boolean

        If m_CollTables Is Nothing = False Then
            Try
                For Each objTable In m_CollTables
                    If objTable Is Nothing = False Then
                        'Test to see if we are over a table
                        bSearchedFound = False
                        If objTable.m_lTableNo = lTableNo Then
                            bSearchedFound = True
                        End If
                        If objTable.m_lJoinedToTableNo = lTableNo Then
                            bSearchedFound = True
                        End If
                        If bSearchedFound Then
                            If objTable.m_bHiLight <> bHiLight Then
                                objTable.m_bHiLight = bHiLight
                                SafeInvalidateRect(objTable.getRect)
                            End If
                        End If
                    End If
                Next
            Catch exp As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Exclusive highlight: the numbered table and the tables joined to it take bHiLight, and every
    ''' other table is switched to the opposite state when it currently equals bHiLight.
    ''' </summary>
    Sub HilightTable(ByVal lTableNo As Long, ByVal bHiLight As Boolean)
        Dim objTable As TablePlanDetRec, bSearchedFound As Boolean

        If m_CollTables Is Nothing = False Then
            Try
                For Each objTable In m_CollTables
                    If objTable Is Nothing = False Then
                        'Test to see if we are over a table
                        bSearchedFound = False
                        If objTable.m_lTableNo = lTableNo Then
                            bSearchedFound = True
                        End If
                        If objTable.m_lJoinedToTableNo = lTableNo Then
                            bSearchedFound = True
                        End If
                        If bSearchedFound Then
                            If objTable.m_bHiLight <> bHiLight Then
                                objTable.m_bHiLight = bHiLight
                                SafeInvalidateRect(objTable.getRect)
                            End If
                        Else
                            ' Parsed as (m_bHiLight <> bHiLight) = False, so it holds when the
                            ' table's highlight equals bHiLight; with bHiLight True this clears
                            ' every other highlighted table.
                            If objTable.m_bHiLight <> bHiLight = False Then
                                objTable.m_bHiLight = Not bHiLight
                                SafeInvalidateRect(objTable.getRect)
                            End If
                        End If
                    End If
                Next
            Catch exp As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Finds the first table in collection order, on any level, whose number is lJoinedTableNo and
    ''' writes its position to iIndex. Numbers below 1 mean not joined; then Nothing is returned and
    ''' iIndex is left as it was.
    ''' </summary>
    Private Function GetMasterTable(ByVal lJoinedTableNo As Long, ByRef iIndex As Integer) As TablePlanDetRec
        Dim objFound As TablePlanDetRec = Nothing
        Dim objTable As TablePlanDetRec
        Dim i As Integer

        If lJoinedTableNo >= 1 Then
            If m_CollTables Is Nothing Then Return Nothing
            For i = 1 To m_CollTables.Count
                Try
                    objTable = m_CollTables.Item(i)
                Catch exp As Exception
                    objTable = Nothing
                End Try
                If objTable Is Nothing = False Then
                    If objTable.m_lTableNo = lJoinedTableNo Then
                        iIndex = i
                        objFound = objTable
                        Return objFound
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Every left press raises TableSelected. In program mode a hit also picks the edit from where
    ''' the pointer is; a press on nothing clears the highlights unless multi-select is on.
    ''' </summary>
    Private Sub picCanvas_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        Dim bFound As Boolean

        If m_MouseEventsDisabled Then Return
        If e.Button <> Windows.Forms.MouseButtons.Left Then
            Exit Sub
        End If
        Dim y As Single
        y = e.Y
        Dim i As Integer
        Dim objTable As TablePlanDetRec
        objTable = Nothing
        If m_eMode = enumMode.eTablePlan Then
            If Not m_CollTables Is Nothing Then
                Dim lCount As Integer = 0
                Try
                    lCount = m_CollTables.Count
                Catch exp As Exception
                    lCount = 0
                End Try
                If lCount > 0 Then
                    For i = 1 To lCount
                        Try
                            objTable = m_CollTables.Item(i)
                        Catch exp As Exception
                            objTable = Nothing
                        End Try
                        If objTable Is Nothing = False Then
                            If objTable.m_lLevelNo = m_iCurrentLevel Then
                                ' In setup mode the 4 px grips beside the left and right edges,
                                ' where MouseMove shows the resize cursor, count as the table.
                                Dim iGrip As Integer = 0
                                ' The grips count only while the pointer is strictly between top
                                ' and bottom, the same band MouseMove tests.
                                If m_bProgramMode And y > objTable.m_Y1 And y < objTable.m_Y2 Then iGrip = 4
                                If e.X >= objTable.m_X1 - iGrip And e.X <= objTable.m_X2 + iGrip And y >= objTable.m_Y1 And y <= objTable.m_Y2 Then
                                    Dim bValid As Integer = 1
                                    bFound = True
                                    If bValid Then
                                        If m_bProgramMode Then
                                            m_MoveOperation = MoveOperation.eMoveNone
                                            ' Later tests override earlier ones. The top and
                                            ' bottom tests need the pointer exactly on Y1 or Y2,
                                            ' and every other hit becomes a drag; with X1 100, a
                                            ' press at X 97 resizes the left edge.
                                            If e.X >= objTable.m_X1 - 4 And e.X <= objTable.m_X1 And (e.Y > objTable.m_Y1 And e.Y < objTable.m_Y2) Then
                                                Windows.Forms.Cursor.Current = Cursors.SizeWE
                                                m_MoveOperation = MoveOperation.eMoveLeft
                                            End If
                                            If e.X >= objTable.m_X2 And e.X <= objTable.m_X2 + 4 And e.Y > objTable.m_Y1 And e.Y < objTable.m_Y2 Then
                                                Windows.Forms.Cursor.Current = Cursors.SizeWE
                                                m_MoveOperation = MoveOperation.eMoveRight
                                            End If
                                            If e.Y = objTable.m_Y1 And e.X > objTable.m_X1 And e.X < objTable.m_X2 Then
                                                m_MoveOperation = MoveOperation.eMoveUp
                                                Windows.Forms.Cursor.Current = Cursors.SizeNS
                                            End If
                                            If e.Y = objTable.m_Y2 And e.X > objTable.m_X1 And e.X < objTable.m_X2 Then
                                                m_MoveOperation = MoveOperation.eMoveDown
                                                Windows.Forms.Cursor.Current = Cursors.SizeNS
                                            End If
                                            If m_MoveOperation = MoveOperation.eMoveNone Then
                                                m_MoveOperation = MoveOperation.eMoveDrag
                                            End If
                                        Else
                                            m_MoveOperation = MoveOperation.eMoveNone
                                        End If
                                        m_X1 = objTable.m_X1
                                        m_Y1 = objTable.m_Y1
                                        m_lCurrentIndex = i
                                        'Is this a joined table - If so try to return master table instead
                                        Dim objTempRec As TablePlanDetRec
                                        objTempRec = GetMasterTable(objTable.m_lJoinedToTableNo, m_lCurrentIndex)
                                        If objTempRec Is Nothing = False Then
                                            'Yup - Return master table insrtead
                                            objTable = objTempRec
                                        End If
                                        ' A release without a move commits m_lTemp as it stands,
                                        ' so it starts as the unchanged size for the right and
                                        ' bottom edges and as no change for the left and top.
                                        objTable.m_lTemp = 0
                                        If m_MoveOperation = MoveOperation.eMoveRight Then objTable.m_lTemp = objTable.m_lWidth
                                        If m_MoveOperation = MoveOperation.eMoveDown Then objTable.m_lTemp = objTable.m_lHeight
                                    End If

                                    If m_bProgramMode Then

                                    Else
                                        If objTable.StatusInfo Is Nothing = False Then
                                            If objTable.StatusInfo.Count = 1 Then
                                                ' The same bill rules apply as in the double-click
                                                ' handler.
                                                RaiseEvent BillSelected(Me, New TablePlanEventArgs(objTable, objTable.StatusInfo(1), False, TablePlan.enumMode.eTablePlan))
                                            End If
                                            If objTable.StatusInfo.Count = 0 Then
                                                RaiseEvent BillSelected(Me, New TablePlanEventArgs(objTable, Nothing, False, TablePlan.enumMode.eTablePlan))
                                            End If
                                        End If
                                    End If
                                    Exit For
                                Else
                                    Dim objInfo As cTablePlanStatusInfo
                                    If objTable.m_bHiLight Then
                                        If objTable.StatusInfo Is Nothing = False Then
                                            Try
                                                For Each objInfo In objTable.StatusInfo
                                                    If e.X > objInfo.m_BillSquare_x And e.X < objInfo.m_BillSquare_x + objInfo.m_BillSquare_Width And y > objInfo.m_BillSquare_y And y < objInfo.m_BillSquare_y + objInfo.m_BillSquare_Height Then
                                                        RaiseEvent BillSelected(Me, New TablePlanEventArgs(objTable, objInfo, False, TablePlan.enumMode.eTablePlan))
                                                        Exit For
                                                    End If
                                                Next
                                            Catch exp As Exception
                                            End Try
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If

        ' In zoomed mode the hit test runs over the seat records; the first one containing the
        ' point wins, and no edit is chosen.
        If m_eMode = enumMode.eTableZoomed Then
            If Not m_CollZoomedItems Is Nothing Then
                For i = 1 To m_CollZoomedItems.Count
                    Try
                        objTable = m_CollZoomedItems.Item(i)
                    Catch exp As Exception
                        objTable = Nothing
                    End Try
                    If objTable Is Nothing = False Then
                        If objTable.m_lLevelNo = m_iCurrentLevel Then
                            If e.X >= objTable.m_X1 And e.X <= objTable.m_X2 And y >= objTable.m_Y1 And y <= objTable.m_Y2 Then
                                Dim bValid As Integer = 1
                                bFound = True
                                If bValid Then
                                    m_MoveOperation = MoveOperation.eMoveNone
                                    m_X1 = objTable.m_X1
                                    m_Y1 = objTable.m_Y1
                                    m_lCurrentIndex = i
                                End If
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If
        End If

        If bFound Then
            If m_lCurrentIndex > 0 Then
                ' The click sound plays only when something was hit.
                If Not m_BeepDisabled Then
                    Sounds.DoClick()
                End If
                If m_eMode = enumMode.eTablePlan Then
                    Try
                        ' Read again by index so a joined table resolves to its master, which is
                        ' the record that the edit and TableChanged then use.
                        objTable = m_CollTables(m_lCurrentIndex)
                    Catch exp As Exception
                        objTable = Nothing
                    End Try
                End If
                If m_eMode = enumMode.eTableZoomed Then
                    Try
                        objTable = m_CollZoomedItems(m_lCurrentIndex)
                    Catch exp As Exception
                        objTable = Nothing
                    End Try
                    If Not objTable Is Nothing Then
                        ' A hit seat highlights its table, found through the seat's table number,
                        ' together with every table joined to it.
                        HilightTable(objTable.m_lTableNo, True)
                    End If
                End If
                m_Drawing = True
                m_lStartX = e.X
                m_lStartY = e.Y
                ' The pending position starts at the record's corner, so a release without moving
                ' commits the table where it was.
                m_X1 = objTable.m_X1
                m_Y1 = objTable.m_Y1
                If m_eMode = enumMode.eTablePlan Then
                    If Not objTable Is Nothing Then
                        If MultiSelectMode Then
                            Dim bHilight As Boolean
                            bHilight = Not objTable.Hilight
                            ' The new state is the opposite of the master's current one, and it
                            ' goes to the master and to every table joined to it.
                            HilightTableMultiSelect(objTable.m_lTableNo, bHilight)
                        Else
                            HilightTable(objTable.m_lTableNo, True)
                        End If
                    End If
                    m_objCurrentSelectedTable = objTable
                End If
                RaiseEvent TableSelected(Me, New TablePlanEventArgs(objTable, Nothing, False, TablePlan.enumMode.eTablePlan))
            Else
                m_objCurrentSelectedTable = Nothing
                RaiseEvent TableSelected(Me, New TablePlanEventArgs(Nothing, Nothing, False, TablePlan.enumMode.eTablePlan))
            End If
        Else
            If m_eMode = enumMode.eTablePlan Then
                If MultiSelectMode = False Then
                    ' The returned flag tells whether any highlight was cleared; in program mode
                    ' that needs a fresh snapshot, because painting there shows only the buffer.
                    bFound = unselectALL(True)
                End If
            End If
            If bFound Then
                If m_bProgramMode Then
                    SaveSnapshot()
                End If
            End If
            m_lCurrentIndex = 0
            m_objCurrentSelectedTable = Nothing
            RaiseEvent TableSelected(Me, New TablePlanEventArgs(Nothing, Nothing, False, TablePlan.enumMode.eTablePlan))
        End If
    End Sub

    ''' <summary>
    ''' Only program mode reacts. Without a press it finds the edge under the pointer to set the
    ''' cursor; with a press it previews the pending edit.
    ''' </summary>
    Private Sub picCanvas_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If m_MouseEventsDisabled Then Return
        If m_bProgramMode Then
            Dim objRec As TablePlanDetRec
            If Not m_Drawing Then
                m_MoveOperation = MoveOperation.eMoveNone
                ' Hover uses the raw position without master resolution; MouseDown recomputes both
                ' values, so hover only affects the cursor.
                m_lCurrentIndex = -1
                If m_CollTables Is Nothing Then Return
                Dim l As Integer

                For l = 1 To m_CollTables.Count
                    Try
                        objRec = m_CollTables.Item(l)
                    Catch exp As Exception
                        objRec = Nothing
                    End Try
                    If objRec Is Nothing = False Then
                        If objRec.m_lLevelNo = m_iCurrentLevel Then
                            If e.X >= objRec.m_X1 - 4 And e.X <= objRec.m_X1 And (e.Y > objRec.m_Y1 And e.Y < objRec.m_Y2) Then
                                Windows.Forms.Cursor.Current = Cursors.SizeWE
                                m_MoveOperation = MoveOperation.eMoveLeft
                                m_lCurrentIndex = l
                                Return
                            End If
                            If e.X >= objRec.m_X2 And e.X <= objRec.m_X2 + 4 And e.Y > objRec.m_Y1 And e.Y < objRec.m_Y2 Then
                                Windows.Forms.Cursor.Current = Cursors.SizeWE
                                m_MoveOperation = MoveOperation.eMoveRight
                                m_lCurrentIndex = l
                                Return
                            End If
                            If e.Y = objRec.m_Y1 And e.X > objRec.m_X1 And e.X < objRec.m_X2 Then
                                m_MoveOperation = MoveOperation.eMoveUp
                                Windows.Forms.Cursor.Current = Cursors.SizeNS
                                m_lCurrentIndex = l
                                Return
                            End If
                            If e.Y = objRec.m_Y2 And e.X > objRec.m_X1 And e.X < objRec.m_X2 Then
                                m_MoveOperation = MoveOperation.eMoveDown
                                Windows.Forms.Cursor.Current = Cursors.SizeNS
                                m_lCurrentIndex = l
                                Return
                            End If
                        End If
                    End If
                Next
                Return
            End If

            ' While m_Drawing is set, nothing is written back to the record but m_lTemp. The
            ' pending change lives in m_X1, m_Y1 and m_lTemp, and is drawn straight onto the
            ' screen Graphics over the snapshot. MouseUp commits it.
            Dim iXDiff As Integer = e.X - m_lStartX
            Dim iYDiff As Integer = e.Y - m_lStartY
            If m_CollTables Is Nothing = False Then
                ' The index can be stale after removals, so it is checked against the count and
                ' against the 0 or -1 left by a miss or by hover.
                If m_lCurrentIndex > m_CollTables.Count Then Return
            End If
            If m_lCurrentIndex < 1 Then Return
            Try
                objRec = m_CollTables.Item(m_lCurrentIndex)
            Catch exp As Exception
                objRec = Nothing
            End Try
            If objRec Is Nothing = False Then
                If m_MoveOperation = MoveOperation.eMoveDrag Then
                    ' The position is clamped inside the control before snapping: with Width 805
                    ' and a table 100 wide, X1 is held at 705 and snaps to 700.
                    m_X1 = objRec.m_X1 + iXDiff
                    m_Y1 = objRec.m_Y1 + iYDiff
                    If m_X1 + objRec.m_lWidth > Width Then m_X1 = Width - objRec.m_lWidth
                    If m_X1 < 1 Then m_X1 = 1
                    If m_Y1 < 1 Then m_Y1 = 1
                    If m_Y1 + objRec.m_lHeight > Height Then m_Y1 = Height - objRec.m_lHeight
                    SnapToGrid(m_X1, m_Y1)
                    Windows.Forms.Cursor.Current = Cursors.SizeAll
                    ' Copying the snapshot first wipes the previous preview before the table is
                    ' drawn at the pending spot.
                    DrawPicture(m_objGraphics)
                    Try
                        DrawTable(objRec, m_objGraphics, m_X1, m_Y1, objRec.m_lWidth, objRec.m_lHeight, m_iSeatSize)
                    Catch exp As Exception
                    End Try
                End If

                If m_MoveOperation = MoveOperation.eMoveLeft Then
                    ' With grid 10, X1 100 and width 60, a drag 23 px left gives 77, snapped to
                    ' 80, so iDiff 20 and a preview 80 wide. A drag 60 px right gives iDiff -60,
                    ' which the check below refuses, setting m_lTemp -50 and m_X1 150, so MouseUp
                    ' gives X1 150 width 10.
                    m_X1 = objRec.m_X1 + iXDiff
                    m_Y1 = objRec.m_Y1
                    Dim iDiff As Integer
                    SnapToGrid(m_X1, m_Y1)
                    iDiff = objRec.m_X1 - m_X1
                    objRec.m_lTemp = iDiff
                    ' Shrinking below one grid step is refused: m_lTemp then makes MouseUp give a
                    ' width of one step against the right edge, and the record stays as it was, so
                    ' a later move still measures from it.
                    If objRec.m_lWidth + iDiff < GridSpacing Then
                        Console.WriteLine("ALERT " & iDiff)
                        objRec.m_lTemp = GridSpacing - objRec.m_lWidth
                        m_X1 = objRec.m_X2 - GridSpacing
                        Windows.Forms.Cursor.Current = Cursors.No
                        Exit Sub
                    End If
                    Windows.Forms.Cursor.Current = Cursors.SizeWE
                    DrawPicture(m_objGraphics)
                    Try
                        DrawTable(objRec, m_objGraphics, m_X1, m_Y1, objRec.m_lWidth + iDiff, objRec.m_lHeight, m_iSeatSize)
                    Catch exp As Exception
                    End Try
                End If

                If m_MoveOperation = MoveOperation.eMoveRight Then
                    ' For the right edge m_X1 holds the snapped edge and iDiff is the new width:
                    ' X1 100 with the pointer at 187 snaps to 190, width 90. Anything under one
                    ' grid step is refused, and one step is committed instead.
                    m_X1 = e.X
                    m_Y1 = objRec.m_Y1
                    Dim iDiff As Integer
                    SnapToGrid(m_X1, m_Y1)
                    iDiff = m_X1 - objRec.m_X1
                    objRec.m_lTemp = iDiff
                    If iDiff < GridSpacing Then
                        Console.WriteLine("ALERT " & iDiff)
                        objRec.m_lTemp = GridSpacing
                        Windows.Forms.Cursor.Current = Cursors.No
                        Exit Sub
                    End If
                    Windows.Forms.Cursor.Current = Cursors.SizeWE
                    DrawPicture(m_objGraphics)
                    Try
                        DrawTable(objRec, m_objGraphics, objRec.m_X1, m_Y1, iDiff, objRec.m_lHeight, m_iSeatSize)
                    Catch exp As Exception
                    End Try
                End If

                If m_MoveOperation = MoveOperation.eMoveDown Then
                    m_X1 = objRec.m_X1
                    ' The bottom edge works like the right one: the snapped pointer Y minus Y1 is
                    ' the new height, and at least one grid step is kept.
                    m_Y1 = e.Y
                    Dim iDiff As Integer
                    SnapToGrid(m_X1, m_Y1)
                    iDiff = m_Y1 - objRec.m_Y1
                    objRec.m_lTemp = iDiff
                    If iDiff < GridSpacing Then
                        Console.WriteLine("ALERT " & iDiff)
                        objRec.m_lTemp = GridSpacing
                        Windows.Forms.Cursor.Current = Cursors.No
                        Exit Sub
                    End If
                    Windows.Forms.Cursor.Current = Cursors.SizeWE
                    DrawPicture(m_objGraphics)
                    Try
                        DrawTable(objRec, m_objGraphics, objRec.m_X1, objRec.m_Y1, objRec.m_lWidth, iDiff, m_iSeatSize)
                    Catch exp As Exception
                    End Try
                End If
                If m_MoveOperation = MoveOperation.eMoveUp Then
                    ' Example with grid 10: Y1 100, height 60 and the pointer at 78 snap to 80,
                    ' giving iDiff 20 and a preview 80 high starting at 80.
                    m_Y1 = e.Y
                    m_X1 = objRec.m_X1
                    Dim iDiff As Integer
                    SnapToGrid(m_X1, m_Y1)
                    iDiff = objRec.m_Y1 - m_Y1
                    objRec.m_lTemp = iDiff
                    ' As in the left-edge case, m_lTemp then makes MouseUp give a height of one
                    ' grid step against the bottom edge, and the record stays as it was.
                    If objRec.m_lHeight + iDiff < GridSpacing Then
                        objRec.m_lTemp = GridSpacing - objRec.m_lHeight
                        Windows.Forms.Cursor.Current = Cursors.No
                        m_Y1 = objRec.m_Y2 - GridSpacing
                        Exit Sub
                    End If
                    Windows.Forms.Cursor.Current = Cursors.SizeNS
                    DrawPicture(m_objGraphics)
                    Try
                        DrawTable(objRec, m_objGraphics, m_X1, m_Y1, objRec.m_lWidth, objRec.m_lHeight + iDiff, m_iSeatSize)
                    Catch exp As Exception
                    End Try
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Commits the edit previewed in MouseMove and raises TableChanged. Without an earlier hit
    ''' m_Drawing is False, and the release only resets the cursor.
    ''' </summary>
    Private Sub picCanvas_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        Dim objRec As TablePlanDetRec

        If m_MouseEventsDisabled Then Return
        Cursor = Cursors.Default
        If m_Drawing Then
            m_Drawing = False
            ' In zoomed mode the index is a seat's place among the zoomed seats, not a table's.
            If m_lCurrentIndex >= 1 And m_eMode = enumMode.eTablePlan Then
                Try
                    objRec = m_CollTables.Item(m_lCurrentIndex)
                Catch exp As Exception
                    objRec = Nothing
                End Try
                If objRec Is Nothing = False Then
                    Select Case m_MoveOperation
                        Case MoveOperation.eMoveNone
                        Case MoveOperation.eMoveDrag
                            objRec.m_X1 = m_X1
                            objRec.m_Y1 = m_Y1
                            objRec.m_X2 = m_X1 + objRec.m_lWidth
                            objRec.m_Y2 = m_Y1 + objRec.m_lHeight
                        Case MoveOperation.eMoveLeft
                            ' X2 lands where it was: X1 80 plus width 80 still gives 160.
                            objRec.m_lWidth = objRec.m_lWidth + objRec.m_lTemp
                            objRec.m_X1 = m_X1
                            objRec.m_Y1 = m_Y1
                            objRec.m_X2 = m_X1 + objRec.m_lWidth
                            objRec.m_Y2 = m_Y1 + objRec.m_lHeight
                        Case MoveOperation.eMoveRight
                            ' Here m_lTemp holds the full new width, not a difference.
                            objRec.m_lWidth = objRec.m_lTemp
                            objRec.m_X2 = objRec.m_X1 + objRec.m_lWidth
                        Case MoveOperation.eMoveDown
                            objRec.m_lHeight = objRec.m_lTemp
                            objRec.m_Y2 = objRec.m_Y1 + objRec.m_lHeight
                        Case MoveOperation.eMoveUp
                            ' Y2 is not recomputed because the bottom doesn't move: Y1 80 with
                            ' height 80 still ends at 160.
                            objRec.m_lHeight = objRec.m_lHeight + objRec.m_lTemp
                            objRec.m_Y1 = m_Y1
                    End Select
                End If
                If m_MoveOperation <> MoveOperation.eMoveNone Then
                    ' Only a real edit rebuilds the snapshot and copies it to the screen; a plain
                    ' click doesn't.
                    SaveNewSnapshot()
                End If
                If objRec Is Nothing = False Then
                    ' Raised for eMoveNone too, so every press on a plan table, in program or
                    ' normal mode, ends with TableChanged.
                    RaiseEvent TableChanged(Me, New TablePlanEventArgs(objRec, Nothing, False, TablePlan.enumMode.eTablePlan))
                End If
                m_MoveOperation = MoveOperation.eMoveNone
            End If
        End If
    End Sub
    ''' <summary>
    ''' Subtracts each channel from 255 and returns an opaque colour: (200, 100, 0) becomes (55,
    ''' 155, 255).
    ''' </summary>
    Function ColorInvert(ByVal colorIn As Color) As Color
        Try
            Return Color.FromArgb( _
             Color.White.R - colorIn.R, _
             Color.White.G - colorIn.G, _
             Color.White.B - colorIn.B)
        Catch e As Exception
            Return Color.LightYellow
        End Try
    End Function
    ''' <summary>
    ''' Rotates the drawing about the rectangle's centre, so a square turned 45 degrees becomes a
    ''' diamond. ResetTransform returns g to the identity transform, not to any transform it had
    ''' before.
    ''' </summary>
    Private Sub FillDiamond(ByVal g As Graphics, ByRef objBrush As Drawing2D.LinearGradientBrush, ByVal r As Rectangle, ByVal angle As Single)
        Using myMatrix As New Drawing2D.Matrix
            myMatrix.RotateAt(angle, New PointF(r.Left + (r.Width / 2), r.Top + (r.Height / 2)))
            g.Transform = myMatrix
            g.FillRectangle(objBrush, r)
            g.ResetTransform()
        End Using
    End Sub
    Private Sub DrawDiamond(ByVal g As Graphics, ByRef objPen As Pen, ByVal r As Rectangle, ByVal angle As Single)
        Using myMatrix As New Drawing2D.Matrix
            myMatrix.RotateAt(angle, New PointF(r.Left + (r.Width / 2), r.Top + (r.Height / 2)))
            g.Transform = myMatrix
            g.DrawRectangle(objPen, r)
            g.ResetTransform()
        End Using
    End Sub
    ''' <summary>
    ''' Paints the table body, then its seats, then the data box under it. tc is the status colour
    ''' chosen by DrawTable; a zero or negative size draws nothing.
    ''' </summary>
    Private Sub DoDrawTable(ByVal objRec As TablePlanDetRec, ByVal e As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal iWidth As Integer, ByVal iHeight As Integer, ByVal iSeatWidth As Integer, ByVal tc As Color)
        Dim objPen As Pen = Nothing
        Dim bDisabled As Boolean
        Dim colorTop, colorMid, colorBottom As Color
        Dim objBrush As Drawing2D.LinearGradientBrush = Nothing
        Dim objInActiveBrush As Drawing2D.LinearGradientBrush = Nothing

        If objRec Is Nothing Then Return
        If iHeight <= 0 Then Return
        If iWidth <= 0 Then Return
        ' Highlighted tables blend the status colour with dark gray, others with white and a
        ' little black, giving top, middle and bottom stops for a vertical gradient.
        If objRec.m_bHiLight Then
            colorTop = modColorFunctions.OverlayMix(modColorFunctions.OpacityMix(Color.DarkGray, tc, 70), Color.DarkGray, 20)
            colorMid = modColorFunctions.OpacityMix(Color.DarkGray, tc, 50)
            colorBottom = modColorFunctions.OpacityMix(Color.DarkGray, colorMid, 80)
        Else
            colorTop = modColorFunctions.OverlayMix(modColorFunctions.OpacityMix(Color.White, tc, 55), Color.White, 60)
            colorMid = modColorFunctions.OpacityMix(Color.White, tc, 55)
            colorBottom = modColorFunctions.OpacityMix(Color.Black, colorMid, 15)
        End If

        'Fill With gradienrt
        Dim blend As New Drawing2D.ColorBlend()
        blend.Colors = New Color() {colorTop, colorMid, colorBottom}
        blend.Positions = New Single() {0.0F, 0.5F, 1.0F}
        objBrush = New Drawing2D.LinearGradientBrush(New Point(x, y), New Point(x, y + iHeight), colorTop, colorBottom)
        objBrush.InterpolationColors = blend
        ' A gray gradient drawn first at full size. Rectangles and circles inset the status
        ' gradient by 2 px, leaving a gray rim; diamonds draw both in one rectangle, so the status
        ' colour covers the gray.
        objInActiveBrush = New Drawing2D.LinearGradientBrush(New Point(x, y), New Point(x, y + iHeight), Color.LightGray, Color.DarkGray)

        'Fill shape in
        Select Case objRec.m_TblType
            Case TablePlanDetRec.TableType.eDiamond
                Try
                    FillDiamond(e, objInActiveBrush, New Rectangle(x, y, iWidth, iHeight), 45)
                    If Not objBrush Is Nothing Then
                        FillDiamond(e, objBrush, New Rectangle(x, y, iWidth, iHeight), 45)
                    End If
                Catch exp As Exception
                End Try
                If objPen Is Nothing = False Then
                    DrawDiamond(e, objPen, New Rectangle(x + 1, y + 1, iWidth - 2, iHeight - 2), 45)
                End If
            Case TablePlanDetRec.TableType.eRectangle
                Try
                    modColorFunctions.FillRoundedRectangle(objInActiveBrush, 2, New Rectangle(x, y, iWidth, iHeight), e)
                    If Not objBrush Is Nothing Then
                        modColorFunctions.FillRoundedRectangle(objBrush, 2, New Rectangle(x + 2, y + 2, iWidth - 4, iHeight - 4), e)
                    End If
                Catch exp As Exception
                End Try
                If Not objPen Is Nothing Then
                    e.DrawRectangle(objPen, New Rectangle(x + 1, y + 1, iWidth - 2, iHeight - 2))
                End If
            Case TablePlanDetRec.TableType.eCircle
                Try
                    FillPill(objInActiveBrush, New Rectangle(x, y, iWidth, iHeight), e)
                    If Not objBrush Is Nothing Then
                        FillPill(objBrush, New Rectangle(x + 2, y + 2, iWidth - 4, iHeight - 4), e)
                    End If
                Catch exp As Exception
                End Try
                If Not objPen Is Nothing Then
                    e.DrawEllipse(objPen, New Rectangle(x + 1, y + 1, iWidth - 2, iHeight - 2))
                End If
        End Select

        bDisabled = objRec.m_bTableDisabled
        Select Case objRec.m_TblType
            Case TablePlanDetRec.TableType.eCircle
                ' The count is checked first because DrawSeatsForCircle divides 360 by it.
                If objRec.m_iSeatsAccross > 0 Then
                    DrawSeatsForCircle(objRec, e, x, y, iWidth, iHeight, tc, iSeatWidth, objRec.m_bHiLight)
                End If
            Case TablePlanDetRec.TableType.eRectangle
                ' DrawSeatsForRectangle checks the counts itself; diamonds use the same seat
                ' layout as rectangles.
                DrawSeatsForRectangle(objRec, e, x, y, iWidth, iHeight, iSeatWidth, objRec.m_bHiLight)
            Case TablePlanDetRec.TableType.eDiamond
                DrawSeatsForRectangle(objRec, e, x, y, iWidth, iHeight, iSeatWidth, objRec.m_bHiLight)
        End Select

        If Not objBrush Is Nothing Then
            Try
                objBrush.Dispose()
                objBrush = Nothing
            Catch exp As Exception
            End Try
        End If
        If Not objInActiveBrush Is Nothing Then
            Try
                objInActiveBrush.Dispose()
                objInActiveBrush = Nothing
            Catch exp As Exception
            End Try
        End If
        ' Drawn after the body and seats so the label sits on top of them.
        DrawDataBox(objRec, e, x, y, iWidth, iHeight, iSeatWidth)
        If Not objPen Is Nothing Then
            Try
                objPen.Dispose()
                objPen = Nothing
            Catch exp As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' With a symbol the sign goes in front of it: "$" and -12.5 give "-$12.50". Without one the
    ''' plain Format result, "-12.50", is kept, and a Nothing symbol counts as none.
    ''' </summary>
    Private Function FormatVal(ByVal szCurrencySymbol As String, ByVal dValue As Double) As String
        Dim sTmp As String
        If szCurrencySymbol Is Nothing Then
            szCurrencySymbol = String.Empty
        End If
        sTmp = szCurrencySymbol & Format(dValue, "#0.00")
        If szCurrencySymbol.Length > 0 Then
            If dValue < 0 Then
                dValue = dValue * -1
                sTmp = "-" & szCurrencySymbol & Format(dValue, "#0.00")
            End If
        End If
        Return sTmp
    End Function
    ''' <summary>
    ''' Folds every status entry into one figure per mode: the latest time opened, last stored and
    ''' bill printed, the sums of subtotals and of positive covers, and the last non-empty owner,
    ''' course status and currency symbol. A table without entries shows no figure.
    ''' </summary>
    Private Sub DrawDataBox(ByVal objRec As TablePlanDetRec, ByVal e As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal iWidth As Integer, ByVal iHeight As Integer, ByVal iSeatWidth As Integer)
        If objRec.m_bTableDisabled Then
            OutPutDisplayText(e, "Not In Use", x, y, iWidth, iHeight)
        End If
        If Me.ShowDataMode <> eShowDataMode.eNONE Then
            Dim dtBillPrinted As Date, dtTimeOpened As Date
            Dim dtTimeLastStored As Date
            Dim szReturnString As String, szTrack As String, szCurrent As String, objInfo As cTablePlanStatusInfo
            Dim dSubTotal As Double, lCovers As Long
            Dim szCurrencySymbol As String
            szTrack = String.Empty
            szCurrent = String.Empty
            szCurrencySymbol = String.Empty
            szReturnString = String.Empty
            dSubTotal = 0
            lCovers = 0
            If Not objRec.StatusInfo Is Nothing Then
                If objRec.StatusInfo.Count > 0 Then
                    For Each objInfo In objRec.StatusInfo
                        ' The first entry seeds the open time, since an unset Date is year 1; the
                        ' comparison further down then keeps the latest, so openings at 18:00 and
                        ' 19:30 show the age of 19:30.
                        If dtTimeOpened.Year < 2000 Then
                            dtTimeOpened = objInfo.m_dtTimeOpened
                        End If
                        If objInfo.m_dtTimeBillPrinted > dtBillPrinted Then
                            dtBillPrinted = objInfo.m_dtTimeBillPrinted
                        End If
                        If objInfo.m_dtTimeLastStored > dtTimeLastStored Then
                            dtTimeLastStored = objInfo.m_dtTimeLastStored
                        End If
                        If objInfo.TrackOwner.Length > 0 Then
                            szTrack = objInfo.TrackOwner
                        End If
                        If objInfo.CourseStatusDescription.Length > 0 Then
                            szCurrent = objInfo.CourseStatusDescription
                        End If
                        If objInfo.m_dSubTotal <> 0 Then
                            dSubTotal = dSubTotal + objInfo.m_dSubTotal
                        End If
                        If objInfo.m_dtTimeOpened > dtTimeOpened Then
                            dtTimeOpened = objInfo.m_dtTimeOpened
                        End If

                        If objInfo.m_lCovers > 0 Then
                            lCovers = lCovers + objInfo.m_lCovers
                        End If
                        If objInfo.CurrencySymbol.Length > 0 Then
                            szCurrencySymbol = objInfo.CurrencySymbol
                        End If
                    Next
                    Select Case Me.ShowDataMode
                        Case eShowDataMode.eTableOwner
                            szReturnString = szTrack
                        Case eShowDataMode.eTimeLastOrdered
                            Dim tmSpan As TimeSpan
                            ' A year of 1900 or earlier means the time was never set, so no text
                            ' is shown.
                            If dtTimeLastStored.Year > 1900 Then
                                tmSpan = (Date.Now - dtTimeLastStored)
                                szReturnString = ForMatTime(tmSpan)
                            End If
                        Case eShowDataMode.eCourseStatus
                            szReturnString = szCurrent
                        Case eShowDataMode.eTimeOpened
                            If dtTimeOpened.Year > 1900 Then
                                Dim tmSpan As TimeSpan
                                tmSpan = (Date.Now - dtTimeOpened)
                                szReturnString = ForMatTime(tmSpan)
                            End If
                        Case eShowDataMode.eSubTotal
                            If dSubTotal <> 0 Then
                                szReturnString = FormatVal(szCurrencySymbol, dSubTotal)

                            End If
                        Case eShowDataMode.eCovers
                            If lCovers > 0 Then
                                szReturnString = lCovers
                            End If
                        Case eShowDataMode.eBillPrinted
                            If dtBillPrinted.Year > 1900 Then
                                Dim tmSpan As TimeSpan
                                tmSpan = (Date.Now - dtBillPrinted)
                                szReturnString = ForMatTime(tmSpan)


                            End If
                    End Select
                    If szReturnString.Length > 0 Then
                        OutPutDisplayText(e, szReturnString, x, y, iWidth, iHeight)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Centres a box under the table, its top on the table's bottom edge and its size the text plus
    ''' 2 px. A table at x 100, 60 wide, has centre 130, so text 40 wide gets a box 42 wide at x
    ''' 109.
    ''' </summary>
    Private Sub OutPutDisplayText(ByVal e As Graphics, ByVal szDisplayText As String, ByVal x As Integer, ByVal y As Integer, ByVal iwidth As Integer, ByVal iHeight As Integer)
        Dim objCustomFont As Font, sz As SizeF, lCentreX As Integer, rect As Rectangle
        objCustomFont = cFonts.GetFont(TableFontName, TableFontSize, FontStyle.Regular)
        sz = e.MeasureString(szDisplayText, objCustomFont)
        lCentreX = (iwidth / 2) + x
        rect = New Rectangle(x + 1, y + iHeight, sz.Width + 2, sz.Height + 2)
        rect.X = (lCentreX - (rect.Width / 2))
        Theme.cUtils.DrawButton(e, szDisplayText, String.Empty, String.Empty, fsButton.Themes.Windows8, rect.X, rect.Y, rect.Width, rect.Height, Theme.States.Normal, Color.Blue, _
         Color.White, False, Theme.ImagePosition.CentreNoSizing, Nothing, False, objCustomFont, True, Theme.TextAlignment.Centre, Nothing, Nothing)
        If Not objCustomFont Is Nothing Then
            objCustomFont.Dispose()
            objCustomFont = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Only the hours and minutes parts are used, so whole days drop out: 26 hours 5 minutes gives
    ''' "02:05".
    ''' </summary>
    Private Function ForMatTime(ByVal dtSpan As TimeSpan) As String
        Dim szTime As String = String.Empty
        szTime = dtSpan.Hours.ToString.PadLeft(2, "0"c) & ":" & dtSpan.Minutes.ToString.PadLeft(2, "0"c)
        Return szTime
    End Function
    ''' <summary>
    ''' Reads never go below 8: a size set to 6 reads back as 8, so caption and data fonts are never
    ''' smaller than that.
    ''' </summary>
    Public Property TableFontSize() As Single
        Get
            If m_iFontSize < 8 Then
                Return 8
            Else
                Return m_iFontSize
            End If
        End Get
        Set(ByVal Value As Single)
            m_iFontSize = Value
        End Set
    End Property

    Public Property TableFontName() As String
        Get
            If m_szFontName Is Nothing = True Then
                Return String.Empty
            End If
            Return m_szFontName
        End Get
        Set(ByVal Value As String)
            m_szFontName = Value
        End Set
    End Property
    Public Property TableFontStyle() As FontStyle
        Get
            Return m_eFontStyle
        End Get
        Set(ByVal Value As FontStyle)
            m_eFontStyle = Value
        End Set
    End Property

    ''' <summary>
    ''' Picks the status colour, draws the table through DoDrawTable, then writes the caption. A
    ''' width or height under 6 px draws nothing.
    ''' </summary>
    Private Sub DrawTable(ByVal objRec As TablePlanDetRec, ByVal e As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal iWidth As Integer, ByVal iHeight As Integer, ByVal iSeatWidth As Integer)
        Dim objStatus As TablePlanDetRec.TableStatus, objColor As Color, objInfo As cTablePlanStatusInfo
        Dim szText As String, objFont As Font

        If objRec Is Nothing Then
            Return
        End If
        If iHeight - 5 < 1 Then
            Return
        End If

        If iWidth - 5 < 1 Then
            Return
        End If
        If objRec.StatusInfo Is Nothing = False Then
            ' When StatusInfo is Nothing this whole block is skipped and the colour stays an empty
            ' Color.
            objColor = Me.Status_NotOpenColour
            szText = String.Empty
            ' A seat record takes the colour of the first entry that uses its seat number and has
            ' a known status; entries that don't use the seat reset the colour, and the scan goes
            ' on.
            If objRec.m_bIsSeat Then
                'Look for seat 
                objColor = m_objTableStatus_NotOpen
                For Each objInfo In objRec.StatusInfo
                    If objInfo.UsesSeat(objRec.m_iSeatNo) Then
                        Select Case objInfo.m_eBillStatus
                            Case TablePlanDetRec.TableStatus.eSeated
                                objColor = m_objTableStatus_Stored
                                If objInfo.m_iCourseStatus > 0 Then
                                    If objInfo.m_lCourseBreakColour <> 0 Then
                                        Try
                                            ' FromArgb(Integer) reads the value as packed ARGB, so
                                            ' its top byte is the alpha.
                                            objColor = Color.FromArgb(objInfo.m_lCourseBreakColour)
                                        Catch exp As Exception
                                        End Try
                                    End If
                                End If
                                ' On each redraw an inactive bill shows either its status colour
                                ' or the flash colour, depending on the worker thread's current
                                ' m_bFlashOn.
                                If objInfo.m_bInactive And m_bFlashOn Then
                                    objColor = m_objTableStatus_Flash
                                End If
                                Exit For
                            Case TablePlanDetRec.TableStatus.eSeatedWithItems
                                objColor = m_objTableStatus_StoredWithItems
                                If objInfo.m_iCourseStatus > 0 Then
                                    If objInfo.m_lCourseBreakColour <> 0 Then
                                        Try
                                            objColor = Color.FromArgb(objInfo.m_lCourseBreakColour)
                                        Catch exp As Exception
                                        End Try
                                    End If
                                End If
                                If objInfo.m_bInactive And m_bFlashOn Then
                                    objColor = m_objTableStatus_Flash
                                End If
                                Exit For
                            Case TablePlanDetRec.TableStatus.eInUseByAnotherClerk
                                objColor = m_objTableStatus_InUse
                                Exit For
                            Case TablePlanDetRec.TableStatus.eOnHold
                                objColor = m_objTableStatus_Holding
                                Exit For
                            Case TablePlanDetRec.TableStatus.eBillPrinted
                                objColor = m_objTableStatus_BillPrinted
                                If objInfo.m_bInactive And m_bFlashOn Then
                                    objColor = m_objTableStatus_Flash
                                End If
                                Exit For
                            Case Else
                                objColor = m_objTableStatus_NotOpen
                        End Select
                    Else
                        objColor = m_objTableStatus_NotOpen
                    End If
                Next
            Else
                For Each objInfo In objRec.StatusInfo
                    ' Entries linked to seats are coloured on the seats, so for the table itself
                    ' they count as not open; the first unlinked entry with a known status decides
                    ' the colour.
                    If Not objInfo.LinkedToSeats Then
                        If objInfo.m_szTrackDesc.Length > 0 Then
                            ' The track text comes from the unlinked entries up to the one that
                            ' decides the colour, the last non-empty one winning.
                            szText = objInfo.m_szTrackDesc
                        End If
                        Select Case objInfo.m_eBillStatus
                            Case TablePlanDetRec.TableStatus.eSeated
                                objColor = m_objTableStatus_Stored
                                If objInfo.m_iCourseStatus > 0 Then
                                    If objInfo.m_lCourseBreakColour <> 0 Then
                                        Try
                                            objColor = Color.FromArgb(objInfo.m_lCourseBreakColour)
                                        Catch exp As Exception
                                        End Try
                                    End If
                                End If
                                If objInfo.m_bInactive And m_bFlashOn Then
                                    objColor = m_objTableStatus_Flash
                                End If
                                Exit For
                            Case TablePlanDetRec.TableStatus.eSeatedWithItems
                                objColor = m_objTableStatus_StoredWithItems
                                If objInfo.m_iCourseStatus > 0 Then
                                    If objInfo.m_lCourseBreakColour <> 0 Then
                                        Try
                                            objColor = Color.FromArgb(objInfo.m_lCourseBreakColour)
                                        Catch exp As Exception
                                        End Try
                                    End If
                                End If
                                If objInfo.m_bInactive And m_bFlashOn Then
                                    objColor = m_objTableStatus_Flash
                                End If
                                Exit For
                            Case TablePlanDetRec.TableStatus.eInUseByAnotherClerk
                                objColor = m_objTableStatus_InUse
                                Exit For
                            Case TablePlanDetRec.TableStatus.eOnHold
                                objColor = m_objTableStatus_Holding
                                Exit For
                            Case TablePlanDetRec.TableStatus.eBillPrinted
                                objColor = m_objTableStatus_BillPrinted
                                If objInfo.m_bInactive And m_bFlashOn Then
                                    objColor = m_objTableStatus_Flash
                                End If
                                Exit For
                            Case Else
                                objColor = m_objTableStatus_NotOpen
                        End Select
                    Else
                        objColor = m_objTableStatus_NotOpen
                    End If
                Next
                If Not objRec Is Nothing Then
                    If Not objRec.StatusInfo Is Nothing Then
                        If objRec.StatusInfo.Count = 0 Then
                            ' With no entries, a table whose own status is on hold still shows the
                            ' holding colour.
                            If objRec.m_TableStatus = TablePlanDetRec.TableStatus.eOnHold Then
                                objColor = m_objTableStatus_Holding
                            End If
                        End If
                    End If
                End If
            End If
        End If

        DoDrawTable(objRec, e, x, y, iWidth, iHeight, iSeatWidth, objColor)
        objFont = Nothing
        Try
            Dim objRect As Rectangle = New Rectangle(x, y, iWidth, iHeight)
            Dim objSz As SizeF = New SizeF(iWidth, iHeight)
            Dim szText2 As String = objRec.Caption
            If objRec.m_lJoinedToTableNo > 0 Then
                Dim objJoinedTo As TablePlanDetRec
                ' A joined table shows its master's caption, looked up on the same level; when
                ' there is no such caption, the master's number is shown.
                objJoinedTo = Me.Table(objRec.m_lLevelNo, objRec.m_lJoinedToTableNo, 0)
                If Not objJoinedTo Is Nothing Then
                    szText2 = objJoinedTo.Caption
                Else
                    szText2 = String.Empty
                End If

                If szText2.Length = 0 Then
                    szText2 = objRec.m_lJoinedToTableNo
                End If
            Else
                If szText2.Length = 0 Then
                    szText2 = objRec.m_lTableNo
                End If
            End If
            If m_bShowTrackNameOnTablePlan Then
                If szText.Length > 0 Then
                    szText2 = szText
                End If
            End If
            ' The transfer label overrides the caption, number and track name.
            If objRec.m_bInTransferMode Then
                szText2 = "Transferring"
            End If

            If szText2 <> String.Empty Then
                objFont = cFonts.GetFont(TableFontName, TableFontSize, TableFontStyle)
                If Not objFont Is Nothing Then
                    Dim szTableNo As String = String.Empty
                    Dim szNo As String
                    szNo = objRec.m_lTableNo.ToString
                    If objRec.m_lJoinedToTableNo > 0 Then
                        szNo = objRec.m_lJoinedToTableNo.ToString
                    End If
                    ' The number goes in as a second line only when it differs from the text
                    ' shown: table 12 captioned "Window" can show "12", while a table without a
                    ' caption already shows "12".
                    If szText2 <> szNo Then
                        If ShowTableNoOnTablePlan Then
                            szTableNo = szNo
                        End If
                    End If
                    Theme.cUtils.DrawText(Nothing, Theme.ImagePosition.CentreNoSizing, e, Theme.States.Normal, szText2, objFont, Color.Black, True, objRect, False, szTableNo, String.Empty, Theme.TextAlignment.Centre, Nothing, Nothing)
                End If
            End If
        Catch ex As Exception

        End Try
        If objFont Is Nothing = False Then
            Try
                objFont.Dispose()
            Catch exp As Exception
            End Try
            objFont = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Spaces the seats evenly on an ellipse round the table, its radii half the width or height
    ''' plus half a seat, starting at the top and going clockwise because screen Y grows downward.
    ''' With g Nothing, each seat becomes a record in m_CollZoomedItems instead of being drawn.
    ''' </summary>
    Private Sub DrawSeatsForCircle(ByVal objRec As TablePlanDetRec, ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal iWidth As Integer, ByVal iHeight As Integer, ByVal tc As Color, ByVal iSeatWidth As Integer, ByVal bSelected As Boolean)
        Dim objBrush As Drawing2D.LinearGradientBrush = Nothing, rSeat As Rectangle
        Dim z As Single, xr As Integer, yr As Integer, yrDown As Integer

        Dim colorLeft, colorMid, colorRight As Color

        Dim blend As New Drawing2D.ColorBlend
        If bSelected Then
            colorLeft = modColorFunctions.OverlayMix(modColorFunctions.OpacityMix(Color.DarkGray, tc, 70), Color.DarkGray, 20)
            colorMid = modColorFunctions.OpacityMix(Color.DarkGray, tc, 50)
            colorRight = modColorFunctions.OpacityMix(Color.DarkGray, colorMid, 80)
        Else
            colorLeft = modColorFunctions.OverlayMix(modColorFunctions.OpacityMix(Color.White, tc, 55), Color.White, 60)
            colorMid = modColorFunctions.OpacityMix(Color.White, tc, 55)
            colorRight = modColorFunctions.OpacityMix(Color.Black, colorMid, 15)
        End If
        blend.Colors = New Color() {colorLeft, colorMid, colorRight}
        blend.Positions = New Single() {0.0F, 0.5F, 1.0F}

        'Fill each seat in
        xr = (iSeatWidth / 2)
        yr = (iWidth / 2) + xr
        yrDown = (iHeight / 2) + xr
        Dim objCentre As Point
        ' The centre comes out at the table's centre, since x + yr - xr equals x + iWidth / 2.
        objCentre = New Point(x + yr - xr, y + yrDown - xr)
        z = 360 / objRec.m_iSeatsAccross
        Dim i As Integer
        For i = 0 To objRec.m_iSeatsAccross - 1
            Dim pNew As Point, pY As Point, pTopLeft As Point
            ' Example: 4 seats, width 60, height 40 and seat 10 give radii 35 and 25 and steps of
            ' 90 degrees; seat 1 at -90 degrees has its box at (x + 25, y - 10), just above the
            ' table.
            pNew = LocateByAngleInt(objCentre, z * i - 90, yr)
            pY = LocateByAngleInt(objCentre, z * i - 90, yrDown)
            pTopLeft = New Point(pNew.X - (iSeatWidth / 2), pY.Y - (iSeatWidth / 2))
            rSeat = New Rectangle(pTopLeft.X, pTopLeft.Y, iSeatWidth, iSeatWidth)

            objBrush = New Drawing2D.LinearGradientBrush(rSeat, colorLeft, colorRight, Drawing2D.LinearGradientMode.Horizontal)
            objBrush.InterpolationColors = blend
            If Not g Is Nothing Then
                FillPill(objBrush, rSeat, g)
            Else
                Dim objDet As TablePlanDetRec = New TablePlanDetRec
                objDet.m_X1 = rSeat.X
                objDet.m_Y1 = rSeat.Y
                objDet.m_lWidth = rSeat.Width
                objDet.m_lHeight = rSeat.Height
                objDet.m_bIsSeat = True
                objDet.m_lTableNo = objRec.m_lTableNo
                objDet.m_TblType = TablePlanDetRec.TableType.eCircle
                objDet.m_iSeatNo = i + 1
                objDet.m_lLevelNo = m_iCurrentLevel
                objDet.m_X2 = objDet.m_X1 + objDet.m_lWidth
                objDet.m_Y2 = objDet.m_Y1 + objDet.m_lHeight
                ' Seat records share the table's StatusInfo, so their colour follows that table's
                ' entries.
                objDet.StatusInfo = objRec.StatusInfo
                m_CollZoomedItems.Add(objDet)
            End If
            Try
                objBrush.Dispose()
            Catch exp As Exception
            End Try
            objBrush = Nothing


        Next

    End Sub
    ''' <summary>
    ''' Point Radius away from Location at Angle degrees; 0 degrees points right, and positive
    ''' angles turn clockwise on screen.
    ''' </summary>
    Private Function LocateByAngleInt(ByVal Location As Point, ByVal Angle As Single, ByVal Radius As Single) As Point
        Dim p As New Point
        Dim rads = DegreesToRadians(Angle)
        p.X = CInt(Location.X + CSng((Radius * System.Math.Cos(rads))))
        p.Y = CInt(Location.Y + CSng((Radius * System.Math.Sin(rads))))
        Return p
    End Function

    Private Function DegreesToRadians(ByVal Degrees As Single) As Double
        Return (Degrees * System.Math.PI) / 180.0
    End Function

    ''' <summary>
    ''' Follows DrawTable's seat colour rules without the course-break colour, and an entry with an
    ''' unknown status ends the scan with the not-open colour. The caller disposes the returned
    ''' brush.
    ''' </summary>
    Private Function GetSeatColour(ByVal objSeatRect As Rectangle, ByVal objRec As TablePlanDetRec, ByVal iSeatNo As Integer, ByVal bSelected As Boolean) As Brush
        'Look for seat 
        Dim objColor As Color, br As System.Drawing.Drawing2D.LinearGradientBrush, objInfo As cTablePlanStatusInfo

        objColor = m_objTableStatus_NotOpen
        For Each objInfo In objRec.StatusInfo
            If objInfo.UsesSeat(iSeatNo) Then
                Select Case objInfo.m_eBillStatus
                    Case TablePlanDetRec.TableStatus.eSeated
                        objColor = m_objTableStatus_Stored
                        If objInfo.m_bInactive And m_bFlashOn Then
                            objColor = m_objTableStatus_Flash
                        End If
                        Exit For
                    Case TablePlanDetRec.TableStatus.eSeatedWithItems
                        objColor = m_objTableStatus_StoredWithItems
                        If objInfo.m_bInactive And m_bFlashOn Then
                            objColor = m_objTableStatus_Flash
                        End If
                        Exit For
                    Case TablePlanDetRec.TableStatus.eInUseByAnotherClerk
                        objColor = m_objTableStatus_InUse
                        Exit For
                    Case TablePlanDetRec.TableStatus.eOnHold
                        objColor = m_objTableStatus_Holding
                        Exit For
                    Case TablePlanDetRec.TableStatus.eBillPrinted
                        objColor = m_objTableStatus_BillPrinted
                        If objInfo.m_bInactive And m_bFlashOn Then
                            objColor = m_objTableStatus_Flash
                        End If
                        Exit For
                    Case Else
                        objColor = m_objTableStatus_NotOpen
                        Exit For
                End Select
            End If
        Next
        Dim colorLeft, colorMid, colorRight As Color

        Dim blend As New Drawing2D.ColorBlend
        If bSelected Then
            colorLeft = modColorFunctions.OverlayMix(modColorFunctions.OpacityMix(Color.DarkGray, objColor, 70), Color.DarkGray, 20)
            colorMid = modColorFunctions.OpacityMix(Color.DarkGray, objColor, 50)
            colorRight = modColorFunctions.OpacityMix(Color.DarkGray, colorMid, 80)
        Else
            colorLeft = modColorFunctions.OverlayMix(modColorFunctions.OpacityMix(Color.White, objColor, 55), Color.White, 60)
            colorMid = modColorFunctions.OpacityMix(Color.White, objColor, 55)
            colorRight = modColorFunctions.OpacityMix(Color.Black, colorMid, 15)
        End If

        blend.Colors = New Color() {colorLeft, colorMid, colorRight}
        blend.Positions = New Single() {0.0F, 0.5F, 1.0F}
        br = New Drawing2D.LinearGradientBrush(objSeatRect, colorLeft, colorRight, Drawing2D.LinearGradientMode.Horizontal)
        br.InterpolationColors = blend
        Return br
    End Function
    ''' <summary>
    ''' Lays out seats along the top and bottom, then down both sides. Numbers run top then bottom
    ''' for each column, then left then right for each row: 2 across and 1 down give 1 top-left, 2
    ''' bottom-left, 3 top-right, 4 bottom-right, 5 left and 6 right.
    ''' </summary>
    Private Sub DrawSeatsForRectangle(ByVal objRec As TablePlanDetRec, ByVal g As Graphics, ByVal x As Integer, ByVal y As Integer, ByVal iWidth As Integer, ByVal iHeight As Integer, ByVal iSeatWidth As Integer, ByVal bSelected As Boolean)
        Dim l As Integer, r2 As Rectangle, bTop As Boolean, lPos As Integer, lTopPos As Integer
        Dim objSeatRect As Rectangle, iSeatNo As Integer

        objSeatRect = New Rectangle
        iSeatNo = 1

        If objRec Is Nothing Then
            Return
        End If

        If objRec.m_iSeatsAccross > 0 Then
            'Devide width into parts
            r2 = New Rectangle
            Dim lSpace, lSeatOffset As Integer

            ' Each seat is centred in an equal slot: width 80, 2 seats and seat size 10 give slots
            ' of 40 and an offset of 15, so seats at x + 15 and x + 55.
            lSpace = iWidth / objRec.m_iSeatsAccross
            lSeatOffset = (lSpace - iSeatWidth) / 2
            ' Top seats end at the table's top edge and bottom seats start at its bottom edge, so
            ' they touch the table without overlapping it.
            lTopPos = y - iSeatWidth
            bTop = True
            lPos = x + lSeatOffset
            Dim objBrush As Brush
            For l = 1 To objRec.m_iSeatsAccross
                r2.Height = iSeatWidth
                r2.Width = iSeatWidth
                'Top
                r2.X = lPos
                r2.Y = lTopPos
                If Not g Is Nothing Then
                    objBrush = GetSeatColour(r2, objRec, iSeatNo, bSelected)
                    FillPill(objBrush, r2, g)
                    Try
                        objBrush.Dispose()
                    Catch exp As Exception
                    End Try
                    iSeatNo = iSeatNo + 1
                Else
                    Dim objDet As TablePlanDetRec = New TablePlanDetRec
                    objDet.m_X1 = r2.X
                    objDet.m_Y1 = r2.Y
                    objDet.m_lWidth = r2.Width
                    objDet.m_lHeight = r2.Height
                    objDet.m_bIsSeat = True
                    objDet.m_lTableNo = objRec.m_lTableNo
                    ' Seat records are given the circle type, whatever the table's own shape.
                    objDet.m_TblType = TablePlanDetRec.TableType.eCircle
                    objDet.m_iSeatNo = iSeatNo
                    objDet.m_lLevelNo = m_iCurrentLevel
                    objDet.m_X2 = objDet.m_X1 + objDet.m_lWidth
                    objDet.m_Y2 = objDet.m_Y1 + objDet.m_lHeight
                    objDet.StatusInfo = objRec.StatusInfo
                    iSeatNo = iSeatNo + 1
                    m_CollZoomedItems.Add(objDet)
                End If

                'Bottom
                r2.Y = y + iHeight
                If Not g Is Nothing Then
                    objBrush = GetSeatColour(r2, objRec, iSeatNo, bSelected)
                    FillPill(objBrush, r2, g)
                    Try
                        objBrush.Dispose()
                    Catch exp As Exception
                    End Try
                    iSeatNo = iSeatNo + 1
                Else
                    Dim objDet As TablePlanDetRec = New TablePlanDetRec
                    objDet.m_X1 = r2.X
                    objDet.m_Y1 = r2.Y
                    objDet.m_lWidth = r2.Width
                    objDet.m_lHeight = r2.Height
                    objDet.m_bIsSeat = True
                    objDet.m_lTableNo = objRec.m_lTableNo
                    objDet.m_TblType = TablePlanDetRec.TableType.eCircle
                    objDet.m_iSeatNo = iSeatNo
                    objDet.m_lLevelNo = m_iCurrentLevel
                    objDet.m_X2 = objDet.m_X1 + objDet.m_lWidth
                    objDet.m_Y2 = objDet.m_Y1 + objDet.m_lHeight
                    objDet.StatusInfo = objRec.StatusInfo
                    iSeatNo = iSeatNo + 1
                    m_CollZoomedItems.Add(objDet)
                End If
                lPos = lPos + lSpace


            Next
        End If
        If objRec.m_iSeatsDown > 0 Then
            'Devide width into parts
            r2 = New Rectangle
            Dim lSpace, lSeatOffset As Integer, lLeft As Integer

            ' The same slotting runs down the height, with left seats ending at x and right seats
            ' starting at x + iWidth.
            lSpace = iHeight / objRec.m_iSeatsDown
            lSeatOffset = (lSpace - iSeatWidth) / 2
            lLeft = x - iSeatWidth
            lTopPos = y + lSeatOffset
            For l = 1 To objRec.m_iSeatsDown
                r2.Height = iSeatWidth
                r2.Width = iSeatWidth
                'Left
                r2.X = lLeft
                r2.Y = lTopPos
                If Not g Is Nothing Then
                    Dim objBrush As Brush
                    objBrush = GetSeatColour(r2, objRec, iSeatNo, bSelected)
                    FillPill(objBrush, r2, g)
                    objBrush.Dispose()
                    iSeatNo = iSeatNo + 1
                Else
                    Dim objDet As TablePlanDetRec = New TablePlanDetRec
                    objDet.m_X1 = r2.X
                    objDet.m_Y1 = r2.Y
                    objDet.m_lWidth = r2.Width
                    objDet.m_lHeight = r2.Height
                    objDet.m_bIsSeat = True
                    objDet.m_lTableNo = objRec.m_lTableNo
                    objDet.m_TblType = TablePlanDetRec.TableType.eCircle
                    objDet.m_iSeatNo = iSeatNo
                    objDet.m_lLevelNo = m_iCurrentLevel
                    objDet.m_X2 = objDet.m_X1 + objDet.m_lWidth
                    objDet.m_Y2 = objDet.m_Y1 + objDet.m_lHeight
                    objDet.StatusInfo = objRec.StatusInfo
                    iSeatNo = iSeatNo + 1
                    m_CollZoomedItems.Add(objDet)
                End If


                'Right
                r2.X = x + iWidth
                If Not g Is Nothing Then
                    Dim objBrush As Brush
                    objBrush = GetSeatColour(r2, objRec, iSeatNo, bSelected)
                    FillPill(objBrush, r2, g)
                    objBrush.Dispose()
                    iSeatNo = iSeatNo + 1
                Else
                    Dim objDet As TablePlanDetRec = New TablePlanDetRec
                    objDet.m_X1 = r2.X
                    objDet.m_Y1 = r2.Y
                    objDet.m_lWidth = r2.Width
                    objDet.m_lHeight = r2.Height
                    objDet.m_bIsSeat = True
                    objDet.m_lTableNo = objRec.m_lTableNo
                    objDet.m_TblType = TablePlanDetRec.TableType.eCircle
                    objDet.m_iSeatNo = iSeatNo
                    objDet.m_lLevelNo = m_iCurrentLevel
                    objDet.m_X2 = objDet.m_X1 + objDet.m_lWidth
                    objDet.m_Y2 = objDet.m_Y1 + objDet.m_lHeight
                    objDet.StatusInfo = objRec.StatusInfo
                    iSeatNo = iSeatNo + 1
                    m_CollZoomedItems.Add(objDet)
                End If
                lTopPos = lTopPos + lSpace

            Next
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds and then shows: the snapshot is copied onto the screen Graphics at once rather than
    ''' waiting for a paint.
    ''' </summary>
    Sub SaveNewSnapshot()
        SaveSnapshot()
        DrawPicture(m_objGraphics)
    End Sub
    ''' <summary>
    ''' Rounds both values to the nearest multiple of GridSpacing; negative values snap too, so -4
    ''' with a grid of 10 becomes 0.
    ''' </summary>
    Private Sub SnapToGrid(ByRef X As Integer, ByRef Y As Integer)
        'X
        X = GridSpacing * CInt(X / GridSpacing)
        'Y
        Y = GridSpacing * CInt(Y / GridSpacing)
    End Sub
    ''' <summary>
    ''' While the offscreen bitmap exists, the base background painting is skipped so it doesn't
    ''' erase what is drawn over it.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        If m_bmpOffscreen Is Nothing Then
            MyBase.OnPaintBackground(e)
        End If
    End Sub
    ''' <summary>
    ''' The lock keeps paints from overlapping; an exception ends the paint silently, leaving
    ''' whatever was drawn so far.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        SyncLock m_objPaintLock
            Try
                OnPaintSub(e)
            Catch exp As Exception
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Program mode shows only the snapshot, so changes there appear after SaveSnapshot runs;
    ''' normal mode draws live from the records.
    ''' </summary>
    Private Sub OnPaintSub(ByVal e As PaintEventArgs)

        If m_bProgramMode Then
            DrawPicture(e.Graphics)
        Else
            PaintIt(e.Graphics, e.ClipRectangle)
        End If
    End Sub

    ''' <summary>
    ''' Redraws the whole background, then only those current-level tables whose rectangle meets the
    ''' clip rectangle.
    ''' </summary>
    Private Sub PaintIt(ByVal g As Graphics, ByVal r As Rectangle)
        Dim objTable As TablePlanDetRec, rDet As Rectangle
        Dim objHead As cTablePlanHeadRec
        Try
            objHead = Nothing
            If m_CollHeaders.Contains(CStr(m_iCurrentLevel)) = True Then
                objHead = m_CollHeaders(CStr(m_iCurrentLevel))
            End If
            If objHead Is Nothing = False Then
                'Fill the rectangle with the image
                If Not objHead.Image Is Nothing Then
                    modColorFunctions.DrawImage(objHead.Image, Me.ClientRectangle, g, True)
                Else
                    g.Clear(Me.BackColor)
                End If
            Else
                g.Clear(Me.BackColor)
            End If
            If m_CollTables Is Nothing = False Then
                For Each objTable In m_CollTables
                    If Not objTable Is Nothing Then
                        If objTable.m_lLevelNo = m_iCurrentLevel Then
                            rDet.X = objTable.m_X1
                            rDet.Y = objTable.m_Y1
                            rDet.Width = objTable.m_lWidth
                            rDet.Height = objTable.m_lHeight
                            If r.IntersectsWith(rDet) = True Then
                                DrawTable(objTable, g, objTable.m_X1, objTable.m_Y1, objTable.m_lWidth, objTable.m_lHeight, m_iSeatSize)
                            End If

                        End If
                    End If
                Next
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Creates the screen Graphics and starts the worker thread before the control styles are set,
    ''' so the thread runs from construction on.
    ''' </summary>
    Public Sub New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Destroy any objects
        If m_objGraphics Is Nothing = False Then
            Try
                m_objGraphics.Dispose()
            Catch exp As Exception
            End Try
            m_objGraphics = Nothing
        End If
        ' The shared cancel image is loaded by the first instance; a failure leaves it Nothing,
        ' and the next instance tries again.
        If m_objCancelBMP Is Nothing Then
            Try
                m_objCancelBMP = cImageCache.LoadResource(My.Resources.CancelBMP)
            Catch exp As Exception
                m_objCancelBMP = Nothing
            End Try
        End If
        Try
            m_objGraphics = Me.CreateGraphics
        Catch exp As Exception
            m_objGraphics = Nothing
        End Try
        'This thread simply handles inactive tables
        m_InactiveThread = New Thread(AddressOf DoInactiveThread)
        m_InactiveThread.Name = "DoInactiveThread"
        m_InactiveThread.Priority = ThreadPriority.BelowNormal
        m_InactiveThread.Start()

        ' Double buffering and doing all painting in WM_PAINT keep the normal-mode redraws from
        ' flickering.
        SetStyle(ControlStyles.Selectable Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    End Sub
    ''' <summary>
    ''' Returns the live collection itself; seat records built when the seat routines run with no
    ''' Graphics are appended to it.
    ''' </summary>
    ReadOnly Property GetZoomedSeats() As Microsoft.VisualBasic.Collection
        Get
            Return m_CollZoomedItems
        End Get
    End Property

    ReadOnly Property SelectedTable() As TablePlanDetRec
        Get
            Return m_objCurrentSelectedTable
        End Get
    End Property

    ''' <summary>
    ''' Searches level lLevelNo and stops at the first table with that number.
    ''' </summary>
    Public Sub SetDisabled(ByVal lLevelNo As Long, ByVal lTableNo As Long, ByVal bDisabled As Boolean, ByVal bInvalidate As Boolean)
        Dim objTable As TablePlanDetRec
        If m_CollTables Is Nothing = False Then
            Try
                For Each objTable In m_CollTables
                    If objTable Is Nothing = False Then
                        If objTable.m_lLevelNo = lLevelNo Then
                            If objTable.m_lTableNo = lTableNo Then
                                SetDisabled(objTable, bDisabled, bInvalidate)
                                Exit For
                            End If
                        End If
                    End If
                Next
            Catch exp As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Only a change of state for a table on the current level repaints, and then the whole control
    ''' is invalidated.
    ''' </summary>
    Public Sub SetDisabled(ByRef objTable As TablePlanDetRec, ByVal bDisabled As Boolean, ByVal bInvalidate As Boolean)
        If objTable Is Nothing = False Then
            If objTable.m_bTableDisabled <> bDisabled Then
                objTable.m_bTableDisabled = bDisabled
                If objTable.m_lLevelNo = Me.CurrentLevel Then
                    If bInvalidate Then
                        SafeInvalidate()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Invalidates the table's current area without rebuilding the program-mode snapshot.
    ''' </summary>
    Public Sub UpdateTable(ByVal objTable As TablePlanDetRec)
        'Called by setup
        SafeInvalidateRect(New Rectangle(objTable.m_X1, objTable.m_Y1, objTable.m_lWidth, objTable.m_lHeight))
    End Sub
    ''' <summary>
    ''' Recomputes the live coordinates of current-level tables as originals times control size over
    ''' the header's stored size, so a level designed 800 wide shown 1200 wide scales by 1.5. In
    ''' program mode tables are then forced to at least two grid steps each way and kept inside the
    ''' control.
    ''' </summary>
    Private Sub ScaleIt()
        Dim objTable As TablePlanDetRec, dXScale As Double, dYScale As Double
        If m_PicX <> ClientRectangle.Width Or m_PicY <> ClientRectangle.Height Or Not m_objCurrentHeader Is Nothing Then
            ' A zero reference size would divide by zero, so it becomes 1.
            If m_PicX = 0 Then
                m_PicX = 1
            End If
            If m_PicY = 0 Then
                m_PicY = 1
            End If
            dXScale = Width / m_PicX
            dYScale = Height / m_PicY
            If Not m_objCurrentHeader Is Nothing Then
                'This can occur when we reload a table plan - if it equals what we are using, reset scale to 1 so that we can reset back to original size.
                If Width = m_objCurrentHeader.m_ScreenWidth And Height = m_objCurrentHeader.m_ScreenHeight Then
                    dXScale = 1
                    dYScale = 1
                End If
            End If
            If m_CollTables Is Nothing = False Then
                Try
                    For Each objTable In m_CollTables
                        If objTable Is Nothing = False Then
                            If objTable.m_lLevelNo = m_iCurrentLevel Then
                                ' Originals below 1 are raised to 1 before scaling.
                                If objTable.m_OriginalX1 < 1 Then
                                    objTable.m_OriginalX1 = 1
                                End If
                                If objTable.m_OriginalY1 < 1 Then
                                    objTable.m_OriginalY1 = 1
                                End If
                                objTable.m_X1 = objTable.m_OriginalX1 * dXScale
                                objTable.m_X2 = objTable.m_OriginalX2 * dXScale
                                objTable.m_Y1 = objTable.m_OriginalY1 * dYScale
                                objTable.m_Y2 = objTable.m_OriginalY2 * dYScale
                                objTable.m_lHeight = objTable.m_Y2 - objTable.m_Y1
                                objTable.m_lWidth = objTable.m_X2 - objTable.m_X1
                            End If
                        End If
                    Next
                Catch exp As Exception
                End Try
            End If
        End If
        If m_bProgramMode Then
            If m_CollTables Is Nothing = False Then
                For Each objTable In m_CollTables
                    If objTable Is Nothing = False Then
                        If objTable.m_lLevelNo = m_iCurrentLevel Then
                            If objTable.m_lWidth < (GridSpacing * 2) Then
                                objTable.m_lWidth = (GridSpacing * 2)
                                objTable.m_X2 = objTable.m_X1 + objTable.m_lWidth
                            End If
                            If objTable.m_lHeight < (GridSpacing * 2) Then
                                objTable.m_lHeight = (GridSpacing * 2)
                                objTable.m_Y2 = objTable.m_Y1 + objTable.m_lHeight
                            End If
                            If objTable.m_X1 < 1 Then
                                objTable.m_X1 = 1
                            End If
                            If objTable.m_Y1 < 1 Then
                                objTable.m_Y1 = 1
                            End If
                            ' The table is pulled back inside with a 1 px margin. With width 800
                            ' and a table 100 wide at X1 750, X1 becomes 699. X2 and Y2 follow,
                            ' so the hit tests match the drawing.
                            If objTable.m_X1 + objTable.m_lWidth > Width Then objTable.m_X1 = Width - objTable.m_lWidth - 1
                            If objTable.m_Y1 + objTable.m_lHeight > Height Then objTable.m_Y1 = Height - objTable.m_lHeight - 1
                            objTable.m_X2 = objTable.m_X1 + objTable.m_lWidth
                            objTable.m_Y2 = objTable.m_Y1 + objTable.m_lHeight
                        End If
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Drops surfaces sized for the old size, rescales, and in program mode rebuilds the snapshot
    ''' at the new client size, since SaveSnapshot allocates the buffer only when it is Nothing.
    ''' </summary>
    Private Sub TablePlan_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If Not m_bmpOffscreen Is Nothing Then
            If m_bmpOffscreen.Size <> Me.Size Then
                Try
                    m_bmpOffscreen.Dispose()
                Catch exp As Exception
                End Try
                m_bmpOffscreen = Nothing
            End If
        End If
        If m_objGraphics Is Nothing = False Then
            ' The screen Graphics is replaced only when both height and width differ from the last
            ' recorded size.
            If m_objLastSize.Height <> Me.Height And m_objLastSize.Width <> Me.Width Then
                Try
                    m_objGraphics.Dispose()
                Catch exp As Exception
                End Try
                m_objGraphics = Nothing
                m_objLastSize.Height = Me.Height
                m_objLastSize.Width = Me.Width
            End If
        End If
        If m_objGraphics Is Nothing = True Then
            Try
                m_objGraphics = Me.CreateGraphics
            Catch exp As Exception
                m_objGraphics = Nothing
            End Try
        End If

        ScaleIt()
        If m_bProgramMode Then
            If m_BufferBitmap Is Nothing = False Then
                Try
                    m_BufferBitmap.Dispose()
                Catch exp As Exception
                End Try
                m_BufferBitmap = Nothing
            End If
            SaveNewSnapshot()
        End If
    End Sub

End Class
End Namespace
