' A popup form for picking a date, a time or both through separate numeric fields for day, month,
' year, hour and minute. The constructor sets each field's range, fills the fields from the given
' DateTime and hides those the display format does not use. Load then positions the form. OK
' builds a new DateTime from the fields, writes it as text into the target control and closes with
' OK, while Exit closes with Cancel. The caller reads the result through DateTimeValue, and
' painting is handed to one cBaseDraw instance that is reset on every resize.
Option Strict On
Option Explicit On
Option Infer Off

Namespace CustomControl
Public Class frmPopupDateTime
    Private m_Control As Control
    Private m_iTop As Integer
    Private m_Colour1 As Color
    Private m_objButtonThemeColour As Color
    Private m_objBaseDraw As cBaseDraw = New cBaseDraw()
    Private m_objParent As Control
    ''' <summary>
    ''' Date.Now is replaced in the constructor. Afterwards this holds the starting value, and only
    ''' a successful OK changes it.
    ''' </summary>
    Private m_dtDateTime As DateTime = Date.Now
    Private m_eDisplayFormat As eDisplayFormat

    Public Enum eDisplayFormat
        eDateOnly = 1
        eTimeOnly = 2
        eDateTme = 3
    End Enum

    Private Delegate Sub DelegateCloseForm(ByVal objResult As DialogResult)

    ''' <summary>
    ''' Can be called from any thread. Off the UI thread it re-invokes itself through Invoke, and
    ''' any exception from that call is swallowed. Setting DialogResult closes the form when it is
    ''' shown modally.
    ''' </summary>
    Public Sub CloseForm(ByVal objResult As DialogResult)
        If Me.InvokeRequired = True Then
            Dim myDelegate As DelegateCloseForm = New DelegateCloseForm(AddressOf CloseForm)
            Try
                Me.Invoke(myDelegate, New Object() {objResult})
            Catch ex As Exception
            End Try
        Else
            Me.DialogResult = objResult
        End If
    End Sub

    Public Sub New(ByVal iTop As Integer, ByVal iLeft As Integer, ByVal exControl As TextBox, ByVal dp As Integer,
                   ByVal objCol1 As System.Drawing.Color,
                   ByVal objcol2 As System.Drawing.Color, ByVal objParent As Control, ByVal bBeepDisabled As Boolean, ByVal dtDatetime As DateTime, ByVal eShowFormat As eDisplayFormat, ByVal bDOB As Boolean, ByVal objButtonThemeColour As Color)
        MyBase.New()
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.SupportsTransparentBackColor, True)
        Me.m_eDisplayFormat = eShowFormat
        InitializeComponent()
        ' Day allows 1 to 31 whatever the month, so an impossible date is only caught when OK
        ' builds the DateTime.
        Me.txtDay.InitRange(1, 31)
        Me.txtDay.BeepDisabled = bBeepDisabled
        Me.txtMonth.InitRange(1, 12)
        Me.txtMonth.BeepDisabled = bBeepDisabled
        If bDOB = True Then
            Me.txtYear.InitYearsDOB()
        Else
            Me.txtYear.InitYears()
        End If
        Me.txtYear.BeepDisabled = bBeepDisabled
        Me.txtHour.InitRange(0, 23)
        Me.txtHour.BeepDisabled = bBeepDisabled
        Me.txtMinute.InitRange(0, 59)
        Me.txtMinute.BeepDisabled = bBeepDisabled
        m_dtDateTime = dtDatetime
        Me.BackColor = Color.Transparent
        m_Control = exControl
        m_iTop = iTop
        m_Colour1 = objCol1
        m_objButtonThemeColour = objButtonThemeColour
        m_objParent = objParent
        btnExit.BeepDisabled = bBeepDisabled
        btnOK.BeepDisabled = bBeepDisabled

        Me.txtYear.Value = m_dtDateTime.Year

        ' For a date of birth, a year of 1900 or earlier is replaced by the current year minus 30.
        ' Only the year changes; month and day keep the passed value.
        If bDOB = True AndAlso m_dtDateTime.Year <= 1900 Then
            Me.txtYear.Value = Date.Now.Year - 30
        End If

        Me.txtMonth.Value = m_dtDateTime.Month
        Me.txtDay.Value = m_dtDateTime.Day
        Me.txtHour.Value = m_dtDateTime.Hour
        Me.txtMinute.Value = m_dtDateTime.Minute

        ' eDateTme and any unlisted value keep every field visible. The hidden fields still hold
        ' the passed value, and OK reads them.
        Select Case m_eDisplayFormat
            Case eDisplayFormat.eDateOnly
                Me.txtHour.Visible = False
                Me.txtMinute.Visible = False
                Me.Label6.Visible = False
                Me.Label7.Visible = False
            Case eDisplayFormat.eTimeOnly
                Me.txtDay.Visible = False
                Me.txtMonth.Visible = False
                Me.txtYear.Visible = False
                Me.Label2.Visible = False
                Me.Label3.Visible = False
                Me.Label4.Visible = False
        End Select

    End Sub

    ''' <summary>
    ''' Left empty so the background is never erased separately. With AllPaintingInWmPaint set, all
    ''' drawing happens in OnPaint.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        m_objBaseDraw.DrawBase(Me, e.Graphics, Me.ClientRectangle, 5, m_Colour1, True, m_objButtonThemeColour)
    End Sub

    Private Sub frmPopupKeyboard_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If m_Control IsNot Nothing Then

            ' Positioning only happens when a target control was given. This top is kept only in
            ' the screen branch.
            Me.Top = m_iTop
            ' Work out the screen appearence
            If m_objParent IsNot Nothing Then
                ' Use the parent dimensions to centre the screen
                Me.Top = CType((m_objParent.Top + (m_objParent.Height / 2)) - Me.Height / 2, Integer)
                Me.Left = CType((m_objParent.Left + (m_objParent.Width / 2)) - Me.Width / 2, Integer)
            Else
                ' Use the screen to centre the form ( Tablet view mainly )
                Dim iMiddleWidth As Integer = CType(Screen.PrimaryScreen.Bounds.Width / 2, Integer)
                Dim iHalfFormWidth As Integer = CType(Me.Width / 2, Integer)
                Me.Left = (iMiddleWidth - iHalfFormWidth)
                ' If the form would run past the bottom of the screen, it moves so that its bottom
                ' sits at the requested top. For example, top 900 and height 300 on a 1080 screen
                ' gives 1200 > 1080, so Top becomes 600.
                If Me.Top + Me.Height > Screen.PrimaryScreen.Bounds.Height Then
                    Me.Top = m_iTop - Me.Height
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Returns the constructor's value unless OK built a new one.
    ''' </summary>
    Public ReadOnly Property DateTimeValue() As DateTime
        Get
            Return m_dtDateTime
        End Get
    End Property

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click

        Select Case Me.m_eDisplayFormat
            ' Time-only still builds from the hidden date fields, so the original date is kept. A
            ' failure here is ignored, so the old value is still written out and the form closes.
            Case eDisplayFormat.eTimeOnly
                Try
                    m_dtDateTime = New DateTime(CType(txtYear.Value, Integer), CType(txtMonth.Value, Integer), CType(txtDay.Value, Integer), CType(txtHour.Value, Integer), CType(txtMinute.Value, Integer), 0)
                Catch ex As Exception
                End Try
            Case eDisplayFormat.eDateTme
                Try
                    m_dtDateTime = New DateTime(CType(txtYear.Value, Integer), CType(txtMonth.Value, Integer), CType(txtDay.Value, Integer), CType(txtHour.Value, Integer), CType(txtMinute.Value, Integer), 0)
                Catch ex As Exception
                    Exit Sub
                End Try
            Case Else
                ' An impossible date such as day 31 in month 2 throws. OK is then refused: the
                ' previous value is kept, nothing is written out and the form stays open.
                Try
                    m_dtDateTime = New DateTime(CType(txtYear.Value, Integer), CType(txtMonth.Value, Integer), CType(txtDay.Value, Integer), 0, 0, 0)
                Catch ex As Exception
                    Exit Sub
                End Try
        End Select


        If m_Control IsNot Nothing Then
            ' The DateTime is turned into text by Visual Basic's CStr conversion, which follows
            ' the current culture.
            m_Control.Text = CStr(m_dtDateTime)
        End If

        CloseForm(Windows.Forms.DialogResult.OK)

    End Sub

    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExit.Click
        CloseForm(Windows.Forms.DialogResult.Cancel)
    End Sub

#Region "Resize Form"

    ''' <summary>
    ''' Resets the shared cBaseDraw on every resize, before OnPaint next draws with the new
    ''' ClientRectangle.
    ''' </summary>
    Private Sub frmPopupTime_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        m_objBaseDraw.Reset()
    End Sub

#End Region


End Class
End Namespace
