Option Explicit On
Option Strict On

Namespace CustomControl
Partial Class fsButton
    Inherits System.Windows.Forms.Control

    'UserControl1 overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If _Image IsNot Nothing Then
            _Image.Dispose()
            _Image = Nothing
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
        Me.SuspendLayout()
        '
        'fsButton
        '
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
