' Windows Forms control that holds a list of journal items in m_arrItems and paints them along
' with subtotal text and, in the handheld layout, transaction info lines, soft keys and a
' transaction selector strip. Public methods find an item by key (through the item's indexer or
' HasKey) or by offset and line type, change it, and call SafeInvalidate(False) to ask for a
' repaint. DrawControl then lays items out from TopIndex downward and stores each drawn item's
' position, height, list index and slot on the item itself. Selection is either the per-item
' HiLighted flag in multi-select mode or the single list index m_iCurrentSelected otherwise.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.ComponentModel

Namespace CustomControl
Partial Public Class CustomJournal
    Inherits System.Windows.Forms.Control

#Region " Windows Form Designer generated code "

#End Region


    ''' <summary>
    ''' Red brush paints the flashing mode text in the handheld layout; the light gray brush fills
    ''' the transaction selector strip.
    ''' </summary>
    Private m_objRedBrush As Brush
    Private m_objLightGrayBrush As Brush

#Region "Transaction Selection"

#End Region

#Region "Private Member Variables"

    ''' <summary>
    ''' Number of items actually painted by the last DrawControl pass, counting items whose drawing
    ''' threw.
    ''' </summary>
    Private m_iItemsInView As Integer
    ''' <summary>
    ''' Alternate subtotal; it is formatted into the second subtotal string only while
    ''' m_bShowAltSubTotal is set, and change or short-tender text replaces it.
    ''' </summary>
    Private m_dAltSubTotal As Double
    Private m_bShowAltSubTotal As Boolean
    ''' <summary>
    ''' Chooses the prefix for the transaction offset number in the handheld layout: table gives
    ''' "Tbl:", tab gives TabText plus a colon, and any other value draws no line.
    ''' </summary>
    Private m_eTransType As eTransType

#End Region

    ''' <summary>
    ''' Only the first item whose indexer returns a sub-entry for the key is changed; the repaint is
    ''' requested even when no item matches.
    ''' </summary>
    Public Sub SetAdjustedTimes(ByVal szKey As String, ByVal iAdjustedTimes As Integer)
        Dim objItem As CJournalItem = Nothing
        For Each objItem In m_arrItems
            If Not objItem(szKey) Is Nothing Then
                objItem.AdjustedTimes = iAdjustedTimes
                Exit For
            End If
        Next
        SafeInvalidate(False)
    End Sub

    ''' <summary>
    ''' The flag goes on the sub-entry returned by the item's indexer, not on the journal item, and
    ''' only the first match is changed; the repaint happens whether or not a match was found.
    ''' </summary>
    Public Sub SetErrorCorrect(ByVal szKey As String, ByVal bCorrected As Boolean)
        For Each objItem As CJournalItem In m_arrItems
            Dim objSubItem As CJournalItem.cItem = objItem(szKey)
            If Not objSubItem Is Nothing Then
                objSubItem.ErrorCorrected = bCorrected
                Exit For
            End If
        Next
        SafeInvalidate(False)
    End Sub

    Public Sub RemoveItem(ByVal szKey As String)
        Dim objItem As CJournalItem
        Dim iFound As Integer = -1
        Dim i As Integer
        ' The matching index is remembered and removal waits until after the loop, so the list is
        ' not changed while it is being walked.
        For i = 0 To m_arrItems.Count - 1
            Try
                ' An entry that fails the cast is treated as Nothing and skipped rather than
                ' stopping the search.
                objItem = CType(m_arrItems(i), CJournalItem)
            Catch ex As Exception
                objItem = Nothing
            End Try
            If Not objItem Is Nothing AndAlso Not objItem(szKey) Is Nothing Then
                ' The sub-entry is removed from the item first, and then the whole journal item is
                ' dropped from the list, so any other sub-entries it held leave with it.
                objItem.RemoveItem(szKey)
                iFound = i
                Exit For
            End If
        Next
        If iFound <> -1 Then
            m_arrItems.RemoveAt(iFound)
            SafeInvalidate(False)
        End If
    End Sub

    ''' <summary>
    ''' Sets the value of the first matching sub-entry; lFound only records whether a match
    ''' happened, and with no match nothing is repainted.
    ''' </summary>
    Public Sub UpDateTotalValue(ByVal szKey As String, ByVal dTotalVal As Double)
        Dim objItem As CJournalItem
        Dim lFound As Long = -1
        Dim i As Integer
        Dim objSubItem As CJournalItem.cItem
        For i = 0 To m_arrItems.Count - 1
            Try
                objItem = CType(m_arrItems(i), CJournalItem)
            Catch ex As Exception
                objItem = Nothing
            End Try
            If Not objItem Is Nothing Then
                objSubItem = objItem(szKey)
                If Not objSubItem Is Nothing Then
                    objSubItem.Value = dTotalVal
                    lFound = i
                    Exit For
                End If
            End If
        Next
        If lFound <> -1 Then
            SafeInvalidate(False)
        End If
    End Sub

    ''' <summary>
    ''' Removal uses the list's own equality test; an item not in the list is ignored and causes no
    ''' repaint.
    ''' </summary>
    Public Sub RemoveItem(ByVal objJournalItem As CJournalItem)
        If m_arrItems.Contains(objJournalItem) Then
            m_arrItems.Remove(objJournalItem)
            SafeInvalidate(False)
        End If
    End Sub

    ''' <summary>
    ''' The getter returns the flag of the first item holding the key, or False when none does. The
    ''' setter changes every item holding the key and invalidates once per match, so no match means
    ''' no repaint.
    ''' </summary>
    Public Property HiLighted(ByVal szKey As String) As Boolean
        Get
            For Each objItem As CJournalItem In m_arrItems
                If objItem.HasKey(szKey) Then
                    Return objItem.HiLighted
                End If
            Next
            Return False
        End Get
        Set(ByVal Value As Boolean)
            Dim objItem As CJournalItem
            For Each objItem In m_arrItems
                If objItem.HasKey(szKey) Then
                    objItem.HiLighted = Value
                    SafeInvalidate(False)
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Error-corrected items are skipped; the first remaining item matching both offset and line
    ''' type is returned, else Nothing.
    ''' </summary>
    Public Function GetItem(ByVal lOffset As Long, ByVal eLineType As eLineTypes) As CJournalItem
        Dim objItem As CJournalItem
        Dim i As Integer
        For i = 0 To m_arrItems.Count - 1
            Try
                objItem = CType(m_arrItems(i), CJournalItem)
            Catch ex As Exception
                objItem = Nothing
            End Try
            If Not objItem Is Nothing AndAlso Not objItem.ErrorCorrected AndAlso objItem.Offset = lOffset AndAlso objItem.LineType = eLineType Then
                Return objItem
            End If
        Next
        Return Nothing
    End Function

    Public Function GetItem(ByVal szKey As String) As CJournalItem
        Dim objItem As CJournalItem
        Dim i As Integer
        For i = 0 To m_arrItems.Count - 1
            Try
                objItem = CType(m_arrItems(i), CJournalItem)
            Catch ex As Exception
                objItem = Nothing
            End Try
            If Not objItem Is Nothing AndAlso objItem.HasKey(szKey) Then
                Return objItem
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' In multi-select mode the first matching item gets its own HiLighted flag and other
    ''' highlights stay. Otherwise m_iCurrentSelected becomes that item's list index, which
    ''' DrawControl compares with its loop index. Returns False when no item holds the key.
    ''' </summary>
    Public Function HiLight(ByVal szKey As String) As Boolean
        Dim i As Integer
        Dim objItem As CJournalItem
        If MultiSelectMode Then
            For i = 0 To m_arrItems.Count - 1
                Try
                    objItem = CType(m_arrItems(i), CJournalItem)
                Catch ex As Exception
                    objItem = Nothing
                End Try
                If Not objItem Is Nothing AndAlso objItem.HasKey(szKey) Then
                    objItem.HiLighted = True
                    SafeInvalidate(False)
                    Return True
                End If
            Next
        Else
            For i = 0 To m_arrItems.Count - 1
                Try
                    objItem = CType(m_arrItems(i), CJournalItem)
                Catch ex As Exception
                    objItem = Nothing
                End Try
                If Not objItem Is Nothing AndAlso objItem.HasKey(szKey) Then
                    m_iCurrentSelected = i
                    SafeInvalidate(False)
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    Public ReadOnly Property GetCharHeightSize(ByVal iSize As Integer, ByVal eStyle As FontStyle) As SizeF
        Get
            Dim szText As String = "X"
            ' A size below 1 falls back to the control font's size, rounded by CInt; for example
            ' 9.75 becomes 10.
            If iSize < 1 Then
                iSize = CInt(Font.Size)
            End If
            Dim objFont As Font = cFonts.GetFont(Font.Name, iSize, eStyle)
            Dim objGraphics As Graphics
            Dim objSize As SizeF
            Try
                objGraphics = CreateGraphics()
            Catch ex As Exception
                objGraphics = Nothing
            End Try
            If Not objGraphics Is Nothing Then
                objSize = objGraphics.MeasureString(szText, objFont)
                objGraphics.Dispose()
                objGraphics = Nothing
            End If
            ' The font obtained from cFonts.GetFont is disposed here on both paths.
            objFont.Dispose()
            objFont = Nothing
            Return objSize
        End Get
    End Property

    Private Sub DrawControl(ByVal g As Graphics)
        Dim i As Integer
        ' Items start 2 pixels below the header and the transaction selector strip.
        Dim iYPos As Integer = 2 + HeaderSize + m_iTransactionSelectorHeight
        Dim iSlot As Integer = 1
        Dim iCount As Integer = 0
        Dim objBrush As New SolidBrush(JournalTextColour)
        Dim iHalfGap As Integer = 0
        If m_iBorderGap > 0 Then
            ' CInt rounds half to even, so a gap of 5 gives 2 (from 2.5) and a gap of 7 gives 4
            ' (from 3.5).
            iHalfGap = CInt(m_iBorderGap / 2)
        End If
        If Not m_bIsHandHeld Then
            If m_bShowSubTotal Then
                Dim szSubTotal As String = FormatVal(m_szSubTotalCurrencyString, SubTotal)
                Dim szAltText As String = String.Empty
                If m_bShowAltSubTotal Then
                    szAltText = FormatVal(m_szAltSubTotalCurrencyString, m_dAltSubTotal)
                End If
                ' Change mode replaces the alt text and reformats the subtotal with the change
                ' symbol; short tender is tested last, so its text wins over both.
                If m_bSubTotalAsChange Then
                    szAltText = CHANGEText
                    szSubTotal = FormatVal(ChangeCurrencySymbol, SubTotal)
                End If
                If m_bSubTotalIsShortTender Then
                    szAltText = SHORTText
                End If
                Dim objFont As Font = cFonts.GetFont(Font.Name, SubTotalFontSize, FontStyle.Bold)
                Dim objSize As SizeF
                Dim iMid As Integer = CInt(m_iBottomHeight / 2)
                Dim iHalfHeight As Integer = 0
                Dim iTextY As Integer = 0
                objSize = g.MeasureString(szSubTotal, objFont)
                iHalfHeight = CInt(objSize.Height / 2)
                ' The text is centred in the bottom band above the extra keys; for Height 400,
                ' bottom 40, extra keys 0 and text height 20: iMid 20, half 10, y = 400-40-0+10 =
                ' 370.
                iTextY = Height - m_iBottomHeight - m_iExtraKeyHeight + (iMid - iHalfHeight)
                If Not m_bHideRunningTotals Then
                    ' Right-aligned: x is the width minus the text width minus the border gap.
                    g.DrawString(szSubTotal, objFont, objBrush, Width - objSize.Width - m_iBorderGap, iTextY)
                End If
                If szAltText <> String.Empty Then
                    objSize = g.MeasureString(szAltText, objFont)
                    iHalfHeight = CInt(objSize.Height / 2)
                    iTextY = Height - m_iBottomHeight - m_iExtraKeyHeight + (iMid - iHalfHeight)
                    If Not m_bHideRunningTotals Then
                        ' Alt text sits left of the subtotal at twice the bottom height plus 2,
                        ' e.g. 82 for a bottom height of 40.
                        g.DrawString(szAltText, objFont, objBrush, m_iBottomHeight * 2 + 2, iTextY)
                    End If
                End If
                objFont.Dispose()
            End If
        Else
            ' Handheld layout stacks text lines at the left, starting just below the selector
            ' strip, each line advancing by a measured text height.
            Dim iY As Integer = m_iTransactionSelectorHeight + 1
            Dim objSize As SizeF
            Dim iVisibleKeys, iXPos, iKey As Integer
            Dim objKeyFont As Font
            If m_bShowSubTotal Then
                Dim szSubTotal As String = FormatVal(m_szSubTotalCurrencyString, SubTotal)
                Dim szAltText As String = String.Empty
                If m_bShowAltSubTotal Then
                    szAltText = FormatVal(m_szAltSubTotalCurrencyString, m_dAltSubTotal)
                End If
                ' In this branch change mode replaces only the alt text; the subtotal keeps the
                ' subtotal currency string.
                If m_bSubTotalAsChange Then
                    szAltText = CHANGEText
                End If
                If m_bSubTotalIsShortTender Then
                    szAltText = SHORTText
                End If
                If Not m_bHideRunningTotals Then
                    g.DrawString(szSubTotal, Font, objBrush, 0, iY)
                End If
                If szAltText <> String.Empty Then
                    objSize = g.MeasureString(szAltText, Font)
                    iY = CInt(iY + objSize.Height)
                    If Not m_bHideRunningTotals Then
                        g.DrawString(szAltText, Font, objBrush, 0, iY)
                    End If
                End If
            End If
            objSize = g.MeasureString("X", Font)
            ' With no mode text the offset, seat, bill and covers lines are drawn, each only when
            ' its value is above zero. With mode text, it is drawn in red only while m_bFlashOn is
            ' set.
            If m_szModeText.Length = 0 Then
                If m_lTransOffsetNo > 0 Then
                    iY = CInt(iY + objSize.Height)
                    Dim szPrefix As String = String.Empty
                    Select Case m_eTransType
                        Case eTransType.eTable
                            szPrefix = "Tbl:"
                        Case eTransType.eTab
                            szPrefix = TabText & ":"
                    End Select
                    If szPrefix.Length > 0 Then
                        g.DrawString(szPrefix & CStr(m_lTransOffsetNo), Font, objBrush, 0, iY)
                    End If
                End If
                If m_lSeatNo > 0 Then
                    iY = CInt(iY + objSize.Height)
                    g.DrawString("Seat:" & CStr(m_lSeatNo), Font, objBrush, 0, iY)
                End If
                If m_lBillNo > 0 Then
                    iY = CInt(iY + objSize.Height)
                    g.DrawString(BillText & ":" & CStr(m_lBillNo), Font, objBrush, 0, iY)
                End If
                If m_lCovers > 0 Then
                    iY = CInt(iY + objSize.Height)
                    g.DrawString("Cov:" & CStr(m_lCovers), Font, objBrush, 0, iY)
                End If
            ElseIf m_bFlashOn Then
                iY = CInt(iY + objSize.Height)
                g.DrawString(m_szModeText, Font, m_objRedBrush, 0, iY)
            End If
            iVisibleKeys = 0
            iXPos = 0
            ' Visible keys "3" to "6" are counted first so the width can be shared, e.g. Width 240
            ' with 3 visible keys gives 80 each.
            For iKey = 3 To 6
                Dim szKey As String = iKey.ToString()
                If m_CollKeys.ContainsKey(szKey) AndAlso CType(m_CollKeys(szKey), CustomJournalKey).bVisible Then
                    iVisibleKeys += 1
                End If
            Next
            objKeyFont = Nothing
            Try
                ' A copy of the control font is used for keys; if building it throws, the default
                ' font is used. Either one is disposed at the end of this branch.
                objKeyFont = New Font(Font.Name, Font.Size, Font.Style)
            Catch ex As Exception
                objKeyFont = cFonts.GetDefaultFont()
            End Try
            If iVisibleKeys > 0 Then
                Dim szKey As String
                Dim objKey As CustomJournalKey = Nothing
                For iKey = 3 To 6
                    szKey = iKey.ToString()
                    If m_CollKeys.ContainsKey(szKey) Then
                        objKey = CType(m_CollKeys(szKey), CustomJournalKey)
                        ' Geometry is set on every present key, including hidden ones, but only
                        ' visible keys are drawn and move x along.
                        objKey.iHeight = m_iExtraKeyHeight
                        objKey.iWidth = CInt(Width / iVisibleKeys)
                        objKey.ixPos = iXPos
                        objKey.iyPos = Height - m_iExtraKeyHeight
                        If objKey.bVisible Then
                            DrawKey(objKey, g, objKeyFont)
                            iXPos += objKey.iWidth
                        End If
                    End If
                Next
            End If
            iXPos = 0
            If m_iTransactionSelectorHeight > 0 Then
                ' The strip is filled first so the title and keys 7 and 8 paint over it.
                g.FillRectangle(m_objLightGrayBrush, New Rectangle(iHalfGap, HeaderSize, Width - m_iBorderGap + iHalfGap, m_iTransactionSelectorHeight))
                Dim objRect As New Rectangle(m_iTransactionSelectorHeight, HeaderSize, Width - m_iBorderGap - m_iTransactionSelectorHeight * 2, m_iTransactionSelectorHeight)
                Dim objHeaderFont As Font = cFonts.GetFont(HeaderFontName, HeaderFontSize, HeaderFontStyle)
                Dim objFormat As New StringFormat(StringFormatFlags.NoWrap)
                objFormat.Alignment = StringAlignment.Center
                objFormat.LineAlignment = StringAlignment.Center
                g.DrawString(m_szTransactionName, objHeaderFont, objBrush, objRect, objFormat)
                objHeaderFont.Dispose()
                objFormat.Dispose()
                ' Keys 7 and 8 are squares with sides equal to the strip height. The first goes at
                ' x 0, then x moves to the right edge, e.g. Width 240, strip 30, gap 4 gives 206.
                ' If key 7 is absent, key 8 is drawn at x 0.
                For iKey = 7 To 8
                    Dim szKey As String = iKey.ToString()
                    Dim objKey As CustomJournalKey = Nothing
                    If m_CollKeys.ContainsKey(szKey) Then
                        objKey = CType(m_CollKeys(szKey), CustomJournalKey)
                        objKey.iHeight = m_iTransactionSelectorHeight
                        objKey.iWidth = m_iTransactionSelectorHeight
                        objKey.ixPos = iXPos
                        objKey.iyPos = HeaderSize
                        DrawKey(objKey, g, objKeyFont)
                        iXPos = Width - m_iTransactionSelectorHeight - m_iBorderGap
                    End If
                Next
            End If
            If Not objKeyFont Is Nothing Then
                objKeyFont.Dispose()
                objKeyFont = Nothing
            End If
        End If
        ' Painting runs only when TopIndex is a valid index into a non-empty list.
        If TopIndex >= 0 AndAlso TopIndex <= m_arrItems.Count - 1 AndAlso m_arrItems.Count > 0 Then
            Dim objItem As CJournalItem
            Dim iBottom As Integer = Height - m_iBottomHeight - m_iExtraKeyHeight
            For i = TopIndex To m_arrItems.Count - 1
                If i > m_arrItems.Count - 1 Then
                    Exit For
                End If
                Try
                    objItem = CType(m_arrItems(i), CJournalItem)
                Catch ex As Exception
                    objItem = Nothing
                End Try
                If Not objItem Is Nothing Then
                    ' Heights are remeasured each paint; an item that would cross the bottom band
                    ' is not drawn, and the loop ends there.
                    objItem.Height = GetItemHeight(g, objItem)
                    If iYPos + objItem.Height > iBottom Then
                        Exit For
                    End If
                    objItem.YPos = iYPos
                    objItem.XPos = SideInfoWidth + iHalfGap
                    objItem.ItemIndex = i
                    ' Any exception while drawing one item is swallowed so the remaining items
                    ' still paint; the item is still counted and placed.
                    Try
                        If MultiSelectMode Then
                            If objItem.HiLighted Then
                                DrawItem(g, objItem, DrawState.DrawHilight, iHalfGap)
                            Else
                                DrawItem(g, objItem, DrawState.DrawNormal, iHalfGap)
                            End If
                        ElseIf m_iCurrentSelected = i Then
                            DrawItem(g, objItem, DrawState.DrawHilight, iHalfGap)
                        Else
                            DrawItem(g, objItem, DrawState.DrawNormal, iHalfGap)
                        End If
                    Catch ex As Exception
                    End Try
                    iCount += 1
                    ' iSlot starts at 1 and is incremented before assignment, so the first drawn
                    ' item gets SlotIndex 2.
                    iSlot += 1
                    objItem.SlotIndex = iSlot
                    iYPos += objItem.Height
                    If iYPos > Height - m_iBottomHeight - m_iExtraKeyHeight Then
                        Exit For
                    End If
                End If
            Next
        End If
        DrawColLines(g)
        m_iItemsInView = iCount
        objBrush.Dispose()
        objBrush = Nothing
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Read by DrawControl to decide whether the handheld mode text is drawn on this paint.
    ''' </summary>
    Private m_bFlashOn As Boolean
    ''' <summary>
    ''' These text properties only store the string; setting them does not request a repaint.
    ''' </summary>
    Public Property TrainingTransactionText() As String
        Get
            Return m_szTrainingTransactionText
        End Get
        Set(ByVal Value As String)
            m_szTrainingTransactionText = Value
        End Set
    End Property


    Public Property LocalModeText() As String
        Get
            Return m_szLocalModeText
        End Get
        Set(ByVal Value As String)
            m_szLocalModeText = Value
        End Set
    End Property


    Public Property NoTransactionText() As String
        Get
            Return m_szNoTransactionText
        End Get
        Set(ByVal Value As String)
            m_szNoTransactionText = Value
        End Set
    End Property


    Public Property EngineerModeText() As String
        Get
            Return m_szEngineerModeText
        End Get
        Set(ByVal Value As String)
            m_szEngineerModeText = Value
        End Set
    End Property


    ''' <summary>
    ''' The gap is read on the next paint for the half gap, item x offset and right margins; setting
    ''' it does not invalidate.
    ''' </summary>
    Public Property BorderGap() As Integer
        Get
            Return m_iBorderGap
        End Get
        Set(ByVal Value As Integer)
            m_iBorderGap = Value
        End Set
    End Property



#End Region

    ''' <summary>
    ''' Handheld info values; zero or below suppresses their line, and the offset number also needs
    ''' a table or tab transaction type.
    ''' </summary>
    Private m_lTransOffsetNo As Long
    Private m_lBillNo As Long
    Private m_lCovers As Long
    Private m_lSeatNo As Long

End Class
End Namespace
