' Draws a grid of on/off LED cells on a control and lets the user toggle cells by clicking. Cells
' are MatrixElement objects held in a Collection keyed "col,row", counting from 1. InitMatrix
' rebuilds them whenever Rows or Cols changes, and SizeMatrix lays out their rectangles from the
' control size, including on Resize. OnPaint draws grid lines and fills the selected cells, while
' LoadFromCharString and GetCharString turn the selection into a "0"/"1" string, or back, in
' column-major order.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Runtime
Imports System.Windows.Forms.Design
Namespace CustomControl
Partial Public Class cLEDDesign

    ''' <summary>
    ''' Holds one cell's pixel rectangle and on/off state; the constructor arguments are not stored,
    ''' so a cell's position comes only from SizeMatrix.
    ''' </summary>
    Private Class MatrixElement
        Private m_objRect As Rectangle = New Rectangle
        Private m_bSelected As Boolean
        Public Property Rect As Rectangle
            Get
                Return m_objRect
            End Get
            Set(value As Rectangle)
                m_objRect = value
            End Set
        End Property
        Public Property Selected As Boolean
            Get
                Return m_bSelected
            End Get
            Set(value As Boolean)
                m_bSelected = value
            End Set
        End Property
        ''' <summary>
        ''' XPos, YPos, Width and Height write into the fields of the Rectangle structure held in
        ''' m_objRect, so the changes stay with the element.
        ''' </summary>
        Public Property XPos As Integer
            Get
                Return m_objRect.X
            End Get
            Set(value As Integer)
                m_objRect.X = value
            End Set
        End Property
        Public Property YPos As Integer
            Get
                Return m_objRect.Y
            End Get
            Set(value As Integer)
                m_objRect.Y = value
            End Set
        End Property
        Public Property Width As Integer
            Get
                Return m_objRect.Width
            End Get
            Set(value As Integer)
                m_objRect.Width = value
            End Set
        End Property
        Public Property Height As Integer
            Get
                Return m_objRect.Height
            End Get
            Set(value As Integer)
                m_objRect.Height = value
            End Set
        End Property
        Public Sub New(ByVal lCol As Integer, ByVal lRow As Integer)

        End Sub
    End Class

    Private m_lRows As Integer
    Private m_lCols As Integer
    ''' <summary>
    ''' Keys are built as col &amp; "," &amp; row, e.g. "2,3" for column 2, row 3, and every lookup
    ''' in this class builds its keys the same way.
    ''' </summary>
    Private m_CollMatrix As New Collection
    Public Property Rows As Integer
        Get
            Return m_lRows
        End Get
        Set(value As Integer)
            ' A new count rebuilds all cells, so every current selection is lost; setting the same
            ' value does nothing.
            If Not (m_lRows = value) Then
                m_lRows = value
                InitMatrix()
                Me.Invalidate()
            End If
        End Set
    End Property
    Public Property Cols As Integer
        Get
            Return m_lCols
        End Get
        Set(value As Integer)
            If Not (m_lCols = value) Then
                m_lCols = value
                InitMatrix()
                Me.Invalidate()
            End If
        End Set
    End Property
    Private Sub SizeMatrix()
        ' Clamping both counts to at least one keeps the divisions below from dividing by zero; it
        ' changes the counts without rebuilding the collection.
        If m_lCols < 1 Then
            m_lCols = 1
        End If
        If m_lRows < 1 Then
            m_lRows = 1
        End If

        Dim lCol As Integer, lRow As Integer, szKey As String
        Dim lXPos As Integer, lYPos As Integer
        ' The division is done in floating point and CInt rounds to even: a width of 100 gives 33
        ' for 3 columns and 12 for 8 columns (12.5), so the cells may not exactly fill the
        ' control.
        Dim lWidth As Integer = CInt(Me.Width / m_lCols)
        Dim lHeight As Integer = CInt(Me.Height / m_lRows)

        For lCol = 1 To m_lCols
            ' X keeps growing across columns while Y restarts for each column; with 33x20 cells,
            ' column 2 row 3 lands at (33, 40).
            lYPos = 0
            For lRow = 1 To m_lRows
                szKey = lCol.ToString & "," & lRow.ToString
                If (m_CollMatrix.Contains(szKey)) Then
                    With CType(m_CollMatrix.Item(szKey), MatrixElement)
                        .XPos = lXPos
                        .YPos = lYPos
                        .Width = lWidth
                        .Height = lHeight
                    End With
                End If
                lYPos = lYPos + lHeight
            Next
            lXPos = lXPos + lWidth
        Next
    End Sub
    Private Sub InitMatrix()

        ' Old elements are thrown away, so InitMatrix always starts with every cell unselected.
        m_CollMatrix.Clear()

        Dim lCol As Integer, lRow As Integer, szKey As String
        For lCol = 1 To m_lCols
            For lRow = 1 To m_lRows
                szKey = lCol.ToString & "," & lRow.ToString
                m_CollMatrix.Add(New MatrixElement(lCol, lRow), szKey)
            Next
        Next

        ' SizeMatrix has to run after the adds, because new elements have empty rectangles until
        ' they are laid out.
        SizeMatrix()

    End Sub

    Protected Overloads Overrides Sub OnPaint(ByVal e As PaintEventArgs)

        MyBase.OnPaint(e)

        Dim lCol As Integer, lRow As Integer, lXPos As Integer, lYPos As Integer
        Dim lWidth As Integer = CInt(Me.Width / m_lCols)
        Dim lHeight As Integer = CInt(Me.Height / m_lRows)
        Dim cPen As Pen = New Pen(Drawing.Color.LightGray)
        Dim CBrush As SolidBrush = New SolidBrush(Drawing.Color.LightGreen)

        ' Vertical lines start one cell width in, so none is drawn at the left edge; horizontal
        ' lines start at Y 0.
        lXPos = lWidth
        For lCol = 1 To m_lCols
            e.Graphics.DrawLine(cPen, lXPos, 0, lXPos, Me.Height)
            lXPos = lXPos + lWidth
        Next

        For lRow = 1 To m_lRows
            e.Graphics.DrawLine(cPen, 0, lYPos, Me.Width, lYPos)
            lYPos = lYPos + lHeight
        Next

        For Each objMatElement As MatrixElement In m_CollMatrix
            If objMatElement.Selected Then
                ' FillEllipse draws the circle that fits inside the cell's rectangle.
                e.Graphics.FillEllipse(CBrush, objMatElement.Rect)
            End If
        Next

        ' The pen and brush are created on each paint and disposed here to release their GDI
        ' handles.
        CBrush.Dispose()
        cPen.Dispose()

    End Sub

    Private Sub cLEDDesign_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        For Each objElement As MatrixElement In m_CollMatrix
            ' The comparisons are strict, so a click on a cell's exact edge pixel matches no cell;
            ' the first match is toggled and the loop stops.
            If e.X > objElement.XPos And e.X < objElement.XPos + objElement.Width And _
                e.Y > objElement.YPos And e.Y < objElement.YPos + objElement.Height Then
                objElement.Selected = Not (objElement.Selected)
                Me.Invalidate()
                Exit For
            End If
        Next
    End Sub

    Private Sub cLEDDesign_Resize(sender As Object, ByVal e As EventArgs) Handles Me.Resize
        ' This only moves and resizes the cells, so selections survive a resize.
        SizeMatrix()
    End Sub

    Public Sub Clear()
        m_CollMatrix.Clear()
        ' InitMatrix clears the collection again itself and recreates every cell unselected.
        InitMatrix()
        Me.Invalidate()
    End Sub

    Public Sub LoadFromCharString(szBinStr As String)

        Dim lCol As Integer, lRow As Integer, szKey As String
        Dim lCharPos As Integer = 1
        Dim tChar As Char

        ' Characters are read column by column: with 2 columns and 3 rows, "100001" turns on cell
        ' 1,1 and cell 2,3.
        For lCol = 1 To m_lCols
            For lRow = 1 To m_lRows

                tChar = Mid(szBinStr, lCharPos, 1)
                lCharPos = lCharPos + 1

                szKey = lCol.ToString & "," & lRow.ToString

                If (m_CollMatrix.Contains(szKey)) Then
                    With CType(m_CollMatrix.Item(szKey), MatrixElement)
                        ' Any character other than "1" turns the cell off.
                        If CStr(tChar) = "1" Then
                            .Selected = True
                        Else
                            .Selected = False
                        End If
                    End With
                End If

            Next
        Next

        Me.Invalidate()

    End Sub

    Public Function GetCharString() As String
        Dim lCol As Integer, lRow As Integer, szKey As String
        Dim szReturnValue As String = String.Empty
        ' This uses the same column-major order as LoadFromCharString, so its output can be loaded
        ' back; the result is Cols × Rows characters long, with "0" for any missing key.
        For lCol = 1 To m_lCols
            For lRow = 1 To m_lRows
                szKey = lCol.ToString & "," & lRow.ToString
                If (m_CollMatrix.Contains(szKey)) Then
                    If CType(m_CollMatrix.Item(szKey), MatrixElement).Selected Then
                        szReturnValue = szReturnValue & "1"
                    Else
                        szReturnValue = szReturnValue & "0"
                    End If
                Else
                    szReturnValue = szReturnValue & "0"
                End If
            Next
        Next
        Return szReturnValue
    End Function

    ''' <summary>
    ''' Rows and Cols are still 0 here, so InitMatrix adds no cells and SizeMatrix then raises both
    ''' counts to 1.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitMatrix()

    End Sub

End Class
End Namespace
