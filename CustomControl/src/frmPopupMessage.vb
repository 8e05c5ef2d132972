' A borderless, custom-painted popup dialog that shows a title, a prompt, optional top-right text
' and a row of keypad buttons, and reports which button closed it. At run time the background pass
' is skipped and PaintIt draws everything: the base through cBaseDraw, then text into three
' rectangles that Load and Resize size to the form. A key press records its column in
' ButtonSelected, stops the countdown and closes with OK. There are two separate auto-close paths.
' SetAutoCloseTimeOut runs a UI timer that counts down in the top-right text and then picks a
' default button, while an AutoCloseTimeOut above zero at Load starts a worker thread that counts
' enabled seconds and closes with Cancel through CloseForm, which marshals the call to the UI
' thread.
Namespace CustomControl
Public Class frmPopupMessage
    Inherits System.Windows.Forms.Form
#Region "Private Properties"
    Private m_szTitle As String = String.Empty
    Private m_szPrompt As String = String.Empty
    Private m_yScale As Integer = 1
    ''' <summary>
    ''' UI-thread timer for the visible countdown; StopTimer disposes it and sets it to Nothing, so
    ''' once stopped SetAutoCloseTimeOut can no longer restart it.
    ''' </summary>
    Private WithEvents m_Timer As New Timer
    Private m_Colour1 As Color
    Private m_ButtonColour As Color
    ''' <summary>
    ''' Countdown seconds remaining; the tick handler selects the default button only once this goes
    ''' below zero.
    ''' </summary>
    Private m_lSeconds As Integer = 0
    Private m_szReturnString As String = String.Empty
    Private m_bWantExitButton As Boolean = True
    Private m_bWantPrintButton As Boolean = False
    Private m_bWantOKButton As Boolean = True
    Private m_bWantAddNewButton As Boolean = False
    Private m_bWantDeleteButton As Boolean = False
    ''' <summary>
    ''' Pixel width reserved at the right of the title strip for the top-right text; the title and
    ''' top-right rectangles are both derived from it.
    ''' </summary>
    Private m_iTopRightTextWidth As Integer = 60
    Private m_sf As New StringFormat()
    Private m_sfPrompt As New StringFormat()
    Private m_sfTopRightPrompt As New StringFormat()
    Private m_bPromptBrush As New SolidBrush(Color.White)
    Private m_iPromptFontSize As Integer = 14
    Private m_PromptFont As Font = Nothing
    Private m_iTitleHeight As Integer = 30
    Private m_szTopRightText As String = String.Empty
    Private m_bMouseDown As Boolean
    Private m_objStartPointMouse As Point
    ''' <summary>
    ''' Field initializers run before the constructor body, so these rectangles start from the
    ''' form's default size; Load and Resize recompute their widths and positions.
    ''' </summary>
    Private m_objTitleRect As Rectangle = New Rectangle(5, 2, Me.Width - m_iTopRightTextWidth, m_iTitleHeight)
    Private m_objTopRightRect As Rectangle = New Rectangle(Me.Width - (m_iTopRightTextWidth + 6), 2, m_iTopRightTextWidth, m_iTitleHeight)
    Private m_objPromptRect As Rectangle = New Rectangle(5, 30, Me.Width - 10, Me.Height - 110)
    Private m_bAllowMoveDialog As Boolean = True
    Private m_objImage As Image = Nothing
    Private m_objBaseDraw As cBaseDraw = New cBaseDraw()
    Private m_bDrawRounded As Boolean = True
    Private m_szPrintButtonText As String = "Print"
    Private m_szAddNewButtonText As String = "Add New"
    ''' <summary>
    ''' Seconds counted by the worker thread in DoTick and compared with AutoCloseTimeOut;
    ''' ResetActivity sets it back to zero.
    ''' </summary>
    Private m_lCurrentTimeOut As Integer = 0
    Private m_lAutoCloseTimeOut As Integer = 0
    Private m_bRunning As Boolean = True
    Private m_bTimerEnabled As Boolean = True
    Private m_objTickThread As Threading.Thread = Nothing
    Private m_bTopRightTextVisible As Boolean = True
#End Region
#Region "Public Properties"
    Public Property TopRightTextVisible() As Boolean
        Get
            Return m_bTopRightTextVisible
        End Get
        Set(value As Boolean)
            m_bTopRightTextVisible = value
        End Set
    End Property
    Public Property TimerEnabled() As Boolean
        Get
            Return m_bTimerEnabled
        End Get
        Set(value As Boolean)
            ' A real change restarts the worker thread's count, so toggling gives a full fresh
            ' period.
            If m_bTimerEnabled <> value Then
                m_bTimerEnabled = value
                ResetActivity()
            End If
        End Set
    End Property
    Public Property AutoCloseTimeOut() As Integer
        Get
            Return m_lAutoCloseTimeOut
        End Get
        Set(ByVal value As Integer)
            m_lAutoCloseTimeOut = value
        End Set
    End Property
    ''' <summary>
    ''' Division here is floating point and the results are converted back to Integer. Example:
    ''' client 400x300 with a 100x40 control gives the location (150, 130).
    ''' </summary>
    Public Sub CentreControl(ByVal objControl As Control)
        Dim iHeight As Integer
        Dim iWidth As Integer

        iHeight = Me.ClientRectangle.Height
        iWidth = Me.ClientRectangle.Width
        Dim objP As Point

        objP = New Point(iWidth / 2 - (objControl.Width / 2), iHeight / 2 - (objControl.Height / 2))

        objControl.Location = objP
    End Sub
    Public Property DrawRounded() As Boolean
        Get
            Return m_bDrawRounded
        End Get
        Set(ByVal value As Boolean)
            m_bDrawRounded = value
        End Set
    End Property
    Public Property TitleHeight() As Integer
        Get
            Return m_iTitleHeight
        End Get
        Set(ByVal value As Integer)
            m_iTitleHeight = value
        End Set
    End Property
    ''' <summary>
    ''' Restarts the worker thread's count, postponing its auto-close by a whole AutoCloseTimeOut.
    ''' </summary>
    Public Sub ResetActivity()
        m_lCurrentTimeOut = 0
    End Sub
    ''' <summary>
    ''' Always opens centred on screen and returns no result; callers read DialogResult,
    ''' ButtonSelected or ReturnString once it returns.
    ''' </summary>
    Public Sub ShowDialog()
        Me.StartPosition = FormStartPosition.CenterScreen
        MyBase.ShowDialog()
        Application.DoEvents()
    End Sub
    Private Delegate Sub DelegateCloseForm(ByVal objResult As DialogResult)
    ''' <summary>
    ''' Called from the worker thread, so it re-enters itself on the UI thread through Invoke, and
    ''' any exception from Invoke is swallowed. Setting DialogResult ends a modal ShowDialog; the
    ''' explicit Close only runs when rounded drawing is off.
    ''' </summary>
    Public Overridable Sub CloseForm(ByVal objResult As DialogResult)
        If Me.InvokeRequired Then
            Dim d As New DelegateCloseForm(AddressOf CloseForm)
            Try
                Me.Invoke(d, New Object() {objResult})

            Catch ex As Exception
            End Try
        Else
            Me.DialogResult = objResult
            If m_bDrawRounded = False Then
                Me.Close()
            End If
        End If
    End Sub
    Private Delegate Sub DelegateSetOpacity(ByVal dLevel As Double)
    ''' <summary>
    ''' Marshals to the UI thread like CloseForm, but there it only repaints; dLevel is carried
    ''' through the Invoke and not applied.
    ''' </summary>
    Public Sub SafeSetOpacity(ByVal dLevel As Double)
        If Me.InvokeRequired Then
            Dim d As New DelegateSetOpacity(AddressOf SafeSetOpacity)
            Try
                Me.Invoke(d, New Object() {dLevel})

            Catch ex As Exception
            End Try
        Else
            Me.Refresh()
        End If
    End Sub
    Public Property PromptImage() As Image
        Get
            Return m_objImage
        End Get
        Set(value As Image)
            m_objImage = value
        End Set
    End Property
    Public Property AllowMoveDialog() As Boolean
        Get
            Return m_bAllowMoveDialog
        End Get
        Set(value As Boolean)
            m_bAllowMoveDialog = value
        End Set
    End Property
    Public Property Prompt() As String
        Get
            Return m_szPrompt
        End Get
        Set(ByVal value As String)
            ' Only a real change repaints, and only the prompt rectangle is invalidated.
            If m_szPrompt <> value Then
                m_szPrompt = value
                Me.Invalidate(m_objPromptRect)
            End If
        End Set
    End Property
    Public Property Title() As String
        Get
            Return m_szTitle
        End Get
        Set(ByVal value As String)
            ' Same pattern as Prompt, limited to the title rectangle.
            If m_szTitle <> value Then
                m_szTitle = value
                Me.Invalidate(m_objTitleRect)
            End If
        End Set
    End Property
    Public Property TopRightText() As String
        Get
            Return m_szTopRightText
        End Get
        Set(ByVal value As String)
            If m_szTopRightText <> value Then
                m_szTopRightText = value
                ' While the top-right text is hidden the value is stored without repainting.
                If m_bTopRightTextVisible Then
                    Me.Invalidate(m_objTopRightRect)
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' At run time no background is filled, so PaintIt's base drawing is the only background.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)

        If Me.DesignMode Then
            MyBase.OnPaintBackground(e)
        End If

    End Sub
    Public Property PromptFontSize As Integer
        Get
            Return m_iPromptFontSize
        End Get
        Set(value As Integer)
            ' Rebuilds the prompt font from the form's own Font name and style, not the font name
            ' given to the constructor, and disposes the previous font.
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
    ''' <summary>
    ''' The base is drawn on every paint whatever the clip, while each text is drawn only when the
    ''' clip rectangle r meets its rectangle and a font exists. All three texts share one font and
    ''' brush. Prompt is centred both ways, title is left-aligned and the top-right text is
    ''' right-aligned, and all three are vertically centred with ellipsis trimming. Drawing errors
    ''' are swallowed.
    ''' </summary>
    Private Sub PaintIt(ByVal g As Graphics, ByVal r As Rectangle)

        If Not m_objBaseDraw Is Nothing Then
            m_objBaseDraw.DrawBase(Me, g, Me.ClientRectangle, 5, m_Colour1, m_bDrawRounded, m_ButtonColour)
        End If

        If m_szPrompt.Length > 0 Then
            If r.IntersectsWith(m_objPromptRect) Then
                If m_PromptFont IsNot Nothing Then
                    Try
                        g.DrawString(m_szPrompt, m_PromptFont, m_bPromptBrush, m_objPromptRect, m_sf)
                    Catch ex As Exception

                    End Try
                End If
            End If
        End If
        If m_szTitle.Length > 0 Then
            If r.IntersectsWith(m_objTitleRect) Then
                If m_PromptFont IsNot Nothing Then
                    Try
                        g.DrawString(m_szTitle, m_PromptFont, m_bPromptBrush, m_objTitleRect, m_sfPrompt)
                    Catch ex As Exception

                    End Try
                End If
            End If
        End If
        If m_bTopRightTextVisible Then
            If m_szTopRightText.Length > 0 Then
                If r.IntersectsWith(m_objTopRightRect) Then
                    If m_PromptFont IsNot Nothing Then
                        Try
                            g.DrawString(m_szTopRightText, m_PromptFont, m_bPromptBrush, m_objTopRightRect, m_sfTopRightPrompt)
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' At run time this returns before MyBase.OnPaint, so Paint event handlers are not raised.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        If Not Me.DesignMode Then
            PaintIt(e.Graphics, e.ClipRectangle)
            Return
        Else
            e.Graphics.Clear(Me.BackColor)
        End If
        MyBase.OnPaint(e)
    End Sub
    ''' <summary>
    ''' With this constructor the string formats stay default and m_PromptFont stays Nothing, so no
    ''' text is drawn until PromptFontSize is set.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        KeyPadControl1.Rows = 1
        KeyPadControl1.Cols = 1
        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Private Sub frmPopupBase_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Example: a 400x250 form gives a 390x140 prompt area, a 390-wide title and the top-right
        ' text at X 334.
        m_objPromptRect.Width = Me.Width - 10
        m_objPromptRect.Height = Me.Height - 110
        m_objTitleRect.Width = Me.Width - 10
        m_objTopRightRect.X = Me.Width - (m_iTopRightTextWidth + 6)

        ' AutoCloseTimeOut is read only here, so it must be set before the form loads, and only
        ' one worker thread is ever created.
        If AutoCloseTimeOut > 0 Then
            If m_objTickThread Is Nothing Then
                m_objTickThread = New Threading.Thread(AddressOf DoTick)
                m_objTickThread.Priority = Threading.ThreadPriority.Lowest
                m_objTickThread.Start()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Checks the count before each one-second sleep and counts only while TimerEnabled is set.
    ''' With AutoCloseTimeOut 10 and no resets, it closes with Cancel after about ten seconds.
    ''' </summary>
    Private Sub DoTick()
        Do Until m_lCurrentTimeOut >= Me.AutoCloseTimeOut
            Threading.Thread.Sleep(1000)
            If m_bTimerEnabled Then
                m_lCurrentTimeOut += 1
            End If
            If m_bRunning = False Then Exit Sub
        Loop
        If m_bRunning Then
            ' A DialogResult of None means no button has closed the form yet, so a button press is
            ' never overwritten with Cancel.
            If Me.DialogResult = DialogResult.None Then
                CloseForm(DialogResult.Cancel)
            End If
        End If
    End Sub
    Private Sub frmPopupBase_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If m_bAllowMoveDialog Then
            ' A drag starts only when the press is within the title strip's height from the top.
            If e.Location.Y <= m_objTitleRect.Height Then
                Me.SuspendLayout()
                Me.AllowTransparency = True
                m_objStartPointMouse = e.Location
                m_bMouseDown = True
            End If
        End If
    End Sub
    Private Sub frmPopupBase_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If m_bMouseDown Then
            Dim yOffset As Integer
            Dim xOffset As Integer

            ' Offsets are measured from the press point in client coordinates. Because the form
            ' follows the mouse, a press at (50,10) and a move to (60,12) shift the form 10 right
            ' and 2 down, and the cursor is back at (50,10) relative to the form.
            xOffset = e.Location.X - m_objStartPointMouse.X
            yOffset = e.Location.Y - m_objStartPointMouse.Y

            Me.Left = Me.Left + xOffset
            Me.Top = Me.Top + yOffset
        End If
    End Sub
    Private Sub frmPopupBase_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If m_bMouseDown Then
            m_bMouseDown = False
            ' Undoes the transparency and SuspendLayout from MouseDown; a failed Update is ignored
            ' so ResumeLayout still runs.
            Me.AllowTransparency = False
            Try
                Me.Update()
            Catch ex As Exception

            End Try
            Me.ResumeLayout()

        End If
    End Sub
    Private Sub frmPopupBase_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If Not m_objBaseDraw Is Nothing Then
            ' Resets the base drawing before the rectangles are resized.
            m_objBaseDraw.Reset()
        End If

        m_objPromptRect.Width = Me.Width - 10
        m_objPromptRect.Height = Me.Height - 110
        ' The title width here is the form width less the top-right width, unlike Load's width
        ' less 10; whichever event runs last decides it.
        m_objTitleRect.Width = Me.Width - m_iTopRightTextWidth
        m_objTopRightRect.X = Me.Width - (m_iTopRightTextWidth + 6)

    End Sub
    Public ReadOnly Property WorkingAreaHeight() As Integer
        Get
            Dim iBottom As Integer
            iBottom = Me.ClientRectangle.Height - 20

            ' Example: client height 300 with the title rectangle at top 2 and height 30 gives 300
            ' - 20 - 32 = 248.
            Return (iBottom - (m_objTitleRect.Top + m_objTitleRect.Height))
        End Get
    End Property
    Public Overridable Property ReturnString() As String
        Get
            Return m_szReturnString
        End Get
        Set(ByVal value As String)
            m_szReturnString = value
        End Set
    End Property

    Public Overridable ReadOnly Property ReturnValue() As Double
        Get
            Dim dValue As Double = 0
            Try
                ' Val reads the leading numeric part, so "12.5kg" gives 12.5 and "abc" gives 0.
                dValue = Val(m_szReturnString)
            Catch ex As Exception
                dValue = 0
            End Try

            Return dValue
        End Get
    End Property
    Public Overrides Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As Color)
            ' Outside the designer any colour assigned becomes Transparent.
            If Me.DesignMode Then
                MyBase.BackColor = value
            Else
                MyBase.BackColor = Color.Transparent
            End If
        End Set
    End Property
#End Region
#Region "Keypad Button text"
    Public Sub initOKCancel()
        ' ButtonText with button 1 resets the keypad to one column, so each init helper replaces
        ' earlier buttons; initOK leaves exactly one.
        ButtonText(1, "OK")
        ButtonText(2, "Cancel")
    End Sub
    Public Sub initYesNo()
        ButtonText(1, "Yes")
        ButtonText(2, "No")
    End Sub
    Public Sub initContinueCancel()
        ButtonText(1, "Continue")
        ButtonText(2, "Cancel")
    End Sub
    Public Sub initRetryCancel()
        ButtonText(1, "Retry")
        ButtonText(2, "Cancel")
    End Sub
    Public Sub initOK()
        ButtonText(1, "OK")
    End Sub
    Default Public Property ButtonImage(ByVal iButton As Integer) As Image
        Get
            ' Buttons are keypad keys addressed by column and row 1; when no key comes back, the
            ' getter returns Nothing and the setter does nothing.
            Dim objKey As Keypad.Keypadkey = KeyPadControl1(iButton, 1)

            If objKey IsNot Nothing Then
                Return objKey.objImage
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Image)
            Dim objKey As Keypad.Keypadkey = KeyPadControl1(iButton, 1)

            If objKey IsNot Nothing Then
                objKey.objImage = value
            End If
        End Set
    End Property
    Public Property ImagePosition(ByVal iButton As Integer) As CustomControl.Theme.ImagePosition
        Get
            Dim objKey As Keypad.Keypadkey = KeyPadControl1(iButton, 1)

            If objKey IsNot Nothing Then
                Return objKey.eImagePos
            Else
                ' FullButton is the value reported when there is no key for that column.
                Return Theme.ImagePosition.FullButton
            End If
        End Get
        Set(ByVal value As CustomControl.Theme.ImagePosition)
            Dim objKey As Keypad.Keypadkey = KeyPadControl1(iButton, 1)

            If objKey IsNot Nothing Then
                objKey.eImagePos = value
            End If
        End Set
    End Property
    Public Sub ButtonText(ByVal iButton As Long, ByVal szCaption As String)
        ' Button 1 clears all keys and columns; higher numbers only widen the keypad, so
        ' ButtonText(1,..) then ButtonText(3,..) ends with three columns.
        If iButton = 1 Then
            KeyPadControl1.Cols = 1
            KeyPadControl1.ResetButtons()
        End If
        If KeyPadControl1.Cols < iButton Then
            KeyPadControl1.Cols = iButton
        End If
        ' Uses the button colour in effect at call time, so the colour set by the full constructor
        ' applies only to buttons created after it.
        KeyPadControl1.InitKey(iButton, 1, m_ButtonColour, True, Keypad.Keypadkey.enumButtonType.eButtonNONE, szCaption, Nothing, Theme.ImagePosition.CentreNoSizing, False, 1, String.Empty, Nothing, 0)
    End Sub
#End Region

    Public Sub New(ByVal szTitle As String, ByVal szPrompt As String, ByVal objPromptColor As Color, ByVal objDialogColor As Color, ByVal objButtonColor As Color, ByVal eButtonTheme As fsButton.Themes, ByVal szFontName As String, ByVal iFontSize As Single, ByVal eFontStyle As FontStyle, ByVal objButtonTextColor As Color, ByVal bBeepDisabled As Boolean)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Prompt text is centred both ways, the title left-aligned and the top-right text
        ' right-aligned; all three are vertically centred and trimmed with an ellipsis.
        m_sf.LineAlignment = StringAlignment.Center
        m_sf.Alignment = StringAlignment.Center
        m_sf.Trimming = StringTrimming.EllipsisCharacter
        m_sfPrompt.LineAlignment = StringAlignment.Center
        m_sfPrompt.Alignment = StringAlignment.Near
        m_sfPrompt.Trimming = StringTrimming.EllipsisCharacter
        m_sfTopRightPrompt.LineAlignment = StringAlignment.Center
        m_sfTopRightPrompt.Alignment = StringAlignment.Far
        m_sfTopRightPrompt.Trimming = StringTrimming.EllipsisCharacter
        m_PromptFont = cFonts.GetFont(szFontName, iFontSize, eFontStyle)

        m_bPromptBrush.Color = objPromptColor

        ' Setting these through the properties also invalidates their regions.
        Me.Prompt = szPrompt
        Me.Title = szTitle

        KeyPadControl1.Rows = 1
        KeyPadControl1.Cols = 1
        ' Outside design mode only, the dialog and button colours and the keypad styling are
        ' applied; otherwise the colour fields keep their defaults.
        If Not Me.DesignMode Then
            m_Colour1 = objDialogColor
            m_ButtonColour = objButtonColor
            Me.KeyPadControl1.ButtonTheme = eButtonTheme
            Me.KeyPadControl1.FontName = szFontName
            Me.KeyPadControl1.FontStyle = eFontStyle
            Me.KeyPadControl1.FontSize = iFontSize
            Me.KeyPadControl1.ForeColor = objButtonTextColor
            Me.KeyPadControl1.BeepDisabled = bBeepDisabled
        End If
        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Values match keypad column numbers, since the key handler stores the pressed column
    ''' directly.
    ''' </summary>
    Public Enum eButtonSelected
        eButton1 = 1
        eButton2 = 2
        eButton3 = 3
        eButton4 = 4
        eButton5 = 5
    End Enum

#Region "Keypad Event handler"
    Private m_eSelected As eButtonSelected
    Public Property ButtonSelected() As eButtonSelected
        Get
            Return m_eSelected
        End Get
        Set(value As eButtonSelected)
            m_eSelected = value
        End Set
    End Property
    Private Sub KeyPadControl1_OnButton(sender As Object, e As Keypad.KeypadEventArgs) Handles KeyPadControl1.OnButton
        ' Stopping the timer first prevents a later tick from overwriting the selection; the form
        ' closes with OK whichever button was pressed. Because DialogResult is no longer None, the
        ' worker thread will not replace it with Cancel.
        m_eSelected = e.Col
        StopTimer()
        CloseForm(DialogResult.OK)
    End Sub
#End Region
#Region "HandleSelfClosing"
    Private m_eDefaultButton As eButtonSelected
    ''' <summary>
    ''' Example: 5 shows 5, then ticks show 4, 3, 2, 1, 0 and -1, and on -1 the default button is
    ''' chosen, about six seconds after the start. The default button is recorded even when lSeconds
    ''' is zero or less.
    ''' </summary>
    Public Sub SetAutoCloseTimeOut(ByVal lSeconds As Integer, ByVal eDefaultButton As eButtonSelected)
        If lSeconds > 0 Then
            m_lSeconds = lSeconds
            If m_Timer IsNot Nothing Then
                m_Timer.Interval = 1000
                Me.TopRightText = m_lSeconds
                m_Timer.Start()
            End If
        End If
        m_eDefaultButton = eDefaultButton
    End Sub
    Private Sub m_Timer_Tick(sender As Object, e As EventArgs) Handles m_Timer.Tick
        m_lSeconds -= 1
        Me.TopRightText = m_lSeconds
        If m_lSeconds < 0 Then
            m_eSelected = m_eDefaultButton
            StopTimer()
            CloseForm(DialogResult.OK)
        End If
    End Sub
    ''' <summary>
    ''' The Nothing check makes repeated calls harmless, and after the first call the countdown
    ''' cannot be restarted.
    ''' </summary>
    Private Sub StopTimer()
        If m_Timer IsNot Nothing Then
            m_Timer.Stop()
            m_Timer.Dispose()
            m_Timer = Nothing
        End If
    End Sub
#End Region
End Class
End Namespace
