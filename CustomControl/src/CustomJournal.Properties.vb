Imports System.ComponentModel

Namespace CustomControl
Partial Public Class CustomJournal
    Inherits Control

#Region "Component Designer generated code"

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Also creates the scroll-key repeat timer, which the constructor does not make.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        m_RepeatTimer = New System.Windows.Forms.Timer(components)
        m_RepeatTimer.Interval = 500
        AddHandler m_RepeatTimer.Tick, AddressOf m_RepeatTimer_Tick
    End Sub 'InitializeComponent

#End Region

    ''' <summary>
    ''' Releases the timers, the off-screen bitmap, the cached measuring Graphics and the pens and
    ''' brushes whatever the value of disposing. Only the component container waits for an explicit
    ''' Dispose, and the base control is released last. Each field is set to Nothing after release,
    ''' so a second call to Dispose skips everything already freed.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Timers are disabled before disposal so no further Tick runs against a control that is
        ' being torn down.
        If Not (m_RepeatTimer Is Nothing) Then
            m_RepeatTimer.Enabled = False
            ' Detaching the handler means a Tick already queued cannot reach m_RepeatTimer_Tick
            ' once the timer field has been cleared.
            RemoveHandler m_RepeatTimer.Tick, AddressOf m_RepeatTimer_Tick
            m_RepeatTimer.Dispose()
            ' Setting the field to Nothing is what a later Dispose call tests, so the timer is
            ' released at most once here.
            m_RepeatTimer = Nothing
        End If
        ' The message-flash timer is stopped before it is released, like the repeat timer, so it
        ' cannot fire during teardown.
        If Not (m_FlashTimer Is Nothing) Then
            m_FlashTimer.Enabled = False
            m_FlashTimer.Dispose()
            m_FlashTimer = Nothing
        End If
        ' Resize also drops this bitmap, so it may already be Nothing here, or may never have been
        ' made.
        If Not (m_bmpOffscreen Is Nothing) Then
            m_bmpOffscreen.Dispose()
            m_bmpOffscreen = Nothing
        End If
        ' This is the Graphics that MeasureGraphics caches and that getCharSize borrows. Neither
        ' of them disposes it, so it is released only here.
        If Not (m_Graphics Is Nothing) Then
            m_Graphics.Dispose()
            m_Graphics = Nothing
        End If
        ' These are the pens and brushes DrawItem uses for rule lines, the red strike-through and
        ' the red delete mark. Each one is released and cleared in a single statement.
        If Not (m_objBlackPen Is Nothing) Then m_objBlackPen.Dispose() : m_objBlackPen = Nothing
        If Not (m_objRedPen Is Nothing) Then m_objRedPen.Dispose() : m_objRedPen = Nothing
        If Not (m_objRedBrush Is Nothing) Then m_objRedBrush.Dispose() : m_objRedBrush = Nothing
        If Not (m_objLightGrayBrush Is Nothing) Then m_objLightGrayBrush.Dispose() : m_objLightGrayBrush = Nothing

        ' The container from InitializeComponent is the owner the repeat timer was created with.
        ' It is disposed only on an explicit Dispose, never from a finalizer.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base control is released after every resource of this class, so nothing above runs
        ' against a control that has already been disposed.
        MyBase.Dispose(disposing)
    End Sub

#Region "Events"

    ''' <summary>
    ''' Of these events, OnJournalScroll comes from ScrollUp and ScrollDown, and OnUserKeyPress and
    ''' OnTransactionChange come from key releases in MouseUp. Line clicks and empty-area presses
    ''' come from MouseUp, and double clicks from DoubleClick. Every one of them is raised only
    ''' while EnableRaisingEvents is True.
    ''' </summary>
    Public Event OnJournalAreaPressed As OnJournalAreaPressedEventHandler
    Public Event OnJournalItemClicked As OnJournalItemClickedEventHandler
    Public Event OnJournalItemDoubleClicked As OnJournalItemDoubleClickedEventHandler
    Public Event OnJournalScroll As OnJournalScrollEventHandler
    Public Event OnTransactionChange As OnTransactionChangeEventHandler
    Public Event OnUserKeyPress As OnUserKeyPressEventHandler

#End Region

#Region "Fields"

    ''' <summary>
    ''' Defaults for the header style, message flashing, training and mode. Each is read back
    ''' through its property.
    ''' </summary>
    Private m_HeaderFontStyle As FontStyle = FontStyle.Regular
    Private m_bFlashMessage As Boolean = False
    Private m_bMessageFlashOn As Boolean = False
    Private m_bTraining As Boolean = False
    Private m_eMode As eJournalMode = eJournalMode.eNormal
    ''' <summary>
    ''' The size of "A" in the control font and in the header font, measured in the constructor.
    ''' </summary>
    Private m_objFontSize As SizeF
    Private m_objHeaderFontSize As SizeF
    ''' <summary>
    ''' The journal columns. The standard layout uses three (qty, description, price); the dated
    ''' and delete layouts use a fourth, so four are always there.
    ''' </summary>
    Private m_arrCols() As CustomJournalCol = New CustomJournalCol() {New CustomJournalCol, New CustomJournalCol, New CustomJournalCol, New CustomJournalCol}
    ''' <summary>
    ''' Both the subtotal and the exchange rate start at 0, so the alternate subtotal worked out
    ''' from them also starts at 0 until either is set.
    ''' </summary>
    Private m_dSubTotal As Double = 0
    Private m_dAltSubTotalExchRate As Double = 0
    Private m_szChangeCurrencySymbol As String = String.Empty

#End Region

#Region "Properties"

    ''' <summary>
    ''' The appearance setters from here on store the value and call SafeInvalidate(False). The new
    ''' value is picked up at the next paint, and the setter may be called from a thread other than
    ''' the UI thread.
    ''' </summary>
    Public Property HeaderFontName() As String
        Get
            Return m_HeaderFontName
        End Get
        Set(ByVal Value As String)
            m_HeaderFontName = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property HeaderFontSize() As Single
        Get
            Return m_HeaderFontSize
        End Get
        Set(ByVal Value As Single)
            m_HeaderFontSize = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property HeaderFontStyle() As FontStyle
        Get
            Return m_HeaderFontStyle
        End Get
        Set(ByVal Value As FontStyle)
            m_HeaderFontStyle = Value
            SafeInvalidate(False)
        End Set
    End Property

    ''' <summary>
    ''' The height of the header band at the top; 0 hides it.
    ''' </summary>
    Public Property HeaderSize() As Integer
        Get
            Return m_iHeaderHeight
        End Get
        Set(ByVal Value As Integer)
            ' LinesAreaHeight and DrawColLines read this value through HeaderSize. A taller header
            ' therefore leaves fewer journal lines in view and moves the column dividers down.
            m_iHeaderHeight = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property HeaderBackColour() As Color
        Get
            Return m_HeaderBackColour
        End Get
        Set(ByVal Value As Color)
            m_HeaderBackColour = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property HeaderTextColour() As Color
        Get
            Return m_HeaderTextColour
        End Get
        Set(ByVal Value As Color)
            m_HeaderTextColour = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property BackGroundColour() As Color
        Get
            Return m_objBackGroundColour
        End Get
        Set(ByVal Value As Color)
            m_objBackGroundColour = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property JournalTextColour() As Color
        Get
            Return m_objJournalTextColour
        End Get
        Set(ByVal Value As Color)
            m_objJournalTextColour = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property JournalHilightColour() As Color
        Get
            Return m_objJournalHilightColour
        End Get
        Set(ByVal Value As Color)
            m_objJournalHilightColour = Value
            SafeInvalidate(False)
        End Set
    End Property

    ''' <summary>
    ''' The text colour of lines sent to the kitchen printer or video.
    ''' </summary>
    Public Property SentToKPColour() As Color
        Get
            Return m_objSentToKPColour
        End Get
        Set(ByVal Value As Color)
            m_objSentToKPColour = Value
            SafeInvalidate(False)
        End Set
    End Property

    ''' <summary>
    ''' Setting the colour also updates the keys already made. Keys created later by InitKey take
    ''' the colour passed to InitKey, not this one.
    ''' </summary>
    Public Property ButtonColour() As Color
        Get
            Return m_objButtonColour
        End Get
        Set(ByVal Value As Color)
            m_objButtonColour = Value
            ' The keys already made take the new colour.
            For Each objKey As CustomJournalKey In m_CollKeys.Values
                objKey.fsThemeColour = Value
            Next
            SafeInvalidate(False)
        End Set
    End Property

    Public Property ButtonTheme() As fsButton.Themes
        Get
            Return m_Theme
        End Get
        Set(ByVal Value As fsButton.Themes)
            ' InitKey passes m_Theme to every key it creates or updates. So the theme reaches both
            ' existing keys, through this loop, and later keys, through InitKey.
            m_Theme = Value
            For Each objKey As CustomJournalKey In m_CollKeys.Values
                objKey.fsTheme = Value
            Next
            SafeInvalidate(False)
        End Set
    End Property

    ''' <summary>
    ''' The label-text setters from here to SHORTText store the value without repainting. A new text
    ''' shows only when something else causes a paint.
    ''' </summary>
    Public Property TableText() As String
        Get
            Return m_szTableText
        End Get
        Set(ByVal Value As String)
            m_szTableText = Value
        End Set
    End Property

    Public Property TabText() As String
        Get
            Return m_szTabText
        End Get
        Set(ByVal Value As String)
            m_szTabText = Value
        End Set
    End Property

    Public Property BillText() As String
        Get
            Return m_szBillText
        End Get
        Set(ByVal Value As String)
            m_szBillText = Value
        End Set
    End Property

    Public Property CoversText() As String
        Get
            Return m_szCoversText
        End Get
        Set(ByVal Value As String)
            m_szCoversText = Value
        End Set
    End Property

    Public Property CHANGEText() As String
        Get
            Return m_szChangeText
        End Get
        Set(ByVal Value As String)
            m_szChangeText = Value
        End Set
    End Property

    Public Property SHORTText() As String
        Get
            Return m_szShortText
        End Get
        Set(ByVal Value As String)
            m_szShortText = Value
        End Set
    End Property

    ''' <summary>
    ''' The index of the first journal line drawn.
    ''' </summary>
    Public Property TopIndex() As Integer
        Get
            Return m_iTopIndex
        End Get
        Set(ByVal Value As Integer)
            ' The value is stored unchecked. A TopIndex past the last line leaves ItemAt with an
            ' empty range, so no line can be hit until the view is moved back.
            m_iTopIndex = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property JournalFormat() As enumFormat
        Get
            Return m_eFormat
        End Get
        Set(ByVal Value As enumFormat)
            m_eFormat = Value
            ' The format decides which entries of m_arrCols GetColRects and DescriptionWidth read,
            ' and how many dividers DrawColLines draws. For that reason the column sizes are
            ' recalculated before the repaint.
            CalcColSizes()
            SafeInvalidate(False)
        End Set
    End Property

    Public Property KioskMode() As Boolean
        Get
            Return m_bKioskMode
        End Get
        Set(ByVal Value As Boolean)
            m_bKioskMode = Value
            CalcColSizes()
            SafeInvalidate(False)
        End Set
    End Property

    ''' <summary>
    ''' True lets a tap highlight several lines (each tap toggles a line); False keeps one selected
    ''' line.
    ''' </summary>
    Public Property MultiSelectMode() As Boolean
        Get
            Return m_bMultiSelectMode
        End Get
        Set(ByVal Value As Boolean)
            ' While this is True, ScrollUp and ScrollDown move the view rather than the selected
            ' line, and a tap toggles HiLighted instead of setting m_iCurrentSelected.
            m_bMultiSelectMode = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property SideInfoWidth() As Integer
        Get
            Return m_iSideInfoWidth
        End Get
        Set(ByVal Value As Integer)
            ' DrawColLines starts its first divider at SideInfoWidth plus half the border gap, so
            ' the column sizes are recalculated to match the new width.
            m_iSideInfoWidth = Value
            CalcColSizes()
            SafeInvalidate(False)
        End Set
    End Property

    ''' <summary>
    ''' Setting the subtotal also works out the alternate-currency subtotal at AltSubTotalExchRate.
    ''' </summary>
    Public Property SubTotal() As Double
        Get
            Return m_dSubTotal
        End Get
        Set(ByVal Value As Double)
            m_dSubTotal = Value
            ' Both this setter and AltSubTotalExchRate recompute the product, so the two may be
            ' set in either order. For example, a subtotal of 10 at a rate of 1.2 gives an
            ' alternate subtotal of 12.
            m_dAltSubTotal = m_dSubTotal * m_dAltSubTotalExchRate
            SafeInvalidate(False)
        End Set
    End Property

    Public Property SubTotalFontSize() As Single
        Get
            Return m_iSubTotalFontSize
        End Get
        Set(ByVal Value As Single)
            m_iSubTotalFontSize = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property SubTotalCurrencyString() As String
        Get
            Return m_szSubTotalCurrencyString
        End Get
        Set(ByVal Value As String)
            m_szSubTotalCurrencyString = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property AltSubTotalCurrencyString() As String
        Get
            Return m_szAltSubTotalCurrencyString
        End Get
        Set(ByVal Value As String)
            m_szAltSubTotalCurrencyString = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property AltSubTotalExchRate() As Double
        Get
            Return m_dAltSubTotalExchRate
        End Get
        Set(ByVal Value As Double)
            m_dAltSubTotalExchRate = Value
            ' This repeats SubTotal's calculation so that a rate change after the subtotal still
            ' updates the alternate value. With a rate of 0 the alternate subtotal is 0.
            m_dAltSubTotal = m_dSubTotal * m_dAltSubTotalExchRate
            SafeInvalidate(False)
        End Set
    End Property

    Public Property ShowAltSubTotal() As Boolean
        Get
            Return m_bShowAltSubTotal
        End Get
        Set(ByVal Value As Boolean)
            m_bShowAltSubTotal = Value
            SafeInvalidate(False)
        End Set
    End Property

    ''' <summary>
    ''' The currency string of the subtotal while it shows as change.
    ''' </summary>
    Public Property ChangeCurrencySymbol() As String
        Get
            Return m_szChangeCurrencySymbol
        End Get
        Set(ByVal Value As String)
            m_szChangeCurrencySymbol = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property EnableRaisingEvents() As Boolean
        Get
            Return m_bEnableRaisingEvents
        End Get
        Set(ByVal Value As Boolean)
            ' This flag gates every event the control raises, so changing it needs no repaint.
            m_bEnableRaisingEvents = Value
        End Set
    End Property

    Public Property HideRunningTotals() As Boolean
        Get
            Return m_bHideRunningTotals
        End Get
        Set(ByVal Value As Boolean)
            m_bHideRunningTotals = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property IsHandHeld() As Boolean
        Get
            Return m_bIsHandHeld
        End Get
        Set(ByVal Value As Boolean)
            ' The handheld layout affects the column sizes, so they are recalculated before
            ' repainting.
            m_bIsHandHeld = Value
            CalcColSizes()
            SafeInvalidate(False)
        End Set
    End Property

    ''' <summary>
    ''' Extra pixels below each journal line.
    ''' </summary>
    Public Property ItemSpace() As Integer
        Get
            Return m_iItemSpace
        End Get
        Set(ByVal Value As Integer)
            ' GetItemHeight adds this spacing after its cached measurement and leaves it out of
            ' the cache key. A change therefore takes effect at once without measuring any text
            ' again. DrawItem also subtracts it when centring the strike-through.
            m_iItemSpace = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property Mode() As eJournalMode
        Get
            Return m_eMode
        End Get
        Set(ByVal Value As eJournalMode)
            m_eMode = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property ModeText() As String
        Get
            Return m_szModeText
        End Get
        Set(ByVal Value As String)
            m_szModeText = Value
            SafeInvalidate(False)
        End Set
    End Property

    ''' <summary>
    ''' Any message text takes the whole header in place of the transaction columns.
    ''' </summary>
    Public Property MessageText() As String
        Get
            Return m_szMessageText
        End Get
        Set(ByVal Value As String)
            m_szMessageText = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property FlashMessage() As Boolean
        Get
            Return m_bFlashMessage
        End Get
        Set(ByVal Value As Boolean)
            m_bFlashMessage = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property SeatingArea() As String
        Get
            Return m_szSeatAreaText
        End Get
        Set(ByVal Value As String)
            m_szSeatAreaText = Value
            SafeInvalidate(False)
        End Set
    End Property

    ''' <summary>
    ''' In multi-select mode a tap on a line also toggles the condiment lines that follow it.
    ''' </summary>
    Public Property SelectionSelectsCondiments() As Boolean
        Get
            Return m_bSelectionSelectsCondiments
        End Get
        Set(ByVal Value As Boolean)
            ' No repaint is needed here, because the flag is only read when a later tap arrives in
            ' MouseDown.
            m_bSelectionSelectsCondiments = Value
        End Set
    End Property

    Public Property ShowAdjustedTimes() As Boolean
        Get
            Return m_bShowAdjustedTimes
        End Get
        Set(ByVal Value As Boolean)
            ' GetItemText appends the adjusted count when this is set. The text is part of
            ' GetItemHeight's cache key, so the longer lines get fresh height measurements.
            m_bShowAdjustedTimes = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property ShowScrollKeys() As Boolean
        Get
            Return m_bShowScrollKeys
        End Get
        Set(ByVal Value As Boolean)
            ' KeyAt skips the scroll keys while this is False, so a press on their area passes
            ' through to the line or empty area beneath.
            m_bShowScrollKeys = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property ShowSubTotal() As Boolean
        Get
            Return m_bShowSubTotal
        End Get
        Set(ByVal Value As Boolean)
            m_bShowSubTotal = Value
            SafeInvalidate(False)
        End Set
    End Property

    ''' <summary>
    ''' Shows the strip under the header with the transaction name between the previous and next
    ''' transaction keys (keys 7 and 8). The strip is as high as the scroll keys' row.
    ''' </summary>
    Public Property ShowTransactionSelector() As Boolean
        Get
            Return m_bShowTransactionHeader
        End Get
        Set(ByVal Value As Boolean)
            m_bShowTransactionHeader = Value
            If Value Then
                ' The strip height is copied from m_iBottomHeight at the moment the property is
                ' set. LinesAreaHeight and DrawColLines then subtract it below the header.
                m_iTransactionSelectorHeight = m_iBottomHeight
            Else
                m_iTransactionSelectorHeight = 0
            End If
            For iKey As Integer = 7 To 8
                ' Keys 7 and 8 are looked up by their string keys, and missing keys are skipped. A
                ' key created later by InitKey takes whatever visibility is passed there.
                If m_CollKeys.ContainsKey(CStr(iKey)) Then
                    CType(m_CollKeys(CStr(iKey)), CustomJournalKey).bVisible = Value
                End If
            Next
            SafeInvalidate(False)
        End Set
    End Property

    Public Property SubTotalAsChange() As Boolean
        Get
            Return m_bSubTotalAsChange
        End Get
        Set(ByVal Value As Boolean)
            m_bSubTotalAsChange = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property SubTotalIsShortMedia() As Boolean
        Get
            Return m_bSubTotalIsShortTender
        End Get
        Set(ByVal Value As Boolean)
            m_bSubTotalIsShortTender = Value
            SafeInvalidate(False)
        End Set
    End Property

    ''' <summary>
    ''' True stops painting until as many False settings have followed; the last one repaints.
    ''' </summary>
    Public Property SuspendUpdate() As Boolean
        Get
            Return m_bSuspendUpdate
        End Get
        Set(ByVal Value As Boolean)
            ' This works as a nesting counter. For example, True, True, False leaves the count at
            ' 1 and painting suspended, and the second False brings it to 0 and repaints. A False
            ' at a count of 0 keeps it at 0 and repaints again.
            If Value Then
                m_lSuspendPaintCount += 1
            ElseIf m_lSuspendPaintCount > 0 Then
                m_lSuspendPaintCount -= 1
            End If
            m_bSuspendUpdate = (m_lSuspendPaintCount > 0)
            If Not m_bSuspendUpdate Then SafeInvalidate(False)
        End Set
    End Property

    Public Property Training() As Boolean
        Get
            Return m_bTraining
        End Get
        Set(ByVal Value As Boolean)
            m_bTraining = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property TransactionName() As String
        Get
            Return m_szTransactionName
        End Get
        Set(ByVal Value As String)
            m_szTransactionName = Value
            SafeInvalidate(False)
        End Set
    End Property

    ''' <summary>
    ''' The table, tab or transaction number shown in the header; -99 shows NoTransactionText.
    ''' </summary>
    Public Property TransactionOffsetNo() As Long
        Get
            Return m_lTransOffsetNo
        End Get
        Set(ByVal Value As Long)
            ' The number is stored as given; the header text chosen from it is worked out where
            ' the header is drawn.
            m_lTransOffsetNo = Value
            SafeInvalidate(False)
        End Set
    End Property

    ''' <summary>
    ''' The seat shown in the header; 0 shows no seat column and -1 shows ALL.
    ''' </summary>
    Public Property SeatNo() As Long
        Get
            Return m_lSeatNo
        End Get
        Set(ByVal Value As Long)
            m_lSeatNo = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property BillNo() As Long
        Get
            Return m_lBillNo
        End Get
        Set(ByVal Value As Long)
            m_lBillNo = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property Covers() As Long
        Get
            Return m_lCovers
        End Get
        Set(ByVal Value As Long)
            m_lCovers = Value
            SafeInvalidate(False)
        End Set
    End Property

    Public Property TransactionType() As eTransType
        Get
            Return m_eTransType
        End Get
        Set(ByVal Value As eTransType)
            m_eTransType = Value
            SafeInvalidate(False)
        End Set
    End Property

    ''' <summary>
    ''' The journal lines (CJournalItem), in display order.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Items() As ArrayList
        Get
            ' This returns the control's own list rather than a copy. Callers that add or remove
            ' lines through it bypass the selection, scrolling and repaint handling of AddItem and
            ' ClearItems.
            Return m_arrItems
        End Get
    End Property

#End Region

#Region "Invalidate"

    ''' <summary>
    ''' Repaints from any thread; bDispatchDirect also paints at once.
    ''' </summary>
    Public Sub SafeInvalidate(ByVal bDispatchDirect As Boolean)
        ' Off the UI thread, the method marshals itself with a synchronous Invoke and so runs the
        ' Else branch on the UI thread. Any exception from Invoke is dropped, so the repaint
        ' request is lost instead of reaching the caller.
        If Me.InvokeRequired Then
            Dim d As New DelegateInvalidate(AddressOf SafeInvalidate)
            Try
                Me.Invoke(d, New Object() {bDispatchDirect})
            Catch ex As Exception
            End Try
        Else
            ' Invalidate only queues a paint, while Update forces it to happen before returning.
            ' That second step is used only when bDispatchDirect asks for it, and any exception it
            ' throws is dropped.
            Me.Invalidate()
            If bDispatchDirect Then
                Try
                    Me.Update()
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' This is the same as SafeInvalidate but limited to rectangle r, which is passed through
    ''' Invoke together with the flag when marshalled.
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

#End Region

#Region "Columns, keys and lines"

    ''' <summary>
    ''' Sets up column iColNo (1-based): its width, whether it starts the line and its alignment.
    ''' </summary>
    Public Sub AddCol(ByVal iColNo As Integer, ByVal iSize As Integer, ByVal bStartLine As Boolean, ByVal eAlign As StringAlignment)
        ' Columns are numbered from 1. A number past the end grows the array with ReDim Preserve;
        ' for example, AddCol(6, ...) on four columns makes six, with column 5 left Nothing. A
        ' number below 1 gives a negative index, and the assignment throws.
        If iColNo > m_arrCols.Length Then
            ReDim Preserve m_arrCols(iColNo - 1)
        End If
        ' A fresh column object replaces the old one in the slot, rather than the existing one
        ' being edited.
        Dim objCol As New CustomJournalCol
        objCol.m_lSize = iSize
        objCol.m_bStartLine = bStartLine
        objCol.m_ColFormat = eAlign
        objCol.m_iColNo = iColNo
        m_arrCols(iColNo - 1) = objCol
    End Sub

    ''' <summary>
    ''' Creates key iKey, or updates it when it exists, in the control's theme. The row of user
    ''' keys (keys 3 to 6) along the bottom is as high as the scroll keys' row while any of them
    ''' is visible, and takes no room otherwise.
    ''' </summary>
    Public Sub InitKey(ByVal iKey As Integer, ByVal objColour As Color, ByVal bVisible As Boolean, ByVal eType As CustomJournalKey.enumButtonType, ByVal szText As String, ByVal objImage As Image)
        ' The shared CustomJournalKey.InitKey creates or updates the key in m_CollKeys. It passes
        ' the control's theme and journal text colour along with the caller's colour.
        CustomJournalKey.InitKey(m_CollKeys, iKey, objColour, bVisible, eType, szText, m_Theme, m_objJournalTextColour, objImage)
        If iKey >= 3 AndAlso iKey <= 6 Then
            ' All four user keys are rechecked, not just the one that changed, so hiding one key
            ' keeps the row while another is still visible. For example, with keys 3 and 5
            ' visible, hiding 3 leaves the height at m_iBottomHeight, and hiding 5 as well drops
            ' it to 0.
            m_iExtraKeyHeight = 0
            For i As Integer = 3 To 6
                If m_CollKeys.ContainsKey(CStr(i)) AndAlso CType(m_CollKeys(CStr(i)), CustomJournalKey).bVisible Then
                    m_iExtraKeyHeight = m_iBottomHeight
                End If
            Next
            SafeInvalidate(False)
        End If
    End Sub

    ''' <summary>
    ''' Adds a line with one entry (key, quantity, value). With bConsolidate, an entry for a line
    ''' already in the journal with the same description, type and unit price joins that line
    ''' instead. bSelect selects the line; bScrollToLast scrolls so the last line shows.
    ''' </summary>
    Public Sub AddItem(ByVal objItem As CJournalItem, ByVal szKey As String, ByVal dQty As Double, ByVal dValue As Double, ByVal bErrorCorrected As Boolean, ByVal bSelect As Boolean, ByVal bScrollToLast As Boolean, ByVal bConsolidate As Boolean)
        Dim iIndex As Integer = -1
        ' Error-corrected entries never consolidate and always get a line of their own. The
        ' quantity is passed on through CInt, which rounds halves to even, so 2.5 becomes 2.
        If bConsolidate AndAlso Not bErrorCorrected Then
            iIndex = FindConsolidateLine(objItem, dQty, dValue)
        End If
        If iIndex >= 0 Then
            CType(m_arrItems(iIndex), CJournalItem).AddItem(szKey, CInt(dQty), dValue, bErrorCorrected)
        Else
            objItem.AddItem(szKey, CInt(dQty), dValue, bErrorCorrected)
            ' ArrayList.Add returns the new line's index, which AfterAdd uses for selection and
            ' scrolling.
            iIndex = m_arrItems.Add(objItem)
        End If
        AfterAdd(iIndex, bSelect, bScrollToLast)
    End Sub

    ''' <summary>
    ''' The same as AddItem without consolidation, the line going straight after the line that
    ''' holds szAfterKey (at the end when no line holds it).
    ''' </summary>
    Public Sub InsertItemAfter(ByVal objItem As CJournalItem, ByVal szAfterKey As String, ByVal szKey As String, ByVal iQty As Integer, ByVal dValue As Double, ByVal bErrorCorrected As Boolean, ByVal bSelect As Boolean, ByVal bScrollToLast As Boolean)
        ' The first line that holds szAfterKey wins. For example, with lines A, B and C where B
        ' holds the key, iIndex becomes 2 and the new line goes between B and C.
        Dim iIndex As Integer = -1
        For i As Integer = 0 To m_arrItems.Count - 1
            If CType(m_arrItems(i), CJournalItem).HasKey(szAfterKey) Then
                iIndex = i + 1
                Exit For
            End If
        Next
        objItem.AddItem(szKey, iQty, dValue, bErrorCorrected)
        If iIndex < 0 Then
            iIndex = m_arrItems.Add(objItem)
        Else
            ' Insert shifts every later line down by one place.
            m_arrItems.Insert(iIndex, objItem)
        End If
        AfterAdd(iIndex, bSelect, bScrollToLast)
    End Sub

    ''' <summary>
    ''' The search runs from the last line backwards, so the most recent matching line takes the
    ''' entry. Unit prices are compared after rounding to 2 places; for example, a line with a
    ''' quantity of 3 and a total of 7.50 matches a new entry of 1 at 2.50. A zero quantity on
    ''' either side never matches, which also avoids dividing by zero.
    ''' </summary>
    Private Function FindConsolidateLine(ByVal objItem As CJournalItem, ByVal dQty As Double, ByVal dValue As Double) As Integer
        For i As Integer = m_arrItems.Count - 1 To 0 Step -1
            Dim objLine As CJournalItem = CType(m_arrItems(i), CJournalItem)
            If Not objLine.ErrorCorrected AndAlso objLine.Description = objItem.Description AndAlso objLine.LineType = objItem.LineType _
               AndAlso objLine.CondimentItem = objItem.CondimentItem AndAlso objLine.JournalLineType = objItem.JournalLineType _
               AndAlso objLine.TotalQty <> 0 AndAlso dQty <> 0 AndAlso Math.Round(objLine.TotalVal / objLine.TotalQty, 2) = Math.Round(dValue / dQty, 2) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' When both are asked, bScrollToLast wins over scrolling to the selected line. Selection is
    ''' set before scrolling in either case.
    ''' </summary>
    Private Sub AfterAdd(ByVal iIndex As Integer, ByVal bSelect As Boolean, ByVal bScrollToLast As Boolean)
        If bSelect Then
            m_iCurrentSelected = iIndex
            m_objCurrentItem = CType(m_arrItems(iIndex), CJournalItem)
        End If
        If bScrollToLast Then
            ScrollIntoView(m_arrItems.Count - 1)
        ElseIf bSelect Then
            ScrollIntoView(iIndex)
        End If
        SafeInvalidate(False)
    End Sub

    ''' <summary>
    ''' The height cache is kept, because its keys hold everything the measurement depends on and
    ''' stay valid for later lines.
    ''' </summary>
    Public Sub ClearItems()
        m_arrItems.Clear()
        m_iTopIndex = 0
        m_iCurrentSelected = -1
        m_objCurrentItem = Nothing
        SafeInvalidate(False)
    End Sub

    ''' <summary>
    ''' The size of szText in the control font.
    ''' </summary>
    Public Function getCharSize(ByVal szText As String) As SizeF
        ' The cached measuring Graphics is used when it exists. Otherwise a temporary one is made
        ' and disposed before returning. The cached one is left alone because Dispose owns it.
        Dim g As Graphics = m_Graphics
        Dim bOwn As Boolean = False
        If g Is Nothing Then
            g = Me.CreateGraphics()
            bOwn = True
        End If
        Dim objSize As SizeF = g.MeasureString(szText, Me.Font)
        If bOwn Then g.Dispose()
        Return objSize
    End Function

    ''' <summary>
    ''' Formats a money value as the till screens show it: "£1,234.50"; with a symbol a negative
    ''' value gets the minus before it ("-£3.50").
    ''' </summary>
    Friend Shared Function FormatVal(ByVal szCurrency As String, ByVal dVal As Double) As String
        ' A Nothing currency is treated as no symbol. Format uses the current culture's
        ' separators, so the same value can read differently on another locale.
        If szCurrency Is Nothing Then szCurrency = String.Empty
        Dim szRetVal As String = szCurrency & Format(dVal, "##,##0.00")
        If szCurrency.Length > 0 AndAlso dVal < 0 Then
            ' A negative value with a symbol is formatted again with the sign moved first. For
            ' example, ("£", -3.5) first gives "£-3.50" and then "-£3.50". With no symbol,
            ' Format's own "-3.50" is kept.
            szRetVal = "-" & szCurrency & Format(-dVal, "##,##0.00")
        End If
        Return szRetVal
    End Function

#End Region

#Region "Scrolling"

    ''' <summary>
    ''' The height journal lines may fill: between the header (and transaction selector) and the
    ''' bottom strip.
    ''' </summary>
    Private Function LinesAreaHeight() As Integer
        ' For example, a Height of 400 with a bottom strip of 40, a user-key row of 40, a header
        ' of 30 and a selector of 40 gives 400 - 40 - 40 - 72 = 248. The 2 matches the top offset
        ' DrawColLines uses.
        Return Height - m_iBottomHeight - m_iExtraKeyHeight - (2 + HeaderSize + m_iTransactionSelectorHeight)
    End Function

    ''' <summary>
    ''' The Graphics is created once and cached until Dispose; Resize does not drop it. If creating
    ''' it fails the field stays Nothing, and callers fall back to estimates.
    ''' </summary>
    Private Function MeasureGraphics() As Graphics
        If m_Graphics Is Nothing Then
            Try
                m_Graphics = Me.CreateGraphics()
            Catch ex As Exception
                m_Graphics = Nothing
            End Try
        End If
        Return m_Graphics
    End Function

    ''' <summary>
    ''' How many lines from iTop fit, by the rule DrawControl draws them (at least one).
    ''' </summary>
    Private Function LinesThatFit(ByVal iTop As Integer) As Integer
        ' Line heights vary with wrapping, so lines are summed one by one from iTop. For example,
        ' with 100 pixels available and lines of 30 each, three fit, because the fourth would make
        ' 120.
        Dim g As Graphics = MeasureGraphics()
        Dim iAvail As Integer = LinesAreaHeight()
        Dim iUsed As Integer = 0
        Dim iCount As Integer = 0
        ' Without a Graphics to measure with, the count from m_iItemsInView is used, which is the
        ' same figure ItemAt relies on.
        If g Is Nothing Then Return Math.Max(m_iItemsInView, 1)
        For i As Integer = iTop To m_arrItems.Count - 1
            iUsed += GetItemHeight(g, CType(m_arrItems(i), CJournalItem))
            If iUsed > iAvail Then Exit For
            iCount += 1
        Next
        ' The result is at least 1, so a single line taller than the area still counts as in view.
        ' This also keeps the scrolling loops moving forward.
        Return Math.Max(iCount, 1)
    End Function

    ''' <summary>
    ''' Moves TopIndex the least so that line iIndex is drawn.
    ''' </summary>
    Private Sub ScrollIntoView(ByVal iIndex As Integer)
        ' A line above the view becomes the top line. A line below the view moves the top down one
        ' line at a time until it fits, re-measuring each time because heights vary. For example,
        ' from top 0 with three lines fitting, index 5 ends with a top of 3.
        If iIndex < 0 Then Exit Sub
        If iIndex < m_iTopIndex Then
            m_iTopIndex = iIndex
            Exit Sub
        End If
        ' The check that m_iTopIndex stays below iIndex ends the loop at iIndex at worst, even if
        ' LinesThatFit keeps returning 1.
        Do While m_iTopIndex < iIndex AndAlso iIndex >= m_iTopIndex + LinesThatFit(m_iTopIndex)
            m_iTopIndex += 1
        Loop
    End Sub

    ''' <summary>
    ''' Moves the selected line up one (the view follows it); with nothing selected the view moves
    ''' up one line. Raises OnJournalScroll when something moved.
    ''' </summary>
    Public Sub ScrollUp()
        ' Off the UI thread, the call is re-run there through Invoke and this call returns. Any
        ' exception from Invoke is dropped.
        If Me.InvokeRequired Then
            Try
                Me.Invoke(New DelegateScrollup(AddressOf ScrollUp))
            Catch ex As Exception
            End Try
            Exit Sub
        End If
        Dim bMoved As Boolean = False
        If m_iCurrentSelected > 0 AndAlso Not m_bMultiSelectMode Then
            m_iCurrentSelected -= 1
            m_objCurrentItem = CType(m_arrItems(m_iCurrentSelected), CJournalItem)
            ScrollIntoView(m_iCurrentSelected)
            bMoved = True
        ElseIf (m_iCurrentSelected < 0 OrElse m_bMultiSelectMode) AndAlso m_iTopIndex > 0 Then
            m_iTopIndex -= 1
            bMoved = True
        End If
        If bMoved Then
            SafeInvalidate(False)
            If m_bEnableRaisingEvents Then RaiseEvent OnJournalScroll(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Moves the selected line down one (the view follows it); with nothing selected the view
    ''' moves down one line while lines are hidden below. Raises OnJournalScroll when something
    ''' moved.
    ''' </summary>
    Public Sub ScrollDown()
        ' The same marshalling as ScrollUp applies here.
        If Me.InvokeRequired Then
            Try
                Me.Invoke(New DelegateScrollDown(AddressOf ScrollDown))
            Catch ex As Exception
            End Try
            Exit Sub
        End If
        Dim bMoved As Boolean = False
        If m_iCurrentSelected >= 0 AndAlso Not m_bMultiSelectMode Then
            ' In single-select mode with the selection on the last line, nothing moves and no
            ' event is raised.
            If m_iCurrentSelected < m_arrItems.Count - 1 Then
                m_iCurrentSelected += 1
                m_objCurrentItem = CType(m_arrItems(m_iCurrentSelected), CJournalItem)
                ScrollIntoView(m_iCurrentSelected)
                bMoved = True
            End If
        ElseIf m_iTopIndex + LinesThatFit(m_iTopIndex) < m_arrItems.Count Then
            m_iTopIndex += 1
            bMoved = True
        End If
        If bMoved Then
            SafeInvalidate(False)
            If m_bEnableRaisingEvents Then RaiseEvent OnJournalScroll(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Repeats the held scroll key, faster on each tick.
    ''' </summary>
    Private Sub m_RepeatTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' MouseUp and MouseMove clear m_objRepeatKey, so a tick after release stops the timer
        ' instead of scrolling.
        If m_objRepeatKey Is Nothing Then
            m_RepeatTimer.Enabled = False
            Exit Sub
        End If
        Select Case m_objRepeatKey.eKeyType
            Case CustomJournalKey.enumButtonType.eScrollUp
                ScrollUp()
            Case CustomJournalKey.enumButtonType.eScrollDown
                ScrollDown()
        End Select
        ' The timer is handed to CustomJournalKey.RepeatFaster after each scroll, which is why
        ' MouseDown sets the interval back to 500 on each new press.
        CustomJournalKey.RepeatFaster(m_RepeatTimer)
    End Sub

#End Region

#Region "Mouse"

    ''' <summary>
    ''' The visible key under the point, or Nothing.
    ''' </summary>
    Private Function KeyAt(ByVal x As Integer, ByVal y As Integer) As CustomJournalKey
        ' The first visible key in the collection's order whose HitTest matches is returned.
        ' Continue For moves on past a hidden scroll key, so another key overlapping it can still
        ' be found.
        For Each objKey As CustomJournalKey In m_CollKeys.Values
            If objKey.bVisible AndAlso objKey.HitTest(x, y) Then
                Select Case objKey.eKeyType
                    Case CustomJournalKey.enumButtonType.eScrollUp, CustomJournalKey.enumButtonType.eScrollDown
                        If Not m_bShowScrollKeys Then Continue For
                End Select
                Return objKey
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The journal line drawn under the point in the last paint, or Nothing.
    ''' </summary>
    Private Function ItemAt(ByVal x As Integer, ByVal y As Integer) As CJournalItem
        ' Only the range drawn in the last paint is searched, from TopIndex for m_iItemsInView
        ' lines. Lines outside it never match, whatever positions they still hold. The right edge
        ' of a line is taken as the control's Width.
        Dim iLast As Integer = Math.Min(m_arrItems.Count - 1, m_iTopIndex + m_iItemsInView - 1)
        For i As Integer = m_iTopIndex To iLast
            Dim objItem As CJournalItem = CType(m_arrItems(i), CJournalItem)
            If x >= objItem.XPos AndAlso x < Width AndAlso y >= objItem.YPos AndAlso y < objItem.YPos + objItem.Height Then
                Return objItem
            End If
        Next
        Return Nothing
    End Function

    Private Sub CustomJournal_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown
        ' The press position is kept so that MouseUp can compare it with the release, and so that
        ' DoubleClick, which carries no position, can find the line.
        m_objLastMouseArgs = e
        m_bMouseDown = True
        Dim objKey As CustomJournalKey = KeyAt(e.X, e.Y)
        If Not objKey Is Nothing Then
            ' A key takes the press before any line beneath it. Keys other than the scroll keys
            ' only show as pressed here; their events come from MouseUp.
            objKey.fsState = Theme.States.MouseDown
            Sounds.DoClick()
            Select Case objKey.eKeyType
                Case CustomJournalKey.enumButtonType.eScrollUp, CustomJournalKey.enumButtonType.eScrollDown
                    ' The first scroll happens at once; holding the key repeats it after 500 ms.
                    m_objRepeatKey = objKey
                    If objKey.eKeyType = CustomJournalKey.enumButtonType.eScrollUp Then
                        ScrollUp()
                    Else
                        ScrollDown()
                    End If
                    ' Each hold starts again from 500 ms, however far RepeatFaster sped the timer
                    ' up during the last hold.
                    m_RepeatTimer.Interval = 500
                    m_RepeatTimer.Enabled = True
            End Select
            SafeInvalidate(False)
            Exit Sub
        End If
        Dim objItem As CJournalItem = ItemAt(e.X, e.Y)
        If Not objItem Is Nothing Then
            Dim iIndex As Integer = m_arrItems.IndexOf(objItem)
            m_objCurrentItem = objItem
            ' In multi-select mode the tap toggles the line's highlight and leaves
            ' m_iCurrentSelected as it was. In single-select mode the index is set and HiLighted
            ' is not touched. m_objCurrentItem follows the tapped line in both modes.
            If m_bMultiSelectMode Then
                objItem.HiLighted = Not objItem.HiLighted
                If m_bSelectionSelectsCondiments Then
                    ' The condiment lines straight after a line belong to it.
                    For i As Integer = iIndex + 1 To m_arrItems.Count - 1
                        Dim objCond As CJournalItem = CType(m_arrItems(i), CJournalItem)
                        ' The walk stops at the first line that is not a condiment, so only the
                        ' run straight after the tapped line follows its highlight.
                        If Not objCond.IsCondimentType Then Exit For
                        objCond.HiLighted = objItem.HiLighted
                    Next
                End If
            Else
                m_iCurrentSelected = iIndex
            End If
            Sounds.DoClick()
            SafeInvalidate(False)
        End If
    End Sub

    Private Sub CustomJournal_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseMove
        If Not m_bMouseDown Then Exit Sub
        ' A press that slides off its key lets the key go: it stops repeating and raises nothing.
        For Each objKey As CustomJournalKey In m_CollKeys.Values
            If objKey.fsState = Theme.States.MouseDown AndAlso Not objKey.HitTest(e.X, e.Y) Then
                objKey.fsState = Theme.States.Normal
                ' Only the key that is repeating stops the timer; other keys that slide off just
                ' return to normal.
                If objKey Is m_objRepeatKey Then
                    m_RepeatTimer.Enabled = False
                    m_objRepeatKey = Nothing
                End If
                SafeInvalidate(False)
            End If
        Next
    End Sub

    Private Sub CustomJournal_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseUp
        ' Repeating stops on any release, before the checks below, so it ends even when events are
        ' off.
        m_RepeatTimer.Enabled = False
        m_objRepeatKey = Nothing
        Dim bWasDown As Boolean = m_bMouseDown
        m_bMouseDown = False
        Dim objPressed As CustomJournalKey = Nothing
        Dim bOnKey As Boolean = False
        For Each objKey As CustomJournalKey In m_CollKeys.Values
            If objKey.fsState = Theme.States.MouseDown Then
                ' A key counts as pressed only when both the press and the release are on it.
                ' Every pressed key is set back to normal, even when no event will be raised.
                If objKey.HitTest(e.X, e.Y) Then objPressed = objKey
                objKey.fsState = Theme.States.Normal
                SafeInvalidate(False)
            End If
        Next
        If Not KeyAt(e.X, e.Y) Is Nothing Then bOnKey = True
        ' Events need EnableRaisingEvents, and also a press that this control saw; a release with
        ' no matching MouseDown raises nothing.
        If Not (m_bEnableRaisingEvents AndAlso bWasDown) Then Exit Sub

        If Not objPressed Is Nothing Then
            Select Case objPressed.eKeyType
                ' User keys 1 to 4 report their number together with the key's ItemData. The
                ' previous and next transaction keys pass False and True respectively.
                Case CustomJournalKey.enumButtonType.eUserKey1
                    RaiseEvent OnUserKeyPress(Me, New cKeyPressEventArgs(1, objPressed.ItemData))
                Case CustomJournalKey.enumButtonType.eUserKey2
                    RaiseEvent OnUserKeyPress(Me, New cKeyPressEventArgs(2, objPressed.ItemData))
                Case CustomJournalKey.enumButtonType.eUserKey3
                    RaiseEvent OnUserKeyPress(Me, New cKeyPressEventArgs(3, objPressed.ItemData))
                Case CustomJournalKey.enumButtonType.eUserKey4
                    RaiseEvent OnUserKeyPress(Me, New cKeyPressEventArgs(4, objPressed.ItemData))
                Case CustomJournalKey.enumButtonType.ePrevTrans
                    RaiseEvent OnTransactionChange(Me, New cTransactionChangeEventArgs(False))
                Case CustomJournalKey.enumButtonType.eNextTrans
                    RaiseEvent OnTransactionChange(Me, New cTransactionChangeEventArgs(True))
            End Select
        ElseIf Not bOnKey AndAlso KeyAt(m_objLastMouseArgs.X, m_objLastMouseArgs.Y) Is Nothing Then
            ' Only a release over the line (or the empty area) that was pressed raises its event.
            Dim objItem As CJournalItem = ItemAt(e.X, e.Y)
            ' A press on one line and a release on another raises nothing. A press and release
            ' both on the empty area give Nothing twice, which counts as the same, and raise
            ' OnJournalAreaPressed with no item.
            If Not objItem Is ItemAt(m_objLastMouseArgs.X, m_objLastMouseArgs.Y) Then Exit Sub
            Dim objArgs As New CustomJournalEventArgs(objItem)
            If Not objItem Is Nothing Then
                RaiseEvent OnJournalItemClicked(Me, objArgs)
            Else
                RaiseEvent OnJournalAreaPressed(Me, objArgs)
            End If
            ' The handler can set Redraw on the arguments to ask for a repaint after it has
            ' changed lines.
            If objArgs.Redraw Then SafeInvalidate(False)
        End If
    End Sub

    Private Sub CustomJournal_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles Me.DoubleClick
        If m_objLastMouseArgs Is Nothing OrElse Not m_bEnableRaisingEvents Then Exit Sub
        ' The line is found at the last MouseDown position, because DoubleClick's EventArgs carry
        ' none. A double click on the empty area raises nothing.
        Dim objItem As CJournalItem = ItemAt(m_objLastMouseArgs.X, m_objLastMouseArgs.Y)
        If Not objItem Is Nothing Then
            Dim objArgs As New CustomJournalEventArgs(objItem)
            RaiseEvent OnJournalItemDoubleClicked(Me, objArgs)
            If objArgs.Redraw Then SafeInvalidate(False)
        End If
    End Sub

    ''' <summary>
    ''' The off-screen buffer has the old size, and the columns follow the width.
    ''' </summary>
    Private Sub CustomJournal_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        ' The buffer is dropped here so that a bitmap of the old size is not reused.
        If m_bmpOffscreen IsNot Nothing Then
            m_bmpOffscreen.Dispose()
            m_bmpOffscreen = Nothing
        End If
        ' The column sizes follow the new width, and the repaint then draws with them.
        CalcColSizes()
        SafeInvalidate(False)
    End Sub

#End Region

#Region "Painting"

    Private Sub PaintHeaderRect(ByVal g As Graphics, ByVal r As Rectangle)
        ' A header of no height has nothing to fill (the gradient brush needs a height).
        If r.Height <= 0 OrElse r.Width <= 0 Then Exit Sub
        Theme.cUtils.PaintHeaderRect(g, r, m_HeaderBackColour, m_Theme, Nothing)
    End Sub

    ''' <summary>
    ''' This passes the key to its own Draw with the font the caller chose.
    ''' </summary>
    Private Sub DrawKey(ByVal objKey As CustomJournalKey, ByVal g As Graphics, ByVal objFont As Font)
        objKey.Draw(g, objFont)
    End Sub

    ''' <summary>
    ''' The columns of the current layout as (qty, description, price, extra): the extra column is
    ''' the date (dated layout, drawn first) or the delete mark (delete layout, drawn last).
    ''' </summary>
    Private Sub GetColRects(ByVal objItem As CJournalItem, ByRef rQty As Rectangle, ByRef rDesc As Rectangle, ByRef rPrice As Rectangle, ByRef rExtra As Rectangle)
        ' Columns are laid left to right from the line's XPos, each as wide as its m_arrCols
        ' entry. For example, in the standard layout with XPos 10 and sizes 40, 200 and 80, the
        ' quantity spans 10 to 50, the description 50 to 250 and the price 250 to 330. The
        ' standard layout leaves rExtra empty.
        Dim x As Integer = objItem.XPos
        Dim h As Integer = objItem.Height
        Dim y As Integer = objItem.YPos
        Select Case m_eFormat
            Case enumFormat.eJournalWithDate
                rExtra = New Rectangle(x, y, m_arrCols(0).m_lSize, h) : x += m_arrCols(0).m_lSize
                rQty = New Rectangle(x, y, m_arrCols(1).m_lSize, h) : x += m_arrCols(1).m_lSize
                rDesc = New Rectangle(x, y, m_arrCols(2).m_lSize, h) : x += m_arrCols(2).m_lSize
                rPrice = New Rectangle(x, y, m_arrCols(3).m_lSize, h)
            Case Else
                rQty = New Rectangle(x, y, m_arrCols(0).m_lSize, h) : x += m_arrCols(0).m_lSize
                rDesc = New Rectangle(x, y, m_arrCols(1).m_lSize, h) : x += m_arrCols(1).m_lSize
                rPrice = New Rectangle(x, y, m_arrCols(2).m_lSize, h) : x += m_arrCols(2).m_lSize
                If m_eFormat = enumFormat.eJournalWithDelete Then
                    rExtra = New Rectangle(x, y, m_arrCols(3).m_lSize, h)
                Else
                    rExtra = Rectangle.Empty
                End If
        End Select
    End Sub

    ''' <summary>
    ''' This reads the same column index that GetColRects uses for the description, so height
    ''' measurement and drawing agree on the wrap width.
    ''' </summary>
    Private Function DescriptionWidth() As Integer
        If m_eFormat = enumFormat.eJournalWithDate Then Return m_arrCols(2).m_lSize
        Return m_arrCols(1).m_lSize
    End Function

    ''' <summary>
    ''' The line's own font: its FontName/FontSize, or the control font's where those are unset.
    ''' </summary>
    Private Function GetItemFont(ByVal objItem As CJournalItem) As Font
        ' An empty name or a size below 1 falls back to the control font, and the style always
        ' comes from the control font. Both callers dispose the font they get back.
        Dim szName As String = objItem.FontName
        Dim sSize As Single = objItem.FontSize
        If szName.Length = 0 Then szName = Me.Font.Name
        If sSize < 1 Then sSize = Me.Font.Size
        Return cFonts.GetFont(szName, sSize, Me.Font.Style)
    End Function

    Private Function GetItemText(ByVal objItem As CJournalItem) As String
        Dim szText As String = objItem.Description
        If szText Is Nothing Then szText = String.Empty
        ' Condiment lines are indented by two spaces. With adjusted times shown, a count of 3
        ' turns "Burger" into "Burger (x3)".
        If objItem.IsCondimentType Then szText = "  " & szText
        If m_bShowAdjustedTimes AndAlso objItem.AdjustedTimes > 0 Then
            szText &= " (x" & objItem.AdjustedTimes.ToString & ")"
        End If
        Return szText
    End Function

    ''' <summary>
    ''' The height of a line: its description wrapped in the description column in its font, plus
    ''' ItemSpace. Heights are kept by font, width and text.
    ''' </summary>
    Private Function GetItemHeight(ByVal g As Graphics, ByVal objItem As CJournalItem) As Integer
        Dim szText As String = GetItemText(objItem)
        ' Blank and rule lines, and lines with no text, are measured as "X". They therefore get
        ' one text line of height in the line's font.
        If objItem.JournalLineType <> CJournalItem.eJournalLineType.eJournalLine OrElse szText.Length = 0 Then szText = "X"
        Dim iWidth As Integer = Math.Max(DescriptionWidth(), 1)
        ' The key holds everything the measurement depends on: the line font, the control font,
        ' the wrap width and the text. A change in any of these gives a new measurement, while
        ' ItemSpace is added afterwards.
        Dim szCacheKey As String = objItem.FontName & "|" & objItem.FontSize & "|" & Me.Font.Name & "|" & Me.Font.Size & "|" & iWidth & "|" & szText
        Dim iHeight As Integer
        If m_collItemHeights.ContainsKey(szCacheKey) Then
            iHeight = CInt(m_collItemHeights(szCacheKey))
        Else
            Dim objFont As Font = GetItemFont(objItem)
            ' For example, a measured height of 17.3 is rounded up to 18, and with an ItemSpace of
            ' 4 the line takes 22. The width is at least 1, so a zero-width column still measures.
            iHeight = CInt(Math.Ceiling(g.MeasureString(szText, objFont, iWidth).Height))
            objFont.Dispose()
            m_collItemHeights(szCacheKey) = iHeight
        End If
        Return iHeight + m_iItemSpace
    End Function

    ''' <summary>
    ''' iHalfGap is the right margin, so the line's box runs from XPos to Width minus iHalfGap.
    ''' </summary>
    Private Sub DrawItem(ByVal g As Graphics, ByVal objItem As CJournalItem, ByVal eState As DrawState, ByVal iHalfGap As Integer)
        Dim iRight As Integer = Width - iHalfGap
        Dim rLine As New Rectangle(objItem.XPos, objItem.YPos, iRight - objItem.XPos, objItem.Height)

        ' Colours of -1 are unset: the line then takes the journal's colours.
        If eState = DrawState.DrawHilight Then
            Using objBrush As New SolidBrush(m_objJournalHilightColour)
                g.FillRectangle(objBrush, rLine)
            End Using
        ElseIf objItem.BackColor <> -1 AndAlso objItem.BackColor <> 0 Then
            Using objBrush As New SolidBrush(Color.FromArgb(CInt(objItem.BackColor)))
                g.FillRectangle(objBrush, rLine)
            End Using
        End If

        ' A blank line draws only its background. A rule line draws a black line across its
        ' middle, inset 2 pixels at each end. Neither draws text.
        Select Case objItem.JournalLineType
            Case CJournalItem.eJournalLineType.eBlankLine
                Exit Sub
            Case CJournalItem.eJournalLineType.eLine
                Dim iMid As Integer = objItem.YPos + CInt(objItem.Height / 2)
                g.DrawLine(m_objBlackPen, objItem.XPos + 2, iMid, iRight - 2, iMid)
                Exit Sub
        End Select

        ' Lines sent to the kitchen take SentToKPColour before their own colour, and their own
        ' colour before the journal's text colour.
        Dim objColour As Color = m_objJournalTextColour
        If objItem.SentToKPKV Then
            objColour = m_objSentToKPColour
        ElseIf objItem.JournalTextColour <> -1 Then
            objColour = Color.FromArgb(CInt(objItem.JournalTextColour))
        End If

        Dim rQty, rDesc, rPrice, rExtra As Rectangle
        GetColRects(objItem, rQty, rDesc, rPrice, rExtra)
        ' Text keeps 2 pixels off the bevel at either side (the date column is measured to fit
        ' its text exactly, so it is left as it is).
        If m_eFormat <> enumFormat.eJournalWithDate Then rQty.Offset(2, 0)
        If m_eFormat <> enumFormat.eJournalWithDelete Then rPrice.Width -= 2

        Dim objFont As Font = GetItemFont(objItem)
        Dim objBrushText As New SolidBrush(objColour)
        ' The quantity and price are kept on one line. The description uses a wrapping format at
        ' the column width, the same width GetItemHeight measured with, so the text fills the
        ' height worked out for it.
        Dim objNear As New StringFormat(StringFormatFlags.NoWrap)
        Dim objFar As New StringFormat(StringFormatFlags.NoWrap)
        objFar.Alignment = StringAlignment.Far
        Dim objWrap As New StringFormat()

        ' A quantity of 0 is left blank.
        If Not objItem.QuantityColoumHidden AndAlso objItem.TotalQty <> 0 Then
            g.DrawString(objItem.TotalQty.ToString, objFont, objBrushText, rQty, objNear)
        End If
        g.DrawString(GetItemText(objItem), objFont, objBrushText, rDesc, objWrap)
        If Not objItem.ValueColoumHidden Then
            Dim szVal As String
            If objItem.FormatValueAsLong Then
                ' CLng rounds halves to even, so a total of 2.5 shows as 2.
                szVal = CLng(objItem.TotalVal).ToString
            Else
                szVal = FormatVal(objItem.CurrencySymbol, objItem.TotalVal)
            End If
            g.DrawString(szVal, objFont, objBrushText, rPrice, objFar)
        End If
        Select Case m_eFormat
            Case enumFormat.eJournalWithDate
                ' In this format the "/" is replaced by the current culture's date separator.
                g.DrawString(objItem.SoldDate.ToString("dd/MM/yyyy"), objFont, objBrushText, rExtra, objNear)
            Case enumFormat.eJournalWithDelete
                Dim objCentre As New StringFormat(StringFormatFlags.NoWrap)
                objCentre.Alignment = StringAlignment.Center
                g.DrawString("X", objFont, m_objRedBrush, rExtra, objCentre)
                objCentre.Dispose()
        End Select

        ' An error-corrected line is struck through in red.
        If objItem.ErrorCorrected Then
            ' The strike sits in the middle of the text part, leaving out ItemSpace. For example,
            ' a height of 22 with a spacing of 4 puts it 9 pixels below the line's top.
            Dim iMid As Integer = objItem.YPos + CInt((objItem.Height - m_iItemSpace) / 2)
            g.DrawLine(m_objRedPen, objItem.XPos, iMid, iRight - 2, iMid)
        End If

        ' The font, brush and string formats were made for this line alone, so they are released
        ' before the next line is drawn.
        objWrap.Dispose()
        objFar.Dispose()
        objNear.Dispose()
        objBrushText.Dispose()
        objFont.Dispose()
    End Sub

    ''' <summary>
    ''' Light vertical lines between the columns, from below the header to the bottom strip.
    ''' </summary>
    Private Sub DrawColLines(ByVal g As Graphics)
        Dim iHalfGap As Integer = 0
        ' CInt rounds halves to even, so a border gap of 5 gives a half gap of 2.
        If m_iBorderGap > 0 Then iHalfGap = CInt(m_iBorderGap / 2)
        Dim iTop As Integer = 2 + HeaderSize + m_iTransactionSelectorHeight
        Dim iBottom As Integer = Height - m_iBottomHeight - m_iExtraKeyHeight
        ' A divider follows each column except the last. For example, with a side width of 0, a
        ' half gap of 5 and sizes 40, 200 and 80, the standard layout draws two dividers, at 45
        ' and 245.
        Dim iCols As Integer = 3
        If m_eFormat <> enumFormat.eStdJounal Then iCols = 4
        Dim x As Integer = SideInfoWidth + iHalfGap
        Using objPen As New Pen(Color.LightGray)
            For i As Integer = 0 To iCols - 2
                x += m_arrCols(i).m_lSize
                g.DrawLine(objPen, x, iTop, x, iBottom)
            Next
        End Using
    End Sub

#End Region

    Partial Public Class CJournalItem

        ''' <summary>
        ''' GetItemText appends this count to the description while ShowAdjustedTimes is on, and
        ''' only when the count is above 0.
        ''' </summary>
        Public Property AdjustedTimes() As Integer
            Get
                Return m_iAdjustedTimes
            End Get
            Set(ByVal Value As Integer)
                m_iAdjustedTimes = Value
            End Set
        End Property

        ''' <summary>
        ''' Never Nothing: an unset GUID reads as an empty string.
        ''' </summary>
        Public ReadOnly Property LinkedPluModGUID() As String
            Get
                If m_szLinkedPluModGUID Is Nothing Then Return String.Empty
                Return m_szLinkedPluModGUID
            End Get
        End Property

        ''' <summary>
        ''' DrawItem shows the total as a whole number instead of a currency value when this is
        ''' True.
        ''' </summary>
        Public ReadOnly Property FormatValueAsLong() As Boolean
            Get
                Return m_bFormatValueAsLong
            End Get
        End Property

        ''' <summary>
        ''' DrawItem leaves the price column empty when this is True.
        ''' </summary>
        Public ReadOnly Property ValueColoumHidden() As Boolean
            Get
                Return m_bValueColoumHidden
            End Get
        End Property

        ''' <summary>
        ''' DrawItem leaves the quantity column empty when this is True, even for a nonzero
        ''' quantity.
        ''' </summary>
        Public ReadOnly Property QuantityColoumHidden() As Boolean
            Get
                Return m_bQuantityColoumHidden
            End Get
        End Property

        ''' <summary>
        ''' This date is drawn in the extra column only in the dated layout.
        ''' </summary>
        Public ReadOnly Property SoldDate() As Date
            Get
                Return m_dtSoldDate
            End Get
        End Property

    End Class

End Class
End Namespace
