' Models one line of a report as a growable array of ReportViewColData cells, together with a
' display type, a printer layout type, a vertical extent Y1 to Y2, a selection flag, an item data
' string and stored size measurements. Cells are reached only through ColData, which first calls
' CheckArray to grow the array up to the requested index. Only the cell at a newly added end index
' is created, so other slots can still hold Nothing. Cols reports the highest index, not the
' number of cells.
Namespace CustomControl
Public Class ReportViewLine
    ''' <summary>
    ''' The constructor gives this array one slot, index 0, holding Nothing. Only CheckArray puts
    ''' cells in, and only at the last index when it grows the array.
    ''' </summary>
    Private m_Colls() As CustomControl.ReportViewColData
    Private m_LineType As enumLineTypes
    Private m_PrinterLineType As enumPrinterLineTypes
    Private m_szItemData As String
    Private m_Y1 As Integer
    Private m_Y2 As Integer
    Private m_bSelected As Boolean

    Private m_lMaxRowHeight As Single = -1.0
    Private m_lMaxRowWidth As Single = -1.0

    Private m_bHasAutoCalcedWidth As Boolean = False
    Private m_bIsJournalData As Boolean = False

    Private m_szOverRideCurrencySymbol As String = String.Empty

    Public Property OverrideCurrencySymbol() As String
        Get
            Return m_szOverRideCurrencySymbol
        End Get
        Set(ByVal value As String)
            m_szOverRideCurrencySymbol = value
        End Set
    End Property

    Public Property HasAutoCalcedWidth() As Boolean
        Get
            Return m_bHasAutoCalcedWidth
        End Get
        Set(ByVal value As Boolean)
            m_bHasAutoCalcedWidth = value
        End Set
    End Property

    Public Property MaxRowHeight() As Single
        Get
            Return m_lMaxRowHeight
        End Get
        Set(ByVal value As Single)
            m_lMaxRowHeight = value
        End Set
    End Property

    Public Property MaxRowWidth() As Single
        Get
            Return m_lMaxRowWidth
        End Get
        Set(ByVal value As Single)
            m_lMaxRowWidth = value
        End Set
    End Property

    Public Property Y1() As Integer
        Get
            Return m_Y1
        End Get
        Set(ByVal Value As Integer)
            m_Y1 = Value
        End Set
    End Property

    Public Property Y2() As Integer
        Get
            Return m_Y2
        End Get
        Set(ByVal Value As Integer)
            m_Y2 = Value
        End Set
    End Property

    Public Property Selected() As Boolean
        Get
            Return m_bSelected
        End Get
        Set(ByVal Value As Boolean)
            m_bSelected = Value
        End Set
    End Property

    Public Property ItemData() As String
        Get
            Return m_szItemData
        End Get
        Set(ByVal Value As String)
            m_szItemData = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the highest valid index (Length minus 1), not a count. After construction it is 0,
    ''' with one slot. After ColData(3) it is 3, with four slots. A Nothing array also gives 0, the
    ''' same answer as a single slot.
    ''' </summary>
    Public ReadOnly Property Cols() As Integer
        Get
            If m_Colls Is Nothing Then
                Return 0
            End If
            Return m_Colls.Length - 1
        End Get
    End Property

    Public Property LineType() As enumLineTypes
        Get
            Return m_LineType
        End Get
        Set(ByVal Value As enumLineTypes)
            m_LineType = Value
        End Set
    End Property

    Public Enum enumLineTypes
        eTEXT
        eLINE
        eBLANKLINE
        eFORCEPAGE
        eIMAGE
    End Enum

    Public Property PrinterLineType() As enumPrinterLineTypes
        Get
            Return m_PrinterLineType
        End Get
        Set(ByVal Value As enumPrinterLineTypes)
            m_PrinterLineType = Value
        End Set
    End Property

    Public Property IsJournalData() As Boolean
        Get
            Return m_bIsJournalData
        End Get
        Set(ByVal Value As Boolean)
            m_bIsJournalData = Value
        End Set
    End Property

    ''' <summary>
    ''' Members up to eStdReportDetail take the implicit values 0 to 12, and numbering becomes
    ''' explicit from 14. No member has 13 or 16, and inserting a member before eCashDecTotalsLine
    ''' would shift only the implicit values.
    ''' </summary>
    Public Enum enumPrinterLineTypes
        eNone
        eReportHeader
        eBlankLine
        eImage
        eFullWidthLine
        eStdFooterLine
        eStdHeaderLine
        eJournalTransNoDate
        eJournalQtyDescValue
        eTAClerkDescJobCode
        eTADetailLine
        eReportOffsetTitleLine
        eStdReportDetail
        eCashDecTotalsLine = 14
        eCashDecHeadingsLine = 15
        eCashDecDetailsLine = 17
        eTextJournalLine = 18

        eOpenTracksDetailLine1 = 19 ' Very messy way of printing data as HIKE sends an item in a single row.
        eOpenTracksDetailLine2 = 20
        eOpenTracksDetailLine3 = 21
        eOpenTracksDetailLine4 = 22

        eClosedTablesHeaderLine = 23
        eClosedTablesDetailLine = 24

        eStdReportDetail4Col = 25
        eAutoCalc = 26

        eReportSubTitleLine = 27

        eReportDescriptionThenValue = 28

        eReportInJournal = 29

        eStdReportDetail_1Qty_2Val = 30

        eStdReportDetailQtyOnRight = 31
        eStdFooterLineQtyOnRight = 32

        eReport2TitleLine = 33

        eFixed16ThenValue = 34

        eServiceEFTDataLine1 = 35
        eServiceEFTDataLine2 = 36
        eServiceEFTDataLine3 = 37

        eReportTitle_TwoValues = 38

    End Enum

    ''' <summary>
    ''' Growing happens before the lookup, so any index past the end returns a freshly made cell. An
    ''' index already in range returns whatever is stored there. For example, ColData(0) on a new
    ''' line returns Nothing, because slot 0 is never filled. After ColData(3), slots 1 and 2 are
    ''' also Nothing. A negative index causes no growth and fails on the array access.
    ''' </summary>
    Public Function ColData(ByVal lCol As Integer) As CustomControl.ReportViewColData
        CheckArray(lCol)
        If Not m_Colls Is Nothing Then
            Return m_Colls(lCol)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' ReDim Preserve keeps existing cells when the array is extended. Only the new last slot gets
    ''' a cell, and any gap between the old end and lCol stays Nothing.
    ''' </summary>
    Private Sub CheckArray(ByVal lCol As Integer)
        If Not m_Colls Is Nothing Then
            If m_Colls.Length - 1 < lCol Then
                ReDim Preserve m_Colls(lCol)
                m_Colls(lCol) = New CustomControl.ReportViewColData
            End If
        Else
            ReDim m_Colls(lCol)
            m_Colls(lCol) = New CustomControl.ReportViewColData
        End If
    End Sub

    ''' <summary>
    ''' Starting with one empty slot means Cols is 0 and the array is never Nothing after
    ''' construction.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ReDim m_Colls(0)
    End Sub

End Class
End Namespace
