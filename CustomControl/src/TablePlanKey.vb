' Draws a table-plan panel: four coloured status keys (Not Open, Stored, Bill Printed, In Use)
' and, when ShowInfo is on, a scrollable list of RoundedListViewItem rows with optional column
' header keys and up/down scroll keys beside it. CalcRects lays the status keys out into
' m_arrRects whenever size or status settings change. Each paint draws the title band, those keys
' and then the list, rebuilding m_collSlots with one hit-test slot per visible item. The mouse
' handlers, ScrollDOWN and SelectItemFromItemData read the slots and visible count left by the
' last paint, so they follow what was drawn rather than the current item list. Mouse down presses
' keys, selects items and starts a repeat timer for scroll keys; mouse up raises OnButton for
' status keys and sorts on header clicks, and changes from other threads reach the screen through
' SafeInvalidate.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports CustomControl.Theme

Namespace CustomControl
Public Class TablePlanKey
    Inherits Control

    ''' <summary>
    ''' Auto-repeat timer for the scroll keys. OnMouseDown starts it at 500 ms after performing the
    ''' first scroll, the Tick handler repeats the scroll while m_objRepeatKey is set, and OnMouseUp
    ''' disables it again.
    ''' </summary>
    Private WithEvents m_RepeatTimer As New Timer
    ''' <summary>
    ''' Key currently held down from m_CollKeys; Nothing means no key is pressed and the repeat
    ''' timer has nothing to act on.
    ''' </summary>
    Private m_objRepeatKey As CustomJournalKey
    ''' <summary>
    ''' The four status keys as CustomJournalKey objects, index 0 to 3 in the order Not Open,
    ''' Stored, Bill Printed, In Use. CalcRects creates them once and afterwards only moves and
    ''' recolours them, so their pressed state survives a relayout. Every paint draws them and both
    ''' mouse handlers hit-test them.
    ''' </summary>
    Private m_arrRects As New ArrayList
    ''' <summary>
    ''' Raised from OnMouseDoubleClick with the list item under the pointer.
    ''' </summary>
    Public Event OnItemDoubleClicked(sender As Object, e As TablePlanKeyEventArgs)
    Private m_szLevelName As String = String.Empty
    Private m_szTableText As String = String.Empty
    Private m_objBlackBrush As SolidBrush = New SolidBrush(Color.Black)

    ''' <summary>
    ''' Status colours: each one fills its status key, and FixColour derives that key's text colour
    ''' from it in CalcRects.
    ''' </summary>
    Dim m_objTableStatus_NotOpen As Color = Color.White
    Dim m_objTableStatus_Stored As Color = Color.Green
    Dim m_objTableStatus_BillPrinted As Color = Color.Blue
    Dim m_objTableStatus_InUse As Color = Color.Red
    ''' <summary>
    ''' When True, OnMouseDoubleClick, OnMouseDown and OnMouseUp ignore input; OnMouseDown still
    ''' calls the base handler first.
    ''' </summary>
    Dim m_MouseEventsDisabled As Boolean = False
    Dim m_eFontStyle As FontStyle
    Dim m_szFontName As String
    Dim m_iFontSize As Single
    ''' <summary>
    ''' Hit-test slots for the items drawn in the last paint, one RECT_STRUCT per item, keyed "1",
    ''' "2", and so on from the top. It stays Nothing until a paint runs with ShowInfo on, and each
    ''' such paint replaces it with a new Collection.
    ''' </summary>
    Dim m_collSlots As Collection
    Dim m_objBackCol As Color = Color.Black
    ''' <summary>
    ''' Index in m_arrItems of the first item drawn; paint resets it to 0 if it points past the last
    ''' item.
    ''' </summary>
    Dim m_iTopIndex As Integer = 0
    Dim m_HeaderTheme As fsButton.Themes = fsButton.Themes.SoftTouch
    ''' <summary>
    ''' Index in m_arrItems of the single-selection highlight; ClearItems sets it to -1, which
    ''' matches no item.
    ''' </summary>
    Dim m_iCurrentSelected As Integer
    ''' <summary>
    ''' Number of items the last paint fitted into the list area; it is used as the page size for
    ''' scrolling and by SelectItemFromItemData.
    ''' </summary>
    Dim m_iItemsInView As Integer
    Dim m_bRedraw As Boolean = True
    Dim m_lMaxDispItems As Integer
    ''' <summary>
    ''' The list rows, each a RoundedListViewItem; Items returns this same list object.
    ''' </summary>
    Dim m_arrItems As New ArrayList
    ''' <summary>
    ''' Sort direction per column, stored at column number minus 1 and reached through
    ''' LastSortOrder.
    ''' </summary>
    Private m_eLastSortOrder() As RoundedListview.RoundedListViewItem.eSortOrder
    Private m_bmpOffscreen As Bitmap = Nothing
    ''' <summary>
    ''' Size of "A" in the table font, measured by CalcSize. ScrollToLast and the Item setter treat
    ''' its height as the height of every item.
    ''' </summary>
    Private m_objSize As SizeF
    ''' <summary>
    ''' Numbered keys (scroll and header keys) keyed by their number as text. The constructor adds
    ''' keys 1 and 2 through InitKey, and paint adds header keys as it draws them.
    ''' </summary>
    Dim m_CollKeys As New Hashtable
    Dim m_bMultiSelectMode As Boolean = False
    Dim m_bMultiToggleMode As Boolean
    Dim m_bMouseDown As Boolean = False
    ''' <summary>
    ''' Number of the key pressed by the last mouse down. Header keys start at 7, so OnMouseUp uses
    ''' m_iCurrCol - 6 as the 1-based sort column.
    ''' </summary>
    Dim m_iCurrCol As Integer = 0
    Dim m_cHilightForeColour As Color = Color.Black
    Dim m_cHilightBackColour As Color = Color.White
    ''' <summary>
    ''' Texts shown in toggle columns for items whose ToggleState is on or off; SetToggleCol sets
    ''' both, and every toggle column shares them.
    ''' </summary>
    Dim m_szToggleOn As String
    Dim m_szToggleOff As String
    ''' <summary>
    ''' The scroll key width that Resize caps to the height available.
    ''' </summary>
    Private Const DEFAULT_KEYSIZE As Integer = 70
    ''' <summary>
    ''' Width of the scroll keys and of the strip at the right edge that list-item hit-testing
    ''' excludes; the Resize handler recalculates it.
    ''' </summary>
    Dim m_szKeySize As Integer = DEFAULT_KEYSIZE
    Private m_Theme As fsButton.Themes = fsButton.Themes.SoftTouch
    Dim m_bShowScrollKeys As Boolean = True
    ''' <summary>
    ''' Cleared on every mouse down.
    ''' </summary>
    Dim m_szSearchChars As String = ""
    Dim m_iClearBufferDelay As Integer = 1
    ''' <summary>
    ''' Extra pixels added to each item's slot height. For items with more than one row, DrawItem
    ''' takes it off before dividing the height between rows.
    ''' </summary>
    Dim m_ItemPadding As Integer = 0
    Dim m_BeepDisabled As Boolean = False
    Dim m_bAllowHilightItem As Boolean = True
    Dim m_bShowHeaders As Boolean
    ''' <summary>
    ''' Height of the column header keys, and the distance they push the list down when ShowHeaders
    ''' is on.
    ''' </summary>
    Dim m_iHeaderHeight As Integer = 30
    ''' <summary>
    ''' Height of the title band at the top; 0 means no title band. Status keys, header keys and the
    ''' list all start below it.
    ''' </summary>
    Dim m_iTitleHeaderHeight As Integer
    ''' <summary>
    ''' Raised from OnMouseDown when an item in the list is clicked.
    ''' </summary>
    Public Event ItemClicked(sender As Object, e As TablePlanKeyEventArgs)
    ''' <summary>
    ''' Raised from OnMouseUp when a status key is released while it is still in the pressed state.
    ''' </summary>
    Public Event OnButton(sender As Object, e As TablePlanKeyEventArgs)
    Dim m_Due As Date
    Dim m_HeaderBackColour As Color = Color.FromArgb(172, 168, 153)
    Dim m_HeaderTextColour As Color = Color.Black
    ''' <summary>
    ''' Brush for the title text; the HeaderTextColour setter keeps its colour in step.
    ''' </summary>
    Dim m_objHeaderBrush As SolidBrush = New SolidBrush(m_HeaderTextColour)
    ''' <summary>
    ''' Column layout per row, where the row is a line within a multi-line item and the array index
    ''' is row number minus 1. AddCol builds it, and each paint in info mode overwrites lSize with
    ''' the measured column widths.
    ''' </summary>
    Private m_arrCols() As ExtendedListColoum
    Public Property MouseEventsDisabled() As Boolean
        Get
            Return m_MouseEventsDisabled
        End Get
        Set(value As Boolean)
            m_MouseEventsDisabled = value
        End Set
    End Property
    Private Delegate Sub DelegateInvalidate()

    ''' <summary>
    ''' Repaints from any thread: off the UI thread it re-enters itself through Invoke. Any
    ''' exception from Invoke, such as when the window handle does not exist, is ignored and that
    ''' repaint is dropped.
    ''' </summary>
    Public Sub SafeInvalidate()
        If InvokeRequired Then
            Dim d As New DelegateInvalidate(AddressOf SafeInvalidate)
            Try
                Invoke(d)
            Catch ex As Exception

            End Try
        Else
            Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Each status colour setter does work only when the value changes. It re-runs CalcRects
    ''' because that is where the colour and its derived text colour are copied onto the status
    ''' keys, and then repaints. The three setters below follow the same pattern.
    ''' </summary>
    Public Property Status_InUseColour As Color
        Get
            Return m_objTableStatus_InUse
        End Get

        Set(value As Color)
            If m_objTableStatus_InUse <> value Then
                m_objTableStatus_InUse = value
                CalcRects()
                SafeInvalidate()
            End If
        End Set
    End Property

    Public Property Status_BillPrintedColour As Color
        Get
            Return m_objTableStatus_BillPrinted
        End Get

        Set(value As Color)
            If m_objTableStatus_BillPrinted <> value Then
                m_objTableStatus_BillPrinted = value
                CalcRects()
                SafeInvalidate()
            End If
        End Set
    End Property

    Public Property Status_NotOpenColour As Color
        Get
            Return m_objTableStatus_NotOpen
        End Get

        Set(value As Color)
            If m_objTableStatus_NotOpen <> value Then
                m_objTableStatus_NotOpen = value
                CalcRects()
                SafeInvalidate()
            End If
        End Set
    End Property

    Public Property Status_StoredColour As Color
        Get
            Return m_objTableStatus_Stored
        End Get

        Set(value As Color)
            If m_objTableStatus_Stored <> value Then
                m_objTableStatus_Stored = value
                CalcRects()
                SafeInvalidate()
            End If
        End Set
    End Property


    ''' <summary>
    ''' Left part of the title text; PaintHeaderRect joins it with TableText using " - ".
    ''' </summary>
    Public Property LevelName As String
        Get
            Return m_szLevelName
        End Get

        Set(value As String)
            If m_szLevelName <> value Then
                m_szLevelName = value
                SafeInvalidate()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Returns an empty string rather than Nothing, so PaintHeaderRect can test Length directly.
    ''' </summary>
    Public Property TableText As String
        Get
            If m_szTableText Is Nothing Then
                Return String.Empty
            Else
                Return m_szTableText
            End If

        End Get

        Set(value As String)
            If m_szTableText <> value Then
                m_szTableText = value

                SafeInvalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Text drawn right-aligned in the title band over the same rectangle as the left text; it is
    ''' skipped when empty.
    ''' </summary>
    Public Property RightText As String
        Get
            If m_szRightText Is Nothing Then
                Return String.Empty
            Else
                Return m_szRightText
            End If
        End Get

        Set(value As String)
            If m_szRightText <> value Then
                m_szRightText = value
                SafeInvalidate()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Nothing until set; the RightText getter maps Nothing to an empty string.
    ''' </summary>
    Dim m_szRightText As String
    Dim m_bShowInfo As Boolean

    ''' <summary>
    ''' When on, paint also draws the list panel, the scroll keys, the header keys and the items,
    ''' and the status keys shrink into a 2x2 grid in the left third.
    ''' </summary>
    Public Property ShowInfo As Boolean
        Get
            Return m_bShowInfo
        End Get

        Set(value As Boolean)
            If m_bShowInfo <> value Then
                m_bShowInfo = value
                ' The legend takes another layout beside the list.
                CalcRects()
                SafeInvalidate()
            End If

        End Set
    End Property
    ''' <summary>
    ''' Fills a capsule shape: two circles whose diameter is the shorter side, one at each end,
    ''' joined by a rectangle. For a 100x20 rect at 0,0 the circles sit at x 0 and x 80, and the
    ''' rectangle runs from x 10 with width 80. Only the circles are anti-aliased, so the straight
    ''' edges stay sharp. A square rect gives a single circle.
    ''' </summary>
    Private Sub FillPill(b As Brush, rect As Rectangle, e As System.Drawing.Graphics)

        If rect.Width > rect.Height Then
            e.SmoothingMode = SmoothingMode.AntiAlias
            e.FillEllipse(b, New Rectangle(rect.Left, rect.Top, rect.Height, rect.Height))
            e.FillEllipse(b, New Rectangle(rect.Left + rect.Width - rect.Height, rect.Top, rect.Height, rect.Height))
            e.SmoothingMode = SmoothingMode.None
            e.FillRectangle(b, New Rectangle(CInt(rect.Left + rect.Height / 2), rect.Top, rect.Width - rect.Height, rect.Height))
        ElseIf rect.Width < rect.Height Then
            'vertical rounded rectangle
            e.SmoothingMode = SmoothingMode.AntiAlias
            e.FillEllipse(b, New Rectangle(rect.Left, rect.Top, rect.Width, rect.Width))
            e.FillEllipse(b, New Rectangle(rect.Left, rect.Top + rect.Height - rect.Width, rect.Width, rect.Width))
            e.SmoothingMode = SmoothingMode.None

            e.FillRectangle(b, New Rectangle(rect.Left, CInt(rect.Top + rect.Width / 2), rect.Width, rect.Height - rect.Width))
            'oval
        ElseIf rect.Width = rect.Height Then
            e.SmoothingMode = SmoothingMode.AntiAlias
            e.FillEllipse(b, rect)
            e.SmoothingMode = SmoothingMode.None
        End If


    End Sub
    ''' <summary>
    ''' Positions the four status keys below the title band, counting j from 1 to 4 across the loops
    ''' so the Select picks each key's label, colour and type. With ShowInfo on, they form a 2x2
    ''' grid in the left third. Otherwise, if a quarter of the width is under 100 pixels, they form
    ''' a 2x2 grid across the full width, and if not, a single row of four at full height. Each key
    ''' is inset 1 pixel on every side of its cell.
    ''' </summary>
    Private Sub CalcRects()
        Dim iWidth As Integer = CInt(Me.Width / 4)
        Dim iHeight As Integer = CInt((Me.Height - m_iTitleHeaderHeight) / 2)
        Dim x As Integer
        Dim y As Integer = m_iTitleHeaderHeight
        Dim l As Integer
        Dim rect As Rectangle
        Dim j As Integer = 1
        ' Puts four Nothing placeholders in the list so index j - 1 exists for each key; the keys
        ' are created on first use below.
        If m_arrRects.Count < 4 Then
            m_arrRects.Add(Nothing)
            m_arrRects.Add(Nothing)
            m_arrRects.Add(Nothing)
            m_arrRects.Add(Nothing)
        End If
        If m_bShowInfo Then
            ' Half of a third of the width: at width 600 each key is 100 wide, filling x 0 to 200
            ' beside the list panel.
            iWidth = CInt(CInt(Me.Width / 3) / 2)
            x = 0
            For l = 1 To 2
                Dim objColour As Color
                Dim szText As String
                Dim eType As CustomJournalKey.enumButtonType

                Select Case j
                    Case 1
                        objColour = m_objTableStatus_NotOpen
                        szText = "Not Open"
                        eType = CustomJournalKey.enumButtonType.eUserKey1
                    Case 2
                        objColour = m_objTableStatus_Stored
                        szText = "Stored"
                        eType = CustomJournalKey.enumButtonType.eUserKey2
                    Case 3
                        objColour = m_objTableStatus_BillPrinted
                        szText = "Bill Printed"
                        eType = CustomJournalKey.enumButtonType.eUserKey3
                    Case 4
                        objColour = m_objTableStatus_InUse
                        szText = "In Use"
                        eType = CustomJournalKey.enumButtonType.eUserKey4
                    Case Else
                        szText = String.Empty

                End Select

                rect = New Rectangle(x, y, iWidth, iHeight)
                Dim objButton As CustomJournalKey
                If m_arrRects.Item(j - 1) Is Nothing Then
                    objButton = New CustomJournalKey
                    m_arrRects.Item(j - 1) = objButton
                Else
                    objButton = m_arrRects.Item(j - 1)
                End If
                objButton.ixPos = rect.X + 1
                objButton.iyPos = rect.Y + 1
                objButton.iWidth = rect.Width - 2
                objButton.iHeight = rect.Height - 2
                objButton.szKeyText = szText
                ' Keeps the header text colour unless it is too close to the status colour; see
                ' FixColour.
                objButton.objTextColour = FixColour(objColour, m_HeaderTextColour)
                objButton.fsThemeColour = objColour
                objButton.eKeyType = eType
                objButton.fsTheme = m_Theme
                x += iWidth
                j += 1
            Next
            ' Second row of the grid, directly below the first row.
            y = y + iHeight
            x = 0
            For l = 1 To 2
                Dim objColour As Color
                Dim szText As String
                Dim eType As CustomJournalKey.enumButtonType

                Select Case j
                    Case 1
                        objColour = m_objTableStatus_NotOpen
                        szText = "Not Open"
                        eType = CustomJournalKey.enumButtonType.eUserKey1
                    Case 2
                        objColour = m_objTableStatus_Stored
                        szText = "Stored"
                        eType = CustomJournalKey.enumButtonType.eUserKey2
                    Case 3
                        objColour = m_objTableStatus_BillPrinted
                        szText = "Bill Printed"
                        eType = CustomJournalKey.enumButtonType.eUserKey3
                    Case 4
                        objColour = m_objTableStatus_InUse
                        szText = "In Use"
                        eType = CustomJournalKey.enumButtonType.eUserKey4
                    Case Else
                        szText = String.Empty
                End Select

                rect = New Rectangle(x, y, iWidth, iHeight)
                Dim objButton As CustomJournalKey
                If m_arrRects.Item(j - 1) Is Nothing Then
                    objButton = New CustomJournalKey
                    m_arrRects.Item(j - 1) = objButton
                Else
                    objButton = m_arrRects.Item(j - 1)
                End If
                objButton.ixPos = rect.X + 1
                objButton.iyPos = rect.Y + 1
                objButton.iWidth = rect.Width - 2
                objButton.iHeight = rect.Height - 2
                objButton.szKeyText = szText
                objButton.objTextColour = FixColour(objColour, m_HeaderTextColour)
                objButton.fsThemeColour = objColour
                objButton.eKeyType = eType
                objButton.fsTheme = m_Theme
                x += iWidth
                j += 1
            Next

        Else
            ' At width 300 the quarter is 75, so keys become 150 wide in two rows. With height 130
            ' and a 30 title band, the rows sit at y 30 and y 80, each 50 high.
            If iWidth < 100 Then
                iWidth = CInt(Me.Width / 2)
                x = 0
                For l = 1 To 2
                    Dim objColour As Color
                    Dim szText As String
                    Dim eType As CustomJournalKey.enumButtonType

                    Select Case j
                        Case 1
                            objColour = m_objTableStatus_NotOpen
                            szText = "Not Open"
                            eType = CustomJournalKey.enumButtonType.eUserKey1
                        Case 2
                            objColour = m_objTableStatus_Stored
                            szText = "Stored"
                            eType = CustomJournalKey.enumButtonType.eUserKey2
                        Case 3
                            objColour = m_objTableStatus_BillPrinted
                            szText = "Bill Printed"
                            eType = CustomJournalKey.enumButtonType.eUserKey3
                        Case 4
                            objColour = m_objTableStatus_InUse
                            szText = "In Use"
                            eType = CustomJournalKey.enumButtonType.eUserKey4

                        Case Else
                            szText = String.Empty
                    End Select

                    rect = New Rectangle(x, y, iWidth, iHeight)
                    Dim objButton As CustomJournalKey
                    If m_arrRects.Item(j - 1) Is Nothing Then
                        objButton = New CustomJournalKey
                        m_arrRects.Item(j - 1) = objButton
                    Else
                        objButton = m_arrRects.Item(j - 1)
                    End If
                    objButton.ixPos = rect.X + 1
                    objButton.iyPos = rect.Y + 1
                    objButton.iWidth = rect.Width - 2
                    objButton.iHeight = rect.Height - 2
                    objButton.szKeyText = szText
                    objButton.objTextColour = FixColour(objColour, m_HeaderTextColour)
                    objButton.fsThemeColour = objColour
                    objButton.eKeyType = eType
                    objButton.fsTheme = m_Theme

                    j += 1
                    x += iWidth
                Next
                y = y + iHeight
                x = 0
                For l = 1 To 2
                    Dim objColour As Color
                    Dim szText As String
                    Dim eType As CustomJournalKey.enumButtonType

                    Select Case j
                        Case 1
                            objColour = m_objTableStatus_NotOpen
                            szText = "Not Open"
                            eType = CustomJournalKey.enumButtonType.eUserKey1
                        Case 2
                            objColour = m_objTableStatus_Stored
                            szText = "Stored"
                            eType = CustomJournalKey.enumButtonType.eUserKey2
                        Case 3
                            objColour = m_objTableStatus_BillPrinted
                            szText = "Bill Printed"
                            eType = CustomJournalKey.enumButtonType.eUserKey3
                        Case 4
                            objColour = m_objTableStatus_InUse
                            szText = "In Use"
                            eType = CustomJournalKey.enumButtonType.eUserKey4

                        Case Else
                            szText = String.Empty
                    End Select

                    rect = New Rectangle(x, y, iWidth, iHeight)
                    Dim objButton As CustomJournalKey
                    If m_arrRects.Item(j - 1) Is Nothing Then
                        objButton = New CustomJournalKey
                        m_arrRects.Item(j - 1) = objButton
                    Else
                        objButton = m_arrRects.Item(j - 1)
                    End If
                    objButton.ixPos = rect.X + 1
                    objButton.iyPos = rect.Y + 1
                    objButton.iWidth = rect.Width - 2
                    objButton.iHeight = rect.Height - 2
                    objButton.szKeyText = szText
                    objButton.objTextColour = FixColour(objColour, m_HeaderTextColour)
                    objButton.fsThemeColour = objColour
                    objButton.eKeyType = eType
                    objButton.fsTheme = m_Theme
                    j += 1
                    x += iWidth
                Next

            Else
                ' At width 600 with a 30 title band and height 130, the keys sit at x 0, 150, 300
                ' and 450, each 148x98 after the 1-pixel inset, starting at y 31.
                iWidth = CInt(Me.Width / 4)
                For l = 1 To 4
                    Dim objColour As Color
                    Dim szText As String
                    Dim eType As CustomJournalKey.enumButtonType
                    Select Case j
                        Case 1
                            objColour = m_objTableStatus_NotOpen
                            szText = "Not Open"
                            eType = CustomJournalKey.enumButtonType.eUserKey1
                        Case 2
                            objColour = m_objTableStatus_Stored
                            szText = "Stored"
                            eType = CustomJournalKey.enumButtonType.eUserKey2
                        Case 3
                            objColour = m_objTableStatus_BillPrinted
                            szText = "Bill Printed"
                            eType = CustomJournalKey.enumButtonType.eUserKey3
                        Case 4
                            objColour = m_objTableStatus_InUse
                            szText = "In Use"
                            eType = CustomJournalKey.enumButtonType.eUserKey4
                        Case Else
                            szText = String.Empty
                    End Select

                    ' A single row uses the whole height below the title band instead of iHeight.
                    rect = New Rectangle(x, m_iTitleHeaderHeight, iWidth, Me.Height - m_iTitleHeaderHeight)
                    Dim objButton As CustomJournalKey
                    If m_arrRects.Item(j - 1) Is Nothing Then
                        objButton = New CustomJournalKey
                        m_arrRects.Item(j - 1) = objButton
                    Else
                        objButton = m_arrRects.Item(j - 1)
                    End If
                    objButton.ixPos = rect.X + 1
                    objButton.iyPos = rect.Y + 1
                    objButton.iWidth = rect.Width - 2
                    objButton.iHeight = rect.Height - 2
                    objButton.szKeyText = szText
                    objButton.objTextColour = FixColour(objColour, m_HeaderTextColour)
                    objButton.fsThemeColour = objColour
                    objButton.eKeyType = eType
                    objButton.fsTheme = m_Theme
                    j += 1
                    x += iWidth
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Setting 0 removes the title band; paint draws the title text only when the height is above
    ''' 0.
    ''' </summary>
    Public Property TitleHeaderHeight() As Integer
        Get
            Return m_iTitleHeaderHeight
        End Get
        Set(value As Integer)
            If value <> m_iTitleHeaderHeight Then
                m_iTitleHeaderHeight = value
                ' The legend starts below the title band.
                CalcRects()
                SafeInvalidate()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Color.Transparent skips the background fill in PaintHeaderRect entirely.
    ''' </summary>
    Public Property HeaderBackColour() As Color
        Get
            Return m_HeaderBackColour
        End Get
        Set(value As Color)
            If value <> m_HeaderBackColour Then
                m_HeaderBackColour = value
                SafeInvalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored only; the new height shows from the next paint. ShowHeaders, AllowHilightItem,
    ''' ItemPadding, BackGroundColour and ShowScrollKeys below also do not repaint.
    ''' </summary>
    Public Property HeaderHeight() As Integer
        Get
            Return m_iHeaderHeight
        End Get
        Set(value As Integer)
            m_iHeaderHeight = value
        End Set
    End Property

    ''' <summary>
    ''' Turns header keys on in paint and enables sorting on header clicks in OnMouseUp.
    ''' </summary>
    Public Property ShowHeaders() As Boolean
        Get
            Return m_bShowHeaders
        End Get
        Set(value As Boolean)
            m_bShowHeaders = value
        End Set
    End Property

    ''' <summary>
    ''' When False, DrawItem neither fills the highlight nor switches to the highlight text colour.
    ''' </summary>
    Public Property AllowHilightItem() As Boolean
        Get
            Return m_bAllowHilightItem
        End Get
        Set(value As Boolean)
            m_bAllowHilightItem = value
        End Set
    End Property


    ''' <summary>
    ''' Suppresses every Sounds.DoClick call in the mouse handlers.
    ''' </summary>
    Public Property BeepDisabled() As Boolean
        Get
            Return m_BeepDisabled
        End Get
        Set(value As Boolean)
            If m_BeepDisabled <> value Then m_BeepDisabled = value
        End Set
    End Property

    Public Property ItemPadding() As Integer
        Get
            Return m_ItemPadding
        End Get
        Set(value As Integer)
            m_ItemPadding = value
        End Set
    End Property

    ''' <summary>
    ''' Resets both the view and the selection to the first item.
    ''' </summary>
    Public Sub ScrollToTop()
        m_iTopIndex = 0
        m_iCurrentSelected = 0
        SafeInvalidate()
    End Sub

    ''' <summary>
    ''' Not range-checked; a value that matches no drawn item just leaves nothing highlighted, and
    ''' SelectedItem returns Nothing for it.
    ''' </summary>
    Public Property SelectedIndex() As Integer
        Get
            Return m_iCurrentSelected
        End Get
        Set(value As Integer)
            m_iCurrentSelected = value
            SafeInvalidate()
        End Set
    End Property

    Public Property BackGroundColour As Color
        Get
            Return m_objBackCol
        End Get
        Set(value As Color)
            m_objBackCol = value
        End Set
    End Property

    Public Property ShowScrollKeys As Boolean
        Get
            Return m_bShowScrollKeys
        End Get
        Set(value As Boolean)
            m_bShowScrollKeys = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live list. Adding to or clearing it directly does not repaint, unlike the Item
    ''' setter and ClearItems.
    ''' </summary>
    Public ReadOnly Property Items As ArrayList
        Get
            Return m_arrItems
        End Get
    End Property

    ''' <summary>
    ''' Marks the first item whose ItemData matches as selected and scrolls so it is the last
    ''' visible item. With 5 items in view and a match at index 7, iTop is raised for indexes 4, 5
    ''' and 6, giving top 3 and view 3 to 7. Other items keep their Selected flag, and no match
    ''' changes nothing.
    ''' </summary>
    Public Sub SelectItemFromItemData(objItemData As Object)
        Dim iTop As Integer = 0
        Dim iSelected As Integer = 0
        For Each objItem As RoundedListview.RoundedListViewItem In m_arrItems
            If objItem.ItemData = objItemData Then
                objItem.Selected = True
                m_iTopIndex = iTop
                m_iCurrentSelected = iSelected
                SafeInvalidate()
                Exit Sub
            End If
            iSelected += 1
            If iSelected >= m_iItemsInView Then
                iTop += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Text colour of a highlighted item in DrawItem.
    ''' </summary>
    Public Property HilightForeColour As Color
        Get
            Return m_cHilightForeColour
        End Get
        Set(value As Color)
            m_cHilightForeColour = value
        End Set
    End Property
    ''' <summary>
    ''' Fill colour of a highlighted item's slot in DrawItem.
    ''' </summary>
    Public Property HilightBackColour As Color
        Get
            Return m_cHilightBackColour
        End Get
        Set(value As Color)
            m_cHilightBackColour = value
        End Set
    End Property


    ''' <summary>
    ''' When on, paint highlights every item whose Selected flag is set and a click flips that flag.
    ''' Turning it off clears Selected on every item.
    ''' </summary>
    Public Property MultiSelectMode As Boolean
        Get
            Return m_bMultiSelectMode
        End Get
        Set(value As Boolean)
            m_bMultiSelectMode = value
            If Not value Then
                For i As Integer = 0 To m_arrItems.Count - 1
                    Dim Item = DirectCast(m_arrItems.Item(i), RoundedListview.RoundedListViewItem)
                    Item.Selected = False
                Next
                SafeInvalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' When on, a click also passes the item to KeyListLogic.ToggleItem. Turning it off clears
    ''' Selected, not ToggleState.
    ''' </summary>
    Public Property MultiToggleMode() As Boolean
        Get
            Return m_bMultiToggleMode
        End Get
        Set(value As Boolean)
            m_bMultiToggleMode = value
            If Not value Then
                For i As Integer = 0 To m_arrItems.Count - 1
                    Dim Item = DirectCast(m_arrItems.Item(i), RoundedListview.RoundedListViewItem)
                    Item.Selected = False
                Next
                SafeInvalidate()
            End If
        End Set
    End Property


    ''' <summary>
    ''' Default indexed property with a 1-based column. A column with no stored value reads as
    ''' ascending. Setting column 3 on an empty array first creates length 1, then grows it to
    ''' length 4, and stores the value at index 2.
    ''' </summary>
    Default Public Property LastSortOrder(lCol As Integer) As RoundedListview.RoundedListViewItem.eSortOrder

        Get
            If m_eLastSortOrder Is Nothing Then Return RoundedListview.RoundedListViewItem.eSortOrder.eSortAssending
            If m_eLastSortOrder.Length < lCol Then Return RoundedListview.RoundedListViewItem.eSortOrder.eSortAssending
            Return m_eLastSortOrder(lCol - 1)
        End Get
        Set(value As RoundedListview.RoundedListViewItem.eSortOrder)
            If m_eLastSortOrder Is Nothing Then
                ReDim m_eLastSortOrder(0)
            End If
            If m_eLastSortOrder.Length < lCol Then
                ReDim Preserve m_eLastSortOrder(lCol)
            End If
            m_eLastSortOrder(lCol - 1) = value
        End Set
    End Property
    ''' <summary>
    ''' One visible item's slot: its drawn rectangle and its index in m_arrItems. It is a Structure,
    ''' so the copies taken from m_collSlots are separate values.
    ''' </summary>
    Private Structure RECT_STRUCT
        Public x As Integer
        Public y As Integer
        Public Height As Integer
        Public Width As Integer
        Public ItemIndex As Integer
    End Structure


    ''' <summary>
    ''' Layout for one row of an item; each array is indexed by column number minus 1.
    ''' </summary>
    Public Structure ExtendedListColoum
        Public lSize() As Integer
        Public eJustify() As StringAlignment
        Public bToggleCol() As Boolean
        Public szHeaderText() As String
    End Structure

    Private Enum DrawState
        DrawNone
        DrawNormal
        DrawHilight
    End Enum


    ''' <summary>
    ''' Stores a column's width, alignment and header text for a 1-based column and row, growing
    ''' m_arrCols and the row's arrays as needed. AddCol(3, 1, ...) on an empty layout creates row
    ''' index 0 with arrays of length 3. bToggleCol is left to SetToggleCol.
    ''' </summary>
    Public Sub AddCol(ByVal iColNo As Integer, ByVal iItemRow As Integer, ByVal iSize As Integer, ByVal eJustify As StringAlignment, ByVal szHeaderText As String)
        Dim lRow As Long = iItemRow - 1
        Dim iCol As Integer = iColNo - 1
        If m_arrCols Is Nothing Then
            ReDim m_arrCols(lRow)
        End If
        If m_arrCols.Length < lRow + 1 Then
            ReDim Preserve m_arrCols(lRow)
        End If

        If m_arrCols(lRow).lSize Is Nothing Then ReDim m_arrCols(lRow).lSize(iCol)
        If m_arrCols(lRow).eJustify Is Nothing Then ReDim m_arrCols(lRow).eJustify(iCol)
        If m_arrCols(lRow).szHeaderText Is Nothing Then ReDim m_arrCols(lRow).szHeaderText(iCol)

        If m_arrCols(lRow).lSize.Length < iCol + 1 Then
            ReDim Preserve m_arrCols(lRow).lSize(iCol), m_arrCols(lRow).eJustify(iCol), m_arrCols(lRow).szHeaderText(iCol)
        End If

        m_arrCols(lRow).lSize(iCol) = iSize
        m_arrCols(lRow).eJustify(iCol) = eJustify
        m_arrCols(lRow).szHeaderText(iCol) = szHeaderText
    End Sub

    ''' <summary>
    ''' Draws one key through Theme.cUtils.DrawButton, passing its text, position, size, state,
    ''' theme, colours and image. A table font is fetched per call and disposed afterwards.
    ''' </summary>
    Private Sub DrawKey(ByVal KeyRec As CustomJournalKey, ByVal e As System.Drawing.Graphics)
        With KeyRec
            Dim objFont As Font = cFonts.GetFont(TableFontName, TableFontSize, TableFontStyle)
            Theme.cUtils.DrawButton(e,
                            .szKeyText, .BottomLeftText, .BottomRightText, .fsTheme, .ixPos, .iyPos, .iWidth, .iHeight, .fsState, .fsThemeColour, .objTextColour, False, Theme.ImagePosition.CentreNoSizing, .ButtonImage, False, objFont, True, Theme.TextAlignment.Centre, Nothing, Nothing)

            objFont.Dispose()
            objFont = Nothing
        End With
    End Sub

    ''' <summary>
    ''' The selection becomes -1, so nothing is highlighted and SelectedItem returns Nothing; column
    ''' widths in m_arrCols are kept.
    ''' </summary>
    Public Sub ClearItems()

        m_arrItems.Clear()
        m_iTopIndex = 0
        m_iCurrentSelected = -1
        SafeInvalidate()
    End Sub


    ''' <summary>
    ''' Compares the selection with the last index; on an empty list after ClearItems both are -1,
    ''' so this returns True.
    ''' </summary>
    Public ReadOnly Property LastItemSelected As Boolean
        Get
            Return (m_iCurrentSelected = m_arrItems.Count - 1)
        End Get
    End Property
    Public Property ClearBufferDelay() As Integer
        Get
            Return m_iClearBufferDelay
        End Get
        Set(value As Integer)
            m_iClearBufferDelay = value
        End Set
    End Property

    ''' <summary>
    ''' Selects the last item and walks back from it, adding one m_objSize height per item. The
    ''' first item at which the total reaches the control height sets the top to the item after it.
    ''' With height 200, a line height of 20 and 15 items, the total reaches 200 at index 5, so the
    ''' top becomes 6. If all items fit, the top is unchanged.
    ''' </summary>
    Public Sub ScrollToLast()
        m_iCurrentSelected = m_arrItems.Count - 1
        Dim iTotHeight As Integer = 0
        Dim i As Integer
        i = 0
        Dim bHit As Boolean = False
        For x As Integer = m_iCurrentSelected To 0 Step -1
            Dim objRec As RoundedListview.RoundedListViewItem = CType(m_arrItems(x), RoundedListview.RoundedListViewItem)
            i += 1
            iTotHeight += m_objSize.Height
            If iTotHeight >= Me.Height AndAlso Not bHit Then
                m_iTopIndex = x + 1
                bHit = True
            End If
        Next
        SafeInvalidate()
    End Sub

    ''' <summary>
    ''' Appends an item and, using the same back-walk as ScrollToLast, moves the top only when the
    ''' items from the start up to the new one overflow the control height. The selection is not
    ''' changed.
    ''' </summary>
    Public WriteOnly Property Item As RoundedListview.RoundedListViewItem
        Set(value As RoundedListview.RoundedListViewItem)
            Dim lIndex As Integer
            lIndex = m_arrItems.Add(value)
            Dim iTotHeight As Integer = 0
            Dim i As Integer = 0
            Dim bHit As Boolean = False
            For x = lIndex To 0 Step -1
                Dim objRec As RoundedListview.RoundedListViewItem = CType(m_arrItems(x), RoundedListview.RoundedListViewItem)
                i += 1
                iTotHeight += m_objSize.Height
                If iTotHeight >= Me.Height AndAlso Not bHit Then
                    m_iTopIndex = x + 1
                    bHit = True
                End If
            Next

            SafeInvalidate()
        End Set
    End Property


    Public Function ItemCount() As Integer
        Return m_arrItems.Count
    End Function

    ''' <summary>
    ''' Sets ToggleState on every item without repainting; the change shows on the next paint.
    ''' </summary>
    Public Sub ToggleAll(ByVal bOn As Boolean)
        Dim arrSelectedItems As New ArrayList

        For Each objItem As RoundedListview.RoundedListViewItem In m_arrItems
            objItem.ToggleState = bOn
        Next
    End Sub


    ''' <summary>
    ''' Marks a 1-based column as a toggle column in the first row's layout (iRow is left at 0),
    ''' growing bToggleCol as needed. AddCol must have created row 0 first, because m_arrCols(0) is
    ''' read directly.
    ''' </summary>
    Public Sub SetToggleCol(ByVal iColNo As Integer, ByVal szToggleOn As String, ByVal szToggleOff As String)
        Dim iRow As Long
        Dim iCol As Integer = iColNo - 1
        If m_arrCols(0).bToggleCol Is Nothing OrElse m_arrCols(0).bToggleCol.Length <= iCol Then ReDim Preserve m_arrCols(0).bToggleCol(iCol)
        m_arrCols(iRow).bToggleCol(iCol) = True
        m_szToggleOn = szToggleOn
        m_szToggleOff = szToggleOff
    End Sub

    ''' <summary>
    ''' Reads never go below 8, so an unset size of 0 is used as 8; the stored value itself is not
    ''' changed. Setting a new size re-measures m_objSize.
    ''' </summary>
    Public Property TableFontSize As Single
        Get
            If m_iFontSize < 8 Then
                Return 8
            Else
                Return m_iFontSize
            End If
        End Get

        Set(value As Single)
            If m_iFontSize <> value Then
                m_iFontSize = value
                CalcSize()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Returns an empty string when no name has been set.
    ''' </summary>
    Public Property TableFontName As String
        Get
            If m_szFontName Is Nothing Then
                Return String.Empty
            Else
                Return m_szFontName
            End If
        End Get

        Set(value As String)
            If m_szFontName <> value Then
                m_szFontName = value
                CalcSize()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Used for both the title text and the list text; a change re-measures m_objSize.
    ''' </summary>
    Public Property TableFontStyle As FontStyle
        Get
            Return m_eFontStyle
        End Get

        Set(value As FontStyle)
            If m_eFontStyle <> value Then
                m_eFontStyle = value
                CalcSize()
            End If
        End Set
    End Property


    ''' <summary>
    ''' Draws one slot, given by its 1-based key in m_collSlots, for the item that slot points to.
    ''' An index that no longer exists yields Nothing and nothing is drawn. Each row of the item is
    ''' drawn with that row's layout from m_arrCols. Columns run left to right from iXOffset using
    ''' their lSize widths, centred vertically without wrapping, and aligned by the column's
    ''' setting.
    ''' </summary>
    Private Sub DrawItem(ByVal iXOffset As Integer, ByVal g As Graphics, ByVal iSlotIndex As Integer, ByVal eState As DrawState)

        Dim objHilightFore As New Drawing.SolidBrush(m_cHilightBackColour)
        Dim objHilightBack As New Drawing.SolidBrush(m_cHilightForeColour)
        Dim objStringFormat As New StringFormat()

        Dim lSlot As RECT_STRUCT = CType(m_collSlots.Item(iSlotIndex), RECT_STRUCT)
        Dim objRec As RoundedListview.RoundedListViewItem
        Try
            objRec = m_arrItems.Item(lSlot.ItemIndex)
        Catch ex As Exception
            objRec = Nothing
        End Try
        If objRec IsNot Nothing Then
            If m_bAllowHilightItem Then
                If eState = DrawState.DrawHilight Then
                    g.FillRectangle(objHilightFore, New Rectangle(iXOffset, lSlot.y, lSlot.Width, lSlot.Height))
                End If
            End If
            Dim oldFont As Font = Nothing
            Dim objForeColour As Brush = Nothing
            Dim objRect As New Rectangle
            Dim i As Integer
            Dim y As Integer = lSlot.y
            Dim iRows As Integer
            Dim dRowHeight As Double
            Dim lMaxRows As Integer
            lMaxRows = objRec.Rows
            ' A slot of 50 with padding 6 and two rows gives rows of 22. A single row keeps the
            ' padding inside its own height.
            If lMaxRows = 1 Then
                dRowHeight = (lSlot.Height / lMaxRows)
            Else
                dRowHeight = ((lSlot.Height - m_ItemPadding) / lMaxRows)
            End If
            For iRows = 0 To lMaxRows - 1
                Dim x As Integer
                x = iXOffset
                ' A row without a column layout is not drawn but still advances y by one row
                ' height.
                If m_arrCols(iRows).lSize IsNot Nothing Then

                    ' An item row with its own font size overrides the table font size.
                    If objRec.RowFontSize(iRows + 1) > 0 Then
                        oldFont = cFonts.GetFont(TableFontName, objRec.RowFontSize(iRows + 1), TableFontStyle)
                    Else
                        oldFont = cFonts.GetFont(TableFontName, TableFontSize, TableFontStyle)
                    End If

                    If eState = DrawState.DrawHilight And m_bAllowHilightItem Then
                        objForeColour = New SolidBrush(m_cHilightForeColour)
                    Else
                        objForeColour = New SolidBrush(objRec.RowColour(iRows + 1))
                    End If

                    For i = 0 To m_arrCols(iRows).lSize.Length - 1
                        Dim bToggle As Boolean = False
                        If Not m_arrCols(iRows).bToggleCol Is Nothing Then
                            ' Toggle columns show the shared on or off text for this item's
                            ' ToggleState instead of its cell text.
                            If i < m_arrCols(iRows).bToggleCol.Length AndAlso m_arrCols(iRows).bToggleCol(i) = True Then
                                bToggle = True
                            End If
                        End If
                        objStringFormat.Alignment = m_arrCols(iRows).eJustify(i)
                        objStringFormat.FormatFlags = StringFormatFlags.NoWrap
                        objStringFormat.LineAlignment = StringAlignment.Center
                        If bToggle Then
                            Dim szText As String = ""
                            If objRec.ToggleState Then
                                szText = m_szToggleOn
                            Else
                                szText = m_szToggleOff
                            End If
                            objRect.X = x
                            objRect.Y = y
                            objRect.Width = m_arrCols(iRows).lSize(i)
                            objRect.Height = CInt(dRowHeight)
                            g.DrawString(szText, oldFont, objForeColour, objRect, objStringFormat)
                        Else
                            objRect.X = x
                            objRect.Y = y
                            objRect.Width = m_arrCols(iRows).lSize(i)
                            objRect.Height = CInt(dRowHeight)
                            ' Cell text is addressed as column then row, both 1-based.
                            g.DrawString(objRec.Item(i + 1, iRows + 1), oldFont, objForeColour, objRect, objStringFormat)
                        End If
                        x += m_arrCols(iRows).lSize(i)
                    Next
                    objForeColour.Dispose()
                    oldFont.Dispose()
                End If
                ' Assigning to the Integer y rounds the summed Double row height.
                y = y + dRowHeight
            Next
        End If

        objStringFormat.Dispose()

        objHilightBack.Dispose()
        objHilightFore.Dispose()

    End Sub

    ''' <summary>
    ''' Collects items by their Selected flag in list order, independent of the single-selection
    ''' index.
    ''' </summary>
    Public Function SelectedItems() As ArrayList
        Dim arrRet As New ArrayList
        For i As Integer = 0 To m_arrItems.Count - 1
            If DirectCast(m_arrItems.Item(i), RoundedListview.RoundedListViewItem).Selected Then _
             arrRet.Add(m_arrItems.Item(i))
        Next
        Return arrRet
    End Function

    ''' <summary>
    ''' Returns the item at the selection index, or Nothing when the index is negative, the list is
    ''' empty, or the index is past the end.
    ''' </summary>
    Public Function SelectedItem() As RoundedListview.RoundedListViewItem

        If m_iCurrentSelected < 0 Then Return Nothing
        If m_arrItems.Count = 0 Then Return Nothing


        If m_iCurrentSelected < 0 Then Return Nothing
        If m_arrItems.Count < m_iCurrentSelected + 1 Then
            Return Nothing
        Else

            Return DirectCast(m_arrItems.Item(m_iCurrentSelected), RoundedListview.RoundedListViewItem)
        End If
    End Function

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        Try
            MyBase.OnPaintBackground(e)
        Catch ex As Exception
            'cannot access form that is closing
        End Try
    End Sub

    ''' <summary>
    ''' The value is stored as Integer; paint resets an index past the last item to 0.
    ''' </summary>
    Public Property TopIndex() As Long
        Get
            Return m_iTopIndex
        End Get
        Set(value As Long)
            m_iTopIndex = value
            SafeInvalidate()
        End Set
    End Property

    ''' <summary>
    ''' FlatRoundTheme gives a flat header fill; any other theme gives the gradient in
    ''' PaintHeaderRect.
    ''' </summary>
    Public Property HeaderTheme() As fsButton.Themes
        Get
            Return m_HeaderTheme
        End Get
        Set(value As fsButton.Themes)
            If m_HeaderTheme <> value Then
                m_HeaderTheme = value
                SafeInvalidate()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Also updates the title brush. Status key text colours derive from this value only when
    ''' CalcRects next runs, for example on resize or a status colour change.
    ''' </summary>
    Public Property HeaderTextColour() As Color
        Get
            Return m_HeaderTextColour
        End Get
        Set(value As Color)
            If value <> m_HeaderTextColour Then
                m_HeaderTextColour = value
                If Not m_objHeaderBrush Is Nothing Then
                    m_objHeaderBrush.Color = value
                End If
                SafeInvalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fills a rectangle with the header colour, either flat or as a vertical light-dark-light
    ''' gradient. If bDrawtext is set, it also writes the title: level name and table text on the
    ''' left, RightText on the right, both vertically centred. The gradient axis runs from y 0 to
    ''' the rectangle's height, measured from the top of the control, not from the rectangle's top.
    ''' </summary>
    Private Sub PaintHeaderRect(ByVal g As Graphics, ByVal objHeadRec As Rectangle, ByVal bDrawtext As Boolean)
        If HeaderBackColour <> Color.Transparent Then
            Select Case HeaderTheme
                Case fsButton.Themes.FlatRoundTheme
                    Dim objRectBrush As New Drawing.SolidBrush(HeaderBackColour)
                    g.FillRectangle(objRectBrush, New Rectangle(objHeadRec.Left, objHeadRec.Top, objHeadRec.Width, objHeadRec.Height))
                    objRectBrush.Dispose()
                    objRectBrush = Nothing
                Case Else
                    Dim objUp As Color = BrightenColour(HeaderBackColour, 3)
                    Dim objDown As Color = DarkenColour(HeaderBackColour, 8)
                    Dim objGradBrush As LinearGradientBrush
                    Dim myBlend As New ColorBlend
                    ' The dark stop sits a quarter of the way down, and the fill returns to the
                    ' light colour at the bottom.
                    myBlend.Colors = {objUp, objDown, objUp}
                    myBlend.Positions = {0.0F, 0.25F, 1.0F}
                    objGradBrush = New LinearGradientBrush(New Point(0, 0), New Point(0, objHeadRec.Height), objUp, objDown)
                    objGradBrush.InterpolationColors = myBlend
                    objGradBrush.GammaCorrection = True
                    g.FillRectangle(objGradBrush, New Rectangle(objHeadRec.Left, objHeadRec.Top, objHeadRec.Width, objHeadRec.Height))
                    objGradBrush.Dispose()
                    objGradBrush = Nothing
            End Select
        End If

        If bDrawtext Then
            Dim objStringFormat As New StringFormat
            Dim objRect As New RectangleF
            objRect.X = objHeadRec.X
            objRect.Y = objHeadRec.Y
            objRect.Height = objHeadRec.Height
            objRect.Width = objHeadRec.Width
            objStringFormat.LineAlignment = StringAlignment.Center

            objStringFormat.Alignment = StringAlignment.Near

            Dim szText As String
            szText = String.Empty
            ' LevelName "Bar" and TableText "12" give "Bar - 12"; with only TableText set, the
            ' title is just "12".
            If m_szLevelName IsNot Nothing Then szText = m_szLevelName
            Dim objFont = cFonts.GetFont(TableFontName, TableFontSize, TableFontStyle)
            If TableText.Length > 0 Then
                If szText.Length > 0 Then
                    szText += " - "
                End If
                szText += TableText
            End If


            If Not m_objHeaderBrush Is Nothing Then g.DrawString(szText, objFont, m_objHeaderBrush, objRect, objStringFormat)
            If RightText.Length > 0 Then
                If Not m_objHeaderBrush Is Nothing Then
                    objStringFormat.Alignment = StringAlignment.Far
                    g.DrawString(RightText, objFont, m_objHeaderBrush, objRect, objStringFormat)
                End If
            End If
            objStringFormat.Dispose()
            objStringFormat = Nothing
            objFont.Dispose()
            objFont = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns the foreground colour, or a replacement built from the background when the two are
    ''' too similar. Against black header text, a Color.Black key gives grey 128,128,128 and a
    ''' background of 60,60,60 gives 188,188,188. The result from Color.FromArgb with three
    ''' arguments is fully opaque.
    ''' </summary>
    Private Function FixColour(ByVal objBackCol As Color, ByVal objForeColor As Color) As Color
        Dim iRedTest As Integer
        Dim iGreenTest As Integer
        Dim iBlueTest As Integer
        Dim iBump As Integer

        iRedTest = objBackCol.R
        iRedTest -= objForeColor.R
        iGreenTest = objBackCol.G
        iGreenTest -= objForeColor.G
        iBlueTest = objBackCol.B
        iBlueTest -= objForeColor.B

        iBump = 100

        If iRedTest < 0 Then iRedTest *= -1
        If iGreenTest < 0 Then iGreenTest *= -1
        If iBlueTest < 0 Then iBlueTest *= -1


        ' The foreground is kept unless all three channels differ from the background by less than
        ' 100. Black text on Color.Green (0,128,0) differs by 128 in green, so it is kept. When
        ' the test fails, the result is built from the background channels, each moved half way
        ' round (128 added, wrapped at 255), so every channel then differs by about 128.
        If iRedTest < iBump And iGreenTest < iBump And iBlueTest < iBump Then
            'contrast to low we need to alter something!
            iRedTest = objBackCol.R + 128
            ' Subtracts 255 once the sum reaches 255: 200 + 128 = 328 becomes 73.
            Do Until iRedTest < 255
                iRedTest = iRedTest - 255
            Loop
            iGreenTest = objBackCol.G + 128
            Do Until iGreenTest < 255
                iGreenTest = iGreenTest - 255
            Loop
            iBlueTest = objBackCol.B + 128
            Do Until iBlueTest < 255
                iBlueTest = iBlueTest - 255
            Loop
            'ok filpped
            FixColour = Color.FromArgb(iRedTest, iGreenTest, iBlueTest)

        Else
            FixColour = objForeColor
        End If

    End Function

    ''' <summary>
    ''' Paints in layers, each drawn over the previous one: the header-coloured background (with
    ''' title text in the top band when there is one), then, in info mode, the list panel, scroll
    ''' keys and header keys, then the status keys, and last the list items. The item pass also
    ''' rebuilds m_collSlots and m_iItemsInView.
    ''' </summary>
    Private Sub OnPaintSub(pe As PaintEventArgs)
        Dim x As Integer
        Dim y As Integer
        If m_iTitleHeaderHeight > 0 Then
            Dim objHeaderRect As New Rectangle(0, 0, Me.Width, m_iTitleHeaderHeight)
            PaintHeaderRect(pe.Graphics, objHeaderRect, True)
            objHeaderRect.Y = m_iTitleHeaderHeight
            objHeaderRect.Height = Me.ClientRectangle.Height - m_iTitleHeaderHeight
            PaintHeaderRect(pe.Graphics, objHeaderRect, False)
        Else
            PaintHeaderRect(pe.Graphics, Me.ClientRectangle, False)
        End If
        Dim y2 As Integer
        Dim lColInView As Rectangle
        Dim objKey As CustomJournalKey
        If m_bShowInfo Then
            y2 = m_iTitleHeaderHeight
            ' The list panel starts one third of the way across, to the right of the 2x2 status
            ' grid.
            Dim lX As Integer = CInt(Me.Width / 3)
            If m_bShowHeaders Then
                If Not m_arrCols Is Nothing Then
                    y2 = m_iHeaderHeight + m_iTitleHeaderHeight
                End If
            Else
                y2 = m_iTitleHeaderHeight
            End If
            Dim objItemBrush As New SolidBrush(m_objBackCol)
            ' The panel runs from the third mark to the scroll key strip. At width 600 with
            ' 70-pixel keys, it starts at x 200 and is 600 - 70 - 200 - 2 = 328 wide.
            lColInView = New Rectangle(lX, y2 + 1, Me.ClientRectangle.Width - m_szKeySize - lX - 2, Me.ClientRectangle.Height - (y2 + 2))
            FillRoundedRectangle(objItemBrush, 3, lColInView, pe.Graphics)
            objItemBrush.Dispose()
            If m_bShowScrollKeys Then
                ' The scroll keys, registered in the constructor, each take half the panel height,
                ' stacked against the panel's right edge.
                objKey = m_CollKeys.Item("1")
                objKey.iHeight = CInt(lColInView.Height / 2)
                objKey.iWidth = m_szKeySize
                objKey.ixPos = lColInView.Left + lColInView.Width
                objKey.iyPos = lColInView.Top
                DrawKey(objKey, pe.Graphics)
                objKey = m_CollKeys.Item("2")
                objKey.iHeight = CInt(lColInView.Height / 2)
                objKey.iWidth = m_szKeySize
                objKey.ixPos = lColInView.Left + lColInView.Width
                objKey.iyPos = lColInView.Top + lColInView.Height - objKey.iHeight
                DrawKey(objKey, pe.Graphics)
            End If

            If m_bShowHeaders Then
                Dim X1 As Integer = lX + 1
                Dim HiLightKey As New SolidBrush(m_cHilightForeColour)

                ' Header keys use row 0's widths, which the item pass below overwrites with
                ' measured widths each paint. A key that would run into the scroll key strip is
                ' cut short.
                For y = 0 To m_arrCols(0).lSize.Length - 1
                    Dim lWidth As Integer

                    If Not m_arrCols(0).szHeaderText Is Nothing Then
                        lWidth = m_arrCols(0).lSize(y)
                        If X1 + m_arrCols(0).lSize(y) > Me.Width - m_szKeySize Then
                            lWidth = Me.Width - m_szKeySize - X1
                        End If
                        ' Header key numbers are the column index plus 7, stored as text, so
                        ' OnMouseDown and OnMouseUp can map them back to a column.
                        Dim szKey As String = y + 7
                        If m_CollKeys.ContainsKey(szKey) Then
                            objKey = m_CollKeys.Item(szKey)
                        Else
                            objKey = New CustomJournalKey
                            m_CollKeys.Add(szKey, objKey)
                        End If
                        objKey.szKeyText = m_arrCols(0).szHeaderText(y)
                        objKey.fsThemeColour = System.Drawing.Color.LightGray
                        objKey.bVisible = True
                        objKey.eKeyType = CustomJournalKey.enumButtonType.eHeaderClick
                        objKey.fsTheme = m_Theme
                        objKey.bVisible = True
                        objKey.ixPos = X1
                        ' Header keys sit just below the title band, above the list.
                        objKey.iyPos = m_iTitleHeaderHeight
                        objKey.iHeight = m_iHeaderHeight

                        objKey.iWidth = lWidth
                        objKey.objTextColour = Color.Black
                        DrawKey(objKey, pe.Graphics)
                        X1 += m_arrCols(0).lSize(y)
                    End If

                Next
                HiLightKey.Dispose()
            End If


        End If
        ' Status keys are drawn in every mode, on top of the background.
        For Each objKey In m_arrRects
            DrawKey(objKey, pe.Graphics)
        Next

        'now draw the list
        Dim iHdrX As Integer
        Dim iHdrY As Integer

        ' The item list is drawn only in info mode, starting 3 pixels below the title band or the
        ' header keys.
        If m_bShowInfo Then
            iHdrY = 3
            iHdrX = CInt(Me.Width / 3)

            If m_bShowHeaders Then
                y2 = iHdrY + m_iHeaderHeight + m_iTitleHeaderHeight
            Else
                y2 = iHdrY + m_iTitleHeaderHeight
            End If

            Dim lSlotCount As New RECT_STRUCT
            Dim l As Integer

            m_iItemsInView = 0
            ' Slots from the previous paint are dropped here; a paint outside info mode leaves the
            ' old slots in place.
            m_collSlots = New Collection
            l = 1
            Dim objFont As Font
            Dim sizeH As SizeF
            Dim s As String

            If m_iTopIndex >= 0 Then
                If m_iTopIndex > m_arrItems.Count - 1 Then m_iTopIndex = 0
                Dim htCols As New Hashtable
                If m_arrItems.Count > 0 Then
                    Dim k As Integer
                    Dim j As Integer

                    ' For each item from the top, its slot height is the sum of one "A" height per
                    ' row plus padding. Every cell's text width plus 12 raises the running maximum
                    ' for its column number in htCols. These maxima are written into every row's
                    ' lSize, so a column's width is the widest text among the items already passed
                    ' in this paint.
                    For x = m_iTopIndex To m_arrItems.Count - 1
                        Dim InfoRECord As RoundedListview.RoundedListViewItem
                        InfoRECord = CType(m_arrItems.Item(x), RoundedListview.RoundedListViewItem)
                        If x > m_arrItems.Count - 1 Then Exit For
                        lSlotCount.Height = 0
                        Dim iMaxRows As Integer
                        iMaxRows = InfoRECord.Rows
                        For j = 1 To iMaxRows
                            If InfoRECord.RowFontSize(j) > 0 Then
                                objFont = cFonts.GetFont(TableFontName, InfoRECord.RowFontSize(j), TableFontStyle)
                            Else
                                objFont = cFonts.GetFont(TableFontName, TableFontSize, TableFontStyle)
                            End If
                            sizeH = pe.Graphics.MeasureString("A", objFont)
                            lSlotCount.Height += sizeH.Height
                            If m_arrCols IsNot Nothing Then

                                ' VB evaluates For loop bounds once, so reusing iMaxRows for the
                                ' column count does not change how many rows the outer loop
                                ' visits.
                                iMaxRows = m_arrCols(j - 1).lSize.Length
                                For k = 1 To iMaxRows
                                    s = InfoRECord.Item(k, j)
                                    sizeH = pe.Graphics.MeasureString(s, objFont)
                                    sizeH.Width += 12
                                    Dim iWidth As Integer = 0
                                    If htCols.ContainsKey(k) Then
                                        iWidth = CInt(htCols.Item(k))
                                    Else
                                        iWidth = 0
                                    End If
                                    If iWidth < sizeH.Width Then iWidth = CInt(sizeH.Width)

                                    If htCols.ContainsKey(k) Then
                                        htCols.Remove(k)
                                    End If
                                    htCols.Add(k, iWidth)
                                Next
                            End If
                            objFont.Dispose()
                            objFont = Nothing
                        Next
                        iMaxRows = InfoRECord.Rows
                        For j = 1 To iMaxRows
                            If Not m_arrCols Is Nothing Then

                                iMaxRows = m_arrCols(j - 1).lSize.Length

                                For k = 1 To iMaxRows
                                    Dim iWidth As Integer
                                    If htCols.ContainsKey(k) Then
                                        iWidth = CInt(htCols.Item(k))
                                    End If
                                    m_arrCols(j - 1).lSize(k - 1) = iWidth
                                Next
                            End If
                        Next

                        lSlotCount.Height += m_ItemPadding
                        lSlotCount.Width = Me.Width - (m_szKeySize + 1) - iHdrX


                        ' Stops before an item whose slot would cross the bottom margin: at height
                        ' 200, a slot of 20 starting at 180 ends at 200, which is past 194, so it
                        ' is not drawn.
                        If y2 + lSlotCount.Height > Me.Height - iHdrY * 2 Then Exit For
                        lSlotCount.x = iHdrX
                        lSlotCount.y = y2
                        lSlotCount.ItemIndex = x
                        ' Slots are keyed by their 1-based position on screen, the same number
                        ' passed to DrawItem.
                        m_collSlots.Add(lSlotCount, CStr(l))


                        ' In multi-select mode highlighting follows each item's Selected flag;
                        ' otherwise only the item at the selection index is highlighted.
                        If m_bMultiSelectMode Then
                            If InfoRECord.Selected Then
                                DrawItem(iHdrX, pe.Graphics, l, DrawState.DrawHilight)
                            Else
                                DrawItem(iHdrX, pe.Graphics, l, DrawState.DrawNormal)
                            End If
                        Else
                            If m_iCurrentSelected = x Then
                                DrawItem(iHdrX, pe.Graphics, l, DrawState.DrawHilight)
                            Else
                                DrawItem(iHdrX, pe.Graphics, l, DrawState.DrawNormal)
                            End If
                        End If
                        m_iItemsInView += 1
                        l += 1
                        y2 += lSlotCount.Height
                        If y2 > Me.Height - iHdrY * 2 Then Exit For
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any exception while painting is swallowed, leaving whatever was drawn so far on screen.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal pe As PaintEventArgs)
        Try
            OnPaintSub(pe)
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Returns the widest measured text, in pixels, of 1-based column iCol across every row of
    ''' every item. It returns 0 for an empty list or when no Graphics can be created.
    ''' </summary>
    Private Function MaxColWidth(ByVal iCol As Integer) As Integer
        Dim iMaxWidth As Integer = 0
        Dim lSlotCount As RECT_STRUCT
        Dim l As Integer
        Dim objFont As Font
        Dim sizeH As SizeF
        Dim s As String = String.Empty
        Dim objGraphs As Graphics
        Try
            objGraphs = CreateGraphics()
        Catch ex As Exception
            objGraphs = Nothing
        End Try
        If objGraphs IsNot Nothing Then
            For Each objInfoRECord As RoundedListview.RoundedListViewItem In m_arrItems
                lSlotCount.Height = 0
                For l = 1 To objInfoRECord.Rows
                    s = objInfoRECord.Item(iCol, l)
                    If objInfoRECord.RowFontSize(l) > 0 Then
                        objFont = cFonts.GetFont(TableFontName, objInfoRECord.RowFontSize(l), TableFontStyle)
                    Else
                        objFont = cFonts.GetFont(TableFontName, TableFontSize, TableFontStyle)
                    End If
                    sizeH = objGraphs.MeasureString(s, objFont)
                    If sizeH.Width > iMaxWidth Then
                        iMaxWidth = CInt(sizeH.Width)
                    End If
                    objFont.Dispose()
                    objFont = Nothing
                Next
            Next

            objGraphs.Dispose()
            objGraphs = Nothing

        End If

        Return iMaxWidth
    End Function

    ''' <summary>
    ''' Turns on double-buffered painting, lays out the status keys and measures the font before
    ''' registering scroll keys 1 and 2 with their arrow images. An image that fails to load stays
    ''' Nothing and its key is registered without one.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.Selectable, True)
        CalcRects()
        CalcSize()
        Dim objUp As Bitmap = Nothing
        Dim objDwn As Bitmap = Nothing
        Try
            objUp = cImageCache.LoadResource(My.Resources.Up)
        Catch ex As Exception

        End Try
        Try
            objDwn = cImageCache.LoadResource(My.Resources.Down)
        Catch ex As Exception

        End Try

        InitKey(1, Color.LightGray, True, CustomJournalKey.enumButtonType.eScrollUp, String.Empty, Me.ForeColor, objUp)
        InitKey(2, Color.LightGray, True, CustomJournalKey.enumButtonType.eScrollDown, String.Empty, Me.ForeColor, objDwn)

    End Sub
    ''' <summary>
    ''' Measures "A" in the current table font into m_objSize; if no Graphics can be created, the
    ''' previous size is kept.
    ''' </summary>
    Private Sub CalcSize()
        Dim objGraph As Graphics
        Try
            objGraph = CreateGraphics()
        Catch ex As Exception
            objGraph = Nothing
        End Try

        If objGraph IsNot Nothing Then
            Dim objFont As Font = cFonts.GetFont(TableFontName, TableFontSize, TableFontStyle)
            m_objSize = objGraph.MeasureString("A", objFont)
            objGraph.Dispose()
            objGraph = Nothing
            If objFont IsNot Nothing Then
                objFont.Dispose()
                objFont = Nothing
            End If
        End If

    End Sub
    ''' <summary>
    ''' Finds the slot under the pointer from the last paint, excluding the scroll key strip and
    ''' slot borders, selects its item and raises OnItemDoubleClicked. An exception while handling
    ''' one slot is ignored and the search moves on to the next.
    ''' </summary>
    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)

        If Not m_MouseEventsDisabled Then
            If m_collSlots IsNot Nothing Then

                For i = 1 To m_collSlots.Count
                    Dim lSlot As RECT_STRUCT
                    Try
                        lSlot = CType(m_collSlots.Item(i), RECT_STRUCT)
                        If e.X > lSlot.x And e.X < (Me.Width - m_szKeySize) And e.Y > lSlot.y And e.Y < lSlot.y + lSlot.Height Then
                            m_iCurrentSelected = lSlot.ItemIndex
                            Dim Item As RoundedListview.RoundedListViewItem
                            Item = m_arrItems(m_iCurrentSelected)
                            If Not m_BeepDisabled Then Sounds.DoClick()
                            RaiseEvent OnItemDoubleClicked(Me, New TablePlanKeyEventArgs(Item))
                            Exit For
                        End If
                    Catch ex As Exception

                    End Try
                Next
            End If
        End If

    End Sub
    ''' <summary>
    ''' Looks only at the first item flagged SelectAllItem. If that item is toggled on, every other
    ''' non-SelectAll item is returned regardless of its own state. If it is off, or no such item
    ''' exists, only items whose ToggleState is on are returned.
    ''' </summary>
    Public Function GetSelectedToggledItems() As ArrayList
        Dim tItem As RoundedListview.RoundedListViewItem
        Dim ArrResults As New ArrayList
        Dim bSelectAll As Boolean
        For Each tItem In Items
            If tItem.SelectAllItem Then
                If Not tItem.ToggleState Then
                    Exit For
                Else
                    bSelectAll = True
                    Exit For
                End If
            End If
        Next
        If bSelectAll Then
            For Each tItem In Items
                If Not tItem.SelectAllItem Then
                    ArrResults.Add(tItem)
                End If
            Next
        Else
            For Each tItem In Items
                If tItem.ToggleState Then ArrResults.Add(tItem)
            Next
        End If
        Return ArrResults
    End Function


    ''' <summary>
    ''' A left press goes through three stages: status keys take the pressed state, an item in a
    ''' slot is selected and ItemClicked is raised, and a numbered key is pressed and acted on at
    ''' once. Numbered keys are checked only once m_collSlots exists, that is after a paint with
    ''' ShowInfo on.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If Not m_MouseEventsDisabled Then
            Focus()
            m_szSearchChars = String.Empty

            If e.Button = MouseButtons.Left Then

                Dim Item As RoundedListview.RoundedListViewItem = Nothing
                Dim y As Integer
                Dim lSlot As RECT_STRUCT
                Dim objButton As CustomJournalKey
                Dim bHit As Boolean = False
                For Each objButton In m_arrRects
                    ' Comparisons are strict, so a press on a key's exact border counts as outside
                    ' it.
                    If e.X > objButton.ixPos And e.X < objButton.ixPos + objButton.iWidth And e.Y > objButton.iyPos And e.Y < objButton.iyPos + objButton.iHeight Then
                        If objButton.fsState <> Theme.States.MouseDown Then
                            objButton.fsState = Theme.States.MouseDown
                            bHit = True
                        End If
                    Else
                        If objButton.fsState <> Theme.States.Normal Then
                            objButton.fsState = Theme.States.Normal
                            bHit = True
                        End If

                    End If
                Next
                ' Repaints only when a status key changed state.
                If bHit Then SafeInvalidate()
                If Not m_collSlots Is Nothing Then
                    Dim l As Integer = m_collSlots.Count
                    For y = 1 To l
                        lSlot = CType(m_collSlots.Item(y), RECT_STRUCT)
                        ' An item is hit between its slot's left edge and the scroll key strip,
                        ' and strictly inside its top and bottom.
                        If e.X > lSlot.x And e.X < (Me.Width - m_szKeySize) And e.Y > lSlot.y And e.Y < lSlot.y + lSlot.Height Then
                            m_iCurrentSelected = lSlot.ItemIndex
                            Try
                                Item = m_arrItems.Item(m_iCurrentSelected)
                            Catch ex As Exception
                                Item = Nothing
                            End Try

                            If Not Item Is Nothing Then
                                If MultiToggleMode AndAlso Not Item Is Nothing Then
                                    KeyListLogic.ToggleItem(Item, Items)
                                End If

                                ' In multi-select mode a click flips the item's flag; otherwise it
                                ' sets the flag without clearing other items.
                                If m_bMultiSelectMode Then
                                    Item.Selected = Not Item.Selected
                                Else
                                    Item.Selected = True
                                End If

                                SafeInvalidate()
                                Try
                                    Item = CType(m_arrItems.Item(m_iCurrentSelected), RoundedListview.RoundedListViewItem)
                                Catch ex As Exception
                                    Item = Nothing
                                End Try
                                If Item Is Nothing Then Exit For
                                If Not m_BeepDisabled Then Sounds.DoClick()
                                RaiseEvent ItemClicked(Me, New TablePlanKeyEventArgs(Item))
                                Exit For
                            End If
                        End If
                    Next
                    ' Keys are stored by their number as text: "1" and "2" scroll, "7" and up are
                    ' the column headers.
                    For Each szKey As String In m_CollKeys.Keys
                        ' Key text is turned back into its number; for a header key, m_iCurrCol -
                        ' 6 in OnMouseUp is its column.
                        y = CInt(szKey)
                        If m_CollKeys.ContainsKey(szKey) Then
                            Dim objKey As CustomJournalKey = m_CollKeys.Item(szKey)
                            If e.X > objKey.ixPos And e.X < objKey.ixPos + objKey.iWidth And e.Y > objKey.iyPos And e.Y < objKey.iyPos + objKey.iHeight Then
                                m_iCurrCol = y
                                objKey.fsState = Theme.States.MouseDown
                                m_bMouseDown = True
                                m_objRepeatKey = objKey
                                SafeInvalidate()
                                If Not m_BeepDisabled Then Sounds.DoClick()
                                ' The action runs once on the press; only scroll up and down are
                                ' repeated by the timer.
                                Select Case m_objRepeatKey.eKeyType
                                    Case CustomJournalKey.enumButtonType.eScrollDown
                                        ScrollDOWN()
                                    Case CustomJournalKey.enumButtonType.eScrollUp
                                        ScrollUP()
                                    Case CustomJournalKey.enumButtonType.ePageUP
                                        PageUP()
                                    Case CustomJournalKey.enumButtonType.ePageDown
                                        PageDOWN()
                                End Select
                                m_RepeatTimer.Interval = 500
                                m_RepeatTimer.Enabled = True
                                ' Only the first key hit is handled.
                                Exit Sub
                            End If
                        End If
                    Next
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Raises OnButton for a status key released while it is still pressed, then returns every
    ''' status key to normal. A header key released over itself sorts the list, but only when
    ''' headers are shown and the selection index refers to an item. Any held repeat key is released
    ''' and the timer stopped.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        If Not m_MouseEventsDisabled Then
            Dim objButton As CustomJournalKey
            Dim bHit As Boolean = False


            For Each objButton In m_arrRects
                If e.X > objButton.ixPos And e.X < objButton.ixPos + objButton.iWidth And e.Y > objButton.iyPos And e.Y < objButton.iyPos + objButton.iHeight Then

                    If objButton.fsState = Theme.States.MouseDown Then
                        If Not m_BeepDisabled Then Sounds.DoClick()

                        RaiseEvent OnButton(Me, New TablePlanKeyEventArgs(objButton))
                    End If
                End If
                If objButton.fsState <> Theme.States.Normal Then
                    objButton.fsState = Theme.States.Normal
                    bHit = True
                End If
            Next
            If bHit Then SafeInvalidate()

            If m_iCurrCol > 0 Then
                Dim szKey As String
                ' The number is turned back into the key text used in m_CollKeys.
                szKey = m_iCurrCol
                If m_CollKeys.ContainsKey(szKey) Then
                    Dim objKey As CustomJournalKey = m_CollKeys.Item(szKey)

                    If e.X > objKey.ixPos And e.X < objKey.ixPos + objKey.iWidth And e.Y > objKey.iyPos And e.Y < objKey.iyPos + objKey.iHeight Then
                        Select Case objKey.eKeyType
                            Case CustomJournalKey.enumButtonType.eHeaderClick
                                If m_bShowHeaders Then

                                    Dim objSelectedItem As RoundedListview.RoundedListViewItem
                                    Try
                                        objSelectedItem = m_arrItems.Item(m_iCurrentSelected)
                                    Catch ex As Exception
                                        objSelectedItem = Nothing
                                    End Try
                                    If objSelectedItem IsNot Nothing Then


                                        Dim objItem As New RoundedListview.RoundedListViewItem

                                        ' Key "8" maps to column 2. A column never sorted before
                                        ' reads as ascending, so its first click sorts descending.
                                        If Me.LastSortOrder(m_iCurrCol - 6) = RoundedListview.RoundedListViewItem.eSortOrder.eSortAssending Then
                                            objItem.SortOrder = RoundedListview.RoundedListViewItem.eSortOrder.eSortDecending
                                            Me.LastSortOrder(m_iCurrCol - 6) = RoundedListview.RoundedListViewItem.eSortOrder.eSortDecending

                                        Else
                                            objItem.SortOrder = RoundedListview.RoundedListViewItem.eSortOrder.eSortAssending
                                            Me.LastSortOrder(m_iCurrCol - 6) = RoundedListview.RoundedListViewItem.eSortOrder.eSortAssending
                                        End If
                                        objItem.SortCol = m_iCurrCol - 6

                                        ' The new item carries SortCol and SortOrder and is passed
                                        ' to ArrayList.Sort as the comparer.
                                        m_arrItems.Sort(objItem)
                                    End If
                                End If

                        End Select
                    End If
                    objKey.fsState = Theme.States.Normal
                    SafeInvalidate()
                End If

                m_bMouseDown = False
            End If

            ' Releasing the key ends the auto-repeat and resets the interval for the next press.
            If Not m_objRepeatKey Is Nothing Then
                m_objRepeatKey = Nothing
                m_RepeatTimer.Interval = 500
                m_RepeatTimer.Enabled = False
            End If

        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through Invoke when needed, then repaints only when
    ''' KeyListLogic.ScrollUp returns True.
    ''' </summary>
    Public Sub ScrollUP()
        If InvokeRequired Then
            Dim d As New DelegateScrollup(AddressOf ScrollUP)
            Try
                Invoke(d)
            Catch ex As Exception

            End Try
        Else
            If KeyListLogic.ScrollUp(m_iTopIndex, m_iCurrentSelected) Then SafeInvalidate()
        End If
    End Sub
    Delegate Sub DelegateScrollup()
    ''' <summary>
    ''' Pages using the visible count from the last paint as the page size.
    ''' </summary>
    Public Sub PageUP()
        If InvokeRequired Then
            Dim d As New DelegateScrollup(AddressOf PageUP)
            Try
                Invoke(d)
            Catch ex As Exception

            End Try
        Else
            If KeyListLogic.PageUp(m_iTopIndex, m_iCurrentSelected, m_iItemsInView) Then SafeInvalidate()
        End If
    End Sub
    ''' <summary>
    ''' Finds the selection's 1-based position among the visible slots: with slots for items 4, 5
    ''' and 6 and item 5 selected, i is 2. If the selection is not visible, i ends one past the slot
    ''' count. This needs m_collSlots from a prior paint.
    ''' </summary>
    Public Sub ScrollDOWN()
        If InvokeRequired Then
            Dim d As New DelegateScrollDown(AddressOf ScrollDOWN)
            Try
                Invoke(d)
            Catch ex As Exception

            End Try
        Else
            Dim i As Integer = 1
            For Each objItem As Object In m_collSlots
                If CType(objItem, RECT_STRUCT).ItemIndex = m_iCurrentSelected Then Exit For
                i += 1
            Next
            If KeyListLogic.ScrollDown(m_iTopIndex, m_iCurrentSelected, i, m_iItemsInView, m_arrItems.Count) Then SafeInvalidate()

        End If
    End Sub

    Delegate Sub DelegateScrollDown()
    ''' <summary>
    ''' Pages down using the last paint's visible count and the total item count as limits.
    ''' </summary>
    Public Sub PageDOWN()
        If InvokeRequired Then
            Dim d As New DelegateScrollDown(AddressOf PageDOWN)
            Try
                Invoke(d)
            Catch ex As Exception

            End Try
        Else
            If KeyListLogic.PageDown(m_iTopIndex, m_iCurrentSelected, m_iItemsInView, m_arrItems.Count) Then SafeInvalidate()
        End If
    End Sub
    ''' <summary>
    ''' Registers a numbered key in m_CollKeys with the control's current theme.
    ''' </summary>
    Public Sub InitKey(ByVal iCol As Integer, ByVal cColour As Color, ByVal bVisible As Boolean, ByVal eType As CustomJournalKey.enumButtonType, ByVal szText As String, ByVal objTextColor As Color, Optional ByVal objImage As Image = Nothing)
        CustomJournalKey.InitKey(m_CollKeys, iCol, cColour, bVisible, eType, szText, m_Theme, objTextColor, objImage)
    End Sub
    ''' <summary>
    ''' Repeats the held scroll key, then shortens the interval through
    ''' CustomJournalKey.RepeatFaster.
    ''' </summary>
    Private Sub m_RepeatTimer_Tick(sender As Object, e As EventArgs) Handles m_RepeatTimer.Tick
        If m_objRepeatKey Is Nothing Then Exit Sub

        Select Case m_objRepeatKey.eKeyType
            Case CustomJournalKey.enumButtonType.eScrollUp
                ScrollUP()
            Case CustomJournalKey.enumButtonType.eScrollDown
                ScrollDOWN()
        End Select
        ' Each repeat tick halves the interval down to 20 ms. Page keys never repeat because only
        ' the scroll key types are handled here.
        CustomJournalKey.RepeatFaster(m_RepeatTimer)
    End Sub
    Private Sub CustomJournal_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Status key layout depends on width and height, so it is redone on every resize.
        CalcRects()
        Dim iHeight As Single
        iHeight = (Me.Height - m_iTitleHeaderHeight) / 2
        ' The scroll key size is capped at half the height below the title band. Height 130 with a
        ' title of 30 gives 50, and a control that grows again gets the default size back.
        m_szKeySize = DEFAULT_KEYSIZE
        If iHeight < m_szKeySize Then m_szKeySize = CInt(iHeight)
    End Sub


    ''' <summary>
    ''' Event data for the three events: the item constructor is used by ItemClicked and
    ''' OnItemDoubleClicked, the key constructor by OnButton. The property not set by the
    ''' constructor used stays Nothing.
    ''' </summary>
    Public Class TablePlanKeyEventArgs
        Inherits EventArgs
        Dim m_objItem As RoundedListview.RoundedListViewItem
        Dim m_ObjKey As CustomJournalKey
        Public ReadOnly Property ListViewItem As RoundedListview.RoundedListViewItem

            Get
                Return m_objItem
            End Get
        End Property
        Public ReadOnly Property ButtonItem As CustomJournalKey
            Get
                Return m_ObjKey
            End Get
        End Property
        Public Sub New(objItem As RoundedListview.RoundedListViewItem)
            m_objItem = objItem
        End Sub
        Public Sub New(objKey As CustomJournalKey)
            m_ObjKey = objKey
        End Sub
    End Class

End Class
End Namespace
