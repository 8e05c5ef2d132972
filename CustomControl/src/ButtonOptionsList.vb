Option Explicit On

Imports System.ComponentModel

Namespace CustomControl
Public Partial Class ButtonOptionsList
    Inherits Control

#Region "                   ------------------- Members -------------------"
    '***************************************************************************************************************   
    'members

    Private m_objBackCol As Color = Color.Black
    ''' <summary>
    ''' Index into m_arrDrawItems of the first item painted, and therefore the scroll position.
    ''' Every hit test walks the draw list from here. CalcScrollBlock moves it onto the last page
    ''' when it points past the overflow, and to 0 when everything fits.
    ''' </summary>
    Private m_iTopIndex As Integer = 0
    Private m_iResizeColNo As Integer
    Private m_bRedraw As Boolean = True
    Private m_lMaxDispItems As Integer
    ''' <summary>
    ''' Page blocks in the track between the arrows, one per scroll position. CalcScrollBlock
    ''' rebuilds them from scratch, and they are Nothing when the list fits.
    ''' </summary>
    Private m_arrScrollBlocks() As cBlockResult
    Private m_iMaxListRows As Integer
    ''' <summary>
    ''' Number of scroll positions, which is the overflowing item count plus one, or 0 when every
    ''' draw item fits. The down arrow stops at m_iMaxScroll - 1.
    ''' </summary>
    Private m_iMaxScroll As Integer
    ''' <summary>
    ''' Width of the right-hand scroll column and height of each arrow. It is read through
    ''' ScrollButtonSize, which treats 0 or less as the full client width.
    ''' </summary>
    Private m_iScrollButtonSize As Integer = 80
    ''' <summary>
    ''' Holds the up and down arrow blocks keyed by their eNumType, so each arrow type exists once
    ''' per control.
    ''' </summary>
    Private m_arrComponents As New Hashtable
    ''' <summary>
    ''' Arrow block under the current press; OnMouseUp clears it again.
    ''' </summary>
    Private m_objMouseDownItem As cScrollBlock = Nothing
    ''' <summary>
    ''' Root of the model: cButtonOptionsListSection objects in display order, each owning rows that
    ''' own buttons. Draw items hold references into this list, so any edit here needs
    ''' ConstructDrawArray afterwards.
    ''' </summary>
    Private m_arrSections As New ArrayList
    Private m_objHeaderFont As Font
    ''' <summary>
    ''' Press state shared by the mouse handlers. OnMouseDown sets m_bMouseDown, the pressed button
    ''' and that button's draw index. OnMouseMove reads them to extend a design selection, and
    ''' OnMouseUp clears the flag.
    ''' </summary>
    Private m_objDownButton As New cMouseInButtonResult
    ''' <summary>
    ''' The arrow images are Shared. The first instance loads them and later instances reuse them. A
    ''' failed load leaves Nothing, so the next constructor tries again.
    ''' </summary>
    Private Shared m_objUpArrow1 As Image = Nothing
    Private Shared m_objUpArrow2 As Image = Nothing
    Private Shared m_objDownArrow1 As Image = Nothing
    Private Shared m_objDownArrow2 As Image = Nothing
    ''' <summary>
    ''' Arrow held down for auto-repeat; OnMouseDown sets it and OnMouseUp clears it.
    ''' </summary>
    Private m_objRepeatKey As cScrollBlock
    ''' <summary>
    ''' Auto-repeat for a held arrow. OnMouseDown arms it at 500 ms, its Tick handler shortens the
    ''' interval, and OnMouseUp stops it.
    ''' </summary>
    Private WithEvents m_RepeatTimer As New Timer
    ''' <summary>
    ''' Back buffer for OnPaint, sized to the client area. Resize disposes it when the size changes
    ''' so the next paint creates one of the new size.
    ''' </summary>
    Private m_bmpOffscreen As Bitmap = Nothing
    ''' <summary>
    ''' Design-mode animation timer, created the first time ProgramMode turns on; each tick advances
    ''' m_lTickCol.
    ''' </summary>
    Private WithEvents m_Timer As Timer = Nothing
    Private m_bProgramMode As Boolean
    ''' <summary>
    ''' Index into m_ArrayCols for the hatch colour of the current design selection. m_Timer_Tick
    ''' wraps it from 5 back to 0, so it only reaches the six colours the constructor sets.
    ''' </summary>
    Private m_lTickCol As Integer = 0
    Private m_objSize As SizeF
    Private m_iCurrCol As Integer = 0
    Private m_cHilightForeColour As Color = Color.Black
    Private m_cHilightBackColour As Color = Color.White
    Private m_eButtonTheme As fsButton.Themes = fsButton.Themes.SoftTouch
    Private m_objProgressBarColour As Color
    Private m_bUseFilteredSearch As Boolean = False
    Private m_iClearBufferDelay As Integer = 1
    Private m_ItemPadding As Integer = 0
    Private m_BeepDisabled As Boolean = False
    Private m_bShowHeaders As Boolean
    Private m_iHeaderHeight As Single = 30
    Private m_Due As Date
    Private m_lLastIndex As Integer = -1
    Private m_iLastTickCount As Integer
    ''' <summary>
    ''' Height of one button row in pixels. CalcScrollBlock also counts each section item as this
    ''' height when it measures overflow.
    ''' </summary>
    Private m_iListItemHeight As Single = 100
    Private m_iHeaderItemHeight As String = 20
    ''' <summary>
    ''' Width of one column. PaintItems recomputes it from the control width on every paint, so a
    ''' value set from outside lasts only until the next paint.
    ''' </summary>
    Private m_iButtonWidth As Integer = 100
    ''' <summary>
    ''' Columns per row; cButtonOptionsRow.Init pads each row to this many buttons. It is read
    ''' through Cols, which never returns less than 1.
    ''' </summary>
    Private m_iCols As Integer = 10
    Private m_objButtonColor As Color = Color.Blue
    Private m_objButtonTextColor As Color = Color.White
    Private m_bDefaultFontBold As Boolean
    Private m_iDefaultFontSize As Single = 10
    Private m_szDefaultFontName As String = String.Empty
    ''' <summary>
    ''' Eleven slots, since the VB bound 10 is inclusive. The constructor fills slots 0 to 5, the
    ''' colours the design-mode highlight cycles through.
    ''' </summary>
    Private m_ArrayCols(10) As Color
    Private m_bUseDoubleBuffer As Boolean = True
    Private m_arrStatusColours As New Hashtable
    ''' <summary>
    ''' Flattened list of section headers and rows built by ConstructDrawArray, keyed 0, 1, 2 and so
    ''' on in insertion order. Item(n) with an integer key therefore returns the n-th item, and
    ''' these indexes are what m_iTopIndex and the page blocks refer to.
    ''' </summary>
    Public m_arrDrawItems As New SortedList
    ''' <summary>
    ''' The bottom OK and Cancel buttons shown outside ProgramMode. ConstructDrawArray creates them
    ''' when the list is empty in run mode and clears them in ProgramMode.
    ''' </summary>
    Public m_arrBaseButtons As New ArrayList

#End Region

    ''' <summary>
    ''' Builds one cButtonOptionsGroup per section, keyed by the section's index in m_arrSections,
    ''' and feeds it every button of every row in that section. The group object buckets the buttons
    ''' by OptionsGroup. With no sections the result is an empty SortedList.
    ''' </summary>
    Public Function GetGroups() As SortedList
        Dim objSortedList As New SortedList
        Dim objGrp As cButtonOptionsGroup
        If m_arrSections.Count > 0 Then
            For lPos As Integer = 0 To m_arrSections.Count - 1
                Dim objSection As cButtonOptionsListSection = CType(m_arrSections.Item(lPos), cButtonOptionsListSection)
                ' Each lPos is new to the list, so this always takes the Else branch and every
                ' section gets exactly one group.
                If objSortedList.ContainsKey(lPos) Then
                    objGrp = CType(objSortedList.Item(lPos), cButtonOptionsGroup)
                Else
                    objGrp = New cButtonOptionsGroup
                    objGrp.m_iSectionNo = lPos
                    objGrp.m_objSection = objSection
                    objSortedList.Add(lPos, objGrp)
                End If
                For Each objrow As cButtonOptionsListSection.cButtonOptionsRow In objSection.m_arrRows
                    For Each objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In objrow.m_arrCols
                        ' Buttons with no option group go into a bucket keyed by the empty string
                        ' inside AddDet.
                        objGrp.AddDet(objButton)
                    Next
                Next
            Next
        End If
        Return objSortedList
    End Function

    Public ReadOnly Property SectionsArray() As ArrayList
        Get
            Return m_arrSections
        End Get
    End Property

    ''' <summary>
    ''' Dissolves an option group by clearing OptionsGroup on every button in every section that
    ''' carries szGUID. Nothing else on the buttons changes, so their m_bDefault flags stay as they
    ''' were.
    ''' </summary>
    Public Sub RemoveGrouping(ByVal szGUID As String)
        For Each objSection As cButtonOptionsListSection In m_arrSections
            For Each oBjRow As cButtonOptionsListSection.cButtonOptionsRow In objSection.m_arrRows
                For Each objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In oBjRow.m_arrCols
                    If objButton.OptionsGroup = szGUID Then
                        objButton.OptionsGroup = String.Empty
                    End If
                Next
            Next
        Next
        SafeInvalidate()
    End Sub

    ''' <summary>
    ''' Deletes what the design selection points at. If buttons are flagged, it deletes the row
    ''' holding them. If none are flagged, it deletes the selected section with all its rows. Groups
    ''' touching the removed buttons are dissolved first, and RemoveGrouping clears the GUID on
    ''' buttons in other rows and sections as well.
    ''' </summary>
    Public Sub DeleteRow()
        Dim objResult As cGetSelectedResult = GetSelected()
        ' GetSelected stops at the first row with flagged buttons, so only that row can be removed
        ' here.
        If objResult.m_arrSelected.Count > 0 Then
            Dim objSection As cButtonOptionsListSection = Nothing
            Try
                objSection = objResult.m_objSelectedSection
            Catch ex As Exception

            End Try
            If objSection IsNot Nothing Then
                Dim objRow As cButtonOptionsListSection.cButtonOptionsRow = Nothing
                Try
                    objRow = objResult.m_objSelectedRow
                Catch ex As Exception

                End Try
                If objRow IsNot Nothing Then
                    For Each oBjButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In objRow.m_arrCols
                        If oBjButton.OptionsGroup.Length > 0 Then
                            RemoveGrouping(oBjButton.OptionsGroup)
                        End If
                    Next
                    ' m_iRowIndex is the row's position inside objSection.m_arrRows, as recorded
                    ' by GetSelected.
                    objSection.m_arrRows.RemoveAt(objResult.m_iRowIndex)
                End If
                ' Draw items still reference the removed row until this rebuild runs, and the
                ' scroll range shrinks with the list.
                ConstructDrawArray()
                CalcScrollBlock()
                SafeInvalidate()
            End If
        Else
            ' No buttons are flagged, so fall back to a section selected by clicking its header.
            Dim objSection As cButtonOptionsListSection = Nothing
            Try
                objSection = objResult.m_objSelectedSection
            Catch ex As Exception
            End Try
            If objSection IsNot Nothing Then
                For Each objRow As cButtonOptionsListSection.cButtonOptionsRow In objSection.m_arrRows
                    For Each oBjButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In objRow.m_arrCols
                        If oBjButton.OptionsGroup.Length > 0 Then
                            RemoveGrouping(oBjButton.OptionsGroup)
                        End If
                    Next
                Next
                objSection.m_arrRows.Clear()
                ' m_iSectionIndex is the last section whose Selected flag GetSelected found set.
                m_arrSections.RemoveAt(objResult.m_iSectionIndex)
                ConstructDrawArray()
                CalcScrollBlock()
                SafeInvalidate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends a new untitled section with one empty row. The row has no buttons until
    ''' ConstructDrawArray calls Init, which pads it to Cols buttons in the control's default
    ''' colours and font.
    ''' </summary>
    Public Sub AddSection()
        Dim objSection As New cButtonOptionsListSection
        objSection.FontName = DefaultFontName
        objSection.FontSize = DefaultFontSize
        objSection.TextColor = Color.Black
        Dim objrow As New cButtonOptionsListSection.cButtonOptionsRow
        objSection.AddRow(objrow)
        AddSection(objSection)
    End Sub

    ''' <summary>
    ''' Adds an empty row to the selected section, or to the last section when nothing is selected.
    ''' With no sections at all it does nothing.
    ''' </summary>
    Public Sub AddRow()
        Dim objSelRes As cGetSelectedResult = GetSelected()
        Dim objSection As cButtonOptionsListSection = Nothing
        If objSelRes.m_objSelectedSection IsNot Nothing Then
            Try
                objSection = objSelRes.m_objSelectedSection
            Catch ex As Exception
            End Try
        ElseIf m_arrSections.Count > 0 Then
            Try
                objSection = CType(m_arrSections.Item(m_arrSections.Count - 1), cButtonOptionsListSection)
            Catch ex As Exception

            End Try
        End If
        If objSection IsNot Nothing Then
            Dim objrow As New cButtonOptionsListSection.cButtonOptionsRow
            objSection.AddRow(objrow)
            ConstructDrawArray()
            CalcScrollBlock()
            SafeInvalidate()
        End If
    End Sub

    ''' <summary>
    ''' Unassigns the flagged buttons by zeroing their offset and modifier. The selection stays
    ''' flagged, and the method does not repaint by itself.
    ''' </summary>
    Public Sub ResetKey()
        Dim objResult As cGetSelectedResult = GetSelected()
        If objResult.m_arrSelected.Count > 0 Then
            For Each objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In objResult.m_arrSelected
                objButton.m_lOffset = 0
                objButton.m_iModifier = 0
            Next
        End If
    End Sub

    ''' <summary>
    ''' Makes the first flagged button (item 0 of m_arrSelected) the default of its option group. It
    ''' takes the group of the first flagged button that has one and clears m_bDefault on every
    ''' button of that group in the same row. It then sets the flag on item 0. If no flagged button
    ''' is grouped, szGrp stays empty, so the loop clears m_bDefault on the row's ungrouped buttons
    ''' and no default is set.
    ''' </summary>
    Public Sub SetDefaultInGroup()
        Dim objResult As cGetSelectedResult = GetSelected()
        If objResult.m_arrSelected.Count > 0 Then
            Dim szGrp As String = String.Empty
            For Each objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In objResult.m_arrSelected
                If objButton.OptionsGroup.Length > 0 Then
                    szGrp = objButton.OptionsGroup
                    Exit For
                End If
            Next
            For Each objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In objResult.m_objSelectedRow.m_arrCols
                If objButton.OptionsGroup = szGrp Then
                    objButton.m_bDefault = False
                End If
            Next
            If szGrp.Length > 0 Then
                If objResult.m_arrSelected.Count > 0 Then
                    CType(objResult.m_arrSelected.Item(0), cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem).m_bDefault = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Toggles grouping for the flagged run. If none of the flagged buttons has a group, they all
    ''' get one new GUID as OptionsGroup. If any has a group, that whole group is dissolved
    ''' everywhere. Either way, the selection is cleared afterwards.
    ''' </summary>
    Public Sub AddGrouping()
        Dim objResult As cGetSelectedResult = GetSelected()
        Dim bHasGroup As Boolean = False
        Dim szGrp As String = String.Empty
        If objResult.m_arrSelected.Count > 0 Then
            For Each objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In objResult.m_arrSelected
                If objButton.OptionsGroup.Length > 0 Then
                    szGrp = objButton.OptionsGroup
                    bHasGroup = True
                    Exit For
                End If
            Next
            ' Example: flag three ungrouped buttons and they share one fresh GUID. Flag them again
            ' and RemoveGrouping clears it from all three.
            If Not bHasGroup Then
                Dim oGUID As Guid = Guid.NewGuid
                Dim szGUID As String = oGUID.ToString
                For Each objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In objResult.m_arrSelected
                    objButton.OptionsGroup = szGUID
                Next
                SafeInvalidate()
            Else
                RemoveGrouping(szGrp)
            End If
        End If
        UnhilightAll()
    End Sub

    ''' <summary>
    ''' Every raise in this class passes a null section, so handlers get only the button through
    ''' OptionsButton.
    ''' </summary>
    Public Event OnItemDoubleClicked(ByVal sender As Object, ByVal e As ButtonOptionEventArgs)
    Public Event OnDrop(sender As Object, ByVal e As ButtonOptionEventArgs)
    Public Event OnButton(sender As Object, ByVal e As ButtonOptionEventArgs)

    Public Property BeepDisabled() As Boolean
        Get
            Return m_BeepDisabled
        End Get
        Set(ByVal value As Boolean)
            m_BeepDisabled = value
        End Set
    End Property

    Public Property ButtonTextColour() As Color
        Get
            Return m_objButtonTextColor
        End Get
        Set(ByVal value As Color)
            m_objButtonTextColor = value
        End Set
    End Property

    Public Property DefaultFontName() As String
        Get
            Return m_szDefaultFontName
        End Get
        Set(ByVal value As String)
            m_szDefaultFontName = value
        End Set
    End Property

    Public Property DefaultFontBold() As Boolean
        Get
            Return m_bDefaultFontBold
        End Get
        Set(ByVal value As Boolean)
            m_bDefaultFontBold = value
        End Set
    End Property

    Public Property DefaultFontSize() As Single
        Get
            Return m_iDefaultFontSize
        End Get
        Set(ByVal value As Single)
            m_iDefaultFontSize = value
        End Set
    End Property

    Public Property ButtonColour() As Color
        Get
            Return m_objButtonColor
        End Get
        Set(ByVal value As Color)
            m_objButtonColor = value
        End Set
    End Property

    ''' <summary>
    ''' Switches between design mode and run mode. The setter only starts or stops the animation
    ''' timer. Base buttons are added or cleared only by the next ConstructDrawArray, for example
    ''' through DrawKeyboard, while BaseHeight and TotalListHeight follow the new mode at once.
    ''' </summary>
    Public Property ProgramMode() As Boolean
        Get
            Return m_bProgramMode
        End Get
        Set(ByVal value As Boolean)
            If value <> m_bProgramMode Then
                m_bProgramMode = value
                If m_bProgramMode Then
                    If m_Timer Is Nothing Then
                        m_Timer = New Timer
                    End If
                    m_Timer.Interval = 500
                    m_Timer.Enabled = True
                Else
                    ' The field starts False and the setter acts only on a change, so it can turn
                    ' off only after turning on, and m_Timer exists here.
                    m_Timer.Enabled = False
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Clears the design selection and every span in all sections, so each button occupies one
    ''' column again at the next paint.
    ''' </summary>
    Public Sub ResetAllSizes()
        For Each objsection As cButtonOptionsListSection In m_arrSections
            For Each objrow As cButtonOptionsListSection.cButtonOptionsRow In objsection.m_arrRows
                For Each objbutton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In objrow.m_arrCols
                    If objbutton.m_bProgramMouseDown Then
                        objbutton.m_bProgramMouseDown = False
                    End If
                    objbutton.m_lKeysRight = 0
                Next
            Next
        Next
        SafeInvalidate()
    End Sub

    ''' <summary>
    ''' Turns the flagged run into one wide key. The first flagged button gets m_lKeysRight equal to
    ''' the run length, and the others lose theirs. cButtonOptionsRow.Draw then widens it over the
    ''' run and gives the buttons it covers zero width. Example: 3 flagged buttons, ButtonWidth 152
    ''' and ItemPadding 10 give 152 + 10 + 152 + 10 + 152 = 476 pixels.
    ''' </summary>
    Public Sub MakeBig()
        Dim objResult As cGetSelectedResult = GetSelected()
        If objResult.m_arrSelected.Count > 0 Then
            For Each objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In objResult.m_arrSelected
                objButton.m_lKeysRight = 0
            Next
            CType(objResult.m_arrSelected.Item(0), cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem).m_lKeysRight = objResult.m_arrSelected.Count
        End If
        UnhilightAll()
    End Sub

    ''' <summary>
    ''' Gives every flagged button back a single column, then clears the selection.
    ''' </summary>
    Public Sub MakeSmall()
        Dim objResult As cGetSelectedResult = GetSelected()
        If objResult.m_arrSelected.Count > 0 Then
            For Each objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In objResult.m_arrSelected
                objButton.m_lKeysRight = 0
            Next
        End If
        UnhilightAll()
    End Sub

    ''' <summary>
    ''' Returns True as soon as a flagged button has a span set (m_lKeysRight above 0). Returns
    ''' False when nothing is flagged.
    ''' </summary>
    Public Function BigKeysSelected() As Boolean
        Dim bHasBig As Boolean = False
        Dim objResult As cGetSelectedResult = GetSelected()
        If objResult.m_arrSelected.Count > 0 Then
            For Each objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In objResult.m_arrSelected
                If objButton.m_lKeysRight > 0 Then
                    Return True
                End If
            Next
        End If
        Return bHasBig
    End Function
    Public Property ButtonTheme() As fsButton.Themes
        Get
            Return m_eButtonTheme
        End Get
        Set(ByVal value As fsButton.Themes)
            m_eButtonTheme = value
        End Set
    End Property

    ''' <summary>
    ''' Gap in pixels between buttons and after each row. The setter only stores the value; layout
    ''' and scroll blocks pick it up at the next paint or rebuild.
    ''' </summary>
    Public Property ItemPadding As Integer
        Get
            Return m_ItemPadding
        End Get
        Set(value As Integer)
            If m_ItemPadding = value Then
                Exit Property
            End If
            m_ItemPadding = value
        End Set
    End Property

    ''' <summary>
    ''' Drag handling while a mouse button is held. A drag over the page blocks scrolls first.
    ''' Otherwise, within the pressed button's row only, both the pressed button and the one under
    ''' the pointer are flagged, and PaintItems fills the run between them, so dragging along a row
    ''' selects a contiguous range.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        If m_objDownButton.m_bMouseDown Then
            If SelectBlock(e, True) Then
                Exit Sub
            End If
            If m_objDownButton.m_objButton Is Nothing Then
                Exit Sub
            End If
            ' MouseInButton clears every flag from m_iTopIndex onwards before this check, so
            ' dragging back towards the start shrinks the run.
            Dim objResult As cMouseInButtonResult = MouseInButton(e)
            If objResult.m_objButton IsNot Nothing Then
                ' A different draw index means another row. The flags MouseInButton just cleared
                ' stay cleared, so dragging off the row drops the selection until the pointer
                ' returns.
                If objResult.m_iDrawIndex = m_objDownButton.m_iDrawIndex Then
                    m_objDownButton.m_objButton.m_bProgramMouseDown = True
                    objResult.m_objButton.m_bProgramMouseDown = True
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Resets the scroll position without calling CalcScrollBlock, so the page block marked as
    ''' selected changes only at the next recalculation.
    ''' </summary>
    Public Sub ScrollToTop()
        m_iTopIndex = 0
        SafeInvalidate()
    End Sub


#Region "Cross thread (Function delegates)"
    Private Delegate Sub DelegateInvalidate()
    Private Delegate Sub DelegateInvalidateRect(ByVal r As Rectangle)
    Public Delegate Sub DelegatePageDown()
    Public Delegate Sub DelegatePageup()
    ''' <summary>
    ''' Repaints from any thread. Off the UI thread it re-enters itself through Invoke, which waits
    ''' until the UI thread has run it. Exceptions from Invoke are dropped, so the call then simply
    ''' has no effect.
    ''' </summary>
    Public Sub SafeInvalidate()
        If InvokeRequired Then
            Dim d As New DelegateInvalidate(AddressOf SafeInvalidate)
            Try
                Me.Invoke(d)
            Catch ex As Exception
            End Try
        Else
            MyBase.Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Same marshalling for a partial repaint; the rectangle travels as the single Invoke argument.
    ''' </summary>
    Public Sub SafeInvalidate(ByVal r As Rectangle)
        If InvokeRequired Then
            Dim d As New DelegateInvalidateRect(AddressOf SafeInvalidate)
            Try
                Me.Invoke(d, New Object() {r})
            Catch ex As Exception
            End Try
        Else
            MyBase.Invalidate(r)
        End If
    End Sub

#End Region

    Public Property BackGroundColour() As Color
        Get
            Return m_objBackCol
        End Get
        Set(ByVal value As Color)
            m_objBackCol = value
        End Set
    End Property

    ''' <summary>
    ''' Appends a section built by the caller and runs the full rebuild. A Nothing argument is
    ''' ignored.
    ''' </summary>
    Public Sub AddSection(ByVal objItem As cButtonOptionsListSection)
        If objItem IsNot Nothing Then
            m_arrSections.Add(objItem)
            ConstructDrawArray()
            CalcScrollBlock()
            SafeInvalidate()
        End If
    End Sub

    ''' <summary>
    ''' Full rebuild: flattens the model, recomputes the page blocks, then repaints. It covers
    ''' changes that the setters do not rebuild for, such as Cols or ProgramMode.
    ''' </summary>
    Public Sub DrawKeyboard()
        ConstructDrawArray()
        CalcScrollBlock()
        SafeInvalidate()
    End Sub

    Public Property HilightForeColour() As Color
        Get
            Return m_cHilightForeColour
        End Get
        Set(ByVal value As Color)
            m_cHilightForeColour = value
        End Set
    End Property

    ''' <summary>
    ''' Measures szChars in objFont on a temporary Graphics and rounds the width up to whole pixels
    ''' through roundUp. Nothing measures "X" instead. If no Graphics can be created, the width is
    ''' 0. Example: a measured 37.4 becomes 38.
    ''' </summary>
    Public ReadOnly Property GetCharWidth(ByVal szChars As String, ByVal objFont As Font) As Single
        Get
            If szChars Is Nothing Then
                szChars = "X"
            End If
            Dim gx As Graphics
            Dim objSize As New SizeF
            Try
                gx = Me.CreateGraphics
            Catch ex As Exception
                gx = Nothing
            End Try
            If gx IsNot Nothing Then
                objSize = gx.MeasureString(szChars, objFont)
                gx.Dispose()
                gx = Nothing
            End If
            Return CInt(roundUp(objSize.Width))
        End Get
    End Property


    ''' <summary>
    ''' Empties the model and the draw list and scrolls to the top; bInvalidate chooses whether to
    ''' repaint now.
    ''' </summary>
    Public Sub Clear(ByVal bInvalidate As Boolean)
        Try
            m_arrSections.Clear()
        Catch ex As Exception
        End Try
        ConstructDrawArray()
        ' This reset is needed before CalcScrollBlock, because with no draw items CalcScrollBlock
        ' leaves m_iTopIndex untouched.
        m_iTopIndex = 0
        CalcScrollBlock()
        If bInvalidate Then
            SafeInvalidate()
        End If
    End Sub

    Public Overrides Property Font() As System.Drawing.Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal value As System.Drawing.Font)
            MyBase.Font = value
        End Set
    End Property

    ''' <summary>
    ''' Once the back buffer exists, OnPaint clears it with BackColor and copies the whole of it, so
    ''' painting the background as well would only add flicker. The very first paint, before the
    ''' buffer exists, still gets the background.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        If m_bmpOffscreen IsNot Nothing Then Exit Sub
        MyBase.OnPaintBackground(e)
    End Sub

    ''' <summary>
    ''' Sets the first painted draw item and recalculates the page blocks. The recalculation may
    ''' move the value onto the last page when it lies past the overflow.
    ''' </summary>
    Public Property TopIndex() As Long
        Get
            Return m_iTopIndex
        End Get
        Set(ByVal value As Long)
            If m_iTopIndex <> value Then
                m_iTopIndex = value
                CalcScrollBlock()
                SafeInvalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Control width minus the scroll column, plus two pixels; for example 880 - (80 - 2) = 802. It
    ''' returns 0 if the read throws.
    ''' </summary>
    Public ReadOnly Property ViewWidth() As Integer
        Get
            Dim iRet As Integer = 0
            Try
                iRet = Me.Width - (ScrollButtonSize - 2)
            Catch ex As Exception
            End Try
            Return iRet
        End Get
    End Property

    ''' <summary>
    ''' Row height. A change rebuilds the draw list and the page blocks, because every row's height
    ''' and position derive from it.
    ''' </summary>
    Public Property ListItemHeight() As Single
        Get
            Return m_iListItemHeight
        End Get
        Set(ByVal value As Single)
            If m_iListItemHeight <> value Then
                m_iListItemHeight = value
                ConstructDrawArray()
                CalcScrollBlock()
                SafeInvalidate()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Height of a section title bar. It is stored without a rebuild and applies at the next
    ''' ConstructDrawArray or paint.
    ''' </summary>
    Public Property HeaderItemHeight() As Single
        Get
            Return m_iHeaderItemHeight
        End Get
        Set(ByVal value As Single)
            m_iHeaderItemHeight = value
        End Set
    End Property

    Public Property ButtonWidth() As Integer
        Get
            Return m_iButtonWidth
        End Get
        Set(ByVal value As Integer)
            m_iButtonWidth = value
        End Set
    End Property

    ''' <summary>
    ''' Never returns less than 1, so the division by Cols in PaintItems cannot divide by zero. The
    ''' setter does not pad rows; Init does that during ConstructDrawArray.
    ''' </summary>
    Public Property Cols() As Integer
        Get
            If m_iCols < 1 Then
                Return 1
            End If
            Return m_iCols
        End Get
        Set(ByVal value As Integer)
            m_iCols = value
        End Set
    End Property

    ''' <summary>
    ''' Pixels reserved at the bottom for the OK and Cancel buttons: none in ProgramMode, 100
    ''' otherwise. TotalListHeight subtracts this from the control height.
    ''' </summary>
    Public ReadOnly Property BaseHeight() As Integer
        Get
            If ProgramMode Then
                Return 0
            Else
                Return 100
            End If
        End Get
    End Property

    ''' <summary>
    ''' Flattens the model into m_arrDrawItems. Each titled section gets a section item, and in
    ''' ProgramMode so does each untitled one, so its outline can be clicked; each row then gets a
    ''' row item. Everything is also laid out once on a Graphics from CreateGraphics, which stores
    ''' each row's height in m_iTotalHeight for CalcScrollBlock to sum. If no Graphics can be
    ''' created, the list stays empty.
    ''' </summary>
    Private Sub ConstructDrawArray()
        m_arrDrawItems.Clear()
        ' Base buttons are created in run mode when none exist and dropped in ProgramMode, so a
        ' mode switch takes effect here.
        If (m_arrBaseButtons.Count = 0) Then
            If (Not ProgramMode) Then
                Dim objButton As New cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem
                objButton.KeyText = "OK"
                objButton.FontName = DefaultFontName
                objButton.FontSize = DefaultFontSize
                objButton.ButtonColour = Drawing.Color.Green
                objButton.TextColour = Drawing.Color.Black
                m_arrBaseButtons.Add(objButton)
                objButton = New cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem
                objButton.KeyText = "Cancel"
                objButton.FontName = DefaultFontName
                objButton.FontSize = DefaultFontSize
                objButton.ButtonColour = Drawing.Color.Red
                objButton.TextColour = Drawing.Color.Black
                m_arrBaseButtons.Add(objButton)
            End If
        ElseIf ProgramMode Then
            m_arrBaseButtons.Clear()
        End If
        If m_arrSections IsNot Nothing AndAlso m_arrSections.Count > 0 Then
            Dim lPos As Integer = 0
            Dim iTopPos As Integer = 0
            ' iXPos is the list width to the left of the scroll column. DrawHeader receives it as
            ' the header width, while the X argument passed is iTopPos, which stays 0.
            Dim iXPos As Single = Me.Width - Me.ScrollButtonSize

            Dim gx As Graphics
            Try
                gx = Me.CreateGraphics
            Catch ex As Exception
                gx = Nothing
            End Try
            If gx IsNot Nothing Then
                For Each objSection As cButtonOptionsListSection In Me.m_arrSections
                    If objSection.GroupTitle.Length > 0 Then
                        Dim objDraw As New cDrawItem
                        objDraw.m_eType = eSectionType.eSection
                        objDraw.m_objSection = objSection
                        ' Argument order matters: lPos is DrawHeader's ByRef Y and grows by the
                        ' header height, and iTopPos supplies X = 0.
                        objDraw.m_iTotalHeight = objSection.DrawHeader(gx, lPos, iTopPos, CInt(iXPos), CInt(HeaderItemHeight), ButtonWidth, CInt(ListItemHeight), ItemPadding, ProgramMode)
                        m_arrDrawItems.Add(m_arrDrawItems.Count, objDraw)
                    Else
                        ' An untitled section in ProgramMode still gets a draw item so it can be
                        ' selected and deleted. Its m_iTotalHeight is left at 0 here and set when
                        ' PaintItems draws it.
                        If ProgramMode Then
                            Dim objDraw As New cDrawItem
                            objDraw.m_eType = eSectionType.eSection
                            objDraw.m_objSection = objSection
                            m_arrDrawItems.Add(m_arrDrawItems.Count, objDraw)
                        End If
                    End If
                    For Each objRow As cButtonOptionsListSection.cButtonOptionsRow In objSection.m_arrRows
                        ' Init pads the row with default-styled buttons up to Cols. Existing
                        ' buttons are kept, including any beyond Cols.
                        objRow.Init(Cols, ButtonColour, ButtonTextColour, DefaultFontName, DefaultFontSize, ButtonTheme)
                        Dim objDraw As New cDrawItem
                        objDraw.m_eType = eSectionType.eRow
                        objDraw.m_objRow = objRow
                        ' lPos is Draw's ByRef Y, so each row is placed below the previous one. An
                        ' empty row returns 0 and does not move it.
                        objDraw.m_iTotalHeight = objRow.Draw(gx, lPos, iTopPos, ButtonWidth, CInt(ListItemHeight), ItemPadding, ProgramMode)
                        m_arrDrawItems.Add(m_arrDrawItems.Count, objDraw)
                    Next
                Next
                gx.Dispose()
                gx = Nothing
            End If
        End If
    End Sub

    '----------------  This function computes the amount of space available to be spread across the specified number of columns
    Private Sub PaintItems(ByVal g As Graphics, ByVal iTopPos As Integer, ByVal iPadding As Integer)
        ' Paints the base buttons, then the draw items from m_iTopIndex down. Each row is re-laid
        ' out as it is drawn, so button rectangles always match the screen, and the mouse handlers
        ' hit-test against those rectangles.
        Dim iXPos As Single = Me.Width - Me.ScrollButtonSize
        Dim iYPos As Single = ListItemHeight
        Dim lPos As Integer
        Dim iTotalPadding As Integer = 0
        ' Example: Width 880, ScrollButtonSize 80, Cols 5 and ItemPadding 10 give 800 - 40 = 760
        ' pixels available, so ButtonWidth is 152.
        If Cols > 1 Then
            iTotalPadding = ItemPadding * (Cols - 1)
        End If
        Dim iAvailableWidth As Integer = CInt(iXPos - iTotalPadding)
        ButtonWidth = CInt(iAvailableWidth / Cols)
        If m_arrBaseButtons.Count > 0 Then
            Dim objDrawRect As Rectangle = Me.ClientRectangle()
            ' Right-aligns two button slots. With a client width of 880, the first starts at 880 -
            ' 2 × (152 + 10) = 556 and the second at 718. The Y and height leave 10 pixels above
            ' and below inside the BaseHeight strip.
            Dim bottomX As Integer = objDrawRect.Width - ((ButtonWidth + ItemPadding) * 2)
            For Each objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In m_arrBaseButtons
                objButton.m_objRect.X = bottomX
                objButton.m_objRect.Y = Me.ClientRectangle.Height - BaseHeight + 10
                objButton.m_objRect.Width = ButtonWidth
                objButton.m_objRect.Height = BaseHeight - 20
                bottomX += objButton.m_objRect.Width + ItemPadding
                objButton.Draw(g)
            Next
        End If
        If m_arrDrawItems IsNot Nothing AndAlso m_arrDrawItems.Count > 0 Then
            ' Items above the scroll position are not drawn and keep the rectangles from their
            ' last paint. Every hit test also starts at m_iTopIndex, so those rectangles are never
            ' consulted.
            Dim lDrawIndex As Integer = m_iTopIndex
            Dim objDraw As cDrawItem
            Do While lDrawIndex < m_arrDrawItems.Count
                Try
                    objDraw = CType(m_arrDrawItems.Item(lDrawIndex), cDrawItem)
                Catch ex As Exception
                    objDraw = Nothing
                End Try
                If objDraw Is Nothing Then Exit Do
                Select Case objDraw.m_eType
                    Case eSectionType.eSection
                        ' Same ByRef arrangement as in ConstructDrawArray: iTopPos is the Y and
                        ' grows, and lPos, never assigned, keeps X at 0.
                        objDraw.m_iTotalHeight = objDraw.m_objSection.DrawHeader(g, iTopPos, lPos, CInt(iXPos), CInt(HeaderItemHeight), ButtonWidth, CInt(ListItemHeight), ItemPadding, ProgramMode)
                    Case eSectionType.eRow
                        objDraw.m_iTotalHeight = objDraw.m_objRow.Draw(g, iTopPos, lPos, ButtonWidth, CInt(ListItemHeight), ItemPadding, ProgramMode)
                        Dim objColAreas As New Hashtable
                        Dim objHilightFirst As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem = Nothing
                        Dim objHilightLast As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem = Nothing
                        Dim lStartHilightButtonPos As Integer = -1
                        Dim lEndHilightButtonPos As Integer = -1
                        Dim lButtonNo As Integer = 0


                        Dim objOptionCols As cOptionsDraw
                        Dim szOptionKey As String = String.Empty
                        ' lButtonNo counts every column, including zero-width ones hidden under a
                        ' span, so it matches the index into m_arrCols used by the fill further
                        ' down.
                        For Each objCol As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In objDraw.m_objRow.m_arrCols
                            ' Zero width marks a button covered by a wider neighbour; it gets no
                            ' outline and no selection tracking.
                            If objCol.m_objRect.Width > 0 Then
                                If ProgramMode Then
                                    ' The default outline is inset by 2 pixels so it stays inside
                                    ' the button.
                                    Dim objItemRect As New Rectangle(objCol.m_objRect.X + 2, objCol.m_objRect.Y + 2, objCol.m_objRect.Width - 4, objCol.m_objRect.Height - 4)
                                    If objCol.m_bDefault Then
                                        Dim objSelPen As New Pen(Color.Yellow)
                                        objSelPen.Width = 3
                                        g.DrawRectangle(objSelPen, objItemRect)
                                        objSelPen.Dispose()
                                        objSelPen = Nothing
                                    End If

                                    ' Records the first and last flagged columns; the run between
                                    ' them is filled in below.
                                    If objCol.m_bProgramMouseDown Then
                                        If objHilightFirst Is Nothing Then
                                            objHilightFirst = objCol
                                            lStartHilightButtonPos = lButtonNo
                                        End If
                                        objHilightLast = objCol
                                        lEndHilightButtonPos = lButtonNo
                                    End If
                                    ' Each option group gets one box from the left edge of its
                                    ' first button to the right edge of its latest one in this
                                    ' row. Any button lying between two members falls inside the
                                    ' box too.
                                    If objCol.OptionsGroup.Length > 0 Then
                                        If objColAreas.ContainsKey(objCol.OptionsGroup) Then
                                            objOptionCols = CType(objColAreas.Item(objCol.OptionsGroup), cOptionsDraw)
                                        Else
                                            objOptionCols = New cOptionsDraw
                                            objOptionCols.m_iTop = objCol.m_objRect.Top
                                            objOptionCols.m_iLeft = objCol.m_objRect.Left
                                            objOptionCols.m_iHeight = objCol.m_objRect.Height
                                            objColAreas.Add(objCol.OptionsGroup, objOptionCols)
                                        End If
                                        ' Example: members at X 0 and X 162 with width 152 give a
                                        ' box width of 162 + 152 - 0 = 314.
                                        objOptionCols.m_iWidth = objCol.m_objRect.Left + objCol.m_objRect.Width - objOptionCols.m_iLeft
                                    End If
                                ElseIf objCol.Selected Then
                                    Dim objSelPen As New Pen(Color.Yellow)
                                    objSelPen.Width = 3
                                    g.DrawRectangle(objSelPen, objCol.m_objRect)
                                    objSelPen.Dispose()
                                    objSelPen = Nothing
                                End If
                            End If
                            lButtonNo += 1
                        Next
                        If objColAreas.Count > 0 AndAlso ProgramMode Then
                            Dim objPen As New Pen(Color.Red)
                            Dim iLineWidth As Integer = 2
                            objPen.Width = iLineWidth
                            For Each kvr As DictionaryEntry In objColAreas
                                objOptionCols = CType(kvr.Value, cOptionsDraw)
                                g.DrawRectangle(objPen, objOptionCols.m_iLeft, objOptionCols.m_iTop, objOptionCols.m_iWidth, objOptionCols.m_iHeight)
                            Next
                            objPen.Dispose()
                            objPen = Nothing
                        End If
                        ' Flags every column between the first and last flagged ones, including
                        ' zero-width ones. GetSelected then returns the whole contiguous run, and
                        ' MakeBig counts every column in it. Example: press on column 1 and drag
                        ' to column 4, and columns 1 to 4 are flagged.
                        If lStartHilightButtonPos <> -1 AndAlso lEndHilightButtonPos <> -1 Then
                            For lCount As Integer = lStartHilightButtonPos To lEndHilightButtonPos
                                CType(objDraw.m_objRow.m_arrCols.Item(lCount), cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem).m_bProgramMouseDown = True

                            Next
                        End If
                        ' Hatched overlay in the current tick colour. m_Timer_Tick advances
                        ' m_lTickCol every 500 ms, so the selection blinks through the six
                        ' colours.
                        If objHilightFirst IsNot Nothing AndAlso objHilightLast IsNot Nothing Then
                            Dim objHilightR As New Rectangle
                            objHilightR.X = objHilightFirst.m_objRect.X
                            objHilightR.Y = objHilightFirst.m_objRect.Y
                            objHilightR.Height = objHilightFirst.m_objRect.Height
                            objHilightR.Width = (objHilightLast.m_objRect.X + objHilightLast.m_objRect.Width) - objHilightR.X
                            Dim objPen As New Pen(m_ArrayCols(m_lTickCol))

                            objPen.DashStyle = System.Drawing.Drawing2D.DashStyle.Solid
                            objPen.Width = 3
                            Dim objHatch As New Drawing2D.HatchBrush(Drawing2D.HatchStyle.BackwardDiagonal, m_ArrayCols(m_lTickCol), Color.Transparent)
                            If g IsNot Nothing Then
                                g.FillRectangle(objHatch, objHilightR)

                                g.DrawRectangle(objPen, objHilightR)
                            End If
                            Try
                                objHatch.Dispose()
                                objHatch = Nothing
                            Catch ex As Exception
                                'consume
                            End Try
                            Try
                                objPen.Dispose()
                                objPen = Nothing
                            Catch ex As Exception
                                'consume
                            End Try
                        End If
                End Select
                ' Stops once the running Y passes the list area above the base strip. The item
                ' that crossed the limit has already been drawn.
                If iTopPos > TotalListHeight - ItemPadding Then Exit Do
                lDrawIndex += 1
            Loop

        End If
    End Sub
    ''' <summary>
    ''' Height of the scrolling area: control height less BaseHeight. Assigning to it has no effect.
    ''' </summary>
    Private Property TotalListHeight() As Integer
        Get
            Return Me.Height - BaseHeight
        End Get
        Set(value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' Paint order: list items first, then the visible arrow buttons whose rectangles meet the
    ''' clip, then only the page blocks marked selected, which act as the scroll thumb.
    ''' </summary>
    Private Sub PaintIt(ByVal g As Graphics, ByVal r As Rectangle)
        ' A negative top index paints nothing at all.
        If m_iTopIndex < 0 Then
            Exit Sub
        End If
        PaintItems(g, iTopPos:=0, iPadding:=0)
        Dim objComponent As cScrollBlock

        For Each item As DictionaryEntry In m_arrComponents
            If TypeOf item.Value Is cScrollBlock Then
                objComponent = CType(item.Value, cScrollBlock)
                If r.IntersectsWith(objComponent.Rect) AndAlso objComponent.Visible Then
                    objComponent.DrawItem(g, r, ForeColor)
                End If
            End If
        Next

        If m_arrScrollBlocks IsNot Nothing AndAlso m_arrScrollBlocks.Length > 0 Then
            For Each objBlockResult As cBlockResult In m_arrScrollBlocks
                If objBlockResult.m_bSelected Then
                    objBlockResult.DrawItem(g, r, ForeColor)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' A value of 0 or less makes the scroll column as wide as the whole control. Setting it does
    ''' not rebuild; CalcScrollBlock places the arrows with the new size on the next resize or
    ''' rebuild.
    ''' </summary>
    Public Property ScrollButtonSize() As Integer
        Get
            If m_iScrollButtonSize <= 0 Then
                Return Me.ClientRectangle.Width
            End If

            Return m_iScrollButtonSize
        End Get
        Set(ByVal value As Integer)
            If m_iScrollButtonSize <> value Then
                m_iScrollButtonSize = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Jumps to the page under the pointer. A block containing the point sets m_iTopIndex to its
    ''' start and becomes selected; the other blocks are then deselected and their areas repainted.
    ''' With bCheckMouseDown it acts only during a press, which lets OnMouseMove use it to drag the
    ''' thumb. The return value tells callers whether to stop processing the event.
    ''' </summary>
    Private Function SelectBlock(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal bCheckMouseDown As Boolean) As Boolean
        If bCheckMouseDown AndAlso Not m_objDownButton.m_bMouseDown Then
            Return False
        End If
        Dim bFound As Boolean
        If m_arrScrollBlocks IsNot Nothing AndAlso m_arrScrollBlocks.Length > 0 Then
            For Each objBlockResult As cBlockResult In m_arrScrollBlocks
                ' A 1×1 rectangle at the pointer turns the intersection test into a
                ' point-in-rectangle test.
                If objBlockResult.m_objRect.IntersectsWith(New Rectangle(e.X, e.Y, 1, 1)) Then
                    m_iTopIndex = objBlockResult.m_iScrollValStart
                    bFound = True
                    If Not objBlockResult.m_bSelected Then
                        objBlockResult.m_bSelected = True
                        m_iTopIndex = objBlockResult.m_iScrollValStart
                        SafeInvalidate()
                    End If
                End If
            Next
            If bFound = True Then
                For Each objBlockResult As cBlockResult In m_arrScrollBlocks
                    If Not objBlockResult.m_objRect.IntersectsWith(New Rectangle(e.X, e.Y, 1, 1)) Then
                        If objBlockResult.m_bSelected Then
                            objBlockResult.m_bSelected = False
                            SafeInvalidate(objBlockResult.m_objRect)
                        End If
                    End If
                Next
            End If
        End If
        Return bFound
    End Function

    ''' <summary>
    ''' Places the arrows and splits the track between them into page blocks. Item heights are
    ''' summed from the first draw item, and each item whose running total passes the list height
    ''' counts as one overflow item. There is one scroll position per overflow item plus the top
    ''' one, each with a block of equal height. It reads the m_iTotalHeight values left by the last
    ''' ConstructDrawArray or paint, so it has to run after one of them.
    ''' </summary>
    Private Sub CalcScrollBlock()
        If m_arrScrollBlocks IsNot Nothing Then
            m_arrScrollBlocks = Nothing
        End If
        Dim objScroll As cScrollBlock
        Dim iRemHeight As Integer
        Dim iTopPos As Integer = 0
        Dim bScroll As Boolean = False
        Dim iMaxScrollVal As Integer
        Dim iTickInc As Single

        Dim iVisibleRows As Integer = 0
        Dim iYPos As Integer = ScrollButtonSize + iTopPos
        Dim lRowCount As Integer = 0
        Dim lTotalRows As Integer = 0
        Dim lCumTotal As Integer
        Dim iRowHeight As Integer
        For Each item As DictionaryEntry In m_arrComponents
            If TypeOf item.Value Is cScrollBlock Then
                objScroll = CType(item.Value, cScrollBlock)
                Select Case objScroll.ObjectType
                    Case cScrollBlock.eNumType.eScrollUp
                        ' The up arrow sits at the top of the scroll column.
                        objScroll.Top = iTopPos
                        objScroll.Left = Me.ClientRectangle.Width - ScrollButtonSize
                        objScroll.Width = ScrollButtonSize
                        objScroll.Height = ScrollButtonSize
                        ' Hidden for now; the real visibility is applied at the end, once bScroll
                        ' is known.
                        objScroll.Visible = bScroll
                    Case cScrollBlock.eNumType.eScrollDown
                        ' The down arrow sits at the bottom of the list area, just above the base
                        ' strip.
                        objScroll.Top = TotalListHeight - ScrollButtonSize
                        objScroll.Left = Me.ClientRectangle.Width - ScrollButtonSize
                        objScroll.Width = ScrollButtonSize
                        objScroll.Height = ScrollButtonSize
                        objScroll.Visible = bScroll
                End Select
            End If
        Next
        ' Track height between the two arrows. Example: TotalListHeight 600 and ScrollButtonSize
        ' 80 give 600 - 80 - 80 = 440.
        iRemHeight = TotalListHeight - ScrollButtonSize - (iTopPos + ScrollButtonSize)

        Dim lCount As Integer = 0
        Dim lSecondaryCount As Integer = 0
        Dim iHeight As Integer = iTopPos + ScrollButtonSize
        m_iMaxListRows = 0
        m_iMaxScroll = 0
        Dim objDraw As cDrawItem
        Dim lAddedItemCount As Integer
        If m_arrDrawItems IsNot Nothing AndAlso m_arrDrawItems.Count > 0 Then
            iYPos = 0
            lRowCount = 0
            lTotalRows = 0
            ' Overflow limit: the list height less one padding, the same limit PaintItems stops
            ' at.
            lCumTotal = TotalListHeight - ItemPadding
            iVisibleRows = 0
            For lPos As Integer = 0 To m_arrDrawItems.Count - 1
                objDraw = CType(m_arrDrawItems.Item(lPos), cDrawItem)
                lTotalRows += 1
                Select Case objDraw.m_eType
                    Case eSectionType.eSection
                        ' Section items count as one ListItemHeight here, whatever header height
                        ' DrawHeader recorded for them.
                        iRowHeight = CInt(ListItemHeight)
                    Case eSectionType.eRow
                        iRowHeight = objDraw.m_iTotalHeight
                End Select
                lRowCount += iRowHeight
                ' Example: nine rows of 100 against a limit of 600. The running totals 700, 800
                ' and 900 exceed it, so lSecondaryCount is 3 and six rows fit.
                If lRowCount > lCumTotal Then
                    Threading.Thread.Sleep(0)
                    lSecondaryCount += 1
                Else
                    iVisibleRows += 1
                End If
                If iYPos > lCumTotal Then
                    iYPos = iTopPos
                    lCount += 1
                End If
            Next
            If lSecondaryCount > 0 Then
                ' Scroll positions run from 0 to lSecondaryCount. With 3 overflow items there are
                ' 4 positions and 4 blocks.
                m_iMaxScroll = lSecondaryCount + 1
                Dim bFound As Boolean = False
                bScroll = True
                ' Block height is the track split evenly, 440 / 4 = 110 in the example. A track of
                ' 0 or less produces no blocks, although the arrows still show.
                iTickInc = CSng(iRemHeight / m_iMaxScroll)
                If iTickInc > 0 Then
                    lAddedItemCount = 0
                    Dim bEol As Boolean = False
                    For lPos As Integer = 1 To m_iMaxScroll
                        If m_arrScrollBlocks Is Nothing Then
                            iMaxScrollVal = 0
                        Else
                            iMaxScrollVal = m_arrScrollBlocks.Length
                        End If
                        If iMaxScrollVal + 1 = m_iMaxScroll Then
                            bEol = True
                        End If
                        ' The array grows by one on each pass, so iMaxScrollVal is the index of
                        ' the block being added and equals lPos - 1.
                        ReDim Preserve m_arrScrollBlocks(iMaxScrollVal)
                        m_arrScrollBlocks(iMaxScrollVal) = New cBlockResult
                        m_arrScrollBlocks(iMaxScrollVal).m_objRect.X = Me.ClientRectangle.Width - ScrollButtonSize
                        ' Blocks stack from just under the up arrow; in the example they start at
                        ' 80, 190, 300 and 410.
                        m_arrScrollBlocks(iMaxScrollVal).m_objRect.Y = iHeight
                        m_arrScrollBlocks(iMaxScrollVal).m_objRect.Height = CInt(iTickInc)
                        m_arrScrollBlocks(iMaxScrollVal).m_objRect.Width = ScrollButtonSize
                        m_arrScrollBlocks(iMaxScrollVal).m_iPageNo = iMaxScrollVal + 1
                        ' Each block covers exactly one scroll position (start equals end, both
                        ' the block index), so choosing page k puts draw item k at the top.
                        m_arrScrollBlocks(iMaxScrollVal).m_iScrollValStart = lAddedItemCount
                        m_arrScrollBlocks(iMaxScrollVal).m_iScrollValEnd = lAddedItemCount
                        ' Because start and end are equal, this is an equality test between the
                        ' top index and the block index.
                        If m_iTopIndex >= m_arrScrollBlocks(iMaxScrollVal).m_iScrollValStart And m_iTopIndex <= m_arrScrollBlocks(iMaxScrollVal).m_iScrollValEnd Then
                            bFound = True
                            If Not m_arrScrollBlocks(iMaxScrollVal).m_bSelected Then
                                m_arrScrollBlocks(iMaxScrollVal).m_bSelected = True
                            End If
                        End If
                        ' At the last block, a top index that matched no block, because it was
                        ' past the overflow or negative, moves to the last page, and that block is
                        ' selected.
                        If bEol Then
                            If bFound = False Then
                                m_iTopIndex = m_arrScrollBlocks(iMaxScrollVal).m_iScrollValStart
                                m_arrScrollBlocks(iMaxScrollVal).m_bSelected = True
                                bFound = True
                            End If
                        End If
                        iHeight += m_arrScrollBlocks(iMaxScrollVal).m_objRect.Height
                        lAddedItemCount = m_arrScrollBlocks(iMaxScrollVal).m_iScrollValEnd + 1
                    Next
                End If
                If Not bFound Then
                    Threading.Thread.Sleep(0)
                End If
            Else
                ' Everything fits, so scroll back to the top. With no draw items at all, the index
                ' is left as it was.
                If m_iTopIndex > 0 Then
                    m_iTopIndex = 0
                End If
            End If
        End If

        ' Both arrows show only when something overflows.
        For Each item As DictionaryEntry In m_arrComponents
            If TypeOf item.Value Is cScrollBlock Then
                objScroll = CType(item.Value, cScrollBlock)
                objScroll.Visible = bScroll
            End If
        Next
    End Sub

    ''' <summary>
    ''' With double buffering on, all drawing goes into m_bmpOffscreen, which is then handed to
    ''' DrawImage along with the screen Graphics. The bitmap is kept between paints and recreated
    ''' only after Resize drops it. If it cannot be made, for example for a zero-sized client area
    ''' where the Bitmap constructor throws, nothing is painted.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal pe As System.Windows.Forms.PaintEventArgs)
        If m_bUseDoubleBuffer Then
            If m_bmpOffscreen Is Nothing Then
                Try
                    m_bmpOffscreen = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height)
                Catch ex As Exception
                    'ignore ex
                End Try
            End If
            If m_bmpOffscreen Is Nothing Then Exit Sub

            Dim gxOff As Graphics
            Try
                gxOff = Graphics.FromImage(m_bmpOffscreen)
            Catch ex As Exception
                gxOff = Nothing
            End Try

            If gxOff IsNot Nothing Then
                gxOff.Clear(Me.BackColor)
                ' The clip rectangle only filters arrows and page blocks. PaintItems draws the
                ' whole list every time, so the buffer is always complete.
                PaintIt(gxOff, pe.ClipRectangle)
                DrawImage(pe.Graphics, m_bmpOffscreen)

                gxOff.Dispose()
                gxOff = Nothing
                Exit Sub
            End If
        Else
            PaintIt(pe.Graphics, pe.ClipRectangle)
        End If


    End Sub


    ''' <summary>
    ''' Sets up owner drawing, touch input, the highlight colours, the shared arrow images and the
    ''' two arrow blocks. Reading Me.Handle for HandleTouchEvents creates the window handle during
    ''' construction.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' UserPaint with AllPaintingInWmPaint routes all drawing through OnPaint, and
        ' SupportsTransparentBackColor allows a transparent BackColor to be set.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.UserPaint, True)

        NativeMethods.HandleTouchEvents(Me.Handle)

        m_ArrayCols(0) = Color.Yellow
        m_ArrayCols(1) = Color.LightYellow
        m_ArrayCols(2) = Color.LightBlue
        m_ArrayCols(3) = Color.Blue
        m_ArrayCols(4) = Color.LightBlue
        m_ArrayCols(5) = Color.LightYellow
        If m_objUpArrow1 Is Nothing Then
            Try
                m_objUpArrow1 = cImageCache.LoadResource(My.Resources.Up)
            Catch ex As Exception
            End Try
        End If
        If m_objUpArrow2 Is Nothing Then
            Try
                m_objUpArrow2 = cImageCache.LoadResource(My.Resources.Up)
            Catch ex As Exception
            End Try
        End If
        If m_objDownArrow1 Is Nothing Then
            Try
                m_objDownArrow1 = cImageCache.LoadResource(My.Resources.Down)
            Catch ex As Exception
            End Try
        End If
        If m_objDownArrow2 Is Nothing Then
            Try
                m_objDownArrow2 = cImageCache.LoadResource(My.Resources.Down)
            Catch ex As Exception

            End Try
        End If
        ' The arrow blocks start with zero size; CalcScrollBlock gives them their place.
        Dim objComponent As New cScrollBlock(cScrollBlock.eNumType.eScrollUp)
        Try
            objComponent.ButtonImage = cImageCache.LoadResource(CType(m_objUpArrow1, Bitmap))
        Catch ex As Exception

        End Try

        ' Keyed by type, so the hashtable holds exactly one up arrow and one down arrow.
        m_arrComponents.Add(objComponent.ObjectType, objComponent)
        objComponent = New cScrollBlock(cScrollBlock.eNumType.eScrollDown)
        Try
            objComponent.ButtonImage = cImageCache.LoadResource(CType(m_objDownArrow1, Bitmap))
        Catch ex As Exception
        End Try
        m_arrComponents.Add(objComponent.ObjectType, objComponent)
        Dim gx As Graphics
        Try
            gx = Me.CreateGraphics
        Catch ex As Exception
            gx = Nothing
        End Try
        If gx IsNot Nothing Then
            m_objSize = gx.MeasureString("A", Me.Font)
            gx.Dispose()
            gx = Nothing
        End If
    End Sub

    ''' <summary>
    ''' For any button except the right one, finds the first visible-width row button under the
    ''' pointer from m_iTopIndex onwards. It clicks unless sound is disabled, then raises
    ''' OnItemDoubleClicked with that button.
    ''' </summary>
    Protected Overrides Sub OnMouseDoubleClick(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        If e.Button <> MouseButtons.Right Then
            Dim lCount As Integer = m_iTopIndex
            Dim objItem As cDrawItem

            If m_arrDrawItems IsNot Nothing Then
                Dim bExit As Boolean = False
                Do While bExit = False AndAlso lCount < m_arrDrawItems.Count
                    Try
                        objItem = CType(m_arrDrawItems.Item(lCount), cDrawItem)
                    Catch ex As Exception
                        objItem = Nothing
                    End Try
                    If objItem Is Nothing Then
                        bExit = True
                    Else
                        Select Case objItem.m_eType
                            Case eSectionType.eRow
                                For Each objcol As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In objItem.m_objRow.m_arrCols
                                    ' Hit tests in this class use strict comparisons, so a point
                                    ' exactly on a button's border belongs to no button.
                                    If objcol.m_objRect.Width > 0 AndAlso e.X > objcol.m_objRect.X And e.X < objcol.m_objRect.X + objcol.m_objRect.Width And _
                                                                                    e.Y > objcol.m_objRect.Y And e.Y < objcol.m_objRect.Y + objcol.m_objRect.Height Then

                                        If Not m_BeepDisabled Then
                                            Sounds.DoClick()
                                        End If

                                        RaiseEvent OnItemDoubleClicked(Me, New ButtonOptionEventArgs(Nothing, objcol))
                                        bExit = True
                                        Exit For
                                    End If
                                    If bExit Then
                                        Exit For
                                    End If
                                Next
                        End Select
                    End If
                    lCount += 1
                Loop
            End If
        End If
    End Sub

    Private ReadOnly Property MaxListRows() As Integer
        Get
            Return m_iMaxListRows
        End Get
    End Property

    ''' <summary>
    ''' Moves one item up, not below 0, and repaints only when the index changed. Page blocks are
    ''' not recalculated here; the repeat timer does that after calling it.
    ''' </summary>
    Public Sub ScrollUp()
        Dim lindex As Integer = m_iTopIndex
        If m_arrDrawItems IsNot Nothing AndAlso m_arrDrawItems.Count > 0 Then
            If m_iTopIndex > 0 Then
                m_iTopIndex -= 1
            Else
                m_iTopIndex = 0
            End If
        End If
        If lindex <> m_iTopIndex Then
            SafeInvalidate()
        End If
    End Sub

    ''' <summary>
    ''' Moves one item down and stops at the last draw item rather than at the scroll limit. Callers
    ''' that need the limit, such as the repeat timer, check m_iMaxScroll first.
    ''' </summary>
    Public Sub ScrollDown()

        Dim lIndex As Integer = m_iTopIndex
        If m_arrDrawItems IsNot Nothing Then
            If m_arrDrawItems.Count >= 0 Then
                If m_iTopIndex < m_arrDrawItems.Count - 1 Then
                    m_iTopIndex += 1
                End If
            Else
                m_iTopIndex = 0
            End If
        End If
        If lIndex <> m_iTopIndex Then
            SafeInvalidate()
        End If
    End Sub

    ''' <summary>
    ''' Repeats the held scroll arrow (m_objRepeatKey, set in OnMouseDown) one item per tick, with
    ''' the press's own limit, then marks the page block that holds the new top index. Each tick
    ''' halves the interval down to 20 ms. OnMouseUp stops the timer.
    ''' </summary>
    Private Sub m_RepeatTimer_Tick(sender As Object, e As EventArgs) Handles m_RepeatTimer.Tick
        If m_objRepeatKey Is Nothing Then Exit Sub
        Dim lIndex As Integer = m_iTopIndex

        Select Case m_objRepeatKey.ObjectType
            Case cScrollBlock.eNumType.eScrollUp
                ScrollUp()
            Case cScrollBlock.eNumType.eScrollDown
                ' m_iMaxScroll - 1 is the start of the last page, as in OnMouseDown.
                If m_iTopIndex < m_iMaxScroll - 1 Then
                    ScrollDown()
                End If
        End Select
        If lIndex <> m_iTopIndex Then
            CalcScrollBlock()
        End If
        ' Disabling and re-enabling makes the new interval start a fresh countdown.
        m_RepeatTimer.Enabled = False
        If m_RepeatTimer.Interval > 20 Then
            ' Example sequence for a held arrow: 500, 250, 125, 62, 31, then 20 ms, because 31 \ 2
            ' = 15 is raised to the floor of 20.
            m_RepeatTimer.Interval = Math.Max(20, m_RepeatTimer.Interval \ 2)
        End If
        m_RepeatTimer.Enabled = True
    End Sub


    ''' <summary>
    ''' Finds the design selection. Sections are scanned in order, and one with Selected set is
    ''' remembered, with a later one replacing it. The first row with any flagged button ends the
    ''' scan and is returned with its section and both indexes. With nothing flagged, m_arrSelected
    ''' is empty, the row is Nothing, m_iRowIndex is 0, and the section is the last selected one or
    ''' Nothing.
    ''' </summary>
    Public Function GetSelected() As cGetSelectedResult
        Dim objResults As New cGetSelectedResult
        objResults.m_arrSelected = New ArrayList
        For lSectionIndex As Integer = 0 To m_arrSections.Count - 1
            Dim objSection As cButtonOptionsListSection = CType(m_arrSections.Item(lSectionIndex), cButtonOptionsListSection)
            If objSection.Selected Then
                objResults.m_objSelectedSection = objSection
                objResults.m_iSectionIndex = lSectionIndex
            End If
            For lRowIndex As Integer = 0 To objSection.m_arrRows.Count - 1
                Dim objItem As cButtonOptionsListSection.cButtonOptionsRow = CType(objSection.m_arrRows.Item(lRowIndex), cButtonOptionsListSection.cButtonOptionsRow)
                For Each objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In objItem.m_arrCols
                    If objButton.m_bProgramMouseDown Then
                        objResults.m_arrSelected.Add(objButton)
                    End If
                Next
                ' The list accumulates only within the current row, so returning here limits the
                ' selection to one row.
                If objResults.m_arrSelected.Count > 0 Then
                    objResults.m_objSelectedSection = objSection
                    objResults.m_objSelectedRow = objItem
                    objResults.m_iRowIndex = lRowIndex
                    objResults.m_iSectionIndex = lSectionIndex
                    Return objResults
                End If
            Next
        Next
        Return objResults
    End Function

    ''' <summary>
    ''' Clears every section's Selected flag and every button's m_bProgramMouseDown. It repaints
    ''' only when a button flag changed, so a cleared section selection alone shows at the next
    ''' repaint.
    ''' </summary>
    Private Sub UnhilightAll()
        Dim bDoInvalidate As Boolean = False
        For Each objSection As cButtonOptionsListSection In m_arrSections
            objSection.Selected = False
            For Each objitem As cButtonOptionsListSection.cButtonOptionsRow In objSection.m_arrRows
                For Each objCol As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In objitem.m_arrCols
                    If objCol.m_bProgramMouseDown Then
                        objCol.m_bProgramMouseDown = False
                        bDoInvalidate = True
                    End If
                Next
            Next
        Next
        If bDoInvalidate Then
            SafeInvalidate()
        End If
    End Sub

    ''' <summary>
    ''' Resolves a press in priority order: page block, then the OK and Cancel buttons in run mode,
    ''' then the arrows, then section headers and row buttons from m_iTopIndex down. The previous
    ''' design selection is cleared first, so each press starts a new one, which OnMouseMove then
    ''' extends.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)
        Focus()
        UnhilightAll()
        m_objMouseDownItem = Nothing
        m_objDownButton.m_objButton = Nothing
        ' Set before any hit test so SelectBlock and OnMouseMove see the press.
        m_objDownButton.m_bMouseDown = True

        If SelectBlock(e, False) Then
            Exit Sub
        End If

        Dim objComponent As cScrollBlock

        Dim lInControlCount As Integer = 0
        If ProgramMode = False Then
            For Each objbutton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In m_arrBaseButtons
                ' Base buttons not under the pointer return to Normal. The one under it is drawn
                ' pressed and remembered, and OnMouseUp raises OnButton only when the release
                ' lands on a button still in this state.
                If objbutton.m_fsState <> CustomControl.Theme.States.Normal Then
                    objbutton.m_fsState = CustomControl.Theme.States.Normal
                End If
                If e.X > objbutton.m_objRect.X And e.X < objbutton.m_objRect.X + objbutton.m_objRect.Width And _
                                                                                        e.Y > objbutton.m_objRect.Y And e.Y < objbutton.m_objRect.Y + objbutton.m_objRect.Height Then
                    objbutton.m_fsState = CustomControl.Theme.States.MouseDown
                    m_objDownButton.m_objButton = objbutton
                End If
            Next
        End If
        If m_objDownButton.m_objButton IsNot Nothing Then
            SafeInvalidate()
        End If
        If m_objDownButton.m_objButton Is Nothing Then
            For Each item As DictionaryEntry In m_arrComponents
                If TypeOf item.Value Is cScrollBlock Then
                    objComponent = CType(item.Value, cScrollBlock)
                    If e.X > objComponent.Left And e.X < objComponent.Left + objComponent.Width And _
                                                    e.Y > objComponent.Top And e.Y < objComponent.Top + objComponent.Height Then
                        lInControlCount += 1
                        m_objMouseDownItem = objComponent
                        If objComponent.State <> CustomControl.Theme.States.MouseDown Then
                            objComponent.State = CustomControl.Theme.States.MouseDown
                            SafeInvalidate(objComponent.Rect)
                        End If
                        Select Case objComponent.ObjectType
                            Case cScrollBlock.eNumType.eScrollUp
                                ' An arrow press scrolls one step at once and then arms the repeat
                                ' timer at 500 ms. The down arrow stops at m_iMaxScroll - 1, the
                                ' start of the last page.
                                If m_iTopIndex > 0 Then
                                    m_iTopIndex -= 1
                                End If
                                m_objRepeatKey = objComponent
                                m_RepeatTimer.Interval = 500
                                m_RepeatTimer.Enabled = True
                            Case cScrollBlock.eNumType.eScrollDown
                                If m_arrDrawItems IsNot Nothing Then
                                    If m_iTopIndex < m_iMaxScroll - 1 Then
                                        m_iTopIndex += 1
                                    End If
                                    m_objRepeatKey = objComponent
                                    m_RepeatTimer.Interval = 500
                                    m_RepeatTimer.Enabled = True
                                End If
                        End Select
                        ' Marks the page block that holds the new top index as the thumb and
                        ' clears the others.
                        If m_arrScrollBlocks IsNot Nothing AndAlso m_arrScrollBlocks.Length > 0 Then
                            Dim objBlock As cBlockResult
                            For lCount As Integer = 0 To m_arrScrollBlocks.Length - 1
                                objBlock = m_arrScrollBlocks(lCount)
                                If m_iTopIndex >= objBlock.m_iScrollValStart And m_iTopIndex <= objBlock.m_iScrollValEnd Then
                                    If Not m_arrScrollBlocks(lCount).m_bSelected Then
                                        m_arrScrollBlocks(lCount).m_bSelected = True
                                    End If
                                Else
                                    If m_arrScrollBlocks(lCount).m_bSelected Then
                                        m_arrScrollBlocks(lCount).m_bSelected = False
                                    End If
                                End If
                            Next

                        End If
                        SafeInvalidate()
                    Else
                        ' Arrows not under the pointer go back to Normal.
                        If objComponent.State <> CustomControl.Theme.States.Normal Then
                            objComponent.State = CustomControl.Theme.States.Normal
                            SafeInvalidate(objComponent.Rect)
                        End If
                    End If
                End If
            Next

            ' List content is hit-tested only when no arrow was pressed, and only for the left
            ' mouse button.
            If lInControlCount = 0 Then
                Dim bOK As Boolean = False
                If e.Button = MouseButtons.Left Then
                    Dim objItem As cDrawItem
                    Dim lCount As Integer = m_iTopIndex
                    If m_arrDrawItems IsNot Nothing Then
                        Dim bExit As Boolean = False
                        Do While bExit = False AndAlso lCount < m_arrDrawItems.Count
                            Try
                                objItem = CType(m_arrDrawItems.Item(lCount), cDrawItem)
                            Catch ex As Exception
                                objItem = Nothing
                            End Try
                            If objItem Is Nothing Then
                                bExit = True
                            Else
                                Select Case objItem.m_eType
                                    Case eSectionType.eSection
                                        ' A header hit selects the section; AddRow and DeleteRow
                                        ' read that back through GetSelected.
                                        If objItem.m_objSection.InSection(e) Then
                                            objItem.m_objSection.Selected = True
                                            bOK = True
                                            bExit = True
                                        End If

                                    Case eSectionType.eRow
                                        For lButtonCount As Integer = 0 To objItem.m_objRow.m_arrCols.Count - 1
                                            Dim objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem = CType(objItem.m_objRow.m_arrCols.Item(lButtonCount), cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem)
                                            If objButton.m_objRect.Width > 0 AndAlso e.X > objButton.m_objRect.X And e.X < objButton.m_objRect.X + objButton.m_objRect.Width And _
                                                                                            e.Y > objButton.m_objRect.Y And e.Y < objButton.m_objRect.Y + objButton.m_objRect.Height Then


                                                If Not m_BeepDisabled Then
                                                    Sounds.DoClick()
                                                End If

                                                bOK = True
                                                bExit = True
                                                ' The draw index lets OnMouseMove tell whether the
                                                ' drag stays in this row.
                                                m_objDownButton.m_iDrawIndex = lCount
                                                m_objDownButton.m_objButton = objButton
                                                ' Design mode flags the button as the start of a
                                                ' selection; run mode makes it the chosen button of
                                                ' its group.
                                                If ProgramMode Then
                                                    objButton.m_bProgramMouseDown = True
                                                Else
                                                    SelectButtonInGroup(objItem.m_objRow, lButtonCount)
                                                End If

                                                Exit For
                                            End If
                                            If bExit Then
                                                Exit For
                                            End If
                                        Next
                                End Select
                            End If

                            lCount += 1
                        Loop
                    End If
                    If bOK Then
                        SafeInvalidate()
                    Else
                        ' A left click on empty space clears any selection.
                        UnhilightAll()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Run-mode choice within one row. Only a button with an assigned key (KeyOffset above 0) can
    ''' be chosen; it becomes Selected, and every other button in the row with the same OptionsGroup
    ''' is deselected. Ungrouped buttons all share the empty group, so choosing one deselects the
    ''' row's other ungrouped buttons. Other rows are untouched, and the control repaints even when
    ''' nothing changed.
    ''' </summary>
    Private Sub SelectButtonInGroup(ByVal objRow As cButtonOptionsListSection.cButtonOptionsRow, ByVal iButtonIndex As Integer)
        Dim objSelButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem = CType(objRow.m_arrCols.Item(iButtonIndex), cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem)
        If objSelButton.KeyOffset > 0 Then
            For lButtonCount As Integer = 0 To objRow.m_arrCols.Count - 1
                Dim objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem = CType(objRow.m_arrCols.Item(lButtonCount), cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem)
                If lButtonCount = iButtonIndex Then
                    If objButton.m_lOffset > 0 Then
                        objButton.Selected = True
                    End If
                Else
                    If objButton.OptionsGroup = objSelButton.OptionsGroup Then
                        objButton.Selected = False
                    End If
                End If
            Next
        End If
        SafeInvalidate()
    End Sub

    ''' <summary>
    ''' Finds the first button under the pointer among the draw items from m_iTopIndex on, clearing
    ''' m_bProgramMouseDown on every row button it passes. m_iDrawIndex names the row, so it can be
    ''' compared with the pressed one.
    ''' </summary>
    Private Function MouseInButton(ByVal e As System.Windows.Forms.MouseEventArgs) As cMouseInButtonResult

        Dim lCount As Integer = m_iTopIndex
        Dim objItem As cDrawItem
        Dim objResult As New cMouseInButtonResult

        If m_arrDrawItems IsNot Nothing Then
            Dim bExit As Boolean = False
            Do While bExit = False AndAlso lCount < m_arrDrawItems.Count
                Try
                    objItem = CType(m_arrDrawItems.Item(lCount), cDrawItem)
                Catch ex As Exception
                    objItem = Nothing
                End Try
                If objItem Is Nothing Then
                    Exit Do
                End If
                Select Case objItem.m_eType
                    Case eSectionType.eRow
                        For Each objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In objItem.m_objRow.m_arrCols
                            objButton.m_bProgramMouseDown = False
                            ' The first hit is kept, but the loop carries on so every remaining
                            ' button loses its flag. Nothing ends the walk early, so it covers all
                            ' draw items from m_iTopIndex.
                            If objResult.m_objButton Is Nothing AndAlso objButton.m_objRect.Width > 0 AndAlso e.X > objButton.m_objRect.X And e.X < objButton.m_objRect.X + objButton.m_objRect.Width And _
                                                                            e.Y > objButton.m_objRect.Y And e.Y < objButton.m_objRect.Y + objButton.m_objRect.Height Then
                                objResult.m_iDrawIndex = lCount
                                objResult.m_objButton = objButton
                            End If
                        Next
                End Select
                lCount += 1
            Loop
        End If
        Return objResult
    End Function


    ''' <summary>
    ''' Ends a press and stops the arrow repeat. A release over a pressed base button fires OnButton
    ''' and returns at once. Otherwise the arrows and the row button under the pointer go back to
    ''' Normal. The design selection stays flagged for the command methods.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseUp(e)
        m_RepeatTimer.Enabled = False
        m_objRepeatKey = Nothing
        m_objMouseDownItem = Nothing
        m_objDownButton.m_bMouseDown = False

        Dim objDownButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem = Nothing
        If ProgramMode = False Then
            For Each objbutton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In m_arrBaseButtons
                If e.X > objbutton.m_objRect.X And e.X < objbutton.m_objRect.X + objbutton.m_objRect.Width And _
                                                                                        e.Y > objbutton.m_objRect.Y And e.Y < objbutton.m_objRect.Y + objbutton.m_objRect.Height Then
                    ' A base button counts as clicked only if OnMouseDown left it pressed, so a
                    ' press that began elsewhere and ended here does not fire.
                    If objbutton.m_fsState <> CustomControl.Theme.States.Normal Then
                        objDownButton = objbutton
                        objbutton.m_fsState = CustomControl.Theme.States.Normal
                        SafeInvalidate(objbutton.m_objRect)
                    End If
                Else
                    If objbutton.m_fsState <> CustomControl.Theme.States.Normal Then
                        objbutton.m_fsState = CustomControl.Theme.States.Normal
                        SafeInvalidate(objbutton.m_objRect)
                    End If
                End If
            Next
        End If

        If objDownButton IsNot Nothing Then
            RaiseEvent OnButton(Me, New ButtonOptionEventArgs(Nothing, objDownButton))
            Exit Sub
        End If

        For Each item As DictionaryEntry In m_arrComponents
            If TypeOf item.Value Is cScrollBlock Then
                Dim objComponent As cScrollBlock
                objComponent = CType(item.Value, cScrollBlock)
                If objComponent.State <> CustomControl.Theme.States.Normal Then
                    objComponent.State = CustomControl.Theme.States.Normal
                    SafeInvalidate(objComponent.Rect)
                End If
            End If
        Next

        Dim lButtonCount As Integer = m_iTopIndex
        If m_arrDrawItems IsNot Nothing Then
            Dim objItem As cDrawItem
            Dim bExit As Boolean = False
            Do While bExit = False AndAlso lButtonCount < m_arrDrawItems.Count
                Try
                    objItem = CType(m_arrDrawItems.Item(lButtonCount), cDrawItem)
                Catch ex As Exception
                    objItem = Nothing
                End Try
                If objItem Is Nothing Then
                    Exit Do
                End If
                Select Case objItem.m_eType
                    Case eSectionType.eRow
                        For Each objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In objItem.m_objRow.m_arrCols
                            If objButton.m_objRect.Width > 0 AndAlso e.X > objButton.m_objRect.X And e.X < objButton.m_objRect.X + objButton.m_objRect.Width And _
                                                                            e.Y > objButton.m_objRect.Y And e.Y < objButton.m_objRect.Y + objButton.m_objRect.Height Then
                                If objButton.m_fsState <> CustomControl.Theme.States.Normal Then
                                    objButton.m_fsState = CustomControl.Theme.States.Normal
                                    SafeInvalidate(objButton.m_objRect)
                                End If
                                bExit = True
                                Exit For
                            End If
                            If bExit Then
                                Exit For
                            End If
                        Next
                End Select
                lButtonCount += 1
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Drops the back buffer when the size changes, so OnPaint builds one of the new size, and
    ''' re-places the arrows and blocks for the new height. Row heights are not measured again here.
    ''' </summary>
    Private Sub CustomJournal_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If m_bmpOffscreen IsNot Nothing AndAlso m_bmpOffscreen.Size <> Me.Size Then
            m_bmpOffscreen.Dispose()
            m_bmpOffscreen = Nothing
        End If
        CalcScrollBlock()
    End Sub
    ''' <summary>
    ''' One page block in the scroll track: its rectangle and the top indexes it stands for, with
    ''' m_iPageNo counting from 1. Only selected blocks are drawn, as a plain light grey button.
    ''' </summary>
    Private Class cBlockResult
        Public m_objRect As New Rectangle
        Public m_iScrollValStart As Integer
        Public m_iScrollValEnd As Integer
        Public m_iPageNo As Integer
        Public m_bSelected As Boolean

        Public Sub DrawItem(ByVal gxOff As Graphics, ByVal objClipRect As Rectangle, ByVal objForeColor As Color)
            If objClipRect.IntersectsWith(m_objRect) Then
                CustomControl.Theme.cUtils.DrawButton(gxOff, String.Empty, String.Empty, String.Empty, fsButton.Themes.SoftTouch, m_objRect.X, m_objRect.Y, m_objRect.Width, m_objRect.Height, CustomControl.Theme.States.Normal, Color.LightGray, Color.Black, False, CustomControl.Theme.ImagePosition.CentreNoSizing, Nothing, False, Nothing, False, CustomControl.Theme.TextAlignment.Centre, Nothing, Nothing)
            End If

        End Sub
    End Class
    ''' <summary>
    ''' Rounds a positive value up to the next whole number through text. It formats with eight
    ''' decimals, lets Val drop trailing zeros, and if a decimal point remains takes the integer
    ''' part plus one. Example: 12.3 becomes "12.3", and Val("12.") + 1 = 13, while 12.0 becomes
    ''' "12" and stays 12. A fraction below the eighth decimal is rounded away, so 12.000000001
    ''' gives 12. Any error returns 0.
    ''' </summary>
    Public Function roundUp(ByVal dblValue As Double) As Double
        On Error GoTo L0
        Dim iPos As Long
        Dim temp As String = Val(dblValue.ToString("#0.00000000", System.Globalization.CultureInfo.InvariantCulture)).ToString(System.Globalization.CultureInfo.InvariantCulture)
        iPos = InStr(1, temp, ".", CompareMethod.Text)
        If iPos > 0 Then
            Return (Val(Mid(temp, 1, iPos)) + 1)
        Else
            Return Val(Format(dblValue, "#0.00000000"))
        End If
L0:
    End Function


#Region "Timers"

    ''' <summary>
    ''' Runs every 500 ms in ProgramMode. It repaints when a flagged button is found from
    ''' m_iTopIndex onwards, so the colour change shows, then advances m_lTickCol through 0 to 5.
    ''' The timer is paused while the tick runs and restarted at the end.
    ''' </summary>
    Private Sub m_Timer_Tick(sender As Object, e As EventArgs) Handles m_Timer.Tick
        If m_Timer IsNot Nothing Then
            m_Timer.Enabled = False
        End If

        If m_bProgramMode Then
            Dim lindex As Integer = m_iTopIndex
            Dim objItem As cDrawItem
            If m_arrDrawItems IsNot Nothing Then
                Dim bExit As Boolean = False
                Dim bInvalidate As Boolean = False
                Do While bExit = False AndAlso lindex < m_arrDrawItems.Count
                    Try
                        objItem = CType(m_arrDrawItems.Item(lindex), cDrawItem)
                    Catch ex As Exception
                        objItem = Nothing
                    End Try
                    If objItem Is Nothing Then
                        Exit Do
                    End If
                    Select Case objItem.m_eType
                        Case eSectionType.eRow
                            For Each objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In objItem.m_objRow.m_arrCols
                                If objButton.m_bProgramMouseDown Then
                                    bInvalidate = True
                                    Exit Do
                                End If
                            Next
                    End Select
                    lindex += 1
                Loop

                If bInvalidate Then
                    SafeInvalidate()
                End If
            End If
            m_lTickCol += 1
            If m_lTickCol > 5 Then
                m_lTickCol = 0
            End If
        End If
        If m_Timer IsNot Nothing Then
            m_Timer.Enabled = True
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Summary of one section built by GetGroups: buttons bucketed by OptionsGroup in m_arrGroups,
    ''' the buttons marked Selected, and the sum of m_iFactor over default buttons.
    ''' </summary>
    Public Class cButtonOptionsGroup
        Public m_iSectionNo As Integer
        Public m_objSection As cButtonOptionsListSection
        Public m_arrGroups As New Hashtable
        Public m_iDefaultCount As Integer
        Public m_arrSelectedItems As New ArrayList
        Public Function SelectedItems() As ArrayList
            Return m_arrSelectedItems
        End Function
        Public ReadOnly Property DefaultCount As Integer
            Get
                Return m_iDefaultCount
            End Get
        End Property

        ''' <summary>
        ''' A new OptionsGroup value gets a cGroup numbered by how many groups came before it, so
        ''' m_iOrderNo follows first appearance. Example: buttons with groups A, empty, A, B give A
        ''' order 0, empty order 1 and B order 2.
        ''' </summary>
        Public Sub AddDet(ByVal objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem)
            Dim objKy As cGroup
            If m_arrGroups.ContainsKey(objButton.OptionsGroup) Then
                objKy = CType(m_arrGroups.Item(objButton.OptionsGroup), cGroup)
            Else
                objKy = New cGroup
                objKy.m_szGUID = objButton.OptionsGroup
                objKy.m_iOrderNo = m_arrGroups.Count
                m_arrGroups.Add(objButton.OptionsGroup, objKy)
            End If
            objKy.AddDet(objButton)
            If objButton.m_bSelected Then
                m_arrSelectedItems.Add(objButton)
            End If
            ' m_iDefaultCount adds factors rather than counting buttons: defaults with factors 2
            ' and 3 give 5.
            If objButton.m_bDefault Then
                m_iDefaultCount += objButton.m_iFactor
            End If

        End Sub

        ''' <summary>
        ''' Returns the buckets in first-appearance order and sets each bucket's m_objSelected to
        ''' its last Selected button, leaving it as it was when none is selected. m_iOrderNo values
        ''' are distinct, so Add never meets a duplicate key.
        ''' </summary>
        Public Function SortGroups() As SortedList
            Dim objGrp As cGroup
            Dim objList As New SortedList
            For Each kvr As DictionaryEntry In m_arrGroups
                objGrp = CType(kvr.Value, cGroup)
                If objGrp.m_arrButtons IsNot Nothing Then
                    For Each objBTn As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In objGrp.m_arrButtons
                        If objBTn.m_bSelected Then
                            objGrp.m_objSelected = objBTn
                        End If
                    Next
                End If
                objList.Add(objGrp.m_iOrderNo, objGrp)
            Next
            Return objList
        End Function

        ''' <summary>
        ''' All buttons of one section sharing one OptionsGroup value, in the order they were added.
        ''' </summary>
        Public Class cGroup
            Public m_szGUID As String
            Public m_arrButtons As New ArrayList
            Public m_iOrderNo As Integer
            Public m_objSelected As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem = Nothing

            Public Sub AddDet(ByVal objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem)
                m_arrButtons.Add(objButton)
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' Event data carrying the button involved and, when given, its section.
    ''' </summary>
    Public Class ButtonOptionEventArgs
        Inherits EventArgs

        Private m_objSection As cButtonOptionsListSection
        Private m_objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem

        Public ReadOnly Property OptionsButton() As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem
            Get
                Return m_objButton
            End Get
        End Property

        Public ReadOnly Property ButtonSection() As cButtonOptionsListSection
            Get
                Return m_objSection
            End Get
        End Property

        Public Sub New(ByVal objSection As cButtonOptionsListSection, ByVal objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem)
            m_objSection = objSection
            m_objButton = objButton
        End Sub
    End Class

    ''' <summary>
    ''' One block of rows with an optional title bar. m_objRect is set each time DrawHeader runs,
    ''' and InSection hit-tests against it.
    ''' </summary>
    Public Class cButtonOptionsListSection
        Private m_szGroupTitle As String = String.Empty
        Public m_iYPos As Integer
        Public m_arrRows As New ArrayList
        Public m_objRect As Rectangle
        Public m_bSelected As Boolean
        Public m_bFontBold As Boolean
        Private m_objBackColour As Color
        Private m_szFontName As String
        Private m_iFreeItems As Integer
        Private m_bUseSectionCounters As Boolean
        Private m_bOutPutNoWhenChanging As Boolean
        Private m_iFontSize As Single
        Private m_szImageFileName As String
        Private m_eImagePosition As CustomControl.Theme.ImagePosition
        Private m_objTextColor As Color
        Private m_objButtonImage As Image = Nothing

        Public Property UseSectionCounters() As Boolean
            Get
                Return m_bUseSectionCounters
            End Get
            Set(ByVal value As Boolean)
                m_bUseSectionCounters = value
            End Set
        End Property

        Public Property OutPutNoWhenChanging() As Boolean
            Get
                Return m_bOutPutNoWhenChanging
            End Get
            Set(ByVal value As Boolean)
                m_bOutPutNoWhenChanging = value
            End Set
        End Property

        ''' <summary>
        ''' Reloads the header image only when the name changes; an empty or Nothing name clears it.
        ''' szAppFolder is joined directly in front of "Images\Keyboard\", so it has to end with a
        ''' path separator.
        ''' </summary>
        Public Sub SetImageFileName(ByVal szAppFolder As String, ByVal szImageFileName As String)
            If m_szImageFileName <> szImageFileName Then
                m_szImageFileName = szImageFileName
                If m_szImageFileName IsNot Nothing Then
                    If m_szImageFileName.Length > 0 Then
                        m_objButtonImage = cImageCache.FindImage(szAppFolder & "Images\Keyboard\" & m_szImageFileName, True)
                    Else
                        m_objButtonImage = Nothing
                    End If
                Else
                    m_objButtonImage = Nothing
                End If
            End If
        End Sub

        ''' <summary>
        ''' Strict comparisons, so a point on the header's border is outside it.
        ''' </summary>
        Public Function InSection(ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean
            If e.X > m_objRect.X And e.X < m_objRect.X + m_objRect.Width And _
                    e.Y > m_objRect.Y And e.Y < m_objRect.Y + m_objRect.Height Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Property Selected() As Boolean
            Get
                Return m_bSelected
            End Get
            Set(ByVal value As Boolean)
                m_bSelected = value
            End Set
        End Property

        ''' <summary>
        ''' iRowNo counts from 1; the count check guards only the upper end.
        ''' </summary>
        Public Sub RemoveRow(ByVal iRowNo As Integer)
            If m_arrRows.Count >= iRowNo Then
                m_arrRows.RemoveAt(iRowNo - 1)
            End If
        End Sub

        ''' <summary>
        ''' Unlike SetImageFileName, assigning this only stores the name and leaves ButtonImage as
        ''' it is.
        ''' </summary>
        Public Property ImageFileName() As String
            Get
                If m_szImageFileName Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szImageFileName
                End If
            End Get
            Set(ByVal value As String)
                m_szImageFileName = value
            End Set
        End Property

        Public Property ImagePosition() As CustomControl.Theme.ImagePosition
            Get
                Return m_eImagePosition
            End Get
            Set(ByVal value As CustomControl.Theme.ImagePosition)
                m_eImagePosition = value
            End Set
        End Property

        Public Property ButtonImage() As Image
            Get
                Return m_objButtonImage
            End Get
            Set(ByVal value As Image)
                m_objButtonImage = value
            End Set
        End Property

        Public Property TextColor() As Color
            Get
                Return m_objTextColor
            End Get
            Set(ByVal value As Color)
                m_objTextColor = value
            End Set
        End Property

        Public Property BackColour() As Color
            Get
                Return m_objBackColour
            End Get
            Set(ByVal value As Color)
                m_objBackColour = value
            End Set
        End Property

        Public Property FontSize() As Single
            Get
                Return m_iFontSize
            End Get
            Set(ByVal value As Single)
                m_iFontSize = value
            End Set
        End Property

        Public Property FontName() As String
            Get
                If m_szFontName Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szFontName
                End If
            End Get
            Set(ByVal value As String)
                m_szFontName = value
            End Set
        End Property

        Public Property FreeItems() As Integer
            Get
                Return m_iFreeItems
            End Get
            Set(ByVal value As Integer)
                m_iFreeItems = value
            End Set
        End Property

        Public Property GroupTitle() As String
            Get
                If m_szGroupTitle Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szGroupTitle
                End If
            End Get
            Set(ByVal value As String)
                m_szGroupTitle = value
            End Set
        End Property

        Public Sub AddRow(ByVal objRow As cButtonOptionsRow)
            m_arrRows.Add(objRow)
        End Sub

        ''' <summary>
        ''' Lays out the header at (iXPos, iYPos) with width iWidth and height iHeaderHeight and
        ''' draws the title when there is one. In ProgramMode it also outlines the header, red when
        ''' selected and black otherwise, which is how an untitled section stays visible and
        ''' clickable. The ByRef iYPos advances by the header height, which is also returned.
        ''' </summary>
        Public Function DrawHeader(ByVal g As Graphics, ByRef iYPos As Integer, ByVal iXPos As Integer, ByVal iWidth As Integer, ByVal iHeaderHeight As Integer, ByVal iButtonWidth As Integer, ByVal iButtonHeight As Integer, ByVal iItemPadding As Integer, ByVal bProgramMode As Boolean) As Integer
            m_objRect.Height = iHeaderHeight
            m_objRect.Width = iWidth
            m_objRect.X = iXPos
            m_objRect.Y = iYPos
            If GroupTitle.Length > 0 Then
                Dim objFont As Font
                If m_bFontBold Then
                    objFont = cFonts.GetFont(m_szFontName, m_iFontSize, FontStyle.Bold)
                Else
                    objFont = cFonts.GetFont(m_szFontName, m_iFontSize, FontStyle.Regular)
                End If
                CustomControl.Theme.cUtils.DrawButton(g, GroupTitle, String.Empty, String.Empty, fsButton.Themes.NoTheme, m_objRect.X, m_objRect.Y, m_objRect.Width, m_objRect.Height, CustomControl.Theme.States.Normal, BackColour, TextColor, False, CustomControl.Theme.ImagePosition.CentreNoSizing, Nothing, False, objFont, True, CustomControl.Theme.TextAlignment.Centre, Nothing, Nothing)
                objFont.Dispose()
                objFont = Nothing
            End If
            If bProgramMode Then
                If Selected Then
                    Dim objPen As New Pen(Color.Red)
                    objPen.Width = 2
                    g.DrawRectangle(objPen, m_objRect)
                    objPen.Dispose()
                    objPen = Nothing
                Else
                    Dim objPen As New Pen(Color.Black)
                    objPen.Width = 1
                    g.DrawRectangle(objPen, m_objRect)
                    objPen.Dispose()
                    objPen = Nothing
                End If
            End If
            iYPos += m_objRect.Height
            Return m_objRect.Height
        End Function

        Public Property YPos() As Integer
            Get
                Return m_iYPos
            End Get
            Set(ByVal value As Integer)
                m_iYPos = value
            End Set
        End Property

        ''' <summary>
        ''' One line of buttons in a section; m_arrCols holds them left to right.
        ''' </summary>
        Public Class cButtonOptionsRow
            Public m_arrCols As New ArrayList

            ''' <summary>
            ''' Pads the row with new buttons up to iCols, each given the passed colours, font and
            ''' theme. It never removes buttons, so a row can hold more than iCols.
            ''' </summary>
            Public Sub Init(ByVal iCols As Integer, ByVal objButtonColor As Color, ByVal objTextColor As Color, ByVal szFontName As String, ByVal iFontSize As Single, ByVal eTheme As fsButton.Themes)
                If m_arrCols.Count < iCols Then
                    Dim iMissing As Integer = iCols - m_arrCols.Count
                    Dim objButton As New cButtonOptionsItem
                    For lPos As Integer = 1 To iMissing
                        objButton = New cButtonOptionsItem
                        objButton.m_TextColor = objTextColor
                        objButton.m_ButtonColour = objButtonColor
                        objButton.m_iFontSize = iFontSize
                        objButton.m_szFontName = szFontName
                        objButton.m_eButtonTheme = eTheme
                        AddButton(objButton)
                    Next
                End If
            End Sub

            Public Sub AddButton(ByVal objButton As cButtonOptionsItem)
                m_arrCols.Add(objButton)
            End Sub

            ''' <summary>
            ''' lButtonNo counts from 1 and replaces the button at that column. Past the end, the
            ''' button is appended rather than placed at that column. Example: with 3 buttons,
            ''' lButtonNo 5 adds it as the fourth.
            ''' </summary>
            Public Sub AddButton(ByVal objButton As cButtonOptionsItem, ByVal lButtonNo As Long)
                If m_arrCols.Count >= lButtonNo Then
                    m_arrCols.Item(CInt(lButtonNo - 1)) = objButton
                Else
                    m_arrCols.Add(objButton)
                End If
            End Sub

            ''' <summary>
            ''' Places each button left to right from iXPos, one ButtonWidth plus padding apart, and
            ''' draws it. A button with m_lKeysRight = n is widened over n columns, and the next n -
            ''' 1 get width 0. Row height is button height plus padding, or 0 for an empty row, and
            ''' the ByRef iYpos advances by it.
            ''' </summary>
            Public Function Draw(ByVal g As Graphics, ByRef iYpos As Integer, ByVal iXPos As Integer, ByVal iButtonWidth As Integer, ByVal iButtonHeight As Integer, ByVal iItemPadding As Integer, ByVal bProgramMode As Boolean) As Integer
                Dim iRowHeight As Integer = 0
                If m_arrCols.Count > 0 Then
                    iRowHeight += iButtonHeight + iItemPadding
                    Dim iX As Integer = iXPos
                    Dim iSkip As Integer = 0
                    For Each objButton As cButtonOptionsItem In m_arrCols
                        objButton.m_objRect.X = iX
                        objButton.m_objRect.Y = iYpos
                        ' Worked example: a span of 3 at column 0 sets iSkip to 3. Column 1 drops
                        ' it to 2 and column 2 to 1, so both get width 0. Column 3 drops it to 0
                        ' and is drawn normally.
                        If iSkip > 0 Then
                            iSkip -= 1
                        End If
                        If iSkip > 0 Then
                            objButton.m_objRect.Width = 0
                        Else
                            If objButton.m_lKeysRight > 0 Then
                                objButton.m_objRect.Width = 0
                                For lKey As Integer = 1 To objButton.m_lKeysRight
                                    objButton.m_objRect.Width += iButtonWidth
                                    If lKey <> objButton.m_lKeysRight Then
                                        objButton.m_objRect.Width += iItemPadding
                                    End If
                                Next
                                iSkip = objButton.m_lKeysRight
                            Else
                                objButton.m_objRect.Width = iButtonWidth
                            End If
                            objButton.m_objRect.Height = iButtonHeight
                            Dim bHide As Boolean = False
                            ' Outside ProgramMode, blank keys (no offset and no text) are laid out
                            ' but not drawn, so unused columns look empty.
                            If Not bProgramMode AndAlso objButton.KeyOffset < 1 AndAlso objButton.KeyText.Length < 1 Then
                                bHide = True
                            End If
                            If Not bHide Then
                                objButton.Draw(g)
                            End If
                        End If
                        ' X advances by one column even after a wide key, which keeps every column
                        ' on the same grid.
                        iX += iButtonWidth + iItemPadding
                    Next
                    iYpos += iRowHeight
                End If
                Return iRowHeight
            End Function

            ''' <summary>
            ''' One key: its assignment (m_lOffset, KeyText, OptionsGroup), look, layout rectangle
            ''' and state flags. m_bProgramMouseDown is the design selection, m_bSelected the
            ''' run-mode choice, m_bDefault the group default, and m_lKeysRight the column span.
            ''' </summary>
            Public Class cButtonOptionsItem
                Private m_szText As String
                Public m_iWidth As Integer
                Public m_eButtonTheme As fsButton.Themes
                Public m_lOffset As Long
                Public m_iModifier As Integer
                Public m_lButtonNo As Long
                Public m_ButtonColour As Color
                Public m_TextColor As Color
                Public m_szImageFileName As String = String.Empty
                Private m_szOptionsGroup As String
                Private m_szExistingItemKey As String
                Public m_bSelected As Boolean
                Public m_bDefault As Boolean
                Public m_objRect As Rectangle
                Public m_fsState As CustomControl.Theme.States
                Public m_eImagePosition As CustomControl.Theme.ImagePosition
                Public m_objImage As Image = Nothing
                Public m_bProgramMouseDown As Boolean
                Public m_lKeysRight As Integer
                Public m_szFontName As String
                Public m_iFontSize As Single
                Public m_bFontBold As Boolean
                Public m_iFactor As Integer
                Public m_dFactorPrice As Double
                Private m_bOverridePLUPrice As Boolean

                Public Property OverridePLUPrice() As Boolean
                    Get
                        Return m_bOverridePLUPrice
                    End Get
                    Set(ByVal value As Boolean)
                        m_bOverridePLUPrice = value
                    End Set
                End Property

                ''' <summary>
                ''' Draws the key in its own theme, state and colours, using a bold or regular font
                ''' from cFonts that is disposed afterwards.
                ''' </summary>
                Public Sub Draw(ByVal g As Graphics)
                    Dim objFont As Font
                    If m_bFontBold Then
                        objFont = cFonts.GetFont(m_szFontName, m_iFontSize, FontStyle.Bold)
                    Else
                        objFont = cFonts.GetFont(m_szFontName, m_iFontSize, FontStyle.Regular)
                    End If
                    CustomControl.Theme.cUtils.DrawButton(g, KeyText, String.Empty, String.Empty, m_eButtonTheme, m_objRect.X, m_objRect.Y, m_objRect.Width, m_objRect.Height, m_fsState, m_ButtonColour, m_TextColor, False, m_eImagePosition, ButtonImage, False, objFont, False, CustomControl.Theme.TextAlignment.Centre, Nothing, Nothing)
                    objFont.Dispose()
                    objFont = Nothing
                End Sub

                ''' <summary>
                ''' Alias of m_lOffset. A value above 0 means the key is assigned, which
                ''' SelectButtonInGroup and the blank-key test in cButtonOptionsRow.Draw rely on.
                ''' </summary>
                Public Property KeyOffset() As Long
                    Get
                        Return m_lOffset
                    End Get
                    Set(ByVal value As Long)
                        m_lOffset = value
                    End Set
                End Property

                Public Property ButtonColour() As Color
                    Get
                        Return m_ButtonColour
                    End Get
                    Set(ByVal value As Color)
                        m_ButtonColour = value
                    End Set
                End Property

                Public Property TextColour() As Color
                    Get
                        Return m_TextColor
                    End Get
                    Set(ByVal value As Color)
                        m_TextColor = value
                    End Set
                End Property

                Public Property KeyText() As String
                    Get
                        If m_szText Is Nothing Then
                            Return String.Empty
                        Else
                            Return m_szText
                        End If
                    End Get
                    Set(ByVal value As String)
                        m_szText = value
                    End Set
                End Property

                Public Property ImageFileName() As String
                    Get
                        If m_szImageFileName Is Nothing Then
                            Return String.Empty
                        Else
                            Return m_szImageFileName
                        End If
                    End Get
                    Set(ByVal value As String)
                        m_szImageFileName = value
                    End Set
                End Property

                Public Property ImagePosition() As CustomControl.Theme.ImagePosition
                    Get
                        Return m_eImagePosition
                    End Get
                    Set(ByVal value As CustomControl.Theme.ImagePosition)
                        m_eImagePosition = value
                    End Set
                End Property

                Public Property FontSize() As Single
                    Get
                        Return m_iFontSize
                    End Get
                    Set(ByVal value As Single)
                        m_iFontSize = value
                    End Set
                End Property

                Public Property FontName() As String
                    Get
                        If m_szFontName Is Nothing Then
                            Return String.Empty
                        Else
                            Return m_szFontName
                        End If
                    End Get
                    Set(ByVal value As String)
                        m_szFontName = value
                    End Set
                End Property

                ''' <summary>
                ''' Reloads the key image only when the name changes; an empty or Nothing name
                ''' clears it. As with the section version, szAppFolder needs its trailing path
                ''' separator.
                ''' </summary>
                Public Sub SetImageFileName(ByVal szAppFolder As String, ByVal szImageFileName As String)
                    If m_szImageFileName <> szImageFileName Then
                        m_szImageFileName = szImageFileName
                        If m_szImageFileName IsNot Nothing Then
                            If m_szImageFileName.Length > 0 Then
                                m_objImage = cImageCache.FindImage(szAppFolder & "Images\Keyboard\" & m_szImageFileName, True)
                            Else
                                m_objImage = Nothing
                            End If
                        Else
                            m_objImage = Nothing
                        End If
                    End If
                End Sub

                Public Property Selected() As Boolean
                    Get
                        Return m_bSelected
                    End Get
                    Set(ByVal value As Boolean)
                        m_bSelected = value
                    End Set
                End Property

                Public Property ExistingItemKey() As String
                    Get
                        If m_szExistingItemKey Is Nothing Then
                            Return String.Empty
                        Else
                            Return m_szExistingItemKey
                        End If
                    End Get
                    Set(ByVal value As String)
                        m_szExistingItemKey = value
                    End Set
                End Property

                Public Property OptionsGroup() As String
                    Get
                        If m_szOptionsGroup Is Nothing Then
                            Return String.Empty
                        Else
                            Return m_szOptionsGroup
                        End If
                    End Get
                    Set(ByVal value As String)
                        m_szOptionsGroup = value
                    End Set
                End Property

                Public Property ButtonImage() As Image
                    Get
                        Return m_objImage
                    End Get
                    Set(ByVal value As Image)
                        m_objImage = value
                    End Set
                End Property
            End Class
        End Class
    End Class

    ''' <summary>
    ''' An arrow button in the scroll column. Rect returns a copy of the structure, so position and
    ''' size are changed through Top, Left, Width and Height, which write the stored rectangle.
    ''' </summary>
    Public Class cScrollBlock
        Private m_eType As eNumType
        Private m_objRect As New Rectangle
        Private m_eState As CustomControl.Theme.States
        Private m_objImage As Image
        Private m_bVisible As Boolean

        Public Property Visible() As Boolean
            Get
                Return m_bVisible
            End Get
            Set(ByVal value As Boolean)
                m_bVisible = value
            End Set
        End Property

        Public Property ButtonImage() As Image
            Get
                Return m_objImage
            End Get
            Set(ByVal value As Image)
                m_objImage = value
            End Set
        End Property

        Public Property State() As CustomControl.Theme.States
            Get
                Return m_eState
            End Get
            Set(ByVal value As CustomControl.Theme.States)
                m_eState = value
            End Set
        End Property

        Public ReadOnly Property Rect() As Rectangle
            Get
                Return m_objRect
            End Get
        End Property

        Public Property Height() As Integer
            Get
                Return m_objRect.Height
            End Get
            Set(ByVal value As Integer)
                m_objRect.Height = value
            End Set
        End Property

        Public Property Width() As Integer
            Get
                Return m_objRect.Width
            End Get
            Set(ByVal value As Integer)
                m_objRect.Width = value
            End Set
        End Property

        Public Property Top() As Integer
            Get
                Return m_objRect.Y
            End Get
            Set(ByVal value As Integer)
                m_objRect.Y = value
            End Set
        End Property

        Public Property Left() As Integer
            Get
                Return m_objRect.X
            End Get
            Set(ByVal value As Integer)
                m_objRect.X = value
            End Set
        End Property

        Public ReadOnly Property ObjectType() As eNumType
            Get
                Return m_eType
            End Get
        End Property

        Public Sub New(ByVal eType As eNumType)
            m_eType = eType
        End Sub

        ''' <summary>
        ''' Draws only when the clip meets the arrow, using its current State so a pressed arrow
        ''' looks pressed.
        ''' </summary>
        Public Sub DrawItem(ByVal gxOff As Graphics, ByVal objClipRect As Rectangle, ByVal objForeColor As Color)
            If objClipRect.IntersectsWith(Rect) Then
                CustomControl.Theme.cUtils.DrawButton(gxOff, String.Empty, String.Empty, String.Empty, fsButton.Themes.SoftTouch, Rect.X, Rect.Y, Rect.Width, Rect.Height, State, Color.LightGray, objForeColor, False, CustomControl.Theme.ImagePosition.CentreNoSizing, ButtonImage, False, Nothing, False, CustomControl.Theme.TextAlignment.Centre, Nothing, Nothing)
            End If
        End Sub

        Public Enum eNumType As Integer
            eNONE = 0
            eScrollUp = 1
            eScrollDown = 2
        End Enum
    End Class

    ''' <summary>
    ''' Bounding box of one option group within a row, built while painting in ProgramMode.
    ''' </summary>
    Private Class cOptionsDraw
        Public m_iLeft As Integer
        Public m_iTop As Integer
        Public m_iWidth As Integer
        Public m_iHeight As Integer
    End Class

    ''' <summary>
    ''' One entry of m_arrDrawItems: a section header or a row, chosen by m_eType, with the height
    ''' it took at the last layout.
    ''' </summary>
    Public Class cDrawItem
        Public m_eType As eSectionType
        Public m_iTotalHeight As Integer
        Public m_objSection As cButtonOptionsListSection
        Public m_objRow As cButtonOptionsListSection.cButtonOptionsRow
    End Class

    ''' <summary>
    ''' Result of GetSelected; the indexes point into m_arrSections and into that section's
    ''' m_arrRows.
    ''' </summary>
    Public Class cGetSelectedResult
        Public m_iSectionIndex As Integer
        Public m_iRowIndex As Integer
        Public m_arrSelected As ArrayList
        Public m_objSelectedRow As cButtonOptionsListSection.cButtonOptionsRow
        Public m_objSelectedSection As cButtonOptionsListSection
    End Class

    ''' <summary>
    ''' m_iDrawIndex is the index into m_arrDrawItems of the row holding m_objButton.
    ''' </summary>
    Public Class cMouseInButtonResult
        Public m_iDrawIndex As Integer
        Public m_bMouseDown As Boolean
        Public m_objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem
    End Class

    Public Enum eSectionType As Integer
        eNone = 0
        eSection = 1
        eRow = 2
    End Enum

    ''' <summary>
    ''' Key type carried in dropped data. IMAGE sends the drop to the button image; every other
    ''' value sets the text and offset.
    ''' </summary>
    Public Enum enumKeyTypes As Integer
        UnAssigned = 0
        Plu = 1
        IMAGE = 99
    End Enum


    ''' <summary>
    ''' Assigns dragged text data to the button under the drop point. Screen coordinates are
    ''' converted to client coordinates, then the first visible-width row button from m_iTopIndex
    ''' onwards is found. The text is split on Chr(4) into records and each record on Chr(3) into
    ''' fields, and records with fewer than six fields are skipped.
    ''' </summary>
    Private Sub KeyboardControl_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        Dim lX As Integer = e.X
        Dim lY As Integer = e.Y
        Dim szer() As String
        Dim objItems() As String

        Dim objDoubleHit As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem = Nothing
        If e.Data.GetDataPresent(DataFormats.Text, True) Then
            Dim objLocal As Point = Me.PointToClient(New Point(e.X, e.Y))
            lX = objLocal.X
            lY = objLocal.Y
            Dim bFound As Boolean = False
            Dim objSectionFound As cButtonOptionsListSection = Nothing
            Dim lCount As Integer = m_iTopIndex
            Dim objItem As cDrawItem
            If m_arrDrawItems IsNot Nothing Then
                Do While bFound = False AndAlso lCount < m_arrDrawItems.Count
                    Try
                        objItem = CType(m_arrDrawItems.Item(lCount), cDrawItem)
                    Catch ex As Exception
                        objItem = Nothing
                    End Try
                    If objItem Is Nothing Then
                        Exit Do
                    End If
                    Select Case objItem.m_eType
                        Case eSectionType.eRow
                            For Each objButton As cButtonOptionsListSection.cButtonOptionsRow.cButtonOptionsItem In objItem.m_objRow.m_arrCols
                                If objButton.m_objRect.Width > 0 AndAlso lX > objButton.m_objRect.X And lX < objButton.m_objRect.X + objButton.m_objRect.Width And _
                                                                                lY > objButton.m_objRect.Y And lY < objButton.m_objRect.Y + objButton.m_objRect.Height Then
                                    objDoubleHit = objButton
                                    bFound = True
                                    Exit For
                                End If
                                If bFound Then
                                    Exit For
                                End If
                            Next
                    End Select
                    lCount += 1
                Loop
            End If
            If objDoubleHit IsNot Nothing Then
                ' Every record is applied to the same button, so with several records the last one
                ' wins.
                szer = Split(e.Data.GetData(DataFormats.Text).ToString, Chr(4))
                Dim szItem As String = String.Empty
                Dim keyType As enumKeyTypes = enumKeyTypes.UnAssigned
                Dim szFileName As String = String.Empty
                For lCount = 0 To szer.Length - 1
                    If objDoubleHit Is Nothing Then
                        Exit Sub
                    End If
                    szItem = szer(lCount)
                    If szItem IsNot Nothing AndAlso szItem.Length > 0 Then
                        objItems = Split(szItem, Chr(3))
                        If objItems IsNot Nothing AndAlso objItems.Length >= 6 Then
                            Dim lTypeofOption As Long
                            Try
                                lTypeofOption = CLng(objItems(0))
                            Catch ex As Exception
                                lTypeofOption = 0
                            End Try
                            ' Field 0 picks the record kind. Only kind 1 changes the button; kind
                            ' 2 and values that do not parse leave it alone. OnDrop is still
                            ' raised for each record of six or more fields, with no section.
                            Select Case lTypeofOption
                                Case 1  'option key  (plu or qaulifier from system menu)
                                    Try
                                        keyType = CType(objItems(1), enumKeyTypes)
                                    Catch ex As Exception
                                        keyType = enumKeyTypes.UnAssigned
                                    End Try
                                    ' Image keys take the folder from field 4 and the file name
                                    ' from field 2. Other keys take the caption from field 2 and
                                    ' the offset from field 3, which must be numeric because this
                                    ' CLng is not guarded.
                                    If keyType = enumKeyTypes.IMAGE Then
                                        objDoubleHit.SetImageFileName(objItems(4), objItems(2))
                                    Else
                                        objDoubleHit.KeyText = objItems(2)
                                        objDoubleHit.m_lOffset = CLng(objItems(3))
                                    End If
                                Case 2
                            End Select
                            RaiseEvent OnDrop(Me, New ButtonOptionEventArgs(objSectionFound, objDoubleHit))
                        End If
                    End If
                Next
                SafeInvalidate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Accepts any drag as a move; DragDrop itself ignores data without a text format.
    ''' </summary>
    Private Sub KeyboardControl_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragOver
        e.Effect = DragDropEffects.Move
    End Sub

End Class
End Namespace
