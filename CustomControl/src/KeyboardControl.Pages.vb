Imports System.Drawing.Text
Imports System.Drawing.Drawing2D
Namespace CustomControl
Partial Public Class KeyboardControl
    Inherits Control

    Private Sub CalcKeyDimensions()
        Dim dDesiredHeight As Double
        Dim dTotalWidthRemainder As Double
        Dim dTotalHeightRemainder As Double
        Dim iTotalFrameWidth As Integer
        Dim iTotalFrameHeight As Integer

        Dim iHorizontalKeyPos As Integer
        Dim iVerticalKeyPos As Integer
        Dim iGapOffset As Integer
        Dim lXPos As Long
        Dim lYPos As Long
        Dim objKey As cButton


        'by the end of this procedure we should
        'know the size of each key and the area
        'of keys available and how many keys accross
        'and how many keys down we have room for

        'SO we need to know how many keys across and how many
        'keys down someone has required by reading the database
        'and if possible convert the keys, which may of been big
        'to a serialised number, ie treated like a 6x4 keyboard
        'for serialization

        'determine the current keyboard area
        'first take into account any page buttons

        'next find out how much space we have to work with
        'the actual drawing area minus the frame and the outer edge
        'and at some stage we may need to know if 3D effects are required
        'so we can allow for the 3D edge when sizing the keys
        Try
            m_iMaxWidth = Me.Width
        Catch ex As Exception
            m_iMaxWidth = 0
        End Try

        ' The page keys are not created or cleared when the control has no width yet.
        If m_iMaxWidth < 1 Then Return

        'at this stage we know how much room we have to work with
        'so we want to now take account for the page control buttons
        'so X number of keys accross must fit between the buttons
        'which need to be placed either at the bottom or on the side
        'lets do the bottom first as it is easier =)

        'allow for the space required for the page control keys
        'which will be as tall as the KEY height
        If m_bShowTitleBar Then
            m_iMaxHeight = Me.Height - m_iTitleHeight
        Else
            m_iMaxHeight = Me.Height
        End If

        If m_iMaxHeight < 1 Then Return

        'reduce the area down if we have
        'the page control keys to add
        Select Case m_eShowPageScrollKeys
            Case ePageScrollPos.eBottom
                ' Bottom page keys take one m_iPageScrollSize of height. Side page keys take that
                ' much width on each side.
                m_iMaxHeight -= m_iPageScrollSize
                ' Page keys are created once and kept, so later calls only reuse the existing
                ' objects.
                If m_objPageKeys(0) Is Nothing Then
                    m_objPageKeys(0) = New KeyboardControl.cButton(DefaultButtonColor, 1001, 1001, 1, 1L, cButton.eKeyBoardType.eNone)
                    m_objPageKeys(0).KeyType = cButton.enumKeyTypes.PageKeys
                    m_objPageKeys(0).KeyOffset = 2
                    m_objPageKeys(0).ButtonImage = m_objLeftBMP
                    m_objPageKeys(0).ImagePosition = Theme.ImagePosition.CentreNoSizing
                End If
                If m_objPageKeys(1) Is Nothing Then
                    m_objPageKeys(1) = New KeyboardControl.cButton(DefaultButtonColor, 1002, 1002, 1, 1L, cButton.eKeyBoardType.eNone)
                    m_objPageKeys(1).KeyType = cButton.enumKeyTypes.PageKeys
                    m_objPageKeys(1).KeyOffset = 1
                    m_objPageKeys(1).ButtonImage = m_objRightBMP
                    m_objPageKeys(1).ImagePosition = Theme.ImagePosition.CentreNoSizing
                End If
            Case ePageScrollPos.eSides
                m_iMaxWidth -= (m_iPageScrollSize * 2)
                If m_objPageKeys(0) Is Nothing Then
                    m_objPageKeys(0) = New KeyboardControl.cButton(DefaultButtonColor, 1003, 1003, 1, 1L, cButton.eKeyBoardType.eNone)
                    m_objPageKeys(0).KeyType = cButton.enumKeyTypes.PageKeys
                    m_objPageKeys(0).KeyOffset = 2
                    m_objPageKeys(0).ButtonImage = m_objLeftBMP
                    m_objPageKeys(0).ImagePosition = Theme.ImagePosition.CentreNoSizing
                End If
                If m_objPageKeys(1) Is Nothing Then
                    m_objPageKeys(1) = New KeyboardControl.cButton(DefaultButtonColor, 1004, 1004, 1, 1L, cButton.eKeyBoardType.eNone)
                    m_objPageKeys(1).KeyType = cButton.enumKeyTypes.PageKeys
                    m_objPageKeys(1).KeyOffset = 1
                    m_objPageKeys(1).ButtonImage = m_objRightBMP
                    m_objPageKeys(1).ImagePosition = Theme.ImagePosition.CentreNoSizing
                End If
            Case ePageScrollPos.eNone
                m_objPageKeys(0) = Nothing
                m_objPageKeys(1) = Nothing
        End Select

        'get a width value for the keyboard (alloting for the gap between the keys)
        iTotalFrameWidth = 0
        iTotalFrameHeight = 0

        If (KeyGap > 0) Then
            iTotalFrameWidth = (m_iKEYS_ACCROSS * KeyGap)
            iTotalFrameHeight = (m_iKEYS_DOWN * KeyGap)
        End If

        ' Both key counts must be at least 1. A zero count divides by zero, and CInt of the result
        ' throws. For a width of 600, 6 keys across and a gap of 4: frame 24, key width Floor(576
        ' / 6) = 96.
        dDesiredHeight = ((m_iMaxWidth - iTotalFrameWidth) / m_iKEYS_ACCROSS)
        m_iKeyWidth = CInt(Math.Floor(dDesiredHeight))

        dTotalWidthRemainder = (m_iMaxWidth - iTotalFrameWidth) - (m_iKeyWidth * m_iKEYS_ACCROSS)

        'next, find out the ideal height of the keys
        dDesiredHeight = ((m_iMaxHeight - iTotalFrameHeight) / m_iKEYS_DOWN)

        'store the actual keyheight - the maximum height
        m_iKeyHeight = CInt(Math.Floor(dDesiredHeight))

        ' For a height of 400 with a 30 title, 4 keys down and a gap of 4: 370 - 16 = 354, key
        ' height Floor(354 / 4) = 88, remainder 2, so the grid starts 1 pixel lower.
        dTotalHeightRemainder = (m_iMaxHeight - iTotalFrameHeight) - (m_iKeyHeight * m_iKEYS_DOWN)
        'now we know the overall height available for the keylayout
        'this is the max height we can wack into the keyboard drawing area
        'so how big can the actual keys be ??
        'now figure out the start positions of the keypad
        iHorizontalKeyPos = CInt(dTotalWidthRemainder / 2.0)
        iVerticalKeyPos = CInt(dTotalHeightRemainder / 2.0)

        'why would we CENTER this on the carpark@
        'FOR NOW, it looks best :-) And it doesn't allow for wrong mouseclicks
        If Me.SmallDevice Then
            ' Small devices keep the grid at the top and give the spare height to the bottom.
            iVerticalKeyPos = 0
        End If

        ''now we have the top and left corner offset where we
        ''should start drawing the keyboard from

        'work out the hoizontal and vertical offset of the KEYPAD from the 
        'edge of the control BUT we want to enlarge the key so it sits on the edge
        'of the keypad
        iGapOffset = 0
        If Me.KeyGap > 0 Then
            Try
                ' CInt rounds halves to even, so a gap of 5 gives an offset of 2 and a gap of 3
                ' also gives 2.
                iGapOffset = CInt(Me.KeyGap / 2)
            Catch ex As Exception
                iGapOffset = 0
            End Try
        End If

        ''now setup the start drawing x and y values
        Me.m_iStartXPos = iHorizontalKeyPos + iGapOffset
        If m_eShowPageScrollKeys = ePageScrollPos.eSides Then
            ' On the sides the grid starts after the left page key.
            m_iStartXPos += m_iPageScrollSize
        End If
        If m_bShowTitleBar Then
            m_iStartYPos = iVerticalKeyPos + m_iTitleHeight
        Else
            m_iStartYPos = iVerticalKeyPos
        End If

        m_iStartYPos += iGapOffset

        m_iMaxKeyboardWidth = m_iKeyWidth * m_iKEYS_ACCROSS

        'This position can be used to mark the Special Keys (Name, Location, Exit Program ...).
        Me.m_iKeyboardTop = Me.m_iStartYPos

        ''the collection will return us a pointer to this keypad
        ''based on code so this KeyCode - would be the SORT attribute of a
        ''cButton if the Keypad was treated as a standard listview
        Dim szCode As String
        Dim i As Integer
        Dim j As Integer
        Dim z As Integer
        Dim y As Integer

        ''this gives us the maximum limit for ANY
        ''key yPos value
        Dim iMaxLimit As Integer
        ' Key sizes and start positions are already stored at this point, so a page number of 0
        ' still updates the sizing before returning.
        If m_iCurrentPage <= 0 Then Return
        iMaxLimit = (m_iKEYS_ACCROSS) * m_iKEYS_DOWN

        If Not m_KeyboardPages Is Nothing Then
            ' Asking for a page number that has no page adds a new empty page under that number,
            ' so any caller passing an unchecked number grows m_KeyboardPages.
            If m_KeyboardPages.Contains(m_iCurrentPage) Then
                m_objCurrentPage = m_KeyboardPages(m_iCurrentPage)
            Else
                m_objCurrentPage = New KeyboardPage(m_iCurrentPage)
                m_KeyboardPages.Add(m_iCurrentPage, m_objCurrentPage)
            End If
        Else
            Return
        End If

        lXPos = m_iStartXPos
        lYPos = m_iStartYPos


        If m_objCurrentPage.m_CollKeys Is Nothing Then
            m_objCurrentPage.m_CollKeys = New Hashtable
        End If
        ' Columns are the outer loop and rows the inner, and cell codes are "column,row" counted
        ' from 1. lYPos returns to the top for each column.
        For i = 1 To m_iKEYS_ACCROSS
            For j = 1 To m_iKEYS_DOWN
                objKey = Nothing
                ''this gives us the address to find the key
                ''based on reference
                szCode = i & "," & j
                ''and get any kind of alert
                ''if we cant find it

                If m_objCurrentPage.m_CollKeys.ContainsKey(szCode) Then
                    ' Outside program mode a missing cell stays Nothing and is left blank, but lXPos
                    ' and lYPos still advance so the following keys keep their grid positions.
                    objKey = m_objCurrentPage.m_CollKeys(szCode)
                ElseIf Me.m_bProgramMode Then
                    objKey = New cButton(DefaultButtonColor, i, j, Me.m_iCurrentPage, Me.m_lLoadedLevel, cButton.eKeyBoardType.eNone)
                    objKey.TextColour = Me.m_DefaultFontColor
                    objKey.FontSize = m_iDefaultFontSize
                    objKey.FontStyle = m_eDefaultFontStyle
                    objKey.FontName = m_szDefaultFontName
                    objKey.ButtonState = Theme.States.Normal
                    objKey.SingleKeyHeight = Me.m_iKeyHeight
                    objKey.SingleKeyWidth = m_iKeyWidth
                    objKey.KeyGap = KeyGap
                    m_objCurrentPage.m_CollKeys.Add(szCode, objKey)
                End If

                If Me.m_bProgramMode Then
                    ' In program mode objKey is never Nothing here, because a missing key was
                    ' created just above. Cells covered by a merged key are created if absent and
                    ' given a span of 0 so they are skipped when sizing text.
                    If (objKey.KeysRight > 1) Or (objKey.KeysDown > 1) Then
                        For z = i To (i + objKey.KeysRight - 1)

                            For y = j To (j + objKey.KeysDown - 1)
                                Dim szSortCode As String
                                ''NEXT we might actually be looking at the SAME Key
                                Dim objBlankKey As cButton
                                objBlankKey = Nothing
                                ''we need to skip this key
                                szSortCode = (z) & "," & (y)

                                If szSortCode <> szCode Then
                                    If m_objCurrentPage.m_CollKeys.ContainsKey(szSortCode) Then
                                        objBlankKey = m_objCurrentPage.m_CollKeys(szSortCode)
                                    Else
                                        objBlankKey = New cButton(DefaultButtonColor, z, y, Me.m_iCurrentPage, Me.m_lLoadedLevel, cButton.eKeyBoardType.eNone)
                                        objBlankKey.TextColour = Me.m_DefaultFontColor
                                        objBlankKey.FontSize = m_iDefaultFontSize
                                        objBlankKey.FontName = m_szDefaultFontName
                                        objBlankKey.FontStyle = m_eDefaultFontStyle
                                        objBlankKey.ButtonState = Theme.States.Normal
                                        objBlankKey.SingleKeyHeight = m_iKeyHeight
                                        objBlankKey.SingleKeyWidth = m_iKeyWidth
                                        objBlankKey.KeyGap = KeyGap
                                        m_objCurrentPage.m_CollKeys.Add(szSortCode, objBlankKey)
                                    End If
                                    objBlankKey.KeysDown = 0
                                    objBlankKey.KeysRight = 0
                                End If
                            Next
                        Next
                    End If
                End If

                If Not objKey Is Nothing Then
                    objKey.xPos = CInt(lXPos)
                    objKey.yPos = CInt(lYPos)
                    objKey.SingleKeyWidth = m_iKeyWidth
                    objKey.KeyGap = KeyGap
                    objKey.SingleKeyHeight = m_iKeyHeight
                End If
                'here move the y pos down
                lYPos += (m_iKeyHeight + KeyGap)
                ' lYPos has already moved past the gap below this row, so m_iLastKeyPos is one key
                ' height plus one gap beyond the last row's top.
                If lYPos > m_iLastKeyPos Then m_iLastKeyPos = CInt(lYPos)
            Next
            lXPos += (m_iKeyWidth + KeyGap)
            ' After the last row this equals m_iStartYPos + m_iKEYS_DOWN * (m_iKeyHeight +
            ' KeyGap).
            m_iKeyboardHeight = lYPos
            lYPos = m_iStartYPos
        Next
        ' The 200 ms timer is created once in program mode and then kept; it is not created in the
        ' designer.
        If Not Me.DesignMode Then
            If Me.m_bProgramMode = True Then
                If m_Timer Is Nothing Then
                    m_Timer = New System.Windows.Forms.Timer
                    m_Timer.Interval = 200
                    m_Timer.Start()
                End If
            End If
        End If


    End Sub

    Public ReadOnly Property NextPage() As Integer
        Get
            Dim iNewPage As Integer
            Dim iCurrentPage As Integer
            Dim i As Integer

            Dim iLowest As Integer

            iCurrentPage = Me.CurrentPage
            i = Integer.MaxValue
            iLowest = -1

            If Me.m_KeyboardPages.Count > 0 Then
                Dim objList As ArrayList
                Dim iPageNo As Integer

                ' The page numbers are sorted, and the first one above the current page wins.
                ' Otherwise this wraps to the lowest page, and it returns 1 when there are no
                ' pages.
                objList = New ArrayList(Me.m_KeyboardPages.Keys)
                objList.Sort()

                For Each iPageNo In objList
                    If iPageNo > iCurrentPage Then
                        iNewPage = iPageNo
                        Return iNewPage
                    Else
                        ''keep a track of the lowest
                        If iPageNo < i Then i = iPageNo
                    End If
                Next
                If i = Integer.MaxValue Then
                    i = 0
                End If
                If iLowest = -1 Then iLowest = i
            Else
                iLowest = 1
            End If

            iNewPage = iLowest
            Return iNewPage
        End Get
    End Property

    Public ReadOnly Property PrevPage() As Integer
        Get
            Dim iNewPage As Integer
            Dim iCurrentPage As Integer
            Dim i As Integer

            Dim iLowest As Integer

            iCurrentPage = Me.CurrentPage
            i = 0
            iLowest = -1

            If Me.m_KeyboardPages.Count > 0 Then
                Dim objList As ArrayList
                Dim iIndex As Integer
                Dim iPageNo As Integer

                objList = New ArrayList(Me.m_KeyboardPages.Keys)
                objList.Sort()

                ' Walks down from the highest page, so the first number below the current page is
                ' the nearest previous. Otherwise this wraps to the highest page, and it returns 1
                ' when there are no pages.
                For iIndex = objList.Count - 1 To 0 Step -1
                    iPageNo = CInt(objList(iIndex))
                    If iPageNo < iCurrentPage Then
                        iNewPage = iPageNo
                        Return iNewPage
                    Else
                        ''keep a track of the highest
                        If iPageNo > i Then i = iPageNo
                    End If
                Next
                If iLowest = -1 Then iLowest = i
            Else
                iLowest = 1
            End If

            iNewPage = iLowest
            Return iNewPage
        End Get
    End Property

    Public ReadOnly Property MaxPage() As Integer
        Get
            If Not m_KeyboardPages Is Nothing Then
                ' This is a count, not the highest page number, so the two differ once numbering
                ' has gaps.
                Return Me.m_KeyboardPages.Count
            End If
            Return 0
        End Get
    End Property

    Private Sub SizeKeysToFit()
        ''NOW if this is a small device don't we really need to
        ''determine the size of THIS DEVICE and then size the keys
        ''so the font fits the keys ??? WOULDNT THIS MAKE SENSE ON A SMALL DEVICE???????
        If m_objCurrentPage Is Nothing Then Exit Sub
        Dim objKey As cButton
        Dim objGR As Graphics
        Dim objFont As Font
        Try
            objGR = Me.CreateGraphics()
        Catch ex As Exception
            objGR = Nothing
        End Try

        If objGR Is Nothing Then Exit Sub

        For Each objEntry As DictionaryEntry In m_objCurrentPage.m_CollKeys
            objKey = objEntry.Value
            If Not objKey Is Nothing Then
                ''NOW for small devices lets resize the font on the keys given that that are standard sized
                ''14X56 etc
                If (objKey.KeysDown > 0) And (objKey.KeysRight > 0) Then
                    If objKey.KeyText.Length > 0 Then
                        ' The font falls back from the key's own font to the control default, then
                        ' to DEFAULT_FONT, with a size of at least 1.
                        If objKey.FontSize < 1 Then objKey.FontSize = Me.m_iDefaultFontSize
                        If objKey.FontName.Length = 0 Then
                            objKey.FontName = Me.m_szDefaultFontName
                            If objKey.FontName.Length = 0 Then objKey.FontName = DEFAULT_FONT
                        End If
                        If objKey.FontSize < 1 Then objKey.FontSize = 1
                        objFont = cFonts.GetFont(objKey.FontName, objKey.FontSize, objKey.FontStyle)
                        modColorFunctions.GetSize(objGR, objFont, objKey.KeyText, objKey.Rect.Width, objKey.Rect.Height, True)
                        objKey.FontSize = objFont.Size
                        objFont.Dispose()
                        objFont = Nothing
                    End If

                End If
            End If

        Next
        objGR.Dispose()
    End Sub

    'this sets what the program will allow loaded pages from
    'the database, which are IMAGE files, may not be available to
    'all levels, so they need to have the users press ONE key and
    'have an appropriate page sequence for that level

    Public Sub DrawKeyboard(ByVal bProgramMode As Boolean, ByVal lLevel As Long, ByVal iPageNo As Integer)

        If Not bProgramMode Then
            ' In run mode an unknown page falls back to the lowest existing page, and to 0 when
            ' there are none, which returns below. In program mode any number of 1 or more is
            ' accepted, and CalcKeyDimensions creates the page if needed.
            iPageNo = CheckPage(iPageNo)
        End If
        If iPageNo < 1 Then Return
        m_bProgramMode = bProgramMode

        ''
        ''In here does the keypad load media items from the database
        ''or have already been provided with the items
        ''we dont have this ability as it will make the app far too complex

        'the card data has already done 
        ''all that work and sends us HTML pages with the images pre defined
        ''swap them how you like it.


        If Not m_StockQtyFlashTimer Is Nothing Then
            m_StockQtyFlashTimer.Enabled = False

            Try
                m_StockQtyFlashTimer.Dispose()
                m_StockQtyFlashTimer = Nothing
            Catch ex As Exception

            End Try
        End If

        Dim objVItem As cMediaItem
        If Not Me.m_collVideoFiles Is Nothing Then
            For Each objEntry As DictionaryEntry In m_collVideoFiles
                objVItem = objEntry.Value
                If Not objVItem.m_objMedia Is Nothing Then
                    objVItem.m_objMedia.Visible = False
                End If
            Next
        End If

        ''just in case we changed the flags
        Me.m_iCurrentPage = iPageNo
        Me.m_lLoadedLevel = lLevel
        CalcKeyDimensions()
        If (Not m_bProgramMode) Then
            If Me.SmallDevice Then
                Me.SizeKeysToFit()
            End If
        End If


        If (Not m_bProgramMode) Then
            ' The threshold only decides whether to scan. A timer is started by the first PLU key
            ' with an enabled stock record, and quantities are not compared here.
            If Me.FlashWhenStockQtyBelow > 0 Then
                If Not m_objCurrentPage Is Nothing Then
                    Try
                        For Each objEntry As DictionaryEntry In m_objCurrentPage.m_CollKeys
                            Dim objKey As cButton
                            objKey = objEntry.Value
                            If Not objKey Is Nothing Then
                                If (objKey.KeyType = cButton.enumKeyTypes.Plu) Then
                                    ''we are counting down by a group as well
                                    Dim objSQty As cStockQty
                                    ' A count-down group takes precedence over the key's own PLU
                                    ' offset.
                                    If objKey.CountDownGroup > 0 Then
                                        objSQty = GetStockRec(objKey.CountDownGroup, False, eNumCountDownType.eGroup)
                                    Else
                                        objSQty = GetStockRec(objKey.KeyOffset, False, eNumCountDownType.ePLU)
                                    End If

                                    If Not objSQty Is Nothing Then
                                        If objSQty.m_bEnabled Then
                                            If m_StockQtyFlashTimer Is Nothing Then m_StockQtyFlashTimer = New System.Windows.Forms.Timer
                                            m_StockQtyFlashTimer.Interval = 1000
                                            m_StockQtyFlashTimer.Enabled = True
                                            Exit For
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Catch ex As Exception

                    End Try

                End If
            End If
        End If
        SafeInvalidate()
    End Sub

    Public Property CurrentPage() As Integer
        Get
            Return m_iCurrentPage
        End Get
        Set(ByVal value As Integer)
            ' The value goes through CheckPage, so an unknown page becomes the lowest existing
            ' page. With no pages it becomes 0, which CalcKeyDimensions then stops on.
            If value <= 0 Then Return
            ''this now sets the page no to
            ''erm the page we want to jump to !!!
            value = CheckPage(value)
            ' Nothing is recalculated when the resolved page is already current.
            If value <> m_iCurrentPage Then
                m_iCurrentPage = value
                CalcKeyDimensions()
                SafeInvalidate()
            End If
        End Set
    End Property

    Public Sub AdvancePage()

        Dim objEntry As DictionaryEntry
        Dim objPage As KeyboardPage
        Dim objList As System.Collections.SortedList

        Dim iLowest As Integer
        Dim bNext As Boolean
        Dim iNewPage As Integer
        iNewPage = -1
        iLowest = -1

        ''if better to store the pages in a sorted ORDER
        ''then we wouldn't have to do this heap of crap
        ''each time we want to progress a page next
        objList = New System.Collections.SortedList

        ' Two pages with the same m_iPageNo would make SortedList.Add throw.
        For Each objEntry In Me.m_KeyboardPages
            objPage = CType(objEntry.Value, KeyboardPage)
            ''this isn't so crap
            objList.Add(objPage.m_iPageNo, CObj(objPage))
        Next

        bNext = False

        For Each objEntry In objList
            objPage = CType(objEntry.Value, KeyboardPage)
            If iLowest = -1 Then iLowest = objPage.m_iPageNo
            If bNext Then
                ''we should find the next page WE WANT TO GO TO
                iNewPage = objPage.m_iPageNo
                Exit For
            Else
                If objPage.m_iPageNo = Me.CurrentPage Then bNext = True
            End If
        Next

        ' Past the last page, or when the current page is not found, this wraps to the lowest.
        ' With no pages nothing changes.
        If iNewPage = -1 Then iNewPage = iLowest

        If iNewPage <> -1 Then Me.CurrentPage = iNewPage
    End Sub

    Public Sub BackPage()

        Dim objEntry As DictionaryEntry
        Dim objPage As KeyboardPage
        Dim objList As System.Collections.SortedList

        Dim iHighest, iPrev As Integer
        Dim iNewPage As Integer
        iNewPage = -1
        iHighest = -1

        ''if better to store the pages in a sorted ORDER
        ''then we wouldn't have to do this heap of crap
        ''each time we want to progress a page next
        objList = New System.Collections.SortedList

        For Each objEntry In Me.m_KeyboardPages
            objPage = CType(objEntry.Value, KeyboardPage)
            objList.Add(objPage.m_iPageNo, CObj(objPage))
            If objPage.m_iPageNo > iHighest Then iHighest = objPage.m_iPageNo
        Next

        iPrev = -1

        For Each objEntry In objList
            objPage = CType(objEntry.Value, KeyboardPage)

            If objPage.m_iPageNo = Me.CurrentPage Then
                ''then the page BEFORE THIS is the one we want
                iNewPage = iPrev
            End If
            iPrev = objPage.m_iPageNo
        Next

        ''THIS MEANS that we were ON THE FIRST PAGE 
        ''AND WE WANT THE LAST ONE
        If iNewPage = -1 Then iNewPage = iHighest

        If iNewPage <> -1 Then Me.CurrentPage = iNewPage
    End Sub

    Private Function CheckPage(ByVal iPageNo As Integer) As Integer
        Dim objEntry As DictionaryEntry
        Dim objKeyPage As KeyboardPage
        Dim iLowest As Integer
        ' 65535 marks that no page was seen. The result is the requested page if it exists,
        ' otherwise the lowest page, or 0 when there are none.
        iLowest = 65535
        For Each objEntry In m_KeyboardPages
            objKeyPage = CType(objEntry.Value, KeyboardPage)
            ''we're just checking the key actually EXISTS 
            ''on the keypad
            If objKeyPage.m_iPageNo < iLowest Then iLowest = objKeyPage.m_iPageNo

            If objKeyPage.m_iPageNo = iPageNo Then
                Return iPageNo
            End If
        Next
        If iLowest = 65535 Then iLowest = 0
        Return iLowest
    End Function

    Public Sub InsertPage(ByVal szAppPath As String, ByVal bAddPageKeys As Boolean)
        Dim objPage As KeyboardPage
        Dim objEntry As DictionaryEntry
        Dim i As Integer

        ' The new page always goes directly after the current one.
        i = m_iCurrentPage + 1

        Dim bExists As Boolean
        bExists = False
        Dim hTemp As Hashtable

        hTemp = New Hashtable

        For Each objEntry In Me.m_KeyboardPages
            objPage = CType(objEntry.Value, KeyboardPage)
            If objPage.m_iPageNo = i Then
                bExists = True
                Exit For
            End If
        Next

        ' Page numbers are the table keys, so renumbering in place would collide. Every page above
        ' the current one moves up by one and is marked changed, and the table is rebuilt from
        ' clones under the new numbers.
        If bExists Then
            For Each objEntry In Me.m_KeyboardPages
                objPage = CType(objEntry.Value, KeyboardPage)
                If objPage.m_iPageNo > m_iCurrentPage Then
                    objPage.m_iPageNo += 1
                    objPage.MarkAllChanged()
                End If
                ' Pages are replaced by clones, so references to page objects taken before this
                ' call no longer point into m_KeyboardPages.
                hTemp.Add(objPage.m_iPageNo, objPage.Clone)
            Next
            m_KeyboardPages.Clear()

            For Each objEntry In hTemp
                objPage = CType(objEntry.Value, KeyboardPage)
                m_KeyboardPages.Add(objPage.m_iPageNo, CObj(objPage))
            Next
            hTemp.Clear()

            hTemp = Nothing
        End If

        m_iCurrentPage += 1

        Dim iPgKeys As Integer
        iPgKeys = (m_iKEYS_ACCROSS * m_iKEYS_DOWN)
        ''at the moment we have updated from the bottom page up to the top
        ''this means that any indexes in the database MUST be 1
        ''less than what they really are.

        m_objCurrentPage = New KeyboardPage(m_iCurrentPage)
        m_KeyboardPages.Add(m_iCurrentPage, m_objCurrentPage)

        CalcKeyDimensions()


        ' Keys only exist on the new page in program mode. Otherwise this loop finds nothing to
        ' convert.
        If bAddPageKeys Then
            Dim objKey As cButton
            ''scan for the end keys and 
            ''convert them to page control
            ''like keys
            For Each objEntry In m_objCurrentPage.m_CollKeys
                objKey = CType(objEntry.Value, cButton)
                ' The bottom-right cell becomes the next-page key (offset 1) and the cell to its
                ' left the previous-page key (offset 2), matching the offsets of the bottom page
                ' keys.
                If (objKey.Col = m_iKEYS_ACCROSS) And (objKey.Row = m_iKEYS_DOWN) Then
                    objKey.SetImageFileName(szAppPath, "RightArrow.bmp")
                    objKey.KeyText = ""
                    objKey.ImagePosition = Theme.ImagePosition.CentreNoSizing
                    objKey.KeyType = cButton.enumKeyTypes.PageKeys
                    objKey.KeyOffset = 1
                End If
                If ((objKey.Col = m_iKEYS_ACCROSS - 1) And (objKey.Row = m_iKEYS_DOWN)) Then
                    objKey.SetImageFileName(szAppPath, "LeftArrow.bmp")
                    objKey.KeyText = ""
                    objKey.ImagePosition = Theme.ImagePosition.CentreNoSizing
                    objKey.KeyType = cButton.enumKeyTypes.PageKeys
                    objKey.KeyOffset = 2
                End If
            Next
        End If
        Me.SafeInvalidate()
    End Sub

    Public ReadOnly Property DeletedKeys() As System.Collections.Hashtable
        Get
            Return m_CollKeysToDelete
        End Get
    End Property

    Public Sub RemoveCurrentPage()
        Dim objKey As cButton
        Dim objPage As KeyboardPage
        Dim objEntry As DictionaryEntry
        If m_objCurrentPage Is Nothing Then
            Exit Sub
        End If
        For Each objEntry In m_objCurrentPage.m_CollKeys
            objKey = CType(objEntry.Value, cButton)
            ' Keys never saved (DatabaseID 0) are simply dropped. Saved ones are queued by
            ' DatabaseID, and queuing an ID that is already present makes Hashtable.Add throw.
            If objKey.DatabaseID > 0 Then
                m_CollKeysToDelete.Add(objKey.DatabaseID, objKey)
            End If
        Next


        If m_KeyboardPages.Contains(m_iCurrentPage) Then
            m_KeyboardPages.Remove(m_iCurrentPage)


        End If

        Dim objTemp As Hashtable = New Hashtable

        For Each objEntry In Me.m_KeyboardPages
            objPage = CType(objEntry.Value, KeyboardPage)
            ' Pages above the removed one move down by one and are marked changed, then the table
            ' is rebuilt from clones under the new numbers, as in InsertPage.
            If objPage.m_iPageNo > m_iCurrentPage Then
                objPage.m_iPageNo -= 1
                objPage.MarkAllChanged()
            End If
            objTemp.Add(objPage.m_iPageNo, objPage.Clone)
        Next
        m_KeyboardPages.Clear()

        For Each objEntry In objTemp
            objPage = CType(objEntry.Value, KeyboardPage)
            m_KeyboardPages.Add(objPage.m_iPageNo, CObj(objPage))
        Next

        objTemp.Clear()
        objTemp = Nothing

        ''we need to move to the server page now
        ''if this was the last page in the list
        ''and it previously did NOT exist then 
        ''we will need to insert a new page 
        ''to replace this
        Me.BackPage()

        ' If the removed page was the only one, BackPage finds nothing and leaves the number
        ' unchanged, so this call re-creates an empty page under the same number.
        CalcKeyDimensions()
        Me.SafeInvalidate()
    End Sub

    Private Sub DoHiLightKey(ByRef objKey As cButton, ByRef objGraphics As Graphics)
        Dim rect As System.Drawing.Rectangle
        Dim objBrush As Drawing2D.HatchBrush
        Dim objPen As Pen
        ' Highlighting is drawn only in program mode with highlighting enabled.
        If m_bHilightEnabled And m_bProgramMode Then
            Dim iVKeys As Integer
            Dim iHKeys As Integer
            Dim iWidth As Integer
            Dim iHeight As Integer
            iVKeys = 0
            iHKeys = 0

            If objKey.KeysDown > 1 Then iVKeys = Me.KeyGap * (objKey.KeysDown - 1)

            If objKey.KeysRight > 1 Then iHKeys = Me.KeyGap * (objKey.KeysRight - 1)

            ' A key spanning 2 columns at width 96 with a gap of 4 covers 96 * 2 + 4 = 200,
            ' bridging the inner gap.
            iWidth = (m_iKeyWidth * objKey.KeysRight) + iHKeys
            iHeight = (m_iKeyHeight * objKey.KeysDown) + iVKeys

            If objKey.Hilight Then
                ''SO how to we know HOW to hilight ???
                rect.X = objKey.xPos
                rect.Y = objKey.yPos
                rect.Height = iHeight
                rect.Width = iWidth
                ' The colour is m_ArrayCols(m_lTickCol), so the outline changes whenever that
                ' index changes.
                objPen = New Pen(Me.m_ArrayCols(Me.m_lTickCol))    ''need to choose a flashing colour RD/GR
                objPen.DashStyle = DashStyle.Solid
                objPen.Width = 3
                objBrush = New Drawing2D.HatchBrush(HatchStyle.BackwardDiagonal, Me.m_ArrayCols(Me.m_lTickCol), Color.Transparent)

                If Not objGraphics Is Nothing Then
                    objGraphics.FillRectangle(objBrush, rect)
                    objGraphics.DrawRectangle(objPen, rect)
                End If

                Try
                    objBrush.Dispose()
                    objBrush = Nothing
                Catch ex As Exception

                End Try

                Try
                    objPen.Dispose()
                    objPen = Nothing
                Catch ex As Exception

                End Try

            End If
        End If
    End Sub

End Class
End Namespace
