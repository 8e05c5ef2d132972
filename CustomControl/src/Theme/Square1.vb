' Paints a flat rectangular button face into the rectangle captured at construction, choosing a
' gradient body and a two-pixel bevel by button state, and hands text and image drawing to
' cUtils.DrawText. DrawTheme must run before either DrawText overload, because it stores the
' image, image layout and text-effects flag that those overloads forward; before that they pass
' the field defaults. The colour given to DrawTheme is kept in m_ThemeColour and read by the body
' methods to derive their gradient and bevel shades. Normal, mouse-over and focused states share
' one raised body, and mouse-down draws it with the shading reversed.
Option Explicit On
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace CustomControl.Theme
Public Class Square1
    ''' <summary>
    ''' Set from the textfx argument of DrawTheme and passed on by both DrawText overloads.
    ''' </summary>
    Dim TextEffects As Boolean
    ''' <summary>
    ''' Button bounds, set only in the constructor; every drawing coordinate in the class is
    ''' computed from this rectangle.
    ''' </summary>
    Private My As Rectangle
    Private m_ImageLayout As ImagePosition
    Private m_Image As Image
    ''' <summary>
    ''' Base colour for the gradients and bevel pens, replaced on every DrawTheme call.
    ''' </summary>
    Private m_ThemeColour As System.Drawing.Color
    ''' <summary>
    ''' Stored by DrawTheme; decides whether the mouse-down state also gets the yellow outline.
    ''' </summary>
    Private m_bOutLineIfDown As Boolean

    Public Sub New(ByVal Owner As Rectangle)
        Me.My = Owner
    End Sub
    Private Sub DrawBase(ByVal e As Graphics, ByVal state As States, ByVal backcolor As Color)

    End Sub
    ''' <summary>
    ''' Disabled face, drawn from fixed colours without reading m_ThemeColour: one fill inset by one
    ''' pixel, a second inset by two, then a line along the inner fill's bottom row. For a 50 x 20
    ''' rectangle at the origin the outer fill covers x 1 to 47, the inner covers x 2 to 46 and y 2
    ''' to 16, and the line runs along y 16 from x 2 to x 47.
    ''' </summary>
    Private Sub DrawDisabledButtonBody(ByVal e As Graphics)
        ' Each body method starts with this guard: a height or width below 6 draws nothing, which
        ' also keeps every inset width and height positive.
        If Me.My.Height - 5 < 1 OrElse Me.My.Width - 5 < 1 Then Exit Sub
        Dim objPen As Pen
        Dim objBrush As SolidBrush
        Dim sngX, sngY As Single

        objPen = New Pen(Color.FromArgb(194, 197, 209))
        objBrush = New SolidBrush(Color.FromArgb(176, 178, 191))
        e.FillRectangle(objBrush, Me.My.Left + 1, Me.My.Top + 1, Me.My.Width - 3, Me.My.Height - 3)
        ' The first brush is released before the variable is reused for the inner fill.
        objBrush.Dispose()
        objBrush = New SolidBrush(Color.FromArgb(224, 226, 236))
        e.FillRectangle(objBrush, Me.My.Left + 2, Me.My.Top + 2, Me.My.Width - 5, Me.My.Height - 5)

        sngX = Me.My.Left + 2
        sngY = Me.My.Top + Me.My.Height - 4
        e.DrawLine(objPen, sngX, sngY, Me.My.Left + Me.My.Width - 3, sngY)

        objBrush.Dispose()
        objPen.Dispose()
    End Sub
    Private Sub DrawFocusButtonBody(ByVal e As Graphics)
        DrawButtonBody(e)
    End Sub
    ''' <summary>
    ''' Pressed face: the same brightened and darkened shades as DrawButtonBody, but with the blend
    ''' order and the bevel pens swapped, so the light edges move to the bottom and right.
    ''' </summary>
    Private Sub DrawDownButtonBody(ByVal e As Graphics)
        If (Me.My.Height - 5 < 1) OrElse (Me.My.Width - 5 < 1) Then Exit Sub

        Dim objColor1, objColor2 As Color
        Dim objLGBrush As LinearGradientBrush
        Dim objColorBlend As New ColorBlend
        objColor1 = BrightenColour(m_ThemeColour, 3)
        objColor2 = DarkenColour(m_ThemeColour, 8)
        objLGBrush = New LinearGradientBrush(New Point(0, Me.My.Top + 2), New Point(0, Me.My.Top + Me.My.Height - 3), objColor1, objColor2)
        objColorBlend = New Drawing2D.ColorBlend()
        ' The darkened shade sits at both ends and the brightened one at 2/(Height-3) along the
        ' vertical axis from Top+2 to Top+Height-3. For Height 23 that is 2/20 = 0.1, and at the
        ' smallest allowed Height of 6 it is 2/3.
        objColorBlend.Colors = New Color() {objColor2, objColor1, objColor2}
        objColorBlend.Positions = New Single() {0.0F, CSng(2 / (Me.My.Height - 3)), 1.0F}
        objLGBrush.InterpolationColors = objColorBlend
        objLGBrush.GammaCorrection = True
        e.FillRectangle(objLGBrush, Me.My.Left + 1, Me.My.Top + 1, Me.My.Width - 2, Me.My.Height - 2)
        ' One-pixel line down column Left+Width, which is the column just right of the rectangle,
        ' since Rectangle.Right is exclusive.
        Using objEdgePen As New Pen(Color.FromArgb(186, 201, 245))
            e.DrawLine(objEdgePen, Me.My.Left + Me.My.Width, Me.My.Top, Me.My.Left + Me.My.Width, Me.My.Top + Me.My.Height)
        End Using
        objLGBrush.Dispose()

        Dim pen1, pen2 As Pen
        pen1 = New Pen(BrightenColour(m_ThemeColour, 2))
        pen2 = New Pen(DarkenColour(m_ThemeColour, 10))

        pen1.Width = 2
        pen2.Width = 2

        ' Two-pixel darkened lines run along the left and top edges, centred one pixel inside; the
        ' brightened pen then takes the right and bottom edges at Right-2 and Bottom-2.
        e.DrawLine(pen2, Me.My.Left + 1, Me.My.Bottom - 2, Me.My.Left + 1, Me.My.Top + 1)
        e.DrawLine(pen2, Me.My.Left + 1, Me.My.Top + 1, Me.My.Right - 2, Me.My.Top + 1)

        e.DrawLine(pen1, Me.My.Right - 2, Me.My.Top + 1, Me.My.Right - 2, Me.My.Bottom - 2)
        e.DrawLine(pen1, Me.My.Right - 2, Me.My.Bottom - 2, Me.My.Left + 1, Me.My.Bottom - 2)

        pen1.Dispose()
        pen2.Dispose()
        pen1 = Nothing
        pen2 = Nothing

    End Sub
    Private Sub DrawOverButtonBody(ByVal e As Graphics)
        DrawButtonBody(e)
    End Sub

    ''' <summary>
    ''' Raised face for the normal, focused and mouse-over states: a three-stop vertical gradient
    ''' over the rectangle inset by one pixel, then a two-pixel bevel that is brightened on the left
    ''' and top and darkened on the right and bottom.
    ''' </summary>
    Private Sub DrawButtonBody(ByVal e As Graphics)
        If (Me.My.Height - 5 < 1) OrElse (Me.My.Width - 5 < 1) Then Exit Sub

        Dim objColor1, objColor2 As Color
        Dim objLGBrush As LinearGradientBrush
        Dim objColorBlend As New ColorBlend
        objColor1 = BrightenColour(m_ThemeColour, 3)
        objColor2 = DarkenColour(m_ThemeColour, 8)
        objLGBrush = New LinearGradientBrush(New Point(0, Me.My.Top + 2), New Point(0, Me.My.Top + Me.My.Height - 3), objColor1, objColor2)
        objColorBlend = New Drawing2D.ColorBlend()
        ' Brightened shade at both ends with the darkened one just below the top edge, the reverse
        ' of the order in DrawDownButtonBody.
        objColorBlend.Colors = New Color() {objColor1, objColor2, objColor1}
        objColorBlend.Positions = New Single() {0.0F, CSng(2 / (Me.My.Height - 3)), 1.0F}
        objLGBrush.InterpolationColors = objColorBlend
        objLGBrush.GammaCorrection = True

        e.FillRectangle(objLGBrush, Me.My.Left + 1, Me.My.Top + 1, Me.My.Width - 2, Me.My.Height - 2)
        objLGBrush.Dispose()

        Dim pen1, pen2 As Pen
        pen1 = New Pen(BrightenColour(m_ThemeColour, 2))
        pen2 = New Pen(DarkenColour(m_ThemeColour, 10))

        pen1.Width = 2
        pen2.Width = 2

        e.DrawLine(pen1, Me.My.Left + 1, Me.My.Bottom - 2, Me.My.Left + 1, Me.My.Top + 1)
        e.DrawLine(pen1, Me.My.Left + 1, Me.My.Top + 1, Me.My.Right - 2, Me.My.Top + 1)

        e.DrawLine(pen2, Me.My.Right - 2, Me.My.Top + 1, Me.My.Right - 2, Me.My.Bottom - 2)
        e.DrawLine(pen2, Me.My.Right - 2, Me.My.Bottom - 2, Me.My.Left + 1, Me.My.Bottom - 2)

        pen1.Dispose()
        pen2.Dispose()
        pen1 = Nothing
        pen2 = Nothing

    End Sub
    ''' <summary>
    ''' Stores the image, layout, colour and flags for later DrawText calls, then draws the body for
    ''' the given state. A state that matches none of the five branches draws nothing. Any exception
    ''' raised inside is caught and discarded, so a failed paint returns normally and leaves
    ''' whatever was already drawn.
    ''' </summary>
    Public Sub DrawTheme(ByVal e As Graphics, ByVal state As States, ByVal textfx As Boolean, ByVal backcolor As Color, ByVal imgLayout As ImagePosition, ByVal objImage As Image, ByVal bOutLineIfDown As Boolean)

        Try

            m_Image = objImage
            m_ImageLayout = imgLayout
            m_ThemeColour = backcolor
            m_bOutLineIfDown = bOutLineIfDown

            DrawBase(e, state, backcolor)
            Me.TextEffects = textfx
            If state = States.Normal Then
                DrawButtonBody(e)
            ElseIf state = States.MouseOver Then
                DrawOverButtonBody(e)
            ElseIf state = States.Focused Then
                DrawFocusButtonBody(e)
            ElseIf state = States.MouseDown Then
                DrawDownButtonBody(e)
                ' The outline is drawn after the pressed body so that it lies on top; its path is
                ' inset two pixels, and the 3-pixel pen straddles that path.
                If m_bOutLineIfDown Then
                    Dim objPen As New Pen(Color.Yellow)
                    objPen.Width = 3
                    e.DrawRectangle(objPen, New Rectangle(Me.My.X + 2, Me.My.Y + 2, Me.My.Width - 4, Me.My.Height - 4))
                    objPen.Dispose()
                    objPen = Nothing
                End If
            ElseIf state = States.Disabled Then
                DrawDisabledButtonBody(e)
            End If

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Forwards to cUtils.DrawText with the constructor rectangle and with the image, layout and
    ''' text-effects flag stored by the latest DrawTheme call.
    ''' </summary>
    Public Sub DrawText(ByVal e As Graphics, ByVal s As States, ByVal text As String, ByVal objFont As Font, ByVal forecolor As Color, ByVal bSizeToFit As Boolean, ByVal szBottomLeft As String, ByVal szBottomRight As String, ByVal eTextPosition As TextAlignment, ByVal arrTopLeftIcons As ArrayList, ByVal arrTopRightQtys As ArrayList)

        cUtils.DrawText(m_Image, m_ImageLayout, e, s, text, objFont, forecolor, bSizeToFit, Me.My, Me.TextEffects, szBottomLeft, szBottomRight, eTextPosition, arrTopLeftIcons, arrTopRightQtys)

    End Sub

    ''' <summary>
    ''' Same as the other overload, with szTopLeftText passed through as an extra final argument.
    ''' </summary>
    Public Sub DrawText(ByVal e As Graphics, ByVal s As States, ByVal text As String, ByVal font As Font, ByVal forecolor As Color, ByVal bSizeToFit As Boolean, ByVal szBottomLeft As String, ByVal szBottomRight As String, ByVal eTextPosition As TextAlignment, ByVal arrTopLeftIcons As ArrayList, ByVal arrTopRightQtys As ArrayList, ByVal szTopLeftText As String)

        cUtils.DrawText(m_Image, m_ImageLayout, e, s, text, font, forecolor, bSizeToFit, Me.My, Me.TextEffects, szBottomLeft, szBottomRight, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)

    End Sub
End Class
End Namespace
