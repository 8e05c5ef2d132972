Imports CustomControl.Theme

Namespace CustomControl
Partial Public Class KeyboardControl
    Inherits System.Windows.Forms.Control

#Region "Member Data"

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Private m_bSuspendUpdate As Boolean
    Private m_lSuspendPaintCount As Long
    Private m_iResetKeyPadAfterSeconds As Integer
    Private m_bUseDoubleBuffer As Boolean
    ''' <summary>
    ''' Outline colours of the hilighted keys in design mode, cycled by m_Timer.
    ''' </summary>
    Private m_ArrayCols As Color()
    Private DEFAULT_FONT As String
    Private m_ButtonTheme As fsButton.Themes
    Private m_HeaderTheme As fsButton.Themes
    Private m_objHeaderBitMapImage As Image
    ''' <summary>
    ''' Created by DrawKeyboard when a shown PLU key has an enabled stock record.
    ''' </summary>
    Private WithEvents m_StockQtyFlashTimer As System.Windows.Forms.Timer
    Private m_objPaintLock As Object
    Private m_bSmallDevice As Boolean
    Private m_DefaultButtonColor As Color
    Private m_DefaultFontColor As Color
    Private m_bShowInuseKeys As Boolean
    Private m_bOutlineStickeyKeys As Boolean
    Private m_objDisabledKeysLock As Object
    Private m_CollDisabledKeys As Collection
    ''' <summary>
    ''' Stock count-down records (cStockQty), keyed by GetStockRec.
    ''' </summary>
    Private m_CollStockQtyKeys As Hashtable
    Private m_collNotificationKeys As Hashtable
    Private m_collVideoFiles As Hashtable
    ''' <summary>
    ''' Saved keys of removed pages, keyed by DatabaseID.
    ''' </summary>
    Private m_CollKeysToDelete As Hashtable
    Private m_bmpOffscreen As Bitmap
    Private m_szDefaultFontName As String
    Private m_bKeyboardGroupsKeyboard As Boolean
    Private m_objBlackBrush As SolidBrush
    Private m_szImageFolder As String
    ''' <summary>
    ''' Flips on each tick of m_StockQtyFlashTimer; low-stock keys show red while it is True.
    ''' </summary>
    Private m_bStockQtyFlashStatus As Boolean
    Private m_sRightFmt As StringFormat
    Private m_objLeftBMP As Bitmap
    Private m_objRightBMP As Bitmap
    Private m_objPadLockBMP As Bitmap
    Private m_objCancelBMP As Bitmap
    Private m_bHasLevelKey As Boolean
    Private m_bHasHomeKey As Boolean
    Private m_iMinStockQty As Integer
    Private m_iMaxWidth As Integer
    Private m_iMaxHeight As Integer
    Private m_iStartYPos As Integer
    Private m_iLastKeyPos As Integer
    Private m_iDefaultFontSize As Single
    Private m_eDefaultFontStyle As FontStyle
    Private m_lLoadedLevel As Long

#End Region

#Region "Properties"

    Public Property DefaultButtonColor() As Color
        Get
            Return m_DefaultButtonColor
        End Get
        Set(ByVal value As Color)
            m_DefaultButtonColor = value
        End Set
    End Property

    ''' <summary>
    ''' Small devices keep the grid at the top and shrink the key text to fit.
    ''' </summary>
    Public Property SmallDevice() As Boolean
        Get
            Return m_bSmallDevice
        End Get
        Set(ByVal value As Boolean)
            m_bSmallDevice = value
        End Set
    End Property

    ''' <summary>
    ''' Stock-enabled keys whose StockQty is at or below this value flash; 0 turns flashing off.
    ''' </summary>
    Public Property FlashWhenStockQtyBelow() As Integer
        Get
            Return m_iMinStockQty
        End Get
        Set(ByVal value As Integer)
            m_iMinStockQty = value
        End Set
    End Property

    Public ReadOnly Property KeyWidth() As Integer
        Get
            Return m_iKeyWidth
        End Get
    End Property

    Public ReadOnly Property KeyHeight() As Integer
        Get
            Return m_iKeyHeight
        End Get
    End Property

    Public Property KeysAccross() As Integer
        Get
            Return m_iKEYS_ACCROSS
        End Get
        Set(ByVal value As Integer)
            m_iKEYS_ACCROSS = value
            CalcKeyDimensions()
            SafeInvalidate()
        End Set
    End Property

    Public Property KeysDown() As Integer
        Get
            Return m_iKEYS_DOWN
        End Get
        Set(ByVal value As Integer)
            m_iKEYS_DOWN = value
            CalcKeyDimensions()
            SafeInvalidate()
        End Set
    End Property

    Public Property ShowPageScrollKeys() As ePageScrollPos
        Get
            Return m_eShowPageScrollKeys
        End Get
        Set(ByVal value As ePageScrollPos)
            m_eShowPageScrollKeys = value
            CalcKeyDimensions()
            SafeInvalidate()
        End Set
    End Property

    Public Property PageScrollSize() As Integer
        Get
            Return m_iPageScrollSize
        End Get
        Set(ByVal value As Integer)
            m_iPageScrollSize = value
            CalcKeyDimensions()
            SafeInvalidate()
        End Set
    End Property

    Public Property ShowTitleBar() As Boolean
        Get
            Return m_bShowTitleBar
        End Get
        Set(ByVal value As Boolean)
            m_bShowTitleBar = value
            CalcKeyDimensions()
            SafeInvalidate()
        End Set
    End Property

    Public Property KeyboardTheme() As fsButton.Themes
        Get
            Return m_ButtonTheme
        End Get
        Set(ByVal value As fsButton.Themes)
            m_ButtonTheme = value
        End Set
    End Property

    Public Property HeaderTheme() As fsButton.Themes
        Get
            Return m_HeaderTheme
        End Get
        Set(ByVal value As fsButton.Themes)
            m_HeaderTheme = value
        End Set
    End Property

    Public Property HeaderBackColour() As Color
        Get
            Return m_HeaderBackColour
        End Get
        Set(ByVal value As Color)
            m_HeaderBackColour = value
        End Set
    End Property

    Public Property HeaderFontName() As String
        Get
            Return m_HeaderFontName
        End Get
        Set(ByVal value As String)
            m_HeaderFontName = value
        End Set
    End Property

    Public Property HeaderFontSize() As Single
        Get
            Return m_HeaderFontSize
        End Get
        Set(ByVal value As Single)
            m_HeaderFontSize = value
        End Set
    End Property

    Public Property HeaderFontStyle() As FontStyle
        Get
            Return m_HeaderFontstyle
        End Get
        Set(ByVal value As FontStyle)
            m_HeaderFontstyle = value
        End Set
    End Property

    ''' <summary>
    ''' Drawn at the right end of the header, with cyan (0,255,255) as its transparent colour.
    ''' </summary>
    Public Property HeaderBitMapImage() As Image
        Get
            Return m_objHeaderBitMapImage
        End Get
        Set(ByVal value As Image)
            m_objHeaderBitMapImage = value
        End Set
    End Property

    Public Property HeaderText() As String
        Get
            Return m_HeaderText
        End Get
        Set(ByVal value As String)
            m_HeaderText = value
            SafeInvalidate()
        End Set
    End Property

    Public Property PaneText1() As String
        Get
            Return m_szPaneText1
        End Get
        Set(ByVal value As String)
            m_szPaneText1 = value
            SafeInvalidate()
        End Set
    End Property

    Public Property PaneText2() As String
        Get
            Return m_szPaneText2
        End Get
        Set(ByVal value As String)
            m_szPaneText2 = value
            SafeInvalidate()
        End Set
    End Property

    ''' <summary>
    ''' The header text is drawn with m_objHeaderBrush, so the brush is made again in the new colour.
    ''' </summary>
    Public Property HeaderTextColour() As Color
        Get
            Return m_HeaderTextColour
        End Get
        Set(ByVal value As Color)
            m_HeaderTextColour = value
            If m_objHeaderBrush IsNot Nothing Then m_objHeaderBrush.Dispose()
            m_objHeaderBrush = New SolidBrush(value)
            SafeInvalidate()
        End Set
    End Property

    Public Property HomeButton() As cButton
        Get
            Return m_objHomeButton
        End Get
        Set(ByVal value As cButton)
            m_objHomeButton = value
            SafeInvalidate()
        End Set
    End Property

    Public Property HomeButtonLocation() As StringAlignment
        Get
            Return m_eHomeButtonLocation
        End Get
        Set(ByVal value As StringAlignment)
            m_eHomeButtonLocation = value
            SafeInvalidate()
        End Set
    End Property

    Public Sub AddHeaderButton(ByVal objKey As cButton)
        m_arrHeaderButtons.Add(objKey)
        SafeInvalidate()
    End Sub

    Public Property ShowTextPane() As Boolean
        Get
            Return m_bShowTextPane
        End Get
        Set(ByVal value As Boolean)
            m_bShowTextPane = value
            SafeInvalidate()
        End Set
    End Property

    Public Property TextPaneText() As String
        Get
            Return m_objTextPaneText
        End Get
        Set(ByVal value As String)
            m_objTextPaneText = value
            SafeInvalidate()
        End Set
    End Property

    Public Property Password() As Boolean
        Get
            Return m_bPassword
        End Get
        Set(ByVal value As Boolean)
            m_bPassword = value
            SafeInvalidate()
        End Set
    End Property

    Public Property DecimalPlaces() As Integer
        Get
            Return m_iDecimalPlaces
        End Get
        Set(ByVal value As Integer)
            m_iDecimalPlaces = value
            SafeInvalidate()
        End Set
    End Property

    Public Property BackImage() As Image
        Get
            Return m_objBackImage
        End Get
        Set(ByVal value As Image)
            m_objBackImage = value
            SafeInvalidate()
        End Set
    End Property

    Public Property ImageScaleMode() As eImageScaleMode
        Get
            Return m_eImageScaleMode
        End Get
        Set(ByVal value As eImageScaleMode)
            m_eImageScaleMode = value
            SafeInvalidate()
        End Set
    End Property

    Public Property BeepDisabled() As Boolean
        Get
            Return m_BeepDisabled
        End Get
        Set(ByVal value As Boolean)
            m_BeepDisabled = value
        End Set
    End Property

    Public Property MouseEventsDisabled() As Boolean
        Get
            Return m_MouseEventsDisabled
        End Get
        Set(ByVal value As Boolean)
            m_MouseEventsDisabled = value
        End Set
    End Property

    Public Property HilightEnabled() As Boolean
        Get
            Return m_bHilightEnabled
        End Get
        Set(ByVal value As Boolean)
            m_bHilightEnabled = value
            SafeInvalidate()
        End Set
    End Property

    Public Property DefaultFontName() As String
        Get
            Return m_szDefaultFontName
        End Get
        Set(ByVal value As String)
            m_szDefaultFontName = value
            SafeInvalidate()
        End Set
    End Property

    Public Property DefaultFontSize() As Single
        Get
            Return m_iDefaultFontSize
        End Get
        Set(ByVal value As Single)
            m_iDefaultFontSize = value
            SafeInvalidate()
        End Set
    End Property

    Public Property DefaultFontStyle() As FontStyle
        Get
            Return m_eDefaultFontStyle
        End Get
        Set(ByVal value As FontStyle)
            m_eDefaultFontStyle = value
            SafeInvalidate()
        End Set
    End Property

    ''' <summary>
    ''' The text pane is drawn with m_DefaultFontColorBrush, so the brush is made again in the new
    ''' colour.
    ''' </summary>
    Public Property DefaultFontColor() As Color
        Get
            Return m_DefaultFontColor
        End Get
        Set(ByVal value As Color)
            m_DefaultFontColor = value
            If m_DefaultFontColorBrush IsNot Nothing Then m_DefaultFontColorBrush.Dispose()
            m_DefaultFontColorBrush = New SolidBrush(value)
            SafeInvalidate()
        End Set
    End Property

    Public Property OutlineStickeyKeys() As Boolean
        Get
            Return m_bOutlineStickeyKeys
        End Get
        Set(ByVal value As Boolean)
            m_bOutlineStickeyKeys = value
            SafeInvalidate()
        End Set
    End Property

    ''' <summary>
    ''' While True the control does not paint.
    ''' </summary>
    Public Property SuspendUpdate() As Boolean
        Get
            Return m_bSuspendUpdate
        End Get
        Set(ByVal value As Boolean)
            m_bSuspendUpdate = value
            SafeInvalidate()
        End Set
    End Property

    ''' <summary>
    ''' The folder video keys play their files from; it ends with a path separator.
    ''' </summary>
    Public Property ImageFolder() As String
        Get
            Return m_szImageFolder
        End Get
        Set(ByVal value As String)
            m_szImageFolder = value
        End Set
    End Property

#End Region

    Public Sub SafeInvalidate()
        Dim dl As DelegateInvalidate

        ' Called from another thread, this re-runs itself on the control's thread.
        If Me.InvokeRequired Then
            dl = New DelegateInvalidate(AddressOf SafeInvalidate)
            Try
                Invoke(dl)
            Catch ex As Exception
            End Try
        Else
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' bDispatchDirect also paints at once instead of waiting for the message loop.
    ''' </summary>
    Public Sub SafeInvalidateRect(ByVal r As Rectangle, ByVal bDispatchDirect As Boolean)
        If Me.InvokeRequired Then
            Dim d As New DelegateInvalidateRect(AddressOf SafeInvalidateRect)
            Try
                Me.Invoke(d, New Object() {r, bDispatchDirect})
            Catch ex As Exception
            End Try
        Else
            Me.Invalidate(r)
            If bDispatchDirect Then
                Try
                    Me.Update()
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws one key into r with the keyboard theme and marks it drawn, so a press can hit it. The
    ''' key under a run-mode press draws down. With bSmallDevice the text is shrunk to fit the key.
    ''' A padlock marks a key under security, the cancel bitmap a disabled key.
    ''' </summary>
    Private Sub DrawKey(ByVal objKey As cButton, ByVal g As Graphics, ByVal r As Rectangle, ByVal bSmallDevice As Boolean)
        Dim eState As States = objKey.ButtonState
        Dim objButtonColour As Color = objKey.ButtonColour
        Dim szFontName As String = objKey.FontName
        Dim sFontSize As Single = objKey.FontSize
        Dim arrIcons As ArrayList = Nothing
        Dim objMark As Image = Nothing

        If Not m_bProgramMode AndAlso objKey Is m_objCurrKey Then eState = States.MouseDown

        ' A low-stock key shows red on every other tick of the flash timer.
        If m_bStockQtyFlashStatus AndAlso m_iMinStockQty > 0 AndAlso objKey.StockEnabled AndAlso objKey.StockQty <= m_iMinStockQty Then
            objButtonColour = Color.Red
        End If

        If szFontName.Length = 0 Then szFontName = m_szDefaultFontName
        If szFontName.Length = 0 Then szFontName = DEFAULT_FONT
        If sFontSize < 1 Then sFontSize = m_iDefaultFontSize
        If sFontSize < 1 Then sFontSize = Me.Font.Size

        If objKey.TopRightImages IsNot Nothing Then arrIcons = New ArrayList(objKey.TopRightImages.Values)

        Dim objFont As Font = cFonts.GetFont(szFontName, sFontSize, objKey.FontStyle)
        cUtils.DrawButton(g, objKey.KeyText, objKey.BottomLeftText, objKey.BottomRightText, KeyboardTheme, r.X, r.Y, r.Width, r.Height, eState,
                objButtonColour, objKey.TextColour, False, objKey.ImagePosition, objKey.ButtonImage, objKey.HiglightIfDown OrElse (m_bOutlineStickeyKeys AndAlso objKey.StickyKey), objFont, objKey.SizeToFit Or bSmallDevice, objKey.TextAlignment, arrIcons, Nothing)
        objFont.Dispose()

        If objKey.SecurityEnabled Then
            objMark = m_objPadLockBMP
        ElseIf objKey.KeyDisabled Then
            objMark = m_objCancelBMP
        End If
        If objMark IsNot Nothing Then g.DrawImage(objMark, r.Right - objMark.Width - 2, r.Top + 2, objMark.Width, objMark.Height)

        ' In run mode a video key plays its file, over and over without sound, in a player over the
        ' key. The file is played once; once DrawKeyboard has hidden the player it is shown again.
        ' Where it cannot play, the key stays drawn as it is.
        If Not m_bProgramMode AndAlso objKey.isVideo Then
            Dim szVideoKey As String = CStr(objKey.PageNo) & ":" & objKey.Key
            Dim objItem As cMediaItem = CType(m_collVideoFiles(szVideoKey), cMediaItem)
            If objItem Is Nothing Then
                objItem = New cMediaItem
                objItem.m_objMedia = New cMediaPlayer(Me)
                m_collVideoFiles.Add(szVideoKey, objItem)
            End If
            objItem.m_objMedia.WindowRect = r
            objItem.m_objMedia.Visible = True
            Dim szFile As String = m_szImageFolder & objKey.ImageFileName
            If objItem.m_szFileName <> szFile Then
                objItem.m_szFileName = szFile
                objItem.m_objMedia.Play(objItem.m_szFileName, True, True)
            End If
        End If

        ' The mouse handlers only hit keys that have been drawn.
        objKey.HasDrawn = True
    End Sub

    ''' <summary>
    ''' The stock count-down record of a PLU or a group, or Nothing. bCreate adds a missing record,
    ''' not yet enabled.
    ''' </summary>
    Private Function GetStockRec(ByVal lKey As Long, ByVal bCreate As Boolean, ByVal eType As eNumCountDownType) As cStockQty
        Dim szKey As String = CStr(CInt(eType)) & ":" & CStr(lKey)
        Dim objRec As cStockQty = CType(m_CollStockQtyKeys(szKey), cStockQty)

        If objRec Is Nothing AndAlso bCreate Then
            objRec = New cStockQty
            objRec.m_eType = eType
            m_CollStockQtyKeys.Add(szKey, objRec)
        End If

        Return objRec
    End Function

    ''' <summary>
    ''' The host's stock feed: enables or disables the count-down record of a PLU or a group, adding
    ''' it when missing. DrawKeyboard flashes the low stock keys while a shown PLU key has an
    ''' enabled record.
    ''' </summary>
    Public Sub SetStockEnabled(ByVal lKey As Long, ByVal eType As eNumCountDownType, ByVal bEnabled As Boolean)
        GetStockRec(lKey, True, eType).m_bEnabled = bEnabled
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Timers are stopped first so no Tick runs against a control being torn down.
        If m_StockQtyFlashTimer IsNot Nothing Then
            m_StockQtyFlashTimer.Enabled = False
            m_StockQtyFlashTimer.Dispose()
            m_StockQtyFlashTimer = Nothing
        End If
        If m_Timer IsNot Nothing Then
            m_Timer.Enabled = False
            m_Timer.Dispose()
            m_Timer = Nothing
        End If
        If m_bmpOffscreen IsNot Nothing Then
            m_bmpOffscreen.Dispose()
            m_bmpOffscreen = Nothing
        End If

        If disposing Then
            For Each objDisposable As IDisposable In New IDisposable() {m_DefaultFontColorBrush, m_objHeaderBrush, m_objBlackBrush, m_objHeaderFormat, m_sRightFmt, m_sLeftFmt, components}
                If objDisposable IsNot Nothing Then objDisposable.Dispose()
            Next
        End If

        MyBase.Dispose(disposing)
    End Sub

#Region "Component Designer generated code"

    'Required by the Component Designer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region

End Class
End Namespace
