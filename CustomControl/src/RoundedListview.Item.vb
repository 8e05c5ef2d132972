' Holds the data model behind RoundedListview items: an event-args wrapper for one item, the item
' class itself, and a holder for column settings. Each RoundedListViewItem keeps a growable array
' of sub-rows. Each sub-row has its own arrays of cell values, min, max and step values and button
' states, plus a colour, a bold flag and a font size. Callers address sub-rows and columns from 1;
' setters grow the arrays on demand, and getters return a default for anything never written. The
' item also implements IComparer. The instance passed as the comparer supplies the sort column,
' data format and order, and Compare reads that column from the first sub-row of each item.
' cExtendedListColoum stores per-column settings indexed from 0 and likewise grows when written.
Namespace CustomControl
Partial Public Class RoundedListview
    Inherits Control


    Partial Public Class RoundedListviewEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' The item the event refers to; the constructor sets it and nothing in this class changes
        ''' it afterwards.
        ''' </summary>
        Private m_objItem As RoundedListViewItem


        Public Sub New(ByVal objItem As RoundedListViewItem)
            m_objItem = objItem

        End Sub

    End Class


    ''' <summary>
    ''' One list entry: three free-form ItemData slots, selection, flash and toggle flags, and a
    ''' table of sub-rows whose cells are reached through the 1-based accessors in the Data Array
    ''' region.
    ''' </summary>
    Public Class RoundedListViewItem
        Implements IComparer

        ''' <summary>
        ''' One sub-row. Its arrays are independent: each one grows only when its own setter writes
        ''' past its end, so szData, iMaxVal, iStepValue, iMinVal and eKeyState can have different
        ''' lengths within the same sub-row.
        ''' </summary>
        Private Structure DATA_STRUCT
            Public szData() As Object
            Public iMaxVal() As Integer
            Public iStepValue() As Integer
            Public iMinVal() As Integer

            Public objColour As Color

            Public lFontSize As Single

            Public bBold As Boolean
            Public eKeyState() As Theme.States
        End Structure

        ''' <summary>
        ''' Element i holds sub-row i + 1. It stays Nothing until the first setter call, and Rows
        ''' reports its length.
        ''' </summary>
        Private m_ArrData() As DATA_STRUCT

        Private m_ItemData As Object
        Private m_ItemData2 As Object
        Private m_ItemData3 As Object

        Private m_bSelected As Boolean
        Private m_bFlashLine As Boolean
        Private m_bToggleOn As Boolean
        Private m_bOriginalToggleState As Boolean
        Private m_bSelectALLItem As Boolean
        Private m_iSortCol As Integer
        ''' <summary>
        ''' Compare reads this on the instance acting as comparer, not on the items being compared,
        ''' to pick how the sort cells are converted.
        ''' </summary>
        Private m_enumDataType As enumDataType
        Private m_eSortOrder As eSortOrder
        Private m_eLastSortOrder() As eSortOrder
        Private m_bDisableItemToggle As Boolean
        Private m_bItemHidden As Boolean
        ''' <summary>
        ''' Compare checks for these two values; any other value makes the typed branches fall
        ''' through and return 0.
        ''' </summary>
        Public Enum eSortOrder
            eSortAssending = 1
            eSortDecending = 2
        End Enum

        Public Property ItemHidden() As Boolean
            Get
                Return m_bItemHidden
            End Get
            Set(ByVal Value As Boolean)
                m_bItemHidden = Value
            End Set
        End Property

        Public Property DisableItemToggle() As Boolean
            Get
                Return m_bDisableItemToggle
            End Get
            Set(ByVal Value As Boolean)
                m_bDisableItemToggle = Value
            End Set
        End Property
        Public Property DataFormat() As enumDataType
            Get
                Return m_enumDataType
            End Get
            Set(ByVal Val As enumDataType)
                m_enumDataType = Val
            End Set
        End Property


        Public Property SortCol() As Integer
            Get
                Return m_iSortCol
            End Get
            Set(ByVal Value As Integer)
                m_iSortCol = Value
            End Set
        End Property
        Public Property ToggleState() As Boolean
            Get
                Return m_bToggleOn
            End Get
            Set(ByVal Value As Boolean)
                m_bToggleOn = Value
            End Set
        End Property

        Public Property OriginalToggleState() As Boolean
            Get
                Return m_bOriginalToggleState
            End Get
            Set(ByVal Value As Boolean)
                m_bOriginalToggleState = Value
            End Set
        End Property

        Public Property ItemData() As Object
            Get
                Return m_ItemData
            End Get
            Set(ByVal Value As Object)
                m_ItemData = Value
            End Set
        End Property

        ''' <summary>
        ''' Relies on implicit late-bound conversion of the stored Object. If that conversion
        ''' throws, the property returns String.Empty instead of propagating the error.
        ''' </summary>
        Public ReadOnly Property StringItemData() As String
            Get
                Dim szTemp As String
                szTemp = String.Empty

                Try
                    szTemp = m_ItemData
                Catch ex As Exception
                    szTemp = String.Empty
                End Try

                Return szTemp
            End Get

        End Property

        ''' <summary>
        ''' Numeric strings such as "42" convert to 42. A value that cannot convert, or that
        ''' overflows Long, yields 0 instead of an exception.
        ''' </summary>
        Public ReadOnly Property LongItemData() As Long
            Get
                Dim ltemp As Long
                ltemp = 0

                Try
                    ltemp = m_ItemData
                Catch ex As Exception
                    ltemp = 0
                End Try

                Return ltemp
            End Get
        End Property

        ''' <summary>
        ''' Same pattern as LongItemData, but the result must fit in Integer; anything outside that
        ''' range or not numeric gives 0.
        ''' </summary>
        Public ReadOnly Property IntItemData() As Integer
            Get
                Dim ltemp As Integer
                ltemp = 0

                Try
                    ltemp = m_ItemData
                Catch ex As Exception
                    ltemp = 0
                End Try

                Return ltemp
            End Get
        End Property

        Public Property ItemData2() As Object
            Get
                Return m_ItemData2
            End Get
            Set(ByVal Value As Object)
                m_ItemData2 = Value
            End Set
        End Property

        Public Property ItemData3() As Object
            Get
                Return m_ItemData3
            End Get
            Set(ByVal Value As Object)
                m_ItemData3 = Value
            End Set
        End Property

        ''' <summary>
        ''' Same conversion as LongItemData, applied to the second data slot.
        ''' </summary>
        Public ReadOnly Property LongItemData2() As Long
            Get
                Dim ltemp As Long
                ltemp = 0

                Try
                    ltemp = m_ItemData2
                Catch ex As Exception
                    ltemp = 0
                End Try

                Return ltemp
            End Get
        End Property

        ''' <summary>
        ''' Val reads only the leading numeric part of the value's text, so "12.5kg" yields 12.5 and
        ''' text with no leading number yields 0. This is more lenient than the Long and Integer
        ''' variants, which return 0 for the whole value if any of it fails to convert.
        ''' </summary>
        Public ReadOnly Property DoubleItemData2() As Double
            Get
                Dim dtemp As Double
                dtemp = 0

                Try
                    dtemp = Val(m_ItemData2)
                Catch ex As Exception
                    dtemp = 0
                End Try

                Return dtemp
            End Get
        End Property

        ''' <summary>
        ''' Integer conversion of the second slot; out-of-range or non-numeric values yield 0.
        ''' </summary>
        Public ReadOnly Property IntItemData2() As Integer
            Get
                Dim ltemp As Integer
                ltemp = 0

                Try
                    ltemp = m_ItemData2
                Catch ex As Exception
                    ltemp = 0
                End Try

                Return ltemp
            End Get
        End Property

        Public Property SelectAllItem() As Boolean
            Get
                Return m_bSelectALLItem
            End Get
            Set(ByVal Value As Boolean)
                m_bSelectALLItem = Value
            End Set
        End Property

#Region "Data Array"

        ''' <summary>
        ''' Number of allocated sub-rows. It is 0 before any setter runs, and it is also the highest
        ''' row number the getters accept.
        ''' </summary>
        Public ReadOnly Property Rows() As Integer
            Get
                If (m_ArrData Is Nothing) Then
                    Return 0
                End If
                Return m_ArrData.Length
            End Get
        End Property

        ''' <summary>
        ''' Example: after Item(3, 2) is set on an empty item, Cols(2) is 3 and Cols(1) is 0,
        ''' because sub-row 1 was allocated but never given cells.
        ''' </summary>
        Public ReadOnly Property Cols(ByVal iRow As Integer) As Integer
            Get
                If (m_ArrData Is Nothing) Then
                    Return 0
                End If
                ' iRow is 1-based.
                If (iRow < 1 OrElse m_ArrData.Length < iRow) Then
                    Return 0
                End If
                If (m_ArrData(iRow - 1).szData Is Nothing) Then
                    Return 0
                End If

                Return m_ArrData(iRow - 1).szData.Length

            End Get
        End Property

        ''' <summary>
        ''' Column comes first, then row, both 1-based. The result is the cell converted with CStr,
        ''' with String.Empty for anything missing.
        ''' </summary>
        Public ReadOnly Property StringItem(ByVal lCol As Integer, ByVal lItemRow As Integer) As String

            Get
                Dim szReturn As String
                szReturn = String.Empty

                If (m_ArrData Is Nothing) Then
                    Return String.Empty
                End If

                If (m_ArrData.Length < lItemRow) Then
                    Return String.Empty
                End If

                ' A column past the end of an existing cell array counts as missing rather than
                ' raising an index error.
                If (m_ArrData(lItemRow - 1).szData IsNot Nothing AndAlso m_ArrData(lItemRow - 1).szData.Length < lCol) Then
                    Return String.Empty
                End If

                If (Not m_ArrData(lItemRow - 1).szData Is Nothing) Then
                    szReturn = CStr(m_ArrData(lItemRow - 1).szData(lCol - 1))
                End If

                ' A cell that was allocated by growing the array but never written holds Nothing;
                ' CStr leaves it Nothing, so it is normalised here.
                If (szReturn Is Nothing) Then
                    szReturn = String.Empty
                End If
                Return szReturn

            End Get
        End Property

        ''' <summary>
        ''' Reads return 0 for a missing sub-row, array or column. A write grows the storage first.
        ''' Example: MaxVal(4, 2) = 10 on an empty item allocates two sub-rows and a four-entry
        ''' iMaxVal in sub-row 2, then stores 10 in its last slot, leaving the other slots 0.
        ''' </summary>
        Public Property MaxVal(ByVal iCol As Integer, ByVal lItemRow As Integer) As Integer

            Get
                If (m_ArrData Is Nothing) Then
                    Return 0
                End If
                If (m_ArrData.Length < lItemRow) Then
                    Return 0
                End If

                If (Not m_ArrData(lItemRow - 1).iMaxVal Is Nothing) Then
                    If (m_ArrData(lItemRow - 1).iMaxVal.Length < iCol) Then
                        Return 0
                    End If

                    Return m_ArrData(lItemRow - 1).iMaxVal(iCol - 1)
                Else
                    Return 0
                End If

            End Get

            Set(ByVal Value As Integer)

                If (m_ArrData Is Nothing) Then
                    ReDim m_ArrData(lItemRow - 1)
                End If

                If (m_ArrData.Length < lItemRow) Then
                    ReDim Preserve m_ArrData(lItemRow - 1)
                End If

                ' ReDim, without Preserve, runs only when the array is Nothing, so nothing is
                ' lost. The next check covers arrays that exist but are too short.
                If (m_ArrData(lItemRow - 1).iMaxVal Is Nothing) Then
                    ReDim m_ArrData(lItemRow - 1).iMaxVal(iCol - 1)
                End If

                If (m_ArrData(lItemRow - 1).iMaxVal.Length < iCol) Then
                    ReDim Preserve m_ArrData(lItemRow - 1).iMaxVal(iCol - 1)
                End If

                m_ArrData(lItemRow - 1).iMaxVal(iCol - 1) = Value

            End Set

        End Property
        ''' <summary>
        ''' The default here is 1, not 0, and the getter never returns less than 1.
        ''' </summary>
        Public Property StepValue(ByVal iCol As Integer, ByVal lItemRow As Integer) As Integer
            Get
                If (m_ArrData Is Nothing) Then
                    Return 1
                End If
                If (m_ArrData.Length < lItemRow) Then
                    Return 1
                End If

                If (Not m_ArrData(lItemRow - 1).iStepValue Is Nothing) Then
                    If (m_ArrData(lItemRow - 1).iStepValue.Length < iCol) Then
                        Return 1
                    End If

                    Dim iValue As Integer

                    iValue = m_ArrData(lItemRow - 1).iStepValue(iCol - 1)

                    ' Growing the array leaves unwritten slots at 0, and a caller may also store 0
                    ' or a negative number. Both read back as 1, the same value a missing entry
                    ' gives.
                    If (iValue < 1) Then
                        iValue = 1
                    End If

                    Return iValue
                Else
                    Return 1
                End If

            End Get

            Set(ByVal Value As Integer)

                ' Growth follows the same steps as the MaxVal setter; the stored value is kept as
                ' given, and only the getter clamps it.
                If (m_ArrData Is Nothing) Then
                    ReDim m_ArrData(lItemRow - 1)
                End If

                If (m_ArrData.Length < lItemRow) Then
                    ReDim Preserve m_ArrData(lItemRow - 1)
                End If

                If (m_ArrData(lItemRow - 1).iStepValue Is Nothing) Then
                    ReDim m_ArrData(lItemRow - 1).iStepValue(iCol - 1)
                End If

                If (m_ArrData(lItemRow - 1).iStepValue.Length < iCol) Then
                    ReDim Preserve m_ArrData(lItemRow - 1).iStepValue(iCol - 1)
                End If

                m_ArrData(lItemRow - 1).iStepValue(iCol - 1) = Value

            End Set

        End Property
        ''' <summary>
        ''' Mirrors MaxVal: reads default to 0, and a write grows the sub-row's own iMinVal array.
        ''' </summary>
        Public Property MinVal(ByVal iCol As Integer, ByVal lItemRow As Integer) As Integer

            Get
                If (m_ArrData Is Nothing) Then
                    Return 0
                End If
                If (m_ArrData.Length < lItemRow) Then
                    Return 0
                End If

                If (Not m_ArrData(lItemRow - 1).iMinVal Is Nothing) Then
                    If (m_ArrData(lItemRow - 1).iMinVal.Length < iCol) Then
                        Return 0
                    End If

                    Return m_ArrData(lItemRow - 1).iMinVal(iCol - 1)
                Else
                    Return 0
                End If

            End Get

            Set(ByVal Value As Integer)

                If (m_ArrData Is Nothing) Then
                    ReDim m_ArrData(lItemRow - 1)
                End If

                If (m_ArrData.Length < lItemRow) Then
                    ReDim Preserve m_ArrData(lItemRow - 1)
                End If

                If (m_ArrData(lItemRow - 1).iMinVal Is Nothing) Then
                    ReDim m_ArrData(lItemRow - 1).iMinVal(iCol - 1)
                End If

                If (m_ArrData(lItemRow - 1).iMinVal.Length < iCol) Then
                    ReDim Preserve m_ArrData(lItemRow - 1).iMinVal(iCol - 1)
                End If

                m_ArrData(lItemRow - 1).iMinVal(iCol - 1) = Value

            End Set

        End Property

        'lItemRow is a 1 based Value
        Public Property ButtonState(ByVal iCol As Integer, ByVal lItemRow As Integer) As Theme.States
            Get
                ' Unlike the other cell getters, this one guards against row 0 or a negative row
                ' before indexing row - 1.
                If (lItemRow <= 0) Then
                    Return Theme.States.Normal
                End If

                If (m_ArrData Is Nothing) Then
                    Return Theme.States.Normal
                End If
                If (m_ArrData.Length < lItemRow) Then
                    Return Theme.States.Normal
                End If

                If (Not m_ArrData(lItemRow - 1).eKeyState Is Nothing) Then
                    If (m_ArrData(lItemRow - 1).eKeyState.Length < iCol) Then
                        Return Theme.States.Normal
                    End If

                    Return m_ArrData(lItemRow - 1).eKeyState(iCol - 1)
                Else
                    Return Theme.States.Normal
                End If

            End Get

            Set(ByVal Value As Theme.States)
                'lItemRow is a 1 based Value
                If (lItemRow <= 0) Then
                    ' Rows below 1 are ignored, so such a write stores nothing.
                    Exit Property
                End If

                If (m_ArrData Is Nothing) Then
                    ReDim m_ArrData(lItemRow - 1)
                End If

                If (m_ArrData.Length < lItemRow) Then
                    ReDim Preserve m_ArrData(lItemRow - 1)
                End If

                If (m_ArrData(lItemRow - 1).eKeyState Is Nothing) Then
                    ReDim m_ArrData(lItemRow - 1).eKeyState(iCol - 1)
                End If

                If (m_ArrData(lItemRow - 1).eKeyState.Length < iCol) Then
                    ReDim Preserve m_ArrData(lItemRow - 1).eKeyState(iCol - 1)
                End If

                ' The eKeyState array grows independently of szData, so a button state can exist
                ' for a column that has no cell value.
                m_ArrData(lItemRow - 1).eKeyState(iCol - 1) = Value

            End Set

        End Property

        ''' <summary>objItem(iRow) is the column count of that row (see Cols).</summary>
        Default Public ReadOnly Property Item(ByVal iRow As Integer) As Integer
            Get
                Return Cols(iRow)
            End Get
        End Property

        ''' <summary>
        ''' Column first, then row. A cell that is absent returns String.Empty (not Nothing); a cell
        ''' that was allocated but never written returns Nothing.
        ''' </summary>
        Default Public Property Item(ByVal lCol As Integer, ByVal lItemRow As Integer) As Object
            Get
                If (m_ArrData Is Nothing) Then
                    Return String.Empty
                End If

                If (m_ArrData.Length < lItemRow) Then
                    Return String.Empty
                End If

                If (m_ArrData(lItemRow - 1).szData Is Nothing) Then
                    Return String.Empty
                End If

                If (m_ArrData(lItemRow - 1).szData.Length < lCol) Then
                    Return String.Empty
                End If

                Return m_ArrData(lItemRow - 1).szData(lCol - 1)

            End Get
            Set(ByVal value As Object)

                ' Writing a cell is how sub-rows usually come into existence. RowColour, RowBold
                ' and RowFontSize write only to sub-rows that already exist.
                If (m_ArrData Is Nothing) Then
                    ReDim m_ArrData(lItemRow - 1)
                End If

                If (m_ArrData.Length < lItemRow) Then
                    ReDim Preserve m_ArrData(lItemRow - 1)
                End If

                If (m_ArrData(lItemRow - 1).szData Is Nothing) Then
                    ReDim m_ArrData(lItemRow - 1).szData(lCol - 1)
                End If

                If (m_ArrData(lItemRow - 1).szData.Length < lCol) Then
                    ReDim Preserve m_ArrData(lItemRow - 1).szData(lCol - 1)
                End If
                ' The cell keeps the Object as given. Its runtime type decides which comparison
                ' branch Compare takes when DataFormat is not one of the explicit cases.
                m_ArrData(lItemRow - 1).szData(lCol - 1) = value

            End Set
        End Property

#End Region

        Public Property Selected() As Boolean
            Get
                Return m_bSelected
            End Get
            Set(ByVal Value As Boolean)
                m_bSelected = Value
            End Set
        End Property
        Public Property FlashLine() As Boolean
            Get
                Return m_bFlashLine
            End Get
            Set(ByVal Value As Boolean)
                m_bFlashLine = Value
            End Set
        End Property

        ''' <summary>
        ''' Reading a missing sub-row returns the default Color structure. Reading an existing
        ''' sub-row whose colour was never set returns White.
        ''' </summary>
        Public Property RowColour(ByVal lItemRow As Integer) As Color
            Get

                If (m_ArrData Is Nothing) Then
                    Return Nothing
                End If
                If (m_ArrData.Length < lItemRow) Then
                    Return Nothing
                End If

                'Basic row colour checks over now scroll down trough the selected list items
                'Grab the appropriate row colour (if present)

                If m_ArrData(lItemRow - 1).objColour = Color.Empty Then
                    ' Color.Empty is what an allocated but uncoloured sub-row holds, so White acts
                    ' as the default background.
                    Return Color.White
                End If

                Return m_ArrData(lItemRow - 1).objColour


            End Get

            Set(ByVal value As Color)

                ' A write to a sub-row that does not exist yet is dropped without error. Create
                ' the sub-row first, for example through the Item setter.
                If (m_ArrData IsNot Nothing AndAlso m_ArrData.Length >= lItemRow) Then
                    m_ArrData(lItemRow - 1).objColour = value
                End If

            End Set
        End Property

        ''' <summary>
        ''' Reads default to False. The setter indexes directly, so the sub-row must already exist.
        ''' </summary>
        Public Property RowBold(ByVal lItemRow As Integer) As Boolean
            Get

                If (m_ArrData Is Nothing) Then
                    Return False
                End If
                If (m_ArrData.Length < lItemRow) Then
                    Return False
                End If

                Return m_ArrData(lItemRow - 1).bBold

            End Get

            Set(ByVal value As Boolean)
                m_ArrData(lItemRow - 1).bBold = value
            End Set
        End Property

        ''' <summary>
        ''' A result of 0 means no size was set, whether the sub-row is missing or its size was
        ''' never written. The setter expects the sub-row to exist.
        ''' </summary>
        Public Property RowFontSize(ByVal lItemRow As Integer) As Single
            Get

                If (m_ArrData Is Nothing) Then
                    Return Nothing
                End If

                If (lItemRow < 1) Then
                    Return 0.0!
                End If

                If (m_ArrData.Length < lItemRow) Then
                    Return 0.0!
                End If


                Return m_ArrData(lItemRow - 1).lFontSize

            End Get

            Set(ByVal value As Single)
                m_ArrData(lItemRow - 1).lFontSize = value
            End Set

        End Property

        Public Property SortOrder() As eSortOrder
            Get
                Return m_eSortOrder
            End Get

            Set(ByVal value As eSortOrder)
                m_eSortOrder = value
            End Set

        End Property

        ''' <summary>
        ''' Only column SortCol (1-based) of each item's first sub-row takes part, and settings come
        ''' from this instance rather than from x or y. Every branch keeps the same direction:
        ''' eSortAssending compares y with x, and eSortDecending compares x with y. Example for
        ''' doubles: x = 5, y = 3 in eSortAssending gives 3.CompareTo(5) = -1, so x sorts before y.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

            'Allow for a no sort option
            If (m_iSortCol < 0) Then
                ' A negative SortCol makes every pair compare equal, so a sort leaves the relative
                ' order arbitrary rather than reordering by any column.
                Return 0
            End If


            If Not ((TypeOf x Is RoundedListViewItem) And
               (TypeOf y Is RoundedListViewItem)) Then

                Throw New ArgumentException("Objects to compare must be of type 'System.IO.FileInfo'")

            Else

                Dim objX As RoundedListViewItem
                Dim objY As RoundedListViewItem

                objX = x
                objY = y

                ' Both items must have a first sub-row with cells. Example: SortCol 5, x with 3
                ' cells and y with 4: the column drops to 3 after the first check and stays 3, so
                ' both items compare their third cell.
                Dim iSortCol As Integer = m_iSortCol
                'Foull checking
                If (objX.m_ArrData(0).szData.Length < iSortCol) Then
                    'as this is a live value make sure that if the column does not exist then sort by the last column
                    iSortCol = objX.m_ArrData(0).szData.Length
                End If
                If (objY.m_ArrData(0).szData.Length < iSortCol) Then
                    iSortCol = objY.m_ArrData(0).szData.Length
                End If


                Dim objSortDataX As Object
                Dim objSortDataY As Object

                objSortDataX = objX.m_ArrData(0).szData(iSortCol - 1)
                objSortDataY = objY.m_ArrData(0).szData(iSortCol - 1)

                Dim bCompared As Boolean
                bCompared = False

                ' The format comes from the comparer instance, so the list must set DataFormat,
                ' SortCol and SortOrder on whichever item it passes to the sort.
                Select Case Me.DataFormat

                    Case enumDataType.eDouble

                        Dim dblX As Double
                        Dim dblY As Double
                        dblX = 0
                        dblY = 0
                        ' Cells that cannot convert count as 0, so text sorts together with real
                        ' zeros instead of stopping the sort.
                        Try
                            dblX = CDbl(objSortDataX)
                        Catch ex As Exception
                            dblX = 0
                        End Try
                        Try
                            dblY = CDbl(objSortDataY)
                        Catch ex As Exception
                            dblY = 0
                        End Try

                        bCompared = True

                        Select Case m_eSortOrder
                            Case eSortOrder.eSortAssending
                                Return dblY.CompareTo(dblX)
                            Case eSortOrder.eSortDecending
                                Return dblX.CompareTo(dblY)
                        End Select

                    Case enumDataType.eDate

                        ' There is no Try here: a cell that CDate cannot parse lets the exception
                        ' leave Compare and abort the sort.
                        Dim dtX As Date = CDate(objSortDataX)
                        Dim dtY As Date = CDate(objSortDataY)

                        bCompared = True
                        Select Case m_eSortOrder
                            Case eSortOrder.eSortAssending
                                Return dtY.CompareTo(dtX)
                            Case eSortOrder.eSortDecending
                                Return dtX.CompareTo(dtY)
                        End Select

                    Case enumDataType.eString

                        ' String.Compare here is culture-sensitive and case-aware; Nothing values
                        ' compare as less than any string.
                        Dim szX As String = CStr(objSortDataX)
                        Dim szY As String = CStr(objSortDataY)

                        bCompared = True

                        Select Case m_eSortOrder
                            Case eSortOrder.eSortAssending
                                Return String.Compare(szY, szX)
                            Case eSortOrder.eSortDecending
                                Return String.Compare(szX, szY)
                        End Select

                    ' Without an explicit format, the runtime type of x's cell alone picks the
                    ' branch, and y's cell is converted to match.
                    Case Else 'Existing Code

                        'First check is to see if objs are strings
                        If (TypeOf objSortDataX Is String) Then

                            Dim szX As String = CStr(objSortDataX)
                            Dim szY As String = CStr(objSortDataY)

                            bCompared = True

                            Select Case m_eSortOrder
                                Case eSortOrder.eSortAssending
                                    Return String.Compare(szY, szX)
                                Case eSortOrder.eSortDecending
                                    Return String.Compare(szX, szY)
                            End Select
                        End If

                        ' Values that fail the Decimal conversion become 0, as in the double
                        ' branch.
                        If (TypeOf objSortDataX Is [Decimal]) Then

                            Dim decX As Decimal = New Decimal(0)
                            Dim decY As Decimal = New Decimal(0)

                            Try
                                decX = CDec(objSortDataX)
                            Catch ex As Exception
                                decX = 0
                            End Try
                            Try
                                decY = CDec(objSortDataY)
                            Catch ex As Exception
                                decY = 0
                            End Try

                            bCompared = True

                            Select Case m_eSortOrder
                                Case eSortOrder.eSortAssending
                                    Return decY.CompareTo(decX)
                                Case eSortOrder.eSortDecending
                                    Return decX.CompareTo(decY)
                            End Select
                        End If

                        If (TypeOf objSortDataX Is Date) Then

                            Dim oDiff As TimeSpan = New TimeSpan(0)
                            ' Compares whole days elapsed up to now, so two dates on the same day
                            ' compare equal whatever their times. Example: x ten days ago and y
                            ' two days ago give 10 and 2; eSortAssending returns 2.CompareTo(10) =
                            ' -1, so the older x sorts first.
                            oDiff = Date.Now - CDate(objSortDataX)
                            Dim iDaysDiffX As Long
                            iDaysDiffX = oDiff.Days

                            Dim iDaysDiffY As Long
                            Try
                                oDiff = Date.Now - CDate(objSortDataY)
                            Catch ex As Exception
                                ' Only y is protected: an unparsable y is treated as 1 January
                                ' 1900, which makes it the oldest possible value.
                                oDiff = Date.Now - New DateTime(1900, 1, 1)
                            End Try
                            iDaysDiffY = oDiff.Days

                            bCompared = True

                            Select Case m_eSortOrder
                                Case eSortOrder.eSortAssending
                                    Return iDaysDiffY.CompareTo(iDaysDiffX)
                                Case eSortOrder.eSortDecending
                                    Return iDaysDiffX.CompareTo(iDaysDiffY)
                            End Select

                        End If

                        ' Reached when the x cell is none of String, Decimal or Date, for example
                        ' Integer or Double. Both cells are converted to Long, and failures count
                        ' as 0.
                        If (Not bCompared) Then

                            Dim lX As Long = 0
                            Dim lY As Long = 0

                            Try
                                lX = CLng(objSortDataX)
                            Catch ex As Exception
                                lX = 0
                            End Try
                            Try
                                lY = CLng(objSortDataY)
                            Catch ex As Exception
                                lY = 0
                            End Try
                            bCompared = True
                            Select Case m_eSortOrder
                                Case eSortOrder.eSortAssending
                                    Return lY.CompareTo(lX)
                                Case eSortOrder.eSortDecending
                                    Return lX.CompareTo(lY)
                                ' The integer fallback is the only branch that still returns a
                                ' result, in x-to-y order, when the sort order is unset.
                                Case Else
                                    Return lX.CompareTo(lY)
                            End Select
                        End If

                End Select


                ' Reached when a typed branch ran but m_eSortOrder matched neither enum value; the
                ' pair then counts as equal.
                Return 0

            End If

        End Function

    End Class


    Partial Private Class cExtendedListColoum
        ''' <summary>
        ''' Per-column settings in parallel arrays indexed from 0, unlike the item accessors, which
        ''' start at 1. Each array grows on its own when its setter writes past its end.
        ''' </summary>
        Public arrSize() As Integer
        Public arrSizeChars() As String
        Public eJustify() As StringAlignment
        Public eColType() As eColType
        Public szHeaderText() As String
        Public eDataType() As enumDataType

        ''' <summary>
        ''' Reads return eText for a column that has no entry. Example: writing ColType(3) to an
        ''' empty array first allocates one slot, then grows it to four; slots 0 to 2 keep the
        ''' enum's zero value.
        ''' </summary>
        Public Property ColType(ByVal iColIndex As Integer) As eColType
            Get
                If (Not Me.eColType Is Nothing) Then
                    If (Me.eColType.Length < iColIndex + 1) Then
                        Return RoundedListview.eColType.eText
                    Else
                        Return Me.eColType(iColIndex)
                    End If
                Else
                    Return RoundedListview.eColType.eText
                End If
            End Get

            Set(ByVal value As eColType)
                If (Me.eColType Is Nothing) Then
                    ReDim Me.eColType(0)
                End If
                If (Me.eColType.Length < iColIndex + 1) Then
                    ReDim Preserve Me.eColType(iColIndex)
                End If
                Me.eColType(iColIndex) = value
            End Set

        End Property

        ''' <summary>
        ''' Reads return 0 for an unset column, so callers cannot tell a zero width from a missing
        ''' one. The setter grows arrSize the same way ColType grows eColType.
        ''' </summary>
        Public Property Size(ByVal iColIndex As Integer) As Integer
            Get
                If (arrSize IsNot Nothing) Then
                    If (arrSize.Length < iColIndex + 1) Then
                        Return 0
                    Else
                        Return arrSize(iColIndex)
                    End If
                Else
                    Return 0
                End If
            End Get
            Set(ByVal value As Integer)
                If arrSize Is Nothing Then ReDim arrSize(0)
                If arrSize.Length < iColIndex + 1 Then ReDim Preserve arrSize(iColIndex)
                arrSize(iColIndex) = value
            End Set
        End Property

    End Class


End Class
End Namespace
