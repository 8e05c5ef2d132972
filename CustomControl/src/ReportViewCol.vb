' Holds the layout and text styling for one report column: horizontal position and width, string
' format flags and alignment, font, font colour and image bounds. All values are plain stored
' fields except the font, which is created through cFonts if none has been assigned. The two
' constructors set different things: one sets only the default colour and leaves the font to be
' made on first read, the other sets position, width, alignment and a named font, with the colour
' left as Color.Empty.
Namespace CustomControl
Public Class ReportViewCol
    Private m_lLeft As Single
    Private m_lWidth As Single
    Private m_FormatFlags As StringFormatFlags
    Private m_Alignment As StringAlignment
    ''' <summary>
    ''' Stays Nothing until it is assigned or the Font getter first runs, so FontBold reads the
    ''' field directly and reports False without causing a font to be created.
    ''' </summary>
    Private m_Font As Font = Nothing
    Private m_FontColor As Color
    Private m_objImageBounds As Rectangle

    Public Property ImageBounds As Rectangle
        Get
            Return m_objImageBounds
        End Get
        Set(value As Rectangle)
            m_objImageBounds = value
        End Set
    End Property

    Public ReadOnly Property FontBold As Boolean
        Get
            If m_Font IsNot Nothing Then
                Return m_Font.Bold
            End If
            Return False
        End Get
    End Property

    Public Property Left() As Single
        Get
            Return m_lLeft
        End Get
        Set(ByVal Value As Single)
            m_lLeft = Value
        End Set
    End Property

    Public Property FontColour() As Color
        Get
            Return m_FontColor
        End Get
        Set(ByVal Value As Color)
            m_FontColor = Value
        End Set
    End Property

    Public Property Width() As Single
        Get
            Return m_lWidth
        End Get
        Set(ByVal Value As Single)
            m_lWidth = Value
        End Set
    End Property

    Public Property StringFormat() As StringFormatFlags
        Get
            Return m_FormatFlags
        End Get
        Set(ByVal Value As StringFormatFlags)
            m_FormatFlags = Value
        End Set
    End Property

    Public Property StringAlignment() As StringAlignment
        Get
            Return m_Alignment
        End Get
        Set(ByVal Value As StringAlignment)
            m_Alignment = Value
        End Set
    End Property

    ''' <summary>
    ''' The first read with no font assigned asks cFonts for its default font name at size 10,
    ''' regular, and keeps the result, so later reads return that same object; assigning Nothing
    ''' makes the next read create one again.
    ''' </summary>
    Public Property Font() As Font
        Get
            If m_Font Is Nothing Then
                m_Font = CustomControl.cFonts.GetFont(CustomControl.cFonts.DefaultFontName, 10, FontStyle.Regular)
            End If
            Return m_Font
        End Get
        Set(ByVal Value As Font)
            m_Font = Value
        End Set
    End Property

    ''' <summary>
    ''' Position, width, alignment and format flags keep their type defaults (zero values) here.
    ''' </summary>
    Public Sub New(ByVal objDefaultFontColour As Color)
        m_FontColor = objDefaultFontColour
    End Sub
    Public Sub New(ByVal leftPos As Single, ByVal Width As Single, ByVal eStringAlignment As System.Drawing.StringAlignment, ByVal dFontSize As Single, ByVal szfontName As String)
        ' Goes through the StringAlignment property setter rather than the field; the other values
        ' are written straight to their fields.
        StringAlignment = eStringAlignment
        m_Font = CustomControl.cFonts.GetFont(szfontName, dFontSize, FontStyle.Regular)
        ' Color.Empty here, unlike the other constructor, which takes the colour from its caller.
        m_FontColor = Color.Empty
        m_lWidth = Width
        m_lLeft = leftPos
    End Sub
End Class
End Namespace
