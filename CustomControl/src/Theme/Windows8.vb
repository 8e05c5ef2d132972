' Paints a flat button with no border or bevel, inside a rectangle fixed at construction. Normal
' and pressed faces are a solid fill of the given colour inset one pixel, and the disabled face is
' grey. DrawTheme stores its arguments and dispatches on state; the DrawText overloads then hand
' the stored image and layout to cUtils.DrawText. DrawTheme takes no text-effects flag, so
' TextEffects keeps its default False.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Namespace CustomControl.Theme
Public Class Windows8
    Dim My As Rectangle
    Dim TextEffects As Boolean
    Dim m_ImageLayout As ImagePosition
    Dim m_Image As Image

    Dim m_ThemeColour As Color
    Dim m_bOutLineIfDown As Boolean
    Public Sub New(ByVal Owner As Rectangle)
        My = Owner
    End Sub

    ''' <summary>
    ''' The disabled face is two grey blocks inset one and two pixels with a pale line near the
    ''' bottom. For (0,0,100,40) the line runs from x 2 to 97 at y 36.
    ''' </summary>
    Private Sub DrawDisabledButtonBody(e As Graphics)
        If (My.Height - 5) >= 1 AndAlso (My.Width - 5) >= 1 Then
            Dim brush As SolidBrush
            Dim x, y As Single
            Dim LinePen As Pen = New Pen(Color.FromArgb(194, 197, 209))
            brush = New Drawing.SolidBrush(Color.FromArgb(176, 178, 191))
            e.FillRectangle(brush, My.Left + 1, My.Top + 1, My.Width - 3, My.Height - 3)
            brush.Dispose()
            brush = New Drawing.SolidBrush(Color.FromArgb(224, 226, 236))
            e.FillRectangle(brush, My.Left + 2, My.Top + 2, My.Width - 5, My.Height - 5)
            x = My.Left + 2
            y = My.Top + My.Height - 4
            e.DrawLine(LinePen, x, y, My.Left + My.Width - 3, y)

            brush.Dispose()
            LinePen.Dispose()
        End If
    End Sub

    Private Sub DrawFocusButtonBody(e As Graphics)
        DrawButtonBody(e)
    End Sub

    ''' <summary>
    ''' The pressed fill is identical to the normal one; the only pressed cue is the optional yellow
    ''' outline drawn by DrawTheme.
    ''' </summary>
    Private Sub DrawDownButtonBody(e As Graphics)
        If (My.Height - 5) >= 1 AndAlso (My.Width - 5) >= 1 Then
            Dim brush = New Drawing.SolidBrush(Me.m_ThemeColour)
            e.FillRectangle(brush, My.Left + 1, My.Top + 1, My.Width - 2, My.Height - 2)
            brush.Dispose()
            brush = Nothing

        End If
    End Sub

    Private Sub DrawOverButtonBody(e As Graphics)
        DrawButtonBody(e)
    End Sub

    Private Sub DrawButtonBody(e As Graphics)

        If (My.Height - 5) >= 1 AndAlso (My.Width - 5) >= 1 Then
            Dim brush = New Drawing.SolidBrush(Me.m_ThemeColour)
            ' The fill is inset one pixel and shrunk by two, leaving a 1-pixel unpainted border:
            ' (0,0,100,40) fills (1,1,98,38).
            e.FillRectangle(brush, My.Left + 1, My.Top + 1, My.Width - 2, My.Height - 2)
            brush.Dispose()
            brush = Nothing
        End If

    End Sub

    Public Sub DrawTheme(ByVal e As Graphics, ByVal state As States, ByVal backcolor As Color, imgLayout As ImagePosition, objImage As Image, bOutLineIfDown As Boolean)
        Try
            m_Image = objImage
            m_ImageLayout = imgLayout
            ' This colour is the only input that changes the Normal and pressed faces.
            m_ThemeColour = backcolor
            m_bOutLineIfDown = bOutLineIfDown


            Select Case state ' Which state ?
                Case States.MouseDown
                    DrawDownButtonBody(e)

                    ' A 3-pixel yellow frame at (X+2,Y+2,Width-4,Height-4) is drawn over the
                    ' pressed fill; 100x40 bounds give 96x36.
                    If m_bOutLineIfDown = True Then
                        Dim p As Pen
                        p = New Pen(Color.Yellow)
                        p.Width = 3
                        e.DrawRectangle(p, New Rectangle(My.X + 2, My.Y + 2, My.Width - 4, My.Height - 4))
                        p.Dispose()
                        p = Nothing
                    End If
                Case States.Disabled
                    DrawDisabledButtonBody(e)
                ' Normal, and every state other than MouseDown and Disabled, gets the plain fill.
                Case Else
                    DrawButtonBody(e)
            End Select
        Catch ex As Exception

        End Try
    End Sub
    'Puts the tags and text in to a Label
    '-----------------------------------------------
    Public Sub DrawText(ByVal e As Graphics, ByVal s As States, ByVal text As String, ByVal objFont As Font, ByVal objTextColour As Color, ByVal bSizeToFit As Boolean, szBottomLeft As String, szBottomRight As String, ByVal eTextPosition As TextAlignment, ByVal arrTopLeftIcons As ArrayList, ByVal arrTopRightQtys As ArrayList)
        ' Calls the DrawText sub to put the text onto the theme
        cUtils.DrawText(m_Image, m_ImageLayout, e, s, text, objFont, objTextColour, bSizeToFit, My, TextEffects, szBottomLeft, szBottomRight, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
    End Sub
    ''' <summary>
    ''' This overload adds szTopLeftText and draws with the image and layout from the last DrawTheme
    ''' call.
    ''' </summary>
    Public Sub DrawText(e As Graphics, s As States, text As String, font As Font, forecolor As Color, bSizeToFit As Boolean, szBottomLeft As String, szBottomRight As String, eTextPosition As TextAlignment, arrTopLeftIcons As ArrayList, arrTopRightQtys As ArrayList, szTopLeftText As String)
        cUtils.DrawText(m_Image, m_ImageLayout, e, s, text, font, forecolor, bSizeToFit, My, TextEffects, szBottomLeft, szBottomRight, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
    End Sub

End Class
End Namespace
