Namespace CustomControl
Partial Class CalendarControl
    Inherits System.Windows.Forms.Control

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()>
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

        If m_objLightGreyBrush IsNot Nothing Then
            m_objLightGreyBrush.Dispose()
            m_objLightGreyBrush = Nothing
        End If

        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Control Designer
    'It can be modified using the Control Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

End Class
End Namespace
