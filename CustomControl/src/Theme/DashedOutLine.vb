' Draws a button face as a black dashed outline inside a rectangle fixed at construction, then
' passes the caption, image and corner text to cUtils.DrawText. DrawTheme stores the image,
' layout, colour and text-effect settings in fields and draws the outline whatever the state.
' DrawText reads those fields back, so within one paint it should follow DrawTheme.
Namespace CustomControl.Theme
Public Class DashedOutLine

    ''' <summary>
    ''' These bounds are set only by the constructor, and every drawing call measures from them.
    ''' </summary>
    Dim My As Rectangle
    Dim TextEffects As Boolean
    Dim m_ImageLayout As ImagePosition
    Dim m_Image As Image
    Dim m_ThemeColour As Color
    Dim m_bOutLineIfDown As Boolean

    Public Sub New(ByVal Owner As Rectangle)
        My = Owner
    End Sub

    Private Sub DrawFocusButtonBody(e As Graphics)
        DrawButtonBody(e)
    End Sub

    Private Sub DrawButtonBody(e As Graphics)
        ' Width and height must be at least 6; a 5-pixel-high rectangle draws nothing.
        If (My.Height - 5) >= 1 AndAlso (My.Width - 5) >= 1 Then
            Dim darkPen As Pen = New Pen(Color.Black)
            darkPen.Width = 2
            darkPen.DashStyle = Drawing2D.DashStyle.Dash
            ' The path is inset by one pixel and shrunk by two, so the 2-pixel stroke, centred on
            ' the path, stays within the bounds. For My = (0,0,100,40) the path is (1,1,98,38).
            e.DrawRectangle(darkPen, New Rectangle(My.Left + 1, My.Top + 1, My.Width - 2, My.Height - 2))

            darkPen.Dispose()

        End If
    End Sub

    Public Sub DrawTheme(ByVal e As Graphics, ByVal state As States, ByVal textfx As Boolean, ByVal backcolor As Color, imgLayout As ImagePosition, objImage As Image, bOutLineIfDown As Boolean)
        Try
            m_Image = objImage
            m_ImageLayout = imgLayout
            m_ThemeColour = backcolor
            m_bOutLineIfDown = bOutLineIfDown
            TextEffects = textfx

            ' The outline is drawn for every state; exceptions raised while drawing are caught and
            ' ignored.
            DrawButtonBody(e)
        Catch ex As Exception

        End Try
    End Sub

    'Puts the tags and text in to a Label
    '-----------------------------------------------
    Public Sub DrawText(ByVal e As Graphics, ByVal s As States, ByVal text As String, ByVal objFont As Font, ByVal objTextColour As Color, ByVal bSizeToFit As Boolean, szBottomLeft As String, szBottomRight As String, ByVal eTextPosition As TextAlignment, ByVal arrTopLeftIcons As ArrayList, ByVal arrTopRightQtys As ArrayList)
        ' Calls the DrawText sub to put the text onto the theme
        cUtils.DrawText(m_Image, m_ImageLayout, e, s, text, objFont, objTextColour, bSizeToFit, My, TextEffects, szBottomLeft, szBottomRight, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
    End Sub

End Class
End Namespace
