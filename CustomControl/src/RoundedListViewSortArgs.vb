Namespace CustomControl
''' <summary>
''' Carried by RoundedListview.OnSort: the 1-based column the list was sorted on and the order used.
''' </summary>
Public Class RoundedListViewSortArgs
    Inherits EventArgs

    Private m_iSortCol As Integer
    Private m_eSortOrder As RoundedListview.RoundedListViewItem.eSortOrder

    Public Sub New(ByVal iSortCol As Integer, ByVal eSortOrder As RoundedListview.RoundedListViewItem.eSortOrder)
        m_iSortCol = iSortCol
        m_eSortOrder = eSortOrder
    End Sub

    Public ReadOnly Property SortCol As Integer
        Get
            Return m_iSortCol
        End Get
    End Property

    Public ReadOnly Property SortOrder As RoundedListview.RoundedListViewItem.eSortOrder
        Get
            Return m_eSortOrder
        End Get
    End Property
End Class
End Namespace
