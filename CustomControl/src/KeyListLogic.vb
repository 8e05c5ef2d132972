Namespace CustomControl
''' <summary>
''' Selection, scroll and toggle rules shared by the lists that page with side keys
''' (RoundedListview and TablePlanKey). The indexes are the caller's top row and selected row;
''' iInView is the number of rows the last paint drew. Each Function returns True when it moved
''' something, so the caller knows to repaint.
''' </summary>
Friend NotInheritable Class KeyListLogic

    Private Sub New()
    End Sub

    Public Shared Function ScrollUp(ByRef iTopIndex As Integer, ByRef iSelected As Integer) As Boolean
        ' When the selection is on the top visible row, the view and the selection move up
        ' together. Nothing happens at the first item, and nothing happens after ClearItems,
        ' where the selection is -1.
        If iSelected <= iTopIndex Then
            'change a page
            If iTopIndex > 0 Then
                iTopIndex -= 1
                iSelected -= 1
                Return True
            End If
            Return False
        Else
            iSelected -= 1
            Return True
        End If
    End Function

    Public Shared Function PageUp(ByRef iTopIndex As Integer, ByRef iSelected As Integer, ByVal iInView As Integer) As Boolean
        ' This moves back by one page. If that would reach or pass the first item, both
        ' indexes go to 0. With top 12 and 5 in view, the top becomes 7. With top 5, both
        ' become 0.
        If iTopIndex - iInView > 0 Then
            If iTopIndex > 0 Then
                iTopIndex -= iInView
                iSelected -= iInView
            Else
                iTopIndex = 0
                iSelected = 0
            End If
        Else
            iSelected = 0
            iTopIndex = 0
        End If
        Return True
    End Function

    ''' <summary>
    ''' iPosInView is the selection's 1-based position among the visible slots, or the slot count
    ''' + 1 when it is not visible.
    ''' </summary>
    Public Shared Function ScrollDown(ByRef iTopIndex As Integer, ByRef iSelected As Integer, ByVal iPosInView As Integer, ByVal iInView As Integer, ByVal iCount As Integer) As Boolean
        ' Reaching the last visible row scrolls the view by one while items remain below.
        If iPosInView >= iInView Then
            If iCount > iTopIndex + iInView Then
                iTopIndex += 1
                iSelected += 1
                Return True
            End If
            Return False
        Else
            iSelected += 1
            Return True
        End If
    End Function

    Public Shared Function PageDown(ByRef iTopIndex As Integer, ByRef iSelected As Integer, ByVal iInView As Integer, ByVal iCount As Integer) As Boolean
        If iSelected + iInView >= iInView Then
            ' This advances by a page while items remain beyond the view. Otherwise only the
            ' selection moves, to the last item.
            If iCount > iTopIndex + iInView Then
                iTopIndex += iInView
                iSelected += iInView
            Else
                iSelected = iCount - 1
            End If
        Else
            iSelected += iInView
        End If
        Return True
    End Function

    ''' <summary>
    ''' Flips one item's toggle. The select-all item pushes its new toggle state onto every item;
    ''' unticking any other item also unticks the select-all item.
    ''' </summary>
    Public Shared Sub ToggleItem(ByVal objItem As RoundedListview.RoundedListViewItem, ByVal colItems As IEnumerable)
        objItem.ToggleState = Not objItem.ToggleState
        If objItem.SelectAllItem Then

            For Each objTItem As RoundedListview.RoundedListViewItem In colItems
                objTItem.ToggleState = objItem.ToggleState
            Next
        Else
            If objItem.ToggleState = False Then
                ' turn off select all
                For Each objTItem As RoundedListview.RoundedListViewItem In colItems
                    If objTItem.SelectAllItem Then
                        objTItem.ToggleState = objItem.ToggleState
                    End If
                Next
            End If
        End If
    End Sub

End Class
End Namespace
