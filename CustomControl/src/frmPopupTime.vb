' A popup form for picking an hour and minute, keeping the calendar date of the DateTime it is
' given. The constructor stores that date, the target text box and the parent. Load centres the
' form over the parent, or horizontally on the primary screen. OK rebuilds the DateTime from the
' stored year, month and day plus the two fields, writes "HH:mm" into the text box and closes with
' OK, while Exit closes with Cancel. All painting goes through one cBaseDraw instance, which is
' reset on every resize.
Namespace CustomControl
Public Class frmPopupTime
    Private m_Control As Windows.Forms.Control
    Private m_iTop, m_iLeft As Integer
    Private m_Colour1 As Color
    Private m_objButtonThemeColour As Color
    Private m_iYear, m_iMonth, m_iDay As Integer
    Private m_objBaseDraw As New cBaseDraw
    Private m_objParent As Windows.Forms.Control
    Private m_dtDateTime As Date = DateTime.Now
    Public Enum eDisplayFormat
        eDateOnly = 1
        eTimeOnly
        eDateTme
    End Enum

    ''' <summary>
    ''' Can be called from any thread: off the UI thread it re-enters itself through Invoke, and any
    ''' exception from Invoke is swallowed. Setting DialogResult closes a modally shown form.
    ''' </summary>
    Public Sub CloseForm(ByVal objResult As Windows.Forms.DialogResult)
        If Me.InvokeRequired Then
            Dim objDelegate As New DelegateCloseForm(AddressOf CloseForm)
            Try
                Me.Invoke(objDelegate, New Object() {objResult})
            Catch ex As Exception
                ' do nothing
            End Try
        Else
            Me.DialogResult = objResult
        End If
    End Sub

    Public Sub New(ByVal iTop As Integer,
                   ByVal iLeft As Integer,
                   ByVal exControl As TextBox,
                   ByVal objCol1 As Color,
                   ByVal objcol2 As Color,
                   ByVal objParent As Windows.Forms.Control,
                   ByVal bBeepDisabled As Boolean,
                   ByVal dtDatetime As Date,
                   ByVal objButtonThemeColour As Color)

        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                    ControlStyles.SupportsTransparentBackColor, True)

        ' This call is required by the designer.
        InitializeComponent()
        ' The ranges 0–23 and 0–59 match what the Date constructor accepts for hour and minute in
        ' btnOK_Click.
        txtHour.InitRange(0, 23)
        txtHour.BeepDisabled = bBeepDisabled
        txtMinute.InitRange(0, 59)
        txtMinute.BeepDisabled = bBeepDisabled
        m_dtDateTime = dtDatetime
        m_iYear = dtDatetime.Year
        m_iMonth = dtDatetime.Month
        m_iDay = dtDatetime.Day
        Me.BackColor = Color.Transparent
        m_Control = exControl
        m_Colour1 = objCol1
        m_iTop = iTop
        m_iLeft = iLeft

        m_objButtonThemeColour = objButtonThemeColour
        m_objParent = objParent
        Me.btnExit.BeepDisabled = bBeepDisabled
        Me.btnOK.BeepDisabled = bBeepDisabled
        Me.txtHour.Value = m_dtDateTime.Hour
        Me.txtMinute.Value = m_dtDateTime.Minute
        ' Add any initialization after the InitializeComponent() call.
    End Sub
    ''' <summary>
    ''' Left empty so the background is not erased. With AllPaintingInWmPaint and double buffering,
    ''' OnPaint draws the whole surface.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    End Sub
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        m_objBaseDraw.DrawBase(Me, e.Graphics, Me.ClientRectangle, 5,
                               m_Colour1, True, m_objButtonThemeColour)
    End Sub
    Private Sub frmPopupKeyboard_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not m_Control Is Nothing Then
            Me.Top = m_iTop
            If Not m_objParent Is Nothing Then
                ' Centres on the parent. For example, a parent at Top 100 with Height 400 and a
                ' form Height 200 gives Top = 100 + 200 - 100 = 200. The Double results of "/" are
                ' rounded when assigned.
                Me.Top = m_objParent.Top + (m_objParent.Height / 2) - (Me.Height / 2)
                Me.Left = m_objParent.Left + (m_objParent.Width / 2) - (Me.Width / 2)
            Else
                Dim TotalWidth As Integer = Screen.PrimaryScreen.Bounds.Width / 2
                Dim MyOffset As Integer = Me.Width / 2
                Me.Left = TotalWidth - MyOffset
                ' If the form would run past the bottom of the primary screen, it is moved up so
                ' its bottom edge sits at the requested top.
                If Me.Top + Me.Height > Screen.PrimaryScreen.Bounds.Height Then
                    Me.Top = m_iTop - Me.Height
                End If
            End If
        End If
    End Sub
    Public ReadOnly Property DateTimeValue As Date
        Get
            Return m_dtDateTime
        End Get
    End Property

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            ' If this throws, m_dtDateTime keeps the value passed to the constructor, and that
            ' value is what gets written and returned.
            m_dtDateTime = New Date(m_iYear, m_iMonth, m_iDay, txtHour.Value, txtMinute.Value, 0)
        Catch ex As Exception

        End Try


        If Not m_Control Is Nothing Then
            m_Control.Text = m_dtDateTime
            ' The text box ends up with zero-padded hours and minutes, so 9:05 becomes "09:05".
            m_Control.Text = m_dtDateTime.Hour.ToString.PadLeft(2, "0") &
                ":" & m_dtDateTime.Minute.ToString.PadLeft(2, "0")
        End If
        CloseForm(Windows.Forms.DialogResult.OK)
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        CloseForm(Windows.Forms.DialogResult.Cancel)
    End Sub

    Private Sub frmPopupTime_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Clears the drawer's state when the size changes, before the next OnPaint passes the new
        ' ClientRectangle.
        m_objBaseDraw.Reset()
    End Sub

    ''' <summary>
    ''' Matches CloseForm's signature so Invoke can call it with the result boxed in an Object
    ''' array.
    ''' </summary>
    Private Delegate Sub DelegateCloseForm(ByVal objResult As Windows.Forms.DialogResult)

End Class
End Namespace
