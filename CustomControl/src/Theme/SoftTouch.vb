' Paints a soft gradient button inside a rectangle fixed at construction, optionally with rounded
' corners, and hands the caption, image and corner text to cUtils.DrawText. DrawTheme stores the
' theme colour and text settings in fields, then picks a body painter by state. Only Normal and
' MouseDown paint a body; other states paint nothing. Each painter derives light, middle and dark
' shades from tc through modColorFunctions and fills a vertical gradient. The DrawText overloads
' read the image, layout and TextEffects fields left by DrawTheme, so they belong after it in a
' paint.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Namespace CustomControl.Theme
Public Class SoftTouch
    Dim My As Rectangle
    Dim TextEffects As Boolean
    Dim isFocused As Boolean
    ''' <summary>
    ''' DrawTheme sets this from themecolor before any painter runs; every shade calculation starts
    ''' from it.
    ''' </summary>
    Dim tc As Color 'Theme Color
    Dim m_ImageLayout As ImagePosition
    Dim m_Image As Image
    Dim m_bOutLineIfDown As Boolean
    ''' <summary>
    ''' Defaults to True, so DrawButtonBody uses FillRoundedRectangle unless RoundEdges is set
    ''' False. Only the Normal body reads it; the pressed body is always rounded.
    ''' </summary>
    Dim m_bRoundEdges As Boolean = True
    Public Property RoundEdges() As Boolean
        Get
            Return m_bRoundEdges
        End Get
        Set(ByVal value As Boolean)
            m_bRoundEdges = value
        End Set
    End Property

    Public Sub New(ByVal Owner As Rectangle)
        My = Owner
    End Sub
    ''' <summary>
    ''' Uses the same three shades as the Normal body but fills the full rectangle. It then adds a
    ''' dotted, half-transparent focus frame and a bevel: 64-alpha white on the top and left edges,
    ''' 26-alpha black on the bottom and right.
    ''' </summary>
    Private Sub DrawFocusButtonBody(e As Graphics)
        If (My.Height - 5) >= 1 AndAlso (My.Width - 5) >= 1 Then
            Dim lightcolor1 As Color = modColorFunctions.OverlayMix(modColorFunctions.OpacityMix(Color.White, tc, 55), Color.White, 60)
            Dim midcolor As Color = modColorFunctions.OpacityMix(Color.White, tc, 55)
            Dim darkcolor As Color = modColorFunctions.OpacityMix(Color.Black, midcolor, 15)
            Dim blend As New Drawing2D.ColorBlend()
            ' array of colors corresponding to positions in the gradient
            blend.Colors = {lightcolor1, midcolor, darkcolor}
            ' array of color positions
            blend.Positions = {0.0F, 0.5F, 1.0F}
            Dim gradientBrush As New LinearGradientBrush(New Point(My.Left, My.Top), New Point(0, My.Top + My.Height), lightcolor1, darkcolor)
            ' InterpolationColors replaces the two end colours given to the brush constructor. The
            ' stops at 0, 0.5 and 1 put midcolor exactly halfway down.
            gradientBrush.InterpolationColors = blend
            e.FillRectangle(gradientBrush, My.Left, My.Top, My.Width, My.Height)
            Dim FocusPen As New Pen(Color.FromArgb(128, Color.Black))
            FocusPen.DashStyle = Drawing.Drawing2D.DashStyle.Dot
            ' Inset 3 and shrunk 7: bounds (0,0,100,40) give the frame (3,3,93,33). Because
            ' DrawRectangle covers width plus one pixel, this leaves three clear pixels on every
            ' side.
            e.DrawRectangle(FocusPen, (My.Left + 3), (My.Top + 3), (My.Width - 7), (My.Height - 7))
            FocusPen.Dispose()
            Dim lightPen As New Pen(Color.FromArgb(64, Color.White))
            Dim darkPen = New Pen(Color.FromArgb(26, Color.Black))
            e.DrawLine(lightPen, My.Left, My.Top, My.Left + My.Width, My.Top)
            e.DrawLine(lightPen, My.Left, My.Top, My.Left, My.Top + My.Height)
            ' The bottom and right lines sit at Top+Height-1 and Left+Width-1, the last row and
            ' column inside the bounds.
            e.DrawLine(darkPen, My.Left, My.Top + My.Height - 1, My.Left + My.Width, My.Top + My.Height - 1)
            e.DrawLine(darkPen, My.Left + My.Width - 1, My.Top, My.Left + My.Width - 1, My.Top + My.Height)
            lightPen.Dispose()
            darkPen.Dispose()
            gradientBrush.Dispose()
        End If
    End Sub
    Private Sub DrawDownButtonBody(e As Graphics)
        If (My.Height - 5) >= 1 AndAlso (My.Width - 5) >= 1 Then
            ' Pressed shades mix tc with LightGray, where the Normal body starts from white and
            ' black.
            Dim lightcolor1 As Color = modColorFunctions.OverlayMix(modColorFunctions.OpacityMix(Color.LightGray, tc, 70), Color.LightGray, 20)
            Dim midcolor As Color = modColorFunctions.OpacityMix(Color.LightGray, tc, 50)
            Dim darkcolor As Color = modColorFunctions.OpacityMix(Color.LightGray, midcolor, 80)
            Dim blend As New Drawing2D.ColorBlend()
            ' array of colors corresponding to positions in the gradient
            blend.Colors = {lightcolor1, midcolor, darkcolor}
            ' array of color positions
            blend.Positions = {0.0F, 0.5F, 1.0F}
            Dim gradientBrush As New LinearGradientBrush(New Point(My.Left, My.Top), New Point(My.Left, My.Top + My.Height), Color.LightGray, Color.DarkGray)
            gradientBrush.InterpolationColors = blend
            ' The pressed face is filled one pixel in on each side and always with rounded
            ' corners, whatever RoundEdges says.
            modColorFunctions.FillRoundedRectangle(gradientBrush, 3, New Rectangle(My.Left + 1, My.Top + 1, (My.Width - 2), (My.Height - 2)), e)
            gradientBrush.Dispose()
        End If
    End Sub
    Private Sub DrawOverButtonBody(e As Graphics)
        If (My.Height - 5) >= 1 AndAlso (My.Width - 5) >= 1 Then
            ' Hover shades start from InvertColor(tc) mixed toward white, then are lightened and
            ' darkened for the two gradient ends. This gives a plain two-colour gradient with no
            ' middle stop.
            Dim midcolor As Color = modColorFunctions.OpacityMix(Color.White, modColorFunctions.OverlayMix(modColorFunctions.InvertColor(tc), Color.White, 25), 50)
            Dim lightcolor1 As Color = modColorFunctions.OverlayMix(midcolor, Color.White, 50)
            Dim darkcolor As Color = modColorFunctions.OverlayMix(midcolor, Color.Black, 15)
            Dim gradientBrush As New LinearGradientBrush(New Point(My.Left, My.Top), New Point(My.Left, My.Top + My.Height), lightcolor1, darkcolor)
            e.FillRectangle(gradientBrush, My.Left, My.Top, My.Width, My.Height)
            ' The 1-pixel border uses Width-1 and Height-1, so its right and bottom edges land on
            ' the last pixel inside the bounds.
            e.DrawRectangle(New Pen(modColorFunctions.OpacityMix(Color.Black, modColorFunctions.OverlayMix(tc, Color.Black, 75), 50)), My.Left, My.Top, My.Width - 1, My.Height - 1)
            'draw Focus
            If isFocused = True Then
                Dim FocusPen As New Pen(Color.FromArgb(128, Color.Black))
                FocusPen.DashStyle = Drawing.Drawing2D.DashStyle.Dot
                e.DrawRectangle(FocusPen, (My.Left + 3), (My.Top + 3), (My.Width - 7), (My.Height - 7))
                FocusPen.Dispose()
            End If
            gradientBrush.Dispose()
        End If
    End Sub
    Private Sub DrawButtonBody(e As Graphics)
        If (My.Height - 5) >= 1 AndAlso (My.Width - 5) >= 1 Then
            Dim lightcolor1 As Color = modColorFunctions.OverlayMix(modColorFunctions.OpacityMix(Color.White, tc, 55), Color.White, 60)
            Dim midcolor As Color = modColorFunctions.OpacityMix(Color.White, tc, 55)
            Dim darkcolor As Color = modColorFunctions.OpacityMix(Color.Black, midcolor, 15)
            Dim blend As New Drawing2D.ColorBlend()
            ' array of colors corresponding to positions in the gradient
            blend.Colors = {lightcolor1, midcolor, darkcolor}
            ' array of color positions
            blend.Positions = {0.0F, 0.5F, 1.0F}
            If My.Height > 0 AndAlso My.Width > 0 Then
                Dim gradientBrush As New LinearGradientBrush(New Point(My.Left, My.Top), New Point(My.Left, My.Top + My.Height), lightcolor1, darkcolor)
                gradientBrush.InterpolationColors = blend
                ' The grey gradient is filled first at full size and the themed gradient is
                ' painted one pixel in on top of it, leaving a 1-pixel grey rim. Reversing the
                ' order would cover the themed face.
                Dim backgradientBrush As New LinearGradientBrush(New Point(My.Left, My.Top), New Point(My.Left, My.Top + My.Height), Color.LightGray, Color.DarkGray)
                ' Both layers use the same corner style, so the rim follows the face's corners.
                If m_bRoundEdges Then
                    modColorFunctions.FillRoundedRectangle(backgradientBrush, 3, New Rectangle(My.Left, My.Top, My.Width, My.Height), e)
                    modColorFunctions.FillRoundedRectangle(gradientBrush, 3, New Rectangle(My.Left + 1, My.Top + 1, (My.Width - 2), (My.Height - 2)), e)
                Else
                    modColorFunctions.FillRectangle(backgradientBrush, New Rectangle(My.Left, My.Top, My.Width, My.Height), e)
                    modColorFunctions.FillRectangle(gradientBrush, New Rectangle(My.Left + 1, My.Top + 1, (My.Width - 2), (My.Height - 2)), e)
                End If
                gradientBrush.Dispose()
                backgradientBrush.Dispose()
            End If
        End If
    End Sub
    ''' <summary>
    ''' The arguments go into fields before the painters run, because the painters and the later
    ''' DrawText calls read those fields rather than taking parameters.
    ''' </summary>
    Public Sub DrawTheme(ByVal e As Graphics, ByVal state As States, ByVal textfx As Boolean, ByVal themecolor As Color, imgLayout As ImagePosition, objImage As Image, bOutLineIfDown As Boolean)
        Try
            m_Image = objImage
            m_ImageLayout = imgLayout
            m_bOutLineIfDown = bOutLineIfDown
            TextEffects = textfx
            Me.isFocused = True
            tc = themecolor
            Select Case state ' Which state ?
                Case States.Normal
                    DrawButtonBody(e)
                Case States.MouseDown
                    DrawDownButtonBody(e)

                    ' With bOutLineIfDown set, a 3-pixel yellow frame is drawn over the pressed
                    ' face at (X+2,Y+2,Width-4,Height-4). For example, 100x40 bounds give a 96x36
                    ' rectangle.
                    If m_bOutLineIfDown = True Then
                        Dim p As Pen
                        p = New Pen(Color.Yellow)
                        p.Width = 3
                        e.DrawRectangle(p, New Rectangle(My.X + 2, My.Y + 2, My.Width - 4, My.Height - 4))
                        p.Dispose()
                        p = Nothing
                    End If
            End Select
        Catch ex As Exception

        End Try
    End Sub

    'Puts the tags and text in to a Label
    '-----------------------------------------------
    Public Sub DrawText(ByVal e As Graphics, ByVal s As States, ByVal text As String, ByVal objFont As Font, ByVal forecolor As Color, ByVal bSizeToFit As Boolean, szBottomLeft As String, szBottomRight As String, ByVal eTextPosition As TextAlignment, ByVal arrTopLeftIcons As ArrayList, ByVal arrTopRightQtys As ArrayList)
        ' Calls the DrawText sub to put the text onto the theme
        cUtils.DrawText(m_Image, m_ImageLayout, e, s, text, objFont, forecolor, bSizeToFit, My, TextEffects, szBottomLeft, szBottomRight, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
    End Sub
    ''' <summary>
    ''' This overload also passes szTopLeftText through. Like the other, it draws with the image,
    ''' layout and TextEffects left by the last DrawTheme call.
    ''' </summary>
    Public Sub DrawText(e As Graphics, s As States, text As String, font As Font, forecolor As Color, bSizeToFit As Boolean, szBottomLeft As String, szBottomRight As String, eTextPosition As TextAlignment, arrTopLeftIcons As ArrayList, arrTopRightQtys As ArrayList, szTopLeftText As String)
        cUtils.DrawText(m_Image, m_ImageLayout, e, s, text, font, forecolor, bSizeToFit, My, TextEffects, szBottomLeft, szBottomRight, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
    End Sub

End Class
End Namespace
