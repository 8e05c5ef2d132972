' Describes one cell of a status bar as a plain data holder: where it starts, how wide it is, what
' text or bitmap it shows, how that text is styled and aligned, and whether it flashes. The
' constructor fills most settings at once. StatusType, AltText, ShowAltText, FlashImage, Flash and
' FlashON keep their defaults until they are set through properties. Reading Text depends on
' ShowAltText and AltText together. Reading FontSize or FontName swaps in the cFonts defaults when
' the stored value is unusable, and writes that default back into the field.
Namespace CustomControl
    Public Class StatusBarControlItem
        '=====================================================================
        '  Constructor that takes a text
        '=====================================================================
        Public Sub New(ByVal iStartPos As Integer, ByVal iWidth As Integer, ByVal szText As String, ByVal objBitMapImage As Bitmap,
                       ByVal szFontName As String, ByVal eTextAlignMent As StringAlignment, ByVal bBold As Boolean, ByVal iAddFontSize As Single,
                       ByVal szFlashWhenTextIs As String, ByVal eImageAlignMent As StringAlignment, ByVal iFontSize As Single)
            ' Position, bold and flash-text go straight into fields, while the rest pass through
            ' setters. None of those setters has side effects, so both routes behave the same. A
            ' Nothing or empty font name, or a font size below 1, is accepted here and only
            ' replaced later, when the property is read.
            m_iStartPos = iStartPos
            Me.Width = iWidth
            Me.Text = szText
            Me.BitMapImage = objBitMapImage
            Me.FontName = szFontName
            Me.TextAlignMent = eTextAlignMent
            Me.ImageAlignMent = eImageAlignMent
            m_bBold = bBold
            Me.AddFontSize = iAddFontSize
            m_szFlashWhenTextIs = szFlashWhenTextIs
            Me.FontSize = iFontSize
        End Sub

        '=====================================================================
        '  Bold font?
        '=====================================================================
        Private m_bBold As Boolean

        ''' <summary>
        ''' Backs the same field the constructor fills from bBold.
        ''' </summary>
        Public Property FontBold() As Boolean
            Get
                Return m_bBold
            End Get
            Set(value As Boolean)
                m_bBold = value
            End Set
        End Property

        '=====================================================================
        '  Flash Image
        '=====================================================================
        Private m_bFlashImage As Boolean = False
        ''' <summary>
        ''' Kept apart from Flash and FlashON; neither of their setters in this class touches it.
        ''' </summary>
        Public Property FlashImage() As Boolean
            Get
                Return m_bFlashImage
            End Get
            Set(value As Boolean)
                m_bFlashImage = value
            End Set
        End Property

        '=====================================================================
        '  Flash when Text is
        '=====================================================================
        Private m_szFlashWhenTextIs As String = String.Empty

        Public Property FlashWhenTextIs() As String
            Get
                ' The constructor or setter may store Nothing, but readers always get a string.
                ' For example, after passing Nothing, this returns String.Empty, so callers can
                ' compare it without a null check.
                If m_szFlashWhenTextIs Is Nothing Then Return String.Empty
                Return m_szFlashWhenTextIs
            End Get
            Set(value As String)
                m_szFlashWhenTextIs = value
            End Set
        End Property

        '=====================================================================
        '  Font size to add to the control font
        '=====================================================================
        Private m_iAddFontSize As Single

        ''' <summary>
        ''' Stored unchanged, so negative or fractional values pass through. This class never
        ''' combines it with FontSize.
        ''' </summary>
        Public Property AddFontSize() As Single
            Get
                Return m_iAddFontSize
            End Get
            Set(value As Single)
                m_iAddFontSize = value
            End Set
        End Property

        '=====================================================================
        '  StatusItemType
        '=====================================================================
        Private m_eStatusItemType As StatusBarControl.eStatusTypes

        ''' <summary>
        ''' Not set by the constructor, so it holds the enum's zero-valued member until assigned.
        ''' </summary>
        Public Property StatusType() As StatusBarControl.eStatusTypes
            Get
                Return m_eStatusItemType
            End Get
            Set(value As StatusBarControl.eStatusTypes)
                m_eStatusItemType = value
            End Set
        End Property

        '=====================================================================
        '  Text alignment
        '=====================================================================
        Private m_eTextAlignment As StringAlignment

        ''' <summary>
        ''' A System.Drawing StringAlignment (Near, Center or Far) for the text.
        ''' </summary>
        Public Property TextAlignMent() As StringAlignment
            Get
                Return m_eTextAlignment
            End Get
            Set(value As StringAlignment)
                m_eTextAlignment = value
            End Set
        End Property

        '=====================================================================
        '  Image alignment
        '=====================================================================
        Private m_eImageAlignment As StringAlignment

        ''' <summary>
        ''' Uses the same StringAlignment values as TextAlignMent, but applies to the bitmap.
        ''' </summary>
        Public Property ImageAlignMent() As StringAlignment
            Get
                Return m_eImageAlignment
            End Get
            Set(value As StringAlignment)
                m_eImageAlignment = value
            End Set
        End Property

        '=====================================================================
        '  Is Flash on?
        '=====================================================================
        Private m_bFlashON As Boolean

        ''' <summary>
        ''' Can be set directly in either direction. Setting Flash to False does not reset it.
        ''' </summary>
        Public Property FlashON() As Boolean
            Get
                Return m_bFlashON
            End Get
            Set(value As Boolean)
                m_bFlashON = value
            End Set
        End Property

        '=====================================================================
        '  Flashing text or image
        '=====================================================================
        Private m_bFlash As Boolean

        Public Property Flash() As Boolean
            Get
                Return m_bFlash
            End Get

            Set(value As Boolean)
                ' Only a True assignment forces FlashON on. Assigning False leaves FlashON as it
                ' was, so the two flags can then differ.
                If value = True Then m_bFlashON = True
                m_bFlash = value
            End Set
        End Property

        '=====================================================================
        '  Bitmap file
        '=====================================================================
        Private m_BitMapImage As Bitmap = Nothing

        ''' <summary>
        ''' Keeps the reference it is given; this class neither copies nor disposes the bitmap.
        ''' </summary>
        Public Property BitMapImage() As Bitmap
            Get
                Return m_BitMapImage
            End Get
            Set(value As Bitmap)
                m_BitMapImage = value
            End Set
        End Property

        '=====================================================================
        '  Text
        '=====================================================================
        Private m_szText As String = String.Empty

        Public Property Text() As String
            Get
                ' Picks the alternate text only when ShowAltText is on and AltText is neither
                ' Nothing nor empty. Example: stored text "Ready" and AltText "Busy" give "Busy"
                ' with ShowAltText True. The same settings give "Ready" if AltText is "" or
                ' ShowAltText is False.
                If Me.ShowAltText Then
                    If m_szAltText Is Nothing Then
                        Return m_szText
                    Else
                        If m_szAltText.Length > 0 Then
                            Return m_szAltText
                        Else
                            Return m_szText
                        End If
                    End If
                Else
                    Return m_szText
                End If
            End Get
            Set(value As String)
                ' Writes only the primary text. Reading Text while ShowAltText is True and
                ' assigning it back therefore copies the alternate text into the primary field.
                m_szText = value
            End Set
        End Property

        '=====================================================================
        '  Alt text
        '=====================================================================
        Private m_szAltText As String = String.Empty

        Public Property AltText() As String
            Get
                Return m_szAltText
            End Get

            Set(value As String)
                ' May hold Nothing; the Text getter checks for that before using Length.
                m_szAltText = value
            End Set
        End Property

        '=====================================================================
        '  Show Alt text?
        '=====================================================================
        Private m_bShowAltText As Boolean = False

        Public Property ShowAltText() As Boolean
            Get
                Return m_bShowAltText
            End Get
            Set(value As Boolean)
                m_bShowAltText = value
            End Set
        End Property

        '=====================================================================
        '  Width
        '=====================================================================
        Private m_iWidth As Integer

        ''' <summary>
        ''' Stored without any range check, so zero or negative widths are kept as given.
        ''' </summary>
        Public Property Width() As Integer
            Get
                Return m_iWidth
            End Get

            Set(value As Integer)
                m_iWidth = value
            End Set
        End Property

        '=====================================================================
        '  Position
        '=====================================================================
        Private m_iStartPos As Integer

        ''' <summary>
        ''' Shares m_iStartPos with the constructor's iStartPos argument.
        ''' </summary>
        Public Property Position() As Integer
            Get
                Return m_iStartPos
            End Get

            Set(value As Integer)
                m_iStartPos = value
            End Set
        End Property

        '=====================================================================
        '  Font size
        '=====================================================================
        Private m_iFontSize As Single = 0

        Public Property FontSize() As Single
            Get
                ' Any value below 1 is replaced with cFonts.DefaultFontSize on read, and the
                ' replacement is stored, so reading this property changes state. This covers the
                ' initial 0, negatives and fractions such as 0.5.
                If m_iFontSize < 1 Then m_iFontSize = cFonts.DefaultFontSize
                Return m_iFontSize
            End Get
            Set(value As Single)
                m_iFontSize = value
            End Set
        End Property

        '=====================================================================
        '  Font name
        '=====================================================================
        Private m_szFontName As String

        Public Property FontName() As String
            Get
                ' The Nothing test must come before the Length test, since calling Length on
                ' Nothing would throw. Both cases store the default back into the field.
                If m_szFontName Is Nothing Then m_szFontName = cFonts.DefaultFontName
                If m_szFontName.Length = 0 Then m_szFontName = cFonts.DefaultFontName
                Return m_szFontName
            End Get

            Set(value As String)
                m_szFontName = value
            End Set
        End Property
    End Class
End Namespace
