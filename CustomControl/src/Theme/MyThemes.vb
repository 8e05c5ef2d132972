' Two button-painting themes draw onto a caller's Graphics inside a rectangle that is fixed when
' the theme is constructed. Square3 fills a solid body and lays four gradient strips along its
' edges, swapping the Brighten and Darken colour calls when the state is MouseDown to show a
' pressed look. FlatRoundTheme fills and outlines a rounded path built by RoundRect. In both
' classes DrawTheme copies its arguments into fields, and the DrawText overloads then pass those
' stored image, layout and text-effect values with the bounds to cUtils.DrawText, so DrawTheme
' should run before DrawText on each paint.
Imports System.Drawing.Drawing2D

Namespace CustomControl.Theme
    Public Class Square3
        ''' <summary>
        ''' Bounds of the button, set only by the constructor. Rectangle is a structure, so methods
        ''' that copy it into a local and shrink the copy leave this field unchanged.
        ''' </summary>
        Private My As Rectangle
        Private ThemeColor As Color
        Private TextEffects As Boolean
        Private m_ImageLayout As ImagePosition
        Private m_Image As Image
        Private m_bOutLineIfDown As Boolean

        ''' <summary>
        ''' Alpha in the 0–255 scale. It starts at 255, and after any Set it stays within 1..255.
        ''' </summary>
        Private m_bOpacity As Integer = 255
        Public Property Opacity() As Integer
            Get
                Return m_bOpacity
            End Get
            Set(ByVal value As Integer)
                'don't make so complicated as ABTNBase :)
                '           Percent value
                'Desired value -------------  x 255
                '             100

                'percent of total
                If m_bOpacity <> CInt(value * 2.55) Then
                    ' Converts a percentage to the 0–255 scale. For example, 40 gives CInt(102) =
                    ' 102, and 100 gives 255.
                    m_bOpacity = CInt(value * 2.55)

                End If

                ' Clamps the result, so inputs above 100 give 255 and zero or negative percentages
                ' give 1, not fully transparent.
                If m_bOpacity > 255 Then
                    m_bOpacity = 255
                End If
                If m_bOpacity < 1 Then
                    m_bOpacity = 1
                End If


            End Set
        End Property
        ''' <summary>
        ''' Defaults to 3. The setter accepts any integer without range checks.
        ''' </summary>
        Private m_iBorderDepth As Integer = 3
        Public Property BorderDepth() As Integer
            Get
                Return m_iBorderDepth
            End Get
            Set(ByVal value As Integer)
                m_iBorderDepth = value
            End Set
        End Property



        Public Sub New(ByVal Owner As Rectangle)
            My = Owner
        End Sub
        Private Sub DrawBase(ByVal e As Graphics, ByVal s As States)

        End Sub
        Private Sub DrawDownButtonBody(ByVal e As Graphics)
            ' Draws only when both sides are at least 6 pixels. A 5×5 button fails the test,
            ' because 5 - 5 = 0 is not >= 1, and is left unpainted.
            If My.Height - 5 >= 1 AndAlso My.Width - 5 >= 1 Then
                Dim BSize As Integer = 1

                ' B1 is the body, inset by BSize (1 pixel) on every side.
                Dim B1 As New Rectangle(My.X + BSize, My.Y + BSize, My.Width - (BSize * 2), My.Height - (BSize * 2))
                'draw border
                Dim R1Size As Integer
                If My.Width < My.Height Then
                    R1Size = ((My.Width / 100) * 10)
                Else
                    R1Size = ((My.Height / 100) * 10)
                End If
                R1Size = 8
                ' R1..R4 are 8-pixel strips along the top, left, bottom and right edges. R3 and R4
                ' are anchored to the far edges of My, not of B1.
                Dim R1 As New Rectangle(My.X + BSize, My.Y + BSize, My.Width - (BSize * 2), R1Size)
                Dim R2 As New Rectangle(My.X + BSize, My.Y + BSize, R1Size, My.Height - (BSize * 2))
                Dim R3 As New Rectangle(My.X + BSize, My.Y + My.Height - R1Size, My.Width - (BSize * 2), R1Size)
                Dim R4 As New Rectangle(My.X + My.Width - R1Size, My.Y + BSize, R1Size, My.Height - (BSize * 2))

                ' A Transparent theme colour skips all filling, so only the optional outline from
                ' DrawTheme can appear.
                If ThemeColor <> Color.Transparent Then


                    Dim b As New SolidBrush(ThemeColor)
                    FillRoundedRectangle(b, 3, B1, e)
                    b.Dispose()

                    ' Pressed look: the top and left strips start from DarkenColour(ThemeColor,
                    ' 4), and the bottom and right strips start from BrightenColour(ThemeColor,
                    ' 5). This is the reverse of DrawButtonBody.
                    Dim sc As Color = DarkenColour(ThemeColor, 4)
                    Dim ec As Color = Color.Transparent
                    ' A vertical gradient runs from the strip's top edge (sc) to its bottom edge
                    ' (transparent). The horizontal brushes below run from left to right.
                    Dim lgb1 As New LinearGradientBrush(R1, sc, ec, LinearGradientMode.Vertical) With {.GammaCorrection = True}
                    FillRoundedRectangle2(lgb1, 3, R1, e)
                    lgb1.Dispose()

                    sc = DarkenColour(ThemeColor, 4)
                    ec = Color.Transparent
                    Dim lgb2 As New LinearGradientBrush(R2, sc, ec, LinearGradientMode.Horizontal) With {.GammaCorrection = True}
                    FillRoundedRectangle2(lgb2, 3, R2, e)
                    lgb2.Dispose()

                    sc = BrightenColour(ThemeColor, 5)
                    ec = Color.Transparent

                    Dim lgb3 As New LinearGradientBrush(R3, sc, ec, LinearGradientMode.Vertical) With {.GammaCorrection = True}
                    FillRoundedRectangle2(lgb3, 3, R3, e)
                    lgb3.Dispose()
                    sc = BrightenColour(ThemeColor, 5)
                    ec = Color.Transparent

                    Dim lgb4 As New LinearGradientBrush(R4, sc, ec, LinearGradientMode.Horizontal) With {.GammaCorrection = True}
                    FillRoundedRectangle2(lgb4, 3, R4, e)
                    lgb4.Dispose()
                End If
            End If
        End Sub

        Private Sub ShadeZone(ByVal objRect As Rectangle, ByVal g As Graphics)
            ' One pen is reused for every line, with only its colour changed, and it is disposed
            ' at the end.
            Dim P As Pen = New Pen(ThemeColor)
            Dim bDepth As Integer = 2
            Dim iMaxLines As Integer = 20
            Dim i As Integer, iX As Integer, iY As Integer, iXdiff As Integer, iYdiff As Integer, iLineSize As Integer
            ' Shrinks the zone by 2 pixels on each side before shading.
            objRect.X += 2
            objRect.Y += 2
            objRect.Width -= 4
            objRect.Height -= 4
            ' The line count is the shorter side divided by 20, with the Double result rounded
            ' into an Integer. A 100×60 zone becomes 96×56 after the inset, giving 56 / 20 = 2.8,
            ' which rounds to 3 lines per edge.
            If objRect.Height > objRect.Width Then
                iMaxLines = objRect.Width / 20
            Else
                iMaxLines = objRect.Height / 20
            End If
            iX = objRect.X
            iY = objRect.Y
            iXdiff = 0
            bDepth = 2
            ' Left edge: vertical lines step right by one pixel each. Each line is shortened by
            ' one pixel at both ends, and the colour step bDepth starts at 2 and rises by one per
            ' line.
            For i = 1 To iMaxLines
                P.Color = BrightenColour(ThemeColor, bDepth)
                ' The line spans from iY + iXdiff to iY + Height - iXdiff. With height 56, the
                ' third line (iXdiff = 2) runs from y+2 to y+54.
                iLineSize = objRect.Height - (iXdiff * 2)
                g.DrawLine(P, iX, iY + iXdiff, iX, iY + iXdiff + iLineSize)
                iXdiff += 1
                bDepth += 1
                iX += 1
                ' Stops early when the line would have no length, or when the column passes the
                ' bound computed from half the width.
                If iLineSize < 1 OrElse iX > (objRect.Width / 2) Then
                    Exit For
                End If
            Next
            iX = objRect.X
            iY = objRect.Y
            iXdiff = 0
            bDepth = 2
            ' Top edge: horizontal lines step down, narrowing symmetrically. Like the left edge,
            ' they use BrightenColour.
            For i = 1 To iMaxLines
                P.Color = BrightenColour(ThemeColor, bDepth)
                iLineSize = objRect.Width - (iXdiff * 2)
                g.DrawLine(P, iX + iXdiff, iY, iX + iXdiff + iLineSize, iY)
                iXdiff += 1
                bDepth += 1
                iY += 1
                If iLineSize < 1 OrElse iY > (objRect.Height / 2) Then
                    Exit For
                End If
            Next


            ' Bottom edge: starts at the zone's bottom and steps upward, using DarkenColour with
            ' the same rising step.
            iX = objRect.X
            iY = objRect.Y + objRect.Height
            iXdiff = 0
            bDepth = 2
            For i = 1 To iMaxLines
                P.Color = DarkenColour(ThemeColor, bDepth)
                iLineSize = objRect.Width - (iXdiff * 2)
                g.DrawLine(P, iX + iXdiff, iY, iX + iXdiff + iLineSize, iY)
                iXdiff += 1
                bDepth += 1
                iY -= 1
                ' The bound is half of Y + Height, an absolute coordinate rather than a distance
                ' from the bottom.
                If iLineSize < 1 OrElse iY < (objRect.Y + objRect.Height) / 2 Then
                    Exit For
                End If
            Next



            ' Right edge: starts at the zone's right side and steps left, also using DarkenColour.
            iX = objRect.X + objRect.Width
            iY = objRect.Y
            iXdiff = 0
            bDepth = 2
            For i = 1 To iMaxLines
                P.Color = DarkenColour(ThemeColor, bDepth)
                iLineSize = objRect.Height - (iXdiff * 2)
                g.DrawLine(P, iX, iY + iXdiff, iX, iY + iXdiff + iLineSize)
                iXdiff += 1
                bDepth += 1
                iX -= 1
                If iLineSize < 1 OrElse iX < (objRect.X + objRect.Width) / 2 Then
                    Exit For
                End If
            Next

            P.Dispose()
        End Sub

        Private Sub DrawButtonBody(ByVal e As Graphics)
            ' Raised body, with the same size guard and strip geometry as DrawDownButtonBody.
            If My.Height - 5 >= 1 AndAlso My.Width - 5 >= 1 Then
                Dim BSize As Integer = 1

                Dim B1 As New Rectangle(My.X + BSize, My.Y + BSize, My.Width - (BSize * 2), My.Height - (BSize * 2))
                'draw border
                Dim R1Size As Integer
                If My.Width < My.Height Then
                    R1Size = ((My.Width / 100) * 10)
                Else
                    R1Size = ((My.Height / 100) * 10)
                End If
                R1Size = 8
                Dim R1 As New Rectangle(My.X + BSize, My.Y + BSize, My.Width - (BSize * 2), R1Size)
                Dim R2 As New Rectangle(My.X + BSize, My.Y + BSize, R1Size, My.Height - (BSize * 2))
                Dim R3 As New Rectangle(My.X + BSize, My.Y + My.Height - R1Size, My.Width - (BSize * 2), R1Size)
                Dim R4 As New Rectangle(My.X + My.Width - R1Size, My.Y + BSize, R1Size, My.Height - (BSize * 2))

                If ThemeColor <> Color.Transparent Then


                    Dim b As New SolidBrush(ThemeColor)

                    FillRoundedRectangle(b, 3, B1, e)
                    b.Dispose()

                    ' Raised look: the top and left strips start from BrightenColour(ThemeColor,
                    ' 4), and the bottom and right strips start from DarkenColour(ThemeColor, 5).
                    Dim sc As Color = BrightenColour(ThemeColor, 4)
                    Dim ec As Color = Color.Transparent
                    Dim lgb1 As New LinearGradientBrush(R1, sc, ec, LinearGradientMode.Vertical) With {.GammaCorrection = True}
                    FillRoundedRectangle2(lgb1, 3, R1, e)
                    lgb1.Dispose()

                    sc = BrightenColour(ThemeColor, 4)
                    ec = Color.Transparent
                    Dim lgb2 As New LinearGradientBrush(R2, sc, ec, LinearGradientMode.Horizontal) With {.GammaCorrection = True}
                    FillRoundedRectangle2(lgb2, 3, R2, e)
                    lgb2.Dispose()

                    sc = DarkenColour(ThemeColor, 5)
                    ec = Color.Transparent
                    Dim lgb3 As New LinearGradientBrush(R3, sc, ec, LinearGradientMode.Vertical) With {.GammaCorrection = True}
                    FillRoundedRectangle2(lgb3, 3, R3, e)
                    lgb3.Dispose()
                    sc = DarkenColour(ThemeColor, 5)
                    ec = Color.Transparent
                    Dim lgb4 As New LinearGradientBrush(R4, sc, ec, LinearGradientMode.Horizontal) With {.GammaCorrection = True}
                    FillRoundedRectangle2(lgb4, 3, R4, e)
                    lgb4.Dispose()
                End If
            End If
        End Sub


        Public Sub DrawTheme(ByVal e As Graphics, ByVal state As States, ByVal tcolor As Color, ByVal TextFx As Boolean, ByVal imgLayout As ImagePosition, ByVal objImage As Image, ByVal bOutLineIfDown As Boolean)

            Try

                ' These fields persist after the call. DrawText reads TextEffects, m_Image and
                ' m_ImageLayout from the most recent DrawTheme call, and before the first call
                ' they hold their defaults (False and Nothing).
                ThemeColor = tcolor
                TextEffects = TextFx
                m_Image = objImage
                m_ImageLayout = imgLayout
                m_bOutLineIfDown = bOutLineIfDown


                DrawBase(e, state)

                ' MouseDown chooses the pressed body; every other state, including any hover
                ' state, gets the raised body.
                Select Case state
                    Case States.MouseDown
                        DrawDownButtonBody(e)
                        If m_bOutLineIfDown Then
                            Dim P As New Pen(Color.Yellow)
                            P.Width = 3
                            ' The 3-pixel yellow pen is centred on a rectangle inset by 2 pixels,
                            ' so it covers roughly pixels 1 to 3 in from each edge of the button.
                            e.DrawRectangle(P, New Rectangle(My.X + 2, My.Y + 2, My.Width - 4, My.Height - 4))
                            P.Dispose()
                            P = Nothing
                        End If
                    Case Else
                        DrawButtonBody(e)
                End Select

            Catch ex As Exception

            End Try

        End Sub

        Public Sub DrawText(ByVal e As System.Drawing.Graphics, ByVal s As States, ByVal text As String, ByVal font As System.Drawing.Font, ByVal forecolor As System.Drawing.Color, ByVal bSizeToFit As Boolean, ByVal szBottomLeft As String, ByVal szBottomRight As String, ByVal eTextPosition As TextAlignment, ByVal arrTopLeftIcons As ArrayList, ByVal arrTopRightQtys As ArrayList)
            ' Forwards to cUtils.DrawText with the stored image, layout, bounds and text-effect
            ' flag added to the caller's arguments.
            cUtils.DrawText(m_Image, m_ImageLayout, e, s, text, font, forecolor, bSizeToFit, My, TextEffects, szBottomLeft, szBottomRight, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
        End Sub

        Public Sub DrawText(ByVal e As System.Drawing.Graphics, ByVal s As States, ByVal text As String, ByVal font As System.Drawing.Font, ByVal forecolor As System.Drawing.Color, ByVal bSizeToFit As Boolean, ByVal szBottomLeft As String, ByVal szBottomRight As String, ByVal eTextPosition As TextAlignment, ByVal arrTopLeftIcons As ArrayList, ByVal arrTopRightQtys As ArrayList, ByVal szTopLeftText As String)
            ' Same as the overload above, with the top-left text passed as one extra argument.
            cUtils.DrawText(m_Image, m_ImageLayout, e, s, text, font, forecolor, bSizeToFit, My, TextEffects, szBottomLeft, szBottomRight, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)

        End Sub
    End Class

    Public Class FlatRoundTheme

#Region " Properties "
        ''' <summary>
        ''' When True, DrawHighlight uses alpha 255 instead of the state-based values 60 or 150.
        ''' </summary>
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
        ''' <summary>
        ''' Radius used for all four corners of the background, the stroke and the clip. It defaults
        ''' to 4, and 0 gives square corners.
        ''' </summary>
        Public Property CornerRadius() As Integer
            Get
                Return m_CornerRadius
            End Get
            Set(ByVal value As Integer)
                m_CornerRadius = value
            End Set
        End Property

#End Region

        Private My As Rectangle
        Private m_TextEffects As Boolean
        Private m_isFocused As Boolean
        ''' <summary>
        ''' Theme colour stored by DrawTheme. It is used both to fill the background and to draw the
        ''' outer stroke.
        ''' </summary>
        Private m_tc As Color
        Private m_ImageLayout As ImagePosition
        Private m_Image As Image
        Private m_State As States
        Private m_CornerRadius As Integer = 4
        Private m_ImageSize As Size = New Size(24, 24)
        Private m_BaseColor As Color = Color.Transparent
        Private m_HighlightColor As Color = Color.White
        Private m_bOutLineIfDown As Boolean
        Private m_bIgnoreAlpha As Boolean
        Private TextEffects As Boolean

        ''' <summary>
        ''' Builds a rounded outline clockwise from the top-left. Each corner is a Bezier curve
        ''' whose two inner control points sit on the corner itself, with its own radius: r1 for
        ''' top-left, r2 for top-right, r3 for bottom-right and r4 for bottom-left. With
        ''' (0,0,100,40) and every radius 4, the top edge runs from (4,0) to (96,0). A radius of 0
        ''' turns that corner into a sharp point.
        ''' </summary>
        Private Function RoundRect(ByVal r As RectangleF, ByVal r1 As Single, ByVal r2 As Single, ByVal r3 As Single, ByVal r4 As Single) As GraphicsPath
            Dim x As Single = r.X
            Dim y As Single = r.Y
            Dim width As Single = r.Width
            Dim height As Single = r.Height
            Dim graphicsPath As New GraphicsPath()
            graphicsPath.AddBezier(x, y + r1, x, y, x + r1, y, x + r1, y)
            graphicsPath.AddLine(x + r1, y, x + width - r2, y)
            graphicsPath.AddBezier(x + width - r2, y, x + width, y, x + width, y + r2, x + width, y + r2)
            graphicsPath.AddLine(x + width, y + r2, x + width, y + height - r3)
            graphicsPath.AddBezier(x + width, y + height - r3, x + width, y + height, x + width - r3, y + height, x + width - r3, y + height)
            graphicsPath.AddLine(x + width - r3, y + height, x + r4, y + height)
            graphicsPath.AddBezier(x + r4, y + height, x, y + height, x, y + height - r4, x, y + height - r4)
            ' The final line ends at the start of the first curve, so the outline returns to its
            ' starting point without an explicit CloseFigure.
            graphicsPath.AddLine(x, y + height - r4, x, y + r1)

            Return graphicsPath

        End Function
        Sub New(ByVal Owner As Rectangle)
            My = Owner
        End Sub
        Private Sub DrawOuterStroke(ByVal g As Graphics)
            Dim rect As Rectangle = Me.My
            ' Shrinks only the width and height, so the 1-pixel stroke along the right and bottom
            ' stays inside the bounds.
            rect.Width -= 2
            rect.Height -= 2
            Using GP As GraphicsPath = RoundRect(rect, CornerRadius, CornerRadius, CornerRadius, CornerRadius)
                Using P As New Pen(m_tc)
                    g.DrawPath(P, GP)
                End Using
            End Using
        End Sub
        Private Sub DrawBackground(ByVal g As Graphics)
            Dim rect As Rectangle = Me.My
            rect.Width -= 2
            rect.Height -= 2
            Using GP As GraphicsPath = RoundRect(rect, CornerRadius, CornerRadius, CornerRadius, CornerRadius)
                Using sb As New SolidBrush(m_tc)
                    g.FillPath(sb, GP)
                End Using
                ' SetClip is followed immediately by ResetClip, so the Graphics leaves this method
                ' with no clip region.
                SetClip(g)
                g.ResetClip()
            End Using
        End Sub
        Private Sub DrawHighlight(ByVal g As Graphics)
            Dim max As Integer = 255

            If Not IgnoreAlpha Then
                ' Alpha is 60 when pressed and 150 otherwise. IIf returns an Object, which is
                ' converted back to Integer here.
                max = IIf(m_State = States.MouseDown, 60, 150)
            End If

            ' Covers the top half of the button. A height of 25 gives 12.5, which CInt rounds to
            ' 12.
            Dim rect As New Rectangle(My.Left, My.Top, My.Width, CInt(My.Height / 2.0F))


            ' Only the top two corners are rounded, so the highlight meets the lower half with a
            ' straight edge.
            Using GP As GraphicsPath = RoundRect(rect, CornerRadius, CornerRadius, 0F, 0F)

                ' Fades from alpha max at the top to max / 3 at the bottom. For example, 150 gives
                ' 50, 60 gives 20, and 255 gives 85.
                Using bgB As New LinearGradientBrush(GP.GetBounds(), Color.FromArgb(max, HighlightColor), Color.FromArgb(CInt(max / 3), HighlightColor), LinearGradientMode.Vertical)

                    g.FillPath(bgB, GP)
                End Using
            End Using
        End Sub

        Private Sub DrawImage(ByVal g As Graphics)
            If m_Image Is Nothing Then
                Exit Sub
            End If
            ' This default places the image 8 pixels in from the top-left. Layout values not
            ' handled below keep this position.
            Dim img As Rectangle = New Rectangle(My.Left + 8, My.Top + 8, ImageSize.Width, ImageSize.Height)

            Select Case m_ImageLayout

                Case ImagePosition.LeftOfText
                    ' The vertical position uses only My.Height, not My.Top. With height 40 and a
                    ' 24-pixel image, y = 20 - 12 = 8.
                    img = New Rectangle(My.Left + 8, CInt(My.Height / 2.0F - ImageSize.Height / 2.0F), ImageSize.Width, ImageSize.Height)

                Case ImagePosition.CentreNoSizing
                    ' Centres the image at its set size without scaling it. A width of 100 with a
                    ' 24-pixel image gives x = 50 - 12 = 38.
                    img = New Rectangle(CInt(My.Width / 2.0F - ImageSize.Width / 2.0F), CInt(My.Height / 2.0F - ImageSize.Height / 2.0F), ImageSize.Width, ImageSize.Height)

                Case ImagePosition.RightOfText
                    ' Keeps an 8-pixel right margin. A width of 100 gives x = 92 - 24 = 68.
                    img = New Rectangle((My.Width - 8) - ImageSize.Width, CInt(My.Height / 2.0F - ImageSize.Height / 2.0F), ImageSize.Width, ImageSize.Height)

            End Select
            ' Any exception from drawing the image is discarded, so the rest of the paint goes on.
            Try
                g.DrawImage(m_Image, img)
            Catch ex As Exception
            End Try
        End Sub
        Private Sub SetClip(ByVal g As Graphics)
            Dim rect As Rectangle = Me.My
            ' The clip path is inset by 1 pixel on the left and top and by 2 pixels on the right
            ' and bottom.
            rect.X += 1
            rect.Y += 1
            rect.Width -= 3
            rect.Height -= 3
            Using GP As GraphicsPath = RoundRect(rect, CornerRadius, CornerRadius, CornerRadius, CornerRadius)
                g.SetClip(GP)
            End Using
        End Sub

        ''' <summary>
        ''' The parameter order differs from Square3.DrawTheme, because the text-effect flag comes
        ''' before the colour here.
        ''' </summary>
        Public Sub DrawTheme(ByVal e As Graphics, ByVal state As States, ByVal textfx As Boolean, ByVal themecolor As Color, ByVal imgLayout As ImagePosition, ByVal objImage As Image, ByVal bOutLineIfDown As Boolean)

            Try

                m_Image = objImage
                m_ImageLayout = imgLayout
                m_State = state
                m_TextEffects = textfx
                TextEffects = textfx
                ' This method always sets the focus flag to True.
                m_isFocused = True
                m_tc = themecolor
                m_bOutLineIfDown = bOutLineIfDown


                ' Anti-aliasing and bicubic interpolation are set on the caller's Graphics and
                ' left in place after the call returns.
                e.SmoothingMode = SmoothingMode.AntiAlias
                e.InterpolationMode = InterpolationMode.HighQualityBicubic

                ' The fill is drawn before the stroke, so the outline stays on top of the
                ' background edge.
                DrawBackground(e)
                DrawOuterStroke(e)

                ' The yellow outline needs both the MouseDown state and the flag. Any exception
                ' during drawing is caught and discarded, leaving whatever was already painted.
                If state = States.MouseDown AndAlso m_bOutLineIfDown Then

                    Dim P As New Pen(Color.Yellow)
                    P.Width = 3
                    e.DrawRectangle(P, New Rectangle(My.X + 2, My.Y + 2, My.Width - 4, My.Height - 4))
                    P.Dispose()
                    P = Nothing

                End If

            Catch ex As Exception
            End Try

        End Sub

        Public Sub DrawText(ByVal e As Graphics, ByVal s As States, ByVal text As String, ByVal font As Font, ByVal forecolor As Color, ByVal bSizeToFit As Boolean, ByVal szBottomLeft As String, ByVal szBottomRight As String, ByVal eTextPosition As TextAlignment, ByVal arrTopLeftIcons As ArrayList, ByVal arrTopRightQtys As ArrayList)
            ' Forwards to cUtils.DrawText with the image, layout and text-effect flag stored by
            ' the last DrawTheme call, plus the bounds.
            cUtils.DrawText(m_Image, m_ImageLayout, e, s, text, font, forecolor, bSizeToFit, My, TextEffects, szBottomLeft, szBottomRight, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
        End Sub

        Public Sub DrawText(ByVal e As Graphics, ByVal s As States, ByVal text As String, ByVal font As Font, ByVal forecolor As Color, ByVal bSizeToFit As Boolean, ByVal szBottomLeft As String, ByVal szBottomRight As String, ByVal eTextPosition As TextAlignment, ByVal arrTopLeftIcons As ArrayList, ByVal arrTopRightQtys As ArrayList, ByVal szTopLeftText As String)
            ' Same as the overload above, with the top-left text passed as one extra argument.
            cUtils.DrawText(m_Image, m_ImageLayout, e, s, text, font, forecolor, bSizeToFit, My, TextEffects, szBottomLeft, szBottomRight, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
        End Sub
    End Class
End Namespace
