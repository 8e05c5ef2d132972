Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Namespace CustomControl
Partial Public Class RoundedListview
    Inherits System.Windows.Forms.Control

    ''' <summary>
    ''' Declares the shared types of the list control: delegates that let methods such as
    ''' SafeInvalidate and SafeSetVisible re-run themselves on the control's thread through Invoke,
    ''' the event handler signatures, enums for column data types, column kinds and draw states, the
    ''' drag-scroll state and a reusable rectangle. The nested column class keeps per-column
    ''' settings in 0-based arrays that grow on write with ReDim Preserve, and its getters return a
    ''' default for any index past the end instead of failing, so columns can be set in any order.
    ''' </summary>
    Private Delegate Sub DelegateInvalidate()
    Public Delegate Sub DelegateScrollup(ByVal bScrollTheBar As Boolean)
    Public Delegate Sub DelegateScrollDown(ByVal bScrollTheBar As Boolean)
    Public Delegate Sub DelegatePageup()
    Public Delegate Sub DelegatePageDown()
    Private Delegate Sub DelegateSetVisible(bVisible As Boolean)

    ''' <summary>
    ''' Each event declared here except OnSort and SearchCharsChanged carries
    ''' RoundedListviewEventArgs; OnSort gets its own sort arguments and SearchCharsChanged passes
    ''' the search text as a plain string.
    ''' </summary>
    Public Delegate Sub ItemClickedEventHandler(sender As Object, e As RoundedListviewEventArgs)
    Public Delegate Sub OnButtonEventHandler(sender As Object, e As RoundedListviewEventArgs)
    Public Delegate Sub OnCancelPressedEventHandler(sender As Object, e As RoundedListviewEventArgs)
    Public Delegate Sub OnItemDoubleClickedEventHandler(sender As Object, e As RoundedListviewEventArgs)
    Public Delegate Sub OnItemQtyChangedEventHandler(sender As Object, e As RoundedListviewEventArgs)
    Public Delegate Sub OnItemSelChangedEventHandler(sender As Object, e As RoundedListviewEventArgs)
    Public Delegate Sub OnOkPressedEventHandler(sender As Object, e As RoundedListviewEventArgs)
    Public Delegate Sub OnSortEventHandler(sender As Object, e As RoundedListViewSortArgs)
    Public Delegate Sub SearchCharsChangedEventHandler(sender As Object, szSearchText As String)

    ''' <summary>
    ''' eNotSet must stay 0, because slots created by ReDim hold 0 and the DataType getter returns
    ''' eNotSet for columns past the end. Unset and missing columns then read the same.
    ''' </summary>
    Public Enum enumDataType
        eNotSet = 0
        eDouble = 1
        eString = 2
        eDate = 3
    End Enum

    Private Enum DrawState
        DrawNone
        DrawNormal
        DrawHilight
    End Enum

    ''' <summary>
    ''' Drag-scroll state read by OnMouseMove: m_OrigY is the drag start, and 0 means no drag is
    ''' tracked; m_lDiff holds the drag distance as a positive number, with its direction in
    ''' m_bMoveUp; m_bMouseUP lets ScrollToTop clear the origin only after the button is released.
    ''' </summary>
    Private Structure MOUSE_SCROLL
        Public m_OrigY As Long
        Public m_lDiff As Long
        Public m_bMoveUp As Boolean
        Public m_bMouseUP As Boolean
    End Structure
    Public Enum eColType
        eText = 0
        eToggleCol = 1
        eQtyCol = 2
        eButton = 3
    End Enum

    Private Class cRECT
        Public x As Integer
        Public y As Integer
        Public Height As Integer
        Public Width As Integer
        Public ItemIndex As Integer

        ''' <summary>
        ''' Zeroes every field, including ItemIndex, so one instance can be reused for a new
        ''' measurement without allocating another.
        ''' </summary>
        Public Sub Reset()
            x = 0
            y = 0
            Height = 0
            Width = 0
            ItemIndex = 0
        End Sub

    End Class


    Partial Private Class cExtendedListColoum

        ''' <summary>
        ''' Both a column past the end and a grown slot that was never assigned read as
        ''' String.Empty, so callers never get Nothing here.
        ''' </summary>
        Public Property SizeChars(ByVal iColIndex As Integer) As String
            Set(ByVal value As String)
                ' A first write makes a one-slot array, which the next line grows when the index
                ' is higher.
                If arrSizeChars Is Nothing Then ReDim arrSizeChars(0)
                ' ReDim Preserve keeps earlier entries and sizes the array to end at iColIndex:
                ' length 2 and index 4 give length 5, with slots 2 and 3 left Nothing, which the
                ' getter reads as String.Empty.
                If arrSizeChars.Length < iColIndex + 1 Then ReDim Preserve arrSizeChars(iColIndex)
                arrSizeChars(iColIndex) = value
            End Set
            Get
                ' Reads never grow the array, so checking a column does not change the stored
                ' length.
                If arrSizeChars IsNot Nothing Then
                    If arrSizeChars.Length < iColIndex + 1 Then
                        Return String.Empty
                    Else
                        If arrSizeChars(iColIndex) Is Nothing Then
                            Return String.Empty
                        Else
                            Return arrSizeChars(iColIndex)
                        End If
                    End If
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        ''' <summary>
        ''' A column past the end reads as String.Empty. A slot inside the array that was grown but
        ''' never assigned still returns Nothing.
        ''' </summary>
        Public Property HeaderText(ByVal iColIndex As Integer) As String
            Set(ByVal value As String)
                If szHeaderText Is Nothing Then ReDim szHeaderText(0)
                If szHeaderText.Length < iColIndex + 1 Then ReDim Preserve szHeaderText(iColIndex)
                szHeaderText(iColIndex) = value
            End Set
            Get
                If szHeaderText IsNot Nothing Then
                    If szHeaderText.Length < iColIndex + 1 Then
                        Return String.Empty
                    Else
                        Return szHeaderText(iColIndex)
                    End If
                Else
                    Return String.Empty
                End If
            End Get
        End Property
        Public Property DataType(ByVal iColIndex As Integer) As enumDataType
            Set(ByVal value As enumDataType)
                ' Writing column 3 first makes one slot here, then grows the array to four,
                ' leaving columns 0 to 2 at eNotSet until assigned.
                If eDataType Is Nothing Then ReDim eDataType(0)
                If eDataType.Length < iColIndex + 1 Then ReDim Preserve eDataType(iColIndex)
                eDataType(iColIndex) = value
            End Set
            Get
                If eDataType IsNot Nothing Then
                    If eDataType.Length < iColIndex + 1 Then
                        Return RoundedListview.enumDataType.eNotSet
                    Else
                        Return eDataType(iColIndex)
                    End If
                Else
                    Return RoundedListview.enumDataType.eNotSet
                End If
            End Get
        End Property
        ''' <summary>
        ''' StringAlignment.Near is 0, so grown but unassigned slots and columns past the end both
        ''' read as Near.
        ''' </summary>
        Public Property Justify(ByVal iColIndex As Integer) As StringAlignment
            Set(ByVal value As StringAlignment)
                If eJustify Is Nothing Then ReDim eJustify(0)
                ' Setting column 2 to Far on an empty array gives length 3, with columns 0 and 1
                ' still aligned Near.
                If eJustify.Length < iColIndex + 1 Then ReDim Preserve eJustify(iColIndex)
                eJustify(iColIndex) = value
            End Set
            Get
                If eJustify IsNot Nothing Then
                    If eJustify.Length < iColIndex + 1 Then
                        Return StringAlignment.Near
                    Else
                        Return eJustify(iColIndex)
                    End If
                Else
                    Return StringAlignment.Near
                End If
            End Get
        End Property

    End Class
End Class


End Namespace
