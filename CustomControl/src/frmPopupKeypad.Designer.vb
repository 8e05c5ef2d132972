Namespace CustomControl
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPopupKeypad
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_objBaseDraw Is Nothing Then
            m_objBaseDraw.Dispose()
            m_objBaseDraw = Nothing
        End If
        If Not m_sfPrompt Is Nothing Then
            m_sfPrompt.Dispose()
            m_sfPrompt = Nothing
        End If
        If Not m_bPromptBrush Is Nothing Then
            m_bPromptBrush.Dispose()
            m_bPromptBrush = Nothing
        End If
        If Not m_PromptFont Is Nothing Then
            m_PromptFont.Dispose()
            m_PromptFont = Nothing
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
        Me.lblDisplay = New System.Windows.Forms.Label()
        Me.KeyPadControl1 = New CustomControl.Keypad()
        Me.SuspendLayout()
        '
        'lblDisplay
        '
        Me.lblDisplay.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDisplay.BackColor = System.Drawing.Color.Transparent
        Me.lblDisplay.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblDisplay.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDisplay.Location = New System.Drawing.Point(45, 66)
        Me.lblDisplay.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblDisplay.Name = "lblDisplay"
        Me.lblDisplay.Size = New System.Drawing.Size(260, 37)
        Me.lblDisplay.TabIndex = 4
        Me.lblDisplay.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'KeyPadControl1
        '
        Me.KeyPadControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.KeyPadControl1.BackColor = System.Drawing.Color.Transparent
        Me.KeyPadControl1.BeepDisabled = False
        Me.KeyPadControl1.Cols = 3
        Me.KeyPadControl1.DecimalPlaces = 0
        Me.KeyPadControl1.DisplayControl = Nothing
        Me.KeyPadControl1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.KeyPadControl1.FontName = "Microsoft Sans Serif"
        Me.KeyPadControl1.FontSize = 10.0!
        Me.KeyPadControl1.FontStyle = System.Drawing.FontStyle.Regular
        Me.KeyPadControl1.Location = New System.Drawing.Point(45, 107)
        Me.KeyPadControl1.Margin = New System.Windows.Forms.Padding(4)
        Me.KeyPadControl1.Name = "KeyPadControl1"
        Me.KeyPadControl1.Password = False
        Me.KeyPadControl1.Rows = 4
        Me.KeyPadControl1.Size = New System.Drawing.Size(260, 258)
        Me.KeyPadControl1.TabIndex = 3
        Me.KeyPadControl1.Value = ""
        '
        'frmPopupKeypad
        '
        Me.ClientSize = New System.Drawing.Size(355, 424)
        Me.Controls.Add(Me.lblDisplay)
        Me.Controls.Add(Me.KeyPadControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(8, 10, 8, 10)
        Me.MinimizeBox = False
        Me.Name = "frmPopupKeypad"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblDisplay As Label
    Friend WithEvents KeyPadControl1 As Keypad
End Class
End Namespace
