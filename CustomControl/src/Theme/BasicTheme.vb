Option Explicit On
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace CustomControl.Theme
''' <summary>
''' What the six themes below share: the owner rectangle, the values DrawTheme stores for
''' DrawText, the size guard, the yellow outline of a pressed button and the two DrawText
''' overloads, which forward to cUtils.DrawText like every other theme. DrawTheme must run before
''' DrawText.
''' </summary>
Public MustInherit Class BasicTheme
    Protected TextEffects As Boolean
    Protected ThemeColor As Color
    Protected My As Rectangle
    Protected m_ImageLayout As ImagePosition
    Protected m_Image As Image
    Protected m_bOutLineIfDown As Boolean

    ''' <summary>
    ''' Rectangle is a structure, so this keeps a copy of the caller's bounds.
    ''' </summary>
    Protected Sub New(ByVal Owner As Rectangle)
        My = Owner
    End Sub

    ''' <summary>Paints the face for one state into My.</summary>
    Protected MustOverride Sub DrawBody(ByVal e As Graphics, ByVal state As States)

    ''' <summary>
    ''' Stores the values for DrawText, then draws the body. Rectangles under 6 x 6 draw nothing.
    ''' As in the other themes, an exception while drawing is dropped.
    ''' </summary>
    Protected Sub DrawState(ByVal e As Graphics, ByVal state As States, ByVal tcolor As Color, ByVal textfx As Boolean,
                            ByVal imgLayout As ImagePosition, ByVal objImage As Image, ByVal bOutLineIfDown As Boolean)
        Try
            m_Image = objImage
            m_ImageLayout = imgLayout
            m_bOutLineIfDown = bOutLineIfDown
            ThemeColor = tcolor
            TextEffects = textfx
            If My.Height - 5 < 1 OrElse My.Width - 5 < 1 Then Exit Sub
            DrawBody(e, state)
            If state = States.MouseDown AndAlso m_bOutLineIfDown Then
                Dim objPen As New Pen(Color.Yellow, 3)
                e.DrawRectangle(objPen, New Rectangle(My.X + 2, My.Y + 2, My.Width - 4, My.Height - 4))
                objPen.Dispose()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The face colour for a state: the theme colour, a little lighter under the mouse, darker
    ''' when pressed and a flat grey when disabled.
    ''' </summary>
    Protected Function StateColour(ByVal state As States) As Color
        Select Case state
            Case States.MouseOver : Return BrightenColour(ThemeColor, 10)
            Case States.MouseDown : Return DarkenColour(ThemeColor, 15)
            Case States.Disabled : Return Color.FromArgb(201, 199, 186)
            Case Else : Return ThemeColor
        End Select
    End Function

    ''' <summary>A vertical two-colour gradient over r, one pixel taller so no edge row wraps.</summary>
    Protected Shared Function VerticalBrush(ByVal r As Rectangle, ByVal cTop As Color, ByVal cBottom As Color) As LinearGradientBrush
        Return New LinearGradientBrush(New Rectangle(r.X, r.Y - 1, Math.Max(1, r.Width), r.Height + 2), cTop, cBottom, LinearGradientMode.Vertical)
    End Function

    Public Sub DrawText(ByVal e As Graphics, ByVal s As States, ByVal text As String, ByVal font As Font, ByVal forecolor As Color, ByVal bSizeToFit As Boolean, ByVal szBottomLeft As String, ByVal szBottomRight As String, ByVal eTextPosition As TextAlignment, ByVal arrTopLeftIcons As ArrayList, ByVal arrTopRightQtys As ArrayList)
        cUtils.DrawText(m_Image, m_ImageLayout, e, s, text, font, forecolor, bSizeToFit, My, TextEffects, szBottomLeft, szBottomRight, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
    End Sub

    ''' <summary>
    ''' Same as the overload above, with extra text for the top-left corner.
    ''' </summary>
    Public Sub DrawText(ByVal e As Graphics, ByVal s As States, ByVal text As String, ByVal font As Font, ByVal forecolor As Color, ByVal bSizeToFit As Boolean, ByVal szBottomLeft As String, ByVal szBottomRight As String, ByVal eTextPosition As TextAlignment, ByVal arrTopLeftIcons As ArrayList, ByVal arrTopRightQtys As ArrayList, ByVal szTopLeftText As String)
        cUtils.DrawText(m_Image, m_ImageLayout, e, s, text, font, forecolor, bSizeToFit, My, TextEffects, szBottomLeft, szBottomRight, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
    End Sub
End Class

''' <summary>
''' Soft glass: a rounded face in a gradient of the theme colour under a translucent white gloss
''' over its upper half, inside a darker rim. Colour comes before the effects flag.
''' </summary>
Public Class SoftGlassXP
    Inherits BasicTheme

    Public Sub New(ByVal Owner As Rectangle)
        MyBase.New(Owner)
    End Sub

    Public Sub DrawTheme(ByVal e As Graphics, ByVal state As States, ByVal tcolor As Color, ByVal textfx As Boolean, ByVal imgLayout As ImagePosition, ByVal objImage As Image, ByVal bOutLineIfDown As Boolean)
        DrawState(e, state, tcolor, textfx, imgLayout, objImage, bOutLineIfDown)
    End Sub

    Protected Overrides Sub DrawBody(ByVal e As Graphics, ByVal state As States)
        Dim cFace As Color = StateColour(state)
        Dim objRim As New SolidBrush(DarkenColour(cFace, 25))
        FillRoundedRectangle(objRim, 4, My, e)
        objRim.Dispose()
        Dim rFace As New Rectangle(My.Left + 1, My.Top + 1, My.Width - 2, My.Height - 2)
        ' Pressed, the light end moves to the bottom so the face looks sunk.
        Dim objFace As LinearGradientBrush
        If state = States.MouseDown Then
            objFace = VerticalBrush(rFace, cFace, BrightenColour(cFace, 20))
        Else
            objFace = VerticalBrush(rFace, BrightenColour(cFace, 20), cFace)
        End If
        FillRoundedRectangle(objFace, 3, rFace, e)
        objFace.Dispose()
        ' The gloss covers the upper half and fades out towards its lower edge.
        Dim rGloss As New Rectangle(rFace.Left + 1, rFace.Top + 1, rFace.Width - 2, rFace.Height \ 2)
        Dim objGloss As LinearGradientBrush = VerticalBrush(rGloss, Color.FromArgb(150, Color.White), Color.FromArgb(40, Color.White))
        FillRoundedRectangle(objGloss, 3, rGloss, e)
        objGloss.Dispose()
    End Sub
End Class

''' <summary>
''' Aqua: a pill-shaped face, deep at the top and light at the bottom, with a bright gloss band
''' across the upper part and a dark rim. The effects flag comes before the colour.
''' </summary>
Public Class Aqua
    Inherits BasicTheme

    Public Sub New(ByVal Owner As Rectangle)
        MyBase.New(Owner)
    End Sub

    Public Sub DrawTheme(ByVal e As Graphics, ByVal state As States, ByVal textfx As Boolean, ByVal tcolor As Color, ByVal imgLayout As ImagePosition, ByVal objImage As Image, ByVal bOutLineIfDown As Boolean)
        DrawState(e, state, tcolor, textfx, imgLayout, objImage, bOutLineIfDown)
    End Sub

    Protected Overrides Sub DrawBody(ByVal e As Graphics, ByVal state As States)
        Dim cFace As Color = StateColour(state)
        ' Half the shorter side rounds the ends fully, capped so tall keys keep a flat middle.
        Dim iRadius As Integer = Math.Min(12, Math.Min(My.Width, My.Height) \ 2 - 1)
        Dim objRim As New SolidBrush(DarkenColour(cFace, 35))
        FillRoundedRectangle(objRim, iRadius, My, e)
        objRim.Dispose()
        Dim rFace As New Rectangle(My.Left + 1, My.Top + 1, My.Width - 2, My.Height - 2)
        Dim objFace As LinearGradientBrush = VerticalBrush(rFace, DarkenColour(cFace, 10), OpacityMix(cFace, Color.White, 45))
        FillRoundedRectangle(objFace, Math.Max(1, iRadius - 1), rFace, e)
        objFace.Dispose()
        ' The gloss band is inset from the sides and fills about the upper 45 %.
        Dim rGloss As New Rectangle(My.Left + 4, My.Top + 2, My.Width - 8, CInt(My.Height * 0.45))
        If state <> States.MouseDown AndAlso rGloss.Width > 0 AndAlso rGloss.Height > 0 Then
            Dim objGloss As LinearGradientBrush = VerticalBrush(rGloss, Color.FromArgb(210, Color.White), Color.FromArgb(30, Color.White))
            FillRoundedRectangle(objGloss, Math.Max(1, iRadius - 3), rGloss, e)
            objGloss.Dispose()
        End If
    End Sub
End Class

''' <summary>
''' Hover3D: a grey bevelled key that takes no colour. It lifts under the mouse (lighter face,
''' deeper shadow) and sinks when pressed (the bevel is reversed).
''' </summary>
Public Class Hover3D
    Inherits BasicTheme

    Public Sub New(ByVal Owner As Rectangle)
        MyBase.New(Owner)
    End Sub

    Public Sub DrawTheme(ByVal e As Graphics, ByVal state As States, ByVal textfx As Boolean, ByVal imgLayout As ImagePosition, ByVal objImage As Image, ByVal bOutLineIfDown As Boolean)
        DrawState(e, state, Color.FromArgb(212, 208, 200), textfx, imgLayout, objImage, bOutLineIfDown)
    End Sub

    Protected Overrides Sub DrawBody(ByVal e As Graphics, ByVal state As States)
        Dim objFace As New SolidBrush(If(state = States.Disabled, Color.FromArgb(224, 223, 227), StateColour(state)))
        e.FillRectangle(objFace, My)
        objFace.Dispose()
        If state = States.Disabled Then
            e.DrawRectangle(Pens.Gray, My.Left, My.Top, My.Width - 1, My.Height - 1)
            Exit Sub
        End If
        ' Raised: white on the top and left, shadow on the bottom and right, two pixels deep
        ' under the mouse. Pressed swaps the two.
        Dim iDepth As Integer = If(state = States.MouseOver, 2, 1)
        Dim cLight As Color = Color.White
        Dim cShadow As Color = Color.FromArgb(64, 64, 64)
        If state = States.MouseDown Then
            cLight = cShadow
            cShadow = Color.White
        End If
        Dim penLight As New Pen(cLight)
        Dim penShadow As New Pen(cShadow)
        For i As Integer = 0 To iDepth - 1
            e.DrawLine(penLight, My.Left + i, My.Top + i, My.Right - 1 - i, My.Top + i)
            e.DrawLine(penLight, My.Left + i, My.Top + i, My.Left + i, My.Bottom - 1 - i)
            e.DrawLine(penShadow, My.Left + i, My.Bottom - 1 - i, My.Right - 1 - i, My.Bottom - 1 - i)
            e.DrawLine(penShadow, My.Right - 1 - i, My.Top + i, My.Right - 1 - i, My.Bottom - 1 - i)
        Next
        penLight.Dispose()
        penShadow.Dispose()
    End Sub
End Class

''' <summary>
''' OfficeXP: flat and square. A pale tint of the theme colour with a thin border in the theme
''' colour; hover deepens the tint and pressing deepens it more. The flag comes before the colour.
''' </summary>
Public Class OfficeXP
    Inherits BasicTheme

    Public Sub New(ByVal Owner As Rectangle)
        MyBase.New(Owner)
    End Sub

    Public Sub DrawTheme(ByVal e As Graphics, ByVal state As States, ByVal textfx As Boolean, ByVal tcolor As Color, ByVal imgLayout As ImagePosition, ByVal objImage As Image, ByVal bOutLineIfDown As Boolean)
        DrawState(e, state, tcolor, textfx, imgLayout, objImage, bOutLineIfDown)
    End Sub

    Protected Overrides Sub DrawBody(ByVal e As Graphics, ByVal state As States)
        ' Share of the theme colour mixed into white.
        Dim iTint As Integer
        Select Case state
            Case States.MouseOver, States.Focused : iTint = 45
            Case States.MouseDown : iTint = 70
            Case Else : iTint = 25
        End Select
        Dim cBorder As Color = If(state = States.Disabled, Color.FromArgb(201, 199, 186), ThemeColor)
        Dim objFace As New SolidBrush(If(state = States.Disabled, Color.FromArgb(245, 244, 234), OpacityMix(Color.White, ThemeColor, iTint)))
        e.FillRectangle(objFace, My)
        objFace.Dispose()
        Dim objPen As New Pen(cBorder)
        e.DrawRectangle(objPen, My.Left, My.Top, My.Width - 1, My.Height - 1)
        objPen.Dispose()
    End Sub
End Class

''' <summary>
''' Office2003: a light-to-theme-colour vertical gradient with a darker square border; the hot
''' look is warm orange and the pressed one a deeper orange, as toolbars of that style show.
''' </summary>
Public Class Office2003
    Inherits BasicTheme

    Public Sub New(ByVal Owner As Rectangle)
        MyBase.New(Owner)
    End Sub

    Public Sub DrawTheme(ByVal e As Graphics, ByVal state As States, ByVal textfx As Boolean, ByVal tcolor As Color, ByVal imgLayout As ImagePosition, ByVal objImage As Image, ByVal bOutLineIfDown As Boolean)
        DrawState(e, state, tcolor, textfx, imgLayout, objImage, bOutLineIfDown)
    End Sub

    Protected Overrides Sub DrawBody(ByVal e As Graphics, ByVal state As States)
        Dim cTop, cBottom, cBorder As Color
        Select Case state
            Case States.MouseOver, States.Focused
                cTop = Color.FromArgb(255, 244, 204) : cBottom = Color.FromArgb(255, 208, 145) : cBorder = Color.FromArgb(0, 0, 128)
            Case States.MouseDown
                cTop = Color.FromArgb(254, 145, 78) : cBottom = Color.FromArgb(255, 211, 142) : cBorder = Color.FromArgb(0, 0, 128)
            Case States.Disabled
                cTop = Color.FromArgb(245, 244, 234) : cBottom = Color.FromArgb(221, 219, 208) : cBorder = Color.FromArgb(201, 199, 186)
            Case Else
                cTop = OpacityMix(Color.White, ThemeColor, 20) : cBottom = ThemeColor : cBorder = DarkenColour(ThemeColor, 30)
        End Select
        Dim objFace As LinearGradientBrush = VerticalBrush(My, cTop, cBottom)
        FillRoundedRectangle(objFace, 1, My, e)
        objFace.Dispose()
        Dim objPen As New Pen(cBorder)
        e.DrawRectangle(objPen, My.Left, My.Top, My.Width - 1, My.Height - 1)
        objPen.Dispose()
    End Sub
End Class

''' <summary>
''' Macintosh: a rounded face with a heavy dark outline, a light-to-colour gradient and a white
''' highlight line just inside the top edge; pressed, the gradient is darker and the highlight
''' goes. The flag comes before the colour.
''' </summary>
Public Class Macintosh
    Inherits BasicTheme

    Public Sub New(ByVal Owner As Rectangle)
        MyBase.New(Owner)
    End Sub

    Public Sub DrawTheme(ByVal e As Graphics, ByVal state As States, ByVal textfx As Boolean, ByVal tcolor As Color, ByVal imgLayout As ImagePosition, ByVal objImage As Image, ByVal bOutLineIfDown As Boolean)
        DrawState(e, state, tcolor, textfx, imgLayout, objImage, bOutLineIfDown)
    End Sub

    Protected Overrides Sub DrawBody(ByVal e As Graphics, ByVal state As States)
        Dim cFace As Color = StateColour(state)
        Dim objOutline As New SolidBrush(If(state = States.Disabled, Color.Gray, DarkenColour(cFace, 60)))
        FillRoundedRectangle(objOutline, 6, My, e)
        objOutline.Dispose()
        Dim rFace As New Rectangle(My.Left + 2, My.Top + 2, My.Width - 4, My.Height - 4)
        Dim objFace As LinearGradientBrush = VerticalBrush(rFace, OpacityMix(cFace, Color.White, 50), cFace)
        FillRoundedRectangle(objFace, 5, rFace, e)
        objFace.Dispose()
        If state <> States.MouseDown AndAlso state <> States.Disabled Then
            Dim objPen As New Pen(Color.FromArgb(200, Color.White))
            e.DrawLine(objPen, rFace.Left + 5, rFace.Top + 1, rFace.Right - 6, rFace.Top + 1)
            objPen.Dispose()
        End If
    End Sub
End Class
End Namespace
