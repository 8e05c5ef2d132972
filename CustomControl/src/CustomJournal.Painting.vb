' Draws the journal control's frame: a header showing transaction, seat, bill and covers numbers
' (or a message instead), grey mode and training text over the body, the bottom scroll and user
' keys, and an optional transaction-selector strip with previous/next keys. OnPaint takes a lock
' and calls DoOnPaintMessage. That method either paints into a reused offscreen bitmap and copies
' it to the screen, or paints straight to the screen. In both cases PaintBackground runs before
' DrawControl, and it is skipped on handheld screens. The constructor measures fonts with a
' retained Graphics before SetColWidths and CalcColSizes, so column and header sizes depend on
' that order. A 500 ms timer toggles the flash flags and repaints only the header strip.
Option Strict On


Namespace CustomControl
Partial Public Class CustomJournal
    Inherits Control

    ''' <summary>
    ''' Created in the constructor; the red pen is set to width 2 there.
    ''' </summary>
    Private m_objBlackPen As Pen = Nothing
    Private m_objRedPen As Pen = Nothing

    ''' <summary>
    ''' First visible item; SelectTopItem resets it to 0 through the TopIndex property.
    ''' </summary>
    Private m_iTopIndex As Integer = 0
    ''' <summary>
    ''' -1 means nothing selected; SelectTopItem sets either 0 or -1.
    ''' </summary>
    Private m_iCurrentSelected As Integer = -1

    Private m_bRedraw As Boolean = True
    Private m_bSubTotalAsChange As Boolean = False
    Private m_bSubTotalIsShortTender As Boolean = False

    Private m_szCondimentKey As String = String.Empty
    Private m_szSubTotalCurrencyString As String = String.Empty
    Private m_szAltSubTotalCurrencyString As String = String.Empty

    Private m_arrItems As ArrayList = New ArrayList

    ''' <summary>
    ''' OnPaint holds this lock for the whole paint, so two paint passes never run over each other.
    ''' </summary>
    Private m_objPaintLock As Object = New Object
    ''' <summary>
    ''' Total horizontal inset, split between the two sides: drawing starts at half the gap and
    ''' widths subtract the whole gap. For example, a gap of 10 gives 5 px on each side.
    ''' </summary>
    Private m_iBorderGap As Integer = 0
    Private m_szLocalModeText As String = "Local Mode"
    Private m_szNoTransactionText As String = "No Transaction"
    Private m_szEngineerModeText As String = "Engineer Mode"
    Private m_szTrainingTransactionText As String = "Training Transaction"
    ''' <summary>
    ''' When True, DoOnPaintMessage draws nothing at all.
    ''' </summary>
    Private m_bSuspendUpdate As Boolean = False
    Private m_lSuspendPaintCount As Long = 0
    Private m_objJournalTextColour As Color = Color.Black
    Private m_objSentToKPColour As Color = Color.DarkBlue
    Private m_objJournalHilightColour As Color = Color.LightBlue
    ''' <summary>
    ''' Created the first time a double-buffered paint runs, then reused; once it exists,
    ''' OnPaintBackground stops passing the request to the base class.
    ''' </summary>
    Private m_bmpOffscreen As Bitmap = Nothing

    Private m_HeaderBackColour As Color = Color.FromArgb(172, 168, 153)
    Private m_HeaderTextColour As Color = Color.Black
    Private m_HeaderFontName As String = String.Empty
    Private m_HeaderFontSize As Single = 0
    Private m_iSubTotalFontSize As Single = 12.0F
    Private m_iItemSpace As Integer = 2
    ''' <summary>
    ''' Set in the constructor when the primary screen's working area is under 400 px wide; it skips
    ''' PaintBackground, sets HeaderSize to 0 and uses narrower starting columns.
    ''' </summary>
    Private m_bIsHandHeld As Boolean = False
    ''' <summary>
    ''' Selects which column layout CalcColSizes builds.
    ''' </summary>
    Private m_eFormat As enumFormat = CustomControl.CustomJournal.enumFormat.eStdJounal
    Private m_bShowAdjustedTimes As Boolean = False

    Private m_szTableText As String = "Table"
    Private m_szBillText As String = "Bill"
    Private m_szChangeText As String = "CHANGE"
    Private m_szShortText As String = "SHORT"
    Private m_szTabText As String = "Tab"
    Private m_szCoversText As String = "Covers"

    Private m_iHeaderHeight As Integer = 0
    ''' <summary>
    ''' Height of the bottom strip holding the scroll keys; each scroll key is this wide and 4 px
    ''' shorter.
    ''' </summary>
    Private m_iBottomHeight As Integer = 40
    Private m_bKioskMode As Boolean = False
    ''' <summary>
    ''' Height of the row for user keys 3 to 6, drawn at the very bottom below the scroll strip.
    ''' </summary>
    Private m_iExtraKeyHeight As Integer = 0
    ''' <summary>
    ''' Created once in the constructor and kept for text measuring in CalcColSizes; when it is
    ''' Nothing, sizes are estimated from m_objFontSize instead.
    ''' </summary>
    Private m_Graphics As Graphics = Nothing

    ''' <summary>
    ''' Keys are stored under their number as a string: "1" and "2" are the scroll keys, "3" to "6"
    ''' the user keys, and "7" and "8" the previous/next transaction keys.
    ''' </summary>
    Private m_CollKeys As Hashtable = New Hashtable
    ''' <summary>
    ''' When not empty, this text flashes in red on the third header row, and the flash timer
    ''' repaints the header.
    ''' </summary>
    Private m_szModeText As String = String.Empty
    ''' <summary>
    ''' When not empty, this text replaces the whole normal header layout.
    ''' </summary>
    Private m_szMessageText As String = String.Empty
    Private m_szSeatAreaText As String = String.Empty

    Private m_bMultiSelectMode As Boolean = False
    Private m_bSelectionSelectsCondiments As Boolean = False
    Private m_bMouseDown As Boolean = False

    Private m_objRepeatKey As CustomJournalKey = Nothing
    Private m_objCurrentItem As CJournalItem = Nothing
    Private m_objLastMouseArgs As MouseEventArgs = Nothing

    Private m_RepeatTimer As System.Windows.Forms.Timer = Nothing
    Private WithEvents m_FlashTimer As System.Windows.Forms.Timer = Nothing

    Private m_Theme As fsButton.Themes = fsButton.Themes.SoftTouch
    Private m_objBackGroundColour As Color = Color.White
    Private m_objButtonColour As Color = Color.LightGray
    Private m_bShowSubTotal As Boolean = True
    Private m_bShowScrollKeys As Boolean = True
    Private m_bUseDoubleBuffer As Boolean = True
    ''' <summary>
    ''' Zero hides the selector strip; otherwise the strip sits under the header, and the side lines
    ''' and mode text start below it.
    ''' </summary>
    Private m_iTransactionSelectorHeight As Integer = 0
    Private m_bShowTransactionHeader As Boolean = False
    Private m_szTransactionName As String = String.Empty
    ''' <summary>
    ''' Subtracted from the quantity column's width in every layout in CalcColSizes.
    ''' </summary>
    Private m_iSideInfoWidth As Integer = 0

    Private m_bHideRunningTotals As Boolean = False
    Private m_bEnableRaisingEvents As Boolean = True
    Private m_collItemHeights As Hashtable = New Hashtable
    ''' <summary>
    ''' Paints in order: the background, the header, the bevel lines, the centred mode/training
    ''' text, the bottom keys, then the transaction selector. Each step draws over the earlier ones.
    ''' </summary>
    Private Sub PaintBackground(ByVal g As Graphics, ByVal r As Rectangle)
        Dim objFont As Font
        Dim objTextColourBrush As SolidBrush
        Dim iFlashTop As Integer = 0

        Dim objFmt As StringFormat
        Dim iX As Integer
        Dim iWidth As Integer
        Dim ir As Rectangle
        Dim iPno As Integer
        Dim idx As Integer

        '## fill the background with the control backcol
        objFont = cFonts.GetFont(HeaderFontName, HeaderFontSize, HeaderFontStyle)
        ' The header spans the full control width for HeaderSize pixels.
        ir = New Rectangle(0, 0, Me.Width, HeaderSize)

        objTextColourBrush = New SolidBrush(Me.m_HeaderTextColour)
        ' Half the border gap, used as the left offset. CInt rounds halves to even, so a gap of 5
        ' gives 2 and a gap of 7 gives 4.
        If m_iBorderGap > 0 Then
            iFlashTop = CInt(Me.m_iBorderGap / 2)
        End If

        ' Starts at the half gap and is the full gap narrower, so the inset is equal on both
        ' sides.
        Dim bckRect As New Rectangle(iFlashTop, 0, Me.Width - m_iBorderGap, Me.Height)
        Dim backBrush As New SolidBrush(Me.BackGroundColour)
        g.FillRectangle(backBrush, bckRect)

        ' The header is filled before any text so that the text lands on top of it.
        Me.PaintHeaderRect(g, ir)

        ' The header is treated as three rows. Rows 1 and 2 hold label/value pairs and row 3 holds
        ' the mode or seat-area text. A HeaderSize of 60 gives 20 px rows.
        Dim iFontHeight As Integer = CInt(HeaderSize / 3)

        iX = 0

        objFmt = New StringFormat(StringFormatFlags.NoWrap)
        objFmt.LineAlignment = StringAlignment.Center
        objFmt.Alignment = StringAlignment.Center

        ' With no seat the trans section uses three columns, otherwise four. A width of 300 gives
        ' 100 px or 75 px columns.
        If m_lSeatNo = 0 Then
            iWidth = CInt(Me.Width / 3)
        Else
            iWidth = CInt(Me.Width / 4)
        End If

        ' An empty message means the standard table/bill/covers layout; otherwise only the message
        ' is shown.
        If Me.m_szMessageText.Length = 0 Then
            '##############################
            '## In STD mode the header has two sections
            '## A transaction section
            '## And a description section
            '## the trans section has up to 3 sub sections
            '## tables, bills, covers.

            '##############################
            '## Table/Trans section
            '##############################
            If m_lTransOffsetNo = -99 Then
                '## show no transaction
                ir = New Rectangle(iX + iFlashTop, 0, Me.Width - m_iBorderGap, Me.HeaderSize)
                ' A trans offset of -99 shows the no-transaction text centred across the whole
                ' header.
                g.DrawString(Me.NoTransactionText, objFont, objTextColourBrush, ir, objFmt)
            Else
                ' Each slot is one column wide and one header row tall.
                ir = New Rectangle(iX, 0, iWidth, iFontHeight)

                '## table number/trans offset
                Dim bOK As Boolean = False
                Dim szTT As String

                ' Slots in order: 1 table/tab, 2 seat, 3 bill, 4 covers.
                For iPno = 1 To 4

                    ' The previous slot moved ir down to row 2, so each slot starts again at row
                    ' 1.
                    ir.Y = 0
                    bOK = False

                    Select Case iPno
                        Case 1
                            '## table/tab/trans
                            If m_lTransOffsetNo > 0 Then
                                ' Only table and tab types have a label; any other type draws
                                ' nothing but still uses up the column.
                                szTT = String.Empty
                                Select Case m_eTransType
                                    Case eTransType.eTable
                                        szTT = Me.TableText
                                    Case eTransType.eTab
                                        szTT = Me.TabText
                                End Select
                                ' With no label, the number is not drawn either.
                                If szTT.Length > 0 Then
                                    g.DrawString(szTT, objFont, objTextColourBrush, ir, objFmt)
                                    ir.Y = ir.Y + iFontHeight
                                    g.DrawString(m_lTransOffsetNo.ToString, objFont, objTextColourBrush, ir, objFmt)
                                End If
                            End If
                            ' Slot 1 always takes a column, even when it is empty, so the bill and
                            ' covers columns stay in place.
                            bOK = True
                        ' The seat slot takes a column only for a positive seat or -1 (all seats).
                        ' For seat 0 the x position does not move, which matches the three-column
                        ' split chosen above.
                        Case 2
                            '## seat
                            If m_lSeatNo > 0 Then
                                g.DrawString("Seat", objFont, objTextColourBrush, ir, objFmt)
                                ir.Y = ir.Y + iFontHeight
                                g.DrawString(m_lSeatNo.ToString, objFont, objTextColourBrush, ir, objFmt)
                                bOK = True
                            End If
                            ' -1 shows the label with "ALL" in place of a number.
                            If m_lSeatNo = -1 Then
                                '## show all seats
                                g.DrawString("Seat", objFont, objTextColourBrush, ir, objFmt)
                                ir.Y = ir.Y + iFontHeight
                                g.DrawString("ALL", objFont, objTextColourBrush, ir, objFmt)
                                bOK = True
                            End If

                        Case 3
                            '## bill
                            If m_lBillNo > 0 Then
                                ' The bill label and number are drawn only for a positive bill
                                ' number, but the column is always taken.
                                g.DrawString(Me.BillText, objFont, objTextColourBrush, ir, objFmt)
                                ir.Y = ir.Y + iFontHeight
                                g.DrawString(m_lBillNo.ToString, objFont, objTextColourBrush, ir, objFmt)
                            End If
                            bOK = True
                        Case 4
                            '## covers
                            If m_lCovers > 0 Then
                                g.DrawString(Me.CoversText, objFont, objTextColourBrush, ir, objFmt)
                                ir.Y = ir.Y + iFontHeight
                                g.DrawString(m_lCovers.ToString, objFont, objTextColourBrush, ir, objFmt)
                            End If
                            bOK = True
                    End Select

                    ' Moves one column right only for slots that set bOK.
                    If bOK Then
                        ir.X = ir.X + iWidth
                    End If
                Next
            End If

            ' Row 3 spans the full inset width under the two number rows.
            ir.X = iFlashTop
            ir.Y = iFontHeight * 2
            ir.Width = Me.Width - m_iBorderGap
            ir.Height = iFontHeight

            ' Mode text shows in red only in the flash-on phase. In the off phase the seat-area
            ' text (if any) takes its place, so the row alternates on each timer tick.
            If Me.m_szModeText.Length > 0 Then
                '## show mode
                If m_bFlashOn Then
                    g.DrawString(m_szModeText, objFont, m_objRedBrush, ir, objFmt)
                Else
                    If m_szSeatAreaText.Length > 0 Then
                        g.DrawString(m_szSeatAreaText, objFont, objTextColourBrush, ir, objFmt)
                    End If
                End If
            Else
                If m_szSeatAreaText.Length > 0 Then
                    g.DrawString(m_szSeatAreaText, objFont, objTextColourBrush, ir, objFmt)
                End If
            End If


        Else
            ' The message is drawn only if the clip rectangle touches the header.
            ir = New Rectangle(iX + iFlashTop, 0, Me.Width - m_iBorderGap, Me.HeaderSize)
            If r.IntersectsWith(ir) Then
                '## message
                If m_bFlashMessage Then
                    ' A flashing message is drawn only while m_bMessageFlashOn is set; the off
                    ' phase leaves the header blank.
                    If m_bMessageFlashOn Then
                        g.DrawString(m_szMessageText, objFont, objTextColourBrush, ir, objFmt)
                    End If
                Else
                    g.DrawString(m_szMessageText, objFont, objTextColourBrush, ir, objFmt)
                End If
            End If
        End If

        ' These header resources are released here because objFont is reassigned for the keys
        ' below.
        objTextColourBrush.Dispose()
        objTextColourBrush = Nothing
        objFont.Dispose()
        objFont = Nothing
        objFmt.Dispose()
        objFmt = Nothing

        ' The three-shade bevel lines are left out for the flat round theme.
        If Not (Me.m_Theme = fsButton.Themes.FlatRoundTheme) Then
            '## draw grey line on left/top
            Dim objPen As New Pen(Color.FromArgb(172, 168, 153))
            Dim objDarkGray As New Pen(Color.FromArgb(113, 111, 100))
            Dim objWhite As New Pen(Color.FromArgb(241, 239, 226))

            ' The side lines start below both the header and the selector strip, so they do not
            ' cross them.
            g.DrawLine(objPen, iFlashTop, Me.HeaderSize + Me.m_iTransactionSelectorHeight, iFlashTop, Me.Height)
            g.DrawLine(objDarkGray, 1 + iFlashTop, Me.HeaderSize + Me.m_iTransactionSelectorHeight, 1 + iFlashTop, Me.Height - 2)
            g.DrawLine(objWhite, Me.Width - iFlashTop, Me.HeaderSize + Me.m_iTransactionSelectorHeight, Me.Width - iFlashTop, Me.Height - 2)
            g.DrawLine(objWhite, 1 + iFlashTop, Me.Height - 2, Me.Width - 2 - iFlashTop, Me.Height - 2)

            ' A grey line with a white line above it marks the top of the bottom key area at
            ' Height - bottom - extra. With Height 500, bottom 40 and extra 0, the white line is
            ' at 460 and the grey at 461.
            g.DrawLine(objPen, 2 + iFlashTop, Me.Height - m_iBottomHeight - m_iExtraKeyHeight + 1, Me.Width - 2 - iFlashTop, Me.Height - m_iBottomHeight - m_iExtraKeyHeight + 1)
            g.DrawLine(objWhite, 2 + iFlashTop, Me.Height - m_iBottomHeight - m_iExtraKeyHeight, Me.Width - 2 - iFlashTop, Me.Height - m_iBottomHeight - m_iExtraKeyHeight)
            '## dispose!
            objPen.Dispose()
            objDarkGray.Dispose()
            objWhite.Dispose()
        End If

        Dim szMeas As String = String.Empty
        Dim szTrain As String = String.Empty
        Dim iNo As Integer = 0
        '########################
        '## Paint Mode/Error/Training Text
        If Me.m_bTraining Then
            szTrain = Me.TrainingTransactionText
            iNo += 1
        End If
        Select Case Me.m_eMode
            Case eJournalMode.eLocalMode
                ' The local-mode text is suppressed in kiosk mode.
                If Not Me.KioskMode Then
                    szMeas = Me.LocalModeText
                    iNo += 1
                End If
            Case eJournalMode.eEngineer
                szMeas = Me.EngineerModeText
                iNo += 1
        End Select

        If iNo > 0 Then
            Dim objTextRect As RectangleF = New RectangleF
            Dim szSize As SizeF = New SizeF
            Dim objStringRect As SizeF
            Dim objFrmt As New StringFormat()
            Dim objF As Font = cFonts.GetFont(Me.Font.Name, 24, FontStyle.Bold)

            objFrmt.Alignment = StringAlignment.Center
            objFrmt.LineAlignment = StringAlignment.Center
            szSize.Height = Me.Height
            szSize.Width = Me.Width
            ' The height of one "X" line in the 24 pt bold font sets the line spacing.
            objStringRect = g.MeasureString("X", objF, szSize, objFrmt)
            Dim iTop As Integer = 2 + Me.HeaderSize + Me.m_iTransactionSelectorHeight
            Dim iHeight As Integer = Me.Height - iTop
            Dim iTextHeight As Integer = CInt(objStringRect.Height * iNo)

            ' Centres the block in the area below the header and selector. With Height 500 and top
            ' 62, iHeight is 438; two 40 px lines give Y = 219 - 40 + 62 = 241.
            objTextRect.Y = CSng(iHeight / 2 - (iTextHeight / 2) + iTop)
            objTextRect.X = CSng(0 + iFlashTop)
            objTextRect.Width = CSng(Me.Width - m_iBorderGap)
            Dim objGraybrush As SolidBrush = Nothing
            If szMeas.Length > 0 Then
                ' A half-transparent grey brush (alpha 155) is created on first use and shared by
                ' both lines.
                If objGraybrush Is Nothing Then objGraybrush = New SolidBrush(Color.FromArgb(155, Color.Gray))
                ' The mode text is drawn first and the training text one line below it.
                g.DrawString(szMeas, objF, objGraybrush, objTextRect, objFrmt)
                objTextRect.Y = objTextRect.Y + objStringRect.Height
            End If
            If szTrain.Length > 0 Then
                If objGraybrush Is Nothing Then objGraybrush = New SolidBrush(Color.FromArgb(155, Color.Gray))
                g.DrawString(szTrain, objF, objGraybrush, objTextRect, objFrmt)
                objTextRect.Y = objTextRect.Y + objStringRect.Height
            End If
            If Not (objGraybrush Is Nothing) Then
                objGraybrush.Dispose()
                objGraybrush = Nothing
            End If
            objFrmt.Dispose()
            objF.Dispose()
        End If
        '## End of mode text.
        '###########################

        idx = 0
        ' The same half-gap offset as iFlashTop, used for placing keys.
        If Me.m_iBorderGap > 0 Then
            idx = CInt(Me.m_iBorderGap / 2)
        End If

        ' The scroll keys start 2 px inside the left inset.
        iX = 2 + idx
        objFont = Nothing
        ' The key font is a copy of the control font; if building it throws, the cFonts default is
        ' used.
        Try
            objFont = New Font(Me.Font.Name, Me.Font.Size, Me.Font.Style)
        Catch ex As Exception
            objFont = cFonts.GetDefaultFont()
        End Try

        Dim szKey As String
        Dim objKey As CustomJournalKey
        Dim iKno As Integer

        '#########################
        '## first paint left side
        If Me.m_bShowScrollKeys Then
            ' Keys 1 and 2 get their geometry set on every paint, so their position follows the
            ' current size.
            For iKno = 1 To 2
                szKey = iKno.ToString
                objKey = Nothing
                If Me.m_CollKeys.ContainsKey(szKey) Then
                    objKey = CType(Me.m_CollKeys.Item(szKey), CustomJournalKey)
                    objKey.iHeight = Me.m_iBottomHeight - 4
                    objKey.iWidth = Me.m_iBottomHeight
                    objKey.ixPos = iX
                    objKey.iyPos = Me.Height - Me.m_iBottomHeight - Me.m_iExtraKeyHeight + 2
                End If
                If Not (objKey Is Nothing) Then
                    If objKey.bVisible Then
                        Me.DrawKey(objKey, g, objFont)
                    End If
                    ' x moves for every key that exists, even a hidden one, so a hidden up key
                    ' leaves a gap before the down key.
                    iX += Me.m_iBottomHeight
                End If
            Next
        End If

        Dim iExtraKeys As Integer = 0
        Dim iXX As Integer = idx
        ' Visible user keys are counted first so the bottom row can be divided among them.
        For iKno = 3 To 6
            szKey = iKno.ToString
            If Me.m_CollKeys.ContainsKey(szKey) Then
                If CType(Me.m_CollKeys.Item(szKey), CustomJournalKey).bVisible Then
                    iExtraKeys += 1
                End If
            End If
        Next
        If iExtraKeys > 0 Then
            Dim objKey2 As CustomJournalKey

            For iKno = 3 To 6
                szKey = iKno.ToString
                objKey2 = Nothing
                If Me.m_CollKeys.ContainsKey(szKey) Then
                    objKey2 = CType(Me.m_CollKeys.Item(szKey), CustomJournalKey)
                    objKey2.iHeight = Me.m_iExtraKeyHeight
                    ' The inset width is shared equally among the visible keys. A width of 400
                    ' with a gap of 10 and 3 visible keys gives 130 px each. Hidden keys get a
                    ' size too but do not move x.
                    objKey2.iWidth = CInt((Me.Width - m_iBorderGap) / iExtraKeys)
                    objKey2.ixPos = iXX
                    ' The user key row sits at the very bottom, below the scroll strip.
                    objKey2.iyPos = Me.Height - Me.m_iExtraKeyHeight
                    If objKey2.bVisible Then
                        Me.DrawKey(objKey2, g, objFont)
                        iXX += objKey2.iWidth
                    End If
                End If
            Next
        End If

        ' Resets x for the selector keys.
        iXX = 2 + idx
        ' The selector strip is drawn only when its height is above zero.
        If Me.m_iTransactionSelectorHeight > 0 Then
            '## draw the background
            g.FillRectangle(backBrush, New Rectangle(Me.m_iBorderGap, Me.HeaderSize, Me.Width - Me.m_iBorderGap, Me.m_iTransactionSelectorHeight))
            ' Leaves a square of selector height at each end for the keys. With width 400, gap 0
            ' and height 30, the text gets x 30 and width 340.
            Dim objTextRect As New Rectangle(Me.m_iTransactionSelectorHeight, Me.HeaderSize, Me.Width - Me.m_iBorderGap - (Me.m_iTransactionSelectorHeight * 2), Me.m_iTransactionSelectorHeight)
            Dim fnt As Font = cFonts.GetFont(Me.HeaderFontName, Me.HeaderFontSize, Me.HeaderFontStyle)
            Dim fmt As New StringFormat(StringFormatFlags.NoWrap)
            fmt.Alignment = StringAlignment.Center
            fmt.LineAlignment = StringAlignment.Center
            Dim br As New SolidBrush(Me.JournalTextColour)
            g.DrawString(Me.m_szTransactionName, fnt, br, objTextRect, fmt)
            br.Dispose()
            br = Nothing
            fnt.Dispose()
            fmt.Dispose()

            ' Key 7 is placed at the left. After a key is placed, x jumps to the right edge less
            ' the key width, so key 8 lands at the right end. These keys are drawn without
            ' checking bVisible.
            For iKno = 7 To 8
                szKey = iKno.ToString
                objKey = Nothing
                If Me.m_CollKeys.ContainsKey(szKey) Then
                    objKey = CType(Me.m_CollKeys.Item(szKey), CustomJournalKey)
                    objKey.iHeight = Me.m_iTransactionSelectorHeight
                    objKey.iWidth = Me.m_iTransactionSelectorHeight
                    objKey.ixPos = iXX
                    objKey.iyPos = Me.HeaderSize
                    Me.DrawKey(objKey, g, objFont)
                    iXX = Me.Width - idx - Me.m_iTransactionSelectorHeight
                End If

            Next
        End If

        ' The background brush was also used for the selector fill, so it is released only at the
        ' end.
        If Not (objFont Is Nothing) Then
            objFont.Dispose()
            objFont = Nothing
        End If
        If Not (backBrush Is Nothing) Then
            backBrush.Dispose()
            backBrush = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Scrolls to the first item and selects it or clears the selection, then asks for a repaint
    ''' through SafeInvalidate.
    ''' </summary>
    Public Sub SelectTopItem(ByVal bSelect As Boolean)

        Me.TopIndex = 0
        If bSelect Then
            Me.m_iCurrentSelected = 0
        Else
            Me.m_iCurrentSelected = -1
        End If
        Me.SafeInvalidate(False)
    End Sub

    ''' <summary>
    ''' Before the first buffered paint, and whenever no bitmap was created, the base class still
    ''' paints the background as usual.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal pevent As System.Windows.Forms.PaintEventArgs)
        '## Need to override this to stop control from drawing the backgroup to screen
        '## Updated to only pass paint message to control if we are drawing the offscreen buffer
        If m_bmpOffscreen Is Nothing Then MyBase.OnPaintBackground(pevent)
    End Sub

    ''' <summary>
    ''' Does nothing while updates are suspended. Otherwise it chooses between buffered and direct
    ''' painting, with the same drawing order in both.
    ''' </summary>
    Private Sub DoOnPaintMessage(ByVal e As System.Windows.Forms.PaintEventArgs)

        If Not (Me.m_bSuspendUpdate) Then
            If Me.m_bUseDoubleBuffer Then
                Dim g As Graphics
                ' The bitmap is made at the current client size only when it is Nothing; if
                ' creation throws, it stays Nothing.
                If m_bmpOffscreen Is Nothing Then
                    Try
                        m_bmpOffscreen = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height)
                    Catch ex As Exception
                    End Try
                End If

                Try
                    ' If no bitmap or context is available, g is Nothing; errors from the drawing
                    ' calls below end up in the catch in OnPaint.
                    g = Graphics.FromImage(m_bmpOffscreen)
                Catch ex As Exception
                    g = Nothing
                End Try

                ' First clears to the parent's background, then paints the frame, then DrawControl
                ' paints the items on top.
                Call modColorFunctions.ClearControlBackground(g, Me.BackColor, Me.Parent, Me.Bounds)
                If Not (Me.m_bIsHandHeld) Then
                    Me.PaintBackground(g, e.ClipRectangle)
                End If
                Me.DrawControl(g)

                ' The finished frame is copied to the screen in one step, so partly drawn states
                ' are never shown.
                modColorFunctions.DrawImage(e.Graphics, m_bmpOffscreen)

                g.Dispose()
                g = Nothing

            Else
                ' Direct path: the same steps, drawn straight onto the paint surface.
                If Not (Me.m_bIsHandHeld) Then
                    Me.PaintBackground(e.Graphics, e.ClipRectangle)
                End If
                Me.DrawControl(e.Graphics)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any exception from painting is caught and dropped here, so a failed paint does not leave
    ''' this handler.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        SyncLock m_objPaintLock
            Try
                DoOnPaintMessage(e)
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Fixed columns are sized from sample strings measured in the control font, or from multiples
    ''' of one character's width when no Graphics is available. The quantity/description column gets
    ''' what is left.
    ''' </summary>
    Private Sub CalcColSizes()
        Select Case Me.JournalFormat
            Case enumFormat.eStdJounal
                Dim iSeatSize As Integer
                Dim iPriceSize As Integer
                Dim iQtySize As Integer
                If Me.m_bIsHandHeld Then
                    ' Handheld sizes come from the width of "A": six characters plus 3 for the
                    ' price and two plus 3 for the seat.
                    iPriceSize = CInt(Me.m_objFontSize.Width * 6 + 3)
                    iSeatSize = CInt((Me.m_objFontSize.Width * 2) + 3)
                Else
                    If Not (m_Graphics Is Nothing) Then

                        ' Kiosk mode measures shorter samples: a two-digit seat and a smaller
                        ' price.
                        If m_bKioskMode Then
                            iSeatSize = CInt(m_Graphics.MeasureString("10", Me.Font).Width + 1)
                            iPriceSize = CInt(m_Graphics.MeasureString("£999.00", Me.Font).Width + 1)
                        Else
                            iSeatSize = CInt(m_Graphics.MeasureString("999", Me.Font).Width + 1)
                            iPriceSize = CInt(m_Graphics.MeasureString("£99999.00", Me.Font).Width + 1)
                        End If
                    Else
                        ' With no Graphics, the sizes are estimated from the measured "A" width.
                        iSeatSize = CInt((Me.m_objFontSize.Width * 2) + 3)
                        iPriceSize = CInt(Me.m_objFontSize.Width * 5 + 3)
                    End If
                End If
                ' The remainder after the inset, price, seat and side-info widths. A width of 320
                ' with a gap of 0, price 70 and seat 25 leaves 225.
                iQtySize = Me.Width - m_iBorderGap - iPriceSize - iSeatSize - Me.SideInfoWidth
                ' The standard layout order is seat, quantity, price.
                Me.m_arrCols(0).m_lSize = iSeatSize
                Me.m_arrCols(1).m_lSize = iQtySize
                Me.m_arrCols(2).m_lSize = iPriceSize

            Case enumFormat.eJournalWithDelete
                Dim iDeleteSize As Integer
                Dim iSeatSize As Integer
                Dim iPriceSize As Integer
                Dim iQtySize As Integer
                ' The delete column is three character widths.
                iDeleteSize = CInt(Me.m_objFontSize.Width * 3)
                If Me.m_bIsHandHeld Then
                    iPriceSize = CInt(Me.m_objFontSize.Width * 6 + 3)
                    iSeatSize = CInt((Me.m_objFontSize.Width * 2) + 3)
                Else
                    If Not (m_Graphics Is Nothing) Then

                        If m_bKioskMode Then
                            iSeatSize = CInt(m_Graphics.MeasureString("10", Me.Font).Width + 1)
                            iPriceSize = CInt(m_Graphics.MeasureString("£999.00", Me.Font).Width + 1)
                        Else
                            iSeatSize = CInt(m_Graphics.MeasureString("999", Me.Font).Width + 1)
                            iPriceSize = CInt(m_Graphics.MeasureString("£99999.00", Me.Font).Width + 1)
                        End If
                    Else
                        iSeatSize = CInt((Me.m_objFontSize.Width * 2) + 3)
                        iPriceSize = CInt(Me.m_objFontSize.Width * 5 + 3)
                    End If
                End If

                iQtySize = Me.Width - m_iBorderGap - iPriceSize - iSeatSize - Me.SideInfoWidth - iDeleteSize
                Me.m_arrCols(0).m_lSize = iSeatSize
                Me.m_arrCols(1).m_lSize = iQtySize
                Me.m_arrCols(2).m_lSize = iPriceSize
                ' This layout writes a fourth column entry, for delete.
                Me.m_arrCols(3).m_lSize = iDeleteSize
            ' The date layout order is date, seat, quantity, price.
            Case enumFormat.eJournalWithDate
                Dim iDateSize As Integer
                Dim iSeatSize As Integer
                Dim iPriceSize As Integer
                Dim iQtySize As Integer

                If Not (m_Graphics Is Nothing) Then
                    ' A sample date string sets the width of the date column.
                    iDateSize = CInt(m_Graphics.MeasureString("00/00/9999", Me.Font).Width + 1)
                    iSeatSize = CInt(m_Graphics.MeasureString("999", Me.Font).Width + 1)
                    iPriceSize = CInt(m_Graphics.MeasureString("£99999.00", Me.Font).Width + 1)
                Else

                    iDateSize = CInt(Me.m_objFontSize.Width * 8 + 3)
                    iSeatSize = CInt((Me.m_objFontSize.Width * 2) + 3)
                    iPriceSize = CInt(Me.m_objFontSize.Width * 5 + 3)

                End If

                iQtySize = Me.Width - m_iBorderGap - iPriceSize - iSeatSize - iDateSize - Me.SideInfoWidth
                Me.m_arrCols(0).m_lSize = iDateSize
                Me.m_arrCols(1).m_lSize = iSeatSize
                Me.m_arrCols(2).m_lSize = iQtySize
                Me.m_arrCols(3).m_lSize = iPriceSize
        End Select
    End Sub

    ''' <summary>
    ''' Adds the three starting columns, with price the only one aligned Far, in smaller widths on
    ''' handhelds. It then sets HeaderSize to two padded header-font lines: a font height of 18
    ''' gives (18 + 6) * 2 = 48. Kiosk mode leaves HeaderSize unchanged.
    ''' </summary>
    Private Sub SetColWidths()
        If Not (Me.m_bIsHandHeld) Then
            Me.AddCol(1, 25, False, StringAlignment.Near)
            Me.AddCol(2, 140, False, StringAlignment.Near)
            Me.AddCol(3, 80, True, StringAlignment.Far)
        Else
            Me.AddCol(1, 20, False, StringAlignment.Near)
            Me.AddCol(2, 70, False, StringAlignment.Near)
            Me.AddCol(3, 40, True, StringAlignment.Far)
        End If
        If Not (Me.m_bIsHandHeld) Then
            If (Me.KioskMode = False) Then
                Me.HeaderSize = CInt((Me.m_objHeaderFontSize.Height + 6) * 2)
            End If
        Else
            Me.HeaderSize = 0
        End If
    End Sub

    Public Sub New()
        MyBase.New()

        ' The field is turned off, so painting goes direct and relies on the WinForms
        ' OptimizedDoubleBuffer style set next.
        Me.m_bUseDoubleBuffer = False
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.SupportsTransparentBackColor, True)
        ' Screens under 400 px wide switch the control to the handheld layout before any sizing is
        ' done.
        If System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width < 400 Then
            Me.m_bIsHandHeld = True

        End If
        InitializeComponent()
        Try
            ' Kept for measuring text later; if creating it fails, m_Graphics is Nothing and the
            ' size estimates are used.
            m_Graphics = Me.CreateGraphics()
        Catch ex As Exception
            m_Graphics = Nothing
        End Try
        If Not (Me.m_Graphics Is Nothing) Then
            ' The size of "A" in the control font is the character estimate used by CalcColSizes.
            Me.m_objFontSize = m_Graphics.MeasureString("A", Me.Font)
            Dim fnt As Font = cFonts.GetFont(Me.HeaderFontName, Me.HeaderFontSize, Me.HeaderFontStyle)
            If Not (fnt Is Nothing) Then
                Me.m_objHeaderFontSize = m_Graphics.MeasureString("A", fnt)
                fnt.Dispose()
                fnt = Nothing
            End If
        End If

        ' Must run after the font measuring above, because HeaderSize comes from
        ' m_objHeaderFontSize; it also adds the columns CalcColSizes fills.
        Me.SetColWidths()


        Me.m_objRedBrush = New SolidBrush(Color.Red)
        Me.m_objLightGrayBrush = New SolidBrush(Color.LightGray)

        Me.m_objBlackPen = New Pen(Color.Black)
        Me.m_objRedPen = New Pen(Color.Red)
        Me.m_objRedPen.Width = 2

        ' Column sizes are computed once the columns exist and the fonts have been measured.
        Me.CalcColSizes()

        Dim objUp As Bitmap = Nothing
        Dim objDown As Bitmap = Nothing
        Dim objLeft As Bitmap = Nothing
        Dim objRight As Bitmap = Nothing

        ' Each image loads separately; if one fails, that key simply gets no image.
        Try
            objUp = cImageCache.LoadResource(My.Resources.Up)
        Catch ex As Exception
        End Try

        Try
            objDown = cImageCache.LoadResource(My.Resources.Down)
        Catch ex As Exception
        End Try

        Try
            objLeft = cImageCache.LoadResource(My.Resources.Left)
        Catch ex As Exception
        End Try

        Try
            objRight = cImageCache.LoadResource(My.Resources.Right)
        Catch ex As Exception
        End Try


        ' The key numbers match the slots PaintBackground uses: 1-2 scroll, 3-6 user keys, 7-8
        ' previous/next transaction.
        Me.InitKey(1, Me.m_objButtonColour, True, CustomJournalKey.enumButtonType.eScrollUp, String.Empty, objUp)
        Me.InitKey(2, Me.m_objButtonColour, True, CustomJournalKey.enumButtonType.eScrollDown, String.Empty, objDown)
        Me.InitKey(3, Me.m_objButtonColour, False, CustomJournalKey.enumButtonType.eUserKey1, String.Empty, Nothing)
        Me.InitKey(4, Me.m_objButtonColour, False, CustomJournalKey.enumButtonType.eUserKey2, String.Empty, Nothing)
        Me.InitKey(5, Me.m_objButtonColour, False, CustomJournalKey.enumButtonType.eUserKey3, String.Empty, Nothing)
        Me.InitKey(6, Me.m_objButtonColour, False, CustomJournalKey.enumButtonType.eUserKey4, String.Empty, Nothing)
        Me.InitKey(7, Me.m_objButtonColour, False, CustomJournalKey.enumButtonType.ePrevTrans, String.Empty, objLeft)
        Me.InitKey(8, Me.m_objButtonColour, False, CustomJournalKey.enumButtonType.eNextTrans, String.Empty, objRight)
        ' A 500 ms tick gives a one-second on/off flash cycle; the timer is not started in design
        ' mode.
        m_FlashTimer = New System.Windows.Forms.Timer
        m_FlashTimer.Interval = 500
        If Not (Me.DesignMode) Then
            m_FlashTimer.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' m_bFlashOn is toggled on every tick, and the message flag only while a flashing message is
    ''' set. Only the header strip is repainted, and only when mode text or a flashing message is
    ''' present and the header has height.
    ''' </summary>
    Private Sub m_FlashTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_FlashTimer.Tick
        Dim bFlash As Boolean = False
        If Me.m_bFlashOn Then
            Me.m_bFlashOn = False
        Else
            Me.m_bFlashOn = True
        End If
        If Me.m_szModeText.Length > 0 Then
            bFlash = True
        End If
        If Me.m_szMessageText.Length > 0 Then
            '## message
            If Me.m_bFlashMessage Then
                If Me.m_bMessageFlashOn Then
                    Me.m_bMessageFlashOn = False
                Else
                    Me.m_bMessageFlashOn = True
                End If
                bFlash = True
            End If
        End If
        If bFlash AndAlso (Me.HeaderSize > 0) Then
            Me.SafeInvalidateRect(New Rectangle(0, 0, Me.Width, Me.HeaderSize), True)
        End If
    End Sub

End Class
End Namespace
