' Shows a centred, custom-painted dialog for picking one row from a two-column RoundedListview.
' Callers build it, fill it with AddItem or AddCol, optionally sort it or preselect a row, then
' show it modally. The list's OK, Cancel and double-click events all end in CloseForm, and
' SelectedItem reads the chosen row afterwards.
Namespace CustomControl
Public Class frmSelectItem
    Private Delegate Sub DelegateCloseForm(objResult As System.Windows.Forms.DialogResult)


    ''' <summary>
    ''' Centres on the primary screen's full bounds, not on the owner; a 1920x1080 screen and a
    ''' 400x300 form give (960-200, 540-150) = (760, 390). It uses the form's current size, so both
    ''' constructors call it after InitializeComponent.
    ''' </summary>
    Public Sub CentreForm()
        Dim Height As Integer
        Dim Width As Integer
        Dim pt As Point

        Height = Windows.Forms.Screen.PrimaryScreen.Bounds.Height
        Width = Windows.Forms.Screen.PrimaryScreen.Bounds.Width

        pt = New Point((Width / 2) - (Me.Width / 2), (Height / 2) - (Me.Height / 2))

        Me.Location = pt
    End Sub


    ''' <summary>
    ''' When called off the UI thread, it re-enters itself on the UI thread through the delegate,
    ''' and any exception from Invoke is discarded. Setting DialogResult is what closes a modally
    ''' shown form.
    ''' </summary>
    Public Sub CloseForm(objResult As DialogResult)
        If InvokeRequired Then
            Dim Method As New DelegateCloseForm(AddressOf CloseForm)
            Try
                Invoke(Method, objResult)
            Catch ex As Exception

            End Try
        Else
            Me.DialogResult = objResult
        End If


    End Sub


    Public ReadOnly Property SelectedItem() As RoundedListview.RoundedListViewItem
        Get
            Return RoundedListview1.SelectedItem
        End Get
    End Property


    ''' <summary>
    ''' The first index of Item matches the column numbers 1 and 2 that the second constructor
    ''' creates; objItemData is what SelectItemFromItemData later matches against.
    ''' </summary>
    Public Sub AddItem(szCol1 As String, szCol2 As String, objItemData As Object)
        Dim objItem As New RoundedListview.RoundedListViewItem

        objItem.Item(1, 1) = szCol1
        objItem.Item(2, 1) = szCol2
        objItem.ItemData = objItemData
        RoundedListview1.AddItem(objItem)

    End Sub

    Public Sub AddCol(iColNo As Integer, szWidthChars As String, szHeaderText As String)
        RoundedListview1.AddCol(iColNo, 1, szWidthChars, StringAlignment.Near, szHeaderText)
    End Sub

    Public Sub SortCol(iCol As Integer, eOrder As RoundedListview.RoundedListViewItem.eSortOrder)
        RoundedListview1.Sort(iCol, eOrder)
    End Sub

    Public Sub AddItem(exItem As RoundedListview.RoundedListViewItem)
        RoundedListview1.AddItem(exItem)

    End Sub
    Public Sub SelectItemFromItemData(lItemData As Long)
        RoundedListview1.SelectItemFromItemData(lItemData)

    End Sub
    ''' <summary>
    ''' After the base background, fills the whole form with m_Colour1 as a rounded shape; with
    ''' BackColor made Transparent by the second constructor, this fill is the visible frame.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        MyBase.OnPaintBackground(e)
        Dim ColourStart As Color
        Dim ColourEnd As Color
        Dim FrameRect As Rectangle
        Dim RoundRect As Rectangle
        Dim objBrush As Brush

        FrameRect = New Rectangle(0, 0, Me.Width, Me.Height)
        RoundRect = New Rectangle(12, 50, Me.Width - (12 * 2), Me.Height - 62)


        ColourStart = m_Colour1
        objBrush = New SolidBrush(ColourStart)
        FillRoundedRectangle(objBrush, 3, FrameRect, e.Graphics)
        objBrush.Dispose()
    End Sub

    Private Sub RoundedListview1_OnCancelPressed(sender As Object, e As RoundedListview.RoundedListviewEventArgs) Handles RoundedListview1.OnCancelPressed
        Me.CloseForm(System.Windows.Forms.DialogResult.Cancel)
    End Sub


    Private Sub RoundedListview1_OnItemDoubleClicked(sender As Object, e As RoundedListview.RoundedListviewEventArgs) Handles RoundedListview1.OnItemDoubleClicked
        If e.Item IsNot Nothing Then
            CloseForm(System.Windows.Forms.DialogResult.OK)
        End If

    End Sub
    Public Sub New()
        ' This call is required by the Windows Form Designer.

        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.SupportsTransparentBackColor, True)

        InitializeComponent()

        RoundedListview1.ItemPadding = 10
        ' Add any initialization after the InitializeComponent() call.
        CentreForm()
    End Sub


    Public Property TitleColour() As Color
        Get
            Return lblTitle.ForeColor
        End Get
        Set(value As Color)
            lblTitle.ForeColor = value
        End Set
    End Property
    Public Property Title() As String
        Get
            Return lblTitle.Text
        End Get
        Set(value As String)
            lblTitle.Text = value
        End Set
    End Property

    Private m_Colour1 As Color
    ''' <summary>
    ''' SetStyle must come before BackColor is set to Transparent, because WinForms rejects a
    ''' transparent BackColor unless SupportsTransparentBackColor is on. szCol1Title must not be
    ''' Nothing, since its Length is read.
    ''' </summary>
    Public Sub New(bBeepDisabled As Boolean, objCol1 As Color, objcol2 As Color, szCol1Title As String, szCol2Tital As String)
        ' This call is required by the Windows Form Designer.

        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.SupportsTransparentBackColor, True)

        m_Colour1 = objCol1
        Me.BackColor = Color.Transparent
        InitializeComponent()
        RoundedListview1.AddCol(1, 1, "REASONX", StringAlignment.Near, szCol1Title)
        ' Column 1 takes its width as a string, as the public AddCol does, while column 2 takes
        ' the number 400.
        RoundedListview1.AddCol(2, 1, 400, StringAlignment.Near, szCol2Tital)
        RoundedListview1.ItemPadding = 10
        RoundedListview1.BeepDisabled = bBeepDisabled
        RoundedListview1.ClearItems()

        ' An empty first title leaves the headers hidden.
        If szCol1Title.Length > 0 Then
            RoundedListview1.ShowHeaders = True
        End If
        ' Add any initialization after the InitializeComponent() call.
        CentreForm()
    End Sub


    ''' <summary>
    ''' Pressing OK with no row selected leaves the dialog open, so SelectedItem is set whenever
    ''' this path returns OK.
    ''' </summary>
    Private Sub RoundedListview1_OnOkPressed(sender As Object, e As RoundedListview.RoundedListviewEventArgs) Handles RoundedListview1.OnOkPressed
        If RoundedListview1.SelectedItem IsNot Nothing Then
            Me.CloseForm(System.Windows.Forms.DialogResult.OK)
        End If

    End Sub

End Class
End Namespace
