Namespace CustomControl
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPopupDateTime
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_objBaseDraw Is Nothing Then
            m_objBaseDraw.Dispose()
            m_objBaseDraw = Nothing
        End If
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPopupDateTime))
        Me.btnOK = New CustomControl.fsButton()
        Me.btnExit = New CustomControl.fsButton()
        Me.txtMinute = New CustomControl.UpDownEx()
        Me.txtHour = New CustomControl.UpDownEx()
        Me.txtYear = New CustomControl.UpDownEx()
        Me.txtMonth = New CustomControl.UpDownEx()
        Me.txtDay = New CustomControl.UpDownEx()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.ButtonImage = CType(resources.GetObject("btnOK.ButtonImage"), System.Drawing.Bitmap)
        Me.btnOK.ImagePosition = Theme.ImagePosition.LeftOfText
        Me.btnOK.Location = New System.Drawing.Point(357, 167)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(84, 33)
        Me.btnOK.TabIndex = 10
        Me.btnOK.Text = "OK"
        Me.btnOK.ThemeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.ButtonImage = CType(resources.GetObject("btnExit.ButtonImage"), System.Drawing.Bitmap)
        Me.btnExit.ImagePosition = Theme.ImagePosition.LeftOfText
        Me.btnExit.Location = New System.Drawing.Point(267, 167)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(84, 33)
        Me.btnExit.TabIndex = 11
        Me.btnExit.Text = "Cancel"
        Me.btnExit.ThemeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        '
        'txtMinute
        '
        Me.txtMinute.BackgroundColour = System.Drawing.Color.White
        Me.txtMinute.BeepDisabled = False
        Me.txtMinute.ButtonColour = System.Drawing.Color.Empty
        Me.txtMinute.ButtonPosition = CustomControl.UpDownEx.eButtonPos.eTopBottom
        Me.txtMinute.ButtonTextColour = System.Drawing.Color.Empty
        Me.txtMinute.ButtonTheme = CustomControl.fsButton.Themes.LiquidChromeXP
        Me.txtMinute.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Bold)
        Me.txtMinute.Location = New System.Drawing.Point(374, 39)
        Me.txtMinute.MaxDropItems = 10
        Me.txtMinute.Name = "txtMinute"
        Me.txtMinute.Size = New System.Drawing.Size(67, 116)
        Me.txtMinute.TabIndex = 0
        Me.txtMinute.Text = "UpDownEx1"
        Me.txtMinute.Value = CType(2, Long)
        '
        'txtHour
        '
        Me.txtHour.BackgroundColour = System.Drawing.Color.White
        Me.txtHour.BeepDisabled = False
        Me.txtHour.ButtonColour = System.Drawing.Color.Empty
        Me.txtHour.ButtonPosition = CustomControl.UpDownEx.eButtonPos.eTopBottom
        Me.txtHour.ButtonTextColour = System.Drawing.Color.Empty
        Me.txtHour.ButtonTheme = CustomControl.fsButton.Themes.LiquidChromeXP
        Me.txtHour.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Bold)
        Me.txtHour.Location = New System.Drawing.Point(301, 39)
        Me.txtHour.MaxDropItems = 10
        Me.txtHour.Name = "txtHour"
        Me.txtHour.Size = New System.Drawing.Size(67, 116)
        Me.txtHour.TabIndex = 1
        Me.txtHour.Text = "UpDownEx1"
        Me.txtHour.Value = CType(2, Long)
        '
        'txtYear
        '
        Me.txtYear.BackgroundColour = System.Drawing.Color.White
        Me.txtYear.BeepDisabled = False
        Me.txtYear.ButtonColour = System.Drawing.Color.Empty
        Me.txtYear.ButtonPosition = CustomControl.UpDownEx.eButtonPos.eTopBottom
        Me.txtYear.ButtonTextColour = System.Drawing.Color.Empty
        Me.txtYear.ButtonTheme = CustomControl.fsButton.Themes.LiquidChromeXP
        Me.txtYear.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Bold)
        Me.txtYear.Location = New System.Drawing.Point(171, 39)
        Me.txtYear.MaxDropItems = 10
        Me.txtYear.Name = "txtYear"
        Me.txtYear.Size = New System.Drawing.Size(100, 116)
        Me.txtYear.TabIndex = 2
        Me.txtYear.Text = "UpDownEx1"
        Me.txtYear.Value = CType(2, Long)
        '
        'txtMonth
        '
        Me.txtMonth.BackgroundColour = System.Drawing.Color.White
        Me.txtMonth.BeepDisabled = False
        Me.txtMonth.ButtonColour = System.Drawing.Color.Empty
        Me.txtMonth.ButtonPosition = CustomControl.UpDownEx.eButtonPos.eTopBottom
        Me.txtMonth.ButtonTextColour = System.Drawing.Color.Empty
        Me.txtMonth.ButtonTheme = CustomControl.fsButton.Themes.LiquidChromeXP
        Me.txtMonth.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Bold)
        Me.txtMonth.Location = New System.Drawing.Point(95, 39)
        Me.txtMonth.MaxDropItems = 10
        Me.txtMonth.Name = "txtMonth"
        Me.txtMonth.Size = New System.Drawing.Size(67, 116)
        Me.txtMonth.TabIndex = 3
        Me.txtMonth.Text = "UpDownEx1"
        Me.txtMonth.Value = CType(2, Long)
        '
        'txtDay
        '
        Me.txtDay.BackgroundColour = System.Drawing.Color.White
        Me.txtDay.BeepDisabled = False
        Me.txtDay.ButtonColour = System.Drawing.Color.Empty
        Me.txtDay.ButtonPosition = CustomControl.UpDownEx.eButtonPos.eTopBottom
        Me.txtDay.ButtonTextColour = System.Drawing.Color.Empty
        Me.txtDay.ButtonTheme = CustomControl.fsButton.Themes.LiquidChromeXP
        Me.txtDay.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Bold)
        Me.txtDay.Location = New System.Drawing.Point(19, 39)
        Me.txtDay.MaxDropItems = 10
        Me.txtDay.Name = "txtDay"
        Me.txtDay.Size = New System.Drawing.Size(67, 116)
        Me.txtDay.TabIndex = 4
        Me.txtDay.Text = "UpDownEx1"
        Me.txtDay.Value = CType(2, Long)
        '
        'Label6
        '
        Me.Label6.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label6.Location = New System.Drawing.Point(374, 15)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(67, 15)
        Me.Label6.TabIndex = 5
        Me.Label6.Text = "Minute"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label7
        '
        Me.Label7.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label7.Location = New System.Drawing.Point(301, 15)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(67, 15)
        Me.Label7.TabIndex = 6
        Me.Label7.Text = "Hour"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(168, 15)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(103, 15)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Year"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(92, 15)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(70, 15)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Month"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(16, 15)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(70, 15)
        Me.Label2.TabIndex = 9
        Me.Label2.Text = "Day"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmPopupDateTime
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(464, 212)
        Me.Controls.Add(Me.txtMinute)
        Me.Controls.Add(Me.txtHour)
        Me.Controls.Add(Me.txtYear)
        Me.Controls.Add(Me.txtMonth)
        Me.Controls.Add(Me.txtDay)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnExit)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmPopupDateTime"
        Me.Text = "frmPopupTime"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnOK As CustomControl.fsButton
    Friend WithEvents btnExit As CustomControl.fsButton
    Friend WithEvents txtMinute As UpDownEx
    Friend WithEvents txtHour As UpDownEx
    Friend WithEvents txtYear As UpDownEx
    Friend WithEvents txtMonth As UpDownEx
    Friend WithEvents txtDay As UpDownEx
    Friend WithEvents Label6 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label2 As Label
End Class
End Namespace
