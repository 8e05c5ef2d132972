Namespace CustomControl
Partial Class SlidingButtonControl

    ''' <summary>
    ''' Disposes of Objects.
    ''' </summary>
    ''' <param name="disposing">Dispose of Image objects.</param>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'Dispose of Timer
        If Not m_Excellerator Is Nothing Then

            'Stop the ticks
            m_Excellerator.Enabled = False

            'Release the handle
            m_Excellerator.Dispose()
            m_Excellerator = Nothing
        End If

        'Dispose of Timer
        If Not m_PulInTimer Is Nothing Then

            'Stop Ticks
            m_PulInTimer.Enabled = False

            'Release the handle
            m_PulInTimer.Dispose()
            m_PulInTimer = Nothing
        End If

        'Release the offscreen drawing space
        If Not (m_bmpOffscreen Is Nothing) Then
            m_bmpOffscreen.Dispose()
            m_bmpOffscreen = Nothing
        End If

        'Release the scroll bitmap object
        If Not (m_objScrollBmp Is Nothing) Then
            m_objScrollBmp.Dispose()
            m_objScrollBmp = Nothing
        End If

        'Release the base disposal
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Component designer variable
    Private components As System.ComponentModel.IContainer

    ' Do not modify the contents of this method with the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'SlidingButtonControl
        '
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
