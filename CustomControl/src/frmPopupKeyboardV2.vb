' Provides a pop-up on-screen keyboard form that slides up from the bottom edge of the
' application's first open form and types into a hidden TextBox, whose text is copied to the Text
' of the focused InputBox's text control. The constructor captures the parent form and styles the
' keyboard. ShowDialog then calls Construct, which parks the form just below the parent and starts
' a thread running SlideIntoView, and then binds the target through SetControl. CloseIt detaches
' the focus handlers and starts SlideOutOfView on another thread; that method waits for the
' slide-in thread and finishes with CloseForm, which raises OnDialogClose. Worker threads reach
' the form only through the Safe* and CloseForm methods, which marshal onto the UI thread with
' Invoke, while m_iTop carries the animated position between the threads.
Namespace CustomControl
'''--------------------------------------------------------------------------------
''' <exclude />
''' <summary>
''' Keyboard form
''' </summary>
''' --------------------------------------------------------------------------------    
Public Class frmPopupKeyboardV2

    ''' <summary>
    ''' Form whose bottom edge the keyboard slides from and whose width it copies; the constructor
    ''' sets it to the first entry of Application.OpenForms.
    ''' </summary>
    Private m_objParent As Form
    Private m_bMultiLine As Boolean
    Private m_iDialogHeight As Integer = 0
    Private m_iDialogWidth As Integer = 0
    Private m_iDelaySpeed As Integer = 15       'Milliseconds between fade iterations
    Private m_Colour1 As Color
    Private m_Colour2 As Color
    Private m_objButtonThemeColour As Color
    Private m_lMaxLength As Long
    ''' <summary>
    ''' Control that receives TextBox1's text on every change; it stays Nothing when the bound
    ''' InputBox has no text control.
    ''' </summary>
    Private m_objTextControl As Control = Nothing
    Private m_objStartPointMouse As Point
    Private m_bMouseDown As Boolean = False
    Private m_szTitle As String = String.Empty
    Private m_objTitleRect As Rectangle = New Rectangle(5, 1, Width - 10, 40)
    Private m_PromptFont As Font = Nothing
    Private m_objButtonColorBrush As New SolidBrush(Color.White)
    Private m_objMyComputer As New Global.Microsoft.VisualBasic.Devices.Computer
    Private m_sfPrompt As StringFormat = New StringFormat
    ''' <summary>
    ''' InputBox given to the constructor; it is bound by ShowDialog, not by the constructor.
    ''' </summary>
    Private m_objControl As InputBox
    Private m_bPromptBrush As New SolidBrush(Color.White)
    Private m_iPromptFontSize As Integer = 14
    ''' <summary>
    ''' Messages offered by the user key's picker; AddMessage adds only non-empty strings.
    ''' </summary>
    Private m_arrMessages As New ArrayList
    ''' <summary>
    ''' Vertical position shared by the slide threads: they step it by 4 pixels, and SafeSlide
    ''' copies it to Top on the UI thread.
    ''' </summary>
    Private m_iTop As Integer
    ''' <summary>
    ''' Set by CloseIt; it stops the slide-in loop early and turns later CloseIt calls into no-ops.
    ''' </summary>
    Private m_bClosing As Boolean = False
    ''' <summary>
    ''' Slide-in thread, kept so SlideOutOfView can Join it and the two slides never move the form
    ''' at once.
    ''' </summary>
    Private m_tSlideIn As Threading.Thread = Nothing
    Private m_szMessagesText As String = "Message"
    Private WithEvents m_objHostingForm As Form

    Public Event OnDialogClose(ByVal sender As Object)

    Public Property MessagesText() As String
        Get
            Return m_szMessagesText
        End Get
        Set(ByVal Value As String)
            m_szMessagesText = Value
        End Set
    End Property

    ''' <summary>
    ''' Every accepted message relabels the user key with MessagesText plus "s", so the default
    ''' "Message" shows as "Messages".
    ''' </summary>
    Public Sub AddMessage(ByVal szMsg As String)
        If szMsg IsNot Nothing AndAlso szMsg.Length > 0 Then
            m_arrMessages.Add(szMsg)
            InputKeyboard1.UserKey1 = m_szMessagesText & "s"
        End If
    End Sub

    Public Property PromptFontSize() As Integer
        Get
            Return m_iPromptFontSize
        End Get
        Set(ByVal iVal As Integer)
            ' The font is rebuilt only when the size really changes, and the old font is disposed
            ' before it is replaced.
            If iVal <> m_iPromptFontSize Then
                m_iPromptFontSize = iVal
                If m_PromptFont IsNot Nothing Then
                    m_PromptFont.Dispose()
                    m_PromptFont = Nothing
                End If
                m_PromptFont = cFonts.GetFont(Me.Font.Name, m_iPromptFontSize, Me.Font.Style)
            End If
        End Set
    End Property

    '''--------------------------------------------------------------------------------
    ''' <summary>
    ''' Sets or returns the dialogs title
    ''' </summary>
    ''' --------------------------------------------------------------------------------    
    Public Property [Title]() As String
        Get
            If m_szTitle Is Nothing Then m_szTitle = String.Empty
            Return m_szTitle
        End Get
        Set(ByVal szValue As String)
            If szValue Is Nothing Then szValue = String.Empty

            ' Only a real change repaints, and only the title strip is invalidated.
            If m_szTitle <> szValue Then
                m_szTitle = szValue
                If m_szTitle IsNot Nothing Then
                    Dim iLen As Integer = m_szTitle.Length
                End If
                Invalidate(m_objTitleRect)
            End If
        End Set
    End Property

    Private Delegate Sub DelegateCloseForm(ByVal objResult As DialogResult)

    ''' <summary>
    ''' Called from a worker thread, it re-invokes itself on the UI thread; exceptions from Invoke
    ''' are swallowed, so a call made once the form can no longer be invoked does nothing.
    ''' </summary>
    Public Sub CloseForm(ByVal objResult As System.Windows.Forms.DialogResult)
        If InvokeRequired Then
            Dim d As New DelegateCloseForm(AddressOf CloseForm)
            Try
                Invoke(d, New Object() {objResult})
            Catch ex As Exception
            End Try
        Else
            DialogResult = objResult
            ' Handlers run after DialogResult is set, so they can read it from the sender.
            RaiseEvent OnDialogClose(Me)
        End If
    End Sub

    '''--------------------------------------------------------------------------------
    ''' <summary>
    ''' Draws Background and attributes
    ''' </summary>
    ''' <param name="g">Graphics object to draw on</param>
    ''' <param name="r">Area to draw on</param>
    ''' --------------------------------------------------------------------------------    
    Private Sub PaintIt(ByVal g As Graphics, ByVal r As Rectangle)

    End Sub

    ''' <summary>
    ''' Back buffer for OnPaint, sized to the client area; it is created lazily and dropped on
    ''' resize or by CleanMemory.
    ''' </summary>
    Private m_bmpOffscreen As Bitmap = Nothing


    '''--------------------------------------------------------------------------------
    ''' <summary>
    ''' Draws Background and attributes
    ''' </summary>
    ''' --------------------------------------------------------------------------------    
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim g As Graphics
        ' If creation fails, for example because the client area has zero width, the buffer stays
        ' Nothing, FromImage fails below, and the paint is skipped.
        If m_bmpOffscreen Is Nothing Then
            Try
                m_bmpOffscreen = New Bitmap(ClientSize.Width, ClientSize.Height)
            Catch exi As Exception
            End Try
        End If
        Try
            g = Graphics.FromImage(m_bmpOffscreen)
        Catch exGraphics As Exception
            g = Nothing
        End Try
        If g Is Nothing Then Exit Sub

        ' Background first, then content, then one blit of the whole buffer to the screen.
        ClearControlBackground(g, BackColor, Parent, Bounds)
        PaintIt(g, e.ClipRectangle)
        DrawImage(e.Graphics, m_bmpOffscreen)

        ' Only the Graphics is released each paint; the bitmap is kept for the next one.
        g.Dispose()
        g = Nothing

    End Sub


    '''--------------------------------------------------------------------------------
    ''' <summary>
    ''' Sets the value of the button tagged usekey1
    ''' </summary>
    ''' <param name="szTxt">Value to assign</param>
    ''' --------------------------------------------------------------------------------    
    Public Sub UserKey1(ByVal szTxt As String)
        InputKeyboard1.UserKey1 = szTxt
    End Sub

    Private Delegate Sub DelegateSetOpacity(ByVal dLevel As Double)

    '''--------------------------------------------------------------------------------
    ''' <summary>
    ''' Sets the opacity in a "thread safe" way
    ''' </summary>
    ''' <param name="dLevel">Opacity level</param>
    ''' --------------------------------------------------------------------------------    
    Private Sub SafeSetOpacity(ByVal dLevel As Double)

        ' From another thread this re-invokes itself; on the UI thread the level is clamped to
        ' 0..1, so 1.1 becomes 1 and -0.2 becomes 0.
        If InvokeRequired Then
            Dim d As New DelegateSetOpacity(AddressOf SafeSetOpacity)
            Try
                Invoke(d, New Object() {dLevel})
            Catch exInvoke As Exception
            End Try
        Else
            If dLevel < 0 Then dLevel = 0
            If dLevel > 1 Then dLevel = 1
            Try
                Opacity = dLevel
            Catch exOpacity As Exception
            End Try
            Try
                Update()
            Catch exUpdate As Exception
            End Try
        End If
    End Sub


    '''--------------------------------------------------------------------------------
    ''' <summary>
    ''' Fades a keyboard into view
    ''' </summary>
    ''' --------------------------------------------------------------------------------    
    Private Sub FadeIntoView()
        ' Steps opacity up by 0.1 every m_iDelaySpeed milliseconds. Adding 0.1 ten times gives
        ' slightly less than 1, so the loop may make an eleventh step, and the closing call makes
        ' sure the form ends fully opaque.
        Dim dLevel As Double = 0.0

        System.Threading.Thread.Sleep(100)
        Do While dLevel <= 1.0
            SafeSetOpacity(dLevel)
            System.Threading.Thread.Sleep(m_iDelaySpeed)
            dLevel += 0.1
        Loop
        SafeSetOpacity(1.0)
    End Sub

    Private Delegate Sub DelegateSafeInvalidate()

    '''--------------------------------------------------------------------------------
    ''' <summary>
    ''' Invalidates Window contents in a "thread safe" way
    ''' </summary>
    ''' --------------------------------------------------------------------------------    
    Public Sub SafeInvalidate()
        ' Invalidate marks the form dirty and Refresh repaints it at once, so the back buffer
        ' exists before the caller continues.
        If InvokeRequired Then
            Dim d As New DelegateSafeInvalidate(AddressOf SafeInvalidate)
            Try
                Invoke(d)
            Catch ex As Exception
            End Try
        Else
            Invalidate()
            Refresh()
        End If
    End Sub

    '''--------------------------------------------------------------------------------
    ''' <summary>
    ''' Slides a Window top to bottom out of view
    ''' </summary>
    ''' --------------------------------------------------------------------------------    
    Private Sub SlideOutOfView()
        ' Waits for any slide-in to end, then moves down 4 pixels per step with no pause until the
        ' top reaches the parent's bottom. For a parent with Top 0 and Height 768 and the form at
        ' 418, that takes 88 steps, then the dialog closes with OK.
        If m_tSlideIn IsNot Nothing Then m_tSlideIn.Join()
        Do While m_iTop < m_objParent.Top + m_objParent.Height
            SafeSlide()
            m_iTop += 4

        Loop
        Me.CloseForm(DialogResult.OK)
    End Sub

    '''--------------------------------------------------------------------------------
    ''' <summary>
    ''' Slides a Window bottom to top until complete
    ''' </summary>
    ''' --------------------------------------------------------------------------------    
    Private Sub SlideIntoView()
        ' Forces a first paint if the back buffer is missing, then moves up 4 pixels every 10 ms
        ' until the form's bottom meets the parent's bottom. From 768 with a target of 418, the
        ' last applied Top is 420 and m_iTop ends at 416; CloseIt later resets m_iTop from Top.
        If OffScreenBitMap Is Nothing Then
            SafeInvalidate()

        End If
        Do While Not m_bClosing AndAlso m_iTop > (m_objParent.Top + m_objParent.Height) - Height
            SafeSlide()
            System.Threading.Thread.Sleep(10)
            m_iTop -= 4
        Loop
    End Sub

    Private Delegate Sub DelegateSlide()

    '''--------------------------------------------------------------------------------
    ''' <summary>
    ''' Slides a Window in a "thread safe" manner
    ''' </summary>
    ''' --------------------------------------------------------------------------------    
    Private Sub SafeSlide()
        ' The value of m_iTop is read when the UI thread runs the call, not when the worker asked
        ' for it.
        If InvokeRequired Then
            Dim d As New DelegateSlide(AddressOf SafeSlide)

            Try
                Invoke(d)
            Catch exCannotInvoke As Exception
            End Try
        Else
            Try
                Top = m_iTop
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Overrides the screen-scaled size from the constructor with a fixed height of 350 and the
    ''' parent's width. For a parent at Left 100 and Width 1024, Left becomes 100 + 512 - 512 = 100,
    ''' and Top starts at the parent's bottom edge.
    ''' </summary>
    Private Sub Construct()
        StartPosition = FormStartPosition.Manual

        Dim iScreenHeight As Integer = Screen.PrimaryScreen.Bounds.Height
        Dim iScreenWidth As Integer = Screen.PrimaryScreen.Bounds.Width

        Dim objStartPoint As Point = New Point((iScreenWidth / 2) - (Width / 2), _
                                            (iScreenHeight / 2) - (Height / 2))

        ' 20-pixel margin, so the keyboard is 350 - 40 = 310 high and is centred at Top (350/2) -
        ' (310/2) = 20.
        Dim vbCrLfVal As Integer = 20

        Height = 350
        Width = m_objParent.Width
        Left = m_objParent.Left + (m_objParent.Width / 2) - (Width / 2)
        Top = m_objParent.Top + m_objParent.Height
        m_iTop = Top

        InputKeyboard1.KeyPadding = 4
        InputKeyboard1.ButtonTheme = fsButton.Themes.Windows8

        InputKeyboard1.Top = vbCrLfVal
        InputKeyboard1.Height = Height - (vbCrLfVal * 2)
        InputKeyboard1.Width = 750

        ' VB's / yields a Double, and assigning it to an Integer rounds to even. A form 1024 wide
        ' gives Left 137, and one 1025 wide gives 137.5, rounded to 138.
        InputKeyboard1.Left = (Width / 2) - (InputKeyboard1.Width / 2)
        InputKeyboard1.Top = (Height / 2) - (InputKeyboard1.Height / 2)

        ' m_bClosing is cleared before the thread starts so the slide-in loop is not stopped at
        ' once by an earlier close.
        If OffScreenBitMap Is Nothing Then Refresh()
        m_bClosing = False
        Dim t As New Threading.Thread(AddressOf SlideIntoView)
        m_tSlideIn = t
        t.Start()
    End Sub

    ''' <summary>
    ''' Shows the form modelessly, so the call returns at once and the end is signalled only through
    ''' OnDialogClose. Construct must run before Show so the form first appears below the parent;
    ''' SetControl runs after it because it focuses TextBox1 and sends keys.
    ''' </summary>
    Public Overloads Sub ShowDialog()
        Construct()
        MyBase.Show()
        SetControl(m_objControl)

        Application.DoEvents()
    End Sub

    Public Property HostingForm() As Form
        Get
            Return m_objHostingForm
        End Get
        Set(ByVal value As Form)
            m_objHostingForm = value
            ' Only direct children of the hosting form are scanned, so InputBoxes inside panels or
            ' other containers get no focus handler; the value must not be Nothing.
            For Each objControl As Control In m_objHostingForm.Controls
                If TypeOf (objControl) Is InputBox Then
                    Dim objInputBox As InputBox = objControl
                    AddHandler objInputBox.OnFocus, AddressOf Control_OnFocus
                    m_arrControlHandles.Add(objInputBox)
                End If

            Next
        End Set
    End Property


    ''' <summary>
    ''' InputBoxes whose OnFocus this form subscribed to, kept so CloseIt can unsubscribe them.
    ''' </summary>
    Private m_arrControlHandles As New ArrayList

    ''' <summary>
    ''' Focusing another InputBox while the keyboard is open retargets typing to it.
    ''' </summary>
    Private Sub Control_OnFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        SetControl(sender)
    End Sub

    Public Overloads Sub ShowDialog(ByVal owner As System.Windows.Forms.IWin32Window)
        Construct()
        MyBase.Show(owner)
        SetControl(m_objControl)
        Application.DoEvents()
    End Sub

    Private Delegate Sub DelegateSetSize(ByVal objSize As Size)

    ''' <summary>
    ''' Marshals a size change onto the UI thread in the same way as the other Safe* methods.
    ''' </summary>
    Private Sub SafeSetSize(ByVal objSize As Size)
        If InvokeRequired Then
            Dim d As New DelegateSetSize(AddressOf SafeSetSize)
            Try
                Invoke(d, New Object() {objSize})
            Catch ex As Exception
            End Try
        Else
            Try
                Size = objSize
            Catch ex As Exception
            End Try
            Threading.Thread.Sleep(0)
        End If
    End Sub

    ''' <summary>
    ''' Name of the InputBox bound last; SetControl skips rebinding when the name matches, so
    ''' InputBoxes with the same Name count as one target.
    ''' </summary>
    Private m_szLastID As String = String.Empty

    ''' <summary>
    ''' True while SetControl copies text into TextBox1, so TextBox1_TextChanged does not write that
    ''' text back to its own source.
    ''' </summary>
    Private m_bSettingControl As Boolean = False

    Private Sub SetControl(ByVal exControl As InputBox)
        If m_szLastID <> exControl.Name Then

            m_objTextControl = exControl.TextControl
            If m_objTextControl IsNot Nothing Then
                ' Multiline is read only from TextBox targets; other control types keep the
                ' previous value.
                If TypeOf (m_objTextControl) Is TextBox Then
                    Dim objTextbox As TextBox = m_objTextControl
                    m_bMultiLine = objTextbox.Multiline
                End If
                ' The flag and the copy are set under a lock on the form, so the write-back guard
                ' and the text change happen together.
                SyncLock Me
                    m_bSettingControl = True
                    TextBox1.Text = m_objTextControl.Text
                    ' TextBox1 must have focus for SendKeys to move its caret to the end of the
                    ' copied text; Select does the same where SendKeys does nothing (Mono).
                    TextBox1.Focus()
                    TextBox1.DeselectAll()
                    SendKeys.SendWait("{END}")
                    TextBox1.Select(TextBox1.TextLength, 0)
                    m_bSettingControl = False
                End SyncLock
            Else
                ' With no text control, m_objTextControl is Nothing, so clearing TextBox1 writes
                ' nothing back.
                TextBox1.Text = String.Empty
            End If
            m_szLastID = exControl.Name
        End If
    End Sub


    Public Enum enumLookAndFeel
        eStandard
        eVisaDialog
        eWindows10
    End Enum

    ''' <summary>
    ''' Needs at least one open form, because the first one becomes the parent. The size is scaled
    ''' from an 800 by 600 baseline: a 1600 by 1200 screen gives 1476 by 534, though Construct later
    ''' replaces it.
    ''' </summary>
    Public Sub New(ByVal exControl As InputBox,
                   ByVal objCol1 As Color,
                   ByVal objcol2 As Color,
                   ByVal ObjButtonCol As Color,
                   ByVal objTextColour As Color,
                   ByVal eTheme As fsButton.Themes,
                   ByVal bDisableBeep As Boolean,
                   ByVal lMaxLength As Long,
                   ByVal bSetCaps As Boolean,
                   ByVal szTitle As String,
                   ByVal objButtonTextColour As Color,
                   ByVal eLookFeel As enumLookAndFeel)

        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or _
                    ControlStyles.SupportsTransparentBackColor, True)

        InitializeComponent()

        Me.BackColor = Color.FromArgb(255, 0, 0, 0)
        InputKeyboard1.BackColor = Me.BackColor


        ' Item(0) is the first open form, normally the application's main form, whatever form the
        ' InputBox lives on.
        m_objParent = Application.OpenForms().Item((0))

        Me.Width = m_objParent.Width
        Me.Top = m_objParent.Top + m_objParent.Height
        m_lMaxLength = lMaxLength
        Me.Title = szTitle


        Me.m_Colour1 = objCol1
        Me.m_Colour2 = objcol2
        Me.m_objButtonThemeColour = ObjButtonCol
        Me.m_bPromptBrush.Color = objTextColour
        m_sfPrompt.LineAlignment = StringAlignment.Center
        m_sfPrompt.Alignment = StringAlignment.Near
        m_sfPrompt.Trimming = StringTrimming.EllipsisCharacter
        Me.m_PromptFont = cFonts.GetFont(Me.Font.Name, m_iPromptFontSize, Me.Font.Style)


        Me.m_objButtonColorBrush.Color = objButtonTextColour

        ' TextBox1 sits off-screen at -100,-100 and is the keyboard's FocusControl, so key presses
        ' land in it without showing it.
        TextBox1.Left = -100
        TextBox1.Top = -100
        InputKeyboard1.FocusControl = TextBox1
        ' Caps state starts from the physical keyboard; a True bSetCaps forces it on further down.
        InputKeyboard1.CapsLock = Control.IsKeyLocked(Keys.CapsLock)
        InputKeyboard1.ButtonColour = ObjButtonCol
        InputKeyboard1.ButtonTheme = eTheme
        InputKeyboard1.ForeColor = objButtonTextColour
        InputKeyboard1.BeepDisabled = bDisableBeep
        InputKeyboard1.MaxChars = Me.m_lMaxLength
        Me.InputKeyboard1.AddEuro()
        Dim dWide As Double = m_objMyComputer.Screen.Bounds.Width / 800
        Dim dHigh As Double = m_objMyComputer.Screen.Bounds.Height / 600
        Dim objSize As New Size(738 * dWide, 267 * dHigh)
        Me.Size = objSize

        m_objControl = exControl
        If bSetCaps = True Then Me.InputKeyboard1.CapsLock() = True


    End Sub

    '''--------------------------------------------------------------------------------
    ''' <summary>
    ''' Handles Userkey message button
    ''' </summary>
    ''' <param name="objMsg">Message Text</param>
    ''' --------------------------------------------------------------------------------    
    Private Sub ProcessUserMessage(ByVal objMsg As RoundedListview.RoundedListViewItem)
        ' Writing TextBox1 passes the chosen message to the target through TextBox1_TextChanged.
        TextBox1.Text = objMsg.Item(1, 1)
    End Sub

    Private Sub InputKeyboard1_OnButton(ByVal sender As Object, ByVal e As OnScreenKeyboard.OnButtonEventArgs) Handles InputKeyboard1.OnButton

        ' The user key opens the picker only when messages exist. Picking one puts it in the box
        ' and closes the keyboard; cancelling leaves it open.
        If m_arrMessages.Count > 0 Then
            If e.ButtonKey IsNot Nothing AndAlso e.ButtonKey.IsUserKey = True Then
                ' A new picker is built for each press, using this form's colours, and it is
                ' disposed once it closes.
                Dim objSelectItem As New frmSelectItem(InputKeyboard1.BeepDisabled, m_Colour1, m_Colour2, String.Empty, String.Empty)
                Dim objSelectedItem As RoundedListview.RoundedListViewItem = Nothing
                objSelectItem.AddCol(1, "XXXXXXXXXXXXXXXXXXXXXXXXXXXXX", m_szMessagesText)

                objSelectItem.Title = "Select " & m_szMessagesText
                For Each szMsg As String In m_arrMessages
                    Dim lstItem As New RoundedListview.RoundedListViewItem
                    lstItem.Item(1, 1) = szMsg
                    objSelectItem.AddItem(lstItem)
                Next
                ' Modal over this keyboard; any result other than OK leaves objSelectedItem as
                ' Nothing and the keyboard stays open.
                If objSelectItem.ShowDialog(Me) = DialogResult.OK Then
                    objSelectedItem = objSelectItem.SelectedItem
                End If
                objSelectItem.Dispose()
                objSelectItem = Nothing
                If objSelectedItem IsNot Nothing Then
                    ProcessUserMessage(objSelectedItem)
                    Me.CloseIt()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Repeated calls return at once. Focus handlers are removed first, so an InputBox gaining
    ''' focus during the slide-out cannot rebind the keyboard.
    ''' </summary>
    Public Sub CloseIt()
        If m_bClosing Then Return
        m_bClosing = True
        For Each objInputBox As InputBox In m_arrControlHandles
            RemoveHandler objInputBox.OnFocus, AddressOf Control_OnFocus
        Next
        m_arrControlHandles.Clear()
        ' Resynced from the real Top because the slide-in leaves m_iTop one step past the last
        ' applied position, and dragging moves Top without touching m_iTop.
        m_iTop = Top
        Dim t As New Threading.Thread(AddressOf SlideOutOfView)
        t.Start()
    End Sub

    ''' <summary>
    ''' Enter on the keyboard ends input and slides the form away.
    ''' </summary>
    Private Sub InputKeyboard1_OnButtonEnter(ByVal sender As Object, ByVal e As OnScreenKeyboard.OnButtonEventArgs) Handles InputKeyboard1.OnButtonEnter
        Me.CloseIt()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.CloseIt()
    End Sub

    Private Sub frmPopupKeyboard_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The title strip follows the form width, leaving 5 pixels on each side.
        m_objTitleRect.Width = Me.Width - 10
    End Sub

    ''' <summary>
    ''' Starts a drag: it records the press point, allows transparency and stops keyboard painting
    ''' until MouseUp.
    ''' </summary>
    Private Sub frmPopupKeyboard_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        SuspendLayout()
        AllowTransparency = True
        m_objStartPointMouse = e.Location
        m_bMouseDown = True
        InputKeyboard1.SuspendPaint = True
    End Sub

    Private Sub frmPopupKeyboard_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If m_bMouseDown Then
            ' e.Location is relative to the form, so each move shifts the form by its offset from
            ' the press point. Pressing at (50,10) and moving to (53,12) moves the form 3 right
            ' and 2 down, which puts the cursor back at (50,10) in client terms.
            Dim iDiffX As Integer = e.Location.X - m_objStartPointMouse.X
            Dim iDiffY As Integer = e.Location.Y - m_objStartPointMouse.Y

            Left += iDiffX
            Top += iDiffY
        End If

    End Sub

    ''' <summary>
    ''' Ends the drag and undoes each change MouseDown made.
    ''' </summary>
    Private Sub frmPopupKeyboard_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        ResumeLayout()
        AllowTransparency = False

        m_bMouseDown = False
        InputKeyboard1.SuspendPaint = False

    End Sub

    ''' <summary>
    ''' Releases the back buffer; the next OnPaint creates a new one.
    ''' </summary>
    Public Sub CleanMemory()
        If m_bmpOffscreen IsNot Nothing Then
            Try
                m_bmpOffscreen.Dispose()
            Catch ex As Exception
            End Try
            m_bmpOffscreen = Nothing
        End If
    End Sub
    Public ReadOnly Property OffScreenBitMap() As Bitmap

        Get
            Return m_bmpOffscreen
        End Get
    End Property

    Private Sub frmPopupKeyboard_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Drops the buffer only when the size has changed, so the next OnPaint creates one at the
        ' new size.
        If m_bmpOffscreen IsNot Nothing AndAlso m_bmpOffscreen.Size <> Me.Size Then
            Try
                m_bmpOffscreen.Dispose()
                m_bmpOffscreen = Nothing
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Each edit, whether typed or a picked message, is copied straight into the bound control,
    ''' except while SetControl is loading text.
    ''' </summary>
    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged
        If Not m_bSettingControl AndAlso m_objTextControl IsNot Nothing Then
            m_objTextControl.Text = TextBox1.Text
        End If
    End Sub

End Class
End Namespace
