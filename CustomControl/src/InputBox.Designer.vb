Namespace CustomControl
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class InputBox
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If m_objStringV2 IsNot Nothing Then
            m_objStringV2.Dispose()
            m_objStringV2 = Nothing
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
        Me.txtEdit = New System.Windows.Forms.TextBox()
        Me.btnTrigger = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'txtEdit
        '
        Me.txtEdit.Location = New System.Drawing.Point(75, 19)
        Me.txtEdit.Name = "txtEdit"
        Me.txtEdit.Size = New System.Drawing.Size(255, 20)
        Me.txtEdit.TabIndex = 2
        '
        'btnTrigger
        '
        Me.btnTrigger.Location = New System.Drawing.Point(336, 19)
        Me.btnTrigger.Name = "btnTrigger"
        Me.btnTrigger.Size = New System.Drawing.Size(33, 30)
        Me.btnTrigger.TabIndex = 1
        Me.btnTrigger.TabStop = False
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(10, 21)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(59, 28)
        '
        'InputBox
        '
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnTrigger)
        Me.Controls.Add(Me.txtEdit)
        Me.Name = "InputBox"
        Me.Size = New System.Drawing.Size(390, 76)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtEdit As TextBox
    Friend WithEvents btnTrigger As Button
    Friend WithEvents Label1 As Label
End Class
End Namespace
