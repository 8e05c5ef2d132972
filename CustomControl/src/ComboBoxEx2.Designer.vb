Namespace CustomControl
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ComboBoxEx2
    Inherits System.Windows.Forms.Control

    'Control overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If m_RepeatTimer IsNot Nothing Then
            m_RepeatTimer.Enabled = False
            m_RepeatTimer.Dispose()
            m_RepeatTimer = Nothing
        End If
        If m_bmpOffscreen IsNot Nothing Then
            Try
                m_bmpOffscreen.Dispose()
            Catch ex As Exception
            End Try
            m_bmpOffscreen = Nothing

        End If

        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

End Class
End Namespace
