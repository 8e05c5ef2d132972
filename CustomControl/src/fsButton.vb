' Provides a themed, owner-drawn button control. The mouse and key handlers update the pressed
' state, and every change calls Invalidate. DoOnPaintEvent then turns the flags into one
' Theme.States value and hands all drawing to Theme.cUtils.DrawButton. In normal mode a left press
' followed by a release raises OnButtonClick. In sticky mode each left press toggles the pressed
' state and raises OnStickyKeyClick with the new state. DisableClick makes every mouse and key
' handler ignore input.
Option Explicit On
Option Strict On

Namespace CustomControl
Public Class fsButton

    Inherits System.Windows.Forms.Control

    ''' <summary>
    ''' These flags are shared between the input handlers that set them and the paint code that
    ''' reads them.
    ''' </summary>
    Private isMouseOver As Boolean = False
    Private isMouseDown As Boolean = False
    Private isFocused As Boolean = False

    Public Enum Themes
        LiquidChromeXP
        SoftGlassXP
        WindowsXP
        Square1
        Aqua
        Hover3D
        OfficeXP
        Office2003
        Macintosh
        SoftTouch
        Vista
        SimpleSquare
        Square2
        Square3
        NoTheme
        DashedOutLine
        Windows8
        FlatRoundTheme
    End Enum

    Private _Theme As Themes = Themes.LiquidChromeXP
    Private _Image As Bitmap = Nothing
    Private _ThemeColor As System.Drawing.Color = Color.Blue
    Private _ShowTextEffects As Boolean
    Private _ImagePosition As Theme.ImagePosition = Theme.ImagePosition.CentreNoSizing
    Private m_BeepDisabled As Boolean

    ''' <summary>
    ''' SetStyle has to run before BackColor becomes Transparent, because WinForms throws unless
    ''' SupportsTransparentBackColor is already enabled.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.SupportsTransparentBackColor, True)
        Me.BackColor = System.Drawing.Color.Transparent
    End Sub

    Public Event OnButtonClick(sender As Object, e As EventArgs)
    Public Event OnStickyKeyClick(sender As Object, e As cKeyEventArgs)

    Private m_bStickyKey As Boolean = False

    <ComponentModel.DefaultValue(False)>
    Public Property ShowTextEffects() As Boolean
        Get
            Return _ShowTextEffects
        End Get
        Set(ByVal value As Boolean)
            If _ShowTextEffects <> value Then
                _ShowTextEffects = value
                Invalidate()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Changing the mode does not repaint or reset the pressed state. Call UnSelectStickeyKey to
    ''' release a key that is shown as down.
    ''' </summary>
    <ComponentModel.DefaultValue(False)>
    Public Property StickyKey() As Boolean
        Get
            Return m_bStickyKey
        End Get
        Set(ByVal value As Boolean)
            m_bStickyKey = value

        End Set
    End Property

    ''' <summary>
    ''' Lets code show the button as pressed or released without raising any event.
    ''' </summary>
    <ComponentModel.DefaultValue(False)>
    Public Property IsButtonDown() As Boolean
        Get
            Return isMouseDown
        End Get
        Set(ByVal value As Boolean)
            isMouseDown = value
            Invalidate()
        End Set
    End Property

    <ComponentModel.DefaultValue(False)>
    Public Property BeepDisabled() As Boolean
        Get
            Return m_BeepDisabled
        End Get
        Set(ByVal value As Boolean)
            m_BeepDisabled = value
        End Set
    End Property

    <ComponentModel.DefaultValue("")>
    Public Overrides Property [Text]() As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)

            ' Nothing is stored as an empty string, so the comparison and the base property never
            ' see Nothing. Repainting happens only on a real change.
            If value Is Nothing Then
                value = String.Empty
            End If
            If value <> MyBase.Text Then
                MyBase.Text = value
                Invalidate()
            End If
        End Set
    End Property

    <ComponentModel.DefaultValue(GetType(Theme.ImagePosition), "3")>
    Public Property ImagePosition() As Theme.ImagePosition
        Get
            Return _ImagePosition
        End Get
        Set(ByVal value As Theme.ImagePosition)
            If _ImagePosition <> value Then
                _ImagePosition = value
                Invalidate()
            End If
        End Set
    End Property

    <ComponentModel.DefaultValue(GetType(Color), "Blue")>
    Public Property ThemeColor() As Color
        Get
            Return _ThemeColor
        End Get
        Set(ByVal value As Color)
            If _ThemeColor <> value Then
                _ThemeColor = value
                Invalidate()
            End If
        End Set
    End Property
    <ComponentModel.DefaultValue(GetType(Themes), "0")>
    Public Property ButtonTheme() As Themes
        Get
            Return _Theme
        End Get
        Set(ByVal value As Themes)
            If _Theme <> value Then
                _Theme = value
                Invalidate()
            End If
        End Set
    End Property

    <ComponentModel.DefaultValue(GetType(Object), "")>
    Public Property ButtonImage() As Bitmap
        Get
            Return _Image
        End Get
        Set(ByVal value As Bitmap)
            ' The bitmap goes through cImageCache.LoadResource and is then cloned, and the old
            ' image is disposed only after the clone succeeds. If loading fails, the previous
            ' image stays in place, but the control still repaints.
            If _Image IsNot value Then
                Try
                    Dim newImage As Bitmap = DirectCast(cImageCache.LoadResource(value).Clone, Bitmap)
                    If _Image IsNot Nothing Then
                        _Image.Dispose()
                    End If
                    _Image = newImage
                Catch ex As Exception

                End Try
                Invalidate()
            End If
        End Set
    End Property

    Public Property DisableClick As Boolean = False

    ''' <summary>
    ''' Carries the sticky key's state after a toggle: True means it is now down.
    ''' </summary>
    Public Class cKeyEventArgs
        Inherits System.EventArgs

        Private m_bStatus As Boolean

        Public Property Status As Boolean
            Get
                Return m_bStatus
            End Get
            Set(ByVal Value As Boolean)
                m_bStatus = Value
            End Set
        End Property

        Public Sub New(bStatus As Boolean)
            m_bStatus = bStatus
        End Sub

    End Class

    Private _TextPosition As Theme.TextAlignment = Theme.TextAlignment.Centre
    Public Property TextPosition() As Theme.TextAlignment
        Get
            Return _TextPosition
        End Get
        Set(ByVal value As Theme.TextAlignment)
            _TextPosition = value
        End Set
    End Property

    ''' <summary>
    ''' The checks run in priority order: Disabled first, then MouseDown, then MouseOver, then
    ''' Focused, then Normal. An enabled button that is pressed while hovered therefore draws as
    ''' MouseDown.
    ''' </summary>
    Private Sub DoOnPaintEvent(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim ButtonState As Theme.States


        If Not Enabled Then
            ButtonState = Theme.States.Disabled
        Else
            If Not isMouseDown Then
                If isMouseOver Then
                    ButtonState = Theme.States.MouseOver
                ElseIf isFocused Then
                    ButtonState = Theme.States.Focused
                Else
                    ButtonState = Theme.States.Normal
                End If
            Else
                ButtonState = Theme.States.MouseDown
            End If
        End If

        Theme.cUtils.DrawButton(e.Graphics, Text, "", "", _Theme, 0, 0, Width, Height, ButtonState, _ThemeColor, Me.ForeColor, _ShowTextEffects, _ImagePosition, _Image, False, Font, False, TextPosition, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Drawing runs inside a Try, so an exception from the theme code does not escape the paint
    ''' message.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Try
            DoOnPaintEvent(e)
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Clears the pressed and hover flags so that a sticky key drawn as down is shown released.
    ''' OnStickyKeyClick is not raised.
    ''' </summary>
    Public Sub UnSelectStickeyKey()
        isMouseOver = False
        isMouseDown = False
        Invalidate()
    End Sub
    ''' <summary>
    ''' Sets the cancel bitmap, centred without scaling, with text effects off and a fixed theme
    ''' colour. The bitmap passes through the cache here and again inside the ButtonImage setter.
    ''' </summary>
    Public Sub SetCancelImage()
        Me.BackColor = Color.Transparent
        Try
            Me.ButtonImage = cImageCache.LoadResource(My.Resources.CancelBMP)
        Catch ex As Exception

        End Try
        Me.ImagePosition = Theme.ImagePosition.CentreNoSizing
        Me.ShowTextEffects = False
        Me.ThemeColor = Color.FromArgb(255, 128, 128)

    End Sub
    ''' <summary>
    ''' The click sound and the repaint happen for any mouse button. Only the left button changes
    ''' the pressed state or takes focus.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        If DisableClick = False Then
            MyBase.OnMouseDown(e)

            If Visible Then
                If Not m_BeepDisabled Then

                    Sounds.DoClick()
                End If

                If e.Button = Windows.Forms.MouseButtons.Left Then
                    ' In sticky mode each left press flips the state, so two presses return it to
                    ' up. The event reports the new value.
                    If m_bStickyKey Then
                        isMouseDown = Not isMouseDown
                        RaiseEvent OnStickyKeyClick(Me, New cKeyEventArgs(isMouseDown))
                    Else
                        ' A normal press is recorded only when the point lies within the control's
                        ' own bounds.
                        If New Rectangle(0, 0, Width, Height).Contains(e.X, e.Y) Then
                            isMouseDown = True
                        Else
                            isMouseDown = False

                        End If
                    End If
                    Me.Focus()
                End If
                Invalidate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The release completes a normal left press, clears it and raises OnButtonClick. Sticky keys
    ''' ignore mouse-up entirely, because mouse-down already toggled them.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        If DisableClick = False Then
            MyBase.OnMouseUp(e)

            If Visible Then

                If Not m_bStickyKey Then
                    If e.Button = Windows.Forms.MouseButtons.Left Then
                        If isMouseDown Then
                            isMouseDown = False
                            RaiseEvent OnButtonClick(Me, EventArgs.Empty)
                        End If
                    End If
                End If
                Invalidate()
            End If
        End If
    End Sub
    Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
        MyBase.OnEnter(e)
        Invalidate()
    End Sub
    Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
        MyBase.OnLeave(e)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Holding Space shows the pressed look, just as a mouse press does.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        If DisableClick = False Then
            MyBase.OnKeyDown(e)
            If e.KeyCode = Keys.Space Then
                isMouseDown = True
            End If
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)
        If DisableClick = False Then
            MyBase.OnKeyUp(e)
            If e.KeyCode = Keys.Space Then
                isMouseDown = False
                ' Releasing Space raises the standard Click event through the base class rather
                ' than OnButtonClick. Code that handles only OnButtonClick will not see keyboard
                ' activations.
                MyBase.OnClick(e)
            End If
            Invalidate()
        End If
    End Sub


End Class
End Namespace
