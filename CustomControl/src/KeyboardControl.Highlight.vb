' Paints the keyboard control and manages its highlighted keys. PaintIt draws, in order, either
' the title bar (backdrop, home button, right-aligned header buttons and three header strings) or
' the text pane, then the background image, the keys of the current page and the page-scroll keys.
' It sizes the title bar and scroll keys on first paint by measuring text. The timer handler
' either repeats the held key with a shrinking interval or, in program mode, repaints highlighted
' keys. The public Set* methods copy one value onto every key whose Hilight flag is set, then
' repaint.
#Region "Imports"
Imports System.Drawing.Drawing2D
Imports CustomControl.Theme
#End Region

Namespace CustomControl
Partial Public Class KeyboardControl
    Inherits System.Windows.Forms.Control
#Region "Member Data"

    ''' <summary>
    ''' Left edge of the text pane rectangle built in PaintIt; the keyboard's background image uses
    ''' the same horizontal span.
    ''' </summary>
    Private m_iStartXPos As Integer

    Private m_bHilightEnabled As Boolean
    ''' <summary>
    ''' Height of bottom scroll keys or width of side scroll keys; zero makes PaintIt measure it
    ''' from the control font on the next paint.
    ''' </summary>
    Private m_iPageScrollSize As Integer
    ''' <summary>
    ''' When True and the title bar is shown, the text pane is painted instead of the header
    ''' backdrop, buttons and strings.
    ''' </summary>
    Private m_bShowTextPane As Boolean
    Private m_bPassword As Boolean
    ''' <summary>
    ''' Number of trailing characters PaintTextPane shows after an inserted decimal point; zero or
    ''' less shows the text unchanged.
    ''' </summary>
    Private m_iDecimalPlaces As Integer
    Private m_HeaderText As String
    Private m_szPaneText1 As String
    Private m_szPaneText2 As String
    Private m_bShowTitleBar As Boolean
    Private m_iMaxKeyboardWidth As Integer
    Private m_DefaultFontColorBrush As SolidBrush
    Private m_objBackImage As Image
    Private m_eImageScaleMode As eImageScaleMode
    Private m_objTextPaneText As String

    Private m_HeaderBackColour As Color
    Private m_HeaderTextColour As Color

    Private m_objHeaderBrush As SolidBrush
    Private m_HeaderFontName As String
    Private m_HeaderFontSize As Single
    Private m_HeaderFontstyle As FontStyle

    ''' <summary>
    ''' Shared by all three header strings; PaintIt resets its Alignment before each DrawString, so
    ''' the order of those steps matters.
    ''' </summary>
    Private m_objHeaderFormat As StringFormat


    ''' <summary>
    ''' Chooses where PaintIt places the home button: Far at the right edge, Near at the left,
    ''' Center in the middle.
    ''' </summary>
    Private m_eHomeButtonLocation As StringAlignment
    Private m_sLeftFmt As StringFormat

#End Region

    ''' <summary>
    ''' The timer is disabled while the handler runs and re-enabled at the end, so ticks do not pile
    ''' up during a slow repaint.
    ''' </summary>
    Private Sub m_Timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_Timer.Tick
        Dim iSpeed As Integer

        If m_Timer IsNot Nothing Then
            m_Timer.Enabled = False
        End If

        ' Outside program mode each tick repeats the current key and speeds up. Starting from 300
        ' ms the interval goes 250, 200, 150, 100, 50; once below 100 it is set back to 100, so it
        ' then alternates between 100 and 50.
        If m_bProgramMode = False Then


            ' This exit skips the re-enable at the end of the handler, so the timer stays stopped
            ' when no key is held.
            If m_objCurrKey Is Nothing Then Exit Sub

            RaiseEvent OnRepeatKey(Me, New cKeyboardEventArgs(m_objCurrKey, 0, 0, 0, 0))

            iSpeed = m_Timer.Interval - 50

            If m_Timer.Interval < 100 Then
                ' Any error from setting the interval is ignored and the previous interval is
                ' kept.
                Try
                    m_Timer.Interval = 100
                Catch ex As System.Exception
                End Try
            Else
                m_Timer.Interval = iSpeed
            End If


        Else

            ' In program mode with highlighting on, each tick repaints only the rectangles of
            ' highlighted keys and advances the tick counter.
            If m_bHilightEnabled = True Then

                For Each objDE As DictionaryEntry In m_objCurrentPage.m_CollKeys
                    Dim objKey As cButton = DirectCast(objDE.Value, cButton)
                    If objKey IsNot Nothing Then
                        If objKey.Hilight = True Then
                            SafeInvalidateRect(objKey.Rect, False)
                        End If
                    End If
                Next

                m_lTickCol += 1
                ' The counter wraps through the six values 0 to 5.
                If m_lTickCol > 5 Then m_lTickCol = 0
            End If


        End If

        If m_Timer IsNot Nothing Then
            m_Timer.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Only keys on the current page are cleared, and nothing is repainted here.
    ''' </summary>
    Public Sub UnHilightAllKeys()
        For Each objDE As DictionaryEntry In m_objCurrentPage.m_CollKeys
            Dim objKey As cButton = DirectCast(objDE.Value, cButton)
            If objKey IsNot Nothing Then
                If objKey.Hilight = True Then objKey.Hilight = False
            End If
        Next

    End Sub

    ''' <summary>
    ''' Walks the grid of positions 1 to m_iKEYS_ACCROSS by 1 to m_iKEYS_DOWN and counts the cells
    ''' whose key is highlighted; empty cells are skipped.
    ''' </summary>
    Public Function Hilighted() As Integer


        Dim lCount As Long
        lCount = 0


        For iKeysAcross As Integer = 1 To m_iKEYS_ACCROSS
            For iKeysDown As Integer = 1 To m_iKEYS_DOWN
                Dim objKey As cButton = GetKey(iKeysAcross, iKeysDown)
                If objKey IsNot Nothing Then
                    If objKey.Hilight = True Then
                        lCount += 1
                    End If
                End If
            Next
        Next

        Return CInt(lCount)

    End Function
    ''' <summary>
    ''' Like the other Set* methods below, this changes only keys with Hilight set. It repaints the
    ''' whole control even when no key matched.
    ''' </summary>
    Public Sub SetHilightFont(szFontName As String, iFontSize As Single, eFontStyle As FontStyle)
        'Sets all teh hilighted keys to teh new values
        For iKeysAcross As Integer = 1 To m_iKEYS_ACCROSS
            For iKeysDown As Integer = 1 To m_iKEYS_DOWN
                Dim objKey As cButton = GetKey(iKeysAcross, iKeysDown)
                If objKey IsNot Nothing Then
                    If objKey.Hilight = True Then
                        objKey.FontName = szFontName
                        objKey.FontSize = iFontSize
                        objKey.FontStyle = eFontStyle
                    End If
                End If
            Next
        Next

        SafeInvalidate()
    End Sub
    ''' <summary>
    ''' Returns the highlighted keys in column order: every row of the first column before moving to
    ''' the next column.
    ''' </summary>
    Public Function GetHilightedKeys() As ArrayList
        Dim arrReturn As New ArrayList

        For iKeysAcross As Integer = 1 To m_iKEYS_ACCROSS
            For iKeysDown As Integer = 1 To m_iKEYS_DOWN
                Dim objKey As cButton = GetKey(iKeysAcross, iKeysDown)
                If objKey IsNot Nothing Then
                    If objKey.Hilight = True Then
                        arrReturn.Add(objKey)
                    End If
                End If
            Next
        Next
        Return arrReturn
    End Function
    ''' <summary>
    ''' Unlike the other setters, this does not repaint the control.
    ''' </summary>
    Public Sub SetSecurity(szData As String)

        For iKeysAcross As Integer = 1 To m_iKEYS_ACCROSS
            For iKeysDown As Integer = 1 To m_iKEYS_DOWN
                Dim objKey As cButton = GetKey(iKeysAcross, iKeysDown)
                If objKey IsNot Nothing Then
                    If objKey.Hilight = True Then
                        objKey.SecurityGroupsFlag = szData
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Keys are matched by their Key property, not by reference, and only the first match on the
    ''' current page is changed. A repaint happens only when the state actually changes, so setting
    ''' the same state twice costs nothing.
    ''' </summary>
    Public Sub SetButtonState(objKey As cButton, eNewState As CustomControl.Theme.States)
        Dim objDE As DictionaryEntry
        Dim UpdateKey As Boolean = False

        For Each objDE In m_objCurrentPage.m_CollKeys
            Dim objDEkey As cButton
            If objDE.Value IsNot Nothing Then
                objDEkey = DirectCast(objDE.Value, cButton)
                If objDEkey.Key = objKey.Key Then
                    If objDEkey.ButtonState = eNewState Then Exit For

                    objDEkey.ButtonState = eNewState
                    UpdateKey = True

                    Exit For
                End If
            End If
        Next

        If UpdateKey = True Then
            SafeInvalidate()
        End If

    End Sub
    ''' <summary>
    ''' Sets the security-enabled flag on highlighted keys and repaints.
    ''' </summary>
    Public Sub SetSecurityEnabled(bEnabled As Boolean)


        For iKeysAcross As Integer = 1 To m_iKEYS_ACCROSS
            For iKeysDown As Integer = 1 To m_iKEYS_DOWN
                Dim objKey As cButton = GetKey(iKeysAcross, iKeysDown)
                If objKey IsNot Nothing Then
                    If objKey.Hilight = True Then
                        objKey.SecurityEnabled = bEnabled
                    End If
                End If
            Next
        Next

        SafeInvalidate()

    End Sub

    Public Sub SetHilightThemeColour(lColour As System.Drawing.Color)

        For iKeysAcross As Integer = 1 To m_iKEYS_ACCROSS
            For iKeysDown As Integer = 1 To m_iKEYS_DOWN
                Dim objKey As cButton = GetKey(iKeysAcross, iKeysDown)
                If objKey IsNot Nothing Then
                    If objKey.Hilight = True Then
                        objKey.ButtonColour = lColour
                    End If
                End If
            Next
        Next

        SafeInvalidate()

    End Sub
    Public Sub SetHilightTextColour(lColour As System.Drawing.Color)

        For iKeysAcross As Integer = 1 To m_iKEYS_ACCROSS
            For iKeysDown As Integer = 1 To m_iKEYS_DOWN
                Dim objKey As cButton = GetKey(iKeysAcross, iKeysDown)
                If objKey IsNot Nothing Then
                    If objKey.Hilight = True Then
                        objKey.TextColour = lColour
                    End If
                End If
            Next
        Next

        SafeInvalidate()

    End Sub
    Public Sub SetHilightKeyType(lValue As cButton.enumKeyTypes)

        For iKeysAcross As Integer = 1 To m_iKEYS_ACCROSS
            For iKeysDown As Integer = 1 To m_iKEYS_DOWN
                Dim objKey As cButton = GetKey(iKeysAcross, iKeysDown)
                If objKey IsNot Nothing Then
                    If objKey.Hilight = True Then
                        objKey.KeyType = lValue
                    End If
                End If
            Next
        Next

        SafeInvalidate()

    End Sub


    ''' <summary>
    ''' Zero means unset: PaintIt then measures the header font and replaces it.
    ''' </summary>
    Public Property HeaderSize() As Integer
        Get
            Return m_iTitleHeight
        End Get
        Set(ByVal Value As Integer)
            ' Key layout is recalculated only on a real change, because the title height takes
            ' space from the key area.
            If m_iTitleHeight <> Value Then

                m_iTitleHeight = Value
                CalcKeyDimensions()

            End If
        End Set
    End Property


    ''' <summary>
    ''' Draws a plain normal-state button as the pane background, then the pane text over it with
    ''' the header font.
    ''' </summary>
    Private Sub PaintTextPane(ByRef g As System.Drawing.Graphics, ByVal r As Rectangle)

        cUtils.DrawButton(g, String.Empty, String.Empty, String.Empty, KeyboardTheme, r.X, r.Y, r.Width, r.Height, States.Normal,
                Me.DefaultButtonColor, Color.Black, False, CustomControl.Theme.ImagePosition.CentreNoSizing, Nothing, False, Nothing, False, CustomControl.Theme.TextAlignment.Centre, Nothing, Nothing)


        ' An empty pane text leaves just the blank button.
        If m_objTextPaneText <> String.Empty Then

            Dim szText As String
            Dim objFont As Font


            szText = New String(String.Empty)

            ' Password mode shows one asterisk per character, so only the length of the text is
            ' revealed.
            If m_bPassword = True Then
                szText = szText.PadLeft(m_objTextPaneText.Length, "*"c)
            Else

                If m_iDecimalPlaces > 0 Then
                    szText = m_objTextPaneText
                    ' With 2 decimal places, "12345" becomes "123.45". When the text is no longer
                    ' than the decimal places, it is zero-padded after "0.", so "5" becomes "0.05"
                    ' and "12" becomes "0.12".
                    If szText.Length > m_iDecimalPlaces Then
                        Dim iPos As Integer
                        iPos = szText.Length - m_iDecimalPlaces
                        szText = szText.Insert(iPos, ".")

                    Else
                        szText = "0." & szText.PadLeft(m_iDecimalPlaces, "0"c)

                    End If

                Else
                    szText = m_objTextPaneText
                End If
            End If


            ' A new font is fetched for each paint and disposed below, after drawing.
            objFont = cFonts.GetFont(HeaderFontName, HeaderFontSize, HeaderFontStyle)

            Try
                g.DrawString(szText, objFont, Me.m_DefaultFontColorBrush, r, m_sLeftFmt)
            Catch ex As System.Exception
            End Try


            objFont.Dispose()
            objFont = Nothing


        End If

    End Sub

    Private Sub PaintHeaderRect(ByRef g As Graphics, ByVal objHeadRec As Rectangle)
        cUtils.PaintHeaderRect(g, objHeadRec, HeaderBackColour, HeaderTheme, HeaderBitMapImage)
    End Sub

    ''' <summary>
    ''' r is the invalidated area; each part is drawn only if it intersects r, so partial repaints
    ''' skip the rest.
    ''' </summary>
    Private Sub PaintIt(ByRef g As Graphics, ByVal r As Rectangle)

        Dim objFont As Font

        objFont = cFonts.GetFont(HeaderFontName, HeaderFontSize, HeaderFontStyle)


        ' The first paint sets the title height from the header font's line height plus 4 pixels,
        ' then recalculates the key layout for the new height.
        If m_iTitleHeight = 0 Then
            Dim SizeText As SizeF = g.MeasureString("X", objFont)
            If SizeText.Height > 0 Then
                m_iTitleHeight = CInt(SizeText.Height + 4)
                CalcKeyDimensions()
            End If
        End If

        ' The page-scroll size is measured the same way, but with the control's own font.
        If m_iPageScrollSize = 0 Then
            Dim SizeText As SizeF = g.MeasureString("X", Font)
            m_iPageScrollSize = CInt(SizeText.Height + 4)
            CalcKeyDimensions()
        End If


        Dim rHeaderRect As New Rectangle(0, 0, Width, m_iTitleHeight)
        Dim rHeaderTextRect As New Rectangle(0, 0, Width, m_iTitleHeight)
        ' These three rectangles all start at full width. A Far home button narrows the keyboard
        ' and header-buttons rectangles, and pane text 2 later moves the header-buttons
        ' rectangle's X.
        Dim rKeyBoardRect As New Rectangle(0, 0, Width, m_iTitleHeight)

        Dim rHeaderButtonsRect As New Rectangle(0, 0, Width, m_iTitleHeight)
        Dim iHomeWidth As Integer
        Dim iKeyGapWidth As Integer

        ' Total width of the gaps between the keys across, for example gap 3 with 10 keys gives
        ' 27.
        If KeyGap > 0 Then
            iKeyGapWidth = (KeyGap * KeysAccross) - KeyGap
        End If

        ' Spans the keyboard's own width plus its gaps, starting at m_iStartXPos; its bottom edge
        ' is also the top of the background image.
        Dim rPasswordRect As New Rectangle(m_iStartXPos, 0, m_iMaxKeyboardWidth + iKeyGapWidth, m_iTitleHeight)

        g.SmoothingMode = Drawing2D.SmoothingMode.HighSpeed
        If m_bShowTitleBar = True Then
            If m_bShowTextPane = False Then

                'paint backdrop
                If r.IntersectsWith(rHeaderRect) = True Then
                    PaintHeaderRect(g, rHeaderRect)

                    If m_objHomeButton IsNot Nothing Then

                        Dim iAmountRemovedForRvalue As Integer = 0


                        If KeyGap > 0 Then
                            ' The home button covers KeysRight keys plus one gap per key. With
                            ' KeysRight 2, KeyWidth 40 and KeyGap 4, the width is 80 + 8 = 88, and
                            ' the button is then shifted right by half the gap, 2.
                            iAmountRemovedForRvalue = m_objHomeButton.KeysRight * KeyGap
                        Else
                            iAmountRemovedForRvalue = 0
                        End If

                        Dim iAmountToLeaveOfKeyGap As Integer = 0
                        If KeyGap > 0 Then
                            Try
                                iAmountToLeaveOfKeyGap = CInt(KeyGap / 2)
                            Catch ex As Exception
                                iAmountToLeaveOfKeyGap = 0
                            End Try

                        End If

                        iHomeWidth = (m_objHomeButton.KeysRight * KeyWidth) + iAmountRemovedForRvalue


                        Select Case m_eHomeButtonLocation
                            Case StringAlignment.Far
                                ' With Far placement the home width is taken off the right-hand
                                ' text areas, so pane text 1 ends just left of the button.
                                rKeyBoardRect.Width = Width - iHomeWidth
                                rHeaderButtonsRect.Width = Width - iHomeWidth
                                m_objHomeButton.xPos = Width - iHomeWidth
                            Case StringAlignment.Near
                                m_objHomeButton.xPos = 1
                            Case StringAlignment.Center
                                m_objHomeButton.xPos = CInt((Width / 2) - (iHomeWidth / 2))
                        End Select
                        m_objHomeButton.xPos += iAmountToLeaveOfKeyGap
                        m_objHomeButton.yPos = 2

                        ' Header buttons are restyled from the header colours and font on every
                        ' paint, so any value set on them elsewhere is overwritten here.
                        m_objHomeButton.ButtonColour = m_HeaderBackColour
                        m_objHomeButton.TextColour = m_HeaderTextColour
                        m_objHomeButton.FontSize = m_HeaderFontSize
                        m_objHomeButton.FontName = m_HeaderFontName
                        m_objHomeButton.FontStyle = m_HeaderFontstyle
                        m_objHomeButton.SingleKeyHeight = rHeaderRect.Height - 4

                        m_objHomeButton.SingleKeyWidth = KeyWidth

                        m_objHomeButton.KeyGap = KeyGap

                        Try
                            DrawKey(m_objHomeButton, g, m_objHomeButton.Rect, Me.SmallDevice)
                        Catch ex As System.Exception
                        End Try

                    End If

                    ' Header buttons are laid out right to left from the client width, each step
                    ' being the header height times KeysRight (at least one). With width 800 and
                    ' height 30, keys with KeysRight 0 and 2 land at 770 and 710.
                    If m_arrHeaderButtons.Count > 0 Then

                        Dim iTotal As Integer
                        Dim iHeight As Integer
                        Dim objKey As cButton

                        iHeight = rHeaderRect.Height - 4
                        iTotal = ClientRectangle.Width

                        For Each objKey In m_arrHeaderButtons
                            If objKey.KeysRight < 1 Then
                                iTotal -= rHeaderRect.Height
                            Else
                                iTotal -= rHeaderRect.Height * objKey.KeysRight
                            End If

                            objKey.xPos = iTotal
                            objKey.yPos = 2
                            objKey.ButtonColour = m_HeaderBackColour
                            objKey.TextColour = m_HeaderTextColour
                            objKey.FontSize = m_HeaderFontSize
                            objKey.FontName = m_HeaderFontName
                            objKey.FontStyle = m_HeaderFontstyle
                            objKey.SingleKeyHeight = iHeight
                            ' Width equals height, so each header button is drawn square whatever
                            ' its KeysRight.
                            objKey.SingleKeyWidth = iHeight

                            objKey.KeyGap = KeyGap

                            Try
                                DrawKey(objKey, g, objKey.Rect, True)
                            Catch ex As System.Exception
                            End Try

                        Next
                    End If

                End If


                If r.IntersectsWith(rHeaderTextRect) = True Then
                    If m_HeaderText IsNot Nothing AndAlso m_HeaderText.Length > 0 Then
                        ' The header text is left-aligned across the full title bar.
                        m_objHeaderFormat.Alignment = StringAlignment.Near
                        Try
                            g.DrawString(m_HeaderText, objFont, m_objHeaderBrush, rHeaderTextRect, m_objHeaderFormat)
                        Catch ex As System.Exception
                        End Try
                    End If
                End If

                If r.IntersectsWith(rKeyBoardRect) = True Then
                    If m_szPaneText1 IsNot Nothing AndAlso m_szPaneText1.Length > 0 Then
                        ' Pane text 1 is right-aligned, ending at the home button when the button
                        ' is on the right.
                        m_objHeaderFormat.Alignment = StringAlignment.Far
                        Try
                            g.DrawString(m_szPaneText1, objFont, m_objHeaderBrush, rKeyBoardRect, m_objHeaderFormat)
                        Catch ex As System.Exception
                        End Try
                    End If
                End If

                If r.IntersectsWith(rHeaderButtonsRect) = True Then
                    If m_szPaneText2 IsNot Nothing AndAlso m_szPaneText2.Length > 0 Then
                        Dim iXPos As Integer
                        ' Pane text 2 sits to the left of pane text 1 with a 5-pixel margin: the
                        ' width, less the home width, less both measured text widths. The home
                        ' width is zero unless the home button was placed in this paint.
                        iXPos = Width - iHomeWidth
                        iXPos = CInt(iXPos - g.MeasureString(m_szPaneText1, objFont).Width)
                        iXPos = CInt(iXPos - g.MeasureString(m_szPaneText2, objFont).Width)
                        iXPos -= 5

                        rHeaderButtonsRect.X = iXPos
                        m_objHeaderFormat.Alignment = StringAlignment.Near
                        Try
                            g.DrawString(m_szPaneText2, objFont, m_objHeaderBrush, rHeaderButtonsRect, m_objHeaderFormat)
                        Catch ex As System.Exception
                        End Try
                    End If
                End If
            Else

                ' In text-pane mode only the pane is drawn in the title area; the header buttons
                ' and strings are not painted.
                If r.IntersectsWith(rPasswordRect) = True Then
                    PaintTextPane(g, rPasswordRect)
                End If
            End If
        End If

        Try
            objFont.Dispose()
        Catch ex As System.Exception
        End Try

        objFont = Nothing


        'process keys
        If m_objCurrentPage IsNot Nothing Then


            ' The background image fills the area below the title bar within the keyboard's span.
            ' eNone and unknown modes both draw it unstretched.
            If m_objBackImage IsNot Nothing Then
                Select Case m_eImageScaleMode
                    Case eImageScaleMode.eScale
                        DrawImageScale(m_objBackImage, New Rectangle(rPasswordRect.Left, rPasswordRect.Bottom, rPasswordRect.Width, Height - rPasswordRect.Bottom), g)
                    Case eImageScaleMode.eStrech
                        DrawImage(m_objBackImage, New Rectangle(rPasswordRect.Left, rPasswordRect.Bottom, rPasswordRect.Width, Height - rPasswordRect.Bottom), g, True)
                    Case eImageScaleMode.eNone
                        DrawImage(m_objBackImage, New Rectangle(rPasswordRect.Left, rPasswordRect.Bottom, rPasswordRect.Width, Height - rPasswordRect.Bottom), g, False)
                    Case Else
                        DrawImage(m_objBackImage, New Rectangle(rPasswordRect.Left, rPasswordRect.Bottom, rPasswordRect.Width, Height - rPasswordRect.Bottom), g, False)
                End Select
            End If

            For Each objDE As DictionaryEntry In m_objCurrentPage.m_CollKeys
                Dim objKey As cButton = DirectCast(objDE.Value, cButton)

                If objKey IsNot Nothing Then
                    ' Keys with zero width or height in key units are never drawn.
                    If objKey.KeysDown > 0 And objKey.KeysRight > 0 Then
                        If r.IntersectsWith(objKey.Rect) = True Then
                            ' Drawing errors are caught per key, so one failing key does not stop
                            ' the rest of the page from painting.
                            Try
                                DrawKey(objKey, g, objKey.Rect, SmallDevice)
                                DoHiLightKey(objKey, g)
                            Catch ex As System.Exception
                            End Try
                        End If
                    End If
                End If
            Next
        End If


        Dim iXPos2 As Integer

        ' Scroll keys appear only when there is more than one page, and are placed on every paint
        ' from the current size.
        If MaxPage > 1 Then


            Select Case m_eShowPageScrollKeys

                Case ePageScrollPos.eBottom
                    ' At the bottom the two keys split the width in half, for example 0 and 400 on
                    ' an 800-pixel control, both m_iPageScrollSize high.
                    For iKeyToMake As Integer = 0 To 1
                        m_objPageKeys(iKeyToMake).SingleKeyWidth = CInt(Width / 2)
                        m_objPageKeys(iKeyToMake).KeyGap = KeyGap
                        m_objPageKeys(iKeyToMake).SingleKeyHeight = m_iPageScrollSize
                        m_objPageKeys(iKeyToMake).xPos = iXPos2
                        m_objPageKeys(iKeyToMake).yPos = Height - m_iPageScrollSize

                        If r.IntersectsWith(m_objPageKeys(iKeyToMake).Rect) = True Then
                            Try
                                DrawKey(m_objPageKeys(iKeyToMake), g, m_objPageKeys(iKeyToMake).Rect, SmallDevice)
                            Catch ex As System.Exception
                            End Try
                        End If

                        iXPos2 = CInt(iXPos2 + Width / 2)

                    Next
                ' At the sides each key is a full-height strip m_iPageScrollSize wide, the first
                ' at the left edge and the second at the right edge.
                Case ePageScrollPos.eSides
                    m_objPageKeys(0).KeyGap = KeyGap
                    m_objPageKeys(0).SingleKeyWidth = m_iPageScrollSize
                    m_objPageKeys(0).SingleKeyHeight = Height
                    m_objPageKeys(0).xPos = 0
                    m_objPageKeys(0).yPos = 0
                    If r.IntersectsWith(m_objPageKeys(0).Rect) = True Then
                        Try
                            DrawKey(m_objPageKeys(0), g, m_objPageKeys(0).Rect, SmallDevice)
                        Catch ex As System.Exception
                        End Try
                    End If

                    m_objPageKeys(1).KeyGap = KeyGap
                    m_objPageKeys(1).SingleKeyWidth = m_iPageScrollSize
                    m_objPageKeys(1).SingleKeyHeight = Height
                    m_objPageKeys(1).xPos = Width - m_iPageScrollSize
                    m_objPageKeys(1).yPos = 0
                    If r.IntersectsWith(m_objPageKeys(1).Rect) = True Then
                        Try
                            DrawKey(m_objPageKeys(1), g, m_objPageKeys(1).Rect, SmallDevice)
                        Catch ex As System.Exception
                        End Try
                    End If
            End Select
        End If
    End Sub


End Class
End Namespace
