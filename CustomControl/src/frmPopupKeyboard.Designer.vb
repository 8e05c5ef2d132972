Namespace CustomControl
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmPopupKeyboard
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If m_PromptFont IsNot Nothing Then
            m_PromptFont.Dispose()
            m_PromptFont = Nothing
        End If
        If m_sfPrompt IsNot Nothing Then
            m_sfPrompt.Dispose()
            m_sfPrompt = Nothing
        End If
        If m_bPromptBrush IsNot Nothing Then
            CType(m_bPromptBrush, System.Drawing.Brush).Dispose()
            m_bPromptBrush = Nothing
        End If

        If m_objButtonColorBrush IsNot Nothing Then
            CType(m_objButtonColorBrush, System.Drawing.Brush).Dispose()
            m_objButtonColorBrush = Nothing
        End If

        If m_objBaseDraw IsNot Nothing Then
            m_objBaseDraw.Dispose()
            m_objBaseDraw = Nothing
        End If

        CleanMemory()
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPopupKeyboard))
        Me.txtEdit = New System.Windows.Forms.TextBox()
        Me.btnOK = New CustomControl.fsButton()
        Me.btnExit = New CustomControl.fsButton()
        Me.KeybArrowsPad = New CustomControl.OnScreenKeyboard()
        Me.InputKeyboard1 = New CustomControl.OnScreenKeyboard()
        Me.SuspendLayout()
        '
        'txtEdit
        '
        Me.txtEdit.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtEdit.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtEdit.Location = New System.Drawing.Point(9, 12)
        Me.txtEdit.Name = "txtEdit"
        Me.txtEdit.Size = New System.Drawing.Size(484, 29)
        Me.txtEdit.TabIndex = 8
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.BackColor = System.Drawing.Color.Transparent
        Me.btnOK.ButtonImage = CType(resources.GetObject("btnOK.ButtonImage"), System.Drawing.Bitmap)
        Me.btnOK.ButtonTheme = CustomControl.fsButton.Themes.SoftTouch
        Me.btnOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOK.ImagePosition = CustomControl.Theme.ImagePosition.LeftOfText
        Me.btnOK.Location = New System.Drawing.Point(587, 191)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(2)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(84, 33)
        Me.btnOK.TabIndex = 11
        Me.btnOK.Text = "OK"
        Me.btnOK.ThemeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.BackColor = System.Drawing.Color.Transparent
        Me.btnExit.ButtonImage = CType(resources.GetObject("btnExit.ButtonImage"), System.Drawing.Bitmap)
        Me.btnExit.ButtonTheme = CustomControl.fsButton.Themes.SoftTouch
        Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.ImagePosition = CustomControl.Theme.ImagePosition.LeftOfText
        Me.btnExit.Location = New System.Drawing.Point(499, 191)
        Me.btnExit.Margin = New System.Windows.Forms.Padding(2)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(84, 33)
        Me.btnExit.TabIndex = 10
        Me.btnExit.Text = "Cancel"
        Me.btnExit.ThemeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        '
        'KeybArrowsPad
        '
        Me.KeybArrowsPad.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.KeybArrowsPad.ArrowKeys = True
        Me.KeybArrowsPad.BackColor = System.Drawing.Color.Transparent
        Me.KeybArrowsPad.BeepDisabled = False
        Me.KeybArrowsPad.ButtonColour = System.Drawing.Color.LightGray
        Me.KeybArrowsPad.ButtonTheme = CustomControl.fsButton.Themes.SoftTouch
        Me.KeybArrowsPad.CapsLock = False
        Me.KeybArrowsPad.DontShiftNumbers = False
        Me.KeybArrowsPad.FocusControl = Nothing
        Me.KeybArrowsPad.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.KeybArrowsPad.Location = New System.Drawing.Point(501, 49)
        Me.KeybArrowsPad.Margin = New System.Windows.Forms.Padding(4)
        Me.KeybArrowsPad.MaxChars = 0L
        Me.KeybArrowsPad.MultiLine = False
        Me.KeybArrowsPad.Name = "KeybArrowsPad"
        Me.KeybArrowsPad.ShowCaps = True
        Me.KeybArrowsPad.Size = New System.Drawing.Size(170, 108)
        Me.KeybArrowsPad.SuspendPaint = False
        Me.KeybArrowsPad.TabIndex = 9
        '
        'InputKeyboard1
        '
        Me.InputKeyboard1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.InputKeyboard1.ArrowKeys = False
        Me.InputKeyboard1.BackColor = System.Drawing.Color.Transparent
        Me.InputKeyboard1.BeepDisabled = False
        Me.InputKeyboard1.ButtonColour = System.Drawing.Color.LightGray
        Me.InputKeyboard1.ButtonTheme = CustomControl.fsButton.Themes.SoftTouch
        Me.InputKeyboard1.CapsLock = False
        Me.InputKeyboard1.DontShiftNumbers = False
        Me.InputKeyboard1.FocusControl = Nothing
        Me.InputKeyboard1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.InputKeyboard1.Location = New System.Drawing.Point(9, 49)
        Me.InputKeyboard1.Margin = New System.Windows.Forms.Padding(4)
        Me.InputKeyboard1.MaxChars = 0L
        Me.InputKeyboard1.MultiLine = False
        Me.InputKeyboard1.Name = "InputKeyboard1"
        Me.InputKeyboard1.ShowCaps = True
        Me.InputKeyboard1.Size = New System.Drawing.Size(484, 175)
        Me.InputKeyboard1.SuspendPaint = False
        Me.InputKeyboard1.TabIndex = 4
        '
        'frmPopupKeyboard
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(682, 237)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.KeybArrowsPad)
        Me.Controls.Add(Me.txtEdit)
        Me.Controls.Add(Me.InputKeyboard1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.MinimizeBox = False
        Me.Name = "frmPopupKeyboard"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents InputKeyboard1 As OnScreenKeyboard
    Friend WithEvents txtEdit As TextBox
    Friend WithEvents KeybArrowsPad As OnScreenKeyboard
    Friend WithEvents btnOK As fsButton
    Friend WithEvents btnExit As fsButton
End Class
End Namespace
