' Implements a Windows Forms list control that holds multi-row items, an optional footer item,
' column widths and several timers for key repeat, flashing lines and kinetic scrolling. Items are
' added to two lists at once, m_arrItems and m_arrCopyItems, and removed from both together.
' Property setters and scroll methods change state and then repaint through SafeInvalidate, which
' marshals the repaint onto the control's own thread. AutoSetColWidths measures header and cell
' text with the control's Graphics and then hands the widest column count to SizeToCols. Dispose
' stops and releases the timers and the offscreen bitmap.
Namespace CustomControl
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class RoundedListview
    Inherits System.Windows.Forms.Control

    Private components As System.ComponentModel.IContainer
    Private m_collSlots As Collection
    ''' <summary>
    ''' Index of the selected item; AddItem treats -1 as no selection and moves it to 0 when an item
    ''' is added.
    ''' </summary>
    Private m_iCurrentSelected As Integer
    Private m_iResizeColNo As Integer
    Private m_iItemsInView As Integer
    Private m_bWantGraphicToggle As Boolean
    Private m_lMaxDispItems As Integer
    Private m_objFooterItem As RoundedListViewItem
    ''' <summary>
    ''' Offscreen bitmap released in Dispose whether or not disposing is True.
    ''' </summary>
    Private m_bmpOffscreen As Bitmap
    Private m_objSize As SizeF
    Private m_bMultiToggleMode As Boolean
    Private m_szToggleOn As String
    Private m_szToggleOff As String
    Private m_szDefaultFontName As String

    ''' <summary>
    ''' These images are Shared, so every instance of the control sees the same image objects; each
    ''' starts as Nothing.
    ''' </summary>
    Private Shared m_objUpArrow1 As Image = Nothing
    Private Shared m_objUpArrow2 As Image = Nothing
    Private Shared m_objChecked As Image = Nothing
    Private Shared m_objUnChecked As Image = Nothing
    Private Shared m_objMinusSign As Image = Nothing
    Private Shared m_objPlusSign As Image = Nothing
    Private Shared m_objDownArrow1 As Image = Nothing
    Private Shared m_objDownArrow2 As Image = Nothing


    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Each timer is disabled before it is disposed and its field is set to Nothing, so a
        ' second Dispose call finds nothing left to release.
        If Not (m_RepeatTimer Is Nothing) Then
            m_RepeatTimer.Enabled = False
            m_RepeatTimer.Dispose()
            m_RepeatTimer = Nothing
        End If

        If Not (m_FlashTimer Is Nothing) Then
            m_FlashTimer.Enabled = False
            m_FlashTimer.Dispose()
            m_FlashTimer = Nothing
        End If

        If Not (m_collSlots Is Nothing) Then
            m_collSlots.Clear()
            m_collSlots = Nothing
        End If

        If Not (m_ScrollTimer Is Nothing) Then
            m_ScrollTimer.Enabled = False
            m_ScrollTimer.Dispose()
            m_ScrollTimer = Nothing
        End If

        If Not (m_bmpOffscreen Is Nothing) Then
            m_bmpOffscreen.Dispose()
            m_bmpOffscreen = Nothing
        End If

        ' Only the designer container depends on the disposing flag; the timers, slot collection
        ' and bitmap are released on both paths.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub


#Region "Component Designer generated code"

    'Required by the Component Designer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub 'InitializeComponent

#End Region

    <System.ComponentModel.DefaultValue(True)>
    Public Property AllowSort As Boolean
        Get
            Return m_bAllowSort
        End Get
        Set(value As Boolean)
            m_bAllowSort = value
        End Set
    End Property

    Public Property NoRecordsText As String
        Get
            ' Returns an empty string rather than Nothing, so callers can use the text without a
            ' null check.
            If m_szNoRecordsText IsNot Nothing Then
                Return m_szNoRecordsText
            End If
            Return String.Empty
        End Get
        Set(ByVal value As String)
            ' An unchanged value returns early and skips the repaint.
            If m_szNoRecordsText = value Then Exit Property
            m_szNoRecordsText = value
            SafeInvalidate()
        End Set
    End Property

    <System.ComponentModel.DefaultValue(False)>
    Public Property EnableKineticScroll As Boolean
        Get
            Return m_bEnableKineticScroll
        End Get
        Set(value As Boolean)
            m_bEnableKineticScroll = value
        End Set
    End Property

    Private ReadOnly Property DEFAULT_KEYSIZE As Integer
        Get
            ' Lazily defaults the key size to 60 whenever the stored value is below 1, including
            ' zero and negatives.
            If m_iDefault_KeySize < 1 Then
                m_iDefault_KeySize = 60
            End If
            Return m_iDefault_KeySize
        End Get
    End Property

    Private m_objRepeatKey As CustomJournalKey

    Public Event OnButton As OnButtonEventHandler
    Public Event ItemClicked As ItemClickedEventHandler
    Public Event OnItemDoubleClicked As OnItemDoubleClickedEventHandler
    Public Event OnOkPressed As OnOkPressedEventHandler
    Public Event OnCancelPressed As OnCancelPressedEventHandler
    Public Event OnItemSelChanged As OnItemSelChangedEventHandler
    Public Event OnSort As OnSortEventHandler
    Public Event OnItemQtyChanged As OnItemQtyChangedEventHandler


    Private m_bShowOKCancelKeys As Boolean
    Private m_bShowHeaders As Boolean
    Private m_bShowFooters As Boolean
    Private m_dtDue As Date
    Private m_iLastTickCount As Integer

    Private m_arrCols() As cExtendedListColoum
    Private m_eLastSortOrder() As RoundedListViewItem.eSortOrder

    Public Property SearchCol As Integer
        Get
            Return m_lSearchCol
        End Get
        Set(value As Integer)
            If m_lSearchCol <> value Then
                m_lSearchCol = value
            End If
        End Set
    End Property

    Public Property HeaderHeight As Integer
        Get
            Return m_iHeaderHeight
        End Get
        Set(value As Integer)
            If m_iHeaderHeight <> value Then
                m_iHeaderHeight = value
                ' Assigning -1 asks for a measured height: the height of "X" in the current Font
                ' plus 2. For example, a measured height of 15.3 gives CInt(17.3) = 17. If no
                ' Graphics can be created, the value stays -1.
                If m_iHeaderHeight = -1 Then
                    Dim oG As Graphics
                    Try
                        oG = CreateGraphics()
                    Catch ex As Exception
                        oG = Nothing
                    End Try
                    If oG IsNot Nothing Then
                        Dim objSize As SizeF
                        objSize = oG.MeasureString("X", Font)
                        m_iHeaderHeight = CInt(objSize.Height + 2)
                        oG.Dispose()
                        oG = Nothing
                    End If
                End If
            End If
        End Set
    End Property

    <System.ComponentModel.DefaultValue(False)>
    Public Property ShowHeaders As Boolean
        Get
            Return m_bShowHeaders
        End Get
        Set(value As Boolean)
            m_bShowHeaders = value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(False)>
    Public Property ShowFooters As Boolean
        Get
            Return m_bShowFooters
        End Get
        Set(value As Boolean)
            ' Changing the flag resets m_iFooterHeight to -1; setting the same value leaves it
            ' alone.
            If value <> m_bShowFooters Then
                m_iFooterHeight = -1
                m_bShowFooters = value
            End If
        End Set
    End Property

    Public Property AllowHilightItem As Boolean
        Get
            Return m_bAllowHilightItem
        End Get
        Set(value As Boolean)
            m_bAllowHilightItem = value
        End Set
    End Property

    Public Property BeepDisabled As Boolean
        Get
            Return m_BeepDisabled
        End Get
        Set(value As Boolean)
            m_BeepDisabled = value
        End Set
    End Property

    Public Property ButtonTheme As fsButton.Themes
        Get
            Return m_eButtonTheme
        End Get
        Set(value As fsButton.Themes)
            m_eButtonTheme = value
        End Set
    End Property

    Public Property ItemPadding As Integer
        Get
            Return m_ItemPadding
        End Get
        Set(value As Integer)
            If m_ItemPadding <> value Then
                m_ItemPadding = value
                ' As in ShowFooters, a new padding value resets m_iFooterHeight to -1.
                m_iFooterHeight = -1
            End If
        End Set
    End Property

    Protected Overrides Sub OnMouseWheel(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseWheel(e)

        ' A negative wheel delta, from rolling the wheel toward the user, scrolls down; zero or
        ' positive scrolls up.
        If e.Delta < 0 Then
            ScrollDOWN(True)
        Else
            ScrollUP(True)
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Drag scrolling only runs while the button is held and a drag origin above 0 has been
        ' recorded.
        If m_bMouseDown = True AndAlso m_objMouseScroll.m_OrigY > 0 Then
            m_objMouseScroll.m_lDiff = e.Y - m_objMouseScroll.m_OrigY
            ' The difference is stored as a positive distance, and the direction goes in
            ' m_bMoveUp: moving the pointer down the control sets it True.
            If m_objMouseScroll.m_lDiff < 0 Then
                m_objMouseScroll.m_bMoveUp = False
                m_objMouseScroll.m_lDiff *= -1
            Else
                m_objMouseScroll.m_bMoveUp = True
            End If
            If EnableKineticScroll = True Then
                If m_objMouseScroll.m_lDiff > 3 Then
                    m_ScrollTimer.Enabled = True
                    ' The timer interval shrinks as the drag grows: 30 pixels gives 3 / 30 * 1000
                    ' = 100 ms, and 4 pixels gives 750 ms. A drag of 3 pixels or less clears the
                    ' distance and stops the timer.
                    m_ScrollTimer.Interval = CInt(3 / m_objMouseScroll.m_lDiff * 1000)
                Else
                    m_objMouseScroll.m_lDiff = 0
                    m_ScrollTimer.Enabled = False
                End If
            End If
        End If
    End Sub

    Public Sub ScrollToTop()
        ' The drag origin is cleared only after a mouse-up has been recorded, so a drag still in
        ' progress keeps its origin.
        If m_objMouseScroll.m_bMouseUP = True Then
            m_objMouseScroll.m_OrigY = 0
            m_objMouseScroll.m_bMouseUP = False
        End If
        m_objMouseScroll.m_lDiff = 0
        m_ScrollTimer.Enabled = False
        m_iTopIndex = 0
        m_iCurrentSelected = 0
        SafeInvalidate()
    End Sub

    Public Sub SafeInvalidate()
        Dim dl As DelegateInvalidate

        ' When called from another thread, the method re-invokes itself on the control's thread.
        ' Any exception from Invoke is ignored, so a call that cannot be marshalled simply does
        ' not repaint.
        If Me.InvokeRequired Then
            dl = New DelegateInvalidate(AddressOf SafeInvalidate)
            Try
                Invoke(dl)
            Catch ex As Exception
            End Try
        Else
            Invalidate()
        End If
    End Sub

    Public Sub SafeSetVisible(ByVal bVisible As Boolean)
        Dim dl As DelegateSetVisible

        ' Uses the same marshalling as SafeInvalidate, passing the flag in an object array.
        ' Exceptions are swallowed, and the visibility is then left unchanged.
        If Me.InvokeRequired Then
            dl = New DelegateSetVisible(AddressOf SafeSetVisible)
            Try
                Invoke(dl, New Object() {bVisible})
            Catch ex As Exception
            End Try
        Else
            Visible = bVisible
        End If
    End Sub

    Public Sub AutoSetColWidths()
        Dim lCount As Integer
        Dim lCount2 As Integer
        Dim oFont As Font
        Dim objItem As RoundedListViewItem
        Dim objSize As SizeF
        Dim oG As Graphics

        ' First zeroes every width whose index is not in m_arrFixedColWidth, in every row layout,
        ' so widths can only grow from measured text. If CreateGraphics then fails, those widths
        ' stay at zero.
        For lCount = 0 To m_arrCols.Length - 1
            For lCount2 = 0 To m_arrCols(lCount).arrSize.Length - 1
                If m_arrFixedColWidth.ContainsKey(lCount2) = False Then
                    m_arrCols(lCount).arrSize(lCount2) = 0
                End If
            Next lCount2
        Next lCount

        Try
            oG = CreateGraphics()
        Catch ex As Exception
            oG = Nothing
        End Try

        If oG Is Nothing = False Then
            If ShowHeaders Then
                oFont = cFonts.GetFont(DefaultFontName, DefaultFontSize, FontStyle.Bold)
                ' Header texts come only from the first row layout and are measured in bold at the
                ' default size.
                For lCount2 = 0 To m_arrCols(0).szHeaderText.Length - 1
                    objSize = oG.MeasureString(m_arrCols(0).szHeaderText(lCount2), oFont)
                    ' A width is raised only when the text is wider than the stored value, and 8
                    ' pixels of padding are added. For example, 40 stored as 48 is kept for a
                    ' later 45-wide text and replaced by 58 for a 50-wide text.
                    If m_arrFixedColWidth.ContainsKey(lCount2) = False AndAlso m_arrCols(0).arrSize(lCount2) < objSize.Width Then m_arrCols(0).arrSize(lCount2) = objSize.Width + 8
                Next lCount2
                oFont.Dispose()
                oFont = Nothing
            End If

            For Each objItem In m_arrItems
                For lCount = 1 To objItem.Rows
                    ' Each item row uses its own font size when positive, otherwise
                    ' DefaultFontSize.
                    If objItem.RowFontSize(lCount) > 0 Then
                        oFont = cFonts.GetFont(DefaultFontName, objItem.RowFontSize(lCount), Font.Style)
                    Else
                        oFont = cFonts.GetFont(DefaultFontName, DefaultFontSize, Font.Style)
                    End If
                    ' Cells are numbered from 1, so cell n of row r updates m_arrCols(r -
                    ' 1).arrSize(n - 1); the fixed-width check uses the same zero-based index.
                    For lCount2 = 1 To objItem(lCount)
                        If m_arrFixedColWidth.ContainsKey(lCount2 - 1) = False Then
                            Dim szData As String = Nothing
                            ' Bitmap cells are not measured. A cell that cannot be turned into a
                            ' string leaves szData as Nothing and is skipped.
                            If TypeOf (objItem(lCount2, lCount)) Is Bitmap = False Then
                                Try
                                    szData = objItem(lCount2, lCount)
                                Catch ex As Exception
                                    szData = Nothing
                                End Try
                            End If
                            If szData IsNot Nothing Then
                                objSize = oG.MeasureString(szData, oFont)
                                If m_arrCols(lCount - 1).arrSize(lCount2 - 1) < objSize.Width Then
                                    m_arrCols(lCount - 1).arrSize(lCount2 - 1) = objSize.Width + 8
                                End If
                            End If
                        End If
                    Next lCount2

                    oFont.Dispose()
                    oFont = Nothing
                Next lCount
            Next objItem

            Dim lMaxCols As Integer
            lMaxCols = 0
            ' Finds the largest cell count in any row of any item. For example, rows with 2, 5 and
            ' 3 cells give 5.
            For Each objItem In m_arrItems
                Dim lCount3 As Integer
                lCount3 = objItem.Rows
                For lCount = 1 To lCount3
                    Dim lCount4 As Integer
                    lCount4 = objItem(lCount)
                    For lCount2 = 1 To lCount4
                        If lMaxCols < lCount2 Then lMaxCols = lCount2
                    Next lCount2
                Next lCount
            Next

            ' A positive m_iSizeToCol overrides the measured maximum column count.
            If m_iSizeToCol > 0 Then
                Me.SizeToCols(m_iSizeToCol)
            Else
                Me.SizeToCols(lMaxCols)
            End If

            oG.Dispose()
            oG = Nothing
        End If
    End Sub

    Public Property SelectedIndex As Integer
        Get
            Return m_iCurrentSelected
        End Get
        Set(value As Integer)
            ' Every assignment repaints, even when the value is unchanged.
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

    Public Property ShowOkCancelKeys As Boolean
        Get
            Return m_bShowOKCancelKeys
        End Get
        Set(value As Boolean)
            m_bShowOKCancelKeys = value
        End Set
    End Property

    Public Sub RemoveItem(ByVal objItem As RoundedListViewItem)
        ' Each removal has its own Try, so a failure on the copy list still lets the main list be
        ' updated.
        Try
            m_arrCopyItems.Remove(objItem)
        Catch ex As Exception
        End Try
        Try
            m_arrItems.Remove(objItem)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub StartFlashTimer()
        If m_FlashTimer IsNot Nothing Then
            ' Every start resets the flash interval to 500 ms.
            m_FlashTimer.Interval = 500
            m_FlashTimer.Enabled = True
        End If
    End Sub

    Private Sub StopFlashTimer()
        If m_FlashTimer IsNot Nothing Then
            Try

                ' The interval is reset to 500 ms even while stopping, so the next start uses the
                ' same period.
                m_FlashTimer.Interval = 500
                m_FlashTimer.Enabled = False
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Function AddItem(ByVal objItem As RoundedListViewItem) As Integer
        ' The item goes into the copy list first and the main list second, matching the pair
        ' RemoveItem clears.
        m_arrCopyItems.Add(objItem)
        ' Adding a flashing item starts the flash timer; other items leave it as it was.
        If objItem.FlashLine = True Then StartFlashTimer()
        ' The first item added to an empty selection becomes selected.
        If m_iCurrentSelected = -1 Then m_iCurrentSelected = 0
        Return m_arrItems.Add(objItem)
    End Function

    Public Sub AddFooterItem(ByVal objItem As RoundedListViewItem)
        ' Only one footer item is kept; a new call replaces the previous one.
        m_objFooterItem = objItem
    End Sub

    Public ReadOnly Property FooterItem As RoundedListViewItem
        Get
            Return m_objFooterItem
        End Get
    End Property

End Class
End Namespace
