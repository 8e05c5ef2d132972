' Lays out a list of documents into fixed-width columns that flow left to right, and lets the user
' page sideways and select lines. Each document is an ordered list of lines made of positioned
' text cells. Adding or updating a cDocument only sets m_bRecalcDocPos; the next OnPaint draws
' into an offscreen bitmap, where DrawControl first runs CalcDocumentPos to measure every line,
' give it a layout column and coordinates, and split tall documents with tear images, then
' CalcScrollBlock to size the arrow buttons and page segments along the bottom. DrawControl paints
' only lines whose column is at or after m_iStartCol, shifted so that column sits at x = 0.
' OnMouseDown either moves m_iStartCol through the arrows or page segments or toggles line
' selection held in m_objSelectedItem, and its hit testing reads line rectangles written by the
' most recent paint. A one-second timer repaints so timer cells advance, alternates the flash
' phase and clears an expired selection.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Windows.Forms
Imports System.Threading
Imports CustomControl.Theme

Namespace CustomControl
Public Class KVDocumentView
    Inherits System.Windows.Forms.Control
    ''' <summary>
    ''' Chooses how CalcDocumentPos starts new columns: eNone lets a document start wherever the
    ''' previous one ended, eIfDocDoesNotFitNextCol moves a document that does not fit to a fresh
    ''' column, and eOneOrderPerCol gives every document after the first its own column.
    ''' </summary>
    Private m_eTicketFitMode As eTicketFitMode
    ''' <summary>
    ''' Holds the two arrow buttons keyed by their eNumType, filled in the constructor; drawing, hit
    ''' testing and layout loop over it and act only on cScrollBlock values.
    ''' </summary>
    Private m_arrComponents As New Hashtable()
    ''' <summary>
    ''' Button under the pointer at the last press; cleared again on mouse up.
    ''' </summary>
    Private m_objMouseDownItem As cScrollBlock = Nothing
    ''' <summary>
    ''' Double buffer sized to the client area; created lazily in OnPaint and disposed on resize so
    ''' the next paint recreates it at the new size.
    ''' </summary>
    Private m_bmpOffscreen As Bitmap = Nothing
    ''' <summary>
    ''' Page segments between the two arrows, rebuilt by CalcScrollBlock; each stands for one value
    ''' of m_iStartCol and only the selected one is drawn.
    ''' </summary>
    Private m_arrScrollBlocks() As cBlockResult
    ''' <summary>
    ''' Pixels between adjacent columns and between documents stacked in one column.
    ''' </summary>
    Private m_iBoarderGap As Integer = 2
    Private m_objHilightColour As Color = Color.Yellow
    Private m_objDefaultHilightBackColour As Color = Color.LightBlue
    Private m_objDefaultHilightTextColour As Color = Color.Black
    Private m_objTicketBackColour As Color = Color.White
    Private m_bMouseDown As Boolean
    Private m_iScrollButtonSize As Integer

    ''' <summary>
    ''' Documents in display order; CalcDocumentPos lays them out in this order, so the Move methods
    ''' change the screen by reordering this list.
    ''' </summary>
    Private m_arrDocuments As New ArrayList
    ''' <summary>
    ''' Index of the last layout column produced by CalcDocumentPos, so the column count is this
    ''' value plus one.
    ''' </summary>
    Private m_iMaxCols As Integer
    Private m_iColWidth As Integer
    ''' <summary>
    ''' First layout column shown at the left edge; moved by the arrows, the page segments and the
    ''' repeat timer, and pulled back into the segment range by CalcScrollBlock.
    ''' </summary>
    Private m_iStartCol As Integer
    Private m_iRows As Integer
    Private m_iItemPadding As Integer
    Private m_iDocWidth As Integer
    ''' <summary>
    ''' Average width of one measured character, set by SetDocWidth.
    ''' </summary>
    Private m_iSingleCharWidth As Single

    ''' <summary>
    ''' OnRightDoubleClick carries empty arguments; OnItemSelect is raised from OnMouseDown for a
    ''' selectable non-header line.
    ''' </summary>
    Public Event OnRightDoubleClick(ByVal sender As Object, ByVal e As EventArgs)
    Public Event OnItemSelect(ByVal sender As Object, ByVal e As cDocumentViewEventArgs)

    ''' <summary>
    ''' Arrow button being auto-repeated by m_RepeatTimer; Nothing makes the next tick switch the
    ''' timer off.
    ''' </summary>
    Private m_objRepeatKey As cScrollBlock
    Private m_bBeepDisabled As Boolean = False
    ''' <summary>
    ''' Number of whole columns of DocWidth plus BoarderGap that fit across the client width,
    ''' computed by CalcScrollBlock and used as the right-scroll limit.
    ''' </summary>
    Private m_iItemsInView As Integer
    ''' <summary>
    ''' Set by every change that affects placement (documents added, removed, reordered or cleared,
    ''' or a resize); DrawControl consumes it and reruns CalcDocumentPos, because measuring text
    ''' needs the Graphics that only exists while painting.
    ''' </summary>
    Private m_bRecalcDocPos As Boolean
    Private m_objSelectedItem As New cSelectedDoc
    ''' <summary>
    ''' Flash phase, flipped every second by m_objTimer; flashing backgrounds are drawn only while
    ''' it is True and flashing timer text changes only while it is False, so both blink with a
    ''' two-second period.
    ''' </summary>
    Private m_bFlashOn As Boolean
    Private m_objBorderHilightColour As Color = Color.Pink
    Private m_iUnselectAfterSeconds As Integer

    ''' <summary>
    ''' m_objTimer ticks every second for repaint, flash and auto-unselect; m_RepeatTimer drives a
    ''' held arrow button with a shrinking interval.
    ''' </summary>
    Private WithEvents m_objTimer As New Windows.Forms.Timer, m_RepeatTimer As New Windows.Forms.Timer

    ''' <summary>
    ''' Arguments of OnItemSelect: the clicked line and the ItemData of the document that holds it,
    ''' not the line's own ItemData.
    ''' </summary>
    Public Class cDocumentViewEventArgs
        Inherits System.EventArgs

        Private m_objDocLine As cDocument.cDocLine
        Private m_objItemData As Object

        Public Property ItemData As Object
            Get
                Return m_objItemData
            End Get
            Set(value As Object)
                m_objItemData = value
            End Set
        End Property

        Public Property DocLine As cDocument.cDocLine
            Get
                Return m_objDocLine
            End Get
            Set(value As cDocument.cDocLine)
                m_objDocLine = value
            End Set
        End Property

        Public Sub New(ByVal objDocLine As cDocument.cDocLine, ByVal objItemData As Object)
            MyBase.New
            Me.m_objDocLine = objDocLine
            Me.m_objItemData = objItemData
        End Sub
    End Class

    ''' <summary>
    ''' Keeps the selection: one document key, a Hashtable mapping selected line keys to their
    ''' lines, and the time the document was chosen. Changing the document key clears the line set,
    ''' so selected lines normally belong to the most recently clicked document.
    ''' </summary>
    Private Class cSelectedDoc

        Private m_szSelectedDocKey As String
        Private m_arrSelectedItemKeys As Hashtable = New Hashtable
        ''' <summary>
        ''' Time of the last document change; Reset writes 1 January 1900, and CheckUnselect ignores
        ''' any time whose year is not after 1900, which also covers the default DateTime.
        ''' </summary>
        Private m_dtSelectedTime As DateTime
        Private m_iUnselectAfterSeconds As Integer

        Public Property UnselectAfterSeconds As Integer
            Get
                UnselectAfterSeconds = m_iUnselectAfterSeconds
            End Get
            Set(value As Integer)
                m_iUnselectAfterSeconds = value
            End Set
        End Property

        Public Property SelectedDocKey() As String
            Get
                If m_szSelectedDocKey Is Nothing Then Return String.Empty
                Return m_szSelectedDocKey
            End Get
            Set(ByVal value As String)
                ' VB string comparison treats Nothing and an empty string as equal, so assigning
                ' an empty key while nothing is selected changes nothing. A real change clears the
                ' lines first and then stamps the time, so the timeout counts from when the
                ' document was picked; toggling lines within the same document does not restart
                ' it.
                If m_szSelectedDocKey <> value Then
                    Reset()
                    m_dtSelectedTime = DateTime.Now
                    m_szSelectedDocKey = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Called every second by m_objTimer. With UnselectAfterSeconds = 30 and a document picked
        ''' at 10:00:00, the first tick after 10:00:30 clears the whole selection; a value of 0 or
        ''' less disables the timeout.
        ''' </summary>
        Public Sub CheckUnselect()
            Dim dtNow As DateTime

            If SelectedDocKey.Length > 0 AndAlso m_iUnselectAfterSeconds > 0 Then
                If m_dtSelectedTime.Year > 1900 Then
                    dtNow = DateTime.Now
                    If dtNow > m_dtSelectedTime.AddSeconds(m_iUnselectAfterSeconds) Then
                        Reset()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Live map of selected line keys to lines; the view's SelectedLines reads only its Count
        ''' here and then scans the documents.
        ''' </summary>
        ReadOnly Property SelectedLines() As Hashtable
            Get
                Return m_arrSelectedItemKeys
            End Get
        End Property

        ''' <summary>
        ''' Compares keys, so a different document object carrying the same key still counts as
        ''' selected.
        ''' </summary>
        Function DocSelected(ByVal objDoc As cDocument) As Boolean
            If Not objDoc Is Nothing Then
                If SelectedDocKey = objDoc.Key Then Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Indexed by the line's Key, so two line objects with the same key share one selection
        ''' entry. Setting True twice, or False on an unselected line, leaves the set unchanged.
        ''' </summary>
        Default Property ItemSelected(ByVal objItem As cDocument.cDocLine) As Boolean
            Get
                ItemSelected = m_arrSelectedItemKeys.ContainsKey(objItem.Key)
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    If Not m_arrSelectedItemKeys.ContainsKey(objItem.Key) Then
                        m_arrSelectedItemKeys.Add(objItem.Key, objItem)
                    End If
                Else
                    If m_arrSelectedItemKeys.ContainsKey(objItem.Key) Then
                        m_arrSelectedItemKeys.Remove(objItem.Key)
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' Clears document key, line keys and time together; used by UnselectAll, by a click on
        ''' empty space and by the timeout.
        ''' </summary>
        Public Sub Reset()
            m_dtSelectedTime = New DateTime(1900, 1, 1)
            m_szSelectedDocKey = Nothing
            m_arrSelectedItemKeys.Clear()
        End Sub
    End Class


    ''' <summary>
    ''' Carries one integer Value fixed at construction.
    ''' </summary>
    Public Class KVDocumentViewEventArgs
        Inherits System.EventArgs

        Private m_iValue As Integer

        Public ReadOnly Property Value() As Integer
            Get
                Return Me.m_iValue
            End Get
        End Property

        Public Sub New(ByVal value As Integer)
            MyBase.New()
            Me.m_iValue = value
        End Sub

    End Class

    ''' <summary>
    ''' One document: an ordered list of cDocLine rows, per-line-type flash settings, a lazily
    ''' generated key and the column where its layout began. The view reads Lines, TopIndex and
    ''' GetDocFlash while drawing, and AddLines merges updates into it.
    ''' </summary>
    Public Class cDocument

        ''' <summary>
        ''' One cell of a line: horizontal offset and width inside the line, text and style, plus
        ''' start and end times for the timer types. The constructor fixes position, width and type;
        ''' Update replaces everything else.
        ''' </summary>
        Public Class cDocCol
            Public m_eFontStyle As Drawing.FontStyle
            ''' <summary>
            ''' Seconds after the start time at which an eTimer cell begins blinking; 0 or less
            ''' turns blinking off.
            ''' </summary>
            Public m_iFlashAfterSeconds As Integer
            Public m_objFlashAfterSecondsColour As Color

            Private m_iFontSize As Single
            Public m_szText As String
            Public m_objBackCol As Color
            Public m_objTextCol As Color
            Public m_eJustify As StringAlignment
            Public m_eVJustify As StringAlignment
            Public m_eColType As eColType
            ''' <summary>
            ''' A year after 1900 marks a time as set, so the default DateTime (year 1) means not
            ''' started or not ended.
            ''' </summary>
            Public m_dtStartTime, m_dtEndTime As DateTime
            Private m_szFontName As String
            ''' <summary>
            ''' Width comes from the constructor; Height is the measured text height, where 0 means
            ''' not yet measured and makes cDocLine.CalcSizes measure it once.
            ''' </summary>
            Public m_objSize As SizeF
            Private m_xPos As Single
            Private m_dCountDownTimerMins As Double

            Public ReadOnly Property CountDownTimerMins() As Double
                Get
                    Return m_dCountDownTimerMins
                End Get
            End Property

            Property xPos() As Single
                Get
                    Return m_xPos
                End Get
                Set(ByVal value As Single)
                    m_xPos = value
                End Set
            End Property

            ReadOnly Property Width() As Single
                Get
                    Return Me.m_objSize.Width
                End Get
            End Property

            ''' <summary>
            ''' A negative size reads as 0, which CalcSizes treats as unset and replaces with the
            ''' default font size.
            ''' </summary>
            Property FontSize() As Single
                Get
                    If m_iFontSize < 0 Then Return 0
                    Return m_iFontSize
                End Get
                Set(ByVal value As Single)
                    m_iFontSize = value
                End Set
            End Property

            Property FontName() As String
                Get
                    If m_szFontName Is Nothing Then Return String.Empty
                    Return m_szFontName
                End Get
                Set(ByVal value As String)
                    m_szFontName = value
                End Set
            End Property

            ReadOnly Property Text As String
                Get
                    If m_szText Is Nothing Then Return String.Empty
                    Return m_szText
                End Get
            End Property

            ''' <summary>
            ''' Sets placement once and hands the rest to Update, so both paths share one assignment
            ''' list.
            ''' </summary>
            Public Sub New(ByVal iStart As Single, iWidth As Single, eType As eColType,
                ByVal szTxt As String, ByVal objBackColor As Color, ByVal objTxtColor As Color,
                ByVal eJustify As StringAlignment, ByVal szFontName As String, ByVal iFontSize As Single,
                ByVal dtStartTime As DateTime, ByVal dtEndTime As DateTime, ByVal eFontStyle As FontStyle, ByVal eVJustify As StringAlignment,
                ByVal dCountDownTimerMins As Double, ByVal iFlashAfterSeconds As Integer, ByVal objFlashAfterSecondsColour As Color)
                MyBase.New()

                Me.m_xPos = iStart
                Me.m_objSize.Width = iWidth
                Me.m_eColType = eType
                Update(szTxt, objBackColor, objTxtColor, eJustify, szFontName, iFontSize, dtStartTime, dtEndTime, eFontStyle, eVJustify, dCountDownTimerMins, iFlashAfterSeconds, objFlashAfterSecondsColour)
            End Sub

            ''' <summary>
            ''' Leaves m_objSize alone, so a height already measured for earlier text stays cached
            ''' after new text is set here.
            ''' </summary>
            Public Sub Update(ByVal szTxt As String, ByVal objBackColor As Color,
                ByVal objTxtColor As Color, ByVal eJustify As StringAlignment, ByVal szFontname As String,
                ByVal iFontSize As Single, ByVal dtStartTime As DateTime, ByVal dtEndTime As DateTime, ByVal eFontStyle As FontStyle, ByVal eVJustify As StringAlignment,
                ByVal dCountDownTimerMins As Double, ByVal iFlashAfterSeconds As Integer, ByVal objFlashAfterSecondsColour As Color)
                m_dCountDownTimerMins = dCountDownTimerMins

                m_szText = szTxt
                Me.m_objBackCol = objBackColor
                Me.m_objTextCol = objTxtColor
                Me.m_eJustify = eJustify
                Me.m_eVJustify = eVJustify
                Me.m_szFontName = szFontname
                Me.m_iFontSize = iFontSize
                Me.m_dtStartTime = dtStartTime
                Me.m_dtEndTime = dtEndTime
                Me.m_eFontStyle = eFontStyle
                Me.m_iFlashAfterSeconds = iFlashAfterSeconds
                Me.m_objFlashAfterSecondsColour = objFlashAfterSecondsColour
            End Sub
        End Class

        ''' <summary>
        ''' One row of a document. CalcSizes measures its height, CalcDocumentPos places it through
        ''' SetCords and sets ShowTear, Draw paints it at the screen x it is given and stores that
        ''' x, and InLine hit-tests against the resulting rectangle.
        ''' </summary>
        Public Class cDocLine
            Public m_arrCols() As cDocCol
            Private m_iStatus As Integer
            Private m_eTearType As eTearType
            Private m_objItemData As Object
            Private m_szKey As String
            Private m_iTop As Integer
            Private m_iHeight As Integer
            Private m_eLineType As eLineType
            ''' <summary>
            ''' Transparent means no line background; Draw fills only when another colour is set.
            ''' </summary>
            Private m_objLineBackColour As Color = Color.Transparent
            Private m_objLineTextColour As Color = Color.Transparent
            ''' <summary>
            ''' Furthest right edge of any cell, in pixels, computed by CalcSizes.
            ''' </summary>
            Private m_iMaxWidth As Single
            ''' <summary>
            ''' Layout rectangle: Y, height and width come from SetCords, while X is overwritten by
            ''' Draw with the on-screen position, so it reflects the last paint.
            ''' </summary>
            Private m_objRect As New Rectangle
            Private m_szLinkedKey As String
            Private m_szMainItemKey As String
            Private m_bSelectable As Boolean = True
            Private m_bGroupSelectItem As Boolean
            ''' <summary>
            ''' Layout column assigned by SetCords; DrawControl and OnMouseDown skip lines whose
            ''' column is before the view's start column.
            ''' </summary>
            Private m_iDisplayCol As Integer
            ''' <summary>
            ''' Mark the document's first and last lines, so Draw closes the outline with top and
            ''' bottom edges only there.
            ''' </summary>
            Private m_bFirst As Boolean
            Private m_bLast As Boolean

            Property DisplayCol() As Integer
                Get
                    DisplayCol = m_iDisplayCol
                End Get
                Set(value As Integer)
                    m_iDisplayCol = value
                End Set
            End Property

            ''' <summary>
            ''' Merges only the line background and text colours from an incoming line with the same
            ''' key and reports whether either changed; cell contents are not copied. AddLines uses
            ''' it when the set of keys is unchanged.
            ''' </summary>
            Public Function CopyData(ByVal objLine As cDocLine) As Boolean
                Dim bValuesChanged As Boolean = False

                If Me.m_objLineBackColour <> objLine.m_objLineBackColour Then
                    Me.m_objLineBackColour = objLine.m_objLineBackColour
                    bValuesChanged = True
                End If

                If Me.m_objLineTextColour <> objLine.m_objLineTextColour Then
                    Me.m_objLineTextColour = objLine.m_objLineTextColour
                    bValuesChanged = True
                End If

                Return bValuesChanged
            End Function

            ''' <summary>
            ''' The strict comparisons exclude the edges, so a click on the exact border pixel is a
            ''' miss. X is the value Draw stored, so the test matches where the line was last
            ''' painted.
            ''' </summary>
            Public Function InLine(ByVal e As MouseEventArgs) As Boolean
                If e.X > m_objRect.X And e.X < m_objRect.X + m_objRect.Width Then
                    If e.Y > m_objRect.Y And e.Y < m_objRect.Y + m_objRect.Height Then
                        Return True
                    End If
                End If
                Return False
            End Function

            ''' <summary>
            ''' The rectangle height is whatever CalcSizes last computed, so CalcSizes must run
            ''' first; CalcDocumentPos does this through DocumentHeight before placing lines.
            ''' </summary>
            Public Sub SetCords(ByVal xPos As Integer, ByVal yPos As Integer, ByVal iDocWidth As Integer, ByVal iDocPadding As Integer,
                                ByVal iDisplayCol As Integer, ByVal bFirst As Boolean, ByVal bLast As Boolean)
                m_objRect.X = xPos
                m_objRect.Y = yPos
                m_objRect.Height = m_iHeight
                m_objRect.Width = iDocWidth
                m_iDisplayCol = iDisplayCol
                m_bFirst = bFirst
                m_bLast = bLast
            End Sub

            ''' <summary>
            ''' Paints background, outline, cells and tear image. The background is the highlight
            ''' colour when selected, else the flash colour when flashing, else the line's own
            ''' colour. A selected document gets a 4-pixel outline in objBorderHilightColour and
            ''' others a 2-pixel black one; selected lines use the highlight text colour for every
            ''' cell.
            ''' </summary>
            Public Sub Draw(ByVal g As Graphics, ByVal ixPos As Integer, ByVal bItemSelected As Boolean, ByVal bDocSelected As Boolean,
                            ByVal objBorderHilightColour As Color, ByVal bFlashBackGround As Boolean, ByVal objFlashBackColor As Color, ByVal bFlashOn As Boolean, ByVal objHilightBackColour As Color, ByVal objHilightTextColour As Color)
                Dim iBorderWidth As Integer

                If Not Me.m_arrCols Is Nothing Then
                    Dim objPen As New Pen(Color.Black)

                    If bDocSelected Then
                        objPen.Color = objBorderHilightColour
                        iBorderWidth = 4
                    Else
                        iBorderWidth = 2
                    End If
                    objPen.Width = iBorderWidth

                    If m_arrCols.Length > 0 Then
                        Dim objFont As Drawing.Font
                        Dim objBrush As Drawing.SolidBrush
                        Dim sf As Drawing.StringFormat
                        Dim R As Drawing.Rectangle
                        R = New Drawing.Rectangle

                        ' Stores the screen x so InLine later hits the line where it was drawn
                        ' rather than at its layout x.
                        m_objRect.X = ixPos

                        If bItemSelected Then
                            Dim objFillBrush As New Drawing.SolidBrush(objHilightBackColour)
                            g.FillRectangle(objFillBrush, m_objRect)
                            objFillBrush.Dispose()
                            objFillBrush = Nothing
                        ElseIf bFlashBackGround Then
                            Dim objFillBrush As New Drawing.SolidBrush(objFlashBackColor)
                            g.FillRectangle(objFillBrush, m_objRect)
                            objFillBrush.Dispose()
                            objFillBrush = Nothing
                        Else
                            If Me.LineBackColour <> Color.Transparent Then
                                Dim objFillBrush As New Drawing.SolidBrush(Me.LineBackColour)
                                g.FillRectangle(objFillBrush, m_objRect)
                                objFillBrush.Dispose()
                                objFillBrush = Nothing
                            End If
                        End If

                        ' Top edge only on the first line and bottom edge only on the last, so
                        ' consecutive lines form one outlined box.
                        If m_bFirst Then g.DrawLine(objPen, m_objRect.X, m_objRect.Y, m_objRect.X + m_objRect.Width, m_objRect.Y)
                        If m_bLast Then g.DrawLine(objPen, m_objRect.X, m_objRect.Y + m_objRect.Height, m_objRect.X + m_objRect.Width, m_objRect.Y + m_objRect.Height)
                        g.DrawLine(objPen, m_objRect.X, m_objRect.Y, m_objRect.X, m_objRect.Y + m_objRect.Height)
                        g.DrawLine(objPen, m_objRect.X + m_objRect.Width, m_objRect.Y, m_objRect.X + m_objRect.Width, m_objRect.Y + m_objRect.Height)

                        For Each objCol In m_arrCols
                            ' Cell offsets are relative to the line: a cell at xPos 120 in a line
                            ' drawn at x 404 starts at 524.
                            R.X = m_objRect.X + objCol.xPos
                            R.Y = m_objRect.Y
                            R.Width = objCol.Width
                            R.Height = m_iHeight
                            sf = New Drawing.StringFormat
                            sf.Alignment = objCol.m_eJustify
                            sf.LineAlignment = objCol.m_eVJustify
                            If bItemSelected Then
                                objBrush = New Drawing.SolidBrush(objHilightTextColour)
                            Else
                                objBrush = New Drawing.SolidBrush(objCol.m_objTextCol)
                            End If
                            ' A font, brush and StringFormat are created for every cell and
                            ' disposed after it is drawn.
                            objFont = cFonts.GetFont(objCol.FontName, objCol.FontSize, objCol.m_eFontStyle)
                            Dim szTxt As String = String.Empty
                            Select Case objCol.m_eColType
                                Case eColType.eText
                                    szTxt = objCol.Text
                                ' Draws strokes instead of text: for text "1" a stroke down the
                                ' upper half of the left edge meeting a horizontal stroke at
                                ' mid-height, otherwise a full-height left stroke with the same
                                ' mid-height stroke.
                                Case eColType.eCondimentMarker
                                    Dim iHalfHeight As Integer = CInt(R.Height / 2)
                                    If objCol.Text = "1" Then
                                        'draw half backwards
                                        g.DrawLine(Pens.Black, R.X, R.Y, R.X, R.Y + iHalfHeight)
                                        g.DrawLine(Pens.Black, R.X, R.Y + iHalfHeight, R.X + R.Width, R.Y + iHalfHeight)
                                    Else
                                        g.DrawLine(Pens.Black, R.X, R.Y, R.X, R.Y + R.Height)
                                        g.DrawLine(Pens.Black, R.X, R.Y + iHalfHeight, R.X + R.Width, R.Y + iHalfHeight)
                                    End If
                                ' Shows the time left: CountDownTimerMins minus the time elapsed
                                ' since start, measured up to the end time when set or up to now
                                ' otherwise; with no start the full amount shows. Example: 15
                                ' minutes, started 10:00:00, now 10:04:30 leaves 10.5 minutes,
                                ' shown "10:30"; 90 minutes unstarted shows "01:30:00"; zero or
                                ' below shows "00:00". A CountDownTimerMins of 0 or less leaves
                                ' the cell blank.
                                Case eColType.eCountDownTimer
                                    If objCol.CountDownTimerMins > 0 Then
                                        Dim dtStartTime As DateTime = objCol.m_dtStartTime
                                        Dim dtEndTime As DateTime = objCol.m_dtEndTime
                                        Dim dtNow As DateTime = DateTime.Now
                                        Dim dMinutesToCount As Double
                                        If dtStartTime.Year > 1900 Then
                                            If dtEndTime.Year > 1900 Then
                                                Dim dtTs As TimeSpan = dtEndTime - dtStartTime
                                                dMinutesToCount = objCol.CountDownTimerMins - dtTs.TotalMinutes
                                            Else
                                                Dim dtTs As TimeSpan = dtNow - dtStartTime
                                                dMinutesToCount = objCol.CountDownTimerMins - dtTs.TotalMinutes
                                            End If
                                        Else
                                            dMinutesToCount = objCol.CountDownTimerMins
                                        End If
                                        If dMinutesToCount <= 0 Then
                                            szTxt = "00:00"
                                        Else
                                            Dim ts As TimeSpan = TimeSpan.FromMinutes(dMinutesToCount)

                                            If ts.Hours < 1 Then
                                                szTxt = ts.Minutes.ToString.PadLeft(2, "0") + ":" + ts.Seconds.ToString.PadLeft(2, "0")
                                            Else
                                                szTxt = ts.Hours.ToString.PadLeft(2, "0") + ":" + ts.Minutes.ToString.PadLeft(2, "0") + ":" + ts.Seconds.ToString.PadLeft(2, "0")
                                            End If
                                        End If
                                    End If
                                ' Shows elapsed time from start to the end time if set, else to
                                ' now, as hh:mm:ss; start 10:00:00 and now 10:02:05 give
                                ' "00:02:05". Without a start nothing is drawn, a start in the
                                ' future shows "00:00:00", and the hour field comes from
                                ' TimeSpan.Hours so whole days are not shown.
                                Case eColType.eTimer
                                    Dim dtStartTime As DateTime = objCol.m_dtStartTime
                                    Dim dtEndTime As DateTime = objCol.m_dtEndTime
                                    If dtStartTime.Year > 1900 Then
                                        Dim dtNow = DateTime.Now
                                        If dtEndTime.Year > 1900 Then
                                            dtNow = dtEndTime
                                        End If
                                        Dim dtTs As TimeSpan = dtNow - dtStartTime
                                        If dtTs.TotalHours < 0 Then
                                            szTxt = "00:00:00"
                                        Else
                                            szTxt = dtTs.Hours.ToString.PadLeft(2, "0") + ":" + dtTs.Minutes.ToString.PadLeft(2, "0") + ":" + dtTs.Seconds.ToString.PadLeft(2, "0")
                                        End If
                                        ' Once the elapsed time passes m_iFlashAfterSeconds the
                                        ' cell blinks: in the off phase of the flash cycle its
                                        ' text takes the flash colour, or disappears when that
                                        ' colour's ARGB value is 0, as for an unset Color.
                                        If objCol.m_iFlashAfterSeconds > 0 Then
                                            If dtTs.TotalSeconds > objCol.m_iFlashAfterSeconds Then
                                                If Not bFlashOn Then
                                                    If objCol.m_objFlashAfterSecondsColour.ToArgb <> 0 Then
                                                        objBrush.Color = objCol.m_objFlashAfterSecondsColour
                                                    Else
                                                        szTxt = String.Empty
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                            End Select
                            ' Empty text skips DrawString, which covers marker cells and unstarted
                            ' timers.
                            If szTxt.Length > 0 Then
                                g.DrawString(szTxt, objFont, objBrush, R, sf)
                            End If
                            objFont.Dispose()
                            objFont = Nothing
                            objBrush.Dispose()
                            objBrush = Nothing
                            sf.Dispose()
                            sf = Nothing
                        Next
                    End If

                    ' Tear images lie outside the line: tear-down directly below it and tear-up
                    ' directly above, each one line tall and inset by 1 pixel on each side.
                    Select Case ShowTear
                        Case eTearType.eTearDown
                            Dim objRect As New Rectangle(m_objRect.X + 1, m_objRect.Y + m_objRect.Height, m_objRect.Width - 2, m_objRect.Height)
                            g.DrawImage(My.Resources.teardown, objRect)
                        Case eTearType.eTearUP
                            Dim objRect As New Rectangle(m_objRect.X + 1, m_objRect.Y - m_objRect.Height, m_objRect.Width - 2, m_objRect.Height)
                            g.DrawImage(My.Resources.tearup, objRect)
                    End Select
                    objPen.Dispose()
                    objPen = Nothing
                End If
            End Sub

            ''' <summary>
            ''' Fills a missing font name and size from objDefaultFont, measures each cell's wrapped
            ''' text height once, and sets the line height to the tallest cell plus iItemPadding.
            ''' Cells 14.2 and 18.6 high with padding 4 give 19 + 4 = 23, because the Integer field
            ''' rounds the Single. Each cell wraps at its own width.
            ''' </summary>
            Public Sub CalcSizes(ByVal g As Graphics, ByVal iDocWidth As Integer, ByVal objDefaultFont As Drawing.Font, ByVal iItemPadding As Integer)
                Dim objFont As Drawing.Font

                m_iHeight = 0
                m_iMaxWidth = 0

                If Not m_arrCols Is Nothing AndAlso m_arrCols.Length > 0 Then
                    For Each objCol In m_arrCols
                        If Not objCol Is Nothing Then
                            If objCol.FontName.Length = 0 Then objCol.FontName = objDefaultFont.Name
                            If objCol.FontSize = 0 Then objCol.FontSize = objDefaultFont.Size
                            If objCol.m_objSize.Height = 0 Then
                                objFont = cFonts.GetFont(objCol.FontName, objCol.FontSize, objCol.m_eFontStyle)
                                ' The cell width is the wrap limit, so long text makes the cell,
                                ' and therefore the line, taller.
                                Dim sz As SizeF = g.MeasureString(objCol.Text, objFont, CInt(objCol.Width))
                                objCol.m_objSize.Height = sz.Height
                                objFont.Dispose()
                                objFont = Nothing
                            End If
                            If objCol.m_objSize.Height > m_iHeight Then m_iHeight = objCol.m_objSize.Height
                            If objCol.xPos + objCol.Width > m_iMaxWidth Then m_iMaxWidth = objCol.xPos + objCol.Width
                        End If
                    Next
                End If
                ' A line without measured cells keeps height 0 and gets no padding, so it takes no
                ' vertical space.
                If m_iHeight > 0 Then
                    m_iHeight += iItemPadding
                Else
                    Thread.Sleep(0)
                End If
            End Sub

            ''' <summary>
            ''' Overwrites the text colour of every cell, which changes what Draw paints for
            ''' unselected lines.
            ''' </summary>
            Public Sub SetLineTextColor(ByVal objColor As Color)
                If Not m_arrCols Is Nothing Then
                    For Each col As cDocCol In m_arrCols
                        col.m_objTextCol = objColor
                    Next
                End If
            End Sub

            Property LineBackColour() As Color
                Get
                    Return m_objLineBackColour
                End Get
                Set(value As Color)
                    m_objLineBackColour = value
                End Set
            End Property

            Property LineTextColor() As Color
                Get
                    Return m_objLineTextColour
                End Get
                Set(value As Color)
                    m_objLineTextColour = value
                End Set
            End Property

            ReadOnly Property MaxWidth() As Single
                Get
                    Return m_iMaxWidth
                End Get
            End Property

            Property ShowTear() As eTearType
                Get
                    ShowTear = m_eTearType
                End Get
                Set(ByVal value As eTearType)
                    m_eTearType = value
                End Set
            End Property

            ReadOnly Property Height() As Single

                Get
                    Return m_iHeight
                End Get
            End Property

            ReadOnly Property LineType() As eLineType
                Get
                    Return m_eLineType
                End Get
            End Property

            Property Top() As Integer
                Get
                    Return m_iTop
                End Get
                Set(ByVal value As Integer)
                    m_iTop = value
                End Set
            End Property

            ''' <summary>
            ''' Column numbers are 1-based: GetCol(1) returns the first cell. An out-of-range
            ''' number, or a line without cells, returns Nothing because the exception is swallowed.
            ''' </summary>
            Function GetCol(ByVal iColNo As Integer) As cDocCol
                Dim col As cDocCol = Nothing

                Try
                    col = Me.m_arrCols(iColNo - 1)
                Catch ex As Exception

                End Try

                Return col
            End Function

            ''' <summary>
            ''' Appends a cell, growing the array by one. A negative xPos means right after the
            ''' previous cell: with the previous cell at 0 and width 120 the new one gets xPos 120,
            ''' and a first cell gets 0.
            ''' </summary>
            Public Sub AddCol(ByVal objCol As cDocCol)
                Dim iMaxElem As Integer = If(m_arrCols Is Nothing, 0, m_arrCols.Length)

                ReDim Preserve Me.m_arrCols(iMaxElem)

                If objCol.xPos < 0 Then
                    If iMaxElem > 0 Then
                        objCol.xPos = m_arrCols(iMaxElem - 1).xPos + m_arrCols(iMaxElem - 1).Width
                    Else
                        objCol.xPos = 0
                    End If
                End If
                m_arrCols(iMaxElem) = objCol
            End Sub

            Property Status() As Integer
                Get
                    Return Me.m_iStatus
                End Get
                Set(ByVal value As Integer)
                    Me.m_iStatus = value
                End Set
            End Property

            Public Sub AddCol(ByVal iStart As Single, ByVal iWidth As Single, ByVal eType As eColType, ByVal szTxt As String, ByVal objBackColor As Color, ByVal objTxtColor As Color, ByVal eJustify As StringAlignment, ByVal szFontName As String, ByVal iFontSize As Single, ByVal dtStartTime As DateTime, ByVal dtEndTime As DateTime, ByVal eFontStyle As System.Drawing.FontStyle, ByVal eVJustify As StringAlignment, ByVal dCountDownTimerMins As Double, ByVal iFlashAfterSeconds As Integer, ByVal objFlashAfterSecondsColour As Color)
                Dim objCol As New cDocCol(iStart, iWidth, eType, szTxt, objBackColor, objTxtColor, eJustify, szFontName, iFontSize, dtStartTime, dtEndTime, eFontStyle, eVJustify, dCountDownTimerMins, iFlashAfterSeconds, objFlashAfterSecondsColour)
                Me.AddCol(objCol)
            End Sub

            Property ItemData As Object
                Get
                    Return m_objItemData
                End Get
                Set(value As Object)
                    m_objItemData = value
                End Set
            End Property

            ''' <summary>
            ''' Generated as a GUID the first time it is read while empty and then kept, so every
            ''' line has a non-empty key once read; assigning an empty string makes the next read
            ''' generate a fresh one. Selection and AddLines matching both rely on this key.
            ''' </summary>
            Property Key As String
                Get
                    If m_szKey Is Nothing Then m_szKey = String.Empty
                    If m_szKey.Length = 0 Then
                        m_szKey = Guid.NewGuid.ToString
                    End If
                    Return m_szKey
                End Get
                Set(value As String)
                    m_szKey = value
                End Set
            End Property

            ''' <summary>
            ''' When the clicked line has GroupSelectItem set, every line with an equal LinkedKey
            ''' follows it; an empty value matches other lines whose value is also empty.
            ''' </summary>
            Property LinkedKey() As String
                Get
                    If m_szLinkedKey Is Nothing Then Return String.Empty
                    Return m_szLinkedKey
                End Get
                Set(value As String)
                    m_szLinkedKey = value
                End Set
            End Property

            ''' <summary>
            ''' Holds the Key of the line this one belongs under; empty marks a main line, whose
            ''' click carries its child lines along in SelectAllCondiments.
            ''' </summary>
            Property MainItemKey() As String
                Get
                    If m_szMainItemKey Is Nothing Then Return String.Empty
                    Return m_szMainItemKey
                End Get
                Set(value As String)
                    m_szMainItemKey = value
                End Set
            End Property

            ''' <summary>
            ''' True by default. Clicking a non-selectable line forces it unselected, and
            ''' SelectAllItems skips it.
            ''' </summary>
            Property Selectable As Boolean
                Get
                    Selectable = m_bSelectable
                End Get
                Set(value As Boolean)
                    m_bSelectable = value
                End Set
            End Property

            Property GroupSelectItem As Boolean
                Get
                    GroupSelectItem = m_bGroupSelectItem
                End Get
                Set(value As Boolean)
                    m_bGroupSelectItem = value
                End Set
            End Property

            ''' <summary>
            ''' Set by CalcDocumentPos on both sides of a column break and reset to eNone on every
            ''' layout.
            ''' </summary>
            Enum eTearType
                eNone
                eTearDown
                eTearUP
            End Enum

            Enum eLineType
                eNone
                eItem
                eHeader
                eFooter
            End Enum

            Public Sub New(ByVal eLineType As eLineType)
                MyBase.New

                Me.m_eLineType = eLineType
            End Sub
        End Class

        ''' <summary>
        ''' Returned by DocumentHeight: the sum of all line heights and the sum of header line
        ''' heights, which CalcDocumentPos compares against the space left in a column.
        ''' </summary>
        Public Class cDocumentHeightResult
            Public m_iTotalHeight, m_iHeaderHeight As Single
        End Class

        ''' <summary>
        ''' Flash setting for one section: its colour and whether it is on.
        ''' </summary>
        Public Class cDocFlash
            Public m_objColor As Color
            Public m_bSet As Boolean
        End Class

        Public Class cDocCord
            Public m_objRect As New Rectangle
        End Class

        Enum eColType
            eText
            eTimer
            eCountDownTimer
            eCondimentMarker
        End Enum


        ''' <summary>
        ''' Lines in display order, which is also the order used for layout and for SelectedLines.
        ''' </summary>
        Private m_arrLines As New ArrayList
        Private m_objItemData As Object
        Private m_objRect As New Rectangle
        Private m_bSelected As Boolean
        Private m_bVisible As Boolean
        ''' <summary>
        ''' Widest line seen; DocumentHeight only raises it, while CalcSizes resets it to 0 first.
        ''' </summary>
        Private m_iMaxWidth As Integer
        Private m_iMaxHeight As Single
        Private m_bScrollNeeded As Boolean
        ''' <summary>
        ''' Height of the strip reserved at the bottom of the document when ScrollNeeded is True;
        ''' see CalcBase.
        ''' </summary>
        Private m_iScrollButtonSize As Single = 30
        Private m_objBase As New Rectangle
        ''' <summary>
        ''' Up and down keys for scrolling lines within the document; MouseDown tests their
        ''' rectangles and moves m_iTopIndex.
        ''' </summary>
        Private m_objScrollUp As New Keypad.Keypadkey()
        Private m_objScrollDown As New Keypad.Keypadkey()
        ''' <summary>
        ''' Index of the first line the view draws and hit-tests; MouseDown keeps it between 0 and
        ''' Lines.Count - 1.
        ''' </summary>
        Private m_iTopIndex As Integer = 0
        Private m_szKey As String
        ''' <summary>
        ''' Flash settings keyed by cDocLine.eLineType, created by the first SetFlashColour call for
        ''' a section.
        ''' </summary>
        Private m_arrFlashItems As New Hashtable()
        ''' <summary>
        ''' Layout column current when CalcDocumentPos began this document; each line keeps its own
        ''' DisplayCol for where it actually lands.
        ''' </summary>
        Private m_iDocCol As Integer


        Property Col() As Integer
            Get
                Col = m_iDocCol
            End Get
            Set(value As Integer)
                m_iDocCol = value
            End Set
        End Property

        ReadOnly Property TopIndex() As Integer
            Get
                Return Me.m_iTopIndex
            End Get
        End Property

        ''' <summary>
        ''' Generated as a GUID the first time it is read while empty and then kept, so selection by
        ''' document key always has a value to compare.
        ''' </summary>
        Property Key() As String
            Get
                If m_szKey Is Nothing Then m_szKey = String.Empty
                If m_szKey.Length = 0 Then
                    m_szKey = Guid.NewGuid.ToString
                End If
                Return m_szKey
            End Get
            Set(ByVal value As String)
                Me.m_szKey = value
            End Set
        End Property

        ''' <summary>
        ''' When ScrollNeeded, the bottom strip spans the full document width and is
        ''' m_iScrollButtonSize (30) tall, with Y = Height - 30 measured from the document's own top
        ''' rather than from Rect.Y. Otherwise the strip is empty, so HeightMinusBase equals Height.
        ''' </summary>
        Private Sub CalcBase()
            If ScrollNeeded Then
                m_objBase.X = m_objRect.X
                m_objBase.Y = m_objRect.Height - m_iScrollButtonSize
                m_objBase.Width = m_objRect.Width
                m_objBase.Height = m_iScrollButtonSize
            Else
                m_objBase.X = 0
                m_objBase.Y = 0
                m_objBase.Width = 0
                m_objBase.Height = 0
            End If
        End Sub

        ''' <summary>
        ''' Measures every line and returns the total and header heights. The loop walks a cloned
        ''' snapshot of the list. Header 24 with items 20 and 20 gives a total of 64 and a header
        ''' height of 24.
        ''' </summary>
        Function DocumentHeight(ByVal g As Graphics, ByVal iColWidth As Integer, ByVal objDefaultFont As Drawing.Font, ByVal iItemPadding As Integer) As cDocumentHeightResult
            Dim objResult As New cDocumentHeightResult

            m_iMaxHeight = 0
            Dim arrLine As ArrayList = CType(m_arrLines.Clone, ArrayList)
            For Each line As cDocLine In arrLine
                line.CalcSizes(g, iColWidth, objDefaultFont, iItemPadding)
                If line.MaxWidth > m_iMaxWidth Then m_iMaxWidth = line.MaxWidth
                m_iMaxHeight += line.Height

                If line.LineType = cDocLine.eLineType.eHeader Then objResult.m_iHeaderHeight += line.Height
            Next
            objResult.m_iTotalHeight = m_iMaxHeight

            Return objResult
        End Function

        ''' <summary>
        ''' Creates the section entry on first use, then overwrites its colour and on/off flag;
        ''' DrawControl checks it for each line while the flash phase is on.
        ''' </summary>
        Public Sub SetFlashColour(ByVal eSection As cDocLine.eLineType, ByVal objColor As Color, ByVal bVal As Boolean)
            Dim objFlash As cDocFlash

            If m_arrFlashItems.ContainsKey(eSection) Then
                objFlash = m_arrFlashItems.Item(eSection)
            Else
                objFlash = New cDocFlash
                m_arrFlashItems.Add(eSection, objFlash)
            End If
            objFlash.m_bSet = bVal
            objFlash.m_objColor = objColor
        End Sub

        ''' <summary>
        ''' Returns Nothing for a section that was never configured, which DrawControl treats as no
        ''' flash.
        ''' </summary>
        Public Function GetDocFlash(ByVal eSection As cDocLine.eLineType) As cDocFlash
            Dim objFlash As cDocFlash = Nothing

            If m_arrFlashItems.ContainsKey(eSection) Then
                objFlash = m_arrFlashItems.Item(eSection)
            End If
            Return objFlash
        End Function

        ''' <summary>
        ''' Setting a new value recomputes the bottom strip through CalcBase; setting the same value
        ''' does nothing.
        ''' </summary>
        Public Property ScrollNeeded() As Boolean
            Get
                Return m_bScrollNeeded
            End Get
            Set(ByVal value As Boolean)
                If value <> m_bScrollNeeded Then
                    m_bScrollNeeded = value
                    CalcBase()
                End If
            End Set
        End Property

        Property Height() As Integer
            Get
                Return m_objRect.Height
            End Get
            Set(ByVal value As Integer)
                m_objRect.Height = value
            End Set
        End Property

        ''' <summary>
        ''' Space left for lines above the bottom strip.
        ''' </summary>
        ReadOnly Property HeightMinusBase() As Integer
            Get
                Return m_objRect.Height - m_objBase.Height

            End Get
        End Property

        ReadOnly Property Rect() As Rectangle
            Get
                Return m_objRect
            End Get
        End Property

        ''' <summary>
        ''' Resets both scroll keys to Normal. When scrolling is enabled, a press inside the up key
        ''' moves TopIndex up by one (not below 0) and a press inside the down key moves it down by
        ''' one (not past the last line), each returning True. Otherwise returns whether the point
        ''' lies strictly inside the document rectangle.
        ''' </summary>
        Function MouseDown(ByVal e As MouseEventArgs) As Boolean

            m_objScrollUp.fsState = States.Normal
            m_objScrollDown.fsState = States.Normal

            If ScrollNeeded Then
                If e.X > m_objScrollUp.m_rect.X And e.X < m_objScrollUp.m_rect.X + m_objScrollUp.m_rect.Width Then
                    If e.Y > m_objScrollUp.m_rect.Y And e.Y < m_objScrollUp.m_rect.Y + m_objScrollUp.m_rect.Height Then
                        If Me.m_iTopIndex > 0 Then
                            m_objScrollUp.fsState = States.MouseDown
                            m_iTopIndex -= 1
                            Return True
                        End If
                    End If
                End If

                If e.X > m_objScrollDown.m_rect.X And e.X < m_objScrollDown.m_rect.X + m_objScrollDown.m_rect.Width Then
                    If e.Y > m_objScrollDown.m_rect.Y And e.Y < m_objScrollDown.m_rect.Y + m_objScrollDown.m_rect.Height Then
                        If m_iTopIndex < m_arrLines.Count - 1 Then
                            m_iTopIndex += 1
                            m_objScrollDown.fsState = States.MouseDown
                            Return True
                        End If
                    End If
                End If
            End If

            If e.X > m_objRect.X And e.X < m_objRect.X + m_objRect.Width Then
                If e.Y > m_objRect.Y And e.Y < m_objRect.Y + m_objRect.Height Then
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Inside the document it releases both scroll keys; returns whether the point was inside.
        ''' </summary>
        Function MouseUP(ByVal e As MouseEventArgs) As Boolean
            If e.X > m_objRect.X And e.X < m_objRect.X + m_objRect.Width Then
                If e.Y > m_objRect.Y And e.Y < m_objRect.Y + m_objRect.Height Then
                    m_objScrollDown.fsState = States.Normal
                    m_objScrollUp.fsState = States.Normal
                    Return True
                End If
            End If
            Return False
        End Function

        Function InDoc(ByVal e As MouseEventArgs) As Boolean
            If e.X > m_objRect.X And e.X < m_objRect.X + m_objRect.Width Then
                If e.Y > m_objRect.Y And e.Y < m_objRect.Y + m_objRect.Height Then
                    Return True
                End If
            End If
            Return False
        End Function

        Public Sub addCord(ByVal objDocCord As cDocCord)
        End Sub

        ReadOnly Property Lines As ArrayList
            Get
                Return Me.m_arrLines
            End Get
        End Property

        ReadOnly Property MaxWidth() As Integer
            Get
                Return Me.m_iMaxWidth
            End Get
        End Property

        ReadOnly Property MaxHeight() As Single
            Get
                Return Me.m_iMaxHeight
            End Get
        End Property

        ''' <summary>
        ''' Measures every line and picks the document height. Below iMinHeight the height is
        ''' iMinHeight; above iScreenHeight it is capped there and ScrollNeeded is set; in between
        ''' it is rounded up to a multiple of iMinHeight. Example: iMinHeight 50 and lines totalling
        ''' 120 step through 0, 50, 100, 150, giving Height 150. With iMinHeight 0 the rounding is
        ''' skipped and Height keeps the 0 it was reset to.
        ''' </summary>
        public Sub CalcSizes(ByVal iMinHeight As Integer, ByVal iScreenHeight As Integer, ByVal iScreenWidth As Integer, ByRef objGraphics As Graphics, ByVal objDefaultFont As Drawing.Font, ByVal iItemPadding As Integer, ByVal iDocXpos As Integer, ByVal iDocYpos As Integer, ByVal iRows As Integer, ByVal iDocWidth As Integer)

            m_iMaxWidth = 0
            m_iMaxHeight = 0
            ScrollNeeded = false

            ' Starts from an empty rectangle; only Height is set again below.
            M_objRect.Height = 0
            M_objRect.width = 0
            M_objRect.x = 0
            M_objRect.Y = 0


            if not m_arrLines is nothing AndAlso m_arrLines.Count > 0 then
                for each l as cdocline in m_arrlines
                    l.CalcSizes(objGraphics, iScreenWidth, objDefaultFont,iItemPadding)
                    if l.MaxWidth > m_iMaxWidth then m_iMaxWidth =  l.MaxWidth
                    m_iMaxHeight += l.Height
                Next
                if m_iMaxHeight < iMinHeight then
                    me.Height = iMinHeight
                Else
                    if m_iMaxHeight > iScreenHeight then
                        me.Height = iScreenHeight
                        ScrollNeeded = True
                    Else
                        dim i as integer = 0
                        If iMinHeight > 0 Then
                            Do
                                if i >= m_iMaxHeight then
                                    me.height=i
                                    Exit Do
                                Else
                                    i += iMinHeight
                                End If
                            Loop
                        End If
                    End If
                End If
            End If
        End Sub

        Property Visible() As Boolean
            Get
                Return m_bVisible
            End Get
            Set(value as Boolean)
                m_bVisible = value
            End Set
        End Property

        Property ItemData As Object
            Get
                ItemData = m_objItemData
            End Get
            Set(value As Object)
                m_objItemData = value
            End Set
        End Property


        ''' <summary>
        ''' Linear search by key; returns the first match or Nothing.
        ''' </summary>
        Public Function FindLineWithKey(ByVal szKey As String) As cDocLine
            If Not m_arrLines Is Nothing Then
                For Each line As cDocLine In m_arrLines
                    If line.Key = szKey Then Return line
                Next
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Removes by reference and only changes the list; the view lays the document out again
        ''' only once its recalculation flag is set.
        ''' </summary>
        Public Sub RemoveLine(ByVal objLine As cDocLine)
            If Not m_arrLines Is Nothing Then
                If m_arrLines.Contains(objLine) Then
                    m_arrLines.Remove(objLine)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Merges a fresh set of lines. Existing keys go into arrHash and each incoming key removes
        ''' its match; an incoming key with no match, or an existing key left over, means the set
        ''' changed, so the list is replaced by the incoming lines and True is returned. When the
        ''' sets match, order is ignored and only line colours are copied onto the existing objects,
        ''' which keeps their measured sizes and positions. Example: {A,B} followed by {B,A} copies
        ''' colours, while {A,C} or {A} rebuilds.
        ''' </summary>
        Public Function AddLines(ByVal arrLines As ArrayList) As Boolean
            Dim bReDraw As Boolean
            Dim arrHash As New Hashtable
            Dim arrHash2 As New Hashtable

            If Not m_arrLines Is Nothing Then
                For Each line As cDocLine In m_arrLines
                    ' Key generates a value whenever it is empty, so this length test holds for
                    ' every line.
                    If line.Key.Length > 0 Then
                        If Not arrHash.ContainsKey(line.Key) Then
                            arrHash.Add(line.Key, line)
                        End If
                    End If
                Next
            End If

            For Each line As cDocLine In arrLines
                If line.Key.Length > 0 Then
                    If Not arrHash2.ContainsKey(line.Key) Then
                        arrHash2.Add(line.Key, line)
                    End If
                    If arrHash.ContainsKey(line.Key) Then
                        arrHash.Remove(line.Key)
                    Else
                        bReDraw = True
                        ' arrHash2 is read only in the no-rebuild branch, so stopping here leaves
                        ' nothing unfilled that is needed.
                        Exit For
                    End If
                End If
            Next

            If arrHash.Count > 0 Then bReDraw = True
            If bReDraw Then
                m_arrLines.Clear()
                For Each line As cDocLine In arrLines
                    AddLine(line)
                Next
            Else
                For Each line As cDocLine In m_arrLines
                    If line.Key.Length > 0 Then
                        If arrHash2.ContainsKey(line.Key) Then
                            Dim objNewLine As cDocLine = arrHash2.Item(line.Key)
                            If Not objNewLine Is Nothing Then
                                line.CopyData(objNewLine)
                            End If
                        End If
                    End If
                Next
            End If
            Return bReDraw
        End Function

        ''' <summary>
        ''' Recreates the list if it is missing, then appends without checking for duplicates.
        ''' </summary>
        Public Sub AddLine(ByVal objLine As cDocLine)
            If Me.m_arrLines Is Nothing Then
                m_arrLines = New ArrayList
            End If
            m_arrLines.Add(objLine)
        End Sub

        ''' <summary>
        ''' Documents start visible.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            m_bVisible = True
        End Sub

    End Class

    ''' <summary>
    ''' An arrow button at a bottom corner of the view. CalcScrollBlock positions it and shows or
    ''' hides it, OnMouseDown hit-tests it and sets State, OnMouseUp returns State to Normal, and
    ''' eNumType tells left from right.
    ''' </summary>
    Public Class cScrollBlock
        Private m_eType As eNumType
        Private m_objRect As New Rectangle
        Private m_eState As States
        Private m_objImage As Image
        Private m_bVisible As Boolean

        Property Visible() As Boolean
            Get
                Return m_bVisible
            End Get
            Set(ByVal value As Boolean)
                m_bVisible = value
            End Set
        End Property

        Property ButtonImage() As Image
            Get
                Return m_objImage
            End Get
            Set(ByVal value As Image)
                m_objImage = value
            End Set
        End Property

        Property State() As States
            Get
                Return m_eState
            End Get
            Set(ByVal value As States)
                m_eState = value
            End Set
        End Property

        ReadOnly Property Rect() As Rectangle
            Get
                Return m_objRect
            End Get
        End Property

        Property Height() As Integer
            Get
                Return m_objRect.Height
            End Get
            Set(ByVal value As Integer)
                m_objRect.Height = value
            End Set
        End Property

        Property Width() As Integer
            Get
                Return m_objRect.Width
            End Get
            Set(ByVal value As Integer)
                m_objRect.Width = value
            End Set
        End Property

        Property Top() As Integer
            Get
                Return m_objRect.Y
            End Get
            Set(ByVal value As Integer)
                m_objRect.Y = value
            End Set
        End Property

        Property Left() As Integer
            Get
                Return m_objRect.X
            End Get
            Set(ByVal value As Integer)
                m_objRect.X = value
            End Set
        End Property

        ReadOnly Property ObjectType() As eNumType
            Get
                Return m_eType
            End Get
        End Property

        Public Sub New(ByVal eType As eNumType)
            MyBase.New()
            m_eType = eType
        End Sub

        ''' <summary>
        ''' Draws only when the clip rectangle touches the button, as a light grey soft-touch button
        ''' with States.Normal and ButtonImage centred without sizing.
        ''' </summary>
        Public Sub DrawItem(ByVal gxOff As Graphics, ByVal objClipRect As Rectangle, ByVal objForeColor As Color)
            If objClipRect.IntersectsWith(Rect) Then
                Theme.cUtils.DrawButton(gxOff, String.Empty, String.Empty, String.Empty, fsButton.Themes.SoftTouch, m_objRect.X, m_objRect.Y, m_objRect.Width, m_objRect.Height, States.Normal, Color.LightGray, Color.Black, False, Theme.ImagePosition.CentreNoSizing, ButtonImage, False, Nothing, False, Theme.TextAlignment.Centre, Nothing, Nothing)
            End If
        End Sub

        Public Enum eNumType
            eNONE
            eScrollLeft
            eScrollRight
        End Enum
    End Class

    ''' <summary>
    ''' One page segment of the bottom strip. m_iScrollValStart and m_iScrollValEnd are equal, so a
    ''' segment stands for a single start column; m_iPageNo is 1-based.
    ''' </summary>
    Private Class cBlockResult
        Public m_objRect As New Rectangle
        Public m_iScrollValStart As Integer
        Public m_iScrollValEnd As Integer
        Public m_iPageNo As Integer
        Public m_bSelected As Boolean

        ''' <summary>
        ''' Draws a plain soft-touch button in the given fore colour when the clip touches it;
        ''' DrawControl calls it only for the selected segment.
        ''' </summary>
        Public Sub DrawItem(ByVal gxOff As Graphics, ByVal objClipRect As Rectangle, ByVal objForeColor As Color)
            If objClipRect.IntersectsWith(m_objRect) Then
                Theme.cUtils.DrawButton(gxOff, String.Empty, String.Empty, String.Empty, fsButton.Themes.SoftTouch, m_objRect.X, m_objRect.Y, m_objRect.Width, m_objRect.Height, States.Normal, Color.LightGray, objForeColor, False, Theme.ImagePosition.CentreNoSizing, Nothing, False, Nothing, False, Theme.TextAlignment.Centre, Nothing, Nothing)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Empties the list and flags layout; repainting is optional, so a caller can clear, re-add
    ''' documents and repaint once.
    ''' </summary>
    Public Sub Clear(ByVal bInvalidate As Boolean)
        If Not m_arrDocuments Is Nothing Then
            m_arrDocuments.Clear()
            m_bRecalcDocPos = True
            If bInvalidate Then
                SafeInvalidate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the first document with this key, flags layout and repaints; an unknown key does
    ''' nothing.
    ''' </summary>
    Public Sub DeleteDocument(ByVal szKey As String)
        If Not m_arrDocuments Is Nothing Then
            Dim objFound As cDocument = Nothing
            For Each objDoc As cDocument In m_arrDocuments
                If objDoc.Key = szKey Then
                    objFound = objDoc
                    Exit For
                End If
            Next
            If Not objFound Is Nothing Then
                m_arrDocuments.Remove(objFound)
                m_bRecalcDocPos = True
                SafeInvalidate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Matches a numeric id instead of a string key: each key is converted with CDbl and compared,
    ''' so every key checked before the match must be numeric or CDbl throws. Returns True only when
    ''' a document was removed.
    ''' </summary>
    Public Function RemoveItem(ByVal lKVDocID As Long) As Boolean
        Dim bRemoved As Boolean

        If Not m_arrDocuments Is Nothing Then
            Dim objFound As cDocument = Nothing
            For Each objDoc As cDocument In m_arrDocuments
                If CDbl(objDoc.Key) = lKVDocID Then
                    objFound = objDoc
                    Exit For
                End If
            Next
            If Not objFound Is Nothing Then
                m_arrDocuments.Remove(objFound)
                m_bRecalcDocPos = True
                bRemoved = True
                SafeInvalidate()
            End If
        End If
        Return bRemoved
    End Function

    ''' <summary>
    ''' Moves the selected document to the front and repaints. Index 0 is excluded, so a document
    ''' already first returns m_bOK False, as does having no selection or an unknown key; m_szKey1
    ''' holds the moved document's key.
    ''' </summary>
    Public Function MoveSelectedFirst() As cMoveResult
        Dim objResult As New cMoveResult
        Dim iIndex As Integer = -1
        Dim objDoc As cDocument = Nothing

        If m_arrDocuments.Count > 0 AndAlso Not m_arrDocuments Is Nothing AndAlso m_arrDocuments.Count > 0 AndAlso m_objSelectedItem.SelectedDocKey.Length > 0 Then
            For i As Integer = 0 To m_arrDocuments.Count - 1
                If CType(m_arrDocuments(i), cDocument).Key = m_objSelectedItem.SelectedDocKey Then
                    iIndex = i
                    Exit For
                End If
            Next
            If iIndex > 0 Then
                Try
                    objDoc = m_arrDocuments(iIndex)
                Catch ex As Exception
                    objDoc = Nothing
                End Try
                If Not objDoc Is Nothing Then
                    m_arrDocuments.RemoveAt(iIndex)
                    m_arrDocuments.Insert(0, objDoc)
                    objResult.m_szKey1 = objDoc.Key
                    objResult.m_bOK = True
                    m_bRecalcDocPos = True
                    SafeInvalidate()
                End If
            End If
        End If
        Return objResult
    End Function

    ''' <summary>
    ''' Moves the selected document to the end. A document that is already last is still removed and
    ''' re-added, which leaves the order as it was but returns m_bOK True.
    ''' </summary>
    Public Function MoveSelectedLast() As cMoveResult
        Dim objResult As New cMoveResult
        Dim iIndex As Integer = -1
        Dim objDoc As cDocument = Nothing

        If m_arrDocuments.Count > 0 AndAlso Not m_arrDocuments Is Nothing AndAlso m_arrDocuments.Count > 0 AndAlso m_objSelectedItem.SelectedDocKey.Length > 0 Then
            For i As Integer = 0 To m_arrDocuments.Count - 1
                If CType(m_arrDocuments(i), cDocument).Key = m_objSelectedItem.SelectedDocKey Then
                    iIndex = i
                    Exit For
                End If
            Next
            If iIndex >= 0 Then
                Try
                    objDoc = m_arrDocuments(iIndex)
                Catch ex As Exception
                    objDoc = Nothing
                End Try
                If Not objDoc Is Nothing Then
                    m_arrDocuments.RemoveAt(iIndex)
                    m_arrDocuments.Add(objDoc)
                    objResult.m_szKey1 = objDoc.Key
                    objResult.m_bOK = True
                    m_bRecalcDocPos = True
                    SafeInvalidate()
                End If
            End If
        End If
        Return objResult
    End Function

    ''' <summary>
    ''' Swaps the selected document with the next one: with the selection at index 2 of 5, items 2
    ''' and 3 change places. m_szKey1 is the moved document and m_szKey2 the one it passed; the last
    ''' document cannot move down.
    ''' </summary>
    Public Function MoveSelectedDown() As cMoveResult
        Dim objResult As New cMoveResult
        Dim iIndex As Integer = -1
        Dim objDoc As cDocument = Nothing
        Dim objOtherDoc As cDocument = Nothing

        If m_arrDocuments.Count > 0 Then
            If Not m_arrDocuments Is Nothing AndAlso m_arrDocuments.Count > 0 AndAlso m_objSelectedItem.SelectedDocKey.Length > 0 Then
                For i As Integer = 0 To m_arrDocuments.Count - 1
                    If CType(m_arrDocuments(i), cDocument).Key = m_objSelectedItem.SelectedDocKey Then
                        iIndex = i
                        Exit For
                    End If
                Next
            End If
            If iIndex > -1 AndAlso iIndex < m_arrDocuments.Count - 1 Then
                Try
                    objDoc = m_arrDocuments(iIndex)
                Catch ex As Exception
                    objDoc = Nothing
                End Try
                If Not objDoc Is Nothing Then
                    Try
                        objOtherDoc = m_arrDocuments(iIndex + 1)
                    Catch ex As Exception
                        objOtherDoc = Nothing
                    End Try
                    If Not objOtherDoc Is Nothing Then
                        m_arrDocuments(iIndex + 1) = objDoc
                        m_arrDocuments(iIndex) = objOtherDoc
                        objResult.m_szKey1 = objDoc.Key
                        objResult.m_szKey2 = objOtherDoc.Key
                        objResult.m_bOK = True
                        m_bRecalcDocPos = True
                        SafeInvalidate()
                    End If
                End If
            End If
        End If
        Return objResult
    End Function

    ''' <summary>
    ''' Mirror of MoveSelectedDown: swaps the selected document with the previous one, so the first
    ''' document cannot move up.
    ''' </summary>
    Public Function MoveSelectedUp() As cMoveResult
        Dim objResult As New cMoveResult
        Dim iIndex As Integer = -1
        Dim objDoc As cDocument = Nothing
        Dim objOtherDoc As cDocument = Nothing

        If m_arrDocuments.Count > 0 Then
            If Not m_arrDocuments Is Nothing AndAlso m_arrDocuments.Count > 0 AndAlso m_objSelectedItem.SelectedDocKey.Length > 0 Then
                For i As Integer = 0 To m_arrDocuments.Count - 1
                    If CType(m_arrDocuments(i), cDocument).Key = m_objSelectedItem.SelectedDocKey Then
                        iIndex = i
                        Exit For
                    End If
                Next
            End If
            If iIndex > -1 AndAlso iIndex > 0 Then
                Try
                    objDoc = m_arrDocuments(iIndex)
                Catch ex As Exception
                    objDoc = Nothing
                End Try
                If Not objDoc Is Nothing Then
                    Try
                        objOtherDoc = m_arrDocuments(iIndex - 1)
                    Catch ex As Exception
                        objOtherDoc = Nothing
                    End Try
                    If Not objOtherDoc Is Nothing Then
                        m_arrDocuments(iIndex - 1) = objDoc
                        m_arrDocuments(iIndex) = objOtherDoc
                        objResult.m_szKey1 = objDoc.Key
                        objResult.m_szKey2 = objOtherDoc.Key
                        objResult.m_bOK = True
                        m_bRecalcDocPos = True
                        SafeInvalidate()
                    End If
                End If
            End If
        End If
        Return objResult
    End Function

    ''' <summary>
    ''' The document whose key matches the stored selection, or Nothing when nothing is selected or
    ''' that document has since been removed.
    ''' </summary>
    ReadOnly Property SelectedDocument() As cDocument
        Get
            If Not m_arrDocuments Is Nothing AndAlso m_arrDocuments.Count > 0 AndAlso m_objSelectedItem.SelectedDocKey.Length > 0 Then
                For Each objDoc As cDocument In m_arrDocuments
                    If objDoc.Key = m_objSelectedItem.SelectedDocKey Then Return objDoc
                Next
            End If
            Return Nothing
        End Get
    End Property

    Public Function GetDocument(ByVal szKey As String) As cDocument
        If Not m_arrDocuments Is Nothing Then
            For Each objDoc As cDocument In m_arrDocuments
                If objDoc.Key = szKey Then Return objDoc
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Clears document and line selection together and repaints.
    ''' </summary>
    Public Sub UnselectAll()
        m_objSelectedItem.Reset()
        SafeInvalidate()
    End Sub

    ''' <summary>
    ''' Appends without a duplicate check and without repainting; the new document is laid out at
    ''' the next paint.
    ''' </summary>
    Public Sub AddDoc(ByVal objDoc As cDocument)
        m_arrDocuments.Add(objDoc)
        m_bRecalcDocPos = True
    End Sub

    ''' <summary>
    ''' Adds the document when this exact object is not yet listed, then merges its lines. Layout is
    ''' flagged only when AddLines reports a changed key set, since a colour-only update keeps every
    ''' line where it is. It does not repaint.
    ''' </summary>
    Public Sub AddUpdateDoc(ByVal objDoc As cDocument, ByVal arrLines As ArrayList)
        If Not m_arrDocuments.Contains(objDoc) Then
            m_arrDocuments.Add(objDoc)
        End If
        If objDoc.AddLines(arrLines) Then
            m_bRecalcDocPos = True
        End If
    End Sub

    ReadOnly Property SingleCharWidth() As Single
        Get
            Return m_iSingleCharWidth
        End Get
    End Property

    ''' <summary>
    ''' Once the offscreen bitmap exists the default background is skipped, because OnPaint covers
    ''' the whole control with the bitmap; painting the background as well would make it flicker.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal pevent As PaintEventArgs)
        If m_bmpOffscreen Is Nothing Then
            MyBase.OnPaintBackground(pevent)
        End If
    End Sub

    ''' <summary>
    ''' Renders the whole control into m_bmpOffscreen and passes the bitmap with the screen Graphics
    ''' to modColorFunctions.DrawImage. With a zero-sized client the Bitmap constructor fails,
    ''' FromImage then fails too, and the paint is skipped. In the designer only the background
    ''' colour is drawn.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim gxOff As Graphics

        If m_bmpOffscreen Is Nothing Then
            Try
                m_bmpOffscreen = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height)
            Catch ex As Exception
            End Try
        End If

        Try
            gxOff = Graphics.FromImage(m_bmpOffscreen)
        Catch ex As Exception
            gxOff = Nothing
        End Try

        If gxOff Is Nothing Then Return

        ' Every paint starts from a cleared buffer, so the whole scene is redrawn whatever the
        ' clip rectangle is.
        gxOff.Clear(Me.BackColor)

        If Not Me.DesignMode Then
            DrawControl(gxOff, e.ClipRectangle)
        End If

        modColorFunctions.DrawImage(e.Graphics, m_bmpOffscreen)
        gxOff.Dispose()
        gxOff = Nothing
    End Sub

    Property TicketBackColour() As Color
        Get
            Return m_objTicketBackColour
        End Get
        Set(ByVal value As Color)
            m_objTicketBackColour = value
        End Set
    End Property

    Property BoarderGap() As Integer
        Get
            Return m_iBoarderGap
        End Get
        Set(ByVal value As Integer)
            m_iBoarderGap = value
        End Set
    End Property

    Property DefaultHilightBackColour() As Color
        Get
            Return m_objDefaultHilightBackColour
        End Get
        Set(ByVal value As Color)
            m_objDefaultHilightBackColour = value
        End Set
    End Property

    Property DefaultHilightTextColour() As Color
        Get
            Return m_objDefaultHilightTextColour
        End Get
        Set(ByVal value As Color)
            m_objDefaultHilightTextColour = value
        End Set
    End Property

    Property HilightColour() As Color
        Get
            Return m_objHilightColour
        End Get
        Set(ByVal value As Color)
            m_objHilightColour = value
        End Set
    End Property

    ''' <summary>
    ''' Reruns layout if flagged, draws visible arrow buttons and the selected page segment, then
    ''' every line from each document's TopIndex onward whose column is at or after m_iStartCol.
    ''' ixPos starts at 0 and steps by DocWidth + BoarderGap each time the line column changes. With
    ''' start column 2, width 200 and gap 2, column 2 draws at 0 and column 3 at 202, and a
    ''' following column 5 draws at 404 when column 4 holds no lines.
    ''' </summary>
    Private Sub DrawControl(ByVal gxOff As Graphics, ByVal objClipRect As Rectangle)
        If m_bRecalcDocPos Then
            m_bRecalcDocPos = False
            CalcDocumentPos(gxOff)
        End If

        Dim block As cScrollBlock
        ' Arrow buttons are drawn only when visible and inside the clip rectangle.
        For Each objItem As DictionaryEntry In m_arrComponents
            If TypeOf objItem.Value Is cScrollBlock Then
                block = objItem.Value
                If block.Visible AndAlso objClipRect.IntersectsWith(block.Rect) Then
                    block.DrawItem(gxOff, objClipRect, Me.ForeColor)
                End If
            End If
        Next

        ' Only the selected page segment is drawn; the rest of the strip shows bare background.
        If Not m_arrScrollBlocks Is Nothing AndAlso m_arrScrollBlocks.Length > 0 Then
            For Each rBlock As cBlockResult In m_arrScrollBlocks
                If rBlock.m_bSelected Then
                    rBlock.DrawItem(gxOff, objClipRect, Me.ForeColor)
                End If
            Next
        End If

        Dim ixPos As Integer = 0
        Dim iCurrentCol As Integer = m_iStartCol

        Dim bItemSelected As Boolean
        Dim bDocSelected As Boolean
        Dim bFlash As Boolean
        Dim objFlashColour As Color

        For Each objDoc As cDocument In m_arrDocuments
            If objDoc.Lines.Count > 0 Then
                bDocSelected = m_objSelectedItem.DocSelected(objDoc)
                For iLine As Integer = objDoc.TopIndex To objDoc.Lines.Count - 1
                    Dim objLine As cDocument.cDocLine = objDoc.Lines(iLine)
                    ' Lines left of the start column are skipped; their stored X stays from an
                    ' earlier paint, which is why OnMouseDown applies the same test.
                    If objLine.DisplayCol >= m_iStartCol Then
                        If iCurrentCol <> objLine.DisplayCol Then
                            ixPos += (Me.DocWidth + Me.BoarderGap)
                            iCurrentCol = objLine.DisplayCol
                        End If
                        bItemSelected = m_objSelectedItem.ItemSelected(objLine)
                        bFlash = False
                        ' Flash applies only in the on phase and only when the document has an
                        ' enabled setting for this line's type; otherwise bFlash stays False, and
                        ' any older objFlashColour value is ignored.
                        If m_bFlashOn Then
                            Dim objFlash As cDocument.cDocFlash = objDoc.GetDocFlash(objLine.LineType)
                            If Not objFlash Is Nothing AndAlso objFlash.m_bSet Then
                                bFlash = True
                                objFlashColour = objFlash.m_objColor
                            End If
                        End If
                        objLine.Draw(gxOff, ixPos, bItemSelected, bDocSelected, BorderHilightColour, bFlash, objFlashColour, m_bFlashOn, DefaultHilightBackColour, DefaultHilightTextColour)
                    End If
                Next
            End If
        Next
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)

        ' Only the right button raises the event, after the base handler has run.
        If e.Button = MouseButtons.Right Then
            RaiseEvent OnRightDoubleClick(Me, New EventArgs)
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        ' While a button is held, dragging across the page segments moves the start column to the
        ' segment under the pointer.
        If m_bMouseDown Then
            SelectBlock(e, True)
        End If
    End Sub

    ''' <summary>
    ''' Sets the column width to the measured width of iChars capital X characters in the control
    ''' font, and derives the average character width: 20 characters measuring 160 pixels give
    ''' DocWidth 160 and SingleCharWidth 8. The measurement wraps at the client width, which limits
    ''' a long string to about that width. Zero or negative iChars, or a failed CreateGraphics,
    ''' leaves the width unchanged, and no new layout is flagged.
    ''' </summary>
    Function SetDocWidth(ByVal iChars As Integer) As Integer
        If iChars > 0 Then
            Dim g As Graphics = Nothing
            Try
                g = Me.CreateGraphics
            Catch ex As Exception
            End Try

            If Not g Is Nothing Then
                Dim szTxt As String = String.Empty.PadLeft(iChars, "X")
                Dim sz As SizeF = g.measureString(szTxt,font, me.clientrectangle.width)

                m_iDocWidth = sz.width
                g.Dispose()
                g = Nothing

                m_iSingleCharWidth = sz.Width / iChars
            End If
        End If

        Return m_iDocWidth
    End Function

    ''' <summary>
    ''' Hit-tests the page segments with a 1-by-1 rectangle at the pointer. On a hit the start
    ''' column becomes that segment's value, the segment is marked and the control repainted, and
    ''' every other marked segment is cleared and its area invalidated. Returning True makes
    ''' OnMouseDown skip arrow and line handling; with bCheckMouseDown set, nothing happens unless a
    ''' button is held.
    ''' </summary>
    Private Function SelectBlock(ByVal e As MouseEventArgs, ByVal bCheckMouseDown As Boolean) As Boolean
        If bCheckMouseDown AndAlso Not m_bMouseDown Then Return False

        Dim bResult As Boolean

        If Not m_arrScrollBlocks Is Nothing AndAlso m_arrScrollBlocks.Length > 0 Then
            For Each block In m_arrScrollBlocks
                If block.m_objRect.IntersectsWith(New Rectangle(e.X, e.Y, 1, 1)) Then
                    Me.m_iStartCol = block.m_iScrollValStart
                    bResult = True
                    If Not block.m_bSelected Then
                        block.m_bSelected = True
                        Me.m_iStartCol = block.m_iScrollValStart
                        Me.SafeInvalidate()
                    End If
                End If
            Next

            If bResult Then
                For Each block In m_arrScrollBlocks
                    If Not block.m_objRect.IntersectsWith(New Rectangle(e.X, e.Y, 1, 1)) Then
                        If block.m_bSelected Then
                            block.m_bSelected = False
                            Me.SafeInvalidateRect(block.m_objRect, False)
                        End If
                    End If
                Next
            End If
        End If

        Return bResult


    End Function

    ''' <summary>
    ''' Stops the auto-repeat, clears press tracking and returns every pressed arrow to Normal,
    ''' repainting just those buttons.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)

        m_RepeatTimer.Enabled = False
        m_objRepeatKey = Nothing
        m_bMouseDown = False
        m_objMouseDownItem = Nothing

        For Each objItem As DictionaryEntry In m_arrComponents
            If TypeOf objItem.Value Is cScrollBlock Then
                Dim block As cScrollBlock = objItem.Value
                If block.State <> States.Normal Then
                    block.State = States.Normal
                    SafeInvalidateRect(block.Rect, False)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Acts only for a main line, one with an empty MainItemKey: every line of the document whose
    ''' MainItemKey equals its Key takes the main line's current selection state. Returns how many
    ''' lines changed; lines already in that state are not counted.
    ''' </summary>
    Private Function SelectAllCondiments(ByVal objSelectedDocLine As cDocument.cDocLine, ByVal objDoc As cDocument) As Integer
        Dim iSelectedCount As Integer = 0

        If Not objSelectedDocLine Is Nothing Then
            If Not objDoc Is Nothing Then
                Dim bSelected As Boolean = m_objSelectedItem.ItemSelected(objSelectedDocLine)
                If objSelectedDocLine.MainItemKey.Length = 0 Then
                    If objDoc.Lines.Count > 0 Then
                        For Each objingItem As cDocument.cDocLine In objDoc.Lines
                            If objingItem.MainItemKey = objSelectedDocLine.Key Then
                                If m_objSelectedItem.ItemSelected(objingItem) <> bSelected Then
                                    m_objSelectedItem.ItemSelected(objingItem) = bSelected
                                    iSelectedCount += 1
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        End If
        Return iSelectedCount
    End Function

    ''' <summary>
    ''' Inverts each selectable line on its own rather than setting them all alike: with A selected
    ''' and B not, a header click leaves A unselected and B selected. The header line itself is
    ''' included when selectable. Returns the number of lines inverted.
    ''' </summary>
    Private Function SelectAllItems(ByVal objDoc As cDocument) As Integer
        Dim iSelectedCount As Integer = 0

        If Not objDoc Is Nothing Then
            If objDoc.Lines.Count > 0 Then
                For Each objingItem As cDocument.cDocLine In objDoc.Lines
                    If objingItem.Selectable Then
                        Dim bSelected As Boolean = Not m_objSelectedItem.ItemSelected(objingItem)
                        m_objSelectedItem.ItemSelected(objingItem) = bSelected
                        iSelectedCount += 1
                    End If
                Next
            End If
        End If
        Return iSelectedCount
    End Function

    ''' <summary>
    ''' Every line whose LinkedKey equals the clicked line's, the clicked line included, takes the
    ''' clicked line's state; returns how many lines changed.
    ''' </summary>
    Private Function SelectAllLinked(ByVal objSelectedDocLine As cDocument.cDocLine, ByVal objDoc As cDocument) As Integer
        Dim iSelectedCount As Integer = 0

        If Not objSelectedDocLine Is Nothing Then
            If Not objDoc Is Nothing Then
                Dim bSelected As Boolean = m_objSelectedItem.ItemSelected(objSelectedDocLine)

                If objDoc.Lines.Count > 0 Then
                    For Each objingItem As cDocument.cDocLine In objDoc.Lines
                        If objingItem.LinkedKey = objSelectedDocLine.LinkedKey Then
                            If m_objSelectedItem.ItemSelected(objingItem) <> bSelected Then
                                m_objSelectedItem.ItemSelected(objingItem) = bSelected
                                iSelectedCount += 1
                            End If
                        End If
                    Next
                End If
            End If
        End If
        Return iSelectedCount
    End Function

    ''' <summary>
    ''' Returns selected lines in document order and then line order, not in click order, and only
    ''' lines still present in some document.
    ''' </summary>
    Public Function SelectedLines() As ArrayList
        Dim objLine As cDocument.cDocLine
        Dim arrLines As New ArrayList

        If Not m_objSelectedItem Is Nothing Then
            If m_objSelectedItem.SelectedLines.Count > 0 Then
                For Each objDoc As cDocument In m_arrDocuments
                    If Not objDoc Is Nothing Then
                        If objDoc.Lines.Count > 0 Then
                            For i = 0 To objDoc.Lines.Count - 1
                                objLine = objDoc.Lines.Item(i)
                                If Not objLine Is Nothing Then
                                    If m_objSelectedItem.ItemSelected(objLine) Then
                                        arrLines.Add(objLine)
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        End If

        SelectedLines = arrLines
    End Function

    Property BorderHilightColour() As Color
        Get
            Return m_objBorderHilightColour
        End Get
        Set(ByVal value As Color)
            m_objBorderHilightColour = value
        End Set
    End Property

    ''' <summary>
    ''' Handles a press in priority order: a page segment first, then the arrow buttons, then, for
    ''' the left button only, document lines.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)

        Me.Focus()
        Me.m_objMouseDownItem = Nothing
        Me.m_bMouseDown = True

        ' A page segment hit has already moved the start column, so nothing else runs.
        If Not SelectBlock(e, False) Then
            Dim iBlockCount As Integer = 0

            For Each objItem As DictionaryEntry In m_arrComponents
                If TypeOf objItem.Value Is cScrollBlock Then
                    Dim block As cScrollBlock = objItem.Value
                    If block.Visible AndAlso e.X > block.Left And e.X < (block.Left + block.Width) And e.Y > block.Top And e.Y < (block.Top + block.Height) Then
                        iBlockCount += 1
                        Me.m_objMouseDownItem = block
                        If block.State <> States.MouseDown Then
                            block.State = States.MouseDown
                            SafeInvalidateRect(block.Rect, False)
                        End If

                        Select Case block.ObjectType
                            Case cScrollBlock.eNumType.eScrollLeft
                                ' Left arrow: one column back, not below 0, then auto-repeat
                                ' starts with a first delay of 500 ms.
                                If m_iStartCol > 0 Then
                                    m_iStartCol -= 1
                                End If

                                m_objRepeatKey = block
                                Me.m_RepeatTimer.Interval = 500
                                Me.m_RepeatTimer.Enabled = True
                            Case cScrollBlock.eNumType.eScrollRight
                                ' Right arrow stops where the last columns exactly fill the view:
                                ' m_iMaxCols 5 (six columns) with 3 in view gives a highest start
                                ' column of 3, showing columns 3 to 5.
                                If m_iStartCol < (Me.m_iMaxCols + 1 - Me.m_iItemsInView) Then
                                    m_iStartCol += 1
                                End If

                                m_objRepeatKey = block
                                Me.m_RepeatTimer.Interval = 500
                                Me.m_RepeatTimer.Enabled = True
                        End Select

                        ' Marks the page segment whose value equals the new start column and
                        ' clears the others, so the bottom strip follows the arrows.
                        If Not Me.m_arrScrollBlocks Is Nothing AndAlso Me.m_arrScrollBlocks.Length > 0 Then
                            For i As Integer = 0 To Me.m_arrScrollBlocks.Length - 1
                                Dim rBlock As cBlockResult = Me.m_arrScrollBlocks(i)

                                If Me.m_iStartCol >= rBlock.m_iScrollValStart And Me.m_iStartCol <= rBlock.m_iScrollValEnd Then
                                    If Not m_arrScrollBlocks(i).m_bSelected Then
                                        Me.m_arrScrollBlocks(i).m_bSelected = True
                                    End If
                                Else
                                    If m_arrScrollBlocks(i).m_bSelected Then
                                        Me.m_arrScrollBlocks(i).m_bSelected = False
                                    End If
                                End If
                            Next
                        End If
                        ' Sounds.DoClickOnThread is called on every arrow press unless
                        ' BeepDisabled is set.
                        If Not BeepDisabled Then
                            Sounds.DoClickOnThread()
                        End If
                        Me.SafeInvalidate()
                    Else
                        If block.State <> States.Normal Then
                            block.State = States.Normal
                            Me.SafeInvalidateRect(block.Rect, False)
                        End If
                    End If
                End If
            Next

            If iBlockCount = 0 Then
                If e.Button = MouseButtons.Left Then
                    Me.m_bMouseDown = True
                    Dim bItemFound As Boolean = False
                    For Each objDoc As cDocument In m_arrDocuments
                        If objDoc.Lines.Count > 0 Then
                            For iLine = objDoc.TopIndex To objDoc.Lines.Count - 1
                                Dim objLine As cdocument.cDocLine = objDoc.Lines.Item(iLine)
                                ' Same column filter as DrawControl, so only lines drawn at their
                                ' current place can be hit.
                                If objLine.DisplayCol >= m_iStartCol Then
                                    If objLine.InLine(e) Then
                                        bItemFound = True
                                        ' Picking another document clears the previous line
                                        ' selection through the SelectedDocKey setter.
                                        m_objSelectedItem.SelectedDocKey = objDoc.Key
                                        If objLine.LineType = cDocument.cDocLine.eLineType.eHeader Then
                                            ' A header click inverts the document's selectable
                                            ' lines; Exit For leaves only this document's line
                                            ' loop, and the scan goes on through later documents.
                                            Me.SelectAllItems(objDoc)
                                            Exit For
                                        Else
                                            If objLine.Selectable Then
                                                ' Raised before the toggle, so handlers see the
                                                ' line's previous selection state.
                                                RaiseEvent OnItemSelect(Me, New cDocumentViewEventArgs(objLine, objDoc.ItemData))
                                                m_objSelectedItem.ItemSelected(objLine) = Not m_objSelectedItem.ItemSelected(objLine)

                                                ' A group line brings along all lines with the same
                                                ' LinkedKey, and any other line brings its child
                                                ' lines, both to the state just set.
                                                If objLine.GroupSelectItem Then
                                                    SelectAllLinked(objLine, objDoc)
                                                Else
                                                    SelectAllCondiments(objLine, objDoc)
                                                End If
                                            Else
                                                m_objSelectedItem.ItemSelected(objLine) = False
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                    ' A click outside every line drops the whole selection; a hit calls
                    ' Sounds.DoClickOnThread unless BeepDisabled is set.
                    If Not bItemFound Then
                        m_objSelectedItem.Reset()
                    Else
                        If Not BeepDisabled Then
                            Sounds.DoClickOnThread()
                        End If
                    End If
                End If

                ' Repaints after any press that hit no arrow, even with the right button.
                Me.SafeInvalidate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' When True, Sounds.DoClickOnThread is not called on arrow presses or line hits.
    ''' </summary>
    Public Property BeepDisabled As Boolean
        Get
            Return m_bBeepDisabled
        End Get
        Set(value As Boolean)
            m_bBeepDisabled = value
        End Set
    End Property

    ''' <summary>
    ''' While an arrow is held, keeps moving the start column within the same limits as a single
    ''' press, updates the page segments and repaints. The interval halves on each tick until it
    ''' reaches 20 ms or less, after which it is set to 20: from 500 the delays run 250, 125, 62,
    ''' 31, 16, then 20 onward, since halves round to even. Disabling and re-enabling restarts the
    ''' countdown with the new interval.
    ''' </summary>
    Private Sub m_RepeatTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_RepeatTimer.Tick
        Dim iInstall As Integer

        ' OnMouseUp clears the repeat key, so the first tick after release switches the timer off.
        If Me.m_objRepeatKey Is Nothing Then
            m_RepeatTimer.Enabled = False
        Else

            Select Case Me.m_objRepeatKey.ObjectType
                Case cScrollBlock.eNumType.eScrollLeft
                    Me.m_iStartCol -= 1
                    If Me.m_iStartCol < 0 Then Me.m_iStartCol = 0
                Case cScrollBlock.eNumType.eScrollRight
                    ' The start column stops at the last page, as for a single press.
                    If Me.m_iStartCol < (Me.m_iMaxCols + 1 - Me.m_iItemsInView) Then Me.m_iStartCol += 1
            End Select

            If Not Me.m_arrScrollBlocks Is Nothing AndAlso Me.m_arrScrollBlocks.Length > 0 Then
                For i As Integer = 0 To Me.m_arrScrollBlocks.Length - 1
                    Dim rBlock As cBlockResult = Me.m_arrScrollBlocks(i)

                    If Me.m_iStartCol >= rBlock.m_iScrollValStart And Me.m_iStartCol <= rBlock.m_iScrollValEnd Then
                        If Not m_arrScrollBlocks(i).m_bSelected Then
                            Me.m_arrScrollBlocks(i).m_bSelected = True
                        End If
                    Else
                        If m_arrScrollBlocks(i).m_bSelected Then
                            Me.m_arrScrollBlocks(i).m_bSelected = False
                        End If
                    End If
                Next
            End If

            SafeInvalidate()

            m_RepeatTimer.Enabled = False

            iInstall = m_RepeatTimer.Interval / 2.0

            If m_RepeatTimer.Interval > 20 Then
                m_RepeatTimer.Interval = iInstall
            Else
                Try
                    m_RepeatTimer.Interval = 20
                Catch ex As Exception
                End Try
            End If
            Me.m_RepeatTimer.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Column width in pixels, set only through SetDocWidth.
    ''' </summary>
    ReadOnly Property DocWidth() As Integer
        Get
            Return m_iDocWidth
        End Get
    End Property

    ''' <summary>
    ''' Extra pixels added to every measured line height.
    ''' </summary>
    Property ItemPadding() As Integer
        Get
            Return m_iItemPadding
        End Get
        Set(ByVal value As Integer)
            m_iItemPadding = value
        End Set
    End Property

    ''' <summary>
    ''' Client height less the arrow strip at the bottom.
    ''' </summary>
    Private ReadOnly Property DrawingHeight() As Integer
        Get
            Return Me.ClientRectangle.Height - ScrollButtonSize
        End Get
    End Property

    ''' <summary>
    ''' Cuts a value to dp decimal places without rounding, by splicing digits from its text form.
    ''' 3.14159 with dp 2 gives "3." + "14" = 3.14; -1.239 gives -1.23, toward zero; dp 0 gives "3."
    ''' + "0" = 3. A value without a decimal point, such as 5, comes back as it is.
    ''' </summary>
    Private Function RoundDown(ByVal dblValue As Double, ByVal dp As Integer) As Double
        Dim szValue As String
        Dim dblResult As Double
        Dim lPos As Long

        ' Formatting to eight decimals and passing the result through Val drops trailing zeros, so
        ' szValue keeps only the significant decimals.
        szValue = Val(Format(dblValue, "#0.00000000"))

        lPos = InStr(1, szValue, ".", CompareMethod.Text)

        If lPos > 0 Then
            dblResult = Mid(szValue, 1, lPos)
            Dim szPart1 As String = Mid(szValue, 1, lPos)
            Dim szPart2 As String = String.Empty
            If dp > 0 Then
                szPart2 = Mid(szValue, lPos + 1, dp)
            Else
                szPart2 = "0"
            End If
            Dim szTotal As String = szPart1 + szPart2

            ' If the spliced text does not convert, Math.Round is used instead and the result is
            ' stepped 0.01 back toward the original when rounding went past it: 2.678 at dp 2
            ' rounds to 2.68 and becomes 2.67.
            Try
                dblResult = szTotal
            Catch ex As Exception
                dblResult = Math.Round(dblValue, dp)
                If dblResult < 0 Then
                    If dblResult < dblValue Then dblResult += 0.01
                Else
                    If dblResult > dblValue Then dblResult -= 0.01
                End If
            End Try
        Else
            dblResult = Val(Format(dblValue, "#0.00000000"))
        End If
        Return dblResult
    End Function


    ''' <summary>
    ''' Gives every line a layout column and position, filling each column top to bottom and moving
    ''' right by DocWidth + BoarderGap for each new column. TicketFitMode decides when a whole
    ''' document jumps to a new column; a document that still does not fit is split line by line,
    ''' with tear images on both sides of the split. The page segments are rebuilt at the end for
    ''' the resulting column count.
    ''' </summary>
    Public Sub CalcDocumentPos(ByVal gxOff As Graphics)
        Dim dY As Single = 0
        Dim dX As Integer = 0
        Dim iDocSpace As Single
        Dim iDocRemaining As Single

        ' iDocSpace is the usable column height: client height minus the arrow strip.
        iDocSpace = Me.ClientRectangle.Height - Me.ScrollButtonSize : iDocRemaining = iDocSpace

        Dim iY As Integer = 0

        Me.m_iMaxCols = 0

        dY = iY

        Dim bFirstDoc As Boolean = True
        Dim bDocFits As Boolean = False

        For Each objDoc As cDocument In m_arrDocuments
            bDocFits = False
            ' In eOneOrderPerCol every document after the first opens a new column.
            If TicketFitMode = eTicketFitMode.eOneOrderPerCol Then
                If Not bFirstDoc Then
                    dX += (Me.DocWidth + Me.BoarderGap)
                    dY = iY
                    iDocRemaining = iDocSpace
                    m_iMaxCols += 1
                End If
            End If
            objDoc.Col = m_iMaxCols
            If objDoc.Lines.Count > 0 Then
                ' Documents stacked in one column are separated by BoarderGap; a document at the
                ' top of a column gets none.
                If dY > 0 Then
                    dY += Me.BoarderGap
                    iDocRemaining -= Me.BoarderGap
                End If
                Dim res As cDocument.cDocumentHeightResult = objDoc.DocumentHeight(gxOff, Me.DocWidth, Me.Font, Me.ItemPadding)
                ' A header taller than the space left moves the document to a new column, so its
                ' header starts at the top of that column.
                If res.m_iHeaderHeight > iDocRemaining Then
                    dX += (Me.DocWidth + Me.BoarderGap)
                    dY = iY
                    iDocRemaining = iDocSpace
                    m_iMaxCols += 1
                End If

                ' Only eIfDocDoesNotFitNextCol moves a whole document that does not fit, and never
                ' the first document; in eNone it starts where it is and is split below. In that
                ' mode a document that fits sets bDocFits, which turns off splitting. Example: 200
                ' pixels left and a total of 190 plus gap 2 gives 192, so it fits.
                If res.m_iTotalHeight + BoarderGap > iDocRemaining Then
                    If Not bFirstDoc Then
                        Select Case TicketFitMode
                            Case eTicketFitMode.eIfDocDoesNotFitNextCol
                                dX += (Me.DocWidth + Me.BoarderGap)
                                dY = iY
                                iDocRemaining = iDocSpace
                                m_iMaxCols += 1
                        End Select
                    End If
                Else
                    If TicketFitMode = eTicketFitMode.eIfDocDoesNotFitNextCol Then bDocFits = True
                End If

                Dim objPrevObjDocLine As cDocument.cDocLine = Nothing
                Dim bFirst As Boolean = True
                Dim bLast As Boolean = False

                Dim objLine As cDocument.cDocLine
                For i = 0 To objDoc.Lines.Count - 1
                    Dim iBuffer As Integer
                    ' Every line except the document's last must fit with 40 pixels to spare; the
                    ' last line needs only its own height.
                    If i = objDoc.Lines.Count - 1 Then
                        bLast = True
                        iBuffer = 0
                    Else
                        iBuffer = 40
                    End If
                    objLine = objDoc.Lines(i)
                    ' Tears are cleared on every layout, so only the current splits show them.
                    objLine.ShowTear = cDocument.cDocLine.eTearType.eNone
                    If Not bDocFits Then
                        ' Example with client height 400 and 20-pixel buttons, so iDocSpace is
                        ' 380: a 30-pixel line at Y 300 fits (300 + 30 + 40 = 370), but the next
                        ' at Y 330 does not (400 > 380). It opens a new column at Y 40, the
                        ' previous line gets a tear-down image and this line a tear-up image.
                        If (dY + (objLine.Height + iBuffer)) > iDocSpace Then
                            If Not objPrevObjDocLine Is Nothing Then
                                objPrevObjDocLine.ShowTear = cDocument.cDocLine.eTearType.eTearDown
                            End If
                            objLine.ShowTear = cDocument.cDocLine.eTearType.eTearUP
                            dX += (Me.DocWidth + Me.BoarderGap)
                            ' The continued line starts iBuffer pixels down, leaving room above it
                            ' where Draw places the tear-up image.
                            dY = iY + iBuffer
                            iDocRemaining = iDocSpace
                            m_iMaxCols += 1
                        End If
                    End If
                    ' The line records the layout X, its top, the document width and the current
                    ' column; bFirst and bLast come only from the document's ends, not from
                    ' splits.
                    objLine.SetCords(dX, dY, Me.DocWidth, Me.BoarderGap, Me.m_iMaxCols, bFirst, bLast)
                    objPrevObjDocLine = objLine
                    dY += objLine.Height
                    iDocRemaining -= (objLine.Height)
                    bFirst = False
                Next
            End If
            bFirstDoc = False
        Next
        ' The page segments depend on the final column count, so they are rebuilt last.
        CalcScrollBlock()
    End Sub

    Property Rows() As Integer
        Get
            ' Never reads below 1.
            If m_iRows < 1 Then Return 1
            Return m_iRows
        End Get
        Set(ByVal value As Integer)
            m_iRows = value
        End Set
    End Property

    Enum eTicketFitMode
        eNone
        eIfDocDoesNotFitNextCol
        eOneOrderPerCol
    End Enum

    Property TicketFitMode() As eTicketFitMode
        Get
            Return Me.m_eTicketFitMode
        End Get
        Set(ByVal value As eTicketFitMode)
            m_eTicketFitMode = value
        End Set
    End Property

    Property UnselectAfterSeconds As Integer
        Get
            Return m_iUnselectAfterSeconds
        End Get
        Set(value As Integer)
            If m_iUnselectAfterSeconds <> value Then
                m_iUnselectAfterSeconds = value
                ' Also passed to m_objSelectedItem, which applies the timeout.
                m_objSelectedItem.UnselectAfterSeconds = value
            End If
        End Set
    End Property

    Property ScrollButtonSize() As Integer
        Get
            ' A size of 0 or less reads as the full client width.
            If m_iScrollButtonSize <= 0 Then Return Me.ClientRectangle.Width
            Return m_iScrollButtonSize
        End Get
        Set(ByVal value As Integer)
            If m_iScrollButtonSize <> value Then
                m_iScrollButtonSize = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The live document list, returned directly; changing it from outside does not flag a new
    ''' layout.
    ''' </summary>
    ReadOnly Property Items() As ArrayList
        Get
            Return Me.m_arrDocuments
        End Get
    End Property

    ''' <summary>
    ''' Positions both arrows as squares in the bottom corners, then rebuilds the page segments,
    ''' which repeats the same positioning.
    ''' </summary>
    Private Sub SizeBlocks()
        For Each objItem As DictionaryEntry In m_arrComponents
            If TypeOf objItem.Value Is cScrollBlock Then
                Dim block As cScrollBlock = objItem.Value
                Select Case block.ObjectType
                    Case cScrollBlock.eNumType.eScrollLeft
                        block.Top = Me.ClientRectangle.Height - Me.ScrollButtonSize
                        block.Left = 0
                    Case cScrollBlock.eNumType.eScrollRight
                        block.Top = Me.ClientRectangle.Height - Me.ScrollButtonSize
                        block.Left = Me.ClientRectangle.Width - Me.ScrollButtonSize
                End Select
                block.Width = Me.ScrollButtonSize
                block.Height = Me.ScrollButtonSize
            End If
        Next
        Me.CalcScrollBlock()
    End Sub

    ''' <summary>
    ''' Places the arrows, works out how many columns fit, and creates one page segment per possible
    ''' start column across the strip between the arrows; the arrows show only when there is more
    ''' than one page.
    ''' </summary>
    Private Sub CalcScrollBlock()
        Dim block As cScrollBlock
        Dim iW As Integer
        Dim dX As Integer
        Dim bVisible As Boolean = False

        ' Segments are rebuilt from scratch, and their selection is recomputed from m_iStartCol.
        If Not m_arrScrollBlocks Is Nothing Then
            m_arrScrollBlocks = Nothing
        End If

        Dim iYStart As Integer = 0

        For Each objItem As DictionaryEntry In m_arrComponents
            If TypeOf objItem.Value Is cScrollBlock Then
                block = objItem.Value
                Select Case block.ObjectType
                    Case cScrollBlock.eNumType.eScrollLeft
                        block.Top = Me.ClientRectangle.Height - Me.ScrollButtonSize
                        block.Left = 0
                        block.Width = Me.ScrollButtonSize
                        block.Height = Me.ScrollButtonSize
                        block.Visible = bVisible

                    Case cScrollBlock.eNumType.eScrollRight
                        block.Top = Me.ClientRectangle.Height - Me.ScrollButtonSize
                        block.Left = Me.ClientRectangle.Width - Me.ScrollButtonSize
                        block.Width = Me.ScrollButtonSize
                        block.Height = Me.ScrollButtonSize
                        block.Visible = bVisible
                End Select
            End If
        Next
        ' Segments share the width between the two arrows and start right after the left one.
        iW = Me.ClientRectangle.Width - Me.ScrollButtonSize - Me.ScrollButtonSize
        Dim iIndex As Integer = 0
        dX = Me.ScrollButtonSize + iYStart
        Me.m_iItemsInView = 0

        Dim iWidth As Integer = Me.ClientRectangle.Width
        Dim iWidthCalc As Integer = 0
        Dim iColumns As Integer = Me.m_iMaxCols + 1

        ' Counts whole columns that fit: client width 640 with DocWidth 200 and gap 2 fits at 202,
        ' 404 and 606 but not 808, so 3 columns are in view. With DocWidth 0 nothing counts, and
        ' every column gets its own segment.
        If Me.DocWidth > 0 Then
            Do
                iWidthCalc += (Me.DocWidth + Me.BoarderGap)
                If iWidthCalc > iWidth Then Exit Do

                Me.m_iItemsInView += 1
            Loop
        End If

        ' Continuing the example, 6 columns with 3 in view give 3 extra start positions plus one
        ' for start 0: 4 segments of (640 - 40) / 4 = 150 pixels at x 20, 170, 320 and 470, with
        ' values 0 to 3.
        Dim iScrollPages As Integer = iColumns - Me.m_iItemsInView

        If iScrollPages > 0 Then
            iScrollPages += 1
            bVisible = True
            Dim iPw As Integer = CInt(iW / iScrollPages)
            If iPw > 0 Then
                Dim iStart As Integer = 0
                Dim bFound As Boolean = False
                For i As Integer = 1 To iScrollPages
                    If m_arrScrollBlocks Is Nothing Then
                        iIndex = 0
                    Else
                        iIndex = m_arrScrollBlocks.Length
                    End If

                    ReDim Preserve m_arrScrollBlocks(iIndex)
                    m_arrScrollBlocks(iIndex) = New cBlockResult
                    m_arrScrollBlocks(iIndex).m_objRect.X = dX
                    m_arrScrollBlocks(iIndex).m_objRect.Y = Me.ClientRectangle.Height - Me.ScrollButtonSize
                    m_arrScrollBlocks(iIndex).m_objRect.Height = Me.ScrollButtonSize
                    m_arrScrollBlocks(iIndex).m_objRect.Width = iPw
                    m_arrScrollBlocks(iIndex).m_iPageNo = iIndex + 1
                    m_arrScrollBlocks(iIndex).m_iScrollValStart = iStart
                    m_arrScrollBlocks(iIndex).m_iScrollValEnd = iStart

                    If Me.m_iStartCol >= m_arrScrollBlocks(iIndex).m_iScrollValStart And Me.m_iStartCol <= m_arrScrollBlocks(iIndex).m_iScrollValEnd Then
                        If Not m_arrScrollBlocks(iIndex).m_bSelected Then
                            m_arrScrollBlocks(iIndex).m_bSelected = True
                        End If
                        bFound = True
                    End If

                    ' If m_iStartCol lies beyond the last segment, for example 5 after documents
                    ' were removed and only 4 segments remain, the last segment is selected and
                    ' the start column snaps to its value, here 3.
                    If i = iScrollPages Then
                        If Not bFound Then
                            m_arrScrollBlocks(iIndex).m_bSelected = True
                            Me.m_iStartCol = m_arrScrollBlocks(iIndex).m_iScrollValStart
                        End If
                    End If
                    dX += m_arrScrollBlocks(iIndex).m_objRect.Width
                    iStart = m_arrScrollBlocks(iIndex).m_iScrollValEnd + 1
                Next
            End If
        Else
            ' Everything fits, so the view returns to the first column and the arrows stay hidden.
            m_iStartCol = 0
        End If

        For Each objItem As DictionaryEntry In m_arrComponents
            If TypeOf objItem.Value Is cScrollBlock Then
                block = objItem.Value
                block.Visible = bVisible
            End If
        Next

    End Sub

    ''' <summary>
    ''' Creates the left and right arrow buttons keyed by type, loading their images through
    ''' cImageCache.LoadResource. A failed load is ignored, so a button can exist without an image.
    ''' Sets the button size to 20 and starts the one-second timer.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Dim block As New cScrollBlock(cScrollBlock.eNumType.eScrollLeft)

        Try
            block.ButtonImage = cImageCache.LoadResource(My.Resources.Left)
        Catch ex As Exception

        End Try

        m_arrComponents.Add(block.ObjectType, block)

        block = New cScrollBlock(cScrollBlock.eNumType.eScrollRight)
        Try
            block.ButtonImage = cImageCache.LoadResource(My.Resources.Right)
        Catch ex As Exception

        End Try
        m_arrComponents.Add(block.ObjectType, block)

        Me.ScrollButtonSize = 20

        InitializeComponent()

        m_objTimer.Interval = 1000

        m_objTimer.Start()
    End Sub

    ''' <summary>
    ''' Once a second: expires the selection if its timeout has passed, repaints so eTimer and
    ''' eCountDownTimer cells show current values, and flips the flash phase.
    ''' </summary>
    Private Sub m_objTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_objTimer.Tick
        m_objSelectedItem.CheckUnselect()
        Me.SafeInvalidate()
        m_bFlashOn = Not m_bFlashOn
    End Sub

    Private Delegate Sub DelegateInvalidate()
    Private Delegate Sub DelegateInvalidateRect(ByVal r As Rectangle, ByVal bUpdate As Boolean)

    ''' <summary>
    ''' Callable from any thread: off the UI thread it re-enters itself through Invoke, which waits
    ''' until the UI thread has run it. An exception from Invoke, such as when the control has no
    ''' handle yet, is ignored and no repaint is requested.
    ''' </summary>
    Public Sub SafeInvalidate()
        If Me.InvokeRequired Then
            Dim d As New DelegateInvalidate(AddressOf SafeInvalidate)
            Try
                Me.Invoke(d)
            Catch ex As Exception

            End Try
        Else
            Me.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Same marshalling for a rectangle; with bUpdate the area is painted at once through Update
    ''' instead of at the next paint message.
    ''' </summary>
    Private Sub SafeInvalidateRect(ByVal r As Rectangle, ByVal bUpdate As Boolean)
        If Me.InvokeRequired Then
            Dim d As New DelegateInvalidateRect(AddressOf SafeInvalidateRect)
            Try
                Me.Invoke(d, New Object() {r, bUpdate})
            Catch ex As Exception

            End Try
        Else
            Me.Invalidate(r)
            If bUpdate Then
                Try
                    Me.Update()
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' A size change invalidates both the layout and the buffer: the next paint lays out again for
    ''' the new height and creates a bitmap of the new size.
    ''' </summary>
    Private Sub KVDocumentView_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        m_bRecalcDocPos = True
        If m_bmpOffscreen IsNot Nothing Then
            m_bmpOffscreen.Dispose()
            m_bmpOffscreen = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Result of the Move methods: the key of the moved document, the key of the document it
    ''' swapped with (left empty for first and last moves), and whether anything moved.
    ''' </summary>
    Public Class cMoveResult

        Public m_szKey1, m_szKey2 As String
        Public m_bOK As Boolean

        ''' <summary>
        ''' Key parsed as a Long, or 0 when the key is empty or not numeric.
        ''' </summary>
        ReadOnly Property LongKey1() As Long
            Get
                Dim lngValue As Long = 0
                Try
                    lngValue = CLng(Me.m_szKey1)
                Catch ex As Exception

                End Try
                Return lngValue
            End Get
        End Property

        ReadOnly Property LongKey2() As Long
            Get
                Dim lngValue As Long = 0
                Try
                    lngValue = CLng(Me.m_szKey2)
                Catch ex As Exception

                End Try
                Return lngValue
            End Get
        End Property
    End Class
End Class
End Namespace
