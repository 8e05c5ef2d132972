' Draws an eight-cell bit editor whose cells run from value 128 down to 1, and exposes the sum of
' the checked cells as an integer. Each cell holds one of three states. CalcBoxes recomputes the
' horizontal layout whenever the width, view or title width changes. OnPaint writes each cell's
' vertical positions and heights, so mouse hit-testing only works once the control has painted.
' The standard view shows one toggling row, and the advanced view adds a label column and separate
' Ignore, On and Off rows; only mouse clicks raise OnValueChanged, while Value, SetBit and Reset
' just repaint.
Namespace CustomControl
Public Class BitSelector
    Inherits Control

    Public Event OnValueChanged(sender As Object, e As BitSelectorEventArgs)
    ''' <summary>
    ''' Returns the internal list itself, so changes made to its cBox entries alter the control
    ''' directly and show at the next repaint.
    ''' </summary>
    Public ReadOnly Property GetBits As ArrayList
        Get
            Return m_arrBoxes
        End Get
    End Property
    Public Enum eViewType
        eStandard
        eAdvanced
    End Enum

    ''' <summary>
    ''' The advanced view shifts the cells right by TitleWidth, so the horizontal layout must be
    ''' recomputed before repainting.
    ''' </summary>
    Public Property ViewType As eViewType
        Get
            Return m_eView
        End Get
        Set(ByVal value As eViewType)
            If m_eView = value Then Return
            m_eView = value
            CalcBoxes()
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Only checked cells count; ignored and off cells both add zero, so the getter cannot tell
    ''' them apart. Example: with the 128 and 4 cells checked the result is 132.
    ''' </summary>
    Public Property Value As Integer
        Get
            Value = 0
            Dim bx As cBox
            For Each bx In m_arrBoxes
                If bx.m_eCheckState = cBox.eCheckState.eChecked Then Value += bx.BitValue
            Next
        End Get
        Set(ByVal value As Integer)
            ' Every cell is first cleared to ignore rather than off, then each "1" digit is marked
            ' checked; this path does not raise OnValueChanged.
            Dim bx As cBox
            For Each bx In m_arrBoxes
                bx.m_eCheckState = cBox.eCheckState.eIgnore
            Next
            ' Index i of the padded string lines up with list index i because the list holds the
            ' 128 cell first. Example: 5 gives "101", padded to "00000101", so indexes 5 and 7
            ' (values 4 and 1) become checked.
            Dim str As String = Convert.ToString(value, 2)
            str = str.PadLeft(8, "0"c)
            For i As Integer = 7 To 0 Step -1
                bx = m_arrBoxes(i)
                If str.Substring(i, 1) = "1" Then bx.m_eCheckState = cBox.eCheckState.eChecked
            Next
            Me.Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        Dim bx As cBox
        Dim objStringFormat As StringFormat
        objStringFormat = New StringFormat()
        Dim tSize As New SizeF

        objStringFormat.Alignment = StringAlignment.Center
        objStringFormat.LineAlignment = StringAlignment.Center
        tSize = e.Graphics.MeasureString("X", Me.Font)


        ' The row area is the height below one text line, less two pixels; the advanced view
        ' splits it into three equal rows. Example: height 80 with a 14-pixel text line leaves 64,
        ' giving rows of 21 after rounding.
        Dim ipHeight As Integer = 0
        Dim iAHeight As Integer = 0
        Dim iyPos As Integer = 0

        'Calc height of portion
        ipHeight = Me.Height - 2 - tSize.Height
        If Me.m_eView = eViewType.eAdvanced Then
            iAHeight = ipHeight / 3
        Else
            iAHeight = ipHeight
        End If

        ' The label column spans x 0 to TitleWidth, matching the offset CalcBoxes gives the cells;
        ' its first cell is left blank and only pushes the labels down by one text line.
        If Me.TitleWidth > 0 AndAlso Me.m_eView = eViewType.eAdvanced Then
            Dim objTitleRect As Rectangle
            objTitleRect = New Rectangle

            'Title
            objTitleRect.X = 0
            objTitleRect.Y = 0
            objTitleRect.Width = Me.TitleWidth
            objTitleRect.Height = tSize.Height
            iyPos += objTitleRect.Height

            'Ignore
            objTitleRect.X = 0
            objTitleRect.Y = iyPos
            objTitleRect.Width = Me.TitleWidth
            objTitleRect.Height = iAHeight
            e.Graphics.DrawString("Ignore", Me.Font, m_objTextBrush, objTitleRect, objStringFormat)
            iyPos += objTitleRect.Height

            'On
            objTitleRect.X = 0
            objTitleRect.Y = iyPos
            objTitleRect.Width = Me.TitleWidth
            objTitleRect.Height = iAHeight
            e.Graphics.DrawString("On", Me.Font, m_objTextBrush, objTitleRect, objStringFormat)
            iyPos += objTitleRect.Height

            'Off
            objTitleRect.X = 0
            objTitleRect.Y = iyPos
            objTitleRect.Width = Me.TitleWidth
            objTitleRect.Height = iAHeight
            e.Graphics.DrawString("Off", Me.Font, m_objTextBrush, objTitleRect, objStringFormat)
            iyPos += objTitleRect.Height
        End If
        iyPos = 0

        ' Each cell's vertical geometry is stored here during painting, and OnMouseDown hit-tests
        ' against these stored values, so a new height or font takes effect for clicks only after
        ' the next paint.
        For Each bx In m_arrBoxes
            bx.m_Title_iHeight = tSize.Height

            e.Graphics.DrawRectangle(m_bCheckedPen, bx.objTitleRect)
            ' The title cell shows the bit's value, such as "128", not its position.
            e.Graphics.DrawString(bx.BitString, Me.Font, m_objTextBrush, bx.objTitleRect, objStringFormat)

            iyPos = bx.objTitleRect.Height
            ' In the advanced view the rows stack as title, Ignore, On, Off; the standard view
            ' places the On row directly under the title.
            If m_eView = eViewType.eAdvanced Then
                bx.m_Ignore_iHeight = iAHeight
                bx.m_Ignore_yPos = iyPos

                e.Graphics.DrawRectangle(m_bCheckedPen, bx.objIgnoreRect)
                ' A filled cell marks the current state, so in the advanced view exactly one of
                ' the three rows is filled per cell.
                If bx.m_eCheckState = cBox.eCheckState.eIgnore Then e.Graphics.FillRectangle(m_objTextBrush, bx.objIgnoreRect)
                iyPos += iAHeight
            End If


            bx.m_On_iHeight = iAHeight
            bx.m_On_yPos = iyPos

            e.Graphics.DrawRectangle(m_bCheckedPen, bx.objOnRect)
            If bx.m_eCheckState = cBox.eCheckState.eChecked Then e.Graphics.FillRectangle(m_objTextBrush, bx.objOnRect)
            iyPos += iAHeight

            If m_eView = eViewType.eAdvanced Then
                bx.m_Off_iHeight = iAHeight
                bx.m_Off_yPos = iyPos

                e.Graphics.DrawRectangle(m_bCheckedPen, bx.objOffRect)
                If bx.m_eCheckState = cBox.eCheckState.eNotChecked Then e.Graphics.FillRectangle(m_objTextBrush, bx.objOffRect)
                iyPos += iAHeight
            End If
        Next
        objStringFormat.Dispose()
        objStringFormat = Nothing
    End Sub

    ''' <summary>
    ''' Matches on BitPos, which runs from 8 down to 1, not on the bit value or a zero-based index:
    ''' SetBit(8, ...) changes the 128 cell. An unknown position changes nothing and skips the
    ''' repaint, and no event is raised.
    ''' </summary>
    Public Sub SetBit(ByVal iBit As Integer, ByVal eVal As cBox.eCheckState)
        Dim bRes As Boolean
        For Each bx As cBox In m_arrBoxes
            If bx.BitPos = iBit Then
                bx.m_eCheckState = eVal
                bRes = True
                Exit For
            End If
        Next
        If bRes Then Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Puts every cell back to ignore, giving a Value of 0, and repaints only if at least one cell
    ''' actually changed; no event is raised.
    ''' </summary>
    Public Sub Reset()
        Dim bRes As Boolean
        For Each bx As cBox In m_arrBoxes
            If bx.m_eCheckState <> cBox.eCheckState.eIgnore Then
                bx.m_eCheckState = cBox.eCheckState.eIgnore
                bRes = True
            End If
        Next
        If bRes Then Me.Invalidate()

    End Sub
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)
        Dim bx As cBox
        Dim bRes As Boolean = False
        ' Captured before any change so the event fires only when the sum really changes; moving a
        ' cell between ignore and off leaves the sum alone and raises nothing.
        Dim iOriginalValue As Integer = Me.Value
        For Each bx In m_arrBoxes
            If m_eView = eViewType.eAdvanced Then
                ' The bounds are strict, so a click exactly on a cell's border line hits nothing.
                If e.X > bx.m_ixPos And _
                e.X < bx.m_ixPos + bx.m_iWidth And _
                e.Y > bx.m_Ignore_yPos And _
                e.Y < bx.m_Ignore_yPos + bx.m_Ignore_iHeight Then
                    bx.m_eCheckState = cBox.eCheckState.eIgnore
                    bRes = True
                End If
                If e.X > bx.m_ixPos And _
                e.X < bx.m_ixPos + bx.m_iWidth And _
                e.Y > bx.m_On_yPos And _
                e.Y < bx.m_On_yPos + bx.m_On_iHeight Then
                    bx.m_eCheckState = cBox.eCheckState.eChecked
                    bRes = True
                End If
                If e.X > bx.m_ixPos And _
                e.X < bx.m_ixPos + bx.m_iWidth And _
                e.Y > bx.m_Off_yPos And _
                e.Y < bx.m_Off_yPos + bx.m_Off_iHeight Then
                    bx.m_eCheckState = cBox.eCheckState.eNotChecked
                    bRes = True
                End If
            Else
                ' The standard view toggles between checked and ignored; an off cell, which only
                ' the advanced view or SetBit can produce, becomes checked.
                If e.X > bx.m_ixPos And _
               e.X < bx.m_ixPos + bx.m_iWidth And _
               e.Y > bx.m_On_yPos And _
               e.Y < bx.m_On_yPos + bx.m_On_iHeight Then
                    If bx.m_eCheckState = cBox.eCheckState.eChecked Then
                        bx.m_eCheckState = cBox.eCheckState.eIgnore
                    Else
                        bx.m_eCheckState = cBox.eCheckState.eChecked
                    End If
                    bRes = True
                End If
            End If
        Next
        If bRes Then Me.Invalidate()
        If iOriginalValue <> Me.Value Then
            RaiseEvent OnValueChanged(Me, New BitSelectorEventArgs(Me.Value))
        End If

    End Sub

    ''' <summary>
    ''' Sets where the first cell starts in the advanced view; the default is 60.
    ''' </summary>
    Public Property TitleWidth As Integer
        Get
            Return m_iTitleWidth
        End Get
        Set(ByVal value As Integer)
            If m_iTitleWidth = value Then Return
            m_iTitleWidth = value
            CalcBoxes()
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Gives each of the eight cells an equal share of the width to the right of the label column,
    ''' keeping 8 pixels spare.
    ''' </summary>
    Private Sub CalcBoxes()
        Dim ixPos As Integer = 0
        Dim ipWidth As Integer = 0

        If ViewType = eViewType.eAdvanced Then
            ipWidth = Me.Width - TitleWidth
            ixPos = TitleWidth
        Else
            ipWidth = Me.Width
            ixPos = 0
        End If

        ' Example: width 300 in the advanced view with a title width of 60 leaves 240, so (240 -
        ' 8) / 8 = 29 and the cells start at 60, 89, ..., 263. In the standard view 292 / 8 =
        ' 36.5, which rounds to 36 under banker's rounding.
        Dim i As Integer = (ipWidth - 8) / 8

        For Each bx As cBox In m_arrBoxes
            bx.m_iWidth = i
            bx.m_ixPos = ixPos
            ixPos += i
        Next

    End Sub

    ''' <summary>
    ''' Holds one bit's value, position, state and on-screen geometry; x and width come from
    ''' CalcBoxes, and y positions and heights come from OnPaint. New cells start as eIgnore, the
    ''' first enum member.
    ''' </summary>
    Public Class cBox
        Private m_iBitPos As Integer
        Public m_iWidth As Integer
        Public m_ixPos As Integer

        ''' <summary>
        ''' Nothing in this control assigns this, so title cells always start at y 0.
        ''' </summary>
        Public m_Title_yPos As Integer
        Public m_Title_iHeight As Integer

        Public m_Ignore_yPos As Integer
        Public m_Ignore_iHeight As Integer

        Public m_On_yPos As Integer
        Public m_On_iHeight As Integer

        Public m_Off_yPos As Integer
        Public m_Off_iHeight As Integer
        Private m_iValue As Integer
        Public m_eCheckState As cBox.eCheckState

        Public ReadOnly Property BitValue As Integer
            Get
                Return m_iValue
            End Get
        End Property

        ''' <summary>
        ''' Each rectangle property builds a fresh Rectangle from the current fields, so it reflects
        ''' the latest layout without any caching.
        ''' </summary>
        Public ReadOnly Property objTitleRect As Rectangle
            Get
                objTitleRect = New Rectangle(m_ixPos, m_Title_yPos, m_iWidth, m_Title_iHeight)
            End Get
        End Property

        Public ReadOnly Property objIgnoreRect As Rectangle
            Get
                objIgnoreRect = New Rectangle(m_ixPos, m_Ignore_yPos, m_iWidth, m_Ignore_iHeight)
            End Get
        End Property

        Public ReadOnly Property objOnRect As Rectangle
            Get
                objOnRect = New Rectangle(m_ixPos, m_On_yPos, m_iWidth, m_On_iHeight)
            End Get
        End Property

        Public ReadOnly Property objOffRect As Rectangle
            Get
                objOffRect = New Rectangle(m_ixPos, m_Off_yPos, m_iWidth, m_Off_iHeight)
            End Get
        End Property

        Public ReadOnly Property BitPos As Integer
            Get
                Return m_iBitPos
            End Get
        End Property

        Public Sub New(ByVal iBitPos As Integer, ByVal iValue As Integer)
            m_iBitPos = iBitPos
            m_iValue = iValue
        End Sub

        Public Enum eCheckState
            eIgnore
            eChecked
            eNotChecked
        End Enum

        Public ReadOnly Property BitString As String
            Get
                Return m_iValue.ToString
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Carries the summed value after a click has changed it.
    ''' </summary>
    Public Class BitSelectorEventArgs
        Inherits EventArgs
        Private m_iValue As Integer

        Public ReadOnly Property Value As Integer
            Get
                Return m_iValue
            End Get
        End Property

        Public Sub New(ByVal value As Integer)
            MyBase.New()
            m_iValue = value

        End Sub

    End Class

    Private m_arrBoxes As New ArrayList
    ''' <summary>
    ''' Created once from ForeColor in the constructor, so later ForeColor changes do not recolor
    ''' the text or the fills.
    ''' </summary>
    Private m_objTextBrush As SolidBrush = Nothing
    Private m_bCheckedPen As Pen
    Private m_iTitleWidth As Integer = 60
    ''' <summary>
    ''' Defaults to eStandard, the enum's first member.
    ''' </summary>
    Private m_eView As eViewType

    Public Sub New()
        InitializeComponent()
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        m_objTextBrush = New SolidBrush(Me.ForeColor)

        m_bCheckedPen = New Pen(Color.Black)

        ' Cells are added highest value first; the Value setter depends on list index 0 being the
        ' 128 cell.
        m_arrBoxes.Clear()
        m_arrBoxes.Add(New cBox(8, 128))
        m_arrBoxes.Add(New cBox(7, 64))
        m_arrBoxes.Add(New cBox(6, 32))
        m_arrBoxes.Add(New cBox(5, 16))
        m_arrBoxes.Add(New cBox(4, 8))
        m_arrBoxes.Add(New cBox(3, 4))
        m_arrBoxes.Add(New cBox(2, 2))
        m_arrBoxes.Add(New cBox(1, 1))

        CalcBoxes()
    End Sub

    ''' <summary>
    ''' Only the horizontal layout depends on the width here; the vertical layout follows Height at
    ''' the next paint.
    ''' </summary>
    Private Sub BitSelector_Resize(sender As Object, e As EventArgs) Handles Me.Resize

        CalcBoxes()
    End Sub

End Class
End Namespace
