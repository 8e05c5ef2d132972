' Implements an on-screen keyboard control that shows one page of keys at a time on a grid of
' numbered columns and rows, each page holding its keys in a table keyed by "col,row" text. Mouse
' down, move and up work as a sequence: mouse down records the pressed key in m_objCurrKey and
' sets m_bMouseDown, mouse move (in program mode only) extends a highlighted rectangle from the
' pressed key, and mouse up applies sticky and push-group state and raises OnButtonUp. In program
' mode the highlighted rectangle can be merged into one key spanning several cells, or split back
' into single cells, with merged-away keys kept at a span of zero. Text dropped on the control
' fills keys cell by cell from the drop point, and a key can itself be dragged out when
' EnableDragAwayKey is set. Most grid operations read m_objCurrentPage, so it must be set before
' they are used.
Imports CustomControl.Theme
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports CustomControl.KeyboardControl

Namespace CustomControl
Partial Public Class KeyboardControl
    Inherits System.Windows.Forms.Control

#Region " Global Variables "

    ''' <summary>
    ''' Maps page number to its KeyboardPage; GetKeys, GetKeysForType and FindKey look pages up here
    ''' by integer key.
    ''' </summary>
    Private ReadOnly m_KeyboardPages As Hashtable
    ''' <summary>
    ''' Page whose m_CollKeys table, keyed by "col,row" text, is read by every grid lookup, hit test
    ''' and highlight operation in this class.
    ''' </summary>
    Private m_objCurrentPage As KeyboardPage
    ''' <summary>
    ''' When True the control is in design mode: a press selects and highlights keys for merging or
    ''' splitting instead of pressing them, and dragging extends the selection.
    ''' </summary>
    Private m_bProgramMode As Boolean
    ''' <summary>
    ''' Grid size in cells; columns run 1 to m_iKEYS_ACCROSS and rows 1 to m_iKEYS_DOWN in every
    ''' grid loop here.
    ''' </summary>
    Private m_iKEYS_ACCROSS As Integer
    Private m_iKEYS_DOWN As Integer
    ''' <summary>
    ''' Set by OnMouseDown when the page has a key table, and cleared by OnMouseUp only when a key
    ''' was current at release; OnMouseMove extends a selection only while it is set.
    ''' </summary>
    Private m_bMouseDown As Boolean
    ''' <summary>
    ''' Corners of the program-mode selection: the start is the key pressed and the end is the key
    ''' the pointer last moved over; all four are passed to OnButtonUp.
    ''' </summary>
    Private m_lStartCol As Integer
    Private m_lStartRow As Integer
    Private m_lEndCol As Integer
    Private m_lEndRow As Integer
    ''' <summary>
    ''' Page number FindKey uses to reload m_objCurrentPage; FindKey only searches when it is above
    ''' zero.
    ''' </summary>
    Private m_iCurrentPage As Integer
    Private m_lTickCol As Integer
    ''' <summary>
    ''' Pixel size of one grid cell; a key covering several cells is this size times its KeysRight
    ''' or KeysDown.
    ''' </summary>
    Private m_iKeyWidth As Integer
    Private m_iKeyHeight As Integer
    ''' <summary>
    ''' Key pressed on mouse down, which may be a header, home or page-scroll button as well as a
    ''' grid key; OnMouseUp acts on it and then clears it.
    ''' </summary>
    Private m_objCurrKey As cButton
    Public Event OnButtonUp As OnButtonUpEventHandler
    Public Event OnDrop As OnDropEventHandler
    Public Event OnRepeatKey As OnRepeatKeyEventHandler
    ''' <summary>
    ''' Vertical hit extent of the header and home buttons, used instead of their own rectangle
    ''' height.
    ''' </summary>
    Private m_iTitleHeight As Integer
    ''' <summary>
    ''' When True, presses make no click sound.
    ''' </summary>
    Private m_BeepDisabled As Boolean
    Private m_objHomeButton As cButton
    Private ReadOnly m_arrHeaderButtons As ArrayList
    ''' <summary>
    ''' When eNone, the two page-scroll buttons are not hit-tested.
    ''' </summary>
    Private m_eShowPageScrollKeys As ePageScrollPos
    ''' <summary>
    ''' The two page-scroll buttons, indices 0 and 1, both hit-tested on mouse down.
    ''' </summary>
    Private ReadOnly m_objPageKeys As cButton()
    ''' <summary>
    ''' Repeat-key timer: enabled with a 500 ms interval when a repeat key is pressed in run mode,
    ''' and disabled when that key is released.
    ''' </summary>
    Private WithEvents m_Timer As System.Windows.Forms.Timer

    ''' <summary>
    ''' Finds the grid key under the drop point, then writes the dropped records into consecutive
    ''' keys starting there, moving right along the row and wrapping to column 1 of the next row.
    ''' The text is split into records at Chr(4) and each record into fields at Chr(3); records with
    ''' fewer than six fields are skipped. For each usable record field 0 is a quantity, and only a
    ''' quantity of 1 changes the key: an IMAGE type sets an image from fields 4 and 2, any other
    ''' type sets text from field 2, type from field 1 and offset from field 3.
    ''' </summary>
    Private Sub KeyboardControl_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop

        Dim szKeyInfo() As String
        Dim i As Integer
        Dim szKeyPos() As String

        Dim objInsertITem As cButton = Nothing
        Dim eType As cButton.enumKeyTypes
        Dim szKeyOffset As String
        Dim lActQty As Long
        Dim lKeyColumnWidth As Integer
        Dim lKeyRowHeight As Integer

        Dim iMouseXPos As Integer = e.X
        Dim iMouseYPos As Integer = e.Y
        Dim bFound As Boolean = False
        Dim objKey As cButton
        Dim poseCur As Point
        Dim lRowCount As Integer
        Dim lColCount As Integer

        If e.Data.GetDataPresent(DataFormats.Text, True) Then

            ' DragEventArgs carries screen coordinates, so they are converted to client
            ' coordinates before comparing with key positions.
            poseCur = Me.PointToClient(New Point(e.X, e.Y))
            iMouseXPos = poseCur.X
            iMouseYPos = poseCur.Y

            ' Walks every grid cell column by column; the first key whose area strictly contains
            ' the point wins, so a point exactly on a key edge matches nothing.
            For lColCount = 1 To Me.m_iKEYS_ACCROSS

                For lRowCount = 1 To Me.m_iKEYS_DOWN

                    objKey = Me.GetKey(lColCount, lRowCount)

                    If Not objKey Is Nothing Then

                        ' The key area spans KeysRight by KeysDown cells; e.g. a 40-by-30 cell
                        ' with KeysRight 2 and KeysDown 1 gives an 80-by-30 area from the key's
                        ' xPos, yPos.
                        lKeyColumnWidth = Me.m_iKeyWidth * objKey.KeysRight
                        lKeyRowHeight = Me.m_iKeyHeight * objKey.KeysDown

                        If iMouseXPos > objKey.xPos And iMouseXPos < (objKey.xPos + lKeyColumnWidth) And iMouseYPos > objKey.yPos And iMouseYPos < (objKey.yPos + lKeyRowHeight) Then
                            objInsertITem = objKey
                            bFound = True
                            Exit For
                        End If

                    End If

                Next

                ' The inner Exit For leaves only the row loop, so the column loop is left here
                ' too.
                If bFound Then Exit For

            Next lColCount

            If Not objInsertITem Is Nothing Then

                szKeyPos = Split(e.Data.GetData(DataFormats.Text).ToString, Chr(4))
                Dim szOffset As String = String.Empty

                eType = cButton.enumKeyTypes.UnAssigned
                szKeyOffset = String.Empty
                Dim lNewColumn As Integer = 0
                Dim lNewRow As Integer = 0

                For i = 0 To szKeyPos.Length - 1

                    ' Stops once the fill has run past the last row or onto a cell with no key.
                    If objInsertITem Is Nothing Then Exit For

                    szOffset = szKeyPos(i)

                    If szOffset IsNot Nothing AndAlso szOffset.Length > 0 Then

                        szKeyInfo = Split(szOffset, Chr(3))

                        If szKeyInfo IsNot Nothing AndAlso szKeyInfo.Length >= 6 Then

                            Try
                                ' A non-numeric quantity becomes 0, so the record changes no key
                                ' but still raises OnDrop and advances the fill.
                                lActQty = CLng(szKeyInfo(0))
                            Catch ex As Exception
                                lActQty = 0
                            End Try

                            Select Case lActQty

                                Case 1
                                    Try
                                        ' Converts the type field to the enum; a field that cannot
                                        ' be converted falls back to UnAssigned.
                                        eType = CType(szKeyInfo(1), cButton.enumKeyTypes)
                                    Catch ex As Exception
                                        eType = cButton.enumKeyTypes.UnAssigned
                                    End Try

                                    If eType = cButton.enumKeyTypes.IMAGE Then
                                        objInsertITem.SetImageFileName(szKeyInfo(4), szKeyInfo(2))
                                    Else
                                        objInsertITem.KeyText = szKeyInfo(2)
                                        objInsertITem.KeyType = eType
                                        objInsertITem.KeyOffset = CLng(szKeyInfo(3))
                                    End If

                                ' A quantity of 2 is accepted but changes nothing.
                                Case 2

                            End Select

                            ' Raised once per usable record, whatever the quantity, with the key
                            ' currently being filled.
                            RaiseEvent OnDrop(Me, New cKeyboardEventArgs(objInsertITem, 0, 0, 0, 0))

                            ' The next target is the cell to the right; e.g. with 8 columns a key
                            ' at column 8 row 2 moves the fill to column 1 row 3, and stepping
                            ' past the last row ends the fill.
                            lNewRow = objInsertITem.Row
                            lNewColumn = objInsertITem.Col + 1

                            If lNewColumn > Me.m_iKEYS_ACCROSS Then
                                lNewColumn = 1
                                lNewRow += 1
                            End If

                            If lNewRow > Me.m_iKEYS_DOWN Then Exit For

                            szKeyOffset = CStr(lNewColumn) & "," & CStr(lNewRow)

                            If Me.m_objCurrentPage.m_CollKeys.ContainsKey(szKeyOffset) Then
                                objInsertITem = CType(Me.m_objCurrentPage.m_CollKeys.Item(szKeyOffset), cButton)
                            Else
                                ' A cell with no key ends the fill: the next record leaves the
                                ' loop at the check at the top of the loop.
                                objInsertITem = Nothing
                            End If

                        End If

                    End If

                Next

                ' Redraws the whole control once, after all records are applied.
                Me.SafeInvalidate()

            End If

        End If

    End Sub

    Private Sub KeyboardControl_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver
        ' Accepts every drag as a move whatever its format; DragDrop itself ignores data without
        ' text.
        e.Effect = DragDropEffects.Move
    End Sub

#End Region

    ''' <summary>Get the number of keys available in the system </summary>
    Public ReadOnly Property GetMaxKeys() As Integer
        Get
            ' e.g. 10 across and 6 down gives 60; cells covered by a merged key still count.
            Return (Me.m_iKEYS_ACCROSS * Me.m_iKEYS_DOWN)
        End Get
    End Property

    ''' <summary>
    ''' Returns the page's own key table, keyed by "col,row", so changes through it affect the page;
    ''' Nothing when the page number is not loaded.
    ''' </summary>
    Public Function GetKeys(iPage As Integer) As Hashtable

        If Me.m_KeyboardPages.ContainsKey(iPage) Then
            Return (CType(Me.m_KeyboardPages.Item(iPage), KeyboardPage).m_CollKeys)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Collects keys of one type across all pages into a new table keyed by page number, a colon
    ''' and the key's Key value, e.g. page 2 with a Key of X gives "2:X"; a repeat of the same text
    ''' keeps the first key found.
    ''' </summary>
    Public Function GetKeysForType(ByVal eType As cButton.enumKeyTypes) As Hashtable

        Dim objPage As KeyboardPage
        Dim colKeys As New Hashtable

        If Me.m_KeyboardPages IsNot Nothing Then

            For Each objPair As DictionaryEntry In Me.m_KeyboardPages

                objPage = CType(objPair.Value, KeyboardPage)

                If (objPage.m_CollKeys IsNot Nothing) Then

                    For Each oKeyPair As DictionaryEntry In objPage.m_CollKeys

                        Dim key As cButton = CType(oKeyPair.Value, cButton)

                        If key.KeyType = eType Then

                            Dim szOffset As String = CStr(objPage.m_iPageNo) & ":" & key.Key

                            If Not colKeys.ContainsKey(szOffset) Then
                                colKeys.Add(szOffset, key)
                            End If

                        End If

                    Next

                End If

            Next

        End If

        Return colKeys

    End Function

    ''' <summary>
    ''' Reloads m_objCurrentPage from m_iCurrentPage as a side effect, then returns the first key on
    ''' that page matching both offset and type in the table's enumeration order. Returns Nothing
    ''' when the page number is zero or below, or is not loaded.
    ''' </summary>
    Public ReadOnly Property FindKey(ByVal eType As cButton.enumKeyTypes, ByVal lOffset As Long) As cButton
        Get

            Dim objCurrentKey As cButton

            If Me.m_iCurrentPage > 0 Then

                If Me.m_KeyboardPages IsNot Nothing Then

                    If Me.m_KeyboardPages.Contains(Me.m_iCurrentPage) Then
                        Me.m_objCurrentPage = CType(Me.m_KeyboardPages.Item(Me.m_iCurrentPage), KeyboardPage)
                    Else
                        Return Nothing
                    End If

                    If Me.m_objCurrentPage.m_CollKeys IsNot Nothing Then

                        For Each oMachine As DictionaryEntry In Me.m_objCurrentPage.m_CollKeys

                            objCurrentKey = CType(oMachine.Value, cButton)

                            If objCurrentKey.KeyOffset = lOffset And objCurrentKey.KeyType = eType Then
                                Return objCurrentKey
                            End If

                        Next

                    End If

                End If

            End If

            Return Nothing

        End Get
    End Property

    ''' <summary>
    ''' Finds the first highlighted key in enumeration order, then resets every key inside its span
    ''' to one cell by one, which also restores the zero-span keys a merge left inside it. e.g. a
    ''' key at column 2 row 3 spanning 2 by 2 resets the keys at columns 2–3, rows 3–4. Returns True
    ''' when at least one key in the span was reset, and False when nothing is highlighted.
    ''' </summary>
    Public Function SplitSelectedButton() As Boolean

        Dim bSplit As Boolean = False

        Dim objHilightKey As cButton
        Dim oHilight As DictionaryEntry
        Dim objHiLightedKey As cButton = Nothing
        Dim lCol As Integer
        Dim lRow As Integer
        Dim lHilightedCol As Integer
        Dim lHilightedRow As Integer
        Dim objNewKey As cButton
        Dim szOffset As String
        Dim oCollection As IDictionaryEnumerator

        oCollection = Me.m_objCurrentPage.m_CollKeys.GetEnumerator()

        While oCollection.MoveNext()

            oHilight = CType(oCollection.Current, DictionaryEntry)

            objHilightKey = CType(oHilight.Value, cButton)

            If objHilightKey.Hilight Then
                objHiLightedKey = objHilightKey
                Exit While
            End If

        End While

        If objHiLightedKey Is Nothing Then
            Return False
        End If

        ' Last row and column covered; a one-cell key gives its own row and column, so the loops
        ' below visit just that key.
        lHilightedRow = objHiLightedKey.Row + objHiLightedKey.KeysDown - 1
        lHilightedCol = objHiLightedKey.Col + objHiLightedKey.KeysRight - 1

        For lCol = objHiLightedKey.Col To lHilightedCol
            For lRow = objHiLightedKey.Row To lHilightedRow

                szOffset = CStr(lCol) & "," & CStr(lRow)

                If Me.m_objCurrentPage.m_CollKeys.ContainsKey(szOffset) Then

                    objNewKey = CType(Me.m_objCurrentPage.m_CollKeys.Item(szOffset), cButton)

                    If Not objNewKey Is Nothing Then
                        objNewKey.KeysDown = 1
                        objNewKey.KeysRight = 1
                        bSplit = True
                    End If

                End If

            Next
        Next

        ' Redraws even when nothing changed.
        Me.SafeInvalidate()

        Return bSplit

    End Function

    ''' <summary>
    ''' Combines the highlighted keys into the first highlighted key found scanning columns then
    ''' rows, provided they exactly fill their bounding rectangle. The check compares pixel areas:
    ''' the sum of each highlighted key's area against one cell area per key present in the
    ''' rectangle. e.g. with 40-by-30 cells, four single highlighted keys at columns 1–2, rows 1–2
    ''' give 4 × 1200 = 4800 on both sides, so the key at 1,1 becomes 2 by 2 and the other three get
    ''' a span of 0 and lose their highlight. A mismatch shows a message box and merges nothing.
    ''' </summary>
    Public Function MergeSelectedButtons() As Boolean

        Dim bMerged As Boolean = False
        Dim lStartCol As Integer = -1
        Dim lStartRow As Integer = -1
        Dim lEndCol As Integer = -1
        Dim lEndRow As Integer = -1
        Dim lCol As Long
        Dim lRow As Long
        Dim objCol1Key As cButton = Nothing
        Dim lTotalWidth As Integer = 0
        Dim lActualWidth As Integer = 0
        Dim lKeyWidth As Integer
        Dim szOffset As String
        Dim objKey As cButton

        ' get the bounds of all the hilighted keys
        For lCol = 1 To Me.m_iKEYS_ACCROSS

            For lRow = 1 To Me.m_iKEYS_DOWN

                szOffset = CStr(lCol) & "," & CStr(lRow)

                objKey = Nothing
                If Me.m_objCurrentPage.m_CollKeys.ContainsKey(szOffset) Then
                    objKey = CType(Me.m_objCurrentPage.m_CollKeys.Item(szOffset), cButton)
                End If

                If objKey IsNot Nothing Then

                    If objKey.Hilight Then

                        If objCol1Key Is Nothing Then objCol1Key = objKey
                        ' The start column and row come from the first highlighted key met, so the
                        ' start row is that key's row even when a later column has a higher
                        ' highlighted key.
                        If lStartCol = -1 Then lStartCol = CInt(lCol)
                        If lStartRow = -1 Then lStartRow = CInt(lRow)

                        ' Despite its name this is an area in square pixels: cell width times
                        ' KeysRight times cell height times KeysDown.
                        lKeyWidth = Me.m_iKeyWidth * objKey.KeysRight * (Me.m_iKeyHeight * objKey.KeysDown)
                        lTotalWidth += lKeyWidth

                        ' Zero-span keys, already absorbed by an earlier merge, add no area and do
                        ' not move the end bounds; the end is pushed to a key's far edge only when
                        ' that key starts beyond the current end column or row.
                        If objKey.KeysRight <> 0 And objKey.KeysDown <> 0 Then
                            If lEndCol < lCol Then lEndCol = CInt(lCol + (objKey.KeysRight - 1))
                            If lEndRow < lRow Then lEndRow = CInt(lRow + (objKey.KeysDown - 1))
                        End If

                    End If

                End If

            Next

        Next

        ' get the current actual width

        For lRow = lStartRow To lEndRow

            ' Each cell in the rectangle that holds a key adds one cell area whether or not it is
            ' highlighted, so an unhighlighted key inside the rectangle makes the two totals
            ' differ.
            For lCol = lStartCol To lEndCol

                If Me.GetKey(CInt(lCol), CInt(lRow)) IsNot Nothing Then
                    lActualWidth += (Me.m_iKeyWidth * Me.m_iKeyHeight)
                End If

            Next

        Next

        ' Counts the rectangle's columns and rows, giving end minus start plus one for each.
        Dim lActualKeyWidth As Integer = 0

        For lCol = lStartCol To lEndCol
            lActualKeyWidth += 1
        Next

        Dim lActualKeyHeight As Integer = 0

        For lRow = lStartRow To lEndRow
            lActualKeyHeight += 1
        Next

        If objCol1Key IsNot Nothing Then

            If lTotalWidth = lActualWidth Then

                objCol1Key.KeysDown = lActualKeyHeight
                objCol1Key.KeysRight = lActualKeyWidth
                objCol1Key.Hilight = True

                For lCol = lStartCol To lEndCol

                    For lRow = lStartRow To lEndRow

                        objKey = Me.GetKey(CInt(lCol), CInt(lRow))
                        ' Keys are compared by their Key value so the surviving key is not zeroed;
                        ' True is returned only when some other key was absorbed.
                        If objKey IsNot Nothing AndAlso objKey.Key <> objCol1Key.Key Then
                            objKey.KeysRight = 0
                            objKey.KeysDown = 0
                            objKey.Hilight = False
                            bMerged = True
                        End If

                    Next

                Next

            Else
                MsgBox("Incompatible Hilight = " & lTotalWidth & " act = " & lActualWidth)
            End If

            Me.SafeInvalidate()

        End If

        Return bMerged

    End Function

#Region " Control Properties "

    ''' <summary>
    ''' When not empty, pressing a non-repeat key in run mode starts a drag whose text begins with
    ''' this value.
    ''' </summary>
    Dim m_szEnableDragAwayKey As String

    Public Property EnableDragAwayKey() As String
        Get
            ' Nothing is reported as an empty string, so callers can test Length without a null
            ' check.
            If m_szEnableDragAwayKey Is Nothing Then
                Return String.Empty
            Else
                Return m_szEnableDragAwayKey
            End If
        End Get
        Set(ByVal Value As String)
            m_szEnableDragAwayKey = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Handles left-button presses only, and only when mouse events are enabled and a page is
    ''' current. Header, home and page-scroll buttons are hit-tested first and may become
    ''' m_objCurrKey; the page's grid keys are tested next, so a grid key under the pointer replaces
    ''' them. In program mode the pressed key starts a highlight selection; in run mode it is
    ''' pressed and clicks, then either starts repeating or, when EnableDragAwayKey is set, starts a
    ''' drag.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)

        MyBase.OnMouseDown(e)

        Dim lTotalX As Integer
        Dim lTotalY As Integer
        Dim lRowCount As Integer
        Dim objCurrKey As cButton
        Dim bHilightUpdated As Boolean = False
        Dim oMachines As DictionaryEntry
        Dim lStartedTicking As Boolean

        If Not m_MouseEventsDisabled Then

            ' Currently processing the current page? if not don't do anything
            If e.Button = MouseButtons.Left Then

                If Not Me.m_objCurrentPage Is Nothing Then

                    ' Do we need to page up or down
                    If Me.m_arrHeaderButtons.Count > 0 Then

                        For Each keyButton As cButton In Me.m_arrHeaderButtons

                            ' Horizontal extent comes from the button rectangle and vertical
                            ' extent from m_iTitleHeight; both edges are inclusive.
                            If (e.X >= keyButton.xPos And e.X <= keyButton.xPos + keyButton.Rect.Width) And (e.Y >= keyButton.yPos And e.Y <= keyButton.yPos + Me.m_iTitleHeight) Then

                                Me.m_objCurrKey = keyButton
                                ' make sure the key redraws like a button
                                Me.SafeInvalidateRect(Me.m_objCurrKey.Rect, True)

                                If Me.m_BeepDisabled Then
                                    Exit For
                                End If

                                Call Sounds.DoClick()
                                Exit For

                            End If

                        Next keyButton

                    End If

                    If Not Me.m_objHomeButton Is Nothing Then

                        If (e.X >= m_objHomeButton.xPos And e.X <= m_objHomeButton.xPos + Me.m_objHomeButton.Rect.Width) And (e.Y >= m_objHomeButton.yPos And e.Y <= m_objHomeButton.yPos + Me.m_iTitleHeight) Then

                            Me.m_objCurrKey = Me.m_objHomeButton
                            ' make sure the key redraws like a button
                            Me.SafeInvalidateRect(Me.m_objCurrKey.Rect, True)

                            If Not Me.m_BeepDisabled Then Call Sounds.DoClick()

                        End If

                    End If

                    If Me.m_eShowPageScrollKeys <> ePageScrollPos.eNone Then

                        For lRowCount = 0 To 1

                            If (e.X >= Me.m_objPageKeys(lRowCount).xPos And e.X <= Me.m_objPageKeys(lRowCount).xPos + Me.m_objPageKeys(lRowCount).Rect.Width) And (e.Y >= Me.m_objPageKeys(lRowCount).yPos And e.Y <= Me.m_objPageKeys(lRowCount).yPos + Me.m_objPageKeys(lRowCount).Rect.Height) Then

                                Me.m_objCurrKey = Me.m_objPageKeys(lRowCount)
                                ' make sure the key redraws like a button
                                Me.SafeInvalidateRect(Me.m_objCurrKey.Rect, True)

                                If Not Me.m_BeepDisabled Then Call Sounds.DoClick()

                            End If

                        Next

                    End If

                    If (Me.m_objCurrentPage.m_CollKeys IsNot Nothing) Then

                        ' unhilight any other buttons
                        If Me.m_bProgramMode Then
                            ' In program mode each press starts a fresh selection, so earlier
                            ' highlights are removed first.
                            Me.UnHilightAllKeys()
                        End If

                        For Each oMachines In Me.m_objCurrentPage.m_CollKeys

                            objCurrKey = CType(oMachines.Value, cButton)

                            ' have we got a valid key object
                            If objCurrKey IsNot Nothing Then

                                ' Keys with HasDrawn False are skipped entirely, including the
                                ' unhighlight step below.
                                If objCurrKey.HasDrawn Then

                                    lTotalX = objCurrKey.Rect.Width
                                    lTotalY = objCurrKey.Rect.Height

                                    ' Edges are inclusive, so where two keys share an edge, in run
                                    ' mode the first key reached in enumeration order wins.
                                    If (e.X >= objCurrKey.xPos And e.X <= (objCurrKey.xPos + lTotalX)) And (e.Y >= objCurrKey.yPos And e.Y <= (objCurrKey.yPos + lTotalY)) Then

                                        If Me.m_bProgramMode Then

                                            ' Design-locked keys cannot be selected; pressing one
                                            ' leaves no current key, so mouse move and mouse up
                                            ' then do nothing for it.
                                            If Not objCurrKey.DesignLocked Then

                                                objCurrKey.Hilight = True

                                                ' The selection starts and ends on the pressed key,
                                                ' so a click without movement reports a one-key
                                                ' rectangle to OnButtonUp.
                                                Me.m_lStartCol = objCurrKey.Col
                                                Me.m_lStartRow = objCurrKey.Row

                                                Me.m_lTickCol = 0
                                                Me.m_lEndRow = Me.m_lStartRow
                                                Me.m_lEndCol = Me.m_lStartCol

                                                bHilightUpdated = True
                                                Me.m_objCurrKey = objCurrKey

                                            Else
                                                objCurrKey.Hilight = False
                                                Me.m_objCurrKey = Nothing
                                            End If

                                        Else

                                            lStartedTicking = False

                                            If Not objCurrKey Is Nothing Then
                                                ' Read up front so a repeat key can raise
                                                ' OnRepeatKey at once on the press.
                                                lStartedTicking = objCurrKey.RepeatKey
                                            End If

                                            Me.m_objCurrKey = objCurrKey

                                            Me.SafeInvalidateRect(objCurrKey.Rect, True)

                                            ' no other keys on the page handle the key
                                            If objCurrKey Is Nothing Then
                                                Exit For
                                            End If

                                            If Not Me.m_BeepDisabled Then
                                                Call Sounds.DoClick()
                                            End If

                                            If lStartedTicking Then

                                                If objCurrKey Is Nothing Then
                                                    Exit For
                                                End If

                                                ' The press itself raises the first OnRepeatKey; the
                                                ' timer is then created if needed and enabled at 500
                                                ' ms, and OnMouseUp disables it.
                                                RaiseEvent OnRepeatKey(Me, New cKeyboardEventArgs(objCurrKey, 0, 0, 0, 0))

                                                If Me.m_Timer Is Nothing Then
                                                    Me.m_Timer = New Timer
                                                End If
                                                Me.m_Timer.Interval = 500
                                                Me.m_Timer.Enabled = True

                                            Else

                                                If Me.EnableDragAwayKey.Length > 0 Then

                                                    ' The payload is nine fields, each followed by
                                                    ' Chr(3): drag-away value, control name, item data,
                                                    ' keyboard number, keyboard type, offset, text, key
                                                    ' type and page number. DoDragDrop does not return
                                                    ' until the drag ends.
                                                    Dim objData As New DataObject()
                                                    Dim szData As String = String.Empty

                                                    szData = szData & Me.EnableDragAwayKey & Chr(3)
                                                    szData = szData & Me.Name & Chr(3)
                                                    szData = szData & objCurrKey.ItemData & Chr(3)
                                                    szData = szData & objCurrKey.KeyboardNo & Chr(3)
                                                    szData = szData & CInt(objCurrKey.KeyBoardType) & Chr(3)
                                                    szData = szData & CStr(objCurrKey.KeyOffset) & Chr(3)
                                                    szData = szData & objCurrKey.KeyText & Chr(3)
                                                    szData = szData & CInt(objCurrKey.KeyType) & Chr(3)
                                                    szData = szData & objCurrKey.PageNo & Chr(3)

                                                    objData.SetData(DataFormats.Text, szData)

                                                    Me.DoDragDrop(objData, DragDropEffects.Move)

                                                End If

                                            End If

                                            ' In run mode only the first key hit is handled.
                                            Exit For

                                        End If

                                    Else

                                        ' In program mode the loop continues over every drawn key,
                                        ' so keys away from the pointer lose any highlight.
                                        If Me.m_bProgramMode And objCurrKey.Hilight Then
                                            objCurrKey.Hilight = False
                                            bHilightUpdated = True
                                        End If

                                    End If

                                End If ' end .HasDrawn

                            End If

                        Next

                        If bHilightUpdated Then
                            Me.SafeInvalidate()
                        End If

                        ' Set whenever the page has a key table, whether or not a grid key was
                        ' hit.
                        Me.m_bMouseDown = True

                    End If

                End If

            End If ' end .Left

        End If

    End Sub

    ''' <summary>
    ''' Acts only in program mode with a press in progress: finds the non-locked key under the
    ''' pointer and, when its cell differs from the last end cell, re-highlights the rectangle
    ''' between the start key and it.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)

        Dim objCurrKey As cButton
        Dim lCurCol As Integer
        Dim lCurRow As Integer
        Dim oMachines As DictionaryEntry
        Dim lX As Integer
        Dim lY As Integer
        Dim objKey As cButton
        Dim lTotalX As Integer
        Dim lTotalY As Integer
        Dim objFoundKey As cButton

        Dim lFromCol As Integer
        Dim lFromRow As Integer
        Dim lToCol As Integer
        Dim lToRow As Integer

        If Not m_MouseEventsDisabled Then

            If Me.m_bMouseDown AndAlso Me.m_objCurrKey IsNot Nothing AndAlso Me.m_objCurrentPage.m_CollKeys IsNot Nothing Then

                If Me.m_bProgramMode Then

                    objFoundKey = Nothing

                    If Me.m_bMouseDown Then

                        For Each oMachines In Me.m_objCurrentPage.m_CollKeys

                            objCurrKey = CType(oMachines.Value, cButton)

                            If Not objCurrKey Is Nothing Then

                                lTotalX = objCurrKey.Rect.Width
                                lTotalY = objCurrKey.Rect.Height

                                If (e.X >= objCurrKey.xPos And e.X <= (objCurrKey.xPos + lTotalX)) And (e.Y >= objCurrKey.yPos And e.Y <= (objCurrKey.yPos + lTotalY)) AndAlso (Not objCurrKey.DesignLocked) Then

                                    lCurCol = objCurrKey.Col
                                    lCurRow = objCurrKey.Row

                                    objFoundKey = objCurrKey

                                    Exit For

                                End If

                            End If

                        Next

                        If Not objFoundKey Is Nothing Then

                            ' make sure we're moving to a new key
                            If lCurRow <> Me.m_lEndRow Or lCurCol <> Me.m_lEndCol Then

                                ' clean up from last movement
                                Me.ClearHilights()

                                ' Highlights from the previous rectangle were cleared just above,
                                ' so shrinking the drag removes them; the new end cell is recorded
                                ' for the next move.
                                Me.m_lEndRow = lCurRow
                                Me.m_lEndCol = lCurCol

                                lFromCol = Me.m_lStartCol
                                lFromRow = Me.m_lStartRow
                                lToCol = Me.m_lEndCol
                                lToRow = Me.m_lEndRow

                                ' Bounds are ordered so dragging up or left still works; e.g. a
                                ' start at 4,2 with the pointer on 2,5 highlights columns 2–4,
                                ' rows 2–5.
                                If Me.m_lEndRow < Me.m_lStartRow Then
                                    lToRow = Me.m_lStartRow
                                    lFromRow = Me.m_lEndRow
                                End If

                                If Me.m_lEndCol < Me.m_lStartCol Then
                                    lToCol = Me.m_lStartCol
                                    lFromCol = Me.m_lEndCol
                                End If

                                For lX = lFromCol To lToCol
                                    For lY = lFromRow To lToRow
                                        ' Cells with no key are skipped, and locked keys stay
                                        ' unhighlighted even inside the rectangle.
                                        objKey = Me.GetKey(lX, lY)
                                        If Not objKey Is Nothing Then
                                            If Not objKey.DesignLocked Then
                                                objKey.Hilight = True
                                            End If
                                        End If
                                    Next
                                Next

                                Me.SafeInvalidate()

                            End If ' end (Me.m_lEndRow <> lCurRow Or Me.m_lEndCol <> lCurCol)

                        End If  ' foundItem not nothing

                    End If

                End If  ' m_bProgramMode

            End If

        End If

    End Sub

    ''' <summary>
    ''' When True, OnMouseUp does not toggle sticky keys.
    ''' </summary>
    Private m_bIgnoreSetStickeyKey As Boolean

    Public Property IgnoreSetStickeyKey() As Boolean
        Get
            Return m_bIgnoreSetStickeyKey
        End Get
        Set(ByVal Value As Boolean)
            m_bIgnoreSetStickeyKey = Value
        End Set
    End Property

    ''' <summary>
    ''' In run mode a release outside the pressed key cancels it with no event; otherwise the key's
    ''' sticky and push state is updated, repeating stops and OnButtonUp is raised with the
    ''' selection rectangle. In program mode the release position is not checked, so the pressed key
    ''' is always reported.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)

        Dim lTotalX As Integer
        Dim lTotalY As Integer
        Dim objCurrKey As cButton
        Dim objOtherKey As cButton
        Dim oKeys As IDictionaryEnumerator
        Dim bRepeatKey As Boolean

        If Not m_MouseEventsDisabled Then

            If Not Me.m_objCurrentPage Is Nothing Then

                If Not Me.m_objCurrKey Is Nothing Then

                    'test whether the mouse has up-ed on the key it went down on
                    If Not Me.m_bProgramMode Then

                        If Not Me.m_objCurrKey Is Nothing Then

                            lTotalX = Me.m_objCurrKey.Rect.Width
                            lTotalY = Me.m_objCurrKey.Rect.Height

                            ' Uses the same inclusive bounds as mouse down.
                            If (e.X >= Me.m_objCurrKey.xPos And e.X <= (Me.m_objCurrKey.xPos + lTotalX)) And (e.Y >= Me.m_objCurrKey.yPos And e.Y <= (Me.m_objCurrKey.yPos + lTotalY)) Then
                                ' stil on the same key

                            Else
                                Me.SafeInvalidateRect(Me.m_objCurrKey.Rect, False)
                                Me.m_objCurrKey = Nothing
                            End If

                        End If

                    End If

                    If Not Me.m_objCurrKey Is Nothing Then

                        objCurrKey = Me.m_objCurrKey

                        ' should the key be handled as a sticky key?
                        If Not Me.IgnoreSetStickeyKey AndAlso objCurrKey.StickyKey Then
                            ' Sticky keys alternate between MouseDown and Normal on each release.
                            If (objCurrKey.ButtonState = States.MouseDown) Then
                                objCurrKey.ButtonState = States.Normal
                            Else
                                objCurrKey.ButtonState = States.MouseDown
                            End If
                        End If

                        ' should the key be handled as a push key?
                        If objCurrKey.PushKey Then

                            ' Push keys act as a group where one key stays down: other push keys
                            ' with the same PushKeyGroup are released and redrawn, then this key
                            ' is held down, which overrides a sticky toggle to Normal.
                            oKeys = Me.m_objCurrentPage.m_CollKeys.GetEnumerator()

                            While oKeys.MoveNext()

                                objOtherKey = CType(CType(oKeys.Current, DictionaryEntry).Value, cButton)

                                ' is it a different key with the same group
                                If objOtherKey.Key <> objCurrKey.Key Then

                                    If objOtherKey.PushKey And (objOtherKey.PushKeyGroup = objCurrKey.PushKeyGroup) Then

                                        ' is it a different key with the same group
                                        If objOtherKey.Key <> objCurrKey.Key Then
                                            ' if its hilighted unhilight it.
                                            If objOtherKey.ButtonState <> States.Normal Then
                                                objOtherKey.ButtonState = States.Normal
                                                SafeInvalidateRect(objOtherKey.Rect, False)
                                            End If
                                        End If

                                    End If

                                End If

                            End While

                            ' it is already finished sticky down
                            If objCurrKey.ButtonState <> States.MouseDown Then
                                objCurrKey.ButtonState = States.MouseDown

                            End If

                        End If

                        ' clear the key  that was hit
                        Me.m_objCurrKey = Nothing

                        ' clear the state of the hit key
                        Me.SafeInvalidateRect(objCurrKey.Rect, objCurrKey.StickyKey)

                        bRepeatKey = objCurrKey.RepeatKey

                        ' Only repeat keys stop the timer.
                        If bRepeatKey Then
                            If Not Me.m_Timer Is Nothing Then
                                Me.m_Timer.Enabled = False
                            End If
                        End If

                        ' The event gets the key, then the rectangle rows, then columns; in run
                        ' mode these still hold whatever the last program-mode press and drag set,
                        ' or zero.
                        RaiseEvent OnButtonUp(Me, New cKeyboardEventArgs(objCurrKey, Me.m_lStartRow, Me.m_lEndRow, Me.m_lStartCol, Me.m_lEndCol))

                    End If

                    ' m_bMouseDown is cleared only here, on the path where a key was current at
                    ' release.
                    Me.m_bMouseDown = False

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Looks up the key at a cell by building its "col,row" text, e.g. column 3 row 2 gives "3,2";
    ''' returns Nothing for an empty cell or a page with no key table.
    ''' </summary>
    Private Function GetKey(ByVal lCol As Integer, ByVal lRow As Integer) As cButton

        If Me.m_objCurrentPage.m_CollKeys IsNot Nothing Then

            Dim szOffset As String = lCol.ToString() & "," & lRow.ToString()

            If Not Me.m_objCurrentPage.m_CollKeys.ContainsKey(szOffset) Then
                Return Nothing
            End If

            Return CType(Me.m_objCurrentPage.m_CollKeys.Item(szOffset), cButton)

        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Clears the highlight on every key of the current page without redrawing; callers invalidate
    ''' afterwards.
    ''' </summary>
    Public Sub ClearHilights()
        For Each oButtons As DictionaryEntry In Me.m_objCurrentPage.m_CollKeys
            If Not oButtons.Value Is Nothing Then
                CType(oButtons.Value, cButton).Hilight = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resets every grid key to one cell by one, undoing all merges on the page, and redraws only
    ''' if some span changed.
    ''' </summary>
    Public Sub ResetAllSizes()

        Dim lCol As Integer
        Dim lRow As Integer
        Dim objKey As cButton
        Dim bRedraw As Boolean = False

        For lCol = 1 To Me.m_iKEYS_ACCROSS

            For lRow = 1 To Me.m_iKEYS_DOWN

                objKey = Me.GetKey(lCol, lRow)

                If Not objKey Is Nothing Then

                    If objKey.KeysRight <> 1 Then
                        objKey.KeysRight = 1
                        bRedraw = True
                    End If

                    If objKey.KeysDown <> 1 Then
                        objKey.KeysDown = 1
                        bRedraw = True
                    End If

                End If

            Next

        Next

        If bRedraw Then
            Me.SafeInvalidate()
        End If

    End Sub

    Private m_iKeyboardTop As Single
    Private m_iKeyboardHeight As Single

    Public ReadOnly Property KeyBoardTop() As Single
        Get
            Return (m_iKeyboardTop)
        End Get
    End Property

    Private m_iKeyGap As Integer
    ''' <summary>
    ''' When True, all three mouse handlers ignore input.
    ''' </summary>
    Private m_MouseEventsDisabled As Boolean

    Public Property KeyGap() As Integer
        Get
            Return (m_iKeyGap)
        End Get
        Set(value As Integer)

            ' A repeated value is ignored; the setter never triggers a redraw.
            If value = m_iKeyGap Then
                Return
            End If

            m_iKeyGap = value

        End Set
    End Property

    Public ReadOnly Property KeyBoardHeight() As Single
        Get
            Return (m_iKeyboardHeight)
        End Get
    End Property

End Class
End Namespace
