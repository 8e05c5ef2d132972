Namespace CustomControl
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPopupDate
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If m_objBaseDraw IsNot Nothing Then
            m_objBaseDraw.Dispose()
            m_objBaseDraw = Nothing
        End If

        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPopupDate))
        btnOK = New fsButton()
        btnExit = New fsButton()
        CalendarControl1 = New CalendarControl()
        SuspendLayout()
        ' 
        ' btnOK
        ' 
        btnOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnOK.BeepDisabled = False
        btnOK.ButtonImage = CType(resources.GetObject("btnOK.ButtonImage"), Bitmap)
        btnOK.ButtonTheme = fsButton.Themes.LiquidChromeXP
        btnOK.ImagePosition = Theme.ImagePosition.LeftOfText
        btnOK.Location = New Point(504, 445)
        btnOK.Name = "btnOK"
        btnOK.ShowTextEffects = False
        btnOK.Size = New Size(84, 33)
        btnOK.StickyKey = False
        btnOK.TabIndex = 10
        btnOK.Text = "OK"
        btnOK.ThemeColor = Color.FromArgb(CByte(192), CByte(255), CByte(192))
        ' 
        ' btnExit
        ' 
        btnExit.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnExit.BeepDisabled = False
        btnExit.ButtonImage = CType(resources.GetObject("btnExit.ButtonImage"), Bitmap)
        btnExit.ButtonTheme = fsButton.Themes.LiquidChromeXP
        btnExit.ImagePosition = Theme.ImagePosition.LeftOfText
        btnExit.Location = New Point(414, 445)
        btnExit.Name = "btnExit"
        btnExit.ShowTextEffects = False
        btnExit.Size = New Size(84, 33)
        btnExit.StickyKey = False
        btnExit.TabIndex = 11
        btnExit.Text = "Cancel"
        btnExit.ThemeColor = Color.FromArgb(CByte(255), CByte(128), CByte(128))
        ' 
        ' CalendarControl1
        ' 
        CalendarControl1.Anchor = AnchorStyles.Right Or AnchorStyles.Left Or AnchorStyles.Bottom
        CalendarControl1.BackColor = Color.Transparent
        CalendarControl1.DetailRows = 0
        CalendarControl1.Font = New Font("Microsoft Sans Serif", 12F, FontStyle.Regular, GraphicsUnit.Pixel)
        CalendarControl1.Location = New Point(13, 13)
        CalendarControl1.Name = "CalendarControl1"
        CalendarControl1.SelectedDate = New Date(2013, 1, 17, 0, 0, 0, 0)
        CalendarControl1.Size = New Size(575, 425)
        CalendarControl1.TabIndex = 12
        CalendarControl1.ThemeColor = Color.LightGray
        ' 
        ' frmPopupDate
        ' 
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(611, 490)
        Controls.Add(CalendarControl1)
        Controls.Add(btnOK)
        Controls.Add(btnExit)
        FormBorderStyle = FormBorderStyle.None
        Name = "frmPopupDate"
        Text = "frmPopupTime"
        ResumeLayout(False)
    End Sub

    Friend WithEvents btnOK As fsButton
    Friend WithEvents btnExit As fsButton
    Friend WithEvents CalendarControl1 As CalendarControl
End Class
End Namespace
