' A modal on-screen keyboard dialog that edits a copy of a TextBox's text in txtEdit and writes it
' back to that TextBox only when the user confirms. The constructor passes colours, themes, beep
' and length settings into InputKeyboard1, KeybArrowsPad and the two buttons, then scales the
' dialog to the screen. The ShowDialog overloads open the form with a chosen entrance effect. Each
' effect runs its loop on a worker thread, and the Safe* methods marshal every step back to the UI
' thread with Invoke. Painting draws into a cached offscreen bitmap, which Resize and CleanMemory
' discard. OK, Enter and picking a stored message copy the text back and close with OK, while Exit
' closes with Cancel.
Imports System.ComponentModel

Namespace CustomControl
Public Class frmPopupKeyboard
	''' <summary>
	''' The caller's control, whose text is copied into txtEdit on construction and written back on
	''' confirmation. When it is Nothing, nothing is written back anywhere.
	''' </summary>
	Private m_Control As Control
	Private m_bMultiLine As Boolean
    ''' <summary>
    ''' The full size saved by ShowDialog before the form is shrunk to zero for eOpenFromCentre.
    ''' OpenFromCentre grows the form back towards these values.
    ''' </summary>
    Private m_iDialogHeight As Integer = 0
    Private m_iDialogWidth As Integer = 0
    ''' <summary>
    ''' The pause after each 0.1 opacity step in FadeIntoView. Adding 0.1 eleven times gives levels
    ''' 0 through about 1, so with 15 ms the fade takes about 165 ms after the initial 100 ms wait.
    ''' </summary>
    Private m_iDelaySpeed As Integer = 15 ' milliseconds
    ''' <summary>
    ''' m_Colour1 goes to DrawBase and, with m_Colour2, to the message picker.
    ''' m_objButtonThemeColour goes to DrawBase and to the keyboard buttons.
    ''' </summary>
    Private m_Colour1 As Color
    Private m_Colour2 As Color
    Private m_objButtonThemeColour As Color
    ''' <summary>
    ''' Only eWindows10 is tested anywhere. Any other value, eVisaDialog included, takes the same
    ''' paths as eStandard.
    ''' </summary>
    Public Enum enumLookAndFeel
        eStandard = 0
        eVisaDialog = 1
        eWindows10 = 2
    End Enum
    Private m_eLookFeel As enumLookAndFeel = enumLookAndFeel.eStandard
    ''' <summary>
    ''' Passed to InputKeyboard1.MaxChars in the constructor.
    ''' </summary>
    Private m_lMaxLength As Long
    Private m_objBaseDraw As New cBaseDraw
    ''' <summary>
    ''' Drag state. The grab point is stored in client coordinates, and the flag is set only between
    ''' MouseDown and MouseUp.
    ''' </summary>
    Private m_objStartPointMouse As Point
    Private m_bMouseDown As Boolean = False
    Private m_szTitle As String = String.Empty
    ''' <summary>
    ''' The width here comes from the form's width before the constructor sizes it. Load and Resize
    ''' therefore recompute it as Width - 10.
    ''' </summary>
    Private m_objTitleRect As Rectangle = New Rectangle(5, 1, Me.Width - 10, 40)
    ''' <summary>
    ''' The title font. It is built in the constructor and rebuilt, with the old one disposed,
    ''' whenever PromptFontSize changes.
    ''' </summary>
    Private m_PromptFont As Font = Nothing
    ''' <summary>
    ''' Used for the title text under the eWindows10 theme. Its colour is set to the button text
    ''' colour.
    ''' </summary>
    Private m_objButtonColorBrush As SolidBrush = New SolidBrush(Color.White)
    Private m_objMyComputer As New Microsoft.VisualBasic.Devices.Computer
    ''' <summary>
    ''' The constructor sets this to centre the title vertically, start it at the left, and trim an
    ''' overflow with an ellipsis.
    ''' </summary>
    Private m_sfPrompt As New StringFormat
    ''' <summary>
    ''' Used for the title text under every theme other than eWindows10. Its colour is the
    ''' constructor's text colour.
    ''' </summary>
    Private m_bPromptBrush As New SolidBrush(Color.White)
    Private m_iPromptFontSize As Integer = 14
    ''' <summary>
    ''' Selects the entrance effect. It is ignored when the look and feel is eWindows10.
    ''' </summary>
    Public Enum eSlideMode As Byte
        eNormal = 0
        eFadeInOut = 1
        eSlideLeftToMiddle = 2
        eOpenFromCentre = 3
        eOpenFromBottom = 4
    End Enum
    ''' <summary>
    ''' Canned phrases offered when the keyboard's user key is pressed. While this list is empty,
    ''' the user key does nothing here.
    ''' </summary>
    Private m_arrMessages As New ArrayList
    ''' <summary>
    ''' The current top edge during the eOpenFromBottom slide. ShowDialog sets it to the screen
    ''' height, and SlideIntoView lowers it by 4 per step.
    ''' </summary>
    Private m_iTop As Integer
    Private m_eSlideMode As eSlideMode
    ''' <summary>
    ''' Used as the picker's column header, as the base of its "Select ..." title, and with "s"
    ''' appended as the user key caption.
    ''' </summary>
    Private m_szMessagesText As String = "Message"
    Public Property SlideMode() As eSlideMode
        Get
            Return m_eSlideMode
        End Get
        Set(ByVal value As eSlideMode)
            m_eSlideMode = value
        End Set
    End Property

    Public Property MessagesText() As String
        Get
            Return m_szMessagesText
        End Get
        Set(szText As String)
            m_szMessagesText = szText
        End Set
    End Property

    ''' <summary>
    ''' Nothing or empty text is ignored, but duplicates are kept. Each accepted message relabels
    ''' the user key, so the default "Message" becomes "Messages".
    ''' </summary>
    Public Sub AddMessage(ByVal szMsg As String)
        If szMsg IsNot Nothing AndAlso szMsg.Length > 0 Then
            m_arrMessages.Add(szMsg)
            InputKeyboard1.UserKey1 = m_szMessagesText + "s"
        End If
    End Sub
    ''' <summary>
    ''' The font is rebuilt only when the size actually changes. It keeps the form font's name and
    ''' style.
    ''' </summary>
    Public Property PromptFontSize() As Integer
        Get
            Return (m_iPromptFontSize)
        End Get
        Set(ByVal value As Integer)
            If value <> m_iPromptFontSize Then
                m_iPromptFontSize = value
                If m_PromptFont IsNot Nothing Then
                    m_PromptFont.Dispose()
                    m_PromptFont = Nothing
                End If
                m_PromptFont = cFonts.GetFont(Me.Font.Name, m_iPromptFontSize, Me.Font.Style)
            End If
        End Set
    End Property
    '/ The form may also be given a title using the Title property, this will be displayed centrally within
    '/ the dialog if defined, in the same font as the button text
    '/ Should be set directly after instantiation else the title location will not work correctly !
    Public Property Title() As String
        Get
            If m_szTitle Is Nothing Then m_szTitle = String.Empty
            Return m_szTitle
        End Get
        Set(szText As String)
            ' Nothing is stored as an empty string, so the getter and PaintIt never see Nothing.
            If szText Is Nothing Then szText = String.Empty
            If (m_szTitle <> szText) Then
                m_szTitle = szText
                ' A non-empty title moves txtEdit 2 px below the title rectangle and the keyboard
                ' 2 px below txtEdit, then fills the rest of the height less 6 px. With the
                ' initial rectangle (top 1, height 40), txtEdit.Top becomes 43. Clearing the title
                ' later does not move the controls back.
                If m_szTitle IsNot Nothing AndAlso m_szTitle.Length > 0 Then
                    txtEdit.Top = m_objTitleRect.Top + m_objTitleRect.Height + 2
                    InputKeyboard1.Top = txtEdit.Top + txtEdit.Height + 2
                    InputKeyboard1.Height = Height - (InputKeyboard1.Top + 6)
                End If
                ' Repaints only the title strip.
                Invalidate(m_objTitleRect)
            End If
        End Set
    End Property

    Private Delegate Sub DelegateCloseForm(ByVal objResult As DialogResult)
    ''' <summary>
    ''' Setting DialogResult on a modal form closes it. Calls from another thread are re-run on the
    ''' UI thread, and a failure there is swallowed.
    ''' </summary>
    Public Sub CloseForm(ByVal objResult As DialogResult)
        If InvokeRequired Then
            ' turn the method into a task to be performed by 
            ' the main UI thread
            Dim d As New DelegateCloseForm(AddressOf CloseForm)
            Try
                Me.Invoke(d, New Object() {objResult})
            Catch ex As Exception

            End Try
        Else
            Me.DialogResult = objResult
        End If
    End Sub
    ''' <summary>
    ''' Left empty because OnPaint covers the whole client area from the offscreen bitmap. The
    ''' default background erase would otherwise paint first.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(e As System.Windows.Forms.PaintEventArgs)
        ' nothing required here !
    End Sub
    ''' <summary>
    ''' Reports eNormal if m_objBaseDraw is Nothing, and then the setter does nothing.
    ''' </summary>
    Public Property FormTheme() As cBaseDraw.eTheme
        Get
            If (m_objBaseDraw IsNot Nothing) Then
                Return (m_objBaseDraw.Theme)
            End If
            Return (cBaseDraw.eTheme.eNormal)
        End Get
        Set(eTheme As cBaseDraw.eTheme)
            If (m_objBaseDraw IsNot Nothing) Then
                m_objBaseDraw.Theme = eTheme
            End If
        End Set
    End Property
    ''' <summary>
    ''' The base is drawn over the full client rectangle on every pass. The title is drawn only when
    ''' the clip rectangle r touches the title strip.
    ''' </summary>
    Private Sub PaintIt(ByVal g As Graphics, ByVal r As Rectangle)
        m_objBaseDraw.DrawBase(Me, g, Me.ClientRectangle, 5, m_Colour1, True, m_objButtonThemeColour)
        If (r.IntersectsWith(m_objTitleRect)) Then
            ' Returns after the base has been drawn, so a form without a title still gets its
            ' background.
            If Title Is Nothing OrElse Title.Length <= 0 Then Exit Sub
            If FormTheme = cBaseDraw.eTheme.eWindows10 Then
                If m_objButtonColorBrush IsNot Nothing Then
                    Try
                        g.DrawString(Title, m_PromptFont, m_objButtonColorBrush, m_objTitleRect, m_sfPrompt)
                    Catch ex As Exception
                    End Try
                End If
            Else
                If m_PromptFont IsNot Nothing Then
                    Try
                        g.DrawString(Title, m_PromptFont, m_bPromptBrush, m_objTitleRect, m_sfPrompt)
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If
    End Sub
    Private m_bmpOffscreen As Bitmap = Nothing
    ''' <summary>
    ''' The bitmap is created lazily at client size and reused across paints until Resize or
    ''' CleanMemory disposes it. If creating it fails, Graphics.FromImage fails too and this paint
    ''' pass is skipped.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        ' Ok, scrub all of the garbage on our screen
        Dim g As Graphics
        If (m_bmpOffscreen Is Nothing) Then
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
        If g Is Nothing Then Exit Sub
        ' The order matters: prepare the bitmap, paint the base and title onto it, then copy the
        ' finished image to the screen in one step.
        ClearControlBackground(g, Me.BackColor, Me.Parent, Me.Bounds)
        PaintIt(g, e.ClipRectangle)
        DrawImage(e.Graphics, m_bmpOffscreen)
        ' Only the Graphics object is released here; the bitmap stays cached for the next paint.
        g.Dispose()
        g = Nothing
    End Sub

    ''' <summary>
    ''' Sets the user key caption directly. A later AddMessage overwrites it with MessagesText plus
    ''' "s".
    ''' </summary>
    Public Sub UserKey1(szTxt As String)
        InputKeyboard1.UserKey1 = szTxt
    End Sub
    Private Delegate Sub DelegateSetOpacity(dLevel As Double)
    ''' <summary>
    ''' Runs on the UI thread whether it is called from there or from the fade worker. Levels are
    ''' clamped to 0..1, so a level of 1.0999 becomes 1.
    ''' </summary>
    Private Sub SafeSetOpacity(dLevel As Double)
        If InvokeRequired Then
            ' turn the method into a task to be performed by 
            ' the main UI thread
            Dim d As New DelegateSetOpacity(AddressOf SafeSetOpacity)
            Try
                Me.Invoke(d, New Object() {dLevel})
            Catch ex As Exception

            End Try
        Else
            ' Ensure we have a valid opacity level value'
            If (dLevel < 0) Then dLevel = 0
            If (dLevel > 1) Then dLevel = 1

            ' The form is nicely visible and so we can make it
            ' visible without worrying about flicker
            Try
                Me.Opacity = dLevel
            Catch ex As Exception

            End Try
            Try
                ' Forces an immediate repaint so each fade step shows while the worker thread
                ' sleeps.
                Me.Update()
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs on a worker thread started just before ShowDialog. It waits 100 ms while the UI thread
    ''' enters the modal loop, then steps opacity from 0 in increments of 0.1.
    ''' </summary>
    Private Sub FadeIntoView()
        Dim dLevel As Double = 0
        Threading.Thread.Sleep(100)
        While dLevel <= 1
            SafeSetOpacity(dLevel)
            dLevel += 0.1
            Threading.Thread.Sleep(m_iDelaySpeed)
        End While
        ' Repeated additions of 0.1 do not land exactly on 1, so the final call pins the form to
        ' full opacity.
        SafeSetOpacity(1)
    End Sub
    Private Delegate Sub DelegateSafeInvalidate()
    ''' <summary>
    ''' Refresh paints synchronously, so the offscreen bitmap exists when this returns on the UI
    ''' thread.
    ''' </summary>
    Public Sub SafeInvalidate()
        If InvokeRequired Then
            ' turn the method into a task to be performed by 
            ' the main UI thread
            Dim d As New DelegateSafeInvalidate(AddressOf SafeInvalidate)
            Try
                Me.Invoke(d)
            Catch ex As Exception

            End Try
        Else
            Invalidate()
            Me.Refresh()
        End If
    End Sub
    ''' <summary>
    ''' Runs on a worker thread, and SafeSlide applies each step on the UI thread. The target is the
    ''' primary screen's centre, so a 600-pixel-wide form on a 1920-pixel screen starts at Left -600
    ''' and stops at 660 after 315 steps of 4.
    ''' </summary>
    Private Sub SlideIntoView()
        Dim iHeight As Integer = Screen.PrimaryScreen.Bounds.Height
        Dim iWidth As Integer = Screen.PrimaryScreen.Bounds.Width
        Dim iPos As New Point(iWidth / 2 - Me.Width / 2, (iHeight / 2 - Me.Height / 2))
        Select Case m_eSlideMode
            Case eSlideMode.eSlideLeftToMiddle
                While (Me.Left < iPos.X)
                    SafeSlide()
                End While
            ' Top moves upward until the form's bottom edge reaches the screen bottom. On a
            ' 1080-pixel screen with a 600-pixel form, the loop runs while m_iTop > 480 and
            ' applies tops 1080, 1076, ... 484.
            Case eSlideMode.eOpenFromBottom
                ' Forces one paint so the offscreen bitmap exists before the form starts moving.
                If OffScreenBitMap Is Nothing Then SafeInvalidate()
                While m_iTop > (iHeight - Me.Height)
                    SafeSlide()
                    m_iTop -= 4
                End While
            Case Else

        End Select
    End Sub
    Private Delegate Sub DelegateSlide()
    ''' <summary>
    ''' Moves the form one step per call. Left-to-middle adds 4 to Left, and open-from-bottom copies
    ''' m_iTop into Top. Sleep(0) then yields the rest of the time slice.
    ''' </summary>
    Private Sub SafeSlide()
        If InvokeRequired Then
            ' turn the method into a task to be performed by 
            ' the main UI thread
            Dim d As New DelegateSlide(AddressOf SafeSlide)
            Try
                Me.Invoke(d)
            Catch ex As Exception

            End Try
        Else
            Select Case m_eSlideMode
                Case eSlideMode.eSlideLeftToMiddle
                    Try
                        Me.Left += 4
                    Catch ex As Exception

                    End Try
                Case eSlideMode.eOpenFromBottom
                    Try
                        Me.Top = m_iTop
                    Catch ex As Exception

                    End Try
                Case Else

            End Select
            Threading.Thread.Sleep(0)
        End If
    End Sub
    ''' <summary>
    ''' Shadows only applies when the call goes through a frmPopupKeyboard reference; a call through
    ''' a Form variable runs the base ShowDialog with no effect. Nothing is returned, so callers
    ''' read DialogResult afterwards.
    ''' </summary>
    Public Shadows Sub ShowDialog()
        Select Case m_eLookFeel
            ' Windows 10 styling ignores the slide mode and always opens centred.
            Case enumLookAndFeel.eWindows10
                BackColor = Color.Transparent
                StartPosition = FormStartPosition.CenterScreen
                MyBase.ShowDialog()
                Application.DoEvents()
            Case Else
                Select Case m_eSlideMode
                    Case eSlideMode.eNormal
                        StartPosition = FormStartPosition.CenterScreen
                        MyBase.ShowDialog()
                        Application.DoEvents()
                    Case eSlideMode.eFadeInOut
                        StartPosition = FormStartPosition.CenterParent
                        ' Opacity is 0 before the form appears, so the first frame is invisible
                        ' until the fade thread raises it.
                        SafeSetOpacity(0)
                        Dim thrFade As New Threading.Thread(AddressOf FadeIntoView)
                        thrFade.Start()
                        MyBase.ShowDialog()
                        Application.DoEvents()
                    Case eSlideMode.eOpenFromBottom
                        ' Positioned by hand, horizontally centred and just below the primary
                        ' screen's bottom edge, ready for SlideIntoView to raise it.
                        StartPosition = FormStartPosition.Manual
                        Dim iHeight As Integer = Screen.PrimaryScreen.Bounds.Height
                        Dim iWidth As Integer = Screen.PrimaryScreen.Bounds.Width
                        Dim iPos As New Point(iWidth / 2 - Me.Width / 2, (iHeight / 2 - Me.Height / 2))
                        Left = iWidth / 2 - Me.Width / 2
                        Top = iHeight
                        m_iTop = iHeight
                        ' Paints once if no offscreen bitmap exists yet, so the first sliding
                        ' frames have an image.
                        If OffScreenBitMap Is Nothing Then
                            Refresh()
                        End If
                        Dim thrSlide As New Threading.Thread(AddressOf SlideIntoView)
                        thrSlide.Start()
                        MyBase.ShowDialog()
                        Application.DoEvents()
                    Case eSlideMode.eSlideLeftToMiddle
                        StartPosition = FormStartPosition.Manual
                        Dim iHeight As Integer = Screen.PrimaryScreen.Bounds.Height
                        Dim iWidth As Integer = Screen.PrimaryScreen.Bounds.Width
                        Dim iPos As New Point(iWidth / 2 - Me.Width / 2, (iHeight / 2 - Me.Height / 2))
                        ' Starts fully off the left edge at the vertical centre; SlideIntoView
                        ' moves it right.
                        Left = 0 - Me.Width
                        Top = iPos.Y
                        Dim thrSlide As New Threading.Thread(AddressOf SlideIntoView)
                        thrSlide.Start()
                        MyBase.ShowDialog()
                        Application.DoEvents()
                    Case eSlideMode.eOpenFromCentre
                        StartPosition = FormStartPosition.CenterParent
                        ' Saves the real size and collapses the form to zero, so OpenFromCentre
                        ' can grow it from nothing.
                        m_iDialogHeight = Me.Height
                        m_iDialogWidth = Me.Width
                        Me.Height = 0
                        Me.Width = 0

                        Dim thrStapOpen As New Threading.Thread(AddressOf OpenFromCentre)
                        thrStapOpen.Start()
                        MyBase.ShowDialog()
                        Application.DoEvents()
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' Same choice of effects as the parameterless overload, but with an owner window. Here
    ''' eWindows10 also sets FormTheme. In the eWindows10 and eNormal branches, exceptions from the
    ''' base ShowDialog are swallowed.
    ''' </summary>
    Public Shadows Sub ShowDialog(ByVal owner As IWin32Window)
        Select Case m_eLookFeel
            Case enumLookAndFeel.eWindows10
                FormTheme = cBaseDraw.eTheme.eWindows10
                StartPosition = FormStartPosition.CenterParent
                Try
                    MyBase.ShowDialog(owner)
                Catch ex As Exception

                End Try
                Application.DoEvents()
            Case Else
                Select Case m_eSlideMode
                    Case eSlideMode.eNormal
                        ' With an owner, the dialog centres on it; without one, it centres on the
                        ' screen.
                        If owner IsNot Nothing Then
                            StartPosition = FormStartPosition.CenterParent
                        Else
                            StartPosition = FormStartPosition.CenterScreen
                        End If
                        Try
                            MyBase.ShowDialog(owner)
                        Catch ex As Exception
                        End Try
                        Application.DoEvents()
                    Case eSlideMode.eFadeInOut
                        StartPosition = FormStartPosition.CenterParent
                        SafeSetOpacity(0)
                        Dim thrFade As New Threading.Thread(AddressOf FadeIntoView)
                        thrFade.Start()
                        MyBase.ShowDialog(owner)
                        Application.DoEvents()
                    Case eSlideMode.eOpenFromBottom
                        StartPosition = FormStartPosition.Manual
                        Dim iHeight As Integer = Screen.PrimaryScreen.Bounds.Height
                        Dim iWidth As Integer = Screen.PrimaryScreen.Bounds.Width
                        Left = iWidth / 2 - Me.Width / 2
                        Top = iHeight
                        m_iTop = iHeight
                        If OffScreenBitMap Is Nothing Then
                            Refresh()
                        End If
                        Dim thrSlide As New Threading.Thread(AddressOf SlideIntoView)
                        thrSlide.Start()
                        MyBase.ShowDialog(owner)
                        Application.DoEvents()
                    Case eSlideMode.eSlideLeftToMiddle
                        StartPosition = FormStartPosition.Manual
                        Dim iHeight As Integer = Screen.PrimaryScreen.Bounds.Height
                        Dim iWidth As Integer = Screen.PrimaryScreen.Bounds.Width
                        Dim iPos As New Point(iWidth / 2 - Me.Width / 2, (iHeight / 2 - Me.Height / 2))
                        Left = 0 - Me.Width
                        Top = iPos.Y
                        Dim thrSlide As New Threading.Thread(AddressOf SlideIntoView)
                        thrSlide.Start()
                        MyBase.ShowDialog(owner)
                        Application.DoEvents()
                    Case eSlideMode.eOpenFromCentre
                        StartPosition = FormStartPosition.CenterParent
                        m_iDialogHeight = Me.Height
                        m_iDialogWidth = Me.Width
                        Me.Height = 0
                        Me.Width = 0

                        Dim thrStapOpen As New Threading.Thread(AddressOf OpenFromCentre)
                        thrStapOpen.Start()
                        MyBase.ShowDialog(owner)
                        Application.DoEvents()
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' Grows width and height by 1 px per step, each step marshalled to the UI thread. At the
    ''' unscaled 738x267, height stops after 267 steps and width carries on alone to 738. If the
    ''' saved sizes are 0, the loop does not run.
    ''' </summary>
    Private Sub OpenFromCentre()
        Dim szSize As New Size(0, 0)
        While (szSize.Width < m_iDialogWidth) Or (szSize.Height < m_iDialogHeight)
            If (szSize.Width < m_iDialogWidth) Then szSize.Width += 1
            If (szSize.Height < m_iDialogHeight) Then szSize.Height += 1
            SafeSetSize(szSize)
        End While
    End Sub

    Private Delegate Sub DelegateSetSize(objSize As Size)
    ''' <summary>
    ''' Setting Size raises Resize, which disposes the offscreen bitmap whenever the size differs.
    ''' Each growth step therefore leads to a fresh bitmap on the next paint.
    ''' </summary>
    Private Sub SafeSetSize(objSize As Size)
        If InvokeRequired Then
            ' turn the method into a task to be performed by 
            ' the main UI thread
            Dim d As New DelegateSetSize(AddressOf SafeSetSize)
            Try
                Me.Invoke(d, New Object() {objSize})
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
    ''' The paint styles are set before InitializeComponent builds the child controls. Every later
    ''' step relies on those controls existing.
    ''' </summary>
    Public Sub New(ByVal exControl As TextBox, ByVal objCol1 As Color, ByVal objcol2 As Color, ByVal ObjButtonCol As Color, ByVal objTextColour As Color, ByVal eTheme As fsButton.Themes, ByVal bDisableBeep As Boolean, ByVal lMaxLength As Long, ByVal bSetCaps As Boolean, szTitle As String, ByVal objButtonTextColour As Color, ByVal eLookFeel As enumLookAndFeel)
        ' This call is required by the Windows Form Designer.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.SupportsTransparentBackColor, True)
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        BackColor = Color.Transparent
        m_eLookFeel = eLookFeel
        If (m_eLookFeel = enumLookAndFeel.eWindows10) Then
            m_objBaseDraw.Theme = cBaseDraw.eTheme.eWindows10
        End If
        m_lMaxLength = lMaxLength
        ' Runs after InitializeComponent because the Title setter moves txtEdit and
        ' InputKeyboard1. The layout it computes uses the form's designer height, since the
        ' screen-based size is applied later.
        Title = szTitle
        m_Control = exControl
        ' With no control, assigning Text goes through the overridden Text property and clears
        ' txtEdit, not the window caption.
        If m_Control IsNot Nothing Then
            If TypeOf m_Control Is TextBox Then
                Dim objText As TextBox = CType(m_Control, TextBox)
                m_bMultiLine = objText.Multiline
            End If
            txtEdit.Text = m_Control.Text
        Else
            Text = String.Empty
        End If
        m_Colour1 = objCol1
        m_Colour2 = objcol2
        m_objButtonThemeColour = ObjButtonCol
        m_bPromptBrush.Color = objTextColour

        m_sfPrompt.LineAlignment = StringAlignment.Center
        m_sfPrompt.Alignment = StringAlignment.Near
        m_sfPrompt.Trimming = StringTrimming.EllipsisCharacter
        m_PromptFont = cFonts.GetFont(Me.Font.Name, m_iPromptFontSize, Me.Font.Style)
        m_objButtonColorBrush.Color = objButtonTextColour
        ' Caps Lock starts from the real key state. bSetCaps can only force it on, never off.
        InputKeyboard1.CapsLock = IsKeyLocked(Keys.CapsLock)
        InputKeyboard1.ButtonColour = ObjButtonCol
        InputKeyboard1.ButtonTheme = eTheme
        InputKeyboard1.ForeColor = objButtonTextColour
        InputKeyboard1.BeepDisabled = bDisableBeep
        InputKeyboard1.MaxChars = m_lMaxLength
        InputKeyboard1.AddEuro()
        btnExit.BeepDisabled = bDisableBeep
        btnOK.BeepDisabled = bDisableBeep
        btnExit.ButtonTheme = eTheme
        btnOK.ButtonTheme = eTheme
        KeybArrowsPad.ButtonColour = ObjButtonCol
        KeybArrowsPad.ButtonTheme = eTheme
        KeybArrowsPad.ForeColor = objButtonTextColour
        KeybArrowsPad.BeepDisabled = bDisableBeep
        ' Both keyboard pads are given txtEdit as their FocusControl.
        InputKeyboard1.FocusControl = txtEdit
        KeybArrowsPad.FocusControl = txtEdit

        ' Set the size of the dialog
        Dim dXFactor As Double = m_objMyComputer.Screen.Bounds.Width / 800
        Dim dYFactor As Double = m_objMyComputer.Screen.Bounds.Height / 600
        Dim szSize As New Size(738 * dXFactor, 267 * dYFactor)
        Size = szSize


        ' Now the form should position itself
        StartPosition = FormStartPosition.CenterScreen

        If bSetCaps Then InputKeyboard1.CapsLock = True
    End Sub

    ''' <summary>
    ''' Text reads and writes the edit box, not the window caption. It returns an empty string until
    ''' InitializeComponent has created txtEdit.
    ''' </summary>
    Public Overrides Property Text As String
        Get
            If txtEdit IsNot Nothing Then
                Return (txtEdit.Text)
            End If
            Return ("")
        End Get
        Set(szText As String)
            txtEdit.Text = szText
        End Set
    End Property

    ''' <summary>
    ''' Runs on every keyboard button, but only a user key with stored messages opens the picker.
    ''' </summary>
    Private Sub InputKeyboard1_OnButton(sender As Object, e As OnScreenKeyboard.OnButtonEventArgs) Handles InputKeyboard1.OnButton
        ' Now we can check to see if this is the wrong key to call the UserKey etc etc.
        If m_arrMessages.Count <= 0 OrElse e.ButtonKey Is Nothing OrElse Not e.ButtonKey.IsUserKey Then Exit Sub
        ' Now we can show the list of phrase options here
        Dim frmMessageSelect As New frmSelectItem(InputKeyboard1.BeepDisabled, m_Colour1, m_Colour2, String.Empty, String.Empty)
        Dim objItem As RoundedListview.RoundedListViewItem = Nothing
        frmMessageSelect.AddCol(1, "XXXXXXXXXXXXXXXXXXXXXXXXXXXXX", m_szMessagesText)
        frmMessageSelect.Title = "Select " + m_szMessagesText
        ' Each stored message becomes one row, held in cell (1, 1).
        For Each objMessage As String In m_arrMessages
            Dim objItem1 As New RoundedListview.RoundedListViewItem
            objItem1.Item(1, 1) = objMessage
            frmMessageSelect.AddItem(objItem1)
        Next
        ' Starts as Cancel, so objItem stays Nothing unless the picker returns OK.
        Dim result As Windows.Forms.DialogResult = DialogResult.Cancel
        result = frmMessageSelect.ShowDialog(Me)
        If result = Windows.Forms.DialogResult.OK Then
            objItem = frmMessageSelect.SelectedItem
        End If

        frmMessageSelect.Dispose()
        frmMessageSelect = Nothing
        ' Choosing a message replaces the whole edit text, copies it back as OK does and closes
        ' the dialog with OK; cancelling the picker leaves the text as it was.
        If objItem IsNot Nothing Then
            txtEdit.Text = objItem.Item(1, 1)
            If m_Control IsNot Nothing Then m_Control.Text = txtEdit.Text
            CloseForm(Windows.Forms.DialogResult.OK)
        End If
    End Sub
    ''' <summary>
    ''' Enter on the keyboard behaves exactly like the OK button.
    ''' </summary>
    Private Sub InputKeyboard1_OnButtonEnter(ByVal sender As Object, ByVal e As OnScreenKeyboard.OnButtonEventArgs) Handles InputKeyboard1.OnButtonEnter
        If m_Control IsNot Nothing Then
            ' Only OK, Enter and a picked message copy the edited text back; Cancel leaves the
            ' caller's control untouched.
            m_Control.Text = txtEdit.Text
        End If
        CloseForm(DialogResult.OK)
    End Sub
    ''' <summary>
    ''' Copies the edit text back, then closes with OK.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        If m_Control IsNot Nothing Then
            m_Control.Text = txtEdit.Text
        End If
        CloseForm(DialogResult.OK)
    End Sub

    ''' <summary>
    ''' Closes with Cancel without touching the caller's control, so any edits are discarded.
    ''' </summary>
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        CloseForm(DialogResult.Cancel)
    End Sub

    ''' <summary>
    ''' The form now has its final width, so the title strip is resized to match.
    ''' </summary>
    Private Sub frmPopupKeyboard_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_objTitleRect.Width = Me.Width - 10
    End Sub

    ''' <summary>
    ''' Starts a drag from the form's background. Layout and painting of both keyboard pads are
    ''' suspended until MouseUp.
    ''' </summary>
    Private Sub frmPopupKeyboard_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        SuspendLayout()
        AllowTransparency = True
        m_objStartPointMouse = e.Location
        m_bMouseDown = True
        InputKeyboard1.SuspendPaint = True
        KeybArrowsPad.SuspendPaint = True
    End Sub

    Private Sub frmPopupKeyboard_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        If m_bMouseDown Then
            ' The form moves with the mouse, so e.Location stays relative to the grab point. A
            ' grab at (100,20) followed by a move event at (107,18) shifts the form 7 px right and
            ' 2 px up.
            Dim X As Integer = e.Location.X - m_objStartPointMouse.X
            Dim Y As Integer = e.Location.Y - m_objStartPointMouse.Y
            Left += X
            Top += Y
        End If
    End Sub

    ''' <summary>
    ''' Ends the drag and resumes layout and painting of both pads.
    ''' </summary>
    Private Sub frmPopupKeyboard_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        ResumeLayout()
        AllowTransparency = False
        m_bMouseDown = False
        InputKeyboard1.SuspendPaint = False
        KeybArrowsPad.SuspendPaint = False
    End Sub

    ''' <summary>
    ''' Frees the cached bitmap. The next OnPaint creates a new one at the current client size.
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

    ''' <summary>
    ''' Nothing until the first paint, or after Resize or CleanMemory discards the bitmap.
    ''' ShowDialog and SlideIntoView check it to decide whether to force a paint.
    ''' </summary>
    Public ReadOnly Property OffScreenBitMap() As Bitmap
        Get
            Return m_bmpOffscreen
        End Get
    End Property

    ''' <summary>
    ''' A bitmap whose size differs from the form's Size is discarded and recreated on the next
    ''' paint. The base drawer is then reset, and the title strip is given the new width before
    ''' SetTitleHeight receives it.
    ''' </summary>
    Private Sub frmPopupKeyboard_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Save memory here by disposing the offscreen bitmap !
        If m_bmpOffscreen IsNot Nothing AndAlso CType(m_bmpOffscreen, Image).Size <> Size Then
            Try
                m_bmpOffscreen.Dispose()
                m_bmpOffscreen = Nothing
            Catch ex As Exception

            End Try
        End If
        m_objBaseDraw.Reset()
        m_objTitleRect.Width = Me.Width - 10
        m_objBaseDraw.SetTitleHeight(m_objTitleRect)
    End Sub
End Class
End Namespace
