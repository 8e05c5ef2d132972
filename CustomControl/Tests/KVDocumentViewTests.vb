Imports CustomControl
Imports Xunit
Imports DocLine = CustomControl.KVDocumentView.cDocument.cDocLine

Namespace Tests
    ''' <summary>
    ''' KVDocumentView tapped through its own mouse input and painted through DrawToBitmap.
    ''' </summary>
    Friend Class TouchDocumentView
        Inherits KVDocumentView

        Public Sub Press(ByVal x As Integer, ByVal y As Integer)
            ' Press and Release call the protected mouse handlers directly, without a window
            ' message. Tap is the two at the same point.
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
        End Sub

        Public Sub Release(ByVal x As Integer, ByVal y As Integer)
            OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
        End Sub

        Public Sub Tap(ByVal x As Integer, ByVal y As Integer)
            Press(x, y)
            Release(x, y)
        End Sub

        Public Function Shot() As Bitmap
            ' The whole control is painted into a new bitmap that the caller must dispose. NewView
            ' and the selection test paint once this way before any tap or pixel read.
            Dim bmp As New Bitmap(Width, Height)
            DrawToBitmap(bmp, New Rectangle(0, 0, Width, Height))
            Return bmp
        End Function

        ''' <summary>Taps the middle of line iLine of the ticket drawn at column iShownCol.</summary>
        Public Sub TapLine(ByVal iShownCol As Integer, ByVal objDoc As cDocument, ByVal iLine As Integer)
            Dim y As Single = 0
            For i As Integer = 0 To iLine - 1
                y += CType(objDoc.Lines(i), DocLine).Height
            Next
            ' x is the middle of the shown column. For example, with DocWidth 100 and BoarderGap
            ' 10, column 1 is tapped at 1 * 110 + 50 = 160.
            Tap(iShownCol * (DocWidth + BoarderGap) + DocWidth \ 2, CInt(y + CType(objDoc.Lines(iLine), DocLine).Height / 2))
        End Sub
    End Class

    Public Class KVDocumentViewTests
        ''' <summary>
        ''' Ticket iNo has its header painted in m_arrColours(iNo - 1), and TicketShownAt maps the
        ''' colour back to the ticket. Ticket numbers therefore run from 1 to 5.
        ''' </summary>
        Private Shared ReadOnly m_arrColours() As Color = {Color.Orange, Color.Green, Color.Purple, Color.Teal, Color.Maroon}

        Private Shared Function NewLine(ByVal eType As DocLine.eLineType, ByVal szKey As String, ByVal szText As String) As DocLine
            Dim objLine As New DocLine(eType) With {.Key = szKey}
            ' Each line gets a single text column, black on a transparent back, so the header's
            ' LineBackColour shows through for TicketShownAt.
            objLine.AddCol(-1, 60, KVDocumentView.cDocument.eColType.eText, szText, Color.Transparent, Color.Black, StringAlignment.Near, "", 0,
                           DateTime.MinValue, DateTime.MinValue, FontStyle.Regular, StringAlignment.Center, 0, 0, Color.Empty)
            Return objLine
        End Function

        ''' <summary>
        ''' Ticket iNo (keyed by its number): a header in the ticket's own colour, then the items.
        ''' </summary>
        Private Shared Function NewTicket(ByVal iNo As Integer, ByVal ParamArray arrItems() As String) As KVDocumentView.cDocument
            ' Key is the ticket number as text, which is what Keys, DeleteDocument and the move
            ' tests compare. ItemData is reported by OnItemSelect, for example "data1".
            Dim objDoc As New KVDocumentView.cDocument() With {.Key = CStr(iNo), .ItemData = "data" & iNo}
            Dim objHeader As DocLine = NewLine(DocLine.eLineType.eHeader, "h" & iNo, CStr(iNo))
            objHeader.LineBackColour = m_arrColours(iNo - 1)
            objDoc.AddLine(objHeader)
            For Each szItem As String In arrItems
                objDoc.AddLine(NewLine(DocLine.eLineType.eItem, szItem, szItem))
            Next
            Return objDoc
        End Function

        ''' <summary>
        ''' A view with one ticket per column, iInView columns wide, holding tickets 1 to iTickets.
        ''' </summary>
        Private Shared Function NewView(ByVal iTickets As Integer, ByVal iInView As Integer) As TouchDocumentView
            Dim objView As New TouchDocumentView() With {.Size = New Size(800, 240), .BeepDisabled = True,
                                                        .TicketFitMode = KVDocumentView.eTicketFitMode.eOneOrderPerCol}
            objView.SetDocWidth(10)
            ' Width is set so that exactly iInView columns fit, plus 10 px. For example, with
            ' DocWidth 200 and BoarderGap 10, two in view give 2 * 210 + 10 = 430.
            objView.Width = iInView * (objView.DocWidth + objView.BoarderGap) + 10
            For i As Integer = 1 To iTickets
                objView.AddDoc(NewTicket(i, "i" & i))
            Next
            objView.Shot().Dispose()
            Return objView
        End Function

        ''' <summary>The number of the ticket whose header is drawn at shown column iShownCol, or 0.</summary>
        Private Shared Function TicketShownAt(ByVal objView As TouchDocumentView, ByVal iShownCol As Integer) As Integer
            Using bmp As Bitmap = objView.Shot()
                ' The sample is taken 5 px left of the column's right edge and 4 px down, inside
                ' the header. FindIndex gives -1 when no colour matches, so an empty column gives
                ' 0.
                Dim c As Color = bmp.GetPixel(iShownCol * (objView.DocWidth + objView.BoarderGap) + objView.DocWidth - 5, 4)
                Return Array.FindIndex(m_arrColours, Function(k) k.ToArgb() = c.ToArgb()) + 1
            End Using
        End Function

        Private Shared Function Keys(ByVal objView As KVDocumentView) As String
            ' Lists the ticket keys in Items order, such as "2,1,3", so that reordering can be
            ' compared as one string.
            Return String.Join(",", objView.Items.Cast(Of KVDocumentView.cDocument)().Select(Function(d) d.Key))
        End Function

        <Fact>
        Public Sub TicketsAreDrawnSideBySideInTheirOrder()
            Using objView As TouchDocumentView = NewView(3, 3)
                Assert.Equal(1, TicketShownAt(objView, 0))
                Assert.Equal(2, TicketShownAt(objView, 1))
                Assert.Equal(3, TicketShownAt(objView, 2))
            End Using
        End Sub

        <Fact>
        Public Sub ArrowsAndPageBlocksPageThroughTheTickets()
            Using objView As TouchDocumentView = NewView(4, 2)
                ' The arrows sit in the bottom strip: the right one at Width - 5, the left one at
                ' x 5.
                Dim y As Integer = objView.Height - 10
                ' One tap on the right arrow moves the start column from 0 to 1, so ticket 2
                ' leads.
                objView.Tap(objView.Width - 5, y)
                Assert.Equal(2, TicketShownAt(objView, 0))
                ' Four tickets with two in view give start columns 0 to 2 and no further.
                objView.Tap(objView.Width - 5, y)
                objView.Tap(objView.Width - 5, y)
                Assert.Equal(3, TicketShownAt(objView, 0))
                Assert.Equal(4, TicketShownAt(objView, 1))
                ' The left arrow steps the start column back from 2 to 1.
                objView.Tap(5, y)
                Assert.Equal(2, TicketShownAt(objView, 0))
                ' The first page block, just right of the left arrow.
                objView.Tap(objView.ScrollButtonSize + 3, y)
                Assert.Equal(1, TicketShownAt(objView, 0))
            End Using
        End Sub

        <Fact>
        Public Sub ArrowsAreHiddenWhileAllTicketsFit()
            Using objView As TouchDocumentView = NewView(2, 3), bmp As Bitmap = objView.Shot()
                Assert.Equal(objView.BackColor.ToArgb(), bmp.GetPixel(5, objView.Height - 10).ToArgb())
                Assert.Equal(objView.BackColor.ToArgb(), bmp.GetPixel(objView.Width - 5, objView.Height - 10).ToArgb())
            End Using
        End Sub

        <Fact>
        Public Sub HoldingTheRightArrowRepeats()
            ' Five tickets with two in view allow start columns 0 to 3, so ticket 4 in column 0
            ' means the hold reached the last column.
            Using objView As TouchDocumentView = NewView(5, 2)
                Dim x As Integer = objView.Width - 5
                Dim y As Integer = objView.Height - 10
                objView.Press(x, y)
                Dim dtEnd As DateTime = DateTime.Now.AddSeconds(5)
                ' The press is held while messages are pumped so that the repeat can fire. The
                ' loop stops at ticket 4 or after five seconds, and the assert then decides.
                Do While TicketShownAt(objView, 0) <> 4 AndAlso DateTime.Now < dtEnd
                    Application.DoEvents()
                    Threading.Thread.Sleep(20)
                Loop
                objView.Release(x, y)
                Assert.Equal(4, TicketShownAt(objView, 0))
            End Using
        End Sub

        <Fact>
        Public Sub TappingLinesSelectsThemWithTheirCondimentsWithinOneTicket()
            ' The view starts empty so that the condiment link on ticket 1 can be set before the
            ' tickets are added.
            Using objView As TouchDocumentView = NewView(0, 3)
                Dim objDoc1 As KVDocumentView.cDocument = NewTicket(1, "a1", "a2", "a1c")
                ' Ticket 1's lines are h1, a1, a2 and a1c. Pointing a1c's MainItemKey at a1 makes
                ' it a condiment of a1.
                CType(objDoc1.Lines(3), DocLine).MainItemKey = "a1"
                Dim objDoc2 As KVDocumentView.cDocument = NewTicket(2, "b1")
                objView.AddDoc(objDoc1)
                objView.AddDoc(objDoc2)
                objView.Shot().Dispose()
                Dim arrRaised As New List(Of String)
                AddHandler objView.OnItemSelect, Sub(s, e) arrRaised.Add(e.DocLine.Key & "/" & CStr(e.ItemData))
                Dim fnSelected As Func(Of String) = Function() String.Join(",", objView.SelectedLines().Cast(Of DocLine)().Select(Function(l) l.Key))

                objView.TapLine(0, objDoc1, 1)
                Assert.Equal("a1,a1c", fnSelected())
                ' OnItemSelect is raised once, with the tapped line's key and the ticket's
                ' ItemData. The condiment a1c is selected with a1 but not reported.
                Assert.Equal(New String() {"a1/data1"}, arrRaised.ToArray())
                Using bmp As Bitmap = objView.Shot()
                    ' Four px below the header is inside line a1, which must be painted in the
                    ' highlight colour.
                    Dim iY As Integer = CInt(CType(objDoc1.Lines(0), DocLine).Height + 4)
                    Assert.Equal(objView.DefaultHilightBackColour.ToArgb(), bmp.GetPixel(objView.DocWidth - 5, iY).ToArgb())
                End Using

                ' A line of another ticket takes the selection over.
                objView.TapLine(1, objDoc2, 1)
                Assert.Equal("b1", fnSelected())
                Assert.Same(objDoc2, objView.SelectedDocument)
                ' The header flips every line of its ticket.
                objView.TapLine(0, objDoc1, 0)
                Assert.Equal("h1,a1,a2,a1c", fnSelected())
                ' A tap on no line clears the selection.
                objView.Tap(5, objView.Height - objView.ScrollButtonSize - 5)
                Assert.Equal("", fnSelected())
                Assert.Null(objView.SelectedDocument)
            End Using
        End Sub

        <Fact>
        Public Sub SelectionClearsItselfAfterUnselectAfterSeconds()
            Using objView As TouchDocumentView = NewView(1, 2)
                ' Cleared after one second of no taps. The loop pumps messages for up to six
                ' seconds so the view's timing can run.
                objView.UnselectAfterSeconds = 1
                objView.TapLine(0, CType(objView.Items(0), KVDocumentView.cDocument), 1)
                Assert.Equal(1, objView.SelectedLines().Count)
                Dim dtEnd As DateTime = DateTime.Now.AddSeconds(6)
                Do While objView.SelectedLines().Count > 0 AndAlso DateTime.Now < dtEnd
                    Application.DoEvents()
                    Threading.Thread.Sleep(20)
                Loop
                Assert.Equal(0, objView.SelectedLines().Count)
            End Using
        End Sub

        <Fact>
        Public Sub TheSelectedTicketMovesFirstLastUpAndDown()
            Using objView As TouchDocumentView = NewView(3, 3)
                ' With nothing selected, MoveSelectedFirst reports failure and leaves the order as
                ' it is.
                Assert.False(objView.MoveSelectedFirst().m_bOK)
                objView.TapLine(1, CType(objView.Items(1), KVDocumentView.cDocument), 1)

                Dim objResult As KVDocumentView.cMoveResult = objView.MoveSelectedFirst()
                Assert.Equal("2,1,3", Keys(objView))
                Assert.True(objResult.m_bOK)
                ' The moved ticket's key comes back as a Long in LongKey1.
                Assert.Equal(2L, objResult.LongKey1)
                Assert.False(objView.MoveSelectedFirst().m_bOK)
                ' A ticket already first fails both MoveSelectedFirst and MoveSelectedUp.
                Assert.False(objView.MoveSelectedUp().m_bOK)
                Assert.Equal(2, TicketShownAt(objView, 0))

                objResult = objView.MoveSelectedDown()
                Assert.Equal("1,2,3", Keys(objView))
                ' Moving ticket 2 down past ticket 1 reports that ticket's key, 1, in LongKey2.
                Assert.Equal(1L, objResult.LongKey2)
                objView.MoveSelectedLast()
                Assert.Equal("1,3,2", Keys(objView))
                ' A ticket already last cannot move down.
                Assert.False(objView.MoveSelectedDown().m_bOK)
                objView.MoveSelectedUp()
                Assert.Equal("1,2,3", Keys(objView))
            End Using
        End Sub

        <Fact>
        Public Sub TicketsAreRemovedByKeyAndByNumber()
            Using objView As TouchDocumentView = NewView(3, 3)
                objView.DeleteDocument("2")
                Assert.Equal("1,3", Keys(objView))
                ' Once ticket 2 is gone, ticket 3 is drawn one column further left.
                Assert.Equal(3, TicketShownAt(objView, 1))
                ' RemoveItem matches the ticket numbered 3, not the third item, since only two
                ' items remain. A number with no ticket gives False.
                Assert.True(objView.RemoveItem(3))
                Assert.False(objView.RemoveItem(9))
                Assert.Equal("1", Keys(objView))
                ' Column 1 is now empty, so no header colour is found there.
                Assert.Equal(0, TicketShownAt(objView, 1))
            End Using
        End Sub
    End Class
End Namespace
