Namespace CustomControl
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReportView
    Inherits System.Windows.Forms.Control

    'Control overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Close()
        If m_RepeatTimer IsNot Nothing Then
            Me.m_RepeatTimer.Enabled = False
            Me.m_RepeatTimer.Dispose()
            m_RepeatTimer = Nothing
        End If
        If m_ScrollTimer IsNot Nothing Then
            Me.m_ScrollTimer.Enabled = False
            Me.m_ScrollTimer.Dispose()
            m_ScrollTimer = Nothing
        End If

        If m_bmpOffscreen IsNot Nothing Then
            Me.m_bmpOffscreen.Dispose()
            m_bmpOffscreen = Nothing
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
        components = New System.ComponentModel.Container()
    End Sub
End Class
End Namespace
