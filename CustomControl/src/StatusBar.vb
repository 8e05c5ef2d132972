' Draws a horizontal strip of panes and raises click and long-press events for them. Each pane is
' a StatusBarItem kept in a Collection under the name of its eStatusTypes value. Setters and the
' Safe* methods change one pane under m_objCollItemsLock, then invalidate only that pane's
' rectangle, using Invoke to move to the UI thread when called from another one. Painting walks
' the panes in insertion order; any pane with a negative Position is placed at the right edge of
' the pane before it. Each pane gets a themed or gradient background, an optional image and its
' text, drawn either straight to the screen or through an offscreen bitmap. A one-second timer
' toggles flash and alternate-text states, refreshes the time pane and turns a press held past
' four seconds into LongPaneClick.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports CustomControl.Theme

Namespace CustomControl
''' <summary>
''' Panes live in m_collItems and are reached only through the enum-indexed properties below. The
''' control itself holds the press state, the flash phase, the offscreen bitmap and the two locks
''' that painting, mouse handling and the timer share.
''' </summary>
Public Class StatusBar
    Inherits System.Windows.Forms.Control
    ''' <summary>
    ''' Members number from 0 up to eMasterECR at 3, then eNetworkComms is fixed at 5, so no member
    ''' has the value 4 and the rest continue from 6. Panes are stored under the member name from
    ''' ToString, not the number, so renaming a member changes its key.
    ''' </summary>
    Public Enum eStatusTypes
        eSignedOn
        eLocation
        ePriceLevel
        eMasterECR
        eNetworkComms = 5
        eThisEcrNo
        eBusDate
        eReceiptStatus
        eKeyPad
        eSerialNo
        eTime
        eCompanyTitle
        ePrinterStatusIcon
        eWifiSignal
        eBattery
        eInternetStatus
        eTabConnectionStatusv1
        eTabConnectionStatusv2
    End Enum


    ''' <summary>
    ''' Passed with PaneClick and LongPaneClick. Item is the stored pane object itself, so a handler
    ''' that changes it changes what is drawn on the next repaint.
    ''' </summary>
    Public Class StatusBarEventArgs
        Inherits System.EventArgs
        Private m_objPane As StatusBarItem
        Public ReadOnly Property Item() As StatusBarItem
            Get
                Return m_objPane
            End Get
        End Property
        Public Sub New(ByVal objPane As StatusBarItem)
            MyBase.New()
            m_objPane = objPane
        End Sub
    End Class
    ''' <summary>
    ''' Visual Basic Collection indexed from 1 and keyed by the eStatusTypes name. Insertion order
    ''' is the order in which panes are laid out, painted and hit-tested, and AddItem keeps each key
    ''' unique.
    ''' </summary>
    Private m_collItems As New Collection
    ''' <summary>
    ''' Pane under the pointer at MouseDown. It is cleared when the pointer leaves that pane, on
    ''' MouseUp, or when the long press fires, so a non-Nothing value means a click is still
    ''' pending.
    ''' </summary>
    Private m_objInItem As StatusBarItem = Nothing
    Private m_bBeepDisabled As Boolean
    Private m_bShortDate As Boolean
    ''' <summary>
    ''' Created on first use at client size when WinDblBuffer is False. Resize disposes it when its
    ''' size no longer matches, and the next paint creates a new one.
    ''' </summary>
    Private m_bmpOffscreen As Bitmap = Nothing
    Private m_eTheme As fsButton.Themes = fsButton.Themes.NoTheme
    ''' <summary>
    ''' When True, panes are drawn straight onto the paint Graphics instead of into m_bmpOffscreen.
    ''' </summary>
    Private m_bWinDblBuffer As Boolean = False

    Public Event PaneClick(ByVal sender As Object, ByVal e As StatusBarEventArgs)
    Public Event LongPaneClick(ByVal sender As Object, ByVal e As StatusBarEventArgs)
    ''' <summary>
    ''' Signatures that match the Safe* methods, so those methods can call themselves again on the
    ''' UI thread.
    ''' </summary>
    Private Delegate Sub DelegateSafeSetPaneText(ByVal iPane As eStatusTypes, ByVal szText As String)
    Private Delegate Sub DelegateSafeSetPaneBitMapAlignment(ByVal iPane As eStatusTypes, ByVal eAlign As StringAlignment)
    Private Delegate Sub DelegateSafeSetPaneBitMap(ByVal iPane As eStatusTypes, ByVal objBmp As Bitmap)
    Private Delegate Sub DelegateInvalidateRect(ByVal r As Rectangle)
    Private Delegate Sub DelegateInvalidate()
    ''' <summary>
    ''' Built once, so SafeInvalidateRect and SafeInvalidate do not create a new delegate on every
    ''' cross-thread call.
    ''' </summary>
    Private InvokeInvalidateRect As New DelegateInvalidateRect(AddressOf SafeInvalidateRect)
    Private InvokeInvalidate As New DelegateInvalidate(AddressOf SafeInvalidate)
    ''' <summary>
    ''' Ticks every second. Each tick drives the flash phase, the alternate text, the time pane and
    ''' the long-press deadline.
    ''' </summary>
    Private WithEvents m_Timer As Timer = Nothing
    ''' <summary>
    ''' Base colour for the pane gradients, the borders and the theme clear colour. Setting it
    ''' repaints the whole bar.
    ''' </summary>
    Private m_Colour1 As Color = System.Drawing.Color.FromArgb(172, 168, 153)
    ''' <summary>
    ''' Left as Color.Empty, whose ToArgb is 0, so FillRoundRect derives both gradient colours from
    ''' m_Colour1 until a second colour is set.
    ''' </summary>
    Private m_Colour2 As Color
    ''' <summary>
    ''' Long-press deadline. A Date set to Nothing has year 1, and the checks against year 1900 read
    ''' that as no press pending.
    ''' </summary>
    Private m_StartDownTime As Date
    ''' <summary>
    ''' Serialises OnPaint only; pane data is guarded separately by m_objCollItemsLock.
    ''' </summary>
    Private m_objPaintLock As New Object
    ''' <summary>
    ''' -11 matches no real minute or hour, so the first tick always writes the time pane.
    ''' </summary>
    Private m_lLastMin As Integer = -11
    Private m_lLastHour As Integer = -11
    ''' <summary>
    ''' Flips on every tick; panes with FlashImage draw their image only while it is True.
    ''' </summary>
    Private m_bFlashOnState As Boolean
    ''' <summary>
    ''' Guards m_collItems and the fields of the stored panes. The property accessors take it, and
    ''' their setters request the repaint only after releasing it.
    ''' </summary>
    Private m_objCollItemsLock As New Object

#Region "New & Implementation Of Control"

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        'Make the form capable of handling stylus events
        NativeMethods.HandleTouchEvents(Me.Handle)

        ' Reading Me.Handle above creates the window handle during construction. The timer starts
        ' at once with a 1000 ms interval, so a long press resolves on the first tick at or after
        ' its four-second deadline, which is between 4 and about 5 seconds after the press.
        m_Timer = New Timer
        m_Timer.Interval = 1000
        m_Timer.Enabled = True
    End Sub

    ''' <summary>
    ''' Read on each paint, so a change takes effect on the next repaint; no invalidate is requested
    ''' here.
    ''' </summary>
    Public Property WinDblBuffer() As Boolean
        Get
            Return Me.m_bWinDblBuffer
        End Get
        Set(ByVal bValue As Boolean)
            Me.m_bWinDblBuffer = bValue
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Default property, so statusBar(eType) reads as whether a pane of that type has been added.
    ''' Any exception from the lookup yields False.
    ''' </summary>
    Default Public ReadOnly Property HasItem(ByVal eType As eStatusTypes) As Boolean
        Get
            Dim bRet As Boolean = False
            SyncLock (m_objCollItemsLock)
                Try
                    If m_collItems.Contains(eType.ToString) Then
                        bRet = True
                    End If
                Catch ex As Exception
                End Try
            End SyncLock
            Return bRet
        End Get
    End Property
    ''' <summary>
    ''' Registers a pane under eType. If one is already stored, only FontName, FontSize and FontBold
    ''' are copied into it, and the stored pane keeps its text, image and size. A Position below 1
    ''' is replaced by the right edge of the last inserted pane: with the last pane at 100 and width
    ''' 50, the new pane gets 150, and in an empty bar it gets 0.
    ''' </summary>
    Public Sub AddItem(ByVal eType As eStatusTypes, ByVal objItem As StatusBarItem)
        SyncLock (m_objCollItemsLock)
            Try
                ' Both 0 and negative positions are recomputed, so an explicit position of 0 is
                ' kept only when the bar is empty.
                If objItem.Position < 1 Then
                    If m_collItems.Count > 0 Then
                        ' Collection indexes start at 1, so index Count is the most recently added
                        ' pane, which need not be the rightmost one.
                        Dim objLast As StatusBarItem = DirectCast(m_collItems(m_collItems.Count), StatusBarItem)
                        objItem.Position = objLast.Position + objLast.Width
                    Else
                        objItem.Position = 0
                    End If
                End If
                ' Position and StatusType are written into the passed object even when the key
                ' already exists and that object is then discarded.
                objItem.StatusType = eType
                If m_collItems.Contains(eType.ToString) = False Then
                    m_collItems.Add(objItem, eType.ToString)
                Else
                    'Reference the existing item and update the font settings
                    Dim objExistItem As StatusBarItem = DirectCast(m_collItems.Item(eType.ToString), StatusBarItem)
                    With objExistItem
                        .FontName = objItem.FontName
                        .FontSize = objItem.FontSize
                        .FontBold = objItem.FontBold
                    End With
                    ' From here objItem names the stored pane, so the repaint below covers the
                    ' stored pane's rectangle rather than that of the discarded object.
                    objItem = objExistItem
                End If
            Catch ex As Exception
            End Try
        End SyncLock
        ' Repaints the rectangle of the stored pane, outside the lock. A Nothing item is
        ' swallowed above but throws here.
        PaintItem(objItem)
    End Sub
    Public Property [BackPaneColor1]() As Color
        Get
            Return m_Colour1
        End Get
        Set(ByVal col As Color)
            ' An empty rectangle makes SafeInvalidateRect invalidate the whole control, since the
            ' colour affects every pane.
            If m_Colour1 <> col Then
                m_Colour1 = col
                SafeInvalidateRect(New Rectangle(0, 0, 0, 0))
            End If
        End Set
    End Property

    Public Property [BackPaneColor2]() As Color
        Get
            Return m_Colour2
        End Get
        Set(ByVal col As Color)
            If m_Colour2 <> col Then
                m_Colour2 = col
                SafeInvalidateRect(New Rectangle(0, 0, 0, 0))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Callable from any thread. Off the UI thread it calls itself again through the synchronous
    ''' Invoke; any failure of Invoke is dropped, and the text then stays unchanged without notice.
    ''' </summary>
    Public Sub SafeSetPaneText(ByVal iPane As eStatusTypes, ByVal szText As String)
        If Me.InvokeRequired Then
            Dim d As New DelegateSafeSetPaneText(AddressOf SafeSetPaneText)
            Try
                Me.Invoke(d, New Object() {iPane, szText})
            Catch ex As Exception
            End Try
        Else
            PaneText(iPane) = szText
        End If
    End Sub
    ''' <summary>
    ''' The getter returns String.Empty for a type never added. The setter updates only an existing
    ''' pane and repaints it only when the new text differs from the old.
    ''' </summary>
    Public Property PaneText(ByVal iPane As eStatusTypes) As String
        Get
            Dim szRet As String = String.Empty
            SyncLock (m_objCollItemsLock)
                Try
                    If m_collItems.Contains(iPane.ToString) Then
                        szRet = DirectCast(m_collItems.Item(iPane.ToString), StatusBarItem).Text
                    End If
                Catch ex As Exception
                End Try
            End SyncLock
            Return szRet
        End Get
        Set(ByVal szText As String)
            Dim objPane As StatusBarItem = Nothing
            Dim bUpd As Boolean = False
            SyncLock (m_objCollItemsLock)
                'objPane stuff ..
                Try
                    If m_collItems.Contains(iPane.ToString) Then
                        objPane = DirectCast(m_collItems.Item(iPane.ToString), StatusBarItem)
                        If Not objPane Is Nothing Then
                            If objPane.Text <> szText Then
                                objPane.Text = szText
                                bUpd = True
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
                'objPane stuff ..
            End SyncLock
            If bUpd = True Then
                PaintItem(objPane)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Invalidates the full-height strip of one pane. A negative Position is first resolved by
    ''' InitStartingPos, which places every unplaced pane left to right, so the rectangle uses the
    ''' resolved value.
    ''' </summary>
    Private Sub PaintItem(ByRef objItem As StatusBarItem)
        If objItem.Position < 0 Then
            InitStartingPos()
        End If
        Dim objRec As New Rectangle(objItem.Position, 0, objItem.Width, Me.Height)
        SafeInvalidateRect(objRec)
    End Sub
    ''' <summary>
    ''' The getter returns 0 for a missing pane. The setter only stores the new X and requests no
    ''' repaint, so the caller must invalidate the area itself. A negative value makes the pane
    ''' follow the previous pane's right edge the next time the panes are laid out.
    ''' </summary>
    Public Property Position(ByVal iPane As eStatusTypes) As Integer
        Get
            Dim iRet As Integer = 0
            SyncLock (m_objCollItemsLock)
                Try
                    If (m_collItems.Contains(iPane.ToString)) Then
                        Dim objItem As StatusBarItem = DirectCast(m_collItems.Item(iPane.ToString), StatusBarItem)
                        If Not objItem Is Nothing Then
                            iRet = objItem.Position
                        End If
                    End If
                Catch ex As Exception
                End Try
            End SyncLock
            Return iRet
        End Get
        Set(ByVal iValue As Integer)
            SyncLock (m_objCollItemsLock)
                Try
                    If m_collItems.Contains(iPane.ToString) Then
                        Dim objItem As StatusBarItem = DirectCast(m_collItems.Item(iPane.ToString), StatusBarItem)
                        If objItem.Position <> iValue Then
                            objItem.Position = iValue
                        End If
                    End If
                Catch ex As Exception
                End Try
            End SyncLock
        End Set
    End Property
    ''' <summary>
    ''' Same contract as Position: 0 when missing, and stored without a repaint. Later panes keep
    ''' the positions already written into them, so changing a width does not shift them.
    ''' </summary>
    Public Property ItemWidth(ByVal iPane As eStatusTypes) As Integer
        Get
            Dim iRet As Integer = 0
            SyncLock (m_objCollItemsLock)
                Try
                    If m_collItems.Contains(iPane.ToString) Then
                        Dim objItem As StatusBarItem = DirectCast(m_collItems.Item(iPane.ToString), StatusBarItem)
                        If Not objItem Is Nothing Then
                            iRet = objItem.Width
                        End If
                    End If
                Catch ex As Exception
                End Try
            End SyncLock
            Return iRet
        End Get
        Set(ByVal iValue As Integer)
            SyncLock (m_objCollItemsLock)
                Try
                    If m_collItems.Contains(iPane.ToString) Then
                        Dim objItem As StatusBarItem = DirectCast(m_collItems.Item(iPane.ToString), StatusBarItem)
                        If objItem.Width <> iValue Then
                            objItem.Width = iValue
                        End If
                    End If
                Catch ex As Exception
                End Try
            End SyncLock
        End Set
    End Property
    ''' <summary>
    ''' The setter repaints the pane when the flag changes, so turning flashing off redraws the
    ''' image at once even if it was in its hidden phase.
    ''' </summary>
    Public Property FlashImage(ByVal iPane As eStatusTypes) As Boolean
        Get
            Dim bRet As Boolean = False
            SyncLock (m_objCollItemsLock)
                Try
                    If m_collItems.Contains(iPane.ToString) Then
                        Dim objItem As StatusBarItem = DirectCast(m_collItems.Item(iPane.ToString), StatusBarItem)
                        If Not objItem Is Nothing Then
                            bRet = objItem.FlashImage
                        End If
                    End If
                Catch ex As Exception
                End Try
            End SyncLock
            Return bRet
        End Get
        Set(ByVal bValue As Boolean)
            Dim bRepaint As Boolean = False
            Dim objItem As StatusBarItem = Nothing
            SyncLock (m_objCollItemsLock)
                Try
                    If m_collItems.Contains(iPane.ToString) Then
                        objItem = DirectCast(m_collItems.Item(iPane.ToString), StatusBarItem)
                        If objItem.FlashImage <> bValue Then
                            objItem.FlashImage = bValue
                            bRepaint = True
                        End If
                    End If
                Catch ex As Exception
                End Try
            End SyncLock
            If bRepaint = True Then
                PaintItem(objItem)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same thread-marshalling pattern as SafeSetPaneText, applied to the pane image.
    ''' </summary>
    Public Sub SafeSetPaneBitMap(ByVal iPane As eStatusTypes, ByVal objBmp As Bitmap)
        If Me.InvokeRequired Then
            Dim d As New DelegateSafeSetPaneBitMap(AddressOf SafeSetPaneBitMap)
            Try
                Me.Invoke(d, New Object() {iPane, objBmp})
            Catch ex As Exception
            End Try
        Else
            PaneBitMap(iPane) = objBmp
        End If
    End Sub

    Public Property PaneBitMap(ByVal iPane As eStatusTypes) As Bitmap
        Get
            Dim bmpRet As Bitmap = Nothing
            SyncLock (m_objCollItemsLock)
                Try
                    If m_collItems.Contains(iPane.ToString) Then
                        bmpRet = DirectCast(m_collItems.Item(iPane.ToString), StatusBarItem).BitMapImage
                    End If
                Catch ex As Exception
                End Try
            End SyncLock
            Return bmpRet
        End Get
        Set(ByVal objBmp As Bitmap)
            Dim objPane As StatusBarItem = Nothing
            Dim bUpd As Boolean = False
            SyncLock (m_objCollItemsLock)
                'objPane stuff ..
                Try
                    If m_collItems.Contains(iPane.ToString) Then
                        objPane = DirectCast(m_collItems.Item(iPane.ToString), StatusBarItem)
                        ' Compared by reference, so passing the same Bitmap again after drawing
                        ' into it does not repaint.
                        If objPane.BitMapImage IsNot objBmp Then
                            objPane.BitMapImage = objBmp
                            bUpd = True
                        End If
                    End If
                Catch ex As Exception
                End Try
                'objPane stuff ..
            End SyncLock
            If bUpd = True Then
                PaintItem(objPane)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same thread-marshalling pattern, applied to where the image sits in the pane.
    ''' </summary>
    Public Sub SafeSetPaneBitMapAlignment(ByVal iPane As eStatusTypes, ByVal eAlign As StringAlignment)
        If Me.InvokeRequired Then
            Dim d As New DelegateSafeSetPaneBitMapAlignment(AddressOf SafeSetPaneBitMapAlignment)
            Try
                Me.Invoke(d, New Object() {iPane, eAlign})
            Catch ex As Exception
            End Try
        Else
            PaneBitMapAlignment(iPane) = eAlign
        End If
    End Sub

    ''' <summary>
    ''' The getter returns StringAlignment.Near for a missing pane. The setter repaints whenever the
    ''' pane exists, even if the alignment is unchanged.
    ''' </summary>
    Public Property PaneBitMapAlignment(ByVal iPane As eStatusTypes) As StringAlignment
        Get
            Dim eRet As StringAlignment = StringAlignment.Near
            SyncLock (m_objCollItemsLock)
                Try
                    If m_collItems.Contains(iPane.ToString) Then
                        eRet = DirectCast(m_collItems.Item(iPane.ToString), StatusBarItem).ImageAlignMent
                    End If
                Catch ex As Exception
                End Try
            End SyncLock
            Return eRet
        End Get
        Set(ByVal eVal As StringAlignment)
            Dim objPane As StatusBarItem = Nothing
            Dim bUpd As Boolean = False
            SyncLock (m_objCollItemsLock)
                'objPane stuff ..
                Try
                    If m_collItems.Contains(iPane.ToString) Then
                        objPane = DirectCast(m_collItems.Item(iPane.ToString), StatusBarItem)
                        objPane.ImageAlignMent = eVal
                        bUpd = True
                    End If
                Catch ex As Exception
                End Try
                'objPane stuff ..
            End SyncLock
            If bUpd = True Then
                PaintItem(objPane)
            End If
        End Set
    End Property
    ''' <summary>
    ''' The getter returns String.Empty when the pane is missing, and the setter repaints only on a
    ''' change. A non-empty value also makes the timer flip the pane's ShowAltText on every tick.
    ''' </summary>
    Public Property AltPaneText(ByVal iPane As eStatusTypes) As String
        Get
            Dim szRet As String = String.Empty
            SyncLock (m_objCollItemsLock)
                Try
                    If m_collItems.Contains(iPane.ToString) Then
                        Dim objItem As StatusBarItem = DirectCast(m_collItems.Item(iPane.ToString), StatusBarItem)
                        If Not objItem Is Nothing Then
                            szRet = objItem.AltText
                        End If
                    End If
                Catch ex As Exception
                End Try
            End SyncLock
            Return szRet
        End Get
        Set(ByVal szValue As String)
            Dim ojbItem As StatusBarItem = Nothing
            Dim bUpdate As Boolean = False
            SyncLock (m_objCollItemsLock)
                Try
                    If (m_collItems.Contains(iPane.ToString)) Then
                        ojbItem = DirectCast(m_collItems.Item(iPane.ToString), StatusBarItem)
                        If szValue <> ojbItem.AltText Then
                            ojbItem.AltText = szValue
                            bUpdate = True
                        End If
                    End If
                Catch ex As Exception
                End Try
            End SyncLock
            If bUpdate Then
                PaintItem(ojbItem)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Paints a pane's background as a vertical gradient, then adds 2-pixel lines: the darker
    ''' colour on the left and top, and the lighter colour on the right and bottom, inset by one
    ''' pixel. Without a second colour, the gradient ends come from m_Colour1 passed through
    ''' BrightenColour and DarkenColour; with one, m_Colour1 is the top and m_Colour2 the bottom.
    ''' </summary>
    Private Sub FillRoundRect(ByVal g As Graphics, ByVal objRec As Rectangle)
        Dim iVal As Integer = 2
        Dim penBWhite As Pen = New Pen(BrightenColour(m_Colour1, 2.0F))
        Dim penBlack As Pen = New Pen(DarkenColour(m_Colour1, 10.0F))
        Dim br As LinearGradientBrush
        Dim cTop As Color, cBottom As Color
        If m_Colour2.ToArgb = 0 Then
            cTop = BrightenColour(m_Colour1, 3.0F)
            cBottom = DarkenColour(m_Colour1, 8.0F)
        Else
            cTop = m_Colour1
            cBottom = m_Colour2
        End If
        ' The blend runs cTop at 0, cBottom at 2/height and cTop again at 1. The bottom colour is
        ' therefore reached two pixels down, and the rest of the pane fades back to the top
        ' colour; for a 24-pixel pane the middle stop sits at about 0.083.
        Dim cbBlendGroup As New ColorBlend
        'make the brush
        br = New LinearGradientBrush(New Point(objRec.Left, objRec.Top), _
                                     New Point(objRec.Left, objRec.Top + objRec.Height), _
                                     cTop, _
                                     cBottom)
        'setup the color blend to give us the look
        cbBlendGroup.Colors() = New Color() {cTop, _
                                     cBottom, _
                                     cTop}

        'and where we draw our color stops, the
        'percentages of between 0 and 1 in the gradient
        cbBlendGroup.Positions() = New Single() {0.0F, _
                                                 2 / objRec.Height, _
                                                1.0F}
        'associate the blend group with our brush
        br.InterpolationColors() = cbBlendGroup

        'gamma correct it
        br.GammaCorrection = True
        'fill the area
        g.FillRectangle(br, objRec.Left, objRec.Top, objRec.Width, objRec.Height)


        ' Pen widths are set only here. The gradient brush and both pens are disposed at the end
        ' whether or not the lines were drawn.
        penBlack.Width = iVal
        penBWhite.Width = iVal
        Try
            ' Lines and edge effects
            g.DrawLine(penBlack, objRec.Left, objRec.Bottom, objRec.Left, objRec.Top)
            g.DrawLine(penBlack, objRec.Left, objRec.Top, objRec.Right, objRec.Top)


            ' The light lines start two pixels in from the top and left, so they do not draw over
            ' the dark lines where the edges meet.
            g.DrawLine(penBWhite, objRec.Right - 1, objRec.Top + 2, objRec.Right - 1, objRec.Bottom - 1)
            g.DrawLine(penBWhite, objRec.Right - 1, objRec.Bottom - 1, objRec.Left + 2, objRec.Bottom - 1)
        Catch
        End Try
        Try
            br.Dispose()
            br = Nothing
        Catch
        End Try
        Try
            penBlack.Dispose()
            penBlack = Nothing
        Catch
        End Try
        Try
            penBWhite.Dispose()
            penBWhite = Nothing
        Catch
        End Try

    End Sub
    ''' <summary>
    ''' Once the offscreen bitmap exists, the default erase is skipped, and the bitmap copy at the
    ''' end of DoOnPaintEvent supplies the pixels without a prior clear to the back colour.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        If m_bmpOffscreen Is Nothing Then
            MyBase.OnPaintBackground(e)
        End If
    End Sub
    ''' <summary>
    ''' Gives every pane with a negative Position the right edge of the pane before it in insertion
    ''' order, and writes the result back. Panes with a set Position keep it and still mark the edge
    ''' for the next pane. Widths 80 and 60, both at -1, become positions 0 and 80.
    ''' </summary>
    Private Sub InitStartingPos()
        Dim objItem As StatusBarItem
        Dim iPos As Integer = 0
        SyncLock (m_objCollItemsLock)
            Try
                For Each objItem In m_collItems
                    If objItem IsNot Nothing Then
                        If objItem.Position < 0 Then
                            objItem.Position = iPos
                        End If
                        iPos = objItem.Position + objItem.Width
                    End If
                Next
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Any theme other than NoTheme clears the surface to m_Colour1 and draws panes through
    ''' cUtils.DrawButton instead of FillRoundRect. A change repaints the whole bar.
    ''' </summary>
    Public Property StatusTheme() As fsButton.Themes
        Get
            Return m_eTheme
        End Get
        Set(ByVal eVal As fsButton.Themes)
            If m_eTheme <> eVal Then
                m_eTheme = eVal
                SafeInvalidate()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Chooses the drawing surface, lays out and draws each pane that meets the clip rectangle,
    ''' then copies the offscreen bitmap to the screen when one exists. Layout runs for every pane,
    ''' visible or not, because each automatic position depends on the pane before it.
    ''' </summary>
    Private Sub DoOnPaintEvent(ByVal pe As System.Windows.Forms.PaintEventArgs)
        Dim g As Graphics = Nothing
        ' With WinDblBuffer the paint Graphics is used directly; otherwise drawing goes into
        ' m_bmpOffscreen, which is created here at client size if absent. If creating the bitmap
        ' fails, g stays Nothing and nothing is drawn on this paint.
        If WinDblBuffer = True Then
            g = pe.Graphics
        Else
            If m_bmpOffscreen Is Nothing Then
                Try
                    m_bmpOffscreen = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height)
                Catch ex As Exception
                End Try
            End If
            Try
                g = Graphics.FromImage(m_bmpOffscreen)
            Catch ex As Exception
                g = Nothing
            End Try
        End If
        If Not g Is Nothing Then
            Dim objPane As StatusBarItem
            Dim rePic As Rectangle
            Dim sf As New StringFormat
            Dim fnt As Font
            Dim fntStyle As FontStyle
            Dim iPos As Integer = 0
            Dim br As New SolidBrush(Me.ForeColor)
            sf.FormatFlags = StringFormatFlags.NoWrap
            sf.LineAlignment = StringAlignment.Center
            ' Without a theme there is no clear, so any part of the surface not covered by a pane
            ' keeps its earlier content.
            If m_eTheme <> fsButton.Themes.NoTheme Then
                g.Clear(m_Colour1)
            End If
            SyncLock (m_objCollItemsLock)
                Try
                    For Each objPane In m_collItems
                        If objPane IsNot Nothing Then
                            ' Same negative-position rule as InitStartingPos, applied and stored
                            ' during this walk.
                            If objPane.Position < 0 Then
                                objPane.Position = iPos
                            End If
                            iPos = objPane.Position + objPane.Width
                            sf.Alignment = objPane.TextAlignMent
                            Dim objRec As New Rectangle(objPane.Position, 0, objPane.Width, Me.Height)
                            ' The text area is inset 2 pixels on each side, and the image
                            ' rectangle and text layout below are measured against it.
                            Dim objRecText As New Rectangle(objPane.Position + 2, 2, objPane.Width - 4, Me.Height - 4)
                            ' Panes outside the invalidated area are skipped, so a single-pane
                            ' update redraws only that pane.
                            If pe.ClipRectangle.IntersectsWith(objRec) Then

                                If m_eTheme <> fsButton.Themes.NoTheme Then
                                    cUtils.DrawButton(g, String.Empty, String.Empty, String.Empty, m_eTheme, objRec.X, objRec.Y, objRec.Width, objRec.Height, States.Normal, m_Colour1, Color.Black, False, ImagePosition.CentreNoSizing, Nothing, False, Nothing, True, TextAlignment.Centre, Nothing, Nothing)
                                Else
                                    FillRoundRect(g, objRec)
                                End If
                                If Not objPane.BitMapImage Is Nothing Then
                                    ' The image starts Height-4 wide and Height-6 tall. When the
                                    ' text area is narrower, the image is cut to a square of the
                                    ' text width: a 30-pixel bar with a 20-pixel pane gives a text
                                    ' area 16 wide, so the image becomes 16 by 16.
                                    rePic = New Rectangle(objPane.Position + 2, 3, (Me.Height - 4), Me.Height - 6)
                                    If rePic.Width > objRecText.Width Then
                                        rePic.Height = objRecText.Width
                                        rePic.Width = objRecText.Width
                                    End If

                                    'Vertical centre image
                                    Dim iDiff As Integer = objRecText.Height / 2 - rePic.Height / 2
                                    ' The image is centred vertically in the text area, and the
                                    ' halves are converted to Integer on assignment. A text height
                                    ' of 26 and an image height of 16 give an offset of 5, so Y is
                                    ' 7.
                                    rePic.Y = objRecText.Y + iDiff

                                    ' Center centres the image across the text area, Near puts it
                                    ' at the left edge of that area, and Far puts its right edge 2
                                    ' pixels inside the area's right edge.
                                    Select Case objPane.ImageAlignMent
                                        Case StringAlignment.Center
                                            Dim iDiffX As Integer = objRecText.Width / 2 - rePic.Width / 2
                                            rePic.X = objRecText.X + iDiffX
                                        Case StringAlignment.Near
                                            rePic.X = objRecText.X
                                        Case StringAlignment.Far
                                            rePic.X = objRecText.X + objRecText.Width - rePic.Width - 2
                                    End Select

                                    ' Images that do not flash always draw. Flashing images draw
                                    ' only in the on phase, which the one-second timer flips.
                                    Dim bPaintFlash As Boolean = True

                                    If objPane.FlashImage = True Then
                                        bPaintFlash = m_bFlashOnState
                                    End If

                                    If bPaintFlash = True Then
                                        Call modColorFunctions.DrawTransparentImage(objPane.BitMapImage, rePic, g, Color.FromArgb(0, 255, 255))
                                    End If
                                Else
                                    ' A zero width tells the text layout below that no image takes
                                    ' space in this pane.
                                    rePic.Width = 0
                                End If
                                If objPane.FontBold = True Then
                                    fntStyle = FontStyle.Bold
                                Else
                                    fntStyle = FontStyle.Regular
                                End If

                                Dim sPaneText As String = objPane.Text

                                ' When the text equals FlashWhenTextIs, ignoring case, it is drawn
                                ' only while ShowAltText is False. The timer flips ShowAltText on
                                ' each tick, so the text blinks.
                                If objPane.FlashWhenTextIs <> String.Empty Then
                                    If objPane.FlashWhenTextIs.ToLower = objPane.Text.ToLower Then
                                        If objPane.ShowAltText = True Then
                                            ' display as blank at this point
                                            sPaneText = String.Empty
                                        Else
                                            ' display text as normal
                                        End If
                                    End If
                                End If

                                ' Empty text skips font creation and drawing, leaving only the
                                ' background and the image.
                                If sPaneText.Length > 0 Then
                                    ' A Near image shrinks the text area by its width plus 4 and
                                    ' starts the text at the image's right edge. A Far image only
                                    ' shrinks the width, and a centred image leaves the area
                                    ' unchanged, so the text can overlap it. A text area at X 2
                                    ' with width 96 and a 20-pixel Near image becomes X 22 with
                                    ' width 72.
                                    If rePic.Width > 0 Then
                                        Select Case objPane.ImageAlignMent
                                            Case StringAlignment.Near
                                                objRecText.Width = objRecText.Width - (rePic.Width + 4)
                                                objRecText.X = rePic.Left + rePic.Width
                                            Case StringAlignment.Far
                                                objRecText.Width = objRecText.Width - rePic.Width
                                        End Select
                                    End If
                                    ' The size is the pane's FontSize plus AddFontSize. The font
                                    ' is disposed after drawing, so a new one is requested on
                                    ' every paint of the pane.
                                    fnt = cFonts.GetFont(objPane.FontName, objPane.FontSize + objPane.AddFontSize, fntStyle)

                                    If Not fnt Is Nothing Then
                                        Try
                                            g.DrawString(sPaneText, fnt, br, objRecText, sf)
                                        Catch
                                        End Try
                                        Try
                                            fnt.Dispose()
                                            fnt = Nothing
                                        Catch
                                        End Try
                                    End If
                                End If
                            End If
                        End If
                    Next
                Catch ex As Exception
                End Try
            End SyncLock
            Try
                br.Dispose()
                br = Nothing
            Catch
            End Try
            Try
                sf.Dispose()
                sf = Nothing
            Catch
            End Try
            ' Copies the offscreen result to the screen in one step. g is disposed afterwards only
            ' when it came from the bitmap, since the paint Graphics belongs to the caller.
            If Not m_bmpOffscreen Is Nothing Then
                modColorFunctions.DrawImage(pe.Graphics, m_bmpOffscreen)
            End If
            If Not g Is Nothing AndAlso g IsNot pe.Graphics Then
                g.Dispose()
                g = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' m_objPaintLock stops paints from overlapping, and any exception during drawing ends this
    ''' paint without propagating.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal pe As System.Windows.Forms.PaintEventArgs)
        SyncLock (m_objPaintLock)
            Try
                DoOnPaintEvent(pe)
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Records which pane the press started in, using the same strict-inequality hit test and
    ''' negative-position rule as the rest of the control, so a press exactly on a pane edge selects
    ''' nothing. A hit plays the click sound unless BeepDisabled is set, and arms the long-press
    ''' deadline.
    ''' </summary>
    Private Sub StatusBar_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        Dim iSec As Integer = 4

        ' Clearing both fields first means a press outside every pane cancels any pending click or
        ' long press.
        m_StartDownTime = Nothing
        m_objInItem = Nothing
        Dim objRec As New Rectangle
        Dim iPos As Integer = 0
        SyncLock (m_objCollItemsLock)
            Try
                For Each objPane As StatusBarItem In m_collItems
                    If objPane IsNot Nothing Then
                        objRec.X = objPane.Position
                        objRec.Y = 0
                        objRec.Width = objPane.Width
                        objRec.Height = Me.Height
                        If objRec.X < 0 Then
                            objRec.X = iPos
                        End If
                        iPos = objRec.X + objRec.Width
                        If e.X > objRec.X And e.X < (objRec.X + objRec.Width) And e.Y > objRec.Y And e.Y < (objRec.Y + objRec.Height) Then
                            m_objInItem = objPane
                            If Me.BeepDisabled = False Then
                                Sounds.DoClick()
                            End If
                            ' The deadline is four seconds from now, and OnTimerProc compares
                            ' against it on each tick.
                            m_StartDownTime = Now.AddSeconds(iSec)
                            Exit For ' we in the objPane
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Moving off the pressed pane cancels both the click and the long press. The rectangle here
    ''' uses the pane's stored Position without the negative-position rule.
    ''' </summary>
    Private Sub StatusBar_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If Not m_objInItem Is Nothing Then
            Dim objRec As New Rectangle
            objRec.X = m_objInItem.Position
            objRec.Y = 0
            objRec.Width = m_objInItem.Width
            objRec.Height = Me.Height
            If (e.X > objRec.X And e.X < (objRec.X + objRec.Width) And e.Y > objRec.Y And e.Y < (objRec.Y + objRec.Height)) = False Then
                m_objInItem = Nothing
                If m_StartDownTime.Year > 1900 Then
                    m_StartDownTime = Nothing
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Raises PaneClick only when the release lands inside the pane that was pressed, matched by
    ''' Position rather than by object identity. Releasing anywhere else raises nothing. The
    ''' deadline is cleared first, so the timer cannot fire a long press after the release.
    ''' </summary>
    Private Sub StatusBar_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If m_StartDownTime.Year > 1900 Then
            m_StartDownTime = Nothing
        End If
        If m_objInItem IsNot Nothing Then
            SyncLock (m_objCollItemsLock)
                Dim iPos As Integer = 0
                Try
                    For Each objPane As StatusBarItem In m_collItems
                        If objPane IsNot Nothing Then
                            Dim objRec As New Rectangle(objPane.Position, 0, objPane.Width, Me.Height)
                            If objRec.X < 0 Then
                                objRec.X = iPos
                            End If
                            iPos = objRec.X + objRec.Width
                            If e.X > objRec.X And e.X < (objRec.X + objRec.Width) And e.Y > objRec.Y And e.Y < (objRec.Y + objRec.Height) Then
                                If m_objInItem.Position = objPane.Position Then
                                    m_objInItem = Nothing
                                    RaiseEvent PaneClick(Me, New StatusBarEventArgs(objPane))
                                End If
                                Exit For ' we in the objPane
                            End If
                        End If
                    Next
                Catch ex As Exception
                End Try
            End SyncLock
            m_objInItem = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Callable from any thread. Off the UI thread it calls itself back through the prebuilt
    ''' delegate with the synchronous Invoke and drops any failure. A rectangle with zero width and
    ''' zero height means the whole control.
    ''' </summary>
    Public Sub SafeInvalidateRect(ByVal r As Rectangle)
        If Me.InvokeRequired Then
            Try
                Me.Invoke(InvokeInvalidateRect, New Object() {r})
            Catch ex As Exception
            End Try
        Else
            ' Only both values at zero count as the whole control; a zero-width rectangle with
            ' some height is passed to Invalidate unchanged.
            If r.Width = 0 And r.Height = 0 Then
                Me.Invalidate()
            Else
                Me.Invalidate(r)
            End If

        End If
    End Sub
    Public Property BeepDisabled() As Boolean
        Get
            Return m_bBeepDisabled
        End Get
        Set(ByVal bval As Boolean)
            m_bBeepDisabled = bval
        End Set
    End Property

    ''' <summary>
    ''' Whole-control counterpart of SafeInvalidateRect, with the same threading rule.
    ''' </summary>
    Public Sub SafeInvalidate()
        If Me.InvokeRequired Then
            Try
                Me.Invoke(InvokeInvalidate)
            Catch ex As Exception
            End Try
        Else
            Me.Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Chooses the time pane format: True builds a day/month/two-digit-year date by hand, and False
    ''' uses the culture's short date. A change shows only at the next minute change, since the time
    ''' text is rebuilt only then.
    ''' </summary>
    Public Property ShortDate() As Boolean
        Get
            Return m_bShortDate
        End Get
        Set(ByVal bval As Boolean)
            m_bShortDate = bval
        End Set
    End Property


    ''' <summary>
    ''' One timer step. It resolves a due long press, then walks the panes to flip alternate-text
    ''' states, refresh the time pane and invalidate each pane that changed. The timer is stopped
    ''' while the step runs and restarted at the end, so a slow step does not overlap the next tick.
    ''' </summary>
    Private Sub OnTimerProc()
        Try
            If m_Timer Is Nothing = False Then
                Try
                    m_Timer.Enabled = False
                Catch ex As Exception
                End Try
            End If
            ' Flips the flash phase once per tick, so flashing images show for one tick and hide
            ' for the next.
            m_bFlashOnState = Not m_bFlashOnState
            ' A cleared Date has year 1, meaning no press is pending; a deadline set by MouseDown
            ' has a real year above 1900.
            If Me.m_StartDownTime.Year > 1900 Then
                If Now >= m_StartDownTime Then
                    m_StartDownTime = Nothing
                    If Not m_objInItem Is Nothing Then
                        ' m_objInItem is cleared here, so releasing over the same pane after a
                        ' long press raises no PaneClick.
                        Dim objLongItem As StatusBarItem = m_objInItem
                        m_objInItem = Nothing
                        RaiseEvent LongPaneClick(Me, New StatusBarEventArgs(objLongItem))
                    End If
                End If
            End If

            Dim objRec As New Rectangle
            Dim iPos As Integer = 0

            ' Positions are resolved as in painting, so each changed pane can be invalidated by
            ' its own rectangle.
            SyncLock (m_objCollItemsLock)
                Try
                    For Each objPane As StatusBarItem In m_collItems
                        If objPane IsNot Nothing Then
                            objRec.X = objPane.Position
                            objRec.Y = 0
                            objRec.Width = objPane.Width
                            objRec.Height = Me.Height
                            If objRec.X < 0 Then
                                objRec.X = iPos
                            End If
                            iPos = objRec.X + objRec.Width
                            Dim bUpdate As Boolean = False
                            ' Any pane with AltText flips ShowAltText on every tick and is
                            ' repainted.
                            If objPane.AltText <> String.Empty Then
                                objPane.ShowAltText = Not objPane.ShowAltText
                                bUpdate = True
                            End If
                            ' m_lLastMin and m_lLastHour record the last write, so the text is
                            ' rebuilt once per minute rather than on every tick. Keys are unique,
                            ' so at most one pane has the eTime type.
                            If objPane.StatusType = eStatusTypes.eTime Then
                                If m_lLastMin <> System.DateTime.Now.Minute Or m_lLastHour <> System.DateTime.Now.Hour Then
                                    If ShortDate = True Then
                                        ' The short form pads day and month to two digits and uses
                                        ' the year minus 2000, also padded to two digits, so day 7
                                        ' becomes 07. The culture's short time follows after a
                                        ' space.
                                        Dim iShort As Integer = System.DateTime.Now.Year - 2000
                                        objPane.Text = System.DateTime.Now.Day.ToString.PadLeft(2, Char.Parse("0")) & "/" _
                                            & System.DateTime.Now.Month.ToString.PadLeft(2, Char.Parse("0")) & "/" _
                         & iShort.ToString.PadLeft(2, Char.Parse("0")) & " " & System.DateTime.Now.ToShortTimeString()
                                    Else
                                        objPane.Text = System.DateTime.Now.ToShortDateString() & " " & System.DateTime.Now.ToShortTimeString()
                                    End If
                                    bUpdate = True
                                    m_lLastMin = System.DateTime.Now.Minute
                                    m_lLastHour = System.DateTime.Now.Hour
                                End If
                            End If

                            ' A pane whose text contains FlashWhenTextIs, ignoring case, also
                            ' flips ShowAltText. The paint uses that flag to blank matching text
                            ' on alternate ticks.
                            If objPane.FlashWhenTextIs <> String.Empty Then
                                If objPane.Text.ToLower.IndexOf(objPane.FlashWhenTextIs.ToLower) > -1 Then
                                    objPane.ShowAltText = Not objPane.ShowAltText
                                    bUpdate = True
                                End If
                            End If

                            ' Flashing panes with an image are repainted on every tick, so the
                            ' paint sees the new flash phase.
                            If objPane.FlashImage = True Then
                                If Not objPane.BitMapImage Is Nothing Then
                                    bUpdate = True
                                End If
                            End If

                            If bUpdate Then
                                SafeInvalidateRect(objRec)
                            End If
                        End If
                    Next
                Catch ex As Exception
                End Try
            End SyncLock
            If m_Timer Is Nothing = False Then
                Try
                    m_Timer.Enabled = True
                Catch ex As Exception
                End Try
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Wraps OnTimerProc so that no exception from a step leaves the Tick handler.
    ''' </summary>
    Private Sub m_Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Timer.Tick
        Try
            OnTimerProc()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Disposes the offscreen bitmap only when its size differs from the control's; DoOnPaintEvent
    ''' creates a new one at the new client size on the next paint.
    ''' </summary>
    Private Sub StatusBar_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If Not m_bmpOffscreen Is Nothing Then
            'Check the offscreen image needs to get bigger
            Try
                If m_bmpOffscreen.Size <> Me.Size Then
                    Try
                        m_bmpOffscreen.Dispose()
                        m_bmpOffscreen = Nothing
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

End Class
End Namespace
