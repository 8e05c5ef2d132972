Namespace CustomControl
''' <summary>
''' On-screen touch keyboard: a QWERTY layout, or a small arrow pad when ArrowKeys is set. Each key
''' pressed raises OnButton, then delivers its character to FocusControl (or to the control behind
''' FocusHandle), then raises AfterOnButton. The Enter key raises OnButtonEnter instead unless
''' MultiLine is set. A TextBox gets the text at its caret through SelectedText; any other control
''' gets the WM_CHAR / WM_KEYDOWN message its own key handling (OnKeyPress, ProcessCmdKey) reads.
''' </summary>
Public Class OnScreenKeyboard
    Inherits Control

    Public Event OnButton(ByVal sender As Object, ByVal e As OnButtonEventArgs)
    Public Event AfterOnButton(ByVal sender As Object, ByVal e As OnButtonEventArgs)
    Public Event OnButtonEnter(ByVal sender As Object, ByVal e As OnButtonEventArgs)

    Public Enum eKeyTypes
        eChar
        eSpace
        eBackSpace
        eEnter
        eShift
        eCapsLock
        eUserKey1
        eLeft
        eRight
        eUp
        eDown
        eHome
        eEnd
    End Enum

    Private Const WM_KEYDOWN As Integer = &H100
    Private Const WM_CHAR As Integer = &H102

    Private m_arrKeys As New ArrayList
    Private m_iRows As Integer
    Private m_sRowUnits As Single
    Private m_bArrowKeys As Boolean = False
    Private m_bBeepDisabled As Boolean = False
    Private m_objButtonColour As Color = Color.LightGray
    Private m_eButtonTheme As fsButton.Themes = fsButton.Themes.SoftTouch
    Private m_bCapsLock As Boolean = False
    Private m_bShift As Boolean = False
    Private m_bDontShiftNumbers As Boolean = False
    Private m_objFocusControl As Control = Nothing
    Private m_hFocusHandle As IntPtr = IntPtr.Zero
    Private m_iKeyPadding As Integer = 2
    Private m_lMainWindowHandle As Long = 0
    Private m_lMaxChars As Long = 0
    Private m_bMultiLine As Boolean = False
    Private m_bShowCaps As Boolean = True
    Private m_bSuspendPaint As Boolean = False
    Private m_szUserKey1 As String = String.Empty

    ''' <summary>
    ''' One key: its caption (the unshifted character for character keys), the shifted character,
    ''' its kind, its grid place (column = index in its row, row) and the rectangle it was laid out
    ''' to. Same pattern as UpDownEx.cKey.
    ''' </summary>
    Public Class cKey
        Public szKeyText As String
        Public szShiftText As String
        Public eKeyType As eKeyTypes
        Public fsState As Theme.States = Theme.States.Normal
        Public iCol As Integer
        Public iRow As Integer
        ''' <summary>Width in key units; a row of the QWERTY layout is 13 units wide.</summary>
        Public sUnits As Single = 1
        Private m_rect As New Rectangle

        Public ReadOnly Property IsUserKey() As Boolean
            Get
                Return eKeyType = eKeyTypes.eUserKey1
            End Get
        End Property
        Public ReadOnly Property ButtonRect() As Rectangle
            Get
                Return m_rect
            End Get
        End Property
        Public Sub SetRect(ByVal x As Integer, ByVal y As Integer, ByVal iWidth As Integer, ByVal iHeight As Integer)
            m_rect = New Rectangle(x, y, iWidth, iHeight)
        End Sub
    End Class

    Public Class OnButtonEventArgs
        Inherits EventArgs
        Private m_szButtonText As String
        Private m_objButtonKey As cKey
        Public Sub New(ByVal szButtonText As String, ByVal objKey As cKey)
            m_szButtonText = szButtonText
            m_objButtonKey = objKey
        End Sub
        ''' <summary>The character the key types, or the caption of a key that types none.</summary>
        Public ReadOnly Property ButtonText() As String
            Get
                Return m_szButtonText
            End Get
        End Property
        Public ReadOnly Property ButtonKey() As cKey
            Get
                Return m_objButtonKey
            End Get
        End Property
    End Class

    Public Sub New()
        MyBase.New()
        ' Not selectable: a press on a key must leave the focus (and the caret) in the text box.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor, True)
        SetStyle(ControlStyles.Selectable, False)
        InitKeys()
    End Sub

#Region "Layout"
    Private Sub AddKey(ByVal iRow As Integer, ByVal szText As String, ByVal szShift As String, ByVal eType As eKeyTypes, Optional ByVal sUnits As Single = 1)
        Dim objKey As New cKey
        objKey.szKeyText = szText
        objKey.szShiftText = szShift
        objKey.eKeyType = eType
        objKey.sUnits = sUnits
        objKey.iRow = iRow
        objKey.iCol = 0
        For Each objOther As cKey In m_arrKeys
            If objOther.iRow = iRow Then objKey.iCol += 1
        Next
        m_arrKeys.Add(objKey)
    End Sub

    ''' <summary>Each character key: its unshifted character followed by the shifted one.</summary>
    Private Sub AddChars(ByVal iRow As Integer, ByVal szPairs As String)
        For i As Integer = 0 To szPairs.Length - 2 Step 2
            AddKey(iRow, szPairs.Substring(i, 1), szPairs.Substring(i + 1, 1), eKeyTypes.eChar)
        Next
    End Sub

    Private Sub InitKeys()
        m_arrKeys.Clear()
        If m_bArrowKeys Then
            m_iRows = 2
            m_sRowUnits = 3
            AddKey(0, "Home", Nothing, eKeyTypes.eHome)
            AddKey(0, ChrW(&H2191), Nothing, eKeyTypes.eUp)
            AddKey(0, "End", Nothing, eKeyTypes.eEnd)
            AddKey(1, ChrW(&H2190), Nothing, eKeyTypes.eLeft)
            AddKey(1, ChrW(&H2193), Nothing, eKeyTypes.eDown)
            AddKey(1, ChrW(&H2192), Nothing, eKeyTypes.eRight)
        Else
            m_iRows = 5
            m_sRowUnits = 13
            AddChars(0, "1!2""3£4$5%6^7&8*9(0)-_")
            AddKey(0, "Back", Nothing, eKeyTypes.eBackSpace, 2)
            AddChars(1, "qQwWeErRtTyYuUiIoOpP@'#~/?")
            AddKey(2, "Caps", Nothing, eKeyTypes.eCapsLock, 1.5)
            AddChars(2, "aAsSdDfFgGhHjJkKlL")
            AddKey(2, "Enter", Nothing, eKeyTypes.eEnter, 2.5)
            AddKey(3, "Shift", Nothing, eKeyTypes.eShift, 2)
            AddChars(3, "zZxXcCvVbBnNmM,<.>")
            AddKey(3, "Shift", Nothing, eKeyTypes.eShift, 2)
            AddChars(4, "**++::")
            AddKey(4, "Space", Nothing, eKeyTypes.eSpace, 5)
            AddChars(4, ";;!!??")
            ' Column 7 of the bottom row: the user key, shown only once it has a caption.
            AddKey(4, m_szUserKey1, Nothing, eKeyTypes.eUserKey1, 2)
        End If
        LayoutKeys()
    End Sub

    ''' <summary>
    ''' Spreads the rows over the client area: each row is Height / rows high and each key its share
    ''' of the row's units, less KeyPadding on every side.
    ''' </summary>
    Private Sub LayoutKeys()
        If m_iRows <= 0 Then Return
        Dim sUnitWidth As Single = ClientSize.Width / m_sRowUnits
        Dim sRowHeight As Single = ClientSize.Height / m_iRows
        Dim sX(m_iRows - 1) As Single
        For Each objKey As cKey In m_arrKeys
            Dim x As Integer = CInt(sX(objKey.iRow) * sUnitWidth)
            Dim x2 As Integer = CInt((sX(objKey.iRow) + objKey.sUnits) * sUnitWidth)
            Dim y As Integer = CInt(objKey.iRow * sRowHeight)
            Dim y2 As Integer = CInt((objKey.iRow + 1) * sRowHeight)
            objKey.SetRect(x + m_iKeyPadding, y + m_iKeyPadding, x2 - x - (m_iKeyPadding * 2), y2 - y - (m_iKeyPadding * 2))
            sX(objKey.iRow) += objKey.sUnits
        Next
    End Sub

    Private Function FindKey(ByVal iCol As Integer, ByVal iRow As Integer) As cKey
        For Each objKey As cKey In m_arrKeys
            If objKey.iCol = iCol AndAlso objKey.iRow = iRow Then Return objKey
        Next
        Return Nothing
    End Function

    ''' <summary>Redefines the key at column iCol (its index in the row) of row iRow, both from 0.</summary>
    Public Sub InitKey(ByVal iCol As Integer, ByVal iRow As Integer, ByVal szText As String, ByVal eType As eKeyTypes)
        Dim objKey As cKey = FindKey(iCol, iRow)
        If objKey Is Nothing Then Return
        objKey.szKeyText = szText
        objKey.szShiftText = Nothing
        objKey.eKeyType = eType
        Invalidate()
    End Sub

    ''' <summary>
    ''' Adds a € key to the number row, just before Back, which gives up one of its two units.
    ''' </summary>
    Public Sub AddEuro()
        If m_bArrowKeys Then Return
        Dim objBack As cKey = Nothing
        For Each objKey As cKey In m_arrKeys
            If objKey.eKeyType = eKeyTypes.eChar AndAlso objKey.szKeyText = "€" Then Return
            If objKey.iRow = 0 AndAlso objKey.eKeyType = eKeyTypes.eBackSpace Then objBack = objKey
        Next
        If objBack Is Nothing Then Return
        Dim objEuro As New cKey
        objEuro.szKeyText = "€"
        objEuro.szShiftText = "€"
        objEuro.eKeyType = eKeyTypes.eChar
        objEuro.iRow = 0
        objEuro.iCol = objBack.iCol
        objBack.iCol += 1
        objBack.sUnits -= 1
        m_arrKeys.Insert(m_arrKeys.IndexOf(objBack), objEuro)
        LayoutKeys()
        Invalidate()
    End Sub
#End Region

#Region "Properties"
    Public Property ArrowKeys() As Boolean
        Get
            Return m_bArrowKeys
        End Get
        Set(ByVal value As Boolean)
            If m_bArrowKeys <> value Then
                m_bArrowKeys = value
                InitKeys()
                Invalidate()
            End If
        End Set
    End Property

    Public Property BeepDisabled() As Boolean
        Get
            Return m_bBeepDisabled
        End Get
        Set(ByVal value As Boolean)
            m_bBeepDisabled = value
        End Set
    End Property

    Public Property ButtonColour() As Color
        Get
            Return m_objButtonColour
        End Get
        Set(ByVal value As Color)
            m_objButtonColour = value
            Invalidate()
        End Set
    End Property

    Public Property ButtonTheme() As fsButton.Themes
        Get
            Return m_eButtonTheme
        End Get
        Set(ByVal value As fsButton.Themes)
            m_eButtonTheme = value
            Invalidate()
        End Set
    End Property

    ''' <summary>Letters type in upper case while this is on (and in lower case while Shift is also held).</summary>
    Public Property CapsLock() As Boolean
        Get
            Return m_bCapsLock
        End Get
        Set(ByVal value As Boolean)
            m_bCapsLock = value
            Invalidate()
        End Set
    End Property

    ''' <summary>When set, Shift leaves the digit keys typing digits.</summary>
    Public Property DontShiftNumbers() As Boolean
        Get
            Return m_bDontShiftNumbers
        End Get
        Set(ByVal value As Boolean)
            m_bDontShiftNumbers = value
            Invalidate()
        End Set
    End Property

    ''' <summary>The control the keys type into.</summary>
    Public Property FocusControl() As Control
        Get
            Return m_objFocusControl
        End Get
        Set(ByVal value As Control)
            m_objFocusControl = value
        End Set
    End Property

    ''' <summary>Handle of the control the keys type into when FocusControl is Nothing.</summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property FocusHandle() As IntPtr
        Get
            Return m_hFocusHandle
        End Get
        Set(ByVal value As IntPtr)
            m_hFocusHandle = value
        End Set
    End Property

    ''' <summary>Space in pixels left round every key.</summary>
    Public Property KeyPadding() As Integer
        Get
            Return m_iKeyPadding
        End Get
        Set(ByVal value As Integer)
            m_iKeyPadding = value
            LayoutKeys()
            Invalidate()
        End Set
    End Property

    ''' <summary>Handle of the host's main window, kept for the host; keys go to FocusControl or FocusHandle.</summary>
    Public Property MainWindowHandle() As Long
        Get
            Return m_lMainWindowHandle
        End Get
        Set(ByVal value As Long)
            m_lMainWindowHandle = value
        End Set
    End Property

    ''' <summary>Most characters a text box may hold; a key that would pass it types nothing. 0 = no limit.</summary>
    Public Property MaxChars() As Long
        Get
            Return m_lMaxChars
        End Get
        Set(ByVal value As Long)
            m_lMaxChars = value
        End Set
    End Property

    ''' <summary>When set, Enter types a new line instead of raising OnButtonEnter.</summary>
    Public Property MultiLine() As Boolean
        Get
            Return m_bMultiLine
        End Get
        Set(ByVal value As Boolean)
            m_bMultiLine = value
        End Set
    End Property

    ''' <summary>When set, the letter captions follow the case they will type; otherwise they show capitals.</summary>
    Public Property ShowCaps() As Boolean
        Get
            Return m_bShowCaps
        End Get
        Set(ByVal value As Boolean)
            m_bShowCaps = value
            Invalidate()
        End Set
    End Property

    ''' <summary>While set (the host form is being dragged) the keys are not painted.</summary>
    Public Property SuspendPaint() As Boolean
        Get
            Return m_bSuspendPaint
        End Get
        Set(ByVal value As Boolean)
            If m_bSuspendPaint <> value Then
                m_bSuspendPaint = value
                If Not m_bSuspendPaint Then Invalidate()
            End If
        End Set
    End Property

    ''' <summary>Caption of the user key(s); the key is hidden while this is empty.</summary>
    Public Property UserKey1() As String
        Get
            Return m_szUserKey1
        End Get
        Set(ByVal value As String)
            If value Is Nothing Then value = String.Empty
            m_szUserKey1 = value
            For Each objKey As cKey In m_arrKeys
                If objKey.IsUserKey Then objKey.szKeyText = value
            Next
            Invalidate()
        End Set
    End Property
#End Region

#Region "Key text"
    Private Function IsLetter(ByVal objKey As cKey) As Boolean
        Return objKey.eKeyType = eKeyTypes.eChar AndAlso objKey.szKeyText.Length = 1 AndAlso Char.IsLetter(objKey.szKeyText, 0) AndAlso
               objKey.szShiftText IsNot Nothing AndAlso objKey.szShiftText <> objKey.szKeyText
    End Function

    ''' <summary>
    ''' What a key gives now: letters follow CapsLock Xor Shift; other character keys give their
    ''' shifted character while Shift is on (digits not, when DontShiftNumbers); Space gives " ".
    ''' Keys that type nothing give their caption.
    ''' </summary>
    Private Function KeyOutput(ByVal objKey As cKey) As String
        Select Case objKey.eKeyType
            Case eKeyTypes.eSpace
                Return " "
            Case eKeyTypes.eChar
                If IsLetter(objKey) Then
                    If m_bCapsLock Xor m_bShift Then Return objKey.szShiftText
                    Return objKey.szKeyText
                End If
                If m_bShift AndAlso objKey.szShiftText IsNot Nothing AndAlso
                        Not (m_bDontShiftNumbers AndAlso Char.IsDigit(objKey.szKeyText, 0)) Then
                    Return objKey.szShiftText
                End If
                Return objKey.szKeyText
            Case Else
                Return objKey.szKeyText
        End Select
    End Function

    Private Function KeyCaption(ByVal objKey As cKey) As String
        If IsLetter(objKey) AndAlso Not m_bShowCaps Then Return objKey.szShiftText
        Return KeyOutput(objKey)
    End Function
#End Region

#Region "Painting"
    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        LayoutKeys()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        If m_bSuspendPaint Then Return
        MyBase.OnPaint(e)
        For Each objKey As cKey In m_arrKeys
            ' A user key without a caption is not shown.
            If objKey.IsUserKey AndAlso String.IsNullOrEmpty(objKey.szKeyText) Then Continue For
            If e.ClipRectangle.IntersectsWith(objKey.ButtonRect) Then DrawKey(e.Graphics, objKey)
        Next
    End Sub

    Private Sub DrawKey(ByVal g As Graphics, ByVal objKey As cKey)
        Dim eState As Theme.States = objKey.fsState
        ' Shift and Caps stay drawn down while they are on.
        If (objKey.eKeyType = eKeyTypes.eShift AndAlso m_bShift) OrElse (objKey.eKeyType = eKeyTypes.eCapsLock AndAlso m_bCapsLock) Then
            eState = Theme.States.MouseDown
        End If
        Theme.cUtils.DrawButton(g, KeyCaption(objKey), String.Empty, String.Empty,
                                m_eButtonTheme, objKey.ButtonRect.X, objKey.ButtonRect.Y,
                                objKey.ButtonRect.Width, objKey.ButtonRect.Height, eState,
                                m_objButtonColour, ForeColor, False,
                                Theme.ImagePosition.CentreNoSizing, Nothing, False, Font, False,
                                Theme.TextAlignment.Centre, Nothing, Nothing)
    End Sub
#End Region

#Region "Mouse"
    Private Function KeyAt(ByVal x As Integer, ByVal y As Integer) As cKey
        For Each objKey As cKey In m_arrKeys
            If objKey.IsUserKey AndAlso String.IsNullOrEmpty(objKey.szKeyText) Then Continue For
            If objKey.ButtonRect.Contains(x, y) Then Return objKey
        Next
        Return Nothing
    End Function

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left Then Return
        Dim objKey As cKey = KeyAt(e.X, e.Y)
        If objKey Is Nothing Then Return
        objKey.fsState = Theme.States.MouseDown
        Invalidate(objKey.ButtonRect)
        If Not m_bBeepDisabled Then Sounds.DoClick()
        HandleKey(objKey)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        For Each objKey As cKey In m_arrKeys
            If objKey.fsState <> Theme.States.Normal Then
                objKey.fsState = Theme.States.Normal
                Invalidate(objKey.ButtonRect)
            End If
        Next
    End Sub
#End Region

#Region "Key handling"
    Private Sub HandleKey(ByVal objKey As cKey)
        Dim objArgs As New OnButtonEventArgs(KeyOutput(objKey), objKey)
        RaiseEvent OnButton(Me, objArgs)
        Select Case objKey.eKeyType
            Case eKeyTypes.eChar, eKeyTypes.eSpace
                SendText(objArgs.ButtonText)
                ' Shift lasts for one character.
                If m_bShift Then
                    m_bShift = False
                    Invalidate()
                End If
            Case eKeyTypes.eBackSpace
                SendBack()
            Case eKeyTypes.eEnter
                If m_bMultiLine Then
                    SendText(vbCrLf)
                Else
                    RaiseEvent OnButtonEnter(Me, objArgs)
                End If
            Case eKeyTypes.eShift
                m_bShift = Not m_bShift
                Invalidate()
            Case eKeyTypes.eCapsLock
                CapsLock = Not m_bCapsLock
            Case eKeyTypes.eLeft, eKeyTypes.eRight, eKeyTypes.eUp, eKeyTypes.eDown, eKeyTypes.eHome, eKeyTypes.eEnd
                SendMove(objKey.eKeyType)
        End Select
        RaiseEvent AfterOnButton(Me, objArgs)
    End Sub

    Private Function TargetControl() As Control
        If m_objFocusControl IsNot Nothing Then Return m_objFocusControl
        If m_hFocusHandle <> IntPtr.Zero Then Return Control.FromHandle(m_hFocusHandle)
        Return Nothing
    End Function

    ''' <summary>Hands a message to the control's own window procedure, as the message loop would.</summary>
    Private Sub PostToControl(ByVal objTarget As Control, ByVal iMsg As Integer, ByVal iWParam As Integer)
        Dim objMsg As Message = Message.Create(objTarget.Handle, iMsg, New IntPtr(iWParam), IntPtr.Zero)
        ' Key-downs go through PreProcessMessage first, which is where ProcessCmdKey sees them.
        If iMsg = WM_KEYDOWN AndAlso objTarget.PreProcessMessage(objMsg) Then Return
        objTarget.WindowTarget.OnMessage(objMsg)
    End Sub

    Private Sub SendText(ByVal szText As String)
        Dim objTarget As Control = TargetControl()
        If objTarget Is Nothing Then Return
        Dim objText As TextBoxBase = TryCast(objTarget, TextBoxBase)
        If objText IsNot Nothing Then
            If m_lMaxChars > 0 AndAlso objText.TextLength - objText.SelectionLength + szText.Length > m_lMaxChars Then Return
            objText.SelectedText = szText
        Else
            For Each c As Char In szText
                PostToControl(objTarget, WM_CHAR, AscW(c))
            Next
        End If
    End Sub

    Private Sub SendBack()
        Dim objTarget As Control = TargetControl()
        If objTarget Is Nothing Then Return
        Dim objText As TextBoxBase = TryCast(objTarget, TextBoxBase)
        If objText Is Nothing Then
            PostToControl(objTarget, WM_CHAR, 8)
            Return
        End If
        If objText.SelectionLength = 0 Then
            Dim iStart As Integer = objText.SelectionStart
            If iStart = 0 Then Return
            ' A line break typed as CR LF goes in one press.
            Dim iLen As Integer = 1
            If iStart >= 2 AndAlso objText.Text.Substring(iStart - 2, 2) = vbCrLf Then iLen = 2
            objText.Select(iStart - iLen, iLen)
        End If
        objText.SelectedText = String.Empty
    End Sub

    ''' <summary>Moves the caret of a text box; other controls get the arrow key itself.</summary>
    Private Sub SendMove(ByVal eType As eKeyTypes)
        Dim objTarget As Control = TargetControl()
        If objTarget Is Nothing Then Return
        Dim objText As TextBoxBase = TryCast(objTarget, TextBoxBase)
        If objText Is Nothing Then
            Dim eKey As Keys
            Select Case eType
                Case eKeyTypes.eLeft : eKey = Keys.Left
                Case eKeyTypes.eRight : eKey = Keys.Right
                Case eKeyTypes.eUp : eKey = Keys.Up
                Case eKeyTypes.eDown : eKey = Keys.Down
                Case eKeyTypes.eHome : eKey = Keys.Home
                Case Else : eKey = Keys.End
            End Select
            PostToControl(objTarget, WM_KEYDOWN, eKey)
            Return
        End If
        ' Lines are found in the text itself: the line-number helpers of TextBoxBase count from 1 under Mono.
        Dim szText As String = objText.Text
        Dim iPos As Integer = objText.SelectionStart
        Dim iLineStart As Integer = LineStart(szText, iPos)
        Select Case eType
            Case eKeyTypes.eLeft
                If iPos >= 2 AndAlso szText.Substring(iPos - 2, 2) = vbCrLf Then
                    iPos -= 2
                ElseIf iPos > 0 Then
                    iPos -= 1
                End If
            Case eKeyTypes.eRight
                If iPos + 2 <= szText.Length AndAlso szText.Substring(iPos, 2) = vbCrLf Then
                    iPos += 2
                ElseIf iPos < szText.Length Then
                    iPos += 1
                End If
            Case eKeyTypes.eHome
                iPos = iLineStart
            Case eKeyTypes.eEnd
                iPos = LineEnd(szText, iPos)
            Case eKeyTypes.eUp
                If iLineStart > 0 Then
                    Dim iPrevStart As Integer = LineStart(szText, iLineStart - 1)
                    iPos = Math.Min(iPrevStart + (iPos - iLineStart), LineEnd(szText, iPrevStart))
                End If
            Case eKeyTypes.eDown
                Dim iEnd As Integer = LineEnd(szText, iPos)
                If iEnd < szText.Length Then
                    ' The next line starts after the line break, which is CR LF or a lone CR or LF.
                    Dim iNextStart As Integer = iEnd + 1
                    If szText.Substring(iEnd).StartsWith(vbCrLf) Then iNextStart = iEnd + 2
                    iPos = Math.Min(iNextStart + (iPos - iLineStart), LineEnd(szText, iNextStart))
                End If
        End Select
        objText.Select(iPos, 0)
    End Sub

    ''' <summary>Index of the first character of the line that holds index iPos.</summary>
    Private Function LineStart(ByVal szText As String, ByVal iPos As Integer) As Integer
        If iPos <= 0 Then Return 0
        Return szText.LastIndexOf(vbLf, Math.Min(iPos, szText.Length) - 1) + 1
    End Function

    ''' <summary>Index of the line break (or the end of the text) that ends the line holding iPos.</summary>
    Private Function LineEnd(ByVal szText As String, ByVal iPos As Integer) As Integer
        Dim iEnd As Integer = szText.IndexOfAny(New Char() {ChrW(13), ChrW(10)}, Math.Min(iPos, szText.Length))
        If iEnd < 0 Then Return szText.Length
        Return iEnd
    End Function
#End Region

End Class
End Namespace
