' Combines a search status bar, a rounded list view and an on-screen keyboard into one control,
' stacked top to bottom, and passes list settings and events through to the caller. DrawControls
' rebuilds the font and recomputes every child's position and size. It runs on load, on each size,
' move and invalidate event, when a font property changes, and when the keyboard is shown or
' hidden. m_bKeyboardShown decides whether the keyboard takes the bottom third of the space under
' the status bar. Clicking the status bar shows it, and the keyboard's Done key hides it. Search
' text from the list is echoed into the status bar pane.
Imports System.ComponentModel

Namespace CustomControl
Public Class SearchListView

#Region "Class Level Storage"

    ''' <summary>
    ''' Layout switch read by DrawControls. It starts False, so the first layout has no keyboard.
    ''' </summary>
    Private m_bKeyboardShown As Boolean
    Private m_szFontName As String = "Ariel"
    Private m_iFontSize As Single = 14
    ''' <summary>
    ''' Applied to the status bar and the list buttons only inside DrawControls.
    ''' </summary>
    Private m_eTheme As fsButton.Themes = fsButton.Themes.SoftGlassXP
    Private m_eFontStyle As FontStyle = FontStyle.Regular
    ''' <summary>
    ''' True from a keyboard button's OnButton until its AfterOnButton, so OnButtonEnter can tell
    ''' listeners whether Enter came from an on-screen press.
    ''' </summary>
    Private m_bOSKPress As Boolean = False
    Private m_BeepDisabled As Boolean = False

#End Region

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Sends keyboard input to the list view, so typed keys feed the list's search. The handle
        ' exists only after InitializeComponent has created the controls.
        InputKeyboard1.FocusHandle = RoundedListview1.Handle
        InputKeyboard1.FocusControl = RoundedListview1

        ' Adds a user key with the text Done, which InputKeyboard1_OnButton recognises to hide the
        ' keyboard.
        InputKeyboard1.InitKey(7, 4, "Done", OnScreenKeyboard.eKeyTypes.eUserKey1)


    End Sub

#Region "New OSK Code"

    Private Sub InputKeyboard1_AfterOnButton(ByVal sender As Object, ByVal e As CustomControl.OnScreenKeyboard.OnButtonEventArgs) Handles InputKeyboard1.AfterOnButton
        m_bOSKPress = False
    End Sub

    Private Sub InputKeyboard1_OnButton(ByVal sender As Object, ByVal e As CustomControl.OnScreenKeyboard.OnButtonEventArgs) Handles InputKeyboard1.OnButton
        m_bOSKPress = True

        ' Compared in lower case, so any casing of the key text closes the keyboard.
        If e.ButtonText.ToLower = "done" Then
            m_bKeyboardShown = False
            DrawControls()
        End If
    End Sub

    ''' <summary>
    ''' Raised only when the list has a selected item. bOskPress reports m_bOSKPress at that moment.
    ''' </summary>
    Public Event OnButtonEnter(ByVal sender As Object, ByVal bOskPress As Boolean, ByVal objSelItem As RoundedListview.RoundedListViewItem)

    ''' <summary>
    ''' With no selection nothing is raised, so listeners never get a Nothing item.
    ''' </summary>
    Private Sub InputKeyboard1_OnButtonEnter(ByVal sender As Object, ByVal e As CustomControl.OnScreenKeyboard.OnButtonEventArgs) Handles InputKeyboard1.OnButtonEnter
        Dim objSelItem As RoundedListview.RoundedListViewItem
        objSelItem = RoundedListview1.SelectedItem
        If Not objSelItem Is Nothing Then

            RaiseEvent OnButtonEnter(Me, m_bOSKPress, objSelItem)

        End If
    End Sub
#End Region

#Region "On Item Double Clicked Event Handling"
    Public Event OnItemDoubleClicked(ByVal sender As Object, ByVal e As RoundedListview.RoundedListviewEventArgs)

    ''' <summary>
    ''' Items that are Nothing are dropped. The sender becomes this control, but e is passed on
    ''' unchanged.
    ''' </summary>
    Private Sub RoundedListView1_OnItemDoubleClicked(ByVal sender As Object, ByVal e As CustomControl.RoundedListview.RoundedListviewEventArgs) Handles RoundedListview1.OnItemDoubleClicked
        If Not e.Item Is Nothing Then
            RaiseEvent OnItemDoubleClicked(Me, e)
        End If
    End Sub
#End Region

#Region "Properties Of the List Control"

#Region "Search Column Property"

    Public Property SearchCol() As Integer
        Get
            Return RoundedListview1.SearchCol
        End Get
        Set(ByVal value As Integer)
            RoundedListview1.SearchCol = value
        End Set
    End Property

    ''' <summary>
    ''' The setter pushes the value to both child controls to keep them in step. The getter returns
    ''' only the local copy, so setting it directly on ListControl is not reflected here.
    ''' </summary>
    Public Property BeepDisabled() As Boolean
        Get
            Return m_BeepDisabled
        End Get
        Set(ByVal value As Boolean)
            m_BeepDisabled = value

            RoundedListview1.BeepDisabled = m_BeepDisabled
            InputKeyboard1.BeepDisabled = m_BeepDisabled
        End Set
    End Property

    Public Property UseFilteredSearch() As Boolean
        Get
            Return RoundedListview1.UseFilteredSearch
        End Get
        Set(ByVal value As Boolean)
            RoundedListview1.UseFilteredSearch = value
        End Set
    End Property

    Public Property ClearBufferDelay() As Integer
        Get
            Return RoundedListview1.ClearBufferDelay
        End Get
        Set(ByVal value As Integer)
            RoundedListview1.ClearBufferDelay = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the list's own collection, not a copy held here.
    ''' </summary>
    Public ReadOnly Property Items() As ArrayList
        Get
            Return RoundedListview1.Items
        End Get
    End Property

    Public Function SelectedItem() As RoundedListview.RoundedListViewItem
        Return RoundedListview1.SelectedItem
    End Function

    Public Sub SafeInvalidate()
        RoundedListview1.SafeInvalidate()
    End Sub

    Public Property ItemPadding() As Integer
        Get
            Return RoundedListview1.ItemPadding
        End Get
        Set(ByVal value As Integer)
            RoundedListview1.ItemPadding = value
        End Set
    End Property

    Public Sub ClearItems()
        RoundedListview1.ClearItems()
    End Sub

    ''' <summary>
    ''' Exposes the inner list for settings this control does not wrap.
    ''' </summary>
    Public ReadOnly Property ListControl() As RoundedListview
        Get
            Return RoundedListview1
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The getter turns Nothing into an empty string. The setter lays out again only when the value
    ''' differs. VB string comparison treats Nothing and an empty string as equal, so switching
    ''' between them does not redraw.
    ''' </summary>
    Public Property FontName() As String
        Get
            If m_szFontName Is Nothing Then
                Return String.Empty
            End If
            Return m_szFontName
        End Get
        Set(ByVal value As String)
            If m_szFontName <> value Then
                m_szFontName = value
                DrawControls()
            End If
        End Set
    End Property

    Public Property FontSize() As Single
        Get
            Return m_iFontSize
        End Get
        Set(ByVal value As Single)
            If m_iFontSize <> value Then
                m_iFontSize = value
                DrawControls()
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
                DrawControls()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the font properties, this setter does not call DrawControls, so a new theme appears
    ''' at the next layout.
    ''' </summary>
    Public Property Theme() As fsButton.Themes
        Get
            Return m_eTheme
        End Get
        Set(ByVal value As fsButton.Themes)
            m_eTheme = value
        End Set
    End Property

    Public ReadOnly Property OSKPress() As Boolean
        Get
            Return m_bOSKPress
        End Get
    End Property

#End Region

#Region "Status Bar Click Event"

    ''' <summary>
    ''' Shows the keyboard and relays out at once.
    ''' </summary>
    Private Sub StatusBar1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StatusBar1.Click
        m_bKeyboardShown = True
        DrawControls()
    End Sub

#End Region

#Region "Control Drawing Functions"

    Private Sub DrawControls()
        ' Built again on each layout from the current name, size and style.
        Dim ifont As Font = cFonts.GetFont(FontName, FontSize, FontStyle)

        Dim MS As MeasureStringExtend_Struct
        Using g As Graphics = CreateGraphics()
            ' Measures one character to get the line height that sizes the status bar.
            MS = MeasureStringExtend(g, "A", ifont, 200, False)
        End Using

        Dim padding As Integer = 2, totalHeight As Integer

        ' Inner height after 2 px of padding at top and bottom.
        totalHeight = Me.Height - (padding * 2)

        StatusBar1.Font = ifont
        StatusBar1.Left = padding
        StatusBar1.Top = padding
        StatusBar1.Width = Me.Width - (padding * 2)
        ' One text line plus padding, so a larger FontSize gives a taller bar and a shorter list.
        StatusBar1.Height = MS.sLineHeight + padding
        StatusBar1.StatusTheme = Theme

        ' Search pane showing the list's current search characters with an icon, added on every
        ' layout under eCompanyTitle. RoundedListview1_SearchCharsChanged later updates the same
        ' pane.
        Dim objItem As New StatusBarControlItem(1, Me.Width - 10, RoundedListview1.SearchChars, My.Resources.search_icon_png_21, FontName, StringAlignment.Near, True, 0, "", StringAlignment.Near, FontSize)
        StatusBar1.AddItem(StatusBarControl.eStatusTypes.eCompanyTitle, objItem)

        RoundedListview1.DefaultFontName = FontName
        RoundedListview1.DefaultFontSize = FontSize
        RoundedListview1.ButtonTheme = Theme
        RoundedListview1.Top = StatusBar1.Top + StatusBar1.Height + padding
        RoundedListview1.Left = StatusBar1.Left
        RoundedListview1.Width = StatusBar1.Width

        Dim remainingHeight As Integer

        ' Example: Height 300 gives totalHeight 296. A line height of 20 gives a status bar of 22,
        ' a list Top of 2 + 22 + 2 = 26, and remainingHeight 270.
        remainingHeight = totalHeight - RoundedListview1.Top

        If m_bKeyboardShown = True Then
            ' With the keyboard shown, 270 / 3 = 90, so the list gets 180 and the keyboard 90.
            ' Assigning the Double to an Integer rounds it: with 271, the list gets 181 and the
            ' keyboard 90.
            Dim tmpHeight As Double = remainingHeight / 3
            RoundedListview1.Height = tmpHeight * 2

            ' The keyboard sits right under the list with no gap and matches its left edge and
            ' width.
            InputKeyboard1.Top = RoundedListview1.Top + RoundedListview1.Height
            InputKeyboard1.Left = RoundedListview1.Left
            InputKeyboard1.Width = RoundedListview1.Width
            InputKeyboard1.Height = tmpHeight

            InputKeyboard1.Visible = True


            InputKeyboard1.Font = ifont

        Else
            ' With the keyboard hidden, the list takes all the remaining height, 270 in the
            ' example above.
            RoundedListview1.Height = remainingHeight
            InputKeyboard1.Visible = False
        End If

    End Sub

#End Region

#Region "Control Event Handlers"

    ''' <summary>
    ''' Each of these events reruns the full layout. DrawControls depends only on the current size
    ''' and the fields, so repeated calls give the same positions.
    ''' </summary>
    Private Sub SearchListView_ClientSizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ClientSizeChanged
        DrawControls()
    End Sub

    Private Sub SearchListView_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        DrawControls()
    End Sub

    Private Sub SearchListView_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        DrawControls()
    End Sub

    Private Sub SearchListView_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        DrawControls()
    End Sub

    Private Sub SearchListView_Invalidated(ByVal sender As Object, ByVal e As System.Windows.Forms.InvalidateEventArgs) Handles Me.Invalidated
        DrawControls()
    End Sub

    Private Sub SearchListView_Move(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Move
        DrawControls()
    End Sub

    ''' <summary>
    ''' Keeps the status bar pane in step with what the user has typed into the list search.
    ''' </summary>
    Private Sub RoundedListview1_SearchCharsChanged(ByVal sender As Object, ByVal szSearchText As String) Handles RoundedListview1.SearchCharsChanged
        StatusBar1.SafeSetPaneText(StatusBarControl.eStatusTypes.eCompanyTitle, szSearchText)
    End Sub

#End Region

End Class
End Namespace
