Namespace CustomControl
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CustomGridView
    Inherits System.Windows.Forms.Control

    'Control overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If (m_bmpOffscreen IsNot Nothing) Then
            CType(m_bmpOffscreen, Image).Dispose()
            m_bmpOffscreen = Nothing
        End If
        If (m_objCellOutLinePen IsNot Nothing) Then
            m_objCellOutLinePen.Dispose()
            m_objCellOutLinePen = Nothing
        End If
        If (m_objCellHiLightPen IsNot Nothing) Then
            m_objCellHiLightPen.Dispose()
            m_objCellHiLightPen = Nothing
        End If
        If (m_RepeatTimer IsNot Nothing) Then
            m_RepeatTimer.Enabled = False
            CType(m_RepeatTimer, System.ComponentModel.Component).Dispose()
            m_RepeatTimer = Nothing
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
        components = New System.ComponentModel.Container()
    End Sub

End Class
End Namespace
