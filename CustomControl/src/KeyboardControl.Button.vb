' Builds and paints a touch keyboard control and defines the per-key data class it draws from. The
' constructor gives every field a starting value, creates brushes and string formats, hooks touch
' handling to the window handle, and loads the arrow, padlock and cancel images only while those
' fields are still empty. Painting goes through OnPaint, which holds a lock and either draws
' straight onto the screen graphics or renders into a reused off-screen bitmap and copies it
' across. Resize throws that bitmap away when the size no longer matches, so the next paint builds
' a new one. A stock timer flips a flash flag and repaints low-stock keys on the current page. The
' nested cButton stores each key's cell span, position, text, image, security codes and sale data,
' and several of its setters raise a change flag only when the value really differs.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports CustomControl.Theme

Namespace CustomControl
Partial Public Class KeyboardControl
    Inherits Control

    ''' <summary>
    ''' Every field is set before InitializeComponent and the touch hookup run, so later code never
    ''' meets an unset field. Each GDI+ object is created inside its own Try, so one failure leaves
    ''' only that field Nothing and the rest of construction still runs. The string formats made
    ''' here are configured further down without a null check.
    ''' </summary>
    Public Sub New()
        m_KeyboardPages = New Hashtable
        m_bSuspendUpdate = False
        m_lSuspendPaintCount = 0
        m_iResetKeyPadAfterSeconds = 0
        ' The default grid is three keys across by three keys down.
        m_iKEYS_ACCROSS = 3
        m_iKEYS_DOWN = 3
        m_bUseDoubleBuffer = True
        ' New Color(10) allocates eleven slots, indices 0 to 10. Only indices 0 to 5 are filled at
        ' the end of the constructor.
        m_ArrayCols = New Color(10) {}
        m_objCurrKey = Nothing
        DEFAULT_FONT = cFonts.DefaultFontName()
        m_ButtonTheme = fsButton.Themes.SoftTouch
        m_HeaderTheme = fsButton.Themes.SoftTouch
        m_objHeaderBitMapImage = Nothing
        m_Timer = Nothing
        m_StockQtyFlashTimer = Nothing
        m_objPaintLock = New Object
        m_bHilightEnabled = True
        m_bSmallDevice = False
        ' The title bar and the page scroll area both start at a size of 40.
        m_iTitleHeight = 40
        m_iPageScrollSize = 40
        m_bShowTextPane = False
        m_objTextPaneText = String.Empty
        m_bPassword = False
        m_HeaderText = String.Empty
        m_szPaneText1 = String.Empty
        m_szPaneText2 = String.Empty
        m_bShowTitleBar = True
        m_DefaultButtonColor = Color.LightGray
        m_DefaultFontColor = Color.Black
        m_DefaultFontColorBrush = Nothing
        m_bShowInuseKeys = False
        m_bOutlineStickeyKeys = False
        m_objDisabledKeysLock = New Object
        m_CollDisabledKeys = New Collection
        m_CollStockQtyKeys = New Hashtable
        m_collNotificationKeys = New Hashtable
        m_collVideoFiles = New Hashtable
        m_CollKeysToDelete = New Hashtable
        m_bmpOffscreen = Nothing
        m_objBackImage = Nothing
        m_BeepDisabled = False
        m_szDefaultFontName = String.Empty
        m_eImageScaleMode = eImageScaleMode.eNone
        m_objTextPaneText = String.Empty
        m_bKeyboardGroupsKeyboard = False
        ' The default header background is the RGB colour 172, 168, 153.
        m_HeaderBackColour = Color.FromArgb(172, 168, 153)
        m_HeaderTextColour = Color.Black
        m_objHeaderBrush = Nothing
        m_HeaderFontName = String.Empty
        m_objBlackBrush = Nothing
        m_objHeaderFormat = Nothing
        m_objHomeButton = Nothing
        m_arrHeaderButtons = New ArrayList
        ' StringAlignment.Far puts the home button at the far end of the header.
        m_eHomeButtonLocation = StringAlignment.Far
        m_szImageFolder = String.Empty
        m_eShowPageScrollKeys = ePageScrollPos.eNone
        ' New cButton(2) gives three slots for page keys, indices 0 to 2.
        m_objPageKeys = New cButton(2) {}
        m_bStockQtyFlashStatus = False
        m_MouseEventsDisabled = False
        m_szEnableDragAwayKey = String.Empty
        m_bIgnoreSetStickeyKey = False

        ' A failed brush creation is swallowed, so the field keeps the Nothing it was given above.
        Try
            m_DefaultFontColorBrush = New SolidBrush(m_DefaultFontColor)
        Catch ex As Exception
        End Try
        Try
            m_objHeaderBrush = New SolidBrush(m_HeaderTextColour)
        Catch ex As Exception
        End Try
        Try
            m_objBlackBrush = New SolidBrush(Color.Black)
        Catch ex As Exception
        End Try
        Try
            m_objHeaderFormat = New StringFormat(StringFormatFlags.NoWrap)
        Catch ex As Exception
        End Try
        Try
            m_sRightFmt = New StringFormat
        Catch ex As Exception
        End Try
        Try
            m_sLeftFmt = New StringFormat
        Catch ex As Exception
        End Try

        ' The control's own bitmap buffering is switched off here, even though it was set to True
        ' above. With OptimizedDoubleBuffer and AllPaintingInWmPaint, the framework buffers the
        ' output, and DoOnPaintMessage takes its direct PaintIt branch.
        m_bUseDoubleBuffer = False
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)

        ' This call is required by the designer.
        InitializeComponent()

        ' Reading Me.Handle creates the window handle if none exists yet, so touch events are
        ' registered on a real window from construction onward.
        NativeMethods.HandleTouchEvents(Me.Handle)

        ' Add any initialization after the InitializeComponent() call.
        If m_objLeftBMP Is Nothing Then
            Try
                m_objLeftBMP = cImageCache.LoadResource(My.Resources.Left)
            Catch ex As Exception
                m_objLeftBMP = Nothing
            End Try
        End If

        If m_objRightBMP Is Nothing Then
            Try
                m_objRightBMP = cImageCache.LoadResource(My.Resources.Right)
            Catch ex As Exception
                m_objRightBMP = Nothing
            End Try
        End If

        ' This check uses an empty Then branch. The effect is the same as the checks above: load
        ' only when the field is empty.
        If Not m_objPadLockBMP Is Nothing Then
        Else
            Try
                m_objPadLockBMP = cImageCache.LoadResource(My.Resources.PadLock)
            Catch ex As Exception
                m_objPadLockBMP = Nothing
            End Try
        End If

        If Not m_objCancelBMP Is Nothing Then
        Else
            Try
                m_objCancelBMP = cImageCache.LoadResource(My.Resources.CancelBMP)
            Catch ex As Exception
                m_objCancelBMP = Nothing
            End Try
        End If

        ' The right format anchors text to the bottom-right corner and trims it with an ellipsis
        ' when it does not fit.
        m_sRightFmt.LineAlignment = StringAlignment.Far
        m_sRightFmt.Alignment = StringAlignment.Far
        m_sRightFmt.Trimming = StringTrimming.EllipsisCharacter

        ' The left format keeps text on one line, aligned left and centred vertically.
        m_sLeftFmt.Alignment = StringAlignment.Near
        m_sLeftFmt.FormatFlags = StringFormatFlags.NoWrap
        m_sLeftFmt.LineAlignment = StringAlignment.Center


        ' In design mode the keyboard is drawn once here with the arguments False, 0 and 1.
        If Me.DesignMode Then
            DrawKeyboard(False, 0, 1)
        End If
        ' These six colours fill indices 0 to 5 of the eleven-slot array. The blue shades sit in
        ' the middle of the sequence and the yellow shades at both ends.
        m_ArrayCols(0) = Color.Yellow
        m_ArrayCols(1) = Color.LightYellow
        m_ArrayCols(2) = Color.LightBlue
        m_ArrayCols(3) = Color.Blue
        m_ArrayCols(4) = Color.LightBlue
        m_ArrayCols(5) = Color.LightYellow
        m_bHasLevelKey = False
        m_bHasHomeKey = False
        ' This is set after the format object was created near the top; header text is then
        ' centred vertically.
        m_objHeaderFormat.LineAlignment = StringAlignment.Center

    End Sub

    Private Sub KeyboardControl_EnabledChanged(sender As Object, e As System.EventArgs) Handles Me.EnabledChanged

    End Sub

    ''' <summary>
    ''' While a drag is running, this handler checks whether the left button has been released. If
    ''' so, it builds a left-button MouseEventArgs at the cursor position, converted to client
    ''' coordinates with zero clicks and zero delta, and passes it to OnMouseUp. This way the
    ''' control's own release handling still runs when a drag ends.
    ''' </summary>
    Private Sub KeyboardControl_QueryContinueDrag(sender As Object, e As System.Windows.Forms.QueryContinueDragEventArgs) Handles Me.QueryContinueDrag


        If Control.MouseButtons <> MouseButtons.Left Then
            Dim pt As Point = Me.PointToClient(Cursor.Position)
            Dim br As Boolean = pt.X > 0 And pt.Y > 0

            Dim objMouseArgs As New MouseEventArgs(MouseButtons.Left, 0, pt.X, pt.Y, 0)
            Me.OnMouseUp(objMouseArgs)
        End If

    End Sub

    ''' <summary>
    ''' When the size changes, the off-screen bitmap of the old size is disposed and cleared.
    ''' DoOnPaintMessage then creates a new one at the new client size on the next buffered paint.
    ''' CalcKeyDimensions runs on every resize, even when no bitmap exists, so key sizes always
    ''' follow the control size.
    ''' </summary>
    Private Sub KeyboardControl_Resize(sender As System.Object, e As System.EventArgs) Handles Me.Resize


        If m_bmpOffscreen IsNot Nothing Then
            ' A resize to the same size keeps the existing bitmap, which avoids a needless
            ' reallocation.
            If m_bmpOffscreen.Size <> Me.Size Then
                Try
                    m_bmpOffscreen.Dispose()
                Catch ex As Exception

                End Try
                m_bmpOffscreen = Nothing
            End If
        End If

        Me.CalcKeyDimensions()


    End Sub

    ''' <summary>
    ''' The base background fill runs only while no off-screen bitmap exists. When buffering is
    ''' active, the bitmap is cleared and copied over the client area anyway, so the base fill is
    ''' skipped and the area is not painted twice.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(pevent As PaintEventArgs)
        If m_bmpOffscreen Is Nothing Then
            Try
                MyBase.OnPaintBackground(pevent)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ' Used on paint events to call the appropriate method.
    Private Sub DoOnPaintMessage(ByVal e As PaintEventArgs)
        ' The buffered path creates the bitmap lazily at client size, then clears it with the back
        ' colour and parent context from ClearControlBackground. PaintIt draws into the bitmap,
        ' and the whole bitmap is drawn onto the screen graphics. The offscreen Graphics is
        ' disposed on each paint, while the bitmap is kept for reuse. When updates are suspended,
        ' nothing is drawn at all.
        Dim offScreenGraphics As Graphics
        'Call PaintIt every time so we can set debug breakpoints there

        If Me.m_bSuspendUpdate Then Exit Sub

        If m_bUseDoubleBuffer Then

            ' The bitmap is created only once and lives until Resize discards it after a size
            ' change.
            If m_bmpOffscreen Is Nothing Then
                Try
                    m_bmpOffscreen = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height)
                Catch ex As Exception


                End Try
            End If

            Try
                offScreenGraphics = Graphics.FromImage(m_bmpOffscreen)
            Catch ex As Exception
                offScreenGraphics = Nothing
            End Try

            modColorFunctions.ClearControlBackground(offScreenGraphics, Me.BackColor, Me.Parent, Me.Bounds)

            ' The clip rectangle is passed through, so PaintIt can limit its work to the
            ' invalidated area, while the full bitmap is still copied to the screen.
            PaintIt(offScreenGraphics, e.ClipRectangle)
            modColorFunctions.DrawImage(e.Graphics, m_bmpOffscreen)

            offScreenGraphics.Dispose()
            offScreenGraphics = Nothing
        Else
            PaintIt(e.Graphics, e.ClipRectangle)
        End If

    End Sub

    ''' <summary>
    ''' Painting is serialized on m_objPaintLock, so two paint passes, or any other code locking the
    ''' same object, cannot interleave with drawing. Any exception is swallowed, so a failing paint
    ''' does not escape into the message loop. MyBase.OnPaint is not called, so handlers attached to
    ''' the Paint event are not raised.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        SyncLock (m_objPaintLock)
            Try
                Me.DoOnPaintMessage(e)
            Catch ex As Exception

            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' While the control is visible, the timer is stopped during the work and restarted afterwards,
    ''' so a slow pass over the keys cannot overlap the next tick. The restart happens only when
    ''' m_iMinStockQty is above zero. With a limit of zero or below, the first visible tick leaves
    ''' the timer stopped. When the control is hidden, the timer is stopped as well.
    ''' </summary>
    Private Sub m_StockQtyFlashTimer_Tick(sender As Object, e As System.EventArgs) Handles m_StockQtyFlashTimer.Tick
        Dim bVisible As Boolean = False
        Try
            bVisible = Me.Visible
        Catch ex As Exception
            bVisible = False
        End Try

        If bVisible Then
            If m_StockQtyFlashTimer IsNot Nothing Then
                m_StockQtyFlashTimer.Enabled = False
            End If
            If m_iMinStockQty > 0 Then
                ' The flash flag flips on each tick. The paint code can then draw low-stock keys
                ' in alternating states.
                m_bStockQtyFlashStatus = Not m_bStockQtyFlashStatus
                If m_objCurrentPage IsNot Nothing Then
                    Try
                        Dim objButton As cButton
                        For Each objEntry As DictionaryEntry In m_objCurrentPage.m_CollKeys
                            objButton = CType(objEntry.Value, cButton)
                            ' A key counts as low stock when stock tracking is on and its quantity
                            ' is at or below the limit. For example, with a limit of 5, a key
                            ' holding 3 is repainted and a key holding 6 is not.
                            If objButton IsNot Nothing AndAlso objButton.StockEnabled AndAlso objButton.StockQty <= m_iMinStockQty Then
                                ' The invalidated area spans the key's cells times the control's
                                ' key size. For example, a key two cells across and one down, with
                                ' KeyWidth 80 and KeyHeight 60, repaints 160 by 60 starting at
                                ' xPos, yPos.
                                SafeInvalidateRect(New Rectangle(objButton.xPos, objButton.yPos, objButton.KeysRight * KeyWidth, objButton.KeysDown * KeyHeight), False)
                            End If
                        Next
                    Catch ex As Exception

                    End Try
                End If
                If m_StockQtyFlashTimer IsNot Nothing Then
                    m_StockQtyFlashTimer.Enabled = True
                End If
            End If
        ElseIf m_StockQtyFlashTimer IsNot Nothing Then
            m_StockQtyFlashTimer.Enabled = False
        End If
    End Sub


    Partial Public Class cButton
        ''' <summary>
        ''' This flag is raised by the setters of text, offset, modifier, prompt group, span, image
        ''' position, button group, security fields and the image file name, but only when the new
        ''' value differs from the stored one.
        ''' </summary>
        Private m_bChanged As Boolean
        Private m_ThemeColour As Color

        Private m_TextColour As Color

        Private m_eNumType As enumKeyTypes
        Private m_KeyOffset As Long
        Private m_iModifier As Integer
        Private m_iPromptGroup As Integer
        Private m_lCountDownGroup As Long
        Private m_KeysRight As Integer
        Private m_KeysDown As Integer
        Private m_szFontName As String
        Private m_lFuncData As Long
        Private m_szFontSize As Single
        Private m_eFontStyle As FontStyle
        Private m_Image As Image
        Private ReadOnly m_DefaultColor As Color


        Private m_iCol As Integer
        Private m_iRow As Integer

        Private m_bHilight As Boolean
        Private m_fsState As Theme.States

        Private m_szSecurityGroupsFlag As String
        Private m_szSecurityEnabled As Boolean

        Private m_szBottomLeftText As String
        Private m_arrTopRightImages As Hashtable

        Private m_szUserID As String
        Private m_szBottomRightText As String
        Private m_dStockQty As Double
        Private m_iNotificationQty As Integer
        Private m_ID As Long
        ''' <summary>
        ''' X and Y of this rectangle hold the key's pixel position. Its Width and Height are
        ''' overwritten from the cell span each time Rect is read.
        ''' </summary>
        Private m_Rect As Rectangle
        Private m_SingleKeyHeight As Integer
        Private m_SingleKeyWidth As Integer
        ''' <summary>
        ''' This is the gap between adjacent cells. A key spanning several cells includes the gaps
        ''' between those cells in its size.
        ''' </summary>
        Private m_KeyGap As Integer
        Private m_bStickyKey As Boolean
        Private m_bHiglightIfDown As Boolean
        Private m_bRepeatKey As Boolean

        Private m_lButtonGroup As Long
        Private m_lPushKeyGroup As Long
        Private m_bPushKey As Boolean

        Private m_iMultiQty As Integer

        Private ReadOnly m_lKeyboardNo As Long
        Private m_szItemData As String
        Private ReadOnly m_eKeyboardType As eKeyBoardType
        Private m_bSizeToFit As Boolean
        Private m_dPrice As Decimal
        Private m_bOverridePrice As Boolean
        Private m_iPriceLevel As Integer
        Private m_bIgnoreCondiments As Boolean
        Private m_lPrintGroup As Long
        Private m_iQuantity As Integer

        ''' <summary>
        ''' This default indexed property is true only when the key spans at least one cell in each
        ''' direction, has a nonzero KeyOffset, and is neither a page key nor an unassigned key with
        ''' empty text. When bFunctionBar is set, a condiment list with empty text is excluded as
        ''' well. Emptiness is tested on KeyText, which includes any quantity prefix. For example,
        ''' an unassigned key with MultiQty 2 and no text reads as "2x" and is still included.
        ''' </summary>
        Default Public ReadOnly Property HandHeldIncludeKey(bFunctionBar As Boolean) As Boolean
            Get
                Dim br As Boolean = False

                If KeysDown > 0 And KeysRight > 0 Then
                    br = True
                End If
                If br Then
                    'Add condition that the function isnt 0=none
                    If KeyOffset = 0 Then
                        br = False
                    End If
                End If

                If bFunctionBar Then
                    If br Then
                        If KeyText.Length = 0 And m_eNumType = enumKeyTypes.CondimentList Then
                            br = False
                        End If
                    End If
                End If


                If br Then
                    If KeyText.Length = 0 And m_eNumType = enumKeyTypes.UnAssigned Then
                        br = False
                    End If
                End If
                If br Then
                    If m_eNumType = enumKeyTypes.PageKeys Then
                        br = False
                    End If
                End If
                Return br
            End Get
        End Property

        Public Property DontDisableKeyboard() As Boolean
            Get
                Return m_bDontDisableKeyboard
            End Get
            Set(value As Boolean)
                m_bDontDisableKeyboard = value
            End Set
        End Property

        Public Property Quantity() As Integer
            Get
                Return m_iQuantity
            End Get
            Set(value As Integer)
                m_iQuantity = value
            End Set
        End Property

        Public ReadOnly Property PageNo() As Long
            Get
                Return m_iPageNo
            End Get
        End Property

        Public ReadOnly Property KeyboardNo() As Long
            Get
                Return m_lKeyboardNo
            End Get
        End Property

        Public Property HasDrawn As Boolean
            Get
                Return m_bHasDrawn
            End Get
            Set(value As Boolean)
                m_bHasDrawn = value
            End Set
        End Property

        Public Property PriceLevel As Integer
            Get
                Return m_iPriceLevel
            End Get
            Set(value As Integer)
                m_iPriceLevel = value
            End Set
        End Property

        Public Property PrintGroup As Long
            Get
                Return m_lPrintGroup
            End Get
            Set(value As Long)
                m_lPrintGroup = value
            End Set
        End Property

        Public Property IgnoreCondiments As Boolean
            Get
                Return m_bIgnoreCondiments
            End Get
            Set(value As Boolean)
                m_bIgnoreCondiments = value
            End Set
        End Property

        Public Property OverridePrice As Boolean
            Get
                Return m_bOverridePrice
            End Get
            Set(value As Boolean)
                m_bOverridePrice = value
            End Set
        End Property

        Public Property Price As Decimal
            Get
                Return m_dPrice
            End Get
            Set(value As Decimal)
                m_dPrice = value
            End Set
        End Property

        Public Property SizeToFit As Boolean
            Get
                Return m_bSizeToFit
            End Get
            Set(value As Boolean)
                m_bSizeToFit = value
            End Set
        End Property

        Public Property MultiQty As Integer
            Get
                Return m_iMultiQty
            End Get
            Set(value As Integer)
                m_iMultiQty = value
            End Set
        End Property
        ''' <summary>
        ''' The change flag is raised only when the value actually changes.
        ''' </summary>
        Public Property UseItemDescription() As Boolean
            Get
                Return m_bUseItemDescription
            End Get
            Set(value As Boolean)
                If m_bUseItemDescription <> value Then
                    m_bUseItemDescription = value
                    m_bChanged = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Hiding or showing a key does not raise the change flag.
        ''' </summary>
        Public Property KeyHidden() As Boolean
            Get
                Return m_bKeyHidden
            End Get
            Set(value As Boolean)
                If m_bKeyHidden <> value Then
                    m_bKeyHidden = value
                End If
            End Set
        End Property

        Public Property RepeatKey() As Boolean
            Get
                Return m_bRepeatKey
            End Get
            Set(value As Boolean)
                m_bRepeatKey = value
            End Set
        End Property

        Public Property PushKeyGroup() As Long
            Get
                Return m_lPushKeyGroup
            End Get
            Set(value As Long)
                m_lPushKeyGroup = value
            End Set
        End Property

        Public Property PushKey() As Boolean
            Get
                Return m_bPushKey
            End Get
            Set(value As Boolean)
                m_bPushKey = value
            End Set
        End Property

        Public Property StickyKey() As Boolean
            Get
                Return m_bStickyKey
            End Get
            Set(value As Boolean)
                m_bStickyKey = value
            End Set
        End Property
        Public Property HiglightIfDown() As Boolean
            Get
                Return m_bHiglightIfDown
            End Get
            Set(value As Boolean)
                m_bHiglightIfDown = value
            End Set
        End Property

        ''' <summary>
        ''' The width is the cells across times the single key width, plus one gap between each pair
        ''' of cells; the height is worked out the same way. For example, 2 across and 3 down, with
        ''' an 80 by 60 cell and a gap of 4, give 164 by 188. The result is written back into
        ''' m_Rect, so Height read after Rect returns the computed value.
        ''' </summary>
        Public ReadOnly Property Rect() As Rectangle
            Get

                Dim iFuncScrollWidth As Integer = 0
                Dim iFuncScrollHeight As Integer = 0
                If m_KeysDown > 1 Then
                    iFuncScrollHeight = m_KeyGap * (m_KeysDown - 1)
                End If
                If m_KeysRight > 1 Then
                    iFuncScrollWidth = m_KeyGap * (m_KeysRight - 1)
                End If
                m_Rect.Height = (m_SingleKeyHeight * m_KeysDown) + iFuncScrollHeight
                m_Rect.Width = (m_SingleKeyWidth * m_KeysRight) + iFuncScrollWidth
                Return m_Rect
            End Get
        End Property

        Public Property SingleKeyHeight() As Integer
            Get
                Return m_SingleKeyHeight
            End Get
            Set(value As Integer)
                m_SingleKeyHeight = value
            End Set
        End Property

        Public Property SingleKeyWidth() As Integer
            Get
                Return m_SingleKeyWidth
            End Get
            Set(value As Integer)
                m_SingleKeyWidth = value
            End Set
        End Property


        Public Property KeyGap() As Integer
            Get
                Return m_KeyGap
            End Get
            Set(value As Integer)
                m_KeyGap = value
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
        Public ReadOnly Property ImageFileName As String
            Get
                If m_szImageFileName Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szImageFileName
                End If
            End Get
        End Property
        ''' <summary>
        ''' Whether a key shows a video depends only on the file type reported for ImageFileName.
        ''' </summary>
        Public ReadOnly Property isVideo As Boolean
            Get
                If cFileItem.GetFileType(Me.ImageFileName) = cFileItem.eFileType.eVideo Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property
        ''' <summary>
        ''' The method does nothing when the name is unchanged. VB string comparison treats Nothing
        ''' and an empty string as equal here. A nonempty image name is looked up under the
        ''' Images\Keyboard\ subfolder of szAppFolder, which is concatenated directly, so
        ''' szAppFolder must already end with a path separator. A video name leaves m_Image as it
        ''' was, while Nothing or an empty name clears it.
        ''' </summary>
        Public Sub SetImageFileName(ByVal szAppFolder As String, ByVal szImageFileName As String)
            If m_szImageFileName <> szImageFileName Then
                m_szImageFileName = szImageFileName
                If Not m_szImageFileName Is Nothing Then
                    If m_szImageFileName.Length > 0 Then
                        If Not Me.isVideo Then
                            m_Image = cImageCache.FindImage(szAppFolder & "Images\Keyboard\" & m_szImageFileName, True)
                        End If
                    Else
                        m_Image = Nothing
                    End If
                Else
                    m_Image = Nothing
                End If
                m_bChanged = True
            End If
        End Sub

        ''' <summary>
        ''' The change flag is raised only when the group number actually changes.
        ''' </summary>
        Public Property ButtonGroup As Long

            Get
                Return m_lButtonGroup

            End Get
            Set(value As Long)

                If m_lButtonGroup <> value Then
                    m_lButtonGroup = value
                    m_bChanged = True
                End If
            End Set
        End Property
        Public Property FontSize() As Single
            Get
                Return m_szFontSize
            End Get
            Set(value As Single)
                m_szFontSize = value
            End Set
        End Property

        Public Property FontName() As String
            Get
                If m_szFontName Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szFontName
                End If
            End Get
            Set(value As String)
                m_szFontName = value
            End Set
        End Property
        Public Property DatabaseID() As Long
            Get
                Return m_ID
            End Get
            Set(value As Long)
                m_ID = value
            End Set
        End Property

        Public Property StockEnabled() As Boolean
            Get
                Return m_bStockEnabled
            End Get
            Set(value As Boolean)
                m_bStockEnabled = value
            End Set
        End Property
        ''' <summary>
        ''' Stock changes do not raise the change flag. The low-stock flashing reads StockQty
        ''' directly on each timer tick.
        ''' </summary>
        Public Property StockQty() As Double
            Get
                Return m_dStockQty
            End Get
            Set(value As Double)
                If value <> m_dStockQty Then
                    m_dStockQty = value
                End If

            End Set
        End Property
        Public Property NotificationQty() As Integer
            Get
                Return m_iNotificationQty
            End Get
            Set(value As Integer)
                m_iNotificationQty = value
            End Set
        End Property


        Public Property InitFromClass() As Boolean
            Get
                Return m_bInitFromClass
            End Get
            Set(value As Boolean)
                m_bInitFromClass = value
            End Set
        End Property

        ''' <summary>
        ''' A level of -99 is always permitted, as is a key whose group string is shorter than two
        ''' characters. Otherwise the string is read as consecutive two-character codes, and the
        ''' level, padded to two digits, must equal one of them. For example, level 5 becomes "05"
        ''' and matches "010512" through its pairs 01, 05 and 12. A trailing odd character is never
        ''' compared. A level such as 123 yields three characters and can never match.
        ''' </summary>
        ReadOnly Property SecurityPermitted(lSecurityLevel As Long) As Boolean
            Get
                If lSecurityLevel = -99 Then Return True
                If Me.SecurityGroupsFlag Is Nothing Then Return True
                If Me.SecurityGroupsFlag.Length < 2 Then Return True

                Dim i As Integer

                'ensure security code is always 2 characters
                Dim szTemp As String = CStr(lSecurityLevel)
                If szTemp.Length < 2 Then szTemp = szTemp.PadLeft(2, "0"c)

                Dim szField As String = String.Empty

                For i = 1 To Me.SecurityGroupsFlag.Length
                    szField = szField & Mid$(Me.SecurityGroupsFlag, i, 1)

                    If szField.Length = 2 Then
                        If szField = szTemp Then
                            Return True
                        End If
                        szField = String.Empty
                    End If
                Next
                Return False
            End Get
        End Property

        Public Property SecurityEnabled() As Boolean
            Get
                Return m_szSecurityEnabled
            End Get
            Set(value As Boolean)

                If m_szSecurityEnabled <> value Then

                    m_bChanged = True
                    m_szSecurityEnabled = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The getter maps Nothing to an empty string. The setter normalizes the stored value the
        ''' same way before comparing, so only a real change raises the flag.
        ''' </summary>
        Public Property SecurityGroupsFlag() As String
            Get
                If m_szSecurityGroupsFlag Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szSecurityGroupsFlag
                End If
            End Get
            Set(value As String)
                If m_szSecurityGroupsFlag Is Nothing Then m_szSecurityGroupsFlag = String.Empty
                If m_szSecurityGroupsFlag <> value Then
                    m_bChanged = True
                    m_szSecurityGroupsFlag = value
                End If
            End Set
        End Property
        Public Property ButtonState() As Theme.States
            Get
                Return m_fsState
            End Get
            Set(value As Theme.States)
                m_fsState = value
            End Set
        End Property
        ''' <summary>
        ''' The key is built from the grid column and row, for example "3,1" for column 3, row 1.
        ''' Two keys at the same cell therefore produce the same key.
        ''' </summary>
        ReadOnly Property Key() As String

            Get
                Return CStr(Col) & "," & CStr(Row)

            End Get
        End Property
        Public Property Hilight() As Boolean
            Get
                Return m_bHilight
            End Get
            Set(value As Boolean)
                m_bHilight = value
            End Set
        End Property
        Public Property DesignLocked() As Boolean
            Get
                Return m_ButtonLockedInDesign

            End Get
            Set(value As Boolean)
                m_ButtonLockedInDesign = value

            End Set
        End Property
        ''' <summary>
        ''' xPos and yPos read and write the position stored in m_Rect, which Rect keeps when it
        ''' recomputes the size.
        ''' </summary>
        Public Property xPos() As Integer
            Get
                Return m_Rect.X

            End Get
            Set(value As Integer)
                m_Rect.X = value
            End Set
        End Property
        Public Property Col() As Integer
            Get
                Return m_iCol

            End Get
            Set(value As Integer)
                m_iCol = value
            End Set
        End Property
        Public Property Row() As Integer
            Get
                Return m_iRow

            End Get
            Set(value As Integer)
                m_iRow = value
            End Set
        End Property

        Public Property yPos() As Integer
            Get
                Return m_Rect.Y

            End Get
            Set(value As Integer)
                m_Rect.Y = value
            End Set
        End Property

        ''' <summary>
        ''' A height set here is replaced the next time Rect is read, because that getter recomputes
        ''' it from KeysDown, the cell height and the gap.
        ''' </summary>
        Public Property Height() As Integer
            Get
                Return m_Rect.Height

            End Get
            Set(value As Integer)
                m_Rect.Height = value
            End Set
        End Property

        Public Property CountDownGroup() As Long
            Get
                Return m_lCountDownGroup
            End Get
            Set(value As Long)
                m_lCountDownGroup = value
            End Set
        End Property

        ''' <summary>
        ''' The new value is always stored. The change flag is raised only when it differs from the
        ''' old one. Modifier, PromptGroup, ImagePosition, KeysDown and KeysRight follow the same
        ''' pattern.
        ''' </summary>
        Public Property KeyOffset() As Long

            Get
                Return m_KeyOffset
            End Get
            Set(value As Long)
                If value <> m_KeyOffset Then
                    m_bChanged = True
                End If
                m_KeyOffset = value
            End Set
        End Property

        Public Property Modifier() As Integer

            Get
                Return m_iModifier

            End Get
            Set(value As Integer)
                If value <> m_iModifier Then
                    m_bChanged = True
                End If
                m_iModifier = value

            End Set
        End Property
        Public Property PromptGroup As Integer
            Get
                Return m_iPromptGroup
            End Get
            Set(value As Integer)
                If value <> m_iPromptGroup Then
                    m_bChanged = True
                End If
                m_iPromptGroup = value
            End Set
        End Property

        Public Property ImagePosition As Theme.ImagePosition
            Get
                Return m_ImagePosition
            End Get
            Set(value As Theme.ImagePosition)
                If value <> m_ImagePosition Then
                    m_bChanged = True
                End If
                m_ImagePosition = value
            End Set
        End Property
        Public Property ButtonImage() As Image
            Get
                Return m_Image
            End Get
            Set(value As Image)
                m_Image = value
            End Set
        End Property
        Public Property KeysDown() As Integer

            Get
                Return m_KeysDown
            End Get
            Set(value As Integer)
                If value <> m_KeysDown Then
                    m_bChanged = True
                End If
                m_KeysDown = value

            End Set
        End Property

        ''' <summary>
        ''' This returns true when neither span exceeds one cell, which includes keys with a span of
        ''' zero.
        ''' </summary>
        Public Function SingleKey() As Boolean
            If (m_KeysDown > 1 Or m_KeysRight > 1) Then
                Return False
            End If

            Return True
        End Function

        Public Property KeysRight() As Integer

            Get
                Return m_KeysRight
            End Get
            Set(value As Integer)
                If value <> m_KeysRight Then
                    m_bChanged = True
                End If
                m_KeysRight = value
            End Set
        End Property


        Public Property KeyDisabled() As Boolean
            Get
                Return m_bButtonDisabled
            End Get
            Set(value As Boolean)
                m_bButtonDisabled = value
            End Set
        End Property

        Public Property BottomRightText() As String
            Get
                If m_szBottomRightText Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szBottomRightText
                End If

            End Get
            Set(value As String)
                m_szBottomRightText = value
            End Set
        End Property
        Public Property BottomLeftText() As String
            Get
                If m_szBottomLeftText Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szBottomLeftText
                End If
            End Get
            Set(value As String)
                m_szBottomLeftText = value

            End Set
        End Property

        Public Property TopRightImages As Hashtable
            Get
                Return m_arrTopRightImages
            End Get
            Set(value As Hashtable)
                m_arrTopRightImages = value
            End Set
        End Property


        Public Property UserID() As String
            Get
                If m_szUserID Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szUserID
                End If

            End Get
            Set(value As String)
                m_szUserID = value
            End Set
        End Property

        'Read Only Propertys

        Public ReadOnly Property KeyBoardType As eKeyBoardType
            Get
                Return m_eKeyboardType
            End Get
        End Property

        ''' <summary>
        ''' The getter normalizes a Nothing field to an empty string and prefixes a quantity above
        ''' one, so MultiQty 3 with "Cola" reads "3xCola". It also replaces every non-breaking space
        ''' (character 160) with an ordinary space. The setter compares and stores the raw text, so
        ''' the prefix and the replacement never reach m_KeyText.
        ''' </summary>
        Public Property KeyText() As String
            Get
                If m_KeyText Is Nothing Then m_KeyText = String.Empty
                Dim szTempKeyText As String = m_KeyText
                If m_iMultiQty > 1 Then
                    szTempKeyText = CStr(m_iMultiQty) & "x" & m_KeyText
                End If
                '### Replace Char Code 160 with spaces

                If szTempKeyText.Length > 0 Then
                    szTempKeyText = szTempKeyText.Replace(Chr(160), " "c)
                End If
                Return szTempKeyText
            End Get
            Set(value As String)
                If value <> m_KeyText Then
                    m_bChanged = True
                End If
                m_KeyText = value
            End Set
        End Property

        ''' <summary>
        ''' ItemData, UserID and the corner texts return an empty string instead of Nothing, so
        ''' callers can test Length without a null check.
        ''' </summary>
        Public Property ItemData() As String
            Get
                If m_szItemData Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szItemData
                End If
            End Get
            Set(value As String)
                m_szItemData = value
            End Set
        End Property
    End Class
End Class
End Namespace
