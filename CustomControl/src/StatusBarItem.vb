' Holds the display state of one status bar cell: its text and alternate text, bitmap, start
' position and width, font settings, alignments, status type and flash flags. Most properties
' store and return their field unchanged. The Text, FontName, FontSize and FlashWhenTextIs getters
' instead pick between stored values or substitute defaults. FontName and FontSize write the
' default back into their field on first read, so it sticks until the setter is called again.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

Namespace CustomControl
Public Class StatusBarItem

    Private m_szText As String = String.Empty
    Private m_iWidth As Integer
    Private m_iStartPos As Integer
    Private m_BitMapImage As Bitmap = Nothing
    Private m_bFlash As Boolean
    Private m_bFlashON As Boolean
    Private m_szAltText As String = String.Empty
    Private m_bShowAltText As Boolean = False
    Private m_eStatusItemType As StatusBar.eStatusTypes

    Private m_szFontName As String
    ''' <summary>
    ''' Assigning Nothing to a Single gives 0, which is below 1, so the first FontSize read replaces
    ''' it with the default size.
    ''' </summary>
    Private m_iFontSize As Single = Nothing
    Private m_eTextAlignment As StringAlignment
    Private m_eImageAlignment As StringAlignment
    Private m_bBold As Boolean
    Private m_iAddFontSize As Single
    Private m_szFlashWhenTextIs As String = String.Empty
    Private m_bFlashImage As Boolean = False


    Property FontBold As Boolean
        Set(bValue As Boolean)
            m_bBold = bValue
        End Set
        Get
            Return m_bBold
        End Get
    End Property


    Property FlashImage As Boolean
        Set(bValue As Boolean)
            m_bFlashImage = bValue
        End Set
        Get
            Return m_bFlashImage
        End Get
    End Property

    Property FlashWhenTextIs As String
        Set(szValue As String)
            m_szFlashWhenTextIs = szValue
        End Set
        Get
            ' The constructor writes m_szFlashWhenTextIs directly and may store Nothing, so
            ' callers are given an empty string in that case.
            If m_szFlashWhenTextIs Is Nothing Then
                Return String.Empty
            Else
                Return m_szFlashWhenTextIs
            End If
        End Get
    End Property

    Property AddFontSize As Single
        Set(iValue As Single)
            m_iAddFontSize = iValue
        End Set
        Get
            Return m_iAddFontSize
        End Get
    End Property

    Property StatusType As StatusBar.eStatusTypes
        Set(eValue As StatusBar.eStatusTypes)
            m_eStatusItemType = eValue
        End Set
        Get
            Return m_eStatusItemType
        End Get
    End Property

    Property TextAlignMent As StringAlignment
        Set(eValue As StringAlignment)
            m_eTextAlignment = eValue
        End Set
        Get
            Return m_eTextAlignment
        End Get
    End Property

    Property ImageAlignMent As StringAlignment
        Set(eValue As StringAlignment)
            m_eImageAlignment = eValue
        End Set
        Get
            Return m_eImageAlignment
        End Get
    End Property


    Property FlashON As Boolean
        Set(bValue As Boolean)
            m_bFlashON = bValue
        End Set
        Get
            Return m_bFlashON
        End Get
    End Property

    Property Flash As Boolean
        Set(bValue As Boolean)
            'when turning flashing on, start in the flash-on state.
            If bValue = True Then
                m_bFlashON = True
            End If
            ' Turning flashing off only clears m_bFlash and leaves FlashON in whatever state it
            ' was.
            m_bFlash = bValue
        End Set
        Get
            Return m_bFlash
        End Get
    End Property

    Property BitMapImage As Bitmap
        Set(objBitMap As Bitmap)
            m_BitMapImage = objBitMap
        End Set
        Get
            Return m_BitMapImage
        End Get
    End Property

    Property Text As String
        Set(szValue As String)
            m_szText = szValue
        End Set
        Get
            ' Alternate text wins only when ShowAltText is True and AltText is non-empty. For
            ' example, ShowAltText True with AltText "" falls back to the main text. The setter
            ' always writes the main text, so reading Text after setting it can return something
            ' different.
            If m_bShowAltText = True Then
                If m_szAltText Is Nothing Then
                    Return m_szText
                ElseIf m_szAltText.Length > 0 Then
                    Return m_szAltText
                Else
                    Return m_szText
                End If
            Else
                Return m_szText
            End If
        End Get
    End Property

    Property AltText As String
        Set(szValue As String)
            m_szAltText = szValue
        End Set
        Get
            Return m_szAltText
        End Get
    End Property

    Property ShowAltText As Boolean
        Set(bValue As Boolean)
            m_bShowAltText = bValue
        End Set
        Get
            Return m_bShowAltText
        End Get
    End Property

    Property Width As Integer
        Set(iValue As Integer)
            m_iWidth = iValue
        End Set
        Get
            Return m_iWidth
        End Get
    End Property

    Property Position As Integer
        Set(iValue As Integer)
            m_iStartPos = iValue
        End Set
        Get
            Return m_iStartPos
        End Get
    End Property

    Property FontSize As Single
        Set(iValue As Single)
            m_iFontSize = iValue
        End Set
        Get
            ' Any stored size below 1, such as 0 or 0.5, is treated as unset. The default is
            ' stored in the field, so later reads return that default rather than the original
            ' value.
            If m_iFontSize < 1 Then
                m_iFontSize = cFonts.DefaultFontSize()
            End If
            Return m_iFontSize
        End Get
    End Property

    Property FontName As String
        Set(value As String)
            m_szFontName = value
        End Set
        Get
            ' A Nothing name and an empty name are both replaced by the default. The first check
            ' runs before the second, so the Length test never sees Nothing.
            If m_szFontName Is Nothing Then
                m_szFontName = cFonts.DefaultFontName()
            End If
            If m_szFontName.Length = 0 Then
                m_szFontName = cFonts.DefaultFontName()
            End If
            Return m_szFontName
        End Get
    End Property

    ''' <summary>
    ''' Position, bold and FlashWhenTextIs are written straight to fields, while the rest go through
    ''' setters. None of those setters validate their input, so the two routes have the same effect.
    ''' Font defaults are not resolved here but on the first FontName or FontSize read. Flash,
    ''' FlashImage, AltText, ShowAltText and StatusType keep their field defaults.
    ''' </summary>
    Sub New(iStartPos As Integer, iWidth As Integer, szText As String, objBitMapImage As Bitmap, szFontName As String, eTextAlignMent As StringAlignment, bBold As Boolean, iAddFontSize As Single, szFlashWhenTextIs As String, eImageAlignMent As StringAlignment, iFontSize As Single)
        m_iStartPos = iStartPos
        Me.Width = iWidth
        Me.Text = szText
        Me.BitMapImage = objBitMapImage
        FontName = szFontName
        TextAlignMent = eTextAlignMent
        Me.ImageAlignMent = eImageAlignMent
        m_bBold = bBold
        AddFontSize = iAddFontSize
        m_szFlashWhenTextIs = szFlashWhenTextIs
        Me.FontSize = iFontSize
    End Sub

End Class
End Namespace
