' Paints a button's background for its current state onto a Graphics, using a bounds rectangle
' fixed when the object is built. DrawTheme stores the image, image layout, outline flag,
' text-effects flag and theme colour in fields, then paints a base layer and a state-specific
' body. DrawText reads those same fields, so DrawTheme must run earlier in the same paint for text
' and image to match the current settings. NoTheme's drawing helpers are empty, so it paints only
' the optional pressed outline; LiquidChromeXP builds layered rounded fills from the theme colour.
Imports System.Drawing.Drawing2D

Namespace CustomControl.Theme

#Region "Not Themed"
Public Class NoTheme


    ''' <summary>
    ''' Copied from the constructor argument; Rectangle is a value type, so later changes to the
    ''' caller's rectangle are not seen here and a new instance is needed for new bounds.
    ''' </summary>
    Private My As Rectangle
    Private TextEffects As Boolean
    Private ThemeColor As Color
    Private m_ImageLayout As ImagePosition
    Private m_Image As Image

    ''' <summary>
    ''' Set by DrawTheme on each call; when true, a pressed button gets a yellow outline.
    ''' </summary>
    Private m_bOutLineIfDown As Boolean

    Public Sub New(ByVal Owner As Rectangle)
        My = Owner
    End Sub


    ''' <summary>
    ''' Empty here, so a NoTheme button paints no base or body in any state.
    ''' </summary>
    Private Sub DrawBase(ByVal e As Graphics, ByVal state As States)
    End Sub

    Private Sub DrawDisabledButtonBody(ByVal e As Graphics)
    End Sub

    Private Sub DrawFocusButtonBody(ByVal e As Graphics)
    End Sub

    Private Sub DrawDownButtonBody(ByVal e As Graphics)
    End Sub

    Private Sub DrawButtonBody(ByVal e As Graphics)
    End Sub


    ''' <summary>
    ''' Any exception thrown while painting is caught and discarded, so the control keeps painting
    ''' with whatever was drawn before the failure.
    ''' </summary>
    Public Sub DrawTheme(ByVal e As Graphics, ByVal state As States, ByVal tcolor As Color, ByVal textfx As Boolean, ByVal imgLayout As ImagePosition, ByVal objImage As Image, ByVal bOutLineIfDown As Boolean)
        Try
            m_Image = objImage
            m_ImageLayout = imgLayout
            m_bOutLineIfDown = bOutLineIfDown
            DrawBase(e, state)
            TextEffects = textfx
            ThemeColor = tcolor
            Select Case state
                Case States.Normal
                    DrawButtonBody(e)
                Case States.MouseDown 'Active
                    DrawDownButtonBody(e)

                    ' The rectangle is inset by 2 on each side. For bounds (0,0,100,40) it is
                    ' (2,2,96,36), and the 3-pixel pen straddles that path.
                    If m_bOutLineIfDown Then
                        Dim pp As New Pen(System.Drawing.Color.Yellow)
                        pp.Width = 3
                        e.DrawRectangle(pp, New Rectangle(My.X + 2, My.Y + 2, My.Width - 4, My.Height - 4))
                        pp.Dispose()
                        pp = Nothing
                    End If
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Forwards to cUtils.DrawText with the image, layout and text-effects values stored by the
    ''' last DrawTheme call, plus the fixed bounds.
    ''' </summary>
    Public Sub DrawText(ByVal e As Graphics,
                        ByVal s As States,
                        ByVal text As String,
                        ByVal font As Font,
                        ByVal forecolor As Color,
                        ByVal bSizeToFit As Boolean,
                        ByVal szBottomLeft As String,
                        ByVal szBottomRight As String,
                        ByVal eTextPosition As TextAlignment,
                        ByVal arrTopLeftIcons As System.Collections.ArrayList,
                        ByVal arrTopRightQtys As System.Collections.ArrayList
            )
        cUtils.DrawText(m_Image, m_ImageLayout, e, s, text, font, forecolor, bSizeToFit, My, TextEffects, szBottomLeft, szBottomRight, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
    End Sub

    ''' <summary>
    ''' Same as the overload above, but also passes szTopLeftText through to cUtils.DrawText.
    ''' </summary>
    Public Sub DrawText(ByVal e As Graphics,
                        ByVal s As States,
                        ByVal text As String,
                        ByVal font As Font,
                        ByVal forecolor As Color,
                        ByVal bSizeToFit As Boolean,
                        ByVal szBottomLeft As String,
                        ByVal szBottomRight As String,
                        ByVal eTextPosition As TextAlignment,
                        ByVal arrTopLeftIcons As System.Collections.ArrayList,
                        ByVal arrTopRightQtys As System.Collections.ArrayList,
                        ByVal szTopLeftText As String
            )
        cUtils.DrawText(m_Image, m_ImageLayout, e, s, text, font, forecolor, bSizeToFit, My, TextEffects, szBottomLeft, szBottomRight, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
    End Sub

End Class
#End Region

#Region "Office 2007"

#Region "Liquid Chrome XP"

Public Class LiquidChromeXP

    ''' <summary>
    ''' Bounds for every fill in this class, fixed at construction like NoTheme's.
    ''' </summary>
    Private My As Rectangle
    Private TextEffects As Boolean
    Private ThemeColor As Color
    Private m_ImageLayout As ImagePosition
    Private m_Image As Image

    Private m_bOutLineIfDown As Boolean

    Public Sub New(ByVal Owner As Rectangle)
        My = Owner
    End Sub

    ''' <summary>
    ''' Fills the whole bounds with one rounded layer that the state body then covers, inset by one
    ''' pixel. Disabled gets a fixed colour; every other state mixes black with the theme colour at
    ''' 45, so ThemeColor must already be set.
    ''' </summary>
    Private Sub DrawBase(ByVal e As Graphics, ByVal state As States)
        Dim BrushBase As Brush
        If state = States.Disabled Then
            BrushBase = New SolidBrush(Color.FromArgb(201, 199, 186))
        Else
            BrushBase = New SolidBrush(OpacityMix(Color.Black, ThemeColor, 45))
        End If
        FillRoundedRectangle(BrushBase, 4, New Rectangle(My.Left, My.Top, My.Width, My.Height), e)
        BrushBase.Dispose()
    End Sub

    Private Sub DrawDisabledButtonBody(ByVal e As Graphics)
        ' Bodies are drawn only when both height and width are at least 6. A 5-pixel button fails
        ' the test and keeps just the base, which avoids zero or negative inner rectangles such as
        ' Width - 6.
        If My.Height - 5 >= 1 AndAlso My.Width - 5 >= 1 Then
            Dim Fill As New SolidBrush(Color.FromArgb(245, 244, 234))
            FillRoundedRectangle(Fill, 3, New Rectangle(My.Left + 1, My.Top + 1, My.Width - 2, My.Height - 2), e)
            Fill.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Stacks four layers, each inset further: light blue at inset 1, dark blue at inset 2,
    ''' brighter blue at inset 2 but one pixel narrower, then a vertical gradient at inset 3.
    ''' </summary>
    Private Sub DrawFocusButtonBody(ByVal e As Graphics)
        If My.Height - 5 >= 1 AndAlso My.Width - 5 >= 1 Then
            Dim ColorsHot As New ColorBlend
            'Artwork
            Dim Fill As New SolidBrush(Color.FromArgb(153, 214, 255))
            FillRoundedRectangle(Fill, 3, New Rectangle(My.Left + 1, My.Top + 1, My.Width - 2, My.Height - 2), e)
            Fill.Dispose()
            Dim Fill2 As New SolidBrush(Color.FromArgb(0, 122, 204))
            FillRoundedRectangle(Fill2, 3, New Rectangle(My.Left + 2, My.Top + 2, My.Width - 3, My.Height - 3), e)
            Fill2.Dispose()
            Dim Fill3 As New SolidBrush(Color.FromArgb(0, 153, 255))
            FillRoundedRectangle(Fill3, 2, New Rectangle(My.Left + 2, My.Top + 2, My.Width - 4, My.Height - 4), e)
            Fill3.Dispose()
            Dim HotTop As Color = Color.FromArgb(238, 240, 241)
            Dim HotBottom As Color = Color.FromArgb(206, 209, 214)
            Dim HotEnd As Color = Color.White
            Dim HotGradient As New LinearGradientBrush(New Point(My.Left, My.Top + 1), New Point(My.Left, My.Height - 1), HotTop, HotBottom)
            ' Three-stop blend: the top colour at 0, the bottom colour at 75 percent, then white
            ' at the very end. This replaces the two colours given to the brush constructor.
            ColorsHot.Colors = {HotTop, HotBottom, HotEnd}
            ColorsHot.Positions = {0.0F, 0.75F, 1.0F}
            HotGradient.InterpolationColors = ColorsHot
            HotGradient.GammaCorrection = True
            FillRoundedRectangle(HotGradient, 1, New Rectangle(My.Left + 3, My.Top + 3, My.Width - 6, My.Height - 6), e)
            HotGradient.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Pressed look: a grey ring, a white layer, then a diagonal gradient between the theme colour
    ''' darkened by 8 and by 10.
    ''' </summary>
    Private Sub DrawDownButtonBody(ByVal e As Graphics)
        If My.Height - 5 >= 1 AndAlso My.Width - 5 >= 1 Then
            Dim Fill As New SolidBrush(Color.FromArgb(137, 141, 146))
            FillRoundedRectangle(Fill, 3, New Rectangle(My.Left + 1, My.Top + 1, My.Width - 2, My.Height - 2), e)
            Fill.Dispose()
            Dim Fill2 As New SolidBrush(Color.FromArgb(255, 255, 255))
            ' Width - 3 against the next fill's Width - 4 leaves about one pixel of white showing
            ' along the right and bottom edges.
            FillRoundedRectangle(Fill2, 3, New Rectangle(My.Left + 2, My.Top + 2, My.Width - 3, My.Height - 3), e)
            Fill2.Dispose()
            Dim TopGradient1 As Color = DarkenColour(ThemeColor, 8)
            Dim TopGradient2 As Color = DarkenColour(ThemeColor, 10)
            ' The gradient is laid out over the Width - 3 rectangle while the fill below uses
            ' Width - 4, so the far end of the gradient falls just outside the painted area.
            Dim centerBrush As New Drawing2D.LinearGradientBrush(New Rectangle(My.Left + 2, My.Top + 2, My.Width - 3, My.Height - 3),
                                                             TopGradient1, TopGradient2, LinearGradientMode.BackwardDiagonal)
            centerBrush.GammaCorrection = True
            FillRoundedRectangle(centerBrush, 1, New Rectangle(My.Left + 2, My.Top + 2, My.Width - 4, My.Height - 4), e)
            centerBrush.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Normal look: a white ring, a flat layer mixed from the theme colour, then a diagonal
    ''' gradient from that same mix to a lighter one.
    ''' </summary>
    Private Sub DrawButtonBody(ByVal e As Graphics)
        If My.Height - 5 >= 1 AndAlso My.Width - 5 >= 1 Then
            Dim Fill As New SolidBrush(Color.White)
            FillRoundedRectangle(Fill, 3, New Rectangle(My.Left + 1, My.Top + 1, My.Width - 2, My.Height - 2), e)
            Fill.Dispose()
            ' This nested mix is the same one used for centerBrushTop, so the gradient starts
            ' flush with this flat layer.
            Dim Fill2 As New SolidBrush(SoftLightMix(SoftLightMix(SoftLightMix(ThemeColor, Color.Black, 60), Color.White, 100), Color.White, 60))
            FillRoundedRectangle(Fill2, 3, New Rectangle(My.Left + 2, My.Top + 2, My.Width - 3, My.Height - 3), e)
            Fill2.Dispose()
            Dim centerBrushTop As Color = SoftLightMix(SoftLightMix(SoftLightMix(ThemeColor, Color.Black, 60), Color.White, 100), Color.White, 60)
            ' It uses the same mixing steps as the top colour but with smaller amounts (30, 50, 30
            ' instead of 60, 100, 60), which gives the other end of the gradient.
            Dim centerBrushBottom As Color = SoftLightMix(SoftLightMix(SoftLightMix(ThemeColor, Color.Black, 30), Color.White, 50), Color.White, 30)
            Dim centerBrush As New Drawing2D.LinearGradientBrush(New Rectangle(My.Left + 2, My.Top + 2, My.Width - 3, My.Height - 3),
                                                                 centerBrushTop, centerBrushBottom, LinearGradientMode.BackwardDiagonal)
            centerBrush.GammaCorrection = True
            FillRoundedRectangle(centerBrush, 2, New Rectangle(My.Left + 2, My.Top + 2, My.Width - 4, My.Height - 4), e)
            centerBrush.Dispose()
        End If
    End Sub

    Public Sub DrawTheme(ByVal e As Graphics, ByVal state As States, ByVal tcolor As Color, ByVal textfx As Boolean, ByVal imgLayout As ImagePosition, ByVal objImage As Image, ByVal bOutLineIfDown As Boolean)
        Try
            m_Image = objImage
            m_ImageLayout = imgLayout
            m_bOutLineIfDown = bOutLineIfDown
            ' Assigned before DrawBase so the base uses this call's colour. Otherwise it would use
            ' the previous call's colour, or the default Color value on the first paint.
            TextEffects = textfx
            ThemeColor = tcolor
            DrawBase(e, state)

            ' Only Normal and MouseDown add a body; every other state, including Disabled, shows
            ' just the base layer.
            Select Case state
                Case States.Normal
                    DrawButtonBody(e)
                Case States.MouseDown 'Active
                    DrawDownButtonBody(e)
                    ' Uses the same 3-pixel yellow outline, inset by 2, as NoTheme, drawn after
                    ' the pressed body so it sits on top.
                    If m_bOutLineIfDown Then
                        Dim pp As New Pen(System.Drawing.Color.Yellow)
                        pp.Width = 3
                        e.DrawRectangle(pp, New Rectangle(My.X + 2, My.Y + 2, My.Width - 4, My.Height - 4))
                        pp.Dispose()
                        pp = Nothing
                    End If
            End Select
        Catch ex As Exception
        End Try
    End Sub

    Public Sub DrawText(ByVal e As Graphics,
                        ByVal s As States,
                        ByVal text As String,
                        ByVal font As Font,
                        ByVal forecolor As Color,
                        ByVal bSizeToFit As Boolean,
                        ByVal szBottomLeft As String,
                        ByVal szBottomRight As String,
                        ByVal eTextPosition As TextAlignment,
                        ByVal arrTopLeftIcons As System.Collections.ArrayList,
                        ByVal arrTopRightQtys As System.Collections.ArrayList
            )
        ' Reads the fields set by DrawTheme, so calling it before DrawTheme in a paint uses the
        ' previous paint's image, layout and text-effects values.
        cUtils.DrawText(m_Image, m_ImageLayout, e, s, text, font, forecolor, bSizeToFit, My, TextEffects, szBottomLeft, szBottomRight, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
    End Sub
    Public Sub DrawText(ByVal e As Graphics,
                        ByVal s As States,
                        ByVal text As String,
                        ByVal font As Font,
                        ByVal forecolor As Color,
                        ByVal bSizeToFit As Boolean,
                        ByVal szBottomLeft As String,
                        ByVal szBottomRight As String,
                        ByVal eTextPosition As TextAlignment,
                        ByVal arrTopLeftIcons As System.Collections.ArrayList,
                        ByVal arrTopRightQtys As System.Collections.ArrayList,
                        ByVal szTopLeftText As String
            )
        ' This overload differs from the one above only by passing szTopLeftText on to
        ' cUtils.DrawText.
        cUtils.DrawText(m_Image, m_ImageLayout, e, s, text, font, forecolor, bSizeToFit, My, TextEffects, szBottomLeft, szBottomRight, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
    End Sub

End Class
#End Region

#End Region
End Namespace
