' Orders ListView rows for sorting by the text of one sub-item column, comparing it as a decimal,
' a date or plain text according to ColumnDataType. Column, ColumnDataType and SOrder should be
' set before a sort calls Compare, and with SortEnabled false every pair compares equal.
Namespace CustomControl
Public Class ListViewItemComparer : Implements IComparer

    Public Enum TheSortOrder
        None = 0
        Ascending = 1
        Descending = 2
    End Enum

    Private m_column As Integer

    Private cDateType As String

    Private m_bSortEnabled As Boolean = True

    Property SortEnabled As Boolean
        Get
            Return m_bSortEnabled
        End Get
        Set(value As Boolean)
            m_bSortEnabled = value
        End Set
    End Property

    Property Column As Integer
        Get
            Return m_column
        End Get
        Set(value As Integer)
            m_column = value
        End Set
    End Property


    ''' <summary>
    ''' Only the exact strings "Numeric" and "DateTime" select parsing; any other value, including
    ''' Nothing, falls through to text comparison.
    ''' </summary>
    Property ColumnDataType As String

        Get
            Return cDateType
        End Get
        Set(value As String)
            cDateType = value
        End Set
    End Property


    ''' <summary>
    ''' Rows sort ascending unless SOrder is changed.
    ''' </summary>
    Private sortorder As TheSortOrder = TheSortOrder.Ascending
    Property SOrder As TheSortOrder
        Get
            Return sortorder
        End Get
        Set(value As TheSortOrder)
            sortorder = value
        End Set
    End Property


    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare

        Dim xItem As ListViewItem
        Dim yItem As ListViewItem
        Dim _result As Integer = 0

        If SortEnabled Then

            xItem = CType(x, ListViewItem)
            yItem = CType(y, ListViewItem)

            If xItem Is Nothing AndAlso yItem Is Nothing Then
                Return 0
            End If
            ' A missing item sorts before any real item in ascending order.
            If xItem Is Nothing Then
                _result = -1
            ElseIf yItem Is Nothing Then
                _result = 1
            Else

            Select Case ColumnDataType

                Case "Numeric"
                    ' Both rows' text in this column must parse as the chosen type, or Parse
                    ' throws during the sort.
                    Dim xNumeric As Decimal = Decimal.Parse(xItem.SubItems(m_column).Text)
                    Dim yNumeric As Decimal = Decimal.Parse(yItem.SubItems(m_column).Text)
                    _result = Decimal.Compare(xNumeric, yNumeric)

                Case "DateTime"
                    Dim xDate As Date = Date.Parse(xItem.SubItems(m_column).Text)
                    Dim yDate As Date = Date.Parse(yItem.SubItems(m_column).Text)
                    _result = Date.Compare(xDate, yDate)
                Case Else
                    Dim xString As String = xItem.SubItems(m_column).Text
                    Dim yString As String = yItem.SubItems(m_column).Text
                    _result = String.Compare(xString, yString)
            End Select
            End If

            ' Any order other than Ascending, None included, negates the result: comparing 5 with
            ' 3 gives 1 ascending and -1 otherwise.
            If (sortorder = TheSortOrder.Ascending) Then
                Return _result
            End If

            Return -_result
        End If
        ' When sorting is disabled, every pair reports equal, so the comparer imposes no order.
        Return 0

    End Function

End Class
End Namespace
