' Lays out a single row of toggle buttons across the control, paints them and lets a mouse click
' select one at a time. Items live in an ArrayList; AddButton and the default Button property add
' items, and CalcButtons splits the client width evenly by the column count to give each item its
' rectangle. OnPaint draws each item through DrawKey, choosing the on or off colour from the
' item's selected flag. OnMouseDown hit-tests those rectangles, clears every selection, marks the
' hit item, plays a click and raises OnButtonSelect. The styling properties only store values and
' take effect on the next paint.
Namespace CustomControl
Public Class ButtonToggleControl
    Inherits System.Windows.Forms.Control

    ''' <summary>
    ''' Items in insertion order; the item at zero-based position i is reached as Button(i + 1).
    ''' </summary>
    Private m_arrButtons As New ArrayList
    ''' <summary>
    ''' Number of equal-width slots the client width is divided into, not the number of items.
    ''' </summary>
    Private m_iCols As Integer = 1

    ' how to style buttons
    Private m_eTheme As fsButton.Themes

    ' string font details
    Dim m_szFontName As String = cFonts.DefaultFontName()
    Dim m_eFontStyle As FontStyle = FontStyle.Regular
    Dim m_iFontSize As Single = 10
    Dim m_objOffColour As Color = Color.Red
    Dim m_objOnColour As Color = Color.Green

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()
        If container IsNot Nothing Then
            container.Add(Me)
        End If
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        MyBase.New()
        ' Double buffering with all painting in WM_PAINT avoids flicker when the buttons are
        ' redrawn after a click or resize.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.SupportsTransparentBackColor, True)
        InitializeComponent()
    End Sub

    Public Sub ClearButtons()
        ' Empties the list without calling Invalidate, so the old buttons stay on screen until
        ' something else triggers a repaint.
        m_arrButtons.Clear()
    End Sub

    Public Property OffColour As System.Drawing.Color
        Get
            Return m_objOffColour
        End Get
        Set(value As System.Drawing.Color)
            m_objOffColour = value
        End Set
    End Property

    Public Property OnColour As System.Drawing.Color
        Get
            Return m_objOnColour
        End Get
        Set(value As System.Drawing.Color)
            m_objOnColour = value
        End Set
    End Property

    Public Property FontName As String
        Get
            Return m_szFontName
        End Get
        Set(value As String)

            m_szFontName = value

        End Set
    End Property

    Public Property FontStyle As FontStyle
        Get
            Return m_eFontStyle
        End Get
        Set(value As FontStyle)

            m_eFontStyle = value

        End Set
    End Property

    Public Property FontSize As Single
        Get
            Return m_iFontSize
        End Get
        Set(value As Single)

            m_iFontSize = value

        End Set
    End Property

    Public Property Theme As fsButton.Themes
        Get
            Return m_eTheme
        End Get
        Set(value As fsButton.Themes)
            m_eTheme = value
        End Set
    End Property
    Public Property Cols As Integer
        Get
            Return m_iCols
        End Get
        Set(value As Integer)
            ' Recomputes rectangles only on a real change and does not repaint; a value of 0
            ' leaves the rectangles as they were, because CalcButtons skips every item when the
            ' column count is zero.
            If m_iCols <> value Then
                m_iCols = value
                ' rebuild positions
                CalcButtons()
            End If
        End Set
    End Property
    ' items (property)
    Public Property SelectedItem As cButtonToggleItem
        Get
            ' Returns the first item whose flag is set, or Nothing when the list is empty or
            ' nothing is selected.
            For Each objItem As cButtonToggleItem In m_arrButtons
                If objItem.m_bSelected Then
                    Return objItem
                End If
            Next
            Return Nothing
        End Get
        Set(value As cButtonToggleItem)
            ' Matches by reference, so value must be an instance already in the list; any other
            ' value, including Nothing, leaves the current selection and display untouched.
            For Each objItem As cButtonToggleItem In m_arrButtons
                If objItem Is value Then
                    unSelectAll()
                    objItem.m_bSelected = True
                    Invalidate()
                    Exit Property
                End If
            Next
        End Set
    End Property
    ' add
    Public Function AddButton(objButton As cButtonToggleItem) As Integer
        Dim iIndex As Integer
        ' add button item
        iIndex = m_arrButtons.Add(objButton)
        ' The column count only grows here: with Cols at 1, adding a fourth item sets it to 4, so
        ' each button becomes a quarter of the width.
        If m_iCols < m_arrButtons.Count Then m_iCols = m_arrButtons.Count
        CalcButtons()
        Return iIndex
    End Function
    ''' <summary>
    ''' One-based index; an index above the item count reads as Nothing.
    ''' </summary>
    Default Public Property Button(ByVal iButton As Integer) As cButtonToggleItem
        Get
            ' return item
            If (m_arrButtons.Count >= iButton) Then
                Return CType(m_arrButtons.Item(iButton - 1), cButtonToggleItem)
            Else
                ' no item
                Return Nothing
            End If
        End Get
        Set(value As cButtonToggleItem)
            ' replace or add?
            ' set
            If (m_arrButtons.Count >= iButton) Then
                ' replace
                m_arrButtons.Item(iButton - 1) = value
            Else
                ' add
                m_arrButtons.Add(value)
            End If
            ' Unlike AddButton, the add path appends at the end whatever index was given and does
            ' not raise the column count, so Button(10) = x with two items makes x the third item.
            CalcButtons()
            Invalidate()
        End Set
    End Property
    Private Sub CalcButtons()
        ' calc positions
        Dim iX As Integer = 0
        For Each objButton As cButtonToggleItem In m_arrButtons
            If m_iCols > 0 Then
                ' Example: client width 300 with 4 columns gives widths of 75 at X = 0, 75, 150
                ' and 225. With width 100 and 3 columns each width is 33, leaving one pixel
                ' unused. Y is never set, and items beyond the column count are placed past the
                ' right edge.
                objButton.m_objRect.Width = CInt(ClientRectangle.Width / m_iCols)
                objButton.m_objRect.Height = ClientRectangle.Height
                objButton.m_objRect.X = iX
                iX = iX + objButton.m_objRect.Width
            End If
        Next
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

        Dim objFont As System.Drawing.Font


        MyBase.OnPaint(e)

        If m_arrButtons.Count > 0 Then

            ' A new font is built on each paint and disposed after the loop, so DrawKey must not
            ' keep it.
            objFont = cFonts.GetFont(m_szFontName, m_iFontSize, m_eFontStyle)
            ' draw buttons
            For Each objButton As cButtonToggleItem In m_arrButtons
                DrawKey(objFont, objButton.m_objRect, objButton, e.Graphics)
            Next
            ' dispose font
            objFont.Dispose()
            objFont = Nothing

        End If

    End Sub
    Public Sub unSelectAll()

        ' deselect all buttons

        If m_arrButtons.Count > 0 Then
            For Each objButton As cButtonToggleItem In m_arrButtons
                objButton.m_bSelected = False
            Next
        End If

    End Sub
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)

        MyBase.OnMouseDown(e)

        ' get button clicked
        Dim fFound As Boolean = False

        If m_arrButtons.Count > 0 Then
            For Each objButton As cButtonToggleItem In m_arrButtons
                ' Left and top edges are inclusive and right and bottom edges exclusive, so each
                ' pixel belongs to exactly one button.
                If e.X >= objButton.m_objRect.X And e.X < objButton.m_objRect.X + objButton.m_objRect.Width And e.Y >= objButton.m_objRect.Y And e.Y < objButton.m_objRect.Y + objButton.m_objRect.Height Then
                    ' got button
                    unSelectAll()

                    ' The click sound plays before the selection changes and before the event is
                    ' raised.
                    Sounds.DoClick()

                    ' select
                    objButton.m_bSelected = True
                    fFound = True
                    ' fire event
                    RaiseEvent OnButtonSelect(Me, New ButtonToggleEventArgs(objButton))
                    Exit For
                End If
            Next
        End If
        ' redraw if needed
        If fFound Then

            ' Only repaints when a button was hit; clicks in empty space change nothing.
            Invalidate()

        End If

    End Sub
    Public Class cButtonToggleItem
        Public m_iButton As Integer
        Public m_szDescription As String
        Public m_bSelected As Boolean
        Public m_eImagePos As Global.CustomControl.Theme.ImagePosition
        Public m_objImage As System.Drawing.Image
        ''' <summary>
        ''' Set by CalcButtons; also used by OnMouseDown as the hit-test area.
        ''' </summary>
        Public m_objRect As New Rectangle
        Public m_objItemData As Object
    End Class
    Public Class ButtonToggleEventArgs
        Inherits EventArgs
        Private m_objButton As cButtonToggleItem
        Public ReadOnly Property Button() As cButtonToggleItem
            Get
                Return m_objButton
            End Get
        End Property
        Public Sub New(ByVal objButton As cButtonToggleItem)
            MyBase.New()
            m_objButton = objButton
        End Sub
    End Class
    ' event
    Public Event OnButtonSelect(sender As Object, e As ButtonToggleEventArgs)
    Private Sub DrawKey(objfont As Font, objRect As Rectangle, objButton As cButtonToggleItem, e As Graphics)
        Dim eState As Global.CustomControl.Theme.States = Global.CustomControl.Theme.States.Normal
        Dim objColour As Color = OffColour

        If objButton.m_bSelected Then
            ' A selected item is drawn in the pressed state with OnColour; all others use the
            ' normal state with OffColour.
            eState = Global.CustomControl.Theme.States.MouseDown
            objColour = OnColour
        End If
        Global.CustomControl.Theme.cUtils.DrawButton(e, objButton.m_szDescription, String.Empty, String.Empty, m_eTheme,
            objRect.X, objRect.Y, objRect.Width, objRect.Height, eState, objColour, ForeColor, False,
            objButton.m_eImagePos, objButton.m_objImage, False, objfont, False, Global.CustomControl.Theme.TextAlignment.Centre, Nothing, Nothing)

    End Sub
    Private Sub ButtonToggleControl_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Rectangles depend on the client size, so they are recomputed and redrawn on every
        ' resize.
        CalcButtons()
        Invalidate()
    End Sub
End Class
End Namespace
