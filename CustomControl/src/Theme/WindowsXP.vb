' Paints a button in layers: DrawBase fills the whole rectangle through FillRoundedRectangle with
' a fixed colour, and a state-specific body is then filled over the rectangle inset by one pixel.
' The normal and pressed bodies derive their gradient shades from the colour passed to DrawTheme
' through nested SoftLightMix calls, while the focused, mouse-over and disabled bodies use fixed
' colours. DrawTheme also stores the image, layout and text-effects flag that both DrawText
' overloads forward to cUtils.DrawText, so it must run before them. The rectangle is set once, in
' the constructor.
Option Explicit On
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace CustomControl.Theme
Public Class WindowsXP
    ''' <summary>
    ''' Taken from DrawTheme's TextFX argument and forwarded by the DrawText overloads.
    ''' </summary>
    Dim TextEffects As Boolean
    ''' <summary>
    ''' Colour from DrawTheme; only DrawButtonBody and DrawDownButtonBody read it.
    ''' </summary>
    Private ThemeColor As Color
    ''' <summary>
    ''' Bounds fixed at construction; the base and every body are laid out relative to it.
    ''' </summary>
    Private My As Rectangle
    Private m_ImageLayout As ImagePosition
    Private m_Image As Image
    Private m_bOutLineIfDown As Boolean
    Public Sub New(ByVal Owner As Rectangle)
        My = Owner
    End Sub
    ''' <summary>
    ''' Base layer over the full rectangle: one fixed colour for the disabled state and another for
    ''' all other states. The body drawn next is inset by one pixel, so the base shows only around
    ''' its edge.
    ''' </summary>
    Private Sub DrawBase(ByVal e As Graphics, ByVal state As States)
        Dim b As Brush
        If state = States.Disabled Then
            b = New SolidBrush(Color.FromArgb(201, 199, 186))
        Else
            b = New SolidBrush(Color.FromArgb(0, 60, 116))
        End If
        FillRoundedRectangle(b, 2, New Rectangle(My.Left, My.Top, My.Width, My.Height), e)
        b.Dispose()
    End Sub
    ''' <summary>
    ''' Disabled body: a single solid fill inset one pixel, with no gradient and no use of
    ''' ThemeColor.
    ''' </summary>
    Private Sub DrawDisabledButtonBody(ByVal e As Graphics)
        If My.Height - 5 < 1 OrElse My.Width - 5 < 1 Then Exit Sub
        Dim b As SolidBrush = New SolidBrush(Color.FromArgb(245, 244, 234))
        FillRoundedRectangle(b, 1, New Rectangle(My.Left + 1, My.Top + 1, My.Width - 2, My.Height - 2), e)
        b.Dispose()
    End Sub
    ''' <summary>
    ''' Focused body in two layers. The first is a vertical gradient inset one pixel, with one-pixel
    ''' lines on its top row (Top+1) and bottom row (Top+Height-2). The second is an inner face
    ''' inset three pixels, so those lines and a two-pixel band of the first layer stay uncovered
    ''' around the face.
    ''' </summary>
    Private Sub DrawFocusButtonBody(ByVal e As Graphics)
        If My.Height - 5 < 1 OrElse My.Width - 5 < 1 Then Exit Sub
        Dim gr As LinearGradientBrush
        Dim cblend As New ColorBlend
        Dim StartLeft As New Pen(Color.FromArgb(206, 231, 255))
        Dim StartRight As New Pen(Color.FromArgb(105, 130, 238))
        Dim cFill1, cFill2, cFill3 As Color
        cFill1 = Color.FromArgb(194, 219, 255)
        cFill2 = Color.FromArgb(140, 180, 242)
        gr = New LinearGradientBrush(New Point(My.Left, My.Top + 1), New Point(My.Left, My.Top + My.Height - 1), cFill1, cFill2)
        gr.GammaCorrection = True
        FillRoundedRectangle(gr, 1, New Rectangle(My.Left + 1, My.Top + 1, My.Width - 2, My.Height - 2), e)
        e.DrawLine(StartLeft, My.Left + 2, My.Top + 1, My.Left + My.Width - 3, My.Top + 1)
        e.DrawLine(StartRight, My.Left + 2, My.Top + My.Height - 2, My.Left + My.Width - 3, My.Top + My.Height - 2)
        cFill1 = Color.FromArgb(255, 255, 255)
        cFill2 = Color.FromArgb(244, 242, 232)
        cFill3 = Color.FromArgb(220, 215, 203)
        ' The first gradient brush is disposed before the variable is reused for the inner face.
        gr.Dispose()
        gr = New LinearGradientBrush(New Point(My.Left, My.Top + 1), New Point(My.Left, My.Top + My.Height - 1), cFill1, cFill3)
        cblend.Colors = {cFill1, cFill2, cFill3}
        ' Positions are fractions of the gradient axis from Top+1 to Top+Height-1. The face blends
        ' from cFill1 to cFill2 over most of its height and reaches cFill3 only near the bottom;
        ' for Height 25 the middle stop is at 20/25 = 0.8.
        cblend.Positions = {0.0F, (My.Height - 5) / My.Height, 1.0F}
        gr.InterpolationColors = cblend
        gr.GammaCorrection = True
        e.FillRectangle(gr, My.Left + 3, My.Top + 3, My.Width - 6, My.Height - 6)
        gr.Dispose()
        StartLeft.Dispose()
        StartRight.Dispose()
    End Sub
    ''' <summary>
    ''' Pressed body: the three shades come from ThemeColor, each mixed with black and then twice
    ''' with white, and the weights step down by ten from cFill1 to cFill3. The gradient runs
    ''' diagonally from the top-left corner to the bottom-right corner of the rectangle.
    ''' </summary>
    Private Sub DrawDownButtonBody(ByVal e As Graphics)
        If My.Height - 5 < 1 OrElse My.Width - 5 < 1 Then Exit Sub
        Dim gr As LinearGradientBrush
        Dim cblend As New ColorBlend
        Dim cFill1, cFill2, cFill3 As Color
        cFill1 = SoftLightMix(SoftLightMix(SoftLightMix(ThemeColor, Color.Black, 60), Color.White, 100), Color.White, 60)
        cFill2 = SoftLightMix(SoftLightMix(SoftLightMix(ThemeColor, Color.Black, 50), Color.White, 90), Color.White, 50)
        cFill3 = SoftLightMix(SoftLightMix(SoftLightMix(ThemeColor, Color.Black, 40), Color.White, 80), Color.White, 40)
        gr = New LinearGradientBrush(New Point(My.Left, My.Top + 1), New Point(My.Left + My.Width, My.Height + My.Top - 1), cFill1, cFill3)
        cblend.Colors = {cFill1, cFill2, cFill2, cFill3}
        ' Four stops keep cFill2 flat between 4/Height and (Height-5)/Height, so cFill1 and cFill3
        ' appear only in thin bands at the two ends. For Height 25 the flat span runs from 0.16 to
        ' 0.8.
        cblend.Positions = {0.0F, CSng(4 / My.Height), CSng((My.Height - 5) / My.Height), 1.0F}
        gr.InterpolationColors = cblend
        gr.GammaCorrection = True
        FillRoundedRectangle(gr, 1, New Rectangle(My.Left + 1, My.Top + 1, My.Width - 2, My.Height - 2), e)
        gr.Dispose()
    End Sub
    ''' <summary>
    ''' Mouse-over body with the same two-layer layout as DrawFocusButtonBody, but with a different
    ''' fixed colour pair for the outer gradient and its edge lines; the inner face colours are the
    ''' same.
    ''' </summary>
    Private Sub DrawOverButtonBody(ByVal e As Graphics)
        If My.Height - 5 < 1 OrElse My.Width - 5 < 1 Then Exit Sub
        Dim gr As LinearGradientBrush
        Dim cblend As New ColorBlend
        Dim StartLeft As New Pen(Color.FromArgb(255, 240, 207))
        Dim StartRight As New Pen(Color.FromArgb(229, 151, 0))
        Dim cFill1, cFill2, cFill3 As Color
        cFill1 = Color.FromArgb(255, 218, 140)
        cFill2 = Color.FromArgb(255, 184, 52)
        gr = New LinearGradientBrush(New Point(My.Left, My.Top + 1), New Point(My.Left, My.Top + My.Height - 1), cFill1, cFill2)
        gr.GammaCorrection = True
        FillRoundedRectangle(gr, 1, New Rectangle(My.Left + 1, My.Top + 1, My.Width - 2, My.Height - 2), e)
        e.DrawLine(StartLeft, My.Left + 2, My.Top + 1, My.Left + My.Width - 3, My.Top + 1)
        e.DrawLine(StartRight, My.Left + 2, My.Top + My.Height - 2, My.Left + My.Width - 3, My.Top + My.Height - 2)
        cFill1 = Color.FromArgb(255, 255, 255)
        cFill2 = Color.FromArgb(244, 242, 232)
        cFill3 = Color.FromArgb(220, 215, 203)
        gr.Dispose()
        gr = New LinearGradientBrush(New Point(My.Left, My.Top + 1), New Point(My.Left, My.Top + My.Height - 1), cFill1, cFill3)
        cblend.Colors = {cFill1, cFill2, cFill3}
        ' Same middle stop as the focused face, (Height-5)/Height; for Height 30 that is 25/30,
        ' about 0.83.
        cblend.Positions = {0.0F, (My.Height - 5) / My.Height, 1.0F}
        gr.InterpolationColors = cblend
        gr.GammaCorrection = True
        e.FillRectangle(gr, My.Left + 3, My.Top + 3, My.Width - 6, My.Height - 6)
        gr.Dispose()
        StartLeft.Dispose()
        StartRight.Dispose()
    End Sub

    ''' <summary>
    ''' Normal body: the same three derived shades and diagonal gradient as the pressed body, but
    ''' with three stops, so the blend reaches cFill2 only at (Height-5)/Height, which is 0.8 for
    ''' Height 25.
    ''' </summary>
    Private Sub DrawButtonBody(ByVal e As Graphics)
        If My.Height - 5 < 1 OrElse My.Width - 5 < 1 Then Exit Sub
        Dim gr As LinearGradientBrush
        Dim cblend As New ColorBlend
        Dim cFill1, cFill2, cFill3 As Color
        Dim bp As Pen
        cFill1 = SoftLightMix(SoftLightMix(SoftLightMix(ThemeColor, Color.Black, 60), Color.White, 100), Color.White, 60)
        cFill2 = SoftLightMix(SoftLightMix(SoftLightMix(ThemeColor, Color.Black, 50), Color.White, 90), Color.White, 50)
        cFill3 = SoftLightMix(SoftLightMix(SoftLightMix(ThemeColor, Color.Black, 40), Color.White, 80), Color.White, 40)
        gr = New LinearGradientBrush(New Point(My.Left, My.Top + 1), New Point(My.Left + My.Width, My.Height + My.Top - 1), cFill1, cFill3)
        cblend.Colors = {cFill1, cFill2, cFill3}
        cblend.Positions = {0.0F, CSng((My.Height - 5) / My.Height), 1.0F}
        gr.InterpolationColors = cblend
        gr.GammaCorrection = True
        bp = New Pen(cFill3)
        FillRoundedRectangle(gr, 1, New Rectangle(My.Left + 1, My.Top + 1, My.Width - 2, My.Height - 2), e)
        ' A short vertical stroke in cFill3 at column Left+Width-2, from row Top+Height-2 up to
        ' Top+Height-3, at the body's bottom-right corner.
        e.DrawLine(bp, My.Left + My.Width - 2, My.Top + My.Height - 2, My.Left + My.Width - 2, My.Top + My.Height - 3)
        gr.Dispose()
        bp.Dispose()
    End Sub
    ''' <summary>
    ''' In this class the colour argument comes before the text-effects flag. The method stores its
    ''' arguments for later DrawText calls, draws the base, and then draws the body for the state.
    ''' Any exception is caught and ignored, so a failed paint returns normally and leaves what was
    ''' drawn up to that point.
    ''' </summary>
    Public Sub DrawTheme(ByVal e As Graphics, ByVal state As States, ByVal tcolor As Color, ByVal TextFX As Boolean, ByVal imgLayout As ImagePosition, ByVal objImage As Image, ByVal bOutLineIfDown As Boolean)
        Try
            m_Image = objImage
            m_ImageLayout = imgLayout
            m_bOutLineIfDown = bOutLineIfDown
            ' Must be assigned before any body method runs, because the normal and pressed bodies
            ' build their shades from it.
            ThemeColor = tcolor
            DrawBase(e, state)
            TextEffects = TextFX
            If state = States.Normal Then
                DrawButtonBody(e)
            ElseIf state = States.Focused Then
                DrawFocusButtonBody(e)
            ElseIf state = States.MouseOver Then
                DrawOverButtonBody(e)
            ElseIf state = States.MouseDown Then
                DrawDownButtonBody(e)
                ' Drawn after the pressed body so it lies on top; the path is inset two pixels and
                ' the 3-pixel pen straddles it.
                If m_bOutLineIfDown Then
                    Dim objPen As New Pen(Color.Yellow)
                    objPen.Width = 3
                    e.DrawRectangle(objPen, New Rectangle(My.X + 2, My.Y + 2, My.Width - 4, My.Height - 4))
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
    ''' Calls cUtils.DrawText with the constructor rectangle and with the image, layout and
    ''' text-effects flag saved by the last DrawTheme call.
    ''' </summary>
    Public Sub DrawText(ByVal e As Graphics, ByVal s As States, ByVal text As String, ByVal font As Font, ByVal forecolor As Color, ByVal bSizeToFit As Boolean, ByVal szBottomLeft As String, ByVal szBottomRight As String, ByVal eTextPosition As TextAlignment, ByVal arrTopLeftIcons As ArrayList, ByVal arrTopRightQtys As ArrayList)

        cUtils.DrawText(m_Image, m_ImageLayout, e, s, text, font, forecolor, bSizeToFit, My, TextEffects, szBottomLeft, szBottomRight, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
    End Sub

    ''' <summary>
    ''' Identical to the other overload apart from also forwarding szTopLeftText as the last
    ''' argument.
    ''' </summary>
    Public Sub DrawText(ByVal e As Graphics, ByVal s As States, ByVal text As String, ByVal font As Font, ByVal forecolor As Color, ByVal bSizeToFit As Boolean, ByVal szBottomLeft As String, ByVal szBottomRight As String, ByVal eTextPosition As TextAlignment, ByVal arrTopLeftIcons As ArrayList, ByVal arrTopRightQtys As ArrayList, ByVal szTopLeftText As String)

        cUtils.DrawText(m_Image, m_ImageLayout, e, s, text, font, forecolor, bSizeToFit, My, TextEffects, szBottomLeft, szBottomRight, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)

    End Sub
End Class
End Namespace
