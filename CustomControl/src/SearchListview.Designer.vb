Namespace CustomControl
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SearchListView
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.StatusBar1 = New CustomControl.StatusBarControl
        Me.RoundedListview1 = New CustomControl.RoundedListview
        Me.InputKeyboard1 = New CustomControl.OnScreenKeyboard
        Me.SuspendLayout()
        '
        'StatusBar1
        '
        Me.StatusBar1.BackPaneColor1 = System.Drawing.Color.FromArgb(CType(CType(172, Byte), Integer), CType(CType(168, Byte), Integer), CType(CType(153, Byte), Integer))
        Me.StatusBar1.BackPaneColor2 = System.Drawing.Color.Empty
        Me.StatusBar1.BeepDisabled = False
        Me.StatusBar1.Location = New System.Drawing.Point(3, 3)
        Me.StatusBar1.Name = "StatusBar1"
        Me.StatusBar1.ShortDate = False
        Me.StatusBar1.Size = New System.Drawing.Size(503, 23)
        Me.StatusBar1.StatusTheme = CustomControl.fsButton.Themes.Macintosh
        Me.StatusBar1.TabIndex = 0
        Me.StatusBar1.Text = "StatusBar1"
        Me.StatusBar1.WinDblBuffer = False
        '
        'RoundedListview1
        '
        Me.RoundedListview1.AllowHilightItem = True
        Me.RoundedListview1.BackGroundColour = System.Drawing.Color.Black
        Me.RoundedListview1.BeepDisabled = False
        Me.RoundedListview1.ButtonTheme = CustomControl.fsButton.Themes.SoftTouch
        Me.RoundedListview1.CancelButtonText = "ESC"
        Me.RoundedListview1.ClearBufferDelay = 2
        Me.RoundedListview1.DefaultFontName = "Microsoft Sans Serif"
        Me.RoundedListview1.DefaultFontSize = 8.25!
        Me.RoundedListview1.HeaderHeight = 30
        Me.RoundedListview1.HilightBackColour = System.Drawing.Color.White
        Me.RoundedListview1.HilightForeColour = System.Drawing.Color.Black
        Me.RoundedListview1.ItemPadding = 0
        Me.RoundedListview1.Location = New System.Drawing.Point(4, 33)
        Me.RoundedListview1.MultiSelectMode = False
        Me.RoundedListview1.MultiToggleMode = False
        Me.RoundedListview1.Name = "RoundedListview1"
        Me.RoundedListview1.NoRecordsText = ""
        Me.RoundedListview1.OKButtonText = "OK"
        Me.RoundedListview1.ResizeColNo = 0
        Me.RoundedListview1.SearchCol = 2
        Me.RoundedListview1.SelectedIndex = 0
        Me.RoundedListview1.ShowOkCancelKeys = False
        Me.RoundedListview1.ShowScrollKeys = True
        Me.RoundedListview1.Size = New System.Drawing.Size(502, 112)
        Me.RoundedListview1.TabIndex = 1
        Me.RoundedListview1.Text = "RoundedListview1"
        Me.RoundedListview1.TopIndex = CType(0, Long)
        Me.RoundedListview1.UseFilteredSearch = False
        Me.RoundedListview1.WantGraphicToggle = False
        '
        'InputKeyboard1
        '
        Me.InputKeyboard1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.InputKeyboard1.ArrowKeys = False
        Me.InputKeyboard1.BackColor = System.Drawing.Color.Transparent
        Me.InputKeyboard1.BeepDisabled = False
        Me.InputKeyboard1.ButtonColour = System.Drawing.Color.LightGray
        Me.InputKeyboard1.ButtonTheme = CustomControl.fsButton.Themes.SoftTouch
        Me.InputKeyboard1.CapsLock = False
        Me.InputKeyboard1.DontShiftNumbers = False
        Me.InputKeyboard1.FocusControl = Nothing
        Me.InputKeyboard1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.InputKeyboard1.KeyPadding = 0
        Me.InputKeyboard1.Location = New System.Drawing.Point(4, 152)
        Me.InputKeyboard1.MainWindowHandle = CType(0, Long)
        Me.InputKeyboard1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.InputKeyboard1.MaxChars = CType(0, Long)
        Me.InputKeyboard1.MultiLine = False
        Me.InputKeyboard1.Name = "InputKeyboard1"
        Me.InputKeyboard1.ShowCaps = True
        Me.InputKeyboard1.Size = New System.Drawing.Size(502, 101)
        Me.InputKeyboard1.SuspendPaint = False
        Me.InputKeyboard1.TabIndex = 12
        '
        'SearchListView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.InputKeyboard1)
        Me.Controls.Add(Me.RoundedListview1)
        Me.Controls.Add(Me.StatusBar1)
        Me.Name = "SearchListView"
        Me.Size = New System.Drawing.Size(509, 257)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents StatusBar1 As CustomControl.StatusBarControl
    Friend WithEvents RoundedListview1 As CustomControl.RoundedListview
    Friend WithEvents InputKeyboard1 As CustomControl.OnScreenKeyboard

End Class
End Namespace
