Namespace CustomControl
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPopupTime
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPopupTime))
        Me.btnOK = New CustomControl.fsButton()
        Me.btnExit = New CustomControl.fsButton()
        Me.txtMinute = New CustomControl.UpDownEx()
        Me.txtHour = New CustomControl.UpDownEx()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.BackColor = System.Drawing.Color.Transparent
        Me.btnOK.ButtonImage = CType(resources.GetObject("btnOK.ButtonImage"), System.Drawing.Bitmap)
        Me.btnOK.ButtonTheme = CustomControl.fsButton.Themes.SoftTouch
        Me.btnOK.ImagePosition = CustomControl.Theme.ImagePosition.LeftOfText
        Me.btnOK.Location = New System.Drawing.Point(181, 179)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(2)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(84, 33)
        Me.btnOK.TabIndex = 11
        Me.btnOK.Text = "OK"
        Me.btnOK.ThemeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.BackColor = System.Drawing.Color.Transparent
        Me.btnExit.ButtonImage = CType(resources.GetObject("btnExit.ButtonImage"), System.Drawing.Bitmap)
        Me.btnExit.ButtonTheme = CustomControl.fsButton.Themes.SoftTouch
        Me.btnExit.ImagePosition = CustomControl.Theme.ImagePosition.LeftOfText
        Me.btnExit.Location = New System.Drawing.Point(93, 179)
        Me.btnExit.Margin = New System.Windows.Forms.Padding(2)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(84, 33)
        Me.btnExit.TabIndex = 10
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
        Me.txtMinute.Location = New System.Drawing.Point(135, 44)
        Me.txtMinute.MaxDropItems = 10
        Me.txtMinute.Name = "txtMinute"
        Me.txtMinute.Size = New System.Drawing.Size(67, 116)
        Me.txtMinute.TabIndex = 12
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
        Me.txtHour.Location = New System.Drawing.Point(62, 44)
        Me.txtHour.MaxDropItems = 10
        Me.txtHour.Name = "txtHour"
        Me.txtHour.Size = New System.Drawing.Size(67, 116)
        Me.txtHour.TabIndex = 13
        Me.txtHour.Text = "UpDownEx1"
        Me.txtHour.Value = CType(2, Long)
        '
        'Label6
        '
        Me.Label6.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label6.Location = New System.Drawing.Point(135, 20)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(67, 15)
        Me.Label6.TabIndex = 14
        Me.Label6.Text = "Minute"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label7
        '
        Me.Label7.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label7.Location = New System.Drawing.Point(62, 20)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(67, 15)
        Me.Label7.TabIndex = 15
        Me.Label7.Text = "Hour"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmPopupTime
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(276, 223)
        Me.Controls.Add(Me.txtMinute)
        Me.Controls.Add(Me.txtHour)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnExit)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmPopupTime"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "frmPopupTime"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnOK As CustomControl.fsButton
    Friend WithEvents btnExit As CustomControl.fsButton
    Friend WithEvents txtMinute As CustomControl.UpDownEx
    Friend WithEvents txtHour As CustomControl.UpDownEx
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
End Class
End Namespace
