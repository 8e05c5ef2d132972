' Paints themed buttons and header bands with GDI+. DrawButton picks a theme class from the enum.
' That class paints the button face first and then its own text. The shared DrawText and DrawImage
' here lay out a button's contents inside one rectangle. DrawText reserves bands for an optional
' bottom-left caption and, in the longer overload, a top-left caption. It shrinks fonts one point
' at a time until text fits, and it places an optional image whose drawn size narrows or pushes
' down the main text area. It also adds top-left icons and right-to-left quantity bubbles
' described by cTextObject. Fonts, brushes and string formats created in a call are disposed
' within that call, while the caller's font and Image objects are left alone.
Imports System.Drawing.Drawing2D

Namespace CustomControl.Theme
''' <summary>
''' Holds only shared drawing helpers and a nested value class, so there is no instance state to set
''' up before calling them.
''' </summary>
Public Class cUtils

    ''' <summary>
    ''' Immutable description of one top-right quantity bubble: its text, text colour, fill colour
    ''' and whether a filled circle is drawn behind it. DrawText expects every element of
    ''' arrTopRightQtys to be one of these.
    ''' </summary>
    Public Class cTextObject

#Region "    GetterFunctions"
        ''' <summary>
        ''' Never returns Nothing: a null text reads as an empty string, so DrawText can test Length
        ''' and skip the bubble without a separate null check.
        ''' </summary>
        Public ReadOnly Property TextValue As String
            Get
                If m_szText Is Nothing Then
                    Return String.Empty
                End If
                Return m_szText
            End Get
        End Property

        ''' <summary>
        ''' Colour of the bubble text brush in DrawText; it is used in every button state, so a
        ''' disabled button does not grey it.
        ''' </summary>
        Public ReadOnly Property PenColour As Color
            Get
                Return m_lPenColour
            End Get
        End Property

        ''' <summary>
        ''' Fill colour of the circle drawn behind the bubble text, read only when FillRound is
        ''' True.
        ''' </summary>
        Public ReadOnly Property BackColour As Color
            Get
                Return m_lBackColour
            End Get
        End Property

        ''' <summary>
        ''' When True, DrawText fills an ellipse in BackColour behind the text; when False, only the
        ''' text is drawn.
        ''' </summary>
        Public ReadOnly Property FillRound As Boolean
            Get
                Return m_bFillRound
            End Get
        End Property

#End Region

#Region "    PrivateVariables"
        ''' <summary>
        ''' Backing fields set once in the constructor; no member writes them afterwards, so an
        ''' instance never changes after creation.
        ''' </summary>
        Private m_szText As String
        Private m_lPenColour As Color
        Private m_lBackColour As Color
        Private m_bFillRound As Boolean

#End Region

        ''' <summary>
        ''' Stores the values as given; a Nothing text is accepted here and turned into an empty
        ''' string only when read through TextValue.
        ''' </summary>
        Public Sub New(szText As String, objPenColor As Color, objBackColour As Color, bFillRound As Boolean)
            Me.m_szText = szText
            Me.m_lPenColour = objPenColor
            Me.m_lBackColour = objBackColour
            Me.m_bFillRound = bFillRound
        End Sub

    End Class

    ''' <summary>
    ''' Paints one complete button. A theme object is built for the rectangle (x, y, iWidth,
    ''' iHeight), and its DrawTheme paints the face before its DrawText paints captions and images
    ''' over it. Swapping the two calls would hide the text under the background. The theme classes
    ''' do not share one DrawTheme signature, so each branch passes its arguments in that class's
    ''' own order.
    ''' </summary>
    Public Shared Sub DrawButton(e As Graphics, szKeyText As String, szBottomLeftText As String, szBottomRightText As String,
                                 eTheme As fsButton.Themes, x As Integer, y As Integer, iWidth As Integer, iHeight As Integer,
                                 eState As States, objButtonColor As Color, objTextColor As Color, bTextFX As Boolean,
                                 eImagePosition As ImagePosition, objImage As Image, bOutLineIfDown As Boolean,
                                 objFont As Font, bSizeToFit As Boolean, eTextPosition As TextAlignment, arrTopLeftIcons As ArrayList, arrTopRightQtys As ArrayList)
        ' Every theme receives this same rectangle; nothing here checks for a zero or negative
        ' width or height.
        Dim objRect As New Rectangle(x, y, iWidth, iHeight)

        ' A theme value matched by no Case falls to the Case Else branch and paints as
        ' LiquidChromeXP.
        Select Case eTheme
            ' LiquidChromeXP, SoftGlassXP and WindowsXP take the button colour before the
            ' text-effects flag.
            Case fsButton.Themes.LiquidChromeXP
                Dim LiquidChromeTheme As New Theme.LiquidChromeXP(objRect)
                LiquidChromeTheme.DrawTheme(e, eState, objButtonColor, bTextFX, eImagePosition, objImage, bOutLineIfDown)
                LiquidChromeTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
            Case fsButton.Themes.SoftGlassXP
                Dim SoftXPTheme As New Theme.SoftGlassXP(objRect)
                SoftXPTheme.DrawTheme(e, eState, objButtonColor, bTextFX, eImagePosition, objImage, bOutLineIfDown)
                SoftXPTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
            Case fsButton.Themes.WindowsXP
                Dim OfficeXPTheme As New Theme.WindowsXP(objRect)
                OfficeXPTheme.DrawTheme(e, eState, objButtonColor, bTextFX, eImagePosition, objImage, bOutLineIfDown)
                OfficeXPTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
            ' Square1, Square2, StandardSquare, Aqua and OfficeXP take the text-effects flag
            ' before the button colour.
            Case fsButton.Themes.Square1
                Dim XPTheme As New Theme.Square1(objRect)
                XPTheme.DrawTheme(e, eState, bTextFX, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                XPTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
            Case fsButton.Themes.Square2
                Dim XPTheme As New Theme.Square2(objRect)
                XPTheme.DrawTheme(e, eState, bTextFX, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                XPTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
            Case fsButton.Themes.SimpleSquare
                Dim SimpleSquareXPTheme As New Theme.StandardSquare(objRect)
                SimpleSquareXPTheme.DrawTheme(e, eState, bTextFX, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                SimpleSquareXPTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
            Case fsButton.Themes.Aqua
                Dim AquaTheme As New Theme.Aqua(objRect)
                AquaTheme.DrawTheme(e, eState, bTextFX, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                AquaTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
            ' Hover3D takes no button colour at all, so objButtonColor has no effect on this
            ' theme's face.
            Case fsButton.Themes.Hover3D
                Dim Hover3DTheme As New Theme.Hover3D(objRect)
                Hover3DTheme.DrawTheme(e, eState, bTextFX, eImagePosition, objImage, bOutLineIfDown)
                Hover3DTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
            Case fsButton.Themes.OfficeXP
                Dim OfficeXPTheme As New Theme.OfficeXP(objRect)
                OfficeXPTheme.DrawTheme(e, eState, bTextFX, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                OfficeXPTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
            ' Office2003, Macintosh, SoftTouch, VistaTheme, Square3, FlatRoundTheme, NoTheme and
            ' the fallback all receive a fixed False in the text-effects slot, so bTextFX does not
            ' reach them.
            Case fsButton.Themes.Office2003
                Dim Office2003Theme As New Theme.Office2003(objRect)
                Office2003Theme.DrawTheme(e, eState, False, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                Office2003Theme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
            Case fsButton.Themes.Macintosh
                Dim MacintoshTheme As New Theme.Macintosh(objRect)
                MacintoshTheme.DrawTheme(e, eState, False, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                MacintoshTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
            Case fsButton.Themes.SoftTouch
                Dim SoftTouchTheme As New Theme.SoftTouch(objRect)
                SoftTouchTheme.DrawTheme(e, eState, False, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                SoftTouchTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
            Case fsButton.Themes.Vista
                Dim VistaThemeA As New Theme.VistaTheme(objRect)
                VistaThemeA.DrawTheme(e, eState, False, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                VistaThemeA.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
            ' Square3, like NoTheme below, uses the colour-then-flag order with the flag fixed to
            ' False.
            Case fsButton.Themes.Square3
                Dim XPTheme As New Theme.Square3(objRect)
                XPTheme.DrawTheme(e, eState, objButtonColor, False, eImagePosition, objImage, bOutLineIfDown)
                XPTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
            Case fsButton.Themes.FlatRoundTheme
                Dim FRT As New Theme.FlatRoundTheme(objRect)
                FRT.DrawTheme(e, eState, False, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                FRT.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
            ' Windows8 takes no text-effects flag: the button colour is followed directly by the
            ' image position.
            Case fsButton.Themes.Windows8
                Dim WS8 As New Theme.Windows8(objRect)
                WS8.DrawTheme(e, eState, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                WS8.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
            Case fsButton.Themes.NoTheme
                Dim NoThemeTheme As New Theme.NoTheme(objRect)
                NoThemeTheme.DrawTheme(e, eState, objButtonColor, False, eImagePosition, objImage, bOutLineIfDown)
                NoThemeTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
            ' Fallback for any other theme value. It paints as LiquidChromeXP but with text
            ' effects forced off, unlike the explicit LiquidChromeXP case, which passes bTextFX.
            Case Else
                Dim LiquidChromeXPTheme As New Theme.LiquidChromeXP(objRect)
                LiquidChromeXPTheme.DrawTheme(e, eState, objButtonColor, False, eImagePosition, objImage, bOutLineIfDown)
                LiquidChromeXPTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys)
        End Select

    End Sub

    ''' <summary>
    ''' Same dispatch as the overload above, with the same per-theme argument orders and fallback.
    ''' The only change is that szTopLeftText is forwarded to each theme's DrawText so a caption can
    ''' be drawn in the top-left corner.
    ''' </summary>
    Public Shared Sub DrawButton(e As Graphics, szKeyText As String, szBottomLeftText As String, szBottomRightText As String,
                                 eTheme As fsButton.Themes, x As Integer, y As Integer, iWidth As Integer, iHeight As Integer,
                                 eState As States, objButtonColor As Color, objTextColor As Color, bTextFX As Boolean,
                                 eImagePosition As ImagePosition, objImage As Image, bOutLineIfDown As Boolean,
                                 objFont As Font, bSizeToFit As Boolean, eTextPosition As TextAlignment, arrTopLeftIcons As ArrayList, arrTopRightQtys As ArrayList, szTopLeftText As String)
        Dim objRect As New Rectangle(x, y, iWidth, iHeight)

        ' The branch list mirrors the first overload case for case, so a theme handled in one
        ' overload needs the same branch in the other to paint alike.
        Select Case eTheme
            Case fsButton.Themes.LiquidChromeXP
                Dim LiquidChromeTheme As New Theme.LiquidChromeXP(objRect)
                LiquidChromeTheme.DrawTheme(e, eState, objButtonColor, bTextFX, eImagePosition, objImage, bOutLineIfDown)
                LiquidChromeTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
            Case fsButton.Themes.SoftGlassXP
                Dim SoftXPTheme As New Theme.SoftGlassXP(objRect)
                SoftXPTheme.DrawTheme(e, eState, objButtonColor, bTextFX, eImagePosition, objImage, bOutLineIfDown)
                SoftXPTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
            Case fsButton.Themes.WindowsXP
                Dim OfficeXPTheme As New Theme.WindowsXP(objRect)
                OfficeXPTheme.DrawTheme(e, eState, objButtonColor, bTextFX, eImagePosition, objImage, bOutLineIfDown)
                OfficeXPTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
            Case fsButton.Themes.Square1
                Dim XPTheme As New Theme.Square1(objRect)
                XPTheme.DrawTheme(e, eState, bTextFX, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                XPTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
            Case fsButton.Themes.Square2
                Dim XPTheme As New Theme.Square2(objRect)
                XPTheme.DrawTheme(e, eState, bTextFX, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                XPTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
            Case fsButton.Themes.SimpleSquare
                Dim SimpleSquareXPTheme As New Theme.StandardSquare(objRect)
                SimpleSquareXPTheme.DrawTheme(e, eState, bTextFX, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                SimpleSquareXPTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
            Case fsButton.Themes.Aqua
                Dim AquaTheme As New Theme.Aqua(objRect)
                AquaTheme.DrawTheme(e, eState, bTextFX, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                AquaTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
            Case fsButton.Themes.Hover3D
                Dim Hover3DTheme As New Theme.Hover3D(objRect)
                Hover3DTheme.DrawTheme(e, eState, bTextFX, eImagePosition, objImage, bOutLineIfDown)
                Hover3DTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
            Case fsButton.Themes.OfficeXP
                Dim OfficeXPTheme As New Theme.OfficeXP(objRect)
                OfficeXPTheme.DrawTheme(e, eState, bTextFX, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                OfficeXPTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
            Case fsButton.Themes.Office2003
                Dim Office2003Theme As New Theme.Office2003(objRect)
                Office2003Theme.DrawTheme(e, eState, False, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                Office2003Theme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
            Case fsButton.Themes.Macintosh
                Dim MacintoshTheme As New Theme.Macintosh(objRect)
                MacintoshTheme.DrawTheme(e, eState, False, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                MacintoshTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
            Case fsButton.Themes.SoftTouch
                Dim SoftTouchTheme As New Theme.SoftTouch(objRect)
                SoftTouchTheme.DrawTheme(e, eState, False, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                SoftTouchTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
            Case fsButton.Themes.Vista
                Dim VistaThemeA As New Theme.VistaTheme(objRect)
                VistaThemeA.DrawTheme(e, eState, False, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                VistaThemeA.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
            Case fsButton.Themes.Square3
                Dim XPTheme As New Theme.Square3(objRect)
                XPTheme.DrawTheme(e, eState, objButtonColor, False, eImagePosition, objImage, bOutLineIfDown)
                XPTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
            Case fsButton.Themes.FlatRoundTheme
                Dim FRT As New Theme.FlatRoundTheme(objRect)
                FRT.DrawTheme(e, eState, False, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                FRT.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
            Case fsButton.Themes.Windows8
                Dim WS8 As New Theme.Windows8(objRect)
                WS8.DrawTheme(e, eState, objButtonColor, eImagePosition, objImage, bOutLineIfDown)
                WS8.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
            Case fsButton.Themes.NoTheme
                Dim NoThemeTheme As New Theme.NoTheme(objRect)
                NoThemeTheme.DrawTheme(e, eState, objButtonColor, False, eImagePosition, objImage, bOutLineIfDown)
                NoThemeTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
            ' As in the first overload, unknown themes paint as LiquidChromeXP with text effects
            ' off.
            Case Else
                Dim LiquidChromeXPTheme As New Theme.LiquidChromeXP(objRect)
                LiquidChromeXPTheme.DrawTheme(e, eState, objButtonColor, False, eImagePosition, objImage, bOutLineIfDown)
                LiquidChromeXPTheme.DrawText(e, eState, szKeyText, objFont, objTextColor, bSizeToFit, szBottomLeftText, szBottomRightText, eTextPosition, arrTopLeftIcons, arrTopRightQtys, szTopLeftText)
        End Select

    End Sub

    ''' <summary>
    ''' Draws objImage inside objImageWorkingArea and returns the rectangle it was drawn into;
    ''' callers use that rectangle to reserve space beside or above their text. With bScale the
    ''' image is only ever shrunk to fit, never enlarged, and keeps its aspect ratio. Without bScale
    ''' it is stretched over the margin-inset area. An empty Rectangle comes back when there is no
    ''' image or it has no size.
    ''' </summary>
    Public Shared Function DrawImage(objGraphics As Graphics, objImage As Image, objImageWorkingArea As Rectangle, _
                                     eMouseState As States, bScale As Boolean, eJustify As StringAlignment) As Rectangle

        ' Stays the default empty Rectangle unless an image is actually drawn; the LeftOfText and
        ' RightOfText callers then reserve only their 2-pixel gap.
        Dim objDimension As Rectangle
        Dim iWidth As Integer = 0
        Dim iHeight As Integer = 0
        Dim iTop As Integer
        Dim iLeft As Integer
        Dim iMargin As Integer
        Dim iMarginSX As Integer

        If objImage Is Nothing = False Then

            ' Width and Height are read inside Try blocks, so an image whose size cannot be read
            ' is treated as zero-sized and skipped rather than failing the paint.
            Try
                iWidth = objImage.Width
            Catch ex As Exception
                iWidth = 0
            End Try
            Try
                iHeight = objImage.Height
            Catch ex As Exception
                iHeight = 0
            End Try

            ' A zero-sized image falls through here and the empty rectangle is returned without
            ' drawing.
            If iWidth > 0 And iHeight > 0 Then
                ' A 2-pixel margin applies on every side, and Near or Far alignment also gives up
                ' 50 pixels of width. For a 100x40 working area, Center gives a 96x36 destination
                ' and Near or Far gives 46x36.
                iMargin = 2
                Dim bReduce As Boolean = eJustify <> StringAlignment.Center
                If bReduce = True Then
                    iMarginSX = 50
                Else
                    iMarginSX = 0
                End If
                ' The destination keeps the working area's position, so the rectangle built below
                ' is in the same coordinates as objImageWorkingArea.
                Dim objDestRect As New Rectangle(objImageWorkingArea.X + iMargin, objImageWorkingArea.Y + iMargin, objImageWorkingArea.Width - iMargin * 2 - iMarginSX, objImageWorkingArea.Height - iMargin * 2)

                If objImage.Width > 0 And objImage.Height > 0 Then

                    ' Scaling path: the size is reduced only when the image exceeds the
                    ' destination in either direction, and a smaller image keeps its own pixel
                    ' size.
                    If bScale = True Then
                        Dim sngRatioX As Double
                        Dim sngRatioY As Double
                        ' The smaller of the two ratios is applied to both sides, so the image
                        ' keeps its aspect ratio and fits both ways. Example: a 64x64 image into
                        ' 96x36 gives ratios 1.5 and 0.5625, so it becomes 36x36.
                        If objImage.Height > objDestRect.Height Or objImage.Width > objDestRect.Width Then
                            sngRatioX = objDestRect.Width / objImage.Width
                            sngRatioY = objDestRect.Height / objImage.Height
                            If sngRatioX < sngRatioY Then
                                ' The Double products are converted to Integer on assignment, so
                                ' sizes are rounded to whole pixels.
                                iWidth = objImage.Width * sngRatioX
                                iHeight = objImage.Height * sngRatioX
                            Else
                                iWidth = objImage.Width * sngRatioY
                                iHeight = objImage.Height * sngRatioY
                            End If
                        End If

                        ' Offsets are measured from the destination's top-left corner; an
                        ' alignment matched by no Case leaves both offsets at 0.
                        Select Case eJustify
                            Case StringAlignment.Center
                                ' Centering example: a 36x36 image in a 96x36 destination gives
                                ' iTop = 18 - 18 = 0 and iLeft = 48 - 18 = 30.
                                If iHeight < objImageWorkingArea.Height Then
                                    iTop = (objDestRect.Height / 2) - (iHeight / 2)
                                End If
                                If iWidth < objImageWorkingArea.Width Then
                                    iLeft = (objDestRect.Width / 2) - (iWidth / 2)
                                End If
                            ' Near: vertically centred and flush with the destination's left edge.
                            Case StringAlignment.Near
                                If iHeight < objDestRect.Height Then
                                    iTop = (objDestRect.Height / 2) - (iHeight / 2)
                                End If
                                iLeft = 0
                            ' Far: vertically centred and pushed right. The offset uses the full
                            ' working-area width, not the 50-pixel-narrower destination. With
                            ' width 100 and a 36-wide image, iLeft = 100 - 36 - 4 = 60, so the
                            ' image ends 2 pixels inside the right edge.
                            Case StringAlignment.Far
                                If iHeight < objDestRect.Height Then
                                    iTop = (objDestRect.Height / 2) - (iHeight / 2)
                                End If
                                iLeft = objImageWorkingArea.Width - iWidth - (iMargin * 2)
                        End Select
                    Else
                        ' Unscaled path: the image is stretched to the whole destination
                        ' regardless of aspect ratio, and both offsets stay 0.
                        iWidth = objDestRect.Width
                        iHeight = objDestRect.Height
                    End If

                    ' Pressed buttons shift the image one pixel right and down so it appears to
                    ' sink with the face.
                    If eMouseState = States.MouseDown Then
                        iTop += 1
                        iLeft += 1
                    End If

                    ' The returned rectangle includes the pressed-state shift, so callers that
                    ' size text from it see the image where it was actually drawn.
                    objDimension = New Rectangle(objDestRect.Left + iLeft, objDestRect.Top + iTop, iWidth, iHeight)

                    ' Painting is delegated to DrawTransparentImage with a fixed colour argument;
                    ' PaintHeaderRect passes the same colour.
                    DrawTransparentImage(objImage, objDimension, objGraphics, Color.FromArgb(0, 255, 255))

                End If
            End If
        End If

        Return objDimension

    End Function


    ''' <summary>
    ''' Lays out and draws everything inside button rectangle My except the background. Sizes are
    ''' worked out first: the bottom-left band, then the main font. The image is drawn next, because
    ''' its returned size shapes the main text area, and the text rectangles are built last. When
    ''' objFont is Nothing, only the image and top-left icons are drawn.
    ''' </summary>
    Public Shared Sub DrawText(objImage As Image, eImagePos As ImagePosition, e As Graphics, s As States, szText As String, objFont As Font, forecolor As Color, bSizeToFit As Boolean, My As Rectangle, _
                               bTextEffects As Boolean, szBottomLeft As String, szBottomRight As String, eTextPosition As TextAlignment, arrTopLeftIcons As ArrayList, arrTopRightQtys As ArrayList)

        ' A null caption becomes empty, so the Length checks and measurements below never see
        ' Nothing.
        If szText Is Nothing Then szText = String.Empty

        Dim MeasureMain As MeasureStringExtend_Struct
        Dim objSF As New StringFormat
        ' Main text that still does not fit after any shrinking is cut with an ellipsis rather
        ' than overflowing.
        objSF.Trimming = StringTrimming.EllipsisCharacter
        Dim b As Brush
        Dim g As RectangleF
        Dim rcBottomLeft As RectangleF
        Dim iFontSize As Single = 0
        Dim sFontFamily As String = String.Empty
        Dim eFontStyle As System.Drawing.FontStyle = FontStyle.Regular
        ' The default inset is 2 pixels. iTextTopOffset is replaced by the image height for
        ' TopOfText and grows by 22 when an icon row is drawn with left-aligned text.
        Dim iTextTopOffset As Integer = 2
        Dim iTextLeftOffset As Integer = 2
        ' Width limit shared by the bottom-left and main-text fitting loops.
        Dim iTextAreaMaxWidth As Integer = My.Width - iTextLeftOffset
        ' Height of the bottom-left band, which is the caption's line height plus 4, or 0 without
        ' a caption; it is taken off the main text area.
        Dim iTextAreaMaxHeight As Integer = 0
        Dim objCalcFont As Font = Nothing
        ' Kept so that only fonts created by the shrink loop are disposed; the caller's font is
        ' not disposed here.
        Dim objOrigFont As Font = objFont
        Dim iMaxHeight As Integer = My.Height
        Dim MeasureBL As MeasureStringExtend_Struct

        ' In this overload every alignment centres the main text vertically; only the horizontal
        ' position changes, and unknown values centre both ways.
        Select Case eTextPosition
            Case TextAlignment.Centre
                objSF.Alignment = StringAlignment.Center
                objSF.LineAlignment = StringAlignment.Center
            Case TextAlignment.Left
                objSF.Alignment = StringAlignment.Near
                objSF.LineAlignment = StringAlignment.Center
            Case TextAlignment.Right
                objSF.Alignment = StringAlignment.Far
                objSF.LineAlignment = StringAlignment.Center
            Case Else
                objSF.Alignment = StringAlignment.Center
                objSF.LineAlignment = StringAlignment.Center
        End Select

        If objFont Is Nothing = False Then

            ' The bottom-left caption starts at 8 point in the main font's family and style,
            ' independent of objFont.Size.
            If szBottomLeft Is Nothing = False Then
                If szBottomLeft.Length > 0 Then

                    objCalcFont = cFonts.GetFont(objFont.Name, 8, objFont.Style)
                    iFontSize = 8

                    MeasureBL = MeasureStringExtend(e, szBottomLeft, objCalcFont, iTextAreaMaxWidth, Not (bSizeToFit))

                    If szBottomLeft.Length > 0 Then
                        ' Shrinks 1 point at a time while the caption is wider than the text area
                        ' or taller than the whole button. The decrement comes before the test, so
                        ' sizes 8, 7 and 6 are tried, and 6 point is kept even if it still does
                        ' not fit.
                        Do While MeasureBL.szSize.Width > iTextAreaMaxWidth Or MeasureBL.szSize.Height > My.Height
                            iFontSize -= 1
                            If iFontSize < 6 Then Exit Do
                            ' Each rejected trial font is disposed before being replaced; the
                            ' final one lives until the caption is drawn and is disposed there.
                            objCalcFont.Dispose()
                            objCalcFont = cFonts.GetFont(objFont.Name, iFontSize, objFont.Style)
                            MeasureBL = MeasureStringExtend(e, szBottomLeft, objCalcFont, iTextAreaMaxWidth, Not (bSizeToFit))
                        Loop
                    End If

                    ' The band height comes from the measured line height, not from the caption's
                    ' full measured height.
                    iTextAreaMaxHeight = MeasureBL.sLineHeight

                End If

            End If

            ' Four pixels of padding are added only when a caption exists. Example: a 14-pixel
            ' line in a 60-pixel button leaves iMaxHeight = 60 - 18 = 42 for the main text.
            If iTextAreaMaxHeight > 0 Then iTextAreaMaxHeight += 4
            iMaxHeight = My.Height - iTextAreaMaxHeight

            ' Main-text fitting starts from the caller's font size, family and style, and keeps
            ' that family and style at every smaller size.
            iFontSize = objFont.Size
            sFontFamily = objFont.Name
            eFontStyle = objFont.Style

            If bSizeToFit = True Then
                MeasureMain = MeasureStringExtend(e, szText, objFont, iTextAreaMaxWidth, Not (bSizeToFit))
                If szText.Length > 0 Then
                    ' Same shrink rule as the caption, but measured against the height left above
                    ' the bottom band. iFontSize is a Single, so a 12.5 point font steps to 11.5,
                    ' 10.5 and so on, stopping before it would drop under 6.
                    Do While MeasureMain.szSize.Width > iTextAreaMaxWidth Or MeasureMain.szSize.Height > iMaxHeight
                        iFontSize -= 1
                        If iFontSize < 6 Then Exit Do
                        ' Intermediate fonts from cFonts are disposed as they are replaced, while
                        ' the caller's font on the first pass is left alone.
                        If objFont IsNot objOrigFont Then objFont.Dispose()
                        objFont = cFonts.GetFont(sFontFamily, iFontSize, eFontStyle)
                        MeasureMain = MeasureStringExtend(e, szText, objFont, iTextAreaMaxWidth, Not (bSizeToFit))
                    Loop
                End If
            Else
                ' Without size-to-fit the font is kept as is and measured against the full button
                ' width; that measurement's height feeds the TopOfText image area.
                MeasureMain = MeasureStringExtend(e, szText, objFont, My.Width, Not (bSizeToFit))
            End If

        End If

        ' Width reserved on the left for a LeftOfText image and on the right for a RightOfText
        ' image. Each is the drawn width plus a 2-pixel gap and stays 0 otherwise.
        Dim iImageWidth As Integer = 0
        Dim iTotalWidthOfImage As Integer = 0
        Dim dimDrawArea As Rectangle

        If objImage Is Nothing = False Then

            ' CentreNoSizing and FullButton draw under the text without reserving space; the other
            ' positions move or narrow the main text rectangle.
            Select Case eImagePos
                Case ImagePosition.CentreNoSizing
                    ' Centred and shrunk only when larger than the button, never stretched.
                    dimDrawArea = DrawImage(e, objImage, My, s, True, StringAlignment.Center)
                Case ImagePosition.FullButton
                    ' Stretched over the whole button minus the 2-pixel margin.
                    dimDrawArea = DrawImage(e, objImage, My, s, False, StringAlignment.Center)
                Case ImagePosition.LeftOfText
                    dimDrawArea = DrawImage(e, objImage, My, s, True, StringAlignment.Near)
                    iImageWidth = dimDrawArea.Width + 2
                Case ImagePosition.TopOfText
                    ' The image strip is the text height budget minus the main text height and 6
                    ' pixels. Example: iMaxHeight 80 and a 20-pixel text height leave a 54-pixel
                    ' strip at the top of the button.
                    Dim iHeight As Integer = iMaxHeight - (MeasureMain.szSize.Height + 6) 'Button main text height
                    Dim dimToFit As New Rectangle(My.X, My.Y, My.Width, iHeight)
                    Dim dimOut As Rectangle = DrawImage(e, objImage, dimToFit, s, True, StringAlignment.Center)
                    ' The main text is pushed down by the drawn image height, replacing the
                    ' default 2-pixel inset.
                    iTextTopOffset = dimOut.Height
                Case ImagePosition.RightOfText
                    dimDrawArea = DrawImage(e, objImage, My, s, True, StringAlignment.Far)
                    iTotalWidthOfImage = dimDrawArea.Width + 2
                Case Else
                    'tough luck, its a ListEnumeration, and theres a new one you have not catered for.... ;)
            End Select

        End If

        ' Bottom-right caption: fixed 10 point regular in the main font family, right-aligned in a
        ' 20-pixel band ending 2 pixels above the bottom. It uses forecolor in every state, is not
        ' shifted when pressed, and takes nothing from the main text area.
        If szBottomRight Is Nothing = False AndAlso szBottomRight.Length > 0 AndAlso objFont Is Nothing = False Then

            b = New SolidBrush(forecolor)

            Dim dimdestinationrect As New Rectangle(My.Left + 2, My.Top + My.Height - 22, My.Width - 4, 20)

            Dim objRightText As New StringFormat
            Dim objSmallFont As Font = cFonts.GetFont(objFont.Name, 10, FontStyle.Regular)
            objRightText.Alignment = StringAlignment.Far
            objRightText.LineAlignment = StringAlignment.Center

            e.DrawString(szBottomRight, objSmallFont, b, dimdestinationrect, objRightText)

            ' Font, format and brush are released right after the single DrawString, leaving b
            ' free to be reassigned for the main text below.
            objSmallFont.Dispose()
            objSmallFont = Nothing

            objRightText.Dispose()
            objRightText = Nothing

            b.Dispose()
            b = Nothing

        End If

        'REF: Add Image to Top Left Corner
        If arrTopLeftIcons Is Nothing = False AndAlso arrTopLeftIcons.Count > 0 Then

            ' Icons go in 20x20 cells from the button's top-left corner, and each drawn icon moves
            ' the cell one width to the right.
            Dim objDimension As New Rectangle
            objDimension.X = My.Left
            objDimension.Y = My.Top
            objDimension.Width = 20
            objDimension.Height = 20

            Dim objScanImage As Image
            ' Entries may be file paths (String) or Image objects; an entry of any other type is
            ' skipped without advancing the position.
            For x As Int16 = 0 To arrTopLeftIcons.Count - 1
                If TypeOf arrTopLeftIcons(x) Is String Then
                    ' A path is loaded through cImageCache, and that image is disposed after
                    ' drawing. A path that yields Nothing is skipped and leaves no gap.
                    objScanImage = cImageCache.ImageFromFile(arrTopLeftIcons(x), True)
                    If objScanImage Is Nothing = False Then
                        DrawImage(e, objScanImage, objDimension, s, True, StringAlignment.Center)
                        objDimension.X += objDimension.Width
                        objScanImage.Dispose()
                        objScanImage = Nothing
                    End If
                End If
                ' Image entries belong to the caller and are drawn without being disposed.
                If TypeOf arrTopLeftIcons(x) Is Image Then
                    DrawImage(e, arrTopLeftIcons(x), objDimension, s, True, StringAlignment.Center)
                    objDimension.X += objDimension.Width
                End If
            Next

            ' Only left-aligned text is pushed down 22 pixels, one cell plus a gap, to clear the
            ' icon row; centred and right-aligned text can overlap the icons.
            Select Case eTextPosition
                Case TextAlignment.Left
                    iTextTopOffset += 22
            End Select

        End If

        'REF: Add text to top right corner
        If objFont Is Nothing = False AndAlso arrTopRightQtys Is Nothing = False AndAlso arrTopRightQtys.Count > 0 Then

            ' Extra width added to each measured bubble text before the bubble is squared off.
            Dim sglCuring As Single = 2

            Dim objDimension As New Rectangle
            ' Bubbles are laid out right to left, starting 4 pixels in from the button's right
            ' edge. Each bubble moves this edge left by its own width, so bubbles sit edge to
            ' edge.
            Dim lngCurrentLeftX As Integer = My.Left + My.Width - 4

            Dim objBubbleFont As Font = cFonts.GetFont(objFont.Name, 8, FontStyle.Bold)
            Dim objBubbleCentre As New StringFormat
            objBubbleCentre.Alignment = StringAlignment.Center
            objBubbleCentre.LineAlignment = StringAlignment.Center

            ' The For Each converts each element to cTextObject, so any other type in the list
            ' raises an InvalidCastException.
            For Each objTextObject As cTextObject In arrTopRightQtys
                ' An empty text produces no bubble and takes no space.
                If objTextObject.TextValue.Length > 0 Then
                    Dim objTextSize As SizeF = e.MeasureString(objTextObject.TextValue, objBubbleFont)
                    Dim objOutlineBrush As SolidBrush = Nothing
                    Dim objQtyTextBrush As SolidBrush = Nothing
                    ' Integer assignment rounds the Single sizes, and the two If lines set width
                    ' and height both to the larger value, so the bubble is a circle. Example:
                    ' text measuring 10.3 x 13.8 becomes 12 wide and 14 high, then 14 x 14, and
                    ' the left edge moves 14 pixels.
                    Dim objWidth As Integer = objTextSize.Width + sglCuring
                    Dim objHeight As Integer = objTextSize.Height
                    If objWidth > objHeight Then objHeight = objWidth
                    If objHeight > objWidth Then objWidth = objHeight
                    lngCurrentLeftX -= objWidth
                    objDimension.X = lngCurrentLeftX
                    objDimension.Y = My.Top
                    objDimension.Width = objWidth
                    objDimension.Height = objHeight
                    ' Pressed buttons nudge each bubble one pixel right and down.
                    If s = States.MouseDown Then
                        objDimension.Y += 1
                        objDimension.X += 1
                    End If
                    If objTextObject.FillRound = True Then
                        objOutlineBrush = New SolidBrush(objTextObject.BackColour)
                        e.FillEllipse(objOutlineBrush, objDimension)
                    End If
                    objQtyTextBrush = New SolidBrush(objTextObject.PenColour)
                    ' A drawing failure on one bubble is swallowed, so the rest of the button
                    ' still paints.
                    Try
                        e.DrawString(objTextObject.TextValue, objBubbleFont, objQtyTextBrush, objDimension, objBubbleCentre)
                    Catch ex As Exception

                    End Try
                    If objOutlineBrush Is Nothing = False Then
                        objOutlineBrush.Dispose()
                        objOutlineBrush = Nothing
                    End If
                    If objQtyTextBrush Is Nothing = False Then
                        objQtyTextBrush.Dispose()
                        objQtyTextBrush = Nothing
                    End If
                End If
            Next

            objBubbleCentre.Dispose()
            objBubbleCentre = Nothing
            objBubbleFont.Dispose()
            objBubbleFont = Nothing

        End If

        ' The main text rectangle starts after the left image reservation and below
        ' iTextTopOffset. Its width loses 2 pixels and both image reservations, and its height
        ' loses the top offset and the bottom band. Example: My = (0, 0, 120, 60), a 36-wide
        ' LeftOfText image and an 18-pixel band give (39, 2, 80, 40).
        g = New RectangleF(iImageWidth + My.Left + 1, My.Top + iTextTopOffset, My.Width - 2 - iImageWidth - iTotalWidthOfImage, My.Height - iTextTopOffset - iTextAreaMaxHeight)
        ' Bottom band for the caption, spanning the width less 1 pixel on each side. With the
        ' values above it is (1, 42, 118, 18), and its height is 0 when there is no caption.
        rcBottomLeft = New Rectangle(My.Left + 1, My.Top + My.Height - iTextAreaMaxHeight, My.Width - 2, iTextAreaMaxHeight)

        ' Chooses the brush for the bottom-left and main text. Pressed keeps forecolor but moves
        ' both rectangles 2 pixels right and down, disabled switches to the system GrayText
        ' colour, and every other state uses forecolor.
        Select Case s

            Case States.MouseDown
                g.X += 2 : g.Y += 2
                rcBottomLeft.X += 2 : rcBottomLeft.Y += 2
                Dim objHighLightTextColor As Color = forecolor
                b = New SolidBrush(objHighLightTextColor)
            Case States.Disabled
                Dim objHighLightTextColor As Color = Color.FromKnownColor(KnownColor.GrayText)
                b = New SolidBrush(objHighLightTextColor)
            Case Else
                Dim objHighLightTextColor As Color = forecolor
                b = New SolidBrush(objHighLightTextColor)
        End Select


        ' objCalcFont exists only when a bottom-left caption was measured, so it doubles as the
        ' flag for drawing that caption.
        If objCalcFont Is Nothing = False Then
            iTextAreaMaxHeight = MeasureBL.szSize.Height

            Dim objTextFormat As New StringFormat
            ' The caption is left-aligned and vertically centred in its band.
            objTextFormat.Alignment = StringAlignment.Near
            objTextFormat.LineAlignment = StringAlignment.Center

            e.DrawString(szBottomLeft, objCalcFont, b, rcBottomLeft, objTextFormat)

            objTextFormat.Dispose()
            objTextFormat = Nothing

            ' Releases the last font kept by the caption's shrink loop.
            objCalcFont.Dispose()
            objCalcFont = Nothing
        End If

        If objFont Is Nothing = False Then
            ' A failing DrawString for the main text is swallowed, so the call still reaches the
            ' disposals below.
            Try
                e.DrawString(szText, objFont, b, g, objSF)
            Catch ex As Exception
            End Try
            ' Only a font created by the shrink loop is disposed; when no shrinking happened,
            ' objFont is still the caller's font and is kept.
            If objFont IsNot objOrigFont Then objFont.Dispose()
        End If

        ' b always holds the state brush here, because the Select above assigns it in every
        ' branch.
        b.Dispose()
        b = Nothing

        objSF.Dispose()
        objSF = Nothing

    End Sub

    ''' <summary>
    ''' Same layout as the overload above plus an optional top-left caption. That caption's band is
    ''' measured the same way as the bottom-left one and is taken out of the size-to-fit height. The
    ''' caption itself is drawn later at a fixed 10 point in a 20-pixel strip at the top.
    ''' </summary>
    Public Shared Sub DrawText(objImage As Image, eImagePos As ImagePosition, e As Graphics, s As States, szText As String, objFont As Font, forecolor As Color, bSizeToFit As Boolean, My As Rectangle, _
                               bTextEffects As Boolean, szBottomLeft As String, szBottomRight As String, eTextPosition As TextAlignment, arrTopLeftIcons As ArrayList, arrTopRightQtys As ArrayList, szTopLeftText As String)

        If szText Is Nothing Then szText = String.Empty

        Dim MeasureMain As MeasureStringExtend_Struct
        Dim objSF As New StringFormat
        objSF.Trimming = StringTrimming.EllipsisCharacter
        Dim b As Brush
        Dim g As RectangleF
        Dim rcBottomLeft As RectangleF
        Dim iFontSize As Single = 0
        Dim sFontFamily As String = String.Empty
        Dim eFontStyle As System.Drawing.FontStyle = FontStyle.Regular
        Dim iTextTopOffset As Integer = 2
        Dim iTextLeftOffset As Integer = 2
        Dim iTextAreaMaxWidth As Integer = My.Width - iTextLeftOffset
        Dim iTextAreaMaxHeight As Integer = 0
        Dim iTextAreaMaxHeightTop As Integer = 0
        Dim objCalcFont As Font = Nothing
        Dim objOrigFont As Font = objFont
        Dim iMaxHeight As Integer = My.Height
        Dim MeasureBL As MeasureStringExtend_Struct
        Dim MeasureTopLeft As MeasureStringExtend_Struct

        ' Unlike the shorter overload, vertical alignment follows the horizontal choice: Left puts
        ' the main text at the top of its rectangle, Right at the bottom, and Centre or unknown
        ' values in the middle.
        Select Case eTextPosition
            Case TextAlignment.Centre
                objSF.Alignment = StringAlignment.Center
                objSF.LineAlignment = StringAlignment.Center
            Case TextAlignment.Left
                objSF.Alignment = StringAlignment.Near
                objSF.LineAlignment = StringAlignment.Near
            Case TextAlignment.Right
                objSF.Alignment = StringAlignment.Far
                objSF.LineAlignment = StringAlignment.Far
            Case Else
                objSF.Alignment = StringAlignment.Center
                objSF.LineAlignment = StringAlignment.Center
        End Select

        If objFont Is Nothing = False Then

            If szBottomLeft Is Nothing = False Then
                If szBottomLeft.Length > 0 Then

                    objCalcFont = cFonts.GetFont(objFont.Name, 8, objFont.Style)
                    iFontSize = 8

                    MeasureBL = MeasureStringExtend(e, szBottomLeft, objCalcFont, iTextAreaMaxWidth, Not (bSizeToFit))

                    If szBottomLeft.Length > 0 Then
                        Do While MeasureBL.szSize.Width > iTextAreaMaxWidth Or MeasureBL.szSize.Height > My.Height
                            iFontSize -= 1
                            If iFontSize < 6 Then Exit Do
                            objCalcFont.Dispose()
                            objCalcFont = cFonts.GetFont(objFont.Name, iFontSize, objFont.Style)
                            MeasureBL = MeasureStringExtend(e, szBottomLeft, objCalcFont, iTextAreaMaxWidth, Not (bSizeToFit))
                        Loop
                    End If

                    iTextAreaMaxHeight = MeasureBL.sLineHeight

                End If

            End If

            If iTextAreaMaxHeight > 0 Then iTextAreaMaxHeight += 4

            ' The top-left caption is measured with its own font, using the same 8-point start and
            ' 6-point floor as the bottom-left caption.
            If szTopLeftText Is Nothing = False Then
                If szTopLeftText.Length > 0 Then

                    Dim objTopLeftFont As Font = cFonts.GetFont(objFont.Name, 8, objFont.Style)
                    iFontSize = 8

                    MeasureTopLeft = MeasureStringExtend(e, szTopLeftText, objTopLeftFont, iTextAreaMaxWidth, Not (bSizeToFit))

                    If szTopLeftText.Length > 0 Then
                        Do While MeasureTopLeft.szSize.Width > iTextAreaMaxWidth Or MeasureTopLeft.szSize.Height > My.Height
                            iFontSize -= 1
                            If iFontSize < 6 Then Exit Do
                            objTopLeftFont.Dispose()
                            objTopLeftFont = cFonts.GetFont(objFont.Name, iFontSize, objFont.Style)
                            MeasureTopLeft = MeasureStringExtend(e, szTopLeftText, objTopLeftFont, iTextAreaMaxWidth, Not (bSizeToFit))
                        Loop
                    End If

                    ' The measuring font is disposed straight away; only the measured line height
                    ' is kept.
                    objTopLeftFont.Dispose()

                    iTextAreaMaxHeightTop = MeasureTopLeft.sLineHeight

                End If

            End If

            ' Adds 4 pixels of padding only when a top caption exists.
            If iTextAreaMaxHeightTop > 0 Then iTextAreaMaxHeightTop += 4

            ' Both caption bands come off the height the main text may use. Example: a 60-pixel
            ' button with an 18-pixel bottom band and a 16-pixel top band leaves 26.
            iMaxHeight = My.Height - (iTextAreaMaxHeight + iTextAreaMaxHeightTop)

            iFontSize = objFont.Size
            sFontFamily = objFont.Name
            eFontStyle = objFont.Style

            If bSizeToFit = True Then
                MeasureMain = MeasureStringExtend(e, szText, objFont, iTextAreaMaxWidth, Not (bSizeToFit))
                If szText.Length > 0 Then
                    Do While MeasureMain.szSize.Width > iTextAreaMaxWidth Or MeasureMain.szSize.Height > iMaxHeight
                        iFontSize -= 1
                        If iFontSize < 6 Then Exit Do
                        If objFont IsNot objOrigFont Then objFont.Dispose()
                        objFont = cFonts.GetFont(sFontFamily, iFontSize, eFontStyle)
                        MeasureMain = MeasureStringExtend(e, szText, objFont, iTextAreaMaxWidth, Not (bSizeToFit))
                    Loop
                End If
            Else
                MeasureMain = MeasureStringExtend(e, szText, objFont, My.Width, Not (bSizeToFit))
            End If

        End If

        Dim iImageWidth As Integer = 0
        Dim iTotalWidthOfImage As Integer = 0
        Dim dimDrawArea As Rectangle

        If objImage Is Nothing = False Then

            Select Case eImagePos
                Case ImagePosition.CentreNoSizing
                    dimDrawArea = DrawImage(e, objImage, My, s, True, StringAlignment.Center)
                Case ImagePosition.FullButton
                    dimDrawArea = DrawImage(e, objImage, My, s, False, StringAlignment.Center)
                Case ImagePosition.LeftOfText
                    dimDrawArea = DrawImage(e, objImage, My, s, True, StringAlignment.Near)
                    iImageWidth = dimDrawArea.Width + 2
                Case ImagePosition.TopOfText
                    ' iMaxHeight here already excludes both caption bands, so the image strip at
                    ' the top of the button is shorter than in the shorter overload.
                    Dim iHeight As Integer = iMaxHeight - (MeasureMain.szSize.Height + 6) 'Button main text height
                    Dim dimToFit As New Rectangle(My.X, My.Y, My.Width, iHeight)
                    Dim dimOut As Rectangle = DrawImage(e, objImage, dimToFit, s, True, StringAlignment.Center)
                    iTextTopOffset = dimOut.Height
                Case ImagePosition.RightOfText
                    dimDrawArea = DrawImage(e, objImage, My, s, True, StringAlignment.Far)
                    iTotalWidthOfImage = dimDrawArea.Width + 2
                Case Else
                    'tough luck, its a ListEnumeration, and theres a new one you have not catered for.... ;)
            End Select

        End If

        If szBottomRight Is Nothing = False AndAlso szBottomRight.Length > 0 AndAlso objFont Is Nothing = False Then

            b = New SolidBrush(forecolor)

            Dim dimdestinationrect As New Rectangle(My.Left + 2, My.Top + My.Height - 22, My.Width - 4, 20)

            Dim objRightText As New StringFormat
            Dim objSmallFont As Font = cFonts.GetFont(objFont.Name, 10, FontStyle.Regular)
            objRightText.Alignment = StringAlignment.Far
            objRightText.LineAlignment = StringAlignment.Center

            e.DrawString(szBottomRight, objSmallFont, b, dimdestinationrect, objRightText)

            objSmallFont.Dispose()
            objSmallFont = Nothing

            objRightText.Dispose()
            objRightText = Nothing

            b.Dispose()
            b = Nothing

        End If

        ' Top-left caption: 10 point regular, left-aligned in a 20-pixel strip starting 2 pixels
        ' in from the top-left corner, or 4 pixels when pressed. It uses forecolor in every state.
        If szTopLeftText Is Nothing = False AndAlso szTopLeftText.Length > 0 AndAlso objFont Is Nothing = False Then

            b = New SolidBrush(forecolor)

            Dim posOffset As Integer = 2

            If s = States.MouseDown Then
                posOffset += 2
            End If

            Dim dimdestinationrect As New Rectangle(My.Left + posOffset, My.Top + posOffset, My.Width - 4, 20)

            Dim objRightText As New StringFormat
            Dim objSmallFont As Font = cFonts.GetFont(objFont.Name, 10, FontStyle.Regular)
            objRightText.Alignment = StringAlignment.Near
            objRightText.LineAlignment = StringAlignment.Center

            e.DrawString(szTopLeftText, objSmallFont, b, dimdestinationrect, objRightText)

            objSmallFont.Dispose()
            objSmallFont = Nothing

            objRightText.Dispose()
            objRightText = Nothing

            b.Dispose()
            b = Nothing

        End If

        'REF: Add Image to Top Left Corner
        If arrTopLeftIcons Is Nothing = False AndAlso arrTopLeftIcons.Count > 0 Then

            Dim objDimension As New Rectangle
            objDimension.X = My.Left
            objDimension.Y = My.Top
            objDimension.Width = 20
            objDimension.Height = 20

            Dim objScanImage As Image
            For x As Int16 = 0 To arrTopLeftIcons.Count - 1
                If TypeOf arrTopLeftIcons(x) Is String Then
                    objScanImage = cImageCache.ImageFromFile(arrTopLeftIcons(x), True)
                    If objScanImage Is Nothing = False Then
                        DrawImage(e, objScanImage, objDimension, s, True, StringAlignment.Center)
                        objDimension.X += objDimension.Width
                        objScanImage.Dispose()
                        objScanImage = Nothing
                    End If
                End If
                If TypeOf arrTopLeftIcons(x) Is Image Then
                    DrawImage(e, arrTopLeftIcons(x), objDimension, s, True, StringAlignment.Center)
                    objDimension.X += objDimension.Width
                End If
            Next

            ' As in the shorter overload, left-aligned text is pushed down 22 pixels to clear the
            ' icon row.
            Select Case eTextPosition
                Case TextAlignment.Left
                    iTextTopOffset += 22
            End Select

        End If

        'REF: Add text to top right corner
        If objFont Is Nothing = False AndAlso arrTopRightQtys Is Nothing = False AndAlso arrTopRightQtys.Count > 0 Then

            Dim sglCuring As Single = 2

            Dim objDimension As New Rectangle
            Dim lngCurrentLeftX As Integer = My.Left + My.Width - 4

            Dim objBubbleFont As Font = cFonts.GetFont(objFont.Name, 8, FontStyle.Bold)
            Dim objBubbleCentre As New StringFormat
            objBubbleCentre.Alignment = StringAlignment.Center
            objBubbleCentre.LineAlignment = StringAlignment.Center

            ' Same bubble layout and type rule as the shorter overload: every element must be a
            ' cTextObject.
            For Each objTextObject As cTextObject In arrTopRightQtys
                If objTextObject.TextValue.Length > 0 Then
                    Dim objTextSize As SizeF = e.MeasureString(objTextObject.TextValue, objBubbleFont)
                    Dim objOutlineBrush As SolidBrush = Nothing
                    Dim objQtyTextBrush As SolidBrush = Nothing
                    Dim objWidth As Integer = objTextSize.Width + sglCuring
                    Dim objHeight As Integer = objTextSize.Height
                    If objWidth > objHeight Then objHeight = objWidth
                    If objHeight > objWidth Then objWidth = objHeight
                    lngCurrentLeftX -= objWidth
                    objDimension.X = lngCurrentLeftX
                    objDimension.Y = My.Top
                    objDimension.Width = objWidth
                    objDimension.Height = objHeight
                    If s = States.MouseDown Then
                        objDimension.Y += 1
                        objDimension.X += 1
                    End If
                    If objTextObject.FillRound = True Then
                        objOutlineBrush = New SolidBrush(objTextObject.BackColour)
                        e.FillEllipse(objOutlineBrush, objDimension)
                    End If
                    objQtyTextBrush = New SolidBrush(objTextObject.PenColour)
                    Try
                        e.DrawString(objTextObject.TextValue, objBubbleFont, objQtyTextBrush, objDimension, objBubbleCentre)
                    Catch ex As Exception

                    End Try
                    If objOutlineBrush Is Nothing = False Then
                        objOutlineBrush.Dispose()
                        objOutlineBrush = Nothing
                    End If
                    If objQtyTextBrush Is Nothing = False Then
                        objQtyTextBrush.Dispose()
                        objQtyTextBrush = Nothing
                    End If
                End If
            Next

            objBubbleCentre.Dispose()
            objBubbleCentre = Nothing
            objBubbleFont.Dispose()
            objBubbleFont = Nothing

        End If

        ' Built exactly as in the shorter overload. The top caption band reduced only the
        ' size-to-fit limit and the TopOfText strip, not this rectangle, whose top still comes
        ' from iTextTopOffset.
        g = New RectangleF(iImageWidth + My.Left + 1, My.Top + iTextTopOffset, My.Width - 2 - iImageWidth - iTotalWidthOfImage, My.Height - iTextTopOffset - iTextAreaMaxHeight)
        rcBottomLeft = New Rectangle(My.Left + 1, My.Top + My.Height - iTextAreaMaxHeight, My.Width - 2, iTextAreaMaxHeight)

        Select Case s

            Case States.MouseDown
                g.X += 2 : g.Y += 2
                rcBottomLeft.X += 2 : rcBottomLeft.Y += 2
                Dim objHighLightTextColor As Color = forecolor
                b = New SolidBrush(objHighLightTextColor)
            Case States.Disabled
                Dim objHighLightTextColor As Color = Color.FromKnownColor(KnownColor.GrayText)
                b = New SolidBrush(objHighLightTextColor)
            Case Else
                Dim objHighLightTextColor As Color = forecolor
                b = New SolidBrush(objHighLightTextColor)
        End Select

        ' Draws the bottom-left caption exactly as in the shorter overload, then releases its
        ' font.
        If objCalcFont Is Nothing = False Then
            iTextAreaMaxHeight = MeasureBL.szSize.Height

            Dim objTextFormat As New StringFormat
            objTextFormat.Alignment = StringAlignment.Near
            objTextFormat.LineAlignment = StringAlignment.Center

            e.DrawString(szBottomLeft, objCalcFont, b, rcBottomLeft, objTextFormat)

            objTextFormat.Dispose()
            objTextFormat = Nothing

            objCalcFont.Dispose()
            objCalcFont = Nothing
        End If

        If objFont Is Nothing = False Then
            Try
                e.DrawString(szText, objFont, b, g, objSF)
            Catch ex As Exception
            End Try
            ' As above, only a font created by the shrink loop is disposed here.
            If objFont IsNot objOrigFont Then objFont.Dispose()
        End If

        b.Dispose()
        b = Nothing

        objSF.Dispose()
        objSF = Nothing

    End Sub


    ''' <summary>
    ''' Fills a control's header band: a flat fill for the flat round theme, otherwise a vertical
    ''' Brighten/Darken gradient of the header colour, then the header bitmap (if any) in a square at
    ''' the right end. Shared by KeyboardControl and CustomJournal.
    ''' </summary>
    Public Shared Sub PaintHeaderRect(ByVal g As Graphics, ByVal objHeadRec As Rectangle, ByVal HeaderBackColour As Color, ByVal HeaderTheme As fsButton.Themes, ByVal HeaderBitMapImage As Image)
        ' A Transparent header colour skips the fill entirely, but the bitmap is still drawn.
        If HeaderBackColour <> Color.Transparent Then
            Select Case HeaderTheme
                ' FlatRoundTheme is the only value that gets a solid fill; every other value,
                ' including unknown ones, gets the gradient.
                Case fsButton.Themes.FlatRoundTheme
                    Dim objBrush As SolidBrush
                    objBrush = New SolidBrush(HeaderBackColour)
                    g.FillRectangle(objBrush, objHeadRec)
                    objBrush.Dispose()
                    objBrush = Nothing
                Case Else
                    Dim objColorTop As Color = BrightenColour(HeaderBackColour, 3)
                    Dim objColorBottom As Color = DarkenColour(HeaderBackColour, 8)
                    Dim objGradientPath As LinearGradientBrush

                    Dim objColorBlend As ColorBlend = New ColorBlend
                    objColorBlend.Colors = New Color() {objColorTop, objColorBottom, objColorTop}
                    ' The blend runs top colour, bottom colour, top colour at positions 0, 0.25
                    ' and 1. The darkest line therefore sits a quarter of the way down, 10 pixels
                    ' into a 40-pixel header, and the band lightens again towards its lower edge.
                    objColorBlend.Positions = New Single() {0F, 0.25F, 1.0F} ' 0 = start, 0.5 = middle, 1 = end

                    ' The gradient runs from y = 0 to y = Height in Graphics coordinates rather
                    ' than from objHeadRec.Y. InterpolationColors replaces the two colours given
                    ' to the constructor.
                    objGradientPath = New LinearGradientBrush(New Point(0, 0), New Point(0, objHeadRec.Height), objColorTop, objColorBottom)
                    objGradientPath.InterpolationColors = objColorBlend
                    objGradientPath.GammaCorrection = True

                    g.FillRectangle(objGradientPath, objHeadRec)

                    objGradientPath.Dispose()
                    objGradientPath = Nothing

            End Select
        End If

        If HeaderBitMapImage IsNot Nothing Then
            Dim objImageRect As New Rectangle

            objImageRect.Y = objHeadRec.Y
            objImageRect.Height = objHeadRec.Height

            ' The bitmap square uses the header height as its side and sits at the right end, with
            ' X measured from 0 rather than objHeadRec.X. Example: a 300x40 header gives X = 260
            ' and Width = 40.
            objImageRect.X = objHeadRec.Width - objHeadRec.Height
            objImageRect.Width = objHeadRec.Width - objImageRect.X

            Dim imgWidth As Integer = HeaderBitMapImage.Width
            Dim imgHeight As Integer = HeaderBitMapImage.Height
            Dim areawidth As Integer = objImageRect.Width
            Dim areaheight As Integer = objImageRect.Height
            ' The bitmap is shrunk only when it is larger than the square, using the smaller ratio
            ' so its aspect is kept; smaller bitmaps keep their native size.
            If HeaderBitMapImage.Height > areaheight Or HeaderBitMapImage.Width > areawidth Then
                Dim ratioW As Double
                Dim ratioH As Double
                Dim orgW As Integer = HeaderBitMapImage.Width
                Dim orgH As Integer = HeaderBitMapImage.Height
                Dim newW As Integer = areawidth
                Dim newH As Integer = areaheight

                ratioW = newW / orgW
                ratioH = newH / orgH

                ' Example: a 64x32 bitmap in a 40x40 square gives ratios 0.625 and 1.25, so it is
                ' drawn 40x20.
                If ratioW < ratioH Then
                    imgWidth = CInt((orgW * ratioW))
                    imgHeight = CInt((orgH * ratioW))
                Else
                    imgWidth = CInt((orgW * ratioH))
                    imgHeight = CInt((orgH * ratioH))
                End If
            End If

            '"Y" pixel position where the image should start in order to 'center' it vertically,
            'Half of area height, half of image height, and the difference is the Y
            Dim y As Integer = CInt(objImageRect.Height / 2 - imgHeight / 2)

            '"X" pixel position where the image should start in order to 'center' it horizontally,
            'Half of area width, half of image width, and the difference is the X
            Dim x As Integer = CInt(objImageRect.Width / 2 - imgWidth / 2)

            ' With the 64x32 example, y = 20 - 10 = 10 and x = 20 - 20 = 0, so the bitmap is drawn
            ' at (260, Y + 10, 40, 20). DrawImage passes the same fixed colour argument.
            DrawTransparentImage(HeaderBitMapImage, New Rectangle(objImageRect.X + x, objImageRect.Y + y, imgWidth, imgHeight), g, Color.FromArgb(0, 255, 255))
        End If
    End Sub

End Class


End Namespace
