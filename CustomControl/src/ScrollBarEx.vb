' Implements a horizontal or vertical scroll bar drawn entirely by the control, built from three
' cScrollBlock objects: a button at each end and a sliding block between them. SizeBlocks lays
' these out from the client size and Items, splitting the track between the two buttons into equal
' slots. CurrentValue moves the block to its slot and raises ValueChanged. The mouse handlers step
' the value with the buttons, or jump and drag to the slot under the pointer, while OnPaint draws
' each block with its current state and image. Hit tests rely on the sizes computed by SizeBlocks,
' so a resize or an Items change must happen before clicks map correctly.
Option Strict On
Option Explicit On

Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices.Marshal
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Namespace CustomControl
Public Class ScrollBarEx
    Inherits Control
    ''' <summary>
    ''' One drawable part of the bar, holding its type, button state, optional image and bounds. The
    ''' position and size properties change the stored Rectangle field in place.
    ''' </summary>
    Public Class cScrollBlock
        ''' <summary>
        ''' eScrollLeft is the first button (left or top) and eScrollRight is the last (right or
        ''' bottom), whatever the orientation. The constructor never creates an eNONE block.
        ''' </summary>
        Enum eNumType
            eNONE
            eScrollBlock
            eScrollLeft
            eScrollRight
        End Enum
        Private m_eType As eNumType
        Private m_objRect As New Rectangle
        Private m_eState As Theme.States
        Private m_objImage As Image
        Property ButtonImage As Image
            Get
                Return m_objImage
            End Get
            Set(value As Image)
                m_objImage = value
            End Set
        End Property
        Property State As Theme.States
            Get
                Return m_eState
            End Get
            Set(value As Theme.States)
                m_eState = value
            End Set
        End Property
        ''' <summary>
        ''' Rectangle is a structure, so this returns a copy, and moving a block has to go through
        ''' Left, Top, Width or Height.
        ''' </summary>
        ReadOnly Property Rect As Rectangle
            Get
                Return m_objRect
            End Get
        End Property
        Property Height As Integer
            Get
                Return m_objRect.Height
            End Get
            Set(value As Integer)
                m_objRect.Height = value
            End Set
        End Property
        Property Width As Integer
            Get
                Return m_objRect.Width
            End Get
            Set(value As Integer)
                m_objRect.Width = value
            End Set
        End Property
        Property Top As Integer
            Get
                Return m_objRect.Y
            End Get
            Set(value As Integer)
                m_objRect.Y = value
            End Set
        End Property
        Property Left As Integer
            Get
                Return m_objRect.X
            End Get
            Set(value As Integer)
                m_objRect.X = value
            End Set
        End Property
        ReadOnly Property ObjectType As eNumType
            Get
                Return m_eType
            End Get
        End Property
        Public Sub New(eType As eNumType)
            m_eType = eType
        End Sub
    End Class
    ''' <summary>
    ''' The value sent is CurrentValue + 1, so position 0 is reported as 1.
    ''' </summary>
    Public Event ValueChanged(sender As Object, e As ScrollBarExEventArgs)
    Enum eScrollType
        eHScroll
        eVScroll
    End Enum

    Private m_iItems As Integer
    Private m_iCurrentValue As Integer
    ''' <summary>
    ''' Keyed by cScrollBlock.eNumType with one block per key. Hashtable enumeration order is not
    ''' defined, and no loop here depends on it.
    ''' </summary>
    Private m_arrComponents As Hashtable
    Private m_eScrollType As eScrollType
    ''' <summary>
    ''' Side length of each end button, equal to the bar's thickness. It is set only by SizeBlocks.
    ''' </summary>
    Private m_iButtonSize As Integer
    ''' <summary>
    ''' Length of the track between the two buttons, which is divided into Items slots.
    ''' </summary>
    Private m_iAvailableScrollSection As Integer
    ''' <summary>
    ''' Block under the last mouse press. MouseMove drags only while this is set, and MouseUp clears
    ''' it.
    ''' </summary>
    Private m_objMouseDownItem As cScrollBlock


    ''' <summary>
    ''' Setting this does not lay out the blocks again. The layout changes at the next resize or
    ''' Items change.
    ''' </summary>
    Property ScrollType As eScrollType
        Get
            Return m_eScrollType
        End Get
        Set(value As eScrollType)
            m_eScrollType = value
        End Set
    End Property

    ''' <summary>
    ''' Draws a block as a themed button with no text, a light-gray back colour and its image
    ''' centred without scaling.
    ''' </summary>
    Private Sub DrawItem(objGraphics As Graphics, objItem As cScrollBlock, eState As Theme.States)

        Theme.cUtils.DrawButton(objGraphics, String.Empty, String.Empty, String.Empty, fsButton.Themes.SoftTouch, objItem.Rect.X, objItem.Rect.Y, objItem.Rect.Width, objItem.Rect.Height, eState, Color.LightGray, ForeColor, False, Theme.ImagePosition.CentreNoSizing, objItem.ButtonImage, False, Nothing, False, Theme.TextAlignment.Centre, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' CurrentValue is a zero-based slot index. The mouse handlers keep it between 0 and Items - 1.
    ''' </summary>
    Property CurrentValue As Integer
        Get
            Return m_iCurrentValue
        End Get
        Set(value As Integer)

            ' Only a real change moves the block and raises ValueChanged, so setting the same
            ' value again is silent.
            If m_iCurrentValue <> value Then
                m_iCurrentValue = value
                Dim objBlock As cScrollBlock = Nothing
                Dim iWidth As Integer

                'The block
                If m_arrComponents.ContainsKey(cScrollBlock.eNumType.eScrollBlock) Then objBlock = DirectCast(m_arrComponents(cScrollBlock.eNumType.eScrollBlock), cScrollBlock)
                If objBlock IsNot Nothing Then

                    If Items > 0 Then
                        ' CInt rounds to the nearest whole number. For example, a track of 160
                        ' with 7 items gives 22.86, which becomes 23, so the last slot can run
                        ' past the track.
                        iWidth = CInt(m_iAvailableScrollSection / Items)
                    Else
                        iWidth = 0
                    End If

                    If ScrollType = eScrollType.eHScroll Then
                        ' For example, with button 20 and slot 20, value 3 puts the block's Left
                        ' at 20 + 3 * 20 = 80.
                        objBlock.Left = m_iButtonSize + m_iCurrentValue * iWidth
                    Else
                        objBlock.Top = m_iButtonSize + m_iCurrentValue * iWidth
                    End If

                    Invalidate()
                End If

                ' The event is raised even when no block is found to move.
                RaiseEvent ValueChanged(Me, New ScrollBarExEventArgs(value + 1))
            End If

        End Set
    End Property

    Property Items As Integer
        Get
            Return m_iItems
        End Get
        Set(value As Integer)
            ' A new item count changes the slot size, so the blocks are sized again and repainted.
            If value <> m_iItems Then
                m_iItems = value
                SizeBlocks()
                Invalidate()
            End If
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)

        MyBase.OnPaint(e)
        ' The whole background is cleared. Then only blocks touching the clip rectangle are
        ' redrawn, so Invalidate(block.Rect) repaints a single part.
        e.Graphics.Clear(BackColor)
        Dim objPen As New Pen(Color.Black)

        objPen.Color = Color.Black
        objPen.Width = 2
        Dim objComponent As cScrollBlock
        For Each objEntry As DictionaryEntry In m_arrComponents
            objComponent = DirectCast(objEntry.Value, cScrollBlock)

            If e.ClipRectangle.IntersectsWith(objComponent.Rect) Then
                DrawItem(e.Graphics, objComponent, objComponent.State)

            End If

        Next
        objPen.Dispose()

    End Sub
    ''' <summary>
    ''' The image shown on one block, chosen by type. Getting an unknown type returns Nothing, and
    ''' setting one is ignored.
    ''' </summary>
    Public Property ButtonImage(ByVal eType As ScrollBarEx.cScrollBlock.eNumType) As Image
        Get
            If m_arrComponents.ContainsKey(eType) Then
                Return DirectCast(m_arrComponents(eType), cScrollBlock).ButtonImage
            Else
                Return Nothing
            End If
        End Get

        Set(value As Image)
            If m_arrComponents.ContainsKey(eType) Then
                DirectCast(m_arrComponents(eType), cScrollBlock).ButtonImage = value
            End If

        End Set
    End Property

    ''' <summary>
    ''' Works out the button size and track length from the orientation, then places each block. For
    ''' example, a 200x20 horizontal bar gives a button size of 20 and a track of 160. With Items =
    ''' 8, each slot is 20.
    ''' </summary>
    Private Sub SizeBlocks()

        Dim iBlockWidth As Integer
        Dim objComponent As cScrollBlock

        'Calc sizes
        Select Case ScrollType
            Case eScrollType.eHScroll
                m_iButtonSize = ClientRectangle.Height
                m_iAvailableScrollSection = ClientRectangle.Width - m_iButtonSize * 2
            Case eScrollType.eVScroll
                m_iButtonSize = ClientRectangle.Width
                m_iAvailableScrollSection = ClientRectangle.Height - m_iButtonSize * 2
        End Select

        ' When there are no items, the block has zero length and sits just after the first button.
        If Items > 0 Then
            iBlockWidth = CInt(m_iAvailableScrollSection / Items)
        Else
            iBlockWidth = 0
        End If

        'Update blocks
        For Each objEntry As DictionaryEntry In m_arrComponents
            objComponent = DirectCast(objEntry.Value, cScrollBlock)

            Select Case objComponent.ObjectType

                ' The first button always sits at the origin in both orientations.
                Case cScrollBlock.eNumType.eScrollLeft
                    objComponent.Top = 0
                    objComponent.Left = 0
                    objComponent.Width = m_iButtonSize
                    objComponent.Height = m_iButtonSize

                Case cScrollBlock.eNumType.eScrollRight
                    If ScrollType = eScrollType.eHScroll Then

                        objComponent.Top = 0
                        objComponent.Left = ClientRectangle.Width - m_iButtonSize
                    Else
                        objComponent.Top = ClientRectangle.Height - m_iButtonSize
                        objComponent.Left = 0

                    End If
                    objComponent.Width = m_iButtonSize
                    objComponent.Height = m_iButtonSize

                ' The block fills the bar's thickness and sits at CurrentValue's slot, using the
                ' same formula as the CurrentValue setter.
                Case cScrollBlock.eNumType.eScrollBlock

                    If ScrollType = eScrollType.eHScroll Then
                        objComponent.Width = iBlockWidth
                        objComponent.Height = ClientRectangle.Height
                        objComponent.Left = m_iButtonSize + CurrentValue * iBlockWidth

                    Else
                        objComponent.Width = ClientRectangle.Width
                        objComponent.Height = iBlockWidth
                        objComponent.Top = m_iButtonSize + CurrentValue * iBlockWidth
                    End If
            End Select

        Next
    End Sub
    ''' <summary>
    ''' The three blocks are created before InitializeComponent, so the Hashtable is filled before
    ''' any layout or paint can read it.
    ''' </summary>
    Public Sub New()
        m_arrComponents = New Hashtable
        m_objMouseDownItem = Nothing
        Dim objBlock As New cScrollBlock(cScrollBlock.eNumType.eScrollBlock)
        m_arrComponents.Add(objBlock.ObjectType, objBlock)
        objBlock = New cScrollBlock(cScrollBlock.eNumType.eScrollLeft)
        m_arrComponents.Add(objBlock.ObjectType, objBlock)
        objBlock = New cScrollBlock(cScrollBlock.eNumType.eScrollRight)
        m_arrComponents.Add(objBlock.ObjectType, objBlock)

        InitializeComponent()
    End Sub

    ''' <summary>
    ''' A press on the track first jumps to the slot under the pointer and records the sliding block
    ''' for dragging. Otherwise each block is hit-tested. The block hit is shown pressed and, if it
    ''' is a button, steps the value by one. All other blocks go back to Normal.
    ''' </summary>
    Private Sub ScrollBarEx_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        m_objMouseDownItem = Nothing

        If SelectBlock(e, False) Then
            m_objMouseDownItem = DirectCast(m_arrComponents(cScrollBlock.eNumType.eScrollBlock), cScrollBlock)
        Else

            Dim objBlock As cScrollBlock

            For Each objEntry As DictionaryEntry In m_arrComponents
                objBlock = DirectCast(objEntry.Value, cScrollBlock)

                ' The comparisons are strict, so a click exactly on a block's edge hits nothing.
                If e.X > objBlock.Left And e.X < (objBlock.Left + objBlock.Width) And e.Y > objBlock.Top And e.Y < (objBlock.Top + objBlock.Height) Then
                    m_objMouseDownItem = objBlock
                    If objBlock.State <> Theme.States.MouseDown Then
                        objBlock.State = Theme.States.MouseDown
                        Invalidate(objBlock.Rect)
                    End If

                    Select Case objBlock.ObjectType
                        Case cScrollBlock.eNumType.eScrollLeft
                            ' Steps are bounded at both ends, so repeated clicks stop at 0 and at
                            ' Items - 1.
                            If CurrentValue > 0 Then CurrentValue -= 1
                        Case cScrollBlock.eNumType.eScrollRight
                            If CurrentValue < (Items - 1) Then CurrentValue += 1
                    End Select

                Else
                    If objBlock.State <> Theme.States.Normal Then
                        objBlock.State = Theme.States.Normal
                        Invalidate(objBlock.Rect)
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Passing True means moving over the track changes the value only while a press recorded in
    ''' m_objMouseDownItem is active.
    ''' </summary>
    Private Sub ScrollBarEx_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        SelectBlock(e, True)

    End Sub

    ''' <summary>
    ''' Returns True and sets CurrentValue when the pointer lies inside a track slot. The test uses
    ''' X for a horizontal bar and Y for a vertical one.
    ''' </summary>
    Private Function SelectBlock(e As MouseEventArgs, bCheckMouseDown As Boolean) As Boolean

        Dim iBlockWidth As Integer
        Dim iX As Integer
        Dim iCount As Integer
        Dim bInRange As Boolean

        If ScrollType = eScrollType.eHScroll Then
            If e.X > m_iButtonSize And e.X < (ClientRectangle.Width - m_iButtonSize) Then bInRange = True
        End If

        If ScrollType = eScrollType.eVScroll Then
            If e.Y > m_iButtonSize And e.Y < (ClientRectangle.Height - m_iButtonSize) Then bInRange = True
        End If

        ' During a drag, a pointer over the track still counts only if the press started on a
        ' block.
        If bCheckMouseDown Then
            If m_objMouseDownItem Is Nothing Then bInRange = False
        End If

        If bInRange Then

            If Items > 0 Then
                iBlockWidth = CInt(m_iAvailableScrollSection / Items)
            Else
                iBlockWidth = 0
            End If

            iX = m_iButtonSize
            ' The track runs along X, or along Y for a vertical bar.
            Dim iPos As Integer = e.X
            If ScrollType = eScrollType.eVScroll Then iPos = e.Y
            ' Slots are scanned from the first button onwards. For example, with button 20 and
            ' slot 20, X = 75 falls in slot 2 (60 to 80). A point exactly on a slot boundary
            ' matches no slot, and the function returns False.
            For iCount = 0 To Items - 1
                If iPos > iX And iPos < (iX + iBlockWidth) Then
                    CurrentValue = iCount
                    Return True
                End If
                iX += iBlockWidth
            Next

        End If

        Return False

    End Function
    ''' <summary>
    ''' Ends any drag and returns every pressed block to Normal, repainting only those that changed.
    ''' </summary>
    Private Sub ScrollBarEx_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp

        m_objMouseDownItem = Nothing

        Dim objComponent As cScrollBlock
        For Each objEntry As DictionaryEntry In m_arrComponents
            objComponent = DirectCast(objEntry.Value, cScrollBlock)
            If objComponent.State <> Theme.States.Normal Then
                objComponent.State = Theme.States.Normal
                Invalidate(objComponent.Rect)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Each resize recomputes the button size, track length and block positions from the new client
    ''' area.
    ''' </summary>
    Private Sub ScrollBarEx_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        SizeBlocks()
    End Sub
    ''' <summary>
    ''' Carries the value passed to ValueChanged, which is fixed when the object is constructed.
    ''' </summary>
    Public Class ScrollBarExEventArgs
        Inherits EventArgs
        Private m_iValue As Integer
        ReadOnly Property Value As Integer
            Get
                Return m_iValue
            End Get
        End Property
        Public Sub New(value As Integer)
            m_iValue = value
        End Sub
    End Class
End Class
End Namespace
