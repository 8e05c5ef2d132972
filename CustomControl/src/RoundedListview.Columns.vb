' Builds and stores the column layout of the RoundedListview and exposes its item list, selection,
' scrolling, toggle and font defaults. Layout lives in m_arrCols: one cExtendedListColoum per row,
' each holding parallel arrays of width, justification, header text, data type and column type,
' all indexed by the same zero-based column slot. Every AddCol overload follows the same order:
' grow the row array, seed a newly added row's widths from the row above, grow all parallel arrays
' together, then write the slot. Widths are pixel measurements of a sample string taken by
' GetCharWidth with the default font, so they follow DefaultFontName and DefaultFontSize at the
' time of the call.
Option Explicit On
Option Infer Off
Imports CustomControl.modColorFunctions
Imports CustomControl.Theme


Namespace CustomControl
Partial Public Class RoundedListview
    Inherits Control

#Region "Member Variables"


#End Region

#Region "View/Columns"

#Region "New for Checklist Summary / Displaymonitor"
    ''' <summary>
    ''' Takes one-based column and row numbers and converts them to zero-based slots, so AddCol(3,
    ''' 2, ...) writes slot 2 of row index 1.
    ''' </summary>
    Public Sub AddCol(iColNo As Integer, iItemRow As Integer, szChars As String, eJustify As StringAlignment, szHeaderText As String, eDataType As enumDataType)
        Dim lIndex As Long = iItemRow - 1
        Dim iIndex As Integer = iColNo - 1

        ' A fresh array holds lIndex+1 empty rows, so the growth block below is skipped and the
        ' row object is created by the Nothing check further down.
        If m_arrCols Is Nothing Then ReDim m_arrCols(lIndex)
        ' Runs only when the row array must grow. If rows are skipped, say going from one row
        ' straight to row 3, the row in between stays Nothing.
        If m_arrCols.Length < (lIndex + 1) Then
            ReDim Preserve m_arrCols(lIndex)
            m_arrCols(lIndex) = New cExtendedListColoum

            'Copy sizes from row above
            Dim iAboveCount As Integer = -1
            Try
                ' Reading arrSize of a missing row above, or of one with no widths, throws. The
                ' Catch turns that into -1, so nothing is copied.
                iAboveCount = m_arrCols(lIndex - 1).arrSize.Length - 1
            Catch ex As Exception
                iAboveCount = -1
            End Try

            If iAboveCount > -1 Then
                ' Only widths are inherited from the row above. Justify, header text and the type
                ' arrays are still Nothing and get created by the checks below.
                ReDim m_arrCols(lIndex).arrSize(iAboveCount)
                For i As Integer = 0 To iAboveCount
                    m_arrCols(lIndex).arrSize(i) = m_arrCols(lIndex - 1).arrSize(i)
                Next
            End If
        End If

        If (m_arrCols(lIndex) Is Nothing) Then m_arrCols(lIndex) = New cExtendedListColoum

        ' Each array is created only when absent, sized to reach iIndex. An existing array is left
        ' at its length.
        If m_arrCols(lIndex).arrSize Is Nothing Then ReDim m_arrCols(lIndex).arrSize(iIndex)
        If m_arrCols(lIndex).eJustify Is Nothing Then ReDim m_arrCols(lIndex).eJustify(iIndex)
        If m_arrCols(lIndex).eDataType Is Nothing Then ReDim m_arrCols(lIndex).eDataType(iIndex)
        If m_arrCols(lIndex).szHeaderText Is Nothing Then ReDim m_arrCols(lIndex).szHeaderText(iIndex)
        ' The length of arrSize decides whether all parallel arrays grow, so every attribute of a
        ' column shares one slot index.
        If m_arrCols(lIndex).arrSize.Length < (iIndex + 1) Then
            ReDim Preserve m_arrCols(lIndex).arrSize(iIndex)
            ReDim Preserve m_arrCols(lIndex).eJustify(iIndex)
            ReDim Preserve m_arrCols(lIndex).szHeaderText(iIndex)
            ReDim Preserve m_arrCols(lIndex).eDataType(iIndex)
        End If
        ' The width is stored in pixels measured from szChars rather than as a character count, so
        ' "XXXXXXXX" sets a column wide enough for eight X glyphs in the default font.
        m_arrCols(lIndex).Size(iIndex) = Me.GetCharWidth(szChars)
        m_arrCols(lIndex).Justify(iIndex) = eJustify
        m_arrCols(lIndex).HeaderText(iIndex) = szHeaderText
        m_arrCols(lIndex).DataType(iIndex) = eDataType

    End Sub

    ''' <summary>
    ''' Same steps as the overload above, and it also keeps an eColType array so the caller's column
    ''' type can be stored in the slot.
    ''' </summary>
    Public Sub AddCol(iColNo As Integer, iItemRow As Integer, szChars As String, eJustify As StringAlignment, szHeaderText As String, eDataType As enumDataType, colType As eColType)
        Dim lIndex As Long = iItemRow - 1
        Dim iIndex As Integer = iColNo - 1

        If m_arrCols Is Nothing Then ReDim m_arrCols(lIndex)
        If m_arrCols.Length < (lIndex + 1) Then
            ReDim Preserve m_arrCols(lIndex)
            m_arrCols(lIndex) = New cExtendedListColoum

            'Copy sizes from row above
            Dim iAboveCount As Integer = -1
            Try
                iAboveCount = m_arrCols(lIndex - 1).arrSize.Length - 1
            Catch ex As Exception
                iAboveCount = -1
            End Try

            If iAboveCount > -1 Then
                ReDim m_arrCols(lIndex).arrSize(iAboveCount)
                For i As Integer = 0 To iAboveCount
                    m_arrCols(lIndex).arrSize(i) = m_arrCols(lIndex - 1).arrSize(i)
                Next
            End If
        End If

        If (m_arrCols(lIndex) Is Nothing) Then m_arrCols(lIndex) = New cExtendedListColoum

        If m_arrCols(lIndex).arrSize Is Nothing Then ReDim m_arrCols(lIndex).arrSize(iIndex)
        If m_arrCols(lIndex).eJustify Is Nothing Then ReDim m_arrCols(lIndex).eJustify(iIndex)
        If m_arrCols(lIndex).eDataType Is Nothing Then ReDim m_arrCols(lIndex).eDataType(iIndex)
        If m_arrCols(lIndex).szHeaderText Is Nothing Then ReDim m_arrCols(lIndex).szHeaderText(iIndex)
        If m_arrCols(lIndex).eColType Is Nothing Then ReDim m_arrCols(lIndex).eColType(iIndex)
        If m_arrCols(lIndex).arrSize.Length < (iIndex + 1) Then
            ReDim Preserve m_arrCols(lIndex).arrSize(iIndex)
            ReDim Preserve m_arrCols(lIndex).eJustify(iIndex)
            ReDim Preserve m_arrCols(lIndex).szHeaderText(iIndex)
            ReDim Preserve m_arrCols(lIndex).eDataType(iIndex)
            ReDim Preserve m_arrCols(lIndex).eColType(iIndex)
        End If
        m_arrCols(lIndex).Size(iIndex) = Me.GetCharWidth(szChars)
        m_arrCols(lIndex).Justify(iIndex) = eJustify
        m_arrCols(lIndex).HeaderText(iIndex) = szHeaderText
        m_arrCols(lIndex).DataType(iIndex) = eDataType
        m_arrCols(lIndex).ColType(iIndex) = colType

    End Sub
#End Region

    ''' <summary>
    ''' Changes a width only in the first row (index 0) and leaves other rows unchanged. The width
    ''' comes from iCharSize repeated X characters.
    ''' </summary>
    Public Sub ResizeCol(iColNo As Integer, iCharSize As Integer)

        'Clip chars to charsize
        Dim iRow As Integer = 0
        Dim szChars As String = "X"
        ' PadLeft on "X" gives iCharSize X's, e.g. 5 becomes "XXXXX". A size of 0 or 1 leaves the
        ' single "X".
        szChars = szChars.PadLeft(iCharSize, "X")

        If m_arrCols IsNot Nothing Then
            If m_arrCols.Length >= iRow + 1 Then
                ' A row created here has no arrSize, so the assignment below throws and the width
                ' is not set.
                If (m_arrCols(iRow) Is Nothing) Then m_arrCols(iRow) = New cExtendedListColoum
                ' A column number outside the row's width array is caught and written to debug
                ' output, leaving the layout unchanged.
                Try
                    m_arrCols(iRow).arrSize(iColNo - 1) = GetCharWidth(szChars)
                Catch ex As Exception
                    Debug.Print(ex.Message)
                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' Unlike the overloads that take a data type, this one also keeps the sample text in
    ''' arrSizeChars. It sets the data type to eNotSet and the column type to eText.
    ''' </summary>
    Public Sub AddCol(iColNo As Integer, iItemRow As Integer, szChars As String, eJustify As StringAlignment, szHeaderText As String)
        Dim lIndex As Long = iItemRow - 1
        Dim iIndex As Integer = iColNo - 1

        If m_arrCols Is Nothing Then ReDim m_arrCols(lIndex)
        If m_arrCols.Length < (lIndex + 1) Then
            ReDim Preserve m_arrCols(lIndex)
            m_arrCols(lIndex) = New cExtendedListColoum

            'Copy sizes from row above
            Dim iAboveCount As Integer = -1
            Try
                iAboveCount = m_arrCols(lIndex - 1).arrSize.Length - 1
            Catch ex As Exception
                iAboveCount = -1
            End Try

            If iAboveCount > -1 Then
                ReDim m_arrCols(lIndex).arrSize(iAboveCount)
                For i As Integer = 0 To iAboveCount
                    m_arrCols(lIndex).arrSize(i) = m_arrCols(lIndex - 1).arrSize(i)
                Next
            End If
        End If

        If (m_arrCols(lIndex) Is Nothing) Then m_arrCols(lIndex) = New cExtendedListColoum

        If m_arrCols(lIndex).arrSize Is Nothing Then ReDim m_arrCols(lIndex).arrSize(iIndex)
        If m_arrCols(lIndex).arrSizeChars Is Nothing Then ReDim m_arrCols(lIndex).arrSizeChars(iIndex)
        If m_arrCols(lIndex).eJustify Is Nothing Then ReDim m_arrCols(lIndex).eJustify(iIndex)
        If m_arrCols(lIndex).eDataType Is Nothing Then ReDim m_arrCols(lIndex).eDataType(iIndex)
        If m_arrCols(lIndex).szHeaderText Is Nothing Then ReDim m_arrCols(lIndex).szHeaderText(iIndex)
        If m_arrCols(lIndex).arrSize.Length < (iIndex + 1) Then
            ReDim Preserve m_arrCols(lIndex).arrSize(iIndex)
            ReDim Preserve m_arrCols(lIndex).arrSizeChars(iIndex)
            ReDim Preserve m_arrCols(lIndex).eJustify(iIndex)
            ReDim Preserve m_arrCols(lIndex).szHeaderText(iIndex)
            ReDim Preserve m_arrCols(lIndex).eDataType(iIndex)
        End If
        ' The sample string is kept alongside its measured width.
        m_arrCols(lIndex).SizeChars(iIndex) = szChars
        m_arrCols(lIndex).Size(iIndex) = Me.GetCharWidth(szChars)
        m_arrCols(lIndex).Justify(iIndex) = eJustify
        m_arrCols(lIndex).HeaderText(iIndex) = szHeaderText
        m_arrCols(lIndex).DataType(iIndex) = enumDataType.eNotSet
        m_arrCols(lIndex).ColType(iIndex) = RoundedListview.eColType.eText
    End Sub

    ''' <summary>
    ''' Same as the overload above, except the caller chooses the column type and an eColType array
    ''' is allocated for it.
    ''' </summary>
    Public Sub AddCol(iColNo As Integer, iItemRow As Integer, szChars As String, eJustify As StringAlignment, szHeaderText As String, colType As eColType)
        Dim lIndex As Long = iItemRow - 1
        Dim iIndex As Integer = iColNo - 1

        If m_arrCols Is Nothing Then ReDim m_arrCols(lIndex)
        If m_arrCols.Length < (lIndex + 1) Then
            ReDim Preserve m_arrCols(lIndex)
            m_arrCols(lIndex) = New cExtendedListColoum

            'Copy sizes from row above
            Dim iAboveCount As Integer = -1
            Try
                iAboveCount = m_arrCols(lIndex - 1).arrSize.Length - 1
            Catch ex As Exception
                iAboveCount = -1
            End Try

            If iAboveCount > -1 Then
                ReDim m_arrCols(lIndex).arrSize(iAboveCount)
                For i As Integer = 0 To iAboveCount
                    m_arrCols(lIndex).arrSize(i) = m_arrCols(lIndex - 1).arrSize(i)
                Next
            End If
        End If

        If (m_arrCols(lIndex) Is Nothing) Then m_arrCols(lIndex) = New cExtendedListColoum

        If m_arrCols(lIndex).arrSize Is Nothing Then ReDim m_arrCols(lIndex).arrSize(iIndex)
        If m_arrCols(lIndex).arrSizeChars Is Nothing Then ReDim m_arrCols(lIndex).arrSizeChars(iIndex)
        If m_arrCols(lIndex).eJustify Is Nothing Then ReDim m_arrCols(lIndex).eJustify(iIndex)
        If m_arrCols(lIndex).eDataType Is Nothing Then ReDim m_arrCols(lIndex).eDataType(iIndex)
        If m_arrCols(lIndex).szHeaderText Is Nothing Then ReDim m_arrCols(lIndex).szHeaderText(iIndex)
        If m_arrCols(lIndex).eColType Is Nothing Then ReDim m_arrCols(lIndex).eColType(iIndex)
        If m_arrCols(lIndex).arrSize.Length < (iIndex + 1) Then
            ReDim Preserve m_arrCols(lIndex).arrSize(iIndex)
            ReDim Preserve m_arrCols(lIndex).arrSizeChars(iIndex)
            ReDim Preserve m_arrCols(lIndex).eJustify(iIndex)
            ReDim Preserve m_arrCols(lIndex).szHeaderText(iIndex)
            ReDim Preserve m_arrCols(lIndex).eDataType(iIndex)
            ReDim Preserve m_arrCols(lIndex).eColType(iIndex)
        End If
        m_arrCols(lIndex).SizeChars(iIndex) = szChars
        m_arrCols(lIndex).Size(iIndex) = Me.GetCharWidth(szChars)
        m_arrCols(lIndex).Justify(iIndex) = eJustify
        m_arrCols(lIndex).HeaderText(iIndex) = szHeaderText
        m_arrCols(lIndex).DataType(iIndex) = enumDataType.eNotSet
        m_arrCols(lIndex).ColType(iIndex) = colType
    End Sub
#End Region

    ''' <summary>
    ''' Measures the rendered width of szChars in the default font name at the given size and style.
    ''' Nothing text is measured as "X", and a size below 1 falls back to DefaultFontSize. That
    ''' Single is rounded to Integer when assigned to iSize.
    ''' </summary>
    Public ReadOnly Property GetCharWidth(szChars As String, Optional iSize As Integer = -1, Optional eStyle As FontStyle = FontStyle.Regular) As Single
        Get
            Dim objFont As System.Drawing.Font
            ' Starts as an empty SizeF, so when no Graphics can be obtained the property returns a
            ' width of 0.
            Dim objS As System.Drawing.SizeF = Nothing
            Dim g As Graphics = Nothing


            If szChars Is Nothing Then
                szChars = "X"
            End If

            If iSize < 1 Then
                iSize = Me.DefaultFontSize
            End If

            objFont = cFonts.GetFont(DefaultFontName, iSize, eStyle)

            ' CreateGraphics can fail, for example when the control's window cannot be created.
            ' That failure is swallowed and measurement is skipped.
            Try
                g = Me.CreateGraphics
            Catch
                g = Nothing
            End Try

            If g IsNot Nothing Then
                objS = g.MeasureString(szChars, objFont)
                ' Each call creates and disposes its own Graphics and Font, so repeated calls
                ' allocate each time.
                g.Dispose()
                g = Nothing
            End If
            objFont.Dispose()
            objFont = Nothing
            Dim iTextWidth As Integer = objS.Width
            Return objS.Width
        End Get
    End Property


    ''' <summary>
    ''' Draws one key record with a bold font at the default name and size. The font is disposed
    ''' right after the key's own Draw returns.
    ''' </summary>
    Private Sub DrawKey(KeyRec As CustomJournalKey, g As Graphics)

        Dim objButtonFont As Font = cFonts.GetFont(DefaultFontName, DefaultFontSize, FontStyle.Bold)

        KeyRec.Draw(g, objButtonFont)

        objButtonFont.Dispose() : objButtonFont = Nothing
    End Sub

    Public ReadOnly Property ItemsCount As Integer
        Get
            Return m_arrItems.Count
        End Get
    End Property

    Public ReadOnly Property Items As ArrayList
        Get
            Return m_arrItems
        End Get
    End Property

    ''' <summary>
    ''' Stops the flash timer before emptying the lists. It then resets scrolling to the top and the
    ''' selection to -1, meaning none, and repaints.
    ''' </summary>
    Public Sub ClearItems()

        StopFlashTimer()

        ' Failures while clearing the live list or the copy list are ignored, so the remaining
        ' reset steps still run.
        Try
            m_arrItems.Clear()
        Catch ex As Exception

        End Try

        Try
            m_arrCopyItems.Clear()
        Catch ex As Exception

        End Try


        m_iTopIndex = 0
        m_iCurrentSelected = -1


        SafeInvalidate()
    End Sub

    Public ReadOnly Property GetItems As ArrayList
        Get
            Return m_arrItems
        End Get
    End Property

    ''' <summary>
    ''' Compares the selection with the last index. With an empty list and no selection both are -1,
    ''' so this returns True.
    ''' </summary>
    Public ReadOnly Property LastItemSelected As Boolean
        Get
            Return (m_iCurrentSelected = (m_arrItems.Count - 1))
        End Get
    End Property

    Public Property UseFilteredSearch As Boolean
        Get
            Return m_bUseFilteredSearch
        End Get
        Set(value As Boolean)
            ' Only assigns when the value differs; nothing else happens on change.
            If value <> m_bUseFilteredSearch Then
                m_bUseFilteredSearch = value
            End If
        End Set
    End Property

    Public Property ClearBufferDelay As Integer
        Get
            Return m_iClearBufferDelay
        End Get
        Set(value As Integer)
            m_iClearBufferDelay = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when iIndex is inside the list and the element there is not Nothing. A
    ''' negative or too-large index makes ArrayList throw, and the Catch turns that into False.
    ''' </summary>
    Public ReadOnly Property HasIndex(ByVal iIndex As Integer) As Boolean
        Get
            Dim objItem As RoundedListViewItem = Nothing

            If m_arrItems IsNot Nothing AndAlso m_arrItems.Count > 0 Then
                Try
                    objItem = m_arrItems(iIndex)
                Catch ex As Exception
                    objItem = Nothing
                End Try
            End If
            If objItem Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Selects the last item and picks a top index so the list ends at that item. It walks
    ''' backwards adding one row height per item until the list height is filled.
    ''' </summary>
    Public Sub ScrollToLast()
        Dim dYPos As Integer
        Dim iCurrentCount As Integer
        Dim bDone As Boolean

        Dim I As Integer
        ' On an empty list this sets the selection to -1 and the loop below does not run.
        m_iCurrentSelected = m_arrItems.Count - 1

        dYPos = 0
        iCurrentCount = 0

        For i = m_iCurrentSelected To 0 Step -1
            Dim objItem As RoundedListViewItem = Nothing
            Try
                objItem = m_arrItems(i)
            Catch ex As Exception
                objItem = Nothing
            End Try

            If objItem IsNot Nothing Then
                iCurrentCount += 1
                dYPos += m_objSize.Height

                ' The first time the height reaches ListHeight, the top becomes the item after the
                ' one that filled it. With a list height of 100, row height 20 and 10 items, the
                ' total reaches 100 at i=5, so the top is 6. If everything fits, the top index is
                ' left unchanged.
                If dYPos >= Me.ListHeight And Not bDone Then
                    m_iTopIndex = i + 1

                    bDone = True
                End If
            End If
        Next i

        SafeInvalidate()
    End Sub

    ''' <summary>
    ''' Sets every item's toggle state and repaints. Nothing happens on an empty or missing list.
    ''' </summary>
    Public Sub ToggleAll(bOn As Boolean)
        If m_arrItems IsNot Nothing AndAlso m_arrItems.Count > 0 Then
            For Each objItem As RoundedListViewItem In m_arrItems
                objItem.ToggleState = bOn
            Next
            SafeInvalidate()
        End If
    End Sub

    ''' <summary>
    ''' Marks a column as a toggle column in the first row only and stores the on and off texts,
    ''' which are shared by the whole control. m_arrCols(0) must already exist, so an AddCol for row
    ''' 1 has to come first.
    ''' </summary>
    Public Sub SetToggleCol(iColNo As Integer, szToggleOn As String, szToggleOff As String)
        Dim iIndex As Integer = iColNo - 1

        'Create col array, only does one column at the moment
        If m_arrCols(0).eColType Is Nothing Then
            ' ReDim Preserve on a Nothing array simply creates it with iIndex+1 slots. An existing
            ' eColType array is not resized here.
            ReDim Preserve m_arrCols(0).eColType(iIndex)
        End If
        m_arrCols(0).ColType(iIndex) = eColType.eToggleCol

        m_szToggleOn = szToggleOn
        m_szToggleOff = szToggleOff
    End Sub

    Public Overrides Property Font As Font
        Get
            Return MyBase.Font
        End Get
        Set(value As Font)
            MyBase.Font = value
        End Set
    End Property

    ''' <summary>
    ''' Falls back to the control's Font name when no name has been set or the stored name is empty.
    ''' </summary>
    Public Property DefaultFontName As String
        Get
            If m_szDefaultFontName Is Nothing Then
                Return Me.Font.Name
            Else
                If m_szDefaultFontName.Length = 0 Then
                    Return Me.Font.Name
                Else
                    Return m_szDefaultFontName
                End If
            End If
        End Get
        Set(value As String)
            m_szDefaultFontName = value
        End Set
    End Property

    ''' <summary>
    ''' Any stored size below 1, including the unset 0, falls back to the control's Font size.
    ''' </summary>
    Public Property DefaultFontSize As Single
        Get
            If m_iDefaultFontSize < 1 Then
                Return Me.Font.Size
            Else
                Return m_iDefaultFontSize
            End If
        End Get
        Set(value As Single)
            m_iDefaultFontSize = value
        End Set
    End Property

    ''' <summary>
    ''' Draws an image scaled to fit inside the rectangle with its aspect ratio kept, and centres
    ''' it. Images that report no size are not drawn.
    ''' </summary>
    Private Sub DrawItemImage(g As Drawing.Graphics, objImage As Drawing.Image, objRectangle As Rectangle)
        Dim iImageWidth As Integer = 0
        Dim iImageHeight As Integer = 0
        Dim iRectWidth As Integer = objRectangle.Width
        Dim iRectHeight As Integer = objRectangle.Height
        Dim iNewImageWidth As Integer
        Dim iNewImageHeight As Integer


        ' Reading the size of a missing or unusable image throws. The Catch leaves a dimension of
        ' 0, which skips drawing.
        Try
            iImageWidth = objImage.Width
        Catch ex As Exception
            iImageWidth = 0
        End Try

        Try
            iImageHeight = objImage.Height
        Catch ex As Exception
            iImageHeight = 0
        End Try

        If iImageWidth > 0 And iImageHeight > 0 Then
            Dim iHoriScale As Double
            Dim iVertScale As Double
            ' The / operator divides in floating point, so the fit ratios keep their fractions
            ' until the scaled sizes are stored as Integers.
            iHoriScale = iRectWidth / iImageWidth
            iVertScale = iRectHeight / iImageHeight
            ' Example: a 64x32 image and a 16x16 rectangle give ratios of 0.25 and 0.5. The
            ' smaller, 0.25, yields 16x8.
            If iHoriScale < iVertScale Then
                iNewImageWidth = iImageWidth * iHoriScale
                iNewImageHeight = iImageHeight * iHoriScale
            Else
                iNewImageWidth = iImageWidth * iVertScale
                iNewImageHeight = iImageHeight * iVertScale
            End If

            Dim iOffsetHeight As Integer
            Dim iOffsetWidth As Integer

            ' Centres the scaled image: a 16x8 result in a 16x16 rectangle gets a vertical offset
            ' of 4 and a horizontal offset of 0.
            iOffsetHeight = (objRectangle.Height / 2) - (iNewImageHeight / 2)
            iOffsetWidth = (objRectangle.Width / 2) - (iNewImageWidth / 2)
            Dim objDestRect As New Rectangle(objRectangle.X + iOffsetWidth, objRectangle.Y + iOffsetHeight, iNewImageWidth, iNewImageHeight)
            DrawImage(objImage, objDestRect, g, True)
        End If

    End Sub
End Class
End Namespace
