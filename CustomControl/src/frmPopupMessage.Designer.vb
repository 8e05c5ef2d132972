Namespace CustomControl
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmPopupMessage
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If m_objBaseDraw IsNot Nothing Then
            m_objBaseDraw.Dispose()
            m_objBaseDraw = Nothing
        End If
        If Not m_sfPrompt Is Nothing Then
            m_sfPrompt.Dispose()
            m_sfPrompt = Nothing
        End If
        If Not m_sf Is Nothing Then
            m_sf.Dispose()
            m_sf = Nothing
        End If
        If Not m_sfTopRightPrompt Is Nothing Then
            m_sfTopRightPrompt.Dispose()
            m_sfTopRightPrompt = Nothing
        End If
        If Not m_bPromptBrush Is Nothing Then
            m_bPromptBrush.Dispose()
            m_bPromptBrush = Nothing
        End If
        If Not m_PromptFont Is Nothing Then
            m_PromptFont.Dispose()
            m_PromptFont = Nothing
        End If
        If Not m_Timer Is Nothing Then
            m_Timer.Enabled = False
            m_Timer.Dispose()
            m_Timer = Nothing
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.KeyPadControl1 = New CustomControl.Keypad()
        Me.SuspendLayout()
        '
        'KeyPadControl1
        '
        Me.KeyPadControl1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.KeyPadControl1.BackColor = System.Drawing.Color.Transparent
        Me.KeyPadControl1.BeepDisabled = False
        Me.KeyPadControl1.Cols = 3
        Me.KeyPadControl1.DecimalPlaces = 0
        Me.KeyPadControl1.DisplayControl = Nothing
        Me.KeyPadControl1.EnableRaisingEvents = True
        Me.KeyPadControl1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.KeyPadControl1.FontName = "Microsoft Sans Serif"
        Me.KeyPadControl1.FontSize = 10.0!
        Me.KeyPadControl1.FontStyle = System.Drawing.FontStyle.Regular
        Me.KeyPadControl1.Location = New System.Drawing.Point(40, 244)
        Me.KeyPadControl1.Margin = New System.Windows.Forms.Padding(4)
        Me.KeyPadControl1.MaxEntryLength = 0
        Me.KeyPadControl1.MaxValue = CType(0, Long)
        Me.KeyPadControl1.MinEntryLength = 0
        Me.KeyPadControl1.Name = "KeyPadControl1"
        Me.KeyPadControl1.Password = False
        Me.KeyPadControl1.Rows = 1
        Me.KeyPadControl1.Size = New System.Drawing.Size(409, 60)
        Me.KeyPadControl1.TabIndex = 7
        Me.KeyPadControl1.Value = ""
        Me.KeyPadControl1.WantABCText = False
        '
        'frmPopupKeypad
        '
        Me.ClientSize = New System.Drawing.Size(487, 334)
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
    Friend WithEvents KeyPadControl1 As Keypad
End Class
End Namespace
