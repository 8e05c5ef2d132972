' Paints a glossy, rounded-corner button face into a rectangle fixed at construction. DrawTheme
' stores the per-paint inputs (state, theme colour, image, layout, outline flag) in fields, then
' layers the background fill, glow, outer stroke and inner stroke in that order, with a yellow
' outline on top when pressed. Every outline comes from RoundRect using CornerRadius and the
' stored rectangle. DrawText hands the image, layout and text-effects flag that DrawTheme last
' stored to cUtils.DrawText, so DrawTheme should run first in each paint for text to match.
Imports System.Drawing.Drawing2D

Namespace CustomControl.Theme
Public Class VistaTheme

    ''' <summary>
    ''' Owner bounds that all geometry is derived from; only the constructor sets it, so a resized
    ''' owner needs a new instance.
    ''' </summary>
    Private My As Rectangle
    Dim m_TextEffects As Boolean, m_isFocused As Boolean, m_tc As Color
    Dim m_ImageLayout As ImagePosition, m_Image As Image, m_State As States
    Dim m_CornerRadius As Integer = 8, m_GlowAlpha As Integer = 0
    Dim m_GlowColor As Color = Color.FromArgb(141, 189, 255), m_ImageSize As Size = New Size(24, 24)
    Dim m_BaseColor As Color = Color.Transparent, m_HighlightColor As Color = Color.White
    Dim m_bOutLineIfDown As Boolean

    Private m_bIgnoreAlpha As Boolean

    Public Property IgnoreAlpha() As Boolean
        Get
            Return m_bIgnoreAlpha
        End Get
        Set(ByVal value As Boolean)
            m_bIgnoreAlpha = value
        End Set
    End Property

    Public Property HighlightColor() As Color
        Get
            Return m_HighlightColor
        End Get
        Set(ByVal value As Color)
            m_HighlightColor = value
        End Set
    End Property

    Public Property GlowColor() As Color
        Get
            Return m_GlowColor
        End Get
        Set(ByVal value As Color)
            m_GlowColor = value
        End Set
    End Property

    Public Property BaseColor() As Color
        Get
            Return m_BaseColor
        End Get
        Set(ByVal value As Color)
            m_BaseColor = value
        End Set
    End Property

    Public Property ImageSize() As Size
        Get
            Return m_ImageSize
        End Get
        Set(ByVal value As Size)
            m_ImageSize = value
        End Set
    End Property

    Public Property CornerRadius() As Integer
        Get
            Return m_CornerRadius
        End Get
        Set(ByVal value As Integer)
            m_CornerRadius = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a closed-looking outline with a separate radius per corner: r1 top-left, r2
    ''' top-right, r3 bottom-right, r4 bottom-left. Each corner is a Bezier whose middle control
    ''' points sit on the sharp corner, giving a rounded arc; a radius of 0 yields a square corner.
    ''' For (0,0,100,40) with radius 8 the top edge runs from (8,0) to (92,0).
    ''' </summary>
    Private Function RoundRect( _
    ByVal r As RectangleF, _
    ByVal r1 As Single, ByVal r2 As Single, _
    ByVal r3 As Single, ByVal r4 As Single) As  _
    System.Drawing.Drawing2D.GraphicsPath

        Dim x As Single = r.X
        Dim y As Single = r.Y
        Dim w As Single = r.Width
        Dim h As Single = r.Height

        Dim p As New GraphicsPath
        p.AddBezier(x, y + r1, x, y, x + r1, y, x + r1, y)
        p.AddLine(x + r1, y, x + w - r2, y)
        p.AddBezier(x + w - r2, y, (x + w), y, (x + w), y + r2, (x + w), y + r2)
        p.AddLine((x + w), y + r2, (x + w), y + h - r3)
        p.AddBezier((x + w), y + h - r3, (x + w), (y + h), (x + w) - r3, (y + h), (x + w) - r3, (y + h))
        p.AddLine((x + w) - r3, (y + h), x + r4, (y + h))
        p.AddBezier(x + r4, (y + h), x, (y + h), x, (y + h) - r4, x, (y + h) - r4)
        p.AddLine(x, (y + h) - r4, x, y + r1)
        Return p
    End Function

    Public Sub New(ByVal Owner As Rectangle)
        My = Owner
    End Sub

    ''' <summary>
    ''' Draws the highlight-coloured line one pixel inside the outer stroke: for a 100x40 owner at
    ''' the origin it spans (1,1) to (98,38), while the outer stroke spans (0,0) to (99,39).
    ''' </summary>
    Private Sub DrawInnerStroke(ByVal g As Graphics)
        Dim r As Rectangle = My
        r.X = r.X + 1
        r.Y = r.Y + 1
        r.Width = r.Width - 3
        r.Height = r.Height - 3
        Using myPath As GraphicsPath = RoundRect(r, CornerRadius, CornerRadius, CornerRadius, CornerRadius)
            Using p As New Pen(HighlightColor)
                g.DrawPath(p, myPath)
            End Using
        End Using
    End Sub

    Private Sub DrawOuterStroke(ByVal g As Graphics)
        Dim r As Rectangle = My
        ' Shrinking by one keeps the right and bottom pen pixels inside the owner rectangle.
        r.Width = r.Width - 1
        r.Height = r.Height - 1
        Using myPath As GraphicsPath = RoundRect(r, CornerRadius, CornerRadius, CornerRadius, CornerRadius)
            Using p As New Pen(m_tc)
                g.DrawPath(p, myPath)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' BaseColor (transparent by default) is filled first, then the theme colour on top of it with
    ''' partial alpha so the base shows through.
    ''' </summary>
    Private Sub DrawBackground(ByVal g As Graphics)
        Dim alpha As Integer = 255
        If Not IgnoreAlpha Then
            ' A pressed button gets alpha 204, any other state 190; IgnoreAlpha forces a fully
            ' opaque 255.
            alpha = CType(IIf(m_State = States.MouseDown, 204, 190), Integer)
        End If

        Dim r As Rectangle = My
        r.Width = r.Width - 1
        r.Height = r.Height - 1
        Using myPath As GraphicsPath = RoundRect(r, CornerRadius, CornerRadius, CornerRadius, CornerRadius)
            Using sb As New SolidBrush(BaseColor)
                g.FillPath(sb, myPath)
            End Using
            SetClip(g)
            g.ResetClip()
            Using sb2 As New SolidBrush(Color.FromArgb(alpha, m_tc))
                g.FillPath(sb2, myPath)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Fills the top half with a vertical fade of HighlightColor; the bottom corners get radius 0
    ''' so the band meets the middle with a straight edge.
    ''' </summary>
    Private Sub DrawHighlight(ByVal g As Graphics)

        Dim alpha As Integer = 255
        If Not IgnoreAlpha Then
            ' A normal state fades from 150 to 50 (alpha / 3), a pressed state from 60 to 20,
            ' giving a duller sheen when pressed.
            alpha = CType(IIf(m_State = States.MouseDown, 60, 150), Integer)
        End If

        Dim r As New Rectangle(My.Left, My.Top, My.Width, My.Height / 2)
        Using myPath As GraphicsPath = RoundRect(CType(r, RectangleF), CornerRadius, CornerRadius, 0, 0),
                lgBrush As LinearGradientBrush = New LinearGradientBrush(myPath.GetBounds(),
                Color.FromArgb(alpha, HighlightColor), Color.FromArgb(alpha / 3, HighlightColor), LinearGradientMode.Vertical)
            g.FillPath(lgBrush, myPath)
        End Using
    End Sub

    ''' <summary>
    ''' Adds a soft radial glow clipped to the inner rounded shape; it is skipped entirely while the
    ''' button is pressed.
    ''' </summary>
    Private Sub DrawGlow(ByVal g As Graphics)

        If m_State = States.MouseDown Then Exit Sub
        SetClip(g)

        Using gp As GraphicsPath = New GraphicsPath
            ' The ellipse starts at the graphics origin rather than at My.Left/My.Top; for a
            ' 100x40 owner it is (-5,10,111,51), so its centre sits low and the glow brightens the
            ' lower half.
            Dim x As Single = -5
            Dim y As Single = My.Height / 2 - 10
            Dim w As Single = (My.Width + 11)
            Dim h As Single = (My.Height + 11)
            gp.AddEllipse(x, y, w, h)

            Using pthGrBrush As PathGradientBrush = New PathGradientBrush(gp)
                ' The centre uses m_GlowAlpha and the edge is fully transparent, so the glow fades
                ' out toward the ellipse boundary.
                pthGrBrush.CenterColor = Color.FromArgb(m_GlowAlpha, GlowColor)
                pthGrBrush.SurroundColors = New Color() {Color.FromArgb(0, GlowColor)}
                g.FillPath(pthGrBrush, gp)
            End Using
        End Using
        ' Clears the clip so later strokes are not confined to the inner shape.
        g.ResetClip()
    End Sub

    Private Sub DrawImage(ByVal g As Graphics)
        If m_Image Is Nothing Then Exit Sub
        ' Default placement is 8 pixels in from the top-left; the layouts below centre the image
        ' vertically instead.
        Dim rc As Rectangle = New Rectangle(My.Left + 8, My.Top + 8, ImageSize.Width, ImageSize.Height)
        Select Case m_ImageLayout
            Case ImagePosition.LeftOfText
                ' For a 40-high owner and a 24x24 image, y = 20 - 12 = 8.
                rc = New Rectangle(My.Left + 8, My.Height / 2 - ImageSize.Height / 2, ImageSize.Width, ImageSize.Height)
            Case ImagePosition.CentreNoSizing
                rc = New Rectangle(My.Width / 2 - ImageSize.Width / 2, My.Height / 2 - ImageSize.Height / 2, ImageSize.Width, ImageSize.Height)
            Case ImagePosition.RightOfText
                ' Keeps an 8-pixel right margin: a 100-wide owner with a 24-wide image gives x =
                ' 92 - 24 = 68.
                rc = New Rectangle((My.Width - 8) - ImageSize.Width, My.Height / 2 - ImageSize.Height / 2, ImageSize.Width, ImageSize.Height)
        End Select
        Try
            g.DrawImage(m_Image, rc)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same one-pixel inset as DrawInnerStroke, so clipped fills stay inside the highlight
    ''' line.
    ''' </summary>
    Private Sub SetClip(ByVal g As Graphics)
        Dim r As Rectangle = My
        r.X = r.X + 1
        r.Y = r.Y + 1
        r.Width = r.Width - 3
        r.Height = r.Height - 3
        Using myPath As GraphicsPath = RoundRect(r, CornerRadius, CornerRadius, CornerRadius, CornerRadius)
            g.SetClip(myPath)
        End Using
    End Sub

    ''' <summary>
    ''' Any exception raised while storing state or drawing is caught and ignored, leaving whatever
    ''' layers were already painted.
    ''' </summary>
    Public Sub DrawTheme(ByVal e As Graphics, ByVal state As States, ByVal textfx As Boolean, ByVal themecolor As Color, ByVal imgLayout As ImagePosition, ByVal objImage As Image, ByVal bOutLineIfDown As Boolean)
        Try
            m_Image = objImage
            m_ImageLayout = imgLayout
            m_State = state
            m_TextEffects = textfx
            ' TextEffects is the field DrawText reads, so it must be set here for text rendering
            ' to follow this call's flag.
            TextEffects = textfx
            m_isFocused = True
            m_tc = themecolor
            m_bOutLineIfDown = bOutLineIfDown

            With e
                .SmoothingMode = SmoothingMode.AntiAlias
                .InterpolationMode = InterpolationMode.HighQualityBicubic
                ' Order matters: later layers paint over earlier ones, so the strokes stay visible
                ' above the fill and glow.
                DrawBackground(e)
                DrawGlow(e)
                DrawOuterStroke(e)
                DrawInnerStroke(e)
                If state = States.MouseDown Then
                    If m_bOutLineIfDown Then
                        Dim YellowPen As New Pen(Color.Yellow)
                        YellowPen.Width = 3.0F
                        ' A 3-pixel pen centred on a rectangle inset by 2 keeps the yellow outline
                        ' inside the owner bounds.
                        e.DrawRectangle(YellowPen, New Rectangle(Me.My.X + 2, Me.My.Y + 2, Me.My.Width - 4, Me.My.Height - 4))
                        YellowPen.Dispose()
                        YellowPen = Nothing
                    End If
                End If
            End With
        Catch ex As Exception
        End Try
    End Sub

    Private TextEffects As Boolean
    ''' <summary>
    ''' Passes the stored image, layout, owner rectangle and text-effects flag along with the
    ''' caller's text inputs.
    ''' </summary>
    Public Sub DrawText(ByVal e As Graphics, ByVal s As States, ByVal text As String, ByVal font As Font, ByVal forecolor As Color, ByVal bSizeToFit As Boolean, ByVal szBottomLeft As String, ByVal szBottomRight As String, ByVal eTextPosition As TextAlignment, ByVal arrTopLeftIcons As ArrayList, ByVal arrTopRightQtys As ArrayList)
        cUtils.DrawText(m_Image, m_ImageLayout, e, s, text, font, forecolor, bSizeToFit, My, TextEffects, szBottomLeft, szBottomRight, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
    End Sub

    ''' <summary>
    ''' Same as the overload above, plus text for the top-left corner.
    ''' </summary>
    Public Sub DrawText(ByVal e As Graphics, ByVal s As States, ByVal text As String, ByVal font As Font, ByVal forecolor As Color, ByVal bSizeToFit As Boolean, ByVal szBottomLeft As String, ByVal szBottomRight As String, ByVal eTextPosition As TextAlignment, ByVal arrTopLeftIcons As ArrayList, ByVal arrTopRightQtys As ArrayList, ByVal szTopLeftText As String)
        cUtils.DrawText(m_Image, m_ImageLayout, e, s, text, font, forecolor, bSizeToFit, My, TextEffects, szBottomLeft, szBottomRight, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
    End Sub

End Class
End Namespace
