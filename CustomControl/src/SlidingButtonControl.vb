Imports CustomControl.Theme

Namespace CustomControl
''' <summary>
''' Sliding Button Control
''' </summary>
''' <remarks></remarks>
Partial Public Class SlidingButtonControl
    Inherits System.Windows.Forms.Control


    ''' <summary>
    ''' CreateScrollBitmap overwrites m_rect on every rebuild and AddButton overwrites m_iKeyno, so
    ''' values the caller sets in those fields do not last.
    ''' </summary>
    Public Class cSlidingButton
        Public m_iKeyno As Integer              'Optional - For user use
        Public m_szKeyText As String            'Optional - For user use
        Public m_bHilight As Boolean
        Public m_fsTheme As fsButton.Themes = fsButton.Themes.SoftTouch   'Optional - For user use
        Public m_fsThemeColour As Color            'Optional - For user use
        Public m_fsState As Theme.States        'Optional - For user use
        Public m_bVisible As Boolean            'Optional - For user use
        Public m_objImage As Image              'Optional - For user use
        Public m_eImagePos As Theme.ImagePosition            'Optional - For user use
        ''' <summary>
        ''' m_rect is a Structure held in a field, so the setters below and CreateScrollBitmap
        ''' change it in place; a property returning a Rectangle would hand back a copy.
        ''' </summary>
        Public m_rect As System.Drawing.Rectangle = New Rectangle  'Optional - For user use
        Public m_objItemData As Object          'Optional - For user use

        Private m_szBottomLeftText As String
        Private m_szBottomRightText As String

        'GetSet for Bottom Left Text. Ensures empty string is handeled.
        Public Property BottomLeftText() As String
            Get
                'Ensure we do not return 'Nothing', convert to string.empty if empty.
                If m_szBottomLeftText Is Nothing Then Return String.Empty
                'Return the text value
                Return Me.m_szBottomLeftText
            End Get

            Set(ByVal Value As String)
                'Set the value to the backing variable
                Me.m_szBottomLeftText = Value
            End Set
        End Property


        'GetSet for Bottom Right Text. Ensures empty string is handeled.
        Public Property BottomRightText() As String
            Get
                'Ensure we do not return 'Nothing', convert to string.empty if empty.
                If m_szBottomRightText Is Nothing Then Return String.Empty
                'Return the text value
                Return Me.m_szBottomRightText
            End Get

            Set(ByVal Value As String)
                'Set the value to the backing variable
                Me.m_szBottomRightText = Value
            End Set
        End Property

        'Constructor
        Public Sub New()

        End Sub

        ''' <summary>X1Pos - The Left X Position</summary>
        Public Property X1Pos() As Integer
            Get
                Return m_rect.X
            End Get

            Set(ByVal Value As Integer)
                m_rect.X = Value
            End Set
        End Property

        ''' <summary>Y1Pos - The Top Y Position</summary>
        Public Property Y1Pos() As Integer
            Get
                Return m_rect.Y
            End Get

            Set(ByVal Value As Integer)
                m_rect.Y = Value
            End Set
        End Property

        ''' <summary>X2Pos - The Right X Position</summary>
        Public ReadOnly Property X2Pos() As Integer
            Get
                ' The right edge is exclusive: X 2 with Width 36 gives 38, the first pixel past
                ' the button.
                Return m_rect.X + m_rect.Width
            End Get
        End Property

        ''' <summary>y2Pos - The Bottom y Position</summary>
        Public ReadOnly Property Y2Pos() As Integer
            Get
                Return m_rect.Y + m_rect.Height
            End Get
        End Property
    End Class

    ''' <summary>Cursors object</summary>
    Private Class cMouseCords
        Public m_bMouseDown As Boolean
        Public m_iOriginalX As Integer                  'The Original X click location
        Public m_iOriginalY As Integer                  'The original Y click location
        Public m_iOffsetX As Integer                    'The difference from the orginal location
        Public m_iOffsetY As Integer
        Public m_dtMouseDownTime As Date                'The time the mouse down event was fired.
        Public m_bHasScrolled As Boolean                'This is true if the user has dragged the control
        ''' <summary>
        ''' This is the live drag offset added to m_xSlidingPos when painting; OnMouseUp folds it in
        ''' and sets it back to 0.
        ''' </summary>
        Public m_iDrawX As Integer                      'The offset in the drawing

        'Return the pixels since the down event was fired.
        Public ReadOnly Property Diff() As Integer
            Get
                Return Math.Abs(m_iOffsetX)
            End Get
        End Property

        'Has the user moved greater than 10 pixels.
        Public ReadOnly Property IsMoving() As Boolean
            Get
                ' The test is strictly more than 10 pixels, so a 10-pixel wobble still counts as a
                ' tap. Only X is tested, so vertical movement never starts a slide.
                If (m_iOffsetX > 10 Or m_iOffsetX < -10) Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        'The time in milliseconds since the mouse first down event
        Public ReadOnly Property MouseDownSeconds() As Integer
            Get
                ' The value is in milliseconds. The cap at Integer.MaxValue, about 24.8 days,
                ' keeps CInt from overflowing.
                Return CInt(Math.Min((Date.Now - m_dtMouseDownTime).TotalMilliseconds, Integer.MaxValue))
            End Get
        End Property
    End Class

#Region "Private Variables"
    'Delegate used to update the GUI from the worker thread
    Private Delegate Sub DelegateInvalidate()

    ''' <summary>
    ''' Field initialisers run in declaration order, so this line must stay above m_szFontName,
    ''' which copies it.
    ''' </summary>
    Private DEFAULT_FONT As String = cFonts.DefaultFontName

    'Menu items added to the scroll menu
    Private m_arrButtons As New ArrayList()
    'Scroll start button index
    Private m_iStartIndex As Integer = 0
    'The current key pressed newly or in view
    Private m_objCurrentKey As cSlidingButton

    'Button font information
    Private m_szFontName As String = DEFAULT_FONT
    Private m_eFontStyle As FontStyle = FontStyle.Regular
    Private m_iFontSize As Single = 10

    'Monitor the cursor x,y location by collecting mouse down/move event 
    Private m_objMouseCords As New cMouseCords()
    'The bitmap that stores the whole scroll menu for easy scroll
    Private m_objScrollBmp As Bitmap = Nothing
    'The x location in the bitmap
    Private m_xSlidingPos As Integer
    'Holds the generated image off screen
    Private m_bmpOffscreen As Bitmap = Nothing


    ' Used to emulate the sliding effect 
    Private WithEvents m_Excellerator As System.Windows.Forms.Timer = New System.Windows.Forms.Timer()
    ''' <summary>
    ''' This timer springs the strip back after it is pulled past either end. Both timers are
    ''' Windows Forms timers, so their ticks run on the UI thread; an Interval of 1 is still limited
    ''' by the system timer resolution.
    ''' </summary>
    Private WithEvents m_PulInTimer As System.Windows.Forms.Timer = New System.Windows.Forms.Timer()
#End Region

#Region "Constructor"
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (Not (container) Is Nothing) Then
            container.Add(Me)
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        ' Double buffering with all painting done in WM_PAINT, together with the OnPaintBackground
        ' override, keeps the sliding strip from flickering.
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.Selectable, True)

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
#End Region

#Region "Public Events"
    ''' <summary>
    ''' The args carry the stored button instance itself, so a handler that changes its fields
    ''' changes the menu's button.
    ''' </summary>
    Public Delegate Sub OnButtonClickEventHandler(ByVal sender As Object, ByVal e As SlidingButtonEventArgs)

    ''' <summary>
    ''' Predeffined Click Event
    ''' </summary>
    ''' <remarks></remarks>
    Public Event OnButtonClick As OnButtonClickEventHandler

    'Single click event for buttons tapped in the scroll area.
    Public Class SlidingButtonEventArgs
        Inherits EventArgs
        Private m_objButton As cSlidingButton

        Public ReadOnly Property Button() As cSlidingButton
            Get
                Return Me.m_objButton
            End Get
        End Property

        Public Sub New(ByVal objButton As cSlidingButton)
            Me.m_objButton = objButton
        End Sub
    End Class

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Returns the Max Width of Control
    ''' </summary>
    ''' <value></value>
    ''' <returns>Max Control Width</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MaxControlWidth() As Integer
        Get
            ' Each button adds its width plus a 2-pixel gap, so three 36-pixel buttons give 3 x 38
            ' + 2 = 116, the same width as the scroll bitmap.
            Dim lThisButton As Integer
            Dim lThisButtonWidth As Integer
            Dim objKey As cSlidingButton
            Dim lTotalWidth As Integer = 0

            'Loop through each item to get the sum of the control widths
            For lThisButton = 0 To m_arrButtons.Count - 1
                'Get the button from the pool
                objKey = CType(m_arrButtons(lThisButton), cSlidingButton)

                'Get the width of the control
                lThisButtonWidth = objKey.m_rect.Width

                'Add to the total
                lTotalWidth += (lThisButtonWidth + 2)
            Next

            ' The trailing margin is added only when there are buttons, so an empty menu reports
            ' 0. Widths are the ones set by the last CreateScrollBitmap.
            If lTotalWidth > 0 Then lTotalWidth += 2

            Return lTotalWidth
        End Get
    End Property

    ''' <summary>
    ''' Remove all buttons in the scroll menu
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ClearButtons()
        Me.m_arrButtons.Clear()
    End Sub
    ''' <summary>
    ''' Get all items in the scroll menu
    ''' </summary>
    ''' <returns>items collection</returns>
    ''' <remarks></remarks>
    Public Function GetItems() As ArrayList
        ' This returns the live list. Changes made through it skip the key numbering and the
        ' bitmap rebuild that AddButton performs.
        Return Me.m_arrButtons
    End Function

    ''' <summary>
    ''' Add a button to the scroll menu
    ''' </summary>
    ''' <param name="objButton">the button to add</param>
    ''' <remarks></remarks>
    Public Sub AddButton(ByVal objButton As cSlidingButton)
        ' Key numbers are the 1-based count at the time of adding and are not renumbered after
        ' RemoveButton, so they can repeat: add three (1, 2, 3), remove one, add again and get 3.
        ' A Nothing button throws here before anything is added.
        Dim iKeyNo As Integer = m_arrButtons.Count + 1

        objButton.m_iKeyno = iKeyNo

        Me.m_arrButtons.Add(objButton)
        'Redraw the scroll bitmap
        Me.CreateScrollBitmap()
        'Redraw the control
        Me.SafeInvalidate()
    End Sub

    ''' <summary>
    ''' Safe invalidate
    ''' </summary>
    Public Sub SafeInvalidate()
        Dim objDelegate As DelegateInvalidate

        ' Off the UI thread the call re-enters itself through Invoke, which waits for the UI
        ' thread. Any exception from Invoke is swallowed and that repaint is dropped.
        If Me.InvokeRequired = True Then
            objDelegate = New DelegateInvalidate(AddressOf Me.SafeInvalidate)
            Try
                Me.Invoke(objDelegate)
            Catch objException As Exception
            End Try
        Else
            Me.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Remove a button from the scroll menu
    ''' </summary>
    ''' <param name="objButton">The button to remove</param>
    ''' <remarks></remarks>
    Public Sub RemoveButton(ByVal objButton As cSlidingButton)
        'Check if button is there to remove
        If Me.m_arrButtons.Contains(objButton) Then
            'Remove the button
            Me.m_arrButtons.Remove(objButton)
            'Redraw the scroll bitmap
            Me.CreateScrollBitmap()
            'Redraw the control
            Me.SafeInvalidate()
        End If
    End Sub
    ''' <summary>
    ''' Remove all buttons
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RemoveAllButtons()
        'Clear the collection
        Me.m_arrButtons.Clear()
        'Redraw the scroll bitmap
        Me.CreateScrollBitmap()
        'Redraw the control
        Me.SafeInvalidate()
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Draw the button on thre surface and return the rectangle
    ''' </summary>
    ''' <param name="objfont"></param>
    ''' <param name="KeyRec"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DrawKey(ByVal objfont As System.Drawing.Font, _
                        ByVal KeyRec As cSlidingButton, _
                        ByVal e As System.Drawing.Graphics)

        ' The pressed look is drawn into the cached scroll bitmap, so a change of m_objCurrentKey
        ' shows only after CreateScrollBitmap runs; the mouse handlers rebuild the bitmap whenever
        ' they change the current key.
        Dim eButtonState As States = States.Normal

        'If this is the selected button index then set theState
        If Me.m_objCurrentKey IsNot Nothing Then
            If Me.m_objCurrentKey Is KeyRec Then
                eButtonState = States.MouseDown
            End If
        End If

        'Draw the button
        cUtils.DrawButton(e, _
                            KeyRec.m_szKeyText, _
                            KeyRec.BottomLeftText, _
                            KeyRec.BottomRightText, _
                            KeyRec.m_fsTheme, _
                            KeyRec.m_rect.X, _
                            KeyRec.m_rect.Y, _
                            KeyRec.m_rect.Width, _
                            KeyRec.m_rect.Height, _
                            eButtonState, _
                            KeyRec.m_fsThemeColour, _
                            Me.ForeColor, _
                            False, _
                            KeyRec.m_eImagePos, _
                            KeyRec.m_objImage, _
                            False, _
                            objfont, _
                            False, _
                            TextAlignment.Centre, _
                            Nothing, _
                            Nothing)
    End Sub

    ''' <summary>
    ''' On mouse down set the mouse cursor locations
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' A press stops any glide before the new drag data is recorded, so touching a moving strip
        ' catches it.
        MyBase.OnMouseDown(e)

        'Disable any previously started excelleration timer
        Me.m_Excellerator.Enabled = False

        'This is the start of recording mouse down data used to 
        'calculate excelleration on mouse up and sliding effect
        Me.m_objMouseCords.m_bMouseDown = True
        'Store the original x location for calculating offset on mouse move
        Me.m_objMouseCords.m_iOriginalX = e.X
        'Store the original y as above
        Me.m_objMouseCords.m_iOriginalY = e.Y
        'Store the time the mouse was fired - used to calculate excelleration
        Me.m_objMouseCords.m_dtMouseDownTime = Date.Now
        'Set the scroll to false to initialise the setting
        Me.m_objMouseCords.m_bHasScrolled = False

        'get the new current button
        Me.m_objCurrentKey = Me.FindCurrentButton(e.X, e.Y)

        'If a correct button is found
        If Me.m_objCurrentKey IsNot Nothing Then
            'Create the scroll bitmap
            Me.CreateScrollBitmap()
            'Invalidate the control
            Me.SafeInvalidate()
        End If
    End Sub

    ''' <summary>
    ''' Find and return the correct button on the scroll menu
    ''' </summary>
    ''' <param name="iMouseX">The x location pressed</param>
    ''' <param name="iMouseY">The y location pressed</param>
    ''' <returns>Null if button not found in location else the button</returns>
    ''' <remarks></remarks>
    Private Function FindCurrentButton(ByVal iMouseX As Integer, ByVal iMouseY As Integer) As cSlidingButton
        Dim lCurrentScrollOffset As Integer
        Dim lThisButton As Integer
        Dim objKey As cSlidingButton
        Dim objPossiblyCurrentButton As cSlidingButton = Nothing
        Dim objTest As Rectangle

        ' m_xSlidingPos is 0 or negative once the strip has scrolled left, so negating it moves
        ' the click into bitmap coordinates. For example, position -50 and click X 10 give bitmap
        ' X 60.
        lCurrentScrollOffset = (Me.m_xSlidingPos * -1)

        'Loop through the collection of buttons and check if
        'the pressed location is inside the button rectangle
        'with the scroll offset added
        For lThisButton = 0 To m_arrButtons.Count - 1
            'Get the button from the pool
            objKey = CType(m_arrButtons(lThisButton), cSlidingButton)

            With objKey.m_rect
                ' The test rectangle has the button's own size, so it overlaps the button under
                ' the point and also the next one. Buttons are laid out left to right, so the
                ' first overlap wins, and a point in a 2-pixel gap or in the left margin resolves
                ' to the button on its right.
                objTest = New Rectangle(iMouseX + lCurrentScrollOffset, _
                                        iMouseY, _
                                        objKey.m_rect.Width, _
                                        objKey.m_rect.Height)

                'If this key is within this area then set the selected 
                'key and exit the loop
                If (objKey.m_rect.IntersectsWith(objTest)) Then
                    objPossiblyCurrentButton = objKey
                    Exit For
                End If
            End With
        Next

        'Return the button that was found
        Return objPossiblyCurrentButton
    End Function

    ''' <summary>
    ''' On mouse up end the recording process and start the excelleration 
    ''' process or click the button
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseUp(e)

        'This is the end of recording the mouse down data
        Me.m_objMouseCords.m_bMouseDown = False
        ' m_iOriginalX now holds the release point while m_iOffsetX keeps the offset from the last
        ' move, which Diff reports as a distance. For example, a press at 100 with drag and
        ' release at 160 gives 60.
        Me.m_objMouseCords.m_iOriginalX = e.X
        Me.m_objMouseCords.m_iOriginalY = e.Y

        Dim iNewXPos As Integer
        ' This is computed before m_iDrawX is reset so the drag can be folded into the resting
        ' position. It is applied only when a scroll happened, and a smaller drag is dropped.
        iNewXPos = Me.m_xSlidingPos + Me.m_objMouseCords.m_iDrawX
        Me.m_objMouseCords.m_iDrawX = 0


        'If the control has scrolled then perform scroll actions
        If Me.m_objMouseCords.m_bHasScrolled = True Then
            Me.m_xSlidingPos = iNewXPos


            ' A positive position leaves a gap at the left of the strip, so the glide stops and
            ' the pull-in timer springs the strip back.
            If Me.m_xSlidingPos > 0 Then
                m_Excellerator.Enabled = False
                m_PulInTimer.Interval = 1
                m_PulInTimer.Enabled = True
            End If

            ' A negative RemainVisible means the right end of the strip sits inside the control.
            If Me.RemainVisible < 0 Then
                m_Excellerator.Enabled = False
                m_PulInTimer.Interval = 1
                m_PulInTimer.Enabled = True
            End If

            Me.m_objMouseCords.m_bHasScrolled = False

            Dim iTotal As Integer
            Dim iPos As Integer

            'Get the time since the mosue down guard against mouse delay
            If Me.m_objMouseCords.MouseDownSeconds < 200 Then
                iTotal = 0

                'Calculate new offset
                Try
                    ' A Diff of 100 gives an interval of 10 ms. A Diff of 0 gives infinity, CInt
                    ' throws OverflowException and the catch leaves 0, so the strip does not
                    ' glide.
                    iTotal = CInt(1 / Me.m_objMouseCords.Diff * 1000)
                Catch ex As Exception
                    iTotal = 0
                End Try

                iPos = iTotal

                ' A Windows Forms Timer rejects an Interval below 1, so a zero or negative value
                ' turns the glide off instead.
                If iPos < 1 Then iPos = 0

                'If position > 0 then start excelerator timer
                If iPos > 0 Then
                    Me.m_Excellerator.Interval = iPos
                    Me.m_Excellerator.Enabled = True
                Else
                    Me.m_Excellerator.Enabled = False
                End If
            End If
        Else
            'Have a curent key
            If Me.m_objCurrentKey IsNot Nothing Then
                ' The release point is not tested again, so the button pressed at mouse down is
                ' reported wherever the release lands. Handlers run before the pressed look is
                ' cleared.
                RaiseEvent OnButtonClick(Me, New SlidingButtonEventArgs(Me.m_objCurrentKey))

                'Clear selected key
                Me.m_objCurrentKey = Nothing
                'Redraw the scroll bitmap
                Me.CreateScrollBitmap()
            End If
        End If

        'Redraw the control
        Me.SafeInvalidate()
    End Sub

    ''' <summary>
    ''' On Move generate the offset between current 
    ''' mouse location and the original down location
    ''' if greater that 10 pixels for a period of time that is sufficent
    ''' then set the 'IsMoving' flag to true
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseMove(e)


        'If mouse down cursors data has been recorded
        If Me.m_objMouseCords.m_bMouseDown = True Then
            'Genrate the offset
            Me.m_objMouseCords.m_iOffsetX = e.X - Me.m_objMouseCords.m_iOriginalX
            ' Offsets are measured from the press point, not from the previous move, so m_iDrawX
            ' always carries the whole drag.
            Me.m_objMouseCords.m_iOffsetY = e.Y - Me.m_objMouseCords.m_iOriginalY
            Dim bOK As Boolean

            'If offset is sufficent to consider a scroll then do scroll actions
            If Me.m_objMouseCords.IsMoving Then
                ' Past the threshold the press becomes a drag. Clearing the key also stops
                ' OnMouseUp from raising a click when the drag is refused at an end.
                If Not (Me.m_objCurrentKey Is Nothing) Then
                    Me.m_objCurrentKey = Nothing
                    Me.CreateScrollBitmap()
                End If

                'Is it ok to slide left?
                bOK = True
                ' Dragging right is refused once the strip's left edge would sit more than Height
                ' + 4 pixels in, e.g. 44 pixels at Height 40. A refused move leaves m_iDrawX at
                ' its last accepted value, so the strip holds still.
                If Me.m_xSlidingPos + Me.m_objMouseCords.m_iOffsetX > Me.Height + 4 Then
                    bOK = False
                End If

                'Is it ok to slide right
                If Me.RemainVisible + Me.m_objMouseCords.m_iOffsetX + Me.Height + 4 < 0 Then
                    bOK = False
                End If


                If bOK = True Then
                    'Set the offset and has scrolled property
                    Me.m_objMouseCords.m_iDrawX = Me.m_objMouseCords.m_iOffsetX
                    Me.m_objMouseCords.m_bHasScrolled = True
                End If
            Else
                'if not reset the x offset
                Me.m_objMouseCords.m_iDrawX = 0
            End If

            'invalidate the control
            Me.SafeInvalidate()
        End If
    End Sub
    ''' <summary>
    ''' Prepare the scroll menu bitmap
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateScrollBitmap()
        'If a scroll bitmap has already been drawn then release it
        If Not (m_objScrollBmp Is Nothing) Then
            m_objScrollBmp.Dispose()
            m_objScrollBmp = Nothing
        End If

        Const lMargin As Integer = 2

        Dim lThisButton As Integer
        Dim lThisW As Integer
        ' Buttons are squares of side Height - 4 at Y 2, each placed 2 pixels after the last.
        ' Height 40 gives 36 by 36 buttons at X 2, 40 and 78.
        Dim lThisH As Integer = Me.Height - (lMargin * 2)
        ' This method disposes the font when it is done, so the result of GetFont is treated as
        ' owned here.
        Dim objFont As Font = cFonts.GetFont(Me.m_szFontName, m_iFontSize, m_eFontStyle)
        Dim objKey As cSlidingButton
        ' iLastX ends as the bitmap width: 2, plus side + 2 for each button. Three 36-pixel
        ' buttons give 116; with no buttons the bitmap is 2 pixels wide.
        Dim iLastX As Integer = lMargin

        'Establish the width and heights of each button on the scroll
        For lThisButton = 0 To m_arrButtons.Count - 1
            'Get the button from the pool
            objKey = CType(m_arrButtons(lThisButton), cSlidingButton)

            objKey.m_rect.Width = lThisH
            objKey.m_rect.Height = lThisH
            'Set the top pos
            objKey.m_rect.Y = lMargin
            ' The layout follows list order, which FindCurrentButton relies on to pick the right
            ' overlap.
            objKey.m_rect.X = iLastX

            'store the width of me the button
            lThisW = objKey.m_rect.Width
            'increment the x postion of the button
            iLastX += lThisW + 2
        Next

        'Create a bitmap that will accomodate all the buttons and the
        'edge of the control
        m_objScrollBmp = New Bitmap(iLastX, Me.ClientSize.Height)

        Dim g As Graphics = Graphics.FromImage(m_objScrollBmp)
        'Clear the backgound
        g.Clear(Me.BackColor)

        'Reset the start x point
        iLastX = lMargin

        'Loop through each button
        For lThisButton = 0 To m_arrButtons.Count - 1
            objKey = CType(m_arrButtons(lThisButton), cSlidingButton)
            'Draw the button
            Me.DrawKey(objFont, objKey, g)
        Next

        'Release the graphics object
        g.Dispose()
        g = Nothing

        'Dispose the font
        objFont.Dispose()
        objFont = Nothing
    End Sub

    ''' <summary>
    ''' Stop PoitBack Drawing
    ''' </summary>
    ''' <param name="pevent"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnPaintBackground(ByVal pevent As PaintEventArgs)

        ' Once the buffer exists, OnPaint clears and covers the whole client area itself, so the
        ' background pass is skipped; before then it runs normally.
        If m_bmpOffscreen Is Nothing Then
            MyBase.OnPaintBackground(pevent)
        End If

    End Sub

    ''' <summary>
    ''' On Paint draw the control
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        'If not offscreen drawing has taken place then prepare drawing space
        If m_bmpOffscreen Is Nothing Then
            ' The buffer is created lazily at the client size. Resize disposes it so the next
            ' paint makes one of the new size.
            m_bmpOffscreen = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height)
        End If

        'Enable drawing off screen in the drawing space
        Dim loff As Graphics


        ' If no Graphics can be made for the buffer, that frame is skipped.
        Try
            loff = Graphics.FromImage(m_bmpOffscreen)
        Catch ex As Exception
            loff = Nothing
        End Try

        'If the graphics can be created
        If Not (loff Is Nothing) Then
            'Clears the background
            loff.Clear(Me.BackColor)

            'Draws to the canvas off screen
            Call DoDraw(loff, e.ClipRectangle)

            'Draw the canvas onto the screen
            DrawImage(e.Graphics, m_bmpOffscreen)

            'Release the graphics object
            loff.Dispose()
            loff = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Draws the scroll bitmap at the current slide position
    ''' </summary>
    ''' <param name="g"></param>
    ''' <param name="objRect"></param>
    ''' <remarks></remarks>
    Private Sub DoDraw(ByVal g As Graphics, ByVal objRect As Rectangle)
        'if a scroll bitmap has been created
        If Not (m_objScrollBmp Is Nothing) Then
            ' The strip is drawn at the resting position plus the live drag, and a positive sum
            ' leaves a gap at the left. Exceptions are swallowed, so a failed draw skips the strip
            ' rather than the whole paint.
            Try
                'Draw the bitmap
                g.DrawImage(m_objScrollBmp, Me.m_xSlidingPos + Me.m_objMouseCords.m_iDrawX, 0)
            Catch ex As Exception
            End Try
        End If
    End Sub

#End Region

#Region "Public Events"
    ''' <summary>
    ''' flush the off screen canvas
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub SlidingButtonControl_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        'If there as been an off screen canvas then release it
        If Not (m_bmpOffscreen Is Nothing) Then
            ' Only the buffer is rebuilt here, not the scroll bitmap, so button sizes keep the
            ' height from the last CreateScrollBitmap.
            m_bmpOffscreen.Dispose()
            m_bmpOffscreen = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Mouse excelleration althorithm
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>

    Private Sub m_Excellerator_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Excellerator.Tick
        ' The glide slows because ticks grow further apart, not because the step shrinks. The
        ' interval is multiplied by 1.2 and rounded up on each tick, e.g. 10, 12, 15, 18, 22 ms,
        ' while every tick moves the same fixed jump.
        Dim dblNewSpeed As Double
        Dim lJumpSpeed As Integer
        dblNewSpeed = CDbl(Me.m_Excellerator.Interval)
        ' Height 40 gives 44 / 8 = 5.5, which CInt rounds half to even to 6 pixels per tick.
        lJumpSpeed = CInt((Me.Height + 4) / 8)

        dblNewSpeed *= 1.2
        dblNewSpeed = Me.roundUp(dblNewSpeed)
        ' The tick whose interval would go past 1000 ms stops the glide without moving the strip.
        If dblNewSpeed > 1000 Then
            Me.m_Excellerator.Enabled = False
        Else
            Me.m_Excellerator.Interval = CInt(dblNewSpeed)
            ' The direction follows the sign of the last drag offset, so a rightward drag keeps
            ' gliding right.
            If Me.m_objMouseCords.m_iOffsetX > 0 Then
                Me.m_xSlidingPos += lJumpSpeed
            Else
                Me.m_xSlidingPos -= lJumpSpeed
            End If
        End If

        If Me.m_xSlidingPos > 0 Then
            m_Excellerator.Enabled = False
            m_PulInTimer.Interval = 1
            m_PulInTimer.Enabled = True
        End If

        'Check if we are hitting the end of the scroll
        If Me.RemainVisible < 0 Then
            m_Excellerator.Enabled = False
            m_PulInTimer.Interval = 1
            m_PulInTimer.Enabled = True
        End If

        Me.SafeInvalidate()
    End Sub

#End Region

#Region "Private Properties"
    Private ReadOnly Property RemainVisible() As Integer
        Get
            Dim lWidth As Integer = 0

            If Not (Me.m_objScrollBmp Is Nothing) Then
                ' This is the number of strip pixels past the control's right edge, e.g. bitmap
                ' 300, position -100 and client 150 give 50. Without a bitmap it is 0, so no
                ' pull-in starts.
                lWidth = (Me.m_objScrollBmp.Width + Me.m_xSlidingPos) - Me.ClientRectangle.Width
            End If

            Return lWidth
        End Get
    End Property
#End Region


    Public Function roundUp(ByVal dblValue As Double) As Double
        ' Any error jumps to L0 at the end, and the function returns 0.
        On Error GoTo L0
        Dim lPos As Long
        Dim dblEndVal As Double
        Dim strTmp As String


        strTmp = Val(Format(dblValue, "#0.00000000"))
        lPos = (InStr(1, strTmp, ".", vbTextCompare))
        If lPos > 0 Then
            ' With a '.' decimal separator, the digits up to the point are kept and 1 is added, so
            ' 14.4 becomes 15. A whole number has no point and comes back unchanged.
            dblEndVal = Mid(strTmp, 1, lPos) + 1
            Return dblEndVal
        Else
            Return Val(Format(dblValue, "#0.00000000"))
        End If

L0:
    End Function

#Region "Private Events"
    ''' <summary>
    ''' Each tick moves the strip back (Height + 4) / 8 pixels, and the timer stops once neither end
    ''' is out of bounds. For example, position 20 with step 6 goes 14, 8, 2, 0. The left end is
    ''' clamped at 0; the right end is not clamped.
    ''' </summary>
    Private Sub m_PulInTimer_Tick(ByVal sender As Object, _
                   ByVal e As System.EventArgs) Handles m_PulInTimer.Tick

        Dim blnContinue As Boolean = False
        Dim lPullSpeed As Integer

        lPullSpeed = CInt((Me.Height + 4) / 8)

        If m_xSlidingPos > 0 Then
            m_xSlidingPos -= lPullSpeed
            If Me.m_xSlidingPos < 0 Then Me.m_xSlidingPos = 0
            blnContinue = True
        End If

        If Me.RemainVisible < 0 AndAlso m_xSlidingPos < 0 Then
            m_xSlidingPos += lPullSpeed
            blnContinue = True
        End If

        If blnContinue = False Then m_PulInTimer.Enabled = False
        Me.SafeInvalidate()

    End Sub
#End Region

End Class
End Namespace
