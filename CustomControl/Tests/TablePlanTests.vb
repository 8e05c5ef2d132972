Imports CustomControl
Imports Xunit

Namespace Tests
    ''' <summary>
    ''' TablePlan: tables laid out and drawn in the colour of their bills, taps, joined tables, setup
    ''' moves and sizes, levels, the combo and the lists it fills. TablePlanKey: the status legend,
    ''' the table list with its scroll and header keys.
    ''' </summary>
    Public Class TablePlanTests
        Implements IDisposable

        ''' <summary>Opens the protected mouse and drop input of the plan to the tests.</summary>
        Private Class TestPlan
            Inherits TablePlan
            ''' <summary>
            ''' Raises a left-button press with one click at control coordinates through the
            ''' protected OnMouseDown, so the tests need no form, window or real pointer.
            ''' </summary>
            Public Sub Press(x As Integer, y As Integer)
                OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
            End Sub
            ''' <summary>
            ''' A move with the left button held and a click count of 0, which is what a drag looks
            ''' like between Press and Release.
            ''' </summary>
            Public Sub Drag(x As Integer, y As Integer)
                OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, x, y, 0))
            End Sub
            ''' <summary>
            ''' A move with no button down. The edge-sizing theory sends it over the edge before
            ''' pressing, as a real pointer would arrive there first.
            ''' </summary>
            Public Sub Hover(x As Integer, y As Integer)
                OnMouseMove(New MouseEventArgs(MouseButtons.None, 0, x, y, 0))
            End Sub
            Public Sub Release(x As Integer, y As Integer)
                OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
            End Sub
            ''' <summary>
            ''' A tap is a press and a release at the same point with no move between them, so
            ''' setup-mode tests can check that a tap alone never moves or resizes a table.
            ''' </summary>
            Public Sub Tap(x As Integer, y As Integer)
                Press(x, y)
                Release(x, y)
            End Sub
            ''' <summary>
            ''' Raises only the double-click event with a count of 2. No press or release comes
            ''' before it, so selection taps do not run first.
            ''' </summary>
            Public Sub DoubleTap(x As Integer, y As Integer)
                OnMouseDoubleClick(New MouseEventArgs(MouseButtons.Left, 2, x, y, 0))
            End Sub
            Public Sub DropText(szText As String, x As Integer, y As Integer)
                ' DragEventArgs carries screen coordinates, so the control point is turned into a
                ' screen point first. The drop test expects control point (230,70) to reach table
                ' 2.
                Dim objScreen As Point = PointToScreen(New Point(x, y))
                ' Text data with Copy both allowed and chosen, so the handler receives the dropped
                ' string.
                OnDragDrop(New DragEventArgs(New DataObject(DataFormats.Text, szText), 0, objScreen.X, objScreen.Y, DragDropEffects.Copy, DragDropEffects.Copy))
            End Sub
        End Class

        ''' <summary>Opens the protected mouse input of the legend and list to the tests.</summary>
        Private Class TestKey
            Inherits TablePlanKey
            ''' <summary>
            ''' Same left-button press as the plan's helper, for the legend and list control.
            ''' </summary>
            Public Sub Press(x As Integer, y As Integer)
                OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
            End Sub
            Public Sub Release(x As Integer, y As Integer)
                OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
            End Sub
            Public Sub Tap(x As Integer, y As Integer)
                Press(x, y)
                Release(x, y)
            End Sub
            ''' <summary>
            ''' Double click with count 2 and no press or release before it, used on list rows.
            ''' </summary>
            Public Sub DoubleTap(x As Integer, y As Integer)
                OnMouseDoubleClick(New MouseEventArgs(MouseButtons.Left, 2, x, y, 0))
            End Sub
        End Class

        ''' <summary>
        ''' The plan is 400 by 300, equal to the 300 and 400 given to AddHeader for level 1.
        ''' Designed coordinates therefore come out unscaled: the resize test shows that 500 by 375
        ''' turns 40 into 50.
        ''' </summary>
        Private ReadOnly m_objPlan As New TestPlan With {.Size = New Size(400, 300), .BeepDisabled = True}
        ''' <summary>
        ''' Table 1 and table 2 on level 1, built by the constructor. Most tests tap them or inspect
        ''' the fields the plan writes back into them.
        ''' </summary>
        Private ReadOnly m_objFree As TablePlanDetRec
        Private ReadOnly m_objSeated As TablePlanDetRec
        ''' <summary>
        ''' Only the tests that call MakeKey create this, so Dispose checks it for Nothing.
        ''' </summary>
        Private m_objKey As TestKey

        ''' <summary>Level 1, designed at the plan's own size: table 1 is free at (40,40) 80x60, table 2 has a bill at (200,40) 80x60.</summary>
        Public Sub New()
            ' Registers level 1 with no app folder and no picture. The image test later gives
            ' level 1 again with a folder and a file name.
            m_objPlan.AddHeader("", 1, 300, 400, "", "Ground", False)
            ' Makes level 1 the level that is drawn and hit-tested. The scaling test shows that
            ' tables on other levels are neither drawn nor tapped.
            m_objPlan.CurrentLevel = 1
            ' Table 1 covers x 40 to 120 and y 40 to 100. Most tap points below, such as (60,60)
            ' or (50,70), fall inside it.
            m_objFree = AddTable(1, 1, 40, 40)
            ' Table 2 covers x 200 to 280 and y 40 to 100, which holds points such as (220,60) and
            ' (230,70).
            m_objSeated = AddTable(1, 2, 200, 40)
            ' A bill with 3 items, an on-ECR value of 0 and no printed date. By the colour theory,
            ' a table with such a bill is drawn green.
            AddBill(m_objSeated, "bill1", 0, 3, Nothing)
        End Sub

        ''' <summary>
        ''' xUnit builds a new instance for every test and disposes it afterwards, so each test
        ''' starts from the two tables and the single bill.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            m_objPlan.Dispose()
            If m_objKey IsNot Nothing Then m_objKey.Dispose()
        End Sub

        ''' <summary>
        ''' Fills only the first corner and the size of a new record and stores it under level,
        ''' table number and index 0. The same object is returned so tests can read getRect, m_X2,
        ''' Hilight and the other fields the plan later writes back.
        ''' </summary>
        Private Function AddTable(iLevel As Integer, lTableNo As Long, x As Integer, y As Integer, Optional iWidth As Integer = 80, Optional iHeight As Integer = 60) As TablePlanDetRec
            Dim objTable As New TablePlanDetRec With {.m_lTableNo = lTableNo, .m_lLevelNo = iLevel, .m_X1 = x, .m_Y1 = y, .m_lWidth = iWidth, .m_lHeight = iHeight}
            ' The third index is 0 here and in every lookup in these tests.
            m_objPlan.Table(iLevel, lTableNo, 0) = objTable
            Return objTable
        End Function

        ''' <summary>
        ''' Adds a bill through AddInfo by position. Only the file name, subtotal, printed date,
        ''' on-ECR value, table number and item count vary here; every other argument is the same
        ''' for each bill in these tests.
        ''' </summary>
        Private Shared Function AddBill(objTable As TablePlanDetRec, szFile As String, iOnEcr As Integer, lItems As Long, dtPrinted As Date, Optional dSubTotal As Double = 0) As cTablePlanStatusInfo
            Return objTable.AddInfo(True, szFile, dSubTotal, dtPrinted, Now, Now, iOnEcr, 1, 2, objTable.m_lTableNo, 1, lItems, "", "", False, False, 0, 0, "", "", "", "$", "", "")
        End Function

        ''' <summary>
        ''' DrawToBitmap renders the control through its own painting into a bitmap of its full
        ''' size. Pixels can then be read without showing a form. The caller owns the bitmap and
        ''' disposes it.
        ''' </summary>
        Private Shared Function Snapshot(objControl As Control) As Bitmap
            Dim bmp As New Bitmap(objControl.Width, objControl.Height)
            objControl.DrawToBitmap(bmp, New Rectangle(0, 0, bmp.Width, bmp.Height))
            Return bmp
        End Function

        ''' <summary>
        ''' Renders the whole plan on every call, so the pixel reflects every change made since the
        ''' last sample, at the cost of one full draw per pixel.
        ''' </summary>
        Private Function PlanPixel(x As Integer, y As Integer) As Color
            Using bmp As Bitmap = Snapshot(m_objPlan)
                Return bmp.GetPixel(x, y)
            End Using
        End Function

        ''' <summary>"R", "G" or "B" for the channel that clearly leads, "W" for a light grey or white, else "".</summary>
        Private Shared Function Hue(c As Color) As String
            ' The white check comes first, so pale tints such as (230,210,220) count as "W" rather
            ' than "R".
            If c.R > 200 AndAlso c.G > 200 AndAlso c.B > 200 Then Return "W"
            ' A channel leads only when it exceeds both of the others by more than 40. For
            ' example, (200,100,100) gives "R", while (150,120,100) gives "".
            If c.R > c.G + 40 AndAlso c.R > c.B + 40 Then Return "R"
            If c.G > c.R + 40 AndAlso c.G > c.B + 40 Then Return "G"
            If c.B > c.R + 40 AndAlso c.B > c.G + 40 Then Return "B"
            Return ""
        End Function

        ''' <summary>
        ''' Compares the ARGB values because Color.Equals also compares the colour's name and
        ''' known-colour state. A named colour and an unnamed colour with the same ARGB would
        ''' otherwise differ.
        ''' </summary>
        Private Shared Function SameColour(c1 As Color, c2 As Color) As Boolean
            Return c1.ToArgb() = c2.ToArgb()
        End Function

        ' ---------------------------------------------------------------- TablePlan

        <Theory>
        <InlineData(False, 0, 0, 1, "W")>
        <InlineData(True, 0, 3, 1, "G")>
        <InlineData(True, 1, 3, 1, "R")>
        <InlineData(True, 0, 3, 2026, "B")>
        Public Sub ATableIsDrawnInTheColourOfItsBill(bBill As Boolean, iOnEcr As Integer, lItems As Long, iPrintedYear As Integer, szHue As String)
            ' With year 1 the date equals Date.MinValue, the same value as Nothing for a Date, and
            ' the expected colour is green. A later year gives a printed date and blue. An on-ECR
            ' value of 1 gives red, and no bill at all gives white.
            If bBill Then AddBill(m_objFree, "bill2", iOnEcr, lItems, New Date(iPrintedYear, 1, 1))
            ' Left of the caption, half way down the table body.
            Assert.Equal(szHue, Hue(PlanPixel(50, 70)))
        End Sub

        <Fact>
        Public Sub SeatsAreDrawnAroundATable()
            ' Two seats across: their pills sit above the table at x+15 and x+55, 10 pixels high.
            Dim clrBefore As Color = PlanPixel(60, 35)
            ' By the existing pill offsets and the 10-pixel width seen in the zoom test, the pills
            ' span x 55 to 65 and 95 to 105 above table 1. Point (60,35) lies inside the first
            ' pill, and (80,35) lies in the gap between them.
            m_objPlan.setSeats(m_objFree, 2, 1)
            Dim clrAfter As Color = PlanPixel(60, 35)
            ' The pixel is sampled before the call too, so the colour change is shown to come from
            ' the seats and not from the table edge.
            Assert.True(SameColour(m_objPlan.BackColor, clrBefore))
            Assert.False(SameColour(m_objPlan.BackColor, clrAfter))
            Assert.True(SameColour(m_objPlan.BackColor, PlanPixel(80, 35)), "no seat between the two")
        End Sub

        <Fact>
        Public Sub TappingATableSelectsItAndTappingSpaceClearsIt()
            ' Records every event in order, so the clearing tap's event is the second entry.
            Dim arrSelected As New List(Of TablePlanDetRec)
            AddHandler m_objPlan.TableSelected, Sub(s, e) arrSelected.Add(e.Table)
            m_objPlan.Tap(60, 60)
            Assert.Same(m_objFree, arrSelected(0))
            Assert.True(m_objFree.Hilight)
            Assert.Same(m_objFree, m_objPlan.SelectedTable)
            ' Point (160,200) is between the tables in x and below both in y, so it hits empty
            ' floor.
            m_objPlan.Tap(160, 200)
            ' Clearing still raises TableSelected, with a Nothing table, rather than raising
            ' nothing.
            Assert.Null(arrSelected(1))
            Assert.False(m_objFree.Hilight)
            Assert.Null(m_objPlan.SelectedTable)
        End Sub

        <Fact>
        Public Sub TappingATableWithOneBillRaisesBillSelectedWithThatBill()
            Dim arrBills As New List(Of cTablePlanStatusInfo)
            AddHandler m_objPlan.BillSelected, Sub(s, e) arrBills.Add(e.BillInfo)
            ' Point (220,60) lies in table 2, whose only bill is bill1. Single also fails if the
            ' event fires twice.
            m_objPlan.Tap(220, 60)
            Assert.Same(m_objSeated.GetInfo("bill1"), arrBills.Single())
        End Sub

        <Fact>
        Public Sub DoubleTappingATableRaisesTableDoubleClicked()
            Dim objTable As TablePlanDetRec = Nothing
            AddHandler m_objPlan.TableDoubleClicked, Sub(s, e) objTable = e.Table
            ' Point (230,70) lies in table 2. No tap comes first, so the double click alone must
            ' report the table.
            m_objPlan.DoubleTap(230, 70)
            Assert.Same(m_objSeated, objTable)
        End Sub

        <Fact>
        Public Sub TappingAJoinedTableSelectsItsMasterAndLightsTheGroup()
            ' Tables 1 and 3 both carry joined-to 1. Tapping table 3 is expected to report table
            ' 1, whose own number is 1, and to light both tables.
            m_objFree.m_lJoinedToTableNo = 1
            Dim objJoined As TablePlanDetRec = AddTable(1, 3, 40, 160)
            objJoined.m_lJoinedToTableNo = 1
            Dim objTable As TablePlanDetRec = Nothing
            AddHandler m_objPlan.TableSelected, Sub(s, e) objTable = e.Table
            ' Point (60,190) lies in table 3, which covers x 40 to 120 and y 160 to 220.
            m_objPlan.Tap(60, 190)
            Assert.Same(m_objFree, objTable)
            Assert.True(objJoined.Hilight)
            Assert.True(m_objFree.Hilight)
            ' Table 2 is outside the group and must stay unlit.
            Assert.False(m_objSeated.Hilight)
        End Sub

        ''' <summary>Two seats across the seated table, laid out as zoomed seat records by a draw without a Graphics, and the plan zoomed.</summary>
        Private Sub ZoomSeats()
            m_objPlan.setSeats(m_objSeated, 2, 0)
            ' Calls the private DrawTable by name through reflection, with no Graphics, table 2's
            ' own rectangle and 10. Renaming that method or changing its parameters breaks this
            ' helper at run time, not at compile time.
            GetType(TablePlan).GetMethod("DrawTable", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(m_objPlan, New Object() {m_objSeated, Nothing, 200, 40, 80, 60, 10})
            ' Zoomed mode is switched on after the seat records exist, so seat taps can find them.
            m_objPlan.Mode = TablePlan.enumMode.eTableZoomed
        End Sub

        <Fact>
        Public Sub InZoomedModeTappingASeatLightsItsTableOnly()
            ZoomSeats()
            ' The first seat pill sits above the table at x 215 to 225, y 30 to 40.
            m_objPlan.Tap(220, 35)
            ' Per the existing pill position, (220,35) is on a seat above table 2 and outside the
            ' table body, yet table 2 is lit.
            Assert.True(m_objSeated.Hilight)
            Assert.False(m_objFree.Hilight)
        End Sub

        <Fact>
        Public Sub InZoomedModeTappingASeatRaisesNoTableChanged()
            ZoomSeats()
            Dim objChanged As TablePlanDetRec = Nothing
            AddHandler m_objPlan.TableChanged, Sub(s, e) objChanged = e.Table
            m_objPlan.Tap(220, 35)
            ' The seat tap must not raise TableChanged at all, so the captured table stays
            ' Nothing.
            Assert.Null(objChanged)
        End Sub

        <Fact>
        Public Sub InMultiSelectModeTapsToggleTablesAndKeepTheOthers()
            m_objPlan.MultiSelectMode = True
            ' In multi-select mode each tap toggles one table and leaves the others as they were.
            m_objPlan.Tap(60, 60)
            m_objPlan.Tap(220, 60)
            Dim lLowest As Long
            ' Returns the lit tables and writes the lowest lit table number into the ByRef
            ' argument. Tables 1 and 2 give a count of 2 and a lowest number of 1.
            Assert.Equal(2, m_objPlan.GetHilightedTables(lLowest).Count)
            Assert.Equal(1L, lLowest)
            ' A second tap on table 1 turns it off while table 2 stays lit.
            m_objPlan.Tap(60, 60)
            Assert.Same(m_objSeated, m_objPlan.GetHilightedTables(lLowest).Cast(Of TablePlanDetRec)().Single())
        End Sub

        <Fact>
        Public Sub InSetupModeThePlanShowsTheGridUnderItsTables()
            m_objPlan.ProgramMode = True
            m_objPlan.CurrentLevel = 1
            ' Pixel (10,10) is on the grid and black, while (15,10), half a step away, is
            ' background. This matches the 10-pixel snapping used by the move and size tests.
            Assert.Equal(Color.Black.ToArgb(), PlanPixel(10, 10).ToArgb())
            Assert.True(SameColour(m_objPlan.BackColor, PlanPixel(15, 10)))
            ' A point inside table 1 stays white, so the table is drawn over the grid.
            Assert.Equal("W", Hue(PlanPixel(51, 71)))
        End Sub

        <Fact>
        Public Sub InSetupModeDraggingATableMovesItOnTheGridAndRaisesTableChanged()
            Dim objChanged As TablePlanDetRec = Nothing
            AddHandler m_objPlan.TableChanged, Sub(s, e) objChanged = e.Table
            m_objPlan.ProgramMode = True
            ' The press is inside the body, away from every edge, so the drag moves the table
            ' instead of sizing it.
            m_objPlan.Press(60, 70)
            m_objPlan.Drag(83, 88)
            m_objPlan.Release(83, 88)
            Assert.Same(m_objFree, objChanged)
            ' 40 + 23 = 63 and 40 + 18 = 58 both snap to 60 on the 10-pixel grid.
            Assert.Equal(New Rectangle(60, 60, 80, 60), m_objFree.getRect)
            ' The opposite corner follows the snapped rectangle: 60 + 80 = 140 and 60 + 60 = 120.
            Assert.Equal(140, m_objFree.m_X2)
            Assert.Equal(120, m_objFree.m_Y2)
        End Sub

        <Theory>
        <InlineData(120, 143, 100)>
        <InlineData(120, 45, 10)>
        <InlineData(123, 143, 100)>
        Public Sub InSetupModeDraggingTheRightEdgeSizesTheTableToTheGridButNotBelowOneStep(iFromX As Integer, iToX As Integer, iWidth As Integer)
            m_objPlan.ProgramMode = True
            m_objPlan.Hover(iFromX, 70)
            m_objPlan.Press(iFromX, 70)
            m_objPlan.Drag(iToX, 70)
            m_objPlan.Release(iToX, 70)
            Assert.Equal(iWidth, m_objFree.m_lWidth)
            ' The left edge never moves when the right edge is sized.
            Assert.Equal(40 + iWidth, m_objFree.m_X2)
            Assert.Equal(40, m_objFree.m_X1)
        End Sub

        <Theory>
        <InlineData(40, 70, 125, 70, 30, 70, 30, 40, 90, 60)>
        <InlineData(80, 40, 80, 105, 80, 30, 40, 30, 80, 70)>
        Public Sub InSetupModeDraggingTheLeftOrTopEdgePastTheOtherAndBackSizesFromTheOtherEdge(x As Integer, y As Integer, iPastX As Integer, iPastY As Integer, iBackX As Integer, iBackY As Integer, iX As Integer, iY As Integer, iWidth As Integer, iHeight As Integer)
            m_objPlan.ProgramMode = True
            m_objPlan.Press(x, y)
            m_objPlan.Drag(iPastX, iPastY)
            m_objPlan.Drag(iBackX, iBackY)
            m_objPlan.Release(iBackX, iBackY)
            Assert.Equal(New Rectangle(iX, iY, iWidth, iHeight), m_objFree.getRect)
            ' After the crossing, the right and bottom edges are still at 120 and 100, so the size
            ' is measured from the edge that stayed put.
            Assert.Equal(120, m_objFree.m_X2)
            Assert.Equal(100, m_objFree.m_Y2)
        End Sub

        <Fact>
        Public Sub InSetupModeATablePulledBackInsideIsHitWhereItIsDrawn()
            ' As designed, table 3 would run from 350 to 430, past the plan's 400-pixel width.
            Dim objEdge = AddTable(1, 3, 350, 200)
            m_objPlan.ProgramMode = True
            ' Changing the width by one pixel makes the plan lay out its tables again. Table 3 is
            ' expected to be pulled back so it ends at 400: 400 − 80 = 320.
            m_objPlan.Width = 401
            Assert.Equal(New Rectangle(320, 200, 80, 60), objEdge.getRect)
            Assert.Equal(400, objEdge.m_X2)
            Assert.Equal(260, objEdge.m_Y2)
        End Sub

        <Fact>
        Public Sub SetDisabledChangesTheTableOnTheLevelAskedFor()
            ' Table number 1 also exists on level 2, so only the level argument picks which record
            ' is changed.
            Dim objUpstairs = AddTable(2, 1, 40, 40)
            m_objPlan.SetDisabled(2, 1, True, True)
            Assert.True(objUpstairs.m_bTableDisabled)
            Assert.False(m_objFree.m_bTableDisabled)
        End Sub

        <Theory>
        <InlineData(120, 70)>
        <InlineData(80, 100)>
        Public Sub InSetupModePressingAnEdgeAndReleasingWithoutAMoveKeepsTheSize(x As Integer, y As Integer)
            m_objPlan.ProgramMode = True
            m_objPlan.Tap(x, y)
            ' The rectangle and the stored corners must all stay as designed, so a press on a
            ' resize edge alone does nothing.
            Assert.Equal(New Rectangle(40, 40, 80, 60), m_objFree.getRect)
            Assert.Equal(120, m_objFree.m_X2)
            Assert.Equal(100, m_objFree.m_Y2)
        End Sub

        <Theory>
        <InlineData(TablePlan.SizeOperation.eRight_Right, 80, 40, 40, 90, 60)>
        <InlineData(TablePlan.SizeOperation.eLeft_Left, 80, 30, 40, 90, 60)>
        <InlineData(TablePlan.SizeOperation.eTop_Up, 80, 40, 30, 80, 70)>
        <InlineData(TablePlan.SizeOperation.eBottom_Up, 80, 40, 40, 80, 50)>
        <InlineData(TablePlan.SizeOperation.eRight_Left, 10, 40, 40, 10, 60)>
        Public Sub ChangeSizeMovesOneEdgeOneGridStepButNeverBelowOneStep(eOperation As TablePlan.SizeOperation, iWidth As Integer, iX As Integer, iY As Integer, iNewWidth As Integer, iNewHeight As Integer)
            m_objFree.m_lWidth = iWidth
            ' The width and the right corner are set together so that both fields agree before
            ' ChangeSize reads them.
            m_objFree.m_X2 = m_objFree.m_X1 + iWidth
            m_objPlan.ChangeSize(eOperation, m_objFree)
            Assert.Equal(New Rectangle(iX, iY, iNewWidth, iNewHeight), m_objFree.getRect)
            Assert.Equal(iX + iNewWidth, m_objFree.m_X2)
            Assert.Equal(iY + iNewHeight, m_objFree.m_Y2)
        End Sub

        <Theory>
        <InlineData(TablePlan.MoveOperation.eMoveRight, 40, 50, 40)>
        <InlineData(TablePlan.MoveOperation.eMoveUp, 40, 40, 30)>
        <InlineData(TablePlan.MoveOperation.eMoveLeft, 0, 0, 40)>
        Public Sub ChangePositionMovesTheTableOneGridStepWhileItIsInside(eOperation As TablePlan.MoveOperation, iX As Integer, iNewX As Integer, iNewY As Integer)
            m_objFree.m_X1 = iX
            ' Keeps the right corner in step with the new x so that the move starts from a
            ' consistent record.
            m_objFree.m_X2 = iX + 80
            m_objPlan.ChangePosition(eOperation, m_objFree)
            Assert.Equal(New Point(iNewX, iNewY), m_objFree.getRect.Location)
            Assert.Equal(iNewX + 80, m_objFree.m_X2)
        End Sub

        <Fact>
        Public Sub ALevelDesignedForAnotherScreenIsScaledToThePlan()
            ' Level 2 is designed at 150 and 200, half of 300 and 400, so everything doubles.
            ' Position 40 becomes 80, and 80 by 60 becomes 160 by 120.
            m_objPlan.AddHeader("", 2, 150, 200, "", "Terrace", False)
            Dim objTerrace As TablePlanDetRec = AddTable(2, 7, 40, 40)
            m_objPlan.CurrentLevel = 2
            Assert.Equal(New Rectangle(80, 80, 160, 120), objTerrace.getRect)
            ' Only the current level is drawn and tapped: the level 1 tables are gone.
            Assert.Equal("W", Hue(PlanPixel(90, 150)))
            ' Points (50,60) and (230,60) were inside level 1 tables 1 and 2 and are now
            ' background. Point (90,150) lies inside the doubled terrace table.
            Assert.True(SameColour(m_objPlan.BackColor, PlanPixel(50, 60)))
            Assert.True(SameColour(m_objPlan.BackColor, PlanPixel(230, 60)))
            Dim objTable As TablePlanDetRec = Nothing
            AddHandler m_objPlan.TableSelected, Sub(s, e) objTable = e.Table
            ' Point (100,100) lies in the terrace table's scaled rectangle, which runs from x 80
            ' to 240 and y 80 to 200.
            m_objPlan.Tap(100, 100)
            Assert.Same(objTerrace, objTable)
        End Sub

        <Fact>
        Public Sub ResizedAwayAndBackToTheDesignSizeTheTablesReturnToTheirPlaces()
            ' 500/400 and 375/300 are both 1.25, so 40 becomes 50, 80 becomes 100 and 60 becomes
            ' 75.
            m_objPlan.Size = New Size(500, 375)
            Assert.Equal(New Rectangle(50, 50, 100, 75), m_objFree.getRect)
            m_objPlan.Size = New Size(400, 300)
            Assert.Equal(New Rectangle(40, 40, 80, 60), m_objFree.getRect)
        End Sub

        <Fact>
        Public Sub ALevelPictureIsDrawnBehindItsTables()
            ' A new folder name for each run keeps repeated or parallel runs apart. The picture is
            ' saved under Images\TablePlan inside it, next to the folder given to AddHeader.
            Dim szApp As String = IO.Path.Combine(IO.Path.GetTempPath(), "tableplan" & Guid.NewGuid().ToString("N"))
            IO.Directory.CreateDirectory(IO.Path.Combine(szApp, "Images", "TablePlan"))
            Try
                ' The picture is only 40 by 30, yet red is expected at (350,250), far outside it
                ' and clear of every table, so the picture is expected to cover the plan.
                Using bmp As New Bitmap(40, 30)
                    Using g As Graphics = Graphics.FromImage(bmp)
                        g.Clear(Color.Red)
                    End Using
                    bmp.Save(IO.Path.Combine(szApp, "Images", "TablePlan", "floor.png"), Imaging.ImageFormat.Png)
                End Using
                ' Level 1 is given again with the app folder and the picture name, while it is the
                ' current level.
                m_objPlan.AddHeader(szApp, 1, 300, 400, "floor.png", "Ground", False)
                Assert.Equal("R", Hue(PlanPixel(350, 250)))
                ' Table 1 still draws white on top of the picture.
                Assert.Equal("W", Hue(PlanPixel(50, 70)))
            Finally
                ' Runs in Finally, so the headers are cleared and the temporary folder is removed
                ' even when an assertion fails.
                m_objPlan.ClearHeaders()
                IO.Directory.Delete(szApp, True)
            End Try
        End Sub

        <Theory>
        <InlineData(2, 4, 1)>
        <InlineData(4, 1, 2)>
        <InlineData(1, 2, 4)>
        Public Sub NextAndPrevHeaderStepThroughTheLevelsAndWrapAround(iCurrent As Integer, iNext As Integer, iPrev As Integer)
            m_objPlan.AddHeader("", 2, 300, 400, "", "First", False)
            m_objPlan.AddHeader("", 4, 300, 400, "", "Roof", False)
            m_objPlan.CurrentLevel = iCurrent
            ' m_Level is a Long, so the expected level is widened to match the assertion's type.
            Assert.Equal(CLng(iNext), m_objPlan.NextHeader().m_Level)
            Assert.Equal(CLng(iPrev), m_objPlan.PrevHeader().m_Level)
        End Sub

        <Fact>
        Public Sub InitComboListsNoneAndThenEveryTable()
            ' The caption is set so the test can see that the combo's text column comes from
            ' Caption.
            m_objFree.Caption = "Window"
            Using objCombo As New ComboBoxEx2
                m_objPlan.initCombo(objCombo)
                Dim arrItems = objCombo.Items.Cast(Of ComboBoxExItem)().ToList()
                Assert.Equal(3, arrItems.Count)
                ' The first row is a "<<NONE>>" entry with no ItemData. Each table follows, in
                ' table-number order, with its number in column 1, its caption in column 2 and the
                ' record itself as ItemData.
                Assert.Equal("<<NONE>>", arrItems(0)(2))
                Assert.Null(arrItems(0).ItemData)
                Assert.Equal(1L, arrItems(1)(1))
                Assert.Equal("Window", arrItems(1)(2))
                Assert.Same(m_objFree, arrItems(1).ItemData)
                Assert.Same(m_objSeated, arrItems(2).ItemData)
            End Using
        End Sub

        <Fact>
        Public Sub ReturnListGivesARowPerBillOfTheStatusAndFreeTablesForAvailable()
            ' Table 2 gets a second bill with 0 items. Only bill1 is expected among the rows for
            ' eSeatedWithItems.
            AddBill(m_objSeated, "bill2", 0, 0, Nothing)
            Dim arrSeated = m_objPlan.ReturnList(TablePlanDetRec.TableStatus.eSeatedWithItems).Cast(Of RoundedListview.RoundedListViewItem)().ToList()
            Assert.Equal(m_objSeated.GetInfo("bill1"), arrSeated.Single().ItemData)
            ' Column (2,1) of the row holds table 2's number.
            Assert.Equal(2L, CLng(arrSeated.Single()(2, 1)))
            Dim arrFree = m_objPlan.ReturnList(TablePlanDetRec.TableStatus.eAvailable).Cast(Of RoundedListview.RoundedListViewItem)().ToList()
            ' The only free table, table 1, is still listed, through a status info whose table
            ' number is 1 and whose status is eAvailable.
            Dim objInfo As cTablePlanStatusInfo = arrFree.Single().ItemData
            Assert.Equal(1L, objInfo.m_lTableNo)
            Assert.Equal(TablePlanDetRec.TableStatus.eAvailable, objInfo.m_eBillStatus)
        End Sub

        <Theory>
        <InlineData(TablePlan.eShowDataMode.eSubTotal, False, True)>
        <InlineData(TablePlan.eShowDataMode.eNONE, False, False)>
        <InlineData(TablePlan.eShowDataMode.eNONE, True, True)>
        Public Sub ADataBoxUnderTheTableShowsItsSubtotalOrThatItIsNotInUse(eMode As TablePlan.eShowDataMode, bDisabled As Boolean, bBox As Boolean)
            ' A second AddInfo with file bill1 carries a subtotal of 12.5 for the box to show.
            AddBill(m_objSeated, "bill1", 0, 3, Nothing, 12.5)
            m_objPlan.ShowDataMode = eMode
            ' This overload takes the record itself rather than a level and a table number.
            m_objPlan.SetDisabled(m_objSeated, bDisabled, True)
            ' The box is centred just below the table's bottom edge at y 100.
            Assert.Equal(bBox, Hue(PlanPixel(240, 102)) = "B")
        End Sub

        <Fact>
        Public Sub DroppingTextOnATableRaisesOnDropDataForThatTable()
            Dim objTable As TablePlanDetRec = Nothing
            Dim szData As String = Nothing
            AddHandler m_objPlan.OnDropData, Sub(s, e)
                                                 objTable = e.Table
                                                 szData = e.DataString
                                             End Sub
            ' The point is given in control coordinates and lies in table 2. DropText turns it
            ' into a screen point.
            m_objPlan.DropText("PLU 12", 230, 70)
            Assert.Same(m_objSeated, objTable)
            Assert.Equal("PLU 12", szData)
        End Sub

        <Fact>
        Public Sub RemoveTableTakesTheTableOffTheCurrentLevelOnly()
            Dim objOther As TablePlanDetRec = AddTable(2, 1, 40, 40)
            ' Only a table number is passed, and level 1 is current, so table 1 on level 2 must
            ' survive.
            m_objPlan.RemoveTable(1)
            Assert.Null(m_objPlan.Table(1, 1, 0))
            Assert.Same(objOther, m_objPlan.Table(2, 1, 0))
            ' Where table 1 was drawn, the plan now shows background.
            Assert.True(SameColour(m_objPlan.BackColor, PlanPixel(50, 70)))
        End Sub

        <Fact>
        Public Sub MoveTableStatusCarriesTheBillsToTheOtherTable()
            ' Moves the bills of table 2 onto table number 1.
            m_objPlan.MoveTableStatus(1, m_objSeated)
            Assert.Equal(0, m_objSeated.StatusInfo.Count)
            Assert.Equal("bill1", m_objFree.StatusInfo.Cast(Of cTablePlanStatusInfo)().Single().FileName)
            ' Table 1 now holds bill1, with 3 items, not on ECR and not printed, so it draws green
            ' as in the colour theory.
            Assert.Equal("G", Hue(PlanPixel(50, 70)))
        End Sub

        <Fact>
        Public Sub EnableTimerRaisesOnTimerFromTheBackgroundThread()
            Dim iTicks As Integer
            ' Interlocked is used because OnTimer is raised away from the test thread while this
            ' thread polls the counter.
            AddHandler m_objPlan.OnTimer, Sub(s, e) Threading.Interlocked.Increment(iTicks)
            m_objPlan.EnableTimer = True
            Dim objWatch As Stopwatch = Stopwatch.StartNew()
            ' Polls every 50 ms and gives up after 6 seconds, so a timer that never ticks fails
            ' the assertion instead of hanging the run.
            Do While iTicks = 0 AndAlso objWatch.ElapsedMilliseconds < 6000
                Threading.Thread.Sleep(50)
            Loop
            Assert.True(iTicks > 0)
        End Sub

        ' ---------------------------------------------------------------- TablePlanKey

        Private Function MakeKey(Optional bShowInfo As Boolean = False, Optional iWidth As Integer = 600) As TestKey
            ' The key is 200 high with a 30-pixel title band. At a width of 600, the four legend
            ' keys sit in one row at centres 75, 225, 375 and 525, which are 150 apart.
            m_objKey = New TestKey With {.Size = New Size(iWidth, 200), .TitleHeaderHeight = 30, .ShowInfo = bShowInfo, .BeepDisabled = True}
            Return m_objKey
        End Function

        ''' <summary>A list of 12 rows (level, table, name) under three headers, the second row selected.</summary>
        Private Function MakeList() As TestKey
            ' ShowInfo is on so that the list is shown beside the legend. The layout theory shows
            ' the legend keys narrowing to make room for it.
            MakeKey(True)
            m_objKey.ShowHeaders = True
            ' Three columns, 40, 40 and 120 wide, with header texts; the list items fill column n,
            ' row 1.
            m_objKey.AddCol(1, 1, 40, StringAlignment.Near, "Lvl")
            m_objKey.AddCol(2, 1, 40, StringAlignment.Near, "No")
            m_objKey.AddCol(3, 1, 120, StringAlignment.Near, "Name")
            For i As Integer = 1 To 12
                Dim objItem As New RoundedListview.RoundedListViewItem
                objItem(1, 1) = 1
                objItem(2, 1) = i
                ' Because 5 and 12 share no factor, (i * 5) Mod 12 hits every value from 0 to 11
                ' once: i = 1 gives F, i = 2 gives K, i = 12 gives A. The names are unique and
                ' unsorted for the sort test.
                objItem(3, 1) = "Table " & Chr(Asc("A") + ((i * 5) Mod 12))
                ' ItemData holds the row's number from 1 to 12.
                objItem.ItemData = i
                m_objKey.Items.Add(objItem)
            Next
            m_objKey.SelectedIndex = 1
            ' Renders once and throws the bitmap away, so the list has been painted before any
            ' test taps it.
            Snapshot(m_objKey).Dispose()
            Return m_objKey
        End Function

        ''' <summary>The list rows start 3 pixels below the title band and the 30-pixel headers.</summary>
        Private Function RowY(objKey As TestKey, iRow As Integer) As Integer
            Using g As Graphics = objKey.CreateGraphics()
                Using objFont As Font = cFonts.GetFont("", 8, FontStyle.Regular)
                    ' One row is the height of "A" in the 8-point font. With a height of 13, for
                    ' example, row 4 is at 63 + 52 + 6 = 121.
                    Dim iHeight As Integer = CInt(g.MeasureString("A", objFont).Height)
                    Return 63 + iHeight * iRow + iHeight \ 2
                End Using
            End Using
        End Function

        <Fact>
        Public Sub TheLegendShowsTheFourStatusColoursAsSet()
            MakeKey()
            ' Only the in-use colour is changed. The other three keys keep their own colours.
            m_objKey.Status_InUseColour = Color.Yellow
            Using bmp As Bitmap = Snapshot(m_objKey)
                ' The expected order is white, green, blue, then the yellow set above, where R and
                ' G are high and B is more than 60 below R.
                Assert.Equal("W", Hue(bmp.GetPixel(75, 60)))
                Assert.Equal("G", Hue(bmp.GetPixel(225, 60)))
                Assert.Equal("B", Hue(bmp.GetPixel(375, 60)))
                Dim clrInUse As Color = bmp.GetPixel(525, 60)
                Assert.True(clrInUse.R > 200 AndAlso clrInUse.G > 200 AndAlso clrInUse.B < clrInUse.R - 60, clrInUse.ToString())
            End Using
        End Sub

        <Theory>
        <InlineData(600, False, 3, 301, 31)>
        <InlineData(300, False, 3, 1, 116)>
        <InlineData(600, True, 2, 101, 31)>
        Public Sub TheLegendLaysItsKeysOutInARowOrAGridBesideTheList(iWidth As Integer, bShowInfo As Boolean, iKey As Integer, x As Integer, y As Integer)
            MakeKey(bShowInfo, iWidth)
            Dim objKey As CustomJournalKey = Nothing
            AddHandler m_objKey.OnButton, Sub(s, e) objKey = e.ButtonItem
            ' Taps 5 pixels inside the key's top-left corner, so the expected corner is the key's
            ' own position.
            m_objKey.Tap(x + 5, y + 5)
            Assert.Equal(x, objKey.ixPos)
            Assert.Equal(y, objKey.iyPos)
            ' The legend keys are user keys in order, so key n has type eUserKey1 + n − 1.
            Assert.Equal(CType(CustomJournalKey.enumButtonType.eUserKey1 + iKey - 1, CustomJournalKey.enumButtonType), objKey.eKeyType)
        End Sub

        <Theory>
        <InlineData(375, True)>
        <InlineData(525, False)>
        Public Sub ALegendKeyRaisesOnButtonOnlyWhenReleasedOnIt(iReleaseX As Integer, bRaised As Boolean)
            MakeKey()
            Dim objKey As CustomJournalKey = Nothing
            AddHandler m_objKey.OnButton, Sub(s, e) objKey = e.ButtonItem
            ' Presses the third key, whose centre is at 375.
            m_objKey.Press(375, 100)
            ' Releasing on the same key raises OnButton. Releasing on the fourth key at 525 raises
            ' nothing.
            m_objKey.Release(iReleaseX, 100)
            Assert.Equal(bRaised, objKey IsNot Nothing)
            If bRaised Then Assert.Equal("Bill Printed", objKey.szKeyText)
        End Sub

        <Fact>
        Public Sub ALegendKeyTooCloseToTheHeaderTextColourGetsAContrastingText()
            MakeKey()
            ' A dark grey of (64,64,64). The test expects a key text colour whose red differs from
            ' 64 by more than 100.
            m_objKey.Status_InUseColour = Color.FromArgb(64, 64, 64)
            Dim objKey As CustomJournalKey = Nothing
            AddHandler m_objKey.OnButton, Sub(s, e) objKey = e.ButtonItem
            m_objKey.Tap(525, 100)
            Assert.Equal("In Use", objKey.szKeyText)
            Assert.True(Math.Abs(objKey.objTextColour.R - 64) > 100, objKey.objTextColour.ToString())
        End Sub

        <Fact>
        Public Sub TappingARowOfTheListSelectsItAndRaisesItemClicked()
            MakeList()
            Dim arrClicked As New List(Of RoundedListview.RoundedListViewItem)
            AddHandler m_objKey.ItemClicked, Sub(s, e) arrClicked.Add(e.ListViewItem)
            ' A tap on the legend at the height of a row picks no row.
            m_objKey.Tap(150, RowY(m_objKey, 4))
            Assert.Empty(arrClicked)
            ' x 300 lies in the list, so the tap selects the fifth row, index 4, and raises
            ' ItemClicked with it.
            m_objKey.Tap(300, RowY(m_objKey, 4))
            Assert.Same(m_objKey.Items(4), arrClicked.Single())
            Assert.Same(m_objKey.Items(4), m_objKey.SelectedItem())
        End Sub

        <Fact>
        Public Sub DoubleTappingARowRaisesOnItemDoubleClicked()
            MakeList()
            Dim objItem As RoundedListview.RoundedListViewItem = Nothing
            AddHandler m_objKey.OnItemDoubleClicked, Sub(s, e) objItem = e.ListViewItem
            ' A double tap on row index 3 reports that row.
            m_objKey.DoubleTap(300, RowY(m_objKey, 3))
            Assert.Same(m_objKey.Items(3), objItem)
        End Sub

        <Fact>
        Public Sub AHeldScrollKeyMovesTheSelectionAndRepeatsUntilReleased()
            MakeList()
            ' The down key fills the lower half of the list's height at the right edge.
            m_objKey.Press(560, 180)
            ' The press moves the selection from 1 to 2 at once, before any repeat.
            Assert.Equal(2, m_objKey.SelectedIndex)
            Dim objWatch As Stopwatch = Stopwatch.StartNew()
            ' DoEvents lets queued messages run between short sleeps. The loop waits at most 3
            ' seconds for the held key to repeat up to index 4.
            Do While m_objKey.SelectedIndex < 4 AndAlso objWatch.ElapsedMilliseconds < 3000
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Loop
            m_objKey.Release(560, 180)
            Dim iAfterRelease As Integer = m_objKey.SelectedIndex
            Assert.True(iAfterRelease >= 4)
            objWatch.Restart()
            ' Waits 700 ms after the release. The index must not change in that time, so repeating
            ' has stopped.
            Do While objWatch.ElapsedMilliseconds < 700
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Loop
            Assert.Equal(iAfterRelease, m_objKey.SelectedIndex)
            ' A point in the upper half of the right edge is the up key, so one tap moves the
            ' selection back one row.
            m_objKey.Tap(560, 80)
            Assert.Equal(iAfterRelease - 1, m_objKey.SelectedIndex)
        End Sub

        <Fact>
        Public Sub TappingAColumnHeaderSortsTheListAndTheNextTapTurnsTheOrder()
            MakeList()
            ' The headers sit under the title band from a third of the width: Lvl, No, then Name.
            Dim objKeys As Hashtable = GetType(TablePlanKey).GetField("m_CollKeys", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(m_objKey)
            Dim objName As CustomJournalKey = objKeys("9")
            Assert.Equal("Name", objName.szKeyText)
            ' Re-reads the current names each time it is called, so the list can be compared after
            ' every tap.
            Dim arrNames = Function() m_objKey.Items.Cast(Of RoundedListview.RoundedListViewItem)().Select(Function(o) CStr(o(3, 1))).ToList()
            Dim arrSorted = arrNames().OrderBy(Function(s) s, StringComparer.Ordinal).ToList()
            m_objKey.Tap(objName.ixPos + objName.iWidth \ 2, objName.iyPos + objName.iHeight \ 2)
            Dim arrFirst = arrNames()
            ' The test does not fix which direction the first tap sorts. If the first name is not
            ' the ascending first, descending order is expected instead.
            If arrFirst(0) <> arrSorted(0) Then arrSorted.Reverse()
            Assert.Equal(arrSorted, arrFirst)
            ' A second tap on the same header must give exactly the reverse order.
            m_objKey.Tap(objName.ixPos + objName.iWidth \ 2, objName.iyPos + objName.iHeight \ 2)
            arrSorted.Reverse()
            Assert.Equal(arrSorted, arrNames())
        End Sub

        <Fact>
        Public Sub InMultiToggleModeTheSelectAllRowTogglesEveryRow()
            MakeList()
            m_objKey.MultiToggleMode = True
            Dim objAll As RoundedListview.RoundedListViewItem = m_objKey.Items(0)
            ' Row 0 is flagged as the select-all row.
            objAll.SelectAllItem = True
            m_objKey.Tap(300, RowY(m_objKey, 0))
            ' Tapping the select-all row ticks all 12 rows, yet 11 rows are returned, so the
            ' select-all row itself is not counted.
            Assert.Equal(11, m_objKey.GetSelectedToggledItems().Count)
            Assert.True(m_objKey.Items.Cast(Of RoundedListview.RoundedListViewItem)().All(Function(o) o.ToggleState))
            ' Unticking one row unticks the select-all row, and only the ticked rows are returned.
            m_objKey.Tap(300, RowY(m_objKey, 2))
            Assert.False(objAll.ToggleState)
            Assert.Equal(10, m_objKey.GetSelectedToggledItems().Count)
        End Sub

        <Fact>
        Public Sub AToggleColumnSetBeforeTheOthersLeavesTheWholeListDrawn()
            MakeList()
            ' Makes column 1, the first column, a toggle column showing "Y" or "N".
            m_objKey.SetToggleCol(1, "Y", "N")
            m_objKey.SelectedIndex = 5
            Using bmp As Bitmap = Snapshot(m_objKey)
                ' The highlight of the sixth row is white across the list, the other rows black.
                Assert.Equal("W", Hue(bmp.GetPixel(450, RowY(m_objKey, 5))))
                Assert.Equal(Color.Black.ToArgb(), bmp.GetPixel(450, RowY(m_objKey, 3)).ToArgb())
            End Using
        End Sub

        <Fact>
        Public Sub AToggleColumnSetRightOfAnEarlierOneIsAddedToIt()
            MakeList()
            m_objKey.SetToggleCol(1, "Y", "N")
            ' Column 3 is made a toggle column after column 1. The highlighted sixth row must
            ' still draw white across the list.
            m_objKey.SetToggleCol(3, "Y", "N")
            m_objKey.SelectedIndex = 5
            Using bmp As Bitmap = Snapshot(m_objKey)
                Assert.Equal("W", Hue(bmp.GetPixel(450, RowY(m_objKey, 5))))
            End Using
        End Sub
    End Class
End Namespace
