Namespace CustomControl
''' <summary>
''' One entry of ComboBoxEx2: a single row of 1-based column cells, drawn one per column set up
''' with AddCol, plus two free values for the caller. A single-row form of ListBoxEx.ListBoxExItem.
''' </summary>
Public Class ComboBoxExItem
    Private m_arrData() As Object
    Private m_ItemData As Object
    Private m_ItemData2 As Object

    Public Property ItemData As Object
        Get
            Return m_ItemData
        End Get
        Set(ByVal Value As Object)
            m_ItemData = Value
        End Set
    End Property
    Public Property ItemData2 As Object
        Get
            Return m_ItemData2
        End Get
        Set(ByVal Value As Object)
            m_ItemData2 = Value
        End Set
    End Property

    ''' <summary>
    ''' The text of a 1-based column. A column never set reads as an empty string; setting one past
    ''' the end grows the row and keeps the cells already set.
    ''' </summary>
    Default Public Property Item(ByVal iCol As Integer) As Object
        Get
            If m_arrData Is Nothing OrElse m_arrData.Length < iCol Then
                Return ""
            End If
            Return m_arrData(iCol - 1)
        End Get
        Set(ByVal Value As Object)
            If m_arrData Is Nothing Then
                ReDim m_arrData(iCol - 1)
            ElseIf m_arrData.Length < iCol Then
                ReDim Preserve m_arrData(iCol - 1)
            End If
            m_arrData(iCol - 1) = Value
        End Set
    End Property
End Class
End Namespace
