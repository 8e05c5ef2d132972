' Draws a horizontal status bar whose panes are StatusBarControlItem objects held in a keyed
' collection, one per eStatusTypes value, and lets any thread change their text, images and
' flashing through setters that hop onto the UI thread with Invoke. Most setters finish by
' invalidating the pane's rectangle. The paint pass then lays panes out left to right and draws
' each one's background, optional aligned image and text, into an offscreen bitmap unless Windows
' double buffering is chosen. A one-second timer toggles flash states, refreshes the clock pane
' and turns a held press into a long click. Mouse down records the pressed pane and a deadline:
' mouse up before the deadline raises PaneClick, and the timer raises LongPaneClick after it.
Imports System.Drawing.Drawing2D
Imports CustomControl.Theme

Namespace CustomControl
    Public Partial Class StatusBarControl
        Inherits Control

        ''' <summary>
        ''' Each member's name, through ToString, is the key its pane is stored under in
        ''' m_collItems, so renaming a member changes the key used by every lookup. Value 4 is not
        ''' used.
        ''' </summary>
        Public Enum eStatusTypes
            eSignedOn = 0
            eLocation = 1
            ePriceLevel = 2
            eMasterECR = 3
            eNetworkComms = 5
            eThisEcrNo = 6
            eBusDate = 7
            eReceiptStatus = 8
            eKeyPad = 9
            eSerialNo = 10
            eTime = 11
            eCompanyTitle = 12
            ePrinterStatusIcon = 13
            eWifiSignal = 14
            eBattery = 15
            eInternetStatus = 16
            eTabConnectionStatusv1 = 17
            eTabConnectionStatusv2 = 18
        End Enum

        ''' <summary>
        ''' Panes keyed by status-type name. VB Collection indexing is 1-based and enumeration
        ''' follows insertion order, which is also the left-to-right order used to place panes that
        ''' have no position. Every access is meant to happen under m_objCollItemsLock.
        ''' </summary>
        Private m_collItems As New Collection
        ''' <summary>
        ''' Pane under the current press, set by MouseDown. It is cleared by MouseMove when the
        ''' pointer leaves that pane, by MouseUp, and by the timer once it raises a long click.
        ''' </summary>
        Private m_objInItem As StatusBarControlItem = Nothing
        Private m_bBeepDisabled As Boolean
        Private m_bShortDate As Boolean
        ''' <summary>
        ''' Back buffer used when m_bWinDblBuffer is False. It is created lazily in DoOnPaintEvent
        ''' and thrown away on resize so that it gets rebuilt at the new size.
        ''' </summary>
        Private m_bmpOffscreen As Bitmap = Nothing
        Private m_eTheme As fsButton.Themes = fsButton.Themes.NoTheme
        ''' <summary>
        ''' When True, painting goes straight to the PaintEventArgs graphics and no offscreen bitmap
        ''' is ever created.
        ''' </summary>
        Private m_bWinDblBuffer As Boolean = False   'use windows double buffer

        Public Event PaneClick(sender As Object, e As StatusBarControlEventArgs)
        Public Event LongPaneClick(sender As Object, e As StatusBarControlEventArgs)

        ''' <summary>
        ''' Delegate types used to re-enter the matching public method on the control's own thread
        ''' through Control.Invoke.
        ''' </summary>
        Private Delegate Sub DelegateSafeSetPaneText(iPane As eStatusTypes, szText As String)
        Private Delegate Sub DelegateSafeSetPaneBitMap(iPane As eStatusTypes, objBmp As Bitmap)
        Private Delegate Sub DelegateInvalidateRect(r As Rectangle)
        Private InvokeInvalidateRect As New DelegateInvalidateRect(AddressOf SafeInvalidateRect)
        Private Delegate Sub DelegateInvalidate()
        Private InvokeInvalidate As New DelegateInvalidate(AddressOf SafeInvalidate)
        ''' <summary>
        ''' Declared WithEvents so that m_Timer_Tick can handle its Tick through a Handles clause.
        ''' It is created in the constructor.
        ''' </summary>
        Private WithEvents m_Timer As Timer = Nothing
        Private Delegate Sub DelegateSafeSetPaneBitMapAlignment(iPane As eStatusTypes, eAlign As StringAlignment)

        ''' <summary>
        ''' Base colour for the pane gradient, the bevel pens, the themed clear and the themed
        ''' button.
        ''' </summary>
        Private m_Colour1 As Color = Color.FromArgb(172, 168, 153) ' light grey

        ''' <summary>
        ''' Left at its default, whose ARGB value is 0, until BackPaneColor2 is set. FillRoundRect
        ''' treats 0 as meaning that both gradient colours should be derived from m_Colour1.
        ''' </summary>
        Private m_Colour2 As Color
        ''' <summary>
        ''' Long-click deadline. A value of Nothing means no press is pending. Callers test for this
        ''' with Year &gt; 1900, because Nothing as a Date falls in year 1.
        ''' </summary>
        Private m_StartDownTime As Date
        ''' <summary>
        ''' Serialises OnPaint calls so that two paints never share the offscreen bitmap at the same
        ''' time.
        ''' </summary>
        Private m_objPaintLock As New Object
        ''' <summary>
        ''' Starts at -11, a value no clock minute or hour can take, so the first timer tick always
        ''' writes the time text into the eTime pane.
        ''' </summary>
        Private m_lLastMin As Integer = -11
        Private m_lLastHour As Integer = -11
        ''' <summary>
        ''' Flipped on every timer tick, so a pane with FlashImage shows its image for one second
        ''' and hides it for the next.
        ''' </summary>
        Private m_bFlashOnState As Boolean

        Private m_objCollItemsLock As New Object

        ''' <summary>
        ''' Hit-tests the press against each pane in collection order. A pane with a negative
        ''' position is placed where the previous pane ended, as in painting. The first pane that
        ''' contains the point becomes m_objInItem, and the long-click deadline is set.
        ''' </summary>
        Private Sub StatusBar_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
            Const STARTDOWNSECS As Integer = 4

            m_StartDownTime = Nothing
            m_objInItem = Nothing

            Dim r As Rectangle = Nothing
            Dim objItem As StatusBarControlItem
            'Loop through each statusbaritem and test if mousedown co-ords lay within. 
            Dim iPrevPos As Integer = 0
            ' The lock is held so that setters on other threads cannot add panes or change
            ' positions while the loop runs.
            SyncLock (m_objCollItemsLock)
                Try
                    For Each objItem In m_collItems
                        If objItem IsNot Nothing Then
                            r.X = objItem.Position
                            r.Y = 0
                            r.Width = objItem.Width
                            r.Height = Me.Height
                            If r.X < 0 Then
                                r.X = iPrevPos  ' append to end
                            End If
                            iPrevPos = r.X + r.Width
                            ' The comparisons are strict, so edge pixels do not count. For a pane
                            ' at X 0 with width 100, only X values from 1 through 99 are a hit.
                            If e.X > r.X And e.X < (r.X + r.Width) And e.Y > r.Y And e.Y < (r.Y + r.Height) Then
                                m_objInItem = objItem 'store the current touched pane
                                If Not BeepDisabled Then
                                    Call Sounds.DoClick()
                                End If
                                ' The deadline is four seconds ahead, and the one-second timer
                                ' checks it. The long click therefore fires on the first tick at
                                ' or after the deadline, between four and five seconds after the
                                ' press.
                                m_StartDownTime = Now.AddSeconds(STARTDOWNSECS) ' if upclick occurs before then raise the 
                                'standard click event, otherwise after STARTDOWNSECS raise the long click event 
                                Exit For
                            End If
                        End If
                    Next
                Catch ex As Exception
                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' Moving off the pressed pane cancels both the pending click and the pending long click.
        ''' MouseUp then finds m_objInItem empty and raises nothing.
        ''' </summary>
        Private Sub StatusBar_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
            If m_objInItem Is Nothing Then Exit Sub

            Dim r As Rectangle = Nothing
            r.X = m_objInItem.Position
            r.Y = 0
            r.Width = m_objInItem.Width
            r.Height = Me.Height
            If Not (e.X > r.X And e.X < (r.X + r.Width) And e.Y > r.Y And e.Y < (r.Y + r.Height)) Then
                m_objInItem = Nothing
                If m_StartDownTime.Year > 1900 Then
                    m_StartDownTime = Nothing
                End If
            End If
        End Sub

        ''' <summary>
        ''' The pending long click is cancelled before anything else. A release therefore never
        ''' triggers a long click, even if it comes just before a timer tick.
        ''' </summary>
        Private Sub StatusBar_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
            'cancel any pending long click.. 
            If m_StartDownTime.Year > 1900 Then
                m_StartDownTime = Nothing
            End If
            ' No pending pane means the press started outside every pane, left it, or already
            ' fired as a long click, so the release raises no event.
            If m_objInItem Is Nothing Then Exit Sub

            Dim objItem As StatusBarControlItem
            Dim iLeft As Integer = 0
            Dim r As Rectangle

            SyncLock (m_objCollItemsLock)
                Try
                    For Each objItem In m_collItems
                        If objItem IsNot Nothing Then
                            r = New Rectangle(objItem.Position, 0, objItem.Width, Me.Height)

                            If r.X < 0 Then
                                r.X = iLeft ' append to end...
                            End If
                            iLeft = r.X + r.Width
                            If e.X > r.X And e.X < (r.X + r.Width) And e.Y > r.Y And e.Y < (r.Y + r.Height) Then
                                ' PaneClick is raised only when the release lands on the same pane
                                ' that was pressed. Panes are matched by Position.
                                If m_objInItem.Position = objItem.Position Then
                                    m_objInItem = Nothing
                                    RaiseEvent PaneClick(Me, New StatusBarControlEventArgs(objItem))
                                End If
                                Exit For
                            End If
                        End If
                    Next
                Catch ex As Exception
                End Try
            End SyncLock
            ' Cleared again here because the loop may find no pane under the release point.
            m_objInItem = Nothing
        End Sub

        ''' <summary>
        ''' Builds the control and starts the one-second timer that drives flashing, the clock and
        ''' long clicks.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            'This call is required by the Windows Form Designer.
            InitializeComponent()
            'Add any initialization after the InitializeComponent() call.
            NativeMethods.HandleTouchEvents(Me.Handle)
            ' Initialize our timer.
            m_Timer = New Timer()
            ' Ticks every 1000 ms. The long-click wait and the flash period are both counted in
            ' these ticks.
            m_Timer.Interval = 1000
            m_Timer.Enabled = True
        End Sub

        ''' <summary>
        ''' Callable from any thread. Off the UI thread it re-enters itself through Invoke, and any
        ''' exception from that call is swallowed. A rectangle with zero width and height, such as
        ''' Rectangle.Empty, invalidates the whole control.
        ''' </summary>
        Public Sub SafeInvalidateRect(ByVal r As Rectangle)
            If Me.InvokeRequired Then
                Try
                    Me.Invoke(InvokeInvalidateRect, New Object() {r})
                Catch ex As Exception
                End Try
            Else
                If r.Width = 0 And r.Height = 0 Then
                    MyBase.Invalidate()
                Else
                    MyBase.Invalidate(r)
                End If
            End If
        End Sub

        ''' <summary>
        ''' When True, MouseDown skips the click sound.
        ''' </summary>
        Public Property BeepDisabled() As Boolean
            Get
                Return m_bBeepDisabled
            End Get
            Set(ByVal value As Boolean)
                m_bBeepDisabled = value
            End Set
        End Property

        ''' <summary>
        ''' Whole-control version of SafeInvalidateRect. It is used when a change can affect more
        ''' than one pane, such as a width or theme change.
        ''' </summary>
        Public Sub SafeInvalidate()
            If Me.InvokeRequired Then
                Try
                    Me.Invoke(InvokeInvalidate)
                Catch ex As Exception
                End Try
            Else
                MyBase.Invalidate()
            End If
        End Sub

        ''' <summary>
        ''' Chooses the clock text format used by the timer for the eTime pane: a fixed
        ''' day/month/two-digit-year form when True, or the system short date when False.
        ''' </summary>
        Public Property ShortDate() As Boolean
            Get
                Return m_bShortDate
            End Get
            Set(ByVal value As Boolean)
                m_bShortDate = value
            End Set
        End Property

        ''' <summary>
        ''' Runs once per tick. The timer is disabled during the run and re-enabled at the end, so a
        ''' slow pass cannot overlap the next tick. The pass first handles the long-click deadline,
        ''' then goes through the panes to flip flash states, update the clock and invalidate only
        ''' the panes that changed.
        ''' </summary>
        Private Sub OnTimerProc()
            Try
                If m_Timer IsNot Nothing Then
                    Try
                        m_Timer.Enabled = False
                    Catch ex As Exception
                    End Try
                End If

                m_bFlashOnState = Not m_bFlashOnState

                'raise the long click once the stored time has passed
                If m_StartDownTime.Year > 1900 Then
                    ' m_objInItem is copied and then cleared before the event is raised. The later
                    ' MouseUp therefore does not also raise PaneClick for the same press.
                    If Now >= m_StartDownTime Then
                        m_StartDownTime = Nothing
                        If m_objInItem IsNot Nothing Then
                            Dim objLongItem As StatusBarControlItem = m_objInItem
                            m_objInItem = Nothing
                            RaiseEvent LongPaneClick(Me, New StatusBarControlEventArgs(objLongItem))
                        End If
                    End If
                End If

                Dim objItem As StatusBarControlItem
                Dim r As Rectangle = Nothing
                Dim iLeft As Integer = 0
                Dim bPaint As Boolean

                SyncLock (m_objCollItemsLock)
                    Try
                        For Each objItem In m_collItems
                            If objItem IsNot Nothing Then
                                r.X = objItem.Position
                                r.Y = 0
                                r.Width = objItem.Width
                                r.Height = Me.Height
                                ' Gives an unplaced pane a rectangle at the previous pane's right
                                ' edge, in the same way as painting, without storing the position.
                                If r.X < 0 Then
                                    r.X = iLeft ' append to end... left not set yet... 
                                End If
                                iLeft = r.X + r.Width
                                bPaint = False
                                ' A pane with alternative text flips ShowAltText on every tick, so
                                ' its display alternates about once per second.
                                If objItem.AltText <> String.Empty Then   'if the alttext is across pane flash
                                    objItem.ShowAltText = (Not objItem.ShowAltText)
                                    bPaint = True
                                End If

                                If objItem.StatusType = eStatusTypes.eTime Then
                                    ' The text is rewritten only when the minute or hour differs
                                    ' from the last write, which keeps clock repaints to once a
                                    ' minute.
                                    If (m_lLastMin <> Now.Minute) Or (m_lLastHour <> Now.Hour) Then
                                        If Me.ShortDate Then
                                            ' Subtracting 2000 and padding to two characters gives
                                            ' the last two digits of years 2000 to 2099. The
                                            ' result is joined with a zero-padded day and month to
                                            ' form day/month/year.
                                            Dim lYear As Integer = Now.Year - 2000
                                            objItem.Text = Now.Day.ToString.PadLeft(2, "0") & "/" & Now.Month.ToString.PadLeft(2, "0") & "/" & _
                                            lYear.ToString.PadLeft(2, "0") & " " & Now.ToShortTimeString
                                        Else
                                            objItem.Text = Now.ToShortDateString & " " & Now.ToShortTimeString
                                        End If
                                        bPaint = True
                                        m_lLastMin = Now.Minute
                                        m_lLastHour = Now.Hour
                                    End If
                                End If

                                If objItem.FlashWhenTextIs <> String.Empty Then  'flash the text if the text is the specified string
                                    ' This is a case-insensitive substring match. Any text
                                    ' containing FlashWhenTextIs keeps toggling ShowAltText on
                                    ' each tick.
                                    If objItem.Text.ToLower.IndexOf(objItem.FlashWhenTextIs.ToLower) > -1 Then
                                        objItem.ShowAltText = (Not objItem.ShowAltText)
                                        bPaint = True
                                    End If
                                End If

                                ' Flashing images are repainted on every tick so that the drawing
                                ' can follow m_bFlashOnState.
                                If objItem.FlashImage AndAlso objItem.BitMapImage IsNot Nothing Then
                                    bPaint = True
                                End If

                                If bPaint Then
                                    SafeInvalidateRect(r)
                                End If

                            End If
                        Next
                    Catch ex As Exception
                    End Try
                End SyncLock
                If m_Timer IsNot Nothing Then
                    Try
                        m_Timer.Enabled = True
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Any exception is swallowed so that a failing pass cannot escape the timer's Tick
        ''' handler.
        ''' </summary>
        Private Sub m_Timer_Tick(sender As Object, e As EventArgs) Handles m_Timer.Tick
            Try
                Call OnTimerProc()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' The back buffer is disposed as soon as the size changes. DoOnPaintEvent then creates a
        ''' new one that matches the client size on the next paint.
        ''' </summary>
        Private Sub StatusBar_Resize(sender As Object, e As EventArgs) Handles Me.Resize
            If m_bmpOffscreen IsNot Nothing Then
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

        ''' <summary>
        ''' Default property, so control(eType) reports whether a pane was added for that status
        ''' type. It checks the collection key made from the enum name.
        ''' </summary>
        Default Public ReadOnly Property [HasItem](eType As eStatusTypes) As Boolean
            Get
                Dim bHasItem As Boolean = False
                SyncLock (m_objCollItemsLock)
                    Try
                        If m_collItems.Contains(eType.ToString) Then
                            bHasItem = True
                        End If
                    Catch ex As Exception
                    End Try
                End SyncLock
                Return bHasItem
            End Get
        End Property


        Public Property WinDblBuffer() As Boolean
            Get
                Return m_bWinDblBuffer
            End Get
            Set(ByVal value As Boolean)
                m_bWinDblBuffer = value
            End Set
        End Property

        ''' <summary>
        ''' Adds a pane, or refreshes the font of an existing one, and invalidates it. A position
        ''' below 1, which includes 0, places the pane after the last pane added. For example, a
        ''' last pane at Position 100 with Width 80 puts the new pane at 180.
        ''' </summary>
        Public Sub AddItem(eType As eStatusTypes, objItem As StatusBarControlItem)
            SyncLock (m_objCollItemsLock)
                Try
                    If objItem.Position < 1 Then
                        If m_collItems.Count > 0 Then
                            ' Collection indexes start at 1, so Item(Count) is the most recently
                            ' added pane.
                            Dim objTestItem As StatusBarControlItem = CType(m_collItems.Item(m_collItems.Count), StatusBarControlItem)
                            objItem.Position = objTestItem.Position + objTestItem.Width
                        Else
                            objItem.Position = 0
                        End If
                    End If
                    ' Position and StatusType are written on the caller's object even when a pane
                    ' already exists for this type.
                    objItem.StatusType = eType
                    ' Only one pane can exist per status type. For a duplicate, only FontName,
                    ' FontSize and FontBold are copied onto the stored pane. The passed object is
                    ' not stored, but objItem is redirected so that the stored pane is the one
                    ' repainted.
                    If Not m_collItems.Contains(eType.ToString) Then
                        m_collItems.Add(objItem, eType.ToString)
                    Else ' just update any new font info...
                        Dim objExistItem As StatusBarControlItem = CType(m_collItems(eType.ToString), StatusBarControlItem)
                        objExistItem.FontName = objItem.FontName
                        objExistItem.FontSize = objItem.FontSize
                        objExistItem.FontBold = objItem.FontBold
                        objItem = objExistItem
                    End If

                Catch ex As Exception
                End Try
            End SyncLock
            ' Repainting happens outside the lock. PaintItem may call InitStartingPos, which takes
            ' the same lock again.
            PaintItem(objItem)
        End Sub

        ''' <summary>
        ''' Changing either pane colour repaints the whole bar, because every pane's gradient and
        ''' bevel come from these colours.
        ''' </summary>
        Public Property BackPaneColor1 As Color
            Get
                Return m_Colour1
            End Get
            Set(ByVal value As Color)
                If m_Colour1 <> value Then
                    m_Colour1 = value
                    SafeInvalidateRect(Rectangle.Empty)
                End If
            End Set
        End Property
        Public Property BackPaneColor2 As Color
            Get
                Return m_Colour2
            End Get
            Set(ByVal value As Color)
                If m_Colour2 <> value Then
                    m_Colour2 = value
                    SafeInvalidateRect(Rectangle.Empty)
                End If
            End Set
        End Property
        ''' <summary>
        ''' Thread-safe text update. Off the UI thread it re-invokes itself with the same arguments,
        ''' and on the UI thread it goes through the PaneText setter.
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
        ''' Gets an empty string for a status type with no pane. Setting text on a missing pane does
        ''' nothing, and setting the same text causes no repaint.
        ''' </summary>
        Public Property PaneText(ByVal iPane As eStatusTypes) As String
            Get
                Dim szRet As String = String.Empty

                SyncLock (m_objCollItemsLock)
                    Try
                        If m_collItems.Contains(iPane.ToString) Then
                            szRet = CType(m_collItems.Item(iPane.ToString), StatusBarControlItem).Text
                        End If
                    Catch ex As Exception
                    End Try
                End SyncLock
                Return szRet
            End Get
            Set(ByVal value As String)
                Dim objItem As StatusBarControlItem = Nothing
                Dim bPaint As Boolean = False
                SyncLock (m_objCollItemsLock)
                    Try
                        If m_collItems.Contains(iPane.ToString) Then
                            objItem = CType(m_collItems.Item(iPane.ToString), StatusBarControlItem)
                            If objItem IsNot Nothing AndAlso objItem.Text <> value Then
                                objItem.Text = value
                                bPaint = True
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End SyncLock
                If bPaint Then
                    PaintItem(objItem)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Invalidates just this pane's strip across the full control height. A negative position
        ''' first triggers InitStartingPos, so the rectangle starts at the pane's real laid-out
        ''' position.
        ''' </summary>
        Private Sub PaintItem(ByRef objItem As StatusBarControlItem)
            If objItem.Position < 0 Then
                Call InitStartingPos()
            End If
            Dim r As Rectangle = New Rectangle(objItem.Position, 0, objItem.Width, Me.Height)
            SafeInvalidateRect(r)
        End Sub
        ''' <summary>
        ''' Gets 0 for a missing pane. The setter stores the new position without invalidating, so
        ''' the pane moves on screen only at the next repaint.
        ''' </summary>
        Public Property [Position](iPane As eStatusTypes) As Integer
            Get
                Dim objItem As StatusBarControlItem
                Dim lRet As Integer = 0
                SyncLock (m_objCollItemsLock)
                    Try
                        If m_collItems.Contains(iPane.ToString) Then
                            objItem = CType(m_collItems.Item(iPane.ToString), StatusBarControlItem)
                            If objItem IsNot Nothing Then
                                lRet = objItem.Position
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End SyncLock
                Return lRet
            End Get
            Set(ByVal value As Integer)
                SyncLock (m_objCollItemsLock)
                    Try
                        If m_collItems.Contains(iPane.ToString) Then
                            Dim objItem As StatusBarControlItem = CType(m_collItems.Item(iPane.ToString), StatusBarControlItem)
                            If objItem.Position <> value Then
                                objItem.Position = value
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End SyncLock
            End Set
        End Property

        ''' <summary>
        ''' Gets 0 for a missing pane. A width change invalidates the whole control rather than one
        ''' rectangle, so both the old and the new extent are repainted.
        ''' </summary>
        Public Property ItemWidth(iPane As eStatusTypes) As Integer
            Get
                Dim objItem As StatusBarControlItem
                Dim lRet As Integer = 0
                SyncLock (m_objCollItemsLock)
                    Try
                        If m_collItems.Contains(iPane.ToString) Then
                            objItem = CType(m_collItems.Item(iPane.ToString), StatusBarControlItem)
                            If objItem IsNot Nothing Then
                                lRet = objItem.Width
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End SyncLock
                Return lRet
            End Get
            Set(ByVal value As Integer)
                Dim bPaint As Boolean = False
                SyncLock (m_objCollItemsLock)
                    Try
                        If m_collItems.Contains(iPane.ToString) Then
                            Dim objItem As StatusBarControlItem = CType(m_collItems.Item(iPane.ToString), StatusBarControlItem)
                            If objItem.Width <> value Then
                                objItem.Width = value
                                bPaint = True
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End SyncLock
                If bPaint Then
                    SafeInvalidate()
                End If
            End Set
        End Property

        ''' <summary>
        ''' When set, the pane's bitmap blinks, driven by m_bFlashOnState. The timer keeps
        ''' repainting it only while a bitmap is present.
        ''' </summary>
        Public Property FlashImage(iPane As eStatusTypes) As Boolean
            Get
                Dim objItem As StatusBarControlItem
                Dim bRet As Boolean = False
                SyncLock (m_objCollItemsLock)
                    Try
                        If m_collItems.Contains(iPane.ToString) Then
                            objItem = CType(m_collItems.Item(iPane.ToString), StatusBarControlItem)
                            If objItem IsNot Nothing Then
                                bRet = objItem.FlashImage
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End SyncLock
                Return bRet
            End Get
            Set(ByVal value As Boolean)
                Dim bPaint As Boolean = False
                Dim objItem As StatusBarControlItem = Nothing
                SyncLock (m_objCollItemsLock)
                    Try
                        If m_collItems.Contains(iPane.ToString) Then
                            objItem = CType(m_collItems.Item(iPane.ToString), StatusBarControlItem)
                            If objItem.FlashImage <> value Then
                                objItem.FlashImage = value
                                bPaint = True
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End SyncLock
                If bPaint Then
                    PaintItem(objItem)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Thread-safe bitmap update. It marshals to the UI thread in the same way as
        ''' SafeSetPaneText.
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
                Dim bmp As Bitmap = Nothing
                SyncLock (m_objCollItemsLock)
                    Try
                        If m_collItems.Contains(iPane.ToString) Then
                            bmp = CType(m_collItems.Item(iPane.ToString), StatusBarControlItem).BitMapImage
                        End If
                    Catch ex As Exception
                    End Try
                End SyncLock
                Return bmp
            End Get
            Set(ByVal value As Bitmap)
                Dim objItem As StatusBarControlItem = Nothing
                Dim bPaint As Boolean = False
                SyncLock (m_objCollItemsLock)
                    Try
                        If m_collItems.Contains(iPane.ToString) Then
                            objItem = CType(m_collItems.Item(iPane.ToString), StatusBarControlItem)
                            ' This compares references, so assigning the same Bitmap object again
                            ' does not repaint, even if its pixels have been changed.
                            If objItem.BitMapImage IsNot value Then
                                objItem.BitMapImage = value
                                bPaint = True
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End SyncLock
                If bPaint Then
                    PaintItem(objItem)
                End If
            End Set
        End Property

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
        ''' Gets Near for a missing pane. The setter repaints whenever the pane exists, even if the
        ''' alignment has not changed.
        ''' </summary>
        Public Property PaneBitMapAlignment(ByVal iPane As eStatusTypes) As StringAlignment
            Get
                Dim eRet As StringAlignment = StringAlignment.Near

                SyncLock (m_objCollItemsLock)
                    Try
                        If m_collItems.Contains(iPane.ToString) Then
                            eRet = CType(m_collItems.Item(iPane.ToString), StatusBarControlItem).ImageAlignMent
                        End If
                    Catch ex As Exception
                    End Try
                End SyncLock
                Return eRet
            End Get
            Set(ByVal value As StringAlignment)
                Dim objItem As StatusBarControlItem = Nothing
                Dim bPaint As Boolean = False
                SyncLock (m_objCollItemsLock)
                    Try
                        If m_collItems.Contains(iPane.ToString) Then
                            objItem = CType(m_collItems.Item(iPane.ToString), StatusBarControlItem)
                            objItem.ImageAlignMent = value
                            bPaint = True
                        End If
                    Catch ex As Exception
                    End Try
                End SyncLock
                If bPaint Then
                    PaintItem(objItem)
                End If
            End Set
        End Property
        ''' <summary>
        ''' Text that makes the timer toggle the pane's ShowAltText every second while it is
        ''' non-empty. Gets an empty string for a missing pane.
        ''' </summary>
        Public Property AltPaneText(ByVal iPane As eStatusTypes) As String
            Get
                Dim szRet As String = String.Empty
                Dim objItem As StatusBarControlItem = Nothing
                SyncLock (m_objCollItemsLock)
                    Try
                        If m_collItems.Contains(iPane.ToString) Then
                            objItem = CType(m_collItems.Item(iPane.ToString), StatusBarControlItem)
                            If objItem IsNot Nothing Then
                                szRet = objItem.AltText
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End SyncLock
                Return szRet
            End Get
            Set(ByVal value As String)
                Dim objItem As StatusBarControlItem = Nothing
                Dim bPaint As Boolean = False
                SyncLock (m_objCollItemsLock)
                    Try
                        If m_collItems.Contains(iPane.ToString) Then
                            objItem = CType(m_collItems.Item(iPane.ToString), StatusBarControlItem)
                            If value <> objItem.AltText Then
                                objItem.AltText = value
                                bPaint = True
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End SyncLock
                If bPaint Then
                    PaintItem(objItem)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Fills a pane with a vertical gradient, then draws a two-pixel bevel: a darker line along
        ''' the left and top, and a lighter line along the right and bottom, both derived from
        ''' m_Colour1.
        ''' </summary>
        Private Sub FillRoundRect(g As Graphics, objRec As Rectangle)
            Dim penOuterLine As Pen = New Pen(BrightenColour(m_Colour1, 2))
            Dim penInnerLine As Pen = New Pen(DarkenColour(m_Colour1, 10))
            Dim brsBackground As LinearGradientBrush

            Dim clrA As Color
            Dim clrB As Color

            ' Without a second colour, both ends of the gradient are derived from the base colour,
            ' one brightened by 3 and one darkened by 8.
            If m_Colour2.ToArgb = 0 Then
                clrA = BrightenColour(m_Colour1, 3)
                clrB = DarkenColour(m_Colour1, 8)
            Else
                clrA = m_Colour1
                clrB = m_Colour2
            End If

            'The built-in colour Blend Class
            Dim ccbTemp As New ColorBlend()

            'Define a LinearGradientBrush from the top to the bottom of the rectangle.
            brsBackground = New LinearGradientBrush(New Point(objRec.Left, objRec.Top), New Point(objRec.Left, objRec.Top + objRec.Height), clrA, clrB)

            ccbTemp.Colors = New Color() {clrA, clrB, clrA}
            ' The middle stop sits 2 pixels down. For a pane 24 pixels high it lies at 2/24, about
            ' 0.083, so clrB is reached just below the top and the fill fades back to clrA at the
            ' bottom.
            ccbTemp.Positions = New Single() {0.0F, CSng(2 / objRec.Height), 1.0F}

            brsBackground.InterpolationColors = ccbTemp
            'Allow usage of gamma correction (it is switched off If Nothing specified).
            brsBackground.GammaCorrection = True
            Dim iWidth As Integer = 2
            g.FillRectangle(brsBackground, objRec.Left, objRec.Top, objRec.Width, objRec.Height)

            penInnerLine.Width = iWidth
            penOuterLine.Width = iWidth

            Try
                'draw the left/top dark edge
                g.DrawLine(penInnerLine, objRec.Left, objRec.Bottom, objRec.Left, objRec.Top)
                g.DrawLine(penInnerLine, objRec.Left, objRec.Top, objRec.Right, objRec.Top)
                'draw the right/bottom light edge
                g.DrawLine(penOuterLine, objRec.Right - 1, objRec.Top + 2, objRec.Right - 1, objRec.Bottom - 1)
                g.DrawLine(penOuterLine, objRec.Right - 1, objRec.Bottom - 1, objRec.Left + 2, objRec.Bottom - 1)
            Catch ex As Exception
            End Try

            Try
                brsBackground.Dispose()
                brsBackground = Nothing
            Catch ex As Exception
            End Try
            Try
                penInnerLine.Dispose()
                penInnerLine = Nothing
            Catch ex As Exception
            End Try

            Try
                penOuterLine.Dispose()
                penOuterLine = Nothing
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Once a back buffer exists, the background step is skipped, because the buffer covers the
        ''' whole control and an extra clear would flicker. With WinDblBuffer on, no buffer is
        ''' created, so the base background is always painted.
        ''' </summary>
        Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
            'stop any background flicker..
            If m_bmpOffscreen Is Nothing Then                  'assume this is the first time...
                MyBase.OnPaintBackground(e)
            End If
        End Sub

        ''' <summary>
        ''' Gives each pane with a negative position the right edge of the pane before it. For
        ''' example, a pane at 0 with width 100 followed by an unplaced pane of width 50 puts the
        ''' second pane at 100, and the next unplaced pane at 150.
        ''' </summary>
        Private Sub InitStartingPos()
            Dim objItem As StatusBarControlItem
            Dim lNextPos As Integer = 0
            SyncLock (m_objCollItemsLock)
                Try
                    For Each objItem In m_collItems
                        If objItem IsNot Nothing Then
                            If objItem.Position < 0 Then
                                objItem.Position = lNextPos
                            End If
                            lNextPos = objItem.Position + objItem.Width
                        End If
                    Next
                Catch ex As Exception
                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' Any theme other than NoTheme draws panes through cUtils.DrawButton after clearing the
        ''' bar to m_Colour1. NoTheme uses FillRoundRect instead. A change repaints the whole
        ''' control.
        ''' </summary>
        Public Property StatusTheme As fsButton.Themes
            Get
                Return m_eTheme
            End Get
            Set(ByVal value As fsButton.Themes)
                If m_eTheme <> value Then
                    m_eTheme = value
                    Call SafeInvalidate()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Chooses the drawing target, draws every pane that touches the clip rectangle, then
        ''' copies the back buffer onto the screen. The graphics object is disposed only when it was
        ''' created here from the bitmap. If no target can be obtained, nothing is drawn.
        ''' </summary>
        Private Sub DoOnPaintEvent(pe As PaintEventArgs)
            Dim g As Graphics = Nothing
            If WinDblBuffer Then
                g = pe.Graphics
            Else
                If (m_bmpOffscreen Is Nothing) Then
                    Try
                        m_bmpOffscreen = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height)
                    Catch ex As Exception    'may throw some graphics error 
                    End Try
                End If

                Try
                    g = Graphics.FromImage(m_bmpOffscreen)
                Catch ex As Exception
                    g = Nothing   'ensure nothing
                End Try
            End If
            If g Is Nothing Then
                Exit Sub
            End If
            Dim objItem As StatusBarControlItem
            Dim objFmt As New StringFormat
            Dim objFont As Font
            Dim objStyle As FontStyle
            Dim iLeft As Integer = 0
            Dim objBrush As New SolidBrush(Me.ForeColor)
            ' Text stays on one line and is centred vertically. Horizontal alignment is set per
            ' pane from TextAlignMent.
            objFmt.FormatFlags = StringFormatFlags.NoWrap
            objFmt.LineAlignment = StringAlignment.Center

            If m_eTheme <> fsButton.Themes.NoTheme Then
                g.Clear(m_Colour1)
            End If

            SyncLock (m_objCollItemsLock)
                Try
                    For Each objItem In m_collItems
                        If objItem IsNot Nothing Then
                            ' Unplaced panes get their position fixed here during painting,
                            ' following the same running right edge as InitStartingPos.
                            If objItem.Position < 0 Then
                                objItem.Position = iLeft
                            End If

                            iLeft = objItem.Position + objItem.Width

                            objFmt.Alignment = objItem.TextAlignMent
                            Dim rOuter As Rectangle = New Rectangle(objItem.Position, 0, objItem.Width, Me.Height)
                            ' The text area is inset by 2 pixels on each side. A pane 100 wide on
                            ' a bar 24 high gets a 96 by 20 text box starting 2 pixels in.
                            Dim rText As Rectangle = New Rectangle(objItem.Position + 2, 2, objItem.Width - 4, Me.Height - 4)

                            ' Panes outside the invalidated area are skipped, so a single-pane
                            ' invalidation redraws only that pane.
                            If pe.ClipRectangle.IntersectsWith(rOuter) Then  'ensure repaint area must lay  area

                                If m_eTheme <> fsButton.Themes.NoTheme Then
                                    cUtils.DrawButton(g, String.Empty, String.Empty, String.Empty, m_eTheme, rOuter.X, rOuter.Y, rOuter.Width, rOuter.Height, States.Normal, m_Colour1, Color.Black, False, ImagePosition.CentreNoSizing, Nothing, False, Nothing, True, TextAlignment.Centre, Nothing, Nothing)
                                Else
                                    FillRoundRect(g, rOuter)
                                End If

                                Dim rImage As Rectangle

                                If objItem.BitMapImage IsNot Nothing Then 'Hack: The isue with this legacy control is that there cannot be more than one pane attributed to an event type. So take the alt
                                    ' msg out  if any for now.
                                    rImage = New Rectangle(objItem.Position + 2, 3, Me.Height - 4, Me.Height - 6)
                                    ' When the pane is narrower than the bar is high, the image is
                                    ' shrunk to a square the width of the text box.
                                    If rImage.Width > rText.Width Then
                                        rImage.Height = rText.Width
                                        rImage.Width = rText.Width
                                    End If
                                    ' Centres the image vertically in the text box. With a bar 24
                                    ' high, the text box is 20 high and the image 18 high, so iTop
                                    ' is 10 - 9 = 1 and the image starts at Y 3.
                                    Dim iTop As Integer = CInt((rText.Height / 2) - (rImage.Height / 2))
                                    rImage.Y = rText.Y + iTop
                                    Select Case objItem.ImageAlignMent
                                        Case StringAlignment.Center
                                            ' For a 96-wide text box and a 20-wide image, the
                                            ' image starts 48 - 10 = 38 pixels into the box.
                                            Dim iLeftPos As Integer = (rText.Width / 2) - (rImage.Width / 2)
                                            rImage.X = rText.X + iLeftPos
                                        Case StringAlignment.Near
                                            rImage.X = rText.X
                                        Case StringAlignment.Far
                                            rImage.X = rText.X + rText.Width - rImage.Width - 2
                                    End Select

                                    Dim bDrawImage As Boolean = True

                                    If objItem.FlashImage Then
                                        bDrawImage = m_bFlashOnState
                                    End If

                                    If bDrawImage Then
                                        'Fixup support for alpha channels
                                        DrawTransparentImage(objItem.BitMapImage, rImage, g, Color.FromArgb(0, 255, 255))
                                    End If

                                Else  'no bitmap 


                                    ' With no image, a zero width tells the text layout below to
                                    ' keep the full text box.
                                    rImage.Width = 0
                                End If

                                If objItem.FontBold Then
                                    objStyle = FontStyle.Bold
                                Else
                                    objStyle = FontStyle.Regular
                                End If

                                Dim szDisp As String = objItem.Text
                                If objItem.FlashWhenTextIs <> String.Empty Then  'flash the text if the text is the specified string
                                    ' While ShowAltText is on and the text equals FlashWhenTextIs,
                                    ' ignoring case, the text is drawn as empty. Together with the
                                    ' timer's toggle, this makes it blink.
                                    If objItem.FlashWhenTextIs.ToLower = objItem.Text.ToLower AndAlso objItem.ShowAltText Then
                                        szDisp = String.Empty
                                    End If
                                End If

                                If szDisp.Length > 0 Then
                                    ' The image's space is taken out of the text box. Near moves
                                    ' the text to the image's right edge and subtracts an extra 4
                                    ' pixels of width. Far trims the right side. Center leaves the
                                    ' text box whole, so text and image overlap.
                                    If rImage.Width > 0 Then
                                        Select Case objItem.ImageAlignMent
                                            Case StringAlignment.Near
                                                rText.Width = rText.Width - (rImage.Width + 4)
                                                rText.X = rImage.Left + rImage.Width
                                            Case StringAlignment.Center
                                            Case StringAlignment.Far
                                                rText.Width = rText.Width - rImage.Width
                                        End Select
                                    End If


                                    ' Font size is the pane's base size plus AddFontSize. The font
                                    ' is disposed right after this pane's text is drawn.
                                    objFont = cFonts.GetFont(objItem.FontName, objItem.FontSize + objItem.AddFontSize, objStyle)

                                    If objFont IsNot Nothing Then
                                        Try
                                            g.DrawString(szDisp, objFont, objBrush, rText, objFmt)
                                        Catch ex As Exception
                                        End Try
                                        Try
                                            objFont.Dispose()
                                            objFont = Nothing
                                        Catch ex As Exception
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
                objBrush.Dispose()
                objBrush = Nothing
            Catch ex As Exception
            End Try
            Try
                objFmt.Dispose()
                objFmt = Nothing
            Catch ex As Exception
            End Try
            ' Copies the finished back buffer onto the control's graphics, since all the pane
            ' drawing above went into the buffer.
            If (Not m_bmpOffscreen Is Nothing) Then
                DrawImage(pe.Graphics, m_bmpOffscreen)
            End If
            If g IsNot Nothing AndAlso g IsNot pe.Graphics Then
                g.Dispose()
                g = Nothing
            End If
        End Sub

        ''' <summary>
        ''' All paint work runs under m_objPaintLock, and any exception is swallowed so that a
        ''' failed pane draw cannot break the paint message.
        ''' </summary>
        Protected Overrides Sub OnPaint(pe As PaintEventArgs)
            SyncLock (m_objPaintLock)
                Try
                    DoOnPaintEvent(pe)
                Catch ex As Exception
                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' Carries the pane behind a PaneClick or LongPaneClick event. Handlers can read the pane's
        ''' StatusType from Item to tell which pane was pressed.
        ''' </summary>
        Public Class StatusBarControlEventArgs
            Inherits EventArgs
            Public ReadOnly Property Item() As StatusBarControlItem
                Get
                    Return m_objPane
                End Get
            End Property
            Public Sub New(objPane As StatusBarControlItem)
                m_objPane = objPane
            End Sub
            Private m_objPane As StatusBarControlItem
        End Class
    End Class
End Namespace
