' Shows a keypad over a label that starts with the text of a given text box, and on Enter or OK
' writes the entered text back into that control, optionally reformatted as a number, before
' closing with a dialog result. The constructor binds KeyPadControl1 to lblDisplay and picks a
' button layout from bClearIsBackSpace. The properties mostly forward to KeyPadControl1 or store
' flags that are read when the text is written back. OnPaint draws a themed background and the
' title inside m_objTitleRect, whose width follows the form width, and the mouse handlers let the
' whole form be dragged.
#Region "Imports"
#End Region

Namespace CustomControl
Public Class frmPopupKeypad
#Region "Delegates"
    ''' <summary>
    ''' Lets CloseForm call itself again on the form's own thread.
    ''' </summary>
    Private Delegate Sub DelegateCloseForm(ByVal objResult As DialogResult)
#End Region
#Region "Methods"
    ''' <summary>
    ''' From another thread the call is passed to the UI thread through Invoke, and any exception
    ''' from Invoke is discarded. On the UI thread, setting DialogResult closes a form shown with
    ''' ShowDialog.
    ''' </summary>
    Public Sub CloseForm(ByVal objResult As DialogResult)
        If Me.InvokeRequired = True Then
            Dim objDelegate As New DelegateCloseForm(AddressOf CloseForm)
            Try
                Me.Invoke(objDelegate, New Object() {objResult})
            Catch ex As Exception
            End Try
        Else
            DialogResult = objResult

        End If
    End Sub
#End Region
#Region "Properties"
    Public Property MaxLength As Long
        Get
            Return KeyPadControl1.MaxEntryLength
        End Get
        Set(value As Long)
            ' CInt narrows the Long, so a value outside the Integer range raises
            ' OverflowException.
            KeyPadControl1.MaxEntryLength = CInt(value)
        End Set
    End Property
    ''' <summary>
    ''' Only stores the flag; the button layout was already chosen in the constructor and does not
    ''' change here.
    ''' </summary>
    Public Property ClearIsBackSpace As Boolean
        Get
            Return m_bClearIsBackSpace
        End Get
        Set(value As Boolean)
            m_bClearIsBackSpace = value
        End Set
    End Property
    ''' <summary>
    ''' Read by PopulateControlText to choose between numeric formatting and a plain copy of the
    ''' text.
    ''' </summary>
    Public Property FormatAsValue As Boolean
        Get
            Return m_bFormatAsValue
        End Get
        Set(value As Boolean)
            m_bFormatAsValue = value
        End Set
    End Property
    Public Property Password As Boolean
        Get
            Return m_bIsPassword
        End Get
        Set(value As Boolean)
            ' The keypad is updated only when the value actually changes.
            If (m_bIsPassword <> value) Then
                m_bIsPassword = value
                KeyPadControl1.Password = value
            End If
        End Set
    End Property
    Public Property Title As String
        Get
            Return (m_szTitle)
        End Get
        Set(value As String)
            ' Nothing becomes an empty string, so the Length check in OnPaint never sees a null
            ' title.
            If value Is Nothing Then
                value = String.Empty
            End If
            If m_szTitle <> value Then
                m_szTitle = value
                ' Only the title area is repainted.
                Invalidate(m_objTitleRect)
            End If
        End Set
    End Property
    Public Property PromptFontSize() As Integer
        Get
            PromptFontSize = m_iPromptFontSize
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_iPromptFontSize Then
                m_iPromptFontSize = Value
                If Not (m_PromptFont Is Nothing) Then
                    ' The old font is disposed before it is replaced. The new one uses the form's
                    ' font name and style at the new size.
                    m_PromptFont.Dispose()
                    m_PromptFont = Nothing
                End If
                m_PromptFont = cFonts.GetFont(Font.Name, m_iPromptFontSize, Font.Style)
            End If
        End Set
    End Property
    Public Property DecimalPlaces As Integer
        Get
            Return KeyPadControl1.DecimalPlaces
        End Get
        Set(value As Integer)
            KeyPadControl1.DecimalPlaces = value
        End Set
    End Property
    Public Property Value As String
        Get
            Return KeyPadControl1.Value
        End Get
        Set(value As String)
            ' "0" and "0.00" start the keypad blank, so typing does not append to a zero; other
            ' strings such as "0.0" pass through unchanged.
            If value = "0.00" Then
                KeyPadControl1.Value = ""
            ElseIf value = "0" Then
                KeyPadControl1.Value = ""
            Else
                KeyPadControl1.Value = value
            End If
        End Set
    End Property
#End Region

#Region "Override"
    ''' <summary>
    ''' The whole background is painted in OnPaint by DrawBase, so the default fill is suppressed.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        'Make sure this does nothing but stop the default background paint.
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        m_objBaseDraw.DrawBase(Me, e.Graphics, Me.ClientRectangle, 5, m_Colour1, True, m_objButtonThemeColour)
        ' The title is drawn only when the clip region touches its rectangle, the title is
        ' non-empty and a font exists.
        If e.ClipRectangle.IntersectsWith(m_objTitleRect) Then
            If m_szTitle.Length > 0 Then
                If Not (m_PromptFont Is Nothing) Then
                    e.Graphics.DrawString(m_szTitle, m_PromptFont, m_bPromptBrush, CType(m_objTitleRect, RectangleF), m_sfPrompt)
                End If
            End If
        End If
    End Sub
#End Region
    ''' <summary>
    ''' exControl may be Nothing; the display then starts empty and nothing is written back on
    ''' Enter.
    ''' </summary>
    Public Sub New(ByVal exControl As TextBox, ByVal iDp As Integer, ByVal objCol1 As System.Drawing.Color, ByVal objcol2 As System.Drawing.Color, ByVal ObjButtonCol As System.Drawing.Color, ByVal objTextColour As System.Drawing.Color, ByVal eTheme As fsButton.Themes, ByVal bDisableBeep As Boolean, ByVal szFontName As String, ByVal iFontSize As Single, ByVal eFontStype As System.Drawing.FontStyle, ByVal objButtonTextColour As System.Drawing.Color, ByVal bClearIsBackSpace As Boolean)

        MyBase.New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or
                         ControlStyles.AllPaintingInWmPaint Or
                         ControlStyles.SupportsTransparentBackColor, True)
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call.
        Me.BackColor = System.Drawing.Color.Transparent
        m_Control = exControl
        If Not m_Control Is Nothing Then
            lblDisplay.Text = m_Control.Text
        Else
            lblDisplay.Text = String.Empty
        End If

        ' Zero values are cleared here in the same way as in the Value setter.
        If lblDisplay.Text = "0" Then
            lblDisplay.Text = String.Empty
        End If

        If lblDisplay.Text = "0.00" Then
            lblDisplay.Text = String.Empty
        End If

        m_Colour1 = objCol1
        m_objButtonThemeColour = ObjButtonCol
        m_bPromptBrush.Color = objTextColour
        m_bClearIsBackSpace = bClearIsBackSpace
        ' With bClearIsBackSpace the keypad gets a backspace layout; otherwise it gets the
        ' standard layout, which also takes the text colour.
        If bClearIsBackSpace Then
            KeyPadControl1.InitStandardLayoutWithBkSpace(lblDisplay, ObjButtonCol, objButtonTextColour, bDisableBeep, eTheme, szFontName, iFontSize, eFontStype, False)
        Else
            KeyPadControl1.InitStandardLayout(lblDisplay, ObjButtonCol, objButtonTextColour, bDisableBeep, eTheme, szFontName, iFontSize, eFontStype, False, objTextColour)
        End If

        KeyPadControl1.DecimalPlaces = iDp
        m_sfPrompt.LineAlignment = StringAlignment.Center
        m_sfPrompt.Alignment = StringAlignment.Near
        m_sfPrompt.Trimming = StringTrimming.EllipsisCharacter
        ' Builds the first prompt font at the default size of 14.
        m_PromptFont = cFonts.GetFont(Font.Name, m_iPromptFontSize, Font.Style)

    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs)

        ' The text is copied to the control before closing, so the caller sees it once the OK
        ' result is returned.
        PopulateControlText()
        CloseForm(System.Windows.Forms.DialogResult.OK)
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs)

        CloseForm(System.Windows.Forms.DialogResult.Cancel)
    End Sub

    ''' <summary>
    ''' Cancel closes without writing back, so the control keeps its original text.
    ''' </summary>
    Private Sub KeyPadControl1_OnButtonCancel(sender As Object, e As Keypad.KeypadEventArgs) Handles KeyPadControl1.OnButtonCancel
        CloseForm(System.Windows.Forms.DialogResult.Cancel)
    End Sub

    ''' <summary>
    ''' Does nothing without a target control. Val reads the leading number and ignores the rest, so
    ''' "12abc" gives 12 and a non-numeric string gives 0.
    ''' </summary>
    Private Sub PopulateControlText()
        If Not m_Control Is Nothing Then
            If FormatAsValue Then
                If DecimalPlaces > 0 Then
                    Dim dValue As Double
                    dValue = 0
                    Try
                        dValue = Val(lblDisplay.Text)
                    Catch ex As Exception
                        dValue = 0
                    End Try

                    Dim szFormat As String = "0"
                    Dim szOutString As String
                    ' With DecimalPlaces 2, "0".PadLeft(2) gives "00", the pattern becomes
                    ' "{0:0.00}", and Val("3.5") is written as "3.50".
                    szOutString = String.Format("{0:0." + szFormat.PadLeft(DecimalPlaces, "0"c) + "}", dValue)

                    m_Control.Text = szOutString
                Else
                    Dim iValue As Long
                    Try
                        ' CLng rounds to the nearest whole number, with halves going to the even
                        ' one: "7.6" gives 8 and "2.5" gives 2.
                        iValue = CLng(Val(lblDisplay.Text))
                    Catch ex As Exception
                        iValue = 0
                    End Try
                    m_Control.Text = CStr(iValue)
                End If
            Else
                ' Without formatting, the label text is copied as it is, including an empty
                ' string.
                m_Control.Text = lblDisplay.Text
            End If
        End If
    End Sub
    Private Sub KeyPadControl1_OnButtonEnter(sender As Object, e As Keypad.KeypadEventArgs) Handles KeyPadControl1.OnButtonEnter

        PopulateControlText()
        CloseForm((System.Windows.Forms.DialogResult.OK))

    End Sub

    Private Sub frmPopupKeypad_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The field initializer ran before InitializeComponent sized the form, so the width is
        ' recalculated here.
        m_objTitleRect.Width = Me.Width - 10
    End Sub

    Private Sub frmPopupKeypad_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        ' Enables the form to be moved by clicking anywhere on the form
        ' instead of just the title bar. Move the mouse without releasing the
        ' button to move the form around the screen.
        SuspendLayout()
        AllowTransparency = True
        ' The grab point is kept in client coordinates for MouseMove.
        m_objStartPointMouse = e.Location
        m_bMouseDown = True
    End Sub

    Private Sub frmPopupKeypad_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        Dim iDeltaX As Integer
        Dim iDeltaY As Integer
        If m_bMouseDown Then
            ' The form moves by the pointer's offset from the grab point, which keeps the grab
            ' point under the cursor. For example, a grab at (20,15) and a move to (25,15) shift
            ' the form 5 pixels right.
            iDeltaX = e.Location.X - m_objStartPointMouse.X
            iDeltaY = e.Location.Y - m_objStartPointMouse.Y
            Left = Left + iDeltaX
            Top = Top + iDeltaY
        End If
    End Sub

    Private Sub frmPopupKeypad_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        ' Pairs with the SuspendLayout in MouseDown.
        ResumeLayout()
        AllowTransparency = False
        m_bMouseDown = False
    End Sub

    Private Sub frmPopupKeypad_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' On each size change m_objBaseDraw is reset and the title width is recalculated to match
        ' the form.
        m_objBaseDraw.Reset()
        m_objTitleRect.Width = Me.Width - 10
    End Sub

    ''' <summary>
    ''' Target control for the written-back text; Nothing disables the write-back.
    ''' </summary>
    Private m_Control As Control
    Private m_Colour1 As Color
    Private m_objButtonThemeColour As Color
    Private m_objStartPointMouse As Point
    Private m_bMouseDown As Boolean = False
    Private m_szTitle As String = String.Empty
    ''' <summary>
    ''' The title area starts 5 pixels in and 10 down, is 30 high, and its width tracks the form
    ''' width minus 10.
    ''' </summary>
    Private m_objTitleRect As New Rectangle(5, 10, Me.Width - 10, 30)
    Private m_sfPrompt As New StringFormat
    ''' <summary>
    ''' Its colour is replaced by the text colour passed to the constructor.
    ''' </summary>
    Private m_bPromptBrush As New SolidBrush(Color.White)
    Private m_iPromptFontSize As Integer = 14
    Private m_PromptFont As Font = Nothing
    Private m_bIsPassword As Boolean = False
    Private m_objBaseDraw As New cBaseDraw
    Private m_bFormatAsValue As Boolean = False
    Private m_bClearIsBackSpace As Boolean
End Class
End Namespace
