' Builds a composite input control from a caption label, a text box and a trigger button, where
' the current mask decides what the button opens: a numeric keypad, an on-screen keyboard, time or
' date pickers, file or folder dialogs, or just an enquiry event. Popups are handed the inner text
' box together with the stored colour, font and theme settings, and when one is accepted the
' control raises OnPopUpOK with a cInputEventArgs carrying the resulting text or value. DrawStuff
' lays the three parts out again whenever the title, mask, button visibility or size changes.
' Typed keys pass through numeric, hexadecimal-only and swipe-character filters and are gathered
' into a one-second keystroke buffer. That buffer can replace the text when a quote key arrives.
' Text writes go through SafeUpdateText so they can be made from any thread.
Imports CustomControl.fsButton
Imports System.Threading, System.Security.Permissions
Imports System.Windows.Forms
Imports System.Drawing.Printing

Namespace CustomControl
Public Class InputBox
    ''' <summary>
    ''' Chooses the popup behind the trigger button and the key filtering; eNoMask hides the button,
    ''' the three date masks make the text box read-only, and only eNumeric restricts which keys can
    ''' be typed.
    ''' </summary>
    Enum MaskOptions
        eNoMask
        eNumeric
        eString
        eTime
        eDate
        eEnquiry
        eFileExplorer
        eFolderExplorer
        eDateTime
        eDateOnly
        eDateOnlyUpDownArrows
        eTimeOnlyUpDownArrows
        eNumericString
        eStringV2
    End Enum
    ''' <summary>
    ''' Backing field for PopupType; starts at eNoMask, matching the DefaultValue of "0" declared on
    ''' the property.
    ''' </summary>
    Private m_CurrentMask As MaskOptions = MaskOptions.eNoMask
    ''' <summary>
    ''' Decimal places handed to the numeric keypad; zero also makes the Text setter and KeyPress
    ''' drop the decimal point in eNumeric mode.
    ''' </summary>
    Private m_dP As Integer
    Private m_bISPassword As Boolean
    Private m_lMaxLength As Integer
    ''' <summary>
    ''' Mirrors btnTrigger.Visible and tells DrawStuff whether to reserve room for the button.
    ''' </summary>
    Private m_bWantButton As Boolean = True
    Private m_Colour1 As Color
    Private m_Colour2 As Color
    Private m_ButtonColour As Color
    Private m_objButtonTextColour As Color
    Private m_szPopUpTitle As String = ""
    Private m_PopupFontName As String
    Private m_PopupFontSize As Single
    Private m_PopupFontStyle As FontStyle
    Private m_eTheme As Themes
    Private m_eLookFeel As enumLookAndFeel
    Private m_ForeColour As Color
    ''' <summary>
    ''' Keeps the StringV2 keyboard alive between clicks so a second click closes it instead of
    ''' opening another; WithEvents lets its OnDialogClose be handled below.
    ''' </summary>
    Private WithEvents m_objStringV2 As CustomControl.frmPopupKeyboardV2

    Private m_BeepDisabled As Boolean
    Private m_bDallasFilter As Boolean
    Private m_bSwipeFilter As Boolean
    ''' <summary>
    ''' Keystrokes that arrive within this many seconds of the previous one stay in
    ''' m_szKeyboardStream; a longer gap empties it.
    ''' </summary>
    Const KEYINPUTTIMEOUT_SECONDS As Integer = 1
    ''' <summary>
    ''' Deadline for the next keystroke to extend the current buffer; it is pushed to now plus the
    ''' timeout on every key.
    ''' </summary>
    Dim m_Due As DateTime
    ''' <summary>
    ''' Accepted keystrokes of the current burst, built up in txtEdit_KeyPress.
    ''' </summary>
    Private m_szKeyboardStream As String = String.Empty
    Private m_szTitle As String
    Private m_bClearIsBackSpace As Boolean
    Private m_dtDateTime As DateTime
    ''' <summary>
    ''' Last size laid out, captured at construction so Resize only redraws on a real change of
    ''' size.
    ''' </summary>
    Private m_objSize As Size = MyBase.Size
    Private m_objItemData As Object
    Private m_bIsDateOfBirth As Boolean

    ''' <summary>
    ''' Raised by the trigger button for eEnquiry; no dialog is shown for that mask.
    ''' </summary>
    Public Event OnEnquiry(sender As Object, e As EventArgs)
    Public Event OnEnterKeyPressed(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Carries the chosen path in Folder with an empty DataString, for both the file and the folder
    ''' mask.
    ''' </summary>
    Public Event OnFolderSelected(sender As Object, e As cInputEventArgs)
    Public Event OnFocus(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Raised after a popup is accepted; only the eNumeric case reads Cancel back, restoring the
    ''' text from before the popup.
    ''' </summary>
    Public Event OnPopUpOK(sender As Object, e As cInputEventArgs)

    ''' <summary>
    ''' Only stored and passed on to the keyboard popups; this control does not act on it itself.
    ''' </summary>
    Public Enum enumLookAndFeel
        eStandard
        eVisaDialog
        eWindows10
    End Enum

    Public Property ClearIsBackSpace() As Boolean
        Get
            Return m_bClearIsBackSpace
        End Get
        Set(ByVal Value As Boolean)
            m_bClearIsBackSpace = Value
        End Set
    End Property

    Public Property LookFeel() As enumLookAndFeel
        Get
            Return m_eLookFeel
        End Get
        Set(ByVal Value As enumLookAndFeel)
            m_eLookFeel = Value
        End Set
    End Property

    ''' <summary>
    ''' Free tag for callers; the control itself never reads it.
    ''' </summary>
    <System.ComponentModel.DefaultValue(GetType(Object), "")>
    Public Property ItemData() As Object
        Get
            Return m_objItemData
        End Get
        Set(ByVal value As Object)
            m_objItemData = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the text box from any thread: off the UI thread it calls itself again through Invoke,
    ''' which waits until the UI thread has run it. Any exception from Invoke is swallowed, so in
    ''' that case the update is silently dropped.
    ''' </summary>
    Public Sub SafeUpdateText(ByVal txt As String)

        If txtEdit.InvokeRequired Then

            Dim d As New DelegateUpDateText(AddressOf SafeUpdateText)
            Try
                txtEdit.Invoke(d, New Object() {txt})
            Catch ex As Exception
            End Try
        Else
            txtEdit.Text = txt
        End If
    End Sub

    Private Delegate Sub DelegateOnPopupOKProc()
    ''' <summary>
    ''' Matches the signature of SafeUpdateText so that method can be marshalled through Invoke.
    ''' </summary>
    Private Delegate Sub DelegateUpDateText(ByVal txt As String)


    ''' <summary>
    ''' Formats a date as day/month/year or month/day/year depending on the current culture, with
    ''' zero-padded day and month and the given separator. Example: 5 March 2024 with "/" gives
    ''' 03/05/2024 under a pattern like M/d/yyyy and 05/03/2024 under dd/MM/yyyy.
    ''' </summary>
    Private Function FormatDateString(ByVal dtDate As Date, ByVal bShortYear As Boolean, ByVal szSep As String) As String

        Dim bUSFormat As Boolean = False
        ' Upper-cased so the prefix checks below match whatever letter case the culture pattern
        ' uses.
        Dim sz As String = System.Globalization.DateTimeFormatInfo.CurrentInfo.ShortDatePattern.ToUpper
        Dim szResults As String

        ' Month-first only when the pattern starts with MM/ or M/; any other pattern, such as one
        ' that begins with the year, falls back to day-first output.
        If sz.StartsWith("MM/") Then bUSFormat = True
        If sz.StartsWith("M/") Then bUSFormat = True

        If bShortYear Then
            Dim szYear As String = dtDate.Year.ToString
            ' Only a four-digit year is cut to its last two digits (Mid is 1-based, so 2024
            ' becomes 24); years of any other length are kept whole.
            If szYear.Length = 4 Then
                'trim
                szYear = Mid(szYear, 3, 2)
            End If
            If bUSFormat Then
                szResults = dtDate.Month.ToString.PadLeft(2, "0") & szSep & dtDate.Day.ToString.PadLeft(2, "0") & szSep & szYear
            Else
                szResults = dtDate.Day.ToString.PadLeft(2, "0") & szSep & dtDate.Month.ToString.PadLeft(2, "0") & szSep & szYear
            End If
        Else
            If bUSFormat Then
                ' Full years are not padded, so year 5 would print as a single digit.
                szResults = dtDate.Month.ToString.PadLeft(2, "0") & szSep & dtDate.Day.ToString.PadLeft(2, "0") & szSep & dtDate.Year.ToString
            Else
                szResults = dtDate.Day.ToString.PadLeft(2, "0") & szSep & dtDate.Month.ToString.PadLeft(2, "0") & szSep & dtDate.Year.ToString
            End If
        End If

        Return szResults

    End Function

    ''' <summary>
    ''' Stores the value and, for date and time masks, rewrites the text box to match; reading
    ''' returns the stored value, not a parse of the text.
    ''' </summary>
    <System.ComponentModel.DefaultValue(GetType(DateTime), "")>
    Public Property DateTimeValue() As DateTime
        Get
            Return m_dtDateTime
        End Get
        Set(ByVal Value As DateTime)
            m_dtDateTime = Value

            If IsDateMask Then
                ' Years of 1900 or earlier, including the default 01/01/0001, clear the text box
                ' instead of showing a date.
                If m_dtDateTime.Year > 1900 Then
                    txtEdit.Text = FormatDateString(m_dtDateTime, False, "/")
                Else
                    txtEdit.Text = String.Empty
                End If
            Else

                ' Both time masks show zero-padded 24-hour HH:mm, e.g. 9:05 pm gives 21:05; other
                ' non-date masks, eDateTime included, keep the value without touching the text.
                If Me.PopupType = MaskOptions.eTime Then
                    txtEdit.Text = Value.Hour.ToString.PadLeft(2, "0") & ":" & Value.Minute.ToString.PadLeft(2, "0")
                End If

                If Me.PopupType = MaskOptions.eTimeOnlyUpDownArrows Then
                    txtEdit.Text = Value.Hour.ToString.PadLeft(2, "0") & ":" & Value.Minute.ToString.PadLeft(2, "0")
                End If
            End If
        End Set
    End Property

    <System.ComponentModel.DefaultValue("")> _
    Public Property Title() As String
        Get
            ' Never returns Nothing, so DrawStuff can test Title.Length safely.
            If m_szTitle Is Nothing Then Return String.Empty
            Return m_szTitle
        End Get
        Set(ByVal Value As String)
            ' VB string comparison treats Nothing and empty as equal, so clearing a title that was
            ' never set does not redraw.
            If m_szTitle <> Value Then
                m_szTitle = Value
                DrawStuff()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sends focus straight to the inner text box rather than to the container.
    ''' </summary>
    Public Overloads Sub Focus()
        txtEdit.Focus()
    End Sub

    <System.ComponentModel.DefaultValue(False)> _
    Public Property DallasFilterEnabled() As Boolean
        Get
            Return m_bDallasFilter
        End Get
        Set(ByVal Value As Boolean)
            m_bDallasFilter = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(False)> _
    Public Property SwipeCardFilterEnabled() As Boolean
        Get
            Return m_bSwipeFilter
        End Get
        Set(ByVal Value As Boolean)
            m_bSwipeFilter = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(0)> _
    Public Shadows Property MaxLength() As Integer
        Get
            Return m_lMaxLength
        End Get
        Set(ByVal Value As Integer)
            ' Forwards the limit to txtEdit; the keypad and keyboards also read it each time they
            ' are opened.
            If Value <> m_lMaxLength Then
                m_lMaxLength = Value
                txtEdit.MaxLength = m_lMaxLength
            End If
        End Set
    End Property

    <System.ComponentModel.DefaultValue(False)> _
    Public Property BeepDisabled() As Boolean
        Get
            Return m_BeepDisabled
        End Get
        Set(ByVal Value As Boolean)
            m_BeepDisabled = Value
        End Set
    End Property

    ''' <summary>
    ''' The popup appearance settings from here on are only stored; btnTrigger_Click reads them when
    ''' it builds a popup.
    ''' </summary>
    <System.ComponentModel.DefaultValue(GetType(Themes), "0")> _
    Public Property PopupTheme() As Themes
        Get
            Return m_eTheme
        End Get
        Set(ByVal Value As Themes)
            m_eTheme = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue("")> _
    Public Property PopupFontName() As String
        Get
            If m_PopupFontName Is Nothing Then Return String.Empty
            Return m_PopupFontName
        End Get
        Set(ByVal Value As String)
            m_PopupFontName = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(0.0F)> _
    Public Property PopupFontSize() As Single
        Get
            Return m_PopupFontSize
        End Get
        Set(ByVal Value As Single)
            m_PopupFontSize = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(GetType(FontStyle), "0")> _
    Public Property PopupFontStyle() As FontStyle
        Get
            Return m_PopupFontStyle
        End Get
        Set(ByVal Value As FontStyle)
            m_PopupFontStyle = Value
        End Set
    End Property

    Public Property ButtonTextColour() As Color
        Get
            Return m_objButtonTextColour
        End Get
        Set(ByVal Value As Color)
            m_objButtonTextColour = Value
        End Set
    End Property

    Public Property PopUpTitle() As String
        Get
            If m_szPopUpTitle Is Nothing Then Return String.Empty
            Return m_szPopUpTitle
        End Get
        Set(ByVal Value As String)
            m_szPopUpTitle = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(GetType(Color), "")> _
    Public Property PopupButtonColour() As Color
        Get
            Return m_ButtonColour
        End Get
        Set(ByVal Value As Color)
            m_ButtonColour = Value
        End Set
    End Property
    <System.ComponentModel.DefaultValue(GetType(Color), "")> _
    Public Property PopupForeColour() As Color
        Get
            Return m_ForeColour
        End Get
        Set(ByVal Value As Color)
            m_ForeColour = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(GetType(Color), "")> _
    Public Property PopupColour1() As Color
        Get
            Return m_Colour1
        End Get
        Set(ByVal Value As Color)
            m_Colour1 = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(GetType(Color), "")> _
    Public Property PopupColour2() As Color
        Get
            Return m_Colour2
        End Get
        Set(ByVal Value As Color)
            m_Colour2 = Value
        End Set
    End Property

    ''' <summary>
    ''' Loads the OSK resource image for the trigger button; if loading throws, the button just has
    ''' no image. DrawStuff runs here and again on Load, since size and title can change in between.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()


        Dim btn As Bitmap = Nothing
        Try
            btn = cImageCache.LoadResource(My.Resources.OSK)
        Catch ex As Exception
        End Try

        btnTrigger.BackgroundImage = btn
        btnTrigger.BackgroundImageLayout = ImageLayout.Center

        DrawStuff()

    End Sub

    <System.ComponentModel.DefaultValue(True)> _
    Public Property WantButton() As Boolean
        Get
            Return m_bWantButton
        End Get
        Set(ByVal Value As Boolean)
            ' Only a real change toggles the button and re-runs the layout, so the text box takes
            ' over the button's width when it is hidden.
            If Value <> m_bWantButton Then
                m_bWantButton = Value
                btnTrigger.Visible = Value
                DrawStuff()
            End If
        End Set
    End Property

    ''' <summary>
    ''' eDateTime is not included, so that mask stays editable and DateTimeValue does not rewrite
    ''' its text.
    ''' </summary>
    Public ReadOnly Property IsDateMask() As Boolean
        Get
            Return Me.PopupType = MaskOptions.eDateOnly OrElse Me.PopupType = MaskOptions.eDateOnlyUpDownArrows OrElse Me.PopupType = MaskOptions.eDate
        End Get
    End Property

    <System.ComponentModel.DefaultValue(False)> _
    Public Property ISReadonly() As Boolean
        Get
            Return txtEdit.ReadOnly
        End Get
        Set(ByVal Value As Boolean)
            txtEdit.ReadOnly = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(False)> _
    Public Property ISPassword() As Boolean
        Get
            Return m_bISPassword
        End Get
        Set(ByVal Value As Boolean)
            m_bISPassword = Value
            ' An asterisk masks every character; vbNullChar turns masking off again.
            If m_bISPassword Then
                txtEdit.PasswordChar = "*"
            Else
                txtEdit.PasswordChar = vbNullChar
            End If
        End Set
    End Property

    <System.ComponentModel.DefaultValue(GetType(MaskOptions), "0")> _
    Public Property PopupType() As MaskOptions
        Get
            Return m_CurrentMask
        End Get
        Set(ByVal Value As MaskOptions)
            ' Acts only on a change, so a control that stays at the initial eNoMask keeps its
            ' button visible because m_bWantButton starts True.
            If m_CurrentMask <> Value Then
                m_CurrentMask = Value

                If m_CurrentMask = MaskOptions.eNoMask Then
                    WantButton = False
                Else
                    WantButton = True
                End If

                ' Overrides any earlier ISReadonly setting, so set ISReadonly after PopupType when
                ' both are needed.
                If IsDateMask Then
                    txtEdit.ReadOnly = True 'date only written by the date time picker (on popup) 
                Else
                    txtEdit.ReadOnly = False
                End If

                DrawStuff()
            End If
        End Set
    End Property

    <System.ComponentModel.DefaultValue(0)> _
    Public Property DecimalPlaces() As Integer
        Get
            Return m_dP
        End Get
        Set(ByVal Value As Integer)
            m_dP = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(False)> _
    Public Property MultiLine() As Boolean
        Get
            Return txtEdit.Multiline
        End Get
        Set(ByVal Value As Boolean)
            txtEdit.Multiline = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(False)> _
    Public Property IsDateOfBirth() As Boolean
        Get
            Return m_bIsDateOfBirth
        End Get
        Set(ByVal Value As Boolean)
            m_bIsDateOfBirth = Value
        End Set
    End Property

    ''' <summary>
    ''' Opens the popup for the current mask; each handled case leaves with Exit Sub, and eNoMask
    ''' matches no case and does nothing.
    ''' </summary>
    Private Sub btnTrigger_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTrigger.Click

        ' Snapshot of the text before the popup, used only by eNumeric to undo the change when a
        ' handler sets Cancel.
        Dim szTempText As String = txtEdit.Text

        Select Case PopupType
            Case MaskOptions.eNumeric

                ' The keypad is given txtEdit itself together with the stored colours, theme, font
                ' and beep settings.
                Using keypad As New frmPopupKeypad(txtEdit, m_dP, m_Colour1, m_Colour2, _
                 PopupButtonColour, PopupForeColour, m_eTheme, m_BeepDisabled, _
                 PopupFontName, PopupFontSize, PopupFontStyle, ButtonTextColour, ClearIsBackSpace)
                    ' FormatAsValue is True here and False for eNumericString; that, the popup
                    ' title and the cancel handling are what separate the two numeric masks.
                    keypad.FormatAsValue = True
                    keypad.MaxLength = Me.MaxLength
                    keypad.Password = False
                    keypad.Title = PopUpTitle
                    keypad.ShowDialog()

                    If keypad.DialogResult = DialogResult.OK Then

                        ' The args object is kept in a variable so Cancel can be read back after
                        ' every handler has run.
                        Dim ev As New cInputEventArgs(txtEdit.Text, String.Empty)
                        RaiseEvent OnPopUpOK(Me, ev)
                        If ev.Cancel Then
                            txtEdit.Text = szTempText
                        End If
                    End If
                End Using
                Exit Sub
            Case MaskOptions.eNumericString
                Using keypad As New frmPopupKeypad(txtEdit, m_dP, m_Colour1, m_Colour2, _
                 PopupButtonColour, PopupForeColour, m_eTheme, m_BeepDisabled, _
                 PopupFontName, PopupFontSize, PopupFontStyle, ButtonTextColour, ClearIsBackSpace)
                    keypad.ClearIsBackSpace = m_bClearIsBackSpace
                    keypad.FormatAsValue = False
                    keypad.MaxLength = Me.MaxLength
                    keypad.Password = False

                    keypad.ShowDialog()
                    If keypad.DialogResult = DialogResult.OK Then
                        RaiseEvent OnPopUpOK(Me, New cInputEventArgs(txtEdit.Text, String.Empty))
                    End If
                End Using
                Exit Sub


            Case MaskOptions.eStringV2

                ' A click while the keyboard already exists closes it; its OnDialogClose handler
                ' then raises OnPopUpOK and releases it.
                If m_objStringV2 IsNot Nothing Then
                    m_objStringV2.CloseIt()
                Else
                    ' This keyboard receives the InputBox itself rather than txtEdit, and
                    ' HostingForm is set before ShowDialog.
                    m_objStringV2 = New CustomControl.frmPopupKeyboardV2(Me, m_Colour1, m_Colour2, _
                      PopupButtonColour, PopupForeColour, m_eTheme, m_BeepDisabled, _
                      MaxLength, False, String.Empty, ButtonTextColour, m_eLookFeel)
                    m_objStringV2.HostingForm = ParentForm
                    m_objStringV2.ShowDialog()

                End If
                Exit Sub

            Case MaskOptions.eString

                Using keypad As New frmPopupKeyboard(txtEdit, m_Colour1, m_Colour2, _
                  PopupButtonColour, PopupForeColour, m_eTheme, m_BeepDisabled, _
                  MaxLength, False, String.Empty, ButtonTextColour, m_eLookFeel)
                    keypad.ShowDialog()

                    If keypad.DialogResult = DialogResult.OK Then
                        RaiseEvent OnPopUpOK(Me, New cInputEventArgs(txtEdit.Text, String.Empty))
                    End If
                End Using
                Exit Sub

            Case MaskOptions.eTime
                ' Passes a height below the mouse, the parent's left edge and the parent itself,
                ' so the control must sit inside a parent or MyBase.Parent throws. Unlike
                ' eTimeOnlyUpDownArrows, accepting does not update DateTimeValue; the event
                ' reports txtEdit.Text.
                Using thistimepicker As New frmPopupTime(MousePosition.Y + MyBase.Height, MyBase.Parent.Left, Me.txtEdit, _
                 m_Colour1, m_Colour2, MyBase.Parent, m_BeepDisabled, m_dtDateTime, m_ButtonColour)
                    thistimepicker.StartPosition = FormStartPosition.CenterParent

                    thistimepicker.ShowDialog()
                    If thistimepicker.DialogResult = DialogResult.OK Then
                        RaiseEvent OnPopUpOK(Me, New cInputEventArgs(txtEdit.Text, String.Empty))
                    End If
                End Using
                Exit Sub

            Case MaskOptions.eDate
                Dim thisdateform As frmPopupDate = Nothing

                Try
                    ' On OK the picker's value is copied into DateTimeValue, which reformats the
                    ' text, and the event carries that value converted to text by implicit
                    ' conversion. The form is disposed in Finally because it is not in a Using
                    ' block.
                    thisdateform = New frmPopupDate(MousePosition.Y + MyBase.Height, MyBase.Parent.Left, Me.txtEdit,
                     0, m_Colour1, m_Colour2, MyBase.Parent, m_BeepDisabled, m_dtDateTime, m_ButtonColour)
                    thisdateform.ShowDialog()

                    If thisdateform.DialogResult = DialogResult.OK Then

                        DateTimeValue = thisdateform.DateTimeValue

                        If thisdateform.DialogResult = DialogResult.OK Then
                            RaiseEvent OnPopUpOK(Me, New cInputEventArgs(thisdateform.DateTimeValue, String.Empty))
                        End If
                    End If
                Finally
                    If thisdateform IsNot Nothing Then thisdateform.Dispose()
                    thisdateform = Nothing
                End Try
                Exit Sub


            Case MaskOptions.eDateOnly
                Dim thisdateform As frmPopupDate = Nothing

                Try
                    ' Same flow as eDate; both masks count as date masks, so the text box is
                    ' read-only and shows dd/MM/yyyy or MM/dd/yyyy.
                    thisdateform = New frmPopupDate(MousePosition.Y + MyBase.Height, MyBase.Parent.Left, Me.txtEdit,
                     0, m_Colour1, m_Colour2, MyBase.Parent, m_BeepDisabled, m_dtDateTime, m_ButtonColour)
                    thisdateform.ShowDialog()

                    If thisdateform.DialogResult = DialogResult.OK Then

                        DateTimeValue = thisdateform.DateTimeValue

                        If thisdateform.DialogResult = DialogResult.OK Then
                            RaiseEvent OnPopUpOK(Me, New cInputEventArgs(thisdateform.DateTimeValue, String.Empty))
                        End If
                    End If
                Finally
                    If thisdateform IsNot Nothing Then thisdateform.Dispose()
                    thisdateform = Nothing
                End Try
                Exit Sub

            Case MaskOptions.eDateOnlyUpDownArrows
                Dim thisdateform As frmPopupDateTime = Nothing

                Try
                    ' Uses the up-down style picker in date-only format and passes IsDateOfBirth
                    ' through to it.
                    thisdateform = New frmPopupDateTime(MousePosition.Y + MyBase.Height, MyBase.Parent.Left, Me.txtEdit,
                     0, m_Colour1, m_Colour2, MyBase.Parent, m_BeepDisabled, m_dtDateTime, frmPopupDateTime.eDisplayFormat.eDateOnly,
                     IsDateOfBirth, m_ButtonColour)
                    thisdateform.ShowDialog()

                    If thisdateform.DialogResult = DialogResult.OK Then

                        DateTimeValue = thisdateform.DateTimeValue

                        If thisdateform.DialogResult = DialogResult.OK Then
                            RaiseEvent OnPopUpOK(Me, New cInputEventArgs(thisdateform.DateTimeValue, String.Empty))
                        End If
                    End If
                Finally
                    If thisdateform IsNot Nothing Then
                        thisdateform.Dispose()
                        thisdateform = Nothing
                    End If
                End Try
                Exit Sub


            Case MaskOptions.eTimeOnlyUpDownArrows
                Dim dlg As frmPopupTime = Nothing

                Try
                    ' DateTimeValue is set before the event, so the text already shows HH:mm when
                    ' OnPopUpOK reads txtEdit.Text.
                    dlg = New frmPopupTime(MousePosition.Y + MyBase.Height, MyBase.Parent.Left, Me.txtEdit,
                     m_Colour1, m_Colour2, MyBase.Parent, m_BeepDisabled, m_dtDateTime, m_ButtonColour)
                    dlg.StartPosition = FormStartPosition.CenterParent

                    dlg.ShowDialog()
                    If dlg.DialogResult = DialogResult.OK Then
                        DateTimeValue = dlg.DateTimeValue
                        RaiseEvent OnPopUpOK(Me, New cInputEventArgs(txtEdit.Text, String.Empty))
                    End If
                Finally
                    If dlg IsNot Nothing Then
                        dlg.Dispose()
                        dlg = Nothing
                    End If
                End Try
                Exit Sub

            Case MaskOptions.eDateTime
                Dim thisdateform As frmPopupDateTime = Nothing

                Try
                    ' Date and time format; since eDateTime is not a date mask, the DateTimeValue
                    ' setter leaves the text unchanged.
                    thisdateform = New frmPopupDateTime(MousePosition.Y + MyBase.Height, MyBase.Parent.Left, Me.txtEdit,
                     0, m_Colour1, m_Colour2, MyBase.Parent, m_BeepDisabled, m_dtDateTime, frmPopupDateTime.eDisplayFormat.eDateTme,
                     IsDateOfBirth, m_ButtonColour)
                    thisdateform.ShowDialog()

                    If thisdateform.DialogResult = DialogResult.OK Then

                        DateTimeValue = thisdateform.DateTimeValue

                        If thisdateform.DialogResult = DialogResult.OK Then
                            RaiseEvent OnPopUpOK(Me, New cInputEventArgs(thisdateform.DateTimeValue, String.Empty))
                        End If
                    End If
                Finally
                    If thisdateform IsNot Nothing Then thisdateform.Dispose()
                    thisdateform = Nothing
                End Try
                Exit Sub

            Case MaskOptions.eFileExplorer

                Dim fileExplorer As New OpenFileDialog()
                Dim sz As String = ""

                Try
                    Dim sTypeFilter As String
                    ' Restricts browsing to .exe, .com and .bat files; RestoreDirectory puts the
                    ' working directory back after the dialog closes.
                    sTypeFilter = "Program files (*.exe; *.com; *.bat)|*.exe; *.com; *.bat"

                    sz += sTypeFilter

                    fileExplorer.Filter = sz
                    fileExplorer.FilterIndex = 1
                    fileExplorer.RestoreDirectory = True

                    If fileExplorer.ShowDialog() = DialogResult.OK Then
                        ' An empty file name changes nothing and raises no event.
                        If fileExplorer.FileName.Length > 0 Then
                            SafeUpdateText(fileExplorer.FileName)
                            RaiseEvent OnFolderSelected(Me, New cInputEventArgs(String.Empty, fileExplorer.FileName))
                        End If
                    End If

                Finally
                    If fileExplorer IsNot Nothing Then
                        fileExplorer.Dispose()
                        fileExplorer = Nothing
                    End If
                End Try
                Exit Sub

            Case MaskOptions.eFolderExplorer

                Dim folderExplorer As FolderBrowserDialog = Nothing

                Try
                    folderExplorer = New FolderBrowserDialog()

                    folderExplorer.ShowNewFolderButton = False
                    folderExplorer.Description = "Select A Folder"

                    ' Starts the browser at the path already in the text box; if that assignment
                    ' throws, the error is ignored and the dialog still opens.
                    Try
                        folderExplorer.SelectedPath = txtEdit.Text
                    Catch ex As Exception
                    End Try

                    If folderExplorer.ShowDialog() = DialogResult.OK Then
                        SafeUpdateText(folderExplorer.SelectedPath)
                        RaiseEvent OnFolderSelected(Me, New cInputEventArgs(String.Empty, folderExplorer.SelectedPath))
                    End If

                Finally
                    If folderExplorer IsNot Nothing Then
                        folderExplorer.Dispose()
                        folderExplorer = Nothing
                    End If
                End Try
                Exit Sub

            Case MaskOptions.eEnquiry
                ' Leaves the lookup to the caller's handler, which can write the result back
                ' through Text.
                RaiseEvent OnEnquiry(Me, System.EventArgs.Empty)

        End Select


    End Sub

    ''' <summary>
    ''' Parses Text with VB conversion rules in the current culture; empty, non-numeric or
    ''' out-of-range text gives 0. CLng rounds to the nearest even number, so "2.5" gives 2 and
    ''' "3.5" gives 4.
    ''' </summary>
    Public ReadOnly Property LongValue() As Long
        Get
            Dim lValue As Long = 0
            Try
                If Text.Length > 0 Then
                    lValue = CLng(Text)
                End If
            Catch ex As Exception
                lValue = 0
            End Try
            Return lValue
        End Get
    End Property

    ''' <summary>
    ''' Same rules as LongValue but limited to Integer, so a value above 2147483647 gives 0.
    ''' </summary>
    Public ReadOnly Property IntValue() As Integer
        Get
            Dim nValue As Integer
            nValue = 0
            Try
                If Text.Length > 0 Then
                    nValue = CInt(Text)
                End If
            Catch ex As Exception
                nValue = 0
            End Try
            Return nValue
        End Get
    End Property

    ''' <summary>
    ''' Same rules with CDbl, so fractions survive; unparsable or empty text gives 0.
    ''' </summary>
    Public ReadOnly Property DoubleValue() As Double
        Get
            Dim dValue As Double
            dValue = 0
            Try
                If Text.Length > 0 Then
                    dValue = CDbl(Text)
                End If
            Catch ex As Exception
                dValue = 0
            End Try
            Return dValue
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the inner text box; a Nothing value is ignored rather than clearing the
    ''' text.
    ''' </summary>
    Public Overrides Property Text() As String
        Get
            Return txtEdit.Text
        End Get
        Set(ByVal Value As String)

            If Value IsNot Nothing Then

                ' With zero decimal places in eNumeric mode everything from the first point on is
                ' dropped, e.g. "12.75" becomes "12"; no rounding is done.
                If m_dP = 0 And PopupType = MaskOptions.eNumeric Then
                    'truncate the decimal symbal AND THE VALUE AFTER THE DECIMAL SYMBAL
                    Dim nIndexOfDecimal As Integer = Value.IndexOf(".")
                    If nIndexOfDecimal > -1 Then
                        Value = Value.Substring(0, nIndexOfDecimal)
                    End If
                End If

                ' Guards against the text box not existing yet when Text is set.
                If txtEdit IsNot Nothing Then
                    SafeUpdateText(Value)
                End If
            End If
        End Set
    End Property

    Private Sub txtEdit_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtEdit.GotFocus

        RaiseEvent OnFocus(Me, e)
    End Sub

    ''' <summary>
    ''' Applies the key filters in order (numeric, decimal point, Dallas, swipe), marking rejected
    ''' keys as handled so they never reach the text box, and records accepted keys in the timed
    ''' buffer.
    ''' </summary>
    Private Sub txtEdit_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtEdit.KeyPress

        ' Enter is reported before any filter runs, so the event fires even in eNumeric mode,
        ' where the key is then suppressed.
        If e.KeyChar = Chr(13) Then
            RaiseEvent OnEnterKeyPressed(Me, System.EventArgs.Empty)
        End If
        Dim bOK As Boolean
        Dim nASCI As Integer


        If PopupType = MaskOptions.eNumeric Then
            nASCI = Asc(e.KeyChar)
            Select Case e.KeyChar
                ' Minus, point and digits pass and every other key except backspace (8) is
                ' suppressed; position is not checked, so "1-2.3." can be typed.
                Case "-", ".", "0" To "9"
                Case Else
                    If nASCI <> 8 Then 'ignore numerics and back space for numeric only strings
                        e.Handled = True
                    End If
            End Select
        End If

        If m_dP = 0 And PopupType = MaskOptions.eNumeric Then
            If e.KeyChar = "." Then
                'ignore the decimal point for integers
                e.Handled = True
            End If
        End If

        ' Example: keys at 0.0 s and 0.6 s share one buffer, while a key at 1.8 s empties it first
        ' and starts a new one.
        If DateTime.Now >= m_Due Then
            m_szKeyboardStream = String.Empty
        End If
        m_Due = Now.AddSeconds(KEYINPUTTIMEOUT_SECONDS)

        bOK = True

        'do the filtering 1 first if the DallasFilterEnabled
        If DallasFilterEnabled Then
            ' Only hexadecimal digits in either case and backspace pass this filter; every other
            ' key is suppressed.
            bOK = False

            Dim szChar As String = e.KeyChar
            nASCI = Asc(e.KeyChar)

            szChar = szChar.ToUpper

            Select Case szChar
                Case "0"
                    bOK = True
                Case "1"
                    bOK = True
                Case "2"
                    bOK = True
                Case "3"
                    bOK = True
                Case "4"
                    bOK = True
                Case "5"
                    bOK = True
                Case "6"
                    bOK = True
                Case "7"
                    bOK = True
                Case "8"
                    bOK = True
                Case "9"
                    bOK = True
                Case "A"
                    bOK = True
                Case "B"
                    bOK = True
                Case "C"
                    bOK = True
                Case "D"
                    bOK = True
                Case "E"
                    bOK = True
                Case "F"
                    bOK = True
            End Select

            If nASCI = 8 Then
                'allow backspace
                bOK = True
            End If

            If Not bOK Then
                'burn proc time
                Thread.Sleep(0) 'do nowt
            End If

            ' Combined with OrElse so a key already suppressed by the numeric rules stays
            ' suppressed.
            e.Handled = e.Handled OrElse Not bOK 'if not ok then handle it so it isnt shown on screen. 
        End If

        'all tests below are seperate
        If SwipeCardFilterEnabled Then
            ' Starts from bOK as left by the Dallas filter, so with both filters enabled a key has
            ' to pass both.
            Select Case e.KeyChar
                Case "%" 'negate invalid chars
                    bOK = False
                Case ";"
                    bOK = False
                Case "+"
                    bOK = False
                Case "?"
                    bOK = False
                Case vbLf
                    bOK = False
                Case vbCr
                    bOK = False
            End Select
            e.Handled = e.Handled OrElse Not bOK
        End If

        'it we get to this point ok
        If bOK Then
            m_szKeyboardStream = m_szKeyboardStream & e.KeyChar
        End If

        ' The quote key itself fails the hex filter and is suppressed; if more than two keys are
        ' buffered the text is replaced by them, e.g. typing 0A1F then ' within the timeout leaves
        ' exactly "0A1F".
        If DallasFilterEnabled Then 'SPECIAL CASE FOR ENTER FOR DALLAS!!!!
            If e.KeyChar = "'" Or e.KeyChar = "`" Then
                If m_szKeyboardStream.Length > 2 Then
                    'if its a triage barcode re-create the txtedit.text property...
                    SafeUpdateText(m_szKeyboardStream)
                End If
            End If
        End If

    End Sub

    Public Property LabelFontColour() As System.Drawing.Color
        Get
            Return Label1.ForeColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            Label1.ForeColor = Value
        End Set
    End Property

    ''' <summary>
    ''' Lays out label, text box and button across the control's width. Example: width 300, a title
    ''' measuring 80 and a text box 24 high give a 48-wide button, a text box 300 - 80 - 48 = 172
    ''' wide at x 80, and the button at x 252.
    ''' </summary>
    Private Sub DrawStuff()

        Dim W As Integer = 0
        Dim H As Integer = 0
        Dim nButtonFactor As Integer
        If Title.Length > 0 Then
            Dim thissize As New SizeF
            Dim g As Graphics = CreateGraphics()

            ' The extra "XX" adds about two characters of gap between the caption and the text
            ' box.
            thissize = g.MeasureString(Title & "XX", Label1.Font)
            g.Dispose()

            W = thissize.Width
            H = thissize.Height
        End If

        Label1.Text = Title
        Label1.Left = 0
        Label1.Height = H
        Label1.Width = W
        ' Centres the label vertically; with no title its height is 0, so it sits at mid-height
        ' with no size.
        Label1.Top = (Me.Height / 2) - (Label1.Height / 2)

        If Title.Length > 0 Then
            txtEdit.Left = Label1.Left + W
        Else
            'no title
            txtEdit.Left = 0
            Label1.Width = 0
        End If

        txtEdit.Top = 0

        nButtonFactor = 1 'if the button width is the same as the height then useCLik = 1
        nButtonFactor = 2

        ' Keeps the text box at least as tall as the control, and that height in turn sets the
        ' button's height and width.
        txtEdit.MinimumSize = New System.Drawing.Size(0, MyBase.Height)

        If WantButton Then
            btnTrigger.Top = 0
            ' The button is twice as wide as it is tall.
            btnTrigger.Width = txtEdit.Height * nButtonFactor
            btnTrigger.Height = txtEdit.Height
            txtEdit.Width = MyBase.Width - W - btnTrigger.Width
            btnTrigger.Left = txtEdit.Left + txtEdit.Width
        Else
            txtEdit.Width = MyBase.Width - W
        End If
    End Sub


    Public ReadOnly Property TextControl() As System.Windows.Forms.TextBox
        Get
            Return txtEdit
        End Get
    End Property

    ''' <summary>
    ''' Lays out again once the control is loaded, after designer properties such as size and title
    ''' have been applied.
    ''' </summary>
    Private Sub InputBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        DrawStuff()
    End Sub

    Private Sub InputBox_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        ' Skips the layout when Resize fires without a real change of size.
        If m_objSize <> MyBase.Size Then
            DrawStuff()
            m_objSize = MyBase.Size
        End If
    End Sub

    ''' <summary>
    ''' Runs whenever the StringV2 keyboard closes, raising OnPopUpOK without checking a result,
    ''' then disposes the form and clears the field so the next click builds a fresh keyboard.
    ''' </summary>
    Private Sub m_objStringV2_OnDialogClose(ByVal sender As Object) Handles m_objStringV2.OnDialogClose
        RaiseEvent OnPopUpOK(Me, New cInputEventArgs(txtEdit.Text, String.Empty))

        m_objStringV2.Dispose()
        m_objStringV2 = Nothing
    End Sub
    ''' <summary>
    ''' Event data for OnPopUpOK and OnFolderSelected: DataString holds popup text or a date, Folder
    ''' holds a chosen path, and Cancel lets an OnPopUpOK handler reject an eNumeric keypad entry.
    ''' </summary>
    Public Class cInputEventArgs
        Inherits System.EventArgs

        Private m_szFolder As String
        Private m_szData As String
        Private m_bCancel As Boolean

        Public Property Cancel() As Boolean
            Get
                Return m_bCancel
            End Get
            Set(ByVal Value As Boolean)
                m_bCancel = Value
            End Set
        End Property

        Public Property DataString() As String
            Get
                ' Returns empty instead of Nothing, so handlers can use the string directly.
                If m_szData Is Nothing Then Return String.Empty
                Return m_szData
            End Get
            Set(ByVal Value As String)
                m_szData = Value
            End Set
        End Property

        Public Property Folder() As String
            Get
                If m_szFolder Is Nothing Then Return String.Empty
                Return m_szFolder
            End Get
            Set(ByVal Value As String)
                m_szFolder = Value
            End Set
        End Property

        ''' <summary>
        ''' The date popups pass a DateTime for szData, which VB converts to text before it is
        ''' stored.
        ''' </summary>
        Public Sub New(ByVal szData As String, ByVal szFolder As String)
            MyBase.New()
            Me.DataString = szData
            Me.Folder = szFolder
        End Sub


    End Class

End Class

End Namespace
