Namespace CustomControl
''' <summary>
''' A touch keypad: a grid of Cols x Rows keys drawn through Theme.cUtils.DrawButton. Used as a
''' numeric pad that types into a display control (frmPopupKeypad) and as a row of answer buttons
''' (frmPopupMessage). Keys are addressed by 1-based column and row.
''' </summary>
Public Class Keypad
    Inherits System.Windows.Forms.Control

#Region "Key and event classes"
    ''' <summary>
    ''' The column of the key pressed, 1-based, so the first button of a row is 1.
    ''' </summary>
    Public Class KeypadEventArgs
        Inherits EventArgs

        Private m_iCol As Integer

        Public ReadOnly Property Col() As Integer
            Get
                Return m_iCol
            End Get
        End Property

        Public Sub New(ByVal iCol As Integer)
            m_iCol = iCol
        End Sub
    End Class

    ''' <summary>
    ''' One key of the pad: its place in the grid, type, caption, colour, state, image and
    ''' rectangle. m_rect is public because other controls use the class as a hit-test record.
    ''' </summary>
    Public Class Keypadkey
        Public Enum enumButtonType
            ''' <summary>A plain button; it only raises OnButton.</summary>
            eButtonNONE
            ''' <summary>Adds the digit in szKeyText to the entry.</summary>
            eButtonDigit
            eButtonDecimalPoint
            eButtonClear
            eButtonBackSpace
            eButtonEnter
            eButtonCancel
        End Enum

        Public szKeyText As String = String.Empty
        ''' <summary>Small text drawn under the caption (the letters of a phone-style pad).</summary>
        Public szBottomText As String = String.Empty
        Public fsState As Theme.States
        Public eKeyType As enumButtonType
        Public objImage As Image
        Public eImagePos As Theme.ImagePosition
        Public objColour As Color
        Public bVisible As Boolean = True
        Public bSizeToFit As Boolean
        ''' <summary>How many columns the key covers, from its own column to the right.</summary>
        Public iColSpan As Integer = 1
        ''' <summary>Font of this key; Nothing draws it in the pad's font.</summary>
        Public objFont As Font
        ''' <summary>A number the caller keeps with the key.</summary>
        Public iValue As Integer
        Public iCol As Integer
        Public iRow As Integer
        Public m_rect As New Rectangle
    End Class
#End Region

#Region "Events"
    ''' <summary>Raised for every key pressed, while EnableRaisingEvents is set.</summary>
    Public Event OnButton(ByVal sender As Object, ByVal e As KeypadEventArgs)
    Public Event OnButtonEnter(ByVal sender As Object, ByVal e As KeypadEventArgs)
    Public Event OnButtonCancel(ByVal sender As Object, ByVal e As KeypadEventArgs)
#End Region

#Region "Private fields"
    Private m_arrKeys As New ArrayList
    Private m_iCols As Integer = 3
    Private m_iRows As Integer = 4
    Private m_BeepDisabled As Boolean
    Private m_eButtonStyle As fsButton.Themes = fsButton.Themes.LiquidChromeXP
    Private m_iDecimalPlaces As Integer
    Private m_objDisplay As Control
    Private m_bEnableRaisingEvents As Boolean = True
    Private m_szFontName As String = "Microsoft Sans Serif"
    Private m_sFontSize As Single = 10.0!
    Private m_eFontStyle As FontStyle = FontStyle.Regular
    Private m_objFont As Font = Nothing
    Private m_iMaxEntryLength As Integer
    Private m_iMinEntryLength As Integer
    Private m_lMaxValue As Long
    Private m_bPassword As Boolean
    Private m_szValue As String = String.Empty
    Private m_bWantABCText As Boolean
    Private m_iKeyGap As Integer = 3
    Private m_bmpOffscreen As Bitmap = Nothing
    Private m_bUseDoubleBuffer As Boolean = True
    ''' <summary>Letters written under the digits 2 to 9 when WantABCText is set.</summary>
    Private Shared ReadOnly m_arrABC() As String = {"", "", "ABC", "DEF", "GHI", "JKL", "MNO", "PQRS", "TUV", "WXYZ"}
#End Region

#Region "Properties"
    Public Property BeepDisabled() As Boolean
        Get
            Return m_BeepDisabled
        End Get
        Set(ByVal value As Boolean)
            m_BeepDisabled = value
        End Set
    End Property

    Public Property ButtonTheme() As fsButton.Themes
        Get
            Return m_eButtonStyle
        End Get
        Set(ByVal value As fsButton.Themes)
            If value = m_eButtonStyle Then
                Return
            End If
            m_eButtonStyle = value
            Invalidate()
        End Set
    End Property

    Public Property Cols() As Integer
        Get
            Return m_iCols
        End Get
        Set(ByVal value As Integer)
            If m_iCols <> value Then
                m_iCols = value
                LayoutKeys()
            End If
        End Set
    End Property

    Public Property Rows() As Integer
        Get
            Return m_iRows
        End Get
        Set(ByVal value As Integer)
            If m_iRows <> value Then
                m_iRows = value
                LayoutKeys()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The digits allowed after the decimal point; 0 means whole numbers and disables the point key.
    ''' </summary>
    Public Property DecimalPlaces() As Integer
        Get
            Return m_iDecimalPlaces
        End Get
        Set(ByVal value As Integer)
            If m_iDecimalPlaces <> value Then
                m_iDecimalPlaces = value
                Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The control whose Text shows the entry (masked when Password). Nothing shows it nowhere.
    ''' Its text is left as it is until the entry changes, so a dialog can show the old value there
    ''' and read it back when nothing was typed.
    ''' </summary>
    Public Property DisplayControl() As Control
        Get
            Return m_objDisplay
        End Get
        Set(ByVal value As Control)
            m_objDisplay = value
        End Set
    End Property

    Public Property EnableRaisingEvents() As Boolean
        Get
            Return m_bEnableRaisingEvents
        End Get
        Set(ByVal value As Boolean)
            m_bEnableRaisingEvents = value
        End Set
    End Property

    Public Property FontName() As String
        Get
            Return m_szFontName
        End Get
        Set(ByVal value As String)
            If m_szFontName <> value Then
                m_szFontName = value
                ResetFont()
            End If
        End Set
    End Property

    Public Property FontSize() As Single
        Get
            Return m_sFontSize
        End Get
        Set(ByVal value As Single)
            If m_sFontSize <> value Then
                m_sFontSize = value
                ResetFont()
            End If
        End Set
    End Property

    Public Property FontStyle() As FontStyle
        Get
            Return m_eFontStyle
        End Get
        Set(ByVal value As FontStyle)
            If m_eFontStyle <> value Then
                m_eFontStyle = value
                ResetFont()
            End If
        End Set
    End Property

    ''' <summary>The most characters the entry may hold; 0 means no limit.</summary>
    Public Property MaxEntryLength() As Integer
        Get
            Return m_iMaxEntryLength
        End Get
        Set(ByVal value As Integer)
            m_iMaxEntryLength = value
        End Set
    End Property

    ''' <summary>The fewest characters the entry needs before Enter is taken; 0 means none.</summary>
    Public Property MinEntryLength() As Integer
        Get
            Return m_iMinEntryLength
        End Get
        Set(ByVal value As Integer)
            m_iMinEntryLength = value
        End Set
    End Property

    ''' <summary>The largest value the entry may reach; 0 means no limit.</summary>
    Public Property MaxValue() As Long
        Get
            Return m_lMaxValue
        End Get
        Set(ByVal value As Long)
            m_lMaxValue = value
        End Set
    End Property

    Public Property Password() As Boolean
        Get
            Return m_bPassword
        End Get
        Set(ByVal value As Boolean)
            If m_bPassword <> value Then
                m_bPassword = value
                UpdateDisplay()
            End If
        End Set
    End Property

    ''' <summary>The typed entry; an empty string means nothing typed.</summary>
    Public Property Value() As String
        Get
            Return m_szValue
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            m_szValue = value
            UpdateDisplay()
        End Set
    End Property

    ''' <summary>Writes the phone letters (ABC, DEF ...) under the digit keys.</summary>
    Public Property WantABCText() As Boolean
        Get
            Return m_bWantABCText
        End Get
        Set(ByVal value As Boolean)
            If m_bWantABCText <> value Then
                m_bWantABCText = value
                For Each objKey As Keypadkey In m_arrKeys
                    If objKey.eKeyType = Keypadkey.enumButtonType.eButtonDigit Then
                        objKey.szBottomText = ABCText(objKey.szKeyText)
                    End If
                Next
                Invalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The key at (iCol, iRow), both 1-based, or Nothing when there is none.
    ''' </summary>
    Default Public ReadOnly Property Key(ByVal iCol As Integer, ByVal iRow As Integer) As Keypadkey
        Get
            For Each objKey As Keypadkey In m_arrKeys
                If objKey.iCol = iCol And objKey.iRow = iRow Then
                    Return objKey
                End If
            Next
            Return Nothing
        End Get
    End Property
#End Region

#Region "Layouts"
    ''' <summary>Removes every key.</summary>
    Public Sub ResetButtons()
        m_arrKeys.Clear()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Creates the key at (iCol, iRow), or updates it when it already exists.
    ''' </summary>
    Public Sub InitKey(ByVal iCol As Integer, ByVal iRow As Integer, ByVal objColour As Color, ByVal bVisible As Boolean,
                       ByVal eKeyType As Keypadkey.enumButtonType, ByVal szCaption As String, ByVal objImage As Image,
                       ByVal eImagePos As Theme.ImagePosition, ByVal bSizeToFit As Boolean, ByVal iColSpan As Integer,
                       ByVal szBottomText As String, ByVal objFont As Font, ByVal iValue As Integer)
        Dim objKey As Keypadkey = Me(iCol, iRow)

        If objKey Is Nothing Then
            objKey = New Keypadkey()
            objKey.iCol = iCol
            objKey.iRow = iRow
            m_arrKeys.Add(objKey)
        End If
        objKey.objColour = objColour
        objKey.bVisible = bVisible
        objKey.eKeyType = eKeyType
        objKey.szKeyText = If(szCaption, String.Empty)
        objKey.objImage = objImage
        objKey.eImagePos = eImagePos
        objKey.bSizeToFit = bSizeToFit
        objKey.iColSpan = iColSpan
        objKey.szBottomText = If(szBottomText, String.Empty)
        objKey.objFont = objFont
        objKey.iValue = iValue
        objKey.fsState = Theme.States.Normal
        LayoutKeys()
    End Sub

    ''' <summary>
    ''' The numeric pad, three columns by five rows: 7 8 9 / 4 5 6 / 1 2 3 / . 0 Clear /
    ''' Cancel Enter (Enter two columns wide). The entry is shown in objDisplay.
    ''' </summary>
    Public Sub InitStandardLayout(ByVal objDisplay As Control, ByVal objButtonColour As Color, ByVal objButtonTextColour As Color,
                                  ByVal bDisableBeep As Boolean, ByVal eTheme As fsButton.Themes, ByVal szFontName As String,
                                  ByVal sFontSize As Single, ByVal eFontStyle As FontStyle, ByVal bSizeToFit As Boolean,
                                  ByVal objTextColour As Color)
        InitNumericLayout(objDisplay, objButtonColour, objButtonTextColour, bDisableBeep, eTheme, szFontName, sFontSize, eFontStyle, bSizeToFit, False)
        If objDisplay IsNot Nothing Then
            objDisplay.ForeColor = objTextColour
        End If
    End Sub

    ''' <summary>
    ''' The same pad as InitStandardLayout with a back-space key in place of Clear.
    ''' </summary>
    Public Sub InitStandardLayoutWithBkSpace(ByVal objDisplay As Control, ByVal objButtonColour As Color, ByVal objButtonTextColour As Color,
                                             ByVal bDisableBeep As Boolean, ByVal eTheme As fsButton.Themes, ByVal szFontName As String,
                                             ByVal sFontSize As Single, ByVal eFontStyle As FontStyle, ByVal bSizeToFit As Boolean)
        InitNumericLayout(objDisplay, objButtonColour, objButtonTextColour, bDisableBeep, eTheme, szFontName, sFontSize, eFontStyle, bSizeToFit, True)
    End Sub

    Private Sub InitNumericLayout(ByVal objDisplay As Control, ByVal objButtonColour As Color, ByVal objButtonTextColour As Color,
                                  ByVal bDisableBeep As Boolean, ByVal eTheme As fsButton.Themes, ByVal szFontName As String,
                                  ByVal sFontSize As Single, ByVal eFontStyle As FontStyle, ByVal bSizeToFit As Boolean,
                                  ByVal bBackSpace As Boolean)
        Dim iDigit As Integer
        Dim eDigit As Keypadkey.enumButtonType = Keypadkey.enumButtonType.eButtonDigit

        m_BeepDisabled = bDisableBeep
        m_eButtonStyle = eTheme
        m_szFontName = szFontName
        m_sFontSize = sFontSize
        m_eFontStyle = eFontStyle
        ResetFont()
        Me.ForeColor = objButtonTextColour
        m_arrKeys.Clear()
        m_iCols = 3
        m_iRows = 5
        ' 1 to 9 fill rows 3 to 1 from the bottom up, as on a calculator.
        For iDigit = 1 To 9
            InitKey((iDigit - 1) Mod 3 + 1, 3 - (iDigit - 1) \ 3, objButtonColour, True, eDigit, CStr(iDigit), Nothing,
                    Theme.ImagePosition.CentreNoSizing, bSizeToFit, 1, ABCText(CStr(iDigit)), Nothing, iDigit)
        Next
        InitKey(1, 4, objButtonColour, True, Keypadkey.enumButtonType.eButtonDecimalPoint, ".", Nothing,
                Theme.ImagePosition.CentreNoSizing, bSizeToFit, 1, String.Empty, Nothing, 0)
        InitKey(2, 4, objButtonColour, True, eDigit, "0", Nothing,
                Theme.ImagePosition.CentreNoSizing, bSizeToFit, 1, String.Empty, Nothing, 0)
        If bBackSpace Then
            InitKey(3, 4, objButtonColour, True, Keypadkey.enumButtonType.eButtonBackSpace, "<-", Nothing,
                    Theme.ImagePosition.CentreNoSizing, bSizeToFit, 1, String.Empty, Nothing, 0)
        Else
            InitKey(3, 4, objButtonColour, True, Keypadkey.enumButtonType.eButtonClear, "C", Nothing,
                    Theme.ImagePosition.CentreNoSizing, bSizeToFit, 1, String.Empty, Nothing, 0)
        End If
        InitKey(1, 5, objButtonColour, True, Keypadkey.enumButtonType.eButtonCancel, "Cancel", Nothing,
                Theme.ImagePosition.CentreNoSizing, bSizeToFit, 1, String.Empty, Nothing, 0)
        InitKey(2, 5, objButtonColour, True, Keypadkey.enumButtonType.eButtonEnter, "Enter", Nothing,
                Theme.ImagePosition.CentreNoSizing, bSizeToFit, 2, String.Empty, Nothing, 0)
        Me.DisplayControl = objDisplay
    End Sub

    Private Function ABCText(ByVal szDigit As String) As String
        If m_bWantABCText AndAlso szDigit.Length = 1 AndAlso Char.IsDigit(szDigit(0)) Then
            Return m_arrABC(AscW(szDigit(0)) - AscW("0"c))
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Sets every key's rectangle from its column and row: the client area is cut into
    ''' Cols x Rows cells and each key fills its cells less m_iKeyGap on each side.
    ''' </summary>
    Private Sub LayoutKeys()
        Dim dCellWidth As Double = Me.ClientSize.Width / m_iCols
        Dim dCellHeight As Double = Me.ClientSize.Height / m_iRows

        For Each objKey As Keypadkey In m_arrKeys
            Dim x As Integer = CInt((objKey.iCol - 1) * dCellWidth)
            Dim y As Integer = CInt((objKey.iRow - 1) * dCellHeight)
            Dim x2 As Integer = CInt(Math.Min(objKey.iCol - 1 + objKey.iColSpan, m_iCols) * dCellWidth)
            Dim y2 As Integer = CInt(objKey.iRow * dCellHeight)
            objKey.m_rect = New Rectangle(x + m_iKeyGap, y + m_iKeyGap, x2 - x - m_iKeyGap * 2, y2 - y - m_iKeyGap * 2)
        Next
        Invalidate()
    End Sub

    Private Sub ResetFont()
        If m_objFont IsNot Nothing Then
            m_objFont.Dispose()
            m_objFont = Nothing
        End If
        Invalidate()
    End Sub

    Private ReadOnly Property KeyFont() As Font
        Get
            If m_objFont Is Nothing Then
                m_objFont = cFonts.GetFont(m_szFontName, m_sFontSize, m_eFontStyle)
            End If
            Return m_objFont
        End Get
    End Property
#End Region

#Region "Entry"
    ''' <summary>
    ''' A key is shown when it is visible and lies inside the grid; the point key is disabled
    ''' while DecimalPlaces is 0.
    ''' </summary>
    Private Function KeyShown(ByVal objKey As Keypadkey) As Boolean
        Return objKey.bVisible AndAlso objKey.iCol <= m_iCols AndAlso objKey.iRow <= m_iRows
    End Function

    Private Function KeyEnabled(ByVal objKey As Keypadkey) As Boolean
        If objKey.eKeyType = Keypadkey.enumButtonType.eButtonDecimalPoint Then
            Return m_iDecimalPlaces > 0
        End If
        Return True
    End Function

    ''' <summary>
    ''' Adds a digit or the decimal point to the entry when the rules allow it: not past
    ''' MaxEntryLength, one point only and only when DecimalPlaces > 0, no more than DecimalPlaces
    ''' digits after it, and not above MaxValue. Returns True when the entry changed.
    ''' </summary>
    Private Function AddToValue(ByVal szChar As String) As Boolean
        Dim szNew As String
        Dim iPoint As Integer = m_szValue.IndexOf("."c)

        If m_iMaxEntryLength > 0 AndAlso m_szValue.Length >= m_iMaxEntryLength Then
            Return False
        End If
        If szChar = "." Then
            If m_iDecimalPlaces = 0 Or iPoint >= 0 Then
                Return False
            End If
            ' A point typed first becomes "0." so the entry always reads as a number.
            If m_szValue.Length = 0 Then
                szNew = "0."
            Else
                szNew = m_szValue & "."
            End If
        Else
            If iPoint >= 0 AndAlso m_szValue.Length - iPoint - 1 >= m_iDecimalPlaces Then
                Return False
            End If
            szNew = m_szValue & szChar
        End If
        If m_lMaxValue > 0 AndAlso Val(szNew) > m_lMaxValue Then
            Return False
        End If
        Me.Value = szNew
        Return True
    End Function

    ''' <summary>
    ''' Shows the entry in DisplayControl, one '*' per character when Password is set.
    ''' </summary>
    Private Sub UpdateDisplay()
        If m_objDisplay Is Nothing Then Return
        If m_bPassword Then
            m_objDisplay.Text = New String("*"c, m_szValue.Length)
        Else
            m_objDisplay.Text = m_szValue
        End If
    End Sub

    ''' <summary>
    ''' Does what the key is for, then raises OnButton and, for Enter and Cancel, their own event.
    ''' Enter is refused while the entry is shorter than MinEntryLength.
    ''' </summary>
    Private Sub HandleKey(ByVal objKey As Keypadkey)
        Select Case objKey.eKeyType
            Case Keypadkey.enumButtonType.eButtonDigit
                AddToValue(objKey.szKeyText)
            Case Keypadkey.enumButtonType.eButtonDecimalPoint
                AddToValue(".")
            Case Keypadkey.enumButtonType.eButtonClear
                Me.Value = String.Empty
            Case Keypadkey.enumButtonType.eButtonBackSpace
                If m_szValue.Length > 0 Then
                    Me.Value = m_szValue.Substring(0, m_szValue.Length - 1)
                End If
            Case Keypadkey.enumButtonType.eButtonEnter
                If m_szValue.Length < m_iMinEntryLength Then
                    Return
                End If
        End Select

        If Not m_bEnableRaisingEvents Then Return
        Dim objArgs As New KeypadEventArgs(objKey.iCol)
        RaiseEvent OnButton(Me, objArgs)
        Select Case objKey.eKeyType
            Case Keypadkey.enumButtonType.eButtonEnter
                RaiseEvent OnButtonEnter(Me, objArgs)
            Case Keypadkey.enumButtonType.eButtonCancel
                RaiseEvent OnButtonCancel(Me, objArgs)
        End Select
    End Sub
#End Region

#Region "Mouse"
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> Windows.Forms.MouseButtons.Left Then Return
        For Each objKey As Keypadkey In m_arrKeys.ToArray()
            If KeyShown(objKey) AndAlso KeyEnabled(objKey) AndAlso objKey.m_rect.Contains(e.Location) Then
                ' The MouseDown state keeps a held key from firing again until OnMouseUp resets it.
                If objKey.fsState <> Theme.States.MouseDown Then
                    objKey.fsState = Theme.States.MouseDown
                    Invalidate(objKey.m_rect)
                    If m_BeepDisabled = False Then
                        Sounds.DoClick()
                    End If
                    HandleKey(objKey)
                End If
                Exit For
            End If
        Next
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseUp(e)
        For Each objKey As Keypadkey In m_arrKeys
            If objKey.fsState <> Theme.States.Normal Then
                objKey.fsState = Theme.States.Normal
                Invalidate(objKey.m_rect)
            End If
        Next
    End Sub
#End Region

#Region "Painting"
    Private Sub DrawKey(ByVal objKey As Keypadkey, ByVal g As Graphics)
        Dim eState As Theme.States = objKey.fsState

        If Not KeyEnabled(objKey) Then eState = Theme.States.Disabled
        Theme.cUtils.DrawButton(g, objKey.szKeyText, objKey.szBottomText, String.Empty,
                                m_eButtonStyle, objKey.m_rect.X, objKey.m_rect.Y,
                                objKey.m_rect.Width, objKey.m_rect.Height, eState,
                                objKey.objColour, Me.ForeColor, False,
                                objKey.eImagePos, objKey.objImage, False, If(objKey.objFont, KeyFont), objKey.bSizeToFit,
                                Theme.TextAlignment.Centre, Nothing, Nothing)
    End Sub

    Private Sub PaintIt(ByVal g As Graphics, ByVal r As Rectangle)
        For Each objKey As Keypadkey In m_arrKeys
            If KeyShown(objKey) AndAlso r.IntersectsWith(objKey.m_rect) Then
                DrawKey(objKey, g)
            End If
        Next
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        If m_bUseDoubleBuffer Then
            If m_bmpOffscreen Is Nothing Then
                Try
                    m_bmpOffscreen = New Bitmap(ClientSize.Width, ClientSize.Height)
                Catch ex As Exception
                    Return
                End Try
            End If
            Using g As Graphics = Graphics.FromImage(m_bmpOffscreen)
                ClearControlBackground(g, BackColor, Parent, Bounds)
                PaintIt(g, e.ClipRectangle)
            End Using
            DrawImage(e.Graphics, m_bmpOffscreen)
        Else
            PaintIt(e.Graphics, e.ClipRectangle)
        End If
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' The off-screen buffer paints the whole background, so the base paint is only needed
        ' without it, or when the pad is transparent: then the base paints what the parent shows
        ' there, and the buffer, left clear between the keys, is drawn over it.
        If Not m_bUseDoubleBuffer OrElse BackColor = Color.Transparent Then
            MyBase.OnPaintBackground(e)
        End If
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        ' The buffer must match the control size; it is rebuilt at the next paint.
        If m_bmpOffscreen IsNot Nothing Then
            m_bmpOffscreen.Dispose()
            m_bmpOffscreen = Nothing
        End If
        LayoutKeys()
    End Sub
#End Region

    Public Sub New()
        MyBase.New()
        Me.SetStyle(ControlStyles.UserPaint Or
                    ControlStyles.SupportsTransparentBackColor Or
                    ControlStyles.AllPaintingInWmPaint Or
                    ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If m_bmpOffscreen IsNot Nothing Then
            m_bmpOffscreen.Dispose()
            m_bmpOffscreen = Nothing
        End If
        If m_objFont IsNot Nothing Then
            m_objFont.Dispose()
            m_objFont = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
End Namespace
