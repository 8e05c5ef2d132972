' A popup form that lets the user pick a date from a calendar control. On OK it writes the chosen
' date into the supplied text box and closes with DialogResult.OK; Cancel closes without changing
' anything. The constructor seeds the calendar from the passed date, and Load places the form over
' the parent or across the primary screen. All painting goes through a cBaseDraw object, whose
' Reset is called on every resize, and both buttons close the form through CloseForm.
Namespace CustomControl
Public Class frmPopupDate

    Private Delegate Sub DelegateCloseForm(objResult As DialogResult)
    ''' <summary>
    ''' Setting DialogResult on a modal form closes it. When called from another thread, the method
    ''' re-invokes itself on the form's thread through Invoke, and any exception from that call is
    ''' swallowed.
    ''' </summary>
    Public Sub CloseForm(objResult As DialogResult)
        If Me.InvokeRequired Then
            Dim objD As New DelegateCloseForm(AddressOf CloseForm)
            Try
                Me.Invoke(objD, objResult)
            Catch ex As Exception

            End Try
        Else
            Me.DialogResult = objResult
        End If
    End Sub

    Private m_Control As Control
    Private m_iTop As Integer
    Private m_iLeft As Integer
    Private m_Colour1 As Color
    Private m_objButtonThemeColour As Color
    Private m_objBaseDraw As New cBaseDraw
    Private m_objParent As Control
    Private m_dtDateTime As Date = Date.Now

    Sub New(iTop As Integer, iLeft As Integer, exControl As TextBox, dp As Integer, objCol1 As Color, objcol2 As Color, objParent As Control, bBeepDisabled As Boolean, dtDatetime As Date, objButtonThemeColour As Color)

        ' This call is required by the designer.
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.OptimizedDoubleBuffer, True)
        InitializeComponent()
        Me.CalendarControl1.BeepDisabled = bBeepDisabled
        Me.m_dtDateTime = dtDatetime

        Me.BackColor = Color.Transparent

        ' Add any initialization after the InitializeComponent() call.
        Me.m_Control = exControl
        Me.m_iTop = iTop
        Me.m_Colour1 = objCol1
        Me.m_objButtonThemeColour = objButtonThemeColour
        Me.m_objParent = objParent
        Me.btnExit.BeepDisabled = bBeepDisabled
        Me.btnOK.BeepDisabled = bBeepDisabled

        ' Dates in or before 1900 fall back to today for the calendar's selection. m_dtDateTime
        ' still keeps the passed value until OK is pressed.
        If Me.m_dtDateTime.Year <= 1900 Then
            Me.CalendarControl1.SelectedDate = Date.Now
        Else
            Me.CalendarControl1.SelectedDate = Me.m_dtDateTime
        End If

    End Sub

    ''' <summary>
    ''' This empty override skips the default background fill, so OnPaint's DrawBase and the
    ''' transparent BackColor decide the whole look.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
    End Sub


    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        Try
            m_objBaseDraw.DrawBase(Me, e.Graphics, Me.ClientRectangle, 5, m_Colour1, True, m_objButtonThemeColour)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub frmPopupKeyboard_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        If Me.m_Control IsNot Nothing Then
            ' With a parent this value is overwritten, so m_iTop only matters in the screen
            ' branch.
            Me.Top = m_iTop

            If Me.m_objParent IsNot Nothing Then
                ' Centres the form on the parent. For example, a parent Top of 100 and Height of
                ' 400 with a form Height of 200 gives 100 + 200 - 100 = 200.
                Me.Top = (Me.m_objParent.Top + ((Me.m_objParent.Height / 2) - (Me.Height / 2)))
                Me.Left = (Me.m_objParent.Left + ((Me.m_objParent.Width / 2) - (Me.Width / 2)))
            Else
                Dim iX As Integer = Screen.PrimaryScreen.Bounds.Width / 2
                Dim leftX As Integer = Me.Width / 2

                Me.Left = (iX - leftX)

                Dim iY As Integer = Me.Top + Me.Height

                ' If the form would run past the bottom of the primary screen, it is moved to sit
                ' above m_iTop instead. For example, m_iTop 900 and Height 300 on a 1080-high
                ' screen gives a Top of 600.
                If iY > Screen.PrimaryScreen.Bounds.Height Then
                    Me.Top = Me.m_iTop - Me.Height
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the date passed to the constructor unless OK was pressed, after which it holds the
    ''' calendar's selection.
    ''' </summary>
    Public ReadOnly Property DateTimeValue As Date
        Get
            Return Me.m_dtDateTime
        End Get
    End Property


    Private Sub btnOK_Click(sender As Object, e As System.EventArgs) Handles btnOK.Click
        Try
            Me.m_dtDateTime = CalendarControl1.SelectedDate
        Catch ex As Exception
        End Try

        If Me.m_Control IsNot Nothing Then
            ' The Date is converted to Text implicitly, so it is formatted using the current
            ' culture.
            Me.m_Control.Text = Me.m_dtDateTime
        End If
        CloseForm(Windows.Forms.DialogResult.OK)
    End Sub

    Private Sub btnExit_Click(sender As System.Object, e As System.EventArgs) Handles btnExit.Click
        CloseForm(Windows.Forms.DialogResult.Cancel)
    End Sub

    Private Sub frmPopupTime_Resize(sender As Object, e As System.EventArgs) Handles MyBase.Resize
        Me.m_objBaseDraw.Reset()
    End Sub
End Class
End Namespace
