Namespace CustomControl
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TablePlan
    Inherits System.Windows.Forms.Control

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        m_bRunning = False
        If m_bmpOffscreen IsNot Nothing Then
            m_bmpOffscreen.Dispose()
            m_bmpOffscreen = Nothing
        End If
        If m_BufferGraphics IsNot Nothing Then
            m_BufferGraphics.Dispose()
            m_BufferGraphics = Nothing
        End If
        If m_BufferBitmap IsNot Nothing Then
            m_BufferBitmap.Dispose()
            m_BufferBitmap = Nothing
        End If
        Try
            If disposing Then
                If (Not (components Is Nothing)) Then
                    components.Dispose()
                End If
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
