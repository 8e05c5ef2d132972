Namespace CustomControl
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TablePlanKey
    Inherits System.Windows.Forms.Control

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If m_bmpOffscreen IsNot Nothing Then
            m_bmpOffscreen.Dispose()
            m_bmpOffscreen = Nothing
        End If
        If m_RepeatTimer IsNot Nothing Then
            m_RepeatTimer.Enabled = False
            m_RepeatTimer.Dispose()
            m_RepeatTimer = Nothing
        End If

        If m_objHeaderBrush IsNot Nothing Then
            m_objHeaderBrush.Dispose()
            m_objHeaderBrush = Nothing
        End If
        If m_objBlackBrush IsNot Nothing Then
            m_objBlackBrush.Dispose()
            m_objBlackBrush = Nothing
        End If

        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New ComponentModel.Container
    End Sub
End Class
End Namespace
