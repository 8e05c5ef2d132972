Namespace CustomControl
Partial Class ButtonOptionsList
    Inherits Control

    'Control overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If m_bmpOffscreen IsNot Nothing Then
            m_bmpOffscreen.Dispose()
            m_bmpOffscreen = Nothing
        End If
        If m_Timer IsNot Nothing Then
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

End Class
End Namespace
