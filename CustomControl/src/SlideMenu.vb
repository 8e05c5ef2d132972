Imports System.Drawing.Drawing2D
Namespace CustomControl
''' <summary>
''' Menu control that slides left or right on user acivity of buttons.
''' </summary>
''' <remarks></remarks>
Partial Public Class SlideMenu
    Inherits System.Windows.Forms.Control

    ''' <summary>
    ''' Holds the text of one slot and the rectangle OnPaint last drew it in.
    ''' </summary>
    Public Class SlideMenuItem
        Private m_szText As String
        Private m_objRect As Rectangle

        Public Property Rect() As Rectangle
            Get
                Return m_objRect
            End Get
            Set(ByVal Value As Rectangle)
                m_objRect = Value
            End Set
        End Property

        Public Property Text() As String
            Get
                Return m_szText
            End Get

            Set(ByVal Value As String)
                m_szText = Value
            End Set
        End Property
    End Class

#Region "Private Variables"
    'Delegate used to update the GUI from the worker thread
    Private Delegate Sub DelegateInvalidate()
    'The collection of menu items stored by the control
    Private m_arrMenuItems As New ArrayList()

    'The index of the leftmost visible item (a click on a side item moves it to the centre)
    Private m_iLeftItemIndex As Integer

    'Internal tracking variables
    Private m_iItemsInView As Integer
    Private m_bMoveMode As Boolean
    Private m_ixModePos As Integer
#End Region


    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
    End Sub

#Region "Public Properties"
    ''' <summary>
    ''' Sets the number of items to display in the view, so a value of 3 
    ''' will display 3 menu items on the screen at once.
    ''' </summary>
    Public Property ItemsInView() As Integer
        Get
            Return m_iItemsInView
        End Get

        Set(ByVal Value As Integer)
            ' The padding below runs before the assignment, so it pads to the previous
            ' m_iItemsInView. Nothing slots paint blank and are skipped by OnMouseDown.
            If Not (Value = m_iItemsInView) Then
                While (m_arrMenuItems.Count < m_iItemsInView)
                    m_arrMenuItems.Add(Nothing)
                End While
                m_iItemsInView = Value
                Me.SafeInvalidate()
            End If
        End Set
    End Property

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Thread safe version of invaidate method
    ''' </summary>
    Public Sub SafeInvalidate()
        Dim objDelegate As DelegateInvalidate

        ' Off the UI thread the call re-enters itself through Invoke, which waits for the UI
        ' thread. Any exception from Invoke is swallowed and that repaint is dropped.
        If Me.InvokeRequired = True Then
            objDelegate = New DelegateInvalidate(AddressOf Me.SafeInvalidate)
            Try
                Me.Invoke(objDelegate)
            Catch objException As Exception
            End Try
        Else
            Me.Invalidate()
        End If
    End Sub

#End Region

#Region "Protected Methods"
    ''' <summary>
    ''' Repaint the control graphics
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        Dim lItemWidth As Integer
        Dim lThisItem As Integer
        Dim lThisX As Integer = 0
        Dim lFoundItem As SlideMenuItem
        Dim objRect As New Rectangle()
        Dim objRectF As New RectangleF()
        Dim objStringFormat As New StringFormat()
        Dim lMenuIndex As Integer = m_iLeftItemIndex

        'Set the default text alignment
        objStringFormat.Alignment = StringAlignment.Center
        objStringFormat.LineAlignment = StringAlignment.Center

        ' A zero or negative ItemsInView leaves lItemWidth at 0, which skips all drawing instead
        ' of dividing by zero.
        If Not (m_iItemsInView <= 0) Then
            ' CInt rounds half to even. Width 200 with 3 items gives 67, so the three slots span
            ' 201 pixels and the last one runs one pixel past the edge.
            lItemWidth = CInt(MyBase.Width / m_iItemsInView) 'Divide the whole width into equally divided slots
        End If

        ' The width is also 0 when it rounds down, e.g. Width 1 with 3 items.
        If Not (lItemWidth <= 0) Then
            If m_bMoveMode = True Then
                Dim lDisplay(m_iItemsInView) As Integer
                Dim lLoop As Integer

                If m_iLeftItemIndex = 0 Then
                    lDisplay(0) = m_arrMenuItems.Count
                Else
                    lDisplay(0) = m_iLeftItemIndex - 1
                End If

                For lLoop = 1 To MyBase.Width
                    For lThisItem = 1 To m_iItemsInView
                        objRect.X = lThisX
                        objRect.Y = 0
                        objRect.Width = lItemWidth
                        objRect.Height = MyBase.Height

                        'create the floating rectangle
                        objRectF.X = lThisX
                        objRectF.Y = 0
                        objRectF.Width = lItemWidth
                        objRectF.Height = MyBase.Height

                        ' An index past the end or a Nothing slot paints as an empty outlined box
                        ' through a throwaway item. That item is not stored, so OnMouseDown never
                        ' hits it.
                        If lMenuIndex < m_arrMenuItems.Count AndAlso m_arrMenuItems.Item(lMenuIndex) IsNot Nothing Then
                            lFoundItem = CType(m_arrMenuItems.Item(lMenuIndex), SlideMenuItem)
                        Else
                            lFoundItem = New SlideMenuItem()
                        End If

                        ' OnMouseDown hit-tests against this rectangle, so clicks follow the
                        ' layout of the last paint.
                        lFoundItem.Rect = objRect

                        e.Graphics.DrawRectangle(Pens.Black, objRect)
                        e.Graphics.DrawString(lFoundItem.Text, Me.Font, Brushes.Black, objRectF, objStringFormat)

                        lMenuIndex += 1
                    Next
                Next
            Else
                For lThisItem = 1 To m_iItemsInView
                    objRect.X = lThisX
                    objRect.Y = 0
                    objRect.Width = lItemWidth
                    objRect.Height = MyBase.Height

                    'create the floating rectangle
                    objRectF.X = lThisX
                    objRectF.Y = 0
                    objRectF.Width = lItemWidth
                    objRectF.Height = MyBase.Height

                    If lMenuIndex < m_arrMenuItems.Count AndAlso m_arrMenuItems.Item(lMenuIndex) IsNot Nothing Then
                        lFoundItem = CType(m_arrMenuItems.Item(lMenuIndex), SlideMenuItem)
                    Else
                        lFoundItem = New SlideMenuItem()
                    End If

                    lFoundItem.Rect = objRect


                    e.Graphics.DrawRectangle(Pens.Black, objRect)
                    e.Graphics.DrawString(lFoundItem.Text, Me.Font, Brushes.Black, objRectF, objStringFormat)

                    lMenuIndex += 1

                    ' Slots are laid out left to right at multiples of lItemWidth, e.g. X 0, 67
                    ' and 134 for a width of 67.
                    lThisX += lItemWidth
                Next
            End If
        End If

        'Relase the objects
        objStringFormat.Dispose()
    End Sub
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)

        Dim lThisItem As Integer
        Dim lFoundItem As SlideMenuItem
        Dim lMenuIndex As Integer = m_iLeftItemIndex

        For lThisItem = 1 To m_iItemsInView

            ' CType of a Nothing slot yields Nothing, so padded slots are skipped by the check
            ' below.
            If lMenuIndex < m_arrMenuItems.Count Then
                lFoundItem = CType(m_arrMenuItems.Item(lMenuIndex), SlideMenuItem)
            Else
                lFoundItem = Nothing
            End If

            If lFoundItem Is Nothing = False Then
                ' The comparisons are strict, so a click exactly on a slot's outline hits no item.
                If e.X > lFoundItem.Rect.X And e.X < lFoundItem.Rect.X + lFoundItem.Rect.Width And e.Y > lFoundItem.Rect.Y And e.Y < lFoundItem.Rect.Y + lFoundItem.Rect.Height Then
                    'If not the centre item
                    If lThisItem <> m_iItemsInView \ 2 + 1 Then
                        'Slide the clicked item into the centre slot
                        m_iLeftItemIndex = Math.Max(0, lMenuIndex - m_iItemsInView \ 2)
                        m_bMoveMode = True
                        Me.SafeInvalidate()
                        m_bMoveMode = False
                    End If
                End If
            End If

            lMenuIndex += 1
        Next
    End Sub
#End Region

#Region "Module Methods"
    ''' <summary>
    ''' Add Item by index
    ''' </summary>
    ''' <param name="lIndex"></param>
    ''' <param name="objItem"></param>
    ''' <remarks></remarks>
    Public Sub AddItem(ByVal lIndex As Integer, ByVal objItem As SlideMenuItem)
        ' The list is padded with Nothing so any index can be set directly, and an existing index
        ' is replaced. A negative lIndex skips the loop, and the assignment then throws
        ' ArgumentOutOfRangeException.
        While m_arrMenuItems.Count <= lIndex
            m_arrMenuItems.Add(Nothing)
        End While

        m_arrMenuItems.Item(lIndex) = objItem
    End Sub
#End Region
End Class
End Namespace
