Namespace CustomControl
Partial Public Class BookingGrid
    Inherits Control

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If Not m_bmpOffscreen Is Nothing Then
            m_bmpOffscreen.Dispose()
        End If

        m_bmpOffscreen = Nothing

        If Not m_RepeatTimer Is Nothing Then
            m_RepeatTimer.Enabled = False
            m_RepeatTimer.Dispose()
            m_RepeatTimer = Nothing
        End If

        If Not m_objTimeFont Is Nothing Then
            m_objTimeFont.Dispose()
        End If

        m_objTimeFont = Nothing

        If Not m_objRowFont Is Nothing Then
            m_objRowFont.Dispose()
        End If

        m_objRowFont = Nothing

        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

End Class
End Namespace
